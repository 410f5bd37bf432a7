' The engine keeps its settings and memory in Shared fields, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes and calls the engine as the example program does.
''' </summary>
Module Engine

    Function Evaluate(expression As String, Optional degrees As Boolean = False, Optional memory As DCMemory.Memory = Nothing) As String
        If memory Is Nothing Then memory = New DCMemory.Memory
        Dim calc As New CalcEngine(degrees, False, memory, 20, ".")
        calc.clearTemp()
        calc.PrepareExpression(expression)
        Return calc.Calculate()
    End Function

End Module
