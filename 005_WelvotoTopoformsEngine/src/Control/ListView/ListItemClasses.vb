' Builds list-view items from data rows by choosing, for each batch of rows, which item class
' applies. ListItemClasses reads its child XML elements, instantiates a binder for each and files
' it under that binder's row class name. Its BindData looks up the group for the first row's
' runtime type full name and hands all rows to the first ListItemClass in that group whose
' IsClassName accepts that row. ListItemClass then creates the list item, fills its sub-items
' through a nested receiver and attaches binding types made from its binder classes. Row
' operations such as UpdateRow and DeleteRow go to every binder in every group.
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Binding.Control
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding.Type
Imports Welvoto.Topoforms.Engine.API

Namespace Control.ListView

    ''' <summary>
    ''' Hashtable keyed by row class name, where each value is an ArrayList of binders in the order
    ''' their XML elements appear, so several item classes can share one row type and be told apart
    ''' by IsClassName.
    ''' </summary>
    Public Class ListItemClasses
        Inherits Hashtable
        Implements IDataReceiver

        Protected m_pParent As IObject
        Protected m_pxmlElement As System.Xml.XmlElement

        ''' <summary>
        ''' Nothing in this class writes to this table, so Attribute here answers from whatever
        ''' other code stores in it.
        ''' </summary>
        Protected m_pAttributes As New Hashtable

        ''' <summary>
        ''' The collection is built at once from the element's children, so the XML element must be
        ''' the one that holds the item-class definitions.
        ''' </summary>
        Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create

            m_pParent = Parent
            m_pxmlElement = XMLElement

            CreateCollection()

        End Sub

        ''' <summary>
        ''' Each binder is destroyed before its list and the table are cleared, so no binder is
        ''' dropped without its own cleanup.
        ''' </summary>
        Public Sub Destroy() Implements IObject.Destroy
            For Each pEntry As DictionaryEntry In Me
                Dim pArray As ArrayList = CType(pEntry.Value, ArrayList)

                For Each pBinder As IObject In pArray
                    pBinder.Destroy()
                Next
                pArray.Clear()
            Next
            Clear()
        End Sub

        ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                Return String.Empty
            End Get
        End Property
        ''' <summary>
        ''' A missing name or any failure during lookup yields the caller's default rather than an
        ''' exception.
        ''' </summary>
        ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Forwards to the parent's workspace only when the parent is an IDataObject, and otherwise
        ''' returns Nothing.
        ''' </summary>
        ReadOnly Property Workspace() As Data.IWorkspace Implements Data.IDataObject.Workspace
            Get
                If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Data.IDataObject Then Return Nothing
                Return CType(m_pParent, Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Only the first row picks the handler, and the whole array goes to that single binder, so
        ''' a batch is expected to be of one kind; empty or null input returns Nothing.
        ''' </summary>
        Public Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements IDataReceiver.BindData
            If pRows Is Nothing OrElse pRows.Length = 0 Then Return Nothing

            ' Hashtable returns Nothing for an absent key, so a row type with no registered group
            ' skips the loop and the method returns Nothing.
            Dim pArray As ArrayList = CType(Me(pRows(0).GetType.FullName), ArrayList)
            If pArray IsNot Nothing Then
                For Each pBinder As IBinder In pArray
                    ' The first binder that accepts the row wins, so an unfiltered class (one that
                    ' accepts everything) placed early hides any later classes for the same type.
                    If pBinder.IsClassName(pRows(0)) Then
                        Return CType(pBinder, IDataReceiver).BindData(pRows)
                    End If
                Next
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Uses the same dispatch as BindData, passing the rows to the first matching binder's
        ''' BindNewData.
        ''' </summary>
        Public Function BindNewData(ByVal pRows() As Data.IRow) As Object Implements IDataReceiver.BindNewData
            If pRows Is Nothing OrElse pRows.Length = 0 Then Return Nothing

            Dim pArray As ArrayList = CType(Me(pRows(0).GetType.FullName), ArrayList)
            If pArray IsNot Nothing Then
                For Each pBinder As IBinder In pArray
                    If pBinder.IsClassName(pRows(0)) Then
                        Return CType(pBinder, IDataReceiver).BindNewData(pRows)
                    End If
                Next
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Unlike binding, unbinding goes to every binder in every group, whatever the row type.
        ''' </summary>
        Public Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As transactionAction) Implements IDataReceiver.UnbindData

            For Each pEntry As DictionaryEntry In Me
                Dim pArray As ArrayList = CType(pEntry.Value, ArrayList)
                For Each pBinder As IBinder In pArray
                    CType(pBinder, IDataReceiver).UnbindData(pRows, eTransaction)
                Next
            Next

        End Sub
        ''' <summary>
        ''' Any binder may set cancel, which stops both loops so that no later binder receives the
        ''' update.
        ''' </summary>
        Public Sub UpdateRow(ByRef cancel As Boolean) Implements IDataReceiver.UpdateRow
            For Each pEntry As DictionaryEntry In Me
                If cancel = True Then Exit For

                Dim pArray As ArrayList = CType(pEntry.Value, ArrayList)
                For Each pBinder As IBinder In pArray
                    If cancel = True Then Exit For
                    CType(pBinder, IDataReceiver).UpdateRow(cancel)
                Next

            Next
        End Sub
        Public Sub UndoRow() Implements IDataReceiver.UndoRow
            For Each pEntry As DictionaryEntry In Me
                Dim pArray As ArrayList = CType(pEntry.Value, ArrayList)
                For Each pBinder As IBinder In pArray
                    CType(pBinder, IDataReceiver).UndoRow()
                Next
            Next
        End Sub
        Public Sub AddRow() Implements IDataReceiver.AddRow
            For Each pEntry As DictionaryEntry In Me
                Dim pArray As ArrayList = CType(pEntry.Value, ArrayList)
                For Each pBinder As IBinder In pArray
                    CType(pBinder, IDataReceiver).AddRow()
                Next
            Next
        End Sub
        Public Sub CopyRow(ByVal pRowToCopy As IRow) Implements IDataReceiver.CopyRow
            For Each pEntry As DictionaryEntry In Me
                Dim pArray As ArrayList = CType(pEntry.Value, ArrayList)
                For Each pBinder As IBinder In pArray
                    CType(pBinder, IDataReceiver).CopyRow(pRowToCopy)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Cancellation works as in UpdateRow: once a binder sets cancel, no further binder is
        ''' asked to delete.
        ''' </summary>
        Public Sub DeleteRow(ByRef cancel As Boolean) Implements IDataReceiver.DeleteRow
            For Each pEntry As DictionaryEntry In Me
                If cancel = True Then Exit For

                Dim pArray As ArrayList = CType(pEntry.Value, ArrayList)
                For Each pBinder As IBinder In pArray
                    If cancel = True Then Exit For
                    CType(pBinder, IDataReceiver).DeleteRow(cancel)
                Next

            Next
        End Sub
        Public Sub RefreshRow() Implements IDataReceiver.RefreshRow
            For Each pEntry As DictionaryEntry In Me
                Dim pArray As ArrayList = CType(pEntry.Value, ArrayList)
                For Each pBinder As IBinder In pArray
                    CType(pBinder, IDataReceiver).RefreshRow()
                Next
            Next

        End Sub
        ''' <summary>
        ''' Asks binders in turn while propagate stays True and returns the last answer received; a
        ''' binder clears propagate to make its answer final. If propagate is False on entry, the
        ''' result is Nothing.
        ''' </summary>
        Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements IDataReceiver.GetInfoRow
            Dim rtn As Object = Nothing
            For Each pEntry As DictionaryEntry In Me
                If Not propagate Then Exit For
                Dim pArray As ArrayList = CType(pEntry.Value, ArrayList)
                For Each pBinder As IBinder In pArray
                    If Not propagate Then Exit For
                    rtn = CType(pBinder, IDataReceiver).GetInfoRow(name, propagate, params)
                Next
            Next
            Return rtn
        End Function
        ''' <summary>
        ''' Locate, AddToSelection and SetRelated do nothing at this level, and GetBindedRows
        ''' reports no rows.
        ''' </summary>
        Public Sub Locate() Implements IDataReceiver.Locate

        End Sub
        Public Sub AddToSelection() Implements IDataReceiver.AddToSelection

        End Sub
        Public Sub SetRelated(ByVal relatedRow As IRow) Implements IDataReceiver.SetRelated

        End Sub
        Public Function GetBindedRows() As IRow() Implements IDataReceiver.GetBindedRows
            Return Nothing
        End Function

        ''' <summary>
        ''' Each element child becomes one binder, and non-element nodes such as comments or text
        ''' are skipped. The single API.XML helper is retargeted at each child before its attributes
        ''' are read.
        ''' </summary>
        Protected Sub CreateCollection()
            If m_pxmlElement Is Nothing Then Exit Sub
            Dim xmlapi As New API.XML(Nothing)
            Dim pClassEntry As ArrayList = Nothing
            For Each pXmlNode As System.Xml.XmlNode In m_pxmlElement.ChildNodes
                If pXmlNode.NodeType = System.Xml.XmlNodeType.Element Then
                    xmlapi.XMLElement = CType(pXmlNode, System.Xml.XmlElement)
                    ' The assembly_name and class_name attributes of the child element name the
                    ' type to instantiate; a Nothing result skips that child.
                    Dim pBinder As IBinder = CType(xmlapi.CreateInstance("assembly_name", "class_name", Nothing), IBinder)

                    If pBinder IsNot Nothing Then
                        ' The binder receives this collection's parent rather than the collection
                        ' itself, so it sees the same owner and workspace.
                        CType(pBinder, IObject).Create(m_pParent, CType(pXmlNode, System.Xml.XmlElement))
                        ' RowClassName is read after Create, because the binder fills its
                        ' attributes there; a new group list is started the first time a class
                        ' name appears.
                        pClassEntry = CType(Me(pBinder.RowClassName), ArrayList)
                        If pClassEntry Is Nothing Then
                            pClassEntry = New ArrayList
                            Me.Add(pBinder.RowClassName, pClassEntry)
                        End If
                        pClassEntry.Add(pBinder)
                    End If
                End If
            Next

        End Sub

    End Class

    ''' <summary>
    ''' Item class for one kind of row. It decides through IsClassName whether a row belongs to it
    ''' and builds a list item with sub-items and binding types for rows that do.
    ''' </summary>
    Public Class ListItemClass
        Inherits Binder
        Implements IListItemClass

        Protected m_rowRequest As Tool.IRowRequest
        Protected m_dataSender As IDataReceiver
        Protected m_dataSenderClick As IDataReceiver

        Protected m_subListItemClasses As IDataReceiver

        Public Sub New()
            m_pAttributes = New Hashtable
        End Sub

        ''' <summary>
        ''' Attributes are loaded into m_pAttributes before MyBase.Create runs, and the nested
        ''' helpers are created afterwards, each with this instance as its parent.
        ''' </summary>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
            Dim xmlapi As New API.XML(XMLElement)

            xmlapi.SetAttribute(m_pAttributes, "item_assembly_name", Nothing, "empty")
            xmlapi.SetAttribute(m_pAttributes, "item_class_name", Nothing, "empty")

            xmlapi.SetAttribute(m_pAttributes, "image", Nothing, "empty")
            ' When selected_image is absent it copies the already-loaded image value, so an item
            ' shows the same picture whether or not it is selected.
            If XMLElement.HasAttribute("selected_image") Then
                xmlapi.SetAttribute(m_pAttributes, "selected_image", Nothing, "empty")
            Else
                m_pAttributes.Item("selected_image") = Me.Attribute("image")
            End If

            ' row_class_name defaults to an empty string instead of Nothing; it must equal a row's
            ' runtime type full name for ListItemClasses to find this class.
            xmlapi.SetAttribute(m_pAttributes, "row_class_name", String.Empty, "empty")

            xmlapi.SetAttribute(m_pAttributes, "row_field_name", Nothing, "empty")
            xmlapi.SetAttribute(m_pAttributes, "row_field_value", Nothing, "empty")

            xmlapi.SetAttribute(m_pAttributes, "row_property_name", Nothing, "empty")
            xmlapi.SetAttribute(m_pAttributes, "row_property_value", Nothing, "empty")

            MyBase.Create(Parent, XMLElement)

            CreateRequestRow(xmlapi.LoadReferenceTag("request_row_node", False, False, True))
            CreateDataSender(xmlapi.LoadReferenceTag("data_sender_node", False, False, True))
            CreateDataSenderSimpleClick(xmlapi.LoadReferenceTag("data_sender_click_node", False, False, True))

            ' Only the sub-item tag is loaded with True as its second argument, unlike the three
            ' tags above.
            CreateSubListItemClasses(xmlapi.LoadReferenceTag("sub_list_item_classes_node", _
                                                            True, False, True))
        End Sub
        ''' <summary>
        ''' After the base cleanup only the row request is destroyed here.
        ''' </summary>
        Public Overrides Sub Destroy()
            MyBase.Destroy()
            If m_rowRequest IsNot Nothing Then CType(m_rowRequest, IObject).Destroy()
        End Sub
        ''' <summary>
        ''' Returns Nothing when the base has no binder classes or when no item could be created.
        ''' Otherwise it returns a freshly created item for every call.
        ''' </summary>
        Public Overrides Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object
            If m_pBinderClasses Is Nothing Then Return Nothing

            ' Clears any binding types and click-sender data left from an earlier bind before a
            ' new item is built.
            UnbindData(Nothing, transactionAction.None)
            Dim pItem As IControlItem = CType(GetBindingObject(), IControlItem)
            If pItem Is Nothing Then Return Nothing
            Dim subItems() As ListViewItem.ListViewSubItem

            ' Without a row request, sub-items are built from the given rows; with one, they are
            ' built from the rows it derives from the first row alone.
            If m_rowRequest Is Nothing Then
                subItems = CType(m_subListItemClasses.BindData(pRows), ListViewItem.ListViewSubItem())
            Else
                subItems = CType(m_subListItemClasses.BindData(m_rowRequest.GetRows(pRows(0))), ListViewItem.ListViewSubItem())
            End If
            Debug.Assert(subItems IsNot Nothing)

            ' Sub-items are attached only when the created item is a real ListViewItem. Each is
            ' then linked back to its owner through ListItem, so a sub-item can reach the item it
            ' belongs to.
            If subItems.Length > 0 AndAlso TypeOf pItem Is ListViewItem Then
                For i As Integer = 0 To subItems.Length - 1
                    CType(pItem, ListViewItem).SubItems.Add(subItems(i))
                Next

                For Each pSubItem As ISubListItem In subItems
                    pSubItem.ListItem = CType(pItem, IListItem)
                Next
            End If

            ' One binding type per binder class is created against the item, bound to the original
            ' rows (not the requested ones) and registered with the item.
            Dim pBinderClass As Binding.Class.IClass
            For Each pBinderClass In CType(m_pBinderClasses, ArrayList)
                Dim pBinderType As IObject = pBinderClass.CreateBindingType(pItem)
                CType(pBinderType, IDataReceiver).BindData(pRows)
                pItem.AddBinderType(pBinderType)
            Next

            Return pItem
        End Function
        ''' <summary>
        ''' Unbinds every binding type registered so far and then sends an empty row array to the
        ''' click sender, with the transaction value converted to text as the behaviour argument, so
        ''' that receiver ends up holding no rows.
        ''' </summary>
        Public Overrides Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As transactionAction)
            Dim pBinderType As IObject

            If m_pBinderTypes IsNot Nothing Then
                For Each pBinderType In m_pBinderTypes
                    If pBinderType IsNot Nothing Then CType(pBinderType, IDataReceiver).UnbindData(pRows, eTransaction)
                Next
            End If

            If DataSenderClick IsNot Nothing Then DataSenderClick.BindData(New Data.IRow() {}, CType(eTransaction, String))

        End Sub
        ''' <summary>
        ''' Rows are tested after mapping through the row request when there is one, and a null row
        ''' before or after mapping is rejected. The field test takes precedence: with
        ''' row_field_name "Kind" and row_field_value "A", a row matches only when
        ''' API.Data.IsEqual(row("Kind"), "A") holds, and property attributes are ignored. With
        ''' neither pair complete, every row matches.
        ''' </summary>
        Public Overrides Function IsClassName(ByVal pRow As Data.IRow) As Boolean
            Dim bFound As Boolean

            If pRow Is Nothing Then Return False

            If m_rowRequest IsNot Nothing Then pRow = m_rowRequest.GetRow(pRow)
            If pRow Is Nothing Then Return False

            If Me.Attribute("row_field_name") Is Nothing OrElse _
            Me.Attribute("row_field_value") Is Nothing Then

                ' Both the property name and value must be present for the property test;
                ' otherwise the class accepts any row.
                If Me.Attribute("row_property_name") Is Nothing OrElse _
                Me.Attribute("row_property_value") Is Nothing Then
                    Return True
                Else
                    Dim prop As System.Reflection.PropertyInfo = Nothing

                    ' A missing property leaves prop as Nothing, so the following call throws and
                    ' the catch reports no match; the same applies to any failure while getting or
                    ' comparing the value.
                    Try
                        prop = pRow.GetType.GetProperty(CType(Me.Attribute("row_property_name"), String))
                        ' Both sides are typed Object, so the equality is resolved at run time by
                        ' Visual Basic's late-bound comparison.
                        bFound = prop.GetValue(pRow, Nothing) = CType(Me.Attribute("row_property_value"), Object)
                    Catch
                        bFound = False
                    End Try

                End If
            Else
                Return API.Data.IsEqual(pRow(CType(Me.Attribute("row_field_name"), String)), Me.Attribute("row_field_value"))
            End If
            Return bFound
        End Function
        ''' <summary>
        ''' This value is the key under which ListItemClasses groups this binder.
        ''' </summary>
        Public Overrides ReadOnly Property RowClassName() As String
            Get
                Return CType(Me.Attribute("row_class_name"), String)
            End Get
        End Property
        ReadOnly Property DataSender() As IDataReceiver Implements IListItemClass.DataSender
            Get
                Return m_dataSender
            End Get
        End Property
        ReadOnly Property DataSenderClick() As IDataReceiver Implements IListItemClass.DataSenderClick
            Get
                Return m_dataSenderClick
            End Get
        End Property
        ReadOnly Property RowRequest() As Tool.IRowRequest Implements IListItemClass.RowRequest
            Get
                Return m_rowRequest
            End Get
        End Property
        ReadOnly Property Menu(ByVal listItem As Engine.Control.IListItem) As Engine.Control.Menu.IMenu Implements IListItemClass.Menu
            Get
                Throw New NotImplementedException("ListItemClass.Menu")
            End Get
        End Property
        ''' <summary>
        ''' A missing tag leaves the sender as Nothing. The instance comes from the tag's
        ''' assembly_name and class_name and is created with this item class as its parent.
        ''' </summary>
        Protected Sub CreateDataSender(ByVal pXMLElement As System.Xml.XmlElement)
            If pXMLElement Is Nothing Then Exit Sub
            Dim xmlapi As New API.XML(pXMLElement)
            m_dataSender = CType(xmlapi.CreateInstance("assembly_name", "class_name", Nothing), IDataReceiver)
            If m_dataSender IsNot Nothing Then
                CType(m_dataSender, IObject).Create(Me, pXMLElement)
            End If
        End Sub
        ''' <summary>
        ''' Built like DataSender from its own tag. UnbindData relies on it being Nothing when the
        ''' tag is absent.
        ''' </summary>
        Protected Sub CreateDataSenderSimpleClick(ByVal pXMLElement As System.Xml.XmlElement)
            If pXMLElement Is Nothing Then Exit Sub
            Dim xmlapi As New API.XML(pXMLElement)
            m_dataSenderClick = CType(xmlapi.CreateInstance("assembly_name", "class_name", Nothing), IDataReceiver)
            If m_dataSenderClick IsNot Nothing Then
                CType(m_dataSenderClick, IObject).Create(Me, pXMLElement)
            End If
        End Sub
        ''' <summary>
        ''' The nested receiver built here supplies the sub-items in BindData, which casts its
        ''' result to an array of ListViewSubItem.
        ''' </summary>
        Protected Sub CreateSubListItemClasses(ByVal xmlElement As System.Xml.XmlElement)
            If xmlElement Is Nothing Then Exit Sub

            Dim xmlapi As New API.XML(xmlElement)
            m_subListItemClasses = CType(xmlapi.CreateInstance("assembly_name", "class_name", Nothing), IDataReceiver)

            If m_subListItemClasses IsNot Nothing Then _
            CType(m_subListItemClasses, IObject).Create(Me, xmlElement)
        End Sub
        ''' <summary>
        ''' Instantiates the item type named by item_assembly_name and item_class_name. It returns
        ''' Nothing when the instance is not created or is not an IListItem.
        ''' </summary>
        Protected Overrides Function GetBindingObject() As Object
            Dim pItem As IListItem = CType(API.Assembly.CreateInstance(CType(Me.Attribute("item_assembly_name"), String), _
                                                    CType(Me.Attribute("item_class_name"), String), Nothing), IListItem)
            If pItem Is Nothing Then Return Nothing
            ' The item is given this class as parent and this class's XML element, so it can read
            ' the same configuration.
            CType(pItem, IObject).Create(Me, m_pXmlElement)
            Return pItem
        End Function
        ''' <summary>
        ''' The row request built here maps rows in IsClassName and supplies rows for sub-items in
        ''' BindData, and Destroy releases it.
        ''' </summary>
        Protected Sub CreateRequestRow(ByVal xmlElement As System.Xml.XmlElement)
            If xmlElement Is Nothing Then Exit Sub
            Dim xmlapi As New API.XML(xmlElement)

            m_rowRequest = CType(xmlapi.CreateInstance("assembly_name", "class_name", Nothing), Tool.IRowRequest)

            If m_rowRequest IsNot Nothing Then CType(m_rowRequest, IObject).Create(Me, xmlElement)

        End Sub

    End Class

End Namespace
