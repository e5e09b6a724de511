Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports Support

Namespace GenFunRuntime

    ''' <summary>
    ''' Cleaning and topology: lines cut where they meet, dangles, overlaps, pseudo nodes, polygons
    ''' built from closed loops, duplicate points and lines, and the repair of invalid shapes.
    ''' </summary>
    Partial Public Interface _TGTEGenFunRun
        Function ET_SelectAndIntersectRun(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal dTolerance As Double, ByVal bAddressOver As Boolean, ByVal pApp As Object) As Boolean
        Function ET_DeleteSelectedDangles(ByVal pFeatureClass As IFeatureClass, ByVal pLayerSR As ISpatialReference, ByVal pGeometry As IGeometry, ByVal dDangleTol As Double, ByVal pApp As Object) As Boolean
        Function ET_IntersectSelectedPolygons(ByVal pLayer As IFeatureLayer, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pEnv As IEnvelope, ByVal pApp As Object) As Boolean
        Function ET_TopoCleanPg(ByVal pFC As IFeatureClass, ByVal dTotalArea As Double, ByVal iMaxRef As Short, ByVal pApp As Object) As Boolean
        Function ET_TopoCleanPl(ByVal pFC As IFeatureClass, ByVal dTotalArea As Double, ByVal pApp As Object) As Boolean
        Function ET_RemovePseudo(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal lFieldIndex As Integer, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pEnv As IEnvelope, ByVal pApp As Object) As Boolean
        Function ET_BuildPolygonRun(ByVal pInputLayer As IFeatureLayer, ByVal pTargetLayer As IFeatureLayer, ByVal dValue As Double, ByVal iPriority As Short, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
        Function ET_RemoveDupPoints(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal dFuzzy As Double, ByVal pApp As Object) As Boolean
        Function ET_RemoveDupPolylines(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean
        Function ET_ValidateEdits(ByVal pFC As IFeatureClass, ByVal pApp As Object) As Boolean
    End Interface

    Partial Public Class TGTEGenFunRun

        ''' <summary>
        ''' Cuts the cursor's lines where they cross or touch one another; each keeps its feature
        ''' for its first piece, the other pieces become new features, with the line's attributes
        ''' when bAddressOver is set. Cuts closer than dTolerance to a line's end or to another
        ''' cut are left out, so no piece is shorter than the tolerance. False for other than lines.
        ''' </summary>
        Public Function ET_SelectAndIntersectRun(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal dTolerance As Double, ByVal bAddressOver As Boolean, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_SelectAndIntersectRun
            Try
                If pCursor Is Nothing OrElse pLayer.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then Return False
                TopologySteps.SplitLines(FeaturesOf(pCursor), pLayer.FeatureClass, dTolerance, bAddressOver, pInvalidArea)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the lines meeting pGeometry that are shorter than dDangleTol and have an end
        ''' touching no other line (closer than the XY tolerance of pLayerSR). The dangles are found
        ''' first and then deleted, so a deletion makes no further dangles in the same run.
        ''' </summary>
        Public Function ET_DeleteSelectedDangles(ByVal pFeatureClass As IFeatureClass, ByVal pLayerSR As ISpatialReference, ByVal pGeometry As IGeometry, ByVal dDangleTol As Double, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_DeleteSelectedDangles
            Try
                Dim dTol As Double = 0
                If TypeOf pLayerSR Is ISpatialReferenceTolerance Then dTol = CType(pLayerSR, ISpatialReferenceTolerance).XYTolerance
                Dim pDangles As New List(Of IFeature)
                For Each pFeature In FeaturesOf(pFeatureClass.Search(FilterOf(pGeometry, pFeatureClass), False))
                    Dim pLine = TryCast(pFeature.Shape, IPolyline)
                    If pLine Is Nothing OrElse pLine.IsEmpty OrElse pLine.IsClosed OrElse pLine.Length >= dDangleTol Then Continue For
                    If TopologySteps.FeaturesAt(pFeatureClass, pLine.FromPoint, dTol, pFeature.OID).Count = 0 OrElse TopologySteps.FeaturesAt(pFeatureClass, pLine.ToPoint, dTol, pFeature.OID).Count = 0 Then pDangles.Add(pFeature)
                Next
                For Each pFeature In pDangles
                    pFeature.Delete()
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Makes the polygons of the layer that meet pEnv (without pEnv: the selected ones) overlap
        ''' no more. The Priority setting says which keeps an overlap: below 0 the polygon stored
        ''' earlier (lower object id), else the later one; the other gives it up, and a polygon left
        ''' with nothing is deleted. False for other than polygons or with nothing to work on.
        ''' </summary>
        Public Function ET_IntersectSelectedPolygons(ByVal pLayer As IFeatureLayer, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pEnv As IEnvelope, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_IntersectSelectedPolygons
            Try
                Dim pFC As IFeatureClass = pLayer.FeatureClass
                If pFC.ShapeType <> esriGeometryType.esriGeometryPolygon Then Return False
                Dim pCursor As IFeatureCursor
                If pEnv Is Nothing Then
                    Dim pSelection As ISelectionSet = CType(pLayer, IFeatureSelection).SelectionSet
                    If pSelection.Count = 0 Then Return False
                    Dim pRows As ICursor = Nothing
                    pSelection.Search(Nothing, False, pRows)
                    pCursor = CType(pRows, IFeatureCursor)
                Else
                    pCursor = pFC.Search(FilterOf(pEnv, pFC), False)
                End If
                Dim pFeatures = FeaturesOf(pCursor).OrderBy(Function(f) f.OID).ToList()
                If SettingsAccessor.Settings.Priority >= 0 Then pFeatures.Reverse()
                Dim pTaken As IGeometry = Nothing
                For Each pFeature In pFeatures
                    Dim pShape As IGeometry = pFeature.ShapeCopy
                    If pTaken IsNot Nothing AndAlso TopologySteps.HasArea(CType(pShape, ITopologicalOperator).Intersect(pTaken, esriGeometryDimension.esriGeometry2Dimension)) Then
                        TopologySteps.GiveUpArea(pFeature, pTaken, pInvalidArea)
                    End If
                    pTaken = If(pTaken Is Nothing, pShape, CType(pTaken, ITopologicalOperator).Union(pShape))
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Cleans the whole polygon class within the fuzzy tolerance (the Fuzzy setting, or the
        ''' class's XY tolerance when that is 0 or less): a polygon that differs from one stored
        ''' earlier only by a sliver is deleted as its duplicate, and a sliver where two polygons
        ''' overlap stays with the earlier one. A sliver is an area no wider on average than the
        ''' tolerance. iMaxRef (the last feature index) and dTotalArea (the area in view) change
        ''' nothing here. The callers pass no invalid area, so the view is redrawn.
        ''' </summary>
        Public Function ET_TopoCleanPg(ByVal pFC As IFeatureClass, ByVal dTotalArea As Double, ByVal iMaxRef As Short, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_TopoCleanPg
            Try
                If pFC.ShapeType <> esriGeometryType.esriGeometryPolygon Then Return False
                Dim dTol As Double = TopologySteps.FuzzyOf(pFC)
                Dim pFeatures = FeaturesOf(pFC.Search(Nothing, False)).Where(Function(f) f.Shape IsNot Nothing AndAlso Not f.Shape.IsEmpty).ToList()
                For i = 0 To pFeatures.Count - 1
                    For j = i + 1 To pFeatures.Count - 1
                        If pFeatures(i) Is Nothing OrElse pFeatures(j) Is Nothing Then Continue For
                        Dim pFirst As ITopologicalOperator = pFeatures(i).Shape, pLater As IGeometry = pFeatures(j).Shape
                        If CType(pFirst, IRelationalOperator).Disjoint(pLater) Then Continue For
                        Dim pOverlap As IGeometry = pFirst.Intersect(pLater, esriGeometryDimension.esriGeometry2Dimension)
                        If TopologySteps.IsSliver(pFirst.SymmetricDifference(pLater), dTol) Then
                            pFeatures(j).Delete()
                            pFeatures(j) = Nothing
                        ElseIf TopologySteps.HasArea(pOverlap) AndAlso TopologySteps.IsSliver(pOverlap, dTol) Then
                            pFeatures(j).Shape = CType(pLater, ITopologicalOperator).Difference(pFirst)
                            pFeatures(j).Store()
                        End If
                    Next
                Next
                CType(MapOf(pApp), IActiveView).Refresh()
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Cleans the whole polyline class within the fuzzy tolerance (as ET_TopoCleanPg): lines no
        ''' longer than the tolerance, and near duplicates of lines stored earlier, are deleted; the
        ''' rest are cut where they meet (the pieces keep the line's attributes), and duplicates
        ''' the cutting makes are deleted too. dTotalArea changes nothing here. The view is redrawn.
        ''' </summary>
        Public Function ET_TopoCleanPl(ByVal pFC As IFeatureClass, ByVal dTotalArea As Double, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_TopoCleanPl
            Try
                If pFC.ShapeType <> esriGeometryType.esriGeometryPolyline Then Return False
                Dim dTol As Double = TopologySteps.FuzzyOf(pFC)
                TopologySteps.DeleteNearDuplicateLines(pFC, dTol)
                TopologySteps.SplitLines(FeaturesOf(pFC.Search(Nothing, False)), pFC, dTol, True, Nothing)
                TopologySteps.DeleteNearDuplicateLines(pFC, dTol)
                CType(MapOf(pApp), IActiveView).Refresh()
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Removes the pseudo nodes inside pEnv of the cursor's lines: where the ends of exactly
        ''' two single-part lines meet and no other line touches, the two become one line (with
        ''' lFieldIndex 0 or more, only when their values in that field are equal). The line with
        ''' the lower object id keeps its attributes and takes the joined shape; the other is
        ''' deleted. Repeated until no pseudo node is left.
        ''' </summary>
        Public Function ET_RemovePseudo(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal lFieldIndex As Integer, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pEnv As IEnvelope, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_RemovePseudo
            Try
                Dim pFC As IFeatureClass = pLayer.FeatureClass
                If pCursor Is Nothing OrElse pFC.ShapeType <> esriGeometryType.esriGeometryPolyline Then Return False
                Dim dTol As Double = MapHelpers.GetXYTolerance(pFC)
                Dim oids = FeaturesOf(pCursor).Select(Function(f) f.OID).ToList()
                Dim bJoined As Boolean
                Do
                    bJoined = False
                    For Each oid In oids.ToList()
                        Dim pFeature As IFeature = pFC.GetFeature(oid)
                        If Not TopologySteps.IsOpenLine(pFeature.Shape) Then Continue For
                        Dim pLine As IPolyline = pFeature.Shape
                        For Each pNode In {pLine.FromPoint, pLine.ToPoint}
                            If pEnv IsNot Nothing AndAlso Not CType(pEnv, IRelationalOperator).Contains(pNode) Then Continue For
                            Dim pOthers = TopologySteps.FeaturesAt(pFC, pNode, dTol, oid)
                            If pOthers.Count <> 1 OrElse Not TopologySteps.IsOpenLine(pOthers(0).Shape) Then Continue For
                            Dim pOther As IFeature = pOthers(0)
                            Dim pOtherLine As IPolyline = pOther.ShapeCopy
                            Dim bOtherStarts As Boolean = TopologySteps.Near(pOtherLine.FromPoint, pNode, dTol)
                            If bOtherStarts = TopologySteps.Near(pOtherLine.ToPoint, pNode, dTol) Then Continue For
                            If lFieldIndex >= 0 AndAlso Not Object.Equals(pFeature.Value(lFieldIndex), pOther.Value(lFieldIndex)) Then Continue For
                            Dim pFirst As IPolyline = pFeature.ShapeCopy
                            If TopologySteps.Near(pFirst.FromPoint, pNode, dTol) Then pFirst.ReverseOrientation()
                            If Not bOtherStarts Then pOtherLine.ReverseOrientation()
                            Dim pJoined As IPointCollection = pFirst
                            Dim pRest As IPointCollection = pOtherLine
                            For k = 1 To pRest.PointCount - 1
                                pJoined.AddPoint(pRest.Point(k))
                            Next
                            Dim pKeep = If(pFeature.OID < pOther.OID, pFeature, pOther), pGone = If(pKeep Is pFeature, pOther, pFeature)
                            pInvalidArea.Add(pKeep)
                            pInvalidArea.Add(pGone)
                            pKeep.Shape = pJoined
                            pKeep.Store()
                            pGone.Delete()
                            oids.Remove(pGone.OID)
                            bJoined = True
                            Exit For
                        Next
                        If bJoined Then Exit For
                    Next
                Loop While bJoined
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds polygons from the closed loops of the input layer's lines (of its polygons'
        ''' boundaries) into the target polygon layer. A loop no wider on average than dValue, or
        ''' equal to a target polygon, is left out. Where a new polygon overlaps target polygons,
        ''' iPriority says which keeps the overlap, as the Priority setting does for overlaps:
        ''' below 0 the existing polygons, else the new one. New polygons get no attributes.
        ''' </summary>
        Public Function ET_BuildPolygonRun(ByVal pInputLayer As IFeatureLayer, ByVal pTargetLayer As IFeatureLayer, ByVal dValue As Double, ByVal iPriority As Short, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_BuildPolygonRun
            Try
                Dim pTarget As IFeatureClass = pTargetLayer.FeatureClass
                If pTarget.ShapeType <> esriGeometryType.esriGeometryPolygon Then Return False
                Dim pLines As New List(Of IGeometry)
                For Each pFeature In FeaturesOf(pInputLayer.FeatureClass.Search(Nothing, False))
                    If TypeOf pFeature.Shape Is IPolygon Then pLines.Add(CType(pFeature.Shape, ITopologicalOperator).Boundary)
                    If TypeOf pFeature.Shape Is IPolyline Then pLines.Add(pFeature.Shape)
                Next
                For Each pLoop In TopologySteps.ClosedLoopsOf(pLines)
                    If TopologySteps.IsSliver(pLoop, dValue) Then Continue For
                    Dim pExisting = FeaturesOf(pTarget.Search(FilterOf(pLoop, pTarget), False))
                    If pExisting.Any(Function(f) CType(f.Shape, IRelationalOperator).Equals(pLoop)) Then Continue For
                    Dim pShape As IGeometry = pLoop
                    For Each pFeature In pExisting
                        If Not TopologySteps.HasArea(CType(pFeature.Shape, ITopologicalOperator).Intersect(pShape, esriGeometryDimension.esriGeometry2Dimension)) Then Continue For
                        If iPriority < 0 Then
                            pShape = CType(pShape, ITopologicalOperator).Difference(pFeature.Shape)
                        Else
                            TopologySteps.GiveUpArea(pFeature, pShape, pInvalidArea)
                        End If
                    Next
                    If pShape.IsEmpty Then Continue For
                    StoreNewFeature(pTarget, pShape, pInvalidArea)
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Removes duplicate points among the cursor's features: of a point class, each point
        ''' within dFuzzy of a point kept before it (in cursor order) is deleted; of other classes,
        ''' each vertex within dFuzzy of the vertex kept before it in its part is removed, as long
        ''' as the part keeps its least number of vertices.
        ''' </summary>
        Public Function ET_RemoveDupPoints(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal dFuzzy As Double, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_RemoveDupPoints
            Try
                If pCursor Is Nothing Then Return False
                Dim pKept As New List(Of IPoint)
                For Each pFeature In FeaturesOf(pCursor)
                    If pFC.ShapeType = esriGeometryType.esriGeometryPoint Then
                        Dim pPoint As IPoint = pFeature.Shape
                        If pKept.Any(Function(k) TopologySteps.Near(k, pPoint, dFuzzy)) Then
                            pInvalidArea.Add(pFeature)
                            pFeature.Delete()
                        Else
                            pKept.Add(pPoint)
                        End If
                        Continue For
                    End If
                    Dim pShape As IGeometry = pFeature.ShapeCopy
                    Dim pParts As New List(Of IPointCollection)
                    If TypeOf pShape Is IGeometryCollection Then
                        For k = 0 To CType(pShape, IGeometryCollection).GeometryCount - 1
                            pParts.Add(CType(pShape, IGeometryCollection).Geometry(k))
                        Next
                    ElseIf TypeOf pShape Is IPointCollection Then
                        pParts.Add(pShape)
                    End If
                    Dim bChanged As Boolean = False
                    For Each pPart In pParts
                        Dim iLeast As Integer = If(TypeOf pPart Is IRing, 4, If(TypeOf pPart Is IPath, 2, 1))
                        Dim i As Integer = 1
                        While i < pPart.PointCount
                            If pPart.PointCount > iLeast AndAlso TopologySteps.Near(pPart.Point(i - 1), pPart.Point(i), dFuzzy) Then
                                ' At a ring's closing vertex the duplicate before it goes, so the ring stays closed.
                                If TypeOf pPart Is IRing AndAlso i = pPart.PointCount - 1 Then i -= 1
                                pPart.RemovePoints(i, 1)
                                bChanged = True
                            Else
                                i += 1
                            End If
                        End While
                    Next
                    If bChanged Then
                        pFeature.Shape = pShape
                        pFeature.Store()
                        pInvalidArea.Add(pFeature)
                    End If
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes each of the cursor's lines that equals a line kept before it (in cursor order):
        ''' the same shape, whichever way it runs. The callers pass no tolerance.
        ''' </summary>
        Public Function ET_RemoveDupPolylines(ByVal pFC As IFeatureClass, ByVal pCursor As IFeatureCursor, ByVal lCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_RemoveDupPolylines
            Try
                If pCursor Is Nothing OrElse pFC.ShapeType <> esriGeometryType.esriGeometryPolyline Then Return False
                Dim pKept As New List(Of IRelationalOperator)
                For Each pFeature In FeaturesOf(pCursor)
                    If pKept.Any(Function(k) k.Equals(pFeature.Shape)) Then
                        pInvalidArea.Add(pFeature)
                        pFeature.Delete()
                    Else
                        pKept.Add(pFeature.Shape)
                    End If
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Repairs the invalid shapes of the class (ITopologicalOperator.IsSimple False) with
        ''' Simplify and stores them; True when every shape is then valid.
        ''' </summary>
        Public Function ET_ValidateEdits(ByVal pFC As IFeatureClass, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_ValidateEdits
            Try
                Dim bAllValid As Boolean = True
                For Each pFeature In FeaturesOf(pFC.Search(Nothing, False))
                    Dim pShape As ITopologicalOperator = TryCast(pFeature.ShapeCopy, ITopologicalOperator)
                    If pShape Is Nothing OrElse pShape.IsSimple Then Continue For
                    pShape.Simplify()
                    pFeature.Shape = pShape
                    pFeature.Store()
                    bAllValid = bAllValid AndAlso pShape.IsSimple
                Next
                Return bAllValid
            Catch
                Return False
            End Try
        End Function

        ''' <summary>The steps the cleaning functions share.</summary>
        Private NotInheritable Class TopologySteps

            ''' <summary>Deletes each line of the class no longer than dTol, or lying within dTol of a
            ''' line stored before it while that lies within dTol of it.</summary>
            Friend Shared Sub DeleteNearDuplicateLines(ByVal pFC As IFeatureClass, ByVal dTol As Double)
                Dim pKept As New List(Of IGeometry)
                For Each pFeature In FeaturesOf(pFC.Search(Nothing, False))
                    Dim pLine As IPolyline = pFeature.Shape
                    Dim pNear As IRelationalOperator = CType(pLine, ITopologicalOperator).Buffer(dTol)
                    If pLine.Length <= dTol OrElse pKept.Any(Function(k) pNear.Contains(k) AndAlso CType(CType(k, ITopologicalOperator).Buffer(dTol), IRelationalOperator).Contains(pLine)) Then
                        pFeature.Delete()
                    Else
                        pKept.Add(pLine)
                    End If
                Next
            End Sub

            ''' <summary>The features of the class, other than the one with object id iSkipOid, lying
            ''' within dTol of the point.</summary>
            Friend Shared Function FeaturesAt(ByVal pFC As IFeatureClass, ByVal pPoint As IPoint, ByVal dTol As Double, ByVal iSkipOid As Integer) As List(Of IFeature)
                Dim pEnv As IEnvelope = pPoint.Envelope
                pEnv.Expand(dTol, dTol, False)
                Return FeaturesOf(pFC.Search(FilterOf(pEnv, pFC), False)).Where(Function(f) f.OID <> iSkipOid AndAlso CType(f.Shape, IProximityOperator).ReturnDistance(pPoint) <= dTol).ToList()
            End Function

            Friend Shared Function Near(ByVal pA As IPoint, ByVal pB As IPoint, ByVal dTol As Double) As Boolean
                Return CType(pA, IProximityOperator).ReturnDistance(pB) <= dTol
            End Function

            ''' <summary>A line of one part whose ends differ.</summary>
            Friend Shared Function IsOpenLine(ByVal pShape As IGeometry) As Boolean
                Return TypeOf pShape Is IPolyline AndAlso Not pShape.IsEmpty AndAlso CType(pShape, IGeometryCollection).GeometryCount = 1 AndAlso Not CType(pShape, ICurve).IsClosed
            End Function

            ''' <summary>The Fuzzy setting, or the class's XY tolerance when the setting is 0 or less.</summary>
            Friend Shared Function FuzzyOf(ByVal pFC As IFeatureClass) As Double
                If SettingsAccessor.Settings.Fuzzy > 0 Then Return SettingsAccessor.Settings.Fuzzy
                Return MapHelpers.GetXYTolerance(pFC)
            End Function

            ''' <summary>True for an area no wider on average than dTol (twice its area over its
            ''' perimeter), and for no area at all.</summary>
            Friend Shared Function IsSliver(ByVal pArea As IGeometry, ByVal dTol As Double) As Boolean
                If Not HasArea(pArea) Then Return True
                Return 2 * CType(pArea, IArea).Area / CType(pArea, ICurve).Length <= dTol
            End Function

            Friend Shared Function HasArea(ByVal pArea As IGeometry) As Boolean
                Return pArea IsNot Nothing AndAlso Not pArea.IsEmpty AndAlso CType(pArea, IArea).Area > 0
            End Function

            ''' <summary>The polygon gives up what it shares with pArea: it keeps the rest, or is deleted
            ''' when nothing is left. It goes to the invalid area first.</summary>
            Friend Shared Sub GiveUpArea(ByVal pFeature As IFeature, ByVal pArea As IGeometry, ByVal pInvalidArea As IInvalidArea)
                pInvalidArea.Add(pFeature)
                Dim pRest As IGeometry = CType(pFeature.Shape, ITopologicalOperator).Difference(pArea)
                If pRest.IsEmpty Then
                    pFeature.Delete()
                Else
                    pFeature.Shape = pRest
                    pFeature.Store()
                End If
            End Sub

            ''' <summary>
            ''' Cuts each line where the others of the list cross or touch it. A line keeps its feature
            ''' for its first piece; each other piece becomes a new feature of the class, with the
            ''' line's attributes when bCopyAttributes is set. Cuts closer than dTol to an end of the
            ''' line or to the cut before are left out.
            ''' </summary>
            Friend Shared Sub SplitLines(ByVal pFeatures As List(Of IFeature), ByVal pFC As IFeatureClass, ByVal dTol As Double, ByVal bCopyAttributes As Boolean, ByVal pInvalidArea As IInvalidArea)
                Dim cuts = pFeatures.Select(Function(f) New List(Of Double)).ToList()
                For i = 0 To pFeatures.Count - 1
                    For j = i + 1 To pFeatures.Count - 1
                        Dim pA As ITopologicalOperator = pFeatures(i).Shape, pB As IGeometry = pFeatures(j).Shape
                        If CType(pA, IRelationalOperator).Disjoint(pB) Then Continue For
                        Dim pMeet As IPointCollection = pA.Intersect(pB, esriGeometryDimension.esriGeometry0Dimension)
                        For k = 0 To pMeet.PointCount - 1
                            cuts(i).Add(DistanceAlong(pA, pMeet.Point(k)))
                            cuts(j).Add(DistanceAlong(pB, pMeet.Point(k)))
                        Next
                    Next
                Next
                For i = 0 To pFeatures.Count - 1
                    Dim pCurve As ICurve = pFeatures(i).ShapeCopy
                    Dim stops As New List(Of Double) From {0}
                    For Each d In cuts(i).OrderBy(Function(x) x)
                        If d - stops(stops.Count - 1) > dTol AndAlso pCurve.Length - d > dTol Then stops.Add(d)
                    Next
                    If stops.Count = 1 Then Continue For
                    stops.Add(pCurve.Length)
                    For k = 0 To stops.Count - 2
                        Dim pPiece As ICurve = Nothing
                        pCurve.GetSubcurve(stops(k), stops(k + 1), False, pPiece)
                        Dim pTarget As IFeature = If(k = 0, pFeatures(i), pFC.CreateFeature())
                        If k > 0 AndAlso bCopyAttributes Then CopyAttributes(pFeatures(i), pTarget)
                        pTarget.Shape = pPiece
                        pTarget.Store()
                        If pInvalidArea IsNot Nothing Then pInvalidArea.Add(pTarget)
                    Next
                Next
            End Sub

            ''' <summary>
            ''' The areas the lines close: the lines are joined into one (which cuts them where they
            ''' meet) and the faces of that network are traced, turning at each node onto the next line
            ''' clockwise, which walks a closed face anticlockwise. A face holding other faces gets
            ''' them cut out as holes.
            ''' </summary>
            Friend Shared Function ClosedLoopsOf(ByVal pLines As List(Of IGeometry)) As List(Of IGeometry)
                Dim pLoops As New List(Of IGeometry)
                If pLines.Count = 0 Then Return pLoops
                Dim pNetwork As IGeometry = pLines(0)
                For Each pLine In pLines
                    pNetwork = CType(pNetwork, ITopologicalOperator).Union(pLine)
                Next
                ' Each line of the network twice, once each way (a run and its reverse sit side by side).
                Dim runs As New List(Of IPoint())
                Dim leaving As New Dictionary(Of String, List(Of Integer))
                For k = 0 To CType(pNetwork, IGeometryCollection).GeometryCount - 1
                    Dim pPart As IPointCollection = CType(pNetwork, IGeometryCollection).Geometry(k)
                    Dim pts = PointsOf(pPart).ToArray()
                    If pts.Length < 2 Then Continue For
                    For Each pRun In {pts, Enumerable.Reverse(pts).ToArray()}
                        If Not leaving.ContainsKey(NodeKey(pRun(0))) Then leaving(NodeKey(pRun(0))) = New List(Of Integer)
                        leaving(NodeKey(pRun(0))).Add(runs.Count)
                        runs.Add(pRun)
                    Next
                Next
                For Each pList In leaving.Values
                    pList.Sort(Function(a, b) Heading(runs(a)).CompareTo(Heading(runs(b))))
                Next
                Dim walked(runs.Count - 1) As Boolean
                For iStart = 0 To runs.Count - 1
                    If walked(iStart) Then Continue For
                    Dim pRing As IPointCollection = New Polygon
                    Dim dTwiceArea As Double = 0
                    Dim iRun = iStart
                    Do
                        walked(iRun) = True
                        Dim pRun = runs(iRun)
                        For i = 0 To pRun.Length - 2
                            pRing.AddPoint(pRun(i))
                            dTwiceArea += pRun(i).X * pRun(i + 1).Y - pRun(i + 1).X * pRun(i).Y
                        Next
                        Dim pAround = leaving(NodeKey(pRun(pRun.Length - 1)))
                        iRun = pAround((pAround.IndexOf(iRun Xor 1) + pAround.Count - 1) Mod pAround.Count)
                    Loop Until walked(iRun)
                    If dTwiceArea <= 0 Then Continue For
                    CType(pRing, IGeometry).SpatialReference = pNetwork.SpatialReference
                    CType(pRing, ITopologicalOperator).Simplify()
                    pLoops.Add(pRing)
                Next
                For i = 0 To pLoops.Count - 1
                    For j = 0 To pLoops.Count - 1
                        If j <> i AndAlso CType(pLoops(j), IRelationalOperator).Within(pLoops(i)) Then pLoops(i) = CType(pLoops(i), ITopologicalOperator).Difference(pLoops(j))
                    Next
                Next
                Return pLoops
            End Function

            Friend Shared Function NodeKey(ByVal pPoint As IPoint) As String
                Return pPoint.X.ToString("R") & " " & pPoint.Y.ToString("R")
            End Function

            ''' <summary>The direction a run of points leaves its first point in.</summary>
            Friend Shared Function Heading(ByVal pRun As IPoint()) As Double
                Return Math.Atan2(pRun(1).Y - pRun(0).Y, pRun(1).X - pRun(0).X)
            End Function

        End Class

    End Class

End Namespace
