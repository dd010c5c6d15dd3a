' Writes a macro command file for each polled controller of types 12000, 16000, 18000 or 19000 and
' copies it into that controller's driver Commands folder. It selects either every such controller
' or only the one whose address was passed. For each one it writes 999 lines that clear every
' macro slot. It then turns each row of the macros table into one "118" line whose fields depend
' on the command number. The globals Cancel_Flag, Cancel_Download, DLMeter_MSG and gbl_errnum are
' shared with the rest of the library, and on a cancel or database error the temporary file is
' closed and deleted.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.IO.Ports
Imports System.Timers
Imports ADODB
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Compatibility
Imports IS2000_Library.is2_global
Imports IS2000_Library.is2_constants
Partial Public Class LibFunctions
#Region "Download interface"
    ''' <summary>
    ''' SCP_ADR is either "I", meaning all polled controllers of the listed types, or one controller
    ''' address of the form driver.scp. The temporary file is built under LocalPath from
    ''' ComputerName and RandNum, copied to RemotePath, then deleted.
    ''' </summary>
    Public Sub I_macros(ByVal SCP_ADR As String)
        'SCP_ADR = "I" or a scp address
        'RandNum = Temporary file name
        'RemotePath
        On Error GoTo GeneralError
        Dim mac As ADODB.Recordset
        Dim dev As ADODB.Recordset
        Dim con As ADODB.Recordset

        Dim msg As String = ""
        Dim fn_mac As Short

        Dim tm As Double

        Dim tmp_inx As Short
        Dim tmp_inx1 As Short
        Dim inx_1_tmp As String = ""
        Dim inx_2_tmp As Short
        Dim io_inx As Short
        Dim rel_inx As Short
        Dim cmd_num As Short
        Dim prop1, prop2, prop3 As Short
        Dim adr_tmp As String = ""
        Dim MacAddr_tmp As Short
        Dim macs As Short
        Dim tmp_str As String = ""
        Dim path As String = ""
        Dim fn As Short
        Dim mac_path As String = ""
        ' Both branches open the same forward-only client cursor and differ only in the address
        ' filter.
        If SCP_ADR = "I" Then
            con = New ADODB.Recordset
            con.ActiveConnection = DB_Hardware
            con.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            con.LockType = ADODB.LockTypeEnum.adLockOptimistic
            con.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            con.Open(TSQL("select * from controllers where poll = 1 " & " and (controller_type = '12000' or controller_type = '16000' or controller_type = '19000' or controller_type = '18000')"))
        Else
            con = New ADODB.Recordset
            con.ActiveConnection = DB_Hardware
            con.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            con.LockType = ADODB.LockTypeEnum.adLockOptimistic
            con.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Single quotes in the address are doubled so the value stays inside its SQL string
            ' literal.
            con.Open(TSQL("select * from controllers where poll = 1 and address = '" & Replace(SCP_ADR, "'", "''") & "'" & " and (controller_type = '12000' or controller_type = '16000' or controller_type = '19000' or controller_type = '18000')"))
        End If
        gbl_errnum = 0
        Do While Not con.EOF
            ' The database error state is checked before each controller, and a failure aborts the
            ' whole download and sets Cancel_Download.
            If db_err_proc() Then
                Cancel_Download = True
                hide_ani()
                Exit Sub
            End If
            ' SCP_ADR is overwritten with the row's address and split at its first dot. For
            ' "3.12", tmp_inx is 2, MacAddr_tmp is 3 and macs is 12; at most four characters after
            ' the dot are read.
            SCP_ADR = CStr(con.Fields("ADDRESS").Value)
            tmp_inx = InStr(SCP_ADR, ".")
            MacAddr_tmp = Val(Left(SCP_ADR, tmp_inx - 1))
            macs = Val(Mid(SCP_ADR, tmp_inx + 1, 4))
            mac = New ADODB.Recordset
            mac.ActiveConnection = DB_Hardware
            mac.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            mac.LockType = ADODB.LockTypeEnum.adLockOptimistic
            mac.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            mac.Open(TSQL("select * from drivers WHERE driver_id = " & CStr(MacAddr_tmp)))
            ' Driver folder for this controller; the finished file is copied into its Commands
            ' subfolder.
            path = RemotePath & "\Drivers\" & CStr(MacAddr_tmp)
            DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31914) & " (" & CStr(MacAddr_tmp) & "." & CStr(macs) & ")"
            'adds the macro name off to the end of the search path
            fn = FreeFile()
            ' Temporary file name, unique per computer and per RandNum value.
            mac_path = LocalPath & "\" & ComputerName & "mac" & RandNum & ".tmp"
            FileOpen(fn, mac_path, OpenMode.Output)
            'First erases all Macros in fails
            For fn_mac = 1 To 999
                tm = 0
                PrintLine(fn, "118 " & tm & " " & macs & " " & fn_mac & " 0")
            Next
            mac = New ADODB.Recordset
            mac.ActiveConnection = DB_Hardware
            mac.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            mac.LockType = ADODB.LockTypeEnum.adLockOptimistic
            mac.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Ordering by macro_id then id keeps the steps of one macro together and in id order.
            mac.Open(TSQL("SELECT * FROM macros where controller_address = '" & CStr(MacAddr_tmp) & "." & CStr(macs) & "'" & " ORDER BY macro_id, id"))
            If Not mac.EOF Then
                ' The copy animation is shown only when Do_Not_Show is 0 and the controller has at
                ' least one macro row.
                If Do_Not_Show = 0 Then
                    show_ani("filecopy")
                End If
                gbl_errnum = 0
                Do While Not mac.EOF
                    tm = 0
                    If db_err_proc() Then
                        FileClose(fn)
                        Kill(mac_path)
                        Cancel_Download = True
                        hide_ani()
                        Exit Sub
                    End If
                    tmp_str = ""
                    ' fn_mac is reused here as the macro slot of the current row.
                    fn_mac = CShort(Val(mac.Fields("macro_id").Value))
                    ' Prefixing "0" makes an empty action_prefix count as 0. The prefix is added
                    ' to each command's base action code below.
                    inx_2_tmp = Val("0" & mac.Fields("action_prefix").Value)
                    adr_tmp = mac.Fields("Address").Value
                    ' inx_1_tmp takes the text between the second and third dots of the point
                    ' address. For "3.12.2.I5" the dots are at 2, 5 and 7, so Mid reads "2". It
                    ' stays 0 when the address has fewer than two dots.
                    If adr_tmp <> "" Then
                        tmp_inx = InStr(adr_tmp, ".")
                        inx_1_tmp = 0
                        If tmp_inx <> 0 Then
                            tmp_inx = InStr(tmp_inx + 1, adr_tmp, ".")
                            If tmp_inx <> 0 Then
                                tmp_inx1 = InStr(tmp_inx + 1, adr_tmp, ".")
                                inx_1_tmp = Val(Mid(adr_tmp, tmp_inx + 1, tmp_inx1 - (tmp_inx + 1)))
                            End If
                        End If
                    End If
                    cmd_num = CShort(mac.Fields("command").Value)
                    ' Command numbers that have no case here, such as 19, 31, 33, 35, 36 or
                    ' anything above 38, leave tmp_str empty, so no line is written for that row.
                    Select Case cmd_num
                        Case 0, 1
                            ' The input number is up to four characters after the first "I",
                            ' offset by 16 per module. For "3.12.2.I5", io_inx is 2*16+5 = 37, so
                            ' with macs 12 and prefix 0 the line is "118 0 12 slot 1 12 37 cmd".
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "I") + 1, 4)))
                            io_inx = inx_1_tmp * 16 + tmp_inx
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 1 + inx_2_tmp & " " & macs & " " & io_inx & " " & cmd_num
                        Case 2
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "O") + 1, 4)))
                            io_inx = inx_1_tmp * 16 + tmp_inx
                            prop1 = CShort(mac.Fields("property1").Value)
                            ' A property1 of 0 means the pulse time comes from the device's
                            ' momentary_time, halved and truncated, so 7 gives 3.
                            If prop1 = 0 Then
                                dev = New ADODB.Recordset
                                dev.ActiveConnection = DB_Hardware
                                dev.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                dev.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                dev.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                dev.Open(TSQL("select * from devices where address = '" & Replace(adr_tmp, "'", "''") & "'"))
                                prop1 = CShort(Int(Val("0" & dev.Fields("momentary_time").Value) / 2))
                                dev.Close()
                            End If
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 2 + inx_2_tmp & " " & macs & " " & io_inx & " 3 " & prop1 & " 0 0"
                        Case 3, 4
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "O") + 1, 4)))
                            io_inx = inx_1_tmp * 16 + tmp_inx
                            ' Commands 3 and 4 differ only in the mode field, which is 2 or 1.
                            Select Case cmd_num
                                Case 3
                                    tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 2 + inx_2_tmp & " " & macs & " " & io_inx & " 2 0 0 0"
                                Case 4
                                    tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 2 + inx_2_tmp & " " & macs & " " & io_inx & " 1 0 0 0"
                            End Select
                        Case 5 To 12
                            ' Relay numbers in the address are one-based and each module has two
                            ' relays. For "3.12.2.R2", rel_inx is 2*2+(2-1) = 5. The mode field
                            ' Abs(cmd_num-4) maps commands 5 to 12 onto 1 to 8.
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "R") + 1, 4)) - 1)
                            rel_inx = inx_1_tmp * 2 + tmp_inx
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 3 + inx_2_tmp & " " & macs & " " & rel_inx & " " & Math.Abs(cmd_num - 4)
                        Case 13
                            ' Command 13 writes action 127 plus the prefix, followed only by
                            ' property1, with no controller or point fields.
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 127 + inx_2_tmp & " " & Val("0" & mac.Fields("property1").Value)
                        Case 14
                            ' Command 14 uses the fixed action 7 with no prefix and writes the
                            ' numeric value of the address field, not a parsed point index.
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 7 & " " & macs & " " & Val("0" & mac.Fields("address").Value) & " " & Val("0" & mac.Fields("property2").Value)
                        Case 15
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "O") + 1, 4)))
                            io_inx = inx_1_tmp * 16 + tmp_inx
                            prop1 = CShort(mac.Fields("property1").Value)
                            prop2 = CShort(Val("0" & mac.Fields("property2").Value))
                            prop3 = CShort(Val("0" & mac.Fields("property3").Value))
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 2 + inx_2_tmp & " " & macs & " " & io_inx & " 4 " & prop1 & " " & prop2 & " " & prop3
                        Case 16, 17
                            ' This maps command 16 to 0 and command 17 to 1. adr_tmp is written as
                            ' it stands.
                            cmd_num = Math.Abs(16 - cmd_num)
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 14 + inx_2_tmp & " " & macs & " " & adr_tmp & " 2 " & CStr(cmd_num)
                        Case 18
                            ' Unlike the other relay cases, the relay number is not reduced by one
                            ' here.
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "R") + 1, 4)))
                            rel_inx = inx_1_tmp * 2 + tmp_inx
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 18 + inx_2_tmp & " " & macs & " " & rel_inx
                        Case 20, 21
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "R") + 1, 4)) - 1)
                            rel_inx = inx_1_tmp * 2 + tmp_inx
                            ' Command 20 writes 1 and command 21 writes 0; commands 22 and 23
                            ' below follow the same pattern.
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 4 + inx_2_tmp & " " & macs & " " & rel_inx & " " & Math.Abs(cmd_num - 21)
                        Case 22, 23
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "R") + 1, 4)) - 1)
                            rel_inx = inx_1_tmp * 2 + tmp_inx
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 5 + inx_2_tmp & " " & macs & " " & rel_inx & " " & Math.Abs(cmd_num - 23)
                        Case 24
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "R") + 1, 4)) - 1)
                            rel_inx = inx_1_tmp * 2 + tmp_inx
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 6 + inx_2_tmp & " " & macs & " " & rel_inx
                        Case 25
                            cmd_num = 3
                            ' Command 25 shares action 14 with commands 16 and 17 but uses mode 3
                            ' and a trailing 1.
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 14 + inx_2_tmp & " " & macs & " " & adr_tmp & " " & cmd_num & " 1"
                        Case 26
                            ' Command 26 always targets the first input of the module, so io_inx
                            ' is inx_1_tmp*16.
                            tmp_inx = 0
                            io_inx = inx_1_tmp * 16 + tmp_inx
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 1 + inx_2_tmp & " " & macs & " " & io_inx & " 0"
                        Case 27
                            'Stop alarm
                            cmd_num = 12
                            ' Action 12 is fixed here and ignores the prefix; the message field is
                            ' appended as it stands.
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 12 & " " & mac.Fields("message").Value
                        Case 28
                            'Momentary on \ off
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 8 + inx_2_tmp & " " & macs & " " & mac.Fields("property1").Value & " " & mac.Fields("property2").Value
                        Case 29
                            'Pulsed input on
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 16 + inx_2_tmp & " " & macs & " " & adr_tmp & " " & mac.Fields("property1").Value & " " & mac.Fields("property2").Value
                        Case 30
                            'SET M CODE
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "R") + 1, 4)) - 1)
                            rel_inx = inx_1_tmp * 2 + tmp_inx
                            ' The message is padded with spaces and cut to exactly 16 characters,
                            ' then wrapped in double quotes, so embedded spaces stay one field.
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 20 + inx_2_tmp & " " & macs & " " & rel_inx & " " & mac.Fields("property1").Value & " " & mac.Fields("property2").Value & " " & mac.Fields("property3").Value & " " & mac.Fields("property4").Value & " " & mac.Fields("property5").Value & " " & mac.Fields("property6").Value & " " & Chr(34) & Left(mac.Fields("message").Value & Space(16), 16) & Chr(34)
                        Case 32
                            'Credit card Macro
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 17 & " " & macs & " " & adr_tmp & " " & 3 & " " & mac.Fields("property1").Value
                        Case 34
                            'read credit, pass back mac_id
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 127 + inx_2_tmp & " " & 0
                        Case 37
                            'Set controller module
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "R") + 1, 4)) - 1)
                            rel_inx = inx_1_tmp * 2 + tmp_inx
                            ' Commands 37 and 38 write the same line except for the field after
                            ' rel_inx, which is 2 for command 37 and 1 for command 38.
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 19 & " " & macs & " " & rel_inx & " " & 2 & " " & 1 & " " & Val("0" & mac.Fields("property1").Value) & " " & Val("0" & mac.Fields("property2").Value) & " " & Val("0" & mac.Fields("property3").Value) & " " & 1
                        Case 38
                            'Set controller relative module
                            tmp_inx = CShort(Val(Mid(adr_tmp, InStr(adr_tmp, "R") + 1, 4)) - 1)
                            rel_inx = inx_1_tmp * 2 + tmp_inx
                            tmp_str = "118 " & tm & " " & macs & " " & fn_mac & " " & 19 & " " & macs & " " & rel_inx & " " & 1 & " " & 1 & " " & Val("0" & mac.Fields("property1").Value) & " " & Val("0" & mac.Fields("property2").Value) & " " & Val("0" & mac.Fields("property3").Value) & " " & 1
                    End Select
                    ' Only rows that produced a command line are written; unhandled command
                    ' numbers are skipped silently.
                    If tmp_str <> "" Then
                        PrintLine(fn, tmp_str)
                    End If
                    gbl_errnum = 0
                    mac.MoveNext()
                    ' Cancel_Flag is checked after every macro row, and cancelling deletes the
                    ' partial temporary file so nothing is copied for this controller.
                    If Cancel_Flag Then
                        FileClose(fn)
                        Kill(mac_path)
                        Cancel_Download = True
                        hide_ani()
                        Exit Sub
                    End If
                    ' Lets the UI process events so Cancel_Flag can change during a long download.
                    IS2Props_DoEvents()
                Loop
            End If
            FileClose(fn)
            ' The target name ends in the SCP number as three digits, so macs 7 gives "007". Right
            ' keeps only the last three digits, so 1234 gives "234".
            FileCopy(mac_path, path & "\Commands\" & ComputerName & "mac_D." & Right("000" & CStr(macs), 3))
            Kill(mac_path)
            con.MoveNext()
        Loop
        DLMeter_MSG = ""
        con.Close()
        ' mac holds the last recordset opened; the earlier ones were replaced without being closed
        ' here.
        If Not mac Is Nothing Then mac.Close()
        hide_ani()
        Exit Sub
GeneralError:
        ' After the error is shown, only error 91 stops the download and removes the temporary
        ' file. Any other error resumes at the next statement, so processing continues with the
        ' values already set.
        SHOW_ERR(Err.Number, Err.Description)
        If Err.Number = 91 Then
            'Object variable or With block variable not set
            FileClose(fn)
            Kill(mac_path)
            Cancel_Download = True
            hide_ani()
        Else
            Resume Next
        End If

    End Sub
#End Region

End Class
