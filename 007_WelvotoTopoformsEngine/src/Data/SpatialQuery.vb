' Fills a column of a row with values taken from the features of another layer that intersect the
' row's own feature geometry, which can first be buffered. Create reads the settings from the XML
' element into the attribute hashtable, and SetValue reads them back through Attribute, so Create
' must run before SetValue. SetValue acts only when the target cell is null, "0" or blank, or when
' update_if_not_null is set. It then either joins the matched values with the separator or, in
' unique mode, writes a single value or invalid_value. Failures surface as AppException carrying
' the XML element.
Namespace Data
    Public Class SpatialQuery
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator
        '# Variables
        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        Protected m_pxmlElement As System.Xml.XmlElement
        ''' <summary>
        ''' Settings read from the XML element in Create, keyed by attribute name; every later
        ''' lookup in this class goes through this table.
        ''' </summary>
        Protected m_pAttributes As System.Collections.Hashtable = New System.Collections.Hashtable

        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            '# Register the parent
            m_pParent = Parent
            m_pxmlElement = XMLElement
            Dim pXML As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

            '#### on_update_only
            pXML.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
            '#### update_if_not_null
            pXML.SetAttribute(m_pAttributes, "update_if_not_null", False, "boolean")
            '#### table_name
            pXML.SetAttribute(m_pAttributes, "table_name", String.Empty, "empty")
            ' A missing table_name is only traced here, so loading continues; SetValue throws once
            ' it actually needs the table.
            If (m_pAttributes("table_name") = String.Empty) Then App.Trace(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_TABLE"), App.logSeverity.Error, , XMLElement)

            pXML.SetAttribute(m_pAttributes, "column_name", String.Empty, "empty")
            If (m_pAttributes("column_name") = String.Empty) Then App.Trace(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_COLUMN"), App.logSeverity.Error, , XMLElement)

            ' Defaults: a comma between joined values, unique off, "-99999" as the value written
            ' when unique mode finds zero or several matches, and an empty buffer meaning no
            ' buffering.
            pXML.SetAttribute(m_pAttributes, "separator", ",", "empty")

            pXML.SetAttribute(m_pAttributes, "unique", False, "empty")

            pXML.SetAttribute(m_pAttributes, "invalid_value", "-99999", "empty")

            '# Grab the buffer value if exists
            pXML.SetAttribute(m_pAttributes, "buffer", "", "empty")

        End Sub

        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy

        End Sub

        Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                ' Prefers the identifier attribute, then name, then the XML element's tag name.
                If m_pAttributes.Contains("identifier") Then
                    Return m_pAttributes("identifier")
                ElseIf m_pAttributes.Contains("name") Then
                    Return m_pAttributes("name")
                Else
                    Return m_pxmlElement.Name
                End If
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                ' Returns the supplied default both when the key is absent and when the lookup
                ' throws, so callers get no exception from here.
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                ' Nothing unless a parent was registered in Create and it implements IDataObject.
                If m_pParent Is Nothing Then Return Nothing
                If Not (TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject) Then Return Nothing
                Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

        Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Exit Sub
            If row Is Nothing Then Exit Sub

            '# Check logic ...
            Dim _generate As Boolean = False
            ' A cell counts as unset when it is DBNull, equals "0", or trims to an empty string;
            ' for example "  " and "0" trigger generation while "12" does not, unless
            ' update_if_not_null is true.
            If TypeOf row(column.ColumnName) Is System.DBNull Then
                _generate = True
            Else
                If row(column.ColumnName) = "0" Then
                    _generate = True
                ElseIf String.Empty.Equals(Trim(row(column.ColumnName))) Then
                    _generate = True
                End If
            End If

            If _generate OrElse Me.Attribute("update_if_not_null") Then

                ' Only rows backed by an ESRI row are handled; any other row type leaves the cell
                ' unchanged.
                If TypeOf row Is Welvoto.Topoforms.Engine.ESRI.Data.IRow Then

                    '# Grab the geometry of the generated row
                    Dim pFilter As Global.ESRI.ArcGIS.Geodatabase.ISpatialFilter = New Global.ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
                    ' pQFilter is the same filter object seen through IQueryFilter, the interface
                    ' that Search expects.
                    Dim pQFilter As Global.ESRI.ArcGIS.Geodatabase.IQueryFilter = pFilter
                    Dim pFCur As Global.ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
                    Try


                        If (m_pAttributes("table_name") = String.Empty) Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_TABLE_").Replace("%0", column.ColumnName), m_pxmlElement)

                        Dim _result As String = String.Empty

                        '# get the separator ...
                        Dim _separator As String = Me.Attribute("separator")

                        Dim _primaryRow As Welvoto.Topoforms.Engine.ESRI.Data.IRow = row
                        Dim pFeature As Global.ESRI.ArcGIS.Geodatabase.IFeature = _primaryRow.ESRIRow
                        ' Without an underlying feature there is no geometry to query with, so the
                        ' cell is left as it is.
                        If pFeature Is Nothing Then Exit Sub

                        '# get the shape
                        Dim pgeom As Global.ESRI.ArcGIS.Geometry.IGeometry = pFeature.Shape

                        ' The lookup table is resolved by name in the same dataset as the row's
                        ' table; only its SourceName is used, to find the map layer that is
                        ' searched below.
                        Dim _table As Welvoto.Topoforms.Engine.ESRI.Data.ITable = row.Table.Dataset.Tables.Item(
                            Me.Attribute("table_name"))


                        If _table Is Nothing Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_TABLE_"
                            ).Replace("%0", column.ColumnName), m_pxmlElement)


                        '# get the layer ...
                        Dim pFLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer = Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.GetLayer(_table.SourceName)

                        If pFLayer Is Nothing Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_LAYER_").Replace(
                            "%0",
                            Me.Attribute("table_name")
                            ), m_pxmlElement)
                        Dim pFC As Global.ESRI.ArcGIS.Geodatabase.IFeatureClass = pFLayer.FeatureClass

                        If Me.Attribute("column_name") = String.Empty Then Throw New Welvoto.Topoforms.Engine.API.AppException(
                            Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_COLUMN_").Replace(
                            "%0",
                            column.ColumnName), m_pxmlElement)

                        ' FindField returns -1 when the field is absent, and that becomes a
                        ' configuration error naming the missing column.
                        Dim _indexToLook As Integer = pFC.Fields.FindField(Me.Attribute("column_name"))
                        If _indexToLook = -1 Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_COLUMNNOTEXIST_").Replace(
                            "%0",
                            Me.Attribute("column_name")
                            ), m_pxmlElement)


                        '# Finally do a spatial join to get all values in the parcel-table
                        '# Use the buffered geometry when a buffer value is given
                        Dim pTmpPGeom As Global.ESRI.ArcGIS.Geometry.IGeometry = pgeom
                        ' A buffer is applied only when the attribute is numeric; a non-numeric
                        ' buffer is ignored and the raw shape is used. With buffer "5", features
                        ' within 5 units of the shape, in the geometry's units, also match.
                        If Me.Attribute("buffer") <> String.Empty Then
                            Dim pTopoOper As Global.ESRI.ArcGIS.Geometry.ITopologicalOperator = pgeom
                            '# it must be a valid float
                            If IsNumeric(Me.Attribute("buffer")) Then
                                pTmpPGeom = pTopoOper.Buffer(CType(Me.Attribute("buffer"), Double))
                            End If
                        End If
                        With pFilter
                            .Geometry = pTmpPGeom
                            .GeometryField = pFC.ShapeFieldName
                            .SpatialRel = Global.ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                        End With
                        ' Recycling is off, so each NextFeature returns its own feature object.
                        pFCur = pFC.Search(pQFilter, False)
                        Dim pFeat As Global.ESRI.ArcGIS.Geodatabase.IFeature = pFCur.NextFeature
                        ' Unique mode with no intersecting feature writes invalid_value; without
                        ' unique mode the result stays empty.
                        If pFeat Is Nothing And Me.Attribute("unique") = True Then
                            _result = CStr(m_pAttributes("invalid_value"))
                        Else
                            Dim i As Integer = 0
                            While Not (pFeat Is Nothing)
                                ' Each value is followed by the separator, so the trailing one is
                                ' cut off afterwards: values A and B with "," give "A,B," and then
                                ' "A,B".
                                _result = _result & _
                                    pFeat.Value(_indexToLook) & _
                                    _separator
                                pFeat = pFCur.NextFeature
                                i += 1
                            End While

                            If _result.Length > 0 Then
                                _result = _result.Substring(
                                0,
                                _result.Length - _separator.Length
                                )
                            End If

                            ' Unique mode accepts exactly one match; with two or more, the joined
                            ' text is replaced by invalid_value, such as "-99999".
                            If i > 1 And Me.Attribute("unique") = True Then
                                _result = CStr(m_pAttributes("invalid_value"))
                            End If
                        End If

                        row(column.ColumnName) = _result

                    Catch err As Welvoto.Topoforms.Engine.API.AppException
                        ' AppExceptions already carry their message and element and pass on
                        ' unchanged; any other failure is wrapped with a message naming the target
                        ' column.
                        Throw err
                    Catch ex As Exception
                        Throw New Welvoto.Topoforms.Engine.API.AppException(ex, Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
                    Finally
                        ' Releases the cursor and filter COM references right away instead of
                        ' waiting for garbage collection; this runs on success, on error and on
                        ' the early exit when the row has no feature.
                        If Not pFCur Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pFCur) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                        If Not pQFilter Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pQFilter) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pQFilter)
                        If Not pFilter Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pFilter) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFilter)
                    End Try
                End If

            End If
        End Sub

    End Class

End Namespace
