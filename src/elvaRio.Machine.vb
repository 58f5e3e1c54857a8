Imports System.IO
Imports System.Xml
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Partial Public Class elvaRio

    Private Function SawCutAngle() As Double
        'determine cut angle of saw based on the xml translator application if available
        Dim ANGLE As Double = 0
        ' The search starts at the 1-based index _ZalrelioCLDataInx. If no matching line is found, the
        ' angle is 0.
        For i = _ZalrelioCLDataInx To _ZalrelioCLDataCol.Count
            Dim cldataObj As ZalrelioCLData = _ZalrelioCLDataCol(i)
            If cldataObj.cldata.GetType().Name.ToUpper = "CL2DPOLYLINE" Then
                Dim plyobj As CL2DPolyline = cldataObj.cldata
                Dim polylineList As Collection = plyobj.segments
                If Not plyobj.layer.ToUpper.StartsWith("NC_INDEX") Then
                    ' Only the first segment is checked, so a polyline must have at least one
                    ' segment. A polyline whose first segment is not a line is skipped.
                    Dim clObj = polylineList(1)
                    If clObj.GetType().Name.ToUpper = "CLLINE" Then
                        Dim clLineObj As CLLine = clObj
                        Dim strpt As Point3d = clLineObj.strpt
                        Dim endpt As Point3d = clLineObj.endpt
                        ' The first qualifying line sets the angle; later data is ignored.
                        ANGLE = VecAngle2Pts(strpt, endpt)
                        Exit For
                    End If
                End If
            End If
        Next

        Return ANGLE
    End Function

    Private Function SawOffsets() As Vector3d

        ' This is the default when the head sits at 90 or has no A or B axis.
        Dim OFFSET As New Vector3d(0, 0, _CurrentTool.Length / 2)
        Dim A_or_B, Z_Offset As Double
        'determine current head if X and Y axis are to be moved
        If _CurrentHead.Axis.Contains("A") Then
            ' A takes precedence over B. With neither axis present, the head is treated as at 90.
            A_or_B = CType(_CurrentHead.Axis("A"), MachineAxis).initialvalue
        ElseIf _CurrentHead.Axis.Contains("B") Then
            A_or_B = CType(_CurrentHead.Axis("B"), MachineAxis).initialvalue
        Else
            A_or_B = 90
        End If

        ' A or B within 0.01 of plus or minus 90 keeps the default half-length. For -90 that keeps
        ' the default instead of taking the negative sine. For example, A = 30 with length 200
        ' gives Z = 0.5 * 100 = 50, and A = 0 gives 0.
        If Math.Abs(Math.Abs(A_or_B) - 90) > 0.01 Then
            Z_Offset = Math.Sin(A_or_B * (Math.PI / 180)) * (_CurrentTool.Length / 2)
            OFFSET = New Vector3d(0, 0, Z_Offset)
        End If

        Return OFFSET

    End Function

    Private Sub ChangeView()
        'toggles between current view (which could be 3D) and a plan view

        Dim workDB As Database = HostApplicationServices.WorkingDatabase
        Dim workED As Editor = Application.DocumentManager.GetDocument(workDB).Editor

        Using workTrans As Transaction = workDB.TransactionManager.StartTransaction()

            ' Errors are swallowed. _InPlanView changes only after SetCurrentView succeeds, so a
            ' failed toggle leaves the state as it was.
            Try

                If _InPlanView Then 'then reset to original
                    workED.SetCurrentView(_OriginalView)
                    ' The saved view is released after restoring it; the next toggle captures a
                    ' fresh one.
                    _OriginalView.Dispose()
                    _InPlanView = False
                Else 'create a plan view of work area

                    _OriginalView = workED.GetCurrentView()

                    _NewView = New ViewTableRecord

                    ' For example, origin (10,20) with XDIM 100 and YDIM 50 gives centre (60,45),
                    ' width 100 and height 50.
                    Dim BASE As Point2d = New Point2d(_ORIGIN.X, _ORIGIN.Y)
                    Dim FIN As Point2d = New Point2d(_ORIGIN.X + _XDIM, _ORIGIN.Y + _YDIM)
                    _NewView.CenterPoint = BASE + ((FIN - BASE) / 2)
                    _NewView.Height = FIN.Y - BASE.Y
                    _NewView.Width = FIN.X - BASE.X
                    ' This looks straight down Z for a plan of the work area.
                    _NewView.ViewDirection = New Vector3d(0, 0, 1)
                    workED.SetCurrentView(_NewView)
                    workED.Regen()
                    _NewView.Dispose()
                    _InPlanView = True
                End If
            Catch

            End Try

            ' The commit runs even if the view change failed.
            workTrans.Commit()
        End Using

    End Sub

    Private Function GetAggregateDiameter(ByRef MachHead As MachineHead, ByVal DrillPt As Point3d, ByVal AggregateNumber As String) As Double
        'This function will define a fence selection that pass through the tool center and the center of the currently active tool
        'if a circle is found within this fence, then the diameter is returned
        'the drill diameter collection is updated - the function will first check if a drill diameter is currently assigned to the DrillPt in the "drill diameters" collection

        Dim DIAMETER As Double = _CurrentTool.Diameter

        'first check collection
        If _DrillDiameters.Contains(AggregateNumber) Then
            ' A cached diameter is returned without looking at the drawing again, so later edits
            ' to the circles are not seen.
            DIAMETER = _DrillDiameters(AggregateNumber)
            GetAggregateDiameter = DIAMETER
            Exit Function
        End If

        '------------------------------Locate fence points -----------------------------

        'note - this is done manually instead of WCS to UCS because there may be a Z_adjustment on one of the machine heads.

        If _NoXMLVersion Then
            ' Without an XML file, the diameter comes from the given head's tool, which for
            ' DrillBlock is the TOOL_ circle's diameter. AggregateNumber must be a key in that
            ' head or the lookup throws.
            DIAMETER = CType(MachHead.Tools(AggregateNumber), MachineTool).Diameter
            GetAggregateDiameter = DIAMETER
            Exit Function
        End If

        Dim P1, P2 As Point3d

        Dim Tool1, Tool2 As MachineTool
        Dim Dx, Dy As Double

        Dim PDrill1, PDrill2, PDrill3 As Point3d

        Dim FencePts As New Point3dCollection

        'establish a fence filter for between PDrill2 and P3
        Dim FilterList(0) As TypedValue
        FilterList(0) = New TypedValue(DxfCode.Start, "CIRCLE")

        'note: this code assumes that two circles selected within the fence will be a tight fitting circle around the cutting tool,
        'and the surrounding drill tool.
        Dim oFilter As New SelectionFilter(FilterList)
        Dim sResult As PromptSelectionResult
        Dim NewSS As SelectionSet

        'now select object within the rectangle and build a drill blocks only layer - screen these out in the sheetpath algorithm
        Dim FoundDrillCircle = False
        Dim workDB As Database = HostApplicationServices.WorkingDatabase
        Dim workED As Editor = Application.DocumentManager.GetDocument(workDB).Editor

        Using workTrans As Transaction = workDB.TransactionManager.StartTransaction()

            If _HasDrillBlock Then
                NewSS = _DrillBlockSS
                If Not NewSS Is Nothing Then
                    If NewSS.Count > 0 Then
                        For i = 0 To NewSS.Count - 1
                            Dim objID As ObjectId
                            objID = NewSS.Item(i).ObjectId
                            Dim CircleOBJ As Circle = objID.GetObject(OpenMode.ForRead)
                            ' The layer is uppercased before comparing, so AggregateNumber must use
                            ' uppercase letters to match. For example, "TOOL_" & "7" matches a layer
                            ' named tool_7.
                            If CircleOBJ.Layer.ToUpper = "TOOL_" & AggregateNumber Then
                                DIAMETER = CircleOBJ.Diameter
                                ' The diameter is cached under the aggregate number. VB Collection
                                ' keys ignore case.
                                If Not _DrillDiameters.Contains(AggregateNumber) Then _DrillDiameters.Add(DIAMETER, AggregateNumber)
                                FoundDrillCircle = True
                                Exit For 'exit for loop of NewSS
                            End If
                        Next
                    End If
                End If
            End If

            If Not FoundDrillCircle Then 'using drill fence select if can't get circle off of object layer

                'determine spacial relationship between two heads -just needs to be relatively close
                Tool1 = _CurrentHead.Tools(_CurrentTool.Number)
                P1 = New Point3d(Tool1.X, Tool1.Y, 0) 'This is not the midpoint
                Tool2 = _CurrentHead.Tools(AggregateNumber)
                P2 = New Point3d(Tool2.X, Tool2.Y, 0)
                Dx = P2.X - P1.X
                Dy = P2.Y - P1.Y

                'find points to establish fence around drillpt. DrillPt is approximately in a center of the toolcluster - the drills are just too small to make out in the AutoCad dwg

                PDrill1 = New Point3d(DrillPt.X + Dx, DrillPt.Y + Dy, 0)
                ' The fence runs from DrillPt + D to DrillPt + 2D, where D is the offset from the
                ' current tool to the aggregate tool. For example, tools at (0,0) and (32,0) with
                ' DrillPt (100,50) give a fence from (132,50) to (164,50).
                PDrill2 = New Point3d(PDrill1.X + Dx, PDrill1.Y + Dy, 0)

                FencePts.Add(PDrill1)
                FencePts.Add(PDrill2)

                'copy drillPt to sample to other drill tool P1.Z
                PDrill3 = PDrill2

                sResult = workED.SelectFence(FencePts, oFilter)
                ' When nothing crosses the fence, DIAMETER stays the current tool's diameter and
                ' nothing is cached, so the next call searches again.
                If Not IsNothing(sResult.Value) Then
                    NewSS = sResult.Value
                    Dim ObjIDcol As New ObjectIdCollection(NewSS.GetObjectIds())
                    Dim AcadOBJ As Entity
                    For Each obj In ObjIDcol
                        Dim objID As ObjectId = obj
                        AcadOBJ = workTrans.GetObject(objID, OpenMode.ForRead)
                        If AcadOBJ.GetType().Name.ToUpper() = "CIRCLE" Then
                            Dim CircleOBJ As Circle = AcadOBJ
                            Dim PC As Point3d = CircleOBJ.Center

                            ' Only a circle centred within 0.01 of the far fence end is taken, as
                            ' (164,50) in the example above; Z is not compared.
                            If Math.Abs(PDrill3.X - PC.X) < 0.01 And Math.Abs(PDrill3.Y - PC.Y) < 0.01 Then
                                DIAMETER = CircleOBJ.Diameter
                                If Not _DrillDiameters.Contains(AggregateNumber) Then
                                    _DrillDiameters.Add(DIAMETER, AggregateNumber)
                                    ' Either branch ends the search; the first matching circle decides
                                    ' the diameter.
                                    Exit For 'from for loop
                                Else
                                    Exit For
                                End If

                            End If
                        End If
                    Next
                End If
            End If

            workTrans.Commit()
        End Using

        GetAggregateDiameter = DIAMETER

    End Function

    Private Sub GetDrillBlockSelectionSet()
        'gets a selection set of circles in TOOL_## layers and assigns to _DrillBlockSS
        DWG = Application.DocumentManager.MdiActiveDocument
        Dim docLock As DocumentLock = DWG.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, True)
        DB = DWG.Database
        ED = DWG.Editor
        TransMan = DWG.TransactionManager
        Trans = TransMan.StartTransaction()
        BT = DWG.Database.BlockTableId.GetObject(OpenMode.ForRead)
        BTR = BT(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForWrite)

        'first get selection set from model space
        Dim FilterList(3) As TypedValue
        ' Group code -4 marks the conditional operators that wrap the two tests.
        FilterList(0) = New TypedValue(DxfCode.Operator, "<AND")
        FilterList(1) = New TypedValue(DxfCode.Start, "CIRCLE")
        ' The wildcard matches every layer whose name begins with TOOL_.
        FilterList(2) = New TypedValue(DxfCode.LayerName, "TOOL_*")
        FilterList(3) = New TypedValue(DxfCode.Operator, "AND>")
        Dim oFilter As New SelectionFilter(FilterList)
        Dim sResult As PromptSelectionResult
        sResult = ED.SelectAll(oFilter)
        ' This only ever sets _HasDrillBlock to True; the caller resets it first.
        If Not sResult.Value Is Nothing Then
            _DrillBlockSS = sResult.Value
            _HasDrillBlock = True
        End If
        Trans.Commit()
        Trans.Dispose()
        TransMan.Dispose()
        docLock.Dispose()

    End Sub


    Private Function GetMachineInformation(MachineName As String) As MachineInformation

        Dim MSG As String = ""
        Dim LAXISDATA As String = ""
        Dim LAXISA As String() = Nothing
        _HasDrillBlock = False
        ' Both branches depend on this result. The XML path uses it later in GetAggregateDiameter,
        ' and the default machine builds its DrillBlock head from it.
        GetDrillBlockSelectionSet()

        ' MachineDir must end with a path separator. For example, "machines\" and "Saw1" give
        ' "machines\Saw1\Saw1.xml".
        Dim XMLfile As String = MachineDir & MachineName & "\" & MachineName & ".xml"

        Dim MachineInfo As New MachineInformation 'machine information structure
        Dim Lim As New MachineLim 'will hold machine limitations
        Dim MachHeads As New Collection, Head As New MachineHead

        'first check if this one has xml translator boolean capability to hold xmlcollection
        If File.Exists(XMLfile) Then
            Dim reader As XmlReader = XmlReader.Create(XMLfile)
            _NoXMLVersion = False
            MachineInfo.HasAdapter = False
            Dim InAxis As Boolean = False
            Dim InAxisData As Boolean
            Head = New MachineHead
            ' Axes and tools that appear before the first head element collect in this Machine
            ' pseudo-head.
            Head.Name = "Machine"
            Head.Axis = New Collection
            Head.Tools = New Collection
            Head.Z_Shift = 0
            Dim MachineHeadsToo As Boolean = True

            Try
                Using reader
                    While reader.Read()
                        If reader.IsStartElement() Then
                            Select Case reader.Name
                                Case "head"

                                    ' Each head element stores the head built so far, so the first
                                    ' one stores the Machine pseudo-head. Duplicate head names
                                    ' make Add throw, and the read returns Nothing.
                                    MachHeads.Add(Head, Head.Name)
                                    MachineHeadsToo = True
                                    Head = New MachineHead
                                    Head.Name = reader.GetAttribute("name")
                                    Head.Axis = New Collection
                                    Head.Tools = New Collection
                                    Head.Z_Shift = 0

                                Case "axis"

                                    ' A named head reading its first axis gets copies of every
                                    ' axis of the Machine pseudo-head, so later changes to this
                                    ' head leave Machine's axes untouched. An axis id the head
                                    ' repeats from that copied set makes Add throw, and the read
                                    ' returns Nothing.
                                    If Head.Name <> "Machine" And Head.Axis.Count = 0 And MachHeads.Contains("Machine") Then
                                        Dim currhead As MachineHead = MachHeads("Machine")
                                        For Each axisObj In currhead.Axis
                                            Dim currAxis As MachineAxis = axisObj
                                            Dim copyAxis As New MachineAxis
                                            copyAxis.Id = currAxis.Id
                                            copyAxis.minvalue = currAxis.minvalue
                                            copyAxis.maxvalue = currAxis.maxvalue
                                            copyAxis.initialvalue = currAxis.initialvalue
                                            copyAxis.X = currAxis.X
                                            copyAxis.Y = currAxis.Y
                                            copyAxis.Z = currAxis.Z
                                            Head.Axis.Add(copyAxis, copyAxis.Id)
                                        Next
                                    End If

                                    Dim axis As New MachineAxis
                                    axis.Id = reader.GetAttribute("id")
                                    ' CDbl parses with the current culture's decimal separator. A
                                    ' missing attribute is read as 0.
                                    axis.minvalue = CDbl(reader.GetAttribute("minvalue"))
                                    axis.maxvalue = CDbl(reader.GetAttribute("maxvalue"))
                                    axis.initialvalue = CDbl(reader.GetAttribute("initial_value"))
                                    axis.X = CDbl(reader.GetAttribute("x"))
                                    axis.Y = CDbl(reader.GetAttribute("y"))
                                    axis.Z = CDbl(reader.GetAttribute("z"))
                                    Head.Axis.Add(axis, axis.Id)
                                    InAxis = True
                                    InAxisData = False

                                Case "transform"
                                    'this assigns the drill center line to the drill transform data for proper y center line alignment

                                    If InAxis Then
                                        ' Every transform inside an axis needs an id attribute. A
                                        ' missing one makes ToUpper throw, and the read returns
                                        ' Nothing.
                                        If reader.GetAttribute("id").ToUpper.StartsWith("HEAD_ADAPTER") Then
                                            'if there is a head adapter, there may be a holder adapter
                                            MachineInfo.HasAdapter = True
                                        ElseIf reader.GetAttribute("id").ToUpper.StartsWith("HOLDER_TRANSFORM") Then
                                            If InAxisData And LAXISDATA <> "" Then
                                                ' Z_Shift is the absolute element 11 of the last
                                                ' non-holder transform read in this axis. The reset
                                                ' below means only the first holder after that
                                                ' transform gets it.
                                                Head.Z_Shift = Math.Abs(CDbl(LAXISA(11)))
                                            End If
                                            InAxisData = False
                                            'check to see if there is a holder adapter
                                            'this is transfromation x,y,z coordinates
                                            'assign drill to Y center
                                            Dim Tool As New MachineTool
                                            Dim tmp As String
                                            tmp = reader.GetAttribute("initialvalue")
                                            If tmp <> "" Then
                                                Dim LAXIS As String() = tmp.Split(",")
                                                ' The initialvalue list must hold at least 12
                                                ' comma-separated values. Fewer make the index
                                                ' throw, and the whole read returns Nothing.
                                                Tool.X = CDbl(LAXIS(3))
                                                Tool.Y = CDbl(LAXIS(7))
                                                Tool.Z = CDbl(LAXIS(11))
                                            Else
                                                Tool.X = 0
                                                Tool.Y = 0
                                                Tool.Z = 0
                                            End If
                                            Tool.Diameter = 0
                                            ' This consumes the next node. The tool is registered
                                            ' only when the next content node is a geometry
                                            ' element, whose name becomes the tool key. A repeated
                                            ' name makes Add throw, and the read returns Nothing.
                                            reader.Read()
                                            If reader.IsStartElement() Then
                                                If reader.Name = "geometry" Then
                                                    Tool.Number = reader.GetAttribute("name")
                                                    Head.Tools.Add(Tool, Tool.Number)
                                                End If
                                            End If
                                        Else
                                            ' A transform that is neither adapter nor holder is
                                            ' remembered, so that the next holder transform can
                                            ' take its Z value.
                                            InAxisData = True
                                            LAXISDATA = reader.GetAttribute("initialvalue")
                                            If LAXISDATA <> "" Then LAXISA = LAXISDATA.Split(",")
                                        End If
                                    End If

                            End Select

                        Else
                            ' Any end element named axis closes the axis. An empty element such as
                            ' <axis/> has no end node, so InAxis stays True past it.
                            If reader.Name = "axis" Then InAxis = False
                        End If
                    End While
                End Using
            Catch exc As Exception
                MsgBox("elvaRio:GetMachineInformation - Error in reading XML information.", vbCritical)
                ' Callers must handle Nothing when the XML cannot be read.
                GetMachineInformation = Nothing
                Exit Function
            End Try

            ' MachineHeadsToo is always True at this point, so the head open at the end of the
            ' file is always added.
            If MachineHeadsToo Then MachHeads.Add(Head, Head.Name) 'adds last head

            Head = MachHeads("Machine")
            ' The Machine pseudo-head stays only if tools were defined before or outside any head.
            ' When it stays, it is Item(1).
            If Head.Tools.Count = 0 Then MachHeads.Remove("Machine")

            'assign machine heads
            MachineInfo.MachineHeads = MachHeads

            'assign limits
            Head = MachHeads.Item(1) 'assume first value is a head with all axis
            For Each axisObj In Head.Axis
                Dim AXIS As MachineAxis = axisObj
                Select Case AXIS.Id.ToUpper
                    Case "X"
                        Lim.minX = AXIS.minvalue
                        Lim.maxX = AXIS.maxvalue
                    Case "Y"
                        Lim.minY = AXIS.minvalue
                        Lim.maxY = AXIS.maxvalue
                    Case "Z"
                        Lim.minZ = AXIS.minvalue
                        Lim.maxZ = AXIS.maxvalue
                End Select
            Next

            MachineInfo.MachineLimits = Lim

        Else 'if an xml file does not exist, then create a default machine with  - looks like most CNC machine are



            'set up two heads.  a toolholder and a toolholding block 
            MachineInfo.HasAdapter = True

            Head = New MachineHead
            Head.Name = "Main"
            Head.Axis = New Collection
            Head.Tools = New Collection
            Head.Z_Shift = 0

            'populate axis - accomodate fanuc lookahead errors by allowing some excessive extent on machine limits.  
            'the lookahead error are large radius around tool change points and only are a problem if the sections are small (< 1")

            Dim XAxis As New MachineAxis
            XAxis.Id = "X"
            ' These limits are set wide enough that the X, Y and Z ranges never restrict the
            ' default machine.
            XAxis.minvalue = -9999999.9
            XAxis.maxvalue = 9999999.9
            XAxis.initialvalue = 0
            Head.Axis.Add(XAxis, XAxis.Id)

            Dim YAxis As New MachineAxis
            YAxis.Id = "Y"
            YAxis.minvalue = -9999999.9
            YAxis.maxvalue = 9999999.9
            YAxis.initialvalue = 0
            Head.Axis.Add(YAxis, YAxis.Id)

            Dim ZAxis As New MachineAxis
            ZAxis.Id = "Z"
            ZAxis.minvalue = -9999999.9
            ZAxis.maxvalue = 9999999.9
            ZAxis.initialvalue = 0
            Head.Axis.Add(ZAxis, ZAxis.Id)

            'add two dummy tools
            Dim CutTool As New MachineTool
            CutTool.X = 0
            CutTool.Y = 0
            CutTool.Z = 0
            CutTool.Diameter = 1
            CutTool.Number = "Cut"
            Head.Tools.Add(CutTool, CutTool.Number)

            Dim DrillTool As New MachineTool
            DrillTool.X = 0
            DrillTool.Y = 0
            DrillTool.Z = 0
            DrillTool.Diameter = 1
            DrillTool.Number = "Drill"
            Head.Tools.Add(DrillTool, DrillTool.Number)

            MachHeads.Add(Head, Head.Name)
            MachineInfo.MachineHeads = MachHeads

            'generate head drill block head
            If _HasDrillBlock Then
                Dim SS As SelectionSet = _DrillBlockSS
                If Not SS Is Nothing Then
                    If SS.Count > 0 Then

                        Head = New MachineHead
                        Head.Name = "DrillBlock"
                        Head.Axis = New Collection
                        Head.Tools = New Collection
                        Head.Z_Shift = 0

                        'populate axis - accomodate fanuc lookahead errors by allowing some excessive extent on machine limits.  
                        'the lookahead error are large radius around tool change points and only are a problem if the sections are small (< 1")

                        Dim DBXAxis As New MachineAxis
                        DBXAxis.Id = "X"
                        DBXAxis.minvalue = -9999999.9
                        DBXAxis.maxvalue = 9999999.9
                        DBXAxis.initialvalue = 0
                        Head.Axis.Add(DBXAxis, DBXAxis.Id)

                        Dim DBYAxis As New MachineAxis
                        DBYAxis.Id = "Y"
                        DBYAxis.minvalue = -9999999.9
                        DBYAxis.maxvalue = 9999999.9
                        DBYAxis.initialvalue = 0
                        Head.Axis.Add(DBYAxis, DBYAxis.Id)

                        Dim DBZAxis As New MachineAxis
                        DBZAxis.Id = "Z"
                        DBZAxis.minvalue = -9999999.9
                        DBZAxis.maxvalue = 9999999.9
                        DBZAxis.initialvalue = 0
                        Head.Axis.Add(DBZAxis, DBZAxis.Id)

                        'get all circles with layers starling with TOOL_ - only select the first item in layer becuase all the drills are aligned with the current head
                        'currently axis A is 0 so no point transforms are required.
                        DWG = Application.DocumentManager.MdiActiveDocument
                        Dim docLock As DocumentLock = DWG.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, True)
                        DB = DWG.Database
                        ED = DWG.Editor
                        TransMan = DWG.TransactionManager
                        Trans = TransMan.StartTransaction()
                        ' Only the first circle found on each TOOL_ layer becomes a tool. Later
                        ' circles on the same layer are skipped by the Contains check.
                        For idx = 0 To SS.Count - 1
                            Dim OBJ As SelectedObject = SS(idx)
                            Dim holderCircle As Circle = Trans.GetObject(OBJ.ObjectId, OpenMode.ForRead)
                            Dim DrillBlockTool As New MachineTool
                            With holderCircle
                                DrillBlockTool.X = .Center.X
                                DrillBlockTool.Y = .Center.Y
                                DrillBlockTool.Z = .Center.Z
                                DrillBlockTool.Diameter = .Radius * 2
                                ' This drops the five-character "TOOL_" prefix, so layer TOOL_12
                                ' gives tool number "12". That number is the key
                                ' GetAggregateDiameter looks up.
                                DrillBlockTool.Number = .Layer.Substring(5)
                            End With
                            If Not Head.Tools.Contains(DrillBlockTool.Number) Then Head.Tools.Add(DrillBlockTool, DrillBlockTool.Number)
                        Next
                        Trans.Commit()
                        Trans.Dispose()
                        docLock.Dispose()
                        ' DrillBlock is added after Main, so Item(1), used for the limits below,
                        ' stays Main.
                        MachHeads.Add(Head, Head.Name)
                        MachineInfo.MachineHeads = MachHeads
                    End If
                End If

            End If


            'assign limits
            Head = MachHeads.Item(1) 'assume first value is a head with all axis
            For Each axisObj In Head.Axis
                Dim AXIS As MachineAxis = axisObj
                Select Case AXIS.Id.ToUpper
                    Case "X"
                        Lim.minX = AXIS.minvalue
                        Lim.maxX = AXIS.maxvalue
                    Case "Y"
                        Lim.minY = AXIS.minvalue
                        Lim.maxY = AXIS.maxvalue
                    Case "Z"
                        Lim.minZ = AXIS.minvalue
                        Lim.maxZ = AXIS.maxvalue
                End Select
            Next

            MachineInfo.MachineLimits = Lim
            ' With this flag set, GetAggregateDiameter reads diameters from the head's tools
            ' instead of searching the drawing.
            _NoXMLVersion = True
        End If

        'return value
        GetMachineInformation = MachineInfo

    End Function

End Class
