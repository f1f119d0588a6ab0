Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

''' <summary>
''' Flashes a set of shapes on the ArcMap display: each shape of ShapeCollection is drawn in red
''' with a not-XOR pen App.FlashRepeat times, App.FlashInterval milliseconds apart.
''' </summary>
Public Class clsMapFlashing
    ''' <summary>
    ''' Read by Welvoto.Topoforms.Engine.App settings only through FlashObjects. The application's
    ''' Document must be an IMxDocument, or the CType in FlashObjects and Refresh throws.
    ''' </summary>
    Private m_pApplication As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Each item is cast to IGeometry in FlashObjects, so an item of another type throws
    ''' InvalidCastException there.
    ''' </summary>
    Private m_pShapes As New Collection

    Public Sub New(ByVal application As ESRI.ArcGIS.Framework.IApplication)
        m_pApplication = application
    End Sub

    ''' <summary>
    ''' The geometries to flash (IGeometry items).
    ''' </summary>
    Public ReadOnly Property ShapeCollection() As Collection
        Get
            Return m_pShapes
        End Get
    End Property

    Public Sub FlashObjects()
        ' An empty collection returns before StartDrawing, so no drawing pair is opened.
        If m_pShapes.Count = 0 Then Return
        Dim pDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(m_pApplication.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        Dim pDisplay As IScreenDisplay = pDoc.ActiveView.ScreenDisplay
        Dim pRed As IRgbColor = New RgbColor
        pRed.RGB = RGB(255, 0, 0)
        Dim symL As ISimpleLineSymbol = New SimpleLineSymbol
        symL.Color = pRed
        symL.Width = 2
        Dim symF As ISimpleFillSymbol = New SimpleFillSymbol
        symF.Color = pRed
        symF.Outline = symL
        Dim symM As ISimpleMarkerSymbol = New SimpleMarkerSymbol
        symM.Style = esriSimpleMarkerStyle.esriSMSDiamond
        symM.Color = pRed
        For Each sym As ISymbol In New ISymbol() {symL, symF, symM}
            ' With the not-XOR pen, drawing the same shape twice gives back the pixels under it.
            ' Each pass toggles the shapes: with FlashRepeat 4 they end hidden, and with 3 they
            ' stay on screen until Refresh.
            sym.ROP2 = esriRasterOpCode.esriROPNotXOrPen
        Next

        ' The Finally below makes sure FinishDrawing follows this call even when a draw throws.
        pDisplay.StartDrawing(0, esriScreenCache.esriNoScreenCache)
        Try
            For i As Integer = 1 To Welvoto.Topoforms.Engine.App.FlashRepeat
                For Each pShape As IGeometry In m_pShapes
                    ' Geometry types other than polygon, polyline and point match no case and are
                    ' not drawn.
                    Select Case pShape.GeometryType
                        Case esriGeometryType.esriGeometryPolygon
                            pDisplay.SetSymbol(symF)
                            pDisplay.DrawPolygon(pShape)
                        Case esriGeometryType.esriGeometryPolyline
                            pDisplay.SetSymbol(symL)
                            pDisplay.DrawPolyline(pShape)
                        Case esriGeometryType.esriGeometryPoint
                            pDisplay.SetSymbol(symM)
                            pDisplay.DrawPoint(pShape)
                    End Select
                Next
                ' Sleep blocks the calling thread between passes, so the whole flash takes about
                ' FlashRepeat × FlashInterval ms, for example 4 × 100 = 400 ms.
                System.Threading.Thread.Sleep(Welvoto.Topoforms.Engine.App.FlashInterval)
            Next
        Finally
            pDisplay.FinishDrawing()
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the view, so nothing of the flash stays on screen.
    ''' </summary>
    Public Sub Refresh()
        Dim pDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(m_pApplication.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        pDoc.ActiveView.Refresh()
    End Sub
End Class
