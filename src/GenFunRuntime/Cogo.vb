Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports Support

Namespace GenFunRuntime

    ' COGO attributes: the direction and distance of a line feature, in two fields of its class.
    Partial Public Interface _TGTEGenFunRun
        Function ET_CogoInverse(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal iCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal iLinPrec As Short, ByVal iAngPrec As Short, ByVal sDirType As String, ByVal sDirUnits As String, ByVal pApp As Object) As Boolean
        Function ET_AddCogoFields(ByVal pFeatureLayer As IFeatureLayer, ByVal lLinPrec As Integer, ByVal lAngPrec As Integer) As Boolean
    End Interface

    ' The COGO fields: the direction as text (of any direction type and unit) and the distance as a
    ' number. The count the inverse gets, the layer's spatial reference (the cursor's features
    ' already come in it) and the application are left unused.
    Partial Public Class TGTEGenFunRun

        Friend Const CogoDirectionField As String = "Direction"
        Friend Const CogoDistanceField As String = "Distance"

        ''' <summary>
        ''' Writes the inverse of each line feature of the cursor, from its start to its end point,
        ''' to the COGO fields: the direction in the type and units given (the traverse window's
        ''' lists), with iAngPrec decimals, and the distance rounded to iLinPrec decimals. A type
        ''' or unit the window does not list leaves the direction a north azimuth in decimal
        ''' degrees. Other shapes are left alone. False when the class lacks the COGO fields.
        ''' </summary>
        Public Function ET_CogoInverse(ByVal pLayer As IFeatureLayer, ByVal pCursor As IFeatureCursor, ByVal iCount As Integer, ByVal pInvalidArea As IInvalidArea, ByVal pLayerSR As ISpatialReference, ByVal iLinPrec As Short, ByVal iAngPrec As Short, ByVal sDirType As String, ByVal sDirUnits As String, ByVal pApp As Object) As Boolean Implements _TGTEGenFunRun.ET_CogoInverse
            Try
                Dim lDirection As Integer = pLayer.FeatureClass.FindField(CogoDirectionField)
                Dim lDistance As Integer = pLayer.FeatureClass.FindField(CogoDistanceField)
                If lDirection < 0 Or lDistance < 0 Then Return False
                For Each pFeature As IFeature In FeaturesOf(pCursor)
                    Dim pLine As IPolyline = TryCast(pFeature.Shape, IPolyline)
                    If pLine Is Nothing OrElse pLine.IsEmpty Then Continue For
                    Dim pInverse As ISegment = New Line
                    CType(pInverse, ILine).PutCoords(pLine.FromPoint, pLine.ToPoint)
                    Dim dAz As Double = MapHelpers.GetLineAzimuth(pInverse)
                    Dim sDirection As String = GeometryHelper.AzimuthToDirection(dAz, sDirType, sDirUnits, iAngPrec)
                    If sDirection = "" Then sDirection = dAz.ToString("F" & iAngPrec)
                    pFeature.Value(lDirection) = sDirection
                    pFeature.Value(lDistance) = Math.Round(pInverse.Length, iLinPrec)
                    pFeature.Store()
                    pInvalidArea.Add(pFeature)
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds the COGO fields the class lacks to a line feature class: the direction as text and
        ''' the distance as a number keeping lLinPrec decimals (the angular precision applies to the
        ''' direction text the inverse writes). False for a class of other shapes.
        ''' </summary>
        Public Function ET_AddCogoFields(ByVal pFeatureLayer As IFeatureLayer, ByVal lLinPrec As Integer, ByVal lAngPrec As Integer) As Boolean Implements _TGTEGenFunRun.ET_AddCogoFields
            Try
                Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
                If pFeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then Return False
                If pFeatureClass.FindField(CogoDirectionField) < 0 Then
                    Dim pField As IFieldEdit = New Field
                    pField.Name_2 = CogoDirectionField
                    pField.Type_2 = esriFieldType.esriFieldTypeString
                    pField.Length_2 = 50
                    CType(pFeatureClass, IClass).AddField(CType(pField, IField))
                End If
                If pFeatureClass.FindField(CogoDistanceField) < 0 Then
                    Dim pField As IFieldEdit = New Field
                    pField.Name_2 = CogoDistanceField
                    pField.Type_2 = esriFieldType.esriFieldTypeDouble
                    pField.Scale_2 = lLinPrec
                    CType(pFeatureClass, IClass).AddField(CType(pField, IField))
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

    End Class

End Namespace
