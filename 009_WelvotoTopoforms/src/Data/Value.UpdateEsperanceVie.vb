' Clears the target column of a row when the row's parent, found through the relation named in the
' XML, has FORME equal to 62 or STADE_DEVELOP equal to 68. Create must run before SetValue,
' because SetValue takes the relation name from the attribute table that Create fills. The two
' parent checks are independent, so either one alone clears the column. When neither matches, or
' there is no parent row, the column keeps its value.
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.Data

Namespace Data
    ''' <summary>
    ''' Update ESPERANCE_VIE
    ''' Annule la valeur de ESPERANCE_VIE selon la forme et le stade de développement de l'arbre parent
    ''' </summary>
    ''' <remarks></remarks>
    Public Class UpdateEsperanceVie
        Implements IValueGenerator
        ' Ex: <Value name="UPDATE_ESPERANCE_VIE" type="UpdateEsperanceVie" relation="REL_DIAGNOSTIC_ARBRE"/>

        ' Variables
        Protected m_pParent As IObject
        Protected m_pxmlElement As System.Xml.XmlElement
        ''' <summary>
        ''' Holds the settings read from the XML element in Create; Identifier, Attribute and
        ''' SetValue all read from this table.
        ''' </summary>
        Protected m_pAttributes As Collections.Hashtable = New Collections.Hashtable

        '----------
        '-- Create
        '----------
        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            ' Parent and xml node
            m_pParent = Parent
            m_pxmlElement = XMLElement

            '-- Read general Values settings
            ' Default
            With New Welvoto.Topoforms.Engine.API.XML(XMLElement)
                .SetAttribute(m_pAttributes, "on_update_only", False, "empty")
                .SetAttribute(m_pAttributes, "relation", Nothing, "empty")
            End With
        End Sub
        '-----------
        '-- Destroy
        '-----------
        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy
            ' Do nothing
        End Sub

        '------------
        '-- Identifier
        '------------
        ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                ' Return the Values identifier 
                If m_pAttributes.Contains("identifier") Then
                    Return m_pAttributes("identifier")
                ElseIf m_pAttributes.Contains("name") Then
                    Return m_pAttributes("name")
                Else
                    ' With neither an identifier nor a name entry, the XML element's tag name
                    ' serves as the identifier.
                    Return m_pxmlElement.Name
                End If
            End Get
        End Property
        '------------
        '-- Attribute
        '------------
        ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                ' Any failure of the lookup yields the default instead of an exception; for
                ' example a Nothing name makes Hashtable.Contains throw ArgumentNullException, and
                ' the caller gets [default].
                Try
                    If m_pAttributes.Contains(Name) Then
                        Return m_pAttributes.Item(Name)
                    Else
                        Return [default]
                    End If
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        '--------------
        '-- Workspace
        '--------------
        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                ' Return the current workspace if function
                ' is called from a dataobject 
                ' Otherwise return nothing, it can happen
                If (m_pParent Is Nothing OrElse Not TypeOf (m_pParent) Is IDataObject) Then
                    ' A workspace exists only when the parent is an IDataObject, so callers must
                    ' handle Nothing.
                    Return Nothing
                Else
                    Return CType(m_pParent, IDataObject).Workspace
                End If
            End Get
        End Property

        Public Sub SetValue( _
            ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, _
            ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Exit Sub
            If row Is Nothing Then Exit Sub

            'Reinitialisation de l'esperance de vie

            Dim ParentReinitialisation As Welvoto.Topoforms.Engine.Data.IRow
            Dim sRelationEsperance As String = CType(m_pAttributes("relation"), String)
            ' The parent row is looked up by the relation name configured in the XML, not by a
            ' fixed relation.
            ParentReinitialisation = row.GetParentRow(sRelationEsperance)
            If ParentReinitialisation Is Nothing Then Exit Sub

            ' The DBNull test must come first: comparing DBNull with 62 through late binding
            ' throws InvalidCastException instead of returning False.
            If Not TypeOf ParentReinitialisation.Item("FORME") Is DBNull Then
                If ParentReinitialisation.Item("FORME") = 62 Then 'Ou Forme = coupe
                    ' Example: a parent with FORME 62 and STADE_DEVELOP 10 clears the column here,
                    ' and FORME 10 with STADE_DEVELOP 68 clears it below. FORME 10 with
                    ' STADE_DEVELOP 10 leaves it as it was.
                    row.Item(column.ColumnName) = DBNull.Value
                End If
            End If

            If Not TypeOf ParentReinitialisation.Item("STADE_DEVELOP") Is DBNull Then
                If ParentReinitialisation.Item("STADE_DEVELOP") = 68 Then 'Ou Stade de develop = mort
                    row.Item(column.ColumnName) = DBNull.Value
                End If
            End If


        End Sub

    End Class
End Namespace
