Partial Module CommandProcessor

    ''' <summary>
    ''' Handles one message from the key-system manager; EventHandlerTimerFunction calls it once per
    ''' dequeued message. Each entry in results is a pipe-delimited record, and the event code in
    ''' field 0 decides the branch. Branches update the shared Controller array, write the status
    ''' files and log through F_logevent.
    ''' </summary>
    Private Sub ProcessISEvent(ByRef msgToProcess As IS2000Common.ISMessage)
        Dim returnData As String
        Dim msgData, tseries, addr As String
        Dim eventDate, devAddr, sp() As String
        Dim temp, data, tDOutID, strbin As String

        Dim rAddr_ As UInteger
        Dim RDrNum As UInteger
        Dim Region As Integer
        Dim wg_format As Integer
        Dim ID As Double

        ' The stopwatch covers every entry in the message, and the total is logged once after the
        ' loop.
        Dim aStopWatch As New System.Diagnostics.Stopwatch
        aStopWatch.Start()

        'get message attributes
        returnData = msgToProcess.IPAddress

        ' The Try sits inside the loop, so an exception in one entry is logged and the remaining
        ' entries are still processed.
        For Each dKey As String In msgToProcess.results.Keys

            Try

                msgData = msgToProcess.results(dKey)

                ' Empty entries are skipped but still reach the "Processed Event" log line at the
                ' end of the loop.
                If msgData <> "" Then

                    ' Turn the retrieved data into an array to be processed.
                    sp = Split(msgData, "|")

                    ' UBound above 4 means at least six fields, indices 0 to 5, which sp(5) below
                    ' needs. Shorter records are dropped without logging an error.
                    If UBound(sp) > 4 Then                                  ' otherwise not the correct amount of data

                        ' Prefixing "0" makes Val return 0 for an empty or non-numeric field
                        ' instead of failing; "12" becomes "012", which is 12. The result indexes
                        ' Controller.
                        rAddr_ = Val("0" + sp(2))                           ' use pointer to store ctlrid
                        ' Field 4 counts from 0 and RDrNum counts from 1, so "0" gives 1. RDrNum
                        ' is both the character position in Doors and the number in the R or D
                        ' address suffix.
                        RDrNum = Val("0" + sp(4)) + 1

                        ' Data[0] = eventId
                        ' Data[1] = Event Date/Timestamp  yyyy-mm-dd hh:mm:ss.zzz
                        ' Data[2] = Host Index #  (ctrlr id)

                        tseries = sp(0)
                        eventDate = sp(1)  ' event original date time...
                        devAddr = sp(2) '' dev addr
                        ' Field 3 carries the serial number for SE007 and the asset slot for
                        ' SE099.
                        tDOutID = sp(3)
                        data = sp(4)
                        ' Field 5 is read as card text, slot number, command index, asset count or
                        ' firmware, depending on the code.
                        temp = sp(5)

                        Select Case tseries

                            Case "RO001", "RO002", "RO003", "RO004", "RO005", "RO006", "RO007", "RO008", "RO009", "RO010", "RO011", "RO012", "RO013", "RO014", "RO015", "RO016", "RO017", "RO018", "RO019", "RO020", "RO021", "RO022", "RO024", "RO025", "RO026", "RO027", "RO028", "RO029", "RO040" ' Reader activity

                                ' Controller 3 with field 4 equal to "1" gives Driver_ID &
                                ' ".3.0.R2".
                                addr = Driver_ID & "." & rAddr_ & ".0.R" & RDrNum

                                ' An invalid-badge event with a blank card is logged as RO017.
                                ' Otherwise the card's ID and region mask decide whether a
                                ' download is queued.
                                If tseries = "RO009" Then ' 'Access Denied - Invalid Badge'
                                    ID = Val("0" + r_card2("" & temp, "id"))
                                    If Trim(temp) = "" Then
                                        tseries = "RO017"
                                    Else
                                        ' The region mask is turned into binary, left-padded with
                                        ' zeros and cut to Max_Regions characters. With
                                        ' Max_Regions 8, a mask of 5 gives "101", which becomes
                                        ' "00000101".
                                        strbin = Right(StrDup(Max_Regions, "0") + Dec2Bin(CStr(r_Region(ID))), Max_Regions)

                                        Region = Region_Return(Driver_ID & "." & rAddr_)
                                        ' Regions are counted from the right end of strbin. With
                                        ' Max_Regions 8, region 1 maps to position 8, the last
                                        ' character, which is "1" in "00000101".
                                        wg_format = Max_Regions - (Region - 1)

                                        ' Downloads are queued only when there is no data error,
                                        ' the card ID is non-zero and the card's bit for this
                                        ' controller's region is set.
                                        If Not SystemApi.Data_Error And ID <> 0 And Mid(strbin, wg_format, 1) = "1" Then
                                            SystemApi.IS2_Lib.Download_Manager("I_EAccess", Driver_ID & "." & rAddr_, "" & Region, "", "")
                                            SystemApi.IS2_Lib.Download_Manager("Is_Personnel", "" & ID, "" & Region, "", "")
                                        End If
                                    End If
                                End If

                                ' An exit with a bad card is logged under the RO003 code.
                                If tseries = "RO005" Then ' exit bad card
                                    tseries = "RO003"
                                End If

                                ' When the card field is "admin", that text is also passed as the
                                ' name argument.
                                If temp = "admin" Then
                                    F_logevent(eventDate, addr, tseries, temp, temp)
                                Else

                                    F_logevent(eventDate, addr, tseries, temp, "")
                                End If

                            Case "OO003", "OO004", "OO006"
                                addr = Driver_ID & "." & rAddr_ & ".0.D" & RDrNum
                                Select Case tseries
                                    Case "OO003"
                                        ' OO003 and OO004 keep one character per door in Doors,
                                        ' "0" or "1". They log only when that character changes,
                                        ' so repeated reports of the same state produce no event.
                                        If Mid(Controller(rAddr_).Doors, RDrNum, 1) = "0" Then
                                        Else
                                            Mid(Controller(rAddr_).Doors, RDrNum, 1) = "0"
                                            F_logevent(eventDate, addr, tseries, "", "")
                                        End If
                                    Case "OO004"
                                        If Mid(Controller(rAddr_).Doors, RDrNum, 1) = "1" Then
                                        Else
                                            Mid(Controller(rAddr_).Doors, RDrNum, 1) = "1"
                                            F_logevent(eventDate, addr, tseries, "", "")
                                        End If
                                    Case "OO006"
                                        ' Field 5 selects the NameCMD entry that is logged with
                                        ' the event.
                                        F_logevent(eventDate, addr, tseries, "", Controller(rAddr_).NameCMD(Val("0" + temp)))
                                    Case Else
                                        F_logevent(eventDate, addr, tseries, "", "")
                                End Select

                            Case "IO013", "IO010", "IO014"
                                addr = Driver_ID & "." & rAddr_ & ".0.D" & RDrNum
                                F_logevent(eventDate, addr, tseries, "", "")

                            ' The offline event is logged only if the service is not shutting down
                            ' and the controller was online (Status 1). Go_Offline runs in either
                            ' case.
                            Case "PO003"
                                If Not Shutdown_Flag And Controller(rAddr_).Status = 1 Then
                                    F_logevent(eventDate, Driver_ID & "." & rAddr_, tseries, "", "")
                                End If
                                Go_Offline(rAddr_)
                            Case "PO001"
                                ' The asset count from field 5 is stored before Go_Online runs.
                                Controller(rAddr_).Asset_Count = Val("0" + temp)

                                Go_Online(rAddr_)
                            Case "SE007"

                                ' The status file is rewritten only when the serial number
                                ' actually changes.
                                If Controller(rAddr_).Serial_Num <> tDOutID Then
                                    Controller(rAddr_).Serial_Num = tDOutID
                                    Write_Info("Status_Drivers", "" & rAddr_, "1;" & rAddr_ & ";" & Controller(rAddr_).Serial_Num & ";" & Controller(rAddr_).IP & ";" & Controller(rAddr_).Model, "\Status\Driver")
                                End If

                                ' Firmware is stored only when the record has at least seven
                                ' fields, even though it is read from field 5.
                                If UBound(sp) > 5 Then

                                    Controller(rAddr_).Firmware_Version = temp
                                    ' Single quotes are doubled so the firmware text stays inside
                                    ' the SQL string literal.
                                    DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("update controllers set [firmware]='" & Replace(temp, "'", "''") & "' where [address]='" & Driver_ID & "." & rAddr_ & "'"))

                                End If

                            Case "SE009"

                                ' DateTime.Parse throws on an unparsable date, and that entry then
                                ' falls to the Catch. The stored form uses a 12-hour clock with
                                ' AM/PM.
                                Controller(rAddr_).DateTime = Format(DateTime.Parse(eventDate), "yyyy-MM-dd hh:mm:ss tt")

                            Case "RO061" ' Card alarms 

                                ' Field 5 is the asset slot, so slot 4 on controller 3 gives
                                ' Driver_ID & ".3.4.A4".
                                addr = Driver_ID & "." & rAddr_ & "." & temp & ".A" & temp
                                Controller(rAddr_).Alarm_Reported(Val("0" + temp)) = False
                                ' Each character of Assets is a slot state: 0 from RO061, 1 from
                                ' RO063 and 2 from RO062. The timer raises an overdue alarm only
                                ' for "2".
                                Mid(Controller(rAddr_).Assets, temp, 1) = 0

                                ' For an admin removal with a NameCMD name, that name replaces the
                                ' stored Name before logging.
                                If (LCase(data) = "admin") And Controller(rAddr_).NameCMD(Val("0" + temp)) <> "" Then

                                    data = Controller(rAddr_).NameCMD(Val("0" + temp))
                                    Controller(rAddr_).Name(Val("0" + temp)) = data

                                End If

                                ' The event is logged with the stored card and name before they
                                ' are cleared. The order matters, because the log would otherwise
                                ' carry empty values.
                                F_logevent(eventDate, addr, tseries, Controller(rAddr_).CardID(Val("0" + temp)), Controller(rAddr_).Name(Val("0" + temp)))

                                Controller(rAddr_).Name(Val("0" + temp)) = ""
                                Controller(rAddr_).CardID(Val("0" + temp)) = ""
                                Controller(rAddr_).CheckDate(Val("0" + temp)) = ""

                                ' The cleared values are written to the controller's status file,
                                ' whose index is zero-padded to three digits.
                                Write_Info("Status_Controllers", "Name" & temp, Controller(rAddr_).Name(Val("0" + temp)), "\Status\Controller" & Right("000" & rAddr_, 3))
                                Write_Info("Status_Controllers", "CardID" & temp, Controller(rAddr_).CardID(Val("0" + temp)), "\Status\Controller" & Right("000" & rAddr_, 3))

                                Write_Info("Status_Controllers", "cDate" & temp, Controller(rAddr_).CheckDate(Val("0" + temp)), "\Status\Controller" & Right("000" & rAddr_, 3))

                            Case "RO062" ' Assets alarms
                                addr = Driver_ID & "." & rAddr_ & "." & temp & ".A" & temp
                                Controller(rAddr_).Alarm_Reported(Val("0" + temp)) = False
                                Mid(Controller(rAddr_).Assets, temp, 1) = 2
                                ' aCardName stays empty in the admin branch, so CardID is cleared
                                ' for admin takes.
                                Dim aCardName As String = ""

                                If (LCase(data) = "admin") And Controller(rAddr_).NameCMD(Val("0" + temp)) <> "" Then
                                    data = Trim(Controller(rAddr_).NameCMD(Val("0" + temp)))
                                Else
                                    aCardName = data
                                    ' Otherwise the card number is kept as CardID, and the
                                    ' holder's name is looked up from it.
                                    data = Trim(m_data.R_Card(data, "Name", tseries, eventDate))

                                End If

                                Controller(rAddr_).CardID(Val("0" + temp)) = aCardName

                                ' The device row for this asset address is marked with PID.
                                DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("update devices set [lpd_flag]=" & PID & " where address = '" & Replace(addr, "'", "''") & "'"))

                                ' An empty name lookup is stored as "admin".
                                If data = "" Then
                                    data = "admin"
                                End If
                                Controller(rAddr_).Name(Val("0" + temp)) = data
                                ' CheckDate starts the clock that EventHandlerTimerFunction
                                ' compares against Alarm_Time, in minutes, for slots in state 2.
                                Controller(rAddr_).CheckDate(Val("0" + temp)) = eventDate

                                ' The card number is logged when there is one; otherwise the name
                                ' text is logged as the card.
                                If aCardName <> "" Then
                                    F_logevent(eventDate, addr, tseries, aCardName, Controller(rAddr_).Name(Val("0" + temp)))
                                Else
                                    F_logevent(eventDate, addr, tseries, data, Controller(rAddr_).Name(Val("0" + temp)))
                                End If

                                ' The timer later reads "CardID" & slot from this status file to
                                ' name the card in its RO063 alarm.
                                Write_Info("Status_Controllers", "Name" & temp, Controller(rAddr_).Name(Val("0" + temp)), "\Status\Controller" & Right("000" & rAddr_, 3))
                                Write_Info("Status_Controllers", "CardID" & temp, Controller(rAddr_).CardID(Val("0" + temp)), "\Status\Controller" & Right("000" & rAddr_, 3))

                                Write_Info("Status_Controllers", "cDate" & temp, Controller(rAddr_).CheckDate(Val("0" + temp)), "\Status\Controller" & Right("000" & rAddr_, 3))

                            Case "RO063" ' Assets alarms
                                addr = Driver_ID & "." & rAddr_ & "." & temp & ".A" & temp
                                Controller(rAddr_).Alarm_Reported(Val("0" + temp)) = False
                                ' State 1 takes the slot out of the timer's overdue check. Name,
                                ' CardID and CheckDate are kept.
                                Mid(Controller(rAddr_).Assets, temp, 1) = 1

                                F_logevent(eventDate, addr, tseries, Controller(rAddr_).CardID(Val("0" + temp)), Controller(rAddr_).Name(Val("0" + temp)))

                            Case "SE099"
                                ' In SE099 records the slot comes from field 3, not field 5.
                                addr = Driver_ID & "." & rAddr_ & "." & tDOutID & ".A" & tDOutID
                                ' The slot is changed only while it is in state 0. Field 4 "true"
                                ' keeps it at 0, and any other value moves it to 2.
                                If Mid(Controller(rAddr_).Assets, tDOutID, 1) = 0 Then
                                    Controller(rAddr_).Alarm_Reported(Val("0" + tDOutID)) = False
                                    If LCase(data) = "true" Then
                                        Mid(Controller(rAddr_).Assets, tDOutID, 1) = 0
                                        data = 0
                                    Else
                                        Mid(Controller(rAddr_).Assets, tDOutID, 1) = 2
                                        data = 2
                                    End If
                                    ' RO064 is logged only when field 5 is "false".
                                    If LCase(temp) = "false" Then F_logevent(eventDate, addr, "RO064", "", Controller(rAddr_).NameCMD(Val("0" + tDOutID)))
                                End If

                            Case Else

                                ' Unlisted codes are grouped by their first two letters and always
                                ' logged against door 1 of the controller.
                                Select Case Left(tseries, 2)

                                    Case "IO"
                                        F_logevent(eventDate, Driver_ID & "." & rAddr_ & ".0.D1", tseries, "", "")
                                        Select Case tseries

                                            Case "IO011"
                                                ' IO011 sets DoorState to 0, while IO008, IO009 and
                                                ' IO012 set it to 1. Other IO codes are logged
                                                ' without changing DoorState.
                                                Controller(rAddr_).DoorState = 0

                                            Case "IO008", "IO009", "IO012"
                                                Controller(rAddr_).DoorState = 1
                                        End Select
                                    Case Else
                                        ' Any other unlisted code is logged with field 5 as the
                                        ' card argument.
                                        F_logevent(eventDate, Driver_ID & "." & rAddr_ & ".0.D1", tseries, temp, "")
                                End Select

                        End Select

                        Select Case tseries
                            Case "SE060"
                        End Select

                    End If
                End If
            Catch ex As Exception
                ' The warning includes the message's IP address, the entry key and the raw text so
                ' the failing record can be found.
                IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.ISLOG_WARN, Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - Controller.vb Event Handler Error - " & returnData & " - " & dKey & " - " & msgData)
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ISLOG_WARN, returnData, dKey, ex)
            End Try

            ' This line runs for every entry, including skipped and failed ones.
            IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.ISLOG_ALL, Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - Controller.vb Processed Event - " & returnData & " - " & dKey & " - " & msgData)

        Next

        aStopWatch.Stop()
        ' The elapsed time covers all entries of the message, including logging and database
        ' writes.
        IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.ISLOG_ALL, Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - Controller.vb EventHandler Elapsed Time:" & aStopWatch.ElapsedMilliseconds.ToString)

    End Sub
End Module
