Module Program

    ''' <summary>
    ''' Evaluates each argument in order and prints its result on a line of its own. A first
    ''' argument "--degrees" makes the engine work in degrees.
    ''' </summary>
    Sub Main(args As String())
        Dim memory As New DCMemory.Memory
        Dim degrees As Boolean = args.Length > 0 AndAlso args(0) = "--degrees"
        Dim engine As New DCEngine.CalcEngine(degrees, False, memory, 20, ".")
        For i As Integer = If(degrees, 1, 0) To args.Length - 1
            engine.clearTemp()
            engine.PrepareExpression(args(i))
            Dim result As String = engine.Calculate()
            Console.WriteLine(result)
            ' As a calculator front end does: "ans" and a leading operator continue from here.
            memory.lastAnswer = result
            memory.add_mem(result)
        Next
    End Sub

End Module
