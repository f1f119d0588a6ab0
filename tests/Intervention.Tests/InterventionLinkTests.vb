Imports ArcMapHost
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>The intervention form opened non-modally (InterventionModifier): its UGs (lsvUG) and the
''' inventory buttons that link and unlink them, the map selection form and Valider.</summary>
Public Class InterventionLinkTests
    Private Const Toolbar As Integer = 3

    ''' <summary>A UG feature (ID_UG, manager) beside the shipped one, stored outside the edit session.</summary>
    Friend Shared Sub AddUG(ByVal h As MapHost, ByVal id As Integer, ByVal manager As String)
        Dim envelope As New EnvelopeClass
        envelope.PutCoords(100 + 30 * id, 98, 120 + 30 * id, 102)
        Dim shape As New PolygonClass
        CType(shape, ISegmentCollection).SetRectangle(envelope)
        Dim ug As IFeature = Layer(h, "UG").FeatureClass.CreateFeature()
        ug.Shape = shape
        For Each v In {("ID_UG", CObj(id)), ("NOM", manager & "_ALIGNEMENT_" & id), ("CODE_GESTIONNAIRE", manager), ("CODE_TY_UG", "ALIGNEMENT"), ("STATUT", 300)}
            ug.Value(ug.Fields.FindField(v.Item1)) = v.Item2
        Next
        ug.Store()
    End Sub

    Private Shared Function Value(ByVal row As IRow, ByVal field As String) As Object
        Return row.Value(row.Fields.FindField(field))
    End Function

    ''' <summary>With UG 2 (VILLE) and UG 3 (CANTON) beside UG 1: plans a pruning (Taille) on UG 1
    ''' from 1.3.2026, opens it through the finder, runs <paramref name="job"/> on the open form, then
    ''' <paramref name="check"/> with the messages shown.</summary>
    Private Shared Sub Run(ByVal job As Action(Of MapHost, Form), ByVal check As Action(Of MapHost, List(Of String)))
        Dim h As MapHost = StartHost()
        Try
            AddUG(h, 2, "VILLE")
            AddUG(h, 3, "CANTON")
            Prepare(h, "Taille")
            SelectFeatures(h, "UG", "ID_UG = 1")
            Answering("Intervention", AddressOf PlanAndOK, Sub() Click(h, Toolbar, 1))
            Dim messages = Modify(h, Sub(intervention) job(h, intervention))
            check(h, messages)
        Finally
            h.Editor.StopEditing(False)
            h.Close()
        End Try
    End Sub

    Private Shared Function Listed(ByVal f As Form) As String()
        Return CType(Find(f, "lsvUG"), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(s) s).ToArray()
    End Function

    ''' <summary>Picks a UG on the map while AttachUG waits for it.</summary>
    Private Shared Sub Pick(ByVal h As MapHost, ByVal f As Form, ByVal id As Integer)
        CType(Find(f, "btnAttachUG"), Button).PerformClick()
        SelectFeatures(h, "UG", "ID_UG = " & id)
        CType(Layer(h, "UG"), IFeatureSelection).SelectionChanged()
    End Sub

    ''' <summary>A weekly intervention (360) from 1.3 to 15.3.2026: the picked UG is linked, listed,
    ''' and gets its three planning rows.</summary>
    <Fact>
    Public Sub AttachUGLinksThePickedUgAndPlansIt()
        Dim ugs As String() = Nothing, eventsOff As Boolean = True
        Run(Sub(h, f)
                Dim intervention = CType(f, Welvoto.Topoforms.Engine.Binding.IDataReceiver).GetBindedRows()(0)
                intervention("FREQUENCE") = 360
                intervention("DT_FIN") = New Date(2026, 3, 15)
                Pick(h, f, 2)
                ugs = Listed(f)
                eventsOff = Welvoto.Topoforms.Engine.App.CancelEvents
            End Sub,
            Sub(h, messages)
                Assert.True(messages.Count = 0, String.Join(vbLf, messages))
                Assert.Equal({"UG_VILLE_ALIGNEMENT_000001", "VILLE_ALIGNEMENT_2"}, ugs)
                Assert.False(eventsOff)   ' the pick over, the editor events are handled again
                Dim link = Rows(h, "UG_INTERVENTION", "ID_UG = 2").Single()
                Dim planning = Rows(h, "PLANNING_INTERVENTION", "ID_UG_INTERVENTION = " & Value(link, "ID_UG_INTERVENTION"))
                Assert.Equal({1, 8, 15}, planning.Select(Function(r) CDate(Value(r, "DT_PLANIFIE")).Day).OrderBy(Function(d) d))
            End Sub)
    End Sub

    ''' <summary>A UG of another manager and a UG already linked are refused.</summary>
    <Fact>
    Public Sub AttachUGRefusesAnotherManagersUgAndAnExistingLink()
        Run(Sub(h, f)
                Pick(h, f, 3)
                Pick(h, f, 1)
            End Sub,
            Sub(h, messages)
                Assert.Equal(2, messages.Count)
                Assert.Contains("n'appartient pas au gestionnaire", messages(0))
                Assert.Contains("déjà associée", messages(1))
                Assert.Single(Rows(h, "UG_INTERVENTION"))
            End Sub)
    End Sub

    ''' <summary>DetachUG drops the link of the UG selected in the list; the only link left is kept.</summary>
    <Fact>
    Public Sub DetachUGDropsTheSelectedLinkButNeverTheLastOne()
        Dim ugs As String() = Nothing
        Run(Sub(h, f)
                Pick(h, f, 2)
                Dim list As ListView = CType(Find(f, "lsvUG"), ListView)
                list.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "VILLE_ALIGNEMENT_2").Selected = True
                CType(Find(f, "btnDetachUG"), Button).PerformClick()
                ugs = Listed(f)
                list.Items(0).Selected = True
                CType(Find(f, "btnDetachUG"), Button).PerformClick()
                CType(Find(f, "btnOK"), Button).PerformClick()
            End Sub,
            Sub(h, messages)
                Assert.Equal({"UG_VILLE_ALIGNEMENT_000001"}, ugs)
                Assert.Contains(messages, Function(m) m.Contains("seule UG liée"))
                Assert.Equal({1}, Rows(h, "UG_INTERVENTION").Select(Function(r) CInt(Value(r, "ID_UG"))))
            End Sub)
    End Sub

    ''' <summary>The selection form lists the UGs selected on the map; Associer links the chosen ones.</summary>
    <Fact>
    Public Sub SelectUGFromSelectionLinksTheChosenUgs()
        Dim found As String() = Nothing, ugs As String() = Nothing
        Run(Sub(h, f)
                SelectFeatures(h, "UG", "ID_UG = 2")
                Answering("UG sélectionnées", Sub(s)
                                                  Dim list As ListView = CType(Find(s, "lvwItemFound"), ListView)
                                                  found = list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
                                                  list.Items(0).Selected = True
                                                  CType(Find(s, "btnAssocier"), Button).PerformClick()
                                              End Sub, Sub() CType(Find(f, "btnSelectionUG"), Button).PerformClick(), Function() found IsNot Nothing)
                ugs = Listed(f)
                CType(Find(f, "btnOK"), Button).PerformClick()
            End Sub,
            Sub(h, messages)
                Assert.True(messages.Count = 0, String.Join(vbLf, messages))
                Assert.Equal({"VILLE_ALIGNEMENT_2"}, found)
                Assert.Equal({"UG_VILLE_ALIGNEMENT_000001", "VILLE_ALIGNEMENT_2"}, ugs)
                Assert.Equal({1, 2}, Rows(h, "UG_INTERVENTION").Select(Function(r) CInt(Value(r, "ID_UG"))).OrderBy(Function(i) i))
            End Sub)
    End Sub

    ''' <summary>Nom and the intervenant emptied: Valider asks for the required fields, and OK refuses them
    ''' as well (mandatory columns); the form stays open and nothing is stored.</summary>
    <Fact>
    Public Sub ValiderAndOKRefuseEmptiedRequiredFields()
        Dim open As Boolean = False
        Run(Sub(h, f)
                Find(f, "txtNOM").Text = ""
                Find(f, "txtID_INTERVENANT_PREVU").Text = ""
                CType(Find(f, "btnValider"), Button).PerformClick()
                CType(Find(f, "btnOK"), Button).PerformClick()
                open = f.Visible
            End Sub,
            Sub(h, messages)
                Assert.Contains(messages, Function(m) m.Contains("Les paramètres obligatoires doivent être saisis"))
                Assert.Contains(messages, Function(m) m.Contains("valeur nulle"))
                Assert.True(open)
                Assert.IsNotType(Of DBNull)(Value(Rows(h, "INTERVENTION").Single(), "NOM"))
            End Sub)
    End Sub

    ''' <summary>Valider with the required fields: the link's planning row on DT_DEBUT, CREE = 1, the
    ''' intervention saved and the form closed.</summary>
    <Fact>
    Public Sub ValiderInterventionPlansSavesAndCloses()
        Dim open As Boolean = True
        Run(Sub(h, f)
                Find(f, "txtNOM").Text = "Taille printemps"
                CType(Find(f, "btnValider"), Button).PerformClick()
                open = f.Visible
            End Sub,
            Sub(h, messages)
                Assert.True(messages.Count = 0, String.Join(vbLf, messages))
                Assert.False(open)
                Dim intervention = Rows(h, "INTERVENTION").Single()
                Assert.Equal({"1", "Taille printemps"}, {CStr(Value(intervention, "CREE")), CStr(Value(intervention, "NOM"))})
                Dim link = Rows(h, "UG_INTERVENTION").Single()
                Dim planning = Rows(h, "PLANNING_INTERVENTION", "ID_UG_INTERVENTION = " & Value(link, "ID_UG_INTERVENTION")).Single()
                Assert.Equal(New Date(2026, 3, 1), CDate(Value(planning, "DT_PLANIFIE")))
            End Sub)
    End Sub
End Class
