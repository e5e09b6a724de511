' Stand-in for ArcObjects: ESRI.ArcGIS.Display. Drawing is plain GDI+ into the host's map window
' (or nowhere when there is none); every shape drawn is also noted in DrawnShapes. Rubber bands
' and feedbacks take their points from the host (Tracking).
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Display

    Public Enum esriScreenCache
        esriAllScreenCaches = -2
        esriNoScreenCache = -1
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid = 0
    End Enum

    Public Enum esriSimpleMarkerStyle
        esriSMSCircle = 0
        esriSMSSquare = 1
        esriSMSCross = 2
        esriSMSDiamond = 4
    End Enum

    Public Enum esriArrowMarkerStyle
        esriAMSPlain = 0
    End Enum

    ''' <summary>
    ''' This structure has only left and right; the ArcObjects tagRECT also carries top and bottom,
    ''' so DeviceFrame here gives the width alone.
    ''' </summary>
    Public Structure tagRECT
        Public left As Integer
        Public right As Integer
    End Structure

    Public Interface ISymbol
    End Interface
    Public Interface ILineSymbol
    End Interface
    Public Interface IFillSymbol
    End Interface
    Public Interface IMarkerSymbol
    End Interface

    Public Interface IRgbColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
    End Interface

    Public Interface ISimpleLineSymbol
        Property Color As IRgbColor
        Property Style As esriSimpleLineStyle
        Property Width As Double
    End Interface

    Public Interface ISimpleFillSymbol
        Property Color As IRgbColor
        Property Outline As ILineSymbol
    End Interface

    Public Interface ISimpleMarkerSymbol
        Property Angle As Double
        Property Color As IRgbColor
        Property Size As Double
        Property Style As esriSimpleMarkerStyle
    End Interface

    Public Interface IArrowMarkerSymbol
        Property Angle As Double
        Property Color As IRgbColor
        Property Size As Double
        Property Style As esriArrowMarkerStyle
    End Interface

    Public Interface IDisplayTransformation
        ReadOnly Property DeviceFrame As tagRECT
        Property VisibleBounds As IEnvelope
        Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint
        Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef x As Integer, ByRef y As Integer)
    End Interface

    Public Interface IDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
        Sub StartDrawing(ByVal hDC As Integer, ByVal cacheID As Short)
        Sub FinishDrawing()
        Sub SetSymbol(ByVal sym As Object)
        Sub DrawPoint(ByVal g As IGeometry)
        Sub DrawMultipoint(ByVal g As IGeometry)
        Sub DrawPolyline(ByVal g As IGeometry)
        Sub DrawPolygon(ByVal g As IGeometry)
    End Interface

    Public Interface IScreenDisplay
        Inherits IDisplay
        ReadOnly Property hDC As Integer
        ReadOnly Property hWnd As Integer
    End Interface

    Public Interface IAppDisplay
        Inherits IScreenDisplay
        Property ActiveCache As Short
        Sub Invalidate(ByVal rect As IEnvelope, ByVal [erase] As Boolean, ByVal cacheIndex As Short)
    End Interface

    Public Interface IDisplayFeedback
        Property Display As IScreenDisplay
        Sub MoveTo(ByVal point As IPoint)
        Sub Refresh(ByVal hDC As Integer)
    End Interface

    Public Interface INewLineFeedback
        Inherits IDisplayFeedback
        Sub Start(ByVal point As IPoint)
        Sub AddPoint(ByVal point As IPoint)
        Function [Stop]() As IPolyline
    End Interface

    Public Interface INewBezierCurveFeedback
        Inherits IDisplayFeedback
        Sub Start(ByVal point As IPoint)
        Sub AddPoint(ByVal point As IPoint)
        Function [Stop]() As IPolyline
    End Interface

    Public Interface INewPolygonFeedback
        Inherits IDisplayFeedback
        Sub Start(ByVal point As IPoint)
        Sub AddPoint(ByVal point As IPoint)
        Function [Stop]() As IPolygon
    End Interface

    Public Interface INewCircleFeedback
        Inherits IDisplayFeedback
        Sub Start(ByVal point As IPoint)
        Function [Stop]() As ICircularArc
    End Interface

    Public Interface IRubberBand
        Function TrackNew(ByVal display As IScreenDisplay, ByVal sym As ISymbol) As IGeometry
    End Interface

    Public Interface IAnchorPoint
        Property Symbol As ISymbol
        Sub Draw(ByVal display As IScreenDisplay)
        Sub MoveTo(ByVal point As IPoint, ByVal display As IScreenDisplay)
        Function HitTest(ByVal point As IPoint, ByVal tolerance As Double) As Boolean
    End Interface

    Public Class RgbColor
        Implements IRgbColor
        Public Property Red As Integer Implements IRgbColor.Red
        Public Property Green As Integer Implements IRgbColor.Green
        Public Property Blue As Integer Implements IRgbColor.Blue
        Friend Function ToColor() As Color
            Return Color.FromArgb(Red And 255, Green And 255, Blue And 255)
        End Function
        Friend Shared Function ColorOf(ByVal c As IRgbColor, ByVal fallback As Color) As Color
            Return If(c Is Nothing, fallback, DirectCast(c, RgbColor).ToColor())
        End Function
    End Class
    Public Class RgbColorClass
        Inherits RgbColor
    End Class

    Public Class SimpleLineSymbol
        Implements ISimpleLineSymbol, ILineSymbol, ISymbol
        Public Property Color As IRgbColor Implements ISimpleLineSymbol.Color
        Public Property Style As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
        Public Property Width As Double = 1 Implements ISimpleLineSymbol.Width
    End Class
    Public Class SimpleLineSymbolClass
        Inherits SimpleLineSymbol
    End Class

    Public Class SimpleFillSymbol
        Implements ISimpleFillSymbol, IFillSymbol, ISymbol
        Public Property Color As IRgbColor Implements ISimpleFillSymbol.Color
        Public Property Outline As ILineSymbol Implements ISimpleFillSymbol.Outline
    End Class
    Public Class SimpleFillSymbolClass
        Inherits SimpleFillSymbol
    End Class

    Public Class SimpleMarkerSymbol
        Implements ISimpleMarkerSymbol, IMarkerSymbol, ISymbol
        Public Property Angle As Double Implements ISimpleMarkerSymbol.Angle
        Public Property Color As IRgbColor Implements ISimpleMarkerSymbol.Color
        Public Property Size As Double = 8 Implements ISimpleMarkerSymbol.Size
        Public Property Style As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
    End Class

    Public Class ArrowMarkerSymbol
        Implements IArrowMarkerSymbol, IMarkerSymbol, ISymbol
        ''' <summary>Degrees counter-clockwise from east, the way the arrow points.</summary>
        Public Property Angle As Double Implements IArrowMarkerSymbol.Angle
        Public Property Color As IRgbColor Implements IArrowMarkerSymbol.Color
        Public Property Size As Double = 8 Implements IArrowMarkerSymbol.Size
        Public Property Style As esriArrowMarkerStyle Implements IArrowMarkerSymbol.Style
    End Class

    ''' <summary>Maps the visible bounds onto the window's pixels at one scale for x and y.</summary>
    Public Class DisplayTransformation
        Implements IDisplayTransformation

        Private ReadOnly m_display As ScreenDisplay
        Private m_bounds As New EnvelopeClass()

        Friend Sub New(ByVal display As ScreenDisplay)
            m_display = display
            m_bounds.PutCoords(0, 0, 100, 100)
        End Sub

        Public ReadOnly Property DeviceFrame As tagRECT Implements IDisplayTransformation.DeviceFrame
            Get
                Dim size = m_display.PixelSize
                Return New tagRECT With {.left = 0, .right = size.Width}
            End Get
        End Property

        ''' <summary>Map units per pixel.</summary>
        Public ReadOnly Property Scale As Double
            Get
                Dim size = m_display.PixelSize
                Return Math.Max(Math.Max(m_bounds.Width / size.Width, m_bounds.Height / size.Height), 0.000000001)
            End Get
        End Property

        Public Property VisibleBounds As IEnvelope Implements IDisplayTransformation.VisibleBounds
            Get
                Dim size = m_display.PixelSize, s = Scale
                Dim c = m_bounds.Centroid
                Dim env As New EnvelopeClass() With {.SpatialReference = m_bounds.SpatialReference}
                env.PutCoords(c.X - s * size.Width / 2, c.Y - s * size.Height / 2, c.X + s * size.Width / 2, c.Y + s * size.Height / 2)
                Return env
            End Get
            Set(ByVal value As IEnvelope)
                If value Is Nothing OrElse value.IsEmpty Then Exit Property
                m_bounds = DirectCast(DirectCast(value, EnvelopeClass).Copy(), EnvelopeClass)
                If m_bounds.Width = 0 AndAlso m_bounds.Height = 0 Then m_bounds.Expand(50, 50, False)
            End Set
        End Property

        Public Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
            Dim size = m_display.PixelSize, s = Scale, c = m_bounds.Centroid
            Dim p As New Point() With {.SpatialReference = m_bounds.SpatialReference}
            p.PutCoords(c.X + (x - size.Width / 2) * s, c.Y - (y - size.Height / 2) * s)
            Return p
        End Function

        Public Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef x As Integer, ByRef y As Integer) Implements IDisplayTransformation.FromMapPoint
            Dim size = m_display.PixelSize, s = Scale, c = m_bounds.Centroid
            x = CInt(Math.Round(size.Width / 2 + (mapPoint.X - c.X) / s))
            y = CInt(Math.Round(size.Height / 2 - (mapPoint.Y - c.Y) / s))
        End Sub
    End Class

    ''' <summary>The map window's display. The host hands it the window and, while painting, the
    ''' Graphics to paint on.</summary>
    Public Class ScreenDisplay
        Implements IAppDisplay

        Private ReadOnly m_transformation As DisplayTransformation
        Private m_symbol As Object
        Private m_temp As Graphics
        ''' <summary>The host's map window (Nothing: draw nowhere).</summary>
        Public Property Window As Control
        ''' <summary>Set by the host while it paints the window.</summary>
        Public Property Canvas As Graphics
        ''' <summary>Every shape drawn since the last full redraw, with its symbol.</summary>
        Public ReadOnly DrawnShapes As New List(Of KeyValuePair(Of IGeometry, Object))
        ''' <summary>Raised by Invalidate: the host repaints.</summary>
        Public Event Invalidated()

        Public Sub New()
            m_transformation = New DisplayTransformation(Me)
        End Sub

        Friend ReadOnly Property PixelSize As Size
            Get
                If Window Is Nothing OrElse Window.ClientSize.Width < 1 OrElse Window.ClientSize.Height < 1 Then Return New Size(800, 600)
                Return Window.ClientSize
            End Get
        End Property

        Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IDisplay.DisplayTransformation
            Get
                Return m_transformation
            End Get
        End Property

        ''' <summary>
        ''' Always 0, even while drawing; ArcObjects returns the device context of the display, and
        ''' here drawing goes instead to Canvas or to a Graphics made from Window.
        ''' </summary>
        Public ReadOnly Property hDC As Integer Implements IScreenDisplay.hDC
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property hWnd As Integer Implements IScreenDisplay.hWnd
            Get
                Return If(Window Is Nothing, 0, Window.Handle.ToInt32())
            End Get
        End Property

        ''' <summary>
        ''' Only stored: this display keeps no screen caches, unlike the ArcObjects display, whose
        ''' ActiveCache picks the cache that drawing goes to.
        ''' </summary>
        Public Property ActiveCache As Short Implements IAppDisplay.ActiveCache

        ''' <summary>
        ''' hDC and cacheID are ignored: shapes go to the host's Canvas when it is set, otherwise to
        ''' a temporary Graphics created from the window, which FinishDrawing disposes; ArcObjects
        ''' draws into the given device context and cache.
        ''' </summary>
        Public Sub StartDrawing(ByVal hDC As Integer, ByVal cacheID As Short) Implements IDisplay.StartDrawing
            If Canvas Is Nothing AndAlso m_temp Is Nothing AndAlso Window IsNot Nothing AndAlso Window.IsHandleCreated Then m_temp = Window.CreateGraphics()
        End Sub

        Public Sub FinishDrawing() Implements IDisplay.FinishDrawing
            If m_temp IsNot Nothing Then m_temp.Dispose()
            m_temp = Nothing
        End Sub

        Public Sub SetSymbol(ByVal sym As Object) Implements IDisplay.SetSymbol
            m_symbol = sym
        End Sub

        ''' <summary>
        ''' rect, erase and cacheIndex are ignored and the whole map is redrawn through the
        ''' Invalidated event, which Map handles with Refresh; ArcObjects invalidates only the given
        ''' rectangle of the given cache, or everything when rect is Nothing.
        ''' </summary>
        Public Sub Invalidate(ByVal rect As IEnvelope, ByVal [erase] As Boolean, ByVal cacheIndex As Short) Implements IAppDisplay.Invalidate
            RaiseEvent Invalidated()
        End Sub

        ''' <summary>Starts a full redraw: forgets what was drawn.</summary>
        Public Sub BeginRedraw()
            DrawnShapes.Clear()
        End Sub

        Public Sub DrawPoint(ByVal g As IGeometry) Implements IDisplay.DrawPoint
            Draw(g)
        End Sub
        Public Sub DrawMultipoint(ByVal g As IGeometry) Implements IDisplay.DrawMultipoint
            Draw(g)
        End Sub
        Public Sub DrawPolyline(ByVal g As IGeometry) Implements IDisplay.DrawPolyline
            Draw(g)
        End Sub
        Public Sub DrawPolygon(ByVal g As IGeometry) Implements IDisplay.DrawPolygon
            Draw(g)
        End Sub

        ''' <summary>Draws a shape (in map units) with the current symbol.</summary>
        Public Sub Draw(ByVal g As IGeometry)
            If g Is Nothing OrElse g.IsEmpty Then Exit Sub
            DrawnShapes.Add(New KeyValuePair(Of IGeometry, Object)(DirectCast(DirectCast(g, GeometryBase).Copy(), IGeometry), m_symbol))
            Dim gr = If(Canvas, m_temp)
            If gr IsNot Nothing Then Paint(gr, g, m_symbol)
        End Sub

        ''' <summary>Paints one shape on a Graphics with a symbol (or plain black).</summary>
        Public Sub Paint(ByVal gr As Graphics, ByVal g As IGeometry, ByVal sym As Object)
            Dim nts = DirectCast(g, GeometryBase).ToNts()
            Dim toPixel = Function(c As NetTopologySuite.Geometries.Coordinate) As PointF
                              Dim x, y As Integer
                              m_transformation.FromMapPoint(New Point() With {.X = c.X, .Y = c.Y}, x, y)
                              Return New PointF(x, y)
                          End Function
            Dim lineColor = Color.Black, fillColor = Color.Empty, width As Single = 1, size As Single = 6
            If TypeOf sym Is SimpleLineSymbol Then
                Dim s = DirectCast(sym, SimpleLineSymbol)
                lineColor = RgbColor.ColorOf(s.Color, Color.Black) : width = CSng(Math.Max(1, s.Width))
            ElseIf TypeOf sym Is SimpleFillSymbol Then
                Dim s = DirectCast(sym, SimpleFillSymbol)
                fillColor = RgbColor.ColorOf(s.Color, Color.Gray)
                Dim o = TryCast(s.Outline, SimpleLineSymbol)
                If o IsNot Nothing Then lineColor = RgbColor.ColorOf(o.Color, Color.Black)
            ElseIf TypeOf sym Is SimpleMarkerSymbol Then
                Dim s = DirectCast(sym, SimpleMarkerSymbol)
                lineColor = RgbColor.ColorOf(s.Color, Color.Black) : size = CSng(Math.Max(2, s.Size))
            ElseIf TypeOf sym Is ArrowMarkerSymbol Then
                Dim s = DirectCast(sym, ArrowMarkerSymbol)
                lineColor = RgbColor.ColorOf(s.Color, Color.Black) : size = CSng(Math.Max(2, s.Size))
            End If
            Using pen As New Pen(lineColor, width), brush As New SolidBrush(If(fillColor.IsEmpty, lineColor, fillColor))
                For i = 0 To nts.NumGeometries - 1
                    Dim part = nts.GetGeometryN(i)
                    If TypeOf part Is NetTopologySuite.Geometries.Point Then
                        Dim p = toPixel(part.Coordinate)
                        If TypeOf sym Is ArrowMarkerSymbol Then
                            Dim a = -DirectCast(sym, ArrowMarkerSymbol).Angle * Math.PI / 180
                            Dim corner = Function(t As Double, r As Double) New PointF(CSng(p.X + r * Math.Cos(a + t)), CSng(p.Y + r * Math.Sin(a + t)))
                            gr.FillPolygon(brush, {corner(0, size), corner(2.5, size * 0.6), corner(-2.5, size * 0.6)})
                        Else
                            gr.FillEllipse(brush, p.X - size / 2, p.Y - size / 2, size, size)
                        End If
                    ElseIf TypeOf part Is NetTopologySuite.Geometries.Polygon Then
                        Using path As New Drawing2D.GraphicsPath(Drawing2D.FillMode.Alternate)
                            Dim poly = DirectCast(part, NetTopologySuite.Geometries.Polygon)
                            path.AddPolygon(poly.ExteriorRing.Coordinates.Select(toPixel).ToArray())
                            For Each hole In poly.InteriorRings
                                path.AddPolygon(hole.Coordinates.Select(toPixel).ToArray())
                            Next
                            If Not fillColor.IsEmpty Then gr.FillPath(brush, path)
                            gr.DrawPath(pen, path)
                        End Using
                    ElseIf part.NumPoints > 1 Then
                        ' Vertices with NaN coordinates have no place on the screen.
                        Dim pixels = part.Coordinates.Where(Function(c) Not Double.IsNaN(c.X) AndAlso Not Double.IsNaN(c.Y)).Select(toPixel).ToArray()
                        If pixels.Length > 1 Then gr.DrawLines(pen, pixels)
                    End If
                Next
            End Using
        End Sub
    End Class

    ''' <summary>Where rubber bands and interactive tracking get their points from.</summary>
    Public NotInheritable Class Tracking
        Private Sub New()
        End Sub
        ''' <summary>A drag given in map units by the host session (tests): the next TrackNew takes it.</summary>
        Public Shared Pending As List(Of IPoint)
        ''' <summary>The host window's tracker: follows the mouse until release and returns the points.</summary>
        Public Shared Interactive As Func(Of IScreenDisplay, List(Of IPoint))

        ''' <summary>
        ''' Rubber bands here never track the mouse themselves, unlike ArcObjects' TrackNew, which
        ''' runs its own mouse loop on the display: a Pending drag is used once and cleared,
        ''' otherwise the Interactive delegate is asked, and no points or an empty list make
        ''' TrackNew return Nothing.
        ''' </summary>
        Friend Shared Function Take(ByVal display As IScreenDisplay) As List(Of IPoint)
            Dim pts = Pending
            Pending = Nothing
            If pts Is Nothing AndAlso Interactive IsNot Nothing Then pts = Interactive(display)
            If pts Is Nothing OrElse pts.Count = 0 Then Return Nothing
            Return pts
        End Function
    End Class

    Public Class RubberEnvelope
        Implements IRubberBand
        Public Function TrackNew(ByVal display As IScreenDisplay, ByVal sym As ISymbol) As IGeometry Implements IRubberBand.TrackNew
            Dim pts = Tracking.Take(display)
            If pts Is Nothing Then Return Nothing
            Dim a = pts(0), b = pts(pts.Count - 1)
            Dim env As New EnvelopeClass() With {.SpatialReference = a.SpatialReference}
            env.PutCoords(a.X, a.Y, b.X, b.Y)
            Return env
        End Function
    End Class
    Public Class RubberEnvelopeClass
        Inherits RubberEnvelope
    End Class

    Public Class RubberLine
        Implements IRubberBand
        Public Function TrackNew(ByVal display As IScreenDisplay, ByVal sym As ISymbol) As IGeometry Implements IRubberBand.TrackNew
            Dim pts = Tracking.Take(display)
            If pts Is Nothing Then Return Nothing
            Dim line As New Polyline() With {.SpatialReference = pts(0).SpatialReference}
            For Each p In pts
                line.AddPoint(p)
            Next
            Return line
        End Function
    End Class

    Public Class RubberPolygon
        Implements IRubberBand
        Public Function TrackNew(ByVal display As IScreenDisplay, ByVal sym As ISymbol) As IGeometry Implements IRubberBand.TrackNew
            Dim pts = Tracking.Take(display)
            If pts Is Nothing Then Return Nothing
            Dim poly As New Polygon() With {.SpatialReference = pts(0).SpatialReference}
            For Each p In pts
                poly.AddPoint(p)
            Next
            poly.Simplify()
            Return poly
        End Function
    End Class

    Public Class RubberCircleClass
        Implements IRubberBand
        Public Function TrackNew(ByVal display As IScreenDisplay, ByVal sym As ISymbol) As IGeometry Implements IRubberBand.TrackNew
            Dim pts = Tracking.Take(display)
            If pts Is Nothing Then Return Nothing
            Dim c = pts(0), e = pts(pts.Count - 1)
            Dim arc As New CircularArc()
            arc.ConstructCircle(c, Math.Sqrt((e.X - c.X) ^ 2 + (e.Y - c.Y) ^ 2), False)
            Return arc
        End Function
    End Class

    ''' <summary>What the sketch feedbacks share: the display and the points given so far.</summary>
    Public MustInherit Class FeedbackBase
        Implements IDisplayFeedback
        Protected ReadOnly Points As New List(Of IPoint)
        Protected Current As IPoint
        Public Property Display As IScreenDisplay Implements IDisplayFeedback.Display
        ''' <summary>
        ''' Only the point is kept and nothing is drawn, whereas ArcObjects feedbacks redraw the
        ''' rubber shape on their Display as the mouse moves.
        ''' </summary>
        Public Overridable Sub MoveTo(ByVal point As IPoint) Implements IDisplayFeedback.MoveTo
            Current = point
        End Sub
        ''' <summary>
        ''' Empty, unlike ArcObjects, where Refresh redraws the feedback on the given device
        ''' context.
        ''' </summary>
        Public Sub Refresh(ByVal hDC As Integer) Implements IDisplayFeedback.Refresh
        End Sub
        Public Sub Start(ByVal point As IPoint)
            Points.Clear()
            Points.Add(point)
            Current = point
        End Sub
        Public Sub AddPoint(ByVal point As IPoint)
            Points.Add(point)
        End Sub
        Protected Function Build(Of T As {Polycurve, New})() As T
            Dim g As New T()
            For Each p In Points
                g.AddPoint(p)
            Next
            If Points.Count > 0 Then g.SpatialReference = Points(0).SpatialReference
            Points.Clear()
            Return g
        End Function
    End Class

    Public Class NewLineFeedback
        Inherits FeedbackBase
        Implements INewLineFeedback
        Public Overloads Sub Start(ByVal point As IPoint) Implements INewLineFeedback.Start
            MyBase.Start(point)
        End Sub
        Public Overloads Sub AddPoint(ByVal point As IPoint) Implements INewLineFeedback.AddPoint
            MyBase.AddPoint(point)
        End Sub
        Public Function [Stop]() As IPolyline Implements INewLineFeedback.Stop
            Return Build(Of Polyline)()
        End Function
    End Class
    Public Class NewLineFeedbackClass
        Inherits NewLineFeedback
    End Class

    Public Class NewBezierCurveFeedbackClass
        Inherits FeedbackBase
        Implements INewBezierCurveFeedback
        Public Overloads Sub Start(ByVal point As IPoint) Implements INewBezierCurveFeedback.Start
            MyBase.Start(point)
        End Sub
        Public Overloads Sub AddPoint(ByVal point As IPoint) Implements INewBezierCurveFeedback.AddPoint
            MyBase.AddPoint(point)
        End Sub
        ''' <summary>The curve through the points: a cubic Bezier span between each two neighbours,
        ''' its control points set a sixth of the way along the neighbours' chords, held as vertices
        ''' (eight to a span).</summary>
        Public Function [Stop]() As IPolyline Implements INewBezierCurveFeedback.Stop
            Dim pts = Points.ToList(), curve = Build(Of Polyline)()
            If pts.Count < 3 Then Return curve
            curve.RemovePoints(0, curve.PointCount)
            curve.AddPoint(pts(0))
            For i = 0 To pts.Count - 2
                Dim p0 = pts(Math.Max(i - 1, 0)), p1 = pts(i), p2 = pts(i + 1), p3 = pts(Math.Min(i + 2, pts.Count - 1))
                Dim c1x = p1.X + (p2.X - p0.X) / 6, c1y = p1.Y + (p2.Y - p0.Y) / 6, c2x = p2.X - (p3.X - p1.X) / 6, c2y = p2.Y - (p3.Y - p1.Y) / 6
                ' The curve is held as eight straight pieces per span, where the ArcObjects
                ' feedback returns Bezier curve segments; with fewer than three points the plain
                ' polyline through the points is returned instead.
                For k = 1 To 8
                    Dim t = k / 8, u = 1 - t
                    Dim p As New ESRI.ArcGIS.Geometry.Point()
                    p.PutCoords(u ^ 3 * p1.X + 3 * u * u * t * c1x + 3 * u * t * t * c2x + t ^ 3 * p2.X, u ^ 3 * p1.Y + 3 * u * u * t * c1y + 3 * u * t * t * c2y + t ^ 3 * p2.Y)
                    curve.AddPoint(p)
                Next
            Next
            Return curve
        End Function
    End Class

    Public Class NewPolygonFeedback
        Inherits FeedbackBase
        Implements INewPolygonFeedback
        Public Overloads Sub Start(ByVal point As IPoint) Implements INewPolygonFeedback.Start
            MyBase.Start(point)
        End Sub
        Public Overloads Sub AddPoint(ByVal point As IPoint) Implements INewPolygonFeedback.AddPoint
            MyBase.AddPoint(point)
        End Sub
        ''' <summary>The sketched ring, closed and as drawn; a tool that needs a simple polygon
        ''' simplifies it itself.</summary>
        Public Function [Stop]() As IPolygon Implements INewPolygonFeedback.Stop
            Dim g = Build(Of Polygon)()
            For Each part In g.Parts.OfType(Of Ring)()
                part.Coords = part.Closed().ToList()
            Next
            Return g
        End Function
    End Class
    Public Class NewPolygonFeedbackClass
        Inherits NewPolygonFeedback
    End Class

    Public Class NewCircleFeedback
        Inherits FeedbackBase
        Implements INewCircleFeedback
        Public Overloads Sub Start(ByVal point As IPoint) Implements INewCircleFeedback.Start
            MyBase.Start(point)
        End Sub
        Public Function [Stop]() As ICircularArc Implements INewCircleFeedback.Stop
            If Points.Count = 0 Then Return Nothing
            Dim c = Points(0), e = If(Current, c)
            Dim arc As New CircularArc()
            arc.ConstructCircle(c, Math.Sqrt((e.X - c.X) ^ 2 + (e.Y - c.Y) ^ 2), False)
            Points.Clear()
            Return arc
        End Function
    End Class

    Public Class GroupFeedback
        Implements IDisplayFeedback, ISet
        Private ReadOnly m_items As New List(Of Object)
        Private m_display As IScreenDisplay
        Public Property Display As IScreenDisplay Implements IDisplayFeedback.Display
            Get
                Return m_display
            End Get
            Set(ByVal value As IScreenDisplay)
                m_display = value
                For Each f In m_items.OfType(Of IDisplayFeedback)()
                    f.Display = value
                Next
            End Set
        End Property
        Public Sub MoveTo(ByVal point As IPoint) Implements IDisplayFeedback.MoveTo
            For Each f In m_items.OfType(Of IDisplayFeedback)()
                f.MoveTo(point)
            Next
        End Sub
        ''' <summary>
        ''' Empty like the other feedbacks here, so member feedbacks are not refreshed, unlike
        ''' ArcObjects, where Refresh redraws them.
        ''' </summary>
        Public Sub Refresh(ByVal hDC As Integer) Implements IDisplayFeedback.Refresh
        End Sub
        Public Sub Add(ByVal unk As Object) Implements ISet.Add
            m_items.Add(unk)
        End Sub
    End Class

    Public Class AnchorPoint
        Implements IAnchorPoint
        Private m_point As IPoint
        Public Property Symbol As ISymbol Implements IAnchorPoint.Symbol
        Public Sub Draw(ByVal display As IScreenDisplay) Implements IAnchorPoint.Draw
            If m_point Is Nothing Then Exit Sub
            display.SetSymbol(Symbol)
            display.DrawPoint(m_point)
        End Sub
        Public Sub MoveTo(ByVal point As IPoint, ByVal display As IScreenDisplay) Implements IAnchorPoint.MoveTo
            m_point = DirectCast(DirectCast(point, GeometryBase).Copy(), IPoint)
        End Sub
        Public Function HitTest(ByVal point As IPoint, ByVal tolerance As Double) As Boolean Implements IAnchorPoint.HitTest
            Return m_point IsNot Nothing AndAlso Math.Sqrt((point.X - m_point.X) ^ 2 + (point.Y - m_point.Y) ^ 2) <= tolerance
        End Function
    End Class

End Namespace
