' Stand-in for ArcObjects: ESRI.ArcGIS.Carto. The map with its feature layers, selections and
' graphics container; a full redraw paints them plainly and raises AfterDraw for each phase.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

    Public Enum esriViewDrawPhase
        esriViewBackground = 1
        esriViewGeography = 2
        esriViewGeoSelection = 4
        esriViewGraphics = 8
        esriViewGraphicSelection = 16
        esriViewForeground = 32
    End Enum

    Public Enum esriSelectionResultEnum
        esriSelectionResultNew = 0
        esriSelectionResultAdd = 1
        esriSelectionResultSubtract = 2
        esriSelectionResultAnd = 3
    End Enum

    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IFeatureSelection
        ReadOnly Property SelectionSet As ISelectionSet
        Sub SelectFeatures(ByVal filter As IQueryFilter, ByVal method As esriSelectionResultEnum, ByVal justOne As Boolean)
    End Interface

    Public Interface IDisplayTable
        ReadOnly Property DisplayTable As ITable
    End Interface

    Public Interface IEnumLayer
        Function [Next]() As ILayer
    End Interface

    Public Interface IMap
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        Function Layers(ByVal uid As Object, ByVal recursive As Boolean) As IEnumLayer
        Sub ClearSelection()
        Property SpatialReference As ISpatialReference
        Property ReferenceScale As Double
    End Interface

    Public Interface IActiveView
        Property Extent As IEnvelope
        ReadOnly Property ScreenDisplay As IScreenDisplay
        Sub Refresh()
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
    End Interface

    Public Interface IActiveViewEvents_Event
        Event ItemAdded(ByVal Item As Object)
    End Interface

    Public Interface IElement
        Property Geometry As IGeometry
    End Interface

    Public Interface IElementProperties
        Property Name As String
    End Interface

    Public Interface ILineElement
        Property Symbol As ILineSymbol
    End Interface
    Public Interface IMarkerElement
        Property Symbol As IMarkerSymbol
    End Interface
    Public Interface IFillShapeElement
        Property Symbol As IFillSymbol
    End Interface
    Public Interface IPolygonElement
    End Interface
    Public Interface ICircleElement
    End Interface
    Public Interface IEllipseElement
    End Interface
    Public Interface IGroupElement
        Sub AddElement(ByVal element As IElement)
    End Interface
    Public Interface IInkGraphic
    End Interface
    Public Interface IPictureElement
    End Interface
    Public Interface IRectangleElement
    End Interface
    Public Interface ITextElement
    End Interface

    Public Interface IGraphicsContainer
        Sub AddElement(ByVal element As IElement, ByVal zorder As Integer)
        Sub DeleteElement(ByVal element As IElement)
        Sub Reset()
        Function [Next]() As IElement
    End Interface

    Public Interface IGraphicsContainerSelect
        ReadOnly Property ElementSelectionCount As Integer
        ReadOnly Property SelectedElement(ByVal index As Integer) As IElement
        Sub SelectElement(ByVal element As IElement)
        Sub UnselectElement(ByVal element As IElement)
        Sub UnselectAllElements()
    End Interface

    Public Interface IMapAdmin2
        Sub FireChangeFeatureClass(ByVal oldClass As ITable, ByVal newClass As ITable)
        Sub FireChangeTable(ByVal oldTable As ITable, ByVal newTable As ITable)
        Sub FireChangeVersion(ByVal oldWorkspace As IFeatureWorkspace, ByVal newVersion As IVersion)
    End Interface

    Public Interface ISelectionEvents
        Sub SelectionChanged()
    End Interface

    Public Class FeatureLayer
        Implements IFeatureLayer, IGeoDataset, IFeatureSelection, IDisplayTable

        Private m_class As IFeatureClass
        Private m_selection As SelectionSet

        Public Property Name As String Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return m_class
            End Get
            Set(ByVal value As IFeatureClass)
                If value Is m_class Then Exit Property
                m_class = value
                m_selection = If(value Is Nothing, Nothing, New SelectionSet(DirectCast(value, FeatureClass)))
            End Set
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return DirectCast(m_class, IGeoDataset).Extent
            End Get
        End Property

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return DirectCast(m_class, IGeoDataset).SpatialReference
            End Get
        End Property

        Public ReadOnly Property DisplayTable As ITable Implements IDisplayTable.DisplayTable
            Get
                Return DirectCast(m_class, ITable)
            End Get
        End Property

        Public ReadOnly Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                Return m_selection
            End Get
        End Property

        ''' <summary>The selected object ids, in order.</summary>
        Public ReadOnly Property SelectedIds As IList(Of Integer)
            Get
                Return If(m_selection Is Nothing, New List(Of Integer), m_selection.Ids.Intersect(DirectCast(m_class, FeatureClass).Oids).ToList())
            End Get
        End Property

        Public Sub SelectFeatures(ByVal filter As IQueryFilter, ByVal method As esriSelectionResultEnum, ByVal justOne As Boolean) Implements IFeatureSelection.SelectFeatures
            Dim found = DirectCast(m_class, FeatureClass).Matching(filter, DirectCast(m_class, FeatureClass).Oids)
            If justOne AndAlso found.Count > 1 Then found = found.Take(1).ToList()
            Select Case method
                Case esriSelectionResultEnum.esriSelectionResultNew
                    m_selection.Ids.Clear()
                    m_selection.Ids.UnionWith(found)
                Case esriSelectionResultEnum.esriSelectionResultAdd
                    m_selection.Ids.UnionWith(found)
                Case esriSelectionResultEnum.esriSelectionResultSubtract
                    m_selection.Ids.ExceptWith(found)
                Case esriSelectionResultEnum.esriSelectionResultAnd
                    m_selection.Ids.IntersectWith(found)
            End Select
        End Sub

        Public Sub ClearSelection()
            If m_selection IsNot Nothing Then m_selection.Ids.Clear()
        End Sub
    End Class

    Public Class EnumLayer
        Implements IEnumLayer
        Private ReadOnly m_layers As List(Of ILayer)
        Private m_index As Integer
        Friend Sub New(ByVal layers As IEnumerable(Of ILayer))
            m_layers = layers.ToList()
        End Sub
        Public Function [Next]() As ILayer Implements IEnumLayer.Next
            If m_index >= m_layers.Count Then Return Nothing
            m_index += 1
            Return m_layers(m_index - 1)
        End Function
    End Class

    Public MustInherit Class ElementBase
        Implements IElement, IElementProperties
        Private m_geometry As IGeometry
        Public Property Geometry As IGeometry Implements IElement.Geometry
            Get
                Return m_geometry
            End Get
            Set(ByVal value As IGeometry)
                m_geometry = If(value Is Nothing, Nothing, DirectCast(DirectCast(value, GeometryBase).Copy(), IGeometry))
            End Set
        End Property
        Public Property Name As String = "" Implements IElementProperties.Name
        Friend MustOverride ReadOnly Property SymbolObject As Object
    End Class

    Public Class LineElement
        Inherits ElementBase
        Implements ILineElement
        Public Property Symbol As ILineSymbol Implements ILineElement.Symbol
        Friend Overrides ReadOnly Property SymbolObject As Object
            Get
                Return Symbol
            End Get
        End Property
    End Class

    Public Class MarkerElement
        Inherits ElementBase
        Implements IMarkerElement
        Public Property Symbol As IMarkerSymbol Implements IMarkerElement.Symbol
        Friend Overrides ReadOnly Property SymbolObject As Object
            Get
                Return Symbol
            End Get
        End Property
    End Class

    Public Class PolygonElement
        Inherits ElementBase
        Implements IFillShapeElement, IPolygonElement
        Public Property Symbol As IFillSymbol Implements IFillShapeElement.Symbol
        Friend Overrides ReadOnly Property SymbolObject As Object
            Get
                Return Symbol
            End Get
        End Property
    End Class

    ''' <summary>Graphics held as one element: its geometry is their envelope, and it is drawn as
    ''' its members.</summary>
    Public Class GroupElement
        Inherits ElementBase
        Implements IGroupElement
        Friend ReadOnly Members As New List(Of IElement)
        Public Sub AddElement(ByVal element As IElement) Implements IGroupElement.AddElement
            Members.Add(element)
            Dim env = If(Geometry Is Nothing, element.Geometry.Envelope, Geometry.Envelope)
            env.Union(element.Geometry.Envelope)
            Geometry = env
        End Sub
        Friend Overrides ReadOnly Property SymbolObject As Object
            Get
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>Collects what changed; Invalidate asks the display to be redrawn.</summary>
    Public Class InvalidArea
        Implements IInvalidArea
        Public ReadOnly Items As New List(Of Object)
        Public Property Display As IScreenDisplay Implements IInvalidArea.Display
        Public Sub Add(ByVal dirtyObject As Object) Implements IInvalidArea.Add
            Items.Add(dirtyObject)
        End Sub
        ''' <summary>
        ''' The screenCache argument and the collected Items are ignored, and the whole display is
        ''' invalidated through IAppDisplay; ArcObjects invalidates only the area that the added
        ''' objects cover.
        ''' </summary>
        Public Sub Invalidate(ByVal screenCache As Short) Implements IInvalidArea.Invalidate
            Dim d = TryCast(Display, IAppDisplay)
            If d IsNot Nothing Then d.Invalidate(Nothing, True, screenCache)
        End Sub
    End Class
    Public Class InvalidAreaClass
        Inherits InvalidArea
    End Class

    ''' <summary>The focus map: its layers, graphics and selection, drawn on the application's display.</summary>
    Public Class Map
        Implements IMap, IActiveView, IGraphicsContainer, IGraphicsContainerSelect, IMapAdmin2, ISelectionEvents, IActiveViewEvents_Event

        Private ReadOnly m_layers As New List(Of ILayer)
        Private ReadOnly m_elements As New List(Of IElement)
        Private ReadOnly m_selectedElements As New List(Of IElement)
        Private m_nextElement As Integer
        Private ReadOnly m_display As ScreenDisplay

        Public Event AfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase)
        ''' <summary>Raised by Refresh and PartialRefresh: the host repaints its window.</summary>
        Public Event RefreshRequested()
        Public Event ItemAdded(ByVal Item As Object) Implements IActiveViewEvents_Event.ItemAdded

        Public Sub New(ByVal display As ScreenDisplay)
            m_display = display
            AddHandler m_display.Invalidated, Sub() Refresh()
        End Sub

        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference
        Public Property ReferenceScale As Double Implements IMap.ReferenceScale

        Public Sub AddLayer(ByVal layer As ILayer)
            m_layers.Add(layer)
            If SpatialReference Is Nothing AndAlso TypeOf layer Is IGeoDataset Then SpatialReference = DirectCast(layer, IGeoDataset).SpatialReference
            RaiseEvent ItemAdded(layer)
        End Sub

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return m_layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_layers(index)
            End Get
        End Property

        ''' <summary>
        ''' Both arguments are ignored and every layer is returned in order; ArcObjects' IMap.Layers
        ''' filters by the UID's layer type and descends into group layers only when recursive is
        ''' True.
        ''' </summary>
        Public Function Layers(ByVal uid As Object, ByVal recursive As Boolean) As IEnumLayer Implements IMap.Layers
            Return New EnumLayer(m_layers)
        End Function

        Public Sub ClearSelection() Implements IMap.ClearSelection
            For Each l In m_layers.OfType(Of FeatureLayer)()
                l.ClearSelection()
            Next
        End Sub

        Public Property Extent As IEnvelope Implements IActiveView.Extent
            Get
                Return m_display.DisplayTransformation.VisibleBounds
            End Get
            Set(ByVal value As IEnvelope)
                m_display.DisplayTransformation.VisibleBounds = value
            End Set
        End Property

        ''' <summary>The union of the layers' extents.</summary>
        Public ReadOnly Property FullExtent As IEnvelope
            Get
                Dim env As New EnvelopeClass() With {.SpatialReference = SpatialReference}
                For Each l In m_layers.OfType(Of IGeoDataset)()
                    Dim e = DirectCast(DirectCast(l.Extent, GeometryBase).Copy(), IEnvelope)
                    e.Project(SpatialReference)
                    env.Union(e)
                Next
                Return env
            End Get
        End Property

        Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return m_display
            End Get
        End Property

        ''' <summary>
        ''' Unlike ArcObjects, which only invalidates the view for a later redraw, with no window
        ''' this draws at once with no Graphics, so nothing is painted and only the AfterDraw
        ''' handlers run; with a window the repaint is left to the host through RefreshRequested.
        ''' </summary>
        Public Sub Refresh() Implements IActiveView.Refresh
            If m_display.Window Is Nothing Then
                Draw(Nothing)
            Else
                RaiseEvent RefreshRequested()
            End If
        End Sub

        ''' <summary>
        ''' Phase, data and envelope are ignored, so each call becomes a full Refresh; ArcObjects
        ''' redraws only the given phase inside the given envelope, or the whole view when the
        ''' envelope is Nothing.
        ''' </summary>
        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
            Refresh()
        End Sub

        ''' <summary>A full redraw: layers, selection and graphics painted plainly (when there is a
        ''' Graphics), AfterDraw raised after each phase.</summary>
        Public Sub Draw(ByVal gr As Graphics)
            m_display.Canvas = gr
            m_display.BeginRedraw()
            Try
                RaiseEvent AfterDraw(m_display, esriViewDrawPhase.esriViewBackground)
                For Each l In m_layers.OfType(Of FeatureLayer)().Where(Function(x) x.Visible)
                    PaintLayer(gr, l, False)
                Next
                RaiseEvent AfterDraw(m_display, esriViewDrawPhase.esriViewGeography)
                For Each l In m_layers.OfType(Of FeatureLayer)().Where(Function(x) x.Visible)
                    PaintLayer(gr, l, True)
                Next
                RaiseEvent AfterDraw(m_display, esriViewDrawPhase.esriViewGeoSelection)
                If gr IsNot Nothing Then
                    For Each e In m_elements.SelectMany(Function(x) If(TypeOf x Is GroupElement, DirectCast(x, GroupElement).Members, New List(Of IElement) From {x})).OfType(Of ElementBase)()
                        If e.Geometry IsNot Nothing Then m_display.Paint(gr, ToMap(e.Geometry), e.SymbolObject)
                    Next
                End If
                RaiseEvent AfterDraw(m_display, esriViewDrawPhase.esriViewGraphics)
                RaiseEvent AfterDraw(m_display, esriViewDrawPhase.esriViewForeground)
            Finally
                m_display.Canvas = Nothing
            End Try
        End Sub

        Private Sub PaintLayer(ByVal gr As Graphics, ByVal l As FeatureLayer, ByVal selected As Boolean)
            If gr Is Nothing OrElse l.FeatureClass Is Nothing Then Exit Sub
            Dim fc = DirectCast(l.FeatureClass, FeatureClass)
            Dim ids = If(selected, l.SelectedIds, fc.Oids)
            ' Layers are painted with fixed colours chosen here, with selections thicker and a
            ' selected polygon drawn as its outline only, not with a renderer as ArcObjects
            ' feature layers are.
            Dim color As New RgbColor() With {.Red = If(selected, 0, 40), .Green = If(selected, 230, 90), .Blue = If(selected, 230, 160)}
            Dim sym As Object
            Select Case fc.ShapeType
                Case esriGeometryType.esriGeometryPolygon
                    sym = New SimpleFillSymbol() With {.Color = New RgbColor() With {.Red = 210, .Green = 225, .Blue = 240}, .Outline = New SimpleLineSymbol() With {.Color = color}}
                    If selected Then sym = New SimpleLineSymbol() With {.Color = color, .Width = 2}
                Case esriGeometryType.esriGeometryPolyline
                    sym = New SimpleLineSymbol() With {.Color = color, .Width = If(selected, 2, 1)}
                Case Else
                    sym = New SimpleMarkerSymbol() With {.Color = color}
            End Select
            For Each oid In ids
                Dim f = fc.GetFeatureOrNothing(oid)
                If f IsNot Nothing AndAlso f.Shape IsNot Nothing AndAlso Not f.Shape.IsEmpty Then
                    Dim g = ToMap(f.Shape)
                    If selected AndAlso fc.ShapeType = esriGeometryType.esriGeometryPolygon Then g = DirectCast(g, GeometryBase).Boundary
                    m_display.Paint(gr, g, sym)
                End If
            Next
        End Sub

        Private Function ToMap(ByVal g As IGeometry) As IGeometry
            Dim c = DirectCast(g, GeometryBase).Copy()
            c.Project(SpatialReference)
            Return c
        End Function

        Public Sub AddElement(ByVal element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            m_elements.Add(element)
        End Sub

        Public Sub DeleteElement(ByVal element As IElement) Implements IGraphicsContainer.DeleteElement
            m_elements.Remove(element)
            m_selectedElements.Remove(element)
        End Sub

        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_nextElement = 0
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If m_nextElement >= m_elements.Count Then Return Nothing
            m_nextElement += 1
            Return m_elements(m_nextElement - 1)
        End Function

        ''' <summary>The graphic elements, in drawing order.</summary>
        Public ReadOnly Property Elements As IList(Of IElement)
            Get
                Return m_elements.AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property ElementSelectionCount As Integer Implements IGraphicsContainerSelect.ElementSelectionCount
            Get
                Return m_selectedElements.Count
            End Get
        End Property

        Public ReadOnly Property SelectedElement(ByVal index As Integer) As IElement Implements IGraphicsContainerSelect.SelectedElement
            Get
                Return m_selectedElements(index)
            End Get
        End Property

        Public Sub SelectElement(ByVal element As IElement) Implements IGraphicsContainerSelect.SelectElement
            If Not m_selectedElements.Contains(element) Then m_selectedElements.Add(element)
        End Sub

        Public Sub UnselectElement(ByVal element As IElement) Implements IGraphicsContainerSelect.UnselectElement
            m_selectedElements.Remove(element)
        End Sub

        Public Sub UnselectAllElements() Implements IGraphicsContainerSelect.UnselectAllElements
            m_selectedElements.Clear()
        End Sub

        ''' <summary>
        ''' These three change events only trigger a redraw, and each layer keeps its current
        ''' FeatureClass; in ArcObjects the IMapAdmin2 change events let layers switch to the new
        ''' table, class or version.
        ''' </summary>
        Public Sub FireChangeFeatureClass(ByVal oldClass As ITable, ByVal newClass As ITable) Implements IMapAdmin2.FireChangeFeatureClass
            Refresh()
        End Sub

        Public Sub FireChangeTable(ByVal oldTable As ITable, ByVal newTable As ITable) Implements IMapAdmin2.FireChangeTable
            Refresh()
        End Sub

        Public Sub FireChangeVersion(ByVal oldWorkspace As IFeatureWorkspace, ByVal newVersion As IVersion) Implements IMapAdmin2.FireChangeVersion
            Refresh()
        End Sub

        Public Sub SelectionChanged() Implements ISelectionEvents.SelectionChanged
            ESRI.ArcGIS.Editor.Editor.NotifySelectionChanged()
            Refresh()
        End Sub
    End Class

End Namespace
