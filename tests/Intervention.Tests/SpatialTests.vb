Imports System.Xml
Imports ArcMapHost
Imports Welvoto.Topoforms

''' <summary>Generators that query the map's layers, on the shipped thematic's UG and trees.</summary>
Public Class SpatialTests

    ''' <summary>SpatialQueryCount, on loading a UG, counts the manager's current trees inside it.</summary>
    <Fact>
    Public Sub SpatialQueryCountCountsTheCurrentTreesOfTheUg()
        Dim h As MapHost = StartHost()
        ' CurrentFormStatus is shared engine state that this test changes, so its earlier value is
        ' kept here and put back in Finally.
        Dim status = Engine.App.CurrentFormStatus
        Try
            ' The manager combo is set because the count only covers the chosen manager's trees.
            Combo(h, 0, 1).SelectedItem = "Ville"
            ' This is the engine's own UG table from the extension's workspace, whose rows the
            ' generators read and write. It differs from the ESRI tables that Host.Rows opens.
            Dim ugs As Engine.Data.ITable = CType(h.Extension, ExtensionJALTERIA.Extension).Workspace.Dataset("").Tables("UG")
            Dim ug = ugs.Select("ID_UG=1", "", -1)(0)
            Dim doc As New XmlDocument
            doc.LoadXml("<g table_name=""ARBRE""/>")
            Dim count As New Data.SpatialQueryCount
            ' The generator takes its settings from the element's attributes; here that is only
            ' table_name, the table of the counted features.
            count.Create(Nothing, doc.DocumentElement)
            ' Zeroed so that the expected 3 can only come from SetValue.
            ug("NB_CALCULE") = 0
            ' The loading status is set only around SetValue, and Finally restores the saved
            ' value.
            Engine.App.CurrentFormStatus = Engine.App.enumFormStatus.IsLoading
            count.SetValue(ugs.Column("NB_CALCULE"), ug)
            Assert.Equal(3, ug("NB_CALCULE"))
        Finally
            Engine.App.CurrentFormStatus = status
            h.Close()
        End Try
    End Sub

    ''' <summary>SpatialqueryCentroid names a UG after the tree at its centroid (the expression's
    ''' [field]); with unique set and no tree there, the invalid value.</summary>
    <Theory>
    <InlineData("", "Arbre A0002")>
    <InlineData("ID_ARBRE = 1", "-99999")>
    Public Sub SpatialqueryCentroidTakesTheTreeAtTheCentroid(ByVal filter As String, ByVal expected As String)
        Dim h As MapHost = StartHost()
        Try
            Dim ugs As Engine.Data.ITable = CType(h.Extension, ExtensionJALTERIA.Extension).Workspace.Dataset("").Tables("UG")
            Dim ug = ugs.Select("ID_UG=1", "", -1)(0)
            Dim doc As New XmlDocument
            doc.LoadXml("<g table_name=""ARBRE"" column_name=""Arbre [NO_INVENTAIRE]"" unique=""true""/>")
            ' The filter is added after parsing so that each InlineData row can supply it. With an
            ' empty filter, the tree at the centroid fills [NO_INVENTAIRE] and gives Arbre A0002.
            ' With ID_ARBRE = 1, no tree is left there, and because unique is set the column gets
            ' -99999.
            doc.DocumentElement.SetAttribute("filter", filter)
            Dim centroid As New Data.SpatialqueryCentroid
            centroid.Create(Nothing, doc.DocumentElement)
            ' Cleared so that an earlier address cannot pass for the generator's result.
            ug("ADRESSE") = DBNull.Value
            centroid.SetValue(ugs.Column("ADRESSE"), ug)
            Assert.Equal(expected, ug("ADRESSE"))
        Finally
            h.Close()
        End Try
    End Sub

    ''' <summary>MaxFromTable takes, among the rows its where clause finds for the row ([field]),
    ''' the value of the one with the highest sort column.</summary>
    <Fact>
    Public Sub MaxFromTableTakesTheLatestLinkedRow()
        Dim h As MapHost = StartHost()
        Try
            Dim ugs As Engine.Data.ITable = CType(h.Extension, ExtensionJALTERIA.Extension).Workspace.Dataset("").Tables("UG")
            Dim ug = ugs.Select("ID_UG=1", "", -1)(0)
            Dim doc As New XmlDocument
            ' [ID_UG] is replaced from the row, so for UG 1 the clause becomes ID_UG = 1. Among
            ' the UG_ARBRE rows it finds, the one with the highest OBJECTID gives ID_ARBRE, which
            ' is expected to be 3.
            doc.LoadXml("<g table_name=""UG_ARBRE"" column_name=""ID_ARBRE"" max_column_name=""OBJECTID"" where_clause=""ID_UG = [ID_UG]""/>")
            Dim max As New Data.MaxFromTable
            max.Create(Nothing, doc.DocumentElement)
            ug("ID_ARBRE") = DBNull.Value
            max.SetValue(ugs.Column("ID_ARBRE"), ug)
            Assert.Equal(3, ug("ID_ARBRE"))
        Finally
            h.Close()
        End Try
    End Sub

    ''' <summary>
    ''' values holds field names and their values in turn. i steps by 2, so values(i) is a name and
    ''' values(i + 1) is its value, written to a new row of the ESRI table.
    ''' </summary>
    Private Shared Sub Store(ByVal h As MapHost, ByVal table As String, ByVal ParamArray values() As Object)
        Dim t As ESRI.ArcGIS.Geodatabase.ITable = CType(h.Workspace, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace).OpenTable(table)
        Dim r As ESRI.ArcGIS.Geodatabase.IRow = t.CreateRow()
        For i As Integer = 0 To values.Length - 1 Step 2
            r.Value(r.Fields.FindField(CStr(values(i)))) = values(i + 1)
        Next
        r.Store()
    End Sub

    ''' <summary>UpdateCirconference takes the latest measure: the circumference table's, or the
    ''' state of a later diagnostic.</summary>
    <Theory>
    <InlineData(2021, 95.0)>
    <InlineData(2019, 80.0)>
    Public Sub UpdateCirconferenceTakesTheLatestMeasure(ByVal diagnosticYear As Integer, ByVal expected As Double)
        Dim h As MapHost = StartHost()
        Try
            ' The Store calls need an edit session, and StopEditing(False) in Finally discards
            ' them.
            h.Editor.StartEditing(h.Workspace)
            Store(h, "CIRCONFERENCE", "ID_ARBRE", 1, "DT_OBSERVATION", #6/1/2020#, "CIRC_1M", 80.0)
            ' Diagnostic 1 on tree 1 is dated in diagnosticYear, and its ETAT row carries 95,
            ' while the circumference row carries 80 observed in 2020. A diagnostic in 2021 is the
            ' later measure and gives 95; with 2019, the circumference row is later and gives 80.
            Store(h, "DIAGNOSTIC", "ID_DIAGNOSTIC", 1, "ID_ARBRE", 1, "DT_OBSERVATION", New Date(diagnosticYear, 6, 1))
            Store(h, "ETAT", "ID_DIAGNOSTIC", 1, "CIRC_1M", 95.0)
            Dim arbres As Engine.Data.ITable = CType(h.Extension, ExtensionJALTERIA.Extension).Workspace.Dataset("").Tables("ARBRE")
            Dim arbre = arbres.Select("ID_ARBRE=1", "", -1)(0)
            Dim doc As New XmlDocument
            doc.LoadXml("<g/>")
            Dim circ As New Data.UpdateCirconference
            circ.Create(Nothing, doc.DocumentElement)
            ' The element has no attributes; the result lands in the column passed, PARCELLE here,
            ' and is read back as a Double.
            circ.SetValue(arbres.Column("PARCELLE"), arbre)
            Assert.Equal(expected, CDbl(arbre("PARCELLE")))
        Finally
            h.Editor.StopEditing(False)
            h.Close()
        End Try
    End Sub

    ''' <summary>CreerNomUG names a UG UG_manager_type_counter from the manager's TYPE_UG row and
    ''' advances the counter; a name holding the type already is kept.</summary>
    <Fact>
    Public Sub CreerNomUGCountsPerManagerAndType()
        Dim h As MapHost = StartHost()
        Try
            Combo(h, 0, 1).SelectedItem = "Canton"
            Dim ugs As Engine.Data.ITable = CType(h.Extension, ExtensionJALTERIA.Extension).Workspace.Dataset("").Tables("UG")
            Dim ug = ugs.Select("ID_UG=1", "", -1)(0)
            Dim doc As New XmlDocument
            doc.LoadXml("<g ug_codetype_column_name=""CODE_TY_UG"" ug_codegest_column_name=""CODE_GESTIONNAIRE"" typeug_table_name=""TYPE_UG"" typeug_code_column_name=""CODE_DEBUT"" typeug_codetype_column_name=""CODE_TY_UG""/>")
            Dim nom As New Data.CreerNomUG
            nom.Create(Nothing, doc.DocumentElement)
            ' This type, together with CANTON from the chosen manager, forms the UG_CANTON_ARBRE
            ' prefix.
            ug("CODE_TY_UG") = "ARBRE"
            Dim names As New List(Of String)
            For i As Integer = 1 To 2
                ' NOM is emptied before each of the first two calls, so each call makes a new name
                ' and advances the counter: 0001, then 0002.
                ug("NOM") = DBNull.Value
                nom.SetValue(ugs.Column("NOM"), ug)
                names.Add(CStr(ug("NOM")))
            Next
            ' The third call runs without emptying NOM; the name already holds the type, so it is
            ' kept and stays 0002.
            nom.SetValue(ugs.Column("NOM"), ug)
            names.Add(CStr(ug("NOM")))
            Assert.Equal({"UG_CANTON_ARBRE_0001", "UG_CANTON_ARBRE_0002", "UG_CANTON_ARBRE_0002"}, names)
        Finally
            h.Close()
        End Try
    End Sub
End Class
