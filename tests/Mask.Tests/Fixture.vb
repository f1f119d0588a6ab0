Imports System.IO
Imports Welvoto.Topoforms.Engine.API

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>An in-memory 006 table (no adapter) whose transactions go to the editing connection;
''' with RefuseDelete it refuses deletions as a database does for a row other rows refer to.</summary>
Public Class ConnectedTable
    Inherits Table
    ''' <summary>
    ''' Shared by every ConnectedTable. Load replaces it with a new LoggingConnection, so the Log a
    ''' test checks holds only that test's transactions.
    ''' </summary>
    Public Shared Connection As New LoggingConnection With {.IsEditing = True}
    ''' <summary>
    ''' Shared switch. Tests that set it reset it in a Finally block, so later tests can delete
    ''' normally.
    ''' </summary>
    Public Shared RefuseDelete As Boolean
    ''' <summary>
    ''' When RefuseDelete is set, the batch is judged by its first row only: if that row is deleted,
    ''' the update throws the constraint error a database would raise. Every other batch goes to the
    ''' in-memory base update.
    ''' </summary>
    Protected Overrides Function Update(ByVal rows() As IRow) As Integer
        If RefuseDelete AndAlso CType(rows(0), DataRow).RowState = DataRowState.Deleted Then Throw New InvalidConstraintException("FK_CHILD_PARENT")
        Return MyBase.Update(rows)
    End Function
    ''' <summary>
    ''' Points transactions at the shared logging connection, which records them in its Log.
    ''' </summary>
    Public Overrides ReadOnly Property TransactionConnection As IConnection
        Get
            Return Connection
        End Get
    End Property
End Class

''' <summary>One configuration file: shared defaults, the workspace (PARENT cities and their CHILD
''' districts) and the form collection whose XML the test gives; loaded as the program loads it.</summary>
Public Module Fixture
    ''' <summary>
    ''' Attribute prefixes that end with a space, so class_name can follow directly when they are
    ''' concatenated.
    ''' </summary>
    Public Const Mask As String = "assembly_name=""WelvotoTopoformsEngineMask"" "
    Public Const Ctl As String = "assembly_name=""WelvotoTopoformsEngineControl"" "
    Private Const Data As String = "assembly_name=""WelvotoTopoformsEngineData"" "
    Private Const Bind As String = "assembly_name=""WelvotoTopoformsEngineBinding"" "

    ''' <summary>
    ''' The &lt;d&gt; element that other nodes reach through default="#/root/d/...". It supplies the
    ''' classes for tables (ConnectedTable from this test assembly), columns, relations with
    ''' constraints, hashtables and lists, binders, binding classes, text fields, managers and
    ''' created controls.
    ''' </summary>
    Private Function Defaults() As String
        Return "<d><table assembly_name=""Mask.Tests"" class_name=""MaskTests.ConnectedTable"" row_assembly_name=""WelvotoTopoformsEngineData"" row_class_name=""Welvoto.Topoforms.Engine.Data.Row"" commands_node=""#/root/d/commands""/>" &
            "<col " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Column""/><commands assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable""/>" &
            "<rel " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Relation"" create_constraints=""true""/>" &
            "<hash assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable""/>" &
            "<list assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList""/>" &
            "<receivers " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.DataReceiverCollection""/>" &
            "<binder " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Control.Binder""/>" &
            "<cls " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Class.Class"" binding_type_assembly_name=""WelvotoTopoformsEngineBinding"" binding_type_class_name=""Welvoto.Topoforms.Engine.Binding.Type.Object""/>" &
            "<field " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Info.Field"" property_name=""Text"" property_change_event=""TextChanged""/>" &
            "<manager " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Manager""/>" &
            "<binded " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Binding.Class.BindedControl""/></d>"
    End Function

    ''' <summary>
    ''' Two tables, PARENT (ID key, NAME, CODE, POP) and CHILD (CID key, PID, CODE), joined by
    ''' relation PC from PARENT.ID to CHILD.PID. Its defaults come from &lt;d&gt;, so the main file
    ''' must hold both.
    ''' </summary>
    Private Function WorkspaceXml() As String
        Return "<workspace " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Workspace"" dataset_node=""dataset"">" &
            "<dataset " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Dataset"" tables_node=""tables"" relations_node=""relations""><tables>" &
            "<PARENT name=""PARENT"" columns_node=""columns"" default=""#/root/d/table""><columns>" &
            "<ID type=""System.Int32"" key=""true"" default=""#/root/d/col""/><NAME type=""System.String"" default=""#/root/d/col""/>" &
            "<CODE type=""System.String"" default=""#/root/d/col""/><POP type=""System.Int32"" default=""#/root/d/col""/></columns></PARENT>" &
            "<CHILD name=""CHILD"" columns_node=""columns"" default=""#/root/d/table""><columns>" &
            "<CID type=""System.Int32"" key=""true"" default=""#/root/d/col""/><PID type=""System.Int32"" default=""#/root/d/col""/>" &
            "<CODE type=""System.String"" default=""#/root/d/col""/></columns></CHILD></tables>" &
            "<relations><PC name=""PC"" parent_table=""PARENT"" parent_columns=""ID"" child_table=""CHILD"" child_columns=""PID"" default=""#/root/d/rel""/></relations></dataset></workspace>"
    End Function

    ''' <summary>A binder showing a column of the bound row in the control's Text; named "form.control"
    ''' when the form is given (a finder reaches its criteria's binders under that name).</summary>
    Public Function FieldBinder(ByVal control As String, ByVal column As String, Optional ByVal form As String = Nothing) As String
        ' For example, FieldBinder("txtPop", "POP", "adv") gives <txtPop name="txtPop"
        ' identifier="adv.txtPop" ...> bound to column POP. Without form, no identifier attribute
        ' is written.
        Return "<" & control & " name=""" & control & """" & If(form Is Nothing, "", " identifier=""" & form & "." & control & """") & " default=""#/root/d/binder"" binding_classes_node=""c""><c default=""#/root/d/list"">" &
            "<cls default=""#/root/d/cls"" binding_info_node=""i""><i default=""#/root/d/field"" binding_field_name=""" & column & """/></cls></c></" & control & ">"
    End Function

    ''' <summary>A binder that creates the control from its own XML (BindedControl) and binds rows to it.</summary>
    Public Function ControlBinder(ByVal control As String, ByVal controlXml As String, Optional ByVal more As String = "") As String
        ' controlXml goes inside the BindedControl's "control" node. more is appended after it as
        ' further binding classes of the same binder.
        Return "<" & control & " name=""" & control & """ default=""#/root/d/binder"" binding_classes_node=""c""><c default=""#/root/d/list"">" &
            "<b default=""#/root/d/binded"" binded_control_node=""control"">" & controlXml & "</b>" & more & "</c></" & control & ">"
    End Function

    ''' <summary>A control created by the form: class of 005 and its properties.</summary>
    Public Function Element(ByVal name As String, ByVal className As String, Optional ByVal props As String = "", Optional ByVal children As String = Nothing) As String
        ' When children is given, the control also gets an elements node. For example, pnlChild
        ' holds txtChild, which is why Find searches nested controls.
        Return "<" & name & " " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control." & className & """ properties_node=""p""" &
            If(children Is Nothing, "", " elements_node=""e""") & "><p><Name value=""" & name & """/>" & props & "</p>" &
            If(children Is Nothing, "", "<e>" & children & "</e>") & "</" & name & ">"
    End Function

    ''' <summary>A form of the collection: its controls and the binders of its binding manager.</summary>
    Public Function Form(ByVal identifier As String, ByVal className As String, ByVal attributes As String, ByVal elements As String, ByVal binders As String, Optional ByVal table As String = "PARENT", Optional ByVal binderCollection As String = "hash") As String
        ' The form is bound to table PARENT unless table says otherwise. binderCollection names
        ' the <d> entry used for the manager's control binders. The form's caption is its
        ' identifier.
        Return "<" & identifier & " identifier=""" & identifier & """ " & Mask & "class_name=""Welvoto.Topoforms.Engine.Mask." & className & """ managed_table_name=""" & table & """ " &
            "row_class_name=""Welvoto.Topoforms.Engine.Data.Row"" form_ref_node=""form"" binder_ref_node=""binder"" " & attributes & ">" &
            "<form properties_node=""p"" elements_node=""e""><p><Text value=""" & identifier & """/><FormBorderStyle value=""Sizable""/></p><e>" & elements & "</e></form>" &
            "<binder binding_manager_node=""m""><m default=""#/root/d/manager"" control_binders_node=""b""><b default=""#/root/d/" & binderCollection & """>" & binders & "</b></m></binder></" & identifier & ">"
    End Function

    ''' <summary>The record form "city" on PARENT: name and code boxes, OK and Cancel buttons sending to the form.</summary>
    Public Function CityForm(Optional ByVal identifier As String = "city", Optional ByVal attributes As String = "start_master_transaction=""true""") As String
        ' The DataSender's receiver is the form's own identifier, so both OK and Cancel send to
        ' the form they sit on.
        Dim sender As String = "<control data_sender_node=""s""><s " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.DataSender""><r receiver_identifier=""" & identifier & """/></s></control>"
        Return Form(identifier, "FormClass", attributes,
            Element("txtName", "TextBox", "<Top value=""10""/>") & Element("txtCode", "TextBox", "<Top value=""40""/>") &
            Element("btnOK", "Button", "<Top value=""70""/><Text value=""OK""/><Behaviour value=""OK""/>") &
            Element("btnCancel", "Button", "<Top value=""100""/><Text value=""Annuler""/><Behaviour value=""Cancel""/>"),
            FieldBinder("txtName", "NAME") & FieldBinder("txtCode", "CODE") & ControlBinder("btnOK", sender) & ControlBinder("btnCancel", sender))
    End Function

    ''' <summary>The result list of a finder: one column with the city name.</summary>
    Public Function ResultList() As String
        ' A ListView binder with one column, "Nom", and one item class for Row whose item text is
        ' bound to NAME. That NAME text is what Listed reads back.
        Return ControlBinder("lvwFound", "<control column_headers_node=""cols"" list_item_classes_node=""lic"">" &
            "<cols " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.ColumnHeaders""><c1 " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.ColumnHeader"" text=""Nom"" width=""150""/></cols>" &
            "<lic " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.ListItemClasses""><row " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.ListItemClass"" row_class_name=""Welvoto.Topoforms.Engine.Data.Row"" " &
            "item_assembly_name=""WelvotoTopoformsEngineControl"" item_class_name=""Welvoto.Topoforms.Engine.Control.ListView.ListItem"" binding_classes_node=""bc"" sub_list_item_classes_node=""subs"">" &
            "<subs " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.SubListItemClasses""/>" &
            "<bc default=""#/root/d/list""><cls default=""#/root/d/cls"" binding_info_node=""i""><i default=""#/root/d/field"" binding_field_name=""NAME""/></cls></bc></row></lic></control>")
    End Function

    ''' <summary>
    ''' The control names here must match those given in Names.
    ''' </summary>
    Public Function ResultControls() As String
        Return Element("btnFind", "Button", "<Top value=""40""/><Text value=""Chercher""/>") & Element("btnClear", "Button", "<Top value=""40""/><Left value=""90""/><Text value=""Effacer""/>") &
            Element("lblFound", "Label", "<Top value=""70""/><Width value=""200""/>") & Element("lvwFound", "ListView.ListView", "<Top value=""100""/><View value=""Details""/><Height value=""120""/>")
    End Function

    ''' <summary>
    ''' Tells a finder form which of its controls searches, clears, lists and counts.
    ''' </summary>
    Public Const Names As String = "search_control_name=""btnFind"" clear_control_name=""btnClear"" list_control_name=""lvwFound"" label_control_name=""lblFound"" "

    ''' <summary>
    ''' Set by Load on every call, so each holds the configuration loaded most recently.
    ''' </summary>
    Public Ws As IWorkspace
    Public Folder As String

    ''' <summary>Writes the configuration (defaults, workspace, the collection element) as main.xml in a
    ''' new folder, with further files beside it, creates the workspace with cities Bern, Bern Bümpliz,
    ''' Aarau (districts of Bern: 10, 11) and returns the collection element.</summary>
    Public Function Load(ByVal collection As String, ParamArray files() As String) As XmlElement
        ' App's state is shared, and tests run one after another, so each Load resets the form
        ' status, the changed flag and the parent form left by earlier tests.
        App.Initialize("Mask.Tests", Path.Combine(Path.GetTempPath(), "mask-tests.log"))
        App.CurrentFormStatus = App.enumFormStatus.Other
        App.CurrentDataChangedState = False
        App.ParentForm = Nothing
        ConnectedTable.Connection = New LoggingConnection With {.IsEditing = True}
        ' A new folder per call, named by a GUID in "N" format, so extra files from one test never
        ' appear beside another test's main.xml.
        Folder = Path.Combine(Path.GetTempPath(), "mask-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        ' files holds name and content pairs, for example ("more_cfg.xml", "<root .../>"). An odd
        ' count would index past the end.
        For i As Integer = 0 To files.Length - 1 Step 2
            System.IO.File.WriteAllText(Path.Combine(Folder, files(i)), files(i + 1))
        Next
        Dim file As String = Path.Combine(Folder, "main.xml")
        ' The collection element is written last, so the LastChild returned below is it.
        System.IO.File.WriteAllText(file, "<root>" & Defaults() & WorkspaceXml() & collection & "</root>")
        Dim doc As New XmlLineInfoDocument(file)
        doc.Load(file)
        Dim w As New Workspace
        App.ShowErrorMessage = False   ' optional nodes (adapter_node...) are traced, not thrown
        ' The Finally block puts error messages back on even when Create throws.
        Try
            w.Create(Nothing, doc.DocumentElement("workspace"))
        Finally
            App.ShowErrorMessage = True
        End Try
        Ws = w
        Dim ds = Ws.Dataset()
        ' Sample data: Bern (1, BE, 130000), Bern Bümpliz (2, BE, 20000) and Aarau (3, AG, 21000),
        ' plus Bern's districts Lorraine (10) and Matte (11).
        AddRow(ds("PARENT"), "ID", 1, "NAME", "Bern", "CODE", "BE", "POP", 130000)
        AddRow(ds("PARENT"), "ID", 2, "NAME", "Bern Bümpliz", "CODE", "BE", "POP", 20000)
        AddRow(ds("PARENT"), "ID", 3, "NAME", "Aarau", "CODE", "AG", "POP", 21000)
        AddRow(ds("CHILD"), "CID", 10, "PID", 1, "CODE", "Lorraine")
        AddRow(ds("CHILD"), "CID", 11, "PID", 1, "CODE", "Matte")
        ' Each added row is updated, PARENT rows before CHILD rows.
        For Each t As String In {"PARENT", "CHILD"}
            For Each r As IRow In ds(t).Select()
                r.Update()
            Next
        Next
        ' The element passed in as collection, which the caller then hands to Collection.
        Return CType(doc.DocumentElement.LastChild, XmlElement)
    End Function

    ''' <summary>
    ''' Values come in name and value pairs, for example ("ID", 1, "NAME", "Bern"). The row is
    ''' returned without being updated.
    ''' </summary>
    Public Function AddRow(ByVal table As ITable, ByVal ParamArray values() As Object) As IRow
        Dim row As IRow = table.AddNewRow()
        For i As Integer = 0 To values.Length - 1 Step 2
            row(CStr(values(i))) = values(i + 1)
        Next
        Return row
    End Function

    Public Function City(ByVal id As Integer) As IRow
        ' Indexing (0) throws when no PARENT row has this ID.
        Return Ws.Dataset()("PARENT").Select("ID = " & id)(0)
    End Function

    ''' <summary>Creates the collection the element names (assembly_name/class_name), as the extension does.</summary>
    Public Function Collection(ByVal element As XmlElement) As Welvoto.Topoforms.Engine.Binding.IDataReceiver
        ' The instance is created from the element's own assembly_name and class_name, then built
        ' from that element with a host form carrying the loaded workspace.
        Dim c = CType(New XML(element).CreateInstance(), Welvoto.Topoforms.Engine.Binding.IDataReceiver)
        c.Create(New HostForm With {.Ws = Ws, .Name = "host"}, element)
        Return c
    End Function

    Public Function Receiver(ByVal identifier As String) As Object
        Return Welvoto.Topoforms.Engine.Binding.DataReceiverCollection.DataReceiver(identifier)
    End Function

    Public Function Find(ByVal parent As System.Windows.Forms.Control, ByVal name As String) As System.Windows.Forms.Control
        ' True searches nested controls too. Indexing (0) throws when no control has the name.
        Return parent.Controls.Find(name, True)(0)
    End Function

    Public Function Listed(ByVal list As System.Windows.Forms.Control) As String
        ' Item texts are sorted with the default string comparer and joined by commas. An empty
        ' list gives "".
        Return String.Join(",", CType(list, System.Windows.Forms.ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(s) s))
    End Function

    ''' <summary>Calls a non-public method of the form, as its event handler does for a user action.</summary>
    Public Sub Invoke(ByVal target As Object, ByVal method As String, ParamArray args() As Object)
        ' Walks from the runtime type up through its base types. DeclaredOnly makes each level
        ' look only at its own methods, which also reaches private methods of base classes. The
        ' first method found with the name is invoked. If none is found, MissingMethodException is
        ' thrown.
        Dim t As Type = target.GetType()
        While t IsNot Nothing
            Dim m = t.GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly)
            If m IsNot Nothing Then m.Invoke(target, args) : Return
            t = t.BaseType
        End While
        Throw New MissingMethodException(method)
    End Sub
End Module
