' Four configuration-driven helpers for row access, each built by Create from an XML element and a
' parent object. Create copies the element's attributes into a Hashtable, which Attribute and
' Identifier read back. RowRequest and QueryTable resolve a table by dataset and table name
' through the parent's workspace; RowRequest adds new rows to it, while QueryTable selects rows
' and can drop rows that repeat a column value. QueryTable can also use a pluggable IFilter whose
' where clause gets [field] placeholders filled from a given row, and the clause is restored after
' each query. LookupTable maps values both ways between source and replace entries read from child
' elements, with special tags for null and a fallback. Create must run first, because the other
' members read state that only Create sets.
Option Strict On

Imports Welvoto.Topoforms.Engine.Data
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.XML
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Core
Imports Welvoto.Topoforms.Engine.Xml.XPath

Namespace Global.Welvoto.Topoforms.Engine.Tool
    ''' <summary>the base class of a RowRequest - need to be inhirated</summary>
    Public Class RowRequest
        Implements IRowRequest

        ''' <summary>
        ''' Parent given to Create; Workspace reaches the workspace only through it, so table
        ''' resolution depends on what is stored here.
        ''' </summary>
        Protected m_pParent As IObject
        Protected m_pXmlElement As System.Xml.XmlElement
        ''' <summary>
        ''' Attribute values copied from the XML element in Create, keyed by attribute name and read
        ''' back through Attribute and Identifier.
        ''' </summary>
        Protected m_pAttributes As New Hashtable
        ''' <summary>
        ''' Set in Create; stays Nothing when the dataset or table lookup fails, and CreateRow then
        ''' reports that.
        ''' </summary>
        Protected m_pTable As ITable

        ''' <summary>init specific attributes and look for TableName</summary>
        Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IRowRequest.Create
            ' Parent and element are stored before resolving the table because Workspace and the
            ' error messages below read them.
            m_pParent = Parent
            m_pXmlElement = XMLElement
            Dim pXml As New API.XML(XMLElement)

            Try


                pXml.SetAttribute(m_pAttributes, "dataset_name", String.Empty, "empty")
                pXml.SetAttribute(m_pAttributes, "table_name", Nothing, "empty")

                ' Resolution chains Workspace, Dataset and Table; a Nothing workspace makes this
                ' throw a NullReferenceException, which falls to the general handler below and is
                ' only traced.
                m_pTable = Me.Workspace.Dataset(CStr(Me.Attribute("dataset_name"))).Table(CStr(Me.Attribute("table_name")))

                ' The missing-table AppException is caught at once by the handler below and
                ' traced, so this error does not leave Create and m_pTable stays Nothing.
                If m_pTable Is Nothing Then
                    Throw New AppException(ResMan.GetString("ERR_TOOL_TABLE_NOT_FOUND_").Replace("%0", CStr(Me.Attribute("table_name"))), m_pXmlElement, MessageBoxIcon.Error)
                End If

            Catch e As AppException
                App.Trace(e, App.logSeverity.Error)
            Catch e As Exception
                App.Trace(ResMan.GetString("ERR_TOOL_GET_RELATION_ERROR_"), App.logSeverity.Error, Nothing, m_pXmlElement, CStr(Me.Attribute("relation_name")), e.Message)
            End Try
        End Sub

        ''' <summary>nothing to destroy</summary>
        Public Sub Destroy() Implements IRowRequest.Destroy
            'nothing to do
        End Sub

        ''' <summary>Optional Shortname to identify object</summary>
        Public ReadOnly Property Identifier() As String Implements IRowRequest.Identifier
            Get
                ' Precedence is identifier, then name, then the element's tag name; a table
                ' holding only a name entry returns that name.
                If m_pAttributes.Contains("identifier") Then
                    Return CStr(m_pAttributes.Item("identifier"))
                ElseIf m_pAttributes.Contains("name") Then
                    Return CStr(m_pAttributes.Item("name"))
                Else
                    ' Reads the stored element, so calling Identifier before Create throws a
                    ' NullReferenceException when neither entry exists.
                    Return m_pXmlElement.Name
                End If
            End Get
        End Property

        ''' <summary>Returns Value of this Property</summary>
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IRowRequest.Attribute
            Get
                ' Hashtable.Contains throws ArgumentNullException for a Nothing key; the Catch
                ' turns that into the default as well, so a bad key reads like a missing one.
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes.Item(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ''' <summary>owner workspace</summary>
        Public ReadOnly Property Workspace() As IWorkspace Implements IRowRequest.Workspace
            Get
                ' Without a parent that is an Data.IDataObject this is Nothing, and table resolution in
                ' Create then fails.
                If (m_pParent Is Nothing) OrElse Not (TypeOf m_pParent Is Data.IDataObject) Then Return Nothing
                Return CType(m_pParent, Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' returns the attached data row
        ''' </summary>
        ''' <param name="pRow">Row</param>
        ''' <returns>the requested Row</returns>
        ''' <remarks>
        '''  prequisites: none
        '''  poststate: none
        ''' </remarks>
        Public Function GetRow(ByVal pRow As IRow) As IRow Implements IRowRequest.GetRow
            Return Nothing
        End Function

        ''' <summary>
        '''  returns all Linked data row
        ''' </summary>
        ''' <param name="pRow">Row</param>
        ''' <returns>the requested Rows</returns>
        ''' <remarks>
        '''  prequisites: none
        '''  poststate: none
        ''' </remarks>
        Public Function GetRows(ByVal pRow As IRow) As IRow() Implements IRowRequest.GetRows
            Return Nothing
        End Function

        ''' <summary>
        '''  create a new Row if this reference supports this function
        ''' </summary>
        ''' <param name="pRow">Row</param>
        ''' <returns>the new Row</returns>
        ''' <remarks>
        '''  prequisites: none
        '''  poststate: none
        ''' </remarks>
        Public Function CreateRow(ByVal pRow As IRow) As IRow Implements IRowRequest.CreateRow
            ' Create only traced the lookup failure, so the missing table is raised here, when a
            ' caller actually needs it.
            If Me.m_pTable Is Nothing Then
                Throw New AppException(ResMan.GetString("ERR_TOOL_TABLE_NOT_FOUND_").Replace("%0", CStr(m_pAttributes.Item("table_name"))), m_pXmlElement)
            End If
            ' The new row comes from the resolved table alone; the pRow argument plays no part in
            ' it.
            Return Me.m_pTable.AddNewRow()
        End Function

        ''' <summary>
        '''  updates the relation, if necessary
        '''  fills the foregin key of the dependent row
        ''' </summary>
        ''' <param name="pRow1">1st Row</param>
        ''' <param name="pRow2">2nd Row</param>
        ''' <remarks>
        '''  prequisites: none
        '''  poststate: none
        ''' </remarks>
        Public Sub UpdateRelation(ByVal pRow1 As IRow, ByVal pRow2 As IRow) Implements IRowRequest.UpdateRelation

        End Sub

    End Class

    ''' <summary>
    ''' implementing a simple comparer table
    ''' </summary>
    Public Class LookupTable
        Implements ILookupTable

        'tag used in XMLfile to determin that Value should be treated as "Value does not contain any value"
        Private Const c_null_tag As String = "@null@"
        ''' <summary>
        ''' Marks the fallback entry: its replace value answers any unmatched input in ReplaceValue,
        ''' and SourceValue maps a replace value whose source is this tag to Nothing.
        ''' </summary>
        Private Const c_else_tag As String = "@else@"

        Protected m_pParent As IObject
        Protected m_pxmlElement As System.Xml.XmlElement
        Protected m_pAttributes As New Hashtable
        ''' <summary>
        ''' Forward map from lowercased source text (or the null tag) to the replace value, filled
        ''' by CreateLookupTable.
        ''' </summary>
        Protected m_lookupSource As New Hashtable
        ''' <summary>
        ''' Reverse map from lowercased replace text to the source value; only keys are lowercased,
        ''' stored values keep their case.
        ''' </summary>
        Protected m_lookupReplace As New Hashtable

        ''' <summary>create lookup structure</summary>
        Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements ILookupTable.Create
            m_pParent = Parent
            m_pxmlElement = XMLElement
            ' Runs after the element is stored because CreateLookupTable reads its children from
            ' the field.
            CreateLookupTable()
        End Sub

        ''' <summary>nothing to destroy</summary>
        Public Sub Destroy() Implements ILookupTable.Destroy
            'nothing do to
        End Sub

        ''' <summary>Optional Shortname to identify object</summary>
        Public ReadOnly Property Identifier() As String Implements ILookupTable.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then
                    Return CStr(m_pAttributes.Item("identifier"))
                ElseIf m_pAttributes.Contains("name") Then
                    Return CStr(m_pAttributes.Item("name"))
                Else
                    Return m_pxmlElement.Name
                End If
            End Get
        End Property

        ''' <summary>returns value of a attached property</summary>
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements ILookupTable.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes.Item(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ''' <summary>owner workspace</summary>
        Public ReadOnly Property Workspace() As IWorkspace Implements ILookupTable.Workspace
            Get
                If (m_pParent Is Nothing) OrElse Not (TypeOf m_pParent Is Data.IDataObject) Then Return Nothing
                Return CType(m_pParent, Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>looks up the replace Value of a Value</summary>
        Public ReadOnly Property ReplaceValue(ByVal sourceValue As Object) As Object Implements ILookupTable.ReplaceValue
            Get
                ' Nothing returns Nothing, while DBNull is looked up under the null tag, so an
                ' entry whose source is @null@ can map database nulls.
                If sourceValue Is Nothing Then Return Nothing
                Try
                    Dim objValue As Object
                    If TypeOf (sourceValue) Is DBNull Then
                        objValue = CType(m_lookupSource.Item(c_null_tag), Object)
                    Else
                        ' Keys were stored lowercased, so matching ignores case: with source "Yes"
                        ' and replace "1", both "YES" and "yes" give "1". Non-strings match by
                        ' their ToString text.
                        objValue = CType(m_lookupSource.Item(sourceValue.ToString.ToLower), Object)
                    End If
                    ' Fallback chain: exact entry, then the @else@ entry, then the input
                    ' unchanged. With entries a→Alpha and @else@→Other, ReplaceValue("b") is
                    ' "Other"; without the else entry it is "b".
                    If objValue Is Nothing Then objValue = CType(m_lookupSource.Item(c_else_tag), Object)
                    If objValue Is Nothing Then objValue = CType(sourceValue, Object)
                    ' A replace value written as @null@ becomes DBNull. If CStr cannot convert the
                    ' value it throws, and the handlers below return the input unchanged.
                    If CStr(objValue) = c_null_tag Then objValue = DBNull.Value
                    Return CType(objValue, Object)
                Catch e As AppException
                    Return CType(sourceValue, Object)
                Catch e As Exception
                    Return CType(sourceValue, Object)
                End Try

            End Get
        End Property

        ''' <summary>looks up the source Value of a Value</summary>
        Public ReadOnly Property SourceValue(ByVal replaceValue As Object) As Object Implements ILookupTable.SourceValue
            Get
                If replaceValue Is Nothing Then Return Nothing
                Try
                    Dim objValue As Object
                    ' Reverse lookup uses the same keying: the null tag for DBNull, else
                    ' lowercased text.
                    If TypeOf (replaceValue) Is DBNull Then
                        objValue = CType(m_lookupReplace.Item(c_null_tag), Object)
                    Else
                        objValue = CType(m_lookupReplace.Item(replaceValue.ToString.ToLower), Object)
                    End If
                    ' Unlike ReplaceValue there is no else fallback here: an unknown value comes
                    ' back unchanged, a value whose source was @else@ gives Nothing because the
                    ' fallback has no single source, and @null@ gives DBNull.
                    If objValue Is Nothing Then
                        Return CType(replaceValue, Object)
                    ElseIf CStr(objValue) = c_else_tag Then
                        Return Nothing
                    ElseIf CStr(objValue) = c_null_tag Then
                        Return DBNull.Value
                    End If
                    Return CType(objValue, Object)
                Catch e As AppException
                    Return CType(replaceValue, Object)
                Catch e As Exception
                    Return CType(replaceValue, Object)
                End Try
            End Get
        End Property

        ''' <summary>creates a new Lookup Table</summary>
        Private Sub CreateLookupTable()
            ' Without an element or children both maps stay empty, and ReplaceValue and
            ' SourceValue then hand inputs back unchanged.
            If m_pxmlElement Is Nothing Then Exit Sub
            If Not m_pxmlElement.HasChildNodes Then Exit Sub

            Dim pXMLnode As System.Xml.XmlNode
            ' One helper is reused for every entry by swapping its XMLElement inside the loop.
            Dim pXML As API.XML = New API.XML(Nothing)

            Dim objSource, objReplace As Object
            For Each pXMLnode In m_pxmlElement.ChildNodes
                ' Only element children become entries; text, comment and other node kinds are
                ' passed over.
                If pXMLnode.NodeType = System.Xml.XmlNodeType.Element Then
                    pXML.XMLElement = CType(pXMLnode, System.Xml.XmlElement)
                    ' LoadTag for source receives c_else_tag as its last argument, while replace
                    ' receives Nothing; the fallback handling in ReplaceValue and SourceValue keys
                    ' on that tag.
                    objSource = pXML.LoadTag("source", "empty", False, False, True, c_else_tag)
                    objReplace = pXML.LoadTag("replace", "empty", True, False, True, Nothing)
                    ' The ignore flags let an entry serve one direction only, e.g. two sources
                    ' sharing one replace value, where only one may enter the reverse map.
                    ' Hashtable.Add throws ArgumentException on a duplicate lowercased key, and
                    ' nothing here catches it, so it leaves Create.
                    If Not CType(pXML.LoadTag("ignore_on_source", "boolean", False, False, True, False), Boolean) Then m_lookupSource.Add(objSource.ToString.ToLower, objReplace)
                    If Not CType(pXML.LoadTag("ignore_on_replace", "boolean", False, False, True, False), Boolean) Then m_lookupReplace.Add(objReplace.ToString.ToLower, objSource)
                End If
            Next


        End Sub

    End Class

    ''' <summary>implementing a simple filter for use in IRowRequest objects</summary>
    Public Class QueryFilter
        Implements IFilter

        Protected m_pParent As IObject
        Protected m_pXmlElement As System.Xml.XmlElement
        Protected m_pAttributes As New Hashtable

        ''' <summary>create filter</summary>
        Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IFilter.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement
            Dim pXML As New API.XML(XMLElement)
            ' WhereClause and SortOrder read these two entries back with String.Empty as the
            ' default when they are absent.
            pXML.SetAttribute(m_pAttributes, "where_clause", Nothing, "empty")
            pXML.SetAttribute(m_pAttributes, "sort_order", Nothing, "empty")
        End Sub

        ''' <summary>nothing to destroy</summary>
        Public Sub Destroy() Implements IFilter.Destroy
            'nothing to do
        End Sub

        ''' <summary>returns the identifier of this instance</summary>
        Public ReadOnly Property Identifier() As String Implements IFilter.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then
                    Return CStr(m_pAttributes.Item("identifier"))
                ElseIf m_pAttributes.Contains("name") Then
                    Return CStr(m_pAttributes.Item("name"))
                Else
                    Return m_pXmlElement.Name
                End If
            End Get
        End Property

        ''' <summary>returns value of a attached property</summary>
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IFilter.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes.Item(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ''' <summary>owner workspace</summary>
        Public ReadOnly Property Workspace() As IWorkspace Implements IFilter.Workspace
            Get
                If (m_pParent Is Nothing) OrElse Not (TypeOf m_pParent Is Data.IDataObject) Then Return Nothing
                Return CType(m_pParent, Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>returns an optional where clause</summary>
        Public Property WhereClause() As String Implements IFilter.WhereClause
            Get
                Return CStr(Me.Attribute("where_clause", String.Empty))
            End Get
            Set(ByVal Value As String)
                ' The setter writes into the same table, so Attribute("where_clause") sees the new
                ' text; QueryTable relies on this to swap in a filled clause and then restore the
                ' template.
                m_pAttributes.Item("where_clause") = Value
            End Set
        End Property

        ''' <summary>returns an optional sort clause (sort order)</summary>
        Public Property SortOrder() As String Implements IFilter.SortOrder
            Get
                Return CStr(Me.Attribute("sort_order", String.Empty))
            End Get
            Set(ByVal Value As String)
                m_pAttributes.Item("sort_order") = Value
            End Set
        End Property

        ''' <summary>check if a row is filtered or not</summary>
        Public Function IsFiltered(ByVal pRow As IRow) As Boolean Implements IFilter.IsFiltered
            Throw New System.NotSupportedException()
        End Function

    End Class

    ''' <summary>implementing a simple Query for all records of a table</summary>
    Public Class QueryTable
        Implements IRowRequest

        Protected m_pParent As IObject
        Protected m_pXmlElement As System.Xml.XmlElement
        Protected m_pAttributes As New Hashtable
        Protected m_pTable As ITable
        ''' <summary>
        ''' Optional filter built from the query_node element; when Nothing, GetRows selects the
        ''' whole table with no where clause or sort order.
        ''' </summary>
        Protected m_pFilter As IFilter

        ''' <summary>init specific attributes and look for TableName and FilterXMLNode</summary>
        Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IRowRequest.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement
            Dim pXML As New API.XML(XMLElement)
            pXML.SetAttribute(m_pAttributes, "dataset_name", String.Empty, "empty")
            pXML.SetAttribute(m_pAttributes, "table_name", Nothing, "empty")
            ' Names the column GetRows uses to drop rows with repeated values; an empty value
            ' keeps every row.
            pXML.SetAttribute(m_pAttributes, "column_distinct", String.Empty, "empty")

            Try

                ' Same resolution as in RowRequest; on failure the error is traced, m_pTable stays
                ' Nothing, GetRow returns Nothing and GetRows an empty array.
                m_pTable = Me.Workspace.Dataset(CStr(Me.Attribute("dataset_name"))).Table(CStr(Me.Attribute("table_name")))

                If m_pTable Is Nothing Then
                    Throw New AppException(ResMan.GetString("ERR_TOOL_TABLE_NOT_FOUND_").Replace("%0", CStr(Me.Attribute("table_name"))), m_pXmlElement, MessageBoxIcon.Error)
                End If

            Catch e As AppException
                App.Trace(e, App.logSeverity.Error)
            Catch e As Exception
                App.Trace(ResMan.GetString("ERR_TOOL_GET_TABLE_ERROR_"), App.logSeverity.Error, Nothing, m_pXmlElement, CStr(Me.Attribute("relation_name")), e.Message)
            End Try

            ' The filter is built after, and regardless of, table resolution; when no node comes
            ' back for query_node, CreateFilter leaves m_pFilter Nothing.
            CreateFilter(CType(pXML.LoadReferenceTag("query_node", False, False, True), System.Xml.XmlElement))

        End Sub

        ''' <summary>nothing to destroy</summary>
        Public Sub Destroy() Implements IRowRequest.Destroy
            'nothing to do
        End Sub

        ''' <summary>Optional Shortname to identify object</summary>
        Public ReadOnly Property Identifier() As String Implements IRowRequest.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then
                    Return CStr(m_pAttributes.Item("identifier"))
                ElseIf m_pAttributes.Contains("name") Then
                    Return CStr(m_pAttributes.Item("name"))
                Else
                    Return m_pXmlElement.Name
                End If
            End Get
        End Property

        ''' <summary>returns value of a attached property</summary>
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IRowRequest.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes.Item(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ''' <summary>owner workspace</summary>
        Public ReadOnly Property Workspace() As IWorkspace Implements IRowRequest.Workspace
            Get
                If (m_pParent Is Nothing) OrElse Not (TypeOf m_pParent Is Data.IDataObject) Then Return Nothing
                Return CType(m_pParent, Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>first Row of a query</summary>
        Public Function GetRow(ByVal pRow As IRow) As IRow Implements IRowRequest.GetRow
            If Me.m_pTable Is Nothing Then Return Nothing
            Dim apRows() As IRow = Me.GetRows(pRow)
            ' Only the first selected row is returned, so the filter's sort order decides which
            ' row that is.
            If apRows.Length > 0 Then Return apRows(0)
            Return Nothing
        End Function

        ''' <summary>
        '''  returns all queried rows
        ''' </summary>
        ''' <param name="pRow">Row</param>
        ''' <returns>the requested Rows</returns>
        ''' <remarks>
        '''  prequisites: none
        '''  poststate: none
        ''' </remarks>
        Public Function GetRows(ByVal pRow As IRow) As IRow() Implements IRowRequest.GetRows
            Try
                ' Starts as an empty array (upper bound -1) so a missing table yields zero rows
                ' rather than Nothing.
                Dim apRows(-1) As IRow
                If Not (Me.m_pTable Is Nothing) Then
                    If Me.m_pFilter Is Nothing Then
                        apRows = Me.m_pTable.Select("", "", -1)
                    Else
                        ' The template is saved because UpdateWhereClause overwrites the filter's
                        ' clause with placeholders filled in; the Finally restores it even if
                        ' Select throws, otherwise the next call would find no [field] markers and
                        ' reuse this row's values.
                        Dim sWhere As String = Me.m_pFilter.WhereClause
                        Try
                            Me.UpdateWhereClause(pRow)
                            apRows = Me.m_pTable.Select(Me.m_pFilter.WhereClause, Me.m_pFilter.SortOrder, -1)
                        Finally
                            Me.m_pFilter.WhereClause = sWhere
                        End Try
                    End If
                End If

                Dim sColumn As String = CStr(Me.m_pAttributes.Item("column_distinct"))
                ' Both conditions are evaluated because And does not short-circuit; rows are
                ' reduced only when a column is named and rows exist.
                If sColumn.Length > 0 And apRows.Length > 0 Then
                    'remove Rows which are equal
                    Dim pRowsDistinct(-1) As IRow
                    Dim bExists As Boolean = False
                    Dim iCount As Long = 0
                    Dim i As Long
                    Dim j As Long
                    ' Keeps the first row for each distinct column value in original order: values
                    ' A, B, A, C keep rows 1, 2 and 4. Every row is compared with every kept row,
                    ' so cost grows with rows times distinct values.
                    For i = 0 To apRows.Length - 1
                        For j = 0 To pRowsDistinct.Length - 1
                            If API.Data.IsEqual(apRows(CInt(i)).Item(sColumn), pRowsDistinct(CInt(j)).Item(sColumn)) Then
                                bExists = True
                                Exit For
                            End If
                        Next
                        If Not bExists Then
                            ' The first hit allocates a one-element array; each later hit grows it
                            ' by one with ReDim Preserve, which copies the existing elements.
                            If iCount = 0 Then
                                ReDim pRowsDistinct(CInt(iCount))
                            Else
                                ReDim Preserve pRowsDistinct(CInt(iCount))
                            End If
                            System.Array.Copy(apRows, i, pRowsDistinct, iCount, 1L)
                            iCount += 1
                        End If
                        ' Reset for each outer row; without it, one duplicate would suppress every
                        ' later row.
                        bExists = False
                    Next
                    Return pRowsDistinct
                Else
                    Return apRows
                End If
            Catch e As System.Exception
                ' Any failure in selection or comparison is traced and an empty array returned, so
                ' callers get an array rather than an exception.
                App.Trace(ResMan.GetString("ERR_TOOL_GET_TABLE_ERROR_"), App.logSeverity.Error, Nothing, m_pXmlElement, CStr(Me.Attribute("table_name")), e.Message)
                Return New IRow(-1) {}
            End Try

        End Function

        ''' <summary>
        '''  create a new Row if this reference supports this function
        ''' </summary>
        ''' <param name="pRow">Row</param>
        ''' <returns>the new Row</returns>
        ''' <remarks>
        '''  prequisites: none
        '''  poststate: none
        ''' </remarks>
        Public Function CreateRow(ByVal pRow As IRow) As IRow Implements IRowRequest.CreateRow
            ' A query does not create rows, so callers get Nothing here.
            Return Nothing
        End Function

        ''' <summary>
        '''  updates the relation, if necessary
        '''  fills the foregin key of the dependent row
        ''' </summary>
        ''' <param name="pRow1">1st Row</param>
        ''' <param name="pRow2">2nd Row</param>
        ''' <remarks>
        '''  prequisites: none
        '''  poststate: none
        ''' </remarks>
        Public Sub UpdateRelation(ByVal pRow1 As IRow, ByVal pRow2 As IRow) Implements IRowRequest.UpdateRelation
            'do nothing
        End Sub

        ''' <summary>create filter</summary>
        Protected Sub CreateFilter(ByVal pXMLElement As System.Xml.XmlElement)
            If pXMLElement Is Nothing Then Exit Sub
            Dim pXML As New API.XML(pXMLElement)
            ' The filter class is chosen at run time from the node's assembly_name and class_name
            ' attributes; CType throws InvalidCastException if the instance is not an IFilter, and
            ' a Nothing instance leaves no filter.
            m_pFilter = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IFilter)
            If Not m_pFilter Is Nothing Then
                ' The filter gets this QueryTable as parent and the same node, so its where_clause
                ' and sort_order come from that node.
                m_pFilter.Create(CType(Me, IObject), pXMLElement)
            End If
        End Sub

        ''' <summary>replace named contents (with []) of where clause by row value</summary>
        Private Sub UpdateWhereClause(ByVal pRow As IRow)
            ' Without a row the placeholders are left in the clause as written.
            If pRow Is Nothing Then Exit Sub
            Dim sFieldName As String
            Dim iStart, iEnd, iNext As Integer
            Dim sWhere As String = Me.m_pFilter.WhereClause
            ' InStr is 1-based and returns 0 when nothing is found, so the loop runs only while
            ' both brackets are present.
            iStart = InStr(sWhere, "[")
            iEnd = InStr(sWhere, "]")
            Do While iStart <> 0 And iEnd <> 0
                ' For "ID = [KEY]", iStart is 6 and iEnd is 10; the 0-based Substring(6, 3) yields
                ' "KEY", the text between the brackets.
                sFieldName = sWhere.Substring(iStart, iEnd - iStart - 1)
                Dim sValue As String = CStr(pRow.Item(sFieldName))
                ' Doubling single quotes keeps a value inside one quoted literal: O'Neil in
                ' '[NAME]' becomes 'O''Neil'.
                sValue = sValue.Replace("'", "''")
                ' Only the current placeholder is replaced, and the search continues after the
                ' inserted value. The loop runs until no "[" or no "]" remains after it.
                sWhere = sWhere.Substring(0, iStart - 1) + sValue + sWhere.Substring(iEnd)
                ' With KEY = 42 the clause becomes "ID = 42"; iNext = 6 + 2 = 8 is the 1-based
                ' position just after the value, so brackets inside the inserted value are never
                ' scanned.
                iNext = iStart + sValue.Length
                iStart = InStr(iNext, sWhere, "[")
                iEnd = InStr(iNext, sWhere, "]")
            Loop
            ' GetRows reads this filled clause for Select and afterwards puts the saved template
            ' back.
            Me.m_pFilter.WhereClause = sWhere
        End Sub

    End Class
End Namespace
