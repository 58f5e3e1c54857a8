' Turns a tool's simulation block, or its stored definition, into the text lines of a tool
' definition, and sizes the stock block. BuildToolDefUsingSimBlk either copies the tool's
' ready-made lines or loads the tool's block and collects its lightweight polylines. It then picks
' them by lowest start Y as cutting part, non-cutting part, arbor and holder, and hands each one
' to CreateToolDef. CreateToolDef writes one section, either as a profile of points and arcs or,
' when given no polyline, as a single default line, and moves the shared Y origin to the end of
' each profile so the next section starts there. All lines go into _MWCLDataCol in holder, arbor,
' cutting, non-cutting order, followed by tolerance and length compensation, while DefineStock
' separately sets _Stock's size and origin.
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.ApplicationServices.Preferences
Imports Autodesk.AutoCAD.ApplicationServices.Services
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.Styles
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Publishing
Imports Autodesk.AutoCAD.Runtime

Partial Public Class elvaRio

    ''' <summary>
    ''' Returns True when lines were added to _MWCLDataCol, and False when the block cannot be found
    ''' or loaded, holds no polylines, or a profile section fails. On the block path nothing is
    ''' added before the final copy of colFull, so a False result leaves _MWCLDataCol untouched.
    ''' </summary>
    Private Function BuildToolDefUsingSimBlk(ByRef tool As MWTool) As Boolean

        Dim str As String
        Dim bToolDef As Boolean

        Dim sFullPath As String = ""

        ' A stored definition takes priority: its lines are passed through unchanged and the
        ' simulation block is never opened.
        If tool.ToolDefinition.Count > 0 Then

            For Each str In tool.ToolDefinition
                _MWCLDataCol.Add(str)
            Next

            bToolDef = True
        Else

            Dim acCurDb As Database = HostApplicationServices.WorkingDatabase
            Dim acDoc As Document = Core.Application.DocumentManager.GetDocument(acCurDb)


            Dim ent As Entity
            Dim acPoly As Polyline
            Dim PolyEnts As New Collection

            Using activeTransaction As Transaction = acCurDb.TransactionManager.StartTransaction()

                Dim blockTable As BlockTable = CType(acDoc.Database.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)

                ' When the block is not yet in the drawing, its drawing file is looked up by block
                ' name in a fixed tools folder; if FindFile throws, bToolDef becomes False and the
                ' function returns False.
                If blockTable.Has(tool.ToolSimBlockName) = False Then

                    bToolDef = True

                    Try
                        sFullPath = HostApplicationServices.Current.FindFile("C:\Users\Public\Documents\BraviNor.Com\CutSim\Tools\" & tool.ToolSimBlockName & ".dwg", acCurDb, FindFileHint.Default)
                    Catch ex As System.Exception
                        bToolDef = False
                    End Try


                    If bToolDef Then
                        sFullPath = sFullPath.Replace("\", "/")

                        Try

                            ' The drawing is read into a side database with no document, then
                            ' inserted into the current drawing as a block definition named after
                            ' the tool; the side database is disposed when the Using ends.
                            Using db1 As New Database(False, True)
                                db1.ReadDwgFile(sFullPath, FileShare.Read, False, "")
                                acDoc.Database.Insert(tool.ToolSimBlockName, db1, False)
                            End Using

                        Catch ex As System.Exception
                            ' The transaction is committed on every early exit; the Using ends it.
                            activeTransaction.Commit()
                            BuildToolDefUsingSimBlk = False
                            Exit Function
                        End Try
                    Else
                        activeTransaction.Commit()
                        BuildToolDefUsingSimBlk = False
                        Exit Function
                    End If
                End If


                ' The block is looked up by name the same way whether it already existed or was
                ' just inserted.
                Dim curr_blockTblRec As BlockTableRecord = CType(blockTable(tool.ToolSimBlockName).GetObject(OpenMode.ForRead), BlockTableRecord)
                Dim curr_BlkTblRecs_Entities As BlockTableRecordEnumerator = curr_blockTblRec.GetEnumerator()


                Do While curr_BlkTblRecs_Entities.MoveNext()

                    ' Entities are opened for write because ReverseCurve may change them; the
                    ' Commit below keeps any reversal in the block definition itself.
                    ent = CType(curr_BlkTblRecs_Entities.Current.GetObject(OpenMode.ForWrite), Entity)


                    ' Comparing the type name with "POLYLINE" matches only the lightweight
                    ' Polyline class; Polyline2d, Polyline3d and every other entity type have
                    ' other names and are skipped.
                    If ent.GetType.Name.ToUpper = "POLYLINE" Then
                        acPoly = CType(ent, Polyline)

                        ' Orients each profile bottom-up so its start point is its lower end,
                        ' which the lowest-start-Y searches and CreateToolDef rely on; a polyline
                        ' from Y 5 to Y 2 is reversed to run from 2 to 5.
                        If acPoly.StartPoint.Y > acPoly.EndPoint.Y Then
                            acPoly.ReverseCurve()
                        End If

                        PolyEnts.Add(acPoly)
                    End If
                Loop


                activeTransaction.Commit()
            End Using


            If PolyEnts.Count = 0 Then
                BuildToolDefUsingSimBlk = False
                Exit Function
            Else

                Dim colHold As New Collection
                Dim colSpR As New Collection
                Dim colArb As New Collection
                Dim colCut As New Collection
                Dim colFull As New Collection
                Dim bAdapterDef As Boolean
                Dim iCt As Integer
                Dim dShaft As Double
                Dim iCutEnd As Integer

                bAdapterDef = False

                ' dShaft starts as a sentinel above any expected Y; the strict comparison keeps
                ' the earlier polyline on ties, and iCutEnd ends as the 1-based Collection index
                ' of the lowest start.
                dShaft = 99999999

                For iCt = 1 To PolyEnts.Count
                    acPoly = CType(PolyEnts(iCt), Polyline)

                    If acPoly.StartPoint.Y < dShaft Then
                        dShaft = acPoly.StartPoint.Y
                        iCutEnd = iCt
                    End If
                Next

                ' The lowest profile is the cutting part, and its start point is the zero for
                ' every section: X stays fixed, while dYorig is advanced by each CreateToolDef
                ' call through its ByRef parameter.
                acPoly = CType(PolyEnts(iCutEnd), Polyline)

                Dim dXorig As Double
                Dim dYorig As Double
                Dim dAdapterLen As Double
                Dim dCutLen As Double
                Dim dNCutLen As Double
                Dim dARBLen As Double
                Dim dHOLDLen As Double

                dXorig = acPoly.StartPoint.X
                dYorig = acPoly.StartPoint.Y

                ' With an adapter, the cutting part's height plus 0.875 must not exceed the head's
                ' Z_Shift; a height of 2 with Z_Shift 2.5 gives 2.875 and is rejected.
                If _MachineInformation.HasAdapter Then
                    dAdapterLen = acPoly.EndPoint.Y - dYorig
                    If dAdapterLen + 0.875 > _CurrentHead.Z_Shift Then
                        BuildToolDefUsingSimBlk = False
                        Exit Function
                    End If
                End If
                ' On return dCutLen holds the cutting profile's height and dYorig holds its end Y.
                colCut = CreateToolDef("MW_TOOL_CUT_PART_DEF", acPoly, tool, dCutLen, dXorig, dYorig, 0)

                If colCut.Count = 0 Then
                    BuildToolDefUsingSimBlk = False
                    Exit Function
                End If


                ' Removing by index shifts the later indices, which is why each following search
                ' runs again over what remains.
                PolyEnts.Remove(iCutEnd)

                If _MachineInformation.HasAdapter Then

                    dAdapterLen = 0

                    ' With an adapter, if the remaining profiles together span more than 100 in Y,
                    ' they are not used for the non-cutting part and arbor, which get default
                    ' lines instead; the holder still takes PolyEnts(1) if any remain.
                    For Each acPoly In PolyEnts
                        dAdapterLen = dAdapterLen + (Math.Abs(acPoly.StartPoint.Y - acPoly.EndPoint.Y))
                    Next
                    If dAdapterLen > 100 Then
                        bAdapterDef = True
                    End If

                End If

                ' The next lowest remaining profile becomes the non-cutting part; with none left,
                ' a default line built from the tool diameter is used.
                If PolyEnts.Count = 0 Or bAdapterDef Then
                    colSpR = CreateToolDef("MW_TOOL_NON_CUT_PART_DEF", Nothing, tool, dNCutLen, dXorig, dYorig, 0)
                Else

                    dShaft = 99999999
                    For iCt = 1 To PolyEnts.Count
                        acPoly = CType(PolyEnts(iCt), Polyline)

                        If acPoly.StartPoint.Y < dShaft Then
                            dShaft = acPoly.StartPoint.Y
                            iCutEnd = iCt
                        End If
                    Next

                    acPoly = CType(PolyEnts(iCutEnd), Polyline)
                    colSpR = CreateToolDef("MW_TOOL_NON_CUT_PART_DEF", acPoly, tool, dNCutLen, dXorig, dYorig, 0)

                    If colSpR.Count = 0 Then
                        BuildToolDefUsingSimBlk = False
                        Exit Function
                    End If

                    PolyEnts.Remove(iCutEnd)

                End If

                ' Same selection for the arbor, from the profiles left after the non-cutting part
                ' was removed.
                If PolyEnts.Count = 0 Or bAdapterDef Then
                    colArb = CreateToolDef("MW_TOOL_ARB_DEF", Nothing, tool, dARBLen, dXorig, dYorig, 0)
                Else

                    dShaft = 99999999
                    For iCt = 1 To PolyEnts.Count
                        acPoly = CType(PolyEnts(iCt), Polyline)

                        If acPoly.StartPoint.Y < dShaft Then
                            dShaft = acPoly.StartPoint.Y
                            iCutEnd = iCt
                        End If
                    Next

                    acPoly = CType(PolyEnts(iCutEnd), Polyline)
                    colArb = CreateToolDef("MW_TOOL_ARB_DEF", acPoly, tool, dARBLen, dXorig, dYorig, 0)

                    If colArb.Count = 0 Then
                        BuildToolDefUsingSimBlk = False
                        Exit Function
                    End If

                    PolyEnts.Remove(iCutEnd)
                End If


                ' With no profile left, the holder gets a default line and receives the other
                ' three lengths as currentLength, so under an adapter it fills the rest of
                ' Z_Shift. Otherwise it takes the first remaining profile in collection order, not
                ' the lowest, and any further polylines are ignored.
                If PolyEnts.Count = 0 Then
                    colHold = CreateToolDef("MW_TOOL_HLD_DEF", Nothing, tool, dHOLDLen, dXorig, dYorig, dCutLen + dARBLen + dNCutLen)
                Else

                    acPoly = CType(PolyEnts(1), Polyline)
                    colHold = CreateToolDef("MW_TOOL_HLD_DEF", acPoly, tool, dHOLDLen, dXorig, dYorig, 0)

                    If colHold.Count = 0 Then
                        BuildToolDefUsingSimBlk = False
                        Exit Function
                    End If
                    PolyEnts.Remove(1)
                End If

                Dim toolpt As String

                ' Sections are written holder, arbor, cutting, non-cutting, which differs from the
                ' order in which they were built.
                For Each toolpt In colHold
                    colFull.Add(toolpt)
                Next
                For Each toolpt In colArb
                    colFull.Add(toolpt)
                Next
                For Each toolpt In colCut
                    colFull.Add(toolpt)
                Next
                For Each toolpt In colSpR
                    colFull.Add(toolpt)
                Next

                colFull.Add("MW_TOOL_PROFILE_CHORDAL_TOL " & FormatNumber(_Tol, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False))

                ' Length compensation is Z_Shift with an adapter, otherwise the sum of the four
                ' section lengths; cut 1.5, non-cut 1.0, arbor 0.5 and holder 2.0 give 5.0.
                If _MachineInformation.HasAdapter Then
                    colFull.Add("MW_TOOL_LEN_COMPENSATION " & FormatNumber(_CurrentHead.Z_Shift, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    colFull.Add("MW_TOOL_LEN_COMPENSATION " & FormatNumber((dHOLDLen + dARBLen + dCutLen + dNCutLen), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False))
                End If

                For Each str In colFull
                    _MWCLDataCol.Add(str)
                Next

                bToolDef = True
            End If

        End If

        BuildToolDefUsingSimBlk = bToolDef

    End Function

    ''' <summary>
    ''' Returns the lines for one section, or an empty collection after an exception. length and
    ''' Yorigin are written back to the caller, and currentLength is only used for a default holder
    ''' under an adapter.
    ''' </summary>
    Private Function CreateToolDef(sTyp As String, obj As Object, tool As MWTool, ByRef length As Double, Xorigin As Double, ByRef Yorigin As Double, currentLength As Double) As Collection

        CreateToolDef = New Collection
        Dim sLine As String = ""
        Dim b As Integer
        Dim d As Double
        Dim toolPoly As Polyline

        Dim pt1, pt2, VertexCenter, Vertex2 As Point2d
        Dim bulge, r As Double
        Dim cw As Boolean

        Dim vertex1 As Point2d
        Dim dist As Double


        Try

            ' With no profile, one line is written: the keyword, the diameter (scaled by
            ' _HolderFactor or _ArborFactor for holder and arbor), 0.0, the same diameter, and a
            ' fixed length. A type name matching none of the three checks yields an empty
            ' collection.
            If IsNothing(obj) Then
                d = tool.Diameter

                If sTyp.Contains("HLD_DEF") Then

                    ' The default holder is 0.5 units long; with an adapter it is Z_Shift minus
                    ' currentLength instead, so Z_Shift 6 with 4.5 already used gives 1.5.
                    length = (0.5) * _Units

                    If _MachineInformation.HasAdapter Then
                        length = _CurrentHead.Z_Shift - currentLength
                    End If

                    sLine = "MW_TOOL_HLD_DEF " & FormatNumber(d * _HolderFactor, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & "0.0 " & FormatNumber(d * _HolderFactor, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber(length, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    CreateToolDef.Add(sLine)
                End If

                If sTyp.Contains("ARB_DEF") Then
                    ' (2 - 1.75) gives a default arbor length of 0.25 units, e.g. 0.25 when _Units
                    ' is 1.
                    length = (2 - 1.75) * _Units

                    sLine = "MW_TOOL_ARB_DEF " & FormatNumber(d * _ArborFactor, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & "0.0 " & FormatNumber(d * _ArborFactor, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber(length, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    CreateToolDef.Add(sLine)
                End If

                If sTyp.Contains("NON_CUT") Then

                    ' (2 - 1.875) gives a default non-cutting length of 0.125 units.
                    length = (2 - 1.875) * _Units

                    sLine = "MW_TOOL_NON_CUT_PART_DEF " & FormatNumber(d, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & "0.0 " & FormatNumber(d, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber(length, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    CreateToolDef.Add(sLine)

                End If
            Else
                toolPoly = CType(obj, Polyline)
                ' The section keyword stands alone on the first line, followed by MW_POINT and
                ' MW_ARC lines for the profile.
                CreateToolDef.Add(sTyp)

                ' Length is measured from the incoming Yorigin (the previous section's end, or the
                ' cutting part's own start), so a gap below this profile counts toward it; a
                ' previous end at 1.5 and a profile from 1.6 to 3.0 give 1.5.
                length = Math.Abs(toolPoly.EndPoint.Y - Yorigin)

                ' Segments 0 to NumberOfVertices-2 are the open polyline's segments, and a closing
                ' segment is not written. Each segment writes its end point, and its start point
                ' is written only for the first segment, so no point repeats.
                For b = 0 To toolPoly.NumberOfVertices - 2
                    bulge = toolPoly.GetBulgeAt(b)
                    If bulge = 0 Then
                        pt1 = toolPoly.GetLineSegment2dAt(b).StartPoint
                        pt2 = toolPoly.GetLineSegment2dAt(b).EndPoint
                        If b = 0 Then
                            ' X is written as twice the offset from the tool axis at Xorigin,
                            ' turning a radius into a diameter: X 2.25 with the axis at 2 gives
                            ' 0.5; Y is relative to Yorigin.
                            sLine = "MW_POINT " & FormatNumber((pt1.X - Xorigin) * 2, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber((pt1.Y - Yorigin), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            CreateToolDef.Add(sLine)
                        End If
                        sLine = "MW_POINT " & FormatNumber((pt2.X - Xorigin) * 2, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber((pt2.Y - Yorigin), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        CreateToolDef.Add(sLine)
                    Else
                        pt1 = toolPoly.GetArcSegment2dAt(b).StartPoint
                        pt2 = toolPoly.GetArcSegment2dAt(b).EndPoint
                        VertexCenter = toolPoly.GetArcSegment2dAt(b).Center
                        r = toolPoly.GetArcSegment2dAt(b).Radius
                        cw = toolPoly.GetArcSegment2dAt(b).IsClockWise

                        ' A bulge magnitude of 1 or more means the arc spans at least half a
                        ' circle. Such an arc is written as two arcs joined at vertex1, its
                        ' midpoint (pt1 turned about the centre by half the sweep, 2 atan(bulge)),
                        ' and the second arc then starts from vertex1.
                        If Math.Abs(bulge) = 1 Or Math.Abs(bulge) > 1 Then
                            Dim RotVector As Vector2d = VertexCenter.GetVectorTo(pt1)
                            Dim Rotangle As Double = RotVector.Angle + 2 * Math.Atan(bulge)
                            vertex1 = New Point2d(VertexCenter.X + r * Math.Cos(Rotangle), VertexCenter.Y + r * Math.Sin(Rotangle))
                            Vertex2 = New Point2d((pt1.X + vertex1.X) / 2, (pt1.Y + vertex1.Y) / 2)
                            ' dist is the sagitta of the first half-arc, the radius minus the
                            ' distance from the centre to that half's chord midpoint, negated when
                            ' the arc is clockwise.
                            dist = Math.Abs(r - VertexCenter.GetDistanceTo(Vertex2))

                            If cw Then
                                dist = -dist
                            End If

                            If b = 0 Then
                                sLine = "MW_POINT " & FormatNumber((pt1.X - Xorigin) * 2, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber((pt1.Y - Yorigin), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                CreateToolDef.Add(sLine)
                            End If

                            sLine = "MW_ARC " & FormatNumber((pt1.X - Xorigin) * 2, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber((pt1.Y - Yorigin), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " "
                            sLine = sLine & FormatNumber((vertex1.X - Xorigin) * 2, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber((vertex1.Y - Yorigin), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " "
                            sLine = sLine & FormatNumber(dist, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            CreateToolDef.Add(sLine)

                            sLine = "MW_POINT " & FormatNumber((vertex1.X - Xorigin) * 2, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber((vertex1.Y - Yorigin), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            CreateToolDef.Add(sLine)
                            pt1 = vertex1
                        End If

                        ' Sagitta of the arc from pt1 (or from vertex1 after a split) to pt2. For
                        ' a quarter circle of radius 1, the chord midpoint lies 0.7071 from the
                        ' centre, giving 0.2929, so a split half circle writes two arcs of 0.2929
                        ' r each.
                        Vertex2 = New Point2d((pt1.X + pt2.X) / 2, (pt1.Y + pt2.Y) / 2)
                        dist = Math.Abs(r - VertexCenter.GetDistanceTo(Vertex2))

                        If cw Then
                            dist = -dist
                        End If

                        ' The first segment's start point is written here only when the split
                        ' branch has not already written it.
                        If b = 0 And Math.Abs(bulge) < 1 Then
                            sLine = "MW_POINT " & FormatNumber((pt1.X - Xorigin) * 2, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber((pt1.Y - Yorigin), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            CreateToolDef.Add(sLine)
                        End If
                        sLine = "MW_ARC " & FormatNumber((pt1.X - Xorigin) * 2, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber((pt1.Y - Yorigin), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " "
                        sLine = sLine & FormatNumber((pt2.X - Xorigin) * 2, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber((pt2.Y - Yorigin), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " "
                        sLine = sLine & FormatNumber(dist, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        CreateToolDef.Add(sLine)

                        sLine = "MW_POINT " & FormatNumber((pt2.X - Xorigin) * 2, _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False) & " " & FormatNumber((pt2.Y - Yorigin), _Decs, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        CreateToolDef.Add(sLine)

                    End If
                Next

                ' Moves the caller's Y origin to this profile's end so the next section is
                ' measured from there; the default branch leaves it unchanged.
                Yorigin = toolPoly.EndPoint.Y

            End If

            Exit Function
        Catch ex As System.Exception
            MsgBox("elvaRio:CreateToolDef - Error in creating Shaped Tool.", MsgBoxStyle.Critical)
            CreateToolDef.Clear()
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Sets _Stock length, width, thickness and origin from the part extents (_minX.._maxZ), the
    ''' requested _XDIM, _YDIM and _ZDIM, _StockDefined and _InAutomation.
    ''' </summary>
    Private Sub DefineStock()

        Dim dlenMin As Double
        Dim dwidMin As Double
        Dim dthickMin As Double

        ' The minimum stock is the part extent plus one unit in X and Y; the minimum thickness is
        ' the absolute value of _minZ.
        dlenMin = Math.Abs(_maxX - _minX) + (1 * _Units)
        dwidMin = Math.Abs(_maxY - _minY) + (1 * _Units)
        dthickMin = Math.Abs(_minZ)

        ' A zero _XDIM means the minimum is used, and a larger value, or any value in automation,
        ' is used as its absolute value. A smaller request is replaced by the minimum unless stock
        ' was already defined, so an _XDIM of 8 against a minimum of 11 becomes 11 only while
        ' _StockDefined is False.
        If _XDIM = 0 Then
            _Stock.Length = dlenMin
        ElseIf _XDIM > dlenMin Or _InAutomation Then
            _Stock.Length = Math.Abs(_XDIM)
        ElseIf Not _StockDefined Then
            _Stock.Length = dlenMin
        Else
            _Stock.Length = Math.Abs(_XDIM)
        End If

        ' Width follows the same rules with _YDIM and the Y minimum.
        If _YDIM = 0 Then
            _Stock.Width = dwidMin
        ElseIf _YDIM > dwidMin Or _InAutomation Then
            _Stock.Width = Math.Abs(_YDIM)
        ElseIf Not _StockDefined Then
            _Stock.Width = dwidMin
        Else
            _Stock.Width = Math.Abs(_YDIM)
        End If

        ' Thickness has no minimum check: any nonzero _ZDIM is used as its absolute value, even if
        ' thinner than the part depth.
        If _ZDIM = 0 Then
            _Stock.Thickness = dthickMin
        Else
            _Stock.Thickness = Math.Abs(_ZDIM)
        End If

        'X min/max gets set from part, origin is "corner", in some cases some fudge factor is needed

        If _XDIM = 0 Then
            ' The automatic corner sits one unit below _minX and _minY at Z 0, and the length adds
            ' only one unit, so the whole margin is on the low side: _minX 0 and _maxX 10 give a
            ' length of 11 spanning -1 to 10. The choice depends on _XDIM alone, even when _YDIM
            ' is nonzero.
            _Stock.origin = New Point3d(_minX - (1 * _Units), _minY - (1 * _Units), 0)
        Else
            ' A nonzero _XDIM takes the origin from _ORIGIN component by component.
            _Stock.origin = New Point3d(_ORIGIN.X, _ORIGIN.Y, _ORIGIN.Z)
        End If

    End Sub

End Class
