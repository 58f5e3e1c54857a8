Imports Autodesk.AutoCAD.Geometry

' The public arc helpers, against the worked values their comments give.
Public Class ArcMathTests
    Private ReadOnly rio As New elvaRio.elvaRio()

    <Fact>
    Public Sub CenterPt_IsMeasuredFromTheChordMidpoint()
        Dim c = rio.CenterPt(New Point3d(0, 0, 0), 1, New Point3d(2, 0, 7))
        Assert.Equal(New Point3d(1, 0, 7), c)
        c = rio.CenterPt(New Point3d(0, 0, 0), 0.5, New Point3d(2, 0, 0))
        Assert.Equal(1.0, c.X, 9)
        Assert.Equal(0.75, c.Y, 9)
        Assert.Equal(1.25, c.DistanceTo(New Point3d(0, 0, 0)), 9)
    End Sub

    <Fact>
    Public Sub Bulge3pts_IsTanOfAQuarterSweep_NegativeClockwise()
        ' Over the top from (0,0) to (2,0) is a clockwise half circle: bulge -1, centre (1,0).
        Dim b = rio.Bulge3pts(New Point3d(0, 0, 0), New Point3d(1, 1, 0), New Point3d(2, 0, 0))
        Assert.Equal(-1.0, b, 9)
        Assert.Equal(1.0, rio.CenterPt(New Point3d(0, 0, 0), b, New Point3d(2, 0, 0)).X, 9)
        ' A counterclockwise quarter circle about the origin, through a point off its middle.
        Dim a = Math.PI / 6
        b = rio.Bulge3pts(New Point3d(1, 0, 0), New Point3d(Math.Cos(a), Math.Sin(a), 0), New Point3d(0, 1, 0))
        Assert.Equal(Math.Tan(Math.PI / 8), b, 9)
    End Sub

    <Fact>
    Public Sub Angle2Points_RunsCounterclockwiseFromPlusX()
        Assert.Equal(1.5 * Math.PI, rio.Angle2Points(3, 4, 3, 4), 12)
        Assert.Equal(0.5 * Math.PI, rio.Angle2Points(0, 0, 0, 2), 12)
        Assert.Equal(Math.PI, rio.Angle2Points(0, 0, -2, 0), 12)
        Assert.Equal(Math.PI / 4, rio.Angle2Points(0, 0, 1, 1), 12)
        Assert.Equal(3 * Math.PI / 4, rio.Angle2Points(0, 0, -1, 1), 12)
        Assert.Equal(5 * Math.PI / 4, rio.Angle2Points(0, 0, -1, -1), 12)
        Assert.Equal(7 * Math.PI / 4, rio.Angle2Points(0, 0, 1, -1), 12)
    End Sub

    <Fact>
    Public Sub PtToPtArc_SplitsAHalfCircleOfRadius10IntoTwelvePoints()
        Dim pts = rio.PtToPtArc(New Point3d(0, 0, 5), New Point3d(20, 0, 9), 1, 0.1)
        Assert.Equal(12, pts.Count)
        Assert.Equal(New Point3d(0, 0, 5), pts(1))
        Assert.Equal(New Point3d(20, 0, 5), pts(12))
        For Each p As Point3d In pts
            Assert.Equal(10.0, p.DistanceTo(New Point3d(10, 0, 5)), 9)
        Next
        ' Counterclockwise from (0,0) to (20,0) runs below the chord.
        Assert.True(CType(pts(6), Point3d).Y < 0)
        ' A tolerance at or above the radius still gives the minimum of four points.
        Assert.Equal(4, rio.PtToPtArc(New Point3d(0, 0, 0), New Point3d(2, 0, 0), 1, 5).Count)
    End Sub
End Class
