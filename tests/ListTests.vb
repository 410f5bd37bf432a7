''' <summary>
''' Checks min, max and average, each argument evaluated first, and that a single argument gives
''' serror.
''' </summary>
Public Class ListTests

    <Theory>
    <InlineData("min(3,1+1,5)", "2")>
    <InlineData("max(3,7,7)", "7")>
    <InlineData("average(3,4,5)", "4")>
    <InlineData("min(4)", "serror")>
    Public Sub EvaluatesEachArgument(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

End Class
