' Turns a text box into a taxon-name picker that suggests names while the user types and writes
' the matching ID_TAXON into the first bound row. Fill loads the TAXONOMIE table once over OLE DB,
' using the geodatabase workspace's connection properties, and builds a sorted, distinct list of
' NOM_COMPLET values. Each text change runs ShowSuggests, which refilters that list into the
' collection bound to a list box. The list box sits in a panel that is placed on the parent form
' under the text box. Choosing an item with Enter, Tab or the mouse, or leaving the control, calls
' SetIDTaxon to turn the name back into an ID. BindData needs a non-empty row array and a loaded
' table, and shows the name for the row's current ID.
Imports System.ComponentModel
Imports System.Xml

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Desktop
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto

Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.Control.Filler
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Binding.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Tool
Imports System.Data.OleDb
Imports OleDbConnection = System.Data.OleDb.OleDbConnection
Imports OleDbCommand = System.Data.OleDb.OleDbCommand
Imports System.Windows.Forms.TextBox

Namespace Control.ComboBox
    ''' <summary>
    ''' Derives from TextBox rather than ComboBox; the drop-down is imitated by a panel hosted on
    ''' the form, so it can reach past the text box's own bounds.
    ''' </summary>
    <ToolboxBitmap(GetType(System.Windows.Forms.TextBox))> _
    Public Class AutoCompleteComboTaxonomie
        Inherits System.Windows.Forms.TextBox
        Implements ITextBox

#Region "IObject Implementation"
        Protected m_pParent As Engine.IObject
        Protected m_pXmlElement As XmlElement
        ''' <summary>
        ''' Identifier and Attribute read this table; the constructor creates it empty.
        ''' </summary>
        Protected m_pAttributes As Hashtable
#End Region

#Region "IBindableObject Implementations"
        Private m_bAlwaysDisabled As Boolean = False
#End Region


#Region "Control Declarations"
        Protected m_pDataSender As IDataReceiver = Nothing
        ''' <summary>
        ''' When set, BindNewData asks it for the rows related to the first row it receives.
        ''' </summary>
        Protected m_pRowRequest As IRowRequest
        ''' <summary>
        ''' Bound rows; BindData and SetIDTaxon read and write ID_TAXON on element 0 only.
        ''' </summary>
        Protected m_pRows() As Engine.Data.IRow
        Protected m_pTaxoTable As Welvoto.Topoforms.Engine.Data.ITable


        Protected m_bSelectedChanging As Boolean = False
        Protected m_bEnabled As Boolean = False

        ''' <summary>
        ''' Its presence decides whether BindData fills the suggestion list.
        ''' </summary>
        Protected m_pFillerManager As Welvoto.Topoforms.Engine.Control.Filler.IManager


        ''' <summary>
        ''' Cleared while BindData sets the text, so OnTextChanged neither opens suggestions nor
        ''' overwrites m_sOldText.
        ''' </summary>
        Protected m_bReceiveEvents As Boolean = True

        Private m_pListBox As ListBox
        ''' <summary>
        ''' Previous text, compared in ShowSuggests to tell a one-character addition or deletion
        ''' from other edits.
        ''' </summary>
        Private m_sOldText As String

        ''' <summary>
        ''' Added to the form by UpdateListBoxItems and removed again by HideSuggestionListBox.
        ''' </summary>
        Private m_pPanel As System.Windows.Forms.Panel

        ' --- The list of items allowed in the list, combo, or tab control
        Private m_pAutoCompleteList As List(Of String)
        ' --- List that is displayed when we have characters typed in the textbox
        Private m_pCurrentAutoCompleteList As List(Of String)
        ' --- Type of comparaison
        Private m_bCaseSensitive As Boolean
        ' --- Minimum number of characters to type in order to show suggestions
        Private m_iMinTypedCharacters As Integer
        ''' <summary>
        ''' SetIDTaxon paints unmatched text red; this colour is restored once a name matches again.
        ''' </summary>
        Private m_OriginalForeColor As Color

        ''' <summary>
        ''' The form's accept and cancel buttons are parked here on enter and restored on leave, so
        ''' Enter and Escape reach this control while it has focus.
        ''' </summary>
        Private m_pAcceptButton As System.Windows.Forms.Control
        Private m_pCancelButton As System.Windows.Forms.Control
#End Region

#Region "Constructor"
        Public Sub New()
            Me.m_pAttributes = New Hashtable

            ' With fewer than two characters, ShowSuggests hides the panel instead of searching.
            Me.m_iMinTypedCharacters = 2
            Me.m_bCaseSensitive = False


            ' Stays empty until Fill replaces it, and BindData treats an empty list as not yet
            ' filled.
            Me.m_pAutoCompleteList = New List(Of String)

            'ListBox
            m_pListBox = New System.Windows.Forms.ListBox
            m_pListBox.Name = "SuggestionListBox"
            m_pListBox.Font = Me.Font
            m_pListBox.Visible = True
            m_pListBox.Sorted = False

            'Panel
            m_pPanel = New System.Windows.Forms.Panel
            With m_pPanel
                .Visible = False
                .Font = Me.Font
                .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
                ' Starts at 1x1; UpdateListBoxItems sets the real size each time suggestions are
                ' shown.
                .ClientSize = New System.Drawing.Size(1, 1)
                .Name = "SuggestionPanel"
                .Padding = New System.Windows.Forms.Padding(0)
                .Margin = New System.Windows.Forms.Padding(0)
                .BackColor = System.Drawing.Color.Transparent
                .ForeColor = System.Drawing.Color.Transparent
                .Text = ""
                .PerformLayout()
                If Not .Controls.Contains(m_pListBox) Then
                    .Controls.Add(m_pListBox)
                End If
            End With

            Me.m_OriginalForeColor = Me.ForeColor

            m_pListBox.Dock = System.Windows.Forms.DockStyle.Fill
            m_pListBox.SelectionMode = System.Windows.Forms.SelectionMode.One
            ' Every list box handler ends in SelectItem.
            AddHandler m_pListBox.KeyDown, AddressOf listBox_KeyDown
            AddHandler m_pListBox.MouseClick, AddressOf listBox_MouseClick
            AddHandler m_pListBox.MouseDoubleClick, AddressOf listBox_MouseDoubleClick

            Me.m_pCurrentAutoCompleteList = New List(Of String)

            ' The list box is bound to this exact List instance. UpdateCurrentAutoCompleteList
            ' clears and refills it in place, so the binding survives and a CurrencyManager
            ' refresh is enough to show new items.
            m_pListBox.DataSource = Me.m_pCurrentAutoCompleteList
            m_sOldText = Me.Text

        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Proxies the list box selection. The setter ignores writes when the list is empty,
        ''' because a ListBox throws on any index it does not hold.
        ''' </summary>
        Public Property SelectedIndex() As Integer
            Get
                Return CInt(Me.m_pListBox.SelectedIndex)
            End Get
            Set(ByVal value As Integer)
                If Me.m_pListBox.Items.Count > 0 Then
                    m_pListBox.SelectedIndex = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The form that receives the suggestion panel, found through the control's parent.
        ''' </summary>
        Private ReadOnly Property ParentForm As Form
            Get
                Return Me.Parent.FindForm()
            End Get
        End Property

#End Region

#Region "IObject Implementation"
        ''' <summary>
        ''' Keeps the parent and XML node, then builds the filler manager from the referenced
        ''' filler_manager_node element.
        ''' </summary>
        Public Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Engine.IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement

            Dim pXML As New Welvoto.Topoforms.Engine.API.XML(XMLElement)
            CreateFillerManager(pXML.LoadReferenceTag("filler_manager_node", False, False, True))

        End Sub

        ''' <summary>
        ''' Releases the bound rows by sending them through UnbindData.
        ''' </summary>
        Public Sub Destroy() Implements Engine.IObject.Destroy
            Me.UnbindData(Nothing, transactionAction.None)
        End Sub

        ''' <summary>
        ''' Uses the "identifier" attribute first, then "name", and otherwise the XML element's tag
        ''' name.
        ''' </summary>
        Public ReadOnly Property Identifier() As String Implements Engine.IObject.Identifier
            Get
                If Me.m_pAttributes.Contains("identifier") Then
                    Return CStr(Me.m_pAttributes.Item("identifier"))
                ElseIf Me.m_pAttributes.Contains("name") Then
                    Return CStr(Me.m_pAttributes.Item("name"))
                End If
                Return Me.m_pXmlElement.Name
            End Get
        End Property

        ''' <summary>
        ''' Returns the default both for a missing key and for a lookup that throws.
        ''' </summary>
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
            Get
                Try
                    If Not Me.m_pAttributes.Contains(Name) Then
                        Return [default]
                    Else
                        Return Me.m_pAttributes.Item(Name)
                    End If
                Catch ex As System.Exception
                    Return [default]
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Delegates to the parent only when it is a data object; otherwise there is no workspace.
        ''' </summary>
        Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Engine.Data.IDataObject.Workspace

            Get
                If Me.m_pParent Is Nothing OrElse (Not TypeOf Me.m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject) Then
                    Return Nothing
                End If
                Return CType(Me.m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

#End Region

#Region "IBindableObject Implementation"
        ''' <summary>
        ''' Stores the rows and fills the suggestion list only on the first binding that finds it
        ''' empty, so later bindings reuse it. The function returns Nothing.
        ''' </summary>
        Public Function BindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Welvoto.Topoforms.Engine.Binding.IReceiver.BindData

            Me.m_pRows = pRows
            If Not m_pFillerManager Is Nothing Then
                If Me.m_pAutoCompleteList.Count = 0 Then
                    Fill()
                End If
            End If

            m_bReceiveEvents = False

            ' Reads ID_TAXON from the first row, so at least one row must be bound.
            If Not TypeOf Me.m_pRows(0)("ID_TAXON") Is DBNull Then

                'chercher dans la table TAXONOMIE   
                Dim dataRows As DataRow() = TaxonomieDataTable.Select("ID_TAXON=" & m_pRows(0)("ID_TAXON"))

                MyBase.Text = CStr(dataRows(0)("NOM_COMPLET"))

                ' Clears a red colour left over from an earlier unmatched name.
                MyBase.ForeColor = Me.m_OriginalForeColor

            Else
                MyBase.Text = ""
            End If

            m_bReceiveEvents = True

        End Function

        ''' <summary>
        ''' Stores rows without updating the text; an empty array is ignored, and a row request,
        ''' when present, supplies the rows for the first one.
        ''' </summary>
        Public Function BindNewData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow) As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.BindNewData

            If pRows.Length = 0 Then Return Nothing

            If Not Me.m_pRowRequest Is Nothing Then
                Me.m_pRows = Me.m_pRowRequest.GetRows(pRows(0))
            Else
                Me.m_pRows = pRows
            End If

        End Function

        Public Sub UnbindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, ByVal eTransaction As Welvoto.Topoforms.Engine.Binding.transactionAction) Implements Welvoto.Topoforms.Engine.Binding.IReceiver.UnbindData
            ' An empty array rather than Nothing, so GetBindedRows still returns an array after
            ' unbinding.
            Me.m_pRows = New Welvoto.Topoforms.Engine.Data.IRow() {}
        End Sub

        Public Sub UpdateRow(ByRef cancel As Boolean) Implements Welvoto.Topoforms.Engine.Control.IObjectControl.UpdateRow

        End Sub

        ''' <summary>
        ''' Only closes the suggestion panel; the text and the row's ID are left as they are.
        ''' </summary>
        Public Sub UndoRow() Implements Welvoto.Topoforms.Engine.Control.IObjectControl.UndoRow
            Me.HideSuggestionListBox()
        End Sub

        Public Sub AddRow() Implements Welvoto.Topoforms.Engine.Control.IObjectControl.AddRow
        End Sub

        Public Sub CopyRow(ByVal pRowToCopy As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Control.IObjectControl.CopyRow
        End Sub

        Public Sub DeleteRow(ByRef cancel As Boolean) Implements Welvoto.Topoforms.Engine.Control.IObjectControl.DeleteRow
        End Sub

        Public Sub RefreshRow() Implements Welvoto.Topoforms.Engine.Control.IObjectControl.RefreshRow
        End Sub

        Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Welvoto.Topoforms.Engine.Control.IObjectControl.GetInfoRow
            Return Nothing
        End Function

        Public Sub Locate() Implements Welvoto.Topoforms.Engine.Control.IObjectControl.Locate
        End Sub

        Public Sub AddToSelection() Implements Welvoto.Topoforms.Engine.Control.IObjectControl.AddToSelection
        End Sub

        Public Sub SetRelated(ByVal relatedRow As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Control.IObjectControl.SetRelated
        End Sub

        Public Function GetBindedRows() As Welvoto.Topoforms.Engine.Data.IRow() Implements Welvoto.Topoforms.Engine.Control.IObjectControl.GetBindedRows

            Return Me.m_pRows
        End Function

        Public Property AlwaysDisabled() As Boolean Implements Welvoto.Topoforms.Engine.Control.IObjectControl.AlwaysDisabled
            Get
                Return Me.m_bAlwaysDisabled
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bAlwaysDisabled = Value
            End Set
        End Property
#End Region

#Region "Filler"
        Protected Sub CreateFillerManager(ByVal pXMLElement As XmlElement)
            ' Without a filler_manager_node no manager is created, and BindData stores the rows
            ' but does not fill the list.
            If pXMLElement Is Nothing Then
                Exit Sub
            End If
            Dim pXML As New Welvoto.Topoforms.Engine.API.XML(pXMLElement)
            ' The class comes from the node's assembly_name and class_name attributes; the new
            ' manager is then created with this control and the same node.
            m_pFillerManager = pXML.CreateInstance("assembly_name", "class_name", Nothing)
            If Not m_pFillerManager Is Nothing Then
                m_pFillerManager.Create(Me, pXMLElement)
            End If
        End Sub


        Protected Overloads Sub Fill()

            ' A disabled control leaves the list empty, so a later BindData tries to fill it
            ' again.
            If Not Me.Enabled Then Exit Sub

            ' Takes the first table of the engine workspace's dataset; its geodatabase workspace
            ' supplies the connection details that LoadTable turns into an OLE DB connection.
            Dim aDS As ESRI.ArcGIS.Geodatabase.IDataset = CType(CType(Extension.Workspace.Dataset("").Tables(0), Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable, ESRI.ArcGIS.Geodatabase.IDataset)

            ' The taxonomy table is loaded only when it is absent or has no rows; otherwise the
            ' loaded copy is reused.
            If TaxonomieDataTable Is Nothing OrElse TaxonomieDataTable.Rows.Count = 0 Then
                LoadTable(aDS.Workspace, aDS)
            End If

            Dim DR As DataRow() = TaxonomieDataTable.Select()

            ' Distinct names, so two taxonomy rows sharing a NOM_COMPLET appear once; SetIDTaxon
            ' tells them apart later.
            Dim resultSet As List(Of Object) = (From g In DR Select g.Item("NOM_COMPLET")).Distinct.ToList

            ' Sorted as if every "×" were removed, so "×Abc" sorts as "Abc" while the displayed
            ' text keeps the character.
            Dim SortedList As List(Of String) = (From g In resultSet
                                                 Select sNom = g.ToString
                                                 Order By sNom.Replace("×", "").ToString).ToList


            ' Replaces the list reference; the list box stays bound to m_pCurrentAutoCompleteList
            ' and shows only filtered items.
            Me.m_pAutoCompleteList = SortedList

        End Sub


        Private Sub LoadTable(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal pDataset As ESRI.ArcGIS.Geodatabase.IDataset)
            Dim Cnxn As OleDbConnection
            Dim sqlstr As String

            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            Try
                Dim adp As New OleDbDataAdapter

                Dim bTest As Boolean = False

                Dim propertySet As ESRI.ArcGIS.esriSystem.IPropertySet = pWorkspace.ConnectionProperties
                Dim propNames As Object = Nothing
                Dim propValues As Object = Nothing
                ' Returns parallel arrays, with the name and value of one property at the same
                ' index.
                propertySet.GetAllProperties(propNames, propValues)

                Dim sServer, sInstance, sUser, sPassword, sVersion As String

                ' Remote workspaces take server, instance, user and version from the properties,
                ' but the password is asked from the user.
                If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then 'sde
                    For idx As Integer = 0 To propertySet.Count - 1
                        Select Case UCase(propNames(idx))
                            Case "SERVER"
                                sServer = CType(propValues(idx), String)
                            Case "INSTANCE"
                                sInstance = CType(propValues(idx), String)
                            Case "USER"
                                sUser = CType(propValues(idx), String)
                            Case "VERSION"
                                sVersion = CType(propValues(idx), String)
                        End Select
                    Next

                    Dim bAbort As Boolean = False
                    Dim f As New frmPassword
                    f.FormLoad(Me.FindForm)
                    f.Text = "Entrer le mot de passe pour la connexion SDE"
                    ' Loops until a password opens the connection or the user submits an empty
                    ' one. A failed Open clears the password and relabels the dialog, which keeps
                    ' the loop running; success sets bTest.
                    Do
                        ' Normal cursor while the dialog is up, wait cursor again while
                        ' connecting.
                        Cursor.Current = System.Windows.Forms.Cursors.Default
                        f.ShowDialog(Me)
                        If f.txtPassword.Text <> String.Empty Then
                            sPassword = f.txtPassword.Text
                        Else
                            bAbort = True
                        End If
                        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        If Not bAbort Then
                            Cnxn = New OleDbConnection("Provider=ESRI.GeoDB.OleDB.1;Location=" & sServer & ";User Id=" & sUser & ";Password=" & sPassword & ";Instance=" & sInstance & ";Version=" & sVersion & ";Extended Properties=workspacetype=esriCore.SdeWorkspaceFactory.1;Geometry=OBJECT;")

                            ' The owner prefix comes from the dataset name: "OWNER.PARCELS" gives
                            ' "SELECT * FROM OWNER.TAXONOMIE", and a name without a dot gives an
                            ' unqualified table.
                            If pDataset.Name.IndexOf(".") = -1 Then
                                sqlstr = "SELECT * FROM TAXONOMIE"
                            Else
                                sqlstr = "SELECT * FROM " & pDataset.Name.Substring(0, pDataset.Name.IndexOf(".")) & ".TAXONOMIE"
                            End If


                            adp.SelectCommand = New OleDbCommand(sqlstr, Cnxn)
                            Try
                                Cnxn.Open()
                                bTest = True
                            Catch ex As Exception
                                sPassword = String.Empty
                                f.Text = "Mot de passe invalide, entrer un nouveau mot de passe"
                                f.txtPassword.Text = String.Empty
                            End Try
                        End If
                    Loop Until sPassword <> String.Empty Or bAbort

                    f.Dispose()
                    f = Nothing
                Else
                    ' Other workspaces join the properties as "NAME=value;" pairs and take the
                    ' value of the first one as the data source.
                    Dim sConx As String = String.Empty
                    For idx As Integer = 0 To propertySet.Count - 1
                        sConx += propNames(idx).ToString + "=" + propValues(idx) + ";"
                    Next

                    Dim sFileName As String
                    ' With one property, "DATABASE=data.mdb;" loses its final ";" and then
                    ' everything up to "=", leaving "data.mdb". With two properties, the cut at
                    ' the last ";" drops the second pair first.
                    sFileName = sConx.Substring(0, sConx.Length - 1)
                    If sFileName.LastIndexOf(";") >= 0 Then
                        sFileName = sFileName.Substring(0, sFileName.LastIndexOf(";"))
                    End If
                    sFileName = sFileName.Substring(sFileName.IndexOf("=") + 1)
                    Cnxn = New OleDbConnection("Provider=ESRI.GeoDB.OleDB.1;Data Source=" & sFileName & ";Extended Properties=workspacetype=esriDataSourcesGDB.AccessWorkspaceFactory.1;Geometry=WKB;")

                    ' Names explicit columns, while the remote branch selects every column.
                    sqlstr = "SELECT ID_TAXON, NOM_COMPLET, NOM_FAMILLE, NOM_GENRE, NOM_ESPECE, NOM_INFRA_SP, NOM_CULTIVAR, SENS, ID_NOM, ID_CULTIVAR FROM TAXONOMIE"

                    adp.SelectCommand = New OleDbCommand(sqlstr, Cnxn)
                    Cnxn.Open()
                    bTest = True
                End If

                If bTest Then
                    ' A fresh table replaces any previous one, filled through the adapter's select
                    ' command.
                    TaxonomieDataTable = New DataTable("TAXONOMIE")
                    adp.Fill(TaxonomieDataTable)

                Else
                    ' Reached when the password dialog was abandoned, so the caller (Fill, then
                    ' BindData) gets an exception instead of an empty table.
                    Throw New System.Exception("La table TAXONOMIE n'a pas été initialisée.")
                End If

            Catch ex As System.Exception
                Throw ex

            Finally
                ' The connection was opened before Fill, and Fill leaves an already open
                ' connection open, so it is closed here in both branches and on error.
                If Not Cnxn Is Nothing AndAlso Cnxn.State = ConnectionState.Open Then
                    Cnxn.Close()
                End If
            End Try

        End Sub

#End Region

#Region "My Event : Keyboard"
        ''' <summary>
        ''' Hides the panel and takes it off the form; UpdateListBoxItems adds it back when
        ''' suggestions return. Nothing happens without a form.
        ''' </summary>
        Public Sub HideSuggestionListBox()
            If Me.ParentForm Is Nothing Then Exit Sub
            m_pPanel.Hide()
            If Me.ParentForm.Controls.Contains(m_pPanel) Then
                Me.ParentForm.Controls.Remove(m_pPanel)
            End If
        End Sub

        ''' <summary>
        ''' Arrows move the selection by one and page keys by ten, clamped by
        ''' MoveSelectionInListBox; from index 3, PageUp asks for -7 and lands on 0. Handled keys do
        ''' not reach the text box, so the caret stays put.
        ''' </summary>
        Protected Overrides Sub OnKeyDown(ByVal args As KeyEventArgs)
            If args.KeyCode = Keys.Up Then
                Me.MoveSelectionInListBox(Me.SelectedIndex - 1)
                args.Handled = True
            ElseIf args.KeyCode = Keys.Down Then
                Me.MoveSelectionInListBox(SelectedIndex + 1)
                args.Handled = True
            ElseIf args.KeyCode = Keys.PageUp Then
                Me.MoveSelectionInListBox(SelectedIndex - 10)
                args.Handled = True
            ElseIf args.KeyCode = Keys.PageDown Then
                Me.MoveSelectionInListBox(SelectedIndex + 10)
                args.Handled = True
            ElseIf args.KeyCode = Keys.Enter Or args.KeyCode = Keys.Tab Then
                SelectItem()
                args.Handled = True
            Else
                MyBase.OnKeyDown(args)

            End If

        End Sub

        ''' <summary>
        ''' Raises GotFocus from here, because the OnGotFocus override below does nothing.
        ''' </summary>
        Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
            Me.ForeColor = Me.m_OriginalForeColor
            MyBase.OnGotFocus(e)

            'mise en suspend des boutons de validation et annulation
            Me.m_pAcceptButton = Me.FindForm.AcceptButton
            Me.m_pCancelButton = Me.FindForm.CancelButton
            Me.FindForm.AcceptButton = Nothing
            Me.FindForm.CancelButton = Nothing

        End Sub

        ''' <summary>
        ''' Left empty so GotFocus is raised only through OnEnter.
        ''' </summary>
        Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)

        End Sub


        Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
            ' When focus moved into the panel (a click on the list), the panel stays open and the
            ' name is not resolved yet. The form's buttons are restored in every case.
            If Not m_pPanel.ContainsFocus Then
                MyBase.OnLostFocus(e)
                HideSuggestionListBox()
                SetIDTaxon()
            End If

            Me.FindForm.AcceptButton = Me.m_pAcceptButton
            Me.FindForm.CancelButton = Me.m_pCancelButton
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal args As EventArgs)
            ' While suppressed, the base handler is skipped too, so TextChanged is not raised for
            ' text set by BindData.
            If Not m_bReceiveEvents Then Exit Sub
            If Me.DesignMode = False Then
                ' Suggestions are refreshed before TextChanged is raised, and m_sOldText is
                ' updated afterwards for the next comparison.
                ShowSuggests()
                MyBase.OnTextChanged(args)
                m_sOldText = Me.Text
            End If
        End Sub

        Private Sub listBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
            If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Tab Then
                SelectItem()
                e.Handled = True
            End If
        End Sub

        Private Sub listBox_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
            SelectItem()
        End Sub

        Private Sub listBox_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
            SelectItem()
        End Sub

        ''' <summary>
        ''' Clamps to the list range. On an empty list both bounds give an index the SelectedIndex
        ''' setter ignores.
        ''' </summary>
        Private Sub MoveSelectionInListBox(ByVal Index As Integer)
            If Index <= -1 Then
                Me.SelectedIndex = 0
            ElseIf Index > Me.m_pListBox.Items.Count - 1 Then
                Me.SelectedIndex = Me.m_pListBox.Items.Count - 1
            Else
                Me.SelectedIndex = Index
            End If
        End Sub
#End Region

#Region "Tools"
        Private Sub SetIDTaxon()
            ' Empty text leaves the row's ID untouched.
            If MyBase.Text <> String.Empty Then
                'chercher dans la table TAXONOMIE 

                Dim sNomComplet As String = MyBase.Text.Replace("'", "''")

                Dim dataRows As DataRow() = TaxonomieDataTable.Select("NOM_COMPLET='" & sNomComplet & "'")

                If Not dataRows Is Nothing AndAlso dataRows.Length > 0 Then

                    ' When exactly two rows share the name, the one whose SENS is 214 wins,
                    ' otherwise the second; with one or more than two rows the first is used.
                    If dataRows.Length = 2 Then
                        If dataRows(0)("SENS") = 214 Then
                            Me.m_pRows(0)("ID_TAXON") = dataRows(0)("ID_TAXON")
                        Else
                            Me.m_pRows(0)("ID_TAXON") = dataRows(1)("ID_TAXON")
                        End If
                    Else
                        Me.m_pRows(0)("ID_TAXON") = dataRows(0)("ID_TAXON")
                    End If

                    MyBase.ForeColor = Me.m_OriginalForeColor
                Else
                    ' No matching name clears the ID and paints the text red until a valid name is
                    ' entered.
                    Me.m_pRows(0)("ID_TAXON") = DBNull.Value
                    MyBase.ForeColor = Color.Red
                End If
            End If
        End Sub

        Private Sub SelectItem()
            ' A hidden panel's list holds stale suggestions, so nothing is taken from it.
            If m_pPanel.Visible AndAlso m_pListBox.Items.Count > 0 And Me.SelectedIndex > -1 Then
                ' Setting Text runs OnTextChanged and refilters with the full name before the ID
                ' is resolved and the panel closed.
                Me.Text = m_pListBox.SelectedItem.ToString
                SetIDTaxon()
                HideSuggestionListBox()
            End If
        End Sub

        Private Sub ShowSuggests()
            If Me.Text.Length >= Me.m_iMinTypedCharacters Then
                m_pPanel.SuspendLayout()

                ' All three branches refilter the whole master list, so the result does not depend
                ' on how the text changed.
                If (Me.Text.Length > 0 AndAlso m_sOldText = Me.Text.Substring(0, Me.Text.Length - 1)) Then
                    ' --- Character added
                    UpdateCurrentAutoCompleteList()
                ElseIf (m_sOldText.Length > 0 AndAlso Me.Text = m_sOldText.Substring(0, m_sOldText.Length - 1)) Then
                    ' --- The last letter has been removed
                    UpdateCurrentAutoCompleteList()

                Else
                    UpdateCurrentAutoCompleteList()

                End If


                If Not m_pCurrentAutoCompleteList Is Nothing AndAlso m_pCurrentAutoCompleteList.Count > 0 Then
                    m_pPanel.Show()
                    m_pPanel.BringToFront()

                    ' Showing the panel can take focus, so it is handed back to the text box and
                    ' typing continues.
                    Me.Focus()
                Else
                    ' No suggestion means the text contains no known name, so it is resolved, and
                    ' marked, at once.
                    SetIDTaxon()
                    Me.HideSuggestionListBox()
                End If
                m_pPanel.ResumeLayout(True)


            Else
                Me.HideSuggestionListBox()
            End If
        End Sub

        Private Sub UpdateCurrentAutoCompleteList()
            Me.m_pCurrentAutoCompleteList.Clear()

            ' Matches the typed text anywhere in a name, not only at the start; "ros" finds both
            ' "Rosa" and "Primrose" when case is ignored.
            For Each key As String In m_pAutoCompleteList
                If m_bCaseSensitive Then
                    If key.IndexOf(Me.Text) > -1 Then
                        m_pCurrentAutoCompleteList.Add(key)
                    End If
                Else
                    If key.ToLower.IndexOf(Me.Text.ToLower) > -1 Then
                        m_pCurrentAutoCompleteList.Add(key)
                    End If
                End If
            Next

            UpdateListBoxItems()
        End Sub


        Private Sub UpdateListBoxItems()
            If Me.ParentForm Is Nothing Then Exit Sub
            ' Width follows the text box, and height runs to the form's bottom edge. In a form 400
            ' high, a text box 20 high at Y 100 gives a height of 280, placed at (X+10, 130).
            m_pPanel.Width = Me.Width
            ' The text box's place in the form, also when it sits in a group box or tab page.
            Dim pLocation As Point = Me.ParentForm.PointToClient(Me.Parent.PointToScreen(Me.Location))
            m_pPanel.Height = Me.ParentForm.ClientSize.Height - Me.Height - pLocation.Y
            m_pPanel.Location = pLocation + New Size(10, Me.Height + 10)

            If Not Me.ParentForm.Controls.Contains(m_pPanel) Then
                Me.ParentForm.Controls.Add(m_pPanel)
            End If

            Dim currencyManager As CurrencyManager
            ' The CurrencyManager for the bound list makes the list box re-read the list that was
            ' changed in place.
            currencyManager = CType(m_pListBox.BindingContext.Item(m_pCurrentAutoCompleteList), CurrencyManager)

            currencyManager.Refresh()
        End Sub

        ''' <summary>
        ''' Only Tab is handled here; Tab is used for focus navigation before OnKeyDown sees it.
        ''' </summary>
        Private Shared ReadOnly KeysToHandle() As Keys = New Keys() {Keys.Tab}

        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
            ' Accepts the selected suggestion before Tab moves focus on, then lets the base handle
            ' the key as usual.
            If m_pPanel.Visible AndAlso KeysToHandle.Contains(keyData) Then
                SelectItem()
            End If

            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

#End Region

    End Class
End Namespace
