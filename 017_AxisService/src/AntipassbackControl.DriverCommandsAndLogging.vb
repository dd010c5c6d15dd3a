Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Reflection

Partial Module AntipassbackControl

    'global variables used by this DRIVER

    Public Sub Shutdown()
        On Error GoTo err_MDIForm_Unload

        Dim i As UInt32

        ' Walks indexes 0 to 254, so Controller needs at least 255 entries; only controllers with
        ' Status 1 are saved and removed.
        For i = 0 To 254
            If (Controller(i).Status = 1) Then
                SystemUtilities.Write_Config("DoorVerify", Driver_ID & "." & i & ".0.R1", Controller(i).DoorVerify(1) & "")
                SystemUtilities.Write_Config("DoorVerify", Driver_ID & "." & i & ".0.R2", Controller(i).DoorVerify(2) & "")
                SystemUtilities.IS2_Lib.Update_State("0|" & Controller(i).DateTime, Driver_ID & "." & i)
                AxisInterface.AxisManager.Instance.RemoveController(i)
            End If
        Next
        AxisInterface.AxisManager.Instance.Stop()
        RemoveHandler AxisInterface.AxisManager.Instance.EventAvailable, AddressOf HandleISEvent
        Shutdown_Flag = True
        F_logevent("0", Driver_ID & "", "HS002", "", Val("0" & m_data.r_event_desc("HS002", "Log_Type")))
        ' These updates and the HS002 log entry must run before Set_ConneX(False) closes
        ' DB_Hardware. The LIKE pattern matches every controller address that starts with this
        ' driver's ID and a dot.
        DB_Hardware.Execute(SystemUtilities.IS2_Lib.TSQL("update [controllers] set cstatus=0 where address like '" & Driver_ID & ".%'"))
        DB_Hardware.Execute(SystemUtilities.IS2_Lib.TSQL("update [drivers] set status=0 where driver_id =" & Driver_ID))

        Set_ConneX(False)       'disconnect from the database

        If Dir(LocalPath & "\Commands\*.*", vbNormal) <> "" Then Kill(LocalPath & "\Commands\*.*")
        If Dir(LocalPath & "\CBuffer\*.*", vbNormal) <> "" Then Kill(LocalPath & "\CBuffer\*.*")

        ReDim HardwareVersions(0)
        ReDim SystemUtilities.Macro_Done(0)
        ReDim SystemUtilities.Time_Reset(0)
        ReDim SystemUtilities.Elevator_Reset(0)

        End

        Exit Sub

err_MDIForm_Unload:
        errName = "err_MDIForm_Unload"
        show_err("Shutdown:  " & Err.Description)
        ' Each failing step is logged and skipped, so one failed cleanup step does not stop the
        ' rest.
        Resume Next
    End Sub

    Public Sub Scrn_Driver(ByVal cc As Short)
        'Purpose: DRIVER Status Screen  cc=controller count (Driver manages)
        On Error GoTo error_scrn_driver
        Dim istr As String
        GmtOffset = Get_GMT()
        If ZULU_Time = 0 Then
            istr = Now.ToString("yyyy-MM-dd") & " " & Now.ToString("HH:mm:ss")
        Else
            ' GmtOffset is in seconds and is subtracted from local time, so an offset of 3600
            ' stamps one hour earlier.
            istr = DateAdd(DateInterval.Second, (-GmtOffset), Now).ToString("yyyy-MM-dd") & " " & DateAdd(DateInterval.Second, (-GmtOffset), Now).ToString("HH:mm:ss")
        End If

        SystemUtilities.IS2_Lib.Update_State("1|" & istr, Driver_ID & "") 'add time also

        Exit Sub
error_scrn_driver:
        errName = "err_scrn_driver"
        show_err("scrn_Driver:  " & Err.Description)
        Resume Next
    End Sub 'scrn_Driver

    Public Sub Send_Driver_Cmd(ByVal p As String, ByVal msg As String, ByVal c As Short, Optional ByRef ext As String = "")
        On Error Resume Next
        Dim fn As Short
        Dim strfn As String
        Dim tag As String
        fn = FreeFile()
        tag = GenerateTag()
        ' Pads c to three digits and keeps its last three, then takes the first three characters
        ' of ext plus that. So ext "" with c = 7 gives "007", c = 1234 gives "234", and ext "AB"
        ' with c = 5 gives "AB0". Because ext is ByRef, the caller gets the extension actually
        ' used.
        ext = Left$(ext & Right$("000" & CStr(c), 3), 3)


        strfn = Driver_Num & tag & "." & ext

        FileOpen(fn, p & "\Commands\" & strfn, OpenMode.Output)

        PrintLine(fn, msg) 'write command to dif file
        FileClose(fn) 'close file
        FileCopy(p & "\" & strfn, p & "\Commands\" & strfn) 'copy the file
        Kill(p & "\" & strfn) 'kill file in local dir

    End Sub 'Send_Driver_Cmd

    Public Sub Set_ConneX(ByVal beX As Short)
        On Error GoTo err_Conex

        Dim data_file As Short

        If StandAlone_Mode = 0 Then
            SystemUtilities.Data_Error = False
            ' beX = 1 opens both connections; any other value, including the False passed from
            ' Shutdown, closes them. Nothing happens when StandAlone_Mode is nonzero.
            If beX = 1 Then
                DatabaseLinkInstance.StrCnn = ""
                DB_Access = New ADODB.Connection
                DatabaseLinkInstance.Cnn_Access = SystemUtilities.IS2_Lib.ReadSys1("OS", "Cxn_Access_Control")
                DB_Access.Open(DatabaseLinkInstance.Cnn_Access, DB_UserName, DB_Password)
                ' The application role is set right after each open, and only when SQL_AppRole and
                ' SQL_Server are both 1.
                If SQL_AppRole = 1 And SQL_Server = 1 Then
                    SystemUtilities.IS2_Lib.AppRole_Set(DB_Access, DB_AppName, DB_AppPassword)
                End If

                DB_Hardware = New ADODB.Connection
                DatabaseLinkInstance.Cnn_Hardware = SystemUtilities.IS2_Lib.ReadSys1("OS", "Cxn_Hardware")
                DB_Hardware.Open(DatabaseLinkInstance.Cnn_Hardware, DB_UserName, DB_Password)
                If SQL_AppRole = 1 And SQL_Server = 1 Then
                    SystemUtilities.IS2_Lib.AppRole_Set(DB_Hardware, DB_AppName, DB_AppPassword)
                End If

                SystemUtilities.IS2_Lib.Init_CXN("access", 1, 1)
                SystemUtilities.IS2_Lib.Init_CXN("hardware", 1, 1)
            Else
                DB_Access.Close()
                DB_Hardware.Close()
            End If
        End If

        Exit Sub

err_Conex:

        err_Log("Data Error occured in Set_Connex")
        If SystemUtilities.Display_MCS = True Then
            Add_List("!!!!!!  Data Error " & Err.Number & "- " & Err.Description)
        End If
        data_file = FreeFile()
        ' When opening, the handler records the minute of the failure as "MM/dd/yyyy:hh:mm" on a
        ' 12-hour clock and leaves without resuming; when closing it resumes at the next
        ' statement.
        If data_file > 0 And beX = 1 Then
            If SystemUtilities.Data_Error_Time <> (Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm")) Then
                SystemUtilities.Data_Error_Time = (Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm"))
            End If
        Else
            Resume Next
        End If

    End Sub 'Set_ConneX

    Public Sub Send_Data(ByVal strMsg As String)
        ' A new connection is opened for every message and there is no error handler, so a failed
        ' connect raises to the caller. ASCII encoding turns characters outside that range into
        ' "?".
        Dim client As New System.Net.Sockets.TcpClient()
        client.Connect(Web_IP, SDK_Port)
        Dim networkStream As System.Net.Sockets.NetworkStream = client.GetStream()
        Dim sendBytes As [Byte]() = System.Text.ASCIIEncoding.ASCII.GetBytes(strMsg)
        networkStream.Write(sendBytes, 0, sendBytes.Length)
        client.Close()
    End Sub

    Public Sub Write_Info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal DB As String)
        'This is the invariable Write section for all config files. This way all write calls to 
        '.ini files must pass this function, so every write file is saves in thesame directory (LocalPath)
        Dim strfile As String
        On Error GoTo Err_Write_Info
        strfile = ""
        If DriverMode = 1 Then
            Select Case LCase(APPname)
                Case "status_controllers"
                    ' In DriverMode 1 status sections go over TCP instead of to a file. The
                    ' controller number is the value of the last three characters of DB, so
                    ' Driver_ID 5 and DB ending "012" send "<controller> 5.12
                    ' fld=dta</controller>" plus a carriage return.
                    Send_Data("<controller> " & Driver_ID & "." & Val("0" & Right$(DB, 3)) & " " & fld & "=" & dta & "</controller>" & Chr(13))

                Case "status_drivers"
                    Send_Data("<driver> " & Driver_ID & " " & fld & "=" & dta & "</driver>" & Chr(13))
                Case Else
                    strfile = LocalPath & "\" & DB
                    WritePrivateProfileStringIS(APPname, fld, dta, strfile)
            End Select
        Else
            strfile = LocalPath & "\" & DB
            WritePrivateProfileStringIS(APPname, fld, dta, strfile)

        End If
        Exit Sub
Err_Write_Info:
        Resume Next
    End Sub
    Public Sub Write_Info2(ByVal APPname As String, ByVal fld As String, ByVal dta As String, ByVal filename As String)
        'This is the invariable Write section for all config files. This way all write calls to 
        '.ini files must pass this function, so every write file is saves in the
        'same directory (LocalPath)
        On Error GoTo Err_Write_Info
        ' filename is used exactly as passed, so the caller supplies the full path.
        WritePrivateProfileStringIS(APPname, fld, dta, filename)
        Exit Sub
Err_Write_Info:
        Resume Next
    End Sub

    Public Function DaylightSaving(ByVal Y As Short, ByVal dsm As Short) As String
        Dim dsm1 As Short
        Dim dsm2 As Short
        Dim i As Short
        Dim y2 As Short

        DaylightSaving = ""
        On Error Resume Next

        y2 = Y

        Select Case dsm 'i.e. [US,Canada]
            Case 1
                '2007 Daylight saving rule :
                '1. Daylight Saving Time begins at 2:00 a.m. on the second Sunday in March.
                '2. Daylight Saving Time ends at 2:00 a.m. on the first Sunday in November.
                For i = 8 To 14
                    ' DateSerial builds each date from numbers, so the date culture does not matter.
                    ' Seven consecutive days hold each weekday once, so every scan finds a match.
                    If Weekday(DateSerial(y2, 3, i)) = 1 Then
                        dsm1 = i
                        Exit For
                    End If
                Next i
                For i = 1 To 7
                    If Weekday(DateSerial(y2, 11, i)) = 1 Then
                        dsm2 = i
                        Exit For
                    End If
                Next i
                ' Format is start year, month, day, 2, 0, 0, then end year, month, day, 1, 0, 0.
                ' For 2024 this gives "2024 3 10 2 0 0 2024 11 3 1 0 0".
                DaylightSaving = CStr(y2) & " 3 " & CStr(dsm1) & " 2 0 0 " & CStr(y2) & " 11 " & CStr(dsm2) & " 1 0 0"
            Case 2
                '1998 to 2006 Daylight saving rule

                For i = 1 To 7
                    If Weekday(DateSerial(y2, 10, i)) = 1 Then
                        dsm1 = i
                        Exit For
                    End If
                Next i
                For i = 1 To 7
                    If Weekday(DateSerial(y2 + 1, 4, i)) = 1 Then
                        dsm2 = i
                        Exit For
                    End If
                Next i
                ' Starts on the first Sunday of October and ends on the first Sunday of April of
                ' the next year, so 2024 gives "2024 10 6 2 0 0 2025 4 6 1 0 0".
                DaylightSaving = CStr(y2) & " 10 " & CStr(dsm1) & " 2 0 0 " & CStr(y2 + 1) & " 4 " & CStr(dsm2) & " 1 0 0"
            Case 3, 4, 5
                'Records with dsm = 3, 4, 5 are temporarily rules.
                'current rule will be reverted to the original rule (probably dsm = 1) on the end of second column
                'For example, dsm = 1 on 1 available until 2010. dsm=3, 4, 5 will be as temporary rule from
                '2007 to 2010. Therefore, when it is 2011, the rule will be revert back to dsm=1

                For i = 31 To 25 Step -1
                    If Weekday(DateSerial(y2, 3, i)) = 1 Then
                        dsm1 = i
                        Exit For
                    End If
                Next i
                For i = 31 To 25 Step -1
                    If Weekday(DateSerial(y2, 10, i)) = 1 Then
                        dsm2 = i
                        Exit For
                    End If
                Next i
                ' Scanning days 31 down to 25 finds the last Sunday of March and of October; 2024
                ' gives "2024 3 31 2 0 0 2024 10 27 1 0 0".
                DaylightSaving = CStr(y2) & " 3 " & CStr(dsm1) & " 2 0 0 " & CStr(y2) & " 10 " & CStr(dsm2) & " 1 0 0"

            Case 6
                'Egypt daylight savings.
                'Last Friday of April to last Thursday of September.

                For i = 30 To 24 Step -1
                    If Weekday(DateSerial(y2, 4, i)) = vbFriday Then
                        dsm1 = i
                        Exit For
                    End If
                Next i
                For i = 30 To 24 Step -1
                    If Weekday(DateSerial(y2, 9, i)) = vbThursday Then
                        dsm2 = i
                        Exit For
                    End If
                Next i
                ' Takes the last Friday of April and the last Thursday of September within days 30
                ' to 24; 2024 gives "2024 4 26 2 0 0 2024 9 26 1 0 0".
                DaylightSaving = CStr(y2) & " 4 " & CStr(dsm1) & " 2 0 0 " & CStr(y2) & " 9 " & CStr(dsm2) & " 1 0 0"


            Case Else
                ' Any other dsm, including 0, returns this fixed string.
                DaylightSaving = "1980 1 1 1 0 0 1980 12 1 1 0 0"

        End Select


    End Function

    Public Function GenerateTag() As String
        Dim uid As String
        ' Tick count followed by a new GUID, so two calls within the same tick still give
        ' different tags.
        uid = System.DateTime.Now.Ticks.ToString() + System.Guid.NewGuid().ToString()
        GenerateTag = uid

    End Function

    Public Function bintodec(ByVal s As String) As Short
        Dim i As Short
        Dim n As Short

        n = 0
        For i = 1 To Len(s)
            ' Each character is weighted by 2 to the power of its distance from the right end, so
            ' "1010" gives 10. Digits other than 0 and 1 are multiplied as they are, non-digits
            ' count as 0, and a result above 32767 overflows Short.
            n = n + Val("0" & Mid$(s, i, 1)) * 2 ^ (Len(s) - i)
        Next
        bintodec = n
    End Function

    Public Function dectobin(ByRef d As Short) As String
        Dim v As Short
        Dim s As Short
        Dim n As String

        dectobin = ""

        n = ""
        ' Builds eight bits, most significant first, and reduces the caller's d to what is left: 5
        ' gives "00000101" with d = 0, 300 gives "11111111" with d = 45, and negatives give
        ' "00000000".
        For v = 7 To 0 Step -1
            s = d - 2 ^ v
            If s >= 0 Then
                n = n & "1"
                d = s
            Else
                n = n & "0"
            End If
        Next v
        dectobin = n
    End Function 'dectobin

    Public Sub show_err(ByVal j As String)
        ' Saved first so the number is still available after the calls below.
        gbl_errnum = Err.Number

        Add_List(CStr(gbl_errnum) & ":  " & j)
        ' A data error, or either listed error number while SQL_Server is above 0, shuts the
        ' driver down and ends the process. An error inside Shutdown itself is only logged, as
        ' Shutdown goes on to its own End.
        If SystemUtilities.Data_Error And errName <> "err_MDIForm_Unload" Then
            Shutdown()
            End
        End If

        Select Case gbl_errnum
            Case -2147467259, -2147217846
                If SQL_Server > 0 And errName <> "err_MDIForm_Unload" Then
                    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.LogError, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - ERROR: SQL DISCONNECT ! SHUTTING DOWN")
                    Shutdown()
                    End
                End If

        End Select

    End Sub 'show_err

    Public Sub Add_List(ByVal m As String)
        On Error Resume Next

        Dim i As Integer
        ' Logs only when Debug_Mode is above 0; with Driver_ID 5 the file is "26000-5.log" under
        ' RemotePath\Drivers. Errors are ignored.
        If Debug_Mode > 0 Then
            i = FreeFile()

            FileOpen(i, RemotePath & "\Drivers\" & Driver_Num & "-" & Driver_ID & ".log", OpenMode.Append)
            If ZULU_Time = 0 Then
                PrintLine(i, "(" & Now.ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
            Else
                GmtOffset = Get_GMT()
                PrintLine(i, "(" & DateAdd(DateInterval.Second, (-GmtOffset), Now).ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
            End If
            FileClose(i)
        End If
    End Sub

    Public Function db_err_proc() As Boolean
        ' Reads the number saved by show_err, so it only sees errors reported there; for the
        ' listed numbers it clears gbl_errnum so the same error is not handled twice.
        Select Case gbl_errnum
            Case -2147217864, 91, 3420, 3704
                db_err_proc = True
                Add_List("*** DB Error " & CStr(gbl_errnum) & " Procedure ***")
                gbl_errnum = 0

            Case Else
                db_err_proc = False
        End Select
    End Function
End Module
