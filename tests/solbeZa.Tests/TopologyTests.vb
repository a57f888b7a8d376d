''' <summary>CGeometry's topological results, each through its Norbelor wrapper.</summary>
Public Class TopologyTests
    Inherits Shapes

    <Fact>
    Sub BufferVerifiesContainment()
        Dim square = Box(0, 0, 10, 10), d = 1.0, verified = False
        ' A buffer of 1 around a 10 x 10 square covers 100 + 4*10 + π ≈ 143.14. The lower bound of
        ' 143 allows corner arcs drawn as chords. The verified flag reports that the containment
        ' check passed.
        Dim grown = CGeo.BufferNorbelor(square, d, True, verified)
        Assert.True(verified)
        Assert.InRange(Area(grown), 143.0, 100 + 40 + Math.PI)
        d = -1
        ' A negative distance shrinks the square to 8 x 8 = 64.
        Assert.Equal(64, Area(CGeo.BufferNorbelor(square, d, True, verified)))
        Assert.True(verified)
        Assert.Null(CGeo.BufferNorbelor(Nothing, d))
        Assert.Contains("Input geometry is nothing, leaving early.", Log())
    End Sub

    <Fact>
    Sub UnionAndConstructUnionBag()
        ' The boxes overlap by 25, so 100 + 100 - 25 = 175.
        Assert.Equal(175, Area(CGeo.UnionNorbelor(Box(0, 0, 10, 10), Box(5, 5, 15, 15))))
        ' With Nothing as the first input, the second comes back with area 100.
        Assert.Equal(100, Area(CGeo.UnionNorbelor(Nothing, Box(0, 0, 10, 10))))
        ' A polygon with a polyline cannot be unioned, so the result is Nothing and the type error
        ' is logged.
        Assert.Null(CGeo.UnionNorbelor(Box(0, 0, 10, 10), Line(0, 0, 5, 5)))
        Assert.Contains("ERROR: Can not Union GeometryType", Log())
        Dim bag As IGeometryCollection = New GeometryBag
        Assert.Null(CGeo.ConstructUnionBag(bag))
        Assert.Contains("Geometry bag is empty", Log())
        ' The first two boxes touch at x = 10, giving 200. The third adds only its part above y =
        ' 10, 10*5 = 50, for 250.
        bag.AddGeometry(Box(0, 0, 10, 10))
        bag.AddGeometry(Box(10, 0, 20, 10))
        bag.AddGeometry(Box(5, 5, 15, 15))
        Assert.Equal(250, Area(CGeo.ConstructUnionBag(bag)))
        ' Two touching collinear lines join into a single part of length 10.
        Dim joined = CGeo.UnionNorbelor(Line(0, 0, 5, 0), Line(5, 0, 10, 0))
        Assert.Equal({1.0, 10.0}, {DirectCast(joined, IGeometryCollection).GeometryCount, DirectCast(joined, IPolyline).Length})
    End Sub

    <Fact>
    Sub IntersectInEachDimension()
        Dim ok = False
        ' The overlap is 5*5 = 25, and ok reports success.
        Assert.Equal(25, Area(CGeo.IntersectNorbelor(Box(0, 0, 10, 10), Box(5, 5, 15, 15), esriGeometryDimension.esriGeometry2Dimension, ok)))
        Assert.True(ok)
        ' Asking for a 1-dimension result gives the shared edge x = 10, of length 10.
        Dim edge = CGeo.IntersectNorbelor(Box(0, 0, 10, 10), Box(10, 0, 20, 10), esriGeometryDimension.esriGeometry1Dimension)
        Assert.Equal(10, DirectCast(edge, IPolyline).Length)
        Dim crossing = DirectCast(CGeo.IntersectNorbelor(Line(-5, 4, 20, 4), Line(3, 0, 3, 10), esriGeometryDimension.esriGeometry0Dimension), IPointCollection)
        Assert.Equal({3.0, 4.0}, {crossing.Point(0).X, crossing.Point(0).Y})
        ' A Nothing input gives Nothing and sets ok to False.
        Assert.Null(CGeo.IntersectNorbelor(Nothing, Box(0, 0, 1, 1), esriGeometryDimension.esriGeometry2Dimension, ok))
        Assert.False(ok)
        Assert.Contains("Input geometry #1 is nothing. No intersection.", Log())
    End Sub

    <Fact>
    Sub DifferenceAndSymmetricDifference()
        ' Difference 100 - 25 = 75. Symmetric difference 175 - 25 = 150 (next line).
        Assert.Equal(75, Area(CGeo.DifferenceNorbelor(Box(0, 0, 10, 10), Box(5, 5, 15, 15))))
        Assert.Equal(150, Area(CGeo.SymmetricDiffNorbelor(Box(0, 0, 10, 10), Box(5, 5, 15, 15))))
        Assert.Null(CGeo.DifferenceNorbelor(Box(0, 0, 10, 10), New Polygon))
        Assert.Null(CGeo.SymmetricDiffNorbelor(Nothing, Box(0, 0, 10, 10)))
        ' A polygon with a line has no symmetric difference, and the AlterPrecision retry is
        ' logged as failing.
        Assert.Null(CGeo.SymmetricDiffNorbelor(Box(0, 0, 10, 10), Line(20, 20, 30, 30)))
        Assert.Contains("Exiting AlterPrecision w/o fixing the problem!!!", Log())
    End Sub

    <Fact>
    Sub CutGivesTheLeftAndRightParts()
        Dim left As IGeometry = Nothing, right As IGeometry = Nothing
        ' The cutter runs toward +x, so the part above y = 4 (10*6 = 60) is the left part and the
        ' part below (40) is the right.
        CGeo.CutNorbelor(Box(0, 0, 10, 10), Line(-5, 4, 20, 4), left, right)
        Assert.Equal({60.0, 40.0}, {Area(left), Area(right)})
        CGeo.CutNorbelor(Line(-5, 4, 20, 4), Line(3, 0, 3, 10), left, right)
        ' The line splits at x = 3 into 8 and 17. The lengths are sorted, since the order of the
        ' parts is not checked.
        Assert.Equal({8.0, 17.0}, {DirectCast(left, IPolyline).Length, DirectCast(right, IPolyline).Length}.OrderBy(Function(l) l))
    End Sub

    <Fact>
    Sub ConvexHullAndItsStraightLineCase()
        Dim ell = Make(New Polygon, 0, 0, 0, 10, 5, 10, 5, 5, 10, 5, 10, 0, 0, 0)
        ' The hull of the L adds the triangle (5,10), (10,10), (10,5): 75 + 12.5 = 87.5.
        Assert.Equal(87.5, Area(CGeo.ConvexHullNorbelor(ell)))
        ' A straight line still yields a polygon, a thin one with area between 1 and 1.3.
        Dim hull = CGeo.ConvexHullNorbelor(Line(0, 0, 25, 0))
        Assert.Equal(esriGeometryType.esriGeometryPolygon, hull.GeometryType)
        Assert.InRange(Area(hull), 1.0, 1.3)
        ' The hull is the triangle with base 10 and height 0.5, so 2.5.
        Assert.Equal(2.5, Area(CGeo.ConvexHullNorbelor(Line(0, 0, 5, 0.5, 10, 0))))
        Assert.Null(CGeo.ConvexHullNorbelor(New Polygon))
    End Sub

    <Fact>
    Sub SimplifyRepairsOrKeepsTheOriginal()
        ' The bowtie crosses itself at (5,5). Simplifying splits it into two exterior triangles of
        ' 25 each.
        Dim bowtie = Make(New Polygon, 0, 0, 10, 10, 10, 0, 0, 10)
        Dim ok = False, empty = False
        CGeo.SimplifyNorbelor(bowtie, False, ok, empty)
        Assert.True(ok)
        Assert.Equal(50, Area(bowtie))
        Assert.True(DirectCast(bowtie, IGeometryCollection).GeometryCount = 2 AndAlso DirectCast(DirectCast(bowtie, IGeometryCollection).Geometry(0), IRing).IsExterior)
        ' All points lie on y = 0, so simplifying would leave nothing. ok is False, empty is True,
        ' and the original 4 points are kept.
        Dim flat = Make(New Polygon, 0, 0, 5, 0, 10, 0, 0, 0)
        CGeo.SimplifyNorbelor(flat, False, ok, empty)
        Assert.False(ok)
        Assert.True(empty)
        Assert.Equal(4, DirectCast(flat, IPointCollection).PointCount)
        CGeo.ForceSimplifyNorbelor(flat)
        Assert.Contains("Prefer to use SimplifyNorbelor", Log())
    End Sub

    <Fact>
    Sub WeedRemovesInlineVertices()
        ' (0,5) lies on the left edge. Weeding leaves the 4 corners plus the closing point, with
        ' the area still 100.
        Dim square = Make(New Polygon, 0, 0, 0, 5, 0, 10, 10, 10, 10, 0, 0, 0)
        Dim weeded = CGeo.WeedGeometry(square)
        Assert.Equal(5, DirectCast(weeded, IPointCollection).PointCount)
        Assert.Equal(100, Area(weeded))
        Dim withHole As IGeometryCollection = Box(0, 0, 10, 10)
        ' The hole's inline vertex (5,2) is weeded, and the area stays 100 - 36 = 64.
        withHole.AddGeometry(DirectCast(Make(New Polygon, 2, 2, 5, 2, 8, 2, 8, 8, 2, 8, 2, 2), IGeometryCollection).Geometry(0))
        Assert.Equal(64, Area(CGeo.WeedGeometry(withHole)))
    End Sub

    <Fact>
    Sub AlterPrecisionReRunsTheOperationOrFails()
        Dim operation = "Union", result As IGeometry = Nothing
        ' The named operation is rerun after altering precision. operation keeps "Union", and the
        ' result is the usual 175.
        CGeo.AlterPrecision(operation, Box(0, 0, 10, 10), Box(5, 5, 15, 15), result, 0, Nothing, Nothing, Nothing)
        Assert.Equal("Union", operation)
        Assert.Equal(175, Area(result))
        Assert.Contains("FIXED it after 1 tries", Log())
        Dim left As IGeometry = Nothing, right As IGeometry = Nothing
        operation = "Cut"
        ' For "Cut", the parts come back through the left and right arguments.
        CGeo.AlterPrecision(operation, Box(0, 0, 10, 10), Line(-5, 4, 20, 4), Nothing, 0, Nothing, left, right)
        Assert.Equal(60, Area(left))
        operation = "Union"
        ' When no retry succeeds, operation is changed to "failed".
        CGeo.AlterPrecision(operation, Box(0, 0, 10, 10), Line(20, 20, 30, 30), result, 0, Nothing, Nothing, Nothing)
        Assert.Equal("failed", operation)
        Assert.Contains("Exiting AlterPrecision w/o fixing the problem!!!", Log())
    End Sub
End Class
