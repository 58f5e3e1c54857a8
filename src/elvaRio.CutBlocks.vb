' Picks the next cut block for NC output and prepares the machine state and operation header for
' it, writing lines into _MWCLDataCol. GetCutBlkData drives the work. It may call SetupTool to
' load the tool named by the previous tool data, decides whether the first entry of the 1-based
' _CutBlkDataCol applies at point pt, chooses a machine head and rotary axis angles from the block
' normal, sets tool positions and offsets, and writes an operation start block when the head or
' tool changes or output is just starting. SetupTool uses GetNumberDrills to match a binary drill
' pattern to an aggregate drill list. Class fields such as _CurrentTool, _CurrentHead, _LastTool,
' _PreviousHead and the operation and block counters carry state between calls. Blocks are
' therefore consumed from the front of the collection, and each new header closes the operation
' before it.
Imports Autodesk.AutoCAD.Geometry
Imports System.Math
Partial Public Class elvaRio

    '***********************************************************************************
    'Gets information for the next cut block to be output for the NC code
    'The next cut block data is used at a change of tool or at the start of the cut blocks,
    'or when the NC output point reaches the start of the next cut block
    'and the tool of that cut block is the current tool.
    '***********************************************************************************

    Private Sub GetCutBlkData(pt As Point3d)
        ' Holds the block at the front of _CutBlkDataCol, which is a VB Collection indexed from 1;
        ' nextCutBlkData holds entry 2, which is looked at only to record where the following
        ' block starts.
        Dim cutBlkData As CutBlkData
        Dim nextCutBlkData As CutBlkData
        ' Set by a pending tool change here or by a binary or slave drill change further down, and
        ' later by a mismatch in the required tool lists; together with newHead it decides whether
        ' an operation header is written.
        Dim toolChange As Boolean
        Dim newHead As Boolean

        Dim blkToUse As Integer = 0
        'blkToUse = 0 - don't use cut block data for the block
        'blkToUse = 1 - use the first cut block data and remove from the collection once used

        If _ToolChangeRequired Then
            toolChange = True
            SetupTool()
        End If

        'if at the start of the cut blocks or at a change of tool
        If (_CutBlksStart Or toolChange) And _CutBlkDataCol.Count > 0 Then
            'then if the next cut block data is available then use it
            blkToUse = 1

            cutBlkData = _CutBlkDataCol(1)
            _OnStartOfCutBlk = True
            _CutBlkStrPt = cutBlkData.strpt
            _CutBlkEndPt = cutBlkData.endpt

            ' Looks ahead one block so the rapid-move case below can tell when pt arrives at the
            ' next block's start.
            If _CutBlkDataCol.Count > 1 Then
                nextCutBlkData = _CutBlkDataCol(2)
                _NextCutBlkAvailable = True
                _NextCutBlkStrPt = nextCutBlkData.strpt
            Else
                _NextCutBlkAvailable = False
            End If

        ElseIf _NextCutBlkAvailable And _MotionMode = "RAPID" And pt.DistanceTo(_NextCutBlkStrPt) < 0.001 * _Units And (_CutBlkDataCol.Count > 0 AndAlso (_CutBlkDataCol(1).ToolNumber = _CurrentTool.Number Or _CutBlkDataCol(1).toolName = _CurrentTool.Description)) Then

            blkToUse = 1
            _OnStartOfCutBlk = True

            cutBlkData = _CutBlkDataCol(1)
            _CutBlkStrPt = cutBlkData.strpt
            _CutBlkEndPt = cutBlkData.endpt
            If _CutBlkDataCol.Count > 1 Then
                nextCutBlkData = _CutBlkDataCol(2)
                _NextCutBlkAvailable = True
                _NextCutBlkStrPt = nextCutBlkData.strpt
            Else
                _NextCutBlkAvailable = False
            End If
        ElseIf _NextCutBlkAvailable Then

            If Not _OnStartOfCutBlk And pt.DistanceTo(_LastPt) < 0.001 * _Units And Not (pt.DistanceTo(_CutBlkEndPt) < 0.001 * _Units) Then
                'the end of the current cut block has not been reached
                blkToUse = 0

            ElseIf Not _OnStartOfCutBlk And pt.DistanceTo(_CutBlkEndPt) < 0.001 * _Units And (_CutBlkDataCol.Count > 0 AndAlso (_CutBlkDataCol(1).ToolNumber = _CurrentTool.Number Or _CutBlkDataCol(1).toolName = _CurrentTool.Description)) Then

                blkToUse = 1
                _OnStartOfCutBlk = True

                cutBlkData = _CutBlkDataCol(1)
                _CutBlkStrPt = cutBlkData.strpt
                _CutBlkEndPt = cutBlkData.endpt

                If _CutBlkDataCol.Count > 1 Then
                    nextCutBlkData = _CutBlkDataCol(2)
                    _NextCutBlkAvailable = True
                    _NextCutBlkStrPt = nextCutBlkData.strpt
                Else
                    _NextCutBlkAvailable = False
                End If

            End If
        Else
            _NextCutBlkAvailable = False
            blkToUse = 0
        End If

        ' Binary or slave drill changes reload the tool after the block has been chosen. They
        ' force toolChange, so a header is written if a block was taken.
        If _BinaryDrillChangeRequired Or _SlaveDrillChangeRequired Then
            SetupTool()
            toolChange = True
        End If

        ' blkToUse is only ever 0 or 1, so every step from here on works on the front block of the
        ' collection.
        If blkToUse <> 0 Then

            Dim allRequiredTools As New List(Of String)
            Dim machToolsrequired As New List(Of String)
            Dim dataToolsRequired As List(Of String)
            Dim toolno As String
            Dim Head As MachineHead = Nothing
            Dim Tool As MachineTool
            Dim Heads As Collection
            Dim requiredHead As Integer

            Dim headFound As Boolean
            Dim headOK As Boolean
            Dim startPt As Point3d
            Dim relPt As Boolean
            Dim IJK As Point3d
            Dim tool1 As MachineTool
            Dim tool2 As MachineTool
            Dim vector As Vector3d
            Dim Holder As Double
            Dim Arbor As Double


            'get the NC code data for the next cut block
            cutBlkData = _CutBlkDataCol(blkToUse)
            _CutDepth = cutBlkData.CutDepth
            ' The block is removed only when its tool matches the current tool, by number or by
            ' description.
            If cutBlkData.ToolNumber = _CurrentTool.Number Or cutBlkData.ToolName = _CurrentTool.Description Then
                'Remove the cut data block data from the collection
                _CutBlkDataCol.Remove(blkToUse)
            End If

            ' The block's start point is kept for GetAggregateDiameter when aggregate spindle
            ' tools are written out.
            startPt = cutBlkData.strpt

            ' Without an adapter no aggregate tool list may be carried, so only the main tool
            ' number goes into the lists below.
            If Not _MachineInformation.HasAdapter Then
                'If the tool use does not have an adapter then
                'make sure no aggregate tools are used
                _CurrentTool.ToolAggregateToolNumbers = Nothing
            End If

            'get the list of tools required for the complete block
            'if there is an aggregate tool used then set the view first
            toolno = _CurrentTool.Number
            dataToolsRequired = _CurrentTool.ToolAggregateToolNumbers
            ' The view is changed only when aggregate tools are present and the plan view is not
            ' already active.
            If Not IsNothing(dataToolsRequired) And Not _InPlanView Then
                Call ChangeView()
            End If
            allRequiredTools.Add(toolno)
            If Not IsNothing(dataToolsRequired) Then
                For Each toolno In dataToolsRequired
                    allRequiredTools.Add(toolno)
                Next
            End If

            ' A tool with no number always forces a change. Otherwise the two lists are compared
            ' in both directions, and a tool found in one list but not the other forces a change.
            If IsNothing(_CurrentTool.Number) OrElse _CurrentTool.Number = "" Then
                toolChange = True
            Else
                machToolsrequired.Add(_CurrentTool.Number)
                If Not IsNothing(_CurrentTool.ToolAggregateToolNumbers) Then
                    For Each toolno In _CurrentTool.ToolAggregateToolNumbers
                        machToolsrequired.Add(toolno)
                    Next
                End If

                For Each toolno In machToolsrequired
                    If Not allRequiredTools.Contains(toolno) Then
                        toolChange = True
                        Exit For
                    End If
                Next

                If toolChange = False Then
                    For Each toolno In allRequiredTools
                        If Not machToolsrequired.Contains(toolno) Then
                            toolChange = True
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Takes the first head, counting from 1, whose Tools include every required tool
            ' number. If none qualifies, requiredHead stays 0 and the fallback below is used.
            Heads = _MachineInformation.MachineHeads
            requiredHead = 0
            For i = 1 To Heads.Count
                Head = Heads(i)
                'check if this machine head can be used
                headFound = True
                For Each toolno In allRequiredTools
                    headOK = False
                    For Each Tool In Head.Tools
                        If toolno = Tool.Number Then
                            headOK = True
                            Exit For
                        End If
                    Next
                    If headOK = False Then
                        headFound = False
                        Exit For
                    End If
                Next

                If headFound = True Then
                    requiredHead = i
                    Exit For
                End If
            Next

            ' Fallback head. Without an adapter it is head 1. With an adapter it is the first
            ' head, with 3 axes when the normal lies along Z and 5-axis mode is off, or with more
            ' than 3 axes otherwise, that has a tool at X = 0 and Y = 0. If no such head exists it
            ' is still head 1.
            If requiredHead = 0 Then
                If Not _MachineInformation.HasAdapter Then
                    requiredHead = 1
                Else
                    'change the machine head and the view as required
                    'if the cut is normal to the block then
                    'set the head to the first 3 axis head with a tool
                    'spaced at 0,0 - else set the first head with more axes and such a tool
                    If Abs(Abs(cutBlkData.normal.Z) - 1) < 0.01 And Axis5On = False Then
                        relPt = False
                        requiredHead = 1
                        For i = 1 To Heads.Count
                            Head = Heads(i)
                            If Head.Axis.Count = 3 Then
                                For Each tool1 In Head.Tools
                                    If tool1.X = 0 And tool1.Y = 0 Then
                                        requiredHead = i
                                        relPt = True
                                        Exit For
                                    End If

                                Next
                            End If
                            If relPt Then
                                Exit For
                            End If
                        Next
                    Else
                        relPt = False
                        requiredHead = 1
                        For i = 1 To Heads.Count()
                            Head = Heads(i)
                            If Head.Axis.Count > 3 Then
                                For Each tool1 In Head.Tools
                                    If tool1.X = 0 And tool1.Y = 0 Then
                                        requiredHead = i
                                        relPt = True
                                        Exit For
                                    End If

                                Next
                            End If
                            If relPt Then Exit For
                        Next
                    End If
                End If
                _CurrentHead = Heads(requiredHead)

            Else
                _CurrentHead = Heads(requiredHead)

            End If
            ' A head counts as new when no previous head name is recorded or the name differs;
            ' _PreviousHead is updated at once for the next call.
            If IsNothing(_PreviousHead.Name) Then
                newHead = True
            ElseIf _PreviousHead.Name <> _CurrentHead.Name Then
                newHead = True
            End If
            _PreviousHead = _CurrentHead

            'determine the axis position for the cut block
            IJK = cutBlkData.normal
            ' Rotary angles are worked out only when the normal is off the Z axis by more than
            ' 0.01 in Z and 5-axis mode is off. For example, Z = 0.995 stays in the Z-axis path,
            ' while Z = 0.98 enters here.
            If Abs(Abs(IJK.Z) - 1) > 0.01 And Axis5On = False Then
                Dim i As Double
                Dim j As Double
                Dim k As Double
                i = IJK.X
                j = IJK.Y
                k = IJK.Z
                'round the values of i, j, and k to deal with rounding errors
                i = Round(i)
                j = Round(j)
                k = Round(k)
                _FourAxisCut = False

                ' When all three rounded components are 0, every axis angle keeps its previous
                ' value.
                If i = 0 And j = 0 And k = 0 Then
                ElseIf Not k = 1 Then
                    '4-Axis or 5-Axis Milling - roation about A-Axis and C-Axis
                    If _CurrentHead.Axis.Contains("A") And _CurrentHead.Axis.Contains("C") Then
                        If i = 1 Then
                            _Aaxis = 90
                            _Caxis = 90
                        ElseIf i = -1 Then
                            _Aaxis = 90
                            _Caxis = 90
                        End If
                        If j = 1 Then
                            _Aaxis = 90
                            _Caxis = 0
                        ElseIf j = -1 Then
                            _Aaxis = 90
                            _Caxis = 0
                        End If
                        '4-Axis or 5-Axis Milling - roation about B-Axis and Z-Axis
                    ElseIf _CurrentHead.Axis.Contains("Z") And _CurrentHead.Axis.Contains("B") Then
                        If i = 1 Then
                            _Baxis = 90
                        ElseIf i = -1 Then
                            _Baxis = -90
                        End If
                        '4-Axis or 5-Axis Milling - roation about A-Axis and Z-Axis
                    ElseIf _CurrentHead.Axis.Contains("Z") And _CurrentHead.Axis.Contains("A") Then
                        If j = 1 Then
                            _Aaxis = -90
                        ElseIf j = -1 Then
                            _Aaxis = 90
                        End If
                        '5-Axis Milling - roation about B-Axis and C-Axis
                    ElseIf _CurrentHead.Axis.Contains("B") And _CurrentHead.Axis.Contains("C") Then
                        If i = 1 Then
                            _Baxis = -90
                            _Caxis = 0
                        ElseIf i = -1 Then
                            _Baxis = 90
                            _Caxis = 0
                        End If
                        If j = 1 Then
                            _Baxis = 90
                            _Caxis = 90
                        ElseIf j = -1 Then
                            _Baxis = -90
                            _Caxis = -90
                        End If
                    End If
                    ' Whatever C value was set above is replaced by the direction of the unrounded
                    ' normal in the XY plane plus 90 degrees. A normal of (1,0,0) gives 0 + 90 =
                    ' 90, and (0,1,0) gives 90 + 90 = 180.
                    _Caxis = Atan2(IJK.Y, IJK.X) * (180 / PI) + 90
                Else
                    _Aaxis = 0
                    _Baxis = 0
                    _Caxis = 0
                End If
            Else
                ' For a normal along Z, a saw head takes the stored saw angles; any other head
                ' keeps its current angles.
                If _CurrentHead.Name.ToUpper.Contains("SAW") Then
                    _FourAxisCut = False
                    _Caxis = _sawCaxis
                    _Aaxis = _sawAaxis
                    _Baxis = _sawBaxis
                End If
            End If


            ' Sets the tool position and offsets according to the head. A saw uses its first tool
            ' and SawOffsets, and the saw angles are applied again here, so any saw head ends with
            ' the saw angles.
            If _CurrentHead.Name.ToUpper.Contains("SAW") Then
                Tool1 = _CurrentHead.Tools(1)
                _CutterType = Tool1.Number
                _CurrentTool.X = Tool1.X
                _CurrentTool.Y = Tool1.Y
                _CurrentTool.Z = Tool1.Z
                vector = Me.SawOffsets
                _CurrentTool.XOffset = vector.X
                _CurrentTool.YOffset = vector.Y
                _CurrentTool.ZOffset = vector.Z
                _Caxis = _sawCaxis
                _Aaxis = _sawAaxis
                _Baxis = _sawBaxis
            ElseIf Not IsNothing(_CurrentTool.ToolAggregateToolNumbers) Or _CurrentHead.Name.ToUpper.Contains("DRILL") Then
                'Calculate spindle and tool properties
                Tool2 = _CurrentHead.Tools(1)
                If _CurrentHead.Tools.Contains(_CurrentTool.Number) Then
                    Tool = _CurrentHead.Tools(_CurrentTool.Number)
                    _CutterType = Tool.Number
                Else
                    _CurrentTool.ToolAggregateToolNumbers = Nothing
                    Tool = Tool2
                    _CutterType = "Drill"
                End If
                _CurrentTool.X = Tool.X
                _CurrentTool.Y = Tool.Y
                _CurrentTool.Z = Tool.Z
                _CurrentTool.XOffset = Tool2.X - Tool.X
                _CurrentTool.YOffset = Tool2.Y - Tool.Y
                _CurrentTool.ZOffset = Tool2.Z - Tool.Z
            ElseIf _CurrentTool.Description.ToUpper.Contains("DRILL") Then
                If _CurrentHead.Tools.Count > 1 Then
                    Tool1 = _CurrentHead.Tools(2)
                    _CutterType = Tool1.Number
                    _CurrentTool.X = Tool1.X
                    _CurrentTool.Y = Tool1.Y
                    _CurrentTool.Z = Tool1.Z
                    _CurrentTool.XOffset = 0
                    _CurrentTool.YOffset = 0
                    _CurrentTool.ZOffset = Tool1.Z
                Else
                    Tool1 = _CurrentHead.Tools(1)
                    _CutterType = Tool1.Number
                    _CurrentTool.X = Tool1.X
                    _CurrentTool.Y = Tool1.Y
                    _CurrentTool.Z = Tool1.Z
                    _CurrentTool.XOffset = 0
                    _CurrentTool.YOffset = 0
                    _CurrentTool.ZOffset = Tool1.Z
                End If
            Else
                Tool1 = _CurrentHead.Tools(1)
                _CutterType = Tool1.Number
                _CurrentTool.X = Tool1.X
                _CurrentTool.Y = Tool1.Y
                _CurrentTool.Z = Tool1.Z
                _CurrentTool.XOffset = 0
                _CurrentTool.YOffset = 0
                _CurrentTool.ZOffset = Tool1.Z
            End If

            ' AndAlso binds tighter than OrElse, so a header is written either when cut blocks are
            ' just starting, or when the head or tool changed and the tool number differs from the
            ' last tool written.
            If (newHead Or toolChange) AndAlso (IsNothing(_LastTool) OrElse _CurrentTool.Number <> _LastTool.Number) OrElse _CutBlksStart Then
                'output the header
                '****************************************************************************************************
                'output tool block start
                operationRowsInserted = True

                ' Holder and arbor scale factors are 2 and 1.5 for a named machine and 1 for
                ' NOMACHINE. They are kept in Holder and Arbor so they can be restored after the
                ' aggregate override below.
                If Not _Machine.ToUpper.StartsWith("NOMACHINE") Then
                    _HolderFactor = 2
                    _ArborFactor = 1.5
                Else
                    _HolderFactor = 1
                    _ArborFactor = 1
                End If


                'output the NC Code for the tool change
                If _OperationNumber > 1 And _BlkNumber > 1 Then

                    If _CutCompInProgress Then
                        _MWCLDataCol.Add("MW_CC_STOP")
                        _LastCutCompOutput = ""
                        _CutComp = ""
                        _CutCompInProgress = False
                    End If
                    _MWCLDataCol.Add("MW_OP_END")
                    _Zero = "0"
                    _MWCLDataCol.Add("")
                    _MWCLDataCol.Add("")
                End If

                _CutBlksStart = False
                _MWCLDataCol.Add("MW_OP_START")
                _MWCLDataCol.Add("MW_OP_NUMBER " & _OperationNumber)
                _MWCLDataCol.Add("MW_OP_COMMENT " & _quote & "Operation " & _OperationNumber & " " & _CurrentTool.Description & _quote)
                If _MachineInformation.HasAdapter Then
                    _MWCLDataCol.Add("MW_MOUNTING head_adapter " & _CurrentHead.Name)
                End If
                If _Machine.ToUpper.StartsWith("NOMACHINE") Then
                    _MWCLDataCol.Add("MW_TOOL_NAME tool")
                ElseIf Not IsNothing(_CurrentTool.ToolAggregateToolNumbers) Then
                    _MWCLDataCol.Add("MW_TOOL_NAME " & _CurrentTool.Number)
                Else
                    _MWCLDataCol.Add("MW_TOOL_NAME " & _CutterType)
                    _MWCLDataCol.Add("MW_TOOL_JOB " & _CutterType & " workpiece")
                End If
                _MWCLDataCol.Add("MW_TOOL_NUMBER " & _CurrentTool.Number)
                _MWCLDataCol.Add("MW_TOOL_COMMENT " & _quote & _CurrentTool.Description & _quote)
                ' The aggregate loop below changes the Diameter, Number and CornerRadius of
                ' _CurrentTool for each spindle. _LastTool is taken after that loop, and then
                ' _CurrentTool is pointed back at savedTool.
                Dim savedTool As MWTool = _CurrentTool
                Holder = _HolderFactor
                Arbor = _ArborFactor

                If Not IsNothing(_CurrentTool.ToolAggregateToolNumbers) Then
                    _HolderFactor = 1
                    _ArborFactor = 1
                End If

                ' When no simulation block name is set, or building from the simulation block
                ' fails, a parametric tool definition is built instead.
                If _CurrentTool.ToolSimBlockName = "" Then
                    Call BuildParametricTool()
                ElseIf Not BuildToolDefUsingSimBlk(_CurrentTool) Then
                    Call BuildParametricTool()
                End If

                ' _DrillDiameters is keyed by tool number with the diameter as the item. Checking
                ' first avoids the exception a VB Collection raises on a duplicate key.
                If Not _DrillDiameters.Contains(_CurrentTool.Number) Then
                    _DrillDiameters.Add(_CurrentTool.Diameter, _CurrentTool.Number)
                End If


                If _CurrentHead.Tools.Count > 1 Then
                    If Not IsNothing(_CurrentTool.ToolAggregateToolNumbers) Then
                        'Output tools for each drill spindle on the tool
                        For Each toolno In _CurrentTool.ToolAggregateToolNumbers
                            _CurrentTool.Diameter = GetAggregateDiameter(_CurrentHead, startPt, toolno)
                            _CurrentTool.Number = toolno
                            _CurrentTool.CornerRadius = 0
                            _MWCLDataCol.Add("MW_TOOL_NAME " & toolno)
                            _MWCLDataCol.Add("MW_TOOL_NUMBER " & toolno)
                            _MWCLDataCol.Add("MW_TOOL_COMMENT " & _quote & _CurrentTool.Description & _quote)

                            If _CurrentTool.ToolSimBlockName = "" Then
                                Call BuildParametricTool()
                            ElseIf Not BuildToolDefUsingSimBlk(_CurrentTool) Then
                                Call BuildParametricTool()
                            End If
                        Next
                    End If
                End If

                _LastTool = _CurrentTool
                _CurrentTool = savedTool
                _HolderFactor = Holder
                _ArborFactor = Arbor

                _MWCLDataCol.Add("MW_HEADERAXESNAME " & _quote & _Machine & " Machine Code<EOC>" & _quote)
                ' Each header opens a new operation, so the operation number goes up and the block
                ' count starts again at 1; the change flags and the start-of-block flag are
                ' cleared so the next call begins fresh.
                _OperationNumber = _OperationNumber + 1
                _BlkNumber = 1
                toolChange = False
                newHead = False
                _OnStartOfCutBlk = False
            End If

        End If

    End Sub
    ''' <summary>
    ''' Counts the set bits of the 32-bit value. BitConverter gives 4 bytes and BitArray expands
    ''' them to 32 flags, so 11 (binary 1011) gives 3 and -1 gives 32.
    ''' </summary>
    Private Function GetNumberDrills(binaryDrills As Integer) As Integer
        Dim ba As New BitArray(BitConverter.GetBytes(binaryDrills))
        Dim enumer As System.Collections.IEnumerator
        Dim count As Integer = 0
        enumer = ba.GetEnumerator()
        While enumer.MoveNext
            ' Current is a boxed Boolean; the late-bound comparison with "1" converts the string
            ' to True, so only set bits are counted.
            If enumer.Current = "1" Then
                count = count + 1
            End If
        End While
        Return count
    End Function

    ''' <summary>
    ''' Loads _CurrentTool from toolDictionary using the previous tool data. It looks up Item1 with
    ''' "TOOL" removed first, then Item2. If neither key is found it returns without changing the
    ''' tool, but the pending tool-change flag has already been cleared.
    ''' </summary>
    Private Sub SetupTool()

        Dim toolId As Tuple(Of MWTool, List(Of List(Of String)))
        _ToolChangeRequired = False

        If toolDictionary.TryGetValue(_PrevToolXData.Item1.Replace("TOOL", ""), toolId) Then
            _PrevToolXData.Item1.Replace("TOOL", "")
        ElseIf toolDictionary.TryGetValue(_PrevToolXData.Item2, toolId) Then
            _PrevToolXData.Item1.Replace("TOOL", "")
        Else
            Exit Sub
        End If
        _CurrentTool = toolId.Item1
        If _BinaryDrillChangeRequired = True Then
            _BinaryDrillChangeRequired = False
            ' Of the tool's aggregate drill lists, the one used has a count one less than the
            ' number of set bits in binaryDrills; if several lists match, the last one wins. For
            ' example, with 4 bits set, a 3-entry list is chosen.
            For Each item In toolId.Item2
                If GetNumberDrills(binaryDrills) = item.Count + 1 Then
                    _CurrentTool.ToolAggregateToolNumbers = item
                End If
            Next

        End If
        ' A pending slave drill list replaces any aggregate list chosen above and is then cleared,
        ' so it applies to one change only.
        If _SlaveDrillChangeRequired Then
            _CurrentTool.ToolAggregateToolNumbers = slaveData
            slaveData = Nothing
            _SlaveDrillChangeRequired = False
        End If

    End Sub

    Private Function VecAngle2Pts(strpt As Point3d, endpt As Point3d) As Double
        'This function returns the vector angle in degree of a vector between
        'the starting point an and ending point
        Dim vecAngle As Double
        Dim vector As Vector3d

        vecAngle = 0
        ' The direction from strpt to endpt is measured on a plane through strpt with a +Z normal,
        ' and AngleOnPlane returns it in radians.
        vector = strpt.GetVectorTo(endpt)
        vecAngle = vector.AngleOnPlane(New Plane(strpt, New Vector3d(0, 0, 1)))
        vecAngle = vecAngle * (180.0 / PI)
        ' Rounding to two decimals comes before wrapping. A result of -90 becomes 270, and 359.999
        ' rounds to 360.00 and then becomes 0, so the result lies in the range from 0 up to, but
        ' not including, 360.
        vecAngle = Round(vecAngle, 2)
        If vecAngle < 0 Then vecAngle = 360.0 + vecAngle
        If vecAngle = 360 Then vecAngle = 0

        Return vecAngle

    End Function
End Class
