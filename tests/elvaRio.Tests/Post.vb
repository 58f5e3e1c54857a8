Imports System.IO
Imports AcadHost
Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One post as the host joins it: a drawing opened as the active document, one elvaRio instance,
''' and calls whose arguments are AutoLISP text marshalled as the host does.
''' </summary>
Friend Class Post
    ''' <summary>
    ''' Open, Send and Close all call into this one instance, and Field and SetField reach its
    ''' private state.
    ''' </summary>
    Public ReadOnly Rio As New elvaRio.elvaRio()
    ''' <summary>
    ''' Unique per Post through a GUID and ending in "/", so file names are appended by plain
    ''' concatenation.
    ''' </summary>
    Public ReadOnly Dir As String
    Public ReadOnly Doc As Document
    Public Const Name As String = "part"

    ''' <summary>
    ''' Handles 10 and 11 are the STOCK and PART solids named by Open's default answers, and handle
    ''' 30 is the pline that Poly2d records name.
    ''' </summary>
    Public Const Drawing As String =
        "layer NC_CUT off" & vbLf &
        "solid 10 STOCK 0 0 -0.75 24 12 0" & vbLf &
        "solid 11 PART 1 1 -0.75 23 11 0" & vbLf &
        "circle 20 TOOL_5 8 3 0 0.125" & vbLf &
        "circle 21 TOOL_6 9.25 3 0 0.1875" & vbLf &
        "pline 30 NC_CUT 0,0 4,0,1 4,2"

    ' A flat end mill "1" (radius comp on) and a drill "5" (type 31, point angle left to default).
    Public Const Blocks As String =
        "((""1"" 0.5 0.0 0.0 3.0 ""FLAT ENDMILL"" 1 """" 21 0.0 nil nil) (0 0 1) (0 0 0.5) (2 3 -0.25))" &
        "((""5"" 0.3 0.0 0.0 2.0 ""DRILL 1/4"" 0 """" 31 ""2-1-0.3-"" nil nil) (0 0 1) (8 3 0.5) (8 3 -0.5))"

    Public Sub New(Optional dwg As String = Drawing)
        Dir = Path.Combine(Path.GetTempPath(), "elvaRio-" & Guid.NewGuid().ToString("N")) & "/"
        IO.Directory.CreateDirectory(Dir)
        File.WriteAllText(Dir & "part.dwg.txt", dwg)
        Doc = CoreApp.DocumentManager.Open(Dir & "part.dwg.txt")
        ' Editor output is discarded, so prompts and messages don't reach the test log.
        Doc.Editor.Output = TextWriter.Null
    End Sub

    Public Shared Function Marshalled(args As String) As ResultBuffer
        ' Wrapping in parentheses makes Lisp.Read return one list holding every argument, e.g. "T
        ' (1 2)" gives two items.
        Dim items = CType(Lisp.Read("(" & args & ")"), List(Of Object))
        ' SelectMany flattens, since marshalling one item may yield several typed values.
        Return New ResultBuffer(items.SelectMany(AddressOf Lisp.Marshal).ToArray())
    End Function

    ''' <summary>True for T, False for nil; prompts are answered from answers, a line each.</summary>
    Public Function Calls(fn As Func(Of ResultBuffer, ResultBuffer), args As String, Optional answers As String = "") As Boolean
        Doc.Editor.Input = New StringReader(answers)
        ' Only the first value of the result is checked: T gives True and any other type code, nil
        ' included, gives False.
        Return fn(Marshalled(args)).AsArray()(0).TypeCode = LispDataType.T_atom
    End Function

    Public Function Open(Optional answers As String = "10" & vbLf & "Y" & vbLf & "11" & vbLf & "Y", Optional metric As String = "nil",
                         Optional machine As String = "Router", Optional automation As String = "nil",
                         Optional material As String = """0.0"" ""0.0"" ""0.0""", Optional corner As String = "1",
                         Optional cutBlocks As String = Blocks) As Boolean
        ' Order: folder, Name and "cl" as strings, then metric, T, the quoted machine, automation,
        ' four numbers, material, corner and the cut blocks wrapped in one more list.
        Return Calls(AddressOf Rio.elvaRio_Open, """" & Dir & """ """ & Name & """ ""cl"" " & metric & " T """ & machine & """ " &
                     automation & " 1000 20.0 0.0 0.0 0.0 " & material & " " & corner & " (" & cutBlocks & ")", answers)
    End Function

    Public Function Send(nc As String, record As String) As Boolean
        Return Calls(AddressOf Rio.elvaRio, nc & " " & record)
    End Function

    Public Function Close() As Boolean
        Return Calls(AddressOf Rio.elvaRio_Close, "")
    End Function

    Public Function Cl() As String()
        Return File.ReadAllLines(Dir & Name & ".cl")
    End Function

    Public Function Field(Of T)(fieldName As String) As T
        Return CType(GetType(elvaRio.elvaRio).GetField(fieldName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Rio), T)
    End Function

    Public Sub SetField(fieldName As String, value As Object)
        GetType(elvaRio.elvaRio).GetField(fieldName, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Rio, value)
    End Sub

    ' ----- records, built by the index steps of GetCLData and the CL_*_to_CL readers -----

    Public Shared Function Xd(ParamArray items As String()) As String
        ' Eight zeros, then DXF extended data: 1001 names the application and each item becomes a
        ' 1000 string pair, so Xd("TOOL/1") ends (1001 . "NCPOLARIS_POST") (1000 . "TOOL/1")).
        Return "(0 0 0 0 0 0 0 0 (1001 . ""NCPOLARIS_POST"")" & String.Concat(items.Select(Function(s) " (1000 . """ & s & """)")) & ")"
    End Function

    Public Shared Function Pt(p As String, layer As String, ParamArray xdata As String()) As String
        ' Pt, Text, Poly2d and Poly3d put 3, 4, 5 and 6 as the fourth item; the layer comes last.
        Return "(0 0 ""0"" 3 0 (" & p & ") " & Xd(xdata) & " 0 0 """ & layer & """)"
    End Function

    Public Shared Function Text(p As String, note As String) As String
        Return "(0 0 ""0"" 4 (0) ((" & p & ") """ & note & """) 0 nil 0 ""NC_CUT"")"
    End Function

    Public Shared Function Line(s As String, e As String, len As Double, ParamArray xdata As String()) As String
        ' Invariant formatting keeps "." as the decimal mark under any culture; with no xdata the
        ' record ends in nil, otherwise in the xdata and 0.
        Return "(0 0 (0) ((" & s & ") (" & e & ") 0 0 0 " & len.ToString(Globalization.CultureInfo.InvariantCulture) & ") " &
               If(xdata.Length = 0, "nil)", Xd(xdata) & " 0)")
    End Function

    Public Shared Function Arc(s As String, e As String, c As String, r As Double, bulge As Double, sweep As Double) As String
        ' The last number is the arc length |r * sweep|: r 10 and sweep pi give about 31.416.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "(0 1 (0) (({0}) ({1}) ({2}) {3} {4} {5} {6}) nil)",
                             s, e, c, r, bulge, sweep, Math.Abs(r * sweep))
    End Function

    Public Shared Function Poly2d(layer As String, segments As String, ParamArray xdata As String()) As String
        Return "(0 0 ""30"" 5 (0) (" & segments & ") " & Xd(xdata) & " 0 0 """ & layer & """)"
    End Function

    Public Shared Function Poly3d(layer As String, pts As String(), ParamArray xdata As String()) As String
        Return "(0 0 ""0"" 6 0 (" & String.Concat(pts.Select(Function(p) "((" & p & ") nil)")) & ") " & Xd(xdata) & " 0 0 """ & layer & """)"
    End Function

    ''' <summary>Runs action, closing every message box it shows; returns how many were closed.</summary>
    Public Shared Function ClosingMessageBoxes(action As Action) As Integer
        Dim closed = 0
        ' A Windows Forms timer ticks on this thread only while messages are pumped, so it fires
        ' during a modal loop inside action; disposal at End Using stops it.
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   ' ToList copies first, since closing a form removes it from
                                   ' OpenForms while the loop walks it.
                                   For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                       closed += 1
                                       f.Close()
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        Return closed
    End Function

    ''' <summary>The box that an ASCII or binary STL file's vertices span.</summary>
    Public Shared Function StlBox(file As String) As Double()
        Dim pts As New List(Of Double())
        Dim bytes = IO.File.ReadAllBytes(file)
        If System.Text.Encoding.ASCII.GetString(bytes, 0, 5) = "solid" Then
            For Each l In IO.File.ReadAllLines(file).Where(Function(x) x.Trim().StartsWith("vertex"))
                pts.Add(l.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray())
            Next
        Else
            ' Binary STL: 80-byte header, a UInt32 triangle count at byte 80, then 50 bytes a
            ' triangle, so 12 triangles need 84 + 600 = 684 bytes.
            Dim n = BitConverter.ToUInt32(bytes, 80)
            Assert.Equal(84 + 50 * n, CLng(bytes.Length))
            For f = 0 To CInt(n) - 1
                For v = 1 To 3
                    ' The normal takes a triangle's first 12 bytes, so vertices 1 to 3 start at
                    ' 12, 24 and 36, each three 4-byte singles.
                    pts.Add(Enumerable.Range(0, 3).Select(Function(k) CDbl(BitConverter.ToSingle(bytes, 84 + f * 50 + v * 12 + k * 4))).ToArray())
                Next
            Next
        End If
        ' Indexes 0 to 2 are minima and 3 to 5 maxima of the same axes, e.g. {0, 0, 0, 24, 12,
        ' 0.75} for the exported stock; no vertices makes Min throw.
        Return Enumerable.Range(0, 6).Select(Function(i) If(i < 3, pts.Min(Function(p) p(i)), pts.Max(Function(p) p(i - 3)))).ToArray()
    End Function
End Class
