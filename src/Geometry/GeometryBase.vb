' Holds one tolerance shared by every derived geometry type; IsZero compares magnitudes against
' it, so changing CompTolerance changes every tolerant test in the derived classes at once.
Imports VALRETIA.Framework.Geometry.GeometryConstants

Namespace Geometry
    Public MustInherit Class GeometryBase
        Private Shared _CompTolerance As Double = DEF_TOL

#Region "Constructors"

        Friend Sub New()

        End Sub

#End Region

#Region "Methods"
        Friend Shared Function IsZero(ByVal x As Double) As Boolean
            Return (System.Math.Abs(x) < _CompTolerance)
        End Function

#End Region

#Region "Properties"
        Public Shared Property CompTolerance As Double
            Get
                Return _CompTolerance
            End Get
            Set(ByVal Value As Double)
                ' Zero resets to DEF_TOL, because with a zero tolerance the strict less-than in
                ' IsZero would be false for every input; a negative value is stored as its
                ' magnitude.
                If (Value = 0.0) Then
                    _CompTolerance = DEF_TOL
                Else
                    _CompTolerance = System.Math.Abs(Value)
                End If
            End Set
        End Property

#End Region

    End Class
End Namespace
