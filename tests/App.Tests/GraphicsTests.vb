Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' The graphics tools: graphics made from the features of the layer named on the session panel
''' that a dragged box meets, graphics turned into features, renamed and selected; then the rules
''' the engine's graphics functions rest on.
''' </summary>
Public Class GraphicsTests
    Implements IDisposable

    ''' <summary>
    ''' A new host session for each test. The session panel in MapSession.Session is shared, which
    ''' is why Dispose blanks it.
    ''' </summary>
    Private ReadOnly s As New ArcMapHost.HostSession()

    Public Sub New()
        ' Clears queued answers and recorded messages, so each test sees only its own.
        Dialogs.Reset()
    End Sub

    ''' <summary>The session panel is shared: its boxes are left empty for the next test.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only combo and text boxes are blanked. Each test writes its layer and graphic names into
        ' a different pair of them.
        For Each box As Control In MapSession.Session.BoxTable.Controls
            If TypeOf box Is ComboBox OrElse TypeOf box Is TextBox Then box.Text = ""
        Next
    End Sub

    Private Function Square() As IFeatureLayer
        ' The 10 by 10 square at the origin: area 100, centroid (5,5), NAME a.
        Return s.AddLayer("pg", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))"}, {"NAME"}, {New Object() {"a"}})
    End Function

    Private Sub DragOver(ByVal tool As ESRI.ArcGIS.ADF.BaseClasses.BaseTool, Optional ByVal button As Integer = 1)
        ' The box from (-1,-1) to (20,20) meets every shape these tests add. Button 1 is the left
        ' button, and the convex test passes 2 to hull whole features.
        s.Drag(tool, New Double(,) {{-1, -1}, {20, 20}}, button)
    End Sub

    Private Function Elements(Of T)() As List(Of IElement)
        ' Filters s.Graphics by element class, keeping its order, so line, polygon and marker
        ' graphics can be counted apart.
        Return s.Graphics.Where(Function(e) TypeOf e Is T).ToList()
    End Function

    ''' <summary>The next input dialog of type T gets this value and OK.</summary>
    Private Shared Sub Enter(Of T As Form)(ByVal sValue As String)
        ' Queues the answer, so it must be called before the command opens its dialog. Dialogs
        ' then finds the controls by name on the idle loop.
        Dialogs.Answer(Of T)(Sub(f)
                                 Dialogs.Find(Of TextBox)(f, "ValueTextBox").Text = sValue
                                 Dialogs.Find(Of Button)(f, "OkButton").PerformClick()
                             End Sub)
    End Sub

    Private Shared Function ElementName(ByVal e As IElement) As String
        ' Graphics carry the name typed on the session panel, read through IElementProperties.
        Return CType(e, IElementProperties).Name
    End Function

    Private Shared Function Area(ByVal e As IElement) As Double
        Return CType(e.Geometry, IArea).Area
    End Function

    Private Shared Function XY(ByVal e As IElement) As String
        Dim p As IPoint = CType(e.Geometry, IPoint)
        ' Rounds to six decimals to hide float noise; whole values print without decimals, as in 5
        ' 5.
        Return Math.Round(p.X, 6) & " " & Math.Round(p.Y, 6)
    End Function

    <Fact>
    Public Sub BufferGraphicsAtTheTypedDistance()
        Square()
        MapSession.Session.cboEChsDataLayer.Text = "pg"
        MapSession.Session.cboNewValue.Text = "buf"
        Dim tool = s.CreateCommand(Of EvdaTo.ETBufferGraphics)()
        ' The distance 2 is entered when OnClick asks for it.
        Enter(Of NumericInputForm)("2")
        tool.OnClick()
        DragOver(tool)
        Dim pBuffer = Assert.Single(Elements(Of PolygonElement)())
        Assert.Equal("buf", ElementName(pBuffer))
        ' Buffering the square by 2 gives a 14 by 14 extent. The area is 100 + 4·10·2 + π·2² ≈
        ' 192.57, and the range allows for the rounded corners.
        Assert.Equal(14, pBuffer.Geometry.Envelope.Width, 6)
        Assert.InRange(Area(pBuffer), 192.4, 192.6)

        Enter(Of NumericInputForm)("0")
        tool.OnClick()
        ' A distance of 0 is refused at the prompt. This is the test's only message, so the first
        ' buffer showed none.
        Assert.Equal({"csFailGetMinAcceptValue"}, Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub BoundingCircleGraphicsTheSmallestEnclosingCircle()
        ' A right triangle with legs 8 and 6. Its hypotenuse from (0,8) to (6,0) is 10, so the
        ' smallest circle has centre (3,4) and radius 5.
        s.AddLayer("pg", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0, 0 8, 6 0, 0 0))"})
        MapSession.Session.cmbSearchLayer.Text = "pg"
        Dim tool = s.CreateCommand(Of EvdaTo.ETBoundingCircleGraphics)()
        DragOver(tool)
        Dim pCircle = Assert.Single(s.Graphics)
        ' The circle's name equals the layer name pg.
        Assert.Equal("pg", ElementName(pCircle))
        Dim pEnv As IEnvelope = pCircle.Geometry.Envelope
        Assert.Equal(10, pEnv.Width, 6)
        ' Upper-left corner: 3 − 5 = −2 across and 4 + 5 = 9 up.
        Assert.Equal(-2, pEnv.UpperLeft.X, 6)
        Assert.Equal(9, pEnv.UpperLeft.Y, 6)
    End Sub

    <Fact>
    Public Sub BoundingRectangleGraphicsTheRectangleOfLeastArea()
        ' A diamond with sides 5√2. Its least-area rectangle is the diamond itself, area 50, while
        ' its axis-aligned envelope has area 100.
        s.AddLayer("pg", esriGeometryType.esriGeometryPolygon, {"POLYGON((5 0, 0 5, 5 10, 10 5, 5 0))"})
        MapSession.Session.ET_Search_Centre.Text = "pg"
        MapSession.Session.ET_Search_Data.Text = "rect"
        Dim tool = s.CreateCommand(Of EvdaTo.ETBoundingRectangleGraphics)()
        DragOver(tool)
        Dim pRect = Assert.Single(s.Graphics)
        Assert.Equal("rect", ElementName(pRect))
        Assert.Equal(50, Area(pRect), 6)
        ' The rotated rectangle's envelope still spans 0 to 10.
        Assert.Equal(10, pRect.Geometry.Envelope.Width, 6)
    End Sub

    <Fact>
    Public Sub CentroidGraphicsAPointAtEachCentroid()
        Square()
        MapSession.Session.cboLayer.Text = "pg"
        MapSession.Session.cboTarget.Text = "c"
        Dim tool = s.CreateCommand(Of EvdaTo.ETCentroidGraphics)()
        DragOver(tool)
        Dim pPoint = Assert.Single(Elements(Of MarkerElement)())
        ' The square's centroid, (5,5).
        Assert.Equal("5 5", XY(pPoint))
        Assert.Equal("c", ElementName(pPoint))
    End Sub

    <Fact>
    Public Sub ConvexGraphicsPerPartWithTheLeftButtonAndWholeWithAnother()
        ' Part one is an L of area 7. Its hull (0,0),(4,0),(4,1),(1,4),(0,4) has area 11.5 by the
        ' shoelace sum 23/2. Part two is a 2 by 2 square of area 4.
        s.AddLayer("pg", esriGeometryType.esriGeometryPolygon, {"MULTIPOLYGON(((0 0, 0 4, 1 4, 1 1, 4 1, 4 0, 0 0)), ((10 0, 10 2, 12 2, 12 0, 10 0)))"})
        MapSession.Session.TextBox_TileLayerName.Text = "pg"
        MapSession.Session.TextBox_TileLayerCreateBy.Text = "hull"
        Dim tool = s.CreateCommand(Of EvdaTo.ETConvexGraphics)()
        DragOver(tool, 1)
        Assert.Equal({11.5, 4.0}, s.Graphics.Select(Function(e) Math.Round(Area(e), 6)).ToArray())
        ' Button 2 hulls the whole feature, adding one more graphic that spans x from 0 to 12.
        DragOver(tool, 2)
        Assert.Equal(3, s.Graphics.Count)
        Assert.Equal(12, s.Graphics(2).Geometry.Envelope.Width, 6)
        Assert.All(s.Graphics, Sub(e) Assert.Equal("hull", ElementName(e)))
    End Sub

    <Fact>
    Public Sub EACircleGraphicsACircleOfThePolygonsArea()
        Square()
        MapSession.Session.LayerName.Text = "pg"
        MapSession.Session.FieldName.Text = "NAME"
        Dim tool = s.CreateCommand(Of EvdaTo.ETEACircleGraphics)()
        DragOver(tool)
        Dim pCircle = Assert.Single(s.Graphics)
        ' A circle with the square's area of 100 has radius √(100/π) ≈ 5.642 and width ≈ 11.284.
        ' The area check uses zero decimals.
        Assert.Equal(100, Area(pCircle), 0)
        Assert.Equal(2 * Math.Sqrt(100 / Math.PI), pCircle.Geometry.Envelope.Width, 6)
        ' The graphic's name is the field name typed on the panel, not the feature's value a.
        Assert.Equal("NAME", ElementName(pCircle))
    End Sub

    <Fact>
    Public Sub EnvelopeGraphicsAndTheirLog()
        ' The same diamond as above; its envelope runs from (0,0) to (10,10), area 100.
        Dim pLayer = s.AddLayer("pg", esriGeometryType.esriGeometryPolygon, {"POLYGON((5 0, 0 5, 5 10, 10 5, 5 0))"})
        Dim sLog As String = IO.Path.GetTempFileName()
        Try
            MapSession.Session.axTextBoxLayer.Text = "pg"
            MapSession.Session.axTextBoxLogFile.Text = sLog
            Dim tool = s.CreateCommand(Of EvdaTo.ETEnvelopeGraphics)()
            DragOver(tool)
            Assert.Equal(100, Area(Assert.Single(s.Graphics)), 6)
            ' One log line for the feature: its OID, then the envelope's bounds 0,0,10,10.
            Assert.Equal({s.Features(pLayer)(0).OID & ",0,0,10,10"}, IO.File.ReadAllLines(sLog))
            ' A name typed with a trailing space finds the layer too.
            MapSession.Session.axTextBoxLayer.Text = "pg "
            DragOver(tool)
            ' The second drag adds one more graphic.
            Assert.Equal(2, s.Graphics.Count)
        Finally
            IO.File.Delete(sLog)
        End Try
    End Sub

    <Fact>
    Public Sub FeaturesToGraphicsACopyOfEachShape()
        s.AddLayer("ln", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0, 10 0, 10 10)"})
        MapSession.Session.InputLayerBox.Text = "ln"
        MapSession.Session.TargetLayerBox.Text = "copy"
        Dim tool = s.CreateCommand(Of EvdaTo.ETFeaturesToGraphics)()
        DragOver(tool)
        Dim pLine = Assert.Single(Elements(Of LineElement)())
        ' The copy keeps both 10-long legs, for a length of 20.
        Assert.Equal(20, CType(pLine.Geometry, IPolyline).Length, 6)
        Assert.Equal("copy", ElementName(pLine))
    End Sub

    <Fact>
    Public Sub GraphicPointAtTheTypedDistanceAlongTheClickedLine()
        s.AddLayer("ln", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0, 10 0)"}, {"NAME"}, {New Object() {"x"}})
        MapSession.Session.cboTarget.Text = "ln"
        MapSession.Session.cboSureField.Text = "NAME"
        Dim tool = s.CreateCommand(Of EvdaTo.ETGraphicPointAtDistance)()
        Enter(Of ValueInputForm)("3")
        ' The click at (5,0) picks the line, but the point is measured 3 from the line's start,
        ' landing at (3,0), not from the click.
        s.Click(tool, 5, 0)
        Assert.Equal("3 0", XY(Assert.Single(s.Graphics)))

        Enter(Of ValueInputForm)("0")
        s.Click(tool, 5, 0)
        ' A distance of 0 gives one message and no new graphic.
        Assert.Equal({ResourceStrings.GetString(8750)}, Dialogs.Messages)
        Assert.Single(s.Graphics)
    End Sub

    <Fact>
    Public Sub RandomPointGraphicsInsideEachPolygon()
        Square()
        MapSession.Session.cboLayer.Text = "pg"
        MapSession.Session.cboField.Text = "NAME"
        Dim tool = s.CreateCommand(Of EvdaTo.ETRandomPntInPgGraphic)()
        ' Four points are asked for before the drag.
        Enter(Of NumericInputForm)("4")
        tool.OnClick()
        DragOver(tool)
        Assert.Equal(4, Elements(Of MarkerElement)().Count)
        ' Every point lies strictly inside the square.
        Assert.All(s.Graphics, Sub(e) Assert.True(CType(e.Geometry, IPoint).X > 0 AndAlso CType(e.Geometry, IPoint).X < 10 AndAlso CType(e.Geometry, IPoint).Y > 0 AndAlso CType(e.Geometry, IPoint).Y < 10))
    End Sub

    <Fact>
    Public Sub RandomPointGraphicsAlongEachLine()
        s.AddLayer("ln", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0, 10 0)"})
        MapSession.Session.cboQLayer.Text = "ln"
        MapSession.Session.cboTrans.Text = "t"
        Dim tool = s.CreateCommand(Of EvdaTo.ETRandomPntOnPlGraphics)()
        DragOver(tool)
        ' Five points come without any count being asked, all on the line: y = 0 and 0 ≤ x ≤ 10.
        Assert.Equal(5, Elements(Of MarkerElement)().Count)
        Assert.All(s.Graphics, Sub(e) Assert.True(CType(e.Geometry, IPoint).Y = 0 AndAlso CType(e.Geometry, IPoint).X >= 0 AndAlso CType(e.Geometry, IPoint).X <= 10))
    End Sub

    <Fact>
    Public Sub VertexGraphicsAPointAtEachVertex()
        s.AddLayer("pg", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0), (2 2, 4 2, 4 4, 2 2))"})
        MapSession.Session.DestLayerInput.Text = "pg"
        MapSession.Session.VerticesInput.Text = "v"
        Dim tool = s.CreateCommand(Of EvdaTo.ETVerticesToGraphics)()
        DragOver(tool)
        ' Four corners and the hole's three vertices, the closing vertex of each ring once.
        Assert.Equal(7, Elements(Of MarkerElement)().Count)
        ' Distinct coordinates show that no vertex is given twice.
        Assert.Equal(7, s.Graphics.Select(Function(e) XY(e)).Distinct().Count())
    End Sub

    <Fact>
    Public Sub GraphicsToShapesTurnsTheChosenGraphicsIntoFeaturesOfTheTargetLayer()
        ' The target layer already holds one point at (0,0), and editing is started so features
        ' can be added.
        Dim pPoints = s.AddLayer("pts", esriGeometryType.esriGeometryPoint, {"POINT(0 0)"})
        s.StartEditing(pPoints)
        ' The markers are built in the map's spatial reference, so their coordinates pass to the
        ' features unchanged.
        Dim pMarkers = {"POINT(1 1)", "POINT(2 2)"}.Select(Function(w) New MarkerElement With {.Geometry = ArcMapHost.HostSession.Shape(w, esriGeometryType.esriGeometryPoint, s.Map.SpatialReference)}).ToList()
        For Each e In pMarkers
            s.Map.AddElement(e, 0)
        Next
        ' A line graphic among the two markers.
        s.Map.AddElement(New LineElement With {.Geometry = ArcMapHost.HostSession.Shape("LINESTRING(0 0, 5 5)", esriGeometryType.esriGeometryPolyline, s.Map.SpatialReference)}, 0)
        Dim cmd = s.CreateCommand(Of EvdaTo.ETGraphicsToShapes)()
        Dim sCounts As String = ""
        Dialogs.Answer(Of LayerInfoForm)(Sub(f)
                                             ' The form's three labels are read before OK. For two
                                             ' markers and one line they read 0, 1 and 2.
                                             sCounts = f.Left11.Text & f.Left12.Text & f.Left13.Text
                                             f.OkButton.PerformClick()
                                         End Sub)
        cmd.OnClick()
        Assert.Equal("012", sCounts)
        ' Only the two markers become points, listed after the existing one.
        Assert.Equal({"0 0", "1 1", "2 2"}, s.Features(pPoints).Select(Function(f) CType(f.Shape, IPoint).X & " " & CType(f.Shape, IPoint).Y).ToArray())

        ' With a graphic selected, only the selected one is turned.
        s.Map.SelectElement(pMarkers(1))
        ' A fresh answer is needed because each queued answer is used once.
        Dialogs.Answer(Of LayerInfoForm)(Sub(f) f.OkButton.PerformClick())
        cmd.OnClick()
        ' One feature is added, from the selected marker at (2,2).
        Assert.Equal(4, s.Features(pPoints).Count)
        ' Ends the edit session this test opened.
        s.StopEditing(False)
    End Sub

    <Fact>
    Public Sub RenameGraphicsGivesTheSelectedElementsTheTypedName()
        ' Points the shared MapSession.MxApplication at this session's application before the
        ' command runs.
        MapSession.MxApplication = s.Application
        Dim pLine As New LineElement With {.Geometry = ArcMapHost.HostSession.Shape("LINESTRING(0 0, 1 1)", esriGeometryType.esriGeometryPolyline), .Name = "a"}
        s.Map.AddElement(pLine, 0)
        s.Map.SelectElement(pLine)
        Dim cmd = s.CreateCommand(Of EvdaTo.ETRenameGraphicsCommand)()
        ' The dialog passes a name of digits through; other text meets its "Text" type test (see README).
        Enter(Of TextInputForm)("42")
        cmd.OnClick()
        Assert.Equal("42", pLine.Name)
    End Sub

    <Fact>
    Public Sub SelectGraphicsByNameAndKind()
        Dim cmd = s.CreateCommand(Of EvdaTo.ETSelGraphicsCommand)()
        ' With no graphics, the command shows exactly one message.
        cmd.OnClick()
        Assert.Equal({ResourceStrings.atr(25837)}, Dialogs.Messages)

        Dim pLine As New LineElement With {.Geometry = ArcMapHost.HostSession.Shape("LINESTRING(0 0, 1 1)", esriGeometryType.esriGeometryPolyline), .Name = "a"}
        Dim pPoly As New PolygonElement With {.Geometry = ArcMapHost.HostSession.Shape("POLYGON((0 0, 0 1, 1 1, 0 0))", esriGeometryType.esriGeometryPolygon), .Name = "a"}
        Dim pMarker As New MarkerElement With {.Geometry = ArcMapHost.HostSession.Shape("POINT(3 3)", esriGeometryType.esriGeometryPoint), .Name = "b"}
        ' Two graphics named a, a line and a polygon, and a marker named b.
        For Each e As IElement In {pLine, pPoly, pMarker}
            s.Map.AddElement(e, 0)
        Next
        Dim sShown As New List(Of String)
        Dialogs.Answer(Of LayerSelectionForm)(Sub(f)
                                                  f.CmbNames.Text = "a"
                                                  ' Selecting by the name a takes the line and the
                                                  ' polygon, so the label shows 2.
                                                  f.CmdSelect.PerformClick()
                                                  sShown.Add(f.LabSelected.Text)
                                                  f.CmbNames.Text = ResourceStrings.atr(10594)
                                                  f.CmbTypes.Text = ResourceStrings.atr(25743)
                                                  f.CmbHow.Text = ResourceStrings.atr(25969)
                                                  ' The second pass, with the other name, type and
                                                  ' mode choices, shows 1.
                                                  f.CmdSelect.PerformClick()
                                                  sShown.Add(f.LabSelected.Text)
                                                  f.CmbTypes.Text = ResourceStrings.atr(25711)
                                                  f.CmbHow.Text = ResourceStrings.atr(25936)
                                                  f.CmdSelect.PerformClick()
                                                  sShown.Add(f.LabSelected.Text)
                                                  f.CmdClose.PerformClick()
                                              End Sub)
        cmd.OnClick()
        Assert.Equal({"2", "1", "2"}, sShown)
        ' After the third pass the line and the marker are selected, in that order.
        Assert.Equal({pLine, pMarker}, {s.Map.SelectedElement(0), s.Map.SelectedElement(1)})
    End Sub

    <Fact>
    Public Sub SelectedGraphicsAreGroupedInTheirPlaceAndDeleted()
        Dim pLine As New LineElement With {.Geometry = ArcMapHost.HostSession.Shape("LINESTRING(0 0, 1 1)", esriGeometryType.esriGeometryPolyline), .Name = "a"}
        Dim pMarker As New MarkerElement With {.Geometry = ArcMapHost.HostSession.Shape("POINT(3 3)", esriGeometryType.esriGeometryPoint), .Name = "a"}
        Dim pOther As New MarkerElement With {.Geometry = ArcMapHost.HostSession.Shape("POINT(9 9)", esriGeometryType.esriGeometryPoint), .Name = "b"}
        For Each e As IElement In {pLine, pMarker, pOther}
            s.Map.AddElement(e, 0)
        Next
        Dim sShown As New List(Of String)
        Dim iCounts As New List(Of Integer)
        Dialogs.Answer(Of LayerSelectionForm)(Sub(f)
                                                  f.CmbNames.Text = "a"
                                                  f.CmdSelect.PerformClick()
                                                  ' Grouping turns the two selected graphics named a
                                                  ' into one group, so the label shows 1 and the map
                                                  ' holds two graphics.
                                                  f.CmdGroupElements.PerformClick()
                                                  sShown.Add(f.LabSelected.Text)
                                                  iCounts.Add(s.Graphics.Count)
                                                  ' Deleting removes the group with both graphics
                                                  ' inside it, leaving only b.
                                                  f.CmdDelete.PerformClick()
                                                  sShown.Add(f.LabSelected.Text)
                                                  f.CmdClose.PerformClick()
                                              End Sub)
        s.CreateCommand(Of EvdaTo.ETSelGraphicsCommand)().OnClick()
        Assert.Equal({"1", "0"}, sShown)
        Assert.Equal({2}, iCounts)
        Assert.Equal({pOther}, s.Graphics)
    End Sub

    ' Rules the graphics functions rest on.

    <Fact>
    Public Sub GraphicsAreInMapCoordinatesWhateverTheLayersReference()
        ' UTM zone 33N: central meridian 15°, false easting 500000.
        Dim pUtm As ISpatialReference = SpatialReferences.FromWkt(
            "PROJCS[""WGS_1984_UTM_Zone_33N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]]," &
            "PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0]," &
            "PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",15.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
        Dim pGeographic As ISpatialReference = SpatialReferences.FromWkt(
            "GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]")
        ' The UTM layer is added first, and the expected result below is in its system.
        s.AddLayer("utm", esriGeometryType.esriGeometryPoint, {"POINT(500000 0)"}, sr:=pUtm)
        Dim pGeo = s.AddLayer("geo", esriGeometryType.esriGeometryPoint, {"POINT(15 0)"}, sr:=pGeographic)
        Dim pRunner As New GenFunRuntime.TGTEGenFunRun
        ' Turns the geographic point (15°, 0°) into a graphic with an empty name.
        Assert.True(pRunner.ET_FeaturesToGraphicsRun(pGeo.FeatureClass.Search(Nothing, False), "", 1, s.Application))
        Dim pPoint As IPoint = CType(Assert.Single(s.Graphics).Geometry, IPoint)
        ' (15°, 0°) lies on the central meridian at the equator, which is (500000, 0) in zone 33N.
        ' Getting those values shows the graphic was projected.
        Assert.Equal(500000, pPoint.X, 4)
        Assert.Equal(0, pPoint.Y, 4)
    End Sub

    <Fact>
    Public Sub EnclosingCirclesRectanglesAndHullsFollowTheShape()
        ' Feature 0 is a three-point path with an obtuse angle at (5,1). Feature 1 is the straight
        ' line (0,0)-(10,10), length √200.
        Dim pLayer = s.AddLayer("mix", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0, 10 0, 5 1)", "LINESTRING(0 0, 10 10)"})
        Dim pRunner As New GenFunRuntime.TGTEGenFunRun
        ' An obtuse triangle's circle stands on its longest side.
        Assert.True(pRunner.ET_BoundingCircleGraphics(pLayer.FeatureClass.Search(Nothing, False), "", 2, s.Application, False))
        ' Feature 0's circle takes its longest side, 10, as diameter. Feature 1's circle takes the
        ' whole line as diameter, 2√50.
        Assert.Equal({10.0, Math.Round(2 * Math.Sqrt(50), 6)}, s.Graphics.Select(Function(e) Math.Round(e.Geometry.Envelope.Width, 6)).ToArray())
        ' A straight line has no rectangle of any area.
        Assert.True(pRunner.ET_BoundingRectangleGraphics(pLayer.FeatureClass.Search(Nothing, False), "", 2, s.Application))
        ' Only one rectangle is added, for feature 0: 10 long and 1 high, area 10.
        Assert.Equal(3, s.Graphics.Count)
        Assert.Equal(10, Area(s.Graphics(2)), 6)
        ' No buffer at a distance of zero.
        Assert.False(pRunner.ET_BufferGraphics(pLayer.FeatureClass.Search(Nothing, False), "", 2, 0, s.Application))
        Assert.Equal(3, s.Graphics.Count)
    End Sub

    <Fact>
    Public Sub AHolesHullIsNotAPartsHull()
        ' A square with a triangular hole.
        Dim pLayer = s.AddLayer("pg", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0), (2 2, 4 2, 4 4, 2 2))"})
        Dim pRunner As New GenFunRuntime.TGTEGenFunRun
        ' The single graphic is the outer square's hull, area 100, and the hole adds no hull of
        ' its own.
        Assert.True(pRunner.ET_ConvexGraphics(pLayer.FeatureClass.Search(Nothing, False), "", 1, s.Application, False))
        Assert.Equal(100, Area(Assert.Single(s.Graphics)), 6)
    End Sub

End Class
