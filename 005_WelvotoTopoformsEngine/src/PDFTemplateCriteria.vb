''' <summary>
''' Holds one Criteria entry of a template, as filled in by GetTemplate.
''' </summary>
Public Class PDFTemplateCriteria

    Public clause As String
    Public layerName As String
    Public layerId As String

End Class
