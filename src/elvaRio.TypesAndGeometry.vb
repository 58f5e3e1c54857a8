' Defines the structures that hold cutter-location (CL) data, machine limits, stock and tool
' records, and decodes one 3D polyline from a LISP argument array into a CL3DPolyline. The decoder
' walks the array with a shared ByRef index, so each call leaves the index at the next entity for
' the caller to continue. While decoding, it widens the class-wide extents _minX through _maxZ.
' The file also looks up an entity's normal and layer from a hex handle, and provides 2D arc
' helpers built on the AutoCAD bulge convention (bulge = tan(sweep/4), positive for
' counterclockwise). Among these helpers, Bulge3pts, CenterPt and PtToPtArc rely on Angle2Points
' and Distance.
Imports System
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Security.AccessControl
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports adsk = Autodesk.AutoCAD
Imports System.Math

Partial Public Class elvaRio
#Region "Old CL Format Data Structures"
    Public Structure CLLine
        Dim strpt As Point3d
        Dim endpt As Point3d
        Dim deltaX As Double
        Dim deltaY As Double
        Dim deltaZ As Double
        Dim len As Double 'overall length of CL Line
        Dim xdata As Collection
    End Structure

    Public Structure CLArc
        Dim strpt As Point3d
        Dim endpt As Point3d
        Dim cenpt As Point3d
        Dim radius As Double
        Dim bulge As Double
        Dim sweep As Double
        Dim len As Double 'arc length of CL Arc
        Dim layer As String
        Dim xdata As Collection
    End Structure

    Public Structure CLText
        Dim pt As Point3d
        Dim text As String
        Dim layer As String
        Dim xdata As Collection
    End Structure

    Public Structure CL2DPolyline
        Dim segments As Collection
        Dim normal As Vector3d
        Dim layer As String
        Dim xdata As Collection
    End Structure

#End Region

#Region "New CL Data Definations"

    ' The cut-block tool-type codes: 24 is the taper mill (its geometry starts with the taper
    ' angle) and 31 the drill (its point angle defaults to 118).
    Public Enum MillType
        Taper_Mill = 24
        Drill = 31
    End Enum

    Public Structure SurfCutDataStruc
        Dim WorkPieceDefined As Boolean
        Dim FileLoc As String
        Dim FileName As String
        Dim metric As Boolean
    End Structure

    Public Structure CutBlkData
        Dim ToolNumber As String
        Dim ToolDiameter As Double
        Dim ToolTipAngle As Double
        Dim ToolCornerRadius As Double
        Dim ToolLength As Double
        Dim ToolName As String
        Dim ToolRadiusComp As Integer
        Dim ToolSimBlockName As String
        Dim ToolAggregateToolNumbers As List(Of String)
        Dim normal As Point3d
        Dim strpt As Point3d
        Dim endpt As Point3d
        Dim ToolType As Integer
        Dim ToolTaperAngle As Double
        Dim ToolCornerRadiusType As String
        Dim ToolFluteLength As Double
        Dim ToolShoulderLength As Double
        Dim CutDepth As Double
    End Structure

    ''' <summary>
    ''' CL_3DPolyline_to_CL fills pts with one CLPoint per decoded list entry, in order. It sets
    ''' layer to the entity's layer text and xdata to the tool extended data that follows the vertex
    ''' list, or Nothing when that slot is nil.
    ''' </summary>
    Public Structure CL3DPolyline
        Dim pts As Collection
        Dim layer As String
        Dim xdata As Collection
    End Structure

    Public Structure ZalrelioCLData
        Dim code As Integer
        Dim nccode As Collection
        Dim cldata As Object
    End Structure

    Public Structure MachineLim
        Dim minX As Double
        Dim maxX As Double
        Dim minY As Double
        Dim maxY As Double
        Dim minZ As Double
        Dim maxZ As Double
    End Structure

    Public Structure Stock
        Dim Length As Double
        Dim Width As Double
        Dim Thickness As Double
        Dim origin As Point3d
    End Structure

    Public Structure MachineInformation
        Dim MachineLimits As MachineLim
        Dim MachineHeads As Collection
        Dim HasAdapter As Boolean
    End Structure

    Public Structure MachineHead
        Dim Name As String
        Dim Axis As Collection
        Dim Tools As Collection
        Dim Z_Shift As Double
    End Structure

    Public Structure MachineAxis
        Dim ID As String
        Dim minvalue As Double
        Dim maxvalue As Double
        Dim initialvalue As Double
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
    End Structure

    Public Structure MachineTool
        Dim Number As String
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim Diameter As Double
    End Structure

    Public Structure MWTool
        Dim Number As String
        Dim Diameter As Double
        Dim TipAngle As Double
        Dim CornerRadius As Double
        Dim Length As Double
        Dim Description As String
        Dim ToolComp As Integer
        Dim ToolSimBlockName As String
        Dim ToolAggregateToolNumbers As List(Of String)
        Dim ToolDefinition As Collection
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim XOffset As Double
        Dim YOffset As Double
        Dim ZOffset As Double
        Dim ToolType As Integer
        Dim TaperAngle As Double
        Dim CornerRadiusType As String
        Dim FluteLength As Double
        Dim ShoulderLength As Double
    End Structure

    ''' <summary>
    ''' A class rather than a structure, so a Collection holds references to these. xdata is the
    ''' vertex's NCPOLARIS_POST data, Nothing, or, on the end point of a closed polyline, a one-item
    ''' collection holding "CLOSED".
    ''' </summary>
    Public Class CLPoint
        Public pt As Point3d
        Public layer As String
        Public xdata As Collection
    End Class
#End Region

#Region "Old CLData Read"

#End Region

#Region "New CLData Read"
    ''' <summary>
    ''' Decodes one polyline from NetArgs, an array of TypedValue items, starting at inx. Because
    ''' inx is ByRef, the caller resumes from wherever this leaves it. Expected layout: three
    ''' leading items; then per vertex a ListBegin, a point, and either a nil plus one more item, or
    ''' nine items followed by an optional app-name block. After the vertices come the tool xdata
    ''' slot, the layer text and three trailing items. On any exception it shows a message box and
    ''' returns an empty polyline, with inx left where decoding stopped.
    ''' </summary>
    Private Function CL_3DPolyline_to_CL(ByRef NetArgs As System.Array, ByRef inx As Integer) As CL3DPolyline
        Dim TC As Short
        Dim tmpCL As New CL3DPolyline
        Dim tmpPtData As CLPoint
        Dim CLData As New Collection
        Dim pt As Point3d
        Dim NC_Layer As String = ""
        Dim XData As Collection = Nothing
        Dim Tool_XData As Collection = Nothing
        ' Per-entity extents start at large sentinels so the first vertex replaces them. They are
        ' merged into the shared extents only after the layer is known.
        Dim minX As Double = 99999999
        Dim minY As Double = 99999999
        Dim minZ As Double = 99999999
        Dim maxX As Double = -9999999
        Dim maxY As Double = -99999999
        Dim maxZ As Double = -99999999
        Try
            inx += 3 'move to vertex data
            Dim TypedVal As TypedValue = NetArgs.GetValue(inx)
            TC = TypedVal.TypeCode
            ' The vertex loop continues only while the item at inx is a ListBegin; any other type
            ' code ends the list.
            While TC = LispDataType.ListBegin 'loop as long as there are vertxes
                inx += 1
                TypedVal = NetArgs.GetValue(inx)
                TC = TypedVal.TypeCode
                ' Only a point item sets pt and XData; the bounding-box and add steps below run
                ' for every list entry.
                If TC = LispDataType.Point3d Then 'vertex
                    pt = CType(TypedVal.Value, Point3d)
                    inx += 1
                    TypedVal = NetArgs.GetValue(inx)
                    TC = TypedVal.TypeCode
                    If TC <> LispDataType.Nil Then
                        ' Resetting first means a vertex whose app block is not NCPOLARIS_POST
                        ' carries Nothing rather than the previous vertex's data.
                        XData = Nothing
                        inx += 9 'skip the vertex data
                        TypedVal = NetArgs.GetValue(inx)
                        TC = TypedVal.TypeCode
                        If TC = DxfCode.ExtendedDataRegAppName Then  'Application Extension Data
                            ' Upper-casing makes the application-name match case-insensitive.
                            If CStr(TypedVal.Value).ToUpper = "NCPOLARIS_POST" Then
                                XData = GetXdataFromCLData(NetArgs, inx)
                            End If
                        End If
                    Else
                        XData = Nothing
                        inx += 2 'move 2 past the 5019 code
                    End If
                End If

                ' The entity's own bounding box grows over every added vertex, including Z.
                If pt.X < minX Then minX = pt.X
                If pt.X > maxX Then maxX = pt.X
                If pt.Y < minY Then minY = pt.Y
                If pt.Y > maxY Then maxY = pt.Y
                If pt.Z < minZ Then minZ = pt.Z
                If pt.Z > maxZ Then maxZ = pt.Z
                tmpPtData = New CLPoint
                tmpPtData.pt = pt
                tmpPtData.xdata = XData
                CLData.Add(tmpPtData)
                'increment to the next vertex
                TypedVal = NetArgs.GetValue(inx)
                TC = TypedVal.TypeCode
            End While

            'handle close and duplicate polylines
            If CLData.Count > 3 Then
                Dim firstPtData, prevPtData As CLPoint
                Dim start_pt, end_pt, pt3 As Point3d
                Dim tmpCL2 As New Collection

                ' Collection indices are 1-based, so items 1, Count-1 and Count are the first,
                ' second-to-last and last vertex. When the last two lie within 0.00001 times
                ' _Units, the duplicate is dropped and replaced by a copy of the first point
                ' tagged "CLOSED". For example, A,B,C,D,D becomes A,B,C,D,A with the final A
                ' marked. This runs only when there are more than three entries.
                firstPtData = CLData(1)
                prevPtData = CLData(CLData.Count - 1)
                Dim lastPtData As CLPoint = CLData(CLData.Count)
                start_pt = firstPtData.pt
                end_pt = prevPtData.pt
                pt3 = lastPtData.pt

                tmpCL2.Add("CLOSED")
                If end_pt.DistanceTo(pt3) < (0.00001 * _Units) Then
                    CLData.Remove(CLData.Count())

                    tmpPtData = New CLPoint
                    tmpPtData.pt = start_pt
                    tmpPtData.xdata = tmpCL2
                    CLData.Add(tmpPtData)
                End If

            End If
            ' The tool xdata slot uses the same nil/non-nil layout as a vertex, but its nil case
            ' skips one item fewer before the shared increment below.
            inx += 1
            TypedVal = NetArgs.GetValue(inx)
            TC = TypedVal.TypeCode
            If TC <> LispDataType.Nil Then
                inx += 9 'skip the vertex data
                TypedVal = NetArgs.GetValue(inx)
                TC = TypedVal.TypeCode
                If TC = DxfCode.ExtendedDataRegAppName Then  'Application Extension Data
                    If CStr(TypedVal.Value).ToUpper = "NCPOLARIS_POST" Then
                        Tool_XData = GetXdataFromCLData(NetArgs, inx)
                    End If
                End If
            Else
                Tool_XData = Nothing
                inx += 1 'move past the 5019 code
            End If
            inx += 1
            TypedVal = NetArgs.GetValue(inx)
            TC = TypedVal.TypeCode
            ' If the item here is not text, NC_Layer stays "", which still counts toward the
            ' extents below.
            If TC = LispDataType.Text Then 'layer
                NC_Layer = CStr(TypedVal.Value)
            End If
            inx += 3 'jump ahead to next ENTITY data


            ' Entities on layers starting with NC_INDEX, in any case, leave the shared extents
            ' untouched; every other layer widens them.
            If Not NC_Layer.ToUpper.StartsWith("NC_INDEX") Then
                If minX < _minX Then _minX = minX
                If maxX > _maxX Then _maxX = maxX
                If minY < _minY Then _minY = minY
                If maxY > _maxY Then _maxY = maxY
                If minZ < _minZ Then _minZ = minZ
                If maxZ > _maxZ Then _maxZ = maxZ
            End If

            tmpCL = New CL3DPolyline
            tmpCL.pts = CLData
            tmpCL.layer = NC_Layer
            tmpCL.xdata = Tool_XData

        Catch ex As Exception
            ' A default structure has pts, layer and xdata all Nothing, so callers must allow for
            ' that after a failed decode.
            tmpCL = New CL3DPolyline
            MsgBox("elvaRio:CL_3DPolyline - Error in decoding CL data.", vbCritical)
        End Try
        CL_3DPolyline_to_CL = tmpCL
    End Function
#End Region


#Region "Generate CL_Data From Poly Curve"


    ''' <summary>
    ''' Parses the handle as hexadecimal; Convert.ToInt64 throws on text that is not valid hex. It
    ''' then opens the entity read-only and returns its ECS Z axis, which is the normal of a planar
    ''' entity. The entity's layer is written back through the ByRef argument. GetObjectId is called
    ''' with createIfNotFound False, so an unknown handle is not created.
    ''' </summary>
    Private Function GetNormalUsingHandle(ByRef handle As String, ByRef layer As String) As Vector3d
        GetNormalUsingHandle = New Vector3d()
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor
        Dim db As Database = doc.Database
        Dim handleLng As Long = Convert.ToInt64(handle, 16)
        Dim objectHandler As New Handle(handleLng)
        Dim objId As ObjectId = db.GetObjectId(False, objectHandler, 0)
        Using tr As Transaction = doc.TransactionManager.StartTransaction()
            Dim ent As Entity = DirectCast(tr.GetObject(objId, OpenMode.ForRead), Entity)
            GetNormalUsingHandle = ent.Ecs.CoordinateSystem3d.Zaxis
            layer = ent.Layer
            tr.Commit()
        End Using

    End Function

#End Region


#Region "General Math Routines"

    ''' <summary>
    ''' Returns the bulge of the arc from pt1 to pt3 that passes through pt2, using XY only.
    ''' Example: pt1 (1,0), pt2 (0,1), pt3 (-1,0). The chord d is 2 and the included angle is 7π/4 −
    ''' 5π/4 = π/2, so r = 1. The base angles oarc1 and oarc2 are each π/4, so arc = π/2 and the
    ''' bulge is tan(π/4) = 1, a counterclockwise semicircle.
    ''' </summary>
    Public Function Bulge3pts(ByVal pt1 As Point3d, ByVal pt2 As Point3d, ByVal pt3 As Point3d) As Double

        Dim d As Double = Distance(pt1.X, pt1.Y, pt3.X, pt3.Y)
        Dim IncludedAngle As Double = Angle2Points(pt2.X, pt2.Y, pt1.X, pt1.Y) - Angle2Points(pt2.X, pt2.Y, pt3.X, pt3.Y)
        ' Law of sines: chord = 2R·sin(inscribed angle). The sign of r comes from the raw angle
        ' difference and sets the sign of the result.
        Dim r As Double = d / (2.0 * Sin(IncludedAngle))
        Dim iarc As Double = Asin(d / (2.0 * r))
        ' oarc1 and oarc2 are the triangle's angles at pt1 and pt3, folded into [0, π]. Their sum
        ' is π minus the angle at pt2, which is half the sweep, so Tan(arc/2) equals tan(sweep/4).
        Dim oarc1 As Double = Abs(Angle2Points(pt1.X, pt1.Y, pt3.X, pt3.Y) - Angle2Points(pt1.X, pt1.Y, pt2.X, pt2.Y))
        If oarc1 > PI Then oarc1 = Abs(oarc1 - 2 * PI)
        Dim oarc2 As Double = Abs(Angle2Points(pt3.X, pt3.Y, pt1.X, pt1.Y) - Angle2Points(pt3.X, pt3.Y, pt2.X, pt2.Y))
        If oarc2 > PI Then oarc2 = Abs(oarc2 - 2 * PI)
        Dim arc As Double = oarc1 + oarc2
        Bulge3pts = Tan(2.0 * arc / 4.0)
        If r < 0.0 Then Bulge3pts = -Bulge3pts
    End Function

    ''' <summary>
    ''' Returns the centre of a bulged segment: the chord midpoint moved along the chord's left
    ''' normal by ((1/b − b)/2)/2 times the chord length. Example: (1,0) to (−1,0) with bulge 1
    ''' gives an offset of 0, so the centre is (0,0). The bulge must be non-zero. Z is taken from
    ''' pt2.
    ''' </summary>
    Public Function CenterPt(ByVal pt1 As Point3d, ByVal bulge As Double, ByVal pt2 As Point3d) As Point3d
        Dim tmp1 As Double = (1.0 / bulge) - bulge
        Dim tmp2 As Double = tmp1 / 2.0
        Dim X1 As Double = pt1.X
        Dim Y1 As Double = pt1.Y
        Dim X2 As Double = pt2.X
        Dim Y2 As Double = pt2.Y
        Dim X As Double = (((X1 + X2) + ((Y2 - Y1) * tmp2 * -1.0)) / 2.0)
        Dim Y As Double = ((Y1 + Y2) + ((X2 - X1) * tmp2)) / 2.0
        Dim Z As Double = pt2.Z
        CenterPt = New Point3d(X, Y, Z)
    End Function

    ''' <summary>
    ''' Returns the direction from (x1,y1) to (X2,Y2) in radians, in [0, 2π), counterclockwise from
    ''' +X. Differences under 1e-8 snap to an axis. Coincident points give 1.5π because dy is not
    ''' positive. Example: dx = −1, dy = −1 lands in the last branch, giving π + π/4.
    ''' </summary>
    Public Function Angle2Points(ByVal x1 As Double, ByVal y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As Double
        Dim radians As Double

        Dim dx As Double = X2 - x1
        Dim dy As Double = Y2 - y1
        If Abs(dx) < 0.00000001 Then
            If dy > 0 Then
                radians = 0.5 * PI
            Else
                radians = 1.5 * PI
            End If
        ElseIf Abs(dy) < 0.00000001 Then
            If dx > 0 Then
                radians = 0.0
            Else
                radians = PI
            End If
        ElseIf dx > 0 And dy > 0 Then
            radians = Abs(Atan(dy / dx))
        ElseIf dx > 0 And dy < 0 Then
            radians = 2 * PI - Abs(Atan(dy / dx))
        ElseIf dx < 0 And dy > 0 Then
            radians = PI - Abs(Atan(dy / dx))
        Else
            radians = PI + Abs(Atan(dy / dx))
        End If

        Angle2Points = radians
    End Function

    ''' <summary>
    ''' Plain planar distance; any Z values are not involved.
    ''' </summary>
    Public Function Distance(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As Double
        Distance = Math.Sqrt((X1 - X2) * (X1 - X2) + (Y1 - Y2) * (Y1 - Y2))
    End Function

    ''' <summary>
    ''' Tessellates the bulged segment from apt1 to apt2 into points no further than arctol from the
    ''' true arc, all at apt1's Z. The centre uses the same formula as CenterPt, and a zero bulge
    ''' has no defined centre. Returns qnum + 1 points, with the first and last equal to the input
    ''' end points in XY.
    ''' </summary>
    Public Function PtToPtArc(ByVal apt1 As Point3d, ByVal apt2 As Point3d, ByVal Bulge As Double, ByVal arctol As Double) As Collection
        Dim apt(2) As Double
        Dim pstart(2) As Double
        Dim i As Integer
        Dim tinc As Double
        Dim aincrement As Double
        Dim qxc As Double
        Dim qyc As Double
        Dim qrad As Double
        Dim qinc As Double
        Dim qnum As Integer
        Dim qang As Double
        Dim arclen As Double
        Dim sweep As Double
        Dim arcpspace(,) As Double 'works with whole array 
        apt(0) = apt1.X
        apt(1) = apt1.Y
        apt(2) = apt1.Z
        pstart(0) = apt2.X
        pstart(1) = apt2.Y
        Dim qx1 As Double = apt(0)
        Dim qx2 As Double = pstart(0)
        Dim qy1 As Double = apt(1)
        Dim qy2 As Double = pstart(1)
        Dim qzval As Double = apt(2)
        tinc = (1.0 / Bulge - Bulge) / 2.0
        qxc = (qx1 + (qx2 - (qy2 - qy1) * tinc)) / 2.0
        qyc = (qy1 + (qy2 + (qx2 - qx1) * tinc)) / 2.0
        qrad = Distance(qxc, qyc, qx1, qy1)
        sweep = 4 * Atan(Bulge)
        arclen = Abs(qrad * sweep)
        ' A chord whose sagitta equals arctol has length 2√(r² − (r − arctol)²). If arctol is not
        ' below the radius, arctol itself is used as the step length.
        tinc = qrad - arctol
        If tinc > 0.0 Then
            qinc = 2.0 * Math.Sqrt(qrad * qrad - tinc * tinc)
        Else
            qinc = arctol
        End If
        ' Example: r = 1, bulge 1 (sweep π), arctol 0.01. qinc = 2√(1 − 0.9801) ≈ 0.282, and π /
        ' 0.282 truncates to 11, so 12 points are spaced π/11 apart. At least 3 segments are
        ' always produced.
        qnum = CInt(Fix(arclen / qinc))
        If qnum < 3 Then qnum = 3

        aincrement = sweep / (qnum)
        qang = Angle2Points(qxc, qyc, qx1, qy1)
        ReDim arcpspace(qnum, 2)
        arcpspace(0, 0) = qx1
        arcpspace(0, 1) = qy1
        arcpspace(0, 2) = qzval
        For i = 1 To qnum - 1
            qang = qang + aincrement
            arcpspace(i, 0) = qxc + Cos(qang) * qrad
            arcpspace(i, 1) = qyc + Sin(qang) * qrad
            arcpspace(i, 2) = qzval
        Next i
        ' The last point is set from apt2 directly rather than from the angle step, so rounding
        ' cannot leave a gap at the end.
        arcpspace(qnum, 0) = qx2
        arcpspace(qnum, 1) = qy2
        arcpspace(qnum, 2) = qzval

        'go through the array and convert the coordinates in points, add them to a collection, and return that collection
        Dim tmpCollection As New Collection
        Dim tmpPt As Point3d
        For i = 0 To UBound(arcpspace, 1)
            tmpPt = New Point3d(arcpspace(i, 0), arcpspace(i, 1), qzval)
            tmpCollection.Add(tmpPt)
        Next i

        PtToPtArc = tmpCollection
    End Function

#End Region


End Class
