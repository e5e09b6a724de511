Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace Support
    ''' <summary>
    ''' Reshaping lines with a sketched line: a line can be reshaped when the sketch meets it at
    ''' least twice; the stretch between the first and the last meeting (along the sketch) is
    ''' replaced by the sketch between them (IPolycurve.Reshape).
    ''' </summary>
    Friend Module ReshapeOperations

        ''' <summary>
        ''' The sketch as the path Reshape takes: its first part.
        ''' </summary>
        Private Function SketchPath(ByVal pPolycurve As IPolycurve2) As IPath
            Dim pParts As IGeometryCollection = pPolycurve
            If pParts.GeometryCount = 0 Then Return Nothing
            Return CType(pParts.Geometry(0), IPath)
        End Function

        ''' <summary>
        ''' Whether the sketch reshapes the feature's line; tried on a copy of its shape.
        ''' </summary>
        Private Function CanReshape(ByVal pFeature As IFeature, ByVal pPath As IPath) As Boolean
            Dim pShape As IPolycurve = TryCast(pFeature.ShapeCopy, IPolyline)
            If pShape Is Nothing Or pPath Is Nothing Then Return False
            Return pShape.Reshape(pPath)
        End Function

        ''' <summary>
        ''' How many features of the cursor the sketch can reshape. The cursor is used up.
        ''' </summary>
        Public Function ET_GetNumFeaturesToReshape(ByVal pFeatureCursor As IFeatureCursor, ByVal pPolycurve As IPolycurve2) As Integer
            Dim pPath As IPath = SketchPath(pPolycurve)
            Dim iCount As Integer = 0
            Dim pFeature As IFeature = pFeatureCursor.NextFeature
            Do Until pFeature Is Nothing
                If CanReshape(pFeature, pPath) Then iCount = iCount + 1
                pFeature = pFeatureCursor.NextFeature
            Loop
            Return iCount
        End Function

        ''' <summary>
        ''' The first feature of the cursor the sketch can reshape; Nothing when there is none.
        ''' </summary>
        Public Function ET_GetReshFeature(ByVal pFeatureCursor As IFeatureCursor, ByVal pPolycurve As IPolycurve2) As IFeature
            Dim pPath As IPath = SketchPath(pPolycurve)
            Dim pFeature As IFeature = pFeatureCursor.NextFeature
            Do Until pFeature Is Nothing
                If CanReshape(pFeature, pPath) Then Return pFeature
                pFeature = pFeatureCursor.NextFeature
            Loop
            Return Nothing
        End Function

        ''' <summary>
        ''' Reshapes the feature's line with the sketch and stores it, adding the old and the new
        ''' shape to the invalid area. False, with the feature unchanged, when the sketch does not
        ''' reshape it. The caller brackets it with the edit operation.
        ''' </summary>
        Public Function ET_ReshapePolyline(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCursor As IFeatureCursor, ByVal pFeature As IFeature, ByVal pPolycurve As IPolycurve2, ByVal pInvalidArea As IInvalidArea) As Boolean
            Dim pPath As IPath = SketchPath(pPolycurve)
            Dim pShape As IPolycurve = TryCast(pFeature.ShapeCopy, IPolyline)
            If pShape Is Nothing Or pPath Is Nothing Then Return False
            If Not pShape.Reshape(pPath) Then Return False
            pInvalidArea.Add(pFeature.Shape)
            pFeature.Shape = pShape
            pFeature.Store()
            pInvalidArea.Add(pShape)
            Return True
        End Function

    End Module
End Namespace
