' Implements an ArcMap edit command that copies the single selected feature of the current edit
' layer into a grid of rows and columns. OnCreate binds the editor and its events, and the
' layer-changed and start-editing handlers recompute the flag that Enabled returns. OnClick
' positions OffsetSettingsForm near the top-left of the visible extent and fills in the feature's
' envelope size as default offsets. On OK it creates the copies inside one edit operation, which
' is aborted if anything fails after it starts, and then refreshes the layer table and redraws the
' new features.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
''' <summary>
''' COM class whose GUIDs match the constants below, so ArcMap can create the command by its ProgId.
''' </summary>
<ComClass("364b7652-e7a1-4bde-9845-79267848c15e", "d968d7fe-20bd-42d2-9af3-9c01075e2add", "0f06eaf4-cd65-431f-8262-0472da7d10c6"), _
 ProgId("RenveTia10.ETRectangularArray")> _
Public NotInheritable Class ETRectangularArray
	Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "364b7652-e7a1-4bde-9845-79267848c15e"
    Public Const InterfaceId As String = "d968d7fe-20bd-42d2-9af3-9c01075e2add"
    Public Const EventsId As String = "0f06eaf4-cd65-431f-8262-0472da7d10c6"
#End Region

#Region "ESRI Component Category Registrar generated code"

    ''' <summary>
    ''' Inserts the class GUID into a format string from the resources and registers that key with
    ''' MxCommands; Unregister_ESRI_Controls builds the same key to remove it.
    ''' </summary>
    Private Shared Sub Register_ESRI_Controls(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetTransString(1), registerType.GUID)
        MxCommands.Register(sKey)
    End Sub

    Private Shared Sub Unregister_ESRI_Controls(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetTransString(1), registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub

#End Region


	''' <summary>
	''' Editor obtained in OnCreate. OnClick uses it for the current layer, the edit operation and
	''' the display to redraw.
	''' </summary>
	Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
	''' <summary>
	''' Same editor as m_pEditor, typed as the Editor class so its events reach the handlers below.
	''' </summary>
	Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
	''' <summary>
	''' Flag returned by Enabled. Only the editor event handlers change it, so the command stays
	''' disabled until editing starts or the current layer changes.
	''' </summary>
	Private m_blEnabled As Boolean

	Public Sub New()
		MyBase.New()
		m_category = ResourceStrings.GetTransString(71)
		m_caption = ResourceStrings.GetTransString(59011)
		m_message = ResourceStrings.GetTransString(59011)
		m_toolTip = ResourceStrings.GetTransString(59060)
        m_name = ResourceStrings.GetTransString(59386)
        m_helpID = 1060
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.array_rectangular
        m_checked = False
    End Sub

#Region "Registrierung für Tool bei ArcID"

    <ComRegisterFunction()> <ComVisible(False)> _
 Public Shared Sub RegisterFunction(ByVal registerType As Type)
        Register_ESRI_Controls(registerType)
    End Sub

    <ComUnregisterFunction()> <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        Unregister_ESRI_Controls(registerType)
    End Sub
#End Region

	''' <summary>
	''' Binds the editor and its events only when hosted by an IMxApplication; other hooks disable
	''' the command.
	''' </summary>
	Public Overrides Sub OnCreate(ByVal hook As Object)
		Try
			If Not hook Is Nothing Then
				If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = DirectCast(hook, IMxApplication)

					m_pEditor = EditorAccess.GetEditor()
					m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)

					m_enabled = m_blEnabled

				Else
					m_enabled = False
				End If
			End If

		Catch ex As Exception
			Dim bt As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.GetTransString(71))
		End Try
	End Sub

    ''' <summary>
    ''' Returns the cached flag without recomputing it.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_blEnabled
        End Get
    End Property

    ''' <summary>
    ''' Recomputes the flag when the current edit layer changes. If FindFieldType throws, the
    ''' command is disabled and the error is shown.
    ''' </summary>
    Private Sub setModuleEnabled() Handles m_pEditorEvents.OnCurrentLayerChanged
        Try
            m_blEnabled = GeoHelper.FindFieldType(ResourceStrings.GetTransString(64))

        Catch ex As Exception
            m_blEnabled = False
            Dim bt As MsgBoxResult = MsgBox(ResourceStrings.GetTransString(339) & Err.Number & ResourceStrings.GetTransString(352) & Err.Description & ResourceStrings.GetTransString(357) & Err.Source & ResourceStrings.GetTransString(4546))
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same check when editing starts, but here an exception leaves the previous flag in
    ''' place.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try

            m_blEnabled = GeoHelper.FindFieldType(ResourceStrings.GetTransString(64))

        Catch ex As Exception
            Dim bt As MsgBoxResult = MsgBox(ResourceStrings.GetTransString(339) & Err.Number & ResourceStrings.GetTransString(352) & Err.Description & ResourceStrings.GetTransString(357) & Err.Source & ResourceStrings.GetTransString(4629))
        End Try
    End Sub

    ''' <summary>
    ''' bOpStarted marks the span between StartOperation and StopOperation, so the catch aborts only
    ''' an operation that is actually open.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim iOffsetY, iLeft, iTop, iOffsetX, iRectArr As Integer
        Dim pEdit As IEditLayers
        Dim pEnvelopez As IEnvelope
        Dim pFClass As IFeatureClass
        Dim pFCursor As IFeatureCursor
        Dim pFLayer As IFeatureLayer
        Dim pExt As IGeoDataset
        Dim pMap As IMap
        Dim pMouseCursor As IMouseCursor
        Dim pMxDoc As IMxDocument = Nothing
        pMap = Nothing
        pEdit = Nothing
        pFCursor = Nothing
        Dim pIArea As IInvalidArea
        Dim frmOffset As OffsetSettingsForm = Nothing
        Dim iHwnd As Integer
        Dim frmAtClick As RensaVex
        Dim pactiveViewM As IActiveView
        Dim pApp As IApplication
        Dim pFeature As IFeature
        Dim pGmetry As IGeometry
        Dim pSRef, pSRefz As ISpatialReference
        Dim bFormResult As Boolean
        Dim bOpStarted As Boolean = False
        Dim pPointAP As IPoint
        Dim pEnvelope As IEnvelope

        Try
            frmOffset = New OffsetSettingsForm
            pApp = CType(MapSession.MxApplication, IApplication)
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pSRefz = pMap.SpatialReference
            pMap = pMxDoc.FocusMap
            pactiveViewM = CType(pMap, IActiveView)
            pEnvelopez = pactiveViewM.Extent
            frmAtClick = New RensaVex
            iHwnd = pApp.hWnd
            MapSession.SetWindowLong(frmOffset.Handle.ToInt32(), -8, iHwnd)
            ' When the view has an extent, TryComputeScreenPosition converts its upper-left corner
            ' to screen coordinates. Only on success are the returned left and top applied to the
            ' form.
            If pEnvelopez Is Nothing = False Then
                pPointAP = pEnvelopez.UpperLeft
                bFormResult = frmAtClick.TryComputeScreenPosition(pPointAP, iLeft, iTop, iOffsetX, iOffsetY)
                If bFormResult Then
                    frmOffset.Left = iLeft
                    frmOffset.Top = iTop
                End If
            End If

            ' The source is the editor's current layer, whose spatial reference is passed to the
            ' selection helper.
            pEdit = CType(m_pEditor, IEditLayers)
            pFLayer = pEdit.CurrentLayer
            pFClass = pFLayer.FeatureClass
            pExt = CType(pFClass, IGeoDataset)
            pSRef = pExt.SpatialReference

            pFCursor = GeoHelper.GetSelectedFeatures(iRectArr, pSRef, pFLayer, ResourceStrings.GetTransString(287))

            ' Exactly one selected feature is required. A missing cursor or any count in iRectArr
            ' other than 1 shows the same message and stops before the dialog.
            If pFCursor Is Nothing Then
                Dim btD As MsgBoxResult = MsgBox(ResourceStrings.GetTransString(24944))
                Exit Sub
            ElseIf iRectArr <> 1 Then
                Dim btA As MsgBoxResult = MsgBox(ResourceStrings.GetTransString(24944))
                Exit Sub

            End If

            pFeature = pFCursor.NextFeature

            ' A feature with no shape, or whose shape copy is empty, cannot be repeated and stops
            ' the command.
            If pFeature.Shape Is Nothing Then
                Dim btf As MsgBoxResult = MsgBox(ResourceStrings.GetTransString(25078))
                Exit Sub
            End If

            pGmetry = pFeature.ShapeCopy
            If pGmetry.IsEmpty Then
                Dim btG As MsgBoxResult = MsgBox(ResourceStrings.GetTransString(25078))
                Exit Sub
            End If
            ' For lines and polygons the offsets default to the envelope size, so copies sit edge
            ' to edge. For example, a shape 10 wide and 4 high gets column offset 10 and row
            ' offset 4. Points keep the form's defaults.
            If pGmetry.GeometryType <> esriGeometryType.esriGeometryPoint Then
                pEnvelope = pGmetry.Envelope
                frmOffset.RowOffsetTextBox.Text = pEnvelope.Height.ToString
                frmOffset.ColOffsetTextBox.Text = pEnvelope.Width.ToString
            End If

            Dim dResults As System.Windows.Forms.DialogResult = frmOffset.ShowDialog

            ' OK repeats the feature over rows by columns: each column the column offset further
            ' along x, each row the row offset further along y (negative offsets go the other
            ' way), the feature itself in the first row and column. The copies keep its attributes.
            If dResults = System.Windows.Forms.DialogResult.OK Then
                ' CInt and CDbl throw on text that does not parse. That happens before
                ' StartOperation, so the catch only shows the message.
                Dim iRows As Integer = CInt(frmOffset.RowsTextBox.Text)
                Dim iCols As Integer = CInt(frmOffset.ColsTextBox.Text)
                Dim dRowOffset As Double = CDbl(frmOffset.RowOffsetTextBox.Text)
                Dim dColOffset As Double = CDbl(frmOffset.ColOffsetTextBox.Text)
                pMouseCursor = New MouseCursor
                pMouseCursor.SetCursor(2)
                pIArea = New InvalidArea
                m_pEditor.StartOperation()
                bOpStarted = True
                ' For example, 3 rows by 2 columns create 5 copies, and the copy at row 2, column
                ' 1 moves by one column offset in x and two row offsets in y. Zero or negative
                ' counts create nothing but still open and stop an empty operation.
                For iRow As Integer = 0 To iRows - 1
                    For iCol As Integer = 0 To iCols - 1
                        If iRow = 0 And iCol = 0 Then Continue For
                        Dim pCopy As IFeature = pFClass.CreateFeature
                        Dim pShape As IGeometry = pFeature.ShapeCopy
                        CType(pShape, ITransform2D).Move(iCol * dColOffset, iRow * dRowOffset)
                        pCopy.Shape = pShape
                        ' The copies belong to the same class, so field indices match. The OID
                        ' comes from CreateFeature and the geometry from the moved shape, so both
                        ' fields are skipped.
                        For i As Integer = 0 To pFeature.Fields.FieldCount - 1
                            If pFeature.Fields.Field(i).Type <> esriFieldType.esriFieldTypeOID And pFeature.Fields.Field(i).Type <> esriFieldType.esriFieldTypeGeometry Then pCopy.Value(i) = pFeature.Value(i)
                        Next
                        pCopy.Store()
                        ' Each copy is collected so that only its area is redrawn after the
                        ' operation.
                        pIArea.Add(pCopy)
                    Next
                Next
                ' Stopping under the command's caption makes all copies one undoable step. The
                ' flag is cleared right after, so a later error in the refresh does not try to
                ' abort a finished operation.
                m_pEditor.StopOperation(ResourceStrings.GetTransString(59011))
                bOpStarted = False
                TableRefresher.ET_RefreshTable(pFLayer)
                pIArea.Display = m_pEditor.Display
                pIArea.Invalidate(ESRI.ArcGIS.Display.esriScreenCache.esriAllScreenCaches)
            End If

        Catch ex As Exception
            ' Aborting rolls back every copy stored so far in this operation.
            If bOpStarted Then m_pEditor.AbortOperation()
            Dim bt As MsgBoxResult = MsgBox(ResourceStrings.GetTransString(339) & Err.Number & ResourceStrings.GetTransString(352) & Err.Description & ResourceStrings.GetTransString(357) & Err.Source & ResourceStrings.GetTransString(4329))

        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFCursor)
            pFLayer = Nothing
            pIArea = Nothing
            pMouseCursor = Nothing
            pFClass = Nothing
            pExt = Nothing
            pEnvelopez = Nothing
            ' The form is disposed on every exit path, including the early returns for a bad
            ' selection or shape.
            If frmOffset IsNot Nothing Then frmOffset.Dispose()
        End Try

    End Sub

End Class
End Namespace
