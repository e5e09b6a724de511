Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports Support

''' <summary>
''' Smoothing (Bezier, B-spline, T-spline), densifying, generalizing and removing redundant
''' vertices: each tool and command run as the host joins it, then the rules of the engine
''' functions they call.
''' </summary>
Public Class SmoothTests
    Private ReadOnly s As ArcMapHost.HostSession
    ''' <summary>
    ''' Line3 has a single corner at (10, 10) between its ends at (0, 0) and (20, 0).
    ''' </summary>
    Private ReadOnly Line3 As String = "LINESTRING(0 0,10 10,20 0)"
    ''' <summary>
    ''' The square is a clockwise 10 by 10 ring with area 100. It is read back as five vertices,
    ''' including the closing repeat.
    ''' </summary>
    Private ReadOnly Square As String = "POLYGON((0 0,0 10,10 10,10 0,0 0))"

    Public Sub New()
        Dialogs.Reset()
        s = New ArcMapHost.HostSession()
    End Sub

    ''' <summary>
    ''' The layer is always named "Shapes", so a test that calls this twice gets two layers, and
    ''' editing starts on the newer one.
    ''' </summary>
    Private Function EditLayer(ByVal kind As esriGeometryType, ParamArray wkts As String()) As IFeatureLayer
        Dim layer = s.AddLayer("Shapes", kind, wkts)
        s.StartEditing(layer)
        Return layer
    End Function

    ''' <summary>
    ''' It selects the first stored feature by its OID, which is the selection the commands act on.
    ''' </summary>
    Private Function Selected(ByVal kind As esriGeometryType, ByVal wkt As String) As IFeatureLayer
        Dim layer = EditLayer(kind, wkt)
        s.Select(DirectCast(layer, FeatureLayer), s.Features(layer)(0).OID)
        Return layer
    End Function

    ''' <summary>
    ''' Points are read in ring or path order. For a polygon, the list ends with the repeat of its
    ''' first point.
    ''' </summary>
    Private Function Vertices(ByVal layer As IFeatureLayer, Optional ByVal i As Integer = 0) As List(Of IPoint)
        Dim pc = CType(s.Features(layer)(i).Shape, IPointCollection)
        Return Enumerable.Range(0, pc.PointCount).Select(Function(k) pc.Point(k)).ToList()
    End Function

    ''' <summary>
    ''' Both coordinates are matched within 0.000001, so computed midpoints such as (1.25, 1.25)
    ''' match despite rounding.
    ''' </summary>
    Private Shared Function Has(ByVal pts As List(Of IPoint), ByVal x As Double, ByVal y As Double) As Boolean
        Return pts.Any(Function(p) Math.Abs(p.X - x) < 0.000001 AndAlso Math.Abs(p.Y - y) < 0.000001)
    End Function

    ''' <summary>
    ''' On a ring, passing pts(0) as both ends checks that the ring is closed. An empty list fails,
    ''' because Take(1) yields nothing.
    ''' </summary>
    Private Shared Sub AssertEnds(ByVal pts As List(Of IPoint), ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double)
        Assert.True(Has(pts.Take(1).ToList(), x0, y0) AndAlso Has(pts.Skip(pts.Count - 1).ToList(), x1, y1))
    End Sub

    ''' <summary>
    ''' It needs at least two points. With one point, the range is empty and Max throws.
    ''' </summary>
    Private Shared Function LongestSide(ByVal pts As List(Of IPoint)) As Double
        Return Enumerable.Range(1, pts.Count - 1).Max(Function(k) Math.Sqrt((pts(k).X - pts(k - 1).X) ^ 2 + (pts(k).Y - pts(k - 1).Y) ^ 2))
    End Function

    <Fact>
    Public Sub BezierToolCutsTheCornerOfTheLinesInTheBoxKeepingTheirEnds()
        ' BezierParEach is off and no dialog answer is queued, so the drag runs on the stored
        ' smoothness of 4.
        SettingsAccessor.Settings.BezierParEach = False
        SettingsAccessor.Settings.BezierSmoothness = 4
        Dim layer = EditLayer(esriGeometryType.esriGeometryPolyline, Line3, "LINESTRING(100 100,110 110,120 100)")
        ' The box x −5..25, y −5..15 covers Line3 but not the second line at 100..120, which keeps
        ' its three vertices.
        s.Drag(s.CreateCommand(Of EvdaTo.ETSmoothBezier)(), {{-5.0, -5.0}, {25.0, 15.0}})
        Dim pts = Vertices(layer)
        Assert.Equal(5, pts.Count)
        AssertEnds(pts, 0, 0, 20, 0)
        ' The quadratic Bezier with control point (10, 10) has its midpoint at 0.25 × (0, 0) + 0.5
        ' × (10, 10) + 0.25 × (20, 0) = (10, 5).
        Assert.True(Has(pts, 10, 5))
        Assert.Equal(3, Vertices(layer, 1).Count)
    End Sub

    <Fact>
    Public Sub BezierCommandRoundsTheSelectedPolygonAndKeepsItClosed()
        Dim layer = Selected(esriGeometryType.esriGeometryPolygon, Square)
        Dialogs.Answer(Of ComboPromptForm)(Sub(f)
                                               f.Cmb1.Text = "2"
                                               f.CmdOK.PerformClick()
                                           End Sub)
        s.CreateCommand(Of EvdaTo.ETSmoothBezierCommand)().OnClick()
        Dim pts = Vertices(layer)
        Assert.Equal(9, pts.Count)
        AssertEnds(pts, pts(0).X, pts(0).Y, pts(0).X, pts(0).Y)
        ' Each corner is rounded between the side midpoints. At (0, 0), the midpoint of the curve
        ' is 0.25 × (0, 5) + 0.5 × (0, 0) + 0.25 × (5, 0) = (1.25, 1.25). Four corners with two
        ' points each, plus the closing repeat, give nine points.
        Assert.True(Has(pts, 0, 5) AndAlso Has(pts, 1.25, 1.25) AndAlso Not Has(pts, 0, 0))
        ' The typed smoothness is saved back to the settings as a Short.
        Assert.Equal(2S, SettingsAccessor.Settings.BezierSmoothness)
    End Sub

    <Fact>
    Public Sub BSplineToolApproximatesTheLinesInTheBoxBetweenTheirEnds()
        SettingsAccessor.Settings.BParEach = False
        SettingsAccessor.Settings.BSmoothness = 3
        SettingsAccessor.Settings.BFreedom = 3
        Dim layer = EditLayer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,10 10,20 0,30 10)")
        s.Drag(s.CreateCommand(Of EvdaTo.ETSmoothBSpline)(), {{-5.0, -5.0}, {35.0, 15.0}})
        Dim pts = Vertices(layer)
        Assert.Equal(10, pts.Count)
        AssertEnds(pts, 0, 0, 30, 10)
        ' No vertex lies within a Manhattan distance of 1 from the corner (10, 10), so the
        ' B-spline approximates its corners instead of passing through them.
        Assert.True(pts.All(Function(p) Math.Abs(p.X - 10) + Math.Abs(p.Y - 10) > 1))
    End Sub

    <Fact>
    Public Sub BSplineCommandSmoothsTheSelectionWithTheTypedSmoothnessAndFreedom()
        Dim layer = Selected(esriGeometryType.esriGeometryPolyline, Line3)
        Dialogs.Answer(Of ComboPromptForm)(Sub(f)
                                               ' Cmb1 holds the smoothness and Cmb2 the freedom,
                                               ' and the freedom is then saved as 3S.
                                               f.Cmb1.Text = "4"
                                               f.Cmb2.Text = "3"
                                               f.CmdOK.PerformClick()
                                           End Sub)
        s.CreateCommand(Of EvdaTo.ETSmoothBSplineCommand)().OnClick()
        Dim pts = Vertices(layer)
        Assert.Equal(9, pts.Count)
        AssertEnds(pts, 0, 0, 20, 0)
        Assert.True(Has(pts, 10, 5))
        Assert.Equal(3S, SettingsAccessor.Settings.BFreedom)
    End Sub

    <Fact>
    Public Sub TSplineToolPassesThroughEveryVertexOfTheLinesInTheBox()
        SettingsAccessor.Settings.TParEach = False
        SettingsAccessor.Settings.TSmoothness = 4
        SettingsAccessor.Settings.TTension = 30
        Dim layer = EditLayer(esriGeometryType.esriGeometryPolyline, Line3)
        s.Drag(s.CreateCommand(Of EvdaTo.ETSmoothTSpline)(), {{-5.0, -5.0}, {25.0, 15.0}})
        Dim pts = Vertices(layer)
        Assert.Equal(9, pts.Count)
        AssertEnds(pts, 0, 0, 20, 0)
        ' The T-spline keeps the corner (10, 10). The third vertex lying above y = x shows the
        ' path bulging out of the straight side from (0, 0) to (10, 10).
        Assert.True(Has(pts, 10, 10))
        Assert.True(pts(2).Y > pts(2).X)
    End Sub

    <Fact>
    Public Sub TSplineCommandAtFullTensionKeepsTheSelectedPolygonsSides()
        Dim layer = Selected(esriGeometryType.esriGeometryPolygon, Square)
        Dim sOffered As String() = Nothing
        Dialogs.Answer(Of ComboPromptForm)(Sub(f)
                                               ' The first and last items of each combo are
                                               ' captured, giving smoothness 2..20 and tension
                                               ' 1..100.
                                               sOffered = {f.Cmb1.Items(0), f.Cmb1.Items(f.Cmb1.Items.Count - 1), f.Cmb2.Items(0), f.Cmb2.Items(f.Cmb2.Items.Count - 1)}
                                               f.Cmb1.Text = "2"
                                               f.Cmb2.Text = "100"
                                               f.CmdOK.PerformClick()
                                           End Sub)
        s.CreateCommand(Of EvdaTo.ETSmoothTSplineCommand)().OnClick()
        Assert.Equal({"2", "20", "1", "100"}, sOffered)
        Dim pts = Vertices(layer)
        Assert.Equal(9, pts.Count)
        Assert.True(Has(pts, 0, 0) AndAlso Has(pts, 0, 5) AndAlso Has(pts, 5, 10))
        ' At tension 100 the sides stay straight. The corners and side midpoints are kept, and the
        ' area stays 100 to six places.
        Assert.Equal(100.0, CType(s.Features(layer)(0).Shape, IArea).Area, 6)
    End Sub

    <Fact>
    Public Sub DensifyToolBreaksTheLinesInTheBoxIntoSidesNoLongerThanTheDistance()
        SettingsAccessor.Settings.DenParEach = False
        ' DenTol2 is set to 0 so that only the 3-unit distance applies.
        SettingsAccessor.Settings.DenTol1 = 3
        SettingsAccessor.Settings.DenTol2 = 0
        Dim layer = EditLayer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,10 0)")
        s.Drag(s.CreateCommand(Of EvdaTo.ValsaDex)(), {{-1.0, -1.0}, {11.0, 1.0}})
        Dim pts = Vertices(layer)
        ' A 10-unit line split into sides of at most 3 needs four sides of 2.5 each, which gives
        ' five vertices.
        Assert.Equal(5, pts.Count)
        Assert.True(LongestSide(pts) <= 3)
    End Sub

    <Fact>
    Public Sub DensifyByAngleToolAsksForItsOwnTolerancesAndSavesThem()
        ' With DenAParEach set, the drag asks for its tolerances through the queued
        ' DualInputDialog. A first tolerance of 2.5 splits the 10-unit line into four sides and is
        ' saved.
        SettingsAccessor.Settings.DenAParEach = True
        Dim layer = EditLayer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,10 0)")
        Dialogs.Answer(Of DualInputDialog)(Sub(f)
                                               f.FirstTextBox.Text = "2.5"
                                               f.SecondTextBox.Text = "0.1"
                                               f.OkButton.PerformClick()
                                           End Sub)
        s.Drag(s.CreateCommand(Of EvdaTo.ValsaDexByAngle)(), {{-1.0, -1.0}, {11.0, 1.0}})
        Assert.Equal(5, Vertices(layer).Count)
        Assert.Equal(2.5, SettingsAccessor.Settings.DenATol1)
    End Sub

    <Fact>
    Public Sub DensifyCommandBreaksTheSidesOfTheSelectedPolygon()
        Dim layer = Selected(esriGeometryType.esriGeometryPolygon, Square)
        Dialogs.Answer(Of DualInputDialog)(Sub(f)
                                               f.FirstTextBox.Text = "5"
                                               f.SecondTextBox.Text = "0"
                                               f.OkButton.PerformClick()
                                           End Sub)
        s.CreateCommand(Of EvdaTo.ValsaDexCommand)().OnClick()
        Dim pts = Vertices(layer)
        ' A distance of 5 halves each 10-unit side. That gives eight sides and nine points,
        ' including the closing repeat.
        Assert.Equal(9, pts.Count)
        Assert.True(Has(pts, 0, 5) AndAlso LongestSide(pts) <= 5)
    End Sub

    <Fact>
    Public Sub GeneralizeToolDropsTheVerticesWithinTheToleranceInTheBox()
        SettingsAccessor.Settings.GenParEach = False
        SettingsAccessor.Settings.GenTol = 1
        Dim layer = EditLayer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,5 0.5,10 0,15 3,20 0)")
        s.Drag(s.CreateCommand(Of EvdaTo.ETGeneralize)(), {{-1.0, -1.0}, {21.0, 4.0}})
        Dim pts = Vertices(layer)
        ' With a 1-unit tolerance, (15, 3) lies 3 from the chord (0, 0)–(20, 0), so it is kept.
        ' (10, 0) lies about 1.96 from (0, 0)–(15, 3), so it is kept too. (5, 0.5) lies only 0.5
        ' from (0, 0)–(10, 0), so it goes, leaving four points.
        Assert.Equal(4, pts.Count)
        Assert.False(Has(pts, 5, 0.5))
    End Sub

    <Fact>
    Public Sub GeneralizeCommandGeneralizesTheSelectionWithTheTypedTolerance()
        Dim layer = Selected(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,5 0.5,10 0,15 3,20 0)")
        Dialogs.Answer(Of NumericInputForm)(Sub(f)
                                                f.ValueTextBox.Text = "4"
                                                f.OkButton.PerformClick()
                                            End Sub)
        s.CreateCommand(Of EvdaTo.ETGeneralizeCommand)().OnClick()
        ' With a tolerance of 4, even (15, 3) falls within the chord (0, 0)–(20, 0), so only the
        ' two ends remain.
        Assert.Equal(2, Vertices(layer).Count)
        Assert.Equal(4.0, SettingsAccessor.Settings.GenTol)
    End Sub

    <Fact>
    Public Sub RemoveRedundantToolDropsTheVerticesOnStraightRunsInTheBox()
        Dim layer = EditLayer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,5 0,10 0,10 10)", "LINESTRING(20 0,20 5,20 10)")
        s.Drag(s.CreateCommand(Of EvdaTo.ETRemoveRedundant)(), {{-1.0, -1.0}, {21.0, 11.0}})
        ' (5, 0) lies on the straight run from (0, 0) to (10, 0), and (20, 5) lies on the straight
        ' run from (20, 0) to (20, 10). Both go, while the corner (10, 0) stays.
        Assert.Equal(3, Vertices(layer, 0).Count)
        Assert.Equal(2, Vertices(layer, 1).Count)
        ' A box over one line works too: the gate is the snapping tolerance, not a count.
        Dim oneLine = EditLayer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,5 0,10 0)")
        s.Drag(s.CreateCommand(Of EvdaTo.ETRemoveRedundant)(), {{-1.0, -1.0}, {11.0, 1.0}})
        Assert.Equal(2, Vertices(oneLine, 0).Count)
    End Sub

    <Fact>
    Public Sub MistakesTheCommandsCheckShowTheirMessageAndChangeNothing()
        Dim layer = EditLayer(esriGeometryType.esriGeometryPolyline, Line3)
        ' Without a selection, the command raises message 13671.
        s.CreateCommand(Of EvdaTo.ETSmoothBezierCommand)().OnClick()
        Assert.Contains(ResourceStrings.GetString(13671), Dialogs.Messages)

        s.Select(DirectCast(layer, FeatureLayer), s.Features(layer)(0).OID)
        Dialogs.Answer(Of NumericInputForm)(Sub(f)
                                                f.ValueTextBox.Text = "0"
                                                f.OkButton.PerformClick()
                                            End Sub)
        s.CreateCommand(Of EvdaTo.ETGeneralizeCommand)().OnClick()
        ' A tolerance of 0 is refused with message 12453.
        Assert.Contains(ResourceStrings.GetString(12453), Dialogs.Messages)

        SettingsAccessor.Settings.DenAParEach = True
        Dialogs.Answer(Of DualInputDialog)(Sub(f)
                                               f.FirstTextBox.Text = "0"
                                               f.SecondTextBox.Text = "0.1"
                                               f.OkButton.PerformClick()
                                           End Sub)
        ' The log is cleared first, so the message found next comes from the drag itself, and
        ' Line3 keeps all three vertices.
        Dialogs.Messages.Clear()
        s.Drag(s.CreateCommand(Of EvdaTo.ValsaDexByAngle)(), {{-5.0, -5.0}, {25.0, 15.0}})
        Assert.Contains(ResourceStrings.GetString(12453), Dialogs.Messages)
        Assert.Equal(3, Vertices(layer).Count)
    End Sub

    ' The engine on every feature of a layer, as the tools hand it their cursor.
    Private Function Engine(ByVal layer As IFeatureLayer, ByVal run As Func(Of GenFunRuntime.TGTEGenFunRun, IFeatureCursor, InvalidArea, Boolean)) As Boolean
        ' Each call gets a new runner and a new InvalidArea. Search(Nothing, False) gives a cursor
        ' over every feature of the layer.
        Return run(New GenFunRuntime.TGTEGenFunRun(), layer.FeatureClass.Search(Nothing, False), New InvalidArea())
    End Function

    <Fact>
    Public Sub SmoothingTakesTheMethodFromWhatItsCallerPasses()
        Dim zigzag = "LINESTRING(0 0,10 10,20 0,30 10)"
        Dim results As New Dictionary(Of String, List(Of IPoint))
        ' Ids from the resource table and plain method names are mixed, and "#1" names no method.
        ' Each pass gets its own layer, named from the current count of results.
        For Each m In {ResourceStrings.GetString(14816), ResourceStrings.GetString(15071), "nortenix_Es_BSmooth", ResourceStrings.GetString(15297), "Tspline", "#1"}
            Dim layer = s.AddLayer("Line" & results.Count, esriGeometryType.esriGeometryPolyline, {zigzag})
            Dim ok = Engine(layer, Function(e, c, a) e.ET_SmoothRun(layer.FeatureClass, c, m, 4, 4, 1, a, Nothing, s.Application))
            ' Only "#1" is expected to fail, and its line keeps all four vertices.
            Assert.Equal(m <> "#1", ok)
            results(m) = Vertices(layer)
            AssertEnds(results(m), 0, 0, 30, 10)
        Next
        ' A failed run leaves the four-vertex zigzag exactly as it was.
        Assert.Equal(4, results("#1").Count)
        ' The tools' ids and the commands' own names choose the same method.
        Assert.Equal(results("#15071").Select(Function(p) p.X), results("nortenix_Es_BSmooth").Select(Function(p) p.X))
        Assert.Equal(results("#15297").Select(Function(p) p.Y), results("Tspline").Select(Function(p) p.Y))
        ' Only the T-spline passes through the corners; the Bezier and the B-spline cut them.
        Assert.True(Has(results("Tspline"), 10, 10) AndAlso Has(results("Tspline"), 20, 0))
        Assert.False(Has(results("#14816"), 10, 10) OrElse Has(results("#15071"), 10, 10))
        Assert.NotEqual(results("#14816").Select(Function(p) p.Y), results("#15071").Select(Function(p) p.Y))
    End Sub

    <Fact>
    Public Sub GeneralizeAndRemoveRedundantLeaveNoDroppedVertexFartherThanTheTolerance()
        ' A slow arc bending 0.0225 from the chord of its ends; a line whose second and third
        ' vertices each lie 0.0009 from a chord of their neighbours, inside the 0.001 XY tolerance,
        ' but not both from one chord.
        Dim arc = "LINESTRING(" & String.Join(",", Enumerable.Range(0, 11).Select(Function(i) $"{i} {0.0009 * i * (10 - i)}")) & ")"
        Dim bend = "LINESTRING(0 0,1 0.0009,2 0,4 -0.0018,10 -0.0018)"
        Dim generalized = s.AddLayer("Generalized", esriGeometryType.esriGeometryPolyline, {arc})
        Assert.True(Engine(generalized, Function(e, c, a) e.ET_Generalize(c, 0.01, Nothing, Nothing, 1, a, s.Application)))
        Dim cleaned = s.AddLayer("Cleaned", esriGeometryType.esriGeometryPolyline, {bend})
        Dim sr = CType(cleaned.FeatureClass, IGeoDataset).SpatialReference
        ' Passing Nothing as the box acts on the whole line, with the layer's own spatial
        ' reference supplying the XY tolerance.
        Assert.True(Engine(cleaned, Function(e, c, a) e.ET_RemoveRedundantNodes(cleaned.FeatureClass, c, sr, Nothing, 2, a, s.Application)))
        For Each result In {(generalized, arc, 0.01), (cleaned, bend, 0.001)}
            Dim original = CType(ArcMapHost.HostSession.Shape(result.Item2, esriGeometryType.esriGeometryPolyline), IPointCollection)
            Dim near = CType(s.Features(result.Item1)(0).Shape, IProximityOperator)
            ' Each result must drop at least one vertex but keep three or more. Every original
            ' vertex must lie within its tolerance, plus 0.0000001 for rounding, of the new shape.
            Assert.InRange(Vertices(result.Item1).Count, 3, original.PointCount - 1)
            Assert.True(Enumerable.Range(0, original.PointCount).All(Function(k) near.ReturnDistance(original.Point(k)) <= result.Item3 + 0.0000001))
        Next
    End Sub

    <Fact>
    Public Sub RedundantVerticesGoFromRingsAndRepeatsButNotOutsideTheBox()
        ' The ring starts at (0, 5), mid-way along its left side, so that start is the vertex
        ' expected to go.
        Dim layer = s.AddLayer("Mixed", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 5,0 10,10 10,10 0,0 0,0 5))"})
        Dim lines = s.AddLayer("Lines", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,0 0,5 0,10 0,15 0,20 0,20 10)"})
        Dim box = New EnvelopeClass()
        box.PutCoords(-1, -1, 12, 11)
        For Each l In {layer, lines}
            Dim target = l
            Assert.True(Engine(target, Function(e, c, a) e.ET_RemoveRedundantNodes(target.FeatureClass, c, CType(target.FeatureClass, IGeoDataset).SpatialReference, box, 2, a, s.Application)))
        Next
        Dim ring = Vertices(layer)
        ' Four corners plus the closing repeat make five points, and the ring stays closed.
        Assert.Equal(5, ring.Count)
        Assert.False(Has(ring, 0, 5))
        AssertEnds(ring, ring(0).X, ring(0).Y, ring(0).X, ring(0).Y)
        ' Inside the box the repeat and the straight run go; 15 0 and 20 0 lie outside it.
        Dim line = Vertices(lines)
        Assert.Equal(4, line.Count)
        Assert.True(Has(line, 15, 0) AndAlso Has(line, 20, 0) AndAlso Not Has(line, 10, 0))
    End Sub

    <Fact>
    Public Sub DensifyRefusesAModeNoCallerPasses()
        Dim layer = s.AddLayer("Lines", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,10 0)"})
        ' The "#1" mode is refused with False, and the two-point line is left as it was.
        Assert.False(Engine(layer, Function(e, c, a) e.ET_Densify(c, "#1", 1, 0, Nothing, Nothing, 1, a, s.Application)))
        Assert.Equal(2, Vertices(layer).Count)
    End Sub
End Class
