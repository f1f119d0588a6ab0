Partial Class frmProgressBar
	Inherits System.Windows.Forms.Form
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents lblTitle As System.Windows.Forms.Label
	Friend WithEvents prbProgress As System.Windows.Forms.ProgressBar
	Private components As System.ComponentModel.IContainer
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgressBar))
		Me.GroupBox1 = New System.Windows.Forms.GroupBox
		Me.lblTitle = New System.Windows.Forms.Label
		Me.prbProgress = New System.Windows.Forms.ProgressBar
		Me.btnCancel = New System.Windows.Forms.Button
		Me.GroupBox1.SuspendLayout()
		Me.SuspendLayout()
		Me.GroupBox1.BackColor = System.Drawing.SystemColors.Info
		Me.GroupBox1.Controls.Add(Me.lblTitle)
		Me.GroupBox1.Controls.Add(Me.prbProgress)
		Me.GroupBox1.Controls.Add(Me.btnCancel)
		Me.GroupBox1.Location = New System.Drawing.Point(0, -5)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Size = New System.Drawing.Size(264, 104)
		Me.GroupBox1.TabIndex = 4
		Me.GroupBox1.TabStop = False
		Me.lblTitle.Location = New System.Drawing.Point(8, 16)
		Me.lblTitle.Name = "lblTitle"
		Me.lblTitle.Size = New System.Drawing.Size(248, 21)
		Me.lblTitle.TabIndex = 4
		Me.prbProgress.Location = New System.Drawing.Point(8, 40)
		Me.prbProgress.Name = "prbProgress"
		Me.prbProgress.Size = New System.Drawing.Size(248, 16)
		Me.prbProgress.TabIndex = 3
		Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
		Me.btnCancel.Location = New System.Drawing.Point(92, 64)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(80, 26)
		Me.btnCancel.TabIndex = 2
		Me.btnCancel.Text = "Annuler"
		Me.btnCancel.UseVisualStyleBackColor = False
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(264, 99)
		Me.Controls.Add(Me.GroupBox1)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmProgressBar"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "frmProgressBar"
		Me.GroupBox1.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
End Class
