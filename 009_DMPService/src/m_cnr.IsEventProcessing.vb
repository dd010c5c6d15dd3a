Imports IS2000Common
Imports OS
Imports System.Net.Sockets
Imports System.Net

Partial Module m_cnr

    Private Sub ProcessISEvent(ByRef msgToProcess As IS2000Common.ISMessage)
        ' Any failing statement goes to ERR_HANDLER, which reports it and resumes at the next
        ' statement. One bad field therefore skips only that statement, not the rest of the record
        ' or the batch.
        On Error GoTo ERR_HANDLER
        Dim timerEventHandler As New Stopwatch()
        timerEventHandler.Start()

        Dim IP As String
        Dim sKey As String
        Dim sValue As String
        Dim arrTemp() As String
        Dim address As String
        Dim c As UInteger
        Dim EventID As UInteger
        Dim sNodeDesc As String
        Dim sDateTime As String
        Dim recSet3 As ADODB.Recordset
        Dim i As UInteger
        Dim EventCode As String
        Dim AreaNum As String
        Dim Node_Desc As String
        Dim Opt_Field As String
        Dim Old_Status As String

        IP = msgToProcess.IPAddress

        ' Each value in results is one pipe-delimited record. Field 0 is the event code, 1 the
        ' date/time, 2 the area, 3 the node description, 4 an optional field, 5 the old status,
        ' and an optional field 6 carries firmware.
        For Each sKey In msgToProcess.results.Keys
            sValue = msgToProcess.results(sKey)

            If sValue = "" Then
                Continue For
            End If
            arrTemp = Split(sValue, "|")
            ' Field 5 is read below, so at least six fields are needed. For example, "A|B|C|D|E"
            ' has UBound 4 and is skipped.
            If UBound(arrTemp) <= 4 Then
                Continue For '--- bad record...abort
            End If
            c = msgToProcess.ControllerID
            ' Prefixing "0" makes an empty field read as 0, so "" gives 1 and "7" gives 8.
            EventID = Val("0" & arrTemp(4)) + 1
            '--- get fields
            EventCode = arrTemp(0)
            sDateTime = arrTemp(1)
            AreaNum = arrTemp(2)
            Node_Desc = arrTemp(3)
            Opt_Field = arrTemp(4)
            Old_Status = arrTemp(5)
            '--- format address
            address = Driver_ID & "." & CStr(msgToProcess.ControllerID)
            ' Translate_Event_New takes address and sNodeDesc ByRef. It can rewrite the address,
            ' for example to "5.3.0.I4" for an II event with node 4, and it fills sNodeDesc with a
            ' description, so sNodeDesc is cleared first.
            sNodeDesc = ""
            '--- translate event and fill in other variables
            Translate_Event_New(address, sNodeDesc, EventCode, sDateTime,
                                AreaNum, Node_Desc, Opt_Field, Old_Status)
            ' A date that DateTime.Parse cannot read raises an error. The handler reports it and
            ' leaves the controller's previous DateTime in place.
            Controller(c).DateTime = Format(DateTime.Parse(sDateTime), "ddd MMM dd, yyyy   hh:mm:ss tt")
            ' The status and text record types update the Controller arrays and the hardware
            ' database directly. Every other code falls to Case Else, where it is logged.
            Select Case EventCode
                Case "PO003"
                    ' The offline event is logged only while the service is not shutting down and
                    ' the controller is still at Status 1, so a controller already offline is not
                    ' logged again. Go_Offline runs either way.
                    If (Shutdown_Flag = False) And (Controller(c).Status = 1) Then
                        F_logevent((sDateTime), Driver_ID & "." & c, EventCode, "", "")
                    End If
                    Go_Offline(c)
                Case "PO001"
                    Go_Online(c)
                Case "SE007" '--- Panel Serial #
                    '
                    '1.0.0.3 change to fire off status when serial number changes.
                    '
                    If Controller(c).Serial_Num <> Node_Desc Then
                        Controller(c).Serial_Num = Node_Desc
                        c = msgToProcess.ControllerID
                        Controller(c).Model = Opt_Field
                        Write_Info("Status_Drivers", c & "", "1;" &
                            c & ";" & Controller(c).Serial_Num &
                            ";" & Controller(c).IP & ";" & Controller(c).Model, "\Status\Driver")
                    End If
                    '1.0.0.3 end of changes
                    '
                    Controller(c).DateTime = Format(DateTime.Parse(sDateTime), "ddd MMM dd, yyyy   hh:mm:ss tt")
                    ' Firmware is taken only when a seventh field exists.
                    If UBound(arrTemp) > 5 Then
                        ' Leading zeros are stripped one per pass, up to the original length.
                        ' "0012" becomes "12", and "000" becomes "".
                        For i = 1 To Len(arrTemp(6))
                            If Left(arrTemp(6), 1) = "0" And arrTemp(6) <> "" Then
                                arrTemp(6) = Mid(arrTemp(6), 2)
                            Else
                                Exit For
                            End If
                        Next
                        Controller(c).Firmware_Version = arrTemp(6)
                    End If
                Case "SE009" '--- Panel Date
                    Controller(c).DateTime = Format(DateTime.Parse(sDateTime), "ddd MMM dd, yyyy   hh:mm:ss tt")
                Case "AreaStatus"
                    ' The Mid statement overwrites one character at the 1-based position given by
                    ' field 1. Field 1 "3" with field 2 "Y" sets the third character to "Y". An
                    ' empty field 1 gives position 0, which raises an error that the handler
                    ' reports.
                    Mid(Controller(c).Areas_Status, Val("0" & arrTemp(1)), 1) = arrTemp(2)
                    recSet3 = New ADODB.Recordset
                    recSet3.ActiveConnection = DB_Hardware
                    ' These are the ADO values for a keyset cursor, optimistic locking and a
                    ' client-side cursor. They are the same settings used in every recordset block
                    ' below.
                    recSet3.CursorType = 1
                    recSet3.LockType = 3
                    recSet3.CursorLocation = 3
                    ' The area row is keyed by the base address and the numeric value of AreaNum.
                    ' Val turns a non-numeric AreaNum into 0.
                    recSet3.Open(TSQL("select * from secured_areas where address = '" & Driver_ID & "." & c & "' and id =" & Val(AreaNum)))
                    If Not recSet3.EOF Then
                        recSet3.Fields("description").Value = Trim(arrTemp(3))
                        recSet3.Update()
                    End If
                    recSet3.Close()
                Case "PointStatus"
                    Mid(Controller(c).Input_Status, Val("0" & arrTemp(1)), 1) = arrTemp(2)
                    recSet3 = New ADODB.Recordset
                    recSet3.ActiveConnection = DB_Hardware
                    recSet3.CursorType = 1
                    recSet3.LockType = 3
                    recSet3.CursorLocation = 3
                    ' Device addresses follow the same pattern Translate_Event_New builds: ".0.I"
                    ' plus the number for inputs, ".1.O" for outputs and ".3.R" for readers.
                    ' Quotes in the number are doubled so it stays inside the SQL string literal.
                    recSet3.Open(TSQL("select * from devices where address = '" & Driver_ID & "." & c & ".0.I" & Replace(arrTemp(1), "'", "''") & "'"))
                    If Not recSet3.EOF Then
                        ' A status record for a device also marks its row enabled.
                        recSet3.Fields("enabled").Value = "1"
                        recSet3.Fields("description").Value = Trim(Node_Desc)
                        recSet3.Update()
                    End If
                    recSet3.Close()
                Case "OutputStatus"
                    Mid(Controller(c).Output_Status, Val("0" & arrTemp(1)), 1) = arrTemp(2)
                    recSet3 = New ADODB.Recordset
                    recSet3.ActiveConnection = DB_Hardware
                    recSet3.CursorType = 1
                    recSet3.LockType = 3
                    recSet3.CursorLocation = 3
                    recSet3.Open(TSQL("select * from devices where address = '" & Driver_ID & "." & c & ".1.O" & Replace(arrTemp(1), "'", "''") & "'"))
                    If Not recSet3.EOF Then
                        recSet3.Fields("enabled").Value = "1"
                        recSet3.Fields("description").Value = Trim(Node_Desc)
                        recSet3.Update()
                    End If
                    recSet3.Close()
                Case "BypassedPoint"
                    Mid(Controller(c).Input_Status, Val("0" & arrTemp(1)), 1) = "X"
                Case "DoorStatus"
                    ' Here field 1 is converted to a position implicitly, without the "0" prefix,
                    ' so an empty or non-numeric field raises a conversion error that the handler
                    ' reports.
                    Mid(Controller(c).Door_Status, arrTemp(1), 1) = arrTemp(2)
                Case "AreaText"
                    recSet3 = New ADODB.Recordset
                    recSet3.ActiveConnection = DB_Hardware
                    recSet3.CursorType = 1
                    recSet3.LockType = 3
                    recSet3.CursorLocation = 3
                    recSet3.Open(TSQL("select * from secured_areas where address = '" & Driver_ID & "." & c & "' and id =" & Val(arrTemp(1))))
                    If Not recSet3.EOF Then
                        recSet3.Fields("description").Value = Trim(Node_Desc)
                        recSet3.Update()
                    End If
                    recSet3.Close()
                    ' The comparison ignores case, so "True" and "TRUE" both give "Y". Any value
                    ' other than true or false gives "B".
                    Select Case LCase(arrTemp(2))
                        Case "true"
                            Mid(Controller(c).Areas_Status, Val("0" & arrTemp(1)), 1) = "Y"
                        Case "false"
                            Mid(Controller(c).Areas_Status, Val("0" & arrTemp(1)), 1) = "N"
                        Case Else
                            Mid(Controller(c).Areas_Status, Val("0" & arrTemp(1)), 1) = "B"
                    End Select
                Case "PointText"
                    recSet3 = New ADODB.Recordset
                    recSet3.ActiveConnection = DB_Hardware
                    recSet3.CursorType = 1
                    recSet3.LockType = 3
                    recSet3.CursorLocation = 3
                    recSet3.Open(TSQL("select * from devices where address = '" & Driver_ID & "." & c & ".0.I" & Replace(arrTemp(1), "'", "''") & "'"))
                    If Not recSet3.EOF Then
                        recSet3.Fields("enabled").Value = "1"
                        recSet3.Fields("description").Value = Trim(Node_Desc)
                        recSet3.Update()
                    End If
                    recSet3.Close()
                Case "OutputText"
                    recSet3 = New ADODB.Recordset
                    recSet3.ActiveConnection = DB_Hardware
                    recSet3.CursorType = 1
                    recSet3.LockType = 3
                    recSet3.CursorLocation = 3
                    recSet3.Open(TSQL("select * from devices where address = '" & Driver_ID & "." & c & ".1.O" & Replace(arrTemp(1), "'", "''") & "'"))
                    If Not recSet3.EOF Then
                        recSet3.Fields("enabled").Value = "1"
                        recSet3.Fields("description").Value = Trim(Node_Desc)
                        recSet3.Update()
                    End If
                    recSet3.Close()
                Case "DoorText"
                    recSet3 = New ADODB.Recordset
                    recSet3.ActiveConnection = DB_Hardware
                    recSet3.CursorType = 1
                    recSet3.LockType = 3
                    recSet3.CursorLocation = 3
                    recSet3.Open(TSQL("select * from devices where address = '" & Driver_ID & "." & c & ".3.R" & Replace(arrTemp(1), "'", "''") & "'"))
                    If Not recSet3.EOF Then
                        recSet3.Fields("description").Value = Trim(Node_Desc)
                        recSet3.Update()
                    End If
                    recSet3.Close()
                    ' The same description is also written with a direct UPDATE keyed on the
                    ' reader address, with quotes doubled in both values.
                    DB_Hardware.Execute(TSQL("update devices set Description = '" & Replace(Trim(Node_Desc), "'", "''") & "' where [address] = '" & Driver_ID & "." & c & ".3.R" & Replace(arrTemp(1), "'", "''") & "'"))
                ' In these event codes the point number arrives in field 3 (Node_Desc), not in
                ' field 1 as in the status records above.
                Case Else
                    Select Case EventCode
                        Case "SE080", "SE081", "SE082", "SE083", "SE084", "SE085",
                         "SE088", "SE089", "SE090"
                            ' Each listed code sets its own key to "1" in the controller's status
                            ' section, named with a three-digit controller number; controller 7
                            ' gives "\Status\controller007".
                            Write_Info("Status_Controllers", EventCode, "1", "\Status\controller" & Right("000" & c, 3))
                        Case "OO001", "OO002" 'Output On
                            ' The last character of the code picks the letter, so OO001 stores "O"
                            ' and OO002 stores "S".
                            Select Case Right(EventCode, 1)
                                Case "1"
                                    Mid(Controller(c).Output_Status, Val("0" & Node_Desc), 1) = "O"
                                Case "2"
                                    Mid(Controller(c).Output_Status, Val("0" & Node_Desc), 1) = "S" '--- s is on
                            End Select
                        Case "II001", "II002" 'Input Open
                            Select Case Right(EventCode, 1)
                                Case "1"
                                    Mid(Controller(c).Input_Status, Val("0" & Node_Desc), 1) = "X" '--- shorted
                                Case "2"
                                    Mid(Controller(c).Input_Status, Val("0" & Node_Desc), 1) = "N" '--- open
                            End Select
                        Case "IO001", "IO002" 'Input On
                            Select Case Right(EventCode, 1)
                                Case "2"
                                    Mid(Controller(c).Input_Status, Val("0" & Node_Desc), 1) = "S"
                                Case "3", "4", "5", "6", "7"
                                    Mid(Controller(c).Input_Status, Val("0" & Node_Desc), 1) = "L"
                                Case "1"
                                    Mid(Controller(c).Input_Status, Val("0" & Node_Desc), 1) = "O"
                            End Select
                        Case Else
                    End Select
                    ' Every code reaching Case Else is logged with the translated address and
                    ' description, including codes that matched no inner case.
                    F_logevent((sDateTime), address, EventCode, Old_Status, sNodeDesc)
            End Select
        Next

        timerEventHandler.Stop()
        ' The elapsed time covers the whole message, all records included, and is written at the
        ' Profiling level.
        Logger.Instance.LoggerWriteLine(Enums.ISLoggingLevel.Profiling, _
                                        Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - Controller.vb EventHandler Elapsed Time:" & _
                                        timerEventHandler.ElapsedMilliseconds.ToString())
        Exit Sub
ERR_HANDLER:
        show_err("ProcessISEvent:  " & Err.Description)
        ' Resume Next continues after the failing statement, so the loop goes on with the same
        ' record and then the following ones.
        Resume Next
    End Sub

End Module
