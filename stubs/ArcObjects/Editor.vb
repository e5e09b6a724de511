' Stand-in for ArcObjects: ESRI.ArcGIS.Editor. The editor extension: one edit session shared by
' every Editor object of the process (as ArcMap has one editor), its operations, current layer,
' snapping and events.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Editor

    ''' <summary>
    ''' Imitates the ArcMap editor with one session state shared by every Editor object: Attach
    ''' replaces that state for a new map, StartEditing opens an edit on the workspace and makes the
    ''' first editable layer current, and operations and StopEditing pass through to that workspace.
    ''' Each event is raised on every Editor still alive, tracked by weak references, so any
    ''' instance's handlers see changes made through any other.
    ''' </summary>
    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
    End Enum

    Public Interface IEditor
        ReadOnly Property Display As IScreenDisplay
        ReadOnly Property EditState As esriEditState
        ReadOnly Property EditWorkspace As IWorkspace
        Sub StartOperation()
        Sub StopOperation(ByVal menuText As String)
        Sub AbortOperation()
        Sub InvertAgent(ByVal location As IPoint, ByVal hDC As Integer)
    End Interface

    Public Interface IEditLayers
        ReadOnly Property CurrentLayer As IFeatureLayer
        Function IsEditable(ByVal layer As IFeatureLayer) As Boolean
    End Interface

    Public Interface ISnapEnvironment
        ''' <summary>The snap tolerance in pixels.</summary>
        Property SnapTolerance As Double
        Function SnapPoint(ByVal point As IPoint) As Boolean
    End Interface

    Public Class Editor
        Implements IEditor, IEditLayers, ISnapEnvironment

        Private Class SessionState
            Public Map As Map
            Public Workspace As Workspace
            Public CurrentLayer As IFeatureLayer
            Public Editing As Boolean
            Public SnapTolerance As Double = 10
            Public LastOperation As String
        End Class

        Private Shared s_state As New SessionState()
        Private Shared ReadOnly s_instances As New List(Of WeakReference(Of Editor))

        Public Event OnStartEditing()
        Public Event OnStopEditing()
        Public Event OnStartOperation()
        Public Event OnStopOperation()
        Public Event OnCurrentLayerChanged()
        Public Event OnCurrentTaskChanged()
        Public Event OnSetSnapping()
        Public Event OnSelectionChanged()
        Public Event OnCreateFeature(ByVal obj As IFeature)

        Private Enum Happening
            StartEditing
            StopEditing
            StartOperation
            StopOperation
            CurrentLayerChanged
            SelectionChanged
            CreateFeature
        End Enum

        Public Sub New()
            SyncLock s_instances
                s_instances.RemoveAll(Function(w) Not w.TryGetTarget(Nothing))
                s_instances.Add(New WeakReference(Of Editor)(Me))
            End SyncLock
        End Sub

        ''' <summary>The host starts a new session on its map: no edit session yet.</summary>
        Public Shared Sub Attach(ByVal map As Map)
            s_state = New SessionState() With {.Map = map}
        End Sub

        Private Shared Sub Fire(ByVal what As Happening, Optional ByVal obj As IFeature = Nothing)
            Dim live As New List(Of Editor)
            SyncLock s_instances
                For Each w In s_instances
                    Dim e As Editor = Nothing
                    If w.TryGetTarget(e) Then live.Add(e)
                Next
            End SyncLock
            For Each e In live
                e.Raise(what, obj)
            Next
        End Sub

        Private Sub Raise(ByVal what As Happening, ByVal obj As IFeature)
            Select Case what
                Case Happening.StartEditing : RaiseEvent OnStartEditing()
                Case Happening.StopEditing : RaiseEvent OnStopEditing()
                Case Happening.StartOperation : RaiseEvent OnStartOperation()
                Case Happening.StopOperation : RaiseEvent OnStopOperation()
                Case Happening.CurrentLayerChanged : RaiseEvent OnCurrentLayerChanged()
                Case Happening.SelectionChanged : RaiseEvent OnSelectionChanged()
                Case Happening.CreateFeature : RaiseEvent OnCreateFeature(obj)
            End Select
        End Sub

        Public ReadOnly Property Display As IScreenDisplay Implements IEditor.Display
            Get
                Return If(s_state.Map Is Nothing, Nothing, s_state.Map.ScreenDisplay)
            End Get
        End Property

        Public ReadOnly Property EditState As esriEditState Implements IEditor.EditState
            Get
                Return If(s_state.Editing, esriEditState.esriStateEditing, esriEditState.esriStateNotEditing)
            End Get
        End Property

        Public ReadOnly Property EditWorkspace As IWorkspace Implements IEditor.EditWorkspace
            Get
                Return s_state.Workspace
            End Get
        End Property

        ''' <summary>The name of the last operation stopped (what Undo would name).</summary>
        Public ReadOnly Property LastOperation As String
            Get
                Return s_state.LastOperation
            End Get
        End Property

        ''' <summary>Edits the feature layers of the map that belong to the workspace.</summary>
        Public Sub StartEditing(ByVal workspace As IWorkspace)
            If s_state.Editing Then Exit Sub
            s_state.Workspace = DirectCast(workspace, Workspace)
            s_state.Workspace.StartEditing()
            s_state.Editing = True
            s_state.CurrentLayer = EditableLayers().FirstOrDefault()
            Fire(Happening.StartEditing)
            Fire(Happening.CurrentLayerChanged)
        End Sub

        ''' <summary>The map's selection changed (ISelectionEvents.SelectionChanged): while editing,
        ''' that is the edit selection.</summary>
        Friend Shared Sub NotifySelectionChanged()
            If s_state.Editing Then Fire(Happening.SelectionChanged)
        End Sub

        ''' <summary>A new feature was stored: in the edit workspace, that is OnCreateFeature.</summary>
        Friend Shared Sub NotifyCreated(ByVal feature As Feature)
            If s_state.Editing AndAlso feature.Owner.Workspace Is s_state.Workspace Then Fire(Happening.CreateFeature, feature)
        End Sub

        Public Sub StopEditing(ByVal saveChanges As Boolean)
            If Not s_state.Editing Then Exit Sub
            s_state.Workspace.StopEditing(saveChanges)
            s_state.Editing = False
            Fire(Happening.StopEditing)
            If s_state.Map IsNot Nothing Then s_state.Map.Refresh()
        End Sub

        Public Sub StartOperation() Implements IEditor.StartOperation
            If s_state.Workspace Is Nothing OrElse Not s_state.Editing Then Throw New InvalidOperationException("Not editing")
            s_state.Workspace.StartOperation()
            Fire(Happening.StartOperation)
        End Sub

        Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
            If s_state.Workspace Is Nothing Then Exit Sub
            s_state.Workspace.StopOperation()
            s_state.LastOperation = menuText
            Fire(Happening.StopOperation)
        End Sub

        Public Sub AbortOperation() Implements IEditor.AbortOperation
            If s_state.Workspace IsNot Nothing Then s_state.Workspace.AbortOperation()
        End Sub

        ''' <summary>
        ''' The body is empty, so nothing is drawn, whereas in ArcObjects InvertAgent draws the edit
        ''' agent symbol at the given location on the device context.
        ''' </summary>
        Public Sub InvertAgent(ByVal location As IPoint, ByVal hDC As Integer) Implements IEditor.InvertAgent
        End Sub

        Private Function EditableLayers() As List(Of IFeatureLayer)
            Dim list As New List(Of IFeatureLayer)
            If s_state.Map Is Nothing Then Return list
            For i = 0 To s_state.Map.LayerCount - 1
                Dim l = TryCast(s_state.Map.Layer(i), IFeatureLayer)
                If l IsNot Nothing AndAlso IsEditable(l) Then list.Add(l)
            Next
            Return list
        End Function

        Public ReadOnly Property CurrentLayer As IFeatureLayer Implements IEditLayers.CurrentLayer
            Get
                Return If(s_state.Editing, s_state.CurrentLayer, Nothing)
            End Get
        End Property

        ''' <summary>
        ''' The subtype argument is ignored here, whereas ArcObjects also sets the current subtype
        ''' from it.
        ''' </summary>
        Public Sub SetCurrentLayer(ByVal layer As IFeatureLayer, ByVal subtype As Integer)
            s_state.CurrentLayer = layer
            Fire(Happening.CurrentLayerChanged)
        End Sub

        Public Function IsEditable(ByVal layer As IFeatureLayer) As Boolean Implements IEditLayers.IsEditable
            Return s_state.Editing AndAlso layer IsNot Nothing AndAlso layer.FeatureClass IsNot Nothing AndAlso
                DirectCast(layer.FeatureClass, IDataset).Workspace Is s_state.Workspace
        End Function

        Public Property SnapTolerance As Double Implements ISnapEnvironment.SnapTolerance
            Get
                Return s_state.SnapTolerance
            End Get
            Set(ByVal value As Double)
                s_state.SnapTolerance = value
            End Set
        End Property

        ''' <summary>Moves the point (map units) onto the nearest vertex of the editable layers
        ''' within the snap tolerance.</summary>
        Public Function SnapPoint(ByVal point As IPoint) As Boolean Implements ISnapEnvironment.SnapPoint
            ' This stub takes the nearest vertex of any feature in every editable layer, within
            ' the pixel tolerance scaled to map units, whereas ArcObjects snaps by the snap agents
            ' set in the snap environment.
            If Not s_state.Editing OrElse point Is Nothing OrElse point.IsEmpty Then Return False
            Dim scale = DirectCast(s_state.Map.ScreenDisplay.DisplayTransformation, DisplayTransformation).Scale
            Dim best = s_state.SnapTolerance * scale
            Dim found As NetTopologySuite.Geometries.Coordinate = Nothing
            Dim here As New NetTopologySuite.Geometries.Coordinate(point.X, point.Y)
            For Each l In EditableLayers()
                Dim cursor = l.FeatureClass.Search(Nothing, False)
                Dim f = cursor.NextFeature()
                While f IsNot Nothing
                    Dim g = TryCast(f.ShapeCopy, GeometryBase)
                    If g IsNot Nothing AndAlso Not g.IsEmpty Then
                        g.Project(s_state.Map.SpatialReference)
                        For Each c In g.ToNts().Coordinates
                            Dim d = c.Distance(here)
                            If d <= best Then best = d : found = c
                        Next
                    End If
                    f = cursor.NextFeature()
                End While
            Next
            If found Is Nothing Then Return False
            point.PutCoords(found.X, found.Y)
            Return True
        End Function
    End Class

End Namespace
