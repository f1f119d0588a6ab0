' A tab control that remembers a preferred tab index, reselects it whenever its visibility
' changes, resizes its form when its visibility flag is set, and draws tab captions itself.
' Selecting a tab in edit mode can press that page's Add button automatically, when the page's
' list view has CREE as its first column header and no item whose text equals 1. Owner drawing
' colors a caption red when the page's list view has no items. The data binding members either
' return empty values or throw, so the control takes part in the engine only as an IObject with a
' parent and XML element.
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.App
Imports Welvoto.Topoforms.Engine.Binding.Class

Namespace Control
    ''' <summary>TabControl</summary>
    <System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.TabControl))> _
     Public Class TabControl
        Inherits System.Windows.Forms.TabControl
        Implements ITabControl

#Region "   Member Variables"

        ''' <summary>
        ''' Set by Create; Workspace reads through it.
        ''' </summary>
        Protected m_pParent As IObject
        Protected m_pXmlElement As System.Xml.XmlElement
        ''' <summary>
        ''' Backs Identifier and Attribute; created empty in the constructor.
        ''' </summary>
        Protected m_pAttributes As Hashtable

#End Region

#Region "   Declarations"

        ''' <summary>
        ''' Backing field for tabControlVisible; setting that property resizes the form but leaves
        ''' the control's own Visible untouched.
        ''' </summary>
        Protected m_tabControlVisible As Boolean = True
        ''' <summary>
        ''' Backing field for tabControlShow.
        ''' </summary>
        Protected m_tabControlShow As Boolean = False
        ''' <summary>
        ''' -1 means no preferred tab, so VisibleChanged selects the first page.
        ''' </summary>
        Protected m_iSelectedTabIndex As Integer = -1

#End Region

#Region "   Constructor"

        Sub New()
            m_pAttributes = New Hashtable
        End Sub
#End Region

#Region "   Interface IObject"

        ''' <summary>
        ''' Only records parent and element; unlike the other controls no helper objects or rows are
        ''' created.
        ''' </summary>
        Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement
        End Sub

        Public Overridable Sub Destroy() Implements IObject.Destroy

        End Sub

        Public ReadOnly Property Identifier() As String Implements Engine.IObject.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then
                    Identifier = m_pAttributes.Item("identifier")
                ElseIf m_pAttributes.Contains("name") Then
                    Identifier = m_pAttributes.Item("name")
                Else
                    ' Needs Create to have set m_pXmlElement, otherwise NullReferenceException.
                    Identifier = m_pXmlElement.Name
                End If
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
            Get
                ' Any lookup exception returns the default.
                Try
                    If Not m_pAttributes.Contains(Name) Then
                        Attribute = [default]
                    Else
                        Attribute = m_pAttributes.Item(Name)
                    End If
                Catch
                    Attribute = [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Data.IDataObject.Workspace
            Get
                ' Nothing unless the parent implements IDataObject.
                If m_pParent Is Nothing Then Return Nothing
                If Not TypeOf m_pParent Is IDataObject Then Return Nothing
                Return CType(m_pParent, IDataObject).Workspace
            End Get
        End Property

#End Region

#Region "   Properties"

        <System.ComponentModel.Description("SelectedTabIndex") _
        , System.ComponentModel.Category("TopoForms")> _
         Public Property SelectedTabIndex() As Integer
            Get

                Return m_iSelectedTabIndex
            End Get
            Set(ByVal Value As Integer)

                ' The field is stored before SelectedIndex is set, so the preference survives even
                ' if applying it throws, and VisibleChanged applies it again later.
                m_iSelectedTabIndex = Value
                SelectedIndex = Value
            End Set
        End Property

#End Region

        Public Overridable Function IsClassName(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow) As Boolean Implements ITabControl.IsClassName
            ' Accepts every row.
            Return True
        End Function

        Public ReadOnly Property RowClassName() As String Implements IClassSender.RowClassName
            Get
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property BindingObject() As Object Implements IClassSender.BindingObject
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property BindingClasses() As Object Implements IClassSender.BindingClasses
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Each binding and transaction member from here to SetRelated throws
        ''' NotImplementedException, so the engine must not send rows or transactions to this
        ''' control.
        ''' </summary>
        Public Overridable Function BindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.BindData
            Throw New System.NotImplementedException()
        End Function

        Public Overridable Function BindNewData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow) As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.BindNewData
            Throw New System.NotImplementedException()
        End Function

        Public Overridable Sub UnbindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, ByVal eTransaction As Welvoto.Topoforms.Engine.Binding.transactionAction) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.UnbindData
            Throw New System.NotImplementedException()
        End Sub

        Public Sub UpdateRow(ByRef cancel As Boolean) Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.UpdateRow
            Throw New System.NotImplementedException()
        End Sub

        Public Sub UndoRow() Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.UndoRow
            Throw New System.NotImplementedException()
        End Sub

        Public Sub AddRow() Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.AddRow
            Throw New System.NotImplementedException()
        End Sub

        Public Sub CopyRow(ByVal pRowToCopy As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.CopyRow
            Throw New System.NotImplementedException()
        End Sub

        Public Sub DeleteRow(ByRef cancel As Boolean) Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.DeleteRow
            Throw New System.NotImplementedException()
        End Sub

        Public Sub RefreshRow() Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.RefreshRow
            Throw New System.NotImplementedException()
        End Sub

        Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.GetInfoRow
            Throw New System.NotImplementedException()
        End Function

        Public Sub Locate() Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.Locate
            Throw New System.NotImplementedException()
        End Sub

        Public Sub AddToSelection() Implements Welvoto.Topoforms.Engine.Binding.ITransactionReceiver.AddToSelection
            Throw New System.NotImplementedException()
        End Sub

        Public Sub SetRelated(ByVal relatedRow As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Binding.ITransactionReceiver.SetRelated
            Throw New System.NotImplementedException()
        End Sub

        Public Function GetBindedRows() As Welvoto.Topoforms.Engine.Data.IRow() Implements Welvoto.Topoforms.Engine.Binding.IDataSender.GetBindedRows
            ' Returns Nothing rather than an empty array, so callers must check it before reading
            ' Length.
            Return Nothing
        End Function

#Region "   Getter/Setter"

        Public Property tabControlVisible() As Boolean Implements ITabControl.tabControlVisible
            Get

                Return m_tabControlVisible
            End Get
            Set(ByVal Value As Boolean)

                ' Resizing only happens once the control sits on a form; the flag is stored either
                ' way.
                If Me.FindForm() IsNot Nothing Then
                    If Not Value Then
                        ' False shrinks the form to its MinimumSize and True grows it to its
                        ' MaximumSize.
                        Me.FindForm.Size = Me.FindForm.MinimumSize
                    Else
                        Me.FindForm.Size = Me.FindForm.MaximumSize
                    End If
                End If

                m_tabControlVisible = Value
            End Set
        End Property

        Public Property tabControlShow() As Boolean Implements ITabControl.tabControlShow
            Get

                Return m_tabControlShow
            End Get
            Set(ByVal Value As Boolean)

                ' Setting it only stores the value.
                m_tabControlShow = Value
            End Set
        End Property
#End Region

        Private Sub TabControl_Selected(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs) Handles MyBase.Selected

            If e.TabPage Is Nothing Then Exit Sub

            ' The automatic add only runs while App.EditMode is True; otherwise selecting a tab
            ' has no side effect here.
            If App.EditMode Then

                Dim pButtonAdd As Button = GetControlAdd(e.TabPage)

                ' The page must hold an Add button found by GetControlAdd, and it must be enabled,
                ' or no click happens.
                If pButtonAdd Is Nothing Then Exit Sub
                If Not pButtonAdd.Enabled Then Exit Sub

                Dim pListView As Welvoto.Topoforms.Engine.Control.ListView.ListView = GetControlList(e.TabPage)

                If pListView Is Nothing Then Exit Sub
                If pListView.Columns.Count = 0 Then Exit Sub
                ' The list's first column header must read CREE, compared case-insensitively
                ' through UCase; any other list is left alone.
                If UCase(pListView.Columns(0).Text) <> "CREE" Then Exit Sub

                ' Starts True, so an empty list leads straight to a click.
                Dim BClicAdd As Boolean = True

                ' Example: item texts "0" and "2" leave BClicAdd True and the button is clicked;
                ' texts "0" and "1" clear it and nothing happens.
                For i As Integer = 0 To pListView.Items.Count - 1

                    Dim item As Welvoto.Topoforms.Engine.Control.ListView.ListItem = pListView.Items(i)

                    ' The text is converted to a number for this comparison, so "1" and "1.0" both
                    ' match. Non-numeric text never matches.
                    If IsNumeric(item.Text) AndAlso item.Text = 1 Then BClicAdd = False
                Next

                ' PerformClick raises the button's Click as if the user pressed it, so its
                ' handlers run during tab selection.
                If BClicAdd Then pButtonAdd.PerformClick()

            End If


        End Sub

        ''' <summary>
        ''' Runs both when the control is shown and when it is hidden.
        ''' </summary>
        Private Sub TabControl_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

            Try

                If Me.TabPages.Count > 0 Then

                    ' -1 selects the first page; any other stored index is applied to
                    ' SelectedIndex.
                    If Me.SelectedTabIndex = -1 Then

                        Me.SelectedTab = Me.TabPages(0)

                    Else

                        Me.SelectedIndex = Me.SelectedTabIndex
                    End If

                End If

            Catch ex As Exception

                ' If applying the stored index throws, the first page is selected instead, so an
                ' out-of-range preference does not escape the handler.
                If Me.TabPages.Count > 0 Then
                    Me.SelectedTab = Me.TabPages(0)
                End If

            End Try

        End Sub

        ''' <summary>
        ''' WinForms calls this only when DrawMode is OwnerDrawFixed; the base method is not called,
        ''' so DrawItem handlers are not raised.
        ''' </summary>
        Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)

            Dim g As Graphics = e.Graphics

            ' The caption uses the page's own ForeColor unless the check below swaps in red.
            Dim b As New SolidBrush(Me.TabPages(e.Index).ForeColor)
            Dim sf As StringFormat = New StringFormat()

            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center

            ' GetControlList looks up the page's list view; pages without one keep their normal
            ' color.
            Dim SpTab As Welvoto.Topoforms.Engine.Control.ListView.ListView = modGlobal.GetControlList(Me.TabPages(e.Index))
            If Not SpTab Is Nothing Then
                'Si il n'y a aucune sous-pieces
                If SpTab.Items.Count = 0 Then
                    ' The first brush is disposed before it is replaced, so its GDI handle is not
                    ' left for the finalizer.
                    b.Dispose()
                    b = New SolidBrush(Color.Red)
                End If
            End If

            ' The caption is centered both ways in the rectangle from GetTabRect, converted to
            ' RectangleF for DrawString; no background is painted here.
            g.DrawString(Me.TabPages(e.Index).Text, Me.Font, b, CType(Me.GetTabRect(e.Index), RectangleF), sf)

            ' A new brush and format are made for each tab drawn, so both are disposed every time.
            b.Dispose()
            sf.Dispose()

        End Sub


    End Class
End Namespace
