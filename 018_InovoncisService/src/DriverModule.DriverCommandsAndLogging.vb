' Holds shared driver helpers: writing command files, opening or closing the access and hardware
' database connections, writing INI entries, building daylight-saving rule strings, converting
' between binary strings and numbers, and debug logging. Send_Driver_Cmd takes its file names from
' NextUtag, so the shared Utag_Counter sets the name of each command file. show_err copies
' Err.Number into gbl_errnum and db_err_proc later reads and clears it. Both log through Add_List,
' which writes only when Debug_Mode is above zero.
Option Strict Off
Option Explicit On

Imports ADODB
Imports ISCommon
Imports System.ServiceProcess
Imports System.IO
Partial Module DriverModule

    Public Sub Send_Driver_Cmd(ByVal p As String, ByVal msg As String, ByVal c As Short, Optional ByRef ext As String = "")

        ' Because of Resume Next, a failing step such as the copy or the Kill is skipped and the
        ' next step still runs, so the caller gets no error.
        On Error Resume Next
        Dim pathfile As String
        Dim Cmd_File As Short
        Dim u As Integer
        Dim fname As String

        pathfile = "" 'path\filename

        ' FreeFile returns the next unused file number, so this handle does not collide with files
        ' already open.
        Cmd_File = FreeFile() 'iterate file pointer

        u = NextUtag()
        ' extension is used as PID for process that issues the command so that the response is addressed to the originating process

        ext = Left(ext & Right("000" & c, 3), 3)
        ' ext is ByRef, so the caller sees the new value, which is ext followed by c zero-padded
        ' to three digits, then cut to three characters. An empty ext with c=5 gives "005", and
        ' "AB" gives "AB0". 27000 & u joins as text, so u=12 names the file "2700012.005".
        fname = 27000 & u & "." & ext

        FileOpen(Cmd_File, p & "\Commands\" & fname, OpenMode.Output, , , -1)
        PrintLine(Cmd_File, msg)
        FileClose(Cmd_File)
        FileCopy(p & "\" & fname, p & "\Commands\" & fname)

        Kill(p & "\" & fname)
    End Sub
    Public Sub Set_ConneX(ByVal beX As Short)
        On Error GoTo Err_Handler
        Dim c As Short

        ' Connections are opened or closed only when StandAlone_Mode is 0. beX=1 opens both, and
        ' any other value closes both.
        If StandAlone_Mode = 0 Then
            SystemBridge.Data_Error = False

            If beX = 1 Then
                DbConnections.StrCnn = ""
                DB_Access = New ADODB.Connection
                DbConnections.Cnn_Access = SystemBridge.IS2_Lib.ReadSys1("OS", "Cxn_Access_Control")
                DB_Access.Open(DbConnections.Cnn_Access, DB_UserName, DB_Password)

                ' The application role is applied only when SQL_AppRole and SQL_Server are both 1.
                If SQL_AppRole = 1 And SQL_Server = 1 Then
                    SystemBridge.IS2_Lib.AppRole_Set(DB_Access, DB_AppName, DB_AppPassword)
                End If
                DB_Hardware = New ADODB.Connection
                DbConnections.Cnn_Hardware = SystemBridge.IS2_Lib.ReadSys1("OS", "Cxn_Hardware")
                DB_Hardware.Open(DbConnections.Cnn_Hardware, DB_UserName, DB_Password)

                If SQL_AppRole = 1 And SQL_Server = 1 Then
                    SystemBridge.IS2_Lib.AppRole_Set(DB_Hardware, DB_AppName, DB_AppPassword)
                End If
                SystemBridge.IS2_Lib.Init_CXN("access", 1, 1)
                SystemBridge.IS2_Lib.Init_CXN("hardware", 1, 1)
            Else
                DB_Access.Close()
                DB_Hardware.Close()
            End If
        End If
        Exit Sub
Err_Handler:
        err_Log("Data Error occured in Set_Connex")
        If SystemBridge.Display_MCS Then Add_List("!!!!!!  Data Error " & Err.Number & "- " & Err.Description)

        c = FreeFile()
        ' When opening fails with a free file number, the minute stamp is recorded and the sub
        ' ends without resuming. A failure while closing resumes at the line after the one that
        ' failed.
        If c > 0 And beX = 1 Then
            ' Uses a 12-hour "hh", so the stamp changes at most once a minute.
            If SystemBridge.Data_Error_Time <> Now.ToString("MM/dd/yyyy") + ":" + Now.ToString("hh:mm") Then
                SystemBridge.Data_Error_Time = Now.ToString("MM/dd/yyyy") + ":" + Now.ToString("hh:mm")
            End If
        Else
            Resume Next
        End If
    End Sub

    Public Sub Write_Info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal DB As String)
        On Error GoTo Err_Handler

        Dim Res As Integer
        Dim tmpstr As String

        tmpstr = ""
        tmpstr = LocalPath & "\" & DB
        ' Writes key fld=dta under section APPname in the file LocalPath\DB. The return value is
        ' ignored.
        Res = WritePrivateProfileString(APPname, fld, dta, tmpstr)

        Exit Sub
Err_Handler:
        Resume Next
    End Sub


    Public Sub Write_Info2(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal filename As String)
        On Error GoTo Err_Handler

        Dim Res As Integer

        Res = WritePrivateProfileString(APPname, fld, dta, filename)

        Exit Sub
Err_Handler:
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns "startYear startMonth startDay 2 0 0 endYear endMonth endDay 1 0 0" for rule dsm.
    ''' Any dsm outside 1 to 6 returns a fixed 1980 line.
    ''' </summary>
    Public Function DaylightSaving(ByVal Y As Short, ByVal dsm As Short) As String
        Dim DSLine As String
        Dim DSStart, DSEnd As Short
        Dim L, F As Short

        DSLine = ""
        On Error Resume Next
        L = Y

        Select Case dsm
            Case 1
                ' Days 8 to 14 hold the second Sunday. If March 1 is a Sunday, the loop stops at
                ' F=8.
                For F = 8 To 14
                    If Weekday(CDate("3/" & F & "/" & L), FirstDayOfWeek.Sunday) = 1 Then
                        DSStart = F
                        Exit For
                    End If
                Next
                For F = 1 To 7
                    If Weekday(CDate("11/" & F & "/" & L), FirstDayOfWeek.Sunday) = 1 Then
                        DSEnd = F
                        Exit For
                    End If
                Next
                DSLine = L & " 3 " & DSStart & " 2 0 0 " & L & " 11 " & DSEnd & " 1 0 0"
            Case 2
                For F = 1 To 7
                    If Weekday(CDate("10/" & F & "/" & L), FirstDayOfWeek.Sunday) = 1 Then
                        DSStart = F
                        Exit For
                    End If
                Next
                For F = 1 To 7
                    ' Under rule 2 the period ends in April of the following year, so the end year
                    ' is L+1.
                    If Weekday(CDate("4/" & F & "/" & (L + 1)), FirstDayOfWeek.Sunday) = 1 Then
                        DSEnd = F
                        Exit For
                    End If
                Next
                DSLine = L & " 10 " & DSStart & " 2 0 0 " & L + 1 & " 4 " & DSEnd & " 1 0 0"
            Case 3 To 5
                ' Scanning down from 31 to 25 finds the last Sunday of the month.
                For F = 31 To 25 Step -1
                    If Weekday(CDate("3/" & F & "/" & L), FirstDayOfWeek.Sunday) = 1 Then
                        DSStart = F
                        Exit For
                    End If
                Next
                For F = 31 To 25 Step -1
                    If Weekday(CDate("10/" & F & "/" & L), FirstDayOfWeek.Sunday) = 1 Then
                        DSEnd = F
                        Exit For
                    End If
                Next
                DSLine = L & " 3 " & DSStart & " 2 0 0 " & L & " 10 " & DSEnd & " 1 0 0"
            Case 6
                For F = 30 To 24 Step -1
                    ' With Sunday as day 1, FirstDayOfWeek.Friday equals 6, so this finds the last
                    ' Friday of April. The Thursday check in the next loop compares against 5.
                    If Weekday(CDate("4/" & F & "/" & L), FirstDayOfWeek.Sunday) = FirstDayOfWeek.Friday Then
                        DSStart = F
                        Exit For
                    End If
                Next
                For F = 30 To 24 Step -1
                    If Weekday(CDate("9/" & F & "/" & L), FirstDayOfWeek.Sunday) = FirstDayOfWeek.Thursday Then
                        DSEnd = F
                        Exit For
                    End If
                Next
                DSLine = L & " 4 " & DSStart & " 2 0 0 " & L & " 9 " & DSEnd & " 1 0 0"
            Case Else
                DSLine = "1980 1 1 1 0 0 1980 12 1 1 0 0"
        End Select
        DaylightSaving = DSLine
    End Function
    Public Function NextUtag() As Integer
        Utag_Counter = Utag_Counter + 1
        ' Values run 1 to 32000 and then wrap to 0, so file names repeat after 32001 calls.
        If Utag_Counter > 32000 Then
            Utag_Counter = 0
        End If
        NextUtag = Utag_Counter
    End Function

    Public Function bintodec(ByVal s As String) As Short
        Dim a As Short
        bintodec = 0
        For a = 1 To Len(s)
            ' Each digit is weighted by its power of two, so "101" gives 4+0+1=5. Non-digit
            ' characters count as 0.
            bintodec = bintodec + Val(Mid(s, a, 1)) * 2 ^ (Len(s) - a)
        Next
    End Function
    Public Function dectobin(ByRef d As Short) As String
        Dim d1, a As Short
        Dim s As String
        s = ""
        ' Builds eight bits, most significant bit first, by subtracting powers of two. For
        ' example, 5 gives "00000101". Any d of 255 or more gives "11111111". The caller's d is
        ' reduced to the leftover amount.
        For a = 7 To 0 Step -1
            d1 = d - 2 ^ a
            If d1 < 0 Then
                s = s & "0"
            Else
                s = s & "1"
                d = d1
            End If
        Next
        dectobin = s
    End Function
    Public Sub show_err(ByVal j As String)
        ' Err.Number is captured here so that db_err_proc can classify it later.
        gbl_errnum = Err.Number
        If SystemBridge.Display_MCS Then
            Add_List(CStr(gbl_errnum) & ":  " & j)
        End If
    End Sub
    Public Sub Add_List(ByVal m As String)
        Dim x As Integer
        On Error Resume Next
        If Debug_Mode > 0 Then
            x = FreeFile()
            FileOpen(x, RemotePath & "\Drivers\" & 27000 & "-" & Driver_ID & ".log", OpenMode.Append)
            If ZULU_Time = 0 Then
                ' Each call appends one line to RemotePath\Drivers\27000-Driver_ID.log, stamped
                ' with 24-hour local time.
                PrintLine(x, "(" + Now.ToString("MM/dd/yyyy  HH:mm:ss") + ")  " & m)
            Else 'Convert to ZULU Time
                GmtOffset = Get_GMT()
                ' In ZULU mode, GmtOffset seconds are subtracted from local time before the time
                ' is formatted.
                PrintLine(x, "(" + DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MM/dd/yyyy  HH:mm:ss") + ")  " & m)
            End If
            FileClose(x)
        End If
    End Sub

    Public Function db_err_proc() As Boolean
        Select Case gbl_errnum
            Case &H80040E38, 91, 3420, 3704
                db_err_proc = True
                Add_List("*** DB Error " & gbl_errnum & " Procedure ***")
                ' Clearing gbl_errnum makes a second call return False until show_err records a
                ' new error.
                gbl_errnum = 0
            Case Else
                db_err_proc = False
        End Select
    End Function
End Module
