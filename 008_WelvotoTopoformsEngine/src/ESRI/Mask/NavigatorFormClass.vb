' Turns a selection of rows into a tree-driven navigator: the rows are listed under the first node
' of a tree view, and picking a node rebinds a separate target form, named by the "form"
' attribute, to that node's data. On the first multi-row binding, a named child control of that
' target form is lifted out of its own parent and hosted inside a named parent control of the
' navigator, and the navigator is resized around it. ResetParentForm puts that control back when
' the navigator is unbound or closed. SelectNode feeds every node choice back through BindData as
' a one-element array, which BindData forwards straight to the target form. UpdateRow, UndoRow and
' RefreshRow walk the first-level nodes, selecting each in turn so the child control's receiver
' acts on that node's data.
Imports System.ComponentModel
Imports System.Xml
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.Mask
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Control.TreeView
Imports Welvoto.Topoforms.Engine.Data
Imports RowEnum = Welvoto.Topoforms.Engine.ESRI.Data.RowEnum
Imports Row = Welvoto.Topoforms.Engine.Data.Row
Imports IRow = Welvoto.Topoforms.Engine.Data.IRow


Namespace ESRI.Mask
    Partial Public Class NavigatorFormClass

#Region "Private member variables"
        ''' <summary>
        ''' Control of this navigator, found by the "parent_control" attribute, that hosts the
        ''' borrowed child control while the navigator is bound.
        ''' </summary>
        Private m_ParentControl As System.Windows.Forms.Control
        ''' <summary>
        ''' Target form resolved from the "form" receiver; SetParentForm clears its TopLevel flag,
        ''' and ResetParentForm sets it back and moves the form to the navigator's location.
        ''' </summary>
        Private m_FormClass As Form
        ''' <summary>
        ''' Tree view found by the "treeview" attribute in AddNodes; UpdateRow, UndoRow, RefreshRow
        ''' and ResetParentForm all use it, so AddNodes must have run first.
        ''' </summary>
        Private m_TreeView As ITreeView
        ''' <summary>
        ''' Control exposed by the "child_control" binder; it is moved between its original parent
        ''' and m_ParentControl.
        ''' </summary>
        Private m_ChildControl As System.Windows.Forms.Control

        ''' <summary>
        ''' Original parent of the child control, remembered in SetParentForm so ResetParentForm can
        ''' hand the control back to it.
        ''' </summary>
        Private m_OldParentChildControl As System.Windows.Forms.Control

        ''' <summary>
        ''' Handlers returned by UpdateEventHandler, kept so they are attached only once and can be
        ''' detached in ResetParentForm.
        ''' </summary>
        Private m_pAfterSelectNodeEvent As [Delegate]
        Private m_pBeforeSelectNodeEvent As [Delegate]
        ''' <summary>
        ''' Enumerator over all rows given to AddNodes; its Dirty flag decides whether UndoRow and
        ''' RefreshRow do anything.
        ''' </summary>
        Private m_pRowEnum As RowEnum

        ''' <summary>
        ''' Child control layout captured only on first load, so ResetParentForm restores the values
        ''' it had before any move rather than the ones SetParentForm forces.
        ''' </summary>
        Private m_oldChildlocation As System.Drawing.Point
        Private m_oldChildAnchor As System.Windows.Forms.AnchorStyles
        Private m_oldChildDock As DockStyle

        ''' <summary>
        ''' Name of the child receiver, copied in SetParentForm; the node handlers and row methods
        ''' look the receiver up by it, so they depend on SetParentForm having run.
        ''' </summary>
        Private m_ChildControlName As String

#End Region

#Region "Public methods"


        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

        End Sub

        ''' <summary>
        ''' Reads the navigator's settings from its XML element after the base creation; missing
        ''' "form", "parent_control", "child_control" or "treeview" values are traced as errors but
        ''' do not stop creation, so these attributes may be Nothing when BindData and SetParentForm
        ''' read them.
        ''' </summary>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
            Dim pXML As Engine.API.XML

            MyBase.Create(Parent, XMLElement)

            ' Définition des propriétés par défaut
            m_pAttributes("row_class_name") = Identifier
            ' Defaults are set before the XML is read, so the XML can override them.
            m_pAttributes("visible_in_selector") = False

            ' Lecture du XML
            pXML = New Engine.API.XML(m_pXmlElement)


            ' Each required attribute defaults to Nothing, which is exactly what the following
            ' check detects.
            pXML.SetAttribute(m_pAttributes, "form", Nothing, "empty")
            ' Vérification de l'existence de la propriété "form"
            If m_pAttributes("form") Is Nothing Then
                App.Trace(ResMan.GetString("ERR_NO_FORM_NAVIGATOR"), App.logSeverity.Error, Nothing, XMLElement)
            End If


            pXML.SetAttribute(m_pAttributes, "parent_control", Nothing, "empty")
            ' Vérification de l'existence de la propriété "parent_control"
            If m_pAttributes("parent_control") Is Nothing Then
                App.Trace(ResMan.GetString("ERR_NO_PARENTCONTROL_NAVIGATOR"), App.logSeverity.Error, Nothing, XMLElement)
            End If

            pXML.SetAttribute(m_pAttributes, "child_control", Nothing, "empty")
            ' Vérification de l'existence de la propriété "child_control"
            If m_pAttributes("child_control") Is Nothing Then
                App.Trace(ResMan.GetString("ERR_NO_CHILDCONTROL_NAVIGATOR"), App.logSeverity.Error, Nothing, XMLElement)
            End If

            pXML.SetAttribute(m_pAttributes, "treeview", Nothing, "empty")
            ' Vérification de l'existence de la propriété "treeview"
            If m_pAttributes("treeview") Is Nothing Then
                App.Trace(ResMan.GetString("ERR_NO_TREEVIEW_NAVIGATOR"), App.logSeverity.Error, Nothing, XMLElement)
            End If

            ' The row limit defaults to 10; BindData treats -1 as no limit.
            pXML.SetAttribute(m_pAttributes, "max_row_displayed", 10, "empty")


        End Sub

        Public Overloads Overrides Sub Destroy()
            MyBase.Destroy()
        End Sub

        ''' <summary>
        ''' A single row goes straight to the target form; several rows open a transaction and build
        ''' or refresh the navigator tree. With the default limit of 10 and 25 rows, the user is
        ''' asked to confirm when App.ShowNavigatorMaxMessage is set, otherwise an error naming 10
        ''' is raised; with 5 rows no check is made.
        ''' </summary>
        Public Overrides Function BindData(ByVal pRows() As Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object

            Try
                ' A second multi-row binding while the navigator is shown is refused; single-row
                ' calls, such as those coming from SelectNode, are still allowed while it is
                ' visible.
                If pRows.Length > 1 And Me.Visible Then
                    Throw New Engine.API.AppException("Le navigateur est déjà affiché. Veuillez le fermer avant d'en ouvrir un autre.")
                End If
            Catch exc As Exception
                Throw exc
            End Try
            Try
                Dim dataReceiver As IDataReceiver


                ' -1 disables the limit; only a count strictly above the limit triggers the prompt
                ' or the error.
                If pRows.Length > 1 And Attribute("max_row_displayed", Nothing) <> -1 AndAlso pRows.Length > Attribute("max_row_displayed", Nothing) Then
                    If App.ShowNavigatorMaxMessage Then
                        Dim s As String
                        s = CStr(pRows.Length) & " entités sont sélectionnées. L'ouverture du formulaire peut prendre du temps, voulez-vous continuer ?"
                        If App.InfoMsgBox.Show(s, "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.No Then
                            Throw New AppException("L'opération est annulée.")
                        End If
                    Else
                        Throw New AppException(ResMan.GetString("ERR_TOO_MUCH_ROW_").Replace("%0", CStr(Attribute("max_row_displayed", Nothing))))
                    End If
                End If

                ' Gestion de la fiche compartiment
                If Not App.ParentForm Is Nothing AndAlso (Not TypeOf App.ParentForm Is FinderFormClass And Not Me.Name = App.ParentForm.Name) Then
                    ' The current parent form is adopted unless it is a finder form or this
                    ' navigator itself, compared by name.
                    Me.m_pParentForm = App.ParentForm
                End If
                dataReceiver = Nothing
                ' The "form" attribute names the receiver that is bound to each selected row.
                If Not (Attribute("form", Nothing) Is Nothing) Then
                    dataReceiver = DataReceiverCollection.DataReceiver(CStr(Attribute("form", Nothing)))
                    If dataReceiver Is Nothing Then
                        Throw New Engine.API.AppException(ResMan.GetString("ERR_INVALID_NAVIGATOR_").Replace("%0", CStr(Attribute("form", Nothing))))
                    End If

                End If

                ' One row with a known target: no tree is built and the row is bound directly to
                ' the target form. This is the branch SelectNode relies on.
                If Not pRows Is Nothing AndAlso pRows.Length = 1 AndAlso Not (dataReceiver Is Nothing) Then

                    dataReceiver.BindData(pRows, "")

                Else

                    ' Nothing is built unless FormManageTransaction returns True for the open
                    ' action.
                    If FormManageTransaction(transactionAction.Open) Then
                        If Not m_bLoaded Then

                            ' First load: the window handle and the target form's controls are
                            ' created before the child control can be moved out of that form.
                            CreateControl()

                            CType(dataReceiver, Engine.Mask.FormClass).LoadControls()

                            ' m_bLoaded is set only after the move succeeds, so a failed
                            ' SetParentForm leaves the next call on the first-load path.
                            If SetParentForm(dataReceiver) Then
                                AddNodes(pRows)

                                m_bLoaded = True
                                Show(pRows)

                            End If

                        Else
                            ' Later loads show the navigator first, then re-host the child control
                            ' and rebuild the nodes; SetParentForm skips the resize this time
                            ' because m_bLoaded is already set.
                            Show(pRows)
                            If SetParentForm(dataReceiver) Then
                                AddNodes(pRows)
                            End If
                        End If
                    End If
                End If
            Catch er As Engine.API.AppException
                ' Rollback only applies when the navigator is shown; application errors keep their
                ' message, while other errors are wrapped.
                If Me.Visible Then
                    UnbindData(pRows, transactionAction.Rollback)
                End If
                Throw er
            Catch ex As Exception
                If Me.Visible Then
                    UnbindData(pRows, transactionAction.Rollback)
                End If
                Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_BINDING_FORM"))
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Restores the child control, hides the navigator and unbinds its own bindings, but only
        ''' when FormManageTransaction returns True for eTransaction.
        ''' </summary>
        Public Overrides Sub UnbindData(ByVal pRows() As Engine.Data.IRow, ByVal eTransaction As transactionAction)
            Try
                If FormManageTransaction(eTransaction) Then
                    ResetParentForm()
                    MyBase.Hide()
                    ' Unbinder les contrôles
                    If Not m_pBindingMgr Is Nothing Then CType(m_pBindingMgr, IDataReceiver).UnbindData(pRows, eTransaction)
                End If
            Catch er As Engine.API.AppException
                Throw er
            Catch ex As Exception
                Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_UNBIND_FORM"))
            End Try
        End Sub

        ''' <summary>
        ''' Saves every row listed under the root node. Each node is selected first so the child
        ''' receiver holds its data; when validation is not done on node change it is done here, and
        ''' the first invalid row sets cancel and stops the loop with its message.
        ''' </summary>
        Public Overrides Sub UpdateRow(ByRef cancel As Boolean)
            Try

                Dim dataReceiver As IDataReceiver
                Dim fd As Engine.Control.TreeView.TreeNode
                Dim res As Object
                Dim s As String

                dataReceiver = Nothing

                ' The child receiver is found through the name stored by SetParentForm, not
                ' through the attribute itself.
                If Not (Attribute("child_control", Nothing) Is Nothing) Then
                    dataReceiver = DataReceiverCollection.DataReceiver(m_ChildControlName)

                End If
                If dataReceiver Is Nothing Then
                    Throw New Engine.API.AppException(ResMan.GetString("ERR_INVALID_CHILDCONTROL_").Replace("%0", CStr(Attribute("child_control", Nothing))))
                End If

                Dim parentNode As Engine.Control.TreeView.TreeNode

                ' The root node at Nodes(0) is taken as the layer node whose direct children are the
                ' feature rows. With no node there is nothing to save.
                parentNode = Nothing
                If CType(m_TreeView, System.Windows.Forms.TreeView).Nodes.Count > 0 Then
                    parentNode = CType(CType(m_TreeView, System.Windows.Forms.TreeView).Nodes(0), Engine.Control.TreeView.TreeNode)
                End If

                If parentNode Is Nothing Then
                    Exit Sub
                End If
                For Each fd In CType(parentNode, System.Windows.Forms.TreeNode).Nodes

                    ' Setting SelectedNode from code raises the tree events with an unknown
                    ' action, which the handlers ignore, so SelectNode is called explicitly to
                    ' rebind; an already selected node is taken as already bound.
                    If Not fd.Selected() Then
                        CType(m_TreeView, System.Windows.Forms.TreeView).SelectedNode = fd
                        SelectNode(fd)
                    End If
                    ' Essaie de sauvegarde sur tous les noeuds du premier niveau de l'arborescence
                    If Not (App.ValidateOnNodeChange) Then
                        ' A non-Nothing result is the validation message; Nothing means the row is
                        ' valid.
                        res = dataReceiver.GetInfoRow("IsValid", True, Nothing)
                        If Not (res Is Nothing) Then
                            cancel = True
                            s = res & vbCrLf & ResMan.GetString("INF_UPDATE_NOTDONE")
                            Throw New Engine.API.AppException(s)
                        End If

                    End If

                    ' The same cancel flag is passed to the receiver, which may set it.
                    dataReceiver.UpdateRow(cancel)

                Next

            Catch er As AppException
                Throw er
            Catch ex As Exception
                Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_UPDATE_FORM"))
            End Try
        End Sub

        ''' <summary>
        ''' Undoes every first-level node when the row enumerator is dirty, selecting each node so
        ''' the child receiver undoes the row it currently shows.
        ''' </summary>
        Public Overrides Sub UndoRow()
            Try

                Dim dataReceiver As IDataReceiver
                Dim fd As Engine.Control.TreeView.TreeNode
                Dim parentNode As Engine.Control.TreeView.TreeNode


                dataReceiver = Nothing

                If Not (Attribute("child_control", Nothing) Is Nothing) Then
                    dataReceiver = DataReceiverCollection.DataReceiver(m_ChildControlName)
                End If

                If dataReceiver Is Nothing Then

                    Throw New Engine.API.AppException(ResMan.GetString("ERR_INVALID_CHILDCONTROL_").Replace("%0", CStr(Attribute("child_control", Nothing))))

                End If

                ' Essaie de Undo sur tous les noeuds du premier niveau de l'arborescence
                If m_pRowEnum.Dirty Then

                    ' The root node must exist; without it there are no rows to undo.
                    parentNode = Nothing
                    If CType(m_TreeView, System.Windows.Forms.TreeView).Nodes.Count > 0 Then parentNode = CType(CType(m_TreeView, System.Windows.Forms.TreeView).Nodes(0), Engine.Control.TreeView.TreeNode)
                    If parentNode Is Nothing Then
                        Exit Sub
                    End If
                    For Each fd In CType(parentNode, System.Windows.Forms.TreeNode).Nodes

                        If Not fd.Selected() Then
                            CType(m_TreeView, System.Windows.Forms.TreeView).SelectedNode = fd
                            SelectNode(fd)
                        End If
                        dataReceiver.UndoRow()
                    Next
                End If
            Catch er As AppException
                Throw er
            Catch ex As Exception
                Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_UNDO_FORM"))
            End Try
        End Sub

        ''' <summary>
        ''' Same walk as UndoRow, refreshing each first-level node's row; a clean enumerator leaves
        ''' everything untouched.
        ''' </summary>
        Public Overrides Sub RefreshRow()
            Try

                Dim dataReceiver As IDataReceiver
                Dim fd As Engine.Control.TreeView.TreeNode
                Dim parentNode As Engine.Control.TreeView.TreeNode


                dataReceiver = Nothing

                If Not (Attribute("child_control", Nothing) Is Nothing) Then
                    dataReceiver = DataReceiverCollection.DataReceiver(m_ChildControlName)
                End If

                If dataReceiver Is Nothing Then

                    Throw New Engine.API.AppException(ResMan.GetString("ERR_INVALID_CHILDCONTROL_").Replace("%0", CStr(Attribute("child_control", Nothing))))

                End If

                ' Essaie de Refresh sur tous les noeuds du premier niveau de l'arborescence
                If m_pRowEnum.Dirty Then

                    parentNode = Nothing
                    If CType(m_TreeView, System.Windows.Forms.TreeView).Nodes.Count > 0 Then parentNode = CType(CType(m_TreeView, System.Windows.Forms.TreeView).Nodes(0), Engine.Control.TreeView.TreeNode)
                    If parentNode Is Nothing Then
                        Exit Sub
                    End If
                    For Each fd In CType(parentNode, System.Windows.Forms.TreeNode).Nodes

                        If Not fd.Selected() Then
                            CType(m_TreeView, System.Windows.Forms.TreeView).SelectedNode = fd
                            SelectNode(fd)
                        End If
                        dataReceiver.RefreshRow()
                    Next
                End If
            Catch er As AppException
                Throw er
            Catch ex As Exception
                Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_REFRESH_FORM"))
            End Try
        End Sub

        ''' <summary>
        ''' Returns m_pRows, not the enumerator built in AddNodes.
        ''' </summary>
        Public Overrides Function GetBindedRows() As IRow()
            Return m_pRows
        End Function
#End Region

#Region "Private methods"

        ' Utile afin de relacher le formulaire car le Contxet menu est smooth'...
        Private Sub NavigatorFormClass_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
            ' Closing the window puts the borrowed child control back and detaches the tree
            ' handlers, even when UnbindData was not called.
            ResetParentForm()
        End Sub


        ' evènements du Tree
        ' Tester ce que souhaite le mec
        ' NewDataReplace : on switche avant de faire ce qu'il faut (securité)
        ' SaveDataReplace ou DoNothing : on sauve en passant l'arg Cancel à True si l'utilisateur abandonne (passage sur le mask non vérifié)
        Protected Sub OnNodeBeforeSelect(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs)
            ' Runs before a node change. Only keyboard and mouse actions are checked; a missing
            ' child receiver or, when App.ValidateOnNodeChange is set, an invalid current row
            ' cancels the change. The message is shown rather than thrown because this is an event
            ' handler.
            Try
                Dim dataReceiver As IDataReceiver
                Dim res As Object
                Dim s As String

                If e.Action = TreeViewAction.ByKeyboard Or e.Action = TreeViewAction.ByMouse Then

                    ' Focus leaves the tree for the parent control before the current row's
                    ' validity is asked.
                    m_ParentControl.Focus()
                    dataReceiver = Nothing
                    If Not (Attribute("child_control", Nothing) Is Nothing) Then
                        dataReceiver = DataReceiverCollection.DataReceiver(m_ChildControlName)

                    End If
                    If dataReceiver Is Nothing Then
                        ' Cancel is set before the throw; the local catch keeps it, so the
                        ' selection does not change.
                        e.Cancel = True
                        Throw New Engine.API.AppException(ResMan.GetString("ERR_INVALID_CHILDCONTROL_").Replace("%0", CStr(Attribute("child_control", Nothing))))

                    Else

                        ' Essaie de sauvegarde sur tous les noeuds du premier niveau de l'arborescence
                        If App.ValidateOnNodeChange Then
                            res = dataReceiver.GetInfoRow("IsValid", True, Nothing)
                            If Not (res Is Nothing) Then
                                e.Cancel = True
                                s = res & vbCrLf & ResMan.GetString("INF_UPDATE_NOTDONE")
                                Throw New Engine.API.AppException(s)
                            End If

                        End If
                    End If


                End If


            Catch er As Engine.API.AppException
                er.ShowMsg(Me.Text)
            Catch ex As Exception
                Dim er As Engine.API.AppException = New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_SELECT_NODE"))
                er.ShowMsg(Me.Text)
            End Try

        End Sub

        ''' <summary>
        ''' After a user selection, the chosen node's data is bound to the target form through
        ''' SelectNode; selected nodes of other types are ignored.
        ''' </summary>
        Protected Sub OnNodeAfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs)
            Try
                If e.Action = TreeViewAction.ByKeyboard Or e.Action = TreeViewAction.ByMouse Then
                    Dim objTreeView As Engine.Control.TreeView.TreeView

                    objTreeView = CType(sender, Engine.Control.TreeView.TreeView)

                    Cursor.Current = Cursors.WaitCursor

                    If Not (CType(objTreeView, System.Windows.Forms.TreeView).SelectedNode Is Nothing) Then

                        If TypeOf CType(objTreeView, System.Windows.Forms.TreeView).SelectedNode Is Welvoto.Topoforms.Engine.Control.TreeView.TreeNode Then
                            Dim dataNode As Welvoto.Topoforms.Engine.Control.TreeView.TreeNode = CType(CType(objTreeView, System.Windows.Forms.TreeView).SelectedNode, Welvoto.Topoforms.Engine.Control.TreeView.TreeNode)
                            SelectNode(dataNode)
                        End If
                    End If
                End If

            Catch er As Engine.API.AppException
                er.ShowMsg(Me.Text)
            Catch ex As Exception
                Dim er As Engine.API.AppException = New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_SELECT_NODE"))
                er.ShowMsg(Me.Text)
            Finally
                ' The cursor is restored even if binding fails.
                Cursor.Current = Cursors.Default
            End Try
        End Sub

        ''' <summary>
        ''' Builds the tree: the root node must already exist in the tree view, and each row becomes
        ''' a child of it. For three rows, three nodes are added and populated, each one bound in
        ''' turn, then the root node is selected and bound last.
        ''' </summary>
        Protected Sub AddNodes(ByVal pRows As Engine.Data.IRow())
            Try
                Dim pTreeControl As System.Windows.Forms.Control

                ' The control must be a WinForms TreeView that can also be used as ITreeView.
                pTreeControl = Me.GetControlByName(CType(Me, System.Windows.Forms.Control), CStr(Attribute("treeview", Nothing)))
                If (Not pTreeControl Is Nothing) AndAlso (TypeOf pTreeControl Is System.Windows.Forms.TreeView) Then

                    m_TreeView = CType(pTreeControl, ITreeView)
                    ' Création du racordeur de données entre les lignes à afficher (pRows) et le Treeview
                    m_pRowEnum = New RowEnum(pRows)
                    ' All rows are bound to the navigator's own bindings through one enumerator,
                    ' passed as a one-element array; with no binding manager this step is skipped.
                    Dim enums() As RowEnum = {m_pRowEnum}

                    If Not (m_pBindingMgr Is Nothing) Then

                        CType(m_pBindingMgr, IDataReceiver).BindData(enums, "")
                    End If

                    ' Ajout du premier noeud (LayerNode)
                    Dim layerNode As Engine.Control.TreeView.TreeNode

                    ' Nodes(0) throws when the tree has no root; that error is wrapped as a
                    ' selection error.
                    layerNode = CType(CType(pTreeControl, System.Windows.Forms.TreeView).Nodes(0), Engine.Control.TreeView.TreeNode)
                    If Not layerNode Is Nothing Then
                        ' Pour chaque ligne, créer un noeud-fils puis développer le noeud
                        For Each pRow As Welvoto.Topoforms.Engine.Data.IRow In pRows
                            ' Ajout d'un noeud
                            Dim rowNode As ITreeNode
                            rowNode = m_TreeView.AddNode(layerNode, pRow)
                            ' Each new node is populated before it is selected, so its sub-nodes
                            ' exist when ExpandAll runs.
                            If Not (rowNode Is Nothing) Then

                                ' Remplissage du noeud
                                m_TreeView.Populate(CType(rowNode, Engine.Control.TreeView.TreeNode), -1)
                                ' Selection du premier node
                                SelectNode(CType(rowNode, Engine.Control.TreeView.TreeNode))
                            End If
                        Next
                    End If
                    CType(pTreeControl, System.Windows.Forms.TreeView).ExpandAll()
                    ' Selection du premier node
                    CType(pTreeControl, System.Windows.Forms.TreeView).SelectedNode = layerNode

                    ' Selecting the root last leaves the root's data bound to the target form once
                    ' the tree is built.
                    SelectNode(layerNode)

                    ' Ajout des evénements
                    If m_pAfterSelectNodeEvent Is Nothing Then
                        ' Handlers are attached only when none is stored, since AddNodes runs on
                        ' every multi-row binding; ResetParentForm clears them, so the next build
                        ' attaches them again.
                        m_pAfterSelectNodeEvent = UpdateEventHandler(pTreeControl, "AfterSelect", "OnNodeAfterSelect")
                    End If
                    If m_pBeforeSelectNodeEvent Is Nothing Then
                        m_pBeforeSelectNodeEvent = UpdateEventHandler(pTreeControl, "BeforeSelect", "OnNodeBeforeSelect")
                    End If

                Else
                    ' Not a treeview
                    Throw New Engine.API.AppException(ResMan.GetString("ERR_INVALID_NAVIGATOR_TREE_").Replace("%0", CStr(Attribute("treeview", Nothing))))

                End If
            Catch er As AppException
                Throw er
            Catch ex As Exception
                Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_SELECT_NODE"))
            End Try
        End Sub

        ''' <summary>
        ''' Embeds the child control inside the parent control and returns True; any failure is
        ''' raised as an exception instead of returning False.
        ''' </summary>
        Protected Function SetParentForm(ByVal dataReceiver As IDataReceiver) As Boolean
            ' Fil conducteur du module

            Try

                ' The target receiver must be a Form; it is made non-top-level while its control
                ' is hosted here.
                m_FormClass = CType(dataReceiver, Form)
                m_FormClass.TopLevel = False

                If Not (Attribute("parent_control", Nothing) Is Nothing) Then
                    m_ParentControl = Me.GetControlByName(CType(Me, System.Windows.Forms.Control), CStr(Attribute("parent_control", Nothing)))
                End If
                If m_ParentControl Is Nothing Then
                    Throw New Engine.API.AppException(ResMan.GetString("ERR_INVALID_PARENTCONTROL_").Replace("%0", CStr(Attribute("parent_control", Nothing))))
                End If

                ' Stored name used later by the node handlers and the row methods.
                m_ChildControlName = CStr(Attribute("child_control", Nothing))
                Dim dataReceiver2 As IDataReceiver
                dataReceiver2 = Nothing
                If Not (Attribute("child_control", Nothing) Is Nothing) Then
                    dataReceiver2 = DataReceiverCollection.DataReceiver(m_ChildControlName)
                End If

                If dataReceiver2 Is Nothing Then
                    Throw New Engine.API.AppException(ResMan.GetString("ERR_INVALID_CHILDCONTROL_").Replace("%0", CStr(Attribute("child_control", Nothing))))
                End If

                ' Dans le cas ou c'est un compartiment, le dataReceivzer2 ets le compartimentbinder  et donc le children n'es elkle pas dans la collection de contrôle...donc test sur l'existence

                m_ChildControl = CType(CType(dataReceiver2, Engine.Binding.Control.Binder).BindingObject, System.Windows.Forms.Control)

                ' A control that is already hosted is left alone, so repeated calls do not move it
                ' twice.
                If Not m_ParentControl.Controls.Contains(m_ChildControl) Then

                    ' Vérifier qu'il n'est pas dans la famille
                    If Me.GetControlByName(CType(m_FormClass, System.Windows.Forms.Control), m_ChildControl.Name) Is Nothing Then
                        ' The child must belong to the target form, checked by name, before it is
                        ' moved.
                        Throw New Engine.API.AppException(ResMan.GetString("ERR_INVALID_CHILDCONTROL_").Replace("%0", CStr(Attribute("child_control", Nothing))))
                    End If

                    ' The resize happens once: the navigator grows or shrinks by the size
                    ' difference. A navigator 800 wide, a parent control 500 wide and a child 600
                    ' wide give a navigator of 900 and a parent control of 600.
                    If Not m_bLoaded Then
                        ' les dimensions
                        Me.Width = Me.Width - m_ParentControl.Width + m_ChildControl.Width
                        Me.Height = Me.Height - m_ParentControl.Height + m_ChildControl.Height
                        m_ParentControl.Height = m_ChildControl.Height
                        m_ParentControl.Width = m_ChildControl.Width
                        m_oldChildAnchor = m_ChildControl.Anchor
                        m_oldChildDock = m_ChildControl.Dock
                        m_oldChildlocation = m_ChildControl.Location
                    End If
                    ' The child is placed at the parent's origin and anchored on all sides so it
                    ' follows the parent's size.
                    m_ChildControl.Top = 0
                    m_ChildControl.Left = 0
                    m_ChildControl.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top

                    ' The control is removed from its old parent before being added, and the old
                    ' parent is kept for the return trip.
                    m_OldParentChildControl = m_ChildControl.Parent
                    m_OldParentChildControl.Controls.Remove(m_ChildControl)
                    m_ParentControl.Controls.Add(m_ChildControl)
                End If

                Return True

            Catch er As Engine.API.AppException
                Throw er
            Catch ex As Exception
                Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_SETPARENT_FORM"))
            End Try

        End Function

        ''' <summary>
        ''' Undoes SetParentForm and the event wiring done in AddNodes; it is also reached from the
        ''' Closing handler.
        ''' </summary>
        Protected Sub ResetParentForm()
            Try

                ' On désafecte les evènements du treeview
                RemoveEventHandler(m_pAfterSelectNodeEvent, CType(m_TreeView, System.Windows.Forms.Control), "AfterSelect", "OnNodeAfterSelect")
                m_pAfterSelectNodeEvent = Nothing
                RemoveEventHandler(m_pBeforeSelectNodeEvent, CType(m_TreeView, System.Windows.Forms.Control), "BeforeSelect", "OnNodeBeforeSelect")
                m_pBeforeSelectNodeEvent = Nothing

                ' Acts only when the parent control holds something and a target form was set; the
                ' child's saved layout is put back before it returns to its old parent.
                If Not (m_ParentControl Is Nothing) AndAlso m_ParentControl.Controls.Count > 0 Then

                    If Not m_FormClass Is Nothing Then
                        m_ChildControl.Location = m_oldChildlocation
                        m_ChildControl.Anchor = m_oldChildAnchor
                        m_ChildControl.Dock = m_oldChildDock
                        m_ParentControl.Controls.Remove(m_ChildControl)
                        m_OldParentChildControl.Controls.Add(m_ChildControl)
                        ' The target form becomes a standalone window again, placed where the
                        ' navigator is.
                        m_FormClass.TopLevel = True
                        m_FormClass.Location = Me.Location
                    End If
                End If
            Catch er As Engine.API.AppException
                Throw er
            Catch ex As Exception
                Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_SETPARENT_FORM"))
            End Try
        End Sub


        ''' <summary>
        ''' Binds a node's data to the target form through BindData's single-row branch: a node
        ''' holding a RowEnum passes that enumerator, and any other node's data is cast to Row.
        ''' </summary>
        Protected Sub SelectNode(ByVal selectedNode As Engine.Control.TreeView.TreeNode)

            If TypeOf selectedNode.Data Is RowEnum Then
                Dim enums() As RowEnum = {CType(selectedNode.Data, RowEnum)}

                BindData(enums, "")
                ' Récupération des lignes du noeud sélectionné
            Else
                Dim rows() As Row = {CType(selectedNode.Data, Row)}
                BindData(rows, "")
            End If

        End Sub

#End Region

    End Class


End Namespace
