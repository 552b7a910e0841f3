' A 4x4 matrix of doubles for homogeneous 3D transforms, stored in _Matrix and indexed (column,
' row) by the Element property. Each constructor starts from an all-zero matrix. It then
' optionally fills identity, a translation, a single-axis rotation or array contents through
' InitToIdentity, InitToTranslate, InitToRotateX/Y/Z or FromArray. Multiplication builds a new
' matrix and leaves both operands untouched. Invert hands an identity matrix to Gauss and returns
' it only on success. Both text forms print the second index as the outer loop.
Namespace Geometry
    Partial Public Class Matrix3D
        Inherits GeometryBase
        ''' <summary>
        ''' Selects the Init routine called by the rotation constructor. A value outside these three
        ''' cases matches no Case and leaves the matrix all zero.
        ''' </summary>
        Enum Matrix3DRotationAxis As Integer
            XAxis = 0
            YAxis = 1
            ZAxis = 2
        End Enum


#Region "Class Fields"
        Private _Matrix As Double(,)
#End Region

#Region "Constructors"

        Public Sub New()
            ' Bounds 0 To 3 give a 4x4 array whose elements all start at 0.0.
            ReDim _Matrix(0 To 3, 0 To 3)
        End Sub


        Public Sub New(ByVal Identity As Boolean) ' creates an identity matrix (if true)
            Me.New()
            If (Identity) Then Me.InitToIdentity()
        End Sub


        Public Sub New(ByVal Xoffset As Double, ByVal Yoffset As Double, ByVal Zoffset As Double)
            Me.New()
            InitToTranslate(Xoffset, Yoffset, Zoffset)
        End Sub

        Public Sub New(ByVal Axis As Matrix3DRotationAxis, ByVal Angle As Double)
            Me.New()
            Select Case (Axis)
                Case Matrix3DRotationAxis.XAxis
                    InitToRotateX(Angle)
                Case Matrix3DRotationAxis.YAxis
                    InitToRotateY(Angle)
                Case Matrix3DRotationAxis.ZAxis
                    InitToRotateZ(Angle)
            End Select
        End Sub

        ''' <summary>
        ''' Allocates the array directly instead of chaining to New(); FromArray then fills it from
        ''' Arr.
        ''' </summary>
        Public Sub New(ByVal Arr As Double())
            ReDim _Matrix(0 To 3, 0 To 3)
            FromArray(Arr)
        End Sub

#End Region

#Region "Properties"
        ''' <summary>
        ''' The first index is the column and the second the row, matching _Matrix. An out-of-range
        ''' read throws ArgumentOutOfRangeException, while an out-of-range write is ignored.
        ''' </summary>
        Default Public Property Element(ByVal c As Short, ByVal r As Short) As Double
            Get
                If (c >= 0 And c <= 3 And r >= 0 And r <= 3) Then
                    Return _Matrix(c, r)
                Else : Throw New ArgumentOutOfRangeException()
                End If
            End Get
            Set(ByVal Value As Double)
                If (c >= 0 And c <= 3 And r >= 0 And r <= 3) Then
                    _Matrix(c, r) = Value
                End If
            End Set
        End Property
#End Region

#Region "Public Methods"
        Public Sub InitToIdentity()
            Dim i As Short
            Dim j As Short

            For i = 0 To 3
                For j = 0 To 3
                    If (i = j) Then
                        _Matrix(i, j) = 1.0
                    Else : _Matrix(i, j) = 0.0
                    End If
                Next
            Next
        End Sub

        Public Overrides Function ToString() As String
            Dim sRes As String = "{"
            Dim i, j As Short
            ' The outer loop runs over the second index, so each braced group lists _Matrix(0..3,
            ' j) separated by colons.
            For j = 0 To 3
                sRes = sRes + "{"
                For i = 0 To 3
                    sRes = sRes + _Matrix(i, j).ToString
                    If (i < 3) Then sRes = sRes + ":"
                Next
                sRes = sRes + "}"
            Next
            sRes = sRes + "}"
            Return sRes
        End Function
        Public Function ToStringFormat(ByVal Format As String, ByVal Multiline As Boolean) As String
            Dim sb As New System.Text.StringBuilder
            Dim i, j As Short
            Dim CellString As String
            Dim FieldLength As Integer
            If (Multiline) Then
                FieldLength = 0
                For j = 0 To 3
                    For i = 0 To 3
                        ' The first pass finds the widest formatted cell, so every column can be
                        ' padded to that same width.
                        If _Matrix(i, j).ToString(Format).Length > FieldLength Then FieldLength = _Matrix(i, j).ToString(Format).Length
                    Next
                Next
                ' The extra one guarantees at least one space after the widest cell.
                FieldLength = FieldLength + 1
                For j = 0 To 3
                    For i = 0 To 3
                        CellString = _Matrix(i, j).ToString(Format)
                        sb.Append(CellString)
                        ' Pads each cell to FieldLength, which aligns the columns when a
                        ' monospaced font is used.
                        sb.Append(" "c, FieldLength - CellString.Length)
                    Next
                    sb.AppendLine()
                Next
                Return sb.ToString
            Else
                sb.Append("{")
                For j = 0 To 3
                    sb.Append("{")
                    For i = 0 To 3
                        sb.Append(_Matrix(i, j).ToString(Format))
                        If (i < 3) Then sb.Append(":")
                    Next
                    sb.Append("}")
                Next
                sb.Append("}")
                Return sb.ToString
            End If
        End Function

        ''' <summary>
        ''' Returns the inverted matrix
        ''' </summary>
        ''' <returns></returns>
        Public Function Invert() As Matrix3D
            ' m starts as identity and is passed to Gauss with Me. On a True result m is returned
            ' as the inverse; on False the caller gets Nothing and must check for it.
            Dim m As New Matrix3D(True)
            If (Gauss(4, Me, m)) Then
                Return m
            Else
                Return Nothing
            End If
        End Function

        Public Shared Operator <>(ByVal a As Matrix3D, ByVal b As Matrix3D) As Boolean
            Return Not (a = b)
        End Operator
#End Region

#Region "Overrides"

        ''' <summary>
        ''' Multiplies two matrices
        ''' </summary>
        Public Overloads Shared Operator *(ByVal a As Matrix3D, ByVal b As Matrix3D) As Matrix3D
            ' Computes m(i,j) as the sum over k of a(i,k)*b(k,j) on the stored indices. Operand
            ' order matters, since a*b generally differs from b*a.
            Dim i, j, k As Short
            Dim m As New Matrix3D
            For i = 0 To 3
                For j = 0 To 3
                    m._Matrix(i, j) = 0.0
                    For k = 0 To 3
                        m._Matrix(i, j) += a._Matrix(i, k) * b._Matrix(k, j)
                    Next
                Next
            Next
            Return m
        End Operator

#End Region

    End Class
End Namespace
