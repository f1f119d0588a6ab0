Namespace ESRI.Mask
Partial Public Class MapSelectionFormClass
    Inherits Welvoto.Topoforms.Engine.Mask.FormClass

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée avec le Concepteur Windows Form.  
    'Ne la modifiez pas avec l'éditeur de code.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents tltFinder As System.Windows.Forms.ToolTip

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FinderFormClass))
        Me.tltFinder = New System.Windows.Forms.ToolTip(Me.components)
        '
        'tltFinder
        '
        Me.tltFinder.AutomaticDelay = 100
        Me.tltFinder.InitialDelay = 100
        '
        'FinderFormClass
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(216, 263)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(176, 288)
        Me.Name = "FinderFormClass"
        Me.Text = "Finder"

    End Sub
End Class
End Namespace
