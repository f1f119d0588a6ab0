''' <summary>
''' Module containing global function and variables
''' </summary>
Friend Module modGlobal
    ''' <summary>
    ''' Filled lazily by Initialize on the first use of ResMan.
    ''' </summary>
    Private m_pResMan As Resources.ResourceManager
    Private m_bInitialized As Boolean

    ''' <summary>
    ''' Resource file for Error messages.
    ''' </summary>
    Public ReadOnly Property ResMan() As Resources.ResourceManager
        Get
            If Not m_bInitialized Then Initialize()
            Return m_pResMan
        End Get
    End Property

    ''' <summary>
    ''' Entrypoint pour lancer l'installation
    ''' </summary>
    <STAThread()> Public Sub Main()
        Try
            Dim sargs() As String
            Dim pInstaller As New clsInstaller
            ' Everything after the executable name as one string, as typed (Command() would quote
            ' an argument holding a space). Its fields are split on "|" and are not trimmed.
            Dim sCommand As String = String.Join(" ", Environment.GetCommandLineArgs(), 1, Environment.GetCommandLineArgs().Length - 1)

            sargs = Split(sCommand, "|")

            ' Three or four fields are accepted (UBound 2 or 3). For example
            ' "FILES|c:\A\|d:\A\" gives UBound 2, and any extra "|" raises it past 3.
            If UBound(sargs) < 2 Or UBound(sargs) > 3 Then
                MsgBox("Cette application nécessite les paramètres suivants:" & vbCrLf & _
                       vbCrLf & _
                       "mode|sourcedir|targetdir|action(optional)" & vbCrLf & _
                       vbCrLf & _
                       "mode= Mode de travail (FILES ou AUTOGENERATE)" & vbCrLf & _
                       "sourcedir= Chemin répertoire SOURCE (avec slash)" & vbCrLf & _
                       "targetdir= Chemin répertoire CIBLE (avec slash)" & vbCrLf & _
                       "action(optionel)= Type d'action (INSTALL ou UNINSTALL). INSTALL par defaut." & vbCrLf & _
                       vbCrLf & _
                       "Utiliser le caractère | comme séparateur d'arguments." & vbCrLf & _
                       "Exemple: 'copy|c:\MonRep\|d:\MonRep\|uninstall'", MsgBoxStyle.Information, "Arguments")
                Exit Sub
            End If

            '-------------------------
            'Initialisation de l'installer
            Try
                ' A mode other than FILES or AUTOGENERATE leaves InstallMode as clsInstaller
                ' initialised it.
                Select Case sargs(0).ToUpper
                    Case "FILES"
                        pInstaller.InstallMode = clsInstaller.enmInstallerMode.CopyFiles
                    Case "AUTOGENERATE"
                        pInstaller.InstallMode = clsInstaller.enmInstallerMode.Autogenerate
                End Select
            Catch pExc As Exception
                ' Used only if the setter throws.
                pInstaller.InstallMode = clsInstaller.enmInstallerMode.CopyFiles
            End Try

            Try
                ' A failing setter is ignored and the property keeps its previous value. Paths are
                ' made absolute, as Mono maps the "\" joined to them only in an absolute path.
                pInstaller.SourceDir = IO.Path.GetFullPath(sargs(1))
            Catch pExc As Exception
            End Try

            Try
                pInstaller.TargetDir = IO.Path.GetFullPath(sargs(2))
            Catch pExc As Exception
            End Try

            Try
                ' With only three fields, sargs(3) is out of range. The handler then sets the
                ' Install default.
                Select Case sargs(3).ToUpper
                    Case "INSTALL"
                        pInstaller.InstallAction = clsInstaller.enmInstallerAction.Install
                    Case "UNINSTALL"
                        pInstaller.InstallAction = clsInstaller.enmInstallerAction.Uninstall
                    Case Else
                        pInstaller.InstallAction = clsInstaller.enmInstallerAction.Install
                End Select
            Catch pExc As Exception
                pInstaller.InstallAction = clsInstaller.enmInstallerAction.Install
            End Try

            '------------------------
            'Exécution de l'installer
            Select Case pInstaller.InstallMode
                Case clsInstaller.enmInstallerMode.CopyFiles
                    pInstaller.RunCopyFiles()
                Case clsInstaller.enmInstallerMode.Autogenerate
                    ' Autogenerate mode always performs the file copy first.
                    pInstaller.RunCopyFiles()
                    pInstaller.RunAutogenerate()
            End Select

        Catch pErr As clsError
            ' clsError derives from Exception, so this handler must stay ahead of the general
            ' one or it is never reached.
            MsgBox(pErr.Message, , "Advanced Error")
        Catch pInstErr As Configuration.Install.InstallException
            ' Copy and remove failures reach here as InstallException. Their messages already
            ' name the folder concerned.
            MsgBox(pInstErr.Message, , "Install.InstallException")
        Catch pExc As Exception
            MsgBox(pExc.Message, , "Exception")

        End Try

    End Sub

    ''' <summary>
    ''' Module initialization
    ''' </summary>
    Private Sub Initialize()
        If m_bInitialized Then Return

        ' The base name must match the embedded resource's full name, or each GetString call
        ' fails.
        m_pResMan = New Resources.ResourceManager("Welvoto.tfEXEInstaller.Resource", GetType(modGlobal).Assembly)

        m_bInitialized = True
    End Sub

End Module
