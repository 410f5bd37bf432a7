Partial Public Class CalcEngine
#Region "Initialize"
    ''' <summary>
    ''' Checks characters only, not format: any mix of digits, "e", "E", "-", "." and "," passes,
    ''' and an empty string returns True because the loop never runs.
    ''' </summary>
    Private Function isDecimalNumber(ByVal num As String) As Boolean
        If num = "NaN" Then Return True

        For i As Integer = 0 To Len(num) - 1
            If num.Substring(i, 1) <> "e" And num.Substring(i, 1) <> "E" And num.Substring(i, 1) <> "-" And num.Substring(i, 1) <> "." And num.Substring(i, 1) <> "," And num.Substring(i, 1) <> "0" And num.Substring(i, 1) <> "1" And num.Substring(i, 1) <> "2" And num.Substring(i, 1) <> "3" And num.Substring(i, 1) <> "4" And num.Substring(i, 1) <> "5" And num.Substring(i, 1) <> "6" And num.Substring(i, 1) <> "7" And num.Substring(i, 1) <> "8" And num.Substring(i, 1) <> "9" Then
                Return False
            End If
        Next
        Return True
    End Function
    Public Sub clearTemp()
        ' Clears rows 0 to 100, so nm and Operators must hold at least 101 rows or this throws.
        For i As Object = 0 To 100
            nm(i) = ""
            Operators(i, 0) = ""
            Operators(i, 1) = ""
            Operators(i, 2) = ""
        Next
    End Sub
    Function getplotExpr()
        Return plotExpression
    End Function

#End Region
#Region "Extract Numbers"
    ''' <summary>
    ''' Makes implicit products explicit, e.g. "2x" becomes "2*x" and ")(" becomes ")*(". It must
    ''' run before "*" is coded as c001c.
    ''' </summary>
    Private Function varMultReplace(ByVal expression As String)
        expression = Replace(expression, ")(", ")*(")
        expression = Replace(expression, "1x", "1*x")
        expression = Replace(expression, "2x", "2*x")
        expression = Replace(expression, "3x", "3*x")
        expression = Replace(expression, "4x", "4*x")
        expression = Replace(expression, "5x", "5*x")
        expression = Replace(expression, "6x", "6*x")
        expression = Replace(expression, "7x", "7*x")
        expression = Replace(expression, "8x", "8*x")
        expression = Replace(expression, "9x", "9*x")
        expression = Replace(expression, "0x", "0*x")
        expression = Replace(expression, "pix", "pi*x")
        expression = Replace(expression, "x(", "x*(")
        expression = Replace(expression, "1t", "1*t")
        expression = Replace(expression, "2t", "2*t")
        expression = Replace(expression, "3t", "3*t")
        expression = Replace(expression, "4t", "4*t")
        expression = Replace(expression, "5t", "5*t")
        expression = Replace(expression, "6t", "6*t")
        expression = Replace(expression, "7t", "7*t")
        expression = Replace(expression, "8t", "8*t")
        expression = Replace(expression, "9t", "9*t")
        expression = Replace(expression, "0t", "0*t")
        expression = Replace(expression, "pit", "pi*t")
        expression = Replace(expression, "t(", "t*(")
        ' Function names that end in t or x keep their bracket.
        expression = Replace(expression, "cbrt*(", "cbrt(")
        expression = Replace(expression, "cot*(", "cot(")
        expression = Replace(expression, "plot*(", "plot(")
        expression = Replace(expression, "clt*(", "clt(")
        expression = Replace(expression, "max*(", "max(")

        Return expression
    End Function
    Public Sub PrepareExpression(ByVal text_from_user As String)
        'Step 1: replace confusing characters
        text_from_user = Replace(text_from_user, vbCrLf, "")
        text_from_user = text_from_user.TrimStart()
        ' Saved before any rewriting, so the named functions read their arguments as typed.
        OriginalExpression = text_from_user
        ' The input must not be empty, since Substring(0, 1) throws on an empty string. A leading
        ' operator continues from the last answer, e.g. "+5" with last answer 3 becomes "3+5".
        If (text_from_user.Substring(0, 1) = "+" Or text_from_user.Substring(0, 1) = "*" Or text_from_user.Substring(0, 1) = "/" Or text_from_user.Substring(0, 1) = "^") Then text_from_user = mem.lastAnswer & text_from_user
        text_from_user = Replace(text_from_user, CalcEngine.decimalSeparator, My.Computer.Info.InstalledUICulture.NumberFormat.NumberDecimalSeparator)
        'makes all letters lower case
        text_from_user = text_from_user.ToLower
        ' Runs after ToLower so "2X" is also split into "2*x".
        text_from_user = varMultReplace(text_from_user)
        'replaces minus (-) that will mark the beggining of a negative number with the letter "m"
        'replaces minus that will mark that the next will be a negative number with the parenthesis around with 1*(-5)
        ' After a "/" the sign divides, so the written order gives a/(-1*b) as a/-1/b.
        text_from_user = Replace(text_from_user, "/-(", "/-1c002c(")
        text_from_user = Replace(text_from_user, "-(", "-1c001c(")
        ' Protects the minus in an exponent such as "1e-5" from being coded as subtraction further
        ' down; "en" is turned back into "E-" at the end. Only an "e" after a digit or a decimal
        ' point is an exponent; any other "e-" is the constant or a name before a subtraction.
        For Each d As Char In "0123456789."
            text_from_user = Replace(text_from_user, d & "e-", d & "en")
        Next

        'replaces the minus before a bracket with a negative 1 and multiply and minuses before other characters
        'if script fails check if it cause any residual negative numbers with no 1 or not wanted 1's and the corresponding multiplication sisgn 
        text_from_user = Replace(text_from_user, "(-", "(m")
        text_from_user = Replace(text_from_user, "*-", "*m")
        text_from_user = Replace(text_from_user, "/-", "/m")
        text_from_user = Replace(text_from_user, "+-", "+m")
        ' "a--b" keeps the first minus as subtraction and makes the second one a sign.
        text_from_user = Replace(text_from_user, "--", "-m")
        text_from_user = Replace(text_from_user, "^-", "^m")
        text_from_user = Replace(text_from_user, "=-", "=m")
        text_from_user = Replace(text_from_user, "<-", "<m")
        text_from_user = Replace(text_from_user, ">-", ">m")
        text_from_user = Replace(text_from_user, "sin-", "sinm")
        text_from_user = Replace(text_from_user, "cos-", "cosm")
        text_from_user = Replace(text_from_user, "tan-", "tanm")
        text_from_user = Replace(text_from_user, "cot-", "cotm")
        text_from_user = Replace(text_from_user, "csc-", "cscm")
        text_from_user = Replace(text_from_user, "sec-", "secm")
        text_from_user = Replace(text_from_user, "sinh-", "sinhm")
        text_from_user = Replace(text_from_user, "cosh-", "coshm")
        text_from_user = Replace(text_from_user, "tanh-", "tanhm")
        text_from_user = Replace(text_from_user, "coth-", "cothm")
        text_from_user = Replace(text_from_user, "csch-", "cschm")
        text_from_user = Replace(text_from_user, "sech-", "sechm")
        'replaces binary and binary negative numbers with a number 20 and 21
        text_from_user = Replace(text_from_user, "bn+", "c020c")
        text_from_user = Replace(text_from_user, "bn-", "c021c")
        text_from_user = Replace(text_from_user, "bn*", "c022c")
        text_from_user = Replace(text_from_user, "bn/", "c023c")
        text_from_user = Replace(text_from_user, "bn^", "c024c")

        'replace operators with a simbol and 2 numbers around it
        'c001 = *   c002 = /   c003 = +  c004 = -binary  c005 = ^
        text_from_user = Replace(text_from_user, "*", "c001c")
        text_from_user = Replace(text_from_user, "/", "c002c")
        text_from_user = Replace(text_from_user, "+", "c003c")
        text_from_user = Replace(text_from_user, "^", "c005c")
        ' After a "/", also behind a sign "m", a name coded as 1/f or 1*f takes the other operator,
        ' so the written order gives a/(1/f) as a/1*f and a/(1*f) as a/1/f.
        For Each f As String In {"coth 1c001c1c030c", "sech 1c001c1c029c", "csch 1c001c1c028c", "sec 1c001c1c010c", "csc 1c001c1c011c", "cot 1c001c1c015c", "arccsc 1c002c1c031c", "arcsec 1c002c1c032c", "arccot 1c002c1c033c"}
            text_from_user = Replace(text_from_user, "c002c" & Split(f)(0), "c002c" & Split(f)(1))
            text_from_user = Replace(text_from_user, "c002cm" & Split(f)(0), "c002cm" & Split(f)(1))
        Next

        'Step 2.5
        'replaces the temp negative inverse hyperbolic functions after 2 but before 3, replace the long name before the short name
        'replaces negative inverse hyperbolic functions, replace the long name before the short name
        text_from_user = Replace(text_from_user, "-coth", "-1c002c1c030c")
        ' Hyperbolic names go before the plain trig names, or "cosh" would be caught by "cos".
        ' Reciprocals are coded as a division, e.g. "coth" becomes 1/tanh as "1c002c1c030c".
        text_from_user = Replace(text_from_user, "-sech", "-1c002c1c029c")
        text_from_user = Replace(text_from_user, "-csch", "-1c002c1c028c")

        'replaces temp non-negative hyperbolic functions, replace the long name before the short name
        text_from_user = Replace(text_from_user, "-cosh", "-1c001c1c029c")
        text_from_user = Replace(text_from_user, "-sinh", "-1c001c1c028c")
        text_from_user = Replace(text_from_user, "-tanh", "-1c001c1c030c")
        text_from_user = Replace(text_from_user, "cosh", "1c029c")
        text_from_user = Replace(text_from_user, "sinh", "1c028c")
        text_from_user = Replace(text_from_user, "tanh", "1c030c")
        text_from_user = Replace(text_from_user, "coth", "1c002c1c030c")
        text_from_user = Replace(text_from_user, "sech", "1c002c1c029c")
        text_from_user = Replace(text_from_user, "csch", "1c002c1c028c")

        'replaces the temp negative trigonometric functions, replace the long name before the short name
        text_from_user = Replace(text_from_user, "-sqr", "-1c001c1c006c")
        text_from_user = Replace(text_from_user, "-cbrt", "-1c001c1c037c")
        text_from_user = Replace(text_from_user, "-cos", "-1c001c1c010c")
        text_from_user = Replace(text_from_user, "-sin", "-1c001c1c011c")
        text_from_user = Replace(text_from_user, "-tan", "-1c001c1c015c")
        text_from_user = Replace(text_from_user, "-cot", "-1c002c1c015c")
        text_from_user = Replace(text_from_user, "-sec", "-1c002c1c010c")
        text_from_user = Replace(text_from_user, "-csc", "-1c002c1c011c")




        text_from_user = Replace(text_from_user, "plot", "1c016c")
        text_from_user = Replace(text_from_user, "appintegral", "1c017c")
        text_from_user = Replace(text_from_user, "enclosedarea", "1c043c")
        text_from_user = Replace(text_from_user, "appderivative", "1c034c")
        text_from_user = Replace(text_from_user, "clt", "1c026c")
        text_from_user = Replace(text_from_user, "rop", "1c027c")
        text_from_user = Replace(text_from_user, "simplify", "1c035c")
        text_from_user = Replace(text_from_user, "primefactors", "1c036c")
        text_from_user = Replace(text_from_user, "min", "1c038c")
        text_from_user = Replace(text_from_user, "max", "1c039c")
        text_from_user = Replace(text_from_user, "average", "1c040c")
        text_from_user = Replace(text_from_user, "solve", "1c041c")
        text_from_user = Replace(text_from_user, "addmem", "1c042c")
        text_from_user = Replace(text_from_user, "cancel", "1c044c")
        text_from_user = Replace(text_from_user, "addfractions", "1c051c")
        ' The two-character comparisons go before ">" and "<", otherwise ">=" would be split.
        text_from_user = Replace(text_from_user, ">=", "c049c")
        text_from_user = Replace(text_from_user, "<=", "c050c")
        text_from_user = Replace(text_from_user, ">", "c045c")
        text_from_user = Replace(text_from_user, "<", "c046c")
        text_from_user = Replace(text_from_user, "==", "c047c")
        text_from_user = Replace(text_from_user, "!=", "c048c")

        'replaces negative inverse trig functions after functions with letter, but before replacing the function without negative
        text_from_user = Replace(text_from_user, "-arcsin", "-1c001c1c012c")
        text_from_user = Replace(text_from_user, "-arccos", "-1c001c1c013c")
        text_from_user = Replace(text_from_user, "-arctan", "-1c001c1c014c")
        text_from_user = Replace(text_from_user, "-arccsc", "-1c001c1c031c")
        text_from_user = Replace(text_from_user, "-arcsec", "-1c001c1c032c")
        text_from_user = Replace(text_from_user, "-arccot", "-1c001c1c033c")
        'replaces inverse trig functions that dont start with the letter "a", and replaces the long name before the short name
        text_from_user = Replace(text_from_user, "arccsc", "1c001c1c031c")
        text_from_user = Replace(text_from_user, "arcsec", "1c001c1c032c")
        text_from_user = Replace(text_from_user, "arccot", "1c001c1c033c")


        'replaces negative functions not inverse trig or hyperbolic(Absolute,log,ln,factorial), replaces the long name before the short name
        text_from_user = Replace(text_from_user, "-abs", "-1c001c1c007c")
        text_from_user = Replace(text_from_user, "-log[", "-1c001c")
        text_from_user = Replace(text_from_user, "c002cmlog[", "c002cm1c002c")
        text_from_user = Replace(text_from_user, "mlog[", "m1c001c")
        text_from_user = Replace(text_from_user, "-ln", "-1c001c1c018c")
        text_from_user = Replace(text_from_user, "-!", "-1c001cc008c1")
        ' A minus that starts the text is a sign: only it becomes "m", once the rules above have seen it.
        If InStr(1, text_from_user, "-") = 1 Then text_from_user = Replace(text_from_user, "-", "m", 1, 1)

        'replaces inverse trig functions that dont start with the letter "a", and replaces the long name before the short name
        text_from_user = Replace(text_from_user, "arcsin", "1c012c")
        text_from_user = Replace(text_from_user, "arccos", "1c013c")
        text_from_user = Replace(text_from_user, "arctan", "1c014c")


        'rest of trigonometric and other functions last, replace the long name before the short name
        text_from_user = Replace(text_from_user, "sqr", "1c006c")
        text_from_user = Replace(text_from_user, "cbrt", "1c037c")
        text_from_user = Replace(text_from_user, "cos", "1c010c")
        text_from_user = Replace(text_from_user, "sin", "1c011c")
        text_from_user = Replace(text_from_user, "sec", "1c002c1c010c")
        text_from_user = Replace(text_from_user, "csc", "1c002c1c011c")
        text_from_user = Replace(text_from_user, "tan", "1c015c")
        text_from_user = Replace(text_from_user, "cot", "1c002c1c015c")
        text_from_user = Replace(text_from_user, "abs", "1c007c")
        text_from_user = Replace(text_from_user, "log[", "")
        text_from_user = Replace(text_from_user, "ln", "1c018c")
        ' "]" closes a log base.
        text_from_user = Replace(text_from_user, "]", "c009c")


        ' Factorial is postfix, so it gets a dummy right operand 1, e.g. "5!" becomes "5c008c1".
        text_from_user = Replace(text_from_user, "!", "c008c1")


        'converts all the other minus '-' to operator, that will be the subtraction binary operator
        text_from_user = Replace(text_from_user, "-", "c004c")
        ' A sign before a function or a variable becomes -1 times it, as the rules for "-sin" and the
        ' like do: the function's placeholder stays 1, and the variable keeps a slot of its own.
        ' After a "/" it is -1 divided by, so the written order gives a/(-1*f) as a/-1/f.
        For Each f As String In {"1c006c", "1c007c", "1c010c", "1c011c", "1c012c", "1c013c", "1c014c", "1c015c", "1c018c", "1c028c", "1c029c", "1c030c", "1c037c"}
            text_from_user = Replace(text_from_user, "c002cm" & f, "c002cm1c002c" & f)
            text_from_user = Replace(text_from_user, "m" & f, "m1c001c" & f)
        Next
        For p As Integer = Len(text_from_user) - 1 To 1 Step -1
            If Mid(text_from_user, p, 1) = "m" And AllowedLetterForVariable(Mid(text_from_user, p + 1, 1)) Then text_from_user = Left(text_from_user, p) & If(Right(Left(text_from_user, p - 1), 5) = "c002c", "1c002c", "1c001c") & Mid(text_from_user, p + 1)
        Next
        'Return the minus 'm' symbol to a minus symbol
        text_from_user = Replace(text_from_user, "m", "-")
        'Return the negative exponent symbol
        text_from_user = Replace(text_from_user, "en", "E-")
        ' An input with no operator at all gets "+0" appended, e.g. "5" becomes "5c003c0", so the
        ' next step always receives at least one operator.
        If Not text_from_user Like "*c0##c*" Then text_from_user = text_from_user + "c003c0"
        'Replace the last answer to the respective number

        text_from_user = Replace(text_from_user, "ans", mem.LastMem())

        'Replace the memories to they numbers
        If Not mem.Equals(Nothing) Then
            For i = 0 To mem.getLastMemIndex - 1
                ' Names are lowercased to match the lowercased text.
                text_from_user = Replace(text_from_user, mem.getName(i).ToLower, mem.getMemory(i))
            Next
        End If

        prepareStep2(text_from_user)

    End Sub

#End Region
#Region "Calculate"
#End Region

#Region "Prepare correct input"

#End Region
End Class
