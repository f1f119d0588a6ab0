' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase): tables, feature classes and their rows over
' the workspace file's DataTables (format described in Workspace.vb).
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports NG = NetTopologySuite.Geometries
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Class TableClass
        Implements ITable, IObjectClass, IDataset, ISubtypes, IObjectClassEvents_Event

        Friend ReadOnly Workspace As WorkspaceClass
        Friend ReadOnly Data As DataTable
        Private m_fields As FieldsClass

        Public Event OnCreate(ByVal obj As IObject) Implements IObjectClassEvents_Event.OnCreate
        Public Event OnChange(ByVal obj As IObject) Implements IObjectClassEvents_Event.OnChange
        Public Event OnDelete(ByVal obj As IObject) Implements IObjectClassEvents_Event.OnDelete

        Friend Sub New(ByVal ws As WorkspaceClass, ByVal dt As DataTable)
            Workspace = ws : Data = dt
        End Sub

        Friend Shared Function Prop(ByVal props As PropertyCollection, ByVal key As String, ByVal def As String) As String
            If props.ContainsKey(key) AndAlso props(key) IsNot Nothing Then Return CStr(props(key))
            Return def
        End Function

        ''' <summary>The field type of a column: its FieldType property, else from its data type.</summary>
        Friend Shared Function ColumnFieldType(ByVal c As DataColumn) As esriFieldType
            Dim s As String = Prop(c.ExtendedProperties, "FieldType", "")
            If s <> "" Then Return CType([Enum].Parse(GetType(esriFieldType), s), esriFieldType)
            Select Case System.Type.GetTypeCode(c.DataType)
                Case TypeCode.Int16, TypeCode.Byte : Return esriFieldType.esriFieldTypeSmallInteger
                Case TypeCode.Int32, TypeCode.Int64 : Return esriFieldType.esriFieldTypeInteger
                Case TypeCode.Single : Return esriFieldType.esriFieldTypeSingle
                Case TypeCode.Double, TypeCode.Decimal : Return esriFieldType.esriFieldTypeDouble
                Case TypeCode.DateTime : Return esriFieldType.esriFieldTypeDate
                Case TypeCode.String : Return esriFieldType.esriFieldTypeString
            End Select
            If c.DataType Is GetType(Guid) Then Return esriFieldType.esriFieldTypeGUID
            Return esriFieldType.esriFieldTypeBlob
        End Function

        Friend ReadOnly Property OIDColumn() As DataColumn
            Get
                If Data.PrimaryKey.Length > 0 Then Return Data.PrimaryKey(0)
                Return Nothing
            End Get
        End Property

        Friend Function NextOID() As Integer
            Dim c As DataColumn = OIDColumn
            Dim max As Integer = 0
            For Each r As DataRow In Data.Rows
                If Not IsDBNull(r(c)) Then max = Math.Max(max, CInt(r(c)))
            Next
            Return max + 1
        End Function

        ''' <summary>A row object holding a copy of the item values (shapes become geometries).</summary>
        Friend Overridable Function RowFromItems(ByVal items As Object()) As RowClass
            Return New RowClass(Me, items)
        End Function

        Friend Function FindDataRow(ByVal oid As Integer) As DataRow
            Return Data.Rows.Find(oid)
        End Function

        ''' <summary>OIDs of the rows the filter selects (where clause, then spatial filter), in table order.</summary>
        Friend Function Matching(ByVal filter As IQueryFilter, Optional ByVal among As IEnumerable(Of Integer) = Nothing) As List(Of Integer)
            Dim where As WhereClause = Nothing
            If filter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(filter.WhereClause) Then where = New WhereClause(filter.WhereClause, Data)
            Dim spatial As Func(Of DataRow, Boolean) = SpatialTest(TryCast(filter, ISpatialFilter))
            Dim rows As IEnumerable(Of DataRow)
            If among Is Nothing Then
                rows = Data.Rows.Cast(Of DataRow)()
            Else
                rows = among.Select(Function(o) FindDataRow(o)).Where(Function(r) r IsNot Nothing)
            End If
            Dim oid As DataColumn = OIDColumn
            Return rows.Where(Function(r) (where Is Nothing OrElse where.Matches(r)) AndAlso (spatial Is Nothing OrElse spatial(r))).Select(Function(r) CInt(r(oid))).ToList()
        End Function

        Protected Overridable Function SpatialTest(ByVal sf As ISpatialFilter) As Func(Of DataRow, Boolean)
            If sf IsNot Nothing AndAlso sf.Geometry IsNot Nothing Then Throw New COMException("A spatial filter needs a feature class: " & Name)
            Return Nothing
        End Function

        ' ---- IClass ----
        Public ReadOnly Property Fields() As IFields Implements IClass.Fields
            Get
                If m_fields Is Nothing Then m_fields = New FieldsClass(Data.Columns.Cast(Of DataColumn)().Select(Function(c) New FieldClass(Workspace, c)))
                Return m_fields
            End Get
        End Property
        Public Function FindField(ByVal Name_ As String) As Integer Implements IClass.FindField
            If Name_ Is Nothing Then Return -1
            If Name_.StartsWith(Name & ".", StringComparison.OrdinalIgnoreCase) Then Name_ = Name_.Substring(Name.Length + 1)
            Return Fields.FindField(Name_)
        End Function
        Public ReadOnly Property OIDFieldName() As String Implements IClass.OIDFieldName
            Get
                Return If(OIDColumn Is Nothing, "", OIDColumn.ColumnName)
            End Get
        End Property
        Public ReadOnly Property HasOID() As Boolean Implements IClass.HasOID
            Get
                Return OIDColumn IsNot Nothing
            End Get
        End Property

        ' ---- ITable ----
        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return New CursorClass(Me, Matching(QueryFilter))
        End Function
        ''' <summary>
        ''' selType and selectionContainer are ignored, and the set is always a list of OIDs; in
        ''' ArcObjects selType chooses how the selection set is held (ID set, snapshot or hybrid).
        ''' </summary>
        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select
            If selOption = esriSelectionOption.esriSelectionOptionEmpty Then Return New SelectionSetClass(Me, New List(Of Integer))
            Dim ids As List(Of Integer) = Matching(QueryFilter)
            If selOption = esriSelectionOption.esriSelectionOptionOnlyOne AndAlso ids.Count > 1 Then ids = ids.Take(1).ToList()
            Return New SelectionSetClass(Me, ids)
        End Function
        Public Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Matching(QueryFilter).Count
        End Function
        Public Function GetRow(ByVal OID As Integer) As IRow Implements ITable.GetRow
            Dim dr As DataRow = FindDataRow(OID)
            If dr Is Nothing Then Throw New COMException("A requested row object could not be located: " & Name & " " & OID)
            Return RowFromItems(dr.ItemArray)
        End Function
        ''' <summary>Inserts a row with the fields' defaults at once and gives it its OID.</summary>
        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Dim r As RowClass = CType(CreateRowBuffer(), RowClass)
            r.Insert()
            Return r
        End Function
        ''' <summary>A row with the fields' defaults and OID -1; its first Store inserts it.</summary>
        Public Function CreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
            Dim items(Data.Columns.Count - 1) As Object
            For i As Integer = 0 To items.Length - 1
                Dim c As DataColumn = Data.Columns(i)
                items(i) = If(c Is OIDColumn, CObj(-1), If(c.DefaultValue, DBNull.Value))
            Next
            Dim r As RowClass = RowFromItems(items)
            r.IsNew = True
            Return r
        End Function
        Public Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            For Each oid As Integer In Matching(QueryFilter)
                GetRow(oid).Delete()
            Next
        End Sub

        ' ---- IObjectClass ----
        Public ReadOnly Property AliasName() As String Implements IObjectClass.AliasName
            Get
                Return Prop(Data.ExtendedProperties, "AliasName", Name)
            End Get
        End Property
        Public ReadOnly Property ObjectClassID() As Integer Implements IObjectClass.ObjectClassID
            Get
                ' The ID is the table's 1-based position among the workspace's DataTables.
                ' ArcObjects takes it from the geodatabase's registration of the class instead.
                Return Workspace.Data.Tables.IndexOf(Data) + 1
            End Get
        End Property

        ' ---- IDataset ----
        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return Data.TableName
            End Get
        End Property
        Public ReadOnly Property BrowseName() As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
        End Property
        Public ReadOnly Property FullName() As IName Implements IDataset.FullName
            Get
                Return New TableNameClass(Workspace, Name)
            End Get
        End Property
        Private ReadOnly Property IDataset_Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return Workspace
            End Get
        End Property
        Public Overridable ReadOnly Property Type() As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTTable
            End Get
        End Property
        Public ReadOnly Property Category() As String Implements IDataset.Category
            Get
                Return Prop(Data.ExtendedProperties, "DatasetType", "Table")
            End Get
        End Property

        ' ---- ISubtypes ----
        Private Function SubtypeRows() As IEnumerable(Of DataRow)
            Dim st As DataTable = Workspace.Data.Tables("GDB_Subtypes")
            If st Is Nothing Then Return New DataRow() {}
            Return st.Rows.Cast(Of DataRow)().Where(Function(r) String.Equals(CStr(r("TableName")), Name, StringComparison.OrdinalIgnoreCase))
        End Function
        Private Function SubtypeFieldRow(ByVal code As Integer, ByVal fieldName As String) As DataRow
            Return SubtypeRows().FirstOrDefault(Function(r) CInt(r("SubtypeCode")) = code AndAlso Not IsDBNull(r("FieldName")) AndAlso String.Equals(CStr(r("FieldName")), fieldName, StringComparison.OrdinalIgnoreCase))
        End Function
        Public ReadOnly Property HasSubtype() As Boolean Implements ISubtypes.HasSubtype
            Get
                Return SubtypeFieldName <> ""
            End Get
        End Property
        Public ReadOnly Property SubtypeFieldName() As String Implements ISubtypes.SubtypeFieldName
            Get
                Return Prop(Data.ExtendedProperties, "SubtypeField", "")
            End Get
        End Property
        Public ReadOnly Property SubtypeFieldIndex() As Integer Implements ISubtypes.SubtypeFieldIndex
            Get
                Return If(HasSubtype, FindField(SubtypeFieldName), -1)
            End Get
        End Property
        Public ReadOnly Property DefaultSubtypeCode() As Integer Implements ISubtypes.DefaultSubtypeCode
            Get
                Return CInt(Prop(Data.ExtendedProperties, "DefaultSubtype", "0"))
            End Get
        End Property
        Public ReadOnly Property Subtypes() As IEnumSubtype Implements ISubtypes.Subtypes
            Get
                Return New EnumSubtypeClass(SubtypeRows().Where(Function(r) IsDBNull(r("FieldName")) OrElse CStr(r("FieldName")) = "").Select(Function(r) Tuple.Create(CInt(r("SubtypeCode")), CStr(r("SubtypeName")))).ToList())
            End Get
        End Property
        Public ReadOnly Property SubtypeName(ByVal SubtypeCode As Integer) As String Implements ISubtypes.SubtypeName
            Get
                Dim r As DataRow = SubtypeRows().FirstOrDefault(Function(x) CInt(x("SubtypeCode")) = SubtypeCode)
                If r Is Nothing Then Throw New COMException("Subtype not found: " & SubtypeCode)
                Return CStr(r("SubtypeName"))
            End Get
        End Property
        ''' <summary>The subtype's domain for the field, else the field's own domain.</summary>
        Public ReadOnly Property Domain(ByVal SubtypeCode As Integer, ByVal FieldName As String) As IDomain Implements ISubtypes.Domain
            Get
                Dim r As DataRow = SubtypeFieldRow(SubtypeCode, FieldName)
                If r IsNot Nothing AndAlso Not IsDBNull(r("DomainName")) Then Return Workspace.DomainByName(CStr(r("DomainName")))
                Dim i As Integer = FindField(FieldName)
                If i < 0 Then Throw New COMException("Field not found: " & FieldName)
                Return Fields.Field(i).Domain
            End Get
        End Property
        Public ReadOnly Property SubtypeDefaultValue(ByVal SubtypeCode As Integer, ByVal FieldName As String) As Object Implements ISubtypes.DefaultValue
            Get
                Dim r As DataRow = SubtypeFieldRow(SubtypeCode, FieldName)
                If r IsNot Nothing AndAlso Not IsDBNull(r("DefaultValue")) Then Return r("DefaultValue")
                Dim i As Integer = FindField(FieldName)
                If i < 0 Then Throw New COMException("Field not found: " & FieldName)
                Return Fields.Field(i).DefaultValue
            End Get
        End Property

        Friend Sub RaiseCreate(ByVal obj As IObject)
            RaiseEvent OnCreate(obj)
            Workspace.RaiseCreated(obj)
        End Sub
        Friend Sub RaiseChange(ByVal obj As IObject)
            RaiseEvent OnChange(obj)
            Workspace.RaiseChanged(obj)
        End Sub
        Friend Sub RaiseDelete(ByVal obj As IObject)
            RaiseEvent OnDelete(obj)
            Workspace.RaiseDeleted(obj)
        End Sub

        Friend Overridable ReadOnly Property [ReadOnly]() As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    Public Class FeatureClassClass
        Inherits TableClass
        Implements IFeatureClass, IGeoDataset

        Private Shared ReadOnly Reader As New NetTopologySuite.IO.WKTReader()

        Friend Sub New(ByVal ws As WorkspaceClass, ByVal dt As DataTable)
            MyBase.New(ws, dt)
        End Sub

        Friend ReadOnly Property ShapeColumn() As DataColumn
            Get
                Return Data.Columns(ShapeFieldName)
            End Get
        End Property

        Friend Overrides Function RowFromItems(ByVal items As Object()) As RowClass
            Select Case Prop(Data.ExtendedProperties, "FeatureType", "")
                Case "SimpleEdge" : Return New EdgeFeatureRowClass(Me, items)
                Case "SimpleJunction" : Return New JunctionFeatureRowClass(Me, items)
            End Select
            Return New FeatureRowClass(Me, items)
        End Function

        ''' <summary>The geometry of stored WKT text (Nothing for NULL).</summary>
        Friend Function ParseShape(ByVal wkt As Object) As IGeometry
            If wkt Is Nothing OrElse IsDBNull(wkt) OrElse CStr(wkt) = "" Then Return Nothing
            Dim g As IGeometry = GeometryBase.FromNts(Reader.Read(CStr(wkt)), ShapeType)
            g.SpatialReference = SpatialReference
            Return g
        End Function

        Protected Overrides Function SpatialTest(ByVal sf As ISpatialFilter) As Func(Of DataRow, Boolean)
            If sf Is Nothing OrElse sf.Geometry Is Nothing Then Return Nothing
            Dim col As DataColumn = If(String.IsNullOrEmpty(sf.GeometryField), Nothing, Data.Columns(sf.GeometryField))
            If col Is Nothing Then col = ShapeColumn
            Dim q As NG.Geometry = GeometryBase.Nts(sf.Geometry)
            Dim rel As esriSpatialRelEnum = sf.SpatialRel
            Return Function(r As DataRow) As Boolean
                       If IsDBNull(r(col)) Then Return False
                       Dim g As NG.Geometry = Reader.Read(CStr(r(col)))
                       Select Case rel
                           Case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects, esriSpatialRelEnum.esriSpatialRelIndexIntersects
                               Return g.EnvelopeInternal.Intersects(q.EnvelopeInternal)
                           Case esriSpatialRelEnum.esriSpatialRelTouches : Return g.Touches(q)
                           Case esriSpatialRelEnum.esriSpatialRelOverlaps : Return g.Overlaps(q)
                           Case esriSpatialRelEnum.esriSpatialRelCrosses : Return g.Crosses(q)
                           Case esriSpatialRelEnum.esriSpatialRelWithin : Return g.Within(q)
                           Case esriSpatialRelEnum.esriSpatialRelContains : Return g.Contains(q)
                           ' Any relation not listed, esriSpatialRelRelation included, is tested
                           ' as plain intersection, and the filter's SpatialRelDescription is
                           ' never read. ArcObjects evaluates that description for
                           ' esriSpatialRelRelation.
                           Case Else : Return g.Intersects(q)
                       End Select
                   End Function
        End Function

        Public ReadOnly Property ShapeType() As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return CType([Enum].Parse(GetType(esriGeometryType), Prop(Data.ExtendedProperties, "ShapeType", "esriGeometryPolygon")), esriGeometryType)
            End Get
        End Property
        Public ReadOnly Property ShapeFieldName() As String Implements IFeatureClass.ShapeFieldName
            Get
                Dim s As String = Prop(Data.ExtendedProperties, "ShapeField", "")
                If s <> "" Then Return s
                Dim c As DataColumn = Data.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(x) ColumnFieldType(x) = esriFieldType.esriFieldTypeGeometry)
                Return If(c Is Nothing, "SHAPE", c.ColumnName)
            End Get
        End Property
        Public ReadOnly Property FeatureType() As esriFeatureType Implements IFeatureClass.FeatureType
            Get
                ' This is always simple, even when the class's FeatureType property is SimpleEdge
                ' or SimpleJunction. ArcObjects reports esriFTSimpleEdge or esriFTSimpleJunction
                ' for such network classes.
                Return esriFeatureType.esriFTSimple
            End Get
        End Property
        Public Overrides ReadOnly Property Type() As esriDatasetType
            Get
                Return esriDatasetType.esriDTFeatureClass
            End Get
        End Property
        ''' <summary>
        ''' As in Search, Recycling is ignored and each feature is a fresh copy.
        ''' </summary>
        Public Function SearchFeatures(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New CursorClass(Me, Matching(filter))
        End Function
        Public Function SelectFeatures(ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements IFeatureClass.Select
            Return [Select](QueryFilter, selType, selOption, selectionContainer)
        End Function
        Public Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return RowCount(QueryFilter)
        End Function
        Public Function GetFeature(ByVal ID As Integer) As IFeature Implements IFeatureClass.GetFeature
            Return CType(GetRow(ID), IFeature)
        End Function
        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Return CType(CreateRow(), IFeature)
        End Function
        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Dim s As String = Prop(Data.ExtendedProperties, "SpatialReference", "")
                Return If(s = "", Nothing, New SpatialReferenceClass(s))
            End Get
        End Property
        Public ReadOnly Property Extent() As IEnvelope Implements IGeoDataset.Extent
            Get
                ' Parses every row's shape on each call, so a class with no shapes yields an empty
                ' envelope. ArcObjects returns the extent stored with the feature class and does
                ' not rescan the rows.
                Dim e As New EnvelopeClass()
                For Each r As DataRow In Data.Rows
                    Dim g As IGeometry = ParseShape(r(ShapeColumn))
                    If g IsNot Nothing Then e.Union(g.Envelope)
                Next
                Return e
            End Get
        End Property
    End Class

    ''' <summary>Point features located along route polylines from an event table's route IDs and measures.</summary>
    Public Class RouteEventSourceClass
        Inherits FeatureClassClass
        Implements Location.IRouteEventSource

        Friend Sub New(ByVal ws As WorkspaceClass, ByVal dt As DataTable)
            MyBase.New(ws, dt)
        End Sub

        Public ReadOnly Property EventTable() As ITable Implements Location.IRouteEventSource.EventTable
            Get
                Return Workspace.OpenClass(Prop(Data.ExtendedProperties, "EventTable", ""))
            End Get
        End Property

        Friend Overrides ReadOnly Property [ReadOnly]() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>Rebuilds the features: one per event row whose route exists, at its measure.</summary>
        Friend Sub Rebuild()
            Dim events As DataTable = Workspace.Data.Tables(Prop(Data.ExtendedProperties, "EventTable", ""))
            Dim routes As DataTable = Workspace.Data.Tables(Prop(Data.ExtendedProperties, "RouteFeatureClass", ""))
            If events Is Nothing OrElse routes Is Nothing Then Throw New COMException("Route event source without event table or routes: " & Name)
            Dim routeFc As FeatureClassClass = CType(Workspace.OpenClass(routes.TableName), FeatureClassClass)
            Dim routeId As String = Prop(Data.ExtendedProperties, "RouteIDField", "")
            Dim eventRouteId As String = Prop(Data.ExtendedProperties, "EventRouteIDField", routeId)
            Dim measure As String = Prop(Data.ExtendedProperties, "MeasureField", "")
            Dim reader As New NetTopologySuite.IO.WKTReader()
            Data.Rows.Clear()
            Dim oidCol As DataColumn = OIDColumn
            For Each ev As DataRow In events.Rows
                Dim route As DataRow = routes.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Object.Equals(r(routeId), ev(eventRouteId)))
                If route Is Nothing OrElse IsDBNull(route(routeFc.ShapeColumn)) OrElse IsDBNull(ev(measure)) Then Continue For
                Dim line As NG.Geometry = reader.Read(CStr(route(routeFc.ShapeColumn)))
                ' The measure is taken as a length along the line from its first coordinate.
                ' ArcObjects route event sources place events by the M values stored on the route
                ' geometry, which this stub never reads.
                Dim c As NG.Coordinate = New NetTopologySuite.LinearReferencing.LengthIndexedLine(line).ExtractPoint(CDbl(ev(measure)))
                Dim nr As DataRow = Data.NewRow()
                For Each col As DataColumn In Data.Columns
                    If col Is ShapeColumn Then
                        nr(col) = GeometryBase.Factory.CreatePoint(c).AsText()
                    ElseIf events.Columns.Contains(col.ColumnName) Then
                        nr(col) = ev(col.ColumnName)
                    End If
                Next
                If IsDBNull(nr(oidCol)) Then nr(oidCol) = Data.Rows.Count + 1
                Data.Rows.Add(nr)
            Next
            Data.AcceptChanges()
        End Sub
    End Class

    ''' <summary>
    ''' A row: a copy of the stored values (shapes as geometries). Value(i) changes the copy; Store
    ''' writes it (the first Store of a new row inserts it), Delete removes the stored row.
    ''' </summary>
    Public Class RowClass
        Implements IObject

        Friend ReadOnly Owner As TableClass
        Protected ReadOnly m_values As Object()
        Friend IsNew As Boolean

        Friend Sub New(ByVal table As TableClass, ByVal items As Object())
            Owner = table
            m_values = CType(items.Clone(), Object())
        End Sub

        Private ReadOnly Property OidIndex() As Integer
            Get
                Dim c As DataColumn = Owner.OIDColumn
                Return If(c Is Nothing, -1, c.Ordinal)
            End Get
        End Property

        Protected Overridable Function ToItem(ByVal i As Integer) As Object
            Return m_values(i)
        End Function

        Public Property Value(ByVal Index As Integer) As Object Implements IRowBuffer.Value
            Get
                Return m_values(Index)
            End Get
            Set(ByVal v As Object)
                Dim c As DataColumn = Owner.Data.Columns(Index)
                Dim ft As esriFieldType = TableClass.ColumnFieldType(c)
                If ft = esriFieldType.esriFieldTypeOID OrElse TableClass.Prop(c.ExtendedProperties, "Editable", "true") = "false" Then Throw New COMException("The field is not editable: " & c.ColumnName)
                If v Is Nothing OrElse IsDBNull(v) Then
                    m_values(Index) = DBNull.Value
                ElseIf ft = esriFieldType.esriFieldTypeGeometry Then
                    m_values(Index) = CType(v, IGeometry)
                ElseIf TypeOf v Is String AndAlso CStr(v) = "" AndAlso c.DataType IsNot GetType(String) Then
                    m_values(Index) = DBNull.Value
                Else
                    m_values(Index) = Convert.ChangeType(v, c.DataType, CultureInfo.CurrentCulture)
                End If
            End Set
        End Property

        Public ReadOnly Property Fields() As IFields Implements IRowBuffer.Fields
            Get
                Return Owner.Fields
            End Get
        End Property
        Public ReadOnly Property HasOID() As Boolean Implements IRow.HasOID
            Get
                Return OidIndex >= 0
            End Get
        End Property
        Public ReadOnly Property OID() As Integer Implements IRow.OID
            Get
                Return If(OidIndex < 0, -1, CInt(m_values(OidIndex)))
            End Get
        End Property
        Public ReadOnly Property Table() As ITable Implements IRow.Table
            Get
                Return Owner
            End Get
        End Property
        Public ReadOnly Property [Class]() As IObjectClass Implements IObject.Class
            Get
                Return Owner
            End Get
        End Property

        Private Function Items() As Object()
            Dim a(m_values.Length - 1) As Object
            For i As Integer = 0 To a.Length - 1
                a(i) = ToItem(i)
            Next
            Return a
        End Function

        ''' <summary>Gives the row its OID and inserts it with its current values.</summary>
        Friend Sub Insert()
            If Owner.ReadOnly Then Throw New COMException("The dataset is read only: " & Owner.Name)
            m_values(OidIndex) = Owner.NextOID()
            Owner.Workspace.RecordBefore(Owner.Name, OID, Nothing)
            Owner.Data.Rows.Add(Items())
        End Sub

        Private Sub Write()
            Dim dr As DataRow = Owner.FindDataRow(OID)
            If dr Is Nothing Then Throw New COMException("The row no longer exists: " & Owner.Name & " " & OID)
            Dim a As Object() = Items()
            For Each c As DataColumn In Owner.Data.Columns
                If Not c.AllowDBNull AndAlso IsDBNull(a(c.Ordinal)) Then Throw New COMException("The field " & c.ColumnName & " cannot be NULL.")
            Next
            Dim before As Object() = dr.ItemArray
            If WorkspaceClass.SameState(before, a) Then Return
            Owner.Workspace.RecordBefore(Owner.Name, OID, before)
            dr.ItemArray = a
        End Sub

        ''' <summary>Writes the row, raises the create/change events (values their handlers set are
        ''' written too), and saves the file when no edit session is open.</summary>
        Public Sub Store() Implements IRow.Store
            If Owner.ReadOnly Then Throw New COMException("The dataset is read only: " & Owner.Name)
            If OID = -1 Then Insert()
            Write()
            If IsNew Then
                IsNew = False
                Owner.RaiseCreate(Me)
            Else
                Owner.RaiseChange(Me)
            End If
            Write()
            If Not Owner.Workspace.Editing Then Owner.Workspace.Save()
        End Sub

        Public Sub Delete() Implements IRow.Delete
            If Owner.ReadOnly Then Throw New COMException("The dataset is read only: " & Owner.Name)
            Dim dr As DataRow = Owner.FindDataRow(OID)
            If dr Is Nothing Then Throw New COMException("The row no longer exists: " & Owner.Name & " " & OID)
            Owner.RaiseDelete(Me)
            Owner.Workspace.RecordBefore(Owner.Name, OID, dr.ItemArray)
            Owner.Data.Rows.Remove(dr)
            If Not Owner.Workspace.Editing Then Owner.Workspace.Save()
        End Sub
    End Class

    Public Class FeatureRowClass
        Inherits RowClass
        Implements IFeature

        Friend Sub New(ByVal fc As FeatureClassClass, ByVal items As Object())
            MyBase.New(fc, items)
            Dim i As Integer = fc.ShapeColumn.Ordinal
            If Not TypeOf m_values(i) Is IGeometry Then m_values(i) = If(fc.ParseShape(m_values(i)), CObj(DBNull.Value))
        End Sub

        Private ReadOnly Property ShapeIndex() As Integer
            Get
                Return CType(Owner, FeatureClassClass).ShapeColumn.Ordinal
            End Get
        End Property

        Protected Overrides Function ToItem(ByVal i As Integer) As Object
            If i = ShapeIndex AndAlso TypeOf m_values(i) Is IGeometry Then Return CType(m_values(i), GeometryBase).ToNts().AsText()
            Return m_values(i)
        End Function

        Public Property Shape() As IGeometry Implements IFeature.Shape
            Get
                Return TryCast(m_values(ShapeIndex), IGeometry)
            End Get
            Set(ByVal value As IGeometry)
                If value IsNot Nothing AndAlso value.SpatialReference Is Nothing Then value.SpatialReference = CType(Owner, FeatureClassClass).SpatialReference
                m_values(ShapeIndex) = If(value, CObj(DBNull.Value))
            End Set
        End Property
        Public ReadOnly Property ShapeCopy() As IGeometry Implements IFeature.ShapeCopy
            Get
                Dim g As IGeometry = Shape
                Return If(g Is Nothing, Nothing, CType(CType(g, IClone).Clone(), IGeometry))
            End Get
        End Property
        Public ReadOnly Property Extent() As IEnvelope Implements IFeature.Extent
            Get
                Return If(Shape Is Nothing, New EnvelopeClass(), Shape.Envelope)
            End Get
        End Property
        Public ReadOnly Property FeatureType() As esriFeatureType Implements IFeature.FeatureType
            Get
                ' Fixed as simple, like the class's FeatureType, even for edge and junction rows.
                ' ArcObjects gives esriFTSimpleEdge or esriFTSimpleJunction for features of
                ' network classes.
                Return esriFeatureType.esriFTSimple
            End Get
        End Property
    End Class

    ''' <summary>A junction of a network: a point feature of a class whose FeatureType is SimpleJunction.</summary>
    Public Class JunctionFeatureRowClass
        Inherits FeatureRowClass
        Implements IJunctionFeature
        Friend Sub New(ByVal fc As FeatureClassClass, ByVal items As Object())
            MyBase.New(fc, items)
        End Sub
    End Class

    ''' <summary>An edge of a network (FeatureType SimpleEdge): its end junctions are the features of
    ''' the class named by JunctionClass that lie on the line's first and last points.</summary>
    Public Class EdgeFeatureRowClass
        Inherits FeatureRowClass
        Implements IEdgeFeature
        Friend Sub New(ByVal fc As FeatureClassClass, ByVal items As Object())
            MyBase.New(fc, items)
        End Sub
        Private Function JunctionAt(ByVal pt As IPoint) As IJunctionFeature
            ' End junctions are found by an intersects search of the class named by JunctionClass,
            ' taking the first matching OID. ArcObjects takes them from the geometric network's
            ' connectivity, not from a spatial query.
            Dim junctions As TableClass = Owner.Workspace.OpenClass(TableClass.Prop(Owner.Data.ExtendedProperties, "JunctionClass", ""))
            Dim filter As ISpatialFilter = New SpatialFilterClass()
            filter.Geometry = pt
            filter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            Dim found As List(Of Integer) = junctions.Matching(filter)
            Return If(found.Count = 0, Nothing, TryCast(junctions.GetRow(found(0)), IJunctionFeature))
        End Function
        Public ReadOnly Property FromJunctionFeature() As IJunctionFeature Implements IEdgeFeature.FromJunctionFeature
            Get
                Return JunctionAt(CType(Shape, ICurve).FromPoint)
            End Get
        End Property
        Public ReadOnly Property ToJunctionFeature() As IJunctionFeature Implements IEdgeFeature.ToJunctionFeature
            Get
                Return JunctionAt(CType(Shape, ICurve).ToPoint)
            End Get
        End Property
    End Class

    ''' <summary>A read-only row of computed values (query definitions).</summary>
    Public Class ValueRowClass
        Implements IRow
        Private ReadOnly m_fields As IFields
        Private ReadOnly m_values As Object()
        Friend Sub New(ByVal fields As IFields, ByVal values As Object())
            m_fields = fields : m_values = values
        End Sub
        Public Property Value(ByVal Index As Integer) As Object Implements IRowBuffer.Value
            Get
                Return m_values(Index)
            End Get
            Set(ByVal v As Object)
                m_values(Index) = v
            End Set
        End Property
        Public ReadOnly Property Fields() As IFields Implements IRowBuffer.Fields
            Get
                Return m_fields
            End Get
        End Property
        Public ReadOnly Property HasOID() As Boolean Implements IRow.HasOID
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property OID() As Integer Implements IRow.OID
            Get
                Return -1
            End Get
        End Property
        Public ReadOnly Property Table() As ITable Implements IRow.Table
            Get
                Return Nothing
            End Get
        End Property
        Public Sub Store() Implements IRow.Store
            Throw New COMException("A query row cannot be stored.")
        End Sub
        Public Sub Delete() Implements IRow.Delete
            Throw New COMException("A query row cannot be deleted.")
        End Sub
    End Class

    ''' <summary>Rows of a search, read when NextRow reaches them (rows deleted meanwhile are skipped).</summary>
    Public Class CursorClass
        Implements ICursor, IFeatureCursor
        Private ReadOnly m_fields As IFields
        Private ReadOnly m_rows As IEnumerator(Of IRow)

        Friend Sub New(ByVal table As TableClass, ByVal oids As IEnumerable(Of Integer))
            m_fields = table.Fields
            m_rows = oids.Select(Function(o) table.FindDataRow(o)).Where(Function(r) r IsNot Nothing).Select(Function(r) CType(table.RowFromItems(r.ItemArray), IRow)).GetEnumerator()
        End Sub
        Friend Sub New(ByVal fields As IFields, ByVal rows As IEnumerable(Of IRow))
            m_fields = fields
            m_rows = rows.GetEnumerator()
        End Sub
        Public ReadOnly Property Fields() As IFields Implements ICursor.Fields, IFeatureCursor.Fields
            Get
                Return m_fields
            End Get
        End Property
        Public Function FindField(ByVal Name As String) As Integer Implements ICursor.FindField, IFeatureCursor.FindField
            Return m_fields.FindField(Name)
        End Function
        Public Function NextRow() As IRow Implements ICursor.NextRow
            If m_rows.MoveNext() Then Return m_rows.Current
            Return Nothing
        End Function
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return CType(NextRow(), IFeature)
        End Function
    End Class

    Public Class FieldsClass
        Implements IFields
        Private ReadOnly m_fields As List(Of IField)
        Friend Sub New(ByVal fields As IEnumerable(Of IField))
            m_fields = fields.ToList()
        End Sub
        Public ReadOnly Property FieldCount() As Integer Implements IFields.FieldCount
            Get
                Return m_fields.Count
            End Get
        End Property
        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Return m_fields(Index)
            End Get
        End Property
        Public Function FindField(ByVal Name As String) As Integer Implements IFields.FindField
            Return m_fields.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class FieldClass
        Implements IField, IGeometryDef
        Private ReadOnly m_ws As WorkspaceClass
        Private ReadOnly m_col As DataColumn
        Private ReadOnly m_name As String
        Private ReadOnly m_type As esriFieldType

        Friend Sub New(ByVal ws As WorkspaceClass, ByVal col As DataColumn)
            m_ws = ws : m_col = col : m_name = col.ColumnName : m_type = TableClass.ColumnFieldType(col)
        End Sub
        Friend Sub New(ByVal name As String, ByVal type As esriFieldType)
            m_name = name : m_type = type
        End Sub
        Public ReadOnly Property Name() As String Implements IField.Name
            Get
                Return m_name
            End Get
        End Property
        Public ReadOnly Property AliasName() As String Implements IField.AliasName
            Get
                Return If(m_col Is Nothing, m_name, TableClass.Prop(m_col.ExtendedProperties, "AliasName", m_name))
            End Get
        End Property
        Public ReadOnly Property Type() As esriFieldType Implements IField.Type
            Get
                Return m_type
            End Get
        End Property
        Public ReadOnly Property IsNullable() As Boolean Implements IField.IsNullable
            Get
                Return m_col Is Nothing OrElse m_col.AllowDBNull
            End Get
        End Property
        Public ReadOnly Property DefaultValue() As Object Implements IField.DefaultValue
            Get
                If m_col Is Nothing OrElse m_col.DefaultValue Is Nothing Then Return DBNull.Value
                Return m_col.DefaultValue
            End Get
        End Property
        Public ReadOnly Property Domain() As IDomain Implements IField.Domain
            Get
                If m_col Is Nothing Then Return Nothing
                Return m_ws.DomainByName(TableClass.Prop(m_col.ExtendedProperties, "Domain", ""))
            End Get
        End Property
        Public ReadOnly Property Editable() As Boolean Implements IField.Editable
            Get
                Return m_col IsNot Nothing AndAlso m_type <> esriFieldType.esriFieldTypeOID AndAlso TableClass.Prop(m_col.ExtendedProperties, "Editable", "true") <> "false"
            End Get
        End Property
        Public ReadOnly Property Length() As Integer Implements IField.Length
            Get
                Return If(m_col Is Nothing OrElse m_col.MaxLength < 0, 0, m_col.MaxLength)
            End Get
        End Property
        Public ReadOnly Property GeometryDef() As IGeometryDef Implements IField.GeometryDef
            Get
                Return If(m_type = esriFieldType.esriFieldTypeGeometry, Me, Nothing)
            End Get
        End Property
        Private ReadOnly Property GeometryType() As esriGeometryType Implements IGeometryDef.GeometryType
            Get
                Return CType([Enum].Parse(GetType(esriGeometryType), TableClass.Prop(m_col.Table.ExtendedProperties, "ShapeType", "esriGeometryPolygon")), esriGeometryType)
            End Get
        End Property
        Private ReadOnly Property SpatialReference() As ISpatialReference Implements IGeometryDef.SpatialReference
            Get
                Dim s As String = TableClass.Prop(m_col.Table.ExtendedProperties, "SpatialReference", "")
                Return If(s = "", Nothing, New SpatialReferenceClass(s))
            End Get
        End Property
    End Class

    Public Class CodedValueDomainClass
        Implements IDomain, ICodedValueDomain
        Private ReadOnly m_rows As DataRow()
        Friend Sub New(ByVal rows As DataRow())
            m_rows = rows
        End Sub
        Public ReadOnly Property Name() As String Implements IDomain.Name
            Get
                Return CStr(m_rows(0)("DomainName"))
            End Get
        End Property
        Public ReadOnly Property Description() As String Implements IDomain.Description
            Get
                Return If(IsDBNull(m_rows(0)("Description")), "", CStr(m_rows(0)("Description")))
            End Get
        End Property
        Public ReadOnly Property Type() As esriDomainType Implements IDomain.Type
            Get
                Return esriDomainType.esriDTCodedValue
            End Get
        End Property
        Public ReadOnly Property FieldType() As esriFieldType Implements IDomain.FieldType
            Get
                Return CType([Enum].Parse(GetType(esriFieldType), CStr(m_rows(0)("FieldType"))), esriFieldType)
            End Get
        End Property
        Public ReadOnly Property CodeCount() As Integer Implements ICodedValueDomain.CodeCount
            Get
                Return m_rows.Length
            End Get
        End Property
        ''' <summary>The code, typed as the domain's field type.</summary>
        Public ReadOnly Property Value(ByVal Index As Integer) As Object Implements ICodedValueDomain.Value
            Get
                Dim code As String = CStr(m_rows(Index)("Code"))
                Select Case FieldType
                    Case esriFieldType.esriFieldTypeSmallInteger : Return Short.Parse(code, CultureInfo.InvariantCulture)
                    Case esriFieldType.esriFieldTypeInteger : Return Integer.Parse(code, CultureInfo.InvariantCulture)
                    Case esriFieldType.esriFieldTypeSingle : Return Single.Parse(code, CultureInfo.InvariantCulture)
                    Case esriFieldType.esriFieldTypeDouble : Return Double.Parse(code, CultureInfo.InvariantCulture)
                    Case esriFieldType.esriFieldTypeDate : Return WhereClause.ParseDate(code)
                    Case Else : Return code
                End Select
            End Get
        End Property
        Public ReadOnly Property CodeName(ByVal Index As Integer) As String Implements ICodedValueDomain.Name
            Get
                Return CStr(m_rows(Index)("Name"))
            End Get
        End Property
    End Class

    Public Class EnumSubtypeClass
        Implements IEnumSubtype
        Private ReadOnly m_items As List(Of Tuple(Of Integer, String))
        Private m_pos As Integer
        Friend Sub New(ByVal items As List(Of Tuple(Of Integer, String)))
            m_items = items
        End Sub
        Public Sub Reset() Implements IEnumSubtype.Reset
            m_pos = 0
        End Sub
        Public Function [Next](ByRef SubtypeCode As Integer) As String Implements IEnumSubtype.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            SubtypeCode = m_items(m_pos - 1).Item1
            Return m_items(m_pos - 1).Item2
        End Function
    End Class

End Namespace
