Imports System.Collections.Generic
Imports System.Globalization

''' <summary>
''' A PDF template read by PDFBuild.GetTemplate from template.xml: page format and margins (points),
''' whether template.pdf is laid under the report, the font, the text zones, and the optional map
''' service and merge settings.
''' </summary>
Public Class PDFTemplate

    Public Format As iTextSharp.text.Rectangle = iTextSharp.text.PageSize.A4
    Public MarginLeft As Single
    Public MarginRight As Single
    Public MarginTop As Single
    Public MarginBottom As Single
    Public UseModel As Boolean
    Public Font As New PDFTemplateFont
    Public TextDateZones As New List(Of PDFTemplateZone)
    Public TextPageZones As New List(Of PDFTemplateZone)
    Public TextZones As New List(Of PDFTemplateZone)

    Public useCartoService As Boolean
    Public backgroundService As String = String.Empty
    Public mainService As String = String.Empty
    Public mainUser As String = String.Empty
    Public mainPassword As String = String.Empty
    Public referer As String = String.Empty
    Public tokenService As String = String.Empty
    Public usePortal As Boolean
    Public addLegend As Boolean
    Public imageSize As Integer
    Public imageFactor As Double
    Public showLayers As String = String.Empty
    Public criterias As New List(Of PDFTemplateCriteria)

    Public mergePDF As Boolean
    Public addTemplateToMergePDF As Boolean
    Public pdfFieldNames As New List(Of String)
    Public pdfNames As New List(Of String)

    ''' <summary>
    ''' Width and height of the page format, in points.
    ''' </summary>
    Public ReadOnly Property Dimensions() As Single()
        Get
            Return New Single() {Format.Width, Format.Height}
        End Get
    End Property

    ''' <summary>
    ''' A page size name of iTextSharp.text.PageSize ("A4", "A3", "LETTER"...).
    ''' </summary>
    Public Sub SetFormat(ByVal value As String)
        Format = iTextSharp.text.PageSize.GetRectangle(value.Trim())
    End Sub

    ''' <summary>
    ''' Left, right, top and bottom margins in points, separated by ";" or ",".
    ''' </summary>
    Public Sub SetMargins(ByVal value As String)
        Dim parts() As String = value.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        MarginLeft = ToSingle(parts(0))
        MarginRight = ToSingle(parts(1))
        MarginTop = ToSingle(parts(2))
        MarginBottom = ToSingle(parts(3))
    End Sub

    Public Sub SetUseModel(ByVal value As String)
        UseModel = CBool(value.Trim())
    End Sub

    Friend Shared Function ToSingle(ByVal value As String) As Single
        Return Single.Parse(value.Trim(), CultureInfo.InvariantCulture)
    End Function

End Class

''' <summary>
''' The font of a template: a folder registered with the font factory and a font name in it.
''' </summary>
Public Class PDFTemplateFont
    Public FontDirectory As String = String.Empty
    Public FontName As String = String.Empty

    Public Sub SetFontDirectory(ByVal value As String)
        FontDirectory = value.Trim()
    End Sub

    Public Sub SetFontName(ByVal value As String)
        FontName = value.Trim()
    End Sub
End Class

''' <summary>
''' One text zone of a template. Positions are in points, measured from the page side named by
''' "from" (left, right, center for X; bottom, top, middle for Y).
''' </summary>
Public Class PDFTemplateZone

    Public Text As String = String.Empty
    Public FontSize As Integer = 10
    Public Alignement As Integer = iTextSharp.text.pdf.PdfContentByte.ALIGN_LEFT
    Public PositionX As Single
    Public PositionY As Single
    Public Rotation As Single
    Public FontColor() As Integer = New Integer() {0, 0, 0}

    Private m_pFormat As iTextSharp.text.Rectangle
    Private m_pDimensions() As Single

    Public Sub New(ByVal format As iTextSharp.text.Rectangle, ByVal dimensions() As Single)
        m_pFormat = format
        m_pDimensions = dimensions
    End Sub

    Public Sub SetFontSize(ByVal value As String)
        FontSize = CInt(PDFTemplate.ToSingle(value))
    End Sub

    ''' <summary>
    ''' left, center or right.
    ''' </summary>
    Public Sub SetAlignement(ByVal value As String)
        Select Case value.Trim().ToLowerInvariant()
            Case "center", "centre" : Alignement = iTextSharp.text.pdf.PdfContentByte.ALIGN_CENTER
            Case "right", "droite" : Alignement = iTextSharp.text.pdf.PdfContentByte.ALIGN_RIGHT
            Case Else : Alignement = iTextSharp.text.pdf.PdfContentByte.ALIGN_LEFT
        End Select
    End Sub

    Public Sub SetPositionX(ByVal from As String, ByVal value As String)
        PositionX = Place(from, PDFTemplate.ToSingle(value), m_pDimensions(0), "right")
    End Sub

    Public Sub SetPositionY(ByVal from As String, ByVal value As String)
        PositionY = Place(from, PDFTemplate.ToSingle(value), m_pDimensions(1), "top")
    End Sub

    Public Sub SetRotation(ByVal value As String)
        Rotation = PDFTemplate.ToSingle(value)
    End Sub

    ''' <summary>
    ''' Red, green and blue (0-255) separated by ";" or ",".
    ''' </summary>
    Public Sub SetFontColor(ByVal value As String)
        Dim parts() As String = value.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        FontColor = New Integer() {CInt(parts(0).Trim()), CInt(parts(1).Trim()), CInt(parts(2).Trim())}
    End Sub

    Private Shared Function Place(ByVal from As String, ByVal value As Single, ByVal size As Single, ByVal farSide As String) As Single
        Select Case from.Trim().ToLowerInvariant()
            Case farSide : Return size - value
            Case "center", "middle" : Return size / 2 + value
            Case Else : Return value
        End Select
    End Function

End Class
