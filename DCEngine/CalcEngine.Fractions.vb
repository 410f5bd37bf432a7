' Rewrites algebraic expression text inside the calculator engine: it splits an expression into
' factors or fractions, merges and cancels like factors, multiplies and adds fractions
' symbolically, and turns powers into repeated products. Most methods take the string tables from
' doProducts and DoSums, where each row holds a factor or summand with its exponent or sign and an
' operator. They edit those rows and then rebuild text by joining each base, its exponent and the
' next row's operator, dropping exponents of 1. The splitting methods build a second CalcEngine,
' call PrepareExpression on it and read its operator lists to find the lowest-valued operators,
' where the text is cut. FractionTerm objects carry numerator and denominator between these steps,
' and ROP feeds the split products pairwise through multiplyTerms.
Imports DCMemory
Imports System.Math

Partial Public Class CalcEngine

#Region "Calc Engine"

#Region "Fields"

#Region "public Fields"

#Region "Result"
#End Region

#Region "Errors"
#End Region
#End Region

#Region "private Fields"
    Private previousDivisor As Double
#End Region

#End Region

#Region "Methods"

#Region "Errors"

    ''' <summary>
    ''' Merges factors with the same base within one product by combining their exponents with CLT,
    ''' and returns the rebuilt text; for "x^2*y*x^3" the two x rows become one row with exponent
    ''' CLT("2+3"), followed by y with its exponent of 1 dropped.
    ''' </summary>
    Private Function MLT(ByRef expression As String) As String
        Dim a As Integer
        Dim newExpression As String
        Dim exponentExpression As String = ""
        Dim unorderedProducts(1000, 2) As String
        ' The table returned by doProducts replaces the array declared above, so its size is set
        ' by doProducts.
        unorderedProducts = doProducts(expression)
        Dim i As Integer = 0
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        ' Rows end at the first empty base. The count i is not lowered by merges, so later loops
        ' also visit the emptied rows at the tail, and the non-empty checks skip them.
        Do While unorderedProducts(i, 0) <> ""
            i += 1
        Loop
        For k = 0 To i - 1
            For l = 0 To i - 1
                If (k <> l) Then
                    If (unorderedProducts(k, 0) = unorderedProducts(l, 0)) And ((unorderedProducts(k, 0) <> "") And (unorderedProducts(l, 0) <> "")) Then
                        ' Column 2 holds the operator written before that factor, and the
                        ' merged row keeps row k's. The same operator before both adds the
                        ' exponents and different ones subtract them, so "x^2*x^3" gives
                        ' CLT("2+3"), "x^5/x^2" gives CLT("5-2") and "y/x*x" gives CLT("1-1").
                        If (unorderedProducts(l, 2) = "/") = (unorderedProducts(k, 2) = "/") Then
                            exponentExpression = unorderedProducts(k, 1) & "+" & unorderedProducts(l, 1)
                        Else
                            exponentExpression = unorderedProducts(k, 1) & "-" & unorderedProducts(l, 1)
                        End If
                        unorderedProducts(k, 1) = CLT(exponentExpression)
                        ' Removing row l shifts every later row up one place and clears the row it
                        ' came from; at m = i - 1 this reads row i, the empty row that ended the
                        ' count, so the table stays terminated by an empty base.
                        For m = l To i - 1
                            unorderedProducts(m, 0) = unorderedProducts(m + 1, 0)
                            unorderedProducts(m, 1) = unorderedProducts(m + 1, 1)
                            unorderedProducts(m, 2) = unorderedProducts(m + 1, 2)
                            unorderedProducts(m + 1, 0) = ""
                            unorderedProducts(m + 1, 1) = ""
                            unorderedProducts(m + 1, 2) = ""
                        Next
                        ' The row moved up into l is compared on the next pass.
                        l -= 1
                    End If
                End If
            Next
        Next

        For l = 0 To i - 1
            If unorderedProducts(l, 0) <> "" Then
                ' Each factor is followed by the operator stored in the next row, so the last
                ' factor takes the empty operator of the terminating row and the text ends without
                ' a trailing sign.
                newExpression &= unorderedProducts(l, 0) + "^" + unorderedProducts(l, 1) + unorderedProducts(l + 1, 2)
            End If
        Next
        ' Exponent 1 is not written, so "x^1*y^2" becomes "x*y^2", while "x^12" stays.
        newExpression = Regex.Replace(newExpression, "\^1(?![0-9.,])", "")
        ' A leading factor of 1 is dropped, so "1*y^2" becomes "y^2"; a 1 at any other position
        ' stays.
        a = InStr(1, newExpression, "1*")
        If a = 1 Then
            newExpression = Mid(newExpression, 3)
        End If
        MLT = newExpression
    End Function

    ''' <summary>
    ''' Splits an expression into the parts between those "/" signs whose "c002c" operator entry has
    ''' the lowest value, with the parts in column 0 and a "/" in column 1 of each part that follows
    ''' a cut. If some operator has a lower value than every "c002c" entry, the whole expression
    ''' comes back unsplit in row 0.
    ''' </summary>
    Private Shared Function getDevisions(ByRef expression As String) As String(,)
        Dim minOperator As Double
        Dim minOperatorNOP As Double
        Dim unorderedDevsions As Integer
        ' The method is Shared and has no instance, so a separate engine is built from the shared
        ' settings and only its operator tables are read.
        Dim operatorcalc As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Dim breaked As Boolean
        Dim devidedExpression(1000, 1) As String
        Dim count As Integer = 0
        Dim unorderedDevs(100, 2) As String
        Dim lowerindex As Integer = 1
        Dim lowerindexdevs As Integer = 1
        Dim upperindex As Integer
        Dim supp As Integer
        operatorcalc.PrepareExpression(expression)
        minOperatorNOP = 0
        minOperator = 0
        ' minOperator starts at 0, which the test treats as no value found yet.
        For i As Integer = 0 To operatorcalc.getNumberOfOperators - 1
            If ((operatorcalc.GetOperators(i, 0) = "c002c") And ((CDbl(operatorcalc.GetOperators(i, 1)) < minOperator) Or (minOperator = 0))) Then minOperator = CDbl(operatorcalc.GetOperators(i, 1))
        Next
        For i As Integer = 0 To operatorcalc.getNumberOfOperators - 1
            Debug.Print(operatorcalc.GetOperators(i, 0))
            If ((CDbl(operatorcalc.GetOperators(i, 1)) < minOperatorNOP) Or (minOperatorNOP = 0)) Then minOperatorNOP = CDbl(operatorcalc.GetOperators(i, 1))
        Next
        ' Row 0 then holds the whole expression and all other rows stay empty, so the caller sees
        ' one part.
        If (minOperatorNOP < minOperator) And (minOperatorNOP <> 0) Then
            devidedExpression(0, 0) = expression
            Return devidedExpression
        End If
        unorderedDevsions = 0
        ' The "c002c" entries are copied in the order GetUnorderedOperators lists them. The loop
        ' below pairs the n-th "/" found in the text with the n-th copied entry, so both must list
        ' the divisions in the same order.
        For y As Integer = 0 To operatorcalc.getNumberOfOperators - 1
            If (operatorcalc.GetUnorderedOperators(y, 0) = "c002c") Then
                unorderedDevs(unorderedDevsions, 0) = operatorcalc.GetUnorderedOperators(y, 0)
                unorderedDevs(unorderedDevsions, 1) = operatorcalc.GetUnorderedOperators(y, 1)
                unorderedDevs(unorderedDevsions, 2) = operatorcalc.GetUnorderedOperators(y, 2)
                unorderedDevsions = unorderedDevsions + 1
            End If
        Next
        Do While breaked = False
            supp = InStr(lowerindex, expression, "/")
            ' Only a "/" whose paired entry has the lowest value cuts the text; any other "/"
            ' stays inside the current part because lowerindexdevs does not move. For "a/b/c/d"
            ' with entry values 1, 2, 1 the parts are "a", "b/c" and "d".
            If ((supp > 0) And (CDbl(unorderedDevs(count, 1)) = minOperator)) Then
                devidedExpression(upperindex, 0) = Mid(expression, lowerindexdevs, supp - lowerindexdevs)
                lowerindexdevs = supp + 1
                ' The "/" marker goes on the next row, which will hold the part after the cut, so
                ' row 0 never gets a marker.
                devidedExpression(upperindex + 1, 1) = "/"
                upperindex = upperindex + 1
            End If
            ' When no "/" is left, the text after the last cut becomes the final part and the loop
            ' ends; with no cuts this is the whole expression.
            If supp = 0 Then
                devidedExpression(upperindex, 0) = Right(expression, Len(expression) - lowerindexdevs + 1)
                upperindex = upperindex + 1
                breaked = True
            End If
            count = count + 1
            If supp > 0 Then lowerindex = supp + 1
        Loop
        getDevisions = devidedExpression
    End Function

    ''' <summary>
    ''' Shows in a message box the result of cancelling a fraction given as text.
    ''' </summary>
    Public Sub doTestCancel(expression As String)
        Dim term1 As New CalcEngine.FractionTerm
        term1.setTerm(expression)
        MsgBox(Cancel(term1).getTerm)
    End Sub


    ''' <summary>
    ''' Shows in a message box the sum of two fractions given as text, or their difference when
    ''' subtraction is True, as built by AddFractions without further simplification.
    ''' </summary>
    Public Sub doTestaddFractions(expression1 As String, expression2 As String, subtraction As Boolean)
        Dim term1 As New CalcEngine.FractionTerm
        Dim term2 As New CalcEngine.FractionTerm
        term1.setTerm(expression1)
        term2.setTerm(expression2)
        MsgBox(AddFractions(term1, term2, subtraction).getTerm)
    End Sub

    ''' <summary>
    ''' Cancels Faktors of operatores with the form: 'x/y': Removes number specified in y from x if both are same number and the exponents of x and y are m and n with m > n: Removes y^n from x^m, output: x^(m-n)/1
    ''' </summary>
    ''' <param name="term1"></param>
    ''' <returns>FractionTerm: Cancelled term</returns>
    ''' <remarks></remarks>
    Private Function Cancel(term1 As CalcEngine.FractionTerm) As CalcEngine.FractionTerm
        Dim numerator As String = term1.getNumerator
        Dim denumerator As String = term1.getDenumerator
        Dim mydenumeratorProdukts(,) As String
        Dim mynumeratorProdukts(,) As String
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim a As Integer
        ' Each numerator factor is compared with every denominator factor. For equal bases, only
        ' the exponent difference is kept on the side with the larger exponent, and the other
        ' factor becomes "1" with exponent "1".
        mynumeratorProdukts = doProducts(numerator)
        mydenumeratorProdukts = doProducts(denumerator)
        Do While mynumeratorProdukts(x, 0) <> ""
            y = 0
            Do While mydenumeratorProdukts(y, 0) <> ""
                If mynumeratorProdukts(x, 0) = mydenumeratorProdukts(y, 0) Then
                    ' Exponents must be integer text, since Integer.Parse throws otherwise. For
                    ' "x^5*y" over "x^2" the numerator keeps x with exponent 3 and y, and the
                    ' denominator row becomes 1 with exponent 1.
                    If Integer.Parse(mynumeratorProdukts(x, 1)) < Integer.Parse(mydenumeratorProdukts(y, 1)) Then
                        mydenumeratorProdukts(y, 1) = Integer.Parse(mydenumeratorProdukts(y, 1)) - Integer.Parse(mynumeratorProdukts(x, 1))
                        mynumeratorProdukts(x, 0) = "1"
                        mynumeratorProdukts(x, 1) = "1"
                    ElseIf Integer.Parse(mynumeratorProdukts(x, 1)) = Integer.Parse(mydenumeratorProdukts(y, 1)) Then
                        mynumeratorProdukts(x, 0) = "1"
                        mynumeratorProdukts(x, 1) = "1"
                        mydenumeratorProdukts(y, 0) = "1"
                        mydenumeratorProdukts(y, 1) = "1"
                    ElseIf Integer.Parse(mynumeratorProdukts(x, 1)) > Integer.Parse(mydenumeratorProdukts(y, 1)) Then
                        mynumeratorProdukts(x, 1) = Integer.Parse(mynumeratorProdukts(x, 1)) - Integer.Parse(mydenumeratorProdukts(y, 1))
                        mydenumeratorProdukts(y, 0) = "1"
                        mydenumeratorProdukts(y, 1) = "1"
                    End If
                End If
                y = y + 1
            Loop
            x = x + 1
        Loop
        numerator = String.Empty
        denumerator = String.Empty

        x = 0
        Do While mynumeratorProdukts(x, 0) <> ""
            ' Each base is written with its exponent and the next row's operator, so the rows x
            ' with exponent 3 and y with exponent 1 give "x^3*y^1", which the exponent-1 removal
            ' turns into "x^3*y".
            numerator = numerator + mynumeratorProdukts(x, 0) + "^" + mynumeratorProdukts(x, 1) + mynumeratorProdukts(x + 1, 2)
            x = x + 1
        Loop
        numerator = Regex.Replace(numerator, "\^1(?![0-9.,])", "")
        x = 0
        Do While mydenumeratorProdukts(x, 0) <> ""
            denumerator = denumerator + mydenumeratorProdukts(x, 0) + "^" + mydenumeratorProdukts(x, 1) + mydenumeratorProdukts(x + 1, 2)
            x = x + 1
        Loop
        denumerator = Regex.Replace(denumerator, "\^1(?![0-9.,])", "")

        ' A factor cancelled at the front leaves a leading "1*", which is cut here. A part reduced
        ' to just "1" keeps it, so "x^3/x^5" comes out as "1/x^2".
        a = InStr(numerator, "1*")
        If a = 1 Then numerator = Mid(numerator, 3)
        a = InStr(denumerator, "1*")
        If a = 1 Then denumerator = Mid(denumerator, 3)
        Dim returnterm As New CalcEngine.FractionTerm
        ' The denominator is written even when it is "1", so the earlier example returns
        ' "x^3*y/1"; the trailing "/1" is not removed here.
        returnterm.setTerm(numerator + "/" + denumerator)
        Return returnterm
    End Function

    ''' <summary>
    ''' Multiplies two fraction terms by expanding every numerator summand of term1 against every
    ''' numerator summand of term2, and the same for denominators, combining each pair with MLT. The
    ''' expanded texts are simplified with CLT, split again with DoSums and stored back into term1,
    ''' which is also the returned object.
    ''' </summary>
    Private Function multiplyTerms(term1 As CalcEngine.FractionTerm, term2 As CalcEngine.FractionTerm) As CalcEngine.FractionTerm
        Dim MultiplicatorNumeratorProdukts(1000, 1) As Object
        Dim MultiplicatorDenumeratorProdukts(1000, 1) As Object
        Dim MultiplicantNumeratorProdukts(1000, 1) As Object
        Dim MultiplicantDenumeratorProdukts(1000, 1) As Object
        Dim expandedNumerator As String
        Dim expandedDenominator As String
        Dim i As Integer
        Dim j As Integer
        Dim finished, denominatorDone As Boolean
        Dim numeratorDone As Boolean
        denominatorDone = False
        expandedNumerator = ""
        expandedDenominator = ""
        MultiplicatorNumeratorProdukts = term1.getNumeratorSums
        MultiplicantNumeratorProdukts = term2.getNumeratorSums
        MultiplicatorDenumeratorProdukts = term1.getDenumeratorSums
        MultiplicantDenumeratorProdukts = term2.getDenumeratorSums

        Dim termString As String
        ' An empty second term marks both loops as done, so no products are formed.
        If term2.getTerm = "" Then
            numeratorDone = True
            denominatorDone = True
        End If
        If term2.getTerm <> "" Then
            expandedNumerator = ""
            expandedDenominator = ""
        End If
        '*******************************************
        'Products
        '******************************************
        i = 0

        While numeratorDone = False

            j = 0 'next term
            finished = False
            If (MultiplicatorNumeratorProdukts(i, 0) <> "") Then
                Do Until finished = True
                    ' A blank sign counts as "+", so like signs give "+" and unlike signs give
                    ' "-". For (x+1)*(x-1) the products x*x, x*1, 1*x and 1*1 get the signs +, -,
                    ' +, -.
                    If ((MultiplicatorNumeratorProdukts(i, 1) = "+" Or MultiplicatorNumeratorProdukts(i, 1) = "") And (MultiplicantNumeratorProdukts(j, 1) = "+" Or MultiplicantNumeratorProdukts(j, 1) = "")) Or (MultiplicatorNumeratorProdukts(i, 1) = "-" And MultiplicantNumeratorProdukts(j, 1) = "-") Then
                        termString = "+"
                    Else
                        termString = "-"
                    End If
                    ' The inner loop stops at the first empty summand of term2, so each summand of
                    ' term1 is paired with each summand of term2.
                    If MultiplicantNumeratorProdukts(j, 0) <> "" Then
                        expandedNumerator = expandedNumerator + termString + MLT(MultiplicatorNumeratorProdukts(i, 0) & "*" & MultiplicantNumeratorProdukts(j, 0))
                    Else
                        finished = True
                    End If
                    j = j + 1
                Loop
            Else
                numeratorDone = True
            End If
            i = i + 1
        End While
        'New Denumerator
        numeratorDone = False
        'Products
        '******************************************
        i = 0
        '******************************************
        While denominatorDone = False
            j = 0
            finished = False
            If (MultiplicatorDenumeratorProdukts(i, 0) <> "") Then
                Do Until finished = True
                    ' Denominator summands follow the same sign rule and pairing as the numerator.
                    If ((MultiplicatorDenumeratorProdukts(i, 1) = "+" Or MultiplicatorDenumeratorProdukts(i, 1) = "") And (MultiplicantDenumeratorProdukts(j, 1) = "+" Or MultiplicantDenumeratorProdukts(j, 1) = "")) Or (MultiplicatorDenumeratorProdukts(i, 1) = "-" And MultiplicantDenumeratorProdukts(j, 1) = "-") Then
                        termString = "+"
                    Else
                        termString = "-"
                    End If
                    If (MultiplicantDenumeratorProdukts(j, 0) <> "") Then
                        expandedDenominator = expandedDenominator + termString + MLT(MultiplicatorDenumeratorProdukts(i, 0) & "*" & MultiplicantDenumeratorProdukts(j, 0))
                    Else
                        finished = True
                    End If
                    j = j + 1
                Loop
            Else
                denominatorDone = True
            End If
            i = i + 1
        End While

        ' Each expanded text starts with a sign, including a "+" before the first product, and
        ' goes through CLT before being split into sums again.
        term1.setNumeratorSums(DoSums(CLT(expandedNumerator)))
        term1.setDenumeratorSums(DoSums(CLT(expandedDenominator)))
        Return term1
    End Function

    ''' <summary>
    ''' Divides string(expression)into substring which include full products (Monoms)
    ''' </summary>
    ''' <param name="expression"></param>
    ''' <returns>FractionTerm(*): Each object in array is a fraction including one product (Monom). In each Fraction object the expression, the type of the followed operator (*,/) and the inverse expression, if the product is in denominator (comes after / -> x/(2*z*y) )</returns>
    ''' <remarks></remarks>
    Private Function doProductsAsFractionTerm(expression As String) As FractionTerm()
        Dim product As String
        Dim upperindex As Integer
        Dim minOperator As Double
        Dim minOperatorNOP As Double
        Dim unorderedProducts As Integer
        Dim operatorcalc As New CalcEngine(degrees, False, mem, float, decimalSeparator)
        Dim breaked As Boolean
        Dim devidedTermString(1000) As FractionTerm
        Dim count As Integer = 0
        Dim unorderedProduct(100, 2) As String
        Dim lowerindex As Integer = 1
        Dim lowerindexProduct As Integer = 1
        Dim supp As Integer
        operatorcalc.PrepareExpression(expression)
        minOperatorNOP = 0
        minOperator = 0

        ' Every slot gets its own FractionTerm so callers can call getTerm on any slot; the first
        ' slot with an empty term marks the end of the list.
        For i As Integer = 0 To 1000
            devidedTermString(i) = New FractionTerm
        Next

        For i As Integer = 0 To operatorcalc.getNumberOfOperators - 1
            Debug.Print(operatorcalc.GetOperators(i, 0))
            ' The lowest "c003c" or "c004c" value only decides, below, whether the expression is
            ' split at all; the cut points come from the lowest "c001c" value.
            If ((operatorcalc.GetOperators(i, 0) = "c003c" Or operatorcalc.GetOperators(i, 0) = "c004c") And ((CDbl(operatorcalc.GetOperators(i, 1)) < minOperator) Or (minOperator = 0))) Then minOperator = CDbl(operatorcalc.GetOperators(i, 1))
        Next
        For i As Integer = 0 To operatorcalc.getNumberOfOperators - 1
            Debug.Print(operatorcalc.GetOperators(i, 0))
            If ((operatorcalc.GetOperators(i, 0) = "c001c") And ((CDbl(operatorcalc.GetOperators(i, 1)) < minOperatorNOP) Or (minOperatorNOP = 0))) Then minOperatorNOP = CDbl(operatorcalc.GetOperators(i, 1))
        Next
        upperindex = 0
        ' A "c003c" or "c004c" value below 1, other than 0, returns the whole expression as the
        ' single term in slot 0.
        If (minOperator < 1) And (minOperator <> 0) Then
            devidedTermString(0).setTerm(expression)
            Return devidedTermString
        End If
        unorderedProducts = 0
        For y As Integer = 0 To operatorcalc.getNumberOfOperators - 1
            ' As in getDevisions, the n-th "*" in the text is paired with the n-th "c001c" entry
            ' from GetUnorderedOperators.
            If (operatorcalc.GetUnorderedOperators(y, 0) = "c001c") Then
                unorderedProduct(unorderedProducts, 0) = operatorcalc.GetUnorderedOperators(y, 0)
                unorderedProduct(unorderedProducts, 1) = operatorcalc.GetUnorderedOperators(y, 1)
                unorderedProduct(unorderedProducts, 2) = operatorcalc.GetUnorderedOperators(y, 2)
                unorderedProducts = unorderedProducts + 1
            End If
        Next
        Do While breaked = False
            supp = InStr(lowerindex, expression, "*")
            ' A cut stores the text since the last cut as a term and marks the next slot with the
            ' followed sign "*"; a "*" with a higher value stays inside the current term.
            If ((supp > 0) And (CDbl(unorderedProduct(count, 1)) = minOperatorNOP)) Then 'result is a operation followed by the lowest *
                product = Mid(expression, lowerindexProduct, supp - lowerindexProduct)
                devidedTermString(upperindex).setTerm(product)
                lowerindexProduct = supp + 1
                devidedTermString(upperindex + 1).setFollowedSign("*")
                upperindex = upperindex + 1
            End If
            If supp = 0 Then
                ' Only the last term goes through RemoveUnnecParentases; earlier terms keep their
                ' text exactly as cut.
                devidedTermString(upperindex).setTerm(RemoveUnnecParentases(Right(expression, Len(expression) - lowerindexProduct + 1)))

                upperindex = upperindex + 1
                breaked = True
            End If
            count = count + 1
            If supp > 0 Then lowerindex = supp + 1
        Loop
        Return devidedTermString
    End Function

    ''' <summary>
    ''' Multiplies out a product of terms into one fraction text. It splits the expression at its
    ''' lowest-valued "*" signs, folds the terms left to right through multiplyTerms, and writes
    ''' numerator over denominator, bracketing a side that has more than one summand.
    ''' </summary>
    Private Function ROP(ByRef expression As String) As String
        Dim zaehlr As Integer = 0
        Dim nenntrstring As String = ""
        Dim zaehlrstring As String = ""
        Dim result As String
        Dim dvsms() As FractionTerm
        expression = RemoveUnnecParentases(expression)
        dvsms = doProductsAsFractionTerm(expression)
        Dim i As Integer = 0
        Do While dvsms(i).getTerm <> ""
            i = i + 1
        Loop
        result = ""

        ' Each pass multiplies slot 0 by slot 1 and shifts the later slots left by one. The shift
        ' copies the empty slot i into slot i - 1, and the loop ends once slot 1 is empty, so n
        ' terms take n - 1 passes.
        Do Until dvsms(1).getTerm = ""
            dvsms(0) = multiplyTerms(dvsms(0), dvsms(1))
            For k As Integer = 1 To i - 1
                dvsms(k) = dvsms(k + 1)
            Next
        Loop
        ' A term without a denominator gives its numerator text alone.
        If dvsms(0).getDenumerator = Nothing Then
            result = dvsms(0).getNumerator
        Else
            Dim sums(,) As String
            Dim numeratorSums(,) As String
            numeratorSums = DoSums(dvsms(0).getNumerator)
            sums = DoSums(dvsms(0).getDenumerator)
            Do Until sums(zaehlr, 0) = ""
                zaehlr = zaehlr + 1
            Loop
            ' The denominator is bracketed only when DoSums finds more than one summand, so "x+1"
            ' becomes "(x+1)".
            If zaehlr > 1 Then nenntrstring = "(" & dvsms(0).getDenumerator & ")" Else nenntrstring = dvsms(0).getDenumerator
            Dim l As Integer = 0
            Do Until numeratorSums(l, 0) = ""
                l = l + 1
            Loop
            ' The numerator is bracketed when it has more than one summand and the denominator is
            ' not "1". So "x+1" over "2" gives "(x+1)/2", while over "1" it gives "x+1/1", and the
            ' trailing "/1" is then cut, leaving "x+1".
            If (l > 1) And (nenntrstring <> "1") Then
                zaehlrstring = "(" & dvsms(0).getNumerator & ")"
            Else
                zaehlrstring = dvsms(0).getNumerator
            End If
            result = zaehlrstring + "/" + nenntrstring
            If Microsoft.VisualBasic.Right(result, 2) = "/1" Then result = Microsoft.VisualBasic.Left(result, Len(result) - 2)
        End If
        ROP = result
    End Function

    ''' <summary>
    ''' Adds or subtracts two fraction terms by cross-multiplication and returns a new term holding
    ''' the unexpanded text.
    ''' </summary>
    Private Function AddFractions(fraction1 As FractionTerm, fraction2 As FractionTerm, subtraction As Boolean) As FractionTerm
        Dim denumerator, numerator, numerator1, denumerator1, numerator2, denumerator2 As String
        numerator = fraction1.getNumerator
        denumerator = fraction1.getDenumerator
        numerator1 = fraction2.getNumerator
        denumerator1 = fraction2.getDenumerator
        Dim returnTerm As New CalcEngine.FractionTerm
        ' A part that is a sum is bracketed, so the product takes all of it.
        Dim part = Function(text As String) If(DoSums(text)(1, 0) <> "", "(" & text & ")", text)
        If subtraction = False Then
            ' Cross-multiplication without searching for a common denominator: a/b ± c/d gives
            ' (d*a ± b*c)/(b*d). For "1/2" and "3/4" the numerator text is "4*1+2*3" and the
            ' denominator text is "2*4"; for "1/(x+1)" or "1/x+1" and "1/2" it is "2*1+(x+1)*1".
            denumerator2 = part(denumerator) & "*" & part(denumerator1)
            numerator2 = part(denumerator1) & "*" & part(numerator) & "+" & part(denumerator) & "*" & part(numerator1)
        Else
            ' Subtraction changes only the middle sign, and because a numerator that is a sum is
            ' bracketed, the whole second product is subtracted: "1/2" minus a fraction with
            ' numerator "x+1" and denominator "3" gives the numerator text "3*1-2*(x+1)".
            denumerator2 = part(denumerator) & "*" & part(denumerator1)
            numerator2 = part(denumerator1) & "*" & part(numerator) & "-" & part(denumerator) & "*" & part(numerator1)
        End If
        ' The text is stored as built; no cancelling or expansion happens here.
        returnTerm.setTerm(numerator2 & "/" & denumerator2)
        Return returnTerm
    End Function

    ''' <summary>
    ''' Only rows whose exponent exceeds 1 are expanded, and each expanded row then gets exponent
    ''' "1". The rebuilt text is made of bases and operators only.
    ''' </summary>
    Private Function powersIntoProducts(expression As String) As String 'transforms powers into products:"5^3" -> "5*5*5"
        Dim arrayExpression(,) As String
        Dim calculatedarrayExpression As String
        Dim i As Integer
        Dim compute As String
        Dim k As Integer
        arrayExpression = doProducts(expression)
        While arrayExpression(i, 0) <> ""
            ' The exponent text must convert with CDbl. Running the loop from 0 to n - 2
            ' appends n - 1 copies, so "x^3" becomes "x*x*x"; after a "/" the copies divide
            ' too, so "y/x^2" becomes "y/x/x".
            If CDbl(arrayExpression(i, 1)) > 1 Then
                compute = arrayExpression(i, 0)
                For k = 0 To CType((CDbl(arrayExpression(i, 1)) - 2), Integer)
                    arrayExpression(i, 0) = arrayExpression(i, 0) & If(arrayExpression(i, 2) = "/", "/", "*") & compute
                Next
                arrayExpression(i, 1) = "1"
            End If
            i = i + 1
        End While
        ' Row 0 is written without its operator and each later row with the operator stored before
        ' it, so the rows "x*x*x" and "y" with "*" give "x*x*x*y".
        i = 1
        calculatedarrayExpression = arrayExpression(0, 0)

        While arrayExpression(i, 0) <> ""
            calculatedarrayExpression = calculatedarrayExpression & arrayExpression(i, 2) & arrayExpression(i, 0)
            i = i + 1
        End While

        powersIntoProducts = calculatedarrayExpression
    End Function

#End Region

#End Region

#End Region

End Class
