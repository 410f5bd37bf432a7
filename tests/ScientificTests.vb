''' <summary>
''' Checks the named functions in both angle modes: radians by default, and degrees when Evaluate
''' gets degrees:=True. In degrees mode, sin and tan read their argument in degrees, and the inverse
''' functions answer in degrees. Also covers the log[base] form and minus signs in front of
''' functions.
''' </summary>
Public Class ScientificTests

    <Theory>
    <InlineData("sin(pi/2)", "1")>
    <InlineData("arcsin(0.5)", "0.523598775598299")>
    <InlineData("coth(1)", "1.31303528549933")>
    <InlineData("abs(-3)", "3")>
    <InlineData("ln(e)", "1")>
    <InlineData("cbrt(-8)", "-2")>
    <InlineData("arccos(-0.5)", "2.0943951023932")>
    Public Sub EvaluatesFunctionsInRadians(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("sin(30)", "0.5")>
    <InlineData("tan(45)", "1")>
    <InlineData("arcsin(0.5)", "30")>
    <InlineData("arccos(0.5)", "60")>
    <InlineData("arctan(1)", "45")>
    <InlineData("arccot(1)", "45")>
    <InlineData("arcsec(2)", "60")>
    <InlineData("arccsc(2)", "30")>
    Public Sub EvaluatesFunctionsInDegrees(expression As String, expected As String)
        ' In degrees, arccot(1) and arctan(1) both give 45, and arcsec(2) equals arccos(0.5),
        ' which is 60.
        Assert.Equal(expected, Evaluate(expression, degrees:=True))
    End Sub

    <Theory>
    <InlineData("log[2]8", "3")>
    <InlineData("-log[2]8", "-3")>
    <InlineData("2*-log[2]8", "-6")>
    Public Sub TakesTheLogarithmToABase(expression As String, expected As String)
        ' The base sits in brackets before the argument, so log[2]8 is the base-2 logarithm of 8,
        ' and a minus in front negates the whole logarithm.
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("arccot(1)", "0.785398163397448")>
    <InlineData("-arccot(1)", "-0.785398163397448")>
    <InlineData("cbrt(27)", "3")>
    <InlineData("cot(1)", "0.642092615934332")>
    Public Sub EvaluatesFunctionsWhoseNamesEndInT(expression As String, expected As String)
        ' arccot(1) is pi/4 in radians, and its negated form shows that the sign applies to the
        ' whole call.
        Assert.Equal(expected, Evaluate(expression))
    End Sub

End Class
