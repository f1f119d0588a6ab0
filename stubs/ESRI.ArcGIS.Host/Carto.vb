' Stand-in for ArcMap/ArcObjects (ESRI.ArcGIS.Carto): the map with its layers and standalone
' tables, feature layers over the geodatabase stand-in's feature classes (a layer is also its
' table, dataset and selection, as the code casts it), the page layout and its elements, and
' the export of a view. Nothing is drawn: a host program draws the map if it wants to.
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output

Namespace ESRI.ArcGIS.Carto

    Public Enum esriViewDrawPhase
        esriViewNone = 0
        esriViewBackground = 1
        esriViewGeography = 2
        esriViewGeoSelection = 4
        esriViewGraphics = 8
        esriViewGraphicSelection = 16
        esriViewForeground = 32
    End Enum

    Public Enum esriSelectionResultEnum
        esriSelectionResultNew = 0
        esriSelectionResultAdd = 1
    End Enum

    ' ---- views and map ----

    Public Interface IActiveView
        Property Extent() As IEnvelope
        ReadOnly Property ScreenDisplay() As IScreenDisplay
        Sub Refresh()
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
    End Interface

    Public Interface IActiveViewEvents_Event
        Event SelectionChanged()
        Event ContentsChanged()
        Event ItemAdded(ByVal Item As Object)
        Event ItemDeleted(ByVal Item As Object)
        ''' <summary>Raised by Refresh and PartialRefresh, so a host redraws its window.</summary>
        Event ViewRefreshed(ByVal view As IActiveView, ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
    End Interface

    Public Interface IEnumLayer
        Sub Reset()
        ''' <summary>Next layer, Nothing after the last.</summary>
        Function [Next]() As ILayer
    End Interface

    Public Interface IMap
        ReadOnly Property LayerCount() As Integer
        ReadOnly Property Layer(ByVal Index As Integer) As ILayer
        ''' <summary>Layers whose class or one of whose interfaces the UID names (all when
        ''' Nothing); recursive descends into group layers.</summary>
        ReadOnly Property Layers(Optional ByVal uid As IUID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer
        ReadOnly Property SelectionCount() As Integer
        ''' <summary>Scale denominator: map units (metres) on the ground per metre on the screen.</summary>
        Property MapScale() As Double
        Sub AddLayer(ByVal Layer As ILayer)
        Sub DeleteLayer(ByVal Layer As ILayer)
        Sub ClearSelection()
    End Interface

    Public Interface IMaps
        ReadOnly Property Count() As Integer
        ReadOnly Property Item(ByVal Index As Integer) As IMap
    End Interface

    Public Interface IStandaloneTableCollection
        ReadOnly Property StandaloneTableCount() As Integer
        ReadOnly Property StandaloneTable(ByVal Index As Integer) As IStandaloneTable
        Sub AddStandaloneTable(ByVal table As IStandaloneTable)
    End Interface

    Public Interface ISelectionEnvironment
        ''' <summary>In pixels.</summary>
        Property SearchTolerance() As Integer
    End Interface

    Public Class SelectionEnvironment
        Implements ISelectionEnvironment
        Private m_tolerance As Integer = 3
        Public Property SearchTolerance() As Integer Implements ISelectionEnvironment.SearchTolerance
            Get
                Return m_tolerance
            End Get
            Set(ByVal value As Integer)
                m_tolerance = value
            End Set
        End Property
    End Class

    Friend Class EnumLayer
        Implements IEnumLayer
        Private ReadOnly m_layers As List(Of ILayer)
        Private m_pos As Integer
        Public Sub New(ByVal layers As List(Of ILayer))
            m_layers = layers
        End Sub
        Public Sub Reset() Implements IEnumLayer.Reset
            m_pos = 0
        End Sub
        Public Function [Next]() As ILayer Implements IEnumLayer.Next
            If m_pos >= m_layers.Count Then Return Nothing
            m_pos += 1
            Return m_layers(m_pos - 1)
        End Function
    End Class

    Public Class Maps
        Implements IMaps
        Private ReadOnly m_maps As New List(Of IMap)
        Public Sub New(ByVal ParamArray maps() As IMap)
            m_maps.AddRange(maps)
        End Sub
        Public ReadOnly Property Count() As Integer Implements IMaps.Count
            Get
                Return m_maps.Count
            End Get
        End Property
        Public ReadOnly Property Item(ByVal Index As Integer) As IMap Implements IMaps.Item
            Get
                Return m_maps(Index)
            End Get
        End Property
    End Class

    ''' <summary>The data view: layers, standalone tables, the visible extent on the screen.</summary>
    Public Class Map
        Implements IMap, IActiveView, IActiveViewEvents_Event, IStandaloneTableCollection

        Private ReadOnly m_layers As New List(Of ILayer)
        Private ReadOnly m_tables As New List(Of IStandaloneTable)
        Private ReadOnly m_display As New ScreenDisplay

        Public Event SelectionChanged() Implements IActiveViewEvents_Event.SelectionChanged
        Public Event ContentsChanged() Implements IActiveViewEvents_Event.ContentsChanged
        Public Event ItemAdded(ByVal Item As Object) Implements IActiveViewEvents_Event.ItemAdded
        Public Event ItemDeleted(ByVal Item As Object) Implements IActiveViewEvents_Event.ItemDeleted
        Public Event ViewRefreshed(ByVal view As IActiveView, ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveViewEvents_Event.ViewRefreshed

        Public ReadOnly Property LayerCount() As Integer Implements IMap.LayerCount
            Get
                Return m_layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_layers(Index)
            End Get
        End Property

        Public ReadOnly Property Layers(Optional ByVal uid As IUID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer Implements IMap.Layers
            Get
                Dim found As New List(Of ILayer)
                Collect(m_layers, uid, recursive, found)
                Return New EnumLayer(found)
            End Get
        End Property

        Private Shared Sub Collect(ByVal layers As IEnumerable(Of ILayer), ByVal uid As IUID, ByVal recursive As Boolean, ByVal found As List(Of ILayer))
            For Each l As ILayer In layers
                If uid Is Nothing OrElse Names(uid, l.GetType()) Then found.Add(l)
                If recursive AndAlso TypeOf l Is ICompositeLayer Then
                    Dim c As ICompositeLayer = CType(l, ICompositeLayer)
                    Dim children As New List(Of ILayer)
                    For i As Integer = 0 To c.Count - 1
                        children.Add(c.Layer(i))
                    Next
                    Collect(children, uid, recursive, found)
                End If
            Next
        End Sub

        ''' <summary>True when the UID's GUID or ProgId names the class or one of its interfaces.</summary>
        Private Shared Function Names(ByVal uid As IUID, ByVal t As Type) As Boolean
            Dim u As New UIDClass
            u.Value = uid.Value
            If u.Matches(t) Then Return True
            Return t.GetInterfaces().Any(Function(i) u.Matches(i))
        End Function

        Public ReadOnly Property SelectionCount() As Integer Implements IMap.SelectionCount
            Get
                Dim n As Integer = 0
                Dim all As IEnumLayer = Layers(Nothing, True)
                Dim l As ILayer = all.Next()
                While l IsNot Nothing
                    If TypeOf l Is IFeatureSelection Then n += CType(l, IFeatureSelection).SelectionSet.Count
                    l = all.Next()
                End While
                Return n
            End Get
        End Property

        Public Property MapScale() As Double Implements IMap.MapScale
            Get
                Return Extent.Width / ScreenWidthMetres
            End Get
            Set(ByVal value As Double)
                Dim e As IEnvelope = Extent
                Dim w As Double = value * ScreenWidthMetres
                Dim h As Double = If(e.Width > 0, e.Height * w / e.Width, w)
                Dim cx As Double = (e.XMin + e.XMax) / 2
                Dim cy As Double = (e.YMin + e.YMax) / 2
                e.PutCoords(cx - w / 2, cy - h / 2, cx + w / 2, cy + h / 2)
                Extent = e
            End Set
        End Property

        Private ReadOnly Property ScreenWidthMetres() As Double
            Get
                Dim t As IDisplayTransformation = m_display.DisplayTransformation
                Return (t.DeviceFrame.right - t.DeviceFrame.left) / t.Resolution * 0.0254
            End Get
        End Property

        Public Sub AddLayer(ByVal Layer As ILayer) Implements IMap.AddLayer
            m_layers.Add(Layer)
            If TypeOf Layer Is TableInMap Then CType(Layer, TableInMap).Map = Me
            RaiseEvent ItemAdded(Layer)
            RaiseEvent ContentsChanged()
        End Sub

        Public Sub DeleteLayer(ByVal Layer As ILayer) Implements IMap.DeleteLayer
            If Not m_layers.Remove(Layer) Then Return
            RaiseEvent ItemDeleted(Layer)
            RaiseEvent ContentsChanged()
        End Sub

        ''' <summary>Empties every feature layer's selection; raises no event (the callers refresh).</summary>
        Public Sub ClearSelection() Implements IMap.ClearSelection
            Dim all As IEnumLayer = Layers(Nothing, True)
            Dim l As ILayer = all.Next()
            While l IsNot Nothing
                If TypeOf l Is IFeatureSelection Then CType(l, IFeatureSelection).Clear()
                l = all.Next()
            End While
        End Sub

        ''' <summary>Tells the listeners the selection changed (IFeatureSelection.SelectionChanged).</summary>
        Friend Sub OnSelectionChanged()
            RaiseEvent SelectionChanged()
        End Sub

        Public Property Extent() As IEnvelope Implements IActiveView.Extent
            Get
                Return m_display.DisplayTransformation.VisibleBounds
            End Get
            Set(ByVal value As IEnvelope)
                m_display.DisplayTransformation.VisibleBounds = value
            End Set
        End Property

        Public ReadOnly Property ScreenDisplay() As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return m_display
            End Get
        End Property

        Public Sub Refresh() Implements IActiveView.Refresh
            RaiseEvent ViewRefreshed(Me, esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
        End Sub

        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
            RaiseEvent ViewRefreshed(Me, phase, data, envelope)
        End Sub

        Public ReadOnly Property StandaloneTableCount() As Integer Implements IStandaloneTableCollection.StandaloneTableCount
            Get
                Return m_tables.Count
            End Get
        End Property

        Public ReadOnly Property StandaloneTable(ByVal Index As Integer) As IStandaloneTable Implements IStandaloneTableCollection.StandaloneTable
            Get
                Return m_tables(Index)
            End Get
        End Property

        Public Sub AddStandaloneTable(ByVal table As IStandaloneTable) Implements IStandaloneTableCollection.AddStandaloneTable
            m_tables.Add(table)
            If TypeOf table Is TableInMap Then CType(table, TableInMap).Map = Me
            RaiseEvent ItemAdded(table)
            RaiseEvent ContentsChanged()
        End Sub
    End Class

    ' ---- layers and tables ----

    Public Interface ILayer
        Property Name() As String
        Property Visible() As Boolean
        ReadOnly Property Valid() As Boolean
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count() As Integer
        ReadOnly Property Layer(ByVal Index As Integer) As ILayer
    End Interface

    Public Interface IGroupLayer
        Inherits ILayer
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass() As IFeatureClass
        Property Selectable() As Boolean
        Property DisplayField() As String
        Function Search(ByVal queryFilter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
    End Interface

    <Runtime.InteropServices.Guid("E156D7E5-22AF-11D3-9F99-00C04F6BC78E")>
    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
    End Interface

    <Runtime.InteropServices.Guid("D02371C7-35F7-11D2-B1F2-00C04F8EDEFF")>
    Public Interface IRasterLayer
        Inherits ILayer
        ReadOnly Property Raster() As IRaster
    End Interface

    Public Interface ITableSelection
        Property SelectionSet() As ISelectionSet
        Sub Clear()
        Sub SelectionChanged()
    End Interface

    Public Interface IFeatureSelection
        Property SelectionSet() As ISelectionSet
        Sub Add(ByVal Feature As IFeature)
        Sub Clear()
        Sub SelectionChanged()
        Sub SelectFeatures(ByVal Filter As IQueryFilter, ByVal Method As esriSelectionResultEnum, ByVal justOne As Boolean)
    End Interface

    Public Interface IDisplayExpressionProperties
    End Interface

    Public Interface IDisplayString
        ReadOnly Property ExpressionProperties() As IDisplayExpressionProperties
        ''' <summary>The object's display field value as text, "" when it has none.</summary>
        Function FindDisplayString(ByVal obj As IObject) As String
    End Interface

    Public Interface IDisplayRelationshipClass
        ''' <summary>The relationship class joined for display; Nothing, no join is made here.</summary>
        ReadOnly Property RelationshipClass() As Object
    End Interface

    Public Interface IFeatureFindData2
        ReadOnly Property Feature() As IFeature
    End Interface

    Public Interface IFind
        ReadOnly Property FindFields() As Object
        ''' <summary>Features whose value in one of the fields equals the search text (or holds
        ''' it, with contains), ignoring case; an empty search finds all.</summary>
        Function Find(ByVal search As String, ByVal contains As Boolean, ByVal fields As Object, ByVal trackCancel As Object) As IArray
    End Interface

    Public Interface IStandaloneTable
        Property Table() As ITable
        Property Name() As String
        ReadOnly Property Valid() As Boolean
    End Interface

    ''' <summary>A table shown in the map (a feature layer or a standalone table): it is also the
    ''' table and dataset under it, and holds that table's selection.</summary>
    Public MustInherit Class TableInMap
        Implements ITable, IDataset, ITableSelection

        Protected m_selection As ISelectionSet
        Friend Map As Map

        Protected MustOverride ReadOnly Property BaseTable() As ITable

        Private ReadOnly Property BaseDataset() As IDataset
            Get
                Return CType(BaseTable, IDataset)
            End Get
        End Property

        Protected Function EmptySelection() As ISelectionSet
            If BaseTable Is Nothing Then Return Nothing
            Return BaseTable.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionEmpty, Nothing)
        End Function

        Public Property SelectionSet() As ISelectionSet Implements ITableSelection.SelectionSet
            Get
                If m_selection Is Nothing Then m_selection = EmptySelection()
                Return m_selection
            End Get
            Set(ByVal value As ISelectionSet)
                m_selection = value
            End Set
        End Property

        ''' <summary>Starts a new, empty selection; a set taken before keeps its rows.</summary>
        Public Sub Clear() Implements ITableSelection.Clear
            m_selection = EmptySelection()
        End Sub

        Public Sub SelectionChanged() Implements ITableSelection.SelectionChanged
            If Map IsNot Nothing Then Map.OnSelectionChanged()
        End Sub

        Public ReadOnly Property Fields() As IFields Implements IClass.Fields
            Get
                Return BaseTable.Fields
            End Get
        End Property

        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Return BaseTable.FindField(Name)
        End Function

        Public ReadOnly Property OIDFieldName() As String Implements IClass.OIDFieldName
            Get
                Return BaseTable.OIDFieldName
            End Get
        End Property

        Public ReadOnly Property HasOID() As Boolean Implements IClass.HasOID
            Get
                Return BaseTable.HasOID
            End Get
        End Property

        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return BaseTable.Search(QueryFilter, Recycling)
        End Function

        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select
            Return BaseTable.Select(QueryFilter, selType, selOption, selectionContainer)
        End Function

        Public Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return BaseTable.RowCount(QueryFilter)
        End Function

        Public Function GetRow(ByVal OID As Integer) As IRow Implements ITable.GetRow
            Return BaseTable.GetRow(OID)
        End Function

        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Return BaseTable.CreateRow()
        End Function

        Public Function CreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
            Return BaseTable.CreateRowBuffer()
        End Function

        Public Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            BaseTable.DeleteSearchedRows(QueryFilter)
        End Sub

        Public ReadOnly Property DatasetName() As String Implements IDataset.Name
            Get
                Return BaseDataset.Name
            End Get
        End Property

        Public ReadOnly Property BrowseName() As String Implements IDataset.BrowseName
            Get
                Return BaseDataset.BrowseName
            End Get
        End Property

        Public ReadOnly Property FullName() As IName Implements IDataset.FullName
            Get
                Return BaseDataset.FullName
            End Get
        End Property

        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return BaseDataset.Workspace
            End Get
        End Property

        Public ReadOnly Property Type() As esriDatasetType Implements IDataset.Type
            Get
                Return BaseDataset.Type
            End Get
        End Property

        Public ReadOnly Property Category() As String Implements IDataset.Category
            Get
                Return BaseDataset.Category
            End Get
        End Property
    End Class

    Public Class StandaloneTable
        Inherits TableInMap
        Implements IStandaloneTable

        Private m_table As ITable
        Private m_name As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal table As ITable)
            Me.Table = table
        End Sub

        Protected Overrides ReadOnly Property BaseTable() As ITable
            Get
                Return m_table
            End Get
        End Property

        Public Property Table() As ITable Implements IStandaloneTable.Table
            Get
                Return m_table
            End Get
            Set(ByVal value As ITable)
                m_table = value
                m_selection = Nothing
                If m_name Is Nothing AndAlso TypeOf value Is IDataset Then m_name = CType(value, IDataset).Name
            End Set
        End Property

        ''' <summary>The table's dataset name unless set.</summary>
        Public Property Name() As String Implements IStandaloneTable.Name
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public ReadOnly Property Valid() As Boolean Implements IStandaloneTable.Valid
            Get
                Return m_table IsNot Nothing
            End Get
        End Property
    End Class

    ''' <summary>A layer over a feature class of the geodatabase stand-in.</summary>
    Public Class FeatureLayer
        Inherits TableInMap
        Implements IGeoFeatureLayer, IFeatureSelection, IDisplayString, IDisplayExpressionProperties, IDisplayRelationshipClass, IFind

        Private m_featureClass As IFeatureClass
        Private m_name As String
        Private m_visible As Boolean = True
        Private m_selectable As Boolean = True
        Private m_displayField As String

        Protected Overrides ReadOnly Property BaseTable() As ITable
            Get
                Return CType(m_featureClass, ITable)
            End Get
        End Property

        ''' <summary>Setting it names the layer after the class unless named, and takes the first
        ''' text field as display field.</summary>
        Public Property FeatureClass() As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return m_featureClass
            End Get
            Set(ByVal value As IFeatureClass)
                m_featureClass = value
                m_selection = Nothing
                If value Is Nothing Then Return
                If m_name Is Nothing Then m_name = If(value.AliasName, CType(value, IDataset).Name)
                If m_displayField Is Nothing Then
                    m_displayField = String.Empty
                    For i As Integer = 0 To value.Fields.FieldCount - 1
                        If value.Fields.Field(i).Type = esriFieldType.esriFieldTypeString Then
                            m_displayField = value.Fields.Field(i).Name
                            Exit For
                        End If
                    Next
                End If
            End Set
        End Property

        Public Property Name() As String Implements ILayer.Name
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public Property Visible() As Boolean Implements ILayer.Visible
            Get
                Return m_visible
            End Get
            Set(ByVal value As Boolean)
                m_visible = value
            End Set
        End Property

        Public ReadOnly Property Valid() As Boolean Implements ILayer.Valid
            Get
                Return m_featureClass IsNot Nothing
            End Get
        End Property

        Public Property Selectable() As Boolean Implements IFeatureLayer.Selectable
            Get
                Return m_selectable
            End Get
            Set(ByVal value As Boolean)
                m_selectable = value
            End Set
        End Property

        Public Property DisplayField() As String Implements IFeatureLayer.DisplayField
            Get
                Return If(m_displayField, String.Empty)
            End Get
            Set(ByVal value As String)
                m_displayField = value
            End Set
        End Property

        Public Function SearchFeatures(ByVal queryFilter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureLayer.Search
            Return m_featureClass.Search(queryFilter, recycling)
        End Function

        Private Property FeatureSelectionSet() As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                Return SelectionSet
            End Get
            Set(ByVal value As ISelectionSet)
                SelectionSet = value
            End Set
        End Property

        Private Sub ClearFeatures() Implements IFeatureSelection.Clear
            Clear()
        End Sub

        Private Sub FeatureSelectionChanged() Implements IFeatureSelection.SelectionChanged
            SelectionChanged()
        End Sub

        Public Sub Add(ByVal Feature As IFeature) Implements IFeatureSelection.Add
            SelectionSet.Add(Feature.OID)
        End Sub

        ''' <summary>A new selection set of the features the filter finds (added to the current
        ''' ones with esriSelectionResultAdd).</summary>
        Public Sub SelectFeatures(ByVal Filter As IQueryFilter, ByVal Method As esriSelectionResultEnum, ByVal justOne As Boolean) Implements IFeatureSelection.SelectFeatures
            Dim found As ISelectionSet = m_featureClass.Select(Filter, esriSelectionType.esriSelectionTypeIDSet, If(justOne, esriSelectionOption.esriSelectionOptionOnlyOne, esriSelectionOption.esriSelectionOptionNormal), Nothing)
            If Method = esriSelectionResultEnum.esriSelectionResultAdd Then
                Dim result As ISelectionSet = Nothing
                SelectionSet.Combine(found, esriSetOperation.esriSetUnion, result)
                found = result
            End If
            m_selection = found
        End Sub

        Public ReadOnly Property ExpressionProperties() As IDisplayExpressionProperties Implements IDisplayString.ExpressionProperties
            Get
                Return Me
            End Get
        End Property

        Public Function FindDisplayString(ByVal obj As IObject) As String Implements IDisplayString.FindDisplayString
            If obj Is Nothing OrElse DisplayField = String.Empty Then Return String.Empty
            Dim i As Integer = obj.Fields.FindField(DisplayField)
            If i < 0 OrElse TypeOf obj.Value(i) Is DBNull OrElse obj.Value(i) Is Nothing Then Return String.Empty
            Return CStr(obj.Value(i))
        End Function

        Public ReadOnly Property RelationshipClass() As Object Implements IDisplayRelationshipClass.RelationshipClass
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>The fields Find searches: all but shape, blob and raster fields.</summary>
        Public ReadOnly Property FindFields() As Object Implements IFind.FindFields
            Get
                Dim names As New List(Of String)
                For i As Integer = 0 To m_featureClass.Fields.FieldCount - 1
                    Select Case m_featureClass.Fields.Field(i).Type
                        Case esriFieldType.esriFieldTypeGeometry, esriFieldType.esriFieldTypeBlob, esriFieldType.esriFieldTypeRaster
                        Case Else
                            names.Add(m_featureClass.Fields.Field(i).Name)
                    End Select
                Next
                Return names.ToArray()
            End Get
        End Property

        Public Function Find(ByVal search As String, ByVal contains As Boolean, ByVal fields As Object, ByVal trackCancel As Object) As IArray Implements IFind.Find
            Dim names As IEnumerable = If(TryCast(fields, IEnumerable), CType(FindFields, IEnumerable))
            If TypeOf fields Is String Then names = New String() {CStr(fields)}
            Dim indexes As New List(Of Integer)
            For Each n As Object In names
                Dim i As Integer = m_featureClass.FindField(CStr(n))
                If i >= 0 Then indexes.Add(i)
            Next
            Dim result As New ArrayClass
            Dim cursor As IFeatureCursor = m_featureClass.Search(Nothing, False)
            Dim f As IFeature = cursor.NextFeature()
            While f IsNot Nothing
                For Each i As Integer In indexes
                    Dim v As Object = f.Value(i)
                    If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                    Dim s As String = CStr(v)
                    If search = String.Empty OrElse (contains AndAlso s.IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0) OrElse String.Equals(s, search, StringComparison.OrdinalIgnoreCase) Then
                        result.Add(New FeatureFindData(f))
                        Exit For
                    End If
                Next
                f = cursor.NextFeature()
            End While
            Return result
        End Function
    End Class

    Public Class FeatureFindData
        Implements IFeatureFindData2
        Private ReadOnly m_feature As IFeature
        Public Sub New(ByVal feature As IFeature)
            m_feature = feature
        End Sub
        Public ReadOnly Property Feature() As IFeature Implements IFeatureFindData2.Feature
            Get
                Return m_feature
            End Get
        End Property
    End Class

    ' ---- edit templates ----

    Public Interface IEditTemplate
        ReadOnly Property Layer() As ILayer
        ReadOnly Property DefaultValue(ByVal fieldName As String) As Object
        Sub SetDefaultValue(ByVal fieldName As String, ByVal value As Object, ByVal notify As Boolean)
    End Interface

    ''' <summary>A feature template: the layer new features go to, and their field defaults.</summary>
    Public Class EditTemplate
        Implements IEditTemplate

        Private ReadOnly m_layer As ILayer
        Private ReadOnly m_defaults As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal layer As ILayer)
            m_layer = layer
        End Sub

        Public ReadOnly Property Layer() As ILayer Implements IEditTemplate.Layer
            Get
                Return m_layer
            End Get
        End Property

        ''' <summary>The default set for the field, else the field's own default.</summary>
        Public ReadOnly Property DefaultValue(ByVal fieldName As String) As Object Implements IEditTemplate.DefaultValue
            Get
                Dim v As Object = Nothing
                If m_defaults.TryGetValue(fieldName, v) Then Return v
                If TypeOf m_layer Is IFeatureLayer Then
                    Dim fc As IFeatureClass = CType(m_layer, IFeatureLayer).FeatureClass
                    Dim i As Integer = fc.FindField(fieldName)
                    If i >= 0 Then Return fc.Fields.Field(i).DefaultValue
                End If
                Return Nothing
            End Get
        End Property

        Public Sub SetDefaultValue(ByVal fieldName As String, ByVal value As Object, ByVal notify As Boolean) Implements IEditTemplate.SetDefaultValue
            m_defaults(fieldName) = value
        End Sub

        Friend ReadOnly Property FieldDefaults() As Dictionary(Of String, Object)
            Get
                Return m_defaults
            End Get
        End Property
    End Class

    ' ---- page layout ----

    Public Interface IElement
    End Interface

    Public Interface IFrameElement
        Inherits IElement
    End Interface

    Public Interface IMapFrame
        Inherits IFrameElement
        ReadOnly Property Map() As IMap
    End Interface

    Public Interface IMapSurround
        Property Map() As IMap
        Sub Refresh()
    End Interface

    Public Interface IScaleBar
        Inherits IMapSurround
    End Interface

    Public Interface IScaleText
        Inherits IMapSurround
    End Interface

    Public Interface IMapSurroundFrame
        Inherits IFrameElement
        ReadOnly Property MapSurround() As IMapSurround
    End Interface

    Public Interface IGroupElement
        Inherits IElement
        ReadOnly Property ElementCount() As Integer
        ReadOnly Property Element(ByVal Index As Integer) As IElement
    End Interface

    Public Interface IGraphicsContainer
        Sub Reset()
        ''' <summary>Next element, Nothing after the last.</summary>
        Function [Next]() As IElement
        Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer)
        Sub DeleteElement(ByVal Element As IElement)
        Function FindFrame(ByVal frameObject As Object) As IFrameElement
    End Interface

    Public Interface IPageLayout
        ''' <summary>Page size in inches.</summary>
        ReadOnly Property PageWidth() As Double
        ReadOnly Property PageHeight() As Double
    End Interface

    Public Class MapFrame
        Implements IMapFrame
        Private ReadOnly m_map As IMap
        Public Sub New(ByVal map As IMap)
            m_map = map
        End Sub
        Public ReadOnly Property Map() As IMap Implements IMapFrame.Map
            Get
                Return m_map
            End Get
        End Property
    End Class

    ''' <summary>A scale text or scale bar, showing the scale of the map it is set on.</summary>
    Public Class MapSurround
        Implements IScaleText, IScaleBar
        Private m_map As IMap
        Public Property Map() As IMap Implements IMapSurround.Map
            Get
                Return m_map
            End Get
            Set(ByVal value As IMap)
                m_map = value
            End Set
        End Property
        ''' <summary>
        ''' Empty: the surround does nothing when the map's scale or extent changes, unlike
        ''' ArcObjects, where Refresh updates a scale bar or scale text from its map.
        ''' </summary>
        Public Sub Refresh() Implements IMapSurround.Refresh
        End Sub
    End Class

    Public Class MapSurroundFrame
        Implements IMapSurroundFrame
        Private ReadOnly m_surround As IMapSurround
        Public Sub New(ByVal surround As IMapSurround)
            m_surround = surround
        End Sub
        Public ReadOnly Property MapSurround() As IMapSurround Implements IMapSurroundFrame.MapSurround
            Get
                Return m_surround
            End Get
        End Property
    End Class

    Public Class GroupElement
        Implements IGroupElement
        Private ReadOnly m_elements As New List(Of IElement)
        Public Sub New(ByVal ParamArray elements() As IElement)
            m_elements.AddRange(elements)
        End Sub
        Public ReadOnly Property ElementCount() As Integer Implements IGroupElement.ElementCount
            Get
                Return m_elements.Count
            End Get
        End Property
        Public ReadOnly Property Element(ByVal Index As Integer) As IElement Implements IGroupElement.Element
            Get
                Return m_elements(Index)
            End Get
        End Property
    End Class

    ''' <summary>The layout view: an A4 page holding a frame on the document's map and any
    ''' elements added to it.</summary>
    Public Class PageLayout
        Implements IPageLayout, IActiveView, IGraphicsContainer

        Private ReadOnly m_elements As New List(Of IElement)
        Private ReadOnly m_display As New ScreenDisplay
        Private m_pos As Integer

        Public Sub New(ByVal ParamArray elements() As IElement)
            m_elements.AddRange(elements)
            Dim page As IEnvelope = New EnvelopeClass
            page.PutCoords(0, 0, PageWidth, PageHeight)
            m_display.DisplayTransformation.VisibleBounds = page
        End Sub

        Public Sub New(ByVal map As IMap)
            Me.New(New MapFrame(map))
        End Sub

        Public ReadOnly Property PageWidth() As Double Implements IPageLayout.PageWidth
            Get
                Return 21 / 2.54
            End Get
        End Property

        Public ReadOnly Property PageHeight() As Double Implements IPageLayout.PageHeight
            Get
                Return 29.7 / 2.54
            End Get
        End Property

        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_pos = 0
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If m_pos >= m_elements.Count Then Return Nothing
            m_pos += 1
            Return m_elements(m_pos - 1)
        End Function

        Public Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            m_elements.Add(Element)
        End Sub

        Public Sub DeleteElement(ByVal Element As IElement) Implements IGraphicsContainer.DeleteElement
            m_elements.Remove(Element)
        End Sub

        Public Function FindFrame(ByVal frameObject As Object) As IFrameElement Implements IGraphicsContainer.FindFrame
            For Each e As IElement In m_elements
                If TypeOf e Is IMapFrame AndAlso CType(e, IMapFrame).Map Is frameObject Then Return CType(e, IFrameElement)
                If TypeOf e Is IMapSurroundFrame AndAlso CType(e, IMapSurroundFrame).MapSurround Is frameObject Then Return CType(e, IFrameElement)
            Next
            Return Nothing
        End Function

        Public Property Extent() As IEnvelope Implements IActiveView.Extent
            Get
                Return m_display.DisplayTransformation.VisibleBounds
            End Get
            Set(ByVal value As IEnvelope)
                m_display.DisplayTransformation.VisibleBounds = value
            End Set
        End Property

        Public ReadOnly Property ScreenDisplay() As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return m_display
            End Get
        End Property

        ''' <summary>
        ''' Empty: nothing is redrawn and no event is raised, unlike ArcObjects, where Refresh on a
        ''' page layout redraws the whole layout view.
        ''' </summary>
        Public Sub Refresh() Implements IActiveView.Refresh
        End Sub

        ''' <summary>
        ''' Empty: the phase, data and envelope are ignored and nothing is redrawn, unlike
        ''' ArcObjects, where PartialRefresh redraws the given phase of the layout within the
        ''' envelope.
        ''' </summary>
        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
        End Sub
    End Class

    ''' <summary>Exports a view to the export's file: the page (layout view) or the window
    ''' (data view) at the requested resolution.</summary>
    Public Class PrintAndExport
        ''' <summary>
        ''' Unlike ArcObjects, where Export draws the view into the export's file, nothing is drawn
        ''' here. StartExporting is followed at once by FinishExporting, and clipToGraphicsExtent
        ''' and trackCancel are ignored. Only the export's resolution and pixel bounds are set, and
        ''' the bounds' left and top stay 0.
        ''' </summary>
        Public Sub Export(ByVal activeView As IActiveView, ByVal export As IExport, ByVal outputResolution As Double, ByVal clipToGraphicsExtent As Boolean, ByVal trackCancel As Object)
            Dim widthInches, heightInches As Double
            If TypeOf activeView Is IPageLayout Then
                widthInches = CType(activeView, IPageLayout).PageWidth
                heightInches = CType(activeView, IPageLayout).PageHeight
            Else
                Dim t As IDisplayTransformation = activeView.ScreenDisplay.DisplayTransformation
                widthInches = (t.DeviceFrame.right - t.DeviceFrame.left) / t.Resolution
                heightInches = (t.DeviceFrame.bottom - t.DeviceFrame.top) / t.Resolution
            End If
            Dim bounds As tagRECT
            bounds.right = CInt(Math.Round(widthInches * outputResolution))
            bounds.bottom = CInt(Math.Round(heightInches * outputResolution))
            export.Resolution = outputResolution
            export.PixelBounds = bounds
            export.StartExporting()
            export.FinishExporting()
        End Sub
    End Class

End Namespace
