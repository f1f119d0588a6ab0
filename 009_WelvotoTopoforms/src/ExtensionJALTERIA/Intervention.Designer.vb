Namespace ExtensionJALTERIA

    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Public Class Intervention
        Inherits System.Windows.Forms.UserControl

        Private components As System.ComponentModel.IContainer

        Private WithEvents cmbList As System.Windows.Forms.ComboBox

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.cmbList = New System.Windows.Forms.ComboBox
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
            'Intervention
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Controls.Add(Me.cmbList)
            Me.Name = "Intervention"
            Me.Size = New System.Drawing.Size(160, 20)
            Me.ResumeLayout(False)

        End Sub

#Region "Base Class Methods"
        ''' <summary>
        ''' Required method for Control classes.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub
#End Region

    End Class
End Namespace
