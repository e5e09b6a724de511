' Adds an ArcMap editor command that runs the GenFunRunner routine ET_TopoCleanPl on the feature
' class of the editor's current layer. The routine runs inside one undoable edit operation, and
' the layer's table is refreshed afterwards. OnCreate records the application in MapSession and
' subscribes to the editor's events. The start and stop editing handlers set m_pEnabled from
' CheckLicense, and Enabled reports that flag.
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
<ProgId("RenveTia10.ETCleanPolylinesCommand")> _
<ComClass(ETCleanPolylinesCommand.ClassId, ETCleanPolylinesCommand.InterfaceId, ETCleanPolylinesCommand.EventsId)> _
Public NotInheritable Class ETCleanPolylinesCommand
  Inherits BaseCommand

#Region "COM GUIDs"
  ' These  GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "8612b055-9010-4391-adc5-b57f204d1984"
  Public Const InterfaceId As String = "8250290f-575b-4e64-a07d-89847ece64e1"
  Public Const EventsId As String = "3f9d8bf8-ddfa-45bc-8425-f6725d59c17d"
#End Region

  ''' <summary>
  ''' Editor obtained in OnCreate; OnClick uses it for the current layer, the display and the edit
  ''' operation.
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
  ''' Formats resource string 1 with the class GUID; the unregistration routine must build the same
  ''' key to remove this entry.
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

    ' Caption, message and tooltip share one resource string; m_name uses a separate entry that
    ' must stay unique among commands.
    m_category = ResourceStrings.GetString(71)   'localizable text 
    m_caption = ResourceStrings.GetString(11731)       'localizable text
    m_message = ResourceStrings.GetString(11731)       'localizable text
    m_toolTip = ResourceStrings.GetString(11731)    'localizable text
    m_name = ResourceStrings.GetString(11851)       'unique id, non-localizable (e.g. "MyCategory_MyCommand")

    m_helpID = 1046
    m_helpFile = MapSession.HelpFilePath
  End Sub

  Public Overrides Sub OnCreate(ByVal hook As Object)
    Try
      If Not hook Is Nothing Then

        ' Assigning m_pEditorEvents connects the editing handlers below; a hook of another type
        ' leaves BA Nothing and the command disabled.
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
  ''' Reports m_pEnabled, which the editing event handlers maintain, instead of the base m_enabled
  ''' flag.
  ''' </summary>
  Public Overrides ReadOnly Property Enabled() As Boolean
    Get
      Return m_pEnabled
    End Get
  End Property

  Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing

    Try
      ' Any exception from the license check disables the command before the error is reported.
      m_pEnabled = CheckLicense(GetString(3078))
    Catch
      m_pEnabled = False
      MsgBox(GetString(339) & Err.Number & GetString(352) & Err.Description & GetString(357) & Err.Source & GetString(4546))
    End Try
  End Sub

  Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
    Try
      m_pEnabled = CheckLicense(GetString(3078), False, False)
    Catch
      ' Unlike OnStartEditing, a failed check here keeps m_pEnabled at its previous value.
      MsgBox(GetString(339) & Err.Number & GetString(352) & Err.Description & GetString(357) & Err.Source & GetString(4629))
    End Try
  End Sub

  'Occurs when this command is invoked
  Public Overrides Sub OnClick()

    Dim eeLayer As IFeatureLayer

    Dim aDocument As IMxDocument = Nothing
    Dim aMap As IMap = Nothing
    Dim apEditLayers As IEditLayers = Nothing
    Dim eeInvalidArea As IInvalidArea
    Dim aGeoDataset As IGeoDataset
    Dim aSpatialReference As ISpatialReference
    Dim pMouseCursor As IMouseCursor
    Dim aFClass As IFeatureClass
    Dim aEnv As IEnvelope

    Try

      ' The runner is kept in MapSession and reused by later clicks.
      If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New TGTEGenFunRun

      Dim ActiveView As IActiveView
      Dim App As IApplication

      Dim TotalArea As Double

      'Get all needed information for the Selected-layer and re-set the cursor
      App = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
      aDocument = CType(App.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
      aMap = aDocument.FocusMap
      ActiveView = aMap
      ' TotalArea below comes from this visible extent, so the result depends on the area on
      ' screen when the command is clicked.
      aEnv = aDocument.ActiveView.Extent

      apEditLayers = CType(BA, IEditLayers)
      'and the currently selected layer name in the toc
      eeLayer = apEditLayers.CurrentLayer

      ' With no current edit layer eeLayer is Nothing, and this throws into the outer catch before
      ' any edit operation starts.
      aFClass = eeLayer.FeatureClass
      aGeoDataset = CType(aFClass, IGeoDataset)
      aSpatialReference = aGeoDataset.SpatialReference

      eeInvalidArea = New InvalidArea
      eeInvalidArea.Display = BA.Display


      pMouseCursor = New MouseCursor
      pMouseCursor.SetCursor(2)

      TotalArea = ET_GetTotalArea(aEnv)
      ' StartOperation sits outside the inner Try, so if it throws nothing is aborted; once it
      ' succeeds, any failure in ET_TopoCleanPl or StopOperation aborts the operation and rethrows
      ' to the outer catch for the message.
      BA.StartOperation()
      Try
        ' Only the feature class and the visible-extent area are passed; no explode step or
        ' viewed-height limit is computed for lines.
        Dim boPass As Boolean = MapSession.GenFunRunner.ET_TopoCleanPl(aFClass, TotalArea, MapSession.MxApplication)
        BA.StopOperation((GetString(11731)))
      Catch
        BA.AbortOperation()
        Throw
      End Try
      'Upon each execute I refresh the Table
      Call ET_RefreshTable(eeLayer)

    Catch
      ' Also reached when ET_RefreshTable fails; by then StopOperation has committed the edits, so
      ' they remain.
      MsgBox(GetString(339) & Err.Number & GetString(352) & Err.Description & GetString(357) & Err.Source & GetString(11762))

    Finally
      ' Objects from COM calls go through ETReleaseObject, while the other references are only set
      ' to Nothing.
      ETReleaseObject(aDocument)
      ETReleaseObject(aMap)
      ETReleaseObject(apEditLayers)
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
