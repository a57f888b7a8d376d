' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Geometry), which cannot be had here: the geometry
' classes, computed with NetTopologySuite. There is no projection engine: Project only sets the
' spatial reference. Where NetTopologySuite fails in an operation, the call raises a
' COMException with the geometry system's description, as ArcObjects does.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports NetTopologySuite.Geometries.Utilities
Imports NetTopologySuite.LinearReferencing
Imports NetTopologySuite.Operation.Linemerge
Imports NetTopologySuite.Operation.Polygonize
Imports NetTopologySuite.Simplify
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry
    ''' <summary>A spatial reference with a false origin and XY units, and no coordinate system.</summary>
    Public Class UnknownCoordinateSystem
        Implements ISpatialReference, IClone
        Private falseX, falseY, units As Double

        Public ReadOnly Property HasXYPrecision As Boolean Implements ISpatialReference.HasXYPrecision
            Get
                Return units > 0
            End Get
        End Property

        Public Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double) Implements ISpatialReference.GetFalseOriginAndUnits
            If units <= 0 Then Throw New COMException("There is no precision information for this spatial reference system.")
            falseX = Me.falseX
            falseY = Me.falseY
            xyUnits = units
        End Sub

        Public Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double) Implements ISpatialReference.SetFalseOriginAndUnits
            Me.falseX = falseX
            Me.falseY = falseY
            units = xyUnits
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Return DirectCast(MemberwiseClone(), IClone)
        End Function

        ''' <summary>Rounds the coordinate to the grid of the false origin and units.</summary>
        Friend Sub Snap(ByVal c As Nts.Coordinate)
            c.X = falseX + Math.Round((c.X - falseX) * units) / units
            c.Y = falseY + Math.Round((c.Y - falseY) * units) / units
        End Sub
    End Class

    ''' <summary>What every geometry shares: its spatial reference and the operators.</summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry, IClone, ITopologicalOperator2, IRelationalOperator, IProximityOperator
        Friend Const UnknownError As String = "An unknown error has occurred in the geometry system."
        Friend Shared ReadOnly Factory As New Nts.GeometryFactory()

        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride ReadOnly Property Dimension As esriGeometryDimension Implements IGeometry.Dimension
        ''' <summary>The live coordinates, in order.</summary>
        Friend MustOverride Function Coordinates() As IEnumerable(Of Nts.Coordinate)
        Friend MustOverride Function ToNts() As Nts.Geometry
        ''' <summary>Takes the parts of the NetTopologySuite geometry that have this geometry's dimension.</summary>
        Friend MustOverride Sub Assign(ByVal g As Nts.Geometry)
        Protected MustOverride Sub DeepCopy()

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public Property IsKnownSimple As Boolean Implements ITopologicalOperator.IsKnownSimple

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Not Coordinates().Any()
            End Get
        End Property

        Public Sub SnapToSpatialReference() Implements IGeometry.SnapToSpatialReference
            Dim sr = TryCast(SpatialReference, UnknownCoordinateSystem)
            If sr Is Nothing OrElse Not sr.HasXYPrecision Then Exit Sub
            For Each c In Coordinates()
                sr.Snap(c)
            Next
        End Sub

        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim copy = DirectCast(MemberwiseClone(), GeometryBase)
            copy.DeepCopy()
            Return copy
        End Function

        ''' <summary>The grid's cell, 1 / xyUnits; a tiny value where there are no units.</summary>
        Friend Function Resolution() As Double
            Dim falseX, falseY, units As Double
            If SpatialReference IsNot Nothing AndAlso SpatialReference.HasXYPrecision Then SpatialReference.GetFalseOriginAndUnits(falseX, falseY, units)
            Return If(units > 0, 1 / units, 0.000000001)
        End Function

        Friend Function NewPoint(ByVal c As Nts.Coordinate) As Point
            Return New Point With {.X = c.X, .Y = c.Y, .SpatialReference = SpatialReference}
        End Function

        Friend Shared Function Nts(ByVal g As IGeometry) As Nts.Geometry
            Return DirectCast(g, GeometryBase).ToNts()
        End Function

        ''' <summary>Runs a NetTopologySuite operation; its failure raises the geometry system's COMException.</summary>
        Friend Shared Function Run(Of T)(ByVal operation As Func(Of T)) As T
            Try
                Return operation()
            Catch ex As COMException
                Throw
            Catch ex As Exception
                Throw New COMException(UnknownError)
            End Try
        End Function

        ''' <summary>The union of all the geometries.</summary>
        Friend Shared Function UnionAll(ByVal geometries As IEnumerable(Of Nts.Geometry)) As Nts.Geometry
            Return Run(Function() Factory.BuildGeometry(geometries).Union())
        End Function

        ''' <summary>The simple parts of a NetTopologySuite geometry, collections opened.</summary>
        Friend Shared Function Components(ByVal g As Nts.Geometry) As IEnumerable(Of Nts.Geometry)
            If Not TypeOf g Is Nts.GeometryCollection Then Return {g}
            Return Enumerable.Range(0, g.NumGeometries).SelectMany(Function(i) Components(g.GetGeometryN(i)))
        End Function

        Friend Shared Function Make(ByVal type As esriGeometryType, ByVal g As Nts.Geometry, ByVal sr As ISpatialReference) As GeometryBase
            Dim result As GeometryBase
            Select Case type
                Case esriGeometryType.esriGeometryPoint
                    result = If(g.NumPoints > 1, CType(New Multipoint(), GeometryBase), New Point())
                Case esriGeometryType.esriGeometryMultipoint
                    result = New Multipoint()
                Case esriGeometryType.esriGeometryPolyline
                    result = New Polyline()
                Case Else
                    result = New Polygon()
            End Select
            result.SpatialReference = sr
            result.Assign(g)
            result.IsKnownSimple = True
            Return result
        End Function

        Friend Shared Function TypeOfDimension(ByVal d As Integer) As esriGeometryType
            Return {esriGeometryType.esriGeometryMultipoint, esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon}(d)
        End Function

        ''' <summary>A result of this geometry's type; parts of another dimension raise, as in ArcObjects.</summary>
        Private Function Result(ByVal g As Nts.Geometry) As IGeometry
            If Components(g).Any(Function(c) Not c.IsEmpty AndAlso CInt(c.Dimension) <> Dimension) Then Throw New COMException(UnknownError)
            Return Make(GeometryType, g, SpatialReference)
        End Function

        Public Overridable ReadOnly Property Boundary As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Return Make(TypeOfDimension(Math.Max(0, Dimension - 1)), Run(Function() ToNts().Boundary), SpatialReference)
            End Get
        End Property

        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return Make(esriGeometryType.esriGeometryPolygon, Run(Function() ToNts().Buffer(distance)), SpatialReference)
        End Function

        ''' <summary>A Polygon; empty when the input is collinear or a single point.</summary>
        Public ReadOnly Property ConvexHull As IGeometry Implements ITopologicalOperator.ConvexHull
            Get
                Return Make(esriGeometryType.esriGeometryPolygon, Run(Function() ToNts().ConvexHull()), SpatialReference)
            End Get
        End Property

        ''' <summary>Unions every geometry of the enumeration into this one.</summary>
        Public Sub ConstructUnion(ByVal geometries As IEnumGeometry) Implements ITopologicalOperator.ConstructUnion
            Dim all As New List(Of Nts.Geometry) From {ToNts()}
            geometries.Reset()
            Dim g = geometries.Next()
            While g IsNot Nothing
                all.Add(Nts(g))
                g = geometries.Next()
            End While
            Assign(UnionAll(all))
            If TypeOf Me Is Polyline Then Simplify()
        End Sub

        ''' <summary>The parts left and right of the cutter, each side gathered in one geometry.</summary>
        Public Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry) Implements ITopologicalOperator.Cut
            Dim a = ToNts(), c = Nts(cutter)
            Dim pieces As List(Of Nts.Geometry)
            Dim inside As Func(Of Nts.Geometry, Nts.Coordinate)
            If Dimension = esriGeometryDimension.esriGeometry2Dimension Then
                Dim polygonizer As New Polygonizer()
                polygonizer.Add(Run(Function() a.Boundary.Union(c)))
                pieces = polygonizer.GetPolygons().Where(Function(p) a.Contains(p.InteriorPoint)).ToList()
                inside = Function(p) p.InteriorPoint.Coordinate
            Else
                inside = Function(p) New LengthIndexedLine(p).ExtractPoint(p.Length / 2)
                pieces = Components(Run(Function() a.Union(c))).Where(Function(p) p.Length > 0 AndAlso
                    a.Distance(Factory.CreatePoint(inside(p))) < 0.000000001 AndAlso c.Distance(Factory.CreatePoint(inside(p))) > 0.000000001).ToList()
            End If
            Dim right = pieces.ToLookup(Function(p) IsRightOf(c, inside(p)))
            leftGeom = Make(GeometryType, UnionAll(right(False)), SpatialReference)
            rightGeom = Make(GeometryType, UnionAll(right(True)), SpatialReference)
        End Sub

        Private Shared Function IsRightOf(ByVal line As Nts.Geometry, ByVal p As Nts.Coordinate) As Boolean
            Dim nearest As Nts.LineSegment = Nothing
            For Each part In Components(line)
                Dim cs = part.Coordinates
                For i = 0 To cs.Length - 2
                    Dim s As New Nts.LineSegment(cs(i), cs(i + 1))
                    If nearest Is Nothing OrElse s.Distance(p) < nearest.Distance(p) Then nearest = s
                Next
            Next
            Return nearest.OrientationIndex(p) < 0
        End Function

        Public Function Difference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Return Result(Run(Function() ToNts().Difference(Nts(other))))
        End Function

        Public Function SymmetricDifference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.SymmetricDifference
            Return Result(Run(Function() ToNts().SymmetricDifference(Nts(other))))
        End Function

        ''' <summary>The union; a polyline's paths joined as Simplify joins them.</summary>
        Public Function Union(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Dim g = Result(Run(Function() ToNts().Union(Nts(other))))
            If TypeOf g Is Polyline Then DirectCast(g, Polyline).Simplify()
            Return g
        End Function

        ''' <summary>
        ''' The intersection in the dimension asked for: two polygons meet along their boundaries
        ''' in dimensions 0 and 1, and in dimension 0 a line part gives its end points.
        ''' </summary>
        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Dim a = ToNts(), b = Nts(other)
            If resultDimension < 2 AndAlso Dimension = 2 AndAlso other.Dimension = 2 Then
                a = a.Boundary
                b = b.Boundary
            End If
            Dim g = Run(Function() a.Intersection(b))
            If resultDimension = esriGeometryDimension.esriGeometry0Dimension Then
                g = Factory.CreateMultiPointFromCoords(Components(g).SelectMany(Function(p) If(p.Dimension = 0, p.Coordinates,
                    If(p.Dimension = 1, {p.Coordinates.First(), p.Coordinates.Last()}, {}))).Distinct().ToArray())
            End If
            Return Make(TypeOfDimension(resultDimension), g, SpatialReference)
        End Function

        Public Overridable Sub Simplify() Implements ITopologicalOperator.Simplify
            IsKnownSimple = True
        End Sub

        Friend Shared Function WithoutRepeats(ByVal points As IEnumerable(Of Nts.Coordinate)) As List(Of Nts.Coordinate)
            Dim result As New List(Of Nts.Coordinate)
            For Each c In points
                If result.Count = 0 OrElse Not result.Last().Equals2D(c) Then result.Add(c.Copy())
            Next
            Return result
        End Function

        ''' <summary>
        ''' Apart from Disjoint, these tests are exact NetTopologySuite predicates with no XY
        ''' tolerance. ArcObjects instead applies the spatial reference's tolerance, so points that
        ''' differ by less than the tolerance can compare unequal here.
        ''' </summary>
        Private Function Relate(ByVal other As IGeometry, ByVal test As Func(Of Nts.Geometry, Nts.Geometry, Boolean)) As Boolean
            Return Run(Function() test(ToNts(), Nts(other)))
        End Function

        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return Relate(other, Function(a, b) a.Contains(b))
        End Function

        Public Function Crosses(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Crosses
            Return Relate(other, Function(a, b) a.Crosses(b))
        End Function

        ''' <summary>Disjoint beyond the XY tolerance, twice the resolution.</summary>
        Public Function Disjoint(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Return Relate(other, Function(a, b) Not a.IsWithinDistance(b, 2 * Resolution()))
        End Function

        Public Overloads Function Equals(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Equals
            Return Relate(other, Function(a, b) a.EqualsTopologically(b))
        End Function

        Public Function Overlaps(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Overlaps
            Return Relate(other, Function(a, b) a.Overlaps(b))
        End Function

        Public Function Touches(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Touches
            Return Relate(other, Function(a, b) a.Touches(b))
        End Function

        Public Function Within(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Within
            Return Relate(other, Function(a, b) a.Within(b))
        End Function

        Public Function ReturnDistance(ByVal other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Return Run(Function() ToNts().Distance(Nts(other)))
        End Function
    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint
        Private c As New Nts.Coordinate(Double.NaN, Double.NaN)

        Public Property X As Double Implements IPoint.X
            Get
                Return c.X
            End Get
            Set(ByVal value As Double)
                c.X = value
            End Set
        End Property

        Public Property Y As Double Implements IPoint.Y
            Get
                Return c.Y
            End Get
            Set(ByVal value As Double)
                c.Y = value
            End Set
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry0Dimension
            End Get
        End Property

        Friend Overrides Function Coordinates() As IEnumerable(Of Nts.Coordinate)
            Return If(Double.IsNaN(c.X) OrElse Double.IsNaN(c.Y), {}, {c})
        End Function

        Friend Overrides Function ToNts() As Nts.Geometry
            Return If(IsEmpty, Factory.CreatePoint(), Factory.CreatePoint(c.Copy()))
        End Function

        Friend Overrides Sub Assign(ByVal g As Nts.Geometry)
            Dim p = Components(g).FirstOrDefault(Function(part) part.Dimension = 0 AndAlso Not part.IsEmpty)
            c = If(p Is Nothing, New Nts.Coordinate(Double.NaN, Double.NaN), p.Coordinate.Copy())
        End Sub

        Protected Overrides Sub DeepCopy()
            c = c.Copy()
        End Sub
    End Class

    Public Class Multipoint
        Inherits GeometryBase
        Implements IPointCollection
        Private points As New List(Of Nts.Coordinate)

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry0Dimension
            End Get
        End Property

        Friend Overrides Function Coordinates() As IEnumerable(Of Nts.Coordinate)
            Return points
        End Function

        Friend Overrides Function ToNts() As Nts.Geometry
            Return Factory.CreateMultiPointFromCoords(points.Select(Function(p) p.Copy()).ToArray())
        End Function

        Friend Overrides Sub Assign(ByVal g As Nts.Geometry)
            points = Components(g).Where(Function(p) p.Dimension = 0 AndAlso Not p.IsEmpty).Select(Function(p) p.Coordinate.Copy()).ToList()
        End Sub

        Protected Overrides Sub DeepCopy()
            points = points.Select(Function(p) p.Copy()).ToList()
        End Sub

        Public Overrides Sub Simplify()
            points = points.Distinct().ToList()
            MyBase.Simplify()
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return points.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return NewPoint(points(i))
            End Get
        End Property

        Public Sub AddPoint(ByVal inPoint As IPoint) Implements IPointCollection.AddPoint
            points.Add(New Nts.Coordinate(inPoint.X, inPoint.Y))
        End Sub

        Public Sub AddPointCollection(ByVal newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            For i = 0 To newPoints.PointCount - 1
                AddPoint(newPoints.Point(i))
            Next
        End Sub
    End Class

    Public Class Line
        Inherits GeometryBase
        Implements ILine
        Friend FromC As New Nts.Coordinate(Double.NaN, Double.NaN)
        Friend ToC As New Nts.Coordinate(Double.NaN, Double.NaN)

        Public ReadOnly Property FromPoint As IPoint Implements ISegment.FromPoint
            Get
                Return NewPoint(FromC)
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint Implements ISegment.ToPoint
            Get
                Return NewPoint(ToC)
            End Get
        End Property

        Public ReadOnly Property Length As Double Implements ISegment.Length
            Get
                Return FromC.Distance(ToC)
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryLine
            End Get
        End Property

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry1Dimension
            End Get
        End Property

        Friend Overrides Function Coordinates() As IEnumerable(Of Nts.Coordinate)
            Return If(Double.IsNaN(FromC.X) OrElse Double.IsNaN(ToC.X), {}, {FromC, ToC})
        End Function

        Friend Overrides Function ToNts() As Nts.Geometry
            Return Factory.CreateLineString(Coordinates().Select(Function(c) c.Copy()).ToArray())
        End Function

        Friend Overrides Sub Assign(ByVal g As Nts.Geometry)
            FromC = g.Coordinates.First().Copy()
            ToC = g.Coordinates.Last().Copy()
        End Sub

        Protected Overrides Sub DeepCopy()
            FromC = FromC.Copy()
            ToC = ToC.Copy()
        End Sub
    End Class

    ''' <summary>A path or ring: one sequence of points.</summary>
    Public MustInherit Class Part
        Inherits GeometryBase
        Implements ICurve, IPointCollection
        Friend Points As New List(Of Nts.Coordinate)

        Public ReadOnly Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return NewPoint(Points.First())
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return NewPoint(Points.Last())
            End Get
        End Property

        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return Enumerable.Range(1, Math.Max(0, Points.Count - 1)).Sum(Function(i) Points(i - 1).Distance(Points(i)))
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Return Points.Count > 1 AndAlso Points.First().Equals2D(Points.Last())
            End Get
        End Property

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry1Dimension
            End Get
        End Property

        Friend Overrides Function Coordinates() As IEnumerable(Of Nts.Coordinate)
            Return Points
        End Function

        Friend Overrides Function ToNts() As Nts.Geometry
            Return Factory.CreateLineString(If(Points.Count > 1, Points.Select(Function(c) c.Copy()).ToArray(), {}))
        End Function

        Friend Overrides Sub Assign(ByVal g As Nts.Geometry)
            Points = g.Coordinates.Select(Function(c) c.Copy()).ToList()
        End Sub

        Protected Overrides Sub DeepCopy()
            Points = Points.Select(Function(c) c.Copy()).ToList()
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Points.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return NewPoint(Points(i))
            End Get
        End Property

        Public Sub AddPoint(ByVal inPoint As IPoint) Implements IPointCollection.AddPoint
            Points.Add(New Nts.Coordinate(inPoint.X, inPoint.Y))
        End Sub

        Public Sub AddPointCollection(ByVal newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            For i = 0 To newPoints.PointCount - 1
                AddPoint(newPoints.Point(i))
            Next
        End Sub

        ''' <summary>The points, closed.</summary>
        Friend Function ClosedPoints() As Nts.Coordinate()
            Dim cs = WithoutRepeats(Points)
            If cs.Count > 0 AndAlso Not cs.First().Equals2D(cs.Last()) Then cs.Add(cs.First().Copy())
            Return cs.ToArray()
        End Function
    End Class

    Public Class Path
        Inherits Part
        Implements IPath

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPath
            End Get
        End Property
    End Class

    Public Class Ring
        Inherits Part
        Implements IRing

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryLinearRing
            End Get
        End Property

        ''' <summary>Exterior rings run clockwise.</summary>
        Public ReadOnly Property IsExterior As Boolean Implements IRing.IsExterior
            Get
                Dim cs = ClosedPoints()
                Return cs.Length > 3 AndAlso NetTopologySuite.Algorithm.Area.OfRingSigned(cs) > 0
            End Get
        End Property
    End Class

    ''' <summary>Polylines and polygons: parts of points.</summary>
    Public MustInherit Class Polycurve
        Inherits GeometryBase
        Implements IPolycurve, IPointCollection, IGeometryCollection, ISegmentCollection, IHitTest
        Friend Parts As New List(Of Part)
        Protected MustOverride Function NewPart() As Part

        Friend Overrides Function Coordinates() As IEnumerable(Of Nts.Coordinate)
            Return Parts.SelectMany(Function(p) p.Points)
        End Function

        Protected Overrides Sub DeepCopy()
            Parts = Parts.Select(Function(p) DirectCast(p.Clone(), Part)).ToList()
        End Sub

        Public ReadOnly Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return NewPoint(Coordinates().First())
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return NewPoint(Coordinates().Last())
            End Get
        End Property

        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return Parts.Sum(Function(p) p.Length)
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Return Parts.Count > 0 AndAlso Parts.All(Function(p) p.IsClosed)
            End Get
        End Property

        ''' <summary>Every segment with its part and its index in the part.</summary>
        Private Function SegmentList() As List(Of (Part As Integer, Index As Integer, Segment As Nts.LineSegment))
            Dim result As New List(Of (Part As Integer, Index As Integer, Segment As Nts.LineSegment))
            For p = 0 To Parts.Count - 1
                For i = 0 To Parts(p).Points.Count - 2
                    result.Add((p, i, New Nts.LineSegment(Parts(p).Points(i), Parts(p).Points(i + 1))))
                Next
            Next
            Return result
        End Function

        ''' <summary>The nearest point of the curve, its distance along the curve and from it, and whether the point lies to the right.</summary>
        Private Function Nearest(ByVal p As IPoint) As (Part As Integer, Index As Integer, Point As Nts.Coordinate, Along As Double, Distance As Double, Right As Boolean)
            Dim c As New Nts.Coordinate(p.X, p.Y)
            Dim best As (Part As Integer, Index As Integer, Point As Nts.Coordinate, Along As Double, Distance As Double, Right As Boolean) = (-1, -1, Nothing, 0, Double.MaxValue, False)
            Dim along = 0.0
            For Each s In SegmentList()
                Dim onSegment = s.Segment.ClosestPoint(c)
                If onSegment.Distance(c) < best.Distance Then
                    best = (s.Part, s.Index, onSegment, along + s.Segment.P0.Distance(onSegment), onSegment.Distance(c), s.Segment.OrientationIndex(c) < 0)
                End If
                along += s.Segment.Length
            Next
            Return best
        End Function

        Private Sub SetPoint(ByVal target As IPoint, ByVal c As Nts.Coordinate)
            target.X = c.X
            target.Y = c.Y
            target.SpatialReference = SpatialReference
        End Sub

        ''' <summary>The point at the distance (or ratio) along the curve, extended along an end tangent when asked.</summary>
        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements IPolycurve.QueryPoint
            Dim segments = SegmentList().Select(Function(s) s.Segment).ToList()
            Dim d = If(asRatio, distanceAlongCurve * Length, distanceAlongCurve)
            Dim first = segments.First(), last = segments.Last()
            If d < 0 AndAlso extension = esriSegmentExtension.esriExtendTangentAtFrom Then
                SetPoint(outPoint, first.PointAlong(d / first.Length))
            ElseIf d > Length AndAlso extension = esriSegmentExtension.esriExtendTangentAtTo Then
                SetPoint(outPoint, last.PointAlong(1 + (d - Length) / last.Length))
            Else
                d = Math.Max(0, Math.Min(d, Length))
                For Each s In segments
                    If d <= s.Length Then
                        SetPoint(outPoint, s.PointAlong(If(s.Length = 0, 0, d / s.Length)))
                        Exit Sub
                    End If
                    d -= s.Length
                Next
                SetPoint(outPoint, last.P1)
            End If
        End Sub

        ''' <summary>
        ''' The extension argument is ignored: the nearest point is always taken on the curve
        ''' itself. ArcObjects can instead project onto an end tangent when asked. With asRatio, the
        ''' distance along is divided by the total length, so an empty curve gives no useful ratio.
        ''' </summary>
        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint,
                                         ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements IPolycurve.QueryPointAndDistance
            Dim n = Nearest(inPoint)
            SetPoint(outPoint, n.Point)
            distanceAlongCurve = If(asRatio, n.Along / Length, n.Along)
            distanceFromCurve = n.Distance
            bRightSide = n.Right
        End Sub

        ''' <summary>Adds a vertex at the point's projection onto the curve, unless one is there.</summary>
        Public Sub SplitAtPoint(ByVal splitPoint As IPoint, ByVal projectOnto As Boolean, ByVal createPart As Boolean,
                                ByRef splitHappened As Boolean, ByRef newPartIndex As Integer, ByRef newSegmentIndex As Integer) Implements IPolycurve.SplitAtPoint
            ' projectOnto and createPart are ignored here. The point is always projected onto the
            ' nearest segment, and no new part is ever started, so newPartIndex is the part that
            ' was hit. In ArcObjects, createPart splits the part in two, and projectOnto False
            ' inserts the point as given.
            Dim n = Nearest(splitPoint)
            Dim points = Parts(n.Part).Points
            splitHappened = Not (n.Point.Equals2D(points(n.Index)) OrElse n.Point.Equals2D(points(n.Index + 1)))
            If splitHappened Then points.Insert(n.Index + 1, n.Point)
            newPartIndex = n.Part
            newSegmentIndex = n.Index + 1
        End Sub

        ''' <summary>
        ''' geometryPart is ignored: the hit is always the nearest point on any segment, as for
        ''' esriGeometryPartBoundary. ArcObjects can also hit vertices, end points or midpoints. A
        ''' negative searchRadius accepts a hit at any distance.
        ''' </summary>
        Public Function HitTest(ByVal queryPoint As IPoint, ByVal searchRadius As Double, ByVal geometryPart As esriGeometryHitPartType, ByVal hitPoint As IPoint,
                                ByRef hitDistance As Double, ByRef hitPartIndex As Integer, ByRef hitSegmentIndex As Integer, ByRef bRightSide As Boolean) As Boolean Implements IHitTest.HitTest
            Dim n = Nearest(queryPoint)
            If n.Point Is Nothing OrElse (searchRadius >= 0 AndAlso n.Distance > searchRadius) Then Return False
            SetPoint(hitPoint, n.Point)
            hitDistance = n.Distance
            hitPartIndex = n.Part
            hitSegmentIndex = n.Index
            bRightSide = n.Right
            Return True
        End Function

        ''' <summary>Generalize by the factor times the spatial reference's resolution.</summary>
        Public Sub Weed(ByVal weedTolerance As Double) Implements IPolycurve.Weed
            Generalize(weedTolerance * Resolution())
        End Sub

        ''' <summary>Thins the vertices of each part by the offset (Douglas-Peucker).</summary>
        Public Sub Generalize(ByVal maxAllowableOffset As Double) Implements IPolycurve.Generalize
            For Each p In Parts
                p.Points = DouglasPeuckerLineSimplifier.Simplify(p.Points.ToArray(), maxAllowableOffset).ToList()
            Next
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Coordinates().Count()
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return NewPoint(Coordinates().ElementAt(i))
            End Get
        End Property

        Public Sub AddPoint(ByVal inPoint As IPoint) Implements IPointCollection.AddPoint
            If Parts.Count = 0 Then Parts.Add(NewPart())
            Parts.Last().AddPoint(inPoint)
        End Sub

        Public Sub AddPointCollection(ByVal newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            For i = 0 To newPoints.PointCount - 1
                AddPoint(newPoints.Point(i))
            Next
        End Sub

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Parts.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Parts(index).SpatialReference = SpatialReference
                Return Parts(index)
            End Get
        End Property

        ''' <summary>Adds a copy of the path or ring as a part of this geometry's kind.</summary>
        Public Sub AddGeometry(ByVal inGeometry As IGeometry) Implements IGeometryCollection.AddGeometry
            Dim p = NewPart()
            p.Points = DirectCast(inGeometry, Part).Points.Select(Function(c) c.Copy()).ToList()
            Parts.Add(p)
        End Sub

        Public Sub RemoveGeometries(ByVal index As Integer, ByVal count As Integer) Implements IGeometryCollection.RemoveGeometries
            Parts.RemoveRange(index, count)
        End Sub

        Public ReadOnly Property SegmentCount As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return SegmentList().Count
            End Get
        End Property

        Public ReadOnly Property Segment(ByVal i As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Dim s = SegmentList()(i).Segment
                Return New Line With {.FromC = s.P0.Copy(), .ToC = s.P1.Copy(), .SpatialReference = SpatialReference}
            End Get
        End Property

        ''' <summary>Continues the last part when the segment starts where it ends; else starts a part.</summary>
        Public Sub AddSegment(ByVal inSegment As ISegment) Implements ISegmentCollection.AddSegment
            ' Only this stub's Line is accepted; any other ISegment raises InvalidCastException.
            ' ArcObjects takes any segment, such as a circular arc.
            Dim s = DirectCast(inSegment, Line)
            If Parts.Count = 0 OrElse Parts.Last().Points.Count = 0 OrElse Not Parts.Last().Points.Last().Equals2D(s.FromC) Then
                Parts.Add(NewPart())
                Parts.Last().Points.Add(s.FromC.Copy())
            End If
            Parts.Last().Points.Add(s.ToC.Copy())
        End Sub
    End Class

    Public Class Polyline
        Inherits Polycurve
        Implements IPolyline

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry1Dimension
            End Get
        End Property

        Protected Overrides Function NewPart() As Part
            Return New Path()
        End Function

        Friend Overrides Function ToNts() As Nts.Geometry
            Return Factory.CreateMultiLineString(Parts.Where(Function(p) p.Points.Count > 1).
                Select(Function(p) Factory.CreateLineString(p.Points.Select(Function(c) c.Copy()).ToArray())).ToArray())
        End Function

        Friend Overrides Sub Assign(ByVal g As Nts.Geometry)
            Parts = Components(g).Where(Function(c) c.Dimension = 1 AndAlso Not c.IsEmpty).
                Select(Function(c) CType(New Path With {.Points = c.Coordinates.Select(Function(x) x.Copy()).ToList()}, Part)).ToList()
        End Sub

        ''' <summary>
        ''' Removes repeated vertices and empty parts; paths that cross or touch themselves are split
        ''' there, and paths that meet end to end are joined: one path a connected run.
        ''' </summary>
        Public Overrides Sub Simplify()
            For Each p In Parts
                p.Points = WithoutRepeats(p.Points)
            Next
            Parts.RemoveAll(Function(p) p.Points.Count < 2)
            Dim g = ToNts()
            If Not g.IsSimple OrElse Parts.Count > 1 Then
                Dim merger As New LineMerger()
                merger.Add(Run(Function() g.Union()))
                Assign(Factory.BuildGeometry(merger.GetMergedLineStrings()))
            End If
            MyBase.Simplify()
        End Sub
    End Class

    Public Class Polygon
        Inherits Polycurve
        Implements IPolygon, IArea

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry2Dimension
            End Get
        End Property

        Protected Overrides Function NewPart() As Part
            Return New Ring()
        End Function

        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return Run(Function() ToNts().Area)
            End Get
        End Property

        Public Sub Close() Implements IPolygon.Close
            For Each p In Parts
                If p.Points.Count > 0 AndAlso Not p.IsClosed Then p.Points.Add(p.Points.First().Copy())
            Next
        End Sub

        ''' <summary>Clockwise rings are exteriors, the others holes of the exterior that holds them.</summary>
        Friend Overrides Function ToNts() As Nts.Geometry
            Dim shells As New List(Of (Shell As Nts.LinearRing, Holes As List(Of Nts.LinearRing)))
            Dim holes As New List(Of Nts.LinearRing)
            For Each cs In Parts.Select(Function(p) p.ClosedPoints()).Where(Function(ring) ring.Length > 3)
                If NetTopologySuite.Algorithm.Area.OfRingSigned(cs) > 0 Then
                    shells.Add((Factory.CreateLinearRing(cs), New List(Of Nts.LinearRing)))
                Else
                    holes.Add(Factory.CreateLinearRing(cs))
                End If
            Next
            For Each hole In holes
                Dim owner = shells.FirstOrDefault(Function(s) Factory.CreatePolygon(s.Shell).Covers(hole.StartPoint))
                If owner.Shell Is Nothing Then shells.Add((hole, New List(Of Nts.LinearRing))) Else owner.Holes.Add(hole)
            Next
            Dim result = Factory.CreateMultiPolygon(shells.Select(Function(s) Factory.CreatePolygon(s.Shell, s.Holes.ToArray())).ToArray())
            Return If(result.IsValid, result, GeometryFixer.Fix(result))
        End Function

        ''' <summary>
        ''' Takes the polygons' rings; a hole that touches its exterior at one vertex becomes a loop
        ''' of the exterior ring there, as in ArcObjects.
        ''' </summary>
        Friend Overrides Sub Assign(ByVal g As Nts.Geometry)
            Parts.Clear()
            For Each p In Components(g).OfType(Of Nts.Polygon)().Where(Function(c) Not c.IsEmpty)
                Dim shell = Oriented(p.ExteriorRing.Coordinates, True)
                Dim holes As New List(Of Part)
                For Each hole In p.InteriorRings.Select(Function(r) Oriented(r.Coordinates, False))
                    Dim touching = hole.Where(Function(c) shell.Any(Function(s) s.Equals2D(c))).Distinct().ToList()
                    If touching.Count = 1 Then
                        shell = StartingAt(shell, touching(0)).Concat(StartingAt(hole, touching(0)).Skip(1)).ToList()
                    Else
                        holes.Add(New Ring With {.Points = hole})
                    End If
                Next
                Parts.Add(New Ring With {.Points = shell})
                Parts.AddRange(holes)
            Next
        End Sub

        Private Shared Function Oriented(ByVal cs As Nts.Coordinate(), ByVal exterior As Boolean) As List(Of Nts.Coordinate)
            Dim points = cs.Select(Function(c) c.Copy()).ToList()
            If (NetTopologySuite.Algorithm.Area.OfRingSigned(cs) > 0) <> exterior Then points.Reverse()
            Return points
        End Function

        ''' <summary>The closed ring's points, rotated to start and end at the point.</summary>
        Private Shared Function StartingAt(ByVal ring As List(Of Nts.Coordinate), ByVal c As Nts.Coordinate) As List(Of Nts.Coordinate)
            Dim i = ring.FindIndex(Function(x) x.Equals2D(c))
            Return ring.Skip(i).Concat(ring.Skip(1).Take(i)).Select(Function(x) x.Copy()).ToList()
        End Function

        ''' <summary>One path a ring.</summary>
        Public Overrides ReadOnly Property Boundary As IGeometry
            Get
                Dim lines As New Polyline With {.SpatialReference = SpatialReference}
                For Each p In Parts
                    lines.AddGeometry(p)
                Next
                Return lines
            End Get
        End Property

        ''' <summary>Closes the rings, removes repeated vertices and self-intersections, and orients the rings; may leave the polygon empty.</summary>
        Public Overrides Sub Simplify()
            Dim result As Nts.Geometry = Factory.CreatePolygon()
            For Each cs In Parts.Select(Function(p) p.ClosedPoints()).Where(Function(ring) ring.Length > 3)
                Dim fixedRing = GeometryFixer.Fix(Factory.CreatePolygon(cs))
                result = Run(Function() result.SymmetricDifference(fixedRing))
            Next
            Assign(result)
            MyBase.Simplify()
        End Sub
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope
        Private lower As New Nts.Coordinate(Double.NaN, Double.NaN)
        Private upper As New Nts.Coordinate(Double.NaN, Double.NaN)

        Public Property XMin As Double Implements IEnvelope.XMin
            Get
                Return lower.X
            End Get
            Set(ByVal value As Double)
                lower.X = value
            End Set
        End Property

        Public Property YMin As Double Implements IEnvelope.YMin
            Get
                Return lower.Y
            End Get
            Set(ByVal value As Double)
                lower.Y = value
            End Set
        End Property

        Public Property XMax As Double Implements IEnvelope.XMax
            Get
                Return upper.X
            End Get
            Set(ByVal value As Double)
                upper.X = value
            End Set
        End Property

        Public Property YMax As Double Implements IEnvelope.YMax
            Get
                Return upper.Y
            End Get
            Set(ByVal value As Double)
                upper.Y = value
            End Set
        End Property

        Public ReadOnly Property UpperLeft As IPoint Implements IEnvelope.UpperLeft
            Get
                Return NewPoint(New Nts.Coordinate(XMin, YMax))
            End Get
        End Property

        Public ReadOnly Property UpperRight As IPoint Implements IEnvelope.UpperRight
            Get
                Return NewPoint(upper)
            End Get
        End Property

        Public ReadOnly Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
            Get
                Return NewPoint(lower)
            End Get
        End Property

        Public ReadOnly Property LowerRight As IPoint Implements IEnvelope.LowerRight
            Get
                Return NewPoint(New Nts.Coordinate(XMax, YMin))
            End Get
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return esriGeometryDimension.esriGeometry2Dimension
            End Get
        End Property

        Friend Overrides Function Coordinates() As IEnumerable(Of Nts.Coordinate)
            Return If({lower.X, lower.Y, upper.X, upper.Y}.Any(Function(v) Double.IsNaN(v)), {}, {lower, upper})
        End Function

        Friend Overrides Function ToNts() As Nts.Geometry
            Return If(IsEmpty, Factory.CreatePolygon(), Factory.ToGeometry(New Nts.Envelope(XMin, XMax, YMin, YMax)))
        End Function

        Friend Overrides Sub Assign(ByVal g As Nts.Geometry)
            lower = New Nts.Coordinate(g.EnvelopeInternal.MinX, g.EnvelopeInternal.MinY)
            upper = New Nts.Coordinate(g.EnvelopeInternal.MaxX, g.EnvelopeInternal.MaxY)
        End Sub

        Protected Overrides Sub DeepCopy()
            lower = lower.Copy()
            upper = upper.Copy()
        End Sub
    End Class

    ''' <summary>A collection of whole geometries, enumerable for ConstructUnion.</summary>
    Public Class GeometryBag
        Inherits GeometryBase
        Implements IGeometryCollection, IEnumGeometry
        Private items As New List(Of IGeometry)
        Private position As Integer

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryBag
            End Get
        End Property

        Public Overrides ReadOnly Property Dimension As esriGeometryDimension
            Get
                Return If(items.Count = 0, esriGeometryDimension.esriGeometry0Dimension, items.Max(Function(g) g.Dimension))
            End Get
        End Property

        Friend Overrides Function Coordinates() As IEnumerable(Of Nts.Coordinate)
            Return items.SelectMany(Function(g) DirectCast(g, GeometryBase).Coordinates())
        End Function

        Friend Overrides Function ToNts() As Nts.Geometry
            Return Factory.CreateGeometryCollection(items.Select(Function(g) Nts(g)).ToArray())
        End Function

        Friend Overrides Sub Assign(ByVal g As Nts.Geometry)
            items = Components(g).Select(Function(c) CType(Make(TypeOfDimension(c.Dimension), c, SpatialReference), IGeometry)).ToList()
        End Sub

        Protected Overrides Sub DeepCopy()
            items = items.Select(Function(g) DirectCast(DirectCast(g, IClone).Clone(), IGeometry)).ToList()
        End Sub

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return items.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return items(index)
            End Get
        End Property

        Public Sub AddGeometry(ByVal inGeometry As IGeometry) Implements IGeometryCollection.AddGeometry
            items.Add(inGeometry)
        End Sub

        Public Sub RemoveGeometries(ByVal index As Integer, ByVal count As Integer) Implements IGeometryCollection.RemoveGeometries
            items.RemoveRange(index, count)
        End Sub

        Public Sub Reset() Implements IEnumGeometry.Reset
            position = 0
        End Sub

        Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
            If position >= items.Count Then Return Nothing
            position += 1
            Return items(position - 1)
        End Function
    End Class
End Namespace
