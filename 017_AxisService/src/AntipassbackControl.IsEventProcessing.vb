' ProcessISEvent works through every entry in a message's results dictionary. Each entry is a
' pipe-delimited controller event, and the code dispatches on its event code to update the
' per-slot Controller record, log the event, trigger macros, write to the hardware database or
' take a controller online or offline. For reader events the AccessEvent flag on each controller
' acts as a toggle between consecutive swipes, so the name logged for one event depends on the
' events before it. Each record is processed inside its own Try, so a failure is logged and the
' loop moves on to the next key. The elapsed time for the whole batch is logged at the end.
Imports IS2000Common

Partial Module AntipassbackControl
    Private Sub ProcessISEvent(ByRef msgToProcess As IS2000Common.ISMessage)
        ' Holds the current record text for the Catch and trace log lines. It keeps its value
        ' across iterations, so if reading Item(key) fails, the logs show the previous record.
        Dim sResults As String = Nothing
        Dim key As String
        Dim aResults As String()
        Dim nSlot As UInt32
        Dim device_key As String
        Dim nExtension As UInt32
        Dim strName As String
        Dim strTime As String
        Dim strSlot As String
        Dim strValue As String
        Dim strCount As String
        Dim strMessage As String
        Dim personnel_key As String
        Dim active_bits As String
        Dim nRegion As Integer
        Dim token As String
        Dim nIndex As Integer
        Dim strIPAddress As String
        ' Times the whole batch of results, not each record; the total is reported after the loop.
        Dim timer As Stopwatch = New Stopwatch()

        timer.Start()

        strIPAddress = msgToProcess.IPAddress

        For Each key In msgToProcess.results.Keys
            Try
                sResults = msgToProcess.results.Item(key)
                ' Exit Try jumps past End Try, so empty records still get the trace line below but
                ' nothing else.
                If sResults = "" Then Exit Try
                ' Field layout: 0 event code, 1 timestamp, 2 slot, 3 value, 4 count or point
                ' number, 5 message, and an optional 6 that SE007 reads as firmware.
                aResults = Split(sResults, "|")

                ' Requires at least six fields, indices 0 to 5; shorter records are dropped
                ' without any error log.
                If UBound(aResults) > 4 Then
                    ' The "0" prefix makes an empty field give 0 instead of failing, e.g. "" -> 0
                    ' and "3" -> 3.
                    nSlot = CUInt(Val("0" & aResults(2)))
                    ' The count field is zero-based while readers are numbered from one, so count
                    ' "0" gives reader 1 and "1" gives reader 2. Several cases below re-read the
                    ' raw field without the +1.
                    nExtension = CUInt(Val("0" & aResults(4)) + 1)
                    strName = aResults(0)
                    strTime = aResults(1)
                    strSlot = aResults(2)
                    strValue = aResults(3)
                    strCount = aResults(4)
                    strMessage = aResults(5)
                    Select Case strName
                        Case "RO022", "RO024" 'pin status or granted
                            ' E.g. slot 3 with count 0 gives Driver_ID & ".3.0.R1".
                            device_key = Driver_ID & "." & nSlot & ".0.R" & nExtension

                            ' RO022 only builds the key; it is neither logged nor sent to a macro.
                            If strName = "RO024" Then
                                Call Global_APB(device_key, strMessage)
                            End If

                        Case "RO001", "RO002", "RO003", "RO004", "RO005", "RO006", "RO007", "RO008", "RO009", "RO010",
                             "RO011", "RO012", "RO013", "RO014", "RO015", "RO016", "RO017", "RO018", "RO019", "RO020",
                             "RO021", "RO025", "RO026", "RO027", "RO028", "RO029", "RO040", "RO060", "RO061", "RO062",
                             "RO063", "RO075"
                            device_key = Driver_ID & "." & nSlot & ".0.R" & nExtension

                            ' In the pairing cases, the first event of a pair is renamed RO074 and
                            ' sets AccessEvent to 1; the next event clears it and keeps its own
                            ' name.
                            If strName = "RO075" Then
                                Select Case Controller(nSlot).DoorSetup
                                    Case 0, 2
                                        'ignore n & ipass and direct (i.e. no door monitor no passback)
                                        If Controller(nSlot).AccessEvent = 0 Then
                                            strName = "RO074"
                                            Controller(nSlot).AccessEvent = 1
                                        Else
                                            Controller(nSlot).AccessEvent = 0
                                        End If
                                    Case 1
                                        'old door logic only the first man
                                        Select Case Controller(nSlot).FirstMan(1)
                                            Case 1 'NoDoor Monitor ACCESS EVENT
                                                If Controller(nSlot).AccessEvent = 0 Then
                                                    strName = "RO074"
                                                    Controller(nSlot).AccessEvent = 1
                                                Else
                                                    Controller(nSlot).AccessEvent = 0
                                                End If
                                            Case 2 'if door monitor
                                                ' The rename to RO001 happens after the If/ElseIf
                                                ' chain has already been chosen, so the RO001 logic
                                                ' below does not run for it; it is only logged as
                                                ' RO001.
                                                If nExtension <> 2 Then
                                                    strName = "RO001"
                                                Else
                                                    Controller(nSlot).AccessEvent = 0
                                                End If
                                        End Select
                                End Select
                                ' The section is built from CurrentController, not nSlot, padded
                                ' to three digits, e.g. 7 -> "Status\Controller007".
                                Write_Info("Status_Controllers", "AccessEvent", CStr(Controller(nSlot).AccessEvent) & "", "Status\Controller" & Right("000" & CStr(CurrentController), 3))

                            ElseIf strName = "RO001" Then
                                Select Case Controller(nSlot).DoorSetup
                                    Case 1 'old door logic only the first man
                                        Select Case Controller(nSlot).FirstMan(1)
                                            Case 1 'NoDoor Monitor ACCESS EVENT
                                                If Controller(nSlot).AccessEvent = 0 Then
                                                    strName = "RO074"
                                                    Controller(nSlot).AccessEvent = 1
                                                Else
                                                    'don't really know what to do if you get a second swipe in a no door monitor maybe verified
                                                    strName = "RO075"
                                                    Controller(nSlot).AccessEvent = 0
                                                    ' Restores this reader's mode from the device's
                                                    ' Default_Reader_Mode, or 0 when that is unset. It
                                                    ' then publishes "mode|DateTime" as the reader's
                                                    ' state.
                                                    Controller(nSlot).DoorVerify(nExtension) = Val("0" & r_device("devices", device_key, "Default_Reader_Mode"))
                                                    Call IS2_Lib.Update_State(Controller(nSlot).DoorVerify(nExtension) & "|" & Controller(nSlot).DateTime, Driver_ID & "." & nSlot & ".0.R" & nExtension)
                                                End If
                                            Case 2 'if door monitor
                                                ' With a door monitor, only reader 1 can open a pair
                                                ' and only reader 2 can close it. Any other
                                                ' combination leaves both the name and the flag
                                                ' unchanged.
                                                If Controller(nSlot).AccessEvent = 0 And nExtension = 1 Then
                                                    strName = "RO074"
                                                    Controller(nSlot).AccessEvent = 1
                                                ElseIf Controller(nSlot).AccessEvent = 1 And nExtension = 2 Then
                                                    Controller(nSlot).AccessEvent = 0
                                                    strName = "RO075"
                                                    Controller(nSlot).DoorVerify(nExtension) = Val("0" & r_device("devices", device_key, "Default_Reader_Mode"))
                                                    Call IS2_Lib.Update_State(Controller(nSlot).DoorVerify(nExtension) & "|" & Controller(nSlot).DateTime, Driver_ID & "." & nSlot & ".0.R" & nExtension)
                                                End If
                                        End Select
                                    Case 0, 2
                                        'if not inter-card timed out and controller is set for 1-card no interlock or 2-card no interlock
                                        If Controller(nSlot).FirstMan(nExtension) = 1 Then 'added this line because once in a blue moon it doesnot exist in the array
                                            If Controller(nSlot).AccessEvent = 0 Then 'GLOBAL_APB is really access pending in two card logic
                                                strName = "RO074"
                                                Controller(nSlot).AccessEvent = 1
                                            Else
                                                'don't really know what to do if you get a second swipe in a no door monitor maybe verified
                                                strName = "RO075"
                                                Controller(nSlot).AccessEvent = 0
                                                Controller(nSlot).DoorVerify(nExtension) = Val("0" & r_device("devices", device_key, "Default_Reader_Mode"))
                                                Call IS2_Lib.Update_State(Controller(nSlot).DoorVerify(nExtension) & "|" & Controller(nSlot).DateTime, Driver_ID & "." & nSlot & ".0.R" & nExtension)
                                            End If
                                        End If
                                    Case 3
                                        ' Pads the Dec2Bin string of the card's user_flag to three
                                        ' characters, keeps the last three and tests the first of
                                        ' them. E.g. "101" gives "1" and passes, while "11"
                                        ' becomes "011" and fails.
                                        If Left(Right("000" & Dec2Bin(Val("0" & r_card2(strMessage & "", "user_flag")) & ""), 3), 1) = "1" Then
                                            ' Reader 1 counts flagged cardholders in and reader 2
                                            ' counts them out. Reader 1's mode switches to 7 on
                                            ' the first entry and back to 9 when the count falls
                                            ' to zero. E.g. two entries then two exits give counts
                                            ' 1, 2, 1, 0, and the mode becomes 9 at 0.
                                            Select Case nExtension
                                                Case 1
                                                    If CDbl(Controller(nSlot).DoorVerify(1)) <> 7 Then
                                                        Call Reader_Mode(nSlot, 1, 7)
                                                        Controller(nSlot).VIPCount = 1
                                                    Else
                                                        Controller(nSlot).VIPCount = Controller(nSlot).VIPCount + 1
                                                    End If
                                                Case 2
                                                    Controller(nSlot).VIPCount = Controller(nSlot).VIPCount - 1
                                                    ' Clamps the count so an exit without a matching
                                                    ' entry cannot drive it negative.
                                                    If Controller(nSlot).VIPCount <= 0 Then
                                                        Controller(nSlot).VIPCount = 0
                                                        If CDbl(Controller(nSlot).DoorVerify(1)) <> 9 Then
                                                            Call Reader_Mode(nSlot, 1, 9)
                                                        End If
                                                    End If
                                            End Select
                                        End If
                                End Select

                                Write_Info("Status_Controllers", "AccessEvent", CStr(Controller(nSlot).AccessEvent) & "", "Status\Controller" & Right("000" & CStr(CurrentController), 3))

                            ElseIf strName = "RO009" Then
                                If Trim(strMessage) = "" Then
                                    ' A denial with no card data is reclassified and logged as
                                    ' RO017.
                                    strName = "RO017"
                                Else
                                    ' Val plus & "" turns a missing id into "0" rather than an
                                    ' empty string.
                                    personnel_key = Val("0" & r_card2(strMessage & "", "id")) & ""
                                    ' Builds the person's region mask as a zero-padded string
                                    ' exactly Max_Regions characters long, cut from the right.
                                    active_bits = Right(StrDup(CInt(Max_Regions), "0") & Dec2Bin(CStr(r_Region(Val("0" & personnel_key)))), CInt(Max_Regions))
                                    nRegion = Region_Return(Driver_ID & "." & nSlot)
                                    token = Trim(strMessage)
                                    ' Region 1 maps to the rightmost character. E.g. with
                                    ' Max_Regions 4 and mask "0010", region 2 gives index 3, which
                                    ' is "1", so the check passes.
                                    nIndex = Max_Regions - (nRegion - 1)
                                    If Not Data_Error And personnel_key <> "" And Mid(active_bits, nIndex, 1) = "1" Then
                                        ' Without local Access_Control, the person's record is
                                        ' queued for download to the region; otherwise the swipe
                                        ' is checked directly against the reader and token.
                                        If Not Controller(nSlot).Access_Control Then
                                            Call IS2_Lib.Download_Manager("Is_Personnel", personnel_key & "", nRegion & "", "", "")
                                        Else
                                            Call Access_Control_Check(device_key, token, personnel_key, nRegion)
                                        End If
                                    End If
                                End If
                            End If

                            ' Every code in this group is logged and sent to macros under its
                            ' possibly rewritten name.
                            Call F_logevent(strTime, device_key, strName, strMessage, "")
                            Call Trigger_Macro(strName, device_key)

                        Case "PSTATE"
                            ' PSTATE uses the raw count as a one-based position. Int32.Parse
                            ' throws on a non-numeric message, which sends the record to the
                            ' Catch. It also normalises the text, e.g. "01" becomes "1".
                            nExtension = CUInt(Val("0" & aResults(4)))
                            Mid(Controller(nSlot).Outputs, nExtension, 1) = Int32.Parse(strMessage).ToString()
                            Mid(Controller(nSlot).Inputs, nExtension, 1) = Int32.Parse(strMessage).ToString()

                        Case "OO001", "OO002"
                            nExtension = CUInt(Val("0" & aResults(4)))

                            ' Points 1 to 8 are addressed as P devices and anything higher as O
                            ' devices shifted down by 8, e.g. count 10 gives O2.
                            Select Case nExtension
                                Case 1 To 8
                                    device_key = Driver_ID & "." & nSlot & ".0.P" & nExtension

                                    ' The last digit of the code minus one gives the state: OO001
                                    ' writes "0" and OO002 writes "1".
                                    Mid(Controller(nSlot).Outputs, nExtension, 1) = Val("0" & Right(strName, 1)) - 1 & ""
                                    Mid(Controller(nSlot).Inputs, nExtension, 1) = Val("0" & Right(strName, 1)) - 1 & ""

                                Case Else
                                    ' A count of 0 also lands here; subtracting 8 makes CUInt
                                    ' throw, so that record ends in the Catch log.
                                    nExtension = CUInt(Val("0" & nExtension) - 8)
                                    device_key = Driver_ID & "." & nSlot & ".0.O" & nExtension
                                    Mid(Controller(nSlot).Outputs, nExtension, 1) = Val("0" & Right(strName, 1)) - 1 & ""

                            End Select

                            Call F_logevent(strTime, device_key, strName, "", "")

                        Case "OO003", "OO004", "OO006"
                            ' Door events use the reader-style numbering with +1 from the count
                            ' field.
                            device_key = Driver_ID & "." & nSlot & ".0.D" & nExtension

                            If strName = "OO003" Then
                                ' Logs only when the stored door character actually changes, so
                                ' repeated reports of the same state are suppressed.
                                If Mid(Controller(nSlot).Doors, nExtension, 1) <> "0" Then
                                    Mid(Controller(nSlot).Doors, nExtension, 1) = "0"
                                    Call F_logevent(strTime, device_key, strName, "", "")
                                End If
                            ElseIf strName = "OO004" OrElse strName = "OO006" Then
                                ' OO004 and OO006 both record the same state, "1".
                                If Mid(Controller(nSlot).Doors, nExtension, 1) <> "1" Then
                                    Mid(Controller(nSlot).Doors, nExtension, 1) = "1"
                                    Call F_logevent(strTime, device_key, strName, "", "")
                                End If
                            Else
                                Call F_logevent(strTime, device_key, strName, "", "")
                            End If
                            Call Trigger_Macro(strName, device_key)

                        Case "IO001", "IO002", "IO012", "IO011", "IO008", "IO009"
                            ' Sensor events share the D key with the door events, again numbered
                            ' from count + 1.
                            device_key = Driver_ID & "." & nSlot & ".0.D" & nExtension

                            If strName = "IO011" Then
                                ' IO011 and IO012 log only on a change of the sensor character.
                                If Mid(Controller(nSlot).Sensors, nExtension, 1) <> "0" Then
                                    Mid(Controller(nSlot).Sensors, nExtension, 1) = "0"
                                    Call F_logevent(strTime, (device_key), strName, "", "")
                                End If
                            ElseIf strName = "IO012" Then
                                If Mid(Controller(nSlot).Sensors, nExtension, 1) <> "1" Then
                                    Mid(Controller(nSlot).Sensors, nExtension, 1) = "1"
                                    Call F_logevent(strTime, device_key, strName, "", "")
                                End If
                            ElseIf strName = "IO008" OrElse strName = "IO009" Then
                                ' IO008 and IO009 update the sensor character but are logged every
                                ' time, whether or not it changed.
                                If Mid(Controller(nSlot).Sensors, nExtension, 1) <> "1" Then
                                    Mid(Controller(nSlot).Sensors, nExtension, 1) = "1"
                                End If
                                Call F_logevent(strTime, device_key, strName, "", "")
                            ElseIf strName = "IO001" Then
                                ' IO001 and IO002 re-read the raw count and rebuild the key as a P
                                ' device. They change Inputs only for positions 1 and 2; other
                                ' positions are neither stored nor logged, but the macro below
                                ' still fires.
                                nExtension = CUInt(Val("0" & aResults(4)))
                                device_key = Driver_ID & "." & nSlot & ".0.P" & nExtension
                                If nExtension >= 1 And nExtension <= 2 Then
                                    If Mid(Controller(nSlot).Inputs, nExtension, 1) <> "0" Then
                                        Mid(Controller(nSlot).Inputs, nExtension, 1) = "0"
                                        Call F_logevent(strTime, device_key, strName, "", "")
                                    End If
                                End If
                            ElseIf strName = "IO002" Then
                                nExtension = CUInt(Val("0" & aResults(4)))
                                device_key = Driver_ID & "." & nSlot & ".0.P" & nExtension
                                If nExtension >= 1 And nExtension <= 2 Then
                                    If Mid(Controller(nSlot).Inputs, nExtension, 1) <> "1" Then
                                        Mid(Controller(nSlot).Inputs, nExtension, 1) = "1"
                                        Call F_logevent(strTime, device_key, strName, "", "")
                                    End If
                                End If
                            Else
                                Call F_logevent(strTime, device_key, strName, "", "")
                            End If
                            Call Trigger_Macro(strName, device_key)

                        Case "IO013", "IO010", "IO014"
                            ' These codes carry no stored state; they are always logged and always
                            ' trigger a macro.
                            device_key = Driver_ID & "." & nSlot & ".0.D" & nExtension

                            Call F_logevent(strTime, device_key, strName, "", "")
                            Call Trigger_Macro(strName, device_key)

                        Case "PO003"
                            ' The offline event is logged only outside shutdown and while the
                            ' controller's Status is still 1. Go_Offline runs in every case.
                            If Shutdown_Flag = False And Controller(nSlot).Status = 1 Then
                                Call F_logevent(strTime, Driver_ID & "." & nSlot, strName, "", "")
                            End If

                            Call Go_Offline(nSlot)

                        Case "PO001"
                            ' Go_Online runs before Clock_Sync, and both run for every PO001
                            ' record.
                            Call Go_Online(nSlot, strTime)
                            Call Clock_Sync(nSlot)

                        Case "SE007"
                            ' The full value is compared, but only its rightmost 10 characters are
                            ' stored. Single quotes are doubled so the value stays inside the SQL
                            ' string literal.
                            If Controller(nSlot).Serial_Num <> strValue Then
                                Controller(nSlot).Serial_Num = Right(strValue, 10)
                                Call DB_Hardware.Execute(IS2_Lib.TSQL("update controllers set [serial_number] = '" & Replace(Controller(nSlot).Serial_Num, "'", "''") & "' where address ='" & Driver_ID & "." & nSlot & "'"))
                            End If
                            ' DateTime.Parse throws on an unparseable timestamp, which also skips
                            ' the firmware update below.
                            Controller(nSlot).DateTime = Format(DateTime.Parse(strTime), "yyyy-MM-dd HH:mm:ss")
                            ' Firmware arrives only as a seventh field, so shorter SE007 records
                            ' stop after the timestamp.
                            If UBound(aResults) <= 5 Then Exit Select
                            Controller(nSlot).Firmware_Version = aResults(6)
                            Call DB_Hardware.Execute(IS2_Lib.TSQL("update controllers set [firmware]='" & Replace(Controller(nSlot).Firmware_Version, "'", "''") & "' where address ='" & Driver_ID & "." & nSlot & "'"))

                        Case "SE009"
                            Controller(nSlot).DateTime = Format(DateTime.Parse(strTime), "yyyy-MM-dd HH:mm:ss")

                        Case "SE100"
                            ' Loaded cards are the value minus the count, e.g. 500 and 20 give
                            ' "480". A non-numeric field makes CDbl throw.
                            Controller(nSlot).Num_Users = CStr(CDbl(strValue) - CDbl(strCount))
                            Call DB_Hardware.Execute(IS2_Lib.TSQL("update controllers set [cards_loaded] = " & Controller(nSlot).Num_Users & " where address = '" & Driver_ID & "." & nSlot & "'"))

                        Case "SE101", "SE102", "SE103", "SE104", "SE105"
                            'SE101 Memory Parity error
                            'SE102 EEPROM Failure
                            'SE103 Flash Failure
                            'SE104 Ram test on Warm start
                            'SE105 SRAM Error
                            device_key = Driver_ID & "." & nSlot & ".0.C1"
                            ' Memory faults are logged against the controller's C1 point rather
                            ' than a reader or door.
                            Call F_logevent(strTime, device_key, strName, "", "")

                        Case Else
                            ' Unlisted codes, including SE060, are logged against the controller
                            ' address with their message.
                            Call F_logevent(strTime, Driver_ID & "." & nSlot, strName, strMessage, "")
                    End Select

                    ' Runs after the Select, so an SE060 is logged first and the reader modes are
                    ' reapplied afterwards.
                    If strName = "SE060" Then Call Set_Reader_Mode(nSlot)
                End If
            Catch ex As Exception
                ' Logs the IP address, key and raw record text, followed by the exception itself;
                ' the loop then continues with the next key.
                Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Error, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller.vb Event Handler Error - " + strIPAddress + " - " + key + " - " + sResults)
                Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.Error, strIPAddress, key, ex)
            End Try
            ' Written for every key, including empty, short and failed records.
            Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Trace, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller.vb Processed Event - " + strIPAddress + " - " + key + " - " + sResults)
        Next

        timer.Stop()
        ' Reports the total milliseconds for all keys in this message.
        Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Trace, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller.vb EventHandler Elapsed Time:" + timer.ElapsedMilliseconds.ToString())
    End Sub
End Module
