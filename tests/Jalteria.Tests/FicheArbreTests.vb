Imports System.IO
Imports System.Xml.Serialization
Imports Welvoto.Topoforms

''' <summary>The tree sheet's data goes to its XSLT as XML with root Report (XmlSerializer).</summary>
Public Class FicheArbreTests
    ''' <summary>
    ''' Serialises one FicheArbreData holding one intervention, then checks its element paths under
    ''' /Report.
    ''' </summary>
    <Fact>
    Public Sub FicheArbreDataSerializesAsReport()
        Dim data As New FicheArbreData With {.idArbre = "12", .nomComplet = "Tilia cordata", .listUg = "UG1,UG2"}
        data.Interventions.Add(New InterventionData With {.nom = "Taille", .dtEffectuee = "01.02.2020"})
        Dim sw As New StringWriter
        ' The XmlRootAttribute passed here renames the root element to Report.
        Call New XmlSerializer(GetType(FicheArbreData), New XmlRootAttribute("Report")).Serialize(sw, data)
        Dim doc As New XmlDocument
        doc.LoadXml(sw.ToString)

        Assert.Equal("12", doc.SelectSingleNode("/Report/idArbre").InnerText)
        Assert.Equal("UG1,UG2", doc.SelectSingleNode("/Report/listUg").InnerText)
        ' photoRef is never set here, yet its element is still written.
        Assert.NotNull(doc.SelectSingleNode("/Report/photoRef"))
        Assert.Equal("Taille", doc.SelectSingleNode("/Report/Interventions/InterventionData/nom").InnerText)
        ' dtAFaire is not set either, and it comes out as an element with empty text.
        Assert.Equal("", doc.SelectSingleNode("/Report/Interventions/InterventionData/dtAFaire").InnerText)
    End Sub
End Class
