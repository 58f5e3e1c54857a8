Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports elvaRio

' CutSimPaletteControl in a shown form, on the stand-in engine built beside the tests.
Public Class PaletteTests

    Private Shared ReadOnly EngineDir As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Reads a private instance field of the control by reflection; a wrong name makes GetField
    ''' return Nothing and the call throw.
    ''' </summary>
    Private Shared Function Member(Of T)(c As CutSimPaletteControl, name As String) As T
        Return CType(GetType(CutSimPaletteControl).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(c), T)
    End Function

    ''' <summary>Shows a form hosting the control and hands it to use.</summary>
    Private Shared Sub InPalette(engineDir As String, use As Action(Of CutSimPaletteControl))
        ' Set before the control is created, since the missing-engine case finds its message
        ' already set once the form is shown; the variable outlives the call, so each call sets it
        ' afresh.
        Environment.SetEnvironmentVariable("CUTSIM_ENGINE_DIR", engineDir)
        Using f As New Form With {.Width = 900, .Height = 500}, c As New CutSimPaletteControl With {.Dock = DockStyle.Fill}
            f.Controls.Add(c)
            f.Show()
            ' Lets the shown form handle its pending messages, so the control is created and laid
            ' out before use touches it.
            Application.DoEvents()
            use(c)
        End Using
    End Sub

    ''' <summary>A posted job: a mill's rapid, cut and a rapid that ends inside the stock, then a drill.</summary>
    Private Shared Function PostedJob() As String
        ' The STOCK solid of the default drawing spans z -0.75 to 0, so the rapid to (5, 5, -0.25)
        ' ends a quarter unit down, while the other rapids stay at z 0.5.
        Dim p As New Post()
        p.Open()
        p.Send("T", Post.Pt("0 0 0.5", "NC_INDEX", "TOOL/1", "FEDRAT/100"))
        p.Send("T", Post.Poly2d("NC_CUT", Post.Line("0 0 -0.25", "4 0 -0.25", 4)))
        p.Send("T", Post.Pt("5 5 -0.25", "NC_INDEX"))
        p.Send("T", Post.Pt("8 3 0.5", "NC_INDEX", "TOOL/5"))
        p.Send("T", Post.Pt("8 3 -0.5", "NC_CUT"))
        p.Close()
        Return p.Dir & Post.Name & ".cl"
    End Function

    <Fact>
    Public Sub LoadCl_ShowsTheFileName_AndTheToolReadoutFollowsAStep()
        Dim cl = PostedJob()
        InPalette(EngineDir, Sub(c)
                                 Assert.Null(Member(Of String)(c, "_message"))
                                 Assert.True(c.LoadCl(cl))
                                 Assert.Equal("part.cl", Member(Of ToolStripLabel)(c, "_status").Text)
                                 Assert.Equal("Tool: 1 FLAT ENDMILL", Member(Of ToolStripLabel)(c, "_toolLabel").Text)
                                 ' Single throws unless exactly one toolbar button carries this
                                 ' tooltip.
                                 Dim forward = Member(Of ToolStrip)(c, "_toolbar").Items.OfType(Of ToolStripButton)().
                                     Single(Function(b) b.ToolTipText = "Step forward one move")
                                 ' Rows 2 to 4 are the mill's; the fifth is the drill's.
                                 For i = 1 To 3
                                     forward.PerformClick()
                                 Next
                                 Assert.Equal("Tool: 1 FLAT ENDMILL", Member(Of ToolStripLabel)(c, "_toolLabel").Text)
                                 ' The fourth step reaches the fifth row, the drill's, so the
                                 ' label switches to tool 5.
                                 forward.PerformClick()
                                 Assert.Equal("Tool: 5 DRILL 1/4", Member(Of ToolStripLabel)(c, "_toolLabel").Text)
                             End Sub)
    End Sub

    <Fact>
    Public Sub SimulateAndExport_ReturnsTheFacetCount_AndCollisionsListTheRapidIntoTheStock()
        Dim cl = PostedJob()
        ' ChangeExtension gives part.out.stl beside part.cl.
        Dim outStl = Path.ChangeExtension(cl, ".out.stl")
        InPalette(EngineDir, Sub(c)
                                 Assert.Equal(12, c.SimulateAndExport(cl, outStl, 0.01F))
                                 ' StlBox gives minimum X, Y, Z then maximum X, Y, Z: the
                                 ' drawing's stock, z -0.75 to 0, comes back as z 0 to 0.75.
                                 Assert.Equal({0, 0, 0, 24, 12, 0.75}, Post.StlBox(outStl))
                                 Dim hits = c.GetCollisions()
                                 Assert.Equal(1, c.GetCollisionCount())
                                 Assert.Equal(5.0, hits.Single().X)
                                 ' The same shift of 0.75 puts the rapid's end, z -0.25 in the
                                 ' drawing, at 0.5; X 5 is unchanged because the stock's corner is
                                 ' at X 0.
                                 Assert.Equal(0.5, hits.Single().Z)
                                 Assert.StartsWith("Rapid move into the stock", hits.Single().Description)
                             End Sub)
    End Sub

    <Fact>
    Public Sub LoadCl_FailsWithoutAnEngine_OrAFile()
        ' The engine is loaded once a process: forget it, so this control looks for it afresh.
        GetType(CutSimPaletteControl).GetField("_engineHandle", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, IntPtr.Zero)
        InPalette(Path.Combine(EngineDir, "no-such-folder"), Sub(c)
                                                                  Assert.Contains("engine folder was not found", Member(Of String)(c, "_message"))
                                                                  Assert.False(c.LoadCl(PostedJob()))
                                                              End Sub)
        ' Back on the real folder the cleared handle is loaded afresh, so no message is set and
        ' the failure below comes from the missing file alone.
        InPalette(EngineDir, Sub(c)
                                 Assert.Null(Member(Of String)(c, "_message"))
                                 Assert.False(c.LoadCl(Path.Combine(EngineDir, "missing.cl")))
                                 Assert.Equal("Load failed", Member(Of ToolStripLabel)(c, "_status").Text)
                             End Sub)
    End Sub

    <Fact>
    Public Sub EngineDirOverride_TrimsATrailingBackslash_AndIgnoresAMissingFolder()
        ' A fresh GUID-named folder, so nothing else has it; "N" formats the GUID as 32 digits
        ' without hyphens.
        Dim dir = Path.Combine(Path.GetTempPath(), "cutsim-engine-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Environment.SetEnvironmentVariable("CUTSIM_ENGINE_DIR", dir & "\")
        Assert.Equal(dir, CutSimLocator.GetEngineDirOverride())
        ' A folder that does not exist gives Nothing; the variable is left pointing at it, which
        ' InPalette overwrites before its next use.
        Environment.SetEnvironmentVariable("CUTSIM_ENGINE_DIR", dir & "-missing")
        Assert.Null(CutSimLocator.GetEngineDirOverride())
    End Sub
End Class
