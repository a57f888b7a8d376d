' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Geometry, esriSystem and Framework), which cannot be
' had here: the enums and interfaces that solbeZa calls. The classes in GeometryClasses.vb
' compute them with NetTopologySuite.
Namespace ESRI.ArcGIS.esriSystem
    Public Interface IClone
        Function Clone() As IClone
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Framework
    ''' <summary>The host application; nothing here calls into it.</summary>
    Public Interface IApplication
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Geometry
    ''' <summary>
    ''' The members here take the values 0 to 9 in the order declared. In ArcObjects,
    ''' esriGeometryNull is 0 and esriGeometryPoint is 1, so any stored or compared number differs
    ''' from the library's.
    ''' </summary>
    Public Enum esriGeometryType
        esriGeometryPoint
        esriGeometryMultipoint
        esriGeometryPolyline
        esriGeometryPolygon
        esriGeometryEnvelope
        esriGeometryPath
        esriGeometryLine
        esriGeometryLinearRing
        esriGeometryMultiPatch
        esriGeometryBag
    End Enum

    ''' <summary>
    ''' The members here are 0, 1 and 2, equal to the topological dimension. The geometry classes
    ''' depend on that when they compare these values with NetTopologySuite dimensions or index by
    ''' them. In ArcObjects the same members are 1, 2 and 4.
    ''' </summary>
    Public Enum esriGeometryDimension
        esriGeometry0Dimension
        esriGeometry1Dimension
        esriGeometry2Dimension
    End Enum

    ''' <summary>
    ''' Only three extensions are defined here. ArcObjects also has esriExtendTangents and the
    ''' embedded extensions.
    ''' </summary>
    Public Enum esriSegmentExtension
        esriNoExtension
        esriExtendTangentAtFrom
        esriExtendTangentAtTo
    End Enum

    Public Enum esriGeometryHitPartType
        esriGeometryPartBoundary
    End Enum

    Public Interface ISpatialReference
        ReadOnly Property HasXYPrecision As Boolean
        Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double)
        Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double)
    End Interface

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property Dimension As esriGeometryDimension
        ReadOnly Property IsEmpty As Boolean
        Property SpatialReference As ISpatialReference
        Sub SnapToSpatialReference()
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property YMin As Double
        Property XMax As Double
        Property YMax As Double
        ReadOnly Property UpperLeft As IPoint
        ReadOnly Property UpperRight As IPoint
        ReadOnly Property LowerLeft As IPoint
        ReadOnly Property LowerRight As IPoint
    End Interface

    Public Interface ISegment
        Inherits IGeometry
        ReadOnly Property FromPoint As IPoint
        ReadOnly Property ToPoint As IPoint
        ReadOnly Property Length As Double
    End Interface

    Public Interface ILine
        Inherits ISegment
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property FromPoint As IPoint
        ReadOnly Property ToPoint As IPoint
        ReadOnly Property Length As Double
        ReadOnly Property IsClosed As Boolean
    End Interface

    Public Interface IPath
        Inherits ICurve
    End Interface

    Public Interface IRing
        Inherits ICurve
        ReadOnly Property IsExterior As Boolean
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
        Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint)
        Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint,
                                  ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean)
        Sub SplitAtPoint(ByVal splitPoint As IPoint, ByVal projectOnto As Boolean, ByVal createPart As Boolean,
                         ByRef splitHappened As Boolean, ByRef newPartIndex As Integer, ByRef newSegmentIndex As Integer)
        Sub Weed(ByVal weedTolerance As Double)
        Sub Generalize(ByVal maxAllowableOffset As Double)
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
        Sub Close()
    End Interface

    Public Interface IArea
        ReadOnly Property Area As Double
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint)
        Sub AddPointCollection(ByVal newPoints As IPointCollection)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(ByVal index As Integer) As IGeometry
        Sub AddGeometry(ByVal inGeometry As IGeometry)
        Sub RemoveGeometries(ByVal index As Integer, ByVal count As Integer)
    End Interface

    Public Interface ISegmentCollection
        ReadOnly Property SegmentCount As Integer
        ReadOnly Property Segment(ByVal i As Integer) As ISegment
        Sub AddSegment(ByVal inSegment As ISegment)
    End Interface

    Public Interface IEnumGeometry
        Sub Reset()
        Function [Next]() As IGeometry
    End Interface

    Public Interface ITopologicalOperator
        Property IsKnownSimple As Boolean
        ReadOnly Property Boundary As IGeometry
        Function Buffer(ByVal distance As Double) As IGeometry
        ReadOnly Property ConvexHull As IGeometry
        Sub ConstructUnion(ByVal geometries As IEnumGeometry)
        Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry)
        Function Difference(ByVal other As IGeometry) As IGeometry
        Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry
        Sub Simplify()
        Function SymmetricDifference(ByVal other As IGeometry) As IGeometry
        Function Union(ByVal other As IGeometry) As IGeometry
    End Interface

    Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
    End Interface

    Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
        Function Crosses(ByVal other As IGeometry) As Boolean
        Function Disjoint(ByVal other As IGeometry) As Boolean
        Function Equals(ByVal other As IGeometry) As Boolean
        Function Overlaps(ByVal other As IGeometry) As Boolean
        Function Touches(ByVal other As IGeometry) As Boolean
        Function Within(ByVal other As IGeometry) As Boolean
    End Interface

    Public Interface IProximityOperator
        Function ReturnDistance(ByVal other As IGeometry) As Double
    End Interface

    Public Interface IHitTest
        Function HitTest(ByVal queryPoint As IPoint, ByVal searchRadius As Double, ByVal geometryPart As esriGeometryHitPartType, ByVal hitPoint As IPoint,
                         ByRef hitDistance As Double, ByRef hitPartIndex As Integer, ByRef hitSegmentIndex As Integer, ByRef bRightSide As Boolean) As Boolean
    End Interface
End Namespace
