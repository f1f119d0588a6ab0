Imports System.Xml
Imports ArcMapHost
Imports Welvoto.Topoforms

''' <summary>The thematic's preferences and the row request Tool.QueryTable, in the started host.</summary>
Public Class ToolTests

    ''' <summary>
    ''' Checks two values that Preferences.Property returns while the started host is open; h.Close
    ''' sits in Finally so a failed assertion still shuts the host down.
    ''' </summary>
    <Fact>
    Public Sub PreferencesHoldTheThematicsSettings()
        Dim h As MapHost = StartHost()
        Try
            Assert.Equal("FicheArbre.xslt", Preferences.Property("fichearbre_templatexslt"))
            Assert.Equal("..\Rapports\", Preferences.Property("report_save_path"))
        Finally
            h.Close()
        End Try
    End Sub

    ''' <summary>QueryTable lists PARAMETRE rows for the chosen category ([exp_CATEGORIE]) and
    ''' keeps one row per value of its distinct column.</summary>
    <Fact>
    Public Sub QueryTableListsTheTypesOfTheChosenCategory()
        Dim h As MapHost = StartHost()
        Try
            ' The category list depends on the chosen actor (see ToolbarIntTests), so the actor is
            ' set first; choosing Abattage is what gives the [exp_CATEGORIE] token its value.
            Combo(h, 0, 0).SelectedItem = "Dupont - Marie"
            Combo(h, 3, 0).SelectedItem = "Abattage"
            Dim doc As New XmlDocument
            doc.LoadXml("<q dataset_name="""" table_name=""PARAMETRE"" query_node=""f""><f assembly_name=""WelvotoTopoformsEngineData"" " &
                "class_name=""Welvoto.Topoforms.Engine.Tool.QueryFilter"" where_clause=""COLONNE='[exp_CATEGORIE]'"" sort_order=""ORDRE""/></q>")
            Dim types As New Tool.QueryTable
            types.Create(CType(h.Extension, Engine.IObject), doc.DocumentElement)
            ' The expected order 354, 356, 355 is not numeric: it comes from sort_order ORDRE.
            Assert.Equal({"354", "356", "355"}, types.GetRows(Nothing).Select(Function(r) CStr(r("ID_PARAM"))))

            ' For the second query, column_distinct is set and query_node is cleared, so no where
            ' clause applies; the PARAMETRE rows collapse to one per COLONNE value, which gives 9.
            doc.DocumentElement.SetAttribute("column_distinct", "COLONNE")
            Dim colonnes As New Tool.QueryTable
            doc.DocumentElement.SetAttribute("query_node", "")
            colonnes.Create(CType(h.Extension, Engine.IObject), doc.DocumentElement)
            Assert.Equal(9, colonnes.GetRows(Nothing).Length)
        Finally
            h.Close()
        End Try
    End Sub
End Class
