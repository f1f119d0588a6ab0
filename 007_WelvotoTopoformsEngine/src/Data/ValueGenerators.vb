' Three value generators each fill one column of an edited row, configured by an XML element whose
' attributes Create parses into a hashtable that SetValue later reads, so Create must run before
' SetValue. CreateParentCode finds the one feature of a configured layer that intersects the row's
' shape and uses its code as a parent code. It then numbers the row as that parent code followed
' by a two-digit sequence. MapScale writes the focus map's scale, optionally divided by a factor.
' ConnectedJunction joins values read from the from and to junction features of an edge feature.
Imports esriGeodatabase = ESRI.ArcGIS.Geodatabase
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.ESRI

Namespace Data

    ''' <summary>
    ''' Numbers a row below the parent area it lies in: parent code 12 gives child numbers 1201,
    ''' 1202 and so on, taken from the highest child already stored.
    ''' </summary>
    Public Class CreateParentCode
        Implements IValueGenerator

        ''' <summary>
        ''' Owner passed to Create; Workspace reads it only when it is an IDataObject.
        ''' </summary>
        Protected m_pParent As IObject
        ''' <summary>
        ''' Configuring element, kept for Identifier's last fallback and attached to every
        ''' AppException raised in SetValue.
        ''' </summary>
        Protected m_pxmlElement As System.Xml.XmlElement

        ''' <summary>
        ''' Attribute values parsed from the element, keyed by attribute name, with the defaults
        ''' given in Create when the element omits them.
        ''' </summary>
        Protected m_pAttributes As New Hashtable

        ''' <summary>
        ''' Missing table_name or column_name is only traced here, so a bad configuration still
        ''' loads, and the same check fails again with an exception each time SetValue runs.
        ''' </summary>
        Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IValueGenerator.Create
            m_pParent = Parent
            m_pxmlElement = XMLElement

            Dim pxmlAPI As New XML(XMLElement)

            pxmlAPI.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
            pxmlAPI.SetAttribute(m_pAttributes, "update_on_load", False, "boolean")

            'Attribute Table_name
            pxmlAPI.SetAttribute(m_pAttributes, "table_name", String.Empty, "empty")
            ' A blank configured value counts as missing, as does an absent attribute.
            If m_pAttributes("table_name") = String.Empty Then
                App.Trace(ESRI.Data.ResMan.GetString("ERR_SPATIALQUERY_TABLE"), App.logSeverity.Error, , XMLElement)
            End If

            'Attribute Column_name
            pxmlAPI.SetAttribute(m_pAttributes, "column_name", String.Empty, "empty")
            If m_pAttributes("column_name") = String.Empty Then
                App.Trace(ESRI.Data.ResMan.GetString("ERR_SPATIALQUERY_COLUMN"), App.logSeverity.Error, , XMLElement)
            End If

            'Attribute invalid_value
            pxmlAPI.SetAttribute(m_pAttributes, "invalid_value", "-99999", "empty")

        End Sub

        Public Sub Destroy() Implements IValueGenerator.Destroy

        End Sub

        ''' <summary>
        ''' Prefers an explicit identifier, then a name attribute, then the element's tag name, so
        ''' every generator has some label.
        ''' </summary>
        Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then Return m_pAttributes("identifier")
                If m_pAttributes.Contains("name") Then Return m_pAttributes("name")
                Return m_pxmlElement.Name
            End Get
        End Property

        ''' <summary>
        ''' Returns the caller's default both when the key is absent and when the lookup throws, so
        ''' callers never see an exception from here.
        ''' </summary>
        ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IValueGenerator.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Nothing when there is no parent or the parent is not a data object.
        ''' </summary>
        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IValueGenerator.Workspace
            Get
                If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is IDataObject Then Return Nothing
                Return DirectCast(m_pParent, IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Leaves a filled column as it is; a blank one gets a child number, or invalid_value
        ''' (default -99999) when the parent feature cannot be found uniquely.
        ''' </summary>
        Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
            If column Is Nothing OrElse row Is Nothing Then Exit Sub
            Dim pCursor As Global.ESRI.ArcGIS.Geodatabase.ICursor = Nothing
            Dim pFeatureCursor As Global.ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
            Try
                ' Only DBNull or whitespace-only values trigger generation, so numbers already
                ' present are never renumbered.
                If TypeOf row(column.ColumnName) Is DBNull OrElse String.Empty.Equals(Trim(row(column.ColumnName))) Then
                    Dim pQueryFilter As Global.ESRI.ArcGIS.Geodatabase.IQueryFilter
                    ' The spatial filter is also used through its IQueryFilter interface, which is
                    ' what Search takes.
                    Dim pSpatialFilter As New esriGeodatabase.SpatialFilterClass
                    pQueryFilter = pSpatialFilter

                    If m_pAttributes("table_name") = String.Empty Then
                        Throw New AppException(ESRI.Data.ResMan.GetString("ERR_SPATIALQUERY_TABLE_").Replace("%0", column.ColumnName), m_pxmlElement)
                    End If

                    Dim pRow As Welvoto.Topoforms.Engine.ESRI.Data.IRow = row
                    Dim pFeature As esriGeodatabase.IFeature = pRow.ESRIRow
                    ' A row with no underlying feature has no shape to query with and is left
                    ' blank without error.
                    If pFeature Is Nothing Then Exit Sub

                    Dim pGeometry As Global.ESRI.ArcGIS.Geometry.IGeometry  'Shape geometry
                    pGeometry = pFeature.Shape

                    Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable
                    ' The table name is looked up among the tables of the row's own dataset.
                    pTable = row.Table.Dataset.Tables(Attribute("table_name"))
                    If pTable Is Nothing Then
                        Throw New AppException(ESRI.Data.ResMan.GetString("ERR_SPATIALQUERY_TABLE_").Replace("%0", column.ColumnName), m_pxmlElement)
                    End If

                    Dim pFeatureLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer  'Feature layer based on table
                    ' The feature class is reached through the map layer for the table's source
                    ' name, so the parent layer has to be loaded in the map.
                    pFeatureLayer = ESRI.Data.GetLayer(pTable.SourceName)
                    If pFeatureLayer Is Nothing Then
                        Throw New AppException(ESRI.Data.ResMan.GetString("ERR_SPATIALQUERY_LAYER_").Replace("%0", Attribute("table_name")), m_pxmlElement)
                    End If

                    Dim pFeatureClass As Global.ESRI.ArcGIS.Geodatabase.IFeatureClass ' (Feature)layer to query
                    pFeatureClass = pFeatureLayer.FeatureClass

                    Dim pColumnIndex As Integer 'Colum to fing values in
                    If Attribute("column_name") = String.Empty Then
                        Throw New AppException(ESRI.Data.ResMan.GetString("ERR_SPATIALQUERY_COLUMN_").Replace("%0", column.ColumnName), m_pxmlElement)
                    End If
                    ' FindField returns -1 for an unknown field, which is reported with the
                    ' configured column name.
                    pColumnIndex = pFeatureClass.Fields.FindField(Attribute("column_name"))
                    If pColumnIndex = -1 Then
                        Throw New AppException(ESRI.Data.ResMan.GetString("ERR_SPATIALQUERY_COLUMNNOTEXIST_").Replace("%0", Attribute("column_name")), m_pxmlElement)
                    End If
                    ' Parent candidates are features whose shape intersects the row's shape,
                    ' including ones that only touch it.
                    pSpatialFilter.Geometry = pGeometry
                    pSpatialFilter.GeometryField = pFeatureClass.ShapeFieldName
                    pSpatialFilter.SpatialRel = Global.ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

                    Dim findvalue As String = String.Empty
                    ' Non-recycling cursor, so each NextFeature returns a separate feature object.
                    pFeatureCursor = pFeatureClass.Search(pQueryFilter, False)
                    Dim pFeature2 As Global.ESRI.ArcGIS.Geodatabase.IFeature

                    pFeature2 = pFeatureCursor.NextFeature

                    Dim nrOfFeatures As Integer
                    ' No intersecting parent: the column gets invalid_value instead of a number.
                    If pFeature2 Is Nothing Then
                        row(column.ColumnName) = m_pAttributes("invalid_value")
                    Else
                        nrOfFeatures = 0
                        ' Every match is counted, and findvalue ends up holding the code of the
                        ' last one.
                        Do While Not (pFeature2 Is Nothing)
                            findvalue = pFeature2.Value(pColumnIndex)
                            pFeature2 = pFeatureCursor.NextFeature
                            nrOfFeatures = nrOfFeatures + 1
                        Loop
                        ' A row lying over two parents, say across a boundary, gets invalid_value,
                        ' because the code is used only when exactly one feature matched.
                        If Not nrOfFeatures = 1 Then
                            row(column.ColumnName) = m_pAttributes("invalid_value")
                        Else
                            Dim pTable1 As ITable = row.Table

                            ' A parent with an empty code leaves the column blank instead of
                            ' producing a number.
                            If findvalue = String.Empty Then Exit Sub

                            Dim pWorkspace As esriGeodatabase.IFeatureWorkspace
                            Dim ipDataset As esriGeodatabase.IDataset
                            ipDataset = CType(row.Table, ESRI.Data.ITable).ESRITable
                            pWorkspace = ipDataset.Workspace

                            Dim eWorkspace As esriGeodatabase.IWorkspace = ipDataset.Workspace 'Used forP+
                            Dim eSQLSyntax As esriGeodatabase.ISQLSyntax = eWorkspace 'Used for P+
                            Dim cStartSpChar As String
                            cStartSpChar = eSQLSyntax.GetSpecialCharacter(esriGeodatabase.esriSQLSpecialCharacters.esriSQL_WildcardSingleMatch) 'Used for P+

                            ' A non-numeric code raises FormatException, which the general handler
                            ' below turns into an AppException naming the column.
                            If Not IsNumeric(findvalue) Then
                                Throw New FormatException("The parent code is not a number.")
                            End If

                            Dim pQFilter As esriGeodatabase.IQueryFilter
                            pQFilter = New esriGeodatabase.QueryFilterClass
                            ' For parent code 12 the filter is column > 1200 AND column <= 1299,
                            ' which selects the existing children 1201 to 1299 in the row's own
                            ' table.
                            pQFilter.WhereClause = column.ColumnName & " >  " & findvalue & "00" & " AND " & column.ColumnName & " <=  " & findvalue & "99"

                            Dim pTable2 As esriGeodatabase.ITable
                            pTable2 = CType(row.Table, ESRI.Data.ITable).ESRITable

                            ' Sorting the matching rows in descending order puts the highest
                            ' existing child number first, so one NextRow gives the maximum.
                            Dim pTableSort As esriGeodatabase.ITableSort
                            pTableSort = New esriGeodatabase.TableSortClass
                            With pTableSort
                                .Table = pTable2
                                .Fields = column.ColumnName
                                .Ascending(column.ColumnName) = False
                                .QueryFilter = pQFilter
                                .Sort(Nothing)
                            End With


                            pCursor = pTableSort.Rows
                            Dim pRowBuffer2 As esriGeodatabase.IRow
                            pRowBuffer2 = pCursor.NextRow

                            Dim sCodeNr1 As String = String.Empty
                            ' With no existing child the sequence starts at 01, giving 1201 for
                            ' parent 12.
                            If pRowBuffer2 Is Nothing Then
                                sCodeNr1 = "01"
                            Else
                                Dim vRowValue As Object
                                vRowValue = pRowBuffer2.Value(pTable2.FindField(column.ColumnName))
                                If IsDBNull(vRowValue) Then
                                    sCodeNr1 = "01"
                                Else
                                    ' Right takes the last two digits and adds one: 1207 yields
                                    ' "07" + 1 = 8, stored as "8".
                                    sCodeNr1 = Right(vRowValue, 2) + 1
                                End If
                            End If

                            Dim Value As Integer
                            ' Concatenation is done before the conversion: "12" & "08" becomes the
                            ' integer 1208.
                            Value = findvalue & sCodeNr1.PadLeft(2, "0")

                            ' LastNumberGenerated carries the highest number handed out for this
                            ' column across calls, so two calls that see the same table maximum
                            ' still get distinct numbers: with 1208 already handed out, the next
                            ' call gets 1209 instead of 1208 again. It counts on only while it lies
                            ' under the same parent code; a number of another parent is replaced.
                            If column.LastNumberGenerated >= Value AndAlso column.LastNumberGenerated \ 100 = Value \ 100 Then
                                column.LastNumberGenerated += 1
                            Else
                                column.LastNumberGenerated = Value
                            End If

                            ' The counter, not Value, is written, so the row gets the bumped
                            ' number when the counter was ahead.
                            row(column.ColumnName) = column.LastNumberGenerated
                        End If
                    End If

                End If
            Catch ex As AppException
                ' AppExceptions are rethrown unchanged so their specific message survives; any
                ' other failure is wrapped with the column name.
                Throw ex
            Catch ex As Exception
                Throw New AppException(ex, ESRI.Data.ResMan.GetString("ERR_PARENTCODE_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
            Finally
                ' The sort cursor is released on every path, including after an exception.
                If Not pCursor Is Nothing Then
                    If System.Runtime.InteropServices.Marshal.IsComObject(pCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                End If
            End Try


        End Sub


    End Class


    ''' <summary>
    ''' Fills a blank or zero column with the current scale of the ArcMap focus map.
    ''' </summary>
    Public Class MapScale
        Implements IValueGenerator

        Protected m_pParent As IObject
        Protected m_pxmlElement As System.Xml.XmlElement

        Protected m_pAttributes As New Hashtable

        ''' <summary>
        ''' factor defaults to 0, which means the raw map scale is stored.
        ''' </summary>
        Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IValueGenerator.Create
            m_pParent = Parent
            m_pxmlElement = XMLElement

            Dim pxmlAPI As New XML(XMLElement)

            pxmlAPI.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
            pxmlAPI.SetAttribute(m_pAttributes, "factor", 0, "integer")


        End Sub

        Public Sub Destroy() Implements IValueGenerator.Destroy

        End Sub

        Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then Return m_pAttributes("identifier")
                If m_pAttributes.Contains("name") Then Return m_pAttributes("name")
                Return m_pxmlElement.Name
            End Get
        End Property

        ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IValueGenerator.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IValueGenerator.Workspace
            Get
                If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is IDataObject Then Return Nothing
                Return DirectCast(m_pParent, IDataObject).Workspace
            End Get
        End Property

        Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
            If column Is Nothing OrElse row Is Nothing Then Exit Sub

            ' A stored "0" counts as empty here, just like DBNull or whitespace.
            If TypeOf row(column.ColumnName) Is DBNull OrElse row(column.ColumnName) = "0" OrElse String.Empty.Equals(Trim(row(column.ColumnName))) Then


                Dim pMxDocument As Global.ESRI.ArcGIS.ArcMapUI.IMxDocument = ESRI.Data.ArcMap.Document
                ' Any failure inside this block, such as a missing document or map, is swallowed
                ' and leaves the column unchanged.
                Try

                    Dim pMap As Global.ESRI.ArcGIS.Carto.IMap = pMxDocument.FocusMap

                    ' Scale 25000 with factor 1000 gives 25. Math.Round rounds halves to even, so
                    ' scale 2500 gives 2, not 3.
                    Dim factor As Integer = m_pAttributes("factor")
                    If factor <> 0 Then
                        ' Any scale below 1000 stores 1, whatever the factor.
                        If pMap.MapScale < 1000 Then
                            row(column.ColumnName) = 1
                        Else
                            row(column.ColumnName) = Math.Round(pMap.MapScale / factor, 0)
                        End If
                    Else
                        row(column.ColumnName) = pMap.MapScale
                    End If

                Catch

                Finally
                    ' The document reference is released after the value is written or the failure
                    ' swallowed.
                    If Not pMxDocument Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pMxDocument) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pMxDocument)
                End Try

            End If
        End Sub

    End Class

    ''' <summary>
    ''' Labels an edge feature with values from its from and to junctions, such as "17/23".
    ''' </summary>
    Public Class ConnectedJunction
        Implements IValueGenerator

        Protected m_pParent As IObject
        Protected m_pxmlElement As System.Xml.XmlElement

        Protected m_pAttributes As New Hashtable

        ''' <summary>
        ''' An empty fromfield_name or tofield_name is only traced; SetValue then finds no such
        ''' field and leaves that part empty.
        ''' </summary>
        Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IValueGenerator.Create
            m_pParent = Parent
            m_pxmlElement = XMLElement

            Dim pxmlAPI As New XML(XMLElement)

            pxmlAPI.SetAttribute(m_pAttributes, "fromfield_name", "", "string")
            If m_pAttributes("fromfield_name") = String.Empty Then
                App.Trace(ESRI.Data.ResMan.GetString("ERR_GETCONNECTED_FIELD"), App.logSeverity.Error, , XMLElement)
            End If

            pxmlAPI.SetAttribute(m_pAttributes, "fromlast_part", "", "string")

            pxmlAPI.SetAttribute(m_pAttributes, "tofield_name", "", "string")
            If m_pAttributes("tofield_name") = String.Empty Then
                App.Trace(ESRI.Data.ResMan.GetString("ERR_GETCONNECTED_FIELD"), App.logSeverity.Error, , XMLElement)
            End If

            pxmlAPI.SetAttribute(m_pAttributes, "tolast_part", "", "string")
            pxmlAPI.SetAttribute(m_pAttributes, "separator", "", "string")
            ' update_if_not_null makes SetValue overwrite a filled column as well.
            pxmlAPI.SetAttribute(m_pAttributes, "update_if_not_null", False, "boolean")

        End Sub

        Public Sub Destroy() Implements IValueGenerator.Destroy

        End Sub

        Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then Return m_pAttributes("identifier")
                If m_pAttributes.Contains("name") Then Return m_pAttributes("name")
                Return m_pxmlElement.Name
            End Get
        End Property

        ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IValueGenerator.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IValueGenerator.Workspace
            Get
                If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is IDataObject Then Return Nothing
                Return DirectCast(m_pParent, IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Both junction parts default to empty, so a missing junction or field gives a partial
        ''' label instead of an error.
        ''' </summary>
        Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
            If column Is Nothing OrElse row Is Nothing Then Exit Sub

            Try
                ' Runs for DBNull, "0" or blank values, or for any value when update_if_not_null
                ' is set.
                If TypeOf row(column.ColumnName) Is DBNull OrElse row(column.ColumnName) = "0" OrElse String.Empty.Equals(Trim(row(column.ColumnName))) OrElse Attribute("update_if_not_null") Then
                    ' Only rows backed by an ESRI row are handled; others are left unchanged.
                    If TypeOf row Is ESRI.Data.IRow Then
                        Dim pRow As ESRI.Data.IRow = row

                        Dim pFeature As Global.ESRI.ArcGIS.Geodatabase.IFeature = pRow.ESRIRow
                        Dim pEdgeFeat As Global.ESRI.ArcGIS.Geodatabase.IEdgeFeature = pFeature

                        ' A row with no feature behind it ends here.
                        If pEdgeFeat Is Nothing Then Exit Sub

                        Dim fromstring As String = String.Empty
                        Dim pFeature2 As Global.ESRI.ArcGIS.Geodatabase.IFeature = pEdgeFeat.FromJunctionFeature
                        If Not pFeature2 Is Nothing Then
                            Dim fcFromColumnIndex As Integer = pFeature2.Fields.FindField(m_pAttributes("fromfield_name"))
                            If Not fcFromColumnIndex = -1 Then
                                fromstring = pFeature2.Value(fcFromColumnIndex)
                                If Not m_pAttributes("fromlast_part") = String.Empty Then
                                    ' Keeps the text after the last occurrence of fromlast_part:
                                    ' "PIPE-J-17" with "-" gives "17". If the marker is absent,
                                    ' LastIndexOf gives -1 and the whole value is kept.
                                    fromstring = fromstring.SubString(fromstring.LastIndexOf(m_pAttributes("fromlast_part")) + 1)
                                End If
                            End If
                        End If

                        Dim tostring As String = String.Empty
                        Dim pFeature3 As Global.ESRI.ArcGIS.Geodatabase.IFeature = pEdgeFeat.ToJunctionFeature
                        If Not pFeature3 Is Nothing Then
                            Dim fcToColumnIndex As Integer = pFeature3.Fields.FindField(m_pAttributes("tofield_name"))
                            If Not fcToColumnIndex = -1 Then
                                tostring = pFeature3.Value(fcToColumnIndex)
                                If Not m_pAttributes("tolast_part") = String.Empty Then
                                    ' Same trimming for the to side, using tolast_part.
                                    tostring = tostring.SubString(tostring.LastIndexOf(m_pAttributes("tolast_part")) + 1)
                                End If
                            End If
                        End If
                        ' With separator "/" this gives "17/23"; an empty separator joins the
                        ' parts directly.
                        row(column.ColumnName) = fromstring & m_pAttributes("separator") & tostring

                    End If
                End If

            Catch ex As AppException
                ' AppExceptions keep their own message; other failures are wrapped with the column
                ' name and the configuring element.
                Throw ex
            Catch ex As Exception
                Throw New AppException(ex, ESRI.Data.ResMan.GetString("ERR_CONNECTED_JUNCTION_").Replace("%0", column.ColumnName), m_pxmlElement)
            End Try

        End Sub


    End Class


End Namespace
