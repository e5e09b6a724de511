Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' What the map shows as wrong or worth seeing: the toggles draw after each redraw of the map while
''' they are on, the box tools draw (or fill) gaps and overlaps; then the rules of the engine
''' functions behind them.
''' </summary>
Public Class MarksTests
    ''' <summary>
    ''' Each test gets its own host session, since xUnit builds a new instance of the class for
    ''' every test. Layers, drawn shapes and edit state therefore never carry over from one test to
    ''' the next.
    ''' </summary>
    Private ReadOnly s As New ArcMapHost.HostSession()

    ''' <summary>
    ''' Dialogs and MapSession are shared across tests. The dialog stub is reset and MapSession is
    ''' pointed at this session's application, so commands created below work on this test's map and
    ''' not on an earlier one.
    ''' </summary>
    Public Sub New()
        Dialogs.Reset()
        MapSession.MxApplication = s.Application
    End Sub

    ' Four polygons around a 10 by 10 gap at (10 10, 20 20).
    Private Shared ReadOnly Frame As String() = {"POLYGON((0 0,30 0,30 10,0 10,0 0))", "POLYGON((0 20,30 20,30 30,0 30,0 20))",
                                                 "POLYGON((0 10,10 10,10 20,0 20,0 10))", "POLYGON((20 10,30 10,30 20,20 20,20 10))"}

    ''' <summary>
    ''' The drawn shapes are kept as pairs of geometry and symbol. This returns, in drawing order,
    ''' the geometries whose symbol is of type TSymbol.
    ''' </summary>
    Private Function Drawn(Of TSymbol)() As List(Of IGeometry)
        Return s.Display.DrawnShapes.Where(Function(d) TypeOf d.Value Is TSymbol).Select(Function(d) d.Key).ToList()
    End Function

    ''' <summary>
    ''' VB's default number-to-text conversion gives "25" for 25.0, so the strings match the
    ''' literals in the asserts. The cast fails for any geometry that is not a point.
    ''' </summary>
    Private Shared Function XY(ByVal g As IGeometry) As String
        Dim p As IPoint = CType(g, IPoint)
        Return p.X & " " & p.Y
    End Function

    ''' <summary>
    ''' The layer is always named "edit" and editing starts on it at once, so the toggles and box
    ''' tools under test have an edited layer to read.
    ''' </summary>
    Private Function Editing(ByVal kind As esriGeometryType, ByVal wkts As String()) As FeatureLayer
        Dim pLayer = s.AddLayer("edit", kind, wkts)
        s.StartEditing(pLayer)
        Return pLayer
    End Function

    <Fact>
    Public Sub ArrowsPointAlongTheLastSegmentOfEachLineWhileOn()
        ' The first line's last segment runs from (10 0) to (10 20), so its arrow sits at the
        ' midpoint (10 10). The second runs from (30 10) to (20 10), so its arrow sits at (25 10),
        ' heading west.
        Editing(esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,10 0,10 20)", "LINESTRING(30 10,20 10)"})
        Dim cmd = s.CreateCommand(Of EvdaTo.ETDrawArrows)()
        cmd.OnClick()
        Dim pArrows = s.Display.DrawnShapes.Where(Function(d) TypeOf d.Value Is ArrowMarkerSymbol).ToList()
        Assert.Equal({"10 10", "25 10"}, pArrows.Select(Function(d) XY(d.Key)))
        ' The one symbol is turned for each arrow; the last drawn points west.
        Assert.Equal(180, CType(pArrows(1).Value, ArrowMarkerSymbol).Angle, 9)
        ' A second click turns the toggle off and the drawn shapes are cleared, so arrows show
        ' only while the toggle is on.
        cmd.OnClick()
        Assert.Empty(s.Display.DrawnShapes)
    End Sub

    <Fact>
    Public Sub DuplicatePointsAreMarkedOnlyWhereTheLicenceEnablesTheToggle()
        ' The first two points coincide at (1 1). The third point stands alone.
        Editing(esriGeometryType.esriGeometryPoint, {"POINT(1 1)", "POINT(1 1)", "POINT(5 5)"})
        Dim cmd = s.CreateCommand(Of EvdaTo.ETDrawDupPoints)()
        cmd.OnClick()
        ' After the click the command reports itself checked yet disabled and draws nothing. The
        ' test pins that combination.
        Assert.True(cmd.Checked)
        Assert.False(cmd.Enabled)
        Assert.Empty(s.Display.DrawnShapes)
    End Sub

    <Fact>
    Public Sub DuplicateLinesAreDrawnWithTheDuplicateSymbol()
        ' The first two lines pass through the same three vertices in opposite order, each 10 + 10
        ' long. The third line is unrelated, so exactly one line of length 20 is expected.
        Editing(esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,10 0,10 10)", "LINESTRING(10 10,10 0,0 0)", "LINESTRING(0 5,10 5)"})
        s.CreateCommand(Of EvdaTo.ETDrawDupPolylines)().OnClick()
        Dim pLine = Assert.Single(Drawn(Of SimpleLineSymbol)())
        Assert.Equal(20, CType(pLine, IPolyline).Length, 9)
        ' Only the red channel of the drawn symbol is compared with the configured duplicate
        ' colour.
        Assert.Equal(SettingsAccessor.Settings.DupColor.R, CType(s.Display.DrawnShapes(0).Value, SimpleLineSymbol).Color.Red)
    End Sub

    <Fact>
    Public Sub TheGapToolDrawsTheGapInTheBoxUnlessPolygonsOverlapThere()
        ' The Frame polygons leave a 10 by 10 hole. The box from (5 5) to (25 25) covers the hole,
        ' so one fill of area 100 is drawn.
        Dim pLayer = Editing(esriGeometryType.esriGeometryPolygon, Frame)
        Dim tool = s.CreateCommand(Of EvdaTo.ETDrawGaps)()
        tool.OnClick()
        s.Drag(tool, {{5, 5}, {25, 25}})
        Assert.Equal(100, CType(Assert.Single(Drawn(Of SimpleFillSymbol)()), IArea).Area, 9)
        ' Drawing the gap adds no feature: the layer still holds the four frame polygons.
        Assert.Equal(4, s.Features(pLayer).Count)

        ' Clearing the drawn shapes makes the next assertion see only what the second drag draws.
        s.Display.DrawnShapes.Clear()
        ' The stored square from (5 5) to (12 12) overlaps both the frame and the hole. After it
        ' is stored, the same drag draws nothing.
        Dim pOver = pLayer.FeatureClass.CreateFeature()
        pOver.Shape = ArcMapHost.HostSession.Shape("POLYGON((5 5,12 5,12 12,5 12,5 5))", esriGeometryType.esriGeometryPolygon)
        pOver.Store()
        s.Drag(tool, {{5, 5}, {25, 25}})
        Assert.Empty(s.Display.DrawnShapes)
    End Sub

    <Fact>
    Public Sub FillingGapsMakesAPolygonOfEachInOneOperation()
        Dim pLayer = Editing(esriGeometryType.esriGeometryPolygon, Frame)
        Dim tool = s.CreateCommand(Of EvdaTo.ETFillGaps)()
        ' The fill tool is dragged without a prior OnClick. The filled hole becomes a fifth
        ' feature with centroid (15 15) and area 100.
        s.Drag(tool, {{5, 5}, {25, 25}})
        Dim pFeatures = s.Features(pLayer)
        Assert.Equal(5, pFeatures.Count)
        Assert.Equal("15 15", XY(CType(pFeatures(4).Shape, IArea).Centroid))
        Assert.Equal(100, CType(pFeatures(4).Shape, IArea).Area, 9)
        ' The whole fill is recorded as a single edit operation, named by the compared resource
        ' string.
        Assert.Equal(ResourceStrings.GetString(41903), s.Editor.LastOperation)
        ' A box that meets no polygon starts no operation.
        s.Drag(tool, {{50, 50}, {60, 60}})
        ' The second box lies clear of every polygon, so the feature count stays at 5.
        Assert.Equal(5, s.Features(pLayer).Count)
    End Sub

    <Fact>
    Public Sub VerticesWithNaNCoordinatesAreCircledAtTheVertexBeforeThem()
        ' The four vertices lie on the x axis. Vertex 2 at (20 0) gets an X of NaN, so the
        ' expected marker is on vertex 1 at (10 0), the one before it.
        Dim pLayer = Editing(esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,10 0,20 0,30 0)"})
        Dim pFeature = s.Features(pLayer)(0)
        ' ShapeCopy gives an editable copy of the shape. Assigning it back to Shape and calling
        ' Store makes the NaN vertex persist in the feature.
        Dim pShape As IPointCollection = pFeature.ShapeCopy
        pShape.UpdatePoint(2, New ESRI.ArcGIS.Geometry.Point() With {.X = Double.NaN, .Y = 0})
        pFeature.Shape = pShape
        pFeature.Store()
        s.CreateCommand(Of EvdaTo.ETDrawNaNs)().OnClick()
        Assert.Equal({"10 0"}, Drawn(Of SimpleMarkerSymbol)().Select(AddressOf XY))
    End Sub

    <Fact>
    Public Sub NodesAreDrawnInTheColourOfTheirKind()
        ' The line ends meet as follows: (0 0), (10 10) and (30 0) each take one end (dangles);
        ' (20 0) takes two (pseudo); (10 0) takes three (regular).
        Editing(esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,10 0)", "LINESTRING(10 0,20 0)", "LINESTRING(10 0,10 10)", "LINESTRING(20 0,30 0)"})
        s.CreateCommand(Of EvdaTo.ETDrawNodes)().OnClick()
        ' Each marker's colour is packed as R*65536 + G*256 + B, so it can be compared with the
        ' settings colours once their alpha byte is masked off.
        Dim pColours = s.Display.DrawnShapes.ToDictionary(Function(d) XY(d.Key), Function(d) CType(d.Value, SimpleMarkerSymbol).Color.Red * 65536 + CType(d.Value, SimpleMarkerSymbol).Color.Green * 256 + CType(d.Value, SimpleMarkerSymbol).Color.Blue)
        With SettingsAccessor.Settings
            ' ToArgb And &HFFFFFF keeps the red, green and blue bytes and drops alpha.
            Dim dangle = .DangleColor.ToArgb() And &HFFFFFF, pseudo = .PseudoColor.ToArgb() And &HFFFFFF, regular = .RegularColor.ToArgb() And &HFFFFFF
            Assert.Equal(New Dictionary(Of String, Integer) From {{"0 0", dangle}, {"10 0", regular}, {"10 10", dangle}, {"20 0", pseudo}, {"30 0", dangle}}, pColours)
        End With
    End Sub

    <Fact>
    Public Sub TheOverlapToolDrawsWhereTwoPolygonsInTheBoxOverlap()
        ' The first two squares share the cell from (10 10) to (20 20): area 100, centroid (15
        ' 15). The square at x 40 to 50 meets neither of them.
        Editing(esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0,20 0,20 20,0 20,0 0))", "POLYGON((10 10,30 10,30 30,10 30,10 10))", "POLYGON((40 0,50 0,50 10,40 10,40 0))"})
        Dim tool = s.CreateCommand(Of EvdaTo.ETDrawOverlaps)()
        tool.OnClick()
        ' The box from (-5 -5) to (55 35) takes in all three polygons.
        s.Drag(tool, {{-5, -5}, {55, 35}})
        Dim pOverlap = Assert.Single(Drawn(Of SimpleFillSymbol)())
        Assert.Equal(100, CType(pOverlap, IArea).Area, 9)
        Assert.Equal("15 15", XY(CType(pOverlap, IArea).Centroid))
    End Sub

    <Fact>
    Public Sub VerticesOfTheNamedLayerAreDrawnOnceItsNameIsGiven()
        ' The VerticesLayer setting persists, so it is saved here and then restored and saved
        ' again in Finally.
        Dim sSaved = SettingsAccessor.Settings.VerticesLayer
        Try
            ' "none" names no layer in the map, so the command asks for a name through the queued
            ' prompt answer.
            SettingsAccessor.Settings.VerticesLayer = "none"
            ' The ring has three distinct corners. Its closing vertex repeats (0 0), which is why
            ' "0 0" appears twice in the sorted result.
            s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0,10 0,10 10,0 0))"})
            ' Queues the answer for the next PromptDialog: type "parcels" and press OK.
            Dialogs.Answer(Of PromptDialog)(Sub(f)
                                                f.ValueCombo.Text = "parcels"
                                                f.OkButton.PerformClick()
                                            End Sub)
            s.CreateCommand(Of EvdaTo.ETDrawVertices)().OnClick()
            ' The name chosen in the prompt is written back into the setting.
            Assert.Equal("parcels", SettingsAccessor.Settings.VerticesLayer)
            Assert.Equal({"0 0", "0 0", "10 0", "10 10"}, Drawn(Of SimpleMarkerSymbol)().Select(AddressOf XY).OrderBy(Function(t) t))
        Finally
            SettingsAccessor.Settings.VerticesLayer = sSaved
            SettingsAccessor.Settings.Save()
        End Try
    End Sub

    <Fact>
    Public Sub DuplicatesAreFoundWithinTheFuzzyToleranceUpToTheMaximum()
        Dim pRunner As New GenFunRuntime.TGTEGenFunRun()
        ' (1 1) and (1.0005 1) are 0.0005 apart, inside the 0.001 tolerance passed. (5 5) and (5.1
        ' 5) are 0.1 apart, outside it. (9 9) appears twice exactly.
        Dim pPoints = s.AddLayer("points", esriGeometryType.esriGeometryPoint, {"POINT(1 1)", "POINT(1.0005 1)", "POINT(5 5)", "POINT(5.1 5)", "POINT(9 9)", "POINT(9 9)"})
        ' With 0 in the fifth argument both duplicate sites are returned. With 1, one is returned,
        ' so that argument caps the count.
        Dim pFound = pRunner.ET_FindDupPoints(s.Map, pPoints.FeatureClass, pPoints.SpatialReference, "", 0, 0.001, True)
        Assert.Equal({"1 1", "9 9"}, Enumerable.Range(0, pFound.PointCount).Select(Function(i) XY(pFound.Point(i))))
        Assert.Equal(1, pRunner.ET_FindDupPoints(s.Map, pPoints.FeatureClass, pPoints.SpatialReference, "", 1, 0.001, True).PointCount)
        ' In lines a vertex repeated in one line counts; an end two lines share is a node.
        Dim pLines = s.AddLayer("lines", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,3 0,3 0,6 0)", "LINESTRING(6 0,9 0)", "LINESTRING(9 0,6 0)"})
        ' Only "3 0", repeated inside the first line, is reported. The shared ends at (6 0) and (9
        ' 0) are not.
        pFound = pRunner.ET_FindDupPoints(s.Map, pLines.FeatureClass, pLines.SpatialReference, ResourceStrings.GetString(12691), 0, 0, True)
        Assert.Equal({"3 0"}, Enumerable.Range(0, pFound.PointCount).Select(Function(i) XY(pFound.Point(i))))
        ' A line is a duplicate when it runs through the same vertices either way.
        Dim pDups = pRunner.ET_FindDupPolylines(s.Map, pLines.FeatureClass, pLines.SpatialReference, "", 0, 0, True)
        ' The second and third lines join (6 0) and (9 0) in opposite order. One duplicate
        ' geometry comes back, and it starts at X 9.
        Assert.Equal(9, CType(pDups.Geometry(Assert.Single(Enumerable.Range(0, pDups.GeometryCount))), ICurve).FromPoint.X)
    End Sub

    <Fact>
    Public Sub NodesArePickedByKindVerticesUpToTheMaximum()
        Dim pRunner As New GenFunRuntime.TGTEGenFunRun()
        ' The network is the same as in the node-drawing test: (20 0) takes two line ends, (10 0)
        ' takes three, and there are five distinct end points in all.
        Dim pLines = s.AddLayer("lines", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,10 0)", "LINESTRING(10 0,20 0)", "LINESTRING(10 0,10 10)", "LINESTRING(20 0,30 0)"})
        ' Each node found is formatted as its coordinates followed by its point ID, so both the
        ' position and the ID are compared.
        Dim Nodes = Function(sCase As String)
                        Dim p = pRunner.ET_AnalyseNodes(s.Map, pLines, pLines.SpatialReference, "", sCase, False, 0, True)
                        Return Enumerable.Range(0, p.PointCount).Select(Function(i) XY(p.Point(i)) & " " & p.Point(i).ID).ToArray()
                    End Function
        ' The three kinds give one node, two nodes and all five end points respectively.
        Assert.Equal({"20 0 1"}, Nodes(ResourceStrings.GetString(13269)))
        Assert.Equal({"10 0 3", "20 0 1"}, Nodes(ResourceStrings.GetString(13311)))
        Assert.Equal(5, Nodes(ResourceStrings.GetString(64)).Length)
        ' With True and a maximum of 3, three vertices come back. With False the call returns
        ' Nothing.
        Assert.Equal(3, pRunner.ET_GetVertices(s.Map, pLines, pLines.SpatialReference, True, 3).PointCount)
        Assert.Null(pRunner.ET_GetVertices(s.Map, pLines, pLines.SpatialReference, False, 3))
    End Sub

    <Fact>
    Public Sub TheTopologyRulesDrawOverlapsOrGapsOnlyWhileTheLayerIsEdited()
        Dim pRunner As New GenFunRuntime.TGTEGenFunRun()
        Dim pLayer = s.AddLayer("frame", esriGeometryType.esriGeometryPolygon, Frame)
        ' The layer's extent covers the whole frame, including its hole.
        Dim pBox As IEnvelope = pLayer.Extent
        Dim pSymbol As New SimpleFillSymbol()
        ' The layer is not yet being edited, and the call returns False.
        Assert.False(pRunner.ET_DrawOverlaps_Topo(pLayer, pBox, 1.0E-50, ResourceStrings.GetString(38183), pSymbol, s.Application))
        s.StartEditing(pLayer)
        ' While editing, one rule string gives False and another gives True. The True call draws
        ' the 100-unit hole.
        Assert.False(pRunner.ET_DrawOverlaps_Topo(pLayer, pBox, 1.0E-50, ResourceStrings.GetString(1), pSymbol, s.Application))
        Assert.True(pRunner.ET_DrawOverlaps_Topo(pLayer, pBox, 1.0E-50, ResourceStrings.GetString(38183), pSymbol, s.Application))
        Assert.Equal(100, CType(Assert.Single(Drawn(Of SimpleFillSymbol)()), IArea).Area, 9)
        ' A third rule string also returns True, but there is still a single fill, so this call
        ' drew nothing more.
        Assert.True(pRunner.ET_DrawOverlaps_Topo(pLayer, pBox, 1.0E-50, ResourceStrings.GetString(26474), pSymbol, s.Application))
        Assert.Single(Drawn(Of SimpleFillSymbol)())
    End Sub
End Class
