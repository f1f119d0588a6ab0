' Maps data rows to tree nodes for the tree view. TreeNodeClasses is a Hashtable that reads each
' child element of its XML, creates a binder from it, and files the binders in ArrayLists keyed by
' their row class name. When a row arrives, it looks up the list under the row object's full type
' name and lets the first binder that accepts the row build the node; other row events are passed
' to the binders in turn. TreeNodeClass is such a binder: it decides whether a row belongs to it,
' builds the node object, and supplies the node's context menu, class row and child classes.
' WaitingNode is a placeholder child that loads its parent's real children once it becomes
' visible.
Imports Welvoto.Topoforms.Engine.Binding.Control
Imports Welvoto.Topoforms.Engine.API

Namespace Control.TreeView

  ''' <summary>
  ''' Placeholder child put under a node whose children have not been loaded yet. TreeView.Populate
  ''' adds one when called with a negative depth, so the parent can be expanded without its child
  ''' rows having been read.
  ''' </summary>
  Public Class WaitingNode
    Inherits TreeNode

    Public Sub New()

    End Sub

    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
      MyBase.Create(Parent, XMLElement)
    End Sub

    Public Overrides Sub Destroy()
      MyBase.Destroy()
    End Sub

    ''' <summary>
    ''' Called by the tree's AfterExpand handler for each child of the expanded node. It fills the
    ''' parent with depth 0, which loads one level of real children and gives each of them its own
    ''' placeholder check. Populate also removes this node when it is the parent's first child, and
    ''' the final Remove detaches it otherwise. EndUpdate sits in Finally so drawing resumes even if
    ''' filling throws. The tree must be a System.Windows.Forms.TreeView, since it is cast to one.
    ''' </summary>
    Public Overrides Sub OnBecomeVisible()
      Application.DoEvents()
      Dim pNode As TreeNode
      pNode = Parent
      Dim pTree As ITreeView
      pTree = TreeView
      CType(pTree, System.Windows.Forms.TreeView).BeginUpdate()
      Try
        pTree.Populate(pNode, 0)
      Finally
        CType(pTree, System.Windows.Forms.TreeView).EndUpdate()
      End Try
      Remove()
    End Sub

    ''' <summary>
    ''' Runs from TreeView.AddNode after insertion, when TreeView is already set. The label is the
    ''' tree's waiting_text attribute, stored when the tree was created. While the node is not in a
    ''' tree, TreeView is Nothing and the text is left unchanged.
    ''' </summary>
    Public Overrides Sub OnAdd()
      If (TreeView IsNot Nothing) Then
        Dim pTree As ITreeView
        pTree = CType(TreeView, ITreeView)
        Text = CStr(CType(pTree, IObject).Attribute("waiting_text", Nothing))
      End If
    End Sub

  End Class

  ''' <summary>
  ''' Keys are row class names as returned by each binder's RowClassName. Values are ArrayLists of
  ''' binders in the order their elements appear in the XML. Several binders may share a key;
  ''' IsClassName then chooses among them.
  ''' </summary>
  Public Class TreeNodeClasses

    Inherits Hashtable
    Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver

    ''' <summary>
    ''' Object this collection was created for. It is handed on unchanged as the parent of every
    ''' binder, and it supplies Workspace.
    ''' </summary>
    Protected m_pParent As IObject
    Protected m_pXmlElement As System.Xml.XmlElement
    Protected m_pAttributes As Hashtable

    Public Sub New()
      m_pAttributes = New Hashtable
    End Sub

    ''' <summary>
    ''' Must run before any binding. It stores the parent and element first, because
    ''' CreateCollection needs both to build the binder lists.
    ''' </summary>
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.Create
      m_pParent = Parent
      m_pXmlElement = XMLElement
      CreateCollection()
    End Sub

    ''' <summary>
    ''' Destroys every binder in every list, then empties each list and finally the table itself,
    ''' leaving no binders behind.
    ''' </summary>
    Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.Destroy

      Dim m_pNodeClass As IObject
      Dim pNodeClassList As ArrayList

      For Each pEntry As DictionaryEntry In Me

        pNodeClassList = pEntry.Value

        For Each m_pNodeClass In pNodeClassList
          m_pNodeClass.Destroy()
        Next

        pNodeClassList.Clear()

      Next pEntry

      Clear()

    End Sub

    ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.Identifier
      Get
        Return String.Empty
      End Get
    End Property

    ''' <summary>
    ''' Returns the default both when the name is absent and when the lookup throws, as
    ''' Hashtable.Contains does for a Nothing name.
    ''' </summary>
    ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.Attribute
      Get
        Try
          If Not m_pAttributes.Contains(Name) Then
            Return [default]
          End If
          Return m_pAttributes(Name)
        Catch
          Return [default]
        End Try

      End Get
    End Property

    ''' <summary>
    ''' Nothing unless the parent is a data object; otherwise the parent's workspace is passed
    ''' through.
    ''' </summary>
    ReadOnly Property Workspace() As Data.IWorkspace Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.Workspace
      Get
        If (m_pParent Is Nothing) OrElse (Not TypeOf m_pParent Is Data.IDataObject) Then
          Return Nothing
        End If
        Return CType(m_pParent, Data.IDataObject).Workspace
      End Get
    End Property

    ''' <summary>
    ''' Only the first row picks the binder. The full .NET type name of its object is looked up as a
    ''' key (Hashtable.Item gives Nothing for a missing key). Within that list, the first binder
    ''' whose IsClassName accepts the row binds all the rows. For example, with two binders under
    ''' the same type name, the first filtering on a field value and the second without a filter, a
    ''' matching row goes to the first and any other row to the second. Empty input, an unknown
    ''' type, or a row no binder accepts gives Nothing.
    ''' </summary>
    Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.BindData

      If (pRows Is Nothing) OrElse (pRows.Length = 0) Then Return Nothing
      Dim pNodeClassList As ArrayList
      Dim pTreeNodeClass As Binding.Control.IBinder
      pNodeClassList = Me.Item(pRows(0).GetType.FullName)

      If (pNodeClassList IsNot Nothing) Then
        For Each pTreeNodeClass In pNodeClassList
          If pTreeNodeClass.IsClassName(pRows(0)) Then
            Return CType(pTreeNodeClass, Binding.IDataReceiver).BindData(pRows)
          End If
        Next
      End If

      Return Nothing

    End Function

    ''' <summary>
    ''' Same dispatch as BindData, forwarding to the chosen binder's BindNewData.
    ''' </summary>
    Function BindNewData(ByVal pRows() As Data.IRow) As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.BindNewData

      If (pRows Is Nothing) OrElse (pRows.Length = 0) Then Return Nothing
      Dim pNodeClassList As ArrayList
      Dim pTreeNodeClass As Binding.Control.IBinder
      pNodeClassList = Me.Item(pRows(0).GetType.FullName)

      If (pNodeClassList IsNot Nothing) Then
        For Each pTreeNodeClass In pNodeClassList
          If pTreeNodeClass.IsClassName(pRows(0)) Then
            Return CType(pTreeNodeClass, Binding.IDataReceiver).BindNewData(pRows)
          End If
        Next
      End If

      Return Nothing

    End Function

    ''' <summary>
    ''' Sent to every binder of every list, unlike the binding calls, which reach one binder.
    ''' Hashtable enumeration order decides the sequence.
    ''' </summary>
    Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As Binding.transactionAction) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.UnbindData

      Dim pNodeClassList As ArrayList
      Dim pTreeNodeClass As Binding.Control.IBinder

      For Each pEntry As DictionaryEntry In Me

        pNodeClassList = pEntry.Value
        For Each pTreeNodeClass In pNodeClassList
          CType(pTreeNodeClass, Binding.IDataReceiver).UnbindData(pRows, eTransaction)
        Next

      Next pEntry

    End Sub

    ''' <summary>
    ''' Stops at the first binder that sets cancel; the flag is checked before each list and before
    ''' each binder. Hashtable order is not defined, so which binders ran before the cancel is not
    ''' fixed either.
    ''' </summary>
    Sub UpdateRow(ByRef cancel As Boolean) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.UpdateRow

      Dim pNodeClassList As ArrayList
      Dim pTreeNodeClass As Binding.Control.IBinder

      For Each pEntry As DictionaryEntry In Me
        If cancel Then Exit For
        pNodeClassList = pEntry.Value
        For Each pTreeNodeClass In pNodeClassList
          If cancel Then Exit For
          CType(pTreeNodeClass, Binding.IDataReceiver).UpdateRow(cancel)
        Next
      Next pEntry

    End Sub

    ''' <summary>
    ''' UndoRow, AddRow, CopyRow and RefreshRow share this pattern: every binder receives the call
    ''' and no result is gathered.
    ''' </summary>
    Sub UndoRow() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.UndoRow

      Dim pNodeClassList As ArrayList
      Dim pTreeNodeClass As Binding.Control.IBinder
      For Each pEntry As DictionaryEntry In Me

        pNodeClassList = pEntry.Value
        For Each pTreeNodeClass In pNodeClassList
          CType(pTreeNodeClass, Binding.IDataReceiver).UndoRow()
        Next
      Next pEntry


    End Sub

    Sub AddRow() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.AddRow

      Dim pNodeClassList As ArrayList
      Dim pTreeNodeClass As Binding.Control.IBinder
      For Each pEntry As DictionaryEntry In Me

        pNodeClassList = pEntry.Value
        For Each pTreeNodeClass In pNodeClassList
          CType(pTreeNodeClass, Binding.IDataReceiver).AddRow()
        Next
      Next pEntry

    End Sub

    Sub CopyRow(ByVal pRowToCopy As Data.IRow) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.CopyRow

      Dim pNodeClassList As ArrayList
      Dim pTreeNodeClass As Binding.Control.IBinder
      For Each pEntry As DictionaryEntry In Me

        pNodeClassList = pEntry.Value
        For Each pTreeNodeClass In pNodeClassList
          CType(pTreeNodeClass, Binding.IDataReceiver).CopyRow(pRowToCopy)
        Next
      Next pEntry

    End Sub

    ''' <summary>
    ''' Same cancel rule as UpdateRow: enumeration ends as soon as a binder sets cancel to True.
    ''' </summary>
    Sub DeleteRow(ByRef cancel As Boolean) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.DeleteRow

      Dim pNodeClassList As ArrayList
      Dim pTreeNodeClass As Binding.Control.IBinder

      For Each pEntry As DictionaryEntry In Me
        If cancel Then Exit For
        pNodeClassList = pEntry.Value
        For Each pTreeNodeClass In pNodeClassList
          If cancel Then Exit For
          CType(pTreeNodeClass, Binding.IDataReceiver).DeleteRow(cancel)
        Next
      Next pEntry

    End Sub

    Sub RefreshRow() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.RefreshRow

      Dim pNodeClassList As ArrayList
      Dim pTreeNodeClass As Binding.Control.IBinder

      For Each pEntry As DictionaryEntry In Me
        pNodeClassList = pEntry.Value
        For Each pTreeNodeClass In pNodeClassList
          CType(pTreeNodeClass, Binding.IDataReceiver).RefreshRow()
        Next
      Next pEntry

    End Sub

    ''' <summary>
    ''' Asks binders in turn until one clears propagate. The value returned is the answer of the
    ''' last binder asked, so a later binder's answer replaces an earlier one. If propagate is False
    ''' on entry, no binder is asked and Nothing is returned.
    ''' </summary>
    Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.GetInfoRow

      Dim pNodeClassList As ArrayList
      Dim pTreeNodeClass As Binding.Control.IBinder
      Dim Result As Object = Nothing

      For Each pEntry As DictionaryEntry In Me

        If Not propagate Then Exit For
        pNodeClassList = pEntry.Value

        For Each pTreeNodeClass In pNodeClassList
          If Not propagate Then Exit For
          Result = CType(pTreeNodeClass, Binding.IDataReceiver).GetInfoRow(name, propagate, params)
        Next
      Next pEntry

      Return Result

    End Function

    'functions not supported by this class
    Sub Locate() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.Locate

      ' Locate, AddToSelection and SetRelated each throw NotSupportedException, with %0 in the
      ' resource text replaced by this object's Name attribute.
      Throw New NotSupportedException(ResMan.GetString("ERR_CONTROL_CANNOT_LOCATE").Replace("%0", CStr(Attribute("Name"))))

    End Sub

    Sub AddToSelection() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.AddToSelection

      Throw New NotSupportedException(ResMan.GetString("ERR_CONTROL_CANNOT_ADDSELECTION").Replace("%0", CStr(Attribute("Name"))))

    End Sub

    Sub SetRelated(ByVal relatedRow As Data.IRow) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.SetRelated

      Throw New NotSupportedException(ResMan.GetString("ERR_CONTROL_CANNOT_SETPARENT").Replace("%0", CStr(Attribute("Name"))))

    End Sub

    ''' <summary>
    ''' The collection holds no rows of its own, so Nothing is returned.
    ''' </summary>
    Function GetBindedRows() As Data.IRow() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.GetBindedRows
      Return Nothing
    End Function

    ''' <summary>
    ''' Builds the binder lists from the child elements of m_pXmlElement. Comments, text and other
    ''' non-element children are skipped, and so is a child whose class cannot be instantiated. Each
    ''' binder is created with m_pParent, not this collection, as its parent. Create must run before
    ''' RowClassName is read, since for TreeNodeClass that name is loaded in Create. A new list is
    ''' made the first time a name appears. With children A and B naming the same row class, the
    ''' list holds A then B, the order BindData tries them.
    ''' </summary>
    Protected Sub CreateCollection()

      If m_pXmlElement Is Nothing Then Exit Sub

      Dim pNode As System.Xml.XmlNode
      Dim pTreeNodeClass As Binding.Control.IBinder
      ' One XML helper is reused; its XMLElement is pointed at each child element in turn.
      Dim pXML As New XML(Nothing)
      Dim pNodeClassList As ArrayList
      pNodeClassList = Nothing

      For Each pNode In m_pXmlElement.ChildNodes

        If pNode.NodeType = System.Xml.XmlNodeType.Element Then
          pXML.XMLElement = CType(pNode, System.Xml.XmlElement)

          If pXML.XMLElement IsNot Nothing Then
            pTreeNodeClass = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), Binding.Control.IBinder)

            If (pTreeNodeClass IsNot Nothing) Then

              CType(pTreeNodeClass, IObject).Create(m_pParent, pNode)
              pNodeClassList = Me.Item(pTreeNodeClass.RowClassName)

              If pNodeClassList Is Nothing Then
                pNodeClassList = New ArrayList
                Me.Add(pTreeNodeClass.RowClassName, pNodeClassList)
              End If

              pNodeClassList.Add(pTreeNodeClass)

            End If
          End If
        End If

      Next pNode

    End Sub

  End Class

  ''' <summary>
  ''' Binder for one kind of tree node, described by one child element of the tree_node_classes
  ''' element. BindData makes a new node object of the type given by node_assembly_name and
  ''' node_class_name and attaches the binder classes' binding types to it. IsClassName decides
  ''' whether a row belongs here. The row request, child-class request and context menu come from
  ''' referenced tags in the same element.
  ''' </summary>
  Public Class TreeNodeClass
    Inherits Welvoto.Topoforms.Engine.Binding.Control.Binder
    Implements ITreeNodeClass

    ''' <summary>
    ''' Optional request mapping a row to another row. IsClassName reads the filter field from the
    ''' mapped row, and ClassRow returns that row.
    ''' </summary>
    Protected m_rowRequest As Tool.IRowRequest
    ''' <summary>
    ''' Optional request whose rows ChildClasses returns for a given row.
    ''' </summary>
    Protected m_childNodeClassesRequest As Tool.IRowRequest
    Protected m_contextMenu As Welvoto.Topoforms.Engine.Control.Menu.IMenu

    Public Sub New()
      MyBase.New
    End Sub

    ''' <summary>
    ''' Base Create runs first; the attributes below are then stored in m_pAttributes. When the
    ''' element has no selected_image attribute, selected_image takes the value already stored for
    ''' image, so the node shows the same icon whether selected or not. Custom attributes are added
    ''' last because they skip every name stored before them.
    ''' </summary>
    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)

      MyBase.Create(Parent, XMLElement)
      Dim pXML As New XML(XMLElement)

      pXML.SetAttribute(m_pAttributes, "node_assembly_name", Nothing, "empty")
      pXML.SetAttribute(m_pAttributes, "node_class_name", Nothing, "empty")

      pXML.SetAttribute(m_pAttributes, "image", Nothing, "empty")
      If XMLElement.HasAttribute("selected_image") Then
        pXML.SetAttribute(m_pAttributes, "selected_image", Nothing, "empty")
      Else
        m_pAttributes("selected_image") = Attribute("image")
      End If

      pXML.SetAttribute(m_pAttributes, "referenced_overlay_image", Nothing, "empty")

      ' para exportar datos
      pXML.SetAttribute(m_pAttributes, "exported_overlay_image", "exported", "empty")
      pXML.SetAttribute(m_pAttributes, "archived_overlay_image", "archived", "empty")
      pXML.SetAttribute(m_pAttributes, "exported_ref_overlay_image", "exported_ref", "empty")
      pXML.SetAttribute(m_pAttributes, "archived_ref_overlay_image", "archived_ref", "empty")

      pXML.SetAttribute(m_pAttributes, "row_class_name", String.Empty, "empty")
      ' add row field to control association between nodes and rows
      pXML.SetAttribute(m_pAttributes, "row_field_name", Nothing, "empty")
      pXML.SetAttribute(m_pAttributes, "row_field_value", Nothing, "empty")

      CreateRequestRow(pXML.LoadReferenceTag("request_row_node", False, False, True))
      CreateRequestChildNodeClasses(pXML.LoadReferenceTag("request_child_node_classes_node", False, False, True))
      CreateContextMenu(pXML.LoadReferenceTag("context_menu_node", False, False, True))

      AddCustomAttributes()

    End Sub

    ''' <summary>
    ''' The base part is destroyed first, then the owned sub-objects; each of them is Nothing when
    ''' it was not configured.
    ''' </summary>
    Public Overrides Sub Destroy()

      MyBase.Destroy()

      If m_rowRequest IsNot Nothing Then m_rowRequest.Destroy()
      If m_childNodeClassesRequest IsNot Nothing Then m_childNodeClassesRequest.Destroy()
      If m_contextMenu IsNot Nothing Then m_contextMenu.Destroy()

    End Sub

    ''' <summary>
    ''' Builds a new node for the rows, or returns Nothing when there are no binder classes or no
    ''' node object could be made. Any earlier binding is released first. Then each binder class
    ''' makes a binding type for the node, binds the rows into it and registers it on the node. The
    ''' node returned here is what TreeNodeClasses.BindData hands to TreeView.AddNode, which sets
    ''' its Data and inserts it.
    ''' </summary>
    Public Overrides Function BindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object

      If m_pBinderClasses Is Nothing Then Return Nothing
      UnbindData(Nothing, Binding.transactionAction.None)

      Dim pBinderClass As Welvoto.Topoforms.Engine.Binding.Class.IClass
      Dim pBinderType As Binding.Type.IObject
      Dim pBindingObject As Object = GetBindingObject()

      If pBindingObject Is Nothing Then Return Nothing

      For Each pBinderClass In m_pBinderClasses
        pBinderType = pBinderClass.CreateBindingType(pBindingObject)
        CType(pBinderType, Binding.IDataReceiver).BindData(pRows)
        pBindingObject.AddBinderType(pBinderType)
      Next

      Return pBindingObject

    End Function

    ''' <summary>
    ''' Without row_field_name or row_field_value, every non-Nothing row is accepted. Otherwise the
    ''' row is first mapped through the row request when one exists, and it is rejected if that
    ''' yields Nothing. The named field of the resulting row must then equal row_field_value under
    ''' API.Data.IsEqual. For example, with row_field_name status and value 2, a row whose status
    ''' field holds 2 is accepted and one holding 3 is not.
    ''' </summary>
    Public Overrides Function IsClassName(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow) As Boolean

      If (pRow Is Nothing) Then Return False
      'check if row field exists
      If (Attribute("row_field_name") Is Nothing) OrElse _
              (Attribute("row_field_value") Is Nothing) Then Return True
      'if it exists, check value
      If m_rowRequest IsNot Nothing Then
        pRow = m_rowRequest.GetRow(pRow)
      End If
      If pRow Is Nothing Then Return False
      Return API.Data.IsEqual(pRow(CStr(Attribute("row_field_name"))), Attribute("row_field_value"))

    End Function

    ''' <summary>
    ''' Key under which TreeNodeClasses files this binder. It is compared with the full type name of
    ''' incoming row objects, so only an exact match is found.
    ''' </summary>
    Public Overrides ReadOnly Property RowClassName() As String
      Get
        Return CStr(Attribute("row_class_name"))
      End Get
    End Property

    ''' <summary>
    ''' Nothing for a Nothing row or when no row request is configured; otherwise the mapped row,
    ''' cast to IObjectClassRow.
    ''' </summary>
    ReadOnly Property ClassRow(ByVal row As Data.IRow) As Data.Hierarchic.IObjectClassRow Implements Welvoto.Topoforms.Engine.Control.TreeView.ITreeNodeClass.ClassRow
      Get
        If row Is Nothing Then Return Nothing
        If m_rowRequest Is Nothing Then Return Nothing
        Return CType(m_rowRequest.GetRow(row), Data.Hierarchic.IObjectClassRow)
      End Get
    End Property

    ''' <summary>
    ''' Never throws: a missing request or any exception from GetRows yields an empty array.
    ''' </summary>
    ReadOnly Property ChildClasses(ByVal row As Data.IRow) As Data.IRow() Implements Welvoto.Topoforms.Engine.Control.TreeView.ITreeNodeClass.ChildClasses
      Get

        Try
          If m_childNodeClassesRequest Is Nothing Then Return New Data.IRow() {}
          Return m_childNodeClassesRequest.GetRows(row)
        Catch
          Return New Data.IRow() {}
        End Try

      End Get
    End Property

    ''' <summary>
    ''' One menu instance serves every node of this class, so each call rebinds it. It is bound to
    ''' the node's Data, or to no rows when no node is given, then repopulated for that node and
    ''' returned. The tree's Delete key handler uses it to find the delete item.
    ''' </summary>
    ReadOnly Property Menu(ByVal pTreeNode As ITreeNode) As Welvoto.Topoforms.Engine.Control.Menu.IMenu Implements Welvoto.Topoforms.Engine.Control.TreeView.ITreeNodeClass.Menu
      Get

        If m_contextMenu Is Nothing Then Return Nothing
        If pTreeNode Is Nothing Then
          CType(m_contextMenu, Welvoto.Topoforms.Engine.Binding.IDataReceiver).BindData(New Data.IRow() {})
        Else
          CType(m_contextMenu, Welvoto.Topoforms.Engine.Binding.IDataReceiver).BindData(New Data.IRow() {pTreeNode.Data})
        End If
        m_contextMenu.Populate(pTreeNode)
        Return m_contextMenu

      End Get
    End Property

    ''' <summary>
    ''' Copies the remaining XML attributes as custom ones. When the element references another
    ''' element, that child's attributes are read instead. Names already stored, such as image or
    ''' row_class_name, are skipped. Any other name is stored with a custom: prefix, so an attribute
    ''' named tooltip is read back as Attribute("custom:tooltip").
    ''' </summary>
    Protected Sub AddCustomAttributes()

      If m_pXmlElement Is Nothing Then Exit Sub
      Dim pXML As New XML(m_pXmlElement)
      Dim xmlChild As System.Xml.XmlElement
      xmlChild = pXML.GetReferencedChild(m_pXmlElement)
      If xmlChild Is Nothing Then xmlChild = m_pXmlElement
      For indAttr As Integer = 0 To xmlChild.Attributes.Count - 1
        Dim name As String = xmlChild.Attributes(indAttr).Name
        If Not m_pAttributes.Contains(name) Then
          'add custom attribute
          m_pAttributes("custom:" & name) = pXML.LoadTag(name, "empty", False, False, True, Nothing)
        End If
      Next

    End Sub

    ''' <summary>
    ''' Left empty; binding types are made for each node in BindData instead.
    ''' </summary>
    Protected Overrides Sub CreateBindingType()


    End Sub

    ''' <summary>
    ''' Instantiates the node type named by node_assembly_name and node_class_name and creates it
    ''' with this binder as parent and the same XML element. Returns Nothing when the type cannot be
    ''' instantiated.
    ''' </summary>
    Protected Overrides Function GetBindingObject() As Object

      Dim pBinder As TreeNode
      pBinder = API.Assembly.CreateInstance(CStr(Attribute("node_assembly_name")), CStr(Attribute("node_class_name")), Nothing)
      If pBinder Is Nothing Then Return Nothing
      pBinder.Create(Me, m_pXmlElement)
      Return pBinder

    End Function

    ''' <summary>
    ''' Each of the three Create methods below leaves its field Nothing when given no element or
    ''' when the named class cannot be instantiated. Otherwise the new instance is created with this
    ''' binder as its parent.
    ''' </summary>
    Protected Sub CreateRequestRow(ByVal pXMLElement As System.Xml.XmlElement)

      If pXMLElement Is Nothing Then Exit Sub

      Dim pXML As New XML(pXMLElement)
      m_rowRequest = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), Tool.IRowRequest)

      If m_rowRequest IsNot Nothing Then
        m_rowRequest.Create(Me, pXMLElement)
      End If

    End Sub

    Protected Sub CreateRequestChildNodeClasses(ByVal pXMLElement As System.Xml.XmlElement)

      If pXMLElement Is Nothing Then Exit Sub
      Dim pXML As New XML(pXMLElement)
      m_childNodeClassesRequest = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), Tool.IRowRequest)

      If m_childNodeClassesRequest IsNot Nothing Then
        m_childNodeClassesRequest.Create(Me, pXMLElement)
      End If

    End Sub

    Protected Sub CreateContextMenu(ByVal pXMLElement As System.Xml.XmlElement)

      If pXMLElement Is Nothing Then Exit Sub
      Dim pXML As New XML(pXMLElement)
      m_contextMenu = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), Control.Menu.IMenu)

      If m_contextMenu IsNot Nothing Then
        m_contextMenu.Create(Me, pXMLElement)
      End If

    End Sub

    ''' <summary>
    ''' This is the parent given at Create. TreeNodeClasses passes the tree itself, so it is the
    ''' owning tree view. A parent that is not an ITreeView makes the cast throw
    ''' InvalidCastException.
    ''' </summary>
    Protected ReadOnly Property TreeView() As ITreeView
      Get
        Return CType(m_pParent, ITreeView)
      End Get
    End Property


  End Class

End Namespace
