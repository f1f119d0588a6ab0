Partial Class AdvancedFinderFormClass
    Inherits Welvoto.Topoforms.Engine.Mask.FinderFormClass

#Region " Windows Form Designer generated code "

    'REMARQUE : l'écriture des procédures suivantes est nécessaire au Concepteur Windows Form
    'Il peut être modifié à l'aide du Concepteur Windows Form.  
    'Ne le modifiez pas à l'aide de l'éditeur de codes.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Friend WithEvents tltQuery As System.Windows.Forms.ToolTip

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(AdvancedFinderFormClass))
        Me.tltQuery = New System.Windows.Forms.ToolTip(Me.components)
        '
        'tltQuery
        '
        Me.tltQuery.AutomaticDelay = 100
        Me.tltQuery.AutoPopDelay = 1000
        Me.tltQuery.InitialDelay = 100
        Me.tltQuery.ReshowDelay = 20
        '
        'QueryFormClass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7, 18)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(216, 263)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "QueryFormClass"
        Me.Text = "Query"

    End Sub

#End Region

End Class
