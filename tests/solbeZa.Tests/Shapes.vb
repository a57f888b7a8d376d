<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Builds the tests' shapes in one spatial reference, and reads the log of the run.</summary>
Public MustInherit Class Shapes
    ''' <summary>
    ''' One spatial reference is shared by every shape a test builds.
    ''' </summary>
    Protected ReadOnly SpatialRef As ISpatialReference = New UnknownCoordinateSystem()
    Protected ReadOnly CGeo As New CGeometry("tests", norbelorLogCategory.Geometry, norbelorLogPath.WorkingFolder)
    Const LogFile As String = "solbeZa_Geometry.log"

    Protected Sub New()
        ' A false origin of (-1000, -1000) and 1000 units per map unit give a 0.001 grid.
        ' AlterPrecisionRel needs that precision. Coordinates must lie above the origin.
        SpatialRef.SetFalseOriginAndUnits(-1000, -1000, 1000)
        ' Each test starts with no log, so Log() holds only its own messages. Tests share this
        ' file name, which is why the assembly turns off parallel tests.
        IO.File.Delete(LogFile)
    End Sub

    Protected Function Log() As String
        ' Returns an empty string when nothing was logged.
        Return If(IO.File.Exists(LogFile), IO.File.ReadAllText(LogFile), "")
    End Function

    Protected Function Pt(ByVal x As Double, ByVal y As Double) As IPoint
        Return New Point With {.X = x, .Y = y, .SpatialReference = SpatialRef}
    End Function

    ''' <summary>The shape with the points (x, y pairs) added in order.</summary>
    Protected Function Make(ByVal shape As IPointCollection, ByVal ParamArray xy() As Double) As IGeometry
        ' The spatial reference is set before the points are added. An odd count of xy values
        ' throws at xy(i+1).
        DirectCast(shape, IGeometry).SpatialReference = SpatialRef
        For i = 0 To xy.Length - 1 Step 2
            shape.AddPoint(Pt(xy(i), xy(i + 1)))
        Next
        Return DirectCast(shape, IGeometry)
    End Function

    ''' <summary>A clockwise rectangle polygon.</summary>
    Protected Function Box(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As IGeometry
        ' The first corner is repeated to close the ring, and it runs clockwise.
        Return Make(New Polygon, x0, y0, x0, y1, x1, y1, x1, y0, x0, y0)
    End Function

    Protected Function Line(ByVal ParamArray xy() As Double) As IPolyline
        Return Make(New Polyline, xy)
    End Function

    Protected Shared Function Area(ByVal g As IGeometry) As Double
        ' Rounding to 6 decimals lets exact asserts ignore floating-point noise.
        Return Math.Round(DirectCast(g, IArea).Area, 6)
    End Function
End Class
