' Turns device driver results into records that can be displayed and stored. Device error codes
' become text, event lines are formatted for the event writer, and INSERT statements are built for
' the events and alarms tables. F_logevent picks a log type for an event code, lets a device
' setting override it, and drops a small .alm or .evt file into the Events folder. Go_Offline
' clears a controller's in-memory record under locks, updates the status tables, and logs the
' offline event through F_logevent. The II_Log routines also read the module-level C1, C2,
' SQL_Server and PID, so these must be set before they are called.
Imports ISCommon
Imports ADODB
Imports IS2_Library.OperatingSystem

Partial Module m_cnr

    ''' <summary>
    ''' Returns the text for a device error code and also passes that text to Log_Error_Events.
    ''' Codes -204, -205 and any code not listed return an empty string, which is still passed to
    ''' the logger.
    ''' </summary>
    Public Function Error_Messages(e As Integer) As String
        Dim out As String
        Select Case e
            Case -307 : out = "Connection attempt failed"
            Case -306 : out = "HOST error "
            Case -305 : out = "SOCKET error "
            Case -304 : out = "Invalid SOCKET"
            Case -303 : out = "Failed to get the protocol type "
            Case -302 : out = "Incorrect version number "
            Case -301 : out = "Requested TCP/IP version error"
            Case -206 : out = "Start of a serial interface agent program failed and is generally caused by a non-existent serial interface. "
            Case -205, -204 : out = ""
            Case -203 : out = "Communication initialization failed"
            Case -202 : out = "Failed to invoke the interface "
            Case -201 : out = "LoadLibrary failure"
            Case -17 : out = "The file does not exist "
            Case -16 : out = "Failure to read the file "
            Case -15 : out = "Failure to write the file "
            Case -14 : out = "The communication password was not correct "
            Case -13 : out = "Command error: This command is not available "
            Case -12 : out = "The command was not executed correctly "
            Case -11 : out = "Data parameter error "
            Case -10 : out = "Data error: PullSDK cannot resolve the data"
            Case -9 : out = "Data error: The CRC result failed"
            Case -8 : out = "The connection is not authorized"
            Case -7 : out = "The command was repeated"
            Case -6 : out = "The length of the decompressed data was not consistent with the expected length"
            Case -5 : out = "The length of the read data was not correct"
            Case -4 : out = "The decompression failed"
            Case -3 : out = "The buffer was too small"
            Case -2 : out = "The command has no response"
            Case -1 : out = "The command was not successfully sent"
            Case -99 : out = "Unknown error "
            Case -100 : out = "The table structure does not exist "
            Case -101 : out = "In the table structure, the Condition field does not exit "
            Case -102 : out = "The total number of fields is not consistent "
            Case -103 : out = "The sequence of fields is not consistent "
            Case -104 : out = "Real-time event data error "
            Case -105 : out = "Data errors occur during data resolution. "
            Case -106 : out = "Data overflow: The delivered data is more than 4 MB in length "
            Case -107 : out = "Failed to get the table structure "
            Case -108 : out = "Invalid options"
            Case Else : out = ""
        End Select
        Log_Error_Events(out)
        Error_Messages = out
    End Function
    ''' <summary>
    ''' Builds one tab-separated display line and hands it to IS2_Lib.Write_EventAlarm with mode 2,
    ''' but only while Data_Error is clear. On Error Resume Next means a failing step is skipped and
    ''' the rest still runs.
    ''' </summary>
    Public Sub II_DisplayEvent(ED As String, RegRet As Short, t As String, e As String, src As String, n As String, SQLd As String, ad As String, c As String)
        On Error Resume Next
        Dim dsp As String
        Dim D1 As String
        Dim cnr As String
        Dim Reg As String

        ED = RTrim(LTrim(ED))
        ' The region is resolved from the source only when none was supplied and the source is a
        ' dotted address. For example, RegRet 0 with src "3.1.2" triggers a lookup, while src
        ' "Panel" leaves the region blank.
        If (RegRet = 0 And InStr(src, ".") > 0) Then RegRet = IS2_Lib.Region_Return(src)
        ' The text is cut to EVENT_CHECK_INTERVAL characters and then to COMMAND_CHECK_INTERVAL
        ' characters, so the shorter of the two lengths decides what is kept.
        D1 = Left$(Left$(ad, EVENT_CHECK_INTERVAL), COMMAND_CHECK_INTERVAL)
        cnr = Left$(Left$(n, EVENT_CHECK_INTERVAL), COMMAND_CHECK_INTERVAL)
        If RegRet > 0 Then
            Reg = RegDesc(RegRet)
        Else
            Reg = ""
        End If
        ' The fields are date, time, region text, source, address description, a fixed marker,
        ' name, card data, a blank column, and the event code padded to five digits. For example,
        ' "12" becomes "00012", and a longer code keeps only its last five characters.
        dsp = SQLd & vbTab & t & vbTab & Reg & vbTab & src & vbTab & D1 & vbTab & ";~~^EVENT^~~;" & vbTab & cnr & vbTab & c & vbTab & " " & vbTab & Right("00000" & e, 5)

        If Not Data_Error Then IS2_Lib.Write_EventAlarm(dsp, 2)
    End Sub
    ''' <summary>
    ''' Builds an INSERT into alarms and sends it to Write_EventAlarm with mode 1. If c is empty,
    ''' the data2 and data columns are left out. If c contains a space, data2 is written blank. Any
    ''' other c writes C2 into data2 and the number in C1 into data. Status is always 'Active' and
    ''' alarmcount is always 1.
    ''' </summary>
    Public Sub II_LogAlarm(ByVal j As Short, ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        On Error Resume Next
        Dim SQLd As String
        Dim querys As String
        Dim sDevice_Type As String
        sDevice_Type = " "
        ' The device type is read from the devices table only when j is positive; otherwise the
        ' column gets a single space.
        If j > 0 Then
            sDevice_Type = r_device("devices", src, "Device_Type")
        End If
        ' Priorities above 110 are shifted down by 110, so 115 is stored as 5; values of 110 or
        ' less pass unchanged.
        If lt > 110 Then lt = lt - 110
        If RegRet = 0 Then RegRet = IS2_Lib.Region_Return(cnr)
        SQLd = SQLt
        querys = ""

        ' Text fields are cleaned or have their quotes doubled so they fit inside the
        ' single-quoted literals below. SQLd and t1 are placed unquoted, so the caller must
        ' already pass them as valid SQL literals.
        ad = Clean_Str(ad)
        n = Clean_Str(n)
        t = Sql_Text(t)
        src = Sql_Text(src)
        dev = Sql_Text(dev)
        e = Sql_Text(e)
        ed = Sql_Text(ed)
        sDevice_Type = Sql_Text(sDevice_Type)
        If c <> "" Then
            ' InStr returns the position of the space, and any nonzero position counts as True.
            If InStr(c, " ") Then
                querys = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,alarmcount) "
                Select Case SQL_Server
                    Case 2
                        querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' ','" & sDevice_Type & "','Active'," & lt & ",1) "
                    Case Else
                        querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' ','" & sDevice_Type & "','Active'," & lt & ",1) "
                End Select
            Else
                querys = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,data,alarmcount) "
                ' C2 falls back to a single space so data2 never receives an empty string.
                If c = "" Then c = " "
                If C2 = "" Then C2 = " "
                Select Case SQL_Server
                    Case 2
                        ' Putting "0" in front makes an empty C1 read as 0 and keeps the leading
                        ' digits otherwise. For example, "42abc" is read as 42. Both SQL_Server
                        ' branches build the same VALUES text.
                        querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Sql_Text(C2) & "','" & sDevice_Type & "','Active'," & lt & "," & Val("0" & C1) & ",1) "
                    Case Else
                        querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Sql_Text(C2) & "','" & sDevice_Type & "','Active'," & lt & "," & Val("0" & C1) & ",1) "
                End Select
            End If
        Else
            querys = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, device_type,status,priority,alarmcount) "
            Select Case SQL_Server
                Case 2
                    querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & sDevice_Type & "','Active'," & lt & ",1) "
                Case Else
                    querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & sDevice_Type & "','Active'," & lt & ",1) "
            End Select
        End If
        ' Only a statement that reached its VALUES clause is passed to the writer.
        If InStr(querys, "VALUES") Then Write_EventAlarm(querys, 1)
    End Sub
    ''' <summary>
    ''' Returns True only for exactly 1; 0, 2 and -1 all give False.
    ''' </summary>
    Public Function BitBool(ByVal n As Short) As Boolean
        If n = 1 Then
            BitBool = True
        Else
            BitBool = False
        End If
    End Function
    ''' <summary>
    ''' Reads a negative number as unsigned, 16 bits wide when offset is 0 and 32 bits when offset
    ''' is 1. For example, -1 gives "65535" with offset 0 and "4294967295" with offset 1. Any other
    ''' offset with a negative value returns "", and values of zero or more are returned unchanged.
    ''' </summary>
    Public Function IntegerToUnsigned(Value As Integer, offset As Short) As String
        Dim res As String = ""
        If Value < 0 Then
            Select Case offset
                Case 0 : res = Value + 65536
                Case 1 : res = Value + 4294967296.0#
            End Select
        Else
            res = Value
        End If
        Return res
    End Function
    ''' <summary>
    ''' Works like II_LogAlarm but writes to the events table with mode 0. It stores lt directly as
    ''' log_type, with no device type and no shift. When c holds data, it also writes PID as
    ''' group_id. Errors are reported to show_err.
    ''' </summary>
    Public Sub II_LogEvent(ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        On Error GoTo ErrHandler
        Dim SQLd As String
        Dim querys As String
        If RegRet = 0 Then RegRet = IS2_Lib.Region_Return(cnr)
        SQLd = SQLt
        querys = ""

        ad = Clean_Str(ad)
        n = Clean_Str(n)
        t = Sql_Text(t)
        src = Sql_Text(src)
        dev = Sql_Text(dev)
        e = Sql_Text(e)
        ed = Sql_Text(ed)
        If c <> "" Then
            If InStr(c, " ") Then
                querys = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type) "
                Select Case SQL_Server
                    Case 2
                        querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                    Case Else
                        querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                End Select
            Else
                querys = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, data, group_id) "
                If c = "" Then c = " "
                If C2 = "" Then C2 = " "
                Select Case SQL_Server
                    Case 2
                        querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Sql_Text(C2) & "'," & lt & "," & Val("0" & C1) & "," & PID & ") "
                    Case Else
                        querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Sql_Text(C2) & "'," & lt & "," & Val("0" & C1) & "," & PID & ") "
                End Select
            End If
        Else
            querys = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, log_type) "
            Select Case SQL_Server
                Case 2
                    querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
                Case Else
                    querys = querys & "VALUES (" & RegRet & "," & SQLd & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
            End Select
        End If
        If InStr(querys, "VALUES") Then Write_EventAlarm(querys, 0)
        Exit Sub
ErrHandler:
        show_err("II_LogEvent:  " & Err.Description)
        ' Execution continues after the failing statement, so the caller is never stopped by an
        ' error raised in this routine.
        Resume Next
    End Sub
    ''' <summary>
    ''' The driver status entry and the final controller info line are written on every call.
    ''' Disconnecting, clearing the record, updating the database and logging the event happen only
    ''' while Status is 1, so calling this again logs nothing more.
    ''' </summary>
    Public Sub Go_Offline(ByVal ca As Short)
        On Error Resume Next
        Dim is_mess As String
        Dim ZZZ As IntPtr
        Add_List("Status Offline:  ACP=" & ca)
        ' The message holds a leading 0, the index, serial number, IP, model and user count. It is
        ' built before the record is cleared below, so it keeps the last known values.
        is_mess = "0;" & ca & ";" & Controller(ca).Serial_Num & ";" & Controller(ca).IP & ";" & Controller(ca).Model & ";" & Controller(ca).Num_Users
        Write_Info("Status_Drivers", ca & "", is_mess, "\Status\Driver")
        If Controller(ca).Status = 1 Then
            ' The offline event PO003 is logged with the source Driver_ID.ca, for example "5.3".
            F_logevent("0", Driver_ID & "." & ca, "PO003", "", "")
            If (hAdr(ca) <> Nothing) Then
                ' The handle is copied and disconnected while holding lockThis, so any other code
                ' that takes the same lock cannot use it at the same moment.
                SyncLock (lockThis)
                    ZZZ = hAdr(ca)
                    Call ZK.Disconnect(ZZZ)
                End SyncLock
            End If
            ' The record is cleared under lockStatusUpdate so that readers taking this lock see a
            ' consistent offline state. Clearing hAdr here stops a later call from disconnecting
            ' the same handle again.
            SyncLock lockStatusUpdate
                hAdr(ca) = Nothing
                Controller(ca).Num_Users = 0
                Controller(ca).BioCount = 0
                Controller(ca).Firmware_Version = ""
                Controller(ca).FP_Firmware_Version = ""
                Controller(ca).Status = 0
                Controller(ca).Serial_Num = ""
                Controller(ca).SN = ""
                ' The time the controller went offline, as an OLE Automation date.
                Controller(ca).Off_Time = Now.ToOADate()
            End SyncLock
            Driver_Status_Update(ca)
            uWrite_Status(ca, 1)
            ' Sets the controller row to offline and clears both state rows, address.0 and
            ' address.1.
            DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & ca & "'"))
            DB_Hardware.Execute(IS2_Lib.TSQL("update [states] set [State] = 0 where address = '" & Driver_ID & "." & ca & ".0'"))
            DB_Hardware.Execute(IS2_Lib.TSQL("update [states] set [State] = 0 where address = '" & Driver_ID & "." & ca & ".1'"))
            Write_Config(Driver_ID & "." & ca, "CurrentTime", Controller(ca).EventTime)
            ' Num_Users was already set to 0 above, so CardsLoaded is always written as "0" here.
            Write_Config(Driver_ID & "." & ca, "CardsLoaded", Controller(ca).Num_Users & "")
        End If
        ' The folder name pads the index to three digits, so 7 gives "Controller007".
        Write_Info("Status_Controllers", "DT_Info", Controller(ca).DateTime & "   " & Controller(ca).Status & "   0", "\Status\Controller" & Right("000" & ca, 3))
    End Sub
    ''' <summary>
    ''' TN starts as the event's Log_Type, and a missing value reads as 0. For codes with the listed
    ''' prefixes, a device setting from 1 to 998 replaces it. TN 0 writes nothing. Values 1–99 and
    ''' 111–208 write an .alm file, 101–103 write an .evt file, and 999 is logged as a data error.
    ''' TN stays 999 only when the Log_Type lookup fails or itself returns 999.
    ''' </summary>
    Public Sub F_logevent(ByVal dt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional cardinfo As String = "")
        On Error GoTo aD
        Dim k As Short
        Dim y As Short
        Dim x As Short
        Dim s2 As Short
        Dim D1 As String = ""
        Dim TN As Short = 999
        TN = Val("0" & r_event_desc(e, "Log_Type"))
        IS2_Lib.Update_State((e), src)
        ' k points just past the first dot and y at the second dot, so Mid$ takes the middle part.
        ' For example, src "5.3.2" gives k=3, y=4, middle part "3" and table "devices3". With only
        ' one dot, y is 0, the length is negative, the handler runs, and x stays 0.
        k = InStr(src, ".") + 1
        y = InStr(k, src, ".")
        Select Case Left(e, 2)
            Case "RO", "RI", "UC", "IO", "II", "OO"
                x = Val("0" & r_devicel("devices" & Mid$(src, k, y - k), src, e))
                Select Case x
                    Case 1 To 998
                        TN = x
                End Select
        End Select

        IS2_Lib.Update_State(e, src)
        Select Case TN
            Case 0
            Case 1 To 99, 111 To 208
                ' The file is written in LocalPath, copied into the Events folder, and then the
                ' local copy is deleted. Keys 0–5 hold the date, source, event, card data, log
                ' type and card info. Str adds a leading space to positive numbers, so 5 is stored
                ' as " 5".
                s2 = FreeFile()
                If s2 > 0 Then
                    D1 = utag() & ".alm"
                    Write_Info2("OS", "0", dt, LocalPath & "\" & D1)
                    Write_Info2("OS", "1", src, LocalPath & "\" & D1)
                    Write_Info2("OS", "2", e, LocalPath & "\" & D1)
                    Write_Info2("OS", "3", c, LocalPath & "\" & D1)
                    Write_Info2("OS", "4", Str(TN), LocalPath & "\" & D1)
                    Write_Info2("OS", "5", cardinfo, LocalPath & "\" & D1)
                    FileCopy(LocalPath & "\" & D1, LocalPath & "\Events\" & D1)
                    Kill(LocalPath & "\" & D1)
                End If
            Case 101 To 103
                s2 = FreeFile()
                If s2 > 0 Then
                    D1 = utag() & ".evt"
                    Write_Info2("OS", "0", dt, LocalPath & "\" & D1)
                    Write_Info2("OS", "1", src, LocalPath & "\" & D1)
                    Write_Info2("OS", "2", e, LocalPath & "\" & D1)
                    Write_Info2("OS", "3", c, LocalPath & "\" & D1)
                    Write_Info2("OS", "4", Str(TN), LocalPath & "\" & D1)
                    Write_Info2("OS", "5", cardinfo, LocalPath & "\" & D1)
                    FileCopy(LocalPath & "\" & D1, LocalPath & "\Events\" & D1)
                    Kill(LocalPath & "\" & D1)
                End If
            Case 999
                err_Log("Data Error occured in F_Logevent case 999 for event " & e)
        End Select
        Exit Sub
aD:
        errName = "err_F_logevent"
        show_err("F_LogEvent:  " & Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns the local offset from UTC in seconds, taken for the current time so daylight saving
    ''' is included. For example, UTC+2 gives 7200, and zones west of UTC give negative values.
    ''' </summary>
    Public Function Get_GMT() As Double
        Dim timeZone As TimeZone = TimeZone.CurrentTimeZone
        Dim utcTime As DateTime = timeZone.ToUniversalTime(DateTime.Now)
        Dim offsetToGMT As Double = timeZone.GetUtcOffset(DateTime.Now).TotalSeconds
        Return offsetToGMT
    End Function
    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a SQL string literal; for example,
    ''' "it's" becomes "it''s".
    ''' </summary>
    Private Function Sql_Text(ByVal s As String) As String
        Return Replace(s, "'", "''")
    End Function
End Module
