''' <summary>
''' Converts a whole-number decimal string to its binary digit string. Dec2Bin halves the value
''' repeatedly, recording each remainder bit from least significant upward, then reverses the
''' collected digits.
''' </summary>
Module modConv
    '# --------------------------------------------- #
    '# Description: modConv.bas
    '# --------------------------------------------- #

    Public Const DEFAULT_SEPARATOR As String = "." 'Seperator above Number
    Public Const COMMA_SEPARATOR As String = ","

    ' The card numbers m_data reads (014 keeps them in its m_cnr).
    Public C1 As String, C2 As String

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
        ' Empty input counts as zero.
        If InputData = "" Then
            data = "0"
            Return data
        End If
        ' A decimal point or comma rejects the input, returning the still-empty data.
        If InStr(1, InputData.ToString, DEFAULT_SEPARATOR) Or InStr(1, InputData.ToString, COMMA_SEPARATOR) Then
            Return data
        End If
        name1 = ""

        ' Clearing first lets Err.Number, under Resume Next, show whether CDec failed.
        Err.Clear()
        S = CDec(InputData)
        If Err.Number <> 0 Then
            Return data
        End If

        ' Example: 6 halves to 3 (bit 0), then 1.5 (bit 1, leaving 1), then 0.5 (bit 1, leaving
        ' 0), collecting "011"; zero collects a single "0".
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
        ' Reversal puts the most significant bit first, so "011" becomes "110".
        For t = Len(name1) To 1 Step -1
            temp1 = Mid(name1, t, 1)
            TEMP2 = TEMP2 + temp1
        Next
        name1 = TEMP2
        data = name1
        Return data
    End Function
End Module
