' Stand-in for ArcObjects (ESRI.ArcGIS.DataSourcesRaster): pixel access to rasters stored in the
' workspace file.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesRaster
    Public Interface IRaster2
        Function ToPixelColumn(ByVal x As Double) As Integer
        Function ToPixelRow(ByVal y As Double) As Integer
        Function GetPixelValue(ByVal iBand As Integer, ByVal iColumn As Integer, ByVal iRow As Integer) As Object
    End Interface

    Public Interface IRasterWorkspace2
        Function OpenRasterDataset(ByVal Name As String) As IRasterDataset
    End Interface
End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster
    ''' <summary>A single-band raster held in a workspace table (see Workspace.vb): cells of
    ''' CellSize map units from (XMin, YMax) down and to the right.</summary>
    Public Class RasterClass
        Implements IRaster, IRaster2, IRasterDataset, IGeoDataset
        Private ReadOnly m_dt As DataTable
        Private ReadOnly m_xmin, m_ymax, m_cell As Double
        Private ReadOnly m_noData As String

        Friend Sub New(ByVal ws As WorkspaceClass, ByVal dt As DataTable)
            m_dt = dt
            Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            m_xmin = Double.Parse(TableClass.Prop(dt.ExtendedProperties, "XMin", "0"), ci)
            m_ymax = Double.Parse(TableClass.Prop(dt.ExtendedProperties, "YMax", "0"), ci)
            m_cell = Double.Parse(TableClass.Prop(dt.ExtendedProperties, "CellSize", "1"), ci)
            m_noData = TableClass.Prop(dt.ExtendedProperties, "NoData", "")
        End Sub
        Private Function Cells(ByVal row As Integer) As String()
            Return CStr(m_dt.Rows(row)("Pixels")).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        End Function
        Public Function ToPixelColumn(ByVal x As Double) As Integer Implements IRaster2.ToPixelColumn
            Return CInt(Math.Floor((x - m_xmin) / m_cell))
        End Function
        Public Function ToPixelRow(ByVal y As Double) As Integer Implements IRaster2.ToPixelRow
            Return CInt(Math.Floor((m_ymax - y) / m_cell))
        End Function
        ''' <summary>The cell's value; Nothing outside the raster or on a NoData cell.</summary>
        Public Function GetPixelValue(ByVal iBand As Integer, ByVal iColumn As Integer, ByVal iRow As Integer) As Object Implements IRaster2.GetPixelValue
            If iBand <> 0 OrElse iRow < 0 OrElse iRow >= m_dt.Rows.Count Then Return Nothing
            Dim c As String() = Cells(iRow)
            If iColumn < 0 OrElse iColumn >= c.Length OrElse c(iColumn) = m_noData Then Return Nothing
            Return Double.Parse(c(iColumn), Globalization.CultureInfo.InvariantCulture)
        End Function
        ''' <summary>
        ''' Returns this same object, whereas in ArcObjects this call creates a new raster that is
        ''' separate from the dataset.
        ''' </summary>
        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return Me
        End Function
        Public ReadOnly Property SpatialReference() As Geometry.ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Dim s As String = TableClass.Prop(m_dt.ExtendedProperties, "SpatialReference", "")
                Return If(s = "", Nothing, New Geometry.SpatialReferenceClass(s))
            End Get
        End Property
        Public ReadOnly Property Extent() As Geometry.IEnvelope Implements IGeoDataset.Extent
            Get
                Dim e As New Geometry.EnvelopeClass()
                Dim cols As Integer = If(m_dt.Rows.Count = 0, 0, Cells(0).Length)
                e.PutCoords(m_xmin, m_ymax - m_dt.Rows.Count * m_cell, m_xmin + cols * m_cell, m_ymax)
                Return e
            End Get
        End Property
    End Class
End Namespace
