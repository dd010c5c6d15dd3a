' Records one access-control event: it turns the raw event code, dotted source address and card
' value into a description, a location, a formatted time and a name, then acts on them. The
' timestamp comes either from the caller's string or from the clock, optionally shifted by a GMT
' offset, and is kept both as display text and as a database date literal. The two-letter event
' prefix decides any side actions: text sent to a reader display, camera triggers, pulsed
' control-point outputs, trigger macros or secured-area events. It can then queue an email through
' a command file, and finally hands the prepared values to the log, alarm and display routines
' chosen by the log type.
Imports System.Math
Imports ADODB

Partial Module AntipassbackControl
    ''' <summary>
    ''' ddt is a history timestamp such as "Mar 05, 2024  14:30:15", or "0"/empty to use the clock.
    ''' src is a dotted address. The first two letters of e choose the branch. c is the card or
    ''' schedule value. lt selects which logging routines run. cinfo is caller text that serves as
    ''' the description or name for some events.
    ''' </summary>
    Public Sub I_logevent(ByVal ddt As String, ByRef src As String, ByVal e As String, ByVal c As String,
                          Optional ByRef lt As Short = 0, Optional ByVal cinfo As String = "")
        ' Errors jump to the handler below, which usually resumes at the next statement, so a
        ' failed lookup leaves its variable unchanged instead of ending the event.
        On Error GoTo err_I_logevent
        Dim cdat As Short
        Dim Parm1 As String = ""
        Dim ItmD As String = ""
        Dim cloc As String = "" 'variable to hold location information from Card record
        Dim dir As String = ""
        Dim wtim As String = "" 'variable to hold current date
        Dim hms As String = ""
        Dim dia As String = "" 'variable to hold converted current time
        Dim rstFile, region As Short
        Dim tfile As String = ""
        Dim tf1 As String = ""
        Dim rs As String = ""
        Dim cmd As String = ""    'variable to hold driver command
        Dim acnr As String = ""
        Dim Drev As String = ""
        Dim NDat As Short
        Dim door As String
        Dim Region_cnt As Short
        Dim v_data As String = ""
        Dim lang1, nautom As Short
        Dim mid_add As String = ""
        Dim via As String = ""
        Dim addx, addz As Short
        Dim cnr_no, drv_id As Short
        Dim qrs As ADODB.Recordset
        Dim arecs, mac_id As Short
        Dim dev_add As String = ""
        Dim Aoutp As Short
        Dim addy As String = ""
        Dim bg As Short
        Dim rec_open As Boolean
        Dim ix As Short
        Dim mm As String = ""
        Dim temp1 As String = ""
        Dim h_date As String = "" 'history log date
        Dim kv As String = ""  'building unit 1/20/2015
        Dim rdr As Short      'building unit 1/20/2015
        Dim msgb As String = ""

        ' Cleared here so the check after the event-type branch reacts only to failures raised
        ' during this call.
        SystemUtilities.Data_Error = False
        h_date = ddt
        Trace.WriteLine("I_LogEvent(" & lt & "):  " & ddt & ";" & src & ";" & e & ";" & c & ";" & cinfo)

        Region_cnt = 0

        CurrentValue = ""
        PreviousValue = ""
        v_data = CStr(Driver_ID)
        Select Case e
            Case "HS001", "HS002"
            Case Else
                ' Picks out the segment between the first and second dots, e.g. src "3.12.4.R1"
                ' gives lang1 2, nautom 5 and mid_add "12", so v_data becomes Driver_ID & ".12".
                lang1 = InStr(src, ".", CompareMethod.Binary)
                nautom = InStr(lang1 + 1, src, ".", CompareMethod.Binary)
                mid_add = Mid(src, lang1 + 1, Abs(nautom - (lang1 + 1)))
                v_data = CStr(Driver_ID) & "." & mid_add
        End Select
        'moved this code here 2019/6/25
        Select Case e
            ' For these reader codes the caller supplies the description in cinfo instead of the
            ' event table; the same list appears again below to choose the name, so both lists
            ' must be kept in step.
            Case "RO001", "RO002", "RO003", "RO004", "RO005", "RO006", "RO007", "RO008", "RO009", "RO010", "RO011", "RO012", "RO013", "RO014", "RO015", "RO016", "RO017", "RO018", "RO019", "RO020", 'updated 5/9/2023
                 "RO021", "RO022", "RO023", "RO024", "RO027", "RO028", "RO029", "RO030", "RO023", "RO050"  '8.168.9e
                ItmD = cinfo
            Case Else
                ItmD = m_data.res_event_desc(e)  'updated 1/17/06
                ' A missing description becomes an empty string, so the later padding, subject and
                ' body text see a value.
                If ItmD Is Nothing Then
                    ItmD = ""
                End If
        End Select
        ' With no history date supplied, the current time is used.
        If h_date = "0" Or h_date = "" Then
            If ZULU_Time = 0 Then
                hms = Now.ToString("HH:mm:ss")
                ' From the clock dia is only "HHmm" (e.g. "1430"), while a supplied date yields
                ' "HHmm.ss".
                dia = Now.ToString("HHmm") 'variable to hold converted current time
                dia = Replace(dia, ",", ".")
                wtim = Now.ToString("MMddyyyy") 'variable to hold current date
                h_date = Now.ToString("MMM dd, yyyy") & "  " & hms    'updated 7/19/2011 '7/7/2010 added  'updated 2/24/15
            Else
                ' In ZULU mode every clock-derived value is shifted back by the GmtOffset seconds
                ' returned by Get_GMT.
                GmtOffset = Get_GMT()
                hms = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HH:mm:ss")
                dia = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HHmm") 'variable to hold converted current time
                dia = Replace(dia, ",", ".")
                wtim = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MMddyyyy") 'variable to hold current date
                h_date = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("MMM dd, yyyy") & "  " & hms 'updated 7/19/2011 '7/7/2010 added  'updated 2/24/15
            End If
        Else
            ' For "Mar 05, 2024  14:30:15" the split gives "Mar", "05,", "2024", "", "14:30:15",
            ' so wtim starts as "052024", hms is "14:30:15" and dia "1430.15".
            Dim msh_date() As String = Split(h_date, " ")
            wtim = Left(msh_date(1), 2) & msh_date(2)
            hms = Right(h_date, 8)
            dia = Left(hms, 2) & Mid(hms, 4, 2) & "." & Right(hms, 2)
            Dim mm1 As String = "00"
            Dim historyDate As Date = Date.Parse(h_date)
            ' The month is parsed from the whole string and zero-padded, so month 3 makes wtim
            ' "03052024" (MMddyyyy).
            wtim = Right(mm1 & historyDate.Month, 2) & wtim 'month     ' returns a String
        End If
        ' Reorders MMddyyyy into yyyyMMdd, e.g. "20240305". It is taken before the regional
        ' reformat, so mm keeps this order whatever UK_Date is.
        mm = Right(wtim, 4) & Left(wtim, 2) & Mid(wtim, 3, 2) 'Year and Month Date : Day
        Select Case UK_Date
            Case 1
                wtim = Mid(wtim, 3, 2) & Left(wtim, 2) & Right(wtim, 4) 'Day & Month & Year Date (britain)
            Case 2
                wtim = mm 'Year & Month & Day Date (Japan)
        End Select
        ' SQL_Server 0 builds #-delimited literals, kv "#2024-03-05#" and mm "#2024-03-05
        ' 14:30:15#". Otherwise quoted ones are used: "'20240305'" and "'20240305 14:30:15'".
        If SQL_Server = 0 Then
            kv = "#" & Left(mm, 4) & "-" & Mid(mm, 5, 2) & "-" & Right(mm, 2) & "#"
            mm = "#" & Left(mm, 4) & "-" & Mid(mm, 5, 2) & "-" & Right(mm, 2) & " " & hms & "#"
        Else 'updated 2/23/2010
            kv = "'" & mm & "'" 'updated 10/21/2009 Con 0 lines
            mm = "'" & mm & " " & hms & "'" 'updated 10/21/2009 Con 0 lines
        End If
        Parm1 = ""
        ' cdat is just past the first dot and region is the second dot's position (5 for
        ' "3.12.4.R1"). The device lookup runs only when both dots exist, and region is passed on
        ' to II_LogAlarm.
        cdat = InStr(src, ".", CompareMethod.Binary) + 1 'gets device dat index for ted #.#.#
        region = InStr(cdat, src, ".", CompareMethod.Binary) 'variable to hold second location in TED to track device number
        dir = ""
        If cdat < region Then
            dir = m_data.r_device("devices", src, "Device")
        End If

        Select Case Left(e, 2)
            Case "RO", "RI", "UC" 'this section handles card access events
                If Region_cnt = 0 Then
                    Region_cnt = m_data.Region_Return(src)
                End If
                cloc = Left(m_data.r_device("devices", src, "Description"), 250)
                Select Case Left(e, 2)
                    Case "RO"  'only unlock reader doors for these events
                        Select Case e
                            Case "RO001", "RO002", "RO003", "RO004", "RO005", "RO006", "RO007", "RO008", "RO009", "RO010", "RO011", "RO012", "RO013", "RO014", "RO015", "RO016", "RO017", "RO018", "RO019", "RO020", "RO021", "RO022", "RO023", "RO024", 'updated 5/9/2023
                                "RO027", "RO028", "RO029", "RO030", "RO023", "RO050"  '8.168.9e

                                ' An empty cinfo leaves Parm1 empty, so no name is shown.
                                If cinfo <> "" Then
                                    Parm1 = cinfo
                                End If

                            Case Else
                                Pdat = h_date
                                Padr = src
                                temp1 = mm
                                ' Pdat and Padr are set to this event's date and address just
                                ' before the card-holder name is fetched.
                                Parm1 = m_data.R_Card(c, "Name", e, temp1)
                                ' Event_Source names the device whose display should show this
                                ' event; when it is empty no display text is sent.
                                via = m_data.r_device("devices", src, "Event_Source")
                                If via <> "" Then
                                    addz = InStr(via, ".", CompareMethod.Binary)
                                    drv_id = CShort(Left(via, addz - 1))
                                    ' The display position combines Get_Sub with the last digit of
                                    ' via, e.g. Get_Sub 2 and a trailing "1" give 2*2+1-1 = 4.
                                    addz = SystemUtilities.IS2_Lib.Get_Sub(via) * 2 + Val("0" & Right(via, 1)) - 1
                                    cnr_no = SystemUtilities.IS2_Lib.Get_Cnr(via)
                                    ' The text is sent only when the display belongs to another
                                    ' driver's address space.
                                    If drv_id <> Driver_ID Then
                                        ' Both fields are padded with spaces and cut to 16
                                        ' characters, giving a fixed 32-character quoted string,
                                        ' e.g. description "Access Granted" becomes "Access
                                        ' Granted  ".
                                        Call Send_Driver_Cmd(RemotePath & "\Drivers\" & drv_id, "326 " & cnr_no & " " & addz & " 2 5 1 5 0 0 " & Chr(34) & Left(ItmD & Space(16), 16) & Left(Parm1 & Space(16), 16) & Chr(34), cnr_no, "cmd") 'Send info to display
                                    End If
                                End If
                                ' Maps the reader to its door and folds reader 2 onto door 1, e.g.
                                ' "3.12.4.R2" becomes "3.12.4.D2" and then "3.12.4.D1".
                                door = Replace(src, "R", "D")
                                door = Replace(door, "D2", "D1")
                                Select Case e
                                    Case "RO075", "RO074" '8.169.2g changed the command numbers
                                        ' Group_ID 0 or missing means the door is in no secured
                                        ' area, and the window check is skipped.
                                        rdr = Val("0" & m_data.r_device("devices", door, "Group_ID"))
                                        Select Case e
                                            Case "RO074"
                                                If rdr > 0 Then
                                                    NDat = Val("0" & ReadSecuredArea(rdr, v_data, "Open_Window_Time")) 'maximum time allowed before remote opening of the door set to one hour.
                                                    If NDat > 0 Then
                                                        ' The window is a time schedule. When the schedule
                                                        ' is not active now, an SA003 event is logged
                                                        ' against the door; a zero schedule disables the
                                                        ' check.
                                                        If Not SystemUtilities.Chk_Time(NDat, Region_cnt) = True Then
                                                            F_logevent("0", door, "SA003", "", "")
                                                        End If
                                                    End If
                                                End If
                                            Case "RO075"
                                                If rdr > 0 Then
                                                    NDat = Val("0" & ReadSecuredArea(rdr, v_data, "Closed_Window_Time")) 'maximum time allowed before remote opening of the door set to one hour.
                                                    If NDat > 0 Then
                                                        ' Same check as above, using the closed-window
                                                        ' schedule and raising SA004.
                                                        If Not SystemUtilities.Chk_Time(NDat, Region_cnt) = True Then
                                                            F_logevent("0", door, "SA004", "", "")
                                                        End If
                                                    End If
                                                End If
                                        End Select
                                End Select
                        End Select
                    Case "UC"
                        via = src
                End Select
                ' Cameras fire on the numeric suffix for all RO, RI and UC events, e.g. "RO012"
                ' gives 12, which is in the list.
                Select Case Val("0" & Right(e, 3))
                    Case 3, 4, 5, 6, 9, 10, 11, 12, 17, 26, 27, 28, 29, 30, 33, 40, 41, 43
                        Call Trigger_Camera(src)
                End Select
            Case "IO", "II"
                cloc = Left(m_data.r_device("devices", src, "Description"), 250)
                If Region_cnt = 0 Then
                    Region_cnt = m_data.Region_Return(src)
                End If
                Select Case e ' put on 4/20/2013
                    Case "IO002", "IO008", "IO009", "IO044"
                        Call Trigger_Camera(src)
                        ' Control-point settings live in a per-driver ini file, with one section
                        ' per source address; a missing Command means no outputs are pulsed.
                        cmd = SystemUtilities.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Command", False)  'send trigger cameras to driver
                        If cmd <> "" Then
                            ' Repeat_Count and OFF_Time are sent one higher than stored, so
                            ' missing values become 1.
                            Drev = CStr(Val("0" & SystemUtilities.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Repeat_Count", False)) + 1)  'updated 8/1/12
                            tfile = SystemUtilities.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "ON_Time", False)
                            tf1 = CStr(Val("0" & SystemUtilities.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "OFF_Time", False)) + 1)  'updated 6/8/2011
                            ' Reads "Address" first, then "Address1" up to "Address512". An empty
                            ' "Address" does not stop the scan, but the first empty numbered key
                            ' does.
                            For ix = 0 To 512
                                acnr = ""
                                If ix = 0 Then
                                    acnr = SystemUtilities.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address", False)
                                Else
                                    acnr = SystemUtilities.IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address" & ix, False)
                                    If acnr = "" Then
                                        Exit For
                                    End If
                                End If

                                If acnr <> "" Then
                                    ' For "4.2.3.O05", bg is 4 (the target driver folder), mid_add
                                    ' "2", dev_add "3" and Aoutp 5 (up to three digits after the
                                    ' first "O"), so the output number sent is 3*16+5 = 53.
                                    addx = InStr(acnr, ".", CompareMethod.Binary)
                                    bg = Val("0" & Left(acnr, addx - 1))
                                    addz = InStr(addx + 1, acnr, ".", CompareMethod.Binary)
                                    mid_add = Mid(acnr, addx + 1, Abs(addz - (addx + 1)))
                                    addx = InStr(addz + 1, acnr, ".", CompareMethod.Binary)
                                    dev_add = Mid(acnr, addz + 1, Abs(addx - (addz + 1)))
                                    addx = InStr(acnr, "O", CompareMethod.Binary)
                                    Aoutp = CShort(Val("0" & Mid(acnr, addx + 1, 3)))
                                    acnr = CStr((Val("0" & dev_add)) * 16 + Aoutp)
                                    addy = RemotePath & "\Drivers\" & bg
                                    'send new command to driver turn on, turn off (seconds) and counts. Turn on and off should always be
                                    'set to at least 1 sec each but counts should be low like 3 to 5.
                                    SystemUtilities.IS2_Lib.DynScrn_Req(addy, "307 " & mid_add & " " & acnr & " " & cmd & " " & tfile & " " & tf1 & " " & Drev, "")
                                End If
                            Next ix
                        End If
                End Select
            Case "OO"
                cloc = Left(m_data.r_device("devices", src, "Description"), 250)
                If Region_cnt = 0 Then
                    Region_cnt = m_data.Region_Return(src)
                End If
            Case "DO"
                cloc = Left(m_data.r_device("Sub_Controllers", src, "Description"), 250)
                If Region_cnt = 0 Then
                    Region_cnt = m_data.Region_Return(src)
                End If
            Case "PO"
                cloc = Left(m_data.r_device("Controllers", src, "Description"), 250)
                If Region_cnt = 0 Then
                    Region_cnt = m_data.Region_Return(src)
                End If
                Select Case e
                    Case "PO001", "PO002", "PO003"
                        ' Trigger macros run only when not in standalone mode.
                        If StandAlone_Mode = 0 Then 'PPC over 2,000 doors this will help prevent a lock up over this amount
                            qrs = New ADODB.Recordset
                            qrs.ActiveConnection = DB_Hardware
                            qrs.CursorType = CursorTypeEnum.adOpenForwardOnly
                            qrs.lockType = LockTypeEnum.adLockOptimistic  '3
                            qrs.CursorLocation = CursorLocationEnum.adUseClient 'Client
                            ' Single quotes in the event code and address are doubled so they stay
                            ' inside the SQL string literals.
                            qrs.Open(SystemUtilities.IS2_Lib.TSQL("select macro_id,time_schedule from triggers where event_id = '" & Replace(e, "'", "''") & "' and controller_address = '" & Replace(src, "'", "''") & "'"))
                            gbl_errnum = 0
                            Do Until qrs.EOF
                                ' The loop stops as soon as gbl_errnum is nonzero; it is reset
                                ' just before the loop, so only errors during this scan count.
                                If gbl_errnum > 0 Then Exit Do
                                arecs = CShort(qrs.Fields("time_schedule").Value)
                                mac_id = CShort(qrs.Fields("macro_id").Value)
                                If SystemUtilities.Chk_Time(arecs, m_data.Region_Return(src)) = True Then
                                    ' A macro runs only when its schedule is active now and both
                                    ' the macro id and the schedule are positive.
                                    If mac_id > 0 And arecs > 0 Then Call Execute_SysMacro(mac_id, src)
                                End If
                                qrs.MoveNext()
                            Loop
                            qrs.Close()
                        End If
                End Select
            Case "HS"
                ' Heartbeat events describe the driver, not a device; with no driver description
                ' the upper-cased computer name is used.
                cloc = Left(m_data.r_driver("drivers", src, "Description"), 250)
                If cloc = "" Then cloc = UCase(SystemUtilities.ComputerName)
                Select Case e
                    Case "HS003"
                        Parm1 = cinfo
                    Case Else
                        ' The name field carries the driver name and program version as
                        ' major.minor.revision.
                        Parm1 = Driver_Name & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
                End Select
            Case "TS"
                cloc = Left(m_data.r_device("Controllers", src, "Description"), 250)
                If Region_cnt = 0 Then
                    Region_cnt = m_data.Region_Return(src)
                End If
                ' Parm1 becomes the description of the schedule numbered by c, looked up for this
                ' address's controller group.
                Parm1 = Left(m_data.r_timesched(CShort(Val("0" & c)), Region_cnt), 250)
                Select Case Val("0" & Right(e, 3))
                    Case 1  'updated 6/11/2018
                        '----- 7/13/2018 this is to display security area
                        tf1 = src
                        Call Right(StrDup(64, "0") & SystemUtilities.IS2_Lib.GetSecuredAreas(CShort(Driver_ID), CShort(Val("0" & mid_add))), 64)  'call a function that will look in the Security Code file to see what areas a driver has by address
                        Mid(tf1, InStr(tf1, "."), 1) = "-" 'replace the first "period" with a sep character
                End Select
                '##############################################################
            Case "SE", "SA"
                cloc = ""
                Dim SpltArray() As String
                SpltArray = Split(src, ".")  'Get the SubController and the Card Reader ID from the controller address
                ' UBound 1 means two segments (a controller address) and 3 means four (a device
                ' address). Any other count leaves cloc empty, so the computer name is used.
                Select Case UBound(SpltArray)
                    Case 1  'Only the Controller
                        cloc = Left(m_data.r_device("Controllers", src, "Description"), 250)
                        If c <> "" Then Parm1 = c
                    Case 3  'Only the controller address
                        cloc = Left(m_data.r_device("devices", src, "Description"), 250)
                End Select
                If cloc = "" Then cloc = UCase(SystemUtilities.ComputerName)
                ' A "0" placeholder in the name or card value is normalized to empty, so it is
                ' neither emailed nor logged.
                If Parm1 = "0" Then
                    Parm1 = ""
                End If
                If c = "0" Then c = ""
        End Select

        ' Set by a failed lookup above; the event is then neither emailed nor logged.
        If SystemUtilities.Data_Error = True Then  'Look for a failure
            Exit Sub   'Get outta Dodge :)
        End If

        Dim kevt As String = ""
        Dim Parm2 As String = ""
        Dim Parm3 As String = ""

        'Step 1 - Send Email (if any)

        kevt = m_data.r_event_desc(e, "Email")

        ' An empty Email column or "999" means no email for this event.
        If kevt = "" Or kevt = "999" Then

        Else
            ' The recipient must contain a dot and be longer than five characters before an email
            ' is queued.
            If InStr(kevt, ".") And Len(kevt) > 5 Then
                'Build body of email string
                h_date = Replace(mm, "'", "")
                h_date = Replace(h_date, "-", "")
                h_date = Replace(h_date, "#", "")
                ' The month number is used as both day and month of a 2019 date, so the date is
                ' valid whether parsed day-first or month-first. Only its "MMM" name is kept,
                ' giving "Mar 05, 2024  14:30:15".
                h_date = Format(Date.Parse(Mid(h_date, 5, 2) & "/" & Mid(h_date, 5, 2) & "/2019"), "MMM") & " " & Mid(h_date, 7, 2) & ", " & Left(h_date, 4) & "  " & Right(h_date, 8)

                SystemUtilities.IS2_Lib.ReadSys1("EMail", "From")

                ' The subject is "description: location", e.g. "Access Granted: Front Door".
                Parm3 = ItmD & ": " & cloc 'sub 1
                ' Lines are separated by the ~vbcrlf~ marker instead of real line breaks.
                Parm2 = "<b>Date:</b> " & h_date & "~vbcrlf~"

                ' HS, SE and SA events never look up a controller group above, so it is looked up
                ' here for the body.
                If Region_cnt = 0 Then
                    Region_cnt = SystemUtilities.IS2_Lib.Region_Return(src)
                End If

                If Region_cnt > 0 Then
                    Parm2 = Parm2 & "<b>Controller Group " & Region_cnt & ":</b> " & RegDesc(Region_cnt) & "~vbcrlf~" 'updated 5/9/2018
                End If

                Parm2 = Parm2 & "<b>Address:</b> " & src & "~vbcrlf~" 'updated 5/9/2018
                Parm2 = Parm2 & "<b>Where:</b> " & cloc & "~vbcrlf~"
                Parm2 = Parm2 & "<b>Event:</b> " & ItmD & "~vbcrlf~"
                If Parm1 <> "" Then
                    Parm2 = Parm2 & "<b>Name:</b> " & Parm1 & "~vbcrlf~"
                End If
                'add the alarm message
                msgb = ""
                msgb = m_data.r_event_desc(e, "Alarm_Message")
                If msgb <> "" Then
                    Parm2 = Parm2 & "<b>Message:</b> " & msgb & "~vbcrlf~"
                End If
                ' Real CR and LF characters are removed so each of subject and body fits on one
                ' profile-file line.
                Parm2 = Replace(Replace(Parm2, Chr(13), ""), Chr(10), "")
                Parm3 = Replace(Replace(Parm3, Chr(13), ""), Chr(10), "")

                ' The command file name joins the computer name with lastmod() and goes into
                ' RemotePath for is2_shell to read.
                tfile = SystemUtilities.ComputerName & "_email" & SystemUtilities.IS2_Lib.lastmod() & ".IS2"
                Call WritePrivateProfileStringIS("OS", "Command", "EMail", RemotePath & "\" & tfile)
                Call WritePrivateProfileStringIS("OS", "To", kevt, RemotePath & "\" & tfile)
                Call WritePrivateProfileStringIS("OS", "Subject", Parm3, RemotePath & "\" & tfile)
                Call WritePrivateProfileStringIS("OS", "Body", Parm2, RemotePath & "\" & tfile)
                ' is2_shell runs hidden and is not waited on, so the event continues while the
                ' email is sent.
                Call Shell(RemotePath & "\is2_shell " & tfile, AppWinStyle.Hide, False, -1)
            End If
        End If

        ' lt selects the outputs: 1-99 log and alarm; 101 and 103 log and display; 102 log only;
        ' 111-208 log, alarm and display. Other values such as 100 or 104-110 do nothing more.
        Select Case lt
            Case 0
                ' Type 0 logs nothing, though any email above has already been queued.
                Exit Sub
            Case 1 To 99
                Call II_LogEvent(hms, src, lt, dia, dir, e, ItmD, Region_cnt, v_data, c, cloc, Parm1, kv)
                Call II_LogAlarm(region, hms, src, lt, dia, dir, e, ItmD, Region_cnt, v_data, c, cloc, Parm1, kv)
            Case 101
                Call II_LogEvent(hms, src, lt, dia, dir, e, ItmD, Region_cnt, v_data, c, cloc, Parm1, kv)
                Call II_DisplayEvent(ItmD, Region_cnt, hms, e, src, Parm1, mm, cloc, c)
            Case 102
                Call II_LogEvent(hms, src, lt, dia, dir, e, ItmD, Region_cnt, v_data, c, cloc, Parm1, kv)
            Case 103
                Call II_LogEvent(hms, src, lt, dia, dir, e, ItmD, Region_cnt, v_data, c, cloc, Parm1, kv)
                Call II_DisplayEvent(ItmD, Region_cnt, hms, e, src, Parm1, mm, cloc, c)
            Case 111 To 208
                Call II_LogEvent(hms, src, lt, dia, dir, e, ItmD, Region_cnt, v_data, c, cloc, Parm1, kv)
                Call II_LogAlarm(region, hms, src, lt, dia, dir, e, ItmD, Region_cnt, v_data, c, cloc, Parm1, kv)
                Call II_DisplayEvent(ItmD, Region_cnt, hms, e, src, Parm1, mm, cloc, c)
            Case 999
                err_Log("Data Error occured in I_Logevent case 999")
        End Select
        Exit Sub
err_I_logevent:    ' called each time error occurs on this screen
        errName = "err_I_logevent"
        If rec_open = True Then
            FileClose(rstFile)
        End If
        show_err(errName & ":  " & Err.Description)
        ' The call's arguments are listed so the failing event can be identified.
        Add_List("Fields:  " & ddt & "," & src & "," & e & "," & c & "," & lt & "," & cinfo)
        ' Error 57097 resumes at the next statement. Otherwise the sub resumes only while rs is
        ' empty, and logs and ends when it holds text.
        Select Case Err.Number 'case else instruction added 5/9/97
            Case 57097
                Resume Next
            Case Else
                If rs <> "" Then
                    err_Log("Data Error occured in I_Logevent error handler")
                Else
                    Resume Next
                End If
        End Select
    End Sub

End Module
