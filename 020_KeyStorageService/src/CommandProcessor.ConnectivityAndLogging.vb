' Handles database connection setup and teardown, TCP status messages, INI-style setting writes,
' daylight-saving rule strings, small number and date conversions, and file logging. These
' routines share module-level state: the three ADODB connections, gbl_errnum, and flags such as
' Debug_Mode and ZULU_Time. show_err sets gbl_errnum, and db_err_proc later reads and clears it.
' Set_ConneX(1) has to open the connections before any other value closes them.
Imports System.Threading.Thread
Imports System.Net.Sockets
Imports System.Text
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports IS2000Common
Imports IS2000Common.Enums

Partial Module CommandProcessor


    ''' <summary>
    ''' When not in standalone mode, beX = 1 opens the access, hardware and events connections from
    ''' strings read out of the system settings; any other value closes all three. The application
    ''' role is applied only when both SQL_AppRole and SQL_Server are 1.
    ''' </summary>
    Sub Set_ConneX(ByVal beX As Int16)
        On Error GoTo Set_ConneX_Error
        If StandAlone_Mode = 0 Then
            SystemApi.Data_Error = False
            If beX = 1 Then
                With DB_CNX
                    .StrCnn = ""
                    DB_Access = New ADODB.Connection
                    .Cnn_Access = SystemApi.IS2_Lib.ReadSys1("OS", "Cxn_Access_Control")
                    DB_Access.Open(.Cnn_Access, DB_UserName, DB_Password)
                    If SQL_AppRole = 1 And SQL_Server = 1 Then
                        Call SystemApi.IS2_Lib.AppRole_Set(DB_Access, DB_AppName, DB_AppPassword)
                    End If

                    DB_Hardware = New ADODB.Connection
                    .Cnn_Hardware = SystemApi.IS2_Lib.ReadSys1("OS", "Cxn_Hardware")
                    DB_Hardware.Open(.Cnn_Hardware, DB_UserName, DB_Password)
                    If SQL_AppRole = 1 And SQL_Server = 1 Then
                        Call SystemApi.IS2_Lib.AppRole_Set(DB_Hardware, DB_AppName, DB_AppPassword)
                    End If

                    DB_Events = New ADODB.Connection
                    .Cnn_Events = SystemApi.IS2_Lib.ReadSys1("OS", "Cxn_Events")
                    DB_Events.Open(.Cnn_Events, DB_UserName, DB_Password)
                    If SQL_AppRole = 1 And SQL_Server = 1 Then
                        Call SystemApi.IS2_Lib.AppRole_Set(DB_Events, DB_AppName, DB_AppPassword)
                    End If

                    Call SystemApi.IS2_Lib.Init_CXN("access", 1, 1)
                    Call SystemApi.IS2_Lib.Init_CXN("hardware", 1, 1)
                End With
            Else
                DB_Access.Close()
                DB_Hardware.Close()
                DB_Events.Close()
            End If
        End If
        Exit Sub
' On the close path, Resume Next continues with the next Close, so one failing close does not skip
' the rest. On the open path the routine ends after the handler, leaving any connections not yet
' opened unopened.
Set_ConneX_Error:
        Call err_Log("Data Error occured in Set_Connex")

        If SystemApi.Display_MCS Then Call Add_List("!!!!!!  Data Error " & Err.Number & "- " & Err.Description)
        Dim NextNum As Int16 = FreeFile()
        If NextNum > 0 And beX = 1 Then
            ' The stamp changes at most once per minute. "hh" is a 12-hour clock, so 14:05 is
            ' stored as "02:05".
            If SystemApi.Data_Error_Time <> Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm") Then
                SystemApi.Data_Error_Time = Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm")
            End If
        Else
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Each message gets its own short-lived TCP connection to Web_IP:SDK_Port. The Finally block
    ''' releases the socket even when Connect or Write throws, and the exception still reaches the
    ''' caller. ASCII encoding replaces any non-ASCII character with "?".
    ''' </summary>
    Sub Send_Data(ByVal strMsg As String)
        Dim Client As New System.Net.Sockets.TcpClient()
        Try
            Client.Connect(Web_IP, CInt(SDK_Port))
            Dim NetStream As NetworkStream = Client.GetStream()
            Dim Msg() As [Byte] = System.Text.Encoding.ASCII.GetBytes(strMsg)
            NetStream.Write(Msg, 0, Msg.Length)
        Finally
            Client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' In DriverMode 1, the status_controllers and status_drivers sections go over TCP instead of
    ''' to a file. Every other case writes to DB under LocalPath. Errors are resumed, so a failed
    ''' send or write is silently dropped.
    ''' </summary>
    Sub Write_Info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal DB As String)
        On Error GoTo WriteInfo_err
        Dim FileName As String = ""
        Select Case DriverMode
            Case 1
                Select Case LCase(APPname)
                    Case "status_controllers"
                        ' The controller number is the numeric value of DB's last three
                        ' characters. For example, "CTRL012" gives Val("0012") = 12, so the
                        ' message reads "<controller> ID.12 fld=dta</controller>". The "0" prefix
                        ' makes an empty or non-numeric tail yield 0.
                        Call Send_Data("<controller> " & Driver_ID & "." & Val("0" & Right(DB, 3)) & " " & fld & "=" & dta & "</controller>" & vbCr)
                        Exit Sub
                    Case "status_drivers"
                        Call Send_Data("<driver> " & Driver_ID & " " & fld & "=" & dta & "</driver>" & vbCr)
                        Exit Sub
                    Case Else
                        FileName = LocalPath & "\" & DB
                End Select
            Case Else
                FileName = LocalPath & "\" & DB
        End Select
        Call WritePrivateProfileStringIS(APPname, fld, dta, FileName)
        Exit Sub
WriteInfo_err:
        Resume Next
    End Sub

    ''' <summary>
    ''' Same as the file branch of Write_Info, except the caller supplies the full file path.
    ''' </summary>
    Sub Write_Info2(ByVal APPname As String, ByVal fld As String, ByVal dta As String, ByVal filename As String)
        On Error GoTo WriteInfo_err
        Call WritePrivateProfileStringIS(APPname, fld, dta, filename)
        Exit Sub
WriteInfo_err:
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns "startYear month day hour 0 0 endYear month day hour 0 0" for the selected region.
    ''' For example, dsm 1 with 2024 finds March 10 and November 3, giving "2024 3 10 2 0 0 2024 11
    ''' 3 1 0 0". Y does not choose the branch; only dsm does. If a day is not found, s_start or
    ''' s_end stays 0.
    ''' </summary>
    Function DaylightSaving(ByVal Y As Int16, ByVal dsm As Int16) As String
        Dim ret_dst As String = ""
        Dim i, s_start, s_end As Int16
        On Error Resume Next
        Select Case Y
            Case Else
                Select Case dsm
                    Case 1 'Canada & USA
                        ' The second Sunday of March must fall between the 8th and the 14th, and
                        ' the first Sunday of November between the 1st and the 7th.
                        For i = 8 To 14
                            If Weekday(CDate("3/" & i & "/" & Y), FirstDayOfWeek.Sunday) = 1 Then
                                s_start = i
                                Exit For
                            End If
                        Next
                        For i = 1 To 7
                            If Weekday(CDate("11/" & i & "/" & Y), FirstDayOfWeek.Sunday) = 1 Then
                                s_end = i
                                Exit For
                            End If
                        Next
                        ret_dst = Y & " 3 " & s_start & " 2 0 0 " & Y & " 11 " & s_end & " 1 0 0"
                    Case 2 'Australia
                        For i = 1 To 7
                            If Weekday(CDate("10/" & i & "/" & Y), FirstDayOfWeek.Sunday) = 1 Then
                                s_start = i
                                Exit For
                            End If
                        Next
                        For i = 1 To 7
                            ' The southern-hemisphere period crosses the new year, so the end date
                            ' is looked up in April of Y + 1.
                            If Weekday(CDate("4/" & i & "/" & (Y + 1)), FirstDayOfWeek.Sunday) = 1 Then
                                s_end = i
                                Exit For
                            End If
                        Next
                        ret_dst = Y & " 10 " & s_start & " 2 0 0 " & (Y + 1) & " 4 " & s_end & " 1 0 0"
                    Case 3, 4, 5 'Europe, Middle East
                        ' Scanning down from the 31st finds the last Sunday of March or October.
                        For i = 31 To 25 Step -1
                            If Weekday(CDate("3/" & i & "/" & Y), FirstDayOfWeek.Sunday) = 1 Then
                                s_start = i
                                Exit For
                            End If
                        Next
                        For i = 31 To 25 Step -1
                            If Weekday(CDate("10/" & i & "/" & Y), FirstDayOfWeek.Sunday) = 1 Then
                                s_end = i
                                Exit For
                            End If
                        Next
                        ret_dst = Y & " 3 " & s_start & " 2 0 0 " & Y & " 10 " & s_end & " 1 0 0"
                    ' Weekday 6 is Friday and 5 is Thursday, so this finds the last Friday of
                    ' April and the last Thursday of September. April has 30 days, so its scan
                    ' starts at 30.
                    Case 6 'Egypt
                        For i = 30 To 24 Step -1
                            If Weekday(CDate("4/" & i & "/" & Y), FirstDayOfWeek.Sunday) = 6 Then
                                s_start = i
                                Exit For
                            End If
                        Next
                        For i = 30 To 24 Step -1
                            If Weekday(CDate("9/" & i & "/" & Y), FirstDayOfWeek.Sunday) = 5 Then
                                s_end = i
                                Exit For
                            End If
                        Next
                        ret_dst = Y & " 4 " & s_start & " 2 0 0 " & Y & " 9 " & s_end & " 1 0 0"
                    Case Else
                        ret_dst = "1980 1 1 1 0 0 1980 12 1 1 0 0"
                End Select
        End Select
        Return ret_dst
    End Function

    ''' <summary>
    ''' The tick count makes tags from different moments differ, and the GUID separates tags created
    ''' within the same tick.
    ''' </summary>
    Function GenerateUniqueTag() As String
        Return DateTime.Now.Ticks.ToString & System.Guid.NewGuid.ToString
    End Function

    ''' <summary>
    ''' Each character is weighted by 2 raised to its distance from the right end. For example,
    ''' "1010" gives 8 + 2 = 10. Non-digit characters count as 0 through Val("0" &amp; c).
    ''' </summary>
    Function bintodec(ByVal s As String) As Int16
        Dim p, ret_bin As Int16
        ret_bin = 0
        For p = 1 To Len(s)
            ret_bin = ret_bin + Val("0" & Mid(s, p, 1)) * (2 ^ (Len(s) - p))
        Next p
        bintodec = ret_bin
    End Function

    ''' <summary>
    ''' Builds exactly eight characters by greedy subtraction from 128 down to 1. Because d is
    ''' ByRef, the caller's variable keeps the remainder. For 5 the result is "00000101" and d
    ''' becomes 0; for 300 it is "11111111" and d becomes 45. Negative input gives "00000000".
    ''' </summary>
    Function dectobin(ByRef d As Int16) As String
        Dim i, buff As Int16
        Dim b As String
        Dim ret_bin As String = ""
        ret_bin = ""
        For i = 7 To 0 Step -1
            buff = d - (2 ^ i)
            If buff >= 0 Then
                ret_bin = ret_bin & "1"
                d = buff
            Else
                ret_bin = ret_bin & "0"
            End If
        Next i
        b = ret_bin
        dectobin = b
    End Function

    ''' <summary>
    ''' Stores Err.Number in gbl_errnum for db_err_proc and lists it. For the two listed codes with
    ''' SQL_Server set, it logs, runs Shutdown, and then End stops the process immediately.
    ''' </summary>
    Sub show_err(ByVal j As String)
        gbl_errnum = Err.Number

        Call Add_List(CStr(gbl_errnum) & ":  " & j)
        If gbl_errnum = &H80040E4A Or gbl_errnum = &H80004005 Then
            If SQL_Server = 1 Then
                Call Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISDetail, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - ERROR: SQL DISCONNECT ! SHUTTING DOWN")
                Call Shutdown()
                End
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only when Debug_Mode &gt; 0. Each call opens, appends to and closes
    ''' "Driver_Num-Driver_ID.log" under RemotePath\Drivers, and logging errors are swallowed.
    ''' </summary>
    Sub Add_List(ByVal m As String)
        On Error Resume Next
        If Debug_Mode > 0 Then
            Dim NextNum As Integer = FreeFile()
            FileOpen(NextNum, RemotePath & "\Drivers\" & Driver_Num & "-" & Driver_ID & ".log", OpenMode.Append)
            If ZULU_Time = 0 Then
                PrintLine(NextNum, "(" & Now.ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
            Else
                ' With ZULU_Time set, Get_GMT's value in seconds is subtracted from local time. A
                ' value of 3600, for example, stamps the line one hour earlier.
                GmtOffset = Get_GMT()
                PrintLine(NextNum, "(" & DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
            End If
            FileClose(NextNum)
        End If
    End Sub

    ''' <summary>
    ''' Same as Add_List, but it always writes, regardless of Debug_Mode, to test.log directly under
    ''' RemotePath.
    ''' </summary>
    Sub Test_Log(ByVal m As String)
        On Error Resume Next
        Dim NextNum As Integer = FreeFile()
        FileOpen(NextNum, RemotePath & "\" & "test.log", OpenMode.Append)
        If ZULU_Time = 0 Then
            PrintLine(NextNum, "(" & Now.ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
        Else
            GmtOffset = Get_GMT()
            PrintLine(NextNum, "(" & DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
        End If
        FileClose(NextNum)
    End Sub

    ''' <summary>
    ''' Clearing gbl_errnum after a match makes later calls return False until show_err records
    ''' another error.
    ''' </summary>
    Function db_err_proc() As Boolean
        Select Case gbl_errnum
            Case &H80040E38, 91, 3420, 3704 'error in proc
                db_err_proc = True
                Call Add_List("*** DB Error " & gbl_errnum & " Procedure ***")
                gbl_errnum = 0
            Case Else
                db_err_proc = False
        End Select
    End Function

    ''' <summary>
    ''' Expects at least three space-separated fields, with the day in the second and the year in
    ''' the third. The month comes from parsing the whole text. For example, "Mar 05 2024 14:30:15"
    ''' becomes "03052024" and then "20240305". Fewer fields throw, since there is no handler.
    ''' </summary>
    Function FormatDateSortKey(ByVal dt As String) As String
        Dim pdt, ptm As String
        Dim sa() As String


        sa = Split(dt, " ")
        pdt = Left(sa(1), 2) & sa(2)
        ptm = Right(dt, 8)
        ptm = Left(ptm, 2) & Mid(ptm, 4, 2) & "." & Right(ptm, 2)
        pdt = Right("00" & CStr(DateTime.Parse(dt).Month), 2) & pdt


        FormatDateSortKey = Right(pdt, 4) & Left(pdt, 2) & Mid(pdt, 3, 2)

    End Function
End Module
