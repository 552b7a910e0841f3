' Straight line kept in two forms at once: implicit, a normal N and offset c with N·p + c = 0, and
' explicit, a point U on the line with direction V. Each setter fills one form and derives the
' other through ExplicitToImplicit or ImplicitToExplicit, then Normalize scales N and V to unit
' length and c with them. Nearest-point and intersection queries use the implicit form, and the
' Normalized flag, required by IsParallelTo and IsCollinearTo, says whether N has unit length.
Option Explicit On
Imports VALRETIA.Framework.Math
Namespace Geometry
Public Class Line2D
    Inherits GeometryBase
#Region "Fields"
    Dim N As Point2D
    Dim c As Double
    Dim U As Point2D
    Dim V As Point2D
    Dim Normalized As Boolean
#End Region
#Region "Constructor"
    Public Sub New()
        N = New Point2D
        c = 0.0
        U = New Point2D
        V = New Point2D
        Normalized = False
    End Sub
    Public Sub New(ByVal lLine As Line2D)
        N = New Point2D(lLine.N)
        c = lLine.c
        U = New Point2D(lLine.U)
        V = New Point2D(lLine.V)
        Normalized = lLine.Normalized
    End Sub
    Public Sub New(ByVal p1 As Point2D, ByVal p2 As Point2D)
        U = New Point2D(p1)
        ' V is unit length here and N is V rotated a quarter turn, so both forms are already
        ' normalized: points (0,0) and (2,0) give V (1,0), N (0,1) and c 0, the line y = 0.
        V = (p2 - p1).Normalize
        Normalized = True
        N = New Point2D
        ExplicitToImplicit()
    End Sub
#End Region
#Region "Properties"
    Public ReadOnly Property pN() As Point2D
        Get
            Return New Point2D(N)
        End Get
    End Property
    Public ReadOnly Property dC() As Double
        Get
            Return c
        End Get
    End Property
    Public ReadOnly Property pU() As Point2D
        Get
            Return New Point2D(U)
        End Get
    End Property
    Public ReadOnly Property pV() As Point2D
        Get
            Return New Point2D(V)
        End Get
    End Property
    Public ReadOnly Property IsNormalized() As Boolean
        Get
            Return Normalized
        End Get
    End Property
#End Region
#Region "Methods"
    Public Sub Copy(ByVal lLine As Line2D)
        N = New Point2D(lLine.N)
        c = lLine.c
        U = New Point2D(lLine.U)
        V = New Point2D(lLine.V)
        Normalized = lLine.Normalized
    End Sub
    Public Overrides Function ToString() As String
        Return "{N:" + N.ToString + ";" + _
                c.ToString + ";U:" + U.ToString + ";V:" + V.ToString + ";" + _
                If(Normalized, "Norm", "NotNorm") + "}"
    End Function
    Public Function ToStringFormat(ByVal Format As String) As String
        Return "{N:" + N.ToStringFormat(Format) + ";" + _
                c.ToString(Format) + ";U:" + U.ToStringFormat(Format) + ";V:" + V.ToStringFormat(Format) + ";" + _
                If(Normalized, "Norm", "NotNorm") + "}"
    End Function
    ''' <summary>
    ''' Implicit Form of Line N*U + c = 0
    ''' </summary>
    Public Sub SetImplicit(ByVal pNormal As Point2D, ByVal dc As Double)
        N = New Point2D(pNormal)
        c = dc
        Normalized = False
        ' Has to run before Normalize because U is derived from the unnormalized N by dividing by
        ' its length: N (0,2) with c -4 gives U (0,2) and V (2,0), and Normalize then yields N
        ' (0,1), V (1,0), c -2, still y = 2.
        ImplicitToExplicit()
        Normalize()
    End Sub
    Public Sub SetExplicit(ByVal pU As Point2D, ByVal pV As Point2D)
        U = New Point2D(pU)
        V = New Point2D(pV)
        Normalized = False
        ExplicitToImplicit()
        Normalize()
    End Sub
    Public Sub Normalize()
        ' c is divided by the old length of N before N is rescaled; U is left as it is.
        c /= N.Length
        N.NormalizeMe()
        V.NormalizeMe()
        Normalized = True
    End Sub
    Public Sub ThroughTwoPoints(ByVal p1 As Point2D, ByVal p2 As Point2D)
        U = New Point2D(p1)
        V = (p2 - p1).Normalize
        Normalized = True
        ExplicitToImplicit()
    End Sub
    Public Function IsParallelTo(ByVal Line As Line2D)
        If IsNormalized And Line.IsNormalized Then
            ' Normals are compared with tolerance, so two descriptions of one line with opposite
            ' directions have opposite normals and are not reported parallel.
            Return pN = Line.pN
        Else
            Return False
        End If
    End Function
    Public Function IsCollinearTo(ByVal Line As Line2D)
        If IsNormalized And Line.IsNormalized Then
            Return pN = Line.pN And System.Math.Abs(c - Line.c) <= CompTolerance
        Else
            Return False
        End If
    End Function
    Public Function DistanceFromPoint(ByRef p As Point2D) As Double
        Dim D As Point2D = PointOnLineNearestPoint(p)
        Return p.DistanceBetweenPoints(D)
    End Function
    Public Function PointOnLineNearestPoint(ByRef p As Point2D) As Point2D
        Dim t As Double
        ' t is N·p + c, the signed distance when N is unit length, otherwise divided by |N|; Scale
        ' sets N's length to t, so for N (0,1), c -2 and p (3,5), t is 3 and the result is (3,2).
        t = c + N * p
        If Not Normalized Then t /= N.Length
        Return New Point2D(p - N.Scale(t))
    End Function
    Public Function PointOnLineNearestOrigin() As Point2D
        Return PointOnLineNearestPoint(New Point2D(0.0, 0.0))
    End Function
    Public Function PointIntersectWithLine(ByVal m As Line2D) As Point2D
        Dim t, d As Double
        Dim temp As New Point2D(0, 0)

        d = (N * m.V)
        If System.Math.Abs(d) <= CompTolerance Then Return Nothing

        ' Solving N·(m.U + s·m.V) + c = 0 gives s = -t, hence the point m.U minus t times m.V;
        ' parallel lines were already answered with Nothing.
        t = (N * m.U + Me.dC) / d
        Return m.pU - (m.pV * t)
    End Function
    Public Function PerpendicularLineThroughPoint(ByRef p As Point2D) As Line2D
        Dim pTemp As Point2D
        pTemp = PointOnLineNearestPoint(p)
        Return New Line2D(p, pTemp)
    End Function
    Public Function PointOfIntersectionLineLine(ByRef l2 As Line2D, ByRef Intersection As Point2D) As Boolean
        Dim denominator As Double
        Dim rn As Double

        denominator = N * l2.V
        ' For parallel lines False is returned and Intersection keeps its passed-in value; the
        ' test is strict here, whereas PointIntersectWithLine uses <=.
        If System.Math.Abs(denominator) < CompTolerance Then Return False
        PointOfIntersectionLineLine = True
        rn = N * l2.U + c
        Intersection = l2.U + l2.V.Scale(-rn / denominator)
    End Function
#End Region
#Region "Operators"
    Public Shared Operator =(ByVal a As Line2D, ByVal b As Line2D) As Boolean
        'check if both lines  are normalized
        If Not a.IsNormalized Then a.Normalize()
        If Not b.IsNormalized Then b.Normalize()
        Return ((a.N = b.N) And (MathExt.EqualWithTolerance(a.c, b.c, CompTolerance)))
    End Operator
    Public Shared Operator <>(ByVal a As Line2D, ByVal b As Line2D) As Boolean
        Return Not (a = b)
    End Operator
#End Region
#Region "Private Methods"
    Private Sub ImplicitToExplicit()
        U = PointOnLineNearestOrigin()
        V = (-N).Perpendicular
    End Sub
    Private Sub ExplicitToImplicit()
        N = V.Perpendicular
        c = -(N * U)
    End Sub
#End Region
End Class
End Namespace
