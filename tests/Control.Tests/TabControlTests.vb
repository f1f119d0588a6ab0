Imports System.Drawing

''' <summary>The tab control: pages hidden and shown again at their place, and the title of a page
''' whose list is empty drawn in red.</summary>
Public Class TabControlTests
    Private Shared Function NewTabs(ByVal host As HostForm) As C.TabControl
        ' The width of 300 matches the 300-pixel bitmap that the drawing test draws into.
        Dim tabs As New C.TabControl With {.Name = "tabs", .Width = 300}
        For Each name As String In {"General", "Children", "Notes"}
            Dim page As New C.TabPage With {.Name = name, .Text = name}
            ' Each page holds one list view named "lst" plus the page name. The empty-list check
            ' reads the page's first control.
            page.Controls.Add(New C.ListView.ListView With {.Name = "lst" & name})
            tabs.TabPages.Add(page)
        Next
        host.Controls.Add(tabs)                           ' containers are placed by the form, not bound
        Return tabs
    End Function

    <Fact>
    Public Sub HiddenPagesLeaveTheTabsAndComeBackInPlace()
        Dim host = NewHost()
        Dim tabs = NewTabs(host)
        Dim children = CType(tabs.TabPages(1), C.TabPage)
        ' Hiding the page is expected to take it out of TabPages. Showing it again must put it
        ' back at index 1, between General and Notes.
        children.Visible = False
        Assert.Equal({"General", "Notes"}, tabs.TabPages.Cast(Of System.Windows.Forms.TabPage)().Select(Function(p) p.Text).ToArray())
        Assert.True(tabs.tabControlShow)
        children.Visible = True
        Assert.Equal({"General", "Children", "Notes"}, tabs.TabPages.Cast(Of System.Windows.Forms.TabPage)().Select(Function(p) p.Text).ToArray())
    End Sub

    <Fact>
    Public Sub TitleOfAPageWithAnEmptyListIsRed()
        Dim host = NewHost()
        Dim tabs = NewTabs(host)
        ' Only the Children list gets an item, so the General and Notes lists stay empty.
        CType(tabs.TabPages(1).Controls(0), System.Windows.Forms.ListView).Items.Add("x")
        host.Show()
        ' Draws the tab title at the given index through OnDrawItem onto a white 300 by 40 bitmap.
        ' It then scans every pixel for a clearly red one, meaning R above 200 with G and B below
        ' 60.
        Dim red = Function(index As Integer) As Boolean
                      Using bmp As New Bitmap(300, 40), g = Graphics.FromImage(bmp)
                          g.Clear(Color.White)
                          Raise(tabs, "OnDrawItem", New DrawItemEventArgs(g, tabs.Font, New Rectangle(0, 0, 300, 40), index, DrawItemState.None))
                          For x = 0 To 299
                              For y = 0 To 39
                                  Dim p = bmp.GetPixel(x, y)
                                  If p.R > 200 AndAlso p.G < 60 AndAlso p.B < 60 Then Return True
                              Next
                          Next
                      End Using
                      Return False
                  End Function
        ' Index 0, General, has an empty list and is expected to be drawn red. Index 1, Children,
        ' has one item and is not.
        Assert.True(red(0))
        Assert.False(red(1))
        host.Close()
    End Sub
End Class
