Imports Microsoft.Win32
Imports Welvoto.Topoforms.Engine.API

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A TopoForms workspace folder (thematic T) in a fresh temporary root named by the registry,
''' an in-memory table DOC (006, no adapter) with rows 1 "Bern" (file a.txt) and 2 "Neuchâtel" (no file),
''' buttons bound to rows through a 002 Binder, and xdg-open replaced on PATH by a script that notes
''' the file it is asked to open.</summary>
Public Module Fixture
    Private Const Data As String = "assembly_name=""WelvotoTopoformsEngineData"" "
    Public Root As String
    Private ReadOnly Opener As String = Path.Combine(Path.GetTempPath(), "document-tests-opener-" & Guid.NewGuid().ToString("N"))

    Sub New()
        Directory.CreateDirectory(Opener)
        File.WriteAllText(Path.Combine(Opener, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Opener & "/opened.txt""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(Opener, "xdg-open")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Opener & ":" & Environment.GetEnvironmentVariable("PATH"))
        ' A machine registry of its own (Mono's file registry), so that test runs of other assemblies
        ' at the same time do not move the workspace path.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Opener, "registry"))
    End Sub

    ''' <summary>The file xdg-open is asked to open while the action runs (Nothing when none within 10 s).</summary>
    Public Function Opened(ByVal action As Action) As String
        Dim log As String = Path.Combine(Opener, "opened.txt")
        Dim count = Function() If(File.Exists(log), File.ReadAllLines(log).Length, 0)
        Dim before As Integer = count()
        action()
        For i As Integer = 1 To 100
            If count() > before Then Return File.ReadAllLines(log).Last()
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    Public Function Load(ByVal xmlText As String) As XmlElement
        Dim file As String = Path.Combine(Root, "cfg-" & Guid.NewGuid().ToString("N") & ".xml")
        System.IO.File.WriteAllText(file, xmlText)
        Dim doc As New XmlLineInfoDocument(file)
        doc.Load(file)
        Return doc.DocumentElement
    End Function

    ''' <summary>A host form on a fresh root and workspace; the user's answers are recorded in user.</summary>
    Public Function NewHost(ByVal user As Answers) As HostForm
        Root = Path.Combine(Path.GetTempPath(), "document-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Root, "Thematics/T/Aide"))
        Directory.CreateDirectory(Path.Combine(Root, "docs"))
        Using k = Registry.LocalMachine.CreateSubKey("Software\Welvoto\TopoForms\Version " & App.GetTopoFormsVersion() & "\Application")
            k.SetValue("Path", Root)
        End Using
        App.Initialize("Document.Tests", Path.Combine(Root, "test.log"))
        App.ThematicName = "T"
        App.DocumentPath = Path.Combine(Root, "docs")
        App.InfoMsgBox = user
        App.CurrentFormStatus = App.enumFormStatus.Other
        App.ShowErrorMessage = False        ' optional references stay optional, as in the engine's own loading
        Dim ws As New Workspace
        ws.Create(Nothing, Load("<root><d>" &
            "<table " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Table"" row_assembly_name=""WelvotoTopoformsEngineData"" row_class_name=""Welvoto.Topoforms.Engine.Data.Row"" commands_node=""#/root/d/commands""/>" &
            "<col " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Column""/><commands assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable""/></d>" &
            "<workspace " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Workspace"" dataset_node=""dataset"">" &
            "<dataset " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Dataset"" tables_node=""tables"" relations_node=""relations""><tables>" &
            "<DOC name=""DOC"" columns_node=""columns"" default=""#/root/d/table""><columns>" &
            "<ID type=""System.Int32"" key=""true"" save_excel=""true"" description=""No"" default=""#/root/d/col""/>" &
            "<NAME type=""System.String"" save_excel=""true"" description=""Nom"" default=""#/root/d/col""/>" &
            "<FILE type=""System.String"" default=""#/root/d/col""/>" &
            "<DAY type=""System.DateTime"" save_excel=""true"" description=""Date"" default=""#/root/d/col""/>" &
            "</columns></DOC></tables><relations/></dataset></workspace></root>")("workspace"))
        App.ShowErrorMessage = True
        Dim table As ITable = ws.Dataset()("DOC")
        For Each values As Object() In {New Object() {1, "Bern", "a.txt", #3/14/2024#}, New Object() {2, "Neuchâtel", DBNull.Value, DBNull.Value}}
            Dim row As IRow = table.AddNewRow()
            row("ID") = values(0) : row("NAME") = values(1) : row("FILE") = values(2) : row("DAY") = values(3)
            row.Update()
        Next
        Return New HostForm With {.Ws = ws, .Name = "host"}
    End Function

    Public Function Rows(ByVal host As HostForm, Optional ByVal filter As String = "") As IRow()
        Return CType(host.Ws.Dataset()("DOC"), DataTable).Select(filter, "ID").Cast(Of IRow)().ToArray()
    End Function

    ''' <summary>Places the button on the form and binds it to the rows through a 002 Binder named after it,
    ''' whose binding class is a BindedControl (the button's XML as binded_control_node), as the form engine does.</summary>
    Public Function Bound(Of T As System.Windows.Forms.Control)(ByVal host As HostForm, ByVal button As T, ByVal rows As IRow(), Optional ByVal buttonXml As String = "<control/>") As T
        button.Name = "btn" & host.Controls.Count
        host.Controls.Add(button)
        Dim binder As New Welvoto.Topoforms.Engine.Binding.Control.Binder
        binder.Create(host, Load("<root><binder name=""" & button.Name & """ binding_classes_node=""classes"">" &
            "<classes assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList"">" &
            "<ctl assembly_name=""WelvotoTopoformsEngineControl"" class_name=""Welvoto.Topoforms.Engine.Binding.Class.BindedControl"" binded_control_node=""control"">" &
            buttonXml & "</ctl></classes></binder></root>")("binder"))
        binder.BindData(rows)
        Return button
    End Function

    Public Function ControlRes(ByVal key As String) As String
        Return Welvoto.Topoforms.Engine.Control.modGlobal.ResMan.GetString(key)
    End Function
End Module
