' Splits an encoded expression into operand and operator tables, ranks the operators for
' evaluation, and adds decimal numbers held as strings. Each operator in the text is a
' five-character token: "c", three digits, "c". prepareStep2 fills nm with the operands and
' Operators with one row per token, holding the token, its parenthesis depth and its position,
' then passes the token count to prepareStep3. prepareStep3 shifts each depth by a per-token
' weight, keeps an unsorted copy in UnorderedOperators, sorts Operators heaviest first and stores
' the count in ns. c_plus uses none of these tables and adds two numbers digit by digit with a
' carry.
Option Strict Off
Option Explicit On
Partial Public Class CalcEngine

    Private Const pi As Double = Math.PI

    ''' <summary>
    ''' Walks TFU from left to right, taking the text before each "c" as an operand and the five
    ''' characters from that "c" as an operator token; k keeps the running parenthesis depth.
    ''' </summary>
    Private Sub prepareStep2(ByRef TFU As String)
        Dim i, ti, p, j, nextC As Integer

        Dim endd As Boolean
        p = 1
        j = 0
        Dim k As Integer

        k = 0
        Do Until endd = True
            ti = InStr(p, TFU, "c")
            If ti > 0 Then
                ' The operand is whatever lies between the end of the previous token and this one,
                ' brackets included.
                nm(j) = Mid(TFU, p, ti - p)

                i = InStr(1, nm(j), "(")
                If i > 0 Then
                    ' UBound of Split counts the occurrences, so "((2" raises the depth by 2. A
                    ' token's depth therefore counts every bracket opened or closed before it,
                    ' e.g. "(2c003c3)c004c4" gives c003c depth 1 and c004c depth 0.
                    k = k + UBound(Split(nm(j), "("))
                    nm(j) = Replace(nm(j), "(", "")
                End If

                i = InStr(1, nm(j), ")")
                If i > 0 Then
                    k = k - UBound(Split(nm(j), ")"))
                    nm(j) = Replace(nm(j), ")", "")
                End If

                nextC = InStr(ti + 1, TFU, "c")

                ' A token must span exactly five characters; otherwise the sub returns before
                ' prepareStep3, so Operators is not sorted and ns is not set.
                If (nextC - ti) <> 4 Then Exit Sub

                Operators(j, 0) = Mid(TFU, ti, (nextC - ti) + 1)
                Operators(j, 1) = k
                Operators(j, 2) = j
                j = j + 1
                p = nextC + 1
            Else
                If j >= 0 Then
                    ' nextC still holds the closing "c" of the last token, so this takes the rest
                    ' of the text as the final operand; with no tokens it is 0 and the whole text
                    ' is taken.
                    nm(j) = Right(TFU, Len(TFU) - (nextC))

                    i = InStr(1, nm(j), "(")
                    If i > 0 Then
                        k = k + UBound(Split(nm(j), "("))
                        nm(j) = Replace(nm(j), "(", "")
                    End If

                    i = InStr(1, nm(j), ")")
                    If i > 0 Then
                        k = k - UBound(Split(nm(j), ")"))
                        nm(j) = Replace(nm(j), ")", "")
                    End If

                    endd = True
                End If
            End If
        Loop


        ' Runs to j inclusive, since there is one more operand than there are tokens.
        For i = 0 To j
            If nm(i) = "pi" Then nm(i) = pi
            If nm(i) = "e" Then nm(i) = Math.E

            If nm(i) = "-pi" Then nm(i) = -pi
            If nm(i) = "-e" Then nm(i) = -Math.E

        Next i

        ' j now equals the number of operator tokens.
        prepareStep3(j, TFU)
    End Sub


    Private Sub prepareStep3(ByRef ns As Integer, ByRef TFU As String)

        Dim i As Integer
        ' Offsets below 1 order tokens within one depth without crossing depths: c007c at depth 0
        ' weighs 0.7, while c001c at depth 1 weighs 1.5 and so comes first. Tokens not listed keep
        ' their bare depth and rank last at that depth.
        For i = 0 To (ns - 1)

            If Operators(i, 0) = "c001c" Or Operators(i, 0) = "c002c" Then Operators(i, 1) = Operators(i, 1) + 0.5 'Wartosciowania nawiasow 
            If Operators(i, 0) = "c005c" Or Operators(i, 0) = "c006c" Or Operators(i, 0) = "c037c" Then Operators(i, 1) = Operators(i, 1) + 0.6 'SIN, COS, TG, ASIN, ACOS, ATG
            If Operators(i, 0) = "c009c" Then Operators(i, 1) = Operators(i, 1) + 0.55 'ABS
            If Operators(i, 0) = "c018c" Then Operators(i, 1) = Operators(i, 1) + 0.55 'NOTAT

            ' Adding 1100 ranks these tokens ahead of every other token at any depth below 1100.
            ' Subtracting 1100 ranks the comparisons c045c to c050c after every other token, so
            ' they compare worked-out values.
            If Operators(i, 0) = "c016c" Then Operators(i, 1) = Operators(i, 1) + 1100 'OR
            If Operators(i, 0) = "c017c" Then Operators(i, 1) = Operators(i, 1) + 1100 'XOR
            If Operators(i, 0) = "c019c" Then Operators(i, 1) = Operators(i, 1) + 1100 'AND
            If Operators(i, 0) = "c026c" Then Operators(i, 1) = Operators(i, 1) + 1100 'NOR
            If Operators(i, 0) = "c027c" Then Operators(i, 1) = Operators(i, 1) + 1100 'XNOR
            If Operators(i, 0) = "c034c" Then Operators(i, 1) = Operators(i, 1) + 1100 'NAND
            If Operators(i, 0) = "c035c" Then Operators(i, 1) = Operators(i, 1) + 1100 'COMP
            If Operators(i, 0) = "c036c" Then Operators(i, 1) = Operators(i, 1) + 1100 'SHR
            If Operators(i, 0) = "c038c" Then Operators(i, 1) = Operators(i, 1) + 1100 'SHL
            If Operators(i, 0) = "c039c" Then Operators(i, 1) = Operators(i, 1) + 1100 'ROR
            If Operators(i, 0) = "c040c" Then Operators(i, 1) = Operators(i, 1) + 1100 'ROL
            If Operators(i, 0) = "c041c" Then Operators(i, 1) = Operators(i, 1) + 1100 'CYR
            If Operators(i, 0) = "c042c" Then Operators(i, 1) = Operators(i, 1) + 1100 'CYL
            If Operators(i, 0) = "c043c" Then Operators(i, 1) = Operators(i, 1) + 1100 'TBR
            If Operators(i, 0) = "c044c" Then Operators(i, 1) = Operators(i, 1) + 1100 'TBL
            If Operators(i, 0) = "c045c" Then Operators(i, 1) = Operators(i, 1) - 1100 'BBR
            If Operators(i, 0) = "c046c" Then Operators(i, 1) = Operators(i, 1) - 1100 'BBL
            If Operators(i, 0) = "c047c" Then Operators(i, 1) = Operators(i, 1) - 1100 'GRR
            If Operators(i, 0) = "c048c" Then Operators(i, 1) = Operators(i, 1) - 1100 'GLL
            If Operators(i, 0) = "c049c" Then Operators(i, 1) = Operators(i, 1) - 1100 'IRR
            If Operators(i, 0) = "c050c" Then Operators(i, 1) = Operators(i, 1) - 1100 'ILL
            If Operators(i, 0) = "c051c" Then Operators(i, 1) = Operators(i, 1) + 1100 'COMPLEMENT


            If Operators(i, 0) = "c010c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'FLOP
            If Operators(i, 0) = "c011c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'CFLOOR
            If Operators(i, 0) = "c012c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'EXP
            If Operators(i, 0) = "c013c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'LN
            If Operators(i, 0) = "c014c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'LOGB
            If Operators(i, 0) = "c015c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'LOG10B
            If Operators(i, 0) = "c028c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'RAND
            If Operators(i, 0) = "c029c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'IFTHENELSE
            If Operators(i, 0) = "c030c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'LIE
            If Operators(i, 0) = "c031c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'OLD
            If Operators(i, 0) = "c032c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'PF
            If Operators(i, 0) = "c033c" Then Operators(i, 1) = Operators(i, 1) + 0.76 'WF

            If Operators(i, 0) = "c007c" Then Operators(i, 1) = Operators(i, 1) + 0.7 'Pierwiastkowanie, potegowanie
            If Operators(i, 0) = "c008c" Then Operators(i, 1) = Operators(i, 1) + 0.75 'Ujemnie
        Next i

        ' The copy keeps the rows in written order before the sort below reorders Operators.
        UnorderedOperators = Operators.Clone() 'Operators - nieposortowane
        Dim i2, j2 As Double
        Dim j, ti As Integer
        Dim k As String

        ' ns passes of neighbour swaps are enough to sort ns rows.
        For i = 0 To ns - 1
            For j = 0 To ns - 2
                i2 = Double.Parse(Operators(j, 1))
                j2 = Double.Parse(Operators(j + 1, 1))

                ' Swapping neighbouring rows whenever the later one weighs more leaves the heaviest
                ' rows first, and rows of equal weight in their written order; column 2 still
                ' records each token's original position.
                If i2 < j2 Then
                    For ti = 0 To 2
                        k = Operators(j, ti)
                        Operators(j, ti) = Operators(j + 1, ti)
                        Operators(j + 1, ti) = k
                    Next ti

                End If
            Next j
        Next i

        ' Stores the operator count for code that reads the sorted tables.
        Me.ns = ns

    End Sub


    ''' <summary>
    ''' Adds two decimal strings one digit at a time, working with commas as the decimal mark.
    ''' </summary>
    Private Function c_plus(ByRef number1 As String, ByRef number2 As String) As String
        Dim temp_answer As String
        Dim temp_sum As String

        Dim l2, mnp, i As Integer
        ' Each number is split into single-character cells, so neither may exceed 10001
        ' characters.
        Dim temp1(10000) As String
        Dim temp2(10000) As String

        Dim negative As Boolean

        Dim temp_double As Double

        temp_answer = ""

        ' Only number1's sign is tested: when negative, both minus signs are dropped, the
        ' magnitudes added and the result negated. Dots become commas.
        If Left(number1, 1) = "-" Then
            negative = True
            number1 = Replace(number1, "-", "")
            number2 = Replace(number2, "-", "")
        End If
        number1 = Replace(number1, ".", ",")
        number2 = Replace(number2, ".", ",")

        ' The extra leading zero gives a carry out of the top digit somewhere to land.
        number1 = "0" + number1
        number2 = "0" + number2

        mnp = 1
        ' Every number needs a comma for the alignment loop below.
        If InStr(mnp, number1, ",") = 0 Then number1 = number1 + ",0"
        If InStr(mnp, number2, ",") = 0 Then number2 = number2 + ",0"

        ' Left-pads the shorter integer part until the commas line up: "7" and "15" become "007,0"
        ' and "015,0".
        Do Until InStr(mnp, number1, ",") = InStr(mnp, number2, ",")
            If Len(Left(number1, InStr(mnp, number1, ","))) > Len(Left(number2, InStr(mnp, number2, ","))) Then
                number2 = "0" + number2
            Else : number1 = "0" + number1

            End If

        Loop

        ' l2 is the last cell index of the longer string.
        If Len(number1) >= Len(number2) Then
            l2 = (Len(number1) - 1)
        ElseIf Len(number1) < Len(number2) Then
            l2 = Len(number2) - 1
        End If

        If Left(number1, 1) = "-" Then
            number1 = Replace(number1, "-", "")
            number2 = Replace(number2, "-", "")
            negative = True
        End If

        ' Cells past a string's end hold "", which the loop below treats as zero.
        For i = 0 To Len(number1)
            temp1(i) = Mid(number1, i + 1, 1)
        Next
        For i = 0 To Len(number2)
            temp2(i) = Mid(number2, i + 1, 1)
        Next

        ' Steps from the rightmost cell leftwards, so each carry reaches its cell before that cell
        ' is summed.
        For mnp = 0 To l2
            ' A shorter fraction is padded with zeros on the right here.
            If temp2(l2 - mnp) = "" Then temp2(l2 - mnp) = "0"
            If temp1(l2 - mnp) = "" Then temp1(l2 - mnp) = "0"
            If temp1(l2 - mnp) = "," Then
            Else
                ' Subtracting the negated digit adds the two digits.
                temp_double = Double.Parse(temp1(l2 - mnp)) - Double.Parse(CStr(-CDbl(temp2(l2 - mnp))))

                temp_sum = temp_double.ToString()
                ' A two-character sum keeps its last digit and adds 1 to the cell on the left,
                ' stepping over the comma. That cell may become "10", which still sums correctly
                ' when its turn comes. For "007,0" plus "015,0", 7+5 gives 12, leaving 2 and
                ' turning the next cell into 1, so the result is "22".
                If Len(temp_sum) > 1 Then
                    temp1(l2 - mnp) = Right(temp_sum, 1)
                    If temp1(l2 - mnp - 1) = "," Then
                        temp_double = Double.Parse(temp1(l2 - mnp - 2)) + 1
                        temp1(l2 - mnp - 2) = temp_double.ToString()
                    Else
                        temp_double = Double.Parse(temp1(l2 - mnp - 1)) + 1
                        temp1(l2 - mnp - 1) = temp_double.ToString()
                    End If

                Else : temp1(l2 - mnp) = temp_sum

                End If


            End If
        Next mnp


        ' Rebuilds the result from the cells, dropping a first cell that is "0" when no carry
        ' reached it.
        For mnp = 0 To l2
            If mnp = 0 And temp1(mnp) = "0" Then temp1(mnp) = ""
            temp_answer = temp_answer + temp1(mnp)
            ' The line break marks the end, so the replace below drops ",0" only as the final
            ' fraction; e.g. "07,0" gives "7". The line break itself is dropped after that.
            If mnp = l2 Then temp_answer = temp_answer + vbCrLf
        Next

        If negative = True Then temp_answer = "-" + temp_answer

        temp_answer = Replace(temp_answer, ",0" + vbCrLf, "")
        temp_answer = Replace(temp_answer, vbCrLf, "")
        Return temp_answer
    End Function

End Class
