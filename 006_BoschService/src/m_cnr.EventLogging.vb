' Records one panel event from its separate fields. It normalises the event time into display, SQL
' and local forms, looks up descriptions, and for some events updates the in-memory Controller
' status strings or fires trigger macros. It can drop an e-mail command file for is2_shell, and
' finally hands the prepared values to the event-log, alarm-log and display writers chosen by the
' log type. State is shared through module globals: Data_Error, the Controller array and the
' ZULU_Time, UK_Date, SQL_Server and StandAlone_Mode settings. II_DisplayEvent turns those values
' into one tab-separated display record.
Imports System.Math
Imports ADODB

Partial Module m_cnr

    ''' <summary>
    ''' log event into host with all fields as separate variables
    ''' </summary>
    ''' <param name="ddt">date time of panel event</param>
    ''' <param name="src">panel.dev.cpt of device affected or 0 for system panel</param>
    ''' <param name="e">event ident (2 alphas followed by 3 numerics)</param>
    ''' <param name="c">Class (numeric)</param>
    ''' <param name="lt">Log Type: 0=No log 1-99=Event and Alarm log 101,103=Event log and display 102=Event log only 111-208=Event, Alarm log and display 999=Data error</param>
    ''' <param name="cinfo">From Client Application: Disp_Device:Name Field, optionally -  Off_Line Panel App Log</param>
    Public Sub I_logevent(ByVal ddt As String, ByRef src As String, ByVal e As String, ByVal c As String, Optional ByRef lt As Short = 0, Optional ByVal cinfo As String = "")

        ' Any runtime error jumps to the handler at the end, which logs the fields and normally
        ' resumes after the failing statement.
        On Error GoTo err_I_logevent

        ' dim variables
        Dim n, m As Short
        Dim i As Short
        Dim t As Double
        Dim ty, tt, Old_Email, ds As String
        Dim Email_Cmd As String
        Dim rec_event As Recordset
        Dim Post2 As String = ""
        Dim RegRet As Short
        Dim LB, RP As Short
        Dim Unit_ID As String
        Dim DK As String
        Dim AA As Boolean
        Dim ED As String = ""
        Dim SS As String = ""
        Dim TM As String = ""
        Dim Device As String = ""
        Dim Loc As String = ""
        Dim LocEV As String = ""
        Dim SQL_Date As String = ""
        Dim parts() As String
        Dim SQL_Email_Address, SQL_Email_Subject, SQL_Email_Body, SQL_Email_Message As String
        Dim RealPort As Double

        ' Cleared on entry so that a Data_Error set later during this call (checked before
        ' e-mailing and logging) reflects only this event.
        Data_Error = False

        ds = ddt
        'Convert date/time string to MMDDYYYY hh:mm:ss and hhmm (military time)

        Trace.WriteLine("I_LogEvent(" & lt & "):  " & ddt & ";" & src & ";" & e & ";" & c & ";" & cinfo)

        RegRet = 0
        C1 = ""
        C2 = ""
        ' Unit_ID defaults to the bare driver ID; non-HS001/HS002 events extend it below.
        Unit_ID = CStr(Driver_ID)

        If e = "HS001" Or e = "HS002" Then
        Else
            ' For src "1.5.3" LB is 2 and RP is 4, so DK is "5" and Unit_ID becomes driver ID &
            ' ".5". With no second dot RP is 0, and Abs turns the length into LB+1 characters
            ' after the first dot.
            LB = InStr(src, ".", CompareMethod.Binary)
            RP = InStr(LB + 1, src, ".", CompareMethod.Binary)
            DK = Mid(src, LB + 1, Abs(RP - (LB + 1)))
            Unit_ID = CStr(Driver_ID) & "." & DK
        End If

        ' get event descriptions
        Select Case e
            ' For these three events the description comes from the caller's cinfo instead of the
            ' event table.
            Case "RO018", "RO017", "RO050"
                ED = cinfo
            Case Else
                ' Table descriptions are cut to 50 characters; the "" & guards against a Nothing
                ' result.
                ED = "" & res_event_desc(e)      ' event desc
                ED = Left(ED, 50)
        End Select

        ' format time and date strings
        If ds = "0" Or ds = "" Then
            ' No usable timestamp was passed, so the clock is used. Here Loc is "HHmm" without
            ' seconds, unlike the "HHmm.ss" built from a passed string.
            If ZULU_Time = 0 Then
                Dim NowDT As Date = Now
                TM = NowDT.ToString("HH:mm:ss")
                Loc = NowDT.ToString("HHmm")
                Loc = Replace(Loc, ",", ".")
                tt = NowDT.ToString("MMddyyyy")
                ds = NowDT.ToString("MMM dd, yyyy") & "  " & TM
            Else
                ' With ZULU_Time set, the offset from Get_GMT is subtracted in seconds from local
                ' time.
                GMT = Get_GMT()
                Dim NowDT As Date = DateAdd(DateInterval.Second, -GMT, Now)
                TM = NowDT.ToString("HH:mm:ss")
                Loc = Replace(NowDT.ToString("HHmm"), ",", ".")
                tt = NowDT.ToString("MMddyyyy")
                ds = NowDT.ToString("MMM dd, yyyy") & "  " & TM
            End If
        Else
            ' Expects single-space parts "Mmm DD, YYYY hh:mm:ss". Left(parts(1),2) drops the
            ' comma, so tt becomes DDYYYY and gets the month digits prefixed below to form
            ' MMDDYYYY. A time of "12:34:56" gives Loc "1234.56".
            parts = Split(ds, " ")
            tt = Left(parts(1), 2) & parts(2)
            TM = Left(parts(3), 8)
            Loc = Left(TM, 2) & Mid(TM, 4, 2) & "." & Right(TM, 2)
            Select Case parts(0)
                Case "Jan"
                    tt = "01" & tt
                Case "Feb"
                    tt = "02" & tt
                Case "Mar"
                    tt = "03" & tt
                Case "Apr"
                    tt = "04" & tt
                Case "May"
                    tt = "05" & tt
                Case "Jun"
                    tt = "06" & tt
                Case "Jul"
                    tt = "07" & tt
                Case "Aug"
                    tt = "08" & tt
                Case "Sep"
                    tt = "09" & tt
                Case "Oct"
                    tt = "10" & tt
                Case "Nov"
                    tt = "11" & tt
                Case "Dec"
                    tt = "12" & tt
            End Select
        End If

        ' Reorders MMDDYYYY to YYYYMMDD for database use. UK_Date 1 turns tt into DDMMYYYY, 2 into
        ' YYYYMMDD, and any other value leaves MMDDYYYY.
        SQL_Date = Right(tt, 4) & Left(tt, 2) & Mid(tt, 3, 2)
        Select Case UK_Date
            Case 1
                tt = Mid(tt, 3, 2) & Left(tt, 2) & Right(tt, 4)
            Case 2
                tt = SQL_Date
        End Select

        ' Access needs #yyyy-mm-dd# literals, while SQL Server takes quoted 'yyyymmdd'. LocEV
        ' holds the date only and SQL_Date holds date plus time.
        If SQL_Server = 0 Then 'Access Database
            LocEV = "#" & Left(SQL_Date, 4) & "-" & Mid(SQL_Date, 5, 2) & "-" & Right(SQL_Date, 2) & "#"
            SQL_Date = "#" & Left(SQL_Date, 4) & "-" & Mid(SQL_Date, 5, 2) & "-" & Right(SQL_Date, 2) & " " & TM & "#"
        Else 'SQL Database
            LocEV = "'" & SQL_Date & "'"
            SQL_Date = "'" & SQL_Date & " " & TM & "'"
        End If

        ' start evaluating each location
        'ty all types, system, panel, device
        ty = ""
        ' Device is looked up only when src has a second dot after the first, i.e. a panel.device
        ' form. n keeps that dot's position and is later passed to II_LogAlarm.
        i = InStr(src, ".", CompareMethod.Binary) + 1
        n = InStr(i, src, ".", CompareMethod.Binary)
        Device = ""
        If i < n Then
            Device = r_device("devices", src, "Device")
        End If
        ' The two-letter prefix of the event ID selects which table supplies the location
        ' description SS and what side actions run.
        Select Case Left(e, 2)
            Case "DO"
                SS = Left(r_device("Sub_Controllers", src, "Description") & "", 250)
            Case "PO"
                SS = Left(r_device("Controllers", src, "Description") & "", 250)
                Select Case e
                    Case "PO001", "PO002", "PO003"
                        ' Trigger macros run only outside standalone mode. The rows are the
                        ' triggers configured for this exact event and controller address.
                        If StandAlone_Mode = 0 Then
                            rec_event = New ADODB.Recordset
                            rec_event.ActiveConnection = DB_Hardware
                            rec_event.CursorType = 0
                            rec_event.LockType = 3
                            rec_event.CursorLocation = 3
                            rec_event.Open(IS2_Lib.TSQL("select macro_id,time_schedule from triggers where event_id = '" & Replace(e, "'", "''") & "' and controller_address = '" & Replace(src, "'", "''") & "'"))
                            ' Reset before the loop so a positive gbl_errnum appearing during any
                            ' pass ends the loop early.
                            gbl_errnum = 0
                            Do While rec_event.EOF = False
                                If gbl_errnum > 0 Then
                                    Exit Do
                                End If
                                Dim ts1 As Short = rec_event.Fields("time_schedule").Value
                                Dim Macro_ID1 As Short = rec_event.Fields("macro_id").Value
                                ' A macro fires only when its time schedule is active by Chk_Time
                                ' and both the macro and schedule IDs are positive.
                                If Chk_Time(ts1) = True Then
                                    If (Macro_ID1 > 0 And ts1 > 0) Then
                                        'fire the macro
                                        Execute_SysMacro(Macro_ID1, src)
                                    End If
                                End If
                                rec_event.MoveNext()
                            Loop
                            rec_event.Close()
                        End If
                    Case Else

                End Select

            Case "HS"
                SS = Left(r_driver("drivers", src, "Description") & "", 250)
                If SS = "" Then
                    SS = UCase(ComputerName)
                End If
                Select Case e
                    Case "HS003"
                        ty = cinfo
                    Case Else
                        ' For HS events other than HS003, the name field carries the driver name
                        ' and major.minor.revision version.
                        ty = Driver_Name & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
                End Select
            Case "SE"
                SS = Left(r_device("devices", src, "Description") & "", 250)
                If SS = "" Then
                    SS = UCase(ComputerName)
                End If
            Case "BH"
                ' Looked up here so the e-mail step can reuse the region instead of asking again.
                RegRet = Region_Return(src)
                'If notes are passed then use the notes as the description
                If InStr(cinfo, "=") Then
                    ty = cinfo
                End If
                If InStr(src, "R") Or InStr(src, "O") Or InStr(src, "I") Then
                    SS = Clean_Str(Left(r_device("devices", src, "Description") & "", 250))
                    parts = Split(src, ".")
                    If InStr(src, "O") Then
                        Select Case Val(Right(e, 3))
                            Case 40
                                ' For src "1.2.3.O5", parts(1) is "2" and Mid(parts(3),2) is "5",
                                ' so character 5 of controller 2's Output_Status becomes 1 on
                                ' event 40 and 0 on event 44.
                                Mid(Controller(Val("0" & parts(1))).Output_Status, Val("0" & Mid(parts(3), 2)), 1) = 1
                            Case 44
                                Mid(Controller(Val("0" & parts(1))).Output_Status, Val("0" & Mid(parts(3), 2)), 1) = 0
                        End Select
                    End If
                    If InStr(src, "I") Then
                        ' Padding with "000" and prefixing "0" keeps Val working on short or empty
                        ' IDs. The number picks the status digit written at the input's position.
                        Select Case Val("0" & Right("000" & e, 3))
                            Case 13, 14, 19, 20, 21, 22, 144, 154, 215, 219, 236, 238, 240, 264
                                Mid(Controller(Val("0" & parts(1))).Input_Status, Val("0" & Mid(parts(3), 2)), 1) = 1  'Security
                            Case 15, 23, 27, 28, 127, 145, 217, 221 'Smoke Detector
                                Mid(Controller(Val("0" & parts(1))).Input_Status, Val("0" & Mid(parts(3), 2)), 1) = 4
                            Case 17, 18, 25, 30, 35, 128, 146, 153, 197, 216, 218, 220, 225, 237, 239, 241, 265 'Door Ajar
                                Mid(Controller(Val("0" & parts(1))).Input_Status, Val("0" & Mid(parts(3), 2)), 1) = 3
                            Case 8 To 10, 29, 133, 196, 224
                                Mid(Controller(Val("0" & parts(1))).Input_Status, Val("0" & Mid(parts(3), 2)), 1) = 2 'Tamper
                        End Select
                    End If
                Else
                    ' ty holds cinfo only when cinfo contained "=", so the area number must come
                    ' from the caller's notes.
                    SS = Clean_Str(Left(r_device("Controllers", src, "Description") & "", 250))
                    ' The two characters after "Area=" are read as the area number, e.g.
                    ' "Area=03" gives 3. Otherwise i stays 0.
                    i = InStr(ty, "Area=")
                    If i Then i = Val("0" & Mid(ty, i + 5, 2))
                    parts = Split(src, ".")
                    ' Area events 61-63 set the area's status digit to 4; 64-69 and 120-123 set it
                    ' to 1.
                    Select Case Val("0" & Right("000" & e, 3))
                        Case 61 To 63
                            Mid(Controller(Val("0" & parts(1))).Areas_Status, i, 1) = 4
                        Case 64 To 69
                            Mid(Controller(Val("0" & parts(1))).Areas_Status, i, 1) = 1
                        Case 120 To 123
                            Mid(Controller(Val("0" & parts(1))).Areas_Status, i, 1) = 1
                    End Select
                End If
        End Select

        ' Returns before e-mailing or logging if Data_Error has become set since entry.
        If Data_Error Then Exit Sub

        SQL_Email_Address = ""
        SQL_Email_Body = ""
        SQL_Email_Subject = ""

        SQL_Email_Address = r_event_desc(e, "Email")
        ' A blank or "999" address means no e-mail. Otherwise it must contain a dot and be longer
        ' than five characters.
        If SQL_Email_Address = "" Or SQL_Email_Address = "999" Then
        ElseIf InStr(SQL_Email_Address, ".") And Len(SQL_Email_Address) > 5 Then
            ' Stripping quotes, hyphens and # reduces both Access and SQL Server forms to
            ' "YYYYMMDD hh:mm:ss".
            ds = Replace(SQL_Date, "'", "")
            ds = Replace(ds, "-", "")
            ds = Replace(ds, "#", "")
            ' The month digits are parsed inside a placeholder date only to get the "MMM"
            ' abbreviation, giving "Mmm DD, YYYY  hh:mm:ss".
            ds = Format(Date.Parse(Mid(ds, 5, 2) & "/" & Mid(ds, 5, 2) & "/2019"), "MMM") & " " & Mid(ds, 7, 2) & ", " & Left(ds, 4) & "  " & Right(ds, 8)

            Old_Email = IS2_Lib.ReadSys1("EMail", "From")

            SQL_Email_Subject = ED & ": " & SS
            ' Lines are separated by "~vbcrlf~" markers instead of real line breaks, keeping the
            ' body on one line in the command file.
            SQL_Email_Body = "<b>Date:</b> " & ds & "~vbcrlf~"
            ' Only BH events have looked up the region so far; others look it up here.
            If RegRet = 0 Then RegRet = IS2_Lib.Region_Return(src)
            If RegRet > 0 Then
                SQL_Email_Body = SQL_Email_Body & "<b>Controller Group " & RegRet & ":</b> " & RegDesc(RegRet) & "~vbcrlf~"
            End If
            SQL_Email_Body = SQL_Email_Body & "<b>Address:</b> " & src & "~vbcrlf~"
            SQL_Email_Body = SQL_Email_Body & "<b>Where:</b> " & SS & "~vbcrlf~"
            SQL_Email_Body = SQL_Email_Body & "<b>Event:</b> " & ED & "~vbcrlf~"
            If ty <> "" Then
                SQL_Email_Body = SQL_Email_Body & "<b>Name:</b> " & ty & "~vbcrlf~"
            End If
            SQL_Email_Message = ""
            SQL_Email_Message = r_event_desc(e, "Alarm_Message")
            If SQL_Email_Message <> "" Then
                SQL_Email_Body = SQL_Email_Body & "<b>Message:</b> " & SQL_Email_Message & "~vbcrlf~"
            End If

            ' Each e-mail gets its own command file named from the computer name and
            ' IS2_Lib.lastmod. The four OS keys are written before is2_shell is started hidden
            ' with that file name.
            Email_Cmd = ComputerName & "_email" & IS2_Lib.lastmod() & ".IS2"
            t = WritePrivateProfileStringIS("OS", "Command", "EMail", RemotePath & "\" & Email_Cmd)
            t = WritePrivateProfileStringIS("OS", "To", SQL_Email_Address, RemotePath & "\" & Email_Cmd)
            t = WritePrivateProfileStringIS("OS", "Subject", SQL_Email_Subject, RemotePath & "\" & Email_Cmd)
            t = WritePrivateProfileStringIS("OS", "Body", SQL_Email_Body, RemotePath & "\" & Email_Cmd)
            RealPort = Shell(RemotePath & "\is2_shell " & Email_Cmd, AppWinStyle.Hide)
        End If

        ' Log types 101 and 103 act alike. Values outside the listed cases (such as 100 or
        ' 209-998) log nothing.
        Select Case lt
            Case 0
            Case 1 To 99
                II_LogEvent(TM, src, lt, Loc, Device, e, ED, RegRet, Unit_ID, c, SS, ty, LocEV)
                II_LogAlarm(n, TM, src, lt, Loc, Device, e, ED, RegRet, Unit_ID, c, SS, ty, LocEV)
            Case 101
                II_LogEvent(TM, src, lt, Loc, Device, e, ED, RegRet, Unit_ID, c, SS, ty, LocEV)
                II_DisplayEvent(ED, RegRet, TM, e, src, ty, SQL_Date, SS, c)
            Case 102
                II_LogEvent(TM, src, lt, Loc, Device, e, ED, RegRet, Unit_ID, c, SS, ty, LocEV)
            Case 103
                II_LogEvent(TM, src, lt, Loc, Device, e, ED, RegRet, Unit_ID, c, SS, ty, LocEV)
                II_DisplayEvent(ED, RegRet, TM, e, src, ty, SQL_Date, SS, c)
            Case 111 To 208
                II_LogEvent(TM, src, lt, Loc, Device, e, ED, RegRet, Unit_ID, c, SS, ty, LocEV)
                II_LogAlarm(n, TM, src, lt, Loc, Device, e, ED, RegRet, Unit_ID, c, SS, ty, LocEV)
                II_DisplayEvent(ED, RegRet, TM, e, src, ty, SQL_Date, SS, c)
            Case 999
                err_Log("Data Error occured in I_Logevent case 999")
        End Select
        Exit Sub


' Post2 is empty here, so after reporting the fields the handler resumes at the statement after
' the one that failed.
err_I_logevent:
        errName = "err_I_logevent"
        If AA Then
            FileClose(m)
        End If
        show_err(errName & ":  " & Err.Description)
        Add_List("Fields:  " & ddt & "," & src & "," & e & "," & c & "," & CStr(lt) & "," & cinfo)
        If Post2 <> "" Then
            Select Case Err.Number
                Case 57097
                    Resume Next
            End Select
            err_Log("Data Error occured in I_Logevent error handler")
        Else
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Builds one tab-separated display line for an event and writes it through
    ''' IS2_Lib.Write_EventAlarm with mode 2. Errors are ignored statement by statement.
    ''' </summary>
    Public Sub II_DisplayEvent(ByVal ED As String, ByVal RegRet As Short, ByVal t As String, ByVal e As String, ByVal src As String, ByVal n As String, ByVal SQLd As String, ByVal ad As String, ByVal c As String)

        'Writes event/alarm to Event/Alarm file
        On Error Resume Next

        Dim DT As String
        Dim regds As String
        Dim ds As String
        Dim devn As String


        ED = RTrim(LTrim(ED))

        ' evaluate region
        If RegRet = 0 And InStr(src, ".", CompareMethod.Binary) > 0 Then
            RegRet = Region_Return(src)
        End If
        ds = Left(ad, 50)
        devn = Left(n, 50)

        If RegRet > 0 Then
            regds = RegDesc(RegRet)
        Else
            regds = ""
        End If

        ' Field order is SQL date, time, region description, address, location (50 chars), the
        ' ";~~^EVENT^~~;" marker, name (50 chars), class, a blank, and the event ID left-padded
        ' with zeros to five characters, e.g. "AB1" becomes "00AB1".
        DT = SQLd & vbTab & t & vbTab & regds & vbTab & src & vbTab & ds & vbTab & ";~~^EVENT^~~;" & vbTab & devn & vbTab & c & vbTab & " " & vbTab & Right("00000" & e, 5)

        ' Removing CR, LF and null characters keeps the record on a single line.
        DT = Replace(DT, vbLf, "")
        DT = Replace(DT, vbCr, "")
        DT = Replace(DT, vbNullChar, "")

        ' Nothing is written when Data_Error has been set for this event.
        If Not Data_Error Then
            IS2_Lib.Write_EventAlarm(DT, 2)
        End If

    End Sub

End Module
