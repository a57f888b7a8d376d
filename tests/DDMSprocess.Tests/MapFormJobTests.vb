Imports System.Diagnostics
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports Xunit

Public Class MapFormJobTests
    ''' <summary>
    ''' A fresh folder under the temp path for each test instance. xUnit builds a new instance per
    ''' test, so no two tests share job files.
    ''' </summary>
    ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Shared ReadOnly gf As New GeometryFactory()

    Shared Function Box(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Geometry
        ' The ring is closed by repeating its first corner and runs clockwise, (x0,y0) up to
        ' (x0,y1) then right. Shapefiles use that order for outer rings.
        Return gf.CreatePolygon({New Coordinate(x0, y0), New Coordinate(x0, y1), New Coordinate(x1, y1), New Coordinate(x1, y0), New Coordinate(x0, y0)})
    End Function

    Shared Function Line(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Geometry
        Return gf.CreateLineString({New Coordinate(x0, y0), New Coordinate(x1, y1)})
    End Function

    ''' <summary>Writes a shapefile whose features hold the given geometries and string fields.</summary>
    Sub WriteShp(name As String, names As String(), ParamArray rows As Object())
        ' Each row is an Object() array. Element 0 is the geometry, and element i+1 is the value
        ' for names(i). A row with fewer than names.Length + 1 entries throws.
        Dim features = rows.Select(Function(row As Object())
                                       Dim table As New AttributesTable()
                                       For i = 0 To names.Length - 1
                                           table.Add(names(i), row(i + 1))
                                       Next
                                       Return New Feature(DirectCast(row(0), Geometry), table)
                                   End Function)
        ' Select is lazy, so the rows are only built here. Field types follow the values given,
        ' which is why the date and Boolean columns of WriteParents read back as such.
        Shapefile.WriteAllFeatures(features, Path.Combine(dir, name))
    End Sub

    Function Read(name As String) As Feature()
        Return Shapefile.ReadAllFeatures(Path.Combine(dir, name))
    End Function

    ''' <summary>Runs DDMSprocess.exe in the job folder, with MapsPath.txt holding the given lines.</summary>
    Function RunJob(ParamArray lines As String()) As String
        Directory.CreateDirectory(dir)
        ' With no lines, MapsPath.txt is not written at all.
        ' MissingFilesAndEmptyLayersAreLoggedAndFail relies on this to get the missing-map
        ' failure.
        If lines.Length > 0 Then File.WriteAllLines(Path.Combine(dir, "MapsPath.txt"), lines)
        ' The exe is taken from the test output folder and quoted for paths with spaces. The
        ' working folder is the job folder, so MapsPath.txt and the shapefile names in it are
        ' found there.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DDMSprocess.exe") & """") With {
            .UseShellExecute = False, .WorkingDirectory = dir}
        Using p = Process.Start(psi)
            ' Waits up to 120000 ms (two minutes), then kills a hung job.
            If Not p.WaitForExit(120000) Then p.Kill()
            Assert.True(p.HasExited)
        End Using
        ' Returns the job's log. Tests look for its "+" success and "-" failure lines.
        Return File.ReadAllText(Path.Combine(dir, "TatukTALLEVO.txt"))
    End Function

    Sub WriteParents()
        Directory.CreateDirectory(dir)
        ' Two parent basins. B1 is 10 x 10 (area 100) and B2 spans x 10..20, y 0..15 (area 150).
        ' Each has a land use, a date and a Boolean.
        WriteShp("parent.shp", {"BASINID", "LU", "SURVEYED", "WET"}, {Box(0, 0, 10, 10), "B1", "R", #5/17/2020#, True}, {Box(10, 0, 20, 15), "B2", "C", #12/1/1999#, False})
    End Sub

    <Fact>
    Sub TcTagsTheFirstChildLineInsideEachParent()
        WriteParents()
        WriteShp("child.shp", {"NAME"}, {Line(1, 1, 4, 5), "a"}, {Line(2, 2, 3, 3), "b"}, {Line(12, 2, 15, 6), "c"})
        ' Lines a and b both lie inside B1 and c lies inside B2. Only a is tagged, with B1's id
        ' and LU "R". Its length from (1,1) to (4,5) is sqrt(9+16) = 5, and its midpoint (2.5, 3)
        ' is the centroid.
        Dim log = RunJob("B1", "TC", "result.dbf", "parent.shp", "child.shp", "LU", "", "", "100", "100", "Y")
        Dim child = Read("child.shp")
        Assert.Equal({"B1", "R", "5", "2.5", "3"}, {"BASINID", "LU", "LENGTH", "Cent_X", "Cent_Y"}.Select(Function(f) CStr(child(0).Attributes(f))))
        Assert.Null(child(1).Attributes("BASINID"))
        Assert.Null(child(2).Attributes("BASINID"))
        Assert.Contains("+ Tc Completed successfully", log)
        ' Tatuk_Pass.txt is the success marker, beside the log line.
        Assert.True(File.Exists(Path.Combine(dir, "Tatuk_Pass.txt")))
    End Sub

    <Fact>
    Sub SubBasinWritesEachParentArea()
        WriteParents()
        ' No child file is given. The job writes AREA into parent.shp itself: 10*10 = 100 for B1
        ' and 10*15 = 150 for B2.
        RunJob("B1", "SUBBASIN", "result.dbf", "parent.shp", "", "AREA", "", "", "100", "100", "")
        Dim parents = Read("parent.shp")
        Assert.Equal({"100", "150"}, parents.Select(Function(f) CStr(f.Attributes("AREA"))))
        ' Rewriting the parent must keep its date and Boolean fields.
        Assert.Equal({#5/17/2020#, #12/1/1999#}, parents.Select(Function(f) CDate(f.Attributes("SURVEYED"))))
        Assert.Equal({True, False}, parents.Select(Function(f) CBool(f.Attributes("WET"))))
    End Sub

    <Fact>
    Sub CookyCutClipsTheMajorBasinByTheChild()
        WriteParents()
        WriteShp("soil.shp", {"SOIL", "HYD"}, {Box(0, 0, 4, 10), "A", "x"}, {Box(4, 0, 15, 10), "B", "y"})
        ' B1 (x 0..10) cuts soil A (x 0..4) to 4*10 = 40 and soil B (x 4..15) to 6*10 = 60. Each
        ' piece carries B1's fields plus the soil's SOIL and HYD.
        RunJob("B1", "COOKYCUT", "result.dbf", "parent.shp", "soil.shp", "ACRES", "SOIL", "HYD", "100", "100", "")
        Dim pieces = Read("ClippedResult.shp").OrderBy(Function(f) f.Geometry.Area).ToArray()
        Assert.Equal({"B1|R|40|A|x", "B1|R|60|B|y"}, pieces.Select(Function(f) String.Join("|", {"BASINID", "LU", "ACRES", "SOIL", "HYD"}.Select(Function(n) CStr(f.Attributes(n))))))
        ' The result .dbf must be a byte-for-byte copy of the clipped shapefile's table.
        Assert.Equal(File.ReadAllBytes(Path.Combine(dir, "ClippedResult.dbf")), File.ReadAllBytes(Path.Combine(dir, "result.dbf")))
    End Sub

    <Fact>
    Sub CookyCut2ClipsByBothChildren()
        WriteParents()
        WriteShp("soil.shp", {"SOIL"}, {Box(0, 0, 4, 10), "A"}, {Box(4, 0, 15, 10), "B"})
        WriteShp("hyd.shp", {"HYD"}, {Box(0, 0, 10, 5), "x"}, {Box(0, 5, 10, 10), "y"})
        ' Soil splits B1 at x = 4 and hyd splits it at y = 5. That gives four pieces: A with 4*5 =
        ' 20 under each hyd value, and B with 6*5 = 30 under each.
        RunJob("B1", "COOKYCUT2", "result.dbf", "parent.shp", "soil.shp", "hyd.shp", "ACRES", "SOIL", "HYD", "100", "100", "")
        ' Pieces are compared as sorted strings, so their order in the file does not matter.
        Dim pieces = Read("ClippedResult.shp").Select(Function(f) String.Join("|", {"ACRES", "SOIL", "HYD"}.Select(Function(n) CStr(f.Attributes(n))))).OrderBy(Function(s) s)
        Assert.Equal({"20|A|x", "20|A|y", "30|B|x", "30|B|y"}, pieces)
        Assert.True(File.Exists(Path.Combine(dir, "TempResult.shp")))
        Assert.True(File.Exists(Path.Combine(dir, "result.dbf")))
    End Sub

    ''' <summary>Runs the job and checks that it ends the log with the line and writes Tatuk_Fail.txt.</summary>
    Sub AssertFails(logLine As String, ParamArray lines As String())
        ' Removes any earlier marker, so the check below proves this run wrote it. File.Delete
        ' does nothing when the file is absent.
        File.Delete(Path.Combine(dir, "Tatuk_Fail.txt"))
        ' The failure line, with its CRLF, must be the last thing in the log.
        Assert.EndsWith(logLine & vbCrLf, RunJob(lines))
        Assert.True(File.Exists(Path.Combine(dir, "Tatuk_Fail.txt")))
    End Sub

    <Fact>
    Sub MissingFilesAndEmptyLayersAreLoggedAndFail()
        ' The folder must exist before AssertFails deletes the marker in it.
        Directory.CreateDirectory(dir)
        AssertFails("- Map file path could not be found")
        WriteParents()
        AssertFails("- Child file path could not be found", "B1", "TC", "result.dbf", "parent.shp", "nochild.shp", "LU", "", "", "100", "100", "")
        ' Opening a writer and disposing it leaves a valid shapefile with one field and zero
        ' records.
        Shapefile.OpenWrite(Path.Combine(dir, "nolines.shp"), New Shapefiles.Writers.ShapefileWriterOptions(ShapeType.PolyLine, New Dbf.Fields.DbfCharacterField("NAME", 4))).Dispose()
        Shapefile.OpenWrite(Path.Combine(dir, "nobasins.shp"), New Shapefiles.Writers.ShapefileWriterOptions(ShapeType.Polygon, New Dbf.Fields.DbfCharacterField("BASINID", 4))).Dispose()
        WriteShp("child.shp", {"NAME"}, {Line(1, 1, 4, 5), "a"}, {Line(12, 2, 15, 6), "c"})
        AssertFails("- No records found in child [T2]", "B1", "TC", "result.dbf", "parent.shp", "nolines.shp", "LU", "", "", "100", "100", "")
        ' The same empty parent is logged with a different bracketed tag under SUBBASIN than under
        ' TC (next line).
        AssertFails("- No records found in parent [B2]", "B1", "SUBBASIN", "result.dbf", "nobasins.shp", "", "AREA", "", "", "100", "100", "")
        AssertFails("- No records found in parent [T4]", "B1", "TC", "result.dbf", "nobasins.shp", "child.shp", "LU", "", "", "100", "100", "")
    End Sub
End Class
