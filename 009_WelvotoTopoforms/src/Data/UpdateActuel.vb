' Maintains a flag column whose value is 1, 0 or 2, and never changes a value of 2. SetValue first
' forces the flag to 1. It then lowers the flag to 0 in two cases. The first is when the
' configured date column holds a value; DetacherArbreUG then stamps today's date on the rows
' linked through REL_ARBRE_UGARBRE. The second is when a child row reached through the configured
' relation holds 70 or 66 in the configured column. Create must run first, because the column and
' relation names come from m_pAttributes.
Imports Welvoto.Topoforms.Engine.Data

Namespace Data

    Public Class UpdateActuel
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator
        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        Protected m_pxmlElement As Xml.XmlElement
        ''' <summary>
        ''' Parameter table filled by Create; SetValue reads the three name parameters from it
        ''' directly.
        ''' </summary>
        Protected m_pAttributes As Hashtable = New Hashtable

        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            Me.m_pParent = Parent
            Me.m_pxmlElement = XMLElement

            '=== Récupération des paramètres ==========================================================================
            Dim xmlParam As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

            xmlParam.SetAttribute(Me.m_pAttributes, "on_update_only", False, "empty")
            ' date_column_name, relation_name and column_name all fall back to empty strings, and
            ' SetValue treats an empty name as a check to skip.
            xmlParam.SetAttribute(Me.m_pAttributes, "date_column_name", String.Empty, "empty")
            xmlParam.SetAttribute(Me.m_pAttributes, "relation_name", String.Empty, "empty") ' nom de la relation élément parent/enfant de la table en cours
            xmlParam.SetAttribute(Me.m_pAttributes, "column_name", String.Empty, "empty")
        End Sub

        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy
            ' Rien à détruire
        End Sub

        ' Retourne l'Identifiant du générateur
        Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                ' Lookup order is identifier, then name, then the XML element's tag name.
                If Me.m_pAttributes.Contains("identifier") Then Return Me.m_pAttributes.Item("identifier")
                If Me.m_pAttributes.Contains("name") Then Return Me.m_pAttributes.Item("name")

                Return Me.m_pxmlElement.Name
            End Get
        End Property

        ' Retourne un attribut du XML
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                ' A missing key or any failure reading the table returns the caller's default.
                Try
                    If Not (Me.m_pAttributes.Contains(Name)) Then Return [default]
                    Return Me.m_pAttributes.Item(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ' Retourne le Workspace.
        Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                ' Returns Nothing unless the parent is an IDataObject.
                If Me.m_pParent Is Nothing OrElse Not TypeOf Me.m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then Return Nothing
                Return CType(Me.m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Recomputes the flag in column for row; null arguments leave everything unchanged.
        ''' </summary>
        Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Return
            If row Is Nothing Then Return

            ' A non-null 2 is kept and nothing else runs. A null or any other value is reset to 1
            ' before the checks below; for example, a 0 becomes 1 and stays 1 when no check lowers
            ' it.
            If Not TypeOf (row.Item(column.ColumnName)) Is DBNull AndAlso row.Item(column.ColumnName) = 2 Then Return
            row.Item(column.ColumnName) = 1

            'Passage Actuel à 0 si date fin attribuée et suppression de l'attachement si existant
            Dim iField As Integer
            Dim rowRelationChild As IRow()
            Dim strDateColumn As String
            Dim strRelationName As String
            Dim strColumnName As String

            ' Récupération du nom de la colonne contenant le nom de l'élément en cours
            strDateColumn = CType(Me.m_pAttributes("date_column_name"), String)

            ' Vérifie que la valeur de la colonne spécifiée correspond à l'élément en cours
            If Not (strDateColumn = String.Empty) Then
                ' A filled date column sets the flag to 0, closes the attachments and returns.
                ' This path does not reach the Dirty marking at the end of the method.
                If Not TypeOf (row.Item(strDateColumn)) Is DBNull Then
                    row.Item(column.ColumnName) = 0
                    DetacherArbreUG(row)
                    Return
                End If
            End If

            ' Récupération du nom de la relation enfant
            strRelationName = CType(Me.m_pAttributes("relation_name"), String)
            ' Without a relation name or a column name, the flag stays at the 1 set above.
            If strRelationName = String.Empty Then Return

            ' Récupération du nom de la colonne dans laquelle chercher
            strColumnName = CType(Me.m_pAttributes("column_name"), String)
            If strColumnName = String.Empty Then Return

            ' Récupère chaque couple enfant
            rowRelationChild = row.GetChildRows(strRelationName)
            ' When GetChildRows returns Nothing or an empty array, the method ends with the flag
            ' at 1 and the row not marked dirty.
            If Not rowRelationChild Is Nothing Then
                If rowRelationChild.Length = 0 Then Return

                ' Stops at the first child whose column holds 70 or 66; null values are skipped
                ' before comparing. For example, children holding 12, null and 66 give 0, while
                ' children holding 12 and 40 leave 1.
                For iField = 0 To rowRelationChild.Length - 1
                    ' Vérifie que la valeur de la colonne spécifiée correspond à l'élément en cours
                    If Not TypeOf (rowRelationChild(iField).Item(strColumnName)) Is DBNull Then
                        If (rowRelationChild(iField).Item(strColumnName) = 70) Or (rowRelationChild(iField).Item(strColumnName) = 66) Then
                            row.Item(column.ColumnName) = 0
                            Exit For
                        End If
                    End If
                Next iField

                ' Marquage la row comme étant dirty
                Welvoto.Topoforms.Engine.App.Trace("Column " & column.ColumnName & " modified : " & row.Item(column.ColumnName))
                ' Dirty is set whenever at least one child row was examined, even when the flag
                ' stayed at 1.
                row.Dirty = True
            End If
        End Sub

        ''' <summary>
        ''' Closes every attachment of the given record by writing today's date into
        ''' DT_FIN_ATTACHEMENT on each row reached through REL_ARBRE_UGARBRE. The column is
        ''' addressed by its source name, looked up on each child's own table.
        ''' </summary>
        Private Sub DetacherArbreUG(ByVal rowArbre As Welvoto.Topoforms.Engine.Data.IRow)
            Dim arioRelations() As Welvoto.Topoforms.Engine.Data.IRow
            Dim tblArio As Welvoto.Topoforms.Engine.Data.ITable
            Dim rowArio As Welvoto.Topoforms.Engine.Data.IRow

            arioRelations = rowArbre.GetChildRows("REL_ARBRE_UGARBRE")
            For Each rowArio In arioRelations
                tblArio = rowArio.Table
                rowArio.Item(tblArio.Column("DT_FIN_ATTACHEMENT").SourceColumnName) = Today()
            Next
        End Sub

    End Class

End Namespace
