Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports Support

Namespace GenFunRuntime

    ' Sketching and drawing features: points, polygons and lines added to the edit layer, polygons
    ' stored as lines, lines splitting polygons, pie segments, vertices inserted and deleted, and
    ' polygons reshaped with a sketch.
    Partial Public Interface _TGTEGenFunRun
        Function ET_AddPointA(ByVal pLayer As IFeatureLayer, ByVal pPoint As IPoint, ByVal pInvalidArea As IInvalidArea, ByVal vAttributes As Object, ByVal bFlag As Boolean, ByVal pApp As Object) As Boolean
        Function ET_AddPolygonA(ByVal pLayer As IFeatureLayer, ByVal pPolygon As IPolygon, ByVal iPriority As Short, ByVal pInvalidArea As IInvalidArea, ByVal vAttributes As Object, ByVal bFlag As Boolean, ByVal pApp As Object) As Boolean
        Function ET_AddPolygonRun(ByVal pLayer As IFeatureLayer, ByVal pPolygon As IPolygon, ByVal iPriority As Short, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
        Function ET_AddPolyline(ByVal pLayer As IFeatureLayer, ByVal pPolyline As IPolyline, ByVal pInvalidArea As IInvalidArea, ByVal iNum As Integer, ByVal bFlag As Boolean, ByVal sAction As String, ByVal bAddressOver As Boolean, ByVal pApp As Object) As Boolean
        Function ET_AddPolylineA(ByVal pLayer As IFeatureLayer, ByVal pPolyline As IPolyline, ByVal pInvalidArea As IInvalidArea, ByVal iNum As Integer, ByVal bMultiParts As Boolean, ByVal sAction As String, ByVal bAddressOver As Boolean, ByVal vAttributes As Object, ByVal bFlag As Boolean, ByVal pApp As Object) As Boolean
        Function ET_PolygonAsPolylineRun(ByVal pLayer As IFeatureLayer, ByVal pPolygon As IPolygon, ByVal pInvalidArea As IInvalidArea, ByVal lCount As Integer, ByVal bAttrFlag As Boolean, ByVal sAction As String, ByVal bAddressOver As Boolean, ByVal pApp As Object) As Boolean
        Function ET_SplitPolygonRun(ByVal pLayer As IFeatureLayer, ByVal pLine As IPolyline, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
        Function ET_CreatePieSegment(ByVal pFeatureClass As IFeatureClass, ByVal pCenter As IPoint, ByVal dRadius As Double, ByVal dAngle As Double, ByVal dDirection As Double, ByVal pApp As Object) As IPolygon
        Function ET_InsertVertexRun(ByVal pCursor As IFeatureCursor, ByVal pLayer As IFeatureLayer, ByVal pFeature As IFeature, ByVal pPoint As IPoint, ByVal dSearchTol As Double, ByVal pInvalidArea As IInvalidArea, ByRef pOutPoint As IPoint, ByVal bSearch As Boolean, ByVal pApp As Object) As Boolean
        Function ET_DeleteMultiVertices(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal pEnvelope As IEnvelope, ByVal lGeoType As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
        Function ET_ReshapePolygon(ByVal pLayer As IFeatureLayer, ByVal pSketch As IPolygon, ByVal iPriority As Short, ByVal pInvalidArea As IInvalidArea, ByVal pStartPoint As IPoint, ByVal pApp As Object) As Boolean
    End Interface

    ' What the callers pass and these functions leave unused, because no caller shows what it
    ' changes: the polygon priority (every new or reshaped polygon is simplified, which drops
    ' repeated vertices), the polyline and polygon actions with their flags, the address setting
    ' and the crossing counts (every shape is stored whole, as one feature).
    Partial Public Class TGTEGenFunRun

        ''' <summary>
        ''' The polygon simplified (a copy) and stored as a new feature.
        ''' </summary>
        Private Shared Function AddPolygon(ByVal pLayer As IFeatureLayer, ByVal pPolygon As IPolygon, ByVal pInvalidArea As IInvalidArea, ByVal vAttributes As Object) As Boolean
            Dim pShape As ITopologicalOperator2 = CType(CType(pPolygon, IClone).Clone(), ITopologicalOperator2)
            pShape.IsKnownSimple = False
            pShape.Simplify()
            If CType(pShape, IGeometry).IsEmpty Then Return False
            StoreNewFeature(pLayer.FeatureClass, CType(pShape, IGeometry), pInvalidArea, vAttributes:=vAttributes)
            Return True
        End Function

        ''' <summary>
        ''' The line stored as a new feature; an empty line or one of no length is not.
        ''' </summary>
        Private Shared Function AddPolyline(ByVal pLayer As IFeatureLayer, ByVal pPolyline As IPolyline, ByVal pInvalidArea As IInvalidArea, ByVal vAttributes As Object) As Boolean
            If pPolyline.IsEmpty OrElse pPolyline.Length <= 0 Then Return False
            StoreNewFeature(pLayer.FeatureClass, pPolyline, pInvalidArea, vAttributes:=vAttributes)
            Return True
        End Function

        Public Function ET_AddPointA(ByVal pLayer As IFeatureLayer, ByVal pPoint As IPoint, ByVal pInvalidArea As IInvalidArea, ByVal vAttributes As Object, ByVal bFlag As Boolean, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_AddPointA
            Try
                StoreNewFeature(pLayer.FeatureClass, pPoint, pInvalidArea, vAttributes:=vAttributes)
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function ET_AddPolygonA(ByVal pLayer As IFeatureLayer, ByVal pPolygon As IPolygon, ByVal iPriority As Short, ByVal pInvalidArea As IInvalidArea, ByVal vAttributes As Object, ByVal bFlag As Boolean, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_AddPolygonA
            Try
                Return AddPolygon(pLayer, pPolygon, pInvalidArea, vAttributes)
            Catch
                Return False
            End Try
        End Function

        Public Function ET_AddPolygonRun(ByVal pLayer As IFeatureLayer, ByVal pPolygon As IPolygon, ByVal iPriority As Short, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_AddPolygonRun
            Try
                Return AddPolygon(pLayer, pPolygon, pInvalidArea, Nothing)
            Catch
                Return False
            End Try
        End Function

        Public Function ET_AddPolyline(ByVal pLayer As IFeatureLayer, ByVal pPolyline As IPolyline, ByVal pInvalidArea As IInvalidArea, ByVal iNum As Integer, ByVal bFlag As Boolean, ByVal sAction As String, ByVal bAddressOver As Boolean, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_AddPolyline
            Try
                Return AddPolyline(pLayer, pPolyline, pInvalidArea, Nothing)
            Catch
                Return False
            End Try
        End Function

        Public Function ET_AddPolylineA(ByVal pLayer As IFeatureLayer, ByVal pPolyline As IPolyline, ByVal pInvalidArea As IInvalidArea, ByVal iNum As Integer, ByVal bMultiParts As Boolean, ByVal sAction As String, ByVal bAddressOver As Boolean, ByVal vAttributes As Object, ByVal bFlag As Boolean, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_AddPolylineA
            Try
                Return AddPolyline(pLayer, pPolyline, pInvalidArea, vAttributes)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The polygon's boundary, every ring of it, stored as one line feature.
        ''' </summary>
        Public Function ET_PolygonAsPolylineRun(ByVal pLayer As IFeatureLayer, ByVal pPolygon As IPolygon, ByVal pInvalidArea As IInvalidArea, ByVal lCount As Integer, ByVal bAttrFlag As Boolean, ByVal sAction As String, ByVal bAddressOver As Boolean, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_PolygonAsPolylineRun
            Try
                Return AddPolyline(pLayer, CType(CType(pPolygon, ITopologicalOperator).Boundary, IPolyline), pInvalidArea, Nothing)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Cuts every polygon of the layer that the line crosses from side to side: the part left of
        ''' the line keeps the feature, the part right of it becomes a new feature with the same
        ''' attributes. Polygons the line meets without cutting them through stay as they are. False
        ''' when none was cut.
        ''' </summary>
        Public Function ET_SplitPolygonRun(ByVal pLayer As IFeatureLayer, ByVal pLine As IPolyline, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_SplitPolygonRun
            Try
                Dim pFeatureClass As IFeatureClass = pLayer.FeatureClass
                Dim bSplit As Boolean = False
                For Each pFeature As IFeature In FeaturesOf(pFeatureClass.Search(FilterOf(pLine, pFeatureClass), False))
                    Dim pLeft As IGeometry = Nothing, pRight As IGeometry = Nothing
                    Try
                        CType(pFeature.ShapeCopy, ITopologicalOperator).Cut(pLine, pLeft, pRight)
                    Catch
                        Continue For
                    End Try
                    StorePieces(pLayer, pFeature, New List(Of IGeometry) From {pLeft, pRight}, pInvalidArea)
                    bSplit = True
                Next
                Return bSplit
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The pie segment around pCenter, in its spatial reference: from the centre out to the
        ''' radius, along the arc and back. dDirection is the segment's middle line as an azimuth
        ''' (degrees clockwise from north, as the tools' azimuths are), and the arc opens dAngle
        ''' degrees, half to either side; 360 or more gives the whole circle. Nothing on error.
        ''' </summary>
        Public Function ET_CreatePieSegment(ByVal pFeatureClass As IFeatureClass, ByVal pCenter As IPoint, ByVal dRadius As Double, ByVal dAngle As Double, ByVal dDirection As Double, ByVal pApp As Object) As IPolygon Implements _TGTEGenFunRun.ET_CreatePieSegment
            Try
                Dim pRing As ISegmentCollection = New Ring
                Dim pArc As IConstructCircularArc = New CircularArc
                If dAngle >= 360 Then
                    pArc.ConstructCircle(pCenter, dRadius, False)
                    pRing.AddSegment(CType(pArc, ISegment))
                Else
                    ' The arc runs clockwise from the start edge; its chord bearing is the polar
                    ' angle of the middle line less a right angle.
                    Dim dStart As Double = (90 - dDirection + dAngle / 2) * Math.PI / 180
                    Dim dCentral As Double = dAngle * Math.PI / 180
                    Dim pStart As IPoint = New ESRI.ArcGIS.Geometry.Point
                    pStart.PutCoords(pCenter.X + dRadius * Math.Cos(dStart), pCenter.Y + dRadius * Math.Sin(dStart))
                    pArc.ConstructBearingRadiusAngle(pStart, dStart - dCentral / 2 - Math.PI / 2, False, dRadius, dCentral)
                    Dim pOut As ILine = New Line
                    pOut.PutCoords(pCenter, pStart)
                    Dim pBack As ILine = New Line
                    pBack.PutCoords(CType(pArc, ISegment).ToPoint, pCenter)
                    pRing.AddSegment(pOut)
                    pRing.AddSegment(CType(pArc, ISegment))
                    pRing.AddSegment(pBack)
                End If
                Dim pPolygon As IGeometryCollection = New Polygon
                pPolygon.AddGeometry(CType(pRing, IGeometry))
                CType(pPolygon, IGeometry).SpatialReference = pCenter.SpatialReference
                Return CType(pPolygon, IPolygon)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Inserts a vertex into the feature's outline on the segment nearest pPoint, if that is
        ''' within dSearchTol: at the nearest point of the segment, or, with bSearch (a point an
        ''' earlier call handed back, for the neighbour sharing the edge), at pPoint itself. The
        ''' vertex's place is handed back in pOutPoint; one already there is not doubled.
        ''' </summary>
        Public Function ET_InsertVertexRun(ByVal pCursor As IFeatureCursor, ByVal pLayer As IFeatureLayer, ByVal pFeature As IFeature, ByVal pPoint As IPoint, ByVal dSearchTol As Double, ByVal pInvalidArea As IInvalidArea, ByRef pOutPoint As IPoint, ByVal bSearch As Boolean, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_InsertVertexRun
            Try
                Dim pShape As IGeometryCollection = CType(pFeature.ShapeCopy, IGeometryCollection)
                Dim pBestPart As IPointCollection = Nothing, pBest As IPoint = Nothing
                Dim lBestIndex As Integer, dBest As Double = Double.MaxValue
                For k As Integer = 0 To pShape.GeometryCount - 1
                    Dim pPart As IPointCollection = CType(pShape.Geometry(k), IPointCollection)
                    Dim n As Integer = pPart.PointCount
                    ' A ring held without its closing vertex also has the segment back to its start.
                    Dim lSegments As Integer = If(TypeOf pPart Is IRing AndAlso Not CType(pPart, ICurve).IsClosed, n, n - 1)
                    For i As Integer = 0 To lSegments - 1
                        Dim pSegment As ILine = New Line
                        pSegment.PutCoords(pPart.Point(i), pPart.Point((i + 1) Mod n))
                        Dim pNearest As IPoint = CType(pSegment, IProximityOperator).ReturnNearestPoint(pPoint, esriSegmentExtension.esriNoExtension)
                        Dim d As Double = CType(pNearest, IProximityOperator).ReturnDistance(pPoint)
                        If d < dBest Then dBest = d : pBestPart = pPart : pBest = pNearest : lBestIndex = i + 1
                    Next
                Next
                If pBestPart Is Nothing OrElse dBest > dSearchTol Then Return False
                If bSearch Then pBest = CType(CType(pPoint, IClone).Clone(), IPoint)
                pOutPoint = pBest
                Dim pBefore As IPoint = pBestPart.Point(lBestIndex - 1), pAfter As IPoint = pBestPart.Point(lBestIndex Mod pBestPart.PointCount)
                If (pBest.X = pBefore.X AndAlso pBest.Y = pBefore.Y) OrElse (pBest.X = pAfter.X AndAlso pBest.Y = pAfter.Y) Then Return True
                pBestPart.AddPoint(pBest, lBestIndex)
                pFeature.Shape = CType(pShape, IGeometry)
                pFeature.Store()
                pInvalidArea.Add(pFeature)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the vertices inside the envelope from the lines and polygons of the cursor. A
        ''' path keeps at least two vertices and a ring three: a part that would have fewer keeps
        ''' them all. Points are left alone. lGeoType, the caller's count of the features, is not
        ''' needed.
        ''' </summary>
        Public Function ET_DeleteMultiVertices(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal pEnvelope As IEnvelope, ByVal lGeoType As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_DeleteMultiVertices
            Try
                Dim pBox As IRelationalOperator = CType(pEnvelope, IRelationalOperator)
                For Each pFeature As IFeature In FeaturesOf(pCursor)
                    If Not TypeOf pFeature.Shape Is IPolycurve Then Continue For
                    Dim pShape As IGeometryCollection = CType(pFeature.ShapeCopy, IGeometryCollection)
                    Dim bChanged As Boolean = False
                    For k As Integer = 0 To pShape.GeometryCount - 1
                        Dim pPart As IPointCollection = CType(pShape.Geometry(k), IPointCollection)
                        Dim pInside As New List(Of Integer), lKept As Integer = 0
                        For i As Integer = 0 To pPart.PointCount - 1
                            If pBox.Contains(pPart.Point(i)) Then pInside.Add(i) Else lKept += 1
                        Next
                        Dim bClosed As Boolean = TypeOf pPart Is IRing AndAlso CType(pPart, ICurve).IsClosed
                        If pInside.Count = 0 OrElse lKept - If(bClosed AndAlso Not pInside.Contains(0), 1, 0) < If(TypeOf pPart Is IRing, 3, 2) Then Continue For
                        For i As Integer = pInside.Count - 1 To 0 Step -1
                            pPart.RemovePoints(pInside(i), 1)
                        Next
                        bChanged = True
                    Next
                    If Not bChanged Then Continue For
                    CType(pShape, ITopologicalOperator2).IsKnownSimple = False
                    CType(pShape, ITopologicalOperator2).Simplify()
                    pFeature.Shape = CType(pShape, IGeometry)
                    pFeature.Store()
                    pInvalidArea.Add(pFeature)
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reshapes the polygon at the sketch's start point: the sketch, from its first vertex to
        ''' its last, replaces the boundary between where it meets it (IPolycurve.Reshape; of the two
        ''' shapes that can give, the larger is kept). False, with the polygon unchanged, when no
        ''' polygon is there or the sketch does not meet its boundary twice.
        ''' </summary>
        Public Function ET_ReshapePolygon(ByVal pLayer As IFeatureLayer, ByVal pSketch As IPolygon, ByVal iPriority As Short, ByVal pInvalidArea As IInvalidArea, ByVal pStartPoint As IPoint, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_ReshapePolygon
            Try
                Dim pFeature As IFeature = PolygonUnder(pLayer.FeatureClass, pStartPoint)
                If pFeature Is Nothing Then Return False
                Dim pSketchPoints As IPointCollection = CType(CType(pSketch, IGeometryCollection).Geometry(0), IPointCollection)
                Dim pPath As IPointCollection = New Path
                For i As Integer = 0 To pSketchPoints.PointCount - 1
                    If i = pSketchPoints.PointCount - 1 AndAlso CType(pSketchPoints, ICurve).IsClosed Then Exit For
                    pPath.AddPoint(pSketchPoints.Point(i))
                Next
                Dim pShape As IPolycurve = CType(pFeature.ShapeCopy, IPolycurve)
                If Not pShape.Reshape(CType(pPath, IPath)) Then Return False
                CType(pShape, ITopologicalOperator2).IsKnownSimple = False
                CType(pShape, ITopologicalOperator2).Simplify()
                pInvalidArea.Add(pFeature.ShapeCopy)
                pFeature.Shape = pShape
                pFeature.Store()
                pInvalidArea.Add(pFeature)
                Return True
            Catch
                Return False
            End Try
        End Function

    End Class

End Namespace
