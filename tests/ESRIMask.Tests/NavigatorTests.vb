Imports Welvoto.Topoforms.Engine.Binding
Imports EData = Welvoto.Topoforms.Engine.Data
Imports C = Welvoto.Topoforms.Engine.Control

''' <summary>The navigator: a tree of the rows, the record form's panel moved into it, node click
''' showing the record, validation on node change, save (into the workspace file), undo and refresh of all rows, confirmation above
''' max_row_displayed.</summary>
Public Class NavigatorTests
    ''' <summary>
    ''' NodeClass builds one tree node class element whose tag is the level's name and whose
    ''' row_class_name picks the row type that nodes of that level wrap. Its binding classes node
    ''' always carries the default list reference, with the given bindings placed inside it. For
    ''' example, NodeClass("layer", "...RowEnum", "") gives an empty bc element, because the layer
    ''' level binds no field.
    ''' </summary>
    Private Shared Function NodeClass(ByVal tag As String, ByVal rowClass As String, ByVal bindings As String) As String
        Return "<" & tag & " " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.TreeView.TreeNodeClass"" row_class_name=""" & rowClass & """ " &
            "node_assembly_name=""WelvotoTopoformsEngineControl"" node_class_name=""Welvoto.Topoforms.Engine.Control.TreeView.TreeNode"" binding_classes_node=""bc"">" &
            "<bc default=""#/root/d/list"">" & bindings & "</bc></" & tag & ">"
    End Function

    Friend Shared Function Forms() As String
        ' The tree has two levels: a layer node, and under it one parcel node per row, with the
        ' NAME field bound. Node below depends on this shape: it reads the rows as the children of
        ' the first root node and matches them on the parcel names.
        Dim tree = "<control tree_node_classes_node=""nc""><nc " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.TreeView.TreeNodeClasses"">" &
            NodeClass("layer", "Welvoto.Topoforms.Engine.ESRI.Data.RowEnum", "") &
            NodeClass("parcel", EsriRow, "<cls default=""#/root/d/cls"" binding_info_node=""i""><i default=""#/root/d/field"" binding_field_name=""NAME""/></cls>") & "</nc></control>"
        ' the record's panel is bound by a manager of its own (a compartment) that stores its rows
        Dim record = "<pnlRecord name=""pnlRecord"" identifier=""parcel.pnlRecord"" default=""#/root/d/binder"" binding_classes_node=""c""><c default=""#/root/d/list"">" &
            "<cls default=""#/root/d/cls"" binding_type_class_name=""Welvoto.Topoforms.Engine.Binding.Type.Manager"" control_binders_node=""b""><b default=""#/root/d/receivers"">" &
            FieldBinder("txtName", "NAME", form:="parcel") & "</b></cls></c></pnlRecord>"
        ' The parcel form names nav as its navigator. The nav form takes the record form's panel,
        ' by its identifier parcel.pnlRecord, as child_control and pnlHost as parent_control,
        ' which is where the first test finds the moved panel. max_row_displayed is 2, one less
        ' than the three rows these tests bind, so every bind first raises the confirmation whose
        ' answer is set through User.Answer.
        Return Form("parcel", Mask, "Welvoto.Topoforms.Engine.Mask.FormClass", "navigator=""nav""",
                Element("pnlRecord", "Panel", "<Top value=""10""/><Height value=""40""/>", Element("txtName", "TextBox", "")), record) &
            Form("nav", EMask, "Welvoto.Topoforms.Engine.ESRI.Mask.NavigatorFormClass", "form=""parcel"" parent_control=""pnlHost"" child_control=""parcel.pnlRecord"" treeview=""tvRows"" max_row_displayed=""2""",
                Element("tvRows", "TreeView.TreeView", "<Width value=""150""/><Height value=""200""/>") & Element("pnlHost", "Panel", "<Left value=""160""/><Width value=""200""/><Height value=""60""/>"),
                ControlBinder("tvRows", tree))
    End Function

    ''' <summary>
    ''' Node picks, among the children of the tree's first root node, the one node whose text equals
    ''' text. Single throws when no node or several nodes match, so the row names used by the tests
    ''' must be unique.
    ''' </summary>
    Friend Shared Function Node(ByVal nav As Form, ByVal text As String) As C.TreeView.TreeNode
        Dim tree = CType(Find(nav, "tvRows"), TreeView)
        Return CType(tree.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = text), C.TreeView.TreeNode)
    End Function

    ''' <summary>A click on the node: before-select (validation), selection, after-select (record shown).</summary>
    Friend Shared Function Click(ByVal nav As Form, ByVal text As String) As Boolean
        Dim tree = CType(Find(nav, "tvRows"), TreeView)
        Dim item As TreeNode = Node(nav, text)
        ' The event arguments are built by hand, as for a mouse selection. The form's handlers are
        ' called through Invoke in the order a real click raises them, so the test drives
        ' validation and display without a mouse.
        Dim before As New TreeViewCancelEventArgs(item, False, TreeViewAction.ByMouse)
        Invoke(nav, "OnNodeBeforeSelect", tree, before)
        ' When before-select sets Cancel, for example because validation fails, the click stops at
        ' that point. The selection does not move, after-select is not raised, and Click returns
        ' False.
        If before.Cancel Then Return False
        ' The selection is set before after-select runs, so that handler already sees item as the
        ' tree's selected node.
        tree.SelectedNode = item
        Invoke(nav, "OnNodeAfterSelect", tree, New TreeViewEventArgs(item, TreeViewAction.ByMouse))
        Return True
    End Function

    <Fact>
    Public Sub NavigatorShowsEachRowAndValidatesOnNodeChange()
        Load(Forms())
        ' With validation on node change turned on, leaving a row whose mandatory name is empty is
        ' refused at before-select.
        App.ValidateOnNodeChange = True
        User.Answer = DialogResult.Yes                         ' 3 rows, more than max_row_displayed
        ' Binding the three rows raises the confirmation, which is answered Yes; that question is
        ' the single entry expected in User.Shown.
        CType(Receiver("parcel"), IDataReceiver).BindData(Parcels(), "")
        Assert.Single(User.Shown)
        Dim nav = CType(Receiver("nav"), Form)
        Assert.True(nav.Visible)
        Dim txtName = Find(nav, "txtName")
        Assert.Same(Find(nav, "pnlHost"), txtName.Parent.Parent) ' the record form's panel is moved in

        Assert.True(Click(nav, "Beta Sud"))
        Assert.Equal("Beta Sud", txtName.Text)
        txtName.Text = ""
        ' The refused change adds a second message to User.Shown, and the record shown stays on
        ' Beta Sud.
        Assert.False(Click(nav, "Alpha Nord"))                 ' the name is mandatory
        Assert.Equal(2, User.Shown.Count)
        txtName.Text = "Beta Ouest"
        ' Once the name is valid, the change goes through. The edited name is written back to row
        ' OBJECTID = 2 before the next record is displayed.
        Assert.True(Click(nav, "Alpha Nord"))
        Assert.Equal("Alpha Nord", txtName.Text)
        Assert.Equal("Beta Ouest", Parcels("OBJECTID = 2")(0)("NAME"))
        ' Closing the navigator gives the record panel back to the parcel form, so txtName belongs
        ' to that form again.
        nav.Close()
        Assert.Same(Receiver("parcel"), txtName.FindForm())    ' the field goes back to its form
    End Sub

    ''' <summary>The names of the parcels in the workspace file.</summary>
    Private Shared Function Stored() As String
        ' Stored reads the workspace file with its schema and joins the PARCELS names in OBJECTID
        ' order. For example, after only the first parcel is renamed to Alpha it gives "Alpha,Beta
        ' Sud,Gamma Nord".
        Dim ds As New DataSet()
        ds.ReadXml(IO.Path.Combine(Folder, "parcels.gdb"), XmlReadMode.ReadSchema)
        Return String.Join(",", ds.Tables("PARCELS").Select("", "OBJECTID").Select(Function(r) r("NAME")))
    End Function

    ''' <summary>
    ''' Open repeats the first test's setup but turns validation on node change off. Invalid edits
    ''' can then be left behind on other rows, and only the save of all rows catches them.
    ''' </summary>
    Private Shared Function Open() As Form
        Load(Forms())
        App.ValidateOnNodeChange = False
        User.Answer = DialogResult.Yes
        CType(Receiver("parcel"), IDataReceiver).BindData(Parcels(), "")
        Return CType(Receiver("nav"), Form)
    End Function

    <Fact>
    Public Sub SaveAllStoresTheEditedRowsAndStopsAtTheFirstInvalidOne()
        Dim nav = Open()
        Click(nav, "Beta Sud")
        ' A blank name stays on Beta Sud, because nothing validates the node change that follows.
        Find(nav, "txtName").Text = " "
        Assert.True(Click(nav, "Alpha Nord"))                  ' no validation on node change
        Find(nav, "txtName").Text = "Alpha"
        Dim cancel As Boolean
        ' UpdateRow saves every row. It stops at the blank row: it sets cancel, throws an
        ' AppException whose message contains "n'est pas valide", and leaves that row on display.
        Dim ex = Assert.Throws(Of Welvoto.Topoforms.Engine.API.AppException)(Sub() CType(nav, IDataReceiver).UpdateRow(cancel))
        Assert.True(cancel)
        Assert.Contains("n'est pas valide", ex.Message)
        Assert.Equal(" ", Find(nav, "txtName").Text)           ' the invalid row is the one shown
        Find(nav, "txtName").Text = "Beta"
        cancel = False
        ' The second save, after the fix, walks all three rows without cancelling. It ends on the
        ' last row, and the file then holds both edits plus the untouched Gamma Nord.
        CType(nav, IDataReceiver).UpdateRow(cancel)
        Assert.False(cancel)
        Assert.Equal("Gamma Nord", Find(nav, "txtName").Text)  ' every row visited
        Assert.Equal("Alpha,Beta,Gamma Nord", Stored())
        nav.Close()
    End Sub

    <Fact>
    Public Sub SaveAllStoresTheEditedRowsWhenTheTreeIsScrolled()
        Dim nav = Open()
        Click(nav, "Alpha Nord")
        Find(nav, "txtName").Text = "Alpha"
        ' Setting TopNode to a row scrolls the layer node out of view. The save must still reach
        ' every row and store the edited Alpha.
        CType(Find(nav, "tvRows"), TreeView).TopNode = Node(nav, "Beta Sud")   ' the layer node is scrolled out of view
        Dim cancel As Boolean
        CType(nav, IDataReceiver).UpdateRow(cancel)
        Assert.Equal("Alpha,Beta Sud,Gamma Nord", Stored())
        nav.Close()
    End Sub

    <Fact>
    Public Sub UndoAndRefreshAllBringBackTheStoredRows()
        Dim nav = Open()                                       ' rows are edited in an edit session
        ' An edit session is started on the workspace of the first layer's feature class, so
        ' unsaved edits can be taken back.
        CType(CType(Layer(0).FeatureClass, ESRI.ArcGIS.Geodatabase.IDataset).Workspace, ESRI.ArcGIS.Geodatabase.IWorkspaceEdit).StartEditing(True)
        ' The same two edits are made once before UndoRow and once before RefreshRow. Each
        ' operation must drop both edits, leaving the stored names untouched and the last row,
        ' Gamma Nord, on display.
        For Each op As Action In {Sub() CType(nav, IDataReceiver).UndoRow(), Sub() CType(nav, IDataReceiver).RefreshRow()}
            Click(nav, "Beta Sud")
            Find(nav, "txtName").Text = "Beta"
            Click(nav, "Alpha Nord")
            Find(nav, "txtName").Text = "Alpha"
            op()
            Assert.Equal("Alpha Nord,Beta Sud,Gamma Nord", String.Join(",", Parcels().Select(Function(r) r("NAME"))))
            Assert.Equal("Gamma Nord", Find(nav, "txtName").Text)
        Next
        nav.Close()
    End Sub

    <Fact>
    Public Sub NavigatorRefusedAboveMaxRowsWhenTheUserSaysNo()
        Load(Forms())
        ' With No as the answer to the confirmation, BindData throws with a message containing
        ' "annulée", and the navigator form is never shown.
        User.Answer = DialogResult.No
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() CType(Receiver("parcel"), IDataReceiver).BindData(Parcels(), ""))
        Assert.Contains("annulée", ex.Message)
        Assert.False(CType(Receiver("nav"), Form).Visible)
    End Sub
End Class
