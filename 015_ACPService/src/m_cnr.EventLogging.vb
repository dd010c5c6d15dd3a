' Takes one event and records it. It first works out the controller address, a timestamp in
' several formats and the device description. It then handles the event by its two-letter prefix:
' it looks up names, sets door and output state from triggers, runs macros, fires cameras or
' queues door-schedule commands. If the event has an email address set up, it writes a request
' file and starts a helper to send the mail. Last, it sends the event to the event, alarm and
' display routines chosen by lt. Shared state such as Controller, CNID, Pdat, Padr and Data_Error
' is read or set along the way.
Imports ADODB
Imports System.Math

Partial Module m_cnr


    '************I_LogEvent****************************************************
    '*
    Public Sub I_logevent(ByVal ddt As String, ByRef src As String, ByVal e As String, ByVal c As String, _
                         Optional ByRef lt As Short = 0, Optional ByVal cinfo As String = "")
        ' Most errors resume at the next statement through the handler at the end, so a failed
        ' lookup leaves its field empty rather than stopping the event from being logged.
        On Error GoTo err_I_logevent

        Dim DevDes As String = ""
        Dim ITem As String = ""
        Dim ctrlDes As String = ""
        Dim Dtime As String = ""
        Dim zt As Short
        Dim Fld_Name As String = ""
        Dim brd As String = ""
        Dim Msg As String = ""
        Dim Region As Short
        Dim TNum As String = ""
        Dim SInfo As String = ""
        Dim ShowInfo As String = ""
        Dim BNum As Short
        Dim ReturnInfo As String = ""
        Dim tpar1 As String = ""
        Dim tpar2 As String = ""
        Dim tpar3 As String = ""
        Dim tpar4 As String = ""
        Dim tpar5 As String = ""
        Dim tpar6 As String = ""
        Dim tpar7 As String = ""
        Dim tpar8 As String = ""
        Dim tpar9 As String = ""
        Dim tpar10 As String = ""
        Dim InfCard As String = ""
        Dim Caddress As String = ""
        Dim LRegion As String = ""
        Dim Zulu As String = ""
        Dim PF As Short
        Dim RR As Short
        Dim TSch As Short
        Dim Rs As Recordset
        Dim T As Short, a As Short
        Dim LCntrl As String = ""
        Dim UCntrl As String = ""
        Dim Hld_adr As String = ""
        Dim b As Short
        Dim ACP_Drive As String = ""
        Dim Email_Addr As String = ""
        Dim Subj As String = ""
        Dim mesg1 As String = ""
        Dim mfrom As String = ""
        Dim errName2 As String = ""
        Dim TFLD As String = ""
        Dim TFLD2 As String = ""
        Dim x As String = ""
        Dim SAdr As String = ""
        Dim CardDsp As String = ""
        Dim DTST As String = ""
        Dim DT As String = ""
        Dim D0 As String = ""
        Dim D1 As String = ""
        Dim Arr() As String
        Dim AlarmMsg As String = ""
        Dim rtn As Double
        Dim ff As Short
        Dim fopen As Boolean
        ' Data_Error is cleared here and tested once the prefix handling is done; if it is True by
        ' then, the routine leaves before sending email or logging.
        Data_Error = False
        D1 = ddt
        System.Diagnostics.Trace.WriteLine("I_LogEvent(" & lt & "):  " & ddt & ";" & src & ";" & e & ";" & c & ";" & cinfo)
        zt = 0

        C1 = ""
        C2 = ""
        LCntrl = Driver_ID

        ' HS001 and HS002 keep LCntrl as the bare Driver_ID. Other events take Caddress from the
        ' text between the first and second dots, so src "D.12.1.D3" gives a=2, b=5, Caddress "12"
        ' and LCntrl Driver_ID & ".12".
        Select Case e
            Case "HS001", "HS002"
            Case Else
                a = InStr(src, ".")
                b = InStr(a + 1, src, ".")
                Caddress = Mid(src, a + 1, Abs(b - (a + 1)))
                LCntrl = Driver_ID & "." & Caddress
        End Select
        CNID = c
        ' A card or info value of "0" counts as none, so CNID is blanked; the raw c is still
        ' passed to some log calls below.
        If CNID = "0" Then CNID = ""
        '*******************************
        '*   Fixing up timestamp and date entries for a transmission to
        '*   a monitoring station and
        '*
        Select Case e
            ' For these three events the caller supplies the description in cinfo; every other
            ' event reads it from the event table.
            Case "RO018", "RO017", "RO050"
                DevDes = cinfo
            Case Else
                DevDes = "" & res_event_desc(e)
        End Select
        ' No timestamp was given, so the current time is used. When ZULU_Time is nonzero, GMT
        ' seconds are taken off first. D1 is rebuilt in the same "MMM dd, yyyy  HH:mm:ss" shape
        ' that the Else branch parses.
        If D1 = "0" Or D1 = "" Then
            Dim NowStamp As Date = Now
            If ZULU_Time = 0 Then
                Dtime = NowStamp.ToString("HH:mm:ss")
                ' In this branch TFLD is only hours and minutes (HHmm), with no seconds part.
                TFLD = NowStamp.ToString("HHmm")
                TFLD = Replace(TFLD, ",", ".")
                Fld_Name = NowStamp.ToString("MMddyyyy")
                D1 = NowStamp.ToString("MMM dd, yyyy") & "  " & Dtime
            Else
                GMT = Get_GMT()
                NowStamp = DateAdd(DateInterval.Second, -GMT, NowStamp)
                Dtime = NowStamp.ToString("HH:mm:ss")
                TFLD = NowStamp.ToString("HHmm")
                TFLD = Replace(TFLD, ",", ".")
                Fld_Name = NowStamp.ToString("MMddyyyy")
                D1 = NowStamp.ToString("MMM dd, yyyy") & "  " & Dtime
            End If
        Else
            ' A supplied ddt must be in the "MMM dd, yyyy  HH:mm:ss" shape. Splitting on spaces
            ' gives Arr(1) as "dd," and Arr(2) as the year, so Fld_Name becomes ddyyyy at first.
            Arr = Split(D1)
            Fld_Name = Left(Arr(1), 2) & Arr(2)
            Dtime = Right(D1, 8)
            ' This gives HHmm.ss, so a supplied time carries seconds after a dot, unlike the HHmm
            ' from the current-time branch.
            TFLD = Left(Dtime, 2) & Mid(Dtime, 4, 2) & "." & Right(Dtime, 2)
            ' The two-digit month is put in front, which makes Fld_Name MMddyyyy in both branches.
            Fld_Name = Right("00" & Date.Parse(D1).Month, 2) & Fld_Name
        End If

        ' LRegion reorders MMddyyyy into yyyyMMdd. UK_Date 1 turns Fld_Name into ddMMyyyy, UK_Date
        ' 2 into yyyyMMdd, and any other value keeps MMddyyyy.
        LRegion = Right(Fld_Name, 4) & Left(Fld_Name, 2) & Mid(Fld_Name, 3, 2)
        Select Case UK_Date
            Case 1
                Fld_Name = Mid(Fld_Name, 3, 2) & Left(Fld_Name, 2) & Right(Fld_Name, 4)
            Case 2
                Fld_Name = LRegion
        End Select
        ' With SQL_Server 0, dates become #yyyy-MM-dd# literals; otherwise they become quoted
        ' 'yyyyMMdd' strings. DTST holds the date only, and LRegion then holds the date plus
        ' Dtime.
        If SQL_Server = 0 Then
            DTST = "#" & Left(LRegion, 4) & "-" & Mid(LRegion, 5, 2) & "-" & Right(LRegion, 2) & "#"
            LRegion = "#" & Left(LRegion, 4) & "-" & Mid(LRegion, 5, 2) & "-" & Right(LRegion, 2) & " " & Dtime & "#"
        Else
            DTST = "'" & LRegion & "'"
            LRegion = "'" & LRegion & " " & Dtime & "'"
        End If
        '
        '   Set SInfo to call up panel for Alarms with information as to circumstances
        '   around the device with the problem
        '
        TNum = ""
        ' PF is the position just after the first dot and BNum is the position of the second dot,
        ' or 0 if there is none. The device lookup for SInfo happens only when src has at least
        ' two dots, and BNum is later passed to II_LogAlarm as is.
        PF = InStr(src, ".") + 1
        BNum = InStr(PF, src, ".")
        SInfo = ""
        If PF < BNum Then SInfo = r_device("devices", src, "Device")
        Select Case Left(e, 2)
            Case "TC"
                '
                '  Trigger is a time controller forming a time schedule for output or door control
                '
                brd = Left(r_device("Controllers", src, "Description") & "", 250)
                ' TC001 reads the trigger whose id is c on this controller. Single quotes in src
                ' are doubled so the address can sit inside the SQL literal.
                Select Case e
                    Case "TC001"
                        Rs = New Recordset
                        Rs.ActiveConnection = DB_Hardware
                        Rs.CursorType = CursorTypeEnum.adOpenForwardOnly
                        Rs.LockType = 3
                        Rs.Open("select * from triggers where trigger_id = " & Val(c) & " and controller_address = '" & Replace(src, "'", "''") & "'")
                        gbl_errnum = 0
                        If Not Rs.EOF Then
                            TNum = Rs.Fields!description.Value
                            TSch = Rs.Fields!time_schedule.Value
                            RR = Rs.Fields!macro_id.Value
                            Region = InStr(src, ".")
                            ' Region is the numeric value of the text after the first dot; when
                            ' src has no dot it stays 0.
                            If Region Then Region = Val("0" & Mid(src, (Region + 1)))
                            ' Property 0 means the trigger drives door RR, and any other value
                            ' means output RR. Schedule 255 sets the point on and 0 sets it off;
                            ' other schedule values do nothing.
                            If Rs.Fields("Property").Value = 0 Then
                                ' Door Control
                                Select Case TSch
                                    Case 255
                                        ' The event is logged and the state changed only when it
                                        ' differs, so a repeated trigger makes no duplicate
                                        ' entries. The shared Controller state is written under
                                        ' lockStatusUpdate.
                                        If Controller(Region).Doors(RR) <> 1 Then
                                            F_logevent(ddt, Driver_ID & "." & Region & ".1.D" & RR, "OO004", "", "")
                                            SyncLock lockStatusUpdate
                                                Controller(CShort(Region)).Doors(RR) = 1
                                            End SyncLock
                                        End If
                                    Case 0
                                        If Controller(Region).Doors(RR) <> 0 Then
                                            F_logevent(ddt, Driver_ID & "." & Region & ".1.D" & RR, "OO003", "", "")
                                            SyncLock lockStatusUpdate
                                                Controller(CShort(Region)).Doors(RR) = 0
                                            End SyncLock
                                        End If
                                End Select
                            Else
                                ' Output Control
                                Select Case TSch
                                    Case 255
                                        If Controller(Region).Outputs(RR) <> 1 Then
                                            F_logevent(ddt, Driver_ID & "." & Region & ".0.O" & RR, "OO002", "", "")
                                            SyncLock lockStatusUpdate
                                                Controller(CShort(Region)).Outputs(RR) = 1
                                            End SyncLock
                                        End If
                                    Case 0
                                        If Controller(Region).Outputs(RR) <> 0 Then
                                            F_logevent(ddt, Driver_ID & "." & Region & ".0.O" & RR, "OO001", "", "")
                                            SyncLock lockStatusUpdate
                                                Controller(CShort(Region)).Outputs(RR) = 0
                                            End SyncLock
                                        End If
                                End Select
                            End If
                        End If
                        Rs.Close()
                End Select
                '******************
            Case "RO", "RI", "UC"
                '  REGIONS
                brd = Left(r_device("devices", src, "Description") & "", 250)

                Select Case Left(e, 2)
                    Case "RO", "RI"
                        ' Region output relays
                        Select Case e
                            Case "RO018", "RO017"
                                If cinfo <> "" Then
                                    TNum = cinfo
                                End If
                            ' RO009 and RO010 need at least four address parts. A blank c turns e
                            ' into RO017, which changes the email lookup and the logging below but
                            ' not DevDes, since that was already read from the original code.
                            Case "RO009", "RO010"
                                ' Find out how many Card Readers in the Region. Put the with Card id
                                Arr = Split(src, ".")
                                If UBound(Arr) > 2 Then
                                    Region = Val("0" & Arr(1))
                                    InfCard = r_Card2(c & "", "id")
                                    If Trim(c) = "" Then
                                        e = "RO017"
                                    Else
                                        If InfCard <> "" Then
                                            ' Msg is the card's region mask as Max_Regions binary
                                            ' digits, padded on the left with zeros. PF turns
                                            ' region number b into a 1-based position from the
                                            ' left: Max_Regions 8 and b 3 give PF 6.
                                            Msg = Right(StrDup(Max_Regions, "0") & Dec2Bin(r_Region(CDbl(InfCard))), Max_Regions)
                                            b = Region_Return(Driver_ID & "." & Region)
                                            PF = Max_Regions - (b - 1)
                                        End If
                                    End If
                                End If
                                ' Pdat and Padr are set in shared state before R_Card runs.
                                ' CardDsp starts as the SQL-formatted LRegion timestamp.
                                Pdat = D1
                                Padr = src
                                CardDsp = LRegion
                                TNum = R_Card(CStr(c), "Name", e, CardDsp)
                            Case Else
                                Pdat = D1
                                Padr = src
                                CardDsp = LRegion
                                TNum = R_Card(CStr(c), "Name", e, CardDsp)
                        End Select
                    Case "UC"
                        UCntrl = src
                End Select
                ' The camera fires by the numeric tail of the code, so RO009 gives 9 and fires,
                ' while RO020 does not.
                Select Case Val(Right(e, 3))
                    Case 3 To 17, 26 To 43
                        Trigger_Camera(src)
                End Select
                '
                '  Input NC loops controlled by Panels
                '
            Case "IO", "II"
                brd = Left(r_device("devices", src, "Description") & "", 250)
                Select Case e
                    Case "IO002", "IO008", "IO009", "IO044"
                        Trigger_Camera(src)
                End Select
                '
                'Output NC loops controlled by Panels
                '
            Case "OO"
                brd = Left(r_device("devices", src, "Description") & "", 250)

                '
                '   Direct relay attached to DIA or on board relay
                '
            Case "DO"
                brd = Left(r_device("Sub_Controllers", src, "Description") & "", 250)

            Case "PO"
                brd = Left(r_device("Controllers", src, "Description") & "", 250)
                '
                '   Perform actions associated with the Trigger intended to activate
                '   Perform lock functions here
                '
                Select Case e
                    ' PO001 to PO003 run the macro of each matching trigger whose time schedule
                    ' Chk_Time accepts. gbl_errnum is cleared first, and the loop stops early if
                    ' it becomes positive.
                    Case "PO001", "PO002", "PO003"
                        Rs = New Recordset
                        Rs.ActiveConnection = DB_Hardware
                        Rs.CursorType = CursorTypeEnum.adOpenForwardOnly
                        Rs.LockType = 3
                        ' CursorLocation 3 is the ADO client-side cursor, so the whole result is
                        ' fetched before the loop runs.
                        Rs.CursorLocation = 3
                        Rs.Open(IS2_Lib.TSQL("select macro_id,time_schedule from triggers where event_id = '" & Replace(e, "'", "''") & "' and controller_address = '" & Replace(src, "'", "''") & "'"))
                        gbl_errnum = 0
                        Do While Not Rs.EOF
                            If gbl_errnum > 0 Then Exit Do
                            TSch = Rs.Fields!time_schedule.Value
                            RR = Rs.Fields!macro_id.Value
                            If Chk_Time(CShort(TSch)) Then
                                Execute_SysMacro(CShort(RR), src)
                            End If
                            Rs.MoveNext()
                        Loop
                        Rs.Close()
                End Select
                Select Case e
                    ' For PO001 and PO004, each lock on controller Caddress whose door state is 1
                    ' gets three queued commands in order: the output, then setting the keep-open
                    ' time zone, then resuming the door schedule. Caddress has to be numeric for
                    ' CInt.
                    Case "PO001", "PO004"
                        '         relay state manual lock/unlock security area
                        For PF = 1 To Controller(CInt(Caddress)).LockCount
                            If Controller(CInt(Caddress)).Doors(PF) = 1 Then
                                TSch = Val("0" & r_device("devices", src & ".1.D" & PF, "Time_Schedule"))
                                ' A door with no time schedule falls back to schedule 1, which
                                ' gives a parameter such as "Door2KeepOpenTimeZone=1".
                                If TSch = 0 Then TSch = 1
                                ' When NoTimeScheduleCMD is nonzero, no commands are queued, even
                                ' for open doors.
                                If NoTimeScheduleCMD = 0 Then
                                    Hld_adr = "Door" & PF & "KeepOpenTimeZone" & "=" & TSch
                                    Add_Q(CInt(Caddress), "Output", "1|" & PF & "|2|0")
                                    Add_Q(CInt(Caddress), "Set_Param", Hld_adr)
                                    Add_Q(CInt(Caddress), "Resume_DoorSchedule", PF & "")
                                End If
                            End If
                        Next
                End Select
                '
                '   Host computers or servers
                '
            Case "HS"
                ' Host events take the driver description, or the upper-case computer name if that
                ' is empty. TNum is cinfo for HS003 and otherwise the driver name with the
                ' Major.Minor.Revision version.
                brd = Left(R_Driver("Description") & "", 250)
                If brd = "" Then
                    brd = UCase(ComputerName)
                End If
                Select Case e
                    Case "HS003"
                        TNum = cinfo
                    Case Else
                        TNum = "" & Driver_Name & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
                End Select
                '
                '   Actions based on what happens with the time controller
                '
            Case "TS"
                brd = Left(r_device("Controllers", src, "Description") & "", 250)
                ' zt is still 0 here, so the controller group always comes from Region_Return, and
                ' it is then reused in the email body and in the logging calls.
                If zt = 0 Then zt = IS2_Lib.Region_Return(src)
                TNum = Left(r_timesched(Val(c), zt) & "", 250)
                Select Case Val(Right(e, 3))
                    Case 1
                        SAdr = src
                        ShowInfo = Right(StrDup(64, "0") & IS2_Lib.GetSecuredAreas(Driver_ID, Val("0" & Caddress)), 64)
                        Mid(SAdr, InStr(SAdr, "."), 1) = "-"
                End Select
            Case "SE"
                '
                ' Server errors and parameter setting failures
                '
                brd = ""
                ' The number of address parts sets the kind of error. Two parts means a controller
                ' error, where c is an error number mapped to DevDes through Error_Messages. Four
                ' parts means a device error. Any other shape, or an empty description, falls back
                ' to the computer name.
                Arr = Split(src, ".")
                Select Case UBound(Arr)
                    Case 1      'Controller Error
                        '
                        '   c is filled with the error number
                        '
                        brd = Left(r_device("Controllers", src, "Description") & "", 250)
                        If c <> "" Then
                            DevDes = Left(Error_Messages(Val(c)) & "", 250)
                        End If
                    Case 3      '   Addressed device errors
                        brd = Left(r_device("devices", src, "Description") & "", 250)
                End Select
                If brd = "" Then
                    brd = UCase(ComputerName)
                End If
            Case Else
        End Select
        If Data_Error = True Then Exit Sub
        '*****************************************************************************
        '*   Determine if email needs to be sent for an event
        '*****************************************************************************
        D0 = ""
        Email_Addr = ""
        Subj = ""
        mesg1 = ""
        ' An Email value that is empty or "999" skips mail. Mail is built only when the value
        ' contains a dot and is longer than five characters.
        D0 = r_event_desc(e, "Email")
        If D0 = "" Or D0 = "999" Then GoTo LeaveCheck
        If InStr(D0, ".") And Len(D0) > 5 Then
            '
            '   Building email here
            '
            D1 = Replace(LRegion, "'", "")
            D1 = Replace(D1, "-", "")
            D1 = Replace(D1, "#", "")
            ' Only the three-letter month name is taken from the parsed date; the day and year
            ' come from the positions above.
            D1 = Format(Date.Parse(Mid(D1, 5, 2) & "/" & Mid(D1, 5, 2) & "/" & "2019"), "MMM") & " " & Mid(D1, 7, 2) & ", " & Left(D1, 4) & "  " & Right(D1, 8)
            ACP_Drive = IS2_Lib.ReadSys1("EMail", "From")
            Subj = DevDes & ": " & brd
            ' Lines in the HTML body are split by "~vbcrlf~" markers rather than real line breaks,
            ' so the whole body stays one value in the profile file.
            mesg1 = "<b>Date:</b> " & D1 & "~vbcrlf~"
            ' For events other than TS, zt is 0 here, so the group is looked up now. The group
            ' line is added only when a group above 0 is found.
            If zt = 0 Then
                zt = IS2_Lib.Region_Return(src)
            End If
            If zt > 0 Then
                mesg1 = mesg1 & "<b>Controller Group " & zt & ":</b> " & RegDesc(zt) & "~vbcrlf~"
            End If
            mesg1 = mesg1 & "<b>Address:</b> " & src & "~vbcrlf~"
            mesg1 = mesg1 & "<b>Where:</b> " & brd & "~vbcrlf~"
            mesg1 = mesg1 & "<b>Event:</b> " & DevDes & "~vbcrlf~"
            If TNum <> "" Then
                mesg1 = mesg1 & "<b>Name:</b> " & TNum & "~vbcrlf~"
            End If
            AlarmMsg = ""
            AlarmMsg = r_event_desc(e, "Alarm_Message")
            If AlarmMsg <> "" Then
                mesg1 = mesg1 & "<b>Message:</b> " & AlarmMsg & "~vbcrlf~"
            End If
            ' The request file name adds lastmod to the computer name, so each email gets its own
            ' file. The OS section holds Command, To, Subject and Body, and is2_shell is started
            ' hidden with that file name.
            mfrom = ComputerName & "_email" & IS2_Lib.lastmod() & ".IS2"
            rtn = WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & mfrom)
            rtn = WritePrivateProfileString("OS", "To", D0, RemotePath & "\" & mfrom)
            rtn = WritePrivateProfileString("OS", "Subject", Subj, RemotePath & "\" & mfrom)
            rtn = WritePrivateProfileString("OS", "Body", mesg1, RemotePath & "\" & mfrom)
            rtn = Shell(RemotePath & "\is2_shell " & mfrom, AppWinStyle.Hide)
        End If
LeaveCheck:
        '**********************************************************************
        '*   Posting the event to the database and the display function
        '**********************************************************************
        Select Case lt
            Case 0
            Case 1 To 99
                II_LogEvent(Dtime, src, lt, TFLD, SInfo, e, DevDes, zt, LCntrl, c, brd, TNum, DTST)
                II_LogAlarm(BNum, Dtime, src, lt, TFLD, SInfo, e, DevDes, zt, LCntrl, CNID, brd, TNum, DTST)
            Case 101
                II_LogEvent(Dtime, src, lt, TFLD, SInfo, e, DevDes, zt, LCntrl, c, brd, TNum, DTST)
                II_DisplayEvent(DevDes, zt, Dtime, e, src, TNum, LRegion, brd, CNID)
            Case 102
                II_LogEvent(Dtime, src, lt, TFLD, SInfo, e, DevDes, zt, LCntrl, CNID, brd, TNum, DTST)
            Case 103
                II_LogEvent(Dtime, src, lt, TFLD, SInfo, e, DevDes, zt, LCntrl, CNID, brd, TNum, DTST)
                II_DisplayEvent(DevDes, zt, Dtime, e, src, TNum, LRegion, brd, CNID)
            Case 111 To 208
                II_LogEvent(Dtime, src, lt, TFLD, SInfo, e, DevDes, zt, LCntrl, c, brd, TNum, DTST)
                II_LogAlarm(BNum, Dtime, src, lt, TFLD, SInfo, e, DevDes, zt, LCntrl, CNID, brd, TNum, DTST)
                II_DisplayEvent(DevDes, zt, Dtime, e, src, TNum, LRegion, brd, CNID)
            Case 999
                err_Log("Data Error occured in I_Logevent case 999")
        End Select
        Exit Sub
' The error is shown with its description. errName2 is never set in this routine, so control
' always resumes at the statement after the one that failed.
err_I_logevent:
        errName = "err_I_logevent"
        If fopen Then FileClose(ff)
        show_err(errName & ":  " & Err().Description)
        If errName2 <> "" Then
            Select Case Err().Number
                Case 57097
                    Resume Next
                Case Else
            End Select
            err_Log("Data Error occured in I_Logevent error handler")
        Else
            Resume Next
        End If
    End Sub

End Module
