' GetSIMData reads the record strings attached to one toolpath entity and copies what they carry
' into fields of the partial class: stock size and origin, feed, cutter compensation, rotary axis
' angles, and the tool's number, name, slave drills and gang. It then compares that tool with the
' one recorded on an earlier call and sets the change flags. It ends by calling DefineStock.
' BuildParametricTool turns _CurrentTool and _CurrentHead into holder, arbor and cutter definition
' lines appended to _MWCLDataCol. Neither method returns anything; both read and write shared
' class fields, so their results depend on what earlier calls left there.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Net.Security
Imports System.Security.Policy
Imports System.Windows.Controls
Imports Autodesk.AutoCAD.BoundaryRepresentation
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Partial Public Class elvaRio

    'XDATA 

    Private Sub GetSIMData(xdata As Collection)
        ' Records are read in collection order, so a later record overrides an earlier one for the
        ' same field. toolNumber and toolDescription are locals, so only records in this call can
        ' identify a tool. The stock branches reassign n, so tests later in the same pass see the
        ' trimmed value.
        Dim toolDescription As String = ""
        Dim toolNumber As String = ""

        If IsNothing(xdata) = False Then

            For Each n As String In xdata
                ' COMMENT records are handled only here, and Continue For keeps their text from
                ' matching any later test. On a machine whose name contains MAESTRO, "COMMENT,T5)"
                ' reduces to "T5", which becomes the tool number only if it is a key of
                ' toolDictionary.
                If n.ToUpper.Contains("COMMENT") Then
                    If _Machine.ToUpper.Contains("MAESTRO") Then
                        Dim commentTool As String = n.Replace("COMMENT,", "")
                        commentTool = commentTool.Replace(")", "")
                        If toolDictionary.ContainsKey(commentTool) Then
                            toolNumber = commentTool
                        End If
                    End If
                    Continue For
                End If

                ' Stock records are parsed only while _StockDefined is False. Substring(5) drops
                ' the five-character prefix, so "XDIM/48" gives "48", and an empty remainder
                ' becomes "0". Only the plain ZDIM form is made positive: "ZDIM/-0.75" stores
                ' 0.75.
                If _StockDefined = False Then
                    'Determine X,Y and Z width of stock and Origin of Stock
                    If n.ToUpper.StartsWith("XDIM") Then
                        n = n.Substring(5)
                        If n = "" Then n = "0"
                        _XDIM = n
                    ElseIf n.ToUpper.StartsWith("MXDIM/") Then
                        n = n.Substring(7)
                        If n = "" Then n = "0"
                        _XDIM = n
                    End If

                    If n.ToUpper.StartsWith("YDIM") Then
                        n = n.Substring(5)
                        If n = "" Then n = "0"
                        _YDIM = n
                    ElseIf n.ToUpper.StartsWith("MYDIM/") Then
                        n = n.Substring(7)
                        If n = "" Then n = "0"
                        _YDIM = n
                    End If

                    If n.ToUpper.StartsWith("ZDIM") Then
                        n = n.Substring(5)
                        If n = "" Then n = "0"
                        _ZDIM = Math.Abs(CDbl(n))
                    ElseIf n.ToUpper.StartsWith("MZDIM/") Then
                        n = n.Substring(7)
                        If n = "" Then n = "0"
                        _ZDIM = n
                    End If

                    ' Substring(7) drops "ORIGIN/" and the rest is split on commas, so
                    ' "ORIGIN/0,0,-0.75" gives the point (0, 0, -0.75). Fewer than three values
                    ' throws IndexOutOfRangeException.
                    If n.ToUpper.Contains("ORIGIN") Then
                        n = n.Substring(7)
                        Dim arrCoordinates() As String = n.Split(",")
                        _ORIGIN = New Point3d(arrCoordinates(0), arrCoordinates(1), arrCoordinates(2))
                    End If
                End If
                ' FEDRAT and CUTCOM keep the second slash-separated field. Only the value OFF
                ' clears _CutCompInProgress; any other value is just stored in _CutComp.
                If (n.ToUpper.Contains("FEDRAT")) Then
                    Dim arrCoordinates() As String = n.Split("/")
                    _FeedRate = arrCoordinates(1)
                End If
                If n.ToUpper.Contains("CUTCOM") Then
                    Dim arrCoordinates() As String = n.Split("/")
                    _CutComp = arrCoordinates(1)
                    If _CutComp.ToUpper = "OFF" Then
                        _CutCompInProgress = False
                    End If
                End If
                ' "DRILLUPOFF" is excluded by exact match and a "TOOL_IJK" vector line by its
                ' prefix. A new tool line clears slaveData so that TSLAVE entries belong only to
                ' the latest tool.
                If (n.ToUpper.StartsWith("MAINTOOL") Or n.ToUpper.StartsWith("TOOL") Or n.ToUpper.StartsWith("DRILL") Or n.ToUpper.StartsWith("HDRILL")) And Not n = "DRILLUPOFF" And Not n.ToUpper.StartsWith("TOOL_IJK") Then
                    ' HDRILL is removed before DRILL, so "HDRILL/3" yields "3" and not "H3", and
                    ' "DRILL/7" yields "7".
                    slaveData = Nothing
                    toolNumber = n.Replace("MAINTOOL", "")
                    toolNumber = toolNumber.Replace("TOOL/", "")
                    toolNumber = toolNumber.Replace("TOOL", "")
                    toolNumber = toolNumber.Replace("HDRILL/", "")
                    toolNumber = toolNumber.Replace("HDRILL", "")
                    toolNumber = toolNumber.Replace("DRILL/", "")
                    toolNumber = toolNumber.Replace("DRILL", "")
                End If

                ' Both separators are stripped, so "TNAME/ROUTER" and "TNAME,ROUTER" both give
                ' "ROUTER".
                If (n.ToUpper.StartsWith("TNAME")) Then
                    toolDescription = n.Replace("TNAME/", "")
                    toolDescription = toolDescription.Replace("TNAME,", "")
                    toolDescription = toolDescription.Replace("TNAME", "")
                End If
                ' The list is created on first use, so Nothing means no TSLAVE record has arrived
                ' since the last tool record. The remainders are kept in arrival order, and that
                ' order is what the later SequenceEqual compares.
                If (n.ToUpper.StartsWith("TSLAVE")) Then
                    If slaveData Is Nothing Then
                        slaveData = New List(Of String)
                    End If
                    slaveData.Add(n.Replace("TSLAVE", ""))
                End If
                ' The GANG and DEPTH remainders are stored unparsed.
                If (n.ToUpper.StartsWith("GANG/")) Then
                    binaryDrills = n.Replace("GANG/", "")
                End If
                If (n.ToUpper.StartsWith("DEPTH/")) Then
                    xDataDepth = n.Replace("DEPTH/", "")
                End If

                ' A space in the value stands for the decimal point, so "12 5" becomes "12.5". In
                ' a four-axis cut with a tip angle, B becomes half the tip angle, so a 90° tip
                ' gives 45. When Axis5On is False, the branch further down also assigns _Aaxis
                ' from the same record, whatever those conditions are.
                If n.ToUpper.Contains("A_AXIS") Then
                    Dim arrCoordinates() As String = n.Split("/")
                    Dim aVal As String = arrCoordinates(1)
                    aVal = aVal.Replace(" ", ".")
                    If _FourAxisCut And _CurrentTool.TipAngle > 0 Then
                        _Aaxis = aVal
                        _Baxis = _CurrentTool.TipAngle / 2
                    End If
                End If
                If Axis5On Then
                    ' In nutated mode, the fourth-axis value goes straight to C and the fifth-axis
                    ' value to A.
                    If NutatedAngles Then
                        If n.ToUpper.Contains("4TH_AXIS") Then
                            Dim arrCoordinates() As String = n.Split("/")

                            Dim aVal As String = arrCoordinates(1)
                            aVal = aVal.Replace(" ", ".")
                            _Caxis = aVal
                        End If
                        If n.ToUpper.Contains("5TH_AXIS") Then
                            Dim arrCoordinates() As String = n.Split("/")
                            Dim aVal As String = arrCoordinates(1)
                            aVal = aVal.Replace(" ", ".")
                            _Aaxis = aVal
                        End If
                    Else
                        ' The record holds i;j;k separated by semicolons, and the direction is
                        ' turned into C and A angles in degrees.
                        If n.ToUpper.Contains("TOOL_IJK") Then
                            n = n.Replace("TOOL_IJK/", "")
                            Dim arrCoordinates() As String = n.Split(";")
                            Dim iVal As String = arrCoordinates(0)
                            Dim jval As String = arrCoordinates(1)
                            Dim kVal As String = arrCoordinates(2)
                            Dim v As New Vector3d(CDbl(iVal), CDbl(jval), CDbl(kVal))
                            For Each MachineAxis As MachineAxis In _CurrentHead.Axis
                                If MachineAxis.ID = "A" Then

                                ElseIf MachineAxis.ID = "B" Then

                                ElseIf MachineAxis.ID = "C" Then

                                End If

                            Next

                            ' ZVector is the +X unit vector. C is the angle from +X to the
                            ' vector's XY projection, measured around +Z. A is the angle from the
                            ' vector to that projection. Both are rounded to two decimals without
                            ' digit grouping.
                            Dim ZVector As New Vector3d(1, 0, 0)
                            ' Only an exact 0, 0, 1 direction skips the projection, and it leaves
                            ' C and A at 0 without the −90 shift below.
                            If iVal = 0 And jval = 0 And kVal = 1 Then
                                _Caxis = 0
                                _Aaxis = 0
                            Else
                                Dim vv As New Vector3d(v.X, v.Y, 0)
                                _Caxis = FormatNumber((180 / Math.PI) * (ZVector.GetAngleTo(vv, New Vector3d(0, 0, 1))), 2, TriState.False, TriState.False, TriState.False)

                                _Aaxis = FormatNumber((180 / Math.PI) * (v.GetAngleTo(vv, New Vector3d(0, 0, 1))), 2, TriState.False, TriState.False, TriState.False)
                                If _Caxis = 360 Then
                                    _Caxis = 0
                                End If
                                If _Aaxis = 360 Then
                                    _Aaxis = 0
                                End If
                                ' The shift follows the 360-to-0 fold. Tracing (0,1,0): the
                                ' projection equals the vector, so C goes 90 → 0 and A goes 0 →
                                ' −90, and B copies −90.
                                _Caxis -= 90
                                _Aaxis -= 90
                                _Baxis = _Aaxis

                            End If
                        End If
                        ' Outside nutated mode, unlocked fourth and fifth axis values go to the
                        ' saw fields rather than to C or A.
                        If n.ToUpper.Contains("4TH_AXIS") And Not n.ToUpper.Contains("LOCK") Then
                            Dim arrCoordinates() As String = n.Split("/")
                            Dim aVal As String = arrCoordinates(1)
                            aVal = aVal.Replace(" ", ".")
                            _sawCaxis = aVal
                        End If
                        If n.ToUpper.Contains("5TH_AXIS") And Not n.ToUpper.Contains("LOCK") Then
                            Dim arrCoordinates() As String = n.Split("/")
                            Dim aVal As String = arrCoordinates(1)
                            aVal = aVal.Replace(" ", ".")
                            _sawBaxis = aVal
                        End If

                    End If

                Else
                    ' Without five-axis mode, each axis record sets its own angle directly, with
                    ' the same space-to-point rule.
                    If n.ToUpper.Contains("A_AXIS") Then
                        Dim arrCoordinates() As String = n.Split("/")
                        Dim aVal As String = arrCoordinates(1)
                        aVal = aVal.Replace(" ", ".")
                        _Aaxis = aVal
                    End If
                    If n.ToUpper.Contains("B_AXIS") Then
                        Dim arrCoordinates() As String = n.Split("/")
                        Dim aVal As String = arrCoordinates(1)
                        aVal = aVal.Replace(" ", ".")
                        _Baxis = aVal
                    End If
                    If n.ToUpper.Contains("C_AXIS") Then
                        Dim arrCoordinates() As String = n.Split("/")
                        Dim aVal As String = arrCoordinates(1)
                        aVal = aVal.Replace(" ", ".")
                        _Caxis = aVal
                    End If
                End If


            Next
        End If
        ' In automation, the nest corner and material fields replace any parsed stock. The origin
        ' Z is then set to minus the thickness, so a thickness of 0.75 gives origin Z −0.75.
        If _InAutomation Then
            _ORIGIN = New Point3d(_CornerOfNest_X, _CornerOfNest_Y, _CornerOfNest_Z)
            _XDIM = Math.Abs(CDbl(_MaterialXdim))
            _YDIM = Math.Abs(CDbl(_MaterialYdim))
            _ZDIM = Math.Abs(CDbl(_MaterialThk))

            _ORIGIN = New Point3d(_ORIGIN.X, _ORIGIN.Y, -Math.Abs(_ZDIM))
        Else
            ' Outside automation, an undefined stock keeps its parsed X and Y but its origin Z is
            ' reset to 0.
            If _StockDefined = False Then
                _ORIGIN = New Point3d(_ORIGIN.X, _ORIGIN.Y, 0)
            End If
        End If

        ' ToolComp 0 or 2 turns compensation off and 1 turns it on. Any other value leaves
        ' _CutCompOn as it was.
        If _CurrentTool.ToolComp = 2 Or _CurrentTool.ToolComp = 0 Then
            _CutCompOn = False
        ElseIf _CurrentTool.ToolComp = 1 Then
            _CutCompOn = True
        End If


        ' The tool comparison runs only when a COMMENT or tool record supplied toolNumber in this
        ' call.
        If Not toolNumber Is "" Then
            ' The first tool seen is looked up by number, then by description, and recorded
            ' without flagging a change.
            If _PrevToolXData.Item1 = "" Then
                Dim t As Tuple(Of MWTool, List(Of List(Of String)))
                If toolDictionary.TryGetValue(toolNumber, t) Then
                    _PrevToolXData = Tuple.Create(t.Item1.Number, t.Item1.Description)
                ElseIf toolDictionary.TryGetValue(toolDescription, t) Then
                    _PrevToolXData = Tuple.Create(t.Item1.Number, t.Item1.Description)
                End If
                _ToolChangeRequired = False
            Else
                ' Without a description, only the number decides. The comparison ignores case, so
                ' "t5" against "T5" is no change. If neither lookup finds the tool, the flag is
                ' still set but _PrevToolXData keeps the old tool.
                If toolDescription = "" Then

                    If String.Compare(_PrevToolXData.Item1, toolNumber, True) <> 0 Then
                        _ToolChangeRequired = True
                        Dim t As Tuple(Of MWTool, List(Of List(Of String)))
                        If toolDictionary.TryGetValue(toolNumber, t) Then
                            _PrevToolXData = Tuple.Create(t.Item1.Number, t.Item1.Description)
                        ElseIf toolDictionary.TryGetValue(toolDescription, t) Then
                            _PrevToolXData = Tuple.Create(t.Item1.Number, t.Item1.Description)
                        End If
                    End If

                Else
                    ' With a description, a match on either the number or the description counts
                    ' as the same tool.
                    If String.Compare(_PrevToolXData.Item1, toolNumber, True) = 0 Then
                    ElseIf String.Compare(_PrevToolXData.Item2, toolDescription, True) = 0 Then
                    Else
                        _ToolChangeRequired = True
                        Dim t As Tuple(Of MWTool, List(Of List(Of String)))
                        If toolDictionary.TryGetValue(toolNumber, t) Then
                            _PrevToolXData = Tuple.Create(t.Item1.Number, t.Item1.Description)
                        ElseIf toolDictionary.TryGetValue(toolDescription, t) Then
                            _PrevToolXData = Tuple.Create(t.Item1.Number, t.Item1.Description)
                        End If
                    End If
                End If
                ' The slave and gang checks run only once a previous tool is on record. When both
                ' lists are non-empty, order matters: {"1","2"} against {"2","1"} flags a change.
                ' When only one side has entries, a change is flagged and the aggregate list is
                ' replaced.
                If slaveData IsNot Nothing Then
                    If slaveData.Count > 0 And (_CurrentTool.ToolAggregateToolNumbers IsNot Nothing AndAlso _CurrentTool.ToolAggregateToolNumbers.Count > 0) Then
                        If Not slaveData.SequenceEqual(_CurrentTool.ToolAggregateToolNumbers) Then
                            _SlaveDrillChangeRequired = True
                            _ToolChangeRequired = True
                            _CurrentTool.ToolAggregateToolNumbers = slaveData
                        End If
                    ElseIf slaveData.Count > 0 Or (_CurrentTool.ToolAggregateToolNumbers IsNot Nothing AndAlso _CurrentTool.ToolAggregateToolNumbers.Count > 0) Then
                        _SlaveDrillChangeRequired = True
                        _ToolChangeRequired = True
                        _CurrentTool.ToolAggregateToolNumbers = slaveData
                    End If
                Else
                    ' With no TSLAVE records, a gang string that differs from the last one stored
                    ' flags a change. It is then stored, so the same gang on a later call flags
                    ' nothing.
                    If Not binaryDrills Is "" Then
                        If Not binaryDrills = _PrevBinaryDrills Then
                            _PrevBinaryDrills = binaryDrills
                            _BinaryDrillChangeRequired = True
                            _ToolChangeRequired = True
                        End If
                    End If

                End If
            End If
        End If

        ' DefineStock is called only after the stock size and origin fields have been settled
        ' above.
        DefineStock()

    End Sub

    Private Sub BuildParametricTool()
        ' The output lines are appended to _MWCLDataCol in a fixed order: holder, arbor, cutter,
        ' chordal tolerance and length compensation. The section lengths for a saw or taper mill
        ' are derived so that they add up to the tool length.
        Dim ToolDiameter As Double
        Dim ToolTipAngle As Double
        Dim ToolLength As Double
        Dim ToolFluteLength As Double
        Dim ToolArborLength As Double
        Dim ToolHolderLength As Double
        Dim ToolShoulderLength As Double
        Dim ToolCornerRadius As Double
        Dim ToolHolderDiameter As Double
        Dim ToolArborDiameter As Double
        Dim ToolTaperAngle As Double
        Dim arrMill As String

        ' The default section sizes are scaled by _Units, so with _Units 1 they are 0.5, 0.25 and
        ' 0.125.
        ToolHolderLength = 0.5 * _Units
        ToolArborLength = 0.25 * _Units
        ToolShoulderLength = 0.125 * _Units

        ' Only taper mills read a taper angle; for every other type it stays 0.
        Select Case _CurrentTool.ToolType
            Case MillType.Taper_Mill
                ToolTaperAngle = _CurrentTool.TaperAngle
        End Select
        ToolDiameter = _CurrentTool.Diameter
        ToolLength = _CurrentTool.Length
        ' A length below 0.875 × _Units becomes 4 × _Units (4 in or 101.6 mm).
        If ToolLength < (ToolHolderLength + ToolArborLength + ToolShoulderLength) Then
            ToolLength = 4 * _Units
        End If

        ' On a saw head, the holder, flute and shoulder take fixed sizes and the arbor takes the
        ' rest of the length. With length 4 and _Units 1 the arbor is 4 − 0.5 − 0 − 0.125 = 3.375,
        ' so the sections add up to 4.
        If _CurrentHead.Name.ToUpper.Contains("SAW") Then
            ToolHolderDiameter = 0.5 * _Units
            ToolArborDiameter = 0.25 * _Units
            ToolDiameter = _CurrentTool.Diameter
            ToolFluteLength = 0.125 * _Units
            ToolShoulderLength = 0
            ToolArborLength = ToolLength - ToolHolderLength - ToolShoulderLength - ToolFluteLength
        Else
            Select Case _CurrentTool.ToolType
                Case MillType.Taper_Mill
                    ' The factors are set to 1 for this tool; the header restores them after it.
                    _HolderFactor = 1
                    _ArborFactor = 1
                    ' The flute is the height at which a cone with the taper half-angle reaches
                    ' the tool radius. A 0.5 diameter at 10° gives 0.25 / tan 10° ≈ 1.418.
                    ToolFluteLength = (ToolDiameter / 2 / Math.Tan(ToolTaperAngle * (Math.PI / 180)))

                    ' The holder and arbor diameters are the cone's width at the top of the arbor.
                    ' Continuing with a length of 4: (1.418 + 0.125 + 0.25) × tan 10° × 2 ≈ 0.632,
                    ' and the holder length is 4 − 1.793 ≈ 2.207.
                    ToolArborDiameter = ((ToolFluteLength + ToolShoulderLength + ToolArborLength) * Math.Tan(ToolTaperAngle * (Math.PI / 180))) * 2
                    ToolHolderDiameter = ((ToolFluteLength + ToolShoulderLength + ToolArborLength) * Math.Tan(ToolTaperAngle * (Math.PI / 180))) * 2
                    ToolHolderLength = ToolLength - ToolFluteLength - ToolShoulderLength - ToolArborLength

                Case Else
                    ' Every other tool is a straight cylinder of the tool diameter whose flute
                    ' runs the full length.
                    ToolHolderDiameter = ToolDiameter
                    ToolArborDiameter = ToolDiameter
                    ToolFluteLength = ToolLength

            End Select
            ' A non-zero shoulder or flute on the tool overrides these values. For a taper mill
            ' this happens after the diameters and the holder length were already worked out from
            ' the computed flute.
            If _CurrentTool.ShoulderLength <> 0 Then
                ToolShoulderLength = _CurrentTool.ShoulderLength
            End If
            If _CurrentTool.FluteLength <> 0 Then
                ToolFluteLength = _CurrentTool.FluteLength
            End If
        End If

        ToolCornerRadius = _CurrentTool.CornerRadius
        ToolTipAngle = _CurrentTool.TipAngle
        ' Every value is formatted to _Decs decimals with digit grouping off, so no value can
        ' contain a thousands separator. The holder and arbor lines give the scaled diameter
        ' twice, with 0.0 between.
        arrMill = "MW_TOOL_HLD_DEF " & FormatNumber(ToolHolderDiameter * _HolderFactor, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " 0.0 "
        arrMill &= FormatNumber(ToolHolderDiameter * _HolderFactor, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber(ToolHolderLength, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
        _MWCLDataCol.Add(arrMill)
        arrMill = "MW_TOOL_ARB_DEF " & FormatNumber(ToolArborDiameter * _ArborFactor, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " 0.0 "
        arrMill &= FormatNumber(ToolArborDiameter * _ArborFactor, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber(ToolArborLength, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
        _MWCLDataCol.Add(arrMill)
        ' The diameter gets two more decimals than the other fields. The third field is the
        ' shoulder alone for a taper mill and shoulder plus flute otherwise, for example 0.125 + 4
        ' = 4.125.
        arrMill = "MW_TOOL_DEF_APT " & FormatNumber(ToolDiameter, _Decs + 2, TriState.UseDefault, TriState.UseDefault, TriState.False) & " "
        arrMill &= FormatNumber(ToolFluteLength, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " "
        If _CurrentTool.ToolType = MillType.Taper_Mill Then
            arrMill &= FormatNumber(ToolShoulderLength, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " "
        Else
            arrMill &= FormatNumber(ToolShoulderLength + ToolFluteLength, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " "
        End If
        ' A drill's corner radius is always written as 0.0000, whatever the tool holds.
        If _CurrentTool.ToolType = MillType.Drill Then
            arrMill &= "0.0000 "
        Else
            arrMill &= FormatNumber(ToolCornerRadius, _Decs + 2, TriState.UseDefault, TriState.UseDefault, TriState.False) & " "
        End If
        ' The last three fields are fixed at "0 0 1" on a saw. Drills get their tip angle, or 118
        ' when none is set. A taper mill puts its taper angle in the middle field, and any other
        ' tool gets its tip angle or zeros.
        If _CurrentHead.Name.ToUpper.Contains("SAW") Then
            arrMill &= "0 0 1"
        ElseIf _CutterType.ToUpper.Contains("DRILL") Or _CurrentHead.Name.ToUpper.Contains("DRILL") Then
            If ToolTipAngle > 0 Then
                arrMill &= FormatNumber(ToolTipAngle, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & "0 0"
            Else
                arrMill &= "118.0 0 0"
            End If
        Else
            If _CurrentTool.ToolType = MillType.Taper_Mill Then
                arrMill &= "0 " & FormatNumber(ToolTaperAngle, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " 0"
            Else
                If ToolTipAngle > 0 Then
                    arrMill &= FormatNumber(ToolTipAngle, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " 0 0"
                Else
                    arrMill &= "0 0 0"
                End If
            End If
        End If
        _MWCLDataCol.Add(arrMill)

        _MWCLDataCol.Add("MW_TOOL_PROFILE_CHORDAL_TOL " & FormatNumber(_Tol, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False))
        ' With an adapter, both branches write the head's Z_Shift. Without one, the section
        ' lengths are added up: a plain mill of length 4 with _Units 1 gives 0.5 + 0.25 + 4 +
        ' 0.125 = 4.875.
        If _MachineInformation.HasAdapter Then
            If _CurrentHead.Name.ToUpper.Contains("SAW") Then
                _MWCLDataCol.Add("MW_TOOL_LEN_COMPENSATION " & FormatNumber(_CurrentHead.Z_Shift, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False))
            Else
                _MWCLDataCol.Add("MW_TOOL_LEN_COMPENSATION " & FormatNumber(_CurrentHead.Z_Shift, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False))
            End If
        Else
            _MWCLDataCol.Add("MW_TOOL_LEN_COMPENSATION " & FormatNumber(ToolHolderLength + ToolArborLength + ToolFluteLength + ToolShoulderLength, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False))
        End If

    End Sub

End Class
