' Parses the comma-separated argument text of max, Average, EnclosedArea and add_mem, then gives
' accessors to the engine's shared state. The value parsers evaluate each argument with a nested
' CalcEngine that takes this engine's degrees, mem, float and decimalSeparator settings. Before
' each piece is evaluated or stored, the engine's decimal separator is swapped for the installed
' UI culture's. CopyData and RestoreData snapshot and restore Operators and nm, and RestoreData
' needs an earlier CopyData, because cloning an unset copy throws NullReferenceException.
Imports System.Math
Imports DCMemory
Imports System.Collections
Imports System
Partial Public Class CalcEngine
    Dim previousAngle As Double
    Dim b As Double
    Dim f As Double
    Dim c As Double
#Region "ShowMode"
    ''' <summary>
    ''' Returns the first value that no other value exceeds, found by testing each value against
    ''' every value. For "3,7,5" that is 7. With no comma the split loop never runs, so arr stays
    ''' empty and the result is "serror", even for a single argument.
    ''' </summary>
    Private Function max(ByVal txt As String) As String
        'max(3,4, ... )
        Dim arr As New ArrayList
        Dim ec As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Dim index1 As Integer = 1
        ' index1 holds the 1-based position of the previous comma, which as a 0-based index points
        ' just past it. For "3,7,5" the pieces are Substring(0,1)="3", then Substring(2,1)="7",
        ' then the tail Substring(4,1)="5".
        Dim index2 As Integer = InStr(1, txt, ",")
        Dim temp2 As String
        While index2 <> 0
            If index1 = 1 Then
                temp2 = txt.Substring(index1 - 1, index2 - index1)
            Else
                temp2 = txt.Substring(index1, index2 - index1 - 1)
            End If
            temp2 = Replace(temp2, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)
            ec.PrepareExpression(temp2)
            arr.Add(ec.Calculate)
            ec.clearTemp()
            index1 = index2
            index2 = InStr(index2 + 1, txt, ",")
            ' Once no comma remains, the text after the last comma becomes the final argument.
            If index2 = 0 Then
                temp2 = txt.Substring(index1, Len(txt) - index1)
                temp2 = Replace(temp2, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)
                ec.PrepareExpression(temp2)
                arr.Add(ec.Calculate)
                ec.clearTemp()
            End If
        End While
        ' These locals a and b hide the class field b for the rest of max.
        Dim big As Boolean, a As Double, b As Double
        For index1 = 0 To arr.Count - 1
            ' If an item cannot be converted to Double, the function returns "serror" instead of
            ' throwing.
            Try
                a = arr(index1)
                For index2 = 0 To arr.Count - 1
                    big = True
                    b = arr(index2)
                    If a < b Then
                        big = False
                        Exit For
                    End If
                Next
                If big = True Then Return (a)
            Catch ex As Exception
                Return ("serror")
            End Try
        Next
        Return ("serror")
    End Function
    ''' <summary>
    ''' Splits and evaluates the arguments in the same way as max, then divides their sum by their
    ''' count. For "2,4,9" that is 15 / 3 = 5. With no comma arr is empty, and 0 / 0 gives NaN.
    ''' </summary>
    Private Function Average(ByVal txt As String) As String
        'Average(3,4, ... )
        Dim arr As New ArrayList
        Dim ec As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Dim index1 As Integer = 1
        Dim index2 As Integer = InStr(1, txt, ",")
        Dim avg, value As Double
        Dim temp2 As String
        While index2 <> 0
            If index1 = 1 Then
                temp2 = txt.Substring(index1 - 1, index2 - index1)
            Else
                temp2 = txt.Substring(index1, index2 - index1 - 1)
            End If
            temp2 = Replace(temp2, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)
            ec.PrepareExpression(temp2)
            arr.Add(ec.Calculate)
            ec.clearTemp()
            index1 = index2
            index2 = InStr(index2 + 1, txt, ",")
            If index2 = 0 Then
                temp2 = txt.Substring(index1, Len(txt) - index1)
                temp2 = Replace(temp2, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)
                ec.PrepareExpression(temp2)
                arr.Add(ec.Calculate)
                ec.clearTemp()
            End If
        End While
        For index1 = 0 To arr.Count - 1
            Try
                value = arr(index1)
                avg += value
            Catch ex As Exception
                Return ("serror")
            End Try
        Next
        Return avg / arr.Count
    End Function
    ''' <summary>
    ''' The arguments stay as text because they are an expression in x and its bounds, which are
    ''' spliced into an AppIntegral call. At least four comma-separated pieces are needed, or the
    ''' arr1(3) lookup throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Function EnclosedArea(ByVal func As String) As String
        '=EnclosedArea(m,n,A1,A2)
        Dim ec1 As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Dim expr As String
        Dim index1 As Integer = 1
        Dim index2 As Integer = InStr(1, func, ",")
        Dim temp2 As String
        Dim arr1 As New ArrayList
        While index2 <> 0
            If index1 = 1 Then
                temp2 = func.Substring(index1 - 1, index2 - index1)
            Else
                temp2 = func.Substring(index1, index2 - index1 - 1)
            End If
            temp2 = Replace(temp2, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)
            arr1.Add(temp2)
            index1 = index2
            index2 = InStr(index2 + 1, func, ",")
            If index2 = 0 Then
                temp2 = func.Substring(index1, Len(func) - index1)
                temp2 = Replace(temp2, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)
                arr1.Add(temp2)
            End If
        End While
        ' For x^2,x,0,1 this builds abs(AppIntegral(0,1,x,abs((x^2)-(x)))). The inner abs keeps
        ' the parts where the curves cross from offsetting each other.
        expr = "abs(AppIntegral(" & arr1(2) & "," & arr1(3) & ",x,abs((" & arr1(0) & ")-(" & arr1(1) & "))))"
        ec1.PrepareExpression(expr)
        Return ec1.Calculate
    End Function
    ''' <summary>
    ''' Integer.Parse uses the current culture, so "2.5" and out-of-range text such as "3000000000"
    ''' both return False.
    ''' </summary>
    Private Function isInteger(ByVal num As String) As Boolean
        Try
            Dim i As Integer = Integer.Parse(num)
        Catch e As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' True for any single lowercase or uppercase Latin letter. Every other input, including longer
    ''' strings, reaches the end and returns the default False. Because the parameter is ByRef, the
    ''' caller's variable is lowercased as well.
    ''' </summary>
    Private Function AllowedLetterForVariable(ByRef Letter As String) As Boolean
        Letter = LCase(Letter)
        If Letter = "q" Or Letter = "w" Or Letter = "e" Or Letter = "r" Or Letter = "t" Or _
            Letter = "y" Or Letter = "u" Or Letter = "i" Or Letter = "o" Or Letter = "p" Or _
            Letter = "a" Or Letter = "s" Or Letter = "d" Or Letter = "f" Or Letter = "g" Or _
            Letter = "h" Or Letter = "j" Or Letter = "k" Or Letter = "l" Or Letter = "z" Or _
            Letter = "x" Or Letter = "c" Or Letter = "v" Or Letter = "b" Or Letter = "n" Or Letter = "m" Then Return True
    End Function
    ''' <summary>
    ''' Every Latin letter in the expression is replaced by rplace. For "2x+y" and "(3)" the result
    ''' is "2(3)+(3)". The output is always lowercase.
    ''' </summary>
    Private Function ReplaceAllowedLetterForVariable(ByVal expression As String, ByVal rplace As String) As String
        ' The letters are read from the text as it came in, since each Replace may lengthen it.
        Dim i As Integer = 1, l As String, letters As String = LCase(expression)
        expression = LCase(expression)
        For i = 1 To Len(letters)
            l = Mid(letters, i, 1)
            If AllowedLetterForVariable(l) Then
                expression = Replace(expression, l, rplace)
            End If
        Next
        Return expression
    End Function
    Function getNumberOfOperators() As Integer
        Return ns
    End Function
    Sub SetSketching(ByRef sketch As Boolean)
        sketching = sketch
    End Sub
    Function getSketching() As Boolean
        Return sketching
    End Function
    ''' <summary>
    ''' nm is indexed directly, so an index outside the array throws.
    ''' </summary>
    Sub changeNm(ByRef Index As Integer, ByRef value As Double)
        nm(Index) = value
    End Sub
    Function getNm(ByRef Index As Integer) As String
        Return nm(Index)
    End Function
    Function GetUnorderedOperators(ByRef Index As Integer, ByRef Index2 As Integer) As String
        Return UnorderedOperators(Index, Index2)
    End Function
    Function GetOperators(ByRef Index As Integer, ByRef Index2 As Integer) As String
        Return Operators(Index, Index2)
    End Function
    ''' <summary>
    ''' Keeps the arguments as text and passes the first two to mem.add_mem, then returns 1. For
    ''' "3,4" that is add_mem("3","4"). Without a comma arr is empty, and arr(0) throws.
    ''' </summary>
    Private Function addmem(ByVal txt As String)
        'add_mem(3,4)
        Dim arr As New ArrayList
        Dim index1 As Integer = 1
        Dim index2 As Integer = InStr(1, txt, ",")
        Dim temp2 As String
        While index2 <> 0
            If index1 = 1 Then
                temp2 = txt.Substring(index1 - 1, index2 - index1)
            Else
                temp2 = txt.Substring(index1, index2 - index1 - 1)
            End If
            temp2 = Replace(temp2, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)
            arr.Add(temp2)
            index1 = index2
            index2 = InStr(index2 + 1, txt, ",")
            If index2 = 0 Then
                temp2 = txt.Substring(index1, Len(txt) - index1)
                temp2 = Replace(temp2, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)
                arr.Add(temp2)
            End If
        End While
        mem.add_mem(arr(0), arr(1))
        Return (1)
    End Function
    ''' <summary>
    ''' Array.Clone gives separate arrays, so later element writes to Operators or nm don't change
    ''' the snapshot.
    ''' </summary>
    Sub CopyData()
        CopyOperators = Operators.Clone
        nm2 = nm.Clone
    End Sub
    ''' <summary>
    ''' Cloning the snapshot again keeps it unchanged, so RestoreData can run many times after one
    ''' CopyData. It also clears the asymptote flag and the plot expression.
    ''' </summary>
    Sub RestoreData()
        Operators = CopyOperators.Clone
        nm = nm2.Clone
        assymptote = False
        plotExpression = ""
    End Sub
    Function AssymptoteFlag() As Boolean
        Return assymptote
    End Function
    Sub setPwidth(ByVal pw As Integer)
        pWidth = pw
    End Sub
    ''' <summary>
    ''' The horizontal cell size is stored in cx.
    ''' </summary>
    Sub setPcellsize(ByVal cellsizex As Double)
        cx = cellsizex
    End Sub
#End Region
#Region "Operators"
#End Region
#Region "UnororderedOperators"
#End Region
End Class
