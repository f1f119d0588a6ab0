' Copies field values from the most recently created record of the same table into the row this
' button is bound to. OnClick resets the previously clicked button, registers itself in the shared
' LastButtonClicked slot, then dispatches on Behaviour to CopyLast. CopyLast picks the table's
' unique column and asks GetLastRow to query the ESRI table for the other record with the highest
' value in it, optionally limited to records with the same parent through ParentRelationName. It
' then loads that record through LayerTable.LoadData, copies editable columns and child rows into
' the current row, and rebinds the row through m_pDataSender. CopyChildRows repeats the child copy
' recursively. Failures become AppException messages shown under the control's name.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API

Namespace Control
Public Class CopyButton
    Inherits ExtensionButton


    ''' <summary>
    ''' Name of a parent relation in the bound row's DataTable; GetLastRow turns its child columns
    ''' into filter conditions, so it must name an existing relation when Behaviour is
    ''' CopyLastSameParent.
    ''' </summary>
    Private m_sParentRelationName As String

    ''' <summary>
    ''' The non-zero values are tested as bit flags by IsBehaviour, not by plain equality.
    ''' </summary>
    Public Enum BehaviourType
        None = 0
        CopyLast = 1
        CopyLastSameParent = 2
    End Enum

    Public Property Behaviour() As BehaviourType
        Get
            Return Me.m_behaviour
        End Get
        Set(ByVal enumValue As BehaviourType)
            Me.m_behaviour = enumValue
        End Set
    End Property

    <Description("ParentRelationName"), Category("TopoForms")> _
    Public Property ParentRelationName() As String
        Get
            Return Me.m_sParentRelationName
        End Get
        Set(ByVal Value As String)
            Me.m_sParentRelationName = Value
        End Set
    End Property


    ''' <summary>
    ''' None is matched by equality; other values by a mask, e.g. Behaviour = CopyLast (1) tested
    ''' against CopyLastSameParent (2) gives 1 And 2 = 0, which is not 2, so the result is False.
    ''' </summary>
    Public Overloads Function IsBehaviour(ByVal behaviourToTest As BehaviourType) As Boolean
        If behaviourToTest = BehaviourType.None Then
            Return Behaviour = BehaviourType.None
        Else
            Return ((Behaviour And behaviourToTest) = behaviourToTest)
        End If
    End Function

   Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        ' The shared slot holds one button, so the previous holder is reset before this button
        ' takes its place.
        If Not Welvoto.Topoforms.Engine.Control.modGlobal.LastButtonClicked Is Nothing Then Welvoto.Topoforms.Engine.Control.modGlobal.LastButtonClicked.Reset()
        Welvoto.Topoforms.Engine.Control.modGlobal.LastButtonClicked = Me

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Try

            ' With no bound rows there is nothing to copy into; Finally still restores the cursor.
            If Me.m_pRows.Length = 0 Then Exit Sub

            ' CopyLast is tested first, so a Behaviour value carrying both flags takes the branch
            ' that does not filter on the parent.
            If Me.IsBehaviour(BehaviourType.CopyLast) Then
                CopyLast(False)
            ElseIf Me.IsBehaviour(BehaviourType.CopyLastSameParent) Then
                CopyLast(True)
            End If

        Catch appExcep As Welvoto.Topoforms.Engine.API.AppException
            ' Both handlers show the message and swallow the exception, so no error leaves the
            ' click handler.
            appExcep.ShowMsg(Me.Name)
        Catch ex As Exception
            Dim appExcep As New AppException(ex, "Impossible de copier le dernier enregistrement.")
            appExcep.ShowMsg(Me.Name)
            Exit Sub
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try

    End Sub


    Private Sub CopyLast(ByVal sameParent As Boolean)
        Try
            Dim pUniqueColumn As Welvoto.Topoforms.Engine.Data.IColumn
            ' Only the first bound row is the copy target, and its table supplies the column
            ' definitions.
            Dim pSomeRow As Welvoto.Topoforms.Engine.Data.IRow = Me.m_pRows(0)
            Dim pSomeTable As System.Data.DataTable = DirectCast(pSomeRow.Table, System.Data.DataTable)
            ' Each column is cast to the engine IColumn; the first one flagged IsUnique becomes
            ' the ordering key that defines the last record.
            For Each pColumn As Welvoto.Topoforms.Engine.Data.IColumn In pSomeTable.Columns
                If pColumn.IsUnique Then
                    pUniqueColumn = pColumn
                    Exit For
                End If
            Next
            If pUniqueColumn Is Nothing Then
                Throw New AppException("Impossible de trouver la colonne unique dans la table " & pSomeTable.TableName & " pour récupérer le dernier enregistrement.", MessageBoxIcon.Warning)
            End If

            Dim pLastESRIRow As ESRI.ArcGIS.Geodatabase.IRow

            pLastESRIRow = GetLastRow(pSomeRow, pUniqueColumn.ColumnName, sameParent)
            Dim pLastRow As Welvoto.Topoforms.Engine.Data.IRow
            ' The ESRI row from GetLastRow is converted into an engine row so its values can be
            ' read by column name.
            pLastRow = CType(pSomeRow.Table, Welvoto.Topoforms.Engine.ESRI.Data.LayerTable).LoadData(pLastESRIRow, True, False)

            Dim pDataTable As DataTable = CType(pSomeRow.Table, DataTable)
            Dim pColumnToCopy As Welvoto.Topoforms.Engine.Data.IColumn
            Dim bIsRowCopied As Boolean = False
            For i As Integer = 0 To pDataTable.Columns.Count - 1
                If TypeOf pDataTable.Columns(i) Is Welvoto.Topoforms.Engine.Data.IColumn Then
                    pColumnToCopy = pDataTable.Columns(i)
                    ' Key columns are never overwritten, so the target keeps its own identity; a
                    ' column is copied only when it is not IgnoreWhenCopy, is editable and exists
                    ' in the source table.
                    If Not pColumnToCopy.IsPartOfKey Or bIsRowCopied Then
                        If Not pColumnToCopy.IgnoreWhenCopy AndAlso pColumnToCopy.IsEditable AndAlso Not pLastRow.Table.Column(pColumnToCopy.ColumnName) Is Nothing Then
                            pSomeRow(pColumnToCopy.ColumnName) = pLastRow(pColumnToCopy.ColumnName)
                        End If
                    End If
                End If
            Next

            ' Child rows are not copied for the INTERVENTION table; only its own columns are.
            If pSomeRow.Table.Name.ToUpper <> "INTERVENTION" Then
                For Each pRelation As Welvoto.Topoforms.Engine.Data.IRelation In pDataTable.ChildRelations
                    Dim pSomeChildRows As Welvoto.Topoforms.Engine.Data.IRow() = pSomeRow.GetChildRows(pRelation.Name)
                    Dim pLastChildRows As Welvoto.Topoforms.Engine.Data.IRow() = pLastRow.GetChildRows(pRelation.Name)
                    ' Children are paired by position only when both sides have the same count,
                    ' e.g. two target and two source rows copy pairwise; with sameParent, their
                    ' descendants are also copied through CopyChildRows.
                    If pSomeChildRows.Length = pLastChildRows.Length Then
                        For index As Integer = 0 To pLastChildRows.Length - 1
                            Dim pLastChildRow As Welvoto.Topoforms.Engine.Data.IRow = pLastChildRows(index)
                            Dim pSomeChildRow As Welvoto.Topoforms.Engine.Data.IRow = pSomeChildRows(index)
                            pSomeChildRow.CopyItemValue(pLastChildRow, False)
                            If sameParent Then
                                CopyChildRows(pSomeChildRow, pLastChildRow)
                            End If
                        Next
                    ElseIf pRelation.Name = "REL_ENVIRONNEMENT_CONTRAINTE" And pLastChildRows.Length > 0 Then
                        If Engine.App.InfoMsgBox.Show("Voulez-vous copier les contraintes ? ", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                            For Each pLastChildRow As Engine.Data.IRow In pLastChildRows
                                Dim pSomeNewChildRow As Engine.Data.IRow = pRelation.CreateRow(pSomeRow, "child")
                                pSomeNewChildRow.CopyItemValue(pLastChildRow, False)
                            Next
                        End If
                    End If
                Next
            End If
            ' Rebinding the single updated row refreshes the bound controls with the copied
            ' values.
            Me.m_pDataSender.BindData(New Welvoto.Topoforms.Engine.Data.IRow() {pSomeRow}, "")

        Catch appExcep As AppException
            ' AppExceptions pass through unchanged; anything else is wrapped with a generic
            ' message for OnClick to show.
            Throw appExcep
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur inattendue s'est produite lors de la copie du dernier enregistrement", MessageBoxIcon.Error)
        End Try
    End Sub
	
	''' <summary>
	''' Walks the child relations of pRow recursively. When both sides have the same number of
	''' children, values are copied by position and the walk goes one level deeper. When only the
	''' counts differ, a new child row is created under pRow for each source child, with no deeper
	''' recursion. When the source has no children, nothing changes.
	''' </summary>
	Private Sub CopyChildRows(ByVal pRow As Engine.Data.IRow, ByVal pRowToCopy As Engine.Data.IRow)

        Dim pDataTable As DataTable = CType(pRow.Table, DataTable)

        For Each pRelation As Welvoto.Topoforms.Engine.Data.IRelation In pDataTable.ChildRelations
            Dim pChildRows As Welvoto.Topoforms.Engine.Data.IRow() = pRow.GetChildRows(pRelation.Name)
            Dim pChildRowsToCopy As Welvoto.Topoforms.Engine.Data.IRow() = pRowToCopy.GetChildRows(pRelation.Name)
            ' E.g. three source children and three target children copy pairwise; three source
            ' children and one target child create three new rows and leave the existing one
            ' unchanged.
            If pChildRowsToCopy.Length > 0 And pChildRows.Length = pChildRowsToCopy.Length Then
                For index As Integer = 0 To pChildRowsToCopy.Length - 1
                    Dim pChildRowToCopy As Welvoto.Topoforms.Engine.Data.IRow = pChildRowsToCopy(index)
                    Dim pChildRow As Welvoto.Topoforms.Engine.Data.IRow = pChildRows(index)
                    pChildRow.CopyItemValue(pChildRowToCopy, False)
                    CopyChildRows(pChildRow, pChildRowToCopy)
                Next
			ElseIf pChildRowsToCopy.Length > 0 Then
                For Each pChildRowToCopy As Welvoto.Topoforms.Engine.Data.IRow In pChildRowsToCopy
                    Dim pNewChildRow As Welvoto.Topoforms.Engine.Data.IRow = pRelation.CreateRow(pRow, "child")
                    pNewChildRow.CopyItemValue(pChildRowToCopy, False)
                Next
            End If
        Next
	End Sub
	




    ''' <summary>
    ''' Builds a filter that excludes pRow, sorts the matching ESRI rows on sColumnName in
    ''' descending order and returns the first one; it throws an AppException when nothing matches.
    ''' </summary>
    Private Function GetLastRow(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow, ByVal sColumnName As String, ByVal sameParent As Boolean) As ESRI.ArcGIS.Geodatabase.IRow
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pReturnRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Dim pBookmark As Object = Nothing
        Try
            Dim pTableSort As ESRI.ArcGIS.Geodatabase.ITableSort
            Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter

            pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
            ' The current value is appended without quotes, e.g. ID <> 42.
            pQueryFilter.WhereClause = sColumnName & " <> " & pRow(sColumnName)
            If sameParent Then
                Dim dt As DataTable = pRow.Table
                Dim pRelation As DataRelation = dt.ParentRelations.Item(Me.ParentRelationName)
                If Me.ParentRelationName = String.Empty Then
                    Throw New AppException("La relation n'est pas définie. Impossible de récupérer le dernier enregistrement.", MessageBoxIcon.Exclamation)
                End If
                If pRelation Is Nothing Then
                    Throw New AppException("La relation " + Me.ParentRelationName + " n'existe pas dans la table " + dt.TableName + ". Impossible de récupérer le dernier enregistrement.", MessageBoxIcon.Exclamation)
                End If
                ' Each child column of the parent relation adds an equality on the current row's
                ' value, e.g. ID <> 42 AND PARENT_ID=7.
                For Each pColumn As DataColumn In pRelation.ChildColumns
                    pQueryFilter.WhereClause = pQueryFilter.WhereClause & " AND " & pColumn.ColumnName & "=" & pRow(pColumn.ColumnName)
                Next
            End If

            ' INTERVENTION records are further restricted to the current row's CATEGORIE.
            If pRow.Table.Name.ToUpper = "INTERVENTION" Then
                pQueryFilter.WhereClause = pQueryFilter.WhereClause & " AND CATEGORIE=" & pRow("CATEGORIE")
            End If

            pTable = DirectCast(pRow.Table(), Welvoto.Topoforms.Engine.ESRI.Data.LayerTable).ESRITable

            ' Descending order on the unique column puts the record with the highest value first,
            ' so a single NextRow call is enough.
            pTableSort = New ESRI.ArcGIS.Geodatabase.TableSort
            With pTableSort
                .Table = pTable
                .Fields = sColumnName
                .Ascending(sColumnName) = False
                .QueryFilter = pQueryFilter
                ' Nothing is passed as the ITrackCancel, so the sort runs without progress
                ' tracking or cancellation.
                .Sort(Nothing)
            End With

            pCursor = pTableSort.Rows

            Dim oRow As ESRI.ArcGIS.Geodatabase.IRow = pCursor.NextRow
            ' No other record matching the filter produces an informational message rather than an
            ' error.
            If oRow Is Nothing Then
                Throw New AppException("Impossible de récupérer le dernier enregistrement créé.", MessageBoxIcon.Information)
            Else
                pReturnRow = oRow
            End If
        Catch appE As AppException
            Throw appE
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors de la récupération du dernier enregistrement créé.", MessageBoxIcon.Error)
        Finally
            ' The COM cursor is released whether or not a row was found; the returned row comes
            ' from the cursor but is still held by pReturnRow.
            If Not pCursor Is Nothing AndAlso Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
        End Try
        Return pReturnRow
    End Function
End Class
End Namespace
