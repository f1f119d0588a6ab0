Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports Welvoto.Topoforms

''' <summary>The UG toolbar and the identify tools, run in the host on a copy of the thematic
''' (trees 1-3 at y 100 in UG 1 "98 98 - 122 102", tree 4 at 100 130, tree 5 of the other manager).</summary>
Public Class UGTests
    ''' <summary>
    ''' Messages are read from the extension's own resource set, so assertions follow its text
    ''' instead of copying it.
    ''' </summary>
    Private Shared ReadOnly Res As New Resources.ResourceManager("Welvoto.Zenvelin.ExtensionJALTERIA", GetType(ExtensionJALTERIA.Extension).Assembly)

    Private Shared Function Box(ByVal f As IRow) As Double()
        ' Envelope coordinates are rounded so that small floating-point errors from geometry
        ' operations do not break comparisons. The order is XMin, YMin, XMax, YMax.
        Dim e As IEnvelope = CType(f, IFeature).Shape.Envelope
        Return {e.XMin, e.YMin, e.XMax, e.YMax}.Select(Function(v) Math.Round(v)).ToArray()
    End Function

    Private Shared Function Trees(ByVal s As Session, ByVal ug As Object, Optional ByVal where As String = "") As Integer()
        ' where is appended as it stands, so it must begin with " AND ". Tree ids are sorted so
        ' the result does not depend on row order.
        Return s.Rows("UG_ARBRE", "ID_UG = " & CStr(ug) & where).Select(Function(r) CInt(Session.Value(r, "ID_ARBRE"))).OrderBy(Function(i) i).ToArray()
    End Function

    ''' <summary>Draws a UG through <paramref name="points"/> with the UG template and the sketch tool.</summary>
    Private Shared Sub DrawUG(ByVal s As Session, ParamArray ByVal points() As (Double, Double))
        ' Takes the last editor template and relies on the UG template being last in the list.
        s.Host.Editor.CurrentTemplate = s.Host.Editor.Template(s.Host.Editor.TemplateCount - 1)
        s.Host.MxApp.CurrentTool = s.Host.MxApp.Document.CommandBars.Find(New ESRI.ArcGIS.esriSystem.UIDClass With {.Value = "esriEditor.SketchTool"})
        For Each p In points
            s.ClickMap(p.Item1, p.Item2)
        Next
        ' Double-clicking ends the sketch, and the editor then stores the feature.
        CType(s.Host.MxApp.CurrentTool.Command, ITool).OnDblClick()
    End Sub

    <Fact>
    Public Sub UGArbreCreerMakesASquareUGPerSelectedTree()
        Using s As New Session
            s.SelectFeatures("ARBRE", 4)
            ' With only tree 4 selected, exactly one UG is made and the single-UG message is the
            ' only one shown.
            s.Click("UGArbreCreer")
            Assert.Equal({Res.GetString("INF_UNE_UG_CREEE")}, s.Shown)
            Dim ug As IRow = s.Rows("UG", "NOM = 'UG_VILLE_ARBRE_000004'").Single()
            ' Tree 4 stands at 100, 130. The square reaches 3 units to each side: 97 to 103 in x
            ' and 127 to 133 in y.
            Assert.Equal({97.0, 127, 103, 133}, Box(ug))
            Assert.Equal("Acer", Session.Value(ug, "PDEN_GENRE_1"))
            Assert.Equal(4, Session.Value(ug, "ID_ARBRE"))
            ' The UG row holds the tree id, and a UG_ARBRE link is also created for that tree.
            Assert.Equal({4}, Trees(s, Session.Value(ug, "ID_UG")))
        End Using
    End Sub

    <Fact>
    Public Sub UGArbreCreerWithoutSelectionAsksAndTakesAllTreesOfTheManager()
        Using s As New Session
            s.Click("UGArbreCreer")
            ' With nothing selected, the tool first asks and then creates UGs for trees 1 to 4
            ' only. Tree 5 belongs to the other manager, so the count in the second message is 4.
            Assert.StartsWith("Aucun arbre n'est sélectionné.", s.Shown(0))
            ' "%0" is where the resource string takes the count.
            Assert.Equal(Res.GetString("INF_NB_UG_CREEE_").Replace("%0", "4"), s.Shown(1))
            Assert.Equal({1, 2, 3, 4}, s.Rows("UG", "CODE_TY_UG = 'ARBRE'").Select(Function(r) CInt(Session.Value(r, "ID_ARBRE"))).OrderBy(Function(i) i))
        End Using
    End Sub

    <Fact>
    Public Sub UGArbreCreerSkipsTreesThatHaveAUG()
        Using s As New Session
            s.SelectFeatures("ARBRE", 4)
            s.Click("UGArbreCreer")
            ' Tree 4 is selected again so the second run gets the same input. That run finds the
            ' UG made before, shows the nothing-created message and leaves a single UG for tree 4.
            s.SelectFeatures("ARBRE", 4)
            s.Click("UGArbreCreer")
            Assert.Equal(Res.GetString("INF_AUCUNE_UG_CREEE"), s.Shown.Last())
            Assert.Single(s.Rows("UG", "ID_ARBRE = 4"))
        End Using
    End Sub

    <Fact>
    Public Sub UGSelectionCreerMakesOneUGOfTheSelectedTrees()
        Using s As New Session
            s.SelectFeatures("ARBRE", 1, 4)
            s.Click("UGSelectionCreer")
            Assert.Empty(s.Shown)
            Dim ug As IRow = s.Rows("UG", "NOM = 'UG_VILLE_ALIGNEMENT_0001'").Single()
            ' The result is one multipart polygon with a part per selected tree, not two UGs.
            Assert.Equal(2, CType(CType(ug, IFeature).Shape, IGeometryCollection).GeometryCount)
            ' The box spans both trees, 2 units to each side of them: x 98 to 102, and y from 98
            ' to 132 across the trees at y 100 and 130.
            Assert.Equal({98.0, 98, 102, 132}, Box(ug))
            Assert.Equal({1, 4}, Trees(s, Session.Value(ug, "ID_UG")))
            ' The name used number 0001, and the TYPE_UG counter for ALIGNEMENT under VILLE moves
            ' on to 2.
            Assert.Equal(2, Session.Value(s.Rows("TYPE_UG", "CODE_TY_UG = 'ALIGNEMENT' AND CODE_GESTIONNAIRE = 'VILLE'").Single(), "CODE_DEBUT"))
        End Using
    End Sub

    ''' <summary>A UG drawn with the sketch tool (UG template) takes the chosen manager and actor.</summary>
    <Fact>
    Public Sub ADrawnUGTakesTheChosenManagerAndActor()
        Using s As New Session
            ' The triangle lies away from UG 1 and the trees, so the only other UG is the one
            ' drawn here.
            DrawUG(s, (140.0, 140.0), (150.0, 140.0), (150.0, 150.0))
            Dim ug As IRow = s.Rows("UG", "ID_UG <> 1").Single()
            ' ToString compares the values whatever the field types are.
            Assert.Equal({"VILLE", "1"}, {"CODE_GESTIONNAIRE", "ID_ACTEUR"}.Select(Function(f) Session.Value(ug, f).ToString()))
        End Using
    End Sub

    ''' <summary>A tree drawn with the sketch tool (ARBRE template), its form confirmed with OK, takes the
    ''' chosen manager, so that Créer UG Arbre makes it a UG.</summary>
    <Fact>
    Public Sub ADrawnTreeTakesTheChosenManager()
        Using s As New Session
            ' The template is chosen by layer name, not by position as in DrawUG.
            s.Host.Editor.CurrentTemplate = Enumerable.Range(0, s.Host.Editor.TemplateCount).Select(Function(i) s.Host.Editor.Template(i)).First(Function(t) t.Layer.Name = "ARBRE")
            s.Host.MxApp.CurrentTool = s.Host.MxApp.Document.CommandBars.Find(New ESRI.ArcGIS.esriSystem.UIDClass With {.Value = "esriEditor.SketchTool"})
            ' The handler is registered before the click because the tree form opens modally and
            ' would block ClickMap. The handler presses OK to confirm the form.
            Session.OnForm(Of Welvoto.Topoforms.Engine.Mask.FormClass)(Sub(f) CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick())
            s.ClickMap(160, 160)                                        ' the tree form opens modally
            ' The new tree is the row with the highest OID.
            Dim tree As IRow = s.Rows("ARBRE").OrderBy(Function(r) r.OID).Last()
            Assert.Equal("VILLE", Session.Value(tree, "CODE_GESTIONNAIRE"))
            s.SelectFeatures("ARBRE", tree.OID)
            s.Click("UGArbreCreer")
            ' Exactly one UG for the drawn tree shows that UGArbreCreer takes it as a tree of the
            ' active manager.
            Assert.Single(s.Rows("UG", "ID_ARBRE = " & CStr(Session.Value(tree, "ID_ARBRE"))))
        End Using
    End Sub

    <Fact>
    Public Sub ADrawnUGStoresTheAdvancedNameCounter()
        Using s As New Session
            ' Here the sketch tool is started through ClickItem with the editor's current
            ' template, not through DrawUG.
            s.Host.ClickItem(s.Host.MxApp.Document.CommandBars.Find(New ESRI.ArcGIS.esriSystem.UIDClass With {.Value = "esriEditor.SketchTool"}))
            s.ClickMap(130, 90)
            s.ClickMap(140, 90)
            s.ClickMap(140, 95)
            CType(s.Host.MxApp.CurrentTool.Command, ITool).OnDblClick()
            ' The first drawn ALIGNEMENT UG under VILLE takes 0001, and the counter stored in
            ' TYPE_UG moves to 2, as with UGSelectionCreer.
            Assert.Single(s.Rows("UG", "NOM = 'UG_VILLE_ALIGNEMENT_0001'"))
            Assert.Equal(2, Session.Value(s.Rows("TYPE_UG", "CODE_TY_UG = 'ALIGNEMENT' AND CODE_GESTIONNAIRE = 'VILLE'").Single(), "CODE_DEBUT"))
        End Using
    End Sub

    <Fact>
    Public Sub UGModifierAttachesAndDetachesTrees()
        Using s As New Session
            ' Tree 3 (inside UG 1) loses its link, tree 4 (outside) gets one.
            Dim edit As IWorkspaceEdit = CType(s.Host.Workspace, IWorkspaceEdit)
            edit.StartEditOperation()
            s.Rows("UG_ARBRE", "ID_ARBRE = 3").Single().Delete()
            ' The link row is created directly in UG_ARBRE, so tree 4 is associated with UG 1
            ' although it lies outside it.
            Dim link As IRow = CType(s.Host.Workspace, IFeatureWorkspace).OpenTable("UG_ARBRE").CreateRow()
            link.Value(link.Fields.FindField("ID_UG")) = 1
            link.Value(link.Fields.FindField("ID_ARBRE")) = 4
            link.Store()
            edit.StopEditOperation()
            Dim lists As String = Nothing
            ' The modify form is handled while it is open. Its two lists are read first, then
            ' trees are moved between lists and OK is pressed.
            Session.OnForm(Of frmModifierUG)(Sub(f)
                                                 ' list joins the item texts of the named ListView
                                                 ' with commas.
                                                 Dim list = Function(n As String) String.Join(",", CType(f.Controls.Find(n, True)(0), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
                                                 lists = list("lsvAssocies") & "|" & list("lsvPresents")
                                                 CType(f.Controls.Find("btnPresentsToAssocies", True)(0), Button).PerformClick()
                                                 CType(f.Controls.Find("btnAssociesToSupprimes", True)(0), Button).PerformClick()
                                                 CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                             End Sub)
            s.Host.MxApp.CurrentTool = s.Item("UGModifier")
            s.ClickMap(110, 100)
            ' Associated trees come from the links (1, 2, 4) and present ones from the UG area
            ' (3).
            Assert.Equal("1,2,4|3", lists)
            ' After OK, trees 1 to 3 have open links and tree 4's link is ended today. The UG
            ' counts 3 present trees.
            Assert.Equal({1, 2, 3}, Trees(s, 1, " AND DT_FIN_ATTACHEMENT IS NULL"))
            Assert.Equal(Date.Today, Session.Value(s.Rows("UG_ARBRE", "ID_ARBRE = 4").Single(), "DT_FIN_ATTACHEMENT"))
            Assert.Equal(3, Session.Value(s.Rows("UG", "ID_UG = 1").Single(), "NB_ARBRE_PRESENT"))
        End Using
    End Sub

    <Fact>
    Public Sub UGModifierRefusesAUGOfAnotherManager()
        Using s As New Session
            ' Combo 2 switches the active manager to one that does not own UG 1.
            s.Combo(2).SelectedItem = "Canton"
            s.Host.MxApp.CurrentTool = s.Item("UGModifier")
            s.ClickMap(110, 100)
            Assert.Contains("L'UG sélectionnée doit appartenir au gestionnaire actif.", s.Shown.Single())
            ' The refusal comes before the modify form opens, so no such form is left open.
            Assert.Empty(Application.OpenForms.OfType(Of frmModifierUG)())
        End Using
    End Sub

    <Fact>
    Public Sub UGFusionnerMergesTheSelectedUGs()
        Using s As New Session
            ' The added UG covers tree 4 at 100, 130.
            Dim other As IFeature = s.AddUG(98, 128, 102, 132)
            s.SelectFeatures("UG", 1, other.OID)
            s.Click("UGFusionner")
            Assert.Empty(s.Shown)
            ' Both source UGs get 301, and one new UG is the only one left at 300.
            Assert.Equal({301, 301}, s.Rows("UG", "OBJECTID IN (1, " & other.OID & ")").Select(Function(r) CInt(Session.Value(r, "STATUT"))))
            Dim merged As IRow = s.Rows("UG", "STATUT = 300").Single()
            ' Its box is the union of 98 98 - 122 102 and 98 128 - 102 132.
            Assert.Equal({98.0, 98, 122, 132}, Box(merged))
            ' The merged UG takes the links of both sources: trees 1 to 3 and tree 4.
            Assert.Equal({1, 2, 3, 4}, Trees(s, Session.Value(merged, "ID_UG")))
        End Using
    End Sub

    <Fact>
    Public Sub UGFusionnerWantsTwoUGs()
        Using s As New Session
            s.SelectFeatures("UG", 1)
            s.Click("UGFusionner")
            Assert.Equal({"Vous devez sélectionner au moins 2 UG."}, s.Shown)
            ' The refused merge leaves UG 1 at 300.
            Assert.Equal(300, Session.Value(s.Rows("UG", "ID_UG = 1").Single(), "STATUT"))
        End Using
    End Sub

    <Fact>
    Public Sub UGDecouperCutsTheSelectedUGAlongTheSketch()
        Using s As New Session
            s.SelectFeatures("UG", 1)
            s.Click("UGDecouper")
            ' The sketch runs at x 105 from y 90 to 110 and crosses the whole height of UG 1, y 98
            ' to 102.
            s.ClickMap(105, 90)
            s.ClickMap(105, 110)
            CType(s.Host.MxApp.CurrentTool.Command, ITool).OnDblClick()
            Assert.Empty(s.Shown)
            Assert.Equal(301, Session.Value(s.Rows("UG", "ID_UG = 1").Single(), "STATUT"))
            ' Sorting by XMin fixes the order of the two parts: 98 to 105, then 105 to 122.
            Dim parts = s.Rows("UG", "STATUT = 300").Select(Function(r) Box(r)).OrderBy(Function(b) b(0)).ToArray()
            Assert.Equal({98.0, 98, 105, 102}, parts(0))
            Assert.Equal({105.0, 98, 122, 102}, parts(1))
        End Using
    End Sub

    ''' <summary>A cut left for the UG template and the sketch tool: the UG drawn then is created
    ''' and the UG chosen for the cut stays active.</summary>
    <Fact>
    Public Sub UGDecouperLeftForAnotherTaskCutsNothing()
        Using s As New Session
            s.SelectFeatures("UG", 1)
            s.Click("UGDecouper")
            ' The sketch crosses UG 1 between x 104 and 106, yet it only adds a new UG.
            DrawUG(s, (104.0, 90.0), (106.0, 90.0), (106.0, 110.0))
            Assert.Empty(s.Shown)
            ' UG 1 keeps 300, and exactly one new UG exists.
            Assert.Equal(300, Session.Value(s.Rows("UG", "ID_UG = 1").Single(), "STATUT"))
            Assert.Single(s.Rows("UG", "ID_UG <> 1"))
        End Using
    End Sub

    <Fact>
    Public Sub UGDecouperWantsOneUG()
        Using s As New Session
            ' The first click has no UG selected and the second has two. The messages come in that
            ' order.
            s.Click("UGDecouper")
            s.SelectFeatures("UG", 1, s.AddUG(98, 128, 102, 132).OID)
            s.Click("UGDecouper")
            Assert.Equal({"Aucune UG n'est sélectionnée.", "Vous devez sélectionner une seule UG."}, s.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub UGConsulterShowsTheTreeUnderTheClick()
        Using s As New Session
            s.Host.MxApp.CurrentTool = s.Item("UGConsulter")
            s.ClickMap(110, 100)
            ' IDs.Next returns the first OID in the layer's selection, which must be tree 2 under
            ' 110, 100.
            Assert.Equal(2, CType(s.Layer("ARBRE"), ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet.IDs.Next())
            Dim form As Engine.Mask.FormClass = CType(CType(s.Host.Extension, ExtensionJALTERIA.Extension).FormByGuid("{e1dc6765-6eb6-43b1-856b-eddd6d4ee4d3}"), Engine.Mask.FormClass)
            ' The form found by its GUID is bound to exactly one row, that of tree 2.
            Assert.Equal(2, form.GetBindedRows().Single().Item("ID_ARBRE"))
        End Using
    End Sub

    <Fact>
    Public Sub IdentifyToolExtendedLetsTheUserChooseAmongTheHits()
        Using s As New Session
            Dim listed As String = Nothing
            ' The handler is registered before the click because the chooser is modal. It records
            ' the listed layers in sorted order and selects the UG hit.
            Session.OnForm(Of FormIdentifyExtended)(Sub(f)
                                                        Dim list As ListView = CType(f.Controls.Find("lvwObjects", True)(0), ListView)
                                                        listed = String.Join(",", list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(t) t))
                                                        list.Items.Cast(Of ListViewItem)().First(Function(i) i.Text = "UG").Selected = True
                                                        CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                                    End Sub)
            s.Host.MxApp.CurrentTool = s.Item("IdentifyToolExtended")
            s.ClickMap(110, 100)
            ' Both a tree and UG 1 lie under 110, 100.
            Assert.Equal("ARBRE,UG", listed)
            ' The host is enabled again once the chooser closes.
            Assert.True(s.Host.Enabled)
            Dim ext As ExtensionJALTERIA.Extension = CType(s.Host.Extension, ExtensionJALTERIA.Extension)
            Assert.True(CType(ext.SelectedForm, Form).Visible)
            ' The UG form is shown and bound to UG 1.
            Assert.Equal(1, ext.SelectedForm.GetBindedRows().Single().Item("ID_UG"))
        End Using
    End Sub

    <Fact>
    Public Sub EditEventsMarkMovedTreesAndDeleteLinksOfDeletedUGs()
        Using s As New Session
            Dim edit As IWorkspaceEdit = CType(s.Host.Workspace, IWorkspaceEdit)
            edit.StartEditOperation()
            Dim tree As IFeature = CType(s.Rows("ARBRE", "ID_ARBRE = 4").Single(), IFeature)
            Dim moved As New PointClass
            moved.PutCoords(101, 131)
            ' Tree 4 is moved to 101, 131 within an edit operation.
            tree.Shape = moved
            tree.Store()
            edit.StopEditOperation()
            ' The move alone sets CREE to 1.
            Assert.Equal(1, Session.Value(s.Rows("ARBRE", "ID_ARBRE = 4").Single(), "CREE"))
            edit.StartEditOperation()
            ' Deleting UG 1 must remove all its UG_ARBRE rows.
            s.Rows("UG", "ID_UG = 1").Single().Delete()
            edit.StopEditOperation()
            Assert.Empty(s.Rows("UG_ARBRE", "ID_UG = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub AnOperationChangingSeveralFieldsMarksTreesCreatedAndUGsReshaped()
        Using s As New Session
            Dim edit As IWorkspaceEdit = CType(s.Host.Workspace, IWorkspaceEdit)
            edit.StartEditOperation()
            Dim tree As IRow = s.Rows("ARBRE", "ID_ARBRE = 4").Single()
            ' Two tree fields, the UG shape and the UG count all change in one operation.
            tree.Value(tree.Fields.FindField("NO_INVENTAIRE")) = "A0044"
            tree.Value(tree.Fields.FindField("PARCELLE")) = "104"
            tree.Store()
            Dim ug As IFeature = CType(s.Rows("UG", "ID_UG = 1").Single(), IFeature)
            Dim box As New EnvelopeClass
            box.PutCoords(98, 98, 122, 103)
            Dim shape As New PolygonClass
            ' SetRectangle turns the envelope into the rectangle 98 98 - 122 103, one unit taller
            ' than UG 1.
            CType(shape, ISegmentCollection).SetRectangle(box)
            ug.Shape = shape
            ug.Value(ug.Fields.FindField("NB_ARBRE_PRESENT")) = 2
            ug.Store()
            edit.StopEditOperation()
            Assert.Equal(1, Session.Value(s.Rows("ARBRE", "ID_ARBRE = 4").Single(), "CREE"))
            ' The tree gets CREE 1, and the UG gets both CREE and GEOMETRIE_MODIFIEE at 1.
            Assert.Equal({1, 1}, {"CREE", "GEOMETRIE_MODIFIEE"}.Select(Function(f) CInt(Session.Value(s.Rows("UG", "ID_UG = 1").Single(), f))))
        End Using
    End Sub
End Class
