' Resolves the rows linked to a given row through one named dataset relation, in either the parent
' or the child direction, and can create the linked row when none exists. Create reads the XML
' settings into m_pAttributes, looks up m_pRelation and builds the nested interpretors in
' m_pSubRelations. GetRow, GetRows, CreateRow and UpdateRelation each turn off the dataset's
' constraints, act on the relation, and then pass the resulting row or rows to the nested
' interpretors, so a chain of relations is followed step by step. Each of them restores the saved
' constraint state in its Finally block before any error is rethrown.
Option Explicit On 
Imports Welvoto.Topoforms.Engine.Data
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine

Namespace Global.Welvoto.Topoforms.Engine.Tool

Public Class RelationInterpretor
Implements IRelationInterpretor
    Implements IRowRequest

    ''' <summary>
    ''' Source of Workspace, which is only available when this parent is a Data.IDataObject.
    ''' </summary>
    Protected m_pParent As IObject
    ''' <summary>
    ''' Kept for the Identifier fallback and as error context when tracing lookup failures.
    ''' </summary>
    Protected m_pXmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Settings keyed by attribute name, filled by Create and read back through Attribute with a
    ''' fallback default.
    ''' </summary>
    Protected m_pAttributes As New Hashtable
    ''' <summary>
    ''' Relation resolved once in Create; while it is Nothing, every row method returns early
    ''' without touching any dataset.
    ''' </summary>
    Protected m_pRelation As IRelation
    ''' <summary>
    ''' Nested interpretors; every entry value is cast to IRowRequest, so each one must implement
    ''' that interface.
    ''' </summary>
    Protected m_pSubRelations As Collection.Hashtable

    Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IInterpretor.Create
        m_pParent = Parent
        m_pXmlElement = XMLElement

        Dim xml As New API.XML(XMLElement)

        ' dataset_name and relation_name are loaded before the lookup because the lookup reads
        ' them back through Attribute.
        xml.SetAttribute(m_pAttributes, "relation_name", Nothing, "empty")
        xml.SetAttribute(m_pAttributes, "dataset_name", String.Empty, "empty")
        xml.SetAttribute(m_pAttributes, "auto_create", False, "boolean")
        xml.SetAttribute(m_pAttributes, "auto_create_if_exist", False, "boolean")

        ' A missing or unreadable relation is only traced as a warning. m_pRelation then stays
        ' Nothing, and GetRow, GetRows, CreateRow and UpdateRelation return Nothing, an empty
        ' array or nothing at all. If the parent is not an Data.IDataObject, Workspace is Nothing and
        ' the lookup fails here as well.
        Try
            m_pRelation = Workspace.Dataset(CType(Me.Attribute("dataset_name"), String)).Relation(CType(Me.Attribute("relation_name"), String))

            If m_pRelation Is Nothing Then
                ' A lookup that returns Nothing is turned into an AppException so that it goes
                ' through the same warning branch, with the relation name put in place of %0.
                Throw New API.AppException(modGlobal.ResMan.GetString("ERR_TOOL_RELATION_NOT_FOUND_").Replace("%0", CType(Me.Attribute("relation_name"), String)), m_pXmlElement, MessageBoxIcon.Error)
            End If

        Catch ex As API.AppException
            App.Trace(ex, App.logSeverity.Warning)

        Catch ex As Exception
            App.Trace(modGlobal.ResMan.GetString("ERR_TOOL_GET_RELATION_ERROR_"), App.logSeverity.Warning, Nothing, m_pXmlElement, CType(Me.Attribute("relation_name"), String), ex.Message)
        End Try

        ' These settings are loaded after the lookup, so they exist even when the relation could
        ' not be found. Every method lowercases direction, so only "parent" in any case selects
        ' parent navigation in GetRow and GetRows, and any other value is treated as child.
        xml.SetAttribute(m_pAttributes, "direction", "child", "empty")
        xml.SetAttribute(m_pAttributes, "filter", "", "empty")
        xml.SetAttribute(m_pAttributes, "filter_new", False, "empty")
        xml.SetAttribute(m_pAttributes, "copy_from_last", False, "boolean")
        xml.SetAttribute(m_pAttributes, "sort_order", "", "empty")
        xml.SetAttribute(m_pAttributes, "sort_columnname", "", "empty")
        xml.SetAttribute(m_pAttributes, "sort_keeplast", False, "empty")

        ' Built from the same parent and XML element as this interpretor; it is later cast to the
        ' framework Hashtable to read Count and enumerate entries.
        m_pSubRelations = New Collection.Hashtable
        m_pSubRelations.Create(Parent, XMLElement)
    End Sub

    ''' <summary>
    ''' Only the nested interpretors are torn down; the attributes and m_pRelation are left as they
    ''' are.
    ''' </summary>
    Public Sub Destroy() Implements IInterpretor.Destroy
        If Not m_pSubRelations Is Nothing Then
            CType(m_pSubRelations, Collection.Hashtable).Destroy()
        End If
        m_pSubRelations = Nothing
    End Sub

    ReadOnly Property Identifier() As String Implements IInterpretor.Identifier
        Get
            ' Lookup order is identifier, then name, then the XML element's tag name.
            If m_pAttributes.Contains("identifier") Then Return CType(m_pAttributes("identifier"), String)
            If m_pAttributes.Contains("name") Then Return CType(m_pAttributes("name"), String)
            Return m_pXmlElement.Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the default both when the key is missing and when the lookup throws. Callers compare
    ''' the Object result directly, as in Attribute("auto_create") = True, which relies on
    ''' late-bound comparison.
    ''' </summary>
    ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IInterpretor.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property

    ReadOnly Property Workspace() As IWorkspace Implements IInterpretor.workspace
        Get
            ' Returns Nothing rather than throwing when there is no parent or it has another type.
            If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Data.IDataObject Then Return Nothing
            Return CType(m_pParent, Data.IDataObject).Workspace
        End Get
    End Property

    ''' <summary>
    ''' Returns one linked row, or, when nested interpretors exist, the first non-Nothing row any of
    ''' them returns for it. For example, with direction child, auto_create True, an editable table
    ''' and no child row, a child row is created and used. With auto_create_if_exist also True, a
    ''' new child row is created even when one already exists.
    ''' </summary>
    Public Overridable Function GetRow(ByVal pRow As IRow) As IRow Implements IRowRequest.GetRow
        If pRow Is Nothing OrElse m_pRelation Is Nothing Then Return Nothing

        Dim bEnableConstraint As Boolean
        Dim ApplicationException As API.AppException = Nothing

        With m_pRelation.Dataset
            ' Saved so that the Finally block can put the dataset back in its previous constraint
            ' state.
            bEnableConstraint = .EnableConstraint

            Try
                Dim pRelationRow As IRow
                .EnableConstraint = False
                '### deactivate constraints because the created result row (due to an optional relation)
                'will be connected with the row, that hast been chosen within the list (combobox, listbox or grid)


                If Attribute("direction").ToString.ToLower = "parent" Then
                    ' parent relations are always one to one relations
                    pRelationRow = pRow.GetParentRow(CType(m_pRelation.Attribute("name"), String))
                Else
                    pRelationRow = pRow.GetChildRow(CType(m_pRelation.Attribute("name"), String))
                End If

                ' Creation needs auto_create and an editable table. auto_create_if_exist only has
                ' an effect for child direction; in any other case a row is created only when none
                ' was found.
                If Me.Attribute("auto_create") = True AndAlso pRow.Table.IsEditable Then
                    If Me.Attribute("auto_create_if_exist") = True AndAlso Attribute("direction").ToString.ToLower = "child" Then
                        pRelationRow = m_pRelation.CreateRow(pRow, Attribute("direction").ToString.ToLower)
                    ElseIf pRelationRow Is Nothing Then
                        pRelationRow = m_pRelation.CreateRow(pRow, Attribute("direction").ToString.ToLower)
                    End If
                End If

                ' Written as a negated Or: a row is created here only when none was found,
                ' auto_create is True and the table is editable.
                If Not (pRelationRow IsNot Nothing OrElse Not CType(Me.Attribute("auto_create"), Boolean) OrElse Not pRow.Table.IsEditable) Then
                    pRelationRow = m_pRelation.CreateRow(pRow, Attribute("direction").ToString.ToLower)
                End If

                ' With no nested interpretors the direct result is returned, and it can be
                ' Nothing.
                If CType(m_pSubRelations, Hashtable).Count = 0 Then
                    Return pRelationRow
                End If

                Dim mEnum As IDictionaryEnumerator = CType(m_pSubRelations, Hashtable).GetEnumerator
                Dim entry As DictionaryEntry
                Dim pRequester As IRowRequest
                Dim pFoundRow As IRow
                ' Hashtable order is not defined, so with several nested interpretors the one that
                ' answers first depends on how the table orders them. pRelationRow may be Nothing
                ' here, and a nested RelationInterpretor then returns Nothing through its own
                ' guard.
                While mEnum.MoveNext
                    entry = CType(mEnum.Current, DictionaryEntry)
                    pRequester = CType(entry.Value, IRowRequest)

                    pFoundRow = pRequester.GetRow(pRelationRow)

                    If pFoundRow IsNot Nothing Then
                        Return pFoundRow
                    End If
                End While

            Catch ex As API.AppException
                ' Errors are held rather than thrown so that the constraint state is restored
                ' first; any other exception is wrapped in an AppException.
                ApplicationException = ex

            Catch ex As Exception
                ApplicationException = New API.AppException(ex)

            Finally
                Try
                    ' If restoring the saved state throws, ForceEnableConstraint is called on
                    ' Workspace.Dataset(""). The earlier error, if any, is rethrown in preference
                    ' to the restore error.
                    .EnableConstraint = bEnableConstraint
                Catch ex As Exception
                    Workspace.Dataset("").ForceEnableConstraint()

                    If ApplicationException Is Nothing Then
                        Throw ex
                    Else
                        Throw ApplicationException
                    End If

                End Try

                ' Rethrown only after the constraint state has been put back.
                If ApplicationException IsNot Nothing Then Throw ApplicationException
            End Try
        End With

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns all linked rows after a fixed pipeline: fetch, hierarchy sort, filter_new, filter,
    ''' optional column sort, optional auto-create, and finally expansion through the nested
    ''' interpretors. An empty array, never Nothing, comes back when there is nothing to return.
    ''' </summary>
    Public Overridable Function GetRows(ByVal pRow As IRow) As IRow() Implements IRowRequest.GetRows
        If pRow Is Nothing OrElse m_pRelation Is Nothing Then Return New IRow() {}

        Dim bEnableConstraint As Boolean
        Dim ApplicationException As API.AppException = Nothing

        With m_pRelation.Dataset
            bEnableConstraint = .EnableConstraint 'get the current constraint state for rollback

            Try
                Dim pRelationRows As IRow()
                .EnableConstraint = False '### deactivate constraints because the created result row (due to an optional relation)
                '    will be connected with the row, that hast been chosen within the list (combobox, listbox or grid)

                If Attribute("direction").ToString.ToLower = "parent" Then
                    ' parent relations are always one to one relations
                    pRelationRows = pRow.GetParentRows(CType(m_pRelation.Attribute("name"), String))
                Else
                    pRelationRows = pRow.GetChildRows(CType(m_pRelation.Attribute("name"), String))
                End If
                ' Turned into an empty array so that the Length checks below cannot hit Nothing.
                If pRelationRows Is Nothing Then pRelationRows = New IRow() {}

                If Not pRelationRows Is Nothing AndAlso pRelationRows.Length > 1 Then
                    ' The hierarchy comparer sets the base order, and a later column sort can
                    ' replace it.
                    Array.Sort(pRelationRows, New Data.Hierarchic.HierarchyRowCompare)
                End If


                ' Removes rows whose RowState is Added and keeps all others in order. Each row is
                ' cast to DataRow, so every row must be one.
                If Not pRelationRows Is Nothing AndAlso Attribute("filter_new") = True Then
                    pRelationRows = FilterNewRelationRows(pRelationRows)
                End If

                ' The filter is "column|value"; for example "Status|Open" keeps rows whose Status
                ' value API.Data.IsEqual matches to "Open".
                If Not pRelationRows Is Nothing AndAlso Attribute("filter") <> String.Empty Then
                    pRelationRows = FilterRelationRows(pRelationRows, CType(Attribute("filter"), String))
                End If

                ' Runs only when both sort settings are set and there are at least two rows. Any
                ' sort_order other than exactly "Ascending" sorts in descending order. Column
                ' values must be comparable with each other for OrderBy to succeed.
                If Attribute("sort_order") <> String.Empty And Attribute("sort_columnname") <> String.Empty AndAlso pRelationRows.Length >= 2 Then
                    Dim pRowsSorted As Array

                    If Attribute("sort_order") = "Ascending" Then
                        pRowsSorted = pRelationRows.OrderBy(Function(pdataRow As IRow) _
                                                                pdataRow(CType(Attribute("sort_columnname"), String))).ToArray()
                    Else
                        pRowsSorted = pRelationRows.OrderByDescending(Function(pdataRow As IRow) _
                                                                pdataRow(CType(Attribute("sort_columnname"), String))).ToArray()
                    End If

                    ' sort_keeplast keeps only the last row of the sorted sequence. For example,
                    ' an ascending sort on a date column over three rows leaves just the row with
                    ' the latest date.
                    If Attribute("sort_keeplast") = True Then
                        ReDim pRelationRows(0)
                        pRelationRows(0) = CType(pRowsSorted(pRowsSorted.Length - 1), IRow)
                    Else
                        ' The sorted array has the same length as pRelationRows, so copying it
                        ' back replaces the whole contents in place.
                        Array.Copy(pRowsSorted, 0, pRelationRows, 0, pRowsSorted.Length)
                    End If
                End If


                ' For child direction, editability is taken from the relation's child table, which
                ' requires m_pRelation to be a DataRelation; for parent direction it is taken from
                ' pRow's table.
                If Me.Attribute("auto_create") = True Then
                    Dim bIsEditable As Boolean = False

                    If Attribute("direction").ToString.ToLower = "child" Then
                        Dim pChildTable As ITable = CType(CType(m_pRelation, DataRelation).ChildTable, ITable)
                        bIsEditable = pChildTable.IsEditable
                    Else
                        bIsEditable = pRow.Table.IsEditable
                    End If

                    If bIsEditable Then
                        ' If Me.Attribute("auto_create_if_exist") = True then insert relation row also in case of a already existing child row (concerns only child relations)
                        If Me.Attribute("auto_create_if_exist") = True AndAlso Attribute("direction").ToString.ToLower = "child" Then
                            'add relation even if a child already exists
                            If TypeOf pRow Is Data.Row Then
                                ' Only Data.Row inputs can cause creation. A detached row makes
                                ' the method return an empty array, dropping any rows found
                                ' earlier.
                                If CType(pRow, DataRow).RowState = DataRowState.Detached Then
                                    Return New IRow() {}
                                End If

                                ' With auto_create_if_exist, the rows already found are replaced
                                ' by the single new row. If CreateRow returns Nothing, the found
                                ' rows are kept.
                                Dim pNewRelationRow As IRow = m_pRelation.CreateRow(pRow, Attribute("direction").ToString.ToLower)

                                If Not pNewRelationRow Is Nothing Then
                                    Dim pNewRows(0) As IRow
                                    pNewRows(0) = pNewRelationRow
                                    pRelationRows = pNewRows
                                End If
                            End If
                        ElseIf pRelationRows Is Nothing OrElse pRelationRows.Length = 0 Then
                            'add relation if they do not exist
                            If TypeOf pRow Is Data.Row Then
                                If CType(pRow, DataRow).RowState = DataRowState.Detached Then
                                    Return New IRow() {}
                                End If

                                ' Reached only when nothing was found, so the new row becomes the
                                ' sole result.
                                Dim pNewRelationRow As IRow = m_pRelation.CreateRow(pRow, Attribute("direction").ToString.ToLower)

                                If Not pNewRelationRow Is Nothing Then
                                    Dim pNewRows(0) As IRow
                                    pNewRows(0) = pNewRelationRow
                                    pRelationRows = pNewRows
                                End If
                            End If
                        End If
                    End If
                End If


                ' Without nested interpretors, the rows are returned after every filtering and
                ' sorting step.
                If CType(m_pSubRelations, Hashtable).Count = 0 Then
                    Return pRelationRows
                End If

                Dim pResultRows As IRow() = New IRow() {}
                Dim resultRowLimit As Int32
                Dim mEnum As IDictionaryEnumerator = CType(m_pSubRelations, Hashtable).GetEnumerator
                Dim entry As DictionaryEntry
                Dim pRequester As IRowRequest
                Dim pFoundRows As IRow()
                Dim row As IRow

                ' The loop is over nested interpretors outside and over rows inside, and every
                ' result is appended. For example, two rows that yield three and zero rows from
                ' one nested interpretor give a result of length three.
                While mEnum.MoveNext
                    entry = CType(mEnum.Current, DictionaryEntry)
                    pRequester = CType(entry.Value, IRowRequest)


                    For Each row In pRelationRows
                        pFoundRows = pRequester.GetRows(row)

                        If pFoundRows.Length > 0 Then
                            resultRowLimit = pResultRows.Length
                            ' The array grows by exactly the found count, and the new rows are
                            ' copied in after the existing ones.
                            ReDim Preserve pResultRows(resultRowLimit + pFoundRows.Length - 1)
                            Array.Copy(pFoundRows, 0, pResultRows, resultRowLimit, pFoundRows.Length)
                        End If
                    Next

                End While

                Return pResultRows

            Catch ex As API.AppException
                ' Rethrown directly, but the Finally block still restores the constraint state
                ' before it leaves the method.
                Throw ex

            Catch ex As Exception
                ApplicationException = New API.AppException(ex)

            Finally
                Try
                    .EnableConstraint = bEnableConstraint
                Catch ex As Exception
                    Workspace.Dataset("").ForceEnableConstraint()
                    If ApplicationException Is Nothing Then
                        Throw ex
                    Else
                        Throw ApplicationException
                    End If

                End Try

                If ApplicationException IsNot Nothing Then Throw ApplicationException
            End Try
        End With

        Return New IRow() {}
    End Function

    ''' <summary>
    ''' Unlike GetRow, this always asks the relation for a new row, whatever auto_create and
    ''' editability say. The new row is marked Dirty and passed to the nested interpretors, and the
    ''' first non-Nothing row they create is returned.
    ''' </summary>
    Public Overridable Function CreateRow(ByVal pRow As IRow) As IRow Implements IRowRequest.CreateRow
        If pRow Is Nothing OrElse m_pRelation Is Nothing Then Return Nothing

        Dim bEnableConstraint As Boolean
        Dim ApplicationException As API.AppException = Nothing

        With m_pRelation.Dataset
            bEnableConstraint = .EnableConstraint

            Try
                .EnableConstraint = False
                Dim pRelationRow As IRow = Nothing


                pRelationRow = m_pRelation.CreateRow(pRow, Attribute("direction").ToString.ToLower)

                If pRelationRow IsNot Nothing Then
                    ' Marked before the nested interpretors run, so the row is flagged even if
                    ' they create nothing.
                    pRelationRow.Dirty = True

                    If CType(m_pSubRelations, Hashtable).Count = 0 Then
                        Return pRelationRow
                    End If

                    Dim mEnum As IDictionaryEnumerator = CType(m_pSubRelations, Hashtable).GetEnumerator
                    Dim entry As DictionaryEntry
                    Dim pRequester As IRowRequest
                    Dim pFoundRow As IRow

                    While mEnum.MoveNext
                        entry = CType(mEnum.Current, DictionaryEntry)
                        pRequester = CType(entry.Value, IRowRequest)

                        ' Each nested interpretor creates its own row linked to the row just
                        ' created here, so a chain builds one new row per level.
                        pFoundRow = pRequester.CreateRow(pRelationRow)

                        If pFoundRow IsNot Nothing Then
                            Return pFoundRow
                        End If
                    End While
                Else
                    Return Nothing
                End If

            Catch ex As API.AppException
                Throw ex

            Catch ex As Exception
                ApplicationException = New API.AppException(ex)

            Finally
                Try
                    .EnableConstraint = bEnableConstraint
                Catch ex As Exception
                    Workspace.Dataset("").ForceEnableConstraint()
                    If ApplicationException Is Nothing Then
                        Throw ex
                    Else
                        Throw ApplicationException
                    End If
                End Try

                If ApplicationException IsNot Nothing Then Throw ApplicationException
            End Try
        End With

        ' Reached when every nested interpretor returned Nothing; the row created at this level is
        ' not returned in that case.
        Return Nothing
    End Function

    ''' <summary>
    ''' Links pRow1 and pRow2 through the relation in the configured direction, marks pRow2 Dirty,
    ''' and then passes the same pair to each nested interpretor.
    ''' </summary>
    Public Sub UpdateRelation(ByVal pRow1 As IRow, ByVal pRow2 As IRow) Implements IRowRequest.UpdateRelation
        If pRow1 Is Nothing Then Return
        If m_pRelation Is Nothing Then Return

        Dim bEnableConstraint As Boolean
        Dim ApplicationException As API.AppException = Nothing

        With m_pRelation.Dataset
            bEnableConstraint = .EnableConstraint

            Try
                .EnableConstraint = False
                Dim pNewRelationRow As IRow = pRow2

                m_pRelation.UpdateRelation(pRow1, pRow2, Attribute("direction").ToString.ToLower)
                pRow2.Dirty = True

                If CType(m_pSubRelations, Hashtable).Count = 0 Then
                    Return
                End If

                Dim pFoundRow As IRow = Nothing
                Dim mEnum As IDictionaryEnumerator = CType(m_pSubRelations, Hashtable).GetEnumerator
                Dim entry As DictionaryEntry
                Dim pRequester As IRowRequest

                While mEnum.MoveNext
                    entry = CType(mEnum.Current, DictionaryEntry)
                    pRequester = CType(entry.Value, IRowRequest)

                    ' Each nested interpretor receives the same two rows, not rows derived at this
                    ' level. pFoundRow is never assigned, so the loop visits every entry.
                    pRequester.UpdateRelation(pRow1, pRow2)

                    If pFoundRow IsNot Nothing Then
                        Return
                    End If
                End While

            Catch ex As API.AppException
                Throw ex

            Catch ex As Exception
                ApplicationException = New API.AppException(ex)

            Finally
                Try
                    .EnableConstraint = bEnableConstraint
                Catch ex As Exception
                    Workspace.Dataset("").ForceEnableConstraint()
                    If ApplicationException Is Nothing Then
                        Throw ex
                    Else
                        Throw ApplicationException
                    End If
                End Try

                If ApplicationException IsNot Nothing Then Throw ApplicationException
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Keeps the rows whose column value matches, in input order, growing the result one slot at a
    ''' time. A filter that does not split into exactly two parts returns the input unchanged, and
    ''' an empty input is returned as it is.
    ''' </summary>
    Private Function FilterRelationRows(ByVal pRows As IRow(), ByVal sFilter As String) As IRow()
        If pRows.Length = 0 Then Return pRows

        Dim pFilteredRows As IRow() = New IRow() {}
        Dim pRow As IRow

        ' A filter with no pipe or with more than one pipe gives a part count other than two and
        ' skips filtering.
        Dim pQuery As String() = sFilter.Split(CChar("|"))

        If pQuery.Length = 2 Then
            Dim sWhere As String = String.Empty
            Dim sColumn As String = pQuery(0)
            Dim sValue As String = pQuery(1)
            Dim iRowCount As Int32 = 0

            For Each pRow In pRows
                If API.Data.IsEqual(pRow.Item(sColumn), sValue) Then
                    If iRowCount = 0 Then
                        ReDim pFilteredRows(0)
                        pFilteredRows(iRowCount) = pRow
                    Else
                        ReDim Preserve pFilteredRows(iRowCount)
                        pFilteredRows(iRowCount) = pRow
                    End If
                    iRowCount += 1
                End If
            Next

            Return pFilteredRows
        Else
            Return pRows
        End If
    End Function

    ''' <summary>
    ''' Returns the rows that are not in the Added state, in input order; an empty input is returned
    ''' as it is.
    ''' </summary>
    Private Function FilterNewRelationRows(ByVal pRows As IRow()) As IRow()
        If pRows.Length = 0 Then Return pRows
        Dim i As Integer = 0
        Dim pNewRows As IRow() = New IRow() {}

        For Each pRow As IRow In pRows
            If CType(pRow, DataRow).RowState <> DataRowState.Added Then
                If i = 0 Then
                    ReDim pNewRows(0)
                    pNewRows(i) = pRow
                Else
                    ReDim Preserve pNewRows(i)
                    pNewRows(i) = pRow
                End If
                i += 1
            End If
        Next

        Return pNewRows
    End Function

End Class
End Namespace
