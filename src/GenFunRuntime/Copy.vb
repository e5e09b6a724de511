Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports Support

Namespace GenFunRuntime

    Partial Public Interface _TGTEGenFunRun
        Function ET_CopySelectedFromLayer(ByVal pTargetLayer As IFeatureLayer, ByVal sSourceLayerName As String, ByVal pInvalidArea As IInvalidArea, ByVal pEnvelope As IEnvelope, ByVal sPolylineAction As String, ByVal sPolygonAction As String, ByVal sPolylineToPolygon As String, ByVal sPriority As String, ByVal dBufferDistance As Double, ByVal pApp As AppRef, ByVal bAddressOver As Boolean, ByVal iCount As Integer) As Boolean
        Function ET_PasteAttributes(ByVal pTargetLayer As IFeatureLayer, ByVal pTargetCursor As IFeatureCursor, ByVal pInvalidArea As IInvalidArea, ByVal oFieldValues As Object, ByVal bInEditSession As Boolean, ByVal pApp As AppRef) As Boolean
    End Interface

    Partial Public Class TGTEGenFunRun

        ''' <summary>
        ''' Copies features of the source layer (named, in the focus map) into the target layer: those
        ''' the envelope meets, which become the source's selection, or with no envelope the source's
        ''' selection. Each shape is projected into the target's reference; a line going into a
        ''' polygon layer is buffered by the distance (every value its callers give the line-to-polygon
        ''' option names buffering, and no other way is named), a polygon going into a line layer
        ''' becomes its boundary, and other kinds that differ from the target's are left out. Values of
        ''' the fields the target has under the same name come along. The line and polygon actions,
        ''' the priority and the address flag name hidden ways of merging with the target's features
        ''' that no caller settles, so each shape is added as it is; the count is for progress only.
        ''' False when the source is missing or nothing was copied.
        ''' </summary>
        Public Function ET_CopySelectedFromLayer(ByVal pTargetLayer As IFeatureLayer, ByVal sSourceLayerName As String, ByVal pInvalidArea As IInvalidArea, ByVal pEnvelope As IEnvelope, ByVal sPolylineAction As String, ByVal sPolygonAction As String, ByVal sPolylineToPolygon As String, ByVal sPriority As String, ByVal dBufferDistance As Double, ByVal pApp As AppRef, ByVal bAddressOver As Boolean, ByVal iCount As Integer) As Boolean Implements _TGTEGenFunRun.ET_CopySelectedFromLayer
            Try
                Dim pMap As IMap = MapOf(pApp)
                Dim pSourceLayer As IFeatureLayer = Nothing
                For i As Integer = 0 To pMap.LayerCount - 1
                    If TypeOf pMap.Layer(i) Is IFeatureLayer AndAlso pMap.Layer(i).Name = sSourceLayerName Then
                        pSourceLayer = CType(pMap.Layer(i), IFeatureLayer)
                        Exit For
                    End If
                Next
                If pSourceLayer Is Nothing Then Return False

                Dim pSource As IFeatureClass = pSourceLayer.FeatureClass
                Dim pTarget As IFeatureClass = pTargetLayer.FeatureClass
                Dim pSourceSR As ISpatialReference = CType(pSource, IGeoDataset).SpatialReference
                Dim pTargetSR As ISpatialReference = CType(pTarget, IGeoDataset).SpatialReference
                Dim pSelection As IFeatureSelection = CType(pSourceLayer, IFeatureSelection)
                If pEnvelope IsNot Nothing Then
                    pSelection.SelectFeatures(FilterOf(pEnvelope, pSource), esriSelectionResultEnum.esriSelectionResultNew, False)
                End If
                Dim pCursor As ICursor = Nothing
                pSelection.SelectionSet.Search(Nothing, False, pCursor)

                Dim bCopied As Boolean = False
                For Each pFeature As IFeature In FeaturesOf(CType(pCursor, IFeatureCursor))
                    Dim pShape As IGeometry = ShapeForClass(pFeature.ShapeCopy, pSourceSR, pTarget.ShapeType, pTargetSR, dBufferDistance)
                    If pShape Is Nothing Then Continue For
                    Dim pNew As IFeature = pTarget.CreateFeature()
                    pNew.Shape = pShape
                    For i As Integer = 0 To pFeature.Fields.FieldCount - 1
                        Dim j As Integer = pTarget.FindField(pFeature.Fields.Field(i).Name)
                        If j >= 0 AndAlso IsValueField(pFeature.Fields.Field(i)) AndAlso IsValueField(pTarget.Fields.Field(j)) Then
                            Try
                                pNew.Value(j) = pFeature.Value(i)
                            Catch
                                ' A value the target's field cannot hold stays empty.
                            End Try
                        End If
                    Next
                    pNew.Store()
                    pInvalidArea.Add(pNew)
                    bCopied = True
                Next
                Return bCopied
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the values into the named fields of every feature of the cursor and stores each. The
        ''' values are the texts the attribute grid shows: its null marker (id 487) writes Null, a text
        ''' the field cannot hold leaves that field as it was, and names the layer lacks are passed
        ''' over. Outside an edit session the features are written directly, as the caller's comment
        ''' asks. False when nothing was stored.
        ''' </summary>
        Public Function ET_PasteAttributes(ByVal pTargetLayer As IFeatureLayer, ByVal pTargetCursor As IFeatureCursor, ByVal pInvalidArea As IInvalidArea, ByVal oFieldValues As Object, ByVal bInEditSession As Boolean, ByVal pApp As AppRef) As Boolean Implements _TGTEGenFunRun.ET_PasteAttributes
            Try
                Dim sNull As String = ResourceStrings.GetString(487)
                Dim bStored As Boolean = False
                For Each pFeature As IFeature In FeaturesOf(pTargetCursor)
                    For Each oKey As Object In oFieldValues.Keys
                        Dim i As Integer = pFeature.Fields.FindField(CStr(oKey))
                        If i < 0 OrElse Not IsValueField(pFeature.Fields.Field(i)) Then Continue For
                        Dim sValue As String = CStr(oFieldValues.Item(oKey))
                        Try
                            If sValue = sNull Then pFeature.Value(i) = DBNull.Value Else pFeature.Value(i) = sValue
                        Catch
                        End Try
                    Next
                    pFeature.Store()
                    pInvalidArea.Add(pFeature)
                    bStored = True
                Next
                Return bStored
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A copy of a shape as a class of the given kind takes it, in that class's reference: lines
        ''' buffered into polygons (by a positive distance), polygons as their boundary lines, others
        ''' only into their own kind; Nothing where the kinds don't go together.
        ''' </summary>
        Friend Shared Function ShapeForClass(ByVal pShape As IGeometry, ByVal pShapeSR As ISpatialReference, ByVal eType As esriGeometryType, ByVal pClassSR As ISpatialReference, ByVal dBufferDistance As Double) As IGeometry
            If pShape Is Nothing OrElse pShape.IsEmpty Then Return Nothing
            If pShape.SpatialReference Is Nothing Then pShape.SpatialReference = pShapeSR
            pShape.Project(pClassSR)
            If pShape.GeometryType = eType Then Return pShape
            If pShape.GeometryType = esriGeometryType.esriGeometryPolyline AndAlso eType = esriGeometryType.esriGeometryPolygon AndAlso dBufferDistance > 0 Then
                Return CType(pShape, ITopologicalOperator).Buffer(dBufferDistance)
            End If
            If pShape.GeometryType = esriGeometryType.esriGeometryPolygon AndAlso eType = esriGeometryType.esriGeometryPolyline Then
                Return CType(pShape, ITopologicalOperator).Boundary
            End If
            Return Nothing
        End Function
    End Class

End Namespace
