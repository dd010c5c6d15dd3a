Imports System.IO.Ports
Imports System.Timers
Imports System.Array
Imports ADODB
Partial Module m_cnr


    ''' <summary>
    ''' Builds one tab-separated display line and passes it to IS2_Lib.write_EventMan. The line is
    ''' skipped when Data_Error is set, a flag that I_logevent clears at the start of each call.
    ''' </summary>
    Sub II_DisplayEvent(ByVal ED As String, ByVal RegRet As Short, ByVal t As String, ByVal e As String, ByVal src As String, ByVal n As String, ByVal SQLd As String, ByVal ad As String, ByVal c As String)

        Dim s As String
        Dim Rn As String
        Dim dsn As String
        Dim adds As String

        ED = RTrim(LTrim(ED))

        ' A region is looked up from src only when none was passed in and src holds a dot.
        ' Otherwise Rn stays empty.
        If RegRet = 0 And InStr(src, ".") > 0 Then
            RegRet = IS2_Lib.Region_Return(src)
        End If

        ' The address and name texts are each cut to whichever is shorter, EVENT_CHECK_INTERVAL or
        ' 200 characters.
        adds = Left(Left(ad, EVENT_CHECK_INTERVAL), 200)
        dsn = Left(Left(n, EVENT_CHECK_INTERVAL), 200)
        If RegRet > 0 Then
            Rn = m_cnr.RegDesc(RegRet)
        Else
            Rn = ""
        End If

        ' The event id is left-padded with zeros and cut to its last five characters, so "42"
        ' gives "00042" and "RO018" stays "RO018".
        s = SQLd + vbTab + t + vbTab + Rn + vbTab + src + vbTab + adds + vbTab + ";~~^EVENT^~~;" + vbTab + dsn + vbTab + c + vbTab + " " + vbTab + Right("00000" + e, 5)

        If Not Data_Error Then
            IS2_Lib.write_EventMan(s)
        End If

    End Sub

    ''' <summary>
    ''' Builds one INSERT into alarms and chooses among three column sets by c. An empty c leaves
    ''' out data2. A c that contains a space stores ' ' in data2. Any other c stores C2 in data2 and
    ''' the number of C1 in data.
    ''' </summary>
    Sub II_LogAlarm(ByVal j As Short, ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)

        Dim SQLs As String
        Dim SQLi As String
        Dim dtype As String
        dtype = " "
        ' j is the position of the second dot in src, so the device type is read only for
        ' addresses of three or more parts. Otherwise dtype stays a single space.
        If j > 0 Then
            dtype = m_data.r_device("devices", src, "Device_Type")

        End If
        ' Alarm levels 111-208 become priorities 1-98, so 115 is stored as 5. Values up to 110
        ' pass through unchanged.
        If lt > 110 Then lt = lt - 110
        ' When no region was given, it is looked up from cnr, which I_logevent passes as Driver_ID
        ' plus the second field of src.
        If RegRet = 0 Then
            RegRet = IS2_Lib.Region_Return(cnr)
        End If

        SQLs = SQLt
        SQLi = ""
        ' ad and n are cleaned here and then inserted below without SqlText. The other text fields
        ' go through SqlText.
        ad = Clean_Str(ad)
        n = Clean_Str(n)
        If c <> "" Then

            ' InStr returns the position of the space, and any nonzero position counts as true.
            If InStr(c, " ") Then
                SQLi = "INSERT INTO alarms ([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority) "

                ' With SQL_Server 2 the time text goes through To_Date with an HH24:MI:SS mask.
                ' Any other value stores it as a quoted string. SQLs arrives already delimited
                ' from the caller.
                Select Case SQL_Server
                    Case 2
                        SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",To_Date('" & SqlText(t) & "','HH24:MI:SS')," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "',' ','" & SqlText(dtype) & "','Active'," & lt & ") "
                    Case Else
                        SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",'" & SqlText(t) & "'," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "',' ','" & SqlText(dtype) & "','Active'," & lt & ") "

                End Select
            Else

                SQLi = "INSERT INTO alarms ([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,data) "

                If c = "" Then c = " "
                ' C2 is module state. An empty C2 becomes a single space, so data2 is never
                ' written as an empty string.
                If C2 = "" Then C2 = " "

                Select Case SQL_Server
                    Case 2
                        ' Prefixing "0" makes an empty C1 give 0 and "12" give 12.
                        SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",To_Date('" & SqlText(t) & "','HH24:MI:SS')," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "','" & SqlText(C2) & "','" & SqlText(dtype) & "','Active'," & lt & "," & Val("0" & C1) & ") "
                    Case Else
                        SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",'" & SqlText(t) & "'," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "','" & SqlText(C2) & "','" & SqlText(dtype) & "','Active'," & lt & "," & Val("0" & C1) & ") "

                End Select
            End If
        Else
            SQLi = "INSERT INTO alarms ([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, device_type,status,priority) "
            Select Case SQL_Server
                Case 2
                    SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",To_Date('" & SqlText(t) & "','HH24:MI:SS')," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "','" & SqlText(dtype) & "','Active'," & lt & ") "
                Case Else
                    SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",'" & SqlText(t) & "'," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "','" & SqlText(dtype) & "','Active'," & lt & ") "

            End Select
        End If
        If InStr(SQLi, "VALUES") Then
            ' The second argument marks the record kind: 1 here for alarms, and 0 in II_LogEvent
            ' for events.
            Write_EventAlarm(SQLi, 1)
        End If

        ' The alarm display is refreshed after every call, whether or not the insert was issued.
        OS.Alarm_Refresh_ALM()
        Site_Router(e, SQLi)

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value stays inside its SQL string literal, so it's becomes
    ''' it''s.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Only 1 gives True. Any other value, such as 2 or -1, gives False.
    ''' </summary>
    Function BitBool(ByVal n As Short) As Boolean
        'Checks bit data to boolean attribute 

        If n = 1 Then
            BitBool = True
        Else
            BitBool = False
        End If


    End Function

    ''' <summary>
    ''' Negative values are wrapped into the unsigned range, so -1 gives "65535" with offset 0 and
    ''' "4294967295" with offset 1. A negative value with any other offset returns "".
    ''' </summary>
    Function IntegerToUnsigned(ByVal Value As Integer, ByVal offset As Short) As String

        '   Offset: 0 = 2 bytes, 1 = 4 bytes
        Dim x As String

        x = ""

        If Value < 0 Then
            Select Case offset
                Case 0
                    x = Value + &H10000
                Case 1
                    x = Value + 4294967296.0
            End Select
        Else
            x = Value
        End If

        IntegerToUnsigned = x
    End Function


    ''' <summary>
    ''' Builds an INSERT into events in the same three shapes as II_LogAlarm. Here lt is stored
    ''' unchanged as log_type, and the data branch also writes PID as group_id.
    ''' </summary>
    Sub II_LogEvent(ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        ' On any error the message is shown and the next statement runs, so a failed step does not
        ' stop the insert.
        On Error GoTo err_IILogEvent
        Dim SQLs As String
        Dim SQLi As String
        If RegRet = 0 Then
            RegRet = IS2_Lib.Region_Return(cnr)
        End If

        SQLs = SQLt
        SQLi = ""
        ad = Clean_Str(ad)
        n = Clean_Str(n)
        If c <> "" Then
            If InStr(c, " ") Then
                SQLi = "INSERT INTO events ([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type) "

                Select Case SQL_Server
                    Case 2
                        SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",To_Date('" & SqlText(t) & "','HH24:MI:SS')," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "',' '," & lt & ") "
                    Case Else
                        SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",'" & SqlText(t) & "'," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "',' '," & lt & ") "

                End Select

            Else

                ' This is the only shape that adds group_id, and only when c is not empty and has
                ' no space.
                SQLi = "INSERT INTO events ([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, data, group_id) "

                If c = "" Then c = " "
                If C2 = "" Then C2 = " "

                Select Case SQL_Server
                    Case 2
                        SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",To_Date('" & SqlText(t) & "','HH24:MI:SS')," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "','" & SqlText(C2) & "'," & lt & "," & Val("0" & C1) & "," & PID & ") "
                    Case Else
                        SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",'" & SqlText(t) & "'," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "','" & SqlText(C2) & "'," & lt & "," & Val("0" & C1) & "," & PID & ") "

                End Select
            End If
        Else

            SQLi = "INSERT INTO events ([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, log_type) "
            Select Case SQL_Server
                Case 2
                    SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",To_Date('" & SqlText(t) & "','HH24:MI:SS')," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "'," & lt & ") "
                Case Else
                    SQLi = SQLi & "VALUES (" & RegRet & "," & SQLs & ",'" & SqlText(t) & "'," & t1 & ",'" & SqlText(t) & "','" & SqlText(src) & "','" & ad & "','" & SqlText(dev) & "','" & SqlText(e) & "','" & SqlText(ed) & "','" & n & "'," & lt & ") "

            End Select
        End If
        If InStr(SQLi, "VALUES") Then
            Write_EventAlarm(SQLi, 0)
        End If
        Exit Sub

err_IILogEvent:
        show_err("II_LogEvent:  " + Err.Description)
        Resume Next

    End Sub

    Sub Site_Router(evt As String, msg As String)
        On Error Resume Next
        Dim q As String
        q = ""
        Dim x As String
        x = ""

    End Sub

    ''' <summary>
    ''' Marks controller ca offline in memory, in a status record, in the controllers table and on
    ''' disk, in that order.
    ''' </summary>
    Sub Go_Offline(ByVal ca As Short)
        Add_List("Status Offline:  SCP=" & ca)
        ava_ram(ca) = 0
        Dim s As String
        ' The record is built before the fields below are cleared, because it reads the serial
        ' number, IP and model that those lines erase.
        s = "0;" & ca & ";" & Controller(ca).Serial_Num & ";" & Controller(ca).IP1 & ";" & Controller(ca).Model
        Write_Info("Status_Drivers", "" & ca, s, "\Status\Driver")
        Controller(ca).Serial_Num = ""
        Controller(ca).Info = ""
        Controller(ca).Firmware_Version = ""
        Controller(ca).Status = 0

        ' The table address is Driver_ID and ca joined by a dot, so driver 3 with ca 7 matches
        ' "3.7".
        DB_Hardware.Execute(OS.IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & ca & "'"))

        ' The status file name pads ca to three digits, so ca 7 gives Controller007.
        Kill(LocalPath & "\Status\Controller" & Right("000" & ca, 3))
        ' Write_Status(ca) is raised to at least 1, and a larger value is left as it is.
        If Write_Status(ca) < 1 Then Write_Status(ca) = 1


    End Sub

    ''' <summary>
    ''' Records an event as a small INI file with keys 0-5 under section OS. Types 1-99 and 111-208
    ''' make a .alm file, and types 101-103 make a .evt file. The file is written in LocalPath,
    ''' copied into the Events folder and then deleted.
    ''' </summary>
    Sub F_logevent(ByVal dt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByVal cardinfo As String = "")

        On Error GoTo err_F_logEvent
        Dim ucfile As Short
        Dim fileName As String = ""
        Dim l As Short
        Dim s As Short
        Dim e1 As Short
        Dim logtype As Short = 999

        If StandAlone_Mode = 0 Then
            ' The type comes from the event table, so a missing value gives 0 and the event is
            ' dropped below. Standalone mode always uses 103.
            logtype = Val("0" & m_data.r_event_desc(e, "Log_Type"))
        Else
            logtype = 103
        End If
        ' l is the position just after the first dot and e1 is the second dot. Mid(src, l, e1 - l)
        ' takes the middle field, so "3.12.5" reads table devices12.
        l = InStr(src, ".") + 1
        e1 = InStr(l, src, ".")
        Select Case Left(e, 2)
            Case "RO", "RI", "UC", "IO", "II", "OO"
                If StandAlone_Mode = 0 Then
                    s = Val("0" & m_data.r_devicel("devices" & Mid(src, l, e1 - l), src, e))
                Else
                    s = logtype
                End If
                ' A per-device value from 1 to 998 overrides the event-table type. A 0 or a value
                ' out of that range keeps the table type.
                Select Case s
                    Case 1 To 998

                        logtype = s
                End Select
        End Select

        Select Case logtype
            Case 0
                Exit Sub
            Case 1 To 99, 111 To 208                    'System Event
                ucfile = FreeFile()
                If ucfile > 0 Then
                    fileName = utag() & ".alm"
                    Write_Info2("OS", "0", dt, LocalPath & "\" & fileName)
                    Write_Info2("OS", "1", src, LocalPath & "\" & fileName)
                    Write_Info2("OS", "2", e, LocalPath & "\" & fileName)
                    Write_Info2("OS", "3", c, LocalPath & "\" & fileName)
                    Write_Info2("OS", "4", Str(logtype), LocalPath & "\" & fileName)
                    Write_Info2("OS", "5", cardinfo, LocalPath & "\" & fileName)
                    ' The file is built fully in LocalPath before the copy places it in Events.
                    FileCopy(LocalPath & "\" & fileName, LocalPath & "\Events\" & fileName)
                    Kill(LocalPath & "\" & fileName)

                End If
            Case 101 To 103                             'Standard Event
                ucfile = FreeFile()
                If ucfile > 0 Then
                    fileName = utag() & ".evt"
                    If StandAlone_Mode > 0 Then
                        ' Only in standalone mode, a dt shorter than eight characters is replaced
                        ' by the current time. With ZULU_Time nonzero that time is moved back by
                        ' the local offset, so an offset of +3600 seconds subtracts one hour. The
                        ' .alm branch never fills dt.
                        If Len(dt) < 8 Then
                            If ZULU_Time = 0 Then
                                dt = Now.ToString("MM/dd/yyyy") & " " & Now.ToString("HH:mm:ss")
                            Else
                                GMT = Get_GMT()
                                dt = DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy") & " " & DateAdd(DateInterval.Second, -GMT, Now).ToString("HH:mm:ss")
                            End If
                        End If
                    End If
                    Write_Info2("OS", "0", dt, LocalPath & "\" & fileName)
                    Write_Info2("OS", "1", src, LocalPath & "\" & fileName)
                    Write_Info2("OS", "2", e, LocalPath & "\" & fileName)
                    Write_Info2("OS", "3", c, LocalPath & "\" & fileName)
                    Write_Info2("OS", "4", Str(logtype), LocalPath & "\" & fileName)
                    Write_Info2("OS", "5", cardinfo, LocalPath & "\" & fileName)
                    FileCopy(LocalPath & "\" & fileName, LocalPath & "\Events\" & fileName)
                    Kill(LocalPath & "\" & fileName)
                End If
            ' Type 999 logs an error line and writes no file.
            Case 999
                err_Log("Data Error occured in F_Logevent case 999 for event " + e)
        End Select

        Exit Sub

err_F_logEvent:

        errName = "err_F_logevent"
        show_err("F_LogEvent:  " + Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the current local offset from UTC in seconds, so UTC+2 gives 7200. Callers subtract
    ''' it from Now to get UTC.
    ''' </summary>
    Function Get_GMT() As Double
        Dim s As TimeSpan
        Dim l As Date
        Dim z1 As TimeZone

        z1 = TimeZone.CurrentTimeZone
        l = z1.ToUniversalTime(DateTime.Now)
        s = z1.GetUtcOffset(DateTime.Now)
        Return s.TotalSeconds

    End Function


End Module
