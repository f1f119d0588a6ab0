''' <summary>
''' Layout of the tree sheet PDF (template XML /Template/...): the same settings as the engine's
''' PDF template.
''' </summary>
Public Class FicheArbreTemplate
    Inherits Engine.PDFTemplate
End Class

''' <summary>
''' One text zone of the tree sheet PDF.
''' </summary>
Public Class FicheArbreTemplateZone
    Inherits Engine.PDFTemplateZone

    Public Sub New(ByVal format As iTextSharp.text.Rectangle, ByVal dimensions() As Single)
        MyBase.New(format, dimensions)
    End Sub
End Class
