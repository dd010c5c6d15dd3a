Option Strict Off
Option Explicit On
Imports System.IO
Imports IS2000Common
Partial Module AntipassbackControl

    Sub II_DisplayEvent(ByVal ED As String, ByVal RegRet As Short, ByVal t As String, ByVal e As String, ByVal src As String, ByVal n As String, ByVal SQLd As String, ByVal ad As String, ByVal c As String)
        On Error Resume Next
        Dim S As String, ad1 As String, n1 As String
        ED = RTrim(LTrim(ED))
        If RegRet = 0 And InStr(src, ".") > 0 Then RegRet = Region_Return(src)

        ad1 = Left(Left(ad, EVENT_CHECK_INTERVAL), 200)
        n1 = Left(Left(n, EVENT_CHECK_INTERVAL), 200)

        Dim description As String = ""       ' this is the entire event description from the region
        If RegRet > 0 Then description = RegDesc(RegRet) Else description = "" ' get the desription from the region.dat file()

        'the information fields are self explanatory and correspond to the requirements of EntraPass (theirs is a mess and does not follow the typical database formats)
        S = SQLd & vbTab &
                t & vbTab &
                description & vbTab &
                src & vbTab &
                ad1 & vbTab &
                ";~~^EVENT^~~;" & vbTab &       'this is a marker for parsing the data from the received file
                n1 & vbTab &
                c & vbTab &
                " " & vbTab &
                Right("00000" & e, 5)
        If Data_Error = True Then Exit Sub
        IS2_Lib.Write_EventAlarm(S, 2)
    End Sub
    Sub II_LogAlarm(ByVal j As Short, ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        On Error Resume Next
        Dim S As String, SQLd As String
        Dim device_type As String = " "     'We wont know the update the "data2" field until we set the PID
        If j > 0 Then device_type = r_device("devices", src, "Device_Type")
        If lt > 110 Then lt = lt - 110
        If RegRet = 0 Then RegRet = Region_Return(cnr)
        SQLd = SQLt
        S = ""
        ad = Clean_Str(ad)
        n = Clean_Str(n)
        If c <> "" Then
            If InStr(c, " ") Then
                S = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,alarmcount) "
                Select Case SQL_Server
                    Case Is = 2     ' Mysql does not like single quote marks, doesn't need '
                        S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' ','" & device_type & "','" & "Active" & "'," & lt & ",1) "
                    Case Else
                        S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' ','" & device_type & "','" & "Active" & "'," & lt & ",1) "
                End Select
            Else
                S = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,data,alarmcount) "
                If c = "" Then c = " "
                If PreviousValue = "" Then PreviousValue = " "
                Select Case SQL_Server
                    Case Is = 2     ' Mysql does not like single quote marks, doesn't need '
                        S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & PreviousValue & "','" & device_type & "','" & "Active" & "'," & lt & "," & Val("0" & CurrentValue) & ",1) "
                    Case Else
                        S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & PreviousValue & "','" & device_type & "','" & "Active" & "'," & lt & "," & Val("0" & CurrentValue) & ",1) "
                End Select
            End If
        Else
            S = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, device_type,status,priority,alarmcount) "
            Select Case SQL_Server
                Case Is = 2     ' Mysql does not like single quote marks, doesn't need '
                    S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & device_type & "','" & "Active" & "'," & lt & ",1) "
                Case Else
                    S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & device_type & "','" & "Active" & "'," & lt & ",1) "
            End Select
        End If
        If InStr(S, "VALUES") Then
            IS2_Lib.Write_EventAlarm(S, 1)
        End If
    End Sub
    Function BitBool(ByVal n As Short) As Boolean
        '=====================================================================================================================
        '    Bitbool converts an integer into a boolean value
        '=====================================================================================================================
        If n = 1 Then
            BitBool = True
        Else
            BitBool = False
        End If
    End Function
    Function IntegerToUnsigned(ByVal Value As Integer, ByVal offset As Short) As String
        '=====================================================================================================================
        '    IntegerToUnsigned adds check and converts negative numbers to 32-bit and 16-bit
        '      unsigned positive numbers
        '=====================================================================================================================
        IntegerToUnsigned = ""
        If Value < 0 Then
            Select Case offset
                Case 0
                    IntegerToUnsigned = Value + 65536  '  (2^16)  offset by 16 bits (indicates 16-bit integer)
                Case 1
                    IntegerToUnsigned = Value + 4294967296.0 '  (2^32)  offset by 32 bits (indicates 32-bit integer)
            End Select
        Else
            IntegerToUnsigned = Value
        End If
    End Function
    Sub II_LogEvent(ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        On Error GoTo err_II_LogEvent
        Dim S As String, SQLd As String
        If RegRet = 0 Then RegRet = Region_Return(cnr)
        SQLd = SQLt
        S = ""

        ad = Clean_Str(ad)
        n = Left(Clean_Str(n), EVENT_CHECK_INTERVAL)
        If c <> "" Then
            If InStr(c, " ") Then
                S = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type) "

                Select Case SQL_Server
                    Case Is = 2     ' Mysql does not like single quote marks, doesn't need '
                        S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                    Case Else
                        S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                End Select
            Else
                S = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, data, group_id) "
                If c = "" Then c = " "
                If PreviousValue = "" Then PreviousValue = " "
                Select Case SQL_Server
                    Case Is = 2     ' Mysql does not like single quote marks, doesn't need '
                        S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & PreviousValue & "'," & lt & "," & Val("0" & CurrentValue) & "," & PID & ") "
                    Case Else
                        S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & PreviousValue & "'," & lt & "," & Val("0" & CurrentValue) & "," & PID & ") "
                End Select
            End If
        Else
            S = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, log_type) "
            Select Case SQL_Server
                Case Is = 2     ' Mysql does not like single quote marks, doesn't need '
                    S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "

                Case Else
                    S = S & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
            End Select
        End If
        PreviousValue = CurrentValue
        'make sure we actually did build a good SQL statement. The build my fail if the device type is not found
        If InStr(S, "VALUES") Then
            IS2_Lib.Write_EventAlarm(S, 0)
        End If
        Exit Sub
err_II_LogEvent:
        show_err("II_LogEvent:  " & Err.Description)
        Resume Next
    End Sub
    Sub Site_Router(ByVal evt As String, ByVal msg As String)
        On Error Resume Next
    End Sub
    Sub Go_Offline(ByVal ca As Short)
        On Error Resume Next
        'This routine is called when the controller is known to be offline. It simply clears the info
        Add_List("Status Offline:  SCP=" & ca)
        Dim s As String = "0;" & ca & ";Loaded " & Controller(ca).Num_Users & " Cards;" & Controller(ca).IpAddress & ";" & Controller(ca).Model & ";" & Controller(ca).Serial_Num
        Controller(ca).Serial_Num = ""
        Controller(ca).Info = ""
        Write_Config("DoorVerify", Driver_ID & "." & ca & ".0.R1", Controller(ca).DoorVerify(1) & "")
        Write_Config("DoorVerify", Driver_ID & "." & ca & ".0.R2", Controller(ca).DoorVerify(2) & "")
        Controller(ca).Firmware_Version = ""
        Controller(ca).Status = 0
        DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & ca & "'"))
        IS2_Lib.Update_State("0|" & Controller(ca).DateTime, Driver_ID & "." & ca)
        IS2_Lib.Update_State("0|" & Controller(ca).DateTime, Driver_ID & "." & ca & ".0")
        DB_Hardware.Execute(IS2_Lib.TSQL("update [states] set [State] = 0 where address like '" & Driver_ID & "." & ca & ".0'"))

        If Write_Status(ca) < 1 Then Write_Status(ca) = 1
    End Sub
    Sub F_logevent(ByVal dt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByVal cardinfo As String = "")
        On Error GoTo err_f_LogEvent
        Dim s1 As Short, s2 As Short, lt1 As Short, Log_Type As Short
        Dim fn5 As Short, Deviceloglevel As Short
        lt1 = 999    'force the error message. this condition should never happen
        If StandAlone_Mode = 0 Then
            lt1 = Val("0" & r_event_desc(e, "Log_Type"))   'this is where the data comes from the default events.dat file
        Else
            lt1 = 103    'when operating in remote mode, always give event type as default. ignore what the device is
        End If
        IS2_Lib.Update_State(e, src)  'update the state for the source in the database
        s1 = InStr(src, ".") + 1
        s2 = InStr(s1, src, ".")
        Select Case Left(e, 2)
            Case Is = "RO", "RI", "UC", "IO", "II", "OO"    'we have an input/output anytime the locklock
                If StandAlone_Mode = 0 Then
                    Deviceloglevel = Val("0" & r_devicel("devices" & Mid(src, s1, s2 - s1), src, e))
                Else
                    Deviceloglevel = lt1
                End If
                Select Case Deviceloglevel
                    Case 1 To 998    'this is the default. all good
                        lt1 = Deviceloglevel
                End Select
        End Select

        ' check the type of event
        Select Case lt1
            Case 0
                Exit Sub
            Case 1 To 99, 111 To 208    'these events go directly into the database table.  99 type go into events.tag
                fn5 = FreeFile()  'Get a free file number
                If fn5 > 0 Then
                    I_logevent(dt, src, e, c, lt1, cardinfo)
                End If
                Exit Sub
            Case 101 To 103
                If StandAlone_Mode > 0 Then
                    If Len(dt) < 8 Then If ZULU_Time = 0 Then dt = Now.ToString("MM/dd/yyyy") & " " & Now.ToString("HH:mm:ss") Else GmtOffset = Get_GMT() : dt = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MM/dd/yyyy") & " " & DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HH:mm:ss") ' we don't have a date/time because events have been generated internally by the driver
                End If
                I_logevent(dt, src, e, c, lt1, cardinfo)
                Exit Sub
            Case 999
                err_Log("Data Error occured in F_Logevent case 999 for event " & e)
        End Select
        Exit Sub
err_f_LogEvent:
        errName = "err_F_logevent"
        show_err("F_LogEvent:  " & Err.Description)
        Resume Next
    End Sub
    Function Get_GMT() As Double
        Dim curZone As TimeZone = TimeZone.CurrentTimeZone
        Dim gmtTime As DateTime = curZone.ToUniversalTime(Date.Now)
        Get_GMT = curZone.GetUtcOffset(Date.Now).TotalSeconds
    End Function

    Sub Go_Online(ByVal ca As UInteger, ByVal dt As String)
        'this routine is executed by the input thread. The delay while waiting for a proper password can not be dealt with in the web revision
        'ca = scp address
        Dim i As Short
        Dim stpWatch As New Stopwatch
        stpWatch.Start()
        Dim traceId = Guid.NewGuid()
        Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Debug, $"{Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - {traceId} - Go_Online() - Controller {ca}")
        Try
            Dim t = ca
            Request_IO(t)
            For i = 1 To 2
                Controller(t).FirstMan(i) = Val("0" & r_device("Devices", Driver_ID & "." & t & ".0.D" & i, "Reader_Functions"))
            Next
            DB_Hardware.Execute(IS2_Lib.TSQL("update devices set [status] = '0' where address like '" & Driver_ID & "." & t & ".%'"))
            Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Debug, $"{Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - {traceId} - Go_Online() updated status in databse")
            If Controller(t).Status <> 1 Then
                Controller(t).Status = 1
                F_logevent(dt, Driver_ID & "." & t, "PO001", "")
                Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Debug, $"{Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - {traceId} - Go_Online() Subfunction f_logevent completed")
                Controller(t).LockCount = 2
                Controller(t).AuxInCount = 2
                Controller(t).AuxOutCount = 2
                Controller(t).Inputs = "00"   'no aux inputs or outputs
                Select Case Controller(t).Model
                    Case Is = "A1001" : Controller(t).Outputs = "00"    'no aux outputs
                    Case Is = "A9188" : Controller(t).Outputs = "00000000"
                End Select 'undering controllers have different aux I/O set
                Controller(t).Sensors = "00" 'It's called sensors in lnl but it is actually the door sensors.
                Controller(t).Doors = Right("99" & IS2_Lib.read_info(LocalPath & "\Status\Controller" & Right("000" & t, 3), "Status_Controllers", "Sub_Status0", False), 2)
                Controller(t).AccessEvent = Val("0" & IS2_Lib.read_info(LocalPath & "\Status\Controller" & Right("000" & t, 3), "Status_Controllers", "AccessEvent", False))
                Controller(t).DoorVerify(1) = Val("0" & Read_Config("DoorVerify", Driver_ID & "." & t & ".0.R1"))
                Controller(t).DoorVerify(2) = Val("0" & Read_Config("DoorVerify", Driver_ID & "." & t & ".0.R2"))
                IS2_Lib.Update_State(Controller(t).DoorVerify(1) & "|" & Controller(t).DateTime, Driver_ID & "." & t & ".0.R1")
                IS2_Lib.Update_State(Controller(t).DoorVerify(2) & "|" & Controller(t).DateTime, Driver_ID & "." & t & ".0.R2")
                IS2_Lib.Update_State("26100" & "|" & Controller(t).DateTime, Driver_ID & "." & t & ".0")
                Controller(t).DoorTime = "00"
                Set_Reader_Mode(t)   'we need to tell controller to expect card and a pin number
                Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Debug, $"{Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - {traceId} - Go_Online() Subfunction Set_Reader_Mode completed")
            End If
            Refresh_Controller_Name(t)
            Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Debug, $"{Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - {traceId} - Go_Online() Subfunction Refresh_Controller_Name completed")
            DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=1 where address = '" & Driver_ID & "." & t & "'"))
            DB_Hardware.Execute(IS2_Lib.TSQL("update [states] set [State] = 26100 where address like '" & Driver_ID & "." & t & ".0'"))
            Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Debug, $"{Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - {traceId} - Go_Online() Subfunction Write_Info completed")
            Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Debug, $"{Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - {traceId} - Go_Online() Subfunction Request_IO completed")
            Add_List("Status Online:  AXIS=" & t)
        Catch ex As Exception
            Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.Errors, ex)
        End Try

        stpWatch.Stop()
        Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Debug, $"{Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - {traceId} - Go_Online() - Controller {ca} - Elapsed Time {stpWatch.ElapsedMilliseconds}")
    End Sub
End Module
