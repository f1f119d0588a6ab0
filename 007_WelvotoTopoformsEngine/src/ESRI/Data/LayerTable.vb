Imports ESRI.ArcGIS.Geodatabase, ESRI.ArcGIS.Carto, System.Xml, ESRI.ArcGIS.Geometry, ESRI.ArcGIS.Location
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ArcMapUI
Imports Welvoto.Topoforms.Engine.API, Welvoto.Topoforms.Engine.Data

Namespace ESRI.Data

	Public Class RowEnum
		Inherits Welvoto.Topoforms.Engine.Data.RowEnum
		Implements IRowEnum

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(ByVal rows() As Topoforms.Engine.Data.IRow)
			MyBase.New(rows)
		End Sub

		' Set Dirty flag to true if the rows are in edit mode AND their children rows
		Public Overrides Property Dirty() As Boolean
			Get
				If m_rows.Length = 0 Then Return False

				' Each row goes through IsDirty alone in a one-element array, so a clean or
				' non-editable row cannot stop the check of the rows after it.
				Dim prow(0) As Topoforms.Engine.Data.IRow
				For i As Integer = 0 To m_rows.Length - 1
					prow(0) = m_rows(i)
					If IsDirty(prow) Then
						Return True
					End If
				Next
				Return False
			End Get

			Set(ByVal vNewValue As Boolean)
				m_dirty = vNewValue
			End Set
		End Property

		Public Overrides Sub Locate()
			' Check if rows loaded
			If m_rows Is Nothing Then Exit Sub
			If m_rows.Length = 0 Then Exit Sub

			Try
				' Use the first row as the reference
				With CType(m_rows(0), IRow)
					' If the reference row is a feature, move map to this feature
					If TypeOf .ESRIRow Is IFeature Then
						Zoom(ArcMap.Document, SelectedZoomFactor)
						' DoEvents lets the map draw the new extent before the flash starts, so
						' the flash is seen on the zoomed view.
						System.Windows.Forms.Application.DoEvents()
						Flash(ArcMap.Document)

					Else
						' Else check if it is possible to find related features
						Dim lRows As RowEnum
						lRows = FindRelatedFeature()
						If Not lRows Is Nothing Then
							' If the related rows are not features either, Locate follows their
							' own relation_to_locate in turn.
							lRows.Locate()
						End If
					End If
				End With

			Catch AppException As AppException
				Throw AppException
			Catch exc As Exception
				Throw New AppException(exc)
			End Try

		End Sub

		Public Overrides Sub AddToSelection()
			' CancelEvents stays True while the selection is rebuilt and is reset in Finally, also
			' on the early exit when no rows are loaded.
			Dim pMxDoc As IMxDocument = ArcMap.Document
			' suspend events 
			App.CancelEvents = True

			Try
				' Check if rows loaded
				If (m_rows Is Nothing OrElse m_rows.Length = 0) Then Exit Sub

				' Use the first row as the reference
				Dim prow As IRow
				prow = CType(m_rows(0), IRow)

				' If the reference row is a feature, move map to this feature
				If TypeOf prow.ESRIRow Is IFeature Then
					Dim pActiveView As IActiveView = pMxDoc.ActiveView
					With pActiveView
						' The old selection is cleared first so only these rows end up selected;
						' the first refresh erases its drawing.
						Dim pMap As IMap = pMxDoc.FocusMap

						' reset selection 
						pMap.ClearSelection()
						' refresh graphics 
						.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

						' add features to the selection 
						Dim icount As Integer
						Dim aFLayers() As IFeatureLayer
						Dim pfselection As IFeatureSelection
						Dim j As Integer
						Dim FLayer As IFeatureLayer
						Dim sTable As String = String.Empty
						For icount = 0 To m_rows.Length - 1
							prow = CType(m_rows(icount), IRow)
							' The layer list is fetched again only when the source name changes,
							' so rows grouped by table need one GetLayers call per group.
							If (sTable = String.Empty) Or (sTable <> prow.Table.SourceName) Then
								aFLayers = GetLayers(prow.Table.SourceName)
								sTable = prow.Table.SourceName
							End If
							' Add the row to the selection set 
							For j = 0 To If(aFLayers Is Nothing, -1, aFLayers.Length - 1)
								' Check if the Feature belongs to this FeatureClass
								FLayer = aFLayers(j)
								' The feature is added to the first layer whose feature class
								' returns it for this OID; later layers are not touched.
								If Not FLayer.FeatureClass.GetFeature(prow.ESRIRow.OID) Is Nothing Then
									FLayer.Selectable = True
									pfselection = FLayer
									pfselection.Add(CType(prow.ESRIRow, IFeature))
									Exit For
								End If
							Next
						Next
						' Partially show the selection (raise event) 
						.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
						pMxDoc.UpdateContents()
					End With
				Else
					' Else check if it is possible to find related features
					Dim lRows As RowEnum
					lRows = FindRelatedFeature()
					If Not lRows Is Nothing Then
						lRows.AddToSelection()
					End If
				End If

			Catch AppException As AppException
				Throw AppException
			Catch exc As Exception
				Throw New AppException(exc)
			Finally
				' reactivate events 
				If Not pMxDoc Is Nothing Then
					If Runtime.InteropServices.Marshal.IsComObject(pMxDoc) Then Runtime.InteropServices.Marshal.ReleaseComObject(pMxDoc)
				End If
				App.CancelEvents = False
			End Try
		End Sub

		' Find the related features
		Private Function FindRelatedFeature() As RowEnum
			Dim lRelatedRows As New RowEnum

			' Get the related features from the relation in row attribute : relation_to_locate
			' This attribute can be splitted to support multiple relations
			Dim prow As IRow = CType(m_rows(0), IRow)
			' An empty attribute returns Nothing, while names that match no relation return an
			' empty RowEnum, on which Locate and AddToSelection do nothing.
			Dim sRelToLocate As String = CType(prow.Table, IObject).Attribute("relation_to_locate")
			If sRelToLocate = String.Empty Then
				Return Nothing
			End If

			' Locate features based on a relation 
			Dim sRelations() As String
			' relation_to_locate holds comma-separated relation names such as "a,b"; names are not
			' trimmed, so "a, b" looks up " b".
			sRelations = sRelToLocate.Split(CChar(","))


			Dim i As Integer
			Dim lRelation As Topoforms.Engine.Data.IRelation
			Dim lTable As Topoforms.Engine.Data.Table
			Dim lRows() As Topoforms.Engine.Data.IRow
			Dim lParentRows() As Topoforms.Engine.Data.IRow

			' Default case : use the children relation
			For i = 0 To sRelations.Length - 1
				lTable = prow.Table
				' Each name is tried first as a child relation of the first row's table, then as a
				' parent relation; a name matching neither is skipped.
				lRelation = lTable.ChildRelations(sRelations(i))
				If Not lRelation Is Nothing Then
					lRows = GetChildRows(lRelation.Name)
					' Only the first related row of each relation is kept, and only relations of
					' the first row are followed; an empty child or parent result fails on the
					' index and reaches the caller as an AppException.
					lRelatedRows.AddRow(lRows(0))
				Else
					' Case when the current row is on the childTable
					lRelation = lTable.ParentRelations(sRelations(i))
					If Not lRelation Is Nothing Then
						' Use the first parent, modify if necessary
						lParentRows = GetParentRows(lRelation.Name)
						lRelatedRows.AddRow(lParentRows(0))
					End If
				End If
			Next

			' Return the relatedrows
			Return lRelatedRows
		End Function

		' Flash a list of rows
		Private Sub Flash(ByVal mxDoc As IMxDocument)
			If m_rows.Length = 0 Then Exit Sub

			' Load rows in a features array
			Dim fArray(m_rows.Length - 1) As IFeature
			Dim i As Integer
			' If any row is not a feature nothing is flashed at all.
			For i = 0 To m_rows.Length - 1
				With CType(m_rows(i), IRow)
					If Not TypeOf .ESRIRow Is IFeature Then
						Exit Sub
					End If
					fArray(i) = CType(.ESRIRow, IFeature)
				End With
			Next

			' Now flash the geoms
			Dim flasher As Topoforms.Engine.Tool.Flashing
			flasher = New Topoforms.Engine.Tool.Flashing(mxDoc)
			flasher.FlashObjects(fArray)
		End Sub

		' Zoom to the row(s) Extent
		Private Sub Zoom(ByVal mxDoc As IMxDocument)
			Zoom(mxDoc, "1.5:BufferFactor")
		End Sub

		' Zoom to the row(s) Extent
		Private Sub Zoom(ByVal mxDoc As IMxDocument, ByVal sZoomFactor As String)
			If m_rows.Length = 0 Then Exit Sub

			' Load rows in a features array
			Dim fArray(m_rows.Length - 1) As IFeature
			Dim i As Integer
			' If any row is not a feature the method returns without zooming, so a mixed list
			' moves nothing.
			For i = 0 To m_rows.Length - 1
				With CType(m_rows(i), IRow)
					If Not TypeOf .ESRIRow Is IFeature Then
						Exit Sub
					End If
					fArray(i) = CType(.ESRIRow, IFeature)
				End With
			Next

			' Now zoom the geoms
			Dim flasher As Topoforms.Engine.Tool.Flashing
			flasher = New Topoforms.Engine.Tool.Flashing(mxDoc)
			' The factor is "number" or "number:kind": "1.5:BufferFactor" calls PanObjects with
			' 1.5, "5000:ScaleRatio" calls PanObjectsByScale with 5000, and an empty value uses
			' PanObjects with 2.0. The number is converted with the current culture; a non-numeric
			' part throws.
			If sZoomFactor Is Nothing OrElse sZoomFactor.Length = 0 Then
				flasher.PanObjects(fArray, 2.0)
			Else
				Dim sZooms() As String
				sZooms = sZoomFactor.Split(CChar(":"))
				If sZooms.Length = 2 AndAlso sZooms(1) = "ScaleRatio" Then
					flasher.PanObjectsByScale(fArray, CType(sZooms(0), Double))
				Else
					flasher.PanObjects(fArray, CType(sZooms(0), Double))
				End If
			End If
		End Sub

		' Check if all rows are in edit mode
		Private Function IsDirty(ByVal pRows() As Topoforms.Engine.Data.IRow) As Boolean

			Dim pRow As Topoforms.Engine.Data.IRow
			' Check the edited rows in priority
			If pRows.Length = 0 Then Return False

			Dim i As Integer
			' A null row, a non-editable table or a row whose table is not an ITable ends the
			' whole check with False, even when a later row in the same array is dirty.
			For i = 0 To pRows.Length - 1
				pRow = pRows(i)
				If pRow Is Nothing Then Return False

				If TypeOf pRow.Table Is ITable Then
					Dim pTable As ITable = CType(pRow.Table, ITable)
					If Not pTable.IsEditable Then Return False ' must check if the table is editable

					' Process the current row dirty flag
					If pRow.Dirty Then
						Return True
					End If

					' Check if one of children is dirty
					Dim lTable As Topoforms.Engine.Data.Table
					Dim lRelation As Topoforms.Engine.Data.Relation
					lTable = CType(pRow.Table, Topoforms.Engine.Data.Table)
					' Child rows of every child relation are checked recursively, so a dirty
					' grandchild also makes the parent dirty.
					For Each lRelation In lTable.ChildRelations
						If (IsDirty(pRow.GetChildRows(lRelation.Name))) Then
							Return True
						End If
					Next
				Else
					' Not an ITable 
					Return False
				End If
			Next
			Return False
		End Function
	End Class

	''' <summary>
	''' A read-only table loaded from a geodatabase coded-value domain, one row per code, optionally
	''' led by a null row. Adding, updating and reading child rows throw NotSupportedException.
	''' </summary>
	Public Class DomainTable
		Inherits Topoforms.Engine.Data.Table
		Implements IDomain
		Protected m_esriDomain As ICodedValueDomain

		Public Sub New()
			MyBase.New()
		End Sub


		Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
			Dim xmlHelper As New API.XML(XMLElement)
			xmlHelper.SetAttribute(m_pAttributes, "connection_name", String.Empty, "empty")
			xmlHelper.SetAttribute(m_pAttributes, "domain_name", Nothing, "empty")
			xmlHelper.SetAttribute(m_pAttributes, "null_value", "<Null>", "empty")
			xmlHelper.SetAttribute(m_pAttributes, "add_null_value", True, "boolean")
			xmlHelper.SetAttribute(m_pAttributes, "sort_column", "", "empty")
			xmlHelper.SetAttribute(m_pAttributes, "concatenate_code_desc", False, "boolean")
			MyBase.Create(Parent, XMLElement)

			SourceName = CStr(m_pAttributes.Item("domain_name"))
		End Sub

		Public Overrides Sub Destroy()
			Try
				' Release errors are ignored so Destroy always reaches MyBase.Destroy.
				If Not m_esriDomain Is Nothing Then
					If Runtime.InteropServices.Marshal.IsComObject(m_esriDomain) Then Runtime.InteropServices.Marshal.ReleaseComObject(m_esriDomain)
				End If
			Catch
			End Try
			m_esriDomain = Nothing
			MyBase.Destroy()
		End Sub

		Default Public Overloads Overrides ReadOnly Property Status(ByVal statusName As String, Optional ByVal [default] As Boolean = False) As Boolean
			Get
				Select Case statusName.ToLower()
					' ReadStatus records every edit status as True, but IsEditable is always
					' False, so edit, insert, update and delete always report False here.
					Case "edit", "insert", "update", "delete"
						If Not MyBase.Status(statusName, [default]) Then Return False
						If Not IsEditable Then Return False
						Return True

					Case Else
						Return MyBase.Status(statusName, [default])

				End Select
			End Get
		End Property

		Public Overrides ReadOnly Property IsEditable() As Boolean
			Get
				Return False
			End Get
		End Property

		Public Overrides Sub Open()
			' No need to open a table but need to load the domain as a table
			OpenTable()
		End Sub

		''' <summary>
		''' Rows change only when the domain is opened and filled.
		''' </summary>
		Public Overrides Sub Refresh()
			' Do Nothing.
		End Sub

		Public Overrides Sub ClearRows()
			' Clear the domain table
			Rows.Clear()
			m_fillClauses.Clear()
			m_esriDomain = Nothing
		End Sub

		Public Overloads Overrides Function [Select](Optional ByVal WhereClause As String = "", Optional ByVal SortOrder As String = "", Optional ByVal maxRow As Integer = -1) As Topoforms.Engine.Data.IRow()
			' Load data from the ESRI domain
			BeforeSelect(WhereClause)

			' Sort the domain in order to view rows sorted
			Dim sSort As String = CStr(Attribute("sort_column"))
			' A configured sort_column replaces the caller's sort order and always sorts
			' ascending.
			If sSort = String.Empty Then
				Return API.Data.GenerateIRows(CType(Me, DataTable).Select(WhereClause, SortOrder), maxRow)
			Else
				Return API.Data.GenerateIRows(CType(Me, DataTable).Select(WhereClause, sSort & " ASC"), maxRow)
			End If
		End Function

		Public Overrides Function AddNewRow() As Topoforms.Engine.Data.IRow
			Throw New NotSupportedException(ResMan.GetString("ERR_DOMAIN_CANNOT_ADD").Replace("%0", Name))
		End Function

		Public Overridable ReadOnly Property ESRIDomain() As Global.ESRI.ArcGIS.Geodatabase.IDomain Implements IDomain.ESRIDomain
			Get
				Return m_esriDomain
			End Get
		End Property

		Protected Overrides Sub ReadStatus()
			' Consider as a Table
			m_pAttributes.Add("status:select", True)
			m_pAttributes.Add("status:insert", True)
			m_pAttributes.Add("status:update", True)
			m_pAttributes.Add("status:delete", True)
			m_pAttributes.Add("status:edit", Attribute("status:insert") And Attribute("status:update") And Attribute("status:delete"))
			m_pAttributes.Add("status:view", Attribute("status:select"))
		End Sub

		' Open the table only
		Protected Sub OpenTable()
			If Not m_esriDomain Is Nothing Then Exit Sub

			' Open a connection
			Dim lConnection As IConnection = Nothing
			Try
				' A missing or unknown connection_name is ignored; then every workspace connection
				' is tried until one opens the domain.
				lConnection = Workspace.Connection(CStr(Attribute("connection_name")))
			Catch
			End Try

			' Otherwise look in each workspace connection
			If lConnection Is Nothing Then
				Dim pEnum As IDictionaryEnumerator
				Workspace.Connections.GetEnumerator.Reset()
				pEnum = Workspace.Connections.GetEnumerator
				While pEnum.MoveNext
					lConnection = CType(pEnum.Value, IConnection)
					OpenEsriDomain(lConnection)
					' esri domain opened, quit workspaces loop
					If Not m_esriDomain Is Nothing Then Exit While
				End While
			Else
				' Found a connection look for
				OpenEsriDomain(lConnection)
			End If
		End Sub

		Protected Overrides Sub BeforeGetChildRows(ByVal pRow As Topoforms.Engine.Data.IRow, ByVal pRelation As Topoforms.Engine.Data.Relation)
			' This table is a FK table, we can't get child rows
			Throw New NotSupportedException(ResMan.GetString("ERR_DOMAIN_NOT_CHILD").Replace("%0", Name))
		End Sub

		Protected Overrides Sub BeforeGetParentRows(ByVal pRow As Topoforms.Engine.Data.Row, ByVal pRelation As Topoforms.Engine.Data.Relation)
			If pRow Is Nothing Then
				Exit Sub
			End If

			' Check if the relation is not null
			If pRelation Is Nothing Then Exit Sub

			' Open the domain from the child table
			If m_esriDomain Is Nothing Then
				If TypeOf pRelation.ChildTable Is ITable Then
					' With no domain yet, it is opened from the workspace of the relation's child
					' table.
					OpenEsriDomain(CType(pRelation.ChildTable, ITable))
				End If
			End If


			' Get the filter value from the child row and use the same SearchOrder
			Try
				Dim oObject As Object
				' The first child column's value is read and DBNull values are skipped;
				' BeforeSelect only makes sure the domain is open and filled.
				oObject = pRow.Item(pRelation.ChildColumns(0).ColumnName)
				If Not TypeOf oObject Is System.DBNull Then
					BeforeSelect(CStr(oObject))
				End If
			Catch AppException As AppException
				Throw AppException
			Catch exc As Exception
				Throw exc
			Finally
			End Try
		End Sub

		Protected Overrides Sub BeforeSelect(ByVal WhereClause As String)
			OpenTable()
			If m_esriDomain Is Nothing Then Exit Sub

			' FillDomain is called inside the OpenEsriDomain method

		End Sub

		Protected Overrides Function Update(ByVal rows() As Topoforms.Engine.Data.IRow) As Integer
			' Update the Domain is not supported
			' Return the domain as read only
			Throw New NotSupportedException(ResMan.GetString("ERR_DOMAIN_NOT_UPDATED").Replace("%0", Name))

		End Function

		Public Overrides Function Clone() As Welvoto.Topoforms.Engine.Data.ITable
			' Clone the table
			Dim clonedTable As DomainTable
			' The clone holds the same domain object as the original, so Destroy on either one
			' releases the reference both use.
			clonedTable = CType(MyBase.Clone(), DomainTable)

			' Add the domain table
			clonedTable.m_esriDomain = m_esriDomain
			Return clonedTable
		End Function

		Protected Sub OpenEsriDomain(ByVal sourceTable As ITable)
			If sourceTable Is Nothing Then Exit Sub

			' Get the Connection from this Table
			Dim lConnection As IConnection
			With CType(sourceTable.ESRITable, Global.ESRI.ArcGIS.Geodatabase.IDataset)
				lConnection = New Connection(.Workspace)
			End With

			OpenEsriDomain(lConnection)
		End Sub

		Protected Sub OpenEsriDomain(ByVal connection As IConnection)
			' Open a domain in a connection
			If m_esriDomain Is Nothing Then
				If connection Is Nothing Then Exit Sub
				Dim lData As ICodedValueDomain
				' The cast accepts only coded-value domains; any other domain kind fails here. The
				' table is filled each time the domain is opened, again after ClearRows.
				lData = CType(connection.OpenDomain(CStr(Attribute("domain_name", String.Empty))), ICodedValueDomain)
				If Not lData Is m_esriDomain Then
					m_esriDomain = lData

					' Fill the Domain table
					FillDomain()
				End If
			End If
		End Sub

		' Fill the domain table with data
		Protected Sub FillDomain()
			If m_esriDomain Is Nothing Then Exit Sub

			Dim i As Integer
			Try
				' Row values are code, description and display order. With add_null_value and
				' three codes the orders are 0 for the null row and 1 to 3 for the codes; without
				' it, 0 to 2.
				Dim values(2) As Object
				Dim pRow As Row
				Dim j As Integer
				j = 0
				' Add NULL value if specified
				If CBool(Attribute("add_null_value")) Then
					values(0) = System.DBNull.Value
					values(1) = Attribute("null_value")
					values(2) = j
					j = j + 1
					' LoadDataRow with True accepts the row at once, so the filled domain holds no
					' pending changes.
					pRow = CType(Me.LoadDataRow(values, True), Row) ' Load null value before sorting
				End If

				For i = 0 To m_esriDomain.CodeCount - 1
					values(0) = m_esriDomain.Value(i)
					' Concatenate the value and the code name
					If CBool(Attribute("concatenate_code_desc")) Then
						' With concatenate_code_desc, code "A" named "Alpha" is shown as
						' "A-Alpha".
						values(1) = m_esriDomain.Value(i) & "-" & m_esriDomain.Name(i)
					Else
						values(1) = m_esriDomain.Name(i)
					End If
					values(2) = j
					j = j + 1
					pRow = CType(Me.LoadDataRow(values, True), Row)
				Next

			Catch topoAppExc As AppException
				' Fill errors are only traced, so a failure leaves a partly filled table and no
				' exception for the caller.
				App.Trace("Fill domain error : %0", App.logSeverity.Error, topoAppExc, m_pXmlElement, Name)
			Catch excep As Exception
				App.Trace("Fill domain error : %0", App.logSeverity.Error, excep, m_pXmlElement, Name)
			Finally
			End Try
		End Sub

	End Class

	''' <summary>
	''' A table whose rows come from a geodatabase table or layer, set by SetLayerTable or opened
	''' through a relation.
	''' </summary>
	Public Class LayerTable
		Inherits Table


		' Overridden TransactionConnection, return the underlying connection for start/commit/abort
		Public Overrides ReadOnly Property TransactionConnection() As Topoforms.Engine.Data.IConnection
			Get
				Try
					' With no table loaded or any lookup error the result is Nothing.
					Return Workspace.ExistingConnection(New Connection(CType(m_esriTable, Global.ESRI.ArcGIS.Geodatabase.IDataset).Workspace))
				Catch
					Return Nothing
				End Try
			End Get
		End Property

		' New to v 1.02f
		Public Sub SetLayerTable(ByVal layerTable As Global.ESRI.ArcGIS.Geodatabase.ITable)
			' If layer changed
			If Not layerTable Is m_esriTable Then
				' Use the layer workspace instead of the layer workspace connection.
				' This connection will be destroyed after 
				Dim con As IConnection = New Connection(CType(layerTable, Global.ESRI.ArcGIS.Geodatabase.IDataset).Workspace)
				' The workspace connection is registered once; an equal connection already
				' registered is reused.
				Dim connectionExisting As IConnection = CType(Workspace.ExistingConnection(con), IConnection)
				If connectionExisting Is Nothing Then
					connectionExisting = con
					Workspace.Connections.Add(con, con)
				End If
				' Rows of the previous table are cleared before the new one is set; setting the
				' same table keeps its rows.
				Me.ClearRows()
				m_esriTable = layerTable
			End If

			' Connect to table events if reader can support
			If TypeOf m_esriTable Is IObjectClassEvents_Event Then
				' Events come from the table itself first, then from a layer's feature class, then
				' from a standalone table's table; otherwise m_objectClassEvents keeps its earlier
				' value. The field lookup is rebuilt on every call, even when the table did not
				' change.
				m_objectClassEvents = CType(m_esriTable, IObjectClassEvents_Event)
			ElseIf TypeOf m_esriTable Is IFeatureLayer Then
				With CType(m_esriTable, IFeatureLayer)
					If TypeOf .FeatureClass Is IObjectClassEvents_Event Then
						m_objectClassEvents = CType(.FeatureClass, IObjectClassEvents_Event)
					End If
				End With
			ElseIf TypeOf m_esriTable Is IStandaloneTable Then
				With CType(m_esriTable, IStandaloneTable)
					If TypeOf .Table Is IObjectClassEvents_Event Then
						m_objectClassEvents = CType(.Table, IObjectClassEvents_Event)
					End If
				End With
			End If

			' Fields vector must be updated
			GenerateFieldsLookup()
		End Sub


		' Purpose : Fill the table from the selection set
		Public Function Fill(ByVal selectionSet As ISelectionSet) As Topoforms.Engine.Data.IRow()
			' Without a selection set or a loaded table the result is an empty array, not Nothing.
			If selectionSet Is Nothing OrElse m_esriTable Is Nothing Then
				Return (New Topoforms.Engine.Data.IRow() {})
			Else
				Return Fill(selectionSet.IDs)
			End If
		End Function

		' Purpose : Fill the table from the list of OIDs in EnumIDs
		Public Function Fill(ByVal enumIDs As IEnumIDs) As Topoforms.Engine.Data.IRow()
			If enumIDs Is Nothing OrElse m_esriTable Is Nothing Then
				Return (New Topoforms.Engine.Data.IRow() {})
			End If

			' Disable optional integrity risks
			Dim eenforceConstraints As Boolean
			' Constraints are off while rows load, and the saved setting is restored in Finally on
			' success and failure.
			If Not Me.DataSet Is Nothing Then
				eenforceConstraints = Me.DataSet.EnableConstraint
				Me.DataSet.EnableConstraint = False
			End If

			Try
				' Get the esri object associated to the oid
				Dim i As Integer
				Dim arRows As New ArrayList()
				enumIDs.Reset()
				Dim lRow As Topoforms.Engine.Data.IRow
				i = enumIDs.Next
				' Next returns -1 after the last ID; rows for which LoadData gives Nothing are
				' left out.
				While i <> -1
					lRow = LoadData(m_esriTable.GetRow(i), True, False)
					If Not lRow Is Nothing Then
						arRows.Add(lRow)
					End If
					i = enumIDs.Next
				End While
				AfterFill()

				' Retrieve filled rows
				Dim lRows(arRows.Count - 1) As Topoforms.Engine.Data.IRow
				' With no rows loaded, lRows has upper bound -1, which makes an empty array.
				arRows.CopyTo(lRows)
				Return lRows

			Catch ex As Exception
				' Integrity error raised by the ODP driver
				' Workaround consists rejecting all rows with an error
				Dim erows() As DataRow = GetErrors()
				' Rows carrying errors are traced and removed before the exception is rethrown, so
				' the table keeps only rows without errors.
				App.TraceRow(erows)
				Dim erow As Topoforms.Engine.Data.Row
				For Each erow In erows
					erow.Remove()
				Next
				Throw ex

			Finally
				If Not Me.DataSet Is Nothing Then Me.DataSet.EnableConstraint = eenforceConstraints
			End Try
		End Function

		' Implements Event before getChildRows, Open the esriTable before GETCHILDROWS
		Protected Overrides Sub BeforeGetChildRows(ByVal pRow As Topoforms.Engine.Data.IRow, ByVal pRelation As Topoforms.Engine.Data.Relation)
			' Check if the relation is not null
			If pRelation Is Nothing Then Exit Sub

			' Open esriTable if needed
			If m_esriTable Is Nothing Then
				' The table is opened from the workspace of the relation's parent table before
				' child rows are read.
				If TypeOf pRelation.ParentTable Is ITable Then
					OpenEsriTable(CType(pRelation.ParentTable, ITable))
				End If
			End If
			MyBase.BeforeGetChildRows(pRow, pRelation)
		End Sub

		' Implements Event before getParentRows, Open the esriTable before GETPARENTROWS
		Protected Overrides Sub BeforeGetParentRows(ByVal pRow As Topoforms.Engine.Data.Row, ByVal pRelation As Topoforms.Engine.Data.Relation)
			' Check if the relation is not null
			If pRelation Is Nothing Then Exit Sub

			' Open esriTable if needed
			If m_esriTable Is Nothing Then
				' The table is opened from the workspace of the relation's child table before
				' parent rows are read.
				If TypeOf pRelation.ChildTable Is ITable Then
					OpenEsriTable(CType(pRelation.ChildTable, ITable))
				End If
			End If
			MyBase.BeforeGetParentRows(pRow, pRelation)
		End Sub

		' Open the esriTable
		Protected Sub OpenEsriTable(ByVal sourceTable As ITable)
			If sourceTable Is Nothing Then Exit Sub

			' Get the Connection from this Table
			Dim lConnection As IConnection
			With CType(sourceTable.ESRITable, Global.ESRI.ArcGIS.Geodatabase.IDataset)
				lConnection = New Connection(.Workspace)
			End With

			' Use the layer workspace instead of the layer workspace connection.
			' This connection will be destroyed after 
			Dim connectionExisting As IConnection = CType(Workspace.ExistingConnection(lConnection), IConnection)
			If connectionExisting Is Nothing Then
				connectionExisting = lConnection
				Workspace.Connections.Add(lConnection, lConnection)
			End If
			' SourceName is tried as a table, then as a feature class, in the related table's
			' workspace; failing that, in every registered connection, where the first match wins.
			Dim lEsriTable As Global.ESRI.ArcGIS.Geodatabase.ITable = connectionExisting.OpenTable(SourceName)
			If lEsriTable Is Nothing Then
				lEsriTable = connectionExisting.OpenFeatureClass(SourceName)
			End If

			If lEsriTable Is Nothing Then
				Dim entrie As DictionaryEntry
				Dim lConn As IConnection
				For Each entrie In Workspace.Connections
					lConn = CType(entrie.Value, IConnection)
					lEsriTable = lConn.OpenTable(SourceName)
					If lEsriTable Is Nothing Then
						lEsriTable = lConn.OpenFeatureClass(SourceName)
					End If
					If Not lEsriTable Is Nothing Then Exit For
				Next
			End If

			' Set the esriTable source 
			If Not lEsriTable Is Nothing Then
				SetLayerTable(lEsriTable)
			End If
		End Sub

	End Class

End Namespace
