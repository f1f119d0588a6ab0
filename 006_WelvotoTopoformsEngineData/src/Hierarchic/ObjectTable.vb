Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Data
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Tool


Namespace Hierarchic

    ''' <summary>
    ''' This class holds the object rows. Parent, child and selection rows of an object
    ''' are loaded by request objects created on demand from the XML node, and the
    ''' group object row of the current user is kept once found.
    ''' </summary>
    Public Class ObjectTable
        Inherits Table
        Implements IObjectTable

        ''' <summary>
        ''' Row requests are built on first use from the table's XML and cached for the table's
        ''' lifetime.
        ''' </summary>
        Protected m_pRequestParentRows As IRowRequest
        Protected m_pRequestChildRows As IRowRequest
        Protected m_pRequestParentSelectionRows As IRowRequest
        Protected m_pRequestChildSelectionRows As IRowRequest
        ''' <summary>
        ''' Set only by GetGroupObjectRow after a successful lookup. Nothing shown clears it, so
        ''' later changes of user or group are not seen.
        ''' </summary>
        Protected m_pGroupObjectRow As IObjectRow = Nothing

        ''' <summary>
        ''' Create/initialize an instance of the table.
        ''' </summary>
        ''' <param name="Parent">Parent object.</param>
        ''' <param name="XMLElement">XML node to load to initialize the object properties.</param>
        ''' <remarks></remarks>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
            MyBase.Create(Parent, XMLElement)

            'Create the XML object, created from the XML element.
            Dim clsXML As XML = New XML(XMLElement)

            ' Field and relation names fall back to these defaults when the XML does not give
            ' them.
            clsXML.SetAttribute(m_pAttributes, "hierarchy_table_name", "hierarchy", "empty")
            clsXML.SetAttribute(m_pAttributes, "object_privilege_table_name", "", "empty")
            clsXML.SetAttribute(m_pAttributes, "object_group_table_name", "", "empty")
            clsXML.SetAttribute(m_pAttributes, "object_id_field_name", "object_id", "empty")
            clsXML.SetAttribute(m_pAttributes, "class_id_field_name", "class_id", "empty")
            clsXML.SetAttribute(m_pAttributes, "created_by_field_name", "created_by", "empty")
            clsXML.SetAttribute(m_pAttributes, "created_field_name", "created", "empty")
            clsXML.SetAttribute(m_pAttributes, "name_field_name", "name", "empty")
            clsXML.SetAttribute(m_pAttributes, "reference_field_name", "reference", "empty")
            clsXML.SetAttribute(m_pAttributes, "statut_field_name", "statut", "empty")
            clsXML.SetAttribute(m_pAttributes, "object_class_relation", "c_fk_object_class", "empty")
            clsXML.SetAttribute(m_pAttributes, "object_hierarchy_relation", "c_fk_object_hierarchy", "empty")
            clsXML.SetAttribute(m_pAttributes, "object_hierarchy_selection_relation", "c_fk_object_hierarchy_selection", "empty")
            clsXML.SetAttribute(m_pAttributes, "user_table_name", "", "empty")

        End Sub

        ''' <summary>
        ''' Release all references held by the object.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Destroy()
            Me.m_pRequestParentRows = Nothing
            Me.m_pRequestChildRows = Nothing
            Me.m_pRequestParentSelectionRows = Nothing
            Me.m_pRequestChildSelectionRows = Nothing
            Me.m_pGroupObjectRow = Nothing
            MyBase.Destroy()
        End Sub

        ''' <summary>
        ''' Create an ObjectRow object and add it to the Rows collection and 
        ''' return a pointer on the row.
        ''' </summary>
        ''' <param name="pClassRow">ObjectClassRow of the class of the object to create.</param>
        ''' <param name="pParentRow">ObjectRow of the Parent table.</param>
        ''' <returns>A ObjectRow object which is a NewRow of this table.</returns>
        ''' <remarks></remarks>
        Public Overloads Function AddNewRow(ByVal pClassRow As IObjectClassRow, ByVal pParentRow As IObjectRow) As IObjectRow Implements IObjectTable.AddNewRow
            ' Without a class row, no object row is added.
            If pClassRow Is Nothing Then Return Nothing

            ' Calls the inherited parameterless AddNewRow and casts the result to ObjectRow.
            Dim pObjectRow As ObjectRow = CType(Me.AddNewRow(), ObjectRow)


            If Not pObjectRow Is Nothing Then
                pObjectRow.ClassID = pClassRow.ClassID
                ' Stored lowercased, the same form GetGroupObjectRow uses to find the user's
                ' object row.
                pObjectRow.CreatedBy = LCase(System.Windows.Forms.SystemInformation.UserName)
                ' Local time from the machine clock.
                pObjectRow.Created = Now

                ' Create parent Hierachy
                If Not pParentRow Is Nothing AndAlso pClassRow.Hierarchy > 0 Then
                    ' Get the hierarchy table named by the class row
                    Dim pHierarchyTable As IHierarchyTable = CType(Me.DataSet.Tables(CType(pClassRow.HierarchyTableName, String)), IHierarchyTable)
                    ' Hierarchy and privilege rows are made only when a parent row is given and
                    ' the class has Hierarchy > 0. The table is the one named by the class row.
                    If Not pHierarchyTable Is Nothing Then
                        ' Checked first because a selection table is also an IHierarchyTable; the
                        ' direct link gets selection id 0.
                        If TypeOf pHierarchyTable Is IHierarchySelectionTable Then
                            Dim pHierarchySelectionTable As IHierarchySelectionTable = CType(pHierarchyTable, IHierarchySelectionTable)
                            pHierarchySelectionTable.AddNewRow(pParentRow, pObjectRow, 0)
                        Else
                            pHierarchyTable.AddNewRow(pParentRow, pObjectRow)

                            ' Now we add selection to the child
                            Dim pHierarchySelectionRow As IHierarchySelectionRow
                            ' The child joins every selection of its parent with the same
                            ' SelectionID. For example, a parent in selections 4 and 9 gives the
                            ' child two selection rows.
                            For Each pHierarchySelectionRow In pParentRow.GetHierarchySelectionRows()
                                Dim pHierarchySelectionTable As IHierarchySelectionTable = CType(pHierarchySelectionRow.Table, IHierarchySelectionTable)
                                pHierarchySelectionTable.AddNewRow(pParentRow, pObjectRow, pHierarchySelectionRow.SelectionID)
                            Next
                        End If
                    End If

                    ' Create parent privileges
                    ' first copy the privilege of the parent
                    Dim pPrivilegeRow As IObjectPrivilegeRow
                    ' Each parent privilege is copied to the new object with the same group and
                    ' role.
                    For Each pPrivilegeRow In pParentRow.GetPrivilegeRows()
                        Dim pPrivilegeTable As IObjectPrivilegeTable = CType(pPrivilegeRow.Table, IObjectPrivilegeTable)
                        pPrivilegeTable.AddNewRow(pPrivilegeRow.IdGroup, pPrivilegeRow.IdRole, False, pObjectRow)
                    Next
                End If

                ' update matching rows in current table.
                ' Custom Relations are updated automatically because they
                ' point on the rowancestor.
                ' But the other relation, no, they created on the fly.
                Dim pRelation As IRelation
                ' Runs even without a parent row. It adds a custom row for every custom relation
                ' whose class_guid is empty or equals the class GUID.
                For Each pRelation In ChildRelations
                    ' Verify and Create the CustomRows (if necessary) ...
                    If TypeOf pRelation Is ICustomRelation Then
                        CType(pRelation, ICustomRelation).CreateCustomRow(pObjectRow, pClassRow.ClassGUID)
                    End If
                Next
            End If

            Return pObjectRow
        End Function

        ''' <summary>
        ''' Get the ObjectRow object of the currently connected user GroupObjectRow.
        ''' </summary>
        ''' <returns>A pointer to the GroupObjectRow related Row.</returns>
        ''' <remarks>
        ''' Finds the main row for the group of the current user. This row could be considered as the privilege
        ''' row default row
        ''' </remarks>
        Public Function GetGroupObjectRow() As IObjectRow Implements IObjectTable.GetGroupObjectRow
            Try
                Dim roleRows() As IRow
                ' The lookup runs only until a group row is cached.
                If Me.m_pGroupObjectRow Is Nothing Then
                    Dim pObjectCustomTable As IObjectCustomTable = CType(Me.Workspace.Dataset("").Tables.Item(Me.Attribute("user_table_name")), IObjectCustomTable)
                    Dim pObjectClassTable As IObjectClassTable = CType(Me.Workspace.Dataset("").Tables.Item(Me.Workspace.Dataset("").Attribute("object_class_table_name")), IObjectClassTable)
                    Dim strClassGUID As String = CType(pObjectCustomTable.Attribute("class_guid"), String)
                    Dim pClassRow As IObjectClassRow = pObjectClassTable.ClassRow(strClassGUID)

                    ' dans la table ObjectTable on doit trouver la location à laquelle on peut se connecter!
                    Dim pObjectRows() As IRow = Me.Select(Me.m_pAttributes.Item("name_field_name") & "='" & Replace(LCase(System.Windows.Forms.SystemInformation.UserName), "'", "''") & "' AND " & Me.m_pAttributes.Item("class_id_field_name") & "=" & pClassRow.ClassID, "", -1)
                    ' The user's object row is the first row whose name equals the lowercased
                    ' Windows user name and whose class is the user table's class.
                    If pObjectRows.Length = 0 Then Return Nothing 'ERR_NO_GROUP_OBJECT_ROW
                    Dim pObjectRow As IObjectRow = CType(pObjectRows(0), IObjectRow)

                    ' the ObjectRow corresponding to the GROUP can be found on the ParentRow of the  userObjectRow. 
                    roleRows = pObjectRow.GetParentRows
                    ' The group is the first parent row of the user's object row; other parents
                    ' are ignored.
                    If roleRows.Length = 0 Then Return Nothing 'ERR_NO_GROUP_OBJECT_ROW
                    ' SO ONLY ONE roleRow should be returned:
                    Me.m_pGroupObjectRow = CType(roleRows(0), IObjectRow)
                End If

                Return Me.m_pGroupObjectRow

            Catch ex As Exception
                ' Any failure, such as a missing table or class row, returns Nothing and caches
                ' nothing, so the next call tries again.
                Return Nothing


            End Try
        End Function


        ''' <summary>
        ''' Get a ObjectRow object with identifier refer to the parameter ObjectID.
        ''' </summary>
        ''' <param name="objectId">ObjectId column value</param>
        ''' <value></value>
        ''' <returns>A pointer on the ObjectRow object with the identifier ObjectID.</returns>
        ''' <remarks></remarks>
        Public Function GetObjectRow(ByVal objectId As Decimal) As IObjectRow Implements IObjectTable.GetObjectRow
            ' Always try to avoid using Select methods as much as possible because very demanding 
            ' of CPU time.
            Dim pDataRows() As DataRow
            ' Uses the DataTable.Select overload directly, and only the first match is returned.
            pDataRows = DirectCast(Me, DataTable).Select(CStr(Me.m_pAttributes.Item("object_id_field_name")) & "=" & objectId)
            If pDataRows.Length = 0 Then Return Nothing
            Return CType(pDataRows(0), IObjectRow)
        End Function

        ''' <summary>
        ''' Returns an empty array when no request can be built, so callers can loop without a
        ''' Nothing check.
        ''' </summary>
        Friend Function GetParentRows(ByVal objectRow As IObjectRow) As IRow()
            CreateRequestParentRows()
            If (Me.m_pRequestParentRows Is Nothing) Then Return New IRow(-1) {}
            Return Me.m_pRequestParentRows.GetRows(objectRow)
        End Function

        Friend Function GetChildRows(ByVal objectRow As IObjectRow) As IRow()
            CreateRequestChildRows()
            If (Me.m_pRequestChildRows Is Nothing) Then Return New IRow(-1) {}
            Return Me.m_pRequestChildRows.GetRows(objectRow)
        End Function

        Friend Function GetParentSelectionRows(ByVal objectRow As IObjectRow) As IRow()
            CreateRequestParentSelectionRows()
            If (Me.m_pRequestParentSelectionRows Is Nothing) Then Return New IRow(-1) {}
            Return Me.m_pRequestParentSelectionRows.GetRows(objectRow)
        End Function

        Friend Function GetChildSelectionRows(ByVal objectRow As IObjectRow) As IRow()
            CreateRequestChildSelectionRows()
            If (Me.m_pRequestChildSelectionRows Is Nothing) Then Return New IRow(-1) {}
            Return Me.m_pRequestChildSelectionRows.GetRows(objectRow)
        End Function

        ''' <summary>
        ''' If the instance cannot be created, the field stays Nothing and every later call tries
        ''' again.
        ''' </summary>
        Protected Sub CreateRequestParentRows()
            If Me.m_pRequestParentRows Is Nothing Then
                If m_pXmlElement Is Nothing Then Exit Sub

                Dim pXML As XML = New XML(m_pXmlElement)
                pXML.XMLElement = CType(pXML.LoadReferenceTag("request_parent_rows_node", True, False, True), XmlElement)
                Me.m_pRequestParentRows = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)

                'call Create() so methods are available.
                If Not m_pRequestParentRows Is Nothing Then
                    ' Create must run before the first GetRows call.
                    Me.m_pRequestParentRows.Create(Me, pXML.XMLElement)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same lazy pattern as CreateRequestParentRows, using request_child_rows_node.
        ''' </summary>
        Protected Sub CreateRequestChildRows()
            If Me.m_pRequestChildRows Is Nothing Then
                If m_pXmlElement Is Nothing Then Exit Sub

                Dim pXML As XML = New XML(m_pXmlElement)
                pXML.XMLElement = CType(pXML.LoadReferenceTag("request_child_rows_node", True, False, True), XmlElement)
                Me.m_pRequestChildRows = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)

                'call Create() so methods are available.
                If Not m_pRequestChildRows Is Nothing Then
                    Me.m_pRequestChildRows.Create(Me, pXML.XMLElement)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same lazy pattern, using request_parent_selection_rows_node.
        ''' </summary>
        Protected Sub CreateRequestParentSelectionRows()
            If Me.m_pRequestParentSelectionRows Is Nothing Then
                If m_pXmlElement Is Nothing Then Exit Sub

                Dim pXML As XML = New XML(m_pXmlElement)
                pXML.XMLElement = CType(pXML.LoadReferenceTag("request_parent_selection_rows_node", True, False, True), XmlElement)
                Me.m_pRequestParentSelectionRows = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)

                'call Create() so methods are available.
                If Not m_pRequestParentSelectionRows Is Nothing Then
                    Me.m_pRequestParentSelectionRows.Create(Me, pXML.XMLElement)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same lazy pattern, using request_child_selection_rows_node.
        ''' </summary>
        Protected Sub CreateRequestChildSelectionRows()
            If Me.m_pRequestChildSelectionRows Is Nothing Then
                If m_pXmlElement Is Nothing Then Exit Sub

                Dim pXML As XML = New XML(m_pXmlElement)
                pXML.XMLElement = CType(pXML.LoadReferenceTag("request_child_selection_rows_node", True, False, True), XmlElement)
                Me.m_pRequestChildSelectionRows = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)

                'call Create() so methods are available.
                If Not m_pRequestChildSelectionRows Is Nothing Then
                    Me.m_pRequestChildSelectionRows.Create(Me, pXML.XMLElement)
                End If
            End If
        End Sub

    End Class
End Namespace
