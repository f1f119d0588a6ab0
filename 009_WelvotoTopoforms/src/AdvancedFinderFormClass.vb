' Provides a modeless search form whose layout comes from an XML element and whose search controls
' are turned into query text. Create reads the names of the form's group-search, clear, search,
' list and label controls from the XML and logs an error for each one that is missing. Show
' displays the form and tries to make the host application's window its owner. BuildQuery walks
' the controls of a container and hands each text box, combo box, date picker, group box or panel
' to a matching Add…Condition method. Each of those methods finds the control's binder through
' DataReceiverCollection under the key "Identifier.ControlName", looks up the bound column, and
' appends the same condition to two builders in step: a plain filter and an ESRI filter, where
' string comparisons are upper-cased. A bound group box or panel can run a query on a related
' table and turn the matching keys into an IN list.
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Text
Imports System.Globalization
Imports System.Xml
Imports System.Runtime.InteropServices

Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.App
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Binding.Info
Imports Welvoto.Topoforms.Engine.Binding.[Class]
Imports Welvoto.Topoforms.Engine.Tool
Imports Welvoto.Topoforms.Engine.ESRI.Mask
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports ESRI.ArcGIS.Geodatabase

Public Class AdvancedFinderFormClass

#Region "define constant"
    ''' <summary>
    ''' Window-long index used by Show; with this index SetWindowLong sets the form's owner window,
    ''' which keeps the form above the host window.
    ''' </summary>
    Private Const GWL_HWNDPARENT As Integer = -8
#End Region

    ''' <summary>
    ''' Set to True by the condition builders whenever a control supplies a criterion;
    ''' AddContainerCondition sets it only through the nested BuildQuery calls it makes.
    ''' </summary>
    Private m_bCriteriaDefined As Boolean = False
    Private m_sFilter As String = System.String.Empty
    ''' <summary>
    ''' Text that UnbindData writes back into the found-count label when the form is unbound.
    ''' </summary>
    Private m_sLabelFoundTextOrigin As String = System.String.Empty

#Region " Win32 Api "
    ''' <summary>
    ''' 32-bit entry point; Show uses it only when IntPtr.Size is 4 and passes the handle as an
    ''' Int32.
    ''' </summary>
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    ''' <summary>
    ''' Pointer-sized entry point; Show uses it when IntPtr.Size is 8, because there the handle and
    ''' the owner value do not fit in an Int32.
    ''' </summary>
    Private Declare Function SetWindowLongPtr Lib "user32" Alias "SetWindowLongPtrA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As IntPtr

#End Region

#Region "Methods for Form creation/destruction"

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' The base Create runs first. After it, the XML helper is built over m_pXmlElement, not over
    ''' the XMLElement argument. Each SetAttribute call below fills m_pAttributes from the XML and
    ''' falls back to the given default.
    ''' </summary>
    Public Overrides Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As XmlElement)
        MyBase.Create(Parent, XMLElement)

        Dim m_pXmlAPI As Engine.API.XML = New Engine.API.XML(m_pXmlElement)

        ' The row class name always equals the form identifier, and the form is always flagged
        ' modeless whatever the XML says.
        Me.m_pAttributes("row_class_name") = Me.Identifier
        Me.m_pAttributes("modeless") = True

        m_pXmlAPI.SetAttribute(Me.m_pAttributes, "name", Me.Identifier, "empty")

        m_pXmlAPI.SetAttribute(Me.m_pAttributes, "groupsearch_control_name", "", "empty")
        ' Each missing control name is only traced as an error. Create still completes, so the
        ' form can exist without these links.
        If Me.m_pAttributes("groupsearch_control_name") = String.Empty Then
            App.Trace(ResMan.GetString("ERR_NO_SEARCHPARENTCONTROL_QUERY"), App.logSeverity.[Error], Nothing, XMLElement)
        End If

        m_pXmlAPI.SetAttribute(Me.m_pAttributes, "clear_control_name", "", "empty")

        If Me.m_pAttributes("clear_control_name") = String.Empty Then
            App.Trace(ResMan.GetString("ERR_NO_CLEARCONTROL_QUERY"), App.logSeverity.[Error], Nothing, XMLElement)
        End If

        m_pXmlAPI.SetAttribute(Me.m_pAttributes, "search_control_name", "", "empty")

        If Me.m_pAttributes("search_control_name") = String.Empty Then
            App.Trace(ResMan.GetString("ERR_NO_SEARCHCONTROL_QUERY"), App.logSeverity.[Error], Nothing, XMLElement)
        End If

        m_pXmlAPI.SetAttribute(Me.m_pAttributes, "list_control_name", "", "empty")

        If Me.m_pAttributes("list_control_name") = String.Empty Then
            App.Trace(ResMan.GetString("ERR_NO_LISTCONTROL_QUERY"), App.logSeverity.[Error], Nothing, XMLElement)
        End If

        m_pXmlAPI.SetAttribute(Me.m_pAttributes, "label_control_name", "", "empty")

        If Me.m_pAttributes("label_control_name") = String.Empty Then
            App.Trace(ResMan.GetString("ERR_NO_LABELCONTROL_QUERY"), App.logSeverity.[Error], Nothing, XMLElement)
        End If

        ' When the XML gives no row limit, -1 is stored.
        m_pXmlAPI.SetAttribute(Me.m_pAttributes, "max_row_retrieved", -1, "empty")

    End Sub

    Public Overrides Sub Destroy()
        MyBase.Destroy()
    End Sub

#End Region

    ''' <summary>
    ''' CreateControl makes sure the window handle exists before the form is shown, so the handle
    ''' passed to the owner call below is valid. AppExceptions pass through unchanged; any other
    ''' failure is wrapped with ERR_ON_FORM_CREATE.
    ''' </summary>
    Public Overloads Sub Show(ByVal pRows() As Engine.Data.IRow)

        Try
            MyBase.CreateControl()

            Me.Show()

            ' Setting the owner is best effort. A failure here is swallowed, so the form still
            ' shows and is activated, just without an owner.
            Try
                If App.ParentHwnd > 0 Then
                    ' IntPtr.Size is 8 in a 64-bit process, so the pointer-sized API is required
                    ' there. Otherwise the 32-bit API is used.
                    If IntPtr.Size = 8 Then
                        SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, New IntPtr(App.ParentHwnd))
                    Else ' 32 bits OS
                        SetWindowLong(Me.Handle.ToInt32, GWL_HWNDPARENT, App.ParentHwnd)
                    End If
                End If
            Catch ex As Exception
            End Try

            Me.Activate()

        Catch eExc As AppException
            Throw eExc
        Catch ex As Exception
            Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_FORM_CREATE"))
        End Try

    End Sub

    ''' <summary>
    ''' The base class unbinds first, then the handlers are detached by method name. The found label
    ''' gets its original text back and the search box is emptied. Each step is guarded by a null
    ''' check, so this also works when a control was never found.
    ''' </summary>
    Public Overrides Sub UnbindData(ByVal pRows() As Engine.Data.IRow, ByVal eTransaction As Engine.Binding.transactionAction)
        Try
            MyBase.UnbindData(pRows, eTransaction)

            If Not Me.m_pClickFindEvent Is Nothing Then RemoveEventHandler(Me.m_pClickFindEvent, Me.m_pButtonFind, "Click", "OnFindClicked")
            If Not Me.m_pClearEvent Is Nothing Then RemoveEventHandler(Me.m_pClearEvent, Me.m_pButtonClear, "Click", "OnClearClicked")
            If Not Me.m_pLabelFound Is Nothing Then Me.m_pLabelFound.Text = Me.m_sLabelFoundTextOrigin
            If Not Me.m_pStringToFind Is Nothing Then Me.m_pStringToFind.Text = String.Empty

        Catch eExc As AppException
            Throw eExc
        Catch ex As Exception
            Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_UNBIND_FORM"))
        End Try

    End Sub

    Public Overrides Sub RefreshRow()
        Try
            ' The refresh is delegated to the binding manager through its IDataReceiver interface.
            ' With no binding manager, this does nothing.
            If Not (m_pBindingMgr Is Nothing) Then CType(m_pBindingMgr, Engine.Binding.IDataReceiver).RefreshRow()

        Catch eExc As AppException
            Throw eExc
        Catch ex As Exception
            Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ON_REFRESH_FORM"))
        End Try
    End Sub

    Public Overrides Function ToString() As String
        ' Returns the "name" attribute, which Create defaults to the form identifier.
        Return CStr(Me.Attribute("name"))
    End Function

#Region " Properties "

    ''' <summary>
    ''' A plain stored value; setting it has no side effects in this class.
    ''' </summary>
    Public Overrides Property Filter() As String
        Get
            Return m_sFilter
        End Get
        Set(ByVal Value As String)
            m_sFilter = Value
        End Set
    End Property

#End Region

#Region "Handler de bouton"

    ''' <summary>
    ''' Detached by name ("OnFindClicked") in UnbindData; a click simply starts Find.
    ''' </summary>
    Private Sub OnFindClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Find()
    End Sub

#End Region

#Region "Define critera"

    ''' <summary>
    ''' Resets each search control to the exact state that BuildQuery ignores: an empty text box
    ''' (checked before AddTextBoxCondition), a combo box with no selection (AddComboBoxCondition
    ''' exits), and an unchecked date picker (AddDateCondition exits). It recurses into group boxes
    ''' and panels and leaves every other control type as it is.
    ''' </summary>
    Private Sub ClearControl(ByVal pControl As System.Windows.Forms.Control)

        If TypeOf pControl Is Engine.Control.TextBox Then
            pControl.Text() = String.Empty
        ElseIf TypeOf pControl Is Engine.Control.ComboBox.ComboBox Then
            CType(pControl, Engine.Control.ComboBox.ComboBox).SelectedItem = Nothing
        ElseIf TypeOf pControl Is Engine.Control.DateTimePicker Then
            CType(pControl, Engine.Control.DateTimePicker).Checked = False
        ElseIf ((TypeOf pControl Is Engine.Control.GroupBox) Or (TypeOf pControl Is Engine.Control.Panel)) Then
            Dim pControlChild As System.Windows.Forms.Control
            For Each pControlChild In pControl.Controls
                Me.ClearControl(pControlChild)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Depth-first search below formParent for a ComboBoxOperator whose "linked_control" attribute
    ''' equals controlName; the first match wins. BuildQuery passes the container being scanned, so
    ''' an operator combo is found only inside that container or its descendants. When nothing
    ''' matches, Nothing is returned and the condition builders use their default operator: like for
    ''' strings and = otherwise.
    ''' </summary>
    Private Function GeLinkedControl(ByVal formParent As System.Windows.Forms.Control, ByVal controlName As String) As System.Windows.Forms.Control

        Try
            Dim pControlChild As System.Windows.Forms.Control
            For Each pControlChild In formParent.Controls
                If TypeOf pControlChild Is Engine.Control.ComboBoxOperator Then
                    Dim pCombo As Engine.Control.ComboBoxOperator = CType(pControlChild, Engine.Control.ComboBoxOperator)
                    If pCombo.Attribute("linked_control") = controlName Then Return pControlChild
                End If

                ' The search recurses into every child, not just containers. A control with no
                ' children simply returns Nothing.
                Dim pControlLinked As System.Windows.Forms.Control = Me.GeLinkedControl(pControlChild, controlName)
                If Not (pControlLinked Is Nothing) Then Return pControlLinked
            Next
            Return Nothing
        Catch eExc As AppException
            Throw eExc
        Catch ex As Exception
            ' Unexpected errors are wrapped, and the control name is substituted for %0 in the
            ' message.
            Throw New AppException(ex, ResMan.GetString("ERR_GET_CONTROL").Replace("%0", controlName))
        End Try

    End Function

    ''' <summary>
    ''' Scans only the direct children of parentControl, and appends one condition per contributing
    ''' control to both builders. " AND " is added only when the builder already holds text and the
    ''' new condition is non-empty, so controls that contribute nothing leave no stray connectors.
    ''' For example, a filled text box giving "NAME like '%a%'", an empty combo box, and a numeric
    ''' box giving "QTY =5" produce "NAME like '%a%' AND QTY =5". The plain and ESRI builders are
    ''' joined separately.
    ''' </summary>
    Private Sub BuildQuery(ByRef pSBFinal As StringBuilder, ByRef pSBEsriFinal As StringBuilder, ByVal parentControl As System.Windows.Forms.Control, ByVal queryTable As Engine.Data.ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String)

        Dim pControl As System.Windows.Forms.Control
        For Each pControl In parentControl.Controls
            ' Fresh builders for each control let the AND test judge each control's own
            ' contribution.
            Dim pSBCondition As StringBuilder = New StringBuilder
            Dim pSBConditionEsri As StringBuilder = New StringBuilder

            If TypeOf pControl Is Engine.Control.TextBox Then

                ' Empty text boxes are skipped here. Combo boxes and date pickers make their own
                ' emptiness checks inside their builders.
                If pControl.Text <> String.Empty Then
                    Dim pControlOperator As System.Windows.Forms.Control = Me.GeLinkedControl(parentControl, pControl.Name)
                    Me.AddTextBoxCondition(pSBCondition, pSBConditionEsri, queryTable, sWildcardManyMatch, sUcaseString, CType(pControl, Engine.Control.TextBox), CType(pControlOperator, Engine.Control.ComboBoxOperator))

                    If pSBFinal.Length > 0 And (pSBCondition.Length > 0) Then
                        pSBFinal.Append(" AND ")
                    End If
                    pSBFinal.Append(pSBCondition)
                    If pSBEsriFinal.Length > 0 And (pSBConditionEsri.Length > 0) Then
                        pSBEsriFinal.Append(" AND ")
                    End If
                    pSBEsriFinal.Append(pSBConditionEsri)

                End If

            ElseIf TypeOf pControl Is Engine.Control.ComboBox.ComboBox Then

                Dim pControlOperator As System.Windows.Forms.Control = Me.GeLinkedControl(parentControl, pControl.Name)
                Me.AddComboBoxCondition(pSBCondition, pSBConditionEsri, queryTable, sWildcardManyMatch, sUcaseString, CType(pControl, Engine.Control.ComboBox.ComboBox), CType(pControlOperator, Engine.Control.ComboBoxOperator))

                If pSBFinal.Length > 0 And (pSBCondition.Length > 0) Then
                    pSBFinal.Append(" AND ")
                End If
                pSBFinal.Append(pSBCondition)
                If pSBEsriFinal.Length > 0 And (pSBConditionEsri.Length > 0) Then
                    pSBEsriFinal.Append(" AND ")
                End If
                pSBEsriFinal.Append(pSBConditionEsri)


            ElseIf TypeOf pControl Is Engine.Control.DateTimePicker Then

                Dim pControlOperator As System.Windows.Forms.Control = Me.GeLinkedControl(parentControl, pControl.Name)
                Me.AddDateCondition(pSBCondition, pSBConditionEsri, queryTable, sWildcardManyMatch, CType(pControl, Engine.Control.DateTimePicker), CType(pControlOperator, Engine.Control.ComboBoxOperator))

                If pSBFinal.Length > 0 And (pSBCondition.Length > 0) Then
                    pSBFinal.Append(" AND ")
                End If
                pSBFinal.Append(pSBCondition)
                If pSBEsriFinal.Length > 0 And (pSBConditionEsri.Length > 0) Then
                    pSBEsriFinal.Append(" AND ")
                End If
                pSBEsriFinal.Append(pSBConditionEsri)


            ElseIf TypeOf pControl Is Engine.Control.GroupBox Or TypeOf pControl Is Engine.Control.Panel Then
                Me.AddContainerCondition(pSBCondition, pSBConditionEsri, queryTable, sWildcardManyMatch, sUcaseString, pControl)

                If pSBFinal.Length > 0 And (pSBCondition.Length > 0) Then
                    pSBFinal.Append(" AND ")
                End If
                pSBFinal.Append(pSBCondition)
                If pSBEsriFinal.Length > 0 And (pSBConditionEsri.Length > 0) Then
                    pSBEsriFinal.Append(" AND ")
                End If
                pSBEsriFinal.Append(pSBConditionEsri)

            End If
        Next
    End Sub

    ''' <summary>
    ''' The binder is found under "Identifier.ControlName", and its first binding class (index 0)
    ''' must carry field info naming a column of queryTable. If any of these is missing, nothing is
    ''' appended. For a string column, the ESRI form wraps the column in sUcaseString and
    ''' upper-cases the value, which makes the match case-insensitive there. With wildcard % and
    ''' function UPPER, the input O'Neil without an operator gives plain "NAME like '%O''Neil%'" and
    ''' ESRI "UPPER(NAME) like '%O''NEIL%'".
    ''' </summary>
    Private Sub AddTextBoxCondition(ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As Engine.Data.ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String, ByVal pControl As Engine.Control.TextBox, ByVal pControlOperator As Engine.Control.ComboBoxOperator)
        ' The flag is set before the binder checks, so a filled text box counts as a criterion
        ' even if it ends up appending nothing.
        Me.m_bCriteriaDefined = True

        Dim pDataRecep As Engine.Binding.IDataReceiver = Engine.Binding.DataReceiverCollection.DataReceiver(String.Concat(Me.Identifier, ".", pControl.Name))
        If pDataRecep Is Nothing Then Exit Sub

        If TypeOf pDataRecep Is Engine.Binding.Control.Binder Then

            Dim m_pBinder As Engine.Binding.Control.Binder = CType(pDataRecep, Engine.Binding.Control.Binder)

            'Retrieve the binding class
            Dim pBClass As Engine.Binding.[Class].[Class] = CType(m_pBinder.BindingClasses(0), Engine.Binding.[Class].[Class])

            If Not pBClass Is Nothing Then

                If TypeOf pBClass.BindingInfo Is Engine.Binding.Info.Field Then

                    Dim pFieldInfo As Engine.Binding.Info.Field = CType(pBClass.BindingInfo, Engine.Binding.Info.Field)

                    Dim pColumn As Engine.Data.IColumn = queryTable.Column(pFieldInfo.BindingPropertyParameter)
                    If Not pColumn Is Nothing Then

                        Dim pValue As String = String.Empty
                        If TypeOf pControl.Text Is String Then
                            ' Single quotes are doubled so the value stays inside its SQL string
                            ' literal.
                            pValue = pControl.Text.Replace("'", "''")
                        Else
                            pValue = pControl.Text
                        End If

                        If pColumn.DataType Is System.Type.GetType("System.String") Then

                            pSB.Append(pFieldInfo.BindingPropertyParameter)
                            pSB.Append(" ")
                            pSBEsri.Append(String.Concat(sUcaseString, "(", pFieldInfo.BindingPropertyParameter, ")"))
                            pSBEsri.Append(" ")
                            If pControlOperator Is Nothing Then
                                pSB.Append("like")
                                pSB.Append(" '" & sWildcardManyMatch & pValue & sWildcardManyMatch & "'")
                                pSBEsri.Append("like")
                                pSBEsri.Append(" '" & sWildcardManyMatch & UCase(pValue) & sWildcardManyMatch & "'")

                            Else
                                pSB.Append(pControlOperator.SelectedItem)
                                pSBEsri.Append(pControlOperator.SelectedItem)
                                ' Only like and not like get wildcards on both sides. Any other
                                ' chosen operator compares against the exact quoted value.
                                Select Case pControlOperator.SelectedItem

                                    Case "like", "not like"
                                        pSB.Append(" '" & sWildcardManyMatch & pValue & sWildcardManyMatch & "'")
                                        pSBEsri.Append(" '" & sWildcardManyMatch & UCase(pValue) & sWildcardManyMatch & "'")
                                    Case Else
                                        pSB.Append(" '" & pValue & "'")
                                        pSBEsri.Append(" '" & UCase(pValue) & "'")
                                End Select
                            End If

                        Else
                            ' A non-string column is never upper-cased, and its operator defaults
                            ' to "=". The operator follows the column and a space, and the literal
                            ' follows the operator directly, for example "QTY =5".
                            pSB.Append(pFieldInfo.BindingPropertyParameter)
                            pSB.Append(" ")
                            pSBEsri.Append(pFieldInfo.BindingPropertyParameter)
                            pSBEsri.Append(" ")
                            If pControlOperator Is Nothing Then
                                pSB.Append("=")
                                pSBEsri.Append("=")
                            Else
                                pSB.Append(pControlOperator.SelectedItem)
                                pSBEsri.Append(pControlOperator.SelectedItem)
                            End If
                            Dim dValue As Decimal
                            Dim sLiteral As String
                            ' Parsing and formatting both use the invariant culture, so "." is
                            ' always the decimal separator whatever the user's locale.
                            ' NumberStyles.Float accepts an exponent: "1e3" becomes 1000, and
                            ' "1.50" stays 1.50. Text that does not parse is appended as a quoted
                            ' string.
                            If Decimal.TryParse(pControl.Text, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then
                                sLiteral = dValue.ToString(CultureInfo.InvariantCulture)
                            Else
                                sLiteral = "'" & pValue & "'"
                            End If
                            pSB.Append(sLiteral)
                            pSBEsri.Append(sLiteral)
                        End If
                    End If

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' A condition is built only from a ComboItem selection whose code is not DBNull, and the flag
    ''' is set only after those checks. The comparison uses SelectedCode, not the displayed text.
    ''' This builder reads the binder's second binding class (index 1), unlike the text and date
    ''' builders.
    ''' </summary>
    Private Sub AddComboBoxCondition(ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As Engine.Data.ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String, ByVal pControl As Engine.Control.ComboBox.ComboBox, ByVal pControlOperator As Engine.Control.ComboBoxOperator)

        If pControl.SelectedItem Is Nothing Then Exit Sub
        If Not TypeOf pControl.SelectedItem Is Engine.Control.ComboBox.ComboItem Then Exit Sub
        If TypeOf pControl.SelectedCode Is DBNull Then Exit Sub

        Me.m_bCriteriaDefined = True

        Dim pComboItem As Engine.Control.ComboBox.ComboItem = CType(pControl.SelectedItem, Engine.Control.ComboBox.ComboItem)

        Dim pDataRecep As Engine.Binding.IDataReceiver = Engine.Binding.DataReceiverCollection.DataReceiver(String.Concat(Me.Identifier, ".", pControl.Name))
        If pDataRecep Is Nothing Then Exit Sub

        If TypeOf pDataRecep Is Engine.Binding.Control.Binder Then

            Dim m_pBinder As Engine.Binding.Control.Binder = CType(pDataRecep, Engine.Binding.Control.Binder)

            'Retrieve the binding class
            Dim pBClass As Engine.Binding.[Class].[Class] = CType(m_pBinder.BindingClasses(1), Engine.Binding.[Class].[Class])
            If Not pBClass Is Nothing Then

                If TypeOf pBClass.BindingInfo Is Engine.Binding.Info.Field Then

                    Dim pFieldInfo As Engine.Binding.Info.Field = CType(pBClass.BindingInfo, Engine.Binding.Info.Field)

                    Dim pColumn As Engine.Data.IColumn = queryTable.Column(pFieldInfo.BindingPropertyParameter)
                    If Not pColumn Is Nothing Then

                        Dim pCode As String = String.Empty
                        ' A string code has its quotes doubled. Any other code is converted to a
                        ' string as it is.
                        If TypeOf pControl.SelectedCode Is String Then
                            pCode = pControl.SelectedCode.Replace("'", "''")
                        Else
                            pCode = pControl.SelectedCode
                        End If

                        ' A string column follows the same like/wildcard and upper-casing rules as
                        ' AddTextBoxCondition. A DateTime column adds no condition at all. Any
                        ' other column gets the code unquoted, so code 7 with no operator gives
                        ' "TYPE =7".
                        If pColumn.DataType Is System.Type.GetType("System.String") Then

                            pSB.Append(pFieldInfo.BindingPropertyParameter)
                            pSB.Append(" ")
                            pSBEsri.Append(String.Concat(sUcaseString, "(", pFieldInfo.BindingPropertyParameter, ")"))
                            pSBEsri.Append(" ")
                            If pControlOperator Is Nothing Then
                                pSB.Append("like")
                                pSB.Append(" '" & sWildcardManyMatch & pCode & sWildcardManyMatch & "'")
                                pSBEsri.Append("like")
                                pSBEsri.Append(" '" & sWildcardManyMatch & UCase(pCode) & sWildcardManyMatch & "'")
                            Else
                                pSB.Append(pControlOperator.SelectedItem)
                                pSBEsri.Append(pControlOperator.SelectedItem)
                                Select Case pControlOperator.SelectedItem

                                    Case "like", "not like"
                                        pSB.Append(" '" & sWildcardManyMatch & pCode & sWildcardManyMatch & "'")
                                        pSBEsri.Append(" '" & sWildcardManyMatch & UCase(pCode) & sWildcardManyMatch & "'")
                                    Case Else
                                        pSB.Append(" '" & pCode & "'")
                                        pSBEsri.Append(" '" & UCase(pCode) & "'")
                                End Select
                            End If

                        ElseIf pColumn.DataType Is System.Type.GetType("System.DateTime") Then

                        Else
                            pSB.Append(pFieldInfo.BindingPropertyParameter)
                            pSB.Append(" ")
                            pSBEsri.Append(pFieldInfo.BindingPropertyParameter)
                            pSBEsri.Append(" ")
                            If pControlOperator Is Nothing Then
                                pSB.Append("=")
                                pSBEsri.Append("=")
                            Else
                                pSB.Append(pControlOperator.SelectedItem)
                                pSBEsri.Append(pControlOperator.SelectedItem)
                            End If
                            pSB.Append(pCode)
                            pSBEsri.Append(pCode)
                        End If

                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Nothing happens unless the picker is checked. The plain filter always gets the "#M/D/Y#"
    ''' form, and the ESRI filter's date syntax depends on the type of workspace that holds the
    ''' table. Month and day are not zero-padded, so month 3 and day 7 give "3/7/" followed by the
    ''' year.
    ''' </summary>
    Private Sub AddDateCondition(ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As Engine.Data.ITable, ByVal sWildcardManyMatch As String, ByVal pControl As Engine.Control.DateTimePicker, ByVal pControlOperator As Engine.Control.ComboBoxOperator)

        If pControl.Checked = False Then Exit Sub
        Me.m_bCriteriaDefined = True

        ' queryTable must be an Engine.ESRI.Data.ITable; this cast runs before the binder lookup.
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset = CType(CType(queryTable, Engine.ESRI.Data.ITable).ESRITable, ESRI.ArcGIS.Geodatabase.IDataset)
        Dim pWorkSpace As ESRI.ArcGIS.Geodatabase.IWorkspace = pDataset.Workspace

        Dim pDataRecep As Engine.Binding.IDataReceiver = Engine.Binding.DataReceiverCollection.DataReceiver(String.Concat(Me.Identifier, ".", pControl.Name))
        If pDataRecep Is Nothing Then Exit Sub

        If TypeOf pDataRecep Is Engine.Binding.Control.Binder Then

            Dim m_pBinder As Engine.Binding.Control.Binder = CType(pDataRecep, Engine.Binding.Control.Binder)

            'Retrieve the binding class
            Dim pBClass As Engine.Binding.[Class].[Class] = CType(m_pBinder.BindingClasses(0), Engine.Binding.[Class].[Class])
            If Not pBClass Is Nothing Then

                If TypeOf pBClass.BindingInfo Is Engine.Binding.Info.Field Then

                    Dim pFieldInfo As Engine.Binding.Info.Field = CType(pBClass.BindingInfo, Engine.Binding.Info.Field)

                    Dim pColumn As Engine.Data.IColumn = queryTable.Column(pFieldInfo.BindingPropertyParameter)
                    If Not pColumn Is Nothing Then

                        If pColumn.DataType Is System.Type.GetType("System.DateTime") Then

                            Dim dtDate As DateTime = New DateTime
                            dtDate = pControl.Value
                            Dim pValue As String = dtDate.Month & "/" & dtDate.Day & "/" & dtDate.Year
                            Dim oOperator As Object = "="
                            If Not pControlOperator Is Nothing Then oOperator = pControlOperator.SelectedItem

                            ' A local .gdb workspace gets "FIELD = date 'Y-M-D'". Other local
                            ' database paths get "FIELD=#M/D/Y#". File-system and remote
                            ' workspaces get "FIELD=date'Y-M-D'". For any other workspace type,
                            ' nothing is appended to the ESRI builder while the plain builder
                            ' still gets its condition.
                            Select Case pWorkSpace.Type

                                Case esriWorkspaceType.esriLocalDatabaseWorkspace
                                    ' The .gdb path suffix marks an ESRI file geodatabase.
                                    If pWorkSpace.PathName.EndsWith(".gdb") Then
                                        pSBEsri.Append(pFieldInfo.BindingPropertyParameter)
                                        pSBEsri.Append(" ")
                                        pSBEsri.Append(oOperator)
                                        pSBEsri.Append(" date '" & dtDate.Year & "-" & dtDate.Month & "-" & dtDate.Day & "'")
                                    Else
                                        pSBEsri.Append(pFieldInfo.BindingPropertyParameter)
                                        pSBEsri.Append(oOperator)
                                        pSBEsri.Append(" #" & pValue & "#")
                                    End If

                                ' A file system workspace takes the same date 'Y-M-D' literal as a
                                ' remote database.
                                Case esriWorkspaceType.esriFileSystemWorkspace, esriWorkspaceType.esriRemoteDatabaseWorkspace
                                    pSBEsri.Append(pFieldInfo.BindingPropertyParameter)
                                    pSBEsri.Append(oOperator)
                                    pSBEsri.Append("date'" & dtDate.Year & "-" & dtDate.Month & "-" & dtDate.Day & "'")

                            End Select

                            ' The plain filter ignores the workspace type and always uses the
                            ' #M/D/Y# literal.
                            pSB.Append(pFieldInfo.BindingPropertyParameter)
                            pSB.Append(oOperator)
                            pSB.Append(" #" & pValue & "#")
                        End If
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the container's first binding class is a RequestRow whose RowRequest is a
    ''' RelationInterpretor. The relation name and direction are read from its attributes, and the
    ''' container's children are turned into a query on the related table. Only the first column
    ''' pair of the relation links the two tables.
    ''' </summary>
    Private Sub AddContainerCondition(ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As Engine.Data.ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String, ByVal pControl As System.Windows.Forms.Control)

        Dim pDataRecep As Engine.Binding.IDataReceiver = Engine.Binding.DataReceiverCollection.DataReceiver(String.Concat(Me.Identifier, ".", pControl.Name))
        If pDataRecep Is Nothing Then Exit Sub

        If TypeOf pDataRecep Is Engine.Binding.Control.Binder Then

            Dim m_pBinder As Engine.Binding.Control.Binder = CType(pDataRecep, Engine.Binding.Control.Binder)

            'Retrieve the binding class
            Dim pBClass As Engine.Binding.[Class].[Class] = CType(m_pBinder.BindingClasses(0), Engine.Binding.[Class].[Class])

            If Not pBClass Is Nothing Then

                If TypeOf pBClass Is Engine.Binding.[Class].RequestRow Then

                    Dim pRequestRowBClass As Engine.Binding.[Class].RequestRow = CType(pBClass, Engine.Binding.[Class].RequestRow)

                    If Not pRequestRowBClass Is Nothing Then

                        'La requete est basé sur une requete de relation inter-table
                        If TypeOf pRequestRowBClass.RowRequest Is Engine.Tool.RelationInterpretor Then

                            Dim pRelationInterpretor As Engine.Tool.RelationInterpretor = CType(pRequestRowBClass.RowRequest, Engine.Tool.RelationInterpretor)

                            Dim sNameRelationship As String = pRelationInterpretor.Attribute("relation_name")
                            Dim sDirection As String = pRelationInterpretor.Attribute("direction")

                            Dim preltionship As System.Data.DataRelation
                            Dim pWantedTable As Engine.Data.ITable
                            Dim sCurrentTableColumn As String
                            Dim sWantedTableColumn As String

                            ' Any direction other than "child", including an empty one, is treated
                            ' as following a parent relation.
                            If sDirection = "child" Then
                                ' queryTable is used as a System.Data.DataTable here, and the
                                ' relation is found by name among its child relations. In the
                                ' parent branch below, it is found among its parent relations.
                                preltionship = CType(queryTable, System.Data.DataTable).ChildRelations(sNameRelationship)
                                pWantedTable = CType(preltionship.ChildTable, Engine.Data.ITable)
                                sCurrentTableColumn = preltionship.ParentColumns(0).ColumnName
                                sWantedTableColumn = preltionship.ChildColumns(0).ColumnName
                            Else
                                preltionship = CType(queryTable, System.Data.DataTable).ParentRelations(sNameRelationship)
                                pWantedTable = CType(preltionship.ParentTable, Engine.Data.ITable)
                                sCurrentTableColumn = preltionship.ChildColumns(0).ColumnName
                                sWantedTableColumn = preltionship.ParentColumns(0).ColumnName
                            End If

                            Dim pSBContainerQuery As StringBuilder = New StringBuilder
                            Dim pSBContainerEsriQuery As StringBuilder = New StringBuilder

                            ' The children are resolved against the related table, so their bound
                            ' columns must exist there. A nested container can follow a further
                            ' relation from that table.
                            Me.BuildQuery(pSBContainerQuery, pSBContainerEsriQuery, pControl, pWantedTable, sWildcardManyMatch, sUcaseString)

                            ' Only the plain builder decides whether a subquery runs, so an empty
                            ' ESRI text does not stop it.
                            If pSBContainerQuery.Length > 0 Then

                                ' The child controls become a filter on the related table, which
                                ' runs at once. The matching rows' key values become an IN list on
                                ' the current table. When nothing matches, a clause that no row
                                ' meets is added.
                                Dim pRows() As Engine.Data.IRow = pWantedTable.SelectOracle(pSBContainerQuery.ToString, pSBContainerEsriQuery.ToString, "", -1)

                                ' Each matching row gives its key value to the list. For example,
                                ' keys 4 and 9 give "PARENT_ID in (4,9)", and string keys are
                                ' quoted with their quotes doubled. The trailing comma is removed
                                ' after the loop.
                                If Not pRows Is Nothing AndAlso pRows.Length > 0 Then

                                    Dim pSBClauseIn As StringBuilder = New StringBuilder
                                    pSBClauseIn.Append(sCurrentTableColumn)
                                    pSBClauseIn.Append(" in (")

                                    Dim pRow As Engine.Data.IRow
                                    For Each pRow In pRows
                                        If TypeOf pRow(sWantedTableColumn) Is String Then
                                            pSBClauseIn.Append("'" & CStr(pRow(sWantedTableColumn)).Replace("'", "''") & "'")
                                        Else
                                            pSBClauseIn.Append(pRow(sWantedTableColumn))
                                        End If
                                        pSBClauseIn.Append(",")
                                    Next
                                    pSBClauseIn.Remove(pSBClauseIn.Length - 1, 1)
                                    pSBClauseIn.Append(")")

                                    ' The same IN clause goes to both builders, without
                                    ' upper-casing.
                                    pSB.Append(pSBClauseIn)
                                    pSBEsri.Append(pSBClauseIn)
                                Else
                                    pSB.Append(sCurrentTableColumn & " is null and " & sCurrentTableColumn & " is not null")
                                    pSBEsri.Append(sCurrentTableColumn & " is null and " & sCurrentTableColumn & " is not null")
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
