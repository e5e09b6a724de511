Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

Namespace GenFunRuntime

    ''' <summary>
    ''' Graphics made from features: each function reads the features of the cursor its tool hands
    ''' it (in the layer's spatial reference), makes one shape or more from each, and adds them as
    ''' graphic elements, in the map's spatial reference, to the focus map's graphics container,
    ''' named with the text the tool passes. No feature is changed. The counts the tools pass are
    ''' for progress only.
    ''' </summary>
    Partial Public Interface _TGTEGenFunRun
        Function ET_BufferGraphics(ByVal pCursor As IFeatureCursor, ByVal sName As String, ByVal iCount As Integer, ByVal dDistance As Double, ByVal pApp As AppRef) As Boolean
        Function ET_BoundingCircleGraphics(ByVal pCursor As IFeatureCursor, ByVal sName As String, ByVal iCount As Integer, ByVal pApp As AppRef, ByVal bFromSelection As Boolean) As Boolean
        Function ET_BoundingRectangleGraphics(ByVal pCursor As IFeatureCursor, ByVal sOutName As String, ByVal iCount As Integer, ByVal pApp As AppRef) As Boolean
        Function ET_CentroidGraphics(ByVal pCursor As IFeatureCursor, ByVal sTargetName As String, ByVal iCount As Integer, ByVal pApp As AppRef) As Boolean
        Function ET_ConvexGraphics(ByVal pCursor As IFeatureCursor, ByVal sCreateBy As String, ByVal iCount As Integer, ByVal pApp As AppRef, ByVal bWholePart As Boolean) As Boolean
        Function ET_EACircleGraphics(ByVal pCursor As IFeatureCursor, ByVal sFieldName As String, ByVal iCount As Integer, ByVal pApp As AppRef) As Boolean
        Function ET_EnvelopeGraphics(ByVal pCursor As IFeatureCursor, ByVal sLogFile As String, ByVal iCount As Integer, ByVal pApp As AppRef, ByVal bHaveSelection As Boolean) As Boolean
        Function ET_FeaturesToGraphicsRun(ByVal pCursor As IFeatureCursor, ByVal sTargetName As String, ByVal iCount As Integer, ByVal pApp As AppRef) As Boolean
        Function ET_GraphicPointAtDistance(ByVal pCursor As IFeatureCursor, ByVal sFieldName As String, ByVal dDistance As Double, ByVal pSearchEnv As IEnvelope, ByVal pApp As AppRef) As Boolean
        Function ET_RandomGraphicsPg(ByVal pCursor As IFeatureCursor, ByVal sField As String, ByVal lCount As Integer, ByVal nPoints As Integer, ByVal pApp As AppRef) As Boolean
        Function ET_RandomGraphicsPl(ByVal pCursor As IFeatureCursor, ByVal sTrans As String, ByVal lCount As Integer, ByVal nPoints As Integer, ByVal pApp As AppRef) As Boolean
        Function ET_VertexGraphics(ByVal pCursor As IFeatureCursor, ByVal sVertices As String, ByVal lCount As Integer, ByVal pApp As AppRef) As Boolean
    End Interface

    Partial Public Class TGTEGenFunRun

        ''' <summary>A buffer polygon at dDistance (layer units) around each shape. No buffer is
        ''' made at a distance of zero or less.</summary>
        Public Function ET_BufferGraphics(ByVal pCursor As IFeatureCursor, ByVal sName As String, ByVal iCount As Integer, ByVal dDistance As Double, ByVal pApp As AppRef) As Boolean Implements _TGTEGenFunRun.ET_BufferGraphics
            Try
                If dDistance <= 0 Then Return False
                Dim pMap As IMap = MapOf(pApp)
                For Each pShape In CursorShapes(pCursor)
                    AddGraphic(pMap, CType(pShape, ITopologicalOperator).Buffer(dDistance), sName)
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>The smallest circle enclosing each shape's vertices. The tool's button flag
        ''' changes nothing its callers show, so each shape gets its circle either way.</summary>
        Public Function ET_BoundingCircleGraphics(ByVal pCursor As IFeatureCursor, ByVal sName As String, ByVal iCount As Integer, ByVal pApp As AppRef, ByVal bFromSelection As Boolean) As Boolean Implements _TGTEGenFunRun.ET_BoundingCircleGraphics
            Try
                Dim pMap As IMap = MapOf(pApp)
                For Each pShape In CursorShapes(pCursor)
                    Dim cx, cy, r As Double
                    SmallestCircle(ShapeVertices(pShape), cx, cy, r)
                    If r > 0 Then AddGraphic(pMap, CirclePolygon(cx, cy, r, pShape.SpatialReference), sName)
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>The rectangle of least area around each shape, turned as its convex hull asks
        ''' (the envelope tool gives the upright one).</summary>
        Public Function ET_BoundingRectangleGraphics(ByVal pCursor As IFeatureCursor, ByVal sOutName As String, ByVal iCount As Integer, ByVal pApp As AppRef) As Boolean Implements _TGTEGenFunRun.ET_BoundingRectangleGraphics
            Try
                Dim pMap As IMap = MapOf(pApp)
                For Each pShape In CursorShapes(pCursor)
                    Dim pRect As IPolygon = LeastRectangle(ShapeVertices(CType(pShape, ITopologicalOperator).ConvexHull()), pShape.SpatialReference)
                    If pRect IsNot Nothing Then AddGraphic(pMap, pRect, sOutName)
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>A point at each shape's centroid; a shape without area (a line, a point)
        ''' gives the centre of its envelope.</summary>
        Public Function ET_CentroidGraphics(ByVal pCursor As IFeatureCursor, ByVal sTargetName As String, ByVal iCount As Integer, ByVal pApp As AppRef) As Boolean Implements _TGTEGenFunRun.ET_CentroidGraphics
            Try
                Dim pMap As IMap = MapOf(pApp)
                For Each pShape In CursorShapes(pCursor)
                    Dim pArea As IArea = If(TypeOf pShape Is IArea, CType(pShape, IArea), CType(pShape.Envelope, IArea))
                    AddGraphic(pMap, pArea.Centroid, sTargetName)
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>The convex hull of each shape as a whole (bWholePart, any button but the left),
        ''' or of each of its parts: each path of a line, each outer ring of a polygon.</summary>
        Public Function ET_ConvexGraphics(ByVal pCursor As IFeatureCursor, ByVal sCreateBy As String, ByVal iCount As Integer, ByVal pApp As AppRef, ByVal bWholePart As Boolean) As Boolean Implements _TGTEGenFunRun.ET_ConvexGraphics
            Try
                Dim pMap As IMap = MapOf(pApp)
                For Each pShape In CursorShapes(pCursor)
                    If bWholePart OrElse Not TypeOf pShape Is IGeometryCollection Then
                        AddGraphic(pMap, CType(pShape, ITopologicalOperator).ConvexHull(), sCreateBy)
                    Else
                        Dim pParts As IGeometryCollection = CType(pShape, IGeometryCollection)
                        For i As Integer = 0 To pParts.GeometryCount - 1
                            Dim pPart As IGeometry = pParts.Geometry(i)
                            If TypeOf pPart Is IRing AndAlso Not CType(pPart, IRing).IsExterior Then Continue For
                            Dim pHull As IGeometry = CType(pPart, ITopologicalOperator).ConvexHull()
                            pHull.SpatialReference = pShape.SpatialReference
                            AddGraphic(pMap, pHull, sCreateBy)
                        Next
                    End If
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>The equal-area circle of each polygon: centred on its centroid, with the
        ''' polygon's area. Shapes without area get none.</summary>
        Public Function ET_EACircleGraphics(ByVal pCursor As IFeatureCursor, ByVal sFieldName As String, ByVal iCount As Integer, ByVal pApp As AppRef) As Boolean Implements _TGTEGenFunRun.ET_EACircleGraphics
            Try
                Dim pMap As IMap = MapOf(pApp)
                For Each pShape In CursorShapes(pCursor)
                    If Not TypeOf pShape Is IPolygon Then Continue For
                    Dim pArea As IArea = CType(pShape, IArea)
                    If pArea.Area <= 0 Then Continue For
                    Dim pCentre As IPoint = pArea.Centroid
                    AddGraphic(pMap, CirclePolygon(pCentre.X, pCentre.Y, Math.Sqrt(pArea.Area / Math.PI), pShape.SpatialReference), sFieldName)
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>The envelope of each shape, upright on the map, as a polygon. Where the tool
        ''' names a log file, a line per feature is added to it: the object id and the envelope's
        ''' XMin, YMin, XMax, YMax in map coordinates, separated by commas. The button flag changes
        ''' nothing its callers show.</summary>
        Public Function ET_EnvelopeGraphics(ByVal pCursor As IFeatureCursor, ByVal sLogFile As String, ByVal iCount As Integer, ByVal pApp As AppRef, ByVal bHaveSelection As Boolean) As Boolean Implements _TGTEGenFunRun.ET_EnvelopeGraphics
            Try
                Dim pMap As IMap = MapOf(pApp)
                Dim log As New List(Of String)
                For Each pFeature In FeaturesOf(pCursor)
                    Dim pShape As IGeometry = pFeature.ShapeCopy
                    If pShape Is Nothing OrElse pShape.IsEmpty Then Continue For
                    pShape.Project(pMap.SpatialReference)
                    Dim pEnv As IEnvelope = pShape.Envelope
                    Dim x0 As Double = pEnv.UpperLeft.X, y0 As Double = pEnv.UpperLeft.Y - pEnv.Height
                    AddGraphic(pMap, RectanglePolygon(x0, y0, pEnv.Width, pEnv.Height, 0, pMap.SpatialReference), "")
                    log.Add(String.Join(",", pFeature.OID, Num(x0), Num(y0), Num(x0 + pEnv.Width), Num(y0 + pEnv.Height)))
                Next
                RefreshGraphics(pMap)
                If Len(Trim(sLogFile)) > 0 Then System.IO.File.AppendAllLines(Trim(sLogFile), log)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>A copy of each shape: a marker for a point (one per point of a multipoint), a
        ''' line element for a line, a polygon element for a polygon.</summary>
        Public Function ET_FeaturesToGraphicsRun(ByVal pCursor As IFeatureCursor, ByVal sTargetName As String, ByVal iCount As Integer, ByVal pApp As AppRef) As Boolean Implements _TGTEGenFunRun.ET_FeaturesToGraphicsRun
            Try
                Dim pMap As IMap = MapOf(pApp)
                For Each pShape In CursorShapes(pCursor)
                    If TypeOf pShape Is IMultipoint Then
                        For Each pPoint In ShapeVertices(pShape)
                            AddGraphic(pMap, pPoint, sTargetName)
                        Next
                    Else
                        AddGraphic(pMap, pShape, sTargetName)
                    End If
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>A point dDistance along each line from its start, or along a polygon's
        ''' boundary from its first vertex; a distance past the end gives the end.</summary>
        Public Function ET_GraphicPointAtDistance(ByVal pCursor As IFeatureCursor, ByVal sFieldName As String, ByVal dDistance As Double, ByVal pSearchEnv As IEnvelope, ByVal pApp As AppRef) As Boolean Implements _TGTEGenFunRun.ET_GraphicPointAtDistance
            Try
                Dim pMap As IMap = MapOf(pApp)
                For Each pShape In CursorShapes(pCursor)
                    If TypeOf pShape Is IPolygon Then pShape = CType(pShape, ITopologicalOperator).Boundary
                    If Not TypeOf pShape Is IPolyline Then Continue For
                    Dim pPoint As IPoint = New Point
                    CType(pShape, ICurve).QueryPoint(esriSegmentExtension.esriNoExtension, dDistance, False, pPoint)
                    AddGraphic(pMap, pPoint, sFieldName)
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>nPoints random points inside each polygon: drawn in its envelope and kept
        ''' when the polygon contains them.</summary>
        Public Function ET_RandomGraphicsPg(ByVal pCursor As IFeatureCursor, ByVal sField As String, ByVal lCount As Integer, ByVal nPoints As Integer, ByVal pApp As AppRef) As Boolean Implements _TGTEGenFunRun.ET_RandomGraphicsPg
            Try
                Dim pMap As IMap = MapOf(pApp)
                Dim rnd As New Random()
                For Each pShape In CursorShapes(pCursor)
                    If Not TypeOf pShape Is IPolygon OrElse CType(pShape, IArea).Area <= 0 Then Continue For
                    Dim pEnv As IEnvelope = pShape.Envelope
                    Dim dLeft As Double = pEnv.UpperLeft.X, dBottom As Double = pEnv.UpperLeft.Y - pEnv.Height
                    Dim nMade As Integer = 0
                    ' A polygon fills at least some of its envelope; the tries are bounded so that
                    ' a sliver cannot hold the loop.
                    For nTry As Integer = 1 To 1000 * nPoints
                        If nMade >= nPoints Then Exit For
                        Dim pPoint As IPoint = New Point
                        pPoint.PutCoords(dLeft + rnd.NextDouble() * pEnv.Width, dBottom + rnd.NextDouble() * pEnv.Height)
                        pPoint.SpatialReference = pShape.SpatialReference
                        If CType(pShape, IRelationalOperator).Contains(pPoint) Then
                            AddGraphic(pMap, pPoint, sField)
                            nMade += 1
                        End If
                    Next
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>nPoints random points along each line (or polygon outline).</summary>
        Public Function ET_RandomGraphicsPl(ByVal pCursor As IFeatureCursor, ByVal sTrans As String, ByVal lCount As Integer, ByVal nPoints As Integer, ByVal pApp As AppRef) As Boolean Implements _TGTEGenFunRun.ET_RandomGraphicsPl
            Try
                Dim pMap As IMap = MapOf(pApp)
                Dim rnd As New Random()
                For Each pShape In CursorShapes(pCursor)
                    If Not TypeOf pShape Is ICurve Then Continue For
                    For i As Integer = 1 To nPoints
                        Dim pPoint As IPoint = New Point
                        CType(pShape, ICurve).QueryPoint(esriSegmentExtension.esriNoExtension, rnd.NextDouble(), True, pPoint)
                        AddGraphic(pMap, pPoint, sTrans)
                    Next
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>A point at each vertex of each shape; a ring's closing vertex is its first.</summary>
        Public Function ET_VertexGraphics(ByVal pCursor As IFeatureCursor, ByVal sVertices As String, ByVal lCount As Integer, ByVal pApp As AppRef) As Boolean Implements _TGTEGenFunRun.ET_VertexGraphics
            Try
                Dim pMap As IMap = MapOf(pApp)
                For Each pShape In CursorShapes(pCursor)
                    For Each pPoint In ShapeVertices(pShape)
                        AddGraphic(pMap, pPoint, sVertices)
                    Next
                Next
                RefreshGraphics(pMap)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>The non-empty shapes of the cursor's features, as copies.</summary>
        Friend Shared Function CursorShapes(ByVal pCursor As IFeatureCursor) As List(Of IGeometry)
            Dim list As New List(Of IGeometry)
            For Each pFeature In FeaturesOf(pCursor)
                Dim pShape As IGeometry = pFeature.ShapeCopy
                If pShape IsNot Nothing AndAlso Not pShape.IsEmpty Then list.Add(pShape)
            Next
            Return list
        End Function

        ''' <summary>The vertices of a shape, part by part, each once: a ring's closing vertex,
        ''' which repeats its first, is left out.</summary>
        Friend Shared Function ShapeVertices(ByVal pShape As IGeometry) As List(Of IPoint)
            Dim list As New List(Of IPoint)
            If TypeOf pShape Is IPoint Then
                list.Add(CType(pShape, IPoint))
            ElseIf TypeOf pShape Is IGeometryCollection AndAlso TypeOf pShape Is IPolycurve Then
                Dim pParts As IGeometryCollection = CType(pShape, IGeometryCollection)
                For i As Integer = 0 To pParts.GeometryCount - 1
                    Dim pPoints As IPointCollection = CType(pParts.Geometry(i), IPointCollection)
                    Dim n As Integer = pPoints.PointCount
                    If TypeOf pParts.Geometry(i) Is IRing AndAlso n > 1 AndAlso pPoints.Point(0).X = pPoints.Point(n - 1).X AndAlso pPoints.Point(0).Y = pPoints.Point(n - 1).Y Then n -= 1
                    For k As Integer = 0 To n - 1
                        list.Add(pPoints.Point(k))
                    Next
                Next
            ElseIf TypeOf pShape Is IPointCollection Then
                list.AddRange(PointsOf(CType(pShape, IPointCollection)))
            End If
            For Each pPoint In list
                pPoint.SpatialReference = pShape.SpatialReference
            Next
            Return list
        End Function

        ''' <summary>Adds an element for a shape given in its layer's spatial reference: a marker
        ''' for a point, a line element for a polyline, a polygon element for a polygon. The shape
        ''' is projected to the map's spatial reference and the element named sName.</summary>
        Friend Shared Sub AddGraphic(ByVal pMap As IMap, ByVal pShape As IGeometry, ByVal sName As String)
            Dim pElement As IElement
            Select Case pShape.GeometryType
                Case esriGeometryType.esriGeometryPoint
                    pElement = New MarkerElement
                Case esriGeometryType.esriGeometryPolyline
                    pElement = New LineElement
                Case esriGeometryType.esriGeometryPolygon
                    pElement = New PolygonElement
                Case Else
                    Exit Sub
            End Select
            pShape.Project(pMap.SpatialReference)
            pElement.Geometry = pShape
            CType(pElement, IElementProperties).Name = sName
            CType(pMap, IGraphicsContainer).AddElement(pElement, 0)
        End Sub

        Friend Shared Sub RefreshGraphics(ByVal pMap As IMap)
            CType(pMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
        End Sub

        ''' <summary>A whole circle as a polygon.</summary>
        Friend Shared Function CirclePolygon(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal pSR As ISpatialReference) As IPolygon
            Dim pCentre As IPoint = New Point
            pCentre.PutCoords(cx, cy)
            pCentre.SpatialReference = pSR
            Dim pArc As IConstructCircularArc = New CircularArc
            pArc.ConstructCircle(pCentre, r, False)
            Dim pCircle As IPolygon = New Polygon
            CType(pCircle, ISegmentCollection).AddSegment(CType(pArc, ISegment))
            pCircle.SpatialReference = pSR
            Return pCircle
        End Function

        ''' <summary>A rectangle as a polygon, clockwise: its corner (x0, y0), its side dAlong
        ''' long at the angle a (radians) and its side dAcross long across it.</summary>
        Friend Shared Function RectanglePolygon(ByVal x0 As Double, ByVal y0 As Double, ByVal dAlong As Double, ByVal dAcross As Double, ByVal a As Double, ByVal pSR As ISpatialReference) As IPolygon
            Dim pRect As IPolygon = New Polygon
            Dim pPoints As IPointCollection = CType(pRect, IPointCollection)
            Dim ux As Double = Math.Cos(a), uy As Double = Math.Sin(a)
            Dim corners As Double() = {0, 0, 0, 1, 1, 1, 1, 0, 0, 0}
            For k As Integer = 0 To corners.Length - 2 Step 2
                Dim s As Double = corners(k) * dAlong, t As Double = corners(k + 1) * dAcross
                Dim pPoint As IPoint = New Point
                pPoint.PutCoords(x0 + s * ux - t * uy, y0 + s * uy + t * ux)
                pPoints.AddPoint(pPoint)
            Next
            pRect.SpatialReference = pSR
            Return pRect
        End Function

        ''' <summary>The rectangle of least area holding the vertices of a convex hull: one of its
        ''' sides lies along a side of the hull. Nothing when the hull has no area.</summary>
        Friend Shared Function LeastRectangle(ByVal pHull As List(Of IPoint), ByVal pSR As ISpatialReference) As IPolygon
            Dim n As Integer = pHull.Count
            If n < 3 Then Return Nothing
            Dim dBest As Double = Double.MaxValue, aBest, s0, t0, sLen, tLen As Double
            For i As Integer = 0 To n - 1
                Dim pNext As IPoint = pHull((i + 1) Mod n)
                If pNext.X = pHull(i).X AndAlso pNext.Y = pHull(i).Y Then Continue For
                Dim a As Double = Math.Atan2(pNext.Y - pHull(i).Y, pNext.X - pHull(i).X)
                Dim ux As Double = Math.Cos(a), uy As Double = Math.Sin(a)
                Dim sMin As Double = Double.MaxValue, tMin As Double = Double.MaxValue
                Dim sMax As Double = Double.MinValue, tMax As Double = Double.MinValue
                For Each pPoint In pHull
                    Dim s As Double = pPoint.X * ux + pPoint.Y * uy, t As Double = -pPoint.X * uy + pPoint.Y * ux
                    sMin = Math.Min(sMin, s) : sMax = Math.Max(sMax, s)
                    tMin = Math.Min(tMin, t) : tMax = Math.Max(tMax, t)
                Next
                If (sMax - sMin) * (tMax - tMin) < dBest Then
                    dBest = (sMax - sMin) * (tMax - tMin)
                    aBest = a : s0 = sMin : t0 = tMin : sLen = sMax - sMin : tLen = tMax - tMin
                End If
            Next
            If dBest <= 0 OrElse dBest = Double.MaxValue Then Return Nothing
            Return RectanglePolygon(s0 * Math.Cos(aBest) - t0 * Math.Sin(aBest), s0 * Math.Sin(aBest) + t0 * Math.Cos(aBest), sLen, tLen, aBest, pSR)
        End Function

        ''' <summary>The smallest circle holding all the points (Welzl's algorithm, taken
        ''' incrementally over the points in shuffled order); radius 0 for one point or none.</summary>
        Friend Shared Sub SmallestCircle(ByVal pPoints As List(Of IPoint), ByRef cx As Double, ByRef cy As Double, ByRef r As Double)
            Dim p As List(Of Double()) = pPoints.Select(Function(q) New Double() {q.X, q.Y}).ToList()
            Dim rnd As New Random(0)
            For i As Integer = p.Count - 1 To 1 Step -1
                Dim j As Integer = rnd.Next(i + 1)
                Dim t As Double() = p(i) : p(i) = p(j) : p(j) = t
            Next
            Dim c As Double() = {0, 0, 0}
            If p.Count > 0 Then c = New Double() {p(0)(0), p(0)(1), 0}
            For i As Integer = 1 To p.Count - 1
                If InCircle(c, p(i)) Then Continue For
                c = New Double() {p(i)(0), p(i)(1), 0}
                For j As Integer = 0 To i - 1
                    If InCircle(c, p(j)) Then Continue For
                    c = CircleOn(p(i), p(j))
                    For k As Integer = 0 To j - 1
                        If Not InCircle(c, p(k)) Then c = CircleOn(p(i), p(j), p(k))
                    Next
                Next
            Next
            cx = c(0) : cy = c(1) : r = c(2)
        End Sub

        Private Shared Function InCircle(ByVal c As Double(), ByVal p As Double()) As Boolean
            Return Math.Sqrt((p(0) - c(0)) ^ 2 + (p(1) - c(1)) ^ 2) <= c(2) * (1 + 0.000000000001) + 0.000000000001
        End Function

        ''' <summary>The circle with the segment a-b as diameter.</summary>
        Private Shared Function CircleOn(ByVal a As Double(), ByVal b As Double()) As Double()
            Return New Double() {(a(0) + b(0)) / 2, (a(1) + b(1)) / 2, Math.Sqrt((a(0) - b(0)) ^ 2 + (a(1) - b(1)) ^ 2) / 2}
        End Function

        ''' <summary>The circle through a, b and c; for points in a line, the circle on the two
        ''' farthest apart.</summary>
        Private Shared Function CircleOn(ByVal a As Double(), ByVal b As Double(), ByVal c As Double()) As Double()
            Dim bx As Double = b(0) - a(0), by As Double = b(1) - a(1), qx As Double = c(0) - a(0), qy As Double = c(1) - a(1)
            Dim d As Double = 2 * (bx * qy - by * qx)
            If Math.Abs(d) <= 0.000000000001 * (bx * bx + by * by + qx * qx + qy * qy) Then
                Return {CircleOn(a, b), CircleOn(a, c), CircleOn(b, c)}.OrderByDescending(Function(x) x(2)).First()
            End If
            Dim ux As Double = (qy * (bx * bx + by * by) - by * (qx * qx + qy * qy)) / d
            Dim uy As Double = (bx * (qx * qx + qy * qy) - qx * (bx * bx + by * by)) / d
            Return New Double() {a(0) + ux, a(1) + uy, Math.Sqrt(ux * ux + uy * uy)}
        End Function

        ''' <summary>A number as the log writes it, whatever the regional settings.</summary>
        Private Shared Function Num(ByVal d As Double) As String
            Return d.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
