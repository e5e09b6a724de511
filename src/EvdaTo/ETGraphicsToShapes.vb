' Turns graphic elements on the focus map into features of the editor's current layer.
' Availability lives in m_bAvailable, which starts False and is recomputed from GeoHelper checks
' each time an edit session starts or stops. OnClick fills LayerInfoForm through ET_PrepCombos,
' which counts graphics by kind with ET_CountGraphicsByType for all graphics and for the selected
' ones, places the form at the screen point of the view's upper-left corner and shows it modally.
' Only an OK result writes anything: ET_GraphicsToFeatures runs inside one edit operation and the
' touched areas are then redrawn.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
<ComClass(ETGraphicsToShapes.ClassId, ETGraphicsToShapes.InterfaceId, ETGraphicsToShapes.EventsId), ProgId("RenveTia10.ETGraphicsToShapes")> _
Public NotInheritable Class ETGraphicsToShapes
    Inherits BaseCommand

#Region "Class COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "e41340de-f2cb-40dd-9ca1-2707630cc787"
    Public Const InterfaceId As String = "04204025-1527-4ffb-bfd5-78cace1c56b5"
    Public Const EventsId As String = "7113d3d9-433a-41a9-899f-70aa6a4e0c77"
#End Region

    ' A creatable COM class must have a Guid attribute to assign an 
    ' explicit GUID, and it must have a ProgId attribute to give it 
    ' a program ID (ProgID).

    ' It must be registered as a component category for 
    ' it to be correctly added to the ArcGIS Tools collection.

    Private m_editor As IEditor
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Starts False, so the command stays unavailable until an edit session starts or stops and the
    ''' checks run.
    ''' </summary>
    Private m_bAvailable As Boolean

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ET_RegAsMxCmd(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ET_UnregAsMxCmd(registerType)
    End Sub

    ''' <summary>
    ''' The type's GUID is formatted through atr(1) and registered in the MxCommands category so
    ''' ArcMap lists the command; unregistration removes the same entry.
    ''' </summary>
    Private Shared Sub ET_RegAsMxCmd(ByVal r As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim sGuid As String = String.Format(ResourceStrings.atr(1), r.GUID)
        MxCommands.Register(sGuid)
    End Sub

    Private Shared Sub ET_UnregAsMxCmd(ByVal r As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim sGuid As String = String.Format(ResourceStrings.atr(1), r.GUID)
        MxCommands.Unregister(sGuid)
    End Sub

#End Region

    ''' <summary>
    ''' Caption atr(9228) is reused as the undo label of the edit operation in OnClick; help opens
    ''' topic 1054.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        m_category = ResourceStrings.atr(71)
        m_caption = ResourceStrings.atr(9228)
        m_message = ResourceStrings.atr(9275)
        m_toolTip = ResourceStrings.atr(9275)
        m_name = ResourceStrings.atr(9324)

        m_helpID = 1054
        m_helpFile = MapSession.HelpFilePath

    End Sub

    Public Overloads Overrides Sub [OnCreate](ByVal hook As Object)
        ' Devrait conserver le minimum de codes car elle est exécutée au démarrage

        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)

                    m_editor = EditorAccess.ats
                    m_pEditorEvents = m_editor
                    ' m_bAvailable is still False at this point, since no edit event has been
                    ' handled yet.
                    m_enabled = m_bAvailable
                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            Dim mSG As MsgBoxResult
            mSG = MsgBox(Err.Description, , ResourceStrings.atr(71))
        End Try

    End Sub

 
    ''' <summary>
    ''' Reads m_bAvailable directly, so the m_enabled value set in OnCreate plays no part in what
    ''' ArcMap shows.
    ''' </summary>
    Public Overrides ReadOnly Property [Enabled]() As Boolean
        Get
            Return m_bAvailable
        End Get
    End Property


    Private Sub ET_AdjustEnable() Handles m_pEditorEvents.OnStartEditing
        Try
            ' VB's Or evaluates all three calls, with no short-circuit, and the command becomes
            ' available when any of them returns True.
            m_bAvailable = GeoHelper.CheckLicense(ResourceStrings.atr(64), False, False) Or GeoHelper.da(ResourceStrings.atr(3078)) Or GeoHelper.da(ResourceStrings.atr(1146))
        Catch ex As Exception
            Dim mSG As MsgBoxResult
            ' A failed check makes the command unavailable before the error number, description
            ' and source are shown.
            m_bAvailable = False
            mSG = MsgBox(ResourceStrings.atr(339) & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4546))
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same test when editing stops; unlike ET_AdjustEnable, a failure here leaves
    ''' m_bAvailable at its previous value.
    ''' </summary>
    Private Sub ET_AdjustHide() Handles m_pEditorEvents.OnStopEditing
        Try
            m_bAvailable = GeoHelper.CheckLicense(ResourceStrings.atr(64), False, False) Or GeoHelper.da(ResourceStrings.atr(3078)) Or GeoHelper.da(ResourceStrings.atr(1146))
        Catch ex As Exception
            MsgBox(ResourceStrings.atr(339) & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4629))
        End Try
    End Sub

    Public Overrides Sub [OnClick]()

        Dim mApp As IApplication
        Dim m_doc As IMxDocument
        Dim m_pMap As IMap
        Dim m_pActiveView As IActiveView
        Dim m_pEditLayers As IEditLayers
        Dim m_pCurrentLayer As IFeatureLayer
        Dim m_pFeatureClass As IFeatureClass
        Dim m_pGeoDataset As IGeoDataset
        Dim m_pSpatialReference As ISpatialReference
        Dim m_pExtent As IEnvelope
        Dim pTitle As New LayerInfoForm
        Dim pFormAt As New RensaVex

        Dim mBool As Boolean
        Dim mOpStarted As Boolean
        Dim zLeft As Integer
        Dim zTop As Integer
        Dim pInvalidArea As IInvalidArea
        Dim pCursor As IMouseCursor
        Dim pt As IPoint

        Try

            mApp = MapSession.MxApplication
            m_doc = mApp.Document
            m_pMap = m_doc.FocusMap
            ' The focus map also serves as the active view, whose visible extent gives the corner
            ' used to place the form.
            m_pActiveView = m_doc.FocusMap
            m_pExtent = m_pActiveView.Extent

            m_pEditLayers = m_editor
            m_pCurrentLayer = m_pEditLayers.CurrentLayer
            m_pFeatureClass = m_pCurrentLayer.FeatureClass
            m_pGeoDataset = m_pFeatureClass
            m_pSpatialReference = m_pGeoDataset.SpatialReference

            ' Left1 and Left2 show the target layer's name and the map's spatial reference name;
            ' ET_PrepCombos fills the remaining labels.
            pTitle.Left1.Text = m_pCurrentLayer.Name
            pTitle.Left2.Text = (m_pMap.SpatialReference.Name)

            mBool = ET_PrepCombos(m_pFeatureClass, pTitle)
            ' A False result from ET_PrepCombos, which only its error path returns, ends the click
            ' before the form appears; Finally still runs.
            If Not mBool Then Exit Sub

            pt = m_pExtent.UpperLeft
            Dim mwnd = CInt(mApp.hWnd)
            Dim pt2 = pTitle.Handle
            ' Links the form's window to ArcMap's main window through MapSession.SetWindowLong
            ' before the form is shown.
            MapSession.SetWindowLong(pt2.ToInt32, -8, mwnd)

            ' The form is moved only when TryComputeScreenPosition succeeds; otherwise it keeps
            ' the Left and Top it already had.
            If pFormAt.TryComputeScreenPosition(pt, zLeft, zTop, 0, 0) = True Then
                pTitle.Left = zLeft
                pTitle.Top = zTop
            End If

            pTitle.ShowDialog()

            pInvalidArea = New InvalidArea
            ' Bound to the editor's display so that only the areas of the new features are redrawn
            ' afterwards.
            pInvalidArea.Display = m_editor.Display

            pCursor = New MouseCursor
            pCursor.SetCursor(2)

            ' OK turns the chosen graphics into features of the current layer, in one operation.
            If pTitle.DialogResult = System.Windows.Forms.DialogResult.OK Then
                ' mOpStarted marks the open operation so that the Catch block can abort it;
                ' StopOperation records the undo entry under the command's caption.
                m_editor.StartOperation()
                mOpStarted = True
                ET_GraphicsToFeatures(m_pCurrentLayer, pInvalidArea)
                m_editor.StopOperation(ResourceStrings.atr(9228))
                mOpStarted = False
                pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            End If

        Catch ex As Exception
            ' Aborting the open operation discards features already stored in it, so a failure
            ' partway through leaves none of them.
            If mOpStarted Then m_editor.AbortOperation()
            Dim mSG As MsgBoxResult
            mSG = MsgBox(ResourceStrings.atr(339) & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4329))
        Finally
            Dim f As Object = m_doc
            MapHelpers.ETReleaseObject(f)

            m_pMap = Nothing
            m_pEditLayers = Nothing
            m_pCurrentLayer = Nothing
            pInvalidArea = Nothing
            pCursor = Nothing
            m_pFeatureClass = Nothing
            m_pGeoDataset = Nothing
            m_pSpatialReference = Nothing
            m_pExtent = Nothing
            pTitle.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form's labels and combos and enables the controls that fit the target layer's
    ''' geometry. Legacy On Error handling sends any runtime error to ET_Error, which shows the
    ''' description and returns False.
    ''' </summary>
    Private Function ET_PrepCombos(ByVal pPermanentFC As IFeatureClass, pTitle As LayerInfoForm) As Boolean

        On Error GoTo ET_Error
        Dim pPermanentGD As IGeoDataset
        Dim pPermanentSR As ISpatialReference
        Dim m_sGeomType As String
        Dim lPgc As Long
        Dim lPlc As Long
        Dim lPntc As Long

        pPermanentGD = pPermanentFC
        pPermanentSR = pPermanentGD.SpatialReference
        ' MapHelpers.arj yields the geometry-type text that the Select Case below compares with
        ' resource strings.
        m_sGeomType = MapHelpers.arj(pPermanentFC)

        pTitle.Left3.Text = pPermanentSR.Name
        pTitle.Left4.Text = m_sGeomType

        ' The first count covers every graphic, the second only the selected ones, and each Long
        ' is converted to text for its label. For example, three polygon graphics of which one is
        ' selected show 3 in Left11 and 1 in Left21.
        ET_PrepCombos = ET_CountGraphicsByType(lPgc, lPlc, lPntc, False)
        pTitle.Left11.Text = lPgc
        pTitle.Left12.Text = lPlc
        pTitle.Left13.Text = lPntc

        ET_PrepCombos = ET_CountGraphicsByType(lPgc, lPlc, lPntc, True)
        pTitle.Left21.Text = lPgc
        pTitle.Left22.Text = lPlc
        pTitle.Left23.Text = lPntc

        pTitle.CdoPg.Items.Add(ResourceStrings.atr(571))
        pTitle.CdoPg.Items.Add(ResourceStrings.atr(3083))
        pTitle.CdoPg.Items.Add(ResourceStrings.atr(3094))
        pTitle.CdoPg.Items.Add(ResourceStrings.atr(8994))
        pTitle.CdoPg.Items.Add(ResourceStrings.atr(9005))
        pTitle.CdoPg.Text = ResourceStrings.atr(571)

        pTitle.Cdolayergeom.Items.Add(ResourceStrings.atr(571))
        pTitle.Cdolayergeom.Items.Add(ResourceStrings.atr(3083))
        pTitle.Cdolayergeom.Items.Add(ResourceStrings.atr(3094))
        pTitle.Cdolayergeom.Text = ResourceStrings.atr(3094)

        pTitle.Cdoclosepg.Items.Add(ResourceStrings.atr(9028))
        pTitle.Cdoclosepg.Items.Add(ResourceStrings.atr(8994))
        pTitle.Cdoclosepg.Items.Add(ResourceStrings.atr(9051))
        pTitle.Cdoclosepg.Items.Add(ResourceStrings.atr(9058))
        pTitle.Cdoclosepg.Items.Add(ResourceStrings.atr(9075))
        pTitle.Cdoclosepg.Text = ResourceStrings.atr(9028)

        pTitle.nodec.Items.Add(ResourceStrings.atr(9084))
        pTitle.nodec.Items.Add(ResourceStrings.atr(9113))
        pTitle.nodec.Text = ResourceStrings.atr(9113)

        ' Each of the three geometry strings enables a different set of controls; a type that
        ' matches none leaves every control in the state it already had.
        Select Case m_sGeomType
            Case ResourceStrings.atr(9138)
                pTitle.PicBox.Enabled = True
                pTitle.VertCoche.Enabled = True

                pTitle.CheckBox1.Enabled = False
                pTitle.CdoPg.Enabled = False
                pTitle.Cdoclosepg.Enabled = True
                pTitle.Cdolayergeom.Enabled = False
                pTitle.nodec.Enabled = True
            Case ResourceStrings.atr(9153)
                pTitle.PicBox.Enabled = True
                pTitle.VertCoche.Enabled = True

                pTitle.CheckBox1.Enabled = False
                pTitle.CdoPg.Enabled = True
                pTitle.Cdoclosepg.Enabled = False
                pTitle.Cdolayergeom.Enabled = True
                pTitle.nodec.Enabled = False
            Case ResourceStrings.atr(9170)
                pTitle.CheckBox1.Enabled = True

                pTitle.PicBox.Enabled = False
                pTitle.VertCoche.Enabled = False

        End Select


        ' Return here keeps the normal path from falling through into the error label.
        Return True
ET_Error:

        MsgBox(Err.Description)
        Return False

    End Function


    ''' <summary>
    ''' Adds a feature to the layer for each chosen graphic whose shape is of the layer's kind: the
    ''' selected graphics, or all of them when none is selected. The graphics are in the map's
    ''' spatial reference and the features get their shapes in the layer's.
    ''' </summary>
    Private Sub ET_GraphicsToFeatures(ByVal pLayer As IFeatureLayer, ByVal pInvalidArea As IInvalidArea)
        Dim pMap As IMap = CType(CType(MapSession.MxApplication, IApplication).Document, IMxDocument).FocusMap
        ' The one map object is viewed through two interfaces: IGraphicsContainerSelect for the
        ' selection and IGraphicsContainer for walking every graphic.
        Dim pGrSel As IGraphicsContainerSelect = pMap
        Dim pGr As IGraphicsContainer = pMap
        Dim pElements As New List(Of IElement)
        For l As Integer = 0 To pGrSel.ElementSelectionCount - 1
            pElements.Add(pGrSel.SelectedElement(l))
        Next
        ' All graphics are gathered only when nothing is selected; Reset rewinds the container so
        ' Next starts from the first element and returns Nothing after the last.
        If pElements.Count = 0 Then
            pGr.Reset()
            Dim pElem As IElement = pGr.Next
            Do Until pElem Is Nothing
                pElements.Add(pElem)
                pElem = pGr.Next
            Loop
        End If
        Dim pFeatureClass As IFeatureClass = pLayer.FeatureClass
        For Each pElem In pElements
            ' Graphics without geometry, or whose geometry type differs from the layer's shape
            ' type, are skipped: on a polygon layer a line graphic is ignored and no feature is
            ' made for it.
            If pElem.Geometry Is Nothing OrElse pElem.Geometry.GeometryType <> pFeatureClass.ShapeType Then Continue For
            ' Cloning keeps the projection below from changing the graphic itself on the map.
            Dim pShape As IGeometry = CType(CType(pElem.Geometry, IClone).Clone(), IGeometry)
            ' A shape with no spatial reference is taken to be in the map's, giving Project a
            ' source system to convert from.
            If pShape.SpatialReference Is Nothing Then pShape.SpatialReference = pMap.SpatialReference
            pShape.Project(CType(pFeatureClass, IGeoDataset).SpatialReference)
            ' Each feature is written at once by Store; the writes belong to the edit operation
            ' OnClick opened, so they can be undone together.
            Dim pFeature As IFeature = pFeatureClass.CreateFeature()
            pFeature.Shape = pShape
            pFeature.Store()
            ' Adding the feature marks its area for the redraw OnClick requests after the
            ' operation stops.
            pInvalidArea.Add(pFeature)
        Next
    End Sub

    ''' <summary>
    ''' Counts graphics on the focus map as polygons, lines or points, over the selection when bSel
    ''' is True and over all elements otherwise. The three ByRef counts are reset to zero first, and
    ''' an element of none of the listed kinds is not counted. Returns True on success; on error it
    ''' shows a message and returns False.
    ''' </summary>
    Public Function ET_CountGraphicsByType(ByRef lPg As Long, ByRef lPl As Long, ByRef lPnt As Long, bSel As Boolean) As Boolean

        Dim mApp As IApplication
        Dim m_doc As IMxDocument
        Dim pMap As IMap
        Dim pAview As IActiveView
        Dim pDisplay As IScreenDisplay
        Dim pElem As IElement
        Dim l As Integer
        Dim lCount As Integer
        Dim pGrSel As IGraphicsContainerSelect
        Dim pGr As IGraphicsContainer

        Try
            mApp = MapSession.MxApplication
            m_doc = mApp.Document
            pMap = m_doc.FocusMap
            pAview = pMap
            pDisplay = pAview.ScreenDisplay
            lPg = 0
            lPl = 0
            lPnt = 0

            If bSel Then
                pGrSel = pMap
                lCount = pGrSel.ElementSelectionCount
                ' With no selection the function leaves here before the result is set, so it
                ' returns False with all three counts at zero.
                If lCount = 0 Then Exit Function
                For l = 0 To lCount - 1
                    pElem = pGrSel.SelectedElement(l)
                    ' The polygon test runs first, so an element counted as a polygon is never
                    ' also counted as a line or point.
                    If TypeOf pElem Is IEllipseElement Or TypeOf pElem Is ICircleElement Or TypeOf pElem Is IPolygonElement Or TypeOf pElem Is IRectangleElement Or TypeOf pElem Is IFillShapeElement Then
                        lPg = lPg + 1
                    ElseIf TypeOf pElem Is ILineElement Then
                        lPl = lPl + 1
                    ElseIf TypeOf pElem Is IMarkerElement Then
                        lPnt = lPnt + 1
                    End If
                Next l

            Else
                pGr = pMap
                pGr.Reset()
                pElem = pGr.Next
                Do Until pElem Is Nothing
                    'Is the graphic element a polygon or circle?
                    If TypeOf pElem Is IEllipseElement Or TypeOf pElem Is ICircleElement Or TypeOf pElem Is IPolygonElement Or TypeOf pElem Is IRectangleElement Or TypeOf pElem Is IFillShapeElement Then
                        lPg = lPg + 1
                        '  Is the graphic a line?
                    ElseIf TypeOf pElem Is ILineElement Then
                        lPl = lPl + 1
                        ' Is the graphic element a dot?
                    ElseIf TypeOf pElem Is IMarkerElement Then
                        lPnt = lPnt + 1
                    End If
                    pElem = pGr.Next
                Loop
            End If

            ET_CountGraphicsByType = True
        Catch ex As Exception
            Dim mSG As MsgBoxResult
            mSG = MsgBox(Err.Description + ResourceStrings.atr(9181))
            ET_CountGraphicsByType = False
        Finally
            Dim f As Object = m_doc
            MapHelpers.ETReleaseObject(f)

            pMap = Nothing
            pAview = Nothing
            pDisplay = Nothing
        End Try

    End Function

End Class
End Namespace
