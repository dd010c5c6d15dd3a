' Turns one controller or system event into log, display, alarm and email output, plus follow-on
' hardware actions. I_logevent first builds time strings, a date-ordered key and a database date
' literal, taken from the supplied date text or from the clock. It then looks up a description and
' a name according to the two-letter event prefix. Some prefixes also act: card events forward a
' text to another driver, output events fire cameras and output commands, and power events run
' scheduled macros. Mail goes out through a profile file handed to a helper program, and lt
' finally picks which of II_LogAlarm, II_LogEvent and II_DisplayEvent receive the prepared values.
Option Strict Off
Option Explicit On
Imports System.Configuration.Install
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.win32
Imports System.Security.Cryptography.X509Certificates

Partial Module m_cnr
    ''' <summary>
    ''' When ddt is "0" or empty, the event is stamped with the current time. When lt is 0, nothing
    ''' is logged or displayed, so only the side actions run.
    ''' </summary>
    Public Sub I_logevent(ddt As String, ByRef src As String, e As String, c As String, Optional ByRef lt As Int16 = 0, Optional cinfo As String = "")

        ' This sub is the key to to integration of the software/hardware.

        ' ddt = date of activity from controller
        ' src = system address
        ' e = event id (look in system event table)
        ' c = subtype or more info to store inthe log
        ' lt = log or display the event

        On Error GoTo err_I_logevent

        Dim desca() As String
        Dim MTxt, Deva, Dp, FileN, tme, hr, oname, data_id, srceee, A, Dd, h, Xn As String
        Dim li, XTXT, s_area, s_mode, va2, cname, En, sql, Po, OP, ctx, mte, devl As String
        Dim dc, details, ec_data, ctext, emcnt, cid, wg, Src_Dev, s_zone, drv_path, msgx As String
        Dim e_to, e_from, e_body, e_subj As String
        Dim sx As ADODB.Recordset
        Dim e1 As Boolean
        ' These Int16 locals take string results through implicit conversion, which Option Strict
        ' Off allows; for example, Caddr takes the text before the first dot.
        Dim ef, fnum, Ps, drv_no, dot1, dot2, mac_id, Sch_id, Regn, Caddr, Ccode, ps2, Co, Ds As Int16
        Dim rv As Double

        oname = ""
        MTxt = ""
        Deva = ""
        Dp = ""
        FileN = ""
        tme = ""
        hr = ""
        li = ""
        XTXT = ""
        s_area = ""
        s_mode = ""
        va2 = ""
        dc = ""
        details = ""
        cname = ""
        En = ""
        sql = ""
        ec_data = ""
        ctext = ""
        emcnt = ""
        cid = ""
        Po = ""
        OP = ""
        wg = ""
        ctx = ""
        h = ""
        Xn = ""
        Src_Dev = ""
        s_zone = ""
        drv_path = ""
        mte = ""
        devl = ""
        srceee = ""
        Dd = ""
        data_id = ""
        A = ""
        msgx = ""
        '
        Data_Error = False
        ' data_id starts as the supplied date text. It is replaced by a formatted timestamp when
        ' the clock is used.
        data_id = ddt
        '
        Trace.WriteLine("I_LogEvent(" & lt & "):  " & ddt & ";" & src & ";" & e & ";" & c & ";" & cinfo)
        '
        Regn = 0
        C1 = ""
        C2 = ""
        h = Driver_ID
        ' The segment of src between its first and second dots becomes the node part of h. For src
        ' "3.12.5", Xn is "12" and h is Driver_ID & ".12". With only one dot, as in "3.12", Ds is
        ' 0 and Math.Abs makes the length 3, so Xn is the rest, "12". HS001 and HS002 keep h as
        ' the bare Driver_ID.
        Select Case e
            Case "HS001", "HS002"
            Case Else
                Co = InStr(src, ".")
                Ds = InStr(Co + 1, src, ".")
                Xn = Mid(src, Co + 1, Math.Abs(Ds - (Co + 1)))
                h = Driver_ID & "." & Xn
        End Select
        '
        Select Case e
            ' These three event ids carry their display text in cinfo instead of the event
            ' description table.
            Case "RO018", "RO017", "RO050"
                MTxt = cinfo
            Case Else
                MTxt = "" & res_event_desc(e)
        End Select
        '
        Select Case data_id
            ' Without a controller date, the clock is used, shifted back by GMT seconds when
            ' ZULU_Time is set. FileN is MMddyyyy and hr is HHmm.ss, so 13:45:10 gives 1345.10.
            Case "0", ""
                If ZULU_Time = 0 Then
                    tme = Now().ToString("HH:mm:ss")
                    hr = Now().ToString("HHmm.ss")
                    ' Makes sure hr uses a dot as its separator.
                    hr = Replace(hr, ",", ".")
                    FileN = Now().ToString("MMddyyyy")
                    data_id = Now().ToString("MMM dd, yyyy") + "  " + tme
                Else
                    GMT = Get_GMT()
                    tme = DateAdd(DateInterval.Second, -GMT, Now()).ToString("HH:mm:ss")
                    hr = DateAdd(DateInterval.Second, -GMT, Now()).ToString("HHmm.ss")
                    hr = Replace(hr, ",", ".")
                    FileN = DateAdd(DateInterval.Second, -GMT, Now()).ToString("MMddyyyy")
                    data_id = DateAdd(DateInterval.Second, -GMT, Now()).ToString("MMM dd, yyyy") + "  " + tme
                End If
            Case Else
                ' A supplied date must look like "MMM dd, yyyy  HH:mm:ss". Split puts the day with
                ' its comma in desca(1) and the year in desca(2), so FileN becomes ddyyyy. The
                ' last eight characters give tme, and the parsed month is zero-padded and put in
                ' front to make MMddyyyy.
                desca = Split(data_id, " ")
                FileN = Left(desca(1), 2) + desca(2)
                tme = Right(data_id, 8)
                hr = Left(tme, 2) & Mid(tme, 4, 2) & "." & Right(tme, 2)
                FileN = Right("00" & Date.Parse(data_id).Month, 2) & FileN
        End Select
        ' srceee reorders MMddyyyy into a sortable yyyyMMdd. UK_Date 1 then turns FileN into
        ' ddMMyyyy and UK_Date 2 into yyyyMMdd; any other value leaves MMddyyyy.
        srceee = Right(FileN, 4) + Left(FileN, 2) + Mid(FileN, 3, 2)
        Select Case UK_Date
            Case 1
                FileN = Mid(FileN, 3, 2) & Left(FileN, 2) & Right(FileN, 4)
            Case 2
                FileN = srceee
        End Select
        ' SQL_Server 0 builds #yyyy-MM-dd# literals in the Access style; otherwise the values are
        ' quoted 'yyyyMMdd' strings. A holds the date alone, and srceee holds the date followed by
        ' tme.
        Select Case SQL_Server
            Case 0
                A = "#" & Left(srceee, 4) & "-" & Mid(srceee, 5, 2) & "-" & Right(srceee, 2) & "#"
                srceee = "#" & Left(srceee, 4) & "-" & Mid(srceee, 5, 2) & "-" & Right(srceee, 2) & " " & tme & "#"
            Case Else
                A = "'" & srceee & "'"
                srceee = "'" & srceee & " " & tme & "'"
        End Select
        oname = ""
        ' dot2 is the position of the second dot, and Dp is looked up only when src has a dot
        ' after the first one. Without any dot, dot1 is 1 and dot2 is 0. dot2 is also passed to
        ' II_LogAlarm.
        dot1 = InStr(src, ".") + 1
        dot2 = InStr(dot1, src, ".")
        Dp = ""
        If dot1 < dot2 Then Dp = r_device("devices", src, "Device")

        ' The first two letters of the event id choose which table describes the source and what
        ' extra work runs. Each description is cut to 250 characters.
        Select Case Left(e, 2)
            Case "RO", "RI", "UC"
                Deva = Left("" & r_device("devices", src, "Description"), 250)
                Select Case Left(e, 2)
                    Case "RO"
                        Select Case e
                            Case "RO018", "RO017"
                                If cinfo <> "" Then
                                    oname = cinfo
                                End If
                            ' For other card events, the date and address are stored in the shared
                            ' Pdat and Padr before R_Card resolves the name for card code c.
                            Case Else
                                Pdat = data_id
                                Padr = src
                                Dd = srceee
                                oname = R_Card(c, "Name", e, Dd)
                                Src_Dev = r_device("devices", src, "Event_Source")
                                ' When the device names an event source on another driver, the
                                ' event text and the name are each padded or cut to 16 characters
                                ' and sent as command 326 to that driver's folder. Ccode is the
                                ' sub value times two plus the last digit minus one, so sub 3
                                ' ending in 2 gives 7.
                                If Src_Dev <> "" Then
                                    Ccode = InStr(Src_Dev, ".")
                                    Caddr = Left(Src_Dev, Ccode - 1)
                                    Ccode = (IS2_Lib.get_sub(Src_Dev) * 2) + Val("0" & Right(Src_Dev, 1)) - 1
                                    ps2 = IS2_Lib.Get_Cnr(Src_Dev)
                                    If Caddr <> Driver_ID Then
                                        Send_Driver_Cmd(RemotePath & "\Drivers\" & Caddr, "326 " & ps2 & " " & Ccode & " 2 5 1 5 0 0 """ & Left(MTxt + Space(16), 16) & Left(oname & Space(16), 16) & """", ps2, "cmd")
                                    End If
                                End If
                        End Select
                    Case "UC"
                        Src_Dev = src
                End Select
                ' Val on "0" plus the last three characters gives the event number. RI005 gives 5
                ' and fires the camera, while RO018 gives 18 and does not.
                Select Case Val("0" + Right(e, 3))
                    Case 3 To 17, 26 To 43
                        Trigger_Camera(src)
                End Select
            Case "IO", "II"
                Deva = Left("" & r_device("devices", src, "Description"), 250)
                Select Case e
                    Case "IO002", "IO008", "IO009", "IO044"
                        Trigger_Camera(src)
                        ' These output events look up the control point entry for src in
                        ' ControlPoint plus Driver_ID .ini. With no Command, nothing is sent.
                        ctext = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Command")
                        If ctext <> "" Then
                            ' Repeat count and OFF time are sent one higher than stored, while ON
                            ' time is sent as stored.
                            cid = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Repeat_Count")) + 1
                            dc = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "ON_Time")
                            details = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "OFF_Time")) + 1
                            ' Address is read first, then Address1 up to Address512, stopping at
                            ' the first missing numbered key.
                            For Ps = 0 To 512
                                emcnt = ""
                                If Ps = 0 Then
                                    emcnt = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address")
                                Else
                                    emcnt = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", src, "Address" & Ps)
                                    If emcnt = "" Then Exit For
                                End If
                                If emcnt <> "" Then
                                    ' Each address is split at its dots into driver, node and
                                    ' zone, and the three characters after the first capital O
                                    ' give the output. The point number is the zone times 16 plus
                                    ' that output. With driver 4, node 2, zone 3 and output digits
                                    ' 05, the point is 3*16+5 = 53, sent as command 307 to driver
                                    ' 4's folder.
                                    Co = InStr(emcnt, ".")
                                    drv_no = Val("0" & Left(emcnt, Co - 1))
                                    Ds = InStr(Co + 1, emcnt, ".")
                                    Xn = Mid(emcnt, Co + 1, Math.Abs(Ds - (Co + 1)))
                                    Co = InStr(Ds + 1, emcnt, ".")
                                    s_zone = Mid(emcnt, Ds + 1, Math.Abs(Co - (Ds + 1)))
                                    Co = InStr(emcnt, "O")
                                    ef = Val("0" & Mid(emcnt, Co + 1, 3))
                                    emcnt = Val("0" & s_zone) * 16 + ef
                                    drv_path = RemotePath & "\Drivers\" & drv_no
                                    PEL.DynScrn_Req(drv_path, "307 " & Xn & " " & emcnt & " " & ctext & " " & dc & " " & details & " " & cid)
                                End If
                            Next Ps
                        End If
                End Select
            Case "OO"
                Deva = Left("" & r_device("devices", src, "Description"), 250)
            Case "DO"
                Deva = Left("" & r_device("Sub_Controllers", src, "Description"), 250)
            Case "PO"
                Deva = Left("" & r_device("Controllers", src, "Description"), 250)
                Select Case e
                    ' Power events run, outside standalone mode, each macro triggered by this
                    ' event on this controller whose time schedule Chk_Time accepts. Single quotes
                    ' in the values are doubled for the SQL text.
                    Case "PO001", "PO002", "PO003"
                        If StandAlone_Mode = 0 Then
                            sx = New ADODB.Recordset
                            sx.ActiveConnection = DB_Hardware
                            sx.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                            sx.LockType = ADODB.LockTypeEnum.adLockOptimistic
                            sx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            sx.Open(TSQL("select macro_id,time_schedule from triggers where event_id = '" & Replace(e, "'", "''") & "' and controller_address = '" & Replace(src, "'", "''") & "'"))
                            ' gbl_errnum is cleared before the loop and checked on every row, so a
                            ' nonzero value set while a macro runs stops the remaining rows.
                            gbl_errnum = 0
                            Do Until sx.EOF
                                If gbl_errnum > 0 Then Exit Do
                                Sch_id = sx.Fields("time_schedule").Value
                                mac_id = sx.Fields("macro_id").Value
                                If Chk_Time(Sch_id) Then Execute_SysMacro(mac_id, src)
                                sx.MoveNext()
                            Loop
                            sx.Close()
                        End If
                End Select
            Case "HS"
                Deva = Left("" & r_driver("drivers", src, "Description"), 250)
                ' An empty driver description falls back to the machine name in capitals. HS003
                ' takes its name from cinfo; other HS events report the driver name with the
                ' application's major.minor.revision version.
                If Deva = "" Then Deva = UCase(ComputerName)
                Select Case e
                    Case "HS003"
                        oname = cinfo
                    Case Else
                        oname = Driver_Name & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
                End Select
            Case "TS"
                Deva = Left("" & r_device("Controllers", src, "Description"), 250)
                ' Regn is still 0 at this point, so the region always comes from src and is also
                ' passed on to the logging calls.
                If Regn = 0 Then Regn = IS2_Lib.Region_Return(src)
                oname = Left("" & r_timesched(Val("0" & c), Regn), 250)
                ' For TS001, details becomes src with its first dot turned into a dash. wg is the
                ' secured-area string for node Xn, left-padded with zeros to 64 characters.
                Select Case Val("0" & Right(e, 3))
                    Case 1
                        details = src
                        wg = Right(StrDup(64, "0") & IS2_Lib.GetSecuredAreas(Driver_ID, Val("0" & Xn)), 64)
                        Mid(details, InStr(details, "."), 1) = "-"
                End Select
            Case "SE"
                Deva = Left("" & r_device("devices", src, "Description"), 250)
                If Deva = "" Then Deva = UCase(ComputerName)
            Case Else
        End Select

        ' Data_Error is cleared at the start. If it has been set during the lookups above, the
        ' routine ends before mail and logging.
        If Data_Error = True Then Exit Sub

        e_to = "" : e_from = "" : e_body = "" : e_subj = ""

        e_to = r_event_desc(e, "Email")
        ' An event whose Email field is empty or 999 sends no mail. Otherwise the address needs a
        ' dot and more than five characters. And-ing InStr with the Boolean works because True is
        ' -1, so any dot position stays nonzero.
        Select Case e_to
            Case "", "999"
            Case Else
                If InStr(e_to, ".") And Len(e_to) > 5 Then
                    ' Real line breaks are removed, and ~vbcrlf~ marks the line ends instead, so
                    ' each value is written as a single line of the profile file.
                    data_id = Replace(data_id, Chr(13), "")
                    data_id = Replace(data_id, Chr(10), "")
                    e_from = IS2_Lib.readsys2("EMail", "From")
                    e_subj = MTxt & ":  " & Deva
                    e_body = "Date:  " & data_id & "~vbcrlf~"
                    e_body = e_body & "Address:  " & src & "- " & Deva & "~vbcrlf~"
                    e_body = e_body & "Event:  " & MTxt & "~vbcrlf~"
                    If oname <> "" Then e_body = e_body & "Name:  " & oname & "~vbcrlf~"
                    msgx = r_event_desc(e, "Alarm_Message")
                    If msgx <> "" Then e_body = e_body & "Message:  " & msgx
                    e_body = Replace(Replace(e_body, Chr(13), ""), Chr(10), "")
                    e_subj = Replace(Replace(e_subj, Chr(13), ""), Chr(10), "")
                    ' The mail request goes to a file under RemotePath named from the computer
                    ' name and IS2_Lib.lastmod. Command, To, Subject and Body are written to
                    ' section OS, then is2_shell is started hidden with that file name.
                    dc = ComputerName & "_email" & IS2_Lib.lastmod & ".IS2"
                    rv = WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & dc)
                    rv = WritePrivateProfileString("OS", "To", e_to, RemotePath & "\" & dc)
                    rv = WritePrivateProfileString("OS", "Subject", e_subj, RemotePath & "\" & dc)
                    rv = WritePrivateProfileString("OS", "Body", e_body, RemotePath & "\" & dc)
                    rv = Shell(RemotePath & "\is2_shell " & dc, AppWinStyle.Hide)
                End If
        End Select

        ' lt selects the outputs: 1 to 99 gives the alarm log, 101 display only, 102 the event
        ' log, 103 the event log and display, 111 to 208 the alarm log and display, and 999 an
        ' error note. 0 and any other value produce none.
        Select Case lt
            Case 0
            Case 1 To 99
                II_LogAlarm(dot2, tme, src, lt, hr, Dp, e, MTxt, Regn, h, c, Deva, oname, A)
            Case 101
                II_DisplayEvent(MTxt, Regn, tme, e, src, oname, srceee, Deva, c)
            Case 102
                II_LogEvent(tme, src, lt, hr, Dp, e, MTxt, Regn, h, c, Deva, oname, A)
            Case 103
                II_LogEvent(tme, src, lt, hr, Dp, e, MTxt, Regn, h, c, Deva, oname, A)
                II_DisplayEvent(MTxt, Regn, tme, e, src, oname, srceee, Deva, c)
            Case 111 To 208
                II_LogAlarm(dot2, tme, src, lt, hr, Dp, e, MTxt, Regn, h, c, Deva, oname, A)
                II_DisplayEvent(MTxt, Regn, tme, e, src, oname, srceee, Deva, c)
            Case 999
                err_Log("Data Error occured in I_Logevent case 999")
        End Select

        Exit Sub

' The handler reports the error together with the call's arguments. With ec_data empty, execution
' resumes after the failing statement, so a failed lookup leaves its variable as it was and
' processing continues. With ec_data set, only error 57097 resumes; any other error ends the
' routine with an error-log entry.
err_I_logevent:
        errName = "err_I_logevent"
        If e1 = True Then FileClose(fnum)
        show_err(errName & ":  " & Err.Description)
        Add_List("Fields:  " & ddt & "," & src & "," & e & "," & c & "," & lt & "," & cinfo)
        If ec_data <> "" Then
            Select Case Err.Number
                Case 57097
                    Resume Next
            End Select
            err_Log("Data Error occured in I_Logevent error handler")
        Else
            Resume Next
        End If

    End Sub

End Module
