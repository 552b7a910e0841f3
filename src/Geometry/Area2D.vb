' Axis-aligned bounding rectangle stored as a minimum and maximum on each axis, plus a flag that
' says whether any bounds have been set. Constructors, AddPoint and AddArea grow the box through
' _AddPoint. While the flag is false, _AddPoint collapses the box onto the first point; after that
' it only extends it. Containment and equality checks go through MathExt helpers with the
' inherited CompTolerance, so small errors are allowed. Area and the comparison operators consult
' the flag, while Width, Height, Move and Resize use the stored bounds as they are.
Imports VALRETIA.Framework.Math
Namespace Geometry
Public Class Area2D
    Inherits GeometryBase
#Region "Private Fields"
    ''' <summary>
    ''' False until a constructor or _AddPoint defines the bounds; while False, Area returns 0 and
    ''' the next added point replaces the bounds instead of extending them.
    ''' </summary>
    Dim _areadefined As Boolean = False
    Dim _XMin As Double
    Dim _XMax As Double
    Dim _YMin As Double
    Dim _YMax As Double
#End Region
#Region "Constructor"
    Public Sub New()

    End Sub
    Public Sub New(ByVal Area As Area2D)
        _XMin = Area.XMin
        _XMax = Area.XMax
        _YMin = Area.YMin
        _YMax = Area.YMax
        _areadefined = True
    End Sub
    ''' <summary>
    ''' Corners may be given in any order because each axis is sorted; the flag is False when the
    ''' points are equal within tolerance, so the next AddPoint restarts the box from scratch.
    ''' </summary>
    Public Sub New(ByVal P1 As Point2D, ByVal P2 As Point2D)
        _XMin = System.Math.Min(P1.x, P2.x)
        _XMax = System.Math.Max(P1.x, P2.x)
        _YMin = System.Math.Min(P1.y, P2.y)
        _YMax = System.Math.Max(P1.y, P2.y)
        _areadefined = P1 <> P2
    End Sub
    ''' <summary>
    ''' Bounds are stored without swapping and the flag is True only when both ranges strictly
    ''' increase: New(5,0,1,2) keeps XMin 5 and XMax 1, leaves the flag False and gives Area 0 while
    ''' Width is -4.
    ''' </summary>
    Public Sub New(ByVal xmin As Double, ByVal ymin As Double, _
                   ByVal xmax As Double, ByVal ymax As Double)
        _XMin = xmin
        _XMax = xmax
        _YMin = ymin
        _YMax = ymax
        _areadefined = _XMin < _XMax And _YMin < _YMax
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Returns True if Area is a normal instance
    ''' </summary>
    Public ReadOnly Property IsValidArea() As Boolean
        Get
            ' Needs the flag and a nonzero size on both axes, so a box built from a single added
            ' point is defined but not valid.
            Return _areadefined And _XMax <> _XMin And _YMax <> _YMin
        End Get
    End Property
    Public ReadOnly Property XMin() As Double
        Get
            Return _XMin
        End Get
    End Property
    Public ReadOnly Property XMax() As Double
        Get
            Return _XMax
        End Get
    End Property
    Public ReadOnly Property YMin() As Double
        Get
            Return _YMin
        End Get
    End Property
    Public ReadOnly Property YMax() As Double
        Get
            Return _YMax
        End Get
    End Property
    Public ReadOnly Property Width() As Double
        Get
            Return _XMax - _XMin
        End Get
    End Property
    Public ReadOnly Property Height() As Double
        Get
            Return _YMax - _YMin
        End Get
    End Property
    Public ReadOnly Property Area() As Double
        Get
            ' Width and Height never check the flag; only Area reports 0 for an undefined box.
            If _areadefined Then
                Return (_XMax - _XMin) * (_YMax - _YMin)
            Else
                Return 0.0
            End If
        End Get
    End Property
    Public ReadOnly Property LowerLeftPoint() As Point2D
        Get
            Return New Point2D(_XMin, _YMin)
        End Get
    End Property
    Public ReadOnly Property LowerRightPoint() As Point2D
        Get
            Return New Point2D(_XMax, _YMin)
        End Get
    End Property
    Public ReadOnly Property UpperLeftPoint() As Point2D
        Get
            Return New Point2D(_XMin, _YMax)
        End Get
    End Property
    Public ReadOnly Property UpperRightPoint() As Point2D
        Get
            Return New Point2D(_XMax, _YMax)
        End Get
    End Property
#End Region
#Region "Public Methods"
    Public Overrides Function ToString() As String
        Return "{Min: {" + XMin.ToString + ";" + _
                    YMin.ToString + "} Max: {" + _
                    XMax.ToString + ";" + _
                    YMax.ToString + "}}"
    End Function
    Public Overloads Function ToStringFormat(ByVal Format As String) As String
        Return "{Min: {" + XMin.ToString(Format) + ";" + _
                    YMin.ToString(Format) + "} Max: {" + _
                    XMax.ToString(Format) + ";" + _
                    YMax.ToString(Format) + "}}"
    End Function
    ''' <summary>
    ''' If either side is not valid the result is False, so two identical degenerate boxes compare
    ''' unequal and &lt;&gt; returns True for them.
    ''' </summary>
    Public Shared Operator =(ByVal a As Area2D, ByVal b As Area2D) As Boolean
        If a.IsValidArea And b.IsValidArea Then
            Return MathExt.EqualWithTolerance(a.XMin, b.XMin, CompTolerance) And MathExt.EqualWithTolerance(a.YMin, b.YMin, CompTolerance) And _
                   MathExt.EqualWithTolerance(a.XMax, b.XMax, CompTolerance) And MathExt.EqualWithTolerance(a.YMax, b.YMax, CompTolerance)
        Else
            Return False
        End If
    End Operator
    Public Shared Operator <>(ByVal a As Area2D, ByVal b As Area2D) As Boolean
        Return Not (a = b)
    End Operator
    Public Shared Operator +(ByVal a As Area2D, ByVal b As Area2D) As Area2D
        ' The copy constructor marks c as defined, so AddArea widens a's bounds with b's corners
        ' rather than replacing them.
        Dim c As New Area2D(a)
        c.AddArea(b)
        Return c
    End Operator
    Public Overloads Sub AddPoint(ByVal x As Double, ByVal y As Double)
        _AddPoint(x, y)
    End Sub
    Public Overloads Sub AddPoint(ByVal p As Point2D)
        _AddPoint(p.x, p.y)
    End Sub
    ''' <summary>
    ''' The two opposite corners suffice because every other point of a lies between them on both
    ''' axes.
    ''' </summary>
    Public Overloads Sub AddArea(ByVal a As Area2D)
        _AddPoint(a.XMin, a.YMin)
        _AddPoint(a.XMax, a.YMax)
    End Sub
    Public Sub Move(ByVal dx As Double, ByVal dy As Double)
        _XMin += dx
        _XMax += dx
        _YMin += dy
        _YMax += dy
    End Sub
    ''' <summary>
    ''' Width and height are read before any bound changes, so the size is kept while the lower-left
    ''' corner moves to (Posx, Posy).
    ''' </summary>
    Public Sub MoveAbsolute(ByVal Posx As Double, ByVal Posy As Double)
        Dim w As Double = Width
        Dim h As Double = Height
        _XMin = Posx : _XMax = Posx + w
        _YMin = Posy : _YMax = Posy + h
    End Sub
    Public Sub Copy(ByVal Source As Area2D)
        ' The _areadefined flag is taken from Source as well.
        _areadefined = Source._areadefined
        _XMin = Source.XMin
        _XMax = Source.XMax
        _YMin = Source.YMin
        _YMax = Source.YMax
    End Sub
    ''' <summary>
    ''' The lower-left corner stays fixed and bounds are not reordered, so a negative NewWidth
    ''' leaves XMax below XMin.
    ''' </summary>
    Public Sub Resize(ByVal NewWidth As Double, ByVal NewHeigth As Double)
        _XMax = _XMin + NewWidth
        _YMax = _YMin + NewHeigth
    End Sub
    ''' <summary>
    ''' Returns True if point is inside the area (Border included!)
    ''' </summary>
    Public Overloads Function IsPointInside(ByVal x As Double, ByVal y As Double) As Boolean
        Return _IsPointInside(x, y)
    End Function
    ''' <summary>
    ''' Returns True if point is inside the area (Border included!)
    ''' </summary>
    Public Overloads Function IsPointInside(ByVal p As Point2D) As Boolean
        Return _IsPointInside(p.x, p.y)
    End Function
    Public Function IsAreaInside(ByVal a As Area2D) As Boolean
        ' Testing the two opposite corners is enough because a box is convex; each corner uses the
        ' tolerant, border-inclusive interval check.
        Return _IsPointInside(a.XMin, a.YMin) And _IsPointInside(a.XMax, a.YMax)
    End Function
    Public Function IsAreaOutside(ByVal a As Area2D) As Boolean
        ' An invalid box on either side counts as outside, so AreaIntersects returns False for it.
        If IsValidArea And a.IsValidArea Then
            Dim res As Boolean = a.XMax < XMin Or _
                     a.XMin > XMax Or _
                     a.YMax < YMin Or _
                     a.YMin > YMax
            If Not res Then
                ' Boxes that only touch along an edge within tolerance also count as outside: for
                ' this (0,0)-(1,1) and a (1,0)-(2,1), a.XMin matches XMax, so the result is True
                ' and AreaIntersects is False.
                res = MathExt.EqualWithTolerance(a.XMax, XMin, CompTolerance) Or _
                  MathExt.EqualWithTolerance(a.XMin, XMax, CompTolerance) Or _
                  MathExt.EqualWithTolerance(a.YMax, YMin, CompTolerance) Or _
                  MathExt.EqualWithTolerance(a.YMin, YMax, CompTolerance)
                Return res
            Else
                Return res
            End If
        Else
            Return True
        End If
    End Function
    Public Function AreaIntersects(ByVal a As Area2D) As Boolean
        Return Not IsAreaOutside(a)
    End Function
#End Region
#Region "Private Methods"
    ''' <summary>
    ''' Each axis is handled alike: on the first call for an undefined box min and max both take the
    ''' coordinate, later calls widen only the bound it lies beyond. AddPoint(3,5) then
    ''' AddPoint(1,7) gives X 1..3, Y 5..7 and Area 4.
    ''' </summary>
    Private Sub _AddPoint(ByVal x As Double, ByVal y As Double)
        If Not _areadefined Then
            _XMin = x : _XMax = x
        Else
            If x < _XMin Then
                _XMin = x
            ElseIf x > _XMax Then
                _XMax = x
            End If
        End If
        If Not _areadefined Then
            _YMin = y : _YMax = y
        Else
            If y < _YMin Then
                _YMin = y
            ElseIf y > _YMax Then
                _YMax = y
            End If
        End If
        _areadefined = True
    End Sub
    ''' <summary>
    ''' Each axis is checked with MathExt.IsInIntervall and CompTolerance, and the first axis that
    ''' fails ends the test.
    ''' </summary>
    Private Function _IsPointInside(ByVal x As Double, ByVal y As Double) As Boolean
        If Not MathExt.IsInIntervall(x, _XMin, _XMax, CompTolerance) Then Return False
        If Not MathExt.IsInIntervall(y, _YMin, _YMax, CompTolerance) Then Return False
        Return True
    End Function
#End Region
End Class
End Namespace
