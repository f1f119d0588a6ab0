''' <summary>
''' Holds a resource manager for this assembly's xmlData resources, created on first use, and a
''' helper that fills bracketed placeholders in an expression from a row.
''' </summary>
Public Module modGlobal
	#Region "Declarations"
	Private m_bInitialized As Boolean
	Private m_pResMan As System.Resources.ResourceManager
	#End Region

	#Region "Properties"
	Public ReadOnly Property ResMan() As System.Resources.ResourceManager
		Get
			If m_bInitialized = False Then
				Initialize()
			End If

			ResMan = m_pResMan
		End Get
	End Property
	#End Region

	#Region "Methods"
	''' <summary>
	''' Returns empty when the row is Nothing or when any placeholder's value is DBNull. For
	''' example, ID = '[CODE]' with CODE = A1 gives ID = 'A1', and single quotes in values are
	''' doubled.
	''' </summary>
	Public Function UpdateWhereClause(ByVal pRow As IRow, ByVal expression As String) As String
		If pRow Is Nothing Then Return String.Empty

		Dim newExpression As String = expression
		Dim pos1 As Integer, pos2 As Integer
		Dim startPos As Integer = 1
		pos1 = InStr(startPos, newExpression, "[")
		pos2 = InStr(startPos, newExpression, "]")

		Dim key As String
		Dim value As String
		While pos1 <> 0 AndAlso pos2 <> 0
			' InStr positions are 1-based, so Substring(pos1) starts just after the opening
			' bracket, and the length takes every character before the closing one.
			key = newExpression.Substring(pos1, pos2 - pos1 - 1)

			If TypeOf pRow.Item(key) Is DBNull Then
				Return String.Empty
			Else
				' Only this placeholder is replaced, and the search resumes after the inserted value.
				value = Replace(CStr(pRow.Item(key)), "'", "''")
				newExpression = newExpression.Substring(0, pos1 - 1) & value & newExpression.Substring(pos2)
				startPos = pos1 + Len(value)
			End If

			pos1 = InStr(startPos, newExpression, "[")
			pos2 = InStr(startPos, newExpression, "]")
		End While

		Return newExpression
	End Function

	Private Sub Initialize()
		If m_bInitialized = True Then Exit Sub

		m_pResMan = New System.Resources.ResourceManager("Welvoto.Topoforms.Engine.xmlData", GetType(modGlobal).Assembly)

		m_bInitialized = True
	End Sub
	#End Region
End Module
