''' <summary>
''' Pairs a numeric id with a label for categories and interventions; each new category also gets
''' its own empty ArrayList, so typeIntervention starts non-Nothing.
''' </summary>
Friend Class clsCategorie
    Friend idParam As Long
    Friend libelle As String
    Friend typeIntervention As ArrayList
    ' -- OK Mig 10.0 --

    Friend Sub New(ByVal id As Long, ByVal nom As String)
        idParam = id
        libelle = nom
        typeIntervention = New ArrayList
    End Sub
End Class

Friend Class clsIntervention
    Friend idParam As Long
    Friend libelle As String
    Friend Sub New(ByVal id As Long, ByVal nom As String)
        idParam = id
        libelle = nom
    End Sub
End Class
