Option Explicit On
Imports ADODB
''' <summary>
''' Every lookup opens a client-side ADO recordset on either DB_Access or DB_Hardware, reads only
''' the first row, and falls back to an empty string or zero. Most of them skip the database
''' entirely when StandAlone_Mode is True.
''' </summary>
Module m_data
    ''' <summary>
    ''' Returns the region of the PERSONNEL row whose id equals CrdID. The result is 0 when no row
    ''' matches or in stand-alone mode, and On Error Resume Next keeps query failures from reaching
    ''' the caller.
    ''' </summary>
    Public Function r_Region(CrdID As Double) As Int16
        On Error Resume Next
        Dim x As Recordset
        r_Region = 0
        If StandAlone_Mode = False Then
            x = New Recordset
            With x
                .ActiveConnection = DB_Access
                .CursorType = CursorTypeEnum.adOpenDynamic
                .LockType = LockTypeEnum.adLockOptimistic
                .CursorLocation = CursorLocationEnum.adUseClient
                ' CrdID is a Double concatenated without quotes, so it is compared numerically
                ' against id.
                .Open(IS2_Lib.tsql("select region from PERSONNEL where id = " & CrdID & ""))
            End With
            If x.EOF = False Then
                r_Region = x.Fields("region").Value

            Else
                r_Region = 0

            End If
            x.Close()
        End If

    End Function

    ''' <summary>
    ''' Unlike r_Region, this lookup has no StandAlone_Mode check, so it queries DB_Hardware in
    ''' every mode. The address is quoted with embedded apostrophes doubled, and the result is 0
    ''' when no region row matches.
    ''' </summary>
    Public Function Region_Return(adr As String) As Integer
        On Error Resume Next
        Dim x As Recordset
        Region_Return = 0
        x = New Recordset
        With x
            .ActiveConnection = DB_Hardware
            .CursorType = CursorTypeEnum.adOpenDynamic
            .LockType = LockTypeEnum.adLockOptimistic
            .CursorLocation = CursorLocationEnum.adUseClient
            .Open(IS2_Lib.tsql("select region_id from regions where address = '" & Replace(adr, "'", "''") & "'"))
        End With
        If x.EOF = False Then
            Region_Return = x.Fields("region_id").Value
            x.Close()
        Else
            x.Close()
        End If
    End Function

    ''' <summary>
    ''' Resolves a card number to a display name and stores the matching PERSONNEL id in the shared
    ''' PID. For the listed event codes it also records the reader and time on that person and may
    ''' send disarm commands for the reader.
    ''' </summary>
    Public Function R_Card(cn As String, fld As String, Optional ByVal evt As String = "", Optional ByVal dt As String = "") As String
        R_Card = ""
        If StandAlone_Mode = False Then

            ' The error handler is only installed in the non-stand-alone branch; in stand-alone
            ' mode the function returns "" straight away.
            On Error GoTo L13
            Dim x As Recordset, a As Double, y As Recordset, c As Double, brd As Int16, brd_i As Int16, dd As String, s As String, aa As Int16, bb As String, firstn As String, lastn As String
            dd = "" : s = ""
            ' PID is cleared before any lookup, so a caller reading PID after a blank or unknown
            ' card sees 0 rather than a previous card's id.
            PID = 0

            ' Prefixing "0" means an empty card gives Val("0") = 0 and the empty result. "123"
            ' reads as 123, while "-5" becomes "0-5", which Val stops reading at the minus sign,
            ' giving 0.
            If Val("0" & cn) = 0 Then
                R_Card = ""
            Else
                a = 0

                If Val("0" & cn) > 0 Then
                    x = New Recordset
                    With x
                        .ActiveConnection = DB_Access
                        .CursorType = CursorTypeEnum.adOpenDynamic
                        .LockType = LockTypeEnum.adLockOptimistic
                        .CursorLocation = CursorLocationEnum.adUseClient
                        ' The row is selected by the id IS2_Lib.r_CredID derives from cn, not by
                        ' cn itself.
                        .Open(IS2_Lib.tsql("select id,first_name, last_name, ai_id from PERSONNEL where id = " & IS2_Lib.r_CredID(cn)))
                    End With
                    If x.EOF = False Then
                        ' Concatenating with "" turns a Null name column into an empty string
                        ' before the comparisons below.
                        firstn = "" & x.Fields("first_name").Value
                        lastn = "" & x.Fields("last_name").Value
                        ' A space is added only when both names exist, so "Ann" with an empty last
                        ' name yields "Ann", not "Ann ".
                        If firstn <> "" And lastn <> "" Then
                            s = firstn & " " & lastn
                        Else
                            s = firstn & lastn
                        End If
                        ' Semicolons are removed before the name is cut to 50 characters.
                        s = Replace(s, ";", "", 1, -1)
                        R_Card = Left(s, 50)
                        PID = x.Fields("ID").Value

                        Select Case evt
                            ' These event codes update the person's last reader and last-used
                            ' time; codes outside this list return the name with no updates.
                            Case "RO001", "RO002", "RO020", "RO021", "RO024", "RO025", "RO044", "RO045", "RO071", "RO074", "RO075"
                                ' The reader written is the shared Padr, so Padr must be set for
                                ' the current event before this function is called.
                                DB_Access.Execute(IS2_Lib.tsql("update Personnel set [last_reader] = '" & Replace(Padr, "'", "''") & "' where id = " & PID))
                                ' dt is inserted unquoted, so the caller must pass it already in
                                ' SQL literal form.
                                DB_Access.Execute(IS2_Lib.tsql("update Personnel set [last_used] = " & dt & " where id = " & PID))
                                Select Case evt
                                    ' Only this subset of the codes above goes on to look up
                                    ' disarm areas.
                                    Case "RO001", "RO002", "RO024", "RO025", "RO074", "RO075"
                                        ' An ai_id that is Null, 0 or non-numeric gives c = 0 and
                                        ' skips the alarm integration lookup.
                                        c = Val("0" & x.Fields("ai_id").Value)
                                        If c > 0 Then
                                            y = New Recordset
                                            With y
                                                .ActiveConnection = DB_Access
                                                .CursorType = CursorTypeEnum.adOpenDynamic
                                                .LockType = LockTypeEnum.adLockOptimistic
                                                .CursorLocation = CursorLocationEnum.adUseClient
                                                ' The alarm_integration row must match both the
                                                ' person's ai_id and the current reader Padr.
                                                .Open(IS2_Lib.tsql("select Controller_Address,Disarm_Areas from alarm_integration where AI_ID = " & c & " and reader = '" & Replace(Padr, "'", "''") & "'"))
                                            End With
                                            If y.EOF = False Then
                                                dd = "" & y.Fields("controller_address").Value
                                                ' controller_address is split at its first dot into
                                                ' a board and an index, so "3.12" gives brd = 3 and
                                                ' brd_i = 12. An address with no dot sends nothing.
                                                aa = InStr(dd, ".")
                                                If aa <> 0 Then
                                                    brd = Val("0" & Left(dd, aa - 1)) : brd_i = Val("0" & Mid(dd, aa + 1)) : bb = "" & y.Fields("disarm_areas").Value
                                                    If bb <> "" Then
                                                        ' The disarm string is scanned from its rightmost
                                                        ' character, so area aa is character Len(bb) - (aa -
                                                        ' 1). For "0101", areas 01 and 03 are the ones
                                                        ' marked "1". aa is reused here as the loop counter
                                                        ' after the InStr result has been used.
                                                        For aa = 1 To Len(bb)
                                                            ' Each marked area sends a request to
                                                            ' RemotePath\Drivers\<brd>. With brd_i = 12 and area
                                                            ' 3, the text is "001 012 !O03,", with the index
                                                            ' padded to three digits and the area to two.
                                                            If Mid(bb, Len(bb) - (aa - 1), 1) = "1" Then DynScrn_Req(RemotePath & "\Drivers\" & brd, "001 " & Right("000" & brd_i, 3) & " !O" & Right("00" & aa, 2) & ",")
                                                        Next
                                                    End If
                                                End If
                                            End If
                                            ' y is only closed inside the c > 0 branch because
                                            ' that is the only place it is opened.
                                            y.Close()
                                        End If
                                End Select
                        End Select
                    Else
                        ' An unknown card returns the marker text "Not in Database" instead of a
                        ' name, with PID left at 0.
                        R_Card = "Not in Database"
                        PID = 0

                    End If
                    x.Close()
                Else
                    R_Card = "Not in Database"
                    PID = 0
                End If
            End If
        End If
        ' Exit Function keeps the normal path from falling into the error handler below.
        Exit Function
L13:
        errName = "err_R_Card"
        show_err(errName & ":  " & Err.Description)
        ' After reporting, execution resumes at the statement after the one that failed, so later
        ' steps still run and each further failure is reported separately.
        Resume Next
    End Function


    ''' <summary>
    ''' Returns any PERSONNEL column named by fld for the card's credential id. fld is spliced into
    ''' the SQL as a column name, so it must be a real column.
    ''' </summary>
    Public Function r_card2(cn As String, fld As String) As String
        On Error Resume Next
        Dim x As Recordset, a As Double
        r_card2 = ""
        If StandAlone_Mode = False Then

            a = 0

            If Val("0" & cn) = 0 Then
                r_card2 = ""
            Else

                If cn <> "" Then
                    x = New Recordset
                    With x
                        .ActiveConnection = DB_Access
                        .CursorType = CursorTypeEnum.adOpenDynamic
                        .LockType = LockTypeEnum.adLockOptimistic
                        .CursorLocation = CursorLocationEnum.adUseClient
                        ' As in R_Card, the id comes from IS2_Lib.r_CredID(cn) rather than from
                        ' the raw card text.
                        .Open(IS2_Lib.tsql("select " & fld & " from PERSONNEL where id = " & IS2_Lib.r_CredID(cn)))
                    End With
                    If x.EOF = False Then
                        If Val("0" & cn) > 0 Then
                            r_card2 = "" & x.Fields(fld).Value
                        Else
                            r_card2 = ""
                        End If
                    Else
                        r_card2 = ""
                    End If
                    x.Close()
                Else
                    r_card2 = ""
                End If
            End If
        End If
    End Function


    ''' <summary>
    ''' Returns the description of time schedule tz within region r, or "" when no row matches or in
    ''' stand-alone mode.
    ''' </summary>
    Public Function r_timesched(tz As Int16, r As Int16) As String
        On Error Resume Next
        Dim x As Recordset
        r_timesched = ""
        If StandAlone_Mode = False Then
            x = New Recordset
            With x
                .ActiveConnection = DB_Access
            End With
            r_timesched = ""
            With x
                .CursorType = CursorTypeEnum.adOpenDynamic
                .LockType = LockTypeEnum.adLockOptimistic
                .CursorLocation = CursorLocationEnum.adUseClient
                .Open(IS2_Lib.tsql("select description from TimeSchedule_Descriptions where timeschedule_id = " & tz & " and region_id = " & r))
            End With
            If x.EOF = False Then
                r_timesched = x.Fields("description").Value
            End If
            x.Close()
        End If
    End Function

    ''' <summary>
    ''' Reads column fd from table tbl for macro am on controller gt. Both fd and tbl are spliced in
    ''' as identifiers, while gt is quoted with apostrophes doubled.
    ''' </summary>
    Public Function r_Macro(fd As String, tbl As String, gt As String, am As Int16) As String
        On Error Resume Next
        Dim x As Recordset
        r_Macro = ""
        If StandAlone_Mode = False Then
            x = New Recordset

            With x
                .ActiveConnection = DB_Hardware
            End With
            r_Macro = ""
            With x
                .CursorType = CursorTypeEnum.adOpenDynamic
                .LockType = LockTypeEnum.adLockOptimistic
                .CursorLocation = CursorLocationEnum.adUseClient
                .Open(IS2_Lib.tsql("select " & fd & " from " & tbl & " where macro_id = " & am & " and controller_address = '" & Replace(gt, "'", "''") & "'"))
            End With
            If x.EOF = False Then
                r_Macro = "" & x.Fields(fd).Value
            End If
            x.Close()
        End If
    End Function

    ''' <summary>
    ''' Returns the description of trigger am on controller gt, or "" when none exists.
    ''' </summary>
    Public Function r_trigger(gt As String, am As Int16) As String
        On Error Resume Next
        Dim x As Recordset
        r_trigger = ""
        If StandAlone_Mode = False Then
            x = New Recordset
            With x
                .ActiveConnection = DB_Hardware
            End With
            r_trigger = ""
            With x
                .CursorType = CursorTypeEnum.adOpenDynamic
                .LockType = LockTypeEnum.adLockOptimistic
                .CursorLocation = CursorLocationEnum.adUseClient
                ' The stored controller address combines the shared Driver_ID with gt, so
                ' Driver_ID 4 and gt "2" match '4.2'.
                .Open(IS2_Lib.tsql("select description from triggers where trigger_id = " & am & " and controller_address = '" & Driver_ID & "." & Replace(gt, "'", "''") & "'"))
            End With
            If x.EOF = False Then
                r_trigger = "" & x.Fields("description").Value
            End If
            x.Close()
        End If
    End Function

    ''' <summary>
    ''' Returns column fd of the sub_controllers row at address adr. The address column is also
    ''' selected but not returned.
    ''' </summary>
    Public Function r_Sub(fd As String, adr As String) As String
        On Error Resume Next
        Dim x As Recordset
        r_Sub = ""
        If StandAlone_Mode = False Then
            x = New Recordset

            With x
                .ActiveConnection = DB_Hardware
                .CursorType = CursorTypeEnum.adOpenDynamic
                .LockType = LockTypeEnum.adLockOptimistic
                .CursorLocation = CursorLocationEnum.adUseClient
                .Open(IS2_Lib.tsql("select address," & fd & " from sub_controllers where address = '" & Replace(adr, "'", "''") & "'"))
            End With
            If x.EOF = False Then
                r_Sub = "" & x.Fields(fd).Value
            Else
                r_Sub = ""
            End If
            x.Close()
        Else
        End If
    End Function

    ''' <summary>
    ''' Returns the description of area am, matching the same Driver_ID-dot-gt address form used by
    ''' r_trigger.
    ''' </summary>
    Public Function r_area(gt As String, am As Int16) As String
        On Error Resume Next
        Dim x As Recordset
        r_area = ""
        If StandAlone_Mode = False Then
            x = New Recordset
            With x
                .ActiveConnection = DB_Hardware
                .CursorType = CursorTypeEnum.adOpenDynamic
                .LockType = LockTypeEnum.adLockOptimistic
                .CursorLocation = CursorLocationEnum.adUseClient
                .Open(IS2_Lib.tsql("select description from area_control where area_number = " & am & " and controller_address = '" & Driver_ID & "." & Replace(gt, "'", "''") & "'"))
            End With
            If x.EOF = False Then
                r_area = "" & x.Fields("description").Value
            Else
                r_area = ""
            End If
            x.Close()
        End If
    End Function

    ''' <summary>
    ''' Reads column fld of an event's description row. The value returned when it is missing
    ''' depends on which column was asked for.
    ''' </summary>
    Public Function r_event_desc(en As String, fld As String) As String
        r_event_desc = ""
        If StandAlone_Mode = False Then
            ' Because this handler and the defaults below sit inside the non-stand-alone branch,
            ' stand-alone mode returns a plain "".
            On Error Resume Next
            Dim x As Recordset
            x = New Recordset
            With x
                .ActiveConnection = DB_Access
                .CursorType = CursorTypeEnum.adOpenDynamic
                .LockType = LockTypeEnum.adLockOptimistic
                .CursorLocation = CursorLocationEnum.adUseClient
                ' "top 1" takes a single row even if several share the event_id, with no ordering
                ' applied.
                .Open(IS2_Lib.tsql("select top 1 " & fld & " from EVENT_Descriptions where event_id = '" & Replace(en, "'", "''") & "'"))
            End With
            If x.EOF = False Then
                r_event_desc = "" & x.Fields(fld).Value
            Else
                r_event_desc = ""
            End If
            x.Close()
            ' fld is lowercased, so the column name's case does not change the defaults. A missing
            ' routeid becomes "0", email and alarm_message may stay "", and any other column falls
            ' back to "999".
            Select Case LCase(fld)
                Case Is = "routeid"
                    If r_event_desc = "" Then
                        r_event_desc = "0" : Exit Function
                    Else
                        Exit Function
                    End If
                Case Is = "email", Is = "alarm_message"
                    Exit Function
                Case Else
                    If r_event_desc = "" Then
                        r_event_desc = "999"
                    End If
            End Select
        End If
    End Function


    ''' <summary>
    ''' Maps the two-letter event prefix to a base offset and adds the numeric last three characters
    ''' to form a resource index. "RO025" gives 25000 + 25 = 25025.
    ''' </summary>
    Public Function res_event_desc(eid As String) As Object
        Dim b As Int16
        Select Case Left(eid, 2)
            Case "AZ" : b = 15000
            Case "CE" : b = 16000
            Case "DO" : b = 17000
            Case "HS" : b = 18000
            Case "II" : b = 19000
            Case "IO" : b = 20000
            Case "MC" : b = 21000
            Case "OO" : b = 22000
            Case "PO" : b = 23000
            Case "RI" : b = 24000
            Case "RO" : b = 25000
            Case "SA" : b = 26000
            Case "SE" : b = 27000
            Case "TC" : b = 28000
            Case "TS" : b = 29000
            Case "UC" : b = 30000
            Case "PC" : b = 31000
        End Select
        Return IS2_Lib.Resource_Str(b + Val(Right(eid, 3)))
    End Function
    ''' <summary>
    ''' Reads column fld of the row at address ga in table DB. In stand-alone mode it reads the
    ''' value from configuration instead.
    ''' </summary>
    Public Function r_device(DB As String, ga As String, fld As String) As String
        r_device = ""
        If StandAlone_Mode = False Then
            On Error GoTo L0
            Dim x As Recordset
            x = New Recordset
            With x
                .ActiveConnection = DB_Hardware
                .CursorType = CursorTypeEnum.adOpenDynamic
                .LockType = LockTypeEnum.adLockOptimistic
                .CursorLocation = CursorLocationEnum.adUseClient
                ' DB and fld are spliced in as identifiers, so they must name a real table and
                ' column.
                .Open(IS2_Lib.tsql("select " & fld & " from " & DB & " where address = '" & Replace(ga, "'", "''") & "'"))
                If .EOF = False Then
                    r_device = "" & .Fields(fld).Value
                End If
                .Close()
            End With
        Else
            Dim fw As String
            ' Only these three table names have a configuration fallback; any other name returns
            ' "".
            Select Case LCase(DB)
                Case "controllers", "drivers", "devices"
                Case Else
                    Exit Function
            End Select
            ' Dropping the last character makes the section prefix singular, so "devices" with ga
            ' "5" reads section "device_5". The original casing of DB is kept.
            fw = Left(DB, Len(DB) - 1)
            r_device = Read_Config(fw & "_" & ga, fld)
        End If
        Exit Function
L0:
        errName = "err_r_device"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Returns column fld from table DB for a driver; in stand-alone mode it simply returns "".
    ''' </summary>
    Public Function r_driver(DB As String, ga As String, fld As String) As String
        Dim x As Recordset

        r_driver = ""

        If StandAlone_Mode = False Then
            On Error GoTo L0
            x = New Recordset
            With x
                .ActiveConnection = DB_Hardware
                .CursorType = CursorTypeEnum.adOpenDynamic
                .LockType = LockTypeEnum.adLockOptimistic
                .CursorLocation = CursorLocationEnum.adUseClient
                ' ga is inserted unquoted, so it must be numeric text for driver_id to match.
                .Open(IS2_Lib.tsql("select " & fld & " from " & DB & " where driver_id = " & ga & ""))
                If .EOF = False Then
                    r_driver = "" & .Fields(fld).Value
                End If
                .Close()
            End With
        End If
        Exit Function
L0:
        errName = "err_r_driver"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Reads key fld from section ga of the profile file LocalPath\Data\&lt;DB&gt;.dat, with no
    ''' database and no StandAlone_Mode check.
    ''' </summary>
    Public Function r_devicel(DB As String, ByRef ga As String, fld As String) As String
        Dim p As String, d As String, sz As Int16
        r_devicel = ""
        p = ""
        d = ""
        d = LocalPath & "\Data\" & DB & ".dat"
        ' The 512-space buffer caps the value length. GetPrivateProfileString returns the count of
        ' characters copied, which the Left call uses to drop the unused padding.
        p = Space(512)
        ' A missing section or key yields the "" default and a count of 0, so the result is an
        ' empty string.
        sz = GetPrivateProfileString(ga, fld, "", p, Len(p), d)
        r_devicel = Left(p, sz)
    End Function

End Module
