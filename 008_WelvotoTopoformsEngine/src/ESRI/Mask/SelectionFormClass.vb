' Sets up and shows a search window configured from an XML element. Create records the row class
' and hides the form from the selector, then gives the query settings their defaults. Show sets
' the title, builds the controls and search fields, and opens the window. With no parent form, the
' window is tied to the host window through its Win32 owner handle; otherwise it becomes an owned
' form of the parent.
Option Explicit On

Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.BINDING
Imports Welvoto.Topoforms.Engine.ESRI.Data

Namespace ESRI.Mask
Partial Public Class SelectionFormClass

#Region "Codice originale della finestra FinderForm"

#Region "Api per creazione finestre nested"
    ''' <summary>
    ''' Index that makes SetWindowLong change the window's owner handle rather than a style.
    ''' </summary>
    Private Const GWL_HWNDPARENT As Integer = -8

    ''' <summary>
    ''' The 32-bit entry point takes Integer handles; SetWindowLongPtr below takes pointer-sized
    ''' values and is the one used in 64-bit processes.
    ''' </summary>
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" _
    (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Private Declare Function SetWindowLongPtr Lib "user32" Alias "SetWindowLongPtrA" _
    (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As IntPtr
#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
        ' controlli
        MyBase.Create(Parent, XMLElement)

        ' imposta l'id della classe riga
        m_pAttributes("row_class_name") = Identifier
        m_pAttributes("visible_in_selector") = False

        'Set all attributes default value
        With New API.XML(m_pXmlElement)
            ' Each default is paired with a type tag: "empty" for these settings and "boolean" for
            ' start_master_transaction.
            .SetAttribute(m_pAttributes, "max_row_retrieved", -1, "empty")
            .SetAttribute(m_pAttributes, "separator", "&", "empty")
            .SetAttribute(m_pAttributes, "query_columns", String.Empty, "empty")
            .SetAttribute(m_pAttributes, "query_tooltip", String.Empty, "empty")
            .SetAttribute(m_pAttributes, "query_join", String.Empty, "empty")
            .SetAttribute(m_pAttributes, "start_master_transaction", False, "boolean")
        End With
    End Sub

    Public Overrides Sub Destroy()
        MyBase.Destroy()
    End Sub

    Public Overloads Overrides Sub Show(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow)
        Try
            ' titolo
            If _
            Not Attribute("title", Nothing) Is Nothing _
            Then Text = CType(Attribute("title", Nothing), String)

            CreateControl()
            SetSearchControls()
            ' Lets the form receive key events before its focused control does.
            Me.KeyPreview = True

            ' se non ha padre

            If m_pParentForm Is Nothing Then
                ' mostra
                Me.Show()
                Try
                    ' Not applies after the comparison, so this runs only for a positive host
                    ' handle, and any failure is swallowed so the form still opens.
                    If Not App.ParentHwnd <= 0 Then
                        ' An IntPtr size of 8 means a 64-bit process; the 32-bit path narrows the
                        ' handle to Int32.
                        If IntPtr.Size = 8 Then
                            SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, CType(App.ParentHwnd, IntPtr))
                        Else
                            SetWindowLong(Me.Handle.ToInt32, GWL_HWNDPARENT, App.ParentHwnd)
                        End If
                    End If
                Catch ex As Exception

                End Try
                ' se ha già un padre ma il form è ancora invisibile
            Else
                ' A form that is already showing under a parent cannot be opened a second time.
                If Me.Visible Then
                    Throw New API.AppException(ResMan.GetString("INF_FORM_ALREADYOPENED"))
                End If
                m_pParentForm.AddOwnedForm(Me)
                Me.Show()
            End If

            ' attiva  il form
            MyBase.Activate()
            ' imposta il focus nel campo di ricerca
            m_pStringToFind.Focus()

        Catch exAPPmScript As API.AppException
            ' Application exceptions pass through unchanged; any other exception is wrapped with
            ' the form-creation message.
            Throw exAPPmScript
        Catch ex As Exception
            Throw New API.AppException(ex, ResMan.GetString("ERR_ON_FORM_CREATE"))
        End Try

    End Sub

    Private Sub SelectionFormClass_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        ' Restoring a minimized window while hiding it makes the next Show open it at normal size.
        If Not Me.Visible Then
            ' se è minimizzato
            If Me.WindowState = FormWindowState.Minimized Then
                ' lo ripristina
                Me.WindowState = FormWindowState.Normal
            End If
            ' lo nasconde
            Me.Hide()
        End If
    End Sub


#End Region

End Class
End Namespace
