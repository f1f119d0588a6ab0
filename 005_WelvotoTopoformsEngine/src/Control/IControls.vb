Imports System.Xml
Imports Welvoto.Topoforms.Engine.Data

' Contracts of the controls created from XML. The names under which the controls implement the
' data receiver (ITransactionListener, IRowHandler, ...) are parts of one contract: each inherits
' Binding.IDataReceiver, so a member implemented under any of these names is the receiver's own.

Namespace Binding
    ''' <summary>
    ''' These five declare no members, so a class can be cast to one only if it lists that
    ''' interface. IObjectControl lists all five, and IContainer lists only the first three.
    ''' </summary>
    Public Interface ITransactionListener
        Inherits IDataReceiver
    End Interface

    Public Interface ITransactionReceiver
        Inherits IDataReceiver
    End Interface

    Public Interface IDataSender
        Inherits IDataReceiver
    End Interface

    Public Interface IReceiver
        Inherits IDataReceiver
    End Interface

    Public Interface IDataEmitter
        Inherits IDataReceiver
    End Interface
End Namespace

Namespace Binding.Class
    ''' <summary>
    ''' The check boxes: receivers whose value is written by the box itself.
    ''' </summary>
    Public Interface ICheckBox
        Inherits Binding.Type.IObject
    End Interface
End Namespace

''' <summary>
''' An item shown by a control (list item, tree node, combo item, menu item) and bound to one row.
''' </summary>
Public Interface IControlItem
    Inherits Data.IDataObject

    ''' <summary>
    ''' Data holds the row the item is bound to and can be replaced after creation. Name and
    ''' ParentItem are read-only.
    ''' </summary>
    Property Data() As IRow
    ReadOnly Property Name() As String
    ReadOnly Property ParentItem() As IControlItem
    ''' <summary>
    ''' ChildClasses takes no row here. ITreeNodeClass and ISubListItemClass declare the same name
    ''' with a row argument.
    ''' </summary>
    ReadOnly Property ChildClasses() As IRow()
    ''' <summary>
    ''' SubListItemClass.BindData calls this late bound on each new sub-item, once per binder class.
    ''' It does so only after that type's own BindData has run on the rows.
    ''' </summary>
    Sub AddBinderType(ByVal pBinderType As Binding.Type.IObject)
End Interface

Namespace Control
    ''' <summary>
    ''' These are empty like the Binding markers. IObjectControl inherits all nine, from
    ''' IInformation to IControl, while IContainer inherits only IInformation and IControl.
    ''' </summary>
    Public Interface IInformation
        Inherits Binding.IDataReceiver
    End Interface
    Public Interface IRowHandler
        Inherits Binding.IDataReceiver
    End Interface
    Public Interface IAggregator
        Inherits Binding.IDataReceiver
    End Interface
    Public Interface ISynchronizable
        Inherits Binding.IDataReceiver
    End Interface
    Public Interface IBindable
        Inherits Binding.IDataReceiver
    End Interface
    Public Interface IEditable
        Inherits Binding.IDataReceiver
    End Interface
    Public Interface ISelectable
        Inherits Binding.IDataReceiver
    End Interface
    Public Interface IRelatedDataTarget
        Inherits Binding.IDataReceiver
    End Interface
    Public Interface IControl
        Inherits Binding.IDataReceiver
    End Interface

    ''' <summary>
    ''' A receiver that tells which rows it binds (IsClassName) and what it binds them to.
    ''' </summary>
    Public Interface IClassSender
        Inherits Binding.Control.IBinder
    End Interface
    ''' <summary>
    ''' Like IClassSender, this adds nothing to IBinder. IContainer inherits both, so a container is
    ''' an IBinder and, through IControl, an IDataReceiver.
    ''' </summary>
    Public Interface IDataControl
        Inherits Binding.Control.IBinder
    End Interface

    ''' <summary>
    ''' A bindable control: a binding type (receiver with AlwaysDisabled) under all its names.
    ''' </summary>
    Public Interface IObjectControl
        Inherits Binding.Type.IObject, Binding.ITransactionListener, Binding.ITransactionReceiver, Binding.IDataSender,
            Binding.IReceiver, Binding.IDataEmitter, IInformation, IRowHandler, IAggregator, ISynchronizable, IBindable,
            IEditable, ISelectable, IRelatedDataTarget, IControl
    End Interface

    ''' <summary>
    ''' A control that holds other controls (tab page, panel, group box, form).
    ''' </summary>
    Public Interface IContainer
        Inherits IClassSender, IDataControl, IControl, Binding.ITransactionListener, Binding.ITransactionReceiver,
            Binding.IDataSender, IInformation
    End Interface

    Public Interface IButton
        Inherits IObjectControl
        Sub [Click]()
        Sub Reset()
    End Interface
    Public Interface ITextBox
        Inherits IObjectControl
    End Interface
    ''' <summary>
    ''' ILabel, IDateTimePicker and IComboBoxOperator inherit Binding.Type.IObject directly. Unlike
    ''' IObjectControl types, they cannot be cast to marker names such as Control.IControl unless
    ''' their class lists them.
    ''' </summary>
    Public Interface ILabel
        Inherits Binding.Type.IObject
    End Interface
    Public Interface IRadioButton
        Inherits IObjectControl
    End Interface
    Public Interface IRichTextBox
        Inherits IObjectControl
    End Interface
    Public Interface IDateTimePicker
        Inherits Binding.Type.IObject
        ''' <summary>
        ''' DateValue is typed Object, so it can carry Nothing as well as a date.
        ''' </summary>
        Property DateValue() As Object
    End Interface
    Public Interface IComboBoxOperator
        Inherits Binding.Type.IObject
    End Interface
    Public Interface ITabControl
        Inherits IContainer
        Property tabControlVisible() As Boolean
        Property tabControlShow() As Boolean
    End Interface
    Public Interface IItemClasses
        Inherits Binding.IDataReceiver
    End Interface

    ''' <summary>
    ''' It inherits Engine.IObject, so the list is set up through Create from an XML element like
    ''' the other engine objects.
    ''' </summary>
    Public Interface IImageList
        Inherits Engine.IObject
        ReadOnly Property ImageList() As System.Windows.Forms.ImageList
        ''' <summary>
        ''' As the default property, imageList("name") reads as ImageIndex("name"). ImageName takes
        ''' an index and returns a name.
        ''' </summary>
        Default ReadOnly Property ImageIndex(ByVal imageName As String) As Int32
        ReadOnly Property ImageName(ByVal imageIndex As Int32) As String
        ''' <summary>
        ''' AddImage takes either an Icon or an Image under a name and returns an Int32. ITreeView
        ''' declares the same pair with Integer, which is the same type.
        ''' </summary>
        Function AddImage(ByVal name As String, ByVal icon As System.Drawing.Icon) As Int32
        Function AddImage(ByVal name As String, ByVal image As System.Drawing.Image) As Int32
    End Interface

    Public Interface IListItem
        Inherits IControlItem
        ''' <summary>
        ''' RequestData is a second, read-only row beside the inherited Data.
        ''' </summary>
        ReadOnly Property RequestData() As IRow
        ''' <summary>
        ''' cancel is ByRef, so an implementation can hand a cancel decision back to its caller.
        ''' ISubListItem and ITreeNode declare the same pair.
        ''' </summary>
        Sub OnAdding(ByRef cancel As Boolean)
        Sub OnAdd()
        Sub OnClick(ByVal pParent As System.Windows.Forms.Form)
        Sub OnDoubleClick(ByVal pParent As System.Windows.Forms.Form)
    End Interface
    Public Interface ISubListItem
        Inherits IControlItem
        ''' <summary>
        ''' ListItem is settable, unlike the read-only ParentItem that this interface also inherits
        ''' from IControlItem.
        ''' </summary>
        Property ListItem() As IListItem
        Sub OnAdding(ByRef cancel As Boolean)
        Sub OnAdd()
    End Interface
    Public Interface IListItemClass
        Inherits Binding.Control.IBinder
        ReadOnly Property DataSender() As Binding.IDataReceiver
        ReadOnly Property DataSenderClick() As Binding.IDataReceiver
        ReadOnly Property RowRequest() As Tool.IRowRequest
        ''' <summary>
        ''' The menu is chosen per list item. Because IListItem is an IControlItem, the same item
        ''' can be passed as linkedControl to the menu's Populate.
        ''' </summary>
        ReadOnly Property Menu(ByVal listItem As IListItem) As Menu.IMenu
    End Interface
    Public Interface ISubListItemClass
        Inherits Binding.Control.IBinder
        ''' <summary>
        ''' ClassRow and ChildClasses take the row to look up, unlike IControlItem.ChildClasses.
        ''' ITreeNodeClass declares the same two.
        ''' </summary>
        ReadOnly Property ClassRow(ByVal row As IRow) As Data.Hierarchic.IObjectClassRow
        ReadOnly Property ChildClasses(ByVal row As IRow) As IRow()
    End Interface
    Public Interface IListView
        Inherits IObjectControl
        Sub Populate(ByVal row As IRow)
        Function AddItem(ByVal row As IRow, ByVal bSelect As Boolean) As IListItem
        ''' <summary>
        ''' Inside Namespace Control, ListView resolves to the Control.ListView namespace, not the
        ''' WinForms control. This overload takes an item that is already built and returns nothing,
        ''' unlike the row overload.
        ''' </summary>
        Sub AddItem(ByVal item As ListView.ListItem)
    End Interface
End Namespace

Namespace Control.ComboBox
    Public Interface IComboItem
        Inherits IControlItem
        ''' <summary>
        ''' Code and Text are both typed Object, so either can hold any value or Nothing.
        ''' </summary>
        Property Code() As Object
        Property Text() As Object
        Sub Remove()
    End Interface
    Public Interface IComboBox
        Inherits IObjectControl
        Function AddItem(ByVal pRow As IRow) As IComboItem
        ''' <summary>
        ''' Built from a row, AddItem returns the new IComboItem. Given an existing item, it returns
        ''' an Integer instead.
        ''' </summary>
        Function AddItem(ByVal pComboItem As IComboItem) As Integer
        Sub RemoveItem(ByVal comboItem As IComboItem)
    End Interface
End Namespace

Namespace Control.Filler
    ''' <summary>
    ''' Row requests as a control sees them: reading the referenced rows, creating and relating.
    ''' </summary>
    Public Interface IReferenceControl
        Inherits Tool.IRowRequest
    End Interface
    ''' <summary>
    ''' This shares its name with Control.IControl. Inside Control.Filler the bare name means this
    ''' row-request interface, which is the one IManager below inherits.
    ''' </summary>
    Public Interface IControl
        Inherits Tool.IRowRequest
    End Interface
    ''' <summary>
    ''' This is unrelated to the top-level binding IManager, which is a data receiver. This one is
    ''' only a row request.
    ''' </summary>
    Public Interface IManager
        Inherits IReferenceControl, IControl
    End Interface
End Namespace

Namespace Control.Menu
    Public Interface IMenu
        Inherits Binding.IDataReceiver
        ''' <summary>
        ''' ContextMenu rebuilds its entries on every call, so the menu reflects only the most
        ''' recent linkedControl.
        ''' </summary>
        Sub Populate(ByVal linkedControl As IControlItem)
        Property AlwaysDisabled() As Boolean
    End Interface
    Public Interface IMenuItem
        Inherits Engine.IObject
        ''' <summary>
        ''' ContextMenu.Populate calls GenerateMenu only on entries that are also a
        ''' System.Windows.Forms.MenuItem. It then adds each such entry to the menu as it is.
        ''' </summary>
        Sub GenerateMenu(ByVal linkedControl As IControlItem)
        Sub AddBinderType(ByVal pBinderType As Binding.Type.IObject)
    End Interface
    Public Interface IMenuItems
        Inherits Data.IDataObject
        ''' <summary>
        ''' The result must be a MenuItem array, because ContextMenu.Populate casts it and adds the
        ''' entries in order with AddRange.
        ''' </summary>
        Function GetMenuItems(ByVal linkedControl As IControlItem) As MenuItem()
    End Interface
    ''' <summary>
    ''' Both parents resolve to IDataReceiver. Listing Control.IInformation lets an implementing
    ''' class also be cast to that marker.
    ''' </summary>
    Public Interface IMenuItemClasses
        Inherits Binding.IDataReceiver, Control.IInformation
    End Interface
End Namespace

Namespace Control.TreeView
    Public Interface ITreeNodeClass
        Inherits Binding.Control.IBinder
        ReadOnly Property ClassRow(ByVal row As IRow) As Data.Hierarchic.IObjectClassRow
        ReadOnly Property ChildClasses(ByVal row As IRow) As IRow()
        ''' <summary>
        ''' As with IListItemClass.Menu, the menu is chosen per node, and the node can be passed to
        ''' its Populate because ITreeNode is an IControlItem.
        ''' </summary>
        ReadOnly Property Menu(ByVal pTreeNode As ITreeNode) As Menu.IMenu
    End Interface

    Public Interface ITreeNode
        Inherits IControlItem
        ''' <summary>
        ''' Validated uses the standard sender and EventArgs signature, so handlers attach with
        ''' AddHandler as for a WinForms event.
        ''' </summary>
        Event Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        Property TreeNodeClass() As ITreeNodeClass
        Property Editable() As Boolean
        Property OverlayImageIndex() As Integer
        ReadOnly Property UniqueFullPath() As String
        ReadOnly Property IsPopulated() As Boolean
        Property Selected() As Boolean
        Property Reference() As Integer
        ReadOnly Property DragDropPrefix() As String
        Sub RemoveFromKeyBoard()
        Function CloneNode(ByVal bCloneChild As Boolean) As ITreeNode
        Sub OnBecomeVisible()
        ''' <summary>
        ''' Both arguments are ByRef, so the node can replace the parent TreeNode passed in as well
        ''' as set cancel.
        ''' </summary>
        Sub OnAdding(ByRef parent As TreeNode, ByRef cancel As Boolean)
        Sub OnAdd()
        Sub OnContextMenu()
        Sub OnDoubleClick()
        ''' <summary>
        ''' NodeLabelEditEventArgs carries the new Label and a CancelEdit flag, so these handlers
        ''' can inspect or reject an edit. Editable is a separate read-write property.
        ''' </summary>
        Sub OnBeginLabelEdit(ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
        Sub OnEndLabelEdit(ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
        ''' <summary>
        ''' The drag handlers are Functions that return a DragDropEffects value, so each node gives
        ''' its answer back to the caller.
        ''' </summary>
        Function OnItemDrag(ByVal e As System.Windows.Forms.ItemDragEventArgs) As System.Windows.Forms.DragDropEffects
        Function OnDragDrop(ByVal e As System.Windows.Forms.DragEventArgs) As System.Windows.Forms.DragDropEffects
        Function OnDragOver(ByVal e As System.Windows.Forms.DragEventArgs) As System.Windows.Forms.DragDropEffects
    End Interface

    Public Interface ITreeView
        Inherits IObjectControl
        ''' <summary>
        ''' As the default property, treeView("name") reads as ImageNameIndex("name").
        ''' </summary>
        Default ReadOnly Property ImageNameIndex(ByVal ImageName As String) As Integer
        ReadOnly Property OverlayImageNameIndex(ByVal ImageName As String) As Integer
        ''' <summary>
        ''' Depth is optional and is 0 when omitted. FindChild and FindChildNodeByData take the same
        ''' optional depth.
        ''' </summary>
        Sub Populate(ByVal pParentNode As TreeNode, Optional ByVal Depth As Integer = 0)
        ''' <summary>
        ''' Two AddNode overloads build a node from a row and return it, one of them at newIndex.
        ''' The third inserts an existing TreeNode at newIndex and returns nothing.
        ''' </summary>
        Function AddNode(ByVal pParentNode As TreeNode, ByVal pChildRow As IRow) As ITreeNode
        Function AddNode(ByVal pParentNode As TreeNode, ByVal pChildRow As IRow, ByVal newIndex As Integer) As ITreeNode
        Sub AddNode(ByVal pParentNode As TreeNode, ByVal pChildNode As TreeNode, ByVal newIndex As Integer)
        Function AddImage(ByVal name As String, ByVal icon As System.Drawing.Icon) As Integer
        Function AddImage(ByVal name As String, ByVal image As System.Drawing.Image) As Integer
        Sub SetNodeOverlay(ByVal node As TreeNode, ByVal overlayIndex As Integer)
        Function FindChild(ByVal parentNode As ITreeNode, ByVal childRow As IRow, Optional ByVal depth As Integer = 0) As ITreeNode
        ''' <summary>
        ''' This differs from FindChild only by populateNode, which comes before the optional depth.
        ''' </summary>
        Function FindChildNodeByData(ByVal parentNode As ITreeNode, ByVal childRow As IRow, ByVal populateNode As Boolean, Optional ByVal depth As Integer = 0) As ITreeNode
    End Interface
End Namespace
