' 3x3 matrix of doubles for two-dimensional transforms in homogeneous coordinates. The
' parameterless constructor leaves every entry 0.0; the other constructors chain to it and then
' fill the array through InitToIdentity, InitToTranslate, InitToRotate or FromArray. Entries are
' reached through the default Element indexer, and both text methods print the array one group per
' value of the second index.
Option Explicit On
Option Strict On
Imports System.Text
Namespace Geometry
''' <summary>
''' Matrix2D for Homogeneous Coords
''' </summary>
Partial Public Class Matrix2D
    Inherits GeometryBase
#Region "Fields"
    ''' <summary>
    ''' The first index is what Element calls c and the second is r; both text methods run the
    ''' second index in their outer loop.
    ''' </summary>
    Dim _Matrix(2, 2) As Double 'Sizes are in 3x3!
#End Region
#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal Identity As Boolean)
        Me.New()
        If Identity Then Me.InitToIdentity()
    End Sub
    Public Sub New(ByVal Xoffset As Double, ByVal Yoffset As Double)
        Me.New()
        InitToTranslate(Xoffset, Yoffset)
    End Sub
    Public Sub New(ByVal Angle As Double)
        Me.New()
        InitToRotate(Angle)
    End Sub
    Public Sub New(ByVal Arr As Double())
        Me.New()
        Me.FromArray(Arr)
    End Sub
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Indexer to access Matrix Values in row c column r
    ''' </summary>
    ''' <value>Double: Values</value>
    ''' <returns>Double: Values</returns>
    Default Public Property Element(ByVal c As Short, ByVal r As Short) As Double
        Get
            ' Reads outside 0..2 on either index throw ArgumentOutOfRangeException, while the
            ' setter below drops such writes without raising anything.
            If c >= 0 And _
               c <= 2 And _
               r >= 0 And _
               r <= 2 Then
                Return _Matrix(c, r)
            Else
                Throw New ArgumentOutOfRangeException
            End If

        End Get
        Set(ByVal value As Double)
            If c >= 0 And _
               c <= 2 And _
               r >= 0 And _
               r <= 2 Then
                _Matrix(c, r) = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the Textstring of the Matrix - sorry rowise!
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim output As String
        Dim col, row As Short
        output = "{"
        For row = 0 To 2
            output &= "{"
            For col = 0 To 2
                output &= _Matrix(col, row).ToString
                If col < 2 Then
                    output &= ":"
                End If
            Next
            output &= "}"
        Next row
        output &= "}"
        Return output
    End Function
    Public Function ToStringFormat(ByVal Format As String, ByVal Multiline As Boolean) As String
        Dim col, row As Short
        Dim sb As New StringBuilder
        If Multiline Then
            Dim tmp As String
            Dim maxlength As Integer = 0
            For row = 0 To 2
                For col = 0 To 2
                    ' The first pass finds the widest formatted entry so each column is padded to
                    ' one width: if the widest is "-12.50", maxlength becomes 7 after the added
                    ' space and "1.00" is followed by three spaces.
                    If _Matrix(col, row).ToString(Format).Length > maxlength Then _
                        maxlength = _Matrix(col, row).ToString(Format).Length
                Next col
            Next row
            'check maxlength plus minimum spacing
            maxlength += 1
            For row = 0 To 2
                For col = 0 To 2
                    tmp = _Matrix(col, row).ToString(Format)
                    sb.Append(tmp)
                    sb.Append(" "c, maxlength - tmp.Length)
                Next col
                ' Each group of three ends with a line break, so the multiline text has three
                ' lines including a trailing newline.
                sb.AppendLine()
            Next row
            Return sb.ToString
        Else
            sb.Append("{")
            For row = 0 To 2
                sb.Append("{")
                For col = 0 To 2
                    sb.Append(_Matrix(col, row).ToString(Format))
                    If col < 2 Then
                        sb.Append(":")
                    End If
                Next col
                sb.Append("}")
            Next row
            sb.Append("}")
            Return sb.ToString
        End If
    End Function
#End Region
#Region "Operators"
    Public Shared Operator <>(ByVal a As Matrix2D, ByVal b As Matrix2D) As Boolean
        ' Defined as the negation of =, so the two operators always give opposite results.
        Return Not a = b
    End Operator
#End Region
End Class
End Namespace
