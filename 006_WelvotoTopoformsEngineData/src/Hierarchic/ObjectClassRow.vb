' Wraps a row of the object-class table and exposes its numeric id, GUID, name, a hierarchy byte
' and a hierarchy table name as typed properties. Each accessor looks up its column name from an
' attribute of the owning table on every call, so the class hard-codes no column names. Status is
' the only member that does not touch the row's own columns; it passes the question to the owning
' table, treated as an IObjectClassTable.
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Namespace Hierarchic
#Region "Commentaires"
    ''' <exclude/>
#End Region
    Public Class ObjectClassRow
        Inherits Row
        Implements IObjectClassRow


        Public Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property ClassID() As Decimal Implements IObjectClassRow.ClassID
            Get
                Return Me(m_pParent.Attribute("class_id_field_name", Nothing))
            End Get
            Set(ByVal Value As Decimal)
                Me(m_pParent.Attribute("class_id_field_name", Nothing)) = Value
            End Set
        End Property

        Public Property ClassGUID() As String Implements IObjectClassRow.ClassGUID
            Get
                Return Me(m_pParent.Attribute("class_guid_field_name", Nothing))
            End Get
            Set(ByVal Value As String)
                Me(m_pParent.Attribute("class_guid_field_name", Nothing)) = Value
            End Set
        End Property

        Public Property ClassName() As String Implements IObjectClassRow.ClassName
            Get
                Return Me(m_pParent.Attribute("class_name_field_name", Nothing))
            End Get
            Set(ByVal Value As String)
                Me(m_pParent.Attribute("class_name_field_name", Nothing)) = Value
            End Set
        End Property

        ''' <summary>
        ''' Reading narrows the stored value to Byte, so a column value above 255 or below 0 raises
        ''' an overflow error instead of returning a value.
        ''' </summary>
        Public Property Hierarchy() As Byte Implements IObjectClassRow.Hierarchy
            Get
                Return Me(m_pParent.Attribute("hierarchy_field_name", Nothing))
            End Get
            Set(ByVal Value As Byte)
                Me(m_pParent.Attribute("hierarchy_field_name", Nothing)) = Value
            End Set
        End Property

        Public Property HierarchyTableName() As String Implements IObjectClassRow.HierarchyTableName
            Get
                Return Me(m_pParent.Attribute("hierarchytable_field_name", Nothing))
            End Get
            Set(ByVal Value As String)
                Me(m_pParent.Attribute("hierarchytable_field_name", Nothing)) = Value
            End Set
        End Property

        ''' <summary>
        ''' Any exception, including a failed cast when the owning table is not an
        ''' IObjectClassTable, returns the caller's default, so a failure with no default given
        ''' yields False. The classGUID argument is passed on as given and is not taken from this
        ''' row's own ClassGUID.
        ''' </summary>
        <[ReadOnly](False)> _
        <TypeConverter(GetType(PrivilegeConverter))> _
        Public ReadOnly Property Status(ByVal statusName As String, ByVal classGUID As String, Optional ByVal [default] As Boolean = False) As Boolean Implements IObjectClassRow.Status
            Get
                Try
                    Return DirectCast(m_pParent, IObjectClassTable).Status(statusName, classGUID, [default])
                Catch
                    Return [default]
                End Try
            End Get
        End Property


    End Class
End Namespace
