' Fills a column of a form row with a value looked up in another table: among the source rows that
' match a where clause, it takes the one with the highest value in a "max" column. Create must run
' first, because it stores the XML element and copies its settings into m_pAttributes, with
' defaults. It also logs an error for each required setting that is missing. SetValue later reads
' those settings and finds the source table in the row's own dataset. It rewrites the where clause
' from the current row, sorts the matching rows in descending order through an ArcGIS TableSort,
' and copies the first row's column_name value into the target column.
Imports Exceptions = Welvoto.Topoforms.Engine.API.AppException
Imports ESRI.ArcGIS.Geodatabase

Namespace Data
    Public Class MaxFromTable
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

#Region "Globals declaration" 'Only Global Variables can be declared in this Region!

        ''' <summary>
        ''' Parent object passed to Create; Workspace returns a value only when this object
        ''' implements IDataObject.
        ''' </summary>
        Protected m_pParent As Engine.IObject
        Protected m_pxmlElement As System.Xml.XmlElement
        ''' <summary>
        ''' Settings read from the XML element, keyed by attribute name; Attribute, Identifier and
        ''' SetValue all read them from here.
        ''' </summary>
        Protected m_pAttributes As New Collections.Hashtable

#End Region

        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            Me.m_pParent = Parent
            Me.m_pxmlElement = XMLElement

            With New Engine.API.XML(XMLElement)
                Call .SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
                Call .SetAttribute(m_pAttributes, "update_on_load", False, "boolean")
                Call .SetAttribute(m_pAttributes, "table_name", String.Empty, "empty")
                ' A missing setting is only traced here, so configuration still loads; SetValue
                ' throws when it meets the same gap.
                If m_pAttributes.Item("table_name") = String.Empty Then _
                    Welvoto.Topoforms.Engine.App.Trace(ResMan.GetString("ERR_TABLEVALUE_NAME"), Engine.App.logSeverity.Error, , XMLElement)
                Call .SetAttribute(m_pAttributes, "max_column_name", String.Empty, "empty")
                If m_pAttributes.Item("max_column_name") = String.Empty Then _
                    Welvoto.Topoforms.Engine.App.Trace(ResMan.GetString("ERR_TABLEVALUE_COLUMNNAME"), Engine.App.logSeverity.Error, , XMLElement)
                Call .SetAttribute(m_pAttributes, "column_name", String.Empty, "empty")
                If m_pAttributes.Item("column_name") = String.Empty Then _
                    Welvoto.Topoforms.Engine.App.Trace(ResMan.GetString("ERR_TABLEVALUE_COLUMNNAME"), Engine.App.logSeverity.Error, , XMLElement)
                Call .SetAttribute(m_pAttributes, "where_clause", String.Empty, "empty")
                If m_pAttributes.Item("where_clause") = String.Empty Then _
                    Welvoto.Topoforms.Engine.App.Trace(ResMan.GetString("ERR_TABLEVALUE_EXPRESSION"), Engine.App.logSeverity.Error, , XMLElement)
            End With
        End Sub

        Public Sub Destroy() Implements Engine.Data.IValueGenerator.Destroy
        End Sub

        Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                ' Lookup order is the identifier attribute, then name, then the XML element's tag
                ' name.
                If m_pAttributes.Contains("identifier") Then _
                    Return CStr(m_pAttributes.Item("identifier"))

                If m_pAttributes.Contains("name") Then _
                    Return CStr(m_pAttributes.Item("name"))

                Return m_pxmlElement.Name
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.Data.IValueGenerator.Attribute
            Get
                Try
                    ' An absent key and any lookup error both give back the caller's default, so
                    ' reading a setting never throws.
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes.Item(Name)
                Catch : Return [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As Engine.Data.IWorkspace Implements Engine.Data.IValueGenerator.Workspace
            Get
                If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Engine.Data.IDataObject Then Return Nothing
                Return CType(m_pParent, Engine.Data.IDataObject).Workspace
            End Get
        End Property

        Public Sub SetValue(ByVal column As Engine.Data.IColumn, ByVal row As Engine.Data.IRow) Implements Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Exit Sub
            If row Is Nothing Then Exit Sub
            ' While the form is loading, the column is left untouched unless update_on_load is
            ' true.
            If Me.Attribute("update_on_load") = False _
                And Welvoto.Topoforms.Engine.App.CurrentFormStatus = Welvoto.Topoforms.Engine.App.enumFormStatus.IsLoading Then Exit Sub
            ' Declared outside the inner Try so the Finally can release the cursor on every exit,
            ' including the early Exit Subs.
            Dim pCursor As ICursor = Nothing

            Try
                Dim pTable As Engine.Data.ITable
                Dim pWhereClause As String
                Dim pSrcCol As String, pSrcMaxCol As String
                Dim pSrcTable As String

                Try
                    pSrcTable = CStr(m_pAttributes.Item("table_name"))
                    ' Each required setting is checked again at call time, and every error message
                    ' names the target column through the %0 placeholder.
                    If pSrcTable = String.Empty Then Throw New Exceptions(ResMan.GetString("ERR_TABLEVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                    pSrcCol = CStr(m_pAttributes.Item("column_name"))
                    If pSrcCol = String.Empty Then Throw New Exceptions(ResMan.GetString("ERR_TABLEVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                    pSrcMaxCol = CStr(m_pAttributes.Item("max_column_name"))
                    If pSrcMaxCol = String.Empty Then Throw New Exceptions(ResMan.GetString("ERR_TABLEVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                    pWhereClause = CStr(m_pAttributes.Item("where_clause"))
                    If pWhereClause = String.Empty Then Throw New Exceptions(ResMan.GetString("ERR_TABLEVALUE_EXPRESSION_").Replace("%0", column.ColumnName), m_pxmlElement)

                    ' The source table is looked up by name in the same dataset as the row being
                    ' filled.
                    pTable = row.Table.Workspace.Dataset.Tables(pSrcTable)
                    If pTable Is Nothing Then Throw New Exceptions(ResMan.GetString("ERR_TABLEVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                    If pTable.Column(pSrcCol) Is Nothing Then Throw New Exceptions(ResMan.GetString("ERR_COLUMNVALUE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)

                    ' When the rewritten clause is empty, no query runs and the target keeps its
                    ' current value.
                    pWhereClause = Engine.Data.modGlobal.UpdateWhereClause(row, pWhereClause)
                    If pWhereClause = String.Empty Then Exit Sub

                    Dim pQF As IQueryFilter = New QueryFilter
                    pQF.WhereClause = pWhereClause

                    ' The casts need pTable to be the ESRI-backed table type; any other
                    ' implementation raises an invalid cast.
                    Dim pDS As IDataset = CType(CType(pTable, Engine.ESRI.Data.ITable).ESRITable, IDataset)
                    Dim pFWS As IFeatureWorkspace = CType(pDS.Workspace, IFeatureWorkspace)
                    Dim pESRItable As ITable = CType(CType(pTable, Engine.ESRI.Data.ITable).ESRITable, ITable)
                    Dim tableSort As ITableSort = New TableSort
                    With tableSort
                        .Table = pESRItable
                        ' Sorting descending on the max column puts the largest value first, so
                        ' only the cursor's first row is read. For example, if the matching rows
                        ' have max values 3, 7 and 5, the row with 7 supplies column_name.
                        .Fields = pSrcMaxCol & "," & pSrcCol
                        .Ascending(pSrcMaxCol) = False
                        .QueryFilter = pQF
                        .Sort(Nothing)
                    End With
                    pCursor = tableSort.Rows
                    Dim pRow As IRow = pCursor.NextRow()
                    ' When no source row matches, the target column is left unchanged and Dirty is
                    ' not set.
                    If pRow Is Nothing Then
                        Exit Sub
                    Else
                        row.Item(column.ColumnName) = pRow.Value(pESRItable.FindField(pSrcCol))
                        row.Dirty = True
                    End If
                Catch ex As Exception
                    Throw ex
                End Try
            Finally
                If Not pCursor Is Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(pCursor) Then Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            End Try
        End Sub
    End Class
End Namespace
