' A radio button that takes part in the form engine's data binding. Create records the parent and
' its XML definition, builds an optional data sender and an optional row request from referenced
' XML nodes, and starts with an empty row array. BindData and BindNewData store the incoming rows,
' or the rows the row request derives from the first of them, and GetBindedRows hands that same
' array to other components. The transaction and selection callbacks do nothing, so the stored
' rows never set or read the checked state here. Identity, attributes and workspace come from the
' attribute table, the XML element and the parent.
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Binding.Info
Imports Welvoto.Topoforms.Engine.Binding.Class
Imports Welvoto.Topoforms.Engine.API

Namespace Control

    ''' <summary>
    ''' The toolbox icon is taken from the standard WinForms radio button type.
    ''' </summary>
    <System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.RadioButton))> _
    Public Class RadioButton
        Inherits System.Windows.Forms.RadioButton
        Implements IRadioButton

        ''' <summary>
        ''' Owner passed to Create; Workspace and BindingClass both read through it, so it is
        ''' Nothing until Create runs.
        ''' </summary>
        Protected m_pParent As IObject
        Protected m_pXmlElement As System.Xml.XmlElement
        ''' <summary>
        ''' Keyed table behind Identifier and Attribute; created empty in the constructor so those
        ''' lookups never meet a null table.
        ''' </summary>
        Protected m_pAttributes As Hashtable

        Protected m_bAlwaysDisabled As Boolean = False
        Protected m_bEnabled As Boolean = True

        ''' <summary>
        ''' Object built from the data_sender_node reference in Create; left Nothing when no such
        ''' node exists or no instance is created.
        ''' </summary>
        Protected m_pDataSender As Welvoto.Topoforms.Engine.Binding.IDataReceiver = Nothing
        Protected m_pRowRequest As Welvoto.Topoforms.Engine.Tool.IRowRequest
        ''' <summary>
        ''' Rows currently bound: Nothing before Create, a zero-length array after it, then whatever
        ''' the last non-empty bind supplied.
        ''' </summary>
        Protected m_pRows As Welvoto.Topoforms.Engine.Data.IRow()

        Sub New()
            m_pAttributes = New Hashtable
        End Sub
        Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement

            Dim dimXML As New XML(XMLElement)

            '   get associated data sender
            CreateDataSender(dimXML.LoadReferenceTag("data_sender_node", False, False, True))
            ' Both helpers return at once when LoadReferenceTag yields Nothing, so either node may
            ' be absent from the XML without error.
            CreateRequestRow(dimXML.LoadReferenceTag("request_row_node", False, False, True))

            ' ReDim with upper bound -1 gives a zero-length array, so GetBindedRows returns an
            ' empty array rather than Nothing once Create has run.
            ReDim m_pRows(-1)
        End Sub

        Public Overridable Sub Destroy() Implements IObject.Destroy
            ' UnbindData does nothing in this class, so Destroy leaves m_pRows and the helper
            ' objects as they are.
            Call UnbindData(Nothing, Nothing)
        End Sub

        Public ReadOnly Property Identifier() As String Implements Engine.IObject.Identifier
            Get
                ' Lookup order is the identifier entry, then name, then the tag name of the XML
                ' element; the last branch needs Create to have set m_pXmlElement or it throws
                ' NullReferenceException.
                If m_pAttributes.Contains("identifier") Then
                    Identifier = m_pAttributes.Item("identifier")
                ElseIf m_pAttributes.Contains("name") Then
                    Identifier = m_pAttributes.Item("name")
                Else
                    Identifier = m_pXmlElement.Name
                End If
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
            Get
                ' Any exception from the lookup, for example ArgumentNullException when Name is
                ' Nothing, is swallowed and the caller gets the default instead.
                Try
                    If Not m_pAttributes.Contains(Name) Then
                        Attribute = [default]
                    Else
                        Attribute = m_pAttributes.Item(Name)
                    End If
                Catch
                    Attribute = [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Data.IDataObject.Workspace
            Get
                ' Returns Nothing unless the parent exists and implements IDataObject; otherwise
                ' the parent's own workspace is passed through.
                If m_pParent Is Nothing Then Return Nothing
                If Not TypeOf m_pParent Is IDataObject Then Return Nothing
                Return CType(m_pParent, IDataObject).Workspace
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing on every path. pRows must not be Nothing, since its Length is read
        ''' first; an empty array keeps the previously bound rows. With a row request only pRows(0)
        ''' is given to GetRows and its result replaces m_pRows, so any further rows are ignored.
        ''' </summary>
        Public Function BindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.BindData
            '   nothing gived nothing to do
            '   ----------------------------------------------------------------------------------
            If pRows.Length = 0 Then Exit Function
            '   ----------------------------------------------------------------------------------
            '   if a request row exists, use it !
            '   ----------------------------------------------------------------------------------
            If Not m_pRowRequest Is Nothing Then '   get a row request object ?
                '   we need rows for updating
                m_pRows = m_pRowRequest.GetRows(pRows(0))
            Else
                ' The caller's array is stored as it is, not copied, so later changes to its
                ' elements show through GetBindedRows.
                m_pRows = pRows
            End If
            '   ----------------------------------------------------------------------------------
        End Function

        ''' <summary>
        ''' Same logic as BindData, so new data and existing data are stored alike, and this
        ''' function also returns Nothing.
        ''' </summary>
        Public Function BindNewData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow) As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.BindNewData
            '   nothing gived nothing to do
            '   ----------------------------------------------------------------------------------
            If pRows.Length = 0 Then Exit Function
            '   ----------------------------------------------------------------------------------
            '   if a request row exists, use it !
            '   ----------------------------------------------------------------------------------
            If Not m_pRowRequest Is Nothing Then '   get a row request object ?
                '   we need rows for updating
                m_pRows = m_pRowRequest.GetRows(pRows(0))
            Else
                m_pRows = pRows
            End If
            '   ----------------------------------------------------------------------------------
        End Function

        ''' <summary>
        ''' Both arguments are ignored and the bound rows are kept, which is why Destroy can pass
        ''' Nothing for each.
        ''' </summary>
        Public Sub UnbindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, ByVal eTransaction As Welvoto.Topoforms.Engine.Binding.transactionAction) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.UnbindData
            '   nothing to do.
            '   ----------------------------------------------------------------------------------
        End Sub

        ''' <summary>
        ''' The transaction callbacks from here to SetRelated are empty, so edits, undo, copy and
        ''' delete driven by the engine leave this control unchanged; cancel is never set.
        ''' </summary>
        Public Sub UpdateRow(ByRef cancel As Boolean) Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.UpdateRow
            '   nothing to do.
            '   ----------------------------------------------------------------------------------
        End Sub

        Public Sub UndoRow() Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.UndoRow
            '   ----------------------------------------------------------------------------------
        End Sub

        Public Sub AddRow() Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.AddRow
            '   ----------------------------------------------------------------------------------
        End Sub

        Public Sub CopyRow(ByVal pRowToCopy As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.CopyRow
            '   ----------------------------------------------------------------------------------
        End Sub

        Public Sub DeleteRow(ByRef cancel As Boolean) Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.DeleteRow
            '   ----------------------------------------------------------------------------------
        End Sub

        Public Sub RefreshRow() Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.RefreshRow
            '   ----------------------------------------------------------------------------------
        End Sub

        ''' <summary>
        ''' No value is assigned, so the function returns Nothing and propagate keeps the caller's
        ''' value.
        ''' </summary>
        Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.GetInfoRow
            '   ----------------------------------------------------------------------------------
        End Function

        Public Sub Locate() Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.Locate
            '   ----------------------------------------------------------------------------------
        End Sub

        Public Sub AddToSelection() Implements Welvoto.Topoforms.Engine.Binding.ITransactionReceiver.AddToSelection
            '   ----------------------------------------------------------------------------------
        End Sub

        Public Sub SetRelated(ByVal relatedRow As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Binding.ITransactionReceiver.SetRelated
            '   ----------------------------------------------------------------------------------
        End Sub

        Public Function GetBindedRows() As Welvoto.Topoforms.Engine.Data.IRow() Implements Welvoto.Topoforms.Engine.Binding.IDataSender.GetBindedRows
            ' Returns the field itself, not a copy, so a caller that changes an element changes
            ' the control's bound rows too.
            GetBindedRows = Me.m_pRows
        End Function

        ''' <summary>
        ''' Only stores the flag; the setter does not change Enabled.
        ''' </summary>
        Public Property AlwaysDisabled() As Boolean Implements Binding.Type.IObject.AlwaysDisabled
            Get
                AlwaysDisabled = m_bAlwaysDisabled
            End Get
            Set(ByVal Value As Boolean)
                m_bAlwaysDisabled = Value
            End Set
        End Property
        Protected Sub CreateDataSender(ByVal pXMLElement As System.Xml.XmlElement)
            ' The element is the one resolved in Create; Nothing means no data sender is
            ' configured and m_pDataSender stays Nothing.
            If pXMLElement Is Nothing Then Exit Sub
            Dim dimXML As New XML(pXMLElement)
            '   ----------------------------------------------------------------------------------
            m_pDataSender = dimXML.CreateInstance("assembly_name", "class_name", Nothing)
            ' The new object is created through IObject with Me as parent and the same element, so
            ' it reads its settings from that node; the cast throws InvalidCastException if the
            ' object does not implement IObject.
            If Not m_pDataSender Is Nothing Then
                '   Create the associated data sender object
                CType(m_pDataSender, IObject).Create(Me, pXMLElement)
            End If
        End Sub

        Protected Sub CreateRequestRow(ByVal pXMLElement As System.Xml.XmlElement)
            ' Mirrors CreateDataSender for the request_row_node reference; the result is what
            ' BindData and BindNewData use to turn one incoming row into the rows to bind.
            If pXMLElement Is Nothing Then Exit Sub
            Dim dimXML As New XML(pXMLElement)
            '   Create the associated request row object
            m_pRowRequest = dimXML.CreateInstance("assembly_name", "class_name", Nothing)
            If Not m_pRowRequest Is Nothing Then
                CType(m_pRowRequest, IObject).Create(Me, pXMLElement)
            End If
        End Sub

        Protected ReadOnly Property BindingClass() As Welvoto.Topoforms.Engine.Binding.Class.IClass
            Get
                ' The parent is converted to IClass on return; a parent that does not implement it
                ' causes InvalidCastException here.
                Return m_pParent
            End Get
        End Property

        Protected ReadOnly Property BindingInfo() As Welvoto.Topoforms.Engine.Binding.Info.IField
            Get
                ' Depends on BindingClass, so it throws NullReferenceException before Create has
                ' set a parent.
                Return BindingClass.BindingInfo
            End Get
        End Property

    End Class

End Namespace
