' Stamps a column with today's date whenever the row is in any state other than Unchanged.
' SetValue returns without effect on null arguments or unchanged rows. Create only records
' on_update_only, true by default, which callers read through Attribute.
Imports Welvoto.Topoforms.Engine.API

Public Class ModificationDate
    Implements IValueGenerator

    Protected m_pParent As IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    Protected m_pAttributes As Hashtable = New Hashtable

    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent
        m_pxmlElement = XMLElement
        With New XML(XMLElement)
            ' Only on_update_only is recorded; this generator has no other settings.
            .SetAttribute(m_pAttributes, "on_update_only", True, "boolean")
        End With
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
    End Sub

    ''' <summary>
    ''' Returns value generator identifier
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
        Get
            ' Prefers identifier, then name, then the element's tag name.
            If m_pAttributes.Contains("identifier") Then
                Return m_pAttributes("identifier")
            Else
                If m_pAttributes.Contains("name") Then
                    Return m_pAttributes("name")
                Else
                    Return m_pxmlElement.Name
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns enumerator attribute value
    ''' </summary>
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IValueGenerator.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then
                    Return [default]
                Else
                    Return m_pAttributes(Name)
                End If
            Catch ex As Exception
                Return [default]
            End Try
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns current value generator object workspace
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IValueGenerator.Workspace
        Get
            If m_pParent Is Nothing Then Return Nothing
            If Not TypeOf m_pParent Is IDataObject Then Return Nothing
            Return DirectCast(m_pParent, IDataObject).Workspace
        End Get
    End Property

    ''' <summary>
    ''' Compute and affect value of the specified column
    ''' </summary>
    Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
        If column Is Nothing Then Exit Sub
        If row Is Nothing Then Exit Sub
        ' The row must be a System.Data.DataRow for this cast to succeed; rows in any other state,
        ' such as Added or Modified, get stamped.
        If (CType(row, System.Data.DataRow)).RowState = DataRowState.Unchanged Then Exit Sub
        ' Date.Today has no time part, so several edits on the same day store the same value.
        row(column.ColumnName) = Date.Today
    End Sub
End Class
