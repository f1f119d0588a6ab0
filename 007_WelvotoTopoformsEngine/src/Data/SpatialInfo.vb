' Copies the X, Y or Z coordinate of a row's feature into an empty or zero column of an
' ESRI-backed data row. Create reads which coordinate to use from spatial_field and logs an error
' when it is not x, y or z. SetValue throws for that same value once it reaches an ESRI-backed row
' with an empty or zero column. The coordinate comes from the feature's point or, for other
' shapes, from the lower-left corner of its envelope. Shape problems are logged as warnings and
' leave the row unchanged, while other failures become AppException.
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Namespace Data
Public Class SpatialInfo
    Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

    Protected m_pParent As Welvoto.Topoforms.Engine.IObject
    Protected m_pxmlElement As XmlElement
    Protected m_pAttributes As Hashtable = New Hashtable

    Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
        m_pParent = Parent
        m_pxmlElement = XMLElement

        With New Welvoto.Topoforms.Engine.API.XML(XMLElement)
            .SetAttribute(m_pAttributes, "on_update_only", False, "boolean")

            .SetAttribute(m_pAttributes, "spatial_field", String.Empty, "empty")
            ' This check only logs, so the object is still created with a bad setting and SetValue
            ' rejects it later.
            If m_pAttributes("spatial_field") <> "x" And m_pAttributes("spatial_field") <> "y" And m_pAttributes("spatial_field") <> "z" Then
                App.Trace(ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALINFO_FIELD"), App.logSeverity.Error, Nothing, XMLElement)
            End If

        End With

    End Sub

    Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy

    End Sub

    Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
        Get
            ' Identifier comes from an identifier entry, then a name entry, then the element's tag
            ' name.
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
                ' Both a missing key and a lookup that throws give back the caller's default.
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
            If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then Return Nothing
            Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
        End Get
    End Property

    Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
        If column Is Nothing Then Exit Sub ' no object to set value to
        If row Is Nothing Then Exit Sub ' no data to read, should probably inform...
        Try
            ' Runs only when the column is DBNull, blank or "0". For example 12.5 is kept and the
            ' method returns.
            If Not TypeOf (row(column.ColumnName)) Is DBNull Then
                If row(column.ColumnName) = "0" Then
                ElseIf Not String.Empty.Equals(Trim(row(column.ColumnName))) Then
                    Exit Sub
                End If
            End If
            '' Column is NULL or contains 0 then apply spatial information
            If TypeOf row Is Welvoto.Topoforms.Engine.ESRI.Data.IRow Then
                ' The setting is checked again here because Create does not stop on a bad value,
                ' and this error names the column.
                If m_pAttributes("spatial_field") <> "x" And m_pAttributes("spatial_field") <> "y" And m_pAttributes("spatial_field") <> "z" Then
                    Throw New Welvoto.Topoforms.Engine.API.AppException(ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALINFO_FIELD_").Replace("%0", column.ColumnName), m_pxmlElement)
                End If
                Dim esriDataRow As ESRI.Data.IRow = row
                Dim pFeature As IFeature = esriDataRow.ESRIRow
                If Not pFeature Is Nothing Then
                    Dim pt As IPoint
                    ' This inner Try keeps shape failures, such as a feature whose Shape is
                    ' Nothing, away from the outer handler. They are logged as a warning with the
                    ' column name and feature OID, and the column keeps its value.
                    Try
                        If pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPoint Then
                            pt = pFeature.Shape
                        Else
                            ' For non-point shapes the envelope's lower-left corner is used. For
                            ' example, a line from (10,5) to (2,8) yields X=2 and Y=5.
                            pt = pFeature.Shape.Envelope.LowerLeft
                        End If
                        ' The If chain needs no Else, because the value was already limited to x,
                        ' y or z above.
                        If Attribute("spatial_field") = "x" Then
                            row(column.ColumnName) = pt.X
                        ElseIf Attribute("spatial_field") = "y" Then
                            row(column.ColumnName) = pt.Y
                        ElseIf Attribute("spatial_field") = "z" Then
                            row(column.ColumnName) = pt.Z
                        End If
                    Catch e As System.Exception
                        ' it appears the layer has no spatial information
                        ' just don't sample
                        App.Trace(ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALINFO_NOSHAPE_"), App.logSeverity.Warning, Nothing, m_pxmlElement, New String() {column.ColumnName, pFeature.OID})
                    End Try
                End If
            End If
        Catch ex As Welvoto.Topoforms.Engine.API.AppException
            ' AppExceptions such as the bad spatial_field error pass through. Other errors raised
            ' outside the inner Try are wrapped with the column name.
            Throw ex
        Catch e As Exception
            Throw New Welvoto.Topoforms.Engine.API.AppException(e, ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALINFO_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
        End Try
    End Sub
End Class
End Namespace
