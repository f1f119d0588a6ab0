Imports Welvoto.Topoforms.Engine.API

''' <summary>
''' Calculate the value of generator column, picking the column column_name
''' Of the child row choosen by testing the child rows using the max method.
''' </summary>
''' <remarks>
''' This value generator allow to retrieve the value of a column in a child row.
''' The child row is choosen beetween itchild rows in terms of finding the max value of the specified column. <br/>
''' The attributes needed for the generator are: <br/>
''' - relation_name      : the name of the relation to the child rows. <br/>
''' - max_column_name    : the name of the column used as argument into the max method. <br/>
''' - column_name         : the name of the child column whose value is retrieved. <br/>
''' </remarks>
Public Class MaxFromRelation
    Implements IValueGenerator

    Protected m_pParent As IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    Protected m_pAttributes As Hashtable = New Hashtable

    ''' <summary>
    ''' Defaults: on_update_only is True and update_on_load is False.
    ''' </summary>
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent
        m_pxmlElement = XMLElement
        With New XML(XMLElement)
            .SetAttribute(m_pAttributes, "on_update_only", True, "boolean")
            .SetAttribute(m_pAttributes, "update_on_load", False, "boolean")

            .SetAttribute(m_pAttributes, "relation_name", String.Empty, "empty")
            ' A missing name is only logged here and Create still succeeds; SetValue checks
            ' again and throws.
            If m_pAttributes("relation_name") = String.Empty Then App.Trace("Le nom de la relation n'est pas défini.", App.logSeverity.Error, , XMLElement)
            .SetAttribute(m_pAttributes, "column_name", String.Empty, "empty")
            If m_pAttributes("column_name") = String.Empty Then App.Trace("Le nom de la colonne à retrouver n'est pas défini.", App.logSeverity.Error, , XMLElement)
            .SetAttribute(m_pAttributes, "max_column_name", String.Empty, "empty")
            If m_pAttributes("max_column_name") = String.Empty Then App.Trace("Le nom de la colonne à trier n'est pas défini.", App.logSeverity.Error, , XMLElement)
        End With
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
    End Sub

    ''' <summary>
    ''' Returns value generator identifier
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
        Get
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
        ' Null input, or the first form load without update_on_load, leaves the row unchanged.
        If column Is Nothing Then Exit Sub
        If row Is Nothing Then Exit Sub
        ' Si on n'a pas demandé de recalculer à l'ouverture du formulaire, ne pas modifier.
        If (Me.Attribute("update_on_load") = False And App.CurrentFormStatus = App.enumFormStatus.IsLoading) Then Exit Sub
        Try
            Try
                ' Check default attributes
                If m_pAttributes("relation_name") = String.Empty Then Throw New API.AppException("Le nom de la relation n'est pas défini pour le calcul de la colonne " & column.ColumnName & ".", Me.m_pxmlElement)

                ' Check if the relation is available.
                If row.Table.ChildRelations.IndexOf(m_pAttributes("relation_name")) = -1 Then Throw New API.AppException("La relation " & m_pAttributes("relation_name") & " n'existe pas pour la table " & row.Table.Name & ".", Me.m_pxmlElement)
                ' The IndexOf check above gives a named error instead of the indexer failing
                ' on an unknown relation.
                Dim oDataRelation As DataRelation = row.Table.ChildRelations.Item(m_pAttributes("relation_name"))
                ' Get data row child table reference.
                Dim oChildDataTable As ITable = oDataRelation.ChildTable
                ' Get the values to compare.
                If Me.Attribute("column_name") = String.Empty Then Throw New API.AppException("Le nom de la colonne à retrouver n'est pas défini pour le calcul de " & column.ColumnName & ".", Me.m_pxmlElement)
                ' The child rows come from the current row's own relation only.
                Dim oDataRows() As IRow = row.GetChildRows(m_pAttributes("relation_name"))
                Dim myField() As Object
                ' With no child rows, the column keeps its current value.
                If oDataRows.Length >= 2 Then
                    ' Get array.
                    myField = (From oDataRow As IRow In oDataRows Order By oDataRow.Item(Me.Attribute("max_column_name")) Ascending Select oDataRow.Item(Me.Attribute("column_name"))).ToArray
                    ' Ascending order makes the last element the column_name value of the
                    ' child with the largest max_column_name. LINQ OrderBy is stable, so among
                    ' tied maxima the last child in relation order wins. For example, sort
                    ' values 3, 9, 9 return the third child's value.
                    row(column.ColumnName) = myField(myField.Length - 1)
                ElseIf oDataRows.Length = 1 Then
                    ' Single row. Just get the value.
                    row(column.ColumnName) = oDataRows(0).Item(Me.Attribute("column_name"))
                End If
            Catch ex As AppException
                ' AppException passes through; other errors are wrapped with the column name.
                Throw ex
            Catch ex As Exception
                Throw New API.AppException(ex, "Erreur lors du calcul de la colonne " & column.ColumnName & ".", Me.m_pxmlElement)
            End Try
        Finally

        End Try
    End Sub
End Class
