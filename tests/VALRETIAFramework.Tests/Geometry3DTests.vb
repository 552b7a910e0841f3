' Checks the 3D geometry types with xUnit facts: point arithmetic, line and plane distances,
' intersections, Matrix3D transforms, products and inversion. Expected values come from small
' coordinates that can be traced by hand. The matrix facts lean on the row-vector convention,
' where p*(a*b) = (p*a)*b.
Imports VALRETIA.Framework.Geometry

Public Class Geometry3DTests
    Private Const HalfPi As Double = System.Math.PI / 2

    <Fact>
    Public Sub PointArithmeticCrossAndCollinear()
        Dim a As New Point3D(1, 2, 3)
        Assert.True(a + New Point3D(1, 1, 1) = New Point3D(2, 3, 4))
        Assert.True(-a = New Point3D(-1, -2, -3))
        ' Dot product with itself: 1 + 4 + 9 = 14.
        Assert.Equal(14.0, a * a)
        Assert.True(New Point3D(1, 0, 0).Cross(New Point3D(0, 1, 0)) = New Point3D(0, 0, 1))
        Assert.Equal(5.0, New Point3D(0, 3, 4).Distance(New Point3D(0, 0, 0)))
        Assert.True(New Point3D(0, 0, 0).Collinear(New Point3D(1, 1, 1), New Point3D(3, 3, 3)))
        Assert.False(New Point3D(0, 0, 0).Collinear(New Point3D(1, 1, 1), New Point3D(3, 3, 2)))
    End Sub

    <Fact>
    Public Sub LineDistances()
        Dim l As New Line3D(New Point3D(0, 0, 0), New Point3D(4, 0, 0))
        ' The line runs along the x axis. (9,3,0) is past the end at x = 4, yet its distance from
        ' the unbounded line is 3.
        Assert.Equal(3.0, l.DistanceFromPoint(New Point3D(9, 3, 0)), 10)
        ' For the segment, (1,2,0) has its foot inside, giving 2. (-3,4,0) and (7,4,0) are nearest
        ' the ends (0,0,0) and (4,0,0), each at sqrt(9 + 16) = 5.
        Assert.Equal(2.0, l.DistancePointToLineSegment(New Point3D(1, 2, 0)), 10)
        Assert.Equal(5.0, l.DistancePointToLineSegment(New Point3D(-3, 4, 0)), 10)
        Assert.Equal(5.0, l.DistancePointToLineSegment(New Point3D(7, 4, 0)), 10)
        Assert.True(l.IsPointOnLine(New Point3D(-7, 0, 0)))
        ' This constructor takes a point and a direction. The line through (0,0,2) along -y is
        ' skew to the x axis, and their common perpendicular runs along z with length 2.
        Dim skew As New Line3D(New Point3D(0, 0, 2), 0, -1, 0)
        Assert.True(l.IsPerpendicular(skew))
        Assert.Equal(2.0, l.Distance(skew), 10)
        Dim parallel As New Line3D(New Point3D(0, 3, 0), New Point3D(1, 3, 0))
        Assert.True(l.IsParallel(parallel))
        Assert.Equal(3.0, l.Distance(parallel), 10)
        ' Two equal points give a zero-length direction, and the distance is expected to be NaN
        ' rather than an exception.
        Assert.True(Double.IsNaN(New Line3D(New Point3D(1, 1, 1), New Point3D(1, 1, 1)).DistanceFromPoint(New Point3D(0, 0, 0))))
    End Sub

    <Fact>
    Public Sub PlaneDistanceAndLineIntersect()
        ' Three points on z = 1 give the normal (0,0,1) and constant -1. (7,8,5) is 5 - 1 = 4
        ' away.
        Dim pl As New Plane3D(New Point3D(0, 0, 1), New Point3D(1, 0, 1), New Point3D(0, 1, 1))
        Assert.True(pl.IsValidPlane)
        Assert.Equal("{ 0*x + 0*y + 1*z + -1 = 0 }", pl.ToString())
        Assert.Equal(4.0, pl.Distance(New Point3D(7, 8, 5)), 10)
        Assert.True(pl.IsPointOnPlane(New Point3D(5, -5, 1)))
        ' The line from the origin along (0,0,2) reaches z = 1 at parameter 0.5, the point
        ' (0,0,1). A line along x is parallel to the plane and yields Nothing.
        Assert.True(pl.LineIntersect(New Line3D(New Point3D(0, 0, 0), 0, 0, 2)) = New Point3D(0, 0, 1))
        Assert.Null(pl.LineIntersect(New Line3D(New Point3D(0, 0, 0), 1, 0, 0)))
        Dim wall As New Plane3D(New Point3D(0, 0, 0), New Point3D(0, 1, 0), New Point3D(0, 0, 1))
        ' The wall is x = 0. Its normal along x is at right angles to the normal along z.
        Assert.True(pl.IsPerpendicular(wall))
        ' Three collinear points span no plane.
        Assert.False(New Plane3D(New Point3D(0, 0, 0), New Point3D(1, 1, 1), New Point3D(2, 2, 2)).IsValidPlane)
    End Sub

    <Fact>
    Public Sub MatrixTransformsPoint()
        Dim p As New Point3D(1, 0, 0)
        Assert.True(p * New Matrix3D(2, 3, 4) = New Point3D(3, 3, 4))
        ' These match InitToRotate turning axis u towards axis v: Z moves x to y, X moves y to z,
        ' Y moves z to x.
        Assert.True(p * New Matrix3D(Matrix3D.Matrix3DRotationAxis.ZAxis, HalfPi) = New Point3D(0, 1, 0))
        Assert.True(New Point3D(0, 1, 0) * New Matrix3D(Matrix3D.Matrix3DRotationAxis.XAxis, HalfPi) = New Point3D(0, 0, 1))
        Assert.True(New Point3D(0, 0, 1) * New Matrix3D(Matrix3D.Matrix3DRotationAxis.YAxis, HalfPi) = New Point3D(1, 0, 0))
        ' Elements 4, 8 and 12, the last column as printed, are the translation. (1,1,1) maps to
        ' (2 + 5, 2 + 6, 2 + 7) = (7, 8, 9).
        Dim m As New Matrix3D(New Double() {2, 0, 0, 5, 0, 2, 0, 6, 0, 0, 2, 7, 0, 0, 0, 1})
        Assert.Equal("{{2:0:0:5}{0:2:0:6}{0:0:2:7}{0:0:0:1}}", m.ToString())
        Assert.True(New Point3D(1, 1, 1) * m = New Point3D(7, 8, 9))
    End Sub

    <Fact>
    Public Sub MatrixProductInvertAndEquality()
        Dim t As New Matrix3D(1, 2, 3)
        Dim r As New Matrix3D(Matrix3D.Matrix3DRotationAxis.ZAxis, HalfPi)
        Dim p As New Point3D(1, 0, 0)
        Assert.True(p * (t * r) = (p * t) * r)
        ' Translate then rotate: (1,0,0) becomes (2,2,3), then the quarter turn about z sends
        ' (x,y) to (-y,x), giving (-2,2,3).
        Assert.True(p * (t * r) = New Point3D(-2, 2, 3))
        Dim m As Matrix3D = t * r
        ' The string captured before Invert shows that inversion leaves m unchanged, since Gauss
        ' eliminates on a clone.
        Dim before As String = m.ToString()
        Assert.True(m * m.Invert() = New Matrix3D(True))
        Assert.Equal(before, m.ToString())
        ' The second row (2,4,0,0) is twice the first, so elimination finds a zero pivot. Invert
        ' gives Nothing, and the matrix is still expected unchanged.
        Dim singular As New Matrix3D(New Double() {1, 2, 0, 0, 2, 4, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
        Assert.Null(singular.Invert())
        Assert.Equal("{{1:2:0:0}{2:4:0:0}{0:0:1:0}{0:0:0:1}}", singular.ToString())
        Assert.True(m <> t)
        Assert.False(m = t)
    End Sub
End Class
