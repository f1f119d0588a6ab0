' Supplies rows from the lookup table behind a subtype-specific attribute domain. Create reads the
' dataset, subtype field and target field names from XML and builds an optional filter from a
' referenced query node. For each request GetRows puts the current row's values into the filter's
' [field] placeholders and reads the row's subtype code. It then gets the domain of the configured
' field for that subtype and selects from the table named after the domain in the configured
' dataset. The filter's where clause is shared between calls and is restored after each one.
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Collection

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.Xml

Namespace Tool

Public Class QuerySubType
	Implements Welvoto.Topoforms.Engine.Tool.IRowRequest

  Protected m_pParent As Welvoto.Topoforms.Engine.IObject
  Protected m_pXmlElement As System.Xml.XmlElement
  ''' <summary>
  ''' Configuration values read in Create, keyed by attribute name; Identifier and Attribute both
  ''' read from here.
  ''' </summary>
  Protected m_pAttributes As System.Collections.Hashtable = New System.Collections.Hashtable()
  Protected m_pFilter As IFilter


	Public Sub Create(ByVal Parent As _
	 Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) _
	 Implements Welvoto.Topoforms.Engine.IObject.Create
    Dim pXmlUtils As Welvoto.Topoforms.Engine.API.XML
    
    m_pParent = Parent
    m_pXmlElement = XMLElement
    pXmlUtils = New Welvoto.Topoforms.Engine.API.XML(XMLElement)

    pXmlUtils.SetAttribute(Me.m_pAttributes, "dataset_name", String.Empty, "empty")
    pXmlUtils.SetAttribute(Me.m_pAttributes, "subtype_field_name", Nothing, "empty")
    pXmlUtils.SetAttribute(Me.m_pAttributes, "field_name", String.Empty, "empty")

    ' The filter is optional: without a query node CreateFilter leaves it Nothing, and GetRows
    ' then selects every row of the domain table.
    Me.CreateFilter(pXmlUtils.LoadReferenceTag("query_node", False, False, True))
  End Sub

  Public Sub Destroy() Implements Welvoto.Topoforms.Engine.IObject.Destroy
  End Sub

  Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.IObject.Identifier
    Get
      ' Falls back from identifier to name and then to the XML element's tag name.
      If (Me.m_pAttributes.Contains("identifier")) Then
        Return Me.m_pAttributes.Item("identifier")
      ElseIf (Me.m_pAttributes.Contains("name")) Then
        Return Me.m_pAttributes.Item("name")
      End If

      Return Me.m_pXmlElement.Name
    End Get
  End Property

  Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.IObject.Attribute
    Get
      ' Any failure while reading the table also yields the default instead of an exception.
      Try
        If (Not (Me.m_pAttributes.Contains(Name))) Then
          Return [default]
        Else
          Return Me.m_pAttributes.Item(Name)
        End If
      Catch
        Return [default]
      End Try
    End Get
  End Property

	Public ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.Tool.IRowRequest.Workspace
		Get
      ' A parent that is not a data object gives no workspace, so the domain table lookup in
      ' GetRows fails and it returns an empty array.
      If (Me.m_pParent Is Nothing OrElse Not TypeOf Me.m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject) Then Return Nothing
      Return CType(Me.m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
		End Get
	End Property

  Public Function GetRow(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow) As Welvoto.Topoforms.Engine.Data.IRow Implements Welvoto.Topoforms.Engine.Tool.IRowRequest.GetRow
    ' First row of GetRows, or Nothing when the lookup finds nothing or fails.
    Dim rows() As Welvoto.Topoforms.Engine.Data.IRow = GetRows(pRow)

    If rows.Length > 0 Then Return rows(0)
    Return Nothing
  End Function

  Public Function GetRows(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow) As Welvoto.Topoforms.Engine.Data.IRow() Implements Welvoto.Topoforms.Engine.Tool.IRowRequest.GetRows
		Dim pClause As String = Nothing
		Try
			Dim rows() As Welvoto.Topoforms.Engine.Data.IRow

			rows = New Welvoto.Topoforms.Engine.Data.IRow() {}

			If (pRow Is Nothing) Then Return rows

			Dim subtype As Integer
			Dim pDomain As Global.ESRI.ArcGIS.Geodatabase.IDomain 'ESRI Implementation
			Dim pField As String
			Dim pESRITable As Global.ESRI.ArcGIS.Geodatabase.ITable
			Dim pESRISubTypes As Global.ESRI.ArcGIS.Geodatabase.ISubtypes
			Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable
			Dim pFeatureClass As Global.ESRI.ArcGIS.Geodatabase.IFeatureClass
			Dim pFeatureLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer
			Dim pStdTable As Global.ESRI.ArcGIS.Carto.IStandaloneTable
			Dim pArcDomainTable As Welvoto.Topoforms.Engine.Data.ITable

			pESRISubTypes = Nothing
			pTable = pRow.Table
			pESRITable = pTable.ESRITable

			' Subtypes come from the feature class of the layer found by source name, or from the
			' table behind a standalone table; for any other kind pESRISubTypes stays Nothing, the
			' check below throws and the Catch returns an empty array.
			If (TypeOf pESRITable Is Global.ESRI.ArcGIS.Carto.IFeatureLayer) Then
				pFeatureLayer = Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.GetLayer(pTable.SourceName)
				pFeatureClass = pFeatureLayer.FeatureClass
				pESRISubTypes = pFeatureClass
			ElseIf (TypeOf pESRITable Is Global.ESRI.ArcGIS.Carto.IStandaloneTable) Then
				pStdTable = pESRITable
				pESRISubTypes = pStdTable.Table
			End If

			pClause = String.Empty

			' Keeps the clause with its [field] placeholders so Finally can put it back, whatever
			' the outcome. Otherwise the next call would find no placeholders left.
			If (Not (Me.m_pFilter Is Nothing)) Then
				pClause = m_pFilter.WhereClause
				Me.UpdateWhereClause(pRow)
			End If

			' The comparison ignores case, and the domain is looked up only when the configured
			' field is the table's actual subtype field; otherwise the result is empty.
			If (UCase(Me.m_pAttributes.Item("subtype_field_name")) = UCase(pESRISubTypes.SubtypeFieldName)) Then
				subtype = pRow.Item(Me.m_pAttributes.Item("subtype_field_name"))
				' The row's subtype code chooses which domain applies to field_name, since each
				' subtype can carry its own.
				pDomain = pESRISubTypes.Domain(subtype, Me.m_pAttributes.Item("field_name"))

				If (Not (pDomain Is Nothing)) Then
					' The lookup table must carry the domain's name inside the dataset named by
					' dataset_name.
					pArcDomainTable = CType(Me.Workspace.Dataset(Me.Attribute("dataset_name", Nothing)).Table(pDomain.Name), Welvoto.Topoforms.Engine.Data.ITable)

					If (Not (pArcDomainTable Is Nothing)) Then
						If (Me.m_pFilter Is Nothing) Then
							rows = CType(pArcDomainTable.Select(String.Empty, String.Empty, -1), Welvoto.Topoforms.Engine.Data.IRow())
						Else
							rows = CType(pArcDomainTable.Select(Me.m_pFilter.WhereClause, Me.m_pFilter.SortOrder, -1), Welvoto.Topoforms.Engine.Data.IRow())
						End If
					End If
				End If
			End If

			Return rows
		Catch ex As Welvoto.Topoforms.Engine.API.AppException
			Return New Welvoto.Topoforms.Engine.Data.IRow() {}
		Catch ex As System.Exception
			Return New Welvoto.Topoforms.Engine.Data.IRow() {}
		Finally
			If (Not (Me.m_pFilter Is Nothing) AndAlso Not (pClause Is Nothing)) Then Me.m_pFilter.WhereClause = pClause
		End Try
	End Function

  Public Function CreateRow(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow) As Welvoto.Topoforms.Engine.Data.IRow Implements Welvoto.Topoforms.Engine.Tool.IRowRequest.CreateRow
    Return Nothing
  End Function

  Public Sub UpdateRelation(ByVal pRow1 As Welvoto.Topoforms.Engine.Data.IRow, ByVal pRow2 As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Tool.IRowRequest.UpdateRelation

  End Sub

  Protected Sub CreateFilter(ByVal pXMLElement As System.Xml.XmlElement)
    If (pXMLElement Is Nothing) Then Return
    Dim pAPIXml As Welvoto.Topoforms.Engine.API.XML

    pAPIXml = New Welvoto.Topoforms.Engine.API.XML(pXMLElement)

    ' The filter class is created from the query node's assembly_name and class_name, then
    ' initialised with this object as parent, which gives it access to Workspace.
    Me.m_pFilter = pAPIXml.CreateInstance("assembly_name", "class_name", Nothing)

    If (Not (Me.m_pFilter Is Nothing)) Then
      CType(Me.m_pFilter, Welvoto.Topoforms.Engine.IObject).Create(Me, pXMLElement)
    End If
  End Sub

  ''' <summary>
  ''' Replaces each [field] token with that field's value in the row, doubling single quotes so the
  ''' value stays inside a SQL string literal. For A = '[NAME]', pStart is 6 and pEnd 11 (1-based)
  ''' and the token is NAME; the value O'Neil gives A = 'O''Neil', and the search resumes at 6 + 7 =
  ''' 13.
  ''' </summary>
  Private Sub UpdateWhereClause(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow)
    If (pRow Is Nothing) Then Exit Sub

    Dim pClause As String
    Dim pToken As String
    Dim pStart As Integer
    Dim pEnd As Integer

    pClause = Me.m_pFilter.WhereClause
    pStart = InStr(pClause, "[")
    pEnd = InStr(pClause, "]")

    While (pStart <> 0 AndAlso pEnd <> 0)
      pToken = pClause.Substring(pStart, pEnd - pStart - 1)
      ' Only this token is replaced, and the search continues after the inserted value.
      Dim pValue As String = Replace(CStr(pRow.Item(pToken)), "'", "''")
      Dim pNext As Integer = pStart + Len(pValue)
      pClause = pClause.Substring(0, pStart - 1) & pValue & pClause.Substring(pEnd)

      pStart = InStr(pNext, pClause, "[")
      pEnd = InStr(pNext, pClause, "]")
    End While

    Me.m_pFilter.WhereClause = pClause
  End Sub

End Class

End Namespace
