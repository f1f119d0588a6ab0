' Binds one row value to one property of a bound object, usually a Windows Forms control, in both
' directions. BindData keeps the first row and subscribes to that row's update event and, when
' configured, its delete event. By reflection it also subscribes to the object's configured change
' event and to its EnabledChanged and ReadOnlyChanged events; UnbindData and Destroy remove those
' subscriptions. Row changes go through OnRowUpdate, which reads the value from the parent binding
' class and writes it into the object, while object changes go through OnBindUpdate, which writes
' the object's value back into the row. The parent given to Create serves as the binding class,
' and its binding info supplies the property name and change event that both directions depend on.
Namespace Type

    ''' <summary>
    ''' Acts as a receiver for a single row, and the row actions (update, undo, add, copy, delete,
    ''' refresh, locate, selection, related) are empty here.
    ''' </summary>
    Public Class [Object]
        Implements IObject

        ' binding object
        Protected m_pParent As Engine.IObject
        Protected m_pXmlElement As Xml.XmlElement   'found in xml file loaded when app starts
        Protected m_pAttributes As Hashtable        'attributes (can be replaced from Parent: obj in tabobj, tab in tabpage)
        ''' <summary>
        ''' The one bound row: it is replaced on each non-empty BindData and set to Nothing by
        ''' UnbindData.
        ''' </summary>
        Protected m_pRow As Data.IRow

        ' binded object/event
        Protected m_pBindingObject As Object
        ''' <summary>
        ''' These three delegates are the handlers attached by reflection, kept so that
        ''' RemoveChangeEvent can detach the same instances; Nothing means no handler is attached.
        ''' </summary>
        Private m_pBindingEventDelegate As [Delegate]
        Private m_pBindingEventEnabled As [Delegate]
        Private m_pBindingEventReadOnly As [Delegate]
        ''' <summary>
        ''' Public method of the bound object, named by the on_delete_method_name attribute and run
        ''' with no arguments when the row raises its delete event.
        ''' </summary>
        Private m_pDeleteMethodInfo As System.Reflection.MethodInfo

        ''' <summary>
        ''' Only the object is known here; the parent and XML element arrive later through Create.
        ''' </summary>
        Public Sub New(ByVal pBindingObject As Object)
            m_pBindingObject = pBindingObject
            m_pAttributes = New Hashtable()
        End Sub

        Public Overridable Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement

        End Sub

        Public Overridable Sub Destroy() Implements IObject.Destroy
            ' remove event
            UnbindData(New Data.IRow() {m_pRow}, Binding.transactionAction.None)
            m_pBindingObject = Nothing
        End Sub

        Public Overridable ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                ' Lookup order is the identifier attribute, then name, then the XML element's tag
                ' name.
                If m_pAttributes.Contains("identifier") Then
                    Return CType(m_pAttributes("identifier"), String)
                ElseIf m_pAttributes.Contains("name") Then ' For compability reason ! (...DON'T DO ... and use identifier in xml)
                    Return CType(m_pAttributes("name"), String)
                Else
                    Return m_pXmlElement.Name
                End If

            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                ' A missing key or any failed lookup, such as a Nothing Name, gives back the
                ' default instead of an exception.
                Try
                    If m_pAttributes.Contains(Name) = False Then
                        Return [default]
                    Else
                        Return m_pAttributes(Name)
                    End If
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        Public ReadOnly Property Workspace() As Data.IWorkspace Implements IObject.Workspace
            Get
                ' Nothing before Create or when the parent is not a data object.
                If m_pParent Is Nothing OrElse TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject = False Then Return Nothing
                Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property


        Public Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Binding.IDataReceiver.BindData

            'added check to see if the array is empty or nothing, in that case call the on update event and return
            If pRows Is Nothing OrElse pRows.Length = 0 Then
                ' OnRowUpdate ignores its sender and reads from m_pRow, so an empty or missing
                ' array re-pushes the value of the row still bound, which keeps its handlers.
                OnRowUpdate(Nothing, New System.EventArgs)
                Return Nothing
            End If

            ' Detaching from the previous row first means one receiver never listens to two rows;
            ' m_pRow must then be set before AddChangeEvent, which reads it.
            UnbindData(New Data.IRow() {m_pRow}, Binding.transactionAction.None)
            m_pRow = pRows(0)

            ' add change event
            AddChangeEvent()

            ' keep dirty state
            Dim bIsDirty As Boolean = m_pRow.Dirty
            ' Pushing the value into the object can raise the object's change event, whose
            ' OnBindUpdate writes back into the row and may set Dirty; for rows not in Added state
            ' the Finally block puts the saved flag back so a plain bind does not mark the row
            ' changed.
            Try
                ' update
                OnRowUpdate(m_pRow, New System.EventArgs)

                ' With a Nothing sender, OnBindUpdate skips its equality test and writes the
                ' object's current value into the row with autoUpdate False.
                If Not m_pRow Is Nothing AndAlso TypeOf m_pRow Is System.Data.DataRow AndAlso DirectCast(m_pRow, System.Data.DataRow).RowState = System.Data.DataRowState.Added Then
                    'we are binding a newly GetNewRow(), let's pretend a change was made
                    'the call of OnBindUpdate(Nothing, Nothing) makes the control write its value into the Row
                    OnBindUpdate(Nothing, Nothing)
                    Trace.WriteLine("**OnBindUpdate** occured")
                End If
            Finally
                ' Rows in Added state keep whatever Dirty state the write-back left.
                If Not m_pRow Is Nothing AndAlso TypeOf m_pRow Is System.Data.DataRow AndAlso DirectCast(m_pRow, System.Data.DataRow).RowState <> System.Data.DataRowState.Added Then
                    m_pRow.Dirty = bIsDirty
                End If
            End Try

            Return Nothing
        End Function

        Public Function BindNewData(ByVal pRows() As Data.IRow) As Object Implements Binding.IDataReceiver.BindNewData

            ' New rows take the same path; BindData's Added-state branch handles writing the
            ' object's value into them.
            Return BindData(pRows)
        End Function

        ''' <summary>
        ''' Both arguments are ignored; the method always detaches from the row held in m_pRow.
        ''' </summary>
        Public Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As Welvoto.Topoforms.Engine.Binding.transactionAction) Implements Binding.IDataReceiver.UnbindData
            ' remove event
            RemoveChangeEvent()
            ' Cleared only after RemoveChangeEvent, which needs the old row to remove the row
            ' handlers.
            m_pRow = Nothing
        End Sub
        Public Sub UpdateRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.UpdateRow
        End Sub
        Public Sub UndoRow() Implements Binding.IDataReceiver.UndoRow
        End Sub
        Public Sub AddRow() Implements Binding.IDataReceiver.AddRow
        End Sub
        Public Sub CopyRow(ByVal pRowToCopy As Data.IRow) Implements Binding.IDataReceiver.CopyRow
        End Sub
        Public Sub DeleteRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.DeleteRow
        End Sub
        Public Sub RefreshRow() Implements Binding.IDataReceiver.RefreshRow
        End Sub

        ''' <summary>
        ''' Forwards to the binding info with the bound row and object put first, for example params
        ''' {a, b} become {row, object, a, b}.
        ''' </summary>
        Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Binding.IDataReceiver.GetInfoRow

            'redirect call to binding info
            'write row in first position of array
            Dim paramsArray(1) As Object
            paramsArray(0) = m_pRow
            paramsArray(1) = m_pBindingObject

            ' The caller's own parameters follow them.
            If params IsNot Nothing Then
                ' An upper bound of Length + 1 gives Length + 2 slots: the two fixed ones, then
                ' the caller's values copied from index 2.
                ReDim Preserve paramsArray(params.Length + 1)
                params.CopyTo(paramsArray, 2)
            End If
            Return CType(Me.BindingInfo, Binding.Info.IObject).GetInfoRow(name, propagate, paramsArray)

        End Function
        Public Sub Locate() Implements Binding.IDataReceiver.Locate
        End Sub
        Public Sub AddToSelection() Implements Binding.IDataReceiver.AddToSelection
        End Sub
        Public Sub SetRelated(ByVal relatedRow As Data.IRow) Implements Binding.IDataReceiver.SetRelated
        End Sub
        Public Function GetBindedRows() As Data.IRow() Implements Binding.IDataReceiver.GetBindedRows
            Return Nothing
        End Function

        ''' <summary>
        ''' Always reads False, and assigned values are discarded.
        ''' </summary>
        Public Property AlwaysDisabled() As Boolean Implements IObject.AlwaysDisabled
            Get
                Return False
            End Get
            Set(ByVal Value As Boolean)
            End Set
        End Property

        ' change shared value
        Protected Overridable Sub OnRowUpdate(ByVal sender As Object, ByVal e As System.EventArgs)
            ' binding object handler
            If Me.BindingInfo.ItemPropertyName = String.Empty Then Exit Sub

            ' get binding value
            Dim objBinding As Object = Nothing
            ' Reads the row value through the parent's default BindingValue property; an
            ' AppException is logged and replaced by BindingNullValue, so the object still
            ' receives a value.
            Try
                objBinding = Me.BindingClass(m_pRow, True)
            Catch mExcept As API.AppException
                App.Trace(mExcept, App.logSeverity.Error)
                objBinding = Me.BindingClass.BindingNullValue
            End Try

            ' exception for enabled attribute

            If Me.BindingInfo.ItemPropertyName = "ReadOnly" Then
                ' The row value is inverted before it reaches ReadOnly: True in the row gives
                ' ReadOnly = False.
                Dim readOnlyValue As Boolean = CBool(objBinding)

                objBinding = Not (readOnlyValue)
            End If

            ' DBNull is turned into False so that a Checked property shows unchecked.
            If Me.BindingInfo.ItemPropertyName = "Checked" And TypeOf objBinding Is DBNull Then
                objBinding = False
            End If

            ' set binding value
            Try
                ' The current object value feeds the equality test, so an unchanged value is not
                ' assigned again and does not raise the object's change event.
                Dim objValue As Object = Me.BindingClass.ItemValue(m_pBindingObject)
                ' Visible is assigned even when equal, except on TabPage objects, which go through
                ' the equality test like any other property.
                If Me.BindingInfo.ItemPropertyName = "Visible" And TypeOf (m_pBindingObject) IsNot TabPage Then
                    ' Visible loop on change can freeze app
                    Me.BindingClass.ItemValue(m_pBindingObject) = objBinding
                Else

                    If Not API.Data.IsEqual(objBinding, objValue) = True Then
                        Me.BindingClass.ItemValue(m_pBindingObject) = objBinding

                    End If

                End If

            Catch mExcept As API.AppException
                App.Trace(mExcept, App.logSeverity.Error)
            End Try

            ' change event

            If Me.BindingInfo.ItemPropertyName = "ReadOnly" Then OnReadOnlyChange(m_pBindingObject, e)
            ' The colour handlers also run from here, not only from the EnabledChanged and
            ' ReadOnlyChanged events, so colours follow the value even when the assignment was
            ' skipped as equal.
            If Me.BindingInfo.ItemPropertyName = "Enabled" Then OnEnabledChange(m_pBindingObject, e)

        End Sub

        Protected Overridable Sub OnRowDelete(ByVal sender As Object, ByVal e As System.EventArgs)
            ' Does nothing unless AddChangeEvent found the on_delete method.
            If m_pBindingObject IsNot Nothing AndAlso m_pDeleteMethodInfo IsNot Nothing Then
                m_pDeleteMethodInfo.Invoke(Me.m_pBindingObject, New Object() {})

            End If
        End Sub

        ' change row value
        Protected Overridable Sub OnBindUpdate(ByVal sender As Object, ByVal e As System.EventArgs)
            ' binding object handler
            If Me.BindingInfo.ItemPropertyName = String.Empty OrElse
                Me.BindingInfo.ItemPropertyChangeEvent = String.Empty Then Exit Sub

            ' For a real sender the row is written only when the values differ, with autoUpdate
            ' True. A Nothing sender, as from BindData, always writes, with autoUpdate False.
            ' CurrentDataChangedState is raised only for a real difference: row 5 and control 5
            ' reached through BindData get written, yet the flag stays unset.
            Try

                Dim objBinding As Object = Me.BindingClass(m_pRow, True)
                ' get binding view value
                Dim objValue As Object = Me.BindingClass.ItemValue(m_pBindingObject)

                ' set binding value
                If Not API.Data.IsEqual(objBinding, objValue) Or sender Is Nothing Then
                    Me.BindingClass(m_pRow, Not (sender Is Nothing)) = objValue

                    ' check
                    If API.Data.IsEqual(objBinding, objValue) = False Then
                        ' set
                        App.CurrentDataChangedState = True
                    End If
                End If


            Catch mExcept As API.AppException
                App.Trace(mExcept, App.logSeverity.Error)
            End Try


        End Sub

        ' change enabled value
        Protected Overridable Sub OnEnabledChange(ByVal sender As Object, ByVal e As System.EventArgs)
            If Not TypeOf (sender) Is System.Windows.Forms.Control Then Exit Sub
            Dim ctl As System.Windows.Forms.Control = DirectCast(sender, System.Windows.Forms.Control)

            ' checkbox or button or disabled label
            If TypeOf ctl Is Button Or TypeOf ctl Is Label Or TypeOf ctl Is CheckBox Then
            ElseIf TypeOf (ctl) Is Button Then
                'do nothing

                'combobox, textbox
            Else
                ' Buttons, labels and check boxes keep their colour; any other control gets the
                ' app's disabled or enabled back colour from its current Enabled state.
                If Not ctl.Enabled Then
                    ctl.BackColor = App.BackDisabledColor
                Else
                    ctl.BackColor = App.BackEnabledColor
                End If
            End If
        End Sub

        ' change readonly value
        Protected Overridable Sub OnReadOnlyChange(ByVal sender As Object, ByVal e As System.EventArgs)
            If Not TypeOf (sender) Is System.Windows.Forms.Control Then Exit Sub
            Dim ctl As System.Windows.Forms.Control = DirectCast(sender, System.Windows.Forms.Control)

            ' Only text boxes react, and their back colour follows the ReadOnly flag.
            If TypeOf ctl Is TextBoxBase Then
                Dim tbx As TextBoxBase = DirectCast(ctl, TextBoxBase)
                If tbx.ReadOnly Then
                    tbx.BackColor = App.BackDisabledColor
                Else
                    tbx.BackColor = App.BackEnabledColor
                End If
            End If
        End Sub

        ' return current binding class
        Protected ReadOnly Property BindingClass() As [Class].IClass
            Get
                ' A Nothing parent gives Nothing; a parent that is not an IClass raises
                ' InvalidCastException.
                Return CType(m_pParent, [Class].IClass)
            End Get
        End Property

        ' get binding item info
        Protected ReadOnly Property BindingInfo() As Binding.Info.IField
            Get
                ' Any failure, including a missing parent or an info that is not an IField, gives
                ' Nothing, which AddChangeEvent and RemoveChangeEvent test for.
                Try
                    Return CType(Me.BindingClass.BindingInfo, Info.IField)
                Catch
                    Return Nothing
                End Try
            End Get
        End Property

        ' add event for control change
        Private Sub AddChangeEvent()
            ' Subscribes in three layers: the row's update event (and its delete event when
            ' on_delete is set and the named method exists), the object's configured change event,
            ' and its EnabledChanged and ReadOnlyChanged events; a reflection lookup that finds no
            ' event is skipped without error.
            Dim mEvent As Reflection.EventInfo

            ' binding row handler
            If TypeOf m_pRow Is Data.IRowEvents Then
                AddHandler DirectCast(m_pRow, Data.IRowEvents).OnRowUpdate, AddressOf OnRowUpdate
                If Not BindingInfo Is Nothing AndAlso BindingInfo.Attribute("on_delete") Then

                    ' The method is looked up by name on the object's runtime type, and
                    ' OnRowDelete calls it with an empty argument array, so it must take no
                    ' parameters.
                    m_pDeleteMethodInfo = Me.m_pBindingObject.GetType().GetMethod(CType(BindingInfo.Attribute("on_delete_method_name"), String))
                    If Not m_pDeleteMethodInfo Is Nothing Then
                        AddHandler DirectCast(m_pRow, Data.IRowEvents).OnRowDelete, AddressOf OnRowDelete
                    End If

                End If


            End If

            ' binding object handler
            If Not BindingInfo Is Nothing AndAlso BindingInfo.ItemPropertyChangeEvent <> String.Empty Then
                ' add event
                mEvent = Me.m_pBindingObject.GetType().GetEvent(BindingInfo.ItemPropertyChangeEvent)
                If Not mEvent Is Nothing Then
                    ' CreateDelegate binds OnBindUpdate by name on this instance, so the event's
                    ' handler type must be compatible with its (Object, EventArgs) signature; the
                    ' instance is kept for later removal.
                    m_pBindingEventDelegate = [Delegate].CreateDelegate(mEvent.EventHandlerType, Me, "OnBindUpdate")
                    mEvent.AddEventHandler(Me.m_pBindingObject, m_pBindingEventDelegate)
                End If
            End If

            ' control enabled event
            mEvent = Me.m_pBindingObject.GetType().GetEvent("EnabledChanged")
            If Not mEvent Is Nothing Then
                ' The same binding by name is used for OnEnabledChange here and for
                ' OnReadOnlyChange below.
                m_pBindingEventEnabled = [Delegate].CreateDelegate(mEvent.EventHandlerType, Me, "OnEnabledChange")
                mEvent.AddEventHandler(Me.m_pBindingObject, m_pBindingEventEnabled)
            End If

            ' control readonly event
            mEvent = Me.m_pBindingObject.GetType().GetEvent("ReadOnlyChanged")
            If Not mEvent Is Nothing Then
                m_pBindingEventReadOnly = [Delegate].CreateDelegate(mEvent.EventHandlerType, Me, "OnReadOnlyChange")
                mEvent.AddEventHandler(Me.m_pBindingObject, m_pBindingEventReadOnly)
            End If
        End Sub

        ' remove event for control change
        Private Sub RemoveChangeEvent()
            ' Mirrors AddChangeEvent, finding the reflected events again by name and resetting
            ' each stored delegate to Nothing, so a second call finds nothing left to detach.
            Dim mEvent As Reflection.EventInfo

            ' binding row handler
            If TypeOf m_pRow Is Data.IRowEvents Then
                ' RemoveHandler with AddressOf builds a delegate equal to the one AddHandler
                ' attached for this instance, so it removes that one.
                RemoveHandler DirectCast(m_pRow, Data.IRowEvents).OnRowUpdate, AddressOf OnRowUpdate
                If Not BindingInfo Is Nothing AndAlso BindingInfo.Attribute("on_delete") Then
                    'remove the binding
                    RemoveHandler DirectCast(m_pRow, Data.IRowEvents).OnRowDelete, AddressOf OnRowDelete
                End If
            End If

            ' binding object handler
            If Not m_pBindingEventDelegate Is Nothing Then
                ' remove event
                mEvent = Me.m_pBindingObject.GetType().GetEvent(BindingInfo.ItemPropertyChangeEvent)
                If Not mEvent Is Nothing Then
                    mEvent.RemoveEventHandler(Me.m_pBindingObject, m_pBindingEventDelegate)
                End If

                ' remove delegate
                m_pBindingEventDelegate = Nothing
            End If

            ' control enabled event
            If Not m_pBindingEventEnabled Is Nothing Then
                mEvent = Me.m_pBindingObject.GetType().GetEvent("EnabledChanged")
                If Not mEvent Is Nothing Then
                    mEvent.RemoveEventHandler(Me.m_pBindingObject, m_pBindingEventEnabled)
                End If
                m_pBindingEventEnabled = Nothing
            End If

            ' control readonly event
            If Not m_pBindingEventReadOnly Is Nothing Then
                mEvent = Me.m_pBindingObject.GetType().GetEvent("ReadOnlyChanged")
                If Not mEvent Is Nothing Then
                    mEvent.RemoveEventHandler(Me.m_pBindingObject, m_pBindingEventReadOnly)
                End If
                m_pBindingEventReadOnly = Nothing
            End If
        End Sub

    End Class

End Namespace
