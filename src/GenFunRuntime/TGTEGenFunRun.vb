Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports Support

Namespace GenFunRuntime

    ''' <summary>
    ''' The geometry engine's functions, as the commands call them. Each works through the
    ''' ArcObjects interfaces its caller hands it, never starts or stops an edit operation (the
    ''' caller does), adds what it changes to the IInvalidArea it gets, and traps its own errors to
    ''' return False. The functions are declared, by job, in the other files of this folder.
    ''' </summary>
    Partial Public Interface _TGTEGenFunRun
    End Interface

    ''' <summary>The engine as the commands hold it (MapSession.GenFunRunner); it keeps no state
    ''' between calls.</summary>
    Partial Public Class TGTEGenFunRun
        Implements _TGTEGenFunRun

        ''' <summary>The focus map of the application a caller hands in (AppRef, IApplication or IMxApplication).</summary>
        Friend Shared Function MapOf(ByVal pApp As Object) As IMap
            Return CType(CType(pApp, IApplication).Document, IMxDocument).FocusMap
        End Function

        ''' <summary>The editor extension of the application a caller hands in.</summary>
        Friend Shared Function EditorOf(ByVal pApp As Object) As IEditor
            Return CType(CType(pApp, IApplication).FindExtensionByName("ESRI Object Editor"), IEditor)
        End Function

        ''' <summary>The features a cursor yields, in its order (an empty list for no cursor).</summary>
        Friend Shared Function FeaturesOf(ByVal pCursor As IFeatureCursor) As List(Of IFeature)
            Dim list As New List(Of IFeature)
            If pCursor Is Nothing Then Return list
            Dim pFeature = pCursor.NextFeature()
            While pFeature IsNot Nothing
                list.Add(pFeature)
                pFeature = pCursor.NextFeature()
            End While
            Return list
        End Function

        ''' <summary>The points of a collection, in its order.</summary>
        Friend Shared Function PointsOf(ByVal pPoints As IPointCollection) As List(Of IPoint)
            Dim list As New List(Of IPoint)
            For i = 0 To pPoints.PointCount - 1
                list.Add(pPoints.Point(i))
            Next
            Return list
        End Function

        ''' <summary>The features of a class that a geometry (in the class's reference) meets.</summary>
        Friend Shared Function FilterOf(ByVal pGeometry As IGeometry, ByVal pFC As IFeatureClass) As ISpatialFilter
            Dim pFilter As ISpatialFilter = New SpatialFilter
            pFilter.Geometry = pGeometry
            pFilter.GeometryField = pFC.ShapeFieldName
            pFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            Return pFilter
        End Function

        ''' <summary>The first feature of the class under the point (Nothing for none).</summary>
        Friend Shared Function PolygonUnder(ByVal pFC As IFeatureClass, ByVal pPoint As IPoint) As IFeature
            Return pFC.Search(FilterOf(pPoint, pFC), False).NextFeature()
        End Function

        ''' <summary>The distance between two points in the plane.</summary>
        Friend Shared Function DistanceXY(ByVal a As IPoint, ByVal b As IPoint) As Double
            Return Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2)
        End Function

        ''' <summary>How far along the curve the point nearest pPoint lies.</summary>
        Friend Shared Function DistanceAlong(ByVal pCurve As ICurve, ByVal pPoint As IPoint) As Double
            Dim dAlong As Double, dFrom As Double, bRight As Boolean
            pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, New ESRI.ArcGIS.Geometry.Point, dAlong, dFrom, bRight)
            Return dAlong
        End Function

        ''' <summary>
        ''' Stores a copy of the shape as a new feature of the class, with the attributes of pSource
        ''' or else those of vAttributes, and adds it to the invalid area. A shape of another kind
        ''' than the class holds is refused with an error.
        ''' </summary>
        Friend Shared Function StoreNewFeature(ByVal pFeatureClass As IFeatureClass, ByVal pShape As IGeometry, ByVal pInvalidArea As IInvalidArea, Optional ByVal pSource As IFeature = Nothing, Optional ByVal vAttributes As Object = Nothing) As IFeature
            If pShape.GeometryType <> pFeatureClass.ShapeType Then Throw New ArgumentException("The shape is not of the layer's kind")
            Dim pFeature As IFeature = pFeatureClass.CreateFeature()
            pFeature.Shape = CType(CType(pShape, IClone).Clone(), IGeometry)
            If pSource IsNot Nothing Then CopyAttributes(pSource, pFeature) Else SetAttributes(pFeature, vAttributes)
            pFeature.Store()
            pInvalidArea.Add(pFeature)
            Return pFeature
        End Function

        ''' <summary>
        ''' The feature takes the first piece; each other piece becomes a new feature of the layer
        ''' with the feature's attributes. All go to the invalid area.
        ''' </summary>
        Friend Shared Sub StorePieces(ByVal pLayer As IFeatureLayer, ByVal pFeature As IFeature, ByVal pPieces As List(Of IGeometry), ByVal pInvalidArea As IInvalidArea)
            pFeature.Shape = pPieces(0)
            pFeature.Store()
            pInvalidArea.Add(pFeature)
            For i = 1 To pPieces.Count - 1
                StoreNewFeature(pLayer.FeatureClass, pPieces(i), pInvalidArea, pFeature)
            Next
        End Sub

        ''' <summary>
        ''' Copies every field but the object id and the shape.
        ''' </summary>
        Friend Shared Sub CopyAttributes(ByVal pFrom As IFeature, ByVal pTo As IFeature)
            For i As Integer = 0 To pFrom.Fields.FieldCount - 1
                If IsValueField(pFrom.Fields.Field(i)) Then pTo.Value(i) = pFrom.Value(i)
            Next
        End Sub

        ''' <summary>
        ''' Sets fields from the A tools' attribute collection: field name to text, as their grid
        ''' fills it, read as a dictionary. Names the class lacks, the object id and the shape are
        ''' left out, and so is text the field cannot take; the grid's text for a null value
        ''' (resource 487) stores a null. Without a collection nothing is set.
        ''' </summary>
        Friend Shared Sub SetAttributes(ByVal pFeature As IFeature, ByVal vAttributes As Object)
            Dim pAttributes As IDictionary = TryCast(vAttributes, IDictionary)
            If pAttributes Is Nothing Then Exit Sub
            For Each pEntry As DictionaryEntry In pAttributes
                Dim lIndex As Integer = pFeature.Fields.FindField(CStr(pEntry.Key))
                If lIndex < 0 OrElse Not IsValueField(pFeature.Fields.Field(lIndex)) Then Continue For
                Try
                    pFeature.Value(lIndex) = If(CStr(pEntry.Value) = ResourceStrings.GetString(487), DBNull.Value, pEntry.Value)
                Catch
                End Try
            Next
        End Sub

        ''' <summary>A field that holds an attribute value (not the object id or the shape).</summary>
        Friend Shared Function IsValueField(ByVal pField As IField) As Boolean
            Return pField.Type <> esriFieldType.esriFieldTypeOID AndAlso pField.Type <> esriFieldType.esriFieldTypeGeometry
        End Function
    End Class

    Public Class TGTEGenFunRunClass
        Inherits TGTEGenFunRun
    End Class

End Namespace
