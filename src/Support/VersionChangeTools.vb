' Switches ArcMap layers from one geodatabase version to another, given either a version name or a
' target workspace. ET_ChangeVersionByName checks its inputs, looks up the named version and hands
' it to ET_ChangeVersion. ET_ChangeVersion clears the selection and may fire a whole-map version
' change. It then swaps layer data through ET_ChangeLayerVersion or ET_ChangeLayersVersionMulti,
' which pass join tables to ET_ChangeRelQueryTable and record every old-to-new table pair in one
' shared EnumTableVersionChanges object. ET_FireChangeDataset then replays those pairs as change
' events, after which the collection is emptied and the view redrawn.
Namespace Support
    Module VersionChangeTools
        ''' <summary>
        ''' 2009-03-09
        ''' </summary>
        ''' <param name="pMxDoc"></param>
        ''' <param name="pWorkspace"></param>
        ''' <param name="sVersionName"></param>
        Public Sub ET_ChangeVersionByName(ByVal pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal sVersionName As String, ByVal pLayer As ESRI.ArcGIS.Carto.ILayer)
            Try
                ' A missing document or workspace, or an empty version name, ends the call with a
                ' message before any lookup is tried.
                If pMxDoc Is Nothing Or pWorkspace Is Nothing Or Len(sVersionName) = 0 Then
                    MsgBox(ResourceStrings.GetString(27387))
                    Exit Sub
                End If


                ' Workspaces that do not implement IVersionedWorkspace cannot look up versions, so
                ' the call ends here with a message.
                If TypeOf pWorkspace Is ESRI.ArcGIS.Geodatabase.IVersionedWorkspace = False Then
                    MsgBox(ResourceStrings.GetString(27474))
                    Exit Sub    '2009-12-18
                End If

                Dim pVersionWorkspace As ESRI.ArcGIS.Geodatabase.IVersionedWorkspace
                Dim pVersion As ESRI.ArcGIS.Geodatabase.IVersion
                pVersionWorkspace = pWorkspace
                pVersion = pVersionWorkspace.FindVersion(sVersionName)

                ' When no version is found, the call ends with a message that has the requested
                ' name appended.
                If pVersion Is Nothing Then
                    MsgBox(ResourceStrings.GetString(27575) & sVersionName)
                    Exit Sub
                End If

                Dim pNewWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
                ' The IVersion object is itself a workspace, so it is passed on as the new feature
                ' workspace. pWorkspace stays as the old one whose layers are to be swapped.
                pNewWorkspace = pVersion
                '替换版本的操作
                ET_ChangeVersion(pMxDoc, pWorkspace, pNewWorkspace, pLayer)

            Catch ex As Exception
                ' Any failure is reported with Err.Description appended and is not rethrown.
                Dim a_MsgBoxResult As MsgBoxResult = MsgBox(ResourceStrings.GetString(27626) & Err.Description)
            End Try
        End Sub

        ''' <summary>
        ''' Changes a feature workspace to the version specified        2005-09-23
        ''' </summary>
        ''' <param name="pMxDoc">IMxDocument</param>
        ''' <param name="pWorkspace">IWorkspace</param>
        ''' <param name="pNewWorkspace">IWorkspace</param>
        Public Sub ET_ChangeVersion(ByVal pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal pNewWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal pLayer As ESRI.ArcGIS.Carto.ILayer)

            Dim pVersion As ESRI.ArcGIS.Geodatabase.IVersion
            Dim pEnumTableVersionChanges As ESRI.ArcGIS.Geodatabase.ICollectionTableVersionChanges
            Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
            Try

                ' When the current workspace is a geodatabase of an older release, the user only
                ' sees a notice. The switch still goes on and the answer is not used.
                If ETFun_JudgeGeoDatabaseVersion(pWorkspace) Then
                    Dim wResualt As MsgBoxResult = MsgBox(ResourceStrings.GetString(27675))
                End If

                ' One object serves two roles. The layer helpers add old/new pairs to it as a
                ' collection, and ET_FireChangeDataset reads it as an enumerator. It starts empty
                ' for each call.
                pEnumTableVersionChanges = New ESRI.ArcGIS.Geodatabase.EnumTableVersionChanges

                pVersion = pNewWorkspace
                ' Refreshing makes the target version reflect its latest saved state before any
                ' table is opened from it.
                pVersion.RefreshVersion()

                '显示等待的光标 
                pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
                pMouseCursor.SetCursor(2)

                Dim pMap As ESRI.ArcGIS.Carto.IMap
                pMap = pMxDoc.FocusMap
                ' The selection is cleared because the selected features belong to tables that are
                ' about to be replaced.
                pMap.ClearSelection()

                'Fire the event to notify the map(s) ，确保版本被改变
                Dim pMapAdmin2 As ESRI.ArcGIS.Carto.IMapAdmin2
                pMapAdmin2 = pMap
                If pLayer Is Nothing Then
                    pMapAdmin2.FireChangeVersion(pWorkspace, pVersion)
                End If

                ' The version-change event above fires for the whole map only when no layer is
                ' given; with a layer given only that layer's data is swapped.
                If Not pLayer Is Nothing Then
                    ET_ChangeLayerVersion(pMap, pWorkspace, pNewWorkspace, pEnumTableVersionChanges, pLayer)
                Else
                    ET_ChangeLayersVersionMulti(pMap, pWorkspace, pNewWorkspace, pEnumTableVersionChanges)
                End If

                '有一个改变的数据库
                ET_FireChangeDataset(pMapAdmin2, pEnumTableVersionChanges)

                ' Emptying the collection after the events have fired releases its references to
                ' the old and new tables.
                pEnumTableVersionChanges.RemoveAll()

                Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
                pActiveView = pMap
                ' Redrawing the view and updating the contents make the display and table of
                ' contents reflect the swapped data.
                pActiveView.Refresh()
                pMxDoc.UpdateContents()

            Catch ex As Exception
                ' Steps that were done before a failure are not undone. For example, layers that
                ' were already swapped keep the new version.
                Dim wResualt As MsgBoxResult = MsgBox(ResourceStrings.GetString(27792) & Err.Description)
            End Try
        End Sub

        ''' <summary>
        ''' 更改地图所有图层的版本                           2005-09-23
        ''' </summary>
        ''' <param name="pMap">IMap</param>
        ''' <param name="pOldWorkspace">IFeatureWorkspace</param>
        ''' <param name="pNewWorkspace">IFeatureWorkspace</param>
        ''' <param name="pCollectionTableVersionChanges">ICollectionTableVersionChanges</param>
        Public Sub ET_ChangeLayersVersionMulti(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal pOldWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal pNewWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal pCollectionTableVersionChanges As ESRI.ArcGIS.Geodatabase.ICollectionTableVersionChanges)

            Try
                Dim pMapAdmin As ESRI.ArcGIS.Carto.IMapAdmin2
                pMapAdmin = pMap

                Dim pEnumLayers As ESRI.ArcGIS.Carto.IEnumLayer
                ' Passing Nothing as the type filter and True for recursion walks every layer,
                ' including layers nested in group layers.
                pEnumLayers = pMap.Layers(Nothing, True)

                If pEnumLayers Is Nothing Then Exit Sub

                Dim pLayer As ESRI.ArcGIS.Carto.ILayer
                pLayer = pEnumLayers.Next
                Do While Not pLayer Is Nothing
                    ''DisplayTable wants to be handled like a table , not a layer 
                    If TypeOf pLayer Is ESRI.ArcGIS.Carto.IDisplayTable Then
                        '处理显示表格
                        Dim pDisplayTable As ESRI.ArcGIS.Carto.IDisplayTable
                        pDisplayTable = pLayer
                        Dim pDistabeDataset As ESRI.ArcGIS.Geodatabase.IDataset
                        ' For a joined layer the display table is a RelQueryTable, which
                        ' ET_ChangeRelQueryTable switches. For any other dataset that call does
                        ' nothing.
                        pDistabeDataset = pDisplayTable.DisplayTable
                        '处理这种情况
                        ET_ChangeRelQueryTable(pDistabeDataset, pOldWorkspace, pNewWorkspace, pCollectionTableVersionChanges)

                    End If

                    ' A layer can be both a display table and a feature layer, so both branches
                    ' may run for the same layer.
                    If TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                        Dim pGeoFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
                        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
                        pGeoFeatureLayer = pLayer
                        pDataset = pGeoFeatureLayer.FeatureClass

                        If Not pDataset Is Nothing Then
                            '2009-03-09
                            '处理联接表的版本变化
                            ET_ChangeRelQueryTable(pDataset, pOldWorkspace, pNewWorkspace, pCollectionTableVersionChanges)

                            ' Only layers whose data lives in the very same workspace object as
                            ' the old one are swapped. Layers from other databases or versions are
                            ' left as they are.
                            If pDataset.Workspace Is pOldWorkspace Then
                                Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
                                ' The table is reopened under the same dataset name in the new
                                ' version. The result is assigned to an IFeatureClass variable, so
                                ' a feature class is expected.
                                pFeatureClass = pNewWorkspace.OpenTable(pDataset.Name)

                                ' If opening gives Nothing, the layer keeps its old class and no
                                ' pair is recorded for it.
                                If Not pFeatureClass Is Nothing Then
                                    pGeoFeatureLayer.FeatureClass = pFeatureClass

                                    'Add a reference in the collection 
                                    pCollectionTableVersionChanges.Add(pDataset, pFeatureClass)

                                End If
                            End If

                        End If

                    End If

                    pLayer = pEnumLayers.Next
                Loop
            Catch ex As Exception
                ' An exception stops the loop. Layers after the failing one keep their old
                ' version, while earlier ones stay swapped.
                MsgBox(ResourceStrings.GetString(27829) & Err.Description)
            End Try

        End Sub


        ''' <summary>
        ''' 触发改变事件
        ''' </summary>
        ''' <param name="pMapAdmin2">IMapAdmin2</param>
        ''' <param name="pEnumTableVersionChanges">IEnumTableVersionChanges</param>
        Public Sub ET_FireChangeDataset(ByVal pMapAdmin2 As ESRI.ArcGIS.Carto.IMapAdmin2, ByVal pEnumTableVersionChanges As ESRI.ArcGIS.Geodatabase.IEnumTableVersionChanges)
            Dim pMapAdmin As ESRI.ArcGIS.Carto.IMapAdmin2
            pMapAdmin = pMapAdmin2
            Dim pOldTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing
            Dim pNewTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing

            ' Any error ends the replay silently, and the pairs that were not yet read are never
            ' announced.
            Try
                pEnumTableVersionChanges.Reset()
                ' Next fills both tables by reference. The loop ends when either one comes back
                ' Nothing, which also covers an empty collection.
                pEnumTableVersionChanges.Next(pOldTable, pNewTable)

                Do While Not pOldTable Is Nothing And Not pNewTable Is Nothing
                    ' Feature classes and plain tables get different notifications. A join
                    ' recorded against itself goes to FireChangeTable unless it is a feature
                    ' class.
                    If TypeOf pOldTable Is ESRI.ArcGIS.Geodatabase.IFeatureClass Then
                        'Firechanged featureclass
                        pMapAdmin.FireChangeFeatureClass(pOldTable, pNewTable)
                    Else
                        pMapAdmin.FireChangeTable(pOldTable, pNewTable)
                    End If

                    pEnumTableVersionChanges.Next(pOldTable, pNewTable)
                Loop
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        '''关系表查询版本变换                                         2009-03-09
        ''' </summary>
        ''' <param name="pDataset">IDataset</param>
        ''' <param name="pOldWorkspace">IFeatureWorkspace</param>
        ''' <param name="pNewWorkspace">IFeatureWorkspace</param>
        ''' <param name="pCollectionTableVersionChanges">ICollectionTableVersionChanges</param>
        Public Sub ET_ChangeRelQueryTable(ByVal pDataset As ESRI.ArcGIS.Geodatabase.IDataset, ByVal pOldWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal pNewWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal pCollectionTableVersionChanges As ESRI.ArcGIS.Geodatabase.ICollectionTableVersionChanges)
            ' Errors are swallowed so that a join that cannot be switched does not stop the
            ' layer's own feature class from being swapped.
            Try
                ' Only joined tables implement IRelQueryTableManage. Any other dataset passes
                ' through untouched.
                If TypeOf pDataset Is ESRI.ArcGIS.Geodatabase.IRelQueryTableManage Then
                    Dim pRelQueryTable As ESRI.ArcGIS.Geodatabase.IRelQueryTableManage
                    pRelQueryTable = pDataset
                    ' VersionChanged rebinds the join's source tables from the old workspace to
                    ' the new one, and the shared collection is passed in so it can receive their
                    ' changes.
                    pRelQueryTable.VersionChanged(pOldWorkspace, pNewWorkspace, pCollectionTableVersionChanges)
                    ' The join itself is recorded against itself, so a change event still fires
                    ' for it even though the object is not replaced.
                    pCollectionTableVersionChanges.Add(pDataset, pDataset)
                End If
            Catch ex As Exception
                '2009-12-21
            End Try
        End Sub

        ''' <summary>
        ''' 更该按照图层的版本                                         2009-03-09
        ''' </summary>
        ''' <param name="pMap">IMap</param>
        ''' <param name="pOldWorkspace">IFeatureWorkspace</param>
        ''' <param name="pNewWorkspace">IFeatureWorkspace</param>
        ''' <param name="pCollectionTableVersionChanges">ICollectionTableVersionChanges</param>
        ''' <param name="pLayer">ILayer</param>
        Public Sub ET_ChangeLayerVersion(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal pOldWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal pNewWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal pCollectionTableVersionChanges As ESRI.ArcGIS.Geodatabase.ICollectionTableVersionChanges, ByVal pLayer As ESRI.ArcGIS.Carto.ILayer)

            ' The same per-layer steps as in ET_ChangeLayersVersionMulti are applied to the given
            ' layer only, so pairs are recorded just for its tables.
            Try
                Dim pMapAdmin As ESRI.ArcGIS.Carto.IMapAdmin2
                pMapAdmin = pMap
                ''DisplayTable wants to be handled like a table , not a layer 
                If TypeOf pLayer Is ESRI.ArcGIS.Carto.IDisplayTable Then
                    '处理显示表格
                    Dim pDisplayTable As ESRI.ArcGIS.Carto.IDisplayTable
                    pDisplayTable = pLayer
                    Dim pDistabeDataset As ESRI.ArcGIS.Geodatabase.IDataset
                    pDistabeDataset = pDisplayTable.DisplayTable
                    '处理这种情况
                    ET_ChangeRelQueryTable(pDistabeDataset, pOldWorkspace, pNewWorkspace, pCollectionTableVersionChanges)

                End If

                If TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                    Dim pGeoFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
                    Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
                    pGeoFeatureLayer = pLayer
                    pDataset = pGeoFeatureLayer.FeatureClass

                    If Not pDataset Is Nothing Then

                        ET_ChangeRelQueryTable(pDataset, pOldWorkspace, pNewWorkspace, pCollectionTableVersionChanges)

                        ' The same identity test applies here. A layer from another workspace is
                        ' left unchanged and nothing is recorded for it.
                        If pDataset.Workspace Is pOldWorkspace Then
                            '2009-03-09
                            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
                            pFeatureClass = pNewWorkspace.OpenTable(pDataset.Name)
                            If Not pFeatureClass Is Nothing Then

                                pGeoFeatureLayer.FeatureClass = pFeatureClass

                                'Add a reference in the collection 
                                pCollectionTableVersionChanges.Add(pDataset, pFeatureClass)

                            End If

                        End If

                    End If
                End If

            Catch ex As Exception
                ' A failure leaves anything that was already switched, such as a join, in its new
                ' state.
                MsgBox(ResourceStrings.GetString(27888) & Err.Description)
            End Try
        End Sub

        ''' <summary>
        ''' True when the workspace is a geodatabase of an earlier release than the software's.
        ''' </summary>
        Private Function ETFun_JudgeGeoDatabaseVersion(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace) As Boolean
            ' TryCast gives Nothing for workspaces without release information, and the function
            ' then returns False.
            Dim pRelease As ESRI.ArcGIS.Geodatabase.IGeodatabaseRelease = TryCast(pWorkspace, ESRI.ArcGIS.Geodatabase.IGeodatabaseRelease)
            ' CurrentRelease is True when the geodatabase matches the software's release, so its
            ' negation flags an older geodatabase.
            Return Not pRelease Is Nothing AndAlso Not pRelease.CurrentRelease
        End Function
    End Module
End Namespace
