Namespace ESRI.Mask
Partial Public Class AdvancedFinderFormClass
    Inherits Global.Welvoto.Topoforms.Engine.Mask.AdvancedFinderFormClass
    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents tltQuery As System.Windows.Forms.ToolTip

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(AdvancedFinderFormClass))
        Me.tltQuery = New System.Windows.Forms.ToolTip(Me.components)
        Me.tltQuery.AutomaticDelay = 100
        Me.tltQuery.AutoPopDelay = 1000
        Me.tltQuery.InitialDelay = 100
        Me.tltQuery.ReshowDelay = 20
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(216, 263)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "QueryFormClass"
        Me.Text = "Query"
    End Sub

End Class
End Namespace
