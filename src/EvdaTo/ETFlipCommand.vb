' Provides an ArcMap button that flips the features currently selected in the editor's current
' layer in a single editor operation. OnCreate stores the application and subscribes to the active
' editor's start and stop events, whose handlers set m_flipEnabled, which Enabled returns. OnClick
' fetches the selected features, passes them to GenFunRunner.ET_Flip, redraws the whole extent of
' the feature class and refreshes the layer's table; an exception aborts the operation if it was
' open.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.Editor

Namespace EvdaTo
<ProgId("RenveTia10.ETFlipCommand")> _
<ComClass("46a8644b-f16e-4516-b90d-2b273c388016", "2708a210-4e3f-466d-9256-3dc6b5141ba1", "5cc2e418-6bd3-468a-a555-4655caf305ef")> _
Public NotInheritable Class ETFlipCommand

    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Must match the GUIDs in the ComClass attribute above; registration keys the ArcMap category
    ''' entry on the type's GUID.
    ''' </summary>
    Public Const ClassId As String = "46a8644b-f16e-4516-b90d-2b273c388016"
    Public Const InterfaceId As String = "2708a210-4e3f-466d-9256-3dc6b5141ba1"
    Public Const EventsId As String = "5cc2e418-6bd3-468a-a555-4655caf305ef"

    <ComVisible(False), ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

    ''' <summary>
    ''' Same scheme as the tool: resource string 1 formatted with the GUID and registered in
    ''' ArcMap's MxCommands category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        MyBase.m_category = Support.ResourceStrings.GetString(71)   ' localizable text
        ' Message and tooltip share resource 13899; category 71 is also the message box title in
        ' OnCreate.
        MyBase.m_caption = Support.ResourceStrings.GetString(13872)   ' localizable text
        MyBase.m_message = Support.ResourceStrings.GetString(13899)
        MyBase.m_toolTip = Support.ResourceStrings.GetString(13899)    ' localizable text
        MyBase.m_name = Support.ResourceStrings.GetString(13946) ' localizable text
        Try
            MyBase.m_helpID = 1007
        Catch
        End Try

        MyBase.m_helpFile = Support.MapSession.HelpFilePath
        m_checked = False
    End Sub

    ''' <summary>
    ''' Start of editing enables the button only if IsCommandRegistered reports the command named by
    ''' resource 3078; an error disables it.
    ''' </summary>
    Private Sub Interroga_Def_Flip() Handles m_pEditorEvents.OnStartEditing
        Try
            m_flipEnabled = Support.GeoHelper.IsCommandRegistered(Support.ResourceStrings.GetString(3078))
        Catch
            m_flipEnabled = False
            Dim answer As MsgBoxResult = MsgBox(Support.ResourceStrings.GetString(339) & _
            Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & _
            Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(4546))
        End Try
    End Sub

    ''' <summary>
    ''' Stop of editing repeats the check rather than forcing False; on error the flag keeps its
    ''' previous value.
    ''' </summary>
    Private Sub Disabilita_Def_Flip() Handles m_pEditorEvents.OnStopEditing
        Try
            m_flipEnabled = Support.GeoHelper.IsCommandRegistered(Support.ResourceStrings.GetString(3078))
        Catch
            Dim answer As MsgBoxResult = MsgBox(Support.ResourceStrings.GetString(339) & _
            Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & _
            Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(4629))
        End Try
    End Sub

    Private m_editor As ESRI.ArcGIS.Editor.IEditor

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    Support.MapSession.MxApplication = CType(hook, IMxApplication)
                    ' Kept for OnClick, which uses it for the edit layers, the display and the
                    ' operation calls.
                    m_editor = Support.EditorAccess.GetActiveEditor()
                    ' Assigning the WithEvents field attaches the two handlers above. On a first
                    ' call m_flipEnabled still holds its default False, since no handler could run
                    ' earlier; Enabled reads the field directly, so later editing events still
                    ' update the button.
                    m_pEditorEvents = CType(m_editor, ESRI.ArcGIS.Editor.Editor)
                    m_enabled = m_flipEnabled
                Else : m_enabled = False
                End If

            Else
                Exit Sub
            End If

        Catch ex As System.Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, Support.ResourceStrings.GetString(71))
        End Try

    End Sub

    Private m_flipEnabled As Boolean
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_flipEnabled
        End Get
    End Property

    Public Overrides Sub OnClick()
        Dim bSuccessfullyFlipped As Boolean
        Dim bOperationStarted As Boolean
        Dim CheckMisure As Integer
        Dim pEditLayers As ESRI.ArcGIS.Editor.IEditLayers = Nothing
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope = Nothing
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFeatLayer As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset = Nothing
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor = Nothing
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing

        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pApp As ESRI.ArcGIS.Framework.IApplication
        Dim pSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference

        Try
            ' Creates the shared flip engine on first use.
            If Support.MapSession.GenFunRunner Is Nothing Then Support.MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass

            pApp = Support.MapSession.MxApplication
            pMxDoc = CType(pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            pMap = pMxDoc.FocusMap
            pEnv = pMxDoc.ActiveView.Extent
            pEditLayers = CType(m_editor, ESRI.ArcGIS.Editor.IEditLayers)
            pFeatLayer = pEditLayers.CurrentLayer
            pFC = pFeatLayer.FeatureClass
            pGeoDataset = pFC
            pSpatialReference = pGeoDataset.SpatialReference

            ' Features come from the layer's current selection, not from the map extent, and
            ' CheckMisure is handed on to ET_Flip. A Nothing cursor ends the click with a message
            ' before any operation opens; the Finally still releases objects.
            pFeatCursor = Support.GeoHelper.GetSelectedFeatures(CheckMisure, pSpatialReference, pFeatLayer, Support.ResourceStrings.GetString(287))

            If pFeatCursor Is Nothing Then
                MsgBox(Support.ResourceStrings.GetString(13671))
                Exit Sub
            End If

            ' Built before StartOperation, so a failure here needs no abort.
            pInvalidArea = New ESRI.ArcGIS.Carto.InvalidArea
            pInvalidArea.Display = m_editor.Display

            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)

            ' bOperationStarted lets the Catch abort only an open operation, rolling back partial
            ' flips before the error is shown.
            m_editor.StartOperation()
            bOperationStarted = True

            bSuccessfullyFlipped = Support.MapSession.GenFunRunner.ET_Flip(pFeatCursor, CheckMisure, pInvalidArea, CType(Support.MapSession.MxApplication, ESRI.ArcGIS.Framework.AppRef))

            ' Adding the feature class's full extent makes the redraw cover all of the layer's
            ' data wherever the flipped features lie.
            pInvalidArea.Add(pGeoDataset.Extent)
            pInvalidArea.Invalidate(CShort(ESRI.ArcGIS.Display.esriScreenCache.esriAllScreenCaches))

            ' Commits the flip as one undoable edit named by resource 13766, then refreshes the
            ' layer's attribute table.
            m_editor.StopOperation(Support.ResourceStrings.GetString(13766))
            bOperationStarted = False

            Support.TableRefresher.ET_RefreshTable(pFeatLayer)

        Catch ex As System.Exception
            If bOperationStarted Then m_editor.AbortOperation()
            Dim answer As MsgBoxResult = MsgBox(Support.ResourceStrings.GetString(339) & _
             Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & _
             Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(13799))

        Finally
            ' Only the document, map and cursor go through ETReleaseObject; the other locals are
            ' just cleared.
            Support.MapHelpers.ETReleaseObject(pMxDoc)
            Support.MapHelpers.ETReleaseObject(pMap)
            Support.MapHelpers.ETReleaseObject(pFeatCursor)

            pInvalidArea = Nothing

            pMouseCursor = Nothing
            pFeatLayer = Nothing

            pFC = Nothing
            pGeoDataset = Nothing

            pEnv = Nothing

        End Try

    End Sub

End Class
End Namespace
