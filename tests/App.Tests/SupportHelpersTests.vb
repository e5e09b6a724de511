Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' The rules the commands rest on when they ask GeoHelper and EditorAccess, asked as the commands
''' ask them: the box tracked in map coordinates, tagged and projected into the class's reference.
''' </summary>
Public Class SupportHelpersTests

    ''' <summary>
    ''' Builds the fixture every test here starts from: two 10 by 10 squares sharing the edge x =
    ''' 10, a third square far off at 50..60, and a NAME of "a", "b", "c". The layer comes back
    ''' through ByRef, and the session's application is put on MapSession for helpers that take no
    ''' map argument, such as ETGetLayerByName.
    ''' </summary>
    Private Shared Function NewSession(ByRef layer As FeatureLayer) As ArcMapHost.HostSession
        Dim s As New ArcMapHost.HostSession()
        layer = s.AddLayer("Parcels", esriGeometryType.esriGeometryPolygon,
                           {"POLYGON((0 0,10 0,10 10,0 10,0 0))", "POLYGON((10 0,20 0,20 10,10 10,10 0))", "POLYGON((50 50,60 50,60 60,50 60,50 50))"},
                           {"NAME"}, {New Object() {"a"}, New Object() {"b"}, New Object() {"c"}})
        MapSession.MxApplication = s.Application
        Return s
    End Function

    ''' <summary>
    ''' Builds the search box the way the commands do: the corners are read in the map's reference,
    ''' tagged with it, then projected into the layer's reference before any query.
    ''' </summary>
    Private Shared Function Box(ByVal s As ArcMapHost.HostSession, ByVal layer As FeatureLayer, ByVal xmin As Double, ByVal ymin As Double, ByVal xmax As Double, ByVal ymax As Double) As IEnvelope
        Dim env As New EnvelopeClass()
        env.PutCoords(xmin, ymin, xmax, ymax)
        env.SpatialReference = s.Map.SpatialReference
        env.Project(layer.SpatialReference)
        Return env
    End Function

    ''' <summary>
    ''' Drains the cursor into a list in the order it hands features out, so the cursor cannot be
    ''' read again afterwards.
    ''' </summary>
    Private Shared Function Oids(ByVal cursor As IFeatureCursor) As List(Of Integer)
        Dim list As New List(Of Integer)
        Dim f = cursor.NextFeature()
        While f IsNot Nothing
            list.Add(f.OID)
            f = cursor.NextFeature()
        End While
        Return list
    End Function

    <Fact>
    Public Sub CountsCursorsSelectionAndLayerLookupKeepTheirRules()
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer)
        Dim fc = layer.FeatureClass
        Dim sr = layer.SpatialReference
        ' OIDs in the session's feature order: all(0) and all(1) are the adjacent squares, and
        ' all(2) is the far one.
        Dim all = s.Features(layer).Select(Function(f) f.OID).ToList()

        ' A box over the shared boundary meets both polygons; the cursor walks the counted ones,
        ' in the same order, whether it is the search or the update cursor.
        Dim env = Box(s, layer, 9, 4, 11, 6)
        ' The box 9..11 by 4..6 straddles x = 10, so it meets both squares and misses the one at
        ' 50..60.
        Assert.Equal(2, GeoHelper.CountFeatures(env, fc, sr, ResourceStrings.GetString(266)))
        ' The search and update cursors differ only in the last resource string, and both must
        ' give the same OIDs in the same order.
        Assert.Equal(all.Take(2), Oids(GeoHelper.GetFeatureCursor(env, fc, sr, ResourceStrings.GetString(266), ResourceStrings.GetString(287))))
        Assert.Equal(all.Take(2), Oids(GeoHelper.GetFeatureCursor(env, fc, sr, ResourceStrings.GetString(266), ResourceStrings.GetString(474))))

        ' A box that meets nothing gives 0 and a cursor that holds nothing, as a search does.
        env = Box(s, layer, 30, 30, 40, 40)
        Assert.Equal(0, GeoHelper.CountFeatures(env, fc, sr, ResourceStrings.GetString(266)))
        ' An empty result still gives a cursor object, not Nothing; only its first NextFeature is
        ' Nothing.
        Assert.Null(GeoHelper.GetFeatureCursor(env, fc, sr, ResourceStrings.GetString(266), ResourceStrings.GetString(474)).NextFeature())

        ' The selection cursor hands back the count; no selection gives no cursor.
        Dim count As Integer = -1
        ' count starts at -1 so the assertion proves the method writes 0 back, even though it
        ' returns no cursor.
        Assert.Null(GeoHelper.GetSelectedFeatures(count, sr, layer, ResourceStrings.GetString(287)))
        Assert.Equal(0, count)
        ' Selects only the far square, so a cursor over the whole layer would show up as a wrong
        ' list.
        s.Select(layer, all(2))
        Assert.Equal({all(2)}, Oids(GeoHelper.GetSelectedFeatures(count, sr, layer, ResourceStrings.GetString(287))))
        Assert.Equal(1, count)

        ' A layer name that is not in the map gives Nothing.
        Assert.Same(layer, GeoHelper.ETGetLayerByName("Parcels"))
        Assert.Null(GeoHelper.ETGetLayerByName("Roads"))
        Assert.False(GeoHelper.IsLayerInArcMap("Roads"))
    End Sub

    <Fact>
    Public Sub LicenceCheckSaysNoWithoutALicence()
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer)
        ' Each of these resource strings is refused by all three overloads while the session holds
        ' no licence.
        For Each id In {3078, 2053, 1146, 4537, 64}
            Assert.False(GeoHelper.CheckLicense(ResourceStrings.GetString(id)))
            Assert.False(GeoHelper.CheckLicense(ResourceStrings.GetString(id), False, False))
            Assert.False(GeoHelper.CheckLicense(ResourceStrings.GetString(id), layer))
        Next
    End Sub

    <Fact>
    Public Sub SelectedShapesAreMovedOrCopiedByTheDragVector()
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer)
        ' OID of the square at 0..10, the only feature this test moves.
        Dim first = s.Features(layer)(0).OID
        ' Only the drag vector counts: from a to b is (+30, -40), whatever a's own position.
        Dim a As New ESRI.ArcGIS.Geometry.Point() With {.X = 100, .Y = 200}
        Dim b As New ESRI.ArcGIS.Geometry.Point() With {.X = 130, .Y = 160}

        s.StartEditing(layer)
        ' With nothing selected the move reports False and changes no shape.
        Assert.False(EditorAccess.ETMoveShape(a, b, s.Map))
        s.Select(layer, first)

        Assert.True(EditorAccess.ETMoveShape(a, b, s.Map))
        ' The square 0..10 shifted by (30, -40) covers x 30..40 and y -40..-30.
        Assert.Equal(New Double() {30, -40, 40, -30}, Bounds(s.Features(layer)(0)))

        ' The second call with the same vector leaves the moved square where it is and appends a
        ' fourth feature shifted by the vector again (60..70, -80..-70). That feature carries the
        ' moved square's NAME "a".
        Assert.True(EditorAccess.atv(a, b, s.Map))
        Dim after = s.Features(layer)
        Assert.Equal(4, after.Count)
        Assert.Equal(New Double() {30, -40, 40, -30}, Bounds(after(0)))
        Assert.Equal(New Double() {60, -80, 70, -70}, Bounds(after(3)))
        Assert.Equal("a", after(3).Value(after(3).Fields.FindField("NAME")))
    End Sub

    <Fact>
    Public Sub EditChecksThatAreNoLicenceFollowTheEditSession()
        Dim layer As FeatureLayer = Nothing
        Dim s = NewSession(layer)
        Dim deleteVertices = s.CreateCommand(Of EvdaTo.ETDeleteVerices)()
        Dim removeDuplicates = s.CreateCommand(Of EvdaTo.ETRemoveDupPolylines)()
        s.StartEditing(layer)
        Assert.True(deleteVertices.Enabled)
        Assert.True(removeDuplicates.Enabled)
        ' The edit session ends without saving, after which the duplicate-line command turns off.
        s.StopEditing(False)
        Assert.False(removeDuplicates.Enabled)

        ' With no edit session, the bounding-circle command is enabled once the search-layer box
        ' names a layer in the map.
        MapSession.Session.cmbSearchLayer.Text = "Parcels"
        Assert.True(s.CreateCommand(Of EvdaTo.ETBoundingCircleGraphics)().Enabled)
    End Sub

    ''' <summary>
    ''' Reads a feature's extent through its NTS form as {MinX, MinY, MaxX, MaxY}, so the arrays
    ''' above compare directly.
    ''' </summary>
    Private Shared Function Bounds(ByVal f As IFeature) As Double()
        Dim e = GeometryBase.NtsOf(f.Shape).EnvelopeInternal
        Return {e.MinX, e.MinY, e.MaxX, e.MaxY}
    End Function
End Class
