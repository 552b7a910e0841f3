' Checks the 2D geometry types with xUnit facts: points, lines, circles, axis-aligned areas and
' Matrix2D. Each fact builds values from small coordinates so that the expected result can be
' worked out by hand. Point, line, area and matrix results are compared with the types' own =
' operators. Scalar results use Assert.Equal, often to 10 decimal places where trigonometry is
' involved.
Imports VALRETIA.Framework.Geometry
Imports VALRETIA.Framework.Geometry.GeometryConstants

Public Class Geometry2DTests
    ''' <summary>
    ''' Quarter turn in radians. Math.Cos(HalfPi) is about 6e-17 rather than 0, so the rotated
    ''' points below are compared with the types' = operators and not bit for bit.
    ''' </summary>
    Private Const HalfPi As Double = System.Math.PI / 2

    <Fact>
    Public Sub PointArithmeticLengthAngleRotation()
        Dim p As New Point2D(3, 4)
        Assert.True(p + New Point2D(1, 1) = New Point2D(4, 5))
        Assert.True(p - New Point2D(1, 1) = New Point2D(2, 3))
        Assert.True(p * 2.0 = New Point2D(6, 8))
        ' Dot product: 3*1 + 4*2 = 11.
        Assert.Equal(11.0, p * New Point2D(1, 2))
        Assert.Equal(5.0, p.Length())
        Assert.Equal(5.0, p.DistanceBetweenPoints(New Point2D(0, 0)))
        ' Counterclockwise quarter turn: (x, y) becomes (x*cos - y*sin, x*sin + y*cos) = (-4, 3).
        Assert.True(p.RotatePoint(HalfPi) = New Point2D(-4, 3))
        ' Angle is expected in [0, 2*pi), so (1, -1) gives 7*pi/4 rather than -pi/4.
        Assert.Equal(7 * System.Math.PI / 4, New Point2D(1, -1).Angle, 10)
        Assert.Equal(System.Math.PI, New Point2D(-2, 0).Angle, 10)
        ' The direction from (0,0) straight down to (0,-1) is 3*pi/2 on the same scale.
        Assert.Equal(3 * HalfPi, New Point2D(0, 0).LineAngle(New Point2D(0, -1)), 10)
    End Sub

    <Fact>
    Public Sub PointSideOfLineAndCircle()
        Dim a As New Point2D(0, 0)
        Dim b As New Point2D(2, 0)
        ' The line runs from a towards b along +x, so (1,1) is to its left and (1,-1) to its
        ' right. (5,0) lies beyond b but still counts as on the line, so the whole line is tested,
        ' not the segment a-b.
        Assert.Equal(PointPositionLine.LineLeft, a.PointPositonToVectorPoint(New Point2D(1, 1), b))
        Assert.Equal(PointPositionLine.LineRight, a.PointPositonToVectorPoint(New Point2D(1, -1), b))
        Assert.Equal(PointPositionLine.LineOn, a.PointPositonToVectorPoint(New Point2D(5, 0), b))
        ' Circle around a with radius 2: distance 1 is inside, 2 on the rim, 3 outside.
        Assert.Equal(PointPositionCircle.CircleInside, a.PointPositionToCircle(New Point2D(1, 0), 2))
        Assert.Equal(PointPositionCircle.CircleOn, a.PointPositionToCircle(New Point2D(0, 2), 2))
        Assert.Equal(PointPositionCircle.CircleOutside, a.PointPositionToCircle(New Point2D(3, 0), 2))
    End Sub

    <Fact>
    Public Sub ParameterOfPointOnSegment()
        Dim q As New Point2D(0, 0)
        Dim r As New Point2D(4, 1)
        ' (1, 0.25) = q + 0.25*(r - q). The two points off the line do not give their projections,
        ' which would be -4/17 for (-1,0) and 20/17 for (5,0). Instead they give -1 (before q) and
        ' -2 (past r).
        Assert.Equal(0.25, New Point2D(1, 0.25).ParameterOfPointOnLineFromPointToPoint(q, r))
        Assert.Equal(-1.0, New Point2D(-1, 0).ParameterOfPointOnLineFromPointToPoint(q, r))
        Assert.Equal(-2.0, New Point2D(5, 0).ParameterOfPointOnLineFromPointToPoint(q, r))
        ' Swapping the ends measures from r instead: 1 - 0.25 = 0.75.
        Assert.Equal(0.75, New Point2D(1, 0.25).ParameterOfPointOnLineFromPointToPoint(r, q))
    End Sub

    <Fact>
    Public Sub LineIntersectionProjectionDistance()
        Dim horizontal As New Line2D(New Point2D(0, 2), New Point2D(5, 2))
        Dim vertical As New Line2D(New Point2D(3, 0), New Point2D(3, 1))
        ' The crossing (3,2) lies outside the segment from (3,0) to (3,1) that defines vertical,
        ' so both lines are treated as unbounded.
        Assert.True(horizontal.PointIntersectWithLine(vertical) = New Point2D(3, 2))
        ' hit starts as Nothing and is expected to be set afterwards, which a ByVal reference
        ' argument could not do. The parameter is therefore ByRef.
        Dim hit As Point2D = Nothing
        Assert.True(horizontal.PointOfIntersectionLineLine(vertical, hit))
        Assert.True(hit = New Point2D(3, 2))
        ' The foot of the perpendicular from (3,5) onto y = 2 is (3,2), at distance 3. The point
        ' nearest the origin is (0,2), at length 2.
        Assert.True(horizontal.PointOnLineNearestPoint(New Point2D(3, 5)) = New Point2D(3, 2))
        Assert.Equal(3.0, horizontal.DistanceFromPoint(New Point2D(3, 5)), 10)
        Assert.Equal(2.0, horizontal.PointOnLineNearestOrigin().Length(), 10)
    End Sub

    <Fact>
    Public Sub LineParallelAndImplicitForm()
        Dim a As New Line2D(New Point2D(0, 2), New Point2D(5, 2))
        Dim b As New Line2D(New Point2D(0, 7), New Point2D(1, 7))
        ' Both lines are horizontal, so they are parallel, but y = 2 and y = 7 are distinct lines.
        ' With no crossing, PointIntersectWithLine returns Nothing.
        Assert.True(a.IsParallelTo(b))
        Assert.False(a.IsCollinearTo(b))
        Assert.Null(a.PointIntersectWithLine(b))
        ' hit is preset so the fact can show that a failed intersection leaves the output argument
        ' untouched.
        Dim hit As New Point2D(9, 9)
        Assert.False(a.PointOfIntersectionLineLine(b, hit))
        Assert.True(hit = New Point2D(9, 9))
        ' y = 2 given as an unnormalized implicit form 0*x + 3*y - 6 = 0
        Dim c As New Line2D
        ' Normal (0,3) with constant -6 means 3y - 6 = 0, that is y = 2. The distance from (1,5)
        ' is expected as 3 = |5 - 2|. With the unscaled normal it would be 3*5 - 6 = 9, so
        ' SetImplicit must scale the form.
        c.SetImplicit(New Point2D(0, 3), -6)
        Assert.True(c.IsNormalized)
        Assert.Equal(3.0, c.DistanceFromPoint(New Point2D(1, 5)), 10)
        Assert.True(c = New Line2D(New Point2D(5, 2), New Point2D(0, 2)) Or c = a)
        Assert.False(a = New Line2D(New Point2D(5, 2), New Point2D(0, 2)))
    End Sub

    <Fact>
    Public Sub CircleRimAndEquality()
        Dim c As New Circle2D(1, 1, 2)
        ' Centre (1,1), radius 2: (3,1) is 2 away (on the rim), (1,2) is 1 away (inside), (4,1) is
        ' 3 away (outside).
        Assert.Equal(PointPositionCircle.CircleOn, c.PointIsInside(New Point2D(3, 1)))
        Assert.Equal(PointPositionCircle.CircleInside, c.PointIsInside(New Point2D(1, 2)))
        Assert.Equal(PointPositionCircle.CircleOutside, c.PointIsInside(New Point2D(4, 1)))
        ' A negative radius is expected to be stored as its absolute value.
        c.Radius = -3
        Assert.Equal(3.0, c.Radius)
        Assert.True(c = New Circle2D(New Point2D(1, 1), 3))
        Assert.True(c <> New Circle2D(New Point2D(1, 1), 2))
    End Sub

    <Fact>
    Public Sub AreaGrowsContainsAndIntersects()
        ' A new Area2D is not valid. After (2,3) and (-1,5) it spans x -1..2 and y 3..5, an area
        ' of 3*2 = 6.
        Dim a As New Area2D
        Assert.False(a.IsValidArea)
        a.AddPoint(2, 3)
        a.AddPoint(New Point2D(-1, 5))
        Assert.Equal(6.0, a.Area)
        ' (2,5) is a corner, so the border counts as inside. x = 2.1 is just past the right edge.
        Assert.True(a.IsPointInside(2, 5))
        Assert.False(a.IsPointInside(2.1, 4))
        Dim b As New Area2D(New Point2D(0, 4), New Point2D(1, 4.5))
        Assert.True(a.IsAreaInside(b))
        Assert.True(a.AreaIntersects(b))
        Dim touching As New Area2D(2, 0, 4, 3)
        Assert.True(a.IsAreaOutside(touching))
        ' + gives the box around both: x -1..4, y 0..5.
        Dim sum As Area2D = a + touching
        Assert.True(sum = New Area2D(-1, 0, 4, 5))
        Dim copy As New Area2D
        copy.Copy(sum)
        Assert.True(copy = sum)
        ' When the first corner lies above and right of the second, the area is expected to be
        ' invalid rather than reordered.
        Assert.False(New Area2D(1, 1, 0, 0).IsValidArea)
    End Sub

    <Fact>
    Public Sub MatrixTransformsPoint()
        Dim p As New Point2D(1, 0)
        Assert.True(p * New Matrix2D(True) = p)
        ' Translation by (2,3) moves (1,0) to (3,3).
        Assert.True(p * New Matrix2D(2.0, 3.0) = New Point2D(3, 3))
        Assert.True(p * New Matrix2D(HalfPi) = New Point2D(0, 1))
        ' Rows as ToString prints them: the third column holds the translation.
        Dim m As New Matrix2D(New Double() {2, 0, 5, 0, 2, 6, 0, 0, 1})
        Assert.Equal("{{2:0:5}{0:2:6}{0:0:1}}", m.ToString())
        Assert.True(New Point2D(1, 1) * m = New Point2D(7, 8))
        Assert.True(m = New Matrix2D(New Double() {2, 0, 5, 0, 2, 6, 0, 0, 1}))
        Assert.True(m <> New Matrix2D(True))
        ' A Matrix2D built without arguments is expected to differ from the identity.
        Assert.False(New Matrix2D() = New Matrix2D(True))
    End Sub
End Class
