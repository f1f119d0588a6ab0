Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding
Imports System.Xml
Imports System.IO

''' <summary>
''' Search window whose text box and buttons are created from configuration. Search text is split
''' into words and quoted phrases before being matched against the configured query columns.
''' </summary>
Public Class FinderFormClass
    Inherits FormClass

    ''' <summary>
    ''' Win32 index that makes SetWindowLong change the window's owner. An owned window stays above
    ''' its owner.
    ''' </summary>
    Private Const GWL_HWNDPARENT = (-8)
    Private Const IDS_START_CHAR_VARIABLE As String = "["
    Private Const IDS_END_CHAR_VARIABLE As String = "]"

    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Private Declare Function SetWindowLongPtr Lib "user32" Alias "SetWindowLongPtrA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As IntPtr

#Region " Declarations "

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Protected m_pClickFindEvent As [Delegate]
    Protected m_pSearchTextValidatedEvent As [Delegate]
    Protected m_pSearchTextKeyUpEvent As [Delegate]
    Protected m_pClearEvent As [Delegate]
    Protected m_pSearchTextMouseEnterEvent As [Delegate]

    Protected m_pStringToFind As TextBox
    Protected m_pCheckBoxSearchSelection As CheckBox
    Protected m_pButtonFind As Button
    Protected m_pButtonClear As Button
    Protected m_pLabelFound As Label
    Protected m_plvwItemFound As ListView
    Protected m_pGroupRecherche As GroupBox

    Private m_sSearchAddString As String
    Private m_sConcatString As String
    Private m_sUcaseString As String
    Private m_sSeparatorString As String
    Private m_bSqlServer As Boolean = False

#End Region

#Region " Methods "

    Overloads Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
        MyBase.Create(Parent, XMLElement)

        m_pAttributes.Item("row_class_name") = Identifier
        Dim pXmlHelper As XML = New XML(m_pXmlElement)
        pXmlHelper.SetAttribute(m_pAttributes, "max_row_retrieved", -1, "empty")
        pXmlHelper.SetAttribute(m_pAttributes, "separator", "&", "empty")
        pXmlHelper.SetAttribute(m_pAttributes, "query_columns", String.Empty, "empty")
        pXmlHelper.SetAttribute(m_pAttributes, "query_tooltip", String.Empty, "empty")
        pXmlHelper.SetAttribute(m_pAttributes, "query_join", String.Empty, "empty")
        pXmlHelper.SetAttribute(m_pAttributes, "start_master_transaction", False, "boolean")

    End Sub

    Overloads Overrides Sub Destroy()
        MyBase.Destroy()
    End Sub

    Overloads Sub Show(ByVal pRows() As IRow)
        Try
            If [Attribute]("title") IsNot Nothing Then Text = CType([Attribute]("title"), String)

            CreateControl()

            m_bLoaded = True
            MyBase.Show()

            ' This runs after Show so the window handle exists. Any failure here is ignored, which
            ' leaves the form without an owner window instead of aborting the show.
            Try
                If App.ParentHwnd > 0 Then
                    ' A 64-bit process needs SetWindowLongPtr, because 32-bit user32 exports only
                    ' SetWindowLong. The owner handle must be passed at the process's pointer
                    ' width.
                    If IntPtr.Size = 8 Then
                        Call SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, CType(App.ParentHwnd, IntPtr))
                    Else
                        Call SetWindowLong(Me.Handle.ToInt32(), GWL_HWNDPARENT, App.ParentHwnd)
                    End If
                End If
            Catch ex As Exception
            End Try

            Me.Activate()
            m_pStringToFind.Focus()

        Catch ex As AppException
            ' Application errors pass through unchanged. Any other error is wrapped with the
            ' form-creation message.
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_FORM_CREATE"))
        End Try
    End Sub

    ''' <summary>
    ''' Detaches only the handlers that were attached, since each delegate field stays Nothing
    ''' otherwise. It then clears the count label and the search text so the next show starts empty.
    ''' </summary>
    Overrides Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As transactionAction)
        Try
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

    ''' <summary>
    ''' Records the validated box as the source of the search text.
    ''' </summary>
    Private Sub OnSearchTextValidated(ByVal sender As Object, ByVal e As System.EventArgs)
        m_pStringToFind = CType(sender, System.Windows.Forms.TextBox)
    End Sub

    Private Sub OnSearchTextMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Switching the tooltip off and on resets it, so it pops up again each time the pointer
        ' enters.
        tltFinder.Active = False
        tltFinder.Active = True
    End Sub

    ''' <summary>
    ''' Enter starts a search. If no text box has been recorded yet, the first TextBox found on the
    ''' form is used.
    ''' </summary>
    Private Sub OnSearchTextKeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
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
    ''' Doubles apostrophes so each term can go into a SQL string literal. Text without double
    ''' quotes is returned as one term when there is a join and no column list, or exactly one
    ''' column and no join. Otherwise it is split on single spaces, so "ab  cd" gives {"ab", "",
    ''' "cd"}.
    ''' </summary>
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

        ' Outside quotes, spaces end a word and repeated spaces are skipped. Inside quotes, spaces
        ' are kept and the closing quote ends the phrase; the quote marks themselves are dropped.
        ' abc "de f" g gives {"abc", "de f", "g"}. A word touching an opening quote joins the
        ' phrase, so ab"cd" gives {"abcd"}.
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
        ' Keeps the last unquoted word or an unclosed phrase. A lone " leaves nothing here, so the
        ' function returns Nothing.
        If sStringConcat <> String.Empty Then
            ReDim Preserve pStringToFind(iIndex)
            pStringToFind(iIndex) = sStringConcat
            iIndex = iIndex + 1
        End If

        Return pStringToFind

    End Function

    'Adapt workspace characters to Server connexxion (access/SQL/Oracle)
    Protected Sub GetCharactersWorkspace(ByVal queryTable As Table)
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
