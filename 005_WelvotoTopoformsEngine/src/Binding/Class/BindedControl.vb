Imports System.Xml

Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data

Imports Welvoto.Topoforms.Engine.Binding.Type

Namespace Binding.Class
    ''' <summary>
    ''' Final class that defines a Bindedcontrol data structure;
    ''' </summary>
    ''' <remarks>
    ''' Binding Class is implemented using XML technology.
    ''' </remarks>
    Public Class BindedControl
        Inherits Binding.[Class].[Class]

        Public Sub New()
            m_pAttributes = New Hashtable
        End Sub

        ''' <summary>
        ''' Default Constructor initializer:
        ''' Initializes a new instance of the BindedControl Object.
        ''' </summary>
        Public Overrides Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As XmlElement)
            MyBase.Create(Parent, XMLElement)
        End Sub

        Public Overrides Sub Destroy()
            MyBase.Destroy()
        End Sub

        ''' <summary>
        ''' Dynamic Base value (points actually to a collection of attributes).
        ''' Not supported by a binded control.
        ''' </summary>
        Default Public Overrides Property BindingValue(ByVal pRow As IRow, Optional ByVal autoUpdate As Boolean = True) As Object
            Get
                ' Any row-based read or write throws. Values go through ItemValue instead.
                Throw New NotSupportedException
            End Get
            Set(ByVal Value As Object)
                Throw New NotSupportedException
            End Set
        End Property

        Public Overrides Property ItemValue(ByVal bindingObject As Object) As Object
            Get
                ' Values live in the shared BindingInfo, not in this control.
                Return BindingInfo.ItemValue(bindingObject)
            End Get
            Set(ByVal Value As Object)
                BindingInfo.ItemValue(bindingObject) = Value
            End Set
        End Property

        Public Overrides Function CreateBindingType(ByVal pObject As Object) As Welvoto.Topoforms.Engine.Binding.Type.IObject
            ' A Nothing argument returns Nothing before any XML is read.
            If pObject Is Nothing Then Return Nothing
            ' If pObject does not implement the binding type interface, this conversion throws
            ' InvalidCastException.
            Dim pContainer As Welvoto.Topoforms.Engine.Binding.Type.IObject = pObject
            Dim xmlDoc As Welvoto.Topoforms.Engine.API.XML = New Welvoto.Topoforms.Engine.API.XML(Me.m_pXmlElement)
            ' The caller's object is set up with this control as parent and the node referenced by
            ' "binded_control_node" in this control's element. The same instance is returned, not
            ' a copy.
            If Not pContainer Is Nothing Then pContainer.Create(Me, xmlDoc.LoadReferenceTag("binded_control_node", True, False, True))
            Return pContainer
        End Function
    End Class
End Namespace
