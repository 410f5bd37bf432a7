' Symbolic helpers of the engine work on expression text. PrimeFactors splits an integer into
' primes, DoSums cuts an expression at its lowest-level + and - signs, factor pulls out a factor
' common to every summand, simplify and CLT expand and collect like terms, RemoveUnnecParentases
' strips an outer pair of characters, and min picks the smallest of comma-separated values. DoSums
' is the shared first step: factor and CLT both start from its rows of summand text and preceding
' sign. factor also uses doProducts and PrimeFactors, then calls itself on the quotient. Operator
' tables and numeric results come from separate CalcEngine instances built with this engine's
' degrees, mem, float and decimalSeparator settings.
Option Strict On

Partial Public Class CalcEngine

    ''' <summary>
    ''' Divides out 2, 3 and 5 as often as each goes, then searches divisors from 7 upward one at a
    ''' time, so the primes come out in ascending order joined by "*": 360 gives "2*2*2*3*3*5".
    ''' Integer.Parse throws on text that is no integer or lies outside the Integer range.
    ''' </summary>
    Public Function PrimeFactors(ByVal number As String) As String
        Dim Prime_Num As Integer = Integer.Parse(number)
        Dim Factors As String = ""
        Dim start As Integer
        Dim x As Integer
        Dim done As Boolean
        ' 0 would divide by 2 forever; like 1, it stands for itself.
        If Prime_Num = 0 Then Return "0"
        Do While Not done
            ' The quotient is compared with its truncation, so the branch is taken just when the
            ' division leaves no remainder. Continue Do retries 2 first, so each small prime is
            ' removed as often as it divides.
            If Prime_Num / 2 = Fix(Prime_Num / 2) Then
                Prime_Num = CInt(Prime_Num / 2)
                Factors = Factors + "2*"
                Continue Do
            ElseIf Prime_Num / 3 = Fix(Prime_Num / 3) Then
                Prime_Num = CInt(Prime_Num / 3)
                Factors = Factors + "3*"
                Continue Do
            ElseIf Prime_Num / 5 = Fix(Prime_Num / 5) Then
                Prime_Num = CInt(Prime_Num / 5)
                Factors = Factors + "5*"
                Continue Do
            End If

            ' start keeps the value at the beginning of the pass. The For limit, start/2 rounded
            ' by CInt, is fixed once when the loop begins.
            start = Prime_Num
            For x = 7 To CInt(Prime_Num / 2)
                If (Prime_Num / x) = Fix(Prime_Num / x) Then
                    Prime_Num = CInt(Prime_Num / x)
                    Factors = Factors + CStr(x) + "*"
                    ' Pushing x past the limit ends the pass at the first divisor, so the reduced
                    ' value is searched again from 7. For 49 the pass runs 7 to 24, finds 7, sets
                    ' x to 26 and exits. The next pass, for 7, has the empty range 7 to 4, so 7 is
                    ' kept as prime and the result is "7*7".
                    x = CInt(start / 2 + 1)
                End If
            Next
            ' No divisor was found in this pass, so the remaining value is prime and ends the
            ' string. A value fully reduced by 2, 3 and 5 leaves 1 here, which is no factor: the
            ' trailing "*" goes instead, so 8 gives "2*2*2". Only 1 itself gives "1".
            If start = Prime_Num Then
                If Prime_Num > 1 Or Factors = "" Then Factors += Prime_Num.ToString() Else Factors = Left(Factors, Len(Factors) - 1)
                done = True
            End If

        Loop
        Return Factors
    End Function
    ''' <summary>
    ''' Returns two strings. Element 0 holds the factors common to every summand, joined by "*";
    ''' element 1 holds the sum left after dividing them out. Each summand is rewritten with
    ''' integers as primes, and the factors of the first summand are tried in turn as divisors of
    ''' all the others. After the first candidate that divides them all, the quotient sum goes to
    ''' factor again for further common factors.
    ''' </summary>
    Public Function factor(ByVal expression As String) As String()
        Dim i As Integer
        Dim Nexpression(,) As String
        ' Each DoSums row holds a summand in column 0 and the sign written before it in column 1.
        ' That sign is empty for a first summand without a leading minus.
        Nexpression = DoSums(expression)
        ' Per summand row, Factors gets the quotient by the current candidate in column 0 and the
        ' summand's sign in column 1.
        Dim Factors(1000, 2) As String
        Dim f As Integer
        Dim ff As Integer
        Dim fraction As String
        Dim OutputString As String
        fraction = ""
        Dim term As New FractionTerm
        Dim term2 As New FractionTerm
        Dim increment As Integer = 0
        Dim ReturnString(1) As String
        Dim prod(,) As String
        Dim iz As Integer
        ' Unset rows hold Nothing, which VB string comparison treats as equal to "". The loop
        ' therefore ends at the first row past the last summand, and increment ends as the summand
        ' count.
        Do While Nexpression(increment, 0) <> ""
            prod = doProducts(Nexpression(increment, 0))
            ' The summand is rebuilt in place from its factors, so the old text is cleared first.
            Nexpression(increment, 0) = ""
            Dim iw As Integer = 0
            While prod(iw, 0) <> ""
                ' Integer factors are expanded into primes so that each prime can be tested on its
                ' own as a common factor; for example, 12 becomes "2*2*3". Each prime takes the
                ' factor's exponent, so 12^2 becomes "2^2*2^2*3^2".
                If isInteger(prod(iw, 0)) Then
                    prod(iw, 0) = Replace(PrimeFactors(prod(iw, 0)), "*", "^" + prod(iw, 1) + "*")
                End If
                ' Each factor is written with its exponent. It is followed by the column-2 entry
                ' of the next doProducts row, which the code uses as the operator joining this
                ' factor to the next.
                Nexpression(increment, 0) = Nexpression(increment, 0) + prod(iw, 0) + "^" + prod(iw, 1) + prod(iw + 1, 2)
                ' Exponents of 1 are dropped unless a digit, dot or comma follows, so "x^1"
                ' becomes "x" while "x^12" keeps its exponent.
                Nexpression(increment, 0) = Regex.Replace(Nexpression(increment, 0), "\^1(?![0-9.,])", "")
                iw = iw + 1
            End While
            increment = increment + 1
        Loop

        ' The candidates are the rows doProducts gives for the rewritten first summand.
        prod = doProducts(Nexpression(0, 0))
        ' ff starts at 0 and ends as the number of candidate rows.
        While prod(ff, 0) <> ""
            ff = ff + 1
        End While

        For iz = 0 To ff - 1
            fraction = prod(iz, 0)
            ' The first summand's quotient is not tested for cancellation, since the candidate was
            ' taken from its own factors.
            term2.setTerm(Nexpression(0, 0) + "/" + prod(iz, 0))
            Factors(0, 0) = Cancel(term2).FractionToString
            Factors(0, 1) = Nexpression(0, 1)
            For f = 1 To increment - 1
                term.setTerm(Nexpression(f, 0) + "/" + prod(iz, 0))
                Factors(f, 0) = Cancel(term).FractionToString
                Factors(f, 1) = Nexpression(f, 1)
                ' A term that the candidate does not divide stays as it was and ends the search
                ' for this candidate, leaving f below increment.
                If Factors(f, 0) = term.FractionToString Then Exit For
                If f = increment - 1 Then
                    ' Every term was divided. The sentinel ends the inner loop. After Next, f is
                    ' beyond increment + 10, and that is how the code below tells this exit from a
                    ' normal finish. Setting iz the same way ends the outer loop with fraction still
                    ' holding the candidate.
                    f = increment + 100
                End If
            Next
            ' With three summands, a full success sets f to 103, which Next raises to 104, well
            ' past 13. A normal finish leaves f at 3, and an early exit leaves it below 3.
            If f > increment + 10 Then
                iz = ff + 10
            End If
        Next

        OutputString = ""
        Dim result(1) As String
        ' After a success, the quotients are joined back with their signs and factor runs on that
        ' sum. Its element 0 appends further common factors after the candidate, and its element
        ' 1, when not empty, becomes the remainder.
        If f > increment + 10 Then
            For i = 0 To increment - 1

                OutputString += Factors(i, 1) + Factors(i, 0)
            Next
            ReturnString = factor(OutputString)
            If ReturnString(0) <> "" Then
                fraction = fraction + "*" + ReturnString(0)
            End If
            result(0) = fraction
            If ReturnString(1) <> "" Then
                OutputString = ReturnString(1)
            End If
        Else
            ' f below increment means the last candidate failed on some summand, so the input
            ' comes back unchanged in element 1 and element 0 is never assigned. With a single
            ' summand the inner loop never runs and f stays equal to increment, so element 1 is
            ' empty.
            If f < increment Then
                OutputString = expression
            End If

        End If

        result(1) = OutputString
        Return result

    End Function
    ''' <summary>
    ''' Multiplies out each summand with ROP, a summand after "-" as a product with -1, and collects
    ''' like terms of the whole with CLT; for example, "x*(x+1)+x" gives "x^2+2*x".
    ''' </summary>
    Public Function simplify(ByVal expression As String) As String
        Dim summands(,) As String = DoSums(expression)
        Dim expanded As String = ""
        Dim i As Integer
        Do While summands(i, 0) <> ""
            ' A "-" sign becomes a -1 factor, so ROP multiplies it in and every summand can be
            ' joined with "+".
            If summands(i, 1) = "-" Then summands(i, 0) = "-1*" + summands(i, 0)
            expanded = expanded + "+" + ROP(summands(i, 0))
            i = i + 1
        Loop
        ' An expansion beginning with a minus would give "+-", which is collapsed to "-". The "+"
        ' before the first summand is stripped by CLT.
        Return CLT(Replace(expanded, "+-", "-"))
    End Function
    ''' <summary>
    ''' Reads a separate engine's operator table and finds the lowest column-1 value among operators
    ''' whose column 2 is not empty, seeded with operator 0's value whatever its column 2. When that
    ''' value is 1 or more, the first and last characters are cut off. Only one pair goes per call,
    ''' and the characters themselves are not looked at.
    ''' </summary>
    Private Function RemoveUnnecParentases(ByVal expr As String) As String
        ' Remove parentases like ((2*3)+5)
        Dim engineClone As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        engineClone.PrepareExpression(expr)
        Dim lowestop As Double = CDbl(engineClone.GetOperators(0, 1))

        For i As Integer = 0 To engineClone.getNumberOfOperators() - 1
            If (engineClone.GetOperators(i, 2) <> "") And CDbl(engineClone.GetOperators(i, 1)) < lowestop Then
                lowestop = CDbl(engineClone.GetOperators(i, 1))
            End If
        Next


        If lowestop >= 1 Then
            expr = Mid(expr, 2, Len(expr) - 2)
        End If
        Return expr
    End Function
    ''' <summary>
    ''' Returns rows of (part, sign before it), split at the + and - signs whose operator level
    ''' equals the lowest level found. For "a+b-c" with both signs at that level, the rows are ("a",
    ''' ""), ("b", "+") and ("c", "-"). When the lowest level is 1 or more, the whole expression
    ''' comes back as one row.
    ''' </summary>
    Private Shared Function DoSums(ByVal expression As String) As String(,)
        ' Used by factor() to split a term into individual terms, forming sums between terms
        Dim done As Boolean
        Dim nextplus As Integer
        Dim nextminus As Integer
        Dim tempexpr As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Dim lowestop As Double
        Dim j As Integer
        Dim count As Integer
        Dim exprstrt As Integer
        Const ArraySize As Integer = 100
        Dim expressionparts(1000, 1) As String
        Dim FromSharedPArts(,) As String
        FromSharedPArts = New String(ArraySize, 2) {}
        Dim i As Integer
        Dim resultIndex As Integer
        Dim startLength As Integer
        Dim q As Integer
        ' A leading "+" is dropped. A leading "-" is dropped too, but is recorded as the sign of
        ' row 0.
        If InStr(1, expression, "+", CompareMethod.Binary) = 1 Then
            expression = Mid(expression, 2)
        End If
        If InStr(1, expression, "-", CompareMethod.Binary) = 1 Then
            expression = Mid(expression, 2)
            expressionparts(0, 1) = "-"
        End If
        exprstrt = 1
        startLength = 1
        nextplus = 1
        tempexpr.PrepareExpression(expression)
        lowestop = CDbl(tempexpr.GetOperators(0, 1))
        ' This is the same lowest-level search as in RemoveUnnecParentases, seeded with operator
        ' 0.
        For q = 0 To tempexpr.getNumberOfOperators() - 1
            If (tempexpr.GetOperators(q, 2) <> "") And CDbl(tempexpr.GetOperators(q, 1)) < lowestop Then
                lowestop = CDbl(tempexpr.GetOperators(q, 1))
            End If
        Next
        If lowestop >= 1 Then
            expressionparts(0, 0) = expression
            expressionparts(0, 1) = ""
            Return expressionparts
        End If
        j = 0
        For i = 0 To tempexpr.getNumberOfOperators() - 1
            ' Operators coded c003c or c004c are copied into FromSharedPArts in the order
            ' GetUnorderedOperators lists them, up to 101 rows. The scan below compares the
            ' count-th sign it meets in the text with row count.
            If tempexpr.GetUnorderedOperators(i, 0) = "c003c" Or tempexpr.GetUnorderedOperators(i, 0) = "c004c" Then
                FromSharedPArts(j, 0) = tempexpr.GetUnorderedOperators(i, 0)
                FromSharedPArts(j, 1) = tempexpr.GetUnorderedOperators(i, 1)
                FromSharedPArts(j, 2) = tempexpr.GetUnorderedOperators(i, 2)
                j = j + 1
            End If
        Next
        count = 0

        ' Each pass finds the next + and the next - from exprstrt, and only the nearer one counts,
        ' so at most one of the two cuts fires. A cut ends the current part at the sign and
        ' records that sign on the next row. A sign whose level differs from lowestop is passed
        ' over and stays inside the part.
        Do While Not done
            nextplus = InStr(exprstrt, expression, "+", CompareMethod.Binary)
            nextminus = InStr(exprstrt, expression, "-", CompareMethod.Binary)
            If nextplus > 0 And (nextplus < nextminus Or nextminus = 0) And CDbl(FromSharedPArts(count, 1)) = lowestop Then
                expressionparts(resultIndex, 0) = Mid(expression, startLength, nextplus - startLength)
                startLength = nextplus + 1
                expressionparts(resultIndex + 1, 1) = "+"
                resultIndex = resultIndex + 1
            End If
            If nextminus > 0 And (nextminus < nextplus Or nextplus = 0) And CDbl(FromSharedPArts(count, 1)) = lowestop Then
                expressionparts(resultIndex, 0) = Mid(expression, startLength, nextminus - startLength)
                startLength = nextminus + 1
                expressionparts(resultIndex + 1, 1) = "-"
                resultIndex = resultIndex + 1
            End If
            ' With no sign left, the text from startLength to the end becomes the last part and
            ' the scan ends.
            If nextplus = 0 And nextminus = 0 Then
                expressionparts(resultIndex, 0) = Right(expression, Len(expression) - startLength + 1)
                resultIndex += 1
                done = True
            End If
            ' exprstrt moves past the nearer sign whether or not it was cut, while startLength
            ' moves only on a cut.
            If nextplus > 0 And (nextplus < nextminus Or nextminus = 0) Then
                exprstrt = nextplus + 1
            End If

            If nextminus > 0 And (nextminus < nextplus Or nextplus = 0) Then
                exprstrt = nextminus + 1
            End If
            count = count + 1
        Loop
        Return expressionparts


    End Function
    ''' <summary>
    ''' Collects like terms. Each DoSums summand is split into a numeric coefficient and a variable
    ''' part, and summands with equal variable part and joiner have their coefficients added. For
    ''' "2*x+3*x" both rows get variable part "x" and coefficients 2 and 3, which are evaluated as
    ''' "2+3" to give "5*x". Because expression is ByRef, a caller's variable loses its leading "+".
    ''' </summary>
    Private Function CLT(ByRef expression As String) As String
        Dim l As Integer
        Dim count As Integer
        Dim nexchar As String
        Dim Cmp(1000, 1) As String
        Dim Terms(1000, 4) As String
        Dim NumberOfTerms As Integer = 0
        Dim DistributedTimesPositions(100) As Integer
        Dim term2 As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Dim found2 As Boolean 'sharedVariableIsPresent
        Dim NumberOfDistributedTimesSigns As Integer
        Dim count2 As Integer
        Dim d As Integer
        Dim count3 As Integer
        Dim start As Integer
        Dim interim As String
        Dim factoredExpression As String = ""
        Dim part As String
        Dim position As Integer
        Dim t2 As String
        If InStr(1, expression, "+", CompareMethod.Binary) = 1 Then
            expression = Mid(expression, 2)
        End If

        Cmp = DoSums(expression)
        ' The Terms columns are: 0 the summand, 1 its coefficient text, 2 its variable part, 3 its
        ' sign ("+" for an unsigned first summand), and 4 the operator written between coefficient
        ' and variable part.
        While Cmp(NumberOfTerms, 0) <> ""
            Terms(NumberOfTerms, 0) = Cmp(NumberOfTerms, 0)
            Terms(NumberOfTerms, 3) = Cmp(NumberOfTerms, 1)
            If Terms(NumberOfTerms, 3) = "" Then Terms(NumberOfTerms, 3) = "+"
            NumberOfTerms += 1
        End While
        For count = 0 To NumberOfTerms - 1
            ' reduce the current term
            Terms(count, 1) = Terms(count, 0)
            found2 = False
            For count2 = 1 To Len(Terms(count, 0))
                nexchar = Mid(Terms(count, 0), count2, 1)

                ' l is the bracket depth, and DistributedTimesPositions(l) is the position of the
                ' opening bracket at that depth. NumberOfDistributedTimesSigns holds the depth at
                ' which a variable was last seen inside brackets.
                If nexchar = "(" Then
                    'Add a ( to # List
                    l = l + 1
                    DistributedTimesPositions(l) = count2
                ElseIf nexchar = ")" Then
                    ' A bracket closing at the depth where a variable was seen is treated as a
                    ' factor. The loop first steps outward past groups that are directly bordered
                    ' by + or -, because those are sums rather than factors of the term. Only the
                    ' group that closes here is checked after its bracket.
                    If l = NumberOfDistributedTimesSigns Then
                        Do
                            If NumberOfDistributedTimesSigns = l AndAlso (Mid(Terms(count, 0), (count2 + 1), 1) = "+" Or Mid(Terms(count, 0), (count2 + 1), 1) = "-") Then
                                NumberOfDistributedTimesSigns = NumberOfDistributedTimesSigns - 1
                            ElseIf DistributedTimesPositions(NumberOfDistributedTimesSigns) > 1 AndAlso (Mid(Terms(count, 0), (DistributedTimesPositions(NumberOfDistributedTimesSigns) - 1), 1) = "+" Or Mid(Terms(count, 0), (DistributedTimesPositions(NumberOfDistributedTimesSigns) - 1), 1) = "-") Then
                                NumberOfDistributedTimesSigns = NumberOfDistributedTimesSigns - 1
                            Else
                                Exit Do
                            End If
                        Loop
                    End If
                    ' A group stepped out of is taken whole at its own closing bracket, further on.
                    If l = NumberOfDistributedTimesSigns Then

                        ' The group from its opening bracket to this closing one is appended to
                        ' the variable part. t2 keeps the same text so it can be cut out of the
                        ' coefficient.
                        Terms(count, 2) = Terms(count, 2) + Mid(Terms(count, 0), DistributedTimesPositions(NumberOfDistributedTimesSigns), (count2 - DistributedTimesPositions(NumberOfDistributedTimesSigns) + 1))
                        t2 = Mid(Terms(count, 0), DistributedTimesPositions(NumberOfDistributedTimesSigns), (count2 - DistributedTimesPositions(NumberOfDistributedTimesSigns) + 1))
                        ' An exponent is copied up to the next *, /, + or - that lies outside any
                        ' bracket within it. d counts those brackets, so "^(2*n)" is kept whole.
                        If Mid(Terms(count, 0), (count2 + 1), 1) = "^" Then
                            'exponent
                            Terms(count, 2) = Terms(count, 2) + "^"
                            t2 = t2 + "^"
                            count2 = count2 + 2
                            interim = Mid(Terms(count, 0), count2, 1)
                            d = 0
                            Do Until (interim = "*" Or interim = "/" Or interim = "+" Or interim = "-" Or interim = "") And d = 0
                                Terms(count, 2) = Terms(count, 2) + interim
                                t2 = t2 + interim
                                count2 = count2 + 1
                                If interim = "(" Then
                                    d = d + 1
                                End If
                                If interim = ")" Then
                                    d = d - 1
                                End If
                                interim = Mid(Terms(count, 0), count2, 1)
                            Loop
                        End If
                        ' The first occurrence of t2 in the coefficient text becomes the
                        ' placeholder "l", leaving only numbers, operators and placeholders there.
                        Terms(count, 1) = Replace(Terms(count, 1), t2, "l", 1, 1, CompareMethod.Binary)
                        ' A following * or / is kept on the variable part as the joiner to the
                        ' next factor.
                        If count2 + 2 <= Len(Terms(count, 0)) Then
                            nexchar = Mid(Terms(count, 0), count2 + 1, 1)
                            If nexchar = "*" Or nexchar = "/" Then
                                Terms(count, 2) = Terms(count, 2) + nexchar
                            End If
                        End If

                    End If ' Ends group with a distributed times sign
                    l = l - 1


                ElseIf AllowedLetterForVariable(nexchar) Then
                    ' start marks where a run of variable letters begins. Any other character
                    ' clears found2, so the next letter starts a new run.
                    If Not found2 Then
                        start = count2
                        found2 = True
                    End If
                    If Not AllowedLetterForVariable(Mid(Terms(count, 0), count2 + 1, 1)) Then
                        'This is the end of the variable

                        If l > 0 Then
                            ' Inside brackets the variable only records its depth. The bracketed
                            ' group is then taken whole when that depth closes.
                            NumberOfDistributedTimesSigns = l
                        End If
                        ' Outside brackets, the variable name and any exponent go to the variable
                        ' part, and the name is replaced by "l" in the coefficient, as is done for
                        ' groups.
                        If l = 0 Then
                            'shared variable not in brackets

                            If Terms(count, 2) = "" Then
                                Terms(count, 2) = Mid(Terms(count, 0), start, count2 - start + 1)
                                t2 = Mid(Terms(count, 0), start, count2 - start + 1)
                            Else
                                Terms(count, 2) = Terms(count, 2) + Mid(Terms(count, 0), start, count2 - start + 1)
                                t2 = Mid(Terms(count, 0), start, count2 - start + 1)
                            End If
                            If Mid(Terms(count, 0), count2 + 1, 1) = "^" Then 'exponent
                                Terms(count, 2) = Terms(count, 2) + "^"
                                t2 = t2 + "^"
                                count2 = count2 + 2
                                interim = Mid(Terms(count, 0), count2, 1)
                                d = 0
                                Do Until (interim = "*" Or interim = "/" Or interim = "+" Or interim = "-" Or interim = "") And d = 0
                                    Terms(count, 2) = Terms(count, 2) + interim
                                    t2 = t2 + interim
                                    count2 = count2 + 1
                                    If interim = "(" Then
                                        d = d + 1
                                    End If
                                    If interim = ")" Then
                                        d = d - 1
                                    End If
                                    interim = Mid(Terms(count, 0), count2, 1)
                                    If (interim = "*" Or interim = "/" Or interim = "+" Or interim = "-" Or interim = "") And d = 0 Then
                                        ' Stepping back leaves count2 on the last exponent
                                        ' character. The joiner check below and the For loop's
                                        ' next step then both see the terminating operator.
                                        count2 = count2 - 1
                                    End If
                                Loop
                            End If
                            Terms(count, 1) = Replace(Terms(count, 1), t2, "l", 1, 1, CompareMethod.Binary)
                            If count2 + 1 <= Len(Terms(count, 0)) Then
                                nexchar = Mid(Terms(count, 0), count2 + 1, 1)
                                If nexchar = "*" Or nexchar = "/" Then
                                    Terms(count, 2) = Terms(count, 2) + nexchar
                                End If

                            End If

                        End If 'distributed
                    End If 'end of the variable
                Else
                    If Not AllowedLetterForVariable(nexchar) Then
                        found2 = False
                    End If

                End If 'allowed letter type if
            Next
            If Right(Terms(count, 2), 1) = "*" Then
                Terms(count, 2) = Mid(Terms(count, 2), 1, Len(Terms(count, 2)) - 1)
            End If
            ' Adjacent placeholders merge, so two variable factors leave one "l". part, the
            ' coefficient without placeholders, then shows where the numbers stood relative to the
            ' variables.
            Terms(count, 1) = Replace(Terms(count, 1), "l/l", "l", 1, -1, CompareMethod.Binary)
            Terms(count, 1) = Replace(Terms(count, 1), "l*l", "l", 1, -1, CompareMethod.Binary)
            part = Replace(Terms(count, 1), "l", "", 1, -1, CompareMethod.Binary)
            ' For "2/x" part is "2/", so the joiner is "/" and the term is written back as "2/x".
            ' For "x*3" part is "*3", so the term becomes "3*x".
            If Left(part, 1) = "/" Or Left(part, 1) = "*" Then
                Terms(count, 4) = "*"
            ElseIf Right(part, 1) = "/" Then
                Terms(count, 4) = "/"
            Else
                Terms(count, 4) = "*"
            End If
            ' Remaining placeholders become 1 and the coefficient is evaluated, so "2*l" is
            ' computed as 2*1.
            Terms(count, 1) = Replace(Terms(count, 1), "l", "1", 1, -1, CompareMethod.Binary)
            term2.clearTemp()
            term2.PrepareExpression(Terms(count, 1))
            Terms(count, 1) = term2.Calculate
        Next
        ' Every pair of live rows with the same variable part and joiner is merged. The signed
        ' coefficients are added into the first row, and the second row is removed by shifting the
        ' rows below it up by one and clearing the last. Summands without variables share the
        ' empty variable part, so constants are added together too.
        For count = 0 To NumberOfTerms - 1
            For count2 = 0 To NumberOfTerms - 1
                If count <> count2 Then
                    If Terms(count, 2) = Terms(count2, 2) And Terms(count, 4) = Terms(count2, 4) And Terms(count, 0) <> "" And Terms(count2, 0) <> "" Then
                        part = Terms(count, 3) + Terms(count, 1) + Terms(count2, 3) + Terms(count2, 1)
                        If InStr(1, part, "+", CompareMethod.Binary) = 1 Then
                            part = Mid(part, 2)
                        End If
                        term2.clearTemp()
                        term2.PrepareExpression(part)
                        Terms(count, 1) = term2.Calculate
                        ' The merged coefficient's sign becomes the row's sign.
                        If Left(Terms(count, 1), 1) = "-" Then
                            Terms(count, 3) = "-"
                            Terms(count, 1) = Mid(Terms(count, 1), 2)
                        Else
                            Terms(count, 3) = "+"
                        End If
                        For count3 = count2 To NumberOfTerms - 1
                            Terms(count3, 0) = Terms(count3 + 1, 0)
                            Terms(count3, 1) = Terms(count3 + 1, 1)
                            Terms(count3, 2) = Terms(count3 + 1, 2)
                            Terms(count3, 3) = Terms(count3 + 1, 3)
                            Terms(count3, 4) = Terms(count3 + 1, 4)
                            Terms(count3 + 1, 0) = ""
                            Terms(count3 + 1, 1) = ""
                            Terms(count3 + 1, 2) = ""
                            Terms(count3 + 1, 3) = ""
                            Terms(count3 + 1, 4) = ""
                        Next
                    End If
                End If
            Next
        Next
        For count = 0 To NumberOfTerms - 1
            If Terms(count, 1) <> "" Then
                If Terms(count, 2) <> "" And Terms(count, 1) <> "0" Then
                    ' Each term is written after its own sign, because signs are stored with the
                    ' term they precede. Terms whose coefficient is "0" drop out with their sign.
                    factoredExpression = factoredExpression + Terms(count, 3) + Terms(count, 1) + Terms(count, 4) + Terms(count, 2)
                Else
                    If Terms(count, 1) <> "0" Then
                        factoredExpression = factoredExpression + Terms(count, 3) + Terms(count, 1)
                    End If
                End If
            End If
        Next
        If Left(factoredExpression, 1) = "+" Then factoredExpression = Mid(factoredExpression, 2)
        ' When every term cancels, nothing is left but 0.
        If factoredExpression = "" Then factoredExpression = "0"
        ' A coefficient of 1 is removed only at the very start, so "1*x+2" becomes "x+2" while a
        ' later "+1*y" keeps its 1.
        position = InStr(1, factoredExpression, "1*", CompareMethod.Binary)
        If position = 1 Then
            factoredExpression = Mid(factoredExpression, 3)
        End If
        Return factoredExpression
    End Function
    ''' <summary>
    ''' Evaluates each comma-separated piece with a separate engine and returns the smallest value
    ''' as text. It returns "serror" when a piece gives no number.
    ''' </summary>
    Private Function min(ByVal txt As String) As String
        Dim results As New System.Collections.ArrayList
        Dim strtpos As Integer
        Dim candidate As Double
        Dim commapos As Integer
        Dim value As String
        Dim done As Boolean
        Dim count As Integer
        Dim n2 As Integer
        Dim other As Double
        Dim engine As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        strtpos = 1
        ' Text without a comma leaves the loop unrun and the result list empty, which ends in
        ' "serror".
        commapos = InStr(1, txt, ",", CompareMethod.Binary)
        While commapos <> 0
            ' InStr positions are 1-based while Substring is 0-based. The first piece takes
            ' commapos - 1 characters from index 0, and a later piece starts at index strtpos,
            ' just after the previous comma. For "3,1,2" the pieces are "3", then Substring(2, 1)
            ' = "1", then Substring(4, 1) = "2" after the last comma, and the result is "1".
            If strtpos = 1 Then
                value = txt.Substring(strtpos - 1, (commapos - strtpos))
            Else
                value = txt.Substring(strtpos, commapos - strtpos - 1)
            End If
            value = Replace(value, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator, Compare:=CompareMethod.Binary)
            engine.PrepareExpression(value)
            results.Add(engine.Calculate())
            engine.clearTemp()
            strtpos = commapos
            commapos = InStr((commapos + 1), txt, ",", CompareMethod.Binary)
            ' When no comma follows, the text after the last comma is evaluated as the final
            ' piece.
            If commapos = 0 Then
                value = txt.Substring(strtpos, (Len(txt) - strtpos))
                value = Replace(value, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator, Compare:=CompareMethod.Binary)
                engine.PrepareExpression(value)
                results.Add(engine.Calculate())
                engine.clearTemp()
            End If
        End While
        ' A candidate is returned as soon as no value is smaller than it, so among equal minima
        ' the first is returned.
        For count = 0 To results.Count - 1
            Try
                candidate = CDbl(results.Item(count))
                For n2 = 0 To results.Count - 1
                    done = True
                    other = CDbl(results.Item(n2))
                    If candidate > other Then
                        done = False
                        Exit For
                    End If
                Next
                If done Then
                    min = CStr(candidate)
                    Exit Function
                End If
            Catch
                ' A result that is no number gives serror.
                min = "serror"
                Exit Function
            End Try

        Next
        ' This line is reached only when no value was collected.
        min = "serror"

    End Function

End Class
