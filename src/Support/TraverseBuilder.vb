Imports ESRI.ArcGIS.Geometry

Namespace Support
    ''' <summary>
    ''' Turns the traverse window's courses into the shape it draws.
    ''' </summary>
    Friend Module TraverseBuilder

        ''' <summary>
        ''' A polyline of the courses in pSegColl (a path), in their order. With bClose the path is
        ''' closed back to its start when it ends elsewhere.
        ''' </summary>
        Public Function CreatePath(ByVal pSegColl As ISegmentCollection, ByVal bClose As Boolean) As IPolyline
            Dim pPolyline As IPolyline = New Polyline
            CType(pPolyline, IGeometryCollection).AddGeometry(CType(pSegColl, IGeometry))
            Dim pPoints As IPointCollection = pPolyline
            If bClose And pPoints.PointCount > 1 Then
                Dim pFirst As IPoint = pPoints.Point(0), pLast As IPoint = pPoints.Point(pPoints.PointCount - 1)
                If pFirst.X <> pLast.X Or pFirst.Y <> pLast.Y Then pPoints.AddPoint(pFirst)
            End If
            Return pPolyline
        End Function

    End Module
End Namespace
