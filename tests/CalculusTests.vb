Public Class CalculusTests

    <Theory>
    <InlineData("AppIntegral(0,1,x,x^2)", "0.3333")>
    <InlineData("AppIntegral(0,2,x,x^3)", "4")>
    <InlineData("AppIntegral(0,10,x,x)", "50")>
    <InlineData("AppIntegral(0,pi,x,sin(x))", "2")>
    <InlineData("EnclosedArea(x^2,x,0,1)", "0.1667")>
    Public Sub IntegratesBySimpsonsRule(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

End Class
