' Holds two Byte-backed enumerations that classify where a point lies relative to a directed line
' or a circle, plus one shared numeric tolerance. Each enum starts at 1, so a zero value of either
' type matches none of its named members.
Namespace Geometry
Public Module GeometryConstants
    '*********************************************************************************
    '*********************************************************************************
    Public Enum PointPositionLine As Byte
        LineLeft = 1            'Punkt befindet sich auf der linken Seite der gerichteten Linie
        LineRight = 2           'Punkt befindet sich auf der rechten Seite der gerichteten Linie
        LineOn = 3              'Punkt befindet sich exakt auf der gerichteten Bahn der Linie
    End Enum
    '*********************************************************************************
    '*********************************************************************************
    Public Enum PointPositionCircle As Byte
        CircleInside = 1        'Punkt befindet sich innerhalb des Kreises
        CircleOutside = 2        'Punkt befindet sich außerhalb des Kreises
        CircleOn = 3            'Punkt befindet sich auf dem Rand (der Kreisferenz) des Kreises
    End Enum
    ''' <summary>
    ''' Fixed value of 1E-7. It is public and module-level, so every caller shares one constant
    ''' instead of its own literal. Default comparison tolerance: GeometryBase.CompTolerance starts
    ''' at this value and goes back to it when set to zero.
    ''' </summary>
    Public Const DEF_TOL As Double = 0.0000001
End Module
End Namespace
