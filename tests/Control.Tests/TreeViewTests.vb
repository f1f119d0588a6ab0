Imports Welvoto.Topoforms.Engine.Data.Hierarchic

''' <summary>The tree of objects: children loaded when a node opens, class icon, context menu of
''' the node class, rename, delete with confirmation, drag-drop copy/move/link.</summary>
Public Class TreeViewTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from its own host form and
    ''' freshly bound tree.
    ''' </summary>
    Private m_host As HostForm = NewTreeHost()
    ''' <summary>
    ''' The fixed size gives nodes real on-screen bounds, which the right-click test uses to hit
    ''' node b.
    ''' </summary>
    Private m_tree As New C.TreeView.TreeView With {.Name = "tvObjects", .Height = 300, .Width = 300}
    ''' <summary>
    ''' Answers Yes to every message and keeps the texts shown, so the delete confirmation goes
    ''' ahead and its wording can be checked.
    ''' </summary>
    Private m_user As New Answers With {.Answer = DialogResult.Yes}

    ''' <summary>
    ''' Setup runs in a fixed order: the icon file on disk, the XML that refers to it, binding to
    ''' the host with the single root object, redirecting messages, then showing the form.
    ''' </summary>
    Public Sub New()
        ' A blank 16x16 PNG is enough for the image list; every test rewrites the same temp path.
        Dim image = IO.Path.Combine(IO.Path.GetTempPath(), "control-tests-folder.png")
        Using bmp As New Drawing.Bitmap(16, 16)
            bmp.Save(image, Drawing.Imaging.ImageFormat.Png)
        End Using
        ' The folder node class maps ObjectRow rows to TreeNode nodes, takes its icon from the
        ' image list entry named folder and binds the row's name field to the node Text. Each node
        ' carries the context menu cm, and its child node classes come from the CLASS rows that
        ' match class_id = 1.
        Dim nodeClass = "<folder " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.TreeView.TreeNodeClass"" row_class_name=""Welvoto.Topoforms.Engine.Data.Hierarchic.ObjectRow"" " &
            "node_assembly_name=""WelvotoTopoformsEngineControl"" node_class_name=""Welvoto.Topoforms.Engine.Control.TreeView.TreeNode"" image=""folder"" binding_classes_node=""bc"" context_menu_node=""cm"" request_child_node_classes_node=""cc"">" &
            "<cc " & Data & "class_name=""Welvoto.Topoforms.Engine.Tool.QueryTable"" table_name=""CLASS"" query_node=""q""><q " & Data & "class_name=""Welvoto.Topoforms.Engine.Tool.QueryFilter"" where_clause=""class_id = 1""/></cc>" &
            "<bc assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList"">" &
            "<t " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Class.Class"" binding_type_assembly_name=""WelvotoTopoformsEngineBinding"" binding_type_class_name=""Welvoto.Topoforms.Engine.Binding.Type.Object"" binding_info_node=""i"">" &
            "<i " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Info.Field"" binding_field_name=""name"" property_name=""Text"" property_change_event=""Validated"" on_delete=""true""/></t></bc>" &
            "<cm " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Menu.ContextMenu""><open " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Menu.MenuItem"" text=""Ouvrir""/>" &
            "<del " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Menu.MenuItemDelete"" text=""Supprimer""/>" &
            "<new " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Menu.MenuItems"" menu_item_classes_node=""mic""><mic " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Menu.MenuItemClasses"">" &
            "<cls " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Menu.MenuItemClass"" row_class_name=""Welvoto.Topoforms.Engine.Data.Hierarchic.ObjectClassRow"" item_assembly_name=""WelvotoTopoformsEngineControl"" item_class_name=""Welvoto.Topoforms.Engine.Control.Menu.MenuItem"" binding_classes_node=""bc"">" &
            "<bc assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList"">" & ListViewTests.Field("t", "class_name") & "</bc></cls></mic></new></cm></folder>"
        ' rc names the two hierarchy relations used to fetch a node's children, and until they are
        ' fetched a node shows one child carrying the waiting_text '...'.
        Dim xml = "<control filler_manager_node=""fm"" tree_node_classes_node=""nc"" image_list_node=""il"" waiting_text=""..."">" &
            "<fm " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Filler.Manager"" fillers_node=""f""><f assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable"">" &
            Request("rc", "c_fk_parent_hierarchy", "c_fk_object_hierarchy") & "</f></fm>" &
            "<nc " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.TreeView.TreeNodeClasses"">" & nodeClass & "</nc>" &
            "<il " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ImageList""><folder file_name=""" & image & """/></il></control>"
        ' BindData gets a single row, so the tree starts with the one root node top.
        BindControl(m_host, m_tree, xml).BindData({Obj(m_host, "top")})
        ' Routes the application's info message boxes to m_user instead of a real dialog.
        App.InfoMsgBox = m_user
        ' Showing the form lets the nodes get the bounds and events the tests rely on.
        m_host.Show()
    End Sub

    ''' <summary>
    ''' Walks a slash-separated path of node texts from the top level: top/a/leaf looks for top
    ''' among the root nodes, then a among its children, then leaf under a.
    ''' </summary>
    Private Function Node(ByVal path As String) As C.TreeView.TreeNode
        Dim nodes As TreeNodeCollection = m_tree.Nodes
        Dim found As System.Windows.Forms.TreeNode = Nothing
        For Each name As String In path.Split("/"c)
            ' Single throws when a level has no node with that text or has several, so duplicate
            ' names at one level make the lookup fail.
            found = nodes.Cast(Of System.Windows.Forms.TreeNode)().Single(Function(n) n.Text = name)
            nodes = found.Nodes
        Next
        ' CType throws if the node found is not the engine's tree node type.
        Return CType(found, C.TreeView.TreeNode)
    End Function

    ''' <summary>
    ''' Joins the child texts in alphabetical order, so the asserts don't depend on load order; an
    ''' unopened node yields only its placeholder '...'.
    ''' </summary>
    Private Shared Function Names(ByVal node As System.Windows.Forms.TreeNode) As String
        Return String.Join(",", node.Nodes.Cast(Of System.Windows.Forms.TreeNode)().Select(Function(n) n.Text).OrderBy(Function(s) s))
    End Function

    <Fact>
    Public Sub ChildrenLoadWhenANodeOpensAndShowTheClassIcon()
        Dim root = Node("top")
        Assert.Equal("...", Names(root))                   ' a waiting node until opened
        ' Nothing has been loaded yet; only the placeholder exists.
        Assert.False(root.IsPopulated)
        root.Expand()
        Assert.Equal("a,b", Names(root))
        ' Loading goes one level down only, so the new child a gets its own placeholder.
        Assert.Equal("...", Names(Node("top/a")))
        ' Index 0 is folder, the only entry in the image list.
        Assert.Equal(0, Node("top/a").ImageIndex)
    End Sub

    <Fact>
    Public Sub RightClickShowsTheClassMenuWithAnEntryPerChildClassAndDeleteKeyDeletes()
        Node("top").Expand()
        Dim b = Node("top/b")
        ' The click lands 2 pixels inside b's bounds, so the menu shown is the one for b's node
        ' class.
        Raise(m_tree, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, b.Bounds.X + 2, b.Bounds.Y + 2, 0))
        ' The fixed entries come first in XML order, followed by one entry per child class; only
        ' Folder appears, matching the class_id = 1 query.
        Assert.Equal({"Ouvrir", "Supprimer", "Folder"}, m_tree.ContextMenu.MenuItems.Cast(Of System.Windows.Forms.MenuItem)().Select(Function(m) m.Text).ToArray())

        ' Delete acts on the selected node, so b is selected first.
        m_tree.SelectedNode = b
        Raise(m_tree, "OnKeyUp", New KeyEventArgs(Keys.Delete))
        ' The confirmation names the node, and because m_user answered Yes the delete went
        ' through.
        Assert.StartsWith("Supprimer 'b'", m_user.Shown.Single())
        Assert.Empty(Rows(m_host, "OBJECT", "name = 'b'"))
        ' The node left the tree together with its OBJECT row.
        Assert.Equal("a", Names(Node("top")))
    End Sub

    <Fact>
    Public Sub RenamingANodeWritesTheName()
        Node("top").Expand()
        Dim a = Node("top/a")
        ' Label edits are applied only to an editable node.
        a.Editable = True
        Raise(m_tree, "OnAfterLabelEdit", New NodeLabelEditEventArgs(a, "alpha"))
        ' The edit reaches the row's name field, not only the node label.
        Assert.Equal("alpha", Obj(m_host, "alpha").Name)
        Assert.Empty(Rows(m_host, "OBJECT", "name = 'a'"))
    End Sub

    <Fact>
    Public Sub DroppedObjectsAreMovedCopiedOrLinked()
        Node("top").Expand()
        Node("top/a").Expand()
        ' Builds the payload a drag of source would carry: the format is the node's prefix plus
        ' its class guid, and the data is the old parent's data, the node's data and the node
        ' itself. The requested effect goes in as Effect, with every effect allowed.
        Dim drag = Function(source As C.TreeView.TreeNode, effect As DragDropEffects)
                       Dim payload As New DataObject(source.DragDropPrefix & "G-FOLDER", New Object() {source.ParentItem.Data, source.Data, source})
                       Return New DragEventArgs(payload, 0, 0, 0, DragDropEffects.All, effect)
                   End Function
        Dim leaf = Obj(m_host, "leaf")
        ' Moving leaf from a onto b leaves b as its only parent.
        Assert.Equal(DragDropEffects.Move, Node("top/b").OnDragDrop(drag(Node("top/a/leaf"), DragDropEffects.Move)))
        Assert.Same(Obj(m_host, "b"), leaf.GetParentRows().Single())
        ' Linking the same leaf, now under b, onto a adds a second parent rather than replacing b.
        Assert.Equal(DragDropEffects.Link, Node("top/a").OnDragDrop(drag(Node("top/b/leaf"), DragDropEffects.Link)))
        Assert.Equal(2, leaf.GetParentRows().Length)
        ' Counted before the copy so the next assert can check the difference.
        Dim objects = Rows(m_host, "OBJECT").Length
        ' A copy duplicates a together with its subtree.
        Assert.Equal(DragDropEffects.Copy, Node("top/b").OnDragDrop(drag(Node("top/a"), DragDropEffects.Copy)))
        Assert.Equal(objects + 2, Rows(m_host, "OBJECT").Length)   ' a and the leaf linked under it
    End Sub

    <Fact>
    Public Sub ANodeCannotBeDroppedOntoItselfOrItsSubtree()
        Node("top").Expand()
        Node("top/a").Expand()
        Dim a = Node("top/a")
        ' keys is the key state of the event, Effect starts at None, and a is always the node
        ' being dragged.
        Dim drag = Function(keys As Integer) New DragEventArgs(New DataObject(a.DragDropPrefix & "G-FOLDER", New Object() {a.ParentItem.Data, a.Data, a}), keys, 0, 0, DragDropEffects.All, DragDropEffects.None)
        ' Dropping a onto itself is refused.
        Assert.Equal(DragDropEffects.None, a.OnDragOver(drag(0)))                   ' move
        Assert.Equal(DragDropEffects.None, a.OnDragOver(drag(8)))                   ' copy (Ctrl)
        ' leaf sits under a, so it belongs to the dragged subtree.
        Assert.Equal(DragDropEffects.None, Node("top/a/leaf").OnDragOver(drag(32))) ' link (Alt)
        ' With no keys held, dropping on the sibling b is a move.
        Assert.Equal(DragDropEffects.Move, Node("top/b").OnDragOver(drag(0)))
    End Sub
End Class
