' A button that opens a help document from the current thematic's Aide folder. OnClick dispatches
' on Behaviour. OpenDocument builds the file path from the workspace and DocumentName.
' OpenSystemFile checks that the file exists and launches it through DocumentButton.StartDocument,
' falling back to the Open With dialog when no application is associated. Failures reach the user
' as AppException messages shown by OnClick.
Imports System.ComponentModel
Imports Welvoto.Topoforms.Engine.API

Namespace Control
	<ToolboxBitmap(GetType(System.Windows.Forms.Button))> Public Class DocumentAideButton
		Inherits Button

		Private m_sDocumentName As String

		Public Sub New()
		End Sub

		Public Enum BehaviourType
			None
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

		<Category("TopoForms"), Description("DocumentName")> _
			Public Property DocumentName() As String
			Get
				Return m_sDocumentName
			End Get
			Set(ByVal Value As String)
				m_sDocumentName = Value
			End Set
		End Property

		Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
			System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
			Try
				' None matches no case, so such a click only shows the wait cursor briefly.
				Select Case Behaviour
					Case DocumentAideButton.BehaviourType.OpenDocument
						OpenDocument()
				End Select
			Catch oException As AppException
				oException.ShowMsg()
				Exit Sub
			Catch ex As Exception
				Dim oAppExc As New AppException(ex, ResMan.GetString("ERR_UNEXPECTED_ERROR"))
				oAppExc.ShowMsg()
				Exit Sub
			Finally
				System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
			End Try
		End Sub

		Private Sub OpenDocument()
			Dim sPath As String
			Try
				' In VB a Nothing name also equals String.Empty, so an unset name is reported here
				' before any path is built.
				If m_sDocumentName = String.Empty Then Throw New AppException(ResMan.GetString("ERR_DOCNAME_EMPTY"), MessageBoxIcon.Information)

				' Example: thematic Roads and document guide.pdf give the workspace path followed
				' by Thematics\Roads\Aide\guide.pdf. The workspace path is joined directly, so it
				' is expected to end with a separator.
				sPath = App.GetTopoFormsWorkspacePath() & "Thematics\" & App.ThematicName & "\Aide\" & m_sDocumentName

				OpenSystemFile(New IO.FileInfo(sPath))
			Catch oException As AppException
				' Rethrown unchanged so its own text and icon survive; other failures get the
				' open-document text with DocumentName in %0.
				Throw oException
			Catch oException As Exception
				Throw New AppException(oException, ResMan.GetString("ERR_OPEN_DOCUMENT").Replace("%0", DocumentName))
			End Try
		End Sub

		Private Function OpenSystemFile(ByVal fileInfo As IO.FileInfo) As Process
			Try
				' A missing file becomes an informational AppException naming the full path.
				If Not fileInfo.Exists Then
					Throw New AppException(ResMan.GetString("ERR_DOCFILE_NOTEXIST").Replace("%0", fileInfo.FullName), MessageBoxIcon.Information)
				End If

				Return DocumentButton.StartDocument(fileInfo.FullName)
			Catch ex As AppException
				Throw ex
			Catch ex As System.ComponentModel.Win32Exception
				'--- No application is associated, you can use the "open as" dialog
				Try
					' Any other Win32 error, or a failed Open With launch, is passed on to the
					' caller.
					If ex.NativeErrorCode = 1155 Then
						Return Process.Start(Environment.SystemDirectory & "\rundll32.exe", Environment.SystemDirectory & "\shell32.dll,OpenAs_RunDLL " & fileInfo.FullName)
					End If
				Catch
					Throw
				End Try
				Throw
			End Try

			Return Nothing
		End Function
	End Class
End Namespace
