' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase): query filters, selection sets, table sorts,
' statistics and query definitions over the workspace file's tables.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    <ComImport, Guid("71B896A3-DC2E-4ADC-93CA-EC16F6D44EC5"), CoClass(GetType(QueryFilterClass))>
    Public Interface QueryFilter
        Inherits IQueryFilter
    End Interface
    <ComImport, Guid("5F5384C4-577E-44D1-A419-891F6E4955D6"), CoClass(GetType(SpatialFilterClass))>
    Public Interface SpatialFilter
        Inherits ISpatialFilter
    End Interface
    <ComImport, Guid("9BA5D48A-FF2F-4773-9C91-0032129DF95C"), CoClass(GetType(TableSortClass))>
    Public Interface TableSort
        Inherits ITableSort
    End Interface
    <ComImport, Guid("2ED6C823-A909-4245-B82E-7F34A307621D"), CoClass(GetType(DataStatisticsClass))>
    Public Interface DataStatistics
        Inherits IDataStatistics
    End Interface

    Public Class QueryFilterClass
        Implements QueryFilter
        Private m_where As String = ""
        Private m_subFields As String = "*"
        Public Property WhereClause() As String Implements IQueryFilter.WhereClause
            Get
                Return m_where
            End Get
            Set(ByVal value As String)
                m_where = If(value, "")
            End Set
        End Property
        Public Property SubFields() As String Implements IQueryFilter.SubFields
            Get
                Return m_subFields
            End Get
            Set(ByVal value As String)
                m_subFields = value
            End Set
        End Property
    End Class

    Public Class SpatialFilterClass
        Inherits QueryFilterClass
        Implements SpatialFilter
        Private m_geometry As IGeometry
        Private m_field As String = ""
        Private m_rel As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects
        Public Property Geometry() As IGeometry Implements ISpatialFilter.Geometry
            Get
                Return m_geometry
            End Get
            Set(ByVal value As IGeometry)
                m_geometry = value
            End Set
        End Property
        Public Property GeometryField() As String Implements ISpatialFilter.GeometryField
            Get
                Return m_field
            End Get
            Set(ByVal value As String)
                m_field = value
            End Set
        End Property
        Public Property SpatialRel() As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
            Get
                Return m_rel
            End Get
            Set(ByVal value As esriSpatialRelEnum)
                m_rel = value
            End Set
        End Property
    End Class

    Public Class EnumIDsClass
        Implements IEnumIDs
        Private ReadOnly m_ids As List(Of Integer)
        Private m_pos As Integer
        Friend Sub New(ByVal ids As IEnumerable(Of Integer))
            m_ids = ids.ToList()
        End Sub
        Public Sub Reset() Implements esriSystem.IEnumIDs.Reset
            m_pos = 0
        End Sub
        Public Function [Next]() As Integer Implements esriSystem.IEnumIDs.Next
            If m_pos >= m_ids.Count Then Return -1
            m_pos += 1
            Return m_ids(m_pos - 1)
        End Function
    End Class

    ''' <summary>A set of OIDs of one table.</summary>
    Public Class SelectionSetClass
        Implements ISelectionSet
        Private ReadOnly m_table As TableClass
        Private ReadOnly m_ids As List(Of Integer)

        Friend Sub New(ByVal table As TableClass, ByVal ids As List(Of Integer))
            m_table = table : m_ids = ids.Distinct().ToList()
        End Sub
        Public ReadOnly Property Count() As Integer Implements ISelectionSet.Count
            Get
                Return m_ids.Count
            End Get
        End Property
        Public ReadOnly Property IDs() As IEnumIDs Implements ISelectionSet.IDs
            Get
                Return New EnumIDsClass(m_ids)
            End Get
        End Property
        Public ReadOnly Property Target() As ITable Implements ISelectionSet.Target
            Get
                Return m_table
            End Get
        End Property
        Public Sub Add(ByVal OID As Integer) Implements ISelectionSet.Add
            If Not m_ids.Contains(OID) Then m_ids.Add(OID)
        End Sub
        ''' <summary>
        ''' The Recycling argument is ignored in this stub; in ArcObjects a recycling cursor reuses
        ''' one row object for every fetch, so a row kept from an earlier NextRow call changes when
        ''' the cursor advances. This stub returns a cursor built from the matching IDs whatever
        ''' value is passed.
        ''' </summary>
        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            Cursor = New CursorClass(m_table, m_table.Matching(QueryFilter, m_ids))
        End Sub
        ''' <summary>
        ''' Both selType and selectionContainer are ignored in this stub. In ArcObjects, selType
        ''' chooses how the selection is stored (for example as an ID set or a snapshot), and
        ''' selectionContainer names the workspace that holds it. Here every result is a fresh
        ''' in-memory list of IDs on the same table.
        ''' </summary>
        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ISelectionSet.Select
            If selOption = esriSelectionOption.esriSelectionOptionEmpty Then Return New SelectionSetClass(m_table, New List(Of Integer))
            Dim ids As List(Of Integer) = m_table.Matching(QueryFilter, m_ids)
            If selOption = esriSelectionOption.esriSelectionOptionOnlyOne AndAlso ids.Count > 1 Then ids = ids.Take(1).ToList()
            Return New SelectionSetClass(m_table, ids)
        End Function
        Public Sub Combine(ByVal otherSet As ISelectionSet, ByVal setOp As esriSetOperation, ByRef resultSet As ISelectionSet) Implements ISelectionSet.Combine
            Dim other As New List(Of Integer)
            Dim e As IEnumIDs = otherSet.IDs
            Dim id As Integer = e.Next()
            While id <> -1
                other.Add(id)
                id = e.Next()
            End While
            Dim ids As IEnumerable(Of Integer)
            Select Case setOp
                Case esriSetOperation.esriSetUnion : ids = m_ids.Union(other)
                Case esriSetOperation.esriSetIntersection : ids = m_ids.Intersect(other)
                Case esriSetOperation.esriSetDifference : ids = m_ids.Except(other)
                Case Else : ids = m_ids.Except(other).Union(other.Except(m_ids))
            End Select
            resultSet = New SelectionSetClass(m_table, ids.ToList())
        End Sub
    End Class

    ''' <summary>Sorts the rows of any ITable (searched with QueryFilter, or those of SelectionSet)
    ''' by Fields ("A, B"), each ascending unless set otherwise; NULLs first.</summary>
    Public Class TableSortClass
        Implements TableSort
        Private m_table As ITable
        Private m_fields As String = ""
        Private ReadOnly m_ascending As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Private m_filter As IQueryFilter
        Private m_selection As ISelectionSet
        Private m_rows As List(Of IRow)

        Public Property Table() As ITable Implements ITableSort.Table
            Get
                Return m_table
            End Get
            Set(ByVal value As ITable)
                m_table = value
            End Set
        End Property
        Public Property Fields() As String Implements ITableSort.Fields
            Get
                Return m_fields
            End Get
            Set(ByVal value As String)
                m_fields = value
            End Set
        End Property
        Public Property Ascending(ByVal Field As String) As Boolean Implements ITableSort.Ascending
            Get
                Dim v As Boolean = True
                If m_ascending.TryGetValue(Field.Trim(), v) Then Return v
                Return True
            End Get
            Set(ByVal value As Boolean)
                m_ascending(Field.Trim()) = value
            End Set
        End Property
        Public Property QueryFilter() As IQueryFilter Implements ITableSort.QueryFilter
            Get
                Return m_filter
            End Get
            Set(ByVal value As IQueryFilter)
                m_filter = value
            End Set
        End Property
        Public Property SelectionSet() As ISelectionSet Implements ITableSort.SelectionSet
            Get
                Return m_selection
            End Get
            Set(ByVal value As ISelectionSet)
                m_selection = value
            End Set
        End Property

        ''' <summary>
        ''' TrackCancel is ignored in this stub, so a sort here cannot be cancelled. ArcObjects
        ''' accepts an ITrackCancel at this point and can stop a long sort through it.
        ''' </summary>
        Public Sub Sort(ByVal TrackCancel As Object) Implements ITableSort.Sort
            Dim cur As ICursor
            If m_selection IsNot Nothing Then
                m_selection.Search(m_filter, False, cur)
            Else
                cur = m_table.Search(m_filter, False)
            End If
            Dim rows As New List(Of IRow)
            Dim r As IRow = cur.NextRow()
            While r IsNot Nothing
                rows.Add(r)
                r = cur.NextRow()
            End While
            Dim names As String() = m_fields.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToArray()
            Dim idx As Integer() = names.Select(Function(n) cur.FindField(n)).ToArray()
            If idx.Contains(-1) Then Throw New COMException("Sort field not found: " & m_fields)
            Dim comparison As Comparison(Of IRow) =
                Function(a, b)
                    For k As Integer = 0 To idx.Length - 1
                        Dim va As Object = a.Value(idx(k)), vb As Object = b.Value(idx(k))
                        Dim c As Integer
                        If IsDBNull(va) OrElse IsDBNull(vb) Then
                            c = If(IsDBNull(va), 0, 1) - If(IsDBNull(vb), 0, 1)
                        Else
                            c = WhereClause.CompareValues(va, vb).Value
                        End If
                        If Not Ascending(names(k)) Then c = -c
                        If c <> 0 Then Return c
                    Next
                    Return 0
                End Function
            ' a stable sort keeps the table order among equal keys
            m_rows = rows.Select(Function(x, i) Tuple.Create(x, i)).OrderBy(Function(t) t, Comparer(Of Tuple(Of IRow, Integer)).Create(
                Function(p, q)
                    Dim c As Integer = comparison(p.Item1, q.Item1)
                    Return If(c <> 0, c, p.Item2.CompareTo(q.Item2))
                End Function)).Select(Function(t) t.Item1).ToList()
        End Sub

        Public ReadOnly Property Rows() As ICursor Implements ITableSort.Rows
            Get
                If m_rows Is Nothing Then Throw New COMException("Sort has not been called.")
                Return New CursorClass(m_table.Fields, m_rows)
            End Get
        End Property
        Public ReadOnly Property IDs() As IEnumIDs Implements ITableSort.IDs
            Get
                If m_rows Is Nothing Then Throw New COMException("Sort has not been called.")
                Return New EnumIDsClass(m_rows.Select(Function(x) x.OID))
            End Get
        End Property
    End Class

    ''' <summary>Statistics of one numeric field over the rows of a cursor (NULLs left out;
    ''' StandardDeviation is the sample deviation).</summary>
    Public Class DataStatisticsClass
        Implements DataStatistics, IStatisticsResults
        Private m_field As String
        Private m_cursor As ICursor
        Private m_values As List(Of Double)

        Public Property Field() As String Implements IDataStatistics.Field
            Get
                Return m_field
            End Get
            Set(ByVal value As String)
                m_field = value : m_values = Nothing
            End Set
        End Property
        Public WriteOnly Property Cursor() As ICursor Implements IDataStatistics.Cursor
            Set(ByVal value As ICursor)
                m_cursor = value : m_values = Nothing
            End Set
        End Property
        Public ReadOnly Property Statistics() As IStatisticsResults Implements IDataStatistics.Statistics
            Get
                If m_values Is Nothing Then
                    Dim i As Integer = m_cursor.FindField(m_field)
                    If i < 0 Then Throw New COMException("Field not found: " & m_field)
                    m_values = New List(Of Double)
                    Dim r As IRow = m_cursor.NextRow()
                    While r IsNot Nothing
                        If Not IsDBNull(r.Value(i)) Then m_values.Add(Convert.ToDouble(r.Value(i), CultureInfo.InvariantCulture))
                        r = m_cursor.NextRow()
                    End While
                End If
                Return Me
            End Get
        End Property
        Public ReadOnly Property Count() As Integer Implements IStatisticsResults.Count
            Get
                Return m_values.Count
            End Get
        End Property
        Public ReadOnly Property Maximum() As Double Implements IStatisticsResults.Maximum
            Get
                Return If(m_values.Count = 0, 0, m_values.Max())
            End Get
        End Property
        Public ReadOnly Property Minimum() As Double Implements IStatisticsResults.Minimum
            Get
                Return If(m_values.Count = 0, 0, m_values.Min())
            End Get
        End Property
        Public ReadOnly Property Mean() As Double Implements IStatisticsResults.Mean
            Get
                Return If(m_values.Count = 0, 0, m_values.Average())
            End Get
        End Property
        Public ReadOnly Property StandardDeviation() As Double Implements IStatisticsResults.StandardDeviation
            Get
                If m_values.Count < 2 Then Return 0
                Dim m As Double = Mean
                Return Math.Sqrt(m_values.Sum(Function(v) (v - m) * (v - m)) / (m_values.Count - 1))
            End Get
        End Property
        Public ReadOnly Property Sum() As Double Implements IStatisticsResults.Sum
            Get
                Return m_values.Sum()
            End Get
        End Property
    End Class

    ''' <summary>A query over one table of the workspace: SubFields ("*" or expressions separated by
    ''' commas) of the rows WhereClause selects.</summary>
    Public Class QueryDefClass
        Implements IQueryDef
        Private ReadOnly m_ws As WorkspaceClass
        Private m_subFields As String = "*"
        Private m_tables As String = ""
        Private m_where As String = ""

        Friend Sub New(ByVal ws As WorkspaceClass)
            m_ws = ws
        End Sub
        Public Property SubFields() As String Implements IQueryDef.SubFields
            Get
                Return m_subFields
            End Get
            Set(ByVal value As String)
                m_subFields = value
            End Set
        End Property
        Public Property Tables() As String Implements IQueryDef.Tables
            Get
                Return m_tables
            End Get
            Set(ByVal value As String)
                m_tables = value
            End Set
        End Property
        Public Property WhereClause() As String Implements IQueryDef.WhereClause
            Get
                Return m_where
            End Get
            Set(ByVal value As String)
                m_where = If(value, "")
            End Set
        End Property

        Private Shared Function SplitList(ByVal s As String) As List(Of String)
            Dim parts As New List(Of String), depth As Integer = 0, quoted As Boolean = False, start As Integer = 0
            For i As Integer = 0 To s.Length - 1
                Select Case s(i)
                    Case "'"c : quoted = Not quoted
                    Case "("c : If Not quoted Then depth += 1
                    Case ")"c : If Not quoted Then depth -= 1
                    Case ","c
                        If Not quoted AndAlso depth = 0 Then parts.Add(s.Substring(start, i - start).Trim()) : start = i + 1
                End Select
            Next
            parts.Add(s.Substring(start).Trim())
            Return parts
        End Function

        Public Function Evaluate() As ICursor Implements IQueryDef.Evaluate
            Dim names As List(Of String) = SplitList(m_tables)
            ' ArcObjects lets Tables list several tables, joined by the WhereClause. This stub
            ' accepts exactly one table and throws a COMException otherwise, so any query that
            ' relies on a join fails here.
            If names.Count <> 1 Then Throw New COMException("A query definition over several tables is not supported: " & m_tables)
            Dim t As TableClass = m_ws.OpenClass(names(0))
            Dim filter As New QueryFilterClass With {.WhereClause = m_where}
            Dim rows As List(Of DataRow) = t.Matching(filter).Select(Function(o) t.FindDataRow(o)).ToList()
            If m_subFields.Trim() = "*" Then Return New CursorClass(t, rows.Select(Function(r) CInt(r(t.OIDColumn))))
            Dim exprs As List(Of String) = SplitList(m_subFields)
            Dim evals As List(Of WhereClause) = exprs.Select(Function(x) Global.ESRI.ArcGIS.Geodatabase.WhereClause.Expression(x, t.Data)).ToList()
            Dim values As List(Of Object()) = rows.Select(Function(r) evals.Select(Function(e) e.Evaluate(r)).ToArray()).ToList()
            Dim fields As New List(Of IField)
            For k As Integer = 0 To exprs.Count - 1
                Dim i As Integer = t.FindField(exprs(k))
                If i >= 0 Then
                    fields.Add(t.Fields.Field(i))
                Else
                    Dim sample As Object = values.Select(Function(v) v(k)).FirstOrDefault(Function(v) Not IsDBNull(v))
                    Dim ft As esriFieldType = esriFieldType.esriFieldTypeString
                    If TypeOf sample Is Integer Then ft = esriFieldType.esriFieldTypeInteger
                    If TypeOf sample Is Double Then ft = esriFieldType.esriFieldTypeDouble
                    If TypeOf sample Is Date Then ft = esriFieldType.esriFieldTypeDate
                    fields.Add(New FieldClass(exprs(k), ft))
                End If
            Next
            Dim fs As New FieldsClass(fields)
            Return New CursorClass(fs, values.Select(Function(v) CType(New ValueRowClass(fs, v), IRow)))
        End Function
    End Class

End Namespace
