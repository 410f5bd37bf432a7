Public Class PrimeFactorsTests

    <Theory>
    <InlineData("PrimeFactors(84)", "2*2*3*7")>
    <InlineData("PrimeFactors(1001)", "7*11*13")>
    <InlineData("PrimeFactors(97)", "97")>
    <InlineData("PrimeFactors(1)", "1")>
    <InlineData("PrimeFactors(12)", "2*2*3")>
    <InlineData("PrimeFactors(8)", "2*2*2")>
    <InlineData("PrimeFactors(2)", "2")>
    Public Sub SplitsANumberIntoPrimes(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Fact>
    Public Sub FactorPullsACommonFactorOutOfASum()
        Dim engine As New CalcEngine(False, False, New DCMemory.Memory, 20, ".")
        Assert.Equal({"x", "y+z"}, engine.factor("x*y+x*z"))
    End Sub

End Class
