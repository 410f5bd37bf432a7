Imports DCMemory

Partial Public Class CalcEngine

    'second possible part of the decimal devision 

    ''' <summary>
    ''' Assumes the magnitude of number1 is at least that of number2. Signs are stripped, and the
    ''' result is negative only when neg is set. Example: 10 - 3 aligns "010,0" and "003,0", yields
    ''' "007,0" and returns "7".
    ''' </summary>
    Private Function c_minus(ByVal number1 As String, ByVal number2 As String, ByRef neg As Boolean) As String
        'Check if any of the numbers is negative
        Dim buf1 As Double
        Dim result As String = ""
        ' These arrays limit each input to 10001 characters.
        Dim sta(10000) As String
        Dim stb(10000) As String


        If Left(number1, 1) = "-" Or Left(number2, 1) = "-" Then 'first changes the negatives to possitives since we can't compare negatives
            number1 = Replace(number1, "-", "")
            number2 = Replace(number2, "-", "")
        End If
        number1 = Replace(number1, ".", ",")
        number2 = Replace(number2, ".", ",")


        number1 = "0" + number1
        number2 = "0" + number2

        'The following to make sure that both numbers has a decimal sign as either number could be a whole number
        Dim start As Integer = 1
        If InStr(start, number1, ",") = 0 Then number1 = number1 + ",0"
        If InStr(start, number2, ",") = 0 Then number2 = number2 + ",0"
        ' Zeros are added on the left of the shorter whole part until both commas sit at the same
        ' index.
        While InStr(start, number1, ",") <> InStr(start, number2, ",")
            If Len(Microsoft.VisualBasic.Left(number1, InStr(start, number1, ","))) > Microsoft.VisualBasic.Len(Microsoft.VisualBasic.Left(number2, InStr(start, number2, ","))) Then
                number2 = "0" + number2
            Else
                number1 = "0" + number1
            End If
        End While

        'To add a "0" in the begining of the smaller number to handel the remainder
        'Find the longest of the two numbers
        Dim nu As Integer
        If Len(number1) >= Len(number2) Then nu = Len(number1) - 1 Else If Len(number1) < Len(number2) Then nu = Len(number2) - 1
        Dim k As Integer


        'Create an array for the first number
        For k = 0 To Len(number1)
            sta(k) = Mid(number1, k + 1, 1)
        Next k

        'Create an array for the second number
        For m As Integer = 0 To Len(number2)
            stb(m) = Mid(number2, m + 1, 1)
        Next m

        ' Past the end of a shorter fractional part the array holds empty strings, which are
        ' treated as "0".
        ' All are set before the loop, as a borrow reads the place to its left before that place's turn.
        For k = 0 To nu
            If sta(k) = "" Then sta(k) = "0"
            If stb(k) = "" Then stb(k) = "0"
        Next k

        Dim I As Integer
        For I = 0 To nu
            If sta(nu - I) = "," Then
                'if the number is a comma
            Else
                'Comparing the last digit the one before...etc
                buf1 = Double.Parse(sta(nu - I)) - Double.Parse(stb(nu - I))

                If buf1 < 0 Then
                    sta(nu - I) = CStr(10 + buf1)
                    ' A borrow skips over the comma and is taken from the digit two places to the
                    ' left. A digit may hold "-1" until its own turn in the loop.
                    If sta(nu - I - 1) = "," Then
                    'Handel Commas
                        sta(nu - I - 2) = (Double.Parse(sta(nu - I - 2)) - 1).ToString
                    Else
                    'Handel other numbers
                        sta(nu - I - 1) = (Double.Parse(sta(nu - I - 1)) - 1).ToString
                    End If
                Else
                    'if the number is possitive
                    sta(nu - I) = CStr(buf1)
                End If
            End If
        Next

        'Assembles back the elements of the array to form the new number
        Dim k1 As Integer
        For k1 = 0 To nu
            ' The "0" prepended at the start is dropped here.
            If k1 = 0 And sta(k1) = "0" Then sta(k1) = ""
            result = result + sta(k1)
            If k1 = nu Then
                'add a carriage return if any remainder "0"
                result += vbCrLf
            End If

        Next
        ' The CRLF added above marks the end of the text, so only a trailing ",0" is removed,
        ' while a ",0" inside a number such as "1,05" stays. The CRLF itself goes after that.
        result = Replace(result, ",0" & vbCrLf, "")
        result = Replace(result, vbCrLf, "")
        While Left(result, 1) = "0" And Mid(result, 2, 1) <> ","
            result = Right(result, Len(result) - 1)
        End While
        ' The sign goes in front once the leading zeros are gone.
        If neg Then
            result = "-" & result
        End If
        Return result
    End Function

    ' The results of c_compare: number1 is greater, number2 is greater, both are equal.
    Private Const Gr As Integer = 1, Sm As Integer = 2, Eq As Integer = 3

    Private Function c_compare(ByVal number1 As String, ByVal number2 As String, ByVal absValue As Boolean) As Integer
        Dim sta(10000) As String
        Dim stb(10000) As String
        Dim temp As Integer
        If absValue Then
            number1 = Replace(number1, "-", "")
            number2 = Replace(number2, "-", "")
            number1 = Replace(number1, ".", ",")
            number2 = Replace(number2, ".", ",")
        End If
        'Result value initialized to 'false'; if the numbers has a comma and they are equal prior to the comma
        'then the result will be false
        Dim result As Integer = -1
        Dim n, m As Integer
        Dim idx As Object
        'NOTE
        'result=1 => number1 is greater
        'result=2 => number2 is greater
        'result=3 => both numbers are equal
        ''''''''''''''''''''''''''''''''''''''''''''''''

        'To add a comma in case that the numbers are whole numbers, and to align the comma at the same index
        Dim start As Integer = 1
        number1 = Replace(number1, ".", ",")
        number2 = Replace(number2, ".", ",")
        If InStr(start, number1, ",") = 0 Then number1 = number1 + ",0"
        If InStr(start, number2, ",") = 0 Then number2 = number2 + ",0"
        ' Leading zeros are stripped so the comma position reflects the length of the whole part.
        ' A comma further right then means the larger magnitude. Example: "007,5" against "12,0"
        ' puts the commas at 2 and 3, so number2 is greater.
        While Left(number1, 1) = "0"
            number1 = Microsoft.VisualBasic.Right(number1, Microsoft.VisualBasic.Len(number1) - 1)
        End While

        While Left(number2, 1) = "0"
            number2 = Microsoft.VisualBasic.Right(number2, Microsoft.VisualBasic.Len(number2) - 1)
        End While
        ' Zeros after the last decimal keep the value and give both numbers the same length, so the
        ' digit loops below reach every decimal of either number.
        number1 = number1.PadRight(Len(number2), "0"c)
        number2 = number2.PadRight(Len(number1), "0"c)

        For n = 0 To Len(number1) - 1
            If n = 0 Then
                sta(n) = Left(number1, 1)
            ElseIf Len(number1) - n = 1 Then
                sta(n) = Microsoft.VisualBasic.Right(number1, 1)
            Else
                temp = Len(number1) - n - 1
                sta(n) = Mid(number1, Len(number1) - temp, 1)
            End If
        Next
        For m = 0 To Len(number2) - 1
            If m = 0 Then
                stb(m) = Left(number2, 1)
            ElseIf Len(number2) - m = 1 Then
                stb(m) = Microsoft.VisualBasic.Right(number2, 1)
            Else
                temp = Len(number2) - m - 1
                stb(m) = Mid(number2, Len(number2) - temp, 1)
            End If
        Next

        If sta(0) = "-" And stb(0) <> "-" Then
            result = Sm
        ElseIf sta(0) <> "-" And stb(0) = "-" Then
            result = Gr
        ElseIf sta(0) <> "-" And stb(0) <> "-" Then
            If InStr(start, number1, ",") > InStr(start, number2, ",") Then
                'number 1 is longer decimal part
                result = Gr
            ElseIf InStr(start, number1, ",") < InStr(start, number2, ",") Then
                'number 2 is longer decimal part
                result = Sm
            ElseIf InStr(start, number1, ",") = InStr(start, number2, ",") Then
                'compare each digit
                For idx = 0 To Len(number1) - 1
                    ' With the commas at the same index, single-character strings compare in digit
                    ' order.
                    If sta(idx) > stb(idx) Then
                        result = Gr
                        Exit For
                    ElseIf sta(idx) < stb(idx) Then
                        result = Sm
                        Exit For

                    ElseIf sta(idx) = stb(idx) Then
                        result = Eq
                    End If
                Next
            End If
        ElseIf sta(0) = "-" And stb(0) = "-" Then
            ' For two negatives the outcomes are swapped, because the larger magnitude is the
            ' smaller value. The digit loop starts at 1 to skip the "-".
            If InStr(start, number1, ",") > InStr(start, number2, ",") Then
                'number 1 is longer decimal part
                result = Sm
            ElseIf InStr(start, number1, ",") < InStr(start, number2, ",") Then
                'number 2 is longer decimal part
                result = Gr
            ElseIf InStr(start, number1, ",") = InStr(start, number2, ",") Then
                'compare each digit
                For idx = 1 To Len(number1) - 1
                    If sta(idx) > stb(idx) Then
                        result = Sm
                        Exit For
                    ElseIf sta(idx) < stb(idx) Then
                        result = Gr
                        Exit For
                    ElseIf sta(idx) = stb(idx) Then
                        result = Eq
                    End If
                Next
            End If
        End If

        Return result

    End Function

    Private Function multipl(ByVal number1 As String, ByVal number2 As String, ByVal negative As Boolean) As String
        Dim buf As String
        Dim result As String = ""
        Dim mulBy As String = ""
        Dim sta(10000) As String
        Dim stb(10000) As String
        Dim sum(10000) As String 'holds the summation of the total result

        ''''''''''''''''''''''''''''''''''''''''''''''
        'make the multiplication here
        ''''''''''''''''''''''''''''''''''''''''''''''
        'First find the number of the numbers after the decimal sign

        number1.TrimStart()
        number2.TrimStart()

        ' A trailing CRLF is removed here.
        number1 = Replace(number1, vbCrLf, "")
        number1 = Replace(number1, "-", "")
        number2 = Replace(number2, "-", "")
        number1 = Replace(number1, ".", ",")
        number2 = Replace(number2, ".", ",") 'This should still work invariant culture selected or not

        ' commanum ends up as the total count of decimals in both factors, which is where the
        ' comma goes in the product. Example: 1,25 and 0,2 give 2 + 1 = 3.
        Dim commanum As Integer
        Dim last As Integer

        'Find the number after the decimal sign
        last = Len(number1) - 1
        For I As Integer = 0 To last
            buf = Mid(number1, last - I + 1, 1)
            If buf = "," Then
                commanum = I
                number1 = Replace(number1, ",", "")
                I = last
            End If
        Next

        last = Len(number2) - 1
        For I As Integer = 0 To last
            buf = Mid(number2, last - I + 1, 1)
            If buf = "," Then
                commanum += I
                number2 = Replace(number2, ",", "")
                I = last
            End If
        Next

        'Create 2 arrays to store the numbers in each number
        Dim k As Integer
        ' Digits are stored in reverse, so index 0 is the least significant.
        last = Len(number1) - 1
        For k = 0 To last
            sta(k) = Mid(number1, last - k + 1, 1)
        Next k
        last = Len(number2) - 1
        For k = 0 To last
            stb(k) = Mid(number2, last - k + 1, 1)
        Next k

        last = Len(number2) - 1
        number2 = Replace(number2, ",", "")

        '#####################################################################################
        'the problem here is the number one gets multiplied by all the numbers in the number2
        'pick the first number in the number2 array (cb()) and move up all other numbers
        '#####################################################################################

        'Pick each number in the number1 from the back side and multiplied by the first number
        'in the number2 array (cb())
        'store that result in a new string variable
        Dim c As Short
        Dim sto As Double
        For I As Integer = 0 To Len(number1) - 1

            ' A digit product plus carry is at most 9 * 9 + 8 = 89, so the carry is always a
            ' single digit.
            sto = CDbl(sta(I)) * CDbl(stb(c)) + Val(mulBy)
            buf = sto.ToString()
            If Len(buf) = 1 Then
                sum(c) = buf + sum(c)
                mulBy = ""
            Else
                sum(c) = Mid(buf, 2, 1) + sum(c)
                mulBy = Mid(buf, 1, 1)
                If I = Len(number1) - 1 Then
                    sum(c) = mulBy + sum(c)
                    mulBy = ""
                End If
            End If
            'if there's a remainder from the last multiplication then add it to the next variable
            If c > 0 And I = Len(number1) - 1 Then
                For r As Integer = 0 To c - 1
                    sum(c) = sum(c) + "0"
                Next
            End If

            If I = Len(number1) - 1 And c <> Len(number2) - 1 Then
                I = -1
                c += 1
            End If
        Next
        'fix the alignions of the number in each row
        For row As Integer = 1 To c
            sum(0) = c_plus(sum(0), sum(row))
        Next

        If commanum >= 1 Then
            result = Mid(sum(0), 1, Len(sum(0)) - commanum)
            result = result & "," & Mid(sum(0), Len(sum(0)) - commanum + 1, Len(sum(0)) - (Len(sum(0)) - commanum))

        Else
            result = sum(0)
        End If

        If negative Then
            result = "-" & result
        End If

        Return result
    End Function

    Private Function c_exp(ByVal number1, ByVal number2)
        'This module take the numbers after ^ sign and use them to calculate the number of iteration for multiplication

        number1 = Replace(CStr(number1), "-", "")
        number2 = Replace(CStr(number2), "-", "")

        Dim result As Object = 1

        ' The base is multiplied in number2 times, so 3^4 gives 3, 9, 27, 81 and 3^0 gives 1. The
        ' sign of either operand is discarded.
        For i As Object = 1 To CInt(number2)
            result = multipl(CStr(result), CStr(number1), False)
        Next i
        Return result
    End Function

    Private Function c_fac(ByVal number1)
        'This module take the numbers after ! sign for factorial
        Dim result As Object = 1

        ' 0! runs no iteration and returns 1; 4! builds 1, 2, 6, 24.
        For i As Object = 1 To CInt(number1)
            result = multipl(CStr(result), CStr(i), False)
        Next i

        Return result
    End Function

    ''' <summary>
    ''' The arguments are ByRef, so the caller's strings lose their minus signs and the divisor
    ''' loses its comma. A "." is taken as the decimal sign "," too.
    ''' </summary>
    Public Function devide(ByRef numbr1 As String, ByRef numbr2 As String, ByRef negative As Boolean) As String
        Dim result As String = ""
        'Temporary variables
        Dim cd, nr2 As String
        cd = ""
        nr2 = ""

        'first remove the negative signs
        numbr2 = Replace(numbr2, "-", "")
        numbr1 = Replace(numbr1, "-", "")
        numbr1 = Replace(numbr1, ".", ",")
        numbr2 = Replace(numbr2, ".", ",")

        'Find if there's comma in number 2 then
        'remove it by making number 1 bigger so not to get a remainder
        If InStr(1, numbr2, ",") <> 0 Then
            nr2 = "1"
            For I As Integer = 1 To Len(numbr2) - InStr(1, numbr2, ",")
                nr2 = nr2 + "0"
            Next

            numbr1 = multipl(numbr1, nr2, False)

            If InStr(1, numbr1, ",") <> 0 Then
                numbr1 = Left(numbr1, Len(numbr1) - 1)
            End If

            ' Zeros left in front, as from "0,25", would make the first window too wide.
            numbr2 = Replace(numbr2, ",", "").TrimStart("0"c)
        End If

        'moving the comma number
        If InStr(1, numbr1, ",") <> 0 Then
            nr2 = Left(numbr1, InStr(1, numbr1, ",") - 1)
            cd = Right(numbr1, Len(numbr1) - InStr(1, numbr1, ","))
        Else
            nr2 = numbr1
        End If
        ' When the whole part is smaller than the divisor, the quotient starts with "0".
        If c_compare(nr2, numbr2, False) = Sm Then result = "0"
        result = result & devision(nr2, numbr2, False)
        ' The remainder, padded in front to the divisor's length, goes before the decimals, so
        ' devision can tell the decimals' own zeros from the remainder's digits.
        cd = public_buf_for_devision.PadLeft(Len(numbr2), "0"c) + cd


        ' if the remainder or the decimal part is not zero then divide it too
        If Replace(cd, "0", "") <> "" Then
            result = result & ","
            result = result & devision(cd, numbr2, True)
        End If

        devide = result
        If negative Then
            devide = "-" + devide
        End If


    End Function
End Class
