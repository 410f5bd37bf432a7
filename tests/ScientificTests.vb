Public Class ScientificTests

    <Theory>
    <InlineData("log[2]8", "3")>
    <InlineData("-log[2]8", "-3")>
    Public Sub TakesTheLogarithmToABase(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("arccot(1)", "0.785398163397448")>
    <InlineData("-arccot(1)", "-0.785398163397448")>
    <InlineData("cbrt(27)", "3")>
    <InlineData("cot(1)", "0.642092615934332")>
    Public Sub EvaluatesFunctionsWhoseNamesEndInT(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

End Class
