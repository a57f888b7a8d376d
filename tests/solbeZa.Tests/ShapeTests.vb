''' <summary>CGeometry's relations, constructions, clean-ups and measures along lines.</summary>
Public Class ShapeTests
    Inherits Shapes

    <Fact>
    Sub Relations()
        ' The horizontal line at y = 4 enters and leaves the box.
        Assert.True(CGeo.CrossesNorbelor(Line(-5, 4, 20, 4), Box(0, 0, 10, 10)))
        Assert.False(CGeo.CrossesNorbelor(Line(20, 0, 20, 10), Box(0, 0, 10, 10)))
        ' A Nothing input gives False rather than throwing.
        Assert.False(CGeo.CrossesNorbelor(Nothing, Box(0, 0, 10, 10)))
        Dim operation = "Contains", result = False
        ' The result comes back through the ByRef argument: the box contains (3,3).
        CGeo.AlterPrecisionRel(operation, Box(0, 0, 10, 10), Pt(3, 3), result)
        Assert.True(result)
        Dim noPrecision = Box(0, 0, 10, 10)
        ' A fresh UnknownCoordinateSystem has no precision set, unlike SpatialRef. The relation is
        ' then refused, and the result stays False.
        noPrecision.SpatialReference = New UnknownCoordinateSystem
        result = False
        CGeo.AlterPrecisionRel(operation, noPrecision, Pt(3, 3), result)
        Assert.False(result)
        Assert.Contains("Input geometry's spatial reference have no precision, CANNOT to continue!!!", Log())
    End Sub

    <Fact>
    Sub Constructions()
        ' A regular n-gon of radius r has area (n/2) r² sin(2π/n). With n = 8 and r = 10, that is
        ' 400 sin 45° = 200√2.
        Assert.Equal(Math.Round(200 * Math.Sqrt(2), 2), Math.Round(Area(CGeo.CircleNorbelor(Pt(0, 0), 10, 8)), 2))
        Assert.Null(CGeo.CircleNorbelor(Pt(0, 0), 10, 2))
        ' The area matches a 360-sided polygon, (360/2)*100*sin 1°, rather than a 720-sided one.
        Assert.Equal(Math.Round(180 * Math.Sin(Math.PI / 180) * 100, 2), Math.Round(Area(CGeo.CircleNorbelor(Pt(0, 0), 10, 720)), 2))
        Assert.Contains("Can not create a polygon with less than 3 points", Log())
        Dim envelope As IEnvelope = New Envelope With {.XMin = 1, .YMin = 2, .XMax = 4, .YMax = 6, .SpatialReference = SpatialRef}
        Assert.Equal(12, Area(CGeo.EnvelopeToPolygon(envelope)))
        ' Setting YMax equal to YMin leaves zero height, and no polygon is made.
        envelope.YMax = 2
        Assert.Null(CGeo.EnvelopeToPolygon(envelope))
        ' Takes the box's single ring on its own.
        Dim ring As IRing = DirectCast(Box(0, 0, 10, 10), IGeometryCollection).Geometry(0)
        Assert.Equal(100, Area(CGeo.RingToPolygon(ring)))
        Dim closedPath As IPath = Make(New Path, 0, 0, 0, 4, 4, 4, 4, 0, 0, 0)
        Assert.Equal(16, Area(CGeo.PathToPolygon(closedPath)))
        ' An open path (not back at its start) gives no polygon. As a polyline (next line), its
        ' legs add up to 4 + 4 = 8.
        Assert.Null(CGeo.PathToPolygon(Make(New Path, 0, 0, 0, 4, 4, 4)))
        Assert.Equal(8, CGeo.PathToPolyline(Make(New Path, 0, 0, 0, 4, 4, 4)).Length)
        ' The single segment of a 3-4-5 line has length 5.
        Dim segment As ILine = DirectCast(Line(0, 0, 3, 4), ISegmentCollection).Segment(0)
        Assert.Equal(5, CGeo.LineToPolyline(segment).Length)
        ' With the flag True, 0.1 is a share of the length: 10% of 20 adds 2 at each end. With
        ' False (next line), 2 is a distance, giving 20 + 2 + 2 = 24.
        Dim extended = CGeo.ExtendedPolyline(Line(0, 0, 20, 0), 0.1, True)
        Assert.Equal({-2.0, 22.0}, {extended.FromPoint.X, extended.ToPoint.X})
        Assert.Equal(24, CGeo.ExtendedPolyline(Line(0, 0, 20, 0), 2, False).Length)
    End Sub

    <Fact>
    Sub CleanUps()
        Dim withHole As IGeometryCollection = Box(0, 0, 10, 10)
        ' The added 6 x 6 ring is a hole, so the area is 100 - 36 = 64 until CleanPolygonIslands
        ' drops it.
        withHole.AddGeometry(DirectCast(Make(New Polygon, 2, 2, 8, 2, 8, 8, 2, 8, 2, 2), IGeometryCollection).Geometry(0))
        Assert.Equal(64, Area(withHole))
        Assert.Equal(100, Area(CGeo.CleanPolygonIslands(withHole)))
        Assert.Null(CGeo.CleanPolygonIslands(Nothing))
        ' The ring runs round a 10 x 10 square and, from (5, 0), round a bay that touches it there.
        Dim bay = Make(New Polygon, 0, 0, 0, 10, 10, 10, 10, 0, 5, 0, 6, 3, 4, 3, 5, 0, 0, 0)
        ' Works on a clone, because bay must stay unsimplified for RemoveBayAreas below.
        Dim pinched = CGeo.CloneGeometry(bay)
        CGeo.SimplifyNorbelor(pinched)
        ' The bay triangle (5,0), (6,3), (4,3) has base 2 and height 3, so simplifying cuts it out
        ' as 3 units: 100 - 3 = 97. RemoveBayAreas fills it back to 100.
        Assert.Equal(97, Area(pinched))
        Assert.Equal(100, Area(CGeo.RemoveBayAreas(bay)))
        Assert.Null(CGeo.RemoveBayAreas(New Polygon))
        ' Two parts form a 20-long line along y = 0, and a third is a 2-long spur at x = 10.
        ' RemoveDangles drops the spur, leaving 20.
        Dim lines As IGeometryCollection = Line(0, 0, 10, 0)
        lines.AddGeometry(DirectCast(Line(10, 0, 20, 0), IGeometryCollection).Geometry(0))
        lines.AddGeometry(DirectCast(Line(10, 0, 10, 2), IGeometryCollection).Geometry(0))
        Dim cleaned = CGeo.RemoveDangles(lines)
        Assert.Equal(20, cleaned.Length)
        Assert.Contains("Leaving", Log())
    End Sub

    <Fact>
    Sub MeasuresAlongLines()
        Dim river = Line(-5, 4, 20, 4)
        ' The gap between the boxes is 15 - 10 = 5.
        Assert.Equal(5, CGeo.DistBtwn2Shapes(Box(0, 0, 10, 10), Box(15, 0, 20, 10)))
        Assert.Equal(3, CGeo.DistBtwnPointAndLine(Pt(3, 7), river))
        ' The river runs 25 units from x = -5. The point's foot at x = 3 is 8 along it, and 8/25 =
        ' 0.32.
        Assert.Equal(0.32, CGeo.PointPosition(river, Pt(3, 7)), 9)
        Assert.Equal(0.32, CGeo.PointPositionQPD(river, Pt(3, 7)), 9)
        ' The river runs toward +x, so (3,7) above it is on the left and (3,1) below is on the
        ' right.
        Assert.False(CGeo.RightSideTest(Pt(3, 7), river))
        Assert.True(CGeo.RightSideTest(Pt(3, 1), river))
        Dim distance = 0.0, along = 0.0
        Dim snapped = CGeo.SnapPointToPolyline(river, Pt(3, 7), distance, along)
        Assert.Equal({3.0, 4.0, 3.0, 0.32}, {snapped.X, snapped.Y, distance, Math.Round(along, 9)})
        ' The nearest point to (12,13) is past the line's last vertex, so the snap lands on
        ' (10,10).
        snapped = CGeo.SnapPointToPolyline(Line(0, 0, 10, 0, 10, 10), Pt(12, 13), distance)
        Assert.Equal({10.0, 10.0}, {snapped.X, snapped.Y})
        ' The exact foot is (620/149, 434/149), about (4.16107, 2.91275), at fraction 62/149 ≈
        ' 0.4161. The snapped point sits on the 0.001 grid of SpatialRef at (4.161, 2.913). The
        ' distance to it is 3.7682 rather than the exact 3.7685.
        snapped = CGeo.SnapPointToPolyline(Line(0, 0, 10, 7), Pt(2, 6), distance, along)
        Assert.Equal({4.161, 2.913, 3.7682, 0.4161}, {Math.Round(snapped.X, 4), Math.Round(snapped.Y, 4), Math.Round(distance, 4), Math.Round(along, 4)})
        ' The lines share the vertex (5,5).
        Dim sharedVertex = CGeo.VertexIntersectNorbelor(Nothing, Line(0, 0, 5, 5, 10, 0), Line(5, 5, 5, 10), SpatialRef)
        Assert.Equal({5.0, 5.0}, {sharedVertex.X, sharedVertex.Y})
        ' The diagonals cross at (5,5), which is not a vertex of either line.
        Dim crossing = CGeo.VertexIntersectNorbelor(Nothing, Line(0, 0, 10, 10), Line(0, 10, 10, 0), SpatialRef)
        Assert.Equal({5.0, 5.0}, {crossing.X, crossing.Y})
    End Sub
End Class
