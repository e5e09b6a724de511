' Stand-in for ArcObjects: ESRI.ArcGIS.Geodatabase interfaces and enums, as far as the project uses them.
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.CompilerServices

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
    End Enum

    ''' <summary>
    ''' The values match ArcObjects, but this enum leaves out esriSpatialRelUndefined (0) and
    ''' esriSpatialRelRelation (9).
    ''' </summary>
    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects = 1
        esriSpatialRelEnvelopeIntersects = 2
        esriSpatialRelIndexIntersects = 3
        esriSpatialRelTouches = 4
        esriSpatialRelOverlaps = 5
        esriSpatialRelCrosses = 6
        esriSpatialRelWithin = 7
        esriSpatialRelContains = 8
    End Enum

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
    End Interface

    ''' <summary>Sets up a new field before it is added to a class.</summary>
    Public Interface IFieldEdit
        WriteOnly Property Name_2 As String
        WriteOnly Property Type_2 As esriFieldType
        WriteOnly Property Length_2 As Integer
        WriteOnly Property Scale_2 As Integer
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal name As String) As Integer
    End Interface

    Public Interface IFeatureBuffer
    End Interface

    Public Interface IFeature
        ReadOnly Property OID As Integer
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
        Property Value(ByVal index As Integer) As Object
        ReadOnly Property Fields As IFields
        Sub Store()
        Sub Delete()
    End Interface

    Public Interface ICursor
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property GeometryField As String
        Property SpatialRel As esriSpatialRelEnum
        Property OutputSpatialReference(ByVal fieldName As String) As ISpatialReference
    End Interface

    Public Module SpatialFilterExtensions
        ''' <summary>The accessor form of ISpatialFilter.OutputSpatialReference, as the code also calls it.</summary>
        <Extension()>
        Public Sub set_OutputSpatialReference(ByVal filter As ISpatialFilter, ByVal fieldName As String, ByVal sr As ISpatialReference)
            filter.OutputSpatialReference(fieldName) = sr
        End Sub
    End Module

    Public Interface ITable
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    Public Enum esriWorkspaceType
        ''' <summary>
        ''' Only the file-system kind is declared; ArcObjects also has esriLocalDatabaseWorkspace
        ''' (1) and esriRemoteDatabaseWorkspace (2).
        ''' </summary>
        esriFileSystemWorkspace = 0
    End Enum

    Public Interface IWorkspace
        ReadOnly Property Type As esriWorkspaceType
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Workspace As IWorkspace
    End Interface

    ''' <summary>The schema side of a feature class: a field added to it.</summary>
    Public Interface IClass
        Sub AddField(ByVal Field As IField)
    End Interface

    Public Interface IFeatureClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property Fields As IFields
        Function FindField(ByVal name As String) As Integer
        Function FeatureCount(ByVal filter As IQueryFilter) As Integer
        Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
        Function Update(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
        Function CreateFeature() As IFeature
        Function GetFeature(ByVal oid As Integer) As IFeature
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenTable(ByVal name As String) As ITable
    End Interface

    Public Interface IVersion
        Sub RefreshVersion()
    End Interface

    Public Interface IVersionedWorkspace
        Function FindVersion(ByVal name As String) As IVersion
    End Interface

    ''' <summary>Implemented by geodatabase workspaces only; a shapefile folder has no release.</summary>
    Public Interface IGeodatabaseRelease
        ReadOnly Property CurrentRelease As Boolean
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean, ByRef cursor As ICursor)
    End Interface

    Public Interface ISelectionSet2
        Inherits ISelectionSet
    End Interface

    ''' <summary>In ArcObjects this lives in Geodatabase; its coclass InvalidArea is in Carto.</summary>
    Public Interface IInvalidArea
        Property Display As ESRI.ArcGIS.Display.IScreenDisplay
        Sub Add(ByVal dirtyObject As Object)
        Sub Invalidate(ByVal screenCache As Short)
    End Interface

    Public Interface ICollectionTableVersionChanges
        Sub Add(ByVal oldTable As ITable, ByVal newTable As ITable)
        Sub RemoveAll()
    End Interface

    Public Interface IEnumTableVersionChanges
        Sub [Next](ByRef oldTable As ITable, ByRef newTable As ITable)
        Sub Reset()
    End Interface

    Public Interface IRelQueryTableManage
        Sub VersionChanged(ByVal oldWorkspace As IFeatureWorkspace, ByVal newWorkspace As IFeatureWorkspace, ByVal changes As ICollectionTableVersionChanges)
    End Interface

End Namespace
