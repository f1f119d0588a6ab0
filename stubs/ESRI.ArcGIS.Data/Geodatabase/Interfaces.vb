' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase): interfaces and enums the callers use.
' The working classes behind them are in Geodatabase/*.vb (a workspace held in one DataSet XML file).
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeBlob = 8
        esriFieldTypeRaster = 9
        esriFieldTypeGUID = 10
        esriFieldTypeGlobalID = 11
        esriFieldTypeXML = 12
    End Enum

    Public Enum esriDifferenceType
        esriDifferenceTypeInsert = 0
        esriDifferenceTypeDeleteNoChange = 1
        esriDifferenceTypeUpdateNoChange = 2
        esriDifferenceTypeUpdateUpdate = 3
        esriDifferenceTypeUpdateDelete = 4
        esriDifferenceTypeDeleteUpdate = 5
    End Enum

    Public Enum esriEditDataChangesType
        esriEditDataChangesWithinSession = 0
        esriEditDataChangesWithinOperation = 1
    End Enum

    Public Enum esriSetOperation
        esriSetUnion = 1
        esriSetIntersection = 2
        esriSetDifference = 3
        esriSetSymDifference = 4
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelUndefined = 0
        esriSpatialRelIntersects = 1
        esriSpatialRelEnvelopeIntersects = 2
        esriSpatialRelIndexIntersects = 3
        esriSpatialRelTouches = 4
        esriSpatialRelOverlaps = 5
        esriSpatialRelCrosses = 6
        esriSpatialRelWithin = 7
        esriSpatialRelContains = 8
    End Enum

    Public Enum esriSQLFunctionName
        esriSQL_UPPER = 1
        esriSQL_LOWER = 2
        esriSQL_CONCAT = 3
    End Enum

    Public Enum esriSQLSpecialCharacters
        esriSQL_WildcardManyMatch = 1
        esriSQL_WildcardSingleMatch = 2
        esriSQL_DelimitedIdentifierPrefix = 3
        esriSQL_DelimitedIdentifierSuffix = 4
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace = 0
        esriLocalDatabaseWorkspace = 1
        esriRemoteDatabaseWorkspace = 2
    End Enum

    Public Enum esriDomainType
        esriDTRange = 1
        esriDTCodedValue = 2
    End Enum

    Public Enum esriSelectionType
        esriSelectionTypeIDSet = 1
        esriSelectionTypeSnapshot = 2
        esriSelectionTypeHybrid = 3
    End Enum

    Public Enum esriSelectionOption
        esriSelectionOptionOnlyOne = 1
        esriSelectionOptionNormal = 2
        esriSelectionOptionEmpty = 3
    End Enum

    Public Enum esriDatasetType
        esriDTTable = 10
        esriDTFeatureClass = 5
        esriDTRasterDataset = 12
    End Enum

    Public Enum esriFeatureType
        esriFTSimple = 1
    End Enum

    ' ---- workspace ----

    Public Interface IWorkspaceFactory
        Function GetClassID() As UID
        Function IsWorkspace(ByVal fileName As String) As Boolean
        Function Open(ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace
        Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
    End Interface

    Public Interface IWorkspaceFactory2
        Inherits IWorkspaceFactory
        Function OpenFromString(ByVal connectStr As String, ByVal hWnd As Integer) As IWorkspace
    End Interface

    Public Interface IWorkspace
        ReadOnly Property ConnectionProperties() As IPropertySet
        ReadOnly Property Type() As esriWorkspaceType
        ReadOnly Property PathName() As String
        ReadOnly Property WorkspaceFactory() As IWorkspaceFactory
        Sub ExecuteSQL(ByVal sqlStmt As String)
        Function Exists() As Boolean
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenTable(ByVal Name As String) As ITable
        Function OpenFeatureClass(ByVal Name As String) As IFeatureClass
        Function CreateQueryDef() As IQueryDef
    End Interface

    Public Interface IWorkspaceDomains
        ReadOnly Property DomainByName(ByVal domainName As String) As IDomain
    End Interface

    Public Interface ISQLSyntax
        Function GetSpecialCharacter(ByVal sqlSC As esriSQLSpecialCharacters) As String
        Function GetFunctionName(ByVal sqlFunc As esriSQLFunctionName) As String
    End Interface

    Public Interface IWorkspaceEdit
        Sub StartEditing(ByVal withUndoRedo As Boolean)
        Sub StopEditing(ByVal saveEdits As Boolean)
        Function IsBeingEdited() As Boolean
        Sub StartEditOperation()
        Sub StopEditOperation()
        Sub AbortEditOperation()
        Sub UndoEditOperation()
        Sub RedoEditOperation()
        Sub HasUndos(ByRef HasUndos As Boolean)
        Sub HasRedos(ByRef HasRedos As Boolean)
        Sub HasEdits(ByRef HasEdits As Boolean)
        Sub EnableUndoRedo()
        Sub DisableUndoRedo()
    End Interface

    Public Interface IWorkspaceEdit2
        Inherits IWorkspaceEdit
        ReadOnly Property IsInEditOperation() As Boolean
        ReadOnly Property EditDataChanges(ByVal editChangeType As esriEditDataChangesType) As IDataChanges
    End Interface

    Public Interface IWorkspaceEditEvents_Event
        Event OnStartEditing(ByVal withUndoRedo As Boolean)
        Event OnStopEditing(ByVal saveEdits As Boolean)
        Event OnStartEditOperation()
        Event OnStopEditOperation()
        Event OnAbortEditOperation()
        Event OnUndoEditOperation()
        Event OnRedoEditOperation()
    End Interface

    ''' <summary>
    ''' Stand-in hook (not an ArcObjects interface): raised synchronously by the workspace inside an
    ''' edit session, so the host's editor can raise OnCreateFeature/OnChangeFeature/OnDeleteFeature
    ''' and BeforeStopOperation. RowCreated is raised by the first Store of a new row, RowChanged by
    ''' later Stores, RowDeleted by Delete; BeforeStopEditOperation before an operation is closed.
    ''' </summary>
    Public Interface IWorkspaceEditHook
        Event RowCreated(ByVal obj As IObject)
        Event RowChanged(ByVal obj As IObject)
        Event RowDeleted(ByVal obj As IObject)
        Event BeforeStopEditOperation()
    End Interface

    Public Interface IDataChanges
        ReadOnly Property ModifiedClasses() As IEnumBSTR
    End Interface

    Public Interface IDataChangesEx
        Inherits IDataChanges
        Function ExtractEx(ByVal className As String, ByVal dtype As esriDifferenceType) As IDifferenceCursorEx
        Function ChangedIDs(ByVal className As String, ByVal dtype As esriDifferenceType) As IFIDSet
    End Interface

    Public Interface IDifferenceCursorEx
        ''' <summary>OID -1 after the last difference; updatedFields lists changed field indexes.</summary>
        Sub [Next](ByRef OID As Integer, ByRef sourceRow As IRow, ByRef differenceRow As IRow, ByRef updatedFields As ILongArray)
    End Interface

    Public Interface IFIDSet
        Function Count() As Integer
        Sub Add(ByVal fid As Integer)
        Sub Reset()
        Sub [Next](ByRef fid As Integer)
    End Interface

    Public Interface IEnumIDs
        Inherits esriSystem.IEnumIDs
    End Interface

    ' ---- datasets and names ----

    Public Interface IName
        Property NameString() As String
        Function Open() As Object
    End Interface

    Public Interface IDatasetName
        Property Name() As String
    End Interface

    Public Interface ITableName
    End Interface

    Public Interface ISQLPrivilege
        ReadOnly Property SQLPrivileges() As Integer
    End Interface

    Public Interface IDataset
        ReadOnly Property Name() As String
        ReadOnly Property BrowseName() As String
        ReadOnly Property FullName() As IName
        ReadOnly Property Workspace() As IWorkspace
        ReadOnly Property Type() As esriDatasetType
        ReadOnly Property Category() As String
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property SpatialReference() As ISpatialReference
        ReadOnly Property Extent() As IEnvelope
    End Interface

    ' ---- fields and domains ----

    Public Interface IFields
        ReadOnly Property FieldCount() As Integer
        ReadOnly Property Field(ByVal Index As Integer) As IField
        Function FindField(ByVal Name As String) As Integer
    End Interface

    Public Interface IField
        ReadOnly Property Name() As String
        ReadOnly Property AliasName() As String
        ReadOnly Property Type() As esriFieldType
        ReadOnly Property IsNullable() As Boolean
        ReadOnly Property DefaultValue() As Object
        ReadOnly Property Domain() As IDomain
        ReadOnly Property Editable() As Boolean
        ReadOnly Property Length() As Integer
        ReadOnly Property GeometryDef() As IGeometryDef
    End Interface

    Public Interface IGeometryDef
        ReadOnly Property GeometryType() As esriGeometryType
        ReadOnly Property SpatialReference() As ISpatialReference
    End Interface

    Public Interface IDomain
        ReadOnly Property Name() As String
        ReadOnly Property Description() As String
        ReadOnly Property Type() As esriDomainType
        ReadOnly Property FieldType() As esriFieldType
    End Interface

    Public Interface ICodedValueDomain
        ReadOnly Property CodeCount() As Integer
        ReadOnly Property Value(ByVal Index As Integer) As Object
        ReadOnly Property Name(ByVal Index As Integer) As String
    End Interface

    Public Interface ISubtypes
        ReadOnly Property HasSubtype() As Boolean
        ReadOnly Property SubtypeFieldName() As String
        ReadOnly Property SubtypeFieldIndex() As Integer
        ReadOnly Property DefaultSubtypeCode() As Integer
        ReadOnly Property Subtypes() As IEnumSubtype
        ReadOnly Property SubtypeName(ByVal SubtypeCode As Integer) As String
        ReadOnly Property Domain(ByVal SubtypeCode As Integer, ByVal FieldName As String) As IDomain
        ReadOnly Property DefaultValue(ByVal SubtypeCode As Integer, ByVal FieldName As String) As Object
    End Interface

    Public Interface IEnumSubtype
        Sub Reset()
        ''' <summary>Next subtype name (Nothing after the last) and its code.</summary>
        Function [Next](ByRef SubtypeCode As Integer) As String
    End Interface

    ' ---- tables, classes, rows ----

    Public Interface IClass
        ReadOnly Property Fields() As IFields
        Function FindField(ByVal Name As String) As Integer
        ReadOnly Property OIDFieldName() As String
        ReadOnly Property HasOID() As Boolean
    End Interface

    Public Interface ITable
        Inherits IClass
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
        Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer
        Function GetRow(ByVal OID As Integer) As IRow
        Function CreateRow() As IRow
        Function CreateRowBuffer() As IRowBuffer
        Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter)
    End Interface

    Public Interface IObjectClass
        Inherits IClass
        ReadOnly Property AliasName() As String
        ReadOnly Property ObjectClassID() As Integer
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeType() As esriGeometryType
        ReadOnly Property ShapeFieldName() As String
        ReadOnly Property FeatureType() As esriFeatureType
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
        Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer
        Function GetFeature(ByVal ID As Integer) As IFeature
        Function CreateFeature() As IFeature
    End Interface

    Public Interface IObjectClassEvents_Event
        Event OnCreate(ByVal obj As IObject)
        Event OnChange(ByVal obj As IObject)
        Event OnDelete(ByVal obj As IObject)
    End Interface

    Public Interface IRowBuffer
        Property Value(ByVal Index As Integer) As Object
        ReadOnly Property Fields() As IFields
    End Interface

    Public Interface IRow
        Inherits IRowBuffer
        ReadOnly Property HasOID() As Boolean
        ''' <summary>-1 for a row buffer that was never stored.</summary>
        ReadOnly Property OID() As Integer
        ReadOnly Property Table() As ITable
        Sub Store()
        Sub Delete()
    End Interface

    Public Interface IObject
        Inherits IRow
        ReadOnly Property [Class]() As IObjectClass
    End Interface

    Public Interface IFeature
        Inherits IObject
        Property Shape() As IGeometry
        ReadOnly Property ShapeCopy() As IGeometry
        ReadOnly Property Extent() As IEnvelope
        ReadOnly Property FeatureType() As esriFeatureType
    End Interface

    ''' <summary>
    ''' Declares no members here, whereas the ArcObjects IJunctionFeature gives access to the edge
    ''' features connected to the junction.
    ''' </summary>
    Public Interface IJunctionFeature
    End Interface

    Public Interface IEdgeFeature
        ReadOnly Property FromJunctionFeature() As IJunctionFeature
        ReadOnly Property ToJunctionFeature() As IJunctionFeature
    End Interface

    Public Interface ICursor
        ReadOnly Property Fields() As IFields
        Function FindField(ByVal Name As String) As Integer
        ''' <summary>Next row, Nothing after the last.</summary>
        Function NextRow() As IRow
    End Interface

    Public Interface IFeatureCursor
        ReadOnly Property Fields() As IFields
        Function FindField(ByVal Name As String) As Integer
        ''' <summary>Next feature, Nothing after the last.</summary>
        Function NextFeature() As IFeature
    End Interface

    ' ---- queries ----

    Public Interface IQueryFilter
        Property WhereClause() As String
        Property SubFields() As String
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry() As IGeometry
        Property GeometryField() As String
        Property SpatialRel() As esriSpatialRelEnum
    End Interface

    Public Interface IQueryDef
        Property SubFields() As String
        Property Tables() As String
        Property WhereClause() As String
        Function Evaluate() As ICursor
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count() As Integer
        ReadOnly Property IDs() As IEnumIDs
        ReadOnly Property Target() As ITable
        Sub Add(ByVal OID As Integer)
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor)
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
        Sub Combine(ByVal otherSet As ISelectionSet, ByVal setOp As esriSetOperation, ByRef resultSet As ISelectionSet)
    End Interface

    Public Interface ITableSort
        Property Table() As ITable
        Property Fields() As String
        Property Ascending(ByVal Field As String) As Boolean
        Property QueryFilter() As IQueryFilter
        Property SelectionSet() As ISelectionSet
        Sub Sort(ByVal TrackCancel As Object)
        ReadOnly Property Rows() As ICursor
        ReadOnly Property IDs() As IEnumIDs
    End Interface

    Public Interface IDataStatistics
        Property Field() As String
        WriteOnly Property Cursor() As ICursor
        ReadOnly Property Statistics() As IStatisticsResults
    End Interface

    Public Interface IStatisticsResults
        ReadOnly Property Count() As Integer
        ReadOnly Property Maximum() As Double
        ReadOnly Property Minimum() As Double
        ReadOnly Property Mean() As Double
        ReadOnly Property StandardDeviation() As Double
        ReadOnly Property Sum() As Double
    End Interface

    ' ---- rasters ----

    Public Interface IRaster
    End Interface

    Public Interface IRasterDataset
        Function CreateDefaultRaster() As IRaster
    End Interface

End Namespace
