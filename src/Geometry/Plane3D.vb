' Describes a plane through three points in two forms. One form is a point P0 with in-plane
' vectors U and V and a unit normal N. The other is the implicit equation A*x + B*y + C*z + D = 0.
' Both forms are filled only when the points are not collinear; otherwise IsValidPlane is False,
' the vectors stay Nothing and A..D stay zero. IsPointOnPlane and IsParallel use N, while
' Distance, IsPerpendicular, ToString and LineIntersect use the coefficients.
Imports VALRETIA.Framework.Math
Imports System.Math

Namespace Geometry
    Public Class Plane3D
        Inherits GeometryBase

#Region "Class Fields"
        Dim _IsValidPlane As Boolean = False
        Dim _P0 As Point3D
        Dim _N As Point3D
        Dim _dist As Double
        Dim _U As Point3D
        Dim _V As Point3D
        Dim _Normalized As Boolean

        Dim _A, _B, _C, _D As Double
#End Region

#Region "Constructors"

        ''' <summary>
        ''' Copies every field and clones the vectors. For an invalid source the unset vectors
        ''' become origin points, because Point3D's copy constructor maps Nothing to zero.
        ''' </summary>
        Public Sub New(ByVal PL As Plane3D)
            _IsValidPlane = PL._IsValidPlane
            _P0 = New Point3D(PL._P0)
            _N = New Point3D(PL._N)
            _dist = PL._dist
            _U = New Point3D(PL._U)
            _V = New Point3D(PL._V)
            _Normalized = PL._Normalized
            _A = PL._A
            _B = PL._B
            _C = PL._C
            _D = PL._D
        End Sub

        Public Sub New(ByVal p1 As Point3D, ByVal p2 As Point3D, ByVal p3 As Point3D)

            ' Collinear points span no plane, so no other field is set.
            If (p1.Collinear(p2, p3)) Then
                _IsValidPlane = False
            Else
                _IsValidPlane = True
                _P0 = New Point3D(p1)
                _U = New Point3D(p2 - p1)
                _V = New Point3D(p3 - p1)
                _N = _U.Cross(_V).Normalize
                ' A, B and C expand (p2-p1) x (p3-p1), so (A,B,C) is an unnormalised normal
                ' parallel to N. For example, p1 = (0,0,0), p2 = (1,0,0) and p3 = (0,1,0) give A =
                ' 0, B = 0, C = 1.
                _A = p2.y * p3.z - p3.y * p2.z - p1.y * (p3.z - p2.z) + p1.z * (p3.y - p2.y)
                _B = p1.x * (p3.z - p2.z) - (p2.x * p3.z - p3.x * p2.z) + p1.z * (p2.x - p3.x)
                _C = p1.x * (p2.y - p3.y) - p1.y * (p2.x - p3.x) + (p2.x * p3.y - p3.x * p2.y)
                ' D equals minus (A,B,C)·p1, which makes the equation vanish at p1. For example,
                ' p1 = (0,0,1), p2 = (1,0,1) and p3 = (0,1,1) give (p1 x p2)·p3 = 1, so D = -1 and
                ' the plane is z - 1 = 0.
                _D = -(p1.Cross(p2) * p3)
            End If



        End Sub

#End Region

#Region "Properties"
        Public ReadOnly Property IsValidPlane As Boolean
            Get
                Return _IsValidPlane
            End Get
        End Property

        Public ReadOnly Property P0 As Point3D
            Get
                Return New Point3D(_P0)
            End Get
        End Property

        Public ReadOnly Property N As Point3D
            Get
                Return New Point3D(_N)
            End Get
        End Property

        ''' <summary>
        ''' Distance of plane from world origin
        ''' </summary>
        Public ReadOnly Property dist As Double
            Get
                Return _dist
            End Get
        End Property

        Public ReadOnly Property U As Point3D
            Get
                Return New Point3D(_U)
            End Get
        End Property

        Public ReadOnly Property V As Point3D
            Get
                Return New Point3D(_V)
            End Get
        End Property


        Public ReadOnly Property A As Double
            Get
                Return _A
            End Get
        End Property
        Public ReadOnly Property B As Double
            Get
                Return _B
            End Get

        End Property
        Public ReadOnly Property C As Double
            Get
                Return _C
            End Get
        End Property


        Public ReadOnly Property D As Double
            Get
                Return _D
            End Get
        End Property
        Public ReadOnly Property IsNormalized As Boolean
            Get
                Return _Normalized
            End Get
        End Property


#End Region

#Region "Public Methods"
        Public Overrides Function ToString() As String
            Return String.Format("{{ {0}*x + {1}*y + {2}*z + {3} = 0 }}", A, B, C, D)
        End Function


        Public Function IsPointOnPlane(ByVal P As Point3D) As Boolean
            ' Because N has unit length, this is the true signed distance of P from the plane. It
            ' is passed with 0 and CompTolerance to EqualWithTolerance.
            Dim lDist As Double = _N * (P - _P0)
            Return EqualWithTolerance(lDist, 0, CompTolerance)
        End Function
        Public Function Distance(ByVal Px As Point3D) As Double
            Dim lDist As Double
            Dim Div As Double
            ' Point-plane distance |A*x + B*y + C*z + D| / |(A,B,C)|. The zero check skips the
            ' division for a point exactly on the plane.
            lDist = Abs(Me.A * Px.x + Me.B * Px.y + Me.C * Px.z + Me.D)
            If lDist > 0 Then
                Div = New Point3D(Me.A, Me.B, Me.C).Length
                Return lDist / Div
            Else
                Return 0
            End If
        End Function


        Public Function IsPerpendicular(ByVal Plane As Plane3D) As Boolean
            ' The planes are perpendicular when the dot product of their coefficient normals is
            ' zero within tolerance.
            Return IsZero(Me.A * Plane.A + Me.B * Plane.B + Me.C * Plane.C)
        End Function


        Public Function IsParallel(ByVal Plane As Plane3D) As Boolean
            Return Me.N.Cross(Plane.N).IsOrigin

        End Function

        ''' <summary>
        ''' Intersection point between the plane and a Line
        ''' </summary>
        ''' <param name="L"></param>
        ''' <returns></returns>
        Public Function LineIntersect(ByVal L As Line3D) As Point3D
            Dim m As Double
            Dim mu As Double
            ' m is (A,B,C) dotted with the line direction S. A zero m means the line runs parallel
            ' to the plane or lies in it.
            m = Me.A * L.a + Me.B * L.b + Me.C * L.c
            If (IsZero(m)) Then
                Return Nothing  ' Line is parallel to plane (No intersection or Line is on plane)
            Else
                ' mu/m is the t that solves A(x0 + a*t) + B(y0 + b*t) + C(z0 + c*t) + D = 0. For
                ' the plane z - 1 = 0 and a line from the origin with S = (0,0,2), m = 2 and mu =
                ' 1, which gives the point (0,0,1).
                mu = -(Me.A * L.P0.x + Me.B * L.P0.y + Me.C * L.P0.z + Me.D)
                LineIntersect = New Point3D(L.P0.x + L.a * mu / m, L.P0.y + L.b * mu / m, L.P0.z + L.c * mu / m)
            End If
        End Function

#End Region

    End Class
End Namespace
