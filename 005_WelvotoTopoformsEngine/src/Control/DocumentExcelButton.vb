' Exports the rows bound to a form to an .xlsx workbook and opens it with the associated program.
' A click picks the data sender's bound rows first and the button's own rows otherwise.
' CreateDocument then checks the save folder and derives the file name. It writes one header line
' through CreateHeaders and one line per row through CreateDataRow, then saves and opens the file
' through OpenSystemFile. Both helpers walk the same columns with the same SaveExcel filter, so
' data cells line up under their headers.
Option Explicit On
Option Strict On

Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Data.modGlobal
Imports Welvoto.Excel

#If Not TOPOFORMS_GUI Then

Namespace Control
<System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.Button))> _
Public Class DocumentExcelButton
    Inherits Button

#Region "Enum definitions"

    ''' <summary>
    ''' Converted to and from the base Button's BehaviourType by underlying value, so both enums
    ''' must keep matching values for None and CreateDocument.
    ''' </summary>
    Enum BehaviourType
        None
        CreateDocument
    End Enum

#End Region

#Region "Variables"

    Private m_sExcelSavePath As String
    Private m_sExcelFileName As String
    ''' <summary>
    ''' First worksheet row used for headers; data starts on the row after it, so the default of 1
    ''' puts data on row 2.
    ''' </summary>
    Private m_iExcelHeaderLineNumber As Integer = 1
    ''' <summary>
    ''' Empty means a new blank workbook with bold grey headers; otherwise the workbook is built
    ''' from this template and header styling is left to it.
    ''' </summary>
    Private m_sExcelTemplateName As String = String.Empty

#End Region

#Region "Properties"

    <System.ComponentModel.Description("Behaviour"), _
   System.ComponentModel.Category("TopoForms")> _
    Public Property Behaviour() As BehaviourType
        Get
            Return CType(m_behaviour, BehaviourType)
        End Get
        Set(ByVal Value As BehaviourType)
            m_behaviour = CType(Value, Button.BehaviourType)
        End Set
    End Property

    <System.ComponentModel.Category("TopoForms"), _
    System.ComponentModel.Description("ExcelSavePath")> _
    Public Property ExcelSavePath() As String
        Get
            Return m_sExcelSavePath
        End Get
        Set(ByVal Value As String)
            m_sExcelSavePath = Value
        End Set
    End Property

    <System.ComponentModel.Category("TopoForms"), _
    System.ComponentModel.Description("ExcelFileName")> _
    Public Property ExcelFileName() As String
        Get
            Return m_sExcelFileName
        End Get
        Set(ByVal Value As String)
            m_sExcelFileName = Value
        End Set
    End Property


    <System.ComponentModel.Description("ExcelTemplateName"), _
System.ComponentModel.Category("TopoForms")> _
Public Property ExcelTemplateName() As String
        Get
            Return m_sExcelTemplateName
        End Get
        Set(ByVal Value As String)
            m_sExcelTemplateName = Value
        End Set
    End Property

    <System.ComponentModel.Description("ExcelHeaderLineNumber"), _
    System.ComponentModel.Category("TopoForms")> _
    Public Property ExcelHeaderLineNumber() As Integer
        Get
            Return m_iExcelHeaderLineNumber
        End Get
        Set(ByVal Value As Integer)
            m_iExcelHeaderLineNumber = Value
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Overridden methods"

    ''' <summary>
    ''' Only CreateDocument acts; None ignores the click. AppException messages are shown as they
    ''' are, other exceptions are wrapped in a generic unexpected-error message, and Finally
    ''' restores the cursor.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Try
            Select Case Behaviour
                Case BehaviourType.CreateDocument
                    ' The data sender's rows win over m_pRows: when a sender is set but returns no
                    ' rows, the error is raised even if m_pRows holds rows.
                    If Not m_pDataSender Is Nothing Then
                        Dim pRows As IRow() = m_pDataSender.GetBindedRows
                        If pRows Is Nothing OrElse pRows.Length = 0 Then
                            Throw New AppException(ResMan.GetString("ERR_NOTHING_SELECTED_EXCEL"))
                        End If
                        CreateDocument(pRows)
                    ElseIf Not m_pRows Is Nothing AndAlso m_pRows.Length > 0 Then
                        CreateDocument(m_pRows)
                    Else
                        Throw New AppException(ResMan.GetString("ERR_NOTHING_SELECTED_EXCEL"))
                    End If
            End Select
        Catch ex As AppException
            ex.ShowMsg()
        Catch exc As Exception
            Dim appExc As New AppException(exc, ResMan.GetString("ERR_UNEXPECTED_ERROR"))
            appExc.ShowMsg()
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Returns silently for empty input. Finally releases the workbook whether saving succeeds or
    ''' not, after SaveAs and OpenSystemFile on the success path.
    ''' </summary>
    Private Sub CreateDocument(ByVal pRows As IRow())
        Dim pExcel As clsExcel = Nothing
        Try
            If (pRows Is Nothing OrElse pRows.Length = 0) Then
                Return
            End If
            ' Define save directory
            If (ExcelSavePath = String.Empty) Then
                ' Also reached when the path was never set, because VB string comparison treats
                ' Nothing as equal to an empty string.
                Throw New AppException(ResMan.GetString("ERR_SAVEEXCEL_DIR_NOT_DEFINED"))
            End If
            If (Not System.IO.Directory.Exists(ExcelSavePath)) Then
                System.IO.Directory.CreateDirectory(ExcelSavePath)
                App.InfoMsgBox.Show(ResMan.GetString("INF_SAVEEXCEL").Replace("%0", ExcelSavePath), ResMan.GetString("INF_EXCEL_TITLE"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk, System.Windows.Forms.MessageBoxDefaultButton.Button1)
            End If
            ' Define save file
            Dim pPdfBuild As New PDFBuild
            Dim sFileName As String = String.Empty
            ' With no configured name and more than one row, the name comes from the table name,
            ' e.g. three rows give GetReportId(table name) & ".xlsx". Otherwise the configured
            ' name is expanded against the first row by UpdateWhereClause, which also covers a
            ' single row with no configured name.
            If ExcelFileName = String.Empty And (pRows.Length > 1) Then
                sFileName = pPdfBuild.GetReportId(pRows(0).Table.Name) & ".xlsx"
            Else
                Dim sFileNameRows As String = UpdateWhereClause(pRows(0), ExcelFileName)
                sFileName = pPdfBuild.GetReportId(sFileNameRows) & ".xlsx"
            End If

            ' Define template file
            If ExcelTemplateName <> String.Empty Then
                pExcel = New clsExcel(ExcelTemplateName)
            Else
                pExcel = New clsExcel()
            End If
            If pExcel Is Nothing Then
                Throw New AppException(ResMan.GetString("ERR_CREATION_EXCEL"))
            End If

            ' Sheet name and column layout come from the first row's table and are used for every
            ' row, so all rows are expected to share that table.
            pExcel.SheetName = pRows(0).Table.Name
            Dim lig As Integer = ExcelHeaderLineNumber
            ' Write headers
            Dim col As Integer = CreateHeaders(pExcel, lig, 1, pRows(0).Table)
            If ExcelTemplateName = String.Empty Then
                ' CreateHeaders returns the next free column, so col - 1 is the last header: three
                ' exported columns fill columns 1 to 3, return 4, and style the range 1..3.
                pExcel.SetBold(lig, 1, lig, col - 1)
                pExcel.SetBackColor(lig, 1, lig, col - 1, Drawing.Color.LightGray)
            End If
            lig = lig + 1
            ' Fill infos
            For Each pRow As IRow In pRows
                CreateDataRow(pExcel, lig, pRows(0).Table, pRow)
                lig = lig + 1
            Next
            pExcel.AutoSize()
            Dim sFilePath As String = System.IO.Path.Combine(ExcelSavePath, sFileName)
            pExcel.SaveAs(sFilePath, False)
            OpenSystemFile(New System.IO.FileInfo(sFilePath))
        Catch ex As AppException
            ' AppException passes through unchanged; anything else is wrapped with the creation
            ' error message so OnClick can show it.
            Throw ex
        Catch exc As Exception
            Throw New AppException(exc, ResMan.GetString("ERR_CREATION_EXCEL"))
        Finally
            If (Not pExcel Is Nothing) Then
                pExcel.Desallocate()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes one header cell for each IColumn with SaveExcel set, using its Description or its
    ''' ColumnName when that is empty. Plain DataColumns are skipped. Returns the column after the
    ''' last one written.
    ''' </summary>
    Private Function CreateHeaders(ByVal pExcel As clsExcel, ByVal lig As Integer, ByVal col As Integer, ByVal pTable As ITable) As Integer
        For Each pColumn As System.Data.DataColumn In CType(pTable, System.Data.DataTable).Columns
            If (TypeOf pColumn Is IColumn) Then
                Dim pCol As IColumn = CType(pColumn, IColumn)
                If pCol.SaveExcel Then
                    If pCol.Description = String.Empty Then
                        pExcel.SetCellValue(lig, col, pCol.ColumnName)
                    Else
                        pExcel.SetCellValue(lig, col, pCol.Description)
                    End If
                    col = col + 1
                End If
            End If
        Next
        Return col
    End Function

    ''' <summary>
    ''' Fills one sheet line for pRow. It walks columns in the same order and with the same filters
    ''' as CreateHeaders, so each value lands under its header. Returns the column after the last
    ''' exported one.
    ''' </summary>
    Private Function CreateDataRow(ByVal pExcel As clsExcel, ByVal lig As Integer, ByVal pTable As ITable, ByVal pRow As IRow) As Integer
        Try
            Dim col As Integer = 1
            For Each pColumn As System.Data.DataColumn In CType(pTable, System.Data.DataTable).Columns
                If (TypeOf pColumn Is IColumn) Then
                    Dim pCol As IColumn = CType(pColumn, IColumn)
                    If pCol.SaveExcel Then
                        ' A DBNull value leaves the cell blank, but col still advances below,
                        ' which keeps later columns aligned.
                        If Not TypeOf pRow(pColumn.ColumnName) Is DBNull Then
                            ' Dates are written as text in the current culture's short date
                            ' format, which drops the time part.
                            If pColumn.DataType.ToString = "System.DateTime" Then
                                Dim dtValue As DateTime = CType(pRow.Item(pColumn.ColumnName), DateTime)
                                pExcel.SetCellValue(lig, col, dtValue.ToShortDateString())
                            Else
                                pExcel.SetCellValue(lig, col, pRow(pColumn.ColumnName))
                            End If
                            ' When this column is the first child column of a parent relation, the
                            ' parent's trimmed description replaces the raw key just written. Only
                            ' the first matching relation is checked. A missing parent, or a
                            ' parent table without a description column, keeps the raw value.
                            For Each pSubRelation As System.Data.DataRelation In pTable.ParentRelations
                                If pSubRelation.ChildColumns(0).ColumnName = pColumn.ColumnName Then
                                    Dim pParentRow As IRow = pRow.GetParentRow(pSubRelation.RelationName)
                                    If pParentRow Is Nothing OrElse Not CType(pParentRow.Table, System.Data.DataTable).Columns.Contains("description") Then
                                        Exit For
                                    End If
                                    pExcel.SetCellValue(lig, col, pParentRow("description").ToString().Trim)
                                    Exit For
                                End If
                            Next
                        End If
                        col = col + 1
                    End If
                End If
            Next
            Return col
        Catch e As AppException
            Throw e
        Catch exp As Exception
            Throw New AppException(exp, "Une erreur s'est produite lors de la sauvegarde de la table " & pTable.Name & " dans le fichier Excel.", System.Windows.Forms.MessageBoxIcon.Asterisk)
        End Try
    End Function

    ''' <summary>
    ''' Opens the saved file through DocumentButton.StartDocument. A file that no longer exists
    ''' raises an AppException with an Information icon instead.
    ''' </summary>
    Private Function OpenSystemFile(ByVal fileInfo As System.IO.FileInfo) As System.Diagnostics.Process
        Try
            If (Not fileInfo.Exists) Then
                Throw New AppException(ResMan.GetString("ERR_DOCFILE_NOTEXIST").Replace("%0", fileInfo.FullName), System.Windows.Forms.MessageBoxIcon.Information)
            End If
            Return DocumentButton.StartDocument(fileInfo.FullName)
        Catch ex As AppException
            Throw ex
        Catch w32exc As System.ComponentModel.Win32Exception
            Try
                ' Only native error 1155 falls back to the Windows "Open with" dialog. A failure of
                ' the fallback itself returns Nothing without a message; any other Win32 error is
                ' rethrown.
                If w32exc.NativeErrorCode = 1155 Then
                    Return System.Diagnostics.Process.Start(System.Environment.SystemDirectory & "\rundll32.exe", System.Environment.SystemDirectory & "\shell32.dll, OpenAs_RunDLL " & fileInfo.FullName)
                End If
            Catch
                Return Nothing
            End Try
            Throw
        End Try
        Return Nothing
    End Function

#End Region

End Class
End Namespace
#End If
