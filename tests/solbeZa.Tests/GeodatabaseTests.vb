Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports NetTopologySuite.Features
Imports NetTopologySuite.IO.Esri
Imports Nts = NetTopologySuite.Geometries

''' <summary>Unions over a feature cursor and the geoprocessing into shapefiles and a personal geodatabase.</summary>
Public Class GeodatabaseTests
    Inherits Shapes
    ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Shared ReadOnly gf As New Nts.GeometryFactory()

    ''' <summary>Writes name.shp of squares given by their lower-left corners and side, with NAME and date fields, and opens it.</summary>
    Function Squares(ByVal name As String, ByVal side As Double, ByVal ParamArray corners() As Double) As IFeatureClass
        ' Corners come as x, y pairs, and integer division ignores an odd last value. For example,
        ' (0,0, 5,5, 30,0) with side 10 gives three squares. The Envelope takes x1, x2, y1, y2.
        Return Write(name, Enumerable.Range(0, corners.Length \ 2).Select(Function(i) gf.ToGeometry(New Nts.Envelope(corners(2 * i), corners(2 * i) + side, corners(2 * i + 1), corners(2 * i + 1) + side))))
    End Function

    Function Write(ByVal name As String, ByVal shapes As IEnumerable(Of Nts.Geometry)) As IFeatureClass
        IO.Directory.CreateDirectory(folder)
        ' NAME is the layer name plus the feature index, such as "input0". SURVEYDATE moves one
        ' day later per feature.
        Dim features = shapes.Select(Function(g, i) New Feature(g, New AttributesTable From {{"NAME", name & i}, {"SURVEYDATE", #3/1/2020#.AddDays(i)}}))
        Shapefile.WriteAllFeatures(features, IO.Path.Combine(folder, name & ".shp"))
        ' The shapefile is reopened through the ArcObjects shapefile workspace, where the feature
        ' class name is the file name without ".shp".
        Dim workspace As IFeatureWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(folder, 0)
        Return workspace.OpenFeatureClass(name)
    End Function

    Shared Function Read(ByVal path As String) As Feature()
        ' Features are sorted by area, so tests can index the smallest first.
        Return Shapefile.ReadAllFeatures(path).OrderBy(Function(f) f.Geometry.Area).ToArray()
    End Function

    <Fact>
    Sub ConstructUnionOverAFeatureCursor()
        Dim blocks = Squares("blocks", 10, 0, 0, 5, 5, 30, 0)
        ' The squares at (0,0) and (5,5) overlap by 5*5 = 25, giving 100 + 100 - 25 = 175. The
        ' separate square at (30,0) adds 100, for 275.
        Assert.Equal(275, Area(CGeo.ConstructUnionNorbelor(blocks.Search(Nothing, False))))
        Dim cursor = blocks.Search(Nothing, False)
        ' Drains the cursor so the union sees no features and returns Nothing.
        Do Until cursor.NextFeature Is Nothing
        Loop
        Assert.Null(CGeo.ConstructUnionNorbelor(cursor))
        Assert.Contains("Featurecursor is empty, leaving early", Log())
        ' Builds 150 touching unit squares along the x axis. Their union has area 150, and the log
        ' shows ConstructUnionNorbelor2 worked through them in two groups.
        Dim row = Squares("row", 1, Enumerable.Range(0, 150).SelectMany(Function(i) {i * 1.0, 0.0}).ToArray())
        Assert.Equal(150, Area(CGeo.ConstructUnionNorbelor2(row.Search(Nothing, False))))
        Assert.Contains("Group 2 of 2 is DONE", Log())
        ' Point (2,2) appears twice, so the union of the four points holds three.
        Dim points = CGeo.ConstructUnionNorbelor(Write("points", {1, 2, 3, 2}.Select(Function(c) gf.CreatePoint(New Nts.Coordinate(c, c)))).Search(Nothing, False))
        Assert.Equal(3, DirectCast(points, IPointCollection).PointCount)
    End Sub

    <Fact>
    Sub ClipIntoShapefilesAndGeodatabase()
        Dim input = Squares("input", 10, 0, 0, 20, 0)
        Dim clipper = Squares("clipper", 10, 5, 0)
        ' The second pass checks that existing outputs of the same name are replaced.
        For Each run In {1, 2}
            ' The clipper (x 5..15) meets only input0 (x 0..10), leaving 5*10 = 50 with input0's
            ' NAME and date.
            Assert.NotNull(CGeo.GPClip(input, clipper, "Clipped", folder, False))
            Dim clipped = Read(IO.Path.Combine(folder, "Clipped.shp"))
            Assert.Equal({"input0"}, clipped.Select(Function(f) CStr(f.Attributes("NAME"))))
            Assert.Equal(50, clipped(0).Geometry.Area)
            Assert.Equal(#3/1/2020#, clipped(0).Attributes("SURVEYDATE"))
            ' With the geodatabase flag, the output goes into data.mdb under feature dataset "fd"
            ' and is read back from that path.
            Assert.NotNull(CGeo.GPClip(input, clipper, "Clipped", IO.Path.Combine(folder, "data"), True, "fd"))
            Assert.Single(Read(IO.Path.Combine(folder, "data.mdb", "fd", "Clipped.shp")))
        Next
        ' A square far from both inputs gives Nothing and logs both layer names.
        Assert.Null(CGeo.GPClip(input, Squares("far", 1, 100, 100), "None", folder, False))
        Assert.Contains("No intersection between input and far", Log())
    End Sub

    <Fact>
    Sub UnionOverlaysBothInputs()
        Dim a = Squares("a", 10, 0, 0)
        Dim b = Squares("b", 10, 5, 0)
        For Each run In {1, 2}
            Assert.NotNull(CGeo.GPUnion(a, b, "Both", folder, False))
        Next
        Dim pieces = Read(IO.Path.Combine(folder, "Both.shp"))
        ' Squares a (0..10) and b (5..15) overlay into three pieces of 50 each: a only, both, and
        ' b only. Fields from the second input get a "_1" suffix.
        Assert.Equal({"a0|", "a0|b0", "|b0"}, pieces.OrderBy(Function(f) f.Geometry.Centroid.X).Select(Function(f) f.Attributes("NAME") & "|" & f.Attributes("NAME_1")))
        ' SURVEYDATE becomes SURVEYDA_1 because dBASE field names are limited to 10 characters.
        Assert.Equal({#3/1/2020#, #3/1/2020#}, pieces.Where(Function(f) f.Attributes("NAME_1") = "b0").Select(Function(f) f.Attributes("SURVEYDA_1")))
        Assert.All(pieces, Sub(f) Assert.Equal(50, f.Geometry.Area))
        Assert.NotNull(CGeo.GPUnion(a, b, "Both", IO.Path.Combine(folder, "data"), True))
        Assert.Equal(3, Read(IO.Path.Combine(folder, "data.mdb", "Both.shp")).Length)
    End Sub
End Class
