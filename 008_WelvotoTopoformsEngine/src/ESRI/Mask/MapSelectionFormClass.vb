' A data-bound form that shows a set of rows, built on FormClass. Create tags the form with its
' row class and hides it from the selector. Show stores the rows, builds the controls and attaches
' the window to the host's parent window. UnbindData and RefreshRow pass through to the base class
' and the binding manager. Errors caught by the handlers are rethrown as an AppException with a
' localized message.
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Mask
Imports System.IO
Imports Welvoto.Topoforms.Engine.API


Namespace ESRI.Mask
Public Class MapSelectionFormClass : Inherits FormClass


    'APIs used to trap parent handle and put parent
    Private Const GWL_HWNDPARENT = (-8)
    Private Declare Function SetWindowLong Lib "user32" Alias _
        "SetWindowLongA" (ByVal hWnd As Integer, _
        ByVal nIndex As Integer, _
        ByVal dwNewLong As Integer) _
        As Integer

    'APIs used to trap parent handle and put parent
    Private Declare Function SetWindowLongPtr Lib "user32" Alias _
        "SetWindowLongPtrA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, _
        ByVal dwNewLong As IntPtr) As IntPtr
    '-------------------------------------------------

    '********************************
    ' Ajouter pour explorateur
    Protected m_pLabelFound As System.Windows.Forms.Label
    Protected m_plvwItemFound As ListView
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
        MyBase.Create(Parent, XMLElement)
 
        ' Runs after the base class has read the XML element; records the form's own identifier as
        ' the row class name and keeps the form out of the selector.
        m_pAttributes("row_class_name") = Identifier
        m_pAttributes("visible_in_selector") = False
    End Sub

    '********************************

    Public Overrides Sub Destroy()
        MyBase.Destroy()

   
    End Sub

    Public Overloads Overrides Sub Show(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow)
        On Error GoTo ERROR_HANDLER

        ' An empty row array returns without showing the form and without raising an error.
        If pRows.Length = 0 Then Exit Sub
        If Not Me.Attribute("title") Is Nothing Then Me.Text = CStr(Me.Attribute("title"))

        m_pRows = pRows

        CreateControl() 'Create controls
        m_pParentForm = App.ParentForm
        ' A managed parent form becomes the owner; when there is one, the native owner step below
        ' is skipped.
        If Not m_pParentForm Is Nothing Then m_pParentForm.AddOwnedForm(Me)
        MyBase.Show()

        ' From here on errors are ignored rather than sent to ERROR_HANDLER, so a failed owner
        ' assignment or activation does not fail a form that is already visible.
        On Error Resume Next
        If App.ParentHwnd > 0 And m_pParentForm Is Nothing Then
            ' IntPtr.Size is 8 in a 64-bit process, and each branch passes the host handle with
            ' the API that matches the pointer size.
            If IntPtr.Size = 8 Then
                SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, _
                    App.ParentHwnd)
            Else
                SetWindowLong(Me.Handle.ToInt32, GWL_HWNDPARENT, _
                    App.ParentHwnd)
            End If
        End If
        Me.Activate()
        ' Clears any error left by the ignored steps so callers checking Err do not see it.
        Err.Clear()

        Exit Sub

ERROR_HANDLER:
        Dim pAppException As Welvoto.Topoforms.Engine.API.AppException
        ' An AppException from deeper code is rethrown unchanged; any other error is wrapped with
        ' the form-creation message, so callers handle a single exception type.
        If TypeOf Err.GetException Is Welvoto.Topoforms.Engine.API.AppException Then
            pAppException = Err.GetException
        Else
            pAppException = New Welvoto.Topoforms.Engine.API.AppException(Err.GetException, ResMan.GetString("ERR_ON_FORM_CREATE"))
        End If
        Throw pAppException
    End Sub

   
    Public Overrides Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As Binding.transactionAction)
        On Error GoTo ERROR_HANDLER

        ' The base class unbinds first; then the found-count label is reset to its caption with no
        ' count.
        MyBase.UnbindData(pRows, eTransaction)

        '********************************
        ' Ajouter pour explorateur
        If Not (Me.m_pLabelFound Is Nothing) Then
            Me.m_pLabelFound.Text = "Nombre d'entités trouvées: "
        End If
        Exit Sub

ERROR_HANDLER:
        Dim pAppException As Welvoto.Topoforms.Engine.API.AppException
        If TypeOf Err.GetException Is Welvoto.Topoforms.Engine.API.AppException Then
            pAppException = Err.GetException
        Else
            pAppException = New Welvoto.Topoforms.Engine.API.AppException(Err.GetException, ResMan.GetString("ERR_ON_UNBIND_FORM"))
        End If
        Throw pAppException
    End Sub

    Public Overrides Sub RefreshRow()
        On Error GoTo ERROR_HANDLER

        ' Before a binding manager exists, the refresh does nothing.
        If Not m_pBindingMgr Is Nothing Then m_pBindingMgr.RefreshRow()

        Exit Sub

ERROR_HANDLER:
        Dim pAppException As Welvoto.Topoforms.Engine.API.AppException
        If TypeOf Err.GetException Is Welvoto.Topoforms.Engine.API.AppException Then
            pAppException = Err.GetException
        Else
            pAppException = New Welvoto.Topoforms.Engine.API.AppException(Err.GetException, ResMan.GetString("ERR_ON_REFRESH_FORM"))
        End If
        Throw pAppException
    End Sub

    '********************************
    ' Ajouter pour explorateur
    Private Sub MapSelectionFormClass_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        ' When the form is hidden while minimized, its state is restored to Normal so the next
        ' Show displays it at normal size.
        If Not Me.Visible Then
            If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal
            Me.Hide()
        End If
    End Sub
    '********************************

End Class
End Namespace
