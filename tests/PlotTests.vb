''' <summary>
''' Checks state the engine keeps for a graphing caller: the expression inside plot() is kept for
''' getplotExpr, and with the second constructor flag True and plot width and cell size set,
''' AssymptoteFlag reports whether two consecutive samples jump across a pole, such as 1/x around 0
''' or tan around 90 degrees.
''' </summary>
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
    <InlineData(False, "1/-0.1", "1/0.1", True)>
    <InlineData(False, "1/-0.3", "1/-0.1", False)>
    <InlineData(True, "tan(80)", "tan(100)", True)>
    <InlineData(True, "tan(10)", "tan(20)", False)>
    Public Sub GraphingFlagsAnAsymptoteBetweenSamples(degrees As Boolean, first As String, second As String, expected As Boolean)
        Dim engine As New CalcEngine(degrees, True, New DCMemory.Memory, 20, ".")
        engine.setPwidth(100)
        engine.setPcellsize(10)
        ' Both samples run on the same engine one after the other, and only then is the flag read.
        For Each x As String In {first, second}
            engine.clearTemp()
            engine.PrepareExpression(x)
            engine.Calculate()
        Next
        Assert.Equal(expected, engine.AssymptoteFlag())
    End Sub

End Class
