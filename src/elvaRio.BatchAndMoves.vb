' Turns cutter-location objects (text, 2D polylines made of line and arc segments, and points)
' into motion command lines collected in _MWCLDataCol, writes a batch file that starts the machine
' simulator on the part, stock and CL files, and packages the surface-cut settings. CL_Start_to_MW
' must run before any per-object method, because it resets the shared state and writes the units
' header. The per-object methods all read and update the same cursor state: _LastPt, _LastEndPt,
' _LastStrPt, lastMove, _BlkNumber, _Zero, _MotionMode and the A/B/C axis values. Each NC line
' attached to an object is used up as moves are written and appears after a "#" on a move line, so
' that simulated blocks point back to their source.
Imports Autodesk.AutoCAD.Geometry
Imports System.IO
Imports System.Text

Partial Public Class elvaRio


    ''' <summary>
    ''' Copies the current workpiece flag, file location, file name and metric flag into a new
    ''' SurfCutDataStruc, read at the moment of the call, so it must be called again after any of
    ''' these fields change.
    ''' </summary>
    Private Sub Create_SurfCut_Data()
        Dim surfData As New SurfCutDataStruc
        surfData.WorkPieceDefined = _WorkPieceDefined
        surfData.FileLoc = _FileLoc
        surfData.FileName = _FileName
        surfData.metric = _Metric
        SurfCutData = surfData
    End Sub

    Private Sub Create_MW_BAT()

        ' _FileLoc is joined straight onto _FileName below with no separator, so it must already
        ' end with one. Forward slashes become backslashes because cmd paths are written with
        ' them.
        _FileLoc = _FileLoc.Replace("/", "\")
        ' Without a defined workpiece, a leftover "_wp.stl" is deleted so that the batch's own "if
        ' not exist" test below is true at run time.
        If Not (_WorkPieceDefined) Then
            If File.Exists(_FileLoc & _FileName & "_wp.stl") Then File.Delete(_FileLoc & _FileName & "_wp.stl")
        End If
        ' Creates the batch file beside the CL and STL files, replacing any earlier one.
        Dim batcmds As New StreamWriter(_FileLoc & _FileName & ".bat")
        batcmds.WriteLine("@ECHO OFF")
        batcmds.WriteLine("")

        ' Decided when the batch runs, not now: if no part STL is present, the machine's
        ' werkstueck.stl in its xml folder is deleted.
        batcmds.WriteLine("if not exist "".\" & _FileName & "_wp.stl"" (")
        batcmds.WriteLine("if exist ""C:\Users\Public\Documents\BraviNor.Com\CutSim\mwsimfiles\xml\" & _Machine & "\werkstueck.stl"" (")
        batcmds.WriteLine("del ""C:\Users\Public\Documents\BraviNor.Com\CutSim\mwsimfiles\xml\" & _Machine & "\werkstueck.stl""")
        batcmds.WriteLine("))")
        batcmds.WriteLine("")
        ' Every simulator path below is built from CONF, so changing this root moves them all.
        batcmds.WriteLine("set CONF=C:\Users\Public\Documents\BraviNor.Com\CutSim")
        batcmds.WriteLine("")
        batcmds.WriteLine("set MACHDIR= -mwsimwrkdir %CONF%\mwsimfiles\")
        batcmds.WriteLine("set INIMACH= -initial_machine """ & _Machine & """")


        ' The part, stock and CL paths are relative (.\), so the batch must be run from _FileLoc,
        ' where these files sit beside it. Names are quoted, so a space or & stays in the name.
        batcmds.WriteLine("set PARTSTL=-stl "".\" & _FileName & "_wp.stl""")
        batcmds.WriteLine("set STOCK=-stock  "".\" & _FileName & ".stl""")
        batcmds.WriteLine("set SIMFILE=-mwsim  "".\" & _FileName & ".cl""")
        batcmds.WriteLine("set PARTOFFSET=-part_offset 0.0")
        batcmds.WriteLine("set PARTTOL=-part_tol 0.0010")
        batcmds.WriteLine("set BTW_COLL=-between_moves_coll_check  1")
        batcmds.WriteLine("set BTW_COLL_RAPID=-between_moves_coll_check_for_rapid_moves  1")
        batcmds.WriteLine("set VERIFIER=-verifier  %CONF%\Release\mwVerifier.dll")
        batcmds.WriteLine("set VERIFIERGUI=-verifiergui  %CONF%\Release\mwVerifierGui.dll")
        batcmds.WriteLine("set MACH_LIMITS=-machine_limits  no_limits")
        batcmds.WriteLine("set WNDSTYLE=-wndstyle  0")
        batcmds.WriteLine("set CIM_RES=-resource %CONF%\Release\cimmachinesim_res.dll")
        batcmds.WriteLine("set 5AX_RES=-five_axis_resource_file %CONF%\Release\mwExceptions_res.dll")
        batcmds.WriteLine("set SIM_CORE_RES=-simulator_core_resource_file   %CONF%\Release\mwMachSim_res.dll")
        batcmds.WriteLine("set VERIFIER_RES=-verifiergui_resource_file  %CONF%\Release\mwVerifierGUI_res.dll")
        batcmds.WriteLine("set MACH_REPLACEMENT=-machine_replacement_option 0")
        batcmds.WriteLine("")
        ' Restores the selected machine's files from original_files over mwsimfiles before each
        ' run.
        batcmds.WriteLine("copy ""%CONF%\mwsimfiles\original_files\" & _Machine & "\*.*"" %CONF%\mwsimfiles\*.*")
        batcmds.WriteLine("")
        batcmds.WriteLine("%CONF%\Release\CimMachineSimExe.exe %MACHDIR% %INIMACH%  %PARTSTL%  %STOCK% %SIMFILE%  %PARTTOL%   %PARTOFFSET% %BTW_COLL%   %VERIFIER%  %VERIFIERGUI% %VERIFIER_RES%  ")
        ' Close flushes the buffered lines to disk; the batch is incomplete until this point.
        batcmds.Close()
        batcmds.Dispose()
    End Sub

#Region "MW Specific Utilities"
    ''' <summary>
    ''' Resets all per-run conversion state and starts _MWCLDataCol with the units header, so it
    ''' must run before any CL_*_to_MW call.
    ''' </summary>
    Private Sub CL_Start_to_MW()
        _MWCLDataCol = New Collection
        _CurrentTool = New MWTool
        _LastTool = New MWTool()
        _MotionMode = "RAPID"
        _FeedRate = 500
        ' Rapid moves are timed from the index feed rate, not from _FeedRate.
        _RapidRate = _IndexFeedRate
        _OperationNumber = 1
        _BlkNumber = 1
        _Aaxis = 0.0
        _Baxis = 0.0
        _Caxis = 0.0
        _LastPt = New Autodesk.AutoCAD.Geometry.Point3d
        _CutComp = ""
        _CutCompOn = False
        _CutCompInProgress = False
        ' _Zero pads block numbers to two digits: blocks 1 to 9 give BLK01 to BLK09. The other
        ' methods clear it once _BlkNumber passes 9 (BLK10, BLK11, …), and only this method sets
        ' it back.
        _Zero = "0"
        _Stock = New Stock

        _CutBlksStart = True
        _NextCutBlkAvailable = False

        ' The origin goes back to zero only when no stock is defined; a stock keeps its own
        ' origin.
        If Not (_StockDefined) Then
            _ORIGIN = New Autodesk.AutoCAD.Geometry.Point3d(0.0, 0.0, 0.0)
        End If


        ' The units flag is the first entry of the collection, followed by a blank line.
        If _Metric Then
            _MWCLDataCol.Add("MW_UNITS_METRIC 1")
        Else
            _MWCLDataCol.Add("MW_UNITS_METRIC 0")
        End If
        _MWCLDataCol.Add("")
        ' Both unit systems write 8 decimals; only the tolerance differs (0.01 metric, 0.001
        ' inch).
        If _Metric Then
            _Decs = 8
            _DecsStr = "F8"
            _Tol = 0.01
        Else
            _Decs = 8
            _DecsStr = "F8"
            _Tol = 0.001
        End If
        _DrillDiameters = New Collection()
        _InPlanView = False
    End Sub
    ''' <summary>
    ''' Writes one move to the text's insertion point for each attached NC line, with F0 and the NC
    ''' line as its comment. It may first close cutter compensation, and it then sets _LastPt to the
    ''' text point even when no NC lines were written.
    ''' </summary>
    Private Sub CL_Text_to_MW(ByVal CLObj As ZalrelioCLData)
        Dim cmnt As String
        Dim pt As Autodesk.AutoCAD.Geometry.Point3d
        Dim ncCol, xdataCol As Collection
        Dim movestr As New StringBuilder()
        Dim lcldata As CLText
        Dim ymov, ymovstp As Double

        Try
            ncCol = CLObj.nccode
            lcldata = CLObj.cldata
            pt = lcldata.pt
            cmnt = lcldata.text
            xdataCol = lcldata.xdata
            If IsNothing(xdataCol) Then xdataCol = New Collection
            ' The text is added to the xdata so that GetSIMData reads it together with the other
            ' data. When the object has its own xdata collection, that collection itself grows by
            ' this entry.
            xdataCol.Add(cmnt)
            GetSIMData(xdataCol)

            ' The stop is written only when compensation was set to OFF while marked on and not in
            ' progress, and only if the last compensation output was non-empty and not already a
            ' stop, so no duplicate MW_CC_STOP appears.
            If _CutComp.ToUpper = "OFF" And _CutCompOn = True And _CutCompInProgress = False Then
                If _LastCutCompOutput.StartsWith("MW_CC_STOP") = False And _LastCutCompOutput <> "" Then
                    movestr = New StringBuilder(movestr.Length)
                    movestr.Append("MW_CC_STOP")
                    _CutCompInProgress = False
                    _CutComp = ""
                    _MWCLDataCol.Add(movestr.ToString)
                    _LastCutCompOutput = movestr.ToString
                End If
            End If
            If Not (IsNothing(ncCol)) And _DisplayCLOnly = False Then
                ' ymov alternates 0, 0.0001, 0, 0.0001, … (0, 0.01, … when metric), because the
                ' step is added and then negated each pass; it is passed to mw_Motion as its last
                ' argument.
                ymov = 0.0
                ymovstp = 0.0001
                If _Metric Then ymovstp = 0.01
                For Each ncstr As String In ncCol
                    If _BlkNumber > 9 Then
                        _Zero = ""
                    End If
                    movestr = New StringBuilder(movestr.Length)
                    mw_Motion(movestr, "MW_RELMOVE", pt.X, pt.Y, pt.Z, _Aaxis, _Baxis, _Caxis, ymov)
                    movestr.Append("F0 ")
                    movestr.Append("BLK" & _Zero & _BlkNumber)
                    ' The original NC line follows the move after a "#".
                    If (_DisplayCLOnly = False) Then movestr.Append(" #" & ncstr)
                    _MWCLDataCol.Add(movestr.ToString)
                    _BlkNumber += 1
                    ymov += ymovstp
                    ymovstp = -ymovstp
                    lastMove = movestr.ToString
                    lastMoveType = _MotionMode
                Next
            End If
            _LastPt = pt
        Catch ex As Exception
            MsgBox("elvaRio:CL_Text_to_MW - Error in building mw_Text data.", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one move per polyline segment at a feed or rapid rate chosen by layer. The object's
    ''' NC lines are shared out: extras beyond one per segment go at the first segment, and the rest
    ''' go one per segment until they run out. Arc segments are passed to CL_Arc_to_MW, which shares
    ''' the NC collection and last comment by reference.
    ''' </summary>
    Private Sub CL_2DPolyline_to_MW(ByVal CLObj As ZalrelioCLData)

        Dim xdataCol, ncCol, segments, ccstr As Collection
        Dim strpt, endpt, lastendpt As Autodesk.AutoCAD.Geometry.Point3d
        Dim cseg As Object
        Dim lcldata As CL2DPolyline
        Dim ss As Object
        Dim lineSeg As elvaRio.CLLine
        Dim arcSeg As elvaRio.CLArc
        Dim layer, lstnc As String
        Dim FeedRate, ymov, ymovstp As Double
        Dim laststrptsame As Boolean
        Dim movestr As New StringBuilder()
        lstnc = ""
        Try
            ncCol = CLObj.nccode
            lcldata = CLObj.cldata
            xdataCol = lcldata.xdata
            segments = lcldata.segments
            layer = lcldata.layer
            ' Any layer whose name starts with NC_INDEX (any case) makes the whole polyline a
            ' rapid; every other layer makes it a feed.
            If layer.ToUpper.StartsWith("NC_INDEX") Then
                _MotionMode = "RAPID"
            Else
                _MotionMode = "FEED"
            End If
            cseg = segments.Item(1)
            If cseg.GetType.Name.ToUpper = "CLLINE" Then
                lineSeg = cseg
                strpt = lineSeg.strpt

                ' With a saw head, a feed polyline starting with a line takes the saw A/B/C
                ' angles. Rapids take them per segment in the loop below.
                If _MotionMode = "FEED" And _CurrentHead.Name.ToUpper.Contains("SAW") Then
                    _Caxis = _sawCaxis
                    _Aaxis = _sawAaxis
                    _Baxis = _sawBaxis
                End If
            Else
                arcSeg = cseg
                strpt = arcSeg.strpt

            End If
            ' _LastPt is set to the polyline start before the loop and is not moved until after
            ' it, so the skip tests in the loop and in CL_Arc_to_MW compare against this start
            ' point.
            GetCutBlkData(strpt)
            _LastPt = strpt
            GetSIMData(xdataCol)
            CutterComp(Nothing, Nothing)
            Dim firstSegment As Boolean = True
            For Each ss In segments
                If ss.GetType.Name.ToUpper = "CLLINE" Then
                    lineSeg = ss
                    ccstr = lineSeg.xdata
                    GetSIMData(ccstr)

                    If _MotionMode = "RAPID" Then
                        ' A rapid's rate comes from the segment length through IndexTime_RampCalc;
                        ' a feed uses _FeedRate unchanged.
                        FeedRate = IndexTime_RampCalc(lineSeg.len, _RapidRate)
                    Else
                        FeedRate = _FeedRate
                    End If
                    If _MotionMode = "RAPID" And _CurrentHead.Name.ToUpper.Contains("SAW") Then
                        _Caxis = _sawCaxis
                        _Aaxis = _sawAaxis
                        _Baxis = _sawBaxis
                    End If
                    endpt = lineSeg.endpt
                    If Not (IsNothing(ncCol)) And _DisplayCLOnly = False Then
                        If firstSegment = True And ncCol.Count > segments.Count Then
                            ymov = 0.0
                            ymovstp = 0.0001
                            If _Metric Then ymovstp = 0.01
                            Do While ncCol.Count > segments.Count
                                movestr = New StringBuilder(movestr.Length)
                                mw_Motion(movestr, "MW_RELMOVE", endpt.X, endpt.Y, endpt.Z, _Aaxis, _Baxis, _Caxis, ymov)

                                movestr.Append("F" & FeedRate & " ")
                                If _BlkNumber > 9 Then
                                    _Zero = ""
                                End If
                                movestr.Append("BLK" & _Zero & _BlkNumber)
                                If (_DisplayCLOnly = False) Then movestr.Append(" #" + ncCol.Item(1))
                                _MWCLDataCol.Add(movestr.ToString)
                                _BlkNumber += 1
                                ncCol.Remove(1)
                                ymov += ymovstp
                                ymovstp = -ymovstp
                                lastMove = movestr.ToString
                                lastMoveType = _MotionMode
                            Loop
                            ' Setting the local to Nothing is how later steps detect that NC lines
                            ' are used up.
                            If ncCol.Count = 0 Then ncCol = Nothing
                        End If
                    End If

                    firstSegment = False
                    laststrptsame = False
                    ' A line segment is dropped only once the NC lines are used up and its end
                    ' lies within 0.0001 of both the polyline start and the last written end
                    ' point.
                    If IsNothing(ncCol) And Not (IsNothing(_LastPt)) Then
                        If _LastPt.DistanceTo(endpt) < 0.0001 Then
                            If Not (IsNothing(lastendpt)) Then
                                If lastendpt.DistanceTo(endpt) < 0.0001 Then
                                    laststrptsame = True
                                End If
                            Else
                                laststrptsame = True
                            End If
                        End If
                    End If

                    If laststrptsame = False Then
                        movestr = New StringBuilder(movestr.Length)
                        mw_Motion(movestr, "MW_RELMOVE", endpt.X, endpt.Y, endpt.Z, _Aaxis, _Baxis, _Caxis, 0.0)
                        movestr.Append("F" & FeedRate & " ")
                        If Not (IsNothing(ncCol)) Then

                            If _BlkNumber > 9 Then
                                _Zero = ""
                            End If
                            movestr.Append("BLK" & _Zero & _BlkNumber)
                            If (_DisplayCLOnly = False) Then movestr.Append(" #" + ncCol.Item(1))
                            _MWCLDataCol.Add(movestr.ToString)
                            _BlkNumber += 1
                            ' Remembered so that later moves, after the NC lines run out, repeat
                            ' the last NC line as their comment. CL_Arc_to_MW updates it through
                            ' ByRef.
                            lstnc = ncCol.Item(1)
                            ncCol.Remove(1)
                            If ncCol.Count = 0 Then ncCol = Nothing
                        Else
                            If _BlkNumber > 9 Then
                                _Zero = ""
                            End If
                            movestr.Append("BLK" & _Zero & _BlkNumber)
                            If (_DisplayCLOnly = False) Then movestr.Append(" #" & lstnc)
                            _MWCLDataCol.Add(movestr.ToString)
                            _BlkNumber += 1
                        End If
                        lastMove = movestr.ToString
                        lastMoveType = _MotionMode
                        lastendpt = endpt
                        _LastEndPt = endpt
                    End If
                Else
                    If ss.GetType.Name.ToUpper = "CLARC" Then
                        arcSeg = ss
                        ' ncCol, lstnc and lastendpt are passed ByRef, so the arc's consumption of
                        ' NC lines and its end point carry on to the next segment.
                        CL_Arc_to_MW(arcSeg, ncCol, segments, lstnc, lastendpt)
                    End If
                End If
            Next
            ' The cut block data and _LastPt take the last written end point, so the next object
            ' continues from where this polyline ended.
            GetCutBlkData(lastendpt)
            _LastPt = lastendpt
        Catch ex As Exception
            MsgBox("elvaRio:CL_2DPolyline_to_MW - Error in building mw_2Dpolyline data.", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one arc segment as a relative arc move with signed radius, direction and feed. It
    ''' uses nccode, lastnccodestr and lastsegpt by reference from CL_2DPolyline_to_MW and updates
    ''' _LastEndPt and _LastStrPt. Arcs with a tiny radius, zero length or a repeated position are
    ''' dropped.
    ''' </summary>
    Private Sub CL_Arc_to_MW(ByVal CLA As elvaRio.CLArc, ByRef nccode As Collection, ByVal segments As Collection, ByRef lastnccodestr As String, ByRef lastsegpt As Autodesk.AutoCAD.Geometry.Point3d)
        Dim xdataCol As Collection
        Dim endpt, cc As Autodesk.AutoCAD.Geometry.Point3d
        Dim sdir As String
        Dim FeedRate As Double
        Dim endptsame, skipArc As Boolean
        xdataCol = Nothing
        Dim movestr As New StringBuilder("")
        xdataCol = CLA.xdata
        GetSIMData(xdataCol)
        If _MotionMode = "RAPID" Then
            FeedRate = IndexTime_RampCalc(CLA.len, _RapidRate)
        Else
            FeedRate = _FeedRate
        End If
        endpt = CLA.endpt
        skipArc = False
        ' A radius under 0.0009 × _Units is treated as no arc at all.
        If CLA.radius < 0.0009 * _Units Then skipArc = True
        If skipArc = False And Not (IsNothing(nccode)) And _DisplayCLOnly = False Then
            ' As for a first line segment, NC lines beyond one per segment go with an arc that
            ' starts at the polyline's start point.
            endptsame = CLA.strpt.DistanceTo(_LastPt) < 0.0001
            If endptsame = True And nccode.Count > segments.Count Then

                movestr = New StringBuilder(movestr.Length)
                mw_Motion(movestr, "MW_RELARCMOVE", endpt.X, endpt.Y, endpt.Z, _Aaxis, _Baxis, _Caxis, 0.0)
                ' If the same motion prefix was already written, or the end point repeats the last
                ' arc's end within 0.00001, the method returns at once and skips the normal arc
                ' output below as well.
                If lastMove.StartsWith(movestr.ToString) = True Or (Not (_LastStrPt = New Autodesk.AutoCAD.Geometry.Point3d) AndAlso endpt.DistanceTo(_LastEndPt) < 0.00001) Then
                    Exit Sub
                End If

                ' Below 0.015 × _Units the arc is written as a straight relative move, with no R
                ' or CW.
                If CLA.radius < 0.015 * _Units Then
                    movestr = movestr.Replace("MW_RELARCMOVE", "MW_RELMOVE")
                Else

                    sdir = ""
                    ' Sweeps of 180.001° or more get a negative R, and the 0.001 margin keeps an
                    ' exact half circle positive.
                    If Math.Abs(CLA.sweep * (180 / Math.PI)) >= 180.001 Then sdir = "-"
                    ' Example: radius 2.5 with "F8" gives "R2.50000000 ". A sweep of 3π/2 (270°)
                    ' gives "R-2.50000000 ".
                    movestr.Append("R" & sdir & CLA.radius.ToString(_DecsStr) & " ")
                    If CLA.bulge < 0 Then movestr.Append("CW ")
                End If
                movestr.Append("F" & FeedRate.ToString & " ")
                Do While nccode.Count > segments.Count
                    If _BlkNumber > 9 Then
                        _Zero = ""
                    End If
                    movestr.Append("BLK" & _Zero & _BlkNumber)
                    If (_DisplayCLOnly = False) Then movestr.Append(" #" + nccode.Item(1))
                    _MWCLDataCol.Add(movestr.ToString)
                    _BlkNumber += 1
                    nccode.Remove(1)
                Loop
                lastMove = movestr.ToString
                lastMoveType = _MotionMode
                If nccode.Count = 0 Then nccode = Nothing
            End If
        End If
        endptsame = False
        skipArc = False
        ' Once the NC lines are used up and the arc ends back at the polyline start, it is kept
        ' only when a polyline whose first and last segments are both arcs is closed within 0.001
        ' × _Units.
        If IsNothing(nccode) And Not (IsNothing(_LastPt)) Then
            If _LastPt.DistanceTo(endpt) < 0.0001 Then
                Dim seg1, seg2 As CLArc
                Dim atyp, btyp As String
                atyp = segments.Item(1).GetType.Name.ToUpper
                btyp = segments.Item(segments.Count).GetType.Name.ToUpper
                If atyp = "CLARC" And btyp = "CLARC" Then
                    seg1 = segments.Item(1)
                    seg2 = segments.Item(segments.Count)
                    If Not (seg1.strpt.DistanceTo(seg2.endpt) < 0.001 * _Units) Then
                        skipArc = True
                    End If
                Else
                    ' The last segment may be a line or an arc; both have an end point.
                    If CLA.strpt.DistanceTo(CLA.endpt) > 0.001 * _Units And CLA.endpt.DistanceTo(segments.Item(segments.Count).endpt) < 0.001 * _Units Then
                    Else
                        skipArc = True
                    End If
                End If
            End If
        End If
        cc = CLA.strpt
        ' Start and end within 0.001 of each other, or a radius below 0.0009 × _Units, also drop
        ' the arc.
        If cc.DistanceTo(endpt) < 0.001 Or CLA.radius < 0.0009 * _Units Then skipArc = True
        If skipArc = False Then
            movestr = New StringBuilder(movestr.Length)
            mw_Motion(movestr, "MW_RELARCMOVE", endpt.X, endpt.Y, endpt.Z, _Aaxis, _Baxis, _Caxis, 0.0)
            If lastMove.StartsWith(movestr.ToString) = True Or (Not (_LastStrPt = New Autodesk.AutoCAD.Geometry.Point3d) AndAlso endpt.DistanceTo(_LastEndPt) < 0.00001) Then
                Exit Sub
            Else
                If CLA.radius < 0.015 * _Units Then
                    movestr = movestr.Replace("MW_RELARCMOVE", "MW_RELMOVE")
                Else
                    sdir = ""
                    If Math.Abs(CLA.sweep * (180 / Math.PI)) >= 180.001 Then sdir = "-"
                    movestr.Append("R" & sdir & CLA.radius.ToString(_DecsStr) & " ")
                    If CLA.bulge < 0 Then movestr.Append("CW ")
                End If
            End If
            movestr.Append("F" & FeedRate.ToString & " ")
            ' If the last collected line is not a move (for example, a compensation stop),
            ' lastMove is written again so that the arc line comes directly after a move line.
            If Not (_MWCLDataCol.Item(_MWCLDataCol.Count).startsWith("MW_RELMOVE")) And Not (_MWCLDataCol.Item(_MWCLDataCol.Count).startsWith("MW_RELARCMOVE")) Then
                _MWCLDataCol.Add(lastMove)
            End If
            If Not (IsNothing(nccode)) Then

                If _BlkNumber > 9 Then
                    _Zero = ""
                End If
                movestr.Append("BLK" & _Zero & _BlkNumber)
                If (_DisplayCLOnly = False) Then movestr.Append(" #" + nccode.Item(1))
                _MWCLDataCol.Add(movestr.ToString)
                _BlkNumber += 1
                lastnccodestr = nccode.Item(1)
                nccode.Remove(1)
                If nccode.Count = 0 Then nccode = Nothing
            Else
                If _BlkNumber > 9 Then
                    _Zero = ""
                End If
                movestr.Append("BLK" & _Zero & _BlkNumber)
                If (_DisplayCLOnly = False) Then movestr.Append(" #" & lastnccodestr)
                _MWCLDataCol.Add(movestr.ToString)
                _BlkNumber += 1
            End If
            lastMove = movestr.ToString
            lastMoveType = _MotionMode
            ' lastsegpt goes back to the caller's lastendpt, and _LastEndPt and _LastStrPt feed
            ' the repeat check at the next arc.
            lastsegpt = endpt
            _LastEndPt = endpt
            _LastStrPt = cc
        End If


    End Sub

    ''' <summary>
    ''' Writes a move to a single point. Surplus NC lines become extra moves at the same point, and
    ''' the move is skipped when it would repeat _LastPt after the NC lines are used up.
    ''' </summary>
    Private Sub CL_Point_to_MW(ByVal CLObj As ZalrelioCLData)
        Dim pt As Autodesk.AutoCAD.Geometry.Point3d
        Dim ncCol, xdataCol As Collection
        Dim lcldata As CLPoint
        Dim movestr As New StringBuilder()
        Dim FeedRate, ymov, ymovstp As Double
        Dim ptsame As Boolean
        Dim lstnc As String = ""
        Try
            ncCol = CLObj.nccode
            lcldata = DirectCast(CLObj.cldata, CLPoint)
            pt = lcldata.pt
            xdataCol = lcldata.xdata
            If lcldata.layer.ToUpper.StartsWith("NC_INDEX") Then
                _MotionMode = "RAPID"
                ' A point has no length, so the rapid rate is IndexTime_RampCalc with a length of
                ' 0.0.
                FeedRate = IndexTime_RampCalc(0.0, _RapidRate)
            Else
                _MotionMode = "FEED"
                FeedRate = _FeedRate
            End If
            GetCutBlkData(pt)
            GetSIMData(xdataCol)
            CutterComp(Nothing, Nothing)
            If Not (IsNothing(ncCol)) And _DisplayCLOnly = False Then
                ' Example: 3 NC lines give 2 moves at the point here (ymov 0 and then 0.0001, or
                ' 0.01 when metric), and the third line goes with the main move below.
                If ncCol.Count > 1 Then
                    ymov = 0.0
                    ymovstp = 0.0001
                    If _Metric Then ymovstp = 0.01
                    Do While ncCol.Count > 1
                        If _BlkNumber > 9 Then
                            _Zero = ""
                        End If
                        movestr = New StringBuilder(movestr.Length)
                        mw_Motion(movestr, "MW_RELMOVE", pt.X, pt.Y, pt.Z, _Aaxis, _Baxis, _Caxis, ymov)
                        movestr.Append("F" & FeedRate & " ")
                        movestr.Append("BLK" & _Zero & _BlkNumber)
                        If (_DisplayCLOnly = False) Then movestr.Append(" #" + ncCol.Item(1))
                        _MWCLDataCol.Add(movestr.ToString)
                        _BlkNumber += 1
                        ncCol.Remove(1)
                        ymov += ymovstp
                        ymovstp = -ymovstp
                    Loop
                    lastMove = movestr.ToString
                    lastMoveType = _MotionMode
                    If ncCol.Count = 0 Then ncCol = Nothing
                End If
            End If
            ptsame = False
            ' Only once the NC lines are used up does a point within 0.0001 of _LastPt produce no
            ' output.
            If IsNothing(ncCol) And Not (IsNothing(_LastPt)) Then
                If _LastPt.DistanceTo(pt) < 0.0001 Then
                    ptsame = True
                End If
            End If
            If ptsame = False Then
                movestr = New StringBuilder(movestr.Length)
                mw_Motion(movestr, "MW_RELMOVE", pt.X, pt.Y, pt.Z, _Aaxis, _Baxis, _Caxis, 0.0)
                movestr.Append("F" & FeedRate & " ")
                If Not (IsNothing(ncCol)) Then
                    If _BlkNumber > 9 Then
                        _Zero = ""
                    End If
                    movestr.Append("BLK" & _Zero & _BlkNumber)
                    If (_DisplayCLOnly = False) Then movestr.Append(" #" + ncCol.Item(1))
                    _MWCLDataCol.Add(movestr.ToString)
                    _BlkNumber += 1
                    lstnc = ncCol.Item(1)
                    ncCol.Remove(1)
                    If ncCol.Count = 0 Then ncCol = Nothing
                Else
                    If _BlkNumber > 9 Then
                        _Zero = ""
                    End If
                    movestr.Append("BLK" & _Zero & _BlkNumber)
                    If (_DisplayCLOnly = False) Then movestr.Append(" #" & lstnc)
                    _MWCLDataCol.Add(movestr.ToString)
                    _BlkNumber += 1
                End If
                lastMove = movestr.ToString
                lastMoveType = _MotionMode
            End If
            ' _LastPt advances even when the move was skipped, so the next object measures from
            ' this point.
            _LastPt = pt
        Catch ex As Exception
            MsgBox("elvaRio:CL_Point_to_MW - Error in building mw_Point data.", MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
