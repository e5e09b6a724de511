Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework

Namespace Support

    Partial Module MapGraphics

        ''' <summary>
        ''' Gives every selected graphic element of the focus map the name sName, the name
        ''' ET_DeleteGraphicElements and the graphics dialog go by. False when none is selected.
        ''' </summary>
        Public Function ETRenameGraphics(ByVal sName As String) As Boolean
            Dim pApp As IApplication = MapSession.MxApplication
            Dim pDoc As IMxDocument = pApp.Document
            Dim pSelect As IGraphicsContainerSelect = pDoc.FocusMap
            If pSelect.ElementSelectionCount = 0 Then Return False
            For i As Integer = 0 To pSelect.ElementSelectionCount - 1
                CType(pSelect.SelectedElement(i), IElementProperties).Name = sName
            Next
            pDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
            Return True
        End Function

        ''' <summary>
        ''' The number of selected graphic elements of the focus map.
        ''' </summary>
        Public Function ET_GetSelectedElementCount() As Integer
            Dim pApp As IApplication = MapSession.MxApplication
            Dim pDoc As IMxDocument = pApp.Document
            Return CType(pDoc.FocusMap, IGraphicsContainerSelect).ElementSelectionCount
        End Function

        ''' <summary>
        ''' True when the element is of the kind the graphics dialog lists it under (the first of
        ''' its tests the element passes names it), or when sType is the dialog's entry for every
        ''' kind (25752) or for the shape kinds: circle, ellipse, rectangle and polygon (25743).
        ''' </summary>
        Public Function ET_IsElementOfType(ByVal pElement As IElement, ByVal sType As String) As Boolean
            Dim pKinds As Type() = {GetType(ICircleElement), GetType(IEllipseElement), GetType(IRectangleElement), GetType(IPictureElement), GetType(ILineElement), _
                GetType(IMarkerElement), GetType(IPolygonElement), GetType(IGroupElement), GetType(IInkGraphic), GetType(ITextElement)}
            Dim iIds As Integer() = {13217, 25655, 25724, 25640, 25702, 25711, 9138, 25670, 25681, 10597}
            Dim iKind As Integer = Array.FindIndex(pKinds, Function(t) t.IsInstanceOfType(pElement))
            Dim sKind As String = ResourceStrings.atr(If(iKind < 0, 25898, iIds(iKind)))
            If sType = ResourceStrings.atr(25752) Then Return True
            If sType = ResourceStrings.atr(25743) Then Return iKind = 0 OrElse iKind = 1 OrElse iKind = 2 OrElse iKind = 6
            Return sKind = sType
        End Function

        ''' <summary>
        ''' The symbol graphics of a kind are drawn with: a marker for resource 9170, a fill for
        ''' 9138 and a line for 9153 (the kinds the draw routines ask for); Nothing otherwise.
        ''' </summary>
        Public Function ET_GetStyleSymbol(ByVal sKind As String) As ISymbol
            Select Case sKind
                Case ResourceStrings.atr(9170)
                    Return New SimpleMarkerSymbol
                Case ResourceStrings.atr(9138)
                    Return New SimpleFillSymbol
                Case ResourceStrings.atr(9153)
                    Return New SimpleLineSymbol
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Function NewRgbColor(ByVal lRed As Long, ByVal lGreen As Long, ByVal lBlue As Long) As IRgbColor
            Dim pColor As IRgbColor = New RgbColor
            pColor.Red = CInt(lRed)
            pColor.Green = CInt(lGreen)
            pColor.Blue = CInt(lBlue)
            Return pColor
        End Function

        Public Function ET_GetSimpleLineSymbol(ByVal lRed As Long, ByVal lGreen As Long, ByVal lBlue As Long, ByVal dWidth As Double) As ISymbol
            Dim pSymbol As ISimpleLineSymbol = New SimpleLineSymbol
            pSymbol.Color = NewRgbColor(lRed, lGreen, lBlue)
            pSymbol.Width = dWidth
            Return CType(pSymbol, ISymbol)
        End Function

        Public Function ET_GetSimpleMarkerSymbol(ByVal lRed As Long, ByVal lGreen As Long, ByVal lBlue As Long, ByVal dSize As Double) As ISymbol
            Dim pSymbol As ISimpleMarkerSymbol = New SimpleMarkerSymbol
            pSymbol.Color = NewRgbColor(lRed, lGreen, lBlue)
            pSymbol.Size = dSize
            Return CType(pSymbol, ISymbol)
        End Function

    End Module

End Namespace
