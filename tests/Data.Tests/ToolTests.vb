Imports Welvoto.Topoforms.Engine.Tool

''' <summary>Tools created from XML with a table as parent: QueryTable, RelationInterpretor, LookupTable; and RowEnum.</summary>
Public Class ToolTests
    ''' <summary>
    ''' Fragment of XML attributes that ends inside an open class_name value; callers append the
    ''' tool's class name and a closing quote, e.g. Asm &amp; "QueryTable""" gives
    ''' class_name="...Tool.QueryTable".
    ''' </summary>
    Private Const Asm As String = "assembly_name=""WelvotoTopoformsEngineData"" class_name=""Welvoto.Topoforms.Engine.Tool."

    ''' <summary>
    ''' Parses the XML, lets the XML wrapper build an instance of the class named on the document
    ''' element, then calls Create with the parent table and that same element so the tool reads its
    ''' own attributes. Create must follow CreateInstance, and the final cast fails if the class
    ''' does not implement T.
    ''' </summary>
    Private Shared Function Tool(Of T)(ByVal parent As ITable, ByVal xml As String) As T
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Dim o As IObject = New Welvoto.Topoforms.Engine.API.XML(doc.DocumentElement).CreateInstance()
        o.Create(CType(parent, IObject), doc.DocumentElement)
        Return CType(o, T)
    End Function

    ''' <summary>
    ''' Joins the CODE values in array order, so an assertion checks the order of the rows as well
    ''' as their content; an empty array gives "".
    ''' </summary>
    Private Shared Function Codes(ByVal rows As IRow()) As String
        Return String.Join(",", rows.Select(Function(r) CStr(r("CODE"))))
    End Function

    ''' <summary>
    ''' Builds a new dataset on each call, so tests share no rows. Parents 1 to 3 are named P1 to
    ''' P3. Children 10 to 12 belong to parent 1 and are added with codes A, C, B, out of sorted
    ''' order. Child 13 belongs to parent 2. Parent 3 has no child, which the auto_create and
    ''' RowEnum tests rely on.
    ''' </summary>
    Private Shared Function Filled() As IDataset
        Dim ds = Config.Open().Dataset()
        For i = 1 To 3
            Config.Add(ds("PARENT"), "ID", i, "NAME", "P" & i)
        Next
        Config.Add(ds("CHILD"), "CID", 10, "PID", 1, "CODE", "A")
        Config.Add(ds("CHILD"), "CID", 11, "PID", 1, "CODE", "C")
        Config.Add(ds("CHILD"), "CID", 12, "PID", 1, "CODE", "B")
        Config.Add(ds("CHILD"), "CID", 13, "PID", 2, "CODE", "A")
        Return ds
    End Function

    <Fact>
    Public Sub QueryTableFillsWhereClauseFromTheRowAndKeepsDistinct()
        Dim ds = Filled()
        Dim parent1 = ds("PARENT").Select("ID = 1")(0)
        ' For parent 1 the [ID] template in the where clause takes the row's ID, giving PID = 1,
        ' and CODE DESC turns the stored order A, C, B into C, B, A.
        Dim q = Tool(Of IRowRequest)(ds("PARENT"), "<q " & Asm & "QueryTable"" table_name=""CHILD"" query_node=""f""><f " & Asm & "QueryFilter"" where_clause=""PID = [ID]"" sort_order=""CODE DESC""/></q>")
        Assert.Equal("C,B,A", Codes(q.GetRows(parent1)))
        ' GetRow returns the first row of the same sorted result.
        Assert.Equal("C", q.GetRow(parent1)("CODE"))
        Assert.Equal("C,B,A", Codes(q.GetRows(parent1)))     ' the [ID] template is kept
        ' With no query_node nothing ties the query to the parent row, so all four CHILD rows are
        ' read; distinct on CODE merges the two A rows, leaving 3.
        Dim distinct = Tool(Of IRowRequest)(ds("PARENT"), "<q " & Asm & "QueryTable"" table_name=""CHILD"" column_distinct=""CODE""/>")
        Assert.Equal(3, distinct.GetRows(parent1).Length)
    End Sub

    <Fact>
    Public Sub RelationInterpretorFiltersSortsCreatesAndRelinks()
        Dim ds = Filled()
        Dim parent = Function(id As Integer) ds("PARENT").Select("ID = " & id)(0)
        ' Shared opening of a RelationInterpretor element, left open so each case appends its own
        ' attributes and "/>"; direction child makes GetRows follow relation PC from a PARENT row
        ' to its CHILD rows.
        Dim rel = "<r " & Asm & "RelationInterpretor"" relation_name=""PC"" direction=""child"" "
        ' The filter value names a column and a value separated by a pipe; of parent 1's children
        ' only the one with CODE B passes.
        Assert.Equal("B", Codes(Tool(Of IRowRequest)(ds("PARENT"), rel & "filter=""CODE|B""/>").GetRows(parent(1))))
        ' Descending by CODE gives C, B, A, and sort_keeplast returns only the last of them, A.
        Assert.Equal("A", Codes(Tool(Of IRowRequest)(ds("PARENT"), rel & "sort_order=""Descending"" sort_columnname=""CODE"" sort_keeplast=""true""/>").GetRows(parent(1))))
        Assert.Equal("A,B,C", Codes(Tool(Of IRowRequest)(ds("PARENT"), rel & "sort_order=""Ascending"" sort_columnname=""CODE""/>").GetRows(parent(1))))

        ' Parent 3 has no child, so with auto_create GetRows makes one linked to it and returns it
        ' as the only row.
        Dim auto = Tool(Of IRowRequest)(ds("PARENT"), rel & "auto_create=""true""/>")
        Dim created = auto.GetRows(parent(3)).Single()
        Assert.Equal(3, created("PID"))
        Assert.Equal(2, auto.CreateRow(parent(2))("PID"))
        ' UpdateRelation moves the new child under parent 2 by rewriting its PID.
        auto.UpdateRelation(parent(2), created)
        Assert.Equal(2, created("PID"))
        ' With direction parent on the CHILD table, GetRow goes from child 10 (PID 1) up to parent
        ' 1; Assert.Same shows it returns the dataset's own row object.
        Assert.Same(parent(1), Tool(Of IRowRequest)(ds("CHILD"), "<r " & Asm & "RelationInterpretor"" relation_name=""PC"" direction=""parent""/>").GetRow(ds("CHILD").Select("CID = 10")(0)))
    End Sub

    <Fact>
    Public Sub QueryTableKeepsABracketInASubstitutedValue()
        Dim ds = Filled()
        Dim named = Config.Add(ds("PARENT"), "ID", 4, "NAME", "P[ID]")
        ' The quoted [NAME] takes the row's name, so for row 4 the clause becomes NAME = 'P[ID]';
        ' the [ID] inside that value must not then be replaced.
        Dim q = Tool(Of IRowRequest)(ds("PARENT"), "<q " & Asm & "QueryTable"" table_name=""PARENT"" query_node=""f""><f " & Asm & "QueryFilter"" where_clause=""NAME = '[NAME]'""/></q>")
        Assert.Same(named, q.GetRow(named))                  ' not re-read as NAME = 'P4'
    End Sub

    <Fact>
    Public Sub RelationInterpretorLinksAChildToANewParent()
        Dim ds = Filled()
        Dim child = ds("CHILD").Select("CID = 13")(0)
        Dim parent3 = ds("PARENT").Select("ID = 3")(0)
        ' Seen from the CHILD side, UpdateRelation copies the new parent's ID into the child's
        ' PID; the parent row itself is left as it was.
        Tool(Of IRowRequest)(ds("CHILD"), "<r " & Asm & "RelationInterpretor"" relation_name=""PC"" direction=""parent""/>").UpdateRelation(child, parent3)
        Assert.Equal(3, child("PID"))
        Assert.Equal(3, parent3("ID"))
    End Sub

    <Fact>
    Public Sub LookupTableMapsBothWays()
        ' Entries map a source value to a replacement. The entry without a source, marked
        ' ignore_on_replace, answers for any unmatched source (7 gives "?"), and the @null@ source
        ' matches DBNull.
        Dim l = Tool(Of ILookupTable)(Config.Open().Dataset()("PARENT"), "<l " & Asm & "LookupTable""><e source=""1"" replace=""Oui""/><e source=""0"" replace=""Non""/>" &
                                      "<e replace=""?"" ignore_on_replace=""true""/><e source=""@null@"" replace=""-""/></l>")
        Assert.Equal("Oui", l.ReplaceValue(1))
        Assert.Equal("?", l.ReplaceValue(7))
        Assert.Equal("-", l.ReplaceValue(DBNull.Value))
        ' The reverse lookup matches "non" to "Non" regardless of case and returns its source as
        ' the string "0".
        Assert.Equal("0", l.SourceValue("non"))
        ' "-" maps back through the @null@ entry to DBNull.
        Assert.Equal(DBNull.Value, l.SourceValue("-"))
        ' A value with no matching replacement comes back unchanged.
        Assert.Equal("x", l.SourceValue("x"))
    End Sub

    <Fact>
    Public Sub RowEnumSharesValuesAndWritesAllRowsWhileAFormStatusIsSet()
        Dim ds = Filled()
        ' The RowEnum wraps parent 1's three children (codes A, C, B) and acts as a single IRow.
        Dim rows As IRow = New RowEnum(ds("CHILD").Select("PID = 1"))
        ' PID is 1 in all three rows, so that shared value is read.
        Assert.Equal(1, rows("PID"))
        ' CODE differs between the rows, so the read gives DBNull.
        Assert.Equal(DBNull.Value, rows("CODE"))
        rows("CODE") = "Z"                                   ' ignored: no form status
        Assert.Equal(DBNull.Value, rows("CODE"))
        ' Only while a form status such as IsSaving is set does a write reach the rows; Finally
        ' puts the status back even if the write throws.
        App.CurrentFormStatus = App.enumFormStatus.IsSaving
        Try
            rows("CODE") = "Z"
        Finally
            App.CurrentFormStatus = App.enumFormStatus.Other
        End Try
        ' The write went to all three rows, so CODE is now shared and reads as Z.
        Assert.Equal("Z", rows("CODE"))
        Assert.True(rows.Dirty)
        ' Update saves each wrapped row and clears Dirty.
        rows.Update()
        Assert.False(rows.Dirty)
        ' GetParentRows follows relation PC up to parent 1, named P1.
        Assert.Equal("P1", rows.GetParentRows("PC")(0)("NAME"))
    End Sub

    <Fact>
    Public Sub RowEnumSkipsARowWithoutChild()
        Dim ds = Filled()
        ' ID > 1 sorted by ID DESC yields parent 3, then parent 2; GetChildRow passes over parent
        ' 3 and returns child 13 of parent 2, whose CODE is A.
        Dim children As IRow = New RowEnum(ds("PARENT").Select("ID > 1", "ID DESC")).GetChildRow("PC")   ' parent 3 has none
        Assert.Equal("A", children("CODE"))
        Assert.True(children.Dirty)                          ' the child is not saved yet
    End Sub
End Class
