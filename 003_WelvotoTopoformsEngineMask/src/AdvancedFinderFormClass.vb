Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Imports System.Text

Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.Control.Grid
Imports Welvoto.Topoforms.Engine.Control.DataGrid
Imports Welvoto.Topoforms.Engine.Control.ComboTreeView
Imports Welvoto.Topoforms.Engine.Control.ComboBox
Imports Welvoto.Topoforms.Engine.Tool
Imports System.Reflection
Imports System.ComponentModel

''' <summary>
''' Runs an advanced search window over the form's managed table. Create copies the companion
''' control names and the row limit from the XML element into m_pAttributes. Show builds the
''' controls, calls SetSearchControls, shows the window and makes the host window its owner. Find
''' starts at the search group and calls BuildQuery, which sends each text box, combo box, date
''' picker or container to an Add...Condition method. Each of these appends a clause to two parallel
''' where clauses: a plain one, and one where text columns are wrapped in the uppercase function
''' with uppercased values. The shared m_bCriteriaDefined flag and the ByRef bFound flag, both set
''' during that walk, decide whether SelectOracle runs or ShowFound gets an empty array.
''' </summary>
Public Class AdvancedFinderFormClass

    ''' <summary>
    ''' Win32 index that, passed to SetWindowLong or SetWindowLongPtr, replaces the window's owner
    ''' handle; Show uses it to attach this modeless window to App.ParentHwnd.
    ''' </summary>
    Private Const GWL_HWNDPARENT As Int32 = (-8)
    ''' <summary>
    ''' Reset to False at the start of Find, and set to True by the condition methods as soon as a
    ''' control holds a value. A filled control counts even when its binding or column lookup later
    ''' adds no clause.
    ''' </summary>
    Private m_bCriteriaDefined As Boolean = False
    ''' <summary>
    ''' 32-bit entry point; Show calls it only when IntPtr.Size is 4, passing the handle and owner
    ''' truncated to Integer.
    ''' </summary>
    Private Declare Ansi Function SetWindowLong Lib "user32" _
           Alias "SetWindowLongA" _
           (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    ''' <summary>
    ''' Pointer-sized entry point; Show calls it only when IntPtr.Size is 8, so handles are not
    ''' truncated in a 64-bit process.
    ''' </summary>
    Private Declare Ansi Function SetWindowLongPtr Lib "user32" _
            Alias "SetWindowLongPtrA" _
            (ByVal hwnd As IntPtr, ByVal nIndex As Int32, ByVal dwNewLong As IntPtr) As IntPtr

#Region " Implementation Sub New/Create/Destroy "
    Public Sub New()
        '
        ' Pour une raison qui a trait au Code pour le Concepteur Windows Form, l'appel de cette procédure est obligatoire.
        '
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' The base Create runs first so that m_pXmlElement and m_pAttributes exist before they are
    ''' read. After each SetAttribute the value is read back from m_pAttributes, and an empty
    ''' control name is only traced as an error, so Create still runs to the end.
    ''' </summary>
    Public Overloads Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
        MyBase.Create(Parent, XMLElement)
        Dim xmlProperty As New Engine.API.XML(Me.m_pXmlElement)

        ' Both values are set directly, without reading the XML element, so every instance of this
        ' form uses its own identifier as row class and is modeless.
        Me.m_pAttributes("row_class_name") = Me.Identifier
        Me.m_pAttributes("modeless") = True

        ' Defaults the name to Identifier; ToString returns this attribute.
        xmlProperty.SetAttribute(m_pAttributes, "name", Me.Identifier, "empty")

        ' Est-ce lié à un groupsearch?
        xmlProperty.SetAttribute(m_pAttributes, "groupsearch_control_name", String.Empty, "empty")
        If Me.m_pAttributes("groupsearch_control_name") = String.Empty Then
            Engine.App.Trace(ResMan.GetString("ERR_NO_SEARCHPARENTCONTROL_QUERY"), Engine.App.logSeverity.Error, Nothing, XMLElement)
        End If

        xmlProperty.SetAttribute(m_pAttributes, "clear_control_name", String.Empty, "empty")
        If Me.m_pAttributes("clear_control_name") = String.Empty Then
            Engine.App.Trace(ResMan.GetString("ERR_NO_CLEARCONTROL_QUERY"), Engine.App.logSeverity.Error, Nothing, XMLElement)
        End If

        ' Contrôle associé
        xmlProperty.SetAttribute(m_pAttributes, "search_control_name", String.Empty, "empty")
        If Me.m_pAttributes("search_control_name") = String.Empty Then
            Engine.App.Trace(ResMan.GetString("ERR_NO_SEARCHCONTROL_QUERY"), Engine.App.logSeverity.Error, Nothing, XMLElement)
        End If
        xmlProperty.SetAttribute(m_pAttributes, "list_control_name", String.Empty, "empty")
        If Me.m_pAttributes("list_control_name") = String.Empty Then
            Engine.App.Trace(ResMan.GetString("ERR_NO_LISTCONTROL_QUERY"), Engine.App.logSeverity.Error, Nothing, XMLElement)
        End If
        xmlProperty.SetAttribute(m_pAttributes, "label_control_name", String.Empty, "empty")
        If Me.m_pAttributes("label_control_name") = String.Empty Then
            Engine.App.Trace(ResMan.GetString("ERR_NO_LABELCONTROL_QUERY"), Engine.App.logSeverity.Error, Nothing, XMLElement)
        End If
        ' A default of -1 is passed by Find to SelectOracle as the row limit. Nested relation
        ' queries in AddContainerCondition always pass -1 and do not use this attribute.
        xmlProperty.SetAttribute(m_pAttributes, "max_row_retrieved", -1, "empty")
    End Sub

    ''' <summary>
    ''' No state of its own to release; all cleanup is left to the base class.
    ''' </summary>
    Public Overloads Overrides Sub Destroy()

        MyBase.Destroy()

    End Sub
#End Region

#Region " Overrides IFormActivatable Implementation "

    ''' <summary>
    ''' Order matters: the title is set and the controls are created before the window appears. The
    ''' owner is changed only after MyBase.Show, then Activate brings the window forward.
    ''' </summary>
    Public Overloads Overrides Sub Show(ByVal pRows() As Engine.Data.IRow)
        Try
            If Not Me.Attribute("title", Nothing) Is Nothing Then MyBase.Text = CStr(Me.Attribute("title", Nothing))
            ' Crée les controles au premier affichage
            CreateControl()
            SetSearchControls()
            MyBase.Show()

            Try
                ' A ParentHwnd of zero or less means there is no host window, and the owner is
                ' left unchanged.
                If App.ParentHwnd > 0 Then
                    If IntPtr.Size = 8 Then
                        SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, CType(App.ParentHwnd, System.IntPtr))
                    Else
                        SetWindowLong(Me.Handle.ToInt32, GWL_HWNDPARENT, CInt(App.ParentHwnd))
                    End If

                End If
            Catch ex As Exception
            End Try

            Me.Activate()

        Catch ex As AppException

            ' An AppException propagates as is; any other exception is wrapped with the
            ' form-creation message in the next handler.
            Throw ex

        Catch ex As Exception

            Throw New AppException(ex, ResMan.GetString("ERR_ON_FORM_CREATE"))

        End Try

    End Sub

    ''' <summary>
    ''' The base unbind runs first, then the find and clear Click handlers are removed, but only the
    ''' ones that were subscribed. The count label goes back to its prefix text and the search text
    ''' is emptied, so a reused form does not show stale results.
    ''' </summary>
    Public Overloads Overrides Sub UnbindData(ByVal pRows() As Engine.Data.IRow, ByVal eTransaction As Engine.Binding.transactionAction)

        Try

            MyBase.UnbindData(pRows, eTransaction)

            ' Désabonnement du clic des boutons
            If Not Me.m_pClickFindEvent Is Nothing Then
                RemoveEventHandler(Me.m_pClickFindEvent, Me.m_pButtonFind, "Click", "OnFindClicked")
            End If
            If Not Me.m_pClearEvent Is Nothing Then
                RemoveEventHandler(Me.m_pClearEvent, Me.m_pButtonClear, "Click", "OnClearClicked")
            End If

            If Not Me.m_pLabelFound Is Nothing Then Me.m_pLabelFound.Text = "Nombre d'entités trouvées: "
            If Not Me.m_pStringToFind Is Nothing Then Me.m_pStringToFind.Text = String.Empty
        Catch ex As AppException

            Throw ex

        Catch ex As Exception

            Throw New AppException(ex, ResMan.GetString("ERR_ON_UNBIND_FORM"))

        End Try

    End Sub

    ''' <summary>
    ''' Forwards the refresh to the binding manager through IDataReceiver; it does nothing when no
    ''' binding manager exists.
    ''' </summary>
    Public Overloads Overrides Sub RefreshRow()

        Try
            If Not Me.m_pBindingMgr Is Nothing Then
                CType(Me.m_pBindingMgr, Engine.Binding.IDataReceiver).RefreshRow()
            End If
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_ON_REFRESH_FORM"))
        End Try

    End Sub

    ''' <summary>
    ''' Returns the name attribute, which Create defaults to Identifier when the XML element has
    ''' none.
    ''' </summary>
    Public Overrides Function ToString() As String

        Return CType(Me.Attribute("name", Nothing), String)

    End Function


    ''' <summary>
    ''' Click handler of the find button, named by string in UnbindData when it is removed.
    ''' </summary>
    Private Sub OnFindClicked(ByVal sender As Object, ByVal e As EventArgs)
        Me.Find()

    End Sub

    ''' <summary>
    ''' Empty means no extra condition. Find appends a non-empty value in parentheses to both where
    ''' clauses, joined with AND.
    ''' </summary>
    Private m_sFilter As String = String.Empty

    ''' <summary>
    ''' A condition the search always adds to the criteria, as "CATEGORIE=318".
    ''' </summary>
    Public Overridable Property Filter() As String
        Get
            Return m_sFilter
        End Get
        Set(ByVal Value As String)
            m_sFilter = Value
        End Set
    End Property

    ''' <summary>
    ''' Searches the managed table with the criteria of the search group (text boxes, lists and
    ''' dates with their operator lists; groups bound to a related table as IN lists) and the
    ''' Filter. Without any criterion nothing is searched.
    ''' </summary>
    Protected Overrides Sub Find()
        Try
            ' The wait cursor is restored in Finally, so an exception during the query still
            ' resets it.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Dim queryTable As Engine.Data.ITable = Me.ManagedTable
            ' Called only for a table that has a DataAdapter, and the table is cast to the
            ' concrete Table type for the call.
            If queryTable.DataAdapter IsNot Nothing Then GetCharactersWorkspace(CType(queryTable, Engine.Data.Table))
            ' Starts True; only AddContainerCondition changes it. Since it is passed ByRef through
            ' every level, its final value is the result of the last container that ran a nested
            ' query.
            Dim bFound As Boolean = True
            Dim pSB As New StringBuilder
            Dim pSBEsri As New StringBuilder
            m_bCriteriaDefined = False
            ' The walk starts at m_pGroupRecherche when it is set, otherwise at the form itself.
            ' m_sSearchAddString is passed as the many-character wildcard and m_sUcaseString as
            ' the name of the uppercase function.
            Me.BuildQuery(bFound, pSB, pSBEsri, CType(IIf(m_pGroupRecherche Is Nothing, Me, m_pGroupRecherche), System.Windows.Forms.Control), queryTable, m_sSearchAddString, m_sUcaseString)
            If Me.Filter <> String.Empty Then
                ' Both statements after Then belong to the single-line If, so AND is added to each
                ' builder only when criteria already exist. With % as the wildcard, the text NOM =
                ' ab and the Filter CATEGORIE=318 give NOM like '%ab%' AND (CATEGORIE=318).
                If pSB.Length > 0 Then pSB.Append(" AND ") : pSBEsri.Append(" AND ")
                pSB.Append("(" & Me.Filter & ")") : pSBEsri.Append("(" & Me.Filter & ")")
            End If
            ' Starts as an empty array, so ShowFound receives an empty list whenever the query is
            ' skipped.
            Dim pRows() As Engine.Data.IRow = New Engine.Data.IRow() {}
            ' The query runs only with at least one criterion or a Filter, and only when no
            ' relation search has left bFound False.
            If (m_bCriteriaDefined Or Me.Filter <> String.Empty) And bFound Then
                pRows = queryTable.SelectOracle(pSB.ToString, pSBEsri.ToString, "", CInt(Me.Attribute("max_row_retrieved", -1)))
            End If
            ShowFound(pRows)

        Catch ex As AppException
            ' Errors are shown in a message box titled with the form's text and are not passed to
            ' the caller.
            ex.ShowMsg(Me.Text)
        Catch ex As Exception
            Dim findException As New AppException(ex, ResMan.GetString("ERR_ON_FIND"))
            findException.ShowMsg(Me.Text)
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Empties every criterion of the search group, the result list and the count.
    ''' </summary>
    Protected Overrides Sub OnClearClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only the direct children of the search root are visited here; ClearControl itself
        ' descends into group boxes and panels.
        For Each pControl As System.Windows.Forms.Control In CType(IIf(m_pGroupRecherche Is Nothing, Me, m_pGroupRecherche), System.Windows.Forms.Control).Controls
            Me.ClearControl(pControl)
        Next
        ' Passing an empty array resets the result list and the count shown by ShowFound.
        ShowFound(New Engine.Data.IRow() {})
    End Sub

    ''' <summary>
    ''' Visits only the direct children of parentControl and builds a fresh pair of builders for
    ''' each one. A piece is joined with AND only when both the running clause and the new piece are
    ''' non-empty, so a control that adds nothing leaves no dangling AND. Other control kinds, such
    ''' as labels, buttons and operator lists, are skipped. queryTable changes when
    ''' AddContainerCondition calls back in with a related table.
    ''' </summary>
    Protected Sub BuildQuery(ByRef bFound As Boolean, ByRef pSBFinal As StringBuilder, ByRef pSBEsriFinal As StringBuilder, ByVal parentControl As System.Windows.Forms.Control, ByVal queryTable As Engine.Data.ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String)

        Dim pControl As System.Windows.Forms.Control
        Dim pSB As StringBuilder
        Dim pSBEsri As StringBuilder
        Dim pControlOperator As System.Windows.Forms.Control

        ' Parcours des controls de la fenetre
        For Each pControl In parentControl.Controls

            pSB = New StringBuilder
            pSBEsri = New StringBuilder

            ' Primitifs //////////////////////////////////////////////////////////////////////

            If TypeOf pControl Is Engine.Control.TextBox Then
                ' An empty text box is skipped before the operator lookup, so it neither adds a
                ' clause nor sets m_bCriteriaDefined.
                If pControl.Text <> String.Empty Then
                    ' The operator list is searched only under the current parentControl, so
                    ' inside a container only operator lists of that container are found; Nothing
                    ' makes the condition methods use their defaults.
                    pControlOperator = Me.GeLinkedControl(parentControl, pControl.Name)
                    AddTextBoxCondition(pSB, pSBEsri, queryTable, sWildcardManyMatch, sUcaseString, pControl, pControlOperator)
                    If ((pSBFinal.Length > 0) And (pSB.Length > 0)) Then pSBFinal.Append(" AND ")
                    pSBFinal.Append(pSB)
                    If ((pSBEsriFinal.Length > 0) And (pSBEsri.Length > 0)) Then pSBEsriFinal.Append(" AND ")
                    pSBEsriFinal.Append(pSBEsri)
                End If

            ElseIf TypeOf pControl Is Engine.Control.ComboBox.ComboBox Then
                pControlOperator = Me.GeLinkedControl(parentControl, pControl.Name)
                AddComboBoxCondition(pSB, pSBEsri, queryTable, sWildcardManyMatch, sUcaseString, pControl, pControlOperator)
                If ((pSBFinal.Length > 0) And (pSB.Length > 0)) Then pSBFinal.Append(" AND ")
                pSBFinal.Append(pSB)
                If ((pSBEsriFinal.Length > 0) And (pSBEsri.Length > 0)) Then pSBEsriFinal.Append(" AND ")
                pSBEsriFinal.Append(pSBEsri)

            ElseIf TypeOf pControl Is Engine.Control.DateTimePicker Then
                pControlOperator = Me.GeLinkedControl(parentControl, pControl.Name)
                AddDateCondition(pSB, pSBEsri, queryTable, sWildcardManyMatch, pControl, pControlOperator)
                If ((pSBFinal.Length > 0) And (pSB.Length > 0)) Then pSBFinal.Append(" AND ")
                pSBFinal.Append(pSB)
                If ((pSBEsriFinal.Length > 0) And (pSBEsri.Length > 0)) Then pSBEsriFinal.Append(" AND ")
                pSBEsriFinal.Append(pSBEsri)

            ElseIf TypeOf pControl Is Engine.Control.GroupBox Or TypeOf pControl Is Engine.Control.Panel Then
                ' A group box or panel adds criteria only through its relation binding. If the
                ' container has no such binding, its children contribute nothing, because
                ' BuildQuery is not called on them.
                AddContainerCondition(bFound, pSB, pSBEsri, queryTable, sWildcardManyMatch, sUcaseString, pControl)
                If ((pSBFinal.Length > 0) And (pSB.Length > 0)) Then pSBFinal.Append(" AND ")
                pSBFinal.Append(pSB)
                If ((pSBEsriFinal.Length > 0) And (pSBEsri.Length > 0)) Then pSBEsriFinal.Append(" AND ")
                pSBEsriFinal.Append(pSBEsri)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Resets each control to the state that the condition methods treat as empty: no text, no
    ''' selected item, unchecked date. Containers are cleared recursively.
    ''' </summary>
    Private Sub ClearControl(ByVal pControl As System.Windows.Forms.Control)

        Dim pControlChild As System.Windows.Forms.Control

        If TypeOf pControl Is Engine.Control.TextBox Then
            CType(pControl, Engine.Control.TextBox).Text = String.Empty
        ElseIf TypeOf pControl Is Engine.Control.ComboBox.ComboBox Then
            CType(pControl, Engine.Control.ComboBox.ComboBox).SelectedItem = Nothing
        ElseIf TypeOf pControl Is Engine.Control.DateTimePicker Then
            CType(pControl, Engine.Control.DateTimePicker).Checked = False
        ElseIf TypeOf pControl Is Engine.Control.GroupBox Or TypeOf pControl Is Engine.Control.Panel Then
            For Each pControlChild In pControl.Controls
                Me.ClearControl(pControlChild)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search that checks each child and then its whole subtree, so the first
    ''' ComboBoxOperator in control order whose linked_control attribute equals controlName wins.
    ''' Returns Nothing when none matches; other errors are wrapped with the control name
    ''' substituted for %0.
    ''' </summary>
    Private Function GeLinkedControl(ByVal formParent As System.Windows.Forms.Control, ByVal controlName As String) As System.Windows.Forms.Control

        Dim pControlChild As System.Windows.Forms.Control
        Try

            For Each pControlChild In formParent.Controls

                If TypeOf pControlChild Is Engine.Control.ComboBoxOperator Then
                    If CType(pControlChild, Engine.Control.ComboBoxOperator).Attribute("linked_control", Nothing) = controlName Then
                        Return pControlChild
                    End If
                End If
                Dim pReturn As System.Windows.Forms.Control = Me.GeLinkedControl(pControlChild, controlName)
                If Not pReturn Is Nothing Then Return pReturn
            Next

            Return Nothing

        Catch ex As AppException

            Throw ex

        Catch ex As Exception

            Throw New AppException(ex, ResMan.GetString("ERR_GET_CONTROL").Replace("%0", controlName))

        End Try

    End Function


    Private Sub AddTextBoxCondition(ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As Engine.Data.ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String, ByVal pControl As Engine.Control.TextBox, ByVal pControlOperator As Engine.Control.ComboBoxOperator)

        Dim pBindingMgr As Engine.Binding.IDataReceiver
        Dim pBinder As Engine.Binding.Control.Binder
        Dim pBindingClass As Engine.Binding.Class.Class
        Dim pBindingInfo As Engine.Binding.Info.Field
        Dim queryColumn As Engine.Data.IColumn
        Dim sValue As String
        Dim tmpDateB As DateTime
        Dim sValueDate As String
        Dim sOperator As String
        Dim tmpDateA As DateTime

        ' Set before any binding lookup, so a non-empty text box counts as a criterion even if it
        ' produces no clause.
        m_bCriteriaDefined = True
        ' Binders are registered under the form identifier, a dot and the control name, as
        ' Finder1.txtNom for a form Finder1.
        pBindingMgr = engine.binding.DataReceiverCollection.DataReceiver(Me.Identifier & "." & pControl.Name)

        If Not pBindingMgr Is Nothing AndAlso TypeOf pBindingMgr Is Engine.Binding.Control.Binder Then

            pBinder = pBindingMgr

            ' Text boxes and date pickers take their field from the first binding class; combo
            ' boxes use the second.
            pBindingClass = pBinder.BindingClasses(0)

            If Not pBindingClass Is Nothing Then

                If TypeOf pBindingClass.BindingInfo Is Engine.Binding.Info.Field Then


                    pBindingInfo = CType(pBindingClass.BindingInfo, Engine.Binding.Info.Field)

                    ' The bound property parameter is both the column name searched in queryTable
                    ' and the text written into the clause, so a nested container looks it up in
                    ' the related table.
                    queryColumn = queryTable.Column(pBindingInfo.BindingPropertyParameter)

                    If Not queryColumn Is Nothing Then
                        sValue = String.Empty
                        ' Single quotes are doubled so the value stays inside its SQL literal:
                        ' l'eau becomes l''eau.
                        If TypeOf (CType(pControl, System.Windows.Forms.TextBox).Text) Is String Then
                            sValue = CType(pControl, System.Windows.Forms.TextBox).Text.Replace("'", "''")
                        Else
                            sValue = CType(pControl, System.Windows.Forms.TextBox).Text
                        End If
                        ' Text columns: the plain clause uses the raw column and value, while the
                        ' other clause wraps the column in the uppercase function and uppercases
                        ' the value, making that side case-insensitive. With % and UPPER, the text
                        ' ab and no operator give NOM like '%ab%' and UPPER(NOM) like '%AB%'.
                        If queryColumn.DataType Is System.Type.GetType("System.String") Then
                            pSB.Append(pBindingInfo.BindingPropertyParameter)
                            pSB.Append(" ")
                            pSBEsri.Append(sUcaseString & "(" & pBindingInfo.BindingPropertyParameter & ")")
                            pSBEsri.Append(" ")
                            If pControlOperator Is Nothing Then
                                pSB.Append("like")
                                pSB.Append(" '" & sWildcardManyMatch & sValue & sWildcardManyMatch & "'")
                                pSBEsri.Append("like")
                                pSBEsri.Append(" '" & sWildcardManyMatch & UCase(sValue) & sWildcardManyMatch & "'")
                            Else
                                pSB.Append(pControlOperator.SelectedItem)
                                pSBEsri.Append(pControlOperator.SelectedItem)
                                ' Only like and not like get wildcards at both ends; every other
                                ' operator compares the exact quoted value.
                                Select Case pControlOperator.SelectedItem
                                    Case "like", "not like"
                                        pSB.Append(" '" & sWildcardManyMatch & sValue & sWildcardManyMatch & "'")
                                        pSBEsri.Append(" '" & sWildcardManyMatch & UCase(sValue) & sWildcardManyMatch & "'")
                                    Case Else
                                        pSB.Append(" '" & sValue & "'")
                                        pSBEsri.Append(" '" & UCase(sValue) & "'")
                                End Select
                            End If

                        ElseIf queryColumn.DataType Is System.Type.GetType("System.DateTime") Then

                            ' The typed text must parse as a date, with the column description
                            ' shown in the error otherwise; the time part is then dropped and the
                            ' month and day are written without padding.
                            Try
                                tmpDateA = CDate(sValue)
                            Catch ex As Exception
                                Throw New AppException("La valeur saisie pour le champ " & queryColumn.Description & " n'est pas valide.")
                            End Try
                            tmpDateB = CDate(sValue)
                            sValueDate = tmpDateB.Month & "/" & tmpDateB.Day & "/" & tmpDateB.Year

                            sOperator = "="
                            If Not pControlOperator Is Nothing Then sOperator = pControlOperator.SelectedItem
                            ' The uppercase-side literal depends on the provider named in the
                            ' connection string of the adapter's InsertCommand: Oracle and
                            ' SQLOLEDB get date'year-month-day', Jet gets #month/day/year#, and
                            ' any other provider throws. The plain clause always uses the # form.
                            If queryTable.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("OraOLEDB.Oracle") <> -1 Then
                                pSBEsri.Append(pBindingInfo.BindingPropertyParameter)
                                pSBEsri.Append(sOperator)
                                pSBEsri.Append("date'" & tmpDateB.Year & "-" & tmpDateB.Month & "-" & tmpDateB.Day & "'")
                            ElseIf queryTable.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("SQLOLEDB") <> -1 Then
                                pSBEsri.Append(pBindingInfo.BindingPropertyParameter)
                                pSBEsri.Append(sOperator)
                                pSBEsri.Append("date'" & tmpDateB.Year & "-" & tmpDateB.Month & "-" & tmpDateB.Day & "'")
                            ElseIf queryTable.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("Microsoft.Jet.OLEDB") <> -1 Then
                                pSBEsri.Append(pBindingInfo.BindingPropertyParameter)
                                pSBEsri.Append(sOperator)
                                pSBEsri.Append(" #" & sValueDate & "#")
                            Else
                                Throw New AppException("Ce type de base données n'est pas supporté.")
                            End If
                            pSB.Append(pBindingInfo.BindingPropertyParameter)
                            pSB.Append(sOperator)
                            pSB.Append(" #" & sValueDate & "#")

                        Else
                            ' Decimal, Double, Boolean and other primitive columns are checked
                            ' only by converting the text; the converted value is discarded and
                            ' the typed text is appended. Column types outside these checks are
                            ' appended without any check.
                            If queryColumn.DataType Is System.Type.GetType("System.Decimal") Then
                                Dim tmpDecimal As Decimal
                                Try
                                    tmpDecimal = CDec(sValue)
                                Catch ex As Exception
                                    Throw New AppException("La valeur saisie pour le champ " & queryColumn.Description & " n'est pas valide.")
                                End Try
                            ElseIf queryColumn.DataType Is System.Type.GetType("System.Double") Then
                                Dim tmpDouble As Double
                                Try
                                    tmpDouble = CDbl(sValue)
                                Catch ex As Exception
                                    Throw New AppException("La valeur saisie pour le champ " & queryColumn.Description & " n'est pas valide.")
                                End Try
                            ElseIf queryColumn.DataType Is System.Type.GetType("System.Boolean") Then
                                Dim tmpBoolean As Boolean
                                Try
                                    tmpBoolean = CBool(sValue)
                                Catch ex As Exception
                                    Throw New AppException("La valeur saisie pour le champ " & queryColumn.Description & " n'est pas valide.")
                                End Try
                            ElseIf queryColumn.DataType.IsPrimitive Then
                                Try
                                    Convert.ChangeType(sValue, queryColumn.DataType)
                                Catch ex As Exception
                                    Throw New AppException("La valeur saisie pour le champ " & queryColumn.Description & " n'est pas valide.")
                                End Try
                            End If
                            ' No space goes between the operator and the value, and the value is
                            ' not quoted: MONTANT with the text 12.5 and no operator gives MONTANT
                            ' =12.5 on both sides.
                            pSB.Append(pBindingInfo.BindingPropertyParameter)
                            pSB.Append(" ")
                            pSBEsri.Append(pBindingInfo.BindingPropertyParameter)
                            pSBEsri.Append(" ")
                            If pControlOperator Is Nothing Then
                                pSB.Append("=")
                                pSBEsri.Append("=")
                            Else
                                pSB.Append(pControlOperator.SelectedItem)
                                pSBEsri.Append(pControlOperator.SelectedItem)
                            End If
                            pSB.Append(sValue)
                            pSBEsri.Append(sValue)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub AddComboBoxCondition(ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As Engine.Data.ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String, ByVal pControl As Engine.Control.ComboBox.ComboBox, ByVal pControlOperator As Engine.Control.ComboBoxOperator)

        Dim pBindingMgr As Engine.Binding.IDataReceiver
        Dim pBinder As Engine.Binding.Control.Binder
        Dim pComboItem As Engine.Control.ComboBox.ComboItem
        Dim pBindingClass As Engine.Binding.Class.Class
        Dim pBindingInfo As Engine.Binding.Info.Field
        Dim queryColumn As Engine.Data.IColumn
        Dim sValue As String
        ' A combo adds nothing, and does not count as a criterion, when nothing is selected, when
        ' the selection is not a ComboItem, or when its code is DBNull.
        If pControl.SelectedItem Is Nothing Then Exit Sub
        If TypeOf pControl.SelectedItem Is Engine.Control.ComboBox.ComboItem Then

            If TypeOf pControl.SelectedCode Is DBNull Then Exit Sub

            m_bCriteriaDefined = True
            pComboItem = CType(pControl.SelectedItem, Engine.Control.ComboBox.ComboItem)

            pBindingMgr = engine.binding.DataReceiverCollection.DataReceiver(Me.Identifier & "." & pControl.Name)

            If Not pBindingMgr Is Nothing AndAlso TypeOf pBindingMgr Is Engine.Binding.Control.Binder Then

                pBinder = pBindingMgr

                ' Combo boxes take their field from the second binding class, not the first as for
                ' text boxes and dates.
                pBindingClass = pBinder.BindingClasses(1)

                If Not pBindingClass Is Nothing Then

                    If TypeOf pBindingClass.BindingInfo Is Engine.Binding.Info.Field Then

                        pBindingInfo = CType(pBindingClass.BindingInfo, Engine.Binding.Info.Field)

                        queryColumn = queryTable.Column(pBindingInfo.BindingPropertyParameter)

                        If Not queryColumn Is Nothing Then
                            sValue = String.Empty
                            ' A string code has its quotes doubled; any other code is converted to
                            ' text, so an integer code 318 becomes 318.
                            If TypeOf pControl.SelectedCode Is String Then
                                sValue = pControl.SelectedCode.Replace("'", "''")
                            ElseIf Not TypeOf pControl.SelectedCode Is DBNull Then
                                sValue = CType(pControl.SelectedCode, String)
                            End If
                            ' String codes follow the same like, not like or exact-match rules as
                            ' text boxes, including the uppercased side.
                            If queryColumn.DataType Is System.Type.GetType("System.String") Then
                                pSB.Append(pBindingInfo.BindingPropertyParameter)
                                pSB.Append(" ")
                                pSBEsri.Append(sUcaseString & "(" & pBindingInfo.BindingPropertyParameter & ")")
                                pSBEsri.Append(" ")
                                If pControlOperator Is Nothing Then
                                    pSB.Append("like")
                                    pSB.Append(" '" & sWildcardManyMatch & sValue & sWildcardManyMatch & "'")
                                    pSBEsri.Append("like")
                                    pSBEsri.Append(" '" & sWildcardManyMatch & UCase(sValue) & sWildcardManyMatch & "'")
                                Else
                                    pSB.Append(pControlOperator.SelectedItem)
                                    pSBEsri.Append(pControlOperator.SelectedItem)
                                    Select Case pControlOperator.SelectedItem
                                        Case "like", "not like"
                                            pSB.Append(" '" & sWildcardManyMatch & sValue & sWildcardManyMatch & "'")
                                            pSBEsri.Append(" '" & sWildcardManyMatch & UCase(sValue) & sWildcardManyMatch & "'")
                                        Case Else
                                            pSB.Append(" '" & sValue & "'")
                                            pSBEsri.Append(" '" & UCase(sValue) & "'")
                                    End Select
                                End If
                            ElseIf queryColumn.DataType Is System.Type.GetType("System.DateTime") Then
                            Else
                                ' Non-text codes are compared unquoted, with = by default: CODE
                                ' =318.
                                pSB.Append(pBindingInfo.BindingPropertyParameter)
                                pSB.Append(" ")
                                pSBEsri.Append(pBindingInfo.BindingPropertyParameter)
                                pSBEsri.Append(" ")
                                If pControlOperator Is Nothing Then
                                    pSB.Append("=")
                                    pSBEsri.Append("=")
                                Else
                                    pSB.Append(pControlOperator.SelectedItem)
                                    pSBEsri.Append(pControlOperator.SelectedItem)
                                End If
                                pSB.Append(sValue)
                                pSBEsri.Append(sValue)
                            End If
                        End If
                    End If
                End If
            End If

        End If

    End Sub

    Private Sub AddDateCondition(ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As Engine.Data.ITable, ByVal sWildcardManyMatch As String, ByVal pControl As Engine.Control.DateTimePicker, ByVal pControlOperator As Engine.Control.ComboBoxOperator)

        Dim pBindingMgr As Engine.Binding.IDataReceiver
        Dim pBinder As Engine.Binding.Control.Binder
        Dim pBindingClass As Engine.Binding.Class.Class
        Dim pBindingInfo As Engine.Binding.Info.Field
        Dim queryColumn As Engine.Data.IColumn
        Dim tmpDate As DateTime
        Dim sValue As String
        Dim sOperator As String

        ' Controle positionné?
        If Not pControl.Checked Then Exit Sub

        ' Set only once the box is checked; an unchecked picker adds nothing and does not count as
        ' a criterion.
        m_bCriteriaDefined = True
        pBindingMgr = engine.binding.DataReceiverCollection.DataReceiver(Me.Identifier & "." & pControl.Name)

        If Not pBindingMgr Is Nothing AndAlso TypeOf pBindingMgr Is Engine.Binding.Control.Binder Then

            pBinder = pBindingMgr

            pBindingClass = pBinder.BindingClasses(0)

            If Not pBindingClass Is Nothing Then

                If TypeOf pBindingClass.BindingInfo Is Engine.Binding.Info.Field Then

                    pBindingInfo = CType(pBindingClass.BindingInfo, Engine.Binding.Info.Field)

                    queryColumn = queryTable.Column(pBindingInfo.BindingPropertyParameter)

                    If Not queryColumn Is Nothing Then
                        If queryColumn.DataType Is System.Type.GetType("System.DateTime") Then

                            ' Only the month, day and year of the picker value are used, so the
                            ' time of day never affects the match.
                            tmpDate = CType(pControl, Engine.Control.DateTimePicker).Value
                            sValue = tmpDate.Month & "/" & tmpDate.Day & "/" & tmpDate.Year
                            sOperator = "="
                            If Not pControlOperator Is Nothing Then sOperator = pControlOperator.SelectedItem
                            ' Same provider rules as the date branch of AddTextBoxCondition; the
                            ' picker value needs no parsing, so only an unknown provider can throw
                            ' here.
                            If queryTable.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("OraOLEDB.Oracle") <> -1 Then
                                pSBEsri.Append(pBindingInfo.BindingPropertyParameter)
                                pSBEsri.Append(sOperator)
                                pSBEsri.Append("date'" & tmpDate.Year & "-" & tmpDate.Month & "-" & tmpDate.Day & "'")
                            ElseIf queryTable.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("SQLOLEDB") <> -1 Then
                                pSBEsri.Append(pBindingInfo.BindingPropertyParameter)
                                pSBEsri.Append(sOperator)
                                pSBEsri.Append("date'" & tmpDate.Year & "-" & tmpDate.Month & "-" & tmpDate.Day & "'")
                            ElseIf queryTable.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("Microsoft.Jet.OLEDB") <> -1 Then
                                pSBEsri.Append(pBindingInfo.BindingPropertyParameter)
                                pSBEsri.Append(sOperator)
                                pSBEsri.Append(" #" & sValue & "#")
                            Else
                                Throw New AppException("Ce type de base données n'est pas supporté.")
                            End If
                            pSB.Append(pBindingInfo.BindingPropertyParameter)
                            pSB.Append(sOperator)
                            pSB.Append(" #" & sValue & "#")
                        End If
                    End If
                End If
            End If
        End If

    End Sub


    Private Sub AddContainerCondition(ByRef bFound As Boolean, ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As Engine.Data.ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String, ByVal pControl As System.Windows.Forms.Control)


        Dim pBindingMgr As Engine.Binding.IDataReceiver
        Dim pBinder As Engine.Binding.Control.Binder
        Dim pBindingClass As Engine.Binding.Class.Class
        Dim pReqInfo As Engine.Binding.Class.RequestRow
        Dim sRelationName As String
        Dim sDirection As String
        Dim relation As System.Data.DataRelation
        Dim pInterpretor As Engine.Tool.RelationInterpretor
        Dim pSBWithParent As StringBuilder
        Dim pSBWithParentEsri As StringBuilder
        Dim sParentColumn As String
        Dim sChildColumn As String
        Dim queryTableParent As Engine.Data.ITable
        Dim pRowsFromParent() As Engine.Data.IRow
        Dim pSB2 As StringBuilder
        Dim pRow As Engine.Data.IRow

        ' The container adds a condition only when its first binding class is a RequestRow whose
        ' RowRequest is a RelationInterpretor; otherwise this method adds nothing.
        pBindingMgr = engine.binding.DataReceiverCollection.DataReceiver(Me.Identifier & "." & pControl.Name)

        If Not pBindingMgr Is Nothing AndAlso TypeOf pBindingMgr Is Engine.Binding.Control.Binder Then

            pBinder = pBindingMgr

            pBindingClass = pBinder.BindingClasses(0)

            If Not pBindingClass Is Nothing Then
                If TypeOf pBindingClass Is Engine.Binding.Class.RequestRow Then
                    pReqInfo = CType(pBindingClass, Engine.Binding.Class.RequestRow)
                    If Not pReqInfo Is Nothing Then

                        If TypeOf pReqInfo.RowRequest Is Engine.Tool.RelationInterpretor Then
                            pInterpretor = CType(pReqInfo.RowRequest, Engine.Tool.RelationInterpretor)
                            ' relation_name selects a DataRelation of queryTable, and direction
                            ' picks which end is searched. In both branches sParentColumn ends up
                            ' as the column on queryTable's side and sChildColumn as the column on
                            ' the related table's side.
                            sRelationName = CType(pInterpretor.Attribute("relation_name", Nothing), String)
                            sDirection = CStr(pInterpretor.Attribute("direction", Nothing))
                            Dim queryTableChild As Engine.Data.ITable
                            ' For child, the related table is the child table and queryTable
                            ' supplies the parent key; otherwise the related table is the parent
                            ' and queryTable holds the foreign key.
                            If sDirection = "child" Then
                                relation = CType(queryTable, System.Data.DataTable).ChildRelations(sRelationName)
                                queryTableChild = CType(relation.ChildTable(), Engine.Data.ITable)
                                sParentColumn = relation.ParentColumns(0).ColumnName
                                sChildColumn = relation.ChildColumns(0).ColumnName
                            Else
                                relation = CType(queryTable, System.Data.DataTable).ParentRelations(sRelationName)
                                queryTableChild = CType(relation.ParentTable(), Engine.Data.ITable)
                                sParentColumn = relation.ChildColumns(0).ColumnName
                                sChildColumn = relation.ParentColumns(0).ColumnName
                            End If
                            ' Only the first column pair is used below, so relations with more
                            ' than one key column are refused.
                            If relation.ParentColumns.Length > 1 Then
                                Throw New AppException("La recherche avancée n'est pas implémentée pour des relations basées sur plusieurs colonnes.")
                            End If
                            pSBWithParent = New StringBuilder
                            pSBWithParentEsri = New StringBuilder
                            ' The container's own controls are built into a separate clause
                            ' against the related table, using the same wildcard and uppercase
                            ' function.
                            Me.BuildQuery(bFound, pSBWithParent, pSBWithParentEsri, pControl, queryTableChild, sWildcardManyMatch, sUcaseString)
                            ' If no nested control added a clause, nothing is appended and bFound
                            ' keeps its value.
                            If pSBWithParent.Length > 0 Then
                                ' The nested query has no row limit (-1), because every matching
                                ' key must reach the IN list.
                                pRowsFromParent = queryTableChild.SelectOracle(pSBWithParent.ToString, pSBWithParentEsri.ToString, "", -1)
                                If Not pRowsFromParent Is Nothing AndAlso pRowsFromParent.Length > 0 Then
                                    pSB2 = New System.Text.StringBuilder
                                    pSB2.Append(sParentColumn)
                                    pSB2.Append(" in (")
                                    For Each pRow In pRowsFromParent
                                        ' Quoting is chosen from the data type of the relation's
                                        ' child column: strings, TimeSpan and DateTime values are
                                        ' quoted with their quotes doubled, and other types are
                                        ' appended raw. With keys 4 and 7 the result is ID in
                                        ' (4,7).
                                        If Not relation.ChildColumns(0).DataType Is System.Type.GetType("System.String") And Not relation.ChildColumns(0).DataType Is System.Type.GetType("System.TimeSpan") And Not relation.ChildColumns(0).DataType Is System.Type.GetType("System.DateTime") Then
                                            pSB2.Append(pRow.Item(sChildColumn))
                                            pSB2.Append(",")
                                        Else
                                            pSB2.Append("'")
                                            pSB2.Append(Convert.ToString(pRow.Item(sChildColumn)).Replace("'", "''"))
                                            pSB2.Append("',")
                                        End If
                                    Next
                                    ' Removes the trailing comma; the list is known to be
                                    ' non-empty because at least one row was returned.
                                    pSB2.Remove(pSB2.Length - 1, 1)
                                    pSB2.Append(")")
                                    ' The same IN list goes to both builders, without the
                                    ' uppercase function.
                                    pSB.Append(pSB2)
                                    pSBEsri.Append(pSB2)
                                    bFound = True
                                Else
                                    ' Aucunes lignes trouvé, filtre sans résultat
                                    pSB.Append(sParentColumn & " is null and " & sParentColumn & " is not null")
                                    pSBEsri.Append(sParentColumn & " is null and " & sParentColumn & " is not null")
                                    bFound = False
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#End Region

End Class
