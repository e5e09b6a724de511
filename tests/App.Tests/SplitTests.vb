Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' The split tools cut the clicked line where each says, or the clicked polygon to leave a typed
''' area on one side; the explode tool and command give each part of a multipart feature its own
''' feature. Every piece keeps the original's attributes, and the original keeps its object id.
''' </summary>
Public Class SplitTests

    Private Shared Function NewSession(ByRef layer As FeatureLayer, ByVal kind As esriGeometryType, ParamArray wkts As String()) As ArcMapHost.HostSession
        Dialogs.Reset()
        Dim s As New ArcMapHost.HostSession()
        layer = s.AddLayer("L", kind, wkts, {"NAME"}, wkts.Select(Function(w, i) New Object() {"n" & i}))
        s.StartEditing(layer)
        Return s
    End Function

    ''' <summary>The sizes (lengths or areas) of the features named "n0", rounded, in object id order.</summary>
    Private Shared Function Sizes(ByVal s As ArcMapHost.HostSession, ByVal layer As FeatureLayer, Optional ByVal name As String = "n0") As Double()
        Return s.Features(layer).Where(Function(f) CStr(f.Value(2)) = name).
            Select(Function(f) Math.Round(If(TypeOf f.Shape Is IArea, CType(f.Shape, IArea).Area, CType(f.Shape, ICurve).Length), 1)).ToArray()
    End Function

    ''' <summary>Clicks the line LINESTRING(0 0,10 0,10 10,20 10) (length 30) with the tool.</summary>
    Private Shared Function SplitLine(Of T As ESRI.ArcGIS.ADF.BaseClasses.BaseTool)(ByVal x As Double, ByVal y As Double, Optional ByVal sDistance As String = Nothing) As Double()
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer, esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,10 0,10 10,20 10)", "LINESTRING(0 30,20 30)")
        If sDistance IsNot Nothing Then AnswerDistance(sDistance)
        Dim oid = s.Features(layer)(0).OID
        Dim tool = s.CreateCommand(Of T)()
        tool.OnClick()
        s.Click(tool, x, y)
        Assert.Equal({20.0}, Sizes(s, layer, "n1"))
        Assert.Equal(oid, s.Features(layer)(0).OID)
        Return Sizes(s, layer)
    End Function

    Private Shared Sub AnswerDistance(ByVal sDistance As String)
        Dialogs.Answer(Of ValueInputForm)(Sub(f)
                                              f.ValueTextBox.Text = sDistance
                                              f.OkButton.PerformClick()
                                          End Sub)
    End Sub

    <Fact>
    Public Sub SplitAllVerticesCutsTheLineAtEveryVertex()
        Assert.Equal({10.0, 10.0, 10.0}, SplitLine(Of EvdaTo.ETSplitAllVertices)(5, 0))
    End Sub

    <Fact>
    Public Sub SplitMiddleCutsTheLineAtHalfItsLengthAlsoWithNoFuzzySet()
        ' With no fuzzy tolerance set, the tool takes the edit layer's own.
        Dim dFuzzy = SettingsAccessor.Settings.Fuzzy
        SettingsAccessor.Settings.Fuzzy = 0
        Try
            Assert.Equal({15.0, 15.0}, SplitLine(Of EvdaTo.ETSplitMiddle)(5, 0))
        Finally
            SettingsAccessor.Settings.Fuzzy = dFuzzy
        End Try
    End Sub

    <Fact>
    Public Sub SplitPointCutsTheLineAtThePointNearestTheClick()
        Assert.Equal({25.0, 5.0}, SplitLine(Of EvdaTo.ETSplitPoint)(15, 10))
    End Sub

    <Fact>
    Public Sub SplitVertexCutsTheLineAtTheVertexNearestTheClick()
        ' The click lies on the second segment, 1 from the vertex at (10 0).
        Assert.Equal({10.0, 20.0}, SplitLine(Of EvdaTo.ETSplitVertex)(10, 1))
    End Sub

    <Fact>
    Public Sub SplitDistanceCutsAtTheTypedDistanceFromTheStartAndRefusesZero()
        Assert.Equal({4.0, 26.0}, SplitLine(Of EvdaTo.ETSplitDistance)(5, 0, "4"))

        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer, esriGeometryType.esriGeometryPolyline, "LINESTRING(0 0,30 0)")
        Dim tool = s.CreateCommand(Of EvdaTo.ETSplitDistance)()
        AnswerDistance("0")
        s.Click(tool, 5, 0)
        Assert.Equal({clsStringsR.EE_Error_SplitDistance005}, Dialogs.Messages)
        Assert.Equal({30.0}, Sizes(s, layer))
    End Sub

    <Fact>
    Public Sub SplitPolygonByAreaLeavesTheTypedAreaOnTheChosenSideAndWorksAgainAfterDeactivation()
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer, esriGeometryType.esriGeometryPolygon, "POLYGON((0 0,10 0,10 10,0 10,0 0))")
        Dim tool = s.CreateCommand(Of EvdaTo.ETSplitPolygonByArea)()
        Try
            tool.OnClick()
            ' The first click brings up the dialog with the total; nothing is typed yet.
            s.Click(tool, 5, 5)
            Dim form = MapSession.CommandHandler
            Assert.True(form.Visible)
            Assert.Equal(100.0, CDbl(form.TotalAreaLabel.Text))
            Assert.Equal({100.0}, Sizes(s, layer))
            form.RequiredTextBox.Text = "150"
            form.PrecisionTextBox.Text = "0.0001"
            s.Click(tool, 5, 5)
            Assert.Equal({ResourceStrings.GetString(59734)}, Dialogs.Messages)
            form.RequiredTextBox.Text = "30"
            form.PrecisionTextBox.Text = "0.0001"
            s.Click(tool, 5, 5)
            Assert.Equal({30.0, 70.0}, Sizes(s, layer))
            Assert.Equal(3.0, s.Features(layer)(0).Shape.Envelope.Width, 3)

            ' Switching the tool off closes the dialog; switching it on again makes a new one.
            tool.Deactivate()
            tool.OnClick()
            form = MapSession.CommandHandler
            form.PercentOption.Checked = True
            form.TopOption.Checked = True
            form.RequiredTextBox.Text = "50"
            form.PrecisionTextBox.Text = "0.0001"
            s.Click(tool, 8, 5)
            Assert.Equal({30.0, 35.0, 35.0}, Sizes(s, layer))
            Assert.Equal(5.0, s.Features(layer)(1).Shape.Envelope.Height, 3)
        Finally
            tool.Deactivate()
        End Try
    End Sub

    <Fact>
    Public Sub ExplodeToolGivesEachPartOfTheFeaturesInTheBoxItsOwnFeatureWithItsHoles()
        ' A shell with a hole, an island in that hole and a second shell; a single part beside.
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer, esriGeometryType.esriGeometryPolygon,
            "MULTIPOLYGON(((0 0,10 0,10 10,0 10,0 0),(2 2,8 2,8 8,2 8,2 2)),((4 4,6 4,6 6,4 6,4 4)),((20 0,30 0,30 10,20 10,20 0)))",
            "POLYGON((40 0,50 0,50 10,40 10,40 0))")
        Dim tool = s.CreateCommand(Of EvdaTo.ETExplode)()
        s.Drag(tool, {{-1, -1}, {51, 11}})
        Assert.Equal({64.0, 4.0, 100.0}, Sizes(s, layer))
        Assert.Equal({100.0}, Sizes(s, layer, "n1"))
    End Sub

    <Fact>
    Public Sub ExplodeCommandExplodesTheSelectionAndSaysWhenNothingIsSelected()
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer, esriGeometryType.esriGeometryPolyline, "MULTILINESTRING((0 0,10 0),(0 5,4 5))", "MULTILINESTRING((0 9,10 9),(0 8,1 8))")
        Dim command = s.CreateCommand(Of EvdaTo.ETExplodeCommand)()
        command.OnClick()
        Assert.Equal({ResourceStrings.GetString(5219)}, Dialogs.Messages)
        s.Select(layer, s.Features(layer)(0).OID)
        command.OnClick()
        Assert.Equal({10.0, 4.0}, Sizes(s, layer))
        Assert.Equal({11.0}, Sizes(s, layer, "n1"))
    End Sub

    <Fact>
    Public Sub LineSplitsSkipPlacesAtTheEndsAndOtherModesAndCutMultipartLinesAtTheirParts()
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer, esriGeometryType.esriGeometryPolyline, "MULTILINESTRING((0 0,5 0,10 0),(20 0,30 0))")
        Dim run As New GenFunRuntime.TGTEGenFunRun
        Dim split = Function(sMode As String, x As Double, dValue As Double) run.ET_SplitInPoint2(layer, layer.FeatureClass.Search(Nothing, False),
            New ESRI.ArcGIS.Geometry.Point() With {.X = x, .Y = 0}, New InvalidArea(), sMode, 0.001, Nothing, Nothing, Nothing, s.Application, False, dValue)
        Assert.False(split(ResourceStrings.GetString(1), 5, 0))
        Assert.False(split(clsStringsR.ET_SplitDistance_Title, 0, 25))
        Assert.False(split(ResourceStrings.GetString(9170), 0.0005, 0))
        Assert.Equal({20.0}, Sizes(s, layer))
        Assert.True(split(ResourceStrings.GetString(54346), 0, 0))
        Assert.Equal({5.0, 5.0, 10.0}, Sizes(s, layer))
    End Sub

    <Fact>
    Public Sub AreaLineLiesParallelToEachSideAndPolygonSplitFailsWithoutHarm()
        Dim pRect As IPolygon = ArcMapHost.HostSession.Shape("POLYGON((0 0,10 0,10 20,0 20,0 0))", esriGeometryType.esriGeometryPolygon)
        Dim run As New GenFunRuntime.TGTEGenFunRun
        ' A quarter of the area by each side, in percent; the side's part lies left of the line.
        Dim expected = {({59641, 2.5, 0.0}), ({59650, 7.5, 0.0}), ({59661, 0.0, 5.0}), ({59668, 0.0, 15.0})}
        For Each e In expected
            Dim pLine = run.ET_FindSplitAreaLine(pRect, ResourceStrings.GetString(CInt(e(0))), False, 25, 0.0001, "", "", Nothing)
            If e(1) > 0 Then Assert.Equal(e(1), pLine.FromPoint.X, 3) Else Assert.Equal(e(2), pLine.FromPoint.Y, 3)
            Dim pLeft As IGeometry = Nothing, pRight As IGeometry = Nothing
            CType(pRect, ITopologicalOperator).Cut(pLine, pLeft, pRight)
            Assert.Equal(50, CType(pLeft, IArea).Area, 3)
        Next
        ' A precision as wide as the area takes the first line tried; no side gives no line.
        Assert.Equal(5.0, run.ET_FindSplitAreaLine(pRect, ResourceStrings.GetString(59641), True, 30, 100, "", "", Nothing).FromPoint.X, 3)
        Assert.Null(run.ET_FindSplitAreaLine(pRect, "", True, 30, 1, "", "", Nothing))

        ' A line that misses the polygon, or an object id not in the layer, splits nothing.
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer, esriGeometryType.esriGeometryPolygon, "POLYGON((0 0,10 0,10 20,0 20,0 0))")
        Dim pMiss As IPolyline = ArcMapHost.HostSession.Shape("LINESTRING(50 0,50 20)", esriGeometryType.esriGeometryPolyline)
        Assert.False(run.ET_SplitPolygon2(layer, 1, pMiss, New InvalidArea(), s.Application))
        Assert.False(run.ET_SplitPolygon2(layer, 9, pMiss, New InvalidArea(), s.Application))
        Assert.Equal({200.0}, Sizes(s, layer))
    End Sub

    <Fact>
    Public Sub ExplodeGivesEachPointOfAMultipointItsOwnFeature()
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer, esriGeometryType.esriGeometryMultipoint, "MULTIPOINT((0 0),(5 5),(9 1))")
        Assert.True(New GenFunRuntime.TGTEGenFunRun().ET_Explode(layer, layer.FeatureClass.Search(Nothing, False), 1, New InvalidArea(), Nothing, s.Application))
        Assert.Equal({1, 1, 1}, s.Features(layer).Select(Function(f) CType(f.Shape, IPointCollection).PointCount))
        Assert.Equal({"n0", "n0", "n0"}, s.Features(layer).Select(Function(f) CStr(f.Value(2))))
    End Sub
End Class
