' Writes one motion record into a shared StringBuilder and looks up drill diameters from circles
' in the drawing. mw_Motion appends the motion type and mode, then X, Y and Z measured from
' _ORIGIN, then one word for each rotary axis the current head has beyond the third. It reads
' fields shared with the rest of the class: _MotionMode, _CutDepth, _Stock, _ORIGIN, _CurrentTool,
' _CurrentHead and _DecsStr. CheckDrillBlockDiameter searches the selection set held in
' _DrillBlockSS and falls back to the diameter it is given.
Imports System.Text
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Partial Public Class elvaRio

    Private Sub mw_Motion( _
ByRef str As StringBuilder, _
ByVal MotionType As String, _
ByVal X As Double, _
ByVal Y As Double, _
ByVal Z As Double, _
ByVal A As Double, _
ByVal B As Double, _
ByVal C As Double, _
ByVal dz As Double)
        Dim tmpstr As String
        Dim rotaryval As Double

        ' In feed mode with a positive cut depth, the caller's dz is replaced by a depth below the
        ' stock origin. For example, stock origin Z 10 and _CutDepth 0.5 give dz 9.5.
        If _MotionMode.ToUpper = "FEED" And _CutDepth > 0 Then
            dz = _Stock.origin.Z - _CutDepth
        End If

        If _FourAxisCut = True Then
            If _CurrentHead.Axis.Count >= 4 Then
                Dim fourthid As Object = _CurrentHead.Axis.Item(4).id
                If fourthid = "A" Then
                    rotaryval = A
                ElseIf fourthid = "B" Then
                    rotaryval = B
                ElseIf fourthid = "C" Then
                    rotaryval = C
                Else
                    rotaryval = 0
                End If
            Else
                rotaryval = 0
            End If
            If _CurrentHead.Axis.Count >= 4 AndAlso _CurrentHead.Axis.Item(4).Z < 0 Then
            End If
        End If

        str.Append(MotionType + " " + _MotionMode + " ")
        ' X and Y are shifted from the drawing origin and then moved by the tool offset. For
        ' example, X 100, origin X 20 and XOffset 1.5 give X80 plus 1.5, which is "X81.5"
        ' formatted with _DecsStr.
        str.Append("X" + (X - _ORIGIN.X + _CurrentTool.XOffset).ToString(_DecsStr) + " ")
        str.Append("Y" + (Y - _ORIGIN.Y + _CurrentTool.YOffset).ToString(_DecsStr) + " ")
        If _CurrentHead.Name.ToUpper.Contains("SAW") Then
            ' dz is added to the origin-relative Z. For example, Z 5, origin Z 0 and dz 9.5 give
            ' "Z14.5".
            str.Append("Z" + (Z - _ORIGIN.Z + dz).ToString(_DecsStr) + " ")
        Else
            str.Append("Z" + (Z - _ORIGIN.Z + dz).ToString(_DecsStr) + " ")
        End If

        ' Axis items 4 to 6 are read only when Count reaches them. Each item's id picks which of
        ' A, B or C is written, and any other id writes 0.
        If _CurrentHead.Axis.Count >= 4 Then
            tmpstr = _CurrentHead.Axis.Item(4).id
            Select Case tmpstr
                Case "A"
                    rotaryval = A
                Case "B"
                    rotaryval = B
                Case "C"
                    rotaryval = C
                Case Else
                    rotaryval = 0
            End Select
            ' Rotary values always use two decimals, so B 45 becomes "B45.00".
            str.Append(tmpstr + rotaryval.ToString("F2") + " ")
        End If

        If _CurrentHead.Axis.Count >= 5 Then
            tmpstr = _CurrentHead.Axis.Item(5).id
            Select Case tmpstr
                Case "A"
                    rotaryval = A
                Case "B"
                    rotaryval = B
                Case "C"
                    rotaryval = C
                Case Else
                    rotaryval = 0
            End Select
            str.Append(tmpstr + rotaryval.ToString("F2") + " ")

        End If

        If _CurrentHead.Axis.Count >= 6 Then
            tmpstr = _CurrentHead.Axis.Item(6).id
            Select Case tmpstr
                Case "A"
                    rotaryval = A
                Case "B"
                    rotaryval = B
                Case "C"
                    rotaryval = C
                Case Else
                    rotaryval = 0
            End Select
            str.Append(tmpstr + rotaryval.ToString("F2") + " ")
        End If
    End Sub

    ''' <summary>
    ''' The transaction is opened so the selection-set entities can be read, and it is committed and
    ''' disposed before the result is chosen.
    ''' </summary>
    Private Function CheckDrillBlockDiameter(ByVal ToolNumber As String, ByVal ToolDiameter As Double) As Double
        Dim ReturnDiameter As Double
        Dim db As Database
        Dim Ed As Editor
        Dim Tr As Transaction
        Dim ss As SelectionSet
        Dim Circ As Circle
        Dim FoundTool As Boolean = False
        Dim TempDiameter As Double

        db = HostApplicationServices.WorkingDatabase()
        Ed = Application.DocumentManager.GetDocument(db).Editor
        Tr = db.TransactionManager.StartTransaction
        ss = _DrillBlockSS

        ' If the selection set is Nothing or empty, no lookup happens and the ToolDiameter passed
        ' in is returned.
        If Not ss Is Nothing AndAlso ss.Count > 0 Then
            For i = 0 To ss.Count - 1
                ' DirectCast requires every entity checked before a match to be a Circle.
                Circ = DirectCast(ss(i).ObjectId.GetObject(OpenMode.ForRead), Circle)
                ' Only the layer name is uppercased, so ToolNumber must already be in upper case
                ' to match. The first matching circle wins.
                If Circ.Layer.ToUpper = "TOOL_" & ToolNumber Then
                    TempDiameter = Circ.Diameter
                    FoundTool = True
                    Exit For
                End If
            Next
        End If
        Tr.Commit()
        Tr.Dispose()
        If FoundTool = True Then
            ReturnDiameter = TempDiameter
        Else
            ReturnDiameter = ToolDiameter
        End If
        Return ReturnDiameter
    End Function

End Class
