Imports ESRI.ArcGIS.Geodatabase
Imports Welvoto.Topoforms

''' <summary>The inventory buttons of the UG form (lsvArbre, AttachArbre, DetachArbre, SetValueFromMap)
''' and of the tree form (ValiderArbre), on UG 1 "98 98 - 122 102" holding trees 1-3.</summary>
Public Class InventaireArbreTests
    ''' <summary>The UG form of UG 1, opened with the identify tool.</summary>
    Private Shared Function UGForm(ByVal s As Session) As Form
        ' Making the identify tool current and clicking 105, 100, inside UG 1 ("98 98 - 122 102"),
        ' opens that UG's form. The extension exposes the form as SelectedForm, and it is cast to
        ' a WinForms Form so its controls can be found by name.
        s.Host.MxApp.CurrentTool = s.Item("IdentifyToolExtended")
        s.ClickMap(105, 100)
        Return CType(CType(s.Host.Extension, ExtensionJALTERIA.Extension).SelectedForm, Form)
    End Function

    Private Shared Sub Press(ByVal f As Form, ByVal name As String)
        ' Find searches child controls recursively. Indexing (0) throws when no control has that
        ' name, so a renamed button stops the test here instead of passing silently.
        CType(f.Controls.Find(name, True)(0), Button).PerformClick()
    End Sub

    ''' <summary>Clicks the button, then picks the map at x, y with the tool it made current.</summary>
    Private Shared Sub Pick(ByVal s As Session, ByVal f As Form, ByVal button As String, ByVal x As Double, ByVal y As Double)
        Press(f, button)
        s.ClickMap(x, y)
    End Sub

    Private Shared Function Link(ByVal s As Session, ByVal tree As Integer) As IRow
        ' Single throws unless exactly one UG_ARBRE row links UG 1 to the tree. Every later read
        ' through Link therefore also checks that no duplicate link was written.
        Return s.Rows("UG_ARBRE", "ID_UG = 1 AND ID_ARBRE = " & tree).Single()
    End Function

    <Fact>
    Public Sub AttachArbreLinksThePickedTreeToTheUG()
        Using s As New Session
            Dim edit As IWorkspaceEdit = CType(s.Host.Workspace, IWorkspaceEdit)
            ' The link of tree 3 is deleted inside an edit operation before the form opens. Tree 3
            ' then lies inside the UG but has no link, which is the case AttachArbre must accept.
            edit.StartEditOperation()
            Link(s, 3).Delete()
            edit.StopEditOperation()
            Dim f As Form = UGForm(s)
            ' 120, 100 is where tree 3 lies within UG 1. The new link is only checked after OK,
            ' with today's start date and CREE at 1.
            Pick(s, f, "btnAttachArbre", 120, 100)
            Press(f, "btnOK")
            Assert.Empty(s.Shown)
            Assert.Equal(Date.Today, Session.Value(Link(s, 3), "DT_DEBUT_ATTACHEMENT"))
            Assert.Equal(1, Session.Value(Link(s, 3), "CREE"))
        End Using
    End Sub

    <Fact>
    Public Sub AttachArbreRefusesATreeOutsideTheUGOrAlreadyInIt()
        Using s As New Session
            Dim f As Form = UGForm(s)
            ' The first pick at 100, 130 hits tree 4, outside the UG, and the second at 100, 100
            ' hits a tree already linked. The two messages must come in that order, and the list
            ' must keep its three trees.
            Pick(s, f, "btnAttachArbre", 100, 130)
            Pick(s, f, "btnAttachArbre", 100, 100)
            Assert.Equal({"L'arbre sélectionné n'est pas contenu dans le périmètre de l'UG.", "L'arbre sélectionné est déjà présent dans l'UG."}, s.Shown)
            Assert.Equal(3, CType(f.Controls.Find("lsvArbre", True)(0), ListView).Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DetachArbreTogglesTheEndOfTheSelectedLinks()
        Using s As New Session
            Dim edit As IWorkspaceEdit = CType(s.Host.Workspace, IWorkspaceEdit)
            edit.StartEditOperation()
            Dim closed As IRow = Link(s, 2)
            ' Giving tree 2's link an end date closes it, so the two selected links start in
            ' opposite states and the toggle is checked both ways.
            closed.Value(closed.Fields.FindField("DT_FIN_ATTACHEMENT")) = New Date(2020, 1, 1)
            closed.Store()
            edit.StopEditOperation()
            Dim f As Form = UGForm(s)
            Dim list As ListView = CType(f.Controls.Find("lsvArbre", True)(0), ListView)
            ' Clearing first keeps any item the form selected on opening out of the detach. Items
            ' 0 and 1 are expected to be trees 1 and 2.
            list.SelectedItems.Clear()
            list.Items(0).Selected = True
            list.Items(1).Selected = True
            Press(f, "btnDetachArbre")
            Press(f, "btnOK")
            Assert.Empty(s.Shown)
            ' The open link of tree 1 is closed with today's date, while the closed link of tree 2
            ' has its end date cleared to DBNull.
            Assert.Equal(Date.Today, Session.Value(Link(s, 1), "DT_FIN_ATTACHEMENT"))
            Assert.IsType(Of DBNull)(Session.Value(Link(s, 2), "DT_FIN_ATTACHEMENT"))
        End Using
    End Sub

    <Fact>
    Public Sub SetValueFromMapWritesThePickedTreeIntoTheUG()
        Using s As New Session
            Dim f As Form = UGForm(s)
            Pick(s, f, "btnArbreUG", 110, 100)
            ' The picked tree id is already in the text box before OK, but ID_ARBRE in the UG row
            ' is only checked after OK.
            Assert.Equal("2", f.Controls.Find("txtID_ARBRE", True)(0).Text)
            Press(f, "btnOK")
            Assert.Empty(s.Shown)
            Assert.Equal(2, Session.Value(s.Rows("UG", "ID_UG = 1").Single(), "ID_ARBRE"))
        End Using
    End Sub

    ''' <summary>The date of disappearance of a gone tree cleared: Valider stores no date and reactivates its UG.</summary>
    <Fact>
    Public Sub ValiderArbreReactivatesTheUGOfATreeNoLongerGone()
        Using s As New Session
            ' UGArbreCreer on tree 4 builds the UG whose status Valider will later change.
            s.SelectFeatures("ARBRE", 4)
            s.Click("UGArbreCreer")
            Dim edit As IWorkspaceEdit = CType(s.Host.Workspace, IWorkspaceEdit)
            edit.StartEditOperation()
            ' Both rows change in one edit operation. CObj makes the third tuple element Object,
            ' so a Date and an Integer fit one array type. The tree gets a date of disappearance
            ' and its UG 301, the state Valider must undo.
            For Each r In {(s.Rows("ARBRE", "ID_ARBRE = 4").Single(), "DT_DISPARITION", CObj(New Date(2026, 3, 1))), (s.Rows("UG", "ID_ARBRE = 4").Single(), "STATUT", CObj(301))}
                r.Item1.Value(r.Item1.Fields.FindField(r.Item2)) = r.Item3
                r.Item1.Store()
            Next
            edit.StopEditOperation()
            s.Host.MxApp.CurrentTool = s.Item("UGConsulter")
            ' UGConsulter at 100, 130 opens the form of tree 4, which is then found by its GUID
            ' through the extension.
            s.ClickMap(100, 130)
            Dim f As Form = CType(CType(s.Host.Extension, ExtensionJALTERIA.Extension).FormByGuid("{e1dc6765-6eb6-43b1-856b-eddd6d4ee4d3}"), Form)
            ' Emptying the text box clears the date of disappearance. Valider must then store
            ' DBNull and set the UG back to 300.
            f.Controls.Find("txtDT_DISPARITION", True)(0).Text = ""
            Press(f, "btnValiderArbre")
            Assert.IsType(Of DBNull)(Session.Value(s.Rows("ARBRE", "ID_ARBRE = 4").Single(), "DT_DISPARITION"))
            Assert.Equal(300, Session.Value(s.Rows("UG", "ID_ARBRE = 4").Single(), "STATUT"))
        End Using
    End Sub

    <Fact>
    Public Sub ValiderArbreRetiresTheUGOfAGoneTree()
        Using s As New Session
            s.SelectFeatures("ARBRE", 4)
            s.Click("UGArbreCreer")
            s.Host.MxApp.CurrentTool = s.Item("UGConsulter")
            s.ClickMap(100, 130)
            Dim f As Form = CType(CType(s.Host.Extension, ExtensionJALTERIA.Extension).FormByGuid("{e1dc6765-6eb6-43b1-856b-eddd6d4ee4d3}"), Form)
            ' The text uses day.month.year order and must be stored as the Date asserted below.
            f.Controls.Find("txtDT_DISPARITION", True)(0).Text = "01.03.2026"
            Press(f, "btnValiderArbre")
            ' A successful Valider hides the form.
            Assert.False(f.Visible)
            Assert.Equal(New Date(2026, 3, 1), Session.Value(s.Rows("ARBRE", "ID_ARBRE = 4").Single(), "DT_DISPARITION"))
            Dim ug As IRow = s.Rows("UG", "ID_ARBRE = 4").Single()
            Assert.Equal(301, Session.Value(ug, "STATUT"))
            ' .Date drops any time part, so only the day of deactivation is compared.
            Assert.Equal(Date.Today, CDate(Session.Value(ug, "DT_DESACTIVATION")).Date)
        End Using
    End Sub
End Class
