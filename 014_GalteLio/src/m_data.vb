''' <summary>
''' Reads single values about cards, people, schedules, events and hardware from two ADO
''' connections: DB_Access for personnel, schedules and event descriptions, and DB_Hardware for
''' regions, controllers, macros, triggers, areas, devices and drivers. Most lookups run only when
''' StandAlone_Mode is 0 and return an empty string or 0 when no row matches. Card and driver
''' lookups bind their keys as numeric parameters through Open_Numeric_Query, while the other
''' lookups build SQL text with single quotes doubled and pass it through TSQL or IS2_Lib.tsql.
''' R_Card also sets the shared PID, C1 and C2 values, updates the personnel row on certain reader
''' events and sends disarm requests for flagged areas. res_event_desc and r_devicel need no
''' database: one maps an event code to a resource string, and the other reads a .dat profile file.
''' </summary>
Module m_data

    ''' <summary>
    ''' Appends each entry of values in order as an unnamed adDouble input parameter, so the number
    ''' and order of values must match the ? markers in sql. The caller owns the returned open
    ''' recordset and must close it.
    ''' </summary>
    Private Function Open_Numeric_Query(ByVal conn As ADODB.Connection, ByVal sql As String, ByVal ParamArray values() As Double) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        Dim rs As New ADODB.Recordset
        Dim v As Double
        cmd.ActiveConnection = conn
        cmd.CommandText = TSQL(sql)
        For Each v In values
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, , v))
        Next
        ' Uses the same client-side dynamic optimistic cursor settings as the other lookups in
        ' this module.
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(cmd)
        Return rs
    End Function

    ''' <summary>
    ''' Returns the region of the PERSONNEL row whose id equals CrdID. The result is 0 in
    ''' stand-alone mode or when no row matches, and On Error Resume Next keeps errors from reaching
    ''' the caller.
    ''' </summary>
    Public Function r_Region(ByVal CrdID As Double) As Int16
        On Error Resume Next
        r_Region = 0
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Access
            rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(TSQL("select region from PERSONNEL where id = " & CrdID & ""))
            If rs.EOF = False Then
                r_Region = rs.Fields("region").Value
            Else
                r_Region = 0
            End If
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Finds the person whose card_number or card_number2 equals cn and returns "first last" with
    ''' semicolons removed, cut to 50 characters, or "Not in Database". As side effects it sets PID
    ''' to the row id, or 0 when no row is found, and sets C1 and C2 to both card numbers. In
    ''' stand-alone mode nothing is looked up and no value is assigned.
    ''' </summary>
    Public Function R_Card(ByVal cn As String, ByVal fld As String, Optional ByVal evt As String = "", Optional ByVal dt As String = "") As String
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            Dim rs1 As ADODB.Recordset
            Dim ai_id As Double, AREA As Int16, CTR As Int16, DrvID As String, DAR As String = "", LN As String = ""
            Dim FN As String = "", Name As String = "", i As Int16
            On Error GoTo err_R_Card
            DAR = ""
            LN = ""
            ' PID is reset before the lookup, so a card that is not found, or a cn that evaluates
            ' to 0, leaves PID at 0 and not at the previous card's id.
            PID = 0
            ' Prefixing "0" makes Val safe on empty or non-numeric text. For example, "1234" gives
            ' 1234, while "" and "abc" give 0. "-5" becomes "0-5", which Val reads as 0.
            If Val("0" & cn) = 0 Then
                R_Card = ""
            Else
                ai_id = 0
                If Val("0" & cn) > 0 Then
                    ' The same card value is bound twice, once for each ? marker, so a match in
                    ' either card column is found.
                    rs = Open_Numeric_Query(DB_Access, "select id,first_name, last_name, card_number,card_number2,ai_id from PERSONNEL where card_number = ? or card_number2 = ?", Val("0" & cn), Val("0" & cn))
                    If rs.EOF = False Then
                        FN = "" & rs.Fields("first_name").Value
                        LN = "" & rs.Fields("last_name").Value
                        ' The space is added only when both parts are present. For example, "Ann"
                        ' and "Lee" give "Ann Lee", while "Ann" and "" give "Ann".
                        If FN <> "" And LN <> "" Then
                            Name = FN & " " & LN
                        Else
                            Name = FN & LN
                        End If
                        Name = Replace(Name, ";", "")
                        R_Card = Left(Name, 50)
                        C1 = "" & rs.Fields("card_number").Value
                        C2 = "" & rs.Fields("card_number2").Value
                        PID = Val("0" & rs.Fields("ID").Value)
                        ' Only these reader event codes record the reader and the time of use. dt
                        ' is inserted without quotes, so the caller must pass it already formatted
                        ' as a SQL literal.
                        Select Case evt
                            Case "RO001", "RO002", "RO020", "RO021", "RO022", "RO023", "RO024", "RO025", "RO044", "RO045", "RO071", "RO074", "RO075"
                                DB_Access.Execute(TSQL("update Personnel set [last_reader] = '" & Replace(Padr, "'", "''") & "' where id = " & PID))
                                DB_Access.Execute(TSQL("update Personnel set [last_used] = " & dt & " where id = " & PID))
                                ' This subset of events also disarms alarm-integration areas, but
                                ' only when the person has an ai_id greater than 0.
                                Select Case evt
                                    Case "RO001", "RO002", "RO024", "RO025", "RO074", "RO075"
                                        ai_id = Val("0" & rs.Fields("ai_id").Value)
                                        If ai_id > 0 Then
                                            rs1 = New ADODB.Recordset
                                            rs1.ActiveConnection = DB_Access
                                            rs1.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                                            rs1.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                            rs1.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                            ' The alarm_integration row must match both the
                                            ' person's ai_id and the current reader Padr.
                                            rs1.Open(TSQL("select Controller_Address,Disarm_Areas from alarm_integration where AI_ID = " & ai_id & " and reader = '" & Replace(Padr, "'", "''") & "'"))
                                            If rs1.EOF = False Then
                                                DrvID = "" & rs1.Fields("controller_address").Value
                                                ' controller_address is split at the first dot into
                                                ' a controller number and an area number. For
                                                ' example, "3.12" gives CTR 3 and AREA 12. An
                                                ' address with no dot sends nothing.
                                                i = InStr(DrvID, ".")
                                                If i <> 0 Then
                                                    CTR = Val("0" & Left(DrvID, i - 1))
                                                    AREA = Val("0" & Mid(DrvID, i + 1))
                                                    DAR = "" & rs1.Fields("disarm_areas").Value
                                                    If DAR <> "" Then
                                                        ' Disarm_Areas is read from right to left, so
                                                        ' position i counts from the last character. For
                                                        ' example, with "0101", CTR 3 and AREA 12, the loop
                                                        ' sends "001 012 !O01," and "001 012 !O03," to
                                                        ' RemotePath\Drivers\3. AREA is padded to three
                                                        ' digits and i to two.
                                                        For i = 1 To Len(DAR)
                                                            If (Mid(DAR, (Len(DAR) - (i - 1)), 1)) = "1" Then
                                                                DynScrn_Req(RemotePath & "\Drivers\" & (CTR), "001 " & (Right("000" & AREA, 3)) & " !O" & (Right("00" & i, 2)) & ",")
                                                            End If
                                                        Next i
                                                    End If
                                                End If
                                            End If
                                            rs1.Close()
                                        End If
                                End Select
                        End Select
                    Else
                        R_Card = "Not in Database"
                        PID = 0
                    End If
                    rs.Close()
                Else
                    R_Card = "Not in Database"
                    PID = 0
                End If
            End If
        End If
        Exit Function
' The handler reports the error and then resumes at the next statement, so the later steps still
' run with whatever values were set before the failure.
err_R_Card:
        errName = "err_R_Card"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Returns region_id for a regions row whose address equals adr. It queries DB_Hardware even in
    ''' stand-alone mode and returns 0 when no row matches.
    ''' </summary>
    Public Function Region_Return(ByVal adr As String) As Integer
        On Error Resume Next
        Dim rs As ADODB.Recordset
        Region_Return = 0
        rs = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(IS2_Lib.tsql("select region_id from regions where address = '" & Replace(adr, "'", "''") & "'"))
        If rs.EOF = False Then
            Region_Return = rs.Fields("region_id").Value
            rs.Close()
        Else
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Returns the column named fld for the person holding card cn in either card column. Because
    ''' fld is used both in the select list and as the field name, it must be a single column name.
    ''' The result is "" when cn evaluates to 0, when no row matches, or when an error is skipped.
    ''' </summary>
    Public Function r_card2(ByVal cn As String, ByVal fld As String) As String
        On Error Resume Next
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            Dim ID As Double = 0
            r_card2 = ""
            If Val("0" & cn) = 0 Then
                r_card2 = ""
            Else
                If cn <> "" Then
                    rs = Open_Numeric_Query(DB_Access, "select " & fld & " from PERSONNEL where card_number = ? or card_number2 = ?", Val("0" & cn), Val("0" & cn))
                    If rs.EOF = False Then
                        If Val("0" & cn) > 0 Then
                            r_card2 = "" & rs.Fields(fld).Value
                        Else
                            r_card2 = ""
                        End If
                    Else
                        r_card2 = ""
                    End If
                    rs.Close()
                Else
                    r_card2 = ""
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the description of time schedule tz within region r, or "" when there is none.
    ''' </summary>
    Public Function r_timesched(ByVal tz As Int16, ByVal r As Int16) As String
        On Error Resume Next
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Access
            r_timesched = ""
            rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(TSQL("select description from TimeSchedule_Descriptions where timeschedule_id = " & tz & " and region_id = " & r & ""))
            If rs.EOF = False Then
                r_timesched = rs.Fields("description").Value
            End If
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Reads column fd from table tbl for macro am on the controller address gt exactly as given.
    ''' The result is "" when no row matches.
    ''' </summary>
    Public Function r_Macro(ByVal fd As String, ByVal tbl As String, ByVal gt As String, ByVal am As Int16) As String
        On Error Resume Next
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            r_Macro = ""
            rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(TSQL("select " & fd & " from " & tbl & " where macro_id = " & am & " and controller_address = '" & Replace(gt, "'", "''") & "'"))
            If rs.EOF = False Then
                r_Macro = "" & rs.Fields(fd).Value
            End If
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' The controller address is built as Driver_ID, a dot, then gt. For example, Driver_ID 4 and
    ''' gt "2" match '4.2'. Only gt has its quotes doubled.
    ''' </summary>
    Public Function r_trigger(ByVal gt As String, ByVal am As Int16) As String
        On Error Resume Next
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            r_trigger = ""
            rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(TSQL("select description from triggers where trigger_id = " & am & " and controller_address = '" & Driver_ID & "." & Replace(gt, "'", "''") & "'"))
            If rs.EOF = False Then
                r_trigger = "" & rs.Fields("description").Value
            End If
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Returns column fd of the controllers row whose address is adr, or "" when no row matches. In
    ''' stand-alone mode no value is assigned.
    ''' </summary>
    Public Function r_CNR(ByVal fd As String, ByVal adr As String) As String
        On Error Resume Next
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(TSQL("select address," & fd & " from controllers where address = '" & Replace(adr, "'", "''") & "'"))
            If rs.EOF = False Then
                r_CNR = "" & rs.Fields(fd).Value
            Else
                r_CNR = ""
            End If
            rs.Close()
        Else
        End If
    End Function

    ''' <summary>
    ''' Works the same way as r_CNR but reads from sub_controllers.
    ''' </summary>
    Public Function r_Sub(ByVal fd As String, ByVal adr As String) As String
        On Error Resume Next
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(TSQL("select address," & fd & " from sub_controllers where address = '" & Replace(adr, "'", "''") & "'"))
            If rs.EOF = False Then
                r_Sub = "" & rs.Fields(fd).Value
            Else
                r_Sub = ""
            End If
            rs.Close()
        Else
        End If
    End Function

    ''' <summary>
    ''' Uses the same Driver_ID-prefixed controller address as r_trigger, keyed on area_number, and
    ''' returns "" when no row matches.
    ''' </summary>
    Public Function r_area(ByVal gt As String, ByVal am As Int16) As String
        On Error Resume Next
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(TSQL("select description from area_control where area_number = " & am & " and controller_address = '" & Driver_ID & "." & Replace(gt, "'", "''") & "'"))
            If rs.EOF = False Then
                r_area = "" & rs.Fields("description").Value
            Else
                r_area = ""
            End If
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Reads column fld of an event's description row. An empty result covers both a missing row
    ''' and a null or blank value.
    ''' </summary>
    Public Function r_event_desc(ByVal en As String, ByVal fld As String) As String
        If StandAlone_Mode = 0 Then
            On Error Resume Next
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Access
            rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(TSQL("select " & fld & " from EVENT_Descriptions where event_id = '" & Replace(en, "'", "''") & "'"))
            If rs.EOF = False Then
                r_event_desc = "" & rs.Fields(fld).Value
            Else
                r_event_desc = ""
            End If
            rs.Close()
            ' The fallback depends on the column name, compared in lower case. routeid falls back
            ' to "0", email and alarm_message stay "", and any other column falls back to "999".
            Select Case LCase(fld)
                Case "routeid"
                    If r_event_desc = "" Then
                        r_event_desc = "0"
                    End If
                Case "email", "alarm_message"
                    Exit Function
                Case Else
                    If r_event_desc = "" Then
                        r_event_desc = "999"
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' The two-letter prefix picks a block of resource ids, and the last three characters give the
    ''' offset within it. For example, "RO024" gives 25000 + 24 = 25024. An unlisted prefix leaves
    ''' resm at 0, so only the numeric suffix is used.
    ''' </summary>
    Public Function res_event_desc(ByVal eid As String)
        Dim resm As Int16
        Select Case (Left(eid, 2))
            Case "AZ"
                resm = 15000
            Case "CE"
                resm = 16000
            Case "DO"
                resm = 17000
            Case "HS"
                resm = 18000
            Case "II"
                resm = 19000
            Case "IO"
                resm = 20000
            Case "MC"
                resm = 21000
            Case "OO"
                resm = 22000
            Case "PO"
                resm = 23000
            Case "RI"
                resm = 24000
            Case "RO"
                resm = 25000
            Case "SA"
                resm = 26000
            Case "SE"
                resm = 27000
            Case "TC"
                resm = 28000
            Case "TS"
                resm = 29000
            Case "UC"
                resm = 30000
            Case "PC"
                resm = 31000
        End Select
        res_event_desc = IS2_Lib.Resource_Str(resm + Val(Right(eid, 3)))
    End Function

    ''' <summary>
    ''' Reads column fld from table DB by address ga. It runs even in stand-alone mode and returns
    ''' "" when no row matches.
    ''' </summary>
    Public Function r_device(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String
        Dim rs As ADODB.Recordset
        Dim ln As String, num As Integer
        Dim s() As String

        r_device = CStr("")

        On Error GoTo err_r_device
        rs = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(TSQL("select " & fld & " from " & DB & " where address = '" & Replace(ga, "'", "''") & "'"))
        If rs.EOF = False Then
            ln = "" & rs.Fields(fld).Value
            r_device = CStr(ln)
            ' For devices.description with Controller_Description set to 1, the controller's
            ' description is put in front of the device's description. The controller index is the
            ' second dot-separated part of ga; for example, "1.5.3" uses Controller(5). A ga
            ' without a dot raises an error that the handler reports.
            Select Case LCase(DB)
                Case "devices"
                    Select Case LCase(fld)
                        Case "description"
                            If Controller_Description = 1 Then
                                s = Split(ga, ".")
                                num = Val("0" & s(1))
                                r_device = Trim(Controller(num).Description) & " | " & ln
                            End If
                    End Select
            End Select
        End If
        rs.Close()
        Exit Function

err_r_device:
        errName = "err_r_device"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Converts ga to a number with the "0" prefix and binds it to driver_id, so a non-numeric ga
    ''' looks up driver 0.
    ''' </summary>
    Public Function r_driver(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String
        If StandAlone_Mode = 0 Then
            On Error GoTo err_r_driver
            Dim rs As ADODB.Recordset
            r_driver = ""
            rs = Open_Numeric_Query(DB_Hardware, "select " & fld & " from " & DB & " where driver_id = ?", Val("0" & ga))
            If rs.EOF = False Then
                r_driver = "" & rs.Fields(fld).Value
            End If
            rs.Close()
        End If
        Exit Function

err_r_driver:
        errName = "err_r_driver"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Reads key fld from section ga of the file LocalPath\Data\&lt;DB&gt;.dat.
    ''' GetPrivateProfileString fills a 512-character buffer and returns how many characters it
    ''' copied, so Left trims the padding. A missing key gives "", and values longer than 511
    ''' characters are cut off.
    ''' </summary>
    Public Function r_devicel(ByVal DB As String, ByRef ga As String, ByVal fld As String) As String
        Dim ln As String, i As Int16, fn As String
        r_devicel = ""
        ln = ""
        fn = ""
        fn = LocalPath & "\Data\" & DB & ".dat"
        ln = Space(512)
        i = GetPrivateProfileString(ga, fld, "", ln, Len(ln), fn)
        r_devicel = Left(ln, i)
    End Function

End Module
