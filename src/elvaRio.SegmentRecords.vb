' Decodes centerline segment records from an array of Lisp TypedValues into CLLine and CLArc
' objects, one record per call. Each method takes the array and a cursor index by reference and
' walks the cursor forward through the record's fixed field order. On success it leaves the cursor
' past the record, so the caller can run the next decoder from there. Both methods share the
' class-level extent fields _minX to _maxZ, which they only ever widen, and they skip that update
' for layers whose names begin with NC_INDEX in any letter case. Extended data registered under
' NCPOLARIS_POST is passed to GetXdataFromCLData and kept on the result.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Runtime.InteropServices
#Disable Warning IDE1006 ' Naming Styles
Partial Public Class elvaRio
#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' Reads one line record, with inx pointing at the entry just before it. Fields whose type code
    ''' does not match keep their defaults, so a bad start point reads as the origin and a bad
    ''' length as 0.
    ''' </summary>
    Private Function CL_Line_to_CL(ByRef NetArgs As Array, ByRef inx As Integer, layer As String) As CLLine
        Dim cld As New CLLine
        Dim existingxdata As Collection = Nothing

        Try
            ' Step off the current entry onto the record's first field.
            inx += 1 'CL LINE'
            Dim tv As TypedValue
            tv = CType(NetArgs.GetValue(inx), TypedValue)
            Select Case tv.TypeCode
                ' An optional leading list is skipped whole and its contents are not used; the
                ' cursor ends on the entry after its ListEnd.
                Case LispDataType.ListBegin  'beginning of new geometry object'
                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)
                    Do While tv.TypeCode <> LispDataType.ListEnd
                        inx += 1
                        tv = CType(NetArgs.GetValue(inx), TypedValue)
                    Loop
                    inx += 1
            End Select
            Dim strpt As Point3d
            Dim endpt As Point3d
            Dim dx As Double
            Dim dy As Double
            Dim dz As Double
            Dim len As Double
            tv = CType(NetArgs.GetValue(inx), TypedValue)
            Select Case tv.TypeCode
                ' The geometry list runs start point, end point, X, Y and Z deltas, then length.
                ' Each slot consumes exactly one entry even when its type is wrong, so the later
                ' fields stay aligned.
                Case LispDataType.ListBegin
                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)

                    If tv.TypeCode = LispDataType.Point3d Then
                        strpt = tv.Value
                    End If
                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)
                    If tv.TypeCode = LispDataType.Point3d Then

                        endpt = tv.Value

                    End If

                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)
                    ' Int16 is accepted as well as Double, so a whole number such as 3 that
                    ' arrives as Int16 still reads; it widens to Double on assignment.
                    If tv.TypeCode = LispDataType.Double Or tv.TypeCode = LispDataType.Int16 Then
                        dx = tv.Value
                    End If
                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)
                    If tv.TypeCode = LispDataType.Double Or tv.TypeCode = LispDataType.Int16 Then
                        dy = tv.Value
                    End If

                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)
                    If tv.TypeCode = LispDataType.Double Or tv.TypeCode = LispDataType.Int16 Then
                        dz = tv.Value
                    End If

                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)
                    If tv.TypeCode = LispDataType.Double Or tv.TypeCode = LispDataType.Int16 Then
                        len = tv.Value
                    End If
                    ' Moves over the length entry and the list's closing ListEnd.
                    inx += 2
            End Select
            tv = CType(NetArgs.GetValue(inx), TypedValue)
            ' A non-Nil entry here is taken to be an extended data list. The cursor jumps a fixed
            ' nine entries and expects the registered application name there; any other name
            ' leaves existingxdata as Nothing.
            If tv.TypeCode <> LispDataType.Nil Then
                'assume xdata here
                inx += 9 'skip to next typedvalue'
                tv = CType(NetArgs.GetValue(inx), TypedValue)
                If tv.TypeCode = DxfCode.ExtendedDataRegAppName Then
                    If CStr(tv.Value).ToUpper = "NCPOLARIS_POST" Then
                        'get existing xdata for this entity'
                        existingxdata = GetXdataFromCLData(NetArgs, inx)
                    End If
                End If
            Else
                existingxdata = Nothing
                ' Nil marks a record with no extended data and takes up one entry.
                inx += 1
            End If

            tv = CType(NetArgs.GetValue(inx), TypedValue)
            ' Closes the record's outer list when it is present, so the next call starts on the
            ' following record.
            If tv.TypeCode = LispDataType.ListEnd Then
                inx += 1
            End If

            'since line segs, no rotations'

            If Not layer.ToUpper.StartsWith("NC_INDEX") Then

                ' Both endpoints are folded into the running min/max. For example, extents of X
                ' 0..4, Y 0..4, Z 0..0 and a line from (0,0,0) to (10,-5,2) become X 0..10, Y
                ' -5..4, Z 0..2.
                If strpt.X < _minX Then
                    _minX = strpt.X
                End If

                If strpt.X > _maxX Then
                    _maxX = strpt.X
                End If
                If strpt.Y < _minY Then
                    _minY = strpt.Y
                End If

                If strpt.Y > _maxY Then
                    _maxY = strpt.Y
                End If
                If strpt.Z < _minZ Then
                    _minZ = strpt.Z
                End If

                If strpt.Z > _maxZ Then
                    _maxZ = strpt.Z
                End If

                If endpt.X < _minX Then
                    _minX = endpt.X
                End If

                If endpt.X > _maxX Then
                    _maxX = endpt.X
                End If
                If endpt.Y < _minY Then
                    _minY = endpt.Y
                End If

                If endpt.Y > _maxY Then
                    _maxY = endpt.Y
                End If
                If endpt.Z < _minZ Then
                    _minZ = endpt.Z
                End If

                If endpt.Z > _maxZ Then
                    _maxZ = endpt.Z
                End If

            End If

            ' deltaX, deltaY and deltaZ are copied as read, not recomputed from the points.
            cld = New CLLine
            cld.strpt = strpt
            cld.endpt = endpt
            cld.deltaX = dx
            cld.deltaY = dy
            cld.deltaZ = dz

            cld.len = len

            cld.xdata = existingxdata

        Catch ex As System.Exception
            ' On any decoding error the caller gets an empty CLLine, and the cursor stays wherever
            ' reading stopped.
            cld = New CLLine
            MsgBox("elvaRio:CL_Line - Error in decoding CL data.", Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return cld


    End Function
    ''' <summary>
    ''' Reads one arc record the same way as CL_Line_to_CL. It returns a CLLine when the bulge is
    ''' nearly zero and a CLArc otherwise, so callers must check the type of the result.
    ''' </summary>
    Private Function CL_Arc_to_CL(ByRef NetArgs As Array, ByRef inx As Integer, layer As String, ByRef segs As Collection) As Object

        Dim cla As New CLArc
        Dim cld As New CLLine
        Dim pts As Point2dCollection = New Point2dCollection
        Dim bulges As DoubleCollection = New DoubleCollection
        Dim poly As Polyline
        Dim xtnt As Extents3d
        Dim minpt As Point3d
        Dim maxpt As Point3d
        Dim existingxdata As Collection = Nothing

        Try
            inx += 1 'CL ARC'
            Dim tv As TypedValue
            tv = CType(NetArgs.GetValue(inx), TypedValue)
            Select Case tv.TypeCode
                Case LispDataType.ListBegin  'beginning of new geometry object'
                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)
                    Do While tv.TypeCode <> LispDataType.ListEnd
                        inx += 1
                        tv = CType(NetArgs.GetValue(inx), TypedValue)
                    Loop
                    inx += 1
            End Select

            Dim strpt As Point3d
            Dim endpt As Point3d
            Dim cpt As Point3d
            Dim radius As Double
            Dim bulge As Double
            Dim swp As Double
            Dim len As Double

            tv = CType(NetArgs.GetValue(inx), TypedValue)
            Select Case tv.TypeCode
                ' The field order is start point, end point, centre point, radius, bulge, sweep,
                ' length.
                Case LispDataType.ListBegin
                    inx += 1

                    tv = CType(NetArgs.GetValue(inx), TypedValue)
                    If tv.TypeCode = LispDataType.Point3d Then
                        strpt = tv.Value
                    End If
                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)

                    If tv.TypeCode = LispDataType.Point3d Then
                        endpt = tv.Value
                    End If
                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)

                    If tv.TypeCode = LispDataType.Point3d Then
                        cpt = tv.Value
                    End If
                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)
                    If tv.TypeCode = LispDataType.Double Or tv.TypeCode = LispDataType.Int16 Then
                        radius = tv.Value
                    End If

                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)

                    If tv.TypeCode = LispDataType.Double Or tv.TypeCode = LispDataType.Int16 Then
                        bulge = tv.Value
                    End If
                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)

                    If tv.TypeCode = LispDataType.Double Or tv.TypeCode = LispDataType.Int16 Then
                        swp = tv.Value
                    End If

                    inx += 1
                    tv = CType(NetArgs.GetValue(inx), TypedValue)
                    If tv.TypeCode = LispDataType.Double Or tv.TypeCode = LispDataType.Int16 Then
                        len = tv.Value
                    End If

                    ' Moves over the length entry and the closing ListEnd.
                    inx += 2
            End Select
            tv = CType(NetArgs.GetValue(inx), TypedValue)
            If tv.TypeCode <> LispDataType.Nil Then
                'assume xdata here'
                inx += 9 'skip to next typedvalue'
                tv = CType(NetArgs.GetValue(inx), TypedValue)
                If tv.TypeCode = DxfCode.ExtendedDataRegAppName Then
                    If CStr(tv.Value).ToUpper = "NCPOLARIS_POST" Then
                        'get existing xdata for this entity'
                        existingxdata = GetXdataFromCLData(NetArgs, inx)
                    End If
                End If
            Else
                existingxdata = Nothing
                inx += 1
            End If

            ' Steps over the record's closing entry without checking it, unlike the line decoder,
            ' which tests for ListEnd first.
            inx += 1

            If Not layer.ToUpper.StartsWith("NC_INDEX") Then

                pts.Add(New Point2d(strpt.X, strpt.Y))
                bulges.Add(bulge)
                pts.Add(New Point2d(endpt.X, endpt.Y))
                bulges.Add(0)

                ' A temporary two-vertex polyline carrying the bulge gives XY bounds that include
                ' the arc's outward curve, not just its endpoints. For example, start (0,0), end
                ' (2,0) and bulge 1 make a counterclockwise half circle about (1,0) that dips to
                ' (1,-1), so minY becomes -1 although both endpoints have Y 0.
                poly = New Polyline
                poly.SetDatabaseDefaults()
                For j = 0 To pts.Count - 1
                    poly.AddVertexAt(j, New Point2d(pts.Item(j).X, pts.Item(j).Y), bulges.Item(j), 0, 0)
                Next
                xtnt = poly.Bounds
                minpt = xtnt.MinPoint
                maxpt = xtnt.MaxPoint
                If minpt.X < _minX Then
                    _minX = minpt.X
                End If
                If minpt.Y < _minY Then
                    _minY = minpt.Y
                End If
                ' Z comes from the endpoints only, because the polyline is flat.
                If strpt.Z < _minZ Then
                    _minZ = strpt.Z
                End If
                If strpt.Z > _maxZ Then
                    _maxZ = strpt.Z
                End If
                If maxpt.X > _maxX Then
                    _maxX = maxpt.X
                End If
                If maxpt.Y > _maxY Then
                    _maxY = maxpt.Y
                End If
                If endpt.Z < _minZ Then
                    _minZ = endpt.Z
                End If
                If endpt.Z > _maxZ Then
                    _maxZ = endpt.Z
                End If
                ' The polyline is never added to a database, so it is disposed here.
                poly.Dispose()

            End If

            ' A bulge under 0.001 in magnitude, such as 0.0005, is treated as straight. Bulge is
            ' the tangent of a quarter of the included angle, so this threshold is an angle of
            ' roughly 0.23 degrees.
            If Math.Abs(bulge) < 0.001 Then


                'treat as line
                cld = New CLLine
                cld.strpt = strpt
                cld.endpt = endpt
                ' Here the deltas are computed as start minus end. For example, start (5,1,0) and
                ' end (2,1,0) give deltaX 3, deltaY 0 and deltaZ 0.
                cld.deltaX = strpt.X - endpt.X
                cld.deltaY = strpt.Y - endpt.Y
                cld.deltaZ = strpt.Z - endpt.Z

                cld.len = len

                cld.xdata = existingxdata

                CL_Arc_to_CL = cld

            Else

                ' Centre, radius and sweep are stored as read and are not checked against the
                ' endpoints or the bulge.
                cla = New CLArc
                cla.strpt = strpt
                cla.endpt = endpt
                cla.cenpt = cpt

                cla.radius = radius

                cla.bulge = bulge
                cla.sweep = swp

                cla.len = len

                cla.xdata = existingxdata

                CL_Arc_to_CL = cla
            End If


        Catch ex As System.Exception
            ' A decoding error is reported in a critical message box.
            cla = New CLArc
            MsgBox("elvaRio:CL_Arc - Error in decoding CL data.", Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

    End Function

End Class
