Option Explicit On

Namespace ESRI.Mask
Partial Public Class SelectionFormClass
    Inherits FinderFormClass

#Region "Windows Form Designer generated code "

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents tltFinder As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FinderFormClass))
        Me.tltFinder = New System.Windows.Forms.ToolTip(components)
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

#End Region

End Class
End Namespace
