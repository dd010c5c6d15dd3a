' Records a controller or device event. I_logevent normalizes the timestamp, resolves a
' description for the source address, may queue an email, and then passes the prepared fields to
' II_LogEvent, II_LogAlarm and II_DisplayEvent according to the log type. II_LogAlarm turns those
' fields into an INSERT statement for the alarms table. II_DisplayEvent turns them into a
' tab-separated display line, and both hand their text to IS2_Lib.Write_EventAlarm with different
' kinds. Data_Error is module state: it is cleared on entry and checked before logging and
' display, and C1 and C2 are cleared on entry and read by II_LogAlarm.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ADODB
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports ISCommon
Imports System.IO
Partial Module m_cnr

#Region "Common Event Routines"
    ''' <summary>
    ''' Entry point for one event: ddt is the driver timestamp ("0" or empty means now), src the
    ''' dot-separated address, e the five-character event code, c extra alarm data, lt the log type
    ''' that picks the outputs, and cinfo caller-supplied text used as a description or user name
    ''' for some codes.
    ''' </summary>
    Public Sub I_logevent(ByVal ddt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByRef lt As Short = 0, Optional ByVal cinfo As String = "")
        ' Any runtime error jumps to l_err, which reports the failing fields and normally resumes
        ' with the next statement instead of abandoning the event.
        On Error GoTo l_err

        Dim U As String = ""
        Dim V As String = ""
        Dim foo_src As String = ""
        Dim foo_devicedesc As String = ""
        Dim foo_len As Short
        Dim foo_time__date As String = ""
        Dim time_short As String = ""
        Dim Max As Short
        Dim foo_file As Short
        Dim Dash_Loc As Short
        Dim Description As Double
        Dim E_Description As String = ""
        Dim Z As String = ""
        Dim lastt As String = ""
        Dim d_type As String = ""
        Dim z_time As String = ""
        Dim cnr2 As String = ""
        Dim name As String = ""
        Dim titles() As String
        Dim time_Zone As String = ""
        Dim time_string As String = ""
        Dim I As Double
        Dim foo As Short
        Dim Start_Loc As Short
        Dim End_Loc As Short
        Dim D As String = ""
        Dim lev As String = ""
        Dim trec As ADODB.Recordset
        Dim tval As Short
        Dim tid As Short
        Dim SQLd As String = ""
        Dim SQLt As String = ""
        Dim fnbr As Short
        Dim sss As Short
        Dim DB As String = ""
        Dim SQL As String = ""
        Dim isOpen As Boolean

        Data_Error = False

        Dim dt As String = ddt   ' since it cannot be ByRef, create a temp variable
        Dim tmpMsg As String                  ' formatted msg to write to the log file
        Dim tmpEvent As String               ' formatted event description if one is not supplied
        Dim tmpDevice As String = ""         ' description of controller/sub-controller/device
        Dim UserName As String = ""          ' any associated username (who messages)
        Dim cnr As String                    ' Entry to parse into <Time>,<Device Address>
        Dim Email As String
        Dim body As String
        Dim from As String
        Dim subject As String
        Dim regnbr As Short

        ' Traces every call with its raw arguments before any parsing, so failed parses can still
        ' be matched to their input.
        Trace.WriteLine($"I_LogEvent({lt}):  {ddt};{src};{e};{c};{cinfo}")

        ' C1 and C2 are module fields that II_LogAlarm reads for its data columns; clearing them
        ' here keeps values from an earlier event out of this one.
        regnbr = 0
        C1 = ""
        C2 = ""

        Dim tmpDR As String = Driver_ID
        ' For HS001 and HS002 the text between the first and second dots of src is appended to
        ' Driver_ID; for src "A.B.C" tmpDR becomes Driver_ID & ".B".
        If e = "HS001" Or e = "HS002" Then
            Dash_Loc = InStr(src, ".")
            Dim Dash_Loc2 = InStr(Dash_Loc + 1, src, ".")
            Dim tmpDevice1 = Mid$(src, (Dash_Loc + 1), System.Math.Abs((Dash_Loc2) - (Dash_Loc + 1)))
            tmpDR = Driver_ID & "." & tmpDevice1
        End If

        '
        ' define tmpEvent based on event type
        '
        Select Case e
            ' These three codes take their description from cinfo; every other code is looked up
            ' with res_event_desc and cut to 50 characters.
            Case "RO018", "RO017", "RO050"
                tmpEvent = cinfo
            Case Else
                tmpEvent = "" & res_event_desc(e)
                tmpEvent = Left$(tmpEvent, 50)
        End Select
        '
        '  Get Date and Time
        '
        If dt <> "0" And dt <> "" Then
            ' '  dt = "Jun 17, 2011  10:00:00"
            titles = Split(Replace(dt, "  ", " "), " ")
            ' Double spaces are collapsed first, so this reads "Mon DD, YYYY HH:MM:SS". Left 2 drops the comma
            ' after the day, and titles(3) must hold the time. Example: "Jun 17, 2011 10:00:00"
            ' gives z_time "06172011".
            z_time = Left(titles(1), 2) & titles(2)
            time_string = titles(3)
            time_string = Left(time_string, 8)
            ' Builds an HHMM.SS number from the time: "10:00:00" gives "1000.00", which
            ' II_LogAlarm inserts unquoted as time_num.
            time_Zone = Left(time_string, 2) & Mid(time_string, 4, 2) & "." & Right(time_string, 2)
            ' Prefixes the month number so z_time becomes MMDDYYYY. An abbreviation not in this
            ' list leaves z_time without month digits, which shifts every later slice.
            Select Case titles(0)
                Case "Jan" : z_time = "01" & z_time
                Case "Feb" : z_time = "02" & z_time
                Case "Mar" : z_time = "03" & z_time
                Case "Apr" : z_time = "04" & z_time
                Case "May" : z_time = "05" & z_time
                Case "Jun" : z_time = "06" & z_time
                Case "Jul" : z_time = "07" & z_time
                Case "Aug" : z_time = "08" & z_time
                Case "Sep" : z_time = "09" & z_time
                Case "Oct" : z_time = "10" & z_time
                Case "Nov" : z_time = "11" & z_time
                Case "Dec" : z_time = "12" & z_time
            End Select

        Else
            ' With ZULU_Time set, Get_GMT's value is subtracted from local time in seconds, so the
            ' stored times are GMT rather than local.
            If ZULU_Time = 0 Then
                Dim NowDT As Date = Now
                time_string = NowDT.ToString("HH:mm:ss")
                time_Zone = NowDT.ToString("HHmm")
                time_Zone = Replace(time_Zone, ",", ".", 1)
                z_time = NowDT.ToString("MMddyyyy")
                ' Rebuilds dt in the same "Mon DD, YYYY  HH:MM:SS" shape callers pass in, so both
                ' branches leave identical formats behind.
                dt = NowDT.ToString("MMM dd, yyyy") & "  " & time_string
            Else
                GMT = Get_GMT()
                Dim NowDT As Date = DateAdd(DateInterval.Second, -GMT, Now)
                time_string = NowDT.ToString("HH:mm:ss")
                time_Zone = NowDT.ToString("HHmm")
                time_Zone = Replace(time_Zone, ",", ".", 1)
                z_time = NowDT.ToString("MMddyyyy")
                dt = NowDT.ToString("MMM dd, yyyy") & "  " & time_string
            End If
        End If
        '
        '  change time_short to YYMMDDHHMMSS
        '
        lastt = Right(z_time, 4) & Left(z_time, 2) & Mid(z_time, 3, 2)
        ' UK_Date reorders only the display copy z_time: 1 turns "06172011" into "17062011", and 2
        ' uses the year-first "20110617"; lastt stays year-first either way.
        Select Case UK_Date
            Case 0  ' do nothing
            Case 1
                z_time = Mid(z_time, 3, 2) & Left(z_time, 2) & Right(z_time, 4)
            Case 2
                z_time = lastt
        End Select
        '
        ' reformat time extracted from driver for SLQ insert
        '
        If SQL_Server = 0 Then
            ' SQL_Server 0 gets #-delimited literals, for example Z "#2011-06-17#" and lastt
            ' "#2011-06-17 10:00:00#". Other settings get quoted compact strings such as
            ' "'20110617 10:00:00'".
            Z = "#" & Left(lastt, 4) & "-" & Mid(lastt, 5, 2) & "-" & Right(lastt, 2) & "#"
            lastt = "#" & Left(lastt, 4) & "-" & Mid(lastt, 5, 2) & "-" & Right(lastt, 2) & " " & time_string & "#"

        Else
            Z = "'" & lastt & "'"
            lastt = "'" & lastt & " " & time_string & "'"
        End If

        foo_src = ""
        ' foo_len is the position just after the first dot and foo the position of the second dot,
        ' or 0 when there is none. Only an address with at least two dots, such as "1.2.3", gets a
        ' device type. foo is also passed to II_LogAlarm, where a positive value triggers its
        ' device-type lookup.
        foo_len = InStr(src, ".") + 1
        foo = InStr(foo_len, src, ".")
        d_type = ""
        If foo_len < foo Then d_type = r_device("devices", src, "Device")

        'puts Sub-controller or device in tmpDevice
        '
        Select Case Left(e, 2)
            Case "DO"    'Discrete output events
                tmpDevice = Left$(r_device("Sub_Controllers", src, "Description"), 250)
            Case "PO"
                tmpDevice = Left$(r_device("Controllers", src, "Description"), 250)
                ' Power events also fire trigger macros when the service is not standalone. The
                ' event code and address have their quotes doubled before being placed in the
                ' query.
                Select Case e
                    Case "PO001", "PO002", "PO003"
                        If StandAlone_Mode = 0 Then
                            Dim type As Short
                            Dim macro_id As Short
                            Dim rs As New ADODB.Recordset
                            rs.ActiveConnection = DB_Hardware
                            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            SQL = "select macro_id,time_schedule from triggers where event_id = '" & Replace(e, "'", "''") & "' and controller_address = '" & Replace(src, "'", "''") & "'"
                            rs.Open(IS2_Lib.TSQL(SQL))
                            ' gbl_errnum is reset before the loop and checked on each row, so an
                            ' error raised while running a macro stops the remaining triggers.
                            gbl_errnum = 0
                            While NOT rs.EOF
                                If gbl_errnum > 0 Then Exit While
                                type = rs.Fields("time_schedule").Value
                                macro_Id = rs.Fields("macro_id").Value
                                ' A macro runs only when Chk_Time accepts the row's time_schedule
                                ' and both the macro id and the schedule are positive.
                                If Chk_Time(type) = True Then
                                    If macro_id > 0 And type > 0 Then Execute_SysMacro(macro_id, src)
                                End If
                                rs.MoveNext
                            End While
                            rs.Close
                        End If
                End Select

            Case "HS"
                tmpDevice = Left$(r_driver("drivers", src, "Description"), 250)
                ' With no driver description, the upper-cased computer name identifies the source.
                If tmpDevice = "" Then tmpDevice = UCase(ComputerName)

                Select Case e
                    Case "HS003"
                        UserName = cinfo
                    Case Else
                        ' For HS events other than HS003 the name column carries the driver name
                        ' and the application's major.minor.revision version.
                        UserName = Driver_Name & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
                End Select

            Case "II", "OO", "IO"
                tmpDevice = Clean_Str(Left$(r_device("devices", src, "Description"), 250))
            Case "SA"
                tmpDevice = Clean_Str(Left$(r_device("Controllers", src, "Description"), 250))
                UserName = cinfo
            Case "SE"
                tmpDevice = Left$(r_device("devices", src, "Description"), 250)
                If tmpDevice = "" Then tmpDevice = UCase(ComputerName)

            Case "BH"
                ' The region is found here, so the email and logging steps do not look it up
                ' again. cinfo counts as a user name only when it contains "=".
                regnbr = Region_Return(src)
                If InStr(cinfo, "=") Then
                    UserName = cinfo
                End If

                Titles = Split(src, ".")
                Select Case UBound(Titles)
                    Case 1        'Controller
                        tmpDevice = Left$(r_device("Controllers", src, "Description"), 250)
                    Case 3        'Device
                        tmpDevice = Clean_Str(Left$(r_device("devices", src, "Description"), 250))
                End Select

            Case Else

        End Select
        '
        '  Log Event to DB
        '
        If Data_Error Then Exit Sub
        Dim ET1 As String = ""
        Dim ET2 As String = ""
        Dim rcpt As String = ""
        Dim msgdet As String = ""

        ET1 = r_event_desc(e, "Email")
        ' An email is sent only when the event's Email column is neither empty nor "999", contains
        ' a dot and is longer than five characters. It is sent before the log-type switch, so it
        ' goes out even when lt is 0.
        If (ET1 <> "" And ET1 <> "999") Then
            If (InStr(ET1, ".", 0) And Len(ET1) > 5) Then
                dt = Replace(lastt, "'", "", 1, -1)
                dt = Replace(dt, "-", "", 1, -1)
                dt = Replace(dt, "#", "", 1, -1)
                ' Turns lastt back into display form. "#2011-06-17 10:00:00#" loses its #, ' and -
                ' characters to become "20110617 10:00:00". The month digits are parsed into a
                ' date only to format them as "Jun", giving "Jun 17, 2011  10:00:00".
                dt = Format(DateTime.Parse(Mid(dt, 5, 2) & "/" & Mid(dt, 5, 2) & "/2019"), "MMM") & " " & Mid(dt, 7, 2) & ", " & Left(dt, 4) & "  " & Right(dt, 8)
                ET2 = IS2_Lib.ReadSys1("EMail", "From")
                subject = tmpEvent & ": " & tmpDevice
                ' The body is HTML with bold labels, and line breaks are written as the literal
                ' token "~vbcrlf~" rather than real newlines.
                msgdet = "<b>Date:</b> " & dt & "~vbcrlf~"
                If (regnbr = 0) Then
                    regnbr = IS2_Lib.Region_Return(src)
                End If
                If (regnbr > 0) Then
                    msgdet = msgdet & "<b>Controller Group " & regnbr & ":</b> " & RegDesc(regnbr) & "~vbcrlf~"
                End If
                msgdet = msgdet & "<b>Address:</b> " & src & "~vbcrlf~"
                msgdet = msgdet & "<b>Where:</b> " & tmpDevice & "~vbcrlf~"
                msgdet = msgdet & "<b>Event:</b> " & tmpEvent & "~vbcrlf~"
                If (UserName <> "") Then msgdet = msgdet & "<b>Name:</b> " & UserName & "~vbcrlf~"
                ET2 = ""
                ET2 = r_event_desc(e, "Alarm_Message")
                If (ET2 <> "") Then msgdet = msgdet & "<b>Message:</b> " & ET2 & "~vbcrlf~"
                ' The request is written as keys under section "OS" of a file in RemotePath, named
                ' from the computer name and IS2_Lib.lastmod(). is2_shell is then started hidden
                ' with that file name as its argument.
                from = ComputerName & "_email" & IS2_Lib.lastmod() & ".IS2"
                I = WritePrivateProfileStringIS("OS", "Command", "EMail", RemotePath & "\" & from)
                I = WritePrivateProfileStringIS("OS", "To", ET1, RemotePath & "\" & from)
                I = WritePrivateProfileStringIS("OS", "Subject", subject, RemotePath & "\" & from)
                I = WritePrivateProfileStringIS("OS", "Body", msgdet, RemotePath & "\" & from)
                I = Shell(RemotePath & "\is2_shell " & from, AppWinStyle.Hide)
            End If
        End If
        '
        'Now Log event by type
        '
        Select Case lt
            Case 0  'Do not log, don't display/alarm
                Exit Sub
            Case 1 To 99
                II_LogEvent(time_string, src, lt, time_Zone, d_type, e, tmpEvent, regnbr, tmpDR, c, tmpDevice, UserName, Z)
                II_LogAlarm(foo, time_string, src, lt, time_Zone, d_type, e, tmpEvent, regnbr, tmpDR, c, tmpDevice, UserName, Z)
            Case 101 ' display only
                II_LogEvent(time_string, src, lt, time_Zone, d_type, e, tmpEvent, regnbr, tmpDR, c, tmpDevice, UserName, Z)
                II_DisplayEvent(tmpEvent, regnbr, time_string, e, src, UserName, lastt, tmpDevice, c)
            Case 102
                II_LogEvent(time_string, src, lt, time_Zone, d_type, e, tmpEvent, regnbr, tmpDR, c, tmpDevice, UserName, Z)
            Case 103 ' Display as Alert
                II_LogEvent(time_string, src, lt, time_Zone, d_type, e, tmpEvent, regnbr, tmpDR, c, tmpDevice, UserName, Z)
                II_DisplayEvent(tmpEvent, regnbr, time_string, e, src, UserName, lastt, tmpDevice, c)
            Case 111 To 208 ' Log and Alarm
                II_LogEvent(time_string, src, lt, time_Zone, d_type, e, tmpEvent, regnbr, tmpDR, c, tmpDevice, UserName, Z)
                II_LogAlarm(foo, time_string, src, lt, time_Zone, d_type, e, tmpEvent, regnbr, tmpDR, c, tmpDevice, UserName, Z)
                II_DisplayEvent(tmpEvent, regnbr, time_string, e, src, UserName, lastt, tmpDevice, c)
            Case 999
                err_Log("Data Error occured in I_Logevent case 999")
            Case Else
        End Select

        Exit Sub

l_err:
        ' Reports the error together with the original arguments so the failing event can be
        ' traced.
        errName = "err_I_logevent"
        If isOpen Then FileClose(fnbr)
        show_err(errName & ":  " + Err.Description)
        Add_List("Fields:  " & ddt & "," & src & "," & e & "," & c & "," & lt & "," & cinfo)
        ' V is set to empty at entry and not assigned afterwards, so this branch resumes at the
        ' statement after the one that failed.
        Select Case V
            Case ""
                Resume Next
            Case Else
                Select Case Err.Number
                    Case 57097
                        Resume Next
                End Select
                err_Log("Data Error occured in I_Logevent error handler")
        End Select
    End Sub

    ''' <summary>
    ''' Builds one tab-separated line for the display feed: date literal, time, region name,
    ''' address, description, a fixed event marker, name, data, a blank field and the event code
    ''' padded to five characters. The line is sent as kind 2.
    ''' </summary>
    Public Sub II_DisplayEvent(ByVal ED As String, ByVal RegRet As Short, ByVal t As String, ByVal e As String, ByVal src As String, ByVal n As String, ByVal SQLd As String, ByVal ad As String, ByVal c As String)
    '
    '   Create a formatted event input line for Security Governor Display requrements
    '
        Dim SR_In As String
        Dim EDS As String
        Dim Reg_Name As String
        Dim CNR2 As String
        Dim NAM As String
        Dim src_i As Short
        On Error Resume Next

        ' The region is looked up only when none was passed in and src contains a dot.
        ED = Trim$(LTrim$(ED))
        If ((RegRet = 0) And (InStr(src, "."))) Then
            RegRet = Region_Return(src)
        End If
        ' The description and name are capped at 50 characters each so the display fields keep a
        ' bounded width.
        EDS = Left(ad, 50)
        NAM = Left(n, 50)
        ' Next line creates an event in SG format for the Display Event Routine
        If (RegRet > 0) Then
            Reg_Name = RegDesc(RegRet)
        Else
            Reg_Name = ""
        End If

        ' SQLd is the quoted or #-delimited lastt from I_logevent, so the date field keeps its
        ' delimiters. Right$ pads the code so "12" would become "00012".
        SR_In = SQLd & vbTab & t & vbTab & Reg_Name & vbTab & src & vbTab & EDS & vbTab & ";~~^EVENT^~~;" & vbTab & NAM & vbTab & c & vbTab & " " & vbTab & Right$("00000" & e, 5)
        ' Removing CR, LF and null characters keeps each event on a single line of the feed.
        SR_In = Replace(SR_In, vbLf, "")
        SR_In = Replace(SR_In, vbCr, "")
        SR_In = Replace(SR_In, vbNullChar, "")

        ' Nothing is written when Data_Error is set, even though the line has already been built.
        If Not Data_Error Then
            IS2_Lib.Write_EventAlarm(SR_In, 2)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Builds an INSERT for the alarms table from fields I_logevent prepared: t0 is the date
    ''' literal Z and t1 the numeric time_num, both placed unquoted. Every string value has its
    ''' single quotes doubled before concatenation.
    ''' </summary>
    Public Sub II_LogAlarm(ByVal j As Short, ByVal t As String, ByVal src As String, ByVal lt As Short, ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String, ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String, ByVal n As String, ByVal SQLt As String)
        Dim k As String
        Dim such_vbCrlf As String
        Dim t0 As String
        Dim dev_type As String = " "
        Dim result As Short
        On Error Resume Next

        ' A positive j means src had a second dot, so the device type is looked up; otherwise a
        ' single space is stored.
        If (j > 0) Then dev_type = r_device("devices", src, "Device_Type")
        ' Log types 111 to 208 share priorities with 1 to 98; for example 115 becomes priority 5.
        If (lt > 110) Then lt = lt - 110
        If RegRet = 0 Then RegRet = Region_Return(src)

        t0 = SQLt
        k = ""
        ad = Replace(Clean_Str(ad), "'", "''")
        n = Replace(Clean_Str(n), "'", "''")
        src = Replace(src, "'", "''")
        dev = Replace(dev, "'", "''")
        e = Replace(e, "'", "''")
        ed = Replace(ed, "'", "''")
        t = Replace(t, "'", "''")
        dev_type = Replace(dev_type, "'", "''")

        ' The column list depends on c. An empty c omits data2, and a c containing a space stores
        ' a blank data2. Any other c stores C2 in data2 and the number in C1 in data, where
        ' Val("0" & C1) turns empty into 0 and "12" into 12.
        If c <> "" Then
            If InStr(c, " ") Then              'Alarm does have alarm count 
                k = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,alarmcount) "
                Select Case SQL_Server
                    Case 2
                        k = k & "VALUES (" & RegRet & "," & t0 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed + "','" & n & "',' ','" & dev_type & "','Active'," & lt & ",1) "
                    Case Else
                        k = k & "VALUES (" & RegRet & "," & t0 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed + "','" & n & "',' ','" & dev_type & "','Active'," & lt & ",1) "
                End Select
            Else
                k = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status,priority,data,alarmcount) "
                If c = "" Then c = " "
                If C2 = "" Then C2 = " "
                Select Case SQL_Server
                    Case 2
                        k = k & "VALUES (" & RegRet & "," & t0 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed + "','" & n & "','" & Replace(C2, "'", "''") & "','" & dev_type & "','Active'," & lt & "," & Val("0" & C1) & ",1) "
                    Case Else
                        k = k & "VALUES (" & RegRet & "," & t0 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed + "','" & n & "','" & Replace(C2, "'", "''") & "','" & dev_type & "','Active'," & lt & "," & Val("0" & C1) & ",1) "
                End Select
            End If
        Else
            k = "INSERT INTO alarms ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, device_type,status,priority,alarmcount) "
            Select Case SQL_Server
                Case 2
                    k = k & "VALUES (" & RegRet & "," & t0 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed + "','" & n & "','" & dev_type & "','Active'," & lt & ",1) "
                Case Else
                    k = k & "VALUES (" & RegRet & "," & t0 & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed + "','" & n & "','" & dev_type & "','Active'," & lt & ",1) "
            End Select
        End If

        ' The statement is passed on only if a VALUES clause was built; kind 1 marks it as alarm
        ' SQL, while II_DisplayEvent uses kind 2.
        If InStr(k, "VALUES") Then
            IS2_Lib.Write_EventAlarm(k, 1)
        End If
        Exit Sub

    End Sub

    ''' <summary>
    ''' Maps a flag to Boolean: only 1 gives True, so 0, 2 and -1 all give False.
    ''' </summary>
    Public Function BitBool(ByVal n As Short) As Boolean
        If n = 1 Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

End Module
