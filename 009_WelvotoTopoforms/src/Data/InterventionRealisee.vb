' Sets a flag column to 1 when any unit linked to the row has a planning entry marked as done, and
' to 0 otherwise. SetValue follows the row's child units through REL_INTERVENTION_UG and each
' unit's planning entries through REL_UGINTERVENTION_PLANNING. An entry counts as done when its
' DT_REALISE or ID_INTERVENANT_REALISE field is not null. Whenever a row is given, the result is
' traced and the row is marked dirty.
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.IO
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports ESRI.ArcGIS.Geodatabase
Namespace Data
Public Class InterventionRealisee
    Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

#Region "Private Variables"
    Protected m_pParent As Welvoto.Topoforms.Engine.IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Settings read from the XML element; Create reads only on_update_only, and SetValue uses none
    ''' of them.
    ''' </summary>
    Protected m_pAttributes As New System.Collections.Hashtable()

#End Region

#Region "Implementation of IValueGenerator"

    Public Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IValueGenerator.Create
        Me.m_pParent = Parent
        Me.m_pxmlElement = XMLElement

        Dim xmlProps As XML = New XML(XMLElement)

        xmlProps.SetAttribute(Me.m_pAttributes, "on_update_only", False, "empty")
    End Sub

    Public Sub Destroy() Implements IValueGenerator.Destroy

    End Sub

    Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
        Get
            If m_pAttributes.Contains("identifier") Then
                Return CStr(m_pAttributes("identifier"))
            End If
            If m_pAttributes.Contains("name") Then
                Return CStr(m_pAttributes("name"))
            End If
            Return m_pxmlElement.Name
        End Get
    End Property

    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IValueGenerator.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then
                    Return [default]
                End If
                Return m_pAttributes(Name)
            Catch ex As Exception
                Return [default]
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements IValueGenerator.Workspace
        Get
            If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then
                Return Nothing
            End If
            Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
        End Get
    End Property
#End Region

#Region "Implementation of IParentValueGenerator"
    Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements IValueGenerator.SetValue
        ' if column is set, we have to operate only if we are working on this column
        If Not column Is Nothing Then
            ' is row set, we start performing calculation.
            If row Is Nothing Then
                ' Row is not set: nothing to compute.
                Exit Sub
            End If
            ' The relation name is fixed in code; a row with no child unit through it gets 0 in
            ' the Else branch.
            Dim aChildUg() As Welvoto.Topoforms.Engine.Data.IRow = row.GetChildRows("REL_INTERVENTION_UG")
            If Not aChildUg Is Nothing AndAlso aChildUg.Length > 0 Then
                ' loop through childs rows to compute interventions realises...
                Dim bRealisee As Boolean = False
                ' The column is reset first, so a row that held 1 goes back to 0 when none of its
                ' planning entries counts as done any more.
                row.Item(column.ColumnName) = 0
                For Each childUgRow As Welvoto.Topoforms.Engine.Data.IRow In aChildUg
                    Dim aPlanning() As Welvoto.Topoforms.Engine.Data.IRow = childUgRow.GetChildRows("REL_UGINTERVENTION_PLANNING")
                    If aPlanning Is Nothing OrElse aPlanning.Length = 0 Then
                        ' A UG without any planning entries keeps 0 unless an earlier UG was completed.
                        If Not bRealisee Then row.Item(column.ColumnName) = 0
                    Else
                        For Each planningRow As Welvoto.Topoforms.Engine.Data.IRow In aPlanning
                            ' Or evaluates both fields, so both must exist on every planning row;
                            ' either one being non-null counts as done.
                            If Not TypeOf (planningRow.Item("DT_REALISE")) Is DBNull Or _
                                    Not TypeOf (planningRow.Item("ID_INTERVENANT_REALISE")) Is DBNull Then
                                row.Item(column.ColumnName) = 1
                                bRealisee = True
                                ' Exit For leaves only the planning loop; the outer loop goes on
                                ' to the next unit, and once bRealisee is set nothing resets the
                                ' value to 0. Example: unit A with only empty entries and unit B
                                ' with one dated entry give 1.
                                Exit For
                            End If
                        Next
                    End If
                Next
            Else
                row.Item(column.ColumnName) = 0
            End If
            ' Traced and marked dirty even when the computed value equals the previous one.
            App.Trace("Column " & column.ColumnName & " modified : " & row.Item(column.ColumnName))
            ' and mark row as dirty
            row.Dirty = True

        End If
    End Sub
#End Region

End Class
End Namespace
