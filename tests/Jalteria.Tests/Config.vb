Imports System.IO
Imports Welvoto.Topoforms.Engine.API

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>In-memory workspace (no data adapter) built from a small XML configuration through
''' Workspace.Create; JALTERIA generators are declared on its columns as the thematic does.</summary>
Public Module Config
    ''' <summary>
    ''' Shared attribute prefix; its trailing space lets it be followed directly by class_name.
    ''' </summary>
    Private Const Asm As String = "assembly_name=""WelvotoTopoformsEngineData"" "

    ''' <summary>A column with the JALTERIA value generator <paramref name="generator"/>.</summary>
    Public Function GenCol(ByVal name As String, ByVal type As String, ByVal generator As String, ByVal attributes As String) As String
        ' default points to the shared column template in <d>; the generator is the child element
        ' g named by value_generator_node, with its class in the Data namespace, and attributes is
        ' inserted as raw attribute text, so it must already be valid XML.
        Return "<" & name & " type=""System." & type & """ default=""#/root/d/col"" value_generator_node=""g""><g assembly_name=""WelvotoTopoforms"" " &
            "class_name=""Welvoto.Topoforms.Data." & generator & """ " & attributes & "/></" & name & ">"
    End Function

    Public Function Col(ByVal name As String, ByVal type As String, Optional ByVal key As Boolean = False) As String
        ' The type is prefixed with System., so Int32 becomes System.Int32, and key="true" is
        ' written only when key is set.
        Return "<" & name & " type=""System." & type & """" & If(key, " key=""true""", "") & " default=""#/root/d/col""/>"
    End Function

    Public Function Table(ByVal name As String, ByVal columns As String) As String
        ' The element and the table share the same name, and the column elements sit under
        ' <columns> as columns_node says.
        Return "<" & name & " name=""" & name & """ columns_node=""columns"" default=""#/root/d/table""><columns>" & columns & "</columns></" & name & ">"
    End Function

    Public Function Relation(ByVal name As String, ByVal parent As String, ByVal parentCol As String, ByVal child As String, ByVal childCol As String) As String
        ' Every relation uses the rel template, which has create_constraints="false".
        Return "<" & name & " name=""" & name & """ parent_table=""" & parent & """ parent_columns=""" & parentCol & """ child_table=""" & child &
            """ child_columns=""" & childCol & """ default=""#/root/d/rel""/>"
    End Function

    Public Function Open(ByVal tables As String, Optional ByVal relations As String = "") As IDataset
        ' The templates in <d> (table, col, commands, rel) are reached by the
        ' default="#/root/d/..." references; the workspace builds one dataset from the given
        ' tables and relations.
        Dim xmlText As String = "<root><d>" &
            "<table " & Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Table"" row_assembly_name=""WelvotoTopoformsEngineData"" row_class_name=""Welvoto.Topoforms.Engine.Data.Row"" commands_node=""#/root/d/commands""/>" &
            "<col " & Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Column""/><commands assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable""/>" &
            "<rel " & Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Relation"" create_constraints=""false""/></d>" &
            "<workspace " & Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Workspace"" dataset_node=""dataset"">" &
            "<dataset " & Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Dataset"" tables_node=""tables"" relations_node=""relations"">" &
            "<tables>" & tables & "</tables><relations>" & relations & "</relations></dataset></workspace></root>"
        ' A new directory per call, named with a 32-digit GUID, keeps each call's config and log
        ' files apart.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "jalteria-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "cfg.xml")
        System.IO.File.WriteAllText(file, xmlText)
        Dim doc As New XmlLineInfoDocument(file)
        doc.Load(file)
        ' App is initialised on every call, with its log file in that call's directory.
        App.Initialize("Jalteria.Tests", Path.Combine(dir, "jalteria-tests.log"))
        Dim ws As New Workspace
        ' Error message boxes are turned off only while Create runs, and Finally turns them back
        ' on even when Create throws.
        App.ShowErrorMessage = False
        Try
            ws.Create(Nothing, doc.DocumentElement("workspace"))
        Finally
            App.ShowErrorMessage = True
        End Try
        ' The caller indexes the returned dataset by table name, as in ds("OBS").
        Return ws.Dataset("")
    End Function

    ''' <summary>Adds a row through Table.AddNewRow and sets its values by name/value pairs.</summary>
    Public Function Add(ByVal table As ITable, ByVal ParamArray values() As Object) As IRow
        ' values alternates column name and value, for example Add(t, "ID", 1, "D", d) sets two
        ' columns; an odd count makes values(i + 1) go past the end of the array.
        Dim row As IRow = table.AddNewRow()
        For i As Integer = 0 To values.Length - 1 Step 2
            row(CStr(values(i))) = values(i + 1)
        Next
        Return row
    End Function
End Module
