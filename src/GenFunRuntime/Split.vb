Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports Support

Namespace GenFunRuntime

    ''' <summary>
    ''' Splitting: a line at places along it, a polygon by a cut line placed to leave a required
    ''' area on one side, and multipart features into one feature per part. A split feature keeps
    ''' its first piece; each other piece becomes a new feature with the same attributes.
    ''' </summary>
    Partial Public Interface _TGTEGenFunRun
        Function ET_SplitInPoint2(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal pPoint As IPoint, ByVal pInvalidArea As IInvalidArea, ByVal sMode As String, ByVal dTolerance As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference, ByVal pEnv As IEnvelope, ByVal pApp As Object, ByVal bAddressOver As Boolean, ByVal dValue As Double) As Boolean
        Function ET_SplitPolygon2(ByVal pLayer As IFeatureLayer, ByVal lOID As Integer, ByVal pCutLine As IPolyline, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
        Function ET_FindSplitAreaLine(ByVal pPolygon As IPolygon, ByVal sSide As String, ByVal bByArea As Boolean, ByVal dRequired As Double, ByVal dPrecision As Double, ByVal sUnits As String, ByVal sUnitsLabel As String, ByVal pApp As Object) As IPolyline
        Function ET_Explode(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal iCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal pApp As Object) As Boolean
    End Interface

    Partial Public Class TGTEGenFunRun

        ''' <summary>
        ''' Splits each line of the cursor (the clicked one) where sMode says, as its tool passes
        ''' it: at every vertex (54346), at the vertex nearest pPoint (56515), in the middle (55558),
        ''' at the point nearest pPoint (9170), or dValue along the line from its start (the
        ''' split-at-distance tool's title). A place within dTolerance of an end or of the place
        ''' before it makes no piece. pPoint and the features are in the layer's reference; the map's
        ''' reference, pEnv and bAddressOver change nothing here. False when nothing was split.
        ''' </summary>
        Public Function ET_SplitInPoint2(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal pPoint As IPoint, ByVal pInvalidArea As IInvalidArea, ByVal sMode As String, ByVal dTolerance As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference, ByVal pEnv As IEnvelope, ByVal pApp As Object, ByVal bAddressOver As Boolean, ByVal dValue As Double) As Boolean Implements _TGTEGenFunRun.ET_SplitInPoint2
            Try
                Dim bSplit As Boolean = False
                Dim dTol As Double = Math.Max(0, dTolerance)
                For Each pFeature In FeaturesOf(pCursor)
                    Dim pLine As IPolyline = TryCast(pFeature.ShapeCopy, IPolyline)
                    If pLine Is Nothing OrElse pLine.IsEmpty Then Continue For
                    Dim dLength As Double = pLine.Length
                    Dim bounds As New List(Of Double) From {0}
                    For Each d In SplitPlaces(pLine, pPoint, sMode, dValue).OrderBy(Function(x) x)
                        If d > bounds(bounds.Count - 1) + dTol AndAlso d < dLength - dTol Then bounds.Add(d)
                    Next
                    If bounds.Count = 1 Then Continue For
                    bounds.Add(dLength)
                    Dim pieces As New List(Of IGeometry)
                    For i = 0 To bounds.Count - 2
                        Dim pPiece As ICurve = Nothing
                        pLine.GetSubcurve(bounds(i), bounds(i + 1), False, pPiece)
                        CType(pPiece, ITopologicalOperator).Simplify()
                        pieces.Add(pPiece)
                    Next
                    StorePieces(pLayer, pFeature, pieces, pInvalidArea)
                    bSplit = True
                Next
                Return bSplit
            Catch
                Return False
            End Try
        End Function

        ''' <summary>The distances along the line where the mode splits it (none for another mode).</summary>
        Private Shared Function SplitPlaces(ByVal pLine As IPolyline, ByVal pPoint As IPoint, ByVal sMode As String, ByVal dValue As Double) As List(Of Double)
            Dim places As New List(Of Double)
            Dim vertices As New List(Of IPoint), along As New List(Of Double)
            Dim pParts As IGeometryCollection = CType(pLine, IGeometryCollection)
            Dim dAlong As Double = 0
            For i = 0 To pParts.GeometryCount - 1
                Dim pPath As IPointCollection = CType(pParts.Geometry(i), IPointCollection)
                For j = 0 To pPath.PointCount - 1
                    If j > 0 Then dAlong += CType(pPath.Point(j - 1), IProximityOperator).ReturnDistance(pPath.Point(j))
                    vertices.Add(pPath.Point(j))
                    along.Add(dAlong)
                Next
            Next
            Select Case sMode
                Case ResourceStrings.GetString(54346)
                    places.AddRange(along)
                Case ResourceStrings.GetString(56515)
                    Dim nearest = Enumerable.Range(0, vertices.Count).OrderBy(Function(k) CType(vertices(k), IProximityOperator).ReturnDistance(pPoint)).First()
                    places.Add(along(nearest))
                Case ResourceStrings.GetString(55558)
                    places.Add(pLine.Length / 2)
                Case ResourceStrings.GetString(9170)
                    places.Add(DistanceAlong(pLine, pPoint))
                Case clsStringsR.ET_SplitDistance_Title
                    places.Add(dValue)
            End Select
            Return places
        End Function

        ''' <summary>
        ''' Cuts the polygon with the object id by the line: the part left of the line stays on the
        ''' feature, the part right of it becomes a new feature with the same attributes.
        ''' </summary>
        Public Function ET_SplitPolygon2(ByVal pLayer As IFeatureLayer, ByVal lOID As Integer, ByVal pCutLine As IPolyline, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_SplitPolygon2
            Try
                Dim pFeature As IFeature = pLayer.FeatureClass.GetFeature(lOID)
                Dim pLeft As IGeometry = Nothing, pRight As IGeometry = Nothing
                CType(pFeature.ShapeCopy, ITopologicalOperator).Cut(pCutLine, pLeft, pRight)
                StorePieces(pLayer, pFeature, New List(Of IGeometry) From {pLeft, pRight}, pInvalidArea)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A straight line across the polygon, parallel to the side the caller names (left 59641,
        ''' right 59650, bottom 59661, top 59668), placed so the part between it and that side has
        ''' dRequired as area (bByArea) or as percent of the whole, within dPrecision of that value.
        ''' The side's part lies left of the line. Areas are in the layer's units, as the caller
        ''' shows the total; the units texts name no other. Nothing for no side.
        ''' </summary>
        Public Function ET_FindSplitAreaLine(ByVal pPolygon As IPolygon, ByVal sSide As String, ByVal bByArea As Boolean, ByVal dRequired As Double, ByVal dPrecision As Double, ByVal sUnits As String, ByVal sUnitsLabel As String, ByVal pApp As Object) As IPolyline Implements _TGTEGenFunRun.ET_FindSplitAreaLine
            Try
                ' u points from the side into the polygon; the line runs along (-uy, ux), so the
                ' side is on its left.
                Dim ux As Double, uy As Double
                Select Case sSide
                    Case ResourceStrings.GetString(59641) : ux = 1
                    Case ResourceStrings.GetString(59650) : ux = -1
                    Case ResourceStrings.GetString(59661) : uy = 1
                    Case ResourceStrings.GetString(59668) : uy = -1
                    Case Else : Return Nothing
                End Select
                Dim pEnvelope As IEnvelope = pPolygon.Envelope
                Dim dSpan As Double = Math.Abs(ux) * pEnvelope.Width + Math.Abs(uy) * pEnvelope.Height
                Dim dReach As Double = pEnvelope.Width + pEnvelope.Height
                Dim cx As Double = pEnvelope.UpperLeft.X + pEnvelope.Width / 2, cy As Double = pEnvelope.UpperLeft.Y - pEnvelope.Height / 2
                Dim dTotal As Double = CType(pPolygon, IArea).Area
                Dim lo As Double = 0, hi As Double = 1
                Dim pLine As IPolyline = Nothing
                For i = 1 To 100
                    Dim t As Double = (lo + hi) / 2
                    Dim qx As Double = cx + ux * (t - 0.5) * dSpan, qy As Double = cy + uy * (t - 0.5) * dSpan
                    pLine = New Polyline
                    pLine.SpatialReference = pPolygon.SpatialReference
                    AddCorner(pLine, qx + uy * dReach, qy - ux * dReach)
                    AddCorner(pLine, qx - uy * dReach, qy + ux * dReach)
                    Dim pSide As IPolygon = New Polygon
                    pSide.SpatialReference = pPolygon.SpatialReference
                    AddCorner(pSide, qx + uy * dReach, qy - ux * dReach)
                    AddCorner(pSide, qx - uy * dReach, qy + ux * dReach)
                    AddCorner(pSide, qx - uy * dReach - 2 * ux * dReach, qy + ux * dReach - 2 * uy * dReach)
                    AddCorner(pSide, qx + uy * dReach - 2 * ux * dReach, qy - ux * dReach - 2 * uy * dReach)
                    Dim dPart As Double = CType(CType(pPolygon, ITopologicalOperator).Intersect(pSide, esriGeometryDimension.esriGeometry2Dimension), IArea).Area
                    Dim dGot As Double = If(bByArea, dPart, dPart * 100 / dTotal)
                    If Math.Abs(dGot - dRequired) <= dPrecision Then Exit For
                    If dGot < dRequired Then lo = t Else hi = t
                Next
                Return pLine
            Catch
                Return Nothing
            End Try
        End Function

        Private Shared Sub AddCorner(ByVal pShape As IGeometry, ByVal x As Double, ByVal y As Double)
            Dim pPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
            pPoint.PutCoords(x, y)
            CType(pShape, IPointCollection).AddPoint(pPoint)
        End Sub

        ''' <summary>
        ''' Splits each multipart feature of the cursor into one feature per part: paths of a line,
        ''' points of a multipoint, and exterior rings of a polygon, each with the holes that lie in
        ''' it. Single-part features are left alone. iCount, the layer's reference and the
        ''' application change nothing here.
        ''' </summary>
        Public Function ET_Explode(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal iCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_Explode
            Try
                For Each pFeature In FeaturesOf(pCursor)
                    Dim pParts As List(Of IGeometry) = PartsOf(pFeature.ShapeCopy)
                    If pParts.Count > 1 Then StorePieces(pLayer, pFeature, pParts, pInvalidArea)
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Each part of a shape as a shape of its own kind.</summary>
        Private Shared Function PartsOf(ByVal pShape As IGeometry) As List(Of IGeometry)
            Dim pParts As New List(Of IGeometry)
            If TypeOf pShape Is IMultipoint Then
                Dim pPoints As IPointCollection = CType(pShape, IPointCollection)
                For i = 0 To pPoints.PointCount - 1
                    Dim pPart As IGeometry = New Multipoint
                    pPart.SpatialReference = pShape.SpatialReference
                    CType(pPart, IPointCollection).AddPoint(pPoints.Point(i))
                    pParts.Add(pPart)
                Next
            ElseIf TypeOf pShape Is IPolyline Then
                Dim pPaths As IGeometryCollection = CType(pShape, IGeometryCollection)
                For i = 0 To pPaths.GeometryCount - 1
                    Dim pPart As IGeometry = New Polyline
                    pPart.SpatialReference = pShape.SpatialReference
                    CType(pPart, IGeometryCollection).AddGeometry(pPaths.Geometry(i))
                    pParts.Add(pPart)
                Next
            ElseIf TypeOf pShape Is IPolygon Then
                Dim pRings As IGeometryCollection = CType(pShape, IGeometryCollection)
                Dim dAreas As New List(Of Double), pHoles As New List(Of IRing)
                For i = 0 To pRings.GeometryCount - 1
                    Dim pRing As IRing = CType(pRings.Geometry(i), IRing)
                    If Not pRing.IsExterior Then pHoles.Add(pRing) : Continue For
                    Dim pPart As IGeometry = New Polygon
                    pPart.SpatialReference = pShape.SpatialReference
                    CType(pPart, IGeometryCollection).AddGeometry(pRing)
                    pParts.Add(pPart)
                    dAreas.Add(CType(pRing, IArea).Area)
                Next
                ' A hole belongs to the smallest exterior ring around it (an island in a hole is
                ' an exterior ring of its own).
                Dim iOwners = pHoles.Select(Function(h) Enumerable.Range(0, pParts.Count).Where(Function(k) CType(pParts(k), IRelationalOperator).Contains(h.FromPoint)).OrderBy(Function(k) dAreas(k)).DefaultIfEmpty(-1).First()).ToList()
                For i = 0 To pHoles.Count - 1
                    If iOwners(i) >= 0 Then CType(pParts(iOwners(i)), IGeometryCollection).AddGeometry(pHoles(i))
                Next
            Else
                pParts.Add(pShape)
            End If
            Return pParts
        End Function

    End Class

End Namespace
