' Fills an empty or zero angle column of an ESRI-backed row with the direction of the nearest
' segment of a related line feature. Create stores the relation name and the rotation style.
' SetValue follows that relation to the parent row and projects the row's point onto the parent's
' polyline. It then hit-tests the projected point to find its segment and turns that segment's
' angle into degrees. The angle is stored unchanged or converted by the rotation style.
' Configuration errors raise AppException, while a missing feature or parent row leaves the column
' as it is.
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace Data
Public Class RelatedSegmentAngle
    Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

    Protected m_pParent As Welvoto.Topoforms.Engine.IObject
    Protected m_pxmlElement As XmlElement
    Protected m_pAttributes As Hashtable = New Hashtable

    Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
        m_pParent = Parent
        m_pxmlElement = XMLElement

        With New Welvoto.Topoforms.Engine.API.XML(XMLElement)
            .SetAttribute(m_pAttributes, "relation", String.Empty, "empty")
            ' rotation_style defaults to Arithmetic, and any other text selects the conversion
            ' formula in SetValue.
            .SetAttribute(m_pAttributes, "rotation_style", "Arithmetic", "empty")
            .SetAttribute(m_pAttributes, "on_update_only", False, "boolean")

        End With

    End Sub

    Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy

    End Sub

    Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
        Get
            ' Lookup order is identifier, then name, then the XML element's tag name.
            If m_pAttributes.Contains("identifier") Then
                Return m_pAttributes("identifier")
            ElseIf m_pAttributes.Contains("name") Then
                Return m_pAttributes("name")
            Else
                Return m_pxmlElement.Name
            End If
        End Get
    End Property

    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.IObject.Attribute
        Get
            Try
                ' A missing key, or a lookup that throws, returns the supplied default.
                If Not m_pAttributes.Contains(Name) Then
                    Return [default]
                Else
                    Return m_pAttributes(Name)
                End If
            Catch
                Return [default]
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
        Get
            ' A workspace is returned only when the parent is an IDataObject, and Nothing
            ' otherwise.
            If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then Return Nothing
            Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
        End Get
    End Property

    Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
        Dim pHitPoint As IPoint = New PointClass()
        If column Is Nothing Then Exit Sub ' no object to set value to
        If row Is Nothing Then Exit Sub ' no data to read, should probably inform...
        Try
            ' calculate orientation of ignored
            If Not TypeOf (row(column.ColumnName)) Is DBNull Then
                If row(column.ColumnName) = "0" Then
                ElseIf Not String.Empty.Equals(Trim(row(column.ColumnName))) Then
                    Exit Sub
                End If
            End If
            '' Column "angle" is NULL or contains 0 then apply spatial information

            Dim strRelation As String = CStr(m_pAttributes("relation"))

            '' Check relation
            If (strRelation = String.Empty) Then
                Throw New Welvoto.Topoforms.Engine.API.AppException(ESRI.Data.modGlobal.ResMan.GetString("ERR_ANGLE_RELATION_").Replace("%0", column.ColumnName), m_pxmlElement)
            End If


            ' The relation must be one of the parent relations of the row's table. It is checked
            ' before any geometry is touched, so an unknown relation fails even for rows without a
            ' feature.
            If (CType(row.Table, System.Data.DataTable).ParentRelations.IndexOf(strRelation) = -1) Then
                Throw New Welvoto.Topoforms.Engine.API.AppException(ESRI.Data.modGlobal.ResMan.GetString("ERR_ANGLE_RELATION_NOTEXIST_").Replace("%0", column.ColumnName).Replace("%1", strRelation), m_pxmlElement)
            End If

            If TypeOf row Is Welvoto.Topoforms.Engine.ESRI.Data.IRow Then
                Dim esriDataRow As ESRI.Data.IRow = row
                Dim pFeature As IFeature = esriDataRow.ESRIRow
                ' A row without a feature or parent row is skipped silently and keeps its value.
                ' So is a row whose parent is not ESRI-backed or has no feature.
                If pFeature Is Nothing Then Exit Sub
                Dim oParentRow As IRow = row.GetParentRow(strRelation)
                If oParentRow Is Nothing Then Exit Sub
                If TypeOf oParentRow Is Welvoto.Topoforms.Engine.ESRI.Data.IRow Then
                    Dim iParentRow As ESRI.Data.IRow = oParentRow
                    Dim pLayerFeature As IFeature = iParentRow.ESRIRow
                    If Not pLayerFeature Is Nothing Then
                        Dim pt As IPoint
                        ' The row's shape is taken as a point and the parent's as a polyline. Any
                        ' other geometry type makes these casts fail, and the final catch wraps
                        ' that.
                        pt = pFeature.Shape

                        ' check if the point is over the line
                        Dim pPolyline As IPolyline = pLayerFeature.Shape

                        ' finds the closest point in the linestring to this input pointLayer2Feature
                        Dim pClosestPoint As IPoint
                        Dim pProximityOperator As IProximityOperator = pPolyline
                        ' esriNoExtension keeps the nearest point on the polyline itself, not on
                        ' an extension of an end segment.
                        pClosestPoint = pProximityOperator.ReturnNearestPoint(pt, esriSegmentExtension.esriNoExtension)

                        ' check if the point is over the line
                        Dim pHitTest As IHitTest = pPolyline
                        Dim dist As Double
                        Dim partIndex, SegmentIndex As Integer
                        Dim bRightside As Boolean
                        ' The search radius of 50 is in the polyline's map units. The boundary is
                        ' tested, so SegmentIndex is the segment that holds the nearest point.
                        Dim bHitTest As Boolean = pHitTest.HitTest(pClosestPoint, _
                            50.0, _
                            esriGeometryHitPartType.esriGeometryPartBoundary, _
                            pHitPoint, dist, partIndex, SegmentIndex, bRightside)

                        Dim dblAngle As Double = 0.0
                        ' When the hit test finds nothing within the radius, dblAngle stays 0 and
                        ' 0 is still written.
                        If bHitTest Then
                            ' Create the segment
                            Dim pSegmentCollection As ISegmentCollection = pPolyline
                            ' The segment must be a straight line for this cast to ILine to
                            ' succeed, since its angle is read from ILine.
                            Dim pSegment As ILine = pSegmentCollection.Segment(SegmentIndex)
                            ' Azimuth is from N clockwise, must change the base to math
                            dblAngle = (pSegment.Angle * 180) / Math.PI
                            ' Radians become degrees, and negative results are lifted into the 0
                            ' to 360 range. For example -π/2 gives -90 and then 270.
                            If dblAngle < 0 Then dblAngle += 360

                        End If

                        ' Arithmetic stores the degrees unchanged. Otherwise 360 - ((a + 270) Mod
                        ' 360) is stored, so 0 becomes 90 and 180 becomes 270.
                        If m_pAttributes("rotation_style") = "Arithmetic" Then
                            row(column.ColumnName) = dblAngle
                        Else
                            row(column.ColumnName) = 360 - (((dblAngle + 270) Mod 360))
                        End If
                    End If
                End If
            End If


        Catch ex As Welvoto.Topoforms.Engine.API.AppException
            Throw ex
        Catch e As Exception
            ' Anything that is not already an AppException, such as a failed cast or an error from
            ' a geometry call, is wrapped with the column name in place of %0.
            Throw New Welvoto.Topoforms.Engine.API.AppException(e, ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALINFO_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
        End Try
    End Sub
End Class
End Namespace
