' A mutable 3D value with public x, y and z that every geometry type uses both as a position and
' as a direction vector. Operators and most methods return new Point3D instances, while Copy,
' NormalizeMe and the property setters change the receiver in place. Equality, IsOrigin and
' Collinear compare with GeometryBase's shared tolerance, but Normalize, NormalizeMe and Scale
' test length against exact zero. The * operator has three meanings: with a Double it scales, with
' another Point3D it returns the dot product, and with a Matrix3D it defers to MulPointByMatrix.
Imports System.Math
Imports VALRETIA.Framework.Math


Namespace Geometry
    Partial Public Class Point3D
        Inherits GeometryBase

#Region "Class Fields"

        Public Property x As Double
        Public Property y As Double
        Public Property z As Double
#End Region

#Region "Constructors"

        Public Sub New()
            x = 0.0
            y = 0.0
            z = 0.0
        End Sub

        Public Sub New(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
            x = dx
            y = dy
            z = dz
        End Sub


        ''' <summary>
        ''' An array shorter than three elements leaves the point at the origin; elements beyond the
        ''' third are ignored.
        ''' </summary>
        Public Sub New(ByVal PArray As Double())
            Me.New()
            If (PArray.Length >= 3) Then
                x = PArray(0)
                y = PArray(1)
                z = PArray(2)
            End If
        End Sub

        ''' <summary>
        ''' A Nothing argument yields the origin. Plane3D's copy constructor relies on this when
        ''' copying an invalid plane.
        ''' </summary>
        Public Sub New(ByVal pPoint As Point3D)
            If pPoint Is Nothing Then
                x = 0
                y = 0
                z = 0
                Exit Sub
            End If
            x = pPoint.x
            y = pPoint.y
            z = pPoint.z
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Unlike the copy constructor, this does not guard against Nothing, so pPoint must be set.
        ''' </summary>
        Public Sub Copy(ByVal pPoint As Point3D)
            x = pPoint.x
            y = pPoint.y
            z = pPoint.z
        End Sub


        Public Overrides Function ToString() As String
            Return "{" & x.ToString & ":" & y.ToString & ":" & z.ToString & "}"
        End Function
        Public Function ToStringFormat(ByVal Format As String) As String
            Return "{" & x.ToString(Format) & ":" & y.ToString(Format) & ":" & z.ToString(Format) & "}"
        End Function


        ''' <summary>
        ''' Returns a vector in the same direction with length Newlen; for example, (3,4,0) scaled
        ''' to 10 becomes (6,8,0). A zero vector is returned as an unchanged copy. Newlen is ByRef
        ''' but is only read.
        ''' </summary>
        Public Function Scale(ByRef Newlen As Double) As Point3D
            Dim oldLen As Double = Me.Length

            If oldLen <> 0 Then
                Return New Point3D(Newlen * x / oldLen, Newlen * y / oldLen, Newlen * z / oldLen)
            Else
                Return New Point3D(Me)
            End If
        End Function


        ''' <summary>
        ''' alpha = 0 gives this point, 1 gives Hi and 0.5 the midpoint; values outside 0..1
        ''' extrapolate along the same line.
        ''' </summary>
        Public Function LinearInterpolatedVector(ByVal Hi As Point3D, ByVal alpha As Double) As Point3D
            LinearInterpolatedVector = New Point3D(x + (Hi.x - x) * alpha, y + (Hi.y - y) * alpha, z + (Hi.z - z) * alpha)
        End Function

        Public Function Distance(ByVal b As Point3D) As Double
            Return (Me - b).Length
        End Function

        ''' <summary>
        ''' Right-handed cross product Me x b; for example, (1,0,0) x (0,1,0) = (0,0,1). b is ByRef
        ''' but is only read.
        ''' </summary>
        Public Function Cross(ByRef b As Point3D) As Point3D
            Return New Point3D(Me.y * b.z - Me.z * b.y, _
                     Me.z * b.x - Me.x * b.z, _
                     Me.x * b.y - Me.y * b.x)
        End Function


        ''' <summary>
        ''' Me, p1 and p2 are collinear when (Me-p1) x (Me-p2) is zero in every component within
        ''' tolerance. Coincident points therefore always count as collinear.
        ''' </summary>
        Public Function Collinear(ByVal p1 As Point3D, ByVal p2 As Point3D) As Boolean
            Dim v1, v2, v3 As Point3D
            v1 = Me - p1
            v2 = Me - p2
            v3 = v1.Cross(v2)
            Return IsZero(v3.x) And IsZero(v3.y) And IsZero(v3.z)
        End Function

#End Region

#Region "Overrides"

        Public Overloads Shared Operator -(ByVal pPoint As Point3D) As Point3D
            Return New Point3D(-pPoint.x, -pPoint.y, -pPoint.z)
        End Operator


        Public Function Normalize() As Point3D
            Dim lLength As Double = Me.Length
            ' Exact zero test: a tiny nonzero vector is still divided, and a zero vector comes
            ' back as a zero copy.
            If lLength <> 0 Then
                Return New Point3D(x / lLength, y / lLength, z / lLength)
            Else
                Return New Point3D(Me)
            End If
        End Function

        Public Sub NormalizeMe()
            Dim lLength As Double = Me.Length
            If lLength <> 0 Then
                x /= lLength
                y /= lLength
                z /= lLength
            End If
        End Sub


        Public Function IsOrigin() As Boolean
            ' Reads the auto-property backing fields directly, which hold the same values as x, y
            ' and z.
            Return IsZero(_x) And IsZero(_y) And IsZero(_z)
        End Function

        Public Function SquaredLength() As Double
            Return x * x + y * y + z * z
        End Function

        Public Function Length() As Double
            Return System.Math.Sqrt(SquaredLength)
        End Function


        Public Overloads Shared Operator =(ByVal a As Point3D, ByVal b As Point3D) As Boolean
            ' Component-wise tolerant comparison: points whose coordinates each differ by less
            ' than CompTolerance count as equal.
            Return IsZero(a.x - b.x) And IsZero(a.y - b.y) And IsZero(a.z - b.z)
        End Operator


        Public Overloads Shared Operator <>(ByVal a As Point3D, ByVal b As Point3D) As Boolean
            Return Not (a = b)
        End Operator

        Public Shared Operator +(ByVal a As Point3D, ByVal b As Point3D) As Point3D
            Return New Point3D(a.x + b.x, _
                               a.y + b.y, _
                               a.z + b.z)
        End Operator

        Public Shared Operator -(ByVal a As Point3D, ByVal b As Point3D) As Point3D
            Return New Point3D(a.x - b.x, _
                               a.y - b.y, _
                               a.z - b.z)
        End Operator

        Public Shared Operator *(ByVal a As Point3D, ByVal Factor As Double) As Point3D
            Return New Point3D(Factor * a.x, Factor * a.y, Factor * a.z)
        End Operator


        ''' <summary>
        ''' Dot product: it returns a Double rather than a point, which the distance and projection
        ''' code relies on.
        ''' </summary>
        Public Shared Operator *(ByVal a As Point3D, ByVal b As Point3D) As Double
            Return a.x * b.x + a.y * b.y + a.z * b.z
        End Operator


        Public Shared Operator *(ByVal a As Point3D, ByVal m As Matrix3D) As Point3D
            Return a.MulPointByMatrix(m)
        End Operator

#End Region

    End Class
End Namespace
