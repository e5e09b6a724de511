' Stand-in for the ArcMap program's session: what the host window and the tests both use to open
' layers, edit, select, make commands with the host's hook and drive tools at map coordinates.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Editor

Namespace ArcMapHost

    Public Class HostSession
        Public ReadOnly Property Application As AppRef
        Public ReadOnly Property Document As MxDocument
        Public ReadOnly Property Map As Map
        Public ReadOnly Property Display As ScreenDisplay
        Public ReadOnly Property Editor As New Editor()
        Private ReadOnly m_workspaces As New Dictionary(Of String, Workspace)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>A new map in a new application; the editor starts over on it.</summary>
        Public Sub New(Optional ByVal window As Control = Nothing)
            Display = New ScreenDisplay() With {.Window = window}
            Map = New Map(Display)
            Document = New MxDocument(Map)
            Application = New AppRef(Document, Display)
            ESRI.ArcGIS.Editor.Editor.Attach(Map)
            CommandRegistry.Instances.Clear()
            Tracking.Pending = Nothing
        End Sub

        ''' <summary>Makes the classes of an assembly known to the bars and the Commands list.</summary>
        Public Sub LoadAssembly(ByVal asm As Reflection.Assembly)
            For Each t In asm.GetTypes()
                If Not t.IsAbstract AndAlso (GetType(BaseCommand).IsAssignableFrom(t) OrElse GetType(BaseToolbar).IsAssignableFrom(t) OrElse GetType(BaseMenu).IsAssignableFrom(t)) AndAlso Not CommandRegistry.Types.Contains(t) Then
                    CommandRegistry.Types.Add(t)
                End If
            Next
        End Sub

        ''' <summary>Builds the application's command bars from the loaded bar and menu classes, as
        ''' ArcMap does at start; ICommandBars.Find and CurrentTool then work on them.</summary>
        Public Sub OpenBars()
            Dim bars = DirectCast(Document.CommandBars, CommandBars).Bars
            For Each t In CommandRegistry.Types
                If Not GetType(BaseCommand).IsAssignableFrom(t) AndAlso Not bars.Any(Function(b) b.Type Is t) Then bars.Add(New CommandBar(t, Application))
            Next
        End Sub

        ''' <summary>The item of a command class: its item on a bar, else one of its own (a class picked
        ''' from the Commands list); the command is the host's one instance of the class.</summary>
        Public Function ItemFor(ByVal t As Type) As CommandItem
            Return If(TryCast(Document.CommandBars.Find(t.FullName), CommandItem), New CommandItem(t, CommandRegistry.Instance(t, Application)))
        End Function

        Private Function WorkspaceFor(ByVal folder As String) As Workspace
            Dim ws As Workspace = Nothing
            If Not m_workspaces.TryGetValue(folder, ws) Then
                ws = New Workspace()
                m_workspaces(folder) = ws
            End If
            Return ws
        End Function

        Private Function AddLayer(ByVal fc As FeatureClass, ByVal folder As String) As FeatureLayer
            WorkspaceFor(folder).Add(fc)
            Dim layer As New FeatureLayer() With {.Name = fc.Name, .FeatureClass = fc}
            Map.AddLayer(layer)
            ZoomToFullExtent()
            Return layer
        End Function

        ''' <summary>Opens a shapefile as a feature layer; its folder is its workspace.</summary>
        Public Function OpenShapefile(ByVal path As String) As FeatureLayer
            path = IO.Path.GetFullPath(path)
            Return AddLayer(ShapefileIO.Load(path), IO.Path.GetDirectoryName(path))
        End Function

        ''' <summary>A layer in memory (one workspace for all of them) from shapes in WKT, with text
        ''' attribute fields named by fieldNames and each feature's values in the same order.</summary>
        Public Function AddLayer(ByVal name As String, ByVal shapeType As esriGeometryType, ByVal wkts As IEnumerable(Of String),
                                 Optional ByVal fieldNames As String() = Nothing, Optional ByVal values As IEnumerable(Of Object()) = Nothing,
                                 Optional ByVal sr As ISpatialReference = Nothing) As FeatureLayer
            Dim fc As New FeatureClass(name, shapeType, If(sr, SpatialReferences.FromWkt("")))
            For Each f In If(fieldNames, New String() {})
                fc.AddField(New Field(f, esriFieldType.esriFieldTypeString))
            Next
            Dim rows = If(values, New List(Of Object())).ToList()
            Dim i = 0
            For Each w In wkts
                Dim buffer = DirectCast(fc.CreateFeatureBuffer(), Feature)
                buffer.Shape = Shape(w, shapeType, fc.SpatialReference)
                If i < rows.Count Then
                    For k = 0 To rows(i).Length - 1
                        buffer.Value(k + 2) = rows(i)(k)
                    Next
                End If
                buffer.Store()
                i += 1
            Next
            fc.Dirty = False
            Return AddLayer(fc, "")
        End Function

        ''' <summary>A shape of the given kind from WKT.</summary>
        Public Shared Function Shape(ByVal wkt As String, ByVal kind As esriGeometryType, Optional ByVal sr As ISpatialReference = Nothing) As GeometryBase
            Return GeometryBase.FromNts(New NetTopologySuite.IO.WKTReader().Read(wkt), kind, sr)
        End Function

        Public Sub ZoomToFullExtent()
            Dim full = Map.FullExtent
            If Not full.IsEmpty Then
                full.Expand(1.1, 1.1, True)
                Map.Extent = full
            End If
        End Sub

        ''' <summary>Starts editing the workspace of the layer and makes it the target layer.</summary>
        Public Sub StartEditing(ByVal target As FeatureLayer)
            Editor.StartEditing(DirectCast(target.FeatureClass, IDataset).Workspace)
            Editor.SetCurrentLayer(target, 0)
        End Sub

        Public Sub StopEditing(ByVal save As Boolean)
            Editor.StopEditing(save)
        End Sub

        ''' <summary>Selects the features with these object ids (a new selection).</summary>
        Public Sub [Select](ByVal layer As FeatureLayer, ParamArray oids As Integer())
            layer.ClearSelection()
            Dim sel = DirectCast(layer.SelectionSet, SelectionSet)
            sel.Ids.UnionWith(oids)
            Map.SelectionChanged()
        End Sub

        ''' <summary>Selects the features the envelope meets, as the host's select tool does.</summary>
        Public Sub SelectByRectangle(ByVal env As IEnvelope)
            Map.ClearSelection()
            For i = 0 To Map.LayerCount - 1
                Dim l = TryCast(Map.Layer(i), FeatureLayer)
                If l IsNot Nothing AndAlso l.Visible Then
                    l.SelectFeatures(New SpatialFilter() With {.Geometry = env}, esriSelectionResultEnum.esriSelectionResultNew, False)
                End If
            Next
            Map.SelectionChanged()
        End Sub

        ''' <summary>Makes a command or tool as the host does: created, then hooked to the application.</summary>
        Public Function CreateCommand(Of T As BaseCommand)() As T
            Dim c = Activator.CreateInstance(Of T)()
            c.OnCreate(Application)
            Return c
        End Function

        ''' <summary>The pixel of a map point on the map window.</summary>
        Public Function ToPixel(ByVal x As Double, ByVal y As Double) As System.Drawing.Point
            Dim px, py As Integer
            Display.DisplayTransformation.FromMapPoint(New ESRI.ArcGIS.Geometry.Point() With {.X = x, .Y = y}, px, py)
            Return New System.Drawing.Point(px, py)
        End Function

        Public Sub MouseDown(ByVal tool As BaseTool, ByVal x As Double, ByVal y As Double, Optional ByVal button As Integer = 1, Optional ByVal shift As Integer = 0)
            Dim p = ToPixel(x, y)
            tool.OnMouseDown(button, shift, p.X, p.Y)
        End Sub

        Public Sub MouseMove(ByVal tool As BaseTool, ByVal x As Double, ByVal y As Double, Optional ByVal button As Integer = 0, Optional ByVal shift As Integer = 0)
            Dim p = ToPixel(x, y)
            tool.OnMouseMove(button, shift, p.X, p.Y)
        End Sub

        Public Sub MouseUp(ByVal tool As BaseTool, ByVal x As Double, ByVal y As Double, Optional ByVal button As Integer = 1, Optional ByVal shift As Integer = 0)
            Dim p = ToPixel(x, y)
            tool.OnMouseUp(button, shift, p.X, p.Y)
        End Sub

        ''' <summary>A click: press and release at one map point.</summary>
        Public Sub Click(ByVal tool As BaseTool, ByVal x As Double, ByVal y As Double, Optional ByVal button As Integer = 1, Optional ByVal shift As Integer = 0)
            MouseDown(tool, x, y, button, shift)
            MouseUp(tool, x, y, button, shift)
        End Sub

        ''' <summary>A drag through map points: the rubber band a tool starts on the press follows it,
        ''' and the tool gets the press, the moves and the release.</summary>
        Public Sub Drag(ByVal tool As BaseTool, ByVal points As Double(,), Optional ByVal button As Integer = 1, Optional ByVal shift As Integer = 0)
            Dim pts As New List(Of IPoint)
            For i = 0 To points.GetLength(0) - 1
                pts.Add(New ESRI.ArcGIS.Geometry.Point() With {.X = points(i, 0), .Y = points(i, 1), .SpatialReference = Map.SpatialReference})
            Next
            Tracking.Pending = pts
            MouseDown(tool, pts(0).X, pts(0).Y, button, shift)
            For i = 1 To pts.Count - 1
                MouseMove(tool, pts(i).X, pts(i).Y, button, shift)
            Next
            MouseUp(tool, pts(pts.Count - 1).X, pts(pts.Count - 1).Y, button, shift)
            Tracking.Pending = Nothing
        End Sub

        ''' <summary>The features of a layer, in object id order.</summary>
        Public Function Features(ByVal layer As IFeatureLayer) As List(Of IFeature)
            Dim list As New List(Of IFeature)
            Dim cursor = layer.FeatureClass.Search(Nothing, False)
            Dim f = cursor.NextFeature()
            While f IsNot Nothing
                list.Add(f)
                f = cursor.NextFeature()
            End While
            Return list
        End Function

        ''' <summary>The map's graphic elements.</summary>
        Public ReadOnly Property Graphics As IList(Of IElement)
            Get
                Return Map.Elements
            End Get
        End Property
    End Class

End Namespace
