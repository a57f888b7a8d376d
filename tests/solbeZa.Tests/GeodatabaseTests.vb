Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports NetTopologySuite.Features
Imports NetTopologySuite.IO.Esri
Imports Nts = NetTopologySuite.Geometries

''' <summary>Unions over a feature cursor and the geoprocessing into shapefiles and a personal geodatabase.</summary>
Public Class GeodatabaseTests
    Inherits Shapes
    ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    ''' <summary>Writes name.shp of squares given by their lower-left corners and side, with a NAME field, and opens it.</summary>
    Function Squares(ByVal name As String, ByVal side As Double, ByVal ParamArray corners() As Double) As IFeatureClass
        IO.Directory.CreateDirectory(folder)
        Dim gf As New Nts.GeometryFactory()
        Dim features = Enumerable.Range(0, corners.Length \ 2).Select(Function(i)
            Dim x = corners(2 * i), y = corners(2 * i + 1)
            Dim square = gf.ToGeometry(New Nts.Envelope(x, x + side, y, y + side))
            Return New Feature(square, New AttributesTable From {{"NAME", name & i}})
        End Function)
        Shapefile.WriteAllFeatures(features, IO.Path.Combine(folder, name & ".shp"))
        Dim workspace As IFeatureWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(folder, 0)
        Return workspace.OpenFeatureClass(name)
    End Function

    Shared Function Read(ByVal path As String) As Feature()
        Return Shapefile.ReadAllFeatures(path).OrderBy(Function(f) f.Geometry.Area).ToArray()
    End Function

    <Fact>
    Sub ConstructUnionOverAFeatureCursor()
        Dim blocks = Squares("blocks", 10, 0, 0, 5, 5, 30, 0)
        Assert.Equal(275, Area(CGeo.ConstructUnionNorbelor(blocks.Search(Nothing, False))))
        Dim cursor = blocks.Search(Nothing, False)
        Do Until cursor.NextFeature Is Nothing
        Loop
        Assert.Null(CGeo.ConstructUnionNorbelor(cursor))
        Assert.Contains("Featurecursor is empty, leaving early", Log())
        Dim row = Squares("row", 1, Enumerable.Range(0, 150).SelectMany(Function(i) {i * 1.0, 0.0}).ToArray())
        Assert.Equal(150, Area(CGeo.ConstructUnionNorbelor2(row.Search(Nothing, False))))
        Assert.Contains("Group 2 of 2 is DONE", Log())
    End Sub

    <Fact>
    Sub ClipIntoShapefilesAndGeodatabase()
        Dim input = Squares("input", 10, 0, 0, 20, 0)
        Dim clipper = Squares("clipper", 10, 5, 0)
        For Each run In {1, 2}
            Assert.NotNull(CGeo.GPClip(input, clipper, "Clipped", folder, False))
            Dim clipped = Read(IO.Path.Combine(folder, "Clipped.shp"))
            Assert.Equal({"input0"}, clipped.Select(Function(f) CStr(f.Attributes("NAME"))))
            Assert.Equal(50, clipped(0).Geometry.Area)
            Assert.NotNull(CGeo.GPClip(input, clipper, "Clipped", IO.Path.Combine(folder, "data"), True, "fd"))
            Assert.Single(Read(IO.Path.Combine(folder, "data.mdb", "fd", "Clipped.shp")))
        Next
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
        Assert.Equal({"a0|", "a0|b0", "|b0"}, pieces.OrderBy(Function(f) f.Geometry.Centroid.X).Select(Function(f) f.Attributes("NAME") & "|" & f.Attributes("NAME_1")))
        Assert.All(pieces, Sub(f) Assert.Equal(50, f.Geometry.Area))
        Assert.NotNull(CGeo.GPUnion(a, b, "Both", IO.Path.Combine(folder, "data"), True))
        Assert.Equal(3, Read(IO.Path.Combine(folder, "data.mdb", "Both.shp")).Length)
    End Sub
End Class
