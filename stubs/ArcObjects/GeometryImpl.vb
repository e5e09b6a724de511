' Stand-in for ArcObjects: the ESRI.ArcGIS.Geometry classes. Vertices are held as plain
' coordinates; topological, relational and proximity operators are handed on to NetTopologySuite.
Imports NG = NetTopologySuite.Geometries
Imports NetTopologySuite.LinearReferencing
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>What every stand-in geometry shares: its spatial reference, projection and the
    ''' operators computed by NetTopologySuite.</summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry, ITopologicalOperator2, IRelationalOperator, IProximityOperator, IClone
        Implements ITransform2D

        Friend Shared ReadOnly Factory As New NG.GeometryFactory()
        Private m_sr As ISpatialReference
        ''' <summary>
        ''' Nothing in this stub clears this flag when vertices are added, moved or removed, so it
        ''' stays True after a later edit. ArcObjects resets IsKnownSimple to False once the
        ''' geometry is modified.
        ''' </summary>
        Private m_knownSimple As Boolean

        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        ''' <summary>The shape as a NetTopologySuite geometry (rings closed, holes found by nesting).</summary>
        Public MustOverride Function ToNts() As NG.Geometry
        ''' <summary>Replaces every vertex by what f makes of it.</summary>
        Friend MustOverride Sub MapCoordinates(ByVal f As Func(Of NG.Coordinate, NG.Coordinate))
        ''' <summary>A deep copy with the same spatial reference.</summary>
        Public MustOverride Function Copy() As GeometryBase

        Public Overridable ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim env As New EnvelopeClass()
                If Not IsEmpty Then
                    Dim e = ToNts().EnvelopeInternal
                    env.PutCoords(e.MinX, e.MinY, e.MaxX, e.MaxY)
                End If
                env.SpatialReference = m_sr
                Return env
            End Get
        End Property

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return m_sr
            End Get
            Set(ByVal value As ISpatialReference)
                m_sr = value
            End Set
        End Property

        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Dim t = SpatialReferences.Transformation(m_sr, newReferenceSystem)
            If t IsNot Nothing AndAlso Not IsEmpty Then MapCoordinates(t)
            m_sr = newReferenceSystem
        End Sub

        Public Overridable ReadOnly Property Boundary As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Return FromNts(ToNts().Boundary, esriGeometryType.esriGeometryPolyline, m_sr)
            End Get
        End Property

        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return FromNts(ToNts().Buffer(distance), esriGeometryType.esriGeometryPolygon, m_sr)
        End Function

        ''' <summary>
        ''' Kinds that do not override Simplify, such as a multipoint, keep every vertex here; the
        ''' call only sets the known-simple flag. ArcObjects' Simplify rewrites the shape, and for a
        ''' multipoint it drops duplicate points.
        ''' </summary>
        Public Overridable Sub Simplify() Implements ITopologicalOperator.Simplify
            m_knownSimple = True
        End Sub

        Public Property IsKnownSimple As Boolean Implements ITopologicalOperator2.IsKnownSimple
            Get
                Return m_knownSimple
            End Get
            Set(ByVal value As Boolean)
                m_knownSimple = value
            End Set
        End Property

        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            If IsEmpty OrElse other Is Nothing OrElse other.IsEmpty Then Return False
            Return ToNts().Covers(NtsOf(other))
        End Function

        Public Function ReturnDistance(ByVal other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Return ToNts().Distance(NtsOf(other))
        End Function

        ''' <summary>
        ''' The extension argument is ignored here, so the nearest point never lies on an extension
        ''' of an end segment. ArcObjects can extend the ends as that argument asks.
        ''' </summary>
        Public Function ReturnNearestPoint(ByVal p As IPoint, ByVal extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Return Point.At(NetTopologySuite.Operation.Distance.DistanceOp.NearestPoints(ToNts(), NtsOf(p))(0), m_sr)
        End Function

        Public Function Within(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Within
            Return Not IsEmpty AndAlso NtsOf(other).Covers(ToNts())
        End Function
        Public Function Disjoint(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Return IsEmpty OrElse other.IsEmpty OrElse ToNts().Disjoint(NtsOf(other))
        End Function
        Public Function SameShape(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Equals
            If IsEmpty OrElse other Is Nothing OrElse other.IsEmpty Then Return IsEmpty AndAlso other IsNot Nothing AndAlso other.IsEmpty
            Return ToNts().EqualsTopologically(NtsOf(other))
        End Function

        Public Overridable ReadOnly Property IsSimple As Boolean Implements ITopologicalOperator.IsSimple
            Get
                Dim g = ToNts()
                Return If(g.Dimension = NG.Dimension.Surface, g.IsValid, g.IsSimple)
            End Get
        End Property

        ''' <summary>The kind a result of this geometry's kind is (points gather into a multipoint,
        ''' an envelope is an area, a path a line, a ring an area).</summary>
        Private ReadOnly Property ResultKind As esriGeometryType
            Get
                Select Case GeometryType
                    Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint : Return esriGeometryType.esriGeometryMultipoint
                    Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryEnvelope, esriGeometryType.esriGeometryRing : Return esriGeometryType.esriGeometryPolygon
                    Case Else : Return esriGeometryType.esriGeometryPolyline
                End Select
            End Get
        End Property

        Public Function Union(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Return FromNts(ToNts().Union(NtsOf(other)), ResultKind, m_sr)
        End Function

        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Dim kind = esriGeometryType.esriGeometryPolygon
            If resultDimension = esriGeometryDimension.esriGeometry0Dimension Then kind = esriGeometryType.esriGeometryMultipoint
            If resultDimension = esriGeometryDimension.esriGeometry1Dimension Then kind = esriGeometryType.esriGeometryPolyline
            Dim r = ToNts().Intersection(NtsOf(other))
            If kind = esriGeometryType.esriGeometryMultipoint Then r = Factory.CreateMultiPointFromCoords(r.Coordinates.Distinct().ToArray())
            Return FromNts(r, kind, m_sr)
        End Function

        Public Function Difference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Return FromNts(ToNts().Difference(NtsOf(other)), ResultKind, m_sr)
        End Function

        Public Function SymmetricDifference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.SymmetricDifference
            Return FromNts(ToNts().SymmetricDifference(NtsOf(other)), ResultKind, m_sr)
        End Function

        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Dim h = ToNts().ConvexHull()
            Dim kind = If(h.Dimension = NG.Dimension.Surface, esriGeometryType.esriGeometryPolygon, If(h.Dimension = NG.Dimension.Curve, esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPoint))
            Return FromNts(h, kind, m_sr)
        End Function

        ''' <summary>Splits the shape by a line into what lies left and right of it (an error when
        ''' the line does not split it).</summary>
        Public Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry) Implements ITopologicalOperator.Cut
            Dim shape = ToNts(), blade = NtsOf(cutter)
            Dim pieces As New List(Of NG.Geometry)
            If shape.Dimension = NG.Dimension.Surface Then
                Dim polygonizer As New NetTopologySuite.Operation.Polygonize.Polygonizer()
                polygonizer.Add(shape.Boundary.Union(blade))
                For Each piece In polygonizer.GetPolygons()
                    If shape.Contains(piece.InteriorPoint) Then pieces.Add(piece)
                Next
            Else
                Dim noded = shape.Difference(blade)
                For i = 0 To noded.NumGeometries - 1
                    pieces.Add(noded.GetGeometryN(i))
                Next
            End If
            If pieces.Count < 2 Then Throw New InvalidOperationException("The cutter does not split the shape")
            Dim lefts As New List(Of NG.Geometry), rights As New List(Of NG.Geometry)
            For Each piece In pieces
                If SideOf(blade, If(shape.Dimension = NG.Dimension.Surface, piece.InteriorPoint.Coordinate, piece.Coordinates(piece.NumPoints \ 2))) > 0 Then lefts.Add(piece) Else rights.Add(piece)
            Next
            If lefts.Count = 0 OrElse rights.Count = 0 Then Throw New InvalidOperationException("The cutter does not split the shape")
            leftGeom = FromNts(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(lefts), ResultKind, m_sr)
            rightGeom = FromNts(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(rights), ResultKind, m_sr)
        End Sub

        ''' <summary>Positive when c lies left of the nearest segment of the line, negative when right.</summary>
        Friend Shared Function SideOf(ByVal line As NG.Geometry, ByVal c As NG.Coordinate) As Double
            Dim best = Double.MaxValue, side As Double = 0
            For i = 0 To line.NumGeometries - 1
                Dim pts = line.GetGeometryN(i).Coordinates
                For k = 1 To pts.Length - 1
                    Dim seg As New NG.LineSegment(pts(k - 1), pts(k))
                    Dim d = seg.Distance(c)
                    If d < best Then
                        best = d
                        side = (pts(k).X - pts(k - 1).X) * (c.Y - pts(k - 1).Y) - (pts(k).Y - pts(k - 1).Y) * (c.X - pts(k - 1).X)
                    End If
                Next
            Next
            Return side
        End Function

        Public Function Clone() As IClone Implements IClone.Clone
            Return Copy()
        End Function

        Public Sub Move(ByVal dx As Double, ByVal dy As Double) Implements ITransform2D.Move
            MapCoordinates(Function(c) New NG.Coordinate(c.X + dx, c.Y + dy))
        End Sub

        ''' <summary>The NetTopologySuite form of any stand-in geometry.</summary>
        Public Shared Function NtsOf(ByVal g As IGeometry) As NG.Geometry
            Return DirectCast(g, GeometryBase).ToNts()
        End Function

        ''' <summary>Builds a stand-in geometry of the given kind from a NetTopologySuite result.</summary>
        Public Shared Function FromNts(ByVal g As NG.Geometry, ByVal kind As esriGeometryType, ByVal sr As ISpatialReference) As GeometryBase
            Dim result As GeometryBase
            Select Case kind
                Case esriGeometryType.esriGeometryPoint
                    Dim p As New Point()
                    If g IsNot Nothing AndAlso Not g.IsEmpty Then p.PutCoords(g.Coordinate.X, g.Coordinate.Y)
                    result = p
                Case esriGeometryType.esriGeometryMultipoint
                    Dim mp As New Multipoint()
                    If g IsNot Nothing Then
                        For Each c In g.Coordinates
                            mp.Coords.Add(c.Copy())
                        Next
                    End If
                    result = mp
                Case esriGeometryType.esriGeometryPolygon
                    Dim pg As New Polygon()
                    For Each poly In Components(Of NG.Polygon)(g)
                        pg.Parts.Add(New Ring(Oriented(poly.ExteriorRing.Coordinates, False)))
                        For Each hole In poly.InteriorRings
                            pg.Parts.Add(New Ring(Oriented(hole.Coordinates, True)))
                        Next
                    Next
                    result = pg
                Case Else
                    Dim pl As New Polyline()
                    If g IsNot Nothing Then
                        For Each line In Components(Of NG.LineString)(g)
                            If line.NumPoints > 1 Then pl.Parts.Add(New Path(line.Coordinates))
                        Next
                        For Each poly In Components(Of NG.Polygon)(g)
                            pl.Parts.Add(New Path(poly.ExteriorRing.Coordinates))
                            For Each hole In poly.InteriorRings
                                pl.Parts.Add(New Path(hole.Coordinates))
                            Next
                        Next
                    End If
                    result = pl
            End Select
            result.SpatialReference = sr
            Return result
        End Function

        Private Shared Function Components(Of T As NG.Geometry)(ByVal g As NG.Geometry) As List(Of T)
            Dim list As New List(Of T)
            If g Is Nothing Then Return list
            For i = 0 To g.NumGeometries - 1
                Dim part = g.GetGeometryN(i)
                If TypeOf part Is T Then
                    If Not part.IsEmpty Then list.Add(DirectCast(part, T))
                ElseIf TypeOf part Is NG.GeometryCollection AndAlso part IsNot g Then
                    list.AddRange(Components(Of T)(part))
                End If
            Next
            Return list
        End Function

        ''' <summary>Ring vertices turned clockwise (exterior) or counter-clockwise (hole).</summary>
        Friend Shared Function Oriented(ByVal coords As NG.Coordinate(), ByVal ccw As Boolean) As NG.Coordinate()
            If NetTopologySuite.Algorithm.Orientation.IsCCW(coords) <> ccw Then
                Dim r = CType(coords.Clone(), NG.Coordinate())
                Array.Reverse(r)
                Return r
            End If
            Return coords
        End Function
    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint

        Private m_x As Double = Double.NaN
        Private m_y As Double = Double.NaN
        Private m_id As Integer

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Double.IsNaN(m_x) OrElse Double.IsNaN(m_y)
            End Get
        End Property

        Public Property X As Double Implements IPoint.X
            Get
                Return m_x
            End Get
            Set(ByVal value As Double)
                m_x = value
            End Set
        End Property

        Public Property Y As Double Implements IPoint.Y
            Get
                Return m_y
            End Get
            Set(ByVal value As Double)
                m_y = value
            End Set
        End Property

        Public Property ID As Integer Implements IPoint.ID
            Get
                Return m_id
            End Get
            Set(ByVal value As Integer)
                m_id = value
            End Set
        End Property

        Public Sub PutCoords(ByVal X As Double, ByVal Y As Double) Implements IPoint.PutCoords
            m_x = X
            m_y = Y
        End Sub

        Public Overrides Function ToNts() As NG.Geometry
            If IsEmpty Then Return Factory.CreatePoint()
            Return Factory.CreatePoint(New NG.Coordinate(m_x, m_y))
        End Function

        Friend Overrides Sub MapCoordinates(ByVal f As Func(Of NG.Coordinate, NG.Coordinate))
            Dim c = f(New NG.Coordinate(m_x, m_y))
            PutCoords(c.X, c.Y)
        End Sub

        Public Overrides Function Copy() As GeometryBase
            Dim p As New Point()
            p.PutCoords(m_x, m_y)
            p.ID = m_id
            p.SpatialReference = SpatialReference
            Return p
        End Function

        Friend Shared Function At(ByVal c As NG.Coordinate, ByVal sr As ISpatialReference) As Point
            Dim p As New Point()
            p.PutCoords(c.X, c.Y)
            p.SpatialReference = sr
            Return p
        End Function
    End Class

    Public Class PointClass
        Inherits Point
    End Class

    Public Class EnvelopeClass
        Inherits GeometryBase
        Implements IEnvelope, IArea

        Private m_xmin As Double = Double.NaN, m_ymin As Double = Double.NaN
        Private m_xmax As Double = Double.NaN, m_ymax As Double = Double.NaN

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Double.IsNaN(m_xmin)
            End Get
        End Property

        Public ReadOnly Property XMin As Double
            Get
                Return m_xmin
            End Get
        End Property
        Public ReadOnly Property YMin As Double
            Get
                Return m_ymin
            End Get
        End Property
        Public ReadOnly Property XMax As Double
            Get
                Return m_xmax
            End Get
        End Property
        Public ReadOnly Property YMax As Double
            Get
                Return m_ymax
            End Get
        End Property

        Public Sub PutCoords(ByVal xmin As Double, ByVal ymin As Double, ByVal xmax As Double, ByVal ymax As Double)
            m_xmin = Math.Min(xmin, xmax) : m_xmax = Math.Max(xmin, xmax)
            m_ymin = Math.Min(ymin, ymax) : m_ymax = Math.Max(ymin, ymax)
        End Sub

        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                Return If(IsEmpty, 0, m_xmax - m_xmin)
            End Get
        End Property

        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                Return If(IsEmpty, 0, m_ymax - m_ymin)
            End Get
        End Property

        Public ReadOnly Property UpperLeft As IPoint Implements IEnvelope.UpperLeft
            Get
                Return Point.At(New NG.Coordinate(m_xmin, m_ymax), SpatialReference)
            End Get
        End Property

        Public Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean) Implements IEnvelope.Expand
            If IsEmpty Then Exit Sub
            If asRatio Then
                Dim cx = (m_xmin + m_xmax) / 2, cy = (m_ymin + m_ymax) / 2
                Dim hw = Width * dx / 2, hh = Height * dy / 2
                PutCoords(cx - hw, cy - hh, cx + hw, cy + hh)
            Else
                PutCoords(m_xmin - dx, m_ymin - dy, m_xmax + dx, m_ymax + dy)
            End If
        End Sub

        Public Sub CenterAt(ByVal p As IPoint) Implements IEnvelope.CenterAt
            Dim hw = Width / 2, hh = Height / 2
            PutCoords(p.X - hw, p.Y - hh, p.X + hw, p.Y + hh)
        End Sub

        Public Sub Union(ByVal inEnvelope As IEnvelope) Implements IEnvelope.Union
            Dim o = DirectCast(inEnvelope, EnvelopeClass)
            If o.IsEmpty Then Exit Sub
            If IsEmpty Then
                PutCoords(o.XMin, o.YMin, o.XMax, o.YMax)
            Else
                PutCoords(Math.Min(m_xmin, o.XMin), Math.Min(m_ymin, o.YMin), Math.Max(m_xmax, o.XMax), Math.Max(m_ymax, o.YMax))
            End If
        End Sub

        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return Width * Height
            End Get
        End Property

        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return Point.At(New NG.Coordinate((m_xmin + m_xmax) / 2, (m_ymin + m_ymax) / 2), SpatialReference)
            End Get
        End Property

        Public Overrides ReadOnly Property Envelope As IEnvelope
            Get
                Return DirectCast(Copy(), IEnvelope)
            End Get
        End Property

        Public Overrides Function ToNts() As NG.Geometry
            If IsEmpty Then Return Factory.CreatePolygon()
            Return Factory.ToGeometry(New NG.Envelope(m_xmin, m_xmax, m_ymin, m_ymax))
        End Function

        Friend Overrides Sub MapCoordinates(ByVal f As Func(Of NG.Coordinate, NG.Coordinate))
            Dim a = f(New NG.Coordinate(m_xmin, m_ymin)), b = f(New NG.Coordinate(m_xmax, m_ymax))
            PutCoords(a.X, a.Y, b.X, b.Y)
        End Sub

        Public Overrides Function Copy() As GeometryBase
            Dim e As New EnvelopeClass()
            If Not IsEmpty Then e.PutCoords(m_xmin, m_ymin, m_xmax, m_ymax)
            e.SpatialReference = SpatialReference
            Return e
        End Function
    End Class

    Public Class Multipoint
        Inherits GeometryBase
        Implements IMultipoint, IPointCollection
        Implements IPointIDAware

        Friend ReadOnly Coords As New List(Of NG.Coordinate)
        ''' <summary>Whether the points keep their IDs (held in the coordinates' M).</summary>
        Public Property PointIDAware As Boolean Implements IPointIDAware.PointIDAware

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Coords.Count = 0
            End Get
        End Property

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Coords.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Dim p = ESRI.ArcGIS.Geometry.Point.At(Coords(i), SpatialReference)
                If PointIDAware AndAlso Not Double.IsNaN(Coords(i).M) Then p.ID = CInt(Coords(i).M)
                Return p
            End Get
        End Property

        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Coords.Insert(InsertIndex(Coords.Count, before, after), If(PointIDAware, New NG.CoordinateM(inPoint.X, inPoint.Y, inPoint.ID), New NG.Coordinate(inPoint.X, inPoint.Y)))
        End Sub

        ''' <summary>
        ''' The new coordinate carries no M, so a point-ID-aware multipoint loses the stored ID of
        ''' point i here. ArcObjects keeps the ID when a point-ID-aware collection is updated.
        ''' </summary>
        Public Sub UpdatePoint(ByVal i As Integer, ByVal p As IPoint) Implements IPointCollection.UpdatePoint
            Coords(i) = New NG.Coordinate(p.X, p.Y)
        End Sub

        Public Sub RemovePoints(ByVal index As Integer, ByVal count As Integer) Implements IPointCollection.RemovePoints
            Coords.RemoveRange(index, count)
        End Sub

        Public Overrides Function ToNts() As NG.Geometry
            Return Factory.CreateMultiPointFromCoords(Coords.ToArray())
        End Function

        Friend Overrides Sub MapCoordinates(ByVal f As Func(Of NG.Coordinate, NG.Coordinate))
            For i = 0 To Coords.Count - 1
                Coords(i) = f(Coords(i))
            Next
        End Sub

        Public Overrides Function Copy() As GeometryBase
            Dim m As New Multipoint() With {.PointIDAware = PointIDAware}
            For Each c In Coords
                m.Coords.Add(c.Copy())
            Next
            m.SpatialReference = SpatialReference
            Return m
        End Function

        ''' <summary>Where AddPoint/AddSegment/AddGeometry put an item among count items.</summary>
        Friend Shared Function InsertIndex(ByVal count As Integer, ByVal before As Object, ByVal after As Object) As Integer
            If before IsNot Nothing AndAlso Not TypeOf before Is Reflection.Missing Then Return CInt(before)
            If after IsNot Nothing AndAlso Not TypeOf after Is Reflection.Missing Then Return CInt(after) + 1
            Return count
        End Function
    End Class

    ''' <summary>What lines, paths, rings, polylines and polygons share as curves: measuring along
    ''' them (handed on to NetTopologySuite's linear referencing).</summary>
    Public MustInherit Class CurveBase
        Inherits GeometryBase
        Implements ICurve

        Public MustOverride ReadOnly Property Length As Double Implements ICurve.Length
        Public MustOverride Property FromPoint As IPoint Implements ICurve.FromPoint
        Public MustOverride Property ToPoint As IPoint Implements ICurve.ToPoint
        Public MustOverride Sub ReverseOrientation() Implements ICurve.ReverseOrientation

        ''' <summary>The curve as lines (a polygon's rings closed).</summary>
        Friend Overridable Function LineForm() As NG.Geometry
            Return ToNts()
        End Function

        Public ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Dim a = FromPoint, b = ToPoint
                Return Not a.IsEmpty AndAlso a.X = b.X AndAlso a.Y = b.Y
            End Get
        End Property

        ''' <summary>The first or last segment of the lines, for extending beyond an end.</summary>
        Private Function EndSegment(ByVal atFrom As Boolean) As NG.LineSegment
            Dim c = LineForm().Coordinates
            Return If(atFrom, New NG.LineSegment(c(0), c(1)), New NG.LineSegment(c(c.Length - 2), c(c.Length - 1)))
        End Function

        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            Dim len = Length
            Dim d = If(asRatio, distanceAlongCurve * len, distanceAlongCurve)
            Dim c As NG.Coordinate
            If d < 0 AndAlso (extension And esriSegmentExtension.esriExtendAtFrom) <> 0 Then
                Dim seg = EndSegment(True)
                c = seg.PointAlong(d / seg.Length)
            ElseIf d > len AndAlso (extension And esriSegmentExtension.esriExtendAtTo) <> 0 Then
                Dim seg = EndSegment(False)
                c = seg.PointAlong(1 + (d - len) / seg.Length)
            Else
                c = New LengthIndexedLine(LineForm()).ExtractPoint(Math.Max(0, Math.Min(len, d)))
            End If
            outPoint.PutCoords(c.X, c.Y)
            outPoint.SpatialReference = SpatialReference
        End Sub

        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            Dim lines = LineForm(), here As New NG.Coordinate(inPoint.X, inPoint.Y), len = Length
            Dim along = New LengthIndexedLine(lines).Project(here)
            Dim c = New LengthIndexedLine(lines).ExtractPoint(along)
            If along <= 0 AndAlso (extension And esriSegmentExtension.esriExtendAtFrom) <> 0 Then
                Dim seg = EndSegment(True), f = seg.ProjectionFactor(here)
                If f < 0 Then c = seg.PointAlong(f) : along = f * seg.Length
            ElseIf along >= len AndAlso (extension And esriSegmentExtension.esriExtendAtTo) <> 0 Then
                Dim seg = EndSegment(False), f = seg.ProjectionFactor(here)
                If f > 1 Then c = seg.PointAlong(f) : along = len + (f - 1) * seg.Length
            End If
            outPoint.PutCoords(c.X, c.Y)
            outPoint.SpatialReference = SpatialReference
            distanceAlongCurve = If(asRatio AndAlso len > 0, along / len, along)
            distanceFromCurve = c.Distance(here)
            bRightSide = SideOf(lines, here) < 0
        End Sub

        Public Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            Dim len = Length
            Dim a = If(asRatio, fromDistance * len, fromDistance), b = If(asRatio, toDistance * len, toDistance)
            outSubcurve = DirectCast(FromNts(New LengthIndexedLine(LineForm()).ExtractLine(a, b), esriGeometryType.esriGeometryPolyline, SpatialReference), ICurve)
        End Sub
    End Class

    ''' <summary>A path or a ring: one run of vertices, joined by straight segments.</summary>
    Public MustInherit Class PartBase
        Inherits CurveBase
        Implements IPointCollection, ISegmentCollection

        Friend Coords As List(Of NG.Coordinate)

        Protected Sub New(ByVal coords As IEnumerable(Of NG.Coordinate))
            Me.Coords = New List(Of NG.Coordinate)
            If coords IsNot Nothing Then
                For Each c In coords
                    Me.Coords.Add(New NG.Coordinate(c.X, c.Y))
                Next
            End If
        End Sub

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Coords.Count = 0
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Double
            Get
                Dim sum As Double = 0
                For i = 1 To Coords.Count - 1
                    sum += Coords(i - 1).Distance(Coords(i))
                Next
                Return sum
            End Get
        End Property

        Public Overrides Property FromPoint As IPoint
            Get
                Return If(Coords.Count = 0, New Point(), ESRI.ArcGIS.Geometry.Point.At(Coords(0), SpatialReference))
            End Get
            Set(ByVal value As IPoint)
                Dim c As New NG.Coordinate(value.X, value.Y)
                If Coords.Count = 0 Then Coords.Add(c) Else Coords(0) = c
            End Set
        End Property

        Public Overrides Property ToPoint As IPoint
            Get
                Return If(Coords.Count = 0, New Point(), ESRI.ArcGIS.Geometry.Point.At(Coords(Coords.Count - 1), SpatialReference))
            End Get
            Set(ByVal value As IPoint)
                Dim c As New NG.Coordinate(value.X, value.Y)
                If Coords.Count < 2 Then Coords.Add(c) Else Coords(Coords.Count - 1) = c
            End Set
        End Property

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Coords.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return ESRI.ArcGIS.Geometry.Point.At(Coords(i), SpatialReference)
            End Get
        End Property

        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Coords.Insert(Multipoint.InsertIndex(Coords.Count, before, after), New NG.Coordinate(inPoint.X, inPoint.Y))
        End Sub

        Public Sub UpdatePoint(ByVal i As Integer, ByVal p As IPoint) Implements IPointCollection.UpdatePoint
            Coords(i) = New NG.Coordinate(p.X, p.Y)
        End Sub

        Public Sub RemovePoints(ByVal index As Integer, ByVal count As Integer) Implements IPointCollection.RemovePoints
            Coords.RemoveRange(index, count)
        End Sub

        Public ReadOnly Property SegmentCount As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return Math.Max(0, Coords.Count - 1)
            End Get
        End Property

        Public ReadOnly Property Segment(ByVal i As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Dim l As New Line() With {.SpatialReference = SpatialReference}
                l.PutCoords(ESRI.ArcGIS.Geometry.Point.At(Coords(i), Nothing), ESRI.ArcGIS.Geometry.Point.At(Coords(i + 1), Nothing))
                Return l
            End Get
        End Property

        Public Overrides Sub ReverseOrientation()
            Coords.Reverse()
        End Sub

        ''' <summary>
        ''' The before and after arguments are ignored here: the segment is always appended at the
        ''' end, and its first vertex is dropped when it repeats the last one. ArcObjects inserts
        ''' the segment at the given segment index.
        ''' </summary>
        Public Sub AddSegment(ByVal inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            Dim pts = SegmentCoords(inSegment)
            If Coords.Count > 0 AndAlso pts.Count > 0 AndAlso Coords(Coords.Count - 1).Equals2D(pts(0)) Then pts.RemoveAt(0)
            Coords.AddRange(pts)
        End Sub

        ''' <summary>The vertices a segment stands for (a circular arc densified).</summary>
        Friend Shared Function SegmentCoords(ByVal seg As ISegment) As List(Of NG.Coordinate)
            ' Here an added arc becomes straight segments, up to 128 for a whole circle, so
            ' Segment(i) later gives lines and lengths come out a little short. An ArcObjects path
            ' or polycurve keeps the arc as one true curve segment.
            If TypeOf seg Is CircularArc Then Return DirectCast(seg, CircularArc).Densified()
            Return New List(Of NG.Coordinate) From {New NG.Coordinate(seg.FromPoint.X, seg.FromPoint.Y), New NG.Coordinate(seg.ToPoint.X, seg.ToPoint.Y)}
        End Function

        Friend Overrides Sub MapCoordinates(ByVal f As Func(Of NG.Coordinate, NG.Coordinate))
            For i = 0 To Coords.Count - 1
                Coords(i) = f(Coords(i))
            Next
        End Sub
    End Class

    Public Class Path
        Inherits PartBase
        Implements IPath

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Friend Sub New(ByVal coords As IEnumerable(Of NG.Coordinate))
            MyBase.New(coords)
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPath
            End Get
        End Property

        Public Overrides Function ToNts() As NG.Geometry
            If Coords.Count < 2 Then Return Factory.CreateLineString()
            Return Factory.CreateLineString(Coords.ToArray())
        End Function

        Public Overrides Function Copy() As GeometryBase
            Return New Path(Coords) With {.SpatialReference = SpatialReference}
        End Function
    End Class

    Public Class Ring
        Inherits PartBase
        Implements IRing, IArea

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Friend Sub New(ByVal coords As IEnumerable(Of NG.Coordinate))
            MyBase.New(coords)
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property

        ''' <summary>An outer ring runs clockwise, a hole counter-clockwise.</summary>
        Public ReadOnly Property IsExterior As Boolean Implements IRing.IsExterior
            Get
                Dim c = Closed()
                Return c.Length >= 4 AndAlso Not NetTopologySuite.Algorithm.Orientation.IsCCW(c)
            End Get
        End Property

        ''' <summary>The vertices with the ring closed.</summary>
        Friend Function Closed() As NG.Coordinate()
            Dim list As New List(Of NG.Coordinate)(Coords)
            If list.Count > 0 AndAlso Not list(0).Equals2D(list(list.Count - 1)) Then list.Add(list(0).Copy())
            Return list.ToArray()
        End Function

        Public Overrides Function ToNts() As NG.Geometry
            Dim c = Closed()
            If c.Length < 4 Then Return Factory.CreatePolygon()
            Return Factory.CreatePolygon(c)
        End Function

        Friend Overrides Function LineForm() As NG.Geometry
            Return Factory.CreateLineString(Closed())
        End Function

        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return ToNts().Area
            End Get
        End Property

        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return DirectCast(FromNts(ToNts().Centroid, esriGeometryType.esriGeometryPoint, SpatialReference), IPoint)
            End Get
        End Property

        Public Overrides Function Copy() As GeometryBase
            Return New Ring(Coords) With {.SpatialReference = SpatialReference}
        End Function
    End Class

    ''' <summary>Polylines and polygons: a list of parts (paths or rings).</summary>
    Public MustInherit Class Polycurve
        Inherits CurveBase
        Implements IPolycurve2, IPointCollection, ISegmentCollection, IGeometryCollection

        Friend ReadOnly Parts As New List(Of PartBase)

        Protected MustOverride Function NewPart() As PartBase

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Parts.All(Function(p) p.Coords.Count = 0)
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Double
            Get
                Return Parts.Sum(Function(p) If(TypeOf p Is Ring, New Path(DirectCast(p, Ring).Closed()).Length, p.Length))
            End Get
        End Property

        Public Overrides Property FromPoint As IPoint
            Get
                Return If(Parts.Count = 0, New Point(), Parts(0).FromPoint)
            End Get
            Set(ByVal value As IPoint)
                If Parts.Count = 0 Then Parts.Add(NewPart())
                Parts(0).FromPoint = value
            End Set
        End Property

        Public Overrides Property ToPoint As IPoint
            Get
                Return If(Parts.Count = 0, New Point(), Parts(Parts.Count - 1).ToPoint)
            End Get
            Set(ByVal value As IPoint)
                If Parts.Count = 0 Then Parts.Add(NewPart())
                Parts(Parts.Count - 1).ToPoint = value
            End Set
        End Property

        Public Sub Densify(ByVal maxSegmentLength As Double, ByVal maxDeviation As Double) Implements IPolycurve.Densify
            If maxSegmentLength <= 0 Then Exit Sub
            For Each part In Parts
                Dim dense As New List(Of NG.Coordinate)
                For i = 0 To part.Coords.Count - 1
                    If i > 0 Then
                        Dim a = part.Coords(i - 1), b = part.Coords(i)
                        Dim n = CInt(Math.Ceiling(a.Distance(b) / maxSegmentLength))
                        For k = 1 To n - 1
                            dense.Add(New NG.Coordinate(a.X + (b.X - a.X) * k / n, a.Y + (b.Y - a.Y) * k / n))
                        Next
                    End If
                    dense.Add(part.Coords(i))
                Next
                part.Coords = dense
            Next
        End Sub

        ''' <summary>The stand-in's parts hold straight segments only (arcs are densified when they are
        ''' added), whose tangent never turns, so only the length bounds the new segments.</summary>
        Public Sub DensifyByAngle(ByVal maxSegmentLength As Double, ByVal maxAngleDeviation As Double) Implements IPolycurve2.DensifyByAngle
            Densify(maxSegmentLength, 0)
        End Sub

        ''' <summary>Douglas-Peucker on each part, a ring taken from its first vertex round to it
        ''' again; a ring that would keep fewer than three vertices stays as it is.</summary>
        Public Sub Generalize(ByVal maxAllowableOffset As Double) Implements IPolycurve.Generalize
            For Each part In Parts
                Dim ring = TryCast(part, Ring)
                Dim line = If(ring Is Nothing, part.Coords.ToArray(), ring.Closed())
                If line.Length < 3 Then Continue For
                Dim kept = NetTopologySuite.Simplify.DouglasPeuckerLineSimplifier.Simplify(line, maxAllowableOffset)
                If ring Is Nothing OrElse kept.Length >= 4 Then part.Coords = kept.Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToList()
            Next
        End Sub

        ''' <summary>Replaces the stretch of a polyline part between the first and the last place
        ''' the path meets it (taken along the path) by the path between them; the path must meet
        ''' the part at least twice. Polygons: see ReshapeRing.</summary>
        Public Function Reshape(ByVal reshapePath As IPath) As Boolean Implements IPolycurve.Reshape
            If TypeOf Me Is Polygon AndAlso reshapePath IsNot Nothing AndAlso Not reshapePath.IsEmpty Then Return ReshapeRing(DirectCast(reshapePath, GeometryBase).ToNts())
            If Not TypeOf Me Is Polyline OrElse reshapePath Is Nothing OrElse reshapePath.IsEmpty Then Return False
            Dim sketch = DirectCast(reshapePath, GeometryBase).ToNts()
            Dim along As New NetTopologySuite.LinearReferencing.LengthIndexedLine(sketch)
            For Each part In Parts
                If part.Coords.Count < 2 Then Continue For
                Dim line = Factory.CreateLineString(part.Coords.ToArray())
                Dim hits = line.Intersection(sketch).Coordinates
                If hits.Length < 2 Then Continue For
                Dim s = hits.Select(Function(c) along.Project(c)).ToList()
                Dim onLine As New NetTopologySuite.LinearReferencing.LengthIndexedLine(line)
                Dim m1 = onLine.Project(hits(s.IndexOf(s.Min()))), m2 = onLine.Project(hits(s.IndexOf(s.Max())))
                If m1 = m2 Then Continue For
                Dim middle = along.ExtractLine(s.Min(), s.Max()).Coordinates.ToList()
                If m1 > m2 Then
                    middle.Reverse()
                    Dim t = m1 : m1 = m2 : m2 = t
                End If
                Dim result As New List(Of NG.Coordinate)(onLine.ExtractLine(0, m1).Coordinates)
                For Each c In middle.Concat(onLine.ExtractLine(m2, line.Length).Coordinates)
                    If Not result(result.Count - 1).Equals2D(c) Then result.Add(c)
                Next
                part.Coords = result.Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToList()
                Return True
            Next
            Return False
        End Function

        ''' <summary>A polygon's reshape: the first ring the path meets twice gets the path between the
        ''' first and the last meeting (along the path) in place of one of the two stretches of the
        ''' ring between them; of the two rings this can make, the one of larger area is kept.</summary>
        Private Function ReshapeRing(ByVal sketch As NG.Geometry) As Boolean
            Dim along As New NetTopologySuite.LinearReferencing.LengthIndexedLine(sketch)
            For Each part In Parts.OfType(Of Ring)()
                Dim closed = part.Closed()
                If closed.Length < 4 Then Continue For
                Dim ring = Factory.CreateLineString(closed)
                Dim hits = ring.Intersection(sketch).Coordinates
                If hits.Length < 2 Then Continue For
                Dim s = hits.Select(Function(c) along.Project(c)).ToList()
                Dim onRing As New NetTopologySuite.LinearReferencing.LengthIndexedLine(ring)
                Dim ma = onRing.Project(hits(s.IndexOf(s.Min()))), mb = onRing.Project(hits(s.IndexOf(s.Max())))
                If ma = mb Then Continue For
                Dim middle = along.ExtractLine(s.Min(), s.Max()).Coordinates
                Dim around = Function(x As Double, y As Double) If(y >= x, onRing.ExtractLine(x, y).Coordinates, onRing.ExtractLine(x, ring.Length).Coordinates.Concat(onRing.ExtractLine(0, y).Coordinates).ToArray())
                Dim best As List(Of NG.Coordinate) = Nothing, bestArea = -1.0
                For Each candidate In {middle.Concat(around(mb, ma)), middle.Reverse().Concat(around(ma, mb))}
                    Dim coords As New List(Of NG.Coordinate)
                    For Each c In candidate
                        If coords.Count = 0 OrElse Not coords(coords.Count - 1).Equals2D(c) Then coords.Add(New NG.Coordinate(c.X, c.Y))
                    Next
                    If Not coords(0).Equals2D(coords(coords.Count - 1)) Then coords.Add(coords(0).Copy())
                    If coords.Count < 4 Then Continue For
                    Dim area = Factory.CreatePolygon(coords.ToArray()).Area
                    If area > bestArea Then best = coords : bestArea = area
                Next
                If best Is Nothing Then Continue For
                part.Coords = best
                Return True
            Next
            Return False
        End Function

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Parts.Sum(Function(p) p.Coords.Count)
            End Get
        End Property

        Public ReadOnly Property Point(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                For Each part In Parts
                    If i < part.Coords.Count Then Return ESRI.ArcGIS.Geometry.Point.At(part.Coords(i), SpatialReference)
                    i -= part.Coords.Count
                Next
                Throw New ArgumentOutOfRangeException(NameOf(i))
            End Get
        End Property

        ''' <summary>
        ''' Here before and after are used as indices into the last part only, while in ArcObjects
        ''' they index the whole point collection. Point IDs are not kept either, since a polycurve
        ''' here does not implement IPointIDAware, unlike the ArcObjects polyline and polygon.
        ''' </summary>
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            If Parts.Count = 0 Then Parts.Add(NewPart())
            Parts(Parts.Count - 1).AddPoint(inPoint, before, after)
        End Sub

        ''' <summary>The part holding vertex i (over all parts) and the vertex's index in it.</summary>
        Private Function Locate(ByVal i As Integer, ByRef index As Integer) As PartBase
            For Each part In Parts
                If i < part.Coords.Count Then index = i : Return part
                i -= part.Coords.Count
            Next
            Throw New ArgumentOutOfRangeException(NameOf(i))
        End Function

        Public Sub UpdatePoint(ByVal i As Integer, ByVal p As IPoint) Implements IPointCollection.UpdatePoint
            Dim k As Integer
            Locate(i, k).Coords(k) = New NG.Coordinate(p.X, p.Y)
        End Sub

        Public Sub RemovePoints(ByVal index As Integer, ByVal count As Integer) Implements IPointCollection.RemovePoints
            For n = 1 To count
                Dim k As Integer
                Locate(index, k).Coords.RemoveAt(k)
            Next
        End Sub

        Public ReadOnly Property SegmentCount As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return Parts.Sum(Function(p) p.SegmentCount)
            End Get
        End Property

        Public ReadOnly Property Segment(ByVal i As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                For Each part In Parts
                    If i < part.SegmentCount Then Return part.Segment(i)
                    i -= part.SegmentCount
                Next
                Throw New ArgumentOutOfRangeException(NameOf(i))
            End Get
        End Property

        Public Overrides Sub ReverseOrientation()
            For Each part In Parts
                part.Coords.Reverse()
            Next
            Parts.Reverse()
        End Sub

        Friend Overrides Function LineForm() As NG.Geometry
            Dim lines = Parts.Select(Function(p) If(TypeOf p Is Ring, DirectCast(p, Ring).Closed(), p.Coords.ToArray())).Where(Function(c) c.Length > 1).Select(Function(c) Factory.CreateLineString(c)).ToArray()
            If lines.Length = 1 Then Return lines(0)
            Return Factory.CreateMultiLineString(lines)
        End Function

        ''' <summary>
        ''' The before and after arguments are ignored here: the segment goes to the end of the last
        ''' part, or into a new part when it does not start where that part ends. ArcObjects inserts
        ''' at the given segment index.
        ''' </summary>
        Public Sub AddSegment(ByVal inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            Dim pts = PartBase.SegmentCoords(inSegment)
            If Parts.Count = 0 OrElse (Parts(Parts.Count - 1).Coords.Count > 0 AndAlso Not Parts(Parts.Count - 1).Coords.Last().Equals2D(pts(0))) Then Parts.Add(NewPart())
            Parts(Parts.Count - 1).AddSegment(inSegment)
        End Sub

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Parts.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return Parts(index)
            End Get
        End Property

        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Dim part = NewPart()
            part.Coords.AddRange(DirectCast(inGeometry, PartBase).Coords.Select(Function(c) c.Copy()))
            part.SpatialReference = SpatialReference
            Parts.Insert(Multipoint.InsertIndex(Parts.Count, before, after), part)
        End Sub

        Friend Overrides Sub MapCoordinates(ByVal f As Func(Of NG.Coordinate, NG.Coordinate))
            For Each part In Parts
                part.MapCoordinates(f)
            Next
        End Sub

        Protected Function CopyPartsTo(Of T As Polycurve)(ByVal target As T) As T
            For Each part In Parts
                Dim p = target.NewPart()
                p.Coords.AddRange(part.Coords.Select(Function(c) c.Copy()))
                target.Parts.Add(p)
            Next
            target.SpatialReference = SpatialReference
            Return target
        End Function
    End Class

    Public Class Polyline
        Inherits Polycurve
        Implements IPolyline
        Implements IConstructCurve

        Public Sub ConstructOffset(ByVal inCurve As IPolycurve, ByVal Offset As Double, Optional ByRef offsetHow As Object = Nothing, Optional ByRef bevelRatio As Object = Nothing) Implements IConstructCurve.ConstructOffset
            Dim how = If(offsetHow Is Nothing OrElse TypeOf offsetHow Is Reflection.Missing, 0, CInt(offsetHow))
            Dim join = If((how And esriConstructOffsetEnum.esriConstructOffsetRounded) <> 0, NetTopologySuite.Operation.Buffer.JoinStyle.Round,
                          If((how And esriConstructOffsetEnum.esriConstructOffsetBevelled) <> 0, NetTopologySuite.Operation.Buffer.JoinStyle.Bevel, NetTopologySuite.Operation.Buffer.JoinStyle.Mitre))
            Dim limit = If(bevelRatio Is Nothing OrElse TypeOf bevelRatio Is Reflection.Missing, NetTopologySuite.Operation.Buffer.BufferParameters.DefaultMitreLimit, CDbl(bevelRatio))
            ' NetTopologySuite offsets to the left for a positive distance.
            Dim g = NetTopologySuite.Operation.Buffer.OffsetCurve.GetCurve(NtsOf(inCurve), -Offset, NetTopologySuite.Operation.Buffer.BufferParameters.DefaultQuadrantSegments, join, limit)
            Parts.Clear()
            Parts.AddRange(DirectCast(FromNts(g, esriGeometryType.esriGeometryPolyline, inCurve.SpatialReference), Polyline).Parts)
            SpatialReference = inCurve.SpatialReference
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property

        Protected Overrides Function NewPart() As PartBase
            Return New Path()
        End Function

        Public Overrides Function ToNts() As NG.Geometry
            Dim lines = Parts.Where(Function(p) p.Coords.Count > 1).Select(Function(p) Factory.CreateLineString(p.Coords.ToArray())).ToArray()
            If lines.Length = 1 Then Return lines(0)
            Return Factory.CreateMultiLineString(lines)
        End Function

        ''' <summary>Drops repeated vertices and parts that hold no segment; a part that runs over
        ''' itself again becomes the lines it covers, each stretch once and without the vertices
        ''' that no longer turn it.</summary>
        Public Overrides Sub Simplify()
            For Each part In Parts
                Dim kept As New List(Of NG.Coordinate)
                For Each c In part.Coords
                    If kept.Count = 0 OrElse Not kept(kept.Count - 1).Equals2D(c) Then kept.Add(c)
                Next
                part.Coords = kept
            Next
            Parts.RemoveAll(Function(p) p.Coords.Count < 2)
            For i = Parts.Count - 1 To 0 Step -1
                If Not Retraces({Parts(i).Coords}) Then Continue For
                Dim merger As New NetTopologySuite.Operation.Linemerge.LineMerger()
                merger.Add(Factory.CreateLineString(Parts(i).Coords.ToArray()).Union())
                Parts.RemoveAt(i)
                Parts.InsertRange(i, merger.GetMergedLineStrings().Select(Function(l) New Path(NetTopologySuite.Simplify.DouglasPeuckerLineSimplifier.Simplify(l.Coordinates, 0))))
            Next
            MyBase.Simplify()
        End Sub

        ''' <summary>Only a segment of no length, or two segments sharing more than a point, make a
        ''' polyline not simple; crossing itself does not.</summary>
        Public Overrides ReadOnly Property IsSimple As Boolean
            Get
                Return Not Retraces(Parts.Select(Function(p) p.Coords))
            End Get
        End Property

        ''' <summary>Whether a segment of these vertex runs has no length or overlaps another.</summary>
        Private Shared Function Retraces(ByVal runs As IEnumerable(Of List(Of NG.Coordinate))) As Boolean
            Dim segments = runs.SelectMany(Function(c) c.Skip(1).Select(Function(b, i) New NG.LineSegment(c(i), b))).ToList()
            Dim li As New NetTopologySuite.Algorithm.RobustLineIntersector()
            For i = 0 To segments.Count - 1
                If segments(i).Length = 0 Then Return True
                For j = i + 1 To segments.Count - 1
                    li.ComputeIntersection(segments(i).P0, segments(i).P1, segments(j).P0, segments(j).P1)
                    If li.IntersectionNum = 2 Then Return True
                Next
            Next
            Return False
        End Function

        Public Overrides Function Copy() As GeometryBase
            Return CopyPartsTo(New Polyline())
        End Function
    End Class

    Public Class Polygon
        Inherits Polycurve
        Implements IPolygon, IArea

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Protected Overrides Function NewPart() As PartBase
            Return New Ring()
        End Function

        ''' <summary>Rings nest by containment: a ring inside a shell is its hole, a ring inside a
        ''' hole is a new shell.</summary>
        Public Overrides Function ToNts() As NG.Geometry
            Dim rings = Parts.Select(Function(p) DirectCast(p, Ring).Closed()).Where(Function(c) c.Length >= 4).
                Select(Function(c) Factory.CreateLinearRing(c)).OrderByDescending(Function(r) Math.Abs(NetTopologySuite.Algorithm.Area.OfRingSigned(r.Coordinates))).ToList()
            Dim isShell As New List(Of Boolean), holes As New List(Of List(Of NG.LinearRing))
            For i = 0 To rings.Count - 1
                Dim container = -1
                For j = i - 1 To 0 Step -1
                    If rings(i).Coordinates.Any(Function(c) NetTopologySuite.Algorithm.PointLocation.LocateInRing(c, rings(j).Coordinates) = NG.Location.Interior) Then container = j : Exit For
                Next
                Dim shell = container < 0 OrElse Not isShell(container)
                isShell.Add(shell)
                holes.Add(New List(Of NG.LinearRing))
                If Not shell Then holes(container).Add(rings(i))
            Next
            Dim polys As New List(Of NG.Polygon)
            For i = 0 To rings.Count - 1
                If isShell(i) Then polys.Add(Factory.CreatePolygon(rings(i), holes(i).ToArray()))
            Next
            If polys.Count = 1 Then Return polys(0)
            Return Factory.CreateMultiPolygon(polys.ToArray())
        End Function

        ''' <summary>Makes the rings a valid area: closed, not crossing, exteriors clockwise.</summary>
        Public Overrides Sub Simplify()
            Dim fixedShape = NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(ToNts())
            Dim simple = DirectCast(FromNts(fixedShape, esriGeometryType.esriGeometryPolygon, SpatialReference), Polygon)
            Parts.Clear()
            Parts.AddRange(simple.Parts)
            MyBase.Simplify()
        End Sub

        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return ToNts().Area
            End Get
        End Property

        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return DirectCast(FromNts(ToNts().Centroid, esriGeometryType.esriGeometryPoint, SpatialReference), IPoint)
            End Get
        End Property

        Public Overrides Function Copy() As GeometryBase
            Return CopyPartsTo(New Polygon())
        End Function
    End Class

    Public Class Line
        Inherits CurveBase
        Implements ILine

        Private m_from As New Point(), m_to As New Point()

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryLine
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return m_from.IsEmpty OrElse m_to.IsEmpty
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Double
            Get
                Return Math.Sqrt((m_to.X - m_from.X) ^ 2 + (m_to.Y - m_from.Y) ^ 2)
            End Get
        End Property

        Public Overrides Property FromPoint As IPoint
            Get
                Return DirectCast(m_from.Copy(), IPoint)
            End Get
            Set(ByVal value As IPoint)
                m_from.PutCoords(value.X, value.Y)
            End Set
        End Property

        Public Overrides Property ToPoint As IPoint
            Get
                Return DirectCast(m_to.Copy(), IPoint)
            End Get
            Set(ByVal value As IPoint)
                m_to.PutCoords(value.X, value.Y)
            End Set
        End Property

        Public Sub PutCoords(ByVal from As IPoint, ByVal [to] As IPoint) Implements ILine.PutCoords
            FromPoint = from
            ToPoint = [to]
        End Sub

        Public Overrides Sub ReverseOrientation()
            Dim f = m_from
            m_from = m_to
            m_to = f
        End Sub

        Public Overrides Function ToNts() As NG.Geometry
            Return Factory.CreateLineString(New NG.Coordinate() {New NG.Coordinate(m_from.X, m_from.Y), New NG.Coordinate(m_to.X, m_to.Y)})
        End Function

        Friend Overrides Sub MapCoordinates(ByVal f As Func(Of NG.Coordinate, NG.Coordinate))
            m_from.MapCoordinates(f)
            m_to.MapCoordinates(f)
        End Sub

        Public Overrides Function Copy() As GeometryBase
            Dim l As New Line()
            l.PutCoords(m_from, m_to)
            l.SpatialReference = SpatialReference
            Return l
        End Function
    End Class

    ''' <summary>A circular arc; here only whole circles are constructed. It is densified into
    ''' straight segments when added to a path, ring or polycurve.</summary>
    Public Class CircularArc
        Inherits CurveBase
        Implements ICircularArc, IConstructCircularArc

        Friend Const SegmentsPerCircle As Integer = 128
        Private m_center As New Point()
        Private m_radius As Double
        Private m_ccw As Boolean
        ''' <summary>Polar angle (radians) of the start as seen from the centre, and the central
        ''' angle swept from there; a whole circle unless ConstructBearingRadiusAngle made it.</summary>
        Private m_fromAngle As Double
        Private m_central As Double = 2 * Math.PI

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryCircularArc
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return m_center.IsEmpty
            End Get
        End Property

        Public Sub ConstructCircle(ByVal center As IPoint, ByVal radius As Double, ByVal isCCW As Boolean) Implements IConstructCircularArc.ConstructCircle
            m_center.PutCoords(center.X, center.Y)
            m_radius = radius
            m_ccw = isCCW
            m_fromAngle = 0 : m_central = 2 * Math.PI
            SpatialReference = center.SpatialReference
        End Sub

        Public Sub ConstructBearingRadiusAngle(ByVal startPoint As IPoint, ByVal inAngle As Double, ByVal isCCW As Boolean, ByVal inRadius As Double, ByVal CentralAngle As Double) Implements IConstructCircularArc.ConstructBearingRadiusAngle
            Dim side = If(isCCW, 1, -1)
            Dim toCenter = inAngle + side * (Math.PI / 2 - CentralAngle / 2)
            m_center.PutCoords(startPoint.X + inRadius * Math.Cos(toCenter), startPoint.Y + inRadius * Math.Sin(toCenter))
            m_radius = inRadius
            m_ccw = isCCW
            m_fromAngle = toCenter + Math.PI
            m_central = CentralAngle
            SpatialReference = startPoint.SpatialReference
        End Sub

        Public ReadOnly Property IsCounterClockwise As Boolean Implements ICircularArc.IsCounterClockwise
            Get
                Return m_ccw
            End Get
        End Property

        Public ReadOnly Property CenterPoint As IPoint Implements ICircularArc.CenterPoint
            Get
                Return DirectCast(m_center.Copy(), IPoint)
            End Get
        End Property

        Public ReadOnly Property Radius As Double Implements ICircularArc.Radius
            Get
                Return m_radius
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Double
            Get
                Return m_central * m_radius
            End Get
        End Property

        ''' <summary>A whole circle starts and ends due east of its centre.</summary>
        Public Overrides Property FromPoint As IPoint
            Get
                Return Point.At(New NG.Coordinate(m_center.X + m_radius * Math.Cos(m_fromAngle), m_center.Y + m_radius * Math.Sin(m_fromAngle)), SpatialReference)
            End Get
            Set(ByVal value As IPoint)
                m_radius = Math.Sqrt((value.X - m_center.X) ^ 2 + (value.Y - m_center.Y) ^ 2)
            End Set
        End Property

        Public Overrides Property ToPoint As IPoint
            Get
                If m_central >= 2 * Math.PI Then Return FromPoint
                Dim a = m_fromAngle + If(m_ccw, 1, -1) * m_central
                Return Point.At(New NG.Coordinate(m_center.X + m_radius * Math.Cos(a), m_center.Y + m_radius * Math.Sin(a)), SpatialReference)
            End Get
            Set(ByVal value As IPoint)
                FromPoint = value
            End Set
        End Property

        ''' <summary>
        ''' Only the turning sense flips here and the start angle stays. A partial arc built by
        ''' ConstructBearingRadiusAngle therefore sweeps the other way from the same start and
        ''' covers a different stretch of the circle. In ArcObjects, reversing swaps the from and to
        ''' points of the same arc.
        ''' </summary>
        Public Overrides Sub ReverseOrientation()
            m_ccw = Not m_ccw
        End Sub

        Friend Function Densified() As List(Of NG.Coordinate)
            Dim pts As New List(Of NG.Coordinate)
            Dim sign = If(m_ccw, 1, -1)
            Dim n = Math.Max(1, CInt(Math.Ceiling(SegmentsPerCircle * m_central / (2 * Math.PI) - 0.000001)))
            For k = 0 To n
                Dim a = m_fromAngle + sign * m_central * k / n
                pts.Add(New NG.Coordinate(m_center.X + m_radius * Math.Cos(a), m_center.Y + m_radius * Math.Sin(a)))
            Next
            Return pts
        End Function

        Public Overrides Function ToNts() As NG.Geometry
            Return Factory.CreateLineString(Densified().ToArray())
        End Function

        Friend Overrides Sub MapCoordinates(ByVal f As Func(Of NG.Coordinate, NG.Coordinate))
            m_center.MapCoordinates(f)
        End Sub

        Public Overrides Function Copy() As GeometryBase
            Dim a As New CircularArc()
            a.ConstructCircle(m_center, m_radius, m_ccw)
            a.m_fromAngle = m_fromAngle : a.m_central = m_central
            a.SpatialReference = SpatialReference
            Return a
        End Function
    End Class

    ''' <summary>A bag of geometries of any kind, held as they are added.</summary>
    Public Class GeometryBag
        Implements IGeometryCollection
        ''' <summary>
        ''' This bag implements only IGeometryCollection, so casting it to IGeometry fails and it
        ''' has no spatial reference or envelope. The ArcObjects GeometryBag is itself a geometry.
        ''' </summary>
        Private ReadOnly m_items As New List(Of IGeometry)

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return m_items.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return m_items(index)
            End Get
        End Property

        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            m_items.Insert(Multipoint.InsertIndex(m_items.Count, before, after), inGeometry)
        End Sub
    End Class

End Namespace
