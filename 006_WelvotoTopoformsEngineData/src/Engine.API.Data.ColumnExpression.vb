''' <summary>
''' Fills a column of a row by copying the value of another column of the same row, which by default
''' is named "exp_" plus the column name. Create stores the element and four boolean settings.
''' SetValue is reached through Column's GenerateValue methods. It writes only when the current
''' value counts as empty, unless update_if_not_null is set. It can skip its work while the form is
''' loading or saving, and it raises the column's IsChanging flag around the write. The linked
''' column is looked up by name on first use and then kept.
''' </summary>
Public Class ColumnExpression
    Implements IValueGenerator

    Protected m_pParent As IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    Protected m_pAttributes As Hashtable
    ''' <summary>
    ''' Cached after the first successful lookup and reused for every later row and column this
    ''' instance serves; while it is Nothing, each call looks it up again.
    ''' </summary>
    Protected m_linkedColumn As IColumn

#Region " Methods "

    Public Sub New()
        m_pAttributes = New Hashtable
    End Sub

    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) _
    Implements IObject.Create

        m_pParent = Parent
        m_pxmlElement = XMLElement

        Dim XML As New Engine.API.XML(XMLElement)

        XML.SetAttribute(m_pAttributes, "update_if_not_null", False, "boolean")
        XML.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
        XML.SetAttribute(m_pAttributes, "update_on_load", True, "boolean")
        XML.SetAttribute(m_pAttributes, "update_on_save", True, "boolean")

    End Sub

    Public Sub Destroy() Implements IObject.Destroy

    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            If m_pAttributes.Contains("identifier") Then
                Return CType(m_pAttributes.Item("identifier"), String)
            ElseIf m_pAttributes.Contains("name") Then
                Return CType(m_pAttributes.Item("name"), String)
            Else
                ' With neither identifier nor name in the attribute table, the element's tag name
                ' is used.
                Return m_pxmlElement.Name
            End If
        End Get
    End Property

    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes.Item(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IDataObject.Workspace
        Get
            If m_pParent Is Nothing Then Return Nothing
            If Not TypeOf m_pParent Is IDataObject Then Return Nothing
            Return CType(m_pParent, IDataObject).Workspace
        End Get
    End Property

#End Region

    Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue

        If column Is Nothing Then Exit Sub
        If row Is Nothing Then Exit Sub

        ' Returns at once on a nested call made while this generator's own write for the column is
        ' in progress.
        If column.IsChanging Then Exit Sub

        ' Both settings default to True, so a phase is skipped only when the element sets its flag
        ' to False.
        If Me.Attribute("update_on_load", Nothing) = False And App.CurrentFormStatus = App.enumFormStatus.IsLoading Then Exit Sub
        If Me.Attribute("update_on_save", Nothing) = False And App.CurrentFormStatus = App.enumFormStatus.IsSaving Then Exit Sub

        ' Value 1 means empty. DBNull, a numeric 0, "0", or text that is blank after trimming all
        ' count as empty. For example, 5 or "abc" gives 0, while "  " gives 1.
        Dim oValue As Object = row.Item(column.ColumnName)
        Dim lV As Integer

        If TypeOf oValue Is DBNull Then
            lV = 1
        Else
            If Not TypeOf oValue Is Date AndAlso oValue = "0" Then
                lV = 1
            Else
                If String.Empty.Equals(Trim(CStr(oValue))) Then
                    lV = 1
                Else
                    lV = 0
                End If
            End If
        End If

        ' With update_if_not_null set, an existing value is overwritten as well.
        If CBool(lV) OrElse Me.Attribute("update_if_not_null", Nothing) Then

            column.IsChanging = True
            Try

            ' On first use, expression_column defaults to "exp_" plus the column name (price
            ' becomes exp_price), and that column is looked up in the row's table.
            If Me.m_linkedColumn Is Nothing Then
                Dim XML As New Engine.API.XML(Me.m_pxmlElement)
                XML.SetAttribute(Me.m_pAttributes, "expression_column", "exp_" & column.ColumnName, "empty")
                Me.m_linkedColumn = row.Table.Item(CStr(Me.Attribute("expression_column", Nothing)))
            End If
            If Me.m_linkedColumn IsNot Nothing Then
                row.Item(column.ColumnName) = row.Item(Me.m_linkedColumn.ColumnName)
            End If

            Finally
                ' Clears the guard even when the lookup or the assignment throws.
                column.IsChanging = False
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Builds the linked column directly from an element, by class name, with this generator as its
    ''' parent; SetValue then uses it without looking a column up by name.
    ''' </summary>
    Protected Sub CreateExpressionColumn(ByVal pXMLElement As System.Xml.XmlElement)
        If pXMLElement Is Nothing Then Exit Sub
        Dim pXML As Engine.API.XML
        pXML = New Engine.API.XML(pXMLElement)
        m_linkedColumn = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IColumn)
        If m_linkedColumn IsNot Nothing Then
            m_linkedColumn.Create(Me, pXMLElement)
        End If
        pXML = Nothing

    End Sub

End Class
