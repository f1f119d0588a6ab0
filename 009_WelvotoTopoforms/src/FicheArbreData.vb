''' <summary>
''' The data of a tree sheet, serialized by XmlSerializer (root element Report) and laid out by the
''' sheet's XSLT.
''' </summary>
Public Class FicheArbreData
    Public idArbre As String
    Public genereLe As String
    Public noInventaire As String
    Public parcelle As String
    Public dtPlantation As String
    Public dtPlantationEstimee As String
    Public remarques As String
    Public nomComplet As String
    Public nomFrancais As String
    Public adresse As String
    Public routeCantonale As String
    Public noRequeteAb As String
    Public typeDommage As String
    Public dtDommage As String
    Public photoRef As String = String.Empty
    Public listUg As String
    Public circonference As String
    Public dtCirconference As String
    Public modeGestion As String
    Public tailleCouronne As String
    Public dttailleCouronne As String
    Public hauteurTotale As String
    Public dthauteurTotale As String
    Public carte As String
    Public titreCarte As String
    Public Interventions As New List(Of InterventionData)
End Class

''' <summary>
''' One intervention of the tree's UGs on the tree sheet.
''' </summary>
Public Class InterventionData
    Public dtAFaire As String = String.Empty
    Public dtEffectuee As String
    Public nom As String
    Public type As String
    Public statut As String
End Class
