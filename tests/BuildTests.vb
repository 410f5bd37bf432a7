Public Class BuildTests

    <Fact>
    Public Sub EngineMadeAsTheExampleEvaluatesAnExpression()
        Assert.Equal("14", Evaluate("2+3*4"))
    End Sub

End Class
