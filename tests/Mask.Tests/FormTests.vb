Imports System.IO

''' <summary>The record form, built from XML on in-memory tables, and its collections.</summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' The collection last opened. Dispose unbinds it with Rollback so the next test starts without
    ''' this test's changes.
    ''' </summary>
    Private m_forms As Welvoto.Topoforms.Engine.Binding.IDataReceiver

    ''' <summary>
    ''' Loads a fresh configuration with the city form, sets App.ParentForm before binding, and
    ''' binds the city with the given ID.
    ''' </summary>
    Private Function Open(ByVal id As Integer, Optional ByVal parent As Form = Nothing) As FormClass
        m_forms = Collection(Load("<forms " & Mask & "class_name=""Welvoto.Topoforms.Engine.Mask.FormClasses"" identifier=""forms"" forms_node=""f""><f>" & CityForm() & "</f></forms>"))
        App.ParentForm = parent
        m_forms.BindData({City(id)})
        Return CType(Receiver("city"), FormClass)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_forms IsNot Nothing Then m_forms.UnbindData(Nothing, Welvoto.Topoforms.Engine.Binding.transactionAction.Rollback)
    End Sub

    <Fact>
    Public Sub OpenEditSaveAndUndo()
        Dim form = Open(1)
        Assert.True(form.Visible)
        Assert.Equal("Bern", Find(form, "txtName").Text)
        Find(form, "txtName").Text = "Berne"
        ' UndoRow discards the typed name before anything is saved.
        form.UndoRow()
        Assert.Equal("Bern", Find(form, "txtName").Text)
        Find(form, "txtName").Text = "Berne"
        form.UpdateRow(False)
        Assert.Equal("Berne", City(1)("NAME"))
        Assert.Equal("BCB", ConnectedTable.Connection.Log)   ' master transaction committed and opened again
    End Sub

    <Fact>
    Public Sub AddCopyDeleteAndRefresh()
        Dim form = Open(1)
        Dim table = Ws.Dataset()("PARENT")
        ' AddRow adds a fourth PARENT row with a null ID. The test gives it ID 4 before copying
        ' into it.
        form.AddRow()
        Assert.Equal(4, table.Select().Length)
        table.Select("ID IS NULL")(0)("ID") = 4
        ' CopyRow fills the new row from Aarau, so two rows are named Aarau.
        form.CopyRow(City(3))
        Assert.Equal("Aarau", Find(form, "txtName").Text)
        Assert.Equal(2, table.Select("NAME = 'Aarau'").Length)
        form.RefreshRow()
        Assert.Equal("Bern", Find(form, "txtName").Text)
        ' Deleting Bern also removes its districts 10 and 11, whose PID is 1.
        form.DeleteRow(False)
        Assert.Empty(table.Select("ID = 1"))
        Assert.Empty(Ws.Dataset()("CHILD").Select("PID = 1"))
    End Sub

    <Fact>
    Public Sub ADeleteTheDatabaseRefusesTellsOfTheLinkedRows()
        Dim form = Open(3)
        ' The shared flag makes ConnectedTable throw its constraint error. The form reports it as
        ' an AppException with the message below.
        ConnectedTable.RefuseDelete = True
        Try
            Dim ex = Assert.Throws(Of Welvoto.Topoforms.Engine.API.AppException)(Sub() form.DeleteRow(False))
            Assert.Equal("Impossible de supprimer cet enregistrement : d'autres enregistrements y sont liés.", ex.Message)
        Finally
            ConnectedTable.RefuseDelete = False
        End Try
    End Sub

    <Fact>
    Public Sub EnterSavesAndClosesEscapeUndoesAndCloses()
        Dim form = Open(2)
        ' btnOK, whose Behaviour is OK, becomes the form's AcceptButton.
        Assert.Equal("btnOK", CType(form.AcceptButton, System.Windows.Forms.Control).Name)
        Find(form, "txtCode").Text = "XX"
        App.CurrentDataChangedState = True
        form.AcceptButton.PerformClick()
        Assert.False(form.Visible)
        Assert.Equal("XX", City(2)("CODE"))
        ' Binding city 2 again shows the hidden form for the Cancel round.
        m_forms.BindData({City(2)})
        Find(form, "txtCode").Text = "YY"
        App.CurrentDataChangedState = True
        form.CancelButton.PerformClick()
        Assert.False(form.Visible)
        ' Cancel leaves the CODE saved by OK and discards "YY".
        Assert.Equal("XX", City(2)("CODE"))
        Assert.EndsWith("R", ConnectedTable.Connection.Log)
    End Sub

    <Fact>
    Public Sub WindowPositionIsSavedAndRestored()
        Dim form = Open(1)
        ' The location is set before hiding. The next Open loads a new form whose location is
        ' expected to match, even though it has an owner at a different position.
        form.Location = New Drawing.Point(123, 77)
        form.Hide()
        Using owner As New Form With {.StartPosition = FormStartPosition.Manual, .Bounds = New Drawing.Rectangle(400, 300, 400, 300)}
            owner.Show()
            Assert.Equal(New Drawing.Point(123, 77), Open(2, owner).Location)   ' the next opening, a new form, as a child form
        End Using
    End Sub

    ''' <summary>The form used modelessly, then shown modally (as a caller reusing it does) answers,
    ''' and the forms open beside it answer again once it hides.</summary>
    <Fact>
    Public Sub AFormShownModallyAfterAModelessUseIsEnabledAndLeavesTheOthersEnabled()
        Dim form = Open(1)
        ' First use is modeless: Cancel only hides the form.
        form.CancelButton.PerformClick()
        Dim other As New Form
        other.Show()
        Dim enabled As Boolean
        ' A Windows Forms timer ticks on the UI thread while the modal BindData call below is
        ' running. It records whether the modal form is enabled, then hides the form, which ends
        ' the modal call.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   enabled = form.Enabled
                                   form.Hide()
                               End Sub
        timer.Start()
        form.OpenModal = True
        m_forms.BindData({City(2)})
        ' The result can only be read after BindData returns, so the form had to be enabled while
        ' shown modally, and the other form is enabled again once it hides.
        Assert.True(enabled)
        Assert.True(other.Enabled)
        other.Close()
    End Sub

    <Fact>
    Public Sub SeveralRowsWithoutNavigatorAreRefused()
        Open(1)
        Dim form = CType(Receiver("city"), FormClass)
        ' The city form has no navigator, so binding two rows fails.
        Dim ex = Assert.Throws(Of Welvoto.Topoforms.Engine.API.AppException)(Sub() form.BindData({City(2), City(3)}))
        Assert.Equal("Plusieurs enregistrements sont sélectionnés mais aucun navigateur n'est défini pour ce formulaire.", ex.Message)
    End Sub

    <Fact>
    Public Sub FormsOfTheFolderAndOfTheDataModelJoinTheCollection()
        Dim cfg As String = "<root><forms_node_holder forms_node=""f""/></root>"
        ' *_cfg.xml beside the main file: its own forms_node (here with a form on the same table)
        Dim element = Load("<forms " & Mask & "class_name=""Welvoto.Topoforms.Engine.Mask.FormClassesDirectory"" identifier=""dir"" forms_node=""f""><f>" & CityForm("main") & "</f></forms>",
            "more_cfg.xml", "<root forms_node=""f""><d/><f>" & CityForm("extra") & "</f></root>")
        ' The directory collection is a Hashtable keyed by row class name, holding an ArrayList of
        ' forms: main.xml's form first, then the one from more_cfg.xml.
        Dim dir = CType(Collection(element), Hashtable)
        Dim forms = CType(dir("Welvoto.Topoforms.Engine.Data.Row"), ArrayList)
        Assert.Equal({"main", "extra"}, forms.Cast(Of FormClass)().Select(Function(f) f.Identifier).ToArray())
        Assert.Same(forms(1), Receiver("extra"))

        ' forms declared in the data model: each table's forms_node, active sub-datasets first
        Dim dbm As New FormClassesInDbm
        ' The active sub-dataset "on" and the table PARENT each hold a form. The inactive
        ' sub-dataset "off" holds one too, and the expected list leaves it out.
        Dim model As String = "<model forms_node=""m""><m dataset_node=""ds""><ds tables_node=""t"" subdatasets_node=""s""><s><on active=""true"" tables_node=""t""><t><X forms_node=""f""><f>" & CityForm("sub") & "</f></X></t></on>" &
            "<off active=""false"" tables_node=""t""><t><X forms_node=""f""><f>" & CityForm("off") & "</f></X></t></off></s><t><PARENT forms_node=""f""><f>" & CityForm("model") & "</f></PARENT></t></ds></m></model>"
        element = Load(model)
        dbm.Create(New HostForm With {.Ws = Ws, .Name = "host"}, element)
        forms = CType(dbm("Welvoto.Topoforms.Engine.Data.Row"), ArrayList)
        Assert.Equal({"sub", "model"}, forms.Cast(Of FormClass)().Select(Function(f) f.Identifier).ToArray())
        dbm.BindData({City(3)})
        ' Binding Aarau fills the first form, the one from the active sub-dataset.
        Assert.Equal("Aarau", Find(CType(forms(0), FormClass), "txtName").Text)
        dbm.UnbindData(Nothing, Welvoto.Topoforms.Engine.Binding.transactionAction.Rollback)
    End Sub
End Class
