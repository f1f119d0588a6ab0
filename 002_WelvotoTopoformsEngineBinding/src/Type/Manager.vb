' Type.Manager specializes the binding manager for a binding class: it wraps another engine
' object, which it creates and destroys alongside itself. Create must run after the constructor;
' it takes the parent as the binding class and passes the wrapped object up as the base manager's
' parent. Rows passed in are replaced by the rows the binding class returns for them before the
' base routing runs. SetRelated merges newly related rows into the current set unless a
' parent-child relation makes a direct rebind possible.
Option Explicit On

Imports Welvoto.Topoforms.Engine.Data

Namespace Type
Partial Public Class Manager : Inherits Binding.Manager : Implements IObject
    Protected m_pBindingObject As Topoforms.Engine.IObject
    Protected m_pBindingClass As [Class].IClass
    ''' <summary>
    ''' The object given here is used without a null check in Create and Destroy, so it must not be
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal pBindingObject As Topoforms.Engine.IObject)
        m_pBindingObject = pBindingObject
    End Sub

    ''' <summary>
    ''' Because the base gets m_pBindingObject as its parent, the base's Workspace lookup and the
    ''' visibility check in UpdateRow go through the wrapped object.
    ''' </summary>
    Public Overrides Sub Create(ByVal Parent As Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement)
        m_pBindingClass = CType(Parent, [Class].IClass)
        m_pBindingObject.Create(Parent, XMLElement)
        MyBase.Create(m_pBindingObject, XMLElement)
    End Sub

    Public Overrides Sub Destroy()
        If Not (m_pBindingObject Is Nothing) Then m_pBindingObject.Destroy()
        MyBase.Destroy()
    End Sub

#Region "IDataHandler"
    ''' <summary>
    ''' Overridden as a no-op, so AddRow no longer throws NotSupportedException for this type.
    ''' </summary>
    Public Overrides Sub AddRow()
    End Sub

    Public Overrides Sub DeleteRow(ByRef cancel As Boolean)
        MyBase.DeleteRow(cancel)
    End Sub

    Protected ReadOnly Property BindingClass() As [Class].IClass
        Get
            Return Me.m_pBindingClass
        End Get
    End Property
    Protected ReadOnly Property BindingInfo() As Binding.Info.IField
        Get
            Return CType(Me.BindingClass.BindingInfo, Binding.Info.IField)
        End Get
    End Property


    ''' <summary>
    ''' Zero rows map to GetRows(Nothing) and one row maps to GetRows(that row); two or more rows
    ''' are passed on unchanged.
    ''' </summary>
    Public Overrides Overloads Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object
        If pRows Is Nothing OrElse pRows.Length = 0 Then
            pRows = Me.BindingClass.GetRows(Nothing)
        ElseIf pRows.Length = 1 Then
            pRows = Me.BindingClass.GetRows(pRows(0))
        End If
        Return MyBase.BindData(pRows, Behaviour)
    End Function

    ''' <summary>
    ''' Unlike BindData, any non-empty input is reduced to its first row before GetRows, so extra
    ''' rows are ignored.
    ''' </summary>
    Public Overrides Overloads Function BindNewData(ByVal pRows() As Data.IRow) As Object
        If pRows Is Nothing OrElse pRows.Length = 0 Then
            pRows = Me.BindingClass.GetRows(Nothing)
        Else
            pRows = Me.BindingClass.GetRows(pRows(0))
        End If
        Return MyBase.BindNewData(pRows)
    End Function

    Public Overrides Overloads Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As transactionAction)
        If pRows Is Nothing OrElse pRows.Length = 0 Then
            pRows = Me.BindingClass.GetRows(Nothing)
        Else
            pRows = Me.BindingClass.GetRows(pRows(0))
        End If
        MyBase.UnbindData(pRows, eTransaction)
    End Sub

    ''' <summary>
    ''' GetRows must not return Nothing, because its length is read at once.
    ''' </summary>
    Public Overrides Sub SetRelated(ByVal relatedRow As Data.IRow)

        ' Recupera l'array di rows richiesto dalla classe
        Dim bFound As Boolean
        Dim i, j, z As Integer, pRows() As Data.IRow
        Dim aRows() As IRow = Nothing
        If relatedRow Is Nothing Then
            pRows = Me.BindingClass.GetRows(Nothing)
        Else
            pRows = Me.BindingClass.GetRows(relatedRow)
        End If

        ' cerca tra le relazioni
        If pRows.Length >= 1 AndAlso Not relatedRow Is Nothing Then
            Dim relation As DataRelation = relatedRow.Table.FindRelation(pRows(0).Table.Name)
            If Not relation Is Nothing Then
                If relation.ChildTable.TableName = relatedRow.Table.Name Then
                    MyBase.BindData(pRows, "")
                    Exit Sub
                End If
            End If
        End If

        'si potrebbe anche fare che, per ogni riga restituita dal binding, provo a vedere se c'è il suo parent nel related. Opzione molto elegante, ma più onerosa dal punto di vista della performance.

        ' Copia le rows correnti
        j = 0
        ' This copy requires m_pRows to be set by an earlier bind; if it is Nothing, reading its
        ' length throws.
        For z = 0 To Me.m_pRows.Length - 1
            ReDim Preserve aRows(j)
            aRows(j) = Me.m_pRows(z)
            j += 1
        Next

        ' Arricchisce con i figli del related che non erano presenti
        Dim iObjectID As Integer

        ' Example: current rows with OBJECTID 1 and 2 and results 2 and 3 give 1, 2 and 3. Results
        ' whose id is in DeletedRows are skipped, and detached or deleted current rows are not
        ' used as matches.
        For i = 0 To pRows.Length - 1

            iObjectID = CInt(pRows(i).Item("OBJECTID"))
            If pRows(i).Table.DeletedRows.Contains(iObjectID) Then Continue For

            bFound = False
            For z = 0 To Me.m_pRows.Length - 1
                If (CType(Me.m_pRows(z), System.Data.DataRow).RowState = System.Data.DataRowState.Detached Or CType(Me.m_pRows(z), System.Data.DataRow).RowState = System.Data.DataRowState.Deleted) Then Continue For

                If Me.m_pRows(z).Item("OBJECTID") = pRows(i).Item("OBJECTID") Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound Then
                ReDim Preserve aRows(j)
                aRows(j) = pRows(i)
                j += 1
            End If
        Next

        ' If both arrays are empty, aRows is still Nothing and the receivers are rebound with
        ' Nothing.
        MyBase.BindData(aRows, "")

    End Sub
#End Region

#Region "IObject"
    ''' <summary>
    ''' Always reports False; assigned values are discarded.
    ''' </summary>
    Property AlwaysDisabled() As Boolean Implements IObject.AlwaysDisabled
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

#End Region

End Class
End Namespace
