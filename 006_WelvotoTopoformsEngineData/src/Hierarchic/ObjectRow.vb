' Represents one object row in a hierarchy held in ADO.NET tables, and keeps its related rows in
' step with it: a class-specific custom row, hierarchy rows linking it to parents, hierarchy
' selection rows and privilege rows. Update, Delete, Undo, Copy, Move and Link each act on this
' row and then on those related rows in a fixed order, and notify parent ObjectRow instances
' through the OnChild events. Column, table and relation names all come from attributes of the
' owning table, so every field access depends on that configuration. Privilege checks combine the
' current group row's role with per-object privilege rows, and searches by class walk parents or
' children recursively.
Imports Welvoto.Topoforms.Engine.API

Namespace Hierarchic

    Public Class ObjectRow
        Inherits Row
        Implements IObjectRow, IObjectRowEvents


#Region "Members"
#Region "Events"
        ''' <summary>
        ''' These events are raised only through the Protected Raise helpers below, which other
        ''' ObjectRow instances call on their parents. OnChildAdd fires on create, Link and
        ''' two-argument Move. OnChildAddAfter fires on indexed Move. OnChildRemove fires on both
        ''' Moves. OnChildRemoved fires after Delete and two-argument Move. OnChildUpdate fires
        ''' after a successful update of an existing row.
        ''' </summary>
        Public Event OnChildAdd(ByVal childRow As IObjectRow) Implements IObjectRowEvents.OnChildAdd
        Public Event OnChildAddAfter(ByVal childRow As IObjectRow, ByVal newIndex As Integer) Implements IObjectRowEvents.OnChildAddAfter
        Public Event OnChildRemove(ByVal childRow As IObjectRow) Implements IObjectRowEvents.OnChildRemove
        Public Event OnChildRemoved() Implements IObjectRowEvents.OnChildRemoved
        Public Event OnChildUpdate(ByVal childRow As IObjectRow) Implements IObjectRowEvents.OnChildUpdate
#End Region
#End Region

#Region "Contructors"
        ''' <summary>
        ''' Called by the DataTable's row factory with the builder it supplies. No state of its own
        ''' is set up here, because all values live in the underlying DataRow columns.
        ''' </summary>
        Public Sub New(ByVal rb As System.Data.DataRowBuilder)
            MyBase.New(rb)
        End Sub
#End Region


#Region "Functions"
        ''' <summary>
        ''' Saves the object row first, then its custom row, then, for a new object only, its
        ''' hierarchy, selection and privilege rows. Each stage runs only if the previous one
        ''' returned a non-zero result. A failure rolls back what the earlier stages did. The
        ''' returned value is the last stage's result, and 0 means failure.
        ''' </summary>
        Public Overrides Function Update(Optional ByVal bUpdateOnDirty As Boolean = False) As Integer
            Dim custom As IObjectCustomRow
            Dim parentHierarchyRow As IHierarchyRow
            Dim parentHierarchyRows As IRow()
            Dim parentHierarchySelectionRow As IHierarchySelectionRow
            Dim parentHierarchySelectionRows As IRow()
            Dim [error] As AppException
            Dim bAdded As Boolean
            Dim nRes As Integer
            Dim privilegeRows As IRow()
            Dim privilege As IObjectPrivilegeRow

            ' Deleted or detached rows skip all related-row handling and go straight to the base
            ' update.
            If Me.RowState = DataRowState.Deleted OrElse Me.RowState = DataRowState.Detached Then
                Return MyBase.Update(False)
            End If

            ' RowState is read before MyBase.Update because the base update may change it. bAdded
            ' selects between the creation path and the modification path below.
            bAdded = (Me.RowState = DataRowState.Added)

            ' Related rows are gathered before anything is saved, so the same arrays serve both
            ' the rollback and the follow-up writes.
            parentHierarchyRows = Me.GetHierarchyRows()
            parentHierarchySelectionRows = Me.GetHierarchySelectionRows()
            privilegeRows = Me.GetPrivilegeRows()

            custom = Me.GetCustomRow()

            ' [error] keeps only the first failure, because later catches check it before
            ' assigning. It is rethrown at the end, after any rollback or delete has already run.
            [error] = Nothing

            Try
                nRes = MyBase.Update(False)
            Catch ex As AppException
                [error] = ex
                nRes = 0
            Catch ex As Exception
                [error] = New AppException(ex)
                nRes = 0
            End Try

            ' A zero result means the object row was not saved. For a new row, this row, its
            ' custom row and both kinds of hierarchy rows are reverted. For an existing row,
            ' nothing further happens.
            If nRes = 0 Then
                If bAdded Then
                    Trace.Assert(False, "Object not successfully created")
                    Undo()
                    If Not custom Is Nothing Then custom.Undo()
                    For Each parentHierarchyRow In parentHierarchyRows
                        parentHierarchyRow.Undo()
                    Next
                    For Each parentHierarchySelectionRow In parentHierarchySelectionRows
                        parentHierarchySelectionRow.Undo()
                    Next
                End If
            Else
                ' The custom row is saved with Me passed in, and its result replaces nRes. When
                ' there is no custom row, nRes keeps the base result.
                Try
                    If Not custom Is Nothing Then
                        nRes = custom.Update(Me)
                    End If
                Catch ex As AppException
                    If [error] Is Nothing Then [error] = ex
                    nRes = 0
                Catch ex As Exception
                    If [error] Is Nothing Then [error] = New AppException(ex)
                    nRes = 0
                End Try

                ' If the custom save failed for a new object, the related rows are reverted and
                ' the object row itself is deleted. For an existing object, nothing is rolled
                ' back.
                If nRes = 0 Then
                    If bAdded Then
                        custom.Undo()
                        For Each parentHierarchyRow In parentHierarchyRows
                            parentHierarchyRow.Undo()
                        Next
                        For Each parentHierarchySelectionRow In parentHierarchySelectionRows
                            parentHierarchySelectionRow.Undo()
                        Next
                        Delete()
                    Else
                        Trace.Assert(False, "Custom not successfully updated")
                    End If
                Else
                    ' Only after both the object row and the custom row are saved does a new
                    ' object get its links written. Each hierarchy row has its relation ID updated
                    ' from Me before saving. nRes ends up holding the result of the last row saved
                    ' in these loops.
                    If bAdded Then
                        Try
                            For Each parentHierarchyRow In parentHierarchyRows
                                parentHierarchyRow.UpdateRelationID(Nothing, Me)
                                nRes = CType(parentHierarchyRow, IRow).Update()
                            Next

                            For Each parentHierarchySelectionRow In parentHierarchySelectionRows
                                parentHierarchySelectionRow.UpdateRelationID(Nothing, Me)
                                ' A selection row whose SelectionID is still 0 takes this object's
                                ' ID. For example, a new object with ObjectID 57 is written with
                                ' SelectionID 57 on such a row.
                                If parentHierarchySelectionRow.SelectionID = 0 Then
                                    parentHierarchySelectionRow.SelectionID = Me.ObjectID
                                End If
                                nRes = CType(parentHierarchySelectionRow, IRow).Update()
                            Next

                            ' Privilege rows are saved against this object's ObjectID.
                            For Each privilege In privilegeRows
                                nRes = privilege.Update(Me.ObjectID)
                            Next

                        Catch ex As AppException
                            If [error] Is Nothing Then [error] = ex
                            nRes = 0
                        Catch ex As Exception
                            If [error] Is Nothing Then [error] = New AppException(ex)
                            nRes = 0
                        End Try

                        ' If any hierarchy, selection or privilege save failed, the newly created
                        ' object row is deleted.
                        If nRes = 0 Then
                            Trace.Assert(False, "Hierarchy not successfully created")
                            Me.Delete()
                        Else
                            Dim parentRow As IObjectRow
                            ' Hierarchy parents are told about the new child. Only when there are
                            ' none are the parents reached through selection rows notified
                            ' instead.
                            Dim parentRows As IRow() = Me.GetParentRows()
                            For Each parentRow In parentRows
                                If TypeOf parentRow Is ObjectRow Then DirectCast(parentRow, ObjectRow).RaiseOnChildAdd(Me)
                            Next
                            If parentRows.Length = 0 Then
                                For Each parentRow In Me.GetParentSelectionRows()
                                    If TypeOf parentRow Is ObjectRow Then DirectCast(parentRow, ObjectRow).RaiseOnChildAdd(Me)
                                Next
                            End If
                        End If

                    Else
                        ' An existing object that saved successfully notifies each of its
                        ' hierarchy parents with OnChildUpdate.
                        Dim parentRow As IObjectRow
                        For Each parentRow In Me.GetParentRows()
                            If TypeOf parentRow Is ObjectRow Then DirectCast(parentRow, ObjectRow).RaiseOnChildUpdate(Me)
                        Next
                    End If
                End If
            End If

            If Not [error] Is Nothing Then
                Throw [error]
            End If

            Update = nRes

        End Function

        ''' <summary>
        ''' Duplicates this object and its whole subtree under parent, and returns the new row. It
        ''' returns Nothing when parent is Nothing.
        ''' </summary>
        Public Overridable Function Copy(ByVal parent As IObjectRow) As IObjectRow Implements IObjectRow.Copy
            If parent Is Nothing Then Return Nothing
            Try
                Dim objectTable As IObjectTable
                Dim classRow As IObjectClassRow
                Dim resultRow As IObjectRow
                Dim customRow As IObjectCustomRow
                Dim newRow As IObjectRow
                Dim newCustomRow As IObjectCustomRow
                Dim childRows As IRow()
                Dim childRow As IObjectRow
                objectTable = DirectCast(parent.Table, IObjectTable)
                classRow = Me.GetObjectClassRow()
                ' The copy is created in the parent's table with this row's class. Its name is
                ' made unique among the parent's children, starting from this row's name.
                newRow = objectTable.AddNewRow(classRow, parent)
                newRow.Name = Me.GenerateUniqueName(parent, classRow, Me.Name, "child_name_exist")
                customRow = newRow.GetCustomRow()
                newCustomRow = Me.GetCustomRow()
                ' Passes this row's custom row to CopyItemValue on the new row's custom row, so
                ' the copy carries the class-specific values.
                CType(customRow, IRow).CopyItemValue(newCustomRow)
                ' Children are copied only if the new row was saved. Each recursive Copy places a
                ' child under the new row, so the subtree is duplicated depth-first.
                If CType(newRow, IRow).Update() > 0 Then
                    childRows = Me.GetChildRows()
                    For Each childRow In childRows
                        childRow.Copy(newRow)
                    Next
                End If
                resultRow = newRow
                Return resultRow
            Catch ex As AppException
                Throw ex
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Reparents this object from oldParent to newParent. It returns Me, or Nothing when either
        ''' parent is missing.
        ''' </summary>
        Public Overridable Function Move(ByVal oldParent As IObjectRow, ByVal newParent As IObjectRow) As IObjectRow Implements IObjectRow.Move
            If oldParent Is Nothing OrElse newParent Is Nothing Then Return Nothing
            Dim parentHierarchyRow As IHierarchyRow

            ' Only the first hierarchy row pointing at oldParent is moved. OnChildAdd on the new
            ' parent fires before OnChildRemove on the old one. If no hierarchy row matches,
            ' neither event is raised.
            For Each parentHierarchyRow In Me.GetHierarchyRows()
                If parentHierarchyRow.ParentID = oldParent.ObjectID Then
                    parentHierarchyRow.Move(newParent)
                    If TypeOf newParent Is ObjectRow Then DirectCast(newParent, ObjectRow).RaiseOnChildAdd(Me)
                    If TypeOf oldParent Is ObjectRow Then DirectCast(oldParent, ObjectRow).RaiseOnChildRemove(Me)
                    Exit For
                End If
            Next

            Dim parentHierarchySelectionRow As IHierarchySelectionRow
            Dim parentHierarchySelectionRows As IRow()

            ' Selection rows under oldParent are deleted rather than moved. They are then rebuilt
            ' from the new parent: for each selection row the new parent has, a new row with the
            ' same SelectionID links newParent to this object and is saved at once.
            parentHierarchySelectionRows = Me.GetHierarchySelectionRows()

            For Each parentHierarchySelectionRow In parentHierarchySelectionRows
                If parentHierarchySelectionRow.ParentID = oldParent.ObjectID Then
                    parentHierarchySelectionRow.Delete()
                End If
            Next

            Dim selectionTable As IHierarchySelectionTable
            Dim newRow As IHierarchySelectionRow
            parentHierarchySelectionRows = newParent.GetHierarchySelectionRows()

            For Each parentHierarchySelectionRow In parentHierarchySelectionRows
                selectionTable = CType(parentHierarchySelectionRow.Table, IHierarchySelectionTable)
                newRow = selectionTable.AddNewRow(newParent, Me, parentHierarchySelectionRow.SelectionID)
                CType(newRow, IRow).Update()
            Next

            ' OnChildRemoved on the old parent fires last, even when no hierarchy row matched.
            If TypeOf oldParent Is ObjectRow Then DirectCast(oldParent, ObjectRow).RaiseOnChildRemoved()

            Move = Me
        End Function

        ''' <summary>
        ''' This overload differs from the two-argument Move in three ways: removal is reported
        ''' before the add, the add goes through OnChildAddAfter with newIndex, and the first
        ''' selection row under oldParent is moved instead of deleted and rebuilt. Each loop raises
        ''' its own remove/add pair. An object linked to oldParent by both a hierarchy row and a
        ''' selection row therefore raises the pair twice. OnChildRemoved is not raised here.
        ''' </summary>
        Public Overridable Function Move(ByVal oldParent As IObjectRow, ByVal newParent As IObjectRow, ByVal newIndex As Integer) As IObjectRow Implements IObjectRow.Move
            If oldParent Is Nothing OrElse newParent Is Nothing Then Return Nothing
            Dim parentHierarchyRow As IHierarchyRow


            For Each parentHierarchyRow In Me.GetHierarchyRows()
                If parentHierarchyRow.ParentID = oldParent.ObjectID Then
                    parentHierarchyRow.Move(newParent)
                    If TypeOf oldParent Is ObjectRow Then DirectCast(oldParent, ObjectRow).RaiseOnChildRemove(Me)
                    If TypeOf newParent Is ObjectRow Then DirectCast(newParent, ObjectRow).RaiseOnChildAdd(Me, newIndex)
                    Exit For
                End If
            Next


            Dim parentHierarchySelectionRows As IRow()
            Dim parentHierarchySelectionRow As IHierarchySelectionRow
            parentHierarchySelectionRows = Me.GetHierarchySelectionRows()

            For Each parentHierarchySelectionRow In parentHierarchySelectionRows
                If parentHierarchySelectionRow.ParentID = oldParent.ObjectID Then
                    parentHierarchySelectionRow.Move(newParent)
                    If TypeOf oldParent Is ObjectRow Then DirectCast(oldParent, ObjectRow).RaiseOnChildRemove(Me)
                    If TypeOf newParent Is ObjectRow Then DirectCast(newParent, ObjectRow).RaiseOnChildAdd(Me, newIndex)
                    Exit For
                End If
            Next

            Move = Me
        End Function

        Public Overridable Function Link(ByVal parent As IObjectRow) As IObjectRow Implements IObjectRow.Link
            If parent Is Nothing Then Return Nothing
            Dim hierarchyTable As IHierarchyTable
            Dim newHierarchyRow As IHierarchyRow
            Dim parentHierarchyRow As IHierarchyRow

            For Each parentHierarchyRow In Me.GetHierarchyRows()
                ' Returning Nothing rather than Me lets callers tell that the link was refused.
                If parent.ObjectID = parentHierarchyRow.ParentID Then Return Nothing 'On ne peut avoir deux liens simultanés
            Next

            If Not parent Is Nothing Then
                ' The hierarchy table is looked up by the hierarchy_table_name attribute. If the
                ' DataSet lacks it, no hierarchy row is created, but the selection links, the
                ' reference count and the event still proceed.
                hierarchyTable = CType(DirectCast(Me, DataRow).Table.DataSet.Tables.Item(m_pParent.Attribute("hierarchy_table_name")), IHierarchyTable)
                If Not hierarchyTable Is Nothing Then
                    newHierarchyRow = hierarchyTable.AddNewRow(parent, Me)
                    If newHierarchyRow Is Nothing Then Return Nothing
                    CType(newHierarchyRow, IRow).Update()
                End If

                Dim parentHierarchySelectionRows As IRow()
                Dim parentHierarchySelectionRow As IHierarchySelectionRow
                Dim newHierarchySelectionRow As IHierarchySelectionRow
                parentHierarchySelectionRows = parent.GetHierarchySelectionRows()

                ' For every selection row the parent has, a matching selection row with the same
                ' SelectionID is added for this object and saved. If any add returns Nothing, Link
                ' returns Nothing at once: rows saved before it stay, and Reference is not
                ' incremented.
                For Each parentHierarchySelectionRow In parentHierarchySelectionRows
                    newHierarchySelectionRow = CType(parentHierarchySelectionRow.Table, IHierarchySelectionTable).AddNewRow(parent, Me, parentHierarchySelectionRow.SelectionID)
                    If newHierarchySelectionRow Is Nothing Then Return Nothing
                    CType(newHierarchySelectionRow, IRow).Update()
                Next


                ' Reference counts the parents this object is linked under. Referenced treats a
                ' count above 1 as shared, and Delete(parent) then only unlinks instead of
                ' destroying. For example, an object at 1 linked again goes to 2.
                Me.Reference += 1

                Dim objectParent As ObjectRow = TryCast(parent, ObjectRow)
                If Not objectParent Is Nothing Then objectParent.RaiseOnChildAdd(Me)
            End If

            Link = Me
        End Function
        ''' <summary>
        ''' The parameterless DataRow Delete is routed to Delete(Nothing). That removes the object
        ''' and all its related rows, whatever its reference count.
        ''' </summary>
        Public Overloads Overrides Sub Delete()
            If Me.RowState = DataRowState.Detached Then
                Trace.Assert(False, "Just to see when arrive")
                Exit Sub
            End If
            Me.Delete(Nothing)
        End Sub

        ''' <summary>
        ''' Either destroys the object with its subtree and related rows, or only removes its link
        ''' to parent when it is shared. OnChildRemoved is then raised on parent in both cases.
        ''' </summary>
        Public Overridable Overloads Sub Delete(ByVal parent As IObjectRow) Implements IObjectRow.Delete
            If Me.RowState = DataRowState.Detached Then
                Trace.Assert(False, "Just to see when arrive")
                Exit Sub
            End If
            Dim parentHierarchyRow As IHierarchyRow
            Dim parentHierarchyRows As IRow()
            Dim parentHierarchySelectionRows As IRow()

            ' Both link arrays are captured before anything is deleted. The loops below therefore
            ' work on the rows that existed at the start.
            parentHierarchyRows = Me.GetHierarchyRows()
            parentHierarchySelectionRows = Me.GetHierarchySelectionRows()

            Try
                ' A full delete happens when no parent is given or the object is not shared. For
                ' example, Reference 1 under parent P deletes everything. Reference 3 under P only
                ' removes the P link and drops Reference to 2.
                If parent Is Nothing OrElse Not Me.Referenced Then
                    ' Children are deleted with Me as their parent. A child shared with other
                    ' parents only loses its link to this object, while an unshared child is
                    ' deleted recursively.
                    For Each child As IObjectRow In Me.GetChildRows()
                        child.Delete(Me)
                    Next

                    Dim customRow As IObjectCustomRow

                    customRow = Me.GetCustomRow()
                    If Not customRow Is Nothing Then
                        customRow.Delete()
                    End If

                    For Each parentHierarchyRow In parentHierarchyRows
                        parentHierarchyRow.Delete()
                    Next
                    For Each parentHierarchyRow In parentHierarchySelectionRows
                        parentHierarchyRow.Delete()
                    Next

                    Dim privilege As IObjectPrivilegeRow

                    For Each privilege In Me.GetPrivilegeRows()
                        privilege.Delete()
                    Next

                    ' The base row is deleted last, after children, custom row, hierarchy rows,
                    ' selection rows and privileges.
                    MyBase.Delete()
                    If Not parent Is Nothing Then DirectCast(parent, ObjectRow).RaiseOnChildRemoved()
                Else
                    ' Only the first hierarchy row and the first selection row pointing at parent
                    ' are deleted. The decremented Reference is then persisted through the base
                    ' Update.
                    For Each parentHierarchyRow In parentHierarchyRows
                        If parentHierarchyRow.ParentID = parent.ObjectID Then
                            parentHierarchyRow.Delete()
                            Exit For
                        End If
                    Next
                    For Each parentHierarchyRow In parentHierarchySelectionRows
                        If parentHierarchyRow.ParentID = parent.ObjectID Then
                            parentHierarchyRow.Delete()
                            Exit For
                        End If
                    Next
                    Me.Reference -= 1
                    MyBase.Update()
                    If Not parent Is Nothing Then DirectCast(parent, ObjectRow).RaiseOnChildRemoved()
                End If
            Catch ex As AppException
                Throw ex
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Decides whether the current group holds at least role IdRole on this object. It returns
        ''' False when the table has no group row.
        ''' </summary>
        Public Overrides Function HasPrivilege(ByVal IdRole As Decimal) As Boolean
            Dim objectTable As IObjectTable = CType(DirectCast(Me, DataRow).Table, IObjectTable)
            Dim groupRow As IObjectRow = objectTable.GetGroupObjectRow()
            If groupRow Is Nothing Then Return False
            Dim groupCustom As IObjectCustomGroupRow = CType(groupRow.GetCustomRow(), IObjectCustomGroupRow)

            ' Class 220 ignores per-object privileges and compares the group's role with a fixed
            ' 3, not with the requested IdRole. Class 200 always grants.
            If Me.ClassID = 220 Then
                Return groupCustom.IdRole >= 3
            ElseIf Me.ClassID = 200 Then
                Return True
            End If

            Dim privilegeTable As IObjectPrivilegeTable = CType(DirectCast(Me, DataRow).Table.DataSet.Tables.Item(m_pParent.Attribute("object_privilege_table_name")), IObjectPrivilegeTable)

            ' Privilege rows are filtered on both this object's ID and the group's ID, using the
            ' column names configured on the privilege table. For example, object 57 and group 4
            ' give "<object column>=57 AND <group column>=4".
            Dim select_condition As String = CStr(privilegeTable.Attribute("object_id_field_name") & "=" & Me.ObjectID & " AND " & privilegeTable.Attribute("id_group_field_name") & "=" & groupRow.ObjectID)

            Dim privileges As IRow() = CType(privilegeTable, ITable).Select(select_condition)

            ' With no privilege row for this group, a class 211 object with a recorded creator
            ' grants access only when the current Windows user name matches CreatedBy, ignoring
            ' case. Any other object falls back to the group's role.
            If privileges.Length = 0 Then
                If CreatedBy <> String.Empty And Me.ClassID = 211 Then
                    Return LCase(CreatedBy) = LCase(System.Windows.Forms.SystemInformation.UserName)
                Else
                    Return groupCustom.IdRole >= IdRole
                End If
            End If

            ' Only the first matching privilege row counts. For example, a row with IdRole 3
            ' grants a request for 2 or 3 and refuses 4.
            Dim privilege As ObjectPrivilegeRow = CType(privileges(0), ObjectPrivilegeRow)

            Return privilege.IdRole >= IdRole


        End Function

        ''' <summary>
        ''' Reverts the related rows before the base row: custom row, hierarchy rows, selection
        ''' rows, then privilege rows, and finally this row.
        ''' </summary>
        Public Overrides Sub Undo()
            Dim customRow As IObjectCustomRow = Me.GetCustomRow()

            If Not customRow Is Nothing Then customRow.Undo()

            Dim parentHierarchyRow As IHierarchyRow
            Dim parentHierarchyRows As IRow() = Me.GetHierarchyRows()

            For Each parentHierarchyRow In parentHierarchyRows
                parentHierarchyRow.Undo()
            Next

            Dim parentHierarchySelectionRow As IHierarchySelectionRow
            Dim parentHierarchySelectionRows As IRow() = Me.GetHierarchySelectionRows()

            For Each parentHierarchySelectionRow In parentHierarchySelectionRows
                parentHierarchySelectionRow.Undo()
            Next

            Dim privilege As IObjectPrivilegeRow
            Dim privilegeRows As IRow() = Me.GetPrivilegeRows()

            For Each privilege In privilegeRows
                privilege.Undo()
            Next

            MyBase.Undo()
        End Sub
#End Region

#Region "Properties"
        Default Public Overrides ReadOnly Property Status(ByVal statusName As String, Optional ByVal [default] As Boolean = False) As Boolean
            Get
                ' statusName is a '|'-separated path. "priv|role|N" compares the group's IdRole
                ' with N, and returns False if there is no group row. "priv|object|N" calls
                ' HasPrivilege(N). Any other value is passed whole to the custom row's Status, and
                ' [default] is returned when there is no custom row.
                Dim parts() As String = statusName.Split("|"c)
                If parts.Length > 0 Then
                    Select Case parts(0).ToLower()
                        Case "priv"
                            If parts(1).ToLower() = "role" Then
                                Dim objectTable As IObjectTable = CType(DirectCast(Me, DataRow).Table, IObjectTable)
                                Dim groupRow As IObjectRow = objectTable.GetGroupObjectRow()
                                If groupRow Is Nothing Then Return False
                                Dim groupCustom As IObjectCustomGroupRow = CType(groupRow.GetCustomRow(), IObjectCustomGroupRow)
                                Return groupCustom.IdRole >= parts(2)
                            ElseIf parts(1).ToLower() = "object" Then
                                Return Me.HasPrivilege(CDec(parts(2)))
                            Else
                                Dim customRow As IObjectCustomRow = Me.GetCustomRow()
                                If Not customRow Is Nothing Then Return CType(customRow, IRow).Status(statusName, [default])
                                Return [default]
                            End If
                        Case Else
                            Dim customRow As IObjectCustomRow = Me.GetCustomRow()
                            If Not customRow Is Nothing Then
                                Return CType(customRow, IRow).Status(statusName, [default])
                            Else
                                Return [default]
                            End If
                    End Select
                End If
            End Get
        End Property
        ''' <summary>
        ''' The column comes from the name_field_name attribute. A DBNull name reads as "[inconnu]"
        ''' instead of failing the string conversion.
        ''' </summary>
        Public Property Name() As String Implements IObjectRow.Name
            Get
                If TypeOf Me.Item(CStr(m_pParent.Attribute("name_field_name"))) Is DBNull Then
                    System.Diagnostics.Trace.Assert(False, "Should not arrive")
                    Return "[inconnu]"
                Else
                    Return CStr(Me.Item(CStr(m_pParent.Attribute("name_field_name"))))
                End If
            End Get
            Set(ByVal Value As String)
                Me.Item(CStr(m_pParent.Attribute("name_field_name"))) = Value
            End Set
        End Property
        ''' <summary>
        ''' ObjectID, ClassID, Created, Reference and Statut convert the column named by their
        ''' attribute directly. Unlike Name and CreatedBy, they expect a value to be present and
        ''' have no DBNull branch.
        ''' </summary>
        Public Property ObjectID() As Decimal Implements IObjectRow.ObjectID
            Get
                Return CType(Me.Item(CStr(m_pParent.Attribute("object_id_field_name"))), Decimal)
            End Get
            Set(ByVal Value As Decimal)
                Me.Item(CStr(m_pParent.Attribute("object_id_field_name"))) = Value
            End Set
        End Property
        Public Property ClassID() As Decimal
            Get
                Return CType(Me.Item(CStr(m_pParent.Attribute("class_id_field_name"))), Decimal)
            End Get
            Set(ByVal Value As Decimal)
                Me.Item(CStr(m_pParent.Attribute("class_id_field_name"))) = Value
            End Set
        End Property
        Public Property Created() As Date
            Get
                Return CDate(Me.Item(CStr(m_pParent.Attribute("created_field_name"))))
            End Get
            Set(ByVal Value As Date)
                Me.Item(CStr(m_pParent.Attribute("created_field_name"))) = Value
            End Set
        End Property
        ''' <summary>
        ''' A DBNull creator reads as String.Empty, which HasPrivilege takes to mean no creator
        ''' check.
        ''' </summary>
        Public Property CreatedBy() As String
            Get
                If TypeOf Me.Item(CStr(m_pParent.Attribute("created_by_field_name"))) Is DBNull Then
                    Return String.Empty
                Else
                    Return CStr(Me.Item(CStr(m_pParent.Attribute("created_by_field_name"))))
                End If
            End Get
            Set(ByVal Value As String)
                Me.Item(CStr(m_pParent.Attribute("created_by_field_name"))) = Value
            End Set
        End Property
        Public Property Reference() As Integer
            Get
                Return CType(Me.Item(CStr(m_pParent.Attribute("reference_field_name"))), Integer)
            End Get
            Set(ByVal Value As Integer)
                Me.Item(CStr(m_pParent.Attribute("reference_field_name"))) = Value
            End Set
        End Property
        Public Property Statut() As Integer
            Get
                Return CType(Me.Item(CStr(m_pParent.Attribute("statut_field_name"))), Integer)
            End Get
            Set(ByVal Value As Integer)
                Me.Item(CStr(m_pParent.Attribute("statut_field_name"))) = Value
            End Set
        End Property

        ''' <summary>
        ''' True once the object is linked under more than one parent. For example, Reference 2 is
        ''' shared and Reference 1 is not.
        ''' </summary>
        Public ReadOnly Property Referenced() As Boolean
            Get
                Return Me.Reference > 1
            End Get
        End Property
#End Region

#Region "Methods"
        Public Function GenerateUniqueName(ByVal parentRow As IObjectRow, ByVal classRow As IObjectClassRow, Optional ByVal name As String = "", Optional ByVal commandName As String = "child_name_exist") As String Implements IObjectRow.GenerateUniqueName
            Dim rootName As String = "Name"
            ' The command named commandName must take exactly three parameters in this order:
            ' parent object ID, class ID and candidate name. If it is missing or has a different
            ' parameter count, the fixed root "Name" is returned without any query.
            Dim command As ICommand = CType(Me.Table.Command(commandName), ICommand)

            If command Is Nothing Then Return rootName

            If CType(command, IDbCommand).Parameters.Count <> 3 Then Return rootName

            Dim param As IDbDataParameter = CType(CType(CType(command, IDbCommand).Parameters, IList)(0), IDbDataParameter)

            param.Value = parentRow.ObjectID

            param = CType(CType(CType(command, IDbCommand).Parameters, IList)(1), IDbDataParameter)

            ' Without a class row, the class parameter is DBNull and the given name is ignored, so
            ' candidates start from "Name". With a class row, an empty name falls back to the
            ' class name.
            If Not classRow Is Nothing Then
                param.Value = classRow.ClassID
                If name = String.Empty Then
                    rootName = classRow.ClassName
                Else
                    rootName = name
                End If
            Else
                param.Value = DBNull.Value
            End If

            param = CType(CType(CType(command, IDbCommand).Parameters, IList)(2), IDbDataParameter)

            param.Value = rootName


            ' ExecuteScalar is read as the number of existing children with the candidate name.
            ' While it is positive, the root gets a growing numeric suffix, always added to the
            ' root rather than to the previous candidate. For example, root "Report" with "Report"
            ' and "Report1" taken yields "Report2".
            Dim i As Integer = 1

            While CType(command.ExecuteScalar(), Integer) > 0
                param.Value = rootName & i.ToString
                i += 1
            End While

            GenerateUniqueName = CType(param.Value, String)

        End Function

        ''' <summary>
        ''' Parent and child lookups are delegated to ObjectTable. When the owning table is of
        ''' another type, these four methods return Nothing rather than an empty array.
        ''' </summary>
        Public Overloads Function GetParentRows() As IRow() Implements IObjectRow.GetParentRows
            If TypeOf m_pParent Is ObjectTable Then
                Dim objectTable As ObjectTable = DirectCast(m_pParent, ObjectTable)
                Return objectTable.GetParentRows(Me)
            End If
            Return Nothing
        End Function

        Public Overloads Function GetChildRows() As IRow() Implements IObjectRow.GetChildRows
            If TypeOf m_pParent Is ObjectTable Then
                Dim objectTable As ObjectTable = DirectCast(m_pParent, ObjectTable)
                Return objectTable.GetChildRows(Me)
            End If
            Return Nothing
        End Function

        Public Function GetParentSelectionRows() As IRow() Implements IObjectRow.GetParentSelectionRows
            If TypeOf m_pParent Is ObjectTable Then
                Dim objectTable As ObjectTable = DirectCast(m_pParent, ObjectTable)
                Return objectTable.GetParentSelectionRows(Me)
            End If
            Return Nothing
        End Function

        Public Function GetChildSelectionRows() As IRow() Implements IObjectRow.GetChildSelectionRows
            If TypeOf m_pParent Is ObjectTable Then
                Dim objectTable As ObjectTable = DirectCast(m_pParent, ObjectTable)
                Return objectTable.GetChildSelectionRows(Me)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Hierarchy rows are this row's children through the relation named by
        ''' object_hierarchy_relation. A missing relation gives an empty array, so callers loop
        ''' without a null check.
        ''' </summary>
        Public Function GetHierarchyRows() As IRow() Implements IObjectRow.GetHierarchyRows
            Dim relation As IRelation
            Dim rows As IRow()
            relation = CType(DirectCast(Me, DataRow).Table.ChildRelations.Item(Me.Table.Attribute("object_hierarchy_relation")), IRelation)
            If relation Is Nothing Then Return New IRow() {}
            rows = Me.GetChildRows(relation.Name)
            Return rows
        End Function

        ''' <summary>
        ''' Same lookup as GetHierarchyRows, through the relation named by
        ''' object_hierarchy_selection_relation.
        ''' </summary>
        Public Function GetHierarchySelectionRows() As IRow() Implements IObjectRow.GetHierarchySelectionRows
            Dim relation As IRelation
            Dim rows As IRow()
            relation = CType(DirectCast(Me, DataRow).Table.ChildRelations.Item(Me.Table.Attribute("object_hierarchy_selection_relation")), IRelation)
            If relation Is Nothing Then Return New IRow() {}
            rows = Me.GetChildRows(relation.Name)
            Return rows
        End Function

        ''' <summary>
        ''' Each ICustomRelation on the table is asked for a custom row matching this object's class
        ''' GUID, and the first non-null answer wins. Nothing is returned when there is no class row
        ''' or no relation matches.
        ''' </summary>
        Public Function GetCustomRow() As IObjectCustomRow Implements IObjectRow.GetCustomRow
            Dim objectClassRow As IObjectClassRow = Me.GetObjectClassRow()

            If objectClassRow Is Nothing Then
                Return Nothing
            End If

            Dim customRow As IObjectCustomRow = Nothing
            Dim relation As IRelation
            For Each relation In DirectCast(Me, DataRow).Table.ChildRelations
                If TypeOf relation Is ICustomRelation Then
                    customRow = CType(DirectCast(relation, ICustomRelation).GetCustomRow(Me, objectClassRow.ClassGUID), IObjectCustomRow)
                    If Not customRow Is Nothing Then Return customRow
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' The class row is the parent through the relation named by object_class_relation. It is
        ''' Nothing if that relation is not defined.
        ''' </summary>
        Public Function GetObjectClassRow() As IObjectClassRow Implements IObjectRow.GetObjectClassRow
            Dim relation As IRelation
            relation = CType(DirectCast(Me, DataRow).Table.ParentRelations.Item(Me.Table.Attribute("object_class_relation")), IRelation)
            If relation Is Nothing Then Return Nothing
            GetObjectClassRow = CType(Me.GetParentRow(relation.Name), IObjectClassRow)
        End Function

        ''' <summary>
        ''' Appends to parentRows every nearest ancestor of class classId, climbing through
        ''' hierarchy rows. It appends this row itself when it already has that class.
        ''' </summary>
        Public Sub FindParentRows(ByRef parentRows() As IObjectRow, ByVal classId As Integer) Implements IObjectRow.FindParentRows
            ' Climbing stops at the first row of the requested class on each path, so rows of that
            ' class further up are not collected.
            If Me.ClassID = classId Then
                ' The ByRef array grows by one per match. Nothing becomes a one-element array, and
                ' an array of length 2 becomes length 3 with the new row at index 2.
                If parentRows Is Nothing Then
                    ReDim parentRows(0)
                Else
                    ReDim Preserve parentRows(parentRows.Length)
                End If
                parentRows(parentRows.Length - 1) = Me
            Else
                Dim parentHierarchyRow As IHierarchyRow
                Dim parentHierarchyRows As IRow()

                parentHierarchyRows = Me.GetHierarchyRows()

                Dim objectTable As ITable = CType(DirectCast(Me, DataRow).Table, ITable)

                For Each parentHierarchyRow In parentHierarchyRows
                    ' Parents are found by selecting object rows whose ID equals each hierarchy
                    ' row's ParentID. Each one is then searched recursively with the same array.
                    Dim parentRows_ As IRow() = objectTable.Select(CStr(objectTable.Attribute("object_id_field_name") & "=" & parentHierarchyRow.ParentID))
                    Dim parentRow As IObjectRow
                    For Each parentRow In parentRows_
                        parentRow.FindParentRows(parentRows, classId)
                    Next
                Next

            End If
        End Sub


        ''' <summary>
        ''' Collects the nearest descendants of class classId. This row alone is returned if it has
        ''' that class, and its own children are then not searched.
        ''' </summary>
        Public Function GetChildRowsByClassId(ByVal classId As Integer) As IObjectRow() Implements IObjectRow.GetChildRowsByClassId
            Dim arr() As IObjectRow = Nothing

            If Me.ClassID = classId Then
                Return New IObjectRow() {Me}
            Else
                Dim childRows As IRow() = Me.GetChildRows()

                For Each childRow As IObjectRow In childRows
                    Dim arr2() As IObjectRow = childRow.GetChildRowsByClassId(classId)
                    ' The first non-empty child result is copied as-is. Later results are merged
                    ' only where Array.IndexOf finds the row absent, so a descendant reached
                    ' through two children is listed once.
                    If Not arr2 Is Nothing AndAlso arr2.Length > 0 Then
                        If arr Is Nothing Then
                            Array.Resize(arr, arr2.Length)
                            Array.Copy(arr2, arr, arr2.Length)
                        Else
                            For Each foundRow As IObjectRow In arr2
                                If Array.IndexOf(arr, foundRow) = -1 Then
                                    Array.Resize(arr, arr.Length + 1)
                                    arr(arr.Length - 1) = foundRow
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            ' Returns Nothing, not an empty array, when no descendant of that class is found.
            Return arr
        End Function

        ''' <summary>
        ''' Mirrors GetChildRowsByClassId upward through GetParentRows. It returns this row alone on
        ''' a class match, or Nothing when no ancestor matches.
        ''' </summary>
        Public Function GetParentRowsByClassId(ByVal classId As Integer) As IObjectRow() Implements IObjectRow.GetParentRowsByClassId
            Dim arr() As IObjectRow = Nothing

            If Me.ClassID = classId Then
                Return New IObjectRow() {Me}
            Else
                Dim parentRows As IRow() = Me.GetParentRows()

                For Each parentRow As IObjectRow In parentRows
                    Dim arr2() As IObjectRow = parentRow.GetParentRowsByClassId(classId)
                    If Not arr2 Is Nothing AndAlso arr2.Length > 0 Then
                        If arr Is Nothing Then
                            Array.Resize(arr, arr2.Length)
                            Array.Copy(arr2, arr, arr2.Length)
                        Else
                            For Each foundRow As IObjectRow In arr2
                                If Array.IndexOf(arr, foundRow) = -1 Then
                                    Array.Resize(arr, arr.Length + 1)
                                    arr(arr.Length - 1) = foundRow
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            Return arr
        End Function

        ''' <summary>
        ''' ArrayList form of GetParentRowsByClassId. It uses Contains to skip duplicates and always
        ''' returns a list, empty when nothing matches.
        ''' </summary>
        Public Function GetParentArrayByClassId(ByVal classId As Integer) As ArrayList Implements IObjectRow.GetParentArrayByClassId
            Dim arr As New ArrayList

            If Me.ClassID = classId Then
                arr.Add(Me)
            Else
                Dim parentRows As IRow() = Me.GetParentRows()

                For Each parentRow As IObjectRow In parentRows
                    Dim arr2 As ArrayList = parentRow.GetParentArrayByClassId(classId)
                    If Not arr2 Is Nothing AndAlso arr2.Count > 0 Then
                        For Each foundRow As IObjectRow In arr2
                            If Not arr.Contains(foundRow) Then
                                arr.Add(foundRow)
                            End If
                        Next
                    End If
                Next
            End If

            Return arr
        End Function

        ''' <summary>
        ''' Returns every privilege row for this object across all groups. Detached rows get an
        ''' empty array before any table lookup.
        ''' </summary>
        Public Function GetPrivilegeRows() As IRow() Implements IObjectRow.GetPrivilegeRows
            If Me.RowState = DataRowState.Detached Then
                Return New IRow() {}
            End If

            Dim privilegeTable As IObjectPrivilegeTable
            Dim privilegeRows As IRow()
            Dim select_condition As String
            Dim objectTable As IObjectTable = CType(DirectCast(Me, DataRow).Table, IObjectTable)
            Dim groupRow As IObjectRow = objectTable.GetGroupObjectRow()

            ' Class 220 objects always report no privilege rows, so Update, Delete and Undo skip
            ' privilege handling for them.
            If Me.ClassID = 220 Then
                'pour accélérer le chargement des classeurs
                Return New IRow() {}
            End If

            privilegeTable = CType(DirectCast(Me, DataRow).Table.DataSet.Tables.Item(m_pParent.Attribute("object_privilege_table_name")), IObjectPrivilegeTable)

            ' For example, ObjectID 57 gives the filter "<object column>=57" on the privilege
            ' table named by object_privilege_table_name.
            select_condition = CStr(privilegeTable.Attribute("object_id_field_name") & "=" & Me.ObjectID)

            privilegeRows = CType(privilegeTable, ITable).Select(select_condition)

            GetPrivilegeRows = privilegeRows
        End Function


#Region "Events"
        ''' <summary>
        ''' These helpers are Protected, so another ObjectRow can raise a parent's events after
        ''' casting it to ObjectRow. The overload taking newIndex raises OnChildAddAfter instead of
        ''' OnChildAdd.
        ''' </summary>
        Protected Sub RaiseOnChildAdd(ByVal childRow As IObjectRow)
            RaiseEvent OnChildAdd(childRow)
        End Sub

        Protected Sub RaiseOnChildAdd(ByVal childRow As IObjectRow, ByVal newIndex As Integer)
            RaiseEvent OnChildAddAfter(childRow, newIndex)
        End Sub
        Protected Sub RaiseOnChildRemove(ByVal childRow As IObjectRow)
            RaiseEvent OnChildRemove(childRow)
        End Sub
        Protected Sub RaiseOnChildRemoved()
            RaiseEvent OnChildRemoved()
        End Sub
        Protected Sub RaiseOnChildUpdate(ByVal childRow As IObjectRow)
            RaiseEvent OnChildUpdate(childRow)
        End Sub
#End Region

#End Region

    End Class
End Namespace
