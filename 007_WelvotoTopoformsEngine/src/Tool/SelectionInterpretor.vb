' Turns the current map selection into engine rows. Create only records the name of the selection
' table. GetRows finds that table in the workspace's dataset with an empty name, opens it, and
' collects the map layers built on the same source. It takes the selection of the first layer that
' has selected features and lets the table fill rows from that selection set.
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.ESRI.Data

Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Collection

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto

Imports System.Xml

Namespace Tool

Public Class SelectionInterpretor
	Implements Welvoto.Topoforms.Engine.Tool.IRowRequest

  Protected m_pParent As Welvoto.Topoforms.Engine.IObject
  Protected m_pXmlElement As System.Xml.XmlElement
  Protected m_pAttributes As System.Collections.Hashtable = New System.Collections.Hashtable()
  Protected m_pRelation As Welvoto.Topoforms.Engine.Data.IRelation
  Protected m_pSubRelations As Welvoto.Topoforms.Engine.Collection.Hashtable

  Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.IObject.Create
    Dim pXmlUtils As Welvoto.Topoforms.Engine.API.XML

    m_pParent = Parent
    m_pXmlElement = XMLElement
    pXmlUtils = New Welvoto.Topoforms.Engine.API.XML(XMLElement)

    ' selection_table names the table that GetRows looks up and opens.
    pXmlUtils.SetAttribute(Me.m_pAttributes, "selection_table", Nothing, "empty")
  End Sub

  Public Sub Destroy() Implements Welvoto.Topoforms.Engine.IObject.Destroy
  End Sub

  Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.IObject.Identifier
    Get
      If (Me.m_pAttributes.Contains("identifier")) Then
        Return Me.m_pAttributes.Item("identifier")
      ElseIf (Me.m_pAttributes.Contains("name")) Then
        Return Me.m_pAttributes.Item("name")
      End If

      Return Me.m_pXmlElement.Name
    End Get
  End Property

  Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.IObject.Attribute
    Get
      Try
        If (Not (Me.m_pAttributes.Contains(Name))) Then
          Return [default]
        Else
          Return Me.m_pAttributes.Item(Name)
        End If
      Catch
        Return [default]
      End Try
    End Get
  End Property

	Public ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.Tool.IRowRequest.Workspace
		Get
      If (Me.m_pParent Is Nothing OrElse Not TypeOf Me.m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject) Then Return Nothing
      Return CType(Me.m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
		End Get
	End Property

  Public Function GetRow(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow) As Welvoto.Topoforms.Engine.Data.IRow Implements Welvoto.Topoforms.Engine.Tool.IRowRequest.GetRow
    Return Nothing
  End Function

  Public Function GetRows(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow) As Welvoto.Topoforms.Engine.Data.IRow() Implements Welvoto.Topoforms.Engine.Tool.IRowRequest.GetRows
    Dim pSelectionData As Welvoto.Topoforms.Engine.ESRI.Data.ITable

    ' A missing table returns Nothing rather than an empty array, so callers must check for
    ' Nothing, unlike with QuerySubType.
    pSelectionData = CType(Me.Workspace.Dataset(String.Empty).Table(Me.Attribute("selection_table", Nothing)), Welvoto.Topoforms.Engine.ESRI.Data.ITable)

    If (pSelectionData Is Nothing) Then Return Nothing
    pSelectionData.Open()

    Dim layers() As Global.ESRI.ArcGIS.Carto.IFeatureLayer
    Dim pFeatureSelection As Global.ESRI.ArcGIS.Carto.IFeatureSelection
    Dim lCPT As Integer

    ' Several layers can share one data source; when no layer matches, the result is again
    ' Nothing.
    layers = Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.GetLayers(pSelectionData.SourceName)
    If (layers Is Nothing OrElse layers.Length = 0) Then Return Nothing
    pFeatureSelection = Nothing

    ' Stops at the first layer with a non-empty selection; if none has one, the loop ends on the
    ' last layer and its empty selection set is used.
    For lCPT = 0 To layers.Length - 1
      pFeatureSelection = CType(layers.GetValue(lCPT), Global.ESRI.ArcGIS.Carto.IFeatureSelection)

      If (pFeatureSelection.SelectionSet.Count > 0) Then Exit For
    Next lCPT

    ' The table must be a LayerTable for this cast; Fill turns the chosen selection set into rows.
    Return CType(pSelectionData, Welvoto.Topoforms.Engine.ESRI.Data.LayerTable).Fill(pFeatureSelection.SelectionSet)
	End Function

  Public Function CreateRow(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow) As Welvoto.Topoforms.Engine.Data.IRow Implements Welvoto.Topoforms.Engine.Tool.IRowRequest.CreateRow
    Return Nothing
  End Function

  Public Sub UpdateRelation(ByVal pRow1 As Welvoto.Topoforms.Engine.Data.IRow, ByVal pRow2 As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Tool.IRowRequest.UpdateRelation

  End Sub
End Class

End Namespace
