Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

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
    End Class

    Public Class TGTEGenFunRunClass
        Inherits TGTEGenFunRun
    End Class

End Namespace
