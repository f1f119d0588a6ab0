Option Strict Off
Option Explicit On 
Imports System.Xml

Namespace Collection
''' <summary>
''' Keyed table of IObject children, keyed by each child's Identifier.
''' </summary>
Public Class Hashtable
    Inherits System.Collections.Hashtable
    Implements IObject

    ' Protected member variables
    Protected m_pParent As IObject
    Protected m_pXmlElement As XmlElement
    Protected m_pAttributes As New System.Collections.Hashtable

    'info: Destroy
    Public Overridable Sub Destroy() Implements IObject.Destroy
        ' On détruit tous les objets de la hashtable
        Dim oDictEntry As DictionaryEntry
        Dim oIDictEnum As IDictionaryEnumerator = (Me.GetEnumerator)
        Dim oIObject As IObject

        While oIDictEnum.MoveNext()
            oDictEntry = oIDictEnum.Current
            ' Every value must be an IObject, or DirectCast throws here.
            oIObject = DirectCast(oDictEntry.Value, IObject)
            oIObject.Destroy()
        End While
        ' Clear runs only after every value has been destroyed.
        Me.Clear()
    End Sub

    'info: Identifier
    ' La vie ne serait-elle pas plus belle sans Me?
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            ' The identifier attribute wins, then name, then the XML element name. The last case
            ' needs an element that is not Nothing.
            If m_pAttributes.Contains("identifier") Then
                Identifier = m_pAttributes("identifier")
            ElseIf m_pAttributes.Contains("name") Then
                Identifier = m_pAttributes("name")
            Else
                Identifier = m_pXmlElement.Name
            End If
        End Get
    End Property

    'info: attribute
    ' Retourne la valeur d'un attribut dans la hashtable Attributes
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            ' A missing key and a failing lookup, such as a Nothing name, both give the default.
            Try
                If Not m_pAttributes.Contains(Name) Then
                    Return [default]
                Else
                    Return m_pAttributes.Item(Name)
                End If
            Catch
                Return [default]
            End Try
        End Get
    End Property

    'info: Create
    Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
        ' Both fields are set before CreateCollection, which reads them.
        m_pParent = Parent
        m_pXmlElement = XMLElement
        Call CreateCollection()
    End Sub


    'info: CreateCollection
    Protected Sub CreateCollection()

        ' A Nothing element leaves the table empty instead of failing.
        If m_pXmlElement Is Nothing Then Exit Sub

        Dim oXmlNode As XmlNode
        Dim oChildObject As IObject
        ' One helper serves every child by being pointed at each element in turn.
        Dim oXML As New API.XML(Nothing)

        ' On parcourt les enfants
        For Each oXmlNode In m_pXmlElement.ChildNodes
            ' Si c'est un élément
            If oXmlNode.NodeType = XmlNodeType.Element Then
                ' On crée le XMLElement de la classe
                oXML.XMLElement = oXmlNode
                ' On crée un nouvel objet à l'aide de l'info du XMLElement
                If Not (oXML.XMLElement Is Nothing) Then
                    oChildObject = oXML.CreateInstance("assembly_name", "class_name", Nothing)
                    If Not (oChildObject Is Nothing) Then
                        oChildObject.Create(m_pParent, oXmlNode)
                        ' Hashtable.Add throws on a duplicate or Nothing key. Two children sharing
                        ' an Identifier stop the build at the second, and the children already
                        ' added stay.
                        Me.Add(oChildObject.Identifier, oChildObject)
                    End If
                End If
            End If
        Next
    End Sub
End Class
End Namespace
