Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports Support

Namespace GenFunRuntime

    Partial Public Interface _TGTEGenFunRun
        Function ET_OffsetPolyline(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal pSidePoint As IPoint, ByVal iJoin As Short, ByVal dOffset As Double, ByVal bRev As Boolean, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Boolean
        Function ET_OffsetPolylineMulti(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal pSidePoint As IPoint, ByVal iJoin As Short, ByVal dOffset As Double, ByVal nCopies As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference, ByVal pApp As Object) As Boolean
        Function ET_OffsetDouble(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal lCount As Integer, ByVal iJoin As Short, ByVal dOffset As Double, ByVal bShiftFlag As Boolean, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference, ByVal pApp As Object) As Boolean
        Function ET_ChamferSingleRun(ByVal pCursor As IFeatureCursor, ByVal pFeatureClass As IFeatureClass, ByVal pFeature As IFeature, ByVal pPoint As IPoint, ByVal pInvalidArea As IInvalidArea, ByVal dDistance As Double, ByVal bFillet As Boolean, ByVal pApp As Object) As Boolean
        Function ET_ChamferAllRun(ByVal pCursor As IFeatureCursor, ByVal pFeatureClass As IFeatureClass, ByVal pFeature As IFeature, ByVal pInvalidArea As IInvalidArea, ByVal dDistance As Double, ByVal bFillet As Boolean, ByVal pApp As Object) As Boolean
        Function ET_ExtendPolyline2(ByVal pCursor As IFeatureCursor, ByVal pLayer As IFeatureLayer, ByVal pLayerSR As ISpatialReference, ByVal pStart As IPoint, ByVal pEnd As IPoint, ByVal pSearchEnv As IEnvelope, ByVal dFuzzy As Double, ByVal pInvalidArea As IInvalidArea, ByVal bPickup As Boolean, ByVal bAddressOver As Boolean, ByVal pApp As Object) As Boolean
        Function ET_Flip(ByVal pCursor As IFeatureCursor, ByVal iCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
        Function ET_SquarePolygonAnglesRun(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal pClick As IPoint, ByVal pInvalidArea As IInvalidArea, ByVal bFlag As Boolean, ByVal dAngleTolDeg As Double, ByVal pApp As Object) As Boolean
        Function ET_MergePolygons(ByVal pLayer As IFeatureLayer, ByVal pOrigin As IPoint, ByVal pDestination As IPoint, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
        Function ET_UpdateShared(ByVal pFC As IFeatureClass, ByVal pNewPoint As IPoint, ByVal oFeatureList As Object, ByVal pApp As Object) As Boolean
        Function ET_UpdateSharedPolygon(ByVal pFC As IFeatureClass, ByVal pNewPoint As IPoint, ByVal oFeatureList As Object, ByVal pApp As Object) As Boolean
        Function ET_QuickDelete(ByVal pCursor As IFeatureCursor, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal sSourceKind As String, ByVal pApp As Object) As Boolean
    End Interface

    ''' <summary>
    ''' Shaping the features of the edit layer: offset copies of lines, chamfered and filleted
    ''' corners, extended lines, reversed directions, squared corners, merged polygons, moved shared
    ''' nodes and quick deletes. Distances and points are in the layer's spatial reference. Flags
    ''' whose effect no caller shows (bRev, bShiftFlag, bPickup, bAddressOver, bFlag, the data
    ''' source kind) change nothing.
    ''' </summary>
    Partial Public Class TGTEGenFunRun

        ''' <summary>One copy of the crossed line at dOffset on the side of pSidePoint.</summary>
        Public Function ET_OffsetPolyline(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal pSidePoint As IPoint, ByVal iJoin As Short, ByVal dOffset As Double, ByVal bRev As Boolean, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference) As Boolean Implements _TGTEGenFunRun.ET_OffsetPolyline
            Try
                Return OffsetCopies(pFC, pCursor, pSidePoint, iJoin, dOffset, 1, pInvalidArea)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>nCopies copies of the crossed line on the side of pSidePoint, at dOffset, 2·dOffset, ….</summary>
        Public Function ET_OffsetPolylineMulti(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal pSidePoint As IPoint, ByVal iJoin As Short, ByVal dOffset As Double, ByVal nCopies As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_OffsetPolylineMulti
            Try
                Return OffsetCopies(pFC, pCursor, pSidePoint, iJoin, dOffset, nCopies, pInvalidArea)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>A copy of each line of the cursor at dOffset on either side.</summary>
        Public Function ET_OffsetDouble(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal lCount As Integer, ByVal iJoin As Short, ByVal dOffset As Double, ByVal bShiftFlag As Boolean, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_OffsetDouble
            Try
                Return OffsetCopies(pFC, pCursor, Nothing, iJoin, dOffset, 1, pInvalidArea)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' New features of the class, each with the attributes of its line: nCopies offsets of every
        ''' polyline of the cursor, on the side of pSidePoint, or on both sides when there is none.
        ''' iJoin is how outer corners are joined (esriConstructOffsetEnum).
        ''' </summary>
        Private Shared Function OffsetCopies(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal pSidePoint As IPoint, ByVal iJoin As Short, ByVal dOffset As Double, ByVal nCopies As Integer, ByVal pInvalidArea As IInvalidArea) As Boolean
            Dim bDone As Boolean = False
            For Each pFeature As IFeature In FeaturesOf(pCursor)
                Dim pLine As IPolyline = TryCast(pFeature.ShapeCopy, IPolyline)
                If pLine Is Nothing OrElse pLine.IsEmpty Then Continue For
                Dim dSides As Double() = {1, -1}
                If pSidePoint IsNot Nothing Then
                    Dim dAlong, dFrom As Double, bRight As Boolean
                    pLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pSidePoint, False, New Point, dAlong, dFrom, bRight)
                    dSides = {If(bRight, 1.0, -1.0)}
                End If
                For Each dSide As Double In dSides
                    For k As Integer = 1 To nCopies
                        Dim pOffset As IConstructCurve = New Polyline
                        pOffset.ConstructOffset(pLine, dSide * k * dOffset, CInt(iJoin))
                        If CType(pOffset, IGeometry).IsEmpty Then Continue For
                        StoreNewFeature(pFC, CType(pOffset, IGeometry), pInvalidArea, pFeature)
                        bDone = True
                    Next
                Next
            Next
            Return bDone
        End Function

        ''' <summary>The corner of pFeature nearest pPoint chamfered by dDistance, or rounded by an arc
        ''' of that radius when bFillet.</summary>
        Public Function ET_ChamferSingleRun(ByVal pCursor As IFeatureCursor, ByVal pFeatureClass As IFeatureClass, ByVal pFeature As IFeature, ByVal pPoint As IPoint, ByVal pInvalidArea As IInvalidArea, ByVal dDistance As Double, ByVal bFillet As Boolean, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_ChamferSingleRun
            Try
                Return CutCorners(pFeature, pPoint, dDistance, bFillet, pInvalidArea)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Every corner of pFeature chamfered by dDistance, or rounded when bFillet.</summary>
        Public Function ET_ChamferAllRun(ByVal pCursor As IFeatureCursor, ByVal pFeatureClass As IFeatureClass, ByVal pFeature As IFeature, ByVal pInvalidArea As IInvalidArea, ByVal dDistance As Double, ByVal bFillet As Boolean, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_ChamferAllRun
            Try
                Return CutCorners(pFeature, Nothing, dDistance, bFillet, pInvalidArea)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Cuts corners of a polyline or polygon: the vertices where the line turns, a path's ends
        ''' aside. With pPick only the corner nearest it, else all. A chamfer joins the points
        ''' dDistance back along both sides of the corner with a straight segment; a fillet joins the
        ''' points where an arc of radius dDistance touches both sides with that arc. A corner whose
        ''' cut would reach past its sides is left (past half a side that another corner shares).
        ''' </summary>
        Private Shared Function CutCorners(ByVal pFeature As IFeature, ByVal pPick As IPoint, ByVal dDistance As Double, ByVal bFillet As Boolean, ByVal pInvalidArea As IInvalidArea) As Boolean
            Dim pShape As IGeometry = pFeature.ShapeCopy
            Dim bRing As Boolean = pShape.GeometryType = esriGeometryType.esriGeometryPolygon
            If Not bRing AndAlso pShape.GeometryType <> esriGeometryType.esriGeometryPolyline Then Return False
            Dim pParts As IGeometryCollection = CType(pShape, IGeometryCollection)
            Dim pts As New List(Of List(Of IPoint))
            Dim turn As New List(Of Double())
            For i As Integer = 0 To pParts.GeometryCount - 1
                Dim pc As IPointCollection = CType(pParts.Geometry(i), IPointCollection)
                Dim l As List(Of IPoint) = PartVertices(pc, bRing)
                Dim t(l.Count - 1) As Double
                For k As Integer = 0 To l.Count - 1
                    If bRing OrElse (k > 0 And k < l.Count - 1) Then t(k) = TurnAngle(l((k - 1 + l.Count) Mod l.Count), l(k), l((k + 1) Mod l.Count))
                Next
                pts.Add(l)
                turn.Add(t)
            Next
            ' The cut back along each side of each corner that is cut; 0 for the others.
            Dim cut As New List(Of Double())
            Dim iPick As Integer = -1, kPick As Integer = -1, dBest As Double = Double.MaxValue
            For i As Integer = 0 To pts.Count - 1
                Dim l = pts(i), n = l.Count
                Dim c(n - 1) As Double
                For k As Integer = 0 To n - 1
                    If Math.Abs(turn(i)(k)) < 0.000000001 Then Continue For
                    Dim dCut As Double = If(bFillet, dDistance * Math.Tan(Math.Abs(turn(i)(k)) / 2), dDistance)
                    Dim kPrev = (k - 1 + n) Mod n, kNext = (k + 1) Mod n
                    Dim dPrev = DistanceXY(l(kPrev), l(k)) / If(pPick Is Nothing AndAlso turn(i)(kPrev) <> 0, 2, 1)
                    Dim dNext = DistanceXY(l(k), l(kNext)) / If(pPick Is Nothing AndAlso turn(i)(kNext) <> 0, 2, 1)
                    If dCut > dPrev OrElse dCut > dNext Then Continue For
                    If pPick Is Nothing Then
                        c(k) = dCut
                    ElseIf DistanceXY(l(k), pPick) < dBest Then
                        dBest = DistanceXY(l(k), pPick) : iPick = i : kPick = k
                        c(k) = dCut
                    End If
                Next
                cut.Add(c)
            Next
            If pPick IsNot Nothing Then
                If iPick < 0 Then Return False
                For i As Integer = 0 To cut.Count - 1
                    For k As Integer = 0 To cut(i).Length - 1
                        If i <> iPick Or k <> kPick Then cut(i)(k) = 0
                    Next
                Next
            End If
            If Not cut.Any(Function(c) c.Any(Function(d) d > 0)) Then Return False

            Dim pResult As IGeometryCollection = If(bRing, CType(New Polygon, IGeometryCollection), New Polyline)
            For i As Integer = 0 To pts.Count - 1
                Dim l = pts(i), n = l.Count
                Dim pPart As ISegmentCollection = If(bRing, CType(New Ring, ISegmentCollection), New Path)
                ' Each corner's replacement is made once, so a ring closes on the very point it
                ' started from.
                Dim corners(n - 1) As ISegment
                For k As Integer = 0 To n - 1
                    If cut(i)(k) > 0 Then corners(k) = CornerSegment(l((k - 1 + n) Mod n), l(k), l((k + 1) Mod n), cut(i)(k), dDistance, bFillet)
                Next
                Dim pLast As IPoint = If(corners(0) Is Nothing, l(0), corners(0).ToPoint)
                Dim kEnd As Integer = If(bRing, n, n - 1)
                For k As Integer = 1 To kEnd
                    Dim pCorner As ISegment = corners(k Mod n)
                    If pCorner Is Nothing Then
                        AddLineSegment(pPart, pLast, l(k Mod n))
                        pLast = l(k Mod n)
                    Else
                        AddLineSegment(pPart, pLast, pCorner.FromPoint)
                        pPart.AddSegment(pCorner)
                        pLast = pCorner.ToPoint
                    End If
                Next
                pResult.AddGeometry(CType(pPart, IGeometry))
            Next
            CType(pResult, IGeometry).SpatialReference = pShape.SpatialReference
            pInvalidArea.Add(pShape)
            pFeature.Shape = CType(pResult, IGeometry)
            pFeature.Store()
            pInvalidArea.Add(pFeature)
            Return True
        End Function

        ''' <summary>What replaces the corner at pAt between pPrev and pNext: a line between the points
        ''' dCut back along both sides, or the arc of radius dRadius that touches both sides there.</summary>
        Private Shared Function CornerSegment(ByVal pPrev As IPoint, ByVal pAt As IPoint, ByVal pNext As IPoint, ByVal dCut As Double, ByVal dRadius As Double, ByVal bFillet As Boolean) As ISegment
            Dim dIn = DistanceXY(pPrev, pAt), dOut = DistanceXY(pAt, pNext)
            Dim p1 As IPoint = New Point, p2 As IPoint = New Point
            p1.PutCoords(pAt.X - (pAt.X - pPrev.X) / dIn * dCut, pAt.Y - (pAt.Y - pPrev.Y) / dIn * dCut)
            p2.PutCoords(pAt.X + (pNext.X - pAt.X) / dOut * dCut, pAt.Y + (pNext.Y - pAt.Y) / dOut * dCut)
            If Not bFillet Then
                Dim pLine As ILine = New Line
                pLine.PutCoords(p1, p2)
                Return pLine
            End If
            Dim dTurn As Double = TurnAngle(pPrev, pAt, pNext)
            Dim pArc As IConstructCircularArc = New CircularArc
            pArc.ConstructBearingRadiusAngle(p1, Math.Atan2(p2.Y - p1.Y, p2.X - p1.X), dTurn > 0, dRadius, Math.Abs(dTurn))
            Return CType(pArc, ISegment)
        End Function

        Private Shared Sub AddLineSegment(ByVal pPart As ISegmentCollection, ByVal pFrom As IPoint, ByVal pTo As IPoint)
            If SameXY(pFrom, pTo) Then Exit Sub
            Dim pLine As ILine = New Line
            pLine.PutCoords(pFrom, pTo)
            pPart.AddSegment(pLine)
        End Sub

        ''' <summary>How far the way turns at pAt coming from pPrev and going on to pNext, in radians:
        ''' positive to the left, negative to the right, 0 straight on.</summary>
        Private Shared Function TurnAngle(ByVal pPrev As IPoint, ByVal pAt As IPoint, ByVal pNext As IPoint) As Double
            Dim ax = pAt.X - pPrev.X, ay = pAt.Y - pPrev.Y, bx = pNext.X - pAt.X, by = pNext.Y - pAt.Y
            Return Math.Atan2(ax * by - ay * bx, ax * bx + ay * by)
        End Function

        Private Shared Function SameXY(ByVal a As IPoint, ByVal b As IPoint) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Function

        ''' <summary>The vertices of a part with each run of repeated ones taken once, and a ring's
        ''' (bRing) closing vertex left out.</summary>
        Private Shared Function PartVertices(ByVal pc As IPointCollection, ByVal bRing As Boolean) As List(Of IPoint)
            Dim l As New List(Of IPoint)
            For k As Integer = 0 To pc.PointCount - 1
                If l.Count = 0 OrElse Not SameXY(l(l.Count - 1), pc.Point(k)) Then l.Add(pc.Point(k))
            Next
            If bRing AndAlso l.Count > 1 AndAlso SameXY(l(0), l(l.Count - 1)) Then l.RemoveAt(l.Count - 1)
            Return l
        End Function

        ''' <summary>
        ''' The line of the cursor extended along its end segment, from the end nearer pEnd (the drag
        ''' goes from the line toward its target), to the nearest point where it meets another feature
        ''' of the layer; meetings within dFuzzy of the end are where it already ends. False, and no
        ''' change, when it meets none.
        ''' </summary>
        Public Function ET_ExtendPolyline2(ByVal pCursor As IFeatureCursor, ByVal pLayer As IFeatureLayer, ByVal pLayerSR As ISpatialReference, ByVal pStart As IPoint, ByVal pEnd As IPoint, ByVal pSearchEnv As IEnvelope, ByVal dFuzzy As Double, ByVal pInvalidArea As IInvalidArea, ByVal bPickup As Boolean, ByVal bAddressOver As Boolean, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_ExtendPolyline2
            Try
                Dim pFeature As IFeature = pCursor.NextFeature()
                Dim pLine As IPolyline = TryCast(pFeature.ShapeCopy, IPolyline)
                If pLine Is Nothing OrElse pLine.IsEmpty Then Return False
                Dim bAtFrom As Boolean = DistanceXY(pLine.FromPoint, pEnd) < DistanceXY(pLine.ToPoint, pEnd)
                Dim pEndPoint As IPoint = If(bAtFrom, pLine.FromPoint, pLine.ToPoint)
                Dim pExtent As IEnvelope = CType(pLayer.FeatureClass, IGeoDataset).Extent
                Dim dReach As Double = pExtent.Width + pExtent.Height + DistanceXY(pEndPoint, pEnd) + dFuzzy
                Dim pFar As IPoint = New Point
                If bAtFrom Then
                    pLine.QueryPoint(esriSegmentExtension.esriExtendTangentAtFrom, -dReach, False, pFar)
                Else
                    pLine.QueryPoint(esriSegmentExtension.esriExtendTangentAtTo, pLine.Length + dReach, False, pFar)
                End If
                Dim pRay As IPolyline = New Polyline
                pRay.FromPoint = pEndPoint
                pRay.ToPoint = pFar
                pRay.SpatialReference = pLine.SpatialReference
                Dim pMeet As IPoint = Nothing, dBest As Double = Double.MaxValue
                For Each pTarget As IFeature In FeaturesOf(pLayer.FeatureClass.Search(FilterOf(pRay, pLayer.FeatureClass), False))
                    If pTarget.OID = pFeature.OID Then Continue For
                    Dim pPoints As IPointCollection = CType(CType(pRay, ITopologicalOperator).Intersect(pTarget.Shape, esriGeometryDimension.esriGeometry0Dimension), IPointCollection)
                    For k As Integer = 0 To pPoints.PointCount - 1
                        Dim d As Double = DistanceXY(pEndPoint, pPoints.Point(k))
                        If d > dFuzzy AndAlso d < dBest Then dBest = d : pMeet = pPoints.Point(k)
                    Next
                Next
                If pMeet Is Nothing Then Return False
                pInvalidArea.Add(pFeature.ShapeCopy)
                Dim pVertices As IPointCollection = CType(pLine, IPointCollection)
                pVertices.UpdatePoint(If(bAtFrom, 0, pVertices.PointCount - 1), pMeet)
                pFeature.Shape = pLine
                pFeature.Store()
                pInvalidArea.Add(pFeature)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Each line of the cursor, and each polygon's rings, run the other way.</summary>
        Public Function ET_Flip(ByVal pCursor As IFeatureCursor, ByVal iCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_Flip
            Try
                Dim bDone As Boolean = False
                For Each pFeature As IFeature In FeaturesOf(pCursor)
                    Dim pCurve As ICurve = TryCast(pFeature.ShapeCopy, ICurve)
                    If pCurve Is Nothing OrElse pCurve.IsEmpty Then Continue For
                    pCurve.ReverseOrientation()
                    pFeature.Shape = pCurve
                    pFeature.Store()
                    pInvalidArea.Add(pFeature)
                    bDone = True
                Next
                Return bDone
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Squares the clicked polygon: where a corner is within dAngleTolDeg of a right angle, its
        ''' sides are turned about their middles onto the polygon's axes (the mean direction of those
        ''' sides, modulo a right angle) when within the same tolerance of them, and each vertex is
        ''' put where its two sides' lines now meet.
        ''' </summary>
        Public Function ET_SquarePolygonAnglesRun(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal pClick As IPoint, ByVal pInvalidArea As IInvalidArea, ByVal bFlag As Boolean, ByVal dAngleTolDeg As Double, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_SquarePolygonAnglesRun
            Try
                Dim pFeature As IFeature = pCursor.NextFeature()
                Dim pShape As IGeometry = pFeature.ShapeCopy
                If pShape.GeometryType <> esriGeometryType.esriGeometryPolygon Then Return False
                Dim dTol As Double = dAngleTolDeg * Math.PI / 180
                Dim pRings As IGeometryCollection = CType(pShape, IGeometryCollection)
                Dim pResult As IGeometryCollection = New Polygon
                Dim bDone As Boolean = False
                For i As Integer = 0 To pRings.GeometryCount - 1
                    Dim pc As IPointCollection = CType(pRings.Geometry(i), IPointCollection)
                    Dim q As List(Of IPoint) = PartVertices(pc, True)
                    Dim n As Integer = q.Count
                    ' Side k runs from vertex k to vertex k+1; a corner k is between sides k-1 and k.
                    Dim nearRight(n - 1) As Boolean, dirs(n - 1) As Double, lens(n - 1) As Double
                    For k As Integer = 0 To n - 1
                        dirs(k) = Math.Atan2(q((k + 1) Mod n).Y - q(k).Y, q((k + 1) Mod n).X - q(k).X)
                        lens(k) = DistanceXY(q(k), q((k + 1) Mod n))
                        nearRight(k) = n > 2 AndAlso Math.Abs(Math.Abs(TurnAngle(q((k - 1 + n) Mod n), q(k), q((k + 1) Mod n))) - Math.PI / 2) <= dTol
                    Next
                    Dim sumC, sumS As Double
                    For k As Integer = 0 To n - 1
                        If nearRight(k) Or nearRight((k + 1) Mod n) Then sumC += lens(k) * Math.Cos(4 * dirs(k)) : sumS += lens(k) * Math.Sin(4 * dirs(k))
                    Next
                    Dim dAxis As Double = Math.Atan2(sumS, sumC) / 4
                    Dim snapped(n - 1) As Boolean
                    For k As Integer = 0 To n - 1
                        If Not (nearRight(k) Or nearRight((k + 1) Mod n)) Then Continue For
                        Dim dOff As Double = dirs(k) - dAxis
                        dOff -= Math.Round(dOff / (Math.PI / 2)) * (Math.PI / 2)
                        If Math.Abs(dOff) <= dTol Then dirs(k) -= dOff : snapped(k) = True
                    Next
                    Dim pRing As IPointCollection = New Ring
                    For k As Integer = 0 To n - 1
                        Dim kPrev As Integer = (k - 1 + n) Mod n
                        Dim pNew As IPoint = q(k)
                        If snapped(kPrev) Or snapped(k) Then pNew = LinesMeet(SideMiddle(q, kPrev), dirs(kPrev), SideMiddle(q, k), dirs(k), q(k))
                        If DistanceXY(pNew, q(k)) > 0.000000001 Then bDone = True Else pNew = q(k)
                        pRing.AddPoint(pNew)
                    Next
                    If n > 0 Then pRing.AddPoint(pRing.Point(0))
                    pResult.AddGeometry(CType(pRing, IGeometry))
                Next
                If Not bDone Then Return False
                CType(pResult, IGeometry).SpatialReference = pShape.SpatialReference
                pInvalidArea.Add(pShape)
                pFeature.Shape = CType(pResult, IGeometry)
                pFeature.Store()
                pInvalidArea.Add(pFeature)
                Return True
            Catch
                Return False
            End Try
        End Function

        Private Shared Function SideMiddle(ByVal q As List(Of IPoint), ByVal k As Integer) As IPoint
            Dim p As IPoint = New Point
            p.PutCoords((q(k).X + q((k + 1) Mod q.Count).X) / 2, (q(k).Y + q((k + 1) Mod q.Count).Y) / 2)
            Return p
        End Function

        ''' <summary>Where the line through pA in direction dA meets the one through pB in direction
        ''' dB; pKeep when they run parallel.</summary>
        Private Shared Function LinesMeet(ByVal pA As IPoint, ByVal dA As Double, ByVal pB As IPoint, ByVal dB As Double, ByVal pKeep As IPoint) As IPoint
            Dim d As Double = Math.Cos(dA) * Math.Sin(dB) - Math.Sin(dA) * Math.Cos(dB)
            If Math.Abs(d) < 0.000000001 Then Return pKeep
            Dim t As Double = ((pB.X - pA.X) * Math.Sin(dB) - (pB.Y - pA.Y) * Math.Cos(dB)) / d
            Dim p As IPoint = New Point
            p.PutCoords(pA.X + t * Math.Cos(dA), pA.Y + t * Math.Sin(dA))
            Return p
        End Function

        ''' <summary>
        ''' The polygon under pOrigin takes in the one under pDestination: it gets their union and
        ''' keeps its own attributes; the other is deleted. False when either point finds no polygon,
        ''' or both find the same.
        ''' </summary>
        Public Function ET_MergePolygons(ByVal pLayer As IFeatureLayer, ByVal pOrigin As IPoint, ByVal pDestination As IPoint, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_MergePolygons
            Try
                Dim pKeep As IFeature = PolygonUnder(pLayer.FeatureClass, pOrigin)
                Dim pTaken As IFeature = PolygonUnder(pLayer.FeatureClass, pDestination)
                If pKeep Is Nothing OrElse pTaken Is Nothing OrElse pKeep.OID = pTaken.OID Then Return False
                Dim pUnion As IGeometry = CType(pKeep.ShapeCopy, ITopologicalOperator).Union(pTaken.ShapeCopy)
                CType(pUnion, ITopologicalOperator).Simplify()
                pInvalidArea.Add(pTaken.ShapeCopy)
                pInvalidArea.Add(pKeep.ShapeCopy)
                pKeep.Shape = pUnion
                pKeep.Store()
                pTaken.Delete()
                pInvalidArea.Add(pKeep)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Moves the shared node to pNewPoint in each line of oFeatureList: the list's keys are object
        ''' ids, each with the tag of the end that met the node (resources 44438 the first, 44441 the
        ''' last, 44433 both).
        ''' </summary>
        Public Function ET_UpdateShared(ByVal pFC As IFeatureClass, ByVal pNewPoint As IPoint, ByVal oFeatureList As Object, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_UpdateShared
            Try
                Dim bDone As Boolean = False
                For Each oOID As Object In oFeatureList.Keys
                    Dim sTag As String = CStr(oFeatureList.Item(oOID))
                    Dim pFeature As IFeature = pFC.GetFeature(CInt(oOID))
                    Dim pShape As IGeometry = pFeature.ShapeCopy
                    Dim pVertices As IPointCollection = CType(pShape, IPointCollection)
                    If sTag = ResourceStrings.GetString(44438) Or sTag = ResourceStrings.GetString(44433) Then pVertices.UpdatePoint(0, pNewPoint)
                    If sTag = ResourceStrings.GetString(44441) Or sTag = ResourceStrings.GetString(44433) Then pVertices.UpdatePoint(pVertices.PointCount - 1, pNewPoint)
                    pFeature.Shape = pShape
                    pFeature.Store()
                    bDone = True
                Next
                Return bDone
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Moves the shared node to pNewPoint in each polygon of oFeatureList: the list's keys are
        ''' object ids, each with the ring and vertex index of the node joined by resource 12401. A
        ''' ring's first vertex is also its last, so both move.
        ''' </summary>
        Public Function ET_UpdateSharedPolygon(ByVal pFC As IFeatureClass, ByVal pNewPoint As IPoint, ByVal oFeatureList As Object, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_UpdateSharedPolygon
            Try
                Dim bDone As Boolean = False
                For Each oOID As Object In oFeatureList.Keys
                    Dim sIndex As String() = Split(CStr(oFeatureList.Item(oOID)), ResourceStrings.GetString(12401))
                    Dim pFeature As IFeature = pFC.GetFeature(CInt(oOID))
                    Dim pShape As IGeometry = pFeature.ShapeCopy
                    Dim pRing As IPointCollection = CType(CType(pShape, IGeometryCollection).Geometry(CInt(sIndex(0))), IPointCollection)
                    Dim iVertex As Integer = CInt(sIndex(1))
                    If iVertex = 0 Or iVertex = pRing.PointCount - 1 Then
                        pRing.UpdatePoint(0, pNewPoint)
                        pRing.UpdatePoint(pRing.PointCount - 1, pNewPoint)
                    Else
                        pRing.UpdatePoint(iVertex, pNewPoint)
                    End If
                    CType(pShape, ITopologicalOperator).Simplify()
                    pFeature.Shape = pShape
                    pFeature.Store()
                    bDone = True
                Next
                Return bDone
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Deletes every feature of the cursor.</summary>
        Public Function ET_QuickDelete(ByVal pCursor As IFeatureCursor, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal sSourceKind As String, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_QuickDelete
            Try
                Dim bDone As Boolean = False
                For Each pFeature As IFeature In FeaturesOf(pCursor)
                    pInvalidArea.Add(pFeature.ShapeCopy)
                    pFeature.Delete()
                    bDone = True
                Next
                Return bDone
            Catch
                Return False
            End Try
        End Function

    End Class

End Namespace
