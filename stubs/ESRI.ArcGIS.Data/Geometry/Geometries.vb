' Stand-in for ArcObjects (ESRI.ArcGIS.Geometry): mutable geometry classes whose spatial work
' (buffer, union, cut, relations, distance, area, centroid) is handed to NetTopologySuite.
' Polygons keep ArcObjects' ring order: exterior rings clockwise, holes counter-clockwise.
Imports System.Runtime.InteropServices
Imports NG = NetTopologySuite.Geometries
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' Imitates the ArcObjects geometry classes by keeping coordinates in plain lists and building
    ''' a NetTopologySuite geometry through ToNts for each spatial query. Results come back through
    ''' FromNts, which picks a point, polyline, polygon or bag class from the NTS type, or from the
    ''' type hint when the result is empty. Polygon rings are turned into NTS shells and holes by
    ''' their orientation. Spatial references are copied onto results but are never used to project
    ''' anything.
    ''' </summary>
    <ComImport, Guid("89BA948B-19EA-417A-B1E9-F024B7A7ED39"), CoClass(GetType(PointClass))>
    Public Interface Point
        Inherits IPoint
    End Interface
    <ComImport, Guid("657BE48C-1A4B-4CA7-895A-C742EFF1B521"), CoClass(GetType(EnvelopeClass))>
    Public Interface Envelope
        Inherits IEnvelope
    End Interface
    <ComImport, Guid("16F8144F-EB67-4D20-A9A8-15247202C4F5"), CoClass(GetType(PolygonClass))>
    Public Interface Polygon
        Inherits IPolygon
    End Interface
    <ComImport, Guid("2FD2CD42-29EF-4977-AD24-0E13C2EB25C9"), CoClass(GetType(PolylineClass))>
    Public Interface Polyline
        Inherits IPolyline
    End Interface
    <ComImport, Guid("9B605334-8048-4C58-B108-CEE492FCCC60"), CoClass(GetType(RingClass))>
    Public Interface Ring
        Inherits IRing
    End Interface
    <ComImport, Guid("A7D400B0-DEAE-4605-97A8-B786F6D84D48"), CoClass(GetType(PathClass))>
    Public Interface Path
        Inherits IPath
    End Interface
    <ComImport, Guid("8FFC51C9-7186-466A-8875-383192B56293"), CoClass(GetType(LineClass))>
    Public Interface Line
        Inherits ILine
    End Interface
    <ComImport, Guid("B97D904B-8B1D-4394-8F04-9C4A79E2843F"), CoClass(GetType(GeometryBagClass))>
    Public Interface GeometryBag
        Inherits IGeometryBag
    End Interface

    ''' <summary>A named spatial reference (the workspace file stores its name per feature class).</summary>
    Public Class SpatialReferenceClass
        Implements ISpatialReference
        ''' <summary>
        ''' Holds only a name and a factory code. Unlike ArcObjects spatial references, it has no
        ''' coordinate system, so geometries carrying it are never projected.
        ''' </summary>
        Private ReadOnly m_name As String
        Private ReadOnly m_code As Integer
        Public Sub New(ByVal name As String, Optional ByVal factoryCode As Integer = 0)
            m_name = name : m_code = factoryCode
        End Sub
        Public ReadOnly Property Name() As String Implements ISpatialReference.Name
            Get
                Return m_name
            End Get
        End Property
        Public ReadOnly Property FactoryCode() As Integer Implements ISpatialReference.FactoryCode
            Get
                Return m_code
            End Get
        End Property
    End Class

    ''' <summary>Common behaviour: every geometry converts to and from an NTS geometry.</summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry, ITopologicalOperator4, IRelationalOperator, IProximityOperator, IClone

        Friend Shared ReadOnly Factory As New NG.GeometryFactory()
        Private m_sr As ISpatialReference

        ''' <summary>The NTS form of this geometry.</summary>
        Public MustOverride Function ToNts() As NG.Geometry
        ''' <summary>Replaces this geometry's content by the NTS geometry g.</summary>
        Friend MustOverride Sub SetFromNts(ByVal g As NG.Geometry)
        Public MustOverride ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride Sub SetEmpty() Implements IGeometry.SetEmpty

        Public Shared Function Nts(ByVal g As IGeometry) As NG.Geometry
            If g Is Nothing Then Return Nothing
            Return CType(g, GeometryBase).ToNts()
        End Function

        ''' <summary>An ArcObjects-like geometry for an NTS geometry (point, polyline, polygon or bag).</summary>
        Public Shared Function FromNts(ByVal g As NG.Geometry, Optional ByVal hint As esriGeometryType = esriGeometryType.esriGeometryNull) As IGeometry
            Dim r As GeometryBase
            If g Is Nothing OrElse g.IsEmpty Then
                Select Case hint
                    Case esriGeometryType.esriGeometryPolygon : r = New PolygonClass()
                    Case esriGeometryType.esriGeometryPolyline : r = New PolylineClass()
                    Case Else : r = New PointClass()
                End Select
                Return r
            End If
            If TypeOf g Is NG.Point Then
                r = New PointClass()
            ElseIf TypeOf g Is NG.Polygon OrElse TypeOf g Is NG.MultiPolygon Then
                r = New PolygonClass()
            ElseIf TypeOf g Is NG.LineString OrElse TypeOf g Is NG.MultiLineString Then
                r = New PolylineClass()
            ElseIf TypeOf g Is NG.GeometryCollection AndAlso CType(g, NG.GeometryCollection).Geometries.All(Function(x) TypeOf x Is NG.Polygon) Then
                r = New PolygonClass()
            ElseIf TypeOf g Is NG.GeometryCollection AndAlso CType(g, NG.GeometryCollection).Geometries.All(Function(x) TypeOf x Is NG.LineString) Then
                r = New PolylineClass()
            Else
                r = New GeometryBagClass()
            End If
            r.SetFromNts(g)
            Return r
        End Function

        Public Overridable ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Dim e As New EnvelopeClass()
                Dim g As NG.Geometry = ToNts()
                If Not g.IsEmpty Then
                    Dim ne As NG.Envelope = g.EnvelopeInternal
                    e.PutCoords(ne.MinX, ne.MinY, ne.MaxX, ne.MaxY)
                End If
                e.SpatialReference = m_sr
                Return e
            End Get
        End Property

        Public Overridable ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Return ToNts().IsEmpty
            End Get
        End Property

        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return m_sr
            End Get
            Set(ByVal value As ISpatialReference)
                m_sr = value
            End Set
        End Property

        Protected Function Result(ByVal g As NG.Geometry, Optional ByVal hint As esriGeometryType = esriGeometryType.esriGeometryNull) As IGeometry
            Dim r As IGeometry = FromNts(g, hint)
            r.SpatialReference = m_sr
            Return r
        End Function

        ' ---- ITopologicalOperator ----
        Public ReadOnly Property IsSimple() As Boolean Implements ITopologicalOperator.IsSimple
            Get
                ' Reports NTS validity rather than ArcObjects' own simplicity rules, so the two
                ' tests can disagree.
                Return ToNts().IsValid
            End Get
        End Property

        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return Result(ToNts().Buffer(distance), esriGeometryType.esriGeometryPolygon)
        End Function

        ''' <summary>Replaces this geometry by the union of all geometries of the enumeration.</summary>
        Public Sub ConstructUnion(ByVal geometries As IEnumGeometry) Implements ITopologicalOperator.ConstructUnion
            Dim parts As New List(Of NG.Geometry)
            geometries.Reset()
            Dim g As IGeometry = geometries.Next()
            While g IsNot Nothing
                parts.Add(Nts(g))
                g = geometries.Next()
            End While
            SetFromNts(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(parts))
        End Sub

        Public Function Union(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Return Result(ToNts().Union(Nts(other)), GeometryType)
        End Function

        ''' <summary>Rewrites the geometry in its valid form (overlapping rings merged).</summary>
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            SetFromNts(ToNts())
        End Sub

        ''' <summary>Simplify always recomputes here, so the flag is not kept.</summary>
        Public WriteOnly Property IsKnownSimple_2() As Boolean Implements ITopologicalOperator2.IsKnownSimple_2
            Set(ByVal value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Cuts a polygon by a polyline: the polygon's boundary and the cutter are noded and
        ''' polygonized; each piece inside the polygon goes left or right of the cutter by the side of
        ''' the cutter segment nearest its interior point. Fails when the cutter does not split it.
        ''' </summary>
        Public Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry) Implements ITopologicalOperator.Cut
            Dim poly As NG.Geometry = ToNts()
            ' Only polygons can be cut here. ArcObjects also cuts polylines, which this stub
            ' rejects with a COMException.
            If GeometryType <> esriGeometryType.esriGeometryPolygon Then Throw New COMException("Cut is only supported on polygons.")
            Dim line As NG.Geometry = Nts(cutter)
            Dim noded As NG.Geometry = poly.Boundary.Union(line)
            Dim pz As New NetTopologySuite.Operation.Polygonize.Polygonizer()
            pz.Add(noded)
            Dim lefts As New List(Of NG.Geometry), rights As New List(Of NG.Geometry)
            For Each piece As NG.Geometry In pz.GetPolygons()
                Dim ip As NG.Point = piece.InteriorPoint
                If Not poly.Contains(ip) Then Continue For
                If SideOf(line, ip.Coordinate) > 0 Then lefts.Add(piece) Else rights.Add(piece)
            Next
            If lefts.Count = 0 OrElse rights.Count = 0 Then Throw New COMException("The cutter does not split the polygon.")
            leftGeom = Result(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(lefts), esriGeometryType.esriGeometryPolygon)
            rightGeom = Result(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(rights), esriGeometryType.esriGeometryPolygon)
        End Sub

        ''' <summary>Positive when c lies left of the nearest segment of the line, negative right.</summary>
        Private Shared Function SideOf(ByVal line As NG.Geometry, ByVal c As NG.Coordinate) As Double
            Dim best As Double = Double.MaxValue, side As Double = 0
            For i As Integer = 0 To line.NumGeometries - 1
                Dim pts() As NG.Coordinate = line.GetGeometryN(i).Coordinates
                For j As Integer = 0 To pts.Length - 2
                    Dim seg As New NG.LineSegment(pts(j), pts(j + 1))
                    Dim d As Double = seg.Distance(c)
                    If d < best Then
                        best = d
                        side = (pts(j + 1).X - pts(j).X) * (c.Y - pts(j).Y) - (pts(j + 1).Y - pts(j).Y) * (c.X - pts(j).X)
                    End If
                Next
            Next
            Return side
        End Function

        ' ---- IRelationalOperator ----
        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return ToNts().Contains(Nts(other))
        End Function
        Public Function RelEquals(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Equals
            If other Is Nothing Then Return False
            Dim a As NG.Geometry = ToNts(), b As NG.Geometry = Nts(other)
            If a.IsEmpty OrElse b.IsEmpty Then Return a.IsEmpty AndAlso b.IsEmpty
            Return a.EqualsTopologically(b)
        End Function
        Public Function Within(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Within
            Return ToNts().Within(Nts(other))
        End Function

        ' ---- IProximityOperator ----
        Public Function ReturnNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            ' The extension argument is ignored, so the nearest point always lies on the geometry
            ' itself. In ArcObjects, options other than no extension can extend the segments at
            ' their ends.
            Dim c As NG.Coordinate = NetTopologySuite.Operation.Distance.DistanceOp.NearestPoints(ToNts(), Nts(p))(0)
            Dim r As New PointClass()
            r.PutCoords(c.X, c.Y)
            r.SpatialReference = m_sr
            Return r
        End Function

        ' ---- IClone ----
        Public Overridable Function Clone() As IClone Implements IClone.Clone
            Dim c As GeometryBase = CType(MemberwiseClone(), GeometryBase)
            c.DeepCopy()
            Return c
        End Function
        Protected Overridable Sub DeepCopy()
        End Sub

        Public Overrides Function ToString() As String
            Return ToNts().AsText()
        End Function
    End Class

    Public Class PointClass
        Inherits GeometryBase
        Implements Point

        Private m_x As Double = Double.NaN, m_y As Double = Double.NaN, m_z As Double = 0

        Public Overrides Function ToNts() As NG.Geometry
            If Double.IsNaN(m_x) Then Return Factory.CreatePoint()
            Return Factory.CreatePoint(New NG.Coordinate(m_x, m_y))
        End Function
        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            If g.IsEmpty Then SetEmpty() : Return
            Dim c As NG.Coordinate = g.Coordinate
            m_x = c.X : m_y = c.Y
            If Not Double.IsNaN(c.Z) Then m_z = c.Z
        End Sub
        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            m_x = Double.NaN : m_y = Double.NaN
        End Sub
        Public Property X() As Double Implements IPoint.X
            Get
                Return m_x
            End Get
            Set(ByVal value As Double)
                m_x = value
                If Double.IsNaN(m_y) Then m_y = 0
            End Set
        End Property
        Public Property Y() As Double Implements IPoint.Y
            Get
                Return m_y
            End Get
            Set(ByVal value As Double)
                m_y = value
                If Double.IsNaN(m_x) Then m_x = 0
            End Set
        End Property
        Public Property Z() As Double Implements IPoint.Z
            Get
                Return m_z
            End Get
            Set(ByVal value As Double)
                m_z = value
            End Set
        End Property
        Public Sub PutCoords(ByVal X As Double, ByVal Y As Double) Implements IPoint.PutCoords
            m_x = X : m_y = Y
        End Sub
    End Class

    Public Class EnvelopeClass
        Inherits GeometryBase
        Implements Envelope, IArea

        Private m_xmin As Double = Double.NaN, m_ymin As Double = Double.NaN, m_xmax As Double = Double.NaN, m_ymax As Double = Double.NaN

        Public Overrides Function ToNts() As NG.Geometry
            If IsEmpty Then Return Factory.CreatePolygon()
            Return Factory.ToGeometry(New NG.Envelope(m_xmin, m_xmax, m_ymin, m_ymax))
        End Function
        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            If g.IsEmpty Then SetEmpty() : Return
            Dim e As NG.Envelope = g.EnvelopeInternal
            PutCoords(e.MinX, e.MinY, e.MaxX, e.MaxY)
        End Sub
        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property
        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return Double.IsNaN(m_xmin) OrElse Double.IsNaN(m_ymin) OrElse Double.IsNaN(m_xmax) OrElse Double.IsNaN(m_ymax)
            End Get
        End Property
        Public Overrides ReadOnly Property Envelope() As IEnvelope
            Get
                Return CType(Clone(), IEnvelope)
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            m_xmin = Double.NaN : m_ymin = Double.NaN : m_xmax = Double.NaN : m_ymax = Double.NaN
        End Sub
        Public Property XMin() As Double Implements IEnvelope.XMin
            Get
                Return m_xmin
            End Get
            Set(ByVal value As Double)
                m_xmin = value
            End Set
        End Property
        Public Property YMin() As Double Implements IEnvelope.YMin
            Get
                Return m_ymin
            End Get
            Set(ByVal value As Double)
                m_ymin = value
            End Set
        End Property
        Public Property XMax() As Double Implements IEnvelope.XMax
            Get
                Return m_xmax
            End Get
            Set(ByVal value As Double)
                m_xmax = value
            End Set
        End Property
        Public Property YMax() As Double Implements IEnvelope.YMax
            Get
                Return m_ymax
            End Get
            Set(ByVal value As Double)
                m_ymax = value
            End Set
        End Property
        Public ReadOnly Property Width() As Double Implements IEnvelope.Width
            Get
                Return m_xmax - m_xmin
            End Get
        End Property
        Public ReadOnly Property Height() As Double Implements IEnvelope.Height
            Get
                Return m_ymax - m_ymin
            End Get
        End Property
        Public ReadOnly Property LowerLeft() As IPoint Implements IEnvelope.LowerLeft
            Get
                Return MakePoint(m_xmin, m_ymin)
            End Get
        End Property
        Public ReadOnly Property UpperRight() As IPoint Implements IEnvelope.UpperRight
            Get
                Return MakePoint(m_xmax, m_ymax)
            End Get
        End Property
        Private Function MakePoint(ByVal x As Double, ByVal y As Double) As IPoint
            Dim p As New PointClass()
            p.PutCoords(x, y)
            p.SpatialReference = SpatialReference
            Return p
        End Function
        Public Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) Implements IEnvelope.PutCoords
            m_xmin = Math.Min(XMin, XMax) : m_xmax = Math.Max(XMin, XMax)
            m_ymin = Math.Min(YMin, YMax) : m_ymax = Math.Max(YMin, YMax)
        End Sub
        ''' <summary>Grows by dx, dy on each side, or scales width and height about the centre when asRatio.</summary>
        Public Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean) Implements IEnvelope.Expand
            If asRatio Then
                Dim cx As Double = (m_xmin + m_xmax) / 2, cy As Double = (m_ymin + m_ymax) / 2
                Dim hw As Double = Width * dx / 2, hh As Double = Height * dy / 2
                PutCoords(cx - hw, cy - hh, cx + hw, cy + hh)
            Else
                PutCoords(m_xmin - dx, m_ymin - dy, m_xmax + dx, m_ymax + dy)
            End If
        End Sub
        Public Sub CenterAt(ByVal p As IPoint) Implements IEnvelope.CenterAt
            Dim hw As Double = Width / 2, hh As Double = Height / 2
            PutCoords(p.X - hw, p.Y - hh, p.X + hw, p.Y + hh)
        End Sub
        Public Sub Union(ByVal inEnvelope As IEnvelope) Implements IEnvelope.Union
            If inEnvelope Is Nothing OrElse inEnvelope.IsEmpty Then Return
            If IsEmpty Then
                PutCoords(inEnvelope.XMin, inEnvelope.YMin, inEnvelope.XMax, inEnvelope.YMax)
            Else
                PutCoords(Math.Min(m_xmin, inEnvelope.XMin), Math.Min(m_ymin, inEnvelope.YMin), Math.Max(m_xmax, inEnvelope.XMax), Math.Max(m_ymax, inEnvelope.YMax))
            End If
        End Sub
        Public ReadOnly Property Area() As Double Implements IArea.Area
            Get
                Return Width * Height
            End Get
        End Property
        Public ReadOnly Property Centroid() As IPoint Implements IArea.Centroid
            Get
                Return MakePoint((m_xmin + m_xmax) / 2, (m_ymin + m_ymax) / 2)
            End Get
        End Property
    End Class

    ''' <summary>Geometries made of parts (paths or rings) of vertices.</summary>
    Public MustInherit Class MultipartBase
        Inherits GeometryBase
        Implements IPointCollection, IGeometryCollection, ISegmentCollection, IHitTest, ICurve

        Protected m_parts As New List(Of List(Of NG.Coordinate))

        Protected Overrides Sub DeepCopy()
            m_parts = m_parts.Select(Function(p) p.Select(Function(c) c.Copy()).ToList()).ToList()
        End Sub
        Public Overrides Sub SetEmpty()
            m_parts.Clear()
        End Sub
        ''' <summary>True for rings: each part closes on its first vertex.</summary>
        Protected MustOverride ReadOnly Property ClosedParts() As Boolean

        Protected Function ClosedCoords(ByVal part As List(Of NG.Coordinate)) As NG.Coordinate()
            Dim l As New List(Of NG.Coordinate)(part)
            If l.Count > 0 AndAlso Not l(0).Equals2D(l(l.Count - 1)) Then l.Add(l(0).Copy())
            Return l.ToArray()
        End Function

        Friend Sub AddPart(ByVal coords As IEnumerable(Of NG.Coordinate))
            m_parts.Add(coords.Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToList())
        End Sub

        ' IPointCollection
        Public ReadOnly Property PointCount() As Integer Implements IPointCollection.PointCount
            Get
                Return m_parts.Sum(Function(p) p.Count)
            End Get
        End Property
        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                For Each part As List(Of NG.Coordinate) In m_parts
                    If i < part.Count Then
                        Dim p As New PointClass()
                        p.PutCoords(part(i).X, part(i).Y)
                        Return p
                    End If
                    i -= part.Count
                Next
                Throw New ArgumentOutOfRangeException("i")
            End Get
        End Property
        ''' <summary>
        ''' before and after are ignored, so the vertex always goes to the end of the last part.
        ''' ArcObjects inserts it ahead of or behind the given index.
        ''' </summary>
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            If m_parts.Count = 0 Then m_parts.Add(New List(Of NG.Coordinate))
            m_parts(m_parts.Count - 1).Add(New NG.Coordinate(inPoint.X, inPoint.Y))
        End Sub

        ' IGeometryCollection: the parts as rings or paths
        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return m_parts.Count
            End Get
        End Property
        ''' <summary>
        ''' Returns a new ring or path built from copies of the part's coordinates, so changing it
        ''' does not change this geometry. In ArcObjects, the returned part is a reference into the
        ''' collection.
        ''' </summary>
        Public ReadOnly Property Geometry(ByVal Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Dim g As MultipartBase
                If ClosedParts Then g = New RingClass() Else g = New PathClass()
                g.AddPart(m_parts(Index))
                Return g
            End Get
        End Property
        ''' <summary>
        ''' before and after are ignored, so parts are always appended at the end. A point is added
        ''' to the last part instead of becoming a new part, whereas ArcObjects inserts at the given
        ''' index when one is passed.
        ''' </summary>
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            If TypeOf inGeometry Is MultipartBase Then
                For Each part As List(Of NG.Coordinate) In CType(inGeometry, MultipartBase).m_parts
                    AddPart(part)
                Next
            ElseIf TypeOf inGeometry Is LineClass Then
                AddPart(CType(inGeometry, LineClass).ToNts().Coordinates)
            ElseIf TypeOf inGeometry Is IPoint Then
                AddPoint(CType(inGeometry, IPoint))
            Else
                Throw New ArgumentException("Geometry type not supported in this collection.")
            End If
        End Sub

        ' ISegmentCollection
        Private Iterator Function Segments() As IEnumerable(Of Tuple(Of NG.Coordinate, NG.Coordinate))
            For Each part As List(Of NG.Coordinate) In m_parts
                Dim pts() As NG.Coordinate = If(ClosedParts, ClosedCoords(part), part.ToArray())
                For j As Integer = 0 To pts.Length - 2
                    Yield Tuple.Create(pts(j), pts(j + 1))
                Next
            Next
        End Function
        Public ReadOnly Property SegmentCount() As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return Segments().Count()
            End Get
        End Property
        Public ReadOnly Property Segment(ByVal Index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Dim s As Tuple(Of NG.Coordinate, NG.Coordinate) = Segments().ElementAt(Index)
                Return New LineClass(s.Item1, s.Item2)
            End Get
        End Property
        ''' <summary>Makes this a single clockwise rectangle (ring) from the envelope.</summary>
        Public Sub SetRectangle(ByVal inEnvelope As IEnvelope) Implements ISegmentCollection.SetRectangle
            m_parts.Clear()
            AddPart({New NG.Coordinate(inEnvelope.XMin, inEnvelope.YMin), New NG.Coordinate(inEnvelope.XMin, inEnvelope.YMax),
                     New NG.Coordinate(inEnvelope.XMax, inEnvelope.YMax), New NG.Coordinate(inEnvelope.XMax, inEnvelope.YMin),
                     New NG.Coordinate(inEnvelope.XMin, inEnvelope.YMin)})
        End Sub
        ''' <summary>Appends the other collection's vertices to the last part (a new part when empty).</summary>
        Public Sub AddSegmentCollection(ByVal segments As ISegmentCollection) Implements ISegmentCollection.AddSegmentCollection
            Dim other As MultipartBase = CType(segments, MultipartBase)
            If m_parts.Count = 0 Then m_parts.Add(New List(Of NG.Coordinate))
            Dim last As List(Of NG.Coordinate) = m_parts(m_parts.Count - 1)
            For Each part As List(Of NG.Coordinate) In other.m_parts
                For Each c As NG.Coordinate In part
                    If last.Count = 0 OrElse Not last(last.Count - 1).Equals2D(c) Then last.Add(New NG.Coordinate(c.X, c.Y))
                Next
            Next
        End Sub

        ' ICurve
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Return Segments().Sum(Function(s) s.Item1.Distance(s.Item2))
            End Get
        End Property
        Public ReadOnly Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                If m_parts.Count = 0 Then Return New PointClass()
                Return Point(0)
            End Get
        End Property
        Public ReadOnly Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                If m_parts.Count = 0 Then Return New PointClass()
                If ClosedParts Then Return FromPoint
                Return Point(PointCount - 1)
            End Get
        End Property
        Public ReadOnly Property IsClosed() As Boolean Implements ICurve.IsClosed
            Get
                Return ClosedParts OrElse m_parts.All(Function(p) p.Count > 2 AndAlso p(0).Equals2D(p(p.Count - 1)))
            End Get
        End Property

        ''' <summary>
        ''' Nearest vertex (esriGeometryPartVertex: hitSegmentIndex is the vertex index in its part)
        ''' or nearest boundary point (hitSegmentIndex is the segment index, bRightSide the side)
        ''' within searchRadius.
        ''' </summary>
        Public Function HitTest(ByVal QueryPoint As IPoint, ByVal searchRadius As Double, ByVal geometryPart As esriGeometryHitPartType, ByVal hitPoint As IPoint, ByRef hitDistance As Double, ByRef hitPartIndex As Integer, ByRef hitSegmentIndex As Integer, ByRef bRightSide As Boolean) As Boolean Implements IHitTest.HitTest
            Dim q As New NG.Coordinate(QueryPoint.X, QueryPoint.Y)
            Dim best As Double = Double.MaxValue, found As Boolean = False
            For pi As Integer = 0 To m_parts.Count - 1
                Dim pts() As NG.Coordinate = If(ClosedParts, ClosedCoords(m_parts(pi)), m_parts(pi).ToArray())
                If geometryPart = esriGeometryHitPartType.esriGeometryPartVertex Then
                    For vi As Integer = 0 To m_parts(pi).Count - 1
                        Dim d As Double = pts(vi).Distance(q)
                        If d <= searchRadius AndAlso d < best Then
                            best = d : found = True : hitPartIndex = pi : hitSegmentIndex = vi : bRightSide = False
                            If hitPoint IsNot Nothing Then hitPoint.PutCoords(pts(vi).X, pts(vi).Y)
                        End If
                    Next
                Else
                    For si As Integer = 0 To pts.Length - 2
                        Dim seg As New NG.LineSegment(pts(si), pts(si + 1))
                        Dim d As Double = seg.Distance(q)
                        If d <= searchRadius AndAlso d < best Then
                            best = d : found = True : hitPartIndex = pi : hitSegmentIndex = si
                            bRightSide = seg.OrientationIndex(q) < 0
                            Dim c As NG.Coordinate = seg.ClosestPoint(q)
                            If hitPoint IsNot Nothing Then hitPoint.PutCoords(c.X, c.Y)
                        End If
                    Next
                End If
            Next
            If found Then hitDistance = best
            Return found
        End Function
    End Class

    Public Class PolylineClass
        Inherits MultipartBase
        Implements Polyline

        Protected Overrides ReadOnly Property ClosedParts() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property
        Public Overrides Function ToNts() As NG.Geometry
            Dim lines As NG.LineString() = m_parts.Where(Function(p) p.Count >= 2).Select(Function(p) Factory.CreateLineString(p.ToArray())).ToArray()
            If lines.Length = 1 Then Return lines(0)
            Return Factory.CreateMultiLineString(lines)
        End Function
        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            m_parts.Clear()
            For i As Integer = 0 To g.NumGeometries - 1
                Dim gi As NG.Geometry = g.GetGeometryN(i)
                If TypeOf gi Is NG.LineString Then AddPart(gi.Coordinates)
            Next
        End Sub
    End Class

    Public Class PolygonClass
        Inherits MultipartBase
        Implements Polygon, IArea

        Protected Overrides ReadOnly Property ClosedParts() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        ''' <summary>Clockwise rings are exterior rings, counter-clockwise ones holes (all exterior
        ''' when none is clockwise); overlapping exterior rings are merged.</summary>
        Public Overrides Function ToNts() As NG.Geometry
            Dim rings As List(Of NG.LinearRing) = m_parts.Where(Function(p) p.Count >= 3).Select(Function(p) Factory.CreateLinearRing(ClosedCoords(p))).ToList()
            If rings.Count = 0 Then Return Factory.CreatePolygon()
            Dim shells As List(Of NG.LinearRing) = rings.Where(Function(r) Not r.IsCCW).ToList()
            If shells.Count = 0 Then shells = rings
            Dim holes As List(Of NG.LinearRing) = rings.Except(shells).ToList()
            Dim polys As New List(Of NG.Geometry)
            For Each s As NG.LinearRing In shells
                Dim shellPoly As NG.Polygon = Factory.CreatePolygon(s)
                Dim mine() As NG.LinearRing = holes.Where(Function(h) shellPoly.Contains(Factory.CreatePolygon(h).InteriorPoint)).ToArray()
                polys.Add(Factory.CreatePolygon(s, mine))
            Next
            If polys.Count = 1 AndAlso polys(0).IsValid Then Return polys(0)
            Dim mp As NG.Geometry = Factory.CreateMultiPolygon(polys.Cast(Of NG.Polygon)().ToArray())
            If mp.IsValid Then Return mp
            Return NetTopologySuite.Operation.Union.UnaryUnionOp.Union(polys.Select(Function(p) If(p.IsValid, p, NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(p))).ToList())
        End Function

        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            m_parts.Clear()
            For i As Integer = 0 To g.NumGeometries - 1
                Dim p As NG.Polygon = TryCast(g.GetGeometryN(i), NG.Polygon)
                If p Is Nothing OrElse p.IsEmpty Then Continue For
                AddRing(p.ExteriorRing, False)
                For Each h As NG.LineString In p.InteriorRings
                    AddRing(h, True)
                Next
            Next
        End Sub
        Private Sub AddRing(ByVal r As NG.LineString, ByVal ccw As Boolean)
            Dim c() As NG.Coordinate = r.Coordinates
            If NetTopologySuite.Algorithm.Orientation.IsCCW(c) <> ccw Then Array.Reverse(c)
            AddPart(c.Take(c.Length - 1))
        End Sub

        Public ReadOnly Property ExteriorRingCount() As Integer Implements IPolygon.ExteriorRingCount
            Get
                Return ToNts().NumGeometries
            End Get
        End Property
        Public ReadOnly Property Area() As Double Implements IArea.Area
            Get
                Return ToNts().Area
            End Get
        End Property
        Public ReadOnly Property Centroid() As IPoint Implements IArea.Centroid
            Get
                Return CType(Result(ToNts().Centroid), IPoint)
            End Get
        End Property
    End Class

    Public Class RingClass
        Inherits MultipartBase
        Implements Ring, IArea

        Protected Overrides ReadOnly Property ClosedParts() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property
        Public Overrides Function ToNts() As NG.Geometry
            If m_parts.Count = 0 OrElse m_parts(0).Count < 3 Then Return Factory.CreateLinearRing()
            Return Factory.CreateLinearRing(ClosedCoords(m_parts(0)))
        End Function
        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            m_parts.Clear()
            Dim c() As NG.Coordinate = g.Coordinates
            If c.Length > 1 Then AddPart(c.Take(c.Length - 1))
        End Sub
        Public ReadOnly Property Area() As Double Implements IArea.Area
            Get
                Return Factory.CreatePolygon(CType(ToNts(), NG.LinearRing)).Area
            End Get
        End Property
        Public ReadOnly Property Centroid() As IPoint Implements IArea.Centroid
            Get
                Return CType(Result(Factory.CreatePolygon(CType(ToNts(), NG.LinearRing)).Centroid), IPoint)
            End Get
        End Property
    End Class

    Public Class PathClass
        Inherits MultipartBase
        Implements Path

        Protected Overrides ReadOnly Property ClosedParts() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPath
            End Get
        End Property
        Public Overrides Function ToNts() As NG.Geometry
            If m_parts.Count = 0 OrElse m_parts(0).Count < 2 Then Return Factory.CreateLineString()
            Return Factory.CreateLineString(m_parts(0).ToArray())
        End Function
        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            m_parts.Clear()
            AddPart(g.Coordinates)
        End Sub
    End Class

    Public Class LineClass
        Inherits GeometryBase
        Implements Line

        Private m_from As NG.Coordinate, m_to As NG.Coordinate

        Public Sub New()
        End Sub
        Friend Sub New(ByVal fromC As NG.Coordinate, ByVal toC As NG.Coordinate)
            m_from = New NG.Coordinate(fromC.X, fromC.Y) : m_to = New NG.Coordinate(toC.X, toC.Y)
        End Sub
        Public Overrides Function ToNts() As NG.Geometry
            If m_from Is Nothing Then Return Factory.CreateLineString()
            Return Factory.CreateLineString({m_from, m_to})
        End Function
        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            Dim c() As NG.Coordinate = g.Coordinates
            If c.Length < 2 Then SetEmpty() Else m_from = c(0).Copy() : m_to = c(c.Length - 1).Copy()
        End Sub
        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryLine
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            m_from = Nothing : m_to = Nothing
        End Sub
        Public ReadOnly Property Angle() As Double Implements ILine.Angle
            Get
                Return Math.Atan2(m_to.Y - m_from.Y, m_to.X - m_from.X)
            End Get
        End Property
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Return m_from.Distance(m_to)
            End Get
        End Property
        Public ReadOnly Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Dim p As New PointClass() : p.PutCoords(m_from.X, m_from.Y) : Return p
            End Get
        End Property
        Public ReadOnly Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Dim p As New PointClass() : p.PutCoords(m_to.X, m_to.Y) : Return p
            End Get
        End Property
        Public ReadOnly Property IsClosed() As Boolean Implements ICurve.IsClosed
            Get
                Return False
            End Get
        End Property
    End Class

    Public Class GeometryBagClass
        Inherits GeometryBase
        Implements GeometryBag, IGeometryCollection, IEnumGeometry

        Private m_items As New List(Of IGeometry)
        Private m_pos As Integer

        Protected Overrides Sub DeepCopy()
            m_items = m_items.Select(Function(g) CType(CType(g, IClone).Clone(), IGeometry)).ToList()
        End Sub
        Public Overrides Function ToNts() As NG.Geometry
            Return Factory.CreateGeometryCollection(m_items.Select(Function(g) Nts(g)).ToArray())
        End Function
        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            m_items.Clear()
            For i As Integer = 0 To g.NumGeometries - 1
                m_items.Add(FromNts(g.GetGeometryN(i)))
            Next
        End Sub
        Public Overrides ReadOnly Property GeometryType() As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryBag
            End Get
        End Property
        Public Overrides Sub SetEmpty()
            m_items.Clear()
        End Sub
        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return m_items.Count
            End Get
        End Property
        Public ReadOnly Property Geometry(ByVal Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return m_items(Index)
            End Get
        End Property
        ''' <summary>
        ''' before and after are ignored, so the geometry always goes to the end of the bag.
        ''' ArcObjects inserts it at the given index.
        ''' </summary>
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            m_items.Add(inGeometry)
        End Sub
        Public ReadOnly Property Count() As Integer Implements IEnumGeometry.Count
            Get
                Return m_items.Count
            End Get
        End Property
        Public Sub Reset() Implements IEnumGeometry.Reset
            m_pos = 0
        End Sub
        Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            Return m_items(m_pos - 1)
        End Function
    End Class

End Namespace
