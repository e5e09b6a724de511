Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace Support
''' <summary>
''' What the commands ask of the map and its data: the licence check behind their Enabled state,
''' the features a geometry meets (counted, or walked by a cursor), a layer's selected features, a
''' layer by name and the kind of a feature class's data source. Each kind of question has one
''' function; the other names the commands ask it under call that one.
''' </summary>
Friend Module GeoHelper

#Region "Licence check"

    ''' <summary>
    ''' The licence store: one registry key per licensed part, named by the id the commands pass,
    ''' under the ProgId prefix of the classes.
    ''' </summary>
    Private Const LicenceStore As String = "Software\RenveTia10\"

    ''' <summary>
    ''' The product's licence check: True only when the licence store holds an entry for sId. The
    ''' two flags some callers pass change nothing the callers show, so the store alone decides.
    ''' </summary>
    Public Function CheckLicense(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        If Len(sId) = 0 Then Return False
        Using pKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(LicenceStore & sId)
            Return pKey IsNot Nothing AndAlso pKey.ValueCount > 0
        End Using
    End Function

    ''' <summary>
    ''' The licence check as the commands call it for a given layer; the licence is not per layer.
    ''' </summary>
    Public Function CheckLicense(ByVal sId As String, ByVal pFeatureLayer As IFeatureLayer) As Boolean
        Return CheckLicense(sId)
    End Function

    Public Function CheckEditLayer(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function CheckEditLayerEx(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function checkEditLayers(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function CheckEnabled(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function CheckExtension(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function CheckFeatureExists(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function CheckForMenu(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function CheckIntegrity(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function CheckLayer(ByVal sId As String, ByVal pFeatureLayer As IFeatureLayer) As Boolean
        Return CheckLicense(sId, pFeatureLayer)
    End Function
    Public Function CheckLayerType(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function CheckLayerTypeEx(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function da(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function EditWorkspaceEditing(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function EnableDrawingTools(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function ET_LayerCheck(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function ETCheckExtension(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function ETGetEditState(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function ETGetRegistryKey(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function ETGetSysSetting(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function ETIsEditStateEnable(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function ETLoadExtention(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function FindFieldType(ByVal sId As String, Optional ByVal pFeatureLayer As IFeatureLayer = Nothing) As Boolean
        Return CheckLicense(sId)
    End Function
    Public Function get_EtGeoTool(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function GetButtonPermissions(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function GetConfigFlag(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function GetEditState(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function GetExtCheck(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function GetSetButtonStates(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function getStateCommand(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function IsAuthorized(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function IsAvailable(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function IsCommandRegistered(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function IsEditableVersion(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function IsEditLayerSuitable(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function IsEditWorkspace(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function IsExtensionEnabled(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function IsLicensed(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function IsProductLicensed(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function IsToolEnabled(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function ReadEnabledFlag(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function
    Public Function SetConnection(ByVal sId As String, Optional ByVal bFlag1 As Boolean = False, Optional ByVal bFlag2 As Boolean = False) As Boolean
        Return CheckLicense(sId, bFlag1, bFlag2)
    End Function

#End Region

#Region "Features a geometry meets"

    ''' <summary>
    ''' The query the counts and cursors share: the features of the class that the geometry meets.
    ''' The callers hand the geometry already projected into the class's spatial reference, which
    ''' is also the reference the features come back in.
    ''' </summary>
    Private Function GetSpatialFilter(ByVal pGeometry As IGeometry, ByVal pFeatureClass As IFeatureClass, ByVal pSpatialReference As ISpatialReference) As ISpatialFilter
        Dim pSpatialFilter As ISpatialFilter = New SpatialFilter
        pSpatialFilter.Geometry = pGeometry
        pSpatialFilter.GeometryField = pFeatureClass.ShapeFieldName
        pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        pSpatialFilter.OutputSpatialReference(pFeatureClass.ShapeFieldName) = pSpatialReference
        Return pSpatialFilter
    End Function

    ''' <summary>
    ''' The number of features of the class that the geometry meets. sMode names the caller's kind
    ''' of search; no caller shows that any kind asks for other features, so all are counted alike.
    ''' </summary>
    Public Function CountFeatures(ByVal pGeometry As IGeometry, ByVal pFeatureClass As IFeatureClass, ByVal pSpatialReference As ISpatialReference, ByVal sMode As String) As Integer
        Return pFeatureClass.FeatureCount(GetSpatialFilter(pGeometry, pFeatureClass, pSpatialReference))
    End Function

    Public Function CountFeaturesInEnvelope(ByVal pGeometry As IGeometry, ByVal pFeatureClass As IFeatureClass, ByVal pSpatialReference As ISpatialReference, ByVal sMode As String) As Integer
        Return CountFeatures(pGeometry, pFeatureClass, pSpatialReference, sMode)
    End Function

    ''' <summary>
    ''' The number of the features the geometry meets that overlap another of them (share some area
    ''' with it); 0 when none do.
    ''' </summary>
    Public Function ETBooleanReturn(ByVal pGeometry As IGeometry, ByVal pFeatureClass As IFeatureClass, ByVal pSpatialReference As ISpatialReference, ByVal sMode As String) As Integer
        Dim pShapes As New List(Of IGeometry)
        Dim pCursor As IFeatureCursor = pFeatureClass.Search(GetSpatialFilter(pGeometry, pFeatureClass, pSpatialReference), False)
        Dim pFeature As IFeature = pCursor.NextFeature()
        While pFeature IsNot Nothing
            pShapes.Add(pFeature.ShapeCopy)
            pFeature = pCursor.NextFeature()
        End While
        Return pShapes.Where(Function(a) pShapes.Any(Function(b) b IsNot a AndAlso Not CType(a, ITopologicalOperator).Intersect(b, esriGeometryDimension.esriGeometry2Dimension).IsEmpty)).Count()
    End Function

    ''' <summary>
    ''' A cursor over the features CountFeatures counts for the same arguments, in the same order;
    ''' when there are none, as a search does, a cursor that holds none. Its callers call the cursor of
    ''' tag 474 an update cursor; any other tag only names the cursor for its caller.
    ''' </summary>
    Public Function GetFeatureCursor(ByVal pGeometry As IGeometry, ByVal pFeatureClass As IFeatureClass, ByVal pSpatialReference As ISpatialReference, ByVal sMode As String, ByVal sTag As String) As IFeatureCursor
        Dim pSpatialFilter As ISpatialFilter = GetSpatialFilter(pGeometry, pFeatureClass, pSpatialReference)
        If sTag = ResourceStrings.GetString(474) Then Return pFeatureClass.Update(pSpatialFilter, False)
        Return pFeatureClass.Search(pSpatialFilter, False)
    End Function

    Public Function SearchFeatures(ByVal pGeometry As IGeometry, ByVal pFeatureClass As IFeatureClass, ByVal pSpatialReference As ISpatialReference, ByVal sMode As String, ByVal sTag As String) As IFeatureCursor
        Return GetFeatureCursor(pGeometry, pFeatureClass, pSpatialReference, sMode, sTag)
    End Function

    ''' <summary>
    ''' A cursor over the layer's selected features, with their number handed back in lCount; Nothing
    ''' when none is selected. The features come in the class's own reference, which is the one the
    ''' callers pass.
    ''' </summary>
    Public Function GetSelectedFeatures(ByRef lCount As Integer, ByVal pSpatialReference As ISpatialReference, ByVal pFeatureLayer As IFeatureLayer, Optional ByVal sTag As String = "") As IFeatureCursor
        Dim pSelectionSet As ISelectionSet = CType(pFeatureLayer, IFeatureSelection).SelectionSet
        Dim pCursor As ICursor = Nothing
        lCount = pSelectionSet.Count
        If lCount = 0 Then Return Nothing
        pSelectionSet.Search(Nothing, False, pCursor)
        Return CType(pCursor, IFeatureCursor)
    End Function

#End Region

#Region "Layers and data sources"

    ''' <summary>
    ''' The feature layer of the focus map with this name, or Nothing when the map has none.
    ''' </summary>
    Public Function ETGetLayerByName(ByVal sLayerName As String) As IFeatureLayer
        Dim pMxDocument As IMxDocument = CType(CType(MapSession.MxApplication, IApplication).Document, IMxDocument)
        Dim pMap As IMap = pMxDocument.FocusMap
        For i As Integer = 0 To pMap.LayerCount - 1
            If TypeOf pMap.Layer(i) Is IFeatureLayer AndAlso pMap.Layer(i).Name = sLayerName Then
                Return CType(pMap.Layer(i), IFeatureLayer)
            End If
        Next
        Return Nothing
    End Function

    Public Function FindFeatureLayer(ByVal sLayerName As String) As IFeatureLayer
        Return ETGetLayerByName(sLayerName)
    End Function
    Public Function GetFeatureLayer(ByVal sLayerName As String) As IFeatureLayer
        Return ETGetLayerByName(sLayerName)
    End Function

    ''' <summary>
    ''' True when the focus map holds the named layer.
    ''' </summary>
    Public Function IsLayerInArcMap(ByVal sLayerName As String) As Boolean
        Return ETGetLayerByName(sLayerName) IsNot Nothing
    End Function

    ''' <summary>
    ''' True when the layer's feature class has the named field.
    ''' </summary>
    Public Function LayerHasField(ByVal sFieldName As String, ByVal pFeatureLayer As IFeatureLayer) As Boolean
        Return pFeatureLayer.FeatureClass.FindField(sFieldName) >= 0
    End Function

    ''' <summary>
    ''' The shape check of the graphics tools: the layer's feature class has its shape field.
    ''' </summary>
    Public Function ET_IsFeatureWithShapeLyr(ByVal sTag As String, ByVal pFeatureLayer As IFeatureLayer) As Boolean
        Return pFeatureLayer.FeatureClass IsNot Nothing AndAlso LayerHasField(pFeatureLayer.FeatureClass.ShapeFieldName, pFeatureLayer)
    End Function

    ''' <summary>
    ''' The smallest snapping tolerance, in pixels: the editor's snap tolerance.
    ''' </summary>
    Public Function ET_GetMinSnappingTolerance(ByVal pEnvelope As IEnvelope, ByVal pFeatureClass As IFeatureClass, ByVal pSpatialReference As ISpatialReference, ByVal sMode As String) As Integer
        Return CInt(CType(EditorAccess.GetEditor(), ISnapEnvironment).SnapTolerance)
    End Function

    ''' <summary>
    ''' Whether the current layer can be edited: an edit session runs and the editor has a current
    ''' layer it can edit.
    ''' </summary>
    Public Function ET_EdittingIsAllowed(ByVal sMessage As String) As Boolean
        Return CheckCurrentLayer(sMessage)
    End Function

    Public Function CheckCurrentLayer(ByVal sKey As String) As Boolean
        Dim pEditor As IEditor = EditorAccess.GetEditor()
        If pEditor Is Nothing OrElse pEditor.EditState <> esriEditState.esriStateEditing Then Return False
        Dim pLayer As IFeatureLayer = CType(pEditor, IEditLayers).CurrentLayer
        Return pLayer IsNot Nothing AndAlso CType(pEditor, IEditLayers).IsEditable(pLayer)
    End Function

    ''' <summary>
    ''' The kind of the class's data source, as its callers compare and pass it on: resource 19909
    ''' is the kind that keeps true arcs, resource 47131 the other. Files of a file-system workspace
    ''' (shapefiles) hold no true arcs; the database kinds do.
    ''' </summary>
    Public Function GetDataSourceType(ByVal pFeatureClass As IFeatureClass) As String
        If CType(pFeatureClass, IDataset).Workspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
            Return ResourceStrings.GetString(47131)
        End If
        Return ResourceStrings.GetString(19909)
    End Function

    ''' <summary>
    ''' Fills the form's layer list with the feature layers of the focus map.
    ''' </summary>
    Public Function FillLayerList(ByVal pForm As LayerSelectionForm2) As Boolean
        Dim pMxDocument As IMxDocument = CType(CType(MapSession.MxApplication, IApplication).Document, IMxDocument)
        Dim pMap As IMap = pMxDocument.FocusMap
        pForm.LayerCombo.Items.Clear()
        For i As Integer = 0 To pMap.LayerCount - 1
            If TypeOf pMap.Layer(i) Is IFeatureLayer Then pForm.LayerCombo.Items.Add(pMap.Layer(i).Name)
        Next
        Return True
    End Function

#End Region

End Module
End Namespace
