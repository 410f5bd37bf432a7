''' <summary>
''' Checks that comparisons give 1 or 0, bind looser than arithmetic and chain left to right, so
''' 3&gt;5&gt;1+0 becomes 0&gt;1 and gives 0.
''' </summary>
Public Class ComparisonTests

    <Theory>
    <InlineData("3>2", "1")>
    <InlineData("3>5", "0")>
    <InlineData("5<=5", "1")>
    <InlineData("2!=2", "0")>
    <InlineData("1>0>-1", "1")>
    <InlineData("3>1+1", "1")>
    <InlineData("3<=sqr(9)", "1")>
    <InlineData("1+1>1>0", "1")>
    <InlineData("3>5>1+0", "0")>
    <InlineData("2.0>2", "0")>
    Public Sub GivesOneOrZero(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

End Class
