''' <summary>
''' The selector of the JALTERIA extension: a combo box whose drop-down part is a tree view. The
''' combo shows the text of the chosen node (Value); ToggleTreeView opens or closes the tree.
''' </summary>
Public Class ComboBoxTree
    Inherits System.Windows.Forms.ComboBox

    Private m_pTreeView As System.Windows.Forms.TreeView
    Private m_pDropDown As New ToolStripDropDown
    Private m_oValue As Object
    Private m_sDropDownSize As New Size(200, 300)

    Public Sub New()
        Me.DropDownStyle = ComboBoxStyle.DropDownList
        Me.DropDownHeight = 1
        m_pDropDown.AutoSize = False
        m_pDropDown.Padding = Padding.Empty
    End Sub

    Public Property TreeView() As System.Windows.Forms.TreeView
        Get
            Return m_pTreeView
        End Get
        Set(ByVal value As System.Windows.Forms.TreeView)
            m_pTreeView = value
            m_pDropDown.Items.Clear()
            If value Is Nothing Then Return
            value.Visible = False
            ' The tree's window is made now, so a node chosen in code (SelectedNode) raises
            ' AfterSelect before the tree is first dropped down.
            Dim hTree As IntPtr = value.Handle
            Dim pHost As New ToolStripControlHost(value)
            pHost.AutoSize = False
            pHost.Margin = Padding.Empty
            pHost.Size = m_sDropDownSize
            m_pDropDown.Items.Add(pHost)
        End Set
    End Property

    Public Property DropDownSize() As Size
        Get
            Return m_sDropDownSize
        End Get
        Set(ByVal value As Size)
            m_sDropDownSize = value
            m_pDropDown.Size = value
            If m_pDropDown.Items.Count > 0 Then m_pDropDown.Items(0).Size = value
        End Set
    End Property

    ''' <summary>
    ''' The chosen node (or any object); the combo shows its text.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return m_oValue
        End Get
        Set(ByVal value As Object)
            m_oValue = value
            Me.Items.Clear()
            If value Is Nothing Then Return
            If TypeOf value Is TreeNode Then
                Me.Items.Add(CType(value, TreeNode).Text)
            Else
                Me.Items.Add(value.ToString)
            End If
            Me.SelectedIndex = 0
        End Set
    End Property

    Public Sub ToggleTreeView()
        If m_pTreeView Is Nothing Then Return
        If m_pTreeView.Visible Then
            m_pDropDown.Close()
            m_pTreeView.Visible = False
        Else
            m_pTreeView.Visible = True
            m_pDropDown.Show(Me, New Point(0, Me.Height))
            m_pTreeView.Focus()
        End If
    End Sub

    Protected Overrides Sub OnDropDown(ByVal e As EventArgs)
        MyBase.OnDropDown(e)
        Me.BeginInvoke(New MethodInvoker(AddressOf ToggleTreeView))
    End Sub
End Class
