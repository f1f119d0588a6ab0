' Stand-in for ArcMap/ArcObjects (ESRI.ArcGIS.Display): the screen display of a view, its
' transformation between window pixels and map units, and the symbols the flashing code sets.
' No renderer is rebuilt here: drawing calls draw nothing.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    Public Enum esriRasterOpCode
        esriROPCopyPen = 13
        esriROPNotXOrPen = 10
    End Enum

    Public Enum esriScreenCache As Short
        esriAllScreenCaches = -1
        esriNoScreenCache = -2
    End Enum

    Public Enum esriSimpleFillStyle
        esriSFSSolid = 0
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid = 0
    End Enum

    Public Enum esriSimpleMarkerStyle
        esriSMSCircle = 0
        esriSMSDiamond = 4
    End Enum

    Public Interface IColor
        Property RGB() As Integer
    End Interface

    Public Interface IRgbColor
        Inherits IColor
    End Interface

    Public Interface ISymbol
        Property ROP2() As esriRasterOpCode
    End Interface

    Public Interface ILineSymbol
        Property Color() As IColor
        Property Width() As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
        Property Style() As esriSimpleLineStyle
    End Interface

    Public Interface ISimpleFillSymbol
        Property Color() As IColor
        Property Style() As esriSimpleFillStyle
        Property Outline() As ILineSymbol
    End Interface

    Public Interface ILineFillSymbol
        ReadOnly Property LineSymbol() As ILineSymbol
    End Interface

    Public Interface ISimpleMarkerSymbol
        Property Color() As IColor
        Property Style() As esriSimpleMarkerStyle
    End Interface

    Public Class RgbColor
        Implements IRgbColor
        Private m_rgb As Integer
        Public Property RGB() As Integer Implements IColor.RGB
            Get
                Return m_rgb
            End Get
            Set(ByVal value As Integer)
                m_rgb = value
            End Set
        End Property
    End Class

    Public MustInherit Class Symbol
        Implements ISymbol
        Private m_rop2 As esriRasterOpCode = esriRasterOpCode.esriROPCopyPen
        Protected m_color As IColor = New RgbColor
        Public Property ROP2() As esriRasterOpCode Implements ISymbol.ROP2
            Get
                Return m_rop2
            End Get
            Set(ByVal value As esriRasterOpCode)
                m_rop2 = value
            End Set
        End Property
    End Class

    Public Class SimpleLineSymbol
        Inherits Symbol
        Implements ISimpleLineSymbol
        Private m_width As Double = 1
        Private m_style As esriSimpleLineStyle
        Public Property Color() As IColor Implements ILineSymbol.Color
            Get
                Return m_color
            End Get
            Set(ByVal value As IColor)
                m_color = value
            End Set
        End Property
        Public Property Width() As Double Implements ILineSymbol.Width
            Get
                Return m_width
            End Get
            Set(ByVal value As Double)
                m_width = value
            End Set
        End Property
        Public Property Style() As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
            Get
                Return m_style
            End Get
            Set(ByVal value As esriSimpleLineStyle)
                m_style = value
            End Set
        End Property
    End Class

    Public Class SimpleFillSymbol
        Inherits Symbol
        Implements ISimpleFillSymbol
        Private m_style As esriSimpleFillStyle
        Private m_outline As ILineSymbol = New SimpleLineSymbol
        Public Property Color() As IColor Implements ISimpleFillSymbol.Color
            Get
                Return m_color
            End Get
            Set(ByVal value As IColor)
                m_color = value
            End Set
        End Property
        Public Property Style() As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
            Get
                Return m_style
            End Get
            Set(ByVal value As esriSimpleFillStyle)
                m_style = value
            End Set
        End Property
        Public Property Outline() As ILineSymbol Implements ISimpleFillSymbol.Outline
            Get
                Return m_outline
            End Get
            Set(ByVal value As ILineSymbol)
                m_outline = value
            End Set
        End Property
    End Class

    Public Class LineFillSymbol
        Inherits Symbol
        Implements ILineFillSymbol
        Private ReadOnly m_line As New SimpleLineSymbol
        Public ReadOnly Property LineSymbol() As ILineSymbol Implements ILineFillSymbol.LineSymbol
            Get
                Return m_line
            End Get
        End Property
    End Class

    Public Class SimpleMarkerSymbol
        Inherits Symbol
        Implements ISimpleMarkerSymbol
        Private m_style As esriSimpleMarkerStyle
        Public Property Color() As IColor Implements ISimpleMarkerSymbol.Color
            Get
                Return m_color
            End Get
            Set(ByVal value As IColor)
                m_color = value
            End Set
        End Property
        Public Property Style() As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
            Get
                Return m_style
            End Get
            Set(ByVal value As esriSimpleMarkerStyle)
                m_style = value
            End Set
        End Property
    End Class

    ''' <summary>Maps window pixels (DeviceFrame) to map units (VisibleBounds). The visible
    ''' bounds keep the frame's proportions; rotation is kept but not applied.</summary>
    Public Interface IDisplayTransformation
        Property DeviceFrame() As tagRECT
        Property VisibleBounds() As IEnvelope
        Property Rotation() As Double
        ReadOnly Property Resolution() As Double
        Function ToMapPoint(ByVal X As Integer, ByVal Y As Integer) As IPoint
        Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef X As Integer, ByRef Y As Integer)
    End Interface

    Public Interface IScreenDisplay
        ReadOnly Property DisplayTransformation() As IDisplayTransformation
        Sub StartDrawing(ByVal hDC As Integer, ByVal cacheID As Short)
        Sub FinishDrawing()
        Sub SetSymbol(ByVal sym As ISymbol)
        Sub DrawPoint(ByVal geometry As IGeometry)
        Sub DrawPolyline(ByVal geometry As IGeometry)
        Sub DrawPolygon(ByVal geometry As IGeometry)
    End Interface

    Public Class DisplayTransformation
        Implements IDisplayTransformation

        Private m_frame As tagRECT
        Private m_bounds As IEnvelope
        Private m_rotation As Double

        Public Sub New()
            m_frame.right = 800
            m_frame.bottom = 600
            m_bounds = New EnvelopeClass
            m_bounds.PutCoords(0, 0, 800, 600)
        End Sub

        ''' <summary>Pixels per inch of the screen.</summary>
        Public ReadOnly Property Resolution() As Double Implements IDisplayTransformation.Resolution
            Get
                ' Fixed at 96 whatever the screen. ArcObjects reports the resolution of the device
                ' the display draws to, so in this stub every monitor gives the same value.
                Return 96
            End Get
        End Property

        ''' <summary>The window's client rectangle; the host sets it when the window is sized.</summary>
        Public Property DeviceFrame() As tagRECT Implements IDisplayTransformation.DeviceFrame
            Get
                Return m_frame
            End Get
            Set(ByVal value As tagRECT)
                m_frame = value
                VisibleBounds = m_bounds
            End Set
        End Property

        ''' <summary>Setting grows the requested extent around its centre to the frame's
        ''' proportions, so the whole extent is seen.</summary>
        Public Property VisibleBounds() As IEnvelope Implements IDisplayTransformation.VisibleBounds
            Get
                Dim e As IEnvelope = New EnvelopeClass
                e.PutCoords(m_bounds.XMin, m_bounds.YMin, m_bounds.XMax, m_bounds.YMax)
                Return e
            End Get
            Set(ByVal value As IEnvelope)
                Dim w As Double = Math.Max(m_frame.right - m_frame.left, 1)
                Dim h As Double = Math.Max(m_frame.bottom - m_frame.top, 1)
                Dim cx As Double = (value.XMin + value.XMax) / 2
                Dim cy As Double = (value.YMin + value.YMax) / 2
                Dim ew As Double = value.XMax - value.XMin
                Dim eh As Double = value.YMax - value.YMin
                If ew <= 0 AndAlso eh <= 0 Then ew = w : eh = h
                If ew / w < eh / h Then ew = eh * w / h Else eh = ew * h / w
                Dim e As IEnvelope = New EnvelopeClass
                e.PutCoords(cx - ew / 2, cy - eh / 2, cx + ew / 2, cy + eh / 2)
                m_bounds = e
            End Set
        End Property

        Public Property Rotation() As Double Implements IDisplayTransformation.Rotation
            Get
                Return m_rotation
            End Get
            Set(ByVal value As Double)
                m_rotation = value
            End Set
        End Property

        Private ReadOnly Property UnitsPerPixel() As Double
            Get
                Return m_bounds.Width / Math.Max(m_frame.right - m_frame.left, 1)
            End Get
        End Property

        Public Function ToMapPoint(ByVal X As Integer, ByVal Y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
            Dim p As IPoint = New PointClass
            p.PutCoords(m_bounds.XMin + (X - m_frame.left) * UnitsPerPixel, m_bounds.YMax - (Y - m_frame.top) * UnitsPerPixel)
            Return p
        End Function

        Public Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef X As Integer, ByRef Y As Integer) Implements IDisplayTransformation.FromMapPoint
            X = m_frame.left + CInt(Math.Round((mapPoint.X - m_bounds.XMin) / UnitsPerPixel))
            Y = m_frame.top + CInt(Math.Round((m_bounds.YMax - mapPoint.Y) / UnitsPerPixel))
        End Sub
    End Class

    Public Class ScreenDisplay
        Implements IScreenDisplay

        Private ReadOnly m_transformation As New DisplayTransformation

        Public ReadOnly Property DisplayTransformation() As IDisplayTransformation Implements IScreenDisplay.DisplayTransformation
            Get
                Return m_transformation
            End Get
        End Property

        ''' <summary>
        ''' The device context and cache id are ignored here. In ArcObjects, StartDrawing readies
        ''' the display to draw on that device context and into the chosen screen cache until
        ''' FinishDrawing is called.
        ''' </summary>
        Public Sub StartDrawing(ByVal hDC As Integer, ByVal cacheID As Short) Implements IScreenDisplay.StartDrawing
        End Sub

        Public Sub FinishDrawing() Implements IScreenDisplay.FinishDrawing
        End Sub

        Public Sub SetSymbol(ByVal sym As ISymbol) Implements IScreenDisplay.SetSymbol
        End Sub

        Public Sub DrawPoint(ByVal geometry As IGeometry) Implements IScreenDisplay.DrawPoint
        End Sub

        Public Sub DrawPolyline(ByVal geometry As IGeometry) Implements IScreenDisplay.DrawPolyline
        End Sub

        Public Sub DrawPolygon(ByVal geometry As IGeometry) Implements IScreenDisplay.DrawPolygon
        End Sub
    End Class

End Namespace
