''' <summary>
''' Converts number strings between bases. Fixed routines turn decimal into binary, binary into hex,
''' and hex into binary or a Double, and each checks its digits first, returning an empty string or
''' zero on bad input. VeryLongConvert handles any pair of bases from 2 to 36. It parses the text
''' into the module-level INum array, repeatedly divides that array by the target base to fill ONum,
''' then renders ONum through the Digits table and strips surplus zeros. Those helpers share data
''' only through the module arrays and bases, so they must run in the order StringToArray, Convert,
''' ArrayToString, DeleteZeros, and InitDigits must have filled Digits before any digit lookup.
''' </summary>
Module modConv
    '# --------------------------------------------- #
    '# Description: modConv.bas
    '# --------------------------------------------- #

    '----------------------------
    'List the  variable  to
    'be used in  Number  system
    '----------------------------
    Public Const B_BIN As Short = 2
    Public Const B_OCT As Short = 8
    Public Const B_DEC As Short = 10
    Public Const B_HEX As Short = 16
    ''' <summary>
    ''' Both the dot and the comma are checked because Decimal.ToString follows the current culture,
    ''' so a fractional quotient may print with either one.
    ''' </summary>
    Public Const DEFAULT_SEPARATOR As String = "." 'Seperator above Number
    Public Const COMMA_SEPARATOR As String = ","

    ''' <summary>
    ''' Index 0 of INum and ONum holds the least significant digit. Every VeryLongConvert call
    ''' overwrites these arrays and both bases.
    ''' </summary>
    Private INum() As Short 'Number array for input
    Private ONum() As Short 'Number array for output
    Private IBase, OBase As Short   'input and output Base
    ''' <summary>
    ''' Holds the 36 digit symbols 0-9 and A-Z, indexed by digit value.
    ''' </summary>
    Private Digits(35) As String

    Public Function Dec2Bin(ByVal InputData As String) As String
        '----------------------------
        'Convert Decimal to Binary
        '----------------------------

        On Error Resume Next

        Dim data As String = ""
        Dim Result As String = ""
        Dim Remainder As String = ""
        Dim name1, name2 As String
        Dim t As Short
        Dim S As Decimal
        name1 = ""
        name2 = ""
        Dim temp1, TEMP2 As String
        temp1 = ""
        TEMP2 = ""
        ' Empty input is treated as zero rather than as an error.
        If InputData = "" Then
            data = "0"
            Return data
        End If
        ' Input with a fractional part is rejected and yields an empty string, since only whole
        ' numbers are converted.
        If InStr(1, InputData.ToString, DEFAULT_SEPARATOR) Or InStr(1, InputData.ToString, COMMA_SEPARATOR) Then
            Return data
        End If
        name1 = ""

        ' Under On Error Resume Next, a failing CDec only sets Err, so unparsable text returns the
        ' empty string here.
        Err.Clear()
        S = CDec(InputData)
        If Err.Number <> 0 Then
            Return data
        End If

        ' Each halving exposes the lowest bit: a fraction means 1. For example, 6 gives 3 (0),
        ' then 1.5 (1, reduced to 1), then 0.5 (1, reduced to 0, stop), collecting "011". Zero
        ' yields the single bit "0".
        Do
            S = S / 2
            ' A fraction after halving means the bit was 1.
            If S <> Decimal.Truncate(S) Then
                name1 = name1 & "1"
                S = S - 0.5D
                If S < 1 Then
                    Exit Do
                End If
            Else
                name1 = name1 & "0"
                If S < 1 Then
                    Exit Do
                End If
            End If
        Loop
        TEMP2 = ""
        ' The bits were collected least significant first, so they are reversed here: "011"
        ' becomes "110".
        For t = Len(name1) To 1 Step -1
            temp1 = Mid(name1, t, 1)
            TEMP2 = TEMP2 + temp1
        Next
        name1 = TEMP2
        data = name1
        Return data
    End Function

    Public Function Bin2Hex(ByVal InputData As String) As String
        '----------------------------
        'Convert Binary To Hex
        '----------------------------

        Dim data As String = ""

        On Error Resume Next

        Dim name1, name2 As String
        Dim t As Short
        Dim temp As String = ""
        Dim BL, IL As Short
        Dim MID1 As String = ""
        Dim Remainder As String = ""
        Dim RemainderValue As Short
        Dim X As Short
        Dim Y As Decimal
        Dim Z As Decimal

        name1 = ""
        name2 = ""
        BL = Len(InputData)
        ' Any character other than 0 or 1 aborts with an empty string.
        For t = 1 To BL
            temp = Mid(InputData, t, 1)
            If temp = "0" Or temp = "1" Then
            Else
                Return data
            End If
        Next
        name1 = InputData
        ' Short inputs are left-padded to one 4-bit group, so "101" becomes "0101" and converts to
        ' "5". An empty string gives "0".
        If BL < 4 Then
            If BL = 3 Then
                name1 = "0" & name1
            ElseIf BL = 2 Then
                name1 = "00" & name1
            ElseIf BL = 1 Then
                name1 = "000" & name1
            ElseIf BL = 0 Then
                data = "0"
                Return data
            End If
            IL = 1
        ElseIf BL = 4 Then
            IL = 1
        ElseIf BL > 4 Then
            ' The fractional digits of length/4 decide the padding: .25 needs three zeros, .5 two
            ' and .75 one. For example, "11111" has length 5, 5/4 = 1.25, so it becomes "00011111"
            ' and then "1F".
            Y = Len(InputData)
            Z = Y / 4
            X = InStr(1, Z.ToString, DEFAULT_SEPARATOR)
            If X = 0 Then X = InStr(1, Z.ToString, COMMA_SEPARATOR)
            If X = 0 Then
                IL = Z
            Else
                RemainderValue = CShort(Mid(Z.ToString, X + 1))
                If RemainderValue = 25 Then
                    name1 = "000" & name1
                    IL = Len(name1) / 4
                ElseIf RemainderValue = 5 Then
                    name1 = "00" & name1
                    IL = Len(name1) / 4
                ElseIf RemainderValue = 75 Then
                    name1 = "0" & name1
                    IL = Len(name1) / 4
                Else
                    Return data
                End If
            End If
        Else
        End If
        name2 = ""
        ' Each 4-bit group maps to one hex digit, left to right, so leading zero groups produce
        ' leading "0" digits.
        For t = 1 To Len(name1) Step 4
            MID1 = Mid(name1, t, 4)
            If MID1 = "0000" Then
                name2 = name2 & "0"
            ElseIf MID1 = "0001" Then
                name2 = name2 & "1"
            ElseIf MID1 = "0010" Then
                name2 = name2 & "2"
            ElseIf MID1 = "0011" Then
                name2 = name2 & "3"
            ElseIf MID1 = "0100" Then
                name2 = name2 & "4"
            ElseIf MID1 = "0101" Then
                name2 = name2 & "5"
            ElseIf MID1 = "0110" Then
                name2 = name2 & "6"
            ElseIf MID1 = "0111" Then
                name2 = name2 & "7"
            ElseIf MID1 = "1000" Then
                name2 = name2 & "8"
            ElseIf MID1 = "1001" Then
                name2 = name2 & "9"
            ElseIf MID1 = "1010" Then
                name2 = name2 & "A"
            ElseIf MID1 = "1011" Then
                name2 = name2 & "B"
            ElseIf MID1 = "1100" Then
                name2 = name2 & "C"
            ElseIf MID1 = "1101" Then
                name2 = name2 & "D"
            ElseIf MID1 = "1110" Then
                name2 = name2 & "E"
            ElseIf MID1 = "1111" Then
                name2 = name2 & "F"
            End If
        Next
        data = name2
        Return data
    End Function

    Public Function Hex2Bin(ByRef InputData As String) As String
        '----------------------------
        'Convert Hex to Binary
        '----------------------------
        Dim data As String = ""

        On Error Resume Next

        Dim name1, name2 As String

        Dim X As Short
        Dim BL, IL As Short
        Dim MID1 As String = ""

        name1 = ""
        ' InputData is ByRef, so the caller's variable is trimmed and upper-cased as a side
        ' effect.
        InputData = UCase(RTrim(LTrim(InputData)))
        BL = Len(InputData)
        ' IsNumeric on a single character accepts 0-9. Any character outside 0-9 and A-F returns
        ' an empty string.
        For X = 1 To BL
            If IsNumeric(Mid(InputData, X, 1)) Then
            ElseIf Mid(InputData, X, 1) = "A" Then
            ElseIf Mid(InputData, X, 1) = "B" Then
            ElseIf Mid(InputData, X, 1) = "C" Then
            ElseIf Mid(InputData, X, 1) = "D" Then
            ElseIf Mid(InputData, X, 1) = "E" Then
            ElseIf Mid(InputData, X, 1) = "F" Then
            Else
                Return data
            End If
        Next
        name1 = ""
        ' Every hex digit becomes exactly four bits with leading zeros kept, so "1F" gives
        ' "00011111".
        For X = 1 To BL
            MID1 = Mid(InputData, X, 1)
            If MID1 = "0" Then
                name1 = name1 & "0000"
            ElseIf MID1 = "1" Then
                name1 = name1 & "0001"
            ElseIf MID1 = "2" Then
                name1 = name1 & "0010"
            ElseIf MID1 = "3" Then
                name1 = name1 & "0011"
            ElseIf MID1 = "4" Then
                name1 = name1 & "0100"
            ElseIf MID1 = "5" Then
                name1 = name1 & "0101"
            ElseIf MID1 = "6" Then
                name1 = name1 & "0110"
            ElseIf MID1 = "7" Then
                name1 = name1 & "0111"
            ElseIf MID1 = "8" Then
                name1 = name1 & "1000"
            ElseIf MID1 = "9" Then
                name1 = name1 & "1001"
            ElseIf MID1 = "A" Then
                name1 = name1 & "1010"
            ElseIf MID1 = "B" Then
                name1 = name1 & "1011"
            ElseIf MID1 = "C" Then
                name1 = name1 & "1100"
            ElseIf MID1 = "D" Then
                name1 = name1 & "1101"
            ElseIf MID1 = "E" Then
                name1 = name1 & "1110"
            ElseIf MID1 = "F" Then
                name1 = name1 & "1111"
            Else

            End If
        Next

        data = name1
        Return data
    End Function

    Public Function Hex2Dec(ByRef InputData As String) As Double
        '----------------------------
        'Convert Hex to Decimal you must put the Input Data as string
        '----------------------------
        On Error Resume Next

        Dim result As Double = 0
        ' Upper-casing also changes the caller's variable because the parameter is ByRef. Nothing
        ' is trimmed here, so a space makes the function return 0.
        InputData = UCase(InputData)
        Dim D1, BS As Double
        Dim X, Y As Short
        BS = Len(InputData)
        ' An invalid character returns 0, the same value "0" produces. An empty string also gives
        ' 0.
        For X = 1 To BS
            If IsNumeric(Mid(InputData, X, 1)) Then
            ElseIf Mid(InputData, X, 1) = "A" Then
            ElseIf Mid(InputData, X, 1) = "B" Then
            ElseIf Mid(InputData, X, 1) = "C" Then
            ElseIf Mid(InputData, X, 1) = "D" Then
            ElseIf Mid(InputData, X, 1) = "E" Then
            ElseIf Mid(InputData, X, 1) = "F" Then
            Else
                D1 = 0
                Return D1
            End If
        Next
        D1 = 0
        ' Digits are read right to left. D1 starts at 0, is multiplied by 16 to 0 and then reset
        ' to 1 for the rightmost digit, and grows to 16, 256 and so on after that. For "1F": F
        ' adds 15*1, then 1 adds 1*16, giving 31.
        For X = BS To 1 Step -1
            D1 = D1 * 16
            If D1 = 0 Then
                D1 = 1
            End If

            If Mid(InputData, X, 1) = "0" Then
                result = result + 0 * D1
            ElseIf Mid(InputData, X, 1) = "1" Then
                result = result + 1 * D1
            ElseIf Mid(InputData, X, 1) = "2" Then
                result = result + 2 * D1
            ElseIf Mid(InputData, X, 1) = "3" Then
                result = result + 3 * D1
            ElseIf Mid(InputData, X, 1) = "4" Then
                result = result + 4 * D1
            ElseIf Mid(InputData, X, 1) = "5" Then
                result = result + 5 * D1
            ElseIf Mid(InputData, X, 1) = "6" Then
                result = result + 6 * D1
            ElseIf Mid(InputData, X, 1) = "7" Then
                result = result + 7 * D1
            ElseIf Mid(InputData, X, 1) = "8" Then
                result = result + 8 * D1
            ElseIf Mid(InputData, X, 1) = "9" Then
                result = result + 9 * D1
            ElseIf Mid(InputData, X, 1) = "A" Then
                result = result + 10 * D1
            ElseIf Mid(InputData, X, 1) = "B" Then
                result = result + 11 * D1
            ElseIf Mid(InputData, X, 1) = "C" Then
                result = result + 12 * D1
            ElseIf Mid(InputData, X, 1) = "D" Then
                result = result + 13 * D1
            ElseIf Mid(InputData, X, 1) = "E" Then
                result = result + 14 * D1
            ElseIf Mid(InputData, X, 1) = "F" Then
                result = result + 15 * D1
            Else

            End If
        Next
        D1 = result
        Return D1
    End Function

    Public Function VeryLongConvert(ByVal Word As String, ByVal FromBase As Short, _
        ByVal ToBase As Short, Optional ByVal Separator As String = DEFAULT_SEPARATOR) _
        As String
        'Convert in very Long number system, maxima is 36 base
        Dim Result As String = ""
        ' Invalid bases or empty input return an empty string before any shared state is touched.
        If Word = "" Or FromBase < 2 Or FromBase > 36 Or ToBase < 2 _
            Or ToBase > 36 Then Return Result
        ' Digits is filled on first use, and the last slot showing "Z" marks it as already
        ' initialised.
        If Not Digits(35) = "Z" Then InitDigits()
        StringToArray(Word, FromBase, Separator)
        Convert(ToBase)
        Result = DeleteZeros(ArrayToString(Separator), Separator)
        Return Result
    End Function

    Private Sub InitDigits()
        'Initialize digit array
        Dim Digit As Short
        For Digit = 0 To 9
            Digits(Digit) = CStr(Digit)
        Next Digit
        For Digit = 10 To 35
            ' Chr(Digit + 55) maps 10 to Chr(65) "A" and 35 to Chr(90) "Z".
            Digits(Digit) = Chr(Digit + 55)
        Next Digit
    End Sub

    Private Sub StringToArray(ByVal Word As String, ByVal Base As Short, _
        Optional ByVal Separator As String = DEFAULT_SEPARATOR)
        'Parse string and put them to array
        Dim Digit, Length, Bias, IExp, Exp As Short
        If Word = "" Or Base < 2 Or Base > 36 Then Exit Sub
        IBase = Base
        ' IExp is the separator's position, found case-insensitively, and is 0 when there is none.
        ' Bias shifts digit positions so the first digit left of the separator lands on INum(0).
        ' For example, "1F.8" gives Length 1 and Bias -1.
        IExp = InStr(1, Word, Separator, vbTextCompare)
        If IExp = 0 Then
            Length = Len(Word) - 1
            Bias = 0
        Else
            Length = IExp - 2
            Bias = IExp - Len(Word) + Len(Separator) - 1
        End If
        ReDim INum(Length)
        ' With no separator, INum(0) holds the rightmost digit; for example "1F" in base 16 gives
        ' INum(0)=15 and INum(1)=1. Digits after a separator would fall below INum(0) and are
        ' skipped, so only the whole part is converted.
        For Digit = 0 To Len(Word) - 1
            ' Left(Right(Word, Digit + 1), 1) takes the character Digit places from the right. The
            ' first branch catches the separator's own characters and lowers Exp so later indexes
            ' close the gap it leaves.
            If Digit <= Len(Word) - IExp And _
                Digit >= Len(Word) - IExp - Len(Separator) + 1 Then
                Exp = Exp - 1
            ElseIf Bias + Digit + Exp >= 0 Then
                INum(Bias + Digit + Exp) = Number(Left(Right(Word, Digit + 1), 1), _
                    IBase)
            End If
        Next Digit
    End Sub

    Private Function Number(ByVal Digit As String, ByVal Base As Short) As Short
        'get int value of digit
        Dim Num As Short
        If Digit = "" Or Base < 2 Or Base > 36 Then Exit Function
        ' Only symbols below Base are searched. A character not valid in that base leaves the
        ' default result 0; for example, "G" in base 16 reads as 0, and "f" reads as 15.
        For Num = 0 To 35
            If Num = Base Then Exit For
            If UCase(Digit) = Digits(Num) Then Number = Num
        Next Num
    End Function

    Private Sub Convert(ByVal Base As Short)
        Dim Digit As Short
        Dim Num() As Short
        Dim Quot() As Short
        Dim UBoundNum, LBoundNum As Short
        If Base < 2 Or Base > 36 Then Exit Sub
        OBase = Base
        ' Output digits needed is about (input digit count) * log(IBase) / log(OBase). For "1F"
        ' from base 16 to base 10, 2 * 1.204 = 2.41 is cut to 2, so ONum gets slots 0..2. Spare
        ' high slots end up as leading zeros.
        UBoundNum = RoundOverInt(Int((UBound(INum) + 1) * Math.Log(IBase) / Math.Log(OBase)))
        LBoundNum = Int(LBound(INum) * Math.Log(IBase) / Math.Log(OBase))
        ReDim ONum(UBoundNum)
        Digit = 0
        ' Repeated division by the target base yields the output digits, least significant first.
        ' Each remainder goes into ONum and each quotient becomes the next numerator. For "1F" to
        ' base 10, the remainders are 1, 3 and 0, giving "031".
        DivideVeryLong(INum, OBase, Quot, ONum(Digit), IBase)
        Digit = Digit + 1
        Do While (Digit <= UBound(ONum))
            DivideVeryLong(Quot, OBase, Num, ONum(Digit), IBase)
            Dim Index As Int16
            ' DivideVeryLong ReDims its output array, which would wipe the numerator if the same
            ' array were passed for both. The quotient is therefore produced in Num and then
            ' copied into Quot.
            ReDim Quot(UBound(Num))
            For Index = LBound(Num) To UBound(Num)
                Quot(Index) = Num(Index)
            Next
            Digit = Digit + 1
        Loop
    End Sub

    ''' <summary>
    ''' Returns the smallest whole number not below Value: 2.4 gives 3, 2 stays 2, and -2.4 gives
    ''' -2.
    ''' </summary>
    Private Function RoundOverInt(ByVal Value As Double) As Double
        'Round double value to 1
        If Value = Int(Value) Then
            RoundOverInt = Value
        Else
            RoundOverInt = Int(Value) + 1
        End If
    End Function

    Private Sub DivideVeryLong(ByRef Numerator() As Short, ByVal Denominator As Short, _
        ByRef QuotientOut() As Short, ByRef Remainder As Short, ByVal Base As Short)
        'Divide an array in base 36 representation by an ordinary number less than 36

        Dim digit As Integer
        Dim matrixcounter As Integer
        Dim ExpectedRemainder As Integer

        ReDim QuotientOut(UBound(Numerator))
        ExpectedRemainder = 0
        digit = 0

        ' Long division runs from the most significant digit at the top index down to index 0. The
        ' running remainder is scaled by the input base before each digit is added. For [15, 1] in
        ' base 16 divided by 10: 1 gives quotient 0 with remainder 1, then 1*16 + 15 = 31 gives
        ' quotient 3 with remainder 1.
        For matrixcounter = UBound(Numerator) To 0 Step -1
            ExpectedRemainder = (ExpectedRemainder * Base) + Numerator(matrixcounter)
            QuotientOut(matrixcounter - digit) = ExpectedRemainder \ Denominator
            ExpectedRemainder = ExpectedRemainder + (-QuotientOut(matrixcounter - digit) * Denominator)
        Next matrixcounter

        ' The final remainder is always below Denominator, so it fits one output digit.
        Remainder = ExpectedRemainder
    End Sub

    Private Function ArrayToString(Optional ByVal Separator As String = DEFAULT_SEPARATOR) As String
        Dim Digit As Short
        Dim Result As String
        Result = ""
        ' The output is built from the highest index down, so the most significant digit comes
        ' first in the string.
        For Digit = UBound(ONum) To LBound(ONum) Step -1
            If Digit = -1 Then Result = Result & Separator
            Result = Result & Digits(ONum(Digit))
        Next Digit
        Return Result
    End Function

    Private Function DeleteZeros(ByVal Word As String, Optional ByVal Separator As String = DEFAULT_SEPARATOR) As String
        'Delete Zeros
        Dim Bias As Short
        Dim Result As String = ""
        Dim ZeroPos As Short
        Result = Word
        ' Leading zeros are stripped first, so an all-zero result such as "000" becomes empty.
        ZeroPos = InStr(1, Result, "0", vbTextCompare)
        ' Leading zeros are removed; for example "0FF" becomes "FF".
        Do While ZeroPos = 1
            Result = Right(Result, Len(Result) - 1)
            ZeroPos = InStr(1, Result, "0", vbTextCompare)
        Loop
        ' Trailing-zero trimming is attempted only when the result contains the separator.
        If Not InStr(1, Result, Separator, vbTextCompare) = 0 Then
            ZeroPos = InStr(Len(Result) - 1, Result, "0", vbTextCompare)
            If ZeroPos = Len(Result) - 1 Then
                Result = Left(Result, Len(Result) - 1)
            End If
            ZeroPos = InStr(Len(Result) - 1, Result, "0", vbTextCompare)
            If ZeroPos = Len(Result) Then
                Result = Left(Result, Len(Result) - 1)
            End If
        End If
        ' An empty result means the value was zero, so "0" is restored.
        If Result = "" Then
            Result = "0"
        End If
        ' A separator left at the very end, with no digits after it, is dropped.
        If InStr(1, Result, Separator, vbTextCompare) = Len(Result) - Len(Separator) + 1 Then
            Result = Left(Result, Len(Result) - Len(Separator))
        End If
        DeleteZeros = Result
    End Function

End Module
