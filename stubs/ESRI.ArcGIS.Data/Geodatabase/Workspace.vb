' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase): a workspace held in one ADO.NET DataSet XML
' file (written with its schema). File format:
'   - each DataTable is a dataset; its ExtendedProperties name its kind: DatasetType = Table |
'     FeatureClass | Raster | RouteEventSource, AliasName, ShapeField, ShapeType (an
'     esriGeometryType name), SpatialReference (a name), SubtypeField, DefaultSubtype;
'     a network's classes: FeatureType = SimpleJunction | SimpleEdge, an edge class's
'     JunctionClass names its junctions (found at the edge's first and last points);
'   - each DataColumn is a field: AllowDBNull = nullability, DefaultValue = default; its
'     ExtendedProperties: FieldType (an esriFieldType name; the OID field is the table's primary
'     key), AliasName, Domain (a coded-value domain name), Editable ("false" for read-only);
'     shapes are stored as WKT text;
'   - table GDB_CodedValues (DomainName, Description, FieldType, Code, Name) holds the coded-value
'     domains; table GDB_Subtypes (TableName, SubtypeCode, SubtypeName, FieldName, DomainName,
'     DefaultValue) the subtypes (FieldName empty) and their per-field domains and defaults;
'   - a Raster table: ExtendedProperties XMin, YMax, CellSize, NoData; one row per raster row,
'     column Pixels = the row's values separated by spaces;
'   - a RouteEventSource table: ExtendedProperties EventTable, RouteFeatureClass, RouteIDField,
'     EventRouteIDField, MeasureField; its point features are rebuilt on open from the event
'     table's rows, located along the routes by measure (distance along the route).
' Editing: outside an edit session Store/Delete write the file at once. Inside one
' (IWorkspaceEdit.StartEditing) changes are kept per edit operation (undo/redo, abort) and
' StopEditing(True) writes the file, StopEditing(False) restores the data. An operation started
' while one is open joins it (its Stop keeps its edits in the open operation, its Abort undoes
' them alone), as the engine's form save does inside a command's operation.
' HOOK for the host's editor (stand-in only): inside an edit session the workspace raises,
' synchronously, IWorkspaceEditHook.RowCreated(obj) on the first Store of a new row,
' RowChanged(obj) on later Stores, RowDeleted(obj) on Delete (before the row goes), and
' BeforeStopEditOperation() while the operation is still open. Values a handler sets on obj are
' stored with it. The editor maps them to OnCreateFeature / OnChangeFeature / OnDeleteFeature /
' BeforeStopOperation; IWorkspaceEditEvents_Event gives start/stop/undo/redo.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.ArcGIS.Geodatabase

    Public Class WorkspaceClass
        Implements IWorkspace, IFeatureWorkspace, IWorkspaceDomains, ISQLSyntax, IDataset, IWorkspaceEdit2,
                   IWorkspaceEditEvents_Event, IWorkspaceEditHook, IRasterWorkspace2

        Friend ReadOnly Data As New DataSet("Workspace")
        Private ReadOnly m_path As String
        Private ReadOnly m_factory As IWorkspaceFactory
        Private ReadOnly m_classes As New Dictionary(Of String, TableClass)(StringComparer.OrdinalIgnoreCase)

        ' Edit state: per touched row (table, OID) its values before the operation / session
        ' (Nothing = the row did not exist).
        Private m_editing As Boolean
        Private m_undoRedo As Boolean
        Private m_op As Dictionary(Of Tuple(Of String, Integer), Object())
        ' Operations started while one is open (a form saved inside a command's operation): each
        ' notes the rows it touches, so that it can be aborted alone; stopping it leaves its edits
        ' to the operation that encloses it.
        Private ReadOnly m_inner As New List(Of Dictionary(Of Tuple(Of String, Integer), Object()))
        Private m_session As New Dictionary(Of Tuple(Of String, Integer), Object())
        Private ReadOnly m_undo As New List(Of EditOperation)
        Private ReadOnly m_redo As New List(Of EditOperation)

        Private Class EditOperation
            Public Before As Dictionary(Of Tuple(Of String, Integer), Object())
            Public After As New Dictionary(Of Tuple(Of String, Integer), Object())
        End Class

        Public Event OnStartEditing(ByVal withUndoRedo As Boolean) Implements IWorkspaceEditEvents_Event.OnStartEditing
        Public Event OnStopEditing(ByVal saveEdits As Boolean) Implements IWorkspaceEditEvents_Event.OnStopEditing
        Public Event OnStartEditOperation() Implements IWorkspaceEditEvents_Event.OnStartEditOperation
        Public Event OnStopEditOperation() Implements IWorkspaceEditEvents_Event.OnStopEditOperation
        Public Event OnAbortEditOperation() Implements IWorkspaceEditEvents_Event.OnAbortEditOperation
        Public Event OnUndoEditOperation() Implements IWorkspaceEditEvents_Event.OnUndoEditOperation
        Public Event OnRedoEditOperation() Implements IWorkspaceEditEvents_Event.OnRedoEditOperation
        Public Event RowCreated(ByVal obj As IObject) Implements IWorkspaceEditHook.RowCreated
        Public Event RowChanged(ByVal obj As IObject) Implements IWorkspaceEditHook.RowChanged
        Public Event RowDeleted(ByVal obj As IObject) Implements IWorkspaceEditHook.RowDeleted
        Public Event BeforeStopEditOperation() Implements IWorkspaceEditHook.BeforeStopEditOperation

        ''' <summary>Opens the workspace file; a missing file gives an empty workspace that the first save creates.</summary>
        Public Sub New(ByVal path As String, ByVal factory As IWorkspaceFactory)
            m_path = System.IO.Path.GetFullPath(path)
            m_factory = factory
            If File.Exists(m_path) Then Data.ReadXml(m_path, XmlReadMode.ReadSchema)
            Data.EnforceConstraints = False
            For Each dt As DataTable In Data.Tables
                Dim oid As DataColumn = dt.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(c) TableClass.ColumnFieldType(c) = esriFieldType.esriFieldTypeOID)
                If oid IsNot Nothing AndAlso dt.PrimaryKey.Length = 0 Then dt.PrimaryKey = {oid}
            Next
            Data.AcceptChanges()
        End Sub

        Friend Sub Save()
            Data.AcceptChanges()
            Dim tmp As String = m_path & ".tmp"
            Data.WriteXml(tmp, XmlWriteMode.WriteSchema)
            If File.Exists(m_path) Then File.Delete(m_path)
            File.Move(tmp, m_path)
        End Sub

        ''' <summary>The table or feature class object of a dataset (one per name).</summary>
        Friend Function OpenClass(ByVal name As String) As TableClass
            Dim short_ As String = name.Substring(name.LastIndexOf("."c) + 1)
            Dim dt As DataTable = If(Data.Tables(name), Data.Tables(short_))
            If dt Is Nothing Then Throw New COMException("The table was not found: " & name)
            Dim t As TableClass = Nothing
            If Not m_classes.TryGetValue(dt.TableName, t) Then
                Select Case TableClass.Prop(dt.ExtendedProperties, "DatasetType", "")
                    Case "FeatureClass" : t = New FeatureClassClass(Me, dt)
                    Case "RouteEventSource" : t = New RouteEventSourceClass(Me, dt)
                    Case Else : t = New TableClass(Me, dt)
                End Select
                m_classes(dt.TableName) = t
            End If
            If TypeOf t Is RouteEventSourceClass Then CType(t, RouteEventSourceClass).Rebuild()
            Return t
        End Function

        ' ---- IWorkspace ----
        Public ReadOnly Property ConnectionProperties() As IPropertySet Implements IWorkspace.ConnectionProperties
            Get
                Dim ps As New PropertySetClass()
                ps.SetProperty("DATABASE", m_path)
                Return ps
            End Get
        End Property
        Public ReadOnly Property Type() As esriWorkspaceType Implements IWorkspace.Type
            Get
                Return esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property
        Public ReadOnly Property PathName() As String Implements IWorkspace.PathName
            Get
                Return m_path
            End Get
        End Property
        Public ReadOnly Property WorkspaceFactory() As IWorkspaceFactory Implements IWorkspace.WorkspaceFactory
            Get
                Return m_factory
            End Get
        End Property
        ''' <summary>A file workspace runs no SQL statements of its own (no stored procedures).</summary>
        Public Sub ExecuteSQL(ByVal sqlStmt As String) Implements IWorkspace.ExecuteSQL
            Throw New COMException("The workspace file cannot execute SQL statements: " & sqlStmt)
        End Sub
        Public Function Exists() As Boolean Implements IWorkspace.Exists
            Return File.Exists(m_path)
        End Function

        ' ---- IFeatureWorkspace ----
        Public Function OpenTable(ByVal Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Return OpenClass(Name)
        End Function
        Public Function OpenFeatureClass(ByVal Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim t As TableClass = OpenClass(Name)
            If Not TypeOf t Is IFeatureClass Then Throw New COMException("Not a feature class: " & Name)
            Return CType(t, IFeatureClass)
        End Function
        Public Function CreateQueryDef() As IQueryDef Implements IFeatureWorkspace.CreateQueryDef
            Return New QueryDefClass(Me)
        End Function

        ' ---- IWorkspaceDomains ----
        Public ReadOnly Property DomainByName(ByVal domainName As String) As IDomain Implements IWorkspaceDomains.DomainByName
            Get
                Dim cv As DataTable = Data.Tables("GDB_CodedValues")
                If cv Is Nothing OrElse String.IsNullOrEmpty(domainName) Then Return Nothing
                Dim rows As DataRow() = cv.Rows.Cast(Of DataRow)().Where(Function(r) String.Equals(CStr(r("DomainName")), domainName, StringComparison.OrdinalIgnoreCase)).ToArray()
                If rows.Length = 0 Then Return Nothing
                Return New CodedValueDomainClass(rows)
            End Get
        End Property

        ' ---- ISQLSyntax ----
        Public Function GetSpecialCharacter(ByVal sqlSC As esriSQLSpecialCharacters) As String Implements ISQLSyntax.GetSpecialCharacter
            Select Case sqlSC
                Case esriSQLSpecialCharacters.esriSQL_WildcardManyMatch : Return "%"
                Case esriSQLSpecialCharacters.esriSQL_WildcardSingleMatch : Return "_"
                Case esriSQLSpecialCharacters.esriSQL_DelimitedIdentifierPrefix : Return """"
                Case Else : Return """"
            End Select
        End Function
        Public Function GetFunctionName(ByVal sqlFunc As esriSQLFunctionName) As String Implements ISQLSyntax.GetFunctionName
            Select Case sqlFunc
                Case esriSQLFunctionName.esriSQL_UPPER : Return "UPPER"
                Case esriSQLFunctionName.esriSQL_LOWER : Return "LOWER"
                Case Else : Return "CONCAT"
            End Select
        End Function

        ' ---- IDataset ----
        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return System.IO.Path.GetFileNameWithoutExtension(m_path)
            End Get
        End Property
        Public ReadOnly Property BrowseName() As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
        End Property
        Public ReadOnly Property FullName() As IName Implements IDataset.FullName
            Get
                Return New TableNameClass(Me, Name)
            End Get
        End Property
        Private ReadOnly Property IDataset_Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return Me
            End Get
        End Property
        Private ReadOnly Property IDataset_Type() As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTTable
            End Get
        End Property
        Public ReadOnly Property Category() As String Implements IDataset.Category
            Get
                Return "Workspace file"
            End Get
        End Property

        ' ---- IRasterWorkspace2 ----
        Public Function OpenRasterDataset(ByVal Name As String) As IRasterDataset Implements IRasterWorkspace2.OpenRasterDataset
            Dim dt As DataTable = Data.Tables(Name)
            If dt Is Nothing OrElse TableClass.Prop(dt.ExtendedProperties, "DatasetType", "") <> "Raster" Then Throw New COMException("The raster dataset was not found: " & Name)
            Return New RasterClass(Me, dt)
        End Function

        ' ---- edit sessions ----
        Public Sub StartEditing(ByVal withUndoRedo As Boolean) Implements IWorkspaceEdit.StartEditing
            If m_editing Then Throw New COMException("The workspace is already being edited.")
            m_editing = True : m_undoRedo = withUndoRedo
            m_session.Clear() : m_undo.Clear() : m_redo.Clear() : m_op = Nothing : m_inner.Clear()
            RaiseEvent OnStartEditing(withUndoRedo)
        End Sub

        Public Sub StopEditing(ByVal saveEdits As Boolean) Implements IWorkspaceEdit.StopEditing
            If Not m_editing Then Throw New COMException("The workspace is not being edited.")
            m_inner.Clear()
            If m_op IsNot Nothing Then AbortEditOperation()
            If saveEdits Then
                Save()
            Else
                ApplyStates(m_session)
                Data.AcceptChanges()
            End If
            m_editing = False : m_session.Clear() : m_undo.Clear() : m_redo.Clear()
            RaiseEvent OnStopEditing(saveEdits)
        End Sub

        Public Function IsBeingEdited() As Boolean Implements IWorkspaceEdit.IsBeingEdited
            Return m_editing
        End Function

        Public Sub StartEditOperation() Implements IWorkspaceEdit.StartEditOperation
            If Not m_editing Then Throw New COMException("An edit operation needs an edit session.")
            If m_op IsNot Nothing Then m_inner.Add(New Dictionary(Of Tuple(Of String, Integer), Object())) : Return
            m_op = New Dictionary(Of Tuple(Of String, Integer), Object())
            RaiseEvent OnStartEditOperation()
        End Sub

        Public Sub StopEditOperation() Implements IWorkspaceEdit.StopEditOperation
            If m_op Is Nothing Then Throw New COMException("No edit operation is started.")
            If m_inner.Count > 0 Then m_inner.RemoveAt(m_inner.Count - 1) : Return
            RaiseEvent BeforeStopEditOperation()
            Dim op As New EditOperation With {.Before = m_op}
            For Each k As Tuple(Of String, Integer) In m_op.Keys
                op.After(k) = CurrentState(k)
            Next
            m_op = Nothing
            If m_undoRedo AndAlso op.Before.Count > 0 Then m_undo.Add(op) : m_redo.Clear()
            RaiseEvent OnStopEditOperation()
        End Sub

        Public Sub AbortEditOperation() Implements IWorkspaceEdit.AbortEditOperation
            If m_op Is Nothing Then Throw New COMException("No edit operation is started.")
            If m_inner.Count > 0 Then
                ApplyStates(m_inner(m_inner.Count - 1))
                m_inner.RemoveAt(m_inner.Count - 1)
                Return
            End If
            ApplyStates(m_op)
            m_op = Nothing
            RaiseEvent OnAbortEditOperation()
        End Sub

        Public Sub UndoEditOperation() Implements IWorkspaceEdit.UndoEditOperation
            If m_undo.Count = 0 OrElse m_op IsNot Nothing Then Throw New COMException("Nothing to undo.")
            Dim op As EditOperation = m_undo(m_undo.Count - 1)
            m_undo.RemoveAt(m_undo.Count - 1)
            ApplyStates(op.Before)
            m_redo.Add(op)
            RaiseEvent OnUndoEditOperation()
        End Sub

        Public Sub RedoEditOperation() Implements IWorkspaceEdit.RedoEditOperation
            If m_redo.Count = 0 OrElse m_op IsNot Nothing Then Throw New COMException("Nothing to redo.")
            Dim op As EditOperation = m_redo(m_redo.Count - 1)
            m_redo.RemoveAt(m_redo.Count - 1)
            ApplyStates(op.After)
            m_undo.Add(op)
            RaiseEvent OnRedoEditOperation()
        End Sub

        Public Sub HasUndos(ByRef HasUndos_ As Boolean) Implements IWorkspaceEdit.HasUndos
            HasUndos_ = m_undo.Count > 0
        End Sub
        Public Sub HasRedos(ByRef HasRedos_ As Boolean) Implements IWorkspaceEdit.HasRedos
            HasRedos_ = m_redo.Count > 0
        End Sub
        ''' <summary>True when a row differs from its state at the start of the session.</summary>
        Public Sub HasEdits(ByRef HasEdits_ As Boolean) Implements IWorkspaceEdit.HasEdits
            HasEdits_ = m_session.Any(Function(kv) Not SameState(kv.Value, CurrentState(kv.Key)))
        End Sub
        Public Sub EnableUndoRedo() Implements IWorkspaceEdit.EnableUndoRedo
            m_undoRedo = True
        End Sub
        Public Sub DisableUndoRedo() Implements IWorkspaceEdit.DisableUndoRedo
            m_undoRedo = False
        End Sub

        Public ReadOnly Property IsInEditOperation() As Boolean Implements IWorkspaceEdit2.IsInEditOperation
            Get
                Return m_op IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property EditDataChanges(ByVal editChangeType As esriEditDataChangesType) As IDataChanges Implements IWorkspaceEdit2.EditDataChanges
            Get
                If Not m_editing Then Throw New COMException("The workspace is not being edited.")
                If editChangeType = esriEditDataChangesType.esriEditDataChangesWithinOperation Then
                    If m_op Is Nothing Then Throw New COMException("No edit operation is started.")
                    Return New DataChangesClass(Me, m_op)
                End If
                Return New DataChangesClass(Me, m_session)
            End Get
        End Property

        ' ---- change log used by rows ----
        Friend ReadOnly Property Editing() As Boolean
            Get
                Return m_editing
            End Get
        End Property

        ''' <summary>Notes a row's values before it changes (once per operation and session).</summary>
        Friend Sub RecordBefore(ByVal table As String, ByVal oid As Integer, ByVal before As Object())
            Dim k As Tuple(Of String, Integer) = Tuple.Create(table, oid)
            If m_op IsNot Nothing AndAlso Not m_op.ContainsKey(k) Then m_op(k) = before
            For Each inner As Dictionary(Of Tuple(Of String, Integer), Object()) In m_inner
                If Not inner.ContainsKey(k) Then inner(k) = before
            Next
            If m_editing AndAlso Not m_session.ContainsKey(k) Then m_session(k) = before
        End Sub

        Friend Function CurrentState(ByVal k As Tuple(Of String, Integer)) As Object()
            Dim dr As DataRow = Data.Tables(k.Item1).Rows.Find(k.Item2)
            If dr Is Nothing Then Return Nothing
            Return dr.ItemArray
        End Function

        Friend Shared Function SameState(ByVal a As Object(), ByVal b As Object()) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            For i As Integer = 0 To a.Length - 1
                If Not Object.Equals(a(i), b(i)) Then Return False
            Next
            Return True
        End Function

        Private Sub ApplyStates(ByVal states As Dictionary(Of Tuple(Of String, Integer), Object()))
            For Each kv As KeyValuePair(Of Tuple(Of String, Integer), Object()) In states
                Dim dt As DataTable = Data.Tables(kv.Key.Item1)
                Dim dr As DataRow = dt.Rows.Find(kv.Key.Item2)
                If kv.Value Is Nothing Then
                    If dr IsNot Nothing Then dt.Rows.Remove(dr)
                ElseIf dr Is Nothing Then
                    dt.Rows.Add(kv.Value)
                Else
                    dr.ItemArray = kv.Value
                End If
            Next
        End Sub

        Friend Sub RaiseCreated(ByVal obj As IObject)
            If m_editing Then RaiseEvent RowCreated(obj)
        End Sub
        Friend Sub RaiseChanged(ByVal obj As IObject)
            If m_editing Then RaiseEvent RowChanged(obj)
        End Sub
        Friend Sub RaiseDeleted(ByVal obj As IObject)
            If m_editing Then RaiseEvent RowDeleted(obj)
        End Sub
    End Class

    ''' <summary>Name object of a dataset; the file grants every SQL privilege (select, update, insert, delete).</summary>
    Public Class TableNameClass
        Implements IName, IDatasetName, ITableName, ISQLPrivilege
        Private ReadOnly m_ws As WorkspaceClass
        Private m_name As String
        Friend Sub New(ByVal ws As WorkspaceClass, ByVal name As String)
            m_ws = ws : m_name = name
        End Sub
        Public Property NameString() As String Implements IName.NameString
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property
        Public Property Name() As String Implements IDatasetName.Name
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property
        Public Function Open() As Object Implements IName.Open
            Return m_ws.OpenClass(m_name)
        End Function
        Public ReadOnly Property SQLPrivileges() As Integer Implements ISQLPrivilege.SQLPrivileges
            Get
                If New FileInfo(m_ws.PathName).IsReadOnly Then Return 1
                Return 15
            End Get
        End Property
    End Class

    ''' <summary>The rows an edit operation or session changed, compared with their earlier values.</summary>
    Public Class DataChangesClass
        Implements IDataChangesEx
        Private ReadOnly m_ws As WorkspaceClass
        Private ReadOnly m_before As Dictionary(Of Tuple(Of String, Integer), Object())

        Friend Sub New(ByVal ws As WorkspaceClass, ByVal before As Dictionary(Of Tuple(Of String, Integer), Object()))
            m_ws = ws
            m_before = New Dictionary(Of Tuple(Of String, Integer), Object())(before)
        End Sub

        Private Function Differences(ByVal className As String, ByVal dtype As esriDifferenceType) As List(Of Tuple(Of Integer, Object(), Object()))
            Dim result As New List(Of Tuple(Of Integer, Object(), Object()))
            For Each kv As KeyValuePair(Of Tuple(Of String, Integer), Object()) In m_before
                If Not String.Equals(kv.Key.Item1, className, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim now As Object() = m_ws.CurrentState(kv.Key)
                Dim was As Object() = kv.Value
                Dim kind As esriDifferenceType
                If was Is Nothing AndAlso now IsNot Nothing Then
                    kind = esriDifferenceType.esriDifferenceTypeInsert
                ElseIf was IsNot Nothing AndAlso now Is Nothing Then
                    kind = esriDifferenceType.esriDifferenceTypeDeleteNoChange
                ElseIf was IsNot Nothing AndAlso Not WorkspaceClass.SameState(was, now) Then
                    kind = esriDifferenceType.esriDifferenceTypeUpdateNoChange
                Else
                    Continue For
                End If
                If kind = dtype Then result.Add(Tuple.Create(kv.Key.Item2, was, now))
            Next
            Return result
        End Function

        Public ReadOnly Property ModifiedClasses() As IEnumBSTR Implements IDataChanges.ModifiedClasses
            Get
                Dim names As New List(Of String)
                For Each kv As KeyValuePair(Of Tuple(Of String, Integer), Object()) In m_before
                    If names.Contains(kv.Key.Item1) Then Continue For
                    If Not WorkspaceClass.SameState(kv.Value, m_ws.CurrentState(kv.Key)) Then names.Add(kv.Key.Item1)
                Next
                Return New EnumBSTRClass(names)
            End Get
        End Property

        Public Function ExtractEx(ByVal className As String, ByVal dtype As esriDifferenceType) As IDifferenceCursorEx Implements IDataChangesEx.ExtractEx
            Dim t As TableClass = m_ws.OpenClass(className)
            Return New DifferenceCursorExClass(t, Differences(t.Name, dtype))
        End Function

        Public Function ChangedIDs(ByVal className As String, ByVal dtype As esriDifferenceType) As IFIDSet Implements IDataChangesEx.ChangedIDs
            Dim s As New FIDSetClass()
            For Each d As Tuple(Of Integer, Object(), Object()) In Differences(className, dtype)
                s.Add(d.Item1)
            Next
            Return s
        End Function
    End Class

    ''' <summary>Walks differences: the earlier row (source), the current row (difference) and the
    ''' indexes of the fields whose values differ.</summary>
    Public Class DifferenceCursorExClass
        Implements IDifferenceCursorEx
        Private ReadOnly m_table As TableClass
        Private ReadOnly m_items As List(Of Tuple(Of Integer, Object(), Object()))
        Private m_pos As Integer

        Friend Sub New(ByVal table As TableClass, ByVal items As List(Of Tuple(Of Integer, Object(), Object())))
            m_table = table : m_items = items
        End Sub

        Public Sub [Next](ByRef OID As Integer, ByRef sourceRow As IRow, ByRef differenceRow As IRow, ByRef updatedFields As ILongArray) Implements IDifferenceCursorEx.Next
            If m_pos >= m_items.Count Then
                OID = -1 : sourceRow = Nothing : differenceRow = Nothing : updatedFields = Nothing
                Return
            End If
            Dim d As Tuple(Of Integer, Object(), Object()) = m_items(m_pos)
            m_pos += 1
            OID = d.Item1
            sourceRow = If(d.Item2 Is Nothing, Nothing, m_table.RowFromItems(d.Item2))
            differenceRow = If(d.Item3 Is Nothing, Nothing, m_table.RowFromItems(d.Item3))
            Dim changed As New LongArrayClass()
            If d.Item2 IsNot Nothing AndAlso d.Item3 IsNot Nothing Then
                For i As Integer = 0 To d.Item2.Length - 1
                    If Not Object.Equals(d.Item2(i), d.Item3(i)) Then changed.Add(i)
                Next
            End If
            updatedFields = changed
        End Sub
    End Class

    Public Class FIDSetClass
        Implements IFIDSet
        Private ReadOnly m_ids As New List(Of Integer)
        Private m_pos As Integer
        Public Function Count() As Integer Implements IFIDSet.Count
            Return m_ids.Count
        End Function
        Public Sub Add(ByVal fid As Integer) Implements IFIDSet.Add
            If Not m_ids.Contains(fid) Then m_ids.Add(fid)
        End Sub
        Public Sub Reset() Implements IFIDSet.Reset
            m_pos = 0
        End Sub
        Public Sub [Next](ByRef fid As Integer) Implements IFIDSet.Next
            If m_pos >= m_ids.Count Then fid = -1 : Return
            fid = m_ids(m_pos) : m_pos += 1
        End Sub
    End Class

End Namespace
