' Holds the connections and the single dataset of one workspace, built from its XML definition.
' Create copies the element's attributes, then creates each connection element and the dataset
' element as classes named in the definition, passing itself as their parent. Connections are kept
' in a hashtable keyed by name, where an empty name means "default". ExistingConnection lets
' callers reuse an equal connection that is already registered. Destroy tears down the dataset
' first, then every connection, and leaves the workspace without connections.
Imports System.Xml
Imports Welvoto.Topoforms.Engine.API

Public Class Workspace : Implements IWorkspace

    Protected m_pParent As IObject
    Protected m_pXmlElement As XmlElement
    Protected m_pAttributes As New Hashtable
    Protected m_pConnections As New Hashtable
    Protected m_pDataset As IObject

#Region "IWorkspace Members"

    Property Connection(Optional ByVal ConnectionName As String = "") As IConnection Implements IWorkspace.Connection
        Get
            If m_pConnections Is Nothing Then Return Nothing
            Try
                If ConnectionName = String.Empty Then
                    ' A name with no entry gives Nothing from the hashtable rather than an error.
                    Return m_pConnections("default")
                Else
                    Return m_pConnections(ConnectionName)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As IConnection)
            ' Setting a connection replaces any connection stored under the same name.
            If ConnectionName = String.Empty Then
                m_pConnections("default") = Value
            Else
                m_pConnections(ConnectionName) = Value
            End If
        End Set
    End Property
    ReadOnly Property Dataset(Optional ByVal DatasetName As String = "") As IDataset Implements IWorkspace.Dataset
        Get
            ' DatasetName is ignored, because the workspace holds one dataset.
            Return m_pDataset
        End Get
    End Property
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pXmlElement = XMLElement : m_pParent = Parent
        ' Without a definition, the workspace stays with no connections and no dataset.
        If XMLElement Is Nothing Then Exit Sub
        Dim pAttribute As XmlAttribute
        For Each pAttribute In XMLElement.Attributes
            m_pAttributes(pAttribute.Name) = pAttribute.Value
        Next
        With New XML(m_pXmlElement)
            ' Connections are created before the dataset, so they are already registered when the
            ' dataset's Create receives this workspace.
            xmlCreateConnections(.LoadReferenceTag("connections_node", False, False, True))
            xmlCreateDataset(.LoadReferenceTag("dataset_node", True, False, True))
        End With
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
        If Not m_pDataset Is Nothing Then m_pDataset.Destroy() : m_pDataset = Nothing
        If Not m_pConnections Is Nothing Then
            Dim connection As DictionaryEntry
            For Each connection In m_pConnections
                DirectCast(connection.Value, IConnection).Destroy()
            Next
            m_pConnections.Clear() : m_pConnections = Nothing
        End If
    End Sub

    ReadOnly Property Connections() As System.Collections.Hashtable Implements IWorkspace.Connections
        Get
            Return m_pConnections
        End Get
    End Property
    ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property
    ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            ' Unlike the value generators, this has no fallback: without an identifier attribute
            ' it returns Nothing.
            Return Me.Attribute("identifier")
        End Get
    End Property

    ReadOnly Property ExistingConnection(ByVal connection As IConnection) As IConnection Implements IWorkspace.ExistingConnection
        Get
            Dim connectionEntry As DictionaryEntry, excConnection As IConnection
            For Each connectionEntry In m_pConnections
                excConnection = connectionEntry.Value
                ' Returns the first registered connection that IsEqual reports as equal; Nothing
                ' means none matches.
                If excConnection.IsEqual(connection) Then Return excConnection
            Next connectionEntry
            Return Nothing
        End Get
    End Property

#End Region

    Private Sub xmlCreateConnections(ByVal pXmlElement As XmlElement)
        If pXmlElement Is Nothing OrElse Not pXmlElement.HasChildNodes Then Exit Sub
        Dim index As Integer : Dim childNode As XmlNode
        For index = 0 To pXmlElement.ChildNodes.Count - 1
            childNode = pXmlElement.ChildNodes.Item(index)
            ' Only element children are used, so comments and whitespace inside the connections
            ' node are skipped.
            If TypeOf childNode Is XmlElement Then Call xmlCreateConnection(childNode)
        Next index
    End Sub
    Private Sub xmlCreateConnection(ByVal pXmlElement As XmlElement)
        If pXmlElement Is Nothing Then Exit Sub
        Dim x As XML : x = New XML(pXmlElement)
        ' The class to create is named by the assembly_name and class_name attributes; if no
        ' instance comes back, the element is skipped.
        Dim newConnection As IConnection : newConnection = x.CreateInstance("assembly_name", "class_name", Nothing)
        If Not newConnection Is Nothing Then
            Call newConnection.Create(Me, pXmlElement)
            ' Connections are keyed by their own Name, and Hashtable.Add throws if two share a
            ' name.
            m_pConnections.Add(newConnection.Name, newConnection)
        End If
    End Sub
    Private Sub xmlCreateDataset(ByVal pXmlElement As XmlElement)
        If pXmlElement Is Nothing Then Exit Sub
        Dim x As New XML(pXmlElement)
        m_pDataset = x.CreateInstance("assembly_name", "class_name", Nothing)
        If Not m_pDataset Is Nothing Then m_pDataset.Create(Me, x.XMLElement)
    End Sub

End Class
