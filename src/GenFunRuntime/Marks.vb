Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace GenFunRuntime

    ''' <summary>
    ''' What the map shows as wrong or worth seeing: line directions, duplicate points and lines,
    ''' gaps and overlaps between polygons, vertices with NaN coordinates, line nodes and vertices.
    ''' </summary>
    Partial Public Interface _TGTEGenFunRun
        Function ET_ArrowPoints(ByVal pView As IActiveView, ByRef pFeatureClass As IFeatureClass, ByVal pLayerSR As ISpatialReference, ByVal sWhere As String, ByVal bChecked As Boolean, ByVal pDisplay As IDisplay, ByVal pArrowSym As IArrowMarkerSymbol, ByVal pMarkerSym As IMarkerSymbol, ByVal iMaxArrows As Integer, ByVal dLocation As Double, ByVal pApp As Object) As Boolean
        Function ET_FindDupPoints(ByVal pView As IActiveView, ByVal pFeatureClass As IFeatureClass, ByVal pLayerSR As ISpatialReference, ByVal sWhere As String, ByVal iMaxDups As Integer, ByVal dFuzzy As Double, ByVal bChecked As Boolean) As IPointCollection
        Function ET_FindDupPolylines(ByVal pView As IActiveView, ByVal pFeatureClass As IFeatureClass, ByVal pLayerSR As ISpatialReference, ByVal sWhere As String, ByVal dFuzzy As Double, ByVal iMaxDups As Integer, ByVal bChecked As Boolean) As IGeometryCollection
        Function ET_DrawGaps(ByVal pLayer As IFeatureLayer, ByVal pEnvelope As IEnvelope, ByVal pInvalidArea As IInvalidArea, ByVal pFillSymbol As ISimpleFillSymbol, ByVal bCreate As Boolean, ByVal sMethod As String, ByVal pApp As Object) As Boolean
        Function ET_DrawOverlaps(ByVal pLayer As IFeatureLayer, ByVal iFieldId As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pEnvelope As IEnvelope, ByVal pFillSymbol As ISimpleFillSymbol, ByVal pApp As Object) As Boolean
        Function ET_DrawOverlaps_Topo(ByVal pLayer As IFeatureLayer, ByVal pEnvelope As IEnvelope, ByVal dTolerance As Double, ByVal sRule As String, ByVal pFillSymbol As ISimpleFillSymbol, ByVal pApp As Object) As Boolean
        Function ET_AnalyseNaNs(ByVal pView As IActiveView, ByVal pLayer As IFeatureLayer, ByVal pLayerSR As ISpatialReference, ByVal bChecked As Boolean) As IPointCollection
        Function ET_AnalyseNodes(ByVal pView As IActiveView, ByVal pLayer As IFeatureLayer, ByVal pLayerSR As ISpatialReference, ByVal sWhere As String, ByVal sCase As String, ByVal bTrueCoords As Boolean, ByVal iMaxNodes As Integer, ByVal bDrawNodes As Boolean) As IPointCollection
        Function ET_GetVertices(ByVal pActiveView As IActiveView, ByVal pFeatLayer As IFeatureLayer, ByVal pLayerSR As ISpatialReference, ByVal bDraw As Boolean, ByVal lMaxVertices As Integer) As IPointCollection
    End Interface

    Partial Public Class TGTEGenFunRun

        ''' <summary>
        ''' Draws an arrow on each line in view, on its last segment at dLocation (0.5 its middle, 1
        ''' its end), turned the way the segment runs, at most iMaxArrows of them (no limit at 0).
        ''' The display is drawing already (after-draw), so the arrows go straight onto it.
        ''' </summary>
        Public Function ET_ArrowPoints(ByVal pView As IActiveView, ByRef pFeatureClass As IFeatureClass, ByVal pLayerSR As ISpatialReference, ByVal sWhere As String, ByVal bChecked As Boolean, ByVal pDisplay As IDisplay, ByVal pArrowSym As IArrowMarkerSymbol, ByVal pMarkerSym As IMarkerSymbol, ByVal iMaxArrows As Integer, ByVal dLocation As Double, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_ArrowPoints
            Try
                Dim pMapSR As ISpatialReference = CType(pView, IMap).SpatialReference
                Dim iCount As Integer = 0
                For Each pFeature In FeaturesInView(pView, pFeatureClass, pLayerSR, sWhere)
                    Dim pSegments As ISegmentCollection = CType(pFeature.ShapeCopy, ISegmentCollection)
                    If pSegments.SegmentCount = 0 Then Continue For
                    Dim pSegment As ISegment = pSegments.Segment(pSegments.SegmentCount - 1)
                    Dim pFrom As IPoint = pSegment.FromPoint, pTo As IPoint = pSegment.ToPoint
                    For Each pEnd In {pFrom, pTo}
                        pEnd.SpatialReference = pLayerSR
                        pEnd.Project(pMapSR)
                    Next
                    Dim pArrow As IPoint = New Point
                    pArrow.PutCoords(pFrom.X + (pTo.X - pFrom.X) * dLocation, pFrom.Y + (pTo.Y - pFrom.Y) * dLocation)
                    pArrow.SpatialReference = pMapSR
                    pArrowSym.Angle = Math.Atan2(pTo.Y - pFrom.Y, pTo.X - pFrom.X) * 180 / Math.PI
                    pDisplay.SetSymbol(pMarkerSym)
                    pDisplay.DrawPoint(pArrow)
                    iCount += 1
                    If iMaxArrows > 0 AndAlso iCount >= iMaxArrows Then Exit For
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Where points or vertices lie on one another, within dFuzzy: in a point or multipoint
        ''' layer any two points of the features in view, in a line or polygon layer two vertices of
        ''' one part (a ring's closing vertex aside; ends shared by two features are nodes, not
        ''' duplicates). One point per place, in the layer's reference, at most iMaxDups.
        ''' </summary>
        Public Function ET_FindDupPoints(ByVal pView As IActiveView, ByVal pFeatureClass As IFeatureClass, ByVal pLayerSR As ISpatialReference, ByVal sWhere As String, ByVal iMaxDups As Integer, ByVal dFuzzy As Double, ByVal bChecked As Boolean) As IPointCollection Implements _TGTEGenFunRun.ET_FindDupPoints
            Try
                Dim pLayerPoints As New List(Of IPoint)
                Dim pGroups As New List(Of List(Of IPoint)) From {pLayerPoints}
                For Each pFeature In FeaturesInView(pView, pFeatureClass, pLayerSR, sWhere)
                    Dim pShape As IGeometry = pFeature.ShapeCopy
                    If TypeOf pShape Is IPoint Then
                        pLayerPoints.Add(CType(pShape, IPoint))
                    ElseIf TypeOf pShape Is IMultipoint Then
                        pLayerPoints.AddRange(PointsOf(CType(pShape, IPointCollection)))
                    Else
                        Dim pParts As IGeometryCollection = CType(pShape, IGeometryCollection)
                        For i = 0 To pParts.GeometryCount - 1
                            Dim pPart As List(Of IPoint) = PointsOf(CType(pParts.Geometry(i), IPointCollection))
                            If TypeOf pParts.Geometry(i) Is IRing AndAlso pPart.Count > 1 AndAlso SamePlace(pPart(0), pPart(pPart.Count - 1), 0) Then pPart.RemoveAt(pPart.Count - 1)
                            pGroups.Add(pPart)
                        Next
                    End If
                Next
                Dim pDups As IPointCollection = New Multipoint
                For Each pGroup In pGroups
                    For Each pPoint In DuplicatePlaces(pGroup, dFuzzy)
                        If iMaxDups > 0 AndAlso pDups.PointCount >= iMaxDups Then Return pDups
                        pDups.AddPoint(pPoint)
                    Next
                Next
                Return pDups
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The lines in view that repeat an earlier one: the same vertices within dFuzzy, in the same
        ''' or the reverse order. Each repeat once (two equal lines give one), in the layer's
        ''' reference, at most iMaxDups.
        ''' </summary>
        Public Function ET_FindDupPolylines(ByVal pView As IActiveView, ByVal pFeatureClass As IFeatureClass, ByVal pLayerSR As ISpatialReference, ByVal sWhere As String, ByVal dFuzzy As Double, ByVal iMaxDups As Integer, ByVal bChecked As Boolean) As IGeometryCollection Implements _TGTEGenFunRun.ET_FindDupPolylines
            Try
                Dim pLines As New List(Of IGeometry)
                For Each pFeature In FeaturesInView(pView, pFeatureClass, pLayerSR, sWhere)
                    pLines.Add(pFeature.ShapeCopy)
                Next
                Dim pDups As IGeometryCollection = New GeometryBag
                For i = 1 To pLines.Count - 1
                    If iMaxDups > 0 AndAlso pDups.GeometryCount >= iMaxDups Then Exit For
                    For j = 0 To i - 1
                        If SameLine(pLines(i), pLines(j), dFuzzy) Then
                            pDups.AddGeometry(pLines(i))
                            Exit For
                        End If
                    Next
                Next
                Return pDups
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The gaps the layer's polygons leave among them where they meet the envelope: the holes of
        ''' their union that reach into it. Drawn with the symbol on the map's screen (they stay until
        ''' the next redraw), or, with bCreate, made features of the layer, each added to the invalid
        ''' area. sMethod names the way to fill them; new polygons are the one way the callers show.
        ''' </summary>
        Public Function ET_DrawGaps(ByVal pLayer As IFeatureLayer, ByVal pEnvelope As IEnvelope, ByVal pInvalidArea As IInvalidArea, ByVal pFillSymbol As ISimpleFillSymbol, ByVal bCreate As Boolean, ByVal sMethod As String, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_DrawGaps
            Try
                Dim pGaps As List(Of IGeometry) = GapsIn(pLayer, pEnvelope)
                If Not bCreate Then Return DrawOnScreen(pGaps, pFillSymbol, pApp)
                For Each pGap In pGaps
                    StoreNewFeature(pLayer.FeatureClass, pGap, pInvalidArea)
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Draws on the map's screen where two of the layer's polygons that meet the envelope
        ''' overlap: the area both cover, for each such pair. iFieldId is the callers' count of
        ''' those polygons; nothing changes, so nothing goes into the invalid area.
        ''' </summary>
        Public Function ET_DrawOverlaps(ByVal pLayer As IFeatureLayer, ByVal iFieldId As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pEnvelope As IEnvelope, ByVal pFillSymbol As ISimpleFillSymbol, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_DrawOverlaps
            Try
                Return DrawOnScreen(OverlapsIn(pLayer, pEnvelope), pFillSymbol, pApp)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The same marks by a rule of the map topology, the one the editor keeps over the layers it
        ''' edits: 26474 (what the overlap tool asks) draws overlaps, 38183 (what the gap tool asks)
        ''' draws gaps. False, so the callers draw without it, when the layer is not being edited or
        ''' the rule is another.
        ''' </summary>
        Public Function ET_DrawOverlaps_Topo(ByVal pLayer As IFeatureLayer, ByVal pEnvelope As IEnvelope, ByVal dTolerance As Double, ByVal sRule As String, ByVal pFillSymbol As ISimpleFillSymbol, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_DrawOverlaps_Topo
            Try
                Dim pEditor As IEditor = EditorOf(pApp)
                If pEditor.EditState <> esriEditState.esriStateEditing OrElse pEditor.EditWorkspace IsNot CType(pLayer.FeatureClass, IDataset).Workspace Then Return False
                If sRule = ResourceStrings.GetString(26474) Then Return DrawOnScreen(OverlapsIn(pLayer, pEnvelope), pFillSymbol, pApp)
                If sRule = ResourceStrings.GetString(38183) Then Return DrawOnScreen(GapsIn(pLayer, pEnvelope), pFillSymbol, pApp)
                Return False
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Where the layer's shapes hold vertices whose X or Y is NaN: for each run of them, the
        ''' valid vertex before it (after it when the run opens the shape), in the layer's reference.
        ''' A point with no valid coordinate has no place to show, and is left out. All features are
        ''' read, since a shape with NaN vertices has no extent to search by.
        ''' </summary>
        Public Function ET_AnalyseNaNs(ByVal pView As IActiveView, ByVal pLayer As IFeatureLayer, ByVal pLayerSR As ISpatialReference, ByVal bChecked As Boolean) As IPointCollection Implements _TGTEGenFunRun.ET_AnalyseNaNs
            Try
                Dim pMarks As IPointCollection = New Multipoint
                For Each pFeature In FeaturesOf(pLayer.FeatureClass.Search(Nothing, False))
                    Dim pVertices As IPointCollection = TryCast(pFeature.ShapeCopy, IPointCollection)
                    If pVertices Is Nothing Then Continue For
                    Dim pLast As IPoint = Nothing
                    Dim bInRun As Boolean = False, bMarkNext As Boolean = False
                    For i = 0 To pVertices.PointCount - 1
                        Dim pVertex As IPoint = pVertices.Point(i)
                        If Double.IsNaN(pVertex.X) OrElse Double.IsNaN(pVertex.Y) Then
                            If Not bInRun Then
                                If pLast Is Nothing Then bMarkNext = True Else pMarks.AddPoint(pLast)
                            End If
                            bInRun = True
                        Else
                            If bMarkNext Then pMarks.AddPoint(pVertex)
                            bInRun = False
                            bMarkNext = False
                            pLast = pVertex
                        End If
                    Next
                Next
                Return pMarks
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The nodes of the lines in view: the places where line ends meet, each with the number of
        ''' ends there as its kind (ID 0 for one end, a dangle; 1 for two, a pseudo node; the number
        ''' itself, above 2, for a regular node). sCase picks the kinds as the node tool asks:
        ''' 13256 dangles, 13269 pseudo, 13282 regular, 13297 dangles and pseudo, 13304 dangles and
        ''' regular, 13311 pseudo and regular, 64 or any other all. Ends meet within the layer's XY
        ''' tolerance, or only at the same coordinates with bTrueCoords. In the layer's reference,
        ''' only nodes in view, at most iMaxNodes.
        ''' </summary>
        Public Function ET_AnalyseNodes(ByVal pView As IActiveView, ByVal pLayer As IFeatureLayer, ByVal pLayerSR As ISpatialReference, ByVal sWhere As String, ByVal sCase As String, ByVal bTrueCoords As Boolean, ByVal iMaxNodes As Integer, ByVal bDrawNodes As Boolean) As IPointCollection Implements _TGTEGenFunRun.ET_AnalyseNodes
            Try
                Dim bDangles As Boolean = True, bPseudo As Boolean = True, bRegular As Boolean = True
                Select Case sCase
                    Case ResourceStrings.GetString(13256) : bPseudo = False : bRegular = False
                    Case ResourceStrings.GetString(13269) : bDangles = False : bRegular = False
                    Case ResourceStrings.GetString(13282) : bDangles = False : bPseudo = False
                    Case ResourceStrings.GetString(13297) : bRegular = False
                    Case ResourceStrings.GetString(13304) : bPseudo = False
                    Case ResourceStrings.GetString(13311) : bDangles = False
                End Select
                Dim dTolerance As Double = 0
                If Not bTrueCoords AndAlso TypeOf pLayerSR Is ISpatialReferenceTolerance Then dTolerance = CType(pLayerSR, ISpatialReferenceTolerance).XYTolerance

                Dim pEnds As New List(Of IPoint)
                For Each pFeature In FeaturesInView(pView, pLayer.FeatureClass, pLayerSR, sWhere)
                    Dim pParts As IGeometryCollection = CType(pFeature.ShapeCopy, IGeometryCollection)
                    For i = 0 To pParts.GeometryCount - 1
                        Dim pPath As ICurve = CType(pParts.Geometry(i), ICurve)
                        If pPath.IsEmpty Then Continue For
                        pEnds.Add(pPath.FromPoint)
                        pEnds.Add(pPath.ToPoint)
                    Next
                Next

                Dim pExtent As IRelationalOperator = CType(ViewExtentIn(pView, pLayerSR), IRelationalOperator)
                Dim pNodes As IPointCollection = New Multipoint
                CType(pNodes, IPointIDAware).PointIDAware = True
                For Each pGroup In PlacesOf(pEnds, dTolerance)
                    Dim pNode As IPoint = pGroup(0)
                    Dim iEnds As Integer = pGroup.Count
                    If iEnds = 1 AndAlso Not bDangles OrElse iEnds = 2 AndAlso Not bPseudo OrElse iEnds > 2 AndAlso Not bRegular Then Continue For
                    If pExtent.Disjoint(pNode) Then Continue For
                    If iMaxNodes > 0 AndAlso pNodes.PointCount >= iMaxNodes Then Exit For
                    pNode.ID = If(iEnds = 1, 0, If(iEnds = 2, 1, iEnds))
                    pNodes.AddPoint(pNode)
                Next
                Return pNodes
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Every vertex of the layer's features in view, in the layer's reference, at most
        ''' lMaxVertices (no limit at 0); Nothing when bDraw is off.
        ''' </summary>
        Public Function ET_GetVertices(ByVal pActiveView As IActiveView, ByVal pFeatLayer As IFeatureLayer, ByVal pLayerSR As ISpatialReference, ByVal bDraw As Boolean, ByVal lMaxVertices As Integer) As IPointCollection Implements _TGTEGenFunRun.ET_GetVertices
            Try
                If Not bDraw Then Return Nothing
                Dim pVertices As IPointCollection = New Multipoint
                For Each pFeature In FeaturesInView(pActiveView, pFeatLayer.FeatureClass, pLayerSR, "")
                    Dim pShape As IGeometry = pFeature.ShapeCopy
                    Dim pPoints As List(Of IPoint)
                    If TypeOf pShape Is IPoint Then pPoints = New List(Of IPoint) From {CType(pShape, IPoint)} Else pPoints = PointsOf(CType(pShape, IPointCollection))
                    For Each pPoint In pPoints
                        If lMaxVertices > 0 AndAlso pVertices.PointCount >= lMaxVertices Then Return pVertices
                        pVertices.AddPoint(pPoint)
                    Next
                Next
                Return pVertices
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>The view's extent in the layer's reference.</summary>
        Friend Shared Function ViewExtentIn(ByVal pView As IActiveView, ByVal pLayerSR As ISpatialReference) As IEnvelope
            Dim pExtent As IEnvelope = pView.Extent
            pExtent.SpatialReference = CType(pView, IMap).SpatialReference
            pExtent.Project(pLayerSR)
            Return pExtent
        End Function

        ''' <summary>
        ''' The features of the class that meet the view, that the where clause lets through. The
        ''' draw commands hand 12691 in the place where the duplicate-line command hands an empty
        ''' clause: both ask for every feature in view.
        ''' </summary>
        Friend Shared Function FeaturesInView(ByVal pView As IActiveView, ByVal pFeatureClass As IFeatureClass, ByVal pLayerSR As ISpatialReference, ByVal sWhere As String) As List(Of IFeature)
            Dim pFilter As ISpatialFilter = FilterOf(ViewExtentIn(pView, pLayerSR), pFeatureClass)
            If sWhere <> ResourceStrings.GetString(12691) Then pFilter.WhereClause = sWhere
            Return FeaturesOf(pFeatureClass.Search(pFilter, False))
        End Function

        ''' <summary>The layer's polygons that meet the envelope (given in the layer's reference).</summary>
        Private Shared Function PolygonsIn(ByVal pLayer As IFeatureLayer, ByVal pEnvelope As IEnvelope) As List(Of IGeometry)
            Return FeaturesOf(pLayer.FeatureClass.Search(FilterOf(pEnvelope, pLayer.FeatureClass), False)).Select(Function(f) f.ShapeCopy).ToList()
        End Function

        Private Shared Function GapsIn(ByVal pLayer As IFeatureLayer, ByVal pEnvelope As IEnvelope) As List(Of IGeometry)
            Dim pGaps As New List(Of IGeometry)
            Dim pUnion As IGeometry = Nothing
            For Each pPolygon In PolygonsIn(pLayer, pEnvelope)
                pUnion = If(pUnion Is Nothing, pPolygon, CType(pUnion, ITopologicalOperator).Union(pPolygon))
            Next
            If pUnion Is Nothing Then Return pGaps
            Dim pRings As IGeometryCollection = CType(pUnion, IGeometryCollection)
            For i = 0 To pRings.GeometryCount - 1
                If CType(pRings.Geometry(i), IRing).IsExterior Then Continue For
                Dim pGap As IGeometryCollection = New Polygon
                pGap.AddGeometry(pRings.Geometry(i))
                CType(pGap, ITopologicalOperator).Simplify()
                CType(pGap, IGeometry).SpatialReference = pUnion.SpatialReference
                If Not CType(pGap, IRelationalOperator).Disjoint(pEnvelope) Then pGaps.Add(CType(pGap, IGeometry))
            Next
            Return pGaps
        End Function

        Private Shared Function OverlapsIn(ByVal pLayer As IFeatureLayer, ByVal pEnvelope As IEnvelope) As List(Of IGeometry)
            Dim pPolygons As List(Of IGeometry) = PolygonsIn(pLayer, pEnvelope)
            Dim pOverlaps As New List(Of IGeometry)
            For i = 0 To pPolygons.Count - 1
                For j = i + 1 To pPolygons.Count - 1
                    Dim pBoth As IGeometry = CType(pPolygons(i), ITopologicalOperator).Intersect(pPolygons(j), esriGeometryDimension.esriGeometry2Dimension)
                    If Not pBoth.IsEmpty Then pOverlaps.Add(pBoth)
                Next
            Next
            Return pOverlaps
        End Function

        ''' <summary>Draws areas (in the layer's reference) on the focus map's screen with the symbol.</summary>
        Private Shared Function DrawOnScreen(ByVal pAreas As List(Of IGeometry), ByVal pSymbol As ISimpleFillSymbol, ByVal pApp As Object) As Boolean
            Dim pMap As IMap = MapOf(pApp)
            Dim pDisplay As IScreenDisplay = CType(pMap, IActiveView).ScreenDisplay
            pDisplay.StartDrawing(pDisplay.hDC, esriScreenCache.esriNoScreenCache)
            pDisplay.SetSymbol(pSymbol)
            For Each pArea In pAreas
                pArea.Project(pMap.SpatialReference)
                pDisplay.DrawPolygon(pArea)
            Next
            pDisplay.FinishDrawing()
            Return True
        End Function

        Private Shared Function SamePlace(ByVal a As IPoint, ByVal b As IPoint, ByVal dTolerance As Double) As Boolean
            Return DistanceXY(a, b) <= dTolerance
        End Function

        ''' <summary>The points grouped by place: each group the points within dTolerance of its first.</summary>
        Private Shared Function PlacesOf(ByVal pPoints As List(Of IPoint), ByVal dTolerance As Double) As List(Of List(Of IPoint))
            Dim pSorted As List(Of IPoint) = pPoints.OrderBy(Function(p) p.X).ToList()
            Dim bTaken(pSorted.Count - 1) As Boolean
            Dim pPlaces As New List(Of List(Of IPoint))
            For i = 0 To pSorted.Count - 1
                If bTaken(i) Then Continue For
                Dim pPlace As New List(Of IPoint) From {pSorted(i)}
                Dim j As Integer = i + 1
                While j < pSorted.Count AndAlso pSorted(j).X - pSorted(i).X <= dTolerance
                    If Not bTaken(j) AndAlso SamePlace(pSorted(i), pSorted(j), dTolerance) Then
                        bTaken(j) = True
                        pPlace.Add(pSorted(j))
                    End If
                    j += 1
                End While
                pPlaces.Add(pPlace)
            Next
            Return pPlaces
        End Function

        Private Shared Function DuplicatePlaces(ByVal pPoints As List(Of IPoint), ByVal dFuzzy As Double) As List(Of IPoint)
            Return PlacesOf(pPoints, Math.Max(dFuzzy, 0)).Where(Function(g) g.Count > 1).Select(Function(g) g(0)).ToList()
        End Function

        ''' <summary>Two lines with as many parts and vertices, each vertex within dFuzzy of the
        ''' other's, in the same or the reverse order.</summary>
        Private Shared Function SameLine(ByVal a As IGeometry, ByVal b As IGeometry, ByVal dFuzzy As Double) As Boolean
            If CType(a, IGeometryCollection).GeometryCount <> CType(b, IGeometryCollection).GeometryCount Then Return False
            Dim pA As List(Of IPoint) = PointsOf(CType(a, IPointCollection)), pB As List(Of IPoint) = PointsOf(CType(b, IPointCollection))
            If pA.Count <> pB.Count Then Return False
            Dim n As Integer = pA.Count
            Return Enumerable.Range(0, n).All(Function(k) SamePlace(pA(k), pB(k), dFuzzy)) OrElse
                   Enumerable.Range(0, n).All(Function(k) SamePlace(pA(k), pB(n - 1 - k), dFuzzy))
        End Function

    End Class

End Namespace
