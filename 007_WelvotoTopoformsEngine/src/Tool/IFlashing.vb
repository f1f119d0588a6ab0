' Declares how a map tool centres the view on features and makes them flash, with a settable flash
' interval, repeat count and raster operation code for the drawing.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

Namespace Tool

    Public Interface IFlashing
        Property FlashInterval() As Integer
        Property FlashRepeat() As Integer
        Property RasterOpCode() As esriRasterOpCode

        ' Centre la vue sur <featureClass>
        Sub PanObjects(ByVal features As IFeature())
        Sub PanObjects(ByVal features As IFeature(), ByVal dBufferFactor As Double)
        Sub PanObjectsByScale(ByVal features As IFeature(), ByVal dZoomFactor As Double)

        ' Fait clignoter l'objet
        Sub FlashObjects(ByVal features As IFeature())
    End Interface
End Namespace
