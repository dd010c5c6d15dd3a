Option Strict Off
Option Explicit On

Imports OnityInterface
Imports ADODB
Partial Module m_cnr



    ''' <summary>
    ''' Builds one tab-separated line and hands it to write_EventMan. The fields are, in order: the
    ''' SQL date literal, the time, the region description, the source, the address text, a fixed
    ''' event marker, the name, the data, a single space, and the event id.
    ''' </summary>
    Public Sub II_DisplayEvent(ByVal ED As String, ByVal RegRet As Short, ByVal t As String, ByVal e As String, ByVal src As String, ByVal n As String, ByVal SQLd As String, ByVal ad As String, ByVal c As String)

        Dim evt As String
        Dim description, address_description, Name As String
        ED = RTrim(LTrim(ED))


        ' A zero region is looked up from src only when src holds a dot. Otherwise it stays 0, and
        ' the region text below is empty.
        If RegRet = 0 And InStr(src, ".", CompareMethod.Binary) > 0 Then

            RegRet = OS.IS2_Lib.Region_Return(src)

        End If
        ' The inner Left caps the text at 50 characters, so the outer Left(…, 200) never shortens
        ' it further.
        address_description = Left(Left(ad, 50), 200)
        Name = Left(Left(n, 50), 200)
        If RegRet > 0 Then
            evt = RegDesc(RegRet)
        Else
            evt = ""
        End If

        ' The event id is left-padded with zeros and cut to its last five characters. For example,
        ' "42" becomes "00042".
        description = SQLd & vbTab & t & vbTab & evt & vbTab & src & vbTab & address_description & vbTab & ";~~^EVENT^~~;" & vbTab & Name & vbTab & c & vbTab & " " & vbTab & Right("00000" & e, 5)
        'write event to event manager
        If OS.Data_Error Then Exit Sub
        ' This is reached only when OS.Data_Error is false.
        OS.IS2_Lib.write_EventMan(description)

    End Sub


    ''' <summary>
    ''' Builds an INSERT into alarms from values that I_logevent has already formatted. It writes
    ''' the insert with flag 1, refreshes the alarm view, and passes the event and SQL to
    ''' Site_Router.
    ''' </summary>
    Public Sub II_LogAlarm(ByVal j As Short, ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)

        Dim SQLd As String
        Dim alarm As String
        Dim devtype As String = " "
        Dim address_description As String
        Dim Name As String

        ' j is the position of src's second dot, as passed from I_logevent. With no second dot the
        ' device type stays a single space.
        If j > 0 Then devtype = r_device("devices", src, "Device_Type")
        ' Priorities from 111 to 208 come down to 1 to 98. For example, 115 becomes 5.
        If lt > 110 Then lt = lt - 110

        If RegRet = 0 Then RegRet = OS.IS2_Lib.Region_Return(cnr)

        ' SQLt is already a quoted date literal, Lst_Sch in I_logevent, so it is concatenated
        ' without adding quotes.
        alarm = SQLt
        SQLd = ""

        ' Every text value goes through Clean_Str before it is pasted into the SQL text.
        ad = OS.Clean_Str(ad) 'fix for apostrophe in data
        n = OS.Clean_Str(n)
        src = OS.Clean_Str(src)
        dev = OS.Clean_Str(dev)
        e = OS.Clean_Str(e)
        ed = OS.Clean_Str(ed)
        c = OS.Clean_Str(c)
        t = OS.Clean_Str(t)
        devtype = OS.Clean_Str(devtype)
        ' There are three column sets. An empty c writes no data2. A c containing a space writes
        ' data2 as a blank. Any other c goes to data2, with PID in data.
        If c <> "" Then

            ' InStr returns a position, and under Option Strict Off any nonzero position counts as
            ' True.
            If InStr(c, " ", CompareMethod.Binary) Then
                SQLd = "INSERT INTO alarms " & _
                        "([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority) "

                ' SQL_Server 2 wraps the time in To_Date(…,'HH24:MI:SS'). Every other value
                ' inserts the time as a plain quoted string.
                Select Case SQL_Server
                    Case 2
                        SQLd = SQLd & "VALUES (" & RegRet & "," & alarm & ",To_Date('" & t & "','HH24:MI:SS')," & t1 & _
                                     ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' ','" & devtype & "','Active'," & lt & ") "
                    Case Else
                        SQLd = SQLd & "VALUES (" & RegRet & "," & alarm & ",'" & t & "'," & t1 & _
                                    ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' ','" & devtype & "','Active'," & lt & ") "
                End Select
            Else
                SQLd = "INSERT INTO alarms " & _
                  "([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,data) "
                If c = "" Then c = " "

                Select Case SQL_Server
                    Case 2
                        SQLd = SQLd & "VALUES (" & RegRet & "," & alarm & ",To_Date('" & t & "','HH24:MI:SS')," & t1 & _
                                ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "','" & devtype & "','Active'," & lt & "," & PID & ") "
                    Case Else
                        SQLd = SQLd & "VALUES (" & RegRet & "," & alarm & ",'" & t & "'," & t1 & _
                                    ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "','" & devtype & "','Active'," & lt & "," & PID & ") "
                End Select
            End If
        Else
            SQLd = "INSERT INTO alarms " & _
                        "([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, device_type,status,priority) "
            Select Case SQL_Server
                Case 2
                    SQLd = SQLd & "VALUES (" & RegRet & "," & alarm & ",To_Date('" & t & "','HH24:MI:SS')," & t1 & _
                                  ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & devtype & "','Active'," & lt & ") "
                Case Else
                    SQLd = SQLd & "VALUES (" & RegRet & "," & alarm & ",'" & t & "'," & t1 & _
                               ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & devtype & "','Active'," & lt & ") "
            End Select
        End If

        ' Flag 1 marks an alarm insert. II_LogEvent passes 0 for events.
        If InStr(SQLd, "VALUES", CompareMethod.Binary) Then Write_EventAlarm(SQLd, 1)
        OS.Alarm_Refresh_ALM()
        Site_Router(e, SQLd)

    End Sub

    ''' <summary>
    ''' Only exactly 1 gives True. Any other value, such as 2 or -1, gives False.
    ''' </summary>
    Public Function BitBool(ByVal n As Short) As Boolean

        If n = 1 Then BitBool = True Else BitBool = False

    End Function

    ''' <summary>
    ''' Reinterprets a negative number as unsigned. Offset 0 adds 65536, so -1 becomes "65535".
    ''' Offset 1 adds 4294967296, so -1 becomes "4294967295". A negative value with any other offset
    ''' returns "". Non-negative values come back unchanged as text.
    ''' </summary>
    Public Function IntegerToUnsigned(ByVal Value As Integer, ByVal offset As Short) As String

        IntegerToUnsigned = ""

        If Value < 0 Then
            Select Case offset
                Case 0
                    IntegerToUnsigned = Value + &H10000
                Case 1
                    IntegerToUnsigned = Value + 4294967296.0#

            End Select
        Else
            IntegerToUnsigned = Value
        End If

    End Function
    ''' <summary>
    ''' Builds the same kind of INSERT as II_LogAlarm, but into events. It stores lt as log_type,
    ''' has no device_type or status, and writes with flag 0.
    ''' </summary>
    Public Sub II_LogEvent(ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        ' Any error is shown and execution resumes at the following line, so one failing step does
        ' not stop the insert.
        On Error GoTo err_label
        Dim SQLd, event_lt As String

        If RegRet = 0 Then RegRet = OS.IS2_Lib.Region_Return(cnr)

        event_lt = SQLt
        SQLd = ""

        ad = OS.Clean_Str(ad) 'fix for apostrophe in data
        n = OS.Clean_Str(n)
        src = OS.Clean_Str(src)
        dev = OS.Clean_Str(dev)
        e = OS.Clean_Str(e)
        ed = OS.Clean_Str(ed)
        c = OS.Clean_Str(c)
        t = OS.Clean_Str(t)

        ' This uses the same three column sets as II_LogAlarm. The data branch also writes
        ' group_id 0 alongside PID.
        If c <> "" Then

            If InStr(c, " ", CompareMethod.Binary) Then
                SQLd = "INSERT INTO events " & _
                       "([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type) "

                Select Case SQL_Server
                    Case 2
                        SQLd = SQLd & "VALUES (" & RegRet & "," & event_lt & ",To_Date('" & t & "','HH24:MI:SS')," & t1 & _
                                    ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                    Case Else
                        SQLd = SQLd & "VALUES (" & RegRet & "," & event_lt & ",'" & t & "'," & t1 & _
                                    ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                End Select
            Else
                SQLd = "INSERT INTO events " & _
                        "([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, data, group_id) "
                If c = "" Then c = " "
                Select Case SQL_Server
                    Case 2
                        SQLd = SQLd & "VALUES (" & RegRet & "," & event_lt & ",To_Date('" & t & "','HH24:MI:SS')," & t1 & _
                                    ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "'," & lt & ",0," & PID & ") "
                    Case Else
                        SQLd = SQLd & "VALUES (" & RegRet & "," & event_lt & ",'" & t & "'," & t1 & _
                                    ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & c & "'," & lt & ",0," & PID & ") "
                End Select
            End If
        Else
            SQLd = "INSERT INTO events " & _
                   "([region_id],[date], [time], time_num, time_string, address, address_description, device, event_id, event_description, name, log_type) "
            Select Case SQL_Server
                Case 2
                    SQLd = SQLd & "VALUES (" & RegRet & "," & event_lt & ",To_Date('" & t & "','HH24:MI:SS')," & t1 & _
                                ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
                Case Else
                    SQLd = SQLd & "VALUES (" & RegRet & "," & event_lt & ",'" & t & "'," & t1 & _
                               ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
            End Select
        End If

        If InStr(SQLd, "VALUES", CompareMethod.Binary) Then
            Write_EventAlarm(SQLd, 0)
        End If

        Exit Sub
err_label:
        ' The error text names this routine so it can be told apart in show_err output.
        show_err("II_LogEvent:  " & Err().Description)
        Resume Next

    End Sub


    Public Sub Site_Router(ByVal evt As String, ByVal msg As String)
        On Error Resume Next

        Dim devs As String = ""
        Dim file As String = ""


    End Sub

    ''' <summary>
    ''' Marks controller ca offline. It writes the driver status line, queues a PO003 event, clears
    ''' all 32 lock slots, sets cstatus 0 in the database, deletes the controller's status file, and
    ''' raises Write_Status to at least 1.
    ''' </summary>
    Public Sub Go_Offline(ByVal ca As Short)
        Dim sctr As String
        Dim i As Short

        Add_List("Status Offline:  SCP=" & ca)

        ava_ram(ca) = 0

        ' For ca 4 this writes "0;4;" followed by the serial, IP and model, separated by
        ' semicolons.
        sctr = "0;" & ca & ";" & Controller(ca).serial_num & ";" & Controller(ca).IP & ";" & Controller(ca).Model
        Write_Info("Status_Drivers", "" & ca, sctr, "\Status\Driver")

        ' The event goes through F_logevent, so it is queued as a file rather than logged
        ' directly.
        F_logevent("0", (Driver_ID & "." & ca), "PO003", "", "")

        ' Slots run from 1 to 32. Each one gets STAT_CNTRL(…, 2) = 2 and has its cached lock text
        ' blanked.
        For i = 1 To 32
            STAT_CNTRL(ca, i, 2) = 2
            Lock_Info_Flag(ca, i) = False
            Controller(ca).Lock_Name(i) = ""
            Controller(ca).Lock_Deadbolt(i) = ""
            Controller(ca).Door_Status(i) = ""
            Controller(ca).Lock_Status(i) = ""
            Controller(ca).Lock_Num_Users(i) = ""
            Controller(ca).Lock_Battery_Level(i) = ""
            Controller(ca).Lock_Firmware_Version(i) = ""
            Controller(ca).Lock_Reader_Firmware_Version(i) = ""
            Controller(ca).Lock_Hardware_Version(i) = ""
            Controller(ca).Lock_WLM_Version(i) = ""
        Next i
        Controller(ca).Status = 0
        ' The controller's address is stored as Driver_ID.ca, for example "3.4".
        DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & ca & "'"))
        ' The file name pads ca to three digits. For example, ca 4 removes "Controller004".
        Kill(LocalPath & "\Status\Controller" & Right("000" & ca, 3))
        If Write_Status(ca) < 1 Then Write_Status(ca) = 1

    End Sub

    ''' <summary>
    ''' Chooses a log type for event e, writes six keys to a uniquely named file, then copies it
    ''' into the Events folder. Alarms get an .alm extension and events get .evt.
    ''' </summary>
    Public Sub F_logevent(ByVal dt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByVal cardinfo As String = "")
        On Error GoTo err_handler

        Dim fn As String = ""
        Dim t As Short
        Dim dev_type, Next_Field, Current_Field, logt As Short
        ' The "0" prefix turns a missing Log_Type into 0, which ends the routine without logging.
        ' Stand-alone mode always uses 103.
        logt = 999
        If StandAlone_Mode = 0 Then

            logt = Val("0" & r_event_desc(e, "Log_Type"))
        Else
            logt = 103
        End If
        ' For src "3.12.4", Current_Field is 3 and Next_Field is 5, so the device table read is
        ' "devices12".
        Current_Field = InStr(src, ".", CompareMethod.Binary) + 1
        Next_Field = InStr(Current_Field, CStr(src), ".", CompareMethod.Binary)
        ' For device-class events, a device log type from 1 to 998 replaces the event's type. A
        ' value of 0 or 999 keeps the event's type.
        Select Case Left(e, 2)

            Case "RO", "RI", "UC", "IO", "II", "OO"

                If StandAlone_Mode = 0 Then
                    dev_type = Val("0" & r_devicel("devices" & Mid(src, Current_Field, (Next_Field - Current_Field)), src, e))
                Else
                    dev_type = logt
                End If

                Select Case dev_type

                    Case 1 To 998
                        logt = dev_type
                End Select
        End Select


        ' Types 104 to 110, and anything above 208 other than 999, fall through and write nothing.
        Select Case logt

            Case 0
                Exit Sub
            
            Case 1 To 99, 111 To 208
                'alarm
                t = FreeFile()
                ' t is only tested for being positive. Write_Info2 writes the file by its path.
                If t > 0 Then
                    fn = utag() & ".alm"
                    ' Str adds a leading space to positive numbers, so key 4 holds " 5" for type
                    ' 5.
                    Write_Info2("OS", "0", dt, LocalPath & "\" & fn)
                    Write_Info2("OS", "1", src, LocalPath & "\" & fn)
                    Write_Info2("OS", "2", e, LocalPath & "\" & fn)
                    Write_Info2("OS", "3", c, LocalPath & "\" & fn)
                    Write_Info2("OS", "4", Str(logt), LocalPath & "\" & fn)
                    Write_Info2("OS", "5", cardinfo, LocalPath & "\" & fn)
                    ' The file is completed locally before the single copy, so the Events folder
                    ' never holds a partly written file.
                    FileCopy(LocalPath & "\" & fn, LocalPath & "\Events\" & fn)
                    Kill(LocalPath & "\" & fn)
                End If
                Exit Sub

            Case 101 To 103
                'event
                t = FreeFile()
                If t > 0 Then
                    fn = utag() & ".evt"
                    ' In stand-alone mode, a dt shorter than 8 characters is replaced with the
                    ' current time. That time is local when ZULU_Time is 0 and UTC otherwise.
                    If StandAlone_Mode > 0 Then
                        If Len(dt) < 8 Then
                            If ZULU_Time = 0 Then
                                dt = Now.ToString("MM/dd/yyyy") & " " & Now.ToString("HH:mm:ss")
                            Else
                                GMT = Get_GMT()
                                ' Subtracting the offset gives UTC. At UTC+1, Get_GMT returns
                                ' 3600, so one hour is taken off Now.
                                dt = DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy") & " " & DateAdd(DateInterval.Second, -GMT, Now).ToString("HH:mm:ss")
                            End If
                        End If
                    End If
                    Write_Info2("OS", "0", dt, LocalPath & "\" & fn)
                    Write_Info2("OS", "1", src, LocalPath & "\" & fn)
                    Write_Info2("OS", "2", e, LocalPath & "\" & fn)
                    Write_Info2("OS", "3", c, LocalPath & "\" & fn)
                    Write_Info2("OS", "4", Str(logt), LocalPath & "\" & fn)
                    Write_Info2("OS", "5", cardinfo, LocalPath & "\" & fn)
                    FileCopy(LocalPath & "\" & fn, LocalPath & "\Events\" & fn)
                    Kill(LocalPath & "\" & fn)
                End If
                Exit Sub

            ' logt keeps its starting 999 only if the lookup that sets it fails and the handler
            ' resumes past it.
            Case 999
                err_Log("Data Error occured in F_Logevent case 999 for event " & e)
        End Select
        Exit Sub

err_handler:
        errName = "err_F_logevent"

        show_err("F_LogEvent:  " & Err().Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns the local zone's current offset from UTC in seconds. For example, UTC+2 gives 7200
    ''' and UTC-5 gives -18000.
    ''' </summary>
    Public Function Get_GMT() As Double
        Dim span As TimeSpan
        Dim timeUTC As DateTime
        Dim GMT As Double
        Dim zone As TimeZone = TimeZone.CurrentTimeZone
        timeUTC = zone.ToUniversalTime(DateTime.Now)
        span = zone.GetUtcOffset(DateTime.Now)
        GMT = span.TotalSeconds
        Get_GMT = GMT
    End Function
End Module
