Imports System.Runtime.InteropServices
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.App
Imports Welvoto.Topoforms.Engine.ESRI.Data

''' <summary>
''' Dialog listing several identified map objects; the user picks one, can flash it, and confirms
''' with OK. The caller fills HashTable, calls InitializeList, then reads FormStatus and
''' SelectedObject.
''' </summary>
Public Class FormIdentifyExtended
    ' On attend un dictionnaire de chaines de caractères clé/valeur

    Public Enum enmFormStatus
        Unknown
        ButtonOK
    End Enum

    ' Other fields or properties
    Private Const GWL_HWNDPARENT As Integer = -8 ' Recupère le handle de la fenetre parente
    ''' <summary>
    ''' Window handle of the owner window, applied in Load. Set it before the form is shown.
    ''' </summary>
    Private m_nHwnd As Integer
    ''' <summary>
    ''' Keys must have the form "layer|source|oid". Values are map geometries, because
    ''' btnFlash_Click casts each value to IGeometry.
    ''' </summary>
    Private m_pHash As Hashtable
    Private m_typFormStatus As enmFormStatus = FormIdentifyExtended.enmFormStatus.Unknown

    <DllImport("user32", EntryPoint:="SetWindowLongA", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, _
               SetLastError:=True, ExactSpelling:=True)> _
      Private Shared Function SetWindowLong(ByVal hwnd As Integer, _
                                            ByVal nIndex As Integer, _
                            ByVal dwNewLong As Integer) As Integer
    End Function

    ''' <summary>
    ''' 64-bit variant. The 32-bit SetWindowLong entry point cannot hold a pointer-sized handle.
    ''' </summary>
    <DllImport("user32", EntryPoint:="SetWindowLongPtrA", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, _
               SetLastError:=True, ExactSpelling:=True)> _
      Private Shared Function SetWindowLongPtr(ByVal hwnd As System.IntPtr, _
                                               ByVal nIndex As Integer, _
                            ByVal dwNewLong As System.IntPtr) As System.IntPtr
    End Function

    ' Constructor
    Sub New()
        Call MyBase.New()

        ' This method is required for the Windows Form Designer.
        Call InitializeComponent()
    End Sub

    ''' <summary>
    ''' Handle Parent
    ''' </summary>
    Public Property HandleParent() As Integer
        Get
            Return m_nHwnd
        End Get
        Set(ByVal Value As Integer)
            m_nHwnd = Value
        End Set
    End Property

    ''' <summary>
    ''' Hash Table
    ''' </summary>
    Public Property HashTable() As Hashtable
        Get
            Return m_pHash
        End Get
        Set(ByVal Value As Hashtable)
            m_pHash = Value
        End Set
    End Property

    ''' <summary>
    ''' On récupère l'objet sélectionné dans la liste
    ''' </summary>
    Public ReadOnly Property SelectedItem() As ListView.SelectedListViewItemCollection
        Get
            Return lvwObjects.SelectedItems
        End Get
    End Property

    ''' <summary>
    ''' On récupère l'objet dispo dans la liste des objets disponibles
    ''' </summary>
    Public ReadOnly Property SelectedObject() As System.Collections.IDictionaryEnumerator
        Get
            ' The key is matched case-insensitively against the three columns of the selected row
            ' joined with "|". For example, the row Routes / SDE.ROUTES / 12 matches the key
            ' "routes|sde.routes|12".
            If lvwObjects.SelectedItems.Count = 1 Then
                Dim iter As System.Collections.IDictionaryEnumerator
                iter = m_pHash.GetEnumerator
                While iter.MoveNext()
                    If iter.Key.ToString().ToUpper = (lvwObjects.SelectedItems.Item(0).Text & _
                                                          "|" & _
                                                          lvwObjects.SelectedItems.Item(0).SubItems(1).Text & _
                                                          "|" & _
                                                          lvwObjects.SelectedItems.Item(0).SubItems(2).Text).ToUpper Then
                        ' The enumerator is returned while positioned on the match, so the caller
                        ' reads Key and Value from it directly.
                        Return iter
                    End If
                End While
            End If
            ' Returned when no row is selected or no key matches the row.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' CANCEL has been pushed
    ''' </summary>
    Public Property FormStatus() As enmFormStatus
        Get
            Return m_typFormStatus
        End Get
        Set(ByVal Value As enmFormStatus)
            m_typFormStatus = Value
        End Set
    End Property


    Private Sub frmFormIdentifyExtended_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Set owner

            If IntPtr.Size = 8 Then
                ' Setting GWL_HWNDPARENT makes the handle the owner window, which keeps this
                ' dialog above it.
                SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, m_nHwnd)
            Else
                SetWindowLong(Me.Handle.ToInt32, GWL_HWNDPARENT, m_nHwnd)
            End If

        Catch ex As Exception
            ' A failure here only leaves the dialog without an owner, so loading goes on.
            Exit Try
            ' Rien
        End Try

    End Sub


    Private Sub frmFormIdentifyExtended_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        'Verification qu'il y a au moins un élément sélectionné
        If lvwObjects.SelectedItems.Count <> 1 Then
            ' MultiSelect is off, so this only triggers when nothing is selected.
            Call InfoMsgBox.Show("Vous devez sélectionner au moins un élément dans la liste avant de continuer.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Exit Sub
        End If
        'On met le status a OK
        m_typFormStatus = FormIdentifyExtended.enmFormStatus.ButtonOK
        'On masque la form: DialogResult ends the modal loop (on Mono a modal dialog only hidden leaves the host disabled)
        Me.DialogResult = DialogResult.OK
    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' The status is reset so that a dialog reused after an earlier OK does not report OK
        ' again. DialogResult ends the modal loop, as OK does.
        m_typFormStatus = FormIdentifyExtended.enmFormStatus.Unknown
        Me.DialogResult = DialogResult.Cancel
    End Sub


    Private Sub lvwObjects_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwObjects.DoubleClick
        If Not IsNothing(lvwObjects.SelectedItems) Then
            ' btnOK_Click checks for exactly one selected row itself.
            Call btnOK_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Flash de l'objet sélectionné
    ''' </summary>
    Private Sub btnFlash_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFlash.Click
        Dim prevCursor As System.Windows.Forms.Cursor = Nothing
        Try
            prevCursor = System.Windows.Forms.Cursor.Current
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            ' Lets the wait cursor appear before the flash work starts.
            System.Windows.Forms.Application.DoEvents()

            'Verification qu'il y a au moins un élément sélectionné
            If lvwObjects.SelectedItems.Count <> 1 Then
                Call InfoMsgBox.Show("Aucun objet sélectionné dans la liste.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            Dim objSelected As System.Collections.IDictionaryEnumerator = Me.SelectedObject
            Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry = objSelected.Value

            Dim pFlash As clsMapFlashing = New clsMapFlashing(ArcMAP)
            pFlash.ShapeCollection.Add(pGeometry, Nothing, Nothing, Nothing)
            pFlash.FlashObjects()
            pFlash.Refresh()

        Catch ex As Exception
            Dim pApplicationException As AppException = New AppException(ex, "Aucune sélection active")
            Call pApplicationException.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            Exit Try
        Finally
            ' Restores the cursor on every path, including the early Exit Sub.
            System.Windows.Forms.Cursor.Current = prevCursor
        End Try
    End Sub

    Public Function InitializeList() As Boolean

        Me.lvwObjects.Items.Clear()
        Dim pListItem As ListViewItem
        Dim iter As System.Collections.IDictionaryEnumerator = m_pHash.GetEnumerator

        While (iter.MoveNext())
            Dim key As String = CStr(iter.Key)

            ' Each key is split back into its three columns. A key with fewer parts throws inside
            ' the Try and is not fully listed.
            Dim strTab As String() = Split(key, "|")
            Try

                pListItem = Me.lvwObjects.Items.Add(strTab(0))
                pListItem.SubItems.Add(strTab(1))
                pListItem.SubItems.Add(strTab(2))

            Catch ex As Exception
                Exit Try
            End Try
        End While
    End Function


End Class
