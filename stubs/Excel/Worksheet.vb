' Stand-in for the Excel host program: the sheet, range and format objects reached from
' "Excel.Application", with only the members Welvoto.Excel.clsExcel calls by name. Excel's own
' constants (XlLineStyle, XlBorderWeight, alignments, orientation) are turned into ClosedXML styles.

<ComVisible(True)>
Public Class Worksheet
    Private ReadOnly _app As Application
    Friend ReadOnly Sheet As IXLWorksheet

    Friend Sub New(ByVal app As Application, ByVal sheet As IXLWorksheet)
        _app = app
        Me.Sheet = sheet
    End Sub

    Public Property Name As String
        Get
            Return Sheet.Name
        End Get
        Set(ByVal value As String)
            Sheet.Name = value
        End Set
    End Property

    Public ReadOnly Property Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
        Get
            Return New Range(_app, Sheet.Range(RowIndex, ColumnIndex, RowIndex, ColumnIndex))
        End Get
    End Property

    ' The block spanning both corner cells.
    Public ReadOnly Property Range(ByVal Cell1 As Range, ByVal Cell2 As Range) As Range
        Get
            Return New Range(_app, Sheet.Range(Cell1.Rng.RangeAddress.FirstAddress, Cell2.Rng.RangeAddress.LastAddress))
        End Get
    End Property

    ' Cells holding a value or a format; A1 on an empty sheet.
    Public ReadOnly Property UsedRange As Range
        Get
            Dim used As IXLRange = Sheet.RangeUsed(XLCellsUsedOptions.All)
            Return New Range(_app, If(used, Sheet.Range("A1")))
        End Get
    End Property

    Public ReadOnly Property PageSetup As PageSetup
        Get
            Return New PageSetup(Sheet.PageSetup)
        End Get
    End Property
End Class

<ComVisible(True)>
Public Class Range
    Private ReadOnly _app As Application
    Friend ReadOnly Rng As IXLRange

    Friend Sub New(ByVal app As Application, ByVal rng As IXLRange)
        _app = app
        Me.Rng = rng
    End Sub

    Public Function [Select]() As Object
        _app.Selection = Me
        Return True
    End Function

    ' Text is read as Excel reads typed text under the thread's culture: "12.5" becomes a number.
    ' Reading gives Nothing for an empty cell, Double for a number, else the value.
    Public Property Value As Object
        Get
            Dim v As XLCellValue = Rng.FirstCell().Value
            If v.IsBlank Then Return Nothing
            If v.IsNumber Then Return v.GetNumber()
            If v.IsText Then Return v.GetText()
            If v.IsBoolean Then Return v.GetBoolean()
            If v.IsDateTime Then Return v.GetDateTime()
            Return v.ToString()
        End Get
        Set(ByVal value As Object)
            Dim number As Double
            Dim v As XLCellValue = CStr(value)
            If Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.CurrentCulture, number) AndAlso Not Double.IsNaN(number) AndAlso Not Double.IsInfinity(number) Then v = number
            For Each cell As IXLCell In Rng.Cells()
                cell.Value = v
            Next
        End Set
    End Property

    Public ReadOnly Property Font As Font
        Get
            Return New Font(Rng)
        End Get
    End Property

    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(Rng)
        End Get
    End Property

    Public ReadOnly Property Borders(ByVal Index As Object) As Border
        Get
            Return New Border(Rng, CInt(Index))
        End Get
    End Property

    Public Function Merge() As Object
        Rng.Merge()
        Return Nothing
    End Function

    ' xlGeneral 1, xlLeft -4131, xlCenter -4108, xlRight -4152, xlFill 5, xlJustify -4130,
    ' xlCenterAcrossSelection 7, xlDistributed -4117.
    Public WriteOnly Property HorizontalAlignment As Object
        Set(ByVal value As Object)
            Dim align As XLAlignmentHorizontalValues
            Select Case CInt(value)
                Case -4131 : align = XLAlignmentHorizontalValues.Left
                Case -4108 : align = XLAlignmentHorizontalValues.Center
                Case -4152 : align = XLAlignmentHorizontalValues.Right
                Case 5 : align = XLAlignmentHorizontalValues.Fill
                Case -4130 : align = XLAlignmentHorizontalValues.Justify
                Case 7 : align = XLAlignmentHorizontalValues.CenterContinuous
                Case -4117 : align = XLAlignmentHorizontalValues.Distributed
                Case Else : align = XLAlignmentHorizontalValues.General
            End Select
            Rng.Style.Alignment.Horizontal = align
        End Set
    End Property

    ' xlTop 1, xlCenter -4108, xlBottom -4107, xlJustify -4130, xlDistributed -4117.
    Public WriteOnly Property VerticalAlignment As Object
        Set(ByVal value As Object)
            Dim align As XLAlignmentVerticalValues
            Select Case CInt(value)
                Case 1 : align = XLAlignmentVerticalValues.Top
                Case -4108 : align = XLAlignmentVerticalValues.Center
                Case -4130 : align = XLAlignmentVerticalValues.Justify
                Case -4117 : align = XLAlignmentVerticalValues.Distributed
                Case Else : align = XLAlignmentVerticalValues.Bottom
            End Select
            Rng.Style.Alignment.Vertical = align
        End Set
    End Property

    Public ReadOnly Property EntireColumn As Range
        Get
            Dim first As Integer = Rng.RangeAddress.FirstAddress.ColumnNumber
            Dim last As Integer = Rng.RangeAddress.LastAddress.ColumnNumber
            Return New Range(_app, Rng.Worksheet.Range(1, first, XLHelper.MaxRowNumber, last))
        End Get
    End Property

    ' Fits each column of the range to its contents.
    Public Function AutoFit() As Object
        For Each column As IXLRangeColumn In Rng.Columns()
            column.WorksheetColumn().AdjustToContents()
        Next
        Return True
    End Function
End Class

<ComVisible(True)>
Public Class Font
    Private ReadOnly _rng As IXLRange

    Friend Sub New(ByVal rng As IXLRange)
        _rng = rng
    End Sub

    Public WriteOnly Property Bold As Boolean
        Set(ByVal value As Boolean)
            _rng.Style.Font.Bold = value
        End Set
    End Property

    Public WriteOnly Property Italic As Boolean
        Set(ByVal value As Boolean)
            _rng.Style.Font.Italic = value
        End Set
    End Property

    ' Excel colours are OLE values: red in the low byte, then green, then blue.
    Public WriteOnly Property Color As Integer
        Set(ByVal value As Integer)
            _rng.Style.Font.FontColor = Interior.FromOle(value)
        End Set
    End Property
End Class

<ComVisible(True)>
Public Class Interior
    Private ReadOnly _rng As IXLRange

    Friend Sub New(ByVal rng As IXLRange)
        _rng = rng
    End Sub

    Public WriteOnly Property Color As Integer
        Set(ByVal value As Integer)
            _rng.Style.Fill.BackgroundColor = FromOle(value)
        End Set
    End Property

    Friend Shared Function FromOle(ByVal value As Integer) As XLColor
        Return XLColor.FromArgb(value And &HFF, (value >> 8) And &HFF, (value >> 16) And &HFF)
    End Function
End Class

' One edge of a range: xlEdgeLeft 7, xlEdgeTop 8, xlEdgeBottom 9, xlEdgeRight 10. Excel draws an
' edge from a line style and a weight; ClosedXML keeps one border style, so each setting is
' combined with the other half read back from the edge.
<ComVisible(True)>
Public Class Border
    Private ReadOnly _rng As IXLRange
    Private ReadOnly _index As Integer

    ' XLBorderStyleValues, XlLineStyle, XlBorderWeight (xlHairline 1, xlThin 2, xlMedium -4138, xlThick 4).
    Private Shared ReadOnly Styles As Object(,) = {
        {XLBorderStyleValues.Thin, 1, 2}, {XLBorderStyleValues.Hair, 1, 1},
        {XLBorderStyleValues.Medium, 1, -4138}, {XLBorderStyleValues.Thick, 1, 4},
        {XLBorderStyleValues.Dashed, -4115, 2}, {XLBorderStyleValues.MediumDashed, -4115, -4138},
        {XLBorderStyleValues.Dotted, -4118, 2}, {XLBorderStyleValues.DashDot, 4, 2},
        {XLBorderStyleValues.MediumDashDot, 4, -4138}, {XLBorderStyleValues.DashDotDot, 5, 2},
        {XLBorderStyleValues.MediumDashDotDot, 5, -4138}, {XLBorderStyleValues.Double, -4119, 4},
        {XLBorderStyleValues.SlantDashDot, 13, -4138}, {XLBorderStyleValues.None, -4142, 2}}

    Friend Sub New(ByVal rng As IXLRange, ByVal index As Integer)
        _rng = rng
        _index = index
    End Sub

    Public WriteOnly Property LineStyle As Object
        Set(ByVal value As Object)
            Apply(CInt(value), CInt(Styles(Current(), 2)))
        End Set
    End Property

    Public WriteOnly Property Weight As Object
        Set(ByVal value As Object)
            Apply(CInt(Styles(Current(), 1)), CInt(value))
        End Set
    End Property

    ' Row of Styles for the edge as it stands (Thin when the edge has no line yet).
    Private Function Current() As Integer
        Dim border As IXLBorder = _rng.FirstCell().Style.Border
        Dim style As XLBorderStyleValues
        Select Case _index
            Case 7 : style = border.LeftBorder
            Case 8 : style = border.TopBorder
            Case 9 : style = border.BottomBorder
            Case 10 : style = border.RightBorder
            Case Else : Throw New NotSupportedException("Borders(" & _index & ")")
        End Select
        For i As Integer = 0 To Styles.GetLength(0) - 1
            If CType(Styles(i, 0), XLBorderStyleValues) = style AndAlso style <> XLBorderStyleValues.None Then Return i
        Next
        Return 0
    End Function

    ' The style for the line style at that weight, else at its usual weight.
    Private Sub Apply(ByVal lineStyle As Integer, ByVal weight As Integer)
        Dim found As Integer = -1
        For i As Integer = Styles.GetLength(0) - 1 To 0 Step -1
            If CInt(Styles(i, 1)) = lineStyle AndAlso (found < 0 OrElse CInt(Styles(i, 2)) = weight) Then found = i
        Next
        If found < 0 Then Throw New ArgumentException("LineStyle " & lineStyle)
        Dim style As XLBorderStyleValues = CType(Styles(found, 0), XLBorderStyleValues)
        Select Case _index
            Case 7 : _rng.Style.Border.LeftBorder = style
            Case 8 : _rng.Style.Border.TopBorder = style
            Case 9 : _rng.Style.Border.BottomBorder = style
            Case 10 : _rng.Style.Border.RightBorder = style
        End Select
    End Sub
End Class

<ComVisible(True)>
Public Class PageSetup
    Private ReadOnly _setup As IXLPageSetup

    Friend Sub New(ByVal setup As IXLPageSetup)
        _setup = setup
    End Sub

    ' xlPortrait 1, xlLandscape 2.
    Public WriteOnly Property Orientation As Object
        Set(ByVal value As Object)
            _setup.PageOrientation = If(CInt(value) = 2, XLPageOrientation.Landscape, XLPageOrientation.Portrait)
        End Set
    End Property

    ' Rows such as "$1:$2" repeated at the top of each printed page.
    Public WriteOnly Property PrintTitleRows As String
        Set(ByVal value As String)
            _setup.SetRowsToRepeatAtTop(value)
        End Set
    End Property
End Class
