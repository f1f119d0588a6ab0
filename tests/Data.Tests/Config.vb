Imports System.IO
Imports Welvoto.Topoforms.Engine.API

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Builds a workspace from a small XML configuration through Workspace.Create.</summary>
Public Module Config
    ''' <summary>
    ''' The trailing space lets the next attribute follow directly when strings are concatenated.
    ''' </summary>
    Public Const Asm As String = "assembly_name=""WelvotoTopoformsEngineData"" "

    ''' <summary>PARENT 1-n CHILD with a cascading constraint. Tables have no adapter_node: created with
    ''' App.ShowErrorMessage off they get no data adapter and keep their rows in memory.</summary>
    Public Function Xml(Optional ByVal extraTables As String = "", Optional ByVal extraRelations As String = "", Optional ByVal childCols As String = "", Optional ByVal parentCols As String = "") As String
        Return "<root><d>" &
            "<table " & Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Table"" row_assembly_name=""WelvotoTopoformsEngineData"" row_class_name=""Welvoto.Topoforms.Engine.Data.Row"" commands_node=""#/root/d/commands""/>" &
            "<col " & Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Column""/><commands assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable""/>" &
            "<rel " & Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Relation"" create_constraints=""true""/></d>" &
            "<workspace " & Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Workspace"" dataset_node=""dataset"">" &
            "<dataset " & Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Dataset"" tables_node=""tables"" relations_node=""relations""><tables>" &
            "<PARENT name=""PARENT"" columns_node=""columns"" default=""#/root/d/table""><columns>" &
            "<ID type=""System.Int32"" key=""true"" default=""#/root/d/col""/>" &
            "<NAME type=""System.String"" mandatory=""true"" default=""#/root/d/col""/>" & parentCols & "</columns></PARENT>" &
            "<CHILD name=""CHILD"" columns_node=""columns"" default=""#/root/d/table""><columns>" &
            "<CID type=""System.Int32"" key=""true"" auto_increment=""true"" auto_increment_seed=""100"" auto_increment_step=""1"" default=""#/root/d/col""/>" &
            "<PID type=""System.Int32"" parent_must_exist=""true"" default=""#/root/d/col""/>" &
            "<CODE type=""System.String"" unique_in_relation=""PC"" default=""#/root/d/col""/>" & childCols &
            "</columns></CHILD>" & extraTables &
            "</tables><relations><PC name=""PC"" parent_table=""PARENT"" parent_columns=""ID"" child_table=""CHILD"" child_columns=""PID"" default=""#/root/d/rel""/>" &
            extraRelations & "</relations></dataset></workspace></root>"
    End Function

    ''' <summary>
    ''' Each call writes the XML into a new temp directory, loads it with line info, initialises App
    ''' with a shared log file and creates a fresh workspace; passing Nothing selects the default
    ''' Xml().
    ''' </summary>
    Public Function Open(Optional ByVal xmlText As String = Nothing) As Workspace
        Dim dir As String = Path.Combine(Path.GetTempPath(), "data-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "cfg.xml")
        System.IO.File.WriteAllText(file, If(xmlText, Xml()))
        Dim doc As New XmlLineInfoDocument(file)
        doc.Load(file)
        App.Initialize("Data.Tests", Path.Combine(Path.GetTempPath(), "data-tests.log"))
        Dim ws As New Workspace
        ' App settings are shared by every test in the process, which is why the assembly
        ' attribute runs tests one at a time. Error messages are off only during Create, and
        ' Finally turns them back on even if Create throws.
        App.ShowErrorMessage = False
        Try
            ' Create gets no parent and the workspace element found under the root.
            ws.Create(Nothing, doc.DocumentElement("workspace"))
        Finally
            App.ShowErrorMessage = True
        End Try
        Return ws
    End Function

    ''' <summary>A column element with a value generator of the given class and attributes.</summary>
    Public Function GenCol(ByVal name As String, ByVal type As String, ByVal generator As String, Optional ByVal attributes As String = "") As String
        ' The column points to its child g through value_generator_node. GenCol("DUE", "DateTime",
        ' "AddToDate", …) gives a System.DateTime column DUE whose generator class is
        ' Welvoto.Topoforms.Engine.Data.AddToDate, with attributes copied verbatim onto g.
        Return "<" & name & " type=""System." & type & """ default=""#/root/d/col"" value_generator_node=""g""><g " & Asm &
            "class_name=""Welvoto.Topoforms.Engine.Data." & generator & """ " & attributes & "/></" & name & ">"
    End Function

    ''' <summary>Adds a row through Table.AddNewRow and sets its values by name/value pairs.</summary>
    Public Function Add(ByVal table As ITable, ByVal ParamArray values() As Object) As IRow
        ' Names sit at even indexes and values at odd ones, so an odd count fails on its last
        ' name. The row is not updated here; callers run Update when generators or saving matter.
        Dim row As IRow = table.AddNewRow()
        For i As Integer = 0 To values.Length - 1 Step 2
            row(CStr(values(i))) = values(i + 1)
        Next
        Return row
    End Function
End Module
