Imports ArcMapHost

''' <summary>The thematic's inventory buttons (009 Control.InventaireButton) on the intervention form.</summary>
Public Class InventaireTests
    Private Const Toolbar As Integer = 3

    ''' <summary>
    ''' Shadows Host.Prepare in this class: after the actor, manager and category are chosen and
    ''' editing is started, it also selects UG 1 on the map, the UG these tests plan on.
    ''' </summary>
    Private Shared Sub Prepare(ByVal h As MapHost, ByVal category As String)
        Host.Prepare(h, category)
        SelectFeatures(h, "UG", "ID_UG = 1")
    End Sub

    ''' <summary>ValiderIntervention refuses an intervention without its start date (a required field).</summary>
    <Fact>
    Public Sub ValiderInterventionRefusesAnEmptyRequiredField()
        Dim h As MapHost = StartHost()
        Try
            Prepare(h, "Taille")
            Dim stillOpen As Boolean
            Dim messages = Answering("Intervention", Sub(f)
                                                         CType(Find(f, "btnValider"), Button).PerformClick()
                                                         stillOpen = f.Visible
                                                         ' Cancel closes the modal form once its state has
                                                         ' been read, so the toolbar click in Answering's
                                                         ' body can return.
                                                         CType(Find(f, "btnCancel"), Button).PerformClick()
                                                     End Sub, Sub() Click(h, Toolbar, 1))
            Assert.True(stillOpen)
            ' Answering collects the text of each message box it closes, and only the
            ' required-field refusal may appear.
            Assert.Equal(1, messages.Count)
            Assert.Contains("Les paramètres obligatoires doivent être saisis", messages(0))
        Finally
            h.Editor.StopEditing(False)
            h.Close()
        End Try
    End Sub
End Class
