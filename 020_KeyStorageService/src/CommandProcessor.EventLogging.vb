' Records one access-control or system event. It builds the event's timestamp strings, resolves
' the location name and person or asset name according to the event's two-letter family prefix,
' and performs side actions such as camera triggers, control-point outputs, system macros and an
' email request. It then passes the prepared values to II_LogEvent, II_LogAlarm and
' II_DisplayEvent, chosen by the log type lt. It reads and writes module-level state (Data_Error,
' EventSequence, Controller, Pdat, Padr, GmtOffset) shared with other parts of CommandProcessor.
Option Strict Off
Option Explicit On

Partial Module CommandProcessor

    ''' <summary>
    ''' ddt is either "0"/blank (use the current time) or text shaped "MMM dd, yyyy  HH:mm:ss"; src
    ''' is a dot-separated address; e is a five-character event code whose first two letters pick
    ''' the handling family; c is a card number or name and may be replaced locally; lt selects the
    ''' logging routes at the end.
    ''' </summary>
    Public Sub I_logevent(ByVal ddt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByRef lt As Short = 0, Optional ByVal cinfo As String = "")

        ' Errors jump to the handler at the end, which in most paths resumes at the statement
        ' after the failing one, so a failed lookup usually leaves its variable at its earlier
        ' value instead of aborting the log.
        On Error GoTo err_I_logevent
        Dim rc_id As String
        Dim asn As String = ""
        Dim event1 As String = ""
        Dim fname As String = ""
        Dim arm_on As String = ""
        Dim deviceno As Short
        Dim date1 As String = ""
        Dim ddate As String = ""
        Dim tday As String = ""
        Dim mlogfile, dst_check As Short
        Dim paosTime As String = ""
        Dim paosdev As String = ""
        Dim lastound1 As String = ""
        Dim ctl_command As String = ""
        Dim ctl_address As String = ""
        Dim paoRepeat As String = ""
        Dim llflag As Short
        Dim dst As String = ""
        Dim idx, idx1 As Short
        Dim sDevice As String = ""
        Dim rs_wallet As ADODB.Recordset
        Dim paosSubID, pid As Short
        Dim board_no As String = ""
        Dim output_no As Short
        Dim drv_path As String = ""
        Dim idv As Short
        Dim chok As Boolean
        Dim m As Short
        Dim event_date As String = ""
        Dim card_date As String = ""
        Dim sDate As String = ""
        Dim sqldate As String = ""
        Dim imcA() As String
        Dim rc_wallet As String = ""
        Dim zone As String = ""

        ' Cleared here and tested once the family-specific lookups finish; if anything has set it
        ' to True by then, the sub exits before sending email or logging.
        Data_Error = False
        sDate = ddt
        ' Every call is traced with its raw arguments before any parsing, so bad input can be
        ' matched against the error handler's "Fields:" output.
        Trace.WriteLine("I_LogEvent(" & lt & "):  " & ddt & ";" & src & ";" & e & ";" & c & ";" & cinfo)
        llflag = 0
        EventSequence = ""
        EventData2Text = ""
        dst = Driver_ID
        Dim SQLTimestamp, paoTime01, paoTime02, paoTime03 As String


        ' For non-heartbeat events the device number is the text between the first and second
        ' dots: src "3.12.0.R1" gives idx 2, idx1 5, sDevice "12" and dst Driver_ID & ".12".
        ' HS001/HS002 keep dst as the bare driver ID.
        If e <> "HS001" And e <> "HS002" Then
            idx = InStr(src, ".", CompareMethod.Binary)
            idx1 = InStr(idx + 1, src, ".", CompareMethod.Binary)
            sDevice = Mid(src, idx + 1, Math.Abs(idx1 - (idx + 1)))
            dst = Driver_ID & "." & sDevice
        End If


        ' These three codes carry their own description text in cinfo; every other code looks its
        ' description up by event ID.
        Select Case e
            Case "RO018", "RO017", "RO050"
                event1 = cinfo
            Case Else
                event1 = "" & res_event_desc(e)
        End Select


        ' Without a supplied timestamp the current clock is used, shifted back by the GMT offset
        ' in seconds when ZULU_Time is set. In this branch tday is "HHmm", while the parsed branch
        ' below yields "HHmm.ss".
        If sDate = "0" Or sDate = "" Then
            If ZULU_Time = 0 Then
                ddate = Now.ToString("HH:mm:ss")
                tday = Now.ToString("HHmm")
                tday = Replace(tday, ",", ".", , , CompareMethod.Binary)
                date1 = Now.ToString("MMddyyyy")
                sDate = Now.ToString("MMM dd, yyyy") & "  " & ddate
                SQLTimestamp = Now.ToString("yyyy-MM-dd") & " " & ddate
            Else
                GmtOffset = Get_GMT()
                ddate = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HH:mm:ss")
                tday = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HHmm")
                tday = Replace(tday, ",", ".", , , CompareMethod.Binary)
                date1 = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MMddyyyy")
                sDate = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MMM dd, yyyy") & "  " & ddate
                SQLTimestamp = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("yyyy-MM-dd") & " " & ddate
            End If
        Else
            ' Splitting "MMM dd, yyyy  HH:mm:ss" on single spaces gives "MMM", "dd,", "yyyy", an
            ' empty item from the double space, then the time, so date1 first becomes "dd" &
            ' "yyyy"; ddate takes the last eight characters (the time), and tday becomes
            ' "HHmm.ss".
            imcA = Split(sDate, " ", , CompareMethod.Binary)
            date1 = Left(imcA(1), 2) & imcA(2)
            ddate = Right(sDate, 8)
            tday = Left(ddate, 2) & Mid(ddate, 4, 2) & "." & Right(ddate, 2)
            Dim mark_desc As String = "00"
            ' The month number is obtained by parsing the full text, then padded to two digits
            ' ("3" becomes "03"), giving date1 in MMddyyyy order.
            date1 = Right(mark_desc & DateTime.Parse(sDate).Month, 2) & date1
            SQLTimestamp = Right(date1, 4) & "-" & Left(date1, 2) & "-" & Mid(date1, 3, 2) & " " & ddate
        End If
        ' event_date is always yyyyMMdd. date1 is then reordered for display: UK_Date 1 gives
        ' ddMMyyyy, 2 gives yyyyMMdd, and any other value leaves MMddyyyy.
        event_date = Right(date1, 4) & Left(date1, 2) & Mid(date1, 3, 2)
        Select Case UK_Date
            Case 1
                date1 = Mid(date1, 3, 2) & Left(date1, 2) & Right(date1, 4)
            Case 2
                date1 = event_date
        End Select
        ' SQL_Server 0 produces #...# date literals; otherwise quoted strings. sqldate carries
        ' only the date, event_date the date plus time.
        If SQL_Server = 0 Then
            sqldate = "#" & Left(event_date, 4) & "-" & Mid(event_date, 5, 2) & "-" & Right(event_date, 2) & "#"
            event_date = "#" & Left(event_date, 4) & "-" & Mid(event_date, 5, 2) & "-" & Right(event_date, 2) & " " & ddate & "#"
        Else
            sqldate = "'" & event_date & "'"
            event_date = "'" & event_date & " " & ddate & "'"
        End If


        asn = ""
        ' deviceno is the position just after the first dot and dst_check the position of the
        ' second dot, so the device's "Device" column is read only for addresses with at least two
        ' dots. dst_check is later passed to II_LogAlarm, and the RO061 branch overwrites it
        ' first.
        deviceno = InStr(src, ".", CompareMethod.Binary) + 1
        dst_check = InStr((deviceno), src, ".", CompareMethod.Binary)
        arm_on = ""
        If (deviceno < dst_check) Then
            arm_on = r_device("devices", src, "Device")
        End If

        Select Case Left(e, 2)

            Case "RO", "RI", "UC"
                imcA = Split(src, ".", , CompareMethod.Binary)
                Select Case e
                    Case "RO062", "RO061", "RO063", "RO064"
                        ' Asset events RO061 to RO064 take the device's own description; other
                        ' events use the controller addressed by the first two segments. Both are
                        ' capped at 250 characters.
                        fname = Left(r_device("devices", src, "Description") & "", 250)
                    Case Else
                        fname = Left(r_device("Controllers", imcA(0) & "." & imcA(1), "Description") & "", 250)
                End Select
                Select Case Left(e, 2)
                    Case "RO"
                        Select Case e
                            Case "RO061"
                                ' asn is still blank at this point, so the R1 event text is always
                                ' read. If it holds a CrLf, the part after it replaces c and the
                                ' part before it becomes the asset holder's name.
                                If Trim(asn) = "" Then
                                    asn = r_events(imcA(0) & "." & imcA(1) & ".0.R1")
                                End If
                                dst_check = InStr(asn, vbCrLf, CompareMethod.Binary)
                                If dst_check > 0 Then
                                    c = Mid(asn, dst_check + 2)
                                    asn = Left(asn, dst_check - 1)
                                End If
                                If Trim(asn) = "" Then
                                    asn = "admin"
                                End If
                                ' The asset's current holder ("admin" when none was found) is
                                ' stored against its address with the event's timestamp.
                                Add_or_Update("states_assets", "address", src, "name", asn, SQLTimestamp)
                            Case "RO062", "RO063"
                                ' rc_id is assigned only for RO062 and RO063; the RO063 email body
                                ' reads it later.
                                rc_id = imcA(0) & "." & imcA(1) & ".0.R1"
                                If Trim(asn) = "" Then
                                    ' The device's lpd_flag value is used as a personnel key and
                                    ' turned into a name. When it is blank, cinfo supplies the
                                    ' name, with "admin" as the final fallback.
                                    asn = r_device("devices", src, "lpd_flag")
                                End If
                                If asn <> "" Then
                                    asn = r_personnel(asn, "name")
                                Else
                                    If cinfo <> "" Then
                                        asn = cinfo
                                    End If
                                End If
                                If Trim(asn) = "" Then
                                    asn = "admin"
                                End If
                                Add_or_Update("states_assets", "address", src, "name", asn, SQLTimestamp)
                            Case "RO018", "RO017", "RO064"
                                'Add Asset Name
                                If cinfo <> "" Then
                                    asn = cinfo
                                End If
                            Case Else
                                ' Pdat and Padr are module-level copies of the event's date and
                                ' address for use outside this sub.
                                Pdat = sDate
                                Padr = src

                                card_date = event_date
                                ' The name comes from one of three sources, checked in this order.
                                ' "admin" clears the controller's remembered card. Otherwise a
                                ' non-blank NameCMD entry, indexed by the numeric value of cinfo,
                                ' is used and the card number is dropped. Failing both, R_Card
                                ' resolves the card and the card is remembered on the controller.
                                ' The "0" prefix makes a blank sDevice or cinfo index 0.
                                If c = "admin" Then
                                    asn = c
                                    c = ""
                                    Controller(Val("0" & sDevice)).CardNumber = ""
                                Else
                                    ' If system macro or date/time fault
                                    If Controller(Val("0" & sDevice)).NameCMD(Val("0" & cinfo)) <> "" Then
                                        asn = Controller(Val("0" & sDevice)).NameCMD(Val("0" & cinfo))
                                        c = ""
                                    Else
                                        asn = R_Card(c, "Name", e, card_date)
                                        Controller(Val("0" & sDevice)).CardNumber = c
                                    End If
                                End If
                        End Select

                    Case "UC"
                End Select
                ' The numeric suffix decides camera capture: "RI010" becomes Val("0010") = 10,
                ' inside 3 to 17, so the camera for src fires.
                Select Case Val("0" & Right(e, 3))
                    Case 3 To 17, 26 To 43
                        Trigger_Camera(src)
                End Select
            Case "IO", "II"
                imcA = Split(src, ".", , CompareMethod.Binary)

                fname = Left(r_device("Controllers", imcA(0) & "." & imcA(1), "Description") & "", 250)
                Select Case e
                    Case "IO002", "IO008", "IO009", "IO044"
                        Trigger_Camera(src)
                        ' Control-point actions live in the driver's ControlPoint INI file under a
                        ' section named after src. Repeat_Count and OFF_Time are each sent plus
                        ' one.
                        ctl_command = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Command", False)
                        If ctl_command <> "" Then
                            paoRepeat = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Repeat_Count", False)) + 1
                            paosTime = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "ON_Time", False)
                            paosdev = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "OFF_Time", False)) + 1
                            ' Key "Address" is tried first, even when blank, then "Address1" to
                            ' "Address512" until the first blank numbered key.
                            For m = 0 To 512
                                ctl_address = ""
                                If m = 0 Then
                                    ctl_address = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address", False)
                                Else
                                    ctl_address = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address" & m, False)
                                    If ctl_address = "" Then Exit For
                                End If
                                If ctl_address <> "" Then
                                    ' Parsing "2.7.1.O05" gives driver 2, device "7" and board
                                    ' "1", then the digits after the "O" give output 5, so
                                    ' ctl_address = 1*16+5 = 21. Command 307 is then sent to
                                    ' Drivers\2 with the device, output index, command and timing
                                    ' values.
                                    idx = InStr(ctl_address, ".", CompareMethod.Binary)
                                    idv = Val("0" & Left(ctl_address, idx - 1))
                                    idx1 = InStr(idx + 1, ctl_address, ".", CompareMethod.Binary)
                                    sDevice = Mid(ctl_address, idx + 1, Math.Abs(idx1 - (idx + 1)))
                                    idx = InStr(idx1 + 1, ctl_address, ".", CompareMethod.Binary)
                                    board_no = Mid(ctl_address, idx1 + 1, Math.Abs(idx - (idx1 + 1)))
                                    idx = InStr(ctl_address, "O", CompareMethod.Binary)
                                    output_no = Val("0" & Mid(ctl_address, idx + 1, 3))
                                    ctl_address = Val("0" & board_no) * 16 + output_no
                                    drv_path = RemotePath & "\Drivers\" & idv
                                    IS2_Lib.DynScrn_Req(drv_path, "307 " & sDevice & " " & ctl_address & " " & ctl_command & " " & paosTime & " " & paosdev & " " & paoRepeat, "")
                                End If
                            Next
                        End If
                    Case Else
                End Select
            Case "OO"
                imcA = Split(src, ".", , CompareMethod.Binary)
                fname = Left(r_device("Controllers", imcA(0) & "." & imcA(1), "Description") & "", 250)
            Case "DO"
                fname = Left(r_device("Sub_Controllers", src, "Description") & "", 250)
            Case "PO"
                fname = Left(r_device("Controllers", src, "Description") & "", 250)
                Select Case e
                    Case "PO001", "PO002", "PO003"
                        If StandAlone_Mode = 0 Then

                            ' For power events outside stand-alone mode, each trigger row for this
                            ' event and controller runs its macro when Chk_Time accepts the
                            ' schedule and both IDs are positive. Quotes in e and src are doubled
                            ' before being placed in the SQL.
                            rs_wallet = New ADODB.Recordset
                            rs_wallet.ActiveConnection = DB_Hardware
                            rs_wallet.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                            rs_wallet.LockType = ADODB.LockTypeEnum.adLockOptimistic
                            rs_wallet.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            rs_wallet.Open(IS2_Lib.TSQL("select macro_id,time_schedule from triggers where event_id = '" & Replace(e, "'", "''") & "' and controller_address = '" & Replace(src, "'", "''") & "'"))
                            ' gbl_errnum is reset before the loop and tested on each row, so an
                            ' error recorded there stops the loop instead of letting Resume Next
                            ' keep stepping through rows.
                            gbl_errnum = 0
                            While rs_wallet.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs_wallet.EOF
                                If gbl_errnum > 0 Then Exit While
                                paosSubID = rs_wallet.Fields("time_schedule").Value
                                pid = rs_wallet.Fields("macro_id").Value
                                If Chk_Time(paosSubID) = True Then
                                    If (pid > 0 And paosSubID > 0) Then
                                        Execute_SysMacro(pid, src)
                                    End If
                                End If
                                rs_wallet.MoveNext()
                            End While
                            rs_wallet.Close()
                        End If

                    Case Else
                End Select
            Case "HS"
                ' Heartbeat and host events fall back to the upper-cased computer name. HS003
                ' carries its name in cinfo; every other HS event reports the driver name with its
                ' major.minor.revision version.
                fname = Left(r_driver("drivers", src, "Description") & "", 250)
                If fname = "" Then fname = UCase(ComputerName)
                Select Case e
                    Case "HS003"
                        asn = cinfo
                    Case Else
                        asn = Driver_Name + " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
                End Select

            Case "TS"
                fname = Left(r_device("Controllers", src, "Description") & "", 250)
                ' llflag is still 0 here, so the region is always looked up. It then selects which
                ' region's schedule named by the number in c becomes asn.
                If llflag = 0 Then
                    llflag = Region_Return(src)
                End If
                asn = Left(r_timesched(Val("0" & c), llflag) & "", 250)
                Select Case Val("0" & Right(e, 3))
                    Case 1
                        paosdev = src
                        ' For TS001 the secured-area value is left-padded with zeros to 64
                        ' characters. paosdev copies src with its first dot changed to "-".
                        zone = Right(StrDup(64, "0") & IS2_Lib.GetSecuredAreas(Driver_ID, Val("0" & sDevice)), 64)
                        Mid(paosdev, InStr(paosdev, ".", CompareMethod.Binary), 1) = "-"
                    Case Else
                End Select

            Case "SE"
                fname = Left(r_device("devices", src, "Description") & "", 250)
                If fname = "" Then fname = UCase(ComputerName)

            Case Else
        End Select
        If Data_Error Then Exit Sub

        paoTime01 = ""
        paoTime02 = ""
        paoTime03 = ""
        ' The event's "Email" column holds the recipient. Blank or "999" means no mail; otherwise
        ' it must contain a dot and be longer than five characters.
        paoTime01 = r_event_desc(e, "Email")

        If paoTime01 = "" Or paoTime01 = "999" Then
        ElseIf InStr(paoTime01, ".", CompareMethod.Binary) And Len(paoTime01) > 5 Then
            ' Removing quotes, dashes and # from event_date leaves "yyyyMMdd HH:mm:ss". The month
            ' digits are parsed as both month and day of a fixed year purely to obtain the "MMM"
            ' abbreviation, giving "MMM dd, yyyy  HH:mm:ss".
            sDate = Replace(event_date, "'", "")
            sDate = Replace(sDate, "-", "")
            sDate = Replace(sDate, "#", "")
            sDate = Format(Date.Parse(Mid(sDate, 5, 2) & "/" & Mid(sDate, 5, 2) & "/" & "2019"), "MMM") & " " & Mid(sDate, 7, 2) & ", " & Left(sDate, 4) & "  " & Right(sDate, 8)
            IS2_Lib.ReadSys1("EMail", "From")
            paoTime03 = event1 & ": " & fname
            Select Case e
                Case "RO063"
                    ' Body lines are joined with ~vbcrlf~ tokens rather than real line breaks,
                    ' keeping the whole body on one line since it is written to a single INI key.
                    paoTime02 = "~police_logo~~vbcrlf~"
                    paoTime02 = paoTime02 & "<b>" & event1 & "</b>~vbcrlf~"
                    If llflag = 0 Then
                        llflag = IS2_Lib.Region_Return(src)
                    End If
                    If llflag > 0 Then
                        paoTime02 = paoTime02 & "<b>" & RegDesc(llflag) & "</b>~vbcrlf~"
                    End If
                    paoTime02 = paoTime02 & "<b>" & fname & "</b>~vbcrlf~"
                    paoTime02 = paoTime02 & "<b>" & asn & " | " & r_Events_Asset_Checkout(rc_id) & "</b>~vbcrlf~"
                    rc_wallet = ""
                Case Else
                    paoTime02 = "<b>Date:</b> " & sDate & "~vbcrlf~"
                    If llflag = 0 Then
                        llflag = IS2_Lib.Region_Return(src)
                    End If
                    If llflag > 0 Then
                        paoTime02 = paoTime02 & "<b>Controller Group " & llflag & ":</b> " & RegDesc(llflag) & "~vbcrlf~"
                    End If
                    paoTime02 = paoTime02 & "<b>Address:</b> " & src & "~vbcrlf~"
                    paoTime02 = paoTime02 & "<b>Where:</b> " & fname & "~vbcrlf~"
                    paoTime02 = paoTime02 & "<b>Event:</b> " & event1 & "~vbcrlf~"
                    If asn <> "" Then
                        paoTime02 = paoTime02 & "<b>Name:</b> " & asn & "~vbcrlf~"
                    End If
                    rc_wallet = ""
                    rc_wallet = r_event_desc(e, "Alarm_Message")
                    If rc_wallet <> "" Then
                        paoTime02 = paoTime02 & "<b>Message:</b> " & rc_wallet & "~vbcrlf~"
                    End If
            End Select
            ' A per-computer file name made unique by lastmod() holds the mail request in section
            ' OS. is2_shell is then started hidden with that file name to process it.
            paosTime = ComputerName & "_email" & IS2_Lib.lastmod() & ".IS2"
            WritePrivateProfileStringIS("OS", "Command", "EMail", RemotePath & "\" & paosTime)
            WritePrivateProfileStringIS("OS", "To", paoTime01, RemotePath & "\" & paosTime)
            WritePrivateProfileStringIS("OS", "Subject", paoTime03, RemotePath & "\" & paosTime)
            WritePrivateProfileStringIS("OS", "Body", paoTime02, RemotePath & "\" & paosTime)
            Shell(RemotePath & "\is2_shell " & paosTime, AppWinStyle.Hide)
        End If

        ' lt routes the log: 0 only does the work above; 1-99 log and raise an alarm; 102 only
        ' logs; 101 and 103 log and display; 111-208 log, alarm and display; 999 writes a
        ' data-error entry. Other values, such as 100 or 104-110, do nothing further.
        Select Case lt

            Case 0 'Message text
            Case 1 To 99 ' alarm action
                II_LogEvent(ddate, src, lt, tday, arm_on, e, event1, llflag, dst, c, fname, asn, sqldate)
                II_LogAlarm(dst_check, ddate, src, lt, tday, arm_on, e, event1, llflag, dst, c, fname, asn, sqldate)
            Case 101 'UMAX ALARM
                II_LogEvent(ddate, src, lt, tday, arm_on, e, event1, llflag, dst, c, fname, asn, sqldate)
                II_DisplayEvent(event1, llflag, ddate, e, src, asn, event_date, fname, c)
            Case 102
                II_LogEvent(ddate, src, lt, tday, arm_on, e, event1, llflag, dst, c, fname, asn, sqldate)
            Case 103
                II_LogEvent(ddate, src, lt, tday, arm_on, e, event1, llflag, dst, c, fname, asn, sqldate)
                II_DisplayEvent(event1, llflag, ddate, e, src, asn, event_date, fname, c)
            Case 111 To 208 ' other types
                II_LogEvent(ddate, src, lt, tday, arm_on, e, event1, llflag, dst, c, fname, asn, sqldate)
                II_LogAlarm(dst_check, ddate, src, lt, tday, arm_on, e, event1, llflag, dst, c, fname, asn, sqldate)
                II_DisplayEvent(event1, llflag, ddate, e, src, asn, event_date, fname, c)
            Case 999
                err_Log("Data Error occured in I_Logevent case 999")

            Case Else

        End Select

        Exit Sub
' The handler reports the error and the original arguments. When lastound1 is blank it resumes at
' the next statement. Otherwise only error 57097 resumes, and any other error is logged and the
' sub ends.
err_I_logevent:
        errName = "err_I_logevent"
        If chok Then FileClose(mlogfile)
        show_err(errName & ":  " & Err.Description)
        show_err("Fields:  " & ddt & "," & src & "," & e & "," & c & "," & lt & "," & cinfo)
        If lastound1 <> "" Then
            Select Case Err.Number
                Case 57097
                    Resume Next
                Case Else
                    err_Log("Data Error occured in I_Logevent error handler")
            End Select
        Else
            Resume Next
        End If
    End Sub

End Module
