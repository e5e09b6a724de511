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

    ''' <summary>
    ''' The selected graphics leave the focus map.
    ''' </summary>
    Private Sub CmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CmdDelete.Click
        Dim pMap As IMap = CType(CType(MapSession.MxApplication, IApplication).Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        Dim pSelect As IGraphicsContainerSelect = pMap
        For i As Integer = pSelect.ElementSelectionCount - 1 To 0 Step -1
            CType(pMap, IGraphicsContainer).DeleteElement(pSelect.SelectedElement(i))
        Next
        LabSelected.Text = MapGraphics.ET_GetSelectedElementCount().ToString
        CType(pMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The selected graphics become one group element in their place, selected.
    ''' </summary>
    Private Sub CmdGroupElements_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CmdGroupElements.Click
        Dim pMap As IMap = CType(CType(MapSession.MxApplication, IApplication).Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        Dim pSelect As IGraphicsContainerSelect = pMap
        If pSelect.ElementSelectionCount = 0 Then Exit Sub
        Dim pGroup As IGroupElement = New GroupElement
        For Each pElement As IElement In Enumerable.Range(0, pSelect.ElementSelectionCount).Select(Function(i) pSelect.SelectedElement(i)).ToList()
            pGroup.AddElement(pElement)
            CType(pMap, IGraphicsContainer).DeleteElement(pElement)
        Next
        CType(pMap, IGraphicsContainer).AddElement(CType(pGroup, IElement), 0)
        pSelect.SelectElement(CType(pGroup, IElement))
        LabSelected.Text = MapGraphics.ET_GetSelectedElementCount().ToString
        CType(pMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
    End Sub

End Class
End Namespace
