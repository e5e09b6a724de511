' Stores the ArcMap document, the application display and a current point, which callers pass in
' through write-only setters, in private fields next to whole-number length, area, percent and
' distance values.
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports System.Math


Namespace Support
Friend Class AreaCalcForm

#Region "Constructors"
#End Region

#Region "Class Level Declarations"
    Dim m_pAppDisplay As IAppDisplay 'Application Display
    Dim m_pMxDoc As IMxDocument
    Dim m_thePoint As IPoint
    ''' <summary>
    ''' Long is a 64-bit integer in VB, so these measurement fields hold whole numbers only, and a
    ''' Double assigned to them is rounded.
    ''' </summary>
    Dim m_aLength As Long
    Dim m_aFinalArea As Long
    Dim m_aPercent As Long
    Dim m_aDistance As Long
    Dim m_CurDistanceUnits As Integer
    Dim m_RequiredLength As Integer
    Dim m_pAv As IActiveView
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Write-only, so the stored document can be read back only from inside this class.
    ''' </summary>
    Public WriteOnly Property MxDocument() As IMxDocument
        Set(ByVal value As IMxDocument)
            m_pMxDoc = value
        End Set
    End Property
    Public WriteOnly Property AppDisplay() As IAppDisplay
        Set(ByVal value As IAppDisplay)
            m_pAppDisplay = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the caller's reference, not a copy.
    ''' </summary>
    Public WriteOnly Property CurrentPoint() As IPoint
        Set(ByVal value As IPoint)
            m_thePoint = value
        End Set
    End Property
#End Region

#Region "Private Properties"
    Private globalOop As Object
    Private globalOcp As Object
    Private globalParallel As Boolean
    Private m_aValue As Long
#End Region

#Region "Routines and Functions"

#End Region

#Region "Subs"
#End Region

#Region "Events"

#End Region
End Class
End Namespace
