Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

Namespace Support
''' <summary>
''' Brings the views of a layer in step after an edit operation has been closed.
''' </summary>
Friend Module TableRefresher

    ''' <summary>
    ''' Redraws the layer in the focus map. The host opens no attribute table windows, so the map is
    ''' the one view of the layer to bring in step.
    ''' </summary>
    Public Sub ET_RefreshTable(ByVal pFeatureLayer As IFeatureLayer)
        Dim pMxDocument As IMxDocument = CType(CType(MapSession.MxApplication, IApplication).Document, IMxDocument)
        CType(pMxDocument.FocusMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGeography, pFeatureLayer, Nothing)
    End Sub

End Module
End Namespace
