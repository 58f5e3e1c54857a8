' Collects CL statements handed over from AutoLISP, and on close turns them into MW_CL text lines,
' writes them to a .cl file and exports stock and workpiece solids as STL files. Each elvaRio call
' appends one ZalrelioCLData record to _ZalrelioCLDataCol, and elvaRio_Close must come afterwards.
' Close runs Build_MW_CLData, which converts the records into _MWCLDataCol, then writes the .cl
' file, the stock STL and the batch output. SelectStockWorkPiece prompts for stock and workpiece
' solids and hands them to STLOUT_Stock and STLOUT_WorkPiece. The shift vector that STLOUT_Stock
' returns ByRef is reused for the workpiece, so both STL files share one frame.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports System.Text
Imports System.IO

Partial Public Class elvaRio

    ''' <summary>
    ''' AutoLISP entry point that stores one CL statement per call. Returns T (5021) on success and
    ''' nil (5019) when the arguments cannot be read; statements are only kept in memory until
    ''' elvaRio_Close.
    ''' </summary>
    <LispFunction("elvaRio")>
    Public Function elvaRio(ByVal LispArgs As ResultBuffer) As ResultBuffer

        ' lineCode is passed to GetCLData and ends up as the stored record's code.
        Dim lineCode As Integer
        Dim args As Array
        Dim result As ResultBuffer
        Dim inx As Integer
        Dim NCCode As Collection = Nothing
        Dim value As Object = Nothing

        ' Starts as T; only the Catch below swaps it for nil.
        result = New ResultBuffer(New TypedValue() {New TypedValue(LispDataType.T_atom)})

        ' Collect all the CL data statements in order
        Try
            args = LispArgs.AsArray
            Dim var As TypedValue = args.GetValue(0)
            ' The type of the first argument decides the layout. ListBegin means an NC code list
            ' comes first, read by GetNCCode from index 0, and the CL data follows it. T_atom
            ' means there is no NC code and the data starts at index 1, after the leading T. Any
            ' other type leaves value Nothing, so the call fails.
            Select Case var.TypeCode
                Case LispDataType.ListBegin
                    inx = 0
                    NCCode = GetNCCode(args, inx)
                    value = GetCLData(args, inx, lineCode)
                Case LispDataType.T_atom
                    inx = 1
                    NCCode = Nothing
                    value = GetCLData(args, inx, lineCode)
                Case Else
                    value = Nothing
            End Select
        Catch ex As System.Exception
            ' When the Try fails before value is assigned, value stays Nothing, so the check below
            ' shows the message a second time and returns nil.
            MsgBox("Cutsim Error:  Cannot read CL data.", MsgBoxStyle.Critical)
            result = New ResultBuffer(New TypedValue() {New TypedValue(LispDataType.Nil)})
        End Try

        If Not IsNothing(value) Then
            ' Records are kept in call order, and Build_MW_CLData converts them in that same
            ' order.
            Dim zalrelioCLDataLine As New ZalrelioCLData
            zalrelioCLDataLine.code = lineCode
            zalrelioCLDataLine.nccode = NCCode
            zalrelioCLDataLine.cldata = value
            _ZalrelioCLDataCol.Add(zalrelioCLDataLine)
        Else
            MsgBox("Cutsim Error:  Cannot read CL data.", MsgBoxStyle.Critical)
            Return New ResultBuffer(New TypedValue() {New TypedValue(LispDataType.Nil)})
        End If

        Return result

    End Function

    ''' <summary>
    ''' Runs the output steps in a fixed order and returns nil at the first one that fails: build
    ''' the MW lines, write the .cl file, then write the stock STL. Only after those succeed does it
    ''' create the batch file and, when FromSurfCut is set, the SurfCut data.
    ''' </summary>
    <LispFunction("elvaRio_Close")>
    Public Function elvaRio_Close(ByVal LispArgs As ResultBuffer) As ResultBuffer

        'Program Variables
        Dim result As ResultBuffer = New ResultBuffer(New TypedValue() {New TypedValue(LispDataType.T_atom)})

        Build_MW_CLData()
        ' Build_MW_CLData sets _MWCLDataCol to Nothing when it throws, so Nothing here means the
        ' build failed, while a count of zero means nothing was produced.
        If IsNothing(_MWCLDataCol) Then
            MsgBox("elvaRio_Close - Error no simulation information developed.", MsgBoxStyle.Information)
            Return New ResultBuffer(New TypedValue() {New TypedValue(LispDataType.Nil)})
        End If
        If _MWCLDataCol.Count <= 0 Then
            MsgBox("elvaRio_Close - Error no simulation information developed.", MsgBoxStyle.Information)
            Return New ResultBuffer(New TypedValue() {New TypedValue(LispDataType.Nil)})
        End If
        If Not Create_MW_CLData() Then
            MsgBox("elvaRio_Close - Error no simulation information developed.", MsgBoxStyle.Information)
            Return New ResultBuffer(New TypedValue() {New TypedValue(LispDataType.Nil)})
        End If
        If Not CreateStock_STL() Then
            MsgBox("elvaRio_Close - Error no simulation information developed.", MsgBoxStyle.Information)
            Return New ResultBuffer(New TypedValue() {New TypedValue(LispDataType.Nil)})
        End If

        ' The results of these last two calls are not checked, so T is returned once the STL step
        ' has succeeded.
        Create_MW_BAT()
        If FromSurfCut Then Create_SurfCut_Data()

        Return result

    End Function

    ''' <summary>
    ''' Picks stock and workpiece in two transactions: the first covers the stock prompt and the
    ''' NC_CUT layer, and the second covers the workpiece prompt, the automatic stock box and the
    ''' STL export. Only 3DSOLID entities can be selected.
    ''' </summary>
    Private Sub SelectStockWorkPiece()

        Dim acadDb As Database = HostApplicationServices.WorkingDatabase
        Dim edit As Editor = Application.DocumentManager.GetDocument(acadDb).Editor

        Dim workStock As Solid3d = Nothing
        Dim workWorkPiece As Solid3d = Nothing
        Dim Filter(0) As TypedValue
        Filter(0) = New TypedValue(DxfCode.Start, "3DSOLID")
        Dim SelectionFilter As SelectionFilter = New SelectionFilter(Filter)
        Dim objId As ObjectId
        Dim objectStock As Entity = Nothing
        Dim objectWP As Entity = Nothing
        Dim trans As Transaction
        Dim transStock As Vector3d
        Dim continueUntilAccepted As Boolean
        Dim translatedStock As Boolean = False

        ' HIGHLIGHT set to 1 makes the Highlight calls below visible while the user decides
        ' whether to accept a pick.
        Application.SetSystemVariable("HIGHLIGHT", 1)

        ' Old STL files are deleted first, so a file from an earlier run cannot remain when no
        ' solid is chosen this time.
        If File.Exists(_FileLoc & _FileName & "_wp.stl") Then
            File.Delete(_FileLoc & _FileName & "_wp.stl")
        End If
        If File.Exists(_FileLoc & _FileName & "_sk.stl") Then
            File.Delete(_FileLoc & _FileName & "_sk.stl")
        End If

        trans = acadDb.TransactionManager.StartTransaction
        Dim selectionoptions As New PromptSelectionOptions
        continueUntilAccepted = True
        Do While continueUntilAccepted

            selectionoptions.MessageForAdding = "Pick a Solid for Stock <ENTER for No Stock>: "
            selectionoptions.SingleOnly = True
            Dim psr As PromptSelectionResult = edit.GetSelection(selectionoptions, SelectionFilter)
            ' psr.Value is Nothing when the user presses Enter or cancels, which ends the loop
            ' without choosing a stock solid.
            If IsNothing(psr.Value) Then
                continueUntilAccepted = False
            Else
                objectStock = psr.Value(0).ObjectId.GetObject(OpenMode.ForWrite)
                objectStock.Highlight()
                ' An answer starting with N in any case re-prompts. Any other OK answer, including
                ' an empty one, accepts the pick. A non-OK status, such as Esc, ends the loop with
                ' no stock.
                Dim answer As PromptResult = edit.GetString("Accept(<Yes>/No): ")
                If answer.Status = PromptStatus.OK Then
                    If answer.StringResult.ToUpper.StartsWith("N") Then
                        objectStock.Unhighlight()
                    Else
                        objectStock.Unhighlight()
                        objId = psr.Value.GetObjectIds(0)
                        workStock = CType(trans.GetObject(objId, OpenMode.ForWrite), Solid3d)
                        _StockDefined = True
                        continueUntilAccepted = False
                    End If
                Else
                    objectStock.Unhighlight()
                    _StockDefined = False
                    continueUntilAccepted = False
                End If
            End If

        Loop
        ' The accepted stock is hidden while the workpiece is picked and made visible again
        ' further down. Without stock, the NC_CUT layer is turned on instead.
        If _StockDefined Then
            objectStock.Visible = False
        Else
            Dim layTblEnumerator As SymbolTableEnumerator

            Dim layTbl = CType(trans.GetObject(acadDb.LayerTableId, OpenMode.ForRead), LayerTable)
            layTblEnumerator = layTbl.GetEnumerator
            While layTblEnumerator.MoveNext
                Dim layTblRec = CType(layTblEnumerator.Current.GetObject(OpenMode.ForWrite), LayerTableRecord)
                ' Names are upper-cased, so NC_CUT matches in any case. The loop stops at the
                ' first match and changes nothing if the layer is already on.
                If layTblRec.Name.ToUpper = "NC_CUT" Then
                    If Not layTblRec.IsOff Then Exit While
                    layTblRec.IsOff = False
                    Exit While
                End If
            End While
        End If

        trans.Commit()
        trans.Dispose()

        trans = acadDb.TransactionManager.StartTransaction
        selectionoptions = New PromptSelectionOptions

        Dim bt As BlockTable = CType(trans.GetObject(acadDb.BlockTableId, OpenMode.ForRead), BlockTable)
        Dim btr As BlockTableRecord = CType(bt(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForWrite), BlockTableRecord)

        ' The workpiece prompt runs only when stock was accepted or FromSurfCut is set; otherwise
        ' no STL is written.
        If _StockDefined Or FromSurfCut Then
            continueUntilAccepted = True
            Do While continueUntilAccepted

                selectionoptions.MessageForAdding = "Pick a Solid for Work Piece <ENTER for No WorkPiece>: "
                selectionoptions.SingleOnly = True
                Dim psr As PromptSelectionResult = edit.GetSelection(selectionoptions, SelectionFilter)
                If IsNothing(psr.Value) Then
                    _WorkPieceDefined = False
                    continueUntilAccepted = False
                Else
                    objectWP = psr.Value(0).ObjectId.GetObject(OpenMode.ForWrite)
                    objectWP.Highlight()
                    Dim answer As PromptResult = edit.GetString("Accept(<Yes>/No): ")
                    If answer.Status = PromptStatus.OK Then
                        If answer.StringResult.ToUpper.StartsWith("N") Then
                            objectWP.Unhighlight()
                        Else
                            objectWP.Unhighlight()
                            objId = psr.Value.GetObjectIds(0)
                            workWorkPiece = CType(trans.GetObject(objId, OpenMode.ForWrite), Solid3d)
                            _WorkPieceDefined = True
                            continueUntilAccepted = False
                        End If
                    Else
                        objectWP.Unhighlight()
                        _WorkPieceDefined = False
                        continueUntilAccepted = False
                    End If
                End If

            Loop
            If _StockDefined Then
                ' objectStock was opened under the first, already committed transaction, so it is
                ' opened again here before it is made visible.
                objectStock = trans.GetObject(objectStock.Id, OpenMode.ForWrite)
                objectStock.Visible = True
            End If

            ' With a workpiece but no stock, a box the size of the workpiece's bounds is built.
            ' For bounds (10,5,0) to (60,35,20), the box is 50×30×20. The translation is the
            ' bounds minimum minus the box's own extents minimum, which moves the box corner onto
            ' (10,5,0).
            If Not _StockDefined And _WorkPieceDefined Then
                'Automatically create stock because of no stock defined
                Dim minpt, maxpt As Point3d
                Dim extent As Extents3d = objectWP.Bounds.Value
                minpt = extent.MinPoint
                maxpt = extent.MaxPoint
                Dim objextent As Extents3d
                workStock = New Solid3d()
                workStock.CreateBox(Math.Abs(maxpt.X - minpt.X), Math.Abs(maxpt.Y - minpt.Y), Math.Abs(maxpt.Z - minpt.Z))
                btr.AppendEntity(workStock)
                trans.AddNewlyCreatedDBObject(workStock, True)
                workStock = trans.GetObject(workStock.Id, OpenMode.ForWrite)
                objextent = workStock.MassProperties.Extents
                Dim ptMin As Point3d = objextent.MinPoint
                transStock = New Vector3d(minpt.X - ptMin.X, minpt.Y - ptMin.Y, minpt.Z - ptMin.Z)
                Dim stockMatrix As Matrix3d = Matrix3d.Displacement(transStock)
                workStock.TransformBy(stockMatrix)
                _StockDefined = True
                ' translatedStock marks the box as temporary, so it is erased once the workpiece
                ' STL has been written.
                translatedStock = True
            End If

            Dim layTblEnumerator As SymbolTableEnumerator

            Dim layTbl = CType(trans.GetObject(acadDb.LayerTableId, OpenMode.ForRead), LayerTable)
            layTblEnumerator = layTbl.GetEnumerator
            While layTblEnumerator.MoveNext
                Dim layTblRec = CType(layTblEnumerator.Current.GetObject(OpenMode.ForWrite), LayerTableRecord)
                If layTblRec.Name.ToUpper = "NC_CUT" Then
                    If Not layTblRec.IsOff Then Exit While
                    layTblRec.IsOff = False
                    Exit While
                End If
            End While

            edit.WriteMessage(vbCrLf & "Developing Stock/Workpiece information...")
            edit.Regen()

        End If

        ' transStock is passed ByRef, and STLOUT_Stock overwrites it with its own shift on every
        ' call. The workpiece is therefore moved by that shift, not by the box translation above.
        If _StockDefined Then
            STLOUT_Stock(workStock, transStock)
        End If
        ' The workpiece file is written only when stock exists as well, because it needs the
        ' stock's shift.
        If _StockDefined And _WorkPieceDefined Then
            STLOUT_WorkPiece(workWorkPiece, transStock)
            If translatedStock Then workStock.Erase()
        End If

        trans.Commit()
        trans.Dispose()

        Return

    End Sub

    ''' <summary>
    ''' Moves the solid so that no coordinate of its extents minimum is negative, writes the STL
    ''' file, then moves it back. For a minimum of (-5,2,-3), vec3D is (5,0,3), _ORIGIN is (-5,0,-3)
    ''' and the dimensions are the shifted extents. When no coordinate is negative, _XDIM, _YDIM,
    ''' _ZDIM and _ORIGIN are left as they were and vec3D is zero.
    ''' </summary>
    Private Sub STLOUT_Stock(ByVal sol As Solid3d, ByRef vec3D As Vector3d)

        'Program Variables
        Dim trans As Transaction
        Dim objextent As Extents3d
        Dim ptMin, ptMax As Point3d
        Dim displacementMatrix As Matrix3d
        Dim Xaxis, Yaxis, Zaxis As Double
        Dim stockSuffix As String

        trans = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
        sol = trans.GetObject(sol.Id, OpenMode.ForWrite)
        objextent = sol.MassProperties.Extents
        ptMin = objextent.MinPoint
        ptMax = objextent.MaxPoint
        If ptMin.X < 0 Or ptMin.Y < 0 Or ptMin.Z < 0 Then
            If ptMin.X < 0 Then
                Xaxis = -ptMin.X
            Else
                Xaxis = 0
            End If
            If ptMin.Y < 0 Then
                Yaxis = -ptMin.Y
            Else
                Yaxis = 0
            End If
            If ptMin.Z < 0 Then
                Zaxis = -ptMin.Z
            Else
                Zaxis = 0
            End If
            vec3D = New Vector3d(Xaxis, Yaxis, Zaxis)
            displacementMatrix = Matrix3d.Displacement(vec3D)
            sol.TransformBy(displacementMatrix)
            objextent = sol.MassProperties.Extents
            ptMin = objextent.MinPoint
            ptMax = objextent.MaxPoint
            _XDIM = Math.Abs(ptMax.X - ptMin.X)
            _YDIM = Math.Abs(ptMax.Y - ptMin.Y)
            _ZDIM = Math.Abs(ptMax.Z - ptMin.Z)
            _ORIGIN = New Point3d(-Xaxis, -Yaxis, -Zaxis)
        Else
            'Create this preventive measure so that its easy code
            'to essentially reverse the vector which gets the object
            'back to its original passed position.
            vec3D = New Vector3d(0, 0, 0)
            displacementMatrix = Matrix3d.Displacement(vec3D)
        End If

        stockSuffix = ""
        ' With FromSurfCut the file gets the _sk suffix, the same name deleted in
        ' SelectStockWorkPiece; otherwise it uses the plain file name.
        If FromSurfCut Then stockSuffix = "_sk"

        ' Forward slashes become backslashes before the path is built; the workpiece and .cl
        ' writers do the same.
        _FileLoc = _FileLoc.Replace("/", "\")
        sol.StlOut(_FileLoc & _FileName & stockSuffix & ".stl", False)

        'reverse the displacement so you don't have to make a new drawing.
        sol.TransformBy(displacementMatrix.Inverse)
        trans.Commit()
        trans.Dispose()

    End Sub

    ''' <summary>
    ''' Writes the workpiece as an STL file, shifted by the stock's shift vec3D so that the two
    ''' files line up; the stock's dimensions and origin stay as the stock set them.
    ''' </summary>
    Private Sub STLOUT_WorkPiece(ByVal sol As Solid3d, ByVal vec3D As Vector3d)

        'Program Variables
        Dim trans As Transaction
        Dim displacementMatrix As Matrix3d

        DB = HostApplicationServices.WorkingDatabase
        trans = DB.TransactionManager.StartTransaction
        sol = trans.GetObject(sol.Id, OpenMode.ForWrite)
        displacementMatrix = Matrix3d.Displacement(vec3D)
        ' The stock's shift is applied here so the workpiece file lands in the same frame as the
        ' stock file; the inverse afterwards puts the drawing back.
        sol.TransformBy(displacementMatrix)

        _FileLoc = _FileLoc.Replace("/", "\")
        sol.StlOut(_FileLoc & _FileName & "_wp.stl", False)
        'reverse the displacement so you don't have to make a new drawing.
        sol.TransformBy(displacementMatrix.Inverse)
        trans.Commit()
        trans.Dispose()

    End Sub

    ''' <summary>
    ''' Writes _MWCLDataCol to &lt;_FileLoc&gt;&lt;_FileName&gt;.cl, one entry per line, dropping a
    ''' final newline and trailing spaces. For example, "MW_OP_END  " followed by a newline is
    ''' written as "MW_OP_END". Any exception, such as a bad path, shows a message and returns
    ''' False.
    ''' </summary>
    Private Function Create_MW_CLData() As Boolean

        'Program variables
        Dim Line As String

        Try

            _FileLoc = _FileLoc.Replace("/", "\")
            Using SW As New StreamWriter(_FileLoc & _FileName & ".cl")

                For Each Line In _MWCLDataCol
                    If Line.EndsWith(Environment.NewLine) Then
                        Line = Line.Remove(Line.LastIndexOf(Environment.NewLine))
                    End If
                    SW.WriteLine(Line.TrimEnd)
                Next

            End Using

        Catch ex As System.Exception

            MsgBox("elvaRio:Create_MW_CLData - Error in creating mw_CL data file.", MsgBoxStyle.Critical)
            Return False

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Converts each stored CL record into MW lines by its runtime type. It then closes cut
    ''' compensation, returns the rotary axes to the head's initial values when needed, and ends
    ''' with MW_OP_END. Any exception leaves _MWCLDataCol set to Nothing.
    ''' </summary>
    Private Sub Build_MW_CLData()

        'Program variables
        Dim type As String
        Dim clData As ZalrelioCLData
        Dim SB2 As StringBuilder = New StringBuilder

        Try

            ' Missing machine information is turned into an exception, so it ends in the Catch and
            ' marks the build as failed.
            If IsNothing(_MachineInformation) Then
                Throw New System.Exception
            End If

            ' _ZalrelioCLDataInx counts from 1 and tracks the position of the record being
            ' converted.
            _ZalrelioCLDataInx = 1
            For Each obj In _ZalrelioCLDataCol

                clData = obj
                ' The runtime type name is upper-cased before matching. An unknown type shows a
                ' message and leaves the loop, but the closing steps below still run and the build
                ' is not marked as failed.
                type = clData.cldata.GetType.Name.ToUpper
                Select Case type
                    Case "CLPOINT"
                        CL_Point_to_MW(clData)
                    Case "CLTEXT"
                        CL_Text_to_MW(clData)
                    Case "CL2DPOLYLINE"
                        CL_2DPolyline_to_MW(clData)
                    Case "CL3DPOLYLINE"
                        CL_3DPolyline_to_MW(clData)
                    Case Else
                        MsgBox("elvaRio:Build_MW_CLData - Error in building mw_CL data.", MsgBoxStyle.Critical)
                        Exit For
                End Select

                _ZalrelioCLDataInx = _ZalrelioCLDataInx + 1

            Next

            'Added here for cut comp off statement when cut comp
            'over AAXIS motions (non AAxis control option)
            If _CutCompOn And _CutCompInProgress Then
                ' Checking _LastCutCompOutput stops a second MW_CC_STOP from being added when one
                ' was already the last cut compensation output.
                If Not _LastCutCompOutput.StartsWith("MW_CC_STOP") Then
                    _MWCLDataCol.Add("MW_CC_STOP")
                    _LastCutCompOutput = "MW_CC_STOP"
                End If
            End If

            Dim A_Axis As Double = 0
            Dim B_Axis As Double = 0
            Dim C_Axis As Double = 0
            ' Collects the current head's initial A, B and C values; an axis the head lacks stays
            ' 0.
            For Each headAxis As MachineAxis In _CurrentHead.Axis
                Select Case headAxis.ID
                    Case "A"
                        A_Axis = headAxis.initialvalue
                    Case "B"
                        B_Axis = headAxis.initialvalue
                    Case "C"
                        C_Axis = headAxis.initialvalue
                End Select
            Next

            ' When the current rotary position differs from the head's initial values, and the
            ' head name contains neither DRILL nor SAW, a rapid MW_RELMOVE is added. It keeps the
            ' last point and restores the initial angles; for example, _Aaxis 90 with initial A 0
            ' produces this move.
            If (_Aaxis <> A_Axis Or _Baxis <> B_Axis Or _Caxis <> C_Axis) And Not _CurrentHead.Name.ToUpper.Contains("DRILL") And Not _CurrentHead.Name.ToUpper.Contains("SAW") Then

                SB2 = New StringBuilder(SB2.Length)
                mw_Motion(SB2,
                "MW_RELMOVE",
                _LastPt.X, _LastPt.Y, _LastPt.Z,
                A_Axis, B_Axis, C_Axis, 0)

                SB2.Append("F" & _RapidRate & " ")
                SB2.Append("BLK" & _Zero & _BlkNumber)
                ' The " # " marker is appended only when _DisplayCLOnly is off.
                If Not _DisplayCLOnly Then SB2.Append(" # ")

                _MWCLDataCol.Add(SB2.ToString)
                ' This move is recorded as the last move, with the current motion mode.
                lastMove = SB2.ToString
                lastMoveType = _MotionMode

            End If

            ' A cut compensation still in progress gets a closing MW_CC_STOP unless the entry at
            ' index Count already holds one. The cut compensation state is then cleared so no
            ' later build starts with it set.
            If _CutCompInProgress Then
                If _
                    _MWCLDataCol.Item(_MWCLDataCol.Count) <> "MW_CC_STOP" Then
                    _MWCLDataCol.Add("MW_CC_STOP")
                End If
                _LastCutCompOutput = ""
                _CutComp = ""
                _CutCompInProgress = False
            End If

            ' MW_OP_END is the final line of every build that reaches this point.
            _MWCLDataCol.Add("MW_OP_END")

            If _InPlanView Then
                ChangeView()
            End If

        Catch ex As System.Exception

            ' Nothing is the failure signal that elvaRio_Close checks for right after the build.
            _MWCLDataCol = Nothing
            MsgBox("elvaRio:Build_MW_CLData - Error in building mw_CL data.", MsgBoxStyle.Critical)

        End Try

    End Sub

End Class
