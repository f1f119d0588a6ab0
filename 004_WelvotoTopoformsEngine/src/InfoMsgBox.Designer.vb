Partial Class InfoMsgBox
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnButton1 As System.Windows.Forms.Button
    Friend WithEvents btnButton2 As System.Windows.Forms.Button
    Friend WithEvents btnButton3 As System.Windows.Forms.Button
    Friend WithEvents lblText As System.Windows.Forms.Label
    Friend WithEvents pctIcon As System.Windows.Forms.PictureBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(InfoMsgBox))
        Me.pctIcon = New System.Windows.Forms.PictureBox
        Me.btnButton1 = New System.Windows.Forms.Button
        Me.btnButton2 = New System.Windows.Forms.Button
        Me.btnButton3 = New System.Windows.Forms.Button
        Me.lblText = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'pctIcon
        '
        Me.pctIcon.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.pctIcon.Location = New System.Drawing.Point(8, 8)
        Me.pctIcon.Name = "pctIcon"
        Me.pctIcon.Size = New System.Drawing.Size(32, 32)
        Me.pctIcon.TabIndex = 0
        Me.pctIcon.TabStop = False
        '
        'btnButton1
        '
        Me.btnButton1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnButton1.Location = New System.Drawing.Point(9, 48)
        Me.btnButton1.Name = "btnButton1"
        Me.btnButton1.Size = New System.Drawing.Size(72, 24)
        Me.btnButton1.TabIndex = 1
        Me.btnButton1.Text = "Button 1"
        '
        'btnButton2
        '
        Me.btnButton2.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnButton2.Location = New System.Drawing.Point(85, 48)
        Me.btnButton2.Name = "btnButton2"
        Me.btnButton2.Size = New System.Drawing.Size(72, 24)
        Me.btnButton2.TabIndex = 1
        Me.btnButton2.Text = "Button2"
        '
        'btnButton3
        '
        Me.btnButton3.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnButton3.Location = New System.Drawing.Point(161, 48)
        Me.btnButton3.Name = "btnButton3"
        Me.btnButton3.Size = New System.Drawing.Size(72, 24)
        Me.btnButton3.TabIndex = 1
        Me.btnButton3.Text = "Button 3"
        '
        'lblText
        '
        Me.lblText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblText.Location = New System.Drawing.Point(48, 8)
        Me.lblText.Name = "lblText"
        Me.lblText.Size = New System.Drawing.Size(184, 32)
        Me.lblText.TabIndex = 2
        Me.lblText.Text = "dsdsdssdd fsfhsjfh  sjh  fsdah sa"
        Me.lblText.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'InfoMsgBox
        '
        Me.ClientSize = New System.Drawing.Size(242, 79)
        Me.Controls.Add(Me.lblText)
        Me.Controls.Add(Me.btnButton1)
        Me.Controls.Add(Me.pctIcon)
        Me.Controls.Add(Me.btnButton2)
        Me.Controls.Add(Me.btnButton3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(248, 104)
        Me.Name = "InfoMsgBox"
        Me.Text = "caption"
        Me.ResumeLayout(False)

    End Sub

End Class
