' Reads one controller's PDA data file and turns its Locks, Card Formats and Credentials entries
' into Onity lock settings, ACF and smart-card format lists and per-lock user lists; it also marks
' a controller online and registers event descriptions in the database. Build_Settings and the
' three list builders each read the same PDA file under RemotePath, chosen by Driver_ID and a
' three-digit controller number, and split each entry on spaces into positional fields. Go_Online
' updates the in-memory Controller entry, then the status file, then the IO request and the
' controllers table, and logs only the change into status 1.
Imports OnityInterface

Partial Module m_cnr

    Sub Go_Online(ByVal ca As UInteger)
        ' On Error Resume Next lets every later step run even if an earlier one fails, so a failed
        ' status write still leads to the IO request, database update and list entry.
        On Error Resume Next

        Dim tString As String = ""
        Dim i As UInteger

        i = ca
        Dim cmt_extra As String
        ' The PO001 event is logged only when the controller was not already at status 1, so
        ' repeated calls for an online controller log nothing, while the status file, IO request
        ' and database update run every time.
        If Controller(i).Status <> 1 Then
            Controller(i).Status = 1
            cmt_extra = CStr(Driver_ID) & "." & ca
            F_logevent("0", cmt_extra, "PO001", "", "")

        End If
        ' The status record is semicolon-separated: state 1, address, serial number, IP and model,
        ' stored with the controller address as its key.
        tString = "1;" & ca & ";" & Controller(i).serial_num & ";" & Controller(i).IP & ";" & Controller(i).Model
        Write_Info("Status_Drivers", "" & CStr(ca), tString, "\Status\Driver")

        ' Request input/output(door) data
        Request_IO(ca, True)

        ' Write driver status to the database
        DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=1 where address = '" & Driver_ID & "." & ca & "'"))

        Add_List("Status Online:  OWL=" & ca)

    End Sub

    ' Add event ID and text to the database
    Sub Add_Event_Type(ByVal evt As String, ByVal desc As String, ByVal lt As Int16)
        ' On any error the handler reports it through show_err and resumes at the next statement,
        ' so a failed lookup can still reach the insert and rs.Close.
        On Error GoTo ERR_Add_Event_Type

        Dim rs = New ADODB.Recordset()
        rs.ActiveConnection = DB_Access
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Single quotes in the event ID are doubled so it can sit inside the SQL string literal;
        ' the insert escapes the description the same way.
        rs.Open(TSQL("select * from event_descriptions where event_id = '" & Replace(evt, "'", "''") & "'"))
        ' The insert runs only when no row matches, so calling this again for an existing event ID
        ' leaves its description and log type unchanged; new rows start with Triggerred 0.
        If rs.EOF Then
            DB_Access.Execute("INSERT INTO Event_Descriptions (Event_ID, Description, Log_Type, Triggerred) " & _
                        "VALUES ('" & Replace(evt, "'", "''") & "','" & Replace(desc, "'", "''") & "', " & lt & ", 0)")
        End If
        rs.Close()
        Exit Sub

ERR_Add_Event_Type:
        errName = "ERR_Add_Event_Type"
        show_err(errName & ":  " & Err.Description)
        Resume Next

    End Sub


    ' Build setting for specific lock config
    Function Build_Settings(ByVal cnr As UInteger, ByVal LockID As UInteger) As LockSettings
        Dim s() As String
        Dim d() As String
        Dim lockname As String
        Dim Bit_String As String
        Dim lockwait As UInteger
        Dim evtID As List(Of EventID)
        Dim tString As String
        Dim config As New LockSettings()


        evtID = New List(Of EventID)()
        ' The entry comes from the Locks section under key controller.lock, in the file whose
        ' extension is the controller number padded to three digits: controller 7, lock 2 reads
        ' key 7.2 from PDA.007.
        tString = Trim(IS2_Lib.read_info(RemotePath & "\Drivers\" & Driver_ID & "\Data\PDA." & Right("000" & cnr, 3), "Locks", cnr & "." & LockID))
        tString = Trim(tString)
        s = Split(tString, " ")

        ' Get HYID type for OS32-WAP communcation protocol
        lockwait = LockNum(cnr, LockID)

        lockname = ""
        ' Splitting on double quotes puts the text between the first pair of quotes in d(1), so
        ' the entry must contain a quoted name.
        d = Split(tString, Chr(34))
        lockname = Trim(d(1))

        ' Fixed protocol defaults; only the badge and reissue lengths, channel ID, lock name and
        ' the positional fields below come from data.
        config.badgeLength = Badge_Length
        config.issueCodeLength = Reissue_Length
        config.issueCodeLookAhead = 5
        config.dateFormat = OnityDateFormat.mm_dd_yyyy
        config.authorization = 0
        config.hostWaitTime = 5
        config.lockRetryCount = 3
        config.lockTimeout = 5
        config.LMSRetryCount = 3
        config.LMSTimeout = 6
        config.wapChannelID = CByte(Val("0" & Controller(cnr).Channel_ID))
        config.lockName = lockname
        config.enableDST = 1

        If Val(s(5)) = 0 Then
            config.standardOpenTime = 6
        Else
            config.standardOpenTime = Val(s(5))
        End If

        config.radioPower = Val(s(6))
        config.enableDoorHeldAlarm = True

        ' Door-held time is twice field 4 with a floor of 5: field 4 = 2 gives 4, which is raised
        ' to 5, and field 4 = 10 gives 20. The alarm time copies the result.
        If Val(s(4)) * 2 < 5 Then
            config.doorHeldOpenTime = 5
        Else
            config.doorHeldOpenTime = 2 * Val(s(4))
        End If

        config.doorHeldOpenAlarmTime = config.doorHeldOpenTime

        config.extendedOpenTime = Val(s(8))
        config.extendedDoorHeldOpen = Val(s(9))

        ' Field 10 goes through Dec2Bin, is left-padded with zeros and cut to its last eight
        ' characters. Position 8 is read for the keypad, 7 for office mode, and so on leftward to
        ' 2 for card precedence. If Dec2Bin returns "101", keypad and blocked mode are on and
        ' office mode is off.
        Bit_String = Right("00000000" & Dec2Bin("" & Val(s(10))), 8)
        config.enableKeypad = BitBool(Val("0" & Mid(Bit_String, 8, 1)))
        config.enableOfficeMode = BitBool(Val("0" & Mid(Bit_String, 7, 1)))
        config.enableBlockedMode = BitBool(Val("0" & Mid(Bit_String, 6, 1)))
        config.enableBuzzer = BitBool(Val("0" & Mid(Bit_String, 5, 1)))
        config.enableLatchMonitor = BitBool(Val("0" & Mid(Bit_String, 4, 1)))
        config.enableDoorSensor = BitBool(Val("0" & Mid(Bit_String, 3, 1)))
        config.cardPrecedence = BitBool(Val("0" & Mid(Bit_String, 2, 1)))

        ' Any nonzero frequency-agility setting enables agility; an empty one reads as 0.
        config.frequencyAgility = Not (Val("0" & Controller(cnr).Frequency_Agility) = 0)

        ' The heartbeat rate has a floor of 60: a field 7 of 30, or an empty field, gives 60,
        ' while 120 stays 120.
        If Val("0" & s(7)) < 60 Then
            config.heartbeatRate = 60
        Else
            config.heartbeatRate = Val("0" & s(7))
        End If

        config.enableAFCExit = False
        config.enableAFCEntry = False
        config.enableAFCRelock = False

        config.deadboltEndAFC = True
        config.relockTimer = CInt(12)
        config.enableOfficeMode = True

        Return config
    End Function

    Function Build_Formats(ByVal cnr As String) As List(Of ACFFormat)
        Dim d(), s As String
        Dim j, i As Int16
        Dim acfFormats As New List(Of ACFFormat)()
        Dim acf As New ACFFormat()

        ' The four Card Formats slots 0 to 3 are read, and empty slots are skipped.
        For i = 0 To 3
            s = Trim(IS2_Lib.read_info(RemotePath & "\Drivers\" & Driver_ID & "\Data\PDA." & Right("000" & cnr, 3), "Card Formats", "" & i))
            If s = "" Then Continue For
            d = Split(s, " ")
            ' Field 3 is a zero-based priority, so valid entries give j from 1 to 4 and any other
            ' value drops the slot. Field 6 picks the kind: 1 to 5 give a parity-checked ACF
            ' layout, 6 gives an Integra format with no bit layout, and anything else is ignored.
            j = Val("0" & d(3)) + 1
            Select Case j
                Case 1, 2, 3, 4
                    Select Case Val("0" & d(6))
                        Case 1 To 5
                            ' A new object is made for each slot because the list stores
                            ' references; reusing acf would leave every entry equal to the last
                            ' one.
                            acf = New ACFFormat()
                            acf.parType = ParityType.parity_true
                            acf.acfType = ACFFormatType.format_acf
                            acf.priority = Byte.Parse(j)
                            ' Layout fields are 8 total bits, 4 facility code, 14 and 13 facility
                            ' start and width, 16 and 15 card start and width, and 10 and 11 even
                            ' and odd parity masks. Val's number is turned back into text for
                            ' Parse, so a value too large for the target type, or one with a
                            ' fraction, raises an exception out of the function.
                            acf.totalBitCount = UShort.Parse(Val("0" & d(8)))
                            acf.facilityCode = UInteger.Parse(Val("0" & d(4)))
                            acf.facilityCodeStartIndex = Byte.Parse(Val("0" & d(14)))
                            acf.facilityCodeNumBits = Byte.Parse(Val("0" & d(13)))
                            acf.cardNumberStartIndex = Byte.Parse(Val("0" & d(16)))
                            acf.cardNumberNumBits = Byte.Parse(Val("0" & d(15)))
                            acf.evenParityInfo = UShort.Parse(Val("0" & d(10)))
                            acf.oddParityInfo = UShort.Parse(Val("0" & d(11)))
                            acfFormats.Add(acf)
                            Log_Error_Events("Card Format " & j & ":bitcount=" & acf.totalBitCount & ":facility=" & acf.facilityCode)
                        Case 6
                            acf = New ACFFormat()
                            acf.priority = Byte.Parse(j)
                            acf.acfType = ACFFormatType.format_integra
                            acf.parType = ParityType.parity_none
                            acfFormats.Add(acf)
                            Log_Error_Events("Card Format " & j & ":  Integra Format")
                    End Select
            End Select
        Next i
        Return acfFormats
    End Function

    Function Build_scfFormats(ByVal cnr As String) As List(Of SCFFormat)
        Dim d() As String
        Dim s As String
        Dim i, j As Int16
        Dim scfs As New List(Of SCFFormat)()
        Dim scf As New SCFFormat()

        For i = 0 To 3
            s = Trim(IS2_Lib.read_info(RemotePath & "\Drivers\" & Driver_ID & "\Data\PDA." & Right("000" & cnr, 3), "Card Formats", "" & i))
            If s <> "" Then
                d = Split(s, " ")
                j = CShort(Val("0" & d(3)) + 1)

                ' Entries with fewer than seven fields are skipped before field 6 is read.
                If UBound(d) < 6 Then GoTo NEXT_I

                Select Case j
                    Case 1, 2, 3, 4
                    Case Else
                        GoTo NEXT_I
                End Select

                Select Case Val("0" & d(6))
                    Case 1 To 7
                        If (Val("0" & d(6)) >= 2) And (Val("0" & d(6)) <= 7) Then
                            scf = New SCFFormat()
                            scf.priorityNum = Byte.Parse("" & j)
                            ' Types 2 to 5 map to magstripe and the 4, 8 and 16 variants. Field 3
                            ' = 1 and field 6 = 4 give an scf_8 entry at priority 2.
                            Select Case Val("0" & d(6))
                                Case 2
                                    scf.formatType = SCFFormatType.format_magstripe
                                Case 3
                                    scf.formatType = SCFFormatType.format_scf_4
                                Case 4
                                    scf.formatType = SCFFormatType.format_scf_8
                                Case 5
                                    scf.formatType = SCFFormatType.format_scf_16
                            End Select

                            ' Types 6 and 7 build an object that is never added, and type 1 builds
                            ' nothing, so the list holds only types 2 to 5.
                            If (Val("0" & d(6))) >= 2 AndAlso (Val("0" & d(6))) <= 5 Then
                                scfs.Add(scf)
                                Log_Error_Events("Smart Card Format " & j & ":format type=" & Val("0" & d(6)))
                            End If
                        End If
                End Select
            End If
NEXT_I:
        Next i
        Return scfs

    End Function


    ' Build all the cards, this is the heaviest process
    Function Build_Cards(ByVal cnr As String, ByVal LockID As UInteger) As List(Of OnityUser)
        Dim t As String
        Dim a As UInteger
        Dim i As Int16
        Dim x As ULong
        Dim d() As String
        Dim tSlot As Boolean = False
        Dim key As String
        Dim b As Boolean = False

        Dim c As UShort
        Dim s As String
        Dim p As UShort
        Dim aclEntry As UShort
        Dim j As Integer
        Dim Bit_String As String
        Dim ts_num As UShort
        Dim people As New List(Of OnityUser)()
        Dim card As OnityUser

        i = 0


        ' This controller's region is passed to every ACL_Check lookup below.
        p = IS2_Lib.Region_Return(Driver_ID & "." & cnr)

        ' Credential keys 0 to 5000 are probed one at a time, which makes this the slowest
        ' builder; absent keys read as empty and are skipped.
        For c = 0 To 5000
            s = Trim(IS2_Lib.read_info(RemotePath & "\Drivers\" & Driver_ID & "\Data\PDA." & Right("000" & cnr, 3), "Credentials", "" & c))
            If s <> "" Then

                d = Split(s, " ")

                If UBound(d) < 8 Then
                    GoTo NEXT_RECORD
                End If

                x = Val("0" & d(4))
                a = Val("0" & d(5))
                ' The field 3 flags become eight characters: position 6 sets both lockOwner and
                ' blockingOverride, position 5 sets ADA, and position 8 gates ACL-based access
                ' below.
                Bit_String = Right("00000000" & Dec2Bin("" & Val("0" & d(3))), 8)
                ts_num = 0

                ' Store only card that's authorized for the specific lock plus a few other information
                ts_num = Val(d(24 + ACL_CARD_MAX + (2 * LockID - 1)))

                ' A nonzero direct schedule adds the card once and skips the ACL scan.
                If ts_num > 0 Then
                    t = "" & x & " " & a & " " & ts_num & " " & Mid(Bit_String, 6, 1) & " " & Mid(Bit_String, 5, 1) & " 0 0"
                    If Val("0" & Mid(Bit_String, 6, 1)) = 0 Then b = False Else b = True
                    If Val("0" & Mid(Bit_String, 5, 1)) = 0 Then tSlot = False Else tSlot = True

                    card = New OnityUser()
                    card.badgeID = x
                    card.issueCode = a
                    card.timeScheduleID = ts_num
                    card.dateFormat = OnityDateFormat.mm_dd_yyyy
                    card.lockOwner = b
                    card.blockingOverride = b
                    card.ADA = tSlot
                    people.Add(card)
                    card = Nothing
                    Log_Error_Events("PDA:  Add to List for WAP " & cnr & " Lock " & LockID & " -> Add Card " & x & " with TS " & ts_num & " (IssueID=" & a & "  VIP=" & b & "  ADA=" & tSlot & ")")

                    Log_Error_Events("*** ACRG " & Driver_ID & "." & cnr & " Lock ID " & LockID & " and TS=" & ts_num)

                Else  ' If ts_num = 0, then search all the ACL
                    ' Otherwise fields 7 to 6 + ACL_CARD_MAX hold ACL entries. Each nonzero entry
                    ' is resolved by ACL_Check against region p and the key
                    ' driver.controller.lock.R1, and each positive schedule adds its own
                    ' OnityUser, so one badge can appear several times with different schedules.
                    For j = 7 To 7 + ACL_CARD_MAX - 1
                        aclEntry = Val("0" & d(j))
                        If aclEntry > 0 Then
                            key = "" & Driver_ID & "." & cnr & "." & LockID & ".R1"
                            ts_num = ACL_Check(p, aclEntry, key)
                            If ts_num > 0 Then
                                ' In this branch a card is added only when the last flag character
                                ' is 1; the direct-schedule branch does not test it.
                                If Right(Bit_String, 1) = "0" Then
                                    Continue For
                                End If
                                t = "" & x & " " & a & " " & ts_num & " " & Mid(Bit_String, 6, 1) & " " & Mid(Bit_String, 5, 1) & " 0 0"
                                If Val("0" & Mid(Bit_String, 6, 1)) = 0 Then b = False Else b = True
                                If Val("0" & Mid(Bit_String, 5, 1)) = 0 Then tSlot = False Else tSlot = True

                                card = New OnityUser()
                                card.badgeID = x
                                card.issueCode = a
                                card.timeScheduleID = ts_num
                                card.dateFormat = OnityDateFormat.mm_dd_yyyy
                                card.lockOwner = b
                                card.blockingOverride = b
                                card.ADA = tSlot
                                people.Add(card)
                                card = Nothing
                                Log_Error_Events("PDA:  Add to List for WAP " & cnr & " Lock " & LockID & " -> Add Card " & x & " with TS " & ts_num & " (IssueID=" & a & "  VIP=" & b & "  ADA=" & tSlot & ")")

                            End If
                        End If
                    Next j

                End If
            End If
NEXT_RECORD:
        Next c
        ' The caller receives the list reference, so clearing the local variable afterwards does
        ' not affect it.
        Build_Cards = people
        people = Nothing

    End Function

End Module
