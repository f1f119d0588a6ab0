' Links a record to a document or folder on disk. The DocumentNameColumn and DocumentPathColumn
' settings are stored locally and also pushed to the base class. OnClick dispatches on Behaviour.
' OpenDocument reads the path from the path column when one is set, otherwise from the name
' column, and resolves it against Engine.App.DocumentPath before opening it. SelectFolder lets the
' user pick a folder and writes it back, relative to that same DocumentPath. Errors become
' AppException messages built from ResMan resources, and OnClick shows them.
Option Explicit On

Imports Welvoto.Topoforms.Engine.API
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms

Namespace Control
<ToolboxBitmap(GetType(System.Windows.Forms.Button))> _
Partial Public Class DocumentButton
    Inherits Welvoto.Topoforms.Engine.Control.DocumentButton

    ''' <summary>
    ''' Shadows the base Behaviour with its own values; they are compared one at a time by Select
    ''' Case, so they are not flags.
    ''' </summary>
    Public Enum BehaviourType
        None = 0
        SelectDocument = 1
        OpenDocument = 2
        SelectFolder = 3
    End Enum

    ''' <summary>
    ''' Each value is mirrored into the base class by its property setter so that both classes see
    ''' the same column names.
    ''' </summary>
    Private m_sDocumentNameColumn As String
    Private m_sDocumentPathColumn As String

    <Description("Behaviour"), Category("TopoForms")> _
    Public Shadows Property Behaviour() As BehaviourType
        Get
            Return Me.m_behaviour
        End Get
        Set(ByVal enumValue As BehaviourType)
            Me.m_behaviour = enumValue
        End Set
    End Property

    <Description("DocumentNameColumn"), Category("TopoForms")> _
    Public Property DocumentNameColumn() As String
        Get
            Return Me.m_sDocumentNameColumn
        End Get
        Set(ByVal Value As String)
            Me.m_sDocumentNameColumn = Value
            MyBase.DocumentNameColumn = Value
        End Set
    End Property


    <Description("DocumentPathColumn"), Category("TopoForms")> _
    Public Property DocumentPathColumn() As String
        Get
            Return Me.m_sDocumentPathColumn
        End Get
        Set(ByVal Value As String)
            Me.m_sDocumentPathColumn = Value
            MyBase.DocumentPathColumn = Value
        End Set
    End Property

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        Cursor.Current = Cursors.WaitCursor

        Try

            ' With no bound rows there is no record to read or update; the cursor is still
            ' restored in Finally.
            If Me.m_pRows.Length = 0 Then Exit Sub
            Select Case Me.Behaviour
                Case BehaviourType.OpenDocument
                    OpenDocument()
                Case BehaviourType.SelectDocument
                    SelectDocument()
                Case BehaviourType.SelectFolder
                    SelectFolder()
            End Select

        Catch appExcep As AppException
            ' Errors are shown and swallowed here, so none escape the click.
            appExcep.ShowMsg()
        Catch ex As Exception
            Dim appExcep As New AppException(ex, ResMan.GetString("ERR_UNEXPECTED_ERROR"))
            appExcep.ShowMsg()
            Exit Sub
        Finally
            Cursor.Current = Cursors.Default
        End Try

    End Sub


    ''' <summary>
    ''' A DBNull value does nothing. Otherwise the stored path is tried relative to
    ''' Engine.App.DocumentPath first and then as written, and a missing file or folder raises an
    ''' AppException.
    ''' </summary>
    Private Sub OpenDocument()
        Dim sDocPath As String = String.Empty
        Try
            If String.IsNullOrEmpty(Me.m_sDocumentNameColumn) Then
                Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_EMPTY"), MessageBoxIcon.Information)
            End If
            If Me.m_pRows(0).Table.Column(Me.m_sDocumentNameColumn) Is Nothing Then
                Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_TABLE").Replace("%0", Me.m_pRows(0).Table.Name), MessageBoxIcon.Information)
            End If

            Dim pDocPathObject As Object
            If Me.m_sDocumentPathColumn <> String.Empty Then
                If Me.m_pRows(0).Table.Column(Me.m_sDocumentPathColumn) Is Nothing Then
                    Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_TABLE").Replace("%0", Me.m_pRows(0).Table.Name), MessageBoxIcon.Information)
                End If
                pDocPathObject = Me.m_pRows(0).Item(Me.m_sDocumentPathColumn)
            Else
                pDocPathObject = Me.m_pRows(0).Item(Me.m_sDocumentNameColumn)
            End If

            If Not TypeOf (pDocPathObject) Is DBNull Then
                sDocPath = CStr(pDocPathObject)
                ' E.g. DocumentPath C:\Docs and value a.pdf tries C:\Docs\a.pdf first, then a.pdf
                ' as given, which is relative to the current directory unless it is absolute.
                If Engine.App.DocumentPath <> String.Empty Then
                    If File.Exists(Engine.App.DocumentPath & "\" & sDocPath) Or Directory.Exists(Engine.App.DocumentPath & "\" & sDocPath) Then
                        sDocPath = Engine.App.DocumentPath & "\" & sDocPath
                        ' StartDocument (Process.Start; xdg-open under Mono) opens a file or folder with the
                        ' desktop's default handler.
                        StartDocument(sDocPath)
                    ElseIf File.Exists(sDocPath) Or Directory.Exists(sDocPath) Then
                        StartDocument(sDocPath)
                    Else
                        Throw New AppException("Le fichier/répertoire " + sDocPath + " est introuvable.")
                    End If
                Else
                    If File.Exists(sDocPath) Or Directory.Exists(sDocPath) Then
                        StartDocument(sDocPath)
                    Else
                        Throw New AppException("Le fichier/répertoire " + sDocPath + " est introuvable.")
                    End If
                End If
            End If
        Catch appExcep As AppException
            Throw appExcep
        Catch ex As Exception
            ' sDocPath is declared outside the Try so the message shows the last resolved path,
            ' which may still be empty.
            Throw New AppException(ex, ResMan.GetString("ERR_OPEN_DOCUMENT").Replace("%0", sDocPath))
        End Try
    End Sub

    ''' <summary>
    ''' Starts the file with its default handler. On a Win32Exception with native code 1155, it
    ''' retries through rundll32 with shell32's OpenAs_RunDLL, which shows the Windows Open With
    ''' dialog. Any other code, or a failed retry, returns Nothing.
    ''' </summary>
    Private Function OpenSystemFile(ByVal fileInfo As System.IO.FileInfo) As System.Diagnostics.Process
        Try
            If Not fileInfo.Exists Then
                Throw New AppException(ResMan.GetString("ERR_DOCFILE_NOTEXIST").Replace("%0", fileInfo.FullName), MessageBoxIcon.Information)
            End If
            Return Process.Start(fileInfo.FullName)
        Catch appExcep As AppException
            Throw appExcep
        Catch win32Excep As Win32Exception
            Try
                If win32Excep.NativeErrorCode = 1155 Then
                    Return Process.Start(Environment.SystemDirectory + "\rundll32.exe", Environment.SystemDirectory + "\shell32.dll,OpenAs_RunDLL " + fileInfo.FullName)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Checks that the configured columns exist in the first row's table, then opens a folder
    ''' browser that starts at Engine.App.DocumentPath and allows new folders.
    ''' </summary>
    Private Sub SelectFolder()
        Try
            If String.IsNullOrEmpty(Me.m_sDocumentNameColumn) Then
                Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_EMPTY"), MessageBoxIcon.Information)
            End If
            If String.IsNullOrEmpty(Me.m_sDocumentNameColumn) Then
                Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_EMPTY"), MessageBoxIcon.Information)
            End If

            If Me.m_pRows(0).Table.Column(Me.m_sDocumentNameColumn) Is Nothing Then
                Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_TABLE").Replace("%0", Me.m_pRows(0).Table.Name), MessageBoxIcon.Information)
            End If

            If Me.m_sDocumentPathColumn <> String.Empty Then
                If Me.m_pRows(0).Table.Column(Me.m_sDocumentPathColumn) Is Nothing Then
                    Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_TABLE").Replace("%0", Me.m_pRows(0).Table.Name), MessageBoxIcon.Information)
                End If
            End If

            Dim oBrowser As New FolderBrowserDialog
            oBrowser.SelectedPath = Engine.App.DocumentPath
            oBrowser.ShowNewFolderButton = True
            If oBrowser.ShowDialog() = DialogResult.OK Then
                Dim strSelDir As String
                ' The folder is stored relative to DocumentPath: DocumentPath C:\Docs and a
                ' selection of C:\Docs\Site1 give Site1, with or without a trailing backslash;
                ' with no DocumentPath the full path is stored.
                If Engine.App.DocumentPath = String.Empty Then
                    strSelDir = oBrowser.SelectedPath
                ElseIf Engine.App.DocumentPath.EndsWith("\") Then
                    strSelDir = oBrowser.SelectedPath.Replace(Engine.App.DocumentPath, "")
                Else
                    strSelDir = oBrowser.SelectedPath.Replace(Engine.App.DocumentPath + "\", "")
                End If
                ' With a path column, the folder goes there and the name column is blanked;
                ' without one, the name column holds the folder.
                If Me.m_sDocumentPathColumn = String.Empty Then
                    Me.m_pRows(0).Item(Me.m_sDocumentNameColumn) = strSelDir
                Else
                    Me.m_pRows(0).Item(Me.m_sDocumentPathColumn) = strSelDir
                    Me.m_pRows(0).Item(Me.m_sDocumentNameColumn) = ""
                End If
                ' Signals the change after both columns are written, so listeners see a consistent
                ' pair.
                Me.m_pRows(0).ValueUpdated()
            End If
        Catch appExcep As AppException
            Throw appExcep
        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_SELECT_DOCUMENT"))
        End Try
    End Sub



End Class
End Namespace
