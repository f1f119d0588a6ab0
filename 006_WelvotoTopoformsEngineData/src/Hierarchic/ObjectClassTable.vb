Imports System.Xml
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Data
Imports Welvoto.Topoforms.Engine.API

Namespace Hierarchic

	''' <summary>
	''' Class ObjectClassRowCompare derived from interface IComparer allows to sort
	''' an ObjectClassTable.
	''' </summary>
	Public Class ObjectClassRowCompare
		Implements System.Collections.IComparer
			''' <summary>
			''' Compare the ClassName attribute of two ObjectClassRows
			''' </summary>
			''' <param name="row1">ObjectClassRow1.</param>
			''' <param name="row2">ObjectClassRow2.</param>
			''' <returns>0 if ObjectClassRow1.ClassName=ObjectClassRow2.ClassName, 
			''' 1 if ObjectClassRow1.ClassName>ObjectClassRow2.ClassName,
			''' -1 otherwise</returns>
			''' <remarks>This Function is called when a Sort method is executed</remarks>
		Public Function Compare(ByVal row1 As Object, ByVal row2 As Object) As Integer Implements System.Collections.IComparer.Compare
			' If either argument is not an ObjectClassRow, no branch returns, so the function
			' returns 0 and the pair sorts as equal.
			If TypeOf row1 Is ObjectClassRow And TypeOf row2 Is ObjectClassRow Then
				Dim drObjectClassRow1 As ObjectClassRow
				Dim drObjectClassRow2 As ObjectClassRow
				drObjectClassRow1 = CType(row1, ObjectClassRow)
				drObjectClassRow2 = CType(row2, ObjectClassRow)

				' Ascending ClassName using VB string operators, so case handling follows the
				' file's Option Compare setting.
				If drObjectClassRow2.ClassName = drObjectClassRow1.ClassName Then
					Return 0
				ElseIf drObjectClassRow2.ClassName > drObjectClassRow1.ClassName Then
					Return -1
				ElseIf drObjectClassRow2.ClassName < drObjectClassRow1.ClassName Then
					Return 1
				End If
			End If
		End Function
	End Class

    ''' <summary>
    ''' This class inherited from Table class holds the object classes.
    ''' </summary>
    Public Class ObjectClassTable
        Inherits Table
        Implements IObjectClassTable

        ''' <summary>
        ''' Create/initialize an instance of the table.
        ''' </summary>
        ''' <param name="Parent"> Parent object.</param>
        ''' <param name="XMLElement">XML node to load to initialize the object properties.</param>
        ''' <remarks></remarks>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
            MyBase.Create(Parent, XMLElement)

            'Create the XML object, created from the XML element.
            Dim clsXML As XML = New XML(XMLElement)

            ' object_table_name is what both Status properties use to find the object table.
            clsXML.SetAttribute(Me.m_pAttributes, "object_table_name", "TOPOCMS_OBJECT", "empty")
            clsXML.SetAttribute(Me.m_pAttributes, "class_id_field_name", "class_id", "empty")
            clsXML.SetAttribute(Me.m_pAttributes, "class_guid_field_name", "class_guid", "empty")
            clsXML.SetAttribute(Me.m_pAttributes, "class_name_field_name", "class_name", "empty")
            clsXML.SetAttribute(Me.m_pAttributes, "hierarchy_field_name", "hierarchy", "empty")
            clsXML.SetAttribute(Me.m_pAttributes, "hierarchytable_field_name", "hierarchy_table_name", "empty")
        End Sub


        ''' <summary>
        ''' Release all references held by the object.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Destroy()
            MyBase.Destroy()
        End Sub
        ''' <summary>
        ''' Get the ObjectClassRow object with GUID attribute refer the classGUID parameter.
        ''' </summary>
		''' <param name="classGUID">Class GUID (GUID)</param>
		''' <value></value>
        ''' <returns>A pointer on the ObjectClassRow object with GUID attribute refer the classGUID parameter.</returns>
		''' <remarks></remarks>
		Public ReadOnly Property ClassRow(ByVal classGUID As String) As IObjectClassRow Implements IObjectClassTable.ClassRow
			Get
				Try
                    ' Apostrophes are doubled so the GUID stays one filter literal; for example
                    ' a'b becomes 'a''b'. Only the first match is returned.
                    Dim pDataRows() As IRow = Me.Select(Me.Attribute("class_guid_field_name") & " = '" & Replace(classGUID, "'", "''") & "'", "", -1)

                    If pDataRows.Length > 0 Then
                        Return CType(pDataRows(0), IObjectClassRow)

                    Else
                        Return Nothing
                    End If

                Catch pException As AppException
					' Any failure, including a bad filter, gives Nothing, so callers cannot tell
					' an error from a class that does not exist.
					Return Nothing

				Catch ex As Exception
                    Return Nothing

                End Try

			End Get
		End Property

		''' <summary>
		''' Get the ObjectClassRow object with identifier refer the classID parameter.
		''' </summary>
        ''' <param name="classID">Class Identifier (Decimal)</param>
        ''' <value></value>
        ''' <returns>A pointer on the ObjectClassRow object with identifier refer the classID parameter.</returns>
        ''' <remarks></remarks>
		Public ReadOnly Property ClassRow(ByVal classID As Decimal) As IObjectClassRow Implements IObjectClassTable.ClassRow
			Get
				Try
                    ' classID is concatenated unquoted, so a whole number such as 7 gives the
                    ' filter class_id = 7. Any failure returns Nothing.
                    Dim pDataRows() As IRow = Me.Select(Me.Attribute("class_id_field_name") & " = " & classID & "", "", -1)

                    If pDataRows.Length > 0 Then
                        Return CType(pDataRows(0), IObjectClassRow)

                    Else
                        Return Nothing

                    End If
                Catch pException As AppException
                    Return Nothing

                Catch ex As Exception
                    Return Nothing

                End Try

            End Get
        End Property


		''' <summary>
		''' Returns IStatus.
		''' </summary>
		''' <param name="statusName">Status name to look for.</param>
		''' <returns>Boolean. True if status set. defaults to False.</returns>
        ''' <remarks>
        ''' Used to test basic statuses of a table. A valid status is priv|role|id_role: it
        ''' is set when the role of the group of the current user is at least id_role.
        ''' </remarks>
        Public Overrides ReadOnly Property Status(ByVal statusName As String, Optional ByVal [default] As Boolean = False) As Boolean
            Get
                ' Format is priv|role|n. For example, priv|role|3 is True when the current group's
                ' role value is 3 or more. A status with too few parts throws inside the Try and
                ' returns the default.
                Try
                    ' A valid status for an ITable derived class is: priv|role|id_role
                    Dim astatus() As String = statusName.Split("|"c)

                    If astatus.Length > 0 Then
                        Select Case astatus(0).ToLower
                            Case "priv"
                                If astatus(1).ToLower = "role" Then
                                    ' The group row comes from the object table, which caches it
                                    ' after its first successful lookup.
                                    Dim pObjectTable As ObjectTable = CType(Me.Workspace.Dataset("")(CStr(Me.Attribute("object_table_name"))), ObjectTable)
                                    Dim clsGroupObjectRow As IObjectRow = pObjectTable.GetGroupObjectRow()

                                    If clsGroupObjectRow Is Nothing Then
                                        ' No group row for the current user means the privilege is
                                        ' denied, not the default.
                                        Return False 'ERR_NO_GROUP_OBJECT_ROW

                                    Else
                                        ' The group's custom table must define id_role_field_name,
                                        ' as ObjectCustomGroupTable does. A role of 5 against
                                        ' priv|role|3 gives True.
                                        Return clsGroupObjectRow.GetCustomRow().Item(CStr(clsGroupObjectRow.GetCustomRow().Table.Attribute("id_role_field_name"))) >= astatus(2)

                                    End If
                                End If

                            ' Only the priv prefix is interpreted; priv with a second part other
                            ' than role also falls through to the default.
                            Case Else
                                Return [default]

                        End Select
                    End If

                Catch ex As Exception
                    Return [default]

                End Try
                ' if we did not call a IRow.Status we default.
                Return [default]

            End Get
        End Property

        ''' <summary>
        ''' Returns IStatus.
        ''' </summary>
        ''' <param name="statusName">Status name to look for.</param>
        ''' <param name="classGUID">ClassGUID (GUID).</param>
        ''' <returns>Boolean. True if status set. defaults to False.</returns>
        ''' <remarks></remarks>
        Public Overloads ReadOnly Property Status(ByVal statusName As String, ByVal classGUID As String, Optional ByVal [default] As Boolean = False) As Boolean Implements IObjectClassTable.Status
            Get
                ' Probes the class without a real object: each matching custom table gets a
                ' throwaway row, is asked for the status, and the row is undone.
                Dim pObjectTable As ObjectTable = CType(Me.Workspace.Dataset("")(CStr(Me.Attribute("object_table_name"))), ObjectTable)
                Dim pRelation As IRelation
                Dim pCustomRow As IObjectCustomRow
                Dim bStatus As Boolean = True
                Dim bIIf As Boolean = False

                ' For all child relations of the pObjectTable
                For Each pRelation In pObjectTable.ChildRelations
                    ' Is it a Custom relation ?
                    If TypeOf pRelation Is ICustomRelation Then
                        ' A Nothing object row means the probe row is not linked, but it is still
                        ' added to the custom table, which is why Undo follows.
                        pCustomRow = CType(CType(pRelation, ICustomRelation).CreateCustomRow(Nothing, classGUID), IObjectCustomRow)
                        If Not pCustomRow Is Nothing Then
                            bIIf = True

                            'Get the status inside the custom table.
                            bStatus = bStatus And CBool(CType(pCustomRow, IRow).Status(statusName, [default]))

                            'Cancel changes.
                            pCustomRow.Undo()
                        End If
                    End If
                Next

                ' Statuses are ANDed across all matching custom tables. For example, True and
                ' False give False. If no custom relation matched the class, the default is
                ' returned.
                Return CBool(IIf(bIIf, bStatus, [default]))
            End Get
        End Property
    End Class
End Namespace
