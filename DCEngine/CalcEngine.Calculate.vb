' Evaluates an expression already loaded into the shared arrays Operators and nm, and returns the
' result as text. Each Operators row holds an operator code in column 0 and, in column 2, the nm
' index of that operator's left operand. Rows are kept in evaluation order, and the loop always
' applies row 0. It writes the result into the left slot, then removes the right operand and the
' row, and renumbers the indices that follow. Arithmetic uses Doubles or the string routines
' c_plus, c_minus, multipl and devide. Named functions re-read their argument from
' OriginalExpression, call a helper, and return its text or evaluate the rewritten expression in a
' new engine prepared with PrepareExpression. While graphing, previousDivisor, previousAngle and
' assymptote carry state from one call to the next.
Partial Public Class CalcEngine

    ''' <summary>
    ''' Returns text in several forms: a number, "serror" for a non-numeric operand, "er" for a
    ''' runtime failure or NaN, 0 or 1 for a comparison, "NoAns" from solve, or a rewritten
    ''' expression for some named functions. The arrays are consumed during the run, so a second
    ''' call finds Operators empty and returns nm(0) as it stands.
    ''' </summary>
    Public Function Calculate() As String
        Dim tmp As String
        Dim oper As Double
        ' Trigonometric and hyperbolic inputs are multiplied by oper. In degree mode 90 becomes
        ' 90·π/180 = π/2. Inverse functions divide their result by oper, so they return degrees.
        If degrees Then
            oper = Math.PI / 180
        Else
            oper = 1
        End If
        ' When the natural-log branch of c009c sets this flag, the operand shift below is skipped
        ' for one pass, so nm(node + 1) stays in place.
        Dim z1comp As Boolean
        ' The evaluation loop never changes pf_i, so row 0 of Operators always holds the next
        ' operator. The named-function cases reuse pf_i as a character offset, which does not
        ' disturb the loop because each of those cases returns.
        Dim pf_i As Integer = 0
        Dim j As Integer

        ' The loop ends at the first row with an empty code, and each pass consumes one row. For
        ' 2+3*4 stored as nm = {2, 3, 4} with rows (product, node 1) then (sum, node 0), the first
        ' pass leaves {2, 12} and the second leaves {14}.
        While Operators(pf_i, 0) <> ""
            ' node is the nm index of the left operand, and the right operand sits at node + 1.
            ' The result always overwrites nm(node).
            Dim node As Integer = Operators(pf_i, 2)
            Select Case Operators(pf_i, 0)
                Case "c001c"
                    ' Numeric cases check both slots, even the unary ones. If either slot is not a
                    ' decimal number, the case returns "serror" at once and leaves nm unchanged.
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Product in Double arithmetic: 2.5 and 4 give 10, which is stored back as
                    ' text.
                    nm(node) = CDbl(nm(node)) * CDbl(nm(node + 1))
                Case "c002c"
                    ' From here on, a runtime error anywhere in this call jumps to the er label
                    ' and returns "er". The handler stays in force for later operators as well.
                    On Error GoTo er
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If

                    ' Double division raises no error on a zero divisor. 1/0 gives an infinite
                    ' value and 0/0 gives NaN, and the check after the loop turns a NaN final
                    ' result into "er".
                    nm(node) = CDbl(nm(node)) / CDbl(nm(node + 1))
                    If graphing Then
                        ' While graphing, previousDivisor carries the last divisor from one call to
                        ' the next. A sign change between samples (-0.1 then 0.1), or a zero
                        ' divisor, means the curve jumped across a pole, so the point is flagged
                        ' as an asymptote instead of being joined.
                        If (((previousDivisor < 0) And (CDbl(nm(node + 1)) > 0))) Or ((previousDivisor > 0) And (CDbl(nm(node + 1)) < 0)) Or (CDbl(nm(node + 1)) = 0) Then
                            assymptote = True
                        End If
                        ' The divisor is stored whether or not an asymptote was flagged, so the
                        ' next sample always compares against this one.
                        previousDivisor = CDbl(nm(node + 1))
                    End If
                Case "c003c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Subtracting the negated right operand gives the sum in Double arithmetic: 2
                    ' and 3 give 2 - -3 = 5.
                    nm(node) = CDbl(nm(node)) - -CDbl(nm(node + 1))
                Case "c004c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Double difference: 7 and 2.5 give 4.5.
                    nm(node) = CDbl(nm(node)) - CDbl(nm(node + 1))
                Case "c005c"
                    On Error GoTo er
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If

                    ' Double power through the ^ operator: 2 and 10 give 1024. A negative base
                    ' with a fractional exponent, such as (-8)^(1/3), gives NaN, which ends as
                    ' "er" if it is the final result.
                    nm(node) = CDbl(nm(node)) ^ CDbl(nm(node + 1))
                Case "c006c"
                    On Error GoTo er
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Square root of the right operand only. The left slot is a placeholder that
                    ' the result replaces. 9 gives 3, and a negative input gives NaN.
                    nm(node) = Math.Sqrt(CDbl(nm(node + 1)))
                Case "c007c"
                    On Error GoTo er
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Double.Parse reads the text under the current culture. -4.5 gives 4.5.
                    nm(node) = Math.Abs(Double.Parse(nm(node + 1)))
                Case "c008c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Factorial is postfix: c_fac reads the left operand, so 5 gives c_fac(5). The
                    ' shift then removes the right slot.
                    nm(node) = c_fac(nm(node))
                Case "c009c"
                    On Error GoTo er
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' The left slot holds the base and the right slot the argument: base 2 with 8
                    ' gives ln 8 / ln 2 = 3. A base written as e takes the natural logarithm and
                    ' sets z1comp.
                    If nm(node) = "e" Then
                        nm(node) = Math.Log(CDbl(nm(node + 1)))
                        z1comp = True
                    Else
                        nm(node) = Math.Log(CDbl(nm(node + 1))) / Math.Log(CDbl(nm(node)))
                    End If
                Case "c010c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Cosine of the scaled input: 60 in degree mode becomes π/3 and gives 0.5.
                    nm(node) = Math.Cos(CDbl(nm(node + 1)) * oper)
                Case "c011c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Sine of the scaled input: 30 in degree mode gives 0.5. In radian mode oper
                    ' is 1, so the input is used unchanged.
                    nm(node) = Math.Sin(CDbl(nm(node + 1)) * oper)
                Case "c012c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' x / √(1 - x²) is the tangent of the angle whose sine is x, so atan of it
                    ' returns that angle. For 0.5: 0.5/√0.75 ≈ 0.577, atan gives π/6, or 30 in
                    ' degree mode. At x = 1 the quotient is infinite and the result is π/2. For
                    ' |x| > 1 the square root is NaN.
                    nm(node) = Math.Atan(CDbl(nm(node + 1)) / Math.Sqrt(1 - CDbl(nm(node + 1)) ^ 2)) / oper
                    ' The handler set here also covers every later step of this call.
                    On Error GoTo er
                Case "c013c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Arccosine: x = 0.5 gives π/3, and x = -0.5 gives 2π/3.
                    nm(node) = Math.Acos(CDbl(nm(node + 1))) / oper
                    On Error GoTo er
                Case "c014c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Arctangent: 1 gives π/4, or 45 in degree mode.
                    nm(node) = Math.Atan(CDbl(nm(node + 1))) / oper
                    On Error GoTo er
                Case "c015c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Tangent of the scaled input: 45 in degree mode gives about 1.
                    nm(node) = Math.Tan(CDbl(nm(node + 1)) * oper)
                    If graphing Then
                        Dim pp As Integer
                        ' The bounds are Doubles converted to Integer. With pWidth 400 and cx 40,
                        ' pp runs from -5 to 5, so 1 + 2pp is tested from -9 to 11.
                        For pp = (-pWidth / cx) / 2 To ((pWidth / cx) / 2)
                            ' previousAngle is the last angle. For each odd number 1 + 2pp in
                            ' the visible range, the flag is set when the absolute angle in radians
                            ' over π/2 of the previous and current samples lie on opposite sides of
                            ' it, or the current one equals it. These are the points where tan has
                            ' a pole.
                            If ((((Math.Abs(previousAngle / (Math.PI / 2))) < (1 + 2 * pp)) And ((Math.Abs(CDbl(nm(node + 1)) * oper / (Math.PI / 2))) > (1 + 2 * pp)))) Or ((Math.Abs(previousAngle / (Math.PI / 2)) > 1 + 2 * pp) And ((Math.Abs(CDbl(nm(node + 1)) * oper / (Math.PI / 2))) < (1 + 2 * pp))) Or ((Math.Abs(CDbl(nm(node + 1)) * oper / (Math.PI / 2))) = 1 + 2 * pp) Then
                                ' Example: a previousAngle of 1.5 rad gives a ratio of about
                                ' 0.955, and a current input of 1.6 rad gives about 1.019. The two
                                ' lie on opposite sides of 1 at pp = 0, so the point is flagged.
                                assymptote = True
                            End If
                        Next pp
                        ' The angle is stored in radians in either mode, matching the scaled value
                        ' the next call compares against.
                        previousAngle = (CDbl(nm(node + 1)) * oper)
                    End If
                    On Error GoTo er
                Case "c016c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    ' Only the first occurrence of the name in OriginalExpression is read. Which
                    ' Operators row led here does not change which call is scanned.
                    i = InStr(1, OriginalExpression, "plot(")
                    If i > 0 Then
                        ' From here pf_i counts characters after the opening parenthesis.
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + 5) + pf_i, 1)
                        ' Characters are collected until a closing parenthesis at depth 0, so
                        ' nested calls stay inside the argument. After "plot(", the text "sin(x))"
                        ' yields "sin(x)".
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + 5) + pf_i, 1)
                        End While
                    End If
                    ' The argument text is stored in plotExpression, and no number is computed for
                    ' it before the method returns tmp.
                    plotExpression = term
                    Return tmp
                Case "c017c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    ' Same argument scan as for plot, with Len keeping the start offset in step
                    ' with the name's length. AppIntegral(x^2) yields the term x^2.
                    i = InStr(1, OriginalExpression, "AppIntegral(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("AppIntegral(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("AppIntegral(")) + pf_i, 1)
                        End While
                    End If
                    ' The call text is replaced by its computed value, and the result is evaluated
                    ' by a fresh engine with the same degrees, mem, float and separator. Replace
                    ' changes every identical copy of the call text, not just the first.
                    Dim sengine As New CalcEngine(degrees, False, mem, float, decimalSeparator)
                    ' AppIntegral is called with 20 and the argument text, and the text it returns
                    ' takes the place of the call.
                    Dim tmp3 As String = Replace(OriginalExpression, ("AppIntegral(" & term) + ")", AppIntegral(20, term))
                    ' Every decimal separator of the installed UI culture in the rewritten
                    ' expression becomes this engine's separator. Under a comma culture with
                    ' decimalSeparator set to a point, 1,5 becomes 1.5.
                    tmp3 = Replace(tmp3, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator, decimalSeparator)
                    sengine.PrepareExpression(tmp3)
                    ' The nested engine's result becomes this call's result. No further rows of
                    ' this engine's Operators are applied.
                    Return sengine.Calculate()
                Case "c018c"
                    On Error GoTo er
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Natural logarithm of the right operand: e gives 1, 0 gives negative
                    ' infinity, and a negative input gives NaN.
                    nm(node) = Math.Log(CDbl(nm(node + 1)))
                Case "c019c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "graph(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("graph(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("graph(")) + pf_i, 1)
                        End While
                    End If
                    Return 0
                Case "c020c" 'add
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If

                    ' Operand signs pick between c_plus and c_minus. A zero operand goes with the
                    ' positive ones, and opposite signs of equal magnitude give 0.
                    If (((c_compare(nm(node), 0, False) <> Sm)) And ((c_compare(nm(node + 1), 0, False) <> Sm))) Then
                        nm(node) = c_plus(nm(node), nm(node + 1))
                    ElseIf ((c_compare(nm(node), 0, False) <> Sm)) And ((c_compare(nm(node + 1), 0, False) = Sm) And (c_compare(nm(node), nm(node + 1), True) <> Sm)) Then
                        ' Left non-negative, right negative, left not smaller in magnitude: 5 and
                        ' -3 land here, as do 5 and -5.
                        nm(node) = c_minus(nm(node), nm(node + 1), False)

                    ElseIf ((c_compare(nm(node), 0, False) <> Sm)) And ((c_compare(nm(node + 1), 0, False) = Sm) And (c_compare(nm(node), nm(node + 1), True) = Sm)) Then
                        ' Right negative and larger in magnitude: for 3 and -5, the operands swap
                        ' and True is passed to c_minus.
                        nm(node) = c_minus(nm(node + 1), nm(node), True)

                    ElseIf ((c_compare(nm(node), 0, False) = Sm)) And ((c_compare(nm(node + 1), 0, False) <> Sm) And (c_compare(nm(node), nm(node + 1), True) <> Gr)) Then
                        ' Left negative, right non-negative, left not larger in magnitude: -3 and
                        ' 5 land here, as do -3 and 3.
                        nm(node) = c_minus(nm(node + 1), nm(node), False)
                    ElseIf ((c_compare(nm(node), 0, False) = Sm)) And ((c_compare(nm(node + 1), 0, False) <> Sm) And (c_compare(nm(node), nm(node + 1), True) = Gr)) Then
                        ' Left negative and larger in magnitude, such as -5 and 3: the operands
                        ' keep their order and True is passed.
                        nm(node) = c_minus(nm(node), nm(node + 1), True)
                    ElseIf ((c_compare(nm(node), 0, False) = Sm) And (c_compare(nm(node + 1), 0, False) = Sm)) Then
                        ' Both negative: -2 and -3 go to c_plus.
                        nm(node) = c_plus(nm(node), nm(node + 1))
                    End If
                    ' c_minus leaves "" for a difference of 0.
                    If nm(node) = "" Then nm(node) = "0"
                Case "c021c" 'sub
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If

                    ' Opposite signs, a zero counted as positive, add the magnitudes under the left
                    ' operand's sign; equal signs subtract the smaller magnitude from the larger.
                    If ((c_compare(nm(node), 0, False) = Sm) Xor (c_compare(nm(node + 1), 0, False) = Sm)) Then
                        ' 5 and -3 give c_plus(5, 3), and -5 and 3 give c_plus(-5, 3).
                        nm(node) = c_plus(nm(node), Replace(nm(node + 1), "-", ""))
                    ElseIf ((c_compare(nm(node), 0, False) <> Sm) And (c_compare(nm(node + 1), 0, False) <> Sm) And (c_compare(nm(node), nm(node + 1), False) <> Sm)) Then
                        ' Both non-negative with the left not smaller: 7 and 2 are subtracted in
                        ' order.
                        nm(node) = c_minus(nm(node), nm(node + 1), False)
                    ElseIf ((c_compare(nm(node), 0, False) <> Sm) And (c_compare(nm(node + 1), 0, False) <> Sm) And (c_compare(nm(node), nm(node + 1), False) = Sm)) Then
                        ' 3 and 7: the operands swap and True is passed to c_minus.
                        nm(node) = c_minus(nm(node + 1), nm(node), True)
                    ElseIf ((c_compare(nm(node), 0, False) = Sm) And (c_compare(nm(node + 1), 0, False) = Sm) And (c_compare(nm(node), nm(node + 1), True) = Gr)) Then
                        ' Both negative with the left larger in magnitude: -7 and -2.
                        nm(node) = c_minus(nm(node), nm(node + 1), True)

                    ElseIf ((c_compare(nm(node), 0, False) = Sm) And (c_compare(nm(node + 1), 0, False) = Sm) And (c_compare(nm(node), nm(node + 1), True) <> Gr)) Then
                        ' Both negative with the left not larger in magnitude, such as -2 and -7
                        ' or two equal negatives: the right operand goes first with False.
                        nm(node) = c_minus(nm(node + 1), nm(node), False)
                    End If
                    ' A zero difference, such as 4 minus 4, is written as 0.
                    If nm(node) = "" Then nm(node) = "0"
                Case "c022c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If

                    ' The flag passed to multipl is True only when one operand is strictly
                    ' positive and the other strictly negative. -2 and 3 pass True. -2 and -3, or
                    ' any zero operand, pass False.
                    If ((c_compare(nm(node), 0, False) = Gr) And (c_compare(nm(node + 1), 0, False) = Sm)) Or ((c_compare(nm(node), 0, False) = Sm) And (c_compare(nm(node + 1), 0, False) = Gr)) Then
                        nm(node) = multipl(nm(node), nm(node + 1), True)
                    Else
                        nm(node) = multipl(nm(node), nm(node + 1), False)
                    End If
                Case "c023c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If

                    If ((c_compare(nm(node), 0, False) = Gr) And (c_compare(nm(node + 1), 0, False) = Sm)) Or ((c_compare(nm(node), 0, False) = Sm) And (c_compare(nm(node + 1), 0, False) = Gr)) Then
                        ' Same sign rule as the product case: -6 and 3 pass True to devide.
                        nm(node) = devide(nm(node), nm(node + 1), True)
                    Else
                        nm(node) = devide(nm(node), nm(node + 1), False)
                    End If
                Case "c024c"
                    On Error GoTo er
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    ' Double power, computed the same way as c005c.
                    nm(node) = CDbl(nm(node)) ^ CDbl(nm(node + 1))
                Case "c026c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "CLT(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + 4) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + 4) + pf_i, 1)
                        End While
                    End If
                    ' CLT receives the argument text, and its result is returned as is, with no
                    ' further evaluation.
                    Return CLT(term)
                Case "c027c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "ROP(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + 4) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + 4) + pf_i, 1)
                        End While
                    End If
                    ' As with CLT, the text ROP returns is the whole result.
                    Return ROP(term)
                Case "c028c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    nm(node) = Math.Sinh(CDbl(nm(node + 1)) * oper)
                Case "c029c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    nm(node) = Math.Cosh(CDbl(nm(node + 1)) * oper)
                Case "c030c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If
                    nm(node) = Math.Tanh(CDbl(nm(node + 1)) * oper)
                Case "c031c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If

                    ' The angle whose sine is 1/x: 2 gives asin(0.5) = π/6, or 30 in degree mode.
                    ' For |x| < 1 the argument exceeds 1 and the result is NaN.
                    nm(node) = Math.Asin(1 / CDbl(nm(node + 1))) / oper
                    On Error GoTo er
                Case "c032c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If

                    ' The angle whose cosine is 1/x: 2 gives π/3, or 60 in degree mode.
                    nm(node) = Math.Acos(1 / CDbl(nm(node + 1))) / oper
                    On Error GoTo er
                Case "c033c"
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If

                    ' The angle whose tangent is 1/x: 1 gives π/4. 0 makes 1/0 infinite, which
                    ' gives π/2.
                    nm(node) = Math.Atan(1 / CDbl(nm(node + 1))) / oper
                    On Error GoTo er
                Case "c034c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "AppDerivative(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("AppDerivative(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("AppDerivative(")) + pf_i, 1)
                        End While
                    End If
                    Dim sengine As New CalcEngine(degrees, False, mem, float, decimalSeparator)
                    ' AppDerivative supplies the replacement text, and the nested engine then
                    ' evaluates it, as in the AppIntegral case.
                    Dim tmp3 As String = Replace(OriginalExpression, ("AppDerivative(" & term) + ")", AppDerivative(term))
                    tmp3 = Replace(tmp3, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator, decimalSeparator)
                    sengine.PrepareExpression(tmp3)
                    Return sengine.Calculate()
                Case "c035c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "Simplify(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("Simplify(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("Simplify(")) + pf_i, 1)
                        End While
                    End If
                    ' The text from simplify is returned directly as the result.
                    Return simplify(term)
                Case "c036c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "PrimeFactors(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("PrimeFactors(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("PrimeFactors(")) + pf_i, 1)
                        End While
                    End If
                    ' PrimeFactors receives the argument text, and its result is returned
                    ' unevaluated.
                    Return PrimeFactors(term)

                Case "c037c"
                    On Error GoTo er
                    If Not ((isDecimalNumber(nm(node))) And (isDecimalNumber(nm(node + 1)))) Then
                        Return "serror"
                    End If

                    ' Cube root as a power of 1/3 of the magnitude, with the operand's sign: 27 gives
                    ' about 3, and -8 gives -2.
                    nm(node) = Math.Sign(CDbl(nm(node + 1))) * Math.Abs(CDbl(nm(node + 1))) ^ (1 / 3)
                Case "c038c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "min(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("min(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("min(")) + pf_i, 1)
                        End While
                    End If
                    ' For "min(max(1,2),3)" the scan yields "max(1,2),3". The inner parentheses
                    ' raise and lower the depth before the final one closes the call, so min
                    ' receives that whole text.
                    Dim ovalue As CalcEngine = New CalcEngine(degrees, False, mem, float, decimalSeparator)

                    ' The min result replaces the call, and the nested engine evaluates whatever
                    ' expression remains around it.
                    Dim tmp3 As String = Replace(OriginalExpression, ("min(" & term) & ")", min(term))
                    tmp3 = Replace(tmp3, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator, decimalSeparator)
                    ovalue.PrepareExpression(tmp3)

                    Return ovalue.Calculate
                Case "c039c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "max(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("max(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("max(")) + pf_i, 1)
                        End While
                    End If
                    Dim ovalue As CalcEngine = New CalcEngine(degrees, False, mem, float, decimalSeparator)

                    ' Same rewrite as min, with the max helper supplying the value.
                    Dim tmp3 As String = Replace(OriginalExpression, ("max(" & term) & ")", max(term))
                    tmp3 = Replace(tmp3, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator, decimalSeparator)
                    ovalue.PrepareExpression(tmp3)
                    Return ovalue.Calculate
                Case "c040c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "average(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("average(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("average(")) + pf_i, 1)
                        End While
                    End If
                    Dim ovalue As CalcEngine = New CalcEngine(degrees, False, mem, float, decimalSeparator)

                    ' Same rewrite, with the text from Average taking the place of the call.
                    Dim tmp3 As String = Replace(OriginalExpression, ("average(" & term) & ")", Average(term))
                    tmp3 = Replace(tmp3, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator, decimalSeparator)
                    ovalue.PrepareExpression(tmp3)
                    Return ovalue.Calculate
                Case "c041c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "solve(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("solve(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("solve(")) + pf_i, 1)
                        End While
                    End If
                    Dim ovalue As CalcEngine = New CalcEngine(degrees, False, mem, float, decimalSeparator)
                    Dim tmp3 As String = Replace(OriginalExpression, ("solve(" & term) & ")", solve(term))
                    tmp3 = Replace(tmp3, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator, decimalSeparator)
                    ' This compares the whole rewritten expression, so "NoAns" comes back directly
                    ' only when solve(...) was the entire expression and solve produced NoAns.
                    If tmp3 = "NoAns" Then
                        Return "NoAns"
                    End If
                    ovalue.PrepareExpression(tmp3)
                    Return ovalue.Calculate
                Case "c042c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "addmem(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("addmem(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("addmem(")) + pf_i, 1)
                        End While
                    End If
                    ' The rewritten text is returned without evaluation: the call is replaced by
                    ' what addmem returns, and the rest of the expression is kept as text.
                    Dim tmp3 As String = Replace(OriginalExpression, ("addmem(" & term) + ")", addmem(term))
                    Return tmp3
                Case "c043c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""

                    i = InStr(1, OriginalExpression, "EnclosedArea(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("EnclosedArea(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("EnclosedArea(")) + pf_i, 1)
                        End While
                    End If
                    ' As with addmem, the EnclosedArea text replaces the call, and the expression
                    ' is returned unevaluated.
                    Dim tmp3 As String = Replace(OriginalExpression, ("EnclosedArea(" & term) + ")", EnclosedArea(term))
                    Return tmp3
                Case "c044c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "Cancel(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("Cancel(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("Cancel(")) + pf_i, 1)
                        End While
                    End If
                    ' The argument becomes a FractionTerm. Cancel works on that object, and
                    ' getTerm turns its result back into text for the replacement.
                    Dim f As New FractionTerm()
                    f.setTerm(term)
                    Dim tmp3 As String = Replace(OriginalExpression, ("Cancel(" & term) + ")", Cancel(f).getTerm)
                    Return tmp3
                Case "c045c" 'greater than
                    ' c_compare, called with False, reports the order of the two operands as Gr,
                    ' Sm or Eq.
                    Dim comp As Integer = c_compare(nm(node), nm(node + 1), False)
                    If comp = Gr Then
                        If nm(2) <> "" Then
                            ' Chained comparison: when the test holds and a third operand exists,
                            ' the right operand goes on as the left operand of the next comparison,
                            ' so "1>0>-1" goes on as "0>-1".
                            nm(node) = nm(node + 1)
                        Else
                            Return 1
                        End If
                    Else
                        ' A failed test ends evaluation at once with 0, even inside a chain: 1>2>0
                        ' gives 0.
                        Return 0
                    End If
                Case "c046c" 'less than
                    Dim comp As Integer = c_compare(nm(node), nm(node + 1), False)
                    ' Mirror of c045c with Sm as the passing result, chaining the same way.
                    If comp = Sm Then
                        If nm(2) <> "" Then
                            nm(node) = nm(node + 1)
                        Else
                            Return 1
                        End If
                    Else
                        Return 0
                    End If
                Case "c047c" 'equals
                    Dim comp As Integer = c_compare(nm(node), nm(node + 1), False)
                    If comp = Eq Then
                        ' Equality does not chain: the first result is returned even when more
                        ' operands follow.
                        Return 1
                    Else
                        Return 0
                    End If
                Case "c048c" 'not equals
                    Dim comp As Integer = c_compare(nm(node), nm(node + 1), False)
                    ' Inverse of c047c: Eq gives 0, and Gr or Sm give 1.
                    If comp = Eq Then
                        Return 0
                    Else
                        Return 1
                    End If
                Case "c049c" 'greater than or equal to
                    Dim comp As Integer = c_compare(nm(node), nm(node + 1), False)
                    ' Gr or Eq both count as true.
                    If comp = Gr Or comp = Eq Then
                        ' Chains like c045c, so "1>=1>=0" goes on as "1>=0".
                        If nm(2) <> "" Then
                            nm(node) = nm(node + 1)
                        Else
                            Return 1
                        End If
                    Else
                        Return 0
                    End If
                Case "c050c" 'less than or equal to
                    Dim comp As Integer = c_compare(nm(node), nm(node + 1), False)
                    If comp = Sm Or comp = Eq Then
                        If nm(2) <> "" Then
                            nm(node) = nm(node + 1)
                        Else
                            Return 1
                        End If
                    Else
                        Return 0
                    End If
                Case "c051c"
                    Dim i, parenth As Integer
                    Dim tmp2 As String
                    Dim term As String = ""
                    i = InStr(1, OriginalExpression, "AddFractions(")
                    If i > 0 Then
                        pf_i = 0
                        tmp2 = Mid(OriginalExpression, (i + Len("AddFractions(")) + pf_i, 1)
                        While Not ((tmp2 = ")") And (parenth = 0))
                            If tmp2 = "(" Then
                                parenth = parenth + 1
                            End If
                            If tmp2 = ")" Then
                                parenth = parenth - 1
                            End If
                            term = term + tmp2
                            pf_i = pf_i + 1
                            tmp2 = Mid(OriginalExpression, (i + Len("AddFractions(")) + pf_i, 1)
                        End While
                    End If
                    Dim f As New FractionTerm(), f2 As New FractionTerm()
                    ' The two fractions stand on either side of the comma.
                    f.setTerm(Split(term, ",")(0))
                    ' Text after a second comma is ignored. A term with no comma has no element 1,
                    ' so this lookup raises an error.
                    f2.setTerm(Split(term, ",")(1))
                    ' AddFractions is called with False as its third argument. Its getTerm text
                    ' replaces the call in the returned expression, which is not evaluated.
                    Dim tmp3 As String = Replace(OriginalExpression, ("AddFractions(" & term) + ")", AddFractions(f, f2, False).getTerm)
                    Return tmp3
            End Select

            ' The right operand is removed by copying each following slot down one place and
            ' clearing the vacated one, so nm stays packed from index 0. With nm = {2, 12, 4}
            ' after a product at node 1, the shift leaves {2, 12}. The loop reads up to nm(ns +
            ' 2), so nm must be at least that long.
            If Not z1comp Then
                For j = node To ns
                    nm(j + 1) = nm(j + 2)
                    nm(j + 2) = ""
                Next
            Else
                ' The flag is reset so it affects only the pass that set it.
                z1comp = False
            End If
            ' Every Operators row moves up one place, dropping the row just applied. The last row
            ' is left empty, which in time ends the while loop.
            For j = 0 To ns
                Operators(j, 1) = Operators(j + 1, 1)
                Operators(j + 1, 1) = ""
                Operators(j, 2) = Operators(j + 1, 2)
                Operators(j + 1, 2) = ""
                Operators(j, 0) = Operators(j + 1, 0)
                Operators(j + 1, 0) = ""
                ' An empty node index becomes "0" so the numeric comparison below has a number to
                ' read.
                If Operators(j, 2) = "" Then
                    Operators(j, 2) = "0"
                End If
                ' Operands right of the removed slot moved down one place, so indices above node
                ' drop by one. A row pointing at slot 2 after node 1 was applied now points at
                ' slot 1. Indices at or below node keep their value.
                If Operators(j, 2) > node Then
                    Operators(j, 2) = Operators(j, 2) - 1
                End If
            Next
        End While
        ' After the loop, nm(0) holds the final value. A result that reads NaN or er falls through
        ' to the er label instead of being returned.
        If nm(0) = "NaN" Or nm(0) = "er" Then
        Else
            Return nm(0)
        End If
' Every On Error jump lands here, as does the fall-through above, and the caller receives "er".
er:
        Return "er"
    End Function
End Class
