''' <summary>
''' Checks plain evaluation through the shared Evaluate helper, which builds a new radian-mode
''' engine with an empty memory for each expression and returns its result as text. The cases cover
''' precedence, left-to-right subtraction and division, powers, named constants, signs, factorials
''' and the error strings.
''' </summary>
Public Class ArithmeticTests

    <Theory>
    <InlineData("2+3*4", "14")>
    <InlineData("(2+3)*4", "20")>
    <InlineData("10-2-3", "5")>
    <InlineData("8/2/2", "2")>
    <InlineData("2^10", "1024")>
    <InlineData("1e-5*2", "2E-05")>
    <InlineData("pi", "3.14159265358979")>
    <InlineData("1-2+3*4", "11")>
    <InlineData("4/cot(1)", "6.2296308986196")>
    <InlineData("(1+(1))*3", "6")>
    <InlineData("(1-sqr(4))*4", "-4")>
    <InlineData("e-1", "1.71828182845905")>
    <InlineData("1E3", "1000")>
    Public Sub FollowsPrecedence(expression As String, expected As String)
        ' Results are compared as strings, so formatting is part of the check: 1e-5*2 comes back
        ' in exponent form as 2E-05, and pi shows 15 significant digits.
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("1+x", "serror")>
    <InlineData("sqr(-1)", "er")>
    Public Sub MarksOperandsAndResultsThatAreNoNumber(expression As String, expected As String)
        ' An unknown operand such as x gives serror, while a known function whose result is not a
        ' real number gives er.
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("-5-2", "-7")>
    <InlineData("-(2+3)", "-5")>
    <InlineData("-sin(pi/2)", "-1")>
    <InlineData("-5+2*3", "1")>
    <InlineData("4--2", "6")>
    <InlineData("-pi", "-3.14159265358979")>
    <InlineData("-ln(e)", "-1")>
    <InlineData("2*-sin(pi/2)", "-2")>
    <InlineData("8/-(2)", "-4")>
    Public Sub TakesALeadingMinusAsASign(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("5!", "120")>
    <InlineData("0!", "1")>
    Public Sub ComputesFactorials(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

End Class
