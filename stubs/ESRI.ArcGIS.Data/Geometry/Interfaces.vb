' Stand-in for ArcObjects (ESRI.ArcGIS.Geometry): interfaces and enums the callers use.
' The classes behind them (Geometry/*.vb) hand the geometry work to NetTopologySuite.

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryAny = 7
        esriGeometryRing = 11
        esriGeometryLine = 13
        esriGeometryBag = 17
    End Enum

    Public Enum esriGeometryHitPartType
        esriGeometryPartNone = 0
        esriGeometryPartVertex = 1
        esriGeometryPartBoundary = 4
    End Enum

    ''' <summary>
    ''' Only esriNoExtension exists here, so ReturnNearestPoint can only be asked for a point on the
    ''' geometry itself. ArcObjects also has values that extend the end segments tangentially.
    ''' </summary>
    Public Enum esriSegmentExtension
        esriNoExtension = 0
    End Enum

    Public Interface ISpatialReference
        ReadOnly Property Name() As String
        ReadOnly Property FactoryCode() As Integer
    End Interface

    ''' <summary>
    ''' Unlike the ArcObjects interop interfaces, which are COM imports with fixed GUIDs, these are
    ''' plain managed interfaces. Casting a geometry from one to another succeeds only when its .NET
    ''' class implements both.
    ''' </summary>
    Public Interface IGeometry
        ReadOnly Property GeometryType() As esriGeometryType
        ReadOnly Property Envelope() As IEnvelope
        ReadOnly Property IsEmpty() As Boolean
        Property SpatialReference() As ISpatialReference
        Sub SetEmpty()
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X() As Double
        Property Y() As Double
        Property Z() As Double
        Sub PutCoords(ByVal X As Double, ByVal Y As Double)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin() As Double
        Property YMin() As Double
        Property XMax() As Double
        Property YMax() As Double
        ReadOnly Property Width() As Double
        ReadOnly Property Height() As Double
        ReadOnly Property LowerLeft() As IPoint
        ReadOnly Property UpperRight() As IPoint
        Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
        Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
        Sub CenterAt(ByVal p As IPoint)
        Sub Union(ByVal inEnvelope As IEnvelope)
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length() As Double
        ReadOnly Property FromPoint() As IPoint
        ReadOnly Property ToPoint() As IPoint
        ReadOnly Property IsClosed() As Boolean
    End Interface

    Public Interface ISegment
        Inherits ICurve
    End Interface

    Public Interface ILine
        Inherits ISegment
        ''' <summary>Angle of the line from its from point to its to point, radians in -pi..pi.</summary>
        ReadOnly Property Angle() As Double
    End Interface

    Public Interface IPath
        Inherits ICurve
    End Interface

    Public Interface IRing
        Inherits ICurve
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
        ReadOnly Property ExteriorRingCount() As Integer
    End Interface

    Public Interface IArea
        ReadOnly Property Area() As Double
        ReadOnly Property Centroid() As IPoint
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount() As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount() As Integer
        ReadOnly Property Geometry(ByVal Index As Integer) As IGeometry
        Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface ISegmentCollection
        ReadOnly Property SegmentCount() As Integer
        ReadOnly Property Segment(ByVal Index As Integer) As ISegment
        Sub SetRectangle(ByVal inEnvelope As IEnvelope)
        Sub AddSegmentCollection(ByVal segments As ISegmentCollection)
    End Interface

    Public Interface IEnumGeometry
        ReadOnly Property Count() As Integer
        Sub Reset()
        Function [Next]() As IGeometry
    End Interface

    Public Interface IGeometryBag
        Inherits IGeometry
    End Interface

    Public Interface ITopologicalOperator
        ReadOnly Property IsSimple() As Boolean
        Function Buffer(ByVal distance As Double) As IGeometry
        Sub ConstructUnion(ByVal geometries As IEnumGeometry)
        Function Union(ByVal other As IGeometry) As IGeometry
        Sub Simplify()
        ''' <summary>Splits the geometry by a polyline into the parts left and right of it.</summary>
        Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry)
    End Interface

    Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
        WriteOnly Property IsKnownSimple_2() As Boolean
    End Interface

    ''' <summary>
    ''' ITopologicalOperator3 declares no members of its own here, unlike the ArcObjects interface,
    ''' which adds some. Code written against it reaches only what ITopologicalOperator2 provides.
    ''' </summary>
    Public Interface ITopologicalOperator3
        Inherits ITopologicalOperator2
    End Interface

    Public Interface ITopologicalOperator4
        Inherits ITopologicalOperator3
    End Interface

    Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
        Function Equals(ByVal other As IGeometry) As Boolean
        Function Within(ByVal other As IGeometry) As Boolean
    End Interface

    Public Interface IProximityOperator
        Function ReturnNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension) As IPoint
    End Interface

    Public Interface IHitTest
        ''' <summary>Finds the vertex (or boundary point) nearest to QueryPoint within searchRadius;
        ''' hitSegmentIndex is the index of the segment that ends at a hit vertex.</summary>
        Function HitTest(ByVal QueryPoint As IPoint, ByVal searchRadius As Double, ByVal geometryPart As esriGeometryHitPartType, ByVal hitPoint As IPoint, ByRef hitDistance As Double, ByRef hitPartIndex As Integer, ByRef hitSegmentIndex As Integer, ByRef bRightSide As Boolean) As Boolean
    End Interface

End Namespace
