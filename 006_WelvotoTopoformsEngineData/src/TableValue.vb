' Fills a column by looking up a value in another table of the workspace dataset. SetValue runs a
' where clause against that table and copies the named field from the first matching row, or
' DBNull when nothing matches. Create loads table_name, column_name, where_clause and the update
' flags into m_pAttributes and only traces missing settings; SetValue turns them into
' AppException. By default a column that already holds a value is kept, and nothing happens while
' a form is loading. The update_if_not_null and update_on_load flags lift these limits.
Imports System.Xml
Imports Welvoto.Topoforms.Engine.API

Public Class TableValue : Implements IValueGenerator

    Protected m_pParent As IObject
    Protected m_pxmlElement As XmlElement
    Protected m_pAttributes As New Hashtable

#Region "IValueGenerator Members"

    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent : m_pxmlElement = XMLElement
        Dim xElement As New XML(XMLElement)
        xElement.SetAttribute(m_pAttributes, "on_update_only", False, "empty")
        ' Both flags are read as booleans and default to False, so both limits in SetValue apply
        ' unless the definition turns them on.
        xElement.SetAttribute(m_pAttributes, "update_if_not_null", False, "boolean")
        xElement.SetAttribute(m_pAttributes, "update_on_load", False, "boolean")
        xElement.SetAttribute(m_pAttributes, "table_name", String.Empty, "empty")
        If m_pAttributes("table_name") = String.Empty Then App.Trace(ResMan.GetString("ERR_TABLEVALUE_NAME"), App.logSeverity.Error, Nothing, XMLElement)
        xElement.SetAttribute(m_pAttributes, "column_name", String.Empty, "empty")
        If m_pAttributes("column_name") = String.Empty Then App.Trace(ResMan.GetString("ERR_TABLEVALUE_COLUMNNAME"), App.logSeverity.Error, Nothing, XMLElement)
        xElement.SetAttribute(m_pAttributes, "where_clause", String.Empty, "empty")
        If m_pAttributes("where_clause") = String.Empty Then App.Trace(ResMan.GetString("ERR_TABLEVALUE_EXPRESSION"), App.logSeverity.Error, Nothing, XMLElement)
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
        ' While the form is loading, stored values are kept unless update_on_load is set.
        If Me.Attribute("update_on_load") = False And App.CurrentFormStatus = App.enumFormStatus.IsLoading Then Exit Sub
        Try
            ' The lookup runs only when the target is DBNull, equal to "0" or blank, or when
            ' update_if_not_null forces it. The Date test comes first, so a date is never compared
            ' with "0".
            If TypeOf row(column.ColumnName) Is DBNull OrElse (Not TypeOf row(column.ColumnName) Is Date AndAlso row(column.ColumnName) = "0") OrElse String.Empty.Equals(Trim(row(column.ColumnName))) OrElse Me.Attribute("update_if_not_null") Then
                Dim tableName As String = m_pAttributes("table_name")
                If tableName = String.Empty Then Throw New AppException(ResMan.GetString("ERR_TABLEVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                Dim fieldName As String = m_pAttributes("column_name")
                If fieldName = String.Empty Then Throw New AppException(ResMan.GetString("ERR_TABLEVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                Dim expression As String = m_pAttributes("where_clause")
                If expression = String.Empty Then Throw New AppException(ResMan.GetString("ERR_TABLEVALUE_EXPRESSION_").Replace("%0", column.ColumnName), m_pxmlElement)
                ' The source table is found by name in the dataset of the row's workspace; a
                ' missing table or field fails before any query runs.
                Dim pTable As ITable = row.Table.Workspace.Dataset("").Tables(tableName)
                If pTable Is Nothing Then Throw New AppException(ResMan.GetString("ERR_TABLEVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                If pTable(fieldName) Is Nothing Then Throw New AppException(ResMan.GetString("ERR_COLUMNVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)


                ' The clause is passed through UpdateWhereClause together with the current row; an
                ' empty result ends the call without touching the row.
                expression = UpdateWhereClause(row, expression)
                If expression = String.Empty Then Exit Sub
                Dim rows() As IRow
                Try
                    ' With several matches only the first row is used, in whatever order Select
                    ' returns them, since no sort is given.
                    rows = pTable.Select(expression, "", -1)
                    ' No match clears the column to DBNull and still marks the row dirty, so a
                    ' previously found value does not linger.
                    If rows.Length = 0 Then row(column.ColumnName) = DBNull.Value : row.Dirty = True : Exit Sub
                Catch ex As Exception
                    ' Query failures are reported with the expression that was actually run and
                    ' with the column name.
                    Throw New AppException(ex, ResMan.GetString("ERR_TABLEVALUE_WHERECLAUSE_").Replace("%0", expression).Replace("%1", column.ColumnName), m_pxmlElement)
                End Try
                row(column.ColumnName) = rows(0)(fieldName)
                row.Dirty = True
            End If
        Catch exc As AppException
            Throw exc
        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_TABLEVALUE_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
        End Try
    End Sub

#End Region

End Class
