' Numerical tools that work on the engine's own expression strings: a Simpson-weighted definite
' integral, a central-difference derivative, an equation solver that combines bisection, stepping
' and a fine scan, and a splitter that turns a product or quotient into factor, exponent and
' operator rows. Each tool takes comma-separated arguments and evaluates every sub-expression
' through a separate CalcEngine with PrepareExpression, Calculate and clearTemp, and treats a
' Calculate result of "er" (and, in most places, "serror") as failure. The constructor writes
' shared fields, so each helper engine created here resets degrees, memory, float and separator
' for every instance. The solver keeps solverInitGuess and solvingPrevMidleVal on the instance, so
' they carry over between its recursive calls.
Imports System.Math
Imports System.Runtime.InteropServices.Marshal

Partial Public Class CalcEngine
    Private nm(100) As String
    Private nm2(100) As String

    Dim Operators(100, 2) As String
    Dim CopyOperators(100, 2) As String
    Dim UnorderedOperators(100, 2) As String
    Dim smbol(100, 1, 1) As String

    Dim nump(100) As String
    Dim symbolp(99) As String
    Dim script As Boolean
    Dim pfile As Int16

    Dim smbols_for_arrange(100, 2) As String
    Dim Copy_smbols_for_arrange(100, 2) As String
    Dim smbols_for_arrange_2(100, 2) As String
    Dim smbols_for_arrange_2_2(100, 2) As String

    Dim ns, oprators As Object
    Private OriginalExpression As String
    Private sketching As Boolean

    Private assymptote As Boolean

    Dim public_buf_for_devision As String

    ''' <summary>
    ''' Step base for the solver: set to |guess| while rep is -1; stepping moves the guess by one
    ''' hundredth of it.
    ''' </summary>
    Dim solverInitGuess As Double
    ''' <summary>
    ''' The last four middle-point values of the left side, oldest first, used to spot a turning
    ''' point when no sign change is found.
    ''' </summary>
    Dim solvingPrevMidleVal(3) As Double

    ''' <summary>
    ''' Shared, like mem, decimalSeparator and float, so every instance reads the values from the
    ''' latest constructor call.
    ''' </summary>
    Private Shared degrees As Boolean
    Private plotExpression As String
    Private pWidth As Integer, cx As Double

    Private graphing As Boolean ' current application is used for graphing

    Private Shared mem As DCMemory.Memory
    Private Shared decimalSeparator As String
    Private Shared Round As Integer = -1
    Private Shared float As Integer = 0

    ''' <summary>
    ''' Only the graphing flag is per instance; the other four arguments overwrite shared fields for
    ''' all engines.
    ''' </summary>
    Public Sub New(ByVal degr As Boolean, ByVal usedForGraphing As Boolean, ByRef m As DCMemory.Memory, ByVal longDevFloat As Integer, ByVal decimalSeparato As String)
        degrees = degr
        graphing = usedForGraphing
        mem = m
        float = longDevFloat
        decimalSeparator = decimalSeparato
    End Sub

    ''' <summary>
    ''' func is "lower,upper,variable,integrand"; both bounds are evaluated as expressions, and the
    ''' integral is rounded to 4 decimals, or NaN when the upper endpoint or an interior point
    ''' fails.
    ''' </summary>
    Private Function AppIntegral(ByVal trapezoids As Integer, ByVal func As String) As Double

        Dim h As Double
        Dim Eng, Eng1 As CalcEngine

        Dim A, B As Double
        Dim fnc As String
        Dim slot As Integer
        Dim variableSlots() As Int16
        ReDim variableSlots(100)
        Dim variableSlotCount As Integer = 0
        Dim FinalValue As Double
        FinalValue = 0.0

        Dim variable As String
        Dim num As Double

        Eng = New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Eng1 = New CalcEngine(degrees, False, mem, float, decimalSeparator)

        ' Simpson weight for the first interior point; the weights then alternate 4, 2, 4, ...
        num = 4

        Dim settings As New ArrayList
        Dim count As Integer = 1
        Dim count2 As Integer
        ' Splits at every comma: for "0,1,x,x^2" the commas sit at 2, 4 and 6, giving "0", "1",
        ' "x", and then the tail "x^2" once no further comma is found.
        count2 = InStr(1, func, ",")
        While count2 <> 0
            Dim number As String

            If count = 1 Then
                number = func.Substring(count - 1, count2 - count)
            Else
                number = func.Substring(count, count2 - count - 1)
            End If
            ' The app's decimal separator is swapped for the installed UI culture's in every
            ' field, the variable and integrand included.
            number = Replace(number, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)

            settings.Add(number)
            count = count2
            count2 = InStr(1 + count2, func, ",")
            If count2 = 0 Then
                number = func.Substring(count, Len(func) - count)
                number = Replace(number, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)

                settings.Add(number)
            End If

        End While

        ' The bounds can be full expressions; the string that Calculate returns is converted
        ' implicitly to Double, and clearTemp separates the two evaluations.
        Eng1.PrepareExpression(settings(0))
        A = Eng1.Calculate
        Eng1.clearTemp()
        Eng1.PrepareExpression(settings(1))
        B = Eng1.Calculate
        variable = settings(2)
        fnc = settings(3)
        ' When both bounds are equal, 0 is returned without evaluating the integrand.
        If A = B Then
            AppIntegral = 0
            Exit Function
        End If
        ' Reversed bounds give the negated integral over the bounds in order.
        If B < A Then Return -AppIntegral(trapezoids, settings(1) & "," & settings(0) & "," & variable & "," & fnc)
        ' Narrower intervals get larger multipliers. Widths under 0.1 use 400; widths of 150 or
        ' more keep the passed count.
        If B - A < 0.1 Then trapezoids = trapezoids * 400
        If B - A >= 0.1 And B - A < 0.5 Then trapezoids = trapezoids * 200
        If B - A >= 0.5 And B - A < 1 Then trapezoids = trapezoids * 150
        If B - A >= 1 And B - A < 3 Then trapezoids = trapezoids * 100
        If B - A >= 3 And B - A < 5 Then trapezoids = trapezoids * 70
        If B - A >= 5 And B - A < 41 Then trapezoids = trapezoids * 40
        If B - A >= 41 And B - A < 150 Then trapezoids = trapezoids * 10
        ' (B - A) cancels, so h = 1 / (3 * trapezoids) = xi / 3, the Simpson factor; for example,
        ' trapezoids 10 with width 2 becomes 1000, and h = 1/3000.
        h = (B - A) / (3 * trapezoids * (B - A))

        Dim str, fnc1 As String
        ' The variable name is substituted only where no letter stands next to it, so the letters
        ' of a function name such as tan stay.
        fnc1 = Regex.Replace(fnc, "(?<![a-zA-Z])" & variable & "(?![a-zA-Z])", A.ToString)
        Eng.PrepareExpression(fnc1)
        str = Eng.Calculate

        ' A failed lower endpoint is only left out of the sum; it does not end the function.
        If str <> "er" Then
            FinalValue = FinalValue + Double.Parse(str)
        End If

        ' A failed upper endpoint or interior point jumps past the result assignment, so the
        ' function returns NaN, as AppDerivative does.
        AppIntegral = Double.NaN
        fnc1 = Regex.Replace(fnc, "(?<![a-zA-Z])" & variable & "(?![a-zA-Z])", B.ToString)
        Eng.PrepareExpression(fnc1)
        str = Eng.Calculate
        If str <> "er" Then
            FinalValue = FinalValue + Double.Parse(str)
        Else
            GoTo FinisIntegral
        End If

        ' The step is 1 / trapezoids whatever the width, so wider intervals get more points: width
        ' 2 with 10 passed gives xi = 0.001 and about 1999 interior points.
        Dim xi As Double = 1 / trapezoids

        Eng.clearTemp()
        ' The integrand is parsed once; after that only the number slots that hold the variable
        ' change from point to point.
        Eng.PrepareExpression(fnc)
        Eng.CopyData()

        Dim i As Integer
        ' The bound is inclusive, so slots 0 to getNumberOfOperators are checked; more than 101
        ' matches would overflow variableSlots.
        For slot = 0 To Eng.getNumberOfOperators
            If Eng.getNm(slot) = variable Then
                variableSlots(variableSlotCount) = slot
                variableSlotCount = variableSlotCount + 1
            End If
        Next

        ' Runs over the interior points only; half a step of margin absorbs the rounding of A.
        While A + xi < B - xi / 2

            A = A + xi
            For i = 0 To variableSlotCount - 1
                ' Every slot that held the variable name now receives the current x before
                ' Calculate.
                Eng.changeNm(variableSlots(i), A)
            Next i
            str = Eng.Calculate

            If str <> "er" Then
                FinalValue = FinalValue + num * Double.Parse(str)
                If num = 4 Then
                    num = 2
                ElseIf num = 2 Then
                    num = 4
                End If
            Else
                GoTo FinisIntegral
            End If
            ' Runs only after a successful point, so each Calculate in the loop follows the
            ' CopyData/RestoreData pairing.
            Eng.RestoreData()
        End While

        ' Simpson sum h * (f(a) + 4f1 + 2f2 + ... + f(b)), rounded to 4 decimals.
        AppIntegral = System.Math.Round(h * FinalValue, 4)

FinisIntegral:
    End Function

    ''' <summary>
    ''' func is "point,variable,function"; the result is the mean of the forward and backward
    ''' differences, which equals the central difference (f(d+xi) - f(d-xi)) / (2xi), rounded to 4
    ''' decimals.
    ''' </summary>
    Private Function AppDerivative(ByVal func As String) As Double
        Dim EngMain As CalcEngine
        Dim str, d, d1 As String
        Dim derivativeX, derivativeX_p As String, derivativeX_n, derivativeX_p1 As Double
        Dim Fa, Fb As Double
        Dim xi As Double = 0.0001

        EngMain = New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Dim settings As New ArrayList
        Dim count As Integer = 1
        Dim count2 As Integer
        count2 = InStr(1, func, ",")
        While count2 <> 0
            Dim number As String

            If count = 1 Then
                number = func.Substring(count - 1, count2 - count)
            Else
                number = func.Substring(count, count2 - count - 1)
            End If
            number = Replace(number, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)

            settings.Add(number)
            count = count2
            count2 = InStr(1 + count2, func, ",")
            If count2 = 0 Then
                number = func.Substring(count, Len(func) - count)
                number = Replace(number, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)

                settings.Add(number)
            End If

        End While

        EngMain.PrepareExpression(settings(0))
        str = EngMain.Calculate
        ' The evaluation point itself is an expression; an "er" or "serror" result yields NaN at
        ' once.
        If str <> "er" And str <> "serror" Then
            d = str
        Else
            Return Double.NaN
        End If
        EngMain.clearTemp()

        d1 = settings(1)
        func = settings(2)
        ' d is a string here, and the comparison converts it to a number: points above 0.1 use a
        ' step of 0.00001, all others 0.0001.
        If d > 0.1 Then xi = 0.00001
        Dim cpFunc As String
        cpFunc = func

        ' Substitution uses the text of d, and later d + xi and d - xi, in place of the variable
        ' name.
        func = Regex.Replace(func, "(?<![a-zA-Z])" & d1 & "(?![a-zA-Z])", d.ToString)
        EngMain.PrepareExpression(func)
        derivativeX = EngMain.Calculate

        If derivativeX <> "er" And derivativeX <> "serror" Then
            derivativeX_n = Double.Parse(derivativeX)
            func = Regex.Replace(cpFunc, "(?<![a-zA-Z])" & d1 & "(?![a-zA-Z])", (d + xi).ToString)
            EngMain.clearTemp()
            EngMain.PrepareExpression(func)
            derivativeX_p = EngMain.Calculate

            If derivativeX_p <> "er" And derivativeX_p <> "serror" Then
                derivativeX_p1 = Double.Parse(derivativeX_p)
                ' Forward slope; for x^2 at 3 with xi 0.00001 this is 6.00001.
                Fb = (derivativeX_p1 - derivativeX_n) / xi
                func = Regex.Replace(cpFunc, "(?<![a-zA-Z])" & d1 & "(?![a-zA-Z])", (d - xi).ToString)
                EngMain.clearTemp()
                EngMain.PrepareExpression(func)
                derivativeX_p = EngMain.Calculate

                If derivativeX_p <> "er" And derivativeX_p <> "serror" Then
                    derivativeX_p1 = Double.Parse(derivativeX_p)
                    ' Backward slope, 5.99999 in the same example, so the rounded mean is 6.
                    Fa = (derivativeX_n - derivativeX_p1) / xi
                    AppDerivative = System.Math.Round((Fb + Fa) / 2, 4)
                    Exit Function
                End If
            End If
        End If
        ' Reached whenever any of the three evaluations fails.
        AppDerivative = Double.NaN
    End Function

    ''' <summary>
    ''' func is "low,high,variable,left=right"; both bounds must already be numbers, and the result
    ''' is a root rounded to 5 decimals or "NoAns".
    ''' </summary>
    Private Function solve(ByVal func As String)
        Dim eq(1) As String
        Dim x_2 As Double
        Dim gu(1) As Double
        Dim number As String
        Dim settings As New ArrayList
        Dim count As Integer = 1
        Dim count2 As Integer
        count2 = InStr(1, func, ",")
        While count2 <> 0
            If count = 1 Then
                number = func.Substring(count - 1, count2 - count)
            Else
                number = func.Substring(count, count2 - count - 1)
            End If
            number = Replace(number, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)

            settings.Add(number)
            count = count2
            count2 = InStr(1 + count2, func, ",")
            If count2 = 0 Then
                number = func.Substring(count, Len(func) - count)
                number = Replace(number, decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)

                settings.Add(number)
            End If

        End While
        gu(0) = settings(0)
        gu(1) = settings(1)
        ' The midpoint of the bounds is the first guess, so bounds -1 and 1 give guess 0 and a
        ' step base of 0.
        x_2 = (gu(0) + gu(1)) / 2
        Dim varb, func1 As String
        varb = settings(2)
        func1 = settings(3)

        ' The equation splits at the first "="; with no "=", count2 is 0 and Substring(0, -1)
        ' throws.
        count2 = InStr(1, func1, "=")
        eq(0) = func1.Substring(0, count2 - 1)
        eq(1) = func1.Substring(count2)
        Return numericalSolving(gu, x_2, varb, eq, -1)

    End Function

    ''' <summary>
    ''' x holds the search bounds and guess a point inside them; part is the two sides of the
    ''' equation, and rep is -1 on entry or, once stepping begins, the number of stepping calls
    ''' left.
    ''' </summary>
    Public Function numericalSolving(ByVal x() As Double, ByVal guess As Double, ByVal var As String, ByVal part() As String, ByVal rep As Integer) As String
        Const N As Integer = 4
        Dim cMain As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Dim sign, str, dest, dest1, d, d1, d2 As String
        Dim c2_x, c_x(1) As Double
        Dim i As Integer
        Dim Cpt() As Double
        ' While rep is -1 (the first call and every bisection call after it), solverInitGuess is
        ' reset to the size of the current guess, which sets the stepping size used below.
        If rep = -1 Then solverInitGuess = Math.Abs(guess)
        ' Each side is evaluated at x(0), x(1) and guess: dest and str at x(0), dest1 and d1 at
        ' x(1), d and d2 at guess.
        sign = Regex.Replace(part(0), "(?<![a-zA-Z])" & var & "(?![a-zA-Z])", CStr(x(0)))
        cMain.PrepareExpression(sign)
        dest = cMain.Calculate
        cMain.clearTemp()
        sign = Regex.Replace(part(0), "(?<![a-zA-Z])" & var & "(?![a-zA-Z])", CStr(x(1)))
        cMain.PrepareExpression(sign)
        dest1 = cMain.Calculate
        cMain.clearTemp()
        sign = Regex.Replace(part(0), "(?<![a-zA-Z])" & var & "(?![a-zA-Z])", CStr(guess))
        cMain.PrepareExpression(sign)
        d = cMain.Calculate
        sign = Regex.Replace(part(1), "(?<![a-zA-Z])" & var & "(?![a-zA-Z])", CStr(x(0)))
        cMain.PrepareExpression(sign)
        str = cMain.Calculate
        cMain.clearTemp()
        sign = Regex.Replace(part(1), "(?<![a-zA-Z])" & var & "(?![a-zA-Z])", CStr(x(1)))
        cMain.PrepareExpression(sign)
        d1 = cMain.Calculate
        cMain.clearTemp()
        sign = Regex.Replace(part(1), "(?<![a-zA-Z])" & var & "(?![a-zA-Z])", CStr(guess))
        cMain.PrepareExpression(sign)
        d2 = cMain.Calculate

        ' Any failed evaluation at the three points ends the search with "NoAns".
        If dest <> "er" And str <> "er" And d <> "er" And d2 <> "er" And dest <> "serror" And d <> "serror" And str <> "serror" And d2 <> "serror" And dest1 <> "er" And d1 <> "er" And dest1 <> "serror" And d1 <> "serror" Then
            c_x(0) = x(0)
            c_x(1) = guess

            ' Cpt and c_x are the same array, so the writes to Cpt below also change c_x.
            Cpt = c_x
            c2_x = (x(0) + guess) / 2
            ' Bisection calls keep rep at -1, so it only counts down once stepping has started.
            If (rep >= 0) Then rep = rep - 1

            ' A root is accepted when both sides agree to 5 decimals at an endpoint or at the
            ' guess.
            If Math.Round(Double.Parse(dest), 5) = Math.Round(Double.Parse(str), 5) Then
                Return Math.Round(x(0), 5)
            ElseIf Math.Round(Double.Parse(d), 5) = Math.Round(Double.Parse(d2), 5) Then
                Return Math.Round(guess, 5)
            ElseIf Math.Round(Double.Parse(dest1), 5) = Math.Round(Double.Parse(d1), 5) Then
                Return Math.Round(x(1), 5)
            End If

            ' A sign change of left minus right between x(0) and guess halves onto [x(0), guess];
            ' otherwise one between guess and x(1) halves onto [guess, x(1)].
            If Double.Parse(dest) > Double.Parse(str) And Double.Parse(d) < Double.Parse(d2) Or Double.Parse(dest) < Double.Parse(str) And Double.Parse(d) > Double.Parse(d2) Then
                Return numericalSolving(Cpt, c2_x, var, part, rep)
            ElseIf Double.Parse(d) > Double.Parse(d2) And Double.Parse(dest1) < Double.Parse(d1) Or Double.Parse(d) < Double.Parse(d2) And Double.Parse(dest1) > Double.Parse(d1) Then
                Cpt(0) = guess
                Cpt(1) = x(1)
                c2_x = (x(1) + guess) / 2
                Return numericalSolving(Cpt, c2_x, var, part, rep)
            Else

                ' Shifts the history left and appends d, the left side at the guess, which is
                ' converted to Double here.
                For i = 0 To N - 2
                    solvingPrevMidleVal(i) = solvingPrevMidleVal(i + 1)
                Next
                solvingPrevMidleVal(N - 1) = d

                ' Rise-then-fall or fall-then-rise across the four values marks a turning point;
                ' the area guess ± solverInitGuess/100 is then scanned finely, and the search goes
                ' on if nothing is found.
                If (solvingPrevMidleVal(0) < solvingPrevMidleVal(1) And solvingPrevMidleVal(2) > solvingPrevMidleVal(3) Or solvingPrevMidleVal(0) > solvingPrevMidleVal(1) And solvingPrevMidleVal(2) < solvingPrevMidleVal(3)) And (solvingPrevMidleVal(0) <> 0 And solvingPrevMidleVal(2) <> 0) Then
                    Cpt(0) = guess - solverInitGuess / 100
                    Cpt(1) = guess + solverInitGuess / 100
                    c2_x = (Cpt(0) + Cpt(1)) / 2

                    Dim slowAns As String = numericalSolvingSlow(Cpt, var, part)
                    If slowAns <> "NoAns" Then Return slowAns
                End If
            End If

            ' Stepping starts with 200 calls; for example, guess 5 in [0, 10] moves in steps of
            ' 0.05.
            If rep = -1 Then rep = 200
            guess = guess + solverInitGuess / 100

            ' Passing x(1) wraps the guess back to one step above x(0); with a step of 0 the guess
            ' never moves, and the calls simply run out.
            If guess > x(1) Then guess = x(0) + solverInitGuess / 100
            ' After the 200 calls rep reaches 0 and the search reports "NoAns".
            If rep = 0 Then

                Return "NoAns"
            End If
            dest = numericalSolving(x, guess, var, part, rep)
            Return dest
        Else
            Return "NoAns"
        End If

    End Function


    ''' <summary>
    ''' Checks the points from x(0) to x(1) in steps of 0.00001 and returns the first point where
    ''' both sides agree to 5 decimals, converted to a string, or "NoAns".
    ''' </summary>
    Private Function numericalSolvingSlow(ByVal x() As Double, ByVal var As String, ByVal part() As String) As String
        Dim cMain As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Dim sign As String

        Dim dest, dest1 As String
        Dim x1 As Double

        Dim x2 As Double

        x1 = x(0)
        x2 = x(1)

        Dim i As Double
        ' Width 0.1 (guess 5) means about 10001 points with two evaluations each; a Double loop
        ' counter adds rounding to each step.
        For i = x1 To x2 Step 0.00001
            sign = Regex.Replace(part(0), "(?<![a-zA-Z])" & var & "(?![a-zA-Z])", CStr(i))
            cMain.PrepareExpression(sign)
            dest = cMain.Calculate
            sign = Regex.Replace(part(1), "(?<![a-zA-Z])" & var & "(?![a-zA-Z])", CStr(i))
            cMain.clearTemp()
            cMain.PrepareExpression(sign)

            dest1 = cMain.Calculate

            ' A point where either side is undefined is passed over.
            If dest <> "er" And dest1 <> "er" AndAlso Math.Round(Double.Parse(dest), 5) = Math.Round(Double.Parse(dest1), 5) Then
                Return i
            End If

        Next
        Return "NoAns"

    End Function

    ''' <summary>
    ''' Returns rows of (factor, exponent, operator before the factor) for the top-level "*" and "/"
    ''' of expression; row 0 has no operator, and the rows after the last factor stay empty.
    ''' </summary>
    Private Shared Function doProducts(ByVal expression As String) As String(,)
        Dim foundFinished As Boolean
        Dim index, xxx, position As Integer
        Dim oldIndex2 As Integer
        Dim expression2 As New CalcEngine(degrees, False, mem, float, decimalSeparator)

        Dim theSmallestOne As Double
        Dim expArr(1000, 2) As String

        Dim partIndex As Integer = 0
        Dim searchStart As Integer
        Dim y2 As Integer
        Dim yyy As Integer
        Dim lowestop As Double
        Dim ik, surfaceIndex, lastClose, closeIndex As Integer

        Dim ExpressionParts(100, 2) As String

        surfaceIndex = 1
        searchStart = 1
        oldIndex2 = 1
        expression2.PrepareExpression(expression)

        theSmallestOne = 0
        ' theSmallestOne ends as the column-1 value of the last c001c entry; it becomes the
        ' smallest c002c value only when no c001c entry follows that entry.
        For yyy = 0 To expression2.getNumberOfOperators() - 1
            If expression2.GetOperators(yyy, 0) = "c001c" Or (expression2.GetOperators(yyy, 0) = "c002c" And (expression2.GetOperators(yyy, 1) < theSmallestOne Or theSmallestOne = 0)) Then
                theSmallestOne = expression2.GetOperators(yyy, 1)   'index containing the smallest ')' character from c002 or '(' from c001
            End If
        Next

        ' lowestop is the smallest column-1 value among entries with a non-empty column 2,
        ' starting from entry 0.
        lowestop = expression2.GetOperators(0, 1)
        For y2 = 0 To expression2.getNumberOfOperators() - 1
            If expression2.GetOperators(y2, 2) <> "" And expression2.GetOperators(y2, 1) < lowestop Then lowestop = expression2.GetOperators(y2, 1)
        Next
        ' When lowestop is below theSmallestOne, a value of 1 or more retries with "1*" in front,
        ' and anything smaller returns the whole expression as one factor with exponent 1.
        If lowestop < theSmallestOne Then
            If lowestop >= 1 Then
                Return doProducts("1*" & expression)
            Else
                expArr(0, 0) = expression
                expArr(0, 1) = 1
                Return expArr
            End If
        End If

        ' Collects the c001c and c002c entries in their unordered sequence; partIndex walks
        ' them, one per "*" or "/" found.
        Dim cxx As Integer = 0
        For y2 = 0 To expression2.getNumberOfOperators() - 1
            If expression2.GetUnorderedOperators(y2, 0) = "c001c" Or expression2.GetUnorderedOperators(y2, 0) = "c002c" Then
                ExpressionParts(cxx, 0) = expression2.GetUnorderedOperators(y2, 0)
                ExpressionParts(cxx, 1) = expression2.GetUnorderedOperators(y2, 1)
                ExpressionParts(cxx, 2) = expression2.GetUnorderedOperators(y2, 2)
                cxx = cxx + 1
            End If
        Next

        Do
            index = InStr(searchStart, expression, "*")
            position = InStr(searchStart, expression, "/")

            ' A "*" splits only when it comes before the next "/" and its matching part has the
            ' theSmallestOne value; the "*" is stored on the next row as that factor's operator.
            If (index > 0 And (index < position Or position = 0)) And ExpressionParts(partIndex, 1) = theSmallestOne Then
                expArr(xxx, 0) = Mid(expression, oldIndex2, (index - oldIndex2))
                oldIndex2 = index + 1
                expArr(xxx + 1, 2) = "*"
                xxx = xxx + 1
            End If

            If (position > 0 And (position < index Or index = 0)) And ExpressionParts(partIndex, 1) = theSmallestOne Then
                expArr(xxx, 0) = Mid(expression, oldIndex2, (position - oldIndex2))
                oldIndex2 = position + 1
                expArr(xxx + 1, 2) = "/"
                xxx = xxx + 1
            End If

            ' With no operator left, the rest of the string from oldIndex2 becomes the last factor
            ' and the loop ends.
            If index = 0 And position = 0 Then
                expArr(xxx, 0) = Right(expression, Len(expression) - oldIndex2 + 1)
                xxx = xxx + 1
                foundFinished = True
            End If

            ' searchStart moves past the nearer operator even when it did not split, so operators
            ' at other levels stay inside their factor.
            If (index > 0 And (index < position Or position = 0)) Then searchStart = index + 1
            If (position > 0 And (position < index Or index = 0)) Then searchStart = position + 1

            partIndex = partIndex + 1

        Loop While Not foundFinished

        ' The exponent is split off each factor; a missing "^" gives exponent "1".
        For ik = 0 To xxx - 1

            surfaceIndex = 1
            Do While surfaceIndex <> 0
                If Not Left(expArr(ik, 0), 1) = "(" Then
                    surfaceIndex = InStr(surfaceIndex, expArr(ik, 0), "^")
                Else
                    ' Finds the last ")" (lastClose stays 1 if none), so for "(x+1)^3" the "^" is
                    ' searched after it and the base stays "(x+1)".
                    closeIndex = 1
                    Do While closeIndex <> 0
                        lastClose = closeIndex
                        closeIndex = InStr(closeIndex + 1, expArr(ik, 0), ")")
                    Loop
                    surfaceIndex = InStr(lastClose, expArr(ik, 0), "^")
                End If

                ' Everything after the "^" is the exponent: "x^2" gives base "x" and exponent "2";
                ' setting surfaceIndex to 0 means the loop body runs once.
                If surfaceIndex > 0 Then
                    expArr(ik, 1) = Mid(expArr(ik, 0), surfaceIndex + 1)
                    ' Replace removes every occurrence of "^" followed by the exponent text, not
                    ' only the one that was found.
                    expArr(ik, 0) = Replace(expArr(ik, 0), "^" & expArr(ik, 1), "")
                    surfaceIndex = surfaceIndex + 1

                    surfaceIndex = 0
                Else
                    expArr(ik, 1) = "1"
                End If
            Loop

            ' Drops brackets left over from splitting inside a group: "(a*b^2)" yields "(a", which
            ' becomes "a", and "b" with exponent "2)", which becomes "2"; "(a*b)" yields "b)", which
            ' becomes "b".
            If (Left(expArr(ik, 0), 1) = "(") And Not Right(expArr(ik, 0), 1) = ")" Then
                expArr(ik, 0) = Mid(expArr(ik, 0), 2)
            End If
            If InStr(expArr(ik, 0), "(") = 0 And Right(expArr(ik, 0), 1) = ")" Then expArr(ik, 0) = Left(expArr(ik, 0), Len(expArr(ik, 0)) - 1)
            If Not Left(expArr(ik, 1), 1) = "(" And Right(expArr(ik, 1), 1) = ")" Then expArr(ik, 1) = Left(expArr(ik, 1), Len(expArr(ik, 1)) - 1)


        Next
        Return expArr

    End Function

End Class
