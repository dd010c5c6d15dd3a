''' <summary>
''' Converts number text between decimal, binary and hexadecimal. Dec2Bin turns a non-negative whole
''' decimal string into bits, and Bin2Hex groups bits into hex digits. Hex2Bin expands each hex
''' digit back into four bits, and Hex2Dec sums hex digits weighted by powers of 16 into a Double.
''' Flipper reverses a string. Every function runs under On Error Resume Next and reports rejected
''' input through its return value rather than by raising an error: "" for the String conversions
''' and 0 for Hex2Dec. Hex2Bin and Hex2Dec take their input ByRef and rewrite the caller's variable
''' in upper case.
''' </summary>
Module modConv
    ''' <summary>
    ''' Radix values for binary, octal, decimal and hexadecimal.
    ''' </summary>
    Public Const B_BIN As Short = 2

    Public Const B_OCT As Short = 8

    Public Const B_DEC As Short = 10

    Public Const B_HEX As Short = 16

    ''' <summary>
    ''' Both separators are checked because Double text uses '.' or ',' as the decimal mark
    ''' depending on culture. Dec2Bin relies on this to reject fractional input.
    ''' </summary>
    Public Const DEFAULT_SEPARATOR As String = "."
    Public Const COMMA_SEPARATOR As String = ","

    Dim INum() As Short 'array used to hold input number
    Dim ONum() As Short 'array used to hold output number
    Dim IBase As Short 'input base
    Dim OBase As Short 'output base
    Dim Digits(35) As String


    ''' <summary>
    ''' Empty input gives "0". Input containing '.' or ',' gives "", and that includes grouped
    ''' text such as "1,000". A negative number also gives "". Otherwise the result is the bits,
    ''' most significant first, with no
    ''' leading zeros.
    ''' </summary>
    Public Function Dec2Bin(ByVal InputData As String) As String
        Dim TempString As String

        TempString = "" 'make sure result string is blank
        ' With Resume Next, a CDbl failure on text such as "abc" skips the assignment and leaves
        ' dTempData at its default 0. Such input therefore comes out as "0" rather than "".
        On Error Resume Next

        Dim sResult As String
        Dim itemp As Short
        Dim dTempData As Double
        Dim sTempString As String
        Dim sTempChar As String
        Dim sTempResult As String
        sTempString = ""
        sTempChar = ""
        sTempResult = ""

        ' InStr returns a 1-based position or 0. The Or of the two positions is nonzero when
        ' either separator occurs, which sends any text containing '.' or ',' to the empty branch,
        ' so TempString stays "".
        If InputData = "" Then
            TempString = "0"
        ElseIf InStr(1, InputData.ToString, DEFAULT_SEPARATOR) Or InStr(1, InputData.ToString, modConv.COMMA_SEPARATOR) Then
            'Fractionals are not converted

        Else 'Do Integers here

            sResult = ""
            dTempData = CDbl(InputData)
            ' Exit Function returns straight away with "", skipping the final assignment from
            ' TempString.
            If dTempData < 0 Then
                Dec2Bin = ""
                Exit Function
            End If

            ' Repeated halving produces the bits least significant first. Trace for "6": 6/2=3 is
            ' whole, so "0" is appended. 3/2=1.5 appends "1" and drops to 1. 1/2=0.5 appends "1"
            ' and drops to 0, which is below 1 and ends the loop, giving "011". For "0" the first
            ' pass appends "0" and exits, so the result is "0".
            Do While True
                'Shift number
                dTempData = dTempData / 2
                'store Remainder
                If dTempData <> Int(dTempData) Then
                    ' Halving an odd value leaves .5, so it is not a whole number.
                    ' Subtracting 0.5 keeps only the whole part for the next pass.
                    sResult = sResult & "1"
                    dTempData = dTempData - 0.5
                    If dTempData < 1 Then
                        Exit Do
                    End If
                Else
                    sResult = sResult & "0" 'No remainder thus Bit is zero
                    If dTempData < 1 Then
                        Exit Do
                    End If
                End If
            Loop

            'sResult contains the backwards bits
            sTempResult = ""
            ' Reading sResult from its last character back puts the most significant bit first, so
            ' "011" becomes "110" for input 6.
            For itemp = Len(sResult) To 1 Step -1
                sTempChar = Mid(sResult, itemp, 1)
                sTempResult = sTempResult & sTempChar
            Next itemp
            sResult = sTempResult
            TempString = sResult
        End If

        Dec2Bin = TempString 'return Dec2Bin
    End Function

    ''' <summary>
    ''' Builds the reverse of f by putting each character in front of those already taken: "123"
    ''' goes "1", "21", "321". Empty input returns "".
    ''' </summary>
    Public Function Flipper(ByVal f As String) As String
        Dim TmpString As String, i As Short

        '
        '    Changes an integer string cycle from
        '    Highest to Lowest to Lowest to Highest.
        '

        On Error Resume Next

        TmpString = ""

        For i = 1 To Len(f)
            TmpString = Mid(f, i, 1) & TmpString
        Next

        Flipper = TmpString

    End Function

    Public Function Bin2Hex(ByVal InputData As String) As String
        Dim i, BinLenV As Short
        Dim TmpStr As String
        Dim NumBlocks As Short
        Dim BlockStr As String
        Dim ResultStr As String

        'checks each character for correct input
        On Error Resume Next
        ResultStr = ""

        BinLenV = Len(InputData)
        ' Any character other than '0' or '1', including a space, makes the result "". An empty
        ' string passes this check and is returned as "0" further down.
        For i = 1 To BinLenV
            TmpStr = Mid(InputData, i, 1)
            If TmpStr <> "0" And TmpStr <> "1" Then
                Bin2Hex = ""
                Exit Function
            End If
        Next

        'input only good data b/c bad data exited function

        TmpStr = InputData

        ' Inputs shorter than four bits are left-padded to exactly one block, so "101" becomes
        ' "0101" and converts to "5".
        If BinLenV < 4 Then
            If BinLenV = 3 Then
                'if only three bits add a zero
                TmpStr = "0" & TmpStr
            ElseIf BinLenV = 2 Then
                TmpStr = "00" & TmpStr
            ElseIf BinLenV = 1 Then
                TmpStr = "000" & TmpStr
            ElseIf BinLenV = 0 Then
                Bin2Hex = "0"
                Exit Function
            End If
            NumBlocks = 1
        Else
            If BinLenV = 4 Then NumBlocks = 1
            If BinLenV > 4 Then

                'must add leading zeros if not in blocks of four for bin input
                'Results could come in multiples of 3 while calculators need groups of 4 bits
                Dim Tmp As Decimal
                Dim TMod As Decimal
                Dim NumMod As Short
                ' For longer input the length is divided by four as a Decimal, and the quotient
                ' has a fractional part of .25, .5 or .75 when padding is needed. The digits after
                ' the separator choose 3, 2 or 1 leading zeros; '.' is checked, then ',', because
                ' Decimal.ToString follows the current culture. Example: "101101" has length 6,
                ' and 6/4 = 1.5 gives digits "5", so "00" is prepended to make "00101101".
                Tmp = Len(InputData)
                TMod = Tmp / 4
                NumMod = InStr(1, TMod.ToString, DEFAULT_SEPARATOR)
                If NumMod = 0 Then
                    NumMod = InStr(1, TMod.ToString, COMMA_SEPARATOR)
                End If
                ' A whole quotient such as 8/4 = 2 has no separator, so the length is already a
                ' multiple of four and the bits are used as they are.
                If NumMod = 0 Then
                    NumBlocks = CShort(TMod)
                Else
                    Dim CVal As Short
                    Dim CValStr As String
                    CValStr = Mid(TMod.ToString, NumMod + 1)

                    CVal = CShort(CValStr)
                    If CVal = 25 Then
                        TmpStr = "000" & TmpStr
                        NumBlocks = CShort(Len(TmpStr) / 4)
                    ElseIf CVal = 5 Then
                        TmpStr = "00" & TmpStr
                        NumBlocks = CShort(Len(TmpStr) / 4)
                    ElseIf CVal = 75 Then
                        TmpStr = "0" & TmpStr
                        NumBlocks = CShort(Len(TmpStr) / 4)
                    Else
                        Bin2Hex = ""
                        Exit Function
                    End If
                End If
            Else
                'number not right
            End If
        End If

        'convert every four bits into a hex digit

        BlockStr = ""

        ' Each four-character slice maps to one uppercase hex digit, left to right, so "00101101"
        ' gives "2" then "D", making "2D". Leading zero blocks are kept: "00000001" gives "01".
        For i = 1 To Len(TmpStr) Step 4

            Dim TmpStrV As String
            TmpStrV = Mid(TmpStr, i, 4)
            If TmpStrV = "0000" Then
                BlockStr = BlockStr & "0"
            ElseIf TmpStrV = "0001" Then
                BlockStr = BlockStr & "1"
            ElseIf TmpStrV = "0010" Then
                BlockStr = BlockStr & "2"
            ElseIf TmpStrV = "0011" Then
                BlockStr = BlockStr & "3"
            ElseIf TmpStrV = "0100" Then
                BlockStr = BlockStr & "4"
            ElseIf TmpStrV = "0101" Then
                BlockStr = BlockStr & "5"
            ElseIf TmpStrV = "0110" Then
                BlockStr = BlockStr & "6"
            ElseIf TmpStrV = "0111" Then
                BlockStr = BlockStr & "7"
            ElseIf TmpStrV = "1000" Then
                BlockStr = BlockStr & "8"
            ElseIf TmpStrV = "1001" Then
                BlockStr = BlockStr & "9"
            ElseIf TmpStrV = "1010" Then
                BlockStr = BlockStr & "A"
            ElseIf TmpStrV = "1011" Then
                BlockStr = BlockStr & "B"
            ElseIf TmpStrV = "1100" Then
                BlockStr = BlockStr & "C"
            ElseIf TmpStrV = "1101" Then
                BlockStr = BlockStr & "D"
            ElseIf TmpStrV = "1110" Then
                BlockStr = BlockStr & "E"
            ElseIf TmpStrV = "1111" Then
                BlockStr = BlockStr & "F"
            End If
        Next

        ResultStr = BlockStr

        Bin2Hex = ResultStr
    End Function

    Public Function Hex2Bin(ByRef InputData As String) As String
        Dim InputLen, i As Short
        Dim sTempString As String

        'Converts Hex to Bin
        'Checks for invalid entry the same way as Hex2Dec, based on Bin2Hex
        On Error Resume Next
        sTempString = ""

        ' Because InputData is ByRef, trimming and uppercasing also change the caller's variable,
        ' so " 1f " becomes "1F" there too.
        InputData = UCase(RTrim(LTrim(InputData)))

        'Check input data
        InputLen = Len(InputData)
        ' A character passes if IsNumeric accepts it or if it is A to F. The GoTo skips the
        ' rejection and continues at Next, and any other character returns "".
        For i = 1 To InputLen
            If IsNumeric(Mid(InputData, i, 1)) Then GoTo InputGood
            If Mid(InputData, i, 1) = "A" Then GoTo InputGood
            If Mid(InputData, i, 1) = "B" Then GoTo InputGood
            If Mid(InputData, i, 1) = "C" Then GoTo InputGood
            If Mid(InputData, i, 1) = "D" Then GoTo InputGood
            If Mid(InputData, i, 1) = "E" Then GoTo InputGood
            If Mid(InputData, i, 1) = "F" Then GoTo InputGood
            Hex2Bin = ""
            Exit Function
InputGood:
        Next

        'Convert HEX to BIN

        sTempString = ""
        ' Each hex digit becomes exactly four bits, so the output is four times the input length
        ' and leading zeros remain: "1F" gives "00011111". Empty input returns "".
        For i = 1 To InputLen

            If Mid(InputData, i, 1) = "0" Then
                sTempString = sTempString & "0000"
            ElseIf Mid(InputData, i, 1) = "1" Then
                sTempString = sTempString & "0001"
            ElseIf Mid(InputData, i, 1) = "2" Then
                sTempString = sTempString & "0010"
            ElseIf Mid(InputData, i, 1) = "3" Then
                sTempString = sTempString & "0011"
            ElseIf Mid(InputData, i, 1) = "4" Then
                sTempString = sTempString & "0100"
            ElseIf Mid(InputData, i, 1) = "5" Then
                sTempString = sTempString & "0101"
            ElseIf Mid(InputData, i, 1) = "6" Then
                sTempString = sTempString & "0110"
            ElseIf Mid(InputData, i, 1) = "7" Then
                sTempString = sTempString & "0111"
            ElseIf Mid(InputData, i, 1) = "8" Then
                sTempString = sTempString & "1000"
            ElseIf Mid(InputData, i, 1) = "9" Then
                sTempString = sTempString & "1001"
            ElseIf Mid(InputData, i, 1) = "A" Then
                sTempString = sTempString & "1010"
            ElseIf Mid(InputData, i, 1) = "B" Then
                sTempString = sTempString & "1011"
            ElseIf Mid(InputData, i, 1) = "C" Then
                sTempString = sTempString & "1100"
            ElseIf Mid(InputData, i, 1) = "D" Then
                sTempString = sTempString & "1101"
            ElseIf Mid(InputData, i, 1) = "E" Then
                sTempString = sTempString & "1110"
            ElseIf Mid(InputData, i, 1) = "F" Then
                sTempString = sTempString & "1111"
            Else
                'Invalid character
            End If
        Next
        Hex2Bin = sTempString
    End Function

    Public Function Hex2Dec(ByRef InputData As String) As Double
        Dim InputLen, i As Short
        Dim DecimalValue, PositionValue As Double

        'Converts Hex to Dec
        'Checks for invalid entry the same way as Hex2Bin, based on Bin2Hex
        On Error Resume Next
        DecimalValue = 0

        ' The input is uppercased but not trimmed, so a space fails the check below. As in
        ' Hex2Bin, the ByRef parameter carries the change back to the caller.
        InputData = UCase(InputData)

        'Check input data
        InputLen = Len(InputData)
        For i = 1 To InputLen
            If IsNumeric(Mid(InputData, i, 1)) Then GoTo InputGood
            If Mid(InputData, i, 1) = "A" Then GoTo InputGood
            If Mid(InputData, i, 1) = "B" Then GoTo InputGood
            If Mid(InputData, i, 1) = "C" Then GoTo InputGood
            If Mid(InputData, i, 1) = "D" Then GoTo InputGood
            If Mid(InputData, i, 1) = "E" Then GoTo InputGood
            If Mid(InputData, i, 1) = "F" Then GoTo InputGood
            ' Leaving here returns the Double default 0, the same result as for the input "0".
            Exit Function
InputGood:
        Next

        'Convert HEX to Dec
        PositionValue = 0

        ' Digits are read right to left. PositionValue starts at 0, so the first multiply still
        ' gives 0 and the check sets it to 1; later passes give 16, 256 and so on. Example "1F": F
        ' adds 15 * 1, then 1 adds 1 * 16, for a total of 31.
        For i = InputLen To 1 Step -1
            PositionValue = PositionValue * 16
            If PositionValue = 0 Then
                PositionValue = 1
            End If

            If Mid(InputData, i, 1) = "0" Then
                DecimalValue = DecimalValue + (0 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "1" Then
                DecimalValue = DecimalValue + (1 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "2" Then
                DecimalValue = DecimalValue + (2 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "3" Then
                DecimalValue = DecimalValue + (3 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "4" Then
                DecimalValue = DecimalValue + (4 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "5" Then
                DecimalValue = DecimalValue + (5 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "6" Then
                DecimalValue = DecimalValue + (6 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "7" Then
                DecimalValue = DecimalValue + (7 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "8" Then
                DecimalValue = DecimalValue + (8 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "9" Then
                DecimalValue = DecimalValue + (9 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "A" Then
                DecimalValue = DecimalValue + (10 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "B" Then
                DecimalValue = DecimalValue + (11 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "C" Then
                DecimalValue = DecimalValue + (12 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "D" Then
                DecimalValue = DecimalValue + (13 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "E" Then
                DecimalValue = DecimalValue + (14 * PositionValue)
            ElseIf Mid(InputData, i, 1) = "F" Then
                DecimalValue = DecimalValue + (15 * PositionValue)
            Else
            End If
        Next
        ' Empty input skips both loops and returns 0.
        Hex2Dec = DecimalValue
    End Function

End Module
