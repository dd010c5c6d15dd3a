''' <summary>
''' Looks up descriptive values for cards, people, schedules, events and hardware by building SQL
''' text, passing it through OS.TSQL and opening a forward-only, client-side ADO recordset on
''' DB_Access (people, schedules, events) or DB_Hardware (macros, triggers, sub-controllers, areas,
''' devices, drivers), returning the first row's field or a default. Each database lookup is skipped
''' when StandAlone_Mode is not 0, leaving an empty result or 0, except that r_device then falls
''' back to OS.Read_Config. R_Card also has side effects: it sets the shared PID, stamps last_reader
''' and last_used for certain event codes, and sends one PEL.DynScrn_Req command per flagged area
''' from the person's alarm_integration row. res_event_desc and r_devicel never touch the database;
''' they map an event code to a resource number and read a local profile file. Most functions
''' swallow errors with On Error Resume Next, so a failed query gives the default value.
''' </summary>
Module m_data

    ''' <summary>
    ''' Returns the person's region as a Short, or 0 when standalone or when no PERSONNEL row has
    ''' this id.
    ''' </summary>
    Public Function r_Region(ByVal CrdID As Double) As Short
        On Error Resume Next
        r_Region = 0
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Access
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' CrdID is concatenated as a number, so 42 gives "where id = 42".
            rs.Open(OS.TSQL("select region from PERSONNEL where id = " & CrdID & ""))
            If rs.EOF = False Then
                r_Region = CShort(rs.Fields("region").Value)
            Else
                r_Region = 0
            End If
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Finds a person by either card number and returns "First Last", or "Not in Database" when the
    ''' card text is invalid or unmatched; PID ends holding the matched row's ID, or 0.
    ''' </summary>
    Public Function R_Card(ByVal cn As String, ByVal fld As String, Optional ByVal evt As String = "", Optional ByVal dt As String = "") As String
        R_Card = ""
        If StandAlone_Mode = 0 Then
            On Error GoTo L4
            Dim aiId As Double
            Dim areaController As Short
            Dim controllerAddress As String
            Dim driverNum As Short
            Dim disarmAreas As String = ""
            controllerAddress = ""
            Dim rsAlarm, rsPerson As ADODB.Recordset
            Dim firstName As String
            Dim found As Double
            Dim pos As Short
            Dim lastName As String
            Dim fullName As String = ""
            firstName = ""
            lastName = ""
            ' PID is cleared first, so an empty or zero card leaves it 0 rather than holding the
            ' previous person.
            PID = 0
            ' Prefixing "0" lets Val read empty or non-numeric text as 0 instead of failing, e.g.
            ' "" gives 0 and "123" gives 123.
            If Val("0" & cn) = 0 Then
                R_Card = ""
            Else
                found = 0
                ' Both tests must pass: "12a" has Val 12 but CardNumberText returns "", so it
                ' reports "Not in Database".
                If Val("0" & cn) > 0 And CardNumberText(cn) <> "" Then
                    rsPerson = New ADODB.Recordset
                    rsPerson.ActiveConnection = DB_Access
                    rsPerson.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                    rsPerson.LockType = ADODB.LockTypeEnum.adLockOptimistic
                    rsPerson.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    ' Only the first matching row is read, even if several people share the
                    ' number.
                    rsPerson.Open(OS.TSQL("select id,first_name, last_name, card_number,card_number2,ai_id from PERSONNEL where card_number = " & CardNumberText(cn) & " or card_number2 = " & CardNumberText(cn) & ""))
                    If rsPerson.EOF = False Then
                        firstName = "" & rsPerson.Fields("first_name").Value
                        lastName = "" & rsPerson.Fields("last_name").Value
                        ' The space is added only when both names exist, so first "Ann" with no
                        ' last name gives "Ann".
                        If firstName <> "" And lastName <> "" Then
                            fullName = firstName & " " & lastName
                        Else
                            fullName = firstName & lastName
                        End If
                        ' Semicolons are removed before the 50-character cut, so the result never
                        ' contains ';' and is at most 50 characters.
                        fullName = Replace(fullName, ";", "")
                        R_Card = Left(fullName, 50)
                        PID = CSng(rsPerson.Fields("ID").Value)
                        ' Only the listed event codes write to PERSONNEL; the default blank evt
                        ' updates nothing.
                        Select Case evt
                            Case "RO001", "RO002", "RO020", "RO021", "RO024", "RO025", "RO044", "RO045", "RO071", "RO074", "RO075"
                                ' Padr has quotes doubled for the quoted literal, but dt on the
                                ' next line goes in unquoted, so the caller must supply it already
                                ' in SQL literal form.
                                DB_Access.Execute(OS.TSQL("update Personnel set [last_reader] = '" & Replace(Padr, "'", "''") & "' where id = " & PID))
                                DB_Access.Execute(OS.TSQL("update Personnel set [last_used] = " & dt & " where id = " & PID))
                                ' A subset of the codes above also checks the person's
                                ' alarm_integration row for this reader.
                                Select Case evt
                                    Case "RO001", "RO002", "RO024", "RO025", "RO074", "RO075"
                                        ' A null or zero ai_id skips the alarm lookup.
                                        aiId = Val("0" & rsPerson.Fields("ai_id").Value)
                                        If aiId > 0 Then
                                            rsAlarm = New ADODB.Recordset
                                            rsAlarm.ActiveConnection = DB_Access
                                            rsAlarm.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                            rsAlarm.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                            rsAlarm.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                            rsAlarm.Open(OS.TSQL("select Controller_Address,Disarm_Areas from alarm_integration where AI_ID = " & aiId & " and reader = '" & Replace(Padr, "'", "''") & "'"))
                                            If rsAlarm.EOF = False Then
                                                controllerAddress = "" & rsAlarm.Fields("controller_address").Value
                                                ' controller_address is split at its first dot, e.g.
                                                ' "3.12" gives pos 2, driverNum 3, areaController
                                                ' 12; with no dot nothing is sent.
                                                pos = CShort(InStr(controllerAddress, "."))
                                                If pos <> 0 Then
                                                    driverNum = CShort(Val("0" & Left(controllerAddress, pos - 1)))
                                                    areaController = CShort(Val("0" & Mid(controllerAddress, pos + 1)))
                                                    disarmAreas = "" & rsAlarm.Fields("disarm_areas").Value
                                                    If disarmAreas <> "" Then
                                                        ' pos is reused as the loop counter, and
                                                        ' disarm_areas is read right to left: for "0101",
                                                        ' pos 1 reads the last character '1' and pos 3 reads
                                                        ' the second '1', so areas 01 and 03 are sent.
                                                        For pos = 1 To CShort(Len(disarmAreas))
                                                            If Mid(disarmAreas, Len(disarmAreas) - (pos - 1), 1) = "1" Then
                                                                ' For driverNum 3, areaController 12 and pos 1 this
                                                                ' sends "001 012 !O01," to RemotePath\Drivers\3.
                                                                PEL.DynScrn_Req(RemotePath & "\Drivers\" & driverNum, "001 " & Right("000" & areaController, 3) & " !O" & Right("00" & pos, 2) & ",")
                                                            End If
                                                        Next pos
                                                    End If
                                                End If
                                            End If
                                            ' This Close runs for any nonzero aiId, whether or not
                                            ' a row or a valid address was found.
                                            rsAlarm.Close()
                                        End If
                                End Select
                        End Select
                    Else
                        R_Card = "Not in Database"
                        PID = 0
                    End If
                    rsPerson.Close()
                Else
                    R_Card = "Not in Database"
                    PID = 0
                End If
            End If
        End If
        Exit Function
' errName is not set in this function, so the message shows whatever value it last held; Resume
' Next continues with the statement after the one that failed.
L4:
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Returns one column fld of the person holding this card number, or "" when standalone, when
    ''' the card is zero or not all digits, or when nothing matches.
    ''' </summary>
    Public Function r_card2(ByVal cn As String, ByVal fld As String) As String
        On Error Resume Next
        r_card2 = ""
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            Dim cardValue As Double
            If Val("0" & cn) = 0 Then
                r_card2 = ""
            ElseIf CardNumberText(cn) <> "" Then
                rs = New ADODB.Recordset
                rs.ActiveConnection = DB_Access
                rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' fld is used both as the selected column and as the field name read back, so it
                ' must be a single plain column name.
                rs.Open(OS.TSQL("select " & fld & " from PERSONNEL where card_number = " & CardNumberText(cn) & " or card_number2 = " & CardNumberText(cn) & ""))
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
    End Function

    ''' <summary>
    ''' Returns the trimmed text when every character is an ASCII digit, otherwise ""; " 0042 "
    ''' gives "0042" and "12-3" gives "". Callers insert the result unquoted into the query.
    ''' </summary>
    Private Function CardNumberText(ByVal cn As String) As String
        Dim s As String = Trim(cn)
        If s = "" Then Return ""
        For Each ch As Char In s
            If ch < "0"c OrElse ch > "9"c Then Return ""
        Next
        Return s
    End Function

    ''' <summary>
    ''' Returns the description of schedule tz in region r, or "" when standalone or not found.
    ''' </summary>
    Public Function r_timesched(ByVal tz As Short, ByVal r As Short) As String
        On Error Resume Next
        r_timesched = ""
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Access
            r_timesched = ""
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(OS.TSQL("select description from TimeSchedule_Descriptions where timeschedule_id = " & tz & " and region_id = " & r))
            If rs.EOF = False Then
                r_timesched = CStr(rs.Fields("description").Value)
            End If
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Reads column fd from table tbl for macro am; unlike r_trigger and r_area, gt is used as the
    ''' whole controller address with no Driver_ID prefix.
    ''' </summary>
    Public Function r_Macro(ByVal fd As String, ByVal tbl As String, ByVal gt As String, ByVal am As Short) As String
        On Error Resume Next
        r_Macro = ""
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            r_Macro = ""
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(OS.TSQL("select " & fd & " from " & tbl & " where macro_id = " & am & " and controller_address = '" & Replace(gt, "'", "''") & "'"))
            If rs.EOF = False Then
                r_Macro = "" & rs.Fields(fd).Value
            End If
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Returns a trigger description; the address is built as Driver_ID &amp; "." &amp; gt, so
    ''' Driver_ID 3 and gt "12" match '3.12'.
    ''' </summary>
    Public Function r_trigger(ByVal gt As String, ByVal am As Short) As String
        On Error Resume Next
        r_trigger = ""
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            r_trigger = ""
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(OS.TSQL("select description from triggers where trigger_id = " & am & " and controller_address = '" & Driver_ID & "." & Replace(gt, "'", "''") & "'"))
            If rs.EOF = False Then
                r_trigger = "" & rs.Fields("description").Value
            End If
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Returns column fd of the sub-controller at address adr; the address column is selected as
    ''' well but only fd is returned.
    ''' </summary>
    Public Function r_Sub(ByVal fd As String, ByVal adr As String) As String
        On Error Resume Next
        r_Sub = ""
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(OS.TSQL("select address," & fd & " from sub_controllers where address = '" & Replace(adr, "'", "''") & "'"))
            If rs.EOF = False Then
                r_Sub = "" & rs.Fields(fd).Value
            Else
                r_Sub = ""
            End If
            rs.Close()
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Same address rule as r_trigger, but reads area_control keyed by area_number.
    ''' </summary>
    Public Function r_area(ByVal gt As String, ByVal am As Short) As String
        On Error Resume Next
        r_area = ""
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(OS.TSQL("select description from area_control where area_number = " & am & " and controller_address = '" & Driver_ID & "." & Replace(gt, "'", "''") & "'"))
            If rs.EOF = False Then
                r_area = "" & rs.Fields("description").Value
            Else
                r_area = ""
            End If
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Returns column fld of the EVENT_Descriptions row for event id en, substituting a default
    ''' when the value is empty.
    ''' </summary>
    Public Function r_event_desc(ByVal en As String, ByVal fld As String) As String
        r_event_desc = ""
        If StandAlone_Mode = 0 Then
            On Error Resume Next
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Access
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(OS.TSQL("select " & fld & " from EVENT_Descriptions where event_id = '" & Replace(en, "'", "''") & "'"))
            If rs.EOF = False Then
                r_event_desc = "" & rs.Fields(fld).Value
            Else
                r_event_desc = ""
            End If
            rs.Close()
            ' The comparison ignores case, so "RouteID" also defaults to "0"; every other empty
            ' field becomes "999". In standalone mode this block never runs and "" is returned.
            Select Case LCase(fld)
                Case "routeid"
                    If r_event_desc = "" Then
                        r_event_desc = "0"
                    End If
                Case Else
                    If r_event_desc = "" Then
                        r_event_desc = "999"
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' Maps an event id to a resource string: the two-letter prefix picks a base in steps of 1000
    ''' and the last three characters are added, so "RO001" gives 25000 + 1 = 25001. An unlisted
    ''' prefix leaves baseId 0, and a non-numeric suffix adds 0.
    ''' </summary>
    Public Function res_event_desc(ByVal eid As String) As Object
        Dim baseId As Short
        Dim result As Object
        Select Case Left(eid, 2)
            Case "AZ"
                baseId = 15000
            Case "CE"
                baseId = 16000
            Case "DO"
                baseId = 17000
            Case "HS"
                baseId = 18000
            Case "II"
                baseId = 19000
            Case "IO"
                baseId = 20000
            Case "MC"
                baseId = 21000
            Case "OO"
                baseId = 22000
            Case "PO"
                baseId = 23000
            Case "RI"
                baseId = 24000
            Case "RO"
                baseId = 25000
            Case "SA"
                baseId = 26000
            Case "SE"
                baseId = 27000
            Case "TC"
                baseId = 28000
            Case "TS"
                baseId = 29000
            Case "UC"
                baseId = 30000
            Case "PC"
                baseId = 31000
        End Select
        result = OS.IS2_Lib.Resource_Str(baseId + Val(Right(eid, 3)))
        Return result
    End Function

    ''' <summary>
    ''' Reads column fld from table DB by address; in standalone mode only the controllers, drivers
    ''' and devices tables fall back to the config file, and any other table returns "".
    ''' </summary>
    Public Function r_device(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String
        Dim section As String
        Dim rs As ADODB.Recordset
        r_device = ""
        If StandAlone_Mode = 0 Then
            On Error GoTo L2
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(OS.TSQL("select " & fld & " from " & DB & " where address = '" & Replace(ga, "'", "''") & "'"))
            If rs.EOF = False Then
                r_device = "" & rs.Fields(fld).Value
            End If
            rs.Close()
            ' Leaving here keeps a successful database read from falling through to the config
            ' fallback below.
            Exit Function
        End If
        Select Case LCase(DB)
            Case "controllers", "drivers", "devices"
                ' Dropping the last letter keeps the caller's casing: DB "Drivers" with ga "3"
                ' reads section "Driver_3".
                section = Left(DB, Len(DB) - 1)
                r_device = OS.Read_Config(section & "_" & ga, fld)
        End Select
        Exit Function
' Unlike R_Card, this handler names itself in errName before showing the message.
L2:
        errName = "err_r_device"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Reads column fld from table DB by driver_id; ga is inserted unquoted, so it must be numeric
    ''' text. Standalone mode returns "" with no fallback.
    ''' </summary>
    Public Function r_driver(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String
        r_driver = ""
        If StandAlone_Mode = 0 Then
            On Error GoTo L0
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(OS.TSQL("select " & fld & " from " & DB & " where driver_id = " & ga & ""))
            If rs.EOF = False Then
                r_driver = "" & rs.Fields(fld).Value
            End If
            rs.Close()
        End If
        Exit Function
L0:
        errName = "err_r_driver"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Reads key fld from section ga of LocalPath\Data\&lt;DB&gt;.dat whatever StandAlone_Mode is;
    ''' a missing key returns "".
    ''' </summary>
    Public Function r_devicel(ByVal DB As String, ByRef ga As String, ByVal fld As String) As String
        Dim buffer, fileName As String
        Dim length As Short
        Dim value As String = ""
        buffer = ""
        fileName = ""
        fileName = LocalPath & "\Data\" & DB & ".dat"
        buffer = Space(512)
        ' The API returns the count of characters copied, so Left drops the space padding; values
        ' longer than the 512-character buffer come back cut short.
        length = CShort(GetPrivateProfileString(ga, fld, "", buffer, Len(buffer), fileName))
        value = Left(buffer, length)
        Return value
    End Function

End Module
