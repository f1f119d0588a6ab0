' Runs a free-text search over the table a form manages and lists the rows it finds. On Show it
' looks up its search controls from configured names, or by type, and attaches handlers to them.
' Pressing Enter in the text box or clicking the find button calls Find. Find first reads the
' workspace's SQL characters, then splits the text into terms and builds extra OR clauses from
' coded-value domains and from a joined table. It then queries by IFind, by a concatenated LIKE or
' inside the map selection, and binds the rows to the result list. The wildcard, upper-case
' function, concat operator and separator that GetCharactersWorkspace stores are read later by
' FindConcat, SearchInDomain and FindOnSelection, so it has to run first.
Option Strict Off
Option Explicit On

Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.Mask
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports Welvoto.Topoforms.Engine.API.Extensions

Namespace ESRI.Mask
''' <summary>
''' Search form built on FormClass. It owns no row of its own: binding gives its manager an empty
''' row set, and the search results go only to the result list.
''' </summary>
Public Class FinderFormClass
    Inherits Welvoto.Topoforms.Engine.Mask.FormClass

#Region "IDs de ressources"
    Private Const IDS_START_CHAR_VARIABLE As String = "["
    Private Const IDS_END_CHAR_VARIABLE As String = "]"
#End Region

#Region "Declarations"
    ''' <summary>
    ''' Delegates returned by UpdateEventHandler are kept so that UnbindData can detach the same
    ''' handlers. SetSearchControls treats a non-Nothing click or clear delegate as a sign that the
    ''' handlers are already attached.
    ''' </summary>
    Protected m_pClickFindEvent As [Delegate]
    Protected m_pSearchTextValidatedEvent As [Delegate]
    Protected m_pSearchTextKeyUpEvent As [Delegate]
    Protected m_pClearEvent As [Delegate]
    Protected m_pSearchTextMouseEnterEvent As [Delegate]
    ''' <summary>
    ''' The search text box is found by type, not by configured name, and OnSearchTextValidated
    ''' replaces it with whichever text box raised Validated. Find always reads its text from this
    ''' field.
    ''' </summary>
    Protected m_pStringToFind As System.Windows.Forms.TextBox
    Protected m_pCheckBoxSearchSelection As System.Windows.Forms.CheckBox
    Protected m_pButtonFind As System.Windows.Forms.Button
    Protected m_pButtonClear As System.Windows.Forms.Button
    Protected m_pLabelFound As System.Windows.Forms.Label
    Protected m_plvwItemFound As System.Windows.Forms.ListView
    Protected m_pGroupRecherche As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' GetCharactersWorkspace sets this to the workspace's many-match wildcard. On SQL Server it
    ''' falls back to "%" when the workspace returns none.
    ''' </summary>
    Private m_sSearchAddString As String 'utilisé pour ajouter les % autour de la chaine recherchée
    ''' <summary>
    ''' Infix concatenation operator used to join columns into one searchable expression. A
    ''' workspace function name of CONCAT is turned into "||", and Nothing becomes "&amp;".
    ''' </summary>
    Private m_sConcatString As String
    ''' <summary>
    ''' Name of the workspace's upper-case function. It is applied to each column so that the
    ''' upper-cased search pattern matches whatever the case of the data.
    ''' </summary>
    Private m_sUcaseString As String 'UCASE
    'm_sSeparator permet d'appliquer un séparateur entre les champs de la recherche concaténée
    Private m_sSeparatorString As String
    ''' <summary>
    ''' Set when the concat operator is "+". FindConcat then wraps columns in ISNULL, because with
    ''' "+" a single NULL column would make the whole concatenation NULL.
    ''' </summary>
    Private m_bSqlServer As Boolean = False
#End Region

#Region "Windows Code"
    ''' <summary>
    ''' 32-bit form of the call that sets the window's owner. Show uses it when IntPtr.Size is 4.
    ''' </summary>
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

    ''' <summary>
    ''' Pointer-sized form of the same call, used in a 64-bit process so that the handle is not cut
    ''' to 32 bits.
    ''' </summary>
    Private Declare Function SetWindowLongPtr Lib "user32" Alias "SetWindowLongPtrA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As IntPtr

    ''' <summary>
    ''' Index of the owner (parent) window slot for SetWindowLong. Setting it keeps the form above
    ''' the host window given by App.ParentHwnd.
    ''' </summary>
    Private Const GWL_HWNDPARENT As Integer = (-8)
#End Region

    Public Sub New()
        MyBase.New()

        'Cet appel est requis par le concepteur.
        InitializeComponent()

        'Ajoutez une initialisation quelconque après l'appel InitializeComponent()

    End Sub

    ''' <summary>
    ''' Créé le formulaire
    ''' </summary>
    ''' <param name="Parent"></param>
    ''' <param name="XMLElement"></param>
    ''' <remarks>El ClassName doit donc coincider obligatoirement avec l'Id d'un élément XML du fichier XML.
    ''' Dans ce cas il n'est pas nécessaire de l'indiquer dans la ligne SetParameter de la macro ouvrant le fichier; 
    ''' d'autre part, si l'attribut row_class_name est indiqué, il doit avoir la même valeur que l'attribut class_name du nouvel objet</remarks>
    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
        ' The base class fills the attribute table from the XML element. The defaults below are
        ' then registered for the finder's own attributes, and row_class_name is forced to the
        ' form's Identifier.
        MyBase.Create(Parent, XMLElement)

        'Gestion des attributs de l'objet
        m_pAttributes("row_class_name") = CStr(Me.Identifier)

        'Gestion des attributs de l'objet
        With New API.XML(m_pXmlElement)
            '           Gestion des attributs perso 
            .SetAttribute(m_pAttributes, "max_row_retrieved", -1, "empty")
            ' The separator is used by FindOnSelection. When it appears with a space on each side
            ' in the search text, it is replaced by the wildcard.
            .SetAttribute(m_pAttributes, "separator", "&", "empty")
            ' The query columns are a comma-separated list. When it is empty, the search uses all
            ' fields (FindConcat) or the IFind fields (FindOnFeatureLayer).
            .SetAttribute(m_pAttributes, "query_columns", String.Empty, "empty")
            .SetAttribute(m_pAttributes, "query_tooltip", String.Empty, "empty")
            ' The join is expected as "TABLE.COLUMN". BuildJoinAddWhereClause rejects any value
            ' that does not split into exactly two parts on the dot.
            .SetAttribute(m_pAttributes, "query_join", String.Empty, "empty")
            .SetAttribute(m_pAttributes, "start_master_transaction", False, "boolean")
            ' These attributes name the controls that SetSearchControls looks up. When one is left
            ' empty, NamedControl returns Nothing and that control is simply not wired.
            For Each sName As String In New String() {"groupsearch_control_name", "clear_control_name", "search_control_name", "list_control_name", "label_control_name"}
                .SetAttribute(m_pAttributes, sName, String.Empty, "empty")
            Next
        End With
    End Sub

    ''' <summary>
    ''' A finder has no row of its own: binding binds its controls to no row and shows it.
    ''' </summary>
    Public Overrides Function BindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object
        ' The controls must exist before Show looks them up. The binding manager is given an empty
        ' row array, and the rows passed in only reach Show. The function always returns Nothing.
        CreateControl()
        If m_pBindingMgr IsNot Nothing Then CType(m_pBindingMgr, IDataReceiver).BindData(New Welvoto.Topoforms.Engine.Data.IRow() {}, "")
        Show(pRows)
        Return Nothing
    End Function

    Public Overrides Sub Destroy()
        ' Nothing extra to release here: the handlers are detached in UnbindData, not on destroy.
        MyBase.Destroy()
    End Sub

    ''' <summary>
    ''' The order matters. Controls are created, then found and wired, then the form is marked
    ''' loaded and shown. Only then is a window handle available to set the owner, focus the text
    ''' box and activate the form.
    ''' </summary>
    Public Overloads Overrides Sub Show(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow)
        Try
            If Not Attribute("title", Nothing) Is Nothing Then Me.Text = CStr(Attribute("title", Nothing))
            CreateControl()
            SetSearchControls()

            m_bLoaded = True

            MyBase.Show()

            Try
                ' The form is made owned by the host window only when a handle was provided.
                ' Errors are swallowed so that failing to set the owner never stops the form from
                ' showing.
                If App.ParentHwnd > 0 Then
                    ' IntPtr.Size is 8 in a 64-bit process, where the pointer-sized entry point
                    ' must be used.
                    If IntPtr.Size = 8 Then
                        SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, CType(App.ParentHwnd, IntPtr))
                    Else
                        SetWindowLong(Me.Handle.ToInt32(), GWL_HWNDPARENT, App.ParentHwnd)
                    End If
                End If
            Catch ex As Exception
            End Try

            Activate()

            'Focus sur un champs de saisie
            m_pStringToFind.Focus()
        Catch ex As AppException
            ' An AppException is passed on as is. Any other exception is wrapped with the
            ' form-creation message.
            Throw ex
        Catch ex As Exception
            'Levé d'une exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_FORM_CREATE"))
        End Try
    End Sub

    ''' <summary>
    ''' Base unbinding runs first. Then each handler that was attached is removed through the
    ''' delegate saved in SetSearchControls, and the label and search text are reset.
    ''' </summary>
    Public Overrides Sub UnbindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, ByVal eTransaction As transactionAction)
        Try
            MyBase.UnbindData(pRows, eTransaction)

            'Déréférence les objets Control06
            If Not m_pClickFindEvent Is Nothing Then Me.RemoveEventHandler(m_pClickFindEvent, m_pButtonFind, "Click", "OnFindClicked")
            If Not m_pSearchTextValidatedEvent Is Nothing Then Me.RemoveEventHandler(m_pSearchTextValidatedEvent, m_pStringToFind, "Validated", "OnSearchTextValidated")
            If Not m_pSearchTextMouseEnterEvent Is Nothing Then Me.RemoveEventHandler(m_pSearchTextMouseEnterEvent, m_pStringToFind, "MouseEnter", "OnSearchTextMouseEnter")
            If Not m_pSearchTextKeyUpEvent Is Nothing Then Me.RemoveEventHandler(m_pSearchTextKeyUpEvent, m_pStringToFind, "KeyUp", "OnSearchTextKeyUp")
            If Not m_pClearEvent Is Nothing Then Me.RemoveEventHandler(m_pClearEvent, m_pButtonClear, "Click", "OnClearClicked")

            'Efface le texte dans les champs
            If Not Me.m_pLabelFound Is Nothing Then m_pLabelFound.Text = "Nombre d'entités trouvées: "
            ' Only the text box and the label are reset here. The result list keeps whatever rows
            ' it was given until it is rebound.
            If Not Me.m_pStringToFind Is Nothing Then m_pStringToFind.Text = String.Empty
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            'Levé d'une exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_UNBIND_FORM"))
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the refresh to the binding manager. Without a manager, the call does nothing.
    ''' </summary>
    Public Overrides Sub RefreshRow()
        Try
            'Rafraîchit le binding
            If Not m_pBindingMgr Is Nothing Then
                CType(m_pBindingMgr, IDataReceiver).RefreshRow()
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            'Levé d'une exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_REFRESH_FORM"))
        End Try
    End Sub
    ''' <summary>
    ''' Makes the text box that last raised Validated the one Find reads from, which matters when
    ''' the form holds more than one text box.
    ''' </summary>
    Private Sub OnSearchTextValidated(ByVal sender As Object, ByVal e As System.EventArgs)
        'Récupère le contrôle appelant
        m_pStringToFind = CType(sender, System.Windows.Forms.TextBox)
    End Sub

    Private Sub OnSearchTextMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The tooltip is switched off and back on so that it can show again each time the mouse
        ' re-enters the text box.
        tltFinder.Active = False
        tltFinder.Active = True
    End Sub

    ''' <summary>
    ''' Only the Enter key starts a search. If the text box was never found, it is looked up by type
    ''' once more before Find reads it.
    ''' </summary>
    Private Sub OnSearchTextKeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        'Si la touche entrée est appuyée
        If e.KeyCode = Keys.Enter Then
            'Récupère le contrôle appelant
            If m_pStringToFind Is Nothing Then m_pStringToFind = CType(GetControlByType(Me, GetType(System.Windows.Forms.TextBox)), System.Windows.Forms.TextBox)

            Find()
        End If
    End Sub

    ''' <summary>
    ''' The find button does the same thing as pressing Enter in the text box.
    ''' </summary>
    Private Sub OnFindClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Find()
    End Sub

    ''' <summary>
    ''' Finds the search controls by the names the configuration gives (the search text box and
    ''' the selection check box by type) and attaches their handlers; UnbindData detaches them.
    ''' </summary>
    Protected Sub SetSearchControls()
        ' Show calls this every time it runs. The guard stops the handlers from being attached a
        ' second time once the find or clear delegate exists.
        If m_pClickFindEvent IsNot Nothing OrElse m_pClearEvent IsNot Nothing Then Exit Sub
        ' Each control is found by the name held in its attribute. CType turns a missing control
        ' into Nothing, but it throws if the named control is of another type.
        m_pGroupRecherche = CType(NamedControl("groupsearch_control_name"), System.Windows.Forms.GroupBox)
        m_pButtonFind = CType(NamedControl("search_control_name"), System.Windows.Forms.Button)
        m_pButtonClear = CType(NamedControl("clear_control_name"), System.Windows.Forms.Button)
        m_plvwItemFound = CType(NamedControl("list_control_name"), System.Windows.Forms.ListView)
        m_pLabelFound = CType(NamedControl("label_control_name"), System.Windows.Forms.Label)
        ' The selection check box is found by type. When there is none, FindOnFeatureLayer never
        ' searches inside the map selection.
        m_pCheckBoxSearchSelection = CType(GetControlByType(Me, GetType(System.Windows.Forms.CheckBox)), System.Windows.Forms.CheckBox)
        ' An existing text box, for example one set by the Validated handler, is kept and not
        ' replaced by the type lookup.
        If m_pStringToFind Is Nothing Then m_pStringToFind = CType(GetControlByType(Me, GetType(System.Windows.Forms.TextBox)), System.Windows.Forms.TextBox)

        ' Each handler is attached only when its control exists, so a form without a clear button
        ' still searches.
        If m_pButtonFind IsNot Nothing Then m_pClickFindEvent = UpdateEventHandler(m_pButtonFind, "Click", "OnFindClicked")
        If m_pButtonClear IsNot Nothing Then m_pClearEvent = UpdateEventHandler(m_pButtonClear, "Click", "OnClearClicked")
        If m_pStringToFind IsNot Nothing Then
            m_pSearchTextValidatedEvent = UpdateEventHandler(m_pStringToFind, "Validated", "OnSearchTextValidated")
            m_pSearchTextKeyUpEvent = UpdateEventHandler(m_pStringToFind, "KeyUp", "OnSearchTextKeyUp")
            m_pSearchTextMouseEnterEvent = UpdateEventHandler(m_pStringToFind, "MouseEnter", "OnSearchTextMouseEnter")
            ' The tooltip text comes from query_tooltip, so the form's configuration can describe
            ' the search syntax to the user.
            tltFinder.SetToolTip(m_pStringToFind, CStr(Attribute("query_tooltip", String.Empty)))
        End If
    End Sub

    ''' <summary>
    ''' An empty or missing attribute returns Nothing without searching the control tree.
    ''' </summary>
    Private Function NamedControl(ByVal sAttribute As String) As System.Windows.Forms.Control
        If CStr(Attribute(sAttribute, String.Empty)) = String.Empty Then Return Nothing
        Return GetControlByName(Me, CStr(Attribute(sAttribute)))
    End Function

    ''' <summary>
    ''' Searches the managed layer or table for the words and "quoted phrases" typed: within the
    ''' layer's map selection when the check box is ticked, otherwise by Find (one term) or over
    ''' the query columns joined (several terms), also matching the codes of domain descriptions
    ''' and the keys of rows whose query_join column holds a term. Shows at most
    ''' max_row_retrieved rows in the result list and their count in the label.
    ''' </summary>
    Protected Overridable Sub Find()
        ' The wait cursor is set here and restored in Finally, whether the search succeeds or
        ' fails.
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Dim queryTable As Welvoto.Topoforms.Engine.Data.ITable = ManagedTable
            ' The cast requires the managed table to be ESRI-backed. Any other table type ends in
            ' the generic error message below.
            Dim esriTable As Global.ESRI.ArcGIS.Geodatabase.ITable = CType(queryTable, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable
            ' This must come before the clause builders and searches, because they read the
            ' wildcard, upper, concat and separator strings it stores.
            GetCharactersWorkspace(CType(esriTable, Global.ESRI.ArcGIS.Geodatabase.IDataset).Workspace)

            Dim queryColumns() As String = Nothing
            ' Column names are split on commas but not trimmed here. BuildDomainAddWhereClause
            ' trims each name, while FindConcat uses the names as written.
            If CStr(Attribute("query_columns", String.Empty)) <> String.Empty Then queryColumns = CStr(Attribute("query_columns")).Split(New Char() {","c})
            ' A value of -1 (the default) is passed unchanged to the row readers as the row limit.
            Dim maxRow As Integer = CInt(Attribute("max_row_retrieved", -1))

            ' Apostrophes are doubled before splitting so that each term can sit inside a
            ' single-quoted SQL literal. For example, L'EPINE becomes L''EPINE.
            Dim sStringsToFind As ArrayList = BuildTextArrayToFind(m_pStringToFind.Text.Replace("'", "''"))
            ' The domain builder removes from the list every term it matched to a coded value.
            ' That term then no longer takes part in the text pattern.
            Dim sAddWhere As String = BuildDomainAddWhereClause(queryTable, queryColumns, sStringsToFind)
            ' A domain clause starts with " OR" and a join clause with "OR ". When the join part
            ' is empty, TrimEnd drops the trailing space. For example, " OR TYPE IN (3)" + " " +
            ' "" gives " OR TYPE IN (3)".
            sAddWhere = (sAddWhere & " " & BuildJoinAddWhereClause(queryTable, sStringsToFind)).TrimEnd()

            Dim pRows() As Welvoto.Topoforms.Engine.Data.IRow = Nothing
            ' Without an extra clause, an empty search text gives no query at all and an empty
            ' result. With a clause, FindConcat ORs it with whatever terms remain.
            If sAddWhere = String.Empty Then
                If sStringsToFind.Count > 0 Then pRows = FindOnFeatureLayer(queryTable, queryColumns, sStringsToFind, maxRow)
            Else
                pRows = FindConcat(sStringsToFind, queryTable, esriTable, queryColumns, maxRow, sAddWhere)
            End If
            ' Nothing, from an empty text or an empty selection, is turned into an empty array so
            ' that ShowFound can read its length.
            ShowFound(If(pRows, New Welvoto.Topoforms.Engine.Data.IRow() {}))
        Catch ex As AppException
            ' Search errors are shown in a message box titled with the form's text and are not
            ' passed on to the caller.
            ex.ShowMsg(Me.Text)
        Catch ex As Exception
            Dim findException As New AppException(ex, ResMan.GetString("ERR_ON_FIND"))
            findException.ShowMsg(Me.Text)
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Shows the rows found in the result list (a list bound to rows) and their count in the label.
    ''' </summary>
    Protected Sub ShowFound(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow)
        ' The list is filled only when the list control can receive rows. The count label is
        ' updated in any case.
        If TypeOf m_plvwItemFound Is IDataReceiver Then CType(m_plvwItemFound, IDataReceiver).BindData(pRows, "")
        If m_pLabelFound IsNot Nothing Then m_pLabelFound.Text = "Nombre d'entités trouvées: " & pRows.Length
    End Sub

    ''' <summary>
    ''' Empties the search text, the result list and the count.
    ''' </summary>
    Protected Overridable Sub OnClearClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Clearing shows an empty result, so the label reads a count of 0.
        If m_pStringToFind IsNot Nothing Then m_pStringToFind.Text = String.Empty
        ShowFound(New Welvoto.Topoforms.Engine.Data.IRow() {})
    End Sub

    ''' <summary>
    ''' Splits the text into search terms. Without double quotes, it returns the whole text as one
    ''' term when there is a join and no query columns, or exactly one query column and no join;
    ''' otherwise it splits on single spaces. With quotes, each quoted phrase becomes one term
    ''' without its quotes. For example, GABY "LA PORTE" gives {"GABY", "LA PORTE"}. A lone quote
    ''' returns Nothing.
    ''' </summary>
    Protected Function BuildStringsToFind(ByVal sStringToFind As String, ByVal queryColumns() As String, ByVal sQueryJoin As String) As String()
        Dim sStringList() As String
        Dim sStringsToFind() As String = Nothing
        Dim bIn As Boolean 'Correspondant à: "IN"
        Dim charArrayStringToFind() As Char
        Dim i As Integer
        Dim MotCle As String = String.Empty

        '*** Handle neutral input
        'Si on veut chercher une chaîne de plusieurs mot composée, il faut faire
        'entre des guillemets doubles """". Les apostrophes sont doublées
        'pour éviter d'obtenir une erreur.
        sStringToFind = sStringToFind.Replace("'", "''")


        ' With no double quote in the text, Split returns a single element, which selects the
        ' simple branch.
        sStringList = sStringToFind.Split(New Char() {""""c})
        If sStringList.Length = 1 Then
            'Pas de guillements dans la chaine de caractère
            If queryColumns Is Nothing And sQueryJoin <> String.Empty Then
                ReDim Preserve sStringsToFind(0)
                sStringsToFind(0) = sStringToFind
                Return sStringsToFind
            ElseIf queryColumns IsNot Nothing AndAlso queryColumns.Length = 1 And sQueryJoin = String.Empty Then
                ReDim Preserve sStringsToFind(0)
                sStringsToFind(0) = sStringToFind
                Return sStringsToFind
            Else
                ' Split on a single space keeps an empty term for each extra space between words.
                Return sStringToFind.Split(New Char() {" "c})
            End If
        Else
            'S'il y a des guillemets dans le texte à rechercher on lance cette méthode
            i = 0
            MotCle = ""
            'Préalablement on initialise quelques variables
            charArrayStringToFind = sStringToFind.ToCharArray
            bIn = False

            ' The scan tracks whether it is inside quotes. Outside quotes, spaces end words.
            ' Inside quotes, spaces are kept, and the closing quote ends the phrase.
            For z As Integer = 0 To charArrayStringToFind.Length - 1 Step 1

                If bIn = False Then
                    If CStr(charArrayStringToFind(z)) = """" Then
                        'Si c'est un " et que l'on cherche pas dans une chaîne
                        'de caractère on passe en mode chaîne de caractère
                        bIn = True
                    ElseIf CStr(charArrayStringToFind(z)) = " " And Trim(MotCle) <> String.Empty Then
                        'S'il y a un espace et qu'on est pas dans une chaîne
                        'de caractère, on ajoute le mot
                        ReDim Preserve sStringsToFind(i)
                        sStringsToFind(i) = MotCle
                        i = i + 1
                        MotCle = ""
                    ElseIf CStr(charArrayStringToFind(z)) <> " " Then
                        'Pourvu qu'il n'y ait pas d'espace, on ajoute le carractère au mot
                        MotCle = MotCle & charArrayStringToFind(z)
                    End If
                Else
                    If CStr(charArrayStringToFind(z)) = """" Then
                        'Si on est en mode chaîne de caractère, on ajoute le mot
                        'puis on arrête le mode "Chaîne de caractère"
                        ReDim Preserve sStringsToFind(i)
                        sStringsToFind(i) = MotCle
                        i = i + 1
                        MotCle = ""
                        bIn = False
                    ElseIf CStr(charArrayStringToFind(z)) = " " Then
                        'S'il y a un espace on l'ajoute quand même au mot
                        MotCle = MotCle & charArrayStringToFind(z)
                    Else
                        'Si on est en mode Chaîne de caractère proprement dite,
                        'on ajoute le caractère courant
                        MotCle = MotCle & charArrayStringToFind(z)
                    End If
                End If
            Next z

            'Après la boucle s'il reste de la lettre, on vide le cache de ces dernières.
            If MotCle <> String.Empty Then
                ReDim Preserve sStringsToFind(i)
                sStringsToFind(i) = MotCle
                i = i + 1
            End If

        End If

        Return sStringsToFind
    End Function

    ''' <summary>
    ''' The cast throws if the workspace does not support ISQLSyntax. The four strings stored here
    ''' stay in use until the next call.
    ''' </summary>
    Protected Sub GetCharactersWorkspace(ByVal esriWorkspace As Global.ESRI.ArcGIS.Geodatabase.IWorkspace)
        Dim pSQLSyntax As Global.ESRI.ArcGIS.Geodatabase.ISQLSyntax

        pSQLSyntax = CType(esriWorkspace, Global.ESRI.ArcGIS.Geodatabase.ISQLSyntax)

        m_sSearchAddString = pSQLSyntax.GetSpecialCharacter(esriSQLSpecialCharacters.esriSQL_WildcardManyMatch)

        m_sUcaseString = pSQLSyntax.GetFunctionName(esriSQLFunctionName.esriSQL_UPPER)

        m_sConcatString = pSQLSyntax.GetFunctionName(esriSQLFunctionName.esriSQL_CONCAT)
        ' A "+" operator means SQL Server here. FindConcat then wraps columns in ISNULL and casts
        ' doubles to VARCHAR.
        If m_sConcatString = "+" Then
            'Sql Server
            m_bSqlServer = True
            If m_sSearchAddString Is Nothing Then m_sSearchAddString = "%"
        End If

        ' An IIf with a True condition yields "&". A CONCAT function name becomes the "||"
        ' operator, because the query is built with an infix operator between columns.
        If m_sConcatString Is Nothing Then
            m_sConcatString = CStr(IIf(True, "&", "||"))
        ElseIf m_sConcatString = "CONCAT" Then
            m_sConcatString = "||"
        End If

        ' Double quotes are used for the literal when the workspace type is a local database; any
        ' other workspace gets a single-quoted literal.
        m_sSeparatorString = CStr(IIf(esriWorkspace.Type = Global.ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace, """@""", "'@'"))
    End Sub

    ''' <summary>
    ''' Turns search terms into "OR KEY IN (...)" using a related table. It searches the column
    ''' named after the dot in query_join, one term at a time, and stops at the first term that
    ''' matches (up to 100 rows). It then lists the related keys of those rows. For example, matches
    ''' with keys 4 and 9 give "OR ID IN (4,9)". It returns an empty string when there are no terms
    ''' or no join.
    ''' </summary>
    Protected Function BuildJoinAddWhereClause(ByVal pQueryTable As Welvoto.Topoforms.Engine.Data.ITable, ByRef sStringsToFind As System.Collections.ArrayList) As String
        Dim esriDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset
        Dim joinTable As Welvoto.Topoforms.Engine.Data.ITable
        Dim relTable() As String
        Dim esriRelateClass As DataRelation
        Dim sRelatedIDSList As String
        Dim sIDFieldName As String
        Dim sIDRelatedFieldName As String
        Dim rows() As Welvoto.Topoforms.Engine.Data.IRow
        Dim sIDListTemp As ArrayList
        Dim i As Integer
        Dim querycolumns() As String
        Dim queryJoin As String

        If sStringsToFind.Count = 0 Then
            Return String.Empty
        End If

        queryJoin = CStr(Attribute("query_join", String.Empty))
        If queryJoin = String.Empty Then
            Return String.Empty
        End If
        sRelatedIDSList = String.Empty
        Try
            relTable = queryJoin.Split("."c)
            ' A join without a dot, or with more than one, cannot be resolved to a table and a
            ' column.
            If relTable.Length <> 2 Then
                Throw New AppException(ResMan.GetString("INF_QUERYJOIN_NOTVALID").Replace("%0", queryJoin))
            End If
            joinTable = pQueryTable.FindRelatedTable(relTable(0))
            If joinTable Is Nothing Then
                Throw New AppException(ResMan.GetString("INF_TABLEJOIN_NOTVALID").Replace("%0", queryJoin))
            End If
            esriDataset = CType(CType(joinTable, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable, Global.ESRI.ArcGIS.Geodatabase.IDataset)
            esriRelateClass = pQueryTable.FindRelation(relTable(0))

            ' Only single-column relations are handled, because the IN list is built from one key
            ' column.
            If esriRelateClass.ParentColumns.Length > 1 Then
                Throw New AppException(ResMan.GetString("INF_TABLEJOIN_NOTIMPLEMENTED").Replace("%0", queryJoin))
            End If
            ' The key on each side is chosen by whether the join table is the relation's parent.
            ' The column kept from the join rows is the one on the join table's side, and the IN
            ' list targets the searched table's own column.
            If esriRelateClass.ParentTable.TableName = relTable(0) Then
                sIDFieldName = esriRelateClass.ChildColumns(0).ColumnName
                sIDRelatedFieldName = esriRelateClass.ParentColumns(0).ColumnName
            Else
                sIDFieldName = esriRelateClass.ParentColumns(0).ColumnName
                sIDRelatedFieldName = esriRelateClass.ChildColumns(0).ColumnName
            End If

            querycolumns = New String() {relTable(1)}

            rows = Nothing
            For i = 0 To sStringsToFind.Count - 1
                If sStringsToFind(i).Trim() <> String.Empty Then
                    sIDListTemp = New ArrayList
                    sIDListTemp.Add(sStringsToFind(i))
                    ' FindConcat still uses the wildcard and concat strings read from the searched
                    ' table's workspace, since GetCharactersWorkspace is not called for the join
                    ' table.
                    rows = Me.FindConcat(sIDListTemp, joinTable, CType(esriDataset, Global.ESRI.ArcGIS.Geodatabase.ITable), querycolumns, 100, "")
                    If rows.Length > 0 Then
                        Exit For
                    End If
                End If
            Next i

            If rows.Length > 0 Then
                For i = 0 To rows.Length - 1
                    ' Null keys are skipped. The remaining keys are written without quotes, each
                    ' followed by a comma that is removed afterwards.
                    If Not TypeOf (rows(i)(sIDRelatedFieldName)) Is DBNull Then
                        sRelatedIDSList = sRelatedIDSList & rows(i)(sIDRelatedFieldName) & ","
                    End If
                Next i
                If sRelatedIDSList <> String.Empty Then
                    'on enleve l'intru.
                    sRelatedIDSList = sRelatedIDSList.Substring(0, sRelatedIDSList.Length - 1)
                    sRelatedIDSList = "OR " & sIDFieldName & " IN (" & sRelatedIDSList & ")"
                End If
            End If

            Return sRelatedIDSList
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Only when App.SearchInDomain is set, each term is looked up in the coded-value domains of
    ''' the query columns, or of all fields when there are none. The first field whose domain has a
    ''' matching description adds " OR FIELD IN (codes)" and removes the term. For example, terms
    ''' {"ROUTE","NORD"} with a field TYPE whose domain maps "Route" to 3 give " OR TYPE IN (3)" and
    ''' leave {"NORD"}.
    ''' </summary>
    Protected Function BuildDomainAddWhereClause(ByVal pQueryTable As Welvoto.Topoforms.Engine.Data.ITable, ByVal queryColumns() As String, ByRef aStringsToFind As ArrayList) As String
        Dim sIDListDomains, sIDDomainField, sStringToFind As String
        Dim i, k As Integer
        Dim layerTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable

        If Not App.SearchInDomain Then
            Return String.Empty
        End If

        sIDDomainField = String.Empty

        layerTable = CType(pQueryTable, Welvoto.Topoforms.Engine.ESRI.Data.ITable)

        ' The loop runs backwards so that RemoveAt(k) does not shift the indexes of terms still to
        ' be visited.
        For k = aStringsToFind.Count - 1 To 0 Step -1

            If aStringsToFind(k).Trim <> String.Empty Then

                sStringToFind = CStr(aStringsToFind(k).Trim)
                If queryColumns Is Nothing OrElse queryColumns.Length = 0 Then
                    For i = 0 To layerTable.ESRITable.Fields.FieldCount - 1

                        sIDListDomains = CStr(SearchInDomain(pQueryTable, layerTable.ESRITable.Fields.Field(i), sStringToFind))

                        If sIDListDomains <> String.Empty Then
                            sIDDomainField = sIDDomainField & " OR " & sIDListDomains
                            aStringsToFind.RemoveAt(k)
                            Exit For
                        End If
                    Next i
                Else
                    For i = 0 To queryColumns.Length - 1
                        Dim sFieldName As String
                        Dim oWord() As String
                        Dim esriFielTemp As Global.ESRI.ArcGIS.Geodatabase.IField

                        sFieldName = queryColumns(i).Trim
                        ' An OID field name with a dot means field names are qualified, so the
                        ' table's source name is put in front of the configured column before
                        ' FindField.
                        oWord = layerTable.ESRITable.OIDFieldName.Split(CType(".", Char))
                        If oWord.Length > 1 Then
                            sFieldName = CType(layerTable, Welvoto.Topoforms.Engine.Data.ITable).SourceName & "." & sFieldName
                        End If
                        esriFielTemp = layerTable.ESRITable.Fields.Field(layerTable.ESRITable.Fields.FindField(sFieldName))
                        sIDListDomains = CStr(SearchInDomain(pQueryTable, esriFielTemp, sStringToFind))

                        If sIDListDomains <> String.Empty Then
                            sIDDomainField = sIDDomainField & " OR " & sIDListDomains
                            aStringsToFind.RemoveAt(k)
                            Exit For
                        End If
                    Next

                End If
            End If
        Next k

        Return sIDDomainField
    End Function

    ''' <summary>
    ''' Looks up the field's coded-value domain in a table named after the domain, which has "code"
    ''' and "description" columns. It returns "FIELD IN (...)" listing the codes whose description
    ''' matches the term, with codes quoted for text domains. It returns an empty string when there
    ''' is no domain, the domain is not coded-value, no table is found or no description matches.
    ''' </summary>
    Protected Function SearchInDomain(ByVal pQueryTable As Welvoto.Topoforms.Engine.Data.ITable, ByVal pField As Global.ESRI.ArcGIS.Geodatabase.IField, ByVal sStringToFind As String) As Object
        Dim pDomain As Global.ESRI.ArcGIS.Geodatabase.IDomain
        Dim esriTable As Welvoto.Topoforms.Engine.Data.ITable
        Dim i As Integer
        Dim sTempSQL As String
        Dim sStringList() As String
        Dim rows() As Welvoto.Topoforms.Engine.Data.IRow
        Dim sIDStringList As String = String.Empty

        SearchInDomain = String.Empty

        If pField.Domain Is Nothing Then Exit Function
        pDomain = pField.Domain
        If pDomain.Type <> Global.ESRI.ArcGIS.Geodatabase.esriDomainType.esriDTCodedValue Then Exit Function

        esriTable = CType(pQueryTable, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace.Dataset("").SourceTable(pDomain.Name)
        If esriTable Is Nothing Then Exit Function

        ' Making the DataTable case-insensitive lets the LIKE in Select match descriptions
        ' whatever the case of the term.
        CType(esriTable, DataTable).CaseSensitive = False

        sTempSQL = String.Empty

        ' A term in quotes is matched exactly, without its quotes. Any other term is wrapped in
        ' the wildcard, so it matches anywhere in the description.
        If sStringToFind.StartsWith("""") And sStringToFind.EndsWith("""") Then
            sStringToFind = sStringToFind.Replace("""", "")
        Else
            'Pour chercher les %
            '(exemple type like '%ABC%').
            sStringToFind = m_sSearchAddString & sStringToFind & m_sSearchAddString
        End If

        ' A term with an apostrophe, which arrives already doubled, is cut at each apostrophe, and
        ' each piece must appear in order. For example, %L''EPINE% splits into {"%L", "",
        ' "EPINE%"}, giving LIKE '%L%' AND LIKE '%%' AND LIKE '%EPINE%'.
        If sStringToFind.Contains("'") Then
            sStringList = sStringToFind.Split(New Char() {"'"c})
            For i = 0 To sStringList.Length - 1
                If i = 0 Then
                    sTempSQL = "description LIKE '" & sStringList(i).Replace("'", "") & m_sSearchAddString & "'"
                ElseIf i = sStringList.Length - 1 Then
                    sTempSQL = sTempSQL & " AND description LIKE '" & m_sSearchAddString & sStringList(i) & "'"
                Else
                    sTempSQL = sTempSQL & " AND description LIKE '" & m_sSearchAddString & sStringList(i) & m_sSearchAddString & "'"
                End If
            Next i

        Else
            sTempSQL = "description LIKE '" & sStringToFind & "'"
        End If

        ' The filter is evaluated by DataTable.Select, so it follows the data table's expression
        ' syntax and not the workspace SQL.
        rows = esriTable.Select(sTempSQL, "", -1)

        If rows.Length > 0 Then
            sIDStringList = String.Empty
            For i = 0 To rows.Length - 1
                If Not TypeOf (rows(i)("code")) Is DBNull Then

                    If pDomain.FieldType = Global.ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                        sIDStringList = sIDStringList & "'" & rows(i)("code") & "',"
                    Else
                        sIDStringList = sIDStringList & rows(i)("code") & ","
                    End If
                End If
            Next i
            ' The trailing comma is dropped before the list is put into the IN clause.
            sIDStringList = sIDStringList.Substring(0, sIDStringList.Length - 1)
            SearchInDomain = pField.Name & " IN (" & sIDStringList & ")"
        End If

        Return SearchInDomain
    End Function

    ''' <summary>
    ''' Splits the text into terms on spaces outside double quotes, but unlike BuildStringsToFind it
    ''' keeps the quotes. FindConcat uses them to know which terms must match whole values. For
    ''' example, GabY "La Porte" x gives {"GabY", "\"La Porte\"", "x"}. A quote that follows letters
    ''' without a space stays in the same term, so ab"cd" is one term.
    ''' </summary>
    Protected Function BuildTextArrayToFind(ByVal sTextToFind As String) As ArrayList
        Dim bIn As Boolean
        Dim i As Integer
        Dim charArrayStringToFind() As Char
        Dim MotCle As String = String.Empty
        Dim alTexToFind As New ArrayList

        Try
            charArrayStringToFind = sTextToFind.ToCharArray
            For i = 0 To charArrayStringToFind.Length - 1
                If bIn = False Then
                    If CStr(charArrayStringToFind(i)) = """" Then
                        'Si c'est un " et que l'on cherche pas dans une chaîne
                        'de caractère on passe en mode chaîne de caractère
                        MotCle = MotCle & charArrayStringToFind(i)
                        ' The opening quote is kept in the term and switches the scan to phrase
                        ' mode, where spaces no longer split.
                        bIn = True
                    ElseIf CStr(charArrayStringToFind(i)) = " " And Trim(MotCle) <> String.Empty Then
                        'S'il y a un espace et qu'on est pas dans une chaîne
                        'de caractère, on ajoute le mot
                        alTexToFind.Add(MotCle)
                        MotCle = String.Empty
                    ElseIf CStr(charArrayStringToFind(i)) <> " " Then
                        'Pourvu qu'il n'y ait pas d'espace, on ajoute le carractère au mot
                        MotCle = MotCle & charArrayStringToFind(i)
                    End If
                Else
                    If CStr(charArrayStringToFind(i)) = """" Then
                        'Si on est en mode chaîne de caractère, on ajoute le mot
                        'puis on arrête le mode "Chaîne de caractère"
                        MotCle = MotCle & charArrayStringToFind(i)
                        ' The closing quote is added before the phrase is stored, so a stored
                        ' phrase starts and ends with a quote.
                        alTexToFind.Add(MotCle)
                        MotCle = String.Empty
                        bIn = False
                    Else
                        'Si on est en mode Chaîne de caractère proprement dite,
                        'on ajoute le caractère courant
                        MotCle = MotCle & charArrayStringToFind(i)
                    End If
                End If
            Next i
            'Après la boucle s'il reste de la lettre, on vide le cache de ces dernières.
            If MotCle <> String.Empty Then
                alTexToFind.Add(MotCle)
            End If

            Return alTexToFind
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' ajoute le <see cref="Welvoto.Topoforms.Engine.Data.IRow"/> trouvés dans la éventuelle carte avec les sStringsToFind en paramètres de recherche 
    ''' </summary>
    ''' <param name="queryTable"></param>
    ''' <param name="sStringsToFind"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function FindOnFeatureLayer(ByVal queryTable As Welvoto.Topoforms.Engine.Data.ITable, ByVal queryColumns() As String, ByVal sStringsToFind As ArrayList, ByVal maxRow As Integer) As Welvoto.Topoforms.Engine.Data.IRow()
        ' Picks one of three searches. When the check box is ticked, it searches inside the
        ' layer's map selection. When there are several terms or a quoted one, it uses FindConcat.
        ' Otherwise it uses an exact IFind on the query columns or on the table's find fields.
        ' Only the first term is used by the selection and IFind paths, and Find calls this only
        ' when at least one term exists.
        Dim pDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset
        Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable
        Dim pWorkspace As Global.ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim rows() As Welvoto.Topoforms.Engine.Data.IRow = Nothing
        Dim sIDFieldStringTmp As String
        Dim sEasyTEXT As String = String.Empty

        pTable = CType(queryTable, Welvoto.Topoforms.Engine.ESRI.Data.ITable)

        pDataset = CType(pTable.ESRITable, Global.ESRI.ArcGIS.Geodatabase.IDataset)
        pWorkspace = pDataset.Workspace
        sIDFieldStringTmp = CStr(sStringsToFind.Item(0))

        ' The dataset object is cast to the feature layer interfaces, so this branch needs the
        ' managed table to be backed by a map layer.
        If Not Me.m_pCheckBoxSearchSelection Is Nothing AndAlso Me.m_pCheckBoxSearchSelection.Checked Then
            'Recherche dans la sélection de la couche de la carte.
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureSelection As IFeatureSelection
            pFeatureLayer = CType(pDataset, Global.ESRI.ArcGIS.Carto.IFeatureLayer)
            pFeatureSelection = CType(pFeatureLayer, Global.ESRI.ArcGIS.Carto.IFeatureSelection)
            If pFeatureSelection.SelectionSet.Count > 0 Then
                rows = FindOnSelection(sIDFieldStringTmp, pFeatureSelection, pTable, maxRow)
            Else
                ' With an empty selection, only the message is shown. Rows stay Nothing, which
                ' Find turns into an empty result.
                App.InfoMsgBox.Show("Aucune sélection active.", Me.Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information, System.Windows.Forms.MessageBoxDefaultButton.Button1)
            End If
        ElseIf sStringsToFind.Count > 1 OrElse sIDFieldStringTmp.IndexOf("""") >= 0 Then
            'cas où les mots sont entre guillemets ( "GABY" "PORTE" )
            'ou ( GabY "PortE" )
            rows = FindConcat(sStringsToFind, queryTable, pTable.ESRITable, queryColumns, maxRow, "")
        Else
            '---- champs FIND ----
            Dim bIsFullMatch As Boolean
            Dim pFindClass As IFind
            Dim pQueryFields() As String

            ' An OID name with three dot-separated parts sends the search to FindConcat instead of
            ' IFind.
            pQueryFields = pTable.ESRITable.OIDFieldName.Split(CChar("."))
            If pQueryFields.Length = 3 Then
                'ici on est dans la situation ou la géodatabase personnelle ne retourne pas le champs find
                'pour une raison quelquonque
                'on lance donc une recherche par FindConcat
                'avec la queryColumns particulière (sinon champs find)
                rows = FindConcat(sStringsToFind, queryTable, pTable.ESRITable, queryColumns, maxRow, "")
            Else
                'modification des queryColumns
                If pQueryFields.Length > 1 AndAlso Not queryColumns Is Nothing AndAlso queryColumns.Length > 0 Then
                    ' Unqualified query columns are prefixed with the table's source name in
                    ' place, which changes the array the caller passed in.
                    For fieldIndex As Integer = 0 To queryColumns.Length - 1
                        Dim QueryFields2() As String = queryColumns(fieldIndex).Split(CChar("."))
                        If QueryFields2 Is Nothing OrElse QueryFields2.Length <= 1 Then
                            queryColumns(fieldIndex) = queryTable.SourceName & "." & queryColumns(fieldIndex)
                        End If
                    Next
                End If

                ' A full match is requested, so IFind returns only rows whose field value equals
                ' the whole term.
                bIsFullMatch = True

                pFindClass = CType(pTable.ESRITable, IFind)
                If Not queryColumns Is Nothing AndAlso queryColumns.Length > 0 Then rows = pTable.Find(sIDFieldStringTmp, bIsFullMatch, queryColumns, maxRow) Else rows = pTable.Find(sIDFieldStringTmp, bIsFullMatch, pFindClass.FindFields, maxRow)

            End If
        End If
        Return rows
    End Function

    ''' <summary>
    ''' fait une recherche par Concat sur les champs.
    ''' </summary>
    ''' <param name="sTextArrayToFind"></param>
    ''' <param name="queryTable"></param>
    ''' <param name="esriTable"></param>
    ''' <param name="addwhereClause">clause comme on peut écrire un where avec '...'</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function FindConcat(ByVal sTextArrayToFind As ArrayList, ByVal queryTable As Welvoto.Topoforms.Engine.Data.ITable, ByVal esriTable As Global.ESRI.ArcGIS.Geodatabase.ITable, ByVal queryColumns() As String, ByVal maxRow As Integer, Optional ByVal addwhereClause As String = "") As Welvoto.Topoforms.Engine.Data.IRow()
        ' Builds one LIKE over a concatenation of upper-cased columns (the query columns, or every
        ' field except geometry, blob and OID) and ORs it with addwhereClause. With no term but a
        ' clause, the clause alone is used. The table's filter attribute is ANDed around the
        ' result, and at most maxRow rows are read from the cursor.
        Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable = CType(queryTable, Welvoto.Topoforms.Engine.ESRI.Data.ITable)
        Dim esriCursor As Global.ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Dim esriQueryFilter As Global.ESRI.ArcGIS.Geodatabase.IQueryFilter = New Global.ESRI.ArcGIS.Geodatabase.QueryFilter
        Dim txtToFind, sSQLText As String
        sSQLText = String.Empty
        Dim sTableName As String = String.Empty
        Dim sIDFieldString As String = String.Empty
        Dim bIsAccess As Boolean = False
        Dim i As Integer
        Dim pWorkspace As Global.ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim clsid As Global.ESRI.ArcGIS.esriSystem.UID

        Try
            Dim esriDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset = CType(esriTable, Global.ESRI.ArcGIS.Geodatabase.IDataset)
            pWorkspace = esriDataset.Workspace

            '-------------
            'récupére l'id du workspace
            '------------

            'si la géodatabase est de type fichier
            If pWorkspace.Type = Global.ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace Then

                clsid = pWorkspace.WorkspaceFactory.GetClassID()

                ' When the workspace factory's class ID equals this fixed value, the search is
                ' limited to at most two named columns and is built with the CONCAT function
                ' instead of the concat operator.
                If CType(clsid, Global.ESRI.ArcGIS.esriSystem.IUID).Value = "{71FE75F0-EA0C-4406-873E-B7D53748AE7E}" Then

                    If queryColumns Is Nothing OrElse queryColumns.Length > 2 Then
                        Throw New AppException("Ce type de recherche n'est pas possible pour une géodatabase fichier. Veuillez spécifier au maximum deux colonnes de recherche.")
                    End If
                    bIsAccess = True
                End If
            End If

            ' Each non-blank term is wrapped in wildcards, and quotes become the "@" separator,
            ' and the terms are joined into one pattern. For example, {"GABY", "\"PORTE\""} gives
            ' %GABY%%@PORTE@%. The terms must therefore appear in this order within the
            ' concatenated text.
            For i = 0 To sTextArrayToFind.Count - 1
                If Trim(CStr(sTextArrayToFind.Item(i))) <> String.Empty Then

                    'Pour chercher les %
                    '(exemple type like '%ABC%').
                    txtToFind = m_sSearchAddString
                    If sTextArrayToFind.Item(i).StartsWith("""") And sTextArrayToFind.Item(i).EndsWith("""") Then
                        txtToFind = txtToFind & sTextArrayToFind.Item(i).Replace("""", "@")
                    Else
                        txtToFind = txtToFind & sTextArrayToFind.Item(i)
                    End If
                    txtToFind = txtToFind & m_sSearchAddString
                    sIDFieldString = sIDFieldString & txtToFind
                End If
            Next

            ' The pattern is upper-cased to match the upper-case function applied to every column.
            sIDFieldString = UCase(sIDFieldString)

            ' Only a domain or join clause is left, so its leading OR or AND is removed to make it
            ' a valid condition on its own. For example, " OR TYPE IN (3)" becomes " TYPE IN (3)".
            If sIDFieldString = String.Empty And addwhereClause <> String.Empty Then
                esriQueryFilter = New Global.ESRI.ArcGIS.Geodatabase.QueryFilter
                If addwhereClause.StartsWith("OR") Then
                    esriQueryFilter.WhereClause = addwhereClause.Remove(0, 2)
                ElseIf addwhereClause.StartsWith(" OR") Then
                    esriQueryFilter.WhereClause = addwhereClause.Remove(0, 3)
                ElseIf addwhereClause.StartsWith("AND") Then
                    esriQueryFilter.WhereClause = addwhereClause.Remove(0, 3)
                ElseIf addwhereClause.StartsWith(" AND") Then
                    esriQueryFilter.WhereClause = addwhereClause.Remove(0, 4)
                Else
                    esriQueryFilter.WhereClause = addwhereClause
                End If
            Else
                If bIsAccess Then
                    Dim oWord() As String

                    oWord = esriTable.OIDFieldName.Split(CType(".", Char))
                    If oWord.Length > 1 Then
                        sTableName = queryTable.SourceName & "."
                    End If

                    ' The earlier check guarantees one or two columns here. Two columns are joined
                    ' by CONCAT without a separator, so a quoted term's "@" finds nothing to match
                    ' in this case.
                    If queryColumns.Length = 1 Then
                        sSQLText = m_sUcaseString & "(" & sTableName & queryColumns(0) & ")"
                    Else
                        sSQLText = "CONCAT(" & m_sUcaseString & "(" & sTableName & queryColumns(0) & ")," & m_sUcaseString & "(" & sTableName & queryColumns(1) & "))"
                    End If

                    esriQueryFilter.WhereClause = sSQLText & " LIKE '" & sIDFieldString & "'"
                    'Ici on ajoute aux deux champs de la recherche des champs supplémentaires ad hoc
                    If addwhereClause <> String.Empty Then
                        esriQueryFilter.WhereClause = esriQueryFilter.WhereClause & " " & addwhereClause
                    End If

                ElseIf Not queryColumns Is Nothing AndAlso queryColumns.Length > 0 Then
                    Dim oWord() As String

                    oWord = esriTable.OIDFieldName.Split(CType(".", Char))
                    If oWord.Length > 1 Then
                        sTableName = queryTable.SourceName & "."
                    End If

                    ' The expression starts with the separator and puts one after each column. For
                    ' columns NOM and PRENOM it yields '@' ||UPPER(NOM) || '@' || UPPER(PRENOM) ||
                    ' '@', so a row holds text like @PORTE@GABY@.
                    sSQLText = m_sSeparatorString & " " & m_sConcatString
                    For i = 0 To queryColumns.Length - 1
                        oWord = queryColumns(i).Split(CType(".", Char))
                        If m_bSqlServer Then
                            sSQLText = sSQLText & m_sUcaseString & "(ISNULL(" & sTableName & queryColumns(i) & ",'')) " & m_sConcatString & " " & m_sSeparatorString & " " & m_sConcatString & " "
                        Else
                            sSQLText = sSQLText & m_sUcaseString & "(" & sTableName & queryColumns(i) & ") " & m_sConcatString & " " & m_sSeparatorString & " " & m_sConcatString & " "
                        End If
                    Next
                    ' This removes the final " operator " left by the loop, so the expression ends
                    ' with the separator literal.
                    sSQLText = sSQLText.Substring(0, sSQLText.Length - m_sConcatString.Length - 2)
                    esriQueryFilter.WhereClause = sSQLText & " LIKE '" & sIDFieldString & "'"
                    If addwhereClause <> String.Empty Then
                        esriQueryFilter.WhereClause = esriQueryFilter.WhereClause & " " & addwhereClause
                    End If
                Else
                    sSQLText = m_sSeparatorString & " " & m_sConcatString
                    Dim esriFields As Global.ESRI.ArcGIS.Geodatabase.IFields
                    esriFields = esriTable.Fields

                    For i = 0 To esriFields.FieldCount - 1
                        ' On SQL Server, double fields are cast to VARCHAR so that "+" joins them
                        ' as text. Other fields are only wrapped in ISNULL.
                        If esriFields.Field(i).Type = Global.ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble Then
                            If m_bSqlServer Then
                                sSQLText = sSQLText & m_sUcaseString & "(ISNULL(CAST(" & esriFields.Field(i).Name & " AS VARCHAR),'')) " & m_sConcatString & " " & m_sSeparatorString & " " & m_sConcatString & " "
                            Else
                                sSQLText = sSQLText & m_sUcaseString & "(" & esriFields.Field(i).Name & ") " & m_sConcatString & " " & m_sSeparatorString & " " & m_sConcatString & " "
                            End If
                        ElseIf esriFields.Field(i).Type <> Global.ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry And esriFields.Field(i).Type <> Global.ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeBlob And esriFields.Field(i).Type <> Global.ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID Then
                            If m_bSqlServer Then
                                sSQLText = sSQLText & m_sUcaseString & "(ISNULL(" & esriFields.Field(i).Name & ",'')) " & m_sConcatString & " " & m_sSeparatorString & " " & m_sConcatString & " "
                            Else
                                sSQLText = sSQLText & m_sUcaseString & "(" & esriFields.Field(i).Name & ") " & m_sConcatString & " " & m_sSeparatorString & " " & m_sConcatString & " "
                            End If
                        End If
                    Next
                    sSQLText = sSQLText.Substring(0, sSQLText.Length - m_sConcatString.Length - 2)
                    esriQueryFilter.WhereClause = sSQLText & " LIKE '" & sIDFieldString & "'"
                    If addwhereClause <> String.Empty Then
                        esriQueryFilter.WhereClause = esriQueryFilter.WhereClause & " " & addwhereClause
                    End If
                End If
            End If

            ' Parentheses keep the OR of the added clause inside the text condition before the
            ' table's own filter is ANDed on.
            If CType(queryTable, IObject).Attribute("filter", Nothing) <> String.Empty Then
                esriQueryFilter.WhereClause = "(" & esriQueryFilter.WhereClause & ") AND (" & CType(queryTable, IObject).Attribute("filter", Nothing) & ")"
            End If

            Try
                'External table do not handle recordCount in ArcMap so we can't display the number of item found.
                esriCursor = esriTable.Search(esriQueryFilter, False)
            Catch ex As Exception
                ' A non-empty table prefix means qualified field names were built, so the error
                ' message points to the join settings.
                If Not sTableName = String.Empty Then
                    Throw New Exception("La recherche n'a pas pu être effectuée, veuillez vérifier les paramètres de la jointure.", ex)
                Else
                    Throw New Exception("La recherche n'a pas pu être effectuée.", ex)
                End If
            End Try

            ' The rows are read before the Finally block releases the cursor and the filter.
            Return pTable.GetRowsFromCursor(esriCursor, maxRow)
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw ex

        Finally
            'Libère la mémoire
            If Not esriCursor Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(esriCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(esriCursor)
            If Not esriQueryFilter Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(esriQueryFilter) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(esriQueryFilter)
        End Try
    End Function


    ''' <summary>
    ''' recherche dans la selection
    ''' </summary>
    ''' <param name="txtToFind"></param>
    ''' <param name="featureSelection"></param>
    ''' <param name="esriTable"></param>
    ''' <param name="maxRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function FindOnSelection(ByVal txtToFind As String, ByVal featureSelection As IFeatureSelection, ByVal esriTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal maxRow As Integer) As Welvoto.Topoforms.Engine.Data.IRow()
        ' Searches only inside the layer's current selection. Without a relationship class, the
        ' term is wrapped in wildcards and matched by LIKE against all non-geometry, non-blob,
        ' non-OID fields joined by the concat operator, with no upper-casing. With a relationship
        ' class, it runs an exact IFind over the whole table and intersects the found OIDs with
        ' the selection.
        Dim esriCursor As Global.ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Dim pQueryFilter As Global.ESRI.ArcGIS.Geodatabase.IQueryFilter = Nothing
        Try
            Dim pFeatureLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pFields As Global.ESRI.ArcGIS.Geodatabase.IFields
            Dim i As Integer
            Dim displayRel As IDisplayRelationshipClass
            Dim queryField As String
            Dim pSelection As Global.ESRI.ArcGIS.Geodatabase.ISelectionSet
            Dim findClass As IFind
            Dim esriSelection As Global.ESRI.ArcGIS.Geodatabase.ISelectionSet
            Dim rows() As Welvoto.Topoforms.Engine.ESRI.Data.IRow
            Dim esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow
            Dim esriSelection2 As Global.ESRI.ArcGIS.Geodatabase.ISelectionSet

            'Permet de faire des recherches partielles
            'Si un séparateur est défini ("|" ou "/" ou "&")
            If txtToFind.IndexOf(" " & Attribute("separator", Nothing) & " ") > 0 Then
                txtToFind = txtToFind.Replace(CStr(Attribute("separator", Nothing)), m_sSearchAddString)
            End If

            pFeatureLayer = CType(featureSelection, Global.ESRI.ArcGIS.Carto.IFeatureLayer)
            displayRel = CType(pFeatureLayer, IDisplayRelationshipClass)
            queryField = String.Empty

            pQueryFilter = New Global.ESRI.ArcGIS.Geodatabase.QueryFilter
            If displayRel.RelationshipClass Is Nothing Then
                pFields = pFeatureLayer.FeatureClass.Fields

                For i = 0 To pFields.FieldCount - 1
                    If pFields.Field(i).Type <> Global.ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry And pFields.Field(i).Type <> Global.ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeBlob And pFields.Field(i).Type <> Global.ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID Then
                        ' Fields are chained with the workspace's concat operator, and the pattern
                        ' uses its wildcard.
                        queryField = queryField & pFields.Field(i).Name & " " & m_sConcatString & " "
                    End If
                Next i
                ' This removes the last concat operator and its two spaces.
                queryField = queryField.Substring(0, queryField.Length - m_sConcatString.Length - 2)
                pQueryFilter.WhereClause = queryField & " LIKE '" & m_sSearchAddString & txtToFind & m_sSearchAddString & "'"

                ' Searching the selection set with the filter returns only selected features that
                ' match.
                Call featureSelection.SelectionSet.Search(pQueryFilter, False, esriCursor)

                'On récupère les entités répondant aux critères
                Return esriTable.GetRowsFromCursor(esriCursor, maxRow)
            Else
                '2ème Technique: si une seule entité correspond au critère alors esriFind ramène l'entité complète
                findClass = CType(esriTable.ESRITable, IFind)

                ' An exact IFind with no row limit collects every row whose find fields equal the
                ' term. Only their OIDs are used.
                rows = esriTable.Find(txtToFind, True, findClass.FindFields, -1)

                pSelection = featureSelection.SelectionSet

                ' The layer's selection is saved, then cleared to obtain an empty set that is
                ' filled with the found OIDs. The saved selection is then put back, so the user's
                ' map selection is not lost.
                featureSelection.Clear()
                esriSelection = featureSelection.SelectionSet
                For i = 0 To rows.Length - 1
                    esriRow = rows(i).ESRIRow
                    esriSelection.Add(esriRow.OID)
                Next i
                featureSelection.SelectionSet = pSelection
                'Combine la sélection de la couche avec la sélection du module
                esriSelection2 = Nothing
                ' The intersection goes into a new set. Searching it with no filter returns every
                ' row that is both selected and found.
                esriSelection.Combine(pSelection, Global.ESRI.ArcGIS.Geodatabase.esriSetOperation.esriSetIntersection, esriSelection2)
                esriSelection2.Search(Nothing, False, esriCursor)

                'On récupère les entités répondant aux critères
                Return esriTable.GetRowsFromCursor(esriCursor, maxRow)
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            'Libére la mémoire
            If Not esriCursor Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(esriCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(esriCursor)
            If Not pQueryFilter Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pQueryFilter) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
        End Try
    End Function

    ''' <summary>
    ''' Scans the focus map's standalone tables for one whose name, or the part after the first dot,
    ''' equals the join table name. The first match becomes the layer table of parentTable, which
    ''' must be a LayerTable. Any error returns False, and the document reference is released in
    ''' Finally.
    ''' </summary>
    Private Function FindRelatedTable(ByVal parentTable As Welvoto.Topoforms.Engine.Data.ITable, ByVal joinTableName As String) As Boolean
        Dim document As IMxDocument = CType(ArcMap.Document, Global.ESRI.ArcGIS.ArcMapUI.IMxDocument)
        Try
            Dim standaloneTables As IStandaloneTableCollection = CType(document.FocusMap, IStandaloneTableCollection)
            Dim standaloneTable As IStandaloneTable
            Dim tableName() As String
            Dim i As Integer

            For i = 0 To standaloneTables.StandaloneTableCount - 1
                standaloneTable = standaloneTables.StandaloneTable(i)
                tableName = standaloneTable.Name.Split(CType(".", Char))

                ' For a qualified name such as DBO.ROUTES, the part after the first dot is
                ' compared, so "ROUTES" matches. The whole first part is then tried as well.
                If tableName.Length > 1 Then
                    If tableName(1) = joinTableName Then
                        CType(parentTable, LayerTable).SetLayerTable(CType(standaloneTable, Global.ESRI.ArcGIS.Geodatabase.ITable))
                        Return True
                    End If
                End If
                If tableName(0) = joinTableName Then
                    CType(parentTable, LayerTable).SetLayerTable(CType(standaloneTable, Global.ESRI.ArcGIS.Geodatabase.ITable))
                    Return True
                End If
            Next i
            Return False
        Catch
            Return False
        Finally
            'Libère la mémoire 
            If Not document Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(document) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(document)
        End Try
    End Function

End Class
End Namespace
