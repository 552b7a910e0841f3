' Circle held as a center point and a radius. Constructors and copy take their own Point2D copy
' and the Center getter returns a copy, so callers never share the stored center, while the Center
' setter writes coordinates into the existing point. Position tests and equality use the inherited
' CompTolerance.
Option Explicit On
Option Strict On
Namespace Geometry
''' <summary>
''' Class Circle2D
''' </summary>
Public Class Circle2D
    Inherits GeometryBase
#Region "Fields"
    Dim C As Point2D
    Dim r As Double
#End Region
#Region "Constructor"
    Public Sub New()
        C = New Point2D(0.0, 0.0)
        r = 1.0
    End Sub
    Public Sub New(ByVal cCircle As Circle2D)
        C = New Point2D(cCircle.C)
        r = cCircle.r
    End Sub
    Public Sub New(ByVal P As Point2D, ByVal Rad As Double)
        C = New Point2D(P)
        r = Rad
    End Sub
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal Rad As Double)
        C = New Point2D(x, y)
        r = Rad
    End Sub
#End Region
#Region "Properties"
    Public Property Center() As Point2D
        Get
            Return New Point2D(C)
        End Get
        Set(ByVal pNew As Point2D)
            C.x = pNew.x
            C.y = pNew.y
        End Set
    End Property
    Public Property Radius() As Double
        Get
            Return r
        End Get
        Set(ByVal NewRadius As Double)
            ' Only this setter takes the absolute value; the constructors store Rad exactly as
            ' given.
            r = System.Math.Abs(NewRadius)
        End Set
    End Property
#End Region
#Region "Public Methods"
    Public Sub copy(ByVal cCircle As Circle2D)
        C = New Point2D(cCircle.C)
        r = cCircle.r
    End Sub
    Public Overrides Function ToString() As String
        Return "{C:" + C.ToString + "R:" + r.ToString + "}"
    End Function
    Public Function ToStringFormat(ByVal Format As String) As String
        Return "{C:" + C.ToStringFormat(Format) + "R:" + r.ToString(Format) + "}"
    End Function
    Public Function PointIsInside(ByRef Px As Point2D) As GeometryConstants.PointPositionCircle
        Dim temp As Double

        ' temp is the signed distance from the circumference: with center (0,0) and radius 1,
        ' point (2,0) gives 1 and is outside, while point (1,0) gives 0 and lies on the circle.
        temp = (Px - C).Length - Radius
        If System.Math.Abs(temp) < CompTolerance Then
            Return GeometryConstants.PointPositionCircle.CircleOn
        Else
            If temp < 0 Then
                Return GeometryConstants.PointPositionCircle.CircleInside
            Else
                Return GeometryConstants.PointPositionCircle.CircleOutside
            End If
        End If
    End Function
#End Region
#Region "Operators"
    Public Shared Operator =(ByVal a As Circle2D, ByVal b As Circle2D) As Boolean
        ' Centers use Point2D's tolerant equality on each coordinate, and radii may differ by at
        ' most CompTolerance.
        Return ((a.Center = b.Center) And (System.Math.Abs(a.Radius - b.Radius) <= CompTolerance))
    End Operator
    Public Shared Operator <>(ByVal a As Circle2D, ByVal b As Circle2D) As Boolean
        Return ((a.Center <> b.Center) Or (System.Math.Abs(a.Radius - b.Radius) > CompTolerance))
    End Operator
#End Region
End Class
End Namespace
