' Records alarms and events for the video driver and tracks whether each controller is online.
' II_LogAlarm and II_LogEvent escape their text arguments, build an INSERT for the alarms or
' events table, and pass it to Write_EventAlarm with flag 1 or 0. The alarm path also refreshes
' the alarm display and hands the statement to Site_Router. F_logevent works out a log type from
' event descriptions or device settings, then drops a six-key .alm or .evt file into the Events
' folder. Go_Online and Go_Offline update the Controller array, the driver status file, the
' controllers table and the shared state, and Go_Online logs PO001 through F_logevent.
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports ISVideoInterface
Imports ISVideoInterface.VideoDriverInterface

Partial Module DriverState

    ''' <summary>
    ''' Inserts one row marked Active into alarms. SQLt (the date) and t1 are placed into VALUES
    ''' unquoted, so the caller must pass them already formatted as SQL literals. The text fields
    ''' are quoted with their single quotes doubled. lt fills the priority column.
    ''' </summary>
    Public Sub II_LogAlarm(ByVal j As Short, ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        Dim b, sqts As String
        Dim dt As String = " "
        ' When j is positive, the device type is read from the devices table for src. Otherwise dt
        ' stays a single space, and that space is what the row stores.
        If j > 0 Then
            dt = m_data.r_device("devices", src, "Device_Type")
        End If
        ' Values above 110 are shifted down by 110, so 113 becomes priority 3. Values of 110 or
        ' below pass through unchanged.
        If lt > 110 Then
            lt = lt - 110
        End If
        ' A region of 0 is replaced by the region that Region_Return derives from cnr.
        If RegRet = 0 Then
            RegRet = SystemHelper.IS2_Lib.Region_Return(cnr)
        End If
        b = SQLt
        sqts = ""
        ' Address and name go through Clean_Str. The other text fields only have single quotes
        ' doubled so they can sit inside quoted literals, e.g. O'Neil becomes O''Neil.
        ad = SystemHelper.Clean_Str(ad)
        n = SystemHelper.Clean_Str(n)
        t = Replace(t, "'", "''")
        src = Replace(src, "'", "''")
        dev = Replace(dev, "'", "''")
        e = Replace(e, "'", "''")
        ed = Replace(ed, "'", "''")
        c = Replace(c, "'", "''")
        dt = Replace(dt, "'", "''")
        '****** This gets complicated due to multiple sub-types on one event,****
        '       yet no Features or properties should ever include a space       *
        '       in it's Event ID.  If Event ID is "U1" or "U2" then data        *
        '       should be "" or NULL.  If the event ID is "U1-xxxx-xxxxx"       *
        '       then the data should contain the full extended ID.  Space       *
        '       seperated.  This will allow a differing definition to be       *
        '       sent to SYSIMS based on this data.                              *
        If c <> "" Then
            ' InStr returns a nonzero position when c contains a space, which VB treats as True.
            ' With a space, data2 gets a single space and no data column is written. Without one,
            ' c goes into data2 and PID into data.
            If InStr(c, " ") Then
                sqts = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority) "
                ' Both SQL_Server branches build the same VALUES text.
                Select Case SQL_Server
                    Case 2
                        sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' ','" & dt & "','Active'," & lt & ") "
                    Case Else
                        sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' ','" & dt & "','Active'," & lt & ") "
                End Select
            Else
                sqts = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,data) "
                If c = "" Then c = " "
                Select Case SQL_Server
                    Case 2
                        sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "','" & dt & "','Active'," & lt & "," & PID & ") "
                    Case Else
                        sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "','" & dt & "','Active'," & lt & "," & PID & ") "
                End Select
            End If
        Else
            ' With no data, the data2 and data columns are left out entirely.
            sqts = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, device_type,status,priority) "
            Select Case SQL_Server
                Case 2
                    sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & dt & "','Active'," & lt & ") "
                Case Else
                    sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & dt & "','Active'," & lt & ") "
            End Select
        End If
        ' Write_EventAlarm receives 1 here, while II_LogEvent passes 0 for its rows in events.
        If InStr(sqts, "VALUES") <> 0 Then Write_EventAlarm(sqts, 1)
        ' The alarm display is refreshed after the write, then the escaped event ID and the full
        ' statement go to Site_Router.
        SystemHelper.Alarm_Refresh_ALM()
        Site_Router(e, sqts)
    End Sub

    ''' <summary>
    ''' Only exactly 1 returns True; 0, 2 or -1 all give False.
    ''' </summary>
    Public Function BitBool(ByVal n As Short) As Boolean
        If n = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads a negative signed value as unsigned by adding 2^16 for offset 0 or 2^32 for offset 1.
    ''' For example, -1 gives "65535" with offset 0 and "4294967295" with offset 1. Non-negative
    ''' values come back unchanged, and a negative value with any other offset returns an empty
    ''' string.
    ''' </summary>
    Public Function IntegerToUnsigned(ByVal Value As Integer, ByVal offset As Short) As String
        Dim RET_Value As String = ""
        If Value < 0 Then
            Select Case offset
                Case 0
                    RET_Value = Value + 65536
                Case 1
                    RET_Value = Value + 2 ^ 32
            End Select
        Else
            RET_Value = Value
        End If
        Return RET_Value
    End Function

    ''' <summary>
    ''' Follows II_LogAlarm, but writes to events with lt in log_type, and does no device-type
    ''' lookup or priority shift. On an error, show_err reports it and execution resumes at the
    ''' following statement rather than leaving the sub.
    ''' </summary>
    Public Sub II_LogEvent(ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        On Error GoTo err_IILogEvent
        Dim b, sqts As String
        If RegRet = 0 Then
            RegRet = SystemHelper.IS2_Lib.Region_Return(cnr)
        End If
        b = SQLt
        sqts = ""
        ad = SystemHelper.Clean_Str(ad)
        n = SystemHelper.Clean_Str(n)
        t = Replace(t, "'", "''")
        src = Replace(src, "'", "''")
        dev = Replace(dev, "'", "''")
        e = Replace(e, "'", "''")
        ed = Replace(ed, "'", "''")
        c = Replace(c, "'", "''")
        '****** This gets complicated due to multiple sub-types on one event,****
        '       yet no Features or properties should ever include a space       *
        '       in it's Event ID.  If Event ID is "U1" or "U2" then data        *
        '       should be "" or NULL.  If the event ID is "U1-xxxx-xxxxx"       *
        '       then the data should contain the full extended ID.  Space       *
        '       seperated.  This will allow a differing definition to be       *
        '       sent to SYSIMS based on this data.                              *
        If c <> "" Then
            ' Same space rule as the alarm path: with a space, data2 is a single space; without
            ' one, c goes into data2 alongside data and group_id.
            If InStr(c, " ") Then
                sqts = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type) "
                Select Case SQL_Server
                    Case 2
                        sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                    Case Else
                        sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                End Select
            Else
                ' The data form also sets data to 0 and stores PID in group_id, which the other two
                ' forms leave out.
                sqts = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, data, group_id) "
                If c = "" Then c = " "
                Select Case SQL_Server
                    Case 2
                        sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "'," & lt & ",0," & PID & ") "
                    Case Else
                        sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "'," & lt & ",0," & PID & ") "
                End Select
            End If
        Else
            ' With no data, the data2, data and group_id columns are left out.
            sqts = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, log_type) "
            Select Case SQL_Server
                Case 2
                    sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
                Case Else
                    sqts = sqts & "VALUES (" & RegRet & "," & b & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
            End Select
        End If
        ' Flag 0 distinguishes these events writes from the alarm writes, which pass 1.
        If InStr(sqts, "VALUES") <> 0 Then Write_EventAlarm(sqts, 0)
        Exit Sub
err_IILogEvent:
        show_err("II_LogEvent:  " + Err.Description)
        Resume Next
    End Sub

    Public Sub Site_Router(ByVal evt As String, ByVal msg As String)
        On Error Resume Next
        Dim sqts, ss As String

        sqts = ""
        ss = ""

    End Sub

    ''' <summary>
    ''' Marks controller ca offline in memory, in the status file, in the controllers table and in
    ''' the shared state, then removes it from the video manager.
    ''' </summary>
    Public Sub Go_Offline(ByVal ca As Short)
        Dim status_ As String
        Add_List("Status Offline:  SCP=" & ca)
        ava_ram(ca) = 0
        ' The status line is built before Serial_Num is cleared, so the file keeps the last
        ' serial, IP and model under a leading 0 for offline.
        status_ = "0;" & ca & ";" & Controller(ca).Serial_Num & ";" & Controller(ca).IP & ";" & Controller(ca).Model
        Write_Info("Status_Drivers", ca & "", status_, "\Status\Driver")
        Controller(ca).Serial_Num = ""
        Controller(ca).Info = ""
        Controller(ca).Firmware_Version = ""
        Controller(ca).Status = 0
        ' The controllers row is keyed as Driver_ID.ca, so driver 3, controller 7 gives '3.7'.
        ' Update_State uses the same address with "0|" plus the controller's DateTime.
        DB_Hardware.Execute(SystemHelper.IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & ca & "'"))
        SystemHelper.IS2_Lib.Update_State("0|" & Controller(ca).DateTime, Driver_ID & "." & ca)
        GeneralVideoManager.Instance.RemoveController(ca)
        ' The file name pads the address to three digits, so 7 becomes Controller007. Kill is only
        ' called when the file exists, as this sub has no error handler.
        If System.IO.File.Exists(LocalPath & "\Status\Controller" + Right("000" & ca, 3)) Then Kill(LocalPath & "\Status\Controller" + Right("000" & ca, 3))
        ' Write_Status(ca) is raised to at least 1: a value of 0 or below becomes 1, and higher
        ' values are kept.
        If Write_Status(ca) < 1 Then Write_Status(ca) = 1
    End Sub

    ''' <summary>
    ''' Decides how an event is logged and writes it as a keyed file for the Events folder. Log
    ''' types 1 to 99 and 111 to 208 produce an .alm file, and 101 to 103 produce an .evt file. Any
    ''' other value, including 0, 100 and 104 to 110, writes no file.
    ''' </summary>
    Sub F_logevent(ByVal dt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByVal cardinfo As String = "")
        On Error GoTo err_F_logevent


        Dim FN As String
        Dim OneShot As Short
        Dim mtch1, mtch2, dt1, LT2 As Short

        FN = ""
        OneShot = 999

        If StandAlone_Mode = 0 Then
            ' The "0" prefix makes an empty or missing Log_Type read as 0. Standalone mode skips
            ' the lookup and uses 103.
            OneShot = Val("0" & m_data.r_event_desc(e, "Log_Type"))
        Else
            OneShot = 103                   'DEFAULT TO SILENT IN STANDALONE MODE
        End If

        ' Shared state is updated with the event before any file is written, whatever log type
        ' follows.
        SystemHelper.IS2_Lib.Update_State(e, src)
        ' mtch1 and mtch2 bracket the text between the first and second dots of src. For "5.12.3",
        ' mtch1 is 3 and mtch2 is 5, so Mid yields "12" and the table read is "devices12".
        mtch1 = InStr(src, ".") + 1
        mtch2 = InStr(mtch1, src, ".")      '2 digit used for operator id

        Select Case Left(e, 2)
            Case "RO", "RI", "UC", "IO", "II", "OO"
                If StandAlone_Mode = 0 Then
                    LT2 = Val("0" & m_data.r_devicel("devices" & Mid(src, mtch1, CShort(mtch2 - mtch1)), src, e))
                Else
                    LT2 = OneShot
                End If
                ' A per-device value from 1 to 998 overrides the event description's log type. A
                ' value of 0 or anything else keeps it.
                Select Case LT2
                    Case 0
                    Case 1 To 998
                        OneShot = LT2
                    Case Else
                End Select
            Case Else
        End Select

        Select Case OneShot
            Case 0
            Case 1 To 99, 111 To 208
                ' FreeFile returns the next free file number, and the file is written only when
                ' that number is positive.
                dt1 = FreeFile()
                If dt1 > 0 Then
                    ' Keys 0 to 5 under section OS hold date, source, event, data, log type and
                    ' card info. Str adds a leading space, so log type 103 is stored as " 103".
                    FN = CStr(utag) & ".alm"
                    Write_Info2("OS", "0", dt, LocalPath & "\" & FN)
                    Write_Info2("OS", "1", src, LocalPath & "\" & FN)
                    Write_Info2("OS", "2", e, LocalPath & "\" & FN)
                    Write_Info2("OS", "3", c, LocalPath & "\" & FN)
                    Write_Info2("OS", "4", Str(OneShot), LocalPath & "\" & FN)
                    Write_Info2("OS", "5", cardinfo, LocalPath & "\" & FN)
                    ' The file is filled in LocalPath and copied into \Events only after all six
                    ' keys are written, so a component polling that folder never sees a partly
                    ' written file.
                    FileCopy(LocalPath & "\" & FN, LocalPath & "\Events\" & FN)
                    Kill(LocalPath & "\" & FN)
                End If
            Case (101) To (103)
                dt1 = FreeFile()
                If dt1 > 0 Then
                    FN = CStr(utag) & ".evt"
                    ' In standalone mode, a dt shorter than 8 characters, such as the "0"
                    ' Go_Online passes, is replaced by the current time. That time is local, or
                    ' UTC when ZULU_Time is nonzero.
                    If StandAlone_Mode > 0 Then
                        If Len(dt) < 8 Then
                            If ZULU_Time = 0 Then
                                dt = Now.ToString("MM/dd/yyyy HH:mm:ss")
                            Else
                                ' Subtracting the offset converts local time to UTC. At UTC-5 the
                                ' offset is -18000, so 5 hours are added.
                                GmtOffset = Get_GMT()
                                dt = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MM/dd/yyyy HH:mm:ss")
                            End If
                        End If
                    End If
                    Write_Info2("OS", "0", dt, LocalPath & "\" & FN)
                    Write_Info2("OS", "1", src, LocalPath & "\" & FN)
                    Write_Info2("OS", "2", e, LocalPath & "\" & FN)
                    Write_Info2("OS", "3", c, LocalPath & "\" & FN)
                    Write_Info2("OS", "4", Str(OneShot), LocalPath & "\" & FN)
                    Write_Info2("OS", "5", cardinfo, LocalPath & "\" & FN)
                    ' Uses the same fill-then-copy order as the .alm case.
                    FileCopy(LocalPath & "\" & FN, LocalPath & "\Events\" & FN)
                    Kill(LocalPath & "\" & FN)
                End If
            Case 999
                err_Log("Data Error occured in F_Logevent case 999 for event " & e)
        End Select

        Exit Sub

err_F_logevent:
        errName = "err_F_logevent"
        show_err("F_LogEvent:  " + Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the current UTC offset in seconds, negative west of UTC, e.g. -18000 at UTC-5.
    ''' </summary>
    Public Function Get_GMT() As Double
        Dim CurrentZone As System.TimeZone = System.TimeZone.CurrentTimeZone
        Dim d As Date = CurrentZone.ToUniversalTime(Date.Now)
        Return CurrentZone.GetUtcOffset(Date.Now).TotalSeconds  'total offset in seconds
    End Function

    ''' <summary>
    ''' Brings controller ca online. Errors are ignored and execution continues, so each later step
    ''' still runs if one fails.
    ''' </summary>
    Sub Go_Online(ByVal ca As UInt32)
        'Controller is online, Driver's port is present
        On Error Resume Next
        Dim status_ As String = ""
        Dim aca As UInt32
        aca = ca
        ' Only a change from a status other than 1 logs PO001 and resets the counts and I/O
        ' strings. Repeated calls for a controller that is already online log nothing new, but
        ' still rewrite the status file, table, state and I/O request.
        If Controller(aca).Status <> 1 Then
            Controller(aca).Status = 1
            ' The "0" date is shorter than 8 characters, so in standalone mode F_logevent stamps
            ' the current time.
            F_logevent("0", Driver_ID & "." & aca, "PO001", "")
            Controller(aca).LockCount = 2
            Controller(aca).AuxInCount = 2
            Controller(aca).AuxOutCount = 2
            Controller(aca).Inputs = "00"
            Controller(aca).Outputs = "00"
            Controller(aca).Sensors = "00"
            Controller(aca).Doors = "00"
            Controller(aca).DoorVerify(1) = "0"
            Controller(aca).DoorVerify(2) = "0"
            Controller(aca).DoorTime = "00"
        End If
        ' Uses the same semicolon format as Go_Offline, with a leading 1 for online.
        status_ = "1;" & aca & ";" & Controller(aca).Serial_Num & ";" & Controller(aca).IP & ";" & Controller(aca).Model
        Write_Info("Status_Drivers", aca & "", status_, "\Status\Driver")
        DB_Hardware.Execute(SystemHelper.IS2_Lib.TSQL("update [controllers] set cstatus=1 where address = '" & Driver_ID & "." & aca & "'"))
        SystemHelper.IS2_Lib.Update_State("1|" & Controller(aca).DateTime, Driver_ID & "." & aca)
        Request_IO(aca)
        Add_List("Status Online:  AXIS=" & aca)
    End Sub

    ''' <summary>
    ''' Inserts an event description with Triggerred set to 0, but only when no row with that
    ''' Event_ID exists. An existing ID keeps its description and log type. Errors are reported via
    ''' show_err and execution resumes.
    ''' </summary>
    Public Sub Add_Event_Type(ByVal evt As String, ByVal desc As String, ByVal lt As Short)
        Dim RSevent As ADODB.Recordset
        On Error GoTo err_Add_Event_Type
        RSevent = New ADODB.Recordset
        RSevent.ActiveConnection = DB_Access
        RSevent.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        RSevent.LockType = ADODB.LockTypeEnum.adLockOptimistic
        RSevent.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        RSevent.Open((SystemHelper.IS2_Lib.TSQL("select * from event_descriptions where event_id = '" & Replace(evt, "'", "''") & "'")))

        ' EOF right after opening means the select found no row for this ID.
        If RSevent.EOF Then
            DB_Access.Execute(SystemHelper.IS2_Lib.TSQL("INSERT INTO Event_Descriptions (Event_ID, Description, Log_Type, Triggerred) VALUES ('" & Replace(evt, "'", "''") & "','" & Replace(desc, "'", "''") & "', " & lt & ", 0)"))
        End If
        RSevent.Close()
        Exit Sub
err_Add_Event_Type:
        errName = "ERR_Add_Event_Type"
        show_err(errName + ":  " + Err.Description)
        Resume Next
    End Sub


End Module
