' Gives a column a new GUID string while it is still empty and leaves existing values alone, so
' rows keep their identifiers. Create loads the optional format setting, which SetValue passes to
' Guid.ToString.
Imports System.Xml
Imports Welvoto.Topoforms.Engine.API

Public Class UniqueIDByGUID : Implements IValueGenerator

    Protected m_pParent As IObject
    Protected m_pxmlElement As XmlElement
    Protected m_pAttributes As New Hashtable

#Region "IValueGenerator Members"

    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent : m_pxmlElement = XMLElement
        Dim xElement As New XML(XMLElement)
        ' format goes straight to Guid.ToString, so it must be a specifier that method accepts,
        ' such as N, D, B, P or X; any other value makes SetValue raise a FormatException.
        xElement.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
        xElement.SetAttribute(m_pAttributes, "format", String.Empty, "empty")
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
    End Sub
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            Return If(m_pAttributes.Contains("identifier"), m_pAttributes("identifier"), If(m_pAttributes.Contains("name"), m_pAttributes("name"), m_pxmlElement.Name))
        End Get
    End Property
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property
    Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IDataObject.Workspace
        Get
            Return If(m_pParent Is Nothing OrElse TypeOf m_pParent Is IDataObject = False, Nothing, DirectCast(m_pParent, IDataObject).Workspace)
        End Get
    End Property
    Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
        If column Is Nothing OrElse row Is Nothing Then Exit Sub
        ' 
        ' Do not generate on update: For example: if category is changed, new ID should not be generated
        '
        If TypeOf row(column.ColumnName) Is DBNull OrElse String.Empty.Equals(Trim(row(column.ColumnName))) Then
            ' Only DBNull or blank values are replaced; unlike the ticks generator, a stored "0"
            ' is kept.
            row(column.ColumnName) = Guid.NewGuid.ToString(m_pAttributes("format"))
        End If
    End Sub

#End Region

End Class
