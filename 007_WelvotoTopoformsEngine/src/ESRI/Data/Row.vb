' Wraps a geodatabase row or feature in the engine's DataRow-based Row so that transaction undo
' and map actions work on it. SetESRIRow attaches the geodatabase row, and the Friend change and
' delete hooks turn geodatabase events into the engine's row notifications. Refresh and Reload
' pull data back from the geodatabase through the owning table. Undo rolls back this row and its
' child rows, then raises the notification that matches the state it left. Locate and
' AddToSelection act on the feature in ArcMap through the shared ArcMap application and layer
' lookup in modGlobal, or forward to related rows when the row is not a feature.
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports ESRI.ArcGIS.ArcMapUI 
Imports ESRI.ArcGIS.Geodatabase 
Imports ESRI.ArcGIS.Carto 
Imports ESRI.ArcGIS.Geometry 
Imports ESRI.ArcGIS.Location
Imports Welvoto.Topoforms.Engine.Tool
Imports System.Data.Common 
Imports System.Data.SqlClient 
Imports System.IO 
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml

Namespace ESRI.Data

Public Class Row 
	Inherits Welvoto.Topoforms.Engine.Data.Row 
	Implements IRow

#Region "Membres" 
    ''' <summary>
    ''' Geodatabase row behind this data row; it is Nothing until SetESRIRow is called, and when it
    ''' is a feature, shape copy, zoom, flash and selection use it.
    ''' </summary>
    Protected m_esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow
#End Region
#Region "Constructeur"
    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub
#End Region
#Region "Override" 
    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
    	MyBase.Create(Parent, XMLElement)    	
    End Sub

    Public Overrides Sub Destroy()
        MyBase.Destroy()
    End Sub

    Default Public Overrides Property Item(ByVal ColumnName As String) As Object
        Get
            Return MyBase.Item(ColumnName)
        End Get
        Set(ByVal Value As Object)
            MyBase.Item(ColumnName) = Value
        End Set
    End Property
  
    ''' <summary>
    ''' After the base copies column values, the geometry is also copied when the source wraps a
    ''' feature; ShapeCopy gives this row its own geometry object instead of sharing the source's.
    ''' </summary>
    Public Overrides Sub CopyItemValue(ByVal rowToCopy As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal withKey As Boolean = False)
        MyBase.CopyItemValue(rowToCopy, withKey)
        If TypeOf rowToCopy Is IRow Then
            Dim esrirowToCopy As IRow
            esrirowToCopy = rowToCopy
            If TypeOf (esrirowToCopy.ESRIRow) Is Global.ESRI.ArcGIS.Geodatabase.IFeature Then
                Dim fRowToCopy As Global.ESRI.ArcGIS.Geodatabase.IFeature
                Dim fRow As Global.ESRI.ArcGIS.Geodatabase.IFeature
                fRowToCopy = esrirowToCopy.ESRIRow
                fRow = m_esriRow
                fRow.Shape = fRowToCopy.ShapeCopy
            End If
        End If
    End Sub

    Public Overrides Sub Refresh()
	    Dim l_pQueryFilter As Global.ESRI.ArcGIS.Geodatabase.IQueryFilter = Nothing

	    ' Only Added or Modified rows are re-read; deleted, detached and unchanged rows are left
	    ' as they are.
	    If RowState = System.Data.DataRowState.Deleted Or _
		    RowState = System.Data.DataRowState.Detached Or _
		    RowState = System.Data.DataRowState.Unchanged Then Exit Sub

	    Try
		    l_pQueryFilter = New Global.ESRI.ArcGIS.Geodatabase.QueryFilterClass()
		    ' The filter selects this row through the clause PrimaryQuery builds with " AND " as
		    ' its joining text. The owning table then refills from the geodatabase before the
		    ' update notification fires and the row is marked clean.
		    l_pQueryFilter.WhereClause = PrimaryQuery(" AND ") 

		    CType(Table, Table).Fill(l_pQueryFilter, True)
		    OnRowUpdate_TF()

		    Dirty = False 

	    Finally 
		    ' Releases the COM filter even when Fill throws.
		    If Not (l_pQueryFilter Is Nothing) AndAlso Marshal.IsComObject(l_pQueryFilter) Then Marshal.ReleaseComObject(l_pQueryFilter)
	    End Try 
    End Sub

    Public Overrides Sub Reload()
    	' Only a detached row is reloaded. It is put back into its DataTable first, so ReLoadData
    	' works on a row that belongs to the table, using the geodatabase row already held.
    	If RowState = System.Data.DataRowState.Detached Then
    		With CType(Table,ITable)
    			CType(Table, System.Data.DataTable).Rows.Add(Me)
                .ReLoadData(Me, Me.ESRIRow, True)
    		End With
    	End If 	
    End Sub

    Public Overrides Sub Undo()
	    ' A detached row deleted in the current transaction is undone by dropping its OID from the
	    ' table's deleted-row list and clearing the flag.
	    If RowState = System.Data.DataRowState.Detached Then
		    If DeletedInTransaction Then 
		    	CType(Table,ITable).DeletedRows.Remove(ESRIRow.OID)
		    	DeletedInTransaction = False 
		    End If
	    Else 
	  	    ' Processing is switched to Undo for the child undo and RejectChanges, then restored
	  	    ' before the notifications so they run under the previous mode; the Finally restores
	  	    ' it again if any step throws.
	  	    Dim oldProcessing As Welvoto.Topoforms.Engine.Data.Row.Processing = m_currentProcessing

		    Try
			    m_currentProcessing = Welvoto.Topoforms.Engine.Data.Row.Processing.Undo
			    UndoChildRows()
			    ' The state is captured before RejectChanges, which turns a Modified row back to
			    ' Unchanged and an Added row into a Detached one. The notification can then still
			    ' be chosen: a modified row reports an update, a newly added row reports a delete.
			    Dim lastState As DataRowState = RowState
			    OnRowUndo_TF()
			    RejectChanges()
			    Dirty = False 
			    m_currentProcessing = oldProcessing

			    If lastState = DataRowState.Modified Then
				    OnRowUpdate_TF()
			    ElseIf lastState = DataRowState.Added Then
				    OnRowDelete_TF()
                End If
		    Finally 
			    m_currentProcessing = oldProcessing
		    End Try

	    End If 
    End Sub

    ''' <summary>
    ''' Rolls back the children of every child relation that has a child key constraint. When this
    ''' row was added in the current transaction and is still Added, its rejection will remove it.
    ''' Children added in that same transaction are then undone, and any other child is deleted. In
    ''' every other case each child is undone.
    ''' </summary>
    Private Sub UndoChildRows()
	    Try
		    Dim l_pRelation As Welvoto.Topoforms.Engine.Data.Relation 
		    Dim l_pRowChild As Welvoto.Topoforms.Engine.Data.IRow
		    Dim RowsChild() As Welvoto.Topoforms.Engine.Data.IRow

		    ' Parcours de toutes les relations parent -> enfants	
		    For Each l_pRelation In Table.ChildRelations
			    If l_pRelation.ChildKeyConstraint Is Nothing Then Continue For

			    ' Récupération des enfants
			    RowsChild = GetChildRows(l_pRelation.Name)
	    			
			    ' Parcours des enfants 
			    For Each l_pRowChild In RowsChild	

				    If (AddedInTransaction) And (RowState = DataRowState.Added) Then
					    If (l_pRowChild.AddedInTransaction) And (CType(l_pRowChild, System.Data.DataRow).RowState = DataRowState.Added) Then 
						    ' Annulation de l'enfant s'il a été créé dans la transaction en cours 	
						    l_pRowChild.Undo()
					    Else
						    ' Suppression de l'enfant dans les autres cas 	
						    l_pRowChild.Delete()
					    End If
				    Else
					    ' Parent modification or deletion -> undo
					    l_pRowChild.Undo()	
				    End If
			    Next
		    Next
	    	
	    Catch ex As Exception
		    Throw ex
	    End Try
    End Sub
#End Region

#Region "IRow"
    Public ReadOnly Property ESRIRow() As Global.ESRI.ArcGIS.Geodatabase.IRow Implements IRow.ESRIRow
        Get
            Return m_esriRow
        End Get
    End Property

    ''' <summary>
    ''' A feature is panned or zoomed to with the shared SelectedZoomFactor, flashed, and the view's
    ''' selection phase redrawn. For any other row the table's relation_to_locate attribute names a
    ''' relation, searched among child relations first and then parent relations, and the related
    ''' rows are located instead. AppException passes through; other exceptions are wrapped in one.
    ''' </summary>
    Public Overrides Sub Locate()
        Try
            If TypeOf (m_esriRow) Is Global.ESRI.ArcGIS.Geodatabase.IFeature Then
                Zoom(ArcMap.Document, SelectedZoomFactor)
                ' Lets the application process pending messages so the view has moved before the
                ' feature is flashed.
                System.Windows.Forms.Application.DoEvents()
                Dim rowToFlash(0) As Global.ESRI.ArcGIS.Geodatabase.IFeature
                Dim [oF] As IFlashing 
                rowToFlash(0) = m_esriRow
                [oF] = New Flashing(ArcMap.Document)
                [oF].FlashObjects(rowToFlash)
                
                Dim pMxDoc As Global.ESRI.ArcGIS.ArcMapUI.IMxDocument
                Dim pActiveView As Global.ESRI.ArcGIS.Carto.IActiveView
                pMxDoc = ArcMap.Document
                pActiveView = pMxDoc.ActiveView
                pActiveView.PartialRefresh(Global.ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)


                ' Libération objet ESRI
                If Not (pMxDoc Is Nothing) AndAlso Marshal.IsComObject(pMxDoc) Then Marshal.ReleaseComObject(pMxDoc)

            Else
                Dim l_Table As Welvoto.Topoforms.Engine.Data.ITable = Table
                Dim ndx As String = l_Table.Attribute("relation_to_locate", Nothing)
                ' In VB a Nothing string equals String.Empty, so a missing attribute also ends
                ' here without locating anything.
                If ndx = String.Empty Then Exit Sub
                Dim relation As Welvoto.Topoforms.Engine.Data.IRelation
                relation = Table.ChildRelations(ndx)
                If Not relation Is Nothing Then
                    Dim es As New RowEnum(GetChildRows(relation.Name))
                    es.Locate()
                Else
                    relation = Table.ParentRelations(ndx)
                    If Not relation Is Nothing Then
                        Dim es As New RowEnum(GetParentRows(relation.Name))
                        es.Locate()
                    End If
                End If
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the layer whose dataset matches the table's SourceName, makes it selectable, puts this
    ''' feature in its selection and refreshes the view and table of contents. Rows that are not
    ''' features follow relation_to_locate as Locate does. Throws when there is no active view, no
    ''' geodatabase row or no matching layer, and the document reference is released in every case.
    ''' </summary>
    Public Overrides Sub AddToSelection()
        Dim mxDoc As IMxDocument = ArcMap.Document
        Try
            Dim l_Table As Welvoto.Topoforms.Engine.Data.ITable
            l_Table = Table
            Dim l_ActiveView As IActiveView
            l_ActiveView = mxDoc.ActiveView

            If l_ActiveView Is Nothing Then
                Throw New Exception("Un problème s'est produit lors de la sélection. La vue active n'est pas définie.")
            End If
            If m_esriRow Is Nothing Then
                Throw New Exception("Un problème s'est produit lors de la sélection. L'objet à localiser n'existe pas.")
            End If

            If TypeOf (m_esriRow) Is Global.ESRI.ArcGIS.Geodatabase.IFeature Then
                Dim rowsToSelect() As Global.ESRI.ArcGIS.Geodatabase.IFeature
                ReDim rowsToSelect(0)
                rowsToSelect(0) = m_esriRow
                Dim pLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer
                pLayer = Nothing

                ' Prise en compte des couches d'évènements
                Dim layers(), layer As Global.ESRI.ArcGIS.Carto.IFeatureLayer
                Dim pDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset
                layers = GetLayers(l_Table.SourceName)
                If layers IsNot Nothing Then
                    For Each layer In layers
                        Dim pEventSource As Global.ESRI.ArcGIS.Location.IRouteEventSource
                        ' For route event layers the name compared is that of the event table, not
                        ' of the feature class built from it.
                        If TypeOf layer.FeatureClass Is Global.ESRI.ArcGIS.Location.IRouteEventSource Then
                            pEventSource = layer.FeatureClass
                            pDataset = pEventSource.EventTable
                        Else
                            pDataset = layer.FeatureClass
                        End If
                        ' The match ignores case and accepts the full name or the part after the
                        ' last dot, so a dataset OWNER.PARCELS matches a SourceName of parcels.
                        ' The loop does not stop at a match, so the last matching layer is kept.
                        If (pDataset.Name).ToUpper = (l_Table.SourceName).ToUpper OrElse _
                           (pDataset.Name).Split(CType(".", Char)).Last.ToUpper = (l_Table.SourceName).ToUpper Then
                            pLayer = layer
                        End If
                    Next
                End If
                If pLayer Is Nothing Then
                    Throw New Exception("Un problème s'est produit lors de la sélection. La couche contenant l'objet à localiser n'est pas définie.")
                End If

                Dim pFeatureSel As Global.ESRI.ArcGIS.Carto.IFeatureSelection
                pFeatureSel = pLayer
                pLayer.Selectable = True

                With pFeatureSel
                    ' Clear empties the layer's current selection first, so afterwards only this
                    ' feature is selected in that layer.
                    .Clear()
                    .Add(rowsToSelect(0))
                End With

                l_ActiveView.Refresh()
                mxDoc.UpdateContents()
            Else
                Dim ndx As String = l_Table.Attribute("relation_to_locate", Nothing)
                If ndx = String.Empty Then
                    Exit Sub
                End If
                Dim relation As Welvoto.Topoforms.Engine.Data.IRelation
                relation = Table.ChildRelations(ndx)
                If Not relation Is Nothing Then
                    Dim es As New RowEnum(GetChildRows(relation.Name))
                    es.AddToSelection()
                Else
                    relation = Table.ParentRelations(ndx)
                    If Not relation Is Nothing Then
                        Dim es As New RowEnum(GetParentRows(relation.Name))
                        es.AddToSelection()
                    End If
                End If
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex)
        Finally
            If Not (mxDoc Is Nothing) AndAlso Marshal.IsComObject(mxDoc) Then Marshal.ReleaseComObject(mxDoc)
        End Try
    End Sub

    ''' <summary>
    ''' Flashes the feature in the given document and does nothing for rows that are not features.
    ''' </summary>
    Private Sub Flash(ByVal mxDoc As IMxDocument)
        If TypeOf (m_esriRow) Is Global.ESRI.ArcGIS.Geodatabase.IFeature Then
            Dim rowToFlash(0) As Global.ESRI.ArcGIS.Geodatabase.IFeature
            Dim [oF] As IFlashing 
            rowToFlash(0) = m_esriRow
            [oF] = New Flashing(mxDoc)
            [oF].FlashObjects(rowToFlash) 
        End If
    End Sub

    ''' <summary>
    ''' CStr(0) passes "0", which is not empty, so the other overload calls PanObjects with "0"
    ''' rather than its default of 2.
    ''' </summary>
    Private Sub Zoom(ByVal mxDoc As IMxDocument)
        Zoom(mxDoc, CStr(0))
    End Sub

    ''' <summary>
    ''' An empty or Nothing factor pans with 2. "value:ScaleRatio" sends the value to
    ''' PanObjectsByScale, and any other text sends its part before the first colon to PanObjects.
    ''' For example, "5000:ScaleRatio" calls PanObjectsByScale with "5000", while "1.5" calls
    ''' PanObjects with "1.5".
    ''' </summary>
    Private Sub Zoom(ByVal mxDoc As IMxDocument, ByVal sZoomFactor As String)
        If TypeOf (m_esriRow) Is Global.ESRI.ArcGIS.Geodatabase.IFeature Then
            Dim rowToFlash(0) As Global.ESRI.ArcGIS.Geodatabase.IFeature
            Dim [oF] As IFlashing 
            Dim vZoomFactor() As String
            rowToFlash(0) = m_esriRow
            [oF] = New Flashing(mxDoc)

            If sZoomFactor Is Nothing OrElse sZoomFactor.Length = 0 Then
                [oF].PanObjects(rowToFlash, 2)
            Else
                vZoomFactor = sZoomFactor.Split(":")
                If vZoomFactor.Length = 2 AndAlso vZoomFactor(1) = "ScaleRatio" Then
                    [oF].PanObjectsByScale(rowToFlash, vZoomFactor(0))
                Else
                    [oF].PanObjects(rowToFlash, vZoomFactor(0))
                End If
            End If
        End If
    End Sub

    ' Evènement d'un changement dans la ligne
    Friend Sub OnESRIRowChange()
        OnRowUpdate_TF()
    End Sub
    ''' <summary>
    ''' Called when the geodatabase row is deleted, and raises the engine's delete notification.
    ''' </summary>
    Friend Sub OnESRIRowDelete()
        OnRowDelete_TF()
    End Sub
    ''' <summary>
    ''' The row is stored before the changing notification is raised, so listeners already see the
    ''' new geodatabase row.
    ''' </summary>
    Friend Sub SetESRIRow(ByVal esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow)
        m_esriRow = esriRow
        OnRowChanging_TF()
    End Sub
#End Region
End Class 

End Namespace
