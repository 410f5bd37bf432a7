''' <summary>
''' Checks the numeric calculus built-ins: AppIntegral takes lower bound, upper bound, variable and
''' integrand, AppDerivative takes the point, variable and function, and solve takes an interval,
''' variable and equation. Integral results show four decimals, swapped bounds flip the sign and
''' equal bounds give 0. The variable may be any name, such as t or s.
''' </summary>
Public Class CalculusTests

    <Theory>
    <InlineData("AppIntegral(0,1,x,x^2)", "0.3333")>
    <InlineData("AppIntegral(0,2,x,x^3)", "4")>
    <InlineData("AppIntegral(0,10,x,x)", "50")>
    <InlineData("AppIntegral(0,pi,x,sin(x))", "2")>
    <InlineData("EnclosedArea(x^2,x,0,1)", "0.1667")>
    <InlineData("AppIntegral(0,1,x,x*-x)", "-0.3333")>
    <InlineData("EnclosedArea(x,0,-1,1)", "1")>
    <InlineData("AppIntegral(0,1,t,tan(t))", "0.6156")>
    <InlineData("AppIntegral(1,0,x,x^2)", "-0.3333")>
    <InlineData("AppIntegral(1,1,x,x^2)", "0")>
    Public Sub IntegratesBySimpsonsRule(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("AppDerivative(3,x,x^2)", "6")>
    <InlineData("solve(0,4,x,x^2=2)", "1.41422")>
    <InlineData("solve(-4,-1,x,(x+2)^2=0.01)", "-2.1")>
    <InlineData("AppDerivative(1,t,tan(t))", "3.4255")>
    <InlineData("solve(0,2,s,sin(s)=0.5)", "0.5236")>
    Public Sub DifferentiatesAndSolves(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("AppIntegral(-1,1,x,sqr(x^2-0.25))", "serror")>
    <InlineData("AppIntegral(0,2,x,sqr(1-x))", "serror")>
    <InlineData("AppDerivative(-1,x,sqr(x))", "serror")>
    <InlineData("solve(0,2,x,x=sqr(1-x))", "NoAns")>
    Public Sub FailsWhereTheFunctionIsUndefined(expression As String, expected As String)
        ' An integrand or derivative that leaves the real domain gives serror, while solve returns
        ' NoAns for this case.
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Fact>
    Public Sub NumericalSolvingSearchesTheWholeInterval()
        Dim engine As New CalcEngine(False, False, New DCMemory.Memory, 20, ".")
        ' The equation x^2=9 is passed as its two sides and the interval as 0 to 10, and the
        ' answer 3 is its only root inside that range.
        Assert.Equal("3", engine.numericalSolving({0, 10}, 5, "x", {"x^2", "9"}, -1))
    End Sub

End Class
