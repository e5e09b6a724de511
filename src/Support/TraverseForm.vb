' Builds a survey traverse from typed courses, draws it on the map and stores it as a new feature
' of the current edit layer. Each course is one separator-joined string in column 1 of the grid,
' and its direction type and units are in column 2. createTraverse and exportTraverse both walk
' those rows in order from the point in the start labels, moving to each built segment's end, so
' angle and tangent courses depend on the segment before them. The add, edit, delete, open/closed
' and reset handlers change the rows and then redraw through createTraverse. importTraverse reads
' exportTraverse's text back into rows, and the misclosure, adjustment and finish handlers all
' work from the geometry createTraverse returns.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.Math
Imports ESRI.ArcGIS.Editor

Namespace Support
Partial Class TraverseForm
    Private m_pApp As IAppDisplay
    ''' <summary>
    ''' The map document whose active view the zoom and finish handlers change and refresh; it must
    ''' be set through MxDocument before either button is used.
    ''' </summary>
    Private m_pMxDoc As IMxDocument
    ''' <summary>
    ''' Read only in TraverseForm_Load, so StartPoint must be set before the form first loads for
    ''' the start labels to take it.
    ''' </summary>
    Private m_pStartPnt As IPoint
    Dim m_dStartX As Long
    Dim m_dStartY As Long
    Dim m_dTanX As Long
    Dim m_dTanY As Long
    Dim m_lDirUnitIdx As Integer
    Dim m_lLinUnitIdx As Integer
    Dim m_pActiveView As IActiveView
    Dim m_ShapeType As Object
    Dim m_Start As Object

    Dim m_bSFirst As Boolean
    Dim m_lFCount As Long
    ''' <summary>
    ''' The last segment built by createTraverse or exportTraverse; the reset clears it.
    ''' </summary>
    Dim m_pSegment As ISegment
    ''' <summary>
    ''' Length of the last path createTraverse drew.
    ''' </summary>
    Dim m_TanCourseLeft As Double
    Dim m_bIsCurveOk As Boolean
    ''' <summary>
    ''' True when the closed option is chosen; it is passed to createTraverse as bClose, so a
    ''' polygon layer gets a ring.
    ''' </summary>
    Dim m_bIsOpenClosed As Boolean
    ''' <summary>
    ''' Decimal places for directions written back into the boxes; it follows TxtAPrec whenever that
    ''' box's text is numeric.
    ''' </summary>
    Dim m_lAngPrec As Integer
    ''' <summary>
    ''' Decimal places for the misclosure labels; it follows TxtLPrec whenever that box's text is
    ''' numeric.
    ''' </summary>
    Dim m_lLinPrec As Integer
    Dim m_pStartLine As IPolyline
    ''' <summary>
    ''' True from construction until FormClosed.
    ''' </summary>
    Dim m_bIsFormOpen As Boolean
    Private tt As ToolTip

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()

        MyBase.New()

        m_bIsFormOpen = True

        tt = New ToolTip

        'This call is required by the Win Form Designer.
        InitializeComponent()

        ' Handlers are attached only after InitializeComponent because the controls they attach to
        ' are created there; AddHandler on a control that is still Nothing would throw.
        AddHandler Me.FormClosed, AddressOf TraverseForm_FormClosed
        AddHandler Me.Resize, AddressOf TraverseForm_Resize
        AddHandler Me.Load, AddressOf TraverseForm_Load
        AddHandler CmdDrawStart.Click, AddressOf CmdDrawStart_Click
        AddHandler CmdEditStart.Click, AddressOf CmdEditStart_Click
        AddHandler CmbMethod.SelectedIndexChanged, AddressOf CmbMethod_SelectedIndexChanged
        AddHandler CmbMethod.KeyPress, AddressOf ComboBox_KeyPress
        AddHandler CmbMethod.KeyPress, AddressOf ComboBox_KeyPress
        AddHandler TabPage4.Enter, AddressOf TabPage4_Enter
        AddHandler TxtC2.TextChanged, AddressOf TxtC2_TextChanged
        AddHandler TxtC2.KeyPress, AddressOf TxtC2_KeyPress
        AddHandler TxtC2.KeyDown, AddressOf TxtC2_KeyDown
        AddHandler TxtC1.TextChanged, AddressOf TxtC1_TextChanged
        AddHandler TxtC1.KeyPress, AddressOf TxtC1_KeyPress
        AddHandler TxtC1.KeyDown, AddressOf TxtC1_KeyDown
        AddHandler CmbCMethod.SelectedIndexChanged, AddressOf CmbCMethod_SelectedIndexChanged
        AddHandler CmbCMethod.KeyPress, AddressOf ComboBox_KeyPress
        AddHandler CmdGetXy.Click, AddressOf CmdGetXy_Click
        AddHandler TxtS2.TextChanged, AddressOf TxtS2_TextChanged
        AddHandler TxtS2.KeyPress, AddressOf TxtS2_KeyPress
        AddHandler TxtS2.KeyDown, AddressOf TxtS2_KeyDown
        AddHandler TxtS1.TextChanged, AddressOf TxtS1_TextChanged
        AddHandler TxtS1.LostFocus, AddressOf TxtS1_LostFocus
        AddHandler TxtS1.KeyDown, AddressOf TxtS1_KeyDown
        AddHandler TxtS1.GotFocus, AddressOf TxtS1_GotFocus
        AddHandler CmbSMethod.SelectedIndexChanged, AddressOf CmbSMethod_SelectedIndexChanged
        AddHandler CmbSMethod.KeyPress, AddressOf ComboBox_KeyPress
        AddHandler TxtC3.TextChanged, AddressOf TxtC3_TextChanged
        AddHandler TxtC3.LostFocus, AddressOf TxtC3_LostFocus
        AddHandler TxtC3.KeyPress, AddressOf TxtC3_KeyPress
        AddHandler TxtC3.KeyDown, AddressOf TxtC3_KeyDown
        AddHandler TxtC3.GotFocus, AddressOf TxtC3_GotFocus
        AddHandler TxtT2.TextChanged, AddressOf TxtT2_TextChanged
        AddHandler TxtT2.KeyPress, AddressOf TxtT2_KeyPress
        AddHandler TxtT2.KeyDown, AddressOf TxtT2_KeyDown
        AddHandler TxtT1.TextChanged, AddressOf TxtT1_TextChanged
        AddHandler TxtT1.KeyPress, AddressOf TxtT1_KeyPress
        AddHandler TxtT1.KeyDown, AddressOf TxtT1_KeyDown
        AddHandler CmbTMethod.SelectedIndexChanged, AddressOf CmbTMethod_SelectedIndexChanged
        AddHandler CmbTMethod.KeyPress, AddressOf ComboBox_KeyPress
        AddHandler CmbAngType.KeyPress, AddressOf ComboBox_KeyPress
        AddHandler CmbAngType.SelectedIndexChanged, AddressOf CmbAngType_SelectedIndexChanged
        AddHandler CmbDirType.KeyPress, AddressOf ComboBox_KeyPress
        AddHandler CmbDirType.SelectedIndexChanged, AddressOf CmbDirType_SelectedIndexChanged
        AddHandler CmbInputLinUnits.KeyPress, AddressOf ComboBox_KeyPress
        AddHandler TxtAPrec.TextChanged, AddressOf TxtAPrec_TextChanged
        AddHandler TxtAPrec.KeyPress, AddressOf TxtAPrec_KeyPress
        AddHandler TxtLPrec.TextChanged, AddressOf TxtLPrec_TextChanged
        AddHandler TxtLPrec.KeyPress, AddressOf TxtLPrec_KeyPress
        AddHandler Cmd90Minus.Click, AddressOf Cmd90Minus_Click
        AddHandler CmdGetDir.Click, AddressOf CmdGetDir_Click
        AddHandler Cmd90Plus.Click, AddressOf Cmd90Plus_Click
        AddHandler CmdAdd.Click, AddressOf CmdAdd_Click
        AddHandler CmdFinish.Click, AddressOf CmdFinish_Click
        AddHandler PFlexGrid.CellClick, AddressOf PFlexGrid_CellClick
        AddHandler CmdCogoReset.Click, AddressOf CmdCogoReset_Click
        AddHandler CmdZoomToTraverse.Click, AddressOf CmdZoomToTraverse_Click
        AddHandler CmdCopyTraverse.Click, AddressOf CmdCopyTraverse_Click
        AddHandler CmdExport.Click, AddressOf CmdExport_Click
        AddHandler CmdImport.Click, AddressOf CmdImport_Click
        AddHandler CmdSelectInverse.Click, AddressOf CmdSelectInverse_Click
        AddHandler CmdEditCourse.Click, AddressOf CmdEditCourse_Click
        AddHandler CmdDeleteCourse.Click, AddressOf CmdDeleteCourse_Click
        AddHandler PFlexGridAtt.CellContentClick, AddressOf PFlexGridAtt_CellContentClick
        AddHandler PFlexGridAtt.EditingControlShowing, AddressOf PFlexGridAtt_EditingControlShowing
        AddHandler PFlexGridAtt.CellMouseUp, AddressOf PFlexGridAtt_CellMouseUp
        AddHandler PFlexGridAtt.CellClick, AddressOf PFlexGridAtt_CellClick
        AddHandler Button2.Click, AddressOf Button2_Click
        AddHandler Button1.Click, AddressOf Button1_Click
        AddHandler TxtDy.KeyPress, AddressOf CoordinateBox_KeyPress
        AddHandler TxtDx.KeyPress, AddressOf CoordinateBox_KeyPress
        AddHandler OpOpen.Click, AddressOf OpOpen_Click
        AddHandler OpClosed.Click, AddressOf OpClosed_Click
        AddHandler CmdCalcMis.Click, AddressOf CmdCalcMis_Click
        AddHandler CmdReject.Click, AddressOf CmdReject_Click
        AddHandler CmdAccept.Click, AddressOf CmdAccept_Click
        AddHandler CmdAdjust.Click, AddressOf CmdAdjust_Click
        AddHandler ListSubtype.Click, AddressOf ListSubtype_Click
        AddHandler ListDomain.Click, AddressOf ListDomain_Click

    End Sub

Public WriteOnly Property MxDocument() As IMxDocument
    Set(ByVal Value As IMxDocument)
        m_pMxDoc = Value
    End Set
End Property
Public WriteOnly Property AppDisplay() As IAppDisplay
    Set(ByVal Value As IAppDisplay)
        m_pApp = Value
    End Set
End Property
Public WriteOnly Property StartPoint() As IPoint
    Set(ByVal Value As IPoint)
        m_pStartPnt = Value
    End Set
End Property

''' <summary>
''' Removes every course row. The segment, the adjusted traverse and the current point are left for
''' the caller to reset, as CmdCogoReset_Click does.
''' </summary>
Public Sub clearFlexi()

    Try
        With PFlexGrid
            .Rows.Clear()
            .Refresh()
        End With
    Catch ex As Exception
        MsgBox(Err.Description & ResourceStrings.GetString(66736))
    End Try

End Sub

''' <summary>
''' Writes the courses as text: two header lines, a start line, then one line per course. Each
''' segment is rebuilt along the way as createTraverse does, because offset and to-point courses are
''' written as the direction and length they produce. Returns False when any row has no known method
''' or any step throws.
''' </summary>
Public Function exportTraverse(ByVal sOutFName As String) As Boolean
    Dim b2d As Boolean
    Dim dLineAz As Double
    Dim dCSTAZ1 As Double   'start azimuth
    Dim dX As Double
    Dim dY As Double
    Dim j As Integer
    Dim lAngPrec As Integer
    Dim pSegColl As ISegmentCollection
    Dim pSeg As ISegment = Nothing
    Dim sACur As String, sLCur As String, sDis As String
    Dim sDirStr As String
    Dim sDir As String
    Dim sSide As String
    Dim sDirType As String
    Dim sFDUnits As String
    Dim sTmp As String
    Dim sLine As String = String.Empty

    sACur = String.Empty
    sLCur = String.Empty
    sDis = String.Empty
    Try
        ' Directions computed for offset and to-point courses use the saved angular precision, not
        ' the value in TxtAPrec.
        lAngPrec = SettingsAccessor.Settings.cogoAngPrec
        Dim sCur1 As String, sCur2 As String, sAtt As String, sMtod As String, sCen As String, sCur As String
        Dim fi As New System.IO.FileInfo(sOutFName)
        Using sw As System.IO.StreamWriter = System.IO.File.CreateText(sOutFName)

            ' The walk starts at the start labels; each built segment then moves dX and dY to its
            ' end.
            dX = LabXStart.Text
            dY = LabYStart.Text

            pSegColl = New ESRI.ArcGIS.Geometry.Path
            ' The headers come from row 0 only, so later rows with other units are still written
            ' under them. With no rows, reading row 0 throws and the Catch returns False.
            sTmp = PFlexGrid.Rows(0).Cells(2).Value.ToString
            ' Cell 2 holds the direction type and the units joined by the field separator, as
            ' DirectionUnits builds them. Field 0 picks the first header line and field 1 the
            ' second.
            sDirType = Split(sTmp, ResourceStrings.GetString(20923))(0)
            sFDUnits = Split(sTmp, ResourceStrings.GetString(20923))(1)
            Select Case sDirType
                Case ResourceStrings.GetString(21208)
                    sLine = ResourceStrings.GetString(66977)
                Case ResourceStrings.GetString(21235)
                    sLine = ResourceStrings.GetString(66988)
                Case ResourceStrings.GetString(21262)
                    sLine = ResourceStrings.GetString(66999)
                Case ResourceStrings.GetString(21273)
                    sLine = ResourceStrings.GetString(67008)
            End Select
            sw.WriteLine(sLine)
            ' The last two unit choices write the same header line, so importTraverse reads either
            ' of them back as the fourth unit choice.
            Select Case sFDUnits
                Case ResourceStrings.GetString(21306)
                    sLine = ResourceStrings.GetString(67019)
                Case ResourceStrings.GetString(21321)
                    sLine = ResourceStrings.GetString(67028)
                Case ResourceStrings.GetString(21352)
                    sLine = ResourceStrings.GetString(67039)
                Case ResourceStrings.GetString(21399)
                    sLine = ResourceStrings.GetString(67052)
                Case ResourceStrings.GetString(21416)
                    sLine = ResourceStrings.GetString(67052)
            End Select
            sw.WriteLine(sLine)
            ' The start line is the start X and Y joined by the same text that importTraverse
            ' splits on.
            sLine = ResourceStrings.GetString(67061) & dX & ResourceStrings.GetString(10594) & dY
            sw.WriteLine(sLine)
            For j = 0 To PFlexGrid.RowCount - 1
                sDir = PFlexGrid.Rows(j).Cells(1).Value.ToString
                sTmp = PFlexGrid.Rows(j).Cells(2).Value.ToString
                sDirType = Split(sTmp, ResourceStrings.GetString(20923))(0)
                sFDUnits = Split(sTmp, ResourceStrings.GetString(20923))(1)
                ' An unknown method stops the export with False. The Using still closes the file,
                ' which keeps the lines written so far.
                sCen = GetCourseMethod(sDir)
                If Len(Trim(sCen)) = 0 Then
                    exportTraverse = False
                    Exit Function
                End If
                ' Field 0 is the course kind. Fields 2 and 4 hold the two values, and field 3 is
                ' left empty.
                sCur = Split(sDir, ResourceStrings.GetString(20923))(0)
                Select Case sCur
                    Case ResourceStrings.GetString(5673)
                        sCur1 = Split(sDir, ResourceStrings.GetString(20923))(2)
                        sCur2 = Split(sDir, ResourceStrings.GetString(20923))(4)
                        Select Case sCen
                            Case ResourceStrings.GetString(67068)
                                ' The direction is written with any separator text removed, so on
                                ' import the direction and distance split apart cleanly.
                                sLine = ResourceStrings.GetString(67075) & Replace(sCur1, ResourceStrings.GetString(10594), "") & ResourceStrings.GetString(10594) & sCur2
                                dCSTAZ1 = GeometryHelper.DirectionToAzimuth(sCur1, sDirType, sFDUnits)
                                pSeg = GeometryHelper.CreateLineDirDist(dX, dY, dCSTAZ1, CDbl(sCur2))
                            Case ResourceStrings.GetString(67082)
                                ' An angle course turns from the previous segment, so an angle
                                ' course with no segment before it builds nothing and is not
                                ' written.
                                If Not pSeg Is Nothing Then
                                    sLine = ResourceStrings.GetString(67089) & sCur1 & ResourceStrings.GetString(10594) & sCur2
                                    pSeg = GeometryHelper.CreateLineAngleDist(pSeg, CDbl(sCur1), CDbl(sCur2))
                                End If
                            Case ResourceStrings.GetString(67096)
                                ' Offset and to-point courses are written as the direction and
                                ' length of the segment they build, so on import they come back as
                                ' direction-and-distance courses.
                                pSeg = GeometryHelper.CreateLineDeltaXY(dX, dY, CDbl(sCur1), CDbl(sCur2))
                                If Not pSeg Is Nothing Then
                                    dLineAz = MapHelpers.GetLineAzimuth(pSeg)
                                    sDirStr = GeometryHelper.AzimuthToDirection(dLineAz, sDirType, sFDUnits, lAngPrec)
                                    sLine = ResourceStrings.GetString(67075) & Replace(sDirStr, ResourceStrings.GetString(10594), "") & ResourceStrings.GetString(10594) & pSeg.Length
                                End If
                            Case ResourceStrings.GetString(67107)
                                pSeg = GeometryHelper.CreateLineToPoint(dX, dY, CDbl(sCur1), CDbl(sCur2))
                                dLineAz = MapHelpers.GetLineAzimuth(pSeg)
                                sDirStr = GeometryHelper.AzimuthToDirection(dLineAz, sDirType, sFDUnits, lAngPrec)
                                sLine = ResourceStrings.GetString(67075) & Replace(sDirStr, ResourceStrings.GetString(10594), "") & ResourceStrings.GetString(10594) & pSeg.Length
                        End Select
                        ' A course that builds no segment writes no line.
                        If Not pSeg Is Nothing Then sw.WriteLine(sLine)

                    Case ResourceStrings.GetString(21094)
                        ' A curve reads field 6 as its direction and field 7 as its side. A course
                        ' from CourseFromInput has eight fields: kind, method, value, empty,
                        ' value, empty, direction, side.
                        sCur1 = Split(sDir, ResourceStrings.GetString(20923))(2)
                        sCur2 = Split(sDir, ResourceStrings.GetString(20923))(4)
                        sAtt = Split(sDir, ResourceStrings.GetString(20923))(6)
                        sMtod = Split(sDir, ResourceStrings.GetString(20923))(7)
                        ' Only the marker CourseFromInput writes for the left option sets b2d and
                        ' writes side text 67114, which importTraverse maps back to the marker.
                        ' Any other field, including an empty one, writes 67117.
                        If sMtod = ResourceStrings.GetString(21474) Then
                            sSide = ResourceStrings.GetString(67114)
                            b2d = True
                        Else
                            sSide = ResourceStrings.GetString(67117)
                            b2d = False
                        End If
                        sDis = ResourceStrings.GetString(67120)
                        ' The curve's direction is turned into an azimuth in the row's own type
                        ' and units before any method uses it.
                        dCSTAZ1 = GeometryHelper.DirectionToAzimuth(sAtt, sDirType, sFDUnits)
                        Select Case sCen
                            ' Each method writes its own pair of value names, the same pairs as
                            ' s_curveNames row by row, so CurveMethod can find the method again
                            ' from the names. The builders take the second value before the first.
                            Case ResourceStrings.GetString(67123)
                                sACur = ResourceStrings.GetString(67120)
                                sLCur = ResourceStrings.GetString(67138)
                                pSeg = GeometryHelper.CreateCurveMethod1(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                            Case ResourceStrings.GetString(67141)
                                sACur = ResourceStrings.GetString(67120)
                                sLCur = ResourceStrings.GetString(67152)
                                pSeg = GeometryHelper.CreateCurveMethod2(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                            Case ResourceStrings.GetString(67155)
                                sACur = ResourceStrings.GetString(67120)
                                sLCur = ResourceStrings.GetString(67117)
                                pSeg = GeometryHelper.CreateCurveMethod3(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                            Case ResourceStrings.GetString(67162)
                                sACur = ResourceStrings.GetString(67152)
                                sLCur = ResourceStrings.GetString(67138)
                                pSeg = GeometryHelper.CreateCurveMethod4(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                            Case ResourceStrings.GetString(67177)
                                sACur = ResourceStrings.GetString(67152)
                                sLCur = ResourceStrings.GetString(67117)
                                pSeg = GeometryHelper.CreateCurveMethod5(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                            Case ResourceStrings.GetString(67184)
                                sACur = ResourceStrings.GetString(67117)
                                sLCur = ResourceStrings.GetString(67138)
                                pSeg = GeometryHelper.CreateCurveMethod6(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                        End Select
                        ' After the prefix come a name, a value, a name, a value, the text 67120,
                        ' the direction with separators removed, and the side; importTraverse
                        ' reads them by position 0 to 6.
                        sLine = ResourceStrings.GetString(67191) & sACur & ResourceStrings.GetString(10594) & sCur1 & ResourceStrings.GetString(10594) & sLCur & ResourceStrings.GetString(10594) & sCur2 & ResourceStrings.GetString(10594) & sDis & ResourceStrings.GetString(10594) & Replace(sAtt, ResourceStrings.GetString(10594), "") & ResourceStrings.GetString(10594) & sSide
                        sw.WriteLine(sLine)

                    Case ResourceStrings.GetString(67198)
                        ' A tangent curve has six fields with its side in field 5. It has no
                        ' direction of its own and continues from the previous segment.
                        sCur1 = Split(sDir, ResourceStrings.GetString(20923))(2)
                        sCur2 = Split(sDir, ResourceStrings.GetString(20923))(4)
                        sAtt = Split(sDir, ResourceStrings.GetString(20923))(5)
                        If sAtt = ResourceStrings.GetString(21474) Then
                            sSide = ResourceStrings.GetString(67114)
                            b2d = True
                        Else
                            sSide = ResourceStrings.GetString(67117)
                            b2d = False
                        End If
                        ' With no previous segment, a tangent curve builds and writes nothing.
                        If Not pSeg Is Nothing Then
                            Select Case sCen
                                Case ResourceStrings.GetString(67225)
                                    sACur = ResourceStrings.GetString(67120)
                                    sLCur = ResourceStrings.GetString(67138)
                                    pSeg = GeometryHelper.CreateTangentCurveMethod1(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                                Case ResourceStrings.GetString(67240)
                                    sACur = ResourceStrings.GetString(67120)
                                    sLCur = ResourceStrings.GetString(67152)
                                    pSeg = GeometryHelper.CreateTangentCurveMethod2(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                                Case ResourceStrings.GetString(67251)
                                    sACur = ResourceStrings.GetString(67120)
                                    sLCur = ResourceStrings.GetString(67117)
                                    pSeg = GeometryHelper.CreateTangentCurveMethod3(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                                Case ResourceStrings.GetString(67258)
                                    sACur = ResourceStrings.GetString(67152)
                                    sLCur = ResourceStrings.GetString(67138)
                                    pSeg = GeometryHelper.CreateTangentCurveMethod4(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                                Case ResourceStrings.GetString(67273)
                                    sACur = ResourceStrings.GetString(67152)
                                    sLCur = ResourceStrings.GetString(67117)
                                    pSeg = GeometryHelper.CreateTangentCurveMethod5(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                                Case ResourceStrings.GetString(67280)
                                    sACur = ResourceStrings.GetString(67117)
                                    sLCur = ResourceStrings.GetString(67138)
                                    pSeg = GeometryHelper.CreateTangentCurveMethod6(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                            End Select
                            ' Five values follow the prefix: two names, two values and the side,
                            ' which importTraverse reads back as v(0) to v(4).
                            sLine = ResourceStrings.GetString(67287) & sACur & ResourceStrings.GetString(10594) & sCur1 & ResourceStrings.GetString(10594) & sLCur & ResourceStrings.GetString(10594) & sCur2 & ResourceStrings.GetString(10594) & sSide
                            sw.WriteLine(sLine)
                        End If
                End Select

                ' Only a built segment moves the walk on. A skipped course leaves dX, dY and pSeg
                ' as they were, so the next course starts from the last good end.
                If Not pSeg Is Nothing Then
                    dX = pSeg.ToPoint.X
                    dY = pSeg.ToPoint.Y
                    pSegColl.AddSegment(pSeg)
                    m_pSegment = pSeg
                End If
            Next
            sw.Close()
        End Using
        exportTraverse = True
    Catch ex As Exception
        MsgBox(Err.Description)
        exportTraverse = False
        Exit Function
    End Try
End Function

''' <summary>
''' Reads a direction and writes it back in the standard form of the type and units, at lAngPrec
''' places. When DirectionToAzimuth returns 99999999.0, the direction counts as unreadable: sStanDir
''' becomes empty and the result is False.
''' </summary>
Public Function standardizeDir(ByVal sDir As String, ByVal sDirType As String, _
        ByVal sDirUnit As String, ByVal lAngPrec As Integer, ByRef sStanDir As String) As Boolean

    Dim dAngleAz As Double = GeometryHelper.DirectionToAzimuth(sDir, sDirType, sDirUnit)

    If dAngleAz <> 99999999.0 Then
        sStanDir = GeometryHelper.AzimuthToDirection(dAngleAz, sDirType, sDirUnit, lAngPrec)
        Return True
    Else
        sStanDir = ""
        Return False
    End If

End Function

''' <summary>
''' Rebuilds the whole traverse from the grid rows, draws it and returns it. The result is a path,
''' or a polygon when bClose is set and the current edit layer holds polygons. The start comes from
''' the form MapSession.MapHandler refers to. An error, an unknown method in any row or an unusable
''' geometry all return Nothing.
''' </summary>
Public Function createTraverse(ByVal bRefreshAll As Boolean, Optional ByVal bClose As Boolean = False) As IGeometry
    Dim ret As Boolean
    Dim b2d As Boolean
    Dim bIsPoly As Boolean
    Dim dCSTAZ1 As Double
    Dim dX As Double
    Dim dY As Double
    Dim i As Integer
    Dim iMax As Integer
    Dim pArea As IArea
    Dim pEditLayers As IEditLayers
    Dim pEditor As IEditor
    Dim pCurLayer As IFeatureLayer
    Dim pDS As IGeoDataset
    Dim pUID As New UID 'to clear selection set
    Dim pPolyRing As IPolygon
    Dim pPath As IPolyline
    Dim pSegColl As ISegmentCollection
    Dim pSeg As ISegment = Nothing
    pPolyRing = Nothing

    On Error GoTo ErrHandler
    ' The current edit layer's spatial reference is taken first and later given to the result.
    ' With no editor or no current layer this throws into ErrHandler.
    pEditor = EditorAccess.GetEditor()
    pEditLayers = pEditor
    pCurLayer = pEditLayers.CurrentLayer
    pDS = pCurLayer
    Dim pSR As ISpatialReference = pDS.SpatialReference
    dX = MapSession.MapHandler.LabXStart.Text
    dY = MapSession.MapHandler.LabYStart.Text

    pSegColl = New ESRI.ArcGIS.Geometry.Path
    iMax = PFlexGrid.RowCount - 1
    Dim pFC As IFeatureClass
    Dim pFeatLayer As IFeatureLayer
    Dim sDir As String, sDirType As String, sFDUnits As String, sTmp As String
    Dim sCur1 As String, sCur2 As String, sAtt As String, sMtod As String, sCen As String, sCur As String
    ' The parse is the same as in exportTraverse: fields 2 and 4 are the two values, a curve's
    ' direction and side are fields 6 and 7, and a tangent curve's side is field 5.
    For i = 0 To iMax
        sDir = PFlexGrid.Rows(i).Cells(1).Value.ToString
        sTmp = PFlexGrid.Rows(i).Cells(2).Value.ToString
        sDirType = Split(sTmp, ResourceStrings.GetString(20923))(0)
        sFDUnits = Split(sTmp, ResourceStrings.GetString(20923))(1)
        sCen = GetCourseMethod(sDir)
        If Len(Trim(sCen)) = 0 Then
            createTraverse = Nothing
            Exit Function
        End If
        sCur = Split(sDir, ResourceStrings.GetString(20923))(0)
        Select Case sCur
            Case ResourceStrings.GetString(5673)
                sCur1 = Split(sDir, ResourceStrings.GetString(20923))(2)
                sCur2 = Split(sDir, ResourceStrings.GetString(20923))(4)
                Select Case sCen
                    Case ResourceStrings.GetString(67068)
                        dCSTAZ1 = GeometryHelper.DirectionToAzimuth(sCur1, sDirType, sFDUnits)
                        pSeg = GeometryHelper.CreateLineDirDist(dX, dY, dCSTAZ1, CDbl(sCur2))
                    Case ResourceStrings.GetString(67082)
                        If Not pSeg Is Nothing Then
                            pSeg = GeometryHelper.CreateLineAngleDist(pSeg, CDbl(sCur1), CDbl(sCur2))
                        End If
                    Case ResourceStrings.GetString(67096)
                        pSeg = GeometryHelper.CreateLineDeltaXY(dX, dY, CDbl(sCur1), CDbl(sCur2))
                    Case ResourceStrings.GetString(67107)
                        pSeg = GeometryHelper.CreateLineToPoint(dX, dY, CDbl(sCur1), CDbl(sCur2))
                End Select

            Case ResourceStrings.GetString(21094)
                sCur1 = Split(sDir, ResourceStrings.GetString(20923))(2)
                sCur2 = Split(sDir, ResourceStrings.GetString(20923))(4)
                sAtt = Split(sDir, ResourceStrings.GetString(20923))(6)
                sMtod = Split(sDir, ResourceStrings.GetString(20923))(7)
                If sMtod = ResourceStrings.GetString(21474) Then b2d = True Else b2d = False
                dCSTAZ1 = GeometryHelper.DirectionToAzimuth(sAtt, sDirType, sFDUnits)
                Select Case sCen
                    Case ResourceStrings.GetString(67123)
                        pSeg = GeometryHelper.CreateCurveMethod1(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                    Case ResourceStrings.GetString(67141)
                        pSeg = GeometryHelper.CreateCurveMethod2(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                    Case ResourceStrings.GetString(67155)
                        pSeg = GeometryHelper.CreateCurveMethod3(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                    Case ResourceStrings.GetString(67162)
                        pSeg = GeometryHelper.CreateCurveMethod4(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                    Case ResourceStrings.GetString(67177)
                        pSeg = GeometryHelper.CreateCurveMethod5(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                    Case ResourceStrings.GetString(67184)
                        pSeg = GeometryHelper.CreateCurveMethod6(dX, dY, dCSTAZ1, b2d, CDbl(sCur2), CDbl(sCur1))
                End Select

            Case ResourceStrings.GetString(67198)
                sCur1 = Split(sDir, ResourceStrings.GetString(20923))(2)
                sCur2 = Split(sDir, ResourceStrings.GetString(20923))(4)
                sAtt = Split(sDir, ResourceStrings.GetString(20923))(5)
                If sAtt = ResourceStrings.GetString(21474) Then b2d = True Else b2d = False
                If Not pSeg Is Nothing Then
                    Select Case sCen
                        Case ResourceStrings.GetString(67225)
                            pSeg = GeometryHelper.CreateTangentCurveMethod1(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                        Case ResourceStrings.GetString(67240)
                            pSeg = GeometryHelper.CreateTangentCurveMethod2(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                        Case ResourceStrings.GetString(67251)
                            pSeg = GeometryHelper.CreateTangentCurveMethod3(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                        Case ResourceStrings.GetString(67258)
                            pSeg = GeometryHelper.CreateTangentCurveMethod4(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                        Case ResourceStrings.GetString(67273)
                            pSeg = GeometryHelper.CreateTangentCurveMethod5(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                        Case ResourceStrings.GetString(67280)
                            pSeg = GeometryHelper.CreateTangentCurveMethod6(pSeg, b2d, CDbl(sCur2), CDbl(sCur1))
                    End Select
                End If

        End Select

        ' Each built segment is appended and becomes the base of the next course. The
        ' current-point labels show its end at TxtLPrec places; if that box is empty, CInt throws
        ' into ErrHandler.
        If Not pSeg Is Nothing Then
            dX = pSeg.ToPoint.X
            dY = pSeg.ToPoint.Y
            pSegColl.AddSegment(pSeg)
            m_pSegment = pSeg
            LabXCur.Text = FormatNumber(dX, CInt(TxtLPrec.Text))
            LabYCur.Text = FormatNumber(dY, CInt(TxtLPrec.Text))
        End If

    Next 'end for, i

    ' bIsPoly becomes True only when an edit session is running, the GeoHelper license check
    ' passes and the layer's class type matches resource 9138. Otherwise the result is an open
    ' path.
    pEditor = EditorAccess.GetEditor()
    If pEditor Is Nothing Then
        ret = False
        bIsPoly = False
    Else
        If pEditor.EditState <> esriEditState.esriStateEditing Then
            ret = False
            bIsPoly = False
        Else
            pEditLayers = pEditor
            pFeatLayer = pEditLayers.CurrentLayer
            pFC = pFeatLayer.FeatureClass

            If Not GeoHelper.CheckLicense(ResourceStrings.GetString(4537)) Then
                ret = False
                bIsPoly = False
            Else
                ret = True
                If MapHelpers.GetFeatureClassType(pFC) = ResourceStrings.GetString(9138) Then
                    bIsPoly = True
                Else
                    bIsPoly = False
                End If
            End If
        End If
    End If

    ' CreatePath is told to close only for a closed traverse on a polygon layer.
    pPath = TraverseBuilder.CreatePath(pSegColl, bIsPoly And bClose)

    ' Whether anything is returned depends on the geometry alone: a ring must enclose positive
    ' area and an open path must have positive length. A closed traverse that goes out and back
    ' along one line encloses no area, so it returns Nothing.
    If bIsPoly And bClose Then
        bRefreshAll = True
        pPolyRing = MapHelpers.CreatePolygon(pPath)
        If pPolyRing Is Nothing Then
            ret = False
        Else
            pArea = pPolyRing
            If pArea.Area > 0 Then
                ret = True
            Else
                ret = False
            End If
        End If
    Else
        If pPath.Length > 0 Then
            ret = True
        Else
            ret = False
        End If
    End If
    ' The path is drawn even when no geometry is returned, so the map shows what the rows
    ' describe.
    pPath.SpatialReference = pSR

    MapGraphics.ETS_DrawPl(pPath, ResourceStrings.GetString(66893), True, ResourceStrings.GetString(26067), 1, 0)
    m_TanCourseLeft = pPath.Length
    ' Finish is enabled exactly when a usable geometry results.
    CmdFinish.Enabled = ret
    If ret Then
        If bIsPoly And bClose Then
            Return pPolyRing
        Else
            Return pPath
        End If
    Else
        createTraverse = Nothing
        Exit Function
    End If

ErrHandler:
    MsgBox(Err.Description)
    createTraverse = Nothing
    Exit Function
End Function

''' <summary>
''' Appends one row with its index in column 0, the course string in column 1 and the direction type
''' and units in column 2. It does not redraw; callers do.
''' </summary>
Public Function flexiAddCourse(ByVal sCourse As String, ByVal sDU As String) As Boolean
    Dim i As Integer
    With PFlexGrid
        .RowCount = PFlexGrid.RowCount + 1
        i = PFlexGrid.RowCount - 1
        .Rows(i).Cells(0).Value = i
        .Rows(i).Cells(1).Value = sCourse
        .Rows(i).Cells(2).Value = sDU
    End With
End Function

    ' The course kinds, the methods of each kind and, for curves and tangent curves, the names of
    ' the two values each method takes, in the order the export writes them.
    Private Shared ReadOnly s_kinds As Integer() = {5673, 21094, 67198}
    Private Shared ReadOnly s_lineMethods As Integer() = {67068, 67082, 67096, 67107}
    Private Shared ReadOnly s_curveMethods As Integer() = {67123, 67141, 67155, 67162, 67177, 67184}
    Private Shared ReadOnly s_tanMethods As Integer() = {67225, 67240, 67251, 67258, 67273, 67280}
    ''' <summary>
    ''' Row k names the two values of s_curveMethods(k) and also of s_tanMethods(k), so all three
    ''' tables must keep the same order.
    ''' </summary>
    Private Shared ReadOnly s_curveNames As Integer(,) = {{67120, 67138}, {67120, 67152}, {67120, 67117}, {67152, 67138}, {67152, 67117}, {67117, 67138}}
    ''' <summary>
    ''' This order matches the pictures in CmbDirType_SelectedIndexChanged and the header lines in
    ''' exportTraverse and importTraverse.
    ''' </summary>
    Private Shared ReadOnly s_dirTypes As Integer() = {21208, 21235, 21262, 21273}
    ''' <summary>
    ''' The first four entries line up with importTraverse's unit headers; the fifth shares the
    ''' fourth's header.
    ''' </summary>
    Private Shared ReadOnly s_dirUnits As Integer() = {21306, 21321, 21352, 21399, 21416}
    ''' <summary>
    ''' The compass-adjusted traverse waiting for Accept or Reject; it is Nothing at all other
    ''' times.
    ''' </summary>
    Private m_pAdjusted As IPolyline

    ''' <summary>
    ''' The field separator inside course strings and between direction type and units in column 2.
    ''' </summary>
    Private Shared Function Sep() As String
        Return ResourceStrings.GetString(20923)
    End Function

    ''' <summary>
    ''' A course is its kind, then the method and first value, an empty field and the second value;
    ''' a curve adds an empty field, its tangent direction and its side, a tangent curve its side.
    ''' The method is field 1 when it is one of its kind's methods, otherwise there is none.
    ''' </summary>
    Private Function GetCourseMethod(ByVal sDir As String) As String
        ' Example: a line course whose method is 67082 splits into five fields and returns field
        ' 1. The same text under the curve kind returns empty, because 67082 is not a curve
        ' method.
        Dim sFields() As String = Split(sDir, Sep())
        ' Fewer than five fields cannot hold both values.
        If sFields.Length < 5 Then Return ""
        Dim methods As Integer() = Nothing
        If sFields(0) = ResourceStrings.GetString(5673) Then methods = s_lineMethods
        If sFields(0) = ResourceStrings.GetString(21094) Then methods = s_curveMethods
        If sFields(0) = ResourceStrings.GetString(67198) Then methods = s_tanMethods
        If methods Is Nothing Then Return ""
        For Each id As Integer In methods
            If sFields(1) = ResourceStrings.GetString(id) Then Return sFields(1)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The course the visible frame describes, in the form GetCourseMethod reads. A left-hand
    ''' curve keeps the side that createTraverse reads as resource 21474.
    ''' </summary>
    Private Function CourseFromInput() As String
        ' The case numbers follow CmbMethod's items, which TraverseForm_Load fills from s_kinds in
        ' order.
        Dim s As String = Sep()
        Select Case CmbMethod.SelectedIndex
            Case 0
                Return ResourceStrings.GetString(5673) & s & CmbSMethod.Text & s & TxtS1.Text & s & s & TxtS2.Text
            Case 1
                Return ResourceStrings.GetString(21094) & s & CmbCMethod.Text & s & TxtC1.Text & s & s & TxtC2.Text & s & s & TxtC3.Text & s & _
                    IIf(OpCLeft.Checked, ResourceStrings.GetString(21474), "")
            Case 2
                Return ResourceStrings.GetString(67198) & s & CmbTMethod.Text & s & TxtT1.Text & s & s & TxtT2.Text & s & _
                    IIf(OpTLeft.Checked, ResourceStrings.GetString(21474), "")
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' This is the text stored in column 2 of each row; the export and the build split it back at
    ''' the separator.
    ''' </summary>
    Private Function DirectionUnits() As String
        Return CmbDirType.Text & Sep() & CmbAngType.Text
    End Function

    ''' <summary>
    ''' Draws the traverse again with the current open or closed choice; with no rows it does
    ''' nothing.
    ''' </summary>
    Private Sub Redraw()
        If PFlexGrid.RowCount > 0 Then createTraverse(True, m_bIsOpenClosed)
    End Sub

    ''' <summary>
    ''' Puts the COGO tool with this command id on the COGO bar and makes it the current tool; the
    ''' tool takes itself off the bar again after one click.
    ''' </summary>
    Private Sub PickMapTool(ByVal iCommand As Integer)
        Try
            ' A bar that cannot be found does nothing, and any other failure ends in a message.
            Dim pApp As ESRI.ArcGIS.Framework.IApplication = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
            Dim pBar As ESRI.ArcGIS.Framework.ICommandBar = CType(pApp.Document.CommandBars.Find(ResourceStrings.GetString(4867), False, False), ESRI.ArcGIS.Framework.ICommandBar)
            If pBar Is Nothing Then Exit Sub
            Dim pUID As New UID
            pUID.Value = ResourceStrings.GetString(iCommand)
            Dim pItem As ESRI.ArcGIS.Framework.ICommandItem = pBar.Find(pUID, False)
            ' The command is added only if the bar does not already hold it, so repeated clicks do
            ' not add copies.
            If pItem Is Nothing Then pItem = pBar.Add(pUID)
            If Not pItem Is Nothing Then pApp.CurrentTool = pItem
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    Private Sub TraverseForm_Load(ByVal sender As Object, ByVal e As EventArgs)
        ' Each list is filled from its id table in order and set to its first entry. That also
        ' runs its SelectedIndexChanged handler, so the labels and picture match the first entry
        ' from the start.
        For Each pair As Object() In New Object() {New Object() {CmbMethod, s_kinds}, New Object() {CmbSMethod, s_lineMethods}, _
                New Object() {CmbCMethod, s_curveMethods}, New Object() {CmbTMethod, s_tanMethods}, _
                New Object() {CmbDirType, s_dirTypes}, New Object() {CmbAngType, s_dirUnits}}
            Dim combo As ComboBox = CType(pair(0), ComboBox)
            combo.Items.Clear()
            For Each id As Integer In CType(pair(1), Integer())
                combo.Items.Add(ResourceStrings.GetString(id))
            Next
            combo.SelectedIndex = 0
        Next
        ' The precisions come from saved settings, and their TextChanged handlers copy them into
        ' m_lAngPrec and m_lLinPrec.
        TxtAPrec.Text = SettingsAccessor.Settings.cogoAngPrec
        TxtLPrec.Text = SettingsAccessor.Settings.cogoLinPrec
        ' Without a start point, the start labels keep their designer text.
        If Not m_pStartPnt Is Nothing Then
            LabXStart.Text = m_pStartPnt.X
            LabYStart.Text = m_pStartPnt.Y
        End If
        ' Setting Checked does not raise Click, so m_bIsOpenClosed keeps its default False, which
        ' matches the open option.
        OpOpen.Checked = True
        CmdAdd.Enabled = False
        CmdFinish.Enabled = False
    End Sub

    Private Sub TraverseForm_Resize(ByVal sender As Object, ByVal e As EventArgs)
        ' The tabs fill the client area whenever the form is resized.
        TabCogo.Size = Me.ClientSize
    End Sub

    ''' <summary>
    ''' A closed window is gone, so MapSession forgets it and the next start opens a new one.
    ''' </summary>
    Private Sub TraverseForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        m_bIsFormOpen = False
        If MapSession.MapHandler Is Me Then MapSession.MapHandler = Nothing
    End Sub

    Private Sub CmdDrawStart_Click(ByVal sender As Object, ByVal e As EventArgs)
        PickMapTool(5859)
    End Sub

    ''' <summary>
    ''' The start point typed in: X, then Y. A value that is not a number leaves the start as it is.
    ''' </summary>
    Private Sub CmdEditStart_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim sX As String = InputBox(Label1.Text, Me.Text, LabXStart.Text)
        Dim sY As String = InputBox(Label2.Text, Me.Text, LabYStart.Text)
        ' Or evaluates both tests, and text that fails IsNumeric in either prompt, as a cancelled
        ' prompt gives, leaves everything unchanged.
        If Not IsNumeric(sX) Or Not IsNumeric(sY) Then Exit Sub
        LabXStart.Text = sX
        LabYStart.Text = sY
        ' The current point moves with the start, and the traverse is then redrawn from it.
        LabXCur.Text = sX
        LabYCur.Text = sY
        chkLockStartSE.Enabled = True
        Redraw()
    End Sub

    Private Sub CmbMethod_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Only the frame for the chosen kind shows, and the quick-direction frame belongs to
        ' straight courses. The Add check runs again because each kind needs different boxes
        ' filled.
        FrStraight.Visible = CmbMethod.SelectedIndex = 0
        FrCurve.Visible = CmbMethod.SelectedIndex = 1
        FrTanCurve.Visible = CmbMethod.SelectedIndex = 2
        FrQuickDir.Visible = CmbMethod.SelectedIndex = 0
        Course_TextChanged(sender, e)
    End Sub

    Private Sub CmbSMethod_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Picking a point on the map fits only the to-point method, and the quick-direction
        ' buttons only the direction method.
        CmdGetXy.Enabled = CmbSMethod.Text = ResourceStrings.GetString(67107)
        FrQuickDir.Enabled = CmbSMethod.Text = ResourceStrings.GetString(67068)
    End Sub

    ''' <summary>
    ''' The labels name the two values the chosen curve method takes.
    ''' </summary>
    Private Sub CmbCMethod_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' A cleared list reports index -1, which has no row in s_curveNames.
        If CmbCMethod.SelectedIndex < 0 Then Exit Sub
        ' Example: index 3 labels the two boxes with names 67152 and 67138, the same pair
        ' exportTraverse writes for that method.
        LabC1.Text = ResourceStrings.GetString(s_curveNames(CmbCMethod.SelectedIndex, 0))
        LabC2.Text = ResourceStrings.GetString(s_curveNames(CmbCMethod.SelectedIndex, 1))
    End Sub

    Private Sub CmbTMethod_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If CmbTMethod.SelectedIndex < 0 Then Exit Sub
        ' Tangent methods share the curve name rows, index for index.
        LabT1.Text = ResourceStrings.GetString(s_curveNames(CmbTMethod.SelectedIndex, 0))
        LabT2.Text = ResourceStrings.GetString(s_curveNames(CmbTMethod.SelectedIndex, 1))
    End Sub

    Private Sub CmbAngType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        m_lDirUnitIdx = CmbAngType.SelectedIndex
    End Sub

    Private Sub CmbDirType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The pictures are in s_dirTypes order, so the index picks the drawing for the chosen
        ' direction type.
        Dim pictures As Bitmap() = {ImageResources.ang_polar, ImageResources.ang_NA, ImageResources.ang_SA, ImageResources.ang_QB}
        If CmbDirType.SelectedIndex >= 0 Then PicDir.Image = pictures(CmbDirType.SelectedIndex)
    End Sub

    ''' <summary>
    ''' The lists are chosen from, not typed into.
    ''' </summary>
    Private Sub ComboBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Attributes are given for the fields of the current edit layer: a row per field, its name, a
    ''' box to use it and its value. Rows already there for the same fields stay; without an edit
    ''' layer the page stays as it is.
    ''' </summary>
    Private Sub TabPage4_Enter(ByVal sender As Object, ByVal e As EventArgs)
        ' The editor is used through IEditLayers. If there is no editor or no current layer, the
        ' page is left as it is.
        Dim pEditLayers As IEditLayers = EditorAccess.GetEditor()
        If pEditLayers Is Nothing OrElse pEditLayers.CurrentLayer Is Nothing Then Exit Sub
        Dim pFields As IFields = pEditLayers.CurrentLayer.FeatureClass.Fields
        ' A row count equal to the field count is taken to mean the rows are already built, so
        ' ticks and values survive leaving and re-entering the page.
        If PFlexGridAtt.RowCount = pFields.FieldCount Then Exit Sub
        PFlexGridAtt.Rows.Clear()
        For i As Integer = 0 To pFields.FieldCount - 1
            ' Each row starts unticked with an empty value, and CmdFinish_Click writes only ticked
            ' rows.
            PFlexGridAtt.Rows.Add(pFields.Field(i).Name, False, "")
        Next
    End Sub

    ''' <summary>
    ''' A course can be added once both of its values are given.
    ''' </summary>
    Private Sub Course_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Select Case CmbMethod.SelectedIndex
            Case 0
                ' Straight and tangent courses need two values; a curve needs three, its two
                ' values and its direction.
                CmdAdd.Enabled = Len(Trim(TxtS1.Text)) > 0 And Len(Trim(TxtS2.Text)) > 0
            Case 1
                CmdAdd.Enabled = Len(Trim(TxtC1.Text)) > 0 And Len(Trim(TxtC2.Text)) > 0 And Len(Trim(TxtC3.Text)) > 0
            Case 2
                CmdAdd.Enabled = Len(Trim(TxtT1.Text)) > 0 And Len(Trim(TxtT2.Text)) > 0
        End Select
    End Sub

    Private Sub TxtC1_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Course_TextChanged(sender, e)
    End Sub
    Private Sub TxtC2_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Course_TextChanged(sender, e)
    End Sub
    Private Sub TxtC3_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Course_TextChanged(sender, e)
    End Sub
    Private Sub TxtS1_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Course_TextChanged(sender, e)
    End Sub
    Private Sub TxtS2_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Course_TextChanged(sender, e)
    End Sub
    Private Sub TxtT1_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Course_TextChanged(sender, e)
    End Sub
    Private Sub TxtT2_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Course_TextChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Value boxes take digits, one decimal point and a leading minus sign.
    ''' </summary>
    Private Sub NumberBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        ' Example: in 12.5 a second point is refused, and a minus is accepted only with the caret
        ' at position 0.
        Dim box As TextBox = CType(sender, TextBox)
        ' Control keys such as Backspace always pass.
        If Char.IsControl(e.KeyChar) Or Char.IsDigit(e.KeyChar) Then Exit Sub
        If e.KeyChar = "."c And InStr(box.Text, ".") = 0 Then Exit Sub
        If e.KeyChar = "-"c And box.SelectionStart = 0 Then Exit Sub
        e.Handled = True
    End Sub

    Private Sub TxtC1_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        NumberBox_KeyPress(sender, e)
    End Sub
    Private Sub TxtC2_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        NumberBox_KeyPress(sender, e)
    End Sub
    Private Sub TxtS2_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        NumberBox_KeyPress(sender, e)
    End Sub
    Private Sub TxtT1_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        NumberBox_KeyPress(sender, e)
    End Sub
    Private Sub TxtT2_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        NumberBox_KeyPress(sender, e)
    End Sub
    Private Sub CoordinateBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        NumberBox_KeyPress(sender, e)
    End Sub

    ''' <summary>
    ''' A direction is written in letters too (a bearing), kept in capitals.
    ''' </summary>
    Private Sub TxtC3_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        e.KeyChar = Char.ToUpper(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Enter in a value box adds the course.
    ''' </summary>
    Private Sub CourseBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter And CmdAdd.Enabled Then
            ' SuppressKeyPress keeps the Enter from reaching the box as a keystroke.
            e.SuppressKeyPress = True
            ' PerformClick goes through CmdAdd_Click, so the same direction check applies as for
            ' the button.
            CmdAdd.PerformClick()
        End If
    End Sub

    Private Sub TxtC1_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        CourseBox_KeyDown(sender, e)
    End Sub
    Private Sub TxtC2_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        CourseBox_KeyDown(sender, e)
    End Sub
    Private Sub TxtC3_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        CourseBox_KeyDown(sender, e)
    End Sub
    Private Sub TxtS1_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        CourseBox_KeyDown(sender, e)
    End Sub
    Private Sub TxtS2_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        CourseBox_KeyDown(sender, e)
    End Sub
    Private Sub TxtT1_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        CourseBox_KeyDown(sender, e)
    End Sub
    Private Sub TxtT2_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        CourseBox_KeyDown(sender, e)
    End Sub

    Private Sub TxtS1_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        ' Selecting all lets a new value replace the old one as soon as typing starts.
        TxtS1.SelectAll()
    End Sub
    Private Sub TxtC3_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        TxtC3.SelectAll()
    End Sub

    ''' <summary>
    ''' A direction that has been left is rewritten in the standard form of the chosen type and
    ''' units; one that cannot be read stays as typed.
    ''' </summary>
    Private Sub StandardizeBox(ByVal box As TextBox)
        Dim sStanDir As String = ""
        ' An empty box is left alone rather than treated as unreadable.
        If Len(Trim(box.Text)) = 0 Then Exit Sub
        If standardizeDir(box.Text, CmbDirType.Text, CmbAngType.Text, m_lAngPrec, sStanDir) Then box.Text = sStanDir
    End Sub

    Private Sub TxtS1_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
        ' Only the direction method holds a direction in TxtS1; the other methods put a number
        ' there, which must not be rewritten.
        If CmbSMethod.Text = ResourceStrings.GetString(67068) Then StandardizeBox(TxtS1)
    End Sub
    Private Sub TxtC3_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
        StandardizeBox(TxtC3)
    End Sub

    Private Sub TxtAPrec_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Text that is not a number, such as an emptied box, keeps the last precision.
        If IsNumeric(TxtAPrec.Text) Then m_lAngPrec = CInt(TxtAPrec.Text)
    End Sub
    Private Sub TxtLPrec_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        If IsNumeric(TxtLPrec.Text) Then m_lLinPrec = CInt(TxtLPrec.Text)
    End Sub

    ''' <summary>
    ''' Precisions are whole numbers of decimal places.
    ''' </summary>
    Private Sub TxtAPrec_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        ' Only digits and control keys pass, and TxtLPrec uses the same rule.
        If Not Char.IsControl(e.KeyChar) And Not Char.IsDigit(e.KeyChar) Then e.Handled = True
    End Sub
    Private Sub TxtLPrec_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        TxtAPrec_KeyPress(sender, e)
    End Sub

    ''' <summary>
    ''' Turns the direction typed in by a right angle, counter-clockwise or clockwise.
    ''' </summary>
    Private Sub TurnDirection(ByVal dDegrees As Double)
        ' Example: an azimuth of 30 turned by -90 gives (30 - 90 + 360) Mod 360 = 300, and 300
        ' turned by +90 gives 390 Mod 360 = 30. Adding 360 keeps the sum from going negative
        ' before Mod.
        Dim dAz As Double = GeometryHelper.DirectionToAzimuth(TxtS1.Text, CmbDirType.Text, CmbAngType.Text)
        ' An unreadable direction is left as typed.
        If dAz = 99999999.0 Then Exit Sub
        TxtS1.Text = GeometryHelper.AzimuthToDirection((dAz + dDegrees + 360) Mod 360, CmbDirType.Text, CmbAngType.Text, m_lAngPrec)
    End Sub

    Private Sub Cmd90Minus_Click(ByVal sender As Object, ByVal e As EventArgs)
        TurnDirection(-90)
    End Sub
    Private Sub Cmd90Plus_Click(ByVal sender As Object, ByVal e As EventArgs)
        TurnDirection(90)
    End Sub
    Private Sub CmdGetDir_Click(ByVal sender As Object, ByVal e As EventArgs)
        PickMapTool(4894)
    End Sub
    Private Sub CmdGetXy_Click(ByVal sender As Object, ByVal e As EventArgs)
        PickMapTool(5046)
    End Sub
    Private Sub CmdSelectInverse_Click(ByVal sender As Object, ByVal e As EventArgs)
        PickMapTool(5690)
    End Sub

    ''' <summary>
    ''' A course whose direction standardizeDir cannot read is refused with a message, and no row
    ''' is added.
    ''' </summary>
    Private Sub CmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Only a curve's direction box, or TxtS1 under the direction method, holds a direction to
        ' check. Other courses are added without the check.
        Dim box As TextBox = If(CmbMethod.SelectedIndex = 1, TxtC3, If(CmbMethod.SelectedIndex = 0 AndAlso CmbSMethod.Text = ResourceStrings.GetString(67068), TxtS1, Nothing))
        If box IsNot Nothing AndAlso Not standardizeDir(box.Text, CmbDirType.Text, CmbAngType.Text, m_lAngPrec, "") Then
            MsgBox(My.Resources.TraverseUnreadableDirection)
            Exit Sub
        End If
        ' The new row is drawn with the whole traverse, and the rebuild decides whether Finish is
        ' enabled.
        flexiAddCourse(CourseFromInput(), DirectionUnits())
        createTraverse(True, m_bIsOpenClosed)
    End Sub

    ''' <summary>
    ''' The selected course takes the values in the frame.
    ''' </summary>
    Private Sub CmdEditCourse_Click(ByVal sender As Object, ByVal e As EventArgs)
        If PFlexGrid.CurrentRow Is Nothing Then Exit Sub
        ' The row keeps its number in column 0; only the course and the units change.
        PFlexGrid.CurrentRow.Cells(1).Value = CourseFromInput()
        PFlexGrid.CurrentRow.Cells(2).Value = DirectionUnits()
        Redraw()
    End Sub

    Private Sub CmdDeleteCourse_Click(ByVal sender As Object, ByVal e As EventArgs)
        If PFlexGrid.CurrentRow Is Nothing Then Exit Sub
        PFlexGrid.Rows.Remove(PFlexGrid.CurrentRow)
        ' The rows are renumbered so column 0 stays equal to each row's position after the
        ' removal.
        For i As Integer = 0 To PFlexGrid.RowCount - 1
            PFlexGrid.Rows(i).Cells(0).Value = i
        Next
        Redraw()
    End Sub

    Private Sub PFlexGrid_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' A click on the header gives row index -1, which disables both buttons.
        CmdEditCourse.Enabled = e.RowIndex >= 0
        CmdDeleteCourse.Enabled = e.RowIndex >= 0
    End Sub

    ''' <summary>
    ''' Starts over: no courses, the current point back at the start, nothing to finish.
    ''' </summary>
    Private Sub CmdCogoReset_Click(ByVal sender As Object, ByVal e As EventArgs)
        clearFlexi()
        ' The adjusted traverse is dropped as well, so Accept after a reset does nothing.
        m_pSegment = Nothing
        m_pAdjusted = Nothing
        LabXCur.Text = LabXStart.Text
        LabYCur.Text = LabYStart.Text
        CmdFinish.Enabled = False
    End Sub

    Private Sub CmdZoomToTraverse_Click(ByVal sender As Object, ByVal e As EventArgs)
        If PFlexGrid.RowCount = 0 Then Exit Sub
        ' The traverse is rebuilt rather than read back, so the zoom matches the rows as they are
        ' now.
        Dim pGeom As IGeometry = createTraverse(False, m_bIsOpenClosed)
        If pGeom Is Nothing Then Exit Sub
        Dim pEnv As IEnvelope = pGeom.Envelope
        ' With asRatio True the envelope grows by the factor around its centre, so a 100 by 40
        ' extent becomes 110 by 44.
        pEnv.Expand(1.1, 1.1, True)
        m_pMxDoc.ActiveView.Extent = pEnv
        m_pMxDoc.ActiveView.Refresh()
    End Sub

    ''' <summary>
    ''' The courses go to the clipboard as text, one per line with their direction type and units.
    ''' </summary>
    Private Sub CmdCopyTraverse_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To PFlexGrid.RowCount - 1
            ' The values of columns 1 and 2 are joined with a tab.
            sb.AppendLine(PFlexGrid.Rows(i).Cells(1).Value & vbTab & PFlexGrid.Rows(i).Cells(2).Value)
        Next
        ' An empty grid leaves the clipboard as it is.
        If sb.Length > 0 Then Clipboard.SetText(sb.ToString)
    End Sub

    Private Sub CmdExport_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New SaveFileDialog
            ' exportTraverse reports its own failures in a message box.
            If dlg.ShowDialog(Me) = DialogResult.OK Then exportTraverse(dlg.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Reads a file written by exportTraverse back into the grid: the two header lines give the
    ''' direction type and units, the start line the start point, each later line a course.
    ''' </summary>
    Private Sub CmdImport_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New OpenFileDialog
            If dlg.ShowDialog(Me) = DialogResult.OK Then importTraverse(dlg.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Any error, such as a file with fewer than three lines, shows a message. By then the grid may
    ''' already have been cleared.
    ''' </summary>
    Friend Sub importTraverse(ByVal sFileName As String)
        Dim typeLines As Integer() = {66977, 66988, 66999, 67008}
        Dim unitLines As Integer() = {67019, 67028, 67039, 67052}
        Dim s As String = Sep()
        Dim f As String = ResourceStrings.GetString(10594)
        Try
            Dim lines As String() = System.IO.File.ReadAllLines(sFileName)
            clearFlexi()
            ' A header that matches no known line gives index -1, which leaves that list with no
            ' selection.
            CmbDirType.SelectedIndex = Array.FindIndex(typeLines, Function(id) ResourceStrings.GetString(id) = lines(0))
            CmbAngType.SelectedIndex = Array.FindIndex(unitLines, Function(id) ResourceStrings.GetString(id) = lines(1))
            ' The start line is cut after its prefix and split into X and Y.
            Dim v As String() = Split(Mid(lines(2), Len(ResourceStrings.GetString(67061)) + 1), f)
            LabXStart.Text = v(0)
            LabYStart.Text = v(1)
            For j As Integer = 3 To lines.Length - 1
                Dim sLine As String = lines(j)
                Dim sCourse As String = ""
                ' The first prefix the line starts with decides its kind, and a line that matches
                ' none adds nothing.
                For Each prefix As Integer In New Integer() {67075, 67089, 67191, 67287}
                    If sLine.StartsWith(ResourceStrings.GetString(prefix)) Then
                        v = Split(Mid(sLine, Len(ResourceStrings.GetString(prefix)) + 1), f)
                        Select Case prefix
                            Case 67075
                                ' Every direction-and-distance line becomes a direction course,
                                ' including lines exported from offset and to-point courses.
                                sCourse = ResourceStrings.GetString(5673) & s & ResourceStrings.GetString(67068) & s & v(0) & s & s & v(1)
                            Case 67089
                                sCourse = ResourceStrings.GetString(5673) & s & ResourceStrings.GetString(67082) & s & v(0) & s & s & v(1)
                            Case 67191
                                ' Fields 0 and 2 name the values and pick the method through
                                ' CurveMethod, and field 4 is skipped. Side text 67114 becomes the
                                ' marker that sets b2d.
                                sCourse = ResourceStrings.GetString(21094) & s & CurveMethod(s_curveMethods, v(0), v(2)) & s & v(1) & s & s & v(3) & s & s & v(5) & s & _
                                    IIf(v(6) = ResourceStrings.GetString(67114), ResourceStrings.GetString(21474), "")
                            Case 67287
                                sCourse = ResourceStrings.GetString(67198) & s & CurveMethod(s_tanMethods, v(0), v(2)) & s & v(1) & s & s & v(3) & s & _
                                    IIf(v(4) = ResourceStrings.GetString(67114), ResourceStrings.GetString(21474), "")
                        End Select
                        Exit For
                    End If
                Next
                ' Each course takes the direction type and units just set from the headers, so all
                ' imported rows share them.
                If Len(sCourse) > 0 Then flexiAddCourse(sCourse, DirectionUnits())
            Next
            ' Redraw builds the traverse from the new start point and the new rows.
            Redraw()
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' The curve method whose two value names are these, in this order.
    ''' </summary>
    Private Function CurveMethod(ByVal methods As Integer(), ByVal sName1 As String, ByVal sName2 As String) As String
        ' Row k of s_curveNames pairs with methods(k). If the names match no row, the method is
        ' empty, and GetCourseMethod rejects it later, so createTraverse returns Nothing.
        For k As Integer = 0 To methods.Length - 1
            If ResourceStrings.GetString(s_curveNames(k, 0)) = sName1 And ResourceStrings.GetString(s_curveNames(k, 1)) = sName2 Then Return ResourceStrings.GetString(methods(k))
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The traverse becomes a new feature of the current edit layer, with the attribute values
    ''' ticked on the attributes page, in one edit operation; then the courses are cleared.
    ''' </summary>
    Private Sub CmdFinish_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The geometry is rebuilt from the rows, and if it is not usable nothing is stored.
        Dim pGeom As IGeometry = createTraverse(True, m_bIsOpenClosed)
        If pGeom Is Nothing Then Exit Sub
        Dim pEditor As IEditor = EditorAccess.GetEditor()
        Dim pLayer As IFeatureLayer = CType(pEditor, IEditLayers).CurrentLayer
        ' StartOperation comes before the Try so that any failure inside can be undone with
        ' AbortOperation.
        pEditor.StartOperation()
        Try
            Dim pFeature As IFeature = pLayer.FeatureClass.CreateFeature()
            pFeature.Shape = pGeom
            For i As Integer = 0 To PFlexGridAtt.RowCount - 1
                ' Only ticked rows are written, and each value goes to the field whose name is in
                ' column 0.
                If CBool(PFlexGridAtt.Rows(i).Cells(1).Value) Then
                    pFeature.Value(pFeature.Fields.FindField(PFlexGridAtt.Rows(i).Cells(0).Value)) = PFlexGridAtt.Rows(i).Cells(2).Value
                End If
            Next
            pFeature.Store()
            ' The operation is named with the form's caption.
            pEditor.StopOperation(Me.Text)
        Catch ex As Exception
            pEditor.AbortOperation()
            MsgBox(Err.Description)
            Exit Sub
        End Try
        ' After a feature is stored, the courses are cleared for the next traverse; a failure
        ' keeps them for another try.
        CmdCogoReset_Click(sender, e)
        m_pMxDoc.ActiveView.Refresh()
    End Sub

    ''' <summary>
    ''' Ticking a box takes effect at once, not when the cell is left.
    ''' </summary>
    Private Sub PFlexGridAtt_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        If e.ColumnIndex = 1 Then PFlexGridAtt.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    ''' <summary>
    ''' A value typed for a field ticks that field.
    ''' </summary>
    Private Sub PFlexGridAtt_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs)
        If PFlexGridAtt.CurrentCell.ColumnIndex = 2 Then PFlexGridAtt.CurrentRow.Cells(1).Value = True
    End Sub

    Private Sub PFlexGridAtt_CellMouseUp(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs)
        ' Ending the edit on mouse up stores the tick even while the cell keeps focus.
        If e.ColumnIndex = 1 Then PFlexGridAtt.EndEdit()
    End Sub

    Private Sub PFlexGridAtt_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' One click on a value cell opens it for typing with its text selected.
        If e.RowIndex >= 0 And e.ColumnIndex = 2 Then PFlexGridAtt.BeginEdit(True)
    End Sub

    ''' <summary>
    ''' A value picked from a list goes into the value of the current field.
    ''' </summary>
    Private Sub ListSubtype_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not PFlexGridAtt.CurrentRow Is Nothing And Not ListSubtype.SelectedItem Is Nothing Then
            PFlexGridAtt.CurrentRow.Cells(2).Value = ListSubtype.SelectedItem.ToString
            PFlexGridAtt.CurrentRow.Cells(1).Value = True
        End If
    End Sub
    Private Sub ListDomain_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not PFlexGridAtt.CurrentRow Is Nothing And Not ListDomain.SelectedItem Is Nothing Then
            PFlexGridAtt.CurrentRow.Cells(2).Value = ListDomain.SelectedItem.ToString
            PFlexGridAtt.CurrentRow.Cells(1).Value = True
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Ticks every field and leaves the values as they are, so fields with empty values are
        ' written too.
        For i As Integer = 0 To PFlexGridAtt.RowCount - 1
            PFlexGridAtt.Rows(i).Cells(1).Value = True
        Next
    End Sub
    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Unticks every field and clears every value.
        For i As Integer = 0 To PFlexGridAtt.RowCount - 1
            PFlexGridAtt.Rows(i).Cells(1).Value = False
            PFlexGridAtt.Rows(i).Cells(2).Value = ""
        Next
    End Sub

    Private Sub OpOpen_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Open: createTraverse is told not to close, so even a polygon layer gets a path.
        m_bIsOpenClosed = False
        Redraw()
    End Sub
    Private Sub OpClosed_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Closed: on a polygon layer the traverse becomes a ring.
        m_bIsOpenClosed = True
        Redraw()
    End Sub

    ''' <summary>
    ''' The end of the traverse against the closing point (the start when the traverse is closed,
    ''' else the point typed in): its X and Y offsets, their length, and the traverse length over
    ''' that length.
    ''' </summary>
    Private Function Misclosure(ByRef dDx As Double, ByRef dDy As Double) As IPolyline
        If PFlexGrid.RowCount = 0 Then Return Nothing
        ' The traverse is built open whatever the option, so the result is a path, or Nothing, and
        ' its ToPoint is the end of the last course.
        Dim pPath As IPolyline = CType(createTraverse(False, False), IPolyline)
        If pPath Is Nothing Then Return Nothing
        ' The closed option measures against the start labels. An open traverse is measured
        ' against TxtDx and TxtDy, where Val reads text that is not a number as 0.
        Dim dX As Double = IIf(m_bIsOpenClosed, CDbl(LabXStart.Text), Val(TxtDx.Text))
        Dim dY As Double = IIf(m_bIsOpenClosed, CDbl(LabYStart.Text), Val(TxtDy.Text))
        ' Example: an end at (1000.3, 500.4) against a start of (1000, 500) gives dDx 0.3 and dDy
        ' 0.4.
        dDx = pPath.ToPoint.X - dX
        dDy = pPath.ToPoint.Y - dY
        Return pPath
    End Function

    Private Sub CmdCalcMis_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dDx As Double, dDy As Double
        Dim pPath As IPolyline = Misclosure(dDx, dDy)
        If pPath Is Nothing Then Exit Sub
        ' With those offsets the misclosure is Sqrt(0.09 + 0.16) = 0.5, and a traverse 1000 long
        ' shows an accuracy of 1000 / 0.5 = 2000.
        Dim dMis As Double = Sqrt(dDx * dDx + dDy * dDy)
        LabDeltaX.Text = FormatNumber(dDx, m_lLinPrec)
        LabDeltaY.Text = FormatNumber(dDy, m_lLinPrec)
        LabDelta.Text = FormatNumber(dMis, m_lLinPrec)
        ' IIf evaluates both branches, so the inner IIf keeps the divisor nonzero even when the
        ' outer one picks an empty label.
        LabAcc.Text = IIf(dMis > 0, FormatNumber(pPath.Length / IIf(dMis > 0, dMis, 1), 0), "")
    End Sub

    ''' <summary>
    ''' Compass rule: each vertex moves back by the misclosure times its distance along the
    ''' traverse over the traverse length. The adjusted traverse is drawn and waits for Accept or
    ''' Reject.
    ''' </summary>
    Private Sub CmdAdjust_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dDx As Double, dDy As Double
        Dim pPath As IPolyline = Misclosure(dDx, dDy)
        ' A zero length would make the division below divide by zero.
        If pPath Is Nothing OrElse pPath.Length = 0 Then Exit Sub
        Dim pPoints As IPointCollection = CType(pPath, IPointCollection)
        Dim pAdjusted As IPointCollection = New Polyline
        ' dAlong is the straight vertex-to-vertex distance summed from the start, so the first
        ' vertex stays where it is.
        Dim dAlong As Double = 0
        For i As Integer = 0 To pPoints.PointCount - 1
            Dim pPt As IPoint = pPoints.Point(i)
            If i > 0 Then
                Dim pPrev As IPoint = pPoints.Point(i - 1)
                dAlong = dAlong + Sqrt((pPt.X - pPrev.X) ^ 2 + (pPt.Y - pPrev.Y) ^ 2)
            End If
            Dim pNew As IPoint = New ESRI.ArcGIS.Geometry.Point
            ' Example: with length 200, dDx 0.4 and dDy -0.2, a vertex 50 along moves by -0.1 and
            ' +0.05. The last vertex, 200 along, moves by the full -0.4 and +0.2.
            pNew.PutCoords(pPt.X - dDx * dAlong / pPath.Length, pPt.Y - dDy * dAlong / pPath.Length)
            pAdjusted.AddPoint(pNew)
        Next
        m_pAdjusted = CType(pAdjusted, IPolyline)
        m_pAdjusted.SpatialReference = pPath.SpatialReference
        ' Drawn with the same symbol arguments createTraverse uses.
        MapGraphics.ETS_DrawPl(m_pAdjusted, ResourceStrings.GetString(66893), True, ResourceStrings.GetString(26067), 1, 0)
    End Sub

    ''' <summary>
    ''' The adjusted traverse replaces the courses: one to-point course per adjusted vertex.
    ''' </summary>
    Private Sub CmdAccept_Click(ByVal sender As Object, ByVal e As EventArgs)
        If m_pAdjusted Is Nothing Then Exit Sub
        Dim pPoints As IPointCollection = CType(m_pAdjusted, IPointCollection)
        Dim s As String = Sep()
        clearFlexi()
        ' Vertex 0 is the unmoved start, which stays in the start labels. Each later vertex
        ' becomes a to-point course with its X and Y as the two values.
        For i As Integer = 1 To pPoints.PointCount - 1
            flexiAddCourse(ResourceStrings.GetString(5673) & s & ResourceStrings.GetString(67107) & s & pPoints.Point(i).X & s & s & pPoints.Point(i).Y, DirectionUnits())
        Next
        m_pAdjusted = Nothing
        Redraw()
    End Sub

    Private Sub CmdReject_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Redraw replaces the drawn adjustment with the unadjusted traverse.
        m_pAdjusted = Nothing
        Redraw()
    End Sub

End Class
End Namespace
