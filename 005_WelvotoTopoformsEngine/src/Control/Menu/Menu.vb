' Turns menu configuration XML into menu items for data rows. MenuItems reads a referenced node
' and builds an IMenuItemClasses object from it. MenuItemClasses creates one binder per child
' element and files each binder in a Hashtable of lists, keyed by the binder's row class name.
' GetMenuItems sends each child-class row of a linked control through BindData, which picks the
' first binder in the row type's list whose IsClassName accepts the row. A MenuItemClass binder
' then creates the configured menu item and attaches one binding type per binding class, while the
' other row operations are sent to every stored binder, with cancel or propagate flags able to end
' the walk early.
Imports System.Xml
Imports Welvoto.Topoforms.Engine.Binding

Namespace Control.Menu
  ''' <summary>
  ''' Hashtable whose keys are row class names and whose values are ArrayLists of binders, filled
  ''' once by Create. Lookups use the FullName of the first bound row's runtime type, so a binder is
  ''' chosen only if its RowClassName equals that full type name. Hashtable enumeration order is not
  ''' fixed, so the broadcast methods reach the lists in no set order, though binders within one
  ''' list keep XML order.
  ''' </summary>
  Public Class MenuItemClasses
    Inherits Hashtable
    Implements IMenuItemClasses

    Protected m_pParent As IObject
    Protected m_pXmlElement As XmlElement
    Protected m_pAttributes As Hashtable

    ''' <summary>
    ''' Holds the rows from the last BindData or BindNewData call that had a non-empty array, even
    ''' when no binder matched; GetBindedRows returns them.
    ''' </summary>
    Protected m_pRows() As Data.IRow

    ''' <summary>
    ''' Parent and element must be stored before CreateCollection runs, because it hands m_pParent
    ''' to every binder it creates.
    ''' </summary>
    Public Sub Create(ByVal Parent As Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
      m_pParent = Parent
      m_pXmlElement = XMLElement

      Me.CreateCollection()
    End Sub

    ''' <summary>
    ''' Destroys each binder in every list, then empties the table, so a later BindData finds no
    ''' list and returns Nothing.
    ''' </summary>
    Public Sub Destroy() Implements IObject.Destroy
      With GetEnumerator()
        Dim item As DictionaryEntry
        Dim classItem As IObject
        Do While .MoveNext
          item = .Current
          For Each classItem In CType(item.Value, ArrayList)
            classItem.Destroy()
          Next
        Loop
      End With
      Me.Clear()
    End Sub
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
      Get
        Return String.Empty
      End Get
    End Property
    ''' <summary>
    ''' Any failure of the lookup, including a table that was never assigned, gives [default], the
    ''' same as a missing key.
    ''' </summary>
    Default Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
      Get
        Try
          If m_pAttributes.Contains(Name) = False Then Return [default]

          Return m_pAttributes.Item(Name)
        Catch ex As Exception
          Return [default]
        End Try
      End Get
    End Property
    Public ReadOnly Property Workspace() As Data.IWorkspace Implements Data.IDataObject.Workspace
      Get
        If m_pParent Is Nothing Then Return Nothing
        If Not (TypeOf (m_pParent) Is Data.IDataObject) Then Return Nothing

        Return CType(m_pParent, Data.IDataObject).Workspace
      End Get
    End Property

    ''' <summary>
    ''' Only pRows(0) chooses the binder: its type's full name picks the list, and the first binder
    ''' whose IsClassName accepts it receives the whole array, with later binders not asked. E.g. if
    ''' two binders share a key and the first rejects the row while the second accepts it, the
    ''' second binder's result is returned. No list or no match gives Nothing.
    ''' </summary>
    Public Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Binding.IDataReceiver.BindData
      If pRows Is Nothing Then Return Nothing
      If pRows.Length = 0 Then Return Nothing

      Me.m_pRows = pRows

      Dim classes As ArrayList = Me.Item(pRows(0).GetType.FullName)
      If classes Is Nothing = False Then
        For Each classItem As Binding.Control.IBinder In classes
          If classItem.IsClassName(pRows(0)) = True Then
            Return classItem.BindData(pRows)
          End If
        Next
      End If

      Return Nothing
    End Function
    ''' <summary>
    ''' Chooses the binder the same way as BindData, but passes the rows to the winner's
    ''' BindNewData.
    ''' </summary>
    Public Function BindNewData(ByVal pRows() As Data.IRow) As Object Implements Binding.IDataReceiver.BindNewData
      If pRows Is Nothing Then Return Nothing
      If pRows.Length = 0 Then Return Nothing

      Me.m_pRows = pRows

      Dim classes As ArrayList = Me.Item(pRows(0).GetType.FullName)
      If classes Is Nothing = False Then
        For Each classItem As Binding.Control.IBinder In classes
          If classItem.IsClassName(pRows(0)) = True Then
            Return classItem.BindNewData(pRows)
          End If
        Next
      End If

      Return Nothing
    End Function
    ''' <summary>
    ''' Unlike the binding calls, this reaches every binder under every key whatever the row type,
    ''' passing pRows and eTransaction on unchanged.
    ''' </summary>
    Public Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As Binding.transactionAction) Implements Binding.IDataReceiver.UnbindData
      With GetEnumerator()
        Dim item As DictionaryEntry
        Dim classes As ArrayList
        Do While .MoveNext
          item = .Current
          classes = item.Value
          For Each classItem As Binding.Control.IBinder In classes
            classItem.UnbindData(pRows, eTransaction)
          Next
        Loop
      End With
    End Sub
    ''' <summary>
    ''' cancel is ByRef and shared by all binders. Once any binder sets it True, the rest of that
    ''' list and all later lists are skipped, and the caller sees True.
    ''' </summary>
    Public Sub UpdateRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.UpdateRow
      With GetEnumerator()
        Dim item As DictionaryEntry
        Dim classes As ArrayList
        Do While .MoveNext
          item = .Current
          ' Checked before each list as well as before each binder, so a cancel raised in the
          ' previous list also ends the outer walk.
          If cancel = True Then Exit Do

          classes = item.Value
          For Each classItem As Binding.Control.IBinder In classes
            If cancel = True Then Exit For

            classItem.UpdateRow(cancel)
          Next
        Loop
      End With
    End Sub
    Public Sub UndoRow() Implements Binding.IDataReceiver.UndoRow
      With GetEnumerator()
        Dim item As DictionaryEntry
        Dim classes As ArrayList
        Do While .MoveNext
          item = .Current
          classes = item.Value
          For Each classItem As Binding.Control.IBinder In classes
            classItem.UndoRow()
          Next
        Loop
      End With
    End Sub
    Public Sub AddRow() Implements Binding.IDataReceiver.AddRow
      With GetEnumerator()
        Dim item As DictionaryEntry
        Dim classes As ArrayList
        Do While .MoveNext
          item = .Current
          classes = item.Value
          For Each classItem As Binding.Control.IBinder In classes
            classItem.AddRow()
          Next
        Loop
      End With
    End Sub
    Public Sub CopyRow(ByVal pRowToCopy As Data.IRow) Implements Binding.IDataReceiver.CopyRow
      With GetEnumerator()
        Dim item As DictionaryEntry
        Dim classes As ArrayList
        Do While .MoveNext
          item = .Current
          classes = item.Value
          For Each classItem As Binding.Control.IBinder In classes
            classItem.CopyRow(pRowToCopy)
          Next
        Loop
      End With
    End Sub
    ''' <summary>
    ''' Stops early like UpdateRow: the first binder to set cancel ends the walk.
    ''' </summary>
    Public Sub DeleteRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.DeleteRow
      With GetEnumerator()
        Dim item As DictionaryEntry
        Dim classes As ArrayList
        Do While .MoveNext
          item = .Current
          If cancel = True Then Exit Do

          classes = item.Value
          For Each classItem As Binding.Control.IBinder In classes
            If cancel = True Then Exit For

            classItem.DeleteRow(cancel)
          Next
        Loop
      End With
    End Sub
    Public Sub RefreshRow() Implements Binding.IDataReceiver.RefreshRow
      With GetEnumerator()
        Dim item As DictionaryEntry
        Dim classes As ArrayList
        Do While .MoveNext
          item = .Current
          classes = item.Value
          For Each classItem As Binding.Control.IBinder In classes
            classItem.RefreshRow()
          Next
        Loop
      End With
    End Sub
    ''' <summary>
    ''' Asks binders while propagate stays True, and each call may replace infoRow, so the result
    ''' comes from the last binder asked. If propagate is False on entry, Nothing is returned
    ''' without asking any binder.
    ''' </summary>
    Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements IInformation.GetInfoRow
      Dim infoRow As Object = Nothing
      With GetEnumerator()
        Dim item As DictionaryEntry
        Dim classes As ArrayList
        Do While .MoveNext
          item = .Current
          If propagate = False Then Exit Do

          classes = item.Value
          For Each classItem As Binding.Control.IBinder In classes
            If propagate = False Then Exit For

            infoRow = classItem.GetInfoRow(name, propagate, params)
          Next
        Loop
      End With
      Return infoRow
    End Function

    ''' <summary>
    ''' Locate, AddToSelection and SetRelated do nothing here and are not passed on to the binders.
    ''' </summary>
    Public Sub Locate() Implements Binding.IDataReceiver.Locate
    End Sub

    Public Sub AddToSelection() Implements Binding.IDataReceiver.AddToSelection
    End Sub

    Public Sub SetRelated(ByVal relatedRow As Data.IRow) Implements Binding.IDataReceiver.SetRelated
    End Sub
    Public Function GetBindedRows() As Data.IRow() Implements Binding.IDataReceiver.GetBindedRows
      Return Me.m_pRows
    End Function
#Region "Protected method"

    ''' <summary>
    ''' Builds the table from the element's child elements in document order; text, comments and
    ''' other non-element nodes are skipped.
    ''' </summary>
    Protected Sub CreateCollection()
      If m_pXmlElement Is Nothing Then Exit Sub

      Dim xml As New Engine.API.XML
      Dim item As XmlNode
      Dim binder As Binding.Control.IBinder
      Dim binders As ArrayList = Nothing

      With CType(m_pXmlElement.ChildNodes, XmlNodeList).GetEnumerator
        Do While .MoveNext
          item = CType(.Current, System.Xml.XmlNode)
          If item.NodeType <> XmlNodeType.Element Then Continue Do

          xml.XMLElement = CType(item, XmlElement)
          If xml.XMLElement Is Nothing = True Then Continue Do

          ' CreateInstance is given the attribute names assembly_name and class_name; a child it
          ' can't turn into an IBinder is skipped without error.
          binder = xml.CreateInstance("assembly_name", "class_name")
          If binder Is Nothing Then Continue Do

          ' Binders receive this collection's parent, not the collection itself.
          binder.Create(m_pParent, CType(item, XmlElement))

          ' Hashtable.Item gives Nothing for a missing key, so the first binder for a row class
          ' name starts a new list and later ones append to it. E.g. three children with
          ' RowClassName A, B, A give key A with two binders and key B with one.
          binders = Me.Item(binder.RowClassName)
          If binders Is Nothing Then
            binders = New ArrayList
            Me.Add(binder.RowClassName, binders)
          End If

          binders.Add(binder)
        Loop
      End With
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Binder for one kind of menu entry: it decides whether a row belongs to it and, on binding,
  ''' creates the configured menu item and attaches binding types to it.
  ''' </summary>
  Public Class MenuItemClass
    Inherits Binding.Control.Binder

    ''' <summary>
    ''' Optional helper loaded from request_row_node; when set, IsClassName tests the row it returns
    ''' instead of the row it was given.
    ''' </summary>
    Protected m_pRowRequest As Tool.IRowRequest

    Public Sub New()
      ' Created here so that the SetAttribute calls in Create have a table to write into.
      m_pAttributes = New Hashtable
    End Sub

    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
      ' Base setup runs first; the five item and row attributes are then read from the same
      ' element.
      MyBase.Create(Parent, XMLElement)

      Dim xml As New API.XML(XMLElement)

      xml.SetAttribute(m_pAttributes, "item_assembly_name", , "empty")
      xml.SetAttribute(m_pAttributes, "item_class_name", , "empty")
      xml.SetAttribute(m_pAttributes, "row_class_name", String.Empty, "empty")
      xml.SetAttribute(m_pAttributes, "row_field_name", , "empty")
      xml.SetAttribute(m_pAttributes, "row_field_value", , "empty")

      CreateRequestRow(xml.LoadReferenceTag("request_row_node", False, False, True))
    End Sub
    Public Overrides Sub Destroy()
      MyBase.Destroy()
    End Sub

    ''' <summary>
    ''' Unbinds first, then builds a fresh menu item and, for each binding class, creates a binding
    ''' type, binds it to pRows and adds it to the item. With no binding classes or no item it
    ''' returns Nothing, and MenuItems then drops that row. The item is typed As Object, so
    ''' AddBinderType is resolved at run time.
    ''' </summary>
    Public Overloads Overrides Function BindData(ByVal pRows() As Data.IRow, Optional ByVal behaviour As String = "") As Object
      If m_pBinderClasses Is Nothing Then Return Nothing

      UnbindData(Nothing, Nothing)

      ' get item
      Dim item As Object = Me.GetBindingObject
      If item Is Nothing Then Return Nothing

      Dim binder As Binding.Type.IObject
      For Each bindingClass As Binding.Class.IClass In CType(m_pBinderClasses, ArrayList)
        binder = bindingClass.CreateBindingType(item)
        binder.BindData(pRows)

        item.AddBinderType(binder)
      Next

      Return item
    End Function
    Public Overrides Function IsClassName(ByVal pRow As Data.IRow) As Boolean
      If pRow Is Nothing Then Return False

      ' When either row_field_name or row_field_value is missing, the binder accepts every
      ' non-null row; since the first accepting binder wins, binders after it in the same list are
      ' never chosen for those rows.
      If Me.Attribute("row_field_name") Is Nothing OrElse Me.Attribute("row_field_value") Is Nothing Then Return True

      ' The request helper may swap in another row, and if it returns Nothing the row is rejected.
      If Not m_pRowRequest Is Nothing Then pRow = m_pRowRequest.GetRow(pRow)
      If pRow Is Nothing Then Return False

      ' Compares the named field's value with row_field_value through API.Data.IsEqual.
      Return API.Data.IsEqual(pRow(CType(Me.Attribute("row_field_name"), String)), Me.Attribute("row_field_value"))
    End Function
    ''' <summary>
    ''' This is the key under which MenuItemClasses files this binder.
    ''' </summary>
    Public Overrides ReadOnly Property RowClassName() As String
      Get
        Return CType(Me.Attribute("row_class_name"), String)
      End Get
    End Property
    ''' <summary>
    ''' Left empty, because BindData creates binding types for each item itself.
    ''' </summary>
    Protected Overrides Sub CreateBindingType()

    End Sub
    ''' <summary>
    ''' Creates a new item on each call from item_assembly_name and item_class_name, passing this
    ''' binder as its parent and this binder's own XML element, so the item's settings sit on the
    ''' same element.
    ''' </summary>
    Protected Overrides Function GetBindingObject() As Object
      Dim item As IMenuItem = API.Assembly.CreateInstance(CType(Me.Attribute("item_assembly_name"), String), CType(Me.Attribute("item_class_name"), String))
      If item Is Nothing Then Return Nothing

      item.Create(Me, Me.m_pXmlElement)

      Return item
    End Function
    Protected Sub CreateRequestRow(ByVal pXMLElement As System.Xml.XmlElement)
      If pXMLElement Is Nothing = True Then Exit Sub

      Dim xml As New API.XML(pXMLElement)
      m_pRowRequest = xml.CreateInstance("assembly_name", "class_name")
      If Not m_pRowRequest Is Nothing Then m_pRowRequest.Create(Me, pXMLElement)
    End Sub
    ''' <summary>
    ''' DirectCast throws if the parent is not an IMenu.
    ''' </summary>
    Protected ReadOnly Property Menu() As IMenu
      Get
        Return DirectCast(m_pParent, IMenu)
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Builds a control's menu: it owns one IMenuItemClasses created from a referenced XML node and
  ''' asks it for an item for each child-class row.
  ''' </summary>
  Public Class MenuItems
    Implements IMenuItems

    Protected m_pParent As IObject
    Protected m_pXmlElement As XmlElement
    ''' <summary>
    ''' Created empty and not filled in this class, so Identifier falls back to the element name
    ''' unless a subclass adds entries.
    ''' </summary>
    Protected m_pAttributes As New Hashtable

    Protected m_menuItemClasses As IMenuItemClasses

    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
      m_pParent = Parent
      m_pXmlElement = XMLElement

      Dim xml As New API.XML(XMLElement)

      Me.CreateMenuItemClasses(xml.LoadReferenceTag("menu_item_classes_node", True))

    End Sub

    Public Sub Destroy() Implements IObject.Destroy
      ' Does nothing when no item classes were built.
      If m_menuItemClasses Is Nothing = False Then m_menuItemClasses.Destroy()

    End Sub
    ''' <summary>
    ''' Lookup order is the identifier attribute, then name, then the XML element's tag name; the
    ''' last step needs Create to have stored an element.
    ''' </summary>
    Public Overridable ReadOnly Property Identifier() As String Implements IObject.Identifier
      Get
        If m_pAttributes.Contains("identifier") Then Return m_pAttributes.Item("identifier")
        If m_pAttributes.Contains("name") Then Return m_pAttributes.Item("name")
        Return m_pXmlElement.Name
      End Get
    End Property
    ''' <summary>
    ''' A missing key gives [default], as does a lookup that throws.
    ''' </summary>
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
      Get
        Try
          If Not m_pAttributes.Contains(Name) Then Return [default]
          Return m_pAttributes.Item(Name)
        Catch ex As Exception
          Return [default]
        End Try
      End Get
    End Property
    Public ReadOnly Property Workspace() As Data.IWorkspace Implements Data.IDataObject.Workspace
      Get
        If m_pParent Is Nothing Then Return Nothing
        If Not (TypeOf (m_pParent) Is Data.IDataObject) Then Return Nothing

        Return CType(m_pParent, Data.IDataObject).Workspace
      End Get
    End Property

    ''' <summary>
    ''' Returns an empty array rather than Nothing when there is no control, no item classes, no
    ''' child rows or no match.
    ''' </summary>
    Public Function GetMenuItems(ByVal linkedControl As IControlItem) As MenuItem() Implements IMenuItems.GetMenuItems
      If linkedControl Is Nothing OrElse m_menuItemClasses Is Nothing Then Return New MenuItem() {}

      Dim childClass() As Data.IRow = linkedControl.ChildClasses

      If childClass.Length = 0 Then Return New MenuItem() {}

      Dim i As Integer
      Dim item As MenuItem
      Dim items As New ArrayList(childClass.Length - 1)

      For i = 0 To childClass.Length - 1
        ' Each row is bound alone as a one-element array, so each row gets its own binder choice,
        ' and rows whose binding gives Nothing are dropped. E.g. three child rows where the second
        ' matches no binder give a two-element result, keeping the order of the remaining rows.
        ' CType throws if a bound object is not a MenuItem.
        item = CType(m_menuItemClasses.BindData(New Data.IRow() {childClass(i)}), MenuItem)
        If item Is Nothing = False Then
          items.Add(item)
          ' Each kept item is given its own row and then builds its menu against the linked
          ' control.
          item.Data = childClass(i)
          item.GenerateMenu(linkedControl)
        End If
      Next

      If items.Count = 0 Then Return New MenuItem() {}

      ' Copies the ArrayList into a typed array of exactly items.Count entries.
      Dim ritorno(items.Count - 1) As MenuItem
      For i = 0 To items.Count - 1
        ritorno(i) = items(i)
      Next

      Return ritorno
    End Function

#Region "Protected method"

    Protected Sub CreateMenuItemClasses(ByVal pXMLElement As System.Xml.XmlElement)
      If pXMLElement Is Nothing = True Then Exit Sub

      Dim xml As New API.XML(pXMLElement)
      ' If this type can't be created, m_menuItemClasses stays Nothing and GetMenuItems returns
      ' empty arrays.
      m_menuItemClasses = xml.CreateInstance("assembly_name", "class_name")

      If Not m_menuItemClasses Is Nothing Then
        ' Created with this object's parent, not this object, in the same way MenuItemClasses
        ' passes the parent on to its binders.
        m_menuItemClasses.Create(m_pParent, xml.XMLElement)
      End If
    End Sub

#End Region

  End Class

End Namespace
