Public Class PlotTests

    <Fact>
    Public Sub PlotKeepsTheExpressionForTheGraphingCaller()
        Dim engine As New CalcEngine(False, False, New DCMemory.Memory, 20, ".")
        engine.clearTemp()
        engine.PrepareExpression("plot(sin(x)+1)")
        engine.Calculate()
        Assert.Equal("sin(x)+1", engine.getplotExpr())
    End Sub

    <Theory>
    <InlineData(-0.1, 0.1, True)>
    <InlineData(-0.3, -0.1, False)>
    Public Sub GraphingFlagsAnAsymptoteBetweenSamples(first As Double, second As Double, expected As Boolean)
        Dim engine As New CalcEngine(False, True, New DCMemory.Memory, 20, ".")
        For Each x As Double In {first, second}
            engine.clearTemp()
            engine.PrepareExpression("1/" & x.ToString(Globalization.CultureInfo.InvariantCulture))
            engine.Calculate()
        Next
        Assert.Equal(expected, engine.AssymptoteFlag())
    End Sub

End Class
