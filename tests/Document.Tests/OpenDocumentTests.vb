''' <summary>Document and help buttons: the file named in a row (under App.DocumentPath) or the thematic's
''' help file is handed to the desktop's opener; a document picked in the dialog is stored relative.</summary>
Public Class OpenDocumentTests
    <Fact>
    Public Sub OpensTheRowsDocumentAndReportsAMissingColumnOrFile()
        Dim user As New Answers
        Dim host = NewHost(user)
        ' Row 1's FILE is "a.txt", which is resolved against App.DocumentPath, the docs folder
        ' under Root.
        File.WriteAllText(Path.Combine(Root, "docs", "a.txt"), "a")
        Dim btn = Bound(host, New C.DocumentButton With {.Behaviour = C.DocumentButton.BehaviourType.OpenDocument, .DocumentNameColumn = "NAME", .DocumentPathColumn = "FILE"}, Rows(host, "ID = 1"))
        ' The full path under the docs folder is what the opener receives.
        Assert.Equal(Path.Combine(Root, "docs", "a.txt"), Opened(AddressOf btn.Click))

        File.Delete(Path.Combine(Root, "docs", "a.txt"))
        ' The file is gone, so the click shows ERR_OPEN_DOCUMENT with the full path in place of %0
        ' instead of opening anything.
        btn.Click()
        Assert.StartsWith(ControlRes("ERR_OPEN_DOCUMENT").Replace("%0", Path.Combine(Root, "docs", "a.txt")), user.Shown.Last())
        ' With no name column set, the click is refused with ERR_DOCCOLUMN_EMPTY.
        btn.DocumentNameColumn = ""
        btn.Click()
        Assert.StartsWith(ControlRes("ERR_DOCCOLUMN_EMPTY"), user.Shown.Last())
    End Sub

    <Fact>
    Public Sub OpensTheThematicsHelpFile()
        Dim host = NewHost(New Answers)
        File.WriteAllText(Path.Combine(Root, "Thematics/T/Aide/aide.txt"), "aide")
        ' DocumentName is looked up in the thematic's Aide folder.
        Dim btn = Bound(host, New C.DocumentAideButton With {.Behaviour = C.DocumentAideButton.BehaviourType.OpenDocument, .DocumentName = "aide.txt"}, Rows(host))
        Assert.Equal(Path.Combine(Root, "Thematics/T/Aide/aide.txt"), Opened(AddressOf btn.Click))
    End Sub

    <Fact>
    Public Sub SelectedDocumentIsStoredRelativeToTheDocumentPath()
        Dim host = NewHost(New Answers)
        Directory.CreateDirectory(Path.Combine(Root, "docs", "plans"))
        Dim picked As String = Path.Combine(Root, "docs", "plans", "b.pdf")
        File.WriteAllText(picked, "b")
        Dim row = Rows(host, "ID = 2")(0)
        ' SelectDocument makes the click show a file dialog for the single bound row.
        Dim btn = Bound(host, New C.DocumentButton With {.Behaviour = C.DocumentButton.BehaviourType.SelectDocument, .DocumentNameColumn = "NAME", .DocumentPathColumn = "FILE"}, {row})
        ' The user at the file dialog types the file's name and confirms.
        Using t As New Timer With {.Interval = 300}
            ' While the modal dialog runs its message loop, each tick looks for visible forms with
            ' an AcceptButton, types the full path into the first editable combo box and confirms.
            ' This lets the blocking Click below return.
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.AcceptButton IsNot Nothing).ToArray()
                                       ' First throws if the form has no editable combo box.
                                       Dim box = Descendants(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                                       box.Text = picked
                                       f.AcceptButton.PerformClick()
                                   Next
                               End Sub
            t.Start()
            btn.Click()
        End Using
        ' FILE is stored relative to App.DocumentPath with forward slashes, and NAME takes the
        ' bare file name.
        Assert.Equal("plans/b.pdf", row("FILE"))
        Assert.Equal("b.pdf", row("NAME"))
    End Sub

    ''' <summary>
    ''' Walks the control tree depth first, yielding each child before its own descendants.
    ''' </summary>
    Private Shared Iterator Function Descendants(ByVal c As System.Windows.Forms.Control) As IEnumerable(Of System.Windows.Forms.Control)
        For Each child As System.Windows.Forms.Control In c.Controls
            Yield child
            For Each d In Descendants(child)
                Yield d
            Next
        Next
    End Function
End Class
