Imports System.Math, DCMemory

Partial Public Class CalcEngine

    ''' <summary>
    ''' Returns the quotient digits. The remainder is left in public_buf_for_devision. Example: "7"
    ''' / "2" gives "3" with remainder "1".
    ''' </summary>
    Public Function devision(ByVal number1 As String, ByVal number2 As String, ByRef point As Boolean)
        Dim buf, remainder As String
        Dim quotient As String
        Dim digits_to_add, before_operation_count, i, pad_count As Integer
        Dim look_point As Short
        Dim lb_number2 As Integer
        Dim operationFound As Boolean = False
        Dim tmp As Object

        buf = ""
        before_operation_count = 0
        quotient = ""
        remainder = ""
        look_point = 1
        lb_number2 = Len(number2)
        While operationFound = False
            If point = True Then
                ' With point set, each "@" stands for a zero digit past the end of the dividend. A
                ' window that starts on one ends the division.
                For pad_count = 1 To lb_number2 + 1
                    number1 &= "@"
                Next
            End If
            Do
                ' The first window takes as many digits as the divisor has. After that, one digit
                ' is brought down per step.
                If remainder <> "" Or point = True Then
                    buf = remainder & Mid(number1, look_point, 1 + before_operation_count)
                    digits_to_add = 1
                ElseIf remainder = "" Then
                    buf = remainder & Mid(number1, look_point, lb_number2 + before_operation_count)
                    digits_to_add = lb_number2
                End If
                If point = True Then
                    If Left(buf, 1) = "@" Then Exit While
                    buf = Replace(buf, "@", "0")
                End If
                If look_point + before_operation_count > Len(number1) Then Exit While
                If look_point + before_operation_count = Len(number1) Then operationFound = True
                ' A result of Sm is treated as window smaller than divisor, so the window widens by
                ' one digit.
                If c_compare(buf, number2, True) <> Sm Then
                    Exit Do
                Else
                    ' Once the quotient has begun, each widening adds a zero digit to it. With point
                    ' set, so does each widening of a window past the divisor's length, since the
                    ' caller pads the remainder in front to that length.
                    If (quotient <> "" Or (point And before_operation_count >= lb_number2)) And (look_point > 1 Or before_operation_count > 0) Then quotient &= "0"
                    before_operation_count += 1
                End If
            Loop
            ' Tries multiples 1 to 9. A digit is accepted only if the remainder is at least 0 and
            ' below the divisor. Setting i to 10 ends the search.
            For i = 1 To 9
                tmp = multipl(number2, CStr(i), False)
                If c_compare(buf, CStr(tmp), True) = Gr Or c_compare(buf, CStr(tmp), True) = Eq Then
                    remainder = c_minus(buf, CStr(tmp), False)
                    If (c_compare(buf, remainder, True) = Gr Or c_compare(buf, remainder, True) = Eq) And c_compare(number2, remainder, True) = Gr And _
                        (c_compare(remainder, 0, True) = Gr Or c_compare(remainder, 0, True) = Eq) Then
                        quotient &= CStr(i)
                        look_point += digits_to_add
                        i = 10
                    End If
                    If before_operation_count >= 1 Then
                        look_point += before_operation_count
                    End If
                    before_operation_count = 0
                End If
            Next
            ' The shared float caps the quotient length; a step that adds zeros as well may pass it.
            If Len(quotient) >= float Then operationFound = True
        End While

        devision = quotient
        ' With no quotient digit, the whole dividend, without the "@" padding, becomes the remainder.
        If quotient = "" Then remainder = Replace(number1, "@", "")
        public_buf_for_devision = remainder
    End Function
End Class
