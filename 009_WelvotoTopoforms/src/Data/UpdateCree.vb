' Marks a record by writing 1 into the generated column every time SetValue runs, then traces the
' new value. Create only stores the parent, the XML element and on_update_only, with True as
' fallback, in m_pAttributes. Identifier, Attribute and Workspace read that state back in the same
' way as the other value generators in this folder.
#If Not Void Then
Imports Welvoto.Topoforms.Engine.Data

Namespace Data

    Public Class UpdateCree
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator
        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        Protected m_pxmlElement As Xml.XmlElement
        ''' <summary>
        ''' Parameter table filled by Create; SetValue itself reads nothing from it.
        ''' </summary>
        Protected m_pAttributes As Hashtable = New Hashtable

        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            Me.m_pParent = Parent
            Me.m_pxmlElement = XMLElement

            '=== Récupération des paramètres ==========================================================================
            Dim xmlParam As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

            ' on_update_only is stored with True as fallback and is only reachable through
            ' Attribute.
            xmlParam.SetAttribute(Me.m_pAttributes, "on_update_only", True, "boolean")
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
        ''' Overwrites the previous value, null or not, with 1 whenever both arguments are present.
        ''' The row is not marked dirty here, and the trace shows the value read back after the
        ''' write.
        ''' </summary>
        Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Return
            If row Is Nothing Then Return

            row.Item(column.ColumnName) = 1
            Welvoto.Topoforms.Engine.App.Trace("Cree modified : " & row.Item(column.ColumnName))
        End Sub
    End Class

End Namespace

#End If
