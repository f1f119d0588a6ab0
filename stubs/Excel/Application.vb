' Stand-in for the Excel host program: the "Excel.Application" automation object with only the
' members Welvoto.Excel.clsExcel calls by name. ClosedXML does the workbook work, so SaveAs writes
' a real .xlsx file. There is no window: Visible and UserControl are only kept.

<ComVisible(True), ProgId("Excel.Application")>
Public Class Application
    Public Property Visible As Boolean
    Public Property UserControl As Boolean
    Public Property DisplayAlerts As Boolean = True
    Public ReadOnly Property Workbooks As Workbooks
    ' The cell last selected, where ActiveWindow.FreezePanes splits the sheet.
    Friend Selection As Range

    Public Sub New()
        Workbooks = New Workbooks(Me)
    End Sub

    Public ReadOnly Property ActiveWindow As Window
        Get
            Return New Window(Me)
        End Get
    End Property

    Public Sub Quit()
        For Each book As Workbook In Workbooks.Items.ToArray()
            book.Close()
        Next
    End Sub
End Class

<ComVisible(True)>
Public Class Workbooks
    Private ReadOnly _app As Application
    Friend ReadOnly Items As New List(Of Workbook)

    Friend Sub New(ByVal app As Application)
        _app = app
    End Sub

    ' A new workbook holds one sheet, "Sheet1", which is active.
    Public Function Add() As Workbook
        Dim book As New XLWorkbook()
        book.AddWorksheet("Sheet1").TabActive = True
        Return Opened(book)
    End Function

    ' A missing or unreadable file throws, as Excel does.
    Public Function Open(ByVal Filename As String) As Workbook
        Return Opened(New XLWorkbook(Filename))
    End Function

    Private Function Opened(ByVal book As XLWorkbook) As Workbook
        Dim result As New Workbook(_app, book)
        Items.Add(result)
        Return result
    End Function
End Class

<ComVisible(True)>
Public Class Workbook
    Private ReadOnly _app As Application
    Friend ReadOnly Book As XLWorkbook

    Friend Sub New(ByVal app As Application, ByVal book As XLWorkbook)
        _app = app
        Me.Book = book
    End Sub

    Public ReadOnly Property Worksheets As Sheets
        Get
            Return New Sheets(_app, Me)
        End Get
    End Property

    ' Worksheets(name) or Worksheets(position, from 1) returns that one sheet.
    Public ReadOnly Property Worksheets(ByVal Index As Object) As Worksheet
        Get
            If TypeOf Index Is String Then Return New Worksheet(_app, Book.Worksheet(CStr(Index)))
            Return New Worksheet(_app, Book.Worksheet(CInt(Index)))
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            For Each sheet As IXLWorksheet In Book.Worksheets
                If sheet.TabActive Then Return New Worksheet(_app, sheet)
            Next
            Return New Worksheet(_app, Book.Worksheet(1))
        End Get
    End Property

    Public Sub SaveAs(ByVal Filename As String)
        Book.SaveAs(Filename)
    End Sub

    Public Sub Close()
        _app.Workbooks.Items.Remove(Me)
        Book.Dispose()
    End Sub
End Class

<ComVisible(True)>
Public Class Sheets
    Private ReadOnly _app As Application
    Private ReadOnly _book As Workbook

    Friend Sub New(ByVal app As Application, ByVal book As Workbook)
        _app = app
        _book = book
    End Sub

    ' Without arguments the new sheet goes before the active one.
    Public Function Add() As Worksheet
        Return Added(_book.ActiveSheet.Sheet.Position)
    End Function

    ' One sheet before Before or after After (Type.Missing where absent).
    Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing, Optional ByVal Count As Object = Nothing, Optional ByVal Type As Object = Nothing) As Worksheet
        If TypeOf After Is Worksheet Then Return Added(CType(After, Worksheet).Sheet.Position + 1)
        If TypeOf Before Is Worksheet Then Return Added(CType(Before, Worksheet).Sheet.Position)
        Return Add()
    End Function

    ' The new sheet, named "SheetN", becomes the active one.
    Private Function Added(ByVal position As Integer) As Worksheet
        Dim sheet As IXLWorksheet = _book.Book.Worksheets.Add(position)
        sheet.TabActive = True
        Return New Worksheet(_app, sheet)
    End Function
End Class

<ComVisible(True)>
Public Class Window
    Private ReadOnly _app As Application

    Friend Sub New(ByVal app As Application)
        _app = app
    End Sub

    ' Rows above and columns left of the selected cell stay fixed; False removes the split.
    Public WriteOnly Property FreezePanes As Boolean
        Set(ByVal value As Boolean)
            Dim cell As IXLRange = _app.Selection.Rng
            If value Then
                cell.Worksheet.SheetView.Freeze(cell.RangeAddress.FirstAddress.RowNumber - 1, cell.RangeAddress.FirstAddress.ColumnNumber - 1)
            Else
                cell.Worksheet.SheetView.SplitRow = 0
                cell.Worksheet.SheetView.SplitColumn = 0
            End If
        End Set
    End Property
End Class
