Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace Support
Partial Friend Module MapHelpers

#Region "Names used by the module's own code"

    Public Const STR_ZOOM_IN As String = "STR_ZOOM_IN"
    Public Const STR_ZOOM_OUT As String = "STR_ZOOM_OUT"
    Public Const STR_PAN As String = "STR_PAN"
    ''' <summary>
    ''' What a registry read returns when it finds nothing (ConfigUtilities.ReadRegistryString's default).
    ''' </summary>
    Public Const NO_BTEXT_NAME As String = "NO_BTEXT_NAME"
    ''' <summary>
    ''' The weightings' place under CommonApplicationData; it starts with a path separator
    ''' because it is appended to a folder path.
    ''' </summary>
    Public ReadOnly gsAttributeFactorsOnServerFolder As String = System.IO.Path.DirectorySeparatorChar & "gsAttributeFactorsOnServerFolder"

#End Region

#Region "Edit session checks"

    ''' <summary>
    ''' True while pEditor has an edit session running; False for Nothing. The tools call it under
    ''' the names below; none of them starts anything.
    ''' </summary>
    Public Function IsEditing(ByVal pEditor As IEditor) As Boolean
        Return Not pEditor Is Nothing AndAlso pEditor.EditState = esriEditState.esriStateEditing
    End Function

    Public Function CheckEditObject(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function CheckEditor(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function CheckEditState(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function CheckEditTask(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function CheckIsManualOperation(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function EditSessionOK(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function ET_EditorCheck(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function ET_SecurityCheck(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function ETCheck_Edit_State(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function ETIsArcGISEditOperation(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function ETIsInPlaceEditing(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function ETRotation_Status(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function getActivePilinePickup(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function IsEditForward(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function IsEditingEnabled(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function IsEditorReady(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function IsEditSessionActive(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function isExtends(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function IsTableView(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function LicSim(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    ''' <summary>
    ''' Only a check: the tools open their edit operation themselves, after their early exits.
    ''' </summary>
    Public Function StartEditing(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function
    Public Function StartEditOperation(ByVal pEditor As IEditor) As Boolean
        Return IsEditing(pEditor)
    End Function

    ''' <summary>
    ''' True while editing with features selected in the current edit layer.
    ''' </summary>
    Public Function ET_MapTocContainsEditableFeatureLayerAndHasSelectedFeature(ByVal pEditor As IEditor) As Boolean
        If Not IsEditing(pEditor) Then Return False
        Dim pSelection As IFeatureSelection = TryCast(CType(pEditor, IEditLayers).CurrentLayer, IFeatureSelection)
        Return Not pSelection Is Nothing AndAlso Not pSelection.SelectionSet Is Nothing AndAlso pSelection.SelectionSet.Count > 0
    End Function
    Public Function isSelFeats(ByVal pEditor As IEditor) As Boolean
        Return ET_MapTocContainsEditableFeatureLayerAndHasSelectedFeature(pEditor)
    End Function

    ''' <summary>
    ''' Whether the map topology setting may count: a map topology exists only within an edit
    ''' session, so this is True while the application's editor is editing.
    ''' </summary>
    Public Function ETTopoReturn() As Boolean
        Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
        If pApp Is Nothing Then Return False
        Return IsEditing(TryCast(pApp.FindExtensionByName("ESRI Object Editor"), IEditor))
    End Function
    Public Function IsEntireMode() As Boolean
        Return ETTopoReturn()
    End Function

#End Region

#Region "Tolerances"

    ''' <summary>
    ''' The XY tolerance of the feature class's spatial reference, in its units (0 when it has
    ''' none). The tools fall back to it when the Fuzzy setting is zero or less.
    ''' </summary>
    Public Function GetXYTolerance(ByVal pFeatureClass As IFeatureClass) As Double
        Dim pTolerance As ISpatialReferenceTolerance = TryCast(CType(pFeatureClass, IGeoDataset).SpatialReference, ISpatialReferenceTolerance)
        If pTolerance Is Nothing Then Return 0
        Return pTolerance.XYTolerance
    End Function

    Public Function art(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function CalcTolerance(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function ET_Calc_Fuzzy(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function ETClusterTolerance(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function ETGetCurrentDataFieldSpaceValue(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function ETGetMaxXValue(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function ETGetSnapDistance(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function GetDefaultFuzzyDistance(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function GetFeatureClassTolerance(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function getMapSearchRadius(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function GetTolerance(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function
    Public Function GF_Fuzzy_Factor(ByVal pFeatureClass As IFeatureClass) As Double
        Return GetXYTolerance(pFeatureClass)
    End Function

    ''' <summary>
    ''' The width of one pixel of the map window in map units.
    ''' </summary>
    Public Function ET_GetScreenResolution(ByVal pFeatureClass As IFeatureClass) As Double
        Dim pDoc As IMxDocument = CType(CType(MapSession.MxApplication, IApplication).Document, IMxDocument)
        Dim pTransform As IDisplayTransformation = pDoc.ActiveView.ScreenDisplay.DisplayTransformation
        Return Math.Abs(pTransform.ToMapPoint(1, 0).X - pTransform.ToMapPoint(0, 0).X)
    End Function

    ''' <summary>
    ''' The document's search tolerance for an extent as wide as pEnv: it grows and shrinks with
    ''' the zoom level.
    ''' </summary>
    Public Function BufferMapTolerance(ByVal pEnv As IEnvelope) As Double
        Dim pDoc As IMxDocument = CType(CType(MapSession.MxApplication, IApplication).Document, IMxDocument)
        Dim dViewWidth As Double = pDoc.ActiveView.Extent.Width
        If dViewWidth <= 0 Then Return pDoc.SearchTolerance
        Return pDoc.SearchTolerance * pEnv.Width / dViewWidth
    End Function

    ''' <summary>
    ''' The number of decimal places that resolves dTolerance (0.001 gives 3); 0 for a tolerance
    ''' of 1 or more, or none.
    ''' </summary>
    Public Function CalcPrecision(ByVal dTolerance As Double) As Integer
        If dTolerance <= 0 Or dTolerance >= 1 Then Return 0
        Return CInt(Math.Ceiling(-Math.Log10(dTolerance) - 0.000000001))
    End Function
    Public Function GetDecimalPlaces(ByVal dTolerance As Double) As Integer
        Return CalcPrecision(dTolerance)
    End Function

    ''' <summary>
    ''' Converts a distance given in the map's units at pPoint (in map coordinates) into the units
    ''' of the layer's spatial reference: a run of that length from pPoint is projected and
    ''' measured. Between equal references, or without one, the distance comes back unchanged.
    ''' </summary>
    Private Function MapToLayerDistance(ByVal pPoint As IPoint, ByVal dDistance As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        If pPoint Is Nothing Or pLayerSR Is Nothing Or pMapSR Is Nothing Then Return dDistance
        Dim pFrom As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim pTo As IPoint = New ESRI.ArcGIS.Geometry.Point
        pFrom.PutCoords(pPoint.X, pPoint.Y)
        pTo.PutCoords(pPoint.X + dDistance, pPoint.Y)
        pFrom.SpatialReference = pMapSR
        pTo.SpatialReference = pMapSR
        pFrom.Project(pLayerSR)
        pTo.Project(pLayerSR)
        If pFrom.X = pPoint.X And pFrom.Y = pPoint.Y And pTo.X = pPoint.X + dDistance And pTo.Y = pPoint.Y Then Return dDistance
        Return Math.Sqrt((pTo.X - pFrom.X) ^ 2 + (pTo.Y - pFrom.Y) ^ 2)
    End Function

    Public Function ash(ByVal pPoint As IPoint, ByVal dFuzzy As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        Return MapToLayerDistance(pPoint, dFuzzy, pLayerSR, pMapSR)
    End Function
    Public Function ConvertDistance(ByVal pPoint As IPoint, ByVal dFuzzy As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        Return MapToLayerDistance(pPoint, dFuzzy, pLayerSR, pMapSR)
    End Function
    Public Function ConvertTolerance(ByVal pPoint As IPoint, ByVal dFuzzy As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        Return MapToLayerDistance(pPoint, dFuzzy, pLayerSR, pMapSR)
    End Function
    Public Function ET_Calc_Fuzzy(ByVal pPoint As IPoint, ByVal dFuzzy As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        Return MapToLayerDistance(pPoint, dFuzzy, pLayerSR, pMapSR)
    End Function
    Public Function ET_GSR(ByVal pPoint As IPoint, ByVal dFuzzy As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        Return MapToLayerDistance(pPoint, dFuzzy, pLayerSR, pMapSR)
    End Function
    Public Function ETConvertFuzzyWithDifferentEPSG(ByVal pPoint As IPoint, ByVal dFuzzy As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        Return MapToLayerDistance(pPoint, dFuzzy, pLayerSR, pMapSR)
    End Function
    Public Function ETGetFuzzy(ByVal pPoint As IPoint, ByVal dFuzzy As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        Return MapToLayerDistance(pPoint, dFuzzy, pLayerSR, pMapSR)
    End Function
    Public Function ETZToleranceInMapUnits(ByVal pPoint As IPoint, ByVal dFuzzy As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        Return MapToLayerDistance(pPoint, dFuzzy, pLayerSR, pMapSR)
    End Function
    Public Function getZValueWithTwoSpatialReference(ByVal pPoint As IPoint, ByVal dFuzzy As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        Return MapToLayerDistance(pPoint, dFuzzy, pLayerSR, pMapSR)
    End Function
    Public Function GF_Fuzzy_Factor_v10(ByVal pPoint As IPoint, ByVal dFuzzy As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Double
        Return MapToLayerDistance(pPoint, dFuzzy, pLayerSR, pMapSR)
    End Function

    ''' <summary>
    ''' True when the focus map has a projected or geographic coordinate system; without one the
    ''' tools use a fixed tolerance instead of the layer's.
    ''' </summary>
    Public Function CheckMapCoordinateSystem() As Boolean
        Dim pDoc As IMxDocument = CType(CType(MapSession.MxApplication, IApplication).Document, IMxDocument)
        Dim pSR As ISpatialReference = pDoc.FocusMap.SpatialReference
        Return TypeOf pSR Is IProjectedCoordinateSystem Or TypeOf pSR Is IGeographicCoordinateSystem
    End Function
    Public Function CheckIfOilField() As Boolean
        Return CheckMapCoordinateSystem()
    End Function

#End Region

#Region "Counts"

    Public Function ET_GetFeatureCount(ByVal pFeatureClass As IFeatureClass) As Double
        Return pFeatureClass.FeatureCount(Nothing)
    End Function
    Public Function ET_GetFSA(ByVal pFeatureClass As IFeatureClass) As Double
        Return ET_GetFeatureCount(pFeatureClass)
    End Function
    Public Function GetRowTime(ByVal pFeatureClass As IFeatureClass) As Double
        Return ET_GetFeatureCount(pFeatureClass)
    End Function
    Public Function ET_GetViewedHeight(ByVal pFeatureClass As IFeatureClass) As Double
        Return ET_GetFeatureCount(pFeatureClass)
    End Function

    ''' <summary>
    ''' A count as a whole number (the callers take one off for the last index).
    ''' </summary>
    Public Function ET_GetFCIndex(ByVal dCount As Double) As Integer
        Return CInt(dCount)
    End Function
    Public Function GetRowCount(ByVal dCount As Double) As Integer
        Return CInt(dCount)
    End Function
    Public Function ET_GetImaxRef(ByVal dCount As Double) As Integer
        Return CInt(dCount)
    End Function

    ''' <summary>
    ''' The number of digits of a count (1234 gives 4).
    ''' </summary>
    Public Function ET_CheckPrec(ByVal dCount As Double) As Integer
        Return Len(CStr(CLng(Math.Abs(dCount))))
    End Function

#End Region

#Region "Priority texts"

    ''' <summary>
    ''' The priority dialogs show the stored key as the item text, so key and text map onto each
    ''' other unchanged; the way back is a Short, and text that is not one throws.
    ''' </summary>
    Public Function PriorityToText(ByVal sKey As String) As String
        Return sKey
    End Function
    Public Function TextToPriority(ByVal sText As String) As Short
        Return CShort(sText)
    End Function
    Public Function modArrToStr(ByVal sKey As String) As String
        Return sKey
    End Function
    Public Function modArrToNum(ByVal sText As String) As Short
        Return CShort(sText)
    End Function
    Public Function GetItemForKey(ByVal sKey As String) As String
        Return sKey
    End Function
    Public Function GetKey(ByVal sText As String) As Short
        Return CShort(sText)
    End Function
    Public Function ToDisplayNumber(ByVal sKey As String) As String
        Return sKey
    End Function
    Public Function FromDisplayNumber(ByVal sText As String) As Short
        Return CShort(sText)
    End Function
    Public Function ToSearchString(ByVal sKey As String) As String
        Return sKey
    End Function
    Public Function ToReplaceString(ByVal sText As String) As Short
        Return CShort(sText)
    End Function
    Public Function GetShortName(ByVal sKey As String) As String
        Return sKey
    End Function
    Public Function GetPriorityFromName(ByVal sText As String) As Short
        Return CShort(sText)
    End Function

#End Region

#Region "Geometry"

    ''' <summary>
    ''' The north azimuth (degrees clockwise from north, 0 to below 360) from the segment's start
    ''' to its end.
    ''' </summary>
    Public Function GetLineAzimuth(ByVal pSeg As ISegment) As Double
        Dim dAz As Double = Math.Atan2(pSeg.ToPoint.X - pSeg.FromPoint.X, pSeg.ToPoint.Y - pSeg.FromPoint.Y) * 180 / Math.PI
        If dAz < 0 Then dAz = dAz + 360
        Return dAz
    End Function

    ''' <summary>
    ''' The geometry kind of a feature class as the graphics code names it: resource 9138 for
    ''' polygons, 9153 for polylines, 9170 for points and multipoints, else an empty string.
    ''' </summary>
    Public Function GetFeatureClassType(ByVal pFeatureClass As IFeatureClass) As String
        Select Case pFeatureClass.ShapeType
            Case esriGeometryType.esriGeometryPolygon
                Return ResourceStrings.GetString(9138)
            Case esriGeometryType.esriGeometryPolyline
                Return ResourceStrings.GetString(9153)
            Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                Return ResourceStrings.GetString(9170)
            Case Else
                Return ""
        End Select
    End Function
    Public Function arj(ByVal pFeatureClass As IFeatureClass) As String
        Return GetFeatureClassType(pFeatureClass)
    End Function

    ''' <summary>
    ''' A polyline through the points in their order, in the first point's spatial reference.
    ''' </summary>
    Public Function MultipointToPolyline(ByVal pPoints As IPointCollection) As IPolyline
        Dim pPolyline As IPolyline = New Polyline
        Dim pNewPoints As IPointCollection = pPolyline
        For i As Integer = 0 To pPoints.PointCount - 1
            pNewPoints.AddPoint(pPoints.Point(i))
        Next
        If pPoints.PointCount > 0 Then pPolyline.SpatialReference = pPoints.Point(0).SpatialReference
        Return pPolyline
    End Function
    Public Function ET_Get_Polyline_From_Points(ByVal pPoints As IPointCollection) As IPolyline
        Return MultipointToPolyline(pPoints)
    End Function

    ''' <summary>
    ''' True for a line that cannot be drawn with: none, empty or of no length.
    ''' </summary>
    Public Function IsInvalidPolyline(ByVal pPolyline As IPolyline) As Boolean
        Return pPolyline Is Nothing OrElse pPolyline.IsEmpty OrElse pPolyline.Length <= 0
    End Function

    ''' <summary>
    ''' A polygon whose rings are the polyline's paths, each closed back to its start; not
    ''' simplified. Nothing for no polyline.
    ''' </summary>
    Public Function ConvertPolylineToPolygon(ByVal pPolyline As IPolyline) As IGeometry
        If pPolyline Is Nothing Then Return Nothing
        Dim pPolygon As IPolygon = New Polygon
        Dim pRings As IGeometryCollection = pPolygon
        Dim pPaths As IGeometryCollection = pPolyline
        For i As Integer = 0 To pPaths.GeometryCount - 1
            Dim pPathPoints As IPointCollection = pPaths.Geometry(i)
            Dim pRing As IPointCollection = New Ring
            For j As Integer = 0 To pPathPoints.PointCount - 1
                pRing.AddPoint(pPathPoints.Point(j))
            Next
            pRings.AddGeometry(pRing)
        Next
        pPolygon.SpatialReference = pPolyline.SpatialReference
        Return pPolygon
    End Function

    ''' <summary>
    ''' The traverse path as a simplified polygon; Nothing when the path has fewer than three
    ''' vertices.
    ''' </summary>
    Public Function CreatePolygon(ByVal pPath As IPolyline) As IPolygon
        If pPath Is Nothing Then Return Nothing
        If CType(pPath, IPointCollection).PointCount < 3 Then Return Nothing
        Dim pPolygon As IPolygon = ConvertPolylineToPolygon(pPath)
        CType(pPolygon, ITopologicalOperator).Simplify()
        Return pPolygon
    End Function

    ''' <summary>
    ''' The area of the envelope.
    ''' </summary>
    Public Function ETArea(ByVal pEnv As IEnvelope) As Double
        Return pEnv.Width * pEnv.Height
    End Function
    Public Function ET_GetTotalArea(ByVal pEnv As IEnvelope) As Double
        Return ETArea(pEnv)
    End Function

    ''' <summary>
    ''' Zooms the map to the envelope.
    ''' </summary>
    Public Sub ETZoom2Shape(ByVal pEnv As IEnvelope)
        Dim pDoc As IMxDocument = CType(CType(MapSession.MxApplication, IApplication).Document, IMxDocument)
        pDoc.ActiveView.Extent = pEnv
        pDoc.ActiveView.Refresh()
    End Sub

#End Region

End Module
End Namespace
