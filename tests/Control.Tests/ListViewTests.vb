''' <summary>List views filled with the CHILD rows of the bound PARENT row: item text CODE, sub item
''' FLAG; header clicks sort, double-click opens the row through the item class's data sender, a
''' double-click on empty space clicks the form's Add button.</summary>
Public Class ListViewTests
    ''' <summary>
    ''' Builds a binding class node whose element is named tag and which shows column in prop.
    ''' Unlike the field class in BindControl, it sets no change event.
    ''' </summary>
    Friend Shared Function Field(ByVal tag As String, ByVal column As String, Optional ByVal prop As String = "Text") As String
        Return "<" & tag & " " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Class.Class"" binding_type_assembly_name=""WelvotoTopoformsEngineBinding"" binding_type_class_name=""Welvoto.Topoforms.Engine.Binding.Type.Object"" binding_info_node=""i"">" &
            "<i " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Info.Field"" binding_field_name=""" & column & """ property_name=""" & prop & """/></" & tag & ">"
    End Function

    ''' <summary>
    ''' listClass names the class of the column header collection. headerClass and headerAttributes
    ''' shape the headers, and headerAttributes goes only on the first one. subFields lists the
    ''' columns shown as sub items.
    ''' </summary>
    Friend Shared Function ListXml(ByVal listClass As String, Optional ByVal headerClass As String = "ColumnHeader", Optional ByVal headerAttributes As String = "", Optional ByVal subFields As String() = Nothing) As String
        Dim list As String = "assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList"""
        Dim subs As String = ""
        ' When subFields is Nothing, the list gets a single FLAG sub item. An empty array gives
        ' none. Each sub item class element is named "s" plus the field, for example sFLAG.
        For Each f As String In If(subFields, {"FLAG"})
            subs &= "<s" & f & " " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.SubListItemClass"" sub_item_assembly_name=""WelvotoTopoformsEngineControl"" sub_item_class_name=""Welvoto.Topoforms.Engine.Control.ListView.SubListItem"" binding_classes_node=""bc""><bc " & list & ">" & Field("t", f) & "</bc></s" & f & ">"
        Next
        ' The filler follows relation PC in the child direction, so the list is filled with the
        ' CHILD rows of the bound PARENT row. Each item binds CODE to its text, and its data
        ' sender routes to the "form" receiver.
        Return "<control column_headers_node=""cols"" filler_manager_node=""fm"" list_item_classes_node=""lic"">" &
            "<cols " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView." & listClass & """>" &
            "<c1 " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView." & headerClass & """ text=""Code"" width=""60"" " & headerAttributes & "/>" &
            "<c2 " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView." & headerClass & """ text=""Flag"" width=""60""/></cols>" &
            "<fm " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Filler.Manager"" fillers_node=""f""><f assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable"">" &
            "<r " & Data & "class_name=""Welvoto.Topoforms.Engine.Tool.RelationInterpretor"" relation_name=""PC"" direction=""child""/></f></fm>" &
            "<lic " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.ListItemClasses"">" &
            "<row " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.ListItemClass"" row_class_name=""Welvoto.Topoforms.Engine.Data.Row"" item_assembly_name=""WelvotoTopoformsEngineControl"" item_class_name=""Welvoto.Topoforms.Engine.Control.ListView.ListItem"" binding_classes_node=""bc"" sub_list_item_classes_node=""subs"" data_sender_node=""ds"">" &
            "<bc " & list & ">" & Field("t", "CODE") & "</bc>" &
            "<subs " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.SubListItemClasses"">" &
            subs & "</subs>" &
            Sender("ds", "form") & "</row></lic></control>"
    End Function

    Friend Shared Function Texts(ByVal list As System.Windows.Forms.ListView, Optional ByVal column As Integer = 0) As String
        ' Column 0 is the item's own text. Columns from 1 on are sub items. An unset FLAG shows as
        ' empty, so rows A with "x" and B without a FLAG join to "x,".
        Return String.Join(",", list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(column).Text))
    End Function

    <Fact>
    Public Sub ListsTheChildRowsSortsByHeaderClickAndOpensOnDoubleClick()
        Dim host = NewHost()
        Dim probe As New Probe
        ' The probe is registered as "form", the identifier used by the item class's sender in
        ' ListXml and by the Add button below.
        Welvoto.Topoforms.Engine.Binding.DataReceiverCollection.AddDataReceiver("form", probe)
        Dim list As New C.ListView.ListView With {.Name = "lstChildren", .View = View.Details}
        ' FLAG is set on child 10, whose CODE is A, before binding, so the first item's sub item
        ' reads "x".
        Rows(host, "CHILD", "CID = '10'")(0)("FLAG") = "x"
        BindControl(host, list, ListXml("ColumnHeaders")).BindData(Rows(host, "PARENT", "ID = 1"))
        Assert.Equal("A,B", Texts(list))
        Assert.Equal("x,", Texts(list, 1))
        host.Show()                                      ' sorting needs the window
        ' The first click on column 0 is expected to reverse the initial A,B order, and the second
        ' click to restore it.
        Raise(list, "OnColumnClick", New ColumnClickEventArgs(0))
        Assert.Equal("B,A", Texts(list))
        Raise(list, "OnColumnClick", New ColumnClickEventArgs(0))
        Assert.Equal("A,B", Texts(list))

        ' With B selected, the double-click is expected to send the probe B's row through
        ' BindData.
        list.Items(1).Selected = True
        Raise(list, "OnDoubleClick", EventArgs.Empty)
        Assert.Equal("BindData:", probe.Calls.Last())
        Assert.Equal("B", probe.LastRows.Single()("CODE"))
    End Sub

    ''' <summary>On a form without an Add button a double-click on empty space does nothing; with
    ''' one, it clicks it.</summary>
    <Fact>
    Public Sub DoubleClickOnEmptySpaceClicksTheAddButton()
        Dim host = NewHost()
        Dim probe As New Probe
        Welvoto.Topoforms.Engine.Binding.DataReceiverCollection.AddDataReceiver("form", probe)
        Dim list As New C.ListView.ListView With {.Name = "lstChildren", .View = View.Details, .Height = 200}
        ' PARENT 2 has no CHILD rows, so the list stays empty. The height of 200 puts the point
        ' (5, 150) on empty space inside the list.
        BindControl(host, list, ListXml("ColumnHeaders")).BindData(Rows(host, "PARENT", "ID = 2"))
        host.Show()
        ' A click count of 2 marks the press as a double-click. This first pair happens before any
        ' Add button exists, so it must record nothing.
        Raise(list, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 2, 5, 150, 0))
        Raise(list, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 2, 5, 150, 0))
        Dim add As New C.Button With {.Name = "btnAdd", .Behaviour = C.Button.BehaviourType.Add}
        ' The Add button's sender routes to "form", so clicking it reaches the probe as AddRow.
        BindControl(host, add, "<control data_sender_node=""ds"">" & Sender("ds", "form") & "</control>")
        Raise(list, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 2, 5, 150, 0))
        Raise(list, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 2, 5, 150, 0))
        host.Close()
        ' Single checks that only the second double-click, made once the Add button exists,
        ' produced a call.
        Assert.Equal("AddRow", probe.Calls.Single())
    End Sub
End Class
