Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' The traverse window builds its shape from courses through GeometryHelper, TraverseBuilder and
''' MapHelpers: directions read and written in every type and unit, lines, curves and tangent
''' curves chained end to end, and the closed traverse as a polygon.
''' </summary>
Public Class CogoTests

    Private Shared ReadOnly NorthAzimuth As String = ResourceStrings.GetString(21208)
    Private Shared ReadOnly SouthAzimuth As String = ResourceStrings.GetString(21235)
    Private Shared ReadOnly Polar As String = ResourceStrings.GetString(21262)
    Private Shared ReadOnly Quadrant As String = ResourceStrings.GetString(21273)
    Private Shared ReadOnly Radians As String = ResourceStrings.GetString(21306)
    Private Shared ReadOnly Degrees As String = ResourceStrings.GetString(21321)
    Private Shared ReadOnly Dms As String = ResourceStrings.GetString(21352)
    Private Shared ReadOnly Gons As String = ResourceStrings.GetString(21416)

    Private Shared Sub AssertAt(ByVal x As Double, ByVal y As Double, ByVal p As IPoint)
        Assert.Equal(x, p.X, 6)
        Assert.Equal(y, p.Y, 6)
    End Sub

    <Fact>
    Public Sub DirectionsReadAndWriteInEveryTypeAndUnit()
        Assert.Equal(225.5, GeometryHelper.DirectionToAzimuth("S45-30-00W", Quadrant, Dms), 9)
        Assert.Equal(60, GeometryHelper.DirectionToAzimuth("30", Polar, Degrees), 9)
        Assert.Equal(190, GeometryHelper.DirectionToAzimuth("10", SouthAzimuth, Degrees), 9)
        Assert.Equal(90, GeometryHelper.DirectionToAzimuth("100", NorthAzimuth, Gons), 9)
        Assert.Equal(180, GeometryHelper.DirectionToAzimuth(CStr(Math.PI), NorthAzimuth, Radians), 9)
        ' A bearing beyond 90 degrees, text that is no angle and an unknown type are unreadable.
        Assert.Equal(99999999.0, GeometryHelper.DirectionToAzimuth("N95E", Quadrant, Degrees))
        Assert.Equal(99999999.0, GeometryHelper.DirectionToAzimuth("abc", NorthAzimuth, Degrees))
        Assert.Equal(99999999.0, GeometryHelper.DirectionToAzimuth("10", "#0", Degrees))

        Assert.Equal("S45-30-00W", GeometryHelper.AzimuthToDirection(225.5, Quadrant, Dms, 0))
        ' Seconds that round up to 60 carry into the minutes and degrees.
        Assert.Equal("N10-00-00.0E", GeometryHelper.AzimuthToDirection(9.99999999, Quadrant, Dms, 1))
        Assert.Equal((300.0).ToString("F2"), GeometryHelper.AzimuthToDirection(150, Polar, Degrees, 2))
    End Sub

    <Fact>
    Public Sub CoursesChainIntoATraverseThatClosesAsAPolygon()
        ' A line east, then one turned 90 degrees right (a deflection), then one to a point.
        Dim pEast As ISegment = GeometryHelper.CreateLineDirDist(0, 0, 90, 100)
        Dim pSouth As ISegment = GeometryHelper.CreateLineAngleDist(pEast, 90, 100)
        AssertAt(100, -100, pSouth.ToPoint)
        Dim pWest As ISegment = GeometryHelper.CreateLineToPoint(100, -100, 0, -100)

        Dim pPath As ISegmentCollection = New ESRI.ArcGIS.Geometry.Path
        pPath.AddSegment(pEast)
        pPath.AddSegment(pSouth)
        pPath.AddSegment(pWest)
        Dim pOpen As IPolyline = TraverseBuilder.CreatePath(pPath, False)
        Assert.Equal(300, pOpen.Length, 6)
        Dim pClosed As IPolyline = TraverseBuilder.CreatePath(pPath, True)
        Assert.Equal(400, pClosed.Length, 6)
        Assert.Equal(10000, CType(MapHelpers.CreatePolygon(pClosed), IArea).Area, 6)
    End Sub

    <Fact>
    Public Sub CurveMethodsAgreeAndTangentCurvesContinueTheirCourse()
        ' A quarter circle of radius 50 from the origin, leaving north and turning left: every
        ' pair of radius, central angle, chord and arc length that describes it gives the same arc.
        Dim dChord As Double = 50 * Math.Sqrt(2), dArc As Double = 25 * Math.PI
        Dim pArcs As ISegment() = {
            GeometryHelper.CreateCurveMethod1(0, 0, 0, True, 50, 90),
            GeometryHelper.CreateCurveMethod2(0, 0, 0, True, dChord, 90),
            GeometryHelper.CreateCurveMethod3(0, 0, 0, True, dArc, 90),
            GeometryHelper.CreateCurveMethod4(0, 0, 0, True, 50, dChord),
            GeometryHelper.CreateCurveMethod5(0, 0, 0, True, dArc, dChord),
            GeometryHelper.CreateCurveMethod6(0, 0, 0, True, 50, dArc)}
        For Each pArc In pArcs
            AssertAt(-50, 50, pArc.ToPoint)
            Assert.Equal(dArc, pArc.Length, 6)
        Next
        ' A chord longer than the diameter makes no curve.
        Assert.Null(GeometryHelper.CreateCurveMethod4(0, 0, 0, True, 50, 101))

        ' The quarter circle ends heading west; a tangent curve turning right from there ends at
        ' the top of a circle centred above it, and a line at 0 degrees deflection carries on north.
        Dim pNext As ISegment = GeometryHelper.CreateTangentCurveMethod6(pArcs(0), False, 50, dArc)
        AssertAt(-100, 100, pNext.ToPoint)
        AssertAt(-100, 110, GeometryHelper.CreateLineAngleDist(pNext, 0, 10).ToPoint)
    End Sub

End Class
