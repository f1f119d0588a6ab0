Imports Welvoto.Topoforms.Engine.Binding

''' <summary>The ESRI advanced finder: criteria of the search group with their operator lists,
''' dates written in the layer workspace's syntax.</summary>
Public Class AdvancedFinderTests
    Private Shared Function AdvancedForm() As String
        ' A name box, a date picker with a check box, an operator list linked to that picker, and
        ' the search controls; the binders register the name and the date as "query.txtName" and
        ' "query.dtpDay".
        Return Form("query", EMask, "Welvoto.Topoforms.Engine.ESRI.Mask.AdvancedFinderFormClass", Names,
            Element("txtName", "TextBox", "<Top value=""12""/>") & Element("dtpDay", "DateTimePicker", "<Top value=""12""/><Left value=""110""/><ShowCheckBox value=""True""/>") &
            Element("cboDay", "ComboBoxOperator", "<Top value=""12""/><Left value=""320""/><Width value=""50""/>") & SearchControls(),
            FieldBinder("txtName", "NAME", form:="query") & FieldBinder("dtpDay", "DAY", "Value", "query") & ControlBinder("cboDay", "<control linked_control=""dtpDay""/>") & RowList("lvwFound"))
    End Function

    <Fact>
    Public Sub AdvancedFinderSearchesByNameAndDate()
        Load(AdvancedForm())
        Dim query = CType(Receiver("query"), Form)
        ' Binding no rows opens the form empty.
        CType(query, IDataReceiver).BindData(Nothing, "")
        Dim day = CType(Find(query, "dtpDay"), DateTimePicker)
        day.Value = New Date(2021, 1, 1)
        ' With the box checked and ">=", the date 2021-01-01 keeps Beta Sud (2021-06-01) and Gamma
        ' Nord (2022-03-10) and drops Alpha Nord (2020-01-15).
        day.Checked = True
        CType(Find(query, "cboDay"), ComboBox).SelectedItem = ">="
        CType(Find(query, "btnFind"), Button).PerformClick()
        Assert.Equal("Beta Sud,Gamma Nord", Listed(Find(query, "lvwFound")))

        ' The name criterion is added to the date criterion; "nord" in lower case still keeps
        ' Gamma Nord, so the match ignores case.
        Find(query, "txtName").Text = "nord"
        CType(Find(query, "btnFind"), Button).PerformClick()
        Assert.Equal("Gamma Nord", Listed(Find(query, "lvwFound")))

        ' No message was shown to the user during either search.
        Assert.Empty(User.Shown)
        query.Close()
    End Sub
End Class
