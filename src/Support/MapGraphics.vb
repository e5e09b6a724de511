' Draws geometries on the focus map of the application held by MapSession.MxApplication in two
' ways. The first paints directly onto the screen display without storing anything in the map,
' either once (drawPl, drawPg, drawPnt) or as a timed flash (ETFlashGeometry). The second adds
' named graphic elements to the map's graphics container. ET_DeleteGraphicElements uses those
' names to find and remove elements, and ETS_DrawPl relies on it to replace an earlier line with
' the same name. ET_PopulateGraphicsDialog reads the same container to collect element names and
' type labels, then shows them in LayerSelectionForm as a modal dialog.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports System.Windows.Forms
Imports System.Drawing

Namespace Support

    Partial Module MapGraphics


        ''' <summary>
        ''' Module-level state shared by drawPl, drawPg and drawPnt. Each call reassigns these
        ''' fields, so they hold only the document, view, display and symbol from the most recent
        ''' call.
        ''' </summary>
        Dim pMxDoc As IMxDocument
        Dim pActiveView As IActiveView
        Dim pDisplay As IScreenDisplay
        Dim pLSymbol As ISimpleLineSymbol
        Dim pFSymbol As ISimpleFillSymbol
        Dim pMSymbol As ISimpleMarkerSymbol
        Dim pColor As IRgbColor
        Dim pScreenDisplay As IScreenDisplay

        ''' <summary>
        ''' Paints the polyline once on the screen display in the given RGB colour. The alpha of C
        ''' is ignored. No element is added to the map, so the line is not kept in the graphics
        ''' container. Any error is swallowed by the empty Catch.
        ''' </summary>
        Sub drawPl(ByVal pL As IPolyline, ByVal C As System.Drawing.Color)
            Try
                Dim iApp As IApplication = MapSession.MxApplication
                pMxDoc = iApp.Document
                pActiveView = pMxDoc.FocusMap
                pDisplay = pActiveView.ScreenDisplay


                ' A new symbol and colour are created on each call, so earlier drawings keep the
                ' colour they were painted with. The width is fixed at 2.
                pLSymbol = New SimpleLineSymbol
                pColor = New RgbColor
                pColor.Red = C.R
                pColor.Green = C.G
                pColor.Blue = C.B

                pLSymbol.Color = pColor
                pLSymbol.Width = 2

                With pDisplay
                    ' StartDrawing and FinishDrawing must bracket SetSymbol and the draw call. The
                    ' display only paints between them.
                    .StartDrawing(pDisplay.hDC, -1)
                    .SetSymbol(pLSymbol)
                    .DrawPolyline(pL)
                    .FinishDrawing()
                End With
            Catch
            Finally
                ' Runs after success and after a swallowed error alike. Only the document field is
                ' passed on; the view, display and symbol fields keep their references.
                ETReleaseObject(pMxDoc)
            End Try

        End Sub

        ''' <summary>
        ''' Paints the polygon once with a simple fill in the given RGB colour. Unlike its siblings
        ''' it has no Try block, so an exception reaches the caller and the release call at the end
        ''' is skipped.
        ''' </summary>
        Sub drawPg(ByVal pG As IPolygon, ByVal C As System.Drawing.Color)

            Dim iApp As IApplication = MapSession.MxApplication
            pMxDoc = iApp.Document
            pActiveView = pMxDoc.FocusMap
            pDisplay = pActiveView.ScreenDisplay

            ' Only the colour is set on the fill symbol; its style and outline stay at the
            ' symbol's defaults.
            pFSymbol = New SimpleFillSymbol
            pColor = New RgbColor
            pColor.Red = C.R
            pColor.Green = C.G
            pColor.Blue = C.B
            pFSymbol.Color = pColor

            With pDisplay
                .StartDrawing(pDisplay.hDC, -1)
                .SetSymbol(pFSymbol)
                .DrawPolygon(pG)
                .FinishDrawing()
            End With

            Call ETReleaseObject(pMxDoc)
        End Sub


        ''' <summary>
        ''' Paints a single point as a simple marker of size 8 in the given RGB colour. Errors are
        ''' swallowed.
        ''' </summary>
        Sub drawPnt(ByVal pnt As IPoint, ByVal C As System.Drawing.Color)
            Try
                Dim iApp As IApplication = MapSession.MxApplication
                pMxDoc = iApp.Document
                pActiveView = pMxDoc.FocusMap
                pDisplay = pActiveView.ScreenDisplay


                pMSymbol = New SimpleMarkerSymbol
                pMSymbol.Size = 8
                pColor = New RgbColor
                pColor.Red = C.R
                pColor.Green = C.G
                pColor.Blue = C.B

                pMSymbol.Color = pColor

                With pDisplay
                    .StartDrawing(pDisplay.hDC, -1)
                    .SetSymbol(pMSymbol)
                    .DrawPoint(pnt)
                    .FinishDrawing()
                End With
            Catch
            Finally
                ETReleaseObject(pMxDoc)
            End Try

        End Sub
        ''' <summary>
        ''' Adds a lasting marker element at pPoint, named sName, to the focus map. The name is what
        ''' ET_DeleteGraphicElements later matches on, so callers that pass the same name can remove
        ''' the element later. With the default empty name, every unnamed element would match
        ''' together.
        ''' </summary>
        Public Sub ET_DrawPointGraphic(ByVal pPoint As IPoint, Optional ByVal sName As String = "")

            'draw a point using a marker element
            Dim pActiveView As IActiveView
            Dim pGraphicsContainer As IGraphicsContainer
            Dim pElement As IElement
            Dim pElementProp As IElementProperties
            Dim pEnv As IEnvelope
            Dim pMap As IMap
            Dim pMarkerSymbol As ESRI.ArcGIS.Display.IMarkerSymbol
            Dim pMxDoc As IMxDocument = Nothing
            Dim pMarkerElement As IMarkerElement
            Dim pScrDisp As IScreenDisplay
            Dim pApp As IApplication


            Try
                ' The symbol comes from a style lookup by a resource key. It is assigned to an
                ' IMarkerSymbol through the late-bound conversion that Option Strict Off allows,
                ' so a symbol of another kind fails here and lands in the Catch.
                pMarkerSymbol = ET_GetStyleSymbol(ResourceStrings.atr(9170))

                pApp = MapSession.MxApplication
                pMxDoc = pApp.Document
                pActiveView = pMxDoc.FocusMap
                pMap = pMxDoc.FocusMap

                pGraphicsContainer = pMxDoc.FocusMap
                ' A Nothing point adds nothing and refreshes nothing. The Finally block still
                ' runs.
                If pPoint Is Nothing = False Then
                    pEnv = pPoint.Envelope

                    pMarkerElement = New MarkerElement
                    pMarkerElement.Symbol = pMarkerSymbol
                    pElement = pMarkerElement
                    pElement.Geometry = pPoint

                    'give it name
                    pElementProp = pMarkerElement
                    pElementProp.Name = sName

                    ' Index 0 is passed as the element's z-order to AddElement.
                    pGraphicsContainer.AddElement(pElement, 0)
                    ' Only the point's own envelope is redrawn, and the background phase is the
                    ' one refreshed.
                    pActiveView.PartialRefresh(esriViewDrawPhase.esriViewBackground, Nothing, pEnv)
                End If
            Catch myerror As Exception
                ' The message joins the runtime error text with a localised suffix. The element
                ' may or may not have been added, depending on which call failed.
                Dim ret As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.atr(25257), MsgBoxStyle.OkOnly)
            Finally
                ETReleaseObject(pMxDoc)
                pActiveView = Nothing
                pScrDisp = Nothing
                pGraphicsContainer = Nothing
                pElement = Nothing
                pMarkerElement = Nothing
                pElementProp = Nothing

            End Try

        End Sub
        ''' <summary>
        ''' Adds a lasting, named polygon element built from the style fill symbol to the focus map,
        ''' then redraws the polygon's area.
        ''' </summary>
        Public Sub ET_DrawPolygonGraphic(ByVal pPolygon As IPolygon, Optional ByVal sName As String = "")
            'draw a polygon using a fill shape element
            Dim pActiveView As IActiveView
            Dim pGraphicsContainer As IGraphicsContainer
            Dim pElement As IElement
            Dim pElementProp As IElementProperties
            Dim pEnv As IEnvelope
            Dim pFillSymbol As IFillSymbol
            Dim pMap As IMap
            Dim pMxDoc As IMxDocument = Nothing
            Dim pScrDisp As IScreenDisplay
            Dim pFillShapeEl As IFillShapeElement
            Try
                pFillSymbol = ET_GetStyleSymbol(ResourceStrings.atr(9138))

                Dim pApp As IApplication = MapSession.MxApplication
                pMxDoc = pApp.Document
                pActiveView = pMxDoc.FocusMap
                pMap = pMxDoc.FocusMap

                pGraphicsContainer = pMxDoc.FocusMap
                If pPolygon Is Nothing = False Then
                    ' The envelope for the refresh is read before Simplify runs.
                    pEnv = pPolygon.Envelope
                    Dim pTopo As ITopologicalOperator
                    'simmply the polygon if it is not empty
                    pTopo = pPolygon
                    ' Simplify works on the caller's geometry object itself, because a ByVal
                    ' reference still points to the same object. The caller therefore sees the
                    ' simplified polygon after this call.
                    pTopo.Simplify()


                    pFillShapeEl = New PolygonElement
                    pFillShapeEl.Symbol = pFillSymbol
                    pElement = pFillShapeEl
                    pElement.Geometry = pPolygon

                    'give it name
                    pElementProp = pFillShapeEl
                    pElementProp.Name = sName

                    pGraphicsContainer.AddElement(pElement, 0)
                    pActiveView.PartialRefresh(esriViewDrawPhase.esriViewBackground, Nothing, pEnv)
                End If
            Catch myerror As Exception
                Dim ret As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.atr(25288), MsgBoxStyle.OkOnly)
            Finally
                ETReleaseObject(pMxDoc)
                pActiveView = Nothing
                pScrDisp = Nothing
                pFillSymbol = Nothing
                ' Clears only this routine's parameter variable. The caller's reference is
                ' unaffected.
                pPolygon = Nothing
                pGraphicsContainer = Nothing
                pElement = Nothing
                pFillShapeEl = Nothing
                pEnv = Nothing
                pElementProp = Nothing

            End Try


        End Sub
        ''' <summary>
        ''' Adds a lasting, named line element with the style line symbol, following the same steps
        ''' as ET_DrawPolygonGraphic but without simplifying. iTemp is never assigned, so its value
        ''' in the error text is 0.
        ''' </summary>
        Public Sub ET_DrawPolylineGraphic(ByVal pPl As IPolyline, Optional ByVal sName As String = "")
            'draw a polyling using a line element
            Dim pActiveView As IActiveView
            Dim pGraphicsContainer As IGraphicsContainer
            Dim pElement As IElement
            Dim pElementProp As IElementProperties
            Dim pEnv As IEnvelope
            Dim pLineSymbol As ILineSymbol
            Dim pMap As IMap
            Dim pMxDoc As IMxDocument = Nothing
            Dim pScrDisp As IScreenDisplay
            Dim pLineEl As ILineElement
            Dim iTemp As Long

            Try
                pLineSymbol = ET_GetStyleSymbol(ResourceStrings.atr(9153))

                Dim pApp As IApplication = MapSession.MxApplication
                pMxDoc = pApp.Document
                pActiveView = pMxDoc.FocusMap
                pMap = pMxDoc.FocusMap

                pGraphicsContainer = pMxDoc.FocusMap
                If pPl Is Nothing = False Then
                    pEnv = pPl.Envelope


                    pLineEl = New LineElement
                    pLineEl.Symbol = pLineSymbol
                    pElement = pLineEl
                    pElement.Geometry = pPl

                    'give it name
                    pElementProp = pLineEl
                    pElementProp.Name = sName

                    pGraphicsContainer.AddElement(pElement, 0)
                    pActiveView.PartialRefresh(esriViewDrawPhase.esriViewBackground, Nothing, pEnv)
                End If
            Catch myerror As Exception
                Dim ret As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.atr(25317) & CStr(iTemp), MsgBoxStyle.OkOnly)
            Finally
                ETReleaseObject(pMxDoc)
                pActiveView = Nothing
                pScrDisp = Nothing
                pGraphicsContainer = Nothing
                pElement = Nothing
                pLineEl = Nothing
                pEnv = Nothing
                pElementProp = Nothing

            End Try


        End Sub

        ''' <summary>
        ''' Removes elements of pMap whose name equals sElName exactly, then redraws the graphics
        ''' phase over the union of their envelopes. With bLast False every match is removed. With
        ''' bLast True only the first match in enumeration order is removed.
        ''' </summary>
        Public Sub ET_DeleteGraphicElements(ByVal sElName As String, ByVal pMap As IMap, Optional ByVal bLast As Boolean = False)
            Dim pGraphicsContainer As IGraphicsContainer
            Dim pElement As IElement, i As Long
            Dim pElementProp As IElementProperties
            Dim pPlPercolorEnv As IEnvelope
            Dim bFirst As Boolean
            Dim pActiveView As IActiveView
            Try
                pGraphicsContainer = pMap
                pActiveView = pMap
                pGraphicsContainer.Reset()
                pElement = pGraphicsContainer.Next

                ' Reset must come before Next, or the enumeration would not start from the first
                ' element.
                pGraphicsContainer.Reset()
                pElement = pGraphicsContainer.Next
                pPlPercolorEnv = New EnvelopeClass
                i = 0
                bFirst = False
                Do Until pElement Is Nothing
                    i = i + 1
                    pElementProp = pElement
                    If pElementProp.Name = sElName Then
                        ' bFirst turns True after the first deletion. Later matches are still
                        ' visited but skipped, and since no Reset happens here, one pass through
                        ' the container finishes the loop.
                        If bLast = True Then
                            If bFirst = False Then
                                pPlPercolorEnv.Union(pElement.Geometry.Envelope)
                                pGraphicsContainer.DeleteElement(pElement)
                                bFirst = True
                            End If
                        Else
                            pPlPercolorEnv.Union(pElement.Geometry.Envelope)
                            pGraphicsContainer.DeleteElement(pElement)
                            ' After a deletion the enumeration restarts from the first element.
                            ' For example, with elements A, X and X where X matches, the sequence
                            ' is: delete the first X, reset, visit A, delete the second X, reset,
                            ' visit A, then the loop ends. Elements that were already checked are
                            ' visited again, but each match is removed once.
                            pGraphicsContainer.Reset()
                        End If
                    End If
                    pElement = pGraphicsContainer.Next
                Loop


                ' If nothing matched, the envelope is still the newly created, never-unioned one.
                pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, pPlPercolorEnv)
            Catch myerror As Exception
                Dim ret As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.atr(25411), MsgBoxStyle.OkOnly)
            Finally
                pActiveView = Nothing
                pGraphicsContainer = Nothing
                pElement = Nothing
                pPlPercolorEnv = Nothing
                pElementProp = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Walks every graphic element of the focus map to fill LayerSelectionForm. The names combo
        ''' gets a leading resource entry followed by each distinct non-blank element name. The
        ''' types combo gets a type label for each kind of element found. The form is then shown
        ''' modally, positioned at the map extent's upper-left corner when that can be worked out.
        ''' </summary>
        Public Sub ET_PopulateGraphicsDialog()
            'set the listboxes and textboxes with graphic element information
            Dim X As Integer, Y As Integer, SX As Integer, SY As Integer
            Dim bOk As Boolean
            Dim s As String
            Dim pCallForm As New LayerSelectionForm
            Dim pFormClick As EvdaTo.RensaVex
            Dim pNameDic As New Dictionary(Of String, Integer)
            Dim pTypeDic As New Dictionary(Of String, Integer)

            Dim pElementProp As IElementProperties
            Dim pEnv As IEnvelope
            Dim pGraphicsCont As IGraphicsContainerSelect
            Dim pApp As IApplication
            Dim pMxDoc As IMxDocument = Nothing
            Dim pGraphicsContainer As IGraphicsContainer
            Dim pActiveView As IActiveView
            Dim pElement As IElement
            Dim pMap As IMap
            Dim pPoint As IPoint
            Dim sName As String, sType As String
            Dim hwnd As Int32
            Dim mywnd As IntPtr
            Dim bshapeelement As Boolean
            pFormClick = New EvdaTo.RensaVex

            Try
                pApp = MapSession.MxApplication
                pMxDoc = pApp.Document
                pMap = pMxDoc.FocusMap
                pActiveView = pMap
                pEnv = pActiveView.Extent
                pPoint = pEnv.UpperLeft
                ' TryComputeScreenPosition reports through bOk whether X and Y can be used. The
                ' form is moved only when it returns True.
                bOk = pFormClick.TryComputeScreenPosition(pPoint, X, Y, SX, SY)

                pGraphicsCont = pMap
                pGraphicsContainer = pMap
                pGraphicsContainer.Reset()
                pElement = pGraphicsContainer.Next

                ' With no elements the user is told and the routine leaves. Exit Sub inside Try
                ' still runs Finally, so the form is disposed without ever being shown.
                If pElement Is Nothing = True Then
                    Dim ret As MsgBoxResult = MsgBox(ResourceStrings.atr(25837), MsgBoxStyle.OkOnly)
                    Exit Sub
                End If

                'get the name dictionary
                pTypeDic.Add(ResourceStrings.atr(25752), 1)
                bshapeelement = False
                ' pTypeDic starts with one summary key set to 1. That key is what CmbTypes shows
                ' first, and it is bumped whenever a type is seen again.
                Do Until pElement Is Nothing

                    pElementProp = pElement
                    sName = pElementProp.Name
                    ' Names made only of spaces are skipped. A name shared by several elements is
                    ' listed once.
                    If Len(Trim(sName)) > 0 Then
                        If pNameDic.ContainsKey(sName) = False Then
                            pNameDic.Add(sName, 1)
                        End If

                    End If
                    ' The first matching TypeOf test decides the label. An element implementing
                    ' several of these interfaces gets the earliest one, and anything unmatched
                    ' gets the catch-all label.
                    If TypeOf pElement Is ICircleElement Then
                        sType = ResourceStrings.atr(13217)
                        bshapeelement = True
                    ElseIf TypeOf pElement Is IEllipseElement Then
                        sType = ResourceStrings.atr(25655)
                        bshapeelement = True
                    ElseIf TypeOf pElement Is IRectangleElement Then
                        sType = ResourceStrings.atr(25724)
                        bshapeelement = True
                    ElseIf TypeOf pElement Is IPictureElement Then
                        sType = ResourceStrings.atr(25640)
                    ElseIf TypeOf pElement Is ILineElement Then
                        sType = ResourceStrings.atr(25702)
                    ElseIf TypeOf pElement Is IMarkerElement Then
                        sType = ResourceStrings.atr(25711)
                    ElseIf TypeOf pElement Is IPolygonElement Then
                        sType = ResourceStrings.atr(9138)
                        bshapeelement = True
                    ElseIf TypeOf pElement Is IGroupElement Then
                        sType = ResourceStrings.atr(25670)

                    ElseIf TypeOf pElement Is IInkGraphic Then
                        sType = ResourceStrings.atr(25681)
                    ElseIf TypeOf pElement Is ITextElement Then
                        sType = ResourceStrings.atr(10597)
                    Else
                        sType = ResourceStrings.atr(25898)
                    End If
                    If pTypeDic.ContainsKey(sType) = False Then
                        pTypeDic.Add(sType, 1)
                    Else
                        pTypeDic(sType) = pTypeDic(sType) + 1
                        pTypeDic(ResourceStrings.atr(25752)) = pTypeDic(ResourceStrings.atr(25752)) + 1

                    End If

                    pElement = pGraphicsContainer.Next
                Loop
                ' One extra entry is added only if at least one circle, ellipse, rectangle or
                ' polygon element was found.
                If bshapeelement = True Then
                    If pTypeDic.ContainsKey(ResourceStrings.atr(25743)) = False Then
                        pTypeDic.Add(ResourceStrings.atr(25743), 1)
                    End If

                End If
                hwnd = pApp.hWnd
                ' Reading Handle makes the form create its window, so a valid handle exists for
                ' SetWindowLong before ShowDialog runs.
                mywnd = pCallForm.Handle
                MapSession.SetWindowLong(mywnd.ToInt32(), -8, hwnd)
                If bOk = True Then
                    pCallForm.Left = X
                    pCallForm.Top = Y
                End If
                ' Shows how many elements are currently selected, as returned by
                ' ET_GetSelectedElementCount.
                pCallForm.LabSelected.Text = ET_GetSelectedElementCount().ToString

                ' Fills the three choices for how to select, and makes the first one the default.
                pCallForm.CmbHow.Items.Add(ResourceStrings.atr(25909))
                pCallForm.CmbHow.Items.Add(ResourceStrings.atr(25936))
                pCallForm.CmbHow.Items.Add(ResourceStrings.atr(25969))
                pCallForm.CmbHow.Text = ResourceStrings.atr(25909)

                pCallForm.CmbNames.Items.Add(ResourceStrings.atr(10594))
                pCallForm.CmbNames.Text = ResourceStrings.atr(10594)


                For Each s In pNameDic.Keys
                    pCallForm.CmbNames.Items.Add(s)
                Next

                For Each s In pTypeDic.Keys
                    Dim iIndex As Integer = pCallForm.CmbTypes.Items.Add(s)
                Next
                ' This key was added before the loop, so the default text always matches an item
                ' in the list.
                pCallForm.CmbTypes.Text = ResourceStrings.atr(25752)
                Call pCallForm.ShowDialog()

            Catch myerror As Exception
                MsgBox(Err.Description, MsgBoxStyle.OkOnly)
            Finally
                Call ETReleaseObject(pMxDoc)
                pMap = Nothing
                ' Disposes the form after the dialog closes, after an error, and after the early
                ' exit.
                pCallForm.Dispose()
            End Try

        End Sub
        ''' <summary>
        ''' Adds a named line element with a simple line symbol whose colour, width and style come
        ''' from the arguments. When bDelete is True, every existing element with the same name is
        ''' removed first, so repeated calls replace the line instead of stacking copies.
        ''' </summary>
        Public Sub ETS_DrawPl(ByVal pPl As IPolyline, ByVal sName As String, Optional ByVal bDelete As Boolean = False, Optional ByVal sColor As String = "Red", Optional ByVal iWidth As Integer = 1, Optional ByVal iLineStyle As Integer = 0)
            'draw a polyling using a line element
            Dim pActiveView As IActiveView
            Dim pGraphicsContainer As IGraphicsContainer
            Dim pElement As IElement
            Dim pElementProp As IElementProperties
            Dim pEnv As IEnvelope
            Dim pFillSymbol As ISimpleFillSymbol
            Dim pLineSymbol As ISimpleLineSymbol
            Dim pMap As IMap
            Dim pMxDoc As IMxDocument = Nothing
            Dim pScrDisp As IScreenDisplay
            Dim pLineEl As ILineElement
            Dim pColor As IRgbColor

            Try

                'set up the line symbol
                pColor = New RgbColor
                ' sColor is compared with three localised colour names, giving pure red, green or
                ' blue. Any other string, including one that matches none of them, falls to black.
                If sColor = ResourceStrings.atr(26067) Then
                    pColor.Red = 255
                    pColor.Green = 0
                    pColor.Blue = 0

                ElseIf sColor = ResourceStrings.atr(26074) Then
                    pColor.Red = 0
                    pColor.Green = 255
                    pColor.Blue = 0
                ElseIf sColor = ResourceStrings.atr(26085) Then
                    pColor.Red = 0
                    pColor.Green = 0
                    pColor.Blue = 255
                Else
                    pColor.Red = 0
                    pColor.Green = 0
                    pColor.Blue = 0

                End If

                pLineSymbol = New SimpleLineSymbol
                pLineSymbol.Color = pColor
                ' The integer is converted to the line-style enumeration under Option Strict Off.
                ' 0 is the default.
                pLineSymbol.Style = iLineStyle
                pLineSymbol.Width = iWidth

                Dim pApp As IApplication = MapSession.MxApplication
                pMxDoc = pApp.Document
                pActiveView = pMxDoc.FocusMap
                pMap = pMxDoc.FocusMap

                pGraphicsContainer = pMxDoc.FocusMap
                If pPl Is Nothing = False Then
                    If bDelete = True Then
                        ' bLast False removes every element with this name, not just one.
                        Call ET_DeleteGraphicElements(sName, pMap, False)
                    End If
                    ' The whole visible extent is refreshed, not just the line's envelope.
                    pEnv = pActiveView.Extent

                    pLineEl = New LineElement
                    pLineEl.Symbol = pLineSymbol
                    pElement = pLineEl
                    pElement.Geometry = pPl

                    'give it name
                    pElementProp = pLineEl
                    pElementProp.Name = sName

                    pGraphicsContainer.AddElement(pElement, 0)
                    pActiveView.PartialRefresh(esriViewDrawPhase.esriViewBackground, Nothing, pEnv)
                End If
            Catch myerror As Exception
                Dim ret As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.atr(25288), MsgBoxStyle.OkOnly)
            Finally
                ETReleaseObject(pMxDoc)
                pActiveView = Nothing
                pScrDisp = Nothing
                pFillSymbol = Nothing
                pColor = Nothing
                pGraphicsContainer = Nothing
                pElement = Nothing
                pLineEl = Nothing
                pEnv = Nothing
                pElementProp = Nothing

            End Try
        End Sub

        ''' <summary>
        ''' Flashes a polyline, point or multipoint on the display by drawing it 3 × lTimes times,
        ''' with a 50 ms pause after each draw. It then invalidates the area around the shape so the
        ''' normal view is redrawn. For example, lTimes = 2 gives six draws and about 300 ms of
        ''' sleeping. A value of zero or less skips the loop but still invalidates.
        ''' </summary>
        Public Sub ETFlashGeometry(ByVal pDisplay As IAppDisplay, ByVal pShape As IGeometry, ByVal lTimes As Long)
            Dim iCache As Short
            Dim pSymbol As ISymbol

            Try
                ' Nothing, empty geometries and, below, any other geometry type such as a polygon
                ' leave without drawing. Errors are swallowed by the empty Catch.
                If pShape Is Nothing Then Exit Sub
                If pShape.IsEmpty Then Exit Sub

                Select Case pShape.GeometryType
                    Case esriGeometryType.esriGeometryPolyline
                        pSymbol = ET_GetSimpleLineSymbol(0&, 128&, 0&, 4)
                    Case esriGeometryType.esriGeometryMultipoint, esriGeometryType.esriGeometryPoint
                        pSymbol = ET_GetSimpleMarkerSymbol(0&, 128&, 0&, 12)
                    Case Else
                        Exit Sub
                End Select

                With pDisplay
                    ' The active cache is saved and switched off so the flash draws straight to
                    ' the window; it is restored after drawing.
                    iCache = .ActiveCache
                    .ActiveCache = esriScreenCache.esriNoScreenCache
                    .StartDrawing(0, esriScreenCache.esriNoScreenCache)
                    .SetSymbol(pSymbol)


                    ' The geometry type is checked again on each pass so the matching Draw method
                    ' receives the shape.
                    For i As Long = 0& To 3 * lTimes - 1
                        Select Case pShape.GeometryType
                            Case esriGeometryType.esriGeometryPolyline
                                .DrawPolyline(pShape)
                            Case esriGeometryType.esriGeometryMultipoint
                                .DrawMultipoint(pShape)
                            Case esriGeometryType.esriGeometryPoint
                                .DrawPoint(pShape)
                        End Select
                        System.Threading.Thread.Sleep(50)

                    Next i

                    .FinishDrawing()
                    ' The cache that was active before the flash is made active again and is the
                    ' cache invalidated below.
                    .ActiveCache = iCache
                End With

                Dim pEnv As IEnvelope = pShape.Envelope
                If pEnv.IsEmpty Then Exit Sub

                ' With asRatio True, the envelope is scaled by 2 about its centre, so a 10 by 4
                ' envelope becomes 20 by 8. A single point's envelope has zero width and height,
                ' and stays that way after scaling.
                pEnv.Expand(2, 2, True)
                ' Invalidating the restored cache over the enlarged area redraws whatever the
                ' flash painted over.
                pDisplay.Invalidate(pEnv, True, iCache)
            Catch
            End Try
        End Sub

    End Module

End Namespace
