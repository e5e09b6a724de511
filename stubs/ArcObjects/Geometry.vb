' Stand-in for ArcObjects: ESRI.ArcGIS.Geometry interfaces and enums, as far as the project uses them.
Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' Only part of the ArcObjects enum is declared here, though with the same numbers. Members
    ''' such as esriGeometryNull (0) or esriGeometryMultiPatch are missing, so code that names them
    ''' does not compile against this stub.
    ''' </summary>
    Public Enum esriGeometryType
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryRing = 11
        esriGeometryLine = 13
        esriGeometryCircularArc = 14
    End Enum

    Public Enum esriGeometryDimension
        esriGeometry0Dimension = 1
        esriGeometry1Dimension = 2
        esriGeometry2Dimension = 4
    End Enum

    ''' <summary>
    ''' ArcObjects also has esriExtendEmbeddedAtFrom (2) and esriExtendEmbeddedAtTo (8). There,
    ''' esriExtendAtFrom (3) is the tangent and embedded flags together; this stub declares no
    ''' embedded flag on its own.
    ''' </summary>
    Public Enum esriSegmentExtension
        esriNoExtension = 0
        esriExtendTangentAtFrom = 1
        esriExtendAtFrom = 3
        esriExtendTangentAtTo = 4
        esriExtendAtTo = 12
    End Enum

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property Envelope As IEnvelope
        ReadOnly Property IsEmpty As Boolean
        Property SpatialReference As ISpatialReference
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property ID As Integer
        Sub PutCoords(ByVal X As Double, ByVal Y As Double)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        ReadOnly Property UpperLeft As IPoint
        Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
        Sub CenterAt(ByVal p As IPoint)
        Sub Union(ByVal inEnvelope As IEnvelope)
    End Interface

    Public Interface IArea
        ReadOnly Property Area As Double
        ReadOnly Property Centroid As IPoint
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length As Double
        Property FromPoint As IPoint
        Property ToPoint As IPoint
        ReadOnly Property IsClosed As Boolean
        Sub ReverseOrientation()
        Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint)
        Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean)
        Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve)
    End Interface

    Public Interface ISegment
        Inherits ICurve
    End Interface

    Public Interface ILine
        Inherits ISegment
        Sub PutCoords(ByVal from As IPoint, ByVal [to] As IPoint)
    End Interface

    Public Interface ICircularArc
        Inherits ISegment
        ReadOnly Property CenterPoint As IPoint
        ReadOnly Property Radius As Double
        ReadOnly Property IsCounterClockwise As Boolean
    End Interface

    Public Interface IConstructCircularArc
        Sub ConstructCircle(ByVal center As IPoint, ByVal radius As Double, ByVal isCCW As Boolean)
        ''' <summary>An arc from startPoint whose chord has the polar bearing inAngle (radians),
        ''' with the given radius and central angle (radians).</summary>
        Sub ConstructBearingRadiusAngle(ByVal startPoint As IPoint, ByVal inAngle As Double, ByVal isCCW As Boolean, ByVal inRadius As Double, ByVal CentralAngle As Double)
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
        Sub Densify(ByVal maxSegmentLength As Double, ByVal maxDeviation As Double)
        Sub Generalize(ByVal maxAllowableOffset As Double)
        Function Reshape(ByVal reshapePath As IPath) As Boolean
    End Interface

    Public Interface IPolycurve2
        Inherits IPolycurve
        Sub DensifyByAngle(ByVal maxSegmentLength As Double, ByVal maxAngleDeviation As Double)
    End Interface

    ''' <summary>
    ''' ArcObjects also defines esriConstructOffsetMitered and esriConstructOffsetSimple, which this
    ''' stub lacks. Only the bevelled and rounded joins can be named here.
    ''' </summary>
    Public Enum esriConstructOffsetEnum
        esriConstructOffsetBevelled = 4
        esriConstructOffsetRounded = 8
    End Enum

    Public Interface IConstructCurve
        ''' <summary>The curve offset by a distance: positive to the right of inCurve, negative to
        ''' its left; outer corners joined as offsetHow (esriConstructOffsetEnum) says.</summary>
        Sub ConstructOffset(ByVal inCurve As IPolycurve, ByVal Offset As Double, Optional ByRef offsetHow As Object = Nothing, Optional ByRef bevelRatio As Object = Nothing)
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
    End Interface

    Public Interface IRing
        Inherits ICurve
        ReadOnly Property IsExterior As Boolean
    End Interface

    Public Interface IPath
        Inherits ICurve
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub UpdatePoint(ByVal i As Integer, ByVal p As IPoint)
        Sub RemovePoints(ByVal index As Integer, ByVal count As Integer)
    End Interface

    Public Interface IPointIDAware
        Property PointIDAware As Boolean
    End Interface

    Public Interface ISegmentCollection
        ReadOnly Property SegmentCount As Integer
        ReadOnly Property Segment(ByVal i As Integer) As ISegment
        Sub AddSegment(ByVal inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(ByVal index As Integer) As IGeometry
        Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface ITopologicalOperator
        ReadOnly Property Boundary As IGeometry
        Function Buffer(ByVal distance As Double) As IGeometry
        Sub Simplify()
        ReadOnly Property IsSimple As Boolean
        Function Union(ByVal other As IGeometry) As IGeometry
        Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry
        Function Difference(ByVal other As IGeometry) As IGeometry
        Function SymmetricDifference(ByVal other As IGeometry) As IGeometry
        Function ConvexHull() As IGeometry
        Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry)
    End Interface

    Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
        Property IsKnownSimple As Boolean
    End Interface

    ''' <summary>
    ''' ArcObjects' IRelationalOperator also offers Touches, Overlaps, Crosses and Relation. This
    ''' stub has only these four tests.
    ''' </summary>
    Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
        Function Within(ByVal other As IGeometry) As Boolean
        Function Disjoint(ByVal other As IGeometry) As Boolean
        Function Equals(ByVal other As IGeometry) As Boolean
    End Interface

    Public Interface ITransform2D
        Sub Move(ByVal dx As Double, ByVal dy As Double)
    End Interface

    Public Interface IProximityOperator
        Function ReturnDistance(ByVal other As IGeometry) As Double
        Function ReturnNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension) As IPoint
    End Interface

    Public Interface ISpatialReference
        ReadOnly Property Name As String
    End Interface

    Public Interface ISpatialReferenceTolerance
        ReadOnly Property XYTolerance As Double
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
    End Interface

End Namespace
