' Opens CL data from AutoLISP: it checks the argument list, stores file, unit, machine, nest and
' sheet settings in shared class fields, and then prepares the simulation session. Required
' arguments are checked in nested order, and the first bad one ends the call with a nil result.
' After a good parse it settles the machine name, calls CL_Start_to_MW, resets the stock, extents
' and CL collections, and loads machine information. It then walks _CutBlkDataCol to build
' toolDictionary, keyed by both tool number and tool name, and sets up the first tool.
' SelectStockWorkPiece runs only outside automation.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports System.IO

Partial Public Class elvaRio


    ''' <summary>
    ''' Exposed to AutoLISP as elvaRio_Open; the caller gets T when the open goes ahead and nil when
    ''' any argument check or read fails.
    ''' </summary>
    <LispFunction("elvaRio_Open")>
    Public Function elvaRio_Open(ByVal LispArgs As ResultBuffer) As ResultBuffer
        '  We should expect a file name and location to open - further we should expect units as Metric or US.  If both of these cannot be found
        ' then we do not have a clfile to post
        DB = HostApplicationServices.WorkingDatabase
        ' The document is the one owning the working database, so DWG and ED refer to the same
        ' drawing as DB.
        DWG = Core.Application.DocumentManager.GetDocument(DB)
        ED = DWG.Editor
        ' Both LISP globals are copied into fields exactly as they are, with no type check.
        Axis5On = DWG.GetLispSymbol("*5x_post*")
        NutatedAngles = DWG.GetLispSymbol("*nutating_head*")

        ' The cut blocks, previous-tool pair, current and last tools and tool dictionary are made
        ' new on each call, so no tool state from an earlier open carries into this one.
        _CutBlkDataCol = New Collection
        _PrevToolXData = New Tuple(Of String, String)("", "")
        _CurrentTool = New MWTool
        _LastTool = New MWTool
        toolDictionary = New Dictionary(Of String, Tuple(Of MWTool, List(Of List(Of String))))
        ' i records how many arguments have been accepted so far; the catch handler reports it as
        ' the "Level" to show where reading stopped.
        Dim i As Integer = 0
        ' The result starts as T; each failure path below replaces it with nil, and the nil is
        ' tested after the Try.
        Dim typedReturnValue As New ResultBuffer(New TypedValue(LispDataType.T_atom))

        Try
            ' With fewer than seven arguments nothing is padded, so reading a missing required
            ' index throws and is caught below; with three text arguments, for example, reading
            ' index 3 fails and the message shows Level 3.
            Dim LispArray As Array = LispArgs.AsArray
            ' Arguments from the eighth on are optional: missing ones read as nil and take their
            ' defaults.
            If LispArray.Length >= 7 AndAlso LispArray.Length < 17 Then LispArray = LispArgs.AsArray.Concat(Enumerable.Repeat(New TypedValue(LispDataType.Nil), 17 - LispArray.Length)).ToArray()
            ' Each required argument is checked only after the one before it passed, so only the
            ' first bad argument gets a message and none after it is read.
            Select Case CType(LispArray.GetValue(0), TypedValue).TypeCode
                Case LispDataType.Text
                    i = 1
                    _FileLoc = CType(LispArray.GetValue(0), TypedValue).Value
                    Select Case CType(LispArray.GetValue(1), TypedValue).TypeCode
                        Case LispDataType.Text
                            i = 2
                            _FileName = CType(LispArray.GetValue(1), TypedValue).Value
                            ' Only the name has spaces replaced, so "part 1" becomes "part_1";
                            ' location and extension are kept as given.
                            _FileName = _FileName.Replace(" ", "_")
                            Select Case CType(LispArray.GetValue(2), TypedValue).TypeCode
                                Case LispDataType.Text
                                    i = 3
                                    _FileExt = CType(LispArray.GetValue(2), TypedValue).Value
                                    Select Case CType(LispArray.GetValue(3), TypedValue).TypeCode
                                        ' Units may be T, nil or an integer; the value read
                                        ' decides _Units just below, where True gives 25.4 and
                                        ' anything else gives 1.0.
                                        Case LispDataType.T_atom, LispDataType.Nil, LispDataType.Int32, LispDataType.Int16
                                            i = 4
                                            _Metric = CType(LispArray.GetValue(3), TypedValue).Value
                                            If _Metric = True Then
                                                _Units = 25.4
                                            Else
                                                _Units = 1.0
                                            End If
                                            ' This argument is only type-checked as T or nil; its
                                            ' value is never read.
                                            Select Case CType(LispArray.GetValue(4), TypedValue).TypeCode
                                                Case LispDataType.T_atom, LispDataType.Nil
                                                    'set _DisplayCLOnly to True since the CL file will be passed in
                                                    'and a posted file is always False - if there's need of a posted file
                                                    '_DisplayCLOnly gets set somewhere else and it becomes False
                                                    _DisplayCLOnly = True
                                                    i = 5
                                                    Select Case CType(LispArray.GetValue(5), TypedValue).TypeCode
                                                        Case LispDataType.Text
                                                            i = 6
                                                            _Machine = CType(LispArray.GetValue(5), TypedValue).Value

                                                            Dim automationFlagType As Short = CType(LispArray.GetValue(6), TypedValue).TypeCode
                                                            ' The automation flag accepts T, nil, or an Int16 of
                                                            ' exactly 0 or 1; an Int32, or an Int16 of 2, takes
                                                            ' the error branch.
                                                            If automationFlagType = LispDataType.T_atom OrElse automationFlagType = LispDataType.Nil OrElse (automationFlagType = LispDataType.Int16 And (CType(LispArray.GetValue(6), TypedValue).Value = 1 Or CType(LispArray.GetValue(6), TypedValue).Value = 0)) Then
                                                                i = 7
                                                                _InAutomation = CType(LispArray.GetValue(6), TypedValue).Value
                                                                ' Arguments 7 to 15 never fail: a value of the wrong
                                                                ' type or nil takes the default. i moves only when a
                                                                ' value is supplied, so if argument 7 is nil and
                                                                ' argument 8 is given, i goes from 7 straight to 9.
                                                                Select Case CType(LispArray.GetValue(7), TypedValue).TypeCode
                                                                    Case LispDataType.Double, LispDataType.Int16
                                                                        i = 8
                                                                        _IndexFeedRate = CType(LispArray.GetValue(7), TypedValue).Value
                                                                    Case Else
                                                                        ' Without a supplied feed rate the index feed rate
                                                                        ' defaults to 1000, while acceleration and the nest
                                                                        ' corner below default to 0.0.
                                                                        _IndexFeedRate = 1000
                                                                End Select

                                                                Select Case CType(LispArray.GetValue(8), TypedValue).TypeCode
                                                                    Case LispDataType.Double, LispDataType.Int16
                                                                        i = 9
                                                                        _MachineAccelerationRate = CType(LispArray.GetValue(8), TypedValue).Value
                                                                    Case Else
                                                                        _MachineAccelerationRate = 0.0
                                                                End Select

                                                                Select Case CType(LispArray.GetValue(9), TypedValue).TypeCode
                                                                    Case LispDataType.Double, LispDataType.Int16
                                                                        i = 10
                                                                        _CornerOfNest_X = CType(LispArray.GetValue(9), TypedValue).Value
                                                                    Case Else
                                                                        _CornerOfNest_X = 0.0
                                                                End Select
                                                                Select Case CType(LispArray.GetValue(10), TypedValue).TypeCode
                                                                    Case LispDataType.Double, LispDataType.Int16
                                                                        i = 11
                                                                        _CornerOfNest_Y = CType(LispArray.GetValue(10), TypedValue).Value
                                                                    Case Else
                                                                        _CornerOfNest_Y = 0.0
                                                                End Select
                                                                Select Case CType(LispArray.GetValue(11), TypedValue).TypeCode
                                                                    Case LispDataType.Double, LispDataType.Int16
                                                                        i = 12
                                                                        _CornerOfNest_Z = CType(LispArray.GetValue(11), TypedValue).Value
                                                                    Case Else
                                                                        _CornerOfNest_Z = 0.0
                                                                End Select
                                                                ' The material sizes stay as text, and their
                                                                ' defaults are the string "0.0" rather than a
                                                                ' number.
                                                                Select Case CType(LispArray.GetValue(12), TypedValue).TypeCode
                                                                    Case LispDataType.Text
                                                                        i = 13
                                                                        _MaterialXdim = CType(LispArray.GetValue(12), TypedValue).Value
                                                                    Case Else
                                                                        _MaterialXdim = "0.0"
                                                                End Select
                                                                Select Case CType(LispArray.GetValue(13), TypedValue).TypeCode
                                                                    Case LispDataType.Text
                                                                        i = 14
                                                                        _MaterialYdim = CType(LispArray.GetValue(13), TypedValue).Value
                                                                    Case Else
                                                                        _MaterialYdim = "0.0"
                                                                End Select
                                                                Select Case CType(LispArray.GetValue(14), TypedValue).TypeCode
                                                                    Case LispDataType.Text
                                                                        i = 15
                                                                        _MaterialThk = CType(LispArray.GetValue(14), TypedValue).Value
                                                                    Case Else
                                                                        _MaterialThk = "0.0"
                                                                End Select

                                                                ' The sheet origin corner may come as an Int16 or as
                                                                ' text; i is set before the text is converted, so
                                                                ' text that is not an integer throws and is reported
                                                                ' as Level 16. If neither type is given the corner
                                                                ' is 1.
                                                                Select Case CType(LispArray.GetValue(15), TypedValue).TypeCode
                                                                    Case LispDataType.Int16
                                                                        i = 16
                                                                        _SheetOriginCorner = CType(LispArray.GetValue(15), TypedValue).Value
                                                                    Case LispDataType.Text
                                                                        i = 16
                                                                        _SheetOriginCorner = Convert.ToInt32(CType(LispArray.GetValue(15), TypedValue).Value)
                                                                    Case Else
                                                                        _SheetOriginCorner = 1
                                                                End Select

                                                                ' The last argument is handled only when it is not
                                                                ' nil; padding makes an omitted one nil. When
                                                                ' present, the whole array is passed along with the
                                                                ' start index 16.
                                                                Select Case CType(LispArray.GetValue(16), TypedValue).TypeCode
                                                                    Case LispDataType.Nil
                                                                    Case Else
                                                                        i = 17
                                                                        GetZALRELIOCutBlocksData(LispArray, 16)
                                                                End Select
                                                            Else
                                                                ' A failed check sets the nil return and shows a
                                                                ' message; the open then stops below the Try.
                                                                MsgBox("Cutsim Error: - Seventh Parameter is not the Automation Flag.", MsgBoxStyle.Critical)
                                                                typedReturnValue = New ResultBuffer(New TypedValue(LispDataType.Nil))
                                                            End If
                                                        Case Else
                                                            MsgBox("Cutsim Error: - Sixth Parameter is not the Post.", MsgBoxStyle.Critical)
                                                            typedReturnValue = New ResultBuffer(New TypedValue(LispDataType.Nil))
                                                    End Select
                                                Case Else
                                                    MsgBox("Cutsim Error: - Fifth Parameter is not the CL Display Only.", MsgBoxStyle.Critical)
                                                    typedReturnValue = New ResultBuffer(New TypedValue(LispDataType.Nil))
                                            End Select

                                        Case Else
                                            MsgBox("Cutsim Error: - Fourth Parameter is not the Units.", MsgBoxStyle.Critical)
                                            typedReturnValue = New ResultBuffer(New TypedValue(LispDataType.Nil))
                                    End Select
                                Case Else
                                    MsgBox("Cutsim Error: - Third Parameter is not file extension.", MsgBoxStyle.Critical)
                                    typedReturnValue = New ResultBuffer(New TypedValue(LispDataType.Nil))
                            End Select

                        Case Else
                            MsgBox("Cutsim Error: - Second Parameter is not file name.", MsgBoxStyle.Critical)
                            typedReturnValue = New ResultBuffer(New TypedValue(LispDataType.Nil))
                    End Select
                Case Else
                    MsgBox("Cutsim Error: - First Parameter is not file location.", MsgBoxStyle.Critical)
                    typedReturnValue = New ResultBuffer(New TypedValue(LispDataType.Nil))
            End Select
        Catch ex As System.Exception
            ' Any exception in parsing, such as a short argument list or a failed conversion, ends
            ' up here with the level reached and the exception text.
            MsgBox("Cutsim Error: - Cannot read CL data. Level " & i.ToString & vbCrLf & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
            typedReturnValue = New ResultBuffer(New TypedValue(LispDataType.Nil))
        End Try
        ' On nil the method returns before any session setup; fields set before the failing
        ' argument keep the values they were given.
        If typedReturnValue.AsArray()(0).TypeCode = LispDataType.Nil Then Return typedReturnValue


        ' A machine name of FROMSURFCUT, in any letter case, is swapped for NoMachine_metric or
        ' NoMachine_inch according to _Metric.
        If _Machine.ToUpper = "FROMSURFCUT" Then
            If _Metric Then
                _Machine = "NoMachine_metric"
            Else
                _Machine = "NoMachine_inch"
            End If
            FromSurfCut = True
            ' Under automation FromSurfCut stays False even though the machine name was swapped.
            If _InAutomation Then FromSurfCut = False
        Else
            FromSurfCut = False
        End If
        ' This call comes after _Machine has its final value and before the XML check and the
        ' stock and extents resets below.
        CL_Start_to_MW()


        ' The expected path is the machine folder under MachineDir with an XML of the same name,
        ' e.g. MachineDir & "NoMachine_inch\NoMachine_inch.xml"; _NoXMLVersion is only ever set
        ' True here and never set back to False.
        If (Not File.Exists(MachineDir + _Machine + "\" + _Machine + ".xml")) Then
            _NoXMLVersion = True
        End If

        ' Both flags are cleared before the stock and workpiece selection just below, which runs
        ' only when not in automation.
        _StockDefined = False
        _WorkPieceDefined = False


        _ORIGIN = New Point3d(0, 0, 0)

        If Not _InAutomation Then
            SelectStockWorkPiece()
        End If

        ' The minimums start very large and the maximums very negative, so the first coordinate
        ' compared against them replaces both bounds.
        _minX = 99999999.9
        _minY = 99999999.9
        _minZ = 99999999.9

        _maxX = -99999999.9
        _maxY = -99999999.9
        _maxZ = -99999999.9

        _ZalrelioCLDataCol = New Collection

        ' Machine information is read with the final machine name, so a FROMSURFCUT request looks
        ' up the NoMachine name picked above.
        _MachineInformation = GetMachineInformation(_Machine)


        ' Every cut block is entered in toolDictionary twice, once under its tool number and once
        ' under its tool name. Both keys share one dictionary, so a tool name that equals an
        ' earlier tool number counts as already present.
        For Each CutBlk As CutBlkData In _CutBlkDataCol
            ' newTool is new for each block and keeps its default values when both its number and
            ' its name are already keys.
            Dim newTool As New MWTool
            If toolDictionary.ContainsKey(CutBlk.ToolNumber) = False Then
                newTool.Number = CutBlk.ToolNumber
                newTool.Diameter = CutBlk.ToolDiameter
                ' Only tip angles above 10 are kept; 10 or less becomes 0.0. For example, 118
                ' stays 118 and 5 becomes 0.0.
                If CutBlk.ToolTipAngle > 10 And Int(CutBlk.ToolTipAngle) Then
                    newTool.TipAngle = CutBlk.ToolTipAngle
                Else
                    newTool.TipAngle = 0.0
                End If
                ' With a drill block present, the diameter is replaced by what
                ' CheckDrillBlockDiameter returns for this tool number and diameter.
                If _HasDrillBlock = True Then newTool.Diameter = CheckDrillBlockDiameter(CutBlk.ToolNumber, CutBlk.ToolDiameter)
                newTool.CornerRadius = CutBlk.ToolCornerRadius
                newTool.Length = CutBlk.ToolLength
                newTool.Description = CutBlk.ToolName
                newTool.ToolComp = CutBlk.ToolRadiusComp
                newTool.ToolSimBlockName = CutBlk.ToolSimBlockName
                newTool.ToolAggregateToolNumbers = CutBlk.ToolAggregateToolNumbers
                newTool.ToolType = CutBlk.ToolType
                newTool.TaperAngle = CutBlk.ToolTaperAngle
                newTool.ToolDefinition = New Collection
                newTool.CornerRadiusType = CutBlk.ToolCornerRadiusType
                newTool.FluteLength = CutBlk.ToolFluteLength
                newTool.ShoulderLength = CutBlk.ToolShoulderLength


                ' Each key keeps its own list of distinct aggregate tool-number sequences,
                ' starting with this block's sequence when it has one.
                Dim newAggTools As List(Of List(Of String)) = New List(Of List(Of String))
                If Not CutBlk.ToolAggregateToolNumbers Is Nothing Then
                    newAggTools.Add(CutBlk.ToolAggregateToolNumbers)
                End If

                Dim toolNewData As Tuple(Of MWTool, List(Of List(Of String))) = Tuple.Create(newTool, newAggTools)
                toolDictionary.Add(CutBlk.ToolNumber, toolNewData)

            Else

                Dim aggCheck As Boolean = False

                ' A tool seen before adds its aggregate sequence only when no equal sequence is
                ' stored yet; SequenceEqual depends on order, so {"3","4"} and {"4","3"} are
                ' stored as two entries.
                If Not CutBlk.ToolAggregateToolNumbers Is Nothing Then
                    For Each aggTool In toolDictionary(CutBlk.ToolNumber).Item2
                        If aggTool.SequenceEqual(CutBlk.ToolAggregateToolNumbers) Then
                            aggCheck = True
                            Exit For
                        End If
                    Next
                    If aggCheck = False Then
                        toolDictionary(CutBlk.ToolNumber).Item2.Add(CutBlk.ToolAggregateToolNumbers)
                    End If
                End If
            End If

            ' When both keys are new, the same newTool object is filled a second time with the
            ' same values and stored under the name as well, so both entries share one MWTool but
            ' keep separate aggregate lists.
            If toolDictionary.ContainsKey(CutBlk.ToolName) = False Then
                newTool.Number = CutBlk.ToolNumber
                newTool.Diameter = CutBlk.ToolDiameter
                ' Same tip-angle rule as above: only angles greater than 10 are kept.
                newTool.TipAngle = If(CutBlk.ToolTipAngle > 10 And Int(CutBlk.ToolTipAngle), CutBlk.ToolTipAngle, 0.0)
                If _HasDrillBlock = True Then newTool.Diameter = CheckDrillBlockDiameter(CutBlk.ToolNumber, CutBlk.ToolDiameter)
                newTool.CornerRadius = CutBlk.ToolCornerRadius
                newTool.Length = CutBlk.ToolLength
                newTool.Description = CutBlk.ToolName
                newTool.ToolComp = CutBlk.ToolRadiusComp
                newTool.ToolSimBlockName = CutBlk.ToolSimBlockName
                newTool.ToolAggregateToolNumbers = CutBlk.ToolAggregateToolNumbers
                newTool.ToolType = CutBlk.ToolType
                newTool.TaperAngle = CutBlk.ToolTaperAngle
                newTool.ToolDefinition = New Collection
                newTool.CornerRadiusType = CutBlk.ToolCornerRadiusType
                newTool.FluteLength = CutBlk.ToolFluteLength
                newTool.ShoulderLength = CutBlk.ToolShoulderLength


                Dim newAggTools As List(Of List(Of String)) = New List(Of List(Of String))
                If Not CutBlk.ToolAggregateToolNumbers Is Nothing Then
                    newAggTools.Add(CutBlk.ToolAggregateToolNumbers)
                End If

                Dim toolNewData As Tuple(Of MWTool, List(Of List(Of String))) = Tuple.Create(newTool, newAggTools)
                toolDictionary.Add(CutBlk.ToolName, toolNewData)

            Else

                Dim aggCheck As Boolean = False

                If Not CutBlk.ToolAggregateToolNumbers Is Nothing Then
                    For Each aggTool In toolDictionary(CutBlk.ToolName).Item2
                        If aggTool.SequenceEqual(CutBlk.ToolAggregateToolNumbers) Then
                            aggCheck = True
                            Exit For
                        End If
                    Next
                    If aggCheck = False Then
                        toolDictionary(CutBlk.ToolName).Item2.Add(CutBlk.ToolAggregateToolNumbers)
                    End If
                End If
            End If

            ' _PrevToolXData was reset to empty strings at the start, so the first block sets the
            ' current tool and calls SetupTool. If that block's tool number is empty, the test
            ' stays true and the next block sets the tool again.
            If _PrevToolXData.Item1 = "" Then
                _PrevToolXData = Tuple.Create(CutBlk.ToolNumber, CutBlk.ToolName)
                _CurrentTool = newTool
                SetupTool()
            End If

        Next


        ' Only a parse that passed every check reaches this point, so the value returned here is
        ' the initial T.
        elvaRio_Open = typedReturnValue

    End Function

End Class
