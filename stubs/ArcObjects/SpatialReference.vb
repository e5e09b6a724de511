' Stand-in for ArcObjects: spatial references read from .prj text; projection between two
' different coordinate systems is handed on to ProjNET, between equal ones it is a no-op.
Imports NG = NetTopologySuite.Geometries
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace ESRI.ArcGIS.Geometry

    Public Class SpatialReferenceBase
        Implements ISpatialReference
        Implements ISpatialReferenceTolerance

        Public ReadOnly Property Wkt As String

        Friend Sub New(ByVal wkt As String)
            Me.Wkt = wkt
        End Sub

        Public ReadOnly Property Name As String Implements ISpatialReference.Name
            Get
                Dim m = Text.RegularExpressions.Regex.Match(Wkt, "^\s*\w+\[""([^""]*)""")
                Return If(m.Success, m.Groups(1).Value, "Unknown")
            End Get
        End Property

        ''' <summary>ArcGIS's default XY tolerance: 0.001 units of a projected or unknown system,
        ''' 8.983152841195214E-09 degrees (about a millimetre) in a geographic one.</summary>
        Public ReadOnly Property XYTolerance As Double Implements ISpatialReferenceTolerance.XYTolerance
            Get
                Return If(TypeOf Me Is GeographicCoordinateSystem, 0.000000008983152841195214, 0.001)
            End Get
        End Property
    End Class

    Public Class ProjectedCoordinateSystem
        Inherits SpatialReferenceBase
        Implements IProjectedCoordinateSystem
        Friend Sub New(ByVal wkt As String)
            MyBase.New(wkt)
        End Sub
    End Class

    Public Class GeographicCoordinateSystem
        Inherits SpatialReferenceBase
        Implements IGeographicCoordinateSystem
        Friend Sub New(ByVal wkt As String)
            MyBase.New(wkt)
        End Sub
    End Class

    Public Class UnknownCoordinateSystem
        Inherits SpatialReferenceBase
        Friend Sub New()
            MyBase.New("")
        End Sub
    End Class

    Public NotInheritable Class SpatialReferences
        Private Sub New()
        End Sub

        ''' <summary>The spatial reference a .prj text describes (unknown when the text is empty).</summary>
        Public Shared Function FromWkt(ByVal wkt As String) As ISpatialReference
            wkt = If(wkt, "").Trim()
            If wkt.StartsWith("PROJCS", StringComparison.OrdinalIgnoreCase) Then Return New ProjectedCoordinateSystem(wkt)
            If wkt.StartsWith("GEOGCS", StringComparison.OrdinalIgnoreCase) Then Return New GeographicCoordinateSystem(wkt)
            Return New UnknownCoordinateSystem()
        End Function

        ''' <summary>The vertex mapping from one reference to another, or Nothing where there is
        ''' nothing to do (equal or unknown references).</summary>
        Friend Shared Function Transformation(ByVal source As ISpatialReference, ByVal target As ISpatialReference) As Func(Of NG.Coordinate, NG.Coordinate)
            Dim a = TryCast(source, SpatialReferenceBase), b = TryCast(target, SpatialReferenceBase)
            If a Is Nothing OrElse b Is Nothing OrElse a.Wkt = "" OrElse b.Wkt = "" OrElse a.Wkt = b.Wkt Then Return Nothing
            Dim factory As New CoordinateSystemFactory()
            Dim transform = New CoordinateTransformationFactory().CreateFromCoordinateSystems(
                factory.CreateFromWkt(a.Wkt), factory.CreateFromWkt(b.Wkt)).MathTransform
            Return Function(c)
                       Dim r = transform.Transform(New Double() {c.X, c.Y})
                       Return New NG.Coordinate(r(0), r(1))
                   End Function
        End Function
    End Class

End Namespace
