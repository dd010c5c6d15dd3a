''' <summary>
''' Number conversions of the Bosch service (hex and binary digit strings).
''' </summary>
Module modConv
    ''' <summary>
    ''' Hex digits to a number; anything but 0-9/A-F gives 0.
    ''' </summary>
    Public Function Hex2Dec(ByVal InputData As String) As Double
        InputData = UCase(Trim(InputData))
        Hex2Dec = 0
        For Each c As Char In InputData
            Dim d As Integer = "0123456789ABCDEF".IndexOf(c)
            If d < 0 Then Return 0
            Hex2Dec = Hex2Dec * 16 + d
        Next
    End Function

    ''' <summary>
    ''' Four bits per hex digit, leading zeros kept ("5" gives "0101"); anything but 0-9/A-F gives "".
    ''' </summary>
    Public Function Hex2Bin(ByVal InputData As String) As String
        InputData = UCase(Trim(InputData))
        Hex2Bin = ""
        For Each c As Char In InputData
            Dim d As Integer = "0123456789ABCDEF".IndexOf(c)
            If d < 0 Then Return ""
            Hex2Bin &= Convert.ToString(d, 2).PadLeft(4, "0"c)
        Next
    End Function

    ''' <summary>
    ''' A whole decimal number to binary digits ("6" gives "110"); "" gives "0", a fraction or group separator "".
    ''' </summary>
    Public Function Dec2Bin(ByVal InputData As String) As String
        If InputData = "" Then Return "0"
        If InStr(InputData, ".") > 0 Or InStr(InputData, ",") > 0 Then Return ""
        Return Convert.ToString(CLng(Val(InputData)), 2)
    End Function

    ''' <summary>
    ''' The library's binary digits of a decimal number.
    ''' </summary>
    Public Function mDec2Bin(ByVal InputData As String) As String
        Return IS2_Lib.mDec2Bin(InputData)
    End Function
End Module
