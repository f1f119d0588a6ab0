' Hosts the configured tree control: a Windows Forms TreeView whose node types, images, menus and
' data source all come from an XML element read in Create. A filler manager supplies the rows
' under a parent row, and TreeNodeClasses turns each row into a node. Populate walks downwards,
' putting a WaitingNode under each node whose children are not loaded yet, so expanding that node
' loads one more level. Mouse, keyboard, label-edit and drag-and-drop events are forwarded to the
' custom node under the pointer or to the selected node. Create must run before binding, since
' every part it builds starts out Nothing.
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Control.Filler
Imports Welvoto.Topoforms.Engine.Control.Menu
Imports Welvoto.Topoforms.Engine.Data
Imports System.ComponentModel
Imports Welvoto.Topoforms.Engine.Binding
Imports System.Xml
Imports System.Drawing
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.Resource
Imports System.Runtime.InteropServices


Namespace Control.TreeView

<ToolboxBitmap(GetType(System.Windows.Forms.TreeView))> Public Class TreeView

	Inherits System.Windows.Forms.TreeView
	Implements Welvoto.Topoforms.Engine.Control.TreeView.ITreeView

	Protected m_pParent As IObject
	Protected m_pXmlElement As XmlElement
	Protected m_pAttributes As Hashtable
	Protected m_bAlwaysDisabled As Boolean = False
    ''' <summary>
    ''' Parts built by Create from referenced XML tags. Each stays Nothing when its tag is absent or
    ''' its class cannot be created.
    ''' </summary>
    Protected m_fillerManager As Filler.IManager
    Protected m_treeNodeClasses As TreeNodeClasses
    Protected m_imageList As IImageList
    Protected m_overlayImageList As IImageList
    Protected m_contextMenu As Menu.IMenu

#Region "Constructor"

	Public Sub New()
        m_pAttributes = New Hashtable
	End Sub

#End Region

#Region "IObject"

    ''' <summary>
    ''' Builds the parts in a fixed order, each Create helper doing nothing when its referenced
    ''' element is Nothing. waiting_text is kept for WaitingNode.OnAdd, which reads it through
    ''' Attribute. A new, empty Windows Forms ContextMenu is assigned here, and the mouse-down
    ''' handler refills it on each right click.
    ''' </summary>
    Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
		m_pParent = Parent
		m_pXmlElement = XMLElement
		Me.ContextMenu = New System.Windows.Forms.ContextMenu
		Dim m_pXmlCtrl As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

		m_pXmlCtrl.SetAttribute(m_pAttributes, "waiting_text", Nothing, "empty")
		CreateFillerManager(m_pXmlCtrl.LoadReferenceTag("filler_manager_node",
          False, False, True))
		CreateTreeNodeClasses(m_pXmlCtrl.LoadReferenceTag("tree_node_classes_node",
          True, False, True))
        ' The main image list is created before the overlay list, because
        ' CreateOverlayImageList copies every overlay image into m_imageList when it is set.
        CreateImageList(m_pXmlCtrl.LoadReferenceTag("image_list_node",
          False, False, True))
        CreateOverlayImageList(m_pXmlCtrl.LoadReferenceTag("overlay_image_list_node",
          False, False, True))
        CreateContextMenu(m_pXmlCtrl.LoadReferenceTag("context_menu_node",
          False, False, True))
	End Sub

	''' <summary>
	''' Destroys the parts built by Create and disposes the Windows Forms context menu.
	''' </summary>
	Public Sub Destroy() Implements IObject.Destroy
		If m_fillerManager IsNot Nothing Then m_fillerManager.Destroy()
		If m_treeNodeClasses IsNot Nothing Then m_treeNodeClasses.Destroy()
        If m_imageList IsNot Nothing Then m_imageList.Destroy()
        If m_overlayImageList IsNot Nothing Then m_overlayImageList.Destroy()
        If m_contextMenu IsNot Nothing Then m_contextMenu.Destroy()
        If Me.ContextMenu IsNot Nothing Then Me.ContextMenu.Dispose()
	End Sub

	Public ReadOnly Property Identifier() As String Implements Engine.IObject.Identifier
		Get
			Return String.Empty
		End Get
	End Property

	''' <summary>
	''' Returns the default for an absent name and whenever the lookup throws, as Hashtable.Contains
	''' does for a Nothing name.
	''' </summary>
	Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
		Get
			Try
				If Not m_pAttributes.Contains(Name) Then Return [default]
				Return m_pAttributes.Item(Name)
			Catch
				Return [default]
			End Try
		End Get
	End Property

	Public ReadOnly Property Workspace() As Data.IWorkspace Implements Data.IDataObject.Workspace
		Get
			If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then
				Return Nothing
			Else
				Return (CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject)).Workspace
			End If
		End Get
	End Property

#End Region

#Region "IDataReceiver"

	''' <summary>
	''' Removes every root node and clears the collection. The unbind is then passed to the node
	''' classes so their binders release their rows too.
	''' </summary>
	Public Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As transactionAction) Implements Binding.IDataReceiver.UnbindData
		App.Trace("tfDLLxmlCONTROL-TreeView-UnbindData", App.logSeverity.Debug)

		For Each pNode As TreeNode In Me.Nodes
			pNode.Remove()
		Next

		Me.Nodes.Clear()

		If m_treeNodeClasses IsNot Nothing Then _
			Me.m_treeNodeClasses.UnbindData(pRows, eTransaction)
	End Sub

	''' <summary>
	''' Rebinds the whole tree. Everything is unbound first, then nodes are added between
	''' BeginUpdate and EndUpdate, with EndUpdate in Finally so drawing resumes even if filling
	''' throws. With no rows, the roots come from the filler manager for a Nothing parent. Otherwise
	''' each row becomes a root node, and Populate with depth -1 only adds a WaitingNode when the
	''' filler has rows under it. Sorting runs after EndUpdate. Returns Nothing.
	''' </summary>
	Public Overridable Function BindData(ByVal pRows() As IRow, Optional ByVal Behaviour As String = "") As Object Implements Binding.IDataReceiver.BindData
		App.Trace("tfDLLxmlCONTROL-TreeView-BindData", App.logSeverity.Debug)

		Call UnbindData(Nothing, transactionAction.None)

		Me.BeginUpdate()
		Try

			If pRows Is Nothing OrElse pRows.Length = 0 Then
				Populate(Nothing)
			Else

				For Each pRow As Data.IRow In pRows

					Dim pNode As ITreeNode = Me.AddNode(CType(Nothing, TreeNode), pRow)

					If pNode IsNot Nothing Then
						Me.Populate(CType(pNode, TreeNode), -1)
					End If
				Next
			End If

		Finally
			Me.EndUpdate()
		End Try

		Me.Sort()

		Return Nothing
	End Function

	''' <summary>
	''' Adds the rows as extra root nodes, each with a WaitingNode if it has children, without
	''' unbinding, clearing or sorting. pRows must not be Nothing, since it is enumerated directly.
	''' </summary>
	Public Function BindNewData(ByVal pRows() As Data.IRow) As Object Implements Binding.IDataReceiver.BindNewData
		App.Trace("tfDLLxmlCONTROL-TreeView-BindNewData", App.logSeverity.Debug)
		Me.BeginUpdate()
		Try

			For Each pRow As Data.IRow In pRows
				Dim pNode As ITreeNode = Me.AddNode(CType(Nothing, TreeNode), pRow)

				If pNode IsNot Nothing Then
					Me.Populate(CType(pNode, TreeNode), -1)
				End If
			Next

		Finally
			Me.EndUpdate()
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' UpdateRow through GetInfoRow do nothing for the tree itself; GetInfoRow returns Nothing.
	''' </summary>
	Public Overridable Sub UpdateRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.UpdateRow

	End Sub

	Public Sub UndoRow() Implements Binding.IDataReceiver.UndoRow

	End Sub

	Public Sub AddRow() Implements Binding.IDataReceiver.AddRow

	End Sub

	Public Sub CopyRow(ByVal pRowToCopy As Data.IRow) Implements Binding.IDataReceiver.CopyRow

	End Sub

	Public Sub DeleteRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.DeleteRow

	End Sub

	Public Sub RefreshRow() Implements Binding.IDataReceiver.RefreshRow

	End Sub

	Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Binding.IDataReceiver.GetInfoRow
		Return Nothing
	End Function

#End Region

#Region "IDataEmitter"

	''' <summary>
	''' Acts on the selected node's Data. A RowEnum handles Locate itself; any other value is
	''' treated as a single Data.Row. With no selection, nothing happens.
	''' </summary>
	Public Sub Locate() Implements Engine.Binding.IDataEmitter.Locate
		Dim pNode As TreeNode = Me.SelectedNode

		If pNode IsNot Nothing Then
			If TypeOf pNode.Data Is Data.RowEnum Then
				CType(pNode.Data, Data.RowEnum).Locate()
			Else
				Dim pData() As Data.Row = New Data.Row() {pNode.Data}

				pData(0).Locate()
			End If
		End If
	End Sub

	''' <summary>
	''' Same dispatch as Locate, calling AddToSelection instead.
	''' </summary>
	Public Sub AddToSelection() Implements Engine.Binding.IDataEmitter.AddToSelection
		Dim pNode As TreeNode = Me.SelectedNode

		If pNode IsNot Nothing Then
			If TypeOf pNode.Data Is Data.RowEnum Then
				CType(pNode.Data, Data.RowEnum).AddToSelection()
			Else
				Dim pData() As Data.Row = New Data.Row() {pNode.Data}

				pData(0).AddToSelection()
			End If
		End If
	End Sub

	Public Sub SetRelated(ByVal relatedRow As IRow) Implements IDataEmitter.SetRelated
	End Sub

	''' <summary>
	''' Returns the rows behind the selected node: all rows of a RowEnum, or else a one-element
	''' array holding the node's Data. Nothing when no node is selected.
	''' </summary>
	Public Function GetBindedRows() As Data.IRow() Implements Binding.IDataEmitter.GetBindedRows
		Dim pNode As TreeNode = Me.SelectedNode

		If pNode IsNot Nothing Then
			If TypeOf pNode.Data Is Data.RowEnum Then
				Return CType(pNode.Data, Data.RowEnum).GetRows
			End If

			Dim pData() As Data.Row = New Data.Row() {pNode.Data}

			Return pData
		End If

		Return Nothing
	End Function

#End Region

#Region "TreeView"

#Region "Properties"

	''' <summary>
	''' Index of a named image in the main list, or -1 when the lookup throws, including when no
	''' image list exists.
	''' </summary>
	Public ReadOnly Property ImageNameIndex(ByVal ImageName As String) As Integer Implements ITreeView.ImageNameIndex
		Get
			Try
                Return m_imageList(ImageName)
			Catch
				Return -1
			End Try
		End Get
    End Property

    ''' <summary>
    ''' The overlay index is shifted up by one so that 0 can mean no overlay. The image at position
    ''' 2 of the overlay list gives 3; an unknown name or a missing list gives 0. SetNodeOverlay
    ''' undoes the shift.
    ''' </summary>
    Public ReadOnly Property OverlayImageNameIndex(ByVal ImageName As String) As Integer Implements ITreeView.OverlayImageNameIndex
      Get
        Try
          Return m_overlayImageList(ImageName) + 1
        Catch
          Return 0
        End Try
      End Get
    End Property

#End Region

#Region "Populate"

	''' <summary>
	''' Loads nodes below pParentNode, or at the root when it is Nothing, from the filler manager,
	''' and recurses with Depth - 1 for each added node. A negative Depth adds no real nodes. Under
	''' a parent it inserts one WaitingNode if the filler returns any row and then stops; at the
	''' root it adds nothing. For example, Populate(node, 1) adds the children and calls
	''' Populate(child, 0), which adds the grandchildren. Each grandchild then gets
	''' Populate(grandchild, -1), so it receives a WaitingNode if it has rows of its own. Without a
	''' filler manager, nothing is loaded.
	''' </summary>
	Public Overridable Sub Populate(ByVal pParentNode As TreeNode, Optional ByVal Depth As Integer = 0) Implements ITreeView.Populate

        If m_fillerManager Is Nothing Then Exit Sub

		Dim pParentRow As Data.IRow

		If pParentNode Is Nothing Then
			App.Trace("tfDLLxmlCONTROL-TreeView-Populate-NoParent", App.logSeverity.Debug)
			pParentRow = Nothing
		Else
			App.Trace("tfDLLxmlCONTROL-TreeView-Populate:" + pParentNode.Text, App.logSeverity.Debug)

			' A non-negative depth means real children are about to be added, so a placeholder
			' left as first child by an earlier call with depth -1 is taken out first.
			If Depth >= 0 AndAlso pParentNode.FirstNode IsNot Nothing AndAlso TypeOf pParentNode.FirstNode Is WaitingNode Then
                pParentNode.FirstNode.Remove()
			End If

			pParentRow = pParentNode.Data
		End If

		Dim pRows() As Data.IRow
		Dim pRow As Data.IRow

		pRows = m_fillerManager.GetRows(pParentRow)

		For Each pRow In pRows

            If Depth < 0 Then
                If pParentNode Is Nothing Then
                    Continue For
                Else
                    ' The placeholder gets the tree's own XML element and no parent, and is
                    ' appended after any existing children.
                    Dim pWaitingNode As TreeNode = New Welvoto.Topoforms.Engine.Control.TreeView.WaitingNode
                    If pWaitingNode Is Nothing Then
                        Exit For
                    Else
                        pWaitingNode.Create(Nothing, m_pXmlElement)
                        Call AddNode(pParentNode, pWaitingNode, -1)
                    End If
                    Exit For
                End If

            Else

                Dim pNode As TreeNode = Me.AddNode(pParentNode, pRow)

                If pNode IsNot Nothing Then
                    Populate(pNode, Depth - 1)
                End If
            End If

        Next
    End Sub

#End Region

#Region "Nodes"

    ''' <summary>
    ''' Turns a row into a node and appends it to pParentNode's children, or to the roots when
    ''' pParentNode is Nothing. Returns Nothing when the row is Nothing, IsFiltered rejects it, or
    ''' no node class accepts it. Data is set before insertion so OnAdding and OnAdd can read the
    ''' row. DoEvents after each insertion lets pending window messages run during long fills.
    ''' m_treeNodeClasses must exist, since it is used without a check.
    ''' </summary>
    Public Overloads Function AddNode(ByVal pParentNode As TreeNode, ByVal pChildRow As Data.IRow) As ITreeNode Implements ITreeView.AddNode
        If pChildRow Is Nothing Then Return Nothing

        Dim pChildNode As TreeNode = Nothing

        If Not Me.IsFiltered(pChildRow) Then Exit Function

        pChildNode = Me.m_treeNodeClasses.BindData(New IRow() {pChildRow}, "")

        If pChildNode Is Nothing Then Exit Function

        pChildNode.Data = pChildRow
        Me.AddNode(pParentNode, pChildNode, -1)
        Application.DoEvents()

        Return pChildNode
    End Function

    ''' <summary>
    ''' Same as the overload above, but inserts at newIndex; -1 appends.
    ''' </summary>
    Public Overloads Function AddNode(ByVal pParentNode As TreeNode, ByVal pChildRow As Data.IRow, ByVal newIndex As Integer) As ITreeNode Implements ITreeView.AddNode
        If pChildRow Is Nothing Then Return Nothing

        Dim pChildNode As TreeNode = Nothing

        If Not Me.IsFiltered(pChildRow) Then Exit Function

        pChildNode = Me.m_treeNodeClasses.BindData(New IRow() {pChildRow}, "")

        If pChildNode Is Nothing Then Exit Function

        pChildNode.Data = pChildRow
        Me.AddNode(pParentNode, pChildNode, newIndex)
        Application.DoEvents()

        Return pChildNode
    End Function

    ''' <summary>
    ''' Inserts an already built node. OnAdding can veto the insert through cancel; the node is then
    ''' removed and not added. newIndex -1 appends at the end of the target collection, and any
    ''' other value goes straight to Insert. OnAdd runs only after insertion, when the node belongs
    ''' to the tree. An exception from Insert or OnAdd is caught and ignored, and the calling
    ''' AddNode overload still returns the node.
    ''' </summary>
    Public Overloads Sub AddNode(ByVal pParentNode As TreeNode, ByVal pChildNode As TreeNode, ByVal newIndex As Integer) Implements ITreeView.AddNode
        If pChildNode Is Nothing Then Exit Sub

        App.Trace("tfDLLxmlCONTROL-TreeView-AddNode:" + pChildNode.Text, App.logSeverity.Debug)

        Dim cancel As Boolean = False

        pChildNode.OnAdding(pParentNode, cancel)
        If cancel Then
            pChildNode.Remove()
            Exit Sub
        End If

        Dim pNodes As TreeNodeCollection

        If pParentNode Is Nothing Then
            pNodes = Me.Nodes
        Else
            pNodes = pParentNode.Nodes
        End If

        Try
            If newIndex = -1 Then
                pNodes.Insert(pNodes.Count, pChildNode)
            Else
                pNodes.Insert(newIndex, pChildNode)
            End If

            pChildNode.OnAdd()
        Catch e As Exception
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Both overloads add to the main image list and return the index it reports, or -1 when there
    ''' is no image list.
    ''' </summary>
    Public Function AddImage(ByVal name As String, ByVal icon As Icon) As Integer Implements ITreeView.AddImage
        If m_imageList Is Nothing Then Return -1
        Return m_imageList.AddImage(name, icon)
    End Function

    Public Function AddImage(ByVal name As String, ByVal image As Image) As Integer Implements ITreeView.AddImage
        If m_imageList Is Nothing Then Return -1
        Return m_imageList.AddImage(name, image)
    End Function

    ''' <summary>
    ''' Takes a value from OverlayImageNameIndex and removes its +1 shift. A value of 3 selects
    ''' state image 2, and 0 becomes -1, which shows no state image. Exceptions from the assignment
    ''' reach the caller.
    ''' </summary>
    Public Sub SetNodeOverlay(ByVal node As TreeNode, ByVal overlayIndex As Integer) _
      Implements ITreeView.SetNodeOverlay

      If node Is Nothing Then Exit Sub

      Try
        node.StateImageIndex = overlayIndex - 1
      Catch e As Exception
        Throw e
      End Try
    End Sub

    ''' <summary>
    ''' Searches parentNode's children for the node whose Data is the same object as childRow,
    ''' compared by reference. An unpopulated parent is filled first with Populate's default depth.
    ''' With depth &gt; 0, each child's subtree is searched depth - 1 levels deep right after that
    ''' child is compared. A deeper match under an earlier child therefore wins over a direct child
    ''' further on. WaitingNodes are compared like any other node.
    ''' </summary>
    Public Overridable Function FindChild(ByVal parentNode As ITreeNode,
      ByVal childRow As Data.IRow, Optional ByVal depth As Integer = 0) As ITreeNode _
      Implements ITreeView.FindChild

      If parentNode Is Nothing OrElse childRow Is Nothing Then Return Nothing

      If Not parentNode.IsPopulated Then Call Me.Populate(parentNode)

      For Each pNode As ITreeNode In CType(parentNode, TreeNode).Nodes
        If Object.ReferenceEquals(pNode.Data, childRow) Then Return pNode

        If depth > 0 Then
          pNode = FindChild(pNode, childRow, depth - 1)
          If pNode IsNot Nothing Then Return pNode
        End If
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' Like FindChild, but all direct children are compared before any subtree is searched, so a
    ''' direct match wins over a deeper one. WaitingNodes are neither compared nor descended into.
    ''' The parent is populated only when it is not yet populated and populateNode is True; with
    ''' populateNode False, only nodes already loaded are searched.
    ''' </summary>
    Public Overridable Function FindChildNodeByData(ByVal parentNode As ITreeNode, _
       ByVal childRow As Data.IRow, ByVal populateNode As Boolean,
       Optional ByVal depth As Integer = 0) As ITreeNode _
       Implements ITreeView.FindChildNodeByData


      If parentNode Is Nothing OrElse childRow Is Nothing Then Return Nothing

      If Not parentNode.IsPopulated And populateNode Then Call Me.Populate(parentNode)

      For Each pNode As ITreeNode In CType(parentNode, TreeNode).Nodes
        If Not TypeOf pNode Is WaitingNode AndAlso Object.ReferenceEquals(pNode.Data, childRow) Then Return pNode
      Next

      If depth > 0 Then
        For Each pNode As ITreeNode In CType(parentNode, TreeNode).Nodes
          If Not TypeOf pNode Is WaitingNode Then
            pNode = FindChildNodeByData(pNode, childRow, populateNode, depth - 1)
            If pNode IsNot Nothing Then Return pNode
          End If
        Next
      End If

      Return Nothing

    End Function


#End Region

#Region "AlwaysDisabled"

    Public Property AlwaysDisabled() As Boolean Implements ITreeView.AlwaysDisabled
        Get
            Return m_bAlwaysDisabled
        End Get
        Set(ByVal Value As Boolean)
            m_bAlwaysDisabled = Value
        End Set
    End Property

#End Region

#Region "IDragDrop"


    ''' <summary>
    ''' Drag-and-drop highlight state: the fill colour, drawn at alpha 128; whether highlighting is
    ''' on; and the bounds last highlighted, where Rectangle.Empty means none.
    ''' </summary>
    Private m_dragDropColor As Color = System.Drawing.Color.FromKnownColor(KnownColor.Highlight)
    Private m_dragDropHighlight As Boolean = True
    Private m_highlightRect As Rectangle


    ''' <summary>
    ''' Turning this off makes HighlightNode and UnhighlightNode return at once.
    ''' </summary>
    Public Property DragDropHighlight() As Boolean
      Get
        Return m_dragDropHighlight
      End Get
      Set(ByVal Value As Boolean)

        m_dragDropHighlight = Value
      End Set
    End Property

    Public Property DragDropColor() As Color
      Get
        Return m_dragDropColor
      End Get
      Set(ByVal Value As Color)
        m_dragDropColor = Value
      End Set
    End Property

#End Region

#Region "Treeview"

    ''' <summary>
    ''' Runs after a node expands. Each child of the TreeNode type in this namespace is told it
    ''' became visible; this is how a WaitingNode child loads the real children.
    ''' </summary>
    Private Sub OnNodeBecomVisible(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) _
      Handles Me.AfterExpand
      Dim pNode As TreeNode

      For Each oNode As System.Windows.Forms.TreeNode In e.Node.Nodes
        If TypeOf oNode Is TreeNode Then
          pNode = CType(oNode, TreeNode)
          pNode.OnBecomeVisible()
        End If
      Next
    End Sub

    ''' <summary>
    ''' Set on each mouse down when the press belongs to a double click. The next BeforeExpand or
    ''' BeforeCollapse cancels itself and clears the flag, so a double click neither expands nor
    ''' collapses the node.
    ''' </summary>
    Private m_bDoubleClick As Boolean = False
    Private Const WM_LBUTTONDBLCLK As Integer = 515

    ''' <summary>
    ''' Each mouse down first destroys every item of the Windows Forms context menu. The loop takes
    ''' item 0 each time, so it ends only when Destroy takes that item out of the collection. A
    ''' right click on a node calls that node's OnContextMenu. On empty space, the tree's own menu
    ''' is bound with no rows, populated for the first root node, and its items are moved over.
    ''' MenuItems.Add takes each item out of its previous parent menu, which empties the source and
    ''' ends the second loop.
    ''' </summary>
    Private Sub OnNodeMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
      Handles Me.MouseDown

      m_bDoubleClick = (e.Clicks > 1)

      If Not Me.ContextMenu Is Nothing Then
        Dim pItem As Menu.IMenuItem

        While Me.ContextMenu.MenuItems.Count > 0
          pItem = CType(Me.ContextMenu.MenuItems.Item(0), Menu.IMenuItem)

          pItem.Destroy()
        End While

        If e.Button = Windows.Forms.MouseButtons.Right Then
          Dim pMousePosition As New Point(e.X, e.Y)
          Dim pNode As TreeNode

          pNode = CType(Me.GetNodeAt(pMousePosition), TreeNode)

          If Not pNode Is Nothing Then
            pNode.OnContextMenu()
          Else
            If Not m_contextMenu Is Nothing AndAlso Me.Nodes.Count > 0 Then

              ' Even on empty space the tree menu is bound to the first root node, so it is shown
              ' only when a root node exists.
              pNode = CType(Me.Nodes(0), TreeNode)

              CType(m_contextMenu, IDataReceiver).BindData(New IRow() {}, "")
              m_contextMenu.Populate(pNode)

              While CType(m_contextMenu, System.Windows.Forms.Menu).MenuItems.Count > 0
                Dim poItem As Menu.IMenuItem

                poItem = CType(m_contextMenu, System.Windows.Forms.Menu).MenuItems.Item(0)
                Me.ContextMenu.MenuItems.Add(CType(poItem, System.Windows.Forms.MenuItem))
              End While
            End If
          End If
        End If
        Me.Refresh()
      End If
    End Sub

    ''' <summary>
    ''' Forwarded only when the selected node is of the TreeNode type in this namespace; expansion
    ''' was already blocked by the m_bDoubleClick check.
    ''' </summary>
    Private Sub TreeView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) _
      Handles Me.DoubleClick

      If TypeOf Me.SelectedNode Is Welvoto.Topoforms.Engine.Control.TreeView.TreeNode Then
        Dim pNode As TreeNode = Me.SelectedNode

        pNode.OnDoubleClick()
      End If
    End Sub

    ''' <summary>
    ''' The node being expanded becomes the selected node, even when the expand is then cancelled.
    ''' </summary>
    Private Sub TreeView_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeExpand
      Me.SelectedNode = e.Node

      If m_bDoubleClick Then
        e.Cancel = True
        m_bDoubleClick = False
      End If
    End Sub

    ''' <summary>
    ''' Same rule as BeforeExpand, for collapsing.
    ''' </summary>
    Private Sub TreeView_BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeCollapse
      Me.SelectedNode = e.Node

      If m_bDoubleClick Then
        e.Cancel = True
        m_bDoubleClick = False
      End If
    End Sub

    ''' <summary>
    ''' Handles the Delete key on a selected custom node. A node without a TreeNodeClass removes
    ''' itself through RemoveFromKeyBoard. Otherwise the class's menu, bound to that node, is
    ''' searched for its first MenuItemDelete, and a click on it is performed, so the key runs the
    ''' same code as the menu command. Nothing happens if the menu has no such item.
    ''' </summary>
    Private Sub TreeView_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
      If e.KeyCode = Keys.Delete Then
        'Element Selectionne
        If Not Me.SelectedNode Is Nothing Then

          'Si TreeNode
          If TypeOf Me.SelectedNode Is TreeNode Then
            'Appeler Menu supprimer
            Dim pTreeNode As TreeNode = CType(Me.SelectedNode, TreeNode)
            If pTreeNode.TreeNodeClass Is Nothing Then
              pTreeNode.RemoveFromKeyBoard()
            Else
              Dim pMenu As Menu.IMenu = pTreeNode.TreeNodeClass.Menu(pTreeNode)

              If Not pMenu Is Nothing Then
                Dim pMenuItem As Menu.IMenuItem

                For i As Integer = 0 To CType(pMenu, System.Windows.Forms.Menu).MenuItems.Count - 1
                  pMenuItem = CType(CType(pMenu, System.Windows.Forms.Menu).MenuItems.Item(i), Menu.IMenuItem)

                  If TypeOf pMenuItem Is Menu.MenuItemDelete Then
                    CType(pMenuItem, System.Windows.Forms.MenuItem).PerformClick()
                    Exit For
                  End If
                Next
              End If
            End If
          End If
        End If
      End If
    End Sub

#End Region

#Region "Edit"

    ''' <summary>
    ''' Before the edit, the base raises BeforeLabelEdit first and the node sees the arguments
    ''' afterwards. After the edit, the order is reversed: the node sees them first, then the base
    ''' raises AfterLabelEdit.
    ''' </summary>
    Protected Overrides Sub OnBeforeLabelEdit(ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
      MyBase.OnBeforeLabelEdit(e)

      Dim pNode As TreeNode = CType(e.Node, TreeNode)

      If Not pNode Is Nothing Then pNode.OnBeginLabelEdit(e)
    End Sub

    Protected Overrides Sub OnAfterLabelEdit(ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
      Dim pNode As TreeNode = CType(e.Node, TreeNode)

      If Not pNode Is Nothing Then pNode.OnEndLabelEdit(e)
      MyBase.OnAfterLabelEdit(e)
    End Sub

#End Region

#Region "Drag'n'drop"

    ''' <summary>
    ''' Handles left-button drags only. The dragged node's bounds are recorded as the highlight
    ''' rectangle before OnItemDrag runs, and the highlight is removed once OnItemDrag returns.
    ''' </summary>
    Private Sub TreeView_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles Me.ItemDrag

      If e.Button = Windows.Forms.MouseButtons.Left Then
        Dim pNode As TreeNode = CType(e.Item, TreeNode)


        If Not pNode Is Nothing Then
          If m_dragDropHighlight Then m_highlightRect = pNode.Bounds
          pNode.OnItemDrag(e)

          'Remove Highlighted Node
          Call UnhighlightNode(pNode)
        End If
      End If
    End Sub


    ''' <summary>
    ''' pPointBottom is the pointer's distance above the bottom edge. In the lower half the next
    ''' visible node is revealed, scrolling down; in the upper half the previous one is revealed.
    ''' For a 200-pixel-high tree, y 180 gives 20 and scrolls down, y 10 gives 190 and scrolls up,
    ''' and y 100 gives 100, which matches neither range.
    ''' </summary>
    Private Sub TreeView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
      ' Default behavior is no drop is possible.

      e.Effect = DragDropEffects.None

      ' Scroll the TreeView if needed.
      Dim pPointTV As Point = Me.PointToClient(New Point(e.X, e.Y))
      Dim pPointBottom As Integer = Me.Height - pPointTV.Y

      If pPointBottom < Me.Height / 2 And pPointBottom > 0 Then
        Dim pTreeNode As TreeNode = CType(Me.GetNodeAt(pPointTV.X, pPointTV.Y), TreeNode)
        If Not pTreeNode Is Nothing AndAlso Not pTreeNode.NextVisibleNode Is Nothing Then _
        pTreeNode.NextVisibleNode.EnsureVisible()
      End If

      If pPointBottom > Me.Height / 2 And pPointBottom < Me.Height Then
        Dim pTreeNode As TreeNode = CType(Me.GetNodeAt(pPointTV.X, pPointTV.Y), TreeNode)
        If Not pTreeNode Is Nothing AndAlso Not pTreeNode.PrevVisibleNode Is Nothing Then _
        pTreeNode.PrevVisibleNode.EnsureVisible()
      End If

      ' The node under the pointer decides the effect through OnDragOver and is highlighted for
      ' it; over empty space the effect stays None.
      Dim pPoint As Point = Me.PointToClient(New Point(e.X, e.Y))
      Dim pNode As TreeNode = CType(Me.GetNodeAt(pPoint), TreeNode)

      If Not pNode Is Nothing Then
        Try

          e.Effect = pNode.OnDragOver(e)
          ' Highlight the dropNode.
          Call HighlightNode(pNode, e.Effect)

        Finally
        End Try
      End If

      ' Unhighlight any node if allowed drop is not possible.
      If e.Effect = DragDropEffects.None Then
        ' For a node, the rectangle is only repainted and stays stored, so the next HighlightNode
        ' call on that same node returns early.
        Call UnhighlightNode(pNode)
      End If
    End Sub

    ''' <summary>
    ''' The drop goes to the node under the pointer, under a wait cursor. The cursor and effect are
    ''' reset in Finally whether OnDragDrop succeeds or throws.
    ''' </summary>
    Private Sub TreeView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop

      Dim pPoint As Point = Me.PointToClient(New Point(e.X, e.Y))
      Dim pNode As TreeNode = CType(Me.GetNodeAt(pPoint), TreeNode)

      If Not pNode Is Nothing Then
        ' Set effect to None, so TreeView DoDragDrop method won't
        ' try to remove an anyway moved node.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Try
          e.Effect = pNode.OnDragDrop(e)
          Call UnhighlightNode(CType(Nothing, TreeNode))
        Finally
          e.Effect = DragDropEffects.None
          System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try

      End If
    End Sub

    ' Handle event when dragged data enters a treenode.
    Private Sub TreeView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
      ' Every effect is offered on entry; DragOver then narrows it for each node.
      e.Effect = DragDropEffects.All
    End Sub

    ' Handle event when dragged data leaves a treenode.
    Private Sub TreeView_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DragLeave
      Call UnhighlightNode(CType(Nothing, TreeNode))
    End Sub

    ' Highlight the node with desired color.
    Protected Sub HighlightNode(ByVal node As TreeNode, ByVal effect As DragDropEffects)
      ' Paints a translucent rectangle straight onto the control's window over node.Bounds.
      ' Nothing keeps it, so the repaint that Invalidate triggers erases it. A Nothing node clears
      ' the highlight instead. The call is skipped when highlighting is off or the same bounds are
      ' already current. Otherwise the old rectangle is invalidated and the new bounds are
      ' recorded even when effect is None, in which case nothing is painted.
      If node Is Nothing Then
        Call UnhighlightNode(Nothing)
        Exit Sub
      End If

      If Not m_dragDropHighlight OrElse m_highlightRect.Equals(node.Bounds) Then _
          Exit Sub

      If Not m_highlightRect.Equals(Rectangle.Empty) Then
        'Remove previous highlighted rectangle and unused rectangle
        Me.Invalidate(m_highlightRect)
      End If


      ' Set new highlighted rectangle.
      m_highlightRect = node.Bounds

      ' Only highlight if allowed.
      If effect = DragDropEffects.None Then Exit Sub

      ' Highlight the node with the desired colour.
      Using the_g As Graphics = Graphics.FromHwnd(Me.Handle)
        Using the_brush As New SolidBrush(Color.FromArgb(128, m_dragDropColor))
          the_g.FillRectangle(the_brush, m_highlightRect)
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Invalidates the current highlight so the next paint erases it. The stored rectangle is
    ''' cleared only when node is Nothing.
    ''' </summary>
    Protected Sub UnhighlightNode(ByVal node As TreeNode)
      If Not m_dragDropHighlight OrElse m_highlightRect.Equals(Rectangle.Empty) Then Exit Sub

      ' Remove highlighted rectangle.
      Me.Invalidate(m_highlightRect)
      If node Is Nothing Then m_highlightRect = System.Drawing.Rectangle.Empty
    End Sub

#End Region


#Region "Tools"

    ''' <summary>
    ''' A row is added only when HasPrivilege returns True for the value passed here. Subclasses can
    ''' override this with their own test.
    ''' </summary>
    Protected Overridable Function IsFiltered(ByVal pRow As Data.IRow) As Boolean
      Return pRow.HasPrivilege(1D)
    End Function

    ''' <summary>
    ''' Each Create helper passes the attribute names assembly_name and class_name to CreateInstance
    ''' and creates the result with this tree as parent. A Nothing element or a failed instantiation
    ''' leaves the field Nothing.
    ''' </summary>
    Protected Sub CreateFillerManager(ByVal pXMLElement As System.Xml.XmlElement)
      If pXMLElement Is Nothing Then Exit Sub

      Dim pXML As New Welvoto.Topoforms.Engine.API.XML(pXMLElement)

      m_fillerManager = pXML.CreateInstance(  _
          "assembly_name", "class_name", Nothing)

      If m_fillerManager IsNot Nothing Then _
          m_fillerManager.Create(Me, pXMLElement)
    End Sub

    ''' <summary>
    ''' The node classes get this tree as parent, and TreeNodeClasses hands it on to every
    ''' TreeNodeClass, whose TreeView property relies on it.
    ''' </summary>
    Protected Sub CreateTreeNodeClasses(ByVal pXMLElement As System.Xml.XmlElement)
      If pXMLElement Is Nothing Then Exit Sub

      Dim pXML As New Welvoto.Topoforms.Engine.API.XML(pXMLElement)

      m_treeNodeClasses = pXML.CreateInstance(  _
          "assembly_name", "class_name", Nothing)

      If m_treeNodeClasses IsNot Nothing Then _
          m_treeNodeClasses.Create(Me, pXMLElement)
    End Sub

    ''' <summary>
    ''' The wrapper's ImageList becomes the control's ImageList, which node image indexes refer to.
    ''' </summary>
    Protected Sub CreateImageList(ByVal pXMLElement As System.Xml.XmlElement)
      If pXMLElement Is Nothing Then Exit Sub

      Dim pXML As New Welvoto.Topoforms.Engine.API.XML(pXMLElement)

      m_imageList = CType(pXML.CreateInstance(  _
          "assembly_name", "class_name", Nothing), IImageList)

      If Not m_imageList Is Nothing Then
        m_imageList.Create(Me, pXMLElement)
        Me.ImageList = m_imageList.ImageList
      End If
    End Sub

    ''' <summary>
    ''' The overlay list becomes the control's StateImageList, which SetNodeOverlay indexes into.
    ''' </summary>
    Protected Sub CreateOverlayImageList(ByVal pXMLElement As System.Xml.XmlElement)
      If pXMLElement Is Nothing Then Exit Sub

      Dim pXML As New Welvoto.Topoforms.Engine.API.XML(pXMLElement)
      Dim imageIndex As Integer

      m_overlayImageList = CType(pXML.CreateInstance(  _
          "assembly_name", "class_name", Nothing), IImageList)

      If Not m_overlayImageList Is Nothing Then
        m_overlayImageList.Create(Me, pXMLElement)
        Me.StateImageList = m_overlayImageList.ImageList

        ' Each overlay image is also added to the main list under its own name, so that name can
        ' serve as a node icon too. This happens only when m_imageList is set, which needs an
        ' image_list_node in the XML.
        If m_imageList IsNot Nothing Then
          For index As Integer = 0 To m_overlayImageList.ImageList.Images.Count - 1
            imageIndex = m_imageList.AddImage(m_overlayImageList.ImageName(index),
              m_overlayImageList.ImageList.Images(index))
          Next
        End If
      End If
    End Sub

    ''' <summary>
    ''' The tree's own menu, which the mouse-down handler shows on a right click over empty space.
    ''' </summary>
    Protected Sub CreateContextMenu(ByVal pXMLElement As System.Xml.XmlElement)
      If pXMLElement Is Nothing Then Exit Sub

      Dim pXML As New Welvoto.Topoforms.Engine.API.XML(pXMLElement)

      m_contextMenu = CType(pXML.CreateInstance(  _
          "assembly_name", "class_name", Nothing), Menu.IMenu)

      If m_contextMenu IsNot Nothing Then
        m_contextMenu.Create(Me, pXMLElement)
      End If
    End Sub

    ''' <summary>
    ''' Writes each node's text to the trace output depth first, indenting two more spaces per
    ''' level; a Nothing collection ends the recursion.
    ''' </summary>
    Friend Shared Sub TraceNodes(ByVal pNodes As TreeNodeCollection, ByVal Space As String)
      If pNodes Is Nothing Then Exit Sub

      For Each pNode As TreeNode In pNodes
        Diagnostics.Trace.WriteLine(Space + pNode.Text)
        TraceNodes(pNode.Nodes, Space + "  ")
      Next

    End Sub

#End Region

End Class

End Namespace
