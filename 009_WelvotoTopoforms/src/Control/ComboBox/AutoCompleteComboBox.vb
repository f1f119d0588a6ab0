' Extends the project's combo box with a typed-text suggestion list: a separate ListBox that is
' placed just under the box and filled as the user types. On each focused text change, the item
' strings come from the property selector, are kept by the filter rule, sorted by the order rule
' and copied into that list. While the list is visible, the arrow, Enter and Escape keys drive it
' instead of the combo box or the form. A change of selection unbinds and rebinds dependent data
' through SendDataUnbind and SendDataBind. Fill loads items from the filler manager.
Imports System.Text.RegularExpressions
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Tool
Imports Welvoto.Topoforms.Engine.Data
Imports System.Linq.Expressions
Imports Welvoto.Topoforms.Engine.Control.ComboBox

Namespace Control.ComboBox

<ToolboxBitmap(GetType(System.Windows.Forms.ComboBox))> _
Public Class AutoCompleteComboBox
	Inherits Welvoto.Topoforms.Engine.Control.ComboBox.ComboBox
    Private ReadOnly _suggLb As New ListBox()
    Private _suggBindingList As ListBox.ObjectCollection
    Private _propertySelector As Expression(Of Func(Of System.Windows.Forms.ComboBox.ObjectCollection, IEnumerable(Of String)))
    Private _propertySelectorCompiled As Func(Of System.Windows.Forms.ComboBox.ObjectCollection, IEnumerable(Of String))
    Private _filterRule As Expression(Of Func(Of String, String, Boolean))
    Private _filterRuleCompiled As Func(Of String, Boolean)
    Private _suggestListOrderRule As Expression(Of Func(Of String, String))
    Private _suggestListOrderRuleCompiled As Func(Of String, String)
	''' <summary>
	''' Keys claimed by ProcessCmdKey while the suggestion list is visible.
	''' </summary>
	Private Shared ReadOnly KeysToHandle As Keys() = New Keys() {Keys.Down, Keys.Up, Keys.Enter, Keys.Escape}

	Public Sub New()
		MyBase.New()
		'set owner draw fixed to draw disabled state as well.
		MyBase.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed

        m_pAttributes = New Hashtable

        ' create hashtable
        m_pItemCodes = New Hashtable

        ' Default filter is a case-insensitive substring test against the trimmed text; typing
        ' "par" keeps both "Paris" and "Sparta".
        _filterRuleCompiled = Function(s) s.ToLower().Contains(Text.Trim().ToLower())
        _suggestListOrderRuleCompiled = Function(s) s
        ' Default selector requires every item to be a ComboItem, because Cast throws on any other
        ' type.
        _propertySelectorCompiled = Function(collection) collection.Cast(Of ComboItem)().Select(Function(p) p.ToString())
        _suggBindingList = New ListBox.ObjectCollection(_suggLb)
        _suggLb.Items.AddRange(_suggBindingList)
        _suggLb.Visible = False
        ' The setters ignore Nothing, so these two lines keep the default rules set above.
        FilterRule = Nothing
        MyBase.FormattingEnabled = True
        SuggestBoxHeight = DropDownHeight
        SuggestListOrderRule = Nothing
        AddHandler _suggLb.Click, AddressOf SuggLbOnClick
        AddHandler Me.ParentChanged, AddressOf OnParentChanged1
    End Sub

	' Méthode OnEnter
	Protected Overrides Sub OnEnter(ByVal e As EventArgs)
		' Enter and Escape must reach the suggestion list instead of the form's buttons; OnLeave
		' restores them. The control must be on a form. With autocompletion the base keeps them.
		MyBase.OnEnter(e)
		If AutoCompleteMode <> System.Windows.Forms.AutoCompleteMode.None Then Return
		m_pAcceptButton = Me.FindForm.AcceptButton
		m_pCancelButton = Me.FindForm.CancelButton
		Me.FindForm.AcceptButton = Nothing
		Me.FindForm.CancelButton = Nothing
	End Sub

	' Méthode OnLeave
	Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
		' Puts back the buttons saved by OnEnter.
		Me.FindForm.AcceptButton = CType(m_pAcceptButton, System.Windows.Forms.IButtonControl)
		Me.FindForm.CancelButton = CType(m_pCancelButton, System.Windows.Forms.IButtonControl)
		MyBase.OnLeave(e)
	End Sub

#Region "Comboitems"

	' Inhérité
	Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
		' Disabled switches to DropDownList so the owner-drawn fixed mode paints the disabled
		' state.
		If Me.Enabled = False Then
            MyBase.DropDownStyle = ComboBoxStyle.DropDownList
		Else
            MyBase.DropDownStyle = ComboBoxStyle.DropDown
		End If

		MyBase.OnEnabledChanged(e)
	End Sub

	' Inhérité
	Protected Overrides Sub OnValidated(ByVal e As System.EventArgs)
		MyBase.OnValidated(e)

		If Not AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.None Then
			' if the text is changed and an item is not selected, clear the text and select the last selected item
			If Me.SelectedItem Is Nothing AndAlso m_lastSelectedItem IsNot Nothing Then

                ' The text is cleared first so the typed string does not remain next to the
                ' restored item.
                MyBase.Text = ""
				MyBase.SelectedItem = m_lastSelectedItem

			End If
		End If
	End Sub

    ' Inhérité
    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        ' Re-entrancy guard while the selection is being changed elsewhere.
        If m_bSelectedChanging Then Return
        Dim oldStatus As App.enumFormStatus = App.CurrentFormStatus
        Try

            ' For a subtype combo, the form status is IsChangingSubType for the base handler and
            ' the rebinding; Finally restores it even when they throw.
            If m_pAttributes("is_subtype") = True And oldStatus = App.enumFormStatus.Other Then
                App.CurrentFormStatus = App.enumFormStatus.IsChangingSubType
            End If

            MyBase.OnSelectedIndexChanged(e)

            ' Rebinds only when the index really moves to a different valid entry; picking index 2
            ' twice rebinds once, since m_previousSelectedItem then already holds 2.
            If Me.Items.Count > 0 And (Not m_previousSelectedItem = MyBase.SelectedIndex) AndAlso (Not MyBase.SelectedIndex = -1) Then

                If TypeOf Me.SelectedItem Is Engine.Control.ComboBox.IComboItem Then
                    m_lastSelectedItem = DirectCast(Me.SelectedItem, Engine.Control.ComboBox.IComboItem)
                End If
                m_previousSelectedItem = MyBase.SelectedIndex
                SendDataUnbind()
                SendDataBind()
            ElseIf MyBase.SelectedIndex = -1 And m_pAttributes("send_main_row") = False Then
                SendDataUnbind()
                SendDataBind()
            End If

        Catch exc As Exception
            Throw exc
        Finally
            App.CurrentFormStatus = oldStatus
        End Try
    End Sub

#End Region

	' Inhérité
	Protected Overrides Sub OnPreviewKeyDown(ByVal e As PreviewKeyDownEventArgs)
		If Not _suggLb.Visible Then
			MyBase.OnPreviewKeyDown(e)
			Return
		End If
		Select Case e.KeyCode
			Case Keys.Down
				' Moves stay within 0 and Count - 1, so the highlight stops at both ends instead
				' of wrapping.
				If _suggLb.SelectedIndex < _suggBindingList.Count - 1 Then
					_suggLb.SelectedIndex += 1
				End If
			Case Keys.Up
				If _suggLb.SelectedIndex > 0 Then
					_suggLb.SelectedIndex -= 1
				End If
			Case Keys.Enter
				' Enter takes the highlighted suggestion's text and selects all of it so that
				' further typing replaces it.
				Text = _suggLb.Text
				Me.Select(0, Text.Length)
				_suggLb.Visible = False
			Case Keys.Escape
				HideSuggBox()
			Case Else
				MyBase.OnPreviewKeyDown(e)
		End Select
	End Sub

	' Inhérité
	Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
		' Returning True keeps the form and the base combo box from acting on these keys while the
		' list is open; OnPreviewKeyDown handles them.
		If _suggLb.Visible AndAlso KeysToHandle.Contains(keyData) Then
			Return True
		End If
		Return MyBase.ProcessCmdKey(msg, keyData)
	End Function

#Region "Fill combobox"

	' Inhérité
	Protected Overrides Sub Fill()
		If Not m_pFillerManager Is Nothing Then
			Dim pRows As IRow()

			' With no rows, the filler is queried with Nothing; otherwise only the first row is
			' passed.
			If m_pRows Is Nothing OrElse m_pRows.Length = 0 Then
				pRows = CType(m_pFillerManager, IRowRequest).GetRows(Nothing)
			Else
				pRows = CType(m_pFillerManager, IRowRequest).GetRows(m_pRows(0))
			End If

			' DropDown keeps the text editable so suggestions can be typed.
			MyBase.DropDownStyle = ComboBoxStyle.DropDown

			Dim pRow As IRow
			' An AppException stops the loop: rows already added stay, and the error is only
			' logged. Other exceptions propagate.
			Try
				For Each pRow In pRows
					AddItem(pRow)
				Next pRow
			Catch ex As AppException
				App.Trace(ex, App.logSeverity.[Error])
			End Try
		End If
	End Sub

#End Region

#Region "Filter suggestion box"

    Public Property SuggestBoxHeight() As Integer
        Get
            Return _suggLb.Height
        End Get
        Set(ByVal value As Integer)
            ' Zero or negative heights are ignored.
            If value > 0 Then
                _suggLb.Height = value
            End If
        End Set
    End Property

    Public Property PropertySelector() As Expression(Of Func(Of System.Windows.Forms.ComboBox.ObjectCollection, IEnumerable(Of String)))
        Get
            Return _propertySelector
        End Get
        Set(ByVal value As Expression(Of Func(Of System.Windows.Forms.ComboBox.ObjectCollection, IEnumerable(Of String))))
            ' Nothing is ignored; the expression is compiled once here and the compiled form is
            ' used on each keystroke.
            If value Is Nothing Then Return
            _propertySelector = value
            _propertySelectorCompiled = value.Compile()
        End Set
    End Property

    ''' <summary>
    ''' filter rule is a generic string match pre-condition to query source obtained from PropertySelector
    ''' </summary>
    Public Property FilterRule() As Expression(Of Func(Of String, String, Boolean))
        Get
            Return _filterRule
        End Get
        Set(ByVal value As Expression(Of Func(Of String, String, Boolean)))
            If value Is Nothing Then Return
            _filterRule = value
            ' The second argument is read from Me.Text at each call, so the rule always sees the
            ' current, untrimmed text.
            _filterRuleCompiled = Function(item) value.Compile()(item, Me.Text)
        End Set
    End Property

    ''' <summary>
    ''' Key selector for OrderBy; the default identity key sorts suggestions by the default string
    ''' comparer.
    ''' </summary>
    Public Property SuggestListOrderRule() As Expression(Of Func(Of String, String))
        Get
            Return _suggestListOrderRule
        End Get
        Set(ByVal value As Expression(Of Func(Of String, String)))
            If value Is Nothing Then Return
            _suggestListOrderRule = value
            _suggestListOrderRuleCompiled = value.Compile()
        End Set
    End Property

    ' Inhérité
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)

        If Not Focused Then
            ' this happens when text is assigned programmatically
            Return
        End If

        ' if nothing in suggestion box matches entered string exactly, check whether drop-down is visible and hide it if needed  
        _suggBindingList.Clear()
        ' Rebuilds the matches from scratch on every keystroke.
        _propertySelectorCompiled(Items).
            Where(_filterRuleCompiled).
            OrderBy(_suggestListOrderRuleCompiled).
            ToList().ForEach(AddressOf _suggBindingList.Add)
        _suggLb.Items.Clear()
        _suggLb.Items.AddRange(_suggBindingList)
        ' One match as long as the trimmed text means, with the default filter, an exact
        ' case-insensitive match. Typing "paris" with only "Paris" matching sets the text to
        ' "Paris", selects it and hides the list.
        If _suggBindingList.Count() = 1 AndAlso _suggBindingList(0).Length = Text.Trim().Length Then
            Text = CType(_suggBindingList(0), String)
            Me.Select(0, Text.Length)
            _suggLb.Visible = False
        ElseIf _suggBindingList.Count > 0 Then
            _suggLb.Visible = True
            _suggLb.BringToFront()
        Else
            HideSuggBox()
        End If
    End Sub

    Protected Sub OnParentChanged1(ByVal sender As Object, ByVal e As System.EventArgs)
        If Parent Is Nothing Then Return
        ' Added to the grandparent (the parent when that is the form itself) at z-index 0 so the
        ' list can draw over sibling controls. It overlaps the box by 3 pixels and is never
        ' narrower than it.
        Dim pHost As System.Windows.Forms.Control = If(Parent.Parent, Parent)
        pHost.Controls.Add(_suggLb)
        pHost.Controls.SetChildIndex(_suggLb, 0)
        _suggLb.Top = Top + Height - 3
        _suggLb.Left = Left
        _suggLb.Width = IIf(DropDownWidth > Width, DropDownWidth, Width)
        _suggLb.Font = Font
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        MyBase.OnLocationChanged(e)
        ' Keeps the list attached below the box as the box moves.
        _suggLb.Top = Top + Height - 3
        _suggLb.Left = Left
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        MyBase.OnSizeChanged(e)
        _suggLb.Width = IIf(DropDownWidth > Width, DropDownWidth, Width)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        ' Clicking the list moves focus to it, so it is not hidden then; otherwise the click would
        ' find it gone.
        If Not _suggLb.Focused Then
            HideSuggBox()
        End If
        MyBase.OnLostFocus(e)
    End Sub

    Private Sub SuggLbOnClick(ByVal sender As Object, ByVal eventArgs As EventArgs)
        ' Text is set while the list still holds focus, so OnTextChanged returns early and does
        ' not refilter.
        Text = _suggLb.Text
        Focus()
    End Sub

	Private Sub HideSuggBox()
        _suggLb.Visible = False
	End Sub

	Protected Overrides Sub OnDropDown(ByVal e As System.EventArgs)
		' The suggestion list is hidden so it does not cover the native drop-down.
		HideSuggBox()

		MyBase.OnDropDown(e)
	End Sub

#End Region

End Class
End Namespace
