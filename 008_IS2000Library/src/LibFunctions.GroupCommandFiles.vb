' For each driver of type 12000, 16000 or 24000 and each polled controller under it, I_MPG writes
' a command file listing the input devices of every group numbered 0 to 63. It walks three nested
' recordsets: drivers, then controllers (all polled ones when the argument is "I", otherwise only
' the one with that address), then that controller's input devices. Each controller's lines go to
' a local temp file, which is copied into the driver's Commands folder and then deleted. The
' progress meter advances per group, and the cancel flag is checked after each controller.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class LibFunctions

    Public Sub I_MPG(ByVal SCP_ADR As String)
        On Error GoTo End_Command
        Dim TEST, TEST1 As Object
        Dim IVal As Short
        Dim mpg_file As Short
        Dim K As String
        Dim K1 As Double
        Dim MPG_Dev_File As String
        Dim driver_file, reader_file, ctlr_file As Recordset
        Dim drivers, ctlrs As Short
        Dim door_number, max_devices As Short
        Dim strdevice_address As String
        Dim cmd(4, 512) As String
        Dim add_count As Short
        Dim dev_array(31, 16, 3) As String
        ReDim dev_array(31, 16, 3)


        driver_file = New Recordset
        driver_file.ActiveConnection = DB_Hardware
        driver_file.CursorType = CursorTypeEnum.adOpenForwardOnly
        driver_file.LockType = LockTypeEnum.adLockOptimistic
        driver_file.CursorLocation = CursorLocationEnum.adUseClient

        '12000
        driver_file.Open(TSQL("select Driver_ID from Drivers where Driver_Type = '12000' or Driver_Type = '16000' or driver_type = '24000'"))
        gbl_errnum = 0
        ' Before each driver row, a true result from db_err_proc closes the driver recordset,
        ' hides the animation and ends the whole run.
        Do While Not driver_file.EOF

            If db_err_proc() = True Then
                driver_file.Close()
                Call hide_ani()
                Exit Sub
            Else

                drivers = driver_file.Fields("driver_id").Value
                ' Destination folder for this driver's command files; it is used by the copy after
                ' each controller is written.
                MPG_Dev_File = RemotePath & "\Drivers\" & CStr(drivers)

                ctlr_file = New Recordset
                ctlr_file.ActiveConnection = DB_Hardware
                ctlr_file.CursorType = CursorTypeEnum.adOpenForwardOnly
                ctlr_file.LockType = LockTypeEnum.adLockOptimistic
                ctlr_file.CursorLocation = CursorLocationEnum.adUseClient

                '12000
                If SCP_ADR = "I" Then
                    ' SCP_ADR of "I" selects every polled controller of the three types on this
                    ' driver; any other value is treated as one controller's Address, with single
                    ' quotes doubled for the SQL literal.
                    ctlr_file.Open(TSQL("select controller_address from controllers where poll = 1 and (controller_type = '12000' or controller_type = '16000' or controller_type = '24000') and driver_id = " & CStr(drivers)))
                Else
                    'single address update
                    ctlr_file.Open(TSQL("select controller_address from controllers where Address = '" & Replace(SCP_ADR, "'", "''") & "' and (Controller_Type = '12000' or controller_type = '16000' or controller_type = '24000') AND poll = 1 and driver_id = " & CStr(drivers)))
                End If

                If Not ctlr_file.EOF Then
                    gbl_errnum = 0
                    Do While Not ctlr_file.EOF
                        ' Prefixing "0" makes an empty address field evaluate to 0 instead of
                        ' failing in Val.
                        ctlrs = Val("0" & ctlr_file.Fields("CONTROLLER_ADDRESS").Value)
                        'delete existing data
                        mpg_file = FreeFile()
                        DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31913) & " " & "(" & CStr(drivers) & "." & CStr(ctlrs) & ")"

                        ' One temp file is shared for every controller; it is opened fresh here,
                        ' so each controller's file starts empty.
                        FileOpen(mpg_file, LocalPath & "\mpg" & RandNum & ".tmp", OpenMode.Output)

                        reader_file = New Recordset
                        reader_file.ActiveConnection = DB_Hardware
                        reader_file.CursorType = CursorTypeEnum.adOpenForwardOnly
                        reader_file.LockType = LockTypeEnum.adLockOptimistic
                        reader_file.CursorLocation = CursorLocationEnum.adUseClient
                        ' The LIKE pattern keeps only addresses of the form
                        ' driver.controller.something.I-something on this controller, ordered so
                        ' entries within a group come out in device-address order.
                        reader_file.Open(TSQL("select address, device_type, group_id FROM DEVICES where ADDRESS LIKE '" & CStr(drivers) & "." & CStr(ctlrs) & ".%.I%' and device_type <> 'Request to Exit' order by DEVICE_ADDRESS"))
                        gbl_errnum = 0
                        If Not reader_file.EOF Then
                            reader_file.MoveLast()
                            max_devices = reader_file.RecordCount
                            ' One output line per group. The full device list is rescanned from
                            ' the first row for each group, so a device appears only on the line
                            ' of its own group_id.
                            For IVal = 0 To 63
                                K1 = 0
                                add_count = 0
                                K = ""
                                reader_file.MoveFirst()
                                Do While Not reader_file.EOF
                                    If IVal = reader_file.Fields("group_id").Value Then
                                        strdevice_address = "" & reader_file.Fields("address").Value
                                        TEST = InStr(strdevice_address, ".")
                                        TEST = InStr(TEST + 1, strdevice_address, ".")
                                        TEST1 = InStr(TEST + 1, strdevice_address, ".")
                                        ' The door number is the text between the second and third
                                        ' dots, e.g. "1.2.3.I5" gives door 3.
                                        door_number = Val(Mid(strdevice_address, TEST + 1, (TEST1 - TEST - 1)))

                                        Select Case reader_file.Fields("device_type").Value

                                            Case "Door Contact"
                                                ' A door contact yields two entries sharing one
                                                ' computed address, with type codes 2 and 3, so
                                                ' add_count rises by two.
                                                strdevice_address = door_number * 2 + Get_dcReader_Address(drivers, ctlrs, door_number, CShort(Val(Mid(strdevice_address, InStr(strdevice_address, "I") + 1, 3))))
                                                add_count = add_count + 1
                                                K = K & " " & "2" & " " & strdevice_address
                                                add_count = add_count + 1
                                                K = K & " " & "3" & " " & strdevice_address

                                            Case Else
                                                ' Other inputs are numbered door times 16 plus the
                                                ' number after "I", e.g. "1.2.3.I5" gives 3*16+5 =
                                                ' 53 and the entry "1 53".
                                                strdevice_address = door_number * 16 + Val(Mid(strdevice_address, InStr(strdevice_address, "I") + 1, 3))
                                                add_count = add_count + 1
                                                K = K & " " & "1" & " " & strdevice_address

                                        End Select

                                    End If
                                    reader_file.MoveNext()
                                Loop
                                ' Line layout is "120", K1 (always 0 here), controller, group,
                                ' entry count, then the entries, e.g. "120 0 2 4 1 1 53"; an empty
                                ' group still gets a line with count 0.
                                If add_count > 0 Then
                                    K = Trim(K)
                                    PrintLine(mpg_file, "120" & " " & K1 & " " & ctlrs & " " & IVal & " " & add_count & " " & K)
                                Else
                                    PrintLine(mpg_file, "120" & " " & K1 & " " & ctlrs & " " & IVal & " " & add_count)
                                End If

                                ' Progress runs from 0 to 63/64 as groups are written.
                                DLMeter_Val(IVal / 64)
                            Next
                        End If

                        Erase cmd
                        reader_file.Close()
                        FileClose(mpg_file)

                        ' The destination name ends with the controller address padded to three
                        ' digits, e.g. controller 7 gives "mpg_D.007".
                        If Not ctlr_file.EOF Then FileCopy(LocalPath & "\mpg" & RandNum & ".tmp", MPG_Dev_File & "\Commands\" & ComputerName & "mpg_D." & Right("000" & ctlrs, 3))
                        Kill((LocalPath & "\mpg" & RandNum & ".tmp"))

                        ' Cancelling closes both open recordsets and leaves before the next
                        ' controller is started.
                        If Cancel_Flag Then
                            Call Cancel_All()
                            Cancel_Download = True
                            ctlr_file.Close()
                            driver_file.Close()
                            Call hide_ani()
                            Exit Sub
                        Else
                            IS2Props_DoEvents()
                        End If

                        ctlr_file.MoveNext()
                    Loop
                End If
                ctlr_file.Close()

            End If
            driver_file.MoveNext()
        Loop
        driver_file.Close()

        DLMeter_MSG = ""
        Call hide_ani()
        Exit Sub

End_Command:
        Call SHOW_ERR(Err.Number, Err.Description)
        ' Error 91 closes and deletes the temp file and then ends the routine; any other error is
        ' shown and execution resumes at the statement after the one that failed.
        If Err.Number = 91 Then
            FileClose(mpg_file)
            Kill((LocalPath & "\mpg" & RandNum & ".tmp"))
            Call hide_ani()
        Else
            Resume Next
        End If


    End Sub

End Class
