Namespace Geometry
    ''' <summary>
    ''' Transformations of Matrix3D. A point is a row (x, y, z, 1): the result's element j is the sum
    ''' over i of p(i) * _Matrix(i, j), the same pairing as the * operator, so p*(a*b) = (p*a)*b.
    ''' </summary>
    Partial Public Class Matrix3D

        Public Sub InitToTranslate(ByVal Xoffset As Double, ByVal Yoffset As Double, ByVal Zoffset As Double)
            InitToIdentity()
            _Matrix(3, 0) = Xoffset
            _Matrix(3, 1) = Yoffset
            _Matrix(3, 2) = Zoffset
        End Sub

        ''' <summary>
        ''' The rotations turn counterclockwise by Angle in radians, looking from the positive axis
        ''' towards the origin.
        ''' </summary>
        Public Sub InitToRotateX(ByVal Angle As Double)
            InitToRotate(1, 2, Angle)
        End Sub

        Public Sub InitToRotateY(ByVal Angle As Double)
            InitToRotate(2, 0, Angle)
        End Sub

        Public Sub InitToRotateZ(ByVal Angle As Double)
            InitToRotate(0, 1, Angle)
        End Sub

        ''' <summary>
        ''' Fills the elements in the order ToString prints them; elements after the 16th are ignored.
        ''' </summary>
        Public Sub FromArray(ByVal Arr As Double())
            For i As Integer = 0 To System.Math.Min(Arr.Length, 16) - 1
                _Matrix(i Mod 4, i \ 4) = Arr(i)
            Next
        End Sub

        Public Shared Operator =(ByVal a As Matrix3D, ByVal b As Matrix3D) As Boolean
            Dim i, j As Short
            For i = 0 To 3
                For j = 0 To 3
                    If Not IsZero(a._Matrix(i, j) - b._Matrix(i, j)) Then Return False
                Next
            Next
            Return True
        End Operator

        ''' <summary>
        ''' Turns axis u towards axis v.
        ''' </summary>
        Private Sub InitToRotate(ByVal u As Short, ByVal v As Short, ByVal Angle As Double)
            InitToIdentity()
            _Matrix(u, u) = System.Math.Cos(Angle)
            _Matrix(v, u) = -System.Math.Sin(Angle)
            _Matrix(u, v) = System.Math.Sin(Angle)
            _Matrix(v, v) = System.Math.Cos(Angle)
        End Sub

        ''' <summary>
        ''' Gauss-Jordan elimination with row pivoting on a copy of a, doing every row step on b as
        ''' well. With b the identity, b ends as the inverse of a. a is left unchanged; returns False
        ''' when a is singular.
        ''' </summary>
        Private Shared Function Gauss(ByVal n As Short, ByVal a As Matrix3D, ByVal b As Matrix3D) As Boolean
            Dim w(,) As Double = CType(a._Matrix.Clone, Double(,))
            Dim i, j, k, p As Short
            Dim f As Double
            For k = 0 To n - 1
                p = k
                For i = k + 1 To n - 1
                    If System.Math.Abs(w(i, k)) > System.Math.Abs(w(p, k)) Then p = i
                Next
                If IsZero(w(p, k)) Then Return False
                For j = 0 To n - 1
                    f = w(k, j) : w(k, j) = w(p, j) : w(p, j) = f
                    f = b._Matrix(k, j) : b._Matrix(k, j) = b._Matrix(p, j) : b._Matrix(p, j) = f
                Next
                f = w(k, k)
                For j = 0 To n - 1
                    w(k, j) /= f
                    b._Matrix(k, j) /= f
                Next
                For i = 0 To n - 1
                    If i <> k Then
                        f = w(i, k)
                        For j = 0 To n - 1
                            w(i, j) -= f * w(k, j)
                            b._Matrix(i, j) -= f * b._Matrix(k, j)
                        Next
                    End If
                Next
            Next
            Return True
        End Function

    End Class

    Partial Public Class Point3D
        Public Function MulPointByMatrix(ByVal m As Matrix3D) As Point3D
            ' A w other than 1 (a projective matrix) is divided out; w = 0 leaves the point undivided.
            Dim w As Double = x * m(0, 3) + y * m(1, 3) + z * m(2, 3) + m(3, 3)
            If w = 0.0 Then w = 1.0
            Return New Point3D((x * m(0, 0) + y * m(1, 0) + z * m(2, 0) + m(3, 0)) / w, _
                               (x * m(0, 1) + y * m(1, 1) + z * m(2, 1) + m(3, 1)) / w, _
                               (x * m(0, 2) + y * m(1, 2) + z * m(2, 2) + m(3, 2)) / w)
        End Function
    End Class
End Namespace
