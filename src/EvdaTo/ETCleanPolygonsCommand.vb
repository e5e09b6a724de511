' Adds an ArcMap editor command that runs two GenFunRunner routines, ET_Explode and then
' ET_TopoCleanPg, on the feature class of the editor's current layer. Both run as one undoable
' edit operation, and the layer's table is refreshed afterwards. OnCreate stores the application
' in MapSession and subscribes to the editor's events. The start and stop editing handlers set
' m_pEnabled from CheckLicense, and Enabled reports that flag. The shared GenFunRunner is created
' on the first click, and COM registration adds the class to the ArcMap command category through
' MxCommands.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports System.Configuration.Install
Imports System.Windows.Forms.MessageBoxIcon
Imports System.Windows.Forms.MessageBoxButtons

Imports GenFunRuntime

Imports Support
Imports Support.EditorAccess
Imports Support.MapSession
Imports Support.MapHelpers
Imports Support.ResourceStrings
Imports Support.GeoHelper
Imports Support.TableRefresher

Namespace EvdaTo
<ProgId("RenveTia10.ETCleanPolygonsCommand")> _
<ComClass(ETCleanPolygonsCommand.ClassId, ETCleanPolygonsCommand.InterfaceId, ETCleanPolygonsCommand.EventsId)> _
Public NotInheritable Class ETCleanPolygonsCommand
  Inherits BaseCommand

#Region "COM GUIDs"
  ' These  GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "bc73cac2-e4ac-4e9e-bbdf-d2a4004bfe8b"
  Public Const InterfaceId As String = "f437feb3-2385-4efb-8495-b9fe7573f798"
  Public Const EventsId As String = "508ab379-3338-46f5-a295-075f1bb71898"
#End Region

  ''' <summary>
  ''' Editor obtained in OnCreate; OnClick uses it for the current layer, the display and the edit
  ''' operation, so if it is still Nothing a click fails and ends in the error message.
  ''' </summary>
  Private BA As ESRI.ArcGIS.Editor.IEditor
  Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
  ''' <summary>
  ''' Starts False, so the command stays disabled until a license check in OnStartEditing succeeds.
  ''' </summary>
  Private m_pEnabled As Boolean

#Region "COM Registration Function(s)"
  <ComRegisterFunction(), ComVisibleAttribute(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)

  End Sub

  <ComUnregisterFunction(), ComVisibleAttribute(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)

  End Sub

  ''' <summary>
  ''' Builds the category key by formatting resource string 1 with the class GUID;
  ''' ArcGISCategoryUnregistration must build the identical key so that unregistering removes the
  ''' same entry.
  ''' </summary>
  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
    MxCommands.Register(regKey)

  End Sub

  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
    MxCommands.Unregister(regKey)

  End Sub
#End Region

  Public Sub New()
    MyBase.New()

    ' Caption, message and tooltip share one resource string; m_name comes from a separate entry
    ' that must stay unique among commands.
    m_category = ResourceStrings.GetString(71)   'localizable text 
    m_caption = ResourceStrings.GetString(11657)       'localizable text
    m_message = ResourceStrings.GetString(11657)       'localizable text
    m_toolTip = ResourceStrings.GetString(11657)    'localizable text
    m_name = ResourceStrings.GetString(11686)       'unique id, non-localizable (e.g. "MyCategory_MyCommand")

    m_helpID = 1047
    m_helpFile = MapSession.HelpFilePath
  End Sub

  Public Overrides Sub OnCreate(ByVal hook As Object)
    Try
      If Not hook Is Nothing Then

        ' Assigning m_pEditorEvents connects the WithEvents handlers below to this editor; a hook
        ' of another type leaves BA Nothing and the command disabled, while a Nothing hook changes
        ' no state at all.
        If TypeOf hook Is IMxApplication Then
          MapSession.MxApplication = CType(hook, IMxApplication)
          BA = GetEditor()
          m_pEditorEvents = CType(BA, Editor)
          m_enabled = m_pEnabled
        Else
          m_enabled = False
        End If
      End If

    Catch ex As Exception
      MsgBox(Err.Description, , GetString(71))
    End Try
  End Sub

  ''' <summary>
  ''' Overrides the base flag so the value set by the editing event handlers, not m_enabled, decides
  ''' whether the command is available.
  ''' </summary>
  Public Overrides ReadOnly Property Enabled() As Boolean
    Get
      Return m_pEnabled
    End Get
  End Property

  Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing

    Try
      ' Any exception from the license check disables the command before the error number,
      ' description and source are reported.
      m_pEnabled = CheckLicense(GetString(2053))
    Catch
      m_pEnabled = False
      MsgBox(GetString(339) & Err.Number & GetString(352) & Err.Description & GetString(357) & Err.Source & GetString(4546))
    End Try
  End Sub

  Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing

    Try
      m_pEnabled = CheckLicense(GetString(2053), False, False)
    Catch
      ' Unlike m_pEditorEvents_OnStartEditing, a failure here leaves m_pEnabled as it was.
      MsgBox(GetString(339) & Err.Number & GetString(352) & Err.Description & GetString(357) & Err.Source & GetString(4629))
    End Try
  End Sub

  'Occurs when this command is invoked
  Public Overrides Sub OnClick()

    Dim eeLayer As IFeatureLayer

    Dim aDocument As IMxDocument = Nothing
    Dim aMap As IMap = Nothing
    Dim apEditLayers As IEditLayers = Nothing
    Dim apFCursor As IFeatureCursor = Nothing
    Dim eeInvalidArea As IInvalidArea
    Dim pMouseCursor As IMouseCursor
    Dim aFClass As IFeatureClass
    Dim aGeoDataset As IGeoDataset
    Dim aSpatialReference As ISpatialReference
    Dim aEnv As IEnvelope
    Dim opStarted As Boolean = False

    Try

      ' The runner is kept in MapSession, so the first click creates it and later clicks reuse the
      ' same instance.
      If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New TGTEGenFunRun

            Dim ActiveView As IActiveView
            Dim App As IApplication
            Dim TotalArea As Double
            Dim IFeaturecount As Integer

            Dim pViewedHeight As Double
            Dim ImaxRef As Integer
            App = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
            aDocument = CType(App.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            aMap = aDocument.FocusMap
            ActiveView = aMap
            ' TotalArea is derived from the active view's extent at click time, so the value
            ' passed to ET_TopoCleanPg depends on what is currently on screen.
            aEnv = aDocument.ActiveView.Extent

            apEditLayers = CType(BA, IEditLayers)
            'and the currently selected layer name in the toc
            eeLayer = apEditLayers.CurrentLayer

            ' If the editor has no current layer, eeLayer is Nothing and this line throws before
            ' any edit operation starts, so the catch shows the message without aborting anything.
            aFClass = eeLayer.FeatureClass
            aGeoDataset = CType(aFClass, IGeoDataset)
            aSpatialReference = aGeoDataset.SpatialReference

            eeInvalidArea = New InvalidArea
            eeInvalidArea.Display = BA.Display


            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            TotalArea = ET_GetTotalArea(aEnv)
            pViewedHeight = ET_GetViewedHeight(aFClass)

            IFeaturecount = aFClass.FeatureCount(Nothing)
            ' For example, if ET_GetImaxRef returns 5, ImaxRef is 4 and is passed as CShort(4); a
            ' value above 32767 makes CShort throw, and the catch reports it.
            ImaxRef = ET_GetImaxRef(pViewedHeight) - 1 'Be careful that this is zero based

            ' The Nothing filter makes the cursor cover every feature, matching the count taken
            ' with the same filter just above; both are handed to ET_Explode together.
            apFCursor = aFClass.Search(Nothing, False) 'used for ET_Explode

            ' opStarted is set only after StartOperation returns, so the catch aborts only an
            ' operation that really began; it is cleared only after StopOperation succeeds, so a
            ' failing stop is still aborted.
            BA.StartOperation()
            opStarted = True
            ' Both routines run inside the same edit operation, so one undo reverts the explode
            ' and the cleaning together.
            Dim boPass As Boolean = MapSession.GenFunRunner.ET_Explode(eeLayer, apFCursor, IFeaturecount, eeInvalidArea, aSpatialReference, MapSession.MxApplication)
            boPass = MapSession.GenFunRunner.ET_TopoCleanPg(aFClass, TotalArea, CShort(ImaxRef), MapSession.MxApplication)

            BA.StopOperation((GetString(11657)))
            opStarted = False

            'Upon each execute I refresh the Table
            Call ET_RefreshTable(eeLayer)

    Catch
      ' A failure in ET_RefreshTable also lands here, but StopOperation has already cleared
      ' opStarted, so the completed edits are kept.
      MsgBox(GetString(339) & Err.Number & GetString(352) & Err.Description & GetString(357) & Err.Source & GetString(5339))
      If opStarted Then BA.AbortOperation()
    Finally

      ' Objects from COM calls and the search cursor go through ETReleaseObject, while the
      ' remaining references are only set to Nothing.
      ETReleaseObject(aDocument)
      ETReleaseObject(aMap)
      ETReleaseObject(apEditLayers)
      ETReleaseObject(apFCursor)
      eeLayer = Nothing
      eeInvalidArea = Nothing
      pMouseCursor = Nothing
      aFClass = Nothing
      aGeoDataset = Nothing
      aSpatialReference = Nothing
      aEnv = Nothing
    End Try
  End Sub

End Class

End Namespace
