' Fills a column with the number of rows in a named table that match a where clause. Create stores
' table_name and where_clause from the XML element and traces an error when either is absent.
' SetValue reads them back when the target cell is unset or update_if_not_null is on. It passes
' the clause through UpdateWhereClause with the current row, has the ESRI table behind the named
' table count the matching rows, and writes that count into the cell. Configuration and query
' failures surface as AppException tied to the XML element.
Imports ESRI.ArcGIS.Geodatabase

Namespace Data

    Public Class TableCount
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator
        '# Variables
        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        Protected m_pxmlElement As System.Xml.XmlElement
        Protected m_pAttributes As System.Collections.Hashtable = New System.Collections.Hashtable

        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            '# Register the parent
            m_pParent = Parent
            m_pxmlElement = XMLElement
            Dim pXML As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

            '#### on_update_only
            pXML.SetAttribute(m_pAttributes, "on_update_only", False, "empty")
            '#### update_if_not_null
            pXML.SetAttribute(m_pAttributes, "update_if_not_null", False, "boolean")
            '#### table_name
            pXML.SetAttribute(m_pAttributes, "table_name", String.Empty, "empty")
            If (m_pAttributes("table_name") = String.Empty) Then App.Trace(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLECOUNT_NAME"), App.logSeverity.Error, , XMLElement)
            '#### where_clause
            pXML.SetAttribute(m_pAttributes, "where_clause", String.Empty, "empty")
            ' Missing settings are only traced at load time; SetValue raises the matching
            ' AppException when it runs.
            If (m_pAttributes("where_clause") = String.Empty) Then App.Trace(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLECOUNT_EXPRESSION"), App.logSeverity.Error, , XMLElement)
        End Sub

        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy

        End Sub

        Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                ' Prefers the identifier attribute, then name, then the XML element's tag name.
                If m_pAttributes.Contains("identifier") Then
                    Return m_pAttributes("identifier")
                ElseIf m_pAttributes.Contains("name") Then
                    Return m_pAttributes("name")
                Else
                    Return m_pxmlElement.Name
                End If
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                Try
                    ' Returns the default for an absent key or a lookup that throws.
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                ' Nothing unless a parent exists and implements IDataObject.
                If m_pParent Is Nothing Then Return Nothing
                If Not (TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject) Then Return Nothing
                Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

        Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Exit Sub
            If row Is Nothing Then Exit Sub

            '# Check logic ...
            Try
                Dim _generate As Boolean = False
                ' Same unset test as the spatial query: DBNull, "0" or whitespace-only text
                ' triggers counting, while an existing count such as 7 is kept unless
                ' update_if_not_null is set.
                If TypeOf row(column.ColumnName) Is System.DBNull Then
                    _generate = True
                Else
                    If row(column.ColumnName) = "0" Then
                        _generate = True
                    ElseIf String.Empty.Equals(Trim(row(column.ColumnName))) Then
                        _generate = True
                    End If
                End If

                If _generate OrElse Me.Attribute("update_if_not_null") Then

                    '# Get the dataset in which I want to perform the query on
                    Dim _tableName As String = m_pAttributes("table_name")

                    If _tableName = String.Empty Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLECOUNT_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)

                    '# Get my whereclause
                    Dim _whereClause As String = m_pAttributes("where_clause")

                    If _whereClause = String.Empty Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLECOUNT_EXPRESSION_").Replace("%0", column.ColumnName), m_pxmlElement)

                    '# Get the table within the dataset ...
                    Dim _oTable As Welvoto.Topoforms.Engine.Data.ITable = CType(row.Table, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace.Dataset("").Tables(
                        _tableName)

                    ' The table is looked up in the workspace that owns the row's table; if it is
                    ' not found, the same error as for an empty table_name is raised.
                    If Not (_oTable Is Nothing) Then
                        ' The configured clause is rewritten with the current row before use; an
                        ' empty result ends the call without touching the cell.
                        _whereClause = UpdateWhereClause(row, _whereClause)

                        If _whereClause = String.Empty Then Exit Sub

                        Dim esri_table As Global.ESRI.ArcGIS.Geodatabase.ITable
                        ' Counting runs on the underlying ESRI table, so the clause must be valid
                        ' for that data source.
                        esri_table = CType(_oTable, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable

                        Dim _esriClause As Global.ESRI.ArcGIS.Geodatabase.IQueryFilter = New Global.ESRI.ArcGIS.Geodatabase.QueryFilterClass
                        _esriClause.WhereClause = _whereClause
                        Try
                            ' RowCount returns how many rows match the filter, so 3 matching rows
                            ' store 3. A failing clause is reported with both the clause and the
                            ' column in the message.
                            row(column.ColumnName) = esri_table.RowCount(_esriClause)
                        Catch ex As System.Exception
                            Throw New Welvoto.Topoforms.Engine.API.AppException(ex, Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLECOUNT_WHERECLAUSE_").Replace(
                                "%0", _whereClause).Replace("%1", column.ColumnName),
                                m_pxmlElement)
                        End Try
                    Else
                        Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLECOUNT_NAME_").Replace(
                            "%0", column.ColumnName),
                            m_pxmlElement)
                    End If
                End If
            Catch err As Welvoto.Topoforms.Engine.API.AppException
                ' AppExceptions pass through unchanged; anything else, such as a failed cast of
                ' the row's table, is wrapped with the column name.
                Throw err
            Catch ex As Exception
                Throw New Welvoto.Topoforms.Engine.API.AppException(ex, Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLECOUNT_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
            End Try
        End Sub
    End Class
End Namespace
