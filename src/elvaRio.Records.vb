' Decodes the flat TypedValue arrays that AutoLISP hands to .NET into point, text and 2D polyline
' records, each with its layer and any xdata registered under NCPOLARIS_POST. Every decoder shares
' one cursor, inx, passed ByRef, and moves it by fixed offsets that match the array's layout. Each
' decoder leaves inx past its own record so that the caller can decode the next record from there.
' The point, text and polyline decoders all hand their xdata section to GetXdataFromCLData, which
' returns the strings it finds as a Collection.
Imports Autodesk.AutoCAD.DatabaseServices
Imports LispDataType = Autodesk.AutoCAD.Runtime.LispDataType
Imports Autodesk.AutoCAD.Geometry

Partial Public Class elvaRio

    ''' <summary>
    ''' Expects inx on the registered-application entry and collects each ExtendedDataAsciiString
    ''' value in order, passing over any other code until ListEnd. Example: entered at 20, with
    ''' strings at 21 and 22 and ListEnd at 23, it returns both strings and leaves inx at 25.
    ''' </summary>
    Private Function GetXdataFromCLData(ByRef NetArgs As Array, ByRef inx As Integer) As Collection

        'This routines takes the NetArgs Xdata value and converts that to a VB.Net value

        Dim CLData As New Collection

        inx = inx + 1
        Dim netArg As Autodesk.AutoCAD.DatabaseServices.TypedValue = NetArgs.GetValue(inx)
        Dim codeType As Short = netArg.TypeCode
        Dim xdataVal As String
        ' If no ListEnd follows, GetValue runs off the array and throws, and the calling decoder's
        ' Try block turns that into an error message.
        While (codeType <> LispDataType.ListEnd)
            If (codeType = DxfCode.ExtendedDataAsciiString) Then
                xdataVal = netArg.Value
                CLData.Add(xdataVal)
            End If
            inx = inx + 1
            netArg = NetArgs.GetValue(inx)
            codeType = netArg.TypeCode
        End While
        ' Moves two past the ListEnd; the callers' following +1 and layer read depend on landing
        ' exactly here.
        inx = inx + 2

        Return CLData

    End Function

    ''' <summary>
    ''' Returns Nothing when the entry two ahead is not a Point3d, or after an error message on any
    ''' exception; in both cases inx may already have moved part way.
    ''' </summary>
    Private Function CL_Point_to_CL(ByRef NetArgs As Array, ByRef inx As Integer) As CLPoint

        'This routine takes the NetArgs linework common language and converts that to VB.Net values

        Dim clPoint As CLPoint = Nothing
        Dim pt As Point3d
        Dim layer As String = ""
        Dim xdataVals As Collection = Nothing


        Try

            inx = inx + 2
            Dim netArg As Autodesk.AutoCAD.DatabaseServices.TypedValue = NetArgs.GetValue(inx)
            If netArg.TypeCode = LispDataType.Point3d Then
                pt = netArg.Value
                inx = inx + 1
                netArg = NetArgs.GetValue(inx)
                ' Nil means the record carries no xdata; otherwise the RegAppName entry sits nine
                ' entries further on.
                If (netArg.TypeCode <> LispDataType.Nil) Then
                    inx = inx + 9
                    netArg = NetArgs.GetValue(inx)
                    ' Only xdata under NCPOLARIS_POST, compared case-insensitively through
                    ' ToUpper, is collected; any other app leaves xdataVals Nothing and inx on the
                    ' app-name entry.
                    If (netArg.TypeCode = DxfCode.ExtendedDataRegAppName) Then
                        'here check to see if post can process xdata
                        If CType(netArg.Value, String).ToUpper = "NCPOLARIS_POST" Then
                            xdataVals = GetXdataFromCLData(NetArgs, inx)
                        End If
                    End If
                Else
                    xdataVals = Nothing
                    inx = inx + 1
                End If
                ' Trace with no xdata: entering at 0, the point is at 2, Nil at 3, inx goes to 4
                ' and then 5 for the layer, and leaves at 8.
                inx = inx + 1
                netArg = NetArgs.GetValue(inx)
                If netArg.TypeCode = LispDataType.Text Then
                    layer = netArg.Value
                End If
                inx = inx + 3
                clPoint = New CLPoint
                clPoint.pt = pt
                clPoint.layer = layer
                clPoint.xdata = xdataVals
            End If

        Catch ex As Exception
            clPoint = Nothing
            MsgBox("elvaRio:CL_Point - Error in decoding CL data.", vbCritical)
        End Try

        Return clPoint

    End Function

    ''' <summary>
    ''' Unlike the point decoder, an exception here yields an empty CLText rather than Nothing, and
    ''' a point or text entry of the wrong type keeps its default instead of failing.
    ''' </summary>
    Private Function CL_Text_to_CL(ByRef NetArgs As Array, ByRef inx As Integer) As CLText

        'This routine takes the NetArgs linework common language and converts that to VB.Net values

        Dim clText As New CLText

        Dim pt As Point3d
        Dim text As String = ""
        Dim layer As String = ""
        Dim xdataVals As Collection = Nothing

        Try
            inx = inx + 1

            Dim netArg As Autodesk.AutoCAD.DatabaseServices.TypedValue = NetArgs.GetValue(inx)
            Dim codeType As Short = netArg.TypeCode

            ' An optional leading sub-list is skipped whole; the scan stops at the first ListEnd,
            ' so this sub-list is taken to hold no nested list.
            If codeType = LispDataType.ListBegin Then
                inx = inx + 1
                netArg = NetArgs.GetValue(inx)
                codeType = netArg.TypeCode
                While codeType <> LispDataType.ListEnd
                    inx = inx + 1
                    netArg = NetArgs.GetValue(inx)
                    codeType = netArg.TypeCode
                End While
                inx = inx + 1
            End If

            netArg = NetArgs.GetValue(inx)
            codeType = netArg.TypeCode

            ' The second list holds the insertion point followed by the string; the +3 steps from
            ' the string entry past the list's end to the xdata marker.
            If codeType = LispDataType.ListBegin Then
                inx = inx + 1
                netArg = NetArgs.GetValue(inx)
                codeType = netArg.TypeCode
                If codeType = LispDataType.Point3d Then
                    pt = netArg.Value
                End If
                inx = inx + 1
                netArg = NetArgs.GetValue(inx)
                codeType = netArg.TypeCode
                If codeType = LispDataType.Text Then
                    text = netArg.Value
                End If

                inx = inx + 3
            End If

            netArg = NetArgs.GetValue(inx)
            codeType = netArg.TypeCode

            ' Xdata uses the same layout as in the point decoder: Nil with no xdata, otherwise the
            ' app name nine entries on.
            If (codeType <> LispDataType.Nil) Then
                inx = inx + 9
                netArg = NetArgs.GetValue(inx)
                codeType = netArg.TypeCode
                If codeType = DxfCode.ExtendedDataRegAppName Then
                    'here check to see if post can process xdata
                    If CType(netArg.Value, String).ToUpper = "NCPOLARIS_POST" Then
                        xdataVals = GetXdataFromCLData(NetArgs, inx)
                    End If
                End If
            Else
                xdataVals = Nothing
                inx = inx + 1
            End If
            inx = inx + 1
            netArg = NetArgs.GetValue(inx)
            codeType = netArg.TypeCode

            If codeType = LispDataType.Text Then
                layer = netArg.Value
            End If
            inx = inx + 3

            clText = New CLText
            clText.pt = pt
            clText.text = text
            clText.layer = layer
            clText.xdata = xdataVals

        Catch ex As Exception
            clText = New CLText
            MsgBox("elvaRio:CL_Text - Error in decoding CL data.", vbCritical)
        End Try

        Return clText

    End Function

    ''' <summary>
    ''' The normal comes from GetNormalUsingHandle only when a handle is given, else it stays the
    ''' zero vector. An unknown vertex type returns Nothing, while an exception returns an empty
    ''' CL2DPolyline, so callers see two different failure values.
    ''' </summary>
    Private Function CL_2DPolyline_to_CL(ByRef NetArgs As Array, ByRef inx As Integer, handle As String) As CL2DPolyline

        Dim cl2DPolyline As New CL2DPolyline

        Dim segments As New Collection
        Dim segment As Object = Nothing
        Dim layer As String = ""
        Dim xdataVals As Collection = Nothing
        Dim normal As New Vector3d

        ' This is the offset from the entry after the vertex list to the RegAppName entry. It
        ' starts at 9 and drops to 7 once any type 3 vertex is seen.
        Dim plVertexLoc As Integer = 9

        Try

            If Not IsNothing(handle) Then
                'If handle is not nothing, then get the normal using the handle
                normal = GetNormalUsingHandle(handle, layer)
            End If

            inx = inx + 1

            Dim netArg As Autodesk.AutoCAD.DatabaseServices.TypedValue = NetArgs.GetValue(inx)
            Dim codeType As Short = netArg.TypeCode

            ' The same leading sub-list skip as in the text decoder, again assuming no nested list
            ' inside it.
            If codeType = LispDataType.ListBegin Then
                inx += 1
                netArg = NetArgs.GetValue(inx)
                codeType = netArg.TypeCode
                While codeType <> LispDataType.ListEnd
                    inx = inx + 1
                    netArg = NetArgs.GetValue(inx)
                    codeType = netArg.TypeCode
                End While
                inx = inx + 1
            End If
            netArg = NetArgs.GetValue(inx)
            codeType = netArg.TypeCode
            If codeType = LispDataType.ListBegin Then
                inx = inx + 1
                netArg = NetArgs.GetValue(inx)
                codeType = netArg.TypeCode

                ' Each vertex group opens with ListBegin, and its Int16 vertex type sits two
                ' entries in.
                While codeType = LispDataType.ListBegin
                    inx = inx + 2
                    netArg = NetArgs.GetValue(inx)
                    codeType = netArg.TypeCode  'should be VertexType, changed in Loft from 11 to 3 22oct2024
                    If codeType = LispDataType.Int16 Then
                        Select Case CInt(netArg.Value)
                            Case 0
                                segment = CL_Line_to_CL(NetArgs, inx, layer)
                            Case 1
                                ' The arc decoder also receives the segments gathered so far.
                                segment = CL_Arc_to_CL(NetArgs, inx, layer, segments)
                            Case 3
                                plVertexLoc = 7
                                ' A type 3 vertex holds no segment: skip its group to the next
                                ' vertex's 5016 or the closing 5017.
                                Dim depth As Integer = 1
                                ' Depth counting steps over nested lists. Example: type at 10,
                                ' ListBegin at 12 (depth 2), ListEnd at 14 (depth 1), ListEnd at
                                ' 15 (depth 0), so inx ends at 16.
                                Do While depth > 0
                                    inx = inx + 1
                                    codeType = CType(NetArgs.GetValue(inx), TypedValue).TypeCode
                                    If codeType = LispDataType.ListBegin Then depth += 1
                                    If codeType = LispDataType.ListEnd Then depth -= 1
                                Loop
                                inx = inx + 1
                                segment = Nothing
                            Case Else
                                MsgBox("elvaRio:CL_2DPolyline - Error unknown type.", vbCritical)
                                Return Nothing
                        End Select
                    End If

                    ' A type 3 vertex sets segment to Nothing and adds nothing. After each vertex,
                    ' the loop expects inx on the next vertex's ListBegin or on the vertex list's
                    ' closing ListEnd.
                    If segment IsNot Nothing Then segments.Add(segment)
                    netArg = NetArgs.GetValue(inx)
                    codeType = netArg.TypeCode
                    If codeType = LispDataType.ListEnd Then
                        inx = inx + 1
                        Exit While
                    End If
                End While

                netArg = NetArgs.GetValue(inx)
                codeType = netArg.TypeCode
                ' Nil means no xdata and is skipped by one; otherwise the jump uses plVertexLoc to
                ' reach the app name.
                If codeType <> LispDataType.Nil Then
                    inx = inx + plVertexLoc         ' changed from 5 to 9 (bRemoveUnwanted) 03apr2013
                    netArg = NetArgs.GetValue(inx)
                    codeType = netArg.TypeCode

                    If codeType = DxfCode.ExtendedDataRegAppName Then
                        'here check to see if post can process xdata
                        If CType(netArg.Value, String).ToUpper = "NCPOLARIS_POST" Then
                            xdataVals = GetXdataFromCLData(NetArgs, inx)
                        End If
                    End If
                Else
                    inx = inx + 1
                End If
                inx = inx + 1

                netArg = NetArgs.GetValue(inx)
                codeType = netArg.TypeCode

                ' A Text entry here replaces whatever layer held before, including any value set
                ' during the handle lookup.
                If codeType = LispDataType.Text Then
                    layer = netArg.Value
                End If
                inx = inx + 3
            End If

            ' With no vertex list present, the record still comes back, with no segments and just
            ' the normal, layer and xdata.
            cl2DPolyline = New CL2DPolyline
            cl2DPolyline.segments = segments
            cl2DPolyline.normal = normal
            cl2DPolyline.layer = layer
            cl2DPolyline.xdata = xdataVals

        Catch ex As Exception
            cl2DPolyline = New CL2DPolyline
            MsgBox("elvaRio:CL_2DPolyline - Error in decoding CL data.", vbCritical)
        End Try

        Return cl2DPolyline

    End Function

End Class
