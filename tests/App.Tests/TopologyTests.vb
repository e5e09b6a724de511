Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' The cleaning and topology jobs, each through its command or tool as the host joins it (OnCreate
''' with the session's application, then OnClick, keys and drags), on small maps made from WKT.
''' </summary>
Public Class TopologyTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh session and map.
    ''' </summary>
    Private ReadOnly s As New ArcMapHost.HostSession()

    Public Sub New()
        ' Reset before each test so the Dialogs.Messages assertions count only this test's
        ' messages and use only its queued answers.
        Dialogs.Reset()
    End Sub

    ''' <summary>
    ''' Names each layer after its geometry type and gives feature i the NAME "n" &amp; i. The tests
    ''' read that field back by index 2 to see which inputs survive a job.
    ''' </summary>
    Private Function Layer(ByVal kind As esriGeometryType, ParamArray wkts As String()) As FeatureLayer
        Return s.AddLayer(kind.ToString(), kind, wkts, {"NAME"}, wkts.Select(Function(w, i) New Object() {"n" & i}))
    End Function

    Private Function Lengths(ByVal pLayer As IFeatureLayer) As Double()
        ' Lengths are rounded to 6 places and sorted, so the order in which split pieces are
        ' stored does not matter.
        Return s.Features(pLayer).Select(Function(f) Math.Round(CType(f.Shape, ICurve).Length, 6)).OrderBy(Function(d) d).ToArray()
    End Function

    Private Function Areas(ByVal pLayer As IFeatureLayer) As Double()
        ' Areas are not sorted, so these assertions also check which feature keeps which area.
        Return s.Features(pLayer).Select(Function(f) Math.Round(CType(f.Shape, IArea).Area, 6)).ToArray()
    End Function

    ''' <summary>
    ''' OnClick first makes the tool active, then the drag from (x1, y1) to (x2, y2) gives the box
    ''' the tool works in.
    ''' </summary>
    Private Sub DragOver(ByVal tool As ESRI.ArcGIS.ADF.BaseClasses.BaseTool, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        tool.OnClick()
        s.Drag(tool, {{x1, y1}, {x2, y2}})
    End Sub

    <Fact>
    Public Sub LinesInTheBoxAreCutWhereTheyCrossThePiecesKeepingTheirAttributes()
        ' The first two lines cross at (50, 0). The line at y = 80 lies outside the box's y range
        ' of -60..60.
        Dim pLayer = Layer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0, 100 0)", "LINESTRING(50 -50, 50 50)", "LINESTRING(0 80, 100 80)")
        s.StartEditing(pLayer)
        DragOver(s.CreateCommand(Of EvdaTo.ETSelectAndIntersect)(), -10, -60, 110, 60)

        ' Each crossing line is cut at (50, 0) into two 50-long pieces. The line outside the box
        ' keeps its 100.
        Assert.Equal({50.0, 50, 50, 50, 100}, Lengths(pLayer))
        ' n0 and n1 each appear twice, so the pieces inherit their parent's NAME.
        Assert.Equal({"n0", "n0", "n1", "n1", "n2"}, s.Features(pLayer).Select(Function(f) CStr(f.Value(2))).OrderBy(Function(v) v).ToArray())
        Assert.Equal(ResourceStrings.TextStr(51364), s.Editor.LastOperation)
    End Sub

    <Fact>
    Public Sub TheCommandCutsOnlyTheSelectedLinesAndSaysWhenNoneIsSelected()
        Dim pLayer = Layer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0, 100 0)", "LINESTRING(50 -50, 50 50)", "LINESTRING(20 -50, 20 50)")
        s.StartEditing(pLayer)
        Dim command = s.CreateCommand(Of EvdaTo.ETIntersectSelectedCommand)()
        command.OnClick()
        ' With no selection there is a single message and all three lines stay whole.
        Assert.Equal({ResourceStrings.GetString(13671)}, Dialogs.Messages)
        Assert.Equal(3, s.Features(pLayer).Count)

        ' Selects the first two lines. The line at x = 20 also crosses the horizontal one, but it
        ' is unselected, so no cut is made there.
        s.Select(pLayer, 0, 1)
        command.OnClick()
        Assert.Equal({50.0, 50, 50, 50, 100}, Lengths(pLayer))
    End Sub

    <Fact>
    Public Sub AfterCuttingDanglesShorterThanTheToleranceAreDeleted()
        ' DangleTol is a shared setting that the tool saves, so it is restored and saved again in
        ' Finally.
        Dim dOld = SettingsAccessor.Settings.DangleTol
        Try
            ' An overshoot of 2 and a crossing stub of 1 each way go; a run of 10 hanging down, and
            ' a short line joined at both ends, stay.
            Dim pLayer = Layer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0, 100 0)", "LINESTRING(50 -10, 50 2)", "LINESTRING(80 -1, 80 1)",
                               "LINESTRING(0 10, 40 10)", "LINESTRING(40 10, 43 10)", "LINESTRING(43 10, 100 10)")
            s.StartEditing(pLayer)
            Dim tool = s.CreateCommand(Of EvdaTo.ETCleanDangles)()
            tool.OnClick()
            ' Queues the answer for the next NumericInputForm: 5, then OK.
            Dialogs.Answer(Of NumericInputForm)(Sub(f)
                                                    f.ValueTextBox.Text = "5"
                                                    f.OkButton.PerformClick()
                                                End Sub)
            ' Key 'A' opens the numeric form, and the answer queued above sets the tolerance to 5.
            tool.OnKeyUp(Asc("A"), 0)
            Assert.Equal(5.0, SettingsAccessor.Settings.DangleTol)

            DragOver(tool, -10, -20, 110, 20)
            ' Cutting at (50, 0) and (80, 0) leaves the main line as 50, 30 and 20. The 2
            ' overshoot and both 1-long stubs are under 5 and go. The 10 down-run is over 5, and
            ' the 3-long link is joined at both ends, so both stay.
            Assert.Equal({3.0, 10, 20, 30, 40, 50, 57}, Lengths(pLayer))
            Assert.Equal(ResourceStrings.GetString(33037), s.Editor.LastOperation)
        Finally
            SettingsAccessor.Settings.DangleTol = dOld
            SettingsAccessor.Settings.Save()
        End Try
    End Sub

    <Fact>
    Public Sub OverlapsInTheBoxStayWithTheEarlierPolygonUnderANegativePriority()
        Dim iOld = SettingsAccessor.Settings.Priority
        Try
            ' Under a negative priority an overlap stays with the earlier polygon. The next
            ' comment traces the result.
            SettingsAccessor.Settings.Priority = -2
            Dim pLayer = Layer(esriGeometryType.esriGeometryPolygon, "POLYGON((0 0, 10 0, 10 10, 0 10, 0 0))", "POLYGON((5 0, 15 0, 15 10, 5 10, 5 0))", "POLYGON((6 2, 8 2, 8 4, 6 4, 6 2))")
            s.StartEditing(pLayer)
            ' The second square (5..15) overlaps the first in 5..10 and loses that area of 50. The
            ' 2 by 2 square lies inside the first, so it is deleted.
            DragOver(s.CreateCommand(Of EvdaTo.ETCleanOverlaps)(), -1, -1, 16, 11)

            ' The small square lay wholly inside the first one, so nothing is left of it.
            Assert.Equal({100.0, 50}, Areas(pLayer))
            Assert.Equal(ResourceStrings.GetString(11475), s.Editor.LastOperation)
        Finally
            SettingsAccessor.Settings.Priority = iOld
        End Try
    End Sub

    <Fact>
    Public Sub TheCommandLeavesOverlapsOfSelectedPolygonsToTheLaterOneUnderAPositivePriority()
        Dim iOld = SettingsAccessor.Settings.Priority
        Try
            ' Under a positive priority an overlap goes to the later polygon of the pair.
            SettingsAccessor.Settings.Priority = 1
            Dim pLayer = Layer(esriGeometryType.esriGeometryPolygon, "POLYGON((0 0, 10 0, 10 10, 0 10, 0 0))", "POLYGON((5 0, 15 0, 15 10, 5 10, 5 0))", "POLYGON((12 0, 20 0, 20 10, 12 10, 12 0))")
            s.StartEditing(pLayer)
            Dim command = s.CreateCommand(Of EvdaTo.ETCleanOverlapsCommand)()
            ' With nothing selected the command changes no area.
            command.OnClick()
            Assert.Equal({100.0, 100, 80}, Areas(pLayer))

            s.Select(pLayer, 0, 1)
            command.OnClick()
            ' Only the first two squares are selected. Their shared 5..10 strip leaves the first
            ' square with 50. The second square's overlap with the unselected third (12..15) is
            ' untouched.
            Assert.Equal({50.0, 100, 80}, Areas(pLayer))
        Finally
            SettingsAccessor.Settings.Priority = iOld
        End Try
    End Sub

    <Fact>
    Public Sub CleaningLinesCutsThemAndDeletesNearDuplicatesAndLinesWithinTheTolerance()
        Dim dOld = SettingsAccessor.Settings.Fuzzy
        Try
            ' Fuzzy 0.5 is the tolerance for both the near-duplicate and the short-line rules in
            ' this test.
            SettingsAccessor.Settings.Fuzzy = 0.5
            Dim pLayer = Layer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0, 100 0)", "LINESTRING(50 -50, 50 50)", "LINESTRING(100 0.1, 0 0.1)", "LINESTRING(200 0, 200 0.2)")
            s.StartEditing(pLayer)
            s.CreateCommand(Of EvdaTo.ETCleanPolylinesCommand)().OnClick()

            ' The first two lines are cut at (50, 0). The reversed copy 0.1 away falls within 0.5
            ' and is deleted. The 0.2-long line is shorter than the tolerance and is also deleted.
            Assert.Equal({50.0, 50, 50, 50}, Lengths(pLayer))
            Assert.Equal({"n0", "n0", "n1", "n1"}, s.Features(pLayer).Select(Function(f) CStr(f.Value(2))).OrderBy(Function(v) v).ToArray())
            Assert.Equal(ResourceStrings.GetString(11731), s.Editor.LastOperation)
        Finally
            SettingsAccessor.Settings.Fuzzy = dOld
        End Try
    End Sub

    <Fact>
    Public Sub PseudoNodesJoinLinesWhoseChosenFieldAgreesButNotWhereThreeLinesMeet()
        Dim sOld = SettingsAccessor.Settings.PseudoField
        Try
            Dim pLayer = s.AddLayer("lines", esriGeometryType.esriGeometryPolyline,
                {"LINESTRING(0 0, 10 0)", "LINESTRING(20 0, 10 0)", "LINESTRING(20 0, 30 0)", "LINESTRING(40 0, 50 0)", "LINESTRING(50 0, 60 0)", "LINESTRING(50 0, 50 10)"},
                {"NAME"}, {New Object() {"a"}, New Object() {"a"}, New Object() {"b"}, New Object() {"a"}, New Object() {"a"}, New Object() {"a"}})
            s.StartEditing(pLayer)
            Dim tool = s.CreateCommand(Of EvdaTo.ETCleanPseudo)()
            tool.OnClick()
            ' Queues NAME as the field that decides whether lines may be joined. Key code 83 ('S')
            ' opens that dialog.
            Dialogs.Answer(Of ChoiceDialog)(Sub(f)
                                                f.ChoiceBox.Text = "NAME"
                                                f.OkButton.PerformClick()
                                            End Sub)
            tool.OnKeyUp(83, 0)
            DragOver(tool, -5, -5, 65, 15)

            Dim pJoined = s.Features(pLayer)(0)
            Assert.Equal(0, pJoined.OID)
            Assert.Equal(20, CType(pJoined.Shape, ICurve).Length, 9)
            Assert.Equal(3, CType(pJoined.Shape, IPointCollection).PointCount)
            ' At (20, 0) the NAMEs differ, and three lines meet at (50, 0), so neither node is
            ' joined.
            Assert.Equal({10.0, 10, 10, 10, 20}, Lengths(pLayer))
            Assert.Equal(ResourceStrings.GetString(34006), s.Editor.LastOperation)
        Finally
            SettingsAccessor.Settings.PseudoField = sOld
            SettingsAccessor.Settings.Save()
        End Try
    End Sub

    <Fact>
    Public Sub PolygonsAreBuiltFromTheClosedLoopsOfTheLinesIntoTheChosenLayerOnce()
        ' A square built from four segments and cut by a line through y = 5; beside it a closed 10
        ' by 10 ring with a 3 by 3 ring inside.
        Dim pLines = Layer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0, 10 0)", "LINESTRING(10 0, 10 10)", "LINESTRING(10 10, 0 10)", "LINESTRING(0 10, 0 0)", "LINESTRING(-5 5, 15 5)",
                           "LINESTRING(30 0, 40 0, 40 10, 30 10, 30 0)", "LINESTRING(33 3, 36 3, 36 6, 33 6, 33 3)")
        Dim pTarget = s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, New String() {})
        s.StartEditing(pLines)
        Dim command = s.CreateCommand(Of EvdaTo.ETBuildPolygons)()
        ' The same command runs twice with the same target, and the asserted areas are the same
        ' both times, so a second run adds no copies.
        For i = 1 To 2
            Dialogs.Answer(Of PromptDialog)(Sub(f)
                                                f.ValueCombo.Text = "parcels"
                                                f.OkButton.PerformClick()
                                            End Sub)
            command.OnClick()
            ' Two halves of the crossed square; a square with a hole, and the square in the hole.
            Assert.Equal({9.0, 50, 50, 91}, Areas(pTarget).OrderBy(Function(a) a).ToArray())
        Next

        Dialogs.Answer(Of PromptDialog)(Sub(f)
                                            f.ValueCombo.Text = ""
                                            f.OkButton.PerformClick()
                                        End Sub)
        command.OnClick()
        ' An empty target name is refused with a message and builds nothing.
        Assert.Equal({cConst.csFailSelTargetLayer}, Dialogs.Messages)

        ' The current layer is refused with its own message.
        Dialogs.Answer(Of PromptDialog)(Sub(f)
                                            f.ValueCombo.Text = cConst.csCurrLayer
                                            f.OkButton.PerformClick()
                                        End Sub)
        command.OnClick()
        ' Messages accumulate, so the current-layer refusal comes after the earlier one.
        Assert.Equal({cConst.csFailSelTargetLayer, cConst.csFailNoCurrLayerForPolys}, Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub DuplicatePointsAndVerticesWithinTheFuzzyToleranceAreRemoved()
        Dim dOld = SettingsAccessor.Settings.Fuzzy
        Try
            ' Fuzzy 0.5 is the distance within which a point or vertex counts as a duplicate.
            SettingsAccessor.Settings.Fuzzy = 0.5
            Dim pPoints = Layer(esriGeometryType.esriGeometryPoint, "POINT(0 0)", "POINT(0.3 0)", "POINT(5 5)", "POINT(5 5.4)", "POINT(9 9)")
            Dim pLines = Layer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 20, 0.2 20, 10 20, 10 20.1)")
            s.StartEditing(pPoints)
            Dim tool = s.CreateCommand(Of EvdaTo.ETRemoveDupPoints)()
            DragOver(tool, -1, -1, 6, 6)
            ' (0.3, 0) is 0.3 from (0, 0) and (5, 5.4) is 0.4 from (5, 5), so each later one goes.
            ' (9, 9) lies outside the box and stays.
            Assert.Equal({"n0", "n2", "n4"}, s.Features(pPoints).Select(Function(f) CStr(f.Value(2))).ToArray())

            s.StartEditing(pLines)
            DragOver(tool, -1, 19, 11, 21)
            ' The vertices 0.2 and 0.1 away from their neighbours go, leaving (0, 20) and (10,
            ' 20).
            Assert.Equal(2, CType(s.Features(pLines)(0).Shape, IPointCollection).PointCount)
            Assert.Equal(ResourceStrings.GetText(14612), s.Editor.LastOperation)

            ' A duplicate just before a ring's closing vertex goes; the ring stays closed.
            Dim pPolygons = Layer(esriGeometryType.esriGeometryPolygon, "POLYGON((20 100, 20 110, 30 110, 30 100, 20.2 100, 20 100))")
            s.StartEditing(pPolygons)
            DragOver(tool, 19, 99, 31, 111)
            Dim pRing As IPointCollection = s.Features(pPolygons)(0).Shape
            ' (20.2, 100) is 0.2 from the closing vertex, so it is removed and the ring still
            ' closes on (20, 100).
            Assert.Equal({"20 100", "20 110", "30 110", "30 100", "20 100"}, Enumerable.Range(0, pRing.PointCount).Select(Function(k) pRing.Point(k).X & " " & pRing.Point(k).Y))
        Finally
            SettingsAccessor.Settings.Fuzzy = dOld
        End Try
    End Sub

    <Fact>
    Public Sub ALineEqualToAnEarlierOneEitherWayRoundIsDeleted()
        Dim pLayer = Layer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0, 10 0)", "LINESTRING(10 0, 5 0, 0 0)", "LINESTRING(0 0, 5 0)", "LINESTRING(0 5, 10 5)")
        s.StartEditing(pLayer)
        DragOver(s.CreateCommand(Of EvdaTo.ETRemoveDupPolylines)(), -1, -1, 11, 6)

        ' The second line covers the same ground as the first in reverse, with an extra vertex, so
        ' it is deleted. The half-length line and the line at y = 5 differ, so they stay.
        Assert.Equal({"n0", "n2", "n3"}, s.Features(pLayer).Select(Function(f) CStr(f.Value(2))).ToArray())
        Assert.Equal(ToolTexts.TXT_REMOVE_DUP_POLYLINE, s.Editor.LastOperation)
    End Sub

    <Fact>
    Public Sub OnlySelectedDuplicateLinesAreDeletedAndNoSelectionIsReported()
        Dim pLayer = Layer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0, 10 0)", "LINESTRING(0 0, 10 0)", "LINESTRING(0 0, 10 0)")
        s.StartEditing(pLayer)
        Dim command = s.CreateCommand(Of EvdaTo.ETRemoveSelectedDupPolylines)()
        command.OnClick()
        ' Without a selection the command only reports, and all three identical lines stay.
        Assert.Equal({ResourceStrings.GetString(13671)}, Dialogs.Messages)

        s.Select(pLayer, 1, 2)
        command.OnClick()
        Assert.Equal({"n0", "n1"}, s.Features(pLayer).Select(Function(f) CStr(f.Value(2))).ToArray())
    End Sub

    <Fact>
    Public Sub ValidatingRepairsInvalidShapesOfTheEditLayer()
        ' The first polygon is a bow-tie crossing itself at (5, 5).
        Dim pLayer = Layer(esriGeometryType.esriGeometryPolygon, "POLYGON((0 0, 10 10, 10 0, 0 10, 0 0))", "POLYGON((20 0, 30 0, 30 10, 20 10, 20 0))")
        s.StartEditing(pLayer)
        Assert.False(CType(s.Features(pLayer)(0).Shape, ITopologicalOperator).IsSimple)
        s.CreateCommand(Of EvdaTo.ETValidateEdits)().OnClick()

        Assert.True(s.Features(pLayer).All(Function(f) CType(f.Shape, ITopologicalOperator).IsSimple))
        ' The bow-tie is repaired into two triangles of 25 each, 50 in all, and the square keeps
        ' 100.
        Assert.Equal({50.0, 100}, Areas(pLayer))
    End Sub

    <Fact>
    Public Sub ValidatingDropsRetracedSegmentsAndLeavesLinesThatOnlyCrossThemselves()
        Dim pLayer = Layer(esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0, 10 0, 5 0)", "LINESTRING(0 0, 10 10, 10 0, 0 10, 0 0)")
        s.StartEditing(pLayer)
        s.CreateCommand(Of EvdaTo.ETValidateEdits)().OnClick()

        Dim pRetraced As IPointCollection = s.Features(pLayer)(0).Shape, pEight As IPointCollection = s.Features(pLayer)(1).Shape
        ' 0,0 → 10,0 → 5,0 runs back over itself, so it is cut to the single segment 0,0 → 10,0.
        Assert.Equal({0.0, 0, 10, 0}, {pRetraced.Point(0).X, pRetraced.Point(0).Y, pRetraced.Point(1).X, pRetraced.Point(1).Y})
        Assert.Equal(2, pRetraced.PointCount)
        ' The figure-eight only crosses itself, without retracing a segment, so it keeps all 5
        ' points.
        Assert.Equal(5, pEight.PointCount)
    End Sub

End Class
