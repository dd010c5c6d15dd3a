' Helper routines for the module: building a daylight-saving rule string for a year, cycling a tag
' counter, converting between binary digit strings and numbers, and writing trace and error log
' lines. show_err stores the current Err.Number in the shared gbl_errnum and logs it, and
' db_err_proc later reads and clears that value. Log_Error_Events appends to a log file named with
' Driver_ID, and only when Debug_Mode is positive.
Imports OnityInterface
Partial Module m_cnr

    ''' <summary>
    ''' Returns start year, month and day, then "2 0 0", then end year, month and day, then "1 0 0",
    ''' all separated by spaces. Any dsm outside 1–6 gives a fixed default string.
    ''' </summary>
    Public Function DaylightSaving(ByVal Y As Short, ByVal dsm As Short) As String
        Dim sy, td, td1, i As Short
        Dim temp As String = ""
        On Error Resume Next

        sy = Y
        Select Case dsm
            Case 1
                ' Scans March 8–14 for the second Sunday. For example, if March 8 is a Wednesday,
                ' the loop stops at i = 12.
                For i = 8 To 14
                    td = Weekday(DateSerial(sy, 3, i), vbSunday)
                    If td = 1 Then
                        ' td holds a weekday number until a match is found, then the day of the
                        ' month. Any seven consecutive days contain every weekday, so each scan
                        ' finds one.
                        td = i
                        Exit For
                    End If
                Next
                For i = 1 To 7
                    td1 = Weekday(DateSerial(sy, 11, i), vbSunday)
                    If td1 = 1 Then
                        td1 = i
                        Exit For
                    End If
                Next
                temp = sy & " 3 " & td & " 2 0 0 " & sy & " 11 " & td1 & " 1 0 0"
            Case 2
                For i = 1 To 7
                    td = Weekday(DateSerial(sy, 10, i), vbSunday)
                    If td = 1 Then
                        td = i
                        Exit For
                    End If
                Next
                For i = 1 To 7
                    ' The end date for this rule falls in April of the following year.
                    td1 = Weekday(DateSerial(sy + 1, 4, i), vbSunday)
                    If td1 = 1 Then
                        td1 = i
                        Exit For
                    End If
                Next
                temp = sy & " 10 " & td & " 2 0 0 " & (sy + 1) & " 4 " & td1 & " 1 0 0"
            Case 3, 4, 5
                ' Scanning backward from the 31st finds the last Sunday of March, and then of
                ' October.
                For i = 31 To 25 Step -1
                    td = Weekday(DateSerial(sy, 3, i), vbSunday)
                    If td = 1 Then
                        td = i
                        Exit For
                    End If
                Next
                For i = 31 To 25 Step -1
                    td1 = Weekday(DateSerial(sy, 10, i), vbSunday)
                    If td1 = 1 Then
                        td1 = i
                        Exit For
                    End If
                Next
                temp = sy & " 3 " & td & " 2 0 0 " & sy & " 10 " & td1 & " 1 0 0"
            Case 6
                For i = 30 To 24 Step -1
                    td = Weekday(DateSerial(sy, 4, i), vbSunday)
                    ' These rules match weekday 6 in late April and weekday 5 in late September,
                    ' with Sunday counted as 1.
                    If td = 6 Then
                        td = i
                        Exit For
                    End If
                Next
                For i = 30 To 24 Step -1
                    td1 = Weekday(DateSerial(sy, 9, i), vbSunday)
                    If td1 = 5 Then
                        td1 = i
                        Exit For
                    End If
                Next
                temp = sy & " 4 " & td & " 2 0 0 " & sy & " 9 " & td1 & " 1 0 0"
            Case Else
                temp = "1980 1 1 1 0 0 1980 12 1 1 0 0"
        End Select
        Return temp
    End Function
    Public Function utag() As Integer
        Utag_Counter += 1
        ' After it exceeds 32000 the counter resets to 0, so returned values cycle through
        ' 0..32000.
        If Utag_Counter > 32000 Then Utag_Counter = 0
        Return Utag_Counter
    End Function
    Public Function bintodec(ByVal s As String) As Short
        Dim i As Short
        Dim fv As Short
        fv = 0
        For i = 1 To Len(s)
            ' Each character is weighted by 2 to the power of its distance from the right end. For
            ' example, "101" gives 4 + 0 + 1 = 5. Val turns a non-digit character into 0.
            fv = fv + Val(Mid(s, i, 1)) * (2 ^ (Len(s) - i))
        Next i
        bintodec = fv
    End Function
    Public Function dectobin(ByRef d As Short) As String
        Dim i As Short
        Dim s As Short
        Dim y As String = ""

        y = ""
        ' Builds exactly eight bits by greedy subtraction, so 5 becomes "00000101". Because d is
        ' ByRef, the caller's variable is left holding the remainder.
        For i = 7 To 0 Step -1
            s = (d - (2 ^ i))
            If s >= 0 Then
                y = y & "1"
                d = s
            Else
                y = y & "0"
            End If
        Next i
        dectobin = y
    End Function
    Public Sub Add_List(ByVal m As String)
        Trace.WriteLine(m)
    End Sub
    Public Sub show_err(ByVal j As String)
        ' Saved in gbl_errnum so that db_err_proc can inspect it later.
        gbl_errnum = Err.Number
        Log_Error_Events("*** " & j)
        If OS.Display_MCS = True Then Add_List(gbl_errnum & ":  " & j)
    End Sub
    Public Sub Log_Error_Events(ByVal m As String)
        Dim fnum As Integer
        On Error Resume Next
        If Debug_Mode <= 0 Then Exit Sub
        fnum = FreeFile()
        FileOpen(fnum, RemotePath & "\Drivers\" & 24000 & "-" & Driver_ID & ".log", OpenMode.Append)
        ' When ZULU_Time is nonzero, the timestamp is shifted back by the GMT seconds returned
        ' from Get_GMT.
        If ZULU_Time = 0 Then
            PrintLine(fnum, "(" & Now.ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
        Else
            GMT = Get_GMT()
            PrintLine(fnum, "(" & DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
        End If
        FileClose(fnum)
    End Sub
    Public Function db_err_proc() As Boolean
        Select Case gbl_errnum
            ' Only these codes return True. Clearing gbl_errnum makes a repeated call return False
            ' until show_err records a new error.
            Case 91, 3420, 3704, -2147217864
                db_err_proc = True
                Add_List("*** DB Error " & gbl_errnum & " Procedure ***")
                gbl_errnum = 0
            Case Else
                db_err_proc = False
        End Select
    End Function
End Module
