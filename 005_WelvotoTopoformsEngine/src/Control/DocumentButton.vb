' A button that opens the document named in a column of the bound row. OnClick does nothing
' without rows and otherwise dispatches on Behaviour. OpenDocument reads the path or name column
' of the first row, resolves it under App.DocumentPath when that is set, and passes it to
' StartDocument, which DocumentAideButton also calls. Failures become AppException messages shown
' by OnClick.
Imports System.ComponentModel
Imports Welvoto.Topoforms.Engine.API

Namespace Control
	<ToolboxBitmap(GetType(System.Windows.Forms.Button))> Partial Public Class DocumentButton
		Inherits Button

		Private m_sDocumentNameColumn As String
		Private m_sDocumentPathColumn As String

		Public Sub New()
		End Sub

		Public Enum BehaviourType
			None
			SelectDocument
			OpenDocument
		End Enum

		<Category("TopoForms"), Description("Behaviour")> _
		Public Shadows Property Behaviour() As BehaviourType
			Get
				Return m_Behaviour
			End Get
			Set(ByVal Value As BehaviourType)
				m_Behaviour = Value
			End Set
		End Property

		<Category("TopoForms"), Description("DocumentNameColumn")> _
		Public Property DocumentNameColumn() As String
			Get
				Return m_sDocumentNameColumn
			End Get
			Set(ByVal Value As String)
				m_sDocumentNameColumn = Value
			End Set
		End Property

		<Category("TopoForms"), Description("DocumentPathColumn")> _
		Public Property DocumentPathColumn() As String
			Get
				Return m_sDocumentPathColumn
			End Get
			Set(ByVal Value As String)
				m_sDocumentPathColumn = Value
			End Set
		End Property

		Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
			System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

			Try
				' With no bound row the click does nothing, though Finally still restores the
				' cursor.
				If m_pRows.Length = 0 Then Exit Sub

				Select Case Behaviour
					Case DocumentButton.BehaviourType.OpenDocument
						OpenDocument()
					Case DocumentButton.BehaviourType.SelectDocument
						SelectDocument()
				End Select
			Catch oException As AppException
				oException.ShowMsg()
			Catch ex As Exception
				Dim oAppExc As New AppException(ex, ResMan.GetString("ERR_UNEXPECTED_ERROR"))
				oAppExc.ShowMsg()
			Finally
				System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
			End Try
		End Sub

		Private Sub OpenDocument()
			Dim sDocPath As String = String.Empty

			Try
				' The name column must be configured and present in the first row's table, even
				' when the path column supplies the value.
				If m_sDocumentNameColumn = String.Empty Then Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_EMPTY"), MessageBoxIcon.Information)
				If m_pRows(0).Table.Column(m_sDocumentNameColumn) Is Nothing Then Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_TABLE").Replace("%0", m_pRows(0).Table.Name), MessageBoxIcon.Information)

				Dim objName As Object
				' A configured path column wins: its value, not the name column's, is what gets
				' opened.
				If m_sDocumentPathColumn <> String.Empty Then
					If m_pRows(0).Table.Column(m_sDocumentPathColumn) Is Nothing Then Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_TABLE").Replace("%0", m_pRows(0).Table.Name), MessageBoxIcon.Information)
					objName = m_pRows(0)(m_sDocumentPathColumn)
				Else
					objName = m_pRows(0)(m_sDocumentNameColumn)
				End If

				' A DBNull or empty value ends the click without any message.
				If TypeOf objName Is DBNull Then sDocPath = String.Empty Else sDocPath = CType(objName, String)
				If sDocPath = String.Empty Then Exit Sub

				' Example: with DocumentPath C:\Docs, the value a\b.pdf resolves to
				' C:\Docs\a\b.pdf and passes. The value ..\x.pdf resolves to C:\x.pdf, which does
				' not start with C:\Docs\, so it is reported as not existing. The trailing
				' backslash on the base keeps C:\DocsOther from counting as inside C:\Docs.
				If App.DocumentPath <> String.Empty Then
					Dim sBasePath As String = IO.Path.GetFullPath(App.DocumentPath.TrimEnd("\"c) & "\")
					sDocPath = App.DocumentPath & "\" & sDocPath
					Dim sFullDocPath As String = IO.Path.GetFullPath(sDocPath)
					If Not sFullDocPath.StartsWith(sBasePath, StringComparison.OrdinalIgnoreCase) Then
						Throw New AppException(ResMan.GetString("ERR_DOCFILE_NOTEXIST").Replace("%0", sDocPath), MessageBoxIcon.Information)
					End If
					sDocPath = sFullDocPath
				End If

				StartDocument(sDocPath)
			Catch oException As AppException
				Throw oException
			Catch ex As Exception
				Throw New AppException(ex, ResMan.GetString("ERR_OPEN_DOCUMENT").Replace("%0", sDocPath))
			End Try
		End Sub

		''' <summary>
		''' Process.Start of a document or folder. Mono on Linux hands neither to the desktop's opener, so
		''' xdg-open is started with it there (a backslash read as a separator).
		''' </summary>
		Protected Friend Shared Function StartDocument(ByVal sPath As String) As Process
			' Off Unix, or when the path is not an existing file or folder, the path goes straight
			' to Process.Start. On Unix, backslashes become slashes and the path is quoted so
			' spaces survive: docs\a b.pdf becomes xdg-open "docs/a b.pdf".
			If Environment.OSVersion.Platform <> PlatformID.Unix OrElse Not (IO.File.Exists(sPath) OrElse IO.Directory.Exists(sPath)) Then Return Process.Start(sPath)
			Return Process.Start("xdg-open", """" & sPath.Replace("\"c, "/"c) & """")
		End Function

		Private Function OpenSystemFile(ByVal fileInfo As IO.FileInfo) As Process
			Try
				If Not fileInfo.Exists Then
					Throw New AppException(ResMan.GetString("ERR_DOCFILE_NOTEXIST").Replace("%0", fileInfo.FullName), MessageBoxIcon.Information)
				End If

				' Unlike OpenDocument, this calls Process.Start directly rather than
				' StartDocument.
				Return Process.Start(fileInfo.FullName)
			Catch ex As AppException
				Throw ex
			Catch ex As System.ComponentModel.Win32Exception
				'--- No application is associated, you can use the "open as" dialog
				Try
					' Any other Win32 error, or a failed Open With launch, is swallowed, and the
					' function returns Nothing instead of throwing.
					If ex.NativeErrorCode = 1155 Then
						Return Process.Start(Environment.SystemDirectory & "\rundll32.exe", Environment.SystemDirectory & "\shell32.dll,OpenAs_RunDLL " & fileInfo.FullName)
					End If
				Catch
				End Try
			End Try

			Return Nothing
		End Function
	End Class
End Namespace
