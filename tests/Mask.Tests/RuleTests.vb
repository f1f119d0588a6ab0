''' <summary>Rules the record form rests on: which form a row opens, when a master transaction is
''' kept, which behaviours a form type accepts.</summary>
Public Class RuleTests

    Private Function Forms(ByVal more As String) As Welvoto.Topoforms.Engine.Binding.IDataReceiver
        Return Collection(Load("<forms " & Mask & "class_name=""Welvoto.Topoforms.Engine.Mask.FormClasses"" identifier=""forms"" forms_node=""f""><f>" & more & "</f></forms>"))
    End Function

    <Fact>
    Public Sub ARowOpensTheFormOfItsTable()
        ' A second form, "district", on table CHILD.
        Dim c = Forms(CityForm() & Form("district", "FormClass", "", Element("txtCode", "TextBox"), FieldBinder("txtCode", "CODE"), "CHILD"))
        Dim district = Ws.Dataset()("CHILD").Select("CID = 11")(0)
        ' Binding district 11 opens the CHILD form with Matte. The PARENT form stays hidden.
        c.BindData({district})
        Assert.Equal("Matte", Find(CType(Receiver("district"), FormClass), "txtCode").Text)
        Assert.False(CType(Receiver("city"), FormClass).Visible)
        c.UnbindData(Nothing, Welvoto.Topoforms.Engine.Binding.transactionAction.Rollback)
    End Sub

    <Fact>
    Public Sub WithoutMasterTransactionTheRowSavesInItsOwnTransaction()
        ' An empty attributes value drops start_master_transaction="true".
        Dim c = Forms(CityForm(attributes:=""))
        c.BindData({City(3)})
        Dim form = CType(Receiver("city"), FormClass)
        Find(form, "txtName").Text = "Aarau AG"
        form.UpdateRow(False)
        Assert.Equal("Aarau AG", City(3)("NAME"))
        ' The log holds only the save's own transaction.
        Assert.Equal("BC", ConnectedTable.Connection.Log)   ' no master transaction opened or reopened
        c.UnbindData(Nothing, Welvoto.Topoforms.Engine.Binding.transactionAction.Rollback)
    End Sub

    <Fact>
    Public Sub ASimpleFormRefusesToSelectAParent()
        Forms(CityForm())
        ' "SelectParent" is refused by a plain FormClass. ThrowsAny accepts any exception type, so
        ' only the message is checked.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() CType(Receiver("city"), FormClass).BindData({City(1)}, "SelectParent"))
        Assert.Equal("Ce formulaire n'est pas un formulaire de type sélection.", ex.Message)
    End Sub
End Class
