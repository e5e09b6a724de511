Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' Rules the editing tools rest on: reshaping a line with a sketch (ETReshapePolyline), the search
''' tolerance carried from the map's units into the layer's, and renaming selected graphics.
''' </summary>
Public Class SupportRulesTests

    ''' <summary>
    ''' Turns WKT into the IPolycurve2 sketch that the reshape operations take.
    ''' </summary>
    Private Shared Function Sketch(ByVal wkt As String) As IPolycurve2
        Return CType(ArcMapHost.HostSession.Shape(wkt, esriGeometryType.esriGeometryPolyline), IPolycurve2)
    End Function

    <Fact>
    Public Sub ASketchCrossingALineTwiceReshapesOnlyThatLine()
        Dim s As New ArcMapHost.HostSession()
        ' Two 100-long horizontal lines, at y = 0 and at y = 50.
        Dim pLayer = s.AddLayer("lines", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0, 100 0)", "LINESTRING(0 50, 100 50)"})
        Dim pClass As IFeatureClass = pLayer.FeatureClass
        ' The sketch rises through y = 0 at x = 20, runs along y = 10, and drops back through y =
        ' 0 at x = 80. It crosses the lower line twice and never meets the upper one.
        Dim pSketch = Sketch("LINESTRING(20 -10, 20 10, 80 10, 80 -10)")

        ' Only the lower line is crossed twice, so the count is 1. Each call gets its own Search
        ' because a cursor is used up once read.
        Assert.Equal(1, ReshapeOperations.ET_GetNumFeaturesToReshape(pClass.Search(Nothing, False), pSketch))
        Dim pFeature As IFeature = ReshapeOperations.ET_GetReshFeature(pClass.Search(Nothing, False), pSketch)
        Dim pInvalid As IInvalidArea = New InvalidArea
        Assert.True(ReshapeOperations.ET_ReshapePolyline(pClass, Nothing, pFeature, pSketch, pInvalid))

        ' The shape is read back from the class, so the stored feature is checked, not the
        ' in-memory one.
        Dim pStored As IPointCollection = pClass.GetFeature(pFeature.OID).Shape
        Dim sCoords As New List(Of String)
        For i As Integer = 0 To pStored.PointCount - 1
            sCoords.Add(pStored.Point(i).X & " " & pStored.Point(i).Y)
        Next
        ' The line keeps 0..20 and 80..100, and the sketch between its two crossings replaces the
        ' middle. The sketch's tails below y = 0 are dropped.
        Assert.Equal({"0 0", "20 0", "20 10", "80 10", "80 0", "100 0"}, sCoords)

        ' A sketch that meets the line once leaves it as it was.
        Dim pOnce = Sketch("LINESTRING(50 -10, 50 10)")
        Dim pOther As IFeature = s.Features(pLayer)(1)
        ' This sketch crosses the upper line only once at x = 50, so the reshape returns False and
        ' the stored length stays 100.
        Assert.False(ReshapeOperations.ET_ReshapePolyline(pClass, Nothing, pOther, Sketch("LINESTRING(50 40, 50 60)"), pInvalid))
        Assert.Equal(100, CType(pClass.GetFeature(pOther.OID).Shape, IPolyline).Length, 9)
        ' pOnce crosses the lower line just once, so no feature counts as reshapeable.
        Assert.Equal(0, ReshapeOperations.ET_GetNumFeaturesToReshape(pClass.Search(Nothing, False), pOnce))
    End Sub

    <Fact>
    Public Sub TheSearchToleranceIsCarriedFromMapUnitsIntoLayerUnits()
        ' UTM zone 33N: central meridian 15, false easting 500000, scale factor 0.9996.
        Dim pUtm As ISpatialReference = SpatialReferences.FromWkt(
            "PROJCS[""WGS_1984_UTM_Zone_33N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]]," &
            "PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0]," &
            "PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",15.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
        Dim pGeographic As ISpatialReference = SpatialReferences.FromWkt(
            "GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]")
        Dim pClick As IPoint = New ESRI.ArcGIS.Geometry.Point
        ' The click sits where the central meridian meets the equator, where the scale factor is
        ' exactly 0.9996.
        pClick.PutCoords(500000, 0)

        ' 1000 map metres on the equator are about 0.009 degrees of a geographic layer.
        Assert.Equal(1000 / 0.9996 / 111319.49, MapHelpers.ConvertDistance(pClick, 1000, pGeographic, pUtm), 6)
        ' Between equal references the value is passed on exactly.
        Assert.Equal(0.25, MapHelpers.ConvertDistance(pClick, 0.25, pUtm, pUtm))
        ' With the setting at zero the tools fall back to the layer's XY tolerance.
        Dim s As New ArcMapHost.HostSession()
        ' A point layer stored in the geographic reference, whose XY tolerance the fallback uses.
        Dim pLayer = s.AddLayer("geo", esriGeometryType.esriGeometryPoint, {"POINT(15 0)"}, sr:=pGeographic)
        Assert.Equal(0.000000008983152841195214, MapHelpers.GetXYTolerance(pLayer.FeatureClass))
        ' The tolerance's first non-zero digit lies at the ninth decimal place, which gives a
        ' precision of 9.
        Assert.Equal(9, MapHelpers.CalcPrecision(0.000000008983152841195214))
    End Sub

    <Fact>
    Public Sub RenamingGraphicsNamesOnlyTheSelectedElements()
        Dim s As New ArcMapHost.HostSession()
        ' MapGraphics takes no map argument, so it finds this session's graphics through
        ' MapSession.
        MapSession.MxApplication = s.Application
        Dim pFirst As New LineElement With {.Geometry = ArcMapHost.HostSession.Shape("LINESTRING(0 0, 1 1)", esriGeometryType.esriGeometryPolyline), .Name = "a"}
        Dim pSecond As New LineElement With {.Geometry = ArcMapHost.HostSession.Shape("LINESTRING(2 2, 3 3)", esriGeometryType.esriGeometryPolyline), .Name = "b"}
        s.Map.AddElement(pFirst, 0)
        s.Map.AddElement(pSecond, 0)

        ' With no element selected, renaming reports False.
        Assert.False(MapGraphics.ETRenameGraphics("renamed"))
        s.Map.SelectElement(pSecond)
        Assert.True(MapGraphics.ETRenameGraphics("renamed"))
        ' The unselected element still has its original name after both calls, so renaming touches
        ' only the selection.
        Assert.Equal("a", pFirst.Name)
        Assert.Equal("renamed", pSecond.Name)
    End Sub

End Class
