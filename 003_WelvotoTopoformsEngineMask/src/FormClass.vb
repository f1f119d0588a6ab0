' Builds a Windows Forms window from an XML element, and shows, binds and saves data rows through
' a pluggable binding manager inside an optional master transaction. Create copies the element's
' attributes into a hashtable that Attribute reads. CreateControl runs later and only once per
' successful build: it creates the child controls, the optional row-request object and the binding
' manager from referenced XML tags. A single row goes through FormManageTransaction(Open), then
' the binding manager, then Show, while several rows are handed to a named navigator receiver.
' UpdateRow, RefreshRow, UnbindData and the closing handlers commit, roll back or restart the
' master transaction, and they coordinate with other forms through App.ParentForm, App.ParentHwnd,
' App.CurrentFormStatus and App.CurrentDataChangedState.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports System.Drawing

Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Collection
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Tool


''' <summary>
''' Implements the engine's form contract. Every data operation forwards to m_pBindingMgr cast as
''' IDataReceiver, so a form that has no binding manager accepts those calls and does nothing.
''' </summary>
Public Class FormClass
    Implements Engine.Mask.IFormClass

    ''' <summary>
    ''' Numeric form kinds. FormType does not use this enum: it returns the lowercase "form_type"
    ''' attribute string, such as "form.simple", and BindData compares that string.
    ''' </summary>
    Public Enum enumFormType
        Simple = 0
        Navigator = 1
        Map = 2
        Selection = 3
        Finder = 4
    End Enum

    ''' <summary>
    ''' Index -8 for SetWindowLong(Ptr). It sets the owner window of a top-level window, which Show
    ''' points at the host window App.ParentHwnd.
    ''' </summary>
    Private Const GWL_HWNDPARENT As Integer = (-8)
    Protected m_pParent As Engine.IObject
    Protected m_pXmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Attribute values read from the form element by Create and from the binder element by
    ''' xmlCreateBinding. Destroy sets this to Nothing; after that Identifier and FormType return an
    ''' empty string and Attribute returns its default.
    ''' </summary>
    Protected m_pAttributes As System.Collections.Hashtable
    ''' <summary>
    ''' Reader for the .resx file that sits beside the form's XML document. It is opened on first
    ''' need and passed to every SetPropertyValue call so property values can come from resources.
    ''' </summary>
    Protected m_pResourceFile As System.Resources.ResXResourceReader

    ''' <summary>
    ''' Rows bound last by BindData or BindNewData. RefreshRow rebinds these rows, and Locate and
    ''' AddToSelection read m_pRows(0), so those two need at least one bound row.
    ''' </summary>
    Public m_pRows() As Engine.Data.IRow

    Protected m_pControlBinders As Engine.Collection.Hashtable

    ''' <summary>
    ''' Created by xmlCreateSubManager. When this is Nothing, UpdateRow, UndoRow, AddRow, CopyRow,
    ''' DeleteRow, RefreshRow and GetInfoRow have no effect.
    ''' </summary>
    Protected m_pBindingMgr As Engine.Binding.IManager
    ''' <summary>
    ''' Only stored and returned through CancelEvents; no shown code reads it for anything else.
    ''' </summary>
    Protected m_bCancelEvents As Boolean

    ''' <summary>
    ''' A non-Nothing value makes this form a subform. Show then adds it as an owned form of this
    ''' parent, and UpdateRow, commit and rollback leave the master transaction alone.
    ''' FormManageTransaction(Open) and BindNewData assign it.
    ''' </summary>
    Protected m_pParentForm As Windows.Forms.Form
    Protected m_eFormType As FormClass.enumFormType

    ''' <summary>
    ''' OpenModal makes Show use ShowDialog, and it makes the Closing handler cancel a close once
    ''' the form is hidden.
    ''' </summary>
    Protected m_bOpenModal As Boolean = False
    Protected m_bWasOpenOnCreate As Boolean = False

    ''' <summary>
    ''' Optional object from "request_row_object_node". When it is present, GetRows replaces the
    ''' rows passed in with the rows it derives from the first of them.
    ''' </summary>
    Protected m_rowRequest As IRowRequest

    ''' <summary>
    ''' Optional object from "request_row_node", created lazily by IsClassName, that maps a row to
    ''' another one before its field is compared.
    ''' </summary>
    Protected m_classRowRequest As IRowRequest

    ''' <summary>
    ''' Guards CreateControl so the controls and the binding manager are built once. It is set only
    ''' after both build steps succeed.
    ''' </summary>
    Protected m_bControlCreated As Boolean
    ''' <summary>
    ''' Set by Show and read by LoadControls.
    ''' </summary>
    Protected m_bLoaded As Boolean

    ''' <summary>
    ''' ANSI SetWindowLong with 32-bit handle values, used when IntPtr.Size is 4.
    ''' </summary>
    Private Declare Function SetWindowLong Lib "user32" _
                            Alias "SetWindowLongA" _
                            (ByVal hwnd As Integer _
                            , ByVal nIndex As Integer _
                            , ByVal dwNewLong As Integer) _
                            As Integer

    ''' <summary>
    ''' user32 exports SetWindowLongPtr only on 64-bit Windows, so every caller checks IntPtr.Size =
    ''' 8 before it picks this declaration.
    ''' </summary>
    Private Declare Function SetWindowLongPtr Lib "user32" _
                            Alias "SetWindowLongPtrA" _
                            (ByVal hwnd As IntPtr _
                            , ByVal nIndex As Integer _
                            , ByVal dwNewLong As IntPtr) _
                            As IntPtr

    ''' <summary>
    ''' Gives keyboard focus back to the host window whose handle is App.ParentHwnd when this form
    ''' hides or closes.
    ''' </summary>
    Private Declare Function SetFocus Lib "user32" (ByVal Hwnd As IntPtr) As IntPtr

    ''' <summary>
    ''' Builds the designer parts and an empty attribute table. Create must be called before
    ''' CreateControl, because CreateControl reads m_pXmlElement.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_pAttributes = New System.Collections.Hashtable
        ' Both flags start False, so the first Show, BindData or BindNewData builds the controls.
        m_bControlCreated = False
        m_bLoaded = False

        ' The form sees key events before its controls do. CreateControl later replaces this value
        ' with a flag read from App.
        Me.KeyPreview = True

    End Sub

    '
    Public Overridable Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Engine.IObject.Create

        ' With no element the call returns before anything is reset, so a form created earlier
        ' keeps its parent, element and flags.
        If XMLElement Is Nothing Then Exit Sub

        ' Workspace asks this parent for its workspace, so the parent must implement IDataObject
        ' for ManagedTable and AddRow to work.
        m_pParent = Parent

        m_pXmlElement = XMLElement
        ' Resetting these flags makes the next CreateControl build from the new element, and makes
        ' the form count as closed and non-modal.
        m_bControlCreated = False
        m_bLoaded = False
        m_bOpenModal = False
        m_bWasOpenOnCreate = False

        Dim pXML As New Engine.API.XML(m_pXmlElement)

        pXML.SetAttribute(m_pAttributes, "identifier", Nothing, "empty")

        ' A missing identifier is only traced as an error; Create goes on and the form is still
        ' usable.
        If (m_pAttributes("identifier") = String.Empty) Then
            Engine.App.Trace(ResMan.GetString("ERR_NO_IDENTIFIER_FORM"), Engine.App.logSeverity.Error, Nothing, XMLElement)
        End If

        pXML.SetAttribute(m_pAttributes, "managed_table_dataset_name", String.Empty, "empty")
        pXML.SetAttribute(m_pAttributes, "managed_table_name", String.Empty, "empty")

        ' A missing managed table is only traced as well; ManagedTable then returns Nothing, and
        ' the master-transaction code in UpdateRow and commit/rollback skips this form.
        If (m_pAttributes("managed_table_name") = String.Empty) Then
            Engine.App.Trace(ResMan.GetString("ERR_NO_MANAGEDTABLE_FORM"), Engine.App.logSeverity.Error, Nothing, XMLElement)
        End If

        ' These five settings drive IsClassName. When row_field_name or row_field_value is
        ' missing, a row matches when its row_property_name property equals row_property_value.
        pXML.SetAttribute(m_pAttributes, "row_class_name", "Nothing", "empty")
        pXML.SetAttribute(m_pAttributes, "row_field_name", Nothing, "empty")
        pXML.SetAttribute(m_pAttributes, "row_field_value", Nothing, "empty")

        pXML.SetAttribute(m_pAttributes, "row_property_name", "TableID", "empty")
        ' This default reads managed_table_name, which was stored just above, so this line must
        ' stay after it. With the defaults, a row whose TableID property is "roads" matches a form
        ' whose managed table is "roads".
        pXML.SetAttribute(m_pAttributes, "row_property_value", Attribute("managed_table_name"), "empty")

        pXML.SetAttribute(m_pAttributes, "title", String.Empty, "empty")
        pXML.SetAttribute(m_pAttributes, "navigator", String.Empty, "empty")
        pXML.SetAttribute(m_pAttributes, "finder", String.Empty, "empty")

        ' form_type defaults to "form.simple". FormType lowercases it and BindData compares it in
        ' upper case, so the case written in the XML does not matter there.
        pXML.SetAttribute(m_pAttributes, "visible_in_selector", True, "boolean")

        pXML.SetAttribute(m_pAttributes, "form_type", "form.simple", "empty")

        pXML.SetAttribute(m_pAttributes, "zoom_factor", String.Empty, "empty")

        ' Gates all master-transaction handling in UpdateRow, RefreshRow and
        ' FormManageTransaction. It is compared with True through late binding.
        pXML.SetAttribute(m_pAttributes, "start_master_transaction", False, "boolean")

    End Sub


    ''' <summary>
    ''' Releases both row-request objects and the binding manager, clears the attributes, then
    ''' disposes the form. The form cannot be shown again after this.
    ''' </summary>
    Public Overridable Sub Destroy() Implements Engine.IObject.Destroy

        If Not m_rowRequest Is Nothing Then
            m_rowRequest.Destroy()
        End If

        If Not m_classRowRequest Is Nothing Then
            m_classRowRequest.Destroy()
        End If

        If Not m_pBindingMgr Is Nothing Then
            m_pBindingMgr.Destroy()
        End If

        m_pAttributes = Nothing

        MyBase.Dispose()

    End Sub


    ''' <summary>
    ''' Returns the stored value for Name, or [default] when the key is absent. A key stored with a
    ''' Nothing value returns Nothing, not the default. When m_pAttributes is Nothing after Destroy,
    ''' Contains throws, and the Catch returns the default.
    ''' </summary>
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then
                    Return [default]
                Else
                    Return m_pAttributes(Name)
                End If
            Catch
                Return [default]
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Falls back in order: the "identifier" attribute, then a "name" attribute, then the element's
    ''' tag name. An empty table after Destroy gives an empty string.
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements Engine.IObject.Identifier
        Get
            If (m_pAttributes Is Nothing) Then Return String.Empty
            If (m_pAttributes.Contains("identifier")) Then
                Return CType(m_pAttributes.Item("identifier"), String)
            ElseIf (m_pAttributes.Contains("name")) Then
                Return CType(m_pAttributes.Item("name"), String)
            Else
                Return m_pXmlElement.Name
            End If

        End Get
    End Property


    Public ReadOnly Property xmlElement() As System.Xml.XmlElement
        Get
            Return m_pXmlElement
        End Get

    End Property

    ''' <summary>
    ''' Lowercases the stored value, so "Form.Selection" is returned as "form.selection". A form
    ''' with no form_type entry reports "form.simple".
    ''' </summary>
    Public ReadOnly Property FormType() As String Implements Engine.Mask.IFormClass.FormType

        Get
            If (m_pAttributes Is Nothing) Then Return String.Empty
            If (m_pAttributes.Contains("form_type")) Then
                Return LCase(m_pAttributes.Item("form_type"))
            Else
                Return "form.simple"
            End If

        End Get
    End Property

    ''' <summary>
    ''' Overridable: a subclass may supply its own workspace. By default the workspace comes from
    ''' the parent passed to Create, and it is Nothing when that parent is not an IDataObject.
    ''' </summary>
    Public Overridable ReadOnly Property Workspace() As Engine.Data.IWorkspace Implements Engine.Data.IDataObject.Workspace
        Get

            If m_pParent Is Nothing OrElse Not (TypeOf (m_pParent) Is Engine.Data.IDataObject) Then
                Return Nothing
            Else
                Return CType(m_pParent, Engine.Data.IDataObject).Workspace
            End If
        End Get
    End Property

    Public Property OpenModal() As Boolean Implements Engine.Mask.IFormClass.OpenModal
        Get
            Return m_bOpenModal
        End Get
        Set(ByVal value As Boolean)
            m_bOpenModal = value
        End Set
    End Property

    Public Property WasOpenOnCreate() As Boolean Implements Engine.Mask.IFormClass.WasOpenOnCreate
        Get
            Return m_bWasOpenOnCreate
        End Get
        Set(ByVal value As Boolean)
            m_bWasOpenOnCreate = value
        End Set
    End Property

    ''' <summary>
    ''' Applies the window state to this form and then, recursively, to every owned form. Each owned
    ''' form must be a FormClass, because the cast throws for any other type and the error is
    ''' wrapped as ERR_ON_FORM_RESIZE.
    ''' </summary>
    Public Overridable Sub ResizeFormClass(ByVal windowState As System.Windows.Forms.FormWindowState) Implements Engine.Mask.IFormClass.ResizeFormClass
        Try
            Me.WindowState = windowState

            Dim i As Integer
            Dim form As FormClass

            For i = 0 To Me.OwnedForms.Length - 1
                form = CType(Me.OwnedForms(i), FormClass)
                form.ResizeFormClass(windowState)
            Next
        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_FORM_RESIZE"))

        End Try
    End Sub

    ''' <summary>
    ''' Shadows the base method only to satisfy the interface; it simply activates the form.
    ''' </summary>
    Public Shadows Sub Activate() Implements Engine.Mask.IFormClass.Activate
        MyBase.Activate()
    End Sub


    ''' <summary>
    ''' Hides first, which saves the position, detaches the owner and hands focus to the host.
    ''' MyBase.Close then raises Closing while the form is already invisible. A modal form therefore
    ''' has its close cancelled, and a modeless one is refreshed and closed.
    ''' </summary>
    Public Shadows Sub Close() Implements Engine.Mask.IFormClass.Close
        Me.Hide()

        MyBase.Close()

        m_bWasOpenOnCreate = False
    End Sub
    ''' <summary>
    ''' Hides the window without closing it, so the same instance can be shown and bound again.
    ''' CancelEvents, FormName and ParentFormClass below are plain accessors.
    ''' </summary>
    Public Shadows Sub Hide() Implements Engine.Mask.IFormClass.Hide
        Try
            ' Leaves the minimized state before the position is saved and the window hidden.
            If Me.WindowState = System.Windows.Forms.FormWindowState.Minimized Then
                Me.WindowState = System.Windows.Forms.FormWindowState.Normal
            End If

            ' An owned form is detached from its owner. An unowned form instead gives focus to the
            ' host window when App.ParentHwnd is set.
            Dim bOwned As Boolean = Not (Me.Owner Is Nothing)
            If bOwned Then
                Me.Owner.RemoveOwnedForm(Me)
            ElseIf (App.ParentHwnd > 0) Then
                Dim hParentWin As IntPtr
                hParentWin = New System.IntPtr(App.ParentHwnd)
                Dim hResWin As IntPtr
                hResWin = IntPtr.Zero
                ' The handle returned by SetFocus is not used.
                hResWin = SetFocus(hParentWin)
            End If

            ' SaveLoad Form position
            Dim formManager As New FormClassMng(Me, ResMan.GetString("IDS_APPLICATION_NAME"))
            ' The position is saved on every hide, not only on close, so reopening a hidden form
            ' restores where it was.
            formManager.SavePosition()

            MyBase.Hide()

            ' Mono's RemoveOwnedForm also moved the window under a hidden parent, where a later
            ' Show would leave it unseen: the hidden child form's window goes, and the next Show
            ' makes a new one on the desktop.
            If bOwned AndAlso Not Me.Modal Then Me.DestroyHandle()

            ' A hidden form no longer counts as open.
            m_bWasOpenOnCreate = False

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_FORM_HIDE"))

        End Try

    End Sub


    ''' <summary>
    ''' Maps the interface name onto Control.Name.
    ''' </summary>
    Public Property [FormName]() As String Implements Engine.Mask.IFormClass.FormName
        Get
            Return Me.[Name]
        End Get
        Set(ByVal Value As String)
            Me.[Name] = Value
        End Set
    End Property

    Public Property CancelEvents() As Boolean Implements Engine.Mask.IFormClass.CancelEvents
        Get
            Return m_bCancelEvents
        End Get
        Set(ByVal Value As Boolean)
            m_bCancelEvents = Value
        End Set
    End Property

    Public Property ParentFormClass() As Windows.Forms.Form Implements Engine.Mask.IFormClass.ParentFormClass
        Get
            Return m_pParentForm
        End Get
        Set(ByVal Value As Windows.Forms.Form)
            m_pParentForm = Value
        End Set
    End Property

    ''' <summary>
    ''' Resolves the managed dataset and table through Workspace. Any failure, such as no workspace
    ''' or an unknown dataset or table, returns Nothing instead of throwing.
    ''' </summary>
    Public ReadOnly Property ManagedTable() As Engine.Data.ITable Implements Engine.Mask.IFormClass.ManagedTable
        Get
            Try
                Return Workspace.Dataset(Attribute("managed_table_dataset_name")). _
                    Table(Attribute("managed_table_name"))
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Shows the form as a dialog, as a modeless top-level window or as a subform. pRows is not
    ''' read here, because BindData and BindNewData bind the rows before they call Show.
    ''' </summary>
    Public Overridable Overloads Sub Show(ByVal pRows() As Engine.Data.IRow) Implements Engine.Mask.IFormClass.Show

        Try
            ' Builds the controls if that has not happened yet, so a caller may call Show without
            ' binding first.
            Me.CreateControl()

            m_bLoaded = True

            ' A title attribute replaces the caption. Create stores an empty default, so the
            ' caption becomes empty when the XML gives no title.
            If Not (Attribute("title")) Is Nothing Then
                Me.Text = CType(Attribute("title"), String)
            End If

            If Me.WindowState = System.Windows.Forms.FormWindowState.Minimized Then
                Me.WindowState = System.Windows.Forms.FormWindowState.Normal
            End If

            '--------------------------------------------------
            ' Open Dialog
            '--------------------------------------------------
            If m_pParentForm Is Nothing Then
                ' A modal form is owned by the host window before ShowDialog, so it stays above
                ' the host.
                If Me.OpenModal Then
                    Try
                        ' Me.Handle creates the window handle if needed. Any error from the owner
                        ' change is ignored so the dialog still opens.
                        If App.ParentHwnd > 0 Then
                            If System.IntPtr.Size = 8 Then
                                SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, CType(App.ParentHwnd, IntPtr))
                            Else
                                SetWindowLong(Me.Handle.ToInt32, GWL_HWNDPARENT, App.ParentHwnd)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    ' Mono's ShowDialog disables the open forms and enables them again only when the
                    ' dialog closes, not when it hides as this one does: they are enabled here.
                    Dim pEnabledForms As New List(Of Windows.Forms.Form)
                    ' Records which open forms were enabled before the dialog runs, so exactly
                    ' those are enabled again afterwards.
                    For Each pForm As Windows.Forms.Form In Application.OpenForms
                        If pForm.Enabled Then pEnabledForms.Add(pForm)
                    Next
                    ' Blocks until the dialog is closed or hidden.
                    Me.ShowDialog()
                    pEnabledForms.ForEach(Sub(pForm) pForm.Enabled = True)
                Else
                    ' A modeless form is shown first and then owned by the host window, because
                    ' its handle exists by then.
                    MyBase.Show()
                    Try
                        If App.ParentHwnd > 0 Then
                            If System.IntPtr.Size = 8 Then
                                SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, CType(App.ParentHwnd, IntPtr))
                            Else
                                SetWindowLong(Me.Handle.ToInt32, GWL_HWNDPARENT, App.ParentHwnd)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
                '--------------------------------------------------
                ' Open subform
                '--------------------------------------------------
            Else
                ' A subform becomes an owned form of its parent, so it stays above that parent.
                Try
                    m_pParentForm.AddOwnedForm(Me)
                Catch ex As Exception
                    Throw New AppException(ex, ResMan.GetString("ERR_ON_ADDOWNEDFORM"))
                End Try
                MyBase.Show()
            End If

            ' Brings the form to the front in all three cases.
            MyBase.Activate()

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_FORM_CREATE"))

        End Try

    End Sub

    ''' <summary>
    ''' Tells whether a row belongs to this form. Without row_field_name/row_field_value, it
    ''' compares the row's row_property_name property with row_property_value through reflection,
    ''' and a missing property raises an error that yields False. Otherwise it maps the row through
    ''' the class row request, if there is one, and compares the named field with row_field_value.
    ''' </summary>
    Public Overridable Function IsClassName(ByVal pRow As Engine.Data.IRow) As Boolean Implements Engine.Mask.IFormClass.IsClassName

        If (pRow Is Nothing) Then
            Return False
        End If
        If (Me.Attribute("row_field_name") Is Nothing) OrElse (Me.Attribute("row_field_value") Is Nothing) Then
            Dim propInfo As System.Reflection.PropertyInfo = Nothing
            Try
                propInfo = pRow.GetType().GetProperty(Me.Attribute("row_property_name"))
                ' The = between two Objects is a late-bound comparison, so a string and a number
                ' holding the same text may compare equal.
                IsClassName = (propInfo.GetValue(pRow, New Object() {}) = Me.Attribute("row_property_value"))
            Catch
                IsClassName = False
            End Try
        Else
            ' The class row request is built on first use only. When "request_row_node" is absent
            ' it stays Nothing, and this lookup is repeated on every call.
            If (m_classRowRequest Is Nothing) Then
                Dim pXML As New Engine.API.XML(m_pXmlElement)
                CreateRequestClassRow(pXML.LoadReferenceTag("request_row_node", False, False, True))
            End If
            If Not (m_classRowRequest Is Nothing) Then
                pRow = m_classRowRequest.GetRow(pRow)
            End If
            ' A request that maps the row to Nothing means no match.
            If (pRow Is Nothing) Then
                Return False
            End If
            Return (Engine.API.Data.IsEqual(pRow.Item(Attribute("row_field_name")), Attribute("row_field_value")))
        End If

    End Function

    ''' <summary>
    ''' Returns the row_class_name attribute as a string.
    ''' </summary>
    Public ReadOnly Property RowClassName() As String Implements Engine.Mask.IFormClass.RowClassName

        Get
            Return CType(Me.Attribute("row_class_name"), String)
        End Get

    End Property


    ''' <summary>
    ''' Binds rows to the form and returns Nothing on every path. Nothing or an empty array does
    ''' nothing. Several rows go to the navigator receiver. A single row opens the form's
    ''' transaction, binds and shows.
    ''' </summary>
    Public Overridable Function BindData(ByVal pRows() As Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Engine.Mask.IFormClass.BindData

        If (pRows Is Nothing OrElse pRows.Length = 0) Then
            Return Nothing
        End If

        ' "SelectParent" is accepted only by selection forms and "Properties" only by simple
        ' forms. For example, a form_type of "form.finder" with "Properties" throws an
        ' AppSenderException.
        If (Behaviour = "SelectParent" And Not (FormType.ToUpper() = "FORM.SELECTION")) Then
            Throw New AppSenderException(ResMan.GetString("ERR_INVALID_FORMTYPE_").Replace("%0", "sélection"), Nothing)
        End If

        If (Behaviour = "Properties" And Not (FormType.ToUpper() = "FORM.SIMPLE")) Then
            Throw New AppSenderException(ResMan.GetString("ERR_INVALID_FORMTYPE_").Replace("%0", "simple"), Nothing)
        End If

        Dim eTransaction As Boolean = False

        Try
            ' Several rows need a navigator: the receiver named by the navigator attribute binds
            ' them, and this form neither binds nor shows them itself.
            If (pRows.Length > 1) Then
                If (Me.Attribute("navigator") Is Nothing OrElse (Me.Attribute("navigator") = String.Empty)) Then
                    Throw New AppException(ResMan.GetString("ERR_NO_NAVIGATOR"))
                End If
                Dim pDR As Engine.Binding.IDataReceiver = Nothing
                ' The navigator attribute is a name looked up in the DataReceiverCollection; an
                ' unknown name is reported with that name in the message.
                pDR = Engine.Binding.DataReceiverCollection.DataReceiver(Me.Attribute("navigator"))
                If (pDR Is Nothing) Then
                    Throw New AppException(ResMan.GetString("ERR_INVALID_NAVIGATOR").Replace("%0", Me.Attribute("navigator")))
                End If
                pDR.BindData(pRows, "")
                m_pRows = pRows
            Else
                ' FormManageTransaction returns True or throws, so this branch runs whenever
                ' opening succeeds.
                If Me.FormManageTransaction(Engine.Binding.transactionAction.Open) Then
                    ' Records that a transaction was opened, so the Catch blocks roll it back only
                    ' in that case.
                    eTransaction = True
                    m_pRows = pRows

                    ' The binding manager only exists after CreateControl, so the controls must be
                    ' built before binding.
                    Me.CreateControl()

                    ' Marks the application as loading while binding; the Finally always resets
                    ' the status to Other.
                    App.CurrentFormStatus = App.enumFormStatus.IsLoading

                    ' La donnée doit être bindée avant d'être affichée
                    If m_pBindingMgr IsNot Nothing Then
                        ' GetRows may replace the row with the rows derived by the row request.
                        CType(m_pBindingMgr, Engine.Binding.IDataReceiver).BindData(GetRows(pRows), "")
                    End If

                    ' Only a top-level form shows itself; a form embedded in another control
                    ' appears with its container.
                    If Me.TopLevel Then
                        Me.Show(pRows)
                    End If

                End If

            End If

        Catch appException As Engine.API.AppException
            ' The transaction opened above is rolled back before the error is passed on.
            If eTransaction Then Me.FormManageTransaction(Engine.Binding.transactionAction.rollBack)
            Throw appException

        Catch ex As Exception
            If eTransaction Then Me.FormManageTransaction(Engine.Binding.transactionAction.rollBack)
            Throw New AppException(ex, ResMan.GetString("ERR_ON_BINDING_FORM"))

        Finally
            App.CurrentFormStatus = App.enumFormStatus.Other

        End Try

    End Function

    ''' <summary>
    ''' Binds new rows without opening a transaction, unlike BindData. m_pRows is set first, even
    ''' when the rows go to the navigator.
    ''' </summary>
    Public Overridable Function BindNewData(ByVal pRows() As Engine.Data.IRow) As Object Implements Engine.Mask.IFormClass.BindNewData

        If (pRows Is Nothing OrElse pRows.Length = 0) Then
            Return Nothing
        End If

        Try
            m_pRows = pRows

            If (pRows.Length > 1) Then
                If (Me.Attribute("navigator") Is Nothing OrElse (Me.Attribute("navigator") = String.Empty)) Then
                    Throw New AppException(ResMan.GetString("ERR_NO_NAVIGATOR"))
                End If
                Dim pDR As Engine.Binding.IDataReceiver = Nothing
                pDR = Engine.Binding.DataReceiverCollection.DataReceiver(Me.Attribute("navigator"))
                If (pDR Is Nothing) Then
                    Throw New AppException(ResMan.GetString("ERR_INVALID_NAVIGATOR").Replace("%0", Me.Attribute("navigator")))
                End If
                pDR.BindNewData(pRows)
            Else

                ' Only a hidden form is built, marked as loading and given a parent. A visible
                ' form keeps its parent and the status.
                If Not Visible Then
                    Me.CreateControl()

                    App.CurrentFormStatus = App.enumFormStatus.IsLoading

                    ' Here the parent is App.ParentForm as it stands, a finder form included,
                    ' unlike the filtering done in FormManageTransaction(Open).
                    m_pParentForm = Nothing

                    If Not App.ParentForm Is Nothing Then
                        m_pParentForm = App.ParentForm
                    End If
                End If

                ' A single new row is bound with BindData on the manager, after GetRows has mapped
                ' it.
                If Not (m_pBindingMgr Is Nothing) Then
                    CType(m_pBindingMgr, Engine.Binding.IDataReceiver).BindData(Me.GetRows(pRows), "")
                End If

                If Me.TopLevel Then Me.Show(pRows)

            End If

        Catch appException As Engine.API.AppException

            ' Unbind voulu uniquement pour le début de transaction
            If Me.Visible Then Me.UnbindData(pRows, Engine.Binding.transactionAction.none)
            ' With transactionAction.none, UnbindData manages no transaction: it clears
            ' CurrentDataChangedState, hides the form and unbinds the manager.
            Throw appException

        Catch ex As Exception

            ' Unbind voulu uniquement pour le début de transaction
            If Me.Visible Then Me.UnbindData(pRows, Engine.Binding.transactionAction.none)
            Throw New AppException(ex, ResMan.GetString("ERR_ON_BINDING_FORM"))

        Finally
            App.CurrentFormStatus = App.enumFormStatus.Other

        End Try

    End Function


    ''' <summary>
    ''' FormManageTransaction runs first and returns True or throws. So a commit or rollback is
    ''' done, then the form hides, then the manager unbinds the rows with the same action.
    ''' </summary>
    Public Overridable Sub UnbindData(ByVal pRows() As Engine.Data.IRow, ByVal eTransaction As Engine.Binding.transactionAction) Implements Engine.Mask.IFormClass.UnbindData

        Try
            If Me.FormManageTransaction(eTransaction) Then
                Me.Hide()

                If Not (m_pBindingMgr Is Nothing) Then
                    CType(m_pBindingMgr, Engine.Binding.IDataReceiver).UnbindData(pRows, eTransaction)
                End If

            End If

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_UNBIND_FORM"))

        End Try

    End Sub


    ''' <summary>
    ''' The manager saves the bound row and may set cancel. A top-level, unparented form with a
    ''' master transaction then commits and immediately begins a new one, so the form stays editable
    ''' inside a transaction after each save.
    ''' </summary>
    Public Overridable Sub UpdateRow(ByRef cancel As Boolean) Implements Engine.Mask.IFormClass.UpdateRow

        Try
            App.CurrentFormStatus = App.enumFormStatus.IsSaving

            If Not (m_pBindingMgr Is Nothing) Then
                CType(m_pBindingMgr, Engine.Binding.IDataReceiver).UpdateRow(cancel)
            End If

            'commit/rollback automatique de la transaction ouverte sur la table
            If Me.TopLevel Then
                If m_pParentForm Is Nothing Then
                    If Not Me.ManagedTable Is Nothing Then
                        If Me.ManagedTable.TransactionConnection.IsEditing Then
                            ' The False passed to CommitMasterTransaction differs from the True
                            ' passed in FormManageTransaction(commit), which also clears
                            ' App.ParentForm.
                            If Attribute("start_master_transaction") = True Then
                                ' Clôture de la transaction maître
                                Me.ManagedTable.Dataset.CommitMasterTransaction(Me.ManagedTable.TransactionConnection, False)
                                Me.ManagedTable.Dataset.BeginMasterTransaction(Me.ManagedTable.TransactionConnection)
                                App.CurrentDataChangedState = False
                            End If
                        End If
                    End If
                End If
            End If

            App.CurrentFormStatus = App.enumFormStatus.Other

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_UPDATE_FORM"))

        Finally
            App.CurrentFormStatus = App.enumFormStatus.Other

        End Try

    End Sub


    ''' <summary>
    ''' Forwards the undo to the manager only.
    ''' </summary>
    Public Overridable Sub UndoRow() Implements Engine.Mask.IFormClass.UndoRow

        Try
            If Not (m_pBindingMgr Is Nothing) Then
                CType(m_pBindingMgr, Engine.Binding.IDataReceiver).UndoRow()
            End If

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_UNDO_FORM"))

        End Try

    End Sub

    ''' <summary>
    ''' Adds a new row to the managed table and binds it alone. m_pRows is not updated, so a later
    ''' RefreshRow rebinds the rows bound before.
    ''' </summary>
    Public Overridable Sub AddRow() Implements Engine.Mask.IFormClass.AddRow

        Try
            If Not (m_pBindingMgr Is Nothing) Then
                Dim pT As Engine.Data.ITable = Workspace.Dataset(Attribute("managed_table_dataset_name")).Table(Attribute("managed_table_name"))
                Dim pRow As Engine.Data.IRow = pT.AddNewRow()
                CType(m_pBindingMgr, Engine.Binding.IDataReceiver).BindData(New Engine.Data.IRow() {pRow}, "")
            End If

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_ADD_FORM"))

        End Try

    End Sub

    ''' <summary>
    ''' Creates a new row in the source row's own table, copies the source's item values into it and
    ''' binds it. pRowToCopy must not be Nothing when a manager exists.
    ''' </summary>
    Public Overridable Sub CopyRow(ByVal pRowToCopy As Engine.Data.IRow) Implements Engine.Mask.IFormClass.CopyRow

        Try
            If Not (m_pBindingMgr Is Nothing) Then
                Dim pRow As Engine.Data.IRow = pRowToCopy.Table.AddNewRow()
                pRow.CopyItemValue(pRowToCopy, False)
                CType(m_pBindingMgr, Engine.Binding.IDataReceiver).BindData(New Engine.Data.IRow() {pRow}, "")
            End If

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_ADD_FORM"))

        End Try

    End Sub

    ''' <summary>
    ''' The manager deletes the bound row and may set cancel through the ByRef argument.
    ''' </summary>
    Public Overridable Sub DeleteRow(ByRef cancel As Boolean) Implements Engine.Mask.IFormClass.DeleteRow

        Try
            If Not (m_pBindingMgr Is Nothing) Then
                CType(m_pBindingMgr, Engine.Binding.IDataReceiver).DeleteRow(cancel)
            End If

        Catch appException As Engine.API.AppException
            Throw appException

        Catch sqlException As System.Data.InvalidConstraintException
            ' A constraint violation during delete gets the foreign-key message instead of the
            ' generic delete message.
            Throw New AppException(sqlException, ResMan.GetString("ERR_FOREIGN_KEY_CONSTRAINT"))

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_DELETE_FORM"))

        End Try

    End Sub

    ''' <summary>
    ''' Refreshes and rebinds m_pRows under a wait cursor. For a top-level, unparented form in a
    ''' master transaction, the pending edits are rolled back and a new transaction begins before
    ''' the rows are rebound.
    ''' </summary>
    Public Overridable Sub RefreshRow() Implements Engine.Mask.IFormClass.RefreshRow
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            If Not (m_pBindingMgr Is Nothing) Then
                CType(m_pBindingMgr, Engine.Binding.IDataReceiver).RefreshRow()
                'commit/rollback automatique de la transaction ouverte sur la table
                If Me.TopLevel AndAlso m_pParentForm Is Nothing AndAlso Not Me.ManagedTable Is Nothing _
                        AndAlso Me.ManagedTable.TransactionConnection.IsEditing _
                        AndAlso Attribute("start_master_transaction") = True Then
                    ' Clôture de la transaction maître
                    Me.ManagedTable.Dataset.RollbackMasterTransaction(Me.ManagedTable.TransactionConnection, False)
                    Me.ManagedTable.Dataset.BeginMasterTransaction(Me.ManagedTable.TransactionConnection)
                    App.CurrentDataChangedState = False
                    CType(m_pBindingMgr, Engine.Binding.IDataReceiver).BindData(Me.GetRows(m_pRows), "")
                    ' Cleared again after the rebind, so the form counts as unchanged once the
                    ' refresh ends.
                    App.CurrentDataChangedState = False
                Else
                    CType(m_pBindingMgr, Engine.Binding.IDataReceiver).BindData(Me.GetRows(m_pRows), "")
                End If

            End If

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_REFRESH_FORM"))

        Finally
            ' The cursor is restored even when the refresh fails.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        End Try

    End Sub

    ''' <summary>
    ''' Asks the manager only when propagate is True; otherwise, or with no manager, it returns
    ''' Nothing. The manager receives propagate ByRef and may change it for the caller.
    ''' </summary>
    Public Overridable Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Engine.Mask.IFormClass.GetInfoRow

        Try
            Dim ret As Object = Nothing

            If Not (m_pBindingMgr Is Nothing) Then
                If propagate Then
                    ret = CType(m_pBindingMgr, Engine.Binding.IDataReceiver).GetInfoRow(name, propagate, params)
                End If
            End If

            Return ret

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_GETINFO_FORM"))

        End Try

    End Function


    ''' <summary>
    ''' Uses the row enum class named by the first row's table, through its row_assembly_name and
    ''' rowenum_class_name attributes. All bound rows are handed to it. Errors are not wrapped here.
    ''' </summary>
    Public Overridable Sub Locate() Implements Engine.Mask.IFormClass.Locate
        ' As AddToSelection: the bound rows, in a row enum of their table, are located on the map.
        Dim pT As Engine.Data.ITable = m_pRows(0).Table
        Dim pRwEnum As Engine.Data.RowEnum = _
            CType(Engine.API.Assembly.CreateInstance(CType(pT.Attribute("row_assembly_name"), String), CType(pT.Attribute("rowenum_class_name"), String), Nothing), Engine.Data.RowEnum)
        pRwEnum.SetRows(m_pRows)
        pRwEnum.Locate()
    End Sub
    ''' <summary>
    ''' Same row enum construction as Locate; errors are wrapped as ERR_ON_ADDSELECTION_FORM.
    ''' </summary>
    Public Overridable Sub AddToSelection() Implements Engine.Mask.IFormClass.AddToSelection
        Try
            Dim pT As Engine.Data.ITable

            'Ajout à la sélection:
            pT = m_pRows(0).Table
            Dim pRwEnum As Engine.Data.RowEnum = _
                CType(Engine.API.Assembly.CreateInstance(CType(pT.Attribute("row_assembly_name"), String), CType(pT.Attribute("rowenum_class_name"), String), Nothing), Engine.Data.RowEnum)
            pRwEnum.SetRows(m_pRows)
            pRwEnum.AddToSelection()

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_ADDSELECTION_FORM"))

        End Try

    End Sub

    ''' <summary>
    ''' Accepts the related row and does nothing with it.
    ''' </summary>
    Public Sub SetRelated(ByVal relatedRow As IRow) Implements IFormClass.SetRelated
    End Sub

    ''' <summary>
    ''' Returns the array itself, so a caller that changes its elements changes m_pRows.
    ''' </summary>
    Public Overridable Function GetBindedRows() As IRow() Implements IFormClass.GetBindedRows
        Return m_pRows
    End Function

    ''' <summary>
    ''' Tests m_bLoaded, which Show sets, while CreateControl has its own once-only guard.
    ''' </summary>
    Public Sub LoadControls() Implements Engine.Mask.IFormClass.LoadControls
        If Not m_bLoaded Then CreateControl()
    End Sub

    ''' <summary>
    ''' Returns Nothing, as does BindingClasses below.
    ''' </summary>
    Public ReadOnly Property BindingObject() As Object Implements Welvoto.Topoforms.Engine.Mask.IFormClass.BindingObject
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property BindingClasses() As Object Implements IFormClass.BindingClasses
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Searches depth-first, each child before its descendants, and returns the first control whose
    ''' name ends with controlName. For example, "Save" matches both "btnSave" and "AutoSave",
    ''' whichever comes first in Controls order.
    ''' </summary>
    Public Function GetControlByName(ByVal formParent As System.Windows.Forms.Control, ByVal controlName As String) As System.Windows.Forms.Control Implements Engine.Mask.IFormClass.GetControlByName
        Try
            Dim childControl As System.Windows.Forms.Control
            For Each childControl In formParent.Controls
                If childControl.Name.EndsWith(controlName) Then
                    Return childControl
                Else
                    Dim subControl As System.Windows.Forms.Control = GetControlByName(childControl, controlName)
                    If Not subControl Is Nothing Then
                        Return subControl
                    End If
                End If
            Next

            Return Nothing
        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_GET_CONTROL").Replace("%0", controlName))

        End Try

    End Function
    ''' <summary>
    ''' Compares simple type names only: a type with the same name in another namespace matches,
    ''' while a subclass does not. Any error returns Nothing instead of throwing.
    ''' </summary>
    Public Function GetControlByType(ByVal formParent As System.Windows.Forms.Control, ByVal controlType As System.Type) As System.Windows.Forms.Control Implements Engine.Mask.IFormClass.GetControlByType
        Try
            Dim childControl As System.Windows.Forms.Control
            For Each childControl In formParent.Controls
                If (childControl.GetType().Name = controlType.Name) Then
                    Return childControl
                Else
                    Dim subControl As System.Windows.Forms.Control = GetControlByType(childControl, controlType)
                    If Not subControl Is Nothing Then
                        Return subControl
                    End If
                End If
            Next

            Return Nothing
        Catch appException As Engine.API.AppException

            Return Nothing

        Catch ex As Exception

            Return Nothing


        End Try

    End Function

    ''' <summary>
    ''' Finds the first engine Button with the given behaviour. A button that does not match is
    ''' still searched for child controls. Errors return Nothing.
    ''' </summary>
    Public Function GetControlByBehaviour(ByVal formParent As System.Windows.Forms.Control, ByVal eBehaviour As Engine.Control.Button.BehaviourType) As System.Windows.Forms.Control Implements Engine.Mask.IFormClass.GetControlByBehaviour
        Try
            Dim childControl As System.Windows.Forms.Control
            For Each childControl In formParent.Controls
                If (TypeOf (childControl) Is Engine.Control.Button) Then
                    Dim childButton As Engine.Control.Button = CType(childControl, Engine.Control.Button)
                    If (childButton.Behaviour = eBehaviour) Then
                        Return childControl
                    End If
                End If
                Dim subControl As System.Windows.Forms.Control = GetControlByBehaviour(childControl, eBehaviour)
                If Not subControl Is Nothing Then
                    Return subControl
                End If
            Next

            Return Nothing

        Catch appException As Engine.API.AppException

            Return Nothing

        Catch ex As Exception

            Return Nothing


        End Try

    End Function

    ''' <summary>
    ''' Saves the window position once the form has closed. Errors are shown in a message box,
    ''' because an event handler has no caller to throw to.
    ''' </summary>
    Private Sub FormClass_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Try
            ' SaveLoad Form position
            Dim formManager As New FormClassMng(Me, ResMan.GetString("IDS_APPLICATION_NAME"))
            formManager.SavePosition()

        Catch ex As Exception
            Dim appException As AppException = New AppException(ex, ResMan.GetString("ERR_ON_CLOSE_FORM"))
            appException.ShowMsg(Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether a close request really closes the form. Owned forms block it. A visible form
    ''' cancels the close, undoes and rolls back, then hides. A form already hidden (as after Close)
    ''' cancels when modal and otherwise refreshes and lets the close go on.
    ''' </summary>
    Private Sub FormClass_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Try
            If Me.OwnedForms.Length > 0 Then
                ' The close is cancelled before the exception, so the message box does not let the
                ' form close with subforms open.
                e.Cancel = True
                Throw New AppException(ResMan.GetString("ERR_CLOSE_CHILD"))
            End If

            Dim hParentWin As IntPtr
            Dim hResWin As IntPtr

            If (App.ParentHwnd > 0) Then
                hParentWin = New System.IntPtr(App.ParentHwnd)
                hResWin = IntPtr.Zero
                ' Focus returns to the host window whether or not the close goes ahead.
                hResWin = SetFocus(hParentWin)
            End If


            If Me.Visible Then
                ' ne ferme le formulaire que s'il n'y a pas d'erreur de transaction
                e.Cancel = True
                ' Undo comes before rollback, so the bound controls drop their edits before the
                ' transaction is undone.
                Me.UndoRow()
                If Me.FormManageTransaction(transactionAction.rollBack) Then
                    Me.Hide()
                End If

            Else
                ' A hidden modal form stays alive for reuse; a hidden modeless one is refreshed
                ' and allowed to close.
                If Me.OpenModal Then
                    e.Cancel = True
                Else
                    ' rafraichir le formulaire
                    Me.RefreshRow()
                End If
            End If

        Catch appException As Engine.API.AppException
            appException.ShowMsg(Me.Text)

        Catch ex As Exception
            Dim closeException As AppException = New AppException(ex, ResMan.GetString("ERR_ON_CLOSE_FORM"))
            closeException.ShowMsg(Me.Text)

        End Try

    End Sub

    ''' <summary>
    ''' Toggles the size: a form at exactly its minimum size jumps to MaximumSize, and any other
    ''' size returns to MinimumSize.
    ''' </summary>
    Private Sub FormClass_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick

        If (Me.Size.Height = Me.MinimumSize.Height And Me.Size.Width = Me.MinimumSize.Width) Then
            Me.Size = Me.MaximumSize

        Else
            Me.Size = Me.MinimumSize

        End If

    End Sub

    ''' <summary>
    ''' Passes each resize on to the owned forms. Only AppException is caught, and ResizeFormClass
    ''' wraps every other error into one.
    ''' </summary>
    Private Sub FormClass_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        Try
            Me.ResizeFormClass(Me.WindowState)
        Catch appException As Engine.API.AppException
            appException.ShowMsg(Me.Text)
        End Try

    End Sub

    ''' <summary>
    ''' Restores the saved position before the form first appears.
    ''' </summary>
    Private Sub FormClass_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim formManager As New FormClassMng(Me, ResMan.GetString("IDS_APPLICATION_NAME"))
        formManager.InitializePosition()
    End Sub

    ''' <summary>
    ''' Runs on every show and hide, but only acts on a modal form that is visible.
    ''' </summary>
    Private Sub FormClass_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        ' Mono's ShowDialog disables every open form, this one too when a modeless use kept its
        ' window, so the dialog it shows is enabled again.
        If Me.Visible AndAlso Me.Modal Then Me.Enabled = True
    End Sub

    ''' <summary>
    ''' Opens, commits or rolls back the master transaction for this form and returns True, or
    ''' throws. Any other action, such as none, only clears App.CurrentDataChangedState. Open also
    ''' chooses m_pParentForm.
    ''' </summary>
    Protected Function FormManageTransaction(ByVal pTransaction As Engine.Binding.transactionAction) As Boolean
        Select Case pTransaction
            Case Engine.Binding.transactionAction.Open
                Try
                    ' The parent comes from App.ParentForm, but a finder form never counts as
                    ' a parent. It is recognised either by form_type "Form.Finder" or by its
                    ' full type name. An ordinary Form with no IFormClass is always taken as
                    ' the parent. A form rebinding itself (a list of its own set App.ParentForm)
                    ' is not its own parent.
                    Dim pParentForm As Windows.Forms.Form = Nothing
                    ' Stays Nothing when App.ParentForm is Nothing, is this form, or is a finder
                    ' form.
                    pParentForm = Nothing
                    If Not App.ParentForm Is Nothing AndAlso App.ParentForm IsNot Me Then
                        If TypeOf (App.ParentForm) Is Engine.Mask.IFormClass Then
                            Dim pFormClass As Engine.Mask.IFormClass = CType(App.ParentForm, Engine.Mask.IFormClass)
                            ' "Form.Finder" is compared exactly as written, so it is the form_type
                            ' text that must match, not the lowercase value FormType returns.
                            If (pFormClass.Attribute("form_type", Nothing) <> "Form.Finder") _
                                    And Not (App.ParentForm.GetType().ToString = "Welvoto.Topoforms.Engine.ESRI.Mask.FinderFormClass") Then
                                pParentForm = App.ParentForm
                            End If
                        Else
                            pParentForm = App.ParentForm
                        End If
                    End If
                    ' A top-level form without a parent and with start_master_transaction works
                    ' through the master transaction. When the connection is not yet editing, this
                    ' test fails and the transaction is begun elsewhere or not at all.
                    If Me.TopLevel AndAlso pParentForm Is Nothing AndAlso Me.ManagedTable.TransactionConnection.IsEditing _
                            AndAlso Attribute("start_master_transaction") = True Then
                        ' A form that already owns subforms cannot start over.
                        If Me.OwnedForms.Length > 0 Then
                            Throw New AppException(ResMan.GetString("INF_FORM_ALREADYOPENED"))

                        ElseIf Me.Visible And App.CurrentDataChangedState Then
                            Throw New AppException(ResMan.GetString("INF_FORM_DATAMODIFIED"))

                        ElseIf Me.Visible Then
                            m_pParentForm = pParentForm
                            Return True

                        ElseIf Not Me.ManagedTable.Dataset. _
                            BeginMasterTransaction(Me.ManagedTable.TransactionConnection) Then
                            Throw New AppException(ResMan.GetString("ERR_OPEN_MASTER"))
                        End If

                    ElseIf Me.OwnedForms.Length > 0 Then
                        Throw New AppException(ResMan.GetString("ERR_OPEN_MASTER"))
                    End If

                    ' The chosen parent, possibly Nothing, decides later whether commit and
                    ' rollback apply to this form.
                    m_pParentForm = pParentForm

                Catch appException As Engine.API.AppException
                    Throw appException

                Catch ex As Exception
                    Throw New AppException(ex, ResMan.GetString("ERR_OPEN_MASTERTRANSACTION"))

                End Try

            ' Commits only for a top-level, unparented form in an editing master transaction, then
            ' clears the change flag and App.ParentForm. For any other form, commit leaves the
            ' database untouched.
            Case Engine.Binding.transactionAction.commit
                Try
                    'commit/rollback automatique de la transaction ouverte sur la table
                    If Me.TopLevel Then
                        If m_pParentForm Is Nothing Then
                            If Not Me.ManagedTable Is Nothing Then
                                If Me.ManagedTable.TransactionConnection.IsEditing Then
                                    If Attribute("start_master_transaction") = True Then
                                        ' Clôture de la transaction maître
                                        Me.ManagedTable.Dataset.CommitMasterTransaction(Me.ManagedTable.TransactionConnection, True)
                                        App.CurrentDataChangedState = False
                                        App.ParentForm = Nothing
                                    End If
                                End If
                            End If
                        End If
                    End If

                Catch appException As Engine.API.AppException
                    Throw appException

                Catch ex As Exception
                    Throw New AppException(ex, ResMan.GetString("ERR_COMMIT_MASTERTRANSACTION"))

                End Try

            ' Mirrors commit with RollbackMasterTransaction, under the same conditions.
            Case Engine.Binding.transactionAction.rollBack
                Try
                    'commit/rollback automatique de la transaction ouverte sur la table
                    If Me.TopLevel Then
                        If m_pParentForm Is Nothing Then
                            If Not Me.ManagedTable Is Nothing Then
                                If Me.ManagedTable.TransactionConnection.IsEditing Then
                                    If Attribute("start_master_transaction") = True Then
                                        ' Clôture de la transaction maître
                                        Me.ManagedTable.Dataset.RollbackMasterTransaction(Me.ManagedTable.TransactionConnection, True)
                                        App.CurrentDataChangedState = False
                                        App.ParentForm = Nothing
                                    End If
                                End If
                            End If
                        End If

                    End If

                Catch appException As Engine.API.AppException
                    Throw appException

                Catch ex As Exception
                    Throw New AppException(ex, ResMan.GetString("ERR_ROLLBACK_MASTERTRANSACTION"))

                End Try

        End Select

        ' Reached by every action except the early return in Open, so transactionAction.none only
        ' clears the change flag.
        App.CurrentDataChangedState = False

        Return True

    End Function

    ''' <summary>
    ''' Returns an empty array for no rows, the rows unchanged when there is no row request, and
    ''' otherwise only what the request derives from the first row. For example, three rows passed
    ''' in become whatever GetRows(rows(0)) returns.
    ''' </summary>
    Protected Function GetRows(ByVal rows() As Engine.Data.IRow) As Engine.Data.IRow()

        If rows Is Nothing OrElse rows.Length = 0 Then
            Return New Engine.Data.IRow() {}
        End If

        If m_rowRequest Is Nothing Then
            Return rows
        Else
            Return m_rowRequest.GetRows(rows(0))
        End If
    End Function

    ''' <summary>
    ''' Builds the controls from "form_ref_node", then the binding from "binder_ref_node", and sets
    ''' the guard only after both succeed, so a failed build is tried again on the next call. The
    ''' engine buttons with ok and cancel behaviour become the Accept and Cancel buttons.
    ''' </summary>
    Protected Sub CreateControl()

        If Not m_bControlCreated Then
            Try
                Dim pXML As New Engine.API.XML(m_pXmlElement)

                xmlCreateControl(pXML.LoadReferenceTag("form_ref_node", True, False, True))
                xmlCreateBinding(pXML.LoadReferenceTag("binder_ref_node", True, False, True))
                m_bControlCreated = True

                ' Replaces the KeyPreview value set by the constructor with a flag read from App.
                Me.KeyPreview = App.ParentArcMap

                Dim btnOK As System.Windows.Forms.Button = CType(Me.GetControlByBehaviour(Me, Engine.Control.Button.BehaviourType.ok), System.Windows.Forms.Button)
                If (Not btnOK Is Nothing) Then
                    Me.AcceptButton = btnOK
                End If
                Dim btnCancel As System.Windows.Forms.Button = CType(Me.GetControlByBehaviour(Me, Engine.Control.Button.BehaviourType.cancel), System.Windows.Forms.Button)
                If (Not btnCancel Is Nothing) Then
                    Me.CancelButton = btnCancel
                End If


            Catch appException As Engine.API.AppException
                Throw appException

            Catch ex As Exception
                Throw New AppException(ex, ResMan.GetString("ERR_ON_CONTROL_CREATE"))

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Creates the object named by the node's assembly_name and class_name attributes and
    ''' initialises it with this form as parent. A missing node leaves m_rowRequest as it was.
    ''' </summary>
    Protected Sub CreateRequestRow(ByVal pXMLElement As System.Xml.XmlElement)

        If pXMLElement Is Nothing Then Return

        Dim pXML As New Engine.API.XML(pXMLElement)

        m_rowRequest = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)

        If Not (m_rowRequest Is Nothing) Then
            m_rowRequest.Create(Me, pXMLElement)
        End If

    End Sub

    ''' <summary>
    ''' Same as CreateRequestRow, but fills m_classRowRequest, which IsClassName uses.
    ''' </summary>
    Protected Sub CreateRequestClassRow(ByVal pXMLElement As System.Xml.XmlElement)

        If pXMLElement Is Nothing Then Return

        Dim pXML As New Engine.API.XML(pXMLElement)

        m_classRowRequest = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)

        If Not (m_classRowRequest Is Nothing) Then
            m_classRowRequest.Create(Me, pXMLElement)
        End If

    End Sub

    ''' <summary>
    ''' Attaches the method of this form named eventMethod to the event eventName of the control by
    ''' reflection. The delegate is returned so RemoveEventHandler can detach it later. An unknown
    ''' event returns Nothing; other errors are traced and also return Nothing.
    ''' </summary>
    Protected Function UpdateEventHandler(ByVal eventControl As System.Windows.Forms.Control, ByVal eventName As String, ByVal eventMethod As String) As [Delegate]

        Try
            Dim eventDelegate As [Delegate] = Nothing
            Dim eventInfo As System.Reflection.EventInfo = eventControl.[GetType]().GetEvent(eventName)
            If Not eventInfo Is Nothing Then
                eventDelegate = [Delegate].CreateDelegate(eventInfo.EventHandlerType, Me, eventMethod)
                eventInfo.AddEventHandler(eventControl, eventDelegate)
            End If
            Return eventDelegate

        Catch ex As Exception
            Engine.App.Trace(ResMan.GetString("ERR_UPDATE_EVENT_HANDLER_"), Engine.App.logSeverity.Error, ex)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Detaches the delegate and sets the caller's variable to Nothing, so a second call with the
    ''' same variable does nothing.
    ''' </summary>
    Protected Sub RemoveEventHandler(ByRef eventDelegate As [Delegate], ByVal eventControl As System.Windows.Forms.Control, ByVal eventName As String, ByVal eventMethod As String)

        Try

            If (eventDelegate IsNot Nothing) Then
                Dim eventInfo As System.Reflection.EventInfo = eventControl.[GetType]().GetEvent(eventName)
                If Not eventInfo Is Nothing Then
                    eventInfo.RemoveEventHandler(eventControl, eventDelegate)
                End If
                eventDelegate = Nothing
            End If

        Catch ex As Exception
            Engine.App.Trace(ResMan.GetString("ERR_UPDATE_EVENT_HANDLER_"), Engine.App.logSeverity.Error, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Treats each child element as a property named after its tag and reads its "value" tag as a
    ''' string. SetPropertyValue converts that string using the resource reader and the node. A
    ''' ToolTip element is applied through pToolTip instead of as a property. Children that are not
    ''' elements are skipped.
    ''' </summary>
    Private Sub xmlSetProperties(ByVal pParent As Object, ByVal pXmlElement As System.Xml.XmlElement)

        If pXmlElement Is Nothing Then Exit Sub

        Try

            Dim pCtrl As New Engine.API.Control
            Dim i As Integer
            Dim pProperties As New Engine.API.XML(Nothing)
            Dim pNode As System.Xml.XmlElement

            For i = 0 To pXmlElement.ChildNodes.Count - 1
                If Not TypeOf (pXmlElement.ChildNodes.Item(i)) Is System.Xml.XmlElement Then Continue For
                pNode = CType(pXmlElement.ChildNodes.Item(i), Global.System.Xml.XmlElement)
                pProperties.XMLElement = pNode
                If (pNode.Name = "ToolTip") Then
                    pToolTip.SetToolTip(CType(pParent, System.Windows.Forms.Control), CType(pProperties.LoadTag("value", "string", True, False, True, Nothing), String))
                Else
                    pCtrl.SetPropertyValue(pParent, pNode.Name, CType(pProperties.LoadTag("value", "string", True, False, True, Nothing), String), m_pResourceFile, pNode)
                End If

            Next

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_SET_PROPERTIES"))

        End Try

    End Sub

    Private Sub xmlCreateElements(ByVal pParent As Windows.Forms.Control, ByVal pXmlElement As System.Xml.XmlElement)

        If pXmlElement Is Nothing Then Exit Sub
        ' Opens the .resx file that sits beside the XML document, using its DocName, or BaseURI
        ' when DocName is empty. For example, a document at "/forms/roads.xml" reads
        ' "/forms/roads.resx".
        If (m_pResourceFile Is Nothing) Then
            Dim docUri As Uri
            Dim docDirLayerCount As Integer
            Dim xmldocument As API.XmlLineInfoDocument = CType(pXmlElement.OwnerDocument(), API.XmlLineInfoDocument)
            Dim baseURI As String
            If (xmldocument.DocName = String.Empty) Then
                baseURI = pXmlElement.BaseURI
            Else
                baseURI = xmldocument.DocName
            End If
            docUri = New Uri(baseURI)
            docDirLayerCount = docUri.Segments.Length - 1
            Dim localPath As String = docUri.AbsolutePath
            m_pResourceFile = New System.Resources.ResXResourceReader(localPath.Substring(0, localPath.LastIndexOf(".")) + ".resx")
        End If

        ' Layout is suspended while the children are added, so the form lays out once at the end.
        Me.SuspendLayout()

        Dim i As Integer
        Dim pXML As New Engine.API.XML(pXmlElement)
        Dim elt As System.Xml.XmlElement

        For i = 0 To pXmlElement.ChildNodes.Count - 1
            ' XML comments are skipped; every other child node is created as an element.
            If Not TypeOf (pXmlElement.ChildNodes.Item(i)) Is System.Xml.XmlComment Then

                elt = CType(pXmlElement.ChildNodes.Item(i), Global.System.Xml.XmlElement)
                xmlCreateElement(pParent, elt)

            End If

        Next
        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Creates one control from the type named by assembly_name/class_name, applies its required
    ''' properties, adds it to pParent, then creates its children recursively. When the type cannot
    ''' be created, nothing is added.
    ''' </summary>
    Private Sub xmlCreateElement(ByVal pParent As Windows.Forms.Control, ByVal pXmlElement As System.Xml.XmlElement)

        If pXmlElement Is Nothing Then Exit Sub

        Dim pXML As New Engine.API.XML(pXmlElement)
        Dim obj As Object

        obj = pXML.CreateInstance("assembly_name", "class_name", Nothing)

        If Not (obj Is Nothing) Then
            Dim propInfo As PropertyInfo

            ' Recupération des propriétés de l'objet
            Dim pNode As System.Xml.XmlNode = pXML.LoadReferenceTag("properties_node", True, False, True)

            ' A control element without a "properties_node" reference is an error, reported with
            ' that element.
            If (pNode Is Nothing) Then
                Throw New AppException(ResMan.GetString("ERR_REFERENCE_TAG").Replace("%0", "properties_node"), pXmlElement)
            End If

            xmlSetProperties(obj, pNode)

            ' Runs after the XML properties are applied, so AlwaysDisabled mirrors the final
            ' state. ReadOnly is copied as is; without ReadOnly, AlwaysDisabled becomes Not
            ' Enabled, so Enabled False in the XML gives AlwaysDisabled True.
            propInfo = obj.GetType().GetProperty("AlwaysDisabled")

            If Not propInfo Is Nothing Then
                Dim propInfoReadOnly As PropertyInfo = obj.GetType().GetProperty("ReadOnly")

                If Not propInfoReadOnly Is Nothing Then
                    propInfo.SetValue(obj, propInfoReadOnly.GetValue(obj, Nothing), Nothing)
                Else
                    propInfoReadOnly = obj.GetType().GetProperty("Enabled")
                    If Not propInfoReadOnly Is Nothing Then
                        propInfo.SetValue(obj, Not propInfoReadOnly.GetValue(obj, Nothing), Nothing)
                    End If
                End If
            End If

            ' The late-bound Add requires the created object to be a Control.
            pParent.Controls.Add(obj)

            '---------------------------------------------------
            ' Create sub objects
            '---------------------------------------------------
            xmlCreateElements(obj, pXML.LoadReferenceTag("elements_node", False, False, True))
        End If

    End Sub

    ''' <summary>
    ''' Opens the resource reader if needed, applies the form's own properties, creates its child
    ''' elements recursively, then closes the reader. The resources are only needed while the
    ''' controls are being built.
    ''' </summary>
    Private Sub xmlCreateControl(ByVal pXmlElement As System.Xml.XmlElement)

        Try
            Dim pXML As New Engine.API.XML(pXmlElement)

            If (m_pResourceFile Is Nothing) Then
                Dim docUri As Uri
                Dim docDirLayerCount As Integer
                Dim xmldocument As API.XmlLineInfoDocument = CType(pXmlElement.OwnerDocument(), API.XmlLineInfoDocument)
                Dim baseURI As String
                If (xmldocument.DocName = String.Empty) Then
                    baseURI = pXmlElement.BaseURI
                Else
                    baseURI = xmldocument.DocName
                End If
                docUri = New Uri(baseURI)
                docDirLayerCount = docUri.Segments.Length - 1
                Dim localPath As String = docUri.LocalPath
                m_pResourceFile = New System.Resources.ResXResourceReader(localPath.Substring(0, localPath.LastIndexOf(".")) + ".resx")
            End If

            ' Recupération des propriétés de l'objet
            xmlSetProperties(Me, pXML.LoadReferenceTag("properties_node", True, False, True))

            xmlCreateElements(Me, pXML.LoadReferenceTag("elements_node", True, False, True))
            If m_pResourceFile IsNot Nothing Then
                m_pResourceFile.Close()
            End If

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_CONTROL_CREATE"))

        End Try

    End Sub

    ''' <summary>
    ''' The binder element may override the managed dataset and table names set by Create. The row
    ''' request is created before the binding manager, so it exists when the manager is created.
    ''' </summary>
    Private Sub xmlCreateBinding(ByVal pXMLElement As System.Xml.XmlElement)

        Try
            Dim pXML As New Engine.API.XML(pXMLElement)

            pXML.SetAttribute(m_pAttributes, "managed_table_dataset_name", String.Empty, "empty")
            pXML.SetAttribute(m_pAttributes, "managed_table_name", Nothing, "empty")

            CreateRequestRow(pXML.LoadReferenceTag("request_row_object_node", False, False, True))

            xmlCreateSubManager(pXML.LoadReferenceTag("binding_manager_node", True, False, True))

        Catch appException As Engine.API.AppException
            Throw appException

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_BINDING_CREATE"))

        End Try

    End Sub

    ''' <summary>
    ''' Destroys any previous manager before creating the one named by assembly_name/class_name,
    ''' then initialises it with this form. A missing node keeps the current manager.
    ''' </summary>
    Private Sub xmlCreateSubManager(ByVal pXMLElement As System.Xml.XmlElement)

        If pXMLElement Is Nothing Then Exit Sub

        If Not m_pBindingMgr Is Nothing Then
            m_pBindingMgr.Destroy()
        End If

        Dim pXML As New Engine.API.XML(pXMLElement)

        m_pBindingMgr = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), Engine.Binding.IManager)

        If Not (m_pBindingMgr Is Nothing) Then
            m_pBindingMgr.Create(Me, pXMLElement)
        End If

    End Sub

End Class
