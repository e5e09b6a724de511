Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports NG = NetTopologySuite.Geometries
Imports Support

''' <summary>
''' Offsets, chamfers and fillets, extending, flipping, squaring, merging, moving, copying and
''' deleting shapes, each driven through its tool or command as the host joins it.
''' </summary>
Public Class ShapesTests

    ''' <summary>Puts back the settings a test sets.</summary>
    Private NotInheritable Class KeptSettings
        Implements IDisposable
        Private ReadOnly m_dist, m_chamfer, m_fillet, m_angle As Double
        Private ReadOnly m_copies As Short
        Private ReadOnly m_each As Boolean
        ''' <summary>
        ''' Captures the six settings the tests change. Dispose writes them back into the settings
        ''' object at the end of each Using block.
        ''' </summary>
        Public Sub New()
            With SettingsAccessor.Settings
                m_dist = .OffDist : m_copies = .OffCopies : m_chamfer = .Chamfer : m_fillet = .Fillet : m_angle = .AngleTolerance : m_each = .OffParEach
            End With
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            With SettingsAccessor.Settings
                .OffDist = m_dist : .OffCopies = m_copies : .Chamfer = m_chamfer : .Fillet = m_fillet : .AngleTolerance = m_angle : .OffParEach = m_each
            End With
        End Sub
    End Class

    ''' <summary>
    ''' Each call builds a new session and fills one edited layer, returned through layer. NAME is
    ''' "a", "b", "c" by position, because ChrW(97 + i) gives "a" for i = 0.
    ''' </summary>
    Private Shared Function Editing(ByRef layer As FeatureLayer, ByVal kind As esriGeometryType, ParamArray wkts As String()) As ArcMapHost.HostSession
        Dialogs.Reset()
        Dim s As New ArcMapHost.HostSession()
        layer = s.AddLayer("Shapes", kind, wkts, {"NAME"}, wkts.Select(Function(w, i) New Object() {ChrW(97 + i).ToString()}))
        s.StartEditing(layer)
        Return s
    End Function

    ''' <summary>
    ''' Clicking the new command makes it the active tool before the test drives it.
    ''' </summary>
    Private Shared Function Tool(Of T As ESRI.ArcGIS.ADF.BaseClasses.BaseCommand)(ByVal s As ArcMapHost.HostSession) As T
        Dim c = s.CreateCommand(Of T)()
        c.OnClick()
        Return c
    End Function

    ''' <summary>
    ''' Converts to a NetTopologySuite geometry, so WKT, areas and distances can be checked with
    ''' that library.
    ''' </summary>
    Private Shared Function Shape(ByVal f As IFeature) As NG.Geometry
        Return GeometryBase.NtsOf(f.Shape)
    End Function

    ''' <summary>
    ''' Returns the shapes as WKT, in feature order.
    ''' </summary>
    Private Shared Function Wkts(ByVal s As ArcMapHost.HostSession, ByVal layer As FeatureLayer) As List(Of String)
        Return s.Features(layer).Select(Function(f) Shape(f).ToText()).ToList()
    End Function

    <Fact>
    Public Sub OffsetToolsCopyTheLineOnTheReleaseSideOrBothSides()
        Using New KeptSettings()
            Dim layer As FeatureLayer = Nothing
            ' The horizontal line is the target of the first two drags. The short vertical line is
            ' the target of the third.
            Dim s = Editing(layer, esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,10 0)", "LINESTRING(0 -10,0 -9)")
            SettingsAccessor.Settings.OffDist = 2
            SettingsAccessor.Settings.OffCopies = 3

            ' Released at (5 3), above the line, one copy is made at y 2. It becomes the third
            ' feature and carries NAME a.
            s.Drag(Tool(Of EvdaTo.ETOffsetSingle)(s), {{5, -1}, {5, 3}})
            Dim all = s.Features(layer)
            Assert.Equal(3, all.Count)
            Assert.Equal("LINESTRING (0 2, 10 2)", Shape(all(2)).ToText())
            Assert.Equal("a", all(2).Value(all(2).Fields.FindField("NAME")))

            ' Released at (5 -3), below the line, three copies are made at y -2, -4 and -6.
            s.Drag(Tool(Of EvdaTo.ETOffsetMulti)(s), {{5, 1}, {5, -3}})
            Assert.Equal({"LINESTRING (0 -2, 10 -2)", "LINESTRING (0 -4, 10 -4)", "LINESTRING (0 -6, 10 -6)"}, Wkts(s, layer).Skip(3))

            ' The vertical line at x 0 is copied to both sides, at x 2 and x -2. The count is 2 +
            ' 1 + 3 + 2 = 8.
            s.Drag(Tool(Of EvdaTo.ETOffsetDouble)(s), {{-1, -9.5}, {1, -9.2}})
            Assert.Equal({"LINESTRING (2 -10, 2 -9)", "LINESTRING (-2 -10, -2 -9)"}, Wkts(s, layer).Skip(6))
            Assert.Equal(8, s.Features(layer).Count)
        End Using
    End Sub

    <Fact>
    Public Sub OffsetMultiAsksForTheDistanceAndThenTheCountOnOneDrag()
        Using New KeptSettings()
            Dim layer As FeatureLayer = Nothing
            Dim s = Editing(layer, esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,10 0)")
            ' With these settings the drag itself asks for values.
            SettingsAccessor.Settings.OffParEach = True
            SettingsAccessor.Settings.OffCopies = 0
            ' Both answers are queued before the drag and taken in order: distance 2, then count
            ' 2, giving copies at y -2 and -4.
            For Each sValue In {"2", "2"}
                Dialogs.Answer(Of NumericInputForm)(Sub(f)
                                                        f.ValueTextBox.Text = sValue
                                                        f.OkButton.PerformClick()
                                                    End Sub)
            Next
            s.Drag(Tool(Of EvdaTo.ETOffsetMulti)(s), {{5, 1}, {5, -3}})
            Assert.Empty(Dialogs.Messages)
            Assert.Equal({"LINESTRING (0 -2, 10 -2)", "LINESTRING (0 -4, 10 -4)"}, Wkts(s, layer).Skip(1))
        End Using
    End Sub

    <Fact>
    Public Sub OffsetJoinsOuterCornersAsTheSettingSays()
        Dim runner As New GenFunRuntime.TGTEGenFunRun()
        ' (11 -1) lies outside the bend at (10 0), on the side where the offset corner must be
        ' joined.
        Dim side As New ESRI.ArcGIS.Geometry.Point() With {.X = 11, .Y = -1}
        Dim made As New List(Of NG.Geometry)
        ' Each join value gets a fresh session, so the offset copy is always the layer's second
        ' feature.
        For Each join As Short In {2, 4, 8}
            Dim layer As FeatureLayer = Nothing
            Dim s = Editing(layer, esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,10 0,10 10)")
            Assert.True(runner.ET_OffsetPolyline(layer.FeatureClass, layer.FeatureClass.Search(Nothing, False), side, join, 1, True, New InvalidArea(), Nothing, Nothing))
            made.Add(Shape(s.Features(layer)(1)))
        Next
        ' The first join gives a sharp corner at (11 -1). The second gives four points, one more
        ' than that. The third gives more than four. Every result keeps distance 1 from (5 0).
        Assert.Equal("LINESTRING (0 -1, 11 -1, 11 10)", made(0).ToText())
        Assert.Equal(4, made(1).NumPoints)
        Assert.True(made(2).NumPoints > 4)
        Assert.All(made, Sub(g) Assert.Equal(1, g.Distance(New NG.Point(5, 0)), 6))
    End Sub

    <Fact>
    Public Sub ChamferAndFilletToolsCutOneCornerOrEvery()
        Using New KeptSettings()
            Dim layer As FeatureLayer = Nothing
            ' Three 10 by 10 squares: the first is used for chamfers, the second and third for
            ' fillets.
            Dim s = Editing(layer, esriGeometryType.esriGeometryPolygon, "POLYGON((0 0,0 10,10 10,10 0,0 0))", "POLYGON((20 0,20 10,30 10,30 0,20 0))", "POLYGON((40 0,40 10,50 10,50 0,40 0))")
            SettingsAccessor.Settings.Chamfer = 2
            SettingsAccessor.Settings.Fillet = 2

            ' The click at (9.9 9.9) is near the corner (10 10). A cut of 2 removes a triangle of
            ' area 2 × 2 / 2 = 2, leaving area 98. The corner becomes (10 8) and (8 10), giving
            ' six coordinates.
            s.Click(Tool(Of EvdaTo.ETChamferSingle)(s), 9.9, 9.9)
            Dim first = Shape(s.Features(layer)(0))
            Assert.Equal(98, first.Area, 6)
            Assert.Equal(6, first.NumPoints)
            Assert.True(first.Covers(New NG.Point(10, 8)) And first.Covers(New NG.Point(8, 10)))
            ' Chamfering all corners of the same square takes 2 from each of the other three: 98 -
            ' 6 = 92.
            s.Click(Tool(Of EvdaTo.ETChamferAll)(s), 5, 5)
            Assert.Equal(92, Shape(s.Features(layer)(0)).Area, 6)

            ' A fillet of radius 2 removes a 2 by 2 square less a quarter disc of area π, so 4 - π
            ' ≈ 0.86 per corner.
            Dim corner = 4 - Math.PI
            ' Near (20 0) the arc is centred on (22 2), so the boundary stays 2 from that point.
            s.Click(Tool(Of EvdaTo.ETFilletSingle)(s), 20.1, 0.1)
            Assert.Equal(100 - corner, Shape(s.Features(layer)(1)).Area, 2)
            Assert.Equal(2, Shape(s.Features(layer)(1)).Boundary.Distance(New NG.Point(22, 2)), 2)
            s.Click(Tool(Of EvdaTo.ETFilletAll)(s), 45, 5)
            ' Filleting every corner of the third square leaves 100 - 4 × 0.86 ≈ 96.57.
            Assert.Equal(100 - 4 * corner, Shape(s.Features(layer)(2)).Area, 1)
            Assert.Equal(3, s.Features(layer).Count)
        End Using
    End Sub

    <Fact>
    Public Sub CornersAreCutWhereTheSidesHoldTheCut()
        Dim layer As FeatureLayer = Nothing
        ' The segments are 10, 3 and 10 long. The middle side of 3 is shared by the corners at (10
        ' 0) and (10 3).
        Dim s = Editing(layer, esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,10 0,10 3,20 3)")
        Dim runner As New GenFunRuntime.TGTEGenFunRun()
        Dim f = s.Features(layer)(0)
        ' The sides of 3 are shared by two corners, so a cut of 2 passes half of them: nothing is cut.
        Assert.False(runner.ET_ChamferAllRun(Nothing, layer.FeatureClass, f, New InvalidArea(), 2, False, s.Application))
        ' One corner alone may use the whole side; the ends of a line are no corners.
        Dim near As New ESRI.ArcGIS.Geometry.Point() With {.X = 0, .Y = 0}
        ' The point (0 0) is the line's start, not a corner. The corner cut is (10 0), moved to (8
        ' 0) and (10 2).
        Assert.True(runner.ET_ChamferSingleRun(Nothing, layer.FeatureClass, f, near, New InvalidArea(), 2, False, s.Application))
        Assert.Equal("LINESTRING (0 0, 8 0, 10 2, 10 3, 20 3)", Shape(s.Features(layer)(0)).ToText())
    End Sub

    <Fact>
    Public Sub ExtendToolRunsTheLineOnToWhereItFirstMeetsAnother()
        Dim layer As FeatureLayer = Nothing
        ' Line a runs from (0 0) to (5 0). Lines b and c are verticals at x 10 and x 14.
        Dim s = Editing(layer, esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,5 0)", "LINESTRING(10 -5,10 5)", "LINESTRING(14 -5,14 5)")
        ' Dragged from near a's end toward (13 1), a runs on to x 10, the first line it meets.
        s.Drag(Tool(Of EvdaTo.ETExtendPolyline)(s), {{4, 0}, {13, 1}})
        Assert.Equal("LINESTRING (0 0, 10 0)", Wkts(s, layer)(0))

        ' Where it already meets a line at its end it goes on to the next; meeting none, it stays.
        Dim runner As New GenFunRuntime.TGTEGenFunRun()
        ' a now ends on the line at x 10, so extending from (13 1) carries it on to x 14.
        Dim pEnd As New ESRI.ArcGIS.Geometry.Point() With {.X = 13, .Y = 1}
        Dim cursor = layer.FeatureClass.Search(New QueryFilter() With {.WhereClause = "NAME = 'a'"}, False)
        Assert.True(runner.ET_ExtendPolyline2(cursor, layer, Nothing, pEnd, pEnd, Nothing, 0.000001, New InvalidArea(), True, True, s.Application))
        ' c runs upward toward (14 9) and meets no line, so the call returns False and c is
        ' unchanged.
        pEnd.PutCoords(14, 9)
        cursor = layer.FeatureClass.Search(New QueryFilter() With {.WhereClause = "NAME = 'c'"}, False)
        Assert.False(runner.ET_ExtendPolyline2(cursor, layer, Nothing, pEnd, pEnd, Nothing, 0.000001, New InvalidArea(), True, True, s.Application))
        Assert.Equal({"LINESTRING (0 0, 14 0)", "LINESTRING (10 -5, 10 5)", "LINESTRING (14 -5, 14 5)"}, Wkts(s, layer))
    End Sub

    <Fact>
    Public Sub FlipToolAndCommandReverseLinesAndRings()
        Dim layer As FeatureLayer = Nothing
        Dim s = Editing(layer, esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,10 0)", "LINESTRING(0 5,10 5)")
        ' The box from (-1 -1) to (11 1) meets only the first line, which is reversed.
        s.Drag(Tool(Of EvdaTo.ETFlip)(s), {{-1, -1}, {11, 1}})
        Assert.Equal({"LINESTRING (10 0, 0 0)", "LINESTRING (0 5, 10 5)"}, Wkts(s, layer))

        ' The command flips only the selected second line; the first stays reversed.
        s.Select(layer, s.Features(layer)(1).OID)
        Dim command = s.CreateCommand(Of EvdaTo.ETFlipCommand)()
        command.OnClick()
        Assert.Equal({"LINESTRING (10 0, 0 0)", "LINESTRING (10 5, 0 5)"}, Wkts(s, layer))

        ' This ring goes up, right and down, which is clockwise (signed area -200). After the flip
        ' it is counter-clockwise.
        Dim polygons = s.AddLayer("Rings", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0,0 10,10 10,10 0,0 0))"})
        Assert.True(New GenFunRuntime.TGTEGenFunRun().ET_Flip(polygons.FeatureClass.Search(Nothing, False), 1, New InvalidArea(), s.Application))
        Assert.True(NetTopologySuite.Algorithm.Orientation.IsCCW(Shape(s.Features(polygons)(0)).Coordinates))
    End Sub

    <Fact>
    Public Sub SquareToolMakesNearRightCornersRight()
        Using New KeptSettings()
            Dim layer As FeatureLayer = Nothing
            ' The first polygon's corners are a little off square. The triangle's corners are far
            ' from right angles. The tolerance is 10 degrees.
            Dim s = Editing(layer, esriGeometryType.esriGeometryPolygon, "POLYGON((0 0,0.3 10,10 10.2,9.8 0.1,0 0))", "POLYGON((20 0,25 9,30 0,20 0))")
            SettingsAccessor.Settings.AngleTolerance = 10
            s.Click(Tool(Of EvdaTo.ETSquarePgCorners)(s), 5, 5)
            Dim c = Shape(s.Features(layer)(0)).Coordinates
            Dim old = New NetTopologySuite.IO.WKTReader().Read("POLYGON((0 0,0.3 10,10 10.2,9.8 0.1,0 0))").Coordinates
            ' At each corner, the dot product of the incoming and outgoing edges is 0, which makes
            ' the angle right, and the vertex moved less than 0.3. For corner 4, coordinate 4 is
            ' the closing repeat of 0, so the next vertex is 1.
            For k = 1 To 4
                Dim a = c(k - 1), b = c(k), n = c(If(k = 4, 1, k + 1))
                Assert.Equal(0, (b.X - a.X) * (n.X - b.X) + (b.Y - a.Y) * (n.Y - b.Y), 6)
                Assert.True(b.Distance(old(k)) < 0.3)
            Next

            ' No corner of the triangle is near a right one: it stays.
            s.Click(Tool(Of EvdaTo.ETSquarePgCorners)(s), 25, 3)
            Assert.Equal("POLYGON ((20 0, 25 9, 30 0, 20 0))", Wkts(s, layer)(1))

            ' A tolerance of 0 typed at the S key, which every click would refuse, gives way to 15.
            Dialogs.Answer(Of NumericInputForm)(Sub(f)
                                                    f.ValueTextBox.Text = "0"
                                                    f.OkButton.PerformClick()
                                                End Sub)
            Tool(Of EvdaTo.ETSquarePgCorners)(s).OnKeyUp(Asc("S"), 0)
            Assert.Equal(15.0, SettingsAccessor.Settings.AngleTolerance)
        End Using
    End Sub

    <Fact>
    Public Sub MergeToolJoinsTheTwoPolygonsTheLineMeets()
        Dim layer As FeatureLayer = Nothing
        ' Squares a and b share the edge at x 10. c stands apart.
        Dim s = Editing(layer, esriGeometryType.esriGeometryPolygon, "POLYGON((0 0,0 10,10 10,10 0,0 0))", "POLYGON((10 0,10 10,20 10,20 0,10 0))", "POLYGON((30 0,30 10,40 10,40 0,30 0))")
        Dim keep = s.Features(layer)(0).OID
        ' A line that starts outside every polygon merges nothing and leaves no undo step.
        Dim sBefore = s.Editor.LastOperation
        s.Drag(Tool(Of EvdaTo.ETMergePolygons)(s), {{-5, 5}, {15, 5}})
        Assert.Equal(sBefore, s.Editor.LastOperation)
        ' The line runs from inside a to inside b, so the two are merged. The result keeps a's OID
        ' and NAME and covers x 0 to 20.
        s.Drag(Tool(Of EvdaTo.ETMergePolygons)(s), {{5, 5}, {15, 5}})
        Dim all = s.Features(layer)
        Assert.Equal(2, all.Count)
        Assert.Equal(keep, all(0).OID)
        Assert.Equal("a", all(0).Value(all(0).Fields.FindField("NAME")))
        Assert.True(Shape(all(0)).EqualsTopologically(New NetTopologySuite.IO.WKTReader().Read("POLYGON((0 0,0 10,20 10,20 0,0 0))")))
    End Sub

    <Fact>
    Public Sub MoveAndCopyToolsShiftTheSelectionByTheSnappedDrag()
        Dim layer As FeatureLayer = Nothing
        Dim s = Editing(layer, esriGeometryType.esriGeometryPolygon, "POLYGON((0 0,0 10,10 10,10 0,0 0))", "POLYGON((10 0,10 10,20 10,20 0,10 0))")
        Dim move = Tool(Of EvdaTo.ETMoveShapes)(s)
        Dim copy = Tool(Of EvdaTo.ETCopyShapes)(s)
        ' Both tools are disabled until a is selected.
        Assert.False(move.Enabled Or copy.Enabled)
        s.Select(layer, s.Features(layer)(0).OID)
        Assert.True(move.Enabled And copy.Enabled)

        ' The copy drag ends at (19.9 0.1) but moves the shape by exactly 10, so the drag is
        ' snapped. The copy of a becomes the third feature, with NAME a.
        s.MouseMove(copy, 10.1, 0.1)
        s.Drag(copy, {{10.1, 0.1}, {19.9, 0.1}})
        ' The move passes through (0.3 5) and ends near (0 10). a is shifted up by 10 to y 10 to
        ' 20.
        s.MouseMove(move, 0.1, 0.1)
        s.Drag(move, {{0.1, 0.1}, {0.3, 5}, {0.1, 9.9}})
        Dim all = s.Features(layer)
        Assert.Equal(3, all.Count)
        Assert.Equal("POLYGON ((0 10, 0 20, 10 20, 10 10, 0 10))", Shape(all(0)).ToText())
        Assert.Equal("POLYGON ((10 0, 10 10, 20 10, 20 0, 10 0))", Shape(all(2)).ToText())
        Assert.Equal("a", all(2).Value(all(2).Fields.FindField("NAME")))
    End Sub

    <Fact>
    Public Sub SharedNodeMovesInEveryLineOrPolygonListed()
        Dim lines As FeatureLayer = Nothing
        ' All three lines meet at (5 5): the first two start there and the third ends there.
        Dim s = Editing(lines, esriGeometryType.esriGeometryPolyline, "LINESTRING(5 5,0 0)", "LINESTRING(5 5,10 0)", "LINESTRING(0 10,5 5)")
        Dim runner As New GenFunRuntime.TGTEGenFunRun()
        Dim oids = s.Features(lines).Select(Function(f) f.OID).ToList()
        Dim node As New ESRI.ArcGIS.Geometry.Point() With {.X = 6, .Y = 4}
        ' Only the first and third lines are listed, each with its own resource string. The second
        ' line keeps (5 5).
        Dim list As New Dictionary(Of Integer, String) From {{oids(0), ResourceStrings.GetString(44438)}, {oids(2), ResourceStrings.GetString(44441)}}
        Assert.True(runner.ET_UpdateShared(lines.FeatureClass, node, list, s.Application))
        Assert.Equal({"LINESTRING (6 4, 0 0)", "LINESTRING (5 5, 10 0)", "LINESTRING (0 10, 6 4)"}, Wkts(s, lines))

        ' Both triangles share the vertex (5 5).
        Dim polygons = s.AddLayer("Parcels", esriGeometryType.esriGeometryPolygon, {"POLYGON((5 5,0 10,10 10,5 5))", "POLYGON((0 0,5 5,10 0,0 0))"})
        oids = s.Features(polygons).Select(Function(f) f.OID).ToList()
        Dim sep = ResourceStrings.GetString(12401)
        ' Each entry joins two numbers with the separator string.
        list = New Dictionary(Of Integer, String) From {{oids(0), "0" & sep & "0"}, {oids(1), "0" & sep & "1"}}
        Assert.True(runner.ET_UpdateSharedPolygon(polygons.FeatureClass, node, list, s.Application))
        For Each f In s.Features(polygons)
            Assert.Contains(New NG.Coordinate(6, 4), Shape(f).Coordinates)
            Assert.DoesNotContain(New NG.Coordinate(5, 5), Shape(f).Coordinates)
        Next
    End Sub

    <Fact>
    Public Sub QuickDeleteToolDeletesWhatTheBoxMeetsWithEitherButton()
        Dim layer As FeatureLayer = Nothing
        Dim s = Editing(layer, esriGeometryType.esriGeometryPolygon, "POLYGON((0 0,0 10,10 10,10 0,0 0))", "POLYGON((20 0,20 10,30 10,30 0,20 0))", "POLYGON((40 0,40 10,50 10,50 0,40 0))")
        Dim eraser = Tool(Of EvdaTo.ETQuickDelete)(s)
        ' The left-button box lies inside a and the right-button box lies inside b. Both are
        ' deleted and only c remains.
        s.Drag(eraser, {{1, 1}, {9, 9}})
        s.Drag(eraser, {{21, 1}, {29, 9}}, button:=2)
        Assert.Equal({"POLYGON ((40 0, 40 10, 50 10, 50 0, 40 0))"}, Wkts(s, layer))
        Assert.Equal(ResourceStrings.GetString(47142), s.Editor.LastOperation)
    End Sub

    <Fact>
    Public Sub MistakesTheToolsCheckShowTheirMessageAndChangeNothing()
        Using New KeptSettings()
            Dim layer As FeatureLayer = Nothing
            Dim s = Editing(layer, esriGeometryType.esriGeometryPolygon, "POLYGON((0 0,0 10,10 10,10 0,0 0))", "POLYGON((20 0,20 10,30 10,30 0,20 0))")
            Dim before = Wkts(s, layer)
            ' The steps are: a chamfer of 0, a tolerance of 50, a merge line inside a alone, an
            ' offset on a polygon layer, and a flip with nothing selected. Each posts its message
            ' in this order, and no shape changes.
            SettingsAccessor.Settings.Chamfer = 0
            SettingsAccessor.Settings.AngleTolerance = 50
            s.Click(Tool(Of EvdaTo.ETChamferAll)(s), 5, 5)
            s.Click(Tool(Of EvdaTo.ETSquarePgCorners)(s), 5, 5)
            s.Drag(Tool(Of EvdaTo.ETMergePolygons)(s), {{2, 5}, {8, 5}})
            s.Drag(Tool(Of EvdaTo.ETOffsetSingle)(s), {{12, 5}, {18, 5}})
            s.CreateCommand(Of EvdaTo.ETFlipCommand)().OnClick()
            Assert.Equal({ResourceStrings.GetString(57131), ImageResources.strNullAngle, ResourceStrings.GetString(43770),
                          ResourceStrings.GetString(41277), ResourceStrings.GetString(13671)}, Dialogs.Messages)
            Assert.Equal(before, Wkts(s, layer))
        End Using
    End Sub
End Class
