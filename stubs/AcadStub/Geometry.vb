' Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry: points, vectors, planes and matrices, with only
' the members the plug-in calls. AutoCAD itself can't be had here.
Imports System.Math

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Function DistanceTo(p As Point3d) As Double
            Return GetVectorTo(p).Length
        End Function
        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p.X - X, p.Y - Y, p.Z - Z)
        End Function
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Vector3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Friend Function Dot(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Friend Function Cross(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        Friend Function Unit() As Vector3d
            Dim l = Length
            Return New Vector3d(X / l, Y / l, Z / l)
        End Function

        ''' <summary>Angle of the vector projected on the plane, from the plane's X axis about its normal, in [0, 2pi).</summary>
        Public Function AngleOnPlane(p As Plane) As Double
            Dim xAxis = ArbitraryXAxis(p.Normal)
            Dim yAxis = p.Normal.Unit.Cross(xAxis)
            Dim a = Atan2(Dot(yAxis), Dot(xAxis))
            Return If(a < 0, a + 2 * PI, a)
        End Function

        ''' <summary>Angle from this vector to v, counterclockwise about referenceAxis, in [0, 2pi).</summary>
        Public Function GetAngleTo(v As Vector3d, referenceAxis As Vector3d) As Double
            Dim c = Cross(v)
            Dim a = Atan2(c.Length, Dot(v))
            If c.Dot(referenceAxis) < 0 Then a = 2 * PI - a
            Return a
        End Function

        ' AutoCAD's arbitrary axis rule: the X axis of the system whose Z axis is n.
        Friend Shared Function ArbitraryXAxis(n As Vector3d) As Vector3d
            n = n.Unit
            If Abs(n.X) < 1 / 64.0 AndAlso Abs(n.Y) < 1 / 64.0 Then Return New Vector3d(0, 1, 0).Cross(n).Unit
            Return New Vector3d(0, 0, 1).Cross(n).Unit
        End Function
    End Structure

    Public Class Plane
        Public ReadOnly Origin As Point3d
        Public ReadOnly Normal As Vector3d
        Public Sub New(origin As Point3d, normal As Vector3d)
            Me.Origin = origin : Me.Normal = normal
        End Sub
    End Class

    Public Structure Point2d
        Public ReadOnly X, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Function GetVectorTo(p As Point2d) As Vector2d
            Return New Vector2d(p.X - X, p.Y - Y)
        End Function
        Public Function GetDistanceTo(p As Point2d) As Double
            Return GetVectorTo(p).Length
        End Function
        Public Shared Operator -(a As Point2d, b As Point2d) As Vector2d
            Return b.GetVectorTo(a)
        End Operator
        Public Shared Operator +(a As Point2d, v As Vector2d) As Point2d
            Return New Point2d(a.X + v.X, a.Y + v.Y)
        End Operator
    End Structure

    Public Structure Vector2d
        Public ReadOnly X, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Sqrt(X * X + Y * Y)
            End Get
        End Property
        ''' <summary>Direction from +X, in [0, 2pi).</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim a = Atan2(Y, X)
                Return If(a < 0, a + 2 * PI, a)
            End Get
        End Property
        Public Shared Operator /(v As Vector2d, d As Double) As Vector2d
            Return New Vector2d(v.X / d, v.Y / d)
        End Operator
    End Structure

    Public Structure CoordinateSystem3d
        Public ReadOnly Zaxis As Vector3d
        Public Sub New(z As Vector3d)
            Zaxis = z
        End Sub
    End Structure

    ''' <summary>A 4x4 affine matrix, row-major.</summary>
    Public Structure Matrix3d
        Private _m As Double()

        Private ReadOnly Property M As Double()
            Get
                If _m Is Nothing Then _m = New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1}
                Return _m
            End Get
        End Property

        Friend Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d()
            End Get
        End Property

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Dim r As New Matrix3d()
            r.M(3) = v.X : r.M(7) = v.Y : r.M(11) = v.Z
            Return r
        End Function

        ''' <summary>The ECS of a plane: its columns are the plane's axes by the arbitrary axis rule.</summary>
        Friend Shared Function PlaneToWorld(normal As Vector3d) As Matrix3d
            Dim z = normal.Unit, x = Vector3d.ArbitraryXAxis(normal), y = z.Cross(x)
            Dim r As New Matrix3d()
            r._m = New Double() {x.X, y.X, z.X, 0, x.Y, y.Y, z.Y, 0, x.Z, y.Z, z.Z, 0, 0, 0, 0, 1}
            Return r
        End Function

        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(New Vector3d(M(2), M(6), M(10)))
            End Get
        End Property

        ''' <summary>Gauss-Jordan inverse.</summary>
        Public ReadOnly Property Inverse As Matrix3d
            Get
                Dim a = CType(M.Clone(), Double()), r As New Matrix3d()
                Dim b = r.M
                For c = 0 To 3
                    Dim p = c
                    For k = c + 1 To 3
                        If Abs(a(k * 4 + c)) > Abs(a(p * 4 + c)) Then p = k
                    Next
                    For j = 0 To 3
                        Dim t = a(c * 4 + j) : a(c * 4 + j) = a(p * 4 + j) : a(p * 4 + j) = t
                        t = b(c * 4 + j) : b(c * 4 + j) = b(p * 4 + j) : b(p * 4 + j) = t
                    Next
                    Dim d = a(c * 4 + c)
                    For j = 0 To 3
                        a(c * 4 + j) /= d : b(c * 4 + j) /= d
                    Next
                    For k = 0 To 3
                        If k <> c Then
                            Dim f = a(k * 4 + c)
                            For j = 0 To 3
                                a(k * 4 + j) -= f * a(c * 4 + j) : b(k * 4 + j) -= f * b(c * 4 + j)
                            Next
                        End If
                    Next
                Next
                Return r
            End Get
        End Property

        Friend Function Apply(p As Point3d) As Point3d
            Dim a = M
            Return New Point3d(a(0) * p.X + a(1) * p.Y + a(2) * p.Z + a(3),
                               a(4) * p.X + a(5) * p.Y + a(6) * p.Z + a(7),
                               a(8) * p.X + a(9) * p.Y + a(10) * p.Z + a(11))
        End Function
    End Structure

    Public Class Point3dCollection
        Inherits List(Of Point3d)
    End Class

    Public Class Point2dCollection
        Inherits List(Of Point2d)
    End Class

    Public Class DoubleCollection
        Inherits List(Of Double)
    End Class

    Public Class LineSegment2d
        Public ReadOnly Property StartPoint As Point2d
        Public ReadOnly Property EndPoint As Point2d
        Public Sub New(s As Point2d, e As Point2d)
            StartPoint = s : EndPoint = e
        End Sub
    End Class

    ''' <summary>The arc from s to e whose bulge (tan of a quarter of its sweep, negative clockwise) is b.</summary>
    Public Class CircularArc2d
        Public ReadOnly Property StartPoint As Point2d
        Public ReadOnly Property EndPoint As Point2d
        Public ReadOnly Property Center As Point2d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property IsClockWise As Boolean
        Public Sub New(s As Point2d, e As Point2d, b As Double)
            StartPoint = s : EndPoint = e : IsClockWise = b < 0
            Dim d = s.GetVectorTo(e), f = (1 - b * b) / (4 * b)
            Center = New Point2d((s.X + e.X) / 2 - d.Y * f, (s.Y + e.Y) / 2 + d.X * f)
            Radius = d.Length * (1 + b * b) / (4 * Abs(b))
        End Sub

        ''' <summary>True when the direction at angle a from the centre lies on the arc.</summary>
        Friend Function Spans(a As Double) As Boolean
            Dim s = Center.GetVectorTo(StartPoint).Angle, e = Center.GetVectorTo(EndPoint).Angle
            If IsClockWise Then
                Dim t = s : s = e : e = t
            End If
            Dim sweep = e - s, off = a - s
            If sweep <= 0 Then sweep += 2 * PI
            If off < 0 Then off += 2 * PI
            Return off <= sweep
        End Function
    End Class

End Namespace
