Option Explicit On
Option Strict On
Namespace Geometry
''' <summary>
''' Transformations of Matrix2D. A point is a row (x, y, 1): the result's element j is the sum over
''' i of p(i) * _Matrix(i, j), so the translation stands in _Matrix(2, 0) and _Matrix(2, 1), the last
''' column as ToString prints it.
''' </summary>
Partial Public Class Matrix2D
    Public Sub InitToIdentity()
        Dim col, row As Short
        For row = 0 To 2
            For col = 0 To 2
                _Matrix(col, row) = If(col = row, 1.0, 0.0)
            Next col
        Next row
    End Sub
    Public Sub InitToTranslate(ByVal Xoffset As Double, ByVal Yoffset As Double)
        InitToIdentity()
        _Matrix(2, 0) = Xoffset
        _Matrix(2, 1) = Yoffset
    End Sub
    ''' <summary>
    ''' Rotation about the origin, counterclockwise by Angle in radians, as Point2D.RotatePoint.
    ''' </summary>
    Public Sub InitToRotate(ByVal Angle As Double)
        InitToIdentity()
        _Matrix(0, 0) = System.Math.Cos(Angle)
        _Matrix(1, 0) = -System.Math.Sin(Angle)
        _Matrix(0, 1) = System.Math.Sin(Angle)
        _Matrix(1, 1) = System.Math.Cos(Angle)
    End Sub
    ''' <summary>
    ''' Fills the elements in the order ToString prints them; elements after the ninth are ignored.
    ''' </summary>
    Public Sub FromArray(ByVal Arr As Double())
        For i As Integer = 0 To System.Math.Min(Arr.Length, 9) - 1
            _Matrix(i Mod 3, i \ 3) = Arr(i)
        Next
    End Sub
    Public Shared Operator =(ByVal a As Matrix2D, ByVal b As Matrix2D) As Boolean
        Dim col, row As Short
        For row = 0 To 2
            For col = 0 To 2
                If Not IsZero(a._Matrix(col, row) - b._Matrix(col, row)) Then Return False
            Next col
        Next row
        Return True
    End Operator
End Class
Partial Public Class Point2D
    Public Function MulPointByMatrix(ByVal m As Matrix2D) As Point2D
        ' A w other than 1 (a projective matrix) is divided out; w = 0 leaves the point undivided.
        Dim w As Double = x * m(0, 2) + y * m(1, 2) + m(2, 2)
        If w = 0.0 Then w = 1.0
        Return New Point2D((x * m(0, 0) + y * m(1, 0) + m(2, 0)) / w, (x * m(0, 1) + y * m(1, 1) + m(2, 1)) / w)
    End Function
End Class
End Namespace
