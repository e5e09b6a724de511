Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace Support
''' <summary>
''' The editor of the running application, under the names the commands ask for it, and the
''' copying and moving of the editor's selected shapes.
''' </summary>
Friend Module EditorAccess

    ''' <summary>
    ''' The editor extension of MapSession.MxApplication, found by the name ArcMap gives it.
    ''' </summary>
    Public Function GetEditor() As IEditor
        Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
        Return CType(pApp.FindExtensionByName("ESRI Object Editor"), IEditor)
    End Function

    Public Function ats() As IEditor
        Return GetEditor()
    End Function
    Public Function ETGetEditor() As IEditor
        Return GetEditor()
    End Function
    Public Function ETGetMyEditor() As IEditor
        Return GetEditor()
    End Function
    Public Function FindExtension() As IEditor
        Return GetEditor()
    End Function
    Public Function GetActiveEditor() As IEditor
        Return GetEditor()
    End Function

    ''' <summary>
    ''' Copies the selected shapes by the offset from pPointA to pPointB. The undo step is named
    ''' with the copying tool's caption.
    ''' </summary>
    Public Function atv(ByVal pPointA As IPoint, ByVal pPointB As IPoint, ByVal pMap As IMap) As Boolean
        Return ShiftSelectedShapes(pPointA, pPointB, pMap, True, ResourceStrings.atr(57818))
    End Function

    ''' <summary>
    ''' Moves the selected shapes by the offset from pStart to pEnd. The undo step is named with the
    ''' moving tool's caption.
    ''' </summary>
    Public Function ETMoveShape(ByVal pStart As IPoint, ByVal pEnd As IPoint, ByVal pMap As IMap) As Boolean
        Return ShiftSelectedShapes(pStart, pEnd, pMap, False, ResourceStrings.etxt(58854))
    End Function

    ''' <summary>
    ''' The editor's selection is the selected features of the map's editable layers. Each shape is
    ''' shifted by the offset in map coordinates, stored in place or as a new feature with the same
    ''' attributes, all in one edit operation. Nothing selected gives False before any operation.
    ''' </summary>
    Private Function ShiftSelectedShapes(ByVal pFrom As IPoint, ByVal pTo As IPoint, ByVal pMap As IMap, ByVal bCopy As Boolean, ByVal sOperation As String) As Boolean
        Dim pEditor As IEditor = GetEditor()
        Dim pEditLayers As IEditLayers = CType(pEditor, IEditLayers)
        Dim pSelected As New List(Of KeyValuePair(Of IFeatureLayer, IFeature))
        Dim pCursor As ICursor = Nothing
        For i As Integer = 0 To pMap.LayerCount - 1
            Dim pFeatureLayer As IFeatureLayer = TryCast(pMap.Layer(i), IFeatureLayer)
            If pFeatureLayer IsNot Nothing AndAlso pEditLayers.IsEditable(pFeatureLayer) Then
                CType(pFeatureLayer, IFeatureSelection).SelectionSet.Search(Nothing, False, pCursor)
                Dim pFeature As IFeature = CType(pCursor, IFeatureCursor).NextFeature
                Do While pFeature IsNot Nothing
                    pSelected.Add(New KeyValuePair(Of IFeatureLayer, IFeature)(pFeatureLayer, pFeature))
                    pFeature = CType(pCursor, IFeatureCursor).NextFeature
                Loop
            End If
        Next
        If pSelected.Count = 0 Then Return False

        pEditor.StartOperation()
        Try
            For Each pItem As KeyValuePair(Of IFeatureLayer, IFeature) In pSelected
                Dim pFeature As IFeature = pItem.Value
                Dim pShape As IGeometry = pFeature.ShapeCopy
                pShape.Project(pMap.SpatialReference)
                CType(pShape, ITransform2D).Move(pTo.X - pFrom.X, pTo.Y - pFrom.Y)
                pShape.Project(CType(pItem.Key.FeatureClass, IGeoDataset).SpatialReference)
                If bCopy Then
                    Dim pCopy As IFeature = pItem.Key.FeatureClass.CreateFeature()
                    For f As Integer = 0 To pFeature.Fields.FieldCount - 1
                        Select Case pFeature.Fields.Field(f).Type
                            Case esriFieldType.esriFieldTypeOID, esriFieldType.esriFieldTypeGeometry
                            Case Else
                                pCopy.Value(f) = pFeature.Value(f)
                        End Select
                    Next
                    pFeature = pCopy
                End If
                pFeature.Shape = pShape
                pFeature.Store()
            Next
        Catch
            pEditor.AbortOperation()
            Throw
        End Try
        pEditor.StopOperation(sOperation)
        CType(pMap, IActiveView).Refresh()
        Return True
    End Function

End Module
End Namespace
