''' <summary>
''' Conversion helpers. The very-long conversion keeps its digits and bases in module-level fields,
''' so two such conversions must not run at the same time.
''' </summary>
Module modConv

  ' Numeric bases
  Public Const B_BIN As Short = 2     ' most of these need no definition
  Public Const B_OCT As Short = 8     ' but some are used for clarity
  Public Const B_DEC As Short = 10
  Public Const B_HEX As Short = 16

  Public Const DEFAULT_SEPARATOR = "."  ' constants for some things
  Public Const COMMA_SEPARATOR = ","    ' we might want to do

  ''' <summary>
  ''' Index 0 holds the least significant digit of the integer part; each value is 0 to 35.
  ''' </summary>
  Dim INum() As Short         ' input digits of the number being converted
  ''' <summary>
  ''' Filled least significant digit first by Convert and read back from the top index down by
  ''' ArrayToString.
  ''' </summary>
  Dim ONum() As Short         ' output digits of the converted number
  Dim IBase As Short
  Dim OBase As Short
  ''' <summary>
  ''' Filled on first use by InitDigits with "0" to "9" then "A" to "Z", so a digit value indexes
  ''' its character.
  ''' </summary>
  Dim Digits(0 To 35) As String

  ' * Name: Dec2Bin
  ' * ***************************************************************
  ' * Function purpose: Converts a string of decimals into a
  ' * string of binary digits.
  ' * Function Inputs
  ' * Name       Data type    Description
  ' * InputData  String       Decimal value in string format
  ' ... Outputs
  ' * Name    Data type Description
  ' * Dec2Bin String    Returns the binary value
  ' * ***************************************************************
  Public Function Dec2Bin(ByVal InputData As String) As String
    Dim OutputData As String = ""
    ' Any runtime error continues with the next statement instead of raising to the caller.
    On Error Resume Next

    Dim Working As String
    Dim Counter As Short
    Dim dNumber As Double
    Dim Temp As String
    Dim ReturnTemp As String
    Dim BinaryReturn As String = ""

    Working = ""
    Temp = ""
    ReturnTemp = ""

    ' Some low-quality error catching
    If InputData = "" Then
      OutputData = "0"
      Return OutputData
    End If

    ' A value with a "." or "," returns an empty string, so fractional and grouped input is
    ' refused rather than truncated.
    If InStr(1, InputData.ToString, ".") Or InStr(1, InputData.ToString, ",") Then
      Return OutputData
    End If

    ' Convert to binary
    Working = ""
    ' If CDbl cannot parse the text, the assignment is skipped and dNumber stays 0, which yields
    ' "0".
    dNumber = CDbl(InputData)

    ' Halving an odd value leaves a fraction, which gives bit
    ' 1. Subtracting 0.5 then keeps the whole half. For example, 6 gives 3 ("0"), 1.5 ("1"), 0.5
    ' ("1"), so the bits come out lowest first as "011".
    Do
      dNumber = dNumber / 2
      If dNumber <> Math.Floor(dNumber) Then
        Working = Working + "1"
        dNumber = dNumber - 0.5
        If dNumber < 1 Then
          Exit Do
        End If
      Else
        Working = Working + "0"
        If dNumber < 1 Then
          Exit Do
        End If
      End If
    Loop

    ' Flips the reversed return from above
    Temp = ""
    ' Bits were collected lowest first, so reversing "011" gives "110".
    For Counter = Len(Working) To 1 Step -1
      ReturnTemp = CStr(Mid(Working, Counter, 1))
      Temp = Temp & ReturnTemp
    Next

    Working = Temp

    BinaryReturn = Working

    OutputData = BinaryReturn
    Return OutputData
  End Function
  ' * * Name: Bin2Hex
  ' * ***************************************************************
  ' * Function purpose: Converts a text string representing
  ' * a binary number to hex. The string may contain only
  ' * 0's and 1's, otherwise an empty string is returned
  ' * Function Inputs
  ' * Name      Data type    Description
  ' * Bin2Hex   String       Input data of binary number in string to be converted to hex
  ' ... Outputs
  ' * Name    Data type Description
  ' * Bin2Hex  String    Returns hex string value of the binary value
  ' * ***************************************************************
  Public Function Bin2Hex(ByVal InputData As String) As String
    Dim OutputData As String = ""
    On Error Resume Next

    Dim Working As String
    Dim Temp As String
    Dim Buffer As String
    Dim BinCounter As Short
    Dim BinCount As Short       ' record length of bin string
    Dim Length2 As Short
    Dim Remainder65 As Short
    Dim BigInt As Decimal
    Dim StrTemp As String = ""
    Dim TempIn As String = ""

    BinCount = Len(InputData)

    ' Some low-quality error trapping to insure valid data
    ' Note check occurs before test for zero because it ordinarily
    ' seems that 0 is not an invalid result.  If a binary with no
    ' value is entered, then it returns invalid.
    For BinCounter = 1 To BinCount
      ' Any character other than 0 or 1 makes the result an empty string. An empty input passes
      ' this loop and becomes "0" below.
      Temp = CStr(Mid(InputData, BinCounter, 1))
      If Temp <> "0" And Temp <> "1" Then
        Return OutputData
      End If
    Next

    ' Insert enough leading zeros if necessary
    Working = InputData
    ' Short inputs are padded to exactly one group of four bits, so "101" becomes "0101" and gives
    ' "5".
    If BinCount < 4 Then
      If BinCount = 3 Then
        Working = "0" & Working
      ElseIf BinCount = 2 Then
        Working = "00" & Working
      ElseIf BinCount = 1 Then
        Working = "000" & Working
      ElseIf BinCount = 0 Then
        OutputData = "0"
        Return OutputData
      End If
      Length2 = 1
    ElseIf BinCount = 4 Then
      Length2 = 1
    ElseIf BinCount > 4 Then
      ' Add a zero or two or three to ensure length is multiple of 4
      BigInt = CDec(Len(InputData))
      ' The fractional part of length / 4 shows how many zeros pad the length to a multiple of 4.
      ' For example, length 5 gives 1.25 and three zeros, length 6 gives 1.5 and two, and length 7
      ' gives 1.75 and one.
      BigInt = CType(BigInt / 4, Decimal)

      ' The decimal separator in ToString follows the current culture, so both "." and "," are
      ' searched.
      Remainder65 = InStr(1, BigInt.ToString, ".")
      If Remainder65 = 0 Then
        Remainder65 = InStr(1, BigInt.ToString, ",")
      End If

      If Remainder65 = 0 Then
        Length2 = CType(BigInt, Short)
      Else
        TempIn = Mid(BigInt.ToString, Remainder65 + 1)
        If TempIn = "25" Then
          Working = "000" & Working
          Length2 = Len(Working) \ 4
        ElseIf TempIn = "5" Then
          Working = "00" & Working
          Length2 = Len(Working) \ 4
        ElseIf TempIn = "75" Then
          Working = "0" & Working
          Length2 = Len(Working) \ 4
        Else
          Return OutputData
        End If
      End If
    End If

    Buffer = ""
    ' Each four-bit group maps to one hex digit, most significant first, so "00011111" gives "1F".
    For BinCounter = 1 To Len(Working) Step 4
      StrTemp = Mid(Working, BinCounter, 4)
      If StrTemp = "0000" Then
        Buffer = Buffer & "0"
      ElseIf StrTemp = "0001" Then
        Buffer = Buffer & "1"
      ElseIf StrTemp = "0010" Then
        Buffer = Buffer & "2"
      ElseIf StrTemp = "0011" Then
        Buffer = Buffer & "3"
      ElseIf StrTemp = "0100" Then
        Buffer = Buffer & "4"
      ElseIf StrTemp = "0101" Then
        Buffer = Buffer & "5"
      ElseIf StrTemp = "0110" Then
        Buffer = Buffer & "6"
      ElseIf StrTemp = "0111" Then
        Buffer = Buffer & "7"
      ElseIf StrTemp = "1000" Then
        Buffer = Buffer & "8"
      ElseIf StrTemp = "1001" Then
        Buffer = Buffer & "9"
      ElseIf StrTemp = "1010" Then
        Buffer = Buffer & "A"
      ElseIf StrTemp = "1011" Then
        Buffer = Buffer & "B"
      ElseIf StrTemp = "1100" Then
        Buffer = Buffer & "C"
      ElseIf StrTemp = "1101" Then
        Buffer = Buffer & "D"
      ElseIf StrTemp = "1110" Then
        Buffer = Buffer & "E"
      ElseIf StrTemp = "1111" Then
        Buffer = Buffer & "F"
      End If
    Next

    OutputData = Buffer
    Return OutputData

  End Function


  '
  ' * Name: Hex2Bin
  ' * ****************************************************************
  ' * Function purpose: Converts a Hex string into a binary string
  ' * Function Inputs
  ' * Name        Data Type    Description
  ' * InputData   String       String containing Hex
  ' ... Outputs
  ' * Name    Data type Description
  ' * Hex2bin String    Returns binary string for the hex value
  ' * ****************************************************************
  Public Function Hex2Bin(ByRef InputData As String) As String
    Dim OutputData As String = ""
    On Error Resume Next

    Dim Counter As Short
    Dim BinOut As String = ""

    BinOut = ""

    ' InputData is ByRef, so the caller's variable comes back trimmed and uppercased.
    InputData = UCase(RTrim(LTrim((InputData))))

    For Counter = 1 To Len(InputData)
      ' Anything other than 0-9 or A-F makes the result an empty string.
      If Not IsNumeric(Mid(InputData, Counter, 1)) Then
        If Mid(InputData, Counter, 1) <> "A" Then
          If Mid(InputData, Counter, 1) <> "B" Then
            If Mid(InputData, Counter, 1) <> "C" Then
              If Mid(InputData, Counter, 1) <> "D" Then
                If Mid(InputData, Counter, 1) <> "E" Then
                  If Mid(InputData, Counter, 1) <> "F" Then
                    Return OutputData
                  End If
                End If
              End If
            End If
          End If
        End If
      End If
    Next

    ' Convert the string of hex values to a string of binary values
    BinOut = ""
    ' Every hex digit gives four bits and leading zeros are kept, so "5" gives "0101".
    For Counter = 1 To Len(InputData)
      If Mid(InputData, Counter, 1) = "0" Then
        BinOut = BinOut + "0000"
      ElseIf Mid(InputData, Counter, 1) = "1" Then
        BinOut = BinOut + "0001"
      ElseIf Mid(InputData, Counter, 1) = "2" Then
        BinOut = BinOut + "0010"
      ElseIf Mid(InputData, Counter, 1) = "3" Then
        BinOut = BinOut + "0011"
      ElseIf Mid(InputData, Counter, 1) = "4" Then
        BinOut = BinOut + "0100"
      ElseIf Mid(InputData, Counter, 1) = "5" Then
        BinOut = BinOut + "0101"
      ElseIf Mid(InputData, Counter, 1) = "6" Then
        BinOut = BinOut + "0110"
      ElseIf Mid(InputData, Counter, 1) = "7" Then
        BinOut = BinOut + "0111"
      ElseIf Mid(InputData, Counter, 1) = "8" Then
        BinOut = BinOut + "1000"
      ElseIf Mid(InputData, Counter, 1) = "9" Then
        BinOut = BinOut + "1001"
      ElseIf Mid(InputData, Counter, 1) = "A" Then
        BinOut = BinOut + "1010"
      ElseIf Mid(InputData, Counter, 1) = "B" Then
        BinOut = BinOut + "1011"
      ElseIf Mid(InputData, Counter, 1) = "C" Then
        BinOut = BinOut + "1100"
      ElseIf Mid(InputData, Counter, 1) = "D" Then
        BinOut = BinOut + "1101"
      ElseIf Mid(InputData, Counter, 1) = "E" Then
        BinOut = BinOut + "1110"
      ElseIf Mid(InputData, Counter, 1) = "F" Then
        BinOut = BinOut + "1111"
      End If
    Next

    OutputData = BinOut
    Return OutputData

  End Function

  ' * * Name: Hex2Dec
  ' * *****************************************************************
  ' * Function purpose: Converts a Hex string into a
  ' * decimal value
  ' * Function Inputs
  ' * Name       Data Type     Description
  ' * InputData  String        Contains a string containing hex data
  ' *  Outputs
  ' * Name    Data type Description
  ' * hex2dec double     Returns hex string converted to dec
  ' * *****************************************************************
  Public Function Hex2Dec(ByRef InputData As String) As Double
    On Error Resume Next
    Dim OutputData As Double = 0.0
    Dim Counter As Short
    Dim ByteCount As Short
    Dim Multiplier As Double

    ' InputData is ByRef, so the caller's variable comes back uppercased.
    InputData = UCase(InputData)
    ByteCount = Len(InputData)

    For Counter = 1 To ByteCount
      ' Anything other than 0-9 or A-F makes the result 0, the same as for the input "0".
      If Not IsNumeric(Mid(InputData, Counter, 1)) Then
        If Mid(InputData, Counter, 1) <> "A" Then
          If Mid(InputData, Counter, 1) <> "B" Then
            If Mid(InputData, Counter, 1) <> "C" Then
              If Mid(InputData, Counter, 1) <> "D" Then
                If Mid(InputData, Counter, 1) <> "E" Then
                  If Mid(InputData, Counter, 1) <> "F" Then
                    Hex2Dec = 0
                    Return Hex2Dec
                  End If
                End If
              End If
            End If
          End If
        End If
      End If
    Next

    ' Handle the digits from the least significant one
    Multiplier = 0
    ' Digits are read from the right. Multiplier starts at 0 and is forced to 1 on the first
    ' digit, then becomes 16, 256 and so on. For example, "1F" gives 15*1 + 1*16 = 31.
    For Counter = ByteCount To 1 Step -1
      Multiplier = Multiplier * 16
      If Multiplier = 0 Then Multiplier = 1
      If Mid(InputData, Counter, 1) = "0" Then
        OutputData = OutputData + (0 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "1" Then
        OutputData = OutputData + (1 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "2" Then
        OutputData = OutputData + (2 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "3" Then
        OutputData = OutputData + (3 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "4" Then
        OutputData = OutputData + (4 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "5" Then
        OutputData = OutputData + (5 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "6" Then
        OutputData = OutputData + (6 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "7" Then
        OutputData = OutputData + (7 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "8" Then
        OutputData = OutputData + (8 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "9" Then
        OutputData = OutputData + (9 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "A" Then
        OutputData = OutputData + (10 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "B" Then
        OutputData = OutputData + (11 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "C" Then
        OutputData = OutputData + (12 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "D" Then
        OutputData = OutputData + (13 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "E" Then
        OutputData = OutputData + (14 * Multiplier)
      ElseIf Mid(InputData, Counter, 1) = "F" Then
        OutputData = OutputData + (15 * Multiplier)
      End If
    Next

    ' A Double holds whole numbers exactly only up to 2^53, which is 13 full hex digits plus one
    ' more bit.
    Return OutputData

  End Function


  Public Function VeryLongConvert(ByVal Word As String, ByVal FromBase As Short, ByVal ToBase As Short, Optional ByVal Separator As String = DEFAULT_SEPARATOR) As String

    VeryLongConvert = ""

    ' An empty word or a base outside 2 to 36 returns an empty string.
    If Word = "" Or FromBase < 2 Or FromBase > 36 Or ToBase < 2 Or ToBase > 36 Then
    Else
      'Test if the array Digits is initialized
      'Test cell 35 of the array, if is "Z" the array have values
      If Digits(35) <> "Z" Then
        Call InitDigits()
      End If

      ' This order is needed, because StringToArray sets IBase and INum, which Convert reads to
      ' fill ONum.
      Call StringToArray(Word, FromBase, Separator)
      Call Convert(ToBase)
      VeryLongConvert = DeleteZeros(ArrayToString(Separator), Separator)
    End If
  End Function


  '' @@ Name: InitDigits
  ''' Initialize the array Digits with the valid values: 0-9 A-Z
  Private Sub InitDigits()
    Dim counter As Short
    'write the values 0 to 9
    For counter = 0 To 9
      ' The Short is stored as its text, "0" to "9".
      Digits(counter) = counter
    Next
    'write the values A to Z
    For counter = 10 To 35
      ' Character codes 65 to 90 are "A" to "Z".
      Digits(counter) = Chr(counter + 55)
    Next
  End Sub

  ' * Name: StringToArray
  ' * ****************************************************************************
  ' * Function purpose: Convert a string with any length to an array of digits
  ' * in another base. Non significant zeros are ignored
  ' * Function Inputs
  ' * Name         Data Type    description
  ' * Word         String       String number to convert to base
  ' * Base         Short        Numeric base of the number in String
  ' * Separator     String Optional separator, DEFAULT_SEPARATOR is used as
  ' *  Default
  ' * *************************************************************************
  Private Sub StringToArray(ByVal Word As String, ByVal Base As Short, Optional ByVal Separator As String = DEFAULT_SEPARATOR)

    If Word = "" Or Base < 2 Or Base > 36 Then
      Exit Sub
    End If

    'Set Ibase
    IBase = Base

    Dim Position As Short 'Position of separator at input word
    Dim DecimalLength As Short 'Length of integer part of input word
    Dim NegatedPosition As Short : Dim Counter As Short

    ' Calculate separator's Position
    ' I can't use right because separator could be > 1

    Dim x As Short

    ' A text comparison makes a letter separator match in either case.
    Position = InStr(1, Word, Separator, vbTextCompare)

    If Position = 0 Then
      ' Without a separator every character is an integer digit. For example, "1A2" in base 16
      ' gives INum(0)=2, INum(1)=10, INum(2)=1.
      DecimalLength = Len(Word) - 1
      NegatedPosition = 0
    Else
      DecimalLength = Position - 2
      NegatedPosition = Position - Len(Word) + Len(Separator) - 1
    End If

    ReDim INum(DecimalLength)
    For Counter = 0 To Len(Word) - 1
      ' Skip the separator characters
      If Counter <= Len(Word) - Position And Counter >= Len(Word) - Position - Len(Separator) + 1 Then
        x = x - 1
      ElseIf NegatedPosition + Counter + x >= 0 Then
        ' Right then Left takes the character that is Counter places from the right end.
        INum(NegatedPosition + Counter + x) = Number(Left(Right(Word, Counter + 1), 1), IBase)
      End If
    Next

  End Sub

  ' * Name: Number
  ' * *****************************************************************
  ' * Function purpose: Return the decimal numeric value (0-35) of a
  ' * Digit in Base.
  ' * Function Inputs
  ' * Name          Data Type    Description
  ' * Digit         String       String digit number to convert
  ' * Base          Short        Numeric base of the number in String
  ' ......Output
  ' * Name        Data type Description
  ' * Number      short     Decimal numeric value (0-35) of Digit
  ' * ************************************************************************
  Private Function Number(ByVal Digit As String, ByVal Base As Short) As Short

    Dim Counter As Short
    'Set default value
    Number = 0

    If Digit = "" Or Base < 2 Or Base > 36 Then
      Exit Function
    End If

    ' Only digits below Base are tried, so a character not valid in that base gives 0. For
    ' example, "G" in base 16 gives 0.
    For Counter = 0 To 35
      If Counter = Base Then
        Exit For
      End If
      If UCase(Digit) = Digits(Counter) Then
        Number = Counter
      End If
    Next
  End Function

  ' * Name: Convert
  ' * *********************************************************************************
  ' * Long Division method for convert between bases Numeric array
  ' * Input and Output Digit array are global arrays
  ' * At the end, remove unfilled cells in output array
  ' * Function Inputs
  ' ' * Name    Data Type     Description
  ' * INum      Array(Short)  array with the number to convert
  ' * Base      Short         number of the base to convert
  ' ... Output
  ' * Name     Data type        Description
  ' * ONum      Array(Short)   array with the converted number
  ' * ********************************************************************************
  Private Sub Convert(ByVal Base As Short)

    If Base < 2 Or Base > 36 Then
      Exit Sub
    End If

    OBase = Base
    Dim UpperBound As Short
    Dim Counter As Short
    Dim Counter2 As Short
    Dim LowerBound As Short
    Dim InputArray() As Short
    Dim QuotientArray() As Short

    ' The output digit count is the input digit count times log(IBase)/log(OBase). For example,
    ' "255" to base 16 gives Int(3*0.83)=2, so ONum(0 To 2) holds "0FF".
    UpperBound = RoundOverInt(Int((UBound(INum) + 1) * Math.Log(IBase) / Math.Log(OBase)))
    LowerBound = Int(LBound(INum) * Math.Log(IBase) / Math.Log(OBase))
    ReDim ONum(UpperBound)
    Counter = 0
    ' The first division's remainder is the least significant output digit.
    DivideVeryLong(INum, OBase, InputArray, ONum(Counter), IBase)

    ' Convert the number
    Counter = Counter + 1
    ' Each pass divides the previous quotient by OBase, and its remainder becomes the next higher
    ' output digit.
    While Counter <= UBound(ONum)
      DivideVeryLong(InputArray, OBase, QuotientArray, ONum(Counter), IBase)
      ' The quotient becomes the next numerator. It is copied so that the next call can
      ' redimension QuotientArray.
      ReDim InputArray(UBound(QuotientArray))
      For Counter2 = LBound(QuotientArray) To UBound(QuotientArray)
        InputArray(Counter2) = QuotientArray(Counter2)
      Next Counter2
      Counter = Counter + 1
    End While
  End Sub

  ' * Name: RoundOverInt
  ' * ******************************************************************
  ' * take a real value and round it upper to next integer
  ' * Function inputs
  ' * Name        Data Type   Description
  ' * Value       Double      Double to be rounded over
  ' ... Output
  ' * Name        Data type Description
  ' * RoundOverInt Double    Value itself if it is an integer, otherwise the next Integer
  ' * ************************************************************************
  Private Function RoundOverInt(ByVal Value As Double) As Double

    If Value = Int(Value) Then
      Return Value
    End If

    Return Int(Value) + 1

  End Function

  ' * Name: DivideVeryLong
  ' * *****************************************************************************
  ' * Function purpose: Long Division of an array number array by an integer
  ' * Function Inputs
  ' * Name        Data Type    Description
  ' * Numerator   Array(Short)   Original numerator Array
  ' * Denominator Short          Denominator value
  ' * Base        Short          Base of number
  ' ... Outputs
  ' * quotientout Array(Short)  new Array of the calculation quotient
  ' * Remainder   short         Remainder values of calculation (decimal)
  ' * ****************************************************************************
  Private Sub DivideVeryLong(ByRef Numerator() As Short, ByVal Denominator As Short, ByRef QuotientOut() As Short, ByRef Remainder As Short, ByVal Base As Short)
    ReDim QuotientOut(UBound(Numerator))
    Dim Counter2 As Integer
    Dim Counter As Short

    Dim TempRemainder As Integer = 0
    Counter2 = 0
    ' Long division from the most significant digit. For example, 255 (digits 5,5,2) divided by 16
    ' gives 2 -> q0 r2, 25 -> q1 r9, 95 -> q5 r15, so the quotient is 015 and the remainder is 15.
    For Counter = UBound(Numerator) To 0 Step -1
      TempRemainder = TempRemainder * Base + Numerator(Counter)

      QuotientOut(Counter - Counter2) = TempRemainder \ Denominator
      TempRemainder = TempRemainder + (-QuotientOut(Counter - Counter2) * Denominator)
    Next

    ' after we convert number, the value left in TempRemainder is a "simple"
    ' short and can be moved into Remainder
    Remainder = CShort(TempRemainder)

  End Sub

  ' * Name: ArrayToString
  ' * ******************************************************************************
  ' * Return String derived from ONum() array values
  ' * Function Inputs
  ' * Name       Data Type   Description
  ' * Separator  string      Optional separator string specified in function call
  ' ... Ouputs
  ' * Name           Data type Description
  ' * ArraytoString  String    Converted output string joined together
  ' * ******************************************************************************
  Private Function ArrayToString(Optional ByVal Separator As String = DEFAULT_SEPARATOR) As String

    Dim Counter As Short
    ArrayToString = ""
    For Counter = UBound(ONum) To LBound(ONum) Step -1
      ' Index -1 is the first fractional digit, so the separator goes in front of it.
      If Counter = -1 Then 'Put the separator after the least significant digit
        ArrayToString = ArrayToString & Separator 'Of the integer part
      End If
      ' Each ONum value must be 0 to 35 to index Digits.
      ArrayToString = ArrayToString & Digits(ONum(Counter))
    Next
  End Function

  'Private used only here in this module
  ' * Name: DeleteZeros
  ' * *********************************************************************************
  ' * Delete non significant zeros and the separator if not are necessary
  ' * Function Inputs
  ' * Name         Data Type    Description
  ' * Word         String      Output word without removing non significant zeros
  ' * Separator    String      Optional separator String specified in function
  ' ... Ouput
  ' * Name         Data type Description
  ' * DeleteZeros String    string with the zeros deleted
  ' * *********************************************************************************
  Private Function DeleteZeros(ByVal Word As String, Optional ByVal Separator As String = DEFAULT_SEPARATOR) As String

    Dim Counter As Short
    Dim OutputWord As String = ""
    OutputWord = Word
    ' All leading zeros are removed, which are the extra high cells Convert may leave. For
    ' example, "0FF" gives "FF".
    Counter = InStr(1, OutputWord, "0", vbTextCompare)
    Do While Counter = 1
      OutputWord = Right(OutputWord, Len(OutputWord) - 1)
      Counter = InStr(1, OutputWord, "0", vbTextCompare)
    Loop

    If InStr(1, OutputWord, Separator, vbTextCompare) Then
      Counter = InStr(Len(OutputWord) - 1, OutputWord, "0", vbTextCompare)
      If Counter = Len(OutputWord) - 1 Then
        OutputWord = Left(OutputWord, Len(OutputWord) - 1)
      End If
      Counter = InStr(Len(OutputWord) - 1, OutputWord, "0", vbTextCompare)
      If Counter = Len(OutputWord) Then
        OutputWord = Left(OutputWord, Len(OutputWord) - 1)
      End If
    End If

    ' An all-zero result such as "0" becomes empty above and is restored to "0" here.
    If OutputWord = "" Then
      OutputWord = "0"
    End If
    ' A separator left at the very end is removed, so the result is a whole number.
    If InStr(1, OutputWord, Separator, vbTextCompare) = (Len(OutputWord) - Len(Separator) + 1) Then
      OutputWord = Left(OutputWord, Len(OutputWord) - Len(Separator))
    End If

    DeleteZeros = OutputWord
  End Function

End Module
