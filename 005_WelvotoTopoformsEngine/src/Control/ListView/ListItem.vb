' Represents one list-view row bound to a data row, and passes that row on when the user clicks or
' double-clicks it. The parent set by Create supplies everything external: the workspace when it
' is an IDataObject, and the two data receivers and the row request when it is an IListItemClass.
' Any other parent leaves these Nothing, and the click handlers then do nothing. GetRows turns the
' bound row into the array sent to a receiver, expanding it through the row request when there is
' one. Removal destroys the binder types attached through AddBinderType before the item leaves the
' list.
Imports System.Windows.Forms.Control
Imports System.ComponentModel

Namespace Control.ListView

Public Class ListItem
    Inherits System.Windows.Forms.ListViewItem
    Implements Welvoto.Topoforms.Engine.IObject, Welvoto.Topoforms.Engine.IControlItem, Welvoto.Topoforms.Engine.Control.IListItem

    Protected m_pParent As IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    Protected m_pAttributes As Hashtable

    ''' <summary>
    ''' Set only through Data. The getters cast a non-Nothing row to System.Data.DataRow, so any row
    ''' stored here must derive from it, or reading Data throws an InvalidCastException.
    ''' </summary>
    Private m_row As Welvoto.Topoforms.Engine.Data.IRow
    ''' <summary>
    ''' Created on the first AddBinderType call and Nothing until then, which Remove checks for.
    ''' </summary>
    Private m_binderTypes As ArrayList

    Public Sub New()
        MyBase.New()

        m_pAttributes = New Hashtable

    End Sub

#Region "Implémentation des méthodes de l'interface IObject"
    Public Overridable Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.IObject.Create

        m_pParent = Parent
        m_pxmlElement = XMLElement

    End Sub

    Public Overridable Sub Destroy() Implements Welvoto.Topoforms.Engine.IObject.Destroy

        ' Destroy goes through the overridden Remove, so the binder types are destroyed as well as
        ' the item being taken out of its list.
        Remove()

    End Sub

    Public Overridable ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.IObject.Identifier
        Get
            If m_pAttributes.Contains("identifier") Then
                Return m_pAttributes("identifier")
            ElseIf m_pAttributes.Contains("name") Then
                Return m_pAttributes("name")
            Else
                ' Nothing in this class writes "identifier" or "name" to the table, so this
                ' fallback is the usual result, and it needs Create to have set the element.
                Return m_pxmlElement.Name
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.IObject.Attribute
        Get
            Try
                If m_pAttributes.Contains(Name) Then
                    Attribute = m_pAttributes(Name)
                Else
                    Attribute = [default]
                End If
            Catch
                Attribute = [default]
            End Try
        End Get
    End Property

#End Region

#Region "Implémentation des méthodes de l'interface IControlitem"
    Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.IControlItem.Workspace
        Get
            If m_pParent Is Nothing Then Return Nothing
            If TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then Return DirectCast(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            Return Nothing
        End Get
    End Property

    Public Overridable Property Data() As Welvoto.Topoforms.Engine.Data.IRow Implements Welvoto.Topoforms.Engine.IControlItem.Data
        Get
            ' A row whose RowState is Detached is reloaded before it is returned. Attached rows
            ' come back exactly as stored.
            If m_row IsNot Nothing AndAlso DirectCast(m_row, System.Data.DataRow).RowState = System.Data.DataRowState.Detached Then
                m_row.Reload()
            End If
            Return m_row
        End Get
        Set(ByVal Value As Welvoto.Topoforms.Engine.Data.IRow)
            m_row = Value
        End Set
    End Property

    Public Overridable ReadOnly Property RequestData() As Welvoto.Topoforms.Engine.Data.IRow Implements IListItem.RequestData
        Get
            'return a new copy row
            If m_row IsNot Nothing AndAlso DirectCast(m_row, System.Data.DataRow).RowState = System.Data.DataRowState.Detached Then
                m_row.Reload()
            End If

            Dim pRows() As Welvoto.Topoforms.Engine.Data.IRow
            ' Unlike Data, this returns the first row of GetRows. That is the bound row itself
            ' when the parent has no row request, and the request's first row otherwise. Nothing
            ' comes back when there is no bound row or the request returns no rows.
            pRows = GetRows(m_row)
            If pRows Is Nothing OrElse pRows.Length = 0 Then
                Return Nothing
            Else
                Return pRows(0)
            End If
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements Welvoto.Topoforms.Engine.IControlItem.Name
        Get
            Return Me.Text
        End Get
    End Property

    Public Overridable ReadOnly Property ParentItem() As Welvoto.Topoforms.Engine.IControlItem Implements Welvoto.Topoforms.Engine.IControlItem.ParentItem
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ChildClasses() As Welvoto.Topoforms.Engine.Data.IRow() Implements Welvoto.Topoforms.Engine.IControlItem.ChildClasses
        Get
            Throw New System.NotImplementedException("ListItem.ChildClasses")
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Add a new BinderType
    ''' </summary>
    Public Sub AddBinderType(ByVal pBinderType As Welvoto.Topoforms.Engine.Binding.Type.IObject) Implements IControlItem.AddBinderType
        If m_binderTypes Is Nothing Then
            m_binderTypes = New ArrayList
        End If
        ' Duplicates are not checked, so adding the same binder twice makes Remove destroy it
        ' twice.
        m_binderTypes.Add(pBinderType)
    End Sub

    Public Overrides Sub Remove()
        If Not m_binderTypes Is Nothing Then
            Dim pBinder As Welvoto.Topoforms.Engine.Binding.Type.IObject
            For Each pBinder In m_binderTypes
                ' Every stored binder type is cast to the engine's IObject, so each one must
                ' implement it, or Remove throws before the item leaves the list.
                CType(pBinder, Welvoto.Topoforms.Engine.IObject).Destroy()
            Next
            ' Clearing the list after destroying its contents means a second Remove does not
            ' destroy the same binders again.
            m_binderTypes.Clear()
        End If
        MyBase.Remove()
    End Sub

    Public Sub DeleteRow()
        Dim pRow As Welvoto.Topoforms.Engine.Data.IRow
        Dim pRows() As Welvoto.Topoforms.Engine.Data.IRow

        pRow = Me.Data
        If pRow Is Nothing Then Exit Sub
        ' ReDim to -1 makes a zero-length array, so the click receiver is sent no rows rather than
        ' the row about to be deleted.
        ReDim pRows(-1)
        If Not Me.DataSenderClick Is Nothing Then Me.DataSenderClick.BindData(pRows, "")
        pRow.Delete()
        Me.Remove()

    End Sub

    Public Overridable Sub OnAdding(ByRef cancel As Boolean) Implements IListItem.OnAdding
    End Sub

    Public Overridable Sub OnAdd() Implements IListItem.OnAdd
    End Sub

    Public Overridable Sub OnDoubleClick(ByVal pParent As System.Windows.Forms.Form) Implements IListItem.OnDoubleClick
        'Envoi de la données associées à l'item cliqué
        If Not Me.DataSender Is Nothing Then
            ' The parent form is set before binding so the receiver can refer to it. A binding
            ' failure is shown, and Finally restores the cursor.
            Try
                Cursor.Current = Cursors.WaitCursor
                App.ParentForm = pParent
                Me.DataSender.BindData(GetRows(Me.Data), "")
            Catch ex As API.AppException
                ex.ShowMsg()
            Catch ex As Exception
                Dim pAppEx As New API.AppException(ex)
                pAppEx.ShowMsg()
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End If
    End Sub

    Public Overridable Sub OnClick(ByVal pParent As System.Windows.Forms.Form) Implements IListItem.OnClick
        'Envoi de la données associées à l'item cliqué
        If Not Me.DataSenderClick Is Nothing Then
            Try
                ' The wait cursor is set inside Try so that Finally restores the default even when
                ' binding throws. Any exception is shown as an AppException rather than rethrown.
                Cursor.Current = Cursors.WaitCursor
                Me.DataSenderClick.BindData(GetRows(Me.Data), "")
            Catch ex As API.AppException
                ex.ShowMsg()
            Catch ex As Exception
                Dim pAppEx As New API.AppException(ex)
                pAppEx.ShowMsg()
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Return array of rows associated with param row
    ''' </summary>
    Protected Function GetRows(ByVal row As Welvoto.Topoforms.Engine.Data.IRow) As Welvoto.Topoforms.Engine.Data.IRow()
        Dim pRows() As Welvoto.Topoforms.Engine.Data.IRow

        ' Worked cases: no row gives a zero-length array, and a row with no row request gives a
        ' one-element array holding that row. Otherwise the request decides which rows are
        ' returned.
        If row Is Nothing Then
            ReDim pRows(-1)
            Return pRows
        End If

        If Me.RowRequest Is Nothing Then
            ReDim pRows(0)
            pRows(0) = row
            Return pRows
        Else
            Return (Me.RowRequest.GetRows(row))
        End If
    End Function

    Protected ReadOnly Property DataSender() As Welvoto.Topoforms.Engine.Binding.IDataReceiver
        Get
            ' A parent of any other type, or no parent at all, yields Nothing here.
            If TypeOf m_pParent Is IListItemClass Then
                With DirectCast(m_pParent, IListItemClass)
                    Return .DataSender
                End With
            End If
            Return Nothing
        End Get
    End Property
    Protected ReadOnly Property DataSenderClick() As Welvoto.Topoforms.Engine.Binding.IDataReceiver
        Get
            If TypeOf m_pParent Is IListItemClass Then
                With DirectCast(m_pParent, IListItemClass)
                    Return .DataSenderClick
                End With
            End If
            Return Nothing
        End Get
    End Property
    Protected ReadOnly Property RowRequest() As Welvoto.Topoforms.Engine.Tool.IRowRequest
        Get
            If TypeOf m_pParent Is IListItemClass Then
                With DirectCast(m_pParent, IListItemClass)
                    Return .RowRequest
                End With
            End If
            Return Nothing
        End Get
    End Property
End Class


End Namespace
