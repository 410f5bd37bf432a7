''' <summary>
''' Checks PrimeFactors, which joins the primes in ascending order with *, and factor, which pulls a
''' common factor out of a sum.
''' </summary>
Public Class PrimeFactorsTests

    <Theory>
    <InlineData("PrimeFactors(84)", "2*2*3*7")>
    <InlineData("PrimeFactors(1001)", "7*11*13")>
    <InlineData("PrimeFactors(97)", "97")>
    <InlineData("PrimeFactors(1)", "1")>
    <InlineData("PrimeFactors(12)", "2*2*3")>
    <InlineData("PrimeFactors(8)", "2*2*2")>
    <InlineData("PrimeFactors(2)", "2")>
    <InlineData("PrimeFactors(0)", "0")>
    Public Sub SplitsANumberIntoPrimes(expression As String, expected As String)
        ' 1 and 0 come back as themselves, and a prime comes back alone.
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Fact>
    Public Sub FactorPullsACommonFactorOutOfASum()
        Dim engine As New CalcEngine(False, False, New DCMemory.Memory, 20, ".")
        ' factor returns the common factor and what remains. Without one, the first item is
        ' Nothing and the sum is unchanged. Numbers are split into primes, so 6^2 and 6 share 2*3.
        Assert.Equal({"x", "y+z"}, engine.factor("x*y+x*z"))
        Assert.Equal({Nothing, "x*y+x*z+w"}, engine.factor("x*y+x*z+w"))
        Assert.Equal({"2*3", "2*3*x+y"}, engine.factor("6^2*x+6*y"))
        Assert.Equal({"x", "x^11*y+z"}, engine.factor("x^12*y+x*z"))
    End Sub

End Class
