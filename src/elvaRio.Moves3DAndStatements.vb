' Turns cutter-location records from an AutoCAD TypedValue argument array into MW motion lines,
' which are collected as strings in _MWCLDataCol. GetCLData reads one record and dispatches on its
' type code, and GetNCCode gathers the NC text lines that go with a record. CL_3DPolyline_to_MW
' walks the points of a 3D polyline and writes one MW_RELMOVE line per point, tagged with a block
' number and the point's NC line. It also expands G83 and BO cycle lines into plunge and retract
' moves, and hands helix layers to the arc writer through Convert_CL3DPoly_to_CLArc. All of these
' share class fields such as _BlkNumber, _MotionMode, _LastPt, _LastEndPt, lastMove and
' _CutCompInProgress. _MotionMode must be set before CutterComp runs, because a rapid move ends
' cutter compensation.
Imports System.Text
Imports System.Configuration
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD
Imports System.Math


Partial Public Class elvaRio

    ''' <summary>
    ''' Pairs NC lines with polyline points from the front of both collections, so the first
    ''' remaining NC line always belongs to the current point. When there are more NC lines than
    ''' points, the extras are written at the first point. When points outnumber NC lines, the later
    ''' points reuse the last NC line in their tag. The collections passed in are changed: points
    ''' and NC lines are removed as they are used.
    ''' </summary>
    Private Sub CL_3DPolyline_to_MW(ByVal CLObj As ZalrelioCLData)
        Dim NCCode As Collection
        Dim xdata As Collection
        Dim CLPoly As CL3DPolyline
        Dim pt As Point3d
        Dim lastProcessedPt As Point3d
        Dim CurPt As CLPoint
        Dim col As Collection
        Dim spt As Point3d
        Dim ept As Point3d
        Dim layer As String

        Dim feedRate As Double
        Dim CLArcObj As New CLArc
        Dim ptsCol As Collection
        Dim firstPtXdata As Collection = Nothing
        Dim sb As New StringBuilder()
        Dim firstPoint As Boolean
        Dim step_down As Double
        Dim isHelix As Boolean = False

        Dim lastNCLine As String = ""
        Dim incRamp As Double
        Dim skipPoint As Boolean

        Try
            'setup motion and feed rate
            NCCode = CLObj.nccode
            CLPoly = CLObj.cldata
            xdata = CLPoly.xdata
            layer = CLPoly.layer

            'Setup feedrate/rapid and motion mode
            
            ptsCol = CLPoly.pts
            ' The start and end points are read before the first point is removed below, so spt
            ' and ept are the true ends of the polyline.
            CurPt = ptsCol(1)
            spt = CurPt.pt
            CurPt = ptsCol(ptsCol.Count)
            ept = CurPt.pt


            ' The layer prefix picks the mode. NC_INDEX layers are rapid moves, with the feed
            ' taken from the straight start-to-end distance. NC_HELIX layers with at least three
            ' points become a single arc. Every other layer is a feed move at _FeedRate.
            If (layer.ToUpper.StartsWith("NC_INDEX")) Then
                _MotionMode = "RAPID"
                feedRate = IndexTime_RampCalc(spt.DistanceTo(ept), _RapidRate)
            ElseIf layer.ToUpper.StartsWith("NC_HELIX") And ptsCol.Count > 2 Then
                _MotionMode = "FEED"
                feedRate = _FeedRate
                CLArcObj = Convert_CL3DPoly_to_CLArc(CLPoly)
                isHelix = True
            Else
                _MotionMode = "FEED"
                feedRate = _FeedRate
            End If

            GetCutBlkData(spt) 'check if a cut block number insert

            _LastPt = spt
            'Check to insert cutter comp commands
            GetSIMData(xdata)
            ' At this point CurPt still holds the last point, from the read above, and CutterComp
            ' sees the full point list. _MotionMode is already set, so an index move stops
            ' compensation here.
            CutterComp(CurPt, ptsCol)

            If _CutCompInProgress And operationRowsInserted Then
                If lastMoveType <> "RAPID" Then
                End If
            End If

            If isHelix Then 'Convert CL3dpoly for helix data to CLArc 
                col = New Collection

                col.Add(CLArcObj)
                ' The helix is written as one arc through the arc writer. The arc writer receives
                ' lastNCLine and lastProcessedPt, so the cut-block check below runs on whatever
                ' lastProcessedPt holds after that call.
                CL_Arc_to_MW(CLArcObj, NCCode, col, lastNCLine, lastProcessedPt)
            Else

                firstPoint = True

                ' Point3d is a structure, so IsNothing is false here and this block always runs.
                ' The first point's simulation data is loaded, and the point is dropped because
                ' its position is already _LastPt.
                If Not IsNothing(_LastPt) Then

                    CurPt = ptsCol(1)
                    firstPtXdata = CurPt.xdata

                    GetSIMData(firstPtXdata)
                    ptsCol.Remove(1)
                End If

                ' For a saw head, the saw axis angles replace the A, B and C values that every
                ' mw_Motion call below writes.
                If _CurrentHead.Name.ToUpper.Contains("SAW") Then
                    _Caxis = _sawCaxis
                    _Aaxis = _sawAaxis
                    _Baxis = _sawBaxis
                End If

                For Each CurPt In ptsCol


                    pt = CurPt.pt
                    firstPtXdata = CurPt.xdata

                    ' _LastPt is not updated inside the loop, so this compares each point with the
                    ' polyline start. Simulation data is reloaded only when the two are more than
                    ' 0.0001 apart.
                    If pt.DistanceTo(_LastPt) > 0.0001 Then
                        'Get simulation information
                        GetSIMData(firstPtXdata)
                    End If

                    'CNC run NC code no depth option
                    If Not IsNothing(NCCode) And Not _DisplayCLOnly AndAlso (firstPoint And NCCode.Count > ptsCol.Count) Then

                        ' This runs only at the first point and only while NC lines outnumber
                        ' points. The extra lines are written at that point, one move each. The
                        ' step_down value alternates 0, incRamp, 0, incRamp (0.0001, or 0.01 when
                        ' metric), because incRamp changes sign after each line. The loop stops
                        ' once each remaining point has exactly one NC line.
                        step_down = 0
                        incRamp = 0.0001

                        If _Metric Then incRamp = 0.01

                        While NCCode.Count > ptsCol.Count
                            ' _Zero is cleared once the block number reaches 10, so from then on
                            ' no padding comes before the number.
                            If _BlkNumber > 9 Then _Zero = ""

                            sb = New StringBuilder(sb.Length)
                            mw_Motion(sb, "MW_RELMOVE", pt.X, pt.Y, pt.Z, _Aaxis, _Baxis, _Caxis, step_down)
                            sb.Append("F" & feedRate & " ")
                            sb.Append("BLK" & _Zero & _BlkNumber)
                            If Not _DisplayCLOnly Then sb.Append(" #" + NCCode(1))


                            _MWCLDataCol.Add(sb.ToString)

                            _BlkNumber += 1
                            NCCode.Remove(1)
                            step_down += incRamp
                            incRamp = -incRamp


                        End While

                        ' lastMove keeps the last written line. CutterComp adds it again when a
                        ' compensation start would otherwise follow a line that is not a move.
                        lastMove = sb.ToString
                        lastMoveType = _MotionMode
                        ' A Nothing NCCode sends the later points to the branch that reuses lastNCLine.
                        If NCCode.Count = 0 Then NCCode = Nothing
                        


                    End If

                    firstPoint = False
                    skipPoint = False

                    ' A point is skipped only when all NC lines are used up, it lies within 0.0001
                    ' of _LastPt, and its xdata exists with a first item other than CLOSED. A
                    ' point with no xdata is never skipped.
                    If IsNothing(NCCode) And Not IsNothing(_LastPt) AndAlso _LastPt.DistanceTo(pt) < 0.0001 Then
                        If Not IsNothing(firstPtXdata) Then
                            If CStr(firstPtXdata.Item(1)).ToUpper <> "CLOSED" Then
                                skipPoint = True
                            End If
                        End If
                    End If

                    If Not skipPoint Then
                        ' For a G83 line, Q and Z are read as the digits after the first Q and the
                        ' first Z, up to the next letter. For example, "G83 Z0.75 Q0.25 R0.1"
                        ' gives Q = 0.25 and Z = 0.75. A line without a Q or Z throws on the
                        ' index, and the outer Catch reports it.
                        If NCCode IsNot Nothing AndAlso NCCode(1) <> "" AndAlso NCCode(1).contains("G83") Then
                            Dim q As String = NCCode(1).split("Q")(1)

                            If q <> "" Then
                                Dim pointer As Integer = 0
                                ' Loop through each character until we find the first non-numeric character
                                For Each c As Char In q
                                    If Char.IsLetter(c) Then
                                        Exit For
                                    End If
                                    pointer += 1
                                Next
                                ' Extract the numeric substring from the beginning of the text
                                Dim s As String = q.Substring(0, pointer)
                                ' Parse the numeric substring as a double value
                                Dim qVal As Double = 0
                                ' If the text does not parse, qVal stays 0.
                                Double.TryParse(s, qVal)

                                pointer = 0
                                Dim dp As String = NCCode(1).split("Z")(1)
                                If dp <> "" Then
                                    For Each c As Char In dp
                                        If Char.IsLetter(c) Then
                                            Exit For
                                        End If
                                        pointer += 1
                                    Next

                                    Dim s1 As String = dp.Substring(0, pointer)
                                    Dim zDepth As Double = 0
                                    Double.TryParse(s1, zDepth)

                                    'MW does not do variable step down
                                    Dim numSteps As Double
                                    ' The peck count is the depth divided by the peck, for example
                                    ' 0.75 / 0.25 = 3. The loop bound is this Double converted to
                                    ' an integer, so i runs 0 to 2.
                                    numSteps = zDepth / qVal
                                    Dim bz As Double = _LastEndPt.Z


                                    ' Trace with a start Z of Z0, Q 0.25 and depth 0.75. The first
                                    ' pass adds an approach at Z0 and sets bz to Z0-0.25. The
                                    ' passes then plunge to Z0-0.25, Z0-0.5 and Z0-0.75, and each
                                    ' plunge is followed by a retract to Z0. Once the remaining
                                    ' depth drops below Q, the last remainder is subtracted
                                    ' instead of Q.
                                    For i As Integer = 0 To numSteps - 1
                                        If i = 0 Then
                                            sb = New StringBuilder(sb.Length)
                                            ' The approach move keeps the current mode and feed.
                                            ' Only the moves after it switch to FEED at _FeedRate.
                                            ' These cycle lines carry no BLK tag, but _BlkNumber
                                            ' still advances for each one.
                                            mw_Motion(sb, "MW_RELMOVE", pt.X, pt.Y, bz, _Aaxis, _Baxis, _Caxis, 0)
                                            sb.Append("F" & feedRate & " ")
                                            _BlkNumber += 1
                                            _MWCLDataCol.Add(sb.ToString)

                                            Me._MotionMode = "FEED"
                                            feedRate = _FeedRate

                                            If zDepth < qVal Then
                                                bz = bz - zDepth
                                            Else
                                                bz = bz - qVal
                                                zDepth = zDepth - qVal
                                            End If

                                        End If

                                        sb = New StringBuilder(sb.Length)
                                        mw_Motion(sb, "MW_RELMOVE", pt.X, pt.Y, bz, _Aaxis, _Baxis, _Caxis, 0)
                                        sb.Append("F" & feedRate & " ")

                                        _BlkNumber += 1
                                        _MWCLDataCol.Add(sb.ToString)

                                        'rapid up
                                        sb = New StringBuilder(sb.Length)
                                        mw_Motion(sb, "MW_RELMOVE", pt.X, pt.Y, _LastEndPt.Z, _Aaxis, _Baxis, _Caxis, 0)
                                        sb.Append("F" & feedRate & " ")

                                        _BlkNumber += 1
                                        _MWCLDataCol.Add(sb.ToString)


                                        If zDepth < qVal Then
                                            bz = bz - zDepth
                                        Else
                                            bz = bz - qVal
                                            zDepth = zDepth - qVal
                                        End If
                                    Next
                                End If
                            End If

                        ElseIf NCCode IsNot Nothing AndAlso NCCode(1) <> "" AndAlso NCCode(1).startswith("BO") Then
                            'In MW need to insert NC segments only, no SIM rows
                            If xDataDepth <> "" Then
                                ' A BO line gives one plunge of xDataDepth below the current end
                                ' Z, followed by a retract, with no BLK tags. When xDataDepth is
                                ' empty, nothing is written. When it does not parse, the plunge
                                ' depth is 0.
                                Dim bz As Double = _LastEndPt.Z

                                sb = New StringBuilder(sb.Length)
                                mw_Motion(sb, "MW_RELMOVE", pt.X, pt.Y, bz, _Aaxis, _Baxis, _Caxis, 0)
                                sb.Append("F" & feedRate & " ")
                                _BlkNumber += 1
                                _MWCLDataCol.Add(sb.ToString)

                                _MotionMode = "FEED"
                                feedRate = _FeedRate

                                Dim cycleDepth As Double = 0

                                Double.TryParse(xDataDepth, cycleDepth)

                                sb = New StringBuilder(sb.Length)
                                mw_Motion(sb, "MW_RELMOVE", pt.X, pt.Y, bz - cycleDepth, _Aaxis, _Baxis, _Caxis, 0)
                                sb.Append("F" & feedRate & " ")
                                _BlkNumber += 1
                                _MWCLDataCol.Add(sb.ToString)

                                'rapid up
                                sb = New StringBuilder(sb.Length)
                                mw_Motion(sb, "MW_RELMOVE", pt.X, pt.Y, _LastEndPt.Z, _Aaxis, _Baxis, _Caxis, 0)
                                sb.Append("F" & feedRate & " ")
                                _BlkNumber += 1
                                _MWCLDataCol.Add(sb.ToString)

                            End If

                        Else
                            'Start new block
                            sb = New StringBuilder(sb.Length)
                            ' This is the ordinary case: one move to the point, with the point's
                            ' own Z and no step-down.
                            mw_Motion(sb, "MW_RELMOVE", pt.X, pt.Y, pt.Z, _Aaxis, _Baxis, _Caxis, 0)
                            sb.Append("F" & feedRate & " ")

                            If Not IsNothing(NCCode) Then
                                If _BlkNumber > 9 Then _Zero = ""

                                sb.Append("BLK" & _Zero & _BlkNumber)
                                If Not _DisplayCLOnly Then sb.Append(" #" + NCCode(1))

                                _MWCLDataCol.Add(sb.ToString)

                                _BlkNumber = _BlkNumber + 1

                                ' lastNCLine keeps the last NC line, so later points without their own
                                ' line repeat it in their tag.
                                lastNCLine = NCCode(1)
                                ' Each point uses up one NC line. Once the last line is used,
                                ' NCCode becomes Nothing, and later points take the else branch.
                                NCCode.Remove(1)
                                If NCCode.Count = 0 Then NCCode = Nothing
                            Else

                                ' With no NC lines left, the move is still numbered and is tagged
                                ' with lastNCLine.
                                If _BlkNumber > 9 Then _Zero = ""

                                sb.Append("BLK" & _Zero & _BlkNumber)
                                If Not _DisplayCLOnly Then sb.Append(" #" & lastNCLine)

                                _MWCLDataCol.Add(sb.ToString)

                                _BlkNumber = _BlkNumber + 1

                            End If

                        End If


                        lastMove = sb.ToString
                        lastMoveType = _MotionMode

                    End If
                    ' These are updated even for skipped points, so _LastEndPt tracks the latest
                    ' point. The G83 and BO cycles use it as their retract height.
                    lastProcessedPt = pt
                    _LastEndPt = pt

                Next
            End If


           

            'Check to insert cut block
            If lastProcessedPt.DistanceTo(_CutBlkStrPt) > (0.009 * _Units) Then
                ' The end of this polyline counts as the start of a cut block when it lies within
                ' 0.009 × _Units of _CutBlkStrPt. For example, with _Units = 1, a gap of 0.01
                ' clears the flag.
                _OnStartOfCutBlk = False
            Else
                _OnStartOfCutBlk = True
            End If

            GetCutBlkData(lastProcessedPt)

            _LastPt = lastProcessedPt

            ' _LastEndPt ends as the polyline's true last point, even when the loop skipped that
            ' point.
            _LastEndPt = ept

        Catch ex As Exception
            ' Any exception stops this polyline part-way. Lines already added to _MWCLDataCol stay
            ' there.
            MsgBox("elvaRio:CL_3DPolyline_to_MW - Error in building mw_3Dpolyline data.", MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Fits one arc through the first point, a middle point and the last point. The sweep comes
    ''' from the AutoCAD bulge relation, where the bulge is the tangent of a quarter of the sweep.
    ''' The arc length is the radius times the sweep, so it carries the bulge's sign. Z variation
    ''' along the helix is not kept in the arc.
    ''' </summary>
    Private Function Convert_CL3DPoly_to_CLArc(ByVal CL3DPoly As CL3DPolyline) As CLArc
        Dim NewArc As New CLArc
        Dim ptCol As Collection = CL3DPoly.pts
        Dim sPt As Point3d = CType(ptCol(1), CLPoint).pt
        Dim ptMid As Point3d
        Dim ePt As Point3d = CType(ptCol(ptCol.Count), CLPoint).pt
        ' The middle index is the point count divided by two, raised to at least 2. With 3 points
        ' the middle point is point 2, and with 7 points it is point 3.
        Dim mid As Integer = ptCol.Count \ 2

        If mid < 2 Then
            mid = mid + 1
        ElseIf mid = ptCol.Count Then
            mid = mid - 1
        End If

        ptMid = CType(ptCol(mid), CLPoint).pt

        Dim bulge As Double = Bulge3pts(sPt, ptMid, ePt)
        Dim cen As Point3d = CenterPt(sPt, bulge, ePt)
        ' The radius is measured from the computed center to the end point.
        Dim rad As Double = cen.DistanceTo(ePt)
        Dim sweep As Double = Math.Atan(bulge) * 4
        Dim len As Double = rad * sweep

        NewArc.strpt = sPt
        NewArc.endpt = ePt
        NewArc.cenpt = cen
        NewArc.radius = rad
        NewArc.bulge = bulge
        NewArc.sweep = sweep
        NewArc.len = len
        NewArc.xdata = Nothing

        Return NewArc
    End Function

    ''' <summary>
    ''' Writes cutter compensation start and stop lines into _MWCLDataCol, using _CutCompInProgress
    ''' so that each start or stop is written once until its state changes.
    ''' </summary>
    Private Function CutterComp(Optional ByVal clPnt As CLPoint = Nothing,
    Optional ByRef pts As Collection = Nothing)
        Dim ccstr As New StringBuilder
        Dim x As Double

        ' A start needs a tool number, compensation switched on and not already running, and a
        ' side of RIGHT or LEFT.
        If Not IsNothing(_CurrentTool.Number) And _
           _CutCompOn = True And _CutCompInProgress = False And _
           (_CutComp.ToUpper = "RIGHT" Or _CutComp.ToUpper = "LEFT") Then

            ' The D value is half the tool diameter, written with _Decs decimals and no digit
            ' grouping. For example, a diameter of 0.5 gives D0.25 when _Decs is 2.
            x = _CurrentTool.Diameter / 2

            ccstr.Append("MW_CC_START MW_CC_CONTROL EDGES:ROUND TYPE:GLOBAL FILTER:ON ")
            ' _LastCutCompOutput records only the common start prefix, not the side, so the stop
            ' branches see that the last output was not a stop.
            _LastCutCompOutput = ccstr.ToString

            'The follow should only occur once unless the block has ended (i.e. CutterComp = 0)
            Select Case _CutComp.ToUpper
            Case "RIGHT"
                ccstr.Append("MW_CC_RIGHT ")
                ccstr.Append("D" & FormatNumber(x, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False))
                _CutCompInProgress = True
            Case "LEFT"
                ccstr.Append("MW_CC_LEFT ")
                ccstr.Append("D" & FormatNumber(x, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False))
                _CutCompInProgress = True
            End Select
            ' If the last collected line is not a linear or arc move, the previous move is written
            ' again, so the compensation start always follows a move line.
            If Not _MWCLDataCol(_MWCLDataCol.Count).ToString.StartsWith("MW_RELMOVE") And
                Not _MWCLDataCol(_MWCLDataCol.Count).ToString.StartsWith("MW_RELARCMOVE") Then _MWCLDataCol.Add(lastMove)
            _MWCLDataCol.Add(ccstr.ToString)
        ElseIf _CutCompInProgress = True And _CutComp.ToUpper = ("OFF") Then
            If Not _LastCutCompOutput.StartsWith("MW_CC_STOP") Then
                'Only print once
                ccstr.Append("MW_CC_STOP")
                _CutCompInProgress = False
                _CutComp = ""
                _MWCLDataCol.Add(ccstr.ToString)
                _LastCutCompOutput = ccstr.ToString
            End If
        ElseIf _CutCompInProgress = True And _MotionMode = "RAPID" Then
            If Not _LastCutCompOutput.StartsWith("MW_CC_STOP") Then
                'Only print once
                ccstr.Append("MW_CC_STOP")
                _CutCompInProgress = False
                _CutComp = ""
                _MWCLDataCol.Add(ccstr.ToString)
                _LastCutCompOutput = ccstr.ToString
            End If
        ElseIf clPnt IsNot Nothing AndAlso pts IsNot Nothing AndAlso
            ((_CutCompInProgress = True And _MotionMode = "FEED") And (pts.Count > 1 AndAlso Not pts(1).pt.Z = clPnt.pt.Z AndAlso Not pts(1).pt.Z > clPnt.pt.Z)) Then

        End If
    End Function

    ''' <summary>
    ''' Returns an effective feed for a rapid move of length len. It takes the move time over a
    ''' ramp-up and ramp-down at _MachineAccelerationRate and rounds the result to a whole number.
    ''' Moves shorter than 0.001 return the rapid rate unchanged.
    ''' </summary>
    Private Function IndexTime_RampCalc _
    (ByVal len As Double, ByVal rapidrate As Double) As Double
        If len < 0.001 Then
            IndexTime_RampCalc = rapidrate
        Else
            Dim IndexTime As Double
            Dim Ramp As Double
            Dim acc As Double = _MachineAccelerationRate
            Dim EndingVel As Double
            Dim vel As Double

            ' Worked example with rapidrate 600 and acceleration 10: vel = (600 / 60) / 10 = 1 and
            ' Ramp = 0.5 × 10 × 1 × 1 = 5.
            vel = (rapidrate / 60) / acc
            Ramp = 0.5 * acc * vel * vel

            ' Continuing the example with len 20, which is more than 2 × Ramp: the time is 2/60 +
            ' 10/600 = 0.05, so the result is 20 / 0.05 = 400.
            If len > Ramp * 2 Then
                IndexTime = (vel / 60) * 2 + _
                            (len - (Ramp * 2)) / _
                            rapidrate
            ElseIf len > Ramp And _
                   Math.Abs(len - Ramp) > Ramp / 10 Then
                ' With len 8, which is more than Ramp and more than 10% past it: EndingVel = (3 /
                ' 5) × 600 = 360, and the result equals EndingVel. Lengths between Ramp and 1.1 ×
                ' Ramp fall through to the short-line branch.
                EndingVel = _
                ((len - Ramp) / Ramp) * rapidrate
                IndexTime = len / EndingVel
            Else  'Short Line
                ' With len 4: EndingVel = (2 / 5) × 600 = 240, which is again the result.
                EndingVel = ((len / 2) / Ramp) * rapidrate
                IndexTime = len / EndingVel
            End If

            rapidrate = len / IndexTime
            rapidrate = Math.Round(rapidrate, 0)
            IndexTime_RampCalc = rapidrate
        End If
    End Function

    ''' <summary>
    ''' The result holds each text item in order, and inx ends one past list-end. A missing list-end
    ''' runs GetValue past the array and throws, with nothing here to catch it. If inx is not at a
    ''' list-begin, the collection is empty and inx is unchanged.
    ''' </summary>
    Private Function GetNCCode(ByRef NetArgs As Array, ByRef inx As Integer) As Collection
        Dim NCType As Short
        Dim NCCol As New Collection
        Dim NCLine As String
        Dim TV As TypedValue
        TV = NetArgs.GetValue(inx)
        NCType = TV.TypeCode

        If NCType = LispDataType.ListBegin Then
            'start of NC Code
            While NCType <> LispDataType.ListEnd 'end of NC code
                ' The index moves before each read, so the list-begin item itself is never
                ' collected. Items that are not text are passed over.
                inx = inx + 1
                TV = NetArgs.GetValue(inx)
                NCType = TV.TypeCode

                If NCType = LispDataType.Text Then
                    'NC code Starts Here
                    NCLine = TV.Value
                    NCLine = ReplaceSpecialChars(NCLine)
                    NCCol.Add(NCLine)
                End If
            End While
            ' This steps past the list-end item.
            inx = inx + 1
        End If
        Return NCCol
    End Function

    Private Function ReplaceSpecialChars(ByVal str As String) As String

        ' Each caret code listed is swapped for the character paired with it on that line. Strings
        ' without a caret come back unchanged.
        If str.Contains("^") Then
            str = str.Replace("^034", " ")
            str = str.Replace("^091", "[")
            str = str.Replace("^093", "]")
            str = str.Replace("^037", "%")
            str = str.Replace("^061", "=")
            str = str.Replace("^059", ";")
            str = str.Replace("^040", "(")
            str = str.Replace("^041", ")")
            str = str.Replace("^044", ",")
        End If

        Return str
    End Function

    ''' <summary>
    ''' Reads one record that starts at inx. The record's type code is returned through code, and
    ''' inx moves past the record. If the item at inx is not a list-begin, or the type item is not
    ''' Int16, or an exception occurs, the function returns Nothing without assigning a result.
    ''' </summary>
    Private Function GetCLData _
    (ByRef NetArgs As Array, ByRef inx As Integer, ByRef code As Integer) As Object
        Dim labelstr As String = Nothing
        Dim TV As TypedValue

        Try

            TV = NetArgs.GetValue(inx)
            If TV.TypeCode = LispDataType.ListBegin Then 'Start of Recbyte
                ' The label text is expected three items past the list-begin, and the type code is
                ' expected right after it.
                inx = inx + 3
                TV = NetArgs.GetValue(inx)
                If TV.TypeCode = LispDataType.Text Then
                    labelstr = TV.Value
                End If

                inx = inx + 1 'Obj Type
                TV = NetArgs.GetValue(inx)
                If TV.TypeCode = LispDataType.Int16 Then
                    code = TV.Value 'load Layer Code to many objs share same layer
                    Select Case code
                        Case 3 'Point
                            GetCLData = CL_Point_to_CL(NetArgs, inx)
                        Case 4 'Text
                            GetCLData = CL_Text_to_CL(NetArgs, inx)
                        Case 5 '2d Polyline
                            ' Only 2D polylines receive the label read above.
                            GetCLData = CL_2DPolyline_to_CL _
                            (NetArgs, inx, labelstr)
                        Case 6 '3d Polyline
                            GetCLData = CL_3DPolyline_to_CL(NetArgs, inx)
                        Case Else
                            GetCLData = Nothing
                            MsgBox("elvaRio:GetCLData - Error unknown type.", vbCritical)
                    End Select
                End If
                ' This steps over the item that follows the converted object, once the converter
                ' has moved inx through its own data.
                inx = inx + 1
            End If

        Catch ex As Exception
            MsgBox("elvaRio:GetCLData - Error in decoding CL data.", vbCritical)
        End Try
    End Function

End Class
