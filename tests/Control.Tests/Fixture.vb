Imports System.IO
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.API

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>In-memory workspace (006 tables without adapter), a host form, and controls bound to rows
''' through a 002 Binder whose binding classes come from XML, as the form engine does.</summary>
Public Module Fixture
    ''' <summary>
    ''' Each fragment names the assembly that an XML node's class is loaded from. It ends with a
    ''' space so that class_name can follow it directly when the strings are joined.
    ''' </summary>
    Public Const Data As String = "assembly_name=""WelvotoTopoformsEngineData"" "
    Public Const Bind As String = "assembly_name=""WelvotoTopoformsEngineBinding"" "
    Public Const Ctl As String = "assembly_name=""WelvotoTopoformsEngineControl"" "

    Public Function WorkspaceXml() As String
        ' The shared defaults under d are referenced through "#/root/d/..." paths. PARENT is keyed
        ' on an Int32 ID. CHILD is keyed on a string CID, whose generator node g creates
        ' GUID-based IDs. Relation PC links PARENT.ID to CHILD.PID with constraints, and CODE is
        ' declared unique within PC.
        Return "<root><d>" &
            "<table " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Table"" row_assembly_name=""WelvotoTopoformsEngineData"" row_class_name=""Welvoto.Topoforms.Engine.Data.Row"" commands_node=""#/root/d/commands""/>" &
            "<col " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Column""/><commands assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable""/>" &
            "<rel " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Relation"" create_constraints=""true""/></d>" &
            "<workspace " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Workspace"" dataset_node=""dataset"">" &
            "<dataset " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Dataset"" tables_node=""tables"" relations_node=""relations""><tables>" &
            "<PARENT name=""PARENT"" columns_node=""columns"" default=""#/root/d/table""><columns>" &
            "<ID type=""System.Int32"" key=""true"" default=""#/root/d/col""/>" &
            "<NAME type=""System.String"" default=""#/root/d/col""/>" &
            "<FLAG type=""System.String"" default=""#/root/d/col""/>" &
            "<DAY type=""System.DateTime"" default=""#/root/d/col""/></columns></PARENT>" &
            "<CHILD name=""CHILD"" columns_node=""columns"" default=""#/root/d/table""><columns>" &
            "<CID type=""System.String"" key=""true"" default=""#/root/d/col"" value_generator_node=""g""><g " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.UniqueIDByGUID"" format=""N""/></CID>" &
            "<PID type=""System.Int32"" default=""#/root/d/col""/>" &
            "<CODE type=""System.String"" unique_in_relation=""PC"" default=""#/root/d/col""/>" &
            "<FLAG type=""System.String"" default=""#/root/d/col""/>" &
            "<DAY type=""System.DateTime"" default=""#/root/d/col""/></columns></CHILD>" &
            "</tables><relations><PC name=""PC"" parent_table=""PARENT"" parent_columns=""ID"" child_table=""CHILD"" child_columns=""PID"" default=""#/root/d/rel""/>" &
            "</relations></dataset></workspace></root>"
    End Function

    Private m_pDoc As XmlDocument

    ''' <summary>Loads a configuration text the way the engine loads its files (line-info document).</summary>
    Public Function Load(ByVal xmlText As String) As XmlElement
        ' Each call writes into a fresh directory named with a new GUID, so the fixed file name
        ' cfg.xml never clashes between loads.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "control-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "cfg.xml")
        System.IO.File.WriteAllText(file, xmlText)
        Dim doc As New XmlLineInfoDocument(file)
        doc.Load(file)
        Return doc.DocumentElement
    End Function

    ''' <summary>A host form on a fresh workspace whose PARENT holds rows 1 "Bern" and 2 "Aarau",
    ''' CHILD rows 10, 11 under 1.</summary>
    Public Function NewHost() As HostForm
        ' App state is global and is reset for every host. The assembly attribute turns off test
        ' parallelization, so hosts never share this state at the same time.
        App.Initialize("Control.Tests", Path.Combine(Path.GetTempPath(), "control-tests.log"))
        App.CurrentFormStatus = App.enumFormStatus.Other
        ' Answers takes the place of the message box, so the tests can read what was shown.
        App.InfoMsgBox = New Answers                      ' no user32 message box here
        Dim ws As New Workspace
        ' Error messages are switched off only while the workspace is created, and the Finally
        ' block turns them back on even if Create throws.
        App.ShowErrorMessage = False
        Try
            ' Load returns the root element, and the "workspace" indexer picks its child element,
            ' which is the node Create expects.
            ws.Create(Nothing, Load(WorkspaceXml())("workspace"))
        Finally
            App.ShowErrorMessage = True
        End Try
        Dim ds = ws.Dataset()
        ' Add takes pairs of column name and value. For example, "ID", 1, "NAME", "Bern" sets
        ' row("ID") to 1 and row("NAME") to "Bern".
        Add(ds("PARENT"), "ID", 1, "NAME", "Bern")
        Add(ds("PARENT"), "ID", 2, "NAME", "Aarau")
        Add(ds("CHILD"), "CID", "10", "PID", 1, "CODE", "A")
        Add(ds("CHILD"), "CID", "11", "PID", 1, "CODE", "B")
        ' Every row of both tables goes through Update, so each test starts from rows that have
        ' already been updated once, not just added.
        For Each t As String In {"PARENT", "CHILD"}
            For Each r As IRow In ds(t).Select()
                r.Update()
            Next
        Next
        ' Rows reads the workspace through Ws, so every later lookup uses this host's data.
        Return New HostForm With {.Ws = ws, .Name = "host"}
    End Function

    ''' <summary>
    ''' The values must come in pairs. An odd count makes the last name read values(i + 1) past the
    ''' end of the array.
    ''' </summary>
    Public Function Add(ByVal table As ITable, ByVal ParamArray values() As Object) As IRow
        Dim row As IRow = table.AddNewRow()
        For i As Integer = 0 To values.Length - 1 Step 2
            row(CStr(values(i))) = values(i + 1)
        Next
        Return row
    End Function

    ''' <summary>
    ''' An empty filter selects every row of the table, as the operator combo test does with PARENT.
    ''' </summary>
    Public Function Rows(ByVal host As HostForm, ByVal table As String, Optional ByVal filter As String = "") As IRow()
        Return host.Ws.Dataset()(table).Select(filter)
    End Function

    ''' <summary>Places the control on the form and binds it: a 002 Binder named after the control,
    ''' whose binding classes are a BindedControl (the control's own XML, as binded_control_node) and,
    ''' when a field is given, a plain binding class that shows the field in the property.</summary>
    Public Function BindControl(ByVal host As HostForm, ByVal control As System.Windows.Forms.Control, ByVal controlXml As String,
                                Optional ByVal field As String = Nothing, Optional ByVal prop As String = "Text",
                                Optional ByVal changeEvent As String = "TextChanged") As Welvoto.Topoforms.Engine.Binding.Control.Binder
        ' The control is placed on the form before the Binder is created on the host.
        host.Controls.Add(control)
        Dim fieldClass As String = ""
        ' The second binding class is added only when a field is given. Otherwise the binder holds
        ' just the BindedControl.
        If field IsNot Nothing Then
            fieldClass = "<field " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Class.Class"" binding_type_assembly_name=""WelvotoTopoformsEngineBinding"" binding_type_class_name=""Welvoto.Topoforms.Engine.Binding.Type.Object"" binding_info_node=""info"">" &
                "<info " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Info.Field"" binding_field_name=""" & field & """ property_name=""" & prop & """ property_change_event=""" & changeEvent & """/></field>"
        End If
        ' The binder takes the control's Name, so callers must set Name before calling.
        Dim xml As String = "<root><binder name=""" & control.Name & """ binding_classes_node=""classes"">" &
            "<classes assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList"">" &
            "<ctl " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Binding.Class.BindedControl"" binded_control_node=""control"">" & controlXml & "</ctl>" &
            fieldClass & "</classes></binder></root>"
        Dim binder As New Welvoto.Topoforms.Engine.Binding.Control.Binder
        binder.Create(host, Load(xml)("binder"))
        Return binder
    End Function

    ''' <summary>A text of the controls' string table.</summary>
    Public Function ControlRes(ByVal key As String) As String
        Return Welvoto.Topoforms.Engine.Control.modGlobal.ResMan.GetString(key)
    End Function

    ''' <summary>Calls a protected On... method, as the control does for a user action.</summary>
    Public Sub Raise(ByVal target As Object, ByVal method As String, ByVal e As Object)
        ' The method is looked up by the exact runtime type of e. For example, EventArgs.Empty
        ' matches OnValidated(EventArgs). An argument whose runtime type differs from the
        ' parameter type finds no method, and Invoke is then called on Nothing.
        target.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(target, {e})
    End Sub

    ''' <summary>A data sender node that routes to the receiver registered under the identifier.</summary>
    Public Function Sender(ByVal tag As String, ByVal receiverIdentifier As String) As String
        ' The inner r element names the identifier given to
        ' DataReceiverCollection.AddDataReceiver. For example, Sender("ds", "form") yields a ds
        ' node that routes to the receiver registered as "form".
        Return "<" & tag & " " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.DataSender""><r receiver_identifier=""" & receiverIdentifier & """/></" & tag & ">"
    End Function
End Module
