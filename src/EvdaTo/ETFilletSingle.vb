Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports Support

Namespace EvdaTo
<ComClass(ETFilletSingle.ClassId, ETFilletSingle.InterfaceId, ETFilletSingle.EventsId), ProgId("RenveTia10.ETFilletSingle")> Public NotInheritable Class ETFilletSingle
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool
#Region "Class Factory Wiring - DO NOT EDIT THIS CODE!"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim key As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(key)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim key As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(key)
    End Sub

#End Region
    Public Const ClassId As String = "caf46c21-81ae-4b1d-af46-fc3ce2c5e14c"
    Public Const InterfaceId As String = "d0adccb3-0f8a-40df-975e-ca1a7332f725"
    Public Const EventsId As String = "062eba12-fa96-4596-8823-7f8aaaef50f9"
    Dim m_editor As IEditor
    Dim WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    Dim WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map

    Dim m_isEditable As Boolean

    Dim m_refreshState As String

    Dim m_activeView As IActiveView

    Dim m_displayTransformation As IDisplayTransformation

    Dim m_screenDisplay As IScreenDisplay

    Dim m_mouseX As Integer

    Dim m_mouseY As Integer

    Dim m_isActive As Boolean

    Public Sub New()
        MyBase.New()
        Me.m_category = ResourceStrings.GetString(71) 'localizable text 
        Me.m_caption = ResourceStrings.GetString(58609) ' localizable text
        Me.m_message = ResourceStrings.GetString(58642)
        Me.m_toolTip = ResourceStrings.GetString(58677) ' localizable text 
        Me.m_name = ResourceStrings.GetString(58825)
        Me.m_helpID = 1110
        Me.m_helpFile = MapSession.HelpFilePath
        Me.m_bitmap = ImageResources.fillet_single2
        Try
            Dim myStream As New System.IO.MemoryStream(ImageResources.sel_new1)
            Me.m_cursor = New System.Windows.Forms.Cursor(myStream)
        Catch ex As Exception

        End Try
    End Sub

#Region "Component Category Registration"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If hook IsNot Nothing Then

                If TypeOf (hook) Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    m_editor = EditorAccess.GetEditor()
                    m_pEditorEvents = CType(m_editor, ESRI.ArcGIS.Editor.Editor)
                    If m_editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                        m_isEditable = GeoHelper.IsEditableVersion(ResourceStrings.GetString(3078))
                    End If
                    m_enabled = m_isEditable
                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Enabled = m_isEditable
        End Get
    End Property

    Private Sub UpdateEditableState() Handles m_pEditorEvents.OnStartEditing
        Try
            m_isEditable = GeoHelper.IsEditableVersion(ResourceStrings.GetString(4537))
        Catch ex As Exception
            m_isEditable = False
            Dim emt As MsgBoxResult
            emt = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), , Nothing)
        End Try
    End Sub
    Private Sub CheckEditableVersion() Handles m_pEditorEvents.OnStopEditing
        Try
            m_isEditable = GeoHelper.IsEditableVersion(ResourceStrings.GetString(4537))
        Catch ex As Exception
            Dim emt As MsgBoxResult
            emt = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), , Nothing)
        End Try
    End Sub

    Private Sub OnAfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try

            If m_refreshState = ResourceStrings.GetString(94) Then
                m_activeView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            Dim emt As MsgBoxResult
            emt = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698), , Nothing)
        End Try
    End Sub

    Public Overrides Sub OnClick()

        Dim application As ESRI.ArcGIS.Framework.IApplication
        Dim mxDocument As IMxDocument

        application = MapSession.MxApplication
        mxDocument = application.Document
        m_activeView = mxDocument.FocusMap
        m_displayTransformation = m_activeView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = mxDocument.FocusMap
        m_screenDisplay = m_activeView.ScreenDisplay
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim inputForm As NumericInputForm


        inputForm = New NumericInputForm
        Try

            Dim cursorPoint As IPoint
            Dim envelope As IEnvelope

            cursorPoint = m_displayTransformation.ToMapPoint(m_mouseX, m_mouseY)
            envelope = cursorPoint.Envelope
            envelope.Expand(1.1, 1.1, True)

            Select Case keyCode
                Case Keys.S

                    Dim sout As Double = SettingsAccessor.Settings.Fillet

                    sout = inputForm.getModalResult(ResourceStrings.GetString(58170), CStr(sout), ResourceStrings.GetString(6825), False, envelope)

                    If sout > 0 Then
                        SettingsAccessor.Settings.Fillet = sout
                        SettingsAccessor.Settings.Save()
                    End If
            End Select
        Catch ex As Exception
            Dim emt As MsgBoxResult
            emt = MsgBox(Err.Description & ResourceStrings.GetString(106), , Nothing)
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim radius As Double
        Dim featureCount As Integer
        Dim activeView As ESRI.ArcGIS.Carto.IActiveView
        Dim editLayers As ESRI.ArcGIS.Editor.IEditLayers
        Dim currentEditor As ESRI.ArcGIS.Editor.IEditor
        Dim searchEnvelope As IEnvelope
        Dim featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim featureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim featureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim geoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim layerSpatialReference As ISpatialReference
        Dim focusMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim waitCursor As ESRI.ArcGIS.Framework.IMouseCursor
        Dim mxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim areaToInvalidate As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim rubberBand As IRubberBand
        Dim addressOver As Boolean
        Dim application As ESRI.ArcGIS.Framework.IApplication
        Dim feature As IFeature
        Dim mapSpatialReference As ISpatialReference
        Dim clickPoint As IPoint
        Dim operationStarted As Boolean = False

        Try
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass

            currentEditor = EditorAccess.GetEditor()
            m_isActive = True

            application = MapSession.MxApplication
            mxDocument = application.Document

            focusMap = mxDocument.FocusMap

            mapSpatialReference = focusMap.SpatialReference
            activeView = focusMap
            editLayers = m_editor

            radius = SettingsAccessor.Settings.Fillet
            If radius <= 0 Then
                Dim emt As MsgBoxResult
                emt = MsgBox( _
                  ResourceStrings.GetString(58201), _
                  , ResourceStrings.GetString(71))
            Else
                clickPoint = activeView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

                searchEnvelope = clickPoint.Envelope
                searchEnvelope.Expand(mxDocument.SearchTolerance, mxDocument.SearchTolerance, False)
                editLayers = m_editor
                featureLayer = editLayers.CurrentLayer
                featureClass = featureLayer.FeatureClass
                geoDataset = featureClass
                layerSpatialReference = geoDataset.SpatialReference

                searchEnvelope.SpatialReference = mapSpatialReference
                searchEnvelope.Project(layerSpatialReference)

                featureCount = GeoHelper.CountFeatures(searchEnvelope, featureClass, layerSpatialReference, ResourceStrings.GetString(266))
                If featureCount <> 1 Then Beep() : Exit Sub

                clickPoint.SpatialReference = mapSpatialReference
                clickPoint.Project(layerSpatialReference)

                areaToInvalidate = New InvalidArea
                areaToInvalidate.Display = m_editor.Display

                addressOver = SettingsAccessor.Settings.AddressOver

                featureCursor = GeoHelper.GetFeatureCursor(searchEnvelope, featureClass, layerSpatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(287))

                feature = featureCursor.NextFeature

                If feature Is Nothing Then Beep() : Exit Sub

                waitCursor = New MouseCursor
                waitCursor.SetCursor(2)

                m_editor.StartOperation()
                operationStarted = True

                Dim res As Boolean = MapSession.GenFunRunner.ET_ChamferSingleRun(featureCursor, featureClass, feature, clickPoint, areaToInvalidate, radius, True, CType(MapSession.MxApplication, AppRef))

                areaToInvalidate.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))

                m_editor.StopOperation(ResourceStrings.GetString(58590))
                operationStarted = False

                TableRefresher.ET_RefreshTable(featureLayer)

            End If
        Catch ex As Exception
            If operationStarted Then m_editor.AbortOperation()
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4765), , Nothing)
        Finally
            MapHelpers.ETReleaseObject(mxDocument)
            MapHelpers.ETReleaseObject(focusMap)
            MapHelpers.ETReleaseObject(featureCursor)

            currentEditor = Nothing
            activeView = Nothing
            searchEnvelope = Nothing
            rubberBand = Nothing
            editLayers = Nothing
            featureLayer = Nothing
            featureClass = Nothing
            layerSpatialReference = Nothing
            areaToInvalidate = Nothing
            waitCursor = Nothing
            geoDataset = Nothing

        End Try

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_mouseX = X
            m_mouseY = Y

        Catch ex As Exception
            Dim emt As MsgBoxResult
            emt = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808), , Nothing)
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub
End Class
End Namespace
