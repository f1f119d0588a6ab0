Imports Microsoft.Win32

''' <summary>JALTERIA value generators not covered by Jalteria.Tests, run by Row.Update as the
''' thematic's columns declare them (in-memory workspace of Jalteria.Tests' Config).</summary>
Public Class GeneratorTests
    ''' <summary>
    ''' xUnit builds an instance for each test, so OwnRegistry runs before each one, ahead of the
    ''' registry write in ValueFromRegistryFillsTheActor.
    ''' </summary>
    Public Sub New()
        OwnRegistry()
    End Sub

    <Fact>
    Public Sub UpdateCreeMarksTheRowCreated()
        ' CREE is generated by UpdateCree with an empty parameter string.
        Dim ds = Config.Open(Config.Table("UG", Config.Col("ID_UG", "Int32", True) & Config.GenCol("CREE", "Int32", "UpdateCree", "")))
        Dim row = Config.Add(ds("UG"), "ID_UG", 1, "CREE", 0)
        ' Update runs the declared generators, turning CREE from 0 into 1.
        row.Update()
        Assert.Equal(1, row("CREE"))
    End Sub

    ''' <summary>ValueFromRegistry fills an empty column from the user's application key (the
    ''' chosen actor) and keeps a value already there.</summary>
    <Fact>
    Public Sub ValueFromRegistryFillsTheActor()
        ' The same key as the host's user key, holding Acteur "2" just as choosing "Favre - Luc"
        ' stores it.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Welvoto\TopoForms\Application")
            key.SetValue("Acteur", "2")
        End Using
        Dim ds = Config.Open(Config.Table("INTERVENTION", Config.Col("ID", "Int32", True) &
            Config.GenCol("ID_ACTEUR", "Int32", "ValueFromRegistry", "registry_key=""Acteur""")))
        Dim empty = Config.Add(ds("INTERVENTION"), "ID", 1)
        Dim filled = Config.Add(ds("INTERVENTION"), "ID", 2, "ID_ACTEUR", 1)
        empty.Update()
        filled.Update()
        ' The empty row receives 2 from the registry, while the row already holding 1 keeps it.
        Assert.Equal(2, empty("ID_ACTEUR"))
        Assert.Equal(1, filled("ID_ACTEUR"))
    End Sub

    ''' <summary>UpdateActuel: 1 for a standing tree, 0 once a disappearance date is set or a
    ''' diagnostic says felled (70) or uprooted (66); 2 (kept) is left alone.</summary>
    <Theory>
    <InlineData(1, Nothing, 10, 1)>
    <InlineData(1, Nothing, 70, 0)>
    <InlineData(1, "2020-05-01", 10, 0)>
    <InlineData(2, Nothing, 70, 2)>
    Public Sub UpdateActuelFollowsDisappearanceAndDiagnostics(ByVal actuel As Integer, ByVal disparition As String, ByVal stade As Integer, ByVal expected As Integer)
        ' ACTUEL's generator is given the date column, plus the relation and column it reads
        ' diagnostics through. UG_ARBRE and its relation are declared, but this test adds no rows
        ' to them.
        Dim ds = Config.Open(
            Config.Table("ARBRE", Config.Col("ID_ARBRE", "Int32", True) & Config.Col("DT_DISPARITION", "DateTime") &
                Config.GenCol("ACTUEL", "Int32", "UpdateActuel", "date_column_name=""DT_DISPARITION"" relation_name=""REL_ARBRE_DIAGNOSTIC"" column_name=""STADE_DEVELOP""")) &
            Config.Table("DIAGNOSTIC", Config.Col("ID_DIAGNOSTIC", "Int32", True) & Config.Col("ID_ARBRE", "Int32") & Config.Col("STADE_DEVELOP", "Int32")) &
            Config.Table("UG_ARBRE", Config.Col("ID", "Int32", True) & Config.Col("ID_ARBRE", "Int32") & Config.Col("DT_FIN_ATTACHEMENT", "DateTime")),
            Config.Relation("REL_ARBRE_DIAGNOSTIC", "ARBRE", "ID_ARBRE", "DIAGNOSTIC", "ID_ARBRE") &
            Config.Relation("REL_ARBRE_UGARBRE", "ARBRE", "ID_ARBRE", "UG_ARBRE", "ID_ARBRE"))
        ' With the data (1, Nothing, 70): no date is set, but stage 70 makes ACTUEL 0. With (2,
        ' Nothing, 70): the 2 is left alone.
        Dim arbre = Config.Add(ds("ARBRE"), "ID_ARBRE", 1, "ACTUEL", actuel)
        If disparition IsNot Nothing Then arbre("DT_DISPARITION") = Date.Parse(disparition)
        ' This diagnostic is linked to tree 1 through ID_ARBRE, and carries the test's stage.
        Config.Add(ds("DIAGNOSTIC"), "ID_DIAGNOSTIC", 1, "ID_ARBRE", 1, "STADE_DEVELOP", stade)
        arbre.Update()
        Assert.Equal(expected, arbre("ACTUEL"))
    End Sub

    ''' <summary>InterventionRealisee: 1 once a planning row of one of its UGs is done, else 0.</summary>
    <Theory>
    <InlineData(False, 0)>
    <InlineData(True, 1)>
    Public Sub InterventionRealiseeReadsThePlanning(ByVal done As Boolean, ByVal expected As Integer)
        Dim ds = Config.Open(
            Config.Table("INTERVENTION", Config.Col("ID_INTERVENTION", "Int32", True) & Config.GenCol("REALISEE", "Int32", "InterventionRealisee", "")) &
            Config.Table("UG_INTERVENTION", Config.Col("ID_UG_INTERVENTION", "Int32", True) & Config.Col("ID_INTERVENTION", "Int32")) &
            Config.Table("PLANNING_INTERVENTION", Config.Col("ID", "Int32", True) & Config.Col("ID_UG_INTERVENTION", "Int32") &
                Config.Col("DT_REALISE", "DateTime") & Config.Col("ID_INTERVENANT_REALISE", "Int32")),
            Config.Relation("REL_INTERVENTION_UG", "INTERVENTION", "ID_INTERVENTION", "UG_INTERVENTION", "ID_INTERVENTION") &
            Config.Relation("REL_UGINTERVENTION_PLANNING", "UG_INTERVENTION", "ID_UG_INTERVENTION", "PLANNING_INTERVENTION", "ID_UG_INTERVENTION"))
        Dim intervention = Config.Add(ds("INTERVENTION"), "ID_INTERVENTION", 1, "REALISEE", 0)
        Config.Add(ds("UG_INTERVENTION"), "ID_UG_INTERVENTION", 1, "ID_INTERVENTION", 1)
        Dim planning = Config.Add(ds("PLANNING_INTERVENTION"), "ID", 1, "ID_UG_INTERVENTION", 1)
        ' A planning row exists in both cases, so only DT_REALISE decides the outcome, not the
        ' row's presence.
        If done Then planning("DT_REALISE") = #3/1/2024#
        intervention.Update()
        Assert.Equal(expected, intervention("REALISEE"))
    End Sub

    ''' <summary>InterventionRealisee over two UGs: a done planning row of the first is enough
    ''' even if the second has none, and a 1 already there goes back to 0 when no row is done.</summary>
    <Theory>
    <InlineData(0, True, False, 1)>
    <InlineData(1, False, True, 0)>
    Public Sub InterventionRealiseeOverSeveralUgs(ByVal before As Integer, ByVal done As Boolean, ByVal secondPlanned As Boolean, ByVal expected As Integer)
        Dim ds = Config.Open(
            Config.Table("INTERVENTION", Config.Col("ID_INTERVENTION", "Int32", True) & Config.GenCol("REALISEE", "Int32", "InterventionRealisee", "")) &
            Config.Table("UG_INTERVENTION", Config.Col("ID_UG_INTERVENTION", "Int32", True) & Config.Col("ID_INTERVENTION", "Int32")) &
            Config.Table("PLANNING_INTERVENTION", Config.Col("ID", "Int32", True) & Config.Col("ID_UG_INTERVENTION", "Int32") &
                Config.Col("DT_REALISE", "DateTime") & Config.Col("ID_INTERVENANT_REALISE", "Int32")),
            Config.Relation("REL_INTERVENTION_UG", "INTERVENTION", "ID_INTERVENTION", "UG_INTERVENTION", "ID_INTERVENTION") &
            Config.Relation("REL_UGINTERVENTION_PLANNING", "UG_INTERVENTION", "ID_UG_INTERVENTION", "PLANNING_INTERVENTION", "ID_UG_INTERVENTION"))
        ' The case (0, True, False) gives UG 1 a done row and UG 2 none, so the expected value is
        ' 1. The case (1, False, True) gives both UGs an undone row, so the existing 1 is expected
        ' to fall back to 0.
        Dim intervention = Config.Add(ds("INTERVENTION"), "ID_INTERVENTION", 1, "REALISEE", before)
        Config.Add(ds("UG_INTERVENTION"), "ID_UG_INTERVENTION", 1, "ID_INTERVENTION", 1)
        Config.Add(ds("UG_INTERVENTION"), "ID_UG_INTERVENTION", 2, "ID_INTERVENTION", 1)
        Dim planning = Config.Add(ds("PLANNING_INTERVENTION"), "ID", 1, "ID_UG_INTERVENTION", 1)
        If done Then planning("DT_REALISE") = #3/1/2024#
        ' The second planning row never receives a DT_REALISE.
        If secondPlanned Then Config.Add(ds("PLANNING_INTERVENTION"), "ID", 2, "ID_UG_INTERVENTION", 2)
        intervention.Update()
        Assert.Equal(expected, intervention("REALISEE"))
    End Sub
End Class
