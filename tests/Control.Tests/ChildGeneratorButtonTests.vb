''' <summary>The child generator button: the number in the code column is how many CHILD rows the
''' PARENT row must have; missing ones are created (numbered), extra ones deleted after a question.</summary>
Public Class ChildGeneratorButtonTests
    Private Shared Function Generator(ByVal host As HostForm, ByVal row As IRow) As C.ChildGeneratorButton
        Dim btn As New C.ChildGeneratorButton With {.Name = "btnGen" & host.Controls.Count, .Level1_RelationName = "PC", .Level1_ParentColumnName = "ID",
            .Level1_ChildColumnName = "PID", .Level1_ChildIncrementColumnName = "CODE", .Level1_DeleteMessage = "Supprimer ?",
            .Level2_RelationName = "", .CodeColumnName = "FLAG", .CodeSeparator = "-", .Level1_CodeIndex = 0}
        BindControl(host, btn, "<control/>").BindData({row})
        Return btn
    End Function

    Private Shared Function Codes(ByVal row As IRow) As String
        Return String.Join(",", row.GetChildRows("PC").Select(Function(r) CStr(r("CODE"))).OrderBy(Function(s) s))
    End Function

    <Fact>
    Public Sub GeneratesTheMissingChildrenNumberedAndDeletesExtraOnesWhenTheUserAgrees()
        Dim host = NewHost()
        Dim user As New Answers With {.Answer = DialogResult.Yes}
        App.InfoMsgBox = user
        Dim p2 = Rows(host, "PARENT", "ID = 2")(0)
        p2("FLAG") = "3-1"
        Generator(host, p2).Click()
        Assert.Equal("1,2,3", Codes(p2))

        Dim p1 = Rows(host, "PARENT", "ID = 1")(0)         ' has A and B
        p1("FLAG") = "3"
        Generator(host, p1).Click()
        Assert.Equal("3,A,B", Codes(p1))
        p1("FLAG") = "1"                                 ' fewer: asks first, No keeps them
        user.Answer = DialogResult.No
        Generator(host, p1).Click()
        Assert.Equal(3, p1.GetChildRows("PC").Length)
        Assert.StartsWith("Supprimer ?", user.Shown.Last())
        user.Answer = DialogResult.Yes                   ' Oui deletes the last ones
        Generator(host, p1).Click()
        Assert.Equal("A", Codes(p1))
        Assert.StartsWith("Supprimer ?", user.Shown.Last())
    End Sub

    ''' <summary>Configured with the first level alone (no second level, numbering column or delete
    ''' question): the children are generated or deleted, and the info message follows.</summary>
    <Fact>
    Public Sub GeneratesWithTheFirstLevelAloneAndShowsTheInfoMessage()
        Dim host = NewHost()
        Dim user As New Answers
        App.InfoMsgBox = user
        Dim p2 = Rows(host, "PARENT", "ID = 2")(0)
        Dim btn As New C.ChildGeneratorButton With {.Name = "btnGen", .Level1_RelationName = "PC", .Level1_ParentColumnName = "ID",
            .Level1_ChildColumnName = "PID", .CodeColumnName = "FLAG", .CodeSeparator = "-", .InfoMessage = "Fait"}
        BindControl(host, btn, "<control/>").BindData({p2})
        p2("FLAG") = "2"
        btn.Click()
        Assert.Equal(2, p2.GetChildRows("PC").Length)
        p2("FLAG") = "1"                                 ' fewer, and no question configured
        btn.Click()
        Assert.Equal(1, p2.GetChildRows("PC").Length)
        Assert.Equal({"Fait", "Fait"}, user.Shown)
    End Sub
End Class
