Option Strict Off
Option Explicit On

Imports KeySystemsInterface
Imports ADODB

Partial Module CommandProcessor

    ''' <summary>
    ''' Add_or_Update opens the rows of table tb whose column pKey equals pKeyVal. When no row
    ''' matches, it appends one and puts pKeyVal into its "address" column. It then sets mField to
    ''' mValue and last_updated to dt and saves the change. If several rows match, only the first is
    ''' edited.
    ''' </summary>
    Public Sub Add_or_Update(ByVal tb As String, ByVal pKey As String, ByVal pKeyVal As String, ByVal mField As String, ByVal mValue As String, ByVal dt As String)
        On Error GoTo err_Add_or_Update
        Dim mrs As New ADODB.Recordset

        ' Cursor type 1 (keyset), lock type 3 (optimistic) and cursor location 3 (client) give an
        ' updatable recordset, which the AddNew and Update calls below depend on.
        mrs.ActiveConnection = DB_Access
        mrs.CursorType = 1
        mrs.LockType = 3
        mrs.CursorLocation = 3
        ' Single quotes in the key value are doubled so the value stays inside its quoted literal.
        ' The table and column names are inserted as given, and the finished text is passed
        ' through IS2_Lib.TSQL before opening.
        mrs.Open(IS2_Lib.TSQL("select * from " & tb & " where " & pKey & " = '" & Replace(pKeyVal, "'", "''") & "'"))
        ' EOF straight after Open means nothing matched, so a new row is started; otherwise the
        ' current (first) row is changed in place.
        If (mrs.EOF) Then
            mrs.AddNew()
            mrs.Fields("address").Value = pKeyVal
        End If
        mrs.Fields(mField).Value = mValue
        mrs.Fields("last_updated").Value = dt
        mrs.Update()
        mrs.Close()
        Exit Sub

' Resume Next continues at the statement after the one that failed. A failed Open therefore still
' runs the following field assignments, and each further failure is reported again through
' show_err.
err_Add_or_Update:
        show_err(Err.Number)
        Resume Next

    End Sub

    ''' <summary>
    ''' II_DisplayEvent builds one tab-separated display line and hands it to
    ''' IS2_Lib.Write_EventAlarm with mode 2. The fields run in this order: SQL date, time, region
    ''' description, source, address name, the ";~~^EVENT^~~;" marker, data, c, a run of empty
    ''' columns, and the event code.
    ''' </summary>
    Public Sub II_DisplayEvent(ByVal ED As String, ByVal RegRet As Short, ByVal t As String _
        , ByVal e As String, ByVal src As String, ByVal n As String, ByVal SQLd As String, ByVal ad As String _
        , ByVal c As String)
        Dim EDC        As String
        Dim desc       As String
        Dim NA         As String
        Dim DATA       As String

        ' Any failing step is skipped silently, so a bad lookup leaves its variable empty instead
        ' of stopping the display.
        On Error Resume Next
        ED = RTrim(LTrim(ED))
        ' A region is only looked up from src when none was passed in and src contains a dot.
        If RegRet = 0 And InStr(src, ".") > 0 Then RegRet = Region_Return(src)

        ' The address is cut first to EVENT_CHECK_INTERVAL characters and then to 200, so it is at
        ' most the smaller of the two lengths; the same applies to DATA below.
        NA = Left(Left(ad, EVENT_CHECK_INTERVAL), 200)
        ' An empty c becomes one space so its column still holds a value.
        If c = "" Then c = " "
        DATA = Left(Left(n, EVENT_CHECK_INTERVAL), 200)
        ' Only a positive region id gets a description from RegDesc; zero or a negative id leaves
        ' the description column empty.
        If RegRet > 0 Then
            desc = RegDesc(RegRet)
        Else
            desc = ""
        End If
        ' Empty fields are joined by consecutive tabs so every field keeps a fixed column
        ' position. The event code is padded on the left to five characters: "7" becomes "00007",
        ' while "PO001" stays "PO001".
        EDC = SQLd & "" & vbTab & "" & t & "" & vbTab & "" & desc & "" _
            & vbTab & "" & src & "" & vbTab & "" & NA & "" _
            & vbTab & vbTab & ";~~^EVENT^~~;" & vbTab & "" & DATA & "" _
            & vbTab & "" & c & "" _
            & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab _
            & vbTab & vbTab & " " & vbTab & Right("00000" & e, 5)
        ' Nothing is written while Data_Error is set.
        If Not Data_Error Then IS2_Lib.Write_EventAlarm(EDC, 2)
    End Sub

    ''' <summary>
    ''' II_LogAlarm builds one INSERT into alarms with status 'Active', alarmcount 1 and priority
    ''' lt, and sends it through Write_EventAlarm with mode 1. The column layout depends on c. If c
    ''' contains a space, data2 is a blank. If c is non-empty with no space, data2 comes from
    ''' EventData2Text and data from EventSequence. If c is empty, data2 is left out.
    ''' </summary>
    Public Sub II_LogAlarm(ByVal j As Short, ByVal t As String, ByVal src As String, ByVal lt As Short _
        , ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short _
        , ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        Dim dev_type As String      'Property type for Door or Reader device for alarm
        Dim sqlstr As String        'Sql event string
        Dim SQLtime As String       'SQL formatted time string
        Dim STR_adr As String       'SQL formated address string
        Dim str_name As String      'SQL formated name string

        On Error Resume Next


        dev_type = " "

        ' The device type is only looked up when j is positive; otherwise it stays a single space.
        If j > 0 Then
            dev_type = r_device("devices", src, "Device_Type")
        End If

        '*** Determine the log type ***
        If lt > 110 Then
            ' Priorities above 110 are brought down by 110, so 111 becomes 1 and 208 becomes 98.
            ' Values of 110 or less pass through unchanged.
            lt = lt - 110
        End If
        '*** Get the Region name ***

        If RegRet = 0 Then RegRet = Region_Return(cnr)

        '*** Determine the test to be use for time ***
        SQLtime = SQLt
        sqlstr = "" 'used as temp storage
        ' ad and n go through Clean_Str, and the other text fields have their quotes doubled so
        ' each fits inside its quoted literal. RegRet, SQLtime, t1 and lt are inserted unquoted,
        ' so callers must supply them in a form the SQL accepts as they stand.
        STR_adr = Clean_Str(ad)
        str_name = Clean_Str(n)
        t = Replace(t, "'", "''")
        src = Replace(src, "'", "''")
        dev = Replace(dev, "'", "''")
        e = Replace(e, "'", "''")
        ed = Replace(ed, "'", "''")
        dev_type = Replace(dev_type, "'", "''")
        If c <> "" Then
            If InStr(c, " ") <> 0 Then
                'c is used to display the event descriptions held in
                'the event_desriptions table.

                sqlstr = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,alarmcount) "
                ' Both SQL_Server branches build identical VALUES text, so the server setting does
                ' not change the statement.
                Select Case SQL_Server
                    Case 2
                        sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "',' ','" & dev_type & "','Active'," & lt & ",1) "
                    Case Else 'SQL Server
                        sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "',' ','" & dev_type & "','Active'," & lt & ",1) "
                End Select
            Else
                'Keyset Event
                sqlstr = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,data,alarmcount) "
                If c = "" Then c = " "
                ' A blank EventData2Text is replaced by one space in the shared variable itself,
                ' so later callers also see the space.
                If EventData2Text = "" Then EventData2Text = " "
                Select Case SQL_Server
                    Case 2
                        ' Prefixing "0" before Val turns an empty or non-numeric EventSequence
                        ' into 0: "" gives "0", which is 0, and "15" gives "015", which is 15.
                        sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "','" & Replace(EventData2Text, "'", "''") & "','" & dev_type & "','Active'," & lt & "," & Val("0" & EventSequence) & ",1) "
                    Case Else 'SQL Server
                        sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "','" & Replace(EventData2Text, "'", "''") & "','" & dev_type & "','Active'," & lt & "," & Val("0" & EventSequence) & ",1) "
                End Select

            End If
        Else
            sqlstr = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, device_type,status,priority,alarmcount) "
            Select Case SQL_Server
                Case 2
                    sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "','" & dev_type & "','Active'," & lt & ",1) "
                Case Else 'SQL Server
                    sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "','" & dev_type & "','Active'," & lt & ",1) "
            End Select
        End If
        ' InStr returns a position above zero when "VALUES" is present, which counts as True here.
        ' The statement is only written when one of the branches actually built it.
        If InStr(sqlstr, "VALUES") Then IS2_Lib.Write_EventAlarm(sqlstr, 1)

    End Sub

    ''' <summary>
    ''' Only exactly 1 gives True; 0, 2 and -1 all give False.
    ''' </summary>
    Public Function BitBool(ByVal n As Short) As Boolean
        If n = 1 Then
            BitBool = True
        Else
            BitBool = False
        End If
    End Function
    ''' <summary>
    ''' IntegerToUnsigned reads a negative number as its unsigned counterpart by adding 2^16 (offset
    ''' 0) or 2^32 (offset 1). For example, -1 gives 65535 or 4294967295. A negative value with any
    ''' other offset returns "", and non-negative values are returned unchanged as text.
    ''' </summary>
    Public Function IntegerToUnsigned(ByVal Value As Integer, ByVal offset As Short) As String
        IntegerToUnsigned = ""
        If Value < 0 Then
            'a couple patches for double compromise and anti-passback
            Select Case offset
                Case 0 '16 bit unsigned offset
                    IntegerToUnsigned = Value + 65536
                Case 1 '32 bit unsigned offset
                    ' The literal 4294967296 is a Long, so the sum is computed as a Long and
                    ' cannot overflow Integer before being turned into text.
                    IntegerToUnsigned = Value + 4294967296
            End Select
        Else
            IntegerToUnsigned = Value
        End If
    End Function
    ''' <summary>
    ''' II_LogEvent mirrors II_LogAlarm but inserts into events, stores lt as log_type and writes
    ''' with mode 0. In the branch where c has no space, it also adds group_id from PID. Errors are
    ''' reported with their description, and the routine resumes at the next statement.
    ''' </summary>
    Public Sub II_LogEvent(ByVal t As String, ByVal src As String, ByVal lt As Short _
        , ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short _
        , ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        Dim sqlstr As String        'Sql event string
        Dim SQLtime As String       'SQL formatted time string
        Dim STR_adr As String       'SQL formated address string
        Dim str_name As String      'SQL formated name string

        On Error GoTo err_LogEvent
        '*** Get the Region name ***

        If RegRet = 0 Then RegRet = Region_Return(cnr)

        '*** Determine the test to be use for time ***
        SQLtime = SQLt
        sqlstr = "" 'used as temp storage
        STR_adr = Clean_Str(ad)
        ' Unlike II_LogAlarm, the cleaned name is also cut to EVENT_CHECK_INTERVAL characters
        ' here.
        str_name = Left(Clean_Str(n), EVENT_CHECK_INTERVAL)
        t = Replace(t, "'", "''")
        src = Replace(src, "'", "''")
        dev = Replace(dev, "'", "''")
        e = Replace(e, "'", "''")
        ed = Replace(ed, "'", "''")

        If c <> "" Then
            If InStr(c, " ") <> 0 Then
                'c is used to display the event descriptions held in
                'the event_desriptions table.

                sqlstr = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type) "
                Select Case SQL_Server
                    Case 2
                        sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "',' '," & lt & ") "
                    Case Else 'SQL Server
                        sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "',' '," & lt & ") "
                End Select
            Else
                'Keyset Event
                sqlstr = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, data, group_id) "
                If c = "" Then c = " "
                If EventData2Text = "" Then EventData2Text = " "
                Select Case SQL_Server
                    Case 2
                        ' PID, like the event sequence, is inserted unquoted as a number.
                        sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "','" & Replace(EventData2Text, "'", "''") & "'," & lt & "," & Val("0" & EventSequence) & "," & PID & ") "
                    Case Else 'SQL Server
                        sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "','" & Replace(EventData2Text, "'", "''") & "'," & lt & "," & Val("0" & EventSequence) & "," & PID & ") "
                End Select
            End If
        Else
            sqlstr = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, log_type) "
            Select Case SQL_Server
                Case 2
                    sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "'," & lt & ") "
                Case Else 'SQL Server
                    sqlstr = sqlstr & "VALUES (" & RegRet & "," & SQLtime & "," & t1 & ",'" & t & "','" & src & "','" & STR_adr & "','" & dev & "','" & e & "','" & ed & "','" & str_name & "'," & lt & ") "
            End Select
        End If
        If InStr(sqlstr, "VALUES") Then IS2_Lib.Write_EventAlarm(sqlstr, 0)
        Exit Sub
err_LogEvent:
        show_err("II_LogEvent:  " & Err.Description)
        Resume Next

    End Sub
    Public Sub Site_Router(ByVal evt As String, ByVal msg As String)
        On Error Resume Next

    End Sub
    ''' <summary>
    ''' Go_Offline records controller ca as offline in the driver status file, the in-memory
    ''' controller entry, the controllers table and the device state.
    ''' </summary>
    Public Sub Go_Offline(ByVal ca As Short)
        Dim Info As String
        On Error Resume Next
        Add_List("Status Offline:  SCP=" & ca)
        ' The status line "0;ca;serial;ip;model" is built before Serial_Num is cleared, so it
        ' still holds the serial the controller had while online.
        Info = "0;" & ca & ";" & Controller(ca).Serial_Num & ";" & Controller(ca).IP & ";" & Controller(ca).Model
        Write_Info("Status_Drivers", ca & "", Info, "\Status\Driver")
        Controller(ca).Serial_Num = ""
        Controller(ca).Info = ""
        Controller(ca).Status = 0
        DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & ca & "'"))
        IS2_Lib.Update_State("0", Driver_ID & "." & ca)
        ' Write_Status(ca) is raised to at least 1; a value already 1 or higher is left as it is.
        If Write_Status(ca) < 1 Then
            Write_Status(ca) = 1
        End If
    End Sub
    ''' <summary>
    ''' F_logevent chooses a log code for the event and updates the state of device src. For certain
    ''' I/O events it may replace the code with a per-device value. It then dispatches on ranges of
    ''' that code.
    ''' </summary>
    Public Sub F_logevent(ByVal dt As String, ByRef src As String, ByVal e As String, ByVal c As String _
        , Optional ByVal cardinfo As String = "")
        ' dt is Date-Time string, src is device address reporting,
        ' e is the event code, c comes from kiosk - may be massaged from controller bit and byte define
        Dim f As Short
        Dim p As Short
        Dim p2 As Short
        Dim LT As Short
        Dim log_code As Short
        On Error GoTo err_F_logevent

        ' 999 survives only if the lookup below fails. In that case the handler resumes after the
        ' failed line and leaves the value unchanged, which case 999 then reports; an empty lookup
        ' result gives 0 instead.
        log_code = 999 'intitial default value for F_LogEvent

        '*** Update the state of the affected device using received event ***
        If StandAlone_Mode = 0 Then
            log_code = Val("0" & r_event_desc(e, "Log_Type"))
        Else
            'This is a stand alone server version.
            log_code = 103
        End If

        IS2_Lib.Update_State(e, src)
        ' p points just past the first dot and p2 at the second, so Mid picks out the middle
        ' segment. For "5.12.R1", p is 3 and p2 is 5, so the table is "devices12". With fewer than
        ' two dots p2 is 0 and the per-device lookup is skipped.
        p = InStr(src, ".") + 1
        p2 = InStr(p, src, ".")
        '*** Update the state supplied by the received event ***
        Select Case Left(e, 2)
            Case "RO", "RI", "UC", "IO", "II", "OO"
                If StandAlone_Mode = 0 Then
                    If p2 > p Then
                        LT = Val("0" & r_devicel("devices" & Mid(src, p, p2 - p), src, e))
                        Select Case LT
                            ' Only a per-device value from 1 to 998 overrides the code; 0 or
                            ' anything outside that range keeps the event-level code.
                            Case 1 To 998
                                'The LT value was found in devices... Replace the temp original value.
                                log_code = LT
                        End Select
                    End If
                Else
                    LT = log_code
                End If
            Case Else
        End Select

        ' Code 0 discards the event; 1–99 and 111–208 are alarms; 101–103 are events; 999 logs a
        ' data error. Other values, such as 100, 104–110 or 209–998, fall through without any
        ' action.
        Select Case log_code
            Case 0
                Exit Sub
            Case 1 To 99, 111 To 208
                '*** Alarm ***
                f = FreeFile()
                If f > 0 Then 'If f is not greater than zero then there is no connection to write to.
                    '*** 111 states are outputs that are repeated on next Process_IO cycle
                    I_logevent(dt, src, e, c, log_code, cardinfo)
                End If
            Case 101 To 103
                '*** Events ***
                Select Case StandAlone_Mode
                    Case 0
                        Add_List(".EL in case 101-103. StandAlone_Mode= 0 dt = " & dt)

                    Case Else
                        Add_List(".EL in case 101-103. StandAlone_Mode= Else dt=" & dt)
                        ' In stand-alone mode, a date-time shorter than 8 characters (such as the
                        ' "0" passed by Go_Online) is replaced by the current time. That time is
                        ' local, or UTC when ZULU_Time is 1. For UTC it subtracts the offset: at
                        ' -18000 seconds (UTC-5), five hours are added.
                        If Len(dt) < 8 And ZULU_Time = 0 Then
                            dt = Now.ToString("MM/dd/yyyy") & " " & Now.ToString("HH:mm:ss")
                        ElseIf Len(dt) < 8 And ZULU_Time = 1 Then
                            ' The offset is stored in the shared GmtOffset, not just used locally.
                            GmtOffset = Get_GMT()
                            dt = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MM/dd/yyyy") _
                             & " " & DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HH:mm:ss")
                        End If
                        Add_List(".EL in case 101-103. StandAlone_Mode= Else dt After=" & dt)
                End Select

                'Write event to log file
                'Bell Processing was done in I_logevent with respect to devices table.

                I_logevent(dt, src, e, c, log_code, cardinfo)
            Case 999
                ' A code still at 999 means the Log_Type lookup failed, so the event is logged as
                ' a data error instead of being written.
                err_Log("Data Error occured in F_Logevent case 999 for event " & e)

        End Select

        Exit Sub

err_F_logevent:
        errName = "err_F_logevent"
        show_err("F_LogEvent:  " & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Get_GMT returns the current local offset from UTC in seconds, including daylight saving in
    ''' force at this moment; UTC+2 gives 7200.
    ''' </summary>
    Public Function Get_GMT() As Double
        Dim mTimeZone As TimeZone = TimeZone.CurrentTimeZone
        Dim mUniTime As Date = mTimeZone.ToUniversalTime(Date.Now)
        Dim GMT As Double = mTimeZone.GetUtcOffset(Date.Now).TotalSeconds
        Return GMT
    End Function

    ''' <summary>
    ''' Go_Online does most of its work only when the controller's status is not already 1. On that
    ''' change it logs PO001, resets the I/O state, rebuilds Assets, reloads the eight card slots
    ''' and sets the controller clock. Every call, on the other hand, refreshes the name, writes a
    ''' "1;..." status line, sets cstatus to 1 and requests I/O.
    ''' </summary>
    Public Sub Go_Online(ByVal ca As UInteger)
        'ca is the chain address
        Dim Info As String
        Dim j As UInteger
        Dim i As Integer
        Dim k As Integer

        On Error Resume Next
        Info = ""
        j = ca
        '*** Mark not offline if event was not sent. ***
        If Controller(j).Status <> 1 Then
            ' Status is set to 1 before the rest of the block runs, so a repeated call skips the
            ' reset and the PO001 event.
            Controller(j).Status = 1
            ' The "0" date is shorter than 8 characters, so in stand-alone mode F_logevent
            ' substitutes the current time.
            F_logevent("0", Driver_ID & "." & j, "PO001", "")
            Controller(j).DoorState = 0
            Controller(j).Inputs = "00"
            Controller(j).Outputs = "00"
            Controller(j).Doors = "00"


            Controller(j).Assets = ""
            ' Assets gets one "0" per asset: an Asset_Count of 3 gives "000", and 0 leaves it
            ' empty.
            For k = 1 To Controller(j).Asset_Count
                Controller(j).Assets = "0" & Controller(j).Assets
            Next k
            For i = 1 To 8
                Controller(j).Alarm_Reported(i) = False
                ' The status file name pads j to three digits, so controller 7 reads from
                ' "\Status\Controller007".
                Controller(j).CardID(i) = IS2_Lib.read_info(LocalPath & "\Status\Controller" & Right("000" & j, 3), "Status_Controllers", "CardID" & i, False)
                Controller(j).Name(i) = IS2_Lib.read_info(LocalPath & "\Status\Controller" & Right("000" & j, 3), "Status_Controllers", "Name" & i, False)
                Controller(j).CheckDate(i) = IS2_Lib.read_info(LocalPath & "\Status\Controller" & Right("000" & j, 3), "Status_Controllers", "cDate" & i, False)
            Next i

            'SET DATE/TIME
            KeySystemsInterface.KeySystemManager.Instance.SetSystemDateTime(j)
        End If
        Refresh_Controller_Name(j)

        Info = "1;" & (j) & ";" & Controller(j).Serial_Num & ";" & Controller(j).IP & ";" & Controller(j).Model
        Write_Info("Status_Drivers", j & "", Info, "\Status\Driver")
        DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=1 where address = '" & Driver_ID & "." & (j) & "'"))

        'Request the inputs if only square proximity readers are present
        Request_IO(j)


        Add_List("Status Online:  Key=" & CStr(j))

    End Sub
    ''' <summary>
    ''' Add_Event_Type inserts an event description only when no row with that event_id exists yet.
    ''' An existing row is left untouched, and new rows start with Triggerred set to 0.
    ''' </summary>
    Public Sub Add_Event_Type(ByVal evt As String, ByVal desc As String, ByVal lt As Short)
        '*** lt is the Log Type for the event.
        On Error GoTo err_Add_Event_Type
        Dim RS As New ADODB.Recordset

        RS.ActiveConnection = DB_Access
        ' A forward-only cursor is enough here, because the recordset is only used to test whether
        ' a row exists.
        RS.CursorType = 0
        RS.LockType = 3
        RS.CursorLocation = 3
        RS.Open(IS2_Lib.TSQL("select * from event_descriptions where event_id = '" & Replace(evt, "'", "''") & "'"))
        If RS.EOF Then
            DB_Access.Execute(IS2_Lib.TSQL("INSERT INTO Event_Descriptions (Event_ID, Description, Log_Type, Triggerred) " _
                & "VALUES ('" & Replace(evt, "'", "''") & "','" & Replace(desc, "'", "''") & "', " & lt & ", 0)"))

        End If
        RS.Close()
        Exit Sub

err_Add_Event_Type:
        errName = "ERR_Add_Event_Type"
        show_err(errName & ":  " & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Check_ACLKeys returns True when access list al in region r names a device matching
    ''' "cnr.%.A%", either directly or through any of its acrg groups. For cnr "3", an address such
    ''' as "3.1.A2" matches. Errors are not caught here, so they reach the caller.
    ''' </summary>
    Public Function Check_ACLKeys(ByVal al As Integer, ByVal r As Integer, ByVal cnr As String) As Boolean
        Dim rs As New ADODB.Recordset
        Dim rsg As ADODB.Recordset
        Dim g As Integer
        Check_ACLKeys = False
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(IS2_Lib.TSQL("select acl_id,device_address,region_id from ACL where ACL_ID = " & al & " and device_address like '" & Replace(cnr, "'", "''") & ".%.A%' and region_id = " & r))
        gbl_errnum = 0
        If rs.EOF = False Then
            Check_ACLKeys = True
            rs.Close()
        Else
            rs.Close()
            ' The second query only runs when no direct match was found; it scans every entry of
            ' the list for group ids.
            rs.Open(IS2_Lib.TSQL("select acrg_id,device_address,region_id from ACL where ACL_ID = " & al & " and region_id = " & r))
            Do Until rs.EOF
                ' An empty or non-numeric acrg_id becomes 0, and that row is skipped.
                g = Val("0" & rs.Fields("acrg_id").Value)
                If g > 0 Then
                    rsg = New ADODB.Recordset
                    rsg.ActiveConnection = DB_Hardware
                    rsg.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                    rsg.LockType = ADODB.LockTypeEnum.adLockOptimistic
                    rsg.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    rsg.Open(IS2_Lib.TSQL("select * from acrg where acrg_id = " & g & " and device_address like '" & Replace(cnr, "'", "''") & ".%.A%' and region_id = " & r))
                    If rsg.EOF = False Then
                        Check_ACLKeys = True
                        rsg.Close()
                        ' The search stops at the first group holding a matching device, and the
                        ' outer recordset is then closed below.
                        Exit Do
                    Else
                        rsg.Close()
                    End If
                End If
                rs.MoveNext()
            Loop
            rs.Close()
        End If
    End Function


End Module
