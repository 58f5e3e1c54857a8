Imports System.IO
Imports MWTool = elvaRio.elvaRio.MWTool

' The post's jobs, one test each, through elvaRio as the host joins it.
Public Class PostJobTests

    <Fact>
    Public Sub Open_ReadsTheCutBlocksAndWritesTheStockAndWorkpieceStl()
        Dim p As New Post()
        Assert.True(p.Open())
        Dim tools = p.Field(Of Dictionary(Of String, Tuple(Of MWTool, List(Of List(Of String)))))("toolDictionary")
        Assert.Equal({"1", "FLAT ENDMILL", "5", "DRILL 1/4"}, tools.Keys.ToArray())
        Assert.Equal(0.5, tools("1").Item1.Diameter)
        Assert.Equal(31, tools("5").Item1.ToolType)
        ' The stock is shifted up out of negative Z; the workpiece STL is its own solid.
        Assert.Equal({0, 0, 0, 24, 12, 0.75}, Post.StlBox(p.Dir & "part.stl"))
        Assert.Equal({1, 1, 0, 23, 11, 0.75}, Post.StlBox(p.Dir & "part_wp.stl"))
    End Sub

    <Fact>
    Public Sub Statement_IsKept_AndAnUnknownRecordTypeIsNil()
        Dim p As New Post()
        p.Open()
        Assert.True(p.Send("(""G0 X0"")", Post.Pt("0 0 0.5", "NC_INDEX", "TOOL/1")))
        Assert.Equal(1, p.Field(Of Collection)("_ZalrelioCLDataCol").Count)
        Dim result = True
        Assert.Equal(2, Post.ClosingMessageBoxes(Sub() result = p.Send("T", "(0 0 ""0"" 7 0 (0 0 0) nil 0 ""NC_CUT"")")))
        Assert.False(result)
        Assert.Equal(1, p.Field(Of Collection)("_ZalrelioCLDataCol").Count)
    End Sub

    <Fact>
    Public Sub Close_WritesTheClAndTheBatchBesideIt()
        Dim p As New Post()
        p.Open()
        p.Send("(""G0 X0 Y0"")", Post.Pt("0 0 0.5", "NC_INDEX", "TOOL/1", "FEDRAT/100"))
        p.Send("(""G1 X4"")", Post.Poly2d("NC_CUT", Post.Line("0 0 -0.25", "4 0 -0.25", 4)))
        p.Send("T", Post.Poly3d("NC_CUT", {"4 0 -0.25", "4 2 0", "4 2 0.5"}, "FEDRAT/80"))
        Assert.True(p.Close())
        Dim cl = p.Cl()
        Assert.Equal("MW_UNITS_METRIC 0", cl.First())
        Assert.Equal("MW_OP_END", cl.Last())
        Assert.Contains("MW_OP_START", cl)
        Assert.Contains("MW_TOOL_NUMBER 1", cl)
        Assert.Contains("MW_TOOL_COMMENT ""FLAT ENDMILL""", cl)
        Assert.Equal({"MW_RELMOVE RAPID X0.00000000 Y0.00000000 Z1.25000000 F1000 BLK01",
                      "MW_RELMOVE FEED X4.00000000 Y0.00000000 Z0.50000000 F100 BLK02",
                      "MW_RELMOVE FEED X4.00000000 Y2.00000000 Z0.75000000 F100 BLK03",
                      "MW_RELMOVE FEED X4.00000000 Y2.00000000 Z1.25000000 F100 BLK04"},
                     cl.Where(Function(l) l.StartsWith("MW_RELMOVE")).ToArray())
        Dim bat = File.ReadAllLines(p.Dir & "part.bat")
        Assert.Contains("set SIMFILE=-mwsim  "".\part.cl""", bat)
        Assert.Contains("set INIMACH= -initial_machine ""Router""", bat)
    End Sub

    <Fact>
    Public Sub SurfCutClose_FillsSurfCutData_AndWritesTheSkStock()
        Dim p As New Post()
        ' No stock and no workpiece are picked, so the stock box comes from the part's bounds.
        Assert.True(p.Open(answers:=vbLf & vbLf, metric:="T", machine:="FROMSURFCUT"))
        p.Send("T", Post.Pt("0 0 12.7", "NC_INDEX", "TOOL/1"))
        p.Send("T", Post.Poly3d("NC_CUT", {"0 0 12.7", "10 0 -6", "10 20 -6"}))
        Assert.True(p.Close())
        Assert.True(p.Rio.FromSurfCut)
        Assert.Equal(p.Dir.Replace("/", "\"), p.Rio.SurfCutData.FileLoc)
        Assert.Equal("part", p.Rio.SurfCutData.FileName)
        Assert.True(p.Rio.SurfCutData.metric)
        Assert.False(p.Rio.SurfCutData.WorkPieceDefined)
        Assert.Contains("MW_UNITS_METRIC 1", p.Cl())
        Assert.Equal({0, 0, -6, 10, 20, 0}, Post.StlBox(p.Dir & "part_sk.stl"))
    End Sub
End Class
