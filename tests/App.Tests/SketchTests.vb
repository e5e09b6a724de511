Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' The sketch and draw tools, each driven as the host drives it, and the engine rules
''' they rest on. Coordinates go through the window's pixels, so sizes are checked within a pixel.
''' </summary>
Public Class SketchTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own host
    ''' session built after the dialog log is reset.
    ''' </summary>
    Private ReadOnly s As ArcMapHost.HostSession

    ''' <summary>
    ''' Dialogs is reset before the session is built, since several tests assert that
    ''' Dialogs.Messages is empty or holds exactly the messages their own steps raise.
    ''' </summary>
    Public Sub New()
        Dialogs.Reset()
        s = New ArcMapHost.HostSession()
    End Sub

    ''' <summary>
    ''' MapSession.LayerHandler and SettingsAccessor.Settings are shared, not per instance, and
    ''' tests here change DenTol1, PieRadius, Chamfer, Fillet and Polyline_To_Polygon. The handler
    ''' is closed before it is set to Nothing, and the settings are reset so the next test starts
    ''' from stored values.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If MapSession.LayerHandler IsNot Nothing Then MapSession.LayerHandler.Close()
        MapSession.LayerHandler = Nothing
        SettingsAccessor.Settings.Reset()
    End Sub

    ''' <summary>Moves to each point and clicks there, as the sketch tools take the point of the last move.</summary>
    Private Sub Sketch(ByVal tool As BaseTool, ParamArray xy As Double())
        For i As Integer = 0 To xy.Length - 1 Step 2
            s.MouseMove(tool, xy(i), xy(i + 1))
            s.Click(tool, xy(i), xy(i + 1))
        Next
    End Sub

    ''' <summary>
    ''' Square(0, 0, 100) gives POLYGON((0 0, 0 100, 100 100, 100 0, 0 0)), a clockwise ring that
    ''' starts and ends at (x, y) and has area d squared.
    ''' </summary>
    Private Function Square(ByVal x As Double, ByVal y As Double, ByVal d As Double) As String
        Return String.Format("POLYGON(({0} {1}, {0} {3}, {2} {3}, {2} {1}, {0} {1}))", x, y, x + d, y + d)
    End Function

    ''' <summary>
    ''' It casts the shape to IArea, so it is used only on polygon features.
    ''' </summary>
    Private Function Area(ByVal pFeature As IFeature) As Double
        Return CType(pFeature.Shape, IArea).Area
    End Function

    <Fact>
    Public Sub ASketchedPolygonIsStoredAndOnALineLayerItsRingIsALine()
        ' Each layer is seeded with one feature, so the sketched feature is read at index 1.
        Dim pPolygons = s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, {Square(0, 0, 100)})
        Dim pLines = s.AddLayer("roads", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 -20, 100 -20)"})
        s.StartEditing(pPolygons)
        Dim tool = s.CreateCommand(Of EvdaTo.ETDrawPolygon)()
        tool.OnClick()
        ' The four points outline a 50 by 50 square, whose area is 2500. The range of 2400 to 2600
        ' allows for the pixel rounding of the window coordinates.
        Sketch(tool, 120, 0, 120, 50, 170, 50, 170, 0)
        tool.OnDblClick()
        Assert.InRange(Area(s.Features(pPolygons)(1)), 2400, 2600)

        ' On a line layer, the same tool closes the three clicked points into a ring. That ring's
        ' length is 50 + 50 + √5000 ≈ 170.7, which falls within 165 to 175.
        s.Editor.SetCurrentLayer(pLines, 0)
        tool.OnClick()
        Sketch(tool, 120, 0, 120, 50, 170, 50)
        tool.OnDblClick()
        Dim pRing As IPolyline = s.Features(pLines)(1).Shape
        Assert.True(pRing.IsClosed)
        Assert.InRange(pRing.Length, 165, 175)
        Assert.Empty(Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub TheAttributeToolsStoreTheirShapesWithoutGridAttributesAndCopyAttributesIntoTheGrid()
        ' With a NAME field added, Value(2) is read as NAME throughout these tests.
        Dim pPolygons = s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, {Square(0, 0, 100)}, {"NAME"}, {New Object() {"a"}})
        Dim pPoints = s.AddLayer("wells", esriGeometryType.esriGeometryPoint, {"POINT(200 200)"}, {"NAME"}, {New Object() {"w"}})
        s.StartEditing(pPolygons)
        Dim tool = s.CreateCommand(Of EvdaTo.ETDrawPolygonA)()
        tool.OnClick()
        ' A right click on a polygon copies its ticked fields into the grid.
        MapSession.LayerHandler.PFlexGridAtt.Rows(0).Cells(1).Value = True
        s.MouseMove(tool, 50, 50)
        s.MouseDown(tool, 50, 50, button:=2)
        Assert.Equal("a", MapSession.LayerHandler.PFlexGridAtt.Rows(0).Cells(2).Value)
        ' The attribute collection's class is named by a hidden string, so its builder reports the
        ' failure and the polygon is stored with no grid attributes.
        Sketch(tool, 120, 0, 120, 50, 170, 50)
        tool.OnDblClick()
        Assert.Single(Dialogs.Messages)
        ' The triangle (120, 0), (120, 50), (170, 50) has area 50 × 50 / 2 = 1250. Column 2 stays
        ' null because the grid attributes were not written.
        Assert.InRange(Area(s.Features(pPolygons)(1)), 1200, 1300)
        Assert.True(IsDBNull(s.Features(pPolygons)(1).Value(2)))

        s.Editor.SetCurrentLayer(pPoints, 0)
        Dim pointTool = s.CreateCommand(Of EvdaTo.ETDrawPointA)()
        pointTool.OnClick()
        ' The click adds a second point to the seeded well, and the message count rises to two.
        s.MouseMove(pointTool, 150, 150)
        s.Click(pointTool, 150, 150)
        Assert.Equal(2, s.Features(pPoints).Count)
        Assert.Equal(2, Dialogs.Messages.Count)

        Dim lineTool = s.CreateCommand(Of EvdaTo.ETDrawPolylineA)()
        ' The roads layer starts empty here, so the drawn line is read at index 0. Its length is
        ' 100.
        Dim pLines = s.AddLayer("roads", esriGeometryType.esriGeometryPolyline, {})
        s.Editor.SetCurrentLayer(pLines, 0)
        lineTool.OnClick()
        Sketch(lineTool, 0, 150, 100, 150)
        lineTool.OnDblClick()
        Assert.InRange(CType(s.Features(pLines)(0).Shape, IPolyline).Length, 99, 101)

        ' A sketch kept while its tool was off goes on from the points it has.
        lineTool.OnClick()
        ' OnClick between the two points re-activates the tool. The sketch keeps (0, 200), so the
        ' double click stores a two-point line as the second feature.
        Sketch(lineTool, 0, 200)
        lineTool.OnClick()
        Sketch(lineTool, 100, 200)
        lineTool.OnDblClick()
        Assert.Equal(2, s.Features(pLines).Count)
        s.Editor.SetCurrentLayer(pPolygons, 0)
        ' The polygon tool does the same across re-activation. Its three points make a third
        ' polygon, after the seed and the earlier triangle.
        tool.OnClick()
        Sketch(tool, 120, 200, 120, 250)
        tool.OnClick()
        Sketch(tool, 170, 250)
        tool.OnDblClick()
        Assert.Equal(3, s.Features(pPolygons).Count)
    End Sub

    <Fact>
    Public Sub ADrawnLineSplitsPolygonsOrIsBufferedAndOnALineLayerIsStored()
        Dim pPolygons = s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, {Square(0, 0, 100)}, {"NAME"}, {New Object() {"a"}})
        Dim pLines = s.AddLayer("roads", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 -20, 100 -20)"})
        s.StartEditing(pPolygons)
        Dim tool = s.CreateCommand(Of EvdaTo.ETDrawPolyline)()
        tool.OnClick()
        ' The line runs from x = -10 to x = 110 at y = 50, crossing the whole 100 by 100 square.
        ' The two halves of 100 × 50 = 5000 replace it, and each keeps NAME "a".
        Sketch(tool, -10, 50, 110, 50)
        tool.OnDblClick()
        Dim pParts = s.Features(pPolygons)
        Assert.Equal(2, pParts.Count)
        Assert.All(pParts, Sub(f)
                               Assert.InRange(Area(f), 4900, 5100)
                               Assert.Equal("a", f.Value(2))
                           End Sub)

        ' Polyline_To_Polygon is set to the value of resource 9084. From here the tool answers a
        ' drawn line with the queued NumericInputForm, and no OnClick is needed between sketches.
        SettingsAccessor.Settings.Polyline_To_Polygon = ResourceStrings.GetString(9084)
        Dialogs.Answer(Of NumericInputForm)(Sub(f)
                                                f.ValueTextBox.Text = "0"
                                                f.OkButton.PerformClick()
                                            End Sub)
        ' With a distance of 0, the only expected output is message 6834, and nothing is stored.
        Sketch(tool, 120, 0, 120, 100)
        tool.OnDblClick()
        Assert.Equal({ResourceStrings.GetString(6834)}, Dialogs.Messages)
        Dialogs.Answer(Of NumericInputForm)(Sub(f)
                                                f.ValueTextBox.Text = "5"
                                                f.OkButton.PerformClick()
                                            End Sub)
        ' A 5-unit buffer around a vertical segment of length 100 has area 2 × 5 × 100 + π × 5² =
        ' 1000 + 25π ≈ 1078.5. It is read at index 2, after the two halves.
        Sketch(tool, 120, 0, 120, 100)
        tool.OnDblClick()
        Assert.InRange(Area(s.Features(pPolygons)(2)), 1000 + 25 * Math.PI - 30, 1000 + 25 * Math.PI + 30)

        s.Editor.SetCurrentLayer(pLines, 0)
        ' On the line layer, the drawn line is stored as drawn rather than split or buffered, at
        ' index 1 after the seed.
        tool.OnClick()
        Sketch(tool, 0, 150, 100, 150)
        tool.OnDblClick()
        Assert.InRange(CType(s.Features(pLines)(1).Shape, IPolyline).Length, 99, 101)
    End Sub

    <Fact>
    Public Sub CirclesDonutsAndPieSegmentsHaveTheirRadiusWidthAndAngle()
        Dim pPolygons = s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, {Square(0, 0, 100)})
        s.StartEditing(pPolygons)
        ' DenTol1 is set to 0.5 before the circle tools run. The drag from the centre (50, 50) to
        ' (60, 50) gives radius 10, so the area is 100π ≈ 314.
        SettingsAccessor.Settings.DenTol1 = 0.5
        Dim circle = s.CreateCommand(Of EvdaTo.ETDrawCircle)()
        circle.OnClick()
        s.MouseMove(circle, 50, 50)
        s.Drag(circle, {{50, 50}, {60, 50}})
        Assert.InRange(Area(s.Features(pPolygons)(1)), 300, 330)

        ' With no width typed the donut's width is half its radius, with a message.
        Dim donut = s.CreateCommand(Of EvdaTo.ETDrawCircleDonut)()
        donut.OnClick()
        s.MouseMove(donut, 50, 50)
        ' Radius 20 with a default width of 10 leaves an inner radius of 10. The area is π(400 −
        ' 100) = 0.75 × 400π ≈ 942.
        s.Drag(donut, {{50, 50}, {70, 50}})
        Assert.Single(Dialogs.Messages)
        Assert.InRange(Area(s.Features(pPolygons)(2)), 0.75 * 400 * Math.PI - 20, 0.75 * 400 * Math.PI + 20)

        ' The pie needs a radius first; 90 degrees around north-east is the north-east quarter.
        Dim pie = s.CreateCommand(Of EvdaTo.ETDrawPieSegment)()
        pie.OnClick()
        s.MouseMove(pie, 50, 50)
        ' With no PieRadius set, the click adds message 38847 after the donut's message, and the
        ' feature count stays at three.
        s.Click(pie, 50, 50)
        Assert.Equal(ResourceStrings.GetResourceString(38847), Dialogs.Messages(1))
        Assert.Equal(3, s.Features(pPolygons).Count)
        SettingsAccessor.Settings.PieRadius = 10
        ' With radius 10, a quarter disc has area 100π / 4 = 25π ≈ 78.5. Its centroid lies 4r / 3π
        ' ≈ 4.24 from the centre along both x and y, which the ranges of 2 to 6 check.
        s.Click(pie, 50, 50)
        Dim pWedge As IArea = s.Features(pPolygons)(3).Shape
        Assert.InRange(pWedge.Area, 25 * Math.PI - 2, 25 * Math.PI + 2)
        Assert.InRange(pWedge.Centroid.X - 50, 2, 6)
        Assert.InRange(pWedge.Centroid.Y - 50, 2, 6)
    End Sub

    <Fact>
    Public Sub ASplinePassesThroughTheSketchAndIsStoredDensified()
        Dim pLines = s.AddLayer("roads", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 -20, 100 -20)"})
        s.StartEditing(pLines)
        ' DenTol1 = 1 sets how finely the stored spline is densified, so the stored shape is
        ' expected to hold more than 20 vertices.
        SettingsAccessor.Settings.DenTol1 = 1
        Dim tool = s.CreateCommand(Of EvdaTo.ETDrawSpline)()
        tool.OnClick()
        ' The spline passes through (0, 0), (20, 20) and (40, 0). A curve through those points
        ' cannot be shorter than the two chords, 2√800 ≈ 56.6. The margin of 1 shows that it
        ' really bends, and the distance check shows that it reaches the middle point.
        Sketch(tool, 0, 0, 20, 20, 40, 0)
        tool.OnDblClick()
        Dim pSpline As IPolyline = s.Features(pLines)(1).Shape
        Assert.True(CType(pSpline, IPointCollection).PointCount > 20)
        Assert.True(CType(pSpline, IProximityOperator).ReturnDistance(New ESRI.ArcGIS.Geometry.Point() With {.X = 20, .Y = 20}) < 0.5)
        Assert.True(pSpline.Length > 2 * Math.Sqrt(800) + 1)
    End Sub

    <Fact>
    Public Sub ARectangularArrayRepeatsTheSelectedFeatureAtTheTypedOffsets()
        Dim pPolygons = s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, {Square(0, 0, 10)}, {"NAME"}, {New Object() {"a"}})
        s.StartEditing(pPolygons)
        Dim cmd = s.CreateCommand(Of EvdaTo.ETRectangularArray)()
        cmd.OnClick()
        ' With nothing selected, the command only raises message 24944.
        Assert.Equal({ResourceStrings.GetTransString(24944)}, Dialogs.Messages)

        s.Select(pPolygons, 0)
        ' The column offset offered is 10, the width of the selected 10 by 10 square. With 2 rows,
        ' 3 columns and a row offset of 15, the centroids fall at x = 5, 15, 25 and y = 5, 20. The
        ' original is the first of the six, and every copy keeps NAME "a".
        Dialogs.Answer(Of OffsetSettingsForm)(Sub(f)
                                                  Assert.Equal("10", f.ColOffsetTextBox.Text)
                                                  f.RowsTextBox.Text = "2"
                                                  f.ColsTextBox.Text = "3"
                                                  f.RowOffsetTextBox.Text = "15"
                                                  f.OkButton.PerformClick()
                                              End Sub)
        cmd.OnClick()
        Dim pCorners = s.Features(pPolygons).Select(Function(f) CType(f.Shape, IArea).Centroid.X & " " & CType(f.Shape, IArea).Centroid.Y & " " & CStr(f.Value(2))).ToList()
        Assert.Equal({"5 5 a", "15 5 a", "25 5 a", "5 20 a", "15 20 a", "25 20 a"}, pCorners)
    End Sub

    <Fact>
    Public Sub VerticesAreInsertedOnSharedEdgesDeletedInABoxAndPolygonsAndLinesReshaped()
        ' The two squares share the edge x = 100, so a click at (100, 50) is on both polygons.
        Dim pPolygons = s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, {Square(0, 0, 100), Square(100, 0, 100)})
        Dim pLines = s.AddLayer("roads", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 -50, 50 -40, 100 -50, 150 -40, 200 -50)"})
        s.StartEditing(pPolygons)
        Dim insert = s.CreateCommand(Of EvdaTo.ETInsertVertex)()
        insert.OnClick()
        s.Click(insert, 100, 50)
        Dim pCounts = s.Features(pPolygons).Select(Function(f) CType(f.Shape, IPointCollection).PointCount).ToList()
        ' Each ring grows from five stored points, including the closing repeat, to six. The
        ' inserted vertex has the same coordinates in both polygons.
        Assert.Equal({6, 6}, pCounts)
        Dim pLeft As IPointCollection = s.Features(pPolygons)(0).Shape, pRight As IPointCollection = s.Features(pPolygons)(1).Shape
        Dim pShared = Enumerable.Range(0, pLeft.PointCount).Select(Function(i) pLeft.Point(i)).Where(Function(p) p.X = 100 AndAlso p.Y > 0 AndAlso p.Y < 100).Single()
        Assert.Contains(Enumerable.Range(0, pRight.PointCount).Select(Function(i) pRight.Point(i)), Function(p) p.X = pShared.X AndAlso p.Y = pShared.Y)

        ' The sketch starts inside the left polygon, goes out above it and comes back in.
        Dim reshape = s.CreateCommand(Of EvdaTo.ETReshapePolygon)()
        reshape.OnClick()
        ' This sketch stays above y = 100 and meets neither polygon, so only message 49113 is
        ' expected.
        Sketch(reshape, 150, 120, 160, 120, 160, 130)
        reshape.OnDblClick()
        Assert.Equal({ResourceStrings.GetString(49113)}, Dialogs.Messages)
        ' The bump adds x 20..60 by y 100..120, which is 40 × 20 = 800, so the area becomes 10000
        ' + 800 = 10800.
        Sketch(reshape, 20, 90, 20, 120, 60, 120, 60, 90)
        reshape.OnDblClick()
        Assert.InRange(Area(s.Features(pPolygons)(0)), 10700, 10900)
        ' The same bump sketched counter-clockwise on the right polygon.
        Sketch(reshape, 180, 90, 180, 120, 140, 120, 140, 90)
        reshape.OnDblClick()
        Assert.InRange(Area(s.Features(pPolygons)(1)), 10700, 10900)

        s.Editor.SetCurrentLayer(pLines, 0)
        Dim delete = s.CreateCommand(Of EvdaTo.ETDeleteVerices)()
        delete.OnClick()
        ' The box x 40..110, y −60..−30 holds (50, −40) and (100, −50). Deleting both leaves (0
        ' −50, 150 −40, 200 −50).
        s.Drag(delete, {{40, -60}, {110, -30}})
        Assert.Equal(3, CType(s.Features(pLines)(0).Shape, IPointCollection).PointCount)

        Dim reshapeLine = s.CreateCommand(Of EvdaTo.ETReshapePolyline)()
        reshapeLine.OnClick()
        ' The sketch crosses the remaining line near x = 20 and x = 180. It replaces that stretch
        ' with the legs −20 up, 160 across and −20 down, for a total length of about 255.
        Sketch(reshapeLine, 20, -60, 20, -20, 180, -20, 180, -60)
        reshapeLine.OnDblClick()
        Assert.InRange(CType(s.Features(pLines)(0).Shape, IPolyline).Length, 250, 260)
    End Sub

    <Fact>
    Public Sub AClickThatMeetsNoFeatureChangesNothingAndShowsNoMessage()
        Dim pPolygons = s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, {Square(0, 0, 10)})
        Dim pPoints = s.AddLayer("wells", esriGeometryType.esriGeometryPoint, {"POINT(5 5)"})
        s.StartEditing(pPolygons)
        ' Chamfer and Fillet are non-zero, so each tool has a distance to apply. An unchanged
        ' square then depends only on the click at (50, 50) missing the 10 by 10 square.
        SettingsAccessor.Settings.Chamfer = 2
        SettingsAccessor.Settings.Fillet = 2
        For Each tool As BaseTool In {s.CreateCommand(Of EvdaTo.ETInsertVertex)(), s.CreateCommand(Of EvdaTo.ETChamferSingle)(), s.CreateCommand(Of EvdaTo.ETFilletSingle)()}
            tool.OnClick()
            s.Click(tool, 50, 50)
        Next
        s.Editor.SetCurrentLayer(pPoints, 0)
        Dim pointTool = s.CreateCommand(Of EvdaTo.ETDrawPointA)()
        pointTool.OnClick()
        s.Click(pointTool, 50, 50, button:=2)
        Assert.Empty(Dialogs.Messages)
        Assert.Equal(5, CType(s.Features(pPolygons)(0).Shape, IPointCollection).PointCount)
        Assert.Single(s.Features(pPoints))
    End Sub

    <Fact>
    Public Sub TheEngineSetsGridTextByFieldTypeAndLeavesShapesItCannotEdit()
        Dim pPoints = s.AddLayer("wells", esriGeometryType.esriGeometryPoint, {}, {"NAME"})
        ' DEPTH is an integer field read at Value(3), after NAME at Value(2).
        CType(pPoints.FeatureClass, FeatureClass).AddField(New Field("DEPTH", esriFieldType.esriFieldTypeInteger))
        Dim pPolygons = s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, {Square(0, 0, 10)})
        Dim runner As New GenFunRuntime.TGTEGenFunRun
        Dim pInvalid As IInvalidArea = New InvalidArea
        Dim pPoint As IPoint = New ESRI.ArcGIS.Geometry.Point() With {.X = 1, .Y = 2}

        ' Text a field cannot take and names the class lacks are left out; the grid's null text is a null.
        Assert.True(runner.ET_AddPointA(pPoints, pPoint, pInvalid, New Dictionary(Of String, String) From {{"NAME", "w"}, {"DEPTH", "deep"}, {"OTHER", "1"}}, True, s.Application))
        ' The NAME text here is the value of resource 487. The assertions below expect it to be
        ' stored as a null.
        Assert.True(runner.ET_AddPointA(pPoints, pPoint, pInvalid, New Dictionary(Of String, String) From {{"NAME", ResourceStrings.GetString(487)}, {"DEPTH", "7"}}, True, s.Application))
        Dim pStored = s.Features(pPoints)
        Assert.Equal("w", pStored(0).Value(2))
        Assert.True(IsDBNull(pStored(0).Value(3)))
        Assert.True(IsDBNull(pStored(1).Value(2)))
        Assert.Equal(7, pStored(1).Value(3))
        ' A point is not a polygon layer's shape.
        Assert.False(runner.ET_AddPointA(pPolygons, pPoint, pInvalid, Nothing, True, s.Application))

        ' A line ending inside a polygon does not cut it; a ring keeps three vertices; a cut
        ' inwards keeps the larger part; 360 degrees of pie are the whole circle.
        Dim pLine As IPolyline = ArcMapHost.HostSession.Shape("LINESTRING(-5 5, 5 5)", esriGeometryType.esriGeometryPolyline)
        ' The line stops at the square's centre without crossing it, so the split reports False.
        Assert.False(runner.ET_SplitPolygonRun(pPolygons, pLine, pInvalid, s.Application))
        Dim pBox As New EnvelopeClass()
        pBox.PutCoords(-1, 5, 11, 11)
        ' The box covers both top corners. Removing both would leave two vertices, and the area
        ' check to six places expects the square to be unchanged.
        Assert.True(runner.ET_DeleteMultiVertices(pPolygons, pPolygons.FeatureClass.Search(Nothing, False), pBox, 1, pInvalid, s.Application))
        Assert.Equal(100, Area(s.Features(pPolygons)(0)), 6)
        Dim pCut As IPolygon = ArcMapHost.HostSession.Shape("POLYGON((5 0, 5 3, 7 3, 7 0, 5 0))", esriGeometryType.esriGeometryPolygon)
        Dim pStart As IPoint = New ESRI.ArcGIS.Geometry.Point() With {.X = 5, .Y = 0}
        ' The cut goes inwards from (5, 0) on the bottom edge and removes 2 × 3 = 6, so the larger
        ' part of 94 is kept.
        Assert.True(runner.ET_ReshapePolygon(pPolygons, pCut, 0, pInvalid, pStart, s.Application))
        Assert.Equal(94, Area(s.Features(pPolygons)(0)), 6)
        ' A full 360-degree pie of radius 1 is a whole circle, whose envelope width is its
        ' diameter of 2.
        Assert.Equal(2, runner.ET_CreatePieSegment(pPolygons.FeatureClass, pPoint, 1, 360, 0, s.Application).Envelope.Width, 2)
    End Sub

End Class
