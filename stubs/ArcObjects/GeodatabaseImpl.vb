' Stand-in for ArcObjects: ESRI.ArcGIS.Geodatabase classes. Feature classes live in memory, loaded
' from and written to shapefiles; filters, cursors, selection sets and an edit log that can put
' back what an operation changed.
Imports ESRI.ArcGIS.Geometry
Imports NG = NetTopologySuite.Geometries
Imports System.Text.RegularExpressions

Namespace ESRI.ArcGIS.Geodatabase

    Public Class Field
        Implements IField, IFieldEdit
        Private m_name As String
        Private m_type As esriFieldType
        Public Sub New(ByVal name As String, ByVal type As esriFieldType, Optional ByVal length As Integer = 50)
            m_name = name
            m_type = type
            Me.Length = length
        End Sub
        ''' <summary>A field to be set up through IFieldEdit.</summary>
        Public Sub New()
            Me.New("", esriFieldType.esriFieldTypeString)
        End Sub
        Public WriteOnly Property Name_2 As String Implements IFieldEdit.Name_2
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property
        Public WriteOnly Property Type_2 As esriFieldType Implements IFieldEdit.Type_2
            Set(ByVal value As esriFieldType)
                m_type = value
            End Set
        End Property
        Public WriteOnly Property Length_2 As Integer Implements IFieldEdit.Length_2
            Set(ByVal value As Integer)
                Length = value
            End Set
        End Property
        Public WriteOnly Property Scale_2 As Integer Implements IFieldEdit.Scale_2
            Set(ByVal value As Integer)
                Scale = value
            End Set
        End Property
        ''' <summary>The decimals a numeric field keeps.</summary>
        Public Property Scale As Integer
        Public ReadOnly Property Name As String Implements IField.Name
            Get
                Return m_name
            End Get
        End Property
        Public ReadOnly Property Type As esriFieldType Implements IField.Type
            Get
                Return m_type
            End Get
        End Property
        Public Property Length As Integer
    End Class

    Public Class Fields
        Implements IFields
        Friend ReadOnly List As New List(Of Field)
        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return List.Count
            End Get
        End Property
        Public ReadOnly Property Field(ByVal index As Integer) As IField Implements IFields.Field
            Get
                Return List(index)
            End Get
        End Property
        Public Function FindField(ByVal name As String) As Integer Implements IFields.FindField
            Return List.FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>A row read from, or to be written to, a feature class: a copy of its values.</summary>
    Public Class Feature
        Implements IFeature, IFeatureBuffer

        Friend ReadOnly Owner As FeatureClass
        Friend m_oid As Integer
        Friend ReadOnly Values As Object()

        Friend Sub New(ByVal owner As FeatureClass, ByVal oid As Integer, ByVal values As Object())
            Me.Owner = owner
            m_oid = oid
            Me.Values = values
        End Sub

        Public ReadOnly Property OID As Integer Implements IFeature.OID
            Get
                Return m_oid
            End Get
        End Property

        Public Property Shape As IGeometry Implements IFeature.Shape
            Get
                Return DirectCast(Values(Owner.ShapeIndex), IGeometry)
            End Get
            Set(ByVal value As IGeometry)
                If value IsNot Nothing AndAlso value.GeometryType <> Owner.ShapeType Then Throw New ArgumentException("The geometry's type is not the feature class's shape type")
                Values(Owner.ShapeIndex) = value
            End Set
        End Property

        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Dim g = TryCast(Values(Owner.ShapeIndex), GeometryBase)
                Return If(g Is Nothing, Nothing, g.Copy())
            End Get
        End Property

        Public Property Value(ByVal index As Integer) As Object Implements IFeature.Value
            Get
                Return Values(index)
            End Get
            Set(ByVal v As Object)
                If index = Owner.ShapeIndex Then
                    Values(index) = v
                ElseIf index <> Owner.OidIndex Then
                    Values(index) = Owner.Coerce(index, v)
                End If
            End Set
        End Property

        Public ReadOnly Property Fields As IFields Implements IFeature.Fields
            Get
                Return Owner.Fields
            End Get
        End Property

        Public Sub Store() Implements IFeature.Store
            Dim isNew = m_oid < 0
            If isNew Then m_oid = Owner.NewOid()
            Owner.Put(m_oid, Values)
            If isNew Then ESRI.ArcGIS.Editor.Editor.NotifyCreated(Me)
        End Sub

        Public Sub Delete() Implements IFeature.Delete
            Owner.Remove(m_oid)
        End Sub
    End Class

    ''' <summary>Walks a snapshot of object ids; the features it hands out are copies.</summary>
    Public Class FeatureCursor
        Implements IFeatureCursor, ICursor

        Private ReadOnly m_class As FeatureClass
        Private ReadOnly m_oids As List(Of Integer)
        Private m_index As Integer = -1

        Friend Sub New(ByVal fc As FeatureClass, ByVal oids As List(Of Integer))
            m_class = fc
            m_oids = oids
        End Sub

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Do
                m_index += 1
                If m_oids Is Nothing OrElse m_index >= m_oids.Count Then Return Nothing
                Dim f = m_class.GetFeatureOrNothing(m_oids(m_index))
                If f IsNot Nothing Then Return f
            Loop
        End Function
    End Class

    Public Class QueryFilter
        Implements IQueryFilter
        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
    End Class

    Public Class SpatialFilter
        Inherits QueryFilter
        Implements ISpatialFilter

        Private ReadOnly m_outputRefs As New Dictionary(Of String, ISpatialReference)(StringComparer.OrdinalIgnoreCase)
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
        ''' <summary>
        ''' Matching never reads this and always tests the class's one shape field. In ArcObjects it
        ''' names the field that the filter geometry is tested against.
        ''' </summary>
        Public Property GeometryField As String = "" Implements ISpatialFilter.GeometryField
        Public Property SpatialRel As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects Implements ISpatialFilter.SpatialRel

        ''' <summary>
        ''' The value is only stored: Matching and FeatureCursor never read it, so searched features
        ''' keep the class's spatial reference. ArcObjects projects returned shapes into the output
        ''' spatial reference.
        ''' </summary>
        Public Property OutputSpatialReference(ByVal fieldName As String) As ISpatialReference Implements ISpatialFilter.OutputSpatialReference
            Get
                Dim sr As ISpatialReference = Nothing
                m_outputRefs.TryGetValue(fieldName, sr)
                Return sr
            End Get
            Set(ByVal value As ISpatialReference)
                m_outputRefs(fieldName) = value
            End Set
        End Property
    End Class

    ''' <summary>A feature class in memory: fields, records by object id, and the shapefile it was
    ''' read from (if any).</summary>
    Public Class FeatureClass
        Implements IFeatureClass, IGeoDataset, IDataset, ITable, IClass

        Private ReadOnly m_name As String
        Private ReadOnly m_shapeType As esriGeometryType
        Private ReadOnly m_fields As New Fields()
        Private ReadOnly m_records As New SortedDictionary(Of Integer, Object())
        Private m_nextOid As Integer
        Friend m_sr As ISpatialReference
        Friend m_workspace As Workspace
        Friend Dirty As Boolean
        ''' <summary>The shapefile the class was read from and is saved to (Nothing: in memory only).</summary>
        Public Property SourcePath As String

        Public Sub New(ByVal name As String, ByVal shapeType As esriGeometryType, ByVal sr As ISpatialReference)
            m_name = name
            m_shapeType = shapeType
            m_sr = sr
            m_fields.List.Add(New Field("FID", esriFieldType.esriFieldTypeOID))
            m_fields.List.Add(New Field("Shape", esriFieldType.esriFieldTypeGeometry))
        End Sub

        Friend ReadOnly Property OidIndex As Integer = 0
        Friend ReadOnly Property ShapeIndex As Integer = 1

        ''' <summary>Adds an attribute field (only while the class holds no features).</summary>
        Public Sub AddField(ByVal f As Field)
            m_fields.List.Add(f)
            For Each key In m_records.Keys.ToList()
                Dim v = m_records(key)
                ReDim Preserve v(m_fields.List.Count - 1)
                m_records(key) = v
            Next
        End Sub

        ''' <summary>A schema change: existing features get a null value, and a class read from a
        ''' shapefile is written back at once.</summary>
        Private Sub AddFieldToClass(ByVal Field As IField) Implements IClass.AddField
            AddField(DirectCast(Field, Field))
            For Each v In m_records.Values
                v(v.Length - 1) = DBNull.Value
            Next
            If SourcePath IsNot Nothing Then ShapefileIO.Save(Me, SourcePath)
        End Sub

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return m_workspace
            End Get
        End Property

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return m_shapeType
            End Get
        End Property

        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Return m_fields.List(ShapeIndex).Name
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements IFeatureClass.Fields
            Get
                Return m_fields
            End Get
        End Property

        Public Function FindField(ByVal name As String) As Integer Implements IFeatureClass.FindField
            Return m_fields.FindField(name)
        End Function

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return m_sr
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim env As New EnvelopeClass() With {.SpatialReference = m_sr}
                For Each v In m_records.Values
                    Dim g = TryCast(v(ShapeIndex), IGeometry)
                    If g IsNot Nothing AndAlso Not g.IsEmpty Then env.Union(g.Envelope)
                Next
                Return env
            End Get
        End Property

        Public Function FeatureCount(ByVal filter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return Matching(filter, m_records.Keys).Count
        End Function

        ''' <summary>
        ''' The recycling flag is ignored. Each NextFeature gives a fresh copy, whereas an
        ''' ArcObjects recycling cursor hands back the same feature object each time.
        ''' </summary>
        Public Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New FeatureCursor(Me, Matching(filter, m_records.Keys))
        End Function

        ''' <summary>
        ''' Returns the same snapshot cursor as Search. Changes reach the class only through each
        ''' feature's Store, since this cursor has no UpdateFeature or DeleteFeature as an
        ''' ArcObjects update cursor does.
        ''' </summary>
        Public Function Update(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Update
            Return Search(filter, recycling)
        End Function

        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Dim f = DirectCast(CreateFeatureBuffer(), Feature)
            f.Store()
            Return f
        End Function

        Public Function CreateFeatureBuffer() As IFeatureBuffer
            Return New Feature(Me, -1, NewValues())
        End Function

        Public Function GetFeature(ByVal oid As Integer) As IFeature Implements IFeatureClass.GetFeature
            Dim f = GetFeatureOrNothing(oid)
            ' A missing id raises ArgumentException here, where ArcObjects raises a COM error.
            If f Is Nothing Then Throw New ArgumentException("No feature with object id " & oid)
            Return f
        End Function

        ''' <summary>All object ids, in order.</summary>
        Public ReadOnly Property Oids As List(Of Integer)
            Get
                Return m_records.Keys.ToList()
            End Get
        End Property

        Friend Function GetFeatureOrNothing(ByVal oid As Integer) As Feature
            Dim v As Object() = Nothing
            If Not m_records.TryGetValue(oid, v) Then Return Nothing
            Return New Feature(Me, oid, CopyValues(v))
        End Function

        Friend Function NewValues() As Object()
            Dim v(m_fields.List.Count - 1) As Object
            For i = 2 To v.Length - 1
                v(i) = DBNull.Value
            Next
            Return v
        End Function

        Friend Function CopyValues(ByVal v As Object()) As Object()
            Dim c = CType(v.Clone(), Object())
            Dim g = TryCast(c(ShapeIndex), GeometryBase)
            If g IsNot Nothing Then c(ShapeIndex) = g.Copy()
            Return c
        End Function

        Friend Function NewOid() As Integer
            m_nextOid += 1
            Return m_nextOid - 1
        End Function

        ''' <summary>Converts a value to what the field holds, as a table would on store.</summary>
        Friend Function Coerce(ByVal index As Integer, ByVal v As Object) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            Select Case m_fields.List(index).Type
                Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger
                    Return CInt(v)
                Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble
                    ' Single fields are stored as Double here, while ArcObjects gives a Single for
                    ' esriFieldTypeSingle.
                    Return CDbl(v)
                Case esriFieldType.esriFieldTypeDate
                    Return CDate(v)
                Case Else
                    Return CStr(v)
            End Select
        End Function

        Friend Sub Put(ByVal oid As Integer, ByVal values As Object())
            Dim stored = CopyValues(values)
            stored(OidIndex) = oid
            Dim g = TryCast(stored(ShapeIndex), IGeometry)
            If g IsNot Nothing AndAlso g.SpatialReference Is Nothing Then g.SpatialReference = m_sr
            Dim old As Object() = Nothing
            m_records.TryGetValue(oid, old)
            Record(oid, old)
            m_records(oid) = stored
            If oid >= m_nextOid Then m_nextOid = oid + 1
        End Sub

        Friend Sub Remove(ByVal oid As Integer)
            Dim old As Object() = Nothing
            If Not m_records.TryGetValue(oid, old) Then Exit Sub
            Record(oid, old)
            m_records.Remove(oid)
        End Sub

        ''' <summary>Notes, for the open edit operation, how to put a record back.</summary>
        Private Sub Record(ByVal oid As Integer, ByVal old As Object())
            Dirty = True
            If m_workspace IsNot Nothing Then
                m_workspace.Record(Sub()
                                       If old Is Nothing Then m_records.Remove(oid) Else m_records(oid) = old
                                   End Sub)
            End If
        End Sub

        ''' <summary>The ids of the records, among those given, that the filter lets through.</summary>
        Friend Function Matching(ByVal filter As IQueryFilter, ByVal candidates As IEnumerable(Of Integer)) As List(Of Integer)
            Dim result As New List(Of Integer)
            Dim where = If(filter Is Nothing, Nothing, WhereClause.Parse(filter.WhereClause, Me))
            Dim sf = TryCast(filter, ISpatialFilter)
            Dim query As NG.Geometry = Nothing, prepared As NetTopologySuite.Geometries.Prepared.IPreparedGeometry = Nothing
            If sf IsNot Nothing AndAlso sf.Geometry IsNot Nothing Then
                Dim g = DirectCast(DirectCast(sf.Geometry, GeometryBase).Copy(), GeometryBase)
                g.Project(m_sr)
                query = g.ToNts()
                prepared = NetTopologySuite.Geometries.Prepared.PreparedGeometryFactory.Prepare(query)
            End If
            For Each oid In candidates.ToList()
                Dim v As Object() = Nothing
                If Not m_records.TryGetValue(oid, v) Then Continue For
                If where IsNot Nothing AndAlso Not where(v) Then Continue For
                If query IsNot Nothing Then
                    Dim shape = TryCast(v(ShapeIndex), GeometryBase)
                    If shape Is Nothing OrElse shape.IsEmpty OrElse Not Relates(prepared, query, shape.ToNts(), sf.SpatialRel) Then Continue For
                End If
                result.Add(oid)
            Next
            Return result
        End Function

        Private Shared Function Relates(ByVal prepared As NetTopologySuite.Geometries.Prepared.IPreparedGeometry, ByVal query As NG.Geometry, ByVal target As NG.Geometry, ByVal rel As esriSpatialRelEnum) As Boolean
            Select Case rel
                Case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects, esriSpatialRelEnum.esriSpatialRelIndexIntersects
                    Return query.EnvelopeInternal.Intersects(target.EnvelopeInternal)
                Case esriSpatialRelEnum.esriSpatialRelContains
                    Return prepared.Contains(target)
                Case esriSpatialRelEnum.esriSpatialRelWithin
                    Return prepared.Within(target)
                Case esriSpatialRelEnum.esriSpatialRelTouches
                    Return prepared.Touches(target)
                Case esriSpatialRelEnum.esriSpatialRelOverlaps
                    Return prepared.Overlaps(target)
                Case esriSpatialRelEnum.esriSpatialRelCrosses
                    Return prepared.Crosses(target)
                Case Else
                    Return prepared.Intersects(target)
            End Select
        End Function
    End Class

    ''' <summary>The small where-clause language the queries use: conditions of the form
    ''' field op value (=, &lt;&gt;, &lt;, &gt;, &lt;=, &gt;=), field IN (…), field IS [NOT] NULL, joined by AND.</summary>
    Friend NotInheritable Class WhereClause
        Private Sub New()
        End Sub

        Shared Function Parse(ByVal text As String, ByVal fc As FeatureClass) As Func(Of Object(), Boolean)
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Dim tests As New List(Of Func(Of Object(), Boolean))
            For Each part In Regex.Split(text, "\s+AND\s+", RegexOptions.IgnoreCase)
                Dim m = Regex.Match(part.Trim(), "^""?(\w+)""?\s*(=|<>|<=|>=|<|>|\bIN\b|\bIS\s+NOT\b|\bIS\b)\s*(.*)$", RegexOptions.IgnoreCase)
                ' Anything outside the small language, such as OR, LIKE or parentheses, throws
                ' ArgumentException here, though a shapefile query in ArcObjects accepts them.
                If Not m.Success Then Throw New ArgumentException("Unsupported where clause: " & text)
                Dim index = fc.FindField(m.Groups(1).Value)
                If index < 0 Then Throw New ArgumentException("No field " & m.Groups(1).Value)
                Dim op = Regex.Replace(m.Groups(2).Value.ToUpperInvariant(), "\s+", " ")
                Dim rest = m.Groups(3).Value.Trim()
                Select Case op
                    Case "IS"
                        tests.Add(Function(v) IsDBNull(v(index)) OrElse v(index) Is Nothing)
                    Case "IS NOT"
                        tests.Add(Function(v) Not (IsDBNull(v(index)) OrElse v(index) Is Nothing))
                    Case "IN"
                        Dim items = rest.Trim("("c, ")"c).Split(","c).Select(Function(s) Literal(s)).ToList()
                        tests.Add(Function(v) items.Any(Function(i) Compare(v(index), i) = 0))
                    Case Else
                        Dim lit = Literal(rest)
                        tests.Add(Function(v)
                                      If IsDBNull(v(index)) OrElse v(index) Is Nothing Then Return False
                                      Dim c = Compare(v(index), lit)
                                      Select Case op
                                          Case "=" : Return c = 0
                                          Case "<>" : Return c <> 0
                                          Case "<" : Return c < 0
                                          Case ">" : Return c > 0
                                          Case "<=" : Return c <= 0
                                          Case Else : Return c >= 0
                                      End Select
                                  End Function)
                End Select
            Next
            Return Function(v) tests.All(Function(t) t(v))
        End Function

        Private Shared Function Literal(ByVal s As String) As Object
            s = s.Trim()
            If s.StartsWith("'") Then Return s.Trim("'"c).Replace("''", "'")
            Return Double.Parse(s, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Compare(ByVal a As Object, ByVal b As Object) As Integer
            If TypeOf b Is Double AndAlso IsNumeric(a) Then Return CDbl(a).CompareTo(CDbl(b))
            Return String.Compare(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>A set of selected object ids of one feature class.</summary>
    Public Class SelectionSet
        Implements ISelectionSet2

        Friend ReadOnly FeatureClass As FeatureClass
        Friend ReadOnly Ids As New SortedSet(Of Integer)

        Friend Sub New(ByVal fc As FeatureClass)
            FeatureClass = fc
        End Sub

        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Ids.IntersectWith(FeatureClass.Oids)
                Return Ids.Count
            End Get
        End Property

        Public Sub Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean, ByRef cursor As ICursor) Implements ISelectionSet.Search
            cursor = New FeatureCursor(FeatureClass, FeatureClass.Matching(filter, Ids))
        End Sub
    End Class

    ''' <summary>A folder of shapefiles (or a workspace in memory): its feature classes and the
    ''' edit session's log of operations.</summary>
    Public Class Workspace
        Implements IWorkspace, IFeatureWorkspace, IVersionedWorkspace, IVersion

        Friend ReadOnly Classes As New List(Of FeatureClass)
        Private m_operation As List(Of Action)
        Private m_session As List(Of List(Of Action))

        ''' <summary>A folder of shapefiles, or classes in memory of the same kind.</summary>
        Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
            Get
                Return esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property

        Public Sub Add(ByVal fc As FeatureClass)
            fc.m_workspace = Me
            Classes.Add(fc)
        End Sub

        Public Function OpenTable(ByVal name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim fc = Classes.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            If fc Is Nothing Then Throw New ArgumentException("No table " & name)
            Return fc
        End Function

        ''' <summary>A shapefile workspace has no versions: every name finds the workspace itself.</summary>
        Public Function FindVersion(ByVal name As String) As IVersion Implements IVersionedWorkspace.FindVersion
            Return Me
        End Function

        ''' <summary>
        ''' Does nothing here; in ArcObjects it brings the version up to its latest saved state.
        ''' </summary>
        Public Sub RefreshVersion() Implements IVersion.RefreshVersion
        End Sub

        Public Sub StartEditing()
            m_session = New List(Of List(Of Action))
            For Each fc In Classes
                fc.Dirty = False
            Next
        End Sub

        Public Sub StartOperation()
            If m_session IsNot Nothing Then m_operation = New List(Of Action)
        End Sub

        Public Sub StopOperation()
            If m_operation IsNot Nothing Then m_session.Add(m_operation)
            m_operation = Nothing
        End Sub

        ''' <summary>Puts back what the open operation changed.</summary>
        Public Sub AbortOperation()
            Undo(m_operation)
            m_operation = Nothing
        End Sub

        ''' <summary>Ends the session: saving writes the changed shapefiles, otherwise every
        ''' operation of the session is put back.</summary>
        Public Sub StopEditing(ByVal save As Boolean)
            If m_operation IsNot Nothing Then StopOperation()
            If save Then
                For Each fc In Classes.Where(Function(c) c.Dirty AndAlso c.SourcePath IsNot Nothing)
                    ShapefileIO.Save(fc, fc.SourcePath)
                Next
            Else
                For i = m_session.Count - 1 To 0 Step -1
                    Undo(m_session(i))
                Next
            End If
            m_session = Nothing
        End Sub

        Private Shared Sub Undo(ByVal actions As List(Of Action))
            If actions Is Nothing Then Exit Sub
            For i = actions.Count - 1 To 0 Step -1
                actions(i)()
            Next
        End Sub

        Friend Sub Record(ByVal undo As Action)
            If m_operation IsNot Nothing Then
                m_operation.Add(undo)
            ElseIf m_session IsNot Nothing Then
                m_session.Add(New List(Of Action) From {undo})
            End If
        End Sub
    End Class

    Public Class EnumTableVersionChanges
        Implements ICollectionTableVersionChanges, IEnumTableVersionChanges

        Private ReadOnly m_pairs As New List(Of KeyValuePair(Of ITable, ITable))
        Private m_index As Integer

        Public Sub Add(ByVal oldTable As ITable, ByVal newTable As ITable) Implements ICollectionTableVersionChanges.Add
            m_pairs.Add(New KeyValuePair(Of ITable, ITable)(oldTable, newTable))
        End Sub

        Public Sub RemoveAll() Implements ICollectionTableVersionChanges.RemoveAll
            m_pairs.Clear()
            m_index = 0
        End Sub

        Public Sub [Next](ByRef oldTable As ITable, ByRef newTable As ITable) Implements IEnumTableVersionChanges.Next
            If m_index < m_pairs.Count Then
                oldTable = m_pairs(m_index).Key
                newTable = m_pairs(m_index).Value
                m_index += 1
            Else
                oldTable = Nothing
                newTable = Nothing
            End If
        End Sub

        Public Sub Reset() Implements IEnumTableVersionChanges.Reset
            m_index = 0
        End Sub
    End Class

End Namespace
