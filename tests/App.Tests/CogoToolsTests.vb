Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' The COGO tools as the host drives them, around the traverse window, and the rules of
''' the COGO fields they write. Clicks go through the window's pixels; the start and XY tools snap
''' to the edit layer's vertices, so their points are exact.
''' </summary>
Public Class CogoToolsTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh host session for each test; xUnit builds this class once per test, and Dispose
    ''' undoes the shared state that outlives it.
    ''' </summary>
    Private ReadOnly s As ArcMapHost.HostSession
    ''' <summary>
    ''' The edit layer. Feature 0 is the L-shaped line and feature 1 the straight one, in the order
    ''' s.Features returns them below.
    ''' </summary>
    Private ReadOnly lines As FeatureLayer

    Public Sub New()
        ' Clears queued answers and recorded messages before anything can open a dialog, so
        ' Dialogs.Messages holds only this test's messages.
        Dialogs.Reset()
        s = New ArcMapHost.HostSession()
        ' Feature 0 runs (0,0)-(100,0)-(100,100). Feature 1 runs (200,0)-(230,40), 30 east and 40
        ' north, so it is 50 long and bears atan(30/40) = 36.8699°, the N36-52-11.63E expected
        ' below.
        lines = s.AddLayer("lines", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0, 100 0, 100 100)", "LINESTRING(200 0, 230 40)"}, {"NAME"}, {New Object() {"a"}, New Object() {"b"}})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' MapHandler is shared across tests, so a window left open is closed here; otherwise the
        ' next test's Assert.Null on it would fail.
        If MapSession.MapHandler IsNot Nothing Then MapSession.MapHandler.Close()
        MapSession.MapHandler = Nothing
        ' Undoes the COGO settings that the inverse test writes.
        SettingsAccessor.Settings.Reset()
    End Sub

    ''' <summary>Starts editing the lines and opens the traverse window as its command does.</summary>
    Private Function OpenWindow() As TraverseForm
        ' Editing must start first, because without an edit session the start command only shows a
        ' message and opens no window.
        s.StartEditing(lines)
        s.CreateCommand(Of EvdaTo.ETCogoStart)().OnClick()
        ' The command leaves its window in MapSession.MapHandler, which is how the tests reach it.
        Return MapSession.MapHandler
    End Function

    ''' <summary>
    ''' Joins the fields of the course strings passed to flexiAddCourse.
    ''' </summary>
    Private Shared Function Sep() As String
        Return ResourceStrings.GetString(20923)
    End Function

    <Fact>
    Public Sub TheWindowOpensForTheEditLayerAndEditingEventsCloseIt()
        ' Created before any edit session, so the first click gives one message and no window.
        Dim start = s.CreateCommand(Of EvdaTo.ETCogoStart)()
        start.OnClick()
        Assert.Null(MapSession.MapHandler)
        Assert.Single(Dialogs.Messages)
        Dim w = OpenWindow()
        Assert.True(w.Visible)
        ' Stopping the edit session runs the command's check, which closes the window.
        s.StopEditing(False)
        Assert.Null(MapSession.MapHandler)
        ' Once the session has stopped, the command reports itself disabled.
        Assert.False(start.Enabled)
    End Sub

    <Fact>
    Public Sub TheStartToolSetsTheStartFromASnappedClickAndRebuildsTheTraverse()
        ' Loading the tool assembly and opening the bars puts the COGO toolbar into the document,
        ' where the next assertion finds it.
        s.LoadAssembly(GetType(EvdaTo.ETCogoToolbar).Assembly)
        s.OpenBars()
        ' The tools take their items off the bar the COGO toolbar names; its own items are hidden ids.
        Assert.NotNull(s.Document.CommandBars.Find(ResourceStrings.atr(4867)))
        Dim w = OpenWindow()
        ' One course: two resource fields, direction 90, an empty field and distance 10. The
        ' second argument holds the direction type and units, the same pair later passed to
        ' ET_CogoInverse.
        w.flexiAddCourse(ResourceStrings.GetString(5673) & Sep() & ResourceStrings.GetString(67068) & Sep() & "90" & Sep() & Sep() & "10", _
            ResourceStrings.GetString(21208) & Sep() & ResourceStrings.GetString(21321))
        Dim tool = s.CreateCommand(Of EvdaTo.ETCogoSetStart)()
        tool.OnClick()
        ' The move comes before the click so the tool snaps. (100.4, 99.7) lies nearest the vertex
        ' (100,100), which the click then takes exactly.
        s.MouseMove(tool, 100.4, 99.7)
        s.Click(tool, 100.4, 99.7)
        Assert.Equal({FormatNumber(100, 2), FormatNumber(100, 2)}, {w.LabXStart.Text, w.LabYStart.Text})
        ' The course east of the new start ends 10 further east.
        Assert.Equal({FormatNumber(110, 2), FormatNumber(100, 2)}, {w.LabXCur.Text, w.LabYCur.Text})
        Assert.Empty(Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub TheXyToolFillsTheToPointBoxes()
        Dim w = OpenWindow()
        Dim tool = s.CreateCommand(Of EvdaTo.ETCogoGetXY)()
        tool.OnClick()
        s.MouseMove(tool, 230.3, 39.6)
        s.Click(tool, 230.3, 39.6)
        ' The click at (230.3, 39.6) snaps to feature 1's end vertex (230,40).
        Assert.Equal({FormatNumber(230, 2), FormatNumber(40, 2)}, {w.TxtS1.Text, w.TxtS2.Text})
        ' Filling the To-point boxes is enough to enable Add.
        Assert.True(w.CmdAdd.Enabled)
    End Sub

    <Fact>
    Public Sub TheXyToolGivesTheSameBoxesOnASecondClickWhenTheMapIsInAnotherSystem()
        ' A session of its own with a geographic layer and a UTM zone 33N edit layer, so the map
        ' and the edit layer use different systems.
        Dim t As New ArcMapHost.HostSession()
        t.AddLayer("ref", esriGeometryType.esriGeometryPoint, {"POINT(15 45)"}, sr:=SpatialReferences.FromWkt(
            "GEOGCS[""WGS 84"",DATUM[""WGS_1984"",SPHEROID[""WGS 84"",6378137,298.257223563]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]]"))
        Dim utm = t.AddLayer("utm", esriGeometryType.esriGeometryPolyline, {"LINESTRING(500000 4983000, 505000 4990000)"}, sr:=SpatialReferences.FromWkt(
            "PROJCS[""WGS 84 / UTM zone 33N"",GEOGCS[""WGS 84"",DATUM[""WGS_1984"",SPHEROID[""WGS 84"",6378137,298.257223563]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]]," &
            "PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",0],PARAMETER[""central_meridian"",15],PARAMETER[""scale_factor"",0.9996],PARAMETER[""false_easting"",500000],PARAMETER[""false_northing"",0],UNIT[""metre"",1]]"))
        t.StartEditing(utm)
        t.CreateCommand(Of EvdaTo.ETCogoStart)().OnClick()
        ' OpenWindow works on s, so the window is fetched directly here.
        Dim w = MapSession.MapHandler
        Dim tool = t.CreateCommand(Of EvdaTo.ETCogoGetXY)()
        tool.OnClick()
        t.MouseMove(tool, 15.03, 45.07)
        t.Click(tool, 15.03, 45.07)
        Dim first = {w.TxtS1.Text, w.TxtS2.Text}
        ' An easting near the zone's 500000 false easting (central meridian 15°) shows that the
        ' boxes hold the edit layer's metres, not the map's degrees.
        Assert.InRange(CDbl(w.TxtS1.Text), 400000.0, 600000.0)
        ' A second click at the same spot, without a move, must give the same text, so each
        ' conversion starts from the clicked map point and not from the previous result.
        t.Click(tool, 15.03, 45.07)
        Assert.Equal(first, {w.TxtS1.Text, w.TxtS2.Text})
    End Sub

    <Fact>
    Public Sub TheDirectionToolPutsTheClickedSegmentsDirectionInTheWindowsTypeAndUnits()
        Dim w = OpenWindow()
        ' These indexes give a quadrant bearing in degrees, minutes and seconds to two decimals,
        ' as the expected texts show.
        w.CmbDirType.SelectedIndex = 3
        w.CmbAngType.SelectedIndex = 2
        Dim tool = s.CreateCommand(Of EvdaTo.ETCogoGetSegmentDir)()
        tool.OnClick()
        ' (215,20) is the midpoint of feature 1. From (200,0) towards (230,40) the bearing is
        ' 36.8699°, which is 36°52'11.63".
        s.Click(tool, 215, 20)
        Assert.Equal("N36-52-11.63E", w.TxtS1.Text)
        ' (100,50) lies on the vertical leg of feature 0, which runs due north.
        s.Click(tool, 100, 50)
        Assert.Equal("N0-00-00.00E", w.TxtS1.Text)
        ' A click that meets no line changes nothing.
        s.Click(tool, 50, 50)
        Assert.Equal("N0-00-00.00E", w.TxtS1.Text)
        Assert.Empty(Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub AddRefusesADirectionTheWindowCannotRead()
        Dim w = OpenWindow()
        ' The start point is set by hand, since no start tool runs in this test.
        w.LabXStart.Text = "0"
        w.LabYStart.Text = "0"
        w.TabCogo.SelectedTab = w.TabPage2
        w.CmbDirType.SelectedIndex = 3
        w.CmbAngType.SelectedIndex = 1
        w.CmbMethod.SelectedIndex = 0
        w.CmbSMethod.Text = ResourceStrings.GetString(67068)
        w.TxtS2.Text = "10"
        ' N95E has a quadrant angle above 90 and is refused. N45E then adds normally, leaving one
        ' message and one course.
        For Each sDir In {"N95E", "N45E"}
            w.TxtS1.Text = sDir
            w.CmdAdd.PerformClick()
        Next
        Assert.Equal({"TraverseUnreadableDirection"}, Dialogs.Messages)
        Assert.Equal(1, w.PFlexGrid.RowCount)
    End Sub

    <Fact>
    Public Sub TheTraverseToolLoadsAFeaturesCoursesAndAttributesAndTheWindowRebuildsItsShape()
        Dim w = OpenWindow()
        w.CmbAngType.SelectedIndex = 1
        ' Each row is a field name, a check and a value that the tool fills. Row 1, NAME, is the
        ' one read back below.
        w.PFlexGridAtt.Rows.Add("FID", False, "")
        w.PFlexGridAtt.Rows.Add("NAME", True, "")
        Dim tool = s.CreateCommand(Of EvdaTo.ETCogoSelectGetTraverse)()
        tool.OnClick()
        ' (50,0) lies on the first leg of feature 0, so that feature's two segments become two
        ' courses and its OID, 0, shows in LabFid.
        s.Click(tool, 50, 0)
        Assert.Equal(2, w.PFlexGrid.RowCount)
        Assert.Equal("0", w.LabFid.Text)
        Assert.Equal("a", w.PFlexGridAtt.Rows(1).Cells(2).Value)
        ' The shape rebuilt from the loaded courses ends at (100,100), the feature's last vertex.
        ' It is compared to six decimals because it comes back from directions and distances.
        Dim pPoints As IPointCollection = w.createTraverse(False)
        Assert.Equal(3, pPoints.PointCount)
        Assert.Equal(100, pPoints.Point(2).X, 6)
        Assert.Equal(100, pPoints.Point(2).Y, 6)
        Assert.Empty(Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub TheExportWritesNoLineForACourseThatBuildsNoSegment()
        Dim w = OpenWindow()
        w.LabXStart.Text = "0"
        w.LabYStart.Text = "0"
        w.flexiAddCourse(ResourceStrings.GetString(5673) & Sep() & ResourceStrings.GetString(67082) & Sep() & "90" & Sep() & Sep() & "10", _
            ResourceStrings.GetString(21208) & Sep() & ResourceStrings.GetString(21321))
        Dim sFile As String = IO.Path.GetTempFileName()
        Try
            ' The export still succeeds, and the file's three lines include none for the course.
            Assert.True(w.exportTraverse(sFile))
            Assert.Equal(3, IO.File.ReadAllLines(sFile).Length)
        Finally
            IO.File.Delete(sFile)
        End Try
    End Sub

    <Fact>
    Public Sub TheInverseWritesDirectionAndDistanceToTheFeaturesInTheBox()
        ' Adds the Direction and Distance fields, which the reads below find at indexes 3 and 4.
        Assert.True(New GenFunRuntime.TGTEGenFunRun().ET_AddCogoFields(lines, 2, 2))
        SettingsAccessor.Settings.cogoDirType = ResourceStrings.GetString(21273)
        SettingsAccessor.Settings.cogoDirUnits = ResourceStrings.GetString(21352)
        ' Angular precision 0 rounds 36°52'11.63" to 12 seconds. Linear precision 1 gives the
        ' length 50 as 50.0.
        SettingsAccessor.Settings.cogoAngPrec = 0
        SettingsAccessor.Settings.cogoLinPrec = 1
        s.StartEditing(lines)
        Dim tool = s.CreateCommand(Of EvdaTo.ETCogoInverse)()
        ' The box from (190,-10) to (250,50) holds all of feature 1 and none of feature 0, so only
        ' feature 1 gets values.
        s.Drag(tool, {{190, -10}, {250, 50}})
        Dim pFeatures = s.Features(lines)
        Assert.Equal("N36-52-12E", pFeatures(1).Value(3))
        Assert.Equal(50.0, pFeatures(1).Value(4))
        Assert.IsType(Of DBNull)(pFeatures(0).Value(3))
        Assert.Empty(Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub TheInverseNeedsTheCogoFieldsAndWritesAnAzimuthForATypeTheWindowDoesNotList()
        Dim runner As New GenFunRuntime.TGTEGenFunRun()
        Dim pClass As IFeatureClass = lines.FeatureClass
        Dim pArea As IInvalidArea = New InvalidArea
        ' Before the COGO fields exist, the inverse returns False.
        Assert.False(runner.ET_CogoInverse(lines, pClass.Search(Nothing, False), 2, pArea, Nothing, 2, 2, ResourceStrings.GetString(21208), ResourceStrings.GetString(21321), s.Application))
        runner.ET_AddCogoFields(lines, 2, 2)
        ' The second call adds nothing, so the class still has five fields.
        runner.ET_AddCogoFields(lines, 2, 2)
        Assert.Equal(5, pClass.Fields.FieldCount)
        ' The settings' own default type names no type of the window's lists.
        Assert.True(runner.ET_CogoInverse(lines, pClass.Search(Nothing, False), 2, pArea, Nothing, 2, 2, SettingsAccessor.Settings.cogoDirType, SettingsAccessor.Settings.cogoDirUnits, s.Application))
        ' Feature 1's azimuth is 36.8699° clockwise from north, which gives 36.87 at two decimals
        ' in the current culture.
        Assert.Equal((36.87).ToString("F2"), s.Features(lines)(1).Value(3))
        ' The distance runs from the first point to the last, not along the line. For feature 0,
        ' (0,0) to (100,100) gives √20000 = 141.42, whereas its length is 200.
        Assert.Equal(141.42, s.Features(lines)(0).Value(4))
    End Sub

    <Fact>
    Public Sub AddCogoFieldsAddsTheFieldsToTheNamedLineLayerOnly()
        s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))"})
        Dim command = s.CreateCommand(Of EvdaTo.ETAddCogoFields)()
        For Each sName As String In {"nowhere", "parcels", "lines"}
            ' The answer is queued before the click because the prompt is modal and answered from
            ' the idle loop. Each answer serves one prompt, so one is queued per round.
            Dialogs.Answer(Of PromptDialog)(Sub(f)
                                               f.ValueCombo.Text = sName
                                               f.OkButton.PerformClick()
                                           End Sub)
            command.OnClick()
        Next
        ' The missing name and the polygon layer each give their own message. The line layer's
        ' message ends with its name.
        Assert.Equal({ResourceStrings.GetString(4093), ResourceStrings.GetString(4237), ResourceStrings.GetString(4286) & "lines"}, Dialogs.Messages)
        Dim pFields As IFields = lines.FeatureClass.Fields
        Assert.Equal(esriFieldType.esriFieldTypeString, pFields.Field(pFields.FindField("Direction")).Type)
        Dim pDistance As Field = pFields.Field(pFields.FindField("Distance"))
        Assert.Equal(esriFieldType.esriFieldTypeDouble, pDistance.Type)
        Assert.Equal(2, pDistance.Scale)
    End Sub

End Class
