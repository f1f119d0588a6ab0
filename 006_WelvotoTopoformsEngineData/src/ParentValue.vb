' Fills a column of a row from its parent row. SetValue follows the relation named in the
' definition, reads the listed parent columns, joins their values with hyphens into the target
' column and marks the row dirty. Create must run first, because it loads the relation and column
' list into m_pAttributes, which SetValue reads. A missing setting is only traced at load time and
' becomes an exception when a value is generated. Errors are raised as AppException carrying the
' definition element.
Imports System.Xml
Imports Welvoto.Topoforms.Engine.API

Public Class ParentValue : Implements IValueGenerator

    Protected m_pParent As IObject
    Protected m_pxmlElement As XmlElement
    Protected m_pAttributes As New Hashtable

#Region "IValueGenerator Members"

    ''' <summary>
    ''' Missing relation or columns settings are only logged here, so the definition still loads;
    ''' SetValue refuses to generate a value without them.
    ''' </summary>
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent : m_pxmlElement = XMLElement
        Dim xElement As New XML(XMLElement)
        xElement.SetAttribute(m_pAttributes, "on_update_only", False, "empty")
        xElement.SetAttribute(m_pAttributes, "relation", String.Empty, "empty")
        If m_pAttributes("relation") = String.Empty Then App.Trace(ResMan.GetString("ERR_PARENTVALUE_RELATION"), App.logSeverity.Error, Nothing, XMLElement)
        xElement.SetAttribute(m_pAttributes, "columns", String.Empty, "empty")
        If m_pAttributes("columns") = String.Empty Then App.Trace(ResMan.GetString("ERR_PARENTVALUE_COLUMNS"), App.logSeverity.Error, Nothing, XMLElement)
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
    End Sub
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            ' Falls back from the identifier attribute to the name attribute, then to the
            ' element's tag name.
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
            ' Only a parent that is itself a data object can supply a workspace; otherwise this
            ' returns Nothing.
            Return If(m_pParent Is Nothing OrElse TypeOf m_pParent Is IDataObject = False, Nothing, DirectCast(m_pParent, IDataObject).Workspace)
        End Get
    End Property
    Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
        If column Is Nothing OrElse row Is Nothing Then Exit Sub
        Dim columnList As String() : Dim columnValue, columnName, relation As String
        Dim i As Integer : Dim parentRow As IRow
        Try
            columnValue = String.Empty
            relation = m_pAttributes("relation")
            If relation = String.Empty Then Throw New AppException(ResMan.GetString("ERR_PARENTVALUE_RELATION_").Replace("%0", column.ColumnName), m_pxmlElement)
            ' The relation must be one of the parent relations of the row's table, checked by name
            ' before GetParentRow is asked for it.
            If CType(row.Table, DataTable).ParentRelations.IndexOf(relation) = -1 Then Throw New AppException(ResMan.GetString("ERR_PARENTVALUE_RELATION_NOTEXIST_").Replace("%0", column.ColumnName), m_pxmlElement)
            parentRow = row.GetParentRow(relation)
            ' A row with no parent is left untouched and is not marked dirty.
            If parentRow Is Nothing Then Exit Sub
            columnName = m_pAttributes("columns")
            ' Names are split on commas exactly as written, so spaces around a comma become part
            ' of the column name that is looked up.
            columnList = columnName.Split(",")
            For i = 0 To columnList.Length - 1
                If parentRow.Table(columnList(i)) Is Nothing Then Throw New AppException(ResMan.GetString("ERR_PARENTVALUE_COLUMN_NOTEXIST_").Replace("%0", column.ColumnName), m_pxmlElement)
                ' Each value gets a trailing hyphen: with parent values 5 and X for columns "A,B"
                ' this builds "5-X-".
                columnValue = columnValue & parentRow(columnList(i)) & "-"
            Next i
            ' Split always yields at least one name, so the string ends in a hyphen here, and
            ' dropping the last character turns "5-X-" into "5-X".
            columnValue = columnValue.Substring(0, columnValue.Length - 1)
            row(column.ColumnName) = columnValue
            row.Dirty = True
        Catch exc As AppException
            ' An AppException is rethrown as is, so it is not wrapped a second time; any other
            ' exception is wrapped with the column name.
            Throw exc
        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_PARENTVALUE_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
        End Try
    End Sub

#End Region

End Class
