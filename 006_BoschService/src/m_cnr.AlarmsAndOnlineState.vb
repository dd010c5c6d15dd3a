Imports Bosch_Events
Imports ADODB
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports Common_Support.LibCommon

Partial Module m_cnr

    ''' <summary>
    ''' Builds one INSERT into alarms and hands it to Write_EventAlarm with flag 1. The columns
    ''' depend on c. An empty c leaves out data2 and data. A c containing a space writes a single
    ''' blank into data2. Any other c writes the module values C2 into data2 and Val of C1 into
    ''' data. Both SQL_Server branches produce identical text.
    ''' </summary>
    Public Sub II_LogAlarm(ByVal j As Short, ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)

        On Error GoTo herr
        Dim d As String
        Dim f As String
        Dim devt As String = " "
        ' The device type is looked up only when j is positive; otherwise it stays a single space.
        If j > 0 Then
            devt = r_device("devices", src, "Device_Type")
        End If
        ' Priorities above 110 are lowered by 110, so 115 is stored as 5; values of 110 or less
        ' are kept as they are.
        If lt > 110 Then lt = lt - 110
        ' A region of 0 is treated as unknown and is looked up from the controller address cnr.
        If RegRet = 0 Then RegRet = Region_Return(cnr)
        d = SQLt
        f = ""
        ' ad and n have quotes swapped for backticks, while the other text fields have them
        ' doubled by Sql_Str. d and t1 are placed into VALUES unquoted, so callers pass them
        ' already in SQL literal form.
        ad = Clean_Str(ad)
        n = Clean_Str(n)
        t = Sql_Str(t)
        src = Sql_Str(src)
        dev = Sql_Str(dev)
        e = Sql_Str(e)
        ed = Sql_Str(ed)
        devt = Sql_Str(devt)
        If c <> "" Then
            If InStr(c, " ") Then
                f = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,alarmcount) "
                Select Case SQL_Server
                    Case 2
                        f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' ','" & devt & "','Active'," & CStr(lt) & ",1) "
                    Case Else
                        f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' ','" & devt & "','Active'," & CStr(lt) & ",1) "
                End Select
            Else
                f = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,data,alarmcount) "
                If c = "" Then c = " "
                ' A blank C2 becomes a single space, so data2 never receives an empty string.
                If C2 = "" Then C2 = " "
                Select Case SQL_Server
                    Case 2
                        f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Sql_Str(C2) & "','" & devt & "','Active'," & CStr(lt) & "," & CStr(Val("0" & C1)) & ",1) "
                    Case Else
                        f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Sql_Str(C2) & "','" & devt & "','Active'," & CStr(lt) & "," & CStr(Val("0" & C1)) & ",1) "
                End Select
            End If
        Else
            f = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, device_type,status,priority,alarmcount) "
            Select Case SQL_Server
                Case 2 'SQL
                    f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & devt & "','Active'," & CStr(lt) & ",1) "
                Case Else
                    f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & devt & "','Active'," & CStr(lt) & ",1) "
            End Select
        End If
        If InStr(f, "VALUES") Then
            IS2_Lib.Write_EventAlarm(f, 1)
        End If
        Exit Sub
herr:
        show_err("II_LogAlarm:  " & Err.Description)
        Resume Next
    End Sub


    ''' <summary>
    ''' Doubles each single quote, the SQL escape inside a string literal; O'Neil becomes O''Neil.
    ''' </summary>
    Private Function Sql_Str(ByVal s As String) As String
        Return Replace(s, "'", "''")
    End Function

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
    ''' Reads a negative value as unsigned. Offset 0 adds 65536, so -1 becomes "65535". Offset 1
    ''' adds 4294967296, so -1 becomes "4294967295". Non-negative values are returned as text
    ''' unchanged, and a negative value with any other offset gives "".
    ''' </summary>
    Public Function IntegerToUnsigned(ByVal Value As Integer, ByVal offset As Short) As String
        Dim Un As String = ""
        If Value < 0 Then
            Select Case offset
                Case 0
                    Un = CStr(Value + 65536)
                Case 1
                    Un = CStr(Value + 4294967296.0#)
            End Select
        Else
            Un = CStr(Value)
        End If

        IntegerToUnsigned = Un
    End Function

    ''' <summary>
    ''' Follows the same column layout as II_LogAlarm, but writes to events with log_type instead of
    ''' status and priority, and sends with flag 0. The variant for a c without a space also writes
    ''' PID into group_id. The name is cut to EVENT_CHECK_INTERVAL characters after cleaning.
    ''' </summary>
    Public Sub II_LogEvent(ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        On Error GoTo herr
        If RegRet = 0 Then RegRet = Region_Return(cnr)
        Dim d As String
        Dim f As String
        d = SQLt
        f = ""
        ad = Clean_Str(ad)
        n = Left(Clean_Str(n), EVENT_CHECK_INTERVAL)
        t = Sql_Str(t)
        src = Sql_Str(src)
        dev = Sql_Str(dev)
        e = Sql_Str(e)
        ed = Sql_Str(ed)
        If c <> "" Then
            If InStr(c, " ") Then
                f = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type) "
                Select Case SQL_Server
                    Case 2 'SQL
                        f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & CStr(lt) & ") "
                    Case Else
                        f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & CStr(lt) & ") "
                End Select
            Else
                f = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, data, group_id) "
                If c = "" Then c = " "
                If C2 = "" Then C2 = " "
                Select Case SQL_Server
                    Case 2
                        f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Sql_Str(C2) & "'," & CStr(lt) & "," & CStr(Val("0" & C1)) & "," & CStr(PID) & ") "
                    Case Else
                        f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Sql_Str(C2) & "'," & CStr(lt) & "," & CStr(Val("0" & C1)) & "," & CStr(PID) & ") "
                End Select
            End If
        Else
            f = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, log_type) "
            Select Case SQL_Server
                Case 2
                    f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & CStr(lt) & ") "
                Case Else
                    f = f & "VALUES (" & CStr(RegRet) & "," & d & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & CStr(lt) & ") "
            End Select
        End If
        If InStr(f, "VALUES") Then
            IS2_Lib.Write_EventAlarm(f, 0)
        End If
        Exit Sub
herr:
        show_err("II_LogEvent:  " & Err.Description)
        Resume Next
    End Sub

    Public Sub Site_Router(ByVal evt As String, ByVal msg As String)
        On Error Resume Next  ' Turn off error reporting.
    End Sub

    ''' <summary>
    ''' Writes the "0;ca;serial;IP;model" record before clearing the fields, so the record still
    ''' carries the controller's last serial, IP and model. It then sets cstatus 0 for address
    ''' "Driver_ID.ca" and raises Write_Status to at least 1.
    ''' </summary>
    Public Sub Go_Offline(ByVal ca As Short)
        Dim r As String
        On Error Resume Next  ' Turn off error reporting.
        Add_List("Status Offline:  SCP=" & CStr(ca))
        r = "0" & ";" & CStr(ca) & ";" & Controller(ca).Serial_Num & ";" & Controller(ca).IP & ";" & Controller(ca).Model
        Write_Info("Status_Drivers", CStr(ca), r, "\Status\Driver")
        Controller(ca).Serial_Num = ""
        Controller(ca).Info = ""
        Controller(ca).Firmware_Version = ""
        Controller(ca).Status = 0
        DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & CStr(ca) & "'"))
        ' The controller number is padded to three digits, so 7 gives Controller007; under Resume
        ' Next a missing file is passed over.
        Kill(LocalPath & "\Status\Controller" & Right("000" & CStr(ca), 3))
        If Write_Status(ca) < 1 Then Write_Status(ca) = 1
    End Sub

    ''' <summary>
    ''' Routes event e for source src by its log type. 0 drops the event. 1-99 and 111-208 go
    ''' through I_logevent as an .alm file. 101-103 go through it as an .evt file. 999 remains only
    ''' when the log type lookup itself raised an error, and is written to the error log. Any other
    ''' value logs nothing. Standalone mode always uses 103.
    ''' </summary>
    Public Sub F_logevent(ByVal dt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByVal cardinfo As String = "")
        On Error GoTo herr
        Dim t1 As String
        Dim ss As Short
        Dim ee As Short
        Dim j As Short
        Dim rr As Short
        Dim filecnt As Short
        t1 = ""
        j = 999
        If StandAlone_Mode = 0 Then
            j = Val("0" & r_event_desc(e, "Log_Type"))
        Else
            j = 103
        End If
        Call IS2_Lib.Update_State(e, src)
        ' ss and ee bracket the middle part of a dotted address. For src "5.12.3", ss = 3 and ee =
        ' 5, so Mid gives "12" and the lookup table is "devices12".
        ss = InStr(src, ".") + 1
        ee = InStr(ss, src, ".")
        ' For the RO, RI, UC, IO, II and OO event families, a per-device log type between 1 and
        ' 998 overrides the event's default; any value outside that range keeps the default.
        Select Case Left(e, 2)
            Case "RO", "RI", "UC", "IO", "II", "OO"
                If StandAlone_Mode = 0 Then
                    rr = Val("0" & r_devicel("devices" & Mid(src, ss, ee - ss), src, e))
                Else
                    rr = j
                End If
                Select Case rr
                    Case 1 To 998
                        j = rr
                    Case Else
                End Select
            Case Else
        End Select
        Select Case j
            Case 0
                Exit Sub
            Case 1 To 99, 111 To 208
                filecnt = FreeFile()
                If filecnt > 0 Then
                    t1 = utag() & ".alm"
                    Call I_logevent(dt, src, e, c, j, cardinfo)
                    ' Copy followed by Kill moves LocalPath\t1 into Events in one piece rather
                    ' than writing it there directly.
                    FileCopy(LocalPath & "\" & t1, LocalPath & "\Events\" & t1)
                    Kill(LocalPath & "\" & t1)
                End If
            Case 101 To 103
                t1 = utag() & ".evt"
                ' In standalone mode a dt shorter than 8 characters, such as "0", is replaced by
                ' the current time. When ZULU_Time is set the time is shifted to UTC by
                ' subtracting the offset: with GMT = -18000 (UTC-5) the result is 5 hours later
                ' than local time.
                If StandAlone_Mode > 0 Then
                    If Len(dt) < 8 Then
                        If ZULU_Time = 0 Then
                            dt = Now().ToString("MM/dd/yyyy HH:mm:ss")
                        Else
                            GMT = Get_GMT()
                            dt = DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy HH:mm:ss")
                        End If
                    End If
                End If
                Call I_logevent(dt, src, e, c, j, cardinfo)
                FileCopy(LocalPath & "\" & t1, LocalPath & "\Events\" & t1)
                Kill(LocalPath & "\" & t1)
            Case 999
                err_Log("Data Error occured in F_Logevent case 999 for event " & e)
        End Select
        Exit Sub
herr:
        errName = "err_F_logevent"
        show_err("F_LogEvent:  " & Err.Description)
        Resume Next
    End Sub




    ''' <summary>
    ''' Returns the local UTC offset in seconds at the current moment; UTC+2 gives 7200 and UTC-5
    ''' gives -18000.
    ''' </summary>
    Public Function Get_GMT() As Double
        Dim dklTimeZone As TimeZone
        Dim dklCurrentTime As DateTime
        dklTimeZone = TimeZone.CurrentTimeZone
        dklCurrentTime = dklTimeZone.ToUniversalTime(DateTime.Now)
        Get_GMT = dklTimeZone.GetUtcOffset(DateTime.Now).TotalSeconds

    End Function

    ''' <summary>
    ''' PO001 is logged, and all input, output, door and area status strings are reset to zeros,
    ''' only when the status changes to 1. The name refresh, the "1;..." status record and the
    ''' cstatus 1 update run on every call.
    ''' </summary>
    Public Sub Go_Online(ByVal ca As UInteger)
        Dim r As String
        Dim i As UInteger
        On Error Resume Next  ' Turn off error reporting.
        i = ca
        If Controller(i).Status <> 1 Then
            Controller(i).Status = 1
            Call F_logevent("0", Driver_ID & "." & CStr(i), "PO001", "")
            Controller(i).Input_Status = StrDup(599, "0")
            Controller(i).Output_Status = StrDup(599, "0")
            Controller(i).Door_Status = StrDup(32, "0")
            Controller(i).Areas_Status = StrDup(32, "0")
        End If
        Refresh_Controller_Name(i)
        r = "1" & ";" & CStr(i) & ";" & Controller(i).Serial_Num & ";" & Controller(i).IP & ";" & Controller(i).Model
        Write_Info("Status_Drivers", CStr(i), r, "\Status\Driver")
        DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=1 where address = '" & Driver_ID & "." & CStr(i) & "'"))
        Add_List("Status Online:  AXIS=" & CStr(i))
    End Sub

    ''' <summary>
    ''' An Event_Descriptions row, with Triggerred set to 0, is inserted only when no row with that
    ''' Event_ID exists, so repeated calls add nothing new.
    ''' </summary>
    Public Sub Add_Event_Type(ByVal evt As String, ByVal desc As String, ByVal lt As Short)
        On Error GoTo herr
        Dim rs As New Recordset
        rs.ActiveConnection = DB_Access
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        rs.Open(IS2_Lib.TSQL("select * from event_descriptions where event_id = '" & Replace(evt, "'", "''") & "'"), , -1, -1)
        If rs.EOF Then
            DB_Access.Execute(IS2_Lib.TSQL("INSERT INTO Event_Descriptions (Event_ID, Description, Log_Type, Triggerred) VALUES ('" & Replace(evt, "'", "''") & "','" & Replace(desc, "'", "''") & "', " & CStr(lt) & ", 0)"))
        End If
        rs.Close()
        Exit Sub
herr:
        errName = "ERR_Add_Event_Type"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub

End Module
