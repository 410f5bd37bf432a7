''' <summary>
''' Keeps up to 1001 string values, each with a name, in a two-column array filled from row 0, with
''' lastMemIndex counting the rows in use. Appends write at that count and advance it. Name lookups,
''' LastMem and deletions only see rows below the count, and deletions shift later rows up so the
''' used rows stay contiguous.
''' </summary>
Public Class Memory


    ''' <summary>
    ''' Column 0 holds the value and column 1 its name, in rows 0 to 1000.
    ''' </summary>
    Private memory(1000, 1) As String
    Private lastMemIndex As Int16
    Public lastAnswer As String


    Public Sub add_mem(ByRef Value As String)
        memory(lastMemIndex, 0) = Value
        memory(lastMemIndex, 1) = "Memory" & CStr(lastMemIndex)
        ' The count stops at 1000, so once the array is full each append overwrites row 1000.
        If lastMemIndex < 1000 Then lastMemIndex += 1
    End Sub

    Public Sub add_mem(ByRef Value As String, ByVal name As String)
        memory(lastMemIndex, 0) = Value
        memory(lastMemIndex, 1) = name
        If lastMemIndex < 1000 Then lastMemIndex += 1
    End Sub

    Public Sub add_mem(ByRef Value As String, ByVal name As String, ByVal memIndex As Integer)
        ' Writes the given row without moving the count, so a row at or past the count stays
        ' hidden from name lookups.
        memory(memIndex, 0) = Value
        memory(memIndex, 1) = name

    End Sub

    Public Sub add_mem(ByRef Value As String, ByVal mi As Integer)
        memory(mi, 0) = Value
        memory(mi, 1) = "Memory" & CStr(mi)
    End Sub

    Public Function LastMem() As String
        If lastMemIndex > 0 Then
            Return memory(lastMemIndex - 1, 0)
        Else
            Return "NoMem"
        End If

    End Function

    Public Function getMemory(ByVal index As Integer) As String
        Return memory(index, 0)
    End Function

    Public Function getMemory(ByVal name As String) As String
        Dim i As Integer
        For i = 0 To lastMemIndex - 1
            If memory(i, 1) = name Then Return memory(i, 0)
        Next
        ' The first matching row wins, and "0" means no row in use has that name.
        Return "0"
    End Function

    Public Function isValidName(ByVal name As String) As Boolean
        Dim i As Integer
        For i = 0 To lastMemIndex - 1
            If memory(i, 1) = name Then Return True
        Next
        Return False
    End Function

    Public Function getLastMemIndex() As Integer
        Return lastMemIndex
    End Function

    Public Function getName(ByVal index As Integer) As String
        Return memory(index, 1)
    End Function

    Public Sub DeleteMem(ByVal index As Integer)

        ' The count drops by one first, so the rows after index move up one and the read of row
        ' i + 1 stays within the old count.
        lastMemIndex -= 1
        For i As Integer = index To lastMemIndex - 1

            memory(i, 0) = memory(i + 1, 0)
            memory(i, 1) = memory(i + 1, 1)
        Next
    End Sub

    Public Sub DeleteMem(ByVal name As String)
        Dim i, j As Integer
        ' Walks from the last row down, so the rows that a deletion moves up were already checked.
        For i = lastMemIndex - 1 To 0 Step -1
            ' Every row with the name is removed, not only the first.
            If memory(i, 1) = name Then
                lastMemIndex -= 1
                For j = i To lastMemIndex - 1

                    memory(j, 0) = memory(j + 1, 0)
                    memory(j, 1) = memory(j + 1, 1)
                Next
            End If
        Next
    End Sub


End Class
