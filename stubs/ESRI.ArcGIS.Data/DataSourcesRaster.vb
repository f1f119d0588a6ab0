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
