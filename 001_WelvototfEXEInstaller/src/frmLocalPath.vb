' Lets the user choose a local directory, pre-filled from the Path value under
' HKLM\SOFTWARE\WELVOTO\TOPOFORMS\LOCAL when the form loads. The folder can be picked through a
' browse dialog, either from the button or from the public ShowFolder call. On Next, the choice is
' checked, written back to the registry with a trailing backslash, and then the form hides itself.
' The caller reads FormStatus and SourceDir after the form is hidden, so these two properties are
' the form's only output.
Imports System.IO
Imports Microsoft.Win32
Public Class frmLocalPath

    Public Sub New()
        MyBase.New()

        'Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

    End Sub

#Region "Enumeration et structures"
    Public Enum enmFormStatus
        Unknown
        ButtonNext
        ButtonCancel
    End Enum
#End Region

#Region "Attributs privés"
    Private m_sSourceDir As String
    ''' <summary>
    ''' Stays Unknown unless one of the two button handlers runs, so a caller can tell a completed
    ''' choice from a cancel or any other close.
    ''' </summary>
    Private m_typFormStatus As enmFormStatus = enmFormStatus.Unknown
#End Region

#Region "Constantes"
    Private Const c_sMsgTitle As String = "Répertoire du générateur d'identifiants"
#End Region

#Region "Propriétés"
    Public Property FormStatus() As enmFormStatus
        Get
            Return m_typFormStatus
        End Get
        Set(ByVal Value As enmFormStatus)
            m_typFormStatus = Value
        End Set
    End Property

    Public Property SourceDir() As String
        Get
            Return m_sSourceDir
        End Get
        Set(ByVal Value As String)
            m_sSourceDir = Value
        End Set
    End Property
#End Region

#Region "Méthodes privees"
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim oPathSubKey As RegistryKey
            Dim oRegKey As RegistryKey = Registry.LocalMachine

            ' If the key is missing, OpenSubKey returns Nothing and the next line throws; the
            ' empty Catch swallows that, leaving the text box empty.
            oPathSubKey = oRegKey.OpenSubKey("SOFTWARE\WELVOTO\TOPOFORMS\LOCAL")
            txtTarget.Text = oPathSubKey.GetValue("Path", "")
            oPathSubKey.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Hiding rather than closing keeps the form object alive, so the caller can still read
        ' FormStatus.
        m_typFormStatus = enmFormStatus.ButtonCancel
        Me.Hide()
    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        Dim oCurCursor As Windows.Forms.Cursor
        Try
            oCurCursor = Windows.Forms.Cursor.Current
            Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
            ' DoEvents lets the wait cursor be drawn before the validation and registry work
            ' begins.
            Windows.Forms.Application.DoEvents()

            'Verification des parametres saisis
            With Me
                ' Checking for an empty entry first gives it its own message instead of the "does
                ' not exist" one.
                If .txtTarget.TextLength = 0 Then
                    Throw New clsError("Un paramètre n'a pas été saisi correctement")
                End If
                If IO.Directory.Exists(.txtTarget.Text) Then

                    'Traider les parametres saisis en consequence
                    If Me.MainProcess Then
                        ' The text is stored as typed, so SourceDir may lack the trailing
                        ' backslash the registry copy always has: entering C:\Data stores C:\Data\
                        ' in the registry but C:\Data here.
                        m_sSourceDir = .txtTarget.Text

                        m_typFormStatus = enmFormStatus.ButtonNext
                        Me.Hide()
                    End If
                Else
                    Throw New clsError("Le répertoire sélectionné n'existe pas.")
                End If
            End With
        Catch ex As clsError
            ex.ShowMsg(c_sMsgTitle)
        Catch ex As Exception
            Dim oError As clsError

            oError = New clsError(ex)
            oError.ShowMsg(c_sMsgTitle)
        Finally
            'Reinit le curseur
            Windows.Forms.Cursor.Current = oCurCursor
        End Try
    End Sub

    Private Sub btnFileTarget_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFileTarget.Click
        Try
            With Me.dlgDialog
                .Description = "ATTENTION: Le répertoire doit permettre la modification de" & _
                                "s fichiers copiés pour l'ensemble des utilisateurs de l'application."
                ' Only an OK result with a non-empty path changes the text box; cancelling the
                ' dialog keeps the previous entry.
                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    If .SelectedPath.Length > 0 Then
                        ' A drive root such as C:\ already ends with a backslash and is kept as
                        ' is, while C:\Data becomes C:\Data\.
                        If .SelectedPath.EndsWith("\") Then
                            Me.txtTarget.Text = .SelectedPath
                        Else
                            Me.txtTarget.Text = .SelectedPath & "\"
                        End If
                        Try
                            ' Failing to change the process current directory is ignored, since
                            ' the chosen path is already in the text box.
                            Environment.CurrentDirectory = .SelectedPath
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End With

        Catch ex As clsError
            ex.ShowMsg()
        Catch ex As Exception
            Dim oError As clsError

            oError = New clsError(ex)
            oError.ShowMsg()
        End Try
    End Sub

    ''' <summary>
    ''' Same browse logic as btnFileTarget_Click, but errors are rethrown as clsError for the caller
    ''' to handle instead of being shown here.
    ''' </summary>
    Public Sub ShowFolder()
        Try
            With Me.dlgDialog
                .Description = "ATTENTION: Le répertoire doit permettre la modification de" & _
                                "s fichiers copiés pour l'ensemble des utilisateurs de l'application."
                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    If .SelectedPath.Length > 0 Then
                        If .SelectedPath.EndsWith("\") Then
                            Me.txtTarget.Text = .SelectedPath
                        Else
                            Me.txtTarget.Text = .SelectedPath & "\"
                        End If
                        Try
                            Environment.CurrentDirectory = .SelectedPath
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End With

        Catch ex As clsError
            Throw ex
        Catch ex As Exception
            Throw New clsError(ex)
        End Try
    End Sub

    Private Function MainProcess() As Boolean
        Try

            'Mettre a jour la base de registre
            UpdateRegistry()

            Return True
        Catch ex As clsError
            'Propager l'erreur
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Opens the key writable and creates it if it is absent, then writes Path with exactly one
    ''' trailing backslash added when needed; any failure becomes a clsError naming the key.
    ''' </summary>
    Private Function UpdateRegistry() As Boolean
        Dim oPathSubKey As RegistryKey = Nothing
        Try

            Dim oRegKey As RegistryKey

            oRegKey = Registry.LocalMachine

            oPathSubKey = oRegKey.OpenSubKey("SOFTWARE\WELVOTO\TOPOFORMS\LOCAL", True)
            'Si la clé n'existe pas encore alors la créer
            If oPathSubKey Is Nothing Then
                ' Registry key names are case-insensitive, so "Local" here names the same key that
                ' the Load handler reads as "LOCAL".
                oPathSubKey = oRegKey.CreateSubKey("SOFTWARE\WELVOTO\TOPOFORMS\Local")
                ' Flush forces the new key to storage right away instead of waiting for the system
                ' to write it.
                oPathSubKey.Flush()
            End If

            'Positionner les valeurs obligatoires
            If txtTarget.Text.EndsWith("\") Then
                oPathSubKey.SetValue("Path", txtTarget.Text)
            Else
                oPathSubKey.SetValue("Path", txtTarget.Text & "\")
            End If

            Return True
        Catch ex As Exception
            'Lever une erreur
            Throw New clsError(ex, "La clé suivante n'a pas pu être mise à jour dans la base de registre:" & vbNewLine _
                                    & "'LOCALMACHINE\SOFTWARE\WELVOTO\TOPOFORMS\LOCAL\' -> 'Path'")
        Finally
            ' The Finally block closes the key on both success and failure, including a key just
            ' created above.
            If Not oPathSubKey Is Nothing Then
                oPathSubKey.Close()
            End If
        End Try
    End Function
#End Region

End Class
