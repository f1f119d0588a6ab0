Option Strict Off
Option Explicit On 
Imports System.Xml

Namespace Collection
''' <summary>
''' Each element must implement IObject, because both Destroy and CreateArray rely on it.
''' </summary>
Public Class ArrayList ' classe de base représentant une collection d'objets de Topoforms
    Inherits System.Collections.ArrayList
    Implements IObject

    ' Protected member variables
    Protected m_pParent As IObject
    Protected m_pXmlElement As XmlElement
    Protected m_pAttributes As New System.Collections.Hashtable

    'info: Destroy
    Public Overridable Sub Destroy() Implements IObject.Destroy
        ' On détruit tous les objets de l'arraylist
        Dim o As IObject
        ' The loop casts every element to IObject, so any other item added through the inherited
        ' methods raises an InvalidCastException here.
        For Each o In Me
            o.Destroy()
        Next

        ' On vide l'arraylist
        Clear()
    End Sub

    'info: identifier
    ' La vie ne serait-elle pas plus belle sans Me?
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            ' The identifier attribute wins, then name, then the XML element name. The last case
            ' needs Create to have received an element that is not Nothing.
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

    'info: initialisation de la collection
    Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
        ' Both fields are set before CreateArray, which reads them.
        m_pParent = Parent
        m_pXmlElement = XMLElement
        Me.CreateArray()
    End Sub
    'info: création du tableau d'objets
    ' On verifie que la variable m_pXmlElement est initialisee avant utilisation
    ' On peut en effet tomber dans un cas ou cette variable n'est pas initialisee 
    ' et les lignes en dessous provoque une exception de type "set to nothing object"
    Protected Overridable Sub CreateArray()

        ' A Nothing element leaves the list empty instead of failing.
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
                        ' Children receive this list's own parent, not the list. Each is added
                        ' only after its Create returns, and a Nothing instance skips the node.
                        oChildObject.Create(m_pParent, oXmlNode)
                        Me.Add(oChildObject)
                    End If
                End If
            End If
        Next
    End Sub
End Class
End Namespace
