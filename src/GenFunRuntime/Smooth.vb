Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports Support

Namespace GenFunRuntime

    Partial Public Interface _TGTEGenFunRun
        Function ET_SmoothRun(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal sMethod As String, ByVal iSmooth As Short, ByVal iParam2 As Short, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal pApp As Object) As Boolean
        Function ET_Densify(ByVal pCursor As IFeatureCursor, ByVal sMode As String, ByVal dTol1 As Double, ByVal dTol2 As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference, ByVal iCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
        Function ET_Generalize(ByVal pCursor As IFeatureCursor, ByVal dTolerance As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
        Function ET_RemoveRedundantNodes(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal pLayerSR As ISpatialReference, ByVal pEnv As IEnvelope, ByVal lTol As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
    End Interface

    Partial Public Class TGTEGenFunRun

        ''' <summary>
        ''' Smooths each line and polygon of the cursor in place. The method is the one its caller
        ''' names: string 14816 (the Bezier tool and command) a chain of quadratic Bezier curves
        ''' cutting each corner between the middles of its two sides; string 15071 (B-spline tool)
        ''' or the B-spline command's own name a uniform B-spline of order iParam2 (freedom) on
        ''' the vertices; string 15297 (T-spline tool) or "Tspline" (its command) a cardinal spline
        ''' through the vertices with tension iParam2 percent. iSmooth is the number of straight
        ''' segments each piece of curve is drawn with. Lines keep their end points, rings stay
        ''' closed; parts of fewer than three vertices stay as they are.
        ''' </summary>
        Public Function ET_SmoothRun(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal sMethod As String, ByVal iSmooth As Short, ByVal iParam2 As Short, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_SmoothRun
            Try
                Dim smooth As Func(Of List(Of VertexXY), Boolean, Integer, Integer, List(Of VertexXY))
                If sMethod = ResourceStrings.GetString(14816) Then
                    smooth = AddressOf BezierVertices
                ElseIf sMethod = ResourceStrings.GetString(15071) OrElse sMethod = "nortenix_Es_BSmooth" Then
                    smooth = AddressOf BSplineVertices
                ElseIf sMethod = ResourceStrings.GetString(15297) OrElse sMethod = "Tspline" Then
                    smooth = AddressOf TensionVertices
                Else
                    Return False
                End If
                Dim steps = Math.Max(1, CInt(iSmooth))
                Return EditEachPolycurve(pCursor, pInvalidArea, Function(g) ReplaceVertices(g, Function(pts, closed) If(pts.Count < 3, Nothing, smooth(pts, closed, steps, iParam2))))
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Densifies each line and polygon of the cursor in place: string 12540 (ValsaDex and its
        ''' command) no segment longer than dTol1 and none farther than dTol2 from the shape;
        ''' string 21116 (ValsaDexByAngle) no segment longer than dTol1 and curves broken where
        ''' their tangent turns by dTol2 radians. Tolerances are in the layer's units.
        ''' </summary>
        Public Function ET_Densify(ByVal pCursor As IFeatureCursor, ByVal sMode As String, ByVal dTol1 As Double, ByVal dTol2 As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference, ByVal iCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_Densify
            Try
                Dim byAngle = sMode = ResourceStrings.GetString(21116)
                If Not byAngle AndAlso sMode <> ResourceStrings.GetString(12540) Then Return False
                Return EditEachPolycurve(pCursor, pInvalidArea,
                    Function(g)
                        Dim n = CType(g, IPointCollection).PointCount
                        If byAngle Then CType(g, IPolycurve2).DensifyByAngle(dTol1, dTol2) Else CType(g, IPolycurve).Densify(dTol1, dTol2)
                        Return CType(g, IPointCollection).PointCount <> n
                    End Function)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Generalizes each line and polygon of the cursor in place (Douglas-Peucker): no vertex
        ''' removed lies farther than dTolerance (layer units) from the result.
        ''' </summary>
        Public Function ET_Generalize(ByVal pCursor As IFeatureCursor, ByVal dTolerance As Double, ByVal pLayerSR As ISpatialReference, ByVal pMapSR As ISpatialReference, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_Generalize
            Try
                Return EditEachPolycurve(pCursor, pInvalidArea,
                    Function(g)
                        Dim n = CType(g, IPointCollection).PointCount
                        CType(g, IPolycurve).Generalize(dTolerance)
                        Return CType(g, IPointCollection).PointCount <> n
                    End Function)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Removes the redundant vertices inside pEnv from each line and polygon of the cursor:
        ''' repeated vertices and those on a straight run, i.e. within the layer's XY tolerance of
        ''' the segment that replaces them. Line end points and at least three ring vertices stay.
        ''' lTol is the caller's feature count.
        ''' </summary>
        Public Function ET_RemoveRedundantNodes(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal pLayerSR As ISpatialReference, ByVal pEnv As IEnvelope, ByVal lTol As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_RemoveRedundantNodes
            Try
                Dim pTolerance = TryCast(pLayerSR, ISpatialReferenceTolerance)
                Dim dTol = If(pTolerance Is Nothing, 0, pTolerance.XYTolerance)
                Dim inside As Func(Of VertexXY, Boolean) =
                    Function(v) pEnv Is Nothing OrElse pEnv.IsEmpty OrElse CType(pEnv, IRelationalOperator).Contains(New PointClass() With {.X = v.X, .Y = v.Y})
                Return EditEachPolycurve(pCursor, pInvalidArea, Function(g) ReplaceVertices(g, Function(pts, closed) StraightRunsDropped(pts, closed, dTol, inside)))
            Catch
                Return False
            End Try
        End Function

        ''' <summary>A vertex as plain coordinates, for the curve arithmetic.</summary>
        Friend Structure VertexXY
            Public X As Double
            Public Y As Double

            Public Sub New(ByVal x As Double, ByVal y As Double)
                Me.X = x
                Me.Y = y
            End Sub

            Public Shared Operator +(ByVal a As VertexXY, ByVal b As VertexXY) As VertexXY
                Return New VertexXY(a.X + b.X, a.Y + b.Y)
            End Operator

            Public Shared Operator -(ByVal a As VertexXY, ByVal b As VertexXY) As VertexXY
                Return New VertexXY(a.X - b.X, a.Y - b.Y)
            End Operator

            Public Shared Operator *(ByVal k As Double, ByVal a As VertexXY) As VertexXY
                Return New VertexXY(k * a.X, k * a.Y)
            End Operator
        End Structure

        ''' <summary>Changes a copy of each line or polygon the cursor yields with edit; where edit
        ''' reports a change, stores it and adds the old shape and the feature to the invalid area.</summary>
        Friend Shared Function EditEachPolycurve(ByVal pCursor As IFeatureCursor, ByVal pInvalidArea As IInvalidArea, ByVal edit As Func(Of IGeometry, Boolean)) As Boolean
            For Each pFeature In FeaturesOf(pCursor)
                Dim pShape = pFeature.ShapeCopy
                If pShape Is Nothing OrElse pShape.IsEmpty OrElse Not TypeOf pShape Is IPolycurve Then Continue For
                If Not edit(pShape) Then Continue For
                If pInvalidArea IsNot Nothing Then pInvalidArea.Add(pFeature.Shape)
                pFeature.Shape = pShape
                pFeature.Store()
                If pInvalidArea IsNot Nothing Then pInvalidArea.Add(pFeature)
            Next
            Return True
        End Function

        ''' <summary>Puts in each part of a polyline or polygon the vertices f makes of its own (a
        ''' ring's without the closing one, f told it is closed; the ring is closed again after);
        ''' f gives Nothing to leave a part as it is. True when a part changed.</summary>
        Friend Shared Function ReplaceVertices(ByVal pShape As IGeometry, ByVal f As Func(Of List(Of VertexXY), Boolean, List(Of VertexXY))) As Boolean
            Dim pParts = CType(pShape, IGeometryCollection)
            Dim changed = False
            For i = 0 To pParts.GeometryCount - 1
                Dim closed = TypeOf pParts.Geometry(i) Is IRing
                Dim pPart = CType(pParts.Geometry(i), IPointCollection)
                Dim pts As New List(Of VertexXY)
                For j = 0 To pPart.PointCount - 1
                    pts.Add(New VertexXY(pPart.Point(j).X, pPart.Point(j).Y))
                Next
                If closed AndAlso pts.Count > 1 AndAlso pts(0).Equals(pts(pts.Count - 1)) Then pts.RemoveAt(pts.Count - 1)
                Dim result = f(pts, closed)
                If result Is Nothing Then Continue For
                If closed Then result.Add(result(0))
                pPart.RemovePoints(0, pPart.PointCount)
                For Each v In result
                    Dim pPoint As IPoint = New PointClass()
                    pPoint.PutCoords(v.X, v.Y)
                    pPart.AddPoint(pPoint)
                Next
                changed = True
            Next
            Return changed
        End Function

        ''' <summary>Quadratic Bezier curves, one per inner vertex as its control point, from the
        ''' middle of the side before it to the middle of the side after (from and to the end
        ''' points on a line), steps segments each.</summary>
        Friend Shared Function BezierVertices(ByVal pts As List(Of VertexXY), ByVal closed As Boolean, ByVal steps As Integer, ByVal unused As Integer) As List(Of VertexXY)
            Dim n = pts.Count
            Dim result As New List(Of VertexXY)
            If Not closed Then result.Add(pts(0))
            For i = If(closed, 0, 1) To If(closed, n - 1, n - 2)
                Dim p = pts(i), prev = pts((i + n - 1) Mod n), nxt = pts((i + 1) Mod n)
                Dim s = If(Not closed AndAlso i = 1, prev, 0.5 * (prev + p))
                Dim e = If(Not closed AndAlso i = n - 2, nxt, 0.5 * (p + nxt))
                For k = If(closed, 0, 1) To If(closed, steps - 1, steps)
                    Dim t = k / steps
                    result.Add(((1 - t) * (1 - t)) * s + (2 * t * (1 - t)) * p + (t * t) * e)
                Next
            Next
            Return result
        End Function

        ''' <summary>A uniform B-spline of the given order (at most the number of vertices) with the
        ''' vertices as control points: clamped to the end points on a line, periodic on a ring;
        ''' steps segments for each side of the original.</summary>
        Friend Shared Function BSplineVertices(ByVal pts As List(Of VertexXY), ByVal closed As Boolean, ByVal steps As Integer, ByVal order As Integer) As List(Of VertexXY)
            Dim n = pts.Count
            Dim p = Math.Max(1, Math.Min(order, n) - 1)
            Dim ctrl As New List(Of VertexXY)(pts)
            Dim knots As New List(Of Double)
            Dim lo, hi As Double
            If closed Then
                For j = 0 To p - 1
                    ctrl.Add(pts(j))
                Next
                For j = 0 To n + 2 * p
                    knots.Add(j)
                Next
                lo = p : hi = n + p
            Else
                For j = 0 To n + p
                    knots.Add(Math.Min(Math.Max(j - p, 0), n - p))
                Next
                lo = 0 : hi = n - p
            End If
            Dim count = If(closed, n, n - 1) * steps
            Dim result As New List(Of VertexXY)
            For k = 0 To If(closed, count - 1, count)
                Dim x = lo + (hi - lo) * k / count
                Dim m = p
                While m < ctrl.Count - 1 AndAlso knots(m + 1) <= x
                    m += 1
                End While
                Dim d(p) As VertexXY
                For j = 0 To p
                    d(j) = ctrl(j + m - p)
                Next
                For r = 1 To p
                    For j = p To r Step -1
                        Dim a = (x - knots(j + m - p)) / (knots(j + 1 + m - r) - knots(j + m - p))
                        d(j) = (1 - a) * d(j - 1) + a * d(j)
                    Next
                Next
                result.Add(d(p))
            Next
            Return result
        End Function

        ''' <summary>A cardinal spline through the vertices: tangents (1 - tension/100) times the
        ''' central difference (the one-sided difference at a line's ends), steps segments for each
        ''' side.</summary>
        Friend Shared Function TensionVertices(ByVal pts As List(Of VertexXY), ByVal closed As Boolean, ByVal steps As Integer, ByVal tension As Integer) As List(Of VertexXY)
            Dim n = pts.Count
            Dim c = 1 - Math.Max(0, Math.Min(100, tension)) / 100.0
            Dim tangent As New List(Of VertexXY)
            For i = 0 To n - 1
                If closed OrElse (i > 0 AndAlso i < n - 1) Then
                    tangent.Add((c / 2) * (pts((i + 1) Mod n) - pts((i + n - 1) Mod n)))
                Else
                    tangent.Add(c * If(i = 0, pts(1) - pts(0), pts(n - 1) - pts(n - 2)))
                End If
            Next
            Dim result As New List(Of VertexXY)
            If Not closed Then result.Add(pts(0))
            For i = 0 To If(closed, n - 1, n - 2)
                Dim a = pts(i), b = pts((i + 1) Mod n), ta = tangent(i), tb = tangent((i + 1) Mod n)
                For k = If(closed, 0, 1) To If(closed, steps - 1, steps)
                    Dim t = k / steps, t2 = t * t, t3 = t2 * t
                    result.Add((2 * t3 - 3 * t2 + 1) * a + (t3 - 2 * t2 + t) * ta + (-2 * t3 + 3 * t2) * b + (t3 - t2) * tb)
                Next
            Next
            Return result
        End Function

        ''' <summary>The vertices without those that inside accepts and that lie, with all dropped
        ''' since the last kept vertex, within tol of the segment from it to the next vertex. A line
        ''' keeps its end points; a ring is walked from a vertex that must stay and keeps three.
        ''' Nothing when no vertex goes.</summary>
        Friend Shared Function StraightRunsDropped(ByVal pts As List(Of VertexXY), ByVal closed As Boolean, ByVal tol As Double, ByVal inside As Func(Of VertexXY, Boolean)) As List(Of VertexXY)
            Dim n = pts.Count
            If n < 3 Then Return Nothing
            Dim walk = pts
            If closed Then
                Dim start = -1
                For i = 0 To n - 1
                    Dim v = pts(i)
                    If Not inside(v) OrElse DistanceToSegment(v, pts((i + n - 1) Mod n), pts((i + 1) Mod n)) > tol Then start = i : Exit For
                Next
                If start < 0 Then Return Nothing
                walk = pts.Skip(start).Concat(pts.Take(start + 1)).ToList()
            End If
            Dim kept As New List(Of VertexXY) From {walk(0)}
            Dim dropped As New List(Of VertexXY)
            For i = 1 To walk.Count - 2
                Dim v = walk(i), a = kept(kept.Count - 1), b = walk(i + 1)
                If inside(v) AndAlso DistanceToSegment(v, a, b) <= tol AndAlso dropped.All(Function(d) DistanceToSegment(d, a, b) <= tol) Then
                    dropped.Add(v)
                Else
                    kept.Add(v)
                    dropped.Clear()
                End If
            Next
            If closed Then
                If kept.Count < 3 Then Return Nothing
            Else
                kept.Add(walk(walk.Count - 1))
            End If
            Return If(kept.Count = n, Nothing, kept)
        End Function

        ''' <summary>How far v lies from the segment from a to b.</summary>
        Friend Shared Function DistanceToSegment(ByVal v As VertexXY, ByVal a As VertexXY, ByVal b As VertexXY) As Double
            Dim ab = b - a, av = v - a
            Dim len2 = ab.X * ab.X + ab.Y * ab.Y
            Dim t = If(len2 = 0, 0, Math.Max(0, Math.Min(1, (av.X * ab.X + av.Y * ab.Y) / len2)))
            Dim q = a + t * ab
            Return Math.Sqrt((v.X - q.X) ^ 2 + (v.Y - q.Y) ^ 2)
        End Function
    End Class

End Namespace
