Imports ADODB
Imports KeySystemsInterface.Utilities
Imports KeySystemsInterface.SharedVars
Imports KeySystemsInterface.FIFO


''' <summary>
''' Holds lookups against the DB_Access, DB_Hardware and DB_Events connections, plus one reader for
''' INI-style files. Each database function opens its own client-side recordset, reads at most one
''' row, closes it, and returns an empty string or zero when no row matches.
''' </summary>
Module m_data
    ''' <summary>
    ''' Returns the region of the PERSONNEL row whose id equals CrdID. It returns 0 when no row
    ''' matches, in standalone mode, or when a step fails, because On Error Resume Next skips
    ''' failing statements.
    ''' </summary>
    Function r_Region(ByVal CrdID As Double) As Short
        '*****************************************************
        On Error Resume Next
        Dim R As Short
        Dim rs As Recordset
        Dim t As String
        R = 0
        ' Exit Function here returns the Short default of 0, because the result has not been
        ' assigned yet.
        If StandAlone_Mode Then Exit Function
        rs = New Recordset
        rs.ActiveConnection = DB_Access
        rs.CursorType = CursorTypeEnum.adOpenDynamic
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        t = IS2_Lib.TSQL("select top 1 region from PERSONNEL where id = " & CrdID)
        rs.Open(t, , , ,)
        If Not rs.EOF Then
            R = rs.Fields("region").Value
        Else
            R = 0

        End If
        rs.Close()
        rs = Nothing
        ' The result is assigned only here, so every earlier exit leaves 0.
        r_Region = R
        '********************************************************
    End Function





    ''' <summary>
    ''' Maps a credential number to its credentials.record_id, which R_Card and r_card2 then use as
    ''' the PERSONNEL id. It returns 0 when no credential matches.
    ''' </summary>
    Function r_CredID(ByVal cn As String) As Double
        '********************************************************************
        Dim rs As Recordset
        Dim t As String
        On Error GoTo err_r_CredID
        rs = New Recordset
        rs.ActiveConnection = DB_Access
        rs.CursorType = CursorTypeEnum.adOpenDynamic
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        ' Single quotes are doubled so that a credential number containing an apostrophe stays
        ' inside the string literal.
        t = IS2_Lib.TSQL("select top 1 record_id from credentials where credential_number = '" & Replace(cn, "'", "''") & "'")
        rs.Open(t,)
        If Not rs.EOF Then
            r_CredID = rs.Fields("record_id").Value
        Else
            r_CredID = 0
        End If
        rs.Close()
        rs = Nothing
        Exit Function

' Errors are reported through show_err, and execution resumes at the statement after the one that
' failed, so the function returns whatever value had been set.
err_r_CredID:
        errName = "err_r_CredID"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function

    '*****************************************************************************
    Function R_Card(ByVal cn As String, ByVal fld As String, Optional ByVal evt As String = "", Optional ByVal dt As String = "") As String
        '*****************************************************************************
        Dim Tc, tc2 As Recordset
        Dim cid As String
        Dim t As String
        Dim am As String
        Dim ps As String
        Dim re As String
        Dim stl As Short
        Dim ai As Double
        Dim dev, sa As Short
        Dim fn, ln As String


        R_Card = ""
        If StandAlone_Mode Then Exit Function
        On Error GoTo err_R_Card
        re = ""

        am = ""
        cid = ""
        t = ""
        ps = ""
        ' PID is cleared first so that callers never see the previous card's id when the lookup
        ' fails.
        PID = 0
        ' Prefixing "0" lets Val handle empty or non-numeric text. An empty cn gives Val("0") = 0
        ' and returns an empty string, while "123" gives Val("0123") = 123.
        If Val("0" & cn) = 0 Then
            R_Card = ""
            Exit Function
        End If
        If Val("0" & cn) > 0 Then
            Tc = New Recordset
            Tc.ActiveConnection = DB_Access
            Tc.CursorType = CursorTypeEnum.adOpenDynamic
            Tc.LockType = LockTypeEnum.adLockOptimistic
            Tc.CursorLocation = CursorLocationEnum.adUseClient
            ' The card number is first mapped through r_CredID. An unknown credential yields id 0,
            ' which normally finds no row and gives "Not in Database".
            t = IS2_Lib.TSQL("select top 1 id,first_name, last_name,ai_id from PERSONNEL where id = " & r_CredID(cn))
            Tc.Open(t)
            If Not Tc.EOF Then
                ' Prefixing an empty string turns a Null column into empty text before the name is
                ' built.
                fn = "" & Tc.Fields("first_name").Value
                ln = "" & Tc.Fields("last_name").Value
                ' The space is added only when both parts exist: first "A" and last "B" give "A
                ' B", while first "A" with an empty last name gives "A".
                If fn <> "" And ln <> "" Then
                    re = fn & " " & ln
                Else
                    re = fn & ln
                End If
                ' Semicolons are stripped, and the name is cut to 50 characters before it is
                ' returned.
                re = Replace(re, ";", "")
                R_Card = Left(re, 50)
                EventSequence = cn
                PID = Val("0" & Tc.Fields("ID").Value)
                ' For this list of event codes, the person's last_reader is set to Padr and
                ' last_used to dt. dt is inserted without quotes, so the caller must pass it
                ' already formatted as a SQL value.
                Select Case evt
                    Case "RO001", "RO002", "RO020", "RO021", "RO022", "RO023", "RO024", "RO025", "RO044", "RO045", "RO071", "RO074", "RO075"
                        t = IS2_Lib.TSQL("update Personnel set [last_reader] = '" & Padr & "' where id = " & PID)
                        DB_Access.Execute(t)
                        t = IS2_Lib.TSQL("update Personnel set [last_used] = " & dt & " where id = " & PID)
                        DB_Access.Execute(t)
                End Select

                ' A narrower subset of codes also sends alarm-integration disarm commands, but
                ' only when the person's ai_id is nonzero.
                Select Case evt
                    Case "RO001", "RO002", "RO024", "RO025", "RO074", "RO075"
                        ai = Val("0" & Tc.Fields("ai_id").Value)
                        If ai > 0 Then
                            tc2 = New Recordset
                            tc2.ActiveConnection = DB_Access
                            tc2.CursorType = CursorTypeEnum.adOpenDynamic
                            tc2.LockType = LockTypeEnum.adLockOptimistic
                            tc2.CursorLocation = CursorLocationEnum.adUseClient
                            ' The integration row must match both the person's AI_ID and the
                            ' current reader Padr.
                            t = IS2_Lib.TSQL("select top 1 Controller_Address,Disarm_Areas from alarm_integration where AI_ID = " & ai & " and reader = '" & Padr & "'")
                            tc2.Open(t)
                            If Not tc2.EOF Then
                                cid = "" & tc2.Fields("controller_address").Value
                                ' controller_address is split at its first dot into a driver
                                ' number and a sub-address. A nonzero InStr means a dot was found;
                                ' without one, nothing is sent.
                                stl = InStr(cid, ".")
                                If stl Then
                                    dev = Val("0" & Left(cid, stl - 1))
                                    sa = Val("0" & Mid(cid, stl + 1))
                                    am = "" & tc2.Fields("disarm_areas").Value
                                    If am <> "" Then
                                        ' disarm_areas is scanned right to left, so the rightmost
                                        ' character is area 1. For "0101", commands are sent for
                                        ' areas 01 and 03. stl is reused here as the loop counter.
                                        For stl = 1 To Len(am)
                                            If Mid(am, Len(am) - (stl - 1), 1) = "1" Then
                                                ' With controller_address "4.7" and area 3, the
                                                ' request goes to RemotePath\Drivers\4 with the text
                                                ' "001 007 !O03,". The sub-address is padded to
                                                ' three digits and the area to two.
                                                IS2_Lib.DynScrn_Req(RemotePath & "\Drivers\" & dev, "001 " & Right("000" & sa, 3) & " !O" & Right("00" & stl, 2) & ",", "")
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            tc2.Close()
                            tc2 = Nothing
                        End If
                End Select


            Else
                ' A numeric card with no PERSONNEL row returns this text rather than an empty
                ' string.
                R_Card = "Not in Database"
                PID = 0

            End If

            Tc.Close()

            Tc = Nothing
            Exit Function
        Else
            R_Card = "Not in Database"
            PID = 0
            Exit Function

        End If
' Failures are reported through show_err, and execution resumes after the failing statement.
err_R_Card:
        errName = "err_R_Card"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function
    '*****************************************************************************
    Function Region_Return(ByVal adr As String) As Integer
        '*****************************************************************************
        Dim ar() As String
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        Region_Return = 0
        ar = Split(adr, ".")
        ' A UBound below 1 means there was no dot, so ar(1) would not exist.
        If UBound(ar) < 1 Then Exit Function
        Tc = New Recordset
        Tc.ActiveConnection = DB_Hardware
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient
        t = IS2_Lib.TSQL("select top 1 region_id from regions where address = '" & Replace(ar(0), "'", "''") & "." & Replace(ar(1), "'", "''") & "'")
        Tc.Open(t)
        If Not Tc.EOF Then
            Region_Return = Tc.Fields("region_id").Value
            Tc.Close()
            Tc = Nothing

        Else

            Tc.Close()
            Tc = Nothing


        End If

    End Function
    '*****************************************************************************
    Function r_card2(ByVal cn As String, ByVal fld As String) As String
        '*****************************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_card2 = ""
        If StandAlone_Mode Then Exit Function
        If Val("0" & cn) = 0 Then
            r_card2 = ""
        ElseIf cn <> "" Then
            Tc = New Recordset
            Tc.ActiveConnection = DB_Access
            Tc.CursorType = CursorTypeEnum.adOpenDynamic
            Tc.LockType = LockTypeEnum.adLockOptimistic
            Tc.CursorLocation = CursorLocationEnum.adUseClient
            ' fld is inserted into the SQL as a column name, so it must name a column of
            ' PERSONNEL.
            t = IS2_Lib.TSQL("select top 1 " & fld & " from PERSONNEL where id = " & r_CredID(cn))
            Tc.Open(t)
            If Not Tc.EOF Then
                If Val("0" & cn) > 0 Then
                    r_card2 = "" & Tc.Fields(fld).Value
                Else
                    r_card2 = ""
                End If
            Else
                r_card2 = ""
            End If
            Tc.Close()
            Tc = Nothing
        Else
            r_card2 = ""
        End If
    End Function
    '******************************************************************************
    Function r_timesched(ByVal tz As Short, ByVal r As Short) As String
        '******************************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_timesched = ""
        If StandAlone_Mode Then Exit Function
        Tc = New Recordset
        Tc.ActiveConnection = DB_Access
        r_timesched = ""
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient

        t = IS2_Lib.TSQL("select top 1 description from TimeSchedule_Descriptions where timeschedule_id = " & tz & " and region_id = " & r)
        Tc.Open(t)
        If Not Tc.EOF Then
            ' This value is not prefixed with an empty string. A Null description makes the
            ' assignment fail, On Error Resume Next skips it, and the result stays empty.
            r_timesched = Tc.Fields("description").Value


        End If
        Tc.Close()

        Tc = Nothing
    End Function
    '*********************************************************************
    Function r_Macro(ByVal fd As String, ByVal tbl As String, ByVal gt As String, ByVal am As Short) As String
        '*********************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_Macro = ""
        If StandAlone_Mode Then Exit Function
        Tc = New Recordset
        Tc.ActiveConnection = DB_Hardware
        r_Macro = ""
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient

        t = IS2_Lib.TSQL("select top 1 " & fd & " from " & tbl & " where macro_id = " & am & " and controller_address = '" & Replace(gt, "'", "''") & "'")
        Tc.Open(t)
        If Not Tc.EOF Then
            r_Macro = "" & Tc.Fields(fd).Value


        End If
        Tc.Close()

        Tc = Nothing
    End Function
    '*********************************************************************
    Function r_trigger(ByVal gt As String, ByVal am As Short) As String
        '*********************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_trigger = ""
        If StandAlone_Mode Then Exit Function
        Tc = New Recordset
        Tc.ActiveConnection = DB_Hardware
        r_trigger = ""
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient

        t = IS2_Lib.TSQL("select top 1 description from triggers where trigger_id = " & am & " and controller_address = '" & Driver_ID & "." & Replace(gt, "'", "''") & "'")
        Tc.Open(t)
        If Not Tc.EOF Then
            r_trigger = "" & Tc.Fields("description").Value


        End If
        Tc.Close()

        Tc = Nothing
    End Function
    '*********************************************************************
    Function GetControllerField(ByVal fd As String, ByVal adr As String) As String
        '*********************************************************************
        Dim Tc As Recordset
        Dim t As String

        On Error Resume Next
        GetControllerField = ""
        If StandAlone_Mode Then Exit Function
        Tc = New Recordset
        Tc.ActiveConnection = DB_Hardware
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient
        t = IS2_Lib.TSQL("select top 1 address," & fd & " from controllers where address = '" & Replace(adr, "'", "''") & "'")
        Tc.Open(t)
        If Not Tc.EOF Then
            GetControllerField = "" & Tc.Fields(fd).Value
        Else
            GetControllerField = ""
        End If
        Tc.Close()

        Tc = Nothing
    End Function
    '*********************************************************************
    Function r_Sub(ByVal fd As String, ByVal adr As String) As String
        '*********************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_Sub = ""
        If StandAlone_Mode Then Exit Function
        Tc = New Recordset
        Tc.ActiveConnection = DB_Hardware
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient
        t = IS2_Lib.TSQL("select top 1 address," & fd & " from sub_controllers where address = '" & Replace(adr, "'", "''") & "'")
        Tc.Open(t)
        If Not Tc.EOF Then
            r_Sub = "" & Tc.Fields(fd).Value
        Else
            r_Sub = ""
        End If
        Tc.Close()

        Tc = Nothing
    End Function
    '******************************************************************************
    Function r_area(ByVal gt As String, ByVal am As Short) As String
        '******************************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_area = ""
        If StandAlone_Mode Then Exit Function
        Tc = New Recordset
        Tc.ActiveConnection = DB_Hardware
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient

        t = IS2_Lib.TSQL("select top 1 description from area_control where area_number = " & am & " and controller_address = '" & _
                    Driver_ID & "." & Replace(gt, "'", "''") & "'")

        Tc.Open(t)
        If Not Tc.EOF Then
            r_area = "" & Tc.Fields("description").Value

        Else
            r_area = ""
        End If
        Tc.Close()

        Tc = Nothing
    End Function
    '*********************************************************************
    Function r_event_desc(ByVal en As String, ByVal fld As String) As String
        '*********************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_event_desc = ""
        If StandAlone_Mode Then Exit Function
        On Error Resume Next
        Tc = New Recordset
        Tc.ActiveConnection = DB_Access
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient
        t = IS2_Lib.TSQL("select top 1 " & fld & " from EVENT_Descriptions where event_id = '" & Replace(en, "'", "''") & "'")
        Tc.Open(t)
        If Not Tc.EOF Then
            r_event_desc = "" & Tc.Fields(fld).Value
        Else
            r_event_desc = ""

        End If
        Tc.Close()
        Tc = Nothing
        ' The column name is compared case-insensitively. An empty routeid becomes "0", email and
        ' alarm_message may stay empty, and any other empty column becomes "999".
        Select Case LCase(fld)
            Case "routeid"
                If r_event_desc = "" Then
                    r_event_desc = "0"
                End If
                Exit Function

            Case "email", "alarm_message"
                Exit Function

            Case Else
                If r_event_desc = "" Then
                    r_event_desc = "999"
                End If
        End Select

    End Function
    '********************************************************************
    Function r_events(ByVal adr As String) As String
        '********************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_events = ""
        If StandAlone_Mode Then Exit Function
        On Error Resume Next
        Tc = New Recordset
        Tc.ActiveConnection = DB_Events
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient
        t = IS2_Lib.TSQL("select top 1 [name],[data] from EVENTS where event_id = '" & "RO001" & "' and address = '" & Replace(adr, "'", "''") & "' order by [id] desc")
        Tc.Open(t)
        If Not Tc.EOF Then
            r_events = "" & Tc.Fields("name").Value & vbCrLf & Tc.Fields("data").Value
        Else
            r_events = ""

        End If
        Tc.Close()
        Tc = Nothing

    End Function
    '********************************************************************
    Function r_Events_Asset_Checkout(ByVal adr As String) As String
        '********************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_Events_Asset_Checkout = ""
        If StandAlone_Mode Then Exit Function
        Tc = New Recordset
        Tc.ActiveConnection = DB_Events
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient
        t = IS2_Lib.TSQL("select top 1 [date],[time_string] from EVENTS where event_id = '" & "RO001" & "' and address = '" & Replace(adr, "'", "''") & "' order by [id] desc")
        Tc.Open(t)
        If Not Tc.EOF Then
            Dim d As String

            Dim s As Short
            d = "" & Tc.Fields("date").Value
            ' Anything after the first space in the date text is dropped, so only time_string
            ' supplies the time.
            s = InStr(d, " ")
            If s > 0 Then
                d = Left(d, s - 1)
            End If
            r_Events_Asset_Checkout = d & " " & Tc.Fields("time_string").Value
        Else
            r_Events_Asset_Checkout = ""

        End If
        Tc.Close()
        Tc = Nothing

    End Function

    ''' <summary>
    ''' Maps the two-letter prefix of an event id to a resource block and adds the last three
    ''' characters as an offset. For example, "RO012" gives 25000 + 12 = 25012. An unknown prefix
    ''' leaves sn at 0, so the offset alone selects the resource.
    ''' </summary>
    Function res_event_desc(ByVal eid As String) As Object

        Dim adr As String
        Dim sn As Short
        adr = Left(eid, 2)
        Select Case adr
            Case "AZ"
                sn = 15000
            Case "CE"
                sn = 16000
            Case "DO"
                sn = 17000
            Case "HS"
                sn = 18000
            Case "II"
                sn = 19000
            Case "IO"
                sn = 20000
            Case "MC"
                sn = 21000
            Case "OO"
                sn = 22000
            Case "PO"
                sn = 23000
            Case "RI"
                sn = 24000
            Case "RO"
                sn = 25000
            Case "SA"
                sn = 26000
            Case "SE"
                sn = 27000
            Case "TC"
                sn = 28000
            Case "TS"
                sn = 29000
            Case "UC"
                sn = 30000
            Case "PC"
                sn = 31000
        End Select
        res_event_desc = IS2_Lib.Resource_Str(sn + Val(Right(eid, 3)))
    End Function
    '*********************************************************************
    Function r_device(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String
        '*********************************************************************
        Dim Tc As Recordset
        Dim t As String
        Dim d As String
        On Error Resume Next
        r_device = ""
        ' This handler replaces the Resume Next set two lines earlier, so errors from here on are
        ' reported through show_err.
        On Error GoTo err_r_device
        Tc = New Recordset
        Tc.ActiveConnection = DB_Hardware
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient
        t = IS2_Lib.TSQL("select top 1 " & fld & " from " & DB & " where address = '" & Replace(ga, "'", "''") & "'")
        Tc.Open(t)
        If Not Tc.EOF Then
            d = "" & Tc.Fields(fld).Value
            Dim s As Integer
            Dim ar() As String
            r_device = d
            ' For the devices description when Controller_Description = 1, the second address part
            ' selects a Controller entry. For example, ga "2.5.1" with description D gives the
            ' trimmed Controller(5).Description, then " | ", then D.
            Select Case LCase(DB)
                Case "devices"
                    Select Case LCase(fld)
                        Case "description"
                            If Controller_Description = 1 Then
                                ar = Split(ga, ".")
                                s = Val(("0" & ar(1)))
                                r_device = Trim(Controller(s).Description) & " | " & d
                            End If
                    End Select
            End Select
        End If
        Tc.Close()

        Tc = Nothing
        Exit Function
err_r_device:
        errName = "err_r_device"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function
    '*********************************************************************
    Function r_driver(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String
        '*********************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_driver = ""
        If StandAlone_Mode Then Exit Function
        On Error GoTo err_r_driver
        Tc = New Recordset
        Tc.ActiveConnection = DB_Hardware
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient
        t = IS2_Lib.TSQL("select top 1 " & fld & " from " & DB & " where driver_id = " & ga & "")
        Tc.Open(t)
        If Not Tc.EOF Then
            r_driver = "" & Tc.Fields(fld).Value
        End If
        Tc.Close()
        Tc = Nothing
        Exit Function
err_r_driver:
        errName = "err_r_driver"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function
    '*********************************************************************
    Function r_personnel(ByVal id As String, ByVal fld As String) As String
        '*********************************************************************
        Dim Tc As Recordset
        Dim t As String
        On Error Resume Next
        r_personnel = ""
        If StandAlone_Mode Then Exit Function
        On Error GoTo err_r_personnel
        Tc = New Recordset
        Tc.ActiveConnection = DB_Access
        Tc.CursorType = CursorTypeEnum.adOpenDynamic
        Tc.LockType = LockTypeEnum.adLockOptimistic
        Tc.CursorLocation = CursorLocationEnum.adUseClient
        t = IS2_Lib.TSQL("select top 1 " & fld & " from personnel where id = " & id)
        Tc.Open(t)
        If Not Tc.EOF Then
            r_personnel = "" & Tc.Fields(fld).Value
        End If
        Tc.Close()
        Tc = Nothing
        Exit Function
err_r_personnel:
        errName = "err_r_personnel"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Reads key fld from section ga of the INI-style file LocalPath\Data\&lt;DB&gt;.dat through
    ''' GetPrivateProfileString, without using any database.
    ''' </summary>
    Function r_devicel(ByVal DB As String, ByRef ga As String, ByVal fld As String) As String
        Dim fn As String
        Dim ln As Short
        Dim dat As String
        r_devicel = ""
        fn = LocalPath & "\Data\" & DB & ".dat"
        ' The 512-space buffer caps the value's length. The call returns the number of characters
        ' copied, so Left trims the padding, and a missing key returns an empty string.
        dat = Space(512)
        ln = GetPrivateProfileString(ga, fld, "", dat, Len(dat), fn)
        r_devicel = Left(dat, ln)
    End Function

End Module
