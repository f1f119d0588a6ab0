' Fills a column of an ESRI-backed data row with the value of the raster cell under the row's
' feature. Create reads the generator's settings from its XML element into m_pAttributes. SetValue
' reads those settings back to decide whether to write, which raster to sample and whether a
' filled cell may be overwritten. The raster is looked up by name on every call. Failures in
' SetValue surface as AppException tied to the XML element.
Imports System.Xml

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.ArcGIS.DataSourcesRaster


Namespace Data
Public Class PixelValue
    Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

    Protected m_pParent As Welvoto.Topoforms.Engine.IObject
    Protected m_pxmlElement As XmlElement
    ''' <summary>
    ''' Settings keyed by attribute name. Create fills them and Attribute, Identifier and SetValue
    ''' read them, so Create must run before SetValue.
    ''' </summary>
    Protected m_pAttributes As Hashtable = New Hashtable


    Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
        m_pParent = Parent
        m_pxmlElement = XMLElement

        With New Welvoto.Topoforms.Engine.API.XML(XMLElement)
            ' Each call fills m_pAttributes under the given key, with the third argument as its
            ' default. SetValue later reads these keys.
            .SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
            .SetAttribute(m_pAttributes, "update_if_not_null", False, "boolean")
            .SetAttribute(m_pAttributes, "update_on_load", False, "boolean")


            .SetAttribute(m_pAttributes, "raster_name", String.Empty, "empty")
            ' An empty raster name is only logged here and construction carries on. SetValue
            ' throws when it meets the same empty name.
            If m_pAttributes("raster_name") = String.Empty Then
                App.Trace(ESRI.Data.modGlobal.ResMan.GetString("ERR_RASTER_NAME"), App.logSeverity.Error, Nothing, XMLElement)
            End If

        End With

    End Sub

    Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy

    End Sub

    Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
        Get
            ' Lookup order is an identifier entry, then a name entry, then the XML element's tag
            ' name, so some identifier is always returned.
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
            ' Any failure of the lookup also yields the caller's default instead of an exception,
            ' for example a Nothing Name, which Hashtable.Contains rejects.
            Try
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
        ' With update_on_load False nothing is sampled while the form is loading, so the row keeps
        ' what it holds.
        If Attribute("update_on_load") = False And App.CurrentFormStatus = App.enumFormStatus.IsLoading Then
            Exit Sub
        End If
        Try
            Dim bIsNULL As Boolean
            ' A cell counts as empty when it is DBNull or trims to an empty string. For example "
            ' " is empty and "12" is not.
            If TypeOf row(column.ColumnName) Is DBNull Then
                bIsNULL = True
            ElseIf Not String.Empty.Equals(Trim(row(column.ColumnName))) Then
                bIsNULL = False
            Else
                bIsNULL = True
            End If
            ' An empty cell is always filled. A filled one is overwritten only when
            ' update_if_not_null is True.
            If bIsNULL OrElse CBool(Attribute("update_if_not_null")) Then
                If TypeOf row Is Welvoto.Topoforms.Engine.ESRI.Data.IRow Then
                    ' get new value
                    If m_pAttributes("raster_name") = String.Empty Then
                        Throw New Welvoto.Topoforms.Engine.API.AppException(ESRI.Data.modGlobal.ResMan.GetString("ERR_RASTER_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)
                    End If

                    '' find raster dataset
                    Dim rasterDS As IGeoDataset = ESRI.Data.modGlobal.FindRaster(m_pAttributes("raster_name"))
                    ' A name FindRaster cannot resolve raises an error that names both the column
                    ' and the raster.
                    If rasterDS Is Nothing Then
                        Throw New Welvoto.Topoforms.Engine.API.AppException(ESRI.Data.modGlobal.ResMan.GetString("ERR_RASTER_INVALID_").Replace("%0", column.ColumnName).Replace("%1", m_pAttributes("raster_name")), m_pxmlElement)
                    End If
                    Dim esriDataRow As ESRI.Data.IRow = row
                    Dim pFeature As IFeature = esriDataRow.ESRIRow
                    If Not pFeature Is Nothing Then
                        Dim pt As IPoint
                        ' A point feature is sampled at itself. Any other shape is sampled at the
                        ' lower-left corner of its envelope, which may lie outside the shape.
                        If pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPoint Then
                            pt = pFeature.Shape
                        Else
                            pt = pFeature.Shape.Envelope.LowerLeft
                        End If

                        ' If the geodataset does not implement IRaster2, the cast throws and the
                        ' generic catch below wraps it.
                        Dim pRasterLayerExtension2 As IRaster2 = rasterDS
                        ' Map coordinates become the pixel column and row of the raster grid, and
                        ' band 0 is read at that cell.
                        Dim x As Integer = pRasterLayerExtension2.ToPixelColumn(pt.X)
                        Dim y As Integer = pRasterLayerExtension2.ToPixelRow(pt.Y)
                        Dim d As Double
                        Dim v As Object = pRasterLayerExtension2.GetPixelValue(0, x, y)
                        ' When no pixel value comes back, the column becomes DBNull. Otherwise the
                        ' value is converted to Double before it is stored.
                        If v Is Nothing Then
                            row(column.ColumnName) = DBNull.Value
                        Else
                            d = v
                            row(column.ColumnName) = d
                        End If
                    End If
                End If
            End If
        Catch ex As Welvoto.Topoforms.Engine.API.AppException
            Throw ex
        Catch e As Exception
            ' Other exceptions are wrapped with the column name put in place of %0, while
            ' AppExceptions above pass through as they are.
            Throw New Welvoto.Topoforms.Engine.API.AppException(e, ESRI.Data.modGlobal.ResMan.GetString("ERR_RASTER_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
        End Try
    End Sub
End Class
End Namespace
