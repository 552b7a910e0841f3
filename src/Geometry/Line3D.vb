' Represents a 3D line in parametric form P0 + S*t, keeping the two defining points, the direction
' S = P1 - P0 and its unit form Snorm. Every vector property returns a fresh Point3D copy, so
' callers cannot change the stored vectors. The distance, perpendicularity and parallelism tests
' work on S through Point3D's cross and dot operators and use GeometryBase's shared tolerance.
' Equality compares P0 and Snorm, so two lines with the same P0 and direction match even when
' their P1 differ.
Imports VALRETIA.Framework.Math

Namespace Geometry
    Public Class Line3D
        Inherits GeometryBase


#Region "Class Fields"
        Dim _P0, _P1 As Point3D
        Dim _S As Point3D
        Dim _Snorm As Point3D

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Deep copy: each vector is cloned, so the new line shares no Point3D with the source.
        ''' </summary>
        Public Sub New(ByVal lLine As Line3D)
            _P0 = New Point3D(lLine._P0)
            _P1 = New Point3D(lLine._P1)
            _S = New Point3D(lLine._S)
            _Snorm = New Point3D(lLine._Snorm)
        End Sub


        Public Sub New(ByVal p1 As Point3D, ByVal p2 As Point3D)
            _P0 = New Point3D(p1)
            _P1 = New Point3D(p2)
            ' S keeps the segment length. For coincident points Snorm stays the zero vector,
            ' because Normalize returns a zero-length input unchanged.
            _S = _P1 - _P0
            _Snorm = _S.Normalize()
        End Sub

        Public Sub New(ByVal P0 As Point3D, ByVal a As Double, ByVal b As Double, ByVal c As Double)
            _P0 = New Point3D(P0)
            _S = New Point3D(a, b, c)
            ' P1 is placed at t = 1 along S, so P0 = (1,2,3) with (a,b,c) = (0,0,2) gives P1 =
            ' (1,2,5).
            _P1 = _P0 + S
            _Snorm = _S.Normalize()
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property P0 As Point3D
            Get
                Return New Point3D(_P0)
            End Get
        End Property
        Public ReadOnly Property P1 As Point3D
            Get
                Return New Point3D(_P1)
            End Get
        End Property

        Public ReadOnly Property S As Point3D
            Get
                Return New Point3D(_S)
            End Get
        End Property

        Public ReadOnly Property Snorm As Point3D
            Get
                Return New Point3D(_Snorm)
            End Get
        End Property

        Public ReadOnly Property a As Double
            Get
                Return _S.x
            End Get
        End Property

        Public ReadOnly Property b As Double
            Get
                Return _S.y
            End Get
        End Property
        Public ReadOnly Property c As Double
            Get
                Return _S.z
            End Get
        End Property


        ''' <summary>
        ''' A direction that is zero within tolerance, as with coincident defining points, makes the
        ''' line invalid.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                IsValid = Not S.IsOrigin
            End Get
        End Property


#End Region

#Region "Public Methods"

        Public Overrides Function ToString() As String
            Return String.Format("{{x={0}+{1}*t; y={2}+{3}*t; z={4}+{5}*t }}", _P0.x, _S.x, _P0.y, _S.y, _P0.z, _S.z)
        End Function


        Public Function IsPointOnLine(ByVal P As Point3D) As Boolean
            Dim d As Double
            d = DistanceFromPoint(P)
            IsPointOnLine = IsZero(d)
        End Function


        ''' <summary>
        ''' Uses |(P0-P) x S| / |S|, the parallelogram area divided by its base. For example, P0 =
        ''' (0,0,0), S = (1,0,0) and P = (0,3,0) give sqrt(9/1) = 3. A zero-length direction returns
        ''' NaN.
        ''' </summary>
        Public Function DistanceFromPoint(ByVal P As Point3D) As Double
            Dim diffSquared As Double
            Dim crossSquared As Double
            crossSquared = ((_P0 - P).Cross(_S).SquaredLength)
            diffSquared = _S.SquaredLength
            If (IsZero(diffSquared)) Then
                Return Double.NaN
            Else
                Return System.Math.Sqrt(crossSquared / diffSquared)
            End If
        End Function

        ''' <summary>
        ''' Projects P onto the segment P0..P1. The dot product lSegL equals |S|^2 times the
        ''' projection parameter, so comparing it with 0 and with |S|^2 clamps to the endpoints
        ''' before any division.
        ''' </summary>
        Public Function DistancePointToLineSegment(ByVal P As Point3D) As Double
            Dim lSegL As Double
            Dim r As Double
            Dim lPerp As Point3D
            Dim lv As Point3D = P - Me.P0
            Dim lSegV As Point3D = Me.S

            lSegL = lv * lSegV

            If (lSegL <= 0) Then
                Return P.Distance(Me.P0)
            End If

            r = lSegV * lSegV
            If (r <= lSegL) Then
                Return P.Distance(Me.P1)
            End If

            ' Example: S = (4,0,0) and P = (1,2,0) give lSegL = 4 and r = 16, so r becomes 0.25,
            ' the foot is (1,0,0) and the distance is 2.
            r = lSegL / r

            lPerp = Me.P0 + (lSegV * r)
            Return P.Distance(lPerp)

        End Function

        Public Function Distance(ByVal Line As Line3D) As Double

            Dim SCrossU As Point3D
            Dim DistanceSquared As Double
            Dim lDist As Double
            ' A cross product that is zero within tolerance means the directions are parallel,
            ' which selects the point-to-line formula. Otherwise the common normal S x U is used.
            SCrossU = Me.S.Cross(Line.S)
            If (SCrossU.IsOrigin = True) Then
                ' parallel lines
                Dim vSPiPj As Point3D
                vSPiPj = Line.P0 - Me.P0
                DistanceSquared = Me.S.Cross(vSPiPj).SquaredLength
                If IsZero(DistanceSquared) Then
                    Return 0
                Else
                    Return System.Math.Sqrt(DistanceSquared / Me.S.SquaredLength)
                End If
            Else
                Dim vPiPj As Point3D
                vPiPj = Line.P0 - Me.P0
                ' Scalar triple product (Q0-P0)·(S x U). Its magnitude divided by |S x U| is the
                ' skew distance, and zero means the lines meet.
                lDist = (vPiPj * SCrossU)
                If IsZero(lDist) Then
                    Return 0
                Else
                    Return System.Math.Abs(lDist) / SCrossU.Length
                End If
            End If
        End Function

        Public Function IsPerpendicular(ByVal Line As Line3D) As Boolean
            Return GeometryBase.IsZero(Me.S * Line.S)
        End Function


        Public Function IsParallel(ByVal Line As Line3D) As Boolean
            Return Me.S.Cross(Line.S).IsOrigin
        End Function 'Returns true if lines are parallel. 

        Public Function IsCollinear(ByVal Line As Line3D) As Boolean
            ' Both endpoints of the other line must be collinear with this line's P0 and P1. And
            ' does not short-circuit, so both checks always run.
            Return Me.P0.Collinear(Me.P1, Line.P0) And Me.P0.Collinear(Me.P1, Line.P1)
        End Function 'Returns true if lines are collinear


        Public Shared Operator =(ByVal a As Line3D, ByVal b As Line3D) As Boolean
            ' Point3D's = is tolerant, but Snorm values pointing in opposite directions still
            ' differ, so reversed lines are not equal.
            Return (a.P0 = b.P0) And (a.Snorm = b.Snorm)
        End Operator

        Public Shared Operator <>(ByVal a As Line3D, ByVal b As Line3D) As Boolean
            Return Not (a = b)
        End Operator


#End Region

    End Class
End Namespace
