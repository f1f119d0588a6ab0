' Implements a search window over the form's managed table. Create registers the finder settings,
' and Show (also reached through BindData) locates the configured search, clear, list and label
' controls and wires their handlers. Find splits the typed text into terms, builds an in-memory
' filter and a database filter from them, and binds the returned rows to the result list. The
' database syntax (wildcard, upper-case function, concatenation operator and separator literal)
' comes from shared fields that GetCharactersWorkspace sets from the connection string before a
' search. UnbindData detaches the handlers and resets the text and the count label.
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding
Imports System.Xml
Imports System.IO

Public Class FinderFormClass
    Inherits FormClass

    ''' <summary>
    ''' Win32 window-long index that sets a window's owner; Show uses it to attach the finder to the
    ''' window handle held in App.ParentHwnd.
    ''' </summary>
    Private Const GWL_HWNDPARENT = (-8)
    Private Const IDS_START_CHAR_VARIABLE As String = "["
    Private Const IDS_END_CHAR_VARIABLE As String = "]"

    ''' <summary>
    ''' ANSI user32 entry points. The Ptr form is exported only by 64-bit user32, so Show picks
    ''' between them by IntPtr.Size.
    ''' </summary>
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Private Declare Function SetWindowLongPtr Lib "user32" Alias "SetWindowLongPtrA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As IntPtr

#Region " Declarations "

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Delegates returned by UpdateEventHandler for each wired handler. UnbindData passes them back
    ''' to RemoveEventHandler, and a non-Nothing click or clear delegate makes SetSearchControls
    ''' return without rewiring.
    ''' </summary>
    Protected m_pClickFindEvent As [Delegate]
    Protected m_pSearchTextValidatedEvent As [Delegate]
    Protected m_pSearchTextKeyUpEvent As [Delegate]
    Protected m_pClearEvent As [Delegate]
    Protected m_pSearchTextMouseEnterEvent As [Delegate]

    ''' <summary>
    ''' Controls located by SetSearchControls. Any of them may stay Nothing when its name attribute
    ''' is empty or no control of that type exists on the form.
    ''' </summary>
    Protected m_pStringToFind As TextBox
    Protected m_pCheckBoxSearchSelection As CheckBox
    Protected m_pButtonFind As Button
    Protected m_pButtonClear As Button
    Protected m_pLabelFound As Label
    Protected m_plvwItemFound As ListView
    Protected m_pGroupRecherche As GroupBox

    ''' <summary>
    ''' SQL fragments for the database filter. These defaults follow SQL Server syntax, and
    ''' GetCharactersWorkspace overwrites them for each provider before a Find on a table that has a
    ''' DataAdapter.
    ''' </summary>
    Protected m_sSearchAddString As String = "%"
    Protected m_sConcatString As String = "+"
    Protected m_sUcaseString As String = "UPPER"
    Protected m_sSeparatorString As String = "'@'"
    Private m_bSqlServer As Boolean = False

#End Region

#Region " Methods "

    Overloads Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
        MyBase.Create(Parent, XMLElement)

        m_pAttributes.Item("row_class_name") = Identifier
        Dim pXmlHelper As XML = New XML(m_pXmlElement)
        ' Registers each finder setting with its default: -1 for max_row_retrieved (passed on as
        ' the row limit of SelectOracle), empty strings for the column list, tooltip, join and
        ' control names, and False for start_master_transaction.
        pXmlHelper.SetAttribute(m_pAttributes, "max_row_retrieved", -1, "empty")
        pXmlHelper.SetAttribute(m_pAttributes, "separator", "&", "empty")
        pXmlHelper.SetAttribute(m_pAttributes, "query_columns", String.Empty, "empty")
        pXmlHelper.SetAttribute(m_pAttributes, "query_tooltip", String.Empty, "empty")
        pXmlHelper.SetAttribute(m_pAttributes, "query_join", String.Empty, "empty")
        pXmlHelper.SetAttribute(m_pAttributes, "start_master_transaction", False, "boolean")
        ' An empty control name makes NamedControl return Nothing, so that control is simply not
        ' wired.
        For Each sName As String In New String() {"groupsearch_control_name", "clear_control_name", "search_control_name", "list_control_name", "label_control_name"}
            pXmlHelper.SetAttribute(m_pAttributes, sName, String.Empty, "empty")
        Next

    End Sub

    Overloads Overrides Sub Destroy()
        MyBase.Destroy()
    End Sub

    ''' <summary>
    ''' A finder has no row of its own: binding binds its controls (operator lists, result list)
    ''' to no row and shows it.
    ''' </summary>
    Public Overrides Function BindData(ByVal pRows() As IRow, Optional ByVal Behaviour As String = "") As Object
        CreateControl()
        If m_pBindingMgr IsNot Nothing Then CType(m_pBindingMgr, IDataReceiver).BindData(New IRow() {}, "")
        Show(pRows)
        Return Nothing
    End Function

    Overloads Overrides Sub Show(ByVal pRows() As IRow)
        Try
            If [Attribute]("title") IsNot Nothing Then Text = CType([Attribute]("title"), String)

            CreateControl()
            ' The controls must exist (CreateControl) before SetSearchControls looks them up by
            ' name and by type.
            SetSearchControls()

            m_bLoaded = True
            MyBase.Show()

            Try
                ' Only a positive handle is used as the owner. Any failure to set it is swallowed,
                ' so the window still shows, just unowned.
                If App.ParentHwnd > 0 Then
                    ' A 64-bit process has pointer-sized handles and only SetWindowLongPtrA
                    ' exists, while a 32-bit process uses SetWindowLongA with an Integer handle.
                    If IntPtr.Size = 8 Then
                        Call SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, CType(App.ParentHwnd, IntPtr))
                    Else
                        Call SetWindowLong(Me.Handle.ToInt32(), GWL_HWNDPARENT, App.ParentHwnd)
                    End If
                End If
            Catch ex As Exception
            End Try

            Me.Activate()
            ' Focus goes to the search text so the user can type and press Enter at once.
            m_pStringToFind.Focus()

        Catch ex As AppException
            ' AppExceptions pass through unchanged; any other exception is wrapped with the
            ' form-creation message.
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_FORM_CREATE"))
        End Try
    End Sub

    Overrides Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As transactionAction)
        Try
            ' The base unbinding runs first. Then each handler recorded by SetSearchControls is
            ' detached from the control it was attached to, and handlers that were never attached
            ' are skipped.
            MyBase.UnbindData(pRows, eTransaction)

            'Remove event handler
            If m_pClickFindEvent IsNot Nothing Then
                RemoveEventHandler(m_pClickFindEvent, m_pButtonFind, "Click", "OnFindClicked")
            End If

            If m_pSearchTextValidatedEvent IsNot Nothing Then
                RemoveEventHandler(m_pSearchTextValidatedEvent, m_pStringToFind, "Validated", "OnSearchTextValidated")
            End If

            If m_pSearchTextMouseEnterEvent IsNot Nothing Then
                RemoveEventHandler(m_pSearchTextMouseEnterEvent, m_pStringToFind, "MouseEnter", "OnSearchTextMouseEnter")
            End If

            If m_pSearchTextKeyUpEvent IsNot Nothing Then
                RemoveEventHandler(m_pSearchTextKeyUpEvent, m_pStringToFind, "KeyUp", "OnSearchTextKeyUp")
            End If

            If m_pClearEvent IsNot Nothing Then
                RemoveEventHandler(m_pClearEvent, m_pButtonClear, "Click", "OnClearClicked")
            End If

            If m_pLabelFound IsNot Nothing Then
                ' The label and the search text return to their empty state, so a reused form does
                ' not show the previous search.
                m_pLabelFound.Text = "Nombre d'entités trouvées: "
            End If

            If m_pStringToFind IsNot Nothing Then
                m_pStringToFind.Text = String.Empty
            End If

        Catch ex As AppException
            Throw ex

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_UNBIND_FORM"))
        End Try
    End Sub

    Public Overrides Sub RefreshRow()
        Try
            If m_pBindingMgr IsNot Nothing Then
                CType(m_pBindingMgr, IDataReceiver).RefreshRow()
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_REFRESH_FORM"))
        End Try
    End Sub

    Private Sub OnSearchTextValidated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The control that raised Validated becomes the search box that Find reads.
        m_pStringToFind = CType(sender, System.Windows.Forms.TextBox)
    End Sub

    Private Sub OnSearchTextMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Switching the tooltip off and on again resets it, so the query_tooltip hint can appear
        ' again each time the pointer enters the box.
        tltFinder.Active = False
        tltFinder.Active = True
    End Sub

    Private Sub OnSearchTextKeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Enter starts a search. When no search box was recorded, the first TextBox on the form is
        ' taken.
        If e.KeyCode = Keys.Enter Then
            If m_pStringToFind Is Nothing Then
                m_pStringToFind = CType(GetControlByType(Me, GetType(System.Windows.Forms.TextBox)), TextBox)
            End If
            Find()
        End If
    End Sub
    Private Sub OnFindClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Find()
    End Sub

    ''' <summary>
    ''' Finds the search controls among those the XML created, by the names the configuration
    ''' gives (the search text box and the selection check box by type), and attaches their
    ''' handlers. UnbindData detaches them, so the next Show attaches them again.
    ''' </summary>
    Protected Sub SetSearchControls()
        ' Returns at once when either button handler is already recorded, so repeated Show calls
        ' do not attach a second copy of each handler.
        If m_pClickFindEvent IsNot Nothing OrElse m_pClearEvent IsNot Nothing Then Exit Sub
        m_pGroupRecherche = CType(NamedControl("groupsearch_control_name"), GroupBox)
        m_pButtonFind = CType(NamedControl("search_control_name"), Button)
        m_pButtonClear = CType(NamedControl("clear_control_name"), Button)
        m_plvwItemFound = CType(NamedControl("list_control_name"), ListView)
        m_pLabelFound = CType(NamedControl("label_control_name"), Label)
        ' The check box and, when not already set, the search box are found by type rather than by
        ' a configured name.
        m_pCheckBoxSearchSelection = CType(GetControlByType(Me, GetType(CheckBox)), CheckBox)
        If m_pStringToFind Is Nothing Then m_pStringToFind = CType(GetControlByType(Me, GetType(TextBox)), TextBox)

        If m_pButtonFind IsNot Nothing Then m_pClickFindEvent = UpdateEventHandler(m_pButtonFind, "Click", "OnFindClicked")
        If m_pButtonClear IsNot Nothing Then m_pClearEvent = UpdateEventHandler(m_pButtonClear, "Click", "OnClearClicked")
        If m_pStringToFind IsNot Nothing Then
            m_pSearchTextValidatedEvent = UpdateEventHandler(m_pStringToFind, "Validated", "OnSearchTextValidated")
            m_pSearchTextKeyUpEvent = UpdateEventHandler(m_pStringToFind, "KeyUp", "OnSearchTextKeyUp")
            m_pSearchTextMouseEnterEvent = UpdateEventHandler(m_pStringToFind, "MouseEnter", "OnSearchTextMouseEnter")
            ' The tooltip text comes from query_tooltip, which is empty by default.
            tltFinder.SetToolTip(m_pStringToFind, CStr(Attribute("query_tooltip", String.Empty)))
        End If
    End Sub

    Private Function NamedControl(ByVal sAttribute As String) As System.Windows.Forms.Control
        ' An empty or missing name returns Nothing instead of searching the form. A control found
        ' with another type makes the caller's CType throw.
        If CStr(Attribute(sAttribute, String.Empty)) = String.Empty Then Return Nothing
        Return GetControlByName(Me, CStr(Attribute(sAttribute)))
    End Function

    ''' <summary>
    ''' Searches the managed table for rows holding every word and "quoted phrase" of the search
    ''' text in one of the query columns (all columns when none are configured) or, with
    ''' query_join "Table.Column", in that column of the related row. At most max_row_retrieved
    ''' rows are shown in the result list and counted in the label.
    ''' </summary>
    Protected Overridable Sub Find()
        Try
            ' The Finally block restores the normal cursor whatever the outcome.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Dim queryTable As ITable = ManagedTable
            ' Only a table with a DataAdapter gets provider-specific syntax. Otherwise the field
            ' values left by the last search, or the defaults, are used.
            If queryTable.DataAdapter IsNot Nothing Then GetCharactersWorkspace(CType(queryTable, Table))

            Dim queryColumns() As String = Nothing
            ' query_columns (comma-separated) takes priority. With no columns but a query_join,
            ' queryColumns stays Nothing and only the join can match. With neither, every column
            ' of the table is searched.
            If CStr(Attribute("query_columns", String.Empty)) <> String.Empty Then
                queryColumns = CStr(Attribute("query_columns")).Split(New Char() {","c})
            ElseIf CStr(Attribute("query_join", String.Empty)) = String.Empty Then
                Dim pColumns As New ArrayList
                For Each pColumn As System.Data.DataColumn In CType(queryTable, System.Data.DataTable).Columns
                    pColumns.Add(pColumn.ColumnName)
                Next
                queryColumns = CType(pColumns.ToArray(GetType(String)), String())
            End If

            Dim pSB As New System.Text.StringBuilder
            Dim pSBDb As New System.Text.StringBuilder
            ' Apostrophes are doubled before splitting, so each term can sit inside a quoted LIKE
            ' literal.
            For Each sTerm As String In BuildTextArrayToFind(m_pStringToFind.Text.Replace("'", "''"))
                ' Example: the input red "big car" gives the terms red and "big car". The second
                ' becomes @big car@, which matches only between two separators, that is, a whole
                ' column value.
                If sTerm.StartsWith(Chr(34)) Then sTerm = sTerm.Replace(Chr(34), "@") ' a phrase is a whole column value
                ' Both builders get the same AND, so every term must match somewhere and the two
                ' filters stay in step.
                If pSB.Length > 0 Then pSB.Append(" AND ") : pSBDb.Append(" AND ")
                ' The in-memory form uses DataColumn expression syntax. Each column is converted
                ' to text with null as '', the columns are joined by + and '@', and the term keeps
                ' the case it was typed in, between % wildcards.
                pSB.Append("(" & TermCondition(queryTable, queryColumns, sTerm, "ISNULL(CONVERT({0},'System.String'),'')", "+", "'@'", "%", sTerm))
                ' The database form upper-cases both sides (the provider's upper-case function on
                ' the columns, UCase on the term) and uses the provider's concatenation operator,
                ' separator and wildcard.
                pSBDb.Append("(" & TermCondition(queryTable, queryColumns, sTerm, m_sUcaseString & "({0})", m_sConcatString, m_sSeparatorString, m_sSearchAddString, UCase(sTerm)))
            Next
            ' Both filters and the row limit go to SelectOracle, and the rows it returns replace
            ' the list contents and the count.
            ShowFound(queryTable.SelectOracle(pSB.ToString, pSBDb.ToString, "", CInt(Attribute("max_row_retrieved", -1))))

        Catch ex As AppException
            ' Errors are shown in a message box titled with the form caption instead of being
            ' rethrown, since Find runs from UI events.
            ex.ShowMsg(Me.Text)
        Catch ex As Exception
            Dim findException As New AppException(ex, ResMan.GetString("ERR_ON_FIND"))
            findException.ShowMsg(Me.Text)
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' One term: the columns joined between separators match it, or the key of a related row
    ''' whose join column matches it. Closes the parenthesis opened by the caller.
    ''' </summary>
    Private Function TermCondition(ByVal queryTable As ITable, ByVal queryColumns() As String, ByVal sTerm As String, ByVal sColumnFormat As String, ByVal sConcat As String, ByVal sSeparator As String, ByVal sWildcard As String, ByVal sValue As String) As String
        Dim pConditions As New ArrayList
        If queryColumns IsNot Nothing Then
            ' Example with the columns Name and City, the format UPPER({0}), the concatenation +
            ' and the separator '@': '@' + UPPER(Name) + '@' + UPPER(City) + '@' LIKE '%RED%'. The
            ' outer separators let a phrase such as %@BIG CAR@% match a full value of the first or
            ' last column too.
            Dim sConcatColumns As String = sSeparator
            For Each sColumn As String In queryColumns
                sConcatColumns &= " " & sConcat & " " & String.Format(sColumnFormat, sColumn.Trim()) & " " & sConcat & " " & sSeparator
            Next
            pConditions.Add(sConcatColumns & " LIKE '" & sWildcard & sValue & sWildcard & "'")
        End If
        ' query_join has the form Relation.Column. Any other number of dot-separated parts leaves
        ' the join out.
        Dim sJoin() As String = CStr(Attribute("query_join", String.Empty)).Split(New Char() {"."c})
        If sJoin.Length = 2 Then
            Dim relation As System.Data.DataRelation = queryTable.FindRelation(sJoin(0))
            ' When the managed table is the parent of the relation, the related rows are children
            ' and the key is the parent column; otherwise the roles swap. Only the first column of
            ' a multi-column relation is used.
            Dim bChild As Boolean = relation.ParentTable Is queryTable
            Dim relatedTable As ITable = CType(IIf(bChild, relation.ChildTable, relation.ParentTable), ITable)
            Dim sKey As String = CType(IIf(bChild, relation.ParentColumns(0), relation.ChildColumns(0)), System.Data.DataColumn).ColumnName
            Dim sRelatedKey As String = CType(IIf(bChild, relation.ChildColumns(0), relation.ParentColumns(0)), System.Data.DataColumn).ColumnName
            ' The phrase markers are stripped, so the related column is matched as a substring
            ' like any plain word.
            Dim sWord As String = sTerm.Trim("@"c)
            Dim pValues As New ArrayList
            For Each pRow As IRow In relatedTable.SelectOracle(sJoin(1) & " LIKE '%" & sWord & "%'", m_sUcaseString & "(" & sJoin(1) & ") LIKE '" & m_sSearchAddString & UCase(sWord) & m_sSearchAddString & "'")
                ' String keys are quoted for the IN list, and other keys are inserted as their
                ' text; for example, related rows with keys 3 and 7 give Id IN (3,7).
                If TypeOf pRow.Item(sRelatedKey) Is String Then pValues.Add("'" & pRow.Item(sRelatedKey) & "'") Else pValues.Add(pRow.Item(sRelatedKey))
            Next
            If pValues.Count > 0 Then pConditions.Add(sKey & " IN (" & String.Join(",", pValues.ToArray()) & ")")
        End If
        ' With no column list and no related match, the term becomes 1 = 0. The whole AND
        ' condition then selects nothing instead of containing an empty parenthesis.
        If pConditions.Count = 0 Then pConditions.Add("1 = 0")
        Return String.Join(" OR ", pConditions.ToArray()) & ")"
    End Function

    ''' <summary>
    ''' Shows the rows found in the result list (a list bound to rows) and their count in the
    ''' label.
    ''' </summary>
    Protected Sub ShowFound(ByVal pRows() As IRow)
        ' Only a list that implements IDataReceiver is filled. The label shows the number of rows
        ' received, which is already capped by the row limit passed to SelectOracle.
        If TypeOf m_plvwItemFound Is IDataReceiver Then CType(m_plvwItemFound, IDataReceiver).BindData(pRows, "")
        If m_pLabelFound IsNot Nothing Then m_pLabelFound.Text = "Nombre d'entités trouvées: " & pRows.Length
    End Sub

    ''' <summary>
    ''' Empties the search text, the result list and the count.
    ''' </summary>
    Protected Overridable Sub OnClearClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        If m_pStringToFind IsNot Nothing Then m_pStringToFind.Text = String.Empty
        ' An empty array clears the list and shows a count of 0.
        ShowFound(New IRow() {})
    End Sub

    Protected Function BuildStringsToFind(ByVal sStringToFind As String, ByVal queryColumns() As String, ByVal sQueryJoin As String) As String()
        Dim pStringToFind() As String = Nothing
        sStringToFind = sStringToFind.Replace("'", "''")
        Dim pStringArrayValid() As String
        pStringArrayValid = sStringToFind.Split(New Char() {Chr(34)})

        If pStringArrayValid.Length = 1 Then
            If queryColumns Is Nothing And Not sQueryJoin = String.Empty Then
                ReDim Preserve pStringToFind(0)
                pStringToFind(0) = sStringToFind
                Return pStringToFind
            ElseIf Not queryColumns Is Nothing AndAlso queryColumns.Length = 1 And sQueryJoin = String.Empty Then
                ReDim Preserve pStringToFind(0)
                pStringToFind(0) = sStringToFind
                Return pStringToFind
            Else
                Return sStringToFind.Split(New Char() {" "})
            End If
        End If

        Dim iIndex As Integer = 0
        Dim sStringConcat As String = String.Empty
        Dim chars() As Char = sStringToFind.ToCharArray
        Dim bPremierGuillemets As Boolean = False
        Dim i As Integer

        For i = 0 To chars.Length - 1
            If Not bPremierGuillemets Then
                If CType(chars(i), String) = Chr(34) Then
                    bPremierGuillemets = True
                ElseIf CType(chars(i), String) = " " And Trim(sStringConcat) <> String.Empty Then
                    ReDim Preserve pStringToFind(iIndex)
                    pStringToFind(iIndex) = sStringConcat
                    iIndex = iIndex + 1
                    sStringConcat = ""
                ElseIf CType(chars(i), String) <> " " Then
                    sStringConcat &= chars(i)
                End If
            Else
                If CType(chars(i), String) = Chr(34) Then
                    ReDim Preserve pStringToFind(iIndex)
                    pStringToFind(iIndex) = sStringConcat
                    iIndex = iIndex + 1
                    sStringConcat = ""
                    bPremierGuillemets = False
                ElseIf CType(chars(i), String) = " " Then
                    sStringConcat &= chars(i)
                Else
                    sStringConcat &= chars(i)
                End If
            End If
        Next
        If sStringConcat <> String.Empty Then
            ReDim Preserve pStringToFind(iIndex)
            pStringToFind(iIndex) = sStringConcat
            iIndex = iIndex + 1
        End If

        Return pStringToFind

    End Function

    'Adapt workspace characters to Server connexxion (access/SQL/Oracle)
    Protected Sub GetCharactersWorkspace(ByVal queryTable As Table)
        ' The provider name in the connection string chooses the dialect. Oracle concatenates with
        ' ||; Access uses the * wildcard, UCASE, & and a double-quoted separator; SQL Server uses
        ' +. Any other provider raises an AppException, which Find reports before building a
        ' query.
        If queryTable.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("OraOLEDB.Oracle") <> -1 Then
            'ORACLE
            m_sSearchAddString = "%"
            m_sUcaseString = "UPPER"
            m_sConcatString = "||"
            m_sSeparatorString = "'@'"
        ElseIf queryTable.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("Microsoft.Jet.OLEDB") <> -1 Then
            'ACCESS
            m_sSearchAddString = "*"
            m_sUcaseString = "UCASE"
            m_sConcatString = "&"
            m_sSeparatorString = Chr(34) + "@" + Chr(34)
        ElseIf queryTable.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("SQLOLEDB") <> -1 Then
            'SQL
            m_sSearchAddString = "%"
            m_sUcaseString = "UPPER"
            m_sConcatString = "+"
            m_sSeparatorString = "'@'"
        Else
            Throw New AppException("Ce type de base données n'est pas supporté (" & queryTable.DataAdapter.InsertCommand.Connection.ConnectionString & ".")
        End If
    End Sub



    'Creates an arraylist with the words to search
    Protected Function BuildTextArrayToFind(ByVal sTextToFind As String) As ArrayList
        'Build an array with the differents texts to find
        Dim bPremierGuillemets As Boolean = False
        Dim chars() As Char
        Dim i As Integer
        Dim sStringConcat As String = String.Empty
        Dim listTextToFind As New ArrayList

        Try
            chars = sTextToFind.ToCharArray

            ' Outside quotes, a space ends a word and repeated spaces are dropped. A quote opens a
            ' phrase and is kept, and everything up to the next quote, spaces included, is kept
            ' along with both quotes. Example: red "big car" x gives red, "big car" and x. A quote
            ' right after letters stays in the same term, and an unclosed phrase is added as it
            ' stands at the end.
            For i = 0 To chars.Length - 1
                If Not bPremierGuillemets Then
                    If CType(chars(i), String) = Chr(34) Then
                        sStringConcat &= chars(i)
                        bPremierGuillemets = True
                    ElseIf CType(chars(i), String) = " " And Trim(sStringConcat) <> String.Empty Then
                        listTextToFind.Add(sStringConcat)
                        sStringConcat = String.Empty
                    ElseIf CType(chars(i), String) <> " " Then
                        sStringConcat &= chars(i)
                    End If
                Else
                    If CType(chars(i), String) = Chr(34) Then
                        sStringConcat &= chars(i)
                        listTextToFind.Add(sStringConcat)
                        sStringConcat = String.Empty
                        bPremierGuillemets = False
                    Else
                        sStringConcat &= chars(i)
                    End If
                End If
            Next i

            If sStringConcat <> String.Empty Then
                listTextToFind.Add(sStringConcat)
            End If

            Return listTextToFind
        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

End Class
