' Implements a row request that reads rows from a table named in XML configuration, optionally
' narrowed by a filter whose where clause holds bracketed placeholders. Create resolves the table
' through the parent's workspace and builds the filter from the referenced query_node element.
' GetRows fills each placeholder from the given row, runs the select, and restores the template
' clause. It can also drop rows that repeat a value in the column named by column_distinct. GetRow
' returns the first of those rows, while CreateRow and UpdateRelation do nothing.
Imports System.Xml
Imports System.Windows.Forms

Namespace Tool

Public Class QueryTable
    Implements Engine.Tool.IRowRequest

#Region "Service Object"
    Protected m_pParent As Engine.IObject
    Protected m_pXmlElement As XmlElement

    ''' <summary>
    ''' Filled in Create; Identifier, Attribute and the duplicate check in GetRows read it.
    ''' </summary>
    Protected m_pAttributes As Hashtable = New Hashtable
    Protected m_pTable As Engine.Data.ITable
    ''' <summary>
    ''' Nothing when the XML has no query_node; GetRows then selects the whole table.
    ''' </summary>
    Protected m_pFilter As Engine.Tool.IFilter

	Public Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Engine.IObject.Create
		m_pParent = Parent
		m_pXmlElement = XMLElement
		Dim pXml As New Engine.API.XML(XMLElement)

		'' Get Attributes
		pXml.SetAttribute(m_pAttributes, "dataset_name", String.Empty, "empty")
		pXml.SetAttribute(m_pAttributes, "table_name", Nothing, "empty")
		pXml.SetAttribute(m_pAttributes, "column_distinct", String.Empty, "empty")

		'' Create Filter
		Try
			' The lookup goes through Workspace, so the parent must be an IDataObject. A missing
			' table or any lookup error is only traced, which leaves m_pTable as Nothing, so
			' GetRow later returns Nothing and GetRows an empty array.
			m_pTable = Workspace.Dataset(CStr(Attribute("dataset_name"))).Table(CStr(Attribute("table_name")))
			If m_pTable Is Nothing Then
				Throw New Engine.API.AppException(Engine.Data.modGlobal.ResMan.GetString("ERR_TOOL_TABLE_NOT_FOUND_").Replace("%0", CStr(Attribute("table_name"))), m_pXmlElement, Windows.Forms.MessageBoxIcon.Error)
			End If

		Catch ex As Engine.API.AppException
			Engine.App.Trace(ex, Engine.App.logSeverity.[Error])
		Catch ex As Exception
			Engine.App.Trace(Engine.Data.modGlobal.ResMan.GetString("ERR_TOOL_GET_TABLE_ERROR_"), Engine.App.logSeverity.[Error], Nothing, m_pXmlElement, CStr(Attribute("relation_name")), ex.Message)
		End Try

		' Runs even when the table was not found.
		CreateFilter(pXml.LoadReferenceTag("query_node", False, False, True))

	End Sub

	Public Sub Destroy() Implements Engine.IObject.Destroy

	End Sub

    Public ReadOnly Property Identifier() As String Implements Engine.IObject.Identifier
        Get
            ' Precedence is identifier, then name, then the XML element's tag name.
            If m_pAttributes.Contains("identifier") Then
                Return CStr(m_pAttributes.Item("identifier"))
            ElseIf m_pAttributes.Contains("name") Then
                Return CStr(m_pAttributes.Item("name"))
            Else
                Return m_pXmlElement.Name
            End If
        End Get
    End Property

    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
		Get
			Try
				If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes.Item(Name)

			Catch ex As Exception
				Return [default]

			End Try
		End Get
	End Property

#End Region


    Public ReadOnly Property Workspace() As Engine.Data.IWorkspace Implements Engine.Tool.IRowRequest.Workspace
        Get
            ' Without an IDataObject parent there is no workspace, and Create cannot resolve the
            ' table.
            If m_pParent Is Nothing OrElse Not TypeOf (m_pParent) Is Engine.Data.IDataObject Then Return Nothing
            Return CType(m_pParent, Engine.Data.IDataObject).Workspace
        End Get
    End Property

    Public Function GetRow(ByVal pRow As Engine.Data.IRow) As Engine.Data.IRow Implements Engine.Tool.IRowRequest.GetRow
        If m_pTable Is Nothing Then Return Nothing
        ' Only the first row is kept; when a filter exists its sort order decides which row comes
        ' first.
        Dim pRows() As Engine.Data.IRow = GetRows(pRow)
        If pRows.Length > 0 Then
            Return pRows(0)
        End If
        Return Nothing
    End Function

    Public Function GetRows(ByVal pRow As Engine.Data.IRow) As Engine.Data.IRow() Implements Engine.Tool.IRowRequest.GetRows
        Try
            Dim pRows() As Engine.Data.IRow = New Engine.Data.IRow() {}
            If Not m_pTable Is Nothing Then
                If m_pFilter Is Nothing Then
                    pRows = m_pTable.Select("", "", -1)

                Else
                    ' Keeps the template clause, because UpdateWhereClause overwrites the filter's
                    ' clause with values from pRow.
                    Dim strWhere As String = m_pFilter.WhereClause
                    Try
                        UpdateWhereClause(pRow)
                        pRows = m_pTable.Select(m_pFilter.WhereClause, m_pFilter.SortOrder, -1)
                    Finally
                        ' The template is restored even if the select throws, so the next call
                        ' sees the placeholders again instead of this row's values.
                        m_pFilter.WhereClause = strWhere
                    End Try
                End If
            End If

            'Eliminate Duplicated Row
            Dim strCol As String = CStr(m_pAttributes.Item("column_distinct"))
            ' Keeps the first row for each distinct value, comparing each row with
            ' Engine.API.Data.IsEqual against every row kept so far. For example, values A, B, A,
            ' C give rows 1, 2 and 4. pRows1 grows by one slot for each kept row.
            If strCol.Length > 0 And pRows.Length > 0 Then
                Dim pRows1() As Engine.Data.IRow = New Engine.Data.IRow() {}
                Dim isDuplicated As Boolean = False
                Dim iLen1 As Long = 0
                For iRow As Long = 0 To pRows.Length - 1
                    For iRow1 As Long = 0 To pRows1.Length - 1
                        If Engine.API.Data.IsEqual(pRows(iRow).Item(strCol), pRows1(iRow1).Item(strCol)) Then
                            isDuplicated = True
                            Exit For
                        End If
                    Next
                    If Not isDuplicated Then
                        If iLen1 = 0 Then
                            ReDim pRows1(iLen1)
                        Else
                            ReDim Preserve pRows1(iLen1)
                        End If
                        Array.Copy(pRows, iRow, pRows1, iLen1, 1)
                        iLen1 += 1
                    End If
                    ' Reset for the next row, since the inner loop only ever sets the flag.
                    isDuplicated = False
                Next
                Return pRows1
            End If

            Return pRows

        Catch ex As Exception
            Return New Engine.Data.IRow() {}

        End Try
    End Function

    Public Function CreateRow(ByVal pRow As Engine.Data.IRow) As Engine.Data.IRow Implements Engine.Tool.IRowRequest.CreateRow
        Return Nothing
    End Function

    Public Sub UpdateRelation(ByVal pRow1 As Engine.Data.IRow, ByVal pRow2 As Engine.Data.IRow) Implements Engine.Tool.IRowRequest.UpdateRelation

    End Sub

    Protected Sub CreateFilter(ByVal pXMLElement As System.Xml.XmlElement)
        If pXMLElement Is Nothing Then Exit Sub
        Dim pXml As New Engine.API.XML(pXMLElement)

        ' The filter class comes from the query node's assembly_name and class_name attributes. It
        ' is given this object as parent, so its own Create can reach Workspace.
        m_pFilter = CType(pXml.CreateInstance("assembly_name", "class_name", Nothing), Engine.Tool.IFilter)
        If Not m_pFilter Is Nothing Then
            CType(m_pFilter, Engine.IObject).Create(Me, pXMLElement)
        End If
    End Sub

    Private Sub UpdateWhereClause(ByVal pRow As Engine.Data.IRow)
        Dim strWhere As String = m_pFilter.WhereClause
        Dim iPos1 As Integer = InStr(strWhere, "[")
        Dim iPos2 As Integer = InStr(strWhere, "]")

        While iPos1 <> 0 AndAlso iPos2 <> 0
            ' InStr positions are 1-based while Substring is 0-based, so the text between the
            ' brackets is Substring(iPos1, iPos2 - iPos1 - 1). For "ID = [X]", iPos1 is 6 and
            ' iPos2 is 8, giving "X", and the rebuilt clause is "ID = " plus the value, with the
            ' brackets dropped.
            Dim strCol As String = strWhere.Substring(iPos1, iPos2 - iPos1 - 1)
            Dim strValue As String = String.Empty

            ' This placeholder is not a row column; it is built from the current intervention code
            ' behind a fixed prefix.
            If strCol = "exp_CATEGORIE" Then
                strValue = "INTERVENTION_TY_INTERVENTION_" & Extension.Intervention.GetCode()
            Else
                ' Any other placeholder name must be a column of pRow.
                strValue = CStr(pRow.Item(strCol))
            End If

            ' Single quotes are doubled so that a value stays inside its SQL string literal, e.g.
            ' l'eau becomes l''eau.
            strValue = strValue.Replace("'", "''")
            ' Only this placeholder is replaced, and the search continues after the inserted
            ' value. The loop runs until no "[" or "]" remains after it.
            Dim iNext As Integer = iPos1 + strValue.Length
            strWhere = strWhere.Substring(0, iPos1 - 1) & strValue & strWhere.Substring(iPos2)

            iPos1 = InStr(iNext, strWhere, "[")
            iPos2 = InStr(iNext, strWhere, "]")
        End While

        ' Leaves the substituted clause in the filter for GetRows' select; GetRows puts the
        ' template back afterwards.
        m_pFilter.WhereClause = strWhere
    End Sub

End Class

End Namespace
