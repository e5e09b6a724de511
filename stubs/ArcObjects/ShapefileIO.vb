' Stand-in for ArcObjects: reading and writing the shapefiles behind feature classes, handed on to
' NetTopologySuite.IO.Esri.Shapefile.
Imports ESRI.ArcGIS.Geometry
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers

Namespace ESRI.ArcGIS.Geodatabase

    Public NotInheritable Class ShapefileIO
        Private Sub New()
        End Sub

        Private Shared Function KindOf(ByVal t As ShapeType) As esriGeometryType
            Select Case t
                Case ShapeType.Point, ShapeType.PointM, ShapeType.PointZM : Return esriGeometryType.esriGeometryPoint
                Case ShapeType.MultiPoint, ShapeType.MultiPointM, ShapeType.MultiPointZM : Return esriGeometryType.esriGeometryMultipoint
                Case ShapeType.PolyLine, ShapeType.PolyLineM, ShapeType.PolyLineZM : Return esriGeometryType.esriGeometryPolyline
                Case Else : Return esriGeometryType.esriGeometryPolygon
            End Select
        End Function

        ''' <summary>Reads a shapefile (with its .dbf and .prj) into a feature class.</summary>
        Public Shared Function Load(ByVal path As String) As FeatureClass
            ' The whole shapefile is read into the feature class at once, and edits reach the file
            ' only through Save, unlike an ArcObjects shapefile feature class, whose stored
            ' features go straight to the file.
            Using reader = Shapefile.OpenRead(path)
                Dim kind = KindOf(Shapefile.GetShapeType(path))
                Dim fc As New FeatureClass(IO.Path.GetFileNameWithoutExtension(path), kind, SpatialReferences.FromWkt(reader.Projection))
                For Each f In reader.Fields
                    fc.AddField(New Field(f.Name, FieldTypeOf(f), f.Length))
                Next
                While reader.Read()
                    Dim buffer = DirectCast(fc.CreateFeatureBuffer(), Feature)
                    If reader.Geometry IsNot Nothing AndAlso Not reader.Geometry.IsEmpty Then
                        buffer.Shape = GeometryBase.FromNts(reader.Geometry, kind, fc.SpatialReference)
                    End If
                    For i = 0 To reader.Fields.Count - 1
                        Dim v = reader.Fields(i).Value
                        buffer.Value(i + 2) = If(v Is Nothing, DBNull.Value, v)
                    Next
                    buffer.Store()
                End While
                fc.SourcePath = path
                fc.Dirty = False
                Return fc
            End Using
        End Function

        Private Shared Function FieldTypeOf(ByVal f As DbfField) As esriFieldType
            Select Case f.FieldType
                Case DbfType.Numeric
                    Return If(f.NumericScale = 0 AndAlso f.Length <= 9, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)
                Case DbfType.Float
                    Return esriFieldType.esriFieldTypeDouble
                Case DbfType.Date
                    Return esriFieldType.esriFieldTypeDate
                Case Else
                    Return esriFieldType.esriFieldTypeString
            End Select
        End Function

        ''' <summary>Writes a feature class to a shapefile (with .dbf and .prj).</summary>
        Public Shared Sub Save(ByVal fc As FeatureClass, ByVal path As String)
            Dim dbf As New List(Of DbfField)
            Dim fields = DirectCast(fc.Fields, Fields).List
            For i = 2 To fields.Count - 1
                Dim f = fields(i)
                Select Case f.Type
                    Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger
                        dbf.Add(New DbfNumericInt32Field(f.Name))
                    Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble
                        dbf.Add(New DbfNumericDoubleField(f.Name))
                    Case esriFieldType.esriFieldTypeDate
                        dbf.Add(New DbfDateField(f.Name, 8))
                    Case Else
                        dbf.Add(New DbfCharacterField(f.Name, Math.Min(254, Math.Max(1, f.Length))))
                End Select
            Next
            ' Only plain 2D shape types are written, and Load folds M and ZM types into the same
            ' kind, so Z and M values are dropped, unlike ArcObjects, which keeps them on Z- or
            ' M-aware shapefiles.
            Dim shapeType As ShapeType
            Select Case fc.ShapeType
                Case esriGeometryType.esriGeometryPoint : shapeType = ShapeType.Point
                Case esriGeometryType.esriGeometryMultipoint : shapeType = ShapeType.MultiPoint
                Case esriGeometryType.esriGeometryPolyline : shapeType = ShapeType.PolyLine
                Case Else : shapeType = ShapeType.Polygon
            End Select
            Dim options As New ShapefileWriterOptions(shapeType, dbf.ToArray())
            Dim sr = TryCast(fc.SpatialReference, SpatialReferenceBase)
            If sr IsNot Nothing AndAlso sr.Wkt <> "" Then options.Projection = sr.Wkt
            Using writer = Shapefile.OpenWrite(path, options)
                Dim cursor = fc.Search(Nothing, False)
                Dim feature = cursor.NextFeature()
                While feature IsNot Nothing
                    Dim g = TryCast(feature.Shape, GeometryBase)
                    writer.Geometry = If(g Is Nothing, Nothing, g.ToNts())
                    For i = 2 To fields.Count - 1
                        Dim v = feature.Value(i)
                        writer.Fields(i - 2).Value = If(IsDBNull(v), Nothing, v)
                    Next
                    writer.Write()
                    feature = cursor.NextFeature()
                End While
            End Using
            fc.Dirty = False
        End Sub
    End Class

End Namespace
