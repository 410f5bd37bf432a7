''' <summary>
''' Checks the memory store on its own and through the engine, where rows are read by position or by
''' name.
''' </summary>
Public Class MemoryTests

    <Fact>
    Public Sub StoreLooksUpAndDeletesByIndexAndName()
        Dim memory As New DCMemory.Memory
        memory.add_mem("5")
        memory.add_mem("7", "rate")
        memory.add_mem("9", "k")
        Assert.Equal("7", memory.getMemory("rate"))
        Assert.Equal("5", memory.getMemory(0))

        memory.DeleteMem(0)
        ' After row 0 is deleted, getLastMemIndex reports 2 with two rows left, and the row
        ' formerly at 1 is read at index 0.
        Assert.Equal(2, memory.getLastMemIndex())
        Assert.Equal("9", memory.LastMem())
        Assert.Equal("7", memory.getMemory(0))

        memory.DeleteMem("rate")
        Assert.False(memory.isValidName("rate"))
        Assert.Equal(1, memory.getLastMemIndex())
        Assert.Equal("10", Evaluate("k+1", memory:=memory))
        ' Evaluate stores nothing, so ans still reads 9, the last stored value, not the 10 just
        ' computed.
        Assert.Equal("18", Evaluate("ans*2", memory:=memory))
    End Sub

    <Fact>
    Public Sub DeletingANameRemovesEveryRowWithIt()
        Dim memory As New DCMemory.Memory
        For Each entry As String() In {({"1", "k"}), ({"2", "k"}), ({"3", "x"}), ({"4", "k"})}
            memory.add_mem(entry(0), entry(1))
        Next
        ' Every row named k is removed, not just the first, so only the row named x remains.
        memory.DeleteMem("k")
        Assert.Equal(1, memory.getLastMemIndex())
        Assert.False(memory.isValidName("k"))
        Assert.Equal("3", memory.getMemory("x"))
    End Sub

    <Fact>
    Public Sub EngineAddsAndReadsMemories()
        Dim memory As New DCMemory.Memory
        Dim engine As New CalcEngine(False, False, memory, 20, ".")
        ' addmem answers 1, and a leading + continues from the previous answer, so +3 after 12
        ' gives 15.
        For Each entry As String() In {({"addmem(5,k)", "1"}), ({"k+1", "6"}), ({"ans*2", "12"}), ({"+3", "15"})}
            engine.clearTemp()
            engine.PrepareExpression(entry(0))
            Dim result As String = engine.Calculate()
            Assert.Equal(entry(1), result)
            ' Each result is fed back as lastAnswer and as a new row, so that the next
            ' expression's ans or leading + has it to build on.
            memory.lastAnswer = result
            memory.add_mem(result)
        Next
    End Sub

End Class
