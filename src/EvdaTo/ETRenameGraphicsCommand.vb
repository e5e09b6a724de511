' An ArcMap command that asks the user for text and passes any non-blank entry to
' Support.MapGraphics.ETRenameGraphics. The input form is placed at the upper-left corner of the
' focus map's visible extent. OnCreate stores the hosting ArcMap application in the shared
' Support.MapSession, and OnClick reads the document from there, so OnClick depends on OnCreate
' having received an IMxApplication hook. The shared registration routines add the class to, or
' remove it from, the ArcMap commands component category.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Namespace EvdaTo
''' <summary>
''' The three GUID constants and the ProgId are how COM and ArcMap identify this command, so
''' changing any of them makes it appear as a different command.
''' </summary>
<ComClass(ETRenameGraphicsCommand.ClassId, ETRenameGraphicsCommand.InterfaceId, ETRenameGraphicsCommand.EventsId), _
   ProgId("RenveTia10.ETRenameGraphicsCommand")> _
Public NotInheritable Class ETRenameGraphicsCommand : Inherits BaseCommand

#Region "COM Registration Function(s)"
  <ComRegisterFunction(), ComVisible(False)> _
  Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)

    'Add any COM registration code after the ArcGISCategoryRegistration() call
  End Sub

  <ComUnregisterFunction(), ComVisible(False)> _
  Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)

    'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
  End Sub

#Region "ArcGIS Component Category Registrar generated code"
  ''' <summary>
  ''' The registry key comes from a resource format string filled with the type's GUID, and
  ''' unregistration builds the same key, so the two routines must stay in step.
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
#End Region

  Public Const ClassId As String = "7172b338-9c4b-4c78-a611-671764e0859a"
  Public Const InterfaceId As String = "759d9f73-d996-4f4a-a033-d520909d2d91"
  Public Const EventsId As String = "91fe4c01-0faf-4029-a185-71aa5341a3f2"

  Private m_bEnabled As Boolean

  Public Sub New()
    MyBase.New()

    ' The caption, status message and tooltip all use the same resource entry.
    m_category = Support.ResourceStrings.GetString(71)
    m_caption = Support.ResourceStrings.GetString(10695)
    m_message = Support.ResourceStrings.GetString(10695)
    m_toolTip = Support.ResourceStrings.GetString(10695)
    m_name = Support.ResourceStrings.GetString(10770)
    m_helpID = 1053
    m_helpFile = Support.MapSession.HelpFilePath

  End Sub

  ''' <summary>
  ''' A null hook is ignored and changes nothing, while a non-ArcMap hook only clears m_enabled.
  ''' </summary>
  Public Overrides Sub OnCreate(ByVal hook As Object)
    Try
      If Not (hook Is Nothing) Then

        If TypeOf hook Is IMxApplication Then
          Support.MapSession.MxApplication = DirectCast(hook, IMxApplication)
          m_enabled = True
        Else
          m_enabled = False
        End If
      End If

    Catch ex As Exception
      ' In a Catch block, VB's Err object reflects the caught exception, so Err.Description is
      ' that exception's message.
      MsgBox(Err.Description, MsgBoxStyle.OkOnly, Support.ResourceStrings.GetString(71))
    End Try
  End Sub

  ''' <summary>
  ''' This always returns True, so availability does not depend on the m_enabled value that OnCreate
  ''' sets.
  ''' </summary>
  Public Overrides ReadOnly Property Enabled() As Boolean
    Get

      Return True

    End Get
  End Property

  Public Overrides Sub OnClick()

    Dim bReturn As Boolean
    Dim sModalResults As String
    Dim pDoc As IMxDocument = Nothing
    Dim pNewEnvelope, pFullExtent As IEnvelope
    Dim pPoint As IPoint
    Dim pActiveView As IActiveView
    Dim pForms As Support.TextInputForm = New Support.TextInputForm

    Try
      Dim pApplication As IApplication = Support.MapSession.MxApplication
      pDoc = pApplication.Document
      pActiveView = pDoc.FocusMap

      ' The upper-left corner of the visible extent becomes a zero-size envelope, and that
      ' envelope tells the form where to appear.
      pNewEnvelope = pActiveView.Extent
      pPoint = pNewEnvelope.UpperLeft

      pNewEnvelope = pPoint.Envelope

      sModalResults = pForms.getModalResult(Support.ResourceStrings.GetString(10577), _
                                      Support.ResourceStrings.GetString(10594), _
                                      Support.ResourceStrings.GetString(10597), False, pNewEnvelope)

      ' Empty or whitespace-only input ends the command before any rename is attempted.
      If Len(Trim(sModalResults)) = 0 Then Exit Sub

      bReturn = Support.MapGraphics.ETRenameGraphics(sModalResults)

      Exit Sub

    Catch ex As Exception
      Dim lAnswer As MsgBoxResult
      ' The message joins the error number, description and source between fixed resource texts.
      lAnswer = MsgBox(Support.ResourceStrings.GetString(339) & Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(10606))
      Exit Sub
    Finally
      ' Because pDoc is released in Finally, every exit path releases it, including the early Exit
      ' Sub calls.
      Call Support.MapHelpers.ETReleaseObject(pDoc)

      pActiveView = Nothing
      pNewEnvelope = Nothing
      pPoint = Nothing
      pFullExtent = Nothing
    End Try
  End Sub
End Class
End Namespace
