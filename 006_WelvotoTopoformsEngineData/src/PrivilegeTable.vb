''' <summary>
''' Checks the current Windows user's privileges against the table's rows, matching user name and
''' domain (a null in either matches anyone), category and object name. For "object", the row types
''' are bit masks that must hold every requested bit. For "role", any matching row is enough. Other
''' categories and errors return the default.
''' </summary>
Public Class PrivilegeTable
	Inherits Table
	Implements IPrivilegeTable

	#Region "Constructor"
	Public Sub New()
		MyBase.New()
	End Sub
	#End Region

	#Region "Methods"
	Public Function HasPrivilege(ByVal categorie As String, ByVal type As Decimal, ByVal objectName As String, Optional ByVal [default] As Boolean = False) As Boolean Implements IPrivilegeTable.HasPrivilege
		Try
			Dim strUserName As String = System.Windows.Forms.SystemInformation.UserName
			Dim strDomaine As String = System.Windows.Forms.SystemInformation.UserDomainName
			Dim pRows() As IRow = Me.Select("( USER_NAME = '" & Replace(strUserName, "'", "''") & "' Or USER_NAME Is Null  ) AND ( USER_DOMAINE = '" & Replace(strDomaine, "'", "''") & "' Or USER_DOMAINE Is Null  ) AND CATEGORIE = '" & Replace(categorie, "'", "''") & "' AND OBJECT_NAME = '" & Replace(objectName, "'", "''") & "'", "", -1)

			Select Case categorie
				Case "object"
					Dim pRow As IRow
					For Each pRow In pRows
						' For example, a row type of 6 grants a request for 2, since 6 And 2 = 2,
						' but does not grant a request for 1, since 6 And 1 = 0.
						If (pRow("type") And type) = type Then Return True
					Next pRow

					Return False

				Case "role"
					Return pRows.Length > 0

			End Select
		Catch
			Return [default]
		End Try

		Return [default]
	End Function
	#End Region
End Class
