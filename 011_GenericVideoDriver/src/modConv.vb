''' <summary>
''' Converts numbers held as text between radixes. Dec2Bin, Bin2Hex, Hex2Bin and Hex2Dec each check
''' their input character by character and return an empty string or zero on bad input instead of
''' raising. VeryLongConvert handles any length and any pair of bases from 2 to 36: StringToArray
''' splits the digits into INum, Convert fills ONum by repeated division, and ArrayToString with
''' DeleteZeros turns the result back into text. These helpers pass data only through module-level
''' fields, so they must run in that order, and one conversion must finish before the next one
''' starts.
''' </summary>
Module modConv

    'conversion statics and constants

    Dim INum() As Short, Digits(35) As String
    ''' <summary>
    ''' ONum holds the output digit values with the least significant at index 0, and IBase and
    ''' OBase hold the two radixes. Together with INum and Digits they carry state between the
    ''' helper routines.
    ''' </summary>
    Dim ONum() As Short, IBase As Short, OBase As Short

    ''' <summary>
    ''' Named radixes within the 2 to 36 range that VeryLongConvert accepts.
    ''' </summary>
    Public Const B_BIN As Short = 2S
    Public Const B_OCT As Short = 8S
    Public Const B_DEC As Short = 10S
    Public Const B_HEX As Short = 16S

    ''' <summary>
    ''' Default Separator for VeryLongConvert and its helpers.
    ''' </summary>
    Public Const DEFAULT_SEPARATOR As String = "."
    Public Const COMMA_SEPARATOR As String = ","

    'dec to bin
    Public Function Dec2Bin(ByVal InputData As String) As String

        'on error code
        On Error Resume Next

        ' Every early exit below returns this empty string: for a fraction, or for text that will
        ' not convert to Double.
        Dec2Bin = ""

        Dim Temp As String, I As Short, InTemp As Double, Temp1 As String, Mid As String, Dot As String, _
            Comma As String, IsOne As String, IsZero As String

        Comma = ","
        Dot = "."
        IsOne = "1"
        IsZero = "0"

        ' Empty input is treated as zero rather than as an error.
        If InputData = "" Then
            Dec2Bin = "0"
            Exit Function
        End If

        ' InStr returns positions, and a non-zero position in either test means a decimal mark is
        ' present. Fractions are not converted.
        If (InStr(1, InputData.ToString, Dot) Or InStr(1, InputData.ToString, Comma)) Then
            Exit Function
        Else

            Temp = ""
            Err.Clear()
            ' A failed implicit conversion sets Err instead of throwing, because of On Error
            ' Resume Next. The Clear above makes sure only this conversion's error is tested.
            InTemp = InputData
            If Err.Number <> 0 Then Exit Function
            ' Repeated halving produces the bits least significant first. For example, 6 gives 3
            ' (bit 0), then 1.5 (bit 1, leaving 1), then 0.5 (bit 1, leaving 0), which builds
            ' "011".
            Do
                InTemp = InTemp / 2

                ' A fractional half means the value was odd, so a 1 is recorded and 0.5 is removed
                ' to keep the integer quotient. Both marks are checked because Double formatting
                ' follows the current culture.
                If (InStr(1, InTemp.ToString, Dot) Or InStr(1, InTemp.ToString, Comma)) Then
                    Temp = Temp & IsOne
                    InTemp = InTemp - 0.5

                    If InTemp < 1 Then
                        Exit Do
                    End If
                Else
                    Temp = Temp & IsZero
                    If InTemp < 1 Then
                        Exit Do
                    End If
                End If
            Loop

            Temp1 = ""

            ' Reverses the bits into most-significant-first order, so "011" becomes "110".
            For I = Len(Temp) To 1 Step -1
                Mid = Microsoft.VisualBasic.Mid(Temp, I, 1)
                Temp1 = Temp1 & Mid
            Next

            Temp = Temp1
            Dec2Bin = Temp
        End If
    End Function

    'bin to hex
    Public Function Bin2Hex(ByVal InputData As String) As String

        'on error code
        On Error Resume Next

        ' Any character other than 0 or 1 leaves this empty result.
        Bin2Hex = ""

        Dim I As Short, TempData As String, J As Short, Temp As String, LoopVar As Short, _
            Temp3 As String, LookUp As String, Temp4 As String

        TempData = ""

        J = Len(InputData)

        For I = 1 To J
            TempData = Microsoft.VisualBasic.Mid(InputData, I, 1)
            If TempData <> "0" And TempData <> "1" Then
                Exit Function
            End If
        Next

        ' Temp starts as Nothing, which concatenation treats as empty, so Temp becomes a copy of
        ' the input.
        Temp = Temp & InputData

        ' Short input is padded to one full group of four bits, and empty input gives "0".
        If J < 4 Then
            If J = 3 Then
                Temp = "0" & Temp
            ElseIf J = 2 Then
                Temp = "00" & Temp
            ElseIf J = 1 Then
                Temp = "000" & Temp
            ElseIf J = 0 Then
                Bin2Hex = "0"
                Exit Function
            End If

            LoopVar = 1
        ElseIf J = 4 Then
            LoopVar = 1
        ElseIf J > 4 Then
            ' The fraction part of length/4 tells how many zeros to prepend: .25 needs 3, .5 needs
            ' 2 and .75 needs 1. For example, "101101" (length 6) gives 1.5, so it becomes
            ' "00101101".
            Dim Temp1 As Decimal, Temp2 As Decimal, InTemp As Short

            Temp1 = Len(InputData)
            Temp2 = Temp1 / 4
            ' The Decimal is formatted with the culture's decimal mark, so both a dot and a comma
            ' are searched for.
            InTemp = InStr(1, Temp2.ToString, ".")

            If InTemp = 0 Then
                InTemp = InStr(1, Temp2.ToString, ",")
            End If

            If InTemp = 0 Then
                LoopVar = Temp2
            Else
                Dim Temp5 As Short
                Temp5 = Mid(Temp2.ToString, InTemp + 1)

                If Temp5 = 25 Then
                    Temp = "000" & Temp
                    LoopVar = (Len(Temp) / 4)
                ElseIf Temp5 = 5 Then
                    Temp = "00" & Temp
                    LoopVar = (Len(Temp) / 4)
                ElseIf Temp5 = 75 Then
                    Temp = "0" & Temp
                    LoopVar = (Len(Temp) / 4)
                Else
                    Exit Function
                End If
            End If
        End If

        Temp3 = ""

        ' Each 4-bit group becomes one hex digit, most significant first, so "00101101" gives
        ' "2D".
        For I = 1 To Len(Temp) Step 4
            Temp4 = Mid(Temp, I, 4)
            If Temp4 = "0000" Then
                Temp3 = Temp3 & "0"
            ElseIf Temp4 = "0001" Then
                Temp3 = Temp3 & "1"
            ElseIf Temp4 = "0010" Then
                Temp3 = Temp3 & "2"
            ElseIf Temp4 = "0011" Then
                Temp3 = Temp3 & "3"
            ElseIf Temp4 = "0100" Then
                Temp3 = Temp3 & "4"
            ElseIf Temp4 = "0101" Then
                Temp3 = Temp3 & "5"
            ElseIf Temp4 = "0110" Then
                Temp3 = Temp3 & "6"
            ElseIf Temp4 = "0111" Then
                Temp3 = Temp3 & "7"
            ElseIf Temp4 = "1000" Then
                Temp3 = Temp3 & "8"
            ElseIf Temp4 = "1001" Then
                Temp3 = Temp3 & "9"
            ElseIf Temp4 = "1010" Then
                Temp3 = Temp3 & "A"
            ElseIf Temp4 = "1011" Then
                Temp3 = Temp3 & "B"
            ElseIf Temp4 = "1100" Then
                Temp3 = Temp3 & "C"
            ElseIf Temp4 = "1101" Then
                Temp3 = Temp3 & "D"
            ElseIf Temp4 = "1110" Then
                Temp3 = Temp3 & "E"
            ElseIf Temp4 = "1111" Then
                Temp3 = Temp3 & "F"
            End If
        Next

        Bin2Hex = Temp3
    End Function

    ''' <summary>
    ''' InputData is ByRef, so the caller's variable receives the trimmed, uppercased text.
    ''' </summary>
    Public Function Hex2Bin(ByRef InputData As String) As String

        'on error code
        On Error Resume Next

        Hex2Bin = ""

        Dim LoopVar As Short, TempData As String

        InputData = UCase(RTrim(LTrim(InputData)))
        LoopVar = Len(InputData)

        For I As Short = 1 To LoopVar
            ' Validation pass: each character must be a digit or A to F, otherwise the result is
            ' an empty string.
            If IsNumeric(Microsoft.VisualBasic.Mid(InputData, I, 1)) Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "A" Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "B" Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "C" Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "D" Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "E" Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "F" Then
            Else
                Exit Function
            End If
        Next

        TempData = ""
        ' Each hex digit expands to exactly four bits and leading zeros are kept, so "1F" gives
        ' "00011111".
        For I As Short = 1 To LoopVar
            If Microsoft.VisualBasic.Mid(InputData, I, 1) = "0" Then
                TempData = TempData & "0000"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "1" Then
                TempData = TempData & "0001"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "2" Then
                TempData = TempData & "0010"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "3" Then
                TempData = TempData & "0011"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "4" Then
                TempData = TempData & "0100"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "5" Then
                TempData = TempData & "0101"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "6" Then
                TempData = TempData & "0110"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "7" Then
                TempData = TempData & "0111"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "8" Then
                TempData = TempData & "1000"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "9" Then
                TempData = TempData & "1001"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "A" Then
                TempData = TempData & "1010"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "B" Then
                TempData = TempData & "1011"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "C" Then
                TempData = TempData & "1100"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "D" Then
                TempData = TempData & "1101"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "E" Then
                TempData = TempData & "1110"
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "F" Then
                TempData = TempData & "1111"
            End If
        Next

        Hex2Bin = TempData
    End Function

    ''' <summary>
    ''' InputData is ByRef and comes back uppercased. Unlike Hex2Bin, it is not trimmed.
    ''' </summary>
    Public Function Hex2Dec(ByRef InputData As String) As Double

        'on error code
        On Error Resume Next

        ' This zero is returned for empty input or any character outside 0 to 9 and A to F.
        Hex2Dec = 0.0#

        Dim Temp As Double, LoopVar As Short, I As Short, Holder As Double

        InputData = UCase(InputData)
        LoopVar = Len(InputData)

        For I = 1 To LoopVar
            If IsNumeric(Microsoft.VisualBasic.Mid(InputData, I, 1)) Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "A" Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "B" Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "C" Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "D" Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "E" Then
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "F" Then
            Else
                Exit Function
            End If
        Next

        Holder = 0.0#

        ' Scans from the rightmost digit. Holder is the place value 1, 16, 256 and so on. Because
        ' it starts at 0, the first multiplication gives 0, which the next line turns into 1. For
        ' example, "1F" gives 15*1 + 1*16 = 31.
        For I = LoopVar To 1 Step -1
            Holder = Holder * 16
            If Holder = 0 Then Holder = 1
            If Microsoft.VisualBasic.Mid(InputData, I, 1) = "0" Then
                Temp = Temp + 0 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "1" Then
                Temp = Temp + 1 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "2" Then
                Temp = Temp + 2 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "3" Then
                Temp = Temp + 3 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "4" Then
                Temp = Temp + 4 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "5" Then
                Temp = Temp + 5 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "6" Then
                Temp = Temp + 6 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "7" Then
                Temp = Temp + 7 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "8" Then
                Temp = Temp + 8 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "9" Then
                Temp = Temp + 9 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "A" Then
                Temp = Temp + 10 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "B" Then
                Temp = Temp + 11 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "C" Then
                Temp = Temp + 12 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "D" Then
                Temp = Temp + 13 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "E" Then
                Temp = Temp + 14 * Holder
            ElseIf Microsoft.VisualBasic.Mid(InputData, I, 1) = "F" Then
                Temp = Temp + 15 * Holder
            Else
            End If
        Next

        Hex2Dec = Temp
    End Function

    ''' <summary>
    ''' Converts Word from FromBase to ToBase, both between 2 and 36, using the digits 0-9 and then
    ''' A-Z. Separator marks where the fractional part starts; the digits after it are dropped.
    ''' </summary>
    Public Function VeryLongConvert(ByVal Word As String, ByVal FromBase As Short, ByVal ToBase As Short, Optional ByVal Separator As String = DEFAULT_SEPARATOR) As String

        ' Empty text or either base outside 2 to 36 returns an empty string.
        VeryLongConvert = ""

        If ((Word = "") Or (FromBase < 2) Or (FromBase > 36) Or (ToBase < 2) Or (ToBase > 36)) Then Exit Function

        ' The digit table is filled on first use, and an unfilled last slot shows that it has not
        ' been built yet.
        If Digits(35) <> "Z" Then InitDigits()

        ' The steps communicate through INum, IBase, ONum and OBase, so this order is required.
        StringToArray(Word, FromBase, Separator)
        Convert(ToBase)
        VeryLongConvert = DeleteZeros(ArrayToString(Separator), Separator)
    End Function

    ''' <summary>
    ''' Digits(I) is the symbol for value I: "0" to "9", then Chr(65) to Chr(90), which are A to Z.
    ''' Number and ArrayToString both index this table.
    ''' </summary>
    Private Sub InitDigits()

        Dim I As Short
        For I = 0 To 9
            Digits(I) = CStr(I)
        Next I

        For I = 10 To 35
            Digits(I) = Chr(I + 55)
        Next I
    End Sub

    Private Sub StringToArray(ByVal Word As String, ByVal Base As Short, Optional ByVal Separator As String = DEFAULT_SEPARATOR)

        Dim I As Short

        Dim Position As Short, LowLimit As Short, Low As Short, High As Short

        If ((Word = "") Or (Base < 2) Or (Base > 36)) Then Exit Sub

        IBase = Base

        ' A text comparison lets a letter separator match in either case.
        Position = InStr(1, Word, Separator, CompareMethod.Text)

        If Position = 0 Then
            High = Len(Word) - 1
            LowLimit = 0
        Else
            High = Position - 2
            LowLimit = Position - Len(Word) + Len(Separator) - 1
        End If

        ReDim INum(High)

        For I = 0 To Len(Word) - 1
            If I <= Len(Word) - Position And I >= Len(Word) - Position - Len(Separator) + 1 Then
                Low = Low - 1
            ElseIf LowLimit + I + Low >= 0 Then
                INum(LowLimit + I + Low) = Number(Left(Right(Word, I + 1), 1), IBase)
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Looks the digit up among the first Base entries of Digits, ignoring case. A symbol not valid
    ''' for the base, such as "G" in base 16 or "9" in base 8, yields 0 rather than an error.
    ''' </summary>
    Private Function Number(ByVal Digit As String, ByVal Base As Short) As Short

        Number = 0
        If ((Digit = "") Or (Base < 2) Or (Base > 36)) Then Exit Function

        Dim I As Short
        For I = 0 To 35
            If I = Base Then Exit For
            If UCase(Digit) = Digits(I) Then Number = I
        Next I
    End Function

    ''' <summary>
    ''' The number of output slots is about n*log(IBase)/log(OBase). For example, "FF" in base 16 to
    ''' base 10 gives Int(2*1.204) = 2, so ONum(0 to 2) holds 2, 5, 5. Surplus slots become leading
    ''' zeros that DeleteZeros removes.
    ''' </summary>
    Private Sub Convert(ByVal Base As Short)

        Dim I, J As Short
        Dim High As Short, Low As Short

        If ((Base < 2) Or (Base > 36)) Then Exit Sub

        OBase = Base
        High = RoundOverInt(Int((UBound(INum) + 1) * Math.Log(IBase) / Math.Log(OBase)))
        Low = Int(LBound(INum) * Math.Log(IBase) / Math.Log(OBase))
        ReDim ONum(High)
        I = 0
        Dim Quotient() As Short
        ' Each division by OBase leaves the next output digit as its remainder, least significant
        ' first. Its quotient feeds the next round.
        DivideVeryLong(INum, OBase, Quotient, ONum(I), IBase)
        I = I + 1
        Dim TempQuotient() As Short
        Do Until I > UBound(ONum)
            DivideVeryLong(Quotient, OBase, TempQuotient, ONum(I), IBase)
            ' The quotient is copied because passing one array as both numerator and output would
            ' let the ReDim in DivideVeryLong clear the digits before they are read.
            ReDim Quotient(UBound(TempQuotient))
            For J = LBound(TempQuotient) To UBound(TempQuotient)
                Quotient(J) = TempQuotient(J)
            Next J
            I = I + 1
        Loop

    End Sub

    ''' <summary>
    ''' Ceiling for non-negative values: 2 stays 2 and 2.3 becomes 3.
    ''' </summary>
    Private Function RoundOverInt(ByVal Value As Double) As Double

        If Value = Int(Value) Then Return Value
        RoundOverInt = Int(Value) + 1

    End Function

    ''' <summary>
    ''' Schoolbook long division of a digit array (index 0 least significant, digits in Base) by a
    ''' small divisor, working from the highest index down. Counter is the running remainder times
    ''' Base plus the next digit. For example, {10, 1} in base 16 divided by 10 gives quotient {2,
    ''' 0} and remainder 6. Counter stays below 36*36, so Integer is large enough.
    ''' </summary>
    Private Sub DivideVeryLong(ByRef Numerator() As Short, ByVal Denominator As Short, ByRef QuotientOut() As Short, ByRef Remainder As Short, ByVal Base As Short)

        Dim I As Short, Counter As Integer, Quo As Integer

        ' The quotient keeps the numerator's length, and its leading zero digits simply divide to
        ' zero in later rounds.
        ReDim QuotientOut(UBound(Numerator))

        For I = UBound(Numerator) To 0 Step -1
            Counter = Counter * Base + Numerator(I)
            QuotientOut(I - Quo) = Counter \ Denominator
            Counter = Counter + -QuotientOut(I - Quo) * Denominator
        Next I
        Remainder = Counter
    End Sub

    ''' <summary>
    ''' Emits ONum from its highest index down, so the most significant digit comes first, mapping
    ''' each value through Digits.
    ''' </summary>
    Private Function ArrayToString(Optional ByVal Separator As String = DEFAULT_SEPARATOR) As String

        Dim I As Short

        ArrayToString = ""

        For I = UBound(ONum) To LBound(ONum) Step -1
            If I = -1 Then ArrayToString = ArrayToString & Separator
            ArrayToString = ArrayToString & Digits(ONum(I))
        Next I
    End Function

    ''' <summary>
    ''' Removes the leading zeros caused by the oversized ONum, so "026" becomes "26".
    ''' </summary>
    Private Function DeleteZeros(ByVal Word As String, Optional ByVal Separator As String = DEFAULT_SEPARATOR) As String

        Dim Position As Short

        DeleteZeros = ""

        DeleteZeros = Word

        Position = InStr(1, DeleteZeros, "0", CompareMethod.Text)
        ' Keeps dropping the first character while it is "0".
        Do While Position = 1
            DeleteZeros = Right(DeleteZeros, Len(DeleteZeros) - 1)
            Position = InStr(1, DeleteZeros, "0", CompareMethod.Text)
        Loop

        If InStr(1, DeleteZeros, Separator, CompareMethod.Text) Then
            Position = InStr(Len(DeleteZeros) - 1, DeleteZeros, "0", CompareMethod.Text)
            If Position = Len(DeleteZeros) - 1 Then
                DeleteZeros = Left(DeleteZeros, Len(DeleteZeros) - 1)
            End If

            Position = InStr(Len(DeleteZeros) - 1, DeleteZeros, "0", CompareMethod.Text)

            If Position = Len(DeleteZeros) Then
                DeleteZeros = Left(DeleteZeros, Len(DeleteZeros) - 1)
            End If
        End If

        ' An all-zero value is stripped to nothing, so it is restored as "0".
        If DeleteZeros = "" Then DeleteZeros = "0"
        ' A separator left at the very end is removed, so "12." becomes "12".
        If InStr(1, DeleteZeros, Separator, CompareMethod.Text) = Len(DeleteZeros) - Len(Separator) + 1 Then
            DeleteZeros = Left(DeleteZeros, Len(DeleteZeros) - Len(Separator))
        End If
    End Function

End Module
