Partial Class FinderFormClass

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents tltFinder As System.Windows.Forms.ToolTip
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FinderFormClass))
        Me.tltFinder = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'tltFinder
        '
        Me.tltFinder.AutomaticDelay = 100
        Me.tltFinder.AutoPopDelay = 1000
        Me.tltFinder.InitialDelay = 100
        Me.tltFinder.ReshowDelay = 20
        '
        'FinderFormClass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 18.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(216, 263)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(176, 288)
        Me.Name = "FinderFormClass"
        Me.Text = "Finder"
        Me.ResumeLayout(False)

    End Sub

End Class
