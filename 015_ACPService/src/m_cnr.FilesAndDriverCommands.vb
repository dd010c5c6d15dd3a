' Handles the driver's background work. It drains the Commands folder, decides whether a
' controller's clock is inside a daylight-saving window, sends door and output requests through
' ZK.ControlDevice, fires camera presets from an ini file, publishes driver and controller state,
' and opens, closes and tears down the two database connections. Per-controller state lives in the
' shared Controller array: status fields are written under lockStatusUpdate, and device calls are
' serialized under lockThis. Send_Driver_Cmd writes numbered files into a Commands folder that
' Process_Files keeps handing to Exec_CMDs. Shutdown writes to DB_Hardware before it calls
' Set_ConneX(0) and ends the process.
Imports System.Threading
Imports System.IO
Imports ADODB
Imports System.Threading.Thread
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ControlChars
Imports System.Data.SqlClient
Imports System.Diagnostics.EventLog
Imports IS2000Common

Partial Module m_cnr

    ''' <summary>
    ''' Skipped entirely while FileRead is set. Otherwise it calls Exec_CMDs once for each pass in
    ''' which the Commands folder still holds a normal file, and returns only when the folder is
    ''' empty.
    ''' </summary>
    Public Sub Process_Files()
        Dim filename As String = ""

        If Not FileRead Then

            ' Dir is called with the pattern each time rather than without arguments, so
            ' enumeration restarts after every Exec_CMDs call and picks up files added in the
            ' meantime.
            filename = Dir(LocalPath & "\Commands\*.*", FileAttribute.Normal)

            While Len(filename) > 0

                Exec_CMDs()
                filename = Dir(LocalPath & "\Commands\*.*", FileAttribute.Normal)

            End While
        End If
    End Sub
    ''' <summary>
    ''' Returns 1 when the controller's current or last event time falls inside its daylight-saving
    ''' window, otherwise 0. The window is built for the host's current year from a month, a
    ''' starting day, a target weekday (0 is Sunday) and a clock time, chosen by the controller's
    ''' DSM setting.
    ''' </summary>
    Public Function DaylightSaving(ByVal ca As Integer) As Integer
        Dim d1 As Date                      'Change Begin Date/Time
        Dim d2 As Date                      'Change End Date/Time
        Dim d0 As Date                      'Compare Date/Time
        Dim m1 As Integer                   'Begin Month
        Dim m2 As Integer                   'End Month
        Dim wd1 As String                   'Begin Time
        Dim wd2 As String                   'End Time
        Dim wdn1 As Integer                 'Begin Day of Week
        Dim wdn2 As Integer                 'End Day of Week
        Dim dd1 As Integer                  'Begin Day
        Dim dd2 As Integer                  'End Day
        Dim yr1 As Integer                  'Begin Year
        Dim yr2 As Integer                  'End Year
        Dim DS As Short                     'Daylight Savings

        yr1 = Year(Now)
        yr2 = yr1
        DS = Controller(ca).DSM
        Select Case DS
            Case 1
                'USA
                m1 = 3
                dd1 = 8
                wd1 = "2:00"
                wdn1 = 0
                'Change Back
                m2 = 11
                dd2 = 1
                wd2 = "1:00"
                wdn2 = 0
            Case 2
                'Australia
                m1 = 10
                m2 = 4
                dd1 = 1
                dd2 = 1
                wd1 = "2:00"
                wd2 = "1:00"
                wdn1 = 0
                wdn2 = 0
                ' The Australian window starts in October and ends in April of the following year.
                ' Both dates are taken in the same year, and the compare below counts a time on or
                ' after the October date, or before the April date, as inside the window.
            Case 3 To 5
                'EUROPE
                m1 = 3
                ' Because March and October have 31 days, starting on the 25th and stepping to
                ' Sunday lands on the last Sunday of the month.
                dd1 = 25
                wd1 = "2:00"
                wdn1 = 0
                'Change Back
                m2 = 10
                dd2 = 25
                wd2 = "1:00"
                wdn2 = 0
            Case 6
                'Mexico
                m1 = 4
                dd1 = 24
                wd1 = "2:00"
                ' Here the target weekdays are 5 and 4, not Sunday: the first Friday on or after
                ' the 24th of April and the first Thursday on or after the 24th of September.
                wdn1 = 5
                'Change Back
                m2 = 9
                dd2 = 24
                wd2 = "1:00"
                wdn2 = 4
            ' DSM values of 0, 7 or above, or negative return 0 without reading the controller's
            ' clock.
            Case Else
                'No DayLight Savings
                DaylightSaving = 0
                Exit Function
        End Select

        'Find Date/Time
        d1 = New DateTime(yr1, m1, dd1)
        ' The date steps forward a day at a time until its DayOfWeek equals the target. For
        ' example, for the USA case, if the 8th of March is a Wednesday, d1 becomes Sunday the
        ' 12th, which is the second Sunday of March.
        While Not CType(d1.DayOfWeek, Integer) = wdn1
            d1 = d1.AddDays(1)
        End While
        ' The date is joined to the time text as a string and converted back to Date, so the
        ' boundary becomes that day at 2:00 (or 1:00 for the end).
        d1 = d1 & " " & wd1

        d2 = New DateTime(yr2, m2, dd2)
        While Not CType(d2.DayOfWeek, Integer) = wdn2
            d2 = d2.AddDays(1)
        End While
        d2 = d2 & " " & wd2

        'Change to DateTime
        If InStr(Controller(ca).DateTime, "---") Then
            ' A DateTime containing "---" is treated as unreadable, and the last event time is
            ' compared instead.
            d0 = Date.Parse(Controller(ca).EventTime)
        Else
            d0 = Date.Parse(Controller(ca).DateTime)
        End If
        'Compare Date
        If d0 >= d1 And d2 > d0 Or d1 > d2 And (d0 >= d1 Or d2 > d0) Then
            ' And binds tighter than Or. A time counts when d1 ≤ d0 < d2 in a normal year. When
            ' the start falls after the end, as in the Australian case, it counts when d0 ≥ d1 or
            ' d0 < d2.
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Sends request code 4 with the door argument DA through ZK.ControlDevice. Nothing happens
    ''' when hAdr has no handle for the controller.
    ''' </summary>
    Sub Resume_DoorSchedule(ByVal cnr As UInteger, ByVal DA As Integer)
        Dim r As Integer

        r = 0
        Try
            Dim hCa As IntPtr = hAdr(cnr)
            If hCa <> IntPtr.Zero Then
                SyncLock lockThis
                    ' The raw return value is logged at DEBUG whether or not it is an error.
                    r = ZK.ControlDevice(hCa, 4, DA, 1, 0, "")
                    Logger.Instance.LoggerWriteLine(Enums.ISLoggingLevel.DEBUG, String.Format("Controller {0} : Resume_DoorSchedule() - Return Value is {1}", cnr, r))
                End SyncLock
                ' A negative result is stored as the controller's ErrorFlag and Ret under the
                ' status lock, for other code to act on.
                If r < 0 Then
                    SyncLock lockStatusUpdate
                        Controller(cnr).ErrorFlag = True
                        Controller(cnr).Ret = r
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged as CRITICAL and swallowed, so callers never see a failure from
            ' this method.
            Logger.Instance.LogException(Enums.ISLoggingLevel.CRITICAL, cnr, "Resume_DoorSchedule() - ", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Dispatches an output request for one door or auxiliary output, numbered 1 to 4. Depending on
    ''' cmd, it either makes a dedicated ZK.ControlDevice call and returns, or sets the duration ti
    ''' and falls through to a shared call that passes outputAddrType, the id and ti.
    ''' </summary>
    Public Sub Output(ByVal outputAddrType As Integer, ByVal ca As UInteger, ByVal doorOrAuxoutID As Integer, ByVal cmd As Integer, t As Integer)
        Dim r As Integer            'Function Status
        Dim sid As Integer          'Slave ID
        Dim ti As Integer           'Output TOD
        Dim hCa As IntPtr           'Controller Handle
        Dim cmdOutput As String

        r = 0 : sid = 1 : ti = 0 : cmdOutput = String.Empty
        doorOrAuxoutID = Integer.Parse(doorOrAuxoutID)
        ' For outputAddrType 1, cmd 3 is dropped when the Doors entry is already 1. Every cmd
        ' except 2 and 3 is dropped when it is 0. cmd 2 is always allowed.
        Select Case outputAddrType
            Case 1
                Select Case cmd
                    Case 2
                    Case 3
                        If Controller(ca).Doors(doorOrAuxoutID) = 1 Then
                            Exit Sub
                        End If
                    Case Else
                        If Controller(ca).Doors(doorOrAuxoutID) = 0 Then
                            Exit Sub
                        End If
                End Select
        End Select
        ' Ids outside 1 to 4 make the whole method a no-op.
        If doorOrAuxoutID > 0 AndAlso doorOrAuxoutID < 5 Then
            hCa = hAdr(ca)
            Select Case cmd
                ' cmd 0 makes a single call with request code 2 and all-zero arguments, then
                ' returns whether that call succeeded or not.
                Case 0
                    'Execute Output Command
                    If hCa <> IntPtr.Zero Then
                        SyncLock lockThis
                            r = ZK.ControlDevice(hCa, 2, 0, 0, ti, cmdOutput)
                        End SyncLock
                        If r < 0 Then
                            SyncLock lockStatusUpdate
                                Controller(ca).ErrorFlag = True
                                Controller(ca).Ret = r
                            End SyncLock
                            Exit Sub
                        End If
                    End If
                    Exit Sub
                Case 2
                    ' cmd 2 reaches the shared call with a duration of 255.
                    ti = 255
                Case 1, 4, 5, 6, 7, 8
                    ' For type 1 with a handle, these commands use request code 4 for the door and
                    ' return. Other types, and any unlisted cmd, reach the shared call with ti
                    ' still 0.
                    ti = 0
                    Select Case outputAddrType
                        Case 1
                            If hCa <> IntPtr.Zero Then
                                SyncLock lockThis
                                    r = ZK.ControlDevice(hCa, 4, doorOrAuxoutID, 0, ti, cmdOutput)
                                End SyncLock
                                If r < 0 Then
                                    SyncLock lockStatusUpdate
                                        Controller(ca).ErrorFlag = True
                                        Controller(ca).Ret = r
                                    End SyncLock
                                    Exit Sub
                                End If
                                Exit Sub
                            End If
                    End Select
                Case 3
                    ' The duration is kept only in the range 1 to 60; anything else, such as 0 or
                    ' 90, becomes 5.
                    Select Case t
                        Case 1 To 60
                            ti = t
                        Case Else
                            ti = 5
                    End Select
                    Select Case outputAddrType
                        Case 2
                            SyncLock lockStatusUpdate
                                ' For outputAddrType 2, the output is flagged in OutMom before the
                                ' shared call is made.
                                Controller(ca).OutMom(doorOrAuxoutID) = 1
                            End SyncLock
                    End Select
            End Select
            ' This is the shared call, with sid as the first code. It is logged at CRITICAL so
            ' every attempt appears in the log.
            If hCa <> IntPtr.Zero Then
                SyncLock lockThis
                    Logger.Instance.LoggerWriteLine(Enums.ISLoggingLevel.CRITICAL, String.Format("{0} - Attempting to execute door action {1} on Controller{2}", DateTime.Now.ToString, ti, ca))
                    r = ZK.ControlDevice(hCa, sid, doorOrAuxoutID, outputAddrType, ti, cmdOutput)
                End SyncLock
                If r < 0 Then
                    SyncLock lockStatusUpdate
                        Controller(ca).ErrorFlag = True
                        Controller(ca).Ret = r
                    End SyncLock
                    Exit Sub
                End If

                Select Case outputAddrType
                    Case 1
                        If r >= 0 Then
                            SyncLock lockStatusUpdate
                                ' After a successful door call, the door's DoorTime counter is
                                ' cleared.
                                Controller(ca).DoorTime(doorOrAuxoutID) = 0
                            End SyncLock
                        End If
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads up to 10 Monitor/Camera/Protocol key triples from section s of
    ''' camera&lt;Driver_ID&gt;.ini under RemotePath, and sends one video command for each usable
    ''' pair.
    ''' </summary>
    Public Sub Trigger_Camera(ByRef s As String)
        Dim m As Short
        Dim monitor As String = ""
        Dim camera As String = ""
        Dim prot As String = ""

        m = 1
        For m = 1 To 10
            monitor = IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Monitor" & m, False)
            camera = IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Camera" & m, False)
            prot = IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Protocol" & m, False)
            ' A pair is skipped unless both camera and monitor are non-empty. The protocol may be
            ' empty and is passed as it is.
            If camera <> "" And monitor <> "" Then
                If Display_MCS Then Add_List("CCTV Command: cam=" & camera & " mon=" & monitor & " protocol=" & prot & "")
                PEL.send_vid_cmd(1, monitor & "", camera & "", prot & "")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Publishes the controller's state as "Status|DateTime" under the key
    ''' "&lt;Driver_ID&gt;.&lt;cc&gt;". For example, driver 3 and controller 7 use the key "3.7".
    ''' </summary>
    Public Sub Scrn_Controller(ByVal cc As UInteger)
        Dim t As String
        Dim te As String
        Dim c As Short
        Dim b As Short
        Dim sl As String
        Dim s As String
        Dim p1 As String
        Dim outs As String
        Dim door_type As String
        Dim t_doors As String
        Dim t_verify As String
        Dim bio As String
        Dim rd As String
        Dim rd2 As String
        Dim st_str As String
        Dim t_pos As Short
        Dim st As String

        On Error GoTo err_Scrn_Controller
        IS2_Lib.Update_State(Controller(cc).Status & "|" & Controller(cc).DateTime, Driver_ID & "." & cc)
        Exit Sub
        t_pos = 0

        t = Controller(cc).DateTime & "   " & Controller(cc).Status & "   " & "0"

        If Write_Status(cc) > 0 Then
            Write_Info("Status_Controllers", "DT_Info", t, "\Status\Controller" & Right("000" & cc, 3))
        End If

        If Write_Status(cc) > 2 Then
            For c = 0 To 1
                st = "Stat_Cntrl: " & c
                s = ""
                Select Case c
                    Case 0
                        t_doors = "12103   1 "                              'Starting String
                        outs = ""
                        s = ""
                        For b = 1 To Controller(cc).AuxInCount
                            If Controller(cc).FixAlarmState = 0 Then
                                s = s & "x"
                            Else
                                s = s & Controller(cc).Inputs(b).ToString
                            End If
                        Next
                        For b = 1 To Controller(cc).AuxOutCount
                            outs = outs & Controller(cc).Outputs(b).ToString
                        Next
                        s = "I-" & s & "   O-" & outs
                    Case 1
                        t_doors = " 1453   1 "                              'Starting String
                        outs = ""
                        s = ""
                        For b = 1 To Controller(cc).LockCount
                            s = s & Controller(cc).Sensors(b).ToString
                            outs = outs & Controller(cc).Doors(b).ToString
                        Next
                        s = "I-" & s & "   O-" & outs
                        t_verify = ""
                        For b = 1 To Controller(cc).LockCount
                            t_verify = t_verify & Controller(cc).DoorVerify(b).ToString
                        Next
                        s = s & "   R-" & t_verify
                        rd = ""
                        For b = 1 To Controller(cc).LockCount
                            rd = rd & Controller(cc).DoorTime(b).ToString
                        Next
                        s = s & "   T-" & rd
                End Select

                If t_doors <> "" Then
                    s = t_doors & s
                Else
                    s = ""
                End If

                Write_Info("Status_Controllers", "Sub_Status" & c, Right("0" & c, 2) & s, "\Status\Controller" & Right("000" & cc, 3))
            Next
        End If

        If Write_Status(cc) > 2 Then
            If Controller(cc).Num_Users = -1 Or Controller(cc).Num_Users = 0 Then
                Write_Info("Status_Controllers", "crd_info", "100   " & Controller(cc).Num_Users, "\Status\Controller" & Right("000" & cc, 3))
            Else
                Write_Info("Status_Controllers", "crd_info", "100   " & Format(Controller(cc).Num_Users, "#,###") & " of 30,000", "\Status\Controller" & Right("000" & cc, 3))
            End If
            Select Case LCase(Controller(cc).Model)
                Case "inbio160", "inbio260", "inbio460"
                    Write_Info("Status_Controllers", "bio_info", Controller(cc).BioCount & "", "\Status\Controller" & Right("000" & cc, 3))
                Case Else
                    Write_Info("Status_Controllers", "bio_info", "", "\Status\Controller" & Right("000" & cc, 3))
            End Select
        End If

        If Write_Status(cc) > 1 Then
            Write_Info("Status_Controllers", "Serial_Num", Controller(cc).Serial_Num, "\Status\Controller" & Right("000" & cc, 3))
            Write_Info("Status_Controllers", "SN", Controller(cc).SN, "\Status\Controller" & Right("000" & cc, 3))
            Write_Info("Status_Controllers", "Comm_Info", "Port=1   Baud Rate=0   SCP Queue=", "\Status\Controller" & Right("000" & cc, 3))
            Write_Info("Status_Controllers", "Ver_Info", "Firmware:" & Controller(cc).Firmware_Version & "   Hardware:" & Controller(cc).FP_Firmware_Version, "\Status\Controller" & Right("000" & cc, 3))
        End If
        uWrite_Status(cc, 0)
        Exit Sub
' Any error is reported with show_err, and execution resumes at the statement after the one that
' failed.
err_Scrn_Controller:
        errName = "err_Scrn_Controller"
        show_err("scrn_Controller:  (" & st & ") " & Err.Description)
        Resume Next

    End Sub
    ''' <summary>
    ''' Takes every online controller offline, marks the driver and its controllers offline in the
    ''' database, logs event HS002, closes the connections, clears the command buffers and ends the
    ''' process.
    ''' </summary>
    Public Sub Shutdown()
        Dim ca As UInteger               'Controller Address

        On Error GoTo err_MDIForm_Unload
        Shutdown_Flag = True
        ' Addresses 0 through 511 are visited, so the Controller array must have at least 512
        ' entries. Only controllers with Status 1 are touched.
        For ca = 0 To 511
            If Controller(ca).Status = 1 Then
                SyncLock lockStatusUpdate
                    Controller(ca).Status = 0
                    Controller(ca).Polly = 0
                End SyncLock
                ' The last event time and user count are saved to config before Go_Offline, under
                ' the same "<Driver_ID>.<ca>" key used for state.
                Write_Config(Driver_ID & "." & ca, "CurrentTime", Controller(ca).EventTime)
                Write_Config(Driver_ID & "." & ca, "CardsLoaded", Controller(ca).Num_Users & "")

                Go_Offline(ca)
            End If
        Next

        'Set Driver Status to OFFLINE
        DB_Hardware.Execute(IS2_Lib.TSQL("update [drivers] set status=0 where driver_id =" & Driver_ID))
        ' The LIKE pattern "<Driver_ID>.%" matches exactly the addresses that share that key
        ' format. The Val("0" & …) wrapper on the next line turns an empty log type into 0.
        DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=0 where address like '" & Driver_ID & ".%'"))
        'Log the event in the logs table.
        F_logevent("0", Driver_ID & "", "HS002", "", Val("0" & r_event_desc("HS002", "Log_Type")))

        Sleep(TIMER_START_DELAY)
        ' This must follow the database updates and the logging above, because it closes DB_Access
        ' and DB_Hardware.
        Set_ConneX(0)
        ' Pending command and buffer files are deleted only when Dir finds at least one, because
        ' Kill on an empty match raises an error.
        If Dir(LocalPath & "\Commands\*.*", FileAttribute.Normal) <> "" Then Kill(LocalPath & "\Commands\*.*")
        If Dir(LocalPath & "\CBuffer\*.*", FileAttribute.Normal) <> "" Then Kill(LocalPath & "\CBuffer\*.*")
        ' The counter is saved before End, which stops the process at once, so the Exit Sub below
        ' is not reached.
        IS2_Lib.WriteSys1("OS", "UTAG", Utag_Counter)
        End
        Exit Sub
' Resume Next lets each remaining shutdown step run even after one of them fails.
err_MDIForm_Unload:
        errName = "err_MDIForm_Unload"
        show_err("Shutdown:  " & Err.Description)
        Resume Next

    End Sub
    ''' <summary>
    ''' Publishes the driver's state as "1|&lt;time&gt;" under the plain Driver_ID key.
    ''' </summary>
    Public Sub Scrn_Driver(ByVal cc As Short)
        Dim t As String      'Display String
        Dim c As String      'Control String
        Dim ct As String    'Cntrlr Time
        Dim z As String      'Zulu Time

        On Error GoTo err_scrn_driver

        ' GMT is a signed offset in seconds, refreshed on every call.
        GMT = Get_GMT()
        'Send Status info
        If ZULU_Time = 0 Then
            ct = Now.ToString("yyyy-MM-dd") & " " & Now.ToString("HH:mm:ss")
        Else
            ' With ZULU_Time set, the offset is subtracted from local time. For example, a GMT of
            ' 3600 makes 14:30:00 local appear as 13:30:00.
            ct = DateAdd(DateInterval.Second, -GMT, Now).ToString("yyyy-MM-dd") & " " & DateAdd(DateInterval.Second, -GMT, Now).ToString("HH:mm:ss")
        End If

        IS2_Lib.Update_State("1|" & ct, Driver_ID & "")
        Exit Sub
        Write_Info("Status_Drivers", "DT_Info", ct, "\Status\Driver")

        t = "Driver:" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & _
            "   GMT:" & GMT / 3600
        Write_Info("Status_Drivers", "Version", t, "\Status\Driver")

        If Process_Online_Flag = False Then
            Write_Info("Status_Drivers", "Online_Count", Online_Count & "", "\Status\Driver")
        End If
        Exit Sub

' Errors are reported and skipped, like the controller version.
err_scrn_driver:
        errName = "err_scrn_driver"
        show_err("scrn_Driver:  " & Err.Description)
        Resume Next

    End Sub
    ''' <summary>
    ''' Writes msg as one line to a new file in p\Commands. The file name comes from utag, and ext
    ''' is returned to the caller through ByRef.
    ''' </summary>
    Sub Send_Driver_Cmd(ByVal p As String, ByVal msg As String, ByVal c As Short, Optional ByRef ext As String = "")
        'Sends a command to the specific driver
        On Error Resume Next

        Dim fh As Short          'FileHandle
        Dim t As Integer
        Dim f As String         'FileName

        fh = FreeFile()

        'Create File name
        t = utag()
        ' The extension is padded with c to exactly three characters. An empty ext with c = 7
        ' gives "007", and ext "AB" gives "AB0".
        ext = Left(ext & Right("000" & c, 3), 3)
        ' For example, a utag of 45 with extension "007" gives "2300045.007".
        f = CStr(23000) & t & "." & ext
        ' When p is LocalPath, Process_Files picks up the file written here.
        FileOpen(fh, p & "\Commands\" & f, OpenMode.Output)
        PrintLine(fh, msg)
        FileClose(fh)
        FileCopy(p & "\" & f, p & "\Commands\" & f)
        Kill(p & "\" & f)
    End Sub

    ''' <summary>
    ''' A beX of 1 opens both connections. Any other value closes them, and Shutdown passes 0.
    ''' </summary>
    Public Sub Set_ConneX(ByVal beX As Short)
        'beX = 1  Established Conex
        '      0  Closes Conex
        On Error GoTo err_p
        Data_Error = False
        If beX = 1 Then
            DB_CNX.StrCnn = ""

            DB_Access = New Connection
            ' Both connection strings come from the OS section of system config, and both use the
            ' same DB_UserName and DB_Password. The option value -1 is ADODB's unspecified
            ' (synchronous) open.
            DB_CNX.Cnn_Access = IS2_Lib.ReadSys1("OS", "Cxn_Access_Control")
            DB_Access.Open(DB_CNX.Cnn_Access, DB_UserName, DB_Password, -1)
            ' The application role is applied only when both SQL_AppRole and SQL_Server are 1.
            If SQL_AppRole = 1 And SQL_Server = 1 Then
                IS2_Lib.AppRole_Set(DB_Access, DB_AppName, DB_AppPassword)
            End If

            DB_Hardware = New Connection
            DB_CNX.Cnn_Hardware = IS2_Lib.ReadSys1("OS", "Cxn_Hardware")
            DB_Hardware.Open(DB_CNX.Cnn_Hardware, DB_UserName, DB_Password, -1)
            If SQL_AppRole = 1 And SQL_Server = 1 Then
                IS2_Lib.AppRole_Set(DB_Hardware, DB_AppName, DB_AppPassword)
            End If

            IS2_Lib.Init_CXN("access", 1, 1)
            IS2_Lib.Init_CXN("hardware", 1, 1)
        Else
            ' With On Error active, a failure closing DB_Access resumes here, so DB_Hardware is
            ' still closed.
            DB_Access.Close()
            DB_Hardware.Close()
        End If

        Exit Sub
' Logs the error and optionally lists its number and text.
err_p:
        err_Log("Data Error occured in Set_Connex")
        If Display_MCS Then Add_List("!!!!!!  Data Error " & Err.Number & "- " & Err.Description)
        Dim fh As Short
        fh = FreeFile()
        ' A failure while opening records the current minute ("MM/dd/yyyy:hh:mm", 12-hour clock)
        ' in Data_Error_Time and leaves without resuming, so the rest of the open sequence is not
        ' run. A failure while closing resumes with the next statement.
        If fh > 0 And beX = 1 Then
            If Not Data_Error_Time = Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm") Then
                Data_Error_Time = Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm")
            End If
        Else
            Resume Next
        End If
    End Sub

End Module
