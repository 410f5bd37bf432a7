' Holds a fraction as a six-slot array and builds it either by parsing text or by taking
' ready-made tables of summands. setTerm splits the expression into numerator and denominator with
' getDevisions. It then breaks each side into signed summands with DoSums, and each summand into
' factors with doProducts. The two setters replace one side's table and rebuild that side's text
' from it. FractionToString prints the numerator and adds "/denominator" only when the denominator
' is meaningful.
Partial Public Class CalcEngine
    Public Class FractionTerm
        ''' <summary>
        ''' Slots by index: 0 original expression, 1 numerator text, 2 numerator table, 3 following
        ''' sign, 4 denominator text, 5 denominator table; each table row holds the summand, its
        ''' sign and its product breakdown.
        ''' </summary>
        Dim term(5) As Object

        ''' <summary>
        ''' Das Zählerprodukt der Fraktion wird nicht zerlegt !
        ''' </summary>
        Public Sub setTerm(ByVal expression As String)
            Dim denumeratorSums(,) As Object, denumaratorProducts(1000, 2) As Object
            Dim fractionParts(1, 1) As String
            Dim denumeratorTerm As String
            Dim numeratorSums(,) As Object, numeratorProducts(1000, 2) As Object
            Dim i As Integer
            Dim row As Integer

            For i = 0 To 5
                term(i) = String.Empty
            Next

            term(0) = expression
            fractionParts = CalcEngine.getDevisions(expression)

            term(1) = fractionParts(0, 0)
            ' A missing denominator defaults to "1", which FractionToString later leaves out.
            If fractionParts(1, 0) = "" Then fractionParts(1, 0) = "1"
            term(4) = fractionParts(1, 0)

            ' annehmen, dass Zähler keine Fraktion ist !!!

            denumeratorTerm = term(1)
            ' Only a leading "(" is checked, then Mid drops the first and last characters, so
            ' "(a+b)" becomes "a+b".
            If InStr(denumeratorTerm, "(") = 1 Then
                denumeratorTerm = Mid(denumeratorTerm, 2, Len(denumeratorTerm) - 2)
            End If

            numeratorSums = CalcEngine.DoSums(denumeratorTerm)

            ' row starts at 0, and rows are copied until the first empty summand.
            While numeratorSums(row, 0) <> ""
                numeratorProducts(row, 0) = numeratorSums(row, 0)
                numeratorProducts(row, 1) = numeratorSums(row, 1)
                numeratorProducts(row, 2) = CalcEngine.doProducts(numeratorSums(row, 0))
                row += 1
                If row > 999 Then Exit Sub
            End While

            ' Reset so the denominator loop fills its table from row 0.
            row = 0
            term(2) = numeratorProducts

            denumeratorTerm = term(4)
            If InStr(denumeratorTerm, "(") = 1 Then
                denumeratorTerm = Mid(denumeratorTerm, 2, Len(denumeratorTerm) - 2)
            End If

            denumeratorSums = CalcEngine.DoSums(denumeratorTerm)
            While denumeratorSums(row, 0) <> ""
                denumaratorProducts(row, 0) = denumeratorSums(row, 0)
                denumaratorProducts(row, 1) = denumeratorSums(row, 1)
                denumaratorProducts(row, 2) = CalcEngine.doProducts(denumeratorSums(row, 0))
                row += 1
                If row > 999 Then Exit Sub
            End While

            term(5) = denumaratorProducts
        End Sub

        Public Sub setFollowedSign(ByVal sign As String)
            term(3) = sign
        End Sub

        Public Sub setNumeratorSums(ByVal sum(,) As String)
            Dim i As Integer = 0

            term(1) = ""
            term(2) = sum
            ' Comparing a String with Nothing treats Nothing as empty, so reading stops at the
            ' first empty summand; the text is rebuilt as sign then summand, so rows ("a","+") and
            ' ("b","-") give "+a-b".
            While sum(i, 0) <> Nothing
                term(1) = term(1) & sum(i, 1) & sum(i, 0)
                i += 1
            End While
        End Sub

        Public Sub setDenumeratorSums(ByVal sum(,) As String)
            Dim i As Integer = 0

            term(4) = ""
            term(5) = sum
            While sum(i, 0) <> Nothing
                term(4) = term(4) & sum(i, 1) & sum(i, 0)
                i += 1
            End While
        End Sub

        Public Function FractionToString() As String
            Dim buf As String = term(1)
            ' A denominator of "" or "1" is omitted, so x over 1 prints as just "x".
            If term(4) = "" Or term(4) = "1" Then
                buf = buf
            Else
                buf = buf & "/" & term(4)
                buf = buf
            End If
            Return buf
        End Function

        Public Function getTerm() As String
            Return term(0)
        End Function

        Public Function getNumerator()
            Return term(1)
        End Function

        Public Function getDenumerator()
            Return term(4)
        End Function

        Public Function getNumeratorSums() As Object(,)
            Return term(2)
        End Function

        Public Function getDenumeratorSums() As Object(,)
            Return term(5)
        End Function
    End Class
End Class
