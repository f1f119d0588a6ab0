Imports Welvoto.Topoforms.Engine.API

Namespace Control
	Partial Public Class DocumentButton

		''' <summary>
		''' Lets the user pick a file and writes it into the first bound row: the path relative
		''' to App.DocumentPath goes into the path column when one is set (the name column then
		''' gets the file name), else into the name column.
		''' </summary>
		Protected Sub SelectDocument()
			Try
				If m_sDocumentNameColumn = String.Empty Then Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_EMPTY"), MessageBoxIcon.Information)
				If m_pRows(0).Table.Column(m_sDocumentNameColumn) Is Nothing Then Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_TABLE").Replace("%0", m_pRows(0).Table.Name), MessageBoxIcon.Information)
				If m_sDocumentPathColumn <> String.Empty AndAlso m_pRows(0).Table.Column(m_sDocumentPathColumn) Is Nothing Then Throw New AppException(ResMan.GetString("ERR_DOCCOLUMN_TABLE").Replace("%0", m_pRows(0).Table.Name), MessageBoxIcon.Information)

				Dim oDialog As New OpenFileDialog
				If App.DocumentPath <> String.Empty Then oDialog.InitialDirectory = App.DocumentPath
				If oDialog.ShowDialog() <> DialogResult.OK Then Exit Sub

				Dim sFile As String = oDialog.FileName
				If App.DocumentPath <> String.Empty Then
					Dim sBase As String = IO.Path.GetFullPath(App.DocumentPath).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
					If sFile.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then sFile = sFile.Substring(sBase.Length)
				End If

				If m_sDocumentPathColumn = String.Empty Then
					m_pRows(0).Item(m_sDocumentNameColumn) = sFile
				Else
					m_pRows(0).Item(m_sDocumentPathColumn) = sFile
					m_pRows(0).Item(m_sDocumentNameColumn) = IO.Path.GetFileName(sFile)
				End If
				m_pRows(0).ValueUpdated()
			Catch oException As AppException
				Throw oException
			Catch ex As Exception
				Throw New AppException(ex, ResMan.GetString("ERR_SELECT_DOCUMENT"))
			End Try
		End Sub

	End Class
End Namespace
