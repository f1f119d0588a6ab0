Imports System.Xml
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding.Type
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.Control.Menu
Imports Welvoto.Topoforms.Engine.Data.Hierarchic
Imports Welvoto.Topoforms.Engine.API
Imports Topoforms.Engine.Base

Namespace Control.TreeView

    ''' <summary>
    ''' Tree node bound to one data row. It follows that row's child events to add, insert and
    ''' remove child nodes, shows the row's icons and reference overlay, and handles label edit,
    ''' confirmed deletion and drag and drop.
    ''' </summary>
    Public Class TreeNode

        Inherits System.Windows.Forms.TreeNode

        Implements ITreeNode

#Region " Variables Privees "

        ''' <summary>
        ''' Raised only after a label edit is accepted, with Text already holding the new label.
        ''' </summary>
        Public Event Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Implements ITreeNode.Validated
        ' --------------
        '    Parent
        ' --------------
        Protected m_pParent As IObject
        Protected m_pXmlElement As XmlElement
        Protected m_pAttributes As New Hashtable
        Private m_pRow As IRow
        Private m_pBinderTypes As ArrayList
        ' --------------
        '  Edit Label
        ' --------------
        Private m_editable As Boolean
        ' --------------
        '     Image
        ' --------------
        Private m_overlayImageIndex As Integer
        ' ------------------
        '  Nb de reference
        ' Nombre de fois que le node est référencé
        ' ------------------
        Private m_reference As Integer

#End Region

#Region " IObject implementation "

        Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement
        End Sub

        ''' <summary>
        ''' Same cleanup as Remove: binders, child nodes, row handlers and attributes.
        ''' </summary>
        Public Overridable Sub Destroy() Implements IObject.Destroy
            Remove()
        End Sub

        ''' <summary>
        ''' Lookup order is the "identifier" attribute, then "name", then the XML element name. The
        ''' last needs Create to have supplied an element.
        ''' </summary>
        Public Overridable ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then
                    Return CStr(m_pAttributes.Item("identifier"))
                ElseIf m_pAttributes.Contains("name") Then
                    Return CStr(m_pAttributes.Item("name"))
                Else
                    Return m_pXmlElement.Name
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                Try
                    If m_pAttributes.Contains(Name) Then
                        Attribute = m_pAttributes.Item(Name)
                    Else
                        Attribute = [default]
                    End If
                Catch
                    Attribute = [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Data.IDataObject.Workspace
            Get
                If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then Return Nothing
                Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' The order matters. Handlers are taken off the old row before the field changes and put
        ''' on the new one after, so swapping the steps would unhook the new row and leave the old
        ''' one attached. Setting Nothing only unhooks.
        ''' </summary>
        Public Overridable Property Data() As IRow Implements IControlItem.Data
            Get
                Data = m_pRow
            End Get

            Set(ByVal Value As IRow)
                RemoveEvents()
                m_pRow = Value
                AddEvents()
            End Set
        End Property

#End Region

#Region " ITreeNode implementation "

        ''' <summary>
        ''' Shadows the base Name and returns the display text. Calls through the base type still
        ''' reach the base Name.
        ''' </summary>
        Public Overridable Shadows ReadOnly Property Name() As String Implements ITreeNode.Name
            Get
                Name = Text
            End Get
        End Property

        ''' <summary>
        ''' Nothing for a root node and for a parent that does not implement IControlItem, where the
        ''' failed cast is caught.
        ''' </summary>
        Public Overridable ReadOnly Property ParentItem() As IControlItem Implements ITreeNode.ParentItem
            Get
                Try
                    ParentItem = CType(Parent, IControlItem)
                Catch e As Exception
                    ParentItem = Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        '''     Returns childs class which discribe this node childs
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks> Code based on Data settings.</remarks>
        Public ReadOnly Property [ChildClasses]() As IRow() Implements ITreeNode.ChildClasses
            Get
                ' Any failure, including a missing node class, gives an empty array and never
                ' Nothing. GetValidDragDropData reads its Length directly.
                Try
                    Return TreeNodeClass.ChildClasses(Me.Data)
                Catch ex As AppException
                    Return New IRow() {}
                Catch exc As Exception
                    Return New IRow() {}
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Shares m_pParent with the Parent given to Create and with Workspace, so setting it
        ''' replaces that parent. Reading it throws if m_pParent is set but is not an
        ''' ITreeNodeClass.
        ''' </summary>
        Public Property TreeNodeClass() As ITreeNodeClass Implements ITreeNode.TreeNodeClass
            Get
                Return CType(m_pParent, ITreeNodeClass)
            End Get

            Set(ByVal Value As ITreeNodeClass)
                m_pParent = Value
            End Set
        End Property


        ''' <summary>
        '''     Add <c>IObject</c> to TreeNode as binder
        ''' </summary>
        ''' <param name="pBinderType">IObject note binder type</param>
        ''' <remarks>
        '''     Binding implements
        '''     <list type="bullet">
        '''         <item>
        '''             <description>Disable item in Toolbar, Menu</description>
        '''         </item>
        '''         <item>
        '''             <description>Enable/Disable item in contextual menu</description>
        '''         </item>
        '''     </list>
        ''' </remarks>
        ''' <example>
        '''     Treenode Xml source
        '''     <code>
        ''' 	&lt;treenode name="node">
        ''' 		&lt;binding>
        ''' 			&lt;types>
        ''' 				&lt;type name="edit"/>
        ''' 			&lt;/types>
        ''' 		&lt;/binding>
        ''' 		&lt;menu>
        ''' 			&lt;item binder="edit" name="node_edit" text="Edit">
        ''' 				&lt;icon source="images/16x16/edit.gif" hotsource="images/16x16/edit.gif" disabledsource="images/16x16/edit.gif" transparent="#FFFFFF"/>
        ''' 			&lt;/item>
        ''' 		&lt;/menu>
        ''' 		&lt;toolbar name="default" text="Default">
        ''' 			&lt;button binder="edit" name="node_edit" text="Edit" tooltip="Edit node">
        ''' 				&lt;icon source="images/16x16/edit.gif" hotsource="images/16x16/edit.gif" disabledsource="images/16x16/edit.gif" transparent="#FFFFFF"/>
        ''' 			&lt;/button>
        ''' 		&lt;/toolbar>
        ''' 	&lt;/treenode>
        '''     </code>
        ''' </example>
        Public Sub AddBinderType(ByVal pBinderType As Engine.Binding.Type.IObject) Implements IControlItem.AddBinderType
            ' The list is created on first use. Remove destroys every binder added here.
            If m_pBinderTypes Is Nothing Then
                m_pBinderTypes = New ArrayList
            End If

            m_pBinderTypes.Add(pBinderType)
        End Sub

#Region " Labels Edition "

        Public Overridable Property Editable() As Boolean Implements ITreeNode.Editable
            Get
                Return m_editable
            End Get

            Set(ByVal Value As Boolean)
                m_editable = Value
                ' Only ever switches the view's LabelEdit on, never off. Nodes whose Editable is
                ' False are refused one at a time in OnBeginLabelEdit. Setting it before the node
                ' is in a view has no effect on the view.
                If m_editable AndAlso Me.TreeView IsNot Nothing Then
                    Me.TreeView.LabelEdit = True
                End If
            End Set
        End Property

#End Region

#Region " Type & Status "

        Public Property OverlayImageIndex() As Integer Implements ITreeNode.OverlayImageIndex
            Get
                Return m_overlayImageIndex
            End Get
            Set(ByVal Value As Integer)
                m_overlayImageIndex = Value
            End Set
        End Property

        ''' <summary>
        '''     Get unique path inside TreeView
        ''' </summary>
        ''' <value></value>
        ''' <remarks> 
        '''     Use TreeView <c>PathSeparator</c> as node separator. 
        '''     Node name based in ObjectID and formating as : Node_00000000
        ''' </remarks>
        Public Overridable ReadOnly Property UniqueFullPath() As String Implements ITreeNode.UniqueFullPath
            Get
                Dim nodeName As String                              ' Unique Name of a node
                Dim path As String                                  ' Unique full path
                Dim oData As IObjectRow
                Dim pNode As ITreeNode

                ' The node is not inside a treeview, then return the current node name
                If Me.TreeView Is Nothing Then Return Name

                ' Any failure falls back to Name, the display text, which need not be unique.
                Try

                    ' displayable item
                    If TypeOf Data Is IObjectRow Then
                        oData = CType(Me.Data, IObjectRow)
                        ' ObjectID 42 gives "Node_00000042". Under a parent whose path is
                        ' "Node_00000007", with separator "\", the result is
                        ' "Node_00000007\Node_00000042".
                        nodeName = "Node_" & oData.ObjectID.ToString("00000000")
                        If Parent Is Nothing Then
                            Return nodeName
                        Else
                            ' Recurses to the root. A parent that is not an ITreeNode makes the
                            ' cast fail, and the whole path falls back to Name.
                            pNode = CType(Parent, ITreeNode)
                            Return pNode.UniqueFullPath & Me.TreeView.PathSeparator & nodeName
                        End If
                    Else
                        Return Name
                    End If
                Catch ex As Exception
                    Return Name
                End Try

            End Get
        End Property

        Public ReadOnly Property IsPopulated() As Boolean Implements ITreeNode.IsPopulated
            Get
                ' No children, or a WaitingNode placeholder in first place, both mean the children
                ' are not loaded yet.
                If Me.Nodes.Count < 1 Then Return False
                If TypeOf Me.Nodes(0) Is WaitingNode Then Return False
                Return True
            End Get
        End Property

        Public Property Selected() As Boolean Implements ITreeNode.Selected
            Get
                Return IsSelected
            End Get

            Set(ByVal Value As Boolean)
                ' Setting False does not deselect.
                If Value Then
                    If Me.TreeView IsNot Nothing Then Me.TreeView.SelectedNode = Me
                End If
            End Set
        End Property

        Public Property Reference() As Integer Implements ITreeNode.Reference
            Get
                Return m_reference
            End Get
            Set(ByVal Value As Integer)
                ' The setter refreshes the overlay, and through UpdateReferenceStatut it can
                ' remove this node.
                m_reference = Value
                UpdateReferenceStatut()
            End Set
        End Property


#End Region

#End Region

#Region " Generique : NODE Remove, add 'Binder' type "

        ''' <summary>
        '''     Get node data row delete mode.
        ''' </summary>
        ''' <remarks>This method use <see cref="Hierarchic.IObjectRow.Delete">Delete</see> function inside confirmation message box</remarks>
        Public Overridable Sub RemoveFromKeyBoard() Implements ITreeNode.RemoveFromKeyBoard

            ' Data must be an IObjectRow, or the cast throws before the dialog opens.
            Dim row As IObjectRow = CType(Data, IObjectRow)

            'Get user confirmation
            If App.InfoMsgBox.Show(ResMan.GetString("INF_CONFIRM_DELETE").Replace("%0", row.Name).Replace("%1", row.GetObjectClassRow.ClassName), ResMan.GetString("INF_CONFIRM_DELETE_TITLE"), System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then

                'Get parent node row
                Dim parentNode As TreeNode = CType(Parent, TreeNode)

                'If parent node have no row ( not populate ? )
                If parentNode Is Nothing OrElse parentNode.Data Is Nothing Then

                    'Delete node data row
                    CType(row, IRow).Delete()

                Else

                    'Delete node data row with its parent row
                    row.Delete(CType(parentNode.Data, IObjectRow))

                End If
            End If
        End Sub

        ''' <summary>
        ''' Clone recursively un treenode et ses nodes enfants dans un node de valeur Retour
        ''' </summary>
        ''' <param name="bCloneChild"></param>
        ''' <returns></returns>
        Public Overridable Function CloneNode(ByVal bCloneChild As Boolean) As ITreeNode Implements ITreeNode.CloneNode
            Dim pClonedNode As ITreeNode

            ' cloning current node.
            pClonedNode = CType(Clone(), ITreeNode)

            ' copy data and node class
            pClonedNode.Data = Data
            pClonedNode.TreeNodeClass = TreeNodeClass

            If bCloneChild Then
                ' nodes cloning
                CType(pClonedNode, System.Windows.Forms.TreeNode).Nodes.Clear()
                Dim pChildNode As ITreeNode
                For Each pChildNode In Nodes
                    ' Every child must implement ITreeNode, or the loop throws.
                    CType(pClonedNode, System.Windows.Forms.TreeNode).Nodes.Add(CType(pChildNode.CloneNode(bCloneChild), System.Windows.Forms.TreeNode))
                Next
            Else
                CType(pClonedNode, System.Windows.Forms.TreeNode).Nodes.Clear()
            End If

            CloneNode = pClonedNode
        End Function

#End Region

#Region " Drag & Drop Accessors "

        Public ReadOnly Property DragDropPrefix() As String Implements ITreeNode.DragDropPrefix
            Get
                ' The drag format name is this prefix followed by the class GUID.
                ' GetValidDragDropData strips the prefix to compare GUIDs.
                Return "Engine."
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Shadows the base Remove, so a call through a base TreeNode reference skips this cleanup.
        ''' The order is binders, then children, then detaching from the view, then row handlers and
        ''' attributes.
        ''' </summary>
        Public Overridable Shadows Sub Remove()

            ' GESTION MEMOIRE
            ' Destroy all associated clsBin object
            If Not m_pBinderTypes Is Nothing Then
                Dim pBinderType As Engine.Binding.Type.IObject

                For Each pBinderType In m_pBinderTypes
                    pBinderType.Destroy()
                Next
                m_pBinderTypes.Clear()
            End If
            m_pBinderTypes = Nothing

            ' Delete children nodes first.
            While Nodes.Count > 0
                ' Always takes the first child, because each child's Remove detaches it from
                ' Nodes. Every child must be this TreeNode type for the cast.
                Dim pNode As TreeNode = CType(Nodes(0), TreeNode)
                pNode.Remove()
            End While

            ' this node may be already deleted
            Try
                ' Delete current from TreeView
                If TreeView IsNot Nothing Then
                    ' Only detached when still in a view. A node already removed is skipped.
                    MyBase.Remove()
                End If
            Catch ex As Exception
                Trace.Assert(False)
            End Try

            ' release Data
            Me.Data = Nothing

            ' release attributes
            If m_pAttributes IsNot Nothing Then
                m_pAttributes.Clear()
            End If

            m_pAttributes = Nothing
            m_pParent = Nothing
            Me.TreeNodeClass = Nothing

            RemoveEvents()
        End Sub

#Region "ITreeView events"

        ''' <summary>
        '''     Event raise when node is collapse.
        ''' </summary>
        ''' <remarks>Two events are raise inside parent (Expand/collapse) </remarks>
        Public Overridable Sub OnBecomeVisible() Implements ITreeNode.OnBecomeVisible

        End Sub

        Public Overridable Sub OnAdding(ByRef parent As TreeNode, ByRef cancel As Boolean) Implements ITreeNode.OnAdding

        End Sub

        ''' <summary>
        '''     Event raise when node is added
        ''' </summary>
        ''' <remarks>
        '''     This event change the node image and update the reference overlay of the current data row
        '''
        ''' </remarks>
        Public Overridable Sub OnAdd() Implements ITreeNode.OnAdd

            ' Check for all args
            If Me.TreeView Is Nothing OrElse Not (TypeOf Me.TreeView Is ITreeView) OrElse Me.TreeNodeClass Is Nothing Then Exit Sub

            ' Get Treeview iface
            Dim pTreeView As ITreeView = CType(Me.TreeView, ITreeView)

            ' Get Image and selected image index linked to node treeview
            ImageIndex = pTreeView(CStr(TreeNodeClass.Attribute("image", Nothing)))
            SelectedImageIndex = pTreeView(CStr(TreeNodeClass.Attribute("selected_image", Nothing)))

            ' Images are set even when no row is bound. The overlay needs an IObjectRow.
            If Me.Data Is Nothing Then Exit Sub

            ' get Node's data as Iobject row
            If TypeOf Data Is IObjectRow Then UpdateReferenceStatut()
        End Sub

        Public Overridable Sub OnContextMenu() Implements ITreeNode.OnContextMenu

            Dim pMenu As IMenu

            If TreeNodeClass Is Nothing Then
                Exit Sub
            End If

            ' 1- ask to class the building of the contextual menu
            pMenu = TreeNodeClass.Menu(Me)

            ' 2- Translation of the menu in a menu of the node
            If pMenu Is Nothing Then
                Exit Sub
            End If

            ' Always takes item 0. Adding a MenuItem to another menu detaches it from its current
            ' owner, which makes the count fall. The view's ContextMenu must exist, and its
            ' existing items are kept, with these appended.
            While (CType(pMenu, System.Windows.Forms.Menu).MenuItems.Count > 0)
                Dim pControlItem As IMenuItem = CType(CType(pMenu, System.Windows.Forms.Menu).MenuItems(0), IMenuItem)

                Me.TreeView.ContextMenu.MenuItems.Add(CType(pControlItem, System.Windows.Forms.MenuItem))
            End While
        End Sub

        Protected Overridable Sub OnChildAdd(ByVal childRow As IObjectRow)
            If TypeOf Me.TreeView Is ITreeView Then
                Dim pTreeView As ITreeView = CType(Me.TreeView, ITreeView)
                Dim newNode As TreeNode = Nothing

                ' Only a populated node adds the child node itself, and then fills that node's
                ' children.
                If IsPopulated Then
                    If pTreeView IsNot Nothing Then
                        newNode = CType(pTreeView.AddNode(Me, childRow), TreeNode)
                        If newNode IsNot Nothing Then
                            pTreeView.Populate(newNode, -1)
                        End If
                    End If
                Else
                    If pTreeView IsNot Nothing Then
                        ' An unpopulated node is expanded and the child is looked up afterwards.
                        ' This gives Nothing if expanding did not load it, and then nothing is
                        ' selected.
                        Expand()
                        newNode = CType(pTreeView.FindChild(Me, childRow, 0), TreeNode)
                    End If
                End If

                If newNode IsNot Nothing Then
                    newNode.EnsureVisible()
                    newNode.Selected = True
                End If

            End If
        End Sub

        Protected Overridable Sub OnChildAddAfter(ByVal childRow As IObjectRow, ByVal newIndex As Integer)
            If TypeOf Me.TreeView Is ITreeView Then
                Dim pTreeView As ITreeView = CType(Me.TreeView, ITreeView)
                Dim newNode As TreeNode = Nothing

                If IsPopulated Then
                    If pTreeView IsNot Nothing Then
                        ' Same as OnChildAdd, but inserts the node at newIndex.
                        newNode = CType(pTreeView.AddNode(Me, childRow, newIndex), TreeNode)
                        If newNode IsNot Nothing Then
                            pTreeView.Populate(newNode, -1)
                        End If
                    End If
                Else
                    If pTreeView IsNot Nothing Then
                        Expand()
                        newNode = CType(pTreeView.FindChildNodeByData(Me, childRow, True, 0), TreeNode)
                    End If
                End If

                If newNode IsNot Nothing Then
                    newNode.EnsureVisible()
                    newNode.Selected = True
                End If

            End If
        End Sub

        Protected Overridable Sub OnChildRemove(ByVal childRow As IObjectRow)
            If TypeOf Me.TreeView Is ITreeView Then
                Dim pTreeView As ITreeView = CType(Me.TreeView, ITreeView)
                Dim childNode As TreeNode

                ' An unpopulated node has no child node to remove.
                If IsPopulated Then
                    If pTreeView IsNot Nothing Then
                        childNode = CType(pTreeView.FindChildNodeByData(Me, childRow, True, 0), TreeNode)
                        If childNode IsNot Nothing Then childNode.Remove()
                    End If
                End If
            End If
        End Sub

        Protected Overridable Sub OnChildRemoved()

        End Sub

        Protected Overridable Sub OnChildUpdate(ByVal childRow As IObjectRow)

        End Sub

        Public Overridable Sub OnDoubleClick() Implements ITreeNode.OnDoubleClick

            ' Builds the menu, then clicks its first item, so the double-click action is whatever
            ' item comes first.
            OnContextMenu()

            If TreeView.ContextMenu IsNot Nothing Then
                If TreeView.ContextMenu.MenuItems.Count > 0 Then
                    TreeView.ContextMenu.MenuItems(0).PerformClick()
                End If
            End If


        End Sub

        Public Overridable Sub OnBeginLabelEdit(ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Implements ITreeNode.OnBeginLabelEdit
            ' Edit label authorization
            e.CancelEdit = Not Me.Editable
        End Sub

        Public Overridable Sub OnEndLabelEdit(ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Implements ITreeNode.OnEndLabelEdit

            ' Cancel edit mode of node  if :
            If e.Label = String.Empty OrElse e.Label = Me.Text Then
                e.CancelEdit = True
            Else
                ' Update current node name.
                Me.Text = e.Label
                RaiseEvent Validated(Me, New EventArgs)
            End If
        End Sub

        Public Overridable Function OnItemDrag(ByVal e As System.Windows.Forms.ItemDragEventArgs) As System.Windows.Forms.DragDropEffects Implements ITreeNode.OnItemDrag
            Try
                ' On a root node ParentItem is Nothing. The exception is caught and the drag does
                ' not start.
                Dim pITreeObjectClass As ITreeNode = CType(ParentItem, ITreeNode)
                Dim pIRowClass As Hierarchic.IObjectClassRow = CType(CType(Me.Data, Hierarchic.IObjectRow).GetObjectClassRow, Hierarchic.IObjectClassRow)

                ' Payload layout is {source parent row, dragged row, source node}. OnDragDrop
                ' reads element 0 as the parent and skips anything that is not an IObjectRow.
                Dim dragObj As New System.Windows.Forms.DataObject(DragDropPrefix & pIRowClass.ClassGUID, New Object() {ParentItem.Data, Data, Me})

                ' Begin DragDrop process (Copy = 1, Move = 2, Link = 4)
                OnItemDrag = CType(Me.TreeView.DoDragDrop(dragObj, System.Windows.Forms.DragDropEffects.Link Or System.Windows.Forms.DragDropEffects.Copy Or System.Windows.Forms.DragDropEffects.Move), System.Windows.Forms.DragDropEffects)
            Catch ex As Exception
                Return System.Windows.Forms.DragDropEffects.None
            End Try
        End Function

        Public Overridable Function OnDragDrop(ByVal e As System.Windows.Forms.DragEventArgs) As System.Windows.Forms.DragDropEffects Implements ITreeNode.OnDragDrop
            Try
                ' Si le type de donnees valides cette operation
                Dim validForamt As String = String.Empty
                Dim validData() As Object = GetValidDragDropData(e.Data, e.Effect, validForamt)
                If validData Is Nothing OrElse validData.Length < 2 Then
                    Return System.Windows.Forms.DragDropEffects.None
                End If

                ' Element 0 of the payload is the source parent row.
                Dim parentRow As Engine.Data.Hierarchic.IObjectRow = CType(validData(0), Engine.Data.Hierarchic.IObjectRow), i As Integer
                For i = 1 To validData.Length - 1
                    If TypeOf validData(i) Is IObjectRow Then

                        Dim childRow As Hierarchic.IObjectRow = CType(validData(i), Hierarchic.IObjectRow)
                        Dim childNewRow As Engine.Data.Hierarchic.IObjectRow = Nothing
                        If e.Effect = System.Windows.Forms.DragDropEffects.Copy Then
                            childNewRow = childRow.Copy(CType(Me.Data, Hierarchic.IObjectRow))
                            ' Each new row is persisted as soon as it is created, so rows already
                            ' handled stay changed if a later one fails.
                            If childNewRow IsNot Nothing Then CType(childNewRow, IRow).Update(False)

                        ElseIf e.Effect = System.Windows.Forms.DragDropEffects.Move Then
                            Dim oThisRow As IObjectRow = CType(Me.Data, IObjectRow)

                            ' Dropped on its own parent, the row goes to index 0. Dropped on a
                            ' sibling, it takes the sibling's index under the shared parent; a
                            ' sibling at Index 3 puts it at 3. Otherwise it becomes a child of the
                            ' target, with no index given.
                            If parentRow Is oThisRow Then
                                childNewRow = childRow.Move(parentRow, CType(Me.Data, Hierarchic.IObjectRow), 0)
                            Else
                                Dim parentNode As TreeNode = CType(Parent, TreeNode)
                                If parentRow Is parentNode.Data Then
                                    childNewRow = childRow.Move(parentRow, CType(parentNode.Data, Hierarchic.IObjectRow), Me.Index)
                                Else
                                    childNewRow = childRow.Move(parentRow, CType(Me.Data, Hierarchic.IObjectRow))
                                End If
                            End If

                            If childNewRow IsNot Nothing Then CType(childNewRow, IRow).Update(False)

                        ElseIf e.Effect = System.Windows.Forms.DragDropEffects.Link Then
                            ' childRow suppose être un objet depuis le Workspace
                            childNewRow = childRow.Link(CType(Me.Data, Hierarchic.IObjectRow))
                            If childNewRow IsNot Nothing Then CType(childNewRow, IRow).Update(False)
                        End If
                    End If
                Next

                ' On signale que l'effet standard a fonctionne.
                Return e.Effect
            Catch exc5 As AppException
                exc5.ShowMsg()
                Return System.Windows.Forms.DragDropEffects.None
            Catch exc As Exception
                Dim msg As New AppException(exc, ResMan.GetString("ERR_DURING_OPERATION_") & ResMan.GetString("IDS_SUBSTRING_DRAG_DROP"))
                msg.ShowMsg()
                Return System.Windows.Forms.DragDropEffects.None
            End Try
        End Function

        Public Overridable Function OnDragOver(ByVal e As System.Windows.Forms.DragEventArgs) As System.Windows.Forms.DragDropEffects Implements ITreeNode.OnDragOver
            Try
                ' Si le type de donnees valides cette operation
                Dim validForamt As String = String.Empty
                ' The effect comes from the modifier keys, not from e.AllowedEffect.
                Dim beforeDragDropEffect As System.Windows.Forms.DragDropEffects = GetDragOverEffect(e.KeyState)

                Dim validData() As Object = GetValidDragDropData(e.Data, beforeDragDropEffect, validForamt)
                If validData Is Nothing OrElse validData.Length < 2 Then
                    Return System.Windows.Forms.DragDropEffects.None
                End If
                ' Check if the dragged row is the target or one of its parents

                If TypeOf validData(1) Is IObjectRow Then
                    ' Checked whenever element 1 of the payload is a row. It walks up from
                    ' this node through ParentItem and refuses a drop onto the dragged row or onto
                    ' any node below it.
                    Dim child As IObjectRow = CType(validData(1), IObjectRow)
                    Dim itestParent As ITreeNode = Me
                    While itestParent IsNot Nothing
                        If child Is itestParent.Data Then
                            Return System.Windows.Forms.DragDropEffects.None
                        End If
                        itestParent = CType(itestParent.ParentItem, ITreeNode)
                    End While
                End If

                Return beforeDragDropEffect
            Catch ex As Exception
                Return System.Windows.Forms.DragDropEffects.None
            End Try
        End Function

#End Region

        ' <summary>
        '  RAbOuTAGE
        '
        ' ajoute un event propre a la row dans laquelle le node travail 
        ' pour informer et mettre a jour l'etat de celui ci 
        ' </summary>
        Protected Sub AddEvents()
            If TypeOf Me.Data Is Hierarchic.IObjectRowEvents Then
                Dim pObjectRow As Hierarchic.IObjectRowEvents = CType(Me.Data, Hierarchic.IObjectRowEvents)

                ' Each AddHandler needs a matching RemoveHandler in RemoveEvents, or a removed
                ' node keeps reacting to the row.
                AddHandler pObjectRow.OnChildAdd, New Hierarchic.IObjectRowEvents.OnChildAddEventHandler(AddressOf OnChildAdd)
                AddHandler pObjectRow.OnChildAddAfter, New Hierarchic.IObjectRowEvents.OnChildAddAfterEventHandler(AddressOf OnChildAddAfter)
                AddHandler pObjectRow.OnChildRemove, New Hierarchic.IObjectRowEvents.OnChildRemoveEventHandler(AddressOf OnChildRemove)
                AddHandler pObjectRow.OnChildRemoved, New Hierarchic.IObjectRowEvents.OnChildRemovedEventHandler(AddressOf OnChildRemoved)
                AddHandler pObjectRow.OnChildUpdate, New Hierarchic.IObjectRowEvents.OnChildUpdateEventHandler(AddressOf OnChildUpdate)
            End If
        End Sub

        ' <summary>
        '   Enlever les pointeurs de event
        ' </summary>
        Protected Sub RemoveEvents()
            If TypeOf Me.Data Is Hierarchic.IObjectRowEvents Then
                Dim pObjectRow As Hierarchic.IObjectRowEvents = CType(Me.Data, Hierarchic.IObjectRowEvents)

                RemoveHandler pObjectRow.OnChildAdd, New Hierarchic.IObjectRowEvents.OnChildAddEventHandler(AddressOf OnChildAdd)
                RemoveHandler pObjectRow.OnChildAddAfter, New Hierarchic.IObjectRowEvents.OnChildAddAfterEventHandler(AddressOf OnChildAddAfter)
                RemoveHandler pObjectRow.OnChildRemove, New Hierarchic.IObjectRowEvents.OnChildRemoveEventHandler(AddressOf OnChildRemove)
                RemoveHandler pObjectRow.OnChildRemoved, New Hierarchic.IObjectRowEvents.OnChildRemovedEventHandler(AddressOf OnChildRemoved)
                RemoveHandler pObjectRow.OnChildUpdate, New Hierarchic.IObjectRowEvents.OnChildUpdateEventHandler(AddressOf OnChildUpdate)
            End If
        End Sub

        ''' <summary>
        '''     Get valide data from drag drop effect parameter
        ''' </summary>
        ''' <param name="dragData"></param>
        ''' <param name="validFormat"> String containt the data format (conform to treeview node type ) </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function GetValidDragDropData(ByVal dragData As System.Windows.Forms.IDataObject, _
                                                ByVal effect As System.Windows.Forms.DragDropEffects, _
                                                ByRef validFormat As String) As Object()

            Try
                'Rights Verification
                If Not Me.Data.HasPrivilege(2D) Then
                    Return Nothing
                End If

                ' With a format given, its data is returned without any class check.
                If validFormat = String.Empty Then

                    Dim format As String, i As Integer, childClassRows() As Engine.Data.IRow
                    Dim childClass As Hierarchic.IObjectClassRow
                    For Each format In dragData.GetFormats
                        If format.StartsWith(DragDropPrefix) Then
                            Dim Guid As String = format.Substring(DragDropPrefix.Length, format.Length - DragDropPrefix.Length)
                            ' Pas très propre moyennant une verif par class_guid car tous objets déplaces de meme class_guid seront reconnu 
                            If effect = System.Windows.Forms.DragDropEffects.Move Then
                                Dim rowObjectClass As IObjectClassRow = CType(Me.Data, IObjectRow).GetObjectClassRow()
                                If rowObjectClass.ClassGUID = Guid Then
                                    Return CType(dragData.GetData(format), Object())
                                End If
                            End If

                            ' si pas de move, alors c est soit une copy,  soit un ajout d'objet par un binding
                            If childClassRows Is Nothing Then
                                childClassRows = Me.ChildClasses
                            End If
                            ' on parcours une liste de <object_class>
                            For i = 0 To childClassRows.Length - 1
                                childClass = CType(childClassRows(i), IObjectClassRow)
                                ' The first format matching one of the child classes wins.
                                If childClass.ClassGUID = Guid Then
                                    ' on recherche si le guid du drag drop est le même que la classe contenu dans l'enfant
                                    Return CType(dragData.GetData(format), Object())
                                End If
                            Next
                        End If
                    Next

                    Return Nothing
                Else
                    Return CType(dragData.GetData(validFormat), Object())
                End If
            Catch ex As Exception
                ' Any failure, including a row with no class, rejects the drop.
                Return Nothing
            End Try
        End Function

        Protected Function GetDragOverEffect(ByVal keyState As Integer) As System.Windows.Forms.DragDropEffects
            ' KeyState bit 32 is Alt and bit 8 is Ctrl. Alt is checked first, so Ctrl+Alt gives
            ' Link. For example, 40 gives Link and 8 gives Copy. With neither key, the effect is
            ' Move.
            If (keyState And 32) = 32 Then Return System.Windows.Forms.DragDropEffects.Link
            If (keyState And 8) = 8 Then Return System.Windows.Forms.DragDropEffects.Copy
            Return System.Windows.Forms.DragDropEffects.Move
        End Function

        ''' <summary>
        ''' Factorisation de l'image en rapport avec le reference statut
        ''' Utilisée lors de OnAdd et OnChildAdd/OnChildRemove
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub UpdateReferenceStatut()

            ' Check for all args
            If Me.TreeView Is Nothing OrElse Me.TreeNodeClass Is Nothing Then Exit Sub

            ' Get Treeview iface
            Dim pTreeView As ITreeView = CType(Me.TreeView, ITreeView)

            ' Overlay only when the row is referenced more than once. A count of 0 or 1 sets
            ' overlay index 0.
            If Reference > 1 Then
                ' le reference statut est strictement plus grand que 1 on l'affuble de l'overlay du treeview
                pTreeView.SetNodeOverlay(Me, pTreeView.OverlayImageNameIndex(CStr(TreeNodeClass.Attribute("referenced_overlay_image", Nothing))))
            Else
                pTreeView.SetNodeOverlay(Me, 0)
            End If

            ' Cette operation permet de supprimer tout node n'ayant pas de parent.
            If Not HasParent() Then
                Me.Remove()
                Exit Sub
            End If

        End Sub

        ''' <summary>
        '''     Determine if node has parent in hierarchiecal structure 
        ''' </summary>
        ''' <returns>True : node has parent
        ''' <para>False : no parent detected</para></returns>
        ''' <remarks></remarks>
        Protected Function HasParent() As Boolean
            ' Any failure, including a root node without ParentItem, counts as having a parent, so
            ' the node is kept.
            Try

                ' Get node data row
                Dim pObjectRow As IObjectRow = CType(Me.Data, IObjectRow)

                ' Get node parent
                Dim pITreeNodeParent As ITreeNode = CType(ParentItem, ITreeNode)
                Dim pObjectRowParent As IObjectRow = CType(pITreeNodeParent.Data, IObjectRow)

                ' Get all IHierarchyRow 
                Dim rowHierarchies() As IRow = pObjectRow.GetHierarchyRows, pHierarchyRow As IHierarchyRow

                ' Check for create hierachical structure
                For Each pHierarchyRow In rowHierarchies
                    ' A link is a hierarchy row or a hierarchy selection row whose ParentID equals
                    ' the ObjectID of the parent row.
                    If pHierarchyRow.ParentID = pObjectRowParent.ObjectID Then Return True
                Next

                ' Get all hierachic selection
                Dim rowSelectionHierachies() As IRow = pObjectRow.GetHierarchySelectionRows, pHierarchySelectionRow As IHierarchySelectionRow

                ' Check for create hierachical structure
                For Each pHierarchySelectionRow In rowSelectionHierachies
                    If pHierarchySelectionRow.ParentID = pObjectRowParent.ObjectID Then Return True
                Next

                'No parent detected
                Return False

            Catch ex As AppException
                Return True
            Catch exc As Exception
                Return True
            End Try
        End Function

    End Class

End Namespace
