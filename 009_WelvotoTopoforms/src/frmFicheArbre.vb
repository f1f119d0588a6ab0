''' <summary>
''' Asks for the free texts of the tree sheet: the French name and the remarks.
''' </summary>
Public Class frmFicheArbre
    Inherits System.Windows.Forms.Form

    Private m_pApplication As ESRI.ArcGIS.Framework.IApplication
    Friend WithEvents txtNomFrancais As New TextBox
    Friend WithEvents txtRemarques As New TextBox
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Public Sub New()
        Me.Text = "Fiche arbre"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(380, 200)
        Dim lblNom As New Label With {.Text = "Nom français :", .AutoSize = True, .Location = New Point(10, 12)}
        txtNomFrancais.SetBounds(110, 10, 260, 20)
        Dim lblRem As New Label With {.Text = "Remarques :", .AutoSize = True, .Location = New Point(10, 42)}
        txtRemarques.Multiline = True
        txtRemarques.ScrollBars = ScrollBars.Vertical
        txtRemarques.SetBounds(110, 40, 260, 115)
        btnOK.Text = "OK"
        btnOK.SetBounds(214, 168, 75, 23)
        ' Setting DialogResult on the button closes the form with that result, so ShowDialog
        ' returns OK or Cancel without any click handler.
        btnOK.DialogResult = DialogResult.OK
        btnCancel.Text = "Annuler"
        btnCancel.SetBounds(295, 168, 75, 23)
        btnCancel.DialogResult = DialogResult.Cancel
        Me.Controls.AddRange(New System.Windows.Forms.Control() {lblNom, txtNomFrancais, lblRem, txtRemarques, btnOK, btnCancel})
        ' The remarks box keeps the default AcceptsReturn of False, so Enter there presses OK
        ' instead of starting a new line, and Ctrl+Enter inserts one.
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

    Public Property Application() As ESRI.ArcGIS.Framework.IApplication
        Get
            Return m_pApplication
        End Get
        Set(ByVal value As ESRI.ArcGIS.Framework.IApplication)
            m_pApplication = value
        End Set
    End Property

    ''' <summary>
    ''' The text is returned as typed, even after Cancel, so callers must check the dialog result
    ''' first.
    ''' </summary>
    Public ReadOnly Property NomFrancais() As String
        Get
            Return txtNomFrancais.Text
        End Get
    End Property

    ''' <summary>
    ''' As with NomFrancais, this can be read after ShowDialog returns, because the closed dialog is
    ''' hidden rather than disposed.
    ''' </summary>
    Public ReadOnly Property Remarques() As String
        Get
            Return txtRemarques.Text
        End Get
    End Property
End Class
