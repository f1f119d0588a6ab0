''' <summary>The finders: words and "quoted phrases" across the query columns, the advanced finder's
''' criteria with their operator lists and related-table groups.</summary>
Public Class FinderTests

    ''' <summary>
    ''' Builds a one-form collection whose FinderFormClass has txtFind as its only criteria box,
    ''' plus the shared search, clear, count and result controls; attributes chooses the query
    ''' columns, the row limit or the join. The form is fetched back by its identifier "finder" and
    ''' bound with no rows before any criteria are typed.
    ''' </summary>
    Private Function Finder(ByVal attributes As String) As FinderFormClass
        Dim f = Collection(Load("<forms " & Mask & "class_name=""Welvoto.Topoforms.Engine.Mask.FormClasses"" identifier=""forms"" forms_node=""f""><f>" &
            Form("finder", "FinderFormClass", Names & attributes, Element("txtFind", "TextBox") & ResultControls(), ResultList()) & "</f></forms>"))
        Dim finderForm = CType(Receiver("finder"), FinderFormClass)
        finderForm.BindData(Nothing)
        Return finderForm
    End Function

    ''' <summary>
    ''' Types the text into txtFind and clicks btnFind as a user would. It returns the found names
    ''' sorted and joined by commas, so an empty list gives "" and the order of the list does not
    ''' matter.
    ''' </summary>
    Private Function Search(ByVal finder As FinderFormClass, ByVal text As String) As String
        Find(finder, "txtFind").Text = text
        CType(Find(finder, "btnFind"), Button).PerformClick()
        Return Listed(Find(finder, "lvwFound"))
    End Function

    <Fact>
    Public Sub WordsAndQuotedPhrasesAcrossTheQueryColumns()
        Dim f = Finder("query_columns=""NAME,CODE""")
        ' Every word must match in NAME or CODE, case aside. Bern and Bern Bümpliz both contain
        ' "bern" and have CODE BE. Aarau has neither word.
        Assert.Equal("Bern,Bern Bümpliz", Search(f, "bern be"))
        Assert.Equal("Bern Bümpliz", Search(f, "be bümpliz"))
        ' A quoted phrase must match a whole value: "bern" in quotes finds Bern but not Bern
        ' Bümpliz, whose NAME only contains it.
        Assert.Equal("Bern", Search(f, """bern"""))
        Assert.Equal("Bern Bümpliz", Search(f, """bern bümpliz"" be"))
        ' Words combine with AND. No city has both "aarau" and "be", because Aarau's CODE is AG.
        Assert.Equal("", Search(f, "aarau be"))
        ' The label reports the count of the last search, here 0.
        Assert.Equal("Nombre d'entités trouvées: 0", Find(f, "lblFound").Text)
        f.UnbindData(Nothing, 0)
    End Sub

    <Fact>
    Public Sub RowLimitCountAndClear()
        Dim f = Finder("query_columns=""NAME"" max_row_retrieved=""1""")
        ' Two cities contain "bern", but max_row_retrieved="1" keeps the list and the count at
        ' one.
        Assert.Single(Search(f, "bern").Split(","c))
        Assert.Equal("Nombre d'entités trouvées: 1", Find(f, "lblFound").Text)
        ' Clear empties both the criteria box and the result list.
        CType(Find(f, "btnClear"), Button).PerformClick()
        Assert.Equal("", Find(f, "txtFind").Text)
        Assert.Equal("", Listed(Find(f, "lvwFound")))
        f.UnbindData(Nothing, 0)
    End Sub

    <Fact>
    Public Sub JoinSearchesTheRelatedTable()
        Dim f = Finder("query_join=""CHILD.CODE""")
        ' "matte" is only the CODE of district 11, whose PID is 1, so the join over CHILD.CODE
        ' finds its parent, Bern.
        Assert.Equal("Bern", Search(f, "matte"))
        f.UnbindData(Nothing, 0)
    End Sub

    ''' <summary>
    ''' Builds an AdvancedFinderFormClass whose criteria binders are named "adv.&lt;control&gt;":
    ''' txtName for NAME, txtPop for POP with the operator combo cboPop, and panel pnlChild whose
    ''' txtChild searches CHILD.CODE through relation PC. With secondGroup, a second panel pnlChild2
    ''' holding txtChild2 is added as a further related group.
    ''' </summary>
    Private Function Advanced(Optional ByVal secondGroup As Boolean = False) As AdvancedFinderFormClass
        ' XML for the BindedControl that ControlBinder creates as cboPop; linked_control ties the
        ' chosen operator to the txtPop criterion.
        Dim op As String = "<control filled_for_string=""false"" linked_control=""txtPop""/>"
        Dim group As String = Element("txtName", "TextBox", "<Left value=""110""/>") & Element("txtPop", "TextBox", "<Top value=""130""/>") & Element("cboPop", "ComboBoxOperator", "<Top value=""130""/><Left value=""110""/>") &
            Element("pnlChild", "Panel", "<Top value=""160""/><Height value=""30""/>", Element("txtChild", "TextBox")) &
            If(secondGroup, Element("pnlChild2", "Panel", "<Top value=""190""/><Height value=""30""/>", Element("txtChild2", "TextBox")), "")
        ' Binding class for the panel: a RequestRow holding a RelationInterpretor over relation PC
        ' in the child direction, so the panel's criteria apply to the CHILD rows of each PARENT.
        Dim related As String = "<r assembly_name=""WelvotoTopoformsEngineBinding"" class_name=""Welvoto.Topoforms.Engine.Binding.Class.RequestRow"" request_row_node=""rq""><rq assembly_name=""WelvotoTopoformsEngineData"" class_name=""Welvoto.Topoforms.Engine.Tool.RelationInterpretor"" relation_name=""PC"" direction=""child""/></r>"
        Dim pnl As String = "<pnlChild name=""pnlChild"" identifier=""adv.pnlChild"" default=""#/root/d/binder"" binding_classes_node=""c""><c default=""#/root/d/list"">" & related & "</c></pnlChild>"
        ' The right side is built from pnl before the assignment. pnl therefore becomes the first
        ' panel's binder, then txtChild2's field binder, then a copy of the first binder with
        ' every "pnlChild" renamed to "pnlChild2".
        If secondGroup Then pnl &= FieldBinder("txtChild2", "CODE", "adv") & pnl.Replace("pnlChild", "pnlChild2")
        ' binderCollection:="receivers" gathers this form's control binders in the receivers entry
        ' of the defaults instead of the default hash entry.
        Collection(Load("<forms " & Mask & "class_name=""Welvoto.Topoforms.Engine.Mask.FormClasses"" identifier=""forms"" forms_node=""f""><f>" &
            Form("adv", "AdvancedFinderFormClass", Names, group & ResultControls(),
                 FieldBinder("txtName", "NAME", "adv") & FieldBinder("txtPop", "POP", "adv") & ControlBinder("cboPop", op) & FieldBinder("txtChild", "CODE", "adv") & pnl & ResultList(), binderCollection:="receivers") & "</f></forms>"))
        Dim adv = CType(Receiver("adv"), AdvancedFinderFormClass)
        adv.BindData(Nothing)
        Return adv
    End Function

    <Fact>
    Public Sub AdvancedCriteriaWithOperatorsRelatedTableAndClear()
        Dim f = Advanced()
        Dim run = Function() As String
                      CType(Find(f, "btnFind"), Button).PerformClick()
                      Return Listed(Find(f, "lvwFound"))
                  End Function
        ' "ern" matches inside both Bern names but not inside Aarau.
        Find(f, "txtName").Text = "ern"
        Assert.Equal("Bern,Bern Bümpliz", run())
        Find(f, "txtPop").Text = "100000"
        ' With "<", POP 100000 drops Bern (130000) and keeps Bern Bümpliz (20000).
        CType(Find(f, "cboPop"), ComboBox).SelectedItem = "<"
        Assert.Equal("Bern Bümpliz", run())
        CType(Find(f, "cboPop"), ComboBox).SelectedItem = ">="
        ' With ">=", only Bern passes the population test, and it is also the city with a district
        ' named Matte.
        Find(f, "txtChild").Text = "matte"
        Assert.Equal("Bern", run())
        ' Filter adds a condition to the criteria: Bern's CODE is BE, so nothing is left.
        f.Filter = "CODE = 'AG'"
        Assert.Equal("", run())
        ' Clear empties all three criteria boxes but leaves Filter in place, so the next search
        ' lists only Aarau, the AG city.
        CType(Find(f, "btnClear"), Button).PerformClick()
        Assert.Equal("", Find(f, "txtName").Text & Find(f, "txtPop").Text & Find(f, "txtChild").Text)
        Assert.Equal("Aarau", run())
        f.UnbindData(Nothing, 0)
    End Sub

    <Fact>
    Public Sub ARelatedCriterionThatMatchesNothingFindsNothingBesideAGroupThatMatches()
        Dim f = Advanced(secondGroup:=True)
        ' Only the second group matches, through Bern's district Matte. The first group's
        ' "nowhere" matches no district, and the expected empty list shows that the groups must
        ' all match.
        Find(f, "txtChild").Text = "nowhere"
        Find(f, "txtChild2").Text = "matte"
        CType(Find(f, "btnFind"), Button).PerformClick()
        Assert.Equal("", Listed(Find(f, "lvwFound")))
        f.UnbindData(Nothing, 0)
    End Sub
End Class
