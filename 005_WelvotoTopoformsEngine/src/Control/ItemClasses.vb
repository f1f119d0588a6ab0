' Holds a keyed set of binding classes and builds one control item from them for each bind call.
' GetBindingObject creates the control item type named by the item_assembly_name and
' item_class_name attributes and initialises it with this collection's parent and XML element.
' Each stored class then creates a binding type on that item, binds the rows to it, and adds the
' type to the item. The item is returned as the bind result, and a fresh one is created on every
' BindData or BindNewData call.
Imports Welvoto.Topoforms.Engine.Binding.Class
Imports Welvoto.Topoforms.Engine.Collection
Imports Welvoto.Topoforms.Engine.Data


Namespace Control
Public Class ItemClasses
    Inherits Collection.Hashtable
    Implements IItemClasses


    ''' <summary>
    ''' Base initialisation runs first so the parent and XML element are held before the two item
    ''' type settings, which GetBindingObject reads, are set in m_pAttributes with "empty" as the
    ''' last argument.
    ''' </summary>
    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        MyBase.Create(Parent, XMLElement)

        Dim lPXml As New Welvoto.Topoforms.Engine.API.XML(XMLElement)
        With lPXml
            .SetAttribute(m_pAttributes, "item_assembly_name", Nothing, "empty")

            .SetAttribute(m_pAttributes, "item_class_name", Nothing, "empty")

        End With
    End Sub

    Public Overrides Sub Destroy() Implements IObject.Destroy
        MyBase.Destroy()

    End Sub

    ''' <summary>
    ''' Delegates to the parent's workspace, and yields Nothing when there is no parent or the
    ''' parent is not a data object.
    ''' </summary>
    Public ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements IDataObject.Workspace
        Get
            If m_pParent Is Nothing OrElse (TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject) = False Then Return Nothing

            Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
        End Get
    End Property

    ''' <summary>
    ''' Builds one item and attaches one binder type per stored class, each bound to the same pRows,
    ''' so a collection of three classes returns an item carrying three binder types.
    ''' </summary>
    Public Function BindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Binding.IDataReceiver.BindData
        ' Asks for a rollback of any earlier binding before a new item is built.
        UnbindData(Nothing, Welvoto.Topoforms.Engine.Binding.transactionAction.Rollback)

        Dim lBindingObject As Object
        lBindingObject = GetBindingObject()

        ' Nothing here means the configured item type could not be created, and no class is bound.
        If IsNothing(lBindingObject) = True Then Return Nothing

        Dim lPClass As IClass
        Dim lPEntry As DictionaryEntry
        Dim pBind As Binding.Type.IObject

        Dim lPEnum As System.Collections.IDictionaryEnumerator = Me.GetEnumerator
        While (lPEnum.MoveNext())
            lPEntry = CType(lPEnum.Current, DictionaryEntry)

            ' Every value in the collection must be an IClass, otherwise CType throws and binding
            ' stops part way.
            lPClass = CType(lPEntry.Value, IClass)

            'BindClass binds the object (the created one is added in BindClass to the object list).
            pBind = lPClass.CreateBindingType(lBindingObject)
            ' Rows are bound before the type is added through the late-bound AddBinderType call on
            ' the item, so the item receives an already populated binder.
            pBind.BindData(pRows)
            'associa i dati della selection sull'oggetto , il collegamento
            'degli oggetti viene fatto nell'oggetto composito (frame)

            'add the type to the object class
            lBindingObject.AddBinderType(pBind)
        End While

        ' With an empty collection the item is still returned, but it carries no binder types.
        Return lBindingObject

    End Function

    ''' <summary>
    ''' Same steps as BindData, without the prior rollback, and each type receives the rows through
    ''' BindNewData.
    ''' </summary>
    Public Function BindNewData(ByVal pRows() As Data.IRow) As Object Implements Binding.IDataReceiver.BindNewData
        Dim lBindingObject As Object
        lBindingObject = GetBindingObject()

        If IsNothing(lBindingObject) = True Then Return Nothing

        Dim lPClass As IClass
        Dim lPEntry As DictionaryEntry
        Dim pBind As Binding.Type.IObject

        Dim lPEnum As System.Collections.IDictionaryEnumerator = Me.GetEnumerator
        While (lPEnum.MoveNext())
            lPEntry = CType(lPEnum.Current, DictionaryEntry)

            lPClass = CType(lPEntry.Value, IClass)

            'BindClass binds the object (the created one is added in BindClass to the object list).
            pBind = lPClass.CreateBindingType(lBindingObject)
            pBind.BindNewData(pRows)
            'associa i dati della selection sull'oggetto , il collegamento
            'degli oggetti viene fatto nell'oggetto composito (frame)

            'add the type to the object class
            lBindingObject.AddBinderType(pBind)
        End While

        Return lBindingObject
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

    End Function


    ''' <summary>
    ''' Overridable so a subclass can supply the item another way.
    ''' </summary>
    Protected Overridable Function GetBindingObject() As Object

        ' The assembly and class names come from the attributes set in Create, and the instance
        ' must implement IControlItem or the cast fails.
        Dim lIControlItem As IControlItem = CType(Welvoto.Topoforms.Engine.API.Assembly.CreateInstance(CStr(Attribute("item_assembly_name")), CStr(Attribute("item_class_name")), Nothing), IControlItem)
        If IsNothing(lIControlItem) = True Then Return Nothing

        ' The new item is initialised with this collection's parent and XML element, so it shares
        ' their configuration and workspace lookup.
        CType(lIControlItem, IObject).Create(m_pParent, m_pXmlElement)

        Return lIControlItem
    End Function

End Class
End Namespace
