Namespace Geometry
    Public Module GeometryConstants

    Public Enum PointPositionLine As Byte
        LineLeft = 1 ' P is located at the left side of the line
        LineRight = 2 ' P is located at the right side of the line
        LineOn = 3 ' P is located in the line
    End Enum

    Public Enum PointPositionCircle As Byte
        CircleInside = 1 ' P is inside the circle
        CircleOutside = 2 ' P is outside the circle
        CircleOn = 3 ' P is located in the circle periphery
    End Enum

    ''' <summary>
    ''' Default comparison tolerance. GeometryBase.CompTolerance starts at this value and goes back
    ''' to it when set to zero.
    ''' </summary>
    Public Const DEF_TOL As Double = 0.0000001


    End Module
End Namespace
