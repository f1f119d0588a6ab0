''' <summary>
''' Asks for a password (the SDE connection's). An empty text means the user gave up.
''' </summary>
Public Class frmPassword
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtPassword As New TextBox
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(320, 75)
        txtPassword.PasswordChar = "*"c
        txtPassword.SetBounds(10, 12, 300, 20)
        btnOK.Text = "OK"
        btnOK.SetBounds(154, 42, 75, 23)
        btnOK.DialogResult = DialogResult.OK
        btnCancel.Text = "Annuler"
        btnCancel.SetBounds(235, 42, 75, 23)
        btnCancel.DialogResult = DialogResult.Cancel
        Me.Controls.AddRange(New System.Windows.Forms.Control() {txtPassword, btnOK, btnCancel})
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Prepares the dialog over its owner, with an empty password.
    ''' </summary>
    Public Sub FormLoad(ByVal owner As IWin32Window)
        txtPassword.Text = String.Empty
        If owner Is Nothing Then
            Me.StartPosition = FormStartPosition.CenterScreen
        Else
            Me.StartPosition = FormStartPosition.CenterParent
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        txtPassword.Text = String.Empty
    End Sub
End Class
