Partial Class AdvancedFinderFormClass
    Inherits Engine.ESRI.Mask.AdvancedFinderFormClass

    Private components As System.ComponentModel.IContainer
    Friend WithEvents tltQuery As System.Windows.Forms.ToolTip

#Region " Windows Form Designer generated code "
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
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
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(216, 263)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "QueryFormClass"
        Me.Text = "Query"

    End Sub

#End Region

End Class
