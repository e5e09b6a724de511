Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework

Namespace Support
''' <summary>
''' The graphics dialog that MapGraphics.ET_PopulateGraphicsDialog fills: Select picks the focus
''' map's graphics by name and kind.
''' </summary>
Friend Class LayerSelectionForm

    ''' <summary>
    ''' Selects the graphics with the chosen name (the names list starts with entry 10594, which
    ''' stands for any name) and of the chosen kind. The How entries, in the order the dialog lists
    ''' them (25909, 25936, 25969), make a new selection, add to the selection or take from it.
    ''' </summary>
    Private Sub CmdSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CmdSelect.Click
        Dim pMap As IMap = CType(CType(MapSession.MxApplication, IApplication).Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        Dim pGraphics As IGraphicsContainer = pMap
        Dim pSelect As IGraphicsContainerSelect = pMap
        If CmbHow.Text <> ResourceStrings.atr(25936) AndAlso CmbHow.Text <> ResourceStrings.atr(25969) Then pSelect.UnselectAllElements()
        pGraphics.Reset()
        Dim pElement As IElement = pGraphics.Next
        Do Until pElement Is Nothing
            If (CmbNames.Text = ResourceStrings.atr(10594) OrElse CType(pElement, IElementProperties).Name = CmbNames.Text) AndAlso MapGraphics.ET_IsElementOfType(pElement, CmbTypes.Text) Then
                If CmbHow.Text = ResourceStrings.atr(25969) Then pSelect.UnselectElement(pElement) Else pSelect.SelectElement(pElement)
            End If
            pElement = pGraphics.Next
        Loop
        LabSelected.Text = MapGraphics.ET_GetSelectedElementCount().ToString
        CType(pMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphicSelection, Nothing, Nothing)
    End Sub

End Class
End Namespace
