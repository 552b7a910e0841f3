Option Explicit On
Option Strict On
Imports VALRETIA.Framework.Math
Namespace Geometry
''' <summary>
''' 2D Point
''' </summary>
Partial Public Class Point2D
    Inherits GeometryBase
#Region "Fields"
    Public Property x As Double
    Public Property y As Double
#End Region
#Region "Constructors"
    Public Sub New()
        x = 0.0
        y = 0.0
    End Sub
    Public Sub New(ByVal dx As Double, ByVal dy As Double)
        x = dx
        y = dy
    End Sub
    ''' <summary>
    ''' Constructor from Array of Double with the Constraint that the Array has
    ''' exact 2 Elements.
    ''' </summary>
    Public Sub New(ByVal PArray() As Double)
        Me.New()
        ' Any array with fewer than two elements leaves the origin. Elements after the second are
        ' ignored.
        If PArray.Length < 2 Then Exit Sub
        x = PArray(0)
        y = PArray(1)
    End Sub
    Public Sub New(ByVal pPoint As Point2D)
        If pPoint Is Nothing Then 'If Point is null then define as Origin
            x = 0.0
            y = 0.0
        Else 'copyconstructor
            x = pPoint.x
            y = pPoint.y
        End If
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Angle of the vector from the origin in radians, in the range [0, 2π). Components within
    ''' CompTolerance of zero count as zero, and the origin returns 0. For (1,-1), Atan gives -π/4,
    ''' adding π gives 3π/4, and adding π again gives 7π/4.
    ''' </summary>
    Public ReadOnly Property Angle() As Double
        Get
            Dim tx, ty As Double
            Dim phi As Double
            tx = x
            ty = y
            If System.Math.Abs(tx) < CompTolerance Then tx = 0.0
            If System.Math.Abs(ty) < CompTolerance Then ty = 0.0
            If tx = 0 And ty = 0 Then Return 0.0
            If tx = 0 Then
                phi = (System.Math.PI / 2)  'unit : radians
                If ty < 0 Then phi += System.Math.PI
                Return phi
            End If
            If ty = 0 Then
                phi = 0.0           'unit : radians
                If tx < 0 Then phi = System.Math.PI
                Return phi
            End If
            phi = System.Math.Atan(ty / tx)               'phi IS ALWAYS in the range of +- PI/2
            If phi < 0 Then phi += System.Math.PI   'ensure that phi is >=0
            If ty < 0 Then phi += System.Math.PI    'Third  or Fourth Quadrant
            Return phi

        End Get
    End Property
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Copies the values of the Parameter Pin to the current instance
    ''' </summary>
    ''' <param name="Pin">Source Point</param>
    Public Sub copy(ByVal Pin As Point2D)
        x = Pin.x
        y = Pin.y
    End Sub
    Public Overrides Function ToString() As String
        Return "{" + x.ToString + ":" + y.ToString + "}"
    End Function
    Public Function ToStringFormat(ByVal Format As String) As String
        Return "{" + x.ToString(Format) + ":" + y.ToString(Format) + "}"
    End Function
    ''' <summary>
    ''' Since length of P2D defines a Norm, this function defines the NORMSQUARED 
    ''' </summary>
    Public Function SquaredLength() As Double
        Return x * x + y * y
    End Function
    ''' <summary>
    ''' Returns the EUCLIDEAN LENGTH of point to origin
    ''' </summary>
    Public Function Length() As Double
        Return System.Math.Sqrt(x * x + y * y)
    End Function
    Public Function Perpendicular() As Point2D    'Rotate by Pi/2 counterclockwise
        Return New Point2D(-y, x)
    End Function
    Public Function Normalize() As Point2D
        Dim Length As Double = Me.Length
        ' Exact zero test. The zero vector is returned unchanged instead of dividing by zero.
        If Not Length = 0.0 Then
            Return New Point2D(x / Length, y / Length)
        Else
            Return New Point2D(Me)
        End If
    End Function
    Public Sub NormalizeMe()
        Dim Len As Double = Me.Length
        If Not Len = 0.0 Then
            x /= Len
            y /= Len
        End If
    End Sub
    ''' <summary>
    ''' Returns a vector of length Newlen in this direction, and a negative Newlen reverses it. For
    ''' example (3,4).Scale(10) is (6,8). The zero vector cannot be scaled and is returned as is.
    ''' </summary>
    Public Function Scale(ByRef Newlen As Double) As Point2D
        Dim Ln As Double
        Ln = Me.Length
        If Not Ln = 0.0 Then
            Return New Point2D((Newlen * x) / Ln, (Newlen * y) / Ln)
        Else
            Return New Point2D(Me)
        End If
    End Function
    Public Function LinearInterpolatedVector(ByVal Hi As Point2D, ByVal alpha As Double) As Point2D
        ' alpha 0 gives this point and 1 gives Hi. Values outside [0, 1] extrapolate along the
        ' same line.
        Return New Point2D(x + (Hi.x - x) * alpha, y + (Hi.y - y) * alpha)
    End Function
    Public Function DistanceBetweenPoints(ByRef b As Point2D) As Double
        Dim dx As Double = x - b.x
        Dim dy As Double = y - b.y
        Return System.Math.Sqrt((dx * dx) + (dy * dy))
    End Function
    ''' <summary>
    ''' Returns the Point Rotated CounterClockwise by Rad Angle
    ''' </summary>
    ''' <param name="alpha">Rad Angle</param>
    ''' <returns>Rotated Point</returns>
    Public Function RotatePoint(ByRef alpha As Double) As Point2D
        Dim sa As Double = System.Math.Sin(alpha)
        Dim ca As Double = System.Math.Cos(alpha)

        ' Rotation is about the origin, not about any other point.
        Return New Point2D(ca * x - sa * y, sa * x + ca * y)
    End Function
    ''' <summary>
    ''' Same quadrant handling as Angle, applied to the vector from this point to p2.
    ''' </summary>
    Public Function LineAngle(ByRef p2 As Point2D) As Double
        Dim tx As Double = p2.x - Me.x
        Dim ty As Double = p2.y - Me.y
        Dim phi As Double
        If System.Math.Abs(tx) < CompTolerance Then tx = 0.0
        If System.Math.Abs(ty) < CompTolerance Then ty = 0.0
        If tx = 0 And ty = 0 Then Return 0.0
        If tx = 0 Then
            phi = (System.Math.PI / 2)  'unit : radians
            If ty < 0 Then phi += System.Math.PI
            Return phi
        End If
        If ty = 0 Then
            phi = 0.0           'unit : radians
            If tx < 0 Then phi = System.Math.PI
            Return phi
        End If
        phi = System.Math.Atan(ty / tx)               'phi IS ALWAYS in the range of +- PI/2
        If phi < 0 Then phi += System.Math.PI   'ensure that phi is >=0
        If ty < 0 Then phi += System.Math.PI    'Third  or Fourth Quadrant
        Return phi
    End Function
    Public Function PointPositonToVectorAngle(ByRef pTest As Point2D, ByRef alpha As Double) As GeometryConstants.PointPositionLine
        Dim p3 As Point2D
        Dim y3 As Double

        ' Rotating the offset by -alpha turns the line direction onto +x. The sign of y then gives
        ' the side: positive is left, negative is right, and within CompTolerance is on the line.
        p3 = (pTest - Me).RotatePoint(-alpha)
        y3 = p3.y
        If MathExt.EqualWithTolerance(y3, 0.0, CompTolerance) Then Return GeometryConstants.PointPositionLine.LineOn
        If y3 < 0.0 Then Return GeometryConstants.PointPositionLine.LineRight
        Return GeometryConstants.PointPositionLine.LineLeft   'Left or right or on
    End Function
    ''' <summary>
    ''' Given Segment Points Q,R, this function calculates the Parameter t for r(t)= q+t(R-Q) where
    ''' r(t) Must Be a Point on Line QR.
    ''' Returns 
    ''' 0 .le. t .le. 1        if r(t)  is inside closed segment betwenn Q and R
    ''' -1                     if p < q !
    ''' -2                     if p > R
    ''' </summary>
    ''' <param name="Q">Start Point of Segment</param>
    ''' <param name="R">End Point of Segment</param>
    ''' <returns>Double</returns>
    ''' <remarks>Not checked if this Point_2D is a member of line (Q , R)</remarks>
    Public Function ParameterOfPointOnLineFromPointToPoint(ByRef Q As Point2D, ByRef R As Point2D) As Double
        Dim Dir As Point2D
        Dim MoreHorizontal As Boolean
        Dim Numer As Double 'calculate numerator
        Dim Denom As Double
        Dim p As Double
        Dim q1 As Double
        Dim r1 As Double

        ' The axis with the larger direction component is used, which keeps the divisor as large
        ' as possible. For Q=(0,0), R=(4,1) and this point at (1,0.25), the x axis is used and the
        ' result is 0.25.
        Dir = R - Q
        MoreHorizontal = (System.Math.Abs(Dir.x) >= System.Math.Abs(Dir.y))
        If MoreHorizontal Then 'The primary axis is horizontal
            Numer = Me.x     'Discriminate which value to compute
            p = Me.x
            q1 = Q.x
            r1 = R.x
            Denom = Dir.x
        Else   'The primary axis is vertical
            Numer = Me.y
            p = Me.y
            q1 = Q.y
            r1 = R.y
            Denom = Dir.y
        End If
        ' In both branches, -1 means the point lies before Q along the direction from Q to R, and
        ' -2 means it lies beyond R.
        If Denom > 0.0 Then    'same as direction q to r
            If p - q1 >= 0.0 And r1 - p >= 0 Then    'compare to q
                Return (Numer - q1) / Denom
            ElseIf p - q1 < 0.0 Then      'less than q
                Return -1.0
            Else   'Greater than r(p > r1)
                Return -2.0
            End If
        Else   'Vectors in opposit Directions
            If p - r1 >= 0.0 And q1 - p >= 0.0 Then  'compare to r
                Return (Numer - q1) / Denom
            ElseIf r1 - p < 0.0 Then
                Return -1.0
            Else
                Return -2.0
            End If
        End If
    End Function
    ''' <summary>
    ''' Given a vector(Line) which Start point is right of the other Point
    ''' calculates in which half plane Point IsLeft if on left side ,IsRight if on right side
    ''' IsON if point is on the Line.
    ''' </summary>
    ''' <param name="pTest">Point to test is a Member of the Line</param>
    ''' <param name="b">Start of Vector</param>
    ''' <returns><see cref="GeometryConstants.PointPositionLine">PointPositionLine</see></returns>
    Public Function PointPositonToVectorPoint(ByRef pTest As Point2D, ByRef b As Point2D) As GeometryConstants.PointPositionLine
        ' This point is the start of the vector and b sets its direction.
        Return Me.PointPositonToVectorAngle(pTest, Me.LineAngle(b))
    End Function
    Public Function PointPositionToCircle(ByRef pTest As Point2D, ByVal dRad As Double) As GeometryConstants.PointPositionCircle
        Dim temp As Double = (pTest - Me).Length - dRad
        ' Same on, inside and outside rule as Circle2D.PointIsInside, with the center at this
        ' point.
        If MathExt.EqualWithTolerance(temp, 0.0, CompTolerance) Then Return GeometryConstants.PointPositionCircle.CircleOn
        If temp < 0 Then Return GeometryConstants.PointPositionCircle.CircleInside
        Return GeometryConstants.PointPositionCircle.CircleOutside
    End Function
#End Region
#Region "Operators"
    Public Shared Operator -(ByVal pPoint As Point2D) As Point2D
        Return New Point2D(-pPoint.x, -pPoint.y)
    End Operator
    Public Shared Operator =(ByVal a As Point2D, ByVal b As Point2D) As Boolean
        ' Each coordinate is compared separately within CompTolerance. This equality is not
        ' transitive, so chains of nearly equal points can compare unequal at the ends.
        Return (System.Math.Abs(a.x - b.x) <= CompTolerance) And (System.Math.Abs(a.y - b.y) <= CompTolerance)
    End Operator
    Public Shared Operator <>(ByVal a As Point2D, ByVal b As Point2D) As Boolean
        Return Not (a = b)
    End Operator
    Public Shared Operator +(ByVal a As Point2D, ByVal b As Point2D) As Point2D
        Return New Point2D(a.x + b.x, a.y + b.y)
    End Operator
    Public Shared Operator -(ByVal a As Point2D, ByVal b As Point2D) As Point2D
        Return New Point2D(a.x - b.x, a.y - b.y)
    End Operator
    Public Shared Operator *(ByVal a As Point2D, ByVal Factor As Double) As Point2D
        Return New Point2D(Factor * a.x, Factor * a.y)
    End Operator
    ''' <summary>
    ''' Dot product, used by Line2D for the implicit form and projections.
    ''' </summary>
    Public Shared Operator *(ByVal a As Point2D, ByVal b As Point2D) As Double
        'Skalarmultiplikation
        Return (a.x * b.x + a.y * b.y)
    End Operator
    Public Overloads Shared Operator *(ByVal a As Point2D, ByVal m As Matrix2D) As Point2D
        Return a.MulPointByMatrix(m)
    End Operator
#End Region
End Class
End Namespace
