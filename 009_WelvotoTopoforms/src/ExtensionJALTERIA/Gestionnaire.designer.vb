Namespace ExtensionJALTERIA
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Gestionnaire
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmbList = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'cmbList
        '
        Me.cmbList.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmbList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbList.Location = New System.Drawing.Point(0, 0)
        Me.cmbList.Name = "cmbList"
        Me.cmbList.Size = New System.Drawing.Size(160, 21)
        Me.cmbList.Sorted = True
        Me.cmbList.TabIndex = 2
        '
        'Gestionnaire
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.cmbList)
        Me.Name = "Gestionnaire"
        Me.Size = New System.Drawing.Size(160, 20)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents cmbList As System.Windows.Forms.ComboBox

End Class
End Namespace
