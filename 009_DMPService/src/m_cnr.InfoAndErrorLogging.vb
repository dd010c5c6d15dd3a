' Writes INI-style settings, builds daylight-saving rule strings, converts between binary text and
' numbers, and appends timestamped lines to log files. show_err copies Err.Number into the shared
' gbl_errnum, logs it through Add_List, and may shut the process down. db_err_proc later reads
' gbl_errnum and clears it when it handles the code, so show_err must run first for it to see
' anything. Both log writers shift the timestamp by Get_GMT seconds when ZULU_Time is nonzero.
Imports IS2000Common

Partial Module m_cnr


    Public Sub Write_Info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal DB As String)

        'Local Database    
        On Error GoTo ERR
        Dim res As Integer, filename As String = ""

        ' The file name is LocalPath joined to DB, and the write's result is discarded, so a
        ' failed write goes unnoticed.
        filename = LocalPath & "\" & DB
        res = WritePrivateProfileStringIS(APPname, fld, dta, filename)
        Exit Sub

ERR:    Resume Next

    End Sub

    ''' <summary>
    ''' Same as Write_Info, but the caller passes the full path instead of a name under LocalPath.
    ''' </summary>
    Public Sub Write_Info2(ByVal APPname As String, ByVal fld As String, ByVal dta As String, ByVal filename As String)

        On Error GoTo ERR
        Dim res As Integer

        res = WritePrivateProfileStringIS(APPname, fld, dta, filename)
        Exit Sub

ERR:    Resume Next

    End Sub

    Public Function DaylightSaving(ByVal Y As Int16, ByVal dsm As Int16) As String

        Dim i As Int16, mn As Int16, mx As Int16

        ' Every branch yields two groups of six fields: year, month, day, then 2 or 1, then 0 and
        ' 0.
        DaylightSaving = ""

        ' A date that fails to parse is skipped, so mn or mx stays 0 when no day matches.
        On Error Resume Next

        Select Case dsm
            ' Weekday 1 is Sunday, so this finds the second Sunday of March (days 8 to 14) and the
            ' first Sunday of November.
            Case 1
                'Spring
                For i = 8 To 14
                    If Weekday("3/" & i & "/" & Y) = 1 Then
                        mn = i
                        Exit For
                    End If
                Next i

                'Fall
                For i = 1 To 7
                    If Weekday("11/" & i & "/" & Y) = 1 Then
                        mx = i
                        Exit For
                    End If
                Next i

                DaylightSaving = Y & " 3 " & mn & " 2 0 0 " & Y & " 11 " & mx & " 1 0 0"

            ' Finds the first Sunday of October in Y and the first Sunday of April in the next
            ' year.
            Case 2
                For i = 1 To 7
                    If Weekday("10/" & i & "/" & Y) = 1 Then
                        mn = i
                        Exit For
                    End If
                Next i

                For i = 1 To 7
                    If Weekday("4/" & i & "/" & (Y + 1)) = 1 Then
                        mx = i
                        Exit For
                    End If
                Next i

                DaylightSaving = Y & " 10 " & mn & " 2 0 0 " & Y + 1 & " 4 " & mx & " 1 0 0"

            ' Scanning down from the 31st finds the last Sunday of March and of October.
            Case 3 To 5
                For i = 31 To 25 Step -1
                    If Weekday("3/" & i & "/" & Y) = 1 Then
                        mn = i
                        Exit For
                    End If
                Next i

                For i = 31 To 25 Step -1
                    If Weekday("10/" & i & "/" & Y) = 1 Then
                        mx = i
                        Exit For
                    End If
                Next i

                DaylightSaving = Y & " 3 " & mn & " 2 0 0 " & Y & " 10 " & mx & " 1 0 0"

            ' Finds the last Friday (6) in April and the last Thursday (5) in September, within
            ' each 30-day month's final seven days.
            Case 6
                For i = 30 To 24 Step -1
                    If Weekday("4/" & i & "/" & Y) = 6 Then
                        mn = i
                        Exit For
                    End If
                Next i

                For i = 30 To 24 Step -1
                    If Weekday("9/" & i & "/" & Y) = 5 Then
                        mx = i
                        Exit For
                    End If
                Next i

                DaylightSaving = Y & " 4 " & mn & " 2 0 0 " & Y & " 9 " & mx & " 1 0 0"

            Case Else
                DaylightSaving = "1980 1 1 1 0 0 1980 12 1 1 0 0"

        End Select

    End Function

    Public Function utag() As String 

        ' Tick count and GUID are joined with no separator.
        Return DateTime.Now.Ticks.ToString() & Guid.NewGuid().ToString() 

    End Function

    Public Function bintodec(ByVal s As String) As Int16

        Dim i As Int16

        bintodec = 0

        For i = 1 To Len(s)
            ' Each character is weighted by 2 to the power of its distance from the right end, so
            ' "101" gives 4+0+1=5, and a non-digit character counts as 0.
            bintodec = bintodec + Val("0" & Mid$(s, i, 1)) * 2 ^ (Len(s) - i)
        Next i

    End Function

    ''' <summary>
    ''' d is ByRef and is reduced as bits are taken, so the caller's variable changes: 5 returns
    ''' "00000101" and leaves d at 0.
    ''' </summary>
    Public Function dectobin(ByRef d As Int16) As String

        Dim j As Int16, k As Int16, bin As String

        bin = ""

        dectobin = ""

        For j = 7 To 0 Step -1

            k = d - (2 ^ j)

            If k >= 0 Then
                bin = bin & "1"
                d = k
            Else
                bin = bin & "0"
            End If
        Next j

        dectobin = bin

    End Function

    Public Sub show_err(ByVal j As String)

        ' Reads Err.Number, so this must run while the error is still set, and db_err_proc relies
        ' on the value kept here.
        gbl_errnum = Err.Number

        Add_List(gbl_errnum & ":  " & j)

        Select Case gbl_errnum
            Case -2147467259, -2147217846
                ' These two errors stop the process only when SQL_Server is 1. End runs after
                ' Shutdown. An error inside Shutdown itself is only logged.
                If SQL_Server = 1 And errName <> "err_MDIForm_Unload" Then
                    Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Fatal, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - " & "ERROR: SQL DISCONNECT ! SHUTTING DOWN")
                    Shutdown()
                    End
                End If
        End Select

    End Sub

    Public Sub Add_List(ByVal m As String)

        On Error Resume Next
        Dim i As Integer

        ' Nothing is written unless Debug_Mode is above 0, and each driver gets its own file,
        ' named from Driver_Num and Driver_ID.
        If Debug_Mode > 0 Then

            i = FreeFile
            FileOpen(i, RemotePath & "\Drivers\" & Driver_Num & "-" & Driver_ID & ".log", OpenMode.Append)

            If ZULU_Time = 0 Then
                PrintLine(i, "(" & Now.ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
            Else
                GMT = Get_GMT()
                PrintLine(i, "(" & DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
            End If
            FileClose(i)

        End If

    End Sub


    Public Sub Test_Log(ByVal m As String)

        On Error Resume Next
        Dim i As Integer

        i = FreeFile
        ' Unlike Add_List, this always writes, whatever Debug_Mode is.
        FileOpen(i, RemotePath & "\test.log", OpenMode.Append)

        If ZULU_Time = 0 Then
            PrintLine(i, "(" & Now.ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
        Else
            GMT = Get_GMT()
            PrintLine(i, "(" & DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
        End If
        FileClose(i)

    End Sub

    Public Function db_err_proc() As Boolean

        Select Case gbl_errnum
            Case 91, 3420, 3704, -2147217864
                db_err_proc = True
                Add_List("*** DB Error " & gbl_errnum & " Procedure ***")
                ' Clearing the code means a second call returns False until show_err records a new
                ' error.
                gbl_errnum = 0
            Case Else
                db_err_proc = False
        End Select

    End Function

End Module
