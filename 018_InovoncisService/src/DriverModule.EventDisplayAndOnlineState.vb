Option Strict Off
Option Explicit On
Imports System.IO

Partial Module DriverModule


    ''' <summary>
    ''' Builds one tab-separated display record and hands it to IS2_Lib.Write_EventAlarm with mode
    ''' 2; II_LogEvent uses mode 0 and II_LogAlarm mode 1 for the same writer. I_logevent calls this
    ''' for log types 101, 103 and 111-208, passing its quoted date-time cccc as SQLd and the
    ''' card-holder name p2 as n.
    ''' </summary>
    Public Sub II_DisplayEvent(ByVal ED As String, ByVal RegRet As Short, ByVal t As String, ByVal e As String, ByVal src As String, ByVal n As String, ByVal SQLd As String, ByVal ad As String, ByVal c As String)
        Dim SQLd1, n1, region_d, ad1 As String
        ED = RTrim(LTrim(ED))
        ' The region is looked up only when the caller passed 0 and src contains a dot; otherwise
        ' a zero RegRet leaves the region column empty.
        If RegRet = 0 And InStr(src, ".") > 0 Then RegRet = Region_Return(src)
        ' The inner Left caps the address description at 50 characters, so the outer 200 never
        ' shortens it further.
        ad1 = Left(Left(ad, 50), 200)
        n1 = Left(Left(n, 50), 200)
        If RegRet > 0 Then
            region_d = RegDesc(RegRet)
        Else
            region_d = ""
        End If
        ' Fields run: date-time, time, region description, source, address description, the fixed
        ' event marker, name, data, a single space, then the event id. Right("00000" & e, 5) pads
        ' short ids and keeps the last five characters of long ones, e.g. "PO3" gives "00PO3".
        SQLd1 = SQLd & Chr(9) & t & Chr(9) & region_d & Chr(9) & src & Chr(9) & ad1 & Chr(9) & ";~~^EVENT^~~;" & Chr(9) & n1 & Chr(9) & c & Chr(9) & " " & Chr(9) & Right("00000" & e, 5)
        ' Nothing is written while Data_Error is set.
        If Not Data_Error Then
            IS2_Lib.Write_EventAlarm(SQLd1, 2)
        End If
    End Sub



    'Handles the parsing of different data items and logging of an alarm event
    Public Sub II_LogAlarm(ByVal j As Short, ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)

        ' Builds one INSERT into the alarms table with status 'Active' and the priority taken from
        ' lt, then writes it with mode 1. It refreshes alarms and calls Site_Router with the
        ' unescaped event id.
        Dim SQLD As String
        Dim SQLT1 As String
        Dim Device_Type As String = " "


        ' I_logevent passes the position of the second dot in src as j, so the device type is read
        ' only for addresses with at least two dots; otherwise it stays a single space.
        If j > 0 Then Device_Type = r_device("devices", src, "Device_Type")
        ' Log types 111-208 become priorities 1-98, e.g. 115 gives 5; types 1-99 are kept as they
        ' are.
        If lt > 110 Then lt = lt - 110
        ' I_logevent passes Driver_ID and the controller segment as cnr, so the region comes from
        ' the controller when none was given.
        If RegRet = 0 Then RegRet = Region_Return(cnr)


        SQLT1 = SQLt

        SQLD = ""

        ad = Clean_Str(ad)
        n = Clean_Str(n)

        ' evt keeps the event id before quote doubling, for Site_Router.
        Dim evt As String = e
        ' Each text value is embedded in a single-quoted SQL literal, so every single quote is
        ' doubled; ad and n go through Clean_Str instead.
        t = Replace(t, "'", "''")
        src = Replace(src, "'", "''")
        dev = Replace(dev, "'", "''")
        e = Replace(e, "'", "''")
        ed = Replace(ed, "'", "''")
        c = Replace(c, "'", "''")
        Device_Type = Replace(Device_Type, "'", "''")

        'Write alarm events to the database
        If c <> "" Then
            ' InStr gives a position, so any space in c selects this branch: data2 gets a single
            ' space and c is dropped. A c without spaces goes into data2, and PID goes into the
            ' data column.
            If InStr(c, " ") Then
                SQLD = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority) "
                ' Both SQL_Server branches build the same VALUES text, so a change must be made in
                ' both.
                Select Case SQL_Server
                    Case 2
                        SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '" & ",'" & Device_Type & "','Active'," & lt & ") "
                    Case Else
                        SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '" & ",'" & Device_Type & "','Active'," & lt & ") "
                End Select
            Else
                SQLD = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,data) "
                If c = "" Then c = " "
                Select Case SQL_Server
                    Case 2
                        SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "','" & Device_Type & "','Active'," & lt & "," & PID & ") "
                    Case Else
                        SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "','" & Device_Type & "','Active'," & lt & "," & PID & ") "
                End Select
            End If
        Else
            ' With an empty c, the data2 column is left out of the insert.
            SQLD = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, device_type,status,priority) "
            Select Case SQL_Server
                Case 2
                    SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Device_Type & "','Active'," & lt & ") "
                Case Else
                    SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Device_Type & "','Active'," & lt & ") "
            End Select
        End If


        If InStr(SQLD, "VALUES") Then
            IS2_Lib.Write_EventAlarm(SQLD, 1)
        End If

        Alarm_Refresh_ALM()
        Site_Router(evt, SQLD)
    End Sub

    ''' <summary>
    ''' Only exactly 1 gives True; 0, 2 or -1 all give False.
    ''' </summary>
    Public Function BitBool(ByVal n As Short) As Boolean

        If n = 1 Then
            BitBool = True
        Else
            BitBool = False
        End If

    End Function

    ''' <summary>
    ''' Turns a negative value into its unsigned reading: offset 0 adds 2^16, so -1 gives "65535",
    ''' and offset 1 adds 2^32, so -1 gives "4294967295". A negative value with any other offset
    ''' returns an empty string. Non-negative values come back unchanged as text.
    ''' </summary>
    Public Function IntegerToUnsigned(ByVal Value As Integer, ByVal offset As Short) As String
        Const Conv16 As Integer = 65536
        Const Conv32 As Double = 4294967296.0#
        IntegerToUnsigned = ""

        If Value < 0 Then
            Select Case offset
                Case 0
                    IntegerToUnsigned = Value + Conv16
                Case 1
                    IntegerToUnsigned = Value + Conv32
            End Select
        Else
            IntegerToUnsigned = Value
        End If
    End Function

    'General event logging
    Public Sub II_LogEvent(ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        ' Builds one INSERT into the events table from the same inputs as II_LogAlarm and writes
        ' it with mode 0. Any error is shown, and execution resumes at the next statement.
        Dim SQLD As String
        Dim SQLT1 As String
        On Error GoTo L3

        If RegRet = 0 Then RegRet = Region_Return(cnr)

        SQLT1 = SQLt
        SQLD = ""

        ad = Clean_Str(ad)
        ' The name is cut to 50 characters here, while II_LogAlarm stores the full cleaned name.
        n = Left(Clean_Str(n), 50)

        t = Replace(t, "'", "''")
        src = Replace(src, "'", "''")
        dev = Replace(dev, "'", "''")
        e = Replace(e, "'", "''")
        ed = Replace(ed, "'", "''")
        c = Replace(c, "'", "''")

        'Write events to the database
        If c <> "" Then
            ' A space in c writes a single space as data2. A c without spaces goes into data2,
            ' with 0 in data and PID in group_id.
            If InStr(c, " ") Then
                SQLD = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type) "
                Select Case SQL_Server
                    Case 2
                        SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                    Case Else
                        SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                End Select
            Else
                SQLD = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, data, group_id) "
                If c = "" Then c = " "
                Select Case SQL_Server
                    Case 2
                        SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "'," & lt & ",0," & PID & ") "
                    Case Else
                        SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "'," & lt & ",0," & PID & ") "
                End Select
            End If
        Else
            SQLD = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, log_type) "
            Select Case SQL_Server
                Case 2
                    SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
                Case Else
                    SQLD = SQLD & "VALUES (" & RegRet & "," & SQLT1 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
            End Select
        End If

        If InStr(SQLD, "VALUES") Then
            ' Mode 0 marks an event record, against mode 1 for alarms and 2 for display.
            IS2_Lib.Write_EventAlarm(SQLD, 0)
        End If
        Exit Sub

L3:
        show_err("II_LogEvent:  " & Err.Description)

        Resume Next
    End Sub




    Public Sub Site_Router(ByVal evt As String, ByVal msg As String)
        On Error Resume Next
        Dim email As String
        Dim phone As String
        email = ""
        phone = ""

    End Sub

    ''' <summary>
    ''' Marks controller ca offline in every place its state is kept: the Status_Drivers entry, a
    ''' PO003 event through F_logevent, the controllers table, the in-memory Status and the
    ''' controller status file.
    ''' </summary>
    Public Sub Go_Offline(ByVal ca As Short)
        Dim imsg As String

        Add_List("Status Offline:  SCP=" & ca)

        ' The status entry is "0;" then the controller number, serial, IP and model; Go_Online
        ' writes the same shape starting with "1;".
        imsg = "0;" & ca & ";" & Controller(ca).Serial_Num & ";" & Controller(ca).IP & ";" & Controller(ca).Model
        ' t is never assigned, so element 0 of Temp1 and Temp2 is marked "???".
        Dim t As Short
        Write_Info("Status_Drivers", ca & "", imsg, "\Status\Driver")

        F_logevent("0", Driver_ID & "." & ca, "PO003", "")
        Controller(ca).Temp1(t) = "???"
        Controller(ca).Temp2(t) = "???"


        DB_Hardware.Execute(IS2_Lib.tsql("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & ca & "'"))
        Controller(ca).Status = 0
        ' For ca 7 the file is Controller007. Kill raises an error when the file does not exist,
        ' and this method has no error handler, so that error reaches the caller.
        Kill(LocalPath & "\Status\Controller" & Right("000" & ca, 3))
        ' Raises the write counter to at least 1 and keeps any larger value.
        If Write_Status(ca) < 1 Then Write_Status(ca) = 1

    End Sub


    'Formats event entries
    Public Sub F_logevent(ByVal dt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByVal cardinfo As String = "")
        ' Chooses a log type for event e, then writes the event's six keys to a temporary file
        ' named by NextUtag. The file is copied into the Events folder and the original deleted,
        ' so the copy appears there only after every key is written.
        Dim Log_Type As Short
        Dim temp_Type As Short
        Dim FF1, FF2 As Short
        Dim fn As Short
        Dim LT As String
        On Error GoTo LOCAL_ERR
        Log_Type = 999
        If StandAlone_Mode = 0 Then
            ' Val("0" & ...) reads a missing description as 0, which later drops the event.
            ' StandAlone_Mode always uses 103.
            Log_Type = Val("0" & r_event_desc(e, "Log_Type"))
        Else
            Log_Type = 103
        End If

        ' State is updated before the log type is checked, so it changes even for events that are
        ' not recorded.
        Call IS2_Lib.Update_State(e, src)

        'Parse out the source
        FF1 = InStr(src, ".") + 1
        FF2 = InStr(FF1, src, ".")

        Select Case Left(e, 2)
            Case "RO", "RI", "UC", "SE", "IO", "II", "OO"
                'Replace the log type with what ever the database hold.  Must do here for door APB alarms and zone alarms

                If StandAlone_Mode = 0 Then
                    temp_Type = Val("0" & r_devicel("devices" & Mid(src, FF1, FF2 - FF1), src, e))
                Else
                    temp_Type = Log_Type
                End If
                ' Only a device value from 1 to 998 overrides the type; 0 or 999 keep the
                ' event-description type.
                Select Case temp_Type
                    Case 1 To 998
                        Log_Type = temp_Type
                End Select


        End Select
        'Exit if the Logtype = 0 or blank.  Do not record the event.
        Select Case Log_Type
            Case 0
                Exit Sub


            ' Alarm types write a .alm file and event types 101-103 a .evt file. Types 100,
            ' 104-110 and 209-998 match no case and write nothing.
            Case 1 To 99, 111 To 208 'Alarm Page file

                fn = FreeFile()
                If fn <= 0 Then Exit Sub
                LT = NextUtag() & ".alm"
                Write_Info2("OS", "0", dt, LocalPath & "\" & LT)
                Write_Info2("OS", "1", src, LocalPath & "\" & LT)
                Write_Info2("OS", "2", e, LocalPath & "\" & LT)
                Write_Info2("OS", "3", c, LocalPath & "\" & LT)
                Write_Info2("OS", "4", Str(Log_Type), LocalPath & "\" & LT)
                Write_Info2("OS", "5", cardinfo, LocalPath & "\" & LT)
                FileCopy(LocalPath & "\" & LT, LocalPath & "\Events\" & LT)
                Kill(LocalPath & "\" & LT)


            Case 101 To 103 'Log Page file

                'Write the event to a temporary file
                fn = FreeFile()
                If fn <= 0 Then Exit Sub
                LT = NextUtag() & ".evt"

                ' Only in StandAlone_Mode is a short dt, such as the "0" sent by Go_Online and
                ' Go_Offline, replaced by the current time as MM/dd/yyyy HH:mm:ss. The alarm
                ' branch keeps dt as given.
                If StandAlone_Mode > 0 Then
                    'Get the date and set the event time properly.
                    If Len(dt) < 8 Then
                        'Check Zulu time zone as the controller won't provide it to us
                        If ZULU_Time = 0 Then
                            dt = Now.ToString("MM/dd/yyyy") & " " & Now.ToString("HH:mm:ss")
                        Else
                            ' Subtracting the UTC offset gives UTC: at UTC-5 the offset is -18000,
                            ' so 18000 seconds are added.
                            GmtOffset = Get_GMT()
                            dt = DateAdd(DateInterval.Second, -GmtOffset, Now()).ToString("MM/dd/yyyy") & " " & DateAdd(DateInterval.Second, -GmtOffset, Now()).ToString("HH:mm:ss")
                        End If
                    End If
                End If

                Write_Info2("OS", "0", dt, LocalPath & "\" & LT)
                Write_Info2("OS", "1", src, LocalPath & "\" & LT)
                Write_Info2("OS", "2", e, LocalPath & "\" & LT)
                Write_Info2("OS", "3", c, LocalPath & "\" & LT)
                Write_Info2("OS", "4", Str(Log_Type), LocalPath & "\" & LT)
                Write_Info2("OS", "5", cardinfo, LocalPath & "\" & LT)
                FileCopy(LocalPath & "\" & LT, LocalPath & "\Events\" & LT)
                Kill(LocalPath & "\" & LT)

            Case 999
                err_Log("Data Error occured in F_Logevent case 999 for event " & e)
        End Select

        Exit Sub

LOCAL_ERR:
        errName = "err_F_logevent"

        show_err("F_LogEvent:  " & Err.Description)

        Resume Next

    End Sub

    ''' <summary>
    ''' Returns the local offset from UTC in seconds at this moment, positive east of UTC; UTC+2
    ''' gives 7200.
    ''' </summary>
    Public Function Get_GMT() As Double
        Dim LocalTZ As TimeZone = TimeZone.CurrentTimeZone
        Dim UTC As Date = LocalTZ.ToUniversalTime(Date.Now)
        Return LocalTZ.GetUtcOffset(Date.Now).TotalSeconds
    End Function

    ''' <summary>
    ''' PO001 is logged and the counters reset only on the change from another status to 1. The
    ''' status entry, the controllers table update and Request_IO run on every call. On Error Resume
    ''' Next lets a failing step skip to the next one.
    ''' </summary>
    Public Sub Go_Online(ca As UInt32)
        Dim imsg As String
        On Error Resume Next

        Dim c As UInt32


        imsg = ""
        c = ca
        If Controller(c).Status <> 1 Then

            Controller(c).Status = 1 ' Set status to online

            F_logevent("0", Driver_ID & "." & c, "PO001", "")

            Controller(c).LockCount = 2
            Controller(c).AuxInCount = 2
            Controller(c).AuxOutCount = 2
            Controller(c).Inputs = "00"
            Controller(c).Outputs = "00"
            Controller(c).Sensors = "00"
            Controller(c).Doors = "00"
            Controller(c).DoorVerify = "00"
            Controller(c).DoorTime = "00"
        End If

        ' The status entry has the same shape as in Go_Offline, with "1" in place of "0".
        imsg = "1" & ";" & c & ";" & Controller(c).Serial_Num & ";" & Controller(c).IP & ";" & Controller(c).Model
        Write_Info("Status_Drivers", c & "", imsg, "\Status\Driver")


        DB_Hardware.Execute(IS2_Lib.tsql("update [controllers] set cstatus=1 where address = '" & Driver_ID & "." & c & "'"))


        Request_IO(c)

        Add_List("Status Online:  Inovonics=" & c)

    End Sub

    'Creates an event_descriptions record if needed.
    Public Sub Add_Event_Type(ByVal evt As String, ByVal desc As String, ByVal lt As Short)
        ' Looks up event_id in event_descriptions and inserts a row with Triggerred 0 only when
        ' none exists.
        Dim ds As ADODB.Recordset
        On Error GoTo LOCAL_ERR
        ds = New ADODB.Recordset
        ds.ActiveConnection = DB_Access
        ds.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        ds.LockType = ADODB.LockTypeEnum.adLockOptimistic
        ds.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ds.Open(IS2_Lib.tsql("select * from event_descriptions where event_id = '" & Replace(evt, "'", "''") & "'"))
        ' An existing row is left unchanged, so desc and lt are ignored for it.
        If ds.EOF = True Then
            DB_Access.Execute(IS2_Lib.tsql("INSERT INTO Event_Descriptions (Event_ID, Description, Log_Type, Triggerred) VALUES ('" & Replace(evt, "'", "''") & "','" & Replace(desc, "'", "''") & "', " & lt & ", 0)"))
        End If
        ds.Close()
        Exit Sub
LOCAL_ERR:
        errName = "ERR_Add_Event_Type"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub

End Module
