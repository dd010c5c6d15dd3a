' Records one system event. It works out the event's point, description and timestamp, and looks
' up the device, controller or driver behind the source address. For some event families it also
' runs side actions: driver commands, camera triggers, control-point commands and trigger macros.
' It may queue an email, then hands the assembled fields to the alarm, event-log or display
' routines chosen by the log type. All of this happens in I_logevent, which reads module state
' such as Driver_ID, RemotePath, SQL_Server, UK_Date and ZULU_Time and sets Pdat, Padr and GMT on
' the way. The order is fixed: parse, date, lookups and actions, the Data_Error check, email, then
' logging.
Imports ADODB

Partial Module m_cnr
#Region "                                                            mod_cnr"
#Region "   Declarations"
    ''' <summary>
    ''' ddt is the event time as text ("0" or empty means now), src is a dotted source address, e is
    ''' a five-character event code whose first two letters pick the branch below, c is passed on to
    ''' card, schedule and logging calls, and lt decides where the event is logged; 0, the default,
    ''' logs nothing.
    ''' </summary>
    Public Sub I_logevent(ByVal ddt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByRef lt As Short = 0, Optional ByVal cinfo As String = "")
        ' Any runtime error jumps to the handler at the end, which usually resumes with the next
        ' statement so one failed lookup does not abandon the event.
        On Error GoTo err_I_logevent
        Dim temp() As String
        Dim AlmxData As Recordset
        Dim LocX As String = ""
        Dim ln, CntrA, devid, tb, ff, Pnt, tm_p, LogDate, Lst_Sch, ca_a As String
        Dim tk As String = ""
        Dim mk As String = ""
        Dim devsrc As String, Drv_ID, sub_addr, Ctlr_Num As Short
        Dim AuLoc, Aud_ID, dvn, Bpt, Bpt2 As Short
        Dim Time_Sch As Short, ca_addr As Short
        Dim Mail_to, Mail_Frm, Mail_sbj, Mail_bdy As String
        Dim stemp As Double
        '
        '   Driver Related
        Dim ctlr_addr, DNam, DCmdS, TMc, Lf1, temp_c, numdev As String
        Dim Driver_Addr As Short
        '   Trigger Related
        Dim CardNum As Short, CRNum As String
        '   Counter
        Dim ia As Short
        '   Error Trapping
        Dim LogMsg As String
        Dim NewEvnt As Boolean, SysErr As Short
        '
        ln = ""
        CntrA = ""
        devid = ""
        tb = ""
        Lf1 = ""
        temp_c = ""
        LogMsg = ""
        DCmdS = ""
        ctlr_addr = ""
        TMc = ""
        CRNum = ""
        ff = ""
        Pnt = ""
        devsrc = ""
        numdev = ""
        DNam = ""
        LogDate = ""
        ca_a = ""
        tm_p = ""
        Lst_Sch = ""
        ' Cleared here so only something set during this call can stop the routine before the
        ' email and logging steps.
        Data_Error = False
        ' tm_p keeps the caller's time text; it is replaced by a freshly formatted time when the
        ' caller passes "0" or empty.
        tm_p = ddt
        '
        Trace.WriteLine("I_LogEvent(" & lt & "):  " & ddt & ";" & src & ";" & e & ";" & c & ";" & cinfo)
        '
        AuLoc = 0
        ' HS001 and HS002 keep the bare Driver_ID; every other code appends the second field of
        ' src, so for src "3.12.7" Bpt is 2, Bpt2 is 5 and Pnt is "12".
        ff = Driver_ID
        ' get the point from the source address
        Select Case e
            Case Is = "HS001"
            Case Is = "HS002"
            Case Else
                Bpt = InStr(src, ".")
                Bpt2 = InStr(Bpt + 1, src, ".")
                ' Math.Abs keeps the length non-negative when src has no second dot (Bpt2 is 0).
                Pnt = Mid(src, Bpt + 1, Math.Abs(Bpt2 - (Bpt + 1)))
                ff = Driver_ID & "." & Pnt
        End Select
        ' Check for description
        Select Case e
            ' These three codes take their description from cinfo instead of the event-description
            ' lookup.
            Case Is = "RO018", "RO017", "RO050"
                ln = cinfo
            Case Else
                ln = "" & res_event_desc(e)
        End Select
        ' reformat date string from gcrp2 to sql format
        Select Case tm_p
            Case Is = "0", ""
                ' When ZULU_Time is set, GMT seconds are subtracted from the local clock before
                ' formatting, so all four strings describe the shifted time.
                If ZULU_Time = 0 Then
                    tk = Now.ToString("HH:mm:ss")
                    mk = Now.ToString("HHmm.ss")
                    mk = Replace(mk, ",", ".")
                    tb = Now.ToString("MMddyyyy")
                    tm_p = Now.ToString("MMM dd, yyyy") & "  " & tk
                Else
                    GMT = Get_GMT()
                    tk = DateAdd(DateInterval.Second, -GMT, Now).ToString("HH:mm:ss")
                    mk = DateAdd(DateInterval.Second, -GMT, Now).ToString("HHmm.ss")
                    mk = Replace(mk, ",", ".")
                    tb = DateAdd(DateInterval.Second, -GMT, Now).ToString("MMddyyyy")
                    tm_p = DateAdd(DateInterval.Second, -GMT, Now).ToString("MMM dd, yyyy") & "  " & tk
                End If
            Case Else
                ' Expects "Mmm dd, yyyy  HH:mm:ss": splitting on spaces gives the day with its
                ' comma and the year, so tb becomes ddyyyy and the month prefix below makes it
                ' MMddyyyy.
                temp = Split(tm_p, " ")
                tb = Left(temp(1), 2) & temp(2)
                tk = Right(tm_p, 8)
                ' For a time of "13:45:07", mk becomes "1345.07".
                mk = Left(tk, 2) & Mid(tk, 4, 2) & "." & Right(tk, 2)
                ' An unrecognised month prefix leaves tb at six characters, which shifts the
                ' slices that follow.
                Select Case Mid(tm_p, 1, 3)
                    Case Is = "Jan" : tb = "01" & tb
                    Case Is = "Feb" : tb = "02" & tb
                    Case Is = "Mar" : tb = "03" & tb
                    Case Is = "Apr" : tb = "04" & tb
                    Case Is = "May" : tb = "05" & tb
                    Case Is = "Jun" : tb = "06" & tb
                    Case Is = "Jul" : tb = "07" & tb
                    Case Is = "Aug" : tb = "08" & tb
                    Case Is = "Sep" : tb = "09" & tb
                    Case Is = "Oct" : tb = "10" & tb
                    Case Is = "Nov" : tb = "11" & tb
                    Case Is = "Dec" : tb = "12" & tb
                End Select
        End Select
        ' Rearranges MMddyyyy into yyyyMMdd for the SQL literals below.
        LogDate = Right(tb, 4) & Left(tb, 2) & Mid(tb, 3, 2)
        ' UK_Date 1 gives ddMMyyyy, 2 gives yyyyMMdd, and any other value leaves MMddyyyy.
        Select Case UK_Date
            Case Is = 1
                tb = Mid(tb, 3, 2) & Left(tb, 2) & Right(tb, 4)
            Case Is = 2
                tb = LogDate
        End Select
        ' Set Dates for SQL Statements
        Select Case SQL_Server
            Case Is = 0         ' Access
                ' Access needs #-delimited literals with dashes; Lst_Sch holds the day only, while
                ' LogDate also carries the time from tk.
                Lst_Sch = "#" & Left(LogDate, 4) & "-" & Mid(LogDate, 5, 2) & "-" & Right(LogDate, 2) & "#"
                LogDate = "#" & Left(LogDate, 4) & "-" & Mid(LogDate, 5, 2) & "-" & Right(LogDate, 2) & " " & tk & "#"
            Case Else           ' SQL-Server
                ' The SQL Server form is quoted yyyyMMdd, followed by the time for LogDate.
                Lst_Sch = "'" & LogDate & "'"
                LogDate = "'" & LogDate & " " & tk & "'"
        End Select
        '   Set up any special condition device data
        LocX = ""
        ' The device lookup runs only when src has a dot after its first dot; with no dot at all,
        ' dvn is 0 and devid stays empty.
        Aud_ID = InStr(src, ".") + 1
        dvn = InStr(Aud_ID, src, ".")
        devid = ""
        If Aud_ID < dvn Then devid = r_device("devices", src, "Device")
        Select Case Left(e, 2)
            Case Is = "RO", "RI", "UC"
                CntrA = Left("" & r_device("devices", src, "Description"), 250)
                Select Case Left(e, 2)
                    Case Is = "RO"
                        Select Case e
                            Case Is = "RO018", "RO017"
                                If cinfo <> "" Then LocX = cinfo
                            Case Else
                                Pdat = tm_p
                                Padr = src
                                ca_a = LogDate
                                ' Pdat and Padr are set just before the card lookup, and the
                                ' SQL-formatted date is passed in ca_a.
                                LocX = R_Card(c, "Name", e, ca_a)
                                devsrc = r_device("devices", src, "Event_Source")
                                If devsrc <> "" Then
                                    sub_addr = InStr(devsrc, ".")
                                    Drv_ID = Left(devsrc, sub_addr - 1)
                                    ' The sub-address is twice get_sub plus the last digit minus
                                    ' one: get_sub 2 and a source ending in "1" give 4. A
                                    ' non-digit last character counts as 0.
                                    sub_addr = (OS.IS2_Lib.get_sub(devsrc) * 2) + Val("0" & Right(devsrc, 1)) - 1
                                    Ctlr_Num = OS.IS2_Lib.Get_Cnr(devsrc)
                                    ' A command goes out only when the event source belongs to
                                    ' another driver; the description and name are each padded or
                                    ' cut to exactly 16 characters.
                                    If Drv_ID <> Driver_ID Then Send_Driver_Cmd(RemotePath & "\Drivers\" & Drv_ID, "326 " & Ctlr_Num & " " & sub_addr & " 2 5 1 5 0 0 " & Chr(34) & Left(ln & Space(16), 16) & Left(LocX & Space(16), 16) & Chr(34), Ctlr_Num, "cmd")
                                End If
                        End Select
                    Case Is = "UC"
                        devsrc = src
                End Select
                ' Only the numeric tail of the code matters here, so RO, RI and UC events with
                ' numbers 3–17 or 26–43 all trigger the camera.
                Select Case Val(Right(e, 3))
                    Case 3 To 17, 26 To 43
                        Trigger_Camera(src)
                End Select
            Case Is = "IO", "II"
                CntrA = Left("" & r_device("devices", src, "Description"), 250)
                Select Case e
                    Case Is = "IO002", "IO008", "IO009", "IO044"
                        Trigger_Camera(src)
                        DCmdS = OS.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Command")
                        If DCmdS <> "" Then
                            ' The "0" prefix makes a missing INI value count as 0, so an empty
                            ' Repeat_Count or OFF_Time yields 1.
                            TMc = Val("0" & OS.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Repeat_Count")) + 1
                            Lf1 = OS.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "ON_Time")
                            temp_c = Val("0" & OS.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "OFF_Time")) + 1
                            ' Reads "Address", then "Address1" up to "Address512", stopping at the
                            ' first missing numbered key; a missing unnumbered key does not end
                            ' the loop.
                            For ia = 0 To 512
                                ctlr_addr = ""
                                If ia = 0 Then
                                    ctlr_addr = OS.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address")
                                Else
                                    ctlr_addr = OS.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address" & ia)
                                    If ctlr_addr = "" Then Exit For
                                End If
                                If ctlr_addr <> "" Then
                                    Bpt = InStr(ctlr_addr, ".")
                                    ' The address fields are split on dots: the first names the
                                    ' driver folder, the second is the point, and the third is the
                                    ' device number.
                                    Driver_Addr = Val("0" & Left(ctlr_addr, Bpt - 1))
                                    Bpt2 = InStr(Bpt + 1, ctlr_addr, ".")
                                    Pnt = Mid(ctlr_addr, Bpt + 1, Math.Abs(Bpt2 - (Bpt + 1)))
                                    Bpt = InStr(Bpt2 + 1, ctlr_addr, ".")
                                    numdev = Mid(ctlr_addr, Bpt2 + 1, Math.Abs(Bpt - (Bpt2 + 1)))
                                    Bpt = InStr(ctlr_addr, "O")
                                    CardNum = Val(Mid(ctlr_addr, Bpt + 1, 3))
                                    ' The controller address is device × 16 plus the three digits
                                    ' after the first "O"; device 3 with "004" gives 52.
                                    ctlr_addr = CStr(Val(numdev) * 16 + CardNum)
                                    DNam = RemotePath & "\Drivers\" & Driver_Addr
                                    PEL.DynScrn_Req(DNam, "307 " & Pnt & " " & ctlr_addr & " " & DCmdS & " " & Lf1 & " " & temp_c & " " & TMc)
                                End If
                            Next ia
                        End If
                End Select
            Case Is = "OO"
                CntrA = Left("" & r_device("devices", src, "Description"), 250)
            Case Is = "DO"
                CntrA = Left("" & r_device("Sub_Controllers", src, "Description"), 250)
            Case Is = "PO"
                CntrA = Left("" & r_device("Controllers", src, "Description"), 250)
                Select Case e
                    Case Is = "PO001", "PO002", "PO003"
                        ' Trigger macros run only when StandAlone_Mode is 0.
                        If StandAlone_Mode = 0 Then
                            AlmxData = New Recordset
                            AlmxData.ActiveConnection = DB_Hardware
                            AlmxData.CursorType = CursorTypeEnum.adOpenForwardOnly
                            AlmxData.LockType = LockTypeEnum.adLockOptimistic
                            AlmxData.CursorLocation = CursorLocationEnum.adUseClient
                            ' Quotes are doubled so an apostrophe in the code or address stays
                            ' inside the SQL literal.
                            AlmxData.Open(TSQL("select macro_id,time_schedule from triggers where event_id = '" & Replace(e, "'", "''") & "' and controller_address = '" & Replace(src, "'", "''") & "'"))
                            ' gbl_errnum is reset before the loop, and the loop stops at the next
                            ' row once it becomes non-zero.
                            gbl_errnum = 0
                            Do Until AlmxData.EOF
                                If gbl_errnum > 0 Then Exit Do
                                Time_Sch = AlmxData.Fields("time_schedule").Value
                                ca_addr = AlmxData.Fields("macro_id").Value
                                ' A macro runs only when its row's time schedule passes Chk_Time.
                                If Chk_Time(Time_Sch) Then
                                    Execute_SysMacro(ca_addr, src)
                                End If
                                AlmxData.MoveNext()
                            Loop
                            AlmxData.Close()
                        End If
                End Select
            Case Is = "HS"
                CntrA = Left("" & r_driver("drivers", src, "Description"), 250)
                ' Falls back to the upper-cased computer name when the driver has no description.
                If CntrA = "" Then CntrA = UCase(OS.ComputerName)
                '
                '   Set strings for driver logging
                '
                Select Case e
                    Case Is = "HS003"
                        LocX = cinfo
                    Case Else
                        ' The name field carries the driver name and the Major.Minor.Revision of
                        ' this application.
                        LocX = Driver_Name & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
                End Select
            Case Is = "TS"
                CntrA = Left("" & r_device("Controllers", src, "Description"), 250)
                ' AuLoc is still 0 at this point, so the region always comes from Region_Return.
                If AuLoc = 0 Then AuLoc = OS.IS2_Lib.Region_Return(src)
                LocX = Left("" & r_timesched(Val(c), AuLoc), 250)
                Select Case Val(Right(e, 3))
                    Case Is = 1 ' time zone unlock - Build Unlock Register Resend Command
                        temp_c = src
                        ' Left-pads the secured-area value with zeros and keeps the rightmost 64
                        ' characters, giving a fixed width of 64.
                        CRNum = Right(StrDup(64, "0") & OS.IS2_Lib.GetSecuredAreas(Driver_ID, Val("0" & Pnt)), 64)
                        ' The Mid statement overwrites the first dot of the copied address with a
                        ' dash in place.
                        Mid(temp_c, InStr(temp_c, "."), 1) = "-"
                End Select
            Case Is = "SE"
                CntrA = Left("" & r_device("devices", src, "Description"), 250)
                If CntrA = "" Then CntrA = UCase(OS.ComputerName)
        End Select
        ' If anything above set the shared Data_Error flag, no email is sent and nothing is
        ' logged.
        If Data_Error = True Then Exit Sub
        '
        '   Check if the event requires an email message
        '
        Mail_to = ""
        Mail_Frm = ""
        Mail_sbj = ""
        Mail_bdy = ""
        Mail_to = r_event_desc(e, "Email")
        ' "" and "999" mean no email. Any other value must contain a dot and be longer than five
        ' characters to be used.
        Select Case Mail_to
            Case Is = ""
            Case Is = "999"
            Case Else
                If InStr(Mail_to, ".") And Len(Mail_to) > 5 Then
                    ' Line breaks are stripped because every body value is written as one
                    ' profile-string line.
                    tm_p = Replace(tm_p, vbCr, "")
                    tm_p = Replace(tm_p, vbLf, "")
                    Mail_Frm = OS.IS2_Lib.readsys2("EMail", "From")
                    Mail_sbj = ln & ":  " & CntrA
                    ' Lines are joined with the literal token ~vbcrlf~ instead of real line
                    ' breaks, which a single profile value cannot hold.
                    Mail_bdy = "Date:  " & tm_p & "~vbcrlf~"
                    Mail_bdy = Mail_bdy & "Address:  " & src & "- " & CntrA & "~vbcrlf~"
                    Mail_bdy = Mail_bdy & "Event:  " & ln & "~vbcrlf~"
                    If LocX <> "" Then Mail_bdy = Mail_bdy & "Name:  " & LocX
                    ' The request file is named from the computer name and lastmod, written under
                    ' RemotePath, and then handed to is2_shell, which runs hidden.
                    Lf1 = ComputerName & "_email" & OS.IS2_Lib.lastmod & ".IS2"
                    stemp = WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & Lf1)
                    stemp = WritePrivateProfileString("OS", "To", Mail_to, RemotePath & "\" & Lf1)
                    stemp = WritePrivateProfileString("OS", "Subject", Mail_sbj, RemotePath & "\" & Lf1)
                    stemp = WritePrivateProfileString("OS", "Body", Mail_bdy, RemotePath & "\" & Lf1)
                    stemp = Shell(RemotePath & "\is2_shell " & Lf1, AppWinStyle.Hide)
                End If
        End Select
        '
        '   Call the appropriate logging routine
        '
        Select Case lt
            Case Is = 0
                ' do not log if quiet message
            Case 1 To 99
                II_LogAlarm(dvn, tk, src, lt, mk, devid, e, ln, AuLoc, ff, c, CntrA, LocX, Lst_Sch)
            Case Is = 101
                II_DisplayEvent(ln, AuLoc, tk, e, src, LocX, LogDate, CntrA, c)
            Case Is = 102
                II_LogEvent(tk, src, lt, mk, devid, e, ln, AuLoc, ff, c, CntrA, LocX, Lst_Sch)
            Case Is = 103
                II_LogEvent(tk, src, lt, mk, devid, e, ln, AuLoc, ff, c, CntrA, LocX, Lst_Sch)
                II_DisplayEvent(ln, AuLoc, tk, e, src, LocX, LogDate, CntrA, c)
            Case 111 To 208
                II_LogAlarm(dvn, tk, src, lt, mk, devid, e, ln, AuLoc, ff, c, CntrA, LocX, Lst_Sch)
                II_DisplayEvent(ln, AuLoc, tk, e, src, LocX, LogDate, CntrA, c)
            Case Is = 999
                ' lt 999 records a data error instead of logging the event.
                err_Log("Data Error occured in I_Logevent case 999")
            Case Else
        End Select
        ' Success!
        Exit Sub
        ' Error!
err_I_logevent:
        errName = "err_I_logevent"
        ' A file is closed only when NewEvnt marks one as open.
        If NewEvnt Then
            FileClose(SysErr)
        End If
        show_err(errName & ":  " & Err.Description)
        ' With a message pending, error 57097 resumes with the next statement, and any other error
        ' is logged before the routine ends. Without one, every error resumes with the next
        ' statement.
        If LogMsg <> "" Then
            Select Case Err.Number
                Case Is = 57097
                    Resume Next
            End Select
            err_Log("Data Error occured in I_Logevent error handler")
            Exit Sub
        End If
        Resume Next
    End Sub
#End Region
#End Region
End Module
