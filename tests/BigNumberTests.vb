''' <summary>
''' Exercises the digit-by-digit arithmetic that a bn suffix on the first operand selects, for whole
''' numbers beyond Double precision, mixed signs, zero results and decimal operands. Results with a
''' fractional part are written with a comma, and division yields 20 fractional digits, matching the
''' 20 passed to every engine here.
''' </summary>
Public Class BigNumberTests

    <Theory>
    <InlineData("123456789123456789bn+1", "123456789123456790")>
    <InlineData("3bn-12", "-9")>
    <InlineData("-5bn+3", "-2")>
    <InlineData("99999999999999999999bn*99", "9899999999999999999901")>
    <InlineData("1bn/3", "0,33333333333333333333")>
    <InlineData("1bn/20", "0,05")>
    <InlineData("1bn/101", "0,00990099009900990099")>
    Public Sub ComputesWholeNumbersDigitByDigit(expression As String, expected As String)
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Theory>
    <InlineData("5bn-5", "0")>
    <InlineData("-5bn--5", "0")>
    <InlineData("-5bn+5", "0")>
    <InlineData("5bn+-5", "0")>
    <InlineData("0bn+5", "5")>
    <InlineData("0bn-5", "-5")>
    <InlineData("5bn--3", "8")>
    <InlineData("-5bn-3", "-8")>
    <InlineData("1.5bn+-1.55", "-0,05")>
    Public Sub AddsAndSubtractsZeroEqualAndOppositeOperands(expression As String, expected As String)
        ' Zero results print as a bare 0 whatever signs led to them, and an operand given as +-5
        ' or --3 is read with its own sign.
        Assert.Equal(expected, Evaluate(expression))
    End Sub

    <Fact>
    Public Sub DevideComputesTheSetNumberOfDigits()
        Dim engine As New CalcEngine(False, False, New DCMemory.Memory, 20, ".")
        ' devide is called directly with plain digit strings, and 22/7 yields 3 followed by twenty
        ' fractional digits.
        Assert.Equal("3,14285714285714285714", engine.devide("22", "7", False))
    End Sub

    <Theory>
    <InlineData("1.5bn+1", "2,5")>
    <InlineData("5.5bn-2.25", "3,25")>
    <InlineData("722.2292bn+-3492", "-2769,7708")>
    <InlineData("1.5bn-1", "0,5")>
    <InlineData("2.5bn*2", "5,0")>
    <InlineData("10.5bn/2", "5,25")>
    <InlineData("5bn/0.25", "20")>
    Public Sub TakesDecimalsWithAPoint(expression As String, expected As String)
        ' A product of decimals keeps a trailing 5,0, while 5bn/0.25 prints as a whole 20.
        Assert.Equal(expected, Evaluate(expression))
    End Sub

End Class
