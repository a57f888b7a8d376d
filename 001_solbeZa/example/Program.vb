Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Shows CGeometry in use on a few shapes, and with three arguments (input .shp, clip .shp,
''' output folder) clips the input by the clip features into Clipped.shp in the output folder.
''' </summary>
Module Program
    ''' <summary>
    ''' Spatial reference given to every point and shape that MakePoint and MakeShape build; Main
    ''' must set it before the first shape is made, or the shapes carry Nothing.
    ''' </summary>
    Dim SpatialRef As ISpatialReference

    Function MakePoint(ByVal x As Double, ByVal y As Double) As IPoint
        Return New Point With {.X = x, .Y = y, .SpatialReference = SpatialRef}
    End Function

    ''' <summary>
    ''' Reads the ParamArray as x, y pairs, so (0, 0, 0, 10) adds the points (0, 0) and (0, 10); the
    ''' polygons below repeat their first pair last to close the ring. The container gets SpatialRef
    ''' before any point is added.
    ''' </summary>
    Function MakeShape(ByVal pShape As IPointCollection, ByVal ParamArray xy() As Double) As IGeometry
        DirectCast(pShape, IGeometry).SpatialReference = SpatialRef
        For i As Integer = 0 To xy.Length - 1 Step 2
            pShape.AddPoint(MakePoint(xy(i), xy(i + 1)))
        Next
        Return DirectCast(pShape, IGeometry)
    End Function

    Sub Main(ByVal args() As String)
        ' All coordinates used here lie above and to the right of the false origin (-1000, -1000);
        ' the 1000 is the XY units that AlterPrecision steps when an operation fails.
        SpatialRef = New UnknownCoordinateSystem
        SpatialRef.SetFalseOriginAndUnits(-1000, -1000, 1000)
        ' Logs go to solbeZa_Geometry.log in the current directory, because CLogMessage builds the
        ' file name from the category and the folder from the path.
        Dim CGeo As New CGeometry("solbeZa.Example", norbelorLogCategory.Geometry, norbelorLogPath.WorkingFolder)

        ' The squares overlap in the 5 by 5 square from (5, 5) to (10, 10), so the union should
        ' show 100 + 100 - 25 = 175 and the intersection 25.
        Dim pSquare As IGeometry = MakeShape(New Polygon, 0, 0, 0, 10, 10, 10, 10, 0, 0, 0)
        Dim pOther As IGeometry = MakeShape(New Polygon, 5, 5, 5, 15, 15, 15, 15, 5, 5, 5)
        ' A horizontal line at y = 4 that crosses the whole square, splitting it into parts of 10
        ' × 4 = 40 and 10 × 6 = 60.
        Dim pRiver As IPolyline = MakeShape(New Polyline, -5, 4, 20, 4)

        Dim dblBuffer As Double = 1
        Dim blnVerified As Boolean
        ' A buffer of 1 around a 10 by 10 square covers about 100 + 4 × 10 + π ≈ 143.14, a little
        ' less where the rounded corners are drawn as straight segments.
        Dim pBuffer As IGeometry = CGeo.BufferNorbelor(pSquare, dblBuffer, True, blnVerified)
        Console.WriteLine("Buffer of the square by 1: area " & Format(DirectCast(pBuffer, IArea).Area, "0.00") & ", verified " & blnVerified)
        Console.WriteLine("Union of the squares: area " & DirectCast(CGeo.UnionNorbelor(pSquare, pOther), IArea).Area)
        Dim pIntersection As IGeometry = CGeo.IntersectNorbelor(pSquare, pOther, esriGeometryDimension.esriGeometry2Dimension)
        Console.WriteLine("Intersection of the squares: area " & DirectCast(pIntersection, IArea).Area)
        Dim pLeft As IGeometry = Nothing, pRight As IGeometry = Nothing
        CGeo.CutNorbelor(pSquare, pRiver, pLeft, pRight)
        Console.WriteLine("Square cut by the river: left area " & DirectCast(pLeft, IArea).Area & ", right area " & DirectCast(pRight, IArea).Area)
        Dim dblDistance As Double = 0, dblAlong As Double = 0
        ' The nearest point of the river to (3, 7) is (3, 4). It is 3 away and lies 8 units from
        ' the river's start at (-5, 4), on a river 25 long.
        Dim pSnapped As IPoint = CGeo.SnapPointToPolyline(pRiver, MakePoint(3, 7), dblDistance, dblAlong)
        Console.WriteLine("Point (3, 7) snapped to the river: (" & pSnapped.X & ", " & pSnapped.Y & "), " & dblDistance & " away, at " & dblAlong & " of its length " & pRiver.Length)

        If args.Length = 3 Then
            Dim pWorkspace As IFeatureWorkspace
            ' GetFullPath lets a bare file name resolve against the current directory. The
            ' shapefile workspace is opened on the folder, and the class is opened by the name
            ' without .shp.
            pWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(IO.Path.GetDirectoryName(IO.Path.GetFullPath(args(0))), 0)
            Dim pInput As IFeatureClass = pWorkspace.OpenFeatureClass(IO.Path.GetFileNameWithoutExtension(args(0)))
            pWorkspace = New ShapefileWorkspaceFactory().OpenFromFile(IO.Path.GetDirectoryName(IO.Path.GetFullPath(args(1))), 0)
            Dim pClip As IFeatureClass = pWorkspace.OpenFeatureClass(IO.Path.GetFileNameWithoutExtension(args(1)))
            Dim pClipped As IFeatureClass = CGeo.GPClip(pInput, pClip, "Clipped", args(2), False)
            If pClipped Is Nothing Then
                Console.WriteLine("GPClip gave no result: see solbeZa_Geometry.log")
            Else
                Dim intCount As Integer = 0
                ' Counts features by reading the cursor until NextFeature gives Nothing.
                Dim pCursor As IFeatureCursor = pClipped.Search(Nothing, False)
                Do Until pCursor.NextFeature Is Nothing
                    intCount = intCount + 1
                Loop
                Console.WriteLine("GPClip wrote " & intCount & " features to " & IO.Path.Combine(args(2), "Clipped.shp"))
            End If
        End If
    End Sub
End Module
