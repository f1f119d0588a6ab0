' Fills a column of a feature row from the feature in another layer that intersects the centroid
' of the row's own shape. Create stores the XML element and copies its settings into
' m_pAttributes, logging an error when table_name or column_name is absent. SetValue runs only
' when the target is empty, or when update_if_not_null is set. It maps table_name to a map layer
' and builds a point at the shape's centroid. It then searches that layer's feature class for
' intersecting features, optionally narrowed by a where filter and widened by buffer distances
' tried in order. The result comes from UpdateExpression on the feature found, or from
' invalid_value when nothing is found and unique is true.
Imports Exceptions = Welvoto.Topoforms.Engine.API.AppException
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine

Imports Welvoto.Topoforms.Engine.ESRI

Namespace Data
    Public Class SpatialqueryCentroid
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

#Region "Globals declaration" 'Only Global Variables can be declared in this Region!

        ''' <summary>
        ''' Parent object passed to Create; Workspace returns a value only when this object
        ''' implements IDataObject.
        ''' </summary>
        Protected m_pParent As Engine.IObject
        Protected m_pxmlElement As System.Xml.XmlElement
        Protected m_pAttributes As New Collections.Hashtable

#End Region

        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            Me.m_pParent = Parent
            Me.m_pxmlElement = XMLElement

            With New Engine.API.XML(XMLElement)
                Call .SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
                Call .SetAttribute(m_pAttributes, "update_if_not_null", False, "boolean")
                Call .SetAttribute(m_pAttributes, "table_name", String.Empty, "empty")
                If m_pAttributes.Item("table_name") = String.Empty Then _
                    Engine.App.Trace(Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_TABLE"), Engine.App.logSeverity.Error, , XMLElement)
                Call .SetAttribute(m_pAttributes, "column_name", String.Empty, "empty")
                If m_pAttributes.Item("column_name") = String.Empty Then _
                    Engine.App.Trace(Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_COLUMN"), Engine.App.logSeverity.Error, , XMLElement)
                ' unique and invalid_value act together: when no feature is found and unique is
                ' true, the invalid_value string (default "-99999") is written instead of an
                ' expression result.
                Call .SetAttribute(m_pAttributes, "unique", False, "empty")
                Call .SetAttribute(m_pAttributes, "invalid_value", "-99999", "empty")
                ' buffer holds comma-separated distances and filter holds a where clause for the
                ' spatial filter; both default to empty, which means a plain centroid query with
                ' no attribute filter.
                Call .SetAttribute(m_pAttributes, "buffer", "", "empty")
                Call .SetAttribute(m_pAttributes, "filter", "", "empty")
            End With
        End Sub

        Public Sub Destroy() Implements Engine.Data.IValueGenerator.Destroy
        End Sub

        Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then _
                    Return CStr(m_pAttributes.Item("identifier"))

                If m_pAttributes.Contains("name") Then _
                    Return CStr(m_pAttributes.Item("name"))

                Return m_pxmlElement.Name
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.Data.IValueGenerator.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes.Item(Name)
                Catch : Return [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As Engine.Data.IWorkspace Implements Engine.Data.IValueGenerator.Workspace
            Get
                If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Engine.Data.IDataObject Then Return Nothing
                Return CType(m_pParent, Engine.Data.IDataObject).Workspace
            End Get
        End Property

        Public Sub SetValue(ByVal column As Engine.Data.IColumn, ByVal row As Engine.Data.IRow) Implements Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Exit Sub
            If row Is Nothing Then Exit Sub
            ' The target counts as empty when it is DBNull, equal to "0", or blank after trimming.
            ' A value such as "12" is kept unless update_if_not_null is true.
            If (TypeOf row.Item(column.ColumnName) Is DBNull _
                OrElse row.Item(column.ColumnName) = "0" _
                OrElse String.Empty.Equals(Trim(CStr(row.Item(column.ColumnName))))) _
                OrElse Me.Attribute("update_if_not_null") Then
                ' Only ESRI-backed rows carry a feature shape; any other row type is left
                ' untouched.
                If TypeOf row Is Engine.ESRI.Data.IRow Then
                    Dim pSpatialFilter As New SpatialFilter
                    ' pQueryFilter and pSpatialFilter are the same object, so geometry set on
                    ' pSpatialFilter later is what Search uses.
                    Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = pSpatialFilter
                    Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
                    Try
                        If m_pAttributes.Item("table_name") = String.Empty Then _
                            Throw New Exceptions(Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_TABLE_").Replace("%0", column.ColumnName), m_pxmlElement)
                        Dim sNewValue As String = String.Empty
                        Dim pESRIrow As Engine.ESRI.Data.IRow = CType(row, Engine.ESRI.Data.IRow)
                        Dim pMyFeature As IFeature = pESRIrow.ESRIRow
                        If pMyFeature Is Nothing Then Exit Sub
                        Dim pGeometry As IGeometry = pMyFeature.Shape
                        ' table_name is resolved in the row's own dataset, and its SourceName then
                        ' finds the map layer through GetLayer. Searches run on that layer's
                        ' feature class.
                        Dim pASRtable As Engine.ESRI.Data.ITable = row.Table.Dataset.Tables.Item(Me.Attribute("table_name"))
                        If pASRtable Is Nothing Then _
                            Throw New Exceptions(Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_TABLE_").Replace("%0", column.ColumnName), m_pxmlElement)
                        Dim layer As ESRI.ArcGIS.Carto.IFeatureLayer = Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.GetLayer(pASRtable.SourceName)
                        If layer Is Nothing Then _
                            Throw New Exceptions(Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_LAYER_").Replace("%0", CStr(Me.Attribute("table_name"))), m_pxmlElement)

                        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = layer.FeatureClass
                        If Me.Attribute("column_name") = String.Empty Then _
                            Throw New Exceptions(Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_COLUMN_").Replace("%0", column.ColumnName), m_pxmlElement)

                        ' The cast needs a shape that implements IArea, such as a polygon; any
                        ' other shape fails here and the generic Catch wraps the error.
                        Dim pArea As IArea = pGeometry
                        Dim pPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
                        pPoint.X = pArea.Centroid.X
                        pPoint.Y = pArea.Centroid.Y
                        Dim newGeometry As IGeometry = pPoint

                        With pSpatialFilter
                            .GeometryField = pFeatureClass.ShapeFieldName
                            ' Intersects with a single point returns the features that contain or
                            ' touch the centroid.
                            .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            ' Add filter
                            If Me.Attribute("filter") <> String.Empty Then
                                pSpatialFilter.WhereClause = CStr(Me.Attribute("filter"))
                            End If
                        End With

                        ' With buffer distances set, the loop searches around the centroid at
                        ' growing radii instead of at the point itself.
                        If Me.Attribute("buffer") <> String.Empty Then

                            Dim buffers As String = CType(Me.Attribute("buffer"), String)
                            Dim buffer() As String = buffers.Split(","c)

                            Dim pFeature2 As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
                            Dim iter As Integer
                            Dim newValue As String = String.Empty

                            ' The loop stops at the first distance whose buffer finds a feature,
                            ' or after the last distance. For "5,10,20", if nothing lies within 5
                            ' but a feature lies within 10, two passes run and 20 is never tried.
                            While pFeature2 Is Nothing And iter < buffer.Length

                                Dim pTopoOp As ITopologicalOperator = pPoint

                                ' CDbl follows the current culture; a non-numeric entry throws,
                                ' and the generic Catch wraps that error.
                                newGeometry = pTopoOp.Buffer(CDbl(buffer(iter)))
                                pSpatialFilter.Geometry = newGeometry
                                ' The previous pass's cursor is released before the new search, so
                                ' at most one cursor is open at a time.
                                If Not pFCursor Is Nothing Then
                                    If Runtime.InteropServices.Marshal.IsComObject(pFCursor) Then Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                                    pFCursor = Nothing
                                End If
                                pFCursor = pFeatureClass.Search(pQueryFilter, False)
                                pFeature2 = pFCursor.NextFeature()

                                ' newValue is overwritten on each pass, so the written value comes
                                ' from the last pass that ran.
                                If pFeature2 Is Nothing And Me.Attribute("unique") = True Then
                                    newValue = CStr(m_pAttributes.Item("invalid_value"))
                                Else
                                    newValue = UpdateExpression(CStr(Me.Attribute("column_name")), pFeature2)
                                End If


                                iter += 1
                            End While

                            ' The buffer path writes its value and returns here; the Finally still
                            ' releases the last cursor and the filter.
                            row.Item(column.ColumnName) = newValue
                            Exit Sub
                        End If
                        ' Without buffers, the centroid point itself is the search geometry.
                        pSpatialFilter.Geometry = newGeometry

                        pFCursor = pFeatureClass.Search(pQueryFilter, False)
                        Dim pFeature1 As ESRI.ArcGIS.Geodatabase.IFeature = pFCursor.NextFeature()
                        ' Only the first feature returned is used, even when several intersect.
                        If pFeature1 Is Nothing And Me.Attribute("unique") = True Then
                            sNewValue = CStr(m_pAttributes.Item("invalid_value"))
                        Else
                            sNewValue = UpdateExpression(CStr(Me.Attribute("column_name")), pFeature1)
                        End If
                        row.Item(column.ColumnName) = sNewValue
                    Catch ex As Exceptions
                        Throw ex
                    Catch ex As Exception
                        Throw New Exceptions(ex, Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
                    Finally
                        ' Cursor and filter are released whether the method returns normally,
                        ' exits early or throws.
                        If Not pFCursor Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(pFCursor) Then Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                        If Not pQueryFilter Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(pQueryFilter) Then Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                        If Not pSpatialFilter Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(pSpatialFilter) Then Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
                    End Try
                End If
            End If
        End Sub
    End Class

End Namespace
