Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' The polygon clean (ETCleanPolygonsCommand): multipart polygons are exploded first, then near
''' duplicates and sliver overlaps within the fuzzy tolerance are cleaned, in one operation.
''' </summary>
Public Class CleanPolygonsTests

    <Fact>
    Public Sub CleaningPolygonsExplodesThemAndDropsNearDuplicatesAndSliverOverlaps()
        Dialogs.Reset()
        Dim dOld = SettingsAccessor.Settings.Fuzzy
        Try
            SettingsAccessor.Settings.Fuzzy = 0.5
            Dim s As New ArcMapHost.HostSession()
            ' A two-part polygon; a square overlapping its first part by a sliver 0.2 wide; a near
            ' copy of its second part; a square overlapping the first part by a strip 4 wide.
            Dim pLayer = s.AddLayer("parcels", esriGeometryType.esriGeometryPolygon,
                {"MULTIPOLYGON(((0 0, 10 0, 10 10, 0 10, 0 0)), ((20 0, 30 0, 30 10, 20 10, 20 0)))", "POLYGON((9.8 0, 15 0, 15 10, 9.8 10, 9.8 0))",
                 "POLYGON((20 0, 30 0, 30 10.1, 20 10, 20 0))", "POLYGON((-4 -10, 4 -10, 4 4, -4 4, -4 -10))"})
            s.StartEditing(pLayer)
            s.CreateCommand(Of EvdaTo.ETCleanPolygonsCommand)().OnClick()

            ' Four single parts: the sliver is gone from one of the two squares it lay in, one of
            ' the near copies is gone, the wide overlap stays.
            Dim pAreas = s.Features(pLayer).Select(Function(f) CType(f.Shape, IArea).Area).ToList()
            Assert.Equal(4, pAreas.Count)
            Assert.InRange(pAreas.Sum(), 362 - 0.000001, 362.5 + 0.000001)
            Assert.True(s.Features(pLayer).All(Function(f) CType(f.Shape, IGeometryCollection).GeometryCount = 1))
            Assert.Equal(ResourceStrings.GetString(11657), s.Editor.LastOperation)
        Finally
            SettingsAccessor.Settings.Fuzzy = dOld
        End Try
    End Sub

End Class
