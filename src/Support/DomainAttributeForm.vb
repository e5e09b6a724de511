' Lists the attribute fields of the layer being edited in ArcMap in a grid and keeps each tick
' committed as soon as it is clicked. Callers pass the map document, display and anchor point
' through write-only properties, which only store the references. When the form loads, it asks the
' editor extension for its current layer and adds one row for each of that layer's fields that is
' neither geometry nor object ID.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Namespace Support
Friend Class DomainAttributeForm

    Private m_pAppDisplay As IAppDisplay
    Private m_pMxDoc As IMxDocument
    Private m_pLocator As IPoint

    Private m_lStart As Long
    Private m_lEnd1 As Long

    Private m_lStart2 As Long
    Private m_lEnd2 As Long

    Private m_lTop As Integer
    Private m_lLeft As Integer

    Private m_pActiveView As IActiveView

    Private m_HlNewSelect As Object
    Private m_HlLastSelect As Object

    Private m_bEditing As Boolean
    Private m_lLastClickedFeatureOID As Long

    Private m_pLocSeg As ISegment
    Private m_dbLocOffset As Double

    Private m_bGoUp As Boolean
    Private m_bMuovo As Boolean

    Private m_RiWi As Integer
    Private m_ReHe As Integer

    Private m_pCurrentPolyline As IPolyline
    Private m_bLastWasGeneric As Boolean = True

    Public WriteOnly Property MxDocument() As IMxDocument
        Set(ByVal Value As IMxDocument)
            m_pMxDoc = Value
        End Set
    End Property

    Public WriteOnly Property AppDisplay() As IAppDisplay
        Set(ByVal Value As IAppDisplay)
            m_pAppDisplay = Value
        End Set
    End Property

    Public WriteOnly Property AnchorPoint() As IPoint
        Set(ByVal Value As IPoint)
            m_pLocator = Value
        End Set
    End Property

    ''' <summary>
    ''' One row per attribute field of the layer being edited: its name (column 0), the tick
    ''' (1) and the value (2) that the drawing tools read and fill.
    ''' </summary>
    Private Sub DomainAttributeForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The editor extension is looked up by name and used as IEditLayers; its current layer
        ' decides which fields appear.
        Dim pEditLayers As ESRI.ArcGIS.Editor.IEditLayers = CType(MapSession.MxApplication, IApplication).FindExtensionByName("ESRI Object Editor")
        ' With no layer being edited, the load ends here and the grid keeps no rows.
        If pEditLayers.CurrentLayer Is Nothing Then Exit Sub
        Dim pFields As IFields = pEditLayers.CurrentLayer.FeatureClass.Fields
        For i As Integer = 0 To pFields.FieldCount - 1
            ' A feature class with fields Shape, OBJECTID, NAME and CODE gives two rows, NAME and
            ' CODE, each unticked with an empty value.
            If pFields.Field(i).Type <> esriFieldType.esriFieldTypeGeometry AndAlso pFields.Field(i).Type <> esriFieldType.esriFieldTypeOID Then
                PFlexGridAtt.Rows.Add(pFields.Field(i).Name, False, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A tick counts at once: the tools call RefreshEdit before reading, which drops an edit not
    ''' yet committed.
    ''' </summary>
    Private Sub PFlexGridAtt_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles PFlexGridAtt.CellContentClick
        If PFlexGridAtt.IsCurrentCellDirty Then PFlexGridAtt.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

End Class
End Namespace
