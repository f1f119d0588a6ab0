#Region "Header"
'********************************************************************************
'
' Purpose        : Cette classe sert à installer et à désinstaller les fichiers 
'                  de configuration
' Created on     : 04/09/2007
' 
' $Revision: 1 $
' $History: clsInstaller.vb $
'
'********************************************************************************
#End Region

Imports System.ComponentModel
Imports System.Configuration.Install


Imports System.IO

''' <summary>
''' Installer component that deploys configuration folders during setup; RunInstaller(True) makes
''' the installation framework run it. Install reads the mode and the source and target folders from
''' the install context parameters through InitializeMembers, marks the action as Install, then
''' dispatches. Files mode copies the source's subfolders through a progress form. Autogenerate mode
''' copies first, then, for each copied folder that holds an Autogenerate.xml in the target, asks
''' for generator settings in a modal form. Both public run methods depend on the paths and action
''' already held in the fields, and errors are surfaced as InstallException, which makes the setup
''' fail.
''' </summary>
<RunInstaller(True)> Public Class clsInstaller
    Inherits System.Configuration.Install.Installer

#Region "API Windows"

    Declare Function GetActiveWindow Lib "user32" () As Long

    Declare Function GetWindowDC Lib "user32" (ByVal hwnd As Long) As Long
    Declare Function GetParent Lib "user32" (ByVal hwnd As Long) As Long

#End Region

#Region "Members"

    'Requise par le Concepteur de composants
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Source folder of the configuration subfolders; InitializeMembers makes it end with a
    ''' backslash, which later path concatenation relies on.
    ''' </summary>
    Private m_sSourceDir As String
    Private m_sTargetDir As String

    ''' <summary>
    ''' Both start as Unknown. In Unknown mode, Install does nothing beyond the base class, and the
    ''' run methods act only for Install or Uninstall.
    ''' </summary>
    Private m_typMode As enmInstallerMode = enmInstallerMode.Unknown
    Private m_typAction As enmInstallerAction = enmInstallerAction.Unknown

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()

        'Cet appel est requis par le Concepteur de composants.
        InitializeComponent()

    End Sub

#End Region

#Region "Dispose"

    'Installer écrase la méthode Dispose du composant pour nettoyer la liste des composants.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "InitializeComponent"

    'REMARQUE : la procédure suivante est requise par le Concepteur de composants
    'Elle peut être modifiée à l'aide du Concepteur de composants.  Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Chosen from the Mode parameter compared case-insensitively: FILES maps to CopyFiles,
    ''' AUTOGENERATE to Autogenerate, and anything else to Unknown.
    ''' </summary>
    Public Enum enmInstallerMode
        Unknown = 0
        CopyFiles
        Autogenerate
    End Enum

    Public Enum enmInstallerAction
        Unknown = 0
        Install
        Uninstall
    End Enum

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Install overwrites the folder fields from the context parameters, so values set here
    ''' beforehand are replaced; they matter when the run methods are called directly.
    ''' </summary>
    Public Property TargetDir() As String
        Get
            Return (m_sTargetDir)
        End Get
        Set(ByVal Value As String)
            m_sTargetDir = Value
        End Set
    End Property

    Public Property SourceDir() As String
        Get
            Return (m_sSourceDir)
        End Get
        Set(ByVal Value As String)
            m_sSourceDir = Value
        End Set
    End Property

    Public Property InstallMode() As enmInstallerMode
        Get
            Return (m_typMode)
        End Get
        Set(ByVal Value As enmInstallerMode)
            m_typMode = Value
        End Set
    End Property

    Public Property InstallAction() As enmInstallerAction
        Get
            Return (m_typAction)
        End Get
        Set(ByVal Value As enmInstallerAction)
            m_typAction = Value
        End Set
    End Property

#End Region

#Region "Installer Methods (Install, Commit, Rollback, Uninstall)"

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)

        Try

            ' The base installation runs first; Context, read next, supplies the parameters.
            MyBase.Install(stateSaver)

            'Init members
            InitializeMembers(Context)

            ' Set before dispatching because both run methods branch on the action.
            m_typAction = enmInstallerAction.Install

            Select Case (m_typMode)

                Case enmInstallerMode.CopyFiles

                    RunCopyFiles()

                Case enmInstallerMode.Autogenerate

                    ' Copying must come first, because RunAutogenerate looks for Autogenerate.xml
                    ' inside the target copy of each source subfolder.
                    RunCopyFiles()
                    RunAutogenerate()

                Case Else

            End Select


        Catch InstallException As System.Configuration.Install.InstallException

            ' Rethrown so the setup engine sees the failure; other exception types are not caught
            ' here and propagate unchanged.
            Throw (InstallException)

        End Try

    End Sub

    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
    End Sub

    Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Copies or removes the source folder's subfolders via frmProgressAction, depending on the
    ''' current action. Nothing happens when the source folder is missing, and a folder without
    ''' subfolders only shows a warning. Failures come back as InstallException carrying the French
    ''' message for the action, and this method never assigns the returned flag.
    ''' </summary>
    Public Function RunCopyFiles() As Boolean

        Dim frmAction As frmProgressAction
        Dim sErrMsg As String = String.Empty
        Dim bStatus As Boolean

        Try

            Dim DirectoryInfo As New DirectoryInfo(m_sSourceDir)

            If (DirectoryInfo.Exists) Then

                ' UBound of an empty array is -1, so this tests that at least one subdirectory
                ' exists.
                If UBound(DirectoryInfo.GetDirectories) > -1 Then

                    frmAction = New frmProgressAction

                    frmAction.SourceDir = m_sSourceDir
                    frmAction.TargetDir = m_sTargetDir

                    Select Case m_typAction

                        Case enmInstallerAction.Install

                            frmAction.FormAction = frmProgressAction.enmFormAction.Copy
                            sErrMsg = "Les fichiers de configuration n'ont pas pu être copiés." + vbCrLf + _
                                      "Contactez le responsable de l'application pour résoudre le problème."

                            ' DoEvents after Show lets the window paint before Start is called on
                            ' the same thread.
                            frmAction.Show()

                            System.Windows.Forms.Application.DoEvents()

                            frmAction.Start()

                        Case enmInstallerAction.Uninstall

                            frmAction.FormAction = frmProgressAction.enmFormAction.Remove
                            sErrMsg = "Les fichiers de configuration n'ont pas pu être supprimés." + vbCrLf + _
                                      "Contactez le responsable de l'application pour résoudre le problème."

                            frmAction.Show()

                            System.Windows.Forms.Application.DoEvents()

                            frmAction.Start()

                    End Select

                Else

                    MsgBox("Attention, le répertoire " + m_sSourceDir + " ne contient pas de sous-répertoires ...")

                End If

            End If

        Catch InstallException As System.Configuration.Install.InstallException

            ' An InstallException passes through unwrapped instead of being caught by the general
            ' handler below.
            Throw (InstallException)

        Catch ex As Exception

            ' A failure before the action is chosen (source path, window) has no message of its own yet.
            If sErrMsg = String.Empty Then sErrMsg = ex.Message
            Throw (New System.Configuration.Install.InstallException(sErrMsg, ex))

        Finally

            ' Close is guarded because frmAction stays Nothing when no form was created, for
            ' example when the source folder is missing.
            Try

                frmAction.Close()

            Catch ex As Exception
            End Try

            frmAction = Nothing

        End Try

        Return (bStatus)

    End Function

    ''' <summary>
    ''' Shows frmAutoGenerateLocalXml modally to collect generator settings for each source
    ''' subfolder whose name has an Autogenerate.xml in the target; declining any of them aborts the
    ''' installation. A missing or empty source, or no matching folder, only shows an informational
    ''' message.
    ''' </summary>
    Public Function RunAutogenerate() As Boolean

        Dim bStatus As Boolean
        Dim sErrMsg As String
        Dim sErrMsg2 As String

        Try

            sErrMsg = "Les paramètres de configuration du générateur d'identifiant n'ont pas pu être installés." + vbCrLf + _
                      "Contactez le responsable de l'application pour résoudre le problème."

            sErrMsg2 = "Le programme d'installation n'a trouvé aucun fichier de configuration valide."

            If (Directory.Exists(m_sSourceDir)) Then

                If (UBound(Directory.GetDirectories(m_sSourceDir)) > -1) Then

                    Select Case m_typAction

                        Case enmInstallerAction.Install

                            Dim DirectoryInfo As New DirectoryInfo(m_sSourceDir)
                            Dim Directory As DirectoryInfo
                            Dim intI As Integer = 0

                            For Each Directory In DirectoryInfo.GetDirectories

                                ' The target path already ends with a backslash from
                                ' InitializeMembers; for target C:\App\ and subfolder Sales, this
                                ' tests C:\App\Sales\Autogenerate.xml.
                                If (System.IO.File.Exists(m_sTargetDir + Directory.Name + "\Autogenerate.xml")) Then

                                    Dim frmAutoGenerateLocalXml As New frmAutoGenerateLocalXml

                                    frmAutoGenerateLocalXml.HwndParent = 0

                                    frmAutoGenerateLocalXml.SourceDir = m_sSourceDir
                                    frmAutoGenerateLocalXml.TargetDir = m_sTargetDir
                                    frmAutoGenerateLocalXml.ThematicName = Directory.Name
                                    frmAutoGenerateLocalXml.ShowDialog()

                                    ' Any outcome other than the Next button is treated as the
                                    ' user declining, and the installation is aborted.
                                    If (frmAutoGenerateLocalXml.FormStatus <> frmAutoGenerateLocalXml.enmFormStatus.ButtonNext) Then

                                        Throw (New System.Configuration.Install.InstallException("L'application ne peut pas être installée sans le renseignement des paramètres demandés." + vbCrLf + vbCrLf + _
                                                                                                 "Contactez le responsable de l'application pour obtenir les paramètres nécessaires au fonctionnement de l'application."))

                                    End If

                                    ' Disposed, or under Mono a message box it owned fails when finalized at exit.
                                    frmAutoGenerateLocalXml.Dispose()
                                    frmAutoGenerateLocalXml = Nothing

                                    ' Counts the folders that were configured, so the code can
                                    ' tell afterwards whether any Autogenerate.xml was found.
                                    intI += 1

                                End If

                            Next

                            If (intI = 0) Then

                                MsgBox(sErrMsg2, MsgBoxStyle.Information, "Générateur d'identifiants")

                            End If

                        Case enmInstallerAction.Uninstall


                    End Select

                Else

                    MsgBox(sErrMsg2, MsgBoxStyle.Information, "Générateur d'identifiants")

                End If

            Else

                MsgBox(sErrMsg2, MsgBoxStyle.Information, "Générateur d'identifiants")

            End If

        Catch InstallException As System.Configuration.Install.InstallException

            Throw (InstallException)

        Catch ex As Exception

            ' Other errors are wrapped with the generic installation message, keeping the original
            ' as the inner exception.
            Throw (New System.Configuration.Install.InstallException(sErrMsg, ex))

        End Try

        Return (bStatus)

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Reads Mode, SourceDir, SourceExt, TargetDir and TargetExt from the context parameters into
    ''' the fields and normalises both paths. Each read sits in its own Try, so one failing
    ''' parameter does not stop the others; the result is always True.
    ''' </summary>
    Private Function InitializeMembers(ByVal pContext As System.Configuration.Install.InstallContext) As Boolean

        Try

            ' When Mode is absent, ToUpper on Nothing throws, the empty Catch swallows it, and the
            ' previous mode is kept.
            Select Case pContext.Parameters.Item("Mode").ToUpper

                Case "FILES"
                    m_typMode = enmInstallerMode.CopyFiles
                Case "AUTOGENERATE"
                    m_typMode = enmInstallerMode.Autogenerate
                Case Else
                    m_typMode = enmInstallerMode.Unknown

            End Select

        Catch ex As Exception
        End Try

        Try
            m_sSourceDir = pContext.Parameters.Item("SourceDir")
        Catch ex As Exception
        End Try

        Try
            ' The extension is appended without a separator: SourceDir C:\cfg and SourceExt \App
            ' give C:\cfg\App, which the next step turns into C:\cfg\App\.
            m_sSourceDir = m_sSourceDir + pContext.Parameters.Item("SourceExt")
        Catch ex As Exception
        End Try

        If Not (m_sSourceDir.EndsWith("\")) Then

            m_sSourceDir = m_sSourceDir + "\"

        End If

        ' A path with one leading backslash gets a second one to become a UNC path, so
        ' \server\share\ turns into \\server\share\; paths already starting with \\ or with a
        ' drive letter are left alone.
        If (m_sSourceDir.StartsWith("\\")) Then
        ElseIf (m_sSourceDir.StartsWith("\")) Then

            m_sSourceDir = "\" + m_sSourceDir

        End If

        Try
            m_sTargetDir = pContext.Parameters.Item("TargetDir")
        Catch ex As Exception
        End Try

        Try
            m_sTargetDir = m_sTargetDir + pContext.Parameters.Item("TargetExt")
        Catch ex As Exception
        End Try

        ' The target is normalised exactly like the source, so RunAutogenerate can append a folder
        ' name directly.
        If Not (m_sTargetDir.EndsWith("\")) Then

            m_sTargetDir = m_sTargetDir + "\"

        End If

        If (m_sTargetDir.StartsWith("\\")) Then
        ElseIf (m_sTargetDir.StartsWith("\")) Then

            m_sTargetDir = "\" + m_sTargetDir

        End If

        Return (True)

    End Function

#End Region

End Class
