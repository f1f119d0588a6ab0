' Presents a group of IRow objects as a single row, so several records can be read and written
' together. Reads return a column value only when every non-null row agrees. Writes go to each row
' whose value differs. Update, Undo, Refresh, Delete and the other record operations loop over the
' array and forward the call to each row. Relation lookups gather the related rows of every member
' and wrap them in new RowEnum instances. Create must be called before Identifier, which reads the
' stored XML element, and before Workspace, which uses the parent; the row array comes from a
' constructor, SetRows or AddRow.
Imports System.Data
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports System.Windows.Forms

Imports Welvoto.Topoforms.Engine.API

Public Class RowEnum
    Implements IRowEnum

    Protected m_pParent As IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    Protected m_pAttributes As New Hashtable
    ''' <summary>
    ''' The rows in the group. Slots may hold Nothing, and most readers skip those slots. Most
    ''' members read m_rows.Length directly, so the array should be filled before use.
    ''' </summary>
    Protected m_rows As IRow()
    ''' <summary>
    ''' Written by the Dirty setter. The Dirty getter asks the rows instead and does not read this
    ''' field.
    ''' </summary>
    Protected m_dirty As Boolean

    Protected m_bAddedInTransaction As Boolean = False
    Protected m_bDeletedInTransaction As Boolean = False

    ''' <summary>
    ''' Returns the internal array itself, not a copy. AddRow uses it to read another group's rows.
    ''' </summary>
    Public ReadOnly Property GetRows As IRow()
        Get
            Return m_rows
        End Get
    End Property

#Region "Mise en place de la classe"
    ''' <summary>
    ''' Leaves m_rows as Nothing. AddRow treats Nothing as an empty array, but other members read
    ''' m_rows.Length, so fill the array with AddRow or SetRows first.
    ''' </summary>
    Public Sub New()
        m_dirty = False
    End Sub

    Public Sub New(rows As IRow())
        ' An empty array is substituted so that later Length checks stay valid. This also lets
        ' GetParentRows wrap a Nothing result.
        If rows Is Nothing Then
            rows = New IRow() {}
        End If
        m_rows = rows
        m_dirty = False
    End Sub

    Public Sub Create(Parent As IObject, XMLElement As XmlElement) Implements IRowEnum.Create
        m_pParent = Parent
        m_pxmlElement = XMLElement
    End Sub

    Public Sub Destroy() Implements IRowEnum.Destroy
    End Sub

    ''' <summary>
    ''' Stores the array exactly as given, including Nothing, without the substitution the
    ''' constructor makes.
    ''' </summary>
    Public Sub SetRows(pRows As IRow()) Implements IRowEnum.SetRows
        m_rows = pRows
    End Sub
#End Region

    ''' <summary>
    ''' Falls back in order: the "identifier" attribute, then "name", then the XML element's tag
    ''' name. The last step needs Create to have supplied the element.
    ''' </summary>
    Public ReadOnly Property Identifier As String Implements IRowEnum.Identifier
        Get
            If m_pAttributes.Contains("identifier") Then
                Return CStr(m_pAttributes("identifier"))

            ElseIf m_pAttributes.Contains("name") Then
                Return CStr(m_pAttributes("name"))
            End If
            Return m_pxmlElement.Name
        End Get
    End Property

    ''' <summary>
    ''' A missing key and any exception raised during the lookup both yield the caller's default.
    ''' </summary>
    Public ReadOnly Property Attribute(Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IRowEnum.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then
                    Return [default]
                End If
                Return m_pAttributes(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property

    Public Property AddedInTransaction As Boolean Implements IRowEnum.AddedInTransaction
        Get
            Return (m_bAddedInTransaction)
        End Get
        Set(Value As Boolean)
            m_bAddedInTransaction = Value
        End Set
    End Property

    Public Property DeletedInTransaction As Boolean Implements IRowEnum.DeletedInTransaction
        Get
            Return (m_bDeletedInTransaction)
        End Get
        Set(Value As Boolean)
            m_bDeletedInTransaction = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no parent or the parent is not an IDataObject, instead of
    ''' failing the cast.
    ''' </summary>
    Public ReadOnly Property Workspace As IWorkspace Implements IRowEnum.Workspace
        Get
            If m_pParent Is Nothing OrElse Not TypeOf (m_pParent) Is IDataObject Then
                Return Nothing
            End If
            Return CType(m_pParent, IDataObject).Workspace
        End Get
    End Property

#Region "Accesseur Item"

    ''' <summary>
    ''' A mixed selection reads as DBNull. For rows holding 5, 5 and 7, the first non-null row sets
    ''' value to 5, the second matches, and the third differs under API.Data.IsEqual, so DBNull is
    ''' returned. For 5, Nothing, 5 the Nothing slot is skipped and 5 comes back. An empty array, or
    ''' one holding only Nothing, also gives DBNull.
    ''' </summary>
    Public Property Item(ColumnName As String) As Object Implements IRowEnum.Item
        Get
            If m_rows.Length = 0 Then Return DBNull.Value
            Dim value As Object = DBNull.Value
            Dim found As Boolean = False
            If m_rows(0) IsNot Nothing Then
                value = m_rows(0)(ColumnName)
                found = True
            End If
            Dim rowTmp As IRow
            For i As Integer = 1 To m_rows.Length - 1
                rowTmp = m_rows(i)
                If rowTmp Is Nothing Then
                    Continue For
                End If
                If Not found Then
                    value = rowTmp(ColumnName)
                    found = True
                ElseIf Not API.Data.IsEqual(value, rowTmp(ColumnName)) Then
                    Return DBNull.Value
                End If
            Next
            Return value
        End Get
        Set(Value As Object)
            ' Writes are ignored entirely while the form status is Other.
            If App.CurrentFormStatus = App.enumFormStatus.Other Then Return
            Dim rowTmp As IRow
            For Each rowTmp In m_rows
                If rowTmp Is Nothing Then
                    Continue For
                End If
                ' Only rows whose current value differs are written, so assigning the shared value
                ' leaves matching rows alone. Any actual write sets Dirty through the setter.
                If Not API.Data.IsEqual(rowTmp(ColumnName), Value) Then
                    rowTmp(ColumnName) = Value
                    Dirty = True
                End If
            Next
        End Set
    End Property
#End Region

    Public ReadOnly Property TableID As String Implements IRowEnum.TableID
        Get
            ' Only slot 0 is used. If it is Nothing the result is empty, even when later slots
            ' hold rows.
            If m_rows.Length = 0 Then Return String.Empty
            If (m_rows(0) Is Nothing) Then Return String.Empty
            Return m_rows(0).TableID
        End Get
    End Property


    ''' <summary>
    ''' Indicates whether a value is valid for the column
    ''' </summary>
    Public Function IsValid(ByVal columnName As String, ByVal Value As Object, ByRef msgError As String) As Boolean _
         Implements IRowEnum.IsValid
        Try
            ' An empty group and a DBNull value are both accepted without checking any type.
            If m_rows.Length = 0 Then Return True
            If TypeOf (Value) Is DBNull Then Return True

            ' The expected type is the TypeCode of the first row's current value, so a first row
            ' holding DBNull accepts anything. Example: if that value is an Int32, "12" converts
            ' and True is returned, while "abc" makes Convert.ChangeType throw and False is
            ' returned.
            Dim newType As TypeCode = Convert.GetTypeCode(m_rows(0)(columnName))
            If newType = TypeCode.DBNull Then Return True
            ' The converted value is discarded; the conversion runs only to see whether it throws.
            Dim newValue As Object = Convert.ChangeType(Value, newType)

            Return True
        Catch ex As AppException
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function IsDeleted(Optional autoDelete As Boolean = False) As Boolean Implements IRowEnum.IsDeleted

    End Function

    Public ReadOnly Property Table As ITable Implements IRowEnum.Table
        Get
            If m_rows.Length = 0 Then Return Nothing
            ' Skips leading Nothing slots and takes the table of the first real row, unlike
            ' TableID, which stops at slot 0.
            For i As Integer = 0 To m_rows.Length - 1
                If m_rows(i) IsNot Nothing Then
                    Return m_rows(i).Table
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Checks a sepcified status of the current dataview
    ''' </summary>
    ''' <remarks>The row status is true or false only if all rows share
    ''' the same status. If not, the first returned value if false.</remarks>
    Public ReadOnly Property Status(ByVal statusName As String, Optional ByVal [default] As Boolean = False) _
        As Boolean Implements IRowEnum.Status
        Get
            If (m_rows.Length = 0) Then Return False
            Dim row As IRow
            ' A Nothing first slot seeds result as True with found False, so it neither decides
            ' the answer nor counts as a row. Example: for statuses True, False, True, the second
            ' row turns result False and the next pass exits at the check at the top of the loop.
            ' If every slot is Nothing, found stays False and the result is False.
            Dim result As Boolean = m_rows(0) Is Nothing OrElse m_rows(0).Status(statusName, [default])
            Dim found As Boolean = m_rows(0) IsNot Nothing

            For i As Integer = 1 To m_rows.Length - 1
                ' This check runs before the next row is read, so a False from the last row is not
                ' caught here. It reaches the final return instead.
                If (result = False) Then Return False
                row = m_rows(i)
                If row Is Nothing Then Continue For
                found = True
                result = result And row.Status(statusName, [default])
            Next
            Return result AndAlso found
        End Get
    End Property

    ''' <summary>
    ''' Return dirty status
    ''' </summary>
    Public Overridable Property Dirty As Boolean Implements IRowEnum.Dirty
        Get
            ' Reports True as soon as any non-null row is dirty. The per-row flags decide the
            ' answer, not m_dirty.
            If m_rows.Length = 0 Then Return False
            For i As Integer = 0 To m_rows.Length - 1
                If m_rows(i) IsNot Nothing AndAlso m_rows(i).Dirty Then
                    Return True
                End If
            Next
            Return False
        End Get
        Set(Value As Boolean)
            m_dirty = Value
        End Set
    End Property

    ''' <summary>
    ''' Grants every role regardless of IdRole.
    ''' </summary>
    Public Overridable Function HasPrivilege(ByVal IdRole As Decimal) As Boolean Implements IRowEnum.HasPrivilege
        Return True
    End Function

#Region "Gestion de l'enregistrement de la table"
    Public Sub Delete() Implements IRowEnum.Delete
        For Each row As IRow In m_rows
            row.Delete()
        Next
    End Sub

    Public Sub Remove() Implements IRowEnum.Remove
        For Each row As IRow In m_rows
            row.Remove()
        Next
    End Sub

    ''' <summary>
    ''' Like TableID, only the first row is consulted.
    ''' </summary>
    Public ReadOnly Property PrimaryQuery(Optional ByVal Separator As String = ", ") As String Implements IRowEnum.PrimaryQuery
        Get
            If m_rows.Length = 0 OrElse m_rows(0) Is Nothing Then Return String.Empty
            Return m_rows(0).PrimaryQuery(Separator)
        End Get
    End Property

    ''' <summary>
    ''' Each non-null row is saved in array order. The return value is the array length with Nothing
    ''' slots included, so three slots with one Nothing report 3.
    ''' </summary>
    Public Function Update(Optional ByVal bUpdateOnDirty As Boolean = False) As Integer _
        Implements IRowEnum.Update
        For Each row As IRow In m_rows
            If row Is Nothing Then Continue For
            row.Update(False)
        Next
        Me.Dirty = False
        Return m_rows.Length
    End Function

    Public Sub Undo() Implements IRowEnum.Undo
        For Each row As IRow In m_rows
            If row Is Nothing Then Continue For
            row.Undo()
        Next
        Me.Dirty = False
    End Sub

    Public Sub Refresh() Implements IRowEnum.Refresh
        For Each row As IRow In m_rows
            If row Is Nothing Then Continue For
            row.Refresh()
        Next
        Me.Dirty = False
    End Sub

    Public Sub Reload() Implements IRowEnum.Reload
        For Each row As IRow In m_rows
            row.Reload()
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Applies the same source row to every member, so each row in the group receives its values.
    ''' withKey is passed through unchanged.
    ''' </summary>
    Public Sub CopyItemValue(rowToCopy As IRow, Optional ByVal withKey As Boolean = False) _
        Implements IRowEnum.CopyItemValue
        For Each row As IRow In m_rows
            row.CopyItemValue(rowToCopy, withKey)
        Next
    End Sub

    Public Sub CopyParentItemValue(rowToCopy As IRow, Optional ByVal withKey As Boolean = False) _
        Implements IRowEnum.CopyParentItemValue
        For Each row As IRow In m_rows
            row.CopyParentItemValue(rowToCopy, withKey)
        Next
    End Sub

#Region "Lecture dans les relations"
    ''' <summary>
    ''' Builds a parallel array in which slot i holds the child of row i under the relation. The
    ''' result is a new RowEnum over that array, so the children can be read together through Item.
    ''' </summary>
    Public Function GetChildRow(ByVal RelationName As String) As IRow _
        Implements IRowEnum.GetChildRow
        If m_rows.Length = 0 Then Return Nothing
        Dim rowArray(m_rows.Length - 1) As IRow
        Dim row As IRow
        Dim i As Integer = 0
        For Each row In m_rows
            rowArray(i) = row.GetChildRow(RelationName)
            i = i + 1
        Next
        Return New RowEnum(rowArray)
    End Function

    ''' <summary>
    ''' Concatenates the children of every row, in order, into one array grown by ReDim Preserve. It
    ''' returns a one-element array whose only item is a RowEnum over all of them. Nothing comes
    ''' back when the group is empty or no row has children.
    ''' </summary>
    Public Function GetChildRows(ByVal RelationName As String) As IRow() _
        Implements IRowEnum.GetChildRows
        If m_rows.Length = 0 Then Return Nothing
        Dim row As IRow
        Dim array As IRow()
        Dim i As Integer = 0
        Dim mainArray As IRow()
        For Each row In m_rows
            array = row.GetChildRows(RelationName)
            If Not array Is Nothing Then
                For Each rowTmp As IRow In array
                    If i = 0 Then
                        ReDim mainArray(i)
                        mainArray(i) = rowTmp
                    Else
                        ReDim Preserve mainArray(i)
                        mainArray(i) = rowTmp
                    End If
                    i = i + 1
                Next
            End If
        Next
        If i = 0 Then Return Nothing
        Return New RowEnum() {New RowEnum(mainArray)}
    End Function

    ''' <summary>
    ''' Returns True as soon as one row has a child under the relation, and False for an empty
    ''' group.
    ''' </summary>
    Public Function HasChildren(ByVal RelationName As String) As Boolean _
        Implements IRowEnum.HasChildren
        If m_rows.Length = 0 Then Return False
        Dim hasChild As Boolean
        Dim i As Integer = 0
        Dim row As IRow
        For Each row In m_rows
            hasChild = row.HasChildren(RelationName)
            If hasChild Then Return True
            i = i + 1
        Next
        Return False
    End Function

    Public Function GetParentRow(ByVal RelationName As String) As IRow _
        Implements IRowEnum.GetParentRow
        If m_rows.Length = 0 Then Return Nothing
        Dim rowArray(m_rows.Length - 1) As IRow
        Dim row As IRow
        Dim i As Integer = 0
        For Each row In m_rows
            rowArray(i) = row.GetParentRow(RelationName)
            i = i + 1
        Next
        Return New RowEnum(rowArray)
    End Function

    ''' <summary>
    ''' Merges the parents the same way GetChildRows merges children, but an empty group yields an
    ''' empty array. When no row has parents, mainArray stays Nothing, and the constructor turns
    ''' that into an empty RowEnum inside the one-element result.
    ''' </summary>
    Public Function GetParentRows(ByVal RelationName As String) As IRow() _
        Implements IRowEnum.GetParentRows
        If m_rows.Length = 0 Then Return New IRow() {}
        Dim i As Integer = 0
        Dim row As IRow
        Dim array As IRow()
        Dim mainArray As IRow() = Nothing
        For Each row In m_rows
            array = row.GetParentRows(RelationName)
            For Each rowTmp As IRow In array
                If i = 0 Then
                    ReDim mainArray(i)
                    mainArray(i) = rowTmp
                Else
                    ReDim Preserve mainArray(i)
                    mainArray(i) = rowTmp
                End If
                i = i + 1
            Next
        Next
        Return New RowEnum() {New RowEnum(mainArray)}
    End Function

    Public Sub SetParent(ByVal parentRow As IRow, ByVal relationName As String) _
        Implements IRowEnum.SetParent
        ' An AppException passes through unchanged. Any other failure is wrapped in a new
        ' AppException built from the original exception.
        Try
            For Each row As IRow In m_rows
                row.SetParent(parentRow, relationName)
            Next
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Impossible de mettre à jour le parent")
        End Try
    End Sub
#End Region


#Region "ATTENTION non porté"
    Public Overridable Sub Locate() Implements IRowEnum.Locate
    End Sub

    Public Sub OnRowDeleted() Implements IRowEnum.OnRowDeleted
    End Sub

    Public Overridable Sub AddToSelection() Implements IRowEnum.AddToSelection
    End Sub
    Public Overridable Sub ValueUpdated() Implements IRowEnum.ValueUpdated
    End Sub
#End Region


    ''' <summary>
    ''' Merges another group into this one, treating a Nothing or empty array as empty. Rows already
    ''' present are skipped by reference identity (Is), not by value. Each new row grows the array
    ''' by one slot; for an existing group {A, B} and an incoming {B, C}, B is skipped and the
    ''' result is {A, B, C}.
    ''' </summary>
    Public Sub AddRow(rowEnum As RowEnum)
        For Each row As IRow In rowEnum.GetRows
            If m_rows Is Nothing OrElse m_rows.Length = 0 Then
                ReDim m_rows(0)
                m_rows(0) = row
            Else
                Dim contain As Boolean = False
                For Each elem As IRow In m_rows
                    If (elem Is row) Then
                        contain = True
                    End If
                Next
                If (contain = False) Then
                    ReDim Preserve m_rows(m_rows.Length)
                    m_rows(m_rows.Length - 1) = row
                End If
            End If
        Next
    End Sub
End Class
