' Part of the AutoCAD host stand-in: reads AutoLISP forms and marshals their arguments into
' TypedValues the way AutoCAD hands them to a LispFunction.
Imports System.Globalization
Imports System.Text
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' Turns AutoLISP text into nested lists, Str atoms, Long or Double numbers and symbol strings
''' without evaluating anything. Marshal then maps such a form onto the TypedValue run a
''' LispFunction receives: nil, text, Int16 or Int32, Double, T, a Point3d for three numbers, and
''' ListBegin…ListEnd around other lists.
''' </summary>
Public Module Lisp

    ''' <summary>A string atom, kept apart from symbols.</summary>
    Public Class Str
        Public ReadOnly Text As String
        Public Sub New(t As String)
            Text = t
        End Sub
    End Class

    Public Function Balanced(s As String) As Boolean
        Dim depth = 0, inStr = False, i = 0
        While i < s.Length
            Dim c = s(i)
            If inStr Then
                If c = "\"c Then i += 1 Else If c = """"c Then inStr = False
            ElseIf c = """"c Then
                inStr = True
            ElseIf c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            End If
            i += 1
        End While
        Return depth <= 0
    End Function

    ''' <summary>Reads one form: lists become List(Of Object), strings Str, numbers Integer/Long/Double, symbols String.</summary>
    Public Function Read(s As String) As Object
        Dim i = 0
        Return ReadAt(s, i)
    End Function

    Private Function ReadAt(s As String, ByRef i As Integer) As Object
        While i < s.Length AndAlso (Char.IsWhiteSpace(s(i)) OrElse s(i) = "'"c)
            i += 1
        End While
        If i >= s.Length Then Throw New FormatException("malformed list")
        If s(i) = "("c Then
            i += 1
            Dim items As New List(Of Object)
            Do
                While i < s.Length AndAlso Char.IsWhiteSpace(s(i))
                    i += 1
                End While
                If i >= s.Length Then Throw New FormatException("malformed list")
                If s(i) = ")"c Then
                    i += 1
                    Return items
                End If
                items.Add(ReadAt(s, i))
            Loop
        End If
        If s(i) = """"c Then
            Dim sb As New StringBuilder()
            i += 1
            While s(i) <> """"c
                If s(i) = "\"c Then
                    i += 1
                    sb.Append(If(s(i) = "n"c, vbLf, s(i).ToString()))
                Else
                    sb.Append(s(i))
                End If
                i += 1
            End While
            i += 1
            Return New Str(sb.ToString())
        End If
        Dim start = i
        While i < s.Length AndAlso Not Char.IsWhiteSpace(s(i)) AndAlso s(i) <> "("c AndAlso s(i) <> ")"c
            i += 1
        End While
        Dim tok = s.Substring(start, i - start)
        Dim n As Long, d As Double
        If Long.TryParse(tok, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, n) Then Return n
        If Double.TryParse(tok, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return tok
    End Function

    Private Function IsNil(o As Object) As Boolean
        Return (TypeOf o Is String AndAlso CStr(o).ToLowerInvariant() = "nil") OrElse
               (TypeOf o Is List(Of Object) AndAlso CType(o, List(Of Object)).Count = 0)
    End Function

    ''' <summary>The value a Lisp symbol takes: T is True, nil Nothing.</summary>
    Public Function Value(o As Object) As Object
        If IsNil(o) Then Return Nothing
        If TypeOf o Is Str Then Return CType(o, Str).Text
        If TypeOf o Is String AndAlso CStr(o).ToUpperInvariant() = "T" Then Return True
        Return o
    End Function

    Public Function Show(o As Object) As String
        Dim v = Value(o)
        If v Is Nothing Then Return "nil"
        If TypeOf v Is Boolean Then Return "T"
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>AutoLISP's argument marshalling; a list gives several TypedValues.</summary>
    Public Function Marshal(o As Object) As IEnumerable(Of TypedValue)
        If IsNil(o) Then Return {New TypedValue(LispDataType.Nil)}
        If TypeOf o Is Str Then Return {New TypedValue(LispDataType.Text, CType(o, Str).Text)}
        If TypeOf o Is Long Then
            Dim n = CLng(o)
            If n >= Short.MinValue AndAlso n <= Short.MaxValue Then Return {New TypedValue(LispDataType.Int16, CShort(n))}
            Return {New TypedValue(LispDataType.Int32, CInt(n))}
        End If
        If TypeOf o Is Double Then Return {New TypedValue(LispDataType.Double, CDbl(o))}
        If TypeOf o Is String Then
            If CStr(o).ToUpperInvariant() = "T" Then Return {New TypedValue(LispDataType.T_atom, True)}
            Throw New ArgumentException("bad argument type: " & CStr(o))
        End If
        Dim items = CType(o, List(Of Object))
        If items.Count = 3 AndAlso items.All(Function(x) TypeOf x Is Long OrElse TypeOf x Is Double) Then
            Return {New TypedValue(LispDataType.Point3d, New Point3d(CDbl(items(0)), CDbl(items(1)), CDbl(items(2))))}
        End If
        ' A dotted pair (n . x) becomes one TypedValue whose type code is n, whereas AutoCAD hands
        ' a dotted pair to a LispFunction as ListBegin, the two values and DottedPair.
        If items.Count = 3 AndAlso TypeOf items(0) Is Long AndAlso Equals(items(1), ".") Then
            Return {New TypedValue(CInt(items(0)), Marshal(items(2)).Single().Value)}
        End If
        Dim r As New List(Of TypedValue) From {New TypedValue(LispDataType.ListBegin)}
        For Each x In items
            r.AddRange(Marshal(x))
        Next
        r.Add(New TypedValue(LispDataType.ListEnd))
        Return r
    End Function

End Module
