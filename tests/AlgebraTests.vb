''' <summary>
''' Checks, with xUnit theories, the exact text that symbolic commands return when they collect like
''' terms, multiply out products, simplify, cancel common factors and add fractions. Each case
''' passes a command string to Evaluate and compares the result character for character, so
''' formatting such as "1*x" and "x^3/1" is part of what is tested.
''' </summary>
Public Class AlgebraTests

    ''' <summary>
    ''' A coefficient of 1 is written as "1*" in some results and left out in others, as "a+4*b"
    ''' shows. A sum that cancels gives "0".
    ''' </summary>
    <Theory>
    <InlineData("CLT(x+x+x)", "3*x")>
    <InlineData("CLT(x+2*x+3*x)", "6*x")>
    <InlineData("CLT(2+3+x)", "5+1*x")>
    <InlineData("CLT(-x+y)", "-1*x+1*y")>
    <InlineData("CLT(y-x-x)", "y-2*x")>
    <InlineData("CLT(2*a+3*b-a+b)", "a+4*b")>
    <InlineData("CLT(x^2+3*x^2+y)", "4*x^2+1*y")>
    <InlineData("CLT(2*x-2*x)", "0")>
    <InlineData("CLT(x^(a+1)+x^(a+1))", "2*x^(a+1)")>
    <InlineData("CLT((x+1)^(a+1)+(x+1)^(a+1))", "2*(x+1)^(a+1)")>
    <InlineData("CLT(a*(b*(x)-1))", "a*(b*(x)-1)")>
    Public Sub CltCollectsLikeTerms(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    ''' <summary>
    ''' Exponents of the same base add, so x^5 times x^7 gives x^12, and y/x times x leaves "y/x^0".
    ''' </summary>
    <Theory>
    <InlineData("ROP((x-1)*(x-1))", "x^2-2*x+1")>
    <InlineData("ROP((x+1)*(x-1))", "x^2-1")>
    <InlineData("ROP((x+1)*(x+2)*(x+3))", "x^3+6*x^2+11*x+6")>
    <InlineData("ROP((x*x+1)*x)", "x^3+1*x")>
    <InlineData("ROP((y/x+1)*x)", "y/x^0+1*x")>
    <InlineData("ROP((x^5+1)*x^7)", "x^12+1*x^7")>
    Public Sub RopMultipliesOutProducts(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("Simplify(x+x)", "2*x")>
    <InlineData("Simplify((x+1)*(x+2))", "x^2+3*x+2")>
    <InlineData("Simplify(x*(x+1)+x)", "x^2+2*x")>
    <InlineData("Simplify(2*x+3*y-x)", "x+3*y")>
    <InlineData("Simplify(x-(x+1)*(x-1))", "x-1*x^2+1")>
    <InlineData("Simplify(x-x)", "0")>
    Public Sub SimplifyMultipliesOutAndCollects(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("Cancel((x^2*y)/(x*y^3))", "x*1/y^2")>
    <InlineData("Cancel((x*y)/(x*z))", "y/z")>
    <InlineData("Cancel(x^5/x^2)", "x^3/1")>
    <InlineData("Cancel(x^15/x^2)", "x^13/1")>
    Public Sub CancelRemovesCommonFactors(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    ''' <summary>
    ''' Results are not reduced. 1/2 plus 3/4 gives "4*1+2*3/2*4", with no outer brackets.
    ''' </summary>
    <Theory>
    <InlineData("AddFractions(1/2,3/4)", "4*1+2*3/2*4")>
    <InlineData("AddFractions(1/x,1/y)", "y*1+x*1/x*y")>
    <InlineData("AddFractions(1/x+1,1/2)", "2*1+(x+1)*1/(x+1)*2")>
    Public Sub AddFractionsCrossMultiplies(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

End Class
