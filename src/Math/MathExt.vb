' Compares doubles while accepting values that lie within a given tolerance.
Namespace Math
Public Module MathExt
    ''' <summary>
    ''' Values strictly inside pass without tolerance; otherwise the distance to the bound crossed
    ''' must be below the tolerance. For example, 10.05 passes for 0 to 10 with tolerance 0.1, while
    ''' with tolerance 0 even Number equal to Max fails.
    ''' </summary>
    Public Function IsInIntervall(ByVal Number As Double, ByVal Min As Double, ByVal Max As Double, ByVal CompareTolerance As Double) As Boolean
        Dim DeltaMax As Double = Max - Number
        If (DeltaMax > 0) Then
            Dim DeltaMin As Double = Number - Min
            If (DeltaMin > 0) Then
                Return True
            Else
                Return (System.Math.Abs(DeltaMin) < CompareTolerance)
            End If
        Else
            Return (System.Math.Abs(DeltaMax) < CompareTolerance)
        End If
    End Function

    ''' <summary>
    ''' Because the comparison is strictly less-than, a tolerance of 0 never reports equality.
    ''' </summary>
    Public Function EqualWithTolerance(ByVal Val1 As Double, ByVal Val2 As Double, ByVal CompareTolerance As Double) As Boolean
        Return (System.Math.Abs(Val1 - Val2) < CompareTolerance)
    End Function
End Module
End Namespace
