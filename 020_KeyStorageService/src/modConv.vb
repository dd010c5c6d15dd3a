Option Strict Off
Option Explicit On
''' <summary>
''' VeryLongConvert and its helpers keep their working digits in the module-level fields below, so
''' each call overwrites the state left by the previous one.
''' </summary>
Module modConv
	
	'********************************************************************
	'* PURPOSE
	'* Conversion Routines Dec<->Bin<->Hex
	'* Convert really long strings in any number base 2<->36
	'*
	'* PARAMETERS
	'* InputData - Decimal,Binary or Hexadecimal value
	'* Base - may be 2 (binary),8 (octal),10 (decimal),16(hexadecimal)
	'* Separator - decimal separator in numbers, default value = '.'
	'*             You must change separator on ','(comma) if you want
	'*             to use comma as decimal separator
	'* REMARKS
	'* Dec2Bin - Convert Decimal to Binary
	'* Bin2Hex - Convert Binary to Hexadecimal
	'* Hex2Bin - Convert Hexadecimal to Binary
	'* Hex2Dec - Convert Hexadecimal to Decimal
	'* VeryLongConvert - This function converts really long strings in any number base 2<->36
	'********************************************************************
	Public Const B_BIN As Short = 2
	Public Const B_OCT As Short = 8
	Public Const B_DEC As Short = 10
	Public Const B_HEX As Short = 16
	Public Const DEFAULT_SEPARATOR As String = "."
	Public Const COMMA_SEPARATOR As String = ","

	''' <summary>
	''' Digit arrays hold one value per element, least significant digit at index 0.
	''' </summary>
	Private INum() As Short
	Private ONum() As Short
	Private IBase As Short
	Private OBase As Short
	''' <summary>
	''' Maps a digit value 0 to 35 to its character; filled on first use by InitDigits.
	''' </summary>
	Private Digits(35) As String
	
	Public Function Dec2Bin(ByVal InputData As String) As String
		' Errors are skipped and execution continues, so non-numeric input that CDec cannot read
		' can end with a partial or empty result.
		On Error Resume Next
		' Make sure there is at least 1 Value in InputData

		Dim TempData As String
		Dim index As Short
		Dim DecInput As Decimal
		Dim OutputData As String
		Dim DecOutput As String
		Dim TempString As String

		Dec2Bin = "" 'Make sure Dec2Bin is set to empty string
		TempData = "" 'Make sure TempData is set to empty string
		' Empty input gives "0", not an empty string.
		If InputData = "" Then
			Dec2Bin = "0"
			Exit Function
		End If

		'Check for bad conversion chars
		Select Case (InStr(1, InputData.ToString(), DEFAULT_SEPARATOR, CompareMethod.Binary) Or InStr(1, InputData.ToString(), COMMA_SEPARATOR, CompareMethod.Binary)) <> 0
			' Either separator in the input returns an empty string, so only whole numbers are
			' converted.
			Case True
				'All we are doing int the integer conversion
				'Bail out of the function
				Exit Function
		End Select

		TempData = "" 'Set TempData to blank string
		Err.Clear()
		DecInput = CDec(InputData) 'Make sure DecInput is numeric
		If Err.Number <> 0 Then Exit Function
		' Each halving of an odd value leaves .5, a fraction. For
		' 13: 6.5 gives 1, then 6 gives 0, 3 gives 1 and 1 gives 1, collecting "1011".
		Do 'Start Loop
			DecInput = DecInput / 2 'Take DecInput and divide it by two
			'If DecInput = x.5 then it is not a whole number
			Select Case DecInput <> Decimal.Truncate(DecInput)
				Case True 'We got a remainder so add a 1 to binary
					'digit TempData
					TempData = TempData & "1" 'Add to TempData a value of 1
					' Maths to take the remainder make up and subtract
					'that value from DecInput to make sure we don't
					'end up with a number of 1.5 later.
					DecInput = DecInput - 0.5D
					If DecInput < 1 Then Exit Do
				Case False
					TempData = TempData & "0"
					If DecInput < 1 Then Exit Do
			End Select
		Loop 'Carry on looping until we get the right number
		OutputData = ""
		' Bits were collected least significant first. Reversing them turns "1011" into "1101".
		For index = Len(TempData) To 1 Step -1
			DecOutput = Mid(TempData, index, 1)
			OutputData = OutputData & DecOutput
		Next index
		TempString = OutputData
		Dec2Bin = TempString
	End Function
	
	''' <summary>
	''' Any character other than 0 or 1 returns an empty string; empty input gives "0".
	''' </summary>
	Public Function Bin2Hex(ByVal InputData As String) As String
		On Error Resume Next
		Dim BinOutputData As String
		Dim index As Short
		Dim InputSize As Short
		Dim BinTester As String
		Dim TempData As String
		Dim HexData As String
		Dim TempbinString As String
		Dim temp32 As Decimal
		Dim NewTemp32 As Decimal
		Dim pad As Short
		Dim DecalPos As Short

		'Make sure Bin2Hex is set to empty string
		Bin2Hex = ""
		InputSize = Len(InputData)
		For index = 1 To InputSize
			BinTester = Mid(InputData, index, 1)
			If BinTester <> "0" And BinTester <> "1" Then
				Exit Function
			End If
		Next index

		BinOutputData = InputData 'make generic copy of InputData

		' Short input is padded on the left to one 4-bit group, e.g. "101" becomes "0101", giving
		' "5".
		Select Case InputSize
			Case Is < 4
				Select Case InputSize
					Case 3
						BinOutputData = "0" & BinOutputData
					Case 2
						BinOutputData = "00" & BinOutputData
					Case 1
						BinOutputData = "000" & BinOutputData
					Case 0
						Bin2Hex = "0"
						Exit Function
				End Select
			Case 4
				'good 1 digit
			Case Is > 4
				'numbers need to be padded like binary or truncated
				temp32 = Len(InputData)
				' The text after the separator in Length / 4 tells how many zeros are missing. For
				' 6 bits, 6 / 4 = 1.5 gives "5", so "00" is added to make 8 bits.
				NewTemp32 = temp32 / 4
				DecalPos = InStr(1, CStr(NewTemp32), DEFAULT_SEPARATOR, CompareMethod.Binary)
				If DecalPos = 0 Then
					DecalPos = InStr(1, CStr(NewTemp32), COMMA_SEPARATOR, CompareMethod.Binary)
				End If
				' A length that is a whole multiple of 4 needs no padding.
				If DecalPos = 0 Then
					pad = CShort(NewTemp32)
					Exit Select
				Else
					pad = CShort(Mid(CStr(NewTemp32), DecalPos + 1))
				End If
				Select Case pad
					Case 25
						BinOutputData = "000" & BinOutputData
						pad = CShort(Len(BinOutputData) / 4)
					Case 5
						BinOutputData = "00" & BinOutputData
						pad = CShort(Len(BinOutputData) / 4)
					Case 75
						BinOutputData = "0" & BinOutputData
						pad = CShort(Len(BinOutputData) / 4)
					Case Else
						Exit Function
				End Select
		End Select

		'OK its padded we can now go on.
		TempData = ""
		' Each 4-bit group becomes one hex digit, most significant first.
		For index = 1 To Len(BinOutputData) Step 4
			TempbinString = Mid(BinOutputData, index, 4)

			Select Case TempbinString
				Case "0000"
					TempData = TempData & "0"
				Case "0001"
					TempData = TempData & "1"
				Case "0010"
					TempData = TempData & "2"
				Case "0011"
					TempData = TempData & "3"
				Case "0100"
					TempData = TempData & "4"
				Case "0101"
					TempData = TempData & "5"
				Case "0110"
					TempData = TempData & "6"
				Case "0111"
					TempData = TempData & "7"
				Case "1000"
					TempData = TempData & "8"
				Case "1001"
					TempData = TempData & "9"
				Case "1010"
					TempData = TempData & "A"
				Case "1011"
					TempData = TempData & "B"
				Case "1100"
					TempData = TempData & "C"
				Case "1101"
					TempData = TempData & "D"
				Case "1110"
					TempData = TempData & "E"
				Case "1111"
					TempData = TempData & "F"
			End Select

		Next index
		HexData = TempData
		Bin2Hex = HexData
	End Function
	
	''' <summary>
	''' ByRef: the caller's string is trimmed and uppercased in place. A non-hex character returns
	''' an empty string.
	''' </summary>
	Public Function Hex2Bin(ByRef InputData As String) As String
		On Error Resume Next
		Dim index As Short

		Dim TempData As String

		InputData = UCase(RTrim(LTrim(InputData)))
		For index = 1 To Len(InputData)
			If Not (IsNumeric(Mid(InputData, index, 1))) Then
				Select Case Mid(InputData, index, 1)
					Case "A"
					Case "B"
					Case "C"
					Case "D"
					Case "E"
					Case "F"
					Case Else
						Hex2Bin = "" 'Return an empty string if invalid character encountered
						Exit Function
				End Select
			End If
		Next index

		TempData = ""
		' Every hex digit expands to exactly 4 bits with leading zeros kept, so "1F" gives
		' "00011111".
		For index = 1 To Len(InputData)
			Select Case Mid(InputData, index, 1)
				Case "0"
					TempData = TempData & "0000"
				Case "1"
					TempData = TempData & "0001"
				Case "2"
					TempData = TempData & "0010"
				Case "3"
					TempData = TempData & "0011"
				Case "4"
					TempData = TempData & "0100"
				Case "5"
					TempData = TempData & "0101"
				Case "6"
					TempData = TempData & "0110"
				Case "7"
					TempData = TempData & "0111"
				Case "8"
					TempData = TempData & "1000"
				Case "9"
					TempData = TempData & "1001"
				Case "A"
					TempData = TempData & "1010"
				Case "B"
					TempData = TempData & "1011"
				Case "C"
					TempData = TempData & "1100"
				Case "D"
					TempData = TempData & "1101"
				Case "E"
					TempData = TempData & "1110"
				Case "F"
					TempData = TempData & "1111"
			End Select

		Next index

		Hex2Bin = TempData
	End Function
	
	''' <summary>
	''' ByRef: the caller's string is uppercased in place. An invalid character returns 0, so a
	''' result of 0 can also mean bad input. The Double result holds integers exactly only up to
	''' 2^53.
	''' </summary>
	Public Function Hex2Dec(ByRef InputData As String) As Double
		On Error Resume Next
		Dim index As Short
		Dim OutputData As Double
		Dim Multiplier As Double
		OutputData = 0 'Set OutputData to 0
		InputData = UCase(InputData)
		For index = 1 To Len(InputData)
			If Not (IsNumeric(Mid(InputData, index, 1))) Then
				Select Case Mid(InputData, index, 1)
					Case "A"
					Case "B"
					Case "C"
					Case "D"
					Case "E"
					Case "F"
					Case Else
						Hex2Dec = 0 'Return a 0 if invalid character encountered
						Exit Function
				End Select
			End If
		Next index
		' Multiplier starts at 0 so the first pass sets it to 1, then 16, 256 and so on. For "1F":
		' 15 * 1 + 1 * 16 = 31.
		Multiplier = 0
		For index = Len(InputData) To 1 Step -1

			Multiplier = Multiplier * 16
			If Multiplier = 0 Then
				Multiplier = 1 'Change Multiplier into 16 base
				'number 1,16,256,4096 etc
			End If

			Select Case Mid(InputData, index, 1)
				Case "0"
					OutputData = OutputData + 0 * Multiplier
				Case "1"
					OutputData = OutputData + 1 * Multiplier
				Case "2"
					OutputData = OutputData + 2 * Multiplier
				Case "3"
					OutputData = OutputData + 3 * Multiplier
				Case "4"
					OutputData = OutputData + 4 * Multiplier
				Case "5"
					OutputData = OutputData + 5 * Multiplier
				Case "6"
					OutputData = OutputData + 6 * Multiplier
				Case "7"
					OutputData = OutputData + 7 * Multiplier
				Case "8"
					OutputData = OutputData + 8 * Multiplier
				Case "9"
					OutputData = OutputData + 9 * Multiplier

				Case "A"
					OutputData = OutputData + 10 * Multiplier
				Case "B"
					OutputData = OutputData + 11 * Multiplier
				Case "C"
					OutputData = OutputData + 12 * Multiplier
				Case "D"
					OutputData = OutputData + 13 * Multiplier
				Case "E"
					OutputData = OutputData + 14 * Multiplier
				Case "F"
					OutputData = OutputData + 15 * Multiplier


			End Select
		Next index

		Hex2Dec = OutputData
	End Function
	
	
	'********************************************************************
	'* PURPOSE
	'* Convert VERY LARGE  numbers
	'*
	'* PARAMETERS
	'* Word - number to convert
	'* FromBase - base to convert from
	'* ToBase - base to convert to
	'*  BOTH numbers should be in range 2<->36
	'* Separator - decimal separator in input numbers, default value = '.'
	'*             You must change separator on ','(comma) if you want
	'*             to use ',' as decimal separator
	'* REMARKS
	'* This function can convert very LONG numbers
	'*
	'* Analogs of Dec2Bin,...and others
	'*
	'* RETURNS
	'* number in new base
	'********************************************************************
	Public Function VeryLongConvert(ByVal Word As String, ByVal FromBase As Short, ByVal ToBase As Short, Optional ByVal Separator As String = ".") As String

		Dim Result As String
		Result = "" 'Make sure VeryLongConvert is set to empty string

		'Do not try to convert if input values invalid
		If Word = "" Or FromBase < 2 Or FromBase > 36 Or ToBase < 2 Or ToBase > 36 Then
			VeryLongConvert = Result
			Exit Function
		End If

		'Init array if does not init before
		If Digits(35) <> "Z" Then
			InitDigits()
		End If

		'parse number from string to array INum with FromBase
		StringToArray(Word, FromBase, Separator)

		'Do main convert
		Convert(ToBase)

		Result = DeleteZeros(ArrayToString(Separator), Separator) 'Give the result out

		VeryLongConvert = Result

	End Function
	
	
	' Fills Digits with the characters 0..9 and A..Z
	Private Sub InitDigits()
		Dim i As Short
		'fill 0th..9th elements with digits
		For i = 0 To 9
			Digits(i) = CStr(i)
		Next i

		'fill 10th..35th elements with letters A...Z
		For i = 10 To 35
			' Character codes 65 to 90 give "A" to "Z", so value 10 is "A" and 35 is "Z".
			Digits(i) = Chr(i + 55)
		Next i
	End Sub

	Private Sub StringToArray(ByVal Word As String, ByVal Base As Short, Optional ByVal Separator As String = ".")

		Dim i As Short
		Dim DecarPos As Short
		Dim RemovedSize As Short
		Dim SourceSize As Short
		Dim DecarShift As Short

		'Do not try to convert if input values invalid
		If Word = "" Or Base < 2 Or Base > 36 Then

			Exit Sub
		End If
		' Overall procedure aimed to separate fractional part from number
		' and save number without decimal also saving size before and after it
		' to fractional part magnitude.

		'Save the source base
		IBase = CShort(Base)

		'See where is the fractional part
		DecarPos = InStr(1, Word, Separator, CompareMethod.Text)


		' See size of new number (without '.')
		' And relative position of '.' now (decarshift=0)
		If DecarPos = 0 Then
			' Without a separator every character is a digit. "1A3" in base 16 fills INum(0..2)
			' with 3, 10, 1.
			SourceSize = CShort(Len(Word) - 1)
			DecarShift = 0
		Else
			SourceSize = CShort(DecarPos - 2)
			DecarShift = CShort(DecarPos - Len(Word) + Len(Separator) - 1)
		End If
		ReDim INum(SourceSize)

		For i = 0 To Len(Word) - 1
			If i <= Len(Word) - DecarPos And i >= Len(Word) - DecarPos - Len(Separator) + 1 Then
				'Plug to skip '.'
				RemovedSize = CShort(RemovedSize - 1)
			ElseIf DecarShift + i + RemovedSize >= 0 Then
				' Convert and write down next digit in numeric form,
				' starting from the least significant one
				INum(CShort(DecarShift + i + RemovedSize)) = Number(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(Word, i + 1), 1), IBase)
			End If
		Next i 'number of source dgt.

	End Sub
	
	'
	' Name: Number
	' Parameters: Digit - representation of number digit,
	'             Base  - base of source number
	' Returns: number representation of digit.
	'
	' Purpose: Converts character representation of digit to
	'          Number representation.
	'              For example: 9->9, A->10
	'
	Private Function Number(ByVal Digit As String, ByVal Base As Short) As Short

		' Input is uppercased, so "a" and "A" both give 10. A character that is not a digit of
		' Base, such as "G" in base 16, gives 0 instead of an error.
		Dim i As Short

		' Finds index of [0..Base) for Digit

		Number = 0
		'Do not try to convert if input values invalid
		If Digit = "" Or Base < 2 Or Base > 36 Then

			Exit Function
		End If

		For i = 0 To 35
			If i = Base Then Exit For
			If UCase(Digit) = Digits(i) Then
				Number = i
			End If
		Next i

	End Function
	
	
	' Name: Convert
	' Parameters: Base - destination base of source number
	' Returns: none: all data exchange goes throw variables and properties
	'
	' Purpose: Handles array of digts. Parses through it and
	'          produse new set of digits of number in destination base.
	' Called: RoundOverInt, DivideVeryLong
	' Uses: OBase, IBase, INum, ONum
	'
	Private Sub Convert(ByVal Base As Short)
		Dim m As Short
		Dim n As Short
		Dim i As Short
		Dim j As Short
		'all data exchange throw variables and properties!
		Dim itemp() As Short
		Dim itemp1() As Short


		'Do not try to convert if input values invalid
		If Base < 2 Or Base > 36 Then

			Exit Sub
		End If

		OBase = Base
		' m - size of the number in destination base

		m = CShort(RoundOverInt(Int((Information.UBound(INum) + 1) * System.Math.Log(IBase) / System.Math.Log(OBase)))) ' Base does not change.
		' PREFERED value of fractional part in our notation
		n = CShort(Int(Information.LBound(INum) * System.Math.Log(IBase) / System.Math.Log(OBase))) ' n=0

		ReDim ONum(m)
		m = 0 ' I use variable m to count result size
		' Repeated division by OBase. Each remainder is the next output digit, least significant
		' first, and the quotient feeds the next pass. Decimal 13 to binary gives remainders 1, 0,
		' 1, 1.
		DivideVeryLong(INum, OBase, itemp1, ONum(m), IBase) 'this is first division
		m = CShort(m + 1) ' to find value for starting FOR cycle

		For i = m To Information.UBound(ONum)
			' I use divide routine here and before cycle
			DivideVeryLong(itemp1, OBase, itemp, ONum(i), IBase) 'Base does not change.
			' Copy array QuotientOut to Number array for next step
			ReDim itemp1(Information.UBound(itemp))

			For j = Information.LBound(itemp) To Information.UBound(itemp)
				itemp1(j) = itemp(j)
			Next j
		Next i
	End Sub
	
	' Name: RoundOverInt
	' Parameters: Value - any value
	' Returns: Int(Value)+1
	'
	' Purpose: Finds the size needed for the converted number
	'              THIS IS Int(Value)+1, BECAUSE NO NEGATIVES +
	'              EXTRA +1 NEEDED TO RESERVE PLACE FOR REST LONG NUMBER
	'              For example: 11.5 -> 12
	'              Used: when find m
	'
	Private Function RoundOverInt(ByVal Value As Double) As Double

		' The first assignment is always overwritten, so the result is Int(Value) + 1 even for
		' whole values: 12 gives 13 and 11.5 gives 12.
		If Value = Int(Value) Then
			RoundOverInt = Value
		End If
		RoundOverInt = Int(Value) + 1

	End Function
	
	' Name: DivideVeryLong
	' Parameters: Numerator - numerator as array of numbers [0..Base)
	'             Denominator - small number to divide by
	'             QuotientOut - quotient as array of numbers [0..Base)
	'             Remainder - ONE digit [0..Base)
	'             Base - base of the numerator and quotient
	' Returns: none: all data exchange goes throw parameters
	'
	' This function divides long number as array of
	' digits (every digit between 0 and Base-1) by small digit
	' Input: array of digits (the least significant digit first),
	'        base of digits, small digit.
	' Output: array of digits QuotientOut(0..UBound(Numerator))
	'         and the remainder
	'
	Private Sub DivideVeryLong(ByRef Numerator() As Short, ByVal Denominator As Short, ByRef QuotientOut() As Short, ByRef Remainder As Short, ByVal Base As Short)
		' Find max size of quotient
		ReDim QuotientOut(Information.UBound(Numerator))
		Dim i As Short
		Dim Tempacc As Integer
		Dim Carry As Integer

		' cycle from Numerator most significant to least significant
		' digit, accumulating the rest of division

		Tempacc = 0
		Carry = 0 ' No carry yet.
		' Long division from the most significant digit. Tempacc holds the running remainder times
		' Base plus the next digit and stays below Denominator * Base. Carry stays 0, so quotient
		' digit i lands at index i. Dividing [3,1] (decimal 13) by 2 gives quotient [6,0] and
		' remainder 1.
		For i = CShort(Information.UBound(Numerator)) To 0 Step -1
			Tempacc = Tempacc * Base + Numerator(i)
			QuotientOut(i - Carry) = CShort(Tempacc \ Denominator)
			Tempacc = Tempacc + CShort(-QuotientOut(CShort(i - Carry)) * Denominator)
		Next i
		Remainder = CShort(Tempacc)

	End Sub
	
	' Name: ArrayToString
	' Parameters: Optional Parameter: Separator - separator in output string
	' Returns: result in string
	'
	' Uses: Digits, ONum
	'
	Private Function ArrayToString(Optional ByVal Separator As String = ".") As String
		Dim i As Short
		ArrayToString = ""
		' parse up->down so ONum[UBound] -- first most significant number
		' digit. Reads and writes all digits up to fractional part.
		For i = CShort(Information.UBound(ONum)) To Information.LBound(ONum) Step -1
			' The part with '.'
			If i = -1 Then ' When all integer part is written.

				ArrayToString = ArrayToString & Separator
			End If
			' Reading next most significant number digit.
			ArrayToString = ArrayToString & Digits(ONum(i))
		Next i
	End Function
	
	' Name: DeleteZeros
	' Parameters: Word - input string,
	'             Optional Parameters: Separator - separator
	' Returns: string with unnecessary zeros deleted
	'
	' Purpose: Deletes a leading zero and trailing zeros after Separator.
	' Side effect: string 0 will be returned instead of empty string
	'
	Private Function DeleteZeros(ByVal Word As String, Optional ByVal Separator As String = DEFAULT_SEPARATOR) As String
		Dim Result As String
		Result = ""
		Result = Word


		' Only one leading zero is removed.
		If InStr(1, Result, "0", CompareMethod.Text) = 1 Then
			Result = Microsoft.VisualBasic.Right(Result, Len(Result) - 1)
		End If

		If InStr(1, Result, Separator, CompareMethod.Text) Then
			' Delete last zero
			If InStr(Len(Result) - 1, Result, "0", CompareMethod.Text) = Len(Result) - 1 Then
				Result = Microsoft.VisualBasic.Left(Result, Len(Result) - 1)
			End If
			' Delete next last zero
			If InStr(Len(Result) - 1, Result, "0", CompareMethod.Text) = Len(Result) Then
				Result = Microsoft.VisualBasic.Left(Result, Len(Result) - 1)
			End If
		End If
		' If empty then 0
		If Result = "" Then
			Result = "0"
		End If

		' Delete Separator if it last symbol
		If InStr(1, Result, Separator, CompareMethod.Text) = Len(Result) - Len(Separator) + 1 Then
			Result = Microsoft.VisualBasic.Left(Result, Len(Result) - Len(Separator))
		End If

		DeleteZeros = Result
	End Function
	
End Module
