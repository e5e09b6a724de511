Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' Selecting by a dragged box, circle, polygon or line; copying a source layer's features into the
''' edit layer (from a box or the selection); reading and pasting attributes; and the engine's rules
''' for shapes and values those jobs rest on.
''' </summary>
Public Class SelectCopyTests
    ''' <summary>
    ''' The session is built in the constructor, after the dialog stub is reset.
    ''' </summary>
    Private ReadOnly s As ArcMapHost.HostSession
    Private ReadOnly parcels, roads, lots As FeatureLayer
    ''' <summary>
    ''' VB runs field initialisers in declaration order, so settings is assigned before the three
    ''' saved values are read from it.
    ''' </summary>
    Private ReadOnly settings As Global.My.MySettings = SettingsAccessor.Settings
    Private ReadOnly oldSelection As String = settings.Selection_Layer
    Private ReadOnly oldSource As String = settings.Source_Layer
    Private ReadOnly oldBuffer As Double = settings.Buffer_Distance

    ''' <summary>
    ''' Parcels holds three 10 by 10 squares along y 0 to 10, named a, b and c. Roads holds two
    ''' lines at y 20, named r1 and r2. Lots holds squares at y 30 to 40, and l3 has a null OWNER.
    ''' </summary>
    Public Sub New()
        Dialogs.Reset()
        s = New ArcMapHost.HostSession()
        parcels = s.AddLayer("Parcels", esriGeometryType.esriGeometryPolygon,
                             {"POLYGON((0 0,10 0,10 10,0 10,0 0))", "POLYGON((20 0,30 0,30 10,20 10,20 0))", "POLYGON((40 0,50 0,50 10,40 10,40 0))"},
                             {"NAME", "OWNER"}, {New Object() {"a", "o"}, New Object() {"b", "o"}, New Object() {"c", "o"}})
        roads = s.AddLayer("Roads", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 20,10 20)", "LINESTRING(20 20,30 20)"},
                           {"NAME"}, {New Object() {"r1"}, New Object() {"r2"}})
        lots = s.AddLayer("Lots", esriGeometryType.esriGeometryPolygon,
                          {"POLYGON((0 30,10 30,10 40,0 40,0 30))", "POLYGON((20 30,30 30,30 40,20 40,20 30))", "POLYGON((40 30,50 30,50 40,40 40,40 30))"},
                          {"NAME", "OWNER", "ZONE"}, {New Object() {"l1", "x1", "z"}, New Object() {"l2", "x2", "z"}, New Object() {"l3", DBNull.Value, "z"}})
    End Sub

    ''' <summary>
    ''' Writes back and saves the three settings a test may change. Each test calls it from Finally.
    ''' </summary>
    Private Sub Restore()
        settings.Selection_Layer = oldSelection
        settings.Source_Layer = oldSource
        settings.Buffer_Distance = oldBuffer
        settings.Save()
    End Sub

    ''' <summary>
    ''' Returns the NAME of each feature, in the layer's feature order.
    ''' </summary>
    Private Function Names(ByVal layer As IFeatureLayer) As String()
        Return s.Features(layer).Select(Function(f) CStr(f.Value(f.Fields.FindField("NAME")))).ToArray()
    End Function

    ''' <summary>
    ''' Reads the layer's selection set through a cursor and returns the names sorted, so the order
    ''' of selection does not matter to the asserts.
    ''' </summary>
    Private Shared Function Selected(ByVal layer As IFeatureLayer) As String()
        Dim pCursor As ICursor = Nothing
        CType(layer, IFeatureSelection).SelectionSet.Search(Nothing, False, pCursor)
        Dim pFeatures = GenFunRuntime.TGTEGenFunRun.FeaturesOf(CType(pCursor, IFeatureCursor))
        Return pFeatures.Select(Function(f) CStr(f.Value(f.Fields.FindField("NAME")))).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub BoxSelectsWhatItMeetsOrWithTheRightButtonWhatItContainsShiftAdds()
        Try
            ' The selection layer is set to a marker string. Parcels is then edited, and the box
            ' selects in parcels.
            settings.Selection_Layer = ResourceStrings.MsgIn(51880)
            s.StartEditing(parcels)
            Dim tool = s.CreateCommand(Of EvdaTo.ETSelectByBox)()
            ' The box from (5 5) to (25 8) meets a (x 0 to 10) and b (x 20 to 30), but not c at x
            ' 40 to 50.
            s.Drag(tool, {{5, 5}, {25, 8}})
            Assert.Equal({"a", "b"}, Selected(parcels))
            ' With the right button only what lies wholly inside counts. Only a fits in (-1 -1) to
            ' (25 11); b reaches past x 25.
            s.Drag(tool, {{-1, -1}, {25, 11}}, button:=2)
            Assert.Equal({"a"}, Selected(parcels))
            ' With shift, c is added to the existing selection of a instead of replacing it.
            s.Drag(tool, {{45, 5}, {46, 6}}, shift:=1)
            Assert.Equal({"a", "c"}, Selected(parcels))
            Assert.Empty(Dialogs.Messages)

            ' With the layer hidden, the drag posts one message and leaves the selection as it
            ' was.
            parcels.Visible = False
            s.Drag(tool, {{25, 5}, {26, 6}})
            Assert.Equal({ResourceStrings.MsgIn(52025)}, Dialogs.Messages)
            Assert.Equal({"a", "c"}, Selected(parcels))
        Finally
            Restore()
        End Try
    End Sub

    <Fact>
    Public Sub CircleSelectsInTheNamedLayerAndANameGoneFallsBackToTheEditLayer()
        Try
            settings.Selection_Layer = "Roads"
            Dim tool = s.CreateCommand(Of EvdaTo.ETSelectByCircle)()
            ' This circle reaches r2, which runs at y 20 from x 20 to 30, but not r1, which ends
            ' at x 10.
            s.Drag(tool, {{25, 22}, {25, 25}})
            Assert.Equal({"r2"}, Selected(roads))

            ' Without an edit session there is no edit layer to fall back on.
            settings.Selection_Layer = "Gone"
            ' The named layer is absent and no edit session is open. A message is posted and the
            ' setting is replaced by the marker string.
            s.Drag(tool, {{5, 5}, {5, 6}})
            Assert.Equal({ResourceStrings.GetString(51966)}, Dialogs.Messages)
            Assert.Equal(ResourceStrings.GetString(51880), settings.Selection_Layer)
        Finally
            Restore()
        End Try
    End Sub

    <Fact>
    Public Sub PolygonSelectsWhatItMeetsInTheEditLayerOnlyWhileEditing()
        Try
            settings.Selection_Layer = ResourceStrings.atr(51880)
            Dim tool = s.CreateCommand(Of EvdaTo.ETSelectByPolygon)()
            ' Before editing, the polygon posts a message and selects nothing. While editing, the
            ' same polygon spans x 5 to 25 and selects a and b.
            s.Drag(tool, {{5, -5}, {25, -5}, {25, 5}, {5, 5}})
            Assert.Equal({ResourceStrings.atr(51966)}, Dialogs.Messages)
            Assert.Empty(Selected(parcels))

            s.StartEditing(parcels)
            s.Drag(tool, {{5, -5}, {25, -5}, {25, 5}, {5, 5}})
            Assert.Equal({"a", "b"}, Selected(parcels))
        Finally
            Restore()
        End Try
    End Sub

    <Fact>
    Public Sub PolylineTakesTheSiblingsEditLayerMarkerAsItsOwn()
        Try
            ' The other three tools store their marker; this one resolves no layer by it, so it
            ' falls back to the edit layer and stores its own marker, which the others read back as
            ' a name that resolves to nothing and so also as the edit layer.
            settings.Selection_Layer = ResourceStrings.GetString(51880)
            s.StartEditing(parcels)
            Dim tool = s.CreateCommand(Of EvdaTo.ETSelectByPolyline)()
            ' The line from (25 5) to (45 5) crosses b and c.
            s.Drag(tool, {{25, 5}, {45, 5}})
            Assert.Equal({"b", "c"}, Selected(parcels))
            Assert.Equal(ToolTexts.ResFTMerge, settings.Selection_Layer)
            Dim box = s.CreateCommand(Of EvdaTo.ETSelectByBox)()
            ' The box tool reads the new marker and still selects in the edit layer; its box meets
            ' only a.
            s.Drag(box, {{5, 5}, {6, 6}})
            Assert.Equal({"a"}, Selected(parcels))

            ' After editing stops, each tool posts its own message. The asserted order is the
            ' polyline tool's first, then the box tool's.
            s.StopEditing(False)
            s.Drag(tool, {{25, 5}, {45, 5}})
            s.Drag(box, {{5, 5}, {6, 6}})
            Assert.Equal({ToolTexts.ResMustBeInEditMode1, ResourceStrings.MsgIn(51966)}, Dialogs.Messages)
        Finally
            Restore()
        End Try
    End Sub

    <Fact>
    Public Sub SelectAndCopyBuffersTheBoxedSourceLinesIntoTheEditLayerInOneOperation()
        Try
            ' The source is Roads and the buffer distance is 1, so a copied line becomes a polygon
            ' around it.
            settings.Source_Layer = "Roads"
            settings.Buffer_Distance = 1
            s.StartEditing(parcels)
            Dim tool = s.CreateCommand(Of EvdaTo.ETSelectAndCopy)()
            ' No licence entry: disabled even while editing; the test goes on behind the check.
            Assert.False(tool.Enabled)
            tool.OnClick()
            ' The box from (18 18) to (32 22) takes only r2. Buffering this 10-long line by 1
            ' gives 20 plus a full disc, 20 + π ≈ 23.14. The lower bound of 23 allows for an arc
            ' drawn with few points.
            s.Drag(tool, {{18, 18}, {32, 22}})
            ' The copy carries NAME r2 into parcels.
            Assert.Equal({"a", "b", "c", "r2"}, Names(parcels))
            Dim pCopy = s.Features(parcels).Last()
            Assert.InRange(CType(pCopy.Shape, IArea).Area, 23.0, 20 + Math.PI)
            ' The copied source feature stays selected.
            Assert.Equal({"r2"}, Selected(roads))
            Assert.Equal(ResourceStrings.ReadResString(50751), s.Editor.LastOperation)
            Assert.Empty(Dialogs.Messages)

            ' "<None>" names no source layer. The drag posts one message and copies nothing.
            settings.Source_Layer = "<None>"
            s.Drag(tool, {{-2, 18}, {12, 22}})
            Assert.Single(Dialogs.Messages)
            Assert.Equal(4, s.Features(parcels).Count)
        Finally
            Restore()
        End Try
    End Sub

    <Fact>
    Public Sub CopyFromLayerCopiesTheSourceSelectionButNotFromTheEditLayerItself()
        Try
            ' l1 and l3 are selected in Lots before the edit session starts.
            s.Select(lots, s.Features(lots)(0).OID, s.Features(lots)(2).OID)
            s.StartEditing(parcels)
            Dim command = s.CreateCommand(Of EvdaTo.ETCopyFromLayerCommand)()
            Dialogs.Answer(Of PromptDialog)(Sub(f)
                                                f.ValueCombo.Text = "Lots"
                                                f.OkButton.PerformClick()
                                            End Sub)
            command.OnClick()
            ' l1 and l3 are appended as features 3 and 4. OWNER x1 comes over with l1.
            Assert.Equal({"a", "b", "c", "l1", "l3"}, Names(parcels))
            Assert.Equal("x1", s.Features(parcels)(3).Value(s.Features(parcels)(3).Fields.FindField("OWNER")))
            Assert.Equal(ResourceStrings.GetString(12067), s.Editor.LastOperation)
            ' The layer chosen in the prompt is kept as the source setting.
            Assert.Equal("Lots", settings.Source_Layer)

            ' Choosing the edit layer itself as the source posts a message and adds nothing.
            Dialogs.Answer(Of PromptDialog)(Sub(f)
                                                f.ValueCombo.Text = "Parcels"
                                                f.OkButton.PerformClick()
                                            End Sub)
            command.OnClick()
            Assert.Equal({ResourceStrings.GetString(11925)}, Dialogs.Messages)
            Assert.Equal(5, s.Features(parcels).Count)
        Finally
            Restore()
        End Try
    End Sub

    <Fact>
    Public Sub CopyAttributesReadsTheTickedSourceValuesAndTheEditLayerLocksTheTarget()
        Dim tool = s.CreateCommand(Of EvdaTo.ETCopyAttributes)()
        tool.OnClick()
        ' The command's window is reached through MapSession.ExtentHandler.
        Dim form = MapSession.ExtentHandler
        Try
            Assert.True(form.Visible)
            form.SourceComboBox.SelectedItem = "Lots"
            form.TargetComboBox.Text = "Parcels"
            ' In the grid, cell 2 of a row is the tick box and cell 3 shows the value read from
            ' the source.
            Dim owner = form.AttributeGrid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells(0).Value) = "OWNER")
            owner.Cells(2).Value = True
            ' A right click at (5 35) lies in l1 and reads x1. At (45 35) it lies in l3, whose
            ' null OWNER shows as the resource string that the paste test writes back as null.
            s.Click(tool, 5, 35, button:=2)
            Assert.Equal("x1", owner.Cells(3).Value)
            s.Click(tool, 45, 35, button:=2)
            Assert.Equal(ResourceStrings.GetString(487), owner.Cells(3).Value)
            Assert.Empty(Dialogs.Messages)

            ' While editing, the target is fixed to the edit layer. Once editing stops, the target
            ' is enabled again and empty.
            s.StartEditing(parcels)
            Assert.False(form.TargetComboBox.Enabled)
            Assert.Equal("Parcels", form.TargetComboBox.Text)
            s.StopEditing(False)
            Assert.True(form.TargetComboBox.Enabled)
            Assert.Equal("", form.TargetComboBox.Text)
        Finally
            ' The form is closed in Finally so no window outlives the test.
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub CopyTurnsShapesIntoTheTargetsKindAndCarriesSameNamedValues()
        Dim run As New GenFunRuntime.TGTEGenFunRunClass()
        ' l2's square has a perimeter of 4 × 10 = 40, the length its copy must have in the line
        ' layer.
        s.Select(lots, s.Features(lots)(1).OID)
        ' Polygons into a line layer come as their boundary, with the fields the target shares.
        Assert.True(run.ET_CopySelectedFromLayer(roads, "Lots", New InvalidArea(), Nothing, "", "", "", "0", 1, s.Application, False, 1))
        Dim pLine = s.Features(roads).Last()
        Assert.Equal(40, CType(pLine.Shape, IPolyline).Length, 6)
        Assert.Equal("l2", pLine.Value(pLine.Fields.FindField("NAME")))

        ' Lines into a polygon layer need a positive buffer distance; a source not in the map and
        ' an empty selection copy nothing.
        s.Select(roads, s.Features(roads)(0).OID)
        ' The only argument that differs from the call below is 0 against 1. With 0, the lines are
        ' not copied into parcels.
        Assert.False(run.ET_CopySelectedFromLayer(parcels, "Roads", New InvalidArea(), Nothing, "", "", "", "0", 0, s.Application, False, 1))
        Assert.False(run.ET_CopySelectedFromLayer(parcels, "Gone", New InvalidArea(), Nothing, "", "", "", "0", 1, s.Application, False, 1))
        ' Select with no IDs clears the Lots selection, so this last call has nothing to copy.
        s.Select(lots)
        Assert.False(run.ET_CopySelectedFromLayer(parcels, "Lots", New InvalidArea(), Nothing, "", "", "", "0", 1, s.Application, False, 1))
        Assert.Equal(3, s.Features(parcels).Count)
    End Sub

    <Fact>
    Public Sub PasteWritesTheNamedFieldsTheNullMarkerAsNullAndLeavesUnreadableValues()
        Dim run As New GenFunRuntime.TGTEGenFunRunClass()
        ' A double field AREA is added and left unset on every feature.
        CType(parcels.FeatureClass, FeatureClass).AddField(New Field("AREA", esriFieldType.esriFieldTypeDouble))
        Dim iArea = parcels.FeatureClass.FindField("AREA"), iOwner = parcels.FeatureClass.FindField("OWNER")
        ' NAME gets "n" and OWNER the null marker. AREA gets "abc", which is not a number, and
        ' NONE is not a field.
        Dim values As New Dictionary(Of String, String) From {
            {"NAME", "n"}, {"OWNER", ResourceStrings.GetString(487)}, {"AREA", "abc"}, {"NONE", "x"}}
        Dim pFilter As New QueryFilter() With {.WhereClause = "NAME = 'b'"}
        ' Only feature b matches the filter. It becomes n, OWNER becomes DBNull, and AREA stays
        ' unset because "abc" could not be stored.
        Assert.True(run.ET_PasteAttributes(parcels, parcels.FeatureClass.Search(pFilter, False), New InvalidArea(), values, False, s.Application))
        Assert.Equal({"a", "n", "c"}, Names(parcels))
        Assert.IsType(Of DBNull)(s.Features(parcels)(1).Value(iOwner))
        Assert.Null(s.Features(parcels)(1).Value(iArea))

        ' "2.5" parses into the double field. Feature a, outside the filter, keeps OWNER o.
        values("AREA") = "2.5"
        pFilter.WhereClause = "NAME = 'n'"
        Assert.True(run.ET_PasteAttributes(parcels, parcels.FeatureClass.Search(pFilter, False), New InvalidArea(), values, False, s.Application))
        Assert.Equal(2.5, s.Features(parcels)(1).Value(iArea))
        Assert.Equal("o", s.Features(parcels)(0).Value(iOwner))
    End Sub
End Class
