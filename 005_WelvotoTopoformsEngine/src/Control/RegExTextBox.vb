' A text box whose contents are checked against a configurable regular expression and that takes
' part in the form engine's data binding. Every text change and every validation recomputes
' validity through IsValid and switches the fore color between InvalidColor and the color captured
' in the constructor; with KeepFocus set, validation of invalid text is cancelled so focus stays
' in the box. After each text change the currently bound rows are pushed on to the data sender, if
' both exist. Create builds the data sender and row request, BindData stores rows, and UnbindData
' or Destroy resets them to an empty array.
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Binding.Info
Imports Welvoto.Topoforms.Engine.Binding.Class
Imports Welvoto.Topoforms.Engine.API

Imports System.ComponentModel
Imports System.Text.RegularExpressions

Namespace Control

    <System.Drawing.ToolboxBitmap("TextBoxBitmap.bmp")> _
    Public Class RegExTextBox
        Inherits System.Windows.Forms.TextBox
        Implements ITextBox

        Protected m_pParent As IObject
        Protected m_pXmlElement As System.Xml.XmlElement
        Protected m_pAttributes As Hashtable

        Protected m_bAlwaysDisabled As Boolean = False

        ''' <summary>
        ''' Receives the bound rows on every text change; stays Nothing when the XML has no
        ''' data_sender_node, and then OnTextChanged stops after recoloring.
        ''' </summary>
        Protected m_pDataSender As Welvoto.Topoforms.Engine.Binding.IDataReceiver = Nothing
        Protected m_pRowRequest As Welvoto.Topoforms.Engine.Tool.IRowRequest
        ''' <summary>
        ''' Nothing before Create, zero-length after Create or UnbindData, otherwise the last
        ''' non-empty array bound.
        ''' </summary>
        Protected m_pRows As Welvoto.Topoforms.Engine.Data.IRow()

        ''' <summary>
        ''' Pattern used by IsValid; while it is Nothing every text counts as valid.
        ''' </summary>
        Private m_RegularExpression As String
        Private m_KeepFocus As Boolean
        Private m_InvalidColor As System.Drawing.Color = Drawing.Color.Red
        ''' <summary>
        ''' Color restored when the text is valid; captured once in the constructor, so a later
        ''' ForeColor change is replaced by this value at the next check.
        ''' </summary>
        Private m_OriginalForeColor As Drawing.Color

        ''' <summary>
        ''' Texts for the designer Description attributes on the three TopoForms properties below.
        ''' </summary>
        Private Const regularExpressionDescription As String = _
            "The Regular Expression used to validate the contents of the text box"
        Private Const keepFocusDescription As String = _
            "Keep focus when the contents of the text box is not valid"
        Private Const invalidColorDescription As String = _
            "Color used when the contents of the text box is not valid"

        Sub New()
            m_pAttributes = New Hashtable
            m_KeepFocus = False
            m_InvalidColor = Drawing.Color.Red
            ' Captures the default fore color before any recoloring can happen.
            m_OriginalForeColor = Me.ForeColor
        End Sub
        Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement

            Dim dimXML As New XML(XMLElement)

            '   get associated data sender
            CreateDataSender(dimXML.LoadReferenceTag("data_sender_node", False, False, True))
            CreateRequestRow(dimXML.LoadReferenceTag("request_row_node", False, False, True))

            ' Zero-length array so the length check in OnTextChanged and GetBindedRows both work
            ' right after Create.
            ReDim m_pRows(-1)
        End Sub

        Public Overridable Sub Destroy() Implements IObject.Destroy
            ' UnbindData resets the rows here, so after Destroy text changes no longer push rows
            ' to the data sender.
            Call UnbindData(Nothing, Nothing)
        End Sub

        Public ReadOnly Property Identifier() As String Implements Engine.IObject.Identifier
            Get
                ' Lookup order: identifier, then name, then the element's tag name, which needs
                ' Create to have run.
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
                ' Any lookup exception, such as a Nothing Name, falls back to the default.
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
                If m_pParent Is Nothing Then Return Nothing
                If Not TypeOf m_pParent Is IDataObject Then Return Nothing
                Return CType(m_pParent, IDataObject).Workspace
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing; pRows must not be Nothing. An empty array leaves earlier rows bound;
        ''' with a row request only pRows(0) is expanded into the stored rows.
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
                ' The array is shared with the caller, not copied.
                m_pRows = pRows
            End If
            '   ----------------------------------------------------------------------------------
        End Function

        ''' <summary>
        ''' Identical to BindData, so new and existing data are stored the same way.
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
        ''' Ignores both arguments and replaces the rows with a zero-length array, which makes
        ''' OnTextChanged skip the data sender until the next bind.
        ''' </summary>
        Public Sub UnbindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, ByVal eTransaction As Welvoto.Topoforms.Engine.Binding.transactionAction) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.UnbindData
            '   ----------------------------------------------------------------------------------
            ReDim m_pRows(-1)
        End Sub

        ''' <summary>
        ''' These listener and receiver callbacks are empty, so row transactions never change the
        ''' text or the bound rows.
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
        ''' Answers Nothing and leaves propagate as the caller set it.
        ''' </summary>
        Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Welvoto.Topoforms.Engine.Binding.ITransactionListener.GetInfoRow
            '   ----------------------------------------------------------------------------------
            Return Nothing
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
            ' Returns the stored array itself, so callers see and can change the same rows.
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
        Protected Overrides Sub OnValidating(ByVal e As CancelEventArgs)

            ' Empty text is treated as valid and keeps the original color.
            If Not Valid AndAlso Text <> String.Empty Then
                If KeepFocus Then
                    ' Cancelling Validating keeps focus in the box and holds back Validated;
                    ' without KeepFocus the user may leave with invalid text, which is only shown
                    ' in InvalidColor.
                    e.Cancel = True
                End If

                ForeColor = Me.InvalidColor
            Else

                ForeColor = Me.m_OriginalForeColor
            End If

            ' The base call raises Validating for other handlers after the cancel flag is set, so
            ' they see it and can still change it.
            MyBase.OnValidating(e)
        End Sub
        Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)

            ' Recoloring on each change gives feedback while typing; IsValid builds a new Regex
            ' for every change.
            If Not Valid AndAlso Text <> String.Empty Then
                ForeColor = Me.InvalidColor

            Else

                ForeColor = Me.m_OriginalForeColor


            End If

            ' TextChanged is raised before rows are pushed, so its handlers run even when no data
            ' sender exists.
            MyBase.OnTextChanged(e)

            ' Or evaluates both sides, which is harmless as each side is only a null test; rows
            ' are Nothing before Create.
            If m_pRows Is Nothing Or m_pDataSender Is Nothing Then Exit Sub
            '   send new data to the linked component
            If m_pRows.Length > 0 Then
                ' The bound rows, not the text, are passed on with an empty behaviour string, and
                ' the data sender's result is discarded.
                m_pDataSender.BindData(m_pRows, "")
            End If

        End Sub

        ''' <summary>
        ''' Hidden from the designer's property grid; each read builds a Regex and tests the current
        ''' Text.
        ''' </summary>
        <Browsable(False)> _
        Public ReadOnly Property Valid() As Boolean
            Get

                Return IsValid(Text)

            End Get
        End Property

        ''' <summary>
        ''' Shown under the TopoForms category; changing it does not recolor until the next text
        ''' change or validation.
        ''' </summary>
        <Category("TopoForms") _
                         , Description(regularExpressionDescription)> _
        Public Property RegularExpression() As String
            Get
                Return m_RegularExpression
            End Get
            Set(ByVal Value As String)
                m_RegularExpression = Value
            End Set
        End Property

        ''' <summary>
        ''' Read only in OnValidating; text changes recolor but never cancel anything.
        ''' </summary>
        <Category("TopoForms") _
                                 , Description(keepFocusDescription)> _
        Public Property KeepFocus() As Boolean
            Get
                Return m_KeepFocus
            End Get
            Set(ByVal Value As Boolean)
                m_KeepFocus = Value
            End Set
        End Property

        ''' <summary>
        ''' Applied as ForeColor while the text is non-empty and invalid.
        ''' </summary>
        <Category("TopoForms") _
                                        , Description(invalidColorDescription)> _
        Public Property InvalidColor() As Drawing.Color
            Get

                Return Me.m_InvalidColor
            End Get
            Set(ByVal Value As Drawing.Color)

                Me.m_InvalidColor = Value
            End Set
        End Property

        Protected Sub CreateDataSender(ByVal pXMLElement As System.Xml.XmlElement)
            ' Nothing means the XML has no data sender reference, leaving m_pDataSender Nothing.
            If pXMLElement Is Nothing Then Exit Sub
            Dim dimXML As New XML(pXMLElement)
            '   ----------------------------------------------------------------------------------
            m_pDataSender = dimXML.CreateInstance("assembly_name", "class_name", Nothing)
            ' The created object gets Me as parent and the same element as definition; the cast
            ' throws InvalidCastException if it does not implement IObject.
            If Not m_pDataSender Is Nothing Then
                '   Create the associated data sender object
                CType(m_pDataSender, IObject).Create(Me, pXMLElement)
            End If
        End Sub

        Protected Sub CreateRequestRow(ByVal pXMLElement As System.Xml.XmlElement)
            ' Same construction for the request_row_node reference; BindData and BindNewData
            ' consult the result.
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
                ' Converted to IClass on return, throwing InvalidCastException when the parent
                ' does not implement it.
                Return m_pParent
            End Get
        End Property

        Protected ReadOnly Property BindingInfo() As Welvoto.Topoforms.Engine.Binding.Info.IField
            Get
                ' Throws NullReferenceException before Create has set a parent.
                Return BindingClass.BindingInfo
            End Get
        End Property

        Private Function IsValid(ByVal Value As String) As Boolean
            Try
                ' Empty text is valid whatever the pattern, so even a malformed pattern accepts an
                ' empty box.
                If Value = String.Empty Then
                    Return True

                End If
                If RegularExpression Is Nothing Then
                    Return True
                End If

                ' A malformed pattern makes this constructor throw ArgumentException, which the
                ' Catch turns into False, so every non-empty text is then invalid.
                Dim pRegex As New Regex(RegularExpression)

                Dim pMatch As Match = pRegex.Match(Value)

                ' The first match must start at 0 and span the whole value. Example: pattern \d+
                ' on "123" matches at index 0 with length 3, so True; on "12a" the match "12" has
                ' length 2, not 3, so False; on "a12" the match starts at 1, so False.
                If pMatch.Success AndAlso pMatch.Index = 0 AndAlso pMatch.Length = Value.Length Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ' Any failure counts as invalid instead of reaching the event handlers that call
                ' Valid.
                Return False

            End Try
        End Function

    End Class

End Namespace
