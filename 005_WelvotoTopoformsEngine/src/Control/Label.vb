' A Windows Forms label that acts as a bindable engine object: Create stores the parent and XML
' element, and the bind methods record rows that GetBindedRows returns. Identifier and Attribute
' read a local attribute table, falling back to the XML element name or a caller default.
' BindingClass and BindingInfo assume the parent is a binding class whose info is a field
' description.
Imports Welvoto.Topoforms.Engine.Data

Namespace Control

<System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.Label))> _
Public Class Label
    Inherits System.Windows.Forms.Label
    Implements ILabel


    Protected m_pParent As IObject
    Protected m_pXmlElement As System.Xml.XmlElement
    Protected m_pAttributes As System.Collections.Hashtable
    ''' <summary>
    ''' Exposed through AlwaysDisabled and only stored here.
    ''' </summary>
    Protected m_bAlwaysDisabled As Boolean = False


    Public Sub New()
        MyBase.New()
        m_pAttributes = New System.Collections.Hashtable
    End Sub

    ''' <summary>
    ''' Rows from the last non-empty BindData call, and an empty array after Create.
    ''' </summary>
    Protected m_pRows() As IRow
    ''' <summary>
    ''' Create must run before Identifier can fall back to the element name, because m_pXmlElement
    ''' is Nothing until then.
    ''' </summary>
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent
        m_pXmlElement = XMLElement
        m_pRows = New IRow() {}
    End Sub

    ''' <summary>
    ''' Requests a rollback through UnbindData when the label is torn down.
    ''' </summary>
    Public Sub Destroy() Implements IObject.Destroy
        UnbindData(Nothing, Binding.transactionAction.Rollback)
    End Sub

    ''' <summary>
    ''' Prefers an "identifier" attribute, then "name", then the XML element's tag name.
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            If m_pAttributes.Contains("identifier") = True Then
                Return CStr(m_pAttributes("identifier"))
            ElseIf m_pAttributes.Contains("name") = True Then
                Return CStr(m_pAttributes("name"))
            Else
                Return m_pXmlElement.Name
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the caller's default when the name is absent or the lookup throws, so callers never
    ''' see an exception from a missing key.
    ''' </summary>
    Default Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Try
                If m_pAttributes.Contains(Name) = False Then Return [default]


                Return m_pAttributes(Name)
            Catch

                Return [default]
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements IDataObject.Workspace
        Get
            ' No parent, or a parent that is not a data object, yields Nothing.
            If m_pParent Is Nothing OrElse (TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject) = False Then Return Nothing

            Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
        End Get
    End Property


    Public Function BindData(ByVal pRows() As IRow, Optional ByVal Behaviour As String = "") As Object Implements Binding.IDataReceiver.BindData
        ' An empty array leaves the previous rows in place, and a Nothing array throws here on
        ' Length. The function returns Nothing in both paths.
        If pRows.Length = 0 Then Return Nothing

        ' Keeps the caller's array reference, so later changes to that array show through
        ' GetBindedRows.
        m_pRows = pRows

    End Function

    Public Function BindNewData(ByVal pRows() As IRow) As Object Implements Binding.IDataReceiver.BindNewData
        ' New rows are stored exactly like existing ones.
        Return BindData(pRows)
    End Function

    Public Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As Binding.transactionAction) Implements Binding.IDataReceiver.UnbindData

    End Sub

    Public Sub UpdateRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.UpdateRow

    End Sub

    Public Sub UndoRow() Implements Binding.IDataReceiver.UndoRow

    End Sub

    Public Sub AddRow() Implements Binding.IDataReceiver.AddRow

    End Sub

    Public Sub CopyRow(ByVal pRowToCopy As IRow) Implements Binding.IDataReceiver.CopyRow

    End Sub


    Public Sub DeleteRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.DeleteRow

    End Sub


    Public Sub RefreshRow() Implements Binding.IDataReceiver.RefreshRow

    End Sub

    Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Binding.IDataReceiver.GetInfoRow

    End Function


    Public Sub Locate() Implements Binding.IDataReceiver.Locate

    End Sub
    Public Sub AddToSelection() Implements Binding.IDataReceiver.AddToSelection

    End Sub

    Public Sub SetRelated(ByVal relatedRow As IRow) Implements Binding.IDataReceiver.SetRelated

    End Sub

    Public Function GetBindedRows() As Engine.Data.IRow() Implements Binding.IDataReceiver.GetBindedRows
        Return m_pRows
    End Function

    Public Property AlwaysDisabled() As Boolean Implements Binding.Type.IObject.AlwaysDisabled
        Get
            Return m_bAlwaysDisabled
        End Get
        Set(ByVal Value As Boolean)
            m_bAlwaysDisabled = Value
        End Set
    End Property

    Protected ReadOnly Property BindingClass() As Welvoto.Topoforms.Engine.Binding.Class.IClass
        Get
            ' The parent must be a binding class, otherwise this cast throws InvalidCastException.
            Return CType(m_pParent, Welvoto.Topoforms.Engine.Binding.Class.IClass)
        End Get
    End Property

    Protected ReadOnly Property BindingInfo() As Welvoto.Topoforms.Engine.Binding.Info.IField
        Get
            ' Relies on BindingClass, so the same parent requirement holds, and the class's info
            ' must be a field description.
            Return CType(BindingClass.BindingInfo, Welvoto.Topoforms.Engine.Binding.Info.IField)
        End Get
    End Property
End Class

End Namespace
