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
    Private m_pMxDoc As IMxDocument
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
    Dim m_pSegment As ISegment
    Dim m_TanCourseLeft As Double
    Dim m_bIsCurveOk As Boolean
    Dim m_bIsOpenClosed As Boolean
    Dim m_lAngPrec As Integer
    Dim m_lLinPrec As Integer
    Dim m_pStartLine As IPolyline
    Dim m_bIsFormOpen As Boolean
    Private tt As ToolTip

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()

        MyBase.New()

        ' The flag is set before InitializeComponent, so handlers raised during setup already see
        ' the form as open.
        m_bIsFormOpen = True

        tt = New ToolTip

        'This call is required by the Win Form Designer.
        InitializeComponent()

        ' The controls' events are wired here and not with Handles clauses. Removing a line
        ' silently disconnects that control.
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

''' <summary>
''' These setters only store the reference. Callers must set them before any code on the form uses
''' the document, display or start point.
''' </summary>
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
''' Only the course rows are removed. The start point, current point and m_pSegment are not changed.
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
''' Writes the header lines, the start point, and one line per course to sOutFName. Returns False
''' when a course method cannot be read or when any error occurs.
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
        lAngPrec = SettingsAccessor.Settings.cogoAngPrec
        Dim sCur1 As String, sCur2 As String, sAtt As String, sMtod As String, sCen As String, sCur As String
        Dim fi As New System.IO.FileInfo(sOutFName)
        ' File.CreateText overwrites any existing file. An abort later in the loop therefore
        ' leaves a file holding only the lines written so far.
        Using sw As System.IO.StreamWriter = System.IO.File.CreateText(sOutFName)

            dX = LabXStart.Text
            dY = LabYStart.Text

            pSegColl = New ESRI.ArcGIS.Geometry.Path
            ' The header lines use the direction type and units of row 0 only. Each later row is
            ' still parsed with its own type and units. An empty grid fails here, and the function
            ' returns False.
            sTmp = PFlexGrid.Rows(0).Cells(2).Value.ToString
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
            Select Case sFDUnits
                Case ResourceStrings.GetString(21306)
                    sLine = ResourceStrings.GetString(67019)
                Case ResourceStrings.GetString(21321)
                    sLine = ResourceStrings.GetString(67028)
                Case ResourceStrings.GetString(21352)
                    sLine = ResourceStrings.GetString(67039)
                ' Units 21399 and 21416 write the same header line.
                Case ResourceStrings.GetString(21399)
                    sLine = ResourceStrings.GetString(67052)
                Case ResourceStrings.GetString(21416)
                    sLine = ResourceStrings.GetString(67052)
            End Select
            sw.WriteLine(sLine)
            sLine = ResourceStrings.GetString(67061) & dX & ResourceStrings.GetString(10594) & dY
            sw.WriteLine(sLine)
            For j = 0 To PFlexGrid.RowCount - 1
                sDir = PFlexGrid.Rows(j).Cells(1).Value.ToString
                sTmp = PFlexGrid.Rows(j).Cells(2).Value.ToString
                sDirType = Split(sTmp, ResourceStrings.GetString(20923))(0)
                sFDUnits = Split(sTmp, ResourceStrings.GetString(20923))(1)
                sCen = GetCourseMethod(sDir)
                ' An empty method ends the export with False, and lines already written stay in
                ' the file.
                If Len(Trim(sCen)) = 0 Then
                    exportTraverse = False
                    Exit Function
                End If
                sCur = Split(sDir, ResourceStrings.GetString(20923))(0)
                Select Case sCur
                    Case ResourceStrings.GetString(5673)
                        sCur1 = Split(sDir, ResourceStrings.GetString(20923))(2)
                        sCur2 = Split(sDir, ResourceStrings.GetString(20923))(4)
                        Select Case sCen
                            Case ResourceStrings.GetString(67068)
                                ' The field separator is removed from the direction text, so the
                                ' direction stays a single field in the output line.
                                sLine = ResourceStrings.GetString(67075) & Replace(sCur1, ResourceStrings.GetString(10594), "") & ResourceStrings.GetString(10594) & sCur2
                                dCSTAZ1 = GeometryHelper.DirectionToAzimuth(sCur1, sDirType, sFDUnits)
                                pSeg = GeometryHelper.CreateLineDirDist(dX, dY, dCSTAZ1, CDbl(sCur2))
                            Case ResourceStrings.GetString(67082)
                                If Not pSeg Is Nothing Then
                                    sLine = ResourceStrings.GetString(67089) & sCur1 & ResourceStrings.GetString(10594) & sCur2
                                    pSeg = GeometryHelper.CreateLineAngleDist(pSeg, CDbl(sCur1), CDbl(sCur2))
                                End If
                            Case ResourceStrings.GetString(67096)
                                ' Delta-XY and to-point courses are written as direction-distance
                                ' lines. The direction and length come from the built segment, so
                                ' the file does not keep the original entry method. Their angles
                                ' use the precision from settings, not TxtAPrec.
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
                        sw.WriteLine(sLine)

                    Case ResourceStrings.GetString(21094)
                        sCur1 = Split(sDir, ResourceStrings.GetString(20923))(2)
                        sCur2 = Split(sDir, ResourceStrings.GetString(20923))(4)
                        sAtt = Split(sDir, ResourceStrings.GetString(20923))(6)
                        sMtod = Split(sDir, ResourceStrings.GetString(20923))(7)
                        If sMtod = ResourceStrings.GetString(21474) Then
                            sSide = ResourceStrings.GetString(67114)
                            b2d = True
                        Else
                            sSide = ResourceStrings.GetString(67117)
                            b2d = False
                        End If
                        sDis = ResourceStrings.GetString(67120)
                        dCSTAZ1 = GeometryHelper.DirectionToAzimuth(sAtt, sDirType, sFDUnits)
                        Select Case sCen
                            Case ResourceStrings.GetString(67123)
                                sACur = ResourceStrings.GetString(67120)
                                sLCur = ResourceStrings.GetString(67138)
                                ' The two values go to the builder in the order field 4, then
                                ' field 2, which is the reverse of their order in the course text.
                                ' This holds for every curve and tangent-curve call, so keep both
                                ' calls in step if the text layout changes.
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
                        ' sACur and sLCur name the quantities held in fields 2 and 4, and the
                        ' method decides which names are used. An importer has to read them back
                        ' in the same pairing.
                        sLine = ResourceStrings.GetString(67191) & sACur & ResourceStrings.GetString(10594) & sCur1 & ResourceStrings.GetString(10594) & sLCur & ResourceStrings.GetString(10594) & sCur2 & ResourceStrings.GetString(10594) & sDis & ResourceStrings.GetString(10594) & Replace(sAtt, ResourceStrings.GetString(10594), "") & ResourceStrings.GetString(10594) & sSide
                        sw.WriteLine(sLine)

                    Case ResourceStrings.GetString(67198)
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
                        ' A tangent curve with no previous segment writes no line. It also leaves
                        ' the current point unchanged.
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
                            sLine = ResourceStrings.GetString(67287) & sACur & ResourceStrings.GetString(10594) & sCur1 & ResourceStrings.GetString(10594) & sLCur & ResourceStrings.GetString(10594) & sCur2 & ResourceStrings.GetString(10594) & sSide
                            sw.WriteLine(sLine)
                        End If
                End Select

                ' Export rebuilds every segment only to track the running end point, because later
                ' courses start there. It also leaves m_pSegment set to the last segment built.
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
''' Returns True and the normalised direction in sStanDir. On failure it returns False and sets
''' sStanDir to an empty string.
''' </summary>
Public Function standardizeDir(ByVal sDir As String, ByVal sDirType As String, _
        ByVal sDirUnit As String, ByVal lAngPrec As Integer, ByRef sStanDir As String) As Boolean

    ' A result of exactly 99999999.0 from DirectionToAzimuth counts as an unreadable direction.
    Dim dAngleAz As Double = GeometryHelper.DirectionToAzimuth(sDir, sDirType, sDirUnit)

    If dAngleAz <> 99999999.0 Then
        ' The direction is converted to an azimuth and back. This rewrites it in the standard form
        ' for the given type, units and angular precision.
        sStanDir = GeometryHelper.AzimuthToDirection(dAngleAz, sDirType, sDirUnit, lAngPrec)
        Return True
    Else
        sStanDir = ""
        Return False
    End If

End Function

''' <summary>
''' Rebuilds the whole traverse from the grid rows in order, draws it, and enables CmdFinish only
''' for a usable result. Returns a polygon when closing applies, otherwise a polyline, or Nothing.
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

    ' Any runtime error here shows its description and returns Nothing. This includes a missing
    ' editor or layer, text that is not numeric, or a course string with too few fields.
    On Error GoTo ErrHandler
    pEditor = EditorAccess.GetEditor()
    pEditLayers = pEditor
    pCurLayer = pEditLayers.CurrentLayer
    pDS = pCurLayer
    Dim pSR As ISpatialReference = pDS.SpatialReference
    ' The start coordinates are read from the labels on MapSession.MapHandler, not from this
    ' form's own LabXStart and LabYStart.
    dX = MapSession.MapHandler.LabXStart.Text
    dY = MapSession.MapHandler.LabYStart.Text

    pSegColl = New ESRI.ArcGIS.Geometry.Path
    iMax = PFlexGrid.RowCount - 1
    Dim pFC As IFeatureClass
    Dim pFeatLayer As IFeatureLayer
    Dim sDir As String, sDirType As String, sFDUnits As String, sTmp As String
    Dim sCur1 As String, sCur2 As String, sAtt As String, sMtod As String, sCen As String, sCur As String
    For i = 0 To iMax
        sDir = PFlexGrid.Rows(i).Cells(1).Value.ToString
        sTmp = PFlexGrid.Rows(i).Cells(2).Value.ToString
        sDirType = Split(sTmp, ResourceStrings.GetString(20923))(0)
        sFDUnits = Split(sTmp, ResourceStrings.GetString(20923))(1)
        sCen = GetCourseMethod(sDir)
        ' A course whose method cannot be worked out stops the whole build. No path is drawn for
        ' the courses before it.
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
                    ' Angle-distance courses and tangent curves are measured from the previous
                    ' segment. With no earlier segment they are skipped here and add nothing to
                    ' the path.
                    Case ResourceStrings.GetString(67082)
                        If Not pSeg Is Nothing Then
                            pSeg = GeometryHelper.CreateLineAngleDist(pSeg, CDbl(sCur1), CDbl(sCur2))
                        End If
                    Case ResourceStrings.GetString(67096)
                        pSeg = GeometryHelper.CreateLineDeltaXY(dX, dY, CDbl(sCur1), CDbl(sCur2))
                    ' Each course starts where the previous built segment ended. When a builder
                    ' returns Nothing, the course is left out of the path and the next course
                    ' starts from the same point.
                    Case ResourceStrings.GetString(67107)
                        pSeg = GeometryHelper.CreateLineToPoint(dX, dY, CDbl(sCur1), CDbl(sCur2))
                End Select

            Case ResourceStrings.GetString(21094)
                sCur1 = Split(sDir, ResourceStrings.GetString(20923))(2)
                sCur2 = Split(sDir, ResourceStrings.GetString(20923))(4)
                ' A curve course keeps its tangent direction in field 6 and its side in field 7. A
                ' tangent curve keeps its side in field 5, because it takes its direction from the
                ' previous segment.
                sAtt = Split(sDir, ResourceStrings.GetString(20923))(6)
                sMtod = Split(sDir, ResourceStrings.GetString(20923))(7)
                ' b2d is True only when the side text equals resource 21474 exactly. Any other
                ' value means the other side.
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

        If Not pSeg Is Nothing Then
            dX = pSeg.ToPoint.X
            dY = pSeg.ToPoint.Y
            pSegColl.AddSegment(pSeg)
            m_pSegment = pSeg
            ' CInt fails on a precision box that is empty or not numeric. The error goes to
            ' ErrHandler, and the function returns Nothing.
            LabXCur.Text = FormatNumber(dX, CInt(TxtLPrec.Text))
            LabYCur.Text = FormatNumber(dY, CInt(TxtLPrec.Text))
        End If

    Next 'end for, i

    ' This block decides bIsPoly, and only bIsPoly is used after it. ret is always set again
    ' further down from the built geometry. Closing is honoured only while editing, only when
    ' field 4537 is found, and only when the current layer's feature class has type 9138.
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

    pPath = TraverseBuilder.CreatePath(pSegColl, bIsPoly And bClose)

    ' A closed polygon is returned only if its area is above zero. An open path is returned only
    ' if its length is above zero. In every other case the function returns Nothing, and CmdFinish
    ' stays disabled.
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
    ' The path takes the spatial reference of the current edit layer before it is drawn. The drawn
    ' geometry therefore matches the layer the feature will go into.
    pPath.SpatialReference = pSR

    ' The sketch is drawn even when ret is False, so the user still sees a traverse that is
    ' degenerate or cannot be closed.
    MapGraphics.ETS_DrawPl(pPath, ResourceStrings.GetString(66893), True, ResourceStrings.GetString(26067), 1, 0)
    ' m_TanCourseLeft holds the total length of the whole path, not the length of the last course.
    m_TanCourseLeft = pPath.Length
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
''' Appends a row. Column 0 holds its zero-based index, column 1 the course text split by the field
''' separator, and column 2 the direction type and units joined by the same separator. The row order
''' is the traverse order.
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

End Class
End Namespace
