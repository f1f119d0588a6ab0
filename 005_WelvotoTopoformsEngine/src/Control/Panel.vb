' Windows Forms panel that joins the engine's object tree as a container and binder but holds no
' binding of its own. Create only records the parent and element, and the identity, attribute and
' workspace members answer from them. Every row operation raises NotImplementedException, and
' GetBindedRows returns Nothing.
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Binding.Control

Namespace Control
  ''' <summary>
  ''' Shows the standard Panel icon in the designer toolbox.
  ''' </summary>
  <System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.Panel))> _
  Public Class Panel
    Inherits System.Windows.Forms.Panel
    Implements IContainer

    Protected m_pParent As IObject
    Protected m_pXmlElement As Xml.XmlElement
    ''' <summary>
    ''' Starts empty and nothing in this class fills it, so Identifier falls back to the element's
    ''' tag name.
    ''' </summary>
    Protected m_pAttributes As New Hashtable

    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
      m_pParent = Parent
      m_pXmlElement = XMLElement

    End Sub

    ''' <summary>
    ''' Nothing is held that needs releasing.
    ''' </summary>
    Public Sub Destroy() Implements IObject.Destroy

    End Sub
    ''' <summary>
    ''' Reads m_pXmlElement when neither key is present, so Create must have run first or this
    ''' throws.
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
      Get
        If m_pAttributes.Contains("identifier") Then Return m_pAttributes.Item("identifier")
        If m_pAttributes.Contains("name") Then Return m_pAttributes.Item("name")
        Return m_pXmlElement.Name
      End Get
    End Property
    ''' <summary>
    ''' Default property, so panel("key") works; a missing key or a failed lookup gives [default].
    ''' </summary>
    Default Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
      Get
        Try
          If m_pAttributes.Contains(Name) = False Then Return [default]

          Return m_pAttributes.Item(Name)
        Catch ex As Exception
          Return [default]
        End Try
      End Get
    End Property
    Public Overridable ReadOnly Property Workspace() As Data.IWorkspace Implements Data.IDataObject.Workspace
      Get
        If m_pParent Is Nothing Then Return Nothing
        If Not (TypeOf (m_pParent) Is Data.IDataObject) Then Return Nothing

        Return CType(m_pParent, Data.IDataObject).Workspace
      End Get
    End Property

    ''' <summary>
    ''' Accepts every row, and it is Overridable so a subclass can narrow it.
    ''' </summary>
    Public Overridable Function IsClassName(ByVal pRow As Data.IRow) As Boolean Implements IBinder.IsClassName
      Return True
    End Function
    Public ReadOnly Property RowClassName() As String Implements IBinder.RowClassName
      Get
        Return String.Empty
      End Get
    End Property

    ''' <summary>
    ''' The panel exposes no binding object and no binding classes.
    ''' </summary>
    Public ReadOnly Property BindingObject() As Object Implements IBinder.BindingObject
      Get
        Return Nothing
      End Get
    End Property
    Public ReadOnly Property BindingClasses() As Object Implements IBinder.BindingClasses
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' BindData, BindNewData and UnbindData are Overridable so a binding subclass can replace them;
    ''' the other row operations can't be overridden and always throw.
    ''' </summary>
    Public Overridable Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements IDataReceiver.BindData
      Throw New NotImplementedException
    End Function
    Public Overridable Function BindNewData(ByVal pRows() As Data.IRow) As Object Implements IDataReceiver.BindNewData
      Throw New NotImplementedException
    End Function
    Public Overridable Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As Binding.transactionAction) Implements IDataReceiver.UnbindData
      Throw New NotImplementedException
    End Sub
    Public Sub UpdateRow(ByRef cancel As Boolean) Implements IDataReceiver.UpdateRow
      Throw New NotImplementedException
    End Sub
    Public Sub UndoRow() Implements IDataReceiver.UndoRow
      Throw New NotImplementedException
    End Sub
    Public Sub AddRow() Implements IDataReceiver.AddRow
      Throw New NotImplementedException
    End Sub
    Public Sub CopyRow(ByVal pRowToCopy As Data.IRow) Implements IDataReceiver.CopyRow
      Throw New NotImplementedException
    End Sub
    Public Sub DeleteRow(ByRef cancel As Boolean) Implements IDataReceiver.DeleteRow
      Throw New NotImplementedException
    End Sub
    Public Sub RefreshRow() Implements Binding.IDataReceiver.RefreshRow
      Throw New NotImplementedException
    End Sub
    Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements IInformation.GetInfoRow
      Throw New NotImplementedException
    End Function

    Public Sub Locate() Implements IBinder.Locate
      Throw New NotImplementedException
    End Sub

    Public Sub AddToSelection() Implements IBinder.AddToSelection
      Throw New NotImplementedException
    End Sub

    Public Sub SetRelated(ByVal relatedRow As Data.IRow) Implements IBinder.SetRelated
      Throw New NotImplementedException
    End Sub
    ''' <summary>
    ''' Returns Nothing instead of throwing, unlike the row operations.
    ''' </summary>
    Public Function GetBindedRows() As Data.IRow() Implements Binding.IDataReceiver.GetBindedRows
      Return Nothing
    End Function

  End Class

End Namespace
