' Checks the tolerance helpers of MathExt and the marker-token string extensions. The facts show
' that tolerances widen intervals but are compared strictly, that an unclosed token is handled
' differently with one marker than with a start and end marker, and that a Nothing string yields
' an empty token list.
Imports VALRETIA.Framework.Math
Imports VALRETIA.Framework.Text

Public Class MathTextTests
    <Fact>
    Public Sub IntervalAndToleranceAreStrict()
        ' The interval 0..10 is widened by the tolerance on both sides: 10.005 and -0.005 are in,
        ' 10.02 and -0.02 are out.
        Assert.True(MathExt.IsInIntervall(5, 0, 10, 0.01))
        Assert.True(MathExt.IsInIntervall(10.005, 0, 10, 0.01))
        Assert.False(MathExt.IsInIntervall(10.02, 0, 10, 0.01))
        Assert.True(MathExt.IsInIntervall(-0.005, 0, 10, 0.01))
        Assert.False(MathExt.IsInIntervall(-0.02, 0, 10, 0.01))
        Assert.True(MathExt.EqualWithTolerance(1.0, 1.005, 0.01))
        ' With tolerance 0 even equal values are not equal, so the difference must be strictly
        ' below the tolerance.
        Assert.False(MathExt.EqualWithTolerance(1.0, 1.0, 0))
    End Sub

    <Fact>
    Public Sub FirstMarkedTokenMovesIndex()
        Dim i As Integer = 0
        ' The markers sit at 1 and 3, giving x, and the index moves past the closing marker to 4.
        ' With a single marker the last token y runs to the end of the string, and the index
        ' becomes 7, the length. A further call gives "" and -1.
        Assert.Equal("x", "a|x|b|y".FirstMarkedToken(i, "|"))
        Assert.Equal(4, i)
        Assert.Equal("y", "a|x|b|y".FirstMarkedToken(i, "|"))
        Assert.Equal(7, i)
        Assert.Equal("", "a|x|b|y".FirstMarkedToken(i, "|"))
        Assert.Equal(-1, i)
        i = 0
        ' With separate start and end markers an unclosed token yields "" and -1. A start index
        ' beyond the text does the same.
        Assert.Equal("", "<q>open".FirstMarkedToken(i, "<q>", "</q>"))
        Assert.Equal(-1, i)
        i = 99
        Assert.Equal("", "abc".FirstMarkedToken(i, "<q>", "</q>"))
        Assert.Equal(-1, i)
    End Sub

    <Fact>
    Public Sub MarkedTokensCollectsAll()
        ' Text outside the markers is skipped, and an empty pair gives an empty token.
        Assert.Equal(New List(Of String) From {"1", "2", "", "3"}, "bla<que>1</que> <que>2</que><que></que> vvv<que>3</que>x".MarkedTokens("<que>", "</que>"))
        Assert.Equal(New List(Of String) From {"x", "y"}, "a|x|b|y".MarkedTokens("|"))
        Assert.Empty(CStr(Nothing).MarkedTokens("|"))
    End Sub

    <Fact>
    Public Sub ReplaceAllTokensReplacesEveryOccurrence()
        Assert.Equal("Hi Ann and Ann", "Hi <q>n</q> and <q>n</q>".ReplaceAllTokens("n", "Ann", "<q>", "</q>"))
        ' With a single marker, the name only needs the marker in front of it.
        Assert.Equal("Hi Ann", "Hi %n".ReplaceAllTokens("n", "Ann", "%"))
    End Sub
End Class
