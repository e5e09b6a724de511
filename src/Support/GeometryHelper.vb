Imports ESRI.ArcGIS.Geometry

Namespace Support
    ''' <summary>
    ''' COGO for the traverse window and the COGO tools. An azimuth here is a north azimuth in
    ''' decimal degrees, clockwise from north; central angles and course angles are degrees too.
    ''' A course is text split by resource 20923: its kind (resource 5673 line, 21094 curve, 67198
    ''' tangent curve), its method, the first value, the second value's name, the second value and,
    ''' for curves, the name and value of the tangent direction and the side, for tangent curves
    ''' the side.
    ''' </summary>
    Friend Module GeometryHelper

        ''' <summary>
        ''' What DirectionToAzimuth returns for a direction it cannot read.
        ''' </summary>
        Private Const UNREADABLE As Double = 99999999.0

        ''' <summary>
        ''' The direction types in the order the traverse window lists them, which is the order of
        ''' ArcObjects' esriDirectionType: north azimuth, south azimuth, polar, quadrant bearing.
        ''' </summary>
        Private Function DirectionTypeIndex(ByVal sDirType As String) As Integer
            Return Array.IndexOf(New String() {ResourceStrings.GetString(21208), ResourceStrings.GetString(21235), _
                ResourceStrings.GetString(21262), ResourceStrings.GetString(21273)}, sDirType)
        End Function

        ''' <summary>
        ''' The direction units in the order the traverse window lists them, which is the order of
        ''' ArcObjects' esriDirectionUnits: radians, decimal degrees, degrees-minutes-seconds,
        ''' gradians, gons (the last two are one unit, as the export's header shows).
        ''' </summary>
        Private Function DirectionUnitIndex(ByVal sUnits As String) As Integer
            Return Array.IndexOf(New String() {ResourceStrings.GetString(21306), ResourceStrings.GetString(21321), _
                ResourceStrings.GetString(21352), ResourceStrings.GetString(21399), ResourceStrings.GetString(21416)}, sUnits)
        End Function

        Private Function Normalized(ByVal dDegrees As Double) As Double
            dDegrees = dDegrees Mod 360
            If dDegrees < 0 Then dDegrees = dDegrees + 360
            Return dDegrees
        End Function

        ''' <summary>
        ''' Reads an angle in the given unit into degrees; degrees-minutes-seconds are written
        ''' "45-30-15.5" (or with spaces or colons).
        ''' </summary>
        Private Function ReadAngle(ByVal sAngle As String, ByVal iUnit As Integer, ByRef dDegrees As Double) As Boolean
            If iUnit = 2 Then
                Dim sParts() As String = sAngle.Split(New Char() {"-"c, " "c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
                If sParts.Length = 0 Or sParts.Length > 3 Then Return False
                Dim dValue As Double = 0
                For i As Integer = 0 To sParts.Length - 1
                    If Not IsNumeric(sParts(i)) Then Return False
                    dValue = dValue + CDbl(sParts(i)) / 60 ^ i
                Next
                dDegrees = dValue
                Return True
            End If
            If Not IsNumeric(sAngle) Then Return False
            Select Case iUnit
                Case 0
                    dDegrees = CDbl(sAngle) * 180 / Math.PI
                Case 1
                    dDegrees = CDbl(sAngle)
                Case Else
                    dDegrees = CDbl(sAngle) * 0.9
            End Select
            Return True
        End Function

        Private Function WriteAngle(ByVal dDegrees As Double, ByVal iUnit As Integer, ByVal lPrec As Integer) As String
            Select Case iUnit
                Case 0
                    Return (dDegrees * Math.PI / 180).ToString("F" & lPrec)
                Case 1
                    Return dDegrees.ToString("F" & lPrec)
                Case 2
                    ' Whole units of the last shown decimal of a second, so rounding carries into
                    ' minutes and degrees.
                    Dim lScale As Long = CLng(10 ^ lPrec)
                    Dim lTotal As Long = CLng(Math.Round(dDegrees * 3600 * lScale))
                    Dim lDeg As Long = lTotal \ (3600 * lScale)
                    Dim lMin As Long = (lTotal - lDeg * 3600 * lScale) \ (60 * lScale)
                    Dim dSec As Double = (lTotal - lDeg * 3600 * lScale - lMin * 60 * lScale) / lScale
                    Return lDeg & "-" & lMin.ToString("00") & "-" & dSec.ToString(If(lPrec > 0, "00." & New String("0"c, lPrec), "00"))
                Case Else
                    Return (dDegrees / 0.9).ToString("F" & lPrec)
            End Select
        End Function

        ''' <summary>
        ''' The azimuth of a direction written in the given type and units; a quadrant bearing is
        ''' written "N45-30-00E". 99999999.0 when the text, type or units cannot be read.
        ''' </summary>
        Public Function DirectionToAzimuth(ByVal sDir As String, ByVal sDirType As String, ByVal sUnits As String) As Double
            Dim iType As Integer = DirectionTypeIndex(sDirType)
            Dim iUnit As Integer = DirectionUnitIndex(sUnits)
            If iType < 0 Or iUnit < 0 Or sDir Is Nothing Then Return UNREADABLE
            Dim s As String = Trim(UCase(sDir))
            Dim sNS As String = "", sEW As String = ""
            If iType = 3 Then
                If Len(s) < 3 Then Return UNREADABLE
                sNS = Left(s, 1)
                sEW = Right(s, 1)
                If (sNS <> "N" And sNS <> "S") Or (sEW <> "E" And sEW <> "W") Then Return UNREADABLE
                s = Trim(Mid(s, 2, Len(s) - 2))
            End If
            Dim dAngle As Double
            If Not ReadAngle(s, iUnit, dAngle) Then Return UNREADABLE
            Select Case iType
                Case 0
                    Return Normalized(dAngle)
                Case 1
                    Return Normalized(dAngle + 180)
                Case 2
                    Return Normalized(90 - dAngle)
                Case Else
                    If dAngle < 0 Or dAngle > 90 Then Return UNREADABLE
                    If sNS = "N" And sEW = "E" Then Return Normalized(dAngle)
                    If sNS = "S" And sEW = "E" Then Return 180 - dAngle
                    If sNS = "S" Then Return 180 + dAngle
                    Return Normalized(360 - dAngle)
            End Select
        End Function

        ''' <summary>
        ''' The azimuth written as a direction of the given type and units with lAngPrec decimals
        ''' (of seconds for degrees-minutes-seconds); empty for a type or unit it does not know.
        ''' </summary>
        Public Function AzimuthToDirection(ByVal dAz As Double, ByVal sDirType As String, ByVal sUnits As String, ByVal lAngPrec As Integer) As String
            Dim iType As Integer = DirectionTypeIndex(sDirType)
            Dim iUnit As Integer = DirectionUnitIndex(sUnits)
            If iType < 0 Or iUnit < 0 Then Return ""
            dAz = Normalized(dAz)
            Select Case iType
                Case 0
                    Return WriteAngle(dAz, iUnit, lAngPrec)
                Case 1
                    Return WriteAngle(Normalized(dAz - 180), iUnit, lAngPrec)
                Case 2
                    Return WriteAngle(Normalized(90 - dAz), iUnit, lAngPrec)
                Case Else
                    If dAz <= 90 Then Return "N" & WriteAngle(dAz, iUnit, lAngPrec) & "E"
                    If dAz <= 180 Then Return "S" & WriteAngle(180 - dAz, iUnit, lAngPrec) & "E"
                    If dAz <= 270 Then Return "S" & WriteAngle(dAz - 180, iUnit, lAngPrec) & "W"
                    Return "N" & WriteAngle(360 - dAz, iUnit, lAngPrec) & "W"
            End Select
        End Function

        Private Function NewLine(ByVal dX As Double, ByVal dY As Double, ByVal dX2 As Double, ByVal dY2 As Double) As ISegment
            Dim pFrom As IPoint = New ESRI.ArcGIS.Geometry.Point
            Dim pTo As IPoint = New ESRI.ArcGIS.Geometry.Point
            pFrom.PutCoords(dX, dY)
            pTo.PutCoords(dX2, dY2)
            Dim pLine As ILine = New ESRI.ArcGIS.Geometry.Line
            pLine.PutCoords(pFrom, pTo)
            Return pLine
        End Function

        ''' <summary>
        ''' The azimuth in which a segment leaves its end point: a line's own azimuth, an arc's
        ''' tangent at its end.
        ''' </summary>
        Private Function EndAzimuth(ByVal pSeg As ISegment) As Double
            Dim pArc As ICircularArc = TryCast(pSeg, ICircularArc)
            If pArc Is Nothing Then Return MapHelpers.GetLineAzimuth(pSeg)
            Dim pCenter As IPoint = pArc.CenterPoint, pEnd As IPoint = pArc.ToPoint
            Dim dRadial As Double = Math.Atan2(pEnd.X - pCenter.X, pEnd.Y - pCenter.Y) * 180 / Math.PI
            Return Normalized(dRadial + If(pArc.IsCounterClockwise, -90, 90))
        End Function

        Public Function CreateLineDirDist(ByVal dX As Double, ByVal dY As Double, ByVal dAz As Double, ByVal dDist As Double) As ISegment
            Dim dRad As Double = dAz * Math.PI / 180
            Return NewLine(dX, dY, dX + dDist * Math.Sin(dRad), dY + dDist * Math.Cos(dRad))
        End Function

        Public Function CreateLineDeltaXY(ByVal dX As Double, ByVal dY As Double, ByVal dDX As Double, ByVal dDY As Double) As ISegment
            Return NewLine(dX, dY, dX + dDX, dY + dDY)
        End Function

        Public Function CreateLineToPoint(ByVal dX As Double, ByVal dY As Double, ByVal dX2 As Double, ByVal dY2 As Double) As ISegment
            Return NewLine(dX, dY, dX2, dY2)
        End Function

        ''' <summary>
        ''' A line from the end of pSeg whose direction turns dAngle degrees clockwise from the
        ''' direction pSeg ends in (a deflection angle).
        ''' </summary>
        Public Function CreateLineAngleDist(ByVal pSeg As ISegment, ByVal dAngle As Double, ByVal dDist As Double) As ISegment
            Dim pStart As IPoint = pSeg.ToPoint
            Return CreateLineDirDist(pStart.X, pStart.Y, EndAzimuth(pSeg) + dAngle, dDist)
        End Function

        ''' <summary>
        ''' A circular arc from (dX, dY) leaving in azimuth dTangentAz, turning left
        ''' (counter-clockwise) when bLeft, with the radius and central angle (degrees) given;
        ''' Nothing when they make no arc.
        ''' </summary>
        Private Function NewArc(ByVal dX As Double, ByVal dY As Double, ByVal dTangentAz As Double, ByVal bLeft As Boolean, ByVal dRadius As Double, ByVal dDelta As Double) As ISegment
            If Not (dRadius > 0 And dDelta > 0 And dDelta <= 360) Then Return Nothing
            Dim dDeltaRad As Double = dDelta * Math.PI / 180
            Dim dChordPolar As Double = (90 - dTangentAz) * Math.PI / 180 + If(bLeft, 1, -1) * dDeltaRad / 2
            Dim pStart As IPoint = New ESRI.ArcGIS.Geometry.Point
            pStart.PutCoords(dX, dY)
            Dim pArc As IConstructCircularArc = New CircularArc
            pArc.ConstructBearingRadiusAngle(pStart, dChordPolar, bLeft, dRadius, dDeltaRad)
            Return CType(pArc, ISegment)
        End Function

        ''' <summary>
        ''' The six curve definitions, each by two of radius, central angle, chord and arc length,
        ''' as ArcObjects' IConstructCircularArc offers them: 1 radius and angle, 2 chord and
        ''' angle, 3 arc and angle, 4 radius and chord (the minor arc), 5 arc and chord, 6 radius
        ''' and arc. dValue2 is the course's second value, dValue1 its first.
        ''' </summary>
        Private Function CurveByMethod(ByVal iMethod As Integer, ByVal dX As Double, ByVal dY As Double, ByVal dTangentAz As Double, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Dim dRadius, dDelta As Double
            Select Case iMethod
                Case 1
                    dRadius = dValue2
                    dDelta = dValue1
                Case 2
                    dDelta = dValue1
                    dRadius = dValue2 / (2 * Math.Sin(dDelta * Math.PI / 360))
                Case 3
                    dDelta = dValue1
                    dRadius = dValue2 / (dDelta * Math.PI / 180)
                Case 4
                    dRadius = dValue2
                    If dValue1 <= 0 Or dValue1 > 2 * dRadius Then Return Nothing
                    dDelta = 2 * Math.Asin(dValue1 / (2 * dRadius)) * 180 / Math.PI
                Case 5
                    ' chord / arc = sin(h) / h for h = half the central angle, falling from 1 to 0
                    ' over (0, pi).
                    If dValue1 <= 0 Or dValue1 >= dValue2 Then Return Nothing
                    Dim dRatio As Double = dValue1 / dValue2, dLow As Double = 0, dHigh As Double = Math.PI
                    For i As Integer = 1 To 100
                        Dim dHalf As Double = (dLow + dHigh) / 2
                        If Math.Sin(dHalf) / dHalf > dRatio Then dLow = dHalf Else dHigh = dHalf
                    Next
                    dDelta = (dLow + dHigh) * 180 / Math.PI
                    dRadius = dValue2 / (dDelta * Math.PI / 180)
                Case Else
                    dRadius = dValue2
                    If dRadius <= 0 Then Return Nothing
                    dDelta = dValue1 / dRadius * 180 / Math.PI
            End Select
            Return NewArc(dX, dY, dTangentAz, bLeft, dRadius, dDelta)
        End Function

        Public Function CreateCurveMethod1(ByVal dX As Double, ByVal dY As Double, ByVal dTangentAz As Double, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return CurveByMethod(1, dX, dY, dTangentAz, bLeft, dValue2, dValue1)
        End Function
        Public Function CreateCurveMethod2(ByVal dX As Double, ByVal dY As Double, ByVal dTangentAz As Double, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return CurveByMethod(2, dX, dY, dTangentAz, bLeft, dValue2, dValue1)
        End Function
        Public Function CreateCurveMethod3(ByVal dX As Double, ByVal dY As Double, ByVal dTangentAz As Double, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return CurveByMethod(3, dX, dY, dTangentAz, bLeft, dValue2, dValue1)
        End Function
        Public Function CreateCurveMethod4(ByVal dX As Double, ByVal dY As Double, ByVal dTangentAz As Double, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return CurveByMethod(4, dX, dY, dTangentAz, bLeft, dValue2, dValue1)
        End Function
        Public Function CreateCurveMethod5(ByVal dX As Double, ByVal dY As Double, ByVal dTangentAz As Double, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return CurveByMethod(5, dX, dY, dTangentAz, bLeft, dValue2, dValue1)
        End Function
        Public Function CreateCurveMethod6(ByVal dX As Double, ByVal dY As Double, ByVal dTangentAz As Double, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return CurveByMethod(6, dX, dY, dTangentAz, bLeft, dValue2, dValue1)
        End Function

        ''' <summary>
        ''' Tangent curves start where pSeg ends, in the direction it ends in.
        ''' </summary>
        Private Function TangentCurve(ByVal iMethod As Integer, ByVal pSeg As ISegment, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Dim pStart As IPoint = pSeg.ToPoint
            Return CurveByMethod(iMethod, pStart.X, pStart.Y, EndAzimuth(pSeg), bLeft, dValue2, dValue1)
        End Function

        Public Function CreateTangentCurveMethod1(ByVal pSeg As ISegment, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return TangentCurve(1, pSeg, bLeft, dValue2, dValue1)
        End Function
        Public Function CreateTangentCurveMethod2(ByVal pSeg As ISegment, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return TangentCurve(2, pSeg, bLeft, dValue2, dValue1)
        End Function
        Public Function CreateTangentCurveMethod3(ByVal pSeg As ISegment, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return TangentCurve(3, pSeg, bLeft, dValue2, dValue1)
        End Function
        Public Function CreateTangentCurveMethod4(ByVal pSeg As ISegment, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return TangentCurve(4, pSeg, bLeft, dValue2, dValue1)
        End Function
        Public Function CreateTangentCurveMethod5(ByVal pSeg As ISegment, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return TangentCurve(5, pSeg, bLeft, dValue2, dValue1)
        End Function
        Public Function CreateTangentCurveMethod6(ByVal pSeg As ISegment, ByVal bLeft As Boolean, ByVal dValue2 As Double, ByVal dValue1 As Double) As ISegment
            Return TangentCurve(6, pSeg, bLeft, dValue2, dValue1)
        End Function

        ''' <summary>
        ''' The courses of a polyline or polygon: each pair of neighbouring vertices of each part,
        ''' a ring closed back to its start.
        ''' </summary>
        Private Function Courses(ByVal pGeo As IGeometry) As List(Of IPoint())
            Dim pCourses As New List(Of IPoint())
            Dim pParts As IGeometryCollection = TryCast(pGeo, IGeometryCollection)
            If pParts Is Nothing Then Return pCourses
            For i As Integer = 0 To pParts.GeometryCount - 1
                Dim pPoints As IPointCollection = pParts.Geometry(i)
                Dim lCount As Integer = pPoints.PointCount
                For j As Integer = 1 To lCount - 1
                    pCourses.Add(New IPoint() {pPoints.Point(j - 1), pPoints.Point(j)})
                Next
                If TypeOf pPoints Is IRing And lCount > 2 Then
                    Dim pFirst As IPoint = pPoints.Point(0), pLast As IPoint = pPoints.Point(lCount - 1)
                    If pFirst.X <> pLast.X Or pFirst.Y <> pLast.Y Then pCourses.Add(New IPoint() {pLast, pFirst})
                End If
            Next
            Return pCourses
        End Function

        ''' <summary>
        ''' The window's linear or angular precision box as a number of decimals, 2 when it holds
        ''' none.
        ''' </summary>
        Private Function Decimals(ByVal pBox As System.Windows.Forms.TextBox) As Integer
            If IsNumeric(pBox.Text) Then Return CInt(pBox.Text)
            Return 2
        End Function

        ''' <summary>
        ''' Loads the courses of a shape into the traverse window: its first vertex becomes the
        ''' start point and each course a direction-distance line in the window's direction type
        ''' and units, to the window's precisions, so that the window rebuilds the shape. The
        ''' window's grid has no ID or measure column, so lIDCol and lMeasCol name none. False for a
        ''' shape without courses.
        ''' </summary>
        Public Function GetTraverseInformation(ByVal pGeo As IGeometry, ByVal lIDCol As Integer, ByVal lMeasCol As Integer) As Boolean
            Dim pCourses As List(Of IPoint()) = Courses(pGeo)
            If pCourses.Count = 0 Then Return False
            Dim pWindow As TraverseForm = MapSession.MapHandler
            Dim sSep As String = ResourceStrings.GetString(20923)
            pWindow.LabXStart.Text = pCourses(0)(0).X
            pWindow.LabYStart.Text = pCourses(0)(0).Y
            For i As Integer = 0 To pCourses.Count - 1
                Dim pLine As ISegment = NewLine(pCourses(i)(0).X, pCourses(i)(0).Y, pCourses(i)(1).X, pCourses(i)(1).Y)
                Dim sDir As String = AzimuthToDirection(MapHelpers.GetLineAzimuth(pLine), pWindow.CmbDirType.Text, pWindow.CmbAngType.Text, Decimals(pWindow.TxtAPrec))
                pWindow.flexiAddCourse(ResourceStrings.GetString(5673) & sSep & ResourceStrings.GetString(67068) & sSep & sDir & sSep & sSep & _
                    Math.Round(pLine.Length, Decimals(pWindow.TxtLPrec)), pWindow.CmbDirType.Text & sSep & pWindow.CmbAngType.Text)
            Next
            Return True
        End Function

        ''' <summary>
        ''' Shows the direction of the course of pGeo nearest to pOnePnt (map coordinates) in the
        ''' traverse window's direction box, in its direction type and units with lAnglePrecision
        ''' decimals. False when the shape has no courses.
        ''' </summary>
        Public Function ShowSegmentDirection(ByVal pGeo As IGeometry, ByVal pOnePnt As IPoint, ByVal lAnglePrecision As Integer) As Boolean
            Dim pCourses As List(Of IPoint()) = Courses(pGeo)
            If pCourses.Count = 0 Or pOnePnt Is Nothing Then Return False
            Dim pPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
            pPoint.PutCoords(pOnePnt.X, pOnePnt.Y)
            pPoint.SpatialReference = pOnePnt.SpatialReference
            If Not pPoint.SpatialReference Is Nothing And Not pGeo.SpatialReference Is Nothing Then pPoint.Project(pGeo.SpatialReference)
            Dim pNearest As ISegment = Nothing
            Dim dNearest As Double = Double.MaxValue
            For Each pCourse As IPoint() In pCourses
                Dim pLine As ISegment = NewLine(pCourse(0).X, pCourse(0).Y, pCourse(1).X, pCourse(1).Y)
                Dim dDistance As Double = CType(pLine, IProximityOperator).ReturnDistance(pPoint)
                If dDistance < dNearest Then
                    dNearest = dDistance
                    pNearest = pLine
                End If
            Next
            Dim pWindow As TraverseForm = MapSession.MapHandler
            pWindow.TxtS1.Text = AzimuthToDirection(MapHelpers.GetLineAzimuth(pNearest), pWindow.CmbDirType.Text, pWindow.CmbAngType.Text, lAnglePrecision)
            Return True
        End Function

    End Module
End Namespace
