Imports System.Globalization
Imports System.Threading

''' <summary>JALTERIA value generators, run by Row.Update as the thematic's columns declare them.</summary>
Public Class GeneratorTests

    ''' <summary>WeekFromDate writes the ISO year, week and day (Monday 1 .. Sunday 7) of a date;
    ''' DateFromWeek turns them back into the date. Both ends of the year, where the ISO year
    ''' differs from the calendar year.</summary>
    <Theory>
    <InlineData(2021, 1, 3, 2020, 53, 7)>
    <InlineData(2014, 12, 31, 2015, 1, 3)>
    Public Sub WeekFromDateAndBack(ByVal y As Integer, ByVal m As Integer, ByVal d As Integer, ByVal isoYear As Integer, ByVal week As Integer, ByVal day As Integer)
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("fr-CH")
        Try
            Dim names = "field_name_date=""D"" field_name_year=""AN"" field_name_week=""SEMAINE"" field_name_day=""JOUR"""
            Dim ds = Config.Open(Config.Table("OBS", Config.Col("ID", "Int32", True) & Config.Col("D", "DateTime") &
                Config.Col("AN", "Int32") & Config.Col("SEMAINE", "Int32") &
                Config.GenCol("JOUR", "Int32", "WeekFromDate", names) & Config.GenCol("D2", "DateTime", "DateFromWeek", names)))
            Dim row = Config.Add(ds("OBS"), "ID", 1, "D", New Date(y, m, d))
            row.Update()
            Assert.Equal(New Object() {isoYear, week, day}, New Object() {row("AN"), row("SEMAINE"), row("JOUR")})
            Assert.Equal(New Date(y, m, d), row("D2"))
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    Private Shared Function Arbres() As IDataset
        Return Config.Open(
            Config.Table("ARBRE", Config.Col("ID_ARBRE", "Int32", True) & Config.GenCol("STATUT", "Int32", "UpdateStatut", "")) &
            Config.Table("DIAGNOSTIC", Config.Col("ID_DIAGNOSTIC", "Int32", True) & Config.Col("ID_ARBRE", "Int32") & Config.Col("DT_OBSERVATION", "DateTime") &
                Config.Col("STADE_DEVELOP", "Int32") & Config.Col("ETAT_PHYSIOLOGIQUE", "Int32") & Config.Col("FORME", "Int32")) &
            Config.Table("ETAT", Config.Col("ID_ETAT", "Int32", True) & Config.Col("ID_DIAGNOSTIC", "Int32") & Config.Col("CHARPENTE", "Int32") &
                Config.GenCol("ESPERANCE_VIE", "Int32", "UpdateEsperanceVie", "relation=""REL_DIAGNOSTIC_ETAT""")),
            Config.Relation("REL_ARBRE_DIAGNOSTIC", "ARBRE", "ID_ARBRE", "DIAGNOSTIC", "ID_ARBRE") &
            Config.Relation("REL_DIAGNOSTIC_ETAT", "DIAGNOSTIC", "ID_DIAGNOSTIC", "ETAT", "ID_DIAGNOSTIC"))
    End Function

    ''' <summary>UpdateStatut reads the latest diagnostic (by DT_OBSERVATION, whatever the row
    ''' order): 20 once stage, physiological state and form are filled, 22 for a felled (62) or dead
    ''' (68) tree or a described framework (CHARPENTE of its first state).</summary>
    <Fact>
    Public Sub StatutFollowsTheLatestDiagnostic()
        Dim ds = Arbres()
        Dim arbre = Config.Add(ds("ARBRE"), "ID_ARBRE", 1)
        Config.Add(ds("DIAGNOSTIC"), "ID_DIAGNOSTIC", 1, "ID_ARBRE", 1, "DT_OBSERVATION", #6/1/2020#, "STADE_DEVELOP", 1, "ETAT_PHYSIOLOGIQUE", 1, "FORME", 1)
        Config.Add(ds("DIAGNOSTIC"), "ID_DIAGNOSTIC", 2, "ID_ARBRE", 1, "DT_OBSERVATION", #6/1/2019#, "STADE_DEVELOP", 68, "ETAT_PHYSIOLOGIQUE", 1, "FORME", 62)
        arbre.Update()
        Assert.Equal(20, arbre("STATUT"))

        Config.Add(ds("DIAGNOSTIC"), "ID_DIAGNOSTIC", 3, "ID_ARBRE", 1, "DT_OBSERVATION", #6/1/2021#, "STADE_DEVELOP", 1, "ETAT_PHYSIOLOGIQUE", 1, "FORME", 62)
        arbre.Update()
        Assert.Equal(22, arbre("STATUT"))
    End Sub

    ''' <summary>A diagnostic without DT_OBSERVATION beside a dated one: the status is still computed.</summary>
    <Fact>
    Public Sub StatutWithAnUndatedDiagnostic()
        Dim ds = Arbres()
        Dim arbre = Config.Add(ds("ARBRE"), "ID_ARBRE", 1)
        Config.Add(ds("DIAGNOSTIC"), "ID_DIAGNOSTIC", 1, "ID_ARBRE", 1, "DT_OBSERVATION", #6/1/2020#, "STADE_DEVELOP", 1, "ETAT_PHYSIOLOGIQUE", 1, "FORME", 1)
        Config.Add(ds("DIAGNOSTIC"), "ID_DIAGNOSTIC", 2, "ID_ARBRE", 1, "STADE_DEVELOP", 1, "ETAT_PHYSIOLOGIQUE", 1, "FORME", 1)
        arbre.Update()
        Assert.Equal(20, arbre("STATUT"))
    End Sub

    ''' <summary>UpdateEsperanceVie clears the life expectancy of a state whose diagnostic says
    ''' felled or dead, and keeps it otherwise.</summary>
    <Fact>
    Public Sub EsperanceVieClearedForAFelledTree()
        Dim ds = Arbres()
        Config.Add(ds("DIAGNOSTIC"), "ID_DIAGNOSTIC", 1, "ID_ARBRE", 1, "FORME", 1, "STADE_DEVELOP", 1)
        Config.Add(ds("DIAGNOSTIC"), "ID_DIAGNOSTIC", 2, "ID_ARBRE", 1, "FORME", 62, "STADE_DEVELOP", 1)
        Dim vivant = Config.Add(ds("ETAT"), "ID_ETAT", 1, "ID_DIAGNOSTIC", 1, "ESPERANCE_VIE", 30)
        Dim abattu = Config.Add(ds("ETAT"), "ID_ETAT", 2, "ID_DIAGNOSTIC", 2, "ESPERANCE_VIE", 30)
        vivant.Update()
        abattu.Update()
        Assert.Equal(30, vivant("ESPERANCE_VIE"))
        Assert.IsType(Of DBNull)(abattu("ESPERANCE_VIE"))
    End Sub
End Class
