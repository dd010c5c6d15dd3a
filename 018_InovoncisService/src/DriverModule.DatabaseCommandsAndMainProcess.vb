' Reads pending rows for this driver from the controller_commands table, acts on each command,
' then deletes the handled rows by id. Main_Process loops until Shutdown_Flag is set. Each pass
' runs command files if any are waiting, then Exec_dbCMDs, then Process2, then sleeps. Process2
' handles event files, redraws the driver and online-controller displays and counts online
' controllers. ACL_Check finds a reader's time schedule, either from a direct ACL row or through
' an ACRG group. Refresh_RegDesc reloads RegDesc. Each error handler logs through show_err, and
' most then resume at the next statement.
Imports ADODB
Imports ISCommon
Partial Module DriverModule

    ''' <summary>
    ''' Rows are read in id order, so deleting "id &lt; xid + 1" removes every row up to and
    ''' including the last one read. The fin, pol, ini, rgn and clr commands delete, close and exit
    ''' at once, so any later rows wait for the next pass.
    ''' </summary>
    Public Sub Exec_dbCMDs()
        Dim fnum As Short
        ' The handler resumes at the next statement, so one failing command or query does not stop
        ' the loop.
        On Error GoTo err_exec_DBcmds

        Dim xcmnd As String = ""
        Dim line As String = ""
        Dim rtn As Integer
        Dim xCmndCnt As UInteger
        Dim Parts() As String
        Dim res As String
        Dim y As UShort
        Dim xid As Double
        Dim xsubaddr As Integer
        Dim line_modified As Boolean = False
        Dim exit_Sub As Boolean = False
        Dim char_count As Short = 0
        xCmndCnt = 0
        Dim xCmndNo As Short = 0

        gbl_errnum = 0
        xid = 0
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        ' The pattern matches addresses that begin with the driver id and a dot. With Driver_ID 3
        ' it matches '3.1' and '3.12' but not '31.1'.
        rs.Open(SystemBridge.IS2_Lib.tsql("select * from controller_commands where address like '" & Driver_ID & ".%' order by id"))
        ' If the open failed and the handler resumed, the recordset is still closed and nothing is
        ' processed.
        If rs.State = ObjectStateEnum.adStateClosed Then Exit Sub

        Do While Not rs.EOF
            line = Trim("" & rs.Fields("cmd").Value)
            ' A one-word command gets a trailing space, so Split always gives a Parts(1). For
            ' example "fin" becomes "fin " and splits to {"fin", ""}. An empty cmd stays empty and
            ' skips the dispatch, but its id still counts for the final delete.
            If line <> "" Then
                If InStr(line, " ") Then
                Else
                    line &= " "
                End If
            End If
            xid = rs.Fields("id").Value
            Add_List("Received Command " & line)
            If InStr(line, " ") Then
                Parts = Split(line, " ")
                ' The "0" prefix makes an empty or non-numeric field give 0. For example Val("0" &
                ' "12") is 12.
                xCmndCnt = Val("0" & Parts(1))
                ' Commands are chosen by their first three letters in lower case, so "POLL 5 1"
                ' goes to "pol". Cases with no body only reach the Add_List logging below.
                Select Case LCase(Left(Parts(0), 3))
                    Case "dnl"
                        ' Shell starts download.exe hidden and does not wait for it, so the loop
                        ' carries on.
                        rtn = Shell(RemotePath & "\download.exe", AppWinStyle.Hide)
                    Case "fin"
                        DB_Hardware.Execute(SystemBridge.IS2_Lib.tsql("Delete from controller_commands where id < " & xid + 1 & " and address like '" & Driver_ID & ".%'"))
                        rs.Close()
                        Add_List("Driver has received a command to shutdown from the remote host.")
                        Shutdown()
                        Exit Sub
                    Case "cnr"
                    Case "cnd"
                    Case "pol"
                        ' Takes up to 10 characters after "POLL ". For "POLL 5 1" this gives "5
                        ' 1".
                        line = Trim(Mid(line, InStr(line, "POLL") + 5, 10))
                        If line <> "" Then
                            ' For "POLL 5 1", xCmndCnt is 5. The status written is
                            ' "0;5;<IP>;<IP>;<Model>", and cstatus is set to 0 for address
                            ' Driver_ID.5.
                            xCmndCnt = Val(Parts(1))
                            res = "0;" & xCmndCnt & ";" & Controller(xCmndCnt).IP & ";" & Controller(xCmndCnt).IP & ";" & Controller(xCmndCnt).Model
                            Write_Info("Status_Drivers", CStr(xCmndCnt) & "", res, "\Status\Driver")
                            DB_Hardware.Execute(SystemBridge.IS2_Lib.tsql("update [controllers] set cstatus= 0 where address = '" & Driver_ID & "." & xCmndCnt & "'"))
                        End If
                        DB_Hardware.Execute(SystemBridge.IS2_Lib.tsql("Delete from controller_commands where id < " & xid + 1 & " and address like '" & Driver_ID & ".%'"))
                        rs.Close()
                        ' The last character picks the action. "1" clears Info and re-initialises
                        ' the controller; any other value, such as "POLL 5 0", calls
                        ' Go_Offline(5).
                        Select Case Right(line, 1)
                            Case "1"
                                Controller(xCmndCnt).Info = ""
                                i_Init(Driver_ID & "." & xCmndCnt)
                            Case Else
                                Go_Offline(xCmndCnt)
                        End Select
                        Exec_Flag = False
                        Exit Sub
                    Case "ini"
                        DB_Hardware.Execute(SystemBridge.IS2_Lib.tsql("Delete from controller_commands where id < " & xid + 1 & " and address like '" & Driver_ID & ".%'"))
                        rs.Close()
                        Exit Sub
                    Case "ram"
                    Case "rgn"
                        DB_Hardware.Execute(SystemBridge.IS2_Lib.tsql("Delete from controller_commands where id < " & xid + 1 & " and address like '" & Driver_ID & ".%'"))
                        rs.Close()
                        Refresh_RegDesc()
                        Exit Sub
                    Case "sa_"
                    Case "dbg"
                        ' The last character sets the debug level, so "DBG 2" gives 2.
                        Debug_Mode = Val(Right(line, 1))
                    Case "clr"
                        FileClose(fnum)
                        ' Deletes every file in the Commands folder before the event is logged and
                        ' the rows are removed.
                        Kill(LocalPath & "\Commands\*.*")
                        I_logevent("0", CStr(Driver_ID) & "", "SE041", "", 0, "")
                        DB_Hardware.Execute(SystemBridge.IS2_Lib.tsql("Delete from controller_commands where id < " & xid + 1 & " and address like '" & Driver_ID & ".%'"))
                        rs.Close()
                        Exec_Flag = False
                        Exit Sub
                    Case Else
                        ' Any first word that is not one of the names above is read as a numeric
                        ' code. A non-numeric word gives 0, which matches no case.
                        Select Case Val(Parts(0))
                    Case 108
                        ' Code 108 takes the controller from the third field and the sub-address
                        ' from the fourth.
                        xCmndCnt = Val("0" & Parts(2))
                        xsubaddr = Val("0" & Parts(3))
                    Case 115
                        y = Val(Parts(3))
                        Update_Lock(line)
                    Case 999
                    Case 9099
                    Case 9100
                    Case 9103
                        ' Code 9103 re-initialises the controller named in the third field.
                        xCmndCnt = Val("0" & Parts(2))
                        i_Init(Driver_ID & "." & xCmndCnt)
                    Case 15
                        xCmndCnt = Val("0" & Parts(1))
                    Case 206
                    Case 301
                        ' Uses the controller number from Parts(1), padded to three digits:
                        ' controller 7 deletes CBuffer\*.007. StatusTimer is then reset.
                        Kill(LocalPath & "\CBuffer\*." & Right("000" & xCmndCnt, 3))
                        Controller(xCmndCnt).StatusTimer = 0
                    Case 302
                        xCmndCnt = Val("0" & Parts(1))
                        Add_List("Set Date Time for WAP " & xCmndCnt)
                        End Select
                End Select
                Add_List(line)
            End If
            gbl_errnum = 0
            rs.MoveNext()
        Loop
        rs.Close()
        ' xid stays 0 only when no row was read, so the delete runs only after at least one row.
        If xid > 0 Then
            DB_Hardware.Execute(SystemBridge.IS2_Lib.tsql("Delete from controller_commands where id < " & xid + 1 & " and address like '" & Driver_ID & ".%'"))
        End If
        Exit Sub

err_exec_DBcmds:
        errName = "err_exec_DBcmds"
        show_err(errName & ":  " & Err.Description)
        Resume Next

    End Sub
    Public Sub Update_Lock(xcmnd As String)
    End Sub
    ''' <summary>
    ''' Returns the time schedule for reader adr under ACL al in region Regs, or 0 if nothing
    ''' matches. A direct ACL row for the device is checked first. Failing that, each ACL row's ACRG
    ''' group is checked for the device, and the first match wins.
    ''' </summary>
    Public Function ACL_Check(Regs As Short, al As Short, adr As String) As Byte
        On Error GoTo err_1
        ACL_Check = 0
        Dim isok As Short
        Dim rs1 As Recordset
        rs1 = New Recordset
        rs1.ActiveConnection = DB_Hardware
        rs1.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs1.LockType = LockTypeEnum.adLockOptimistic
        rs1.CursorLocation = CursorLocationEnum.adUseClient
        ' Single quotes in adr are doubled so the SQL string literal stays intact. Regs and al are
        ' numbers and are inserted directly.
        rs1.Open(SystemBridge.IS2_Lib.tsql("select acl_id,device_address,time_schedule,region_id from ACL where ACL_ID = " & al & " and device_address = '" & Replace(adr, "'", "''") & "' and region_id = " & Regs))

        gbl_errnum = 0
        If Not rs1.EOF Then
            If db_err_proc() Then Exit Function
            isok = Val("0" & rs1.Fields("time_schedule").Value)
            ACL_Check = isok
            rs1.Close()
            Add_List("ACL_Check1:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & isok)
            Exit Function
        End If
        rs1.Close()
        rs1.Open(SystemBridge.IS2_Lib.tsql("select acl_id,acrg_id,time_schedule from ACL where ACL_ID = " & al & " and region_id = " & Regs))
        Do While Not rs1.EOF
            ' A null or empty ACRG_ID gives 0, so that row is skipped.
            Dim gr As Short = Val("0" & rs1.Fields("ACRG_ID").Value) & ""
            If Val(gr) > 0 Then
                Dim rs2 As Recordset
                rs2 = New Recordset
                rs2.ActiveConnection = DB_Hardware
                rs2.CursorType = CursorTypeEnum.adOpenForwardOnly
                rs2.LockType = LockTypeEnum.adLockOptimistic
                rs2.CursorLocation = CursorLocationEnum.adUseClient
                rs2.Open(SystemBridge.IS2_Lib.tsql("select * from ACRG where ACRG_ID = " & Val(gr) & " and device_address = '" & Replace(adr, "'", "''") & "'"))

                gbl_errnum = 0
                If Not rs2.EOF Then
                    If db_err_proc() Then
                        rs1.Close()
                        rs2.Close()
                        Exit Function
                    End If
                    ' The schedule comes from the ACL row (rs1), not from the ACRG row that
                    ' matched.
                    isok = Val("0" & rs1.Fields("time_schedule").Value)
                    ACL_Check = isok
                    rs1.Close()
                    rs2.Close()
                    Add_List("ACL_Check2:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & isok & ")")
                    Exit Function
                End If
                rs2.Close()
            End If
            rs1.MoveNext()
        Loop
        rs1.Close()
        Add_List("ACL_Check3:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & isok & ")")
        Exit Function

err_1:
        show_err(Err.Description)
        ' Error 91 (object variable not set) ends the function instead of resuming.
        If Err.Number = 91 Then Exit Function
        Resume Next
    End Function
    Public Sub Refresh_RegDesc()
        On Error GoTo err_1
        ' A missing or zero Max_Regions setting falls back to 20.
        Max_Regions = Val("0" & SystemBridge.IS2_Lib.Read_Data("global_settings", 1, "Max_Regions"))
        If Max_Regions = 0 Then Max_Regions = 20
        ' ReDim without Preserve clears every old description before the reload.
        ReDim RegDesc(Max_Regions + 1)
        Dim rs As Recordset
        rs = New Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        rs.Open(SystemBridge.IS2_Lib.TSQL("select region_id,description from region_descriptions order by region_id"))
        gbl_errnum = 0
        Do While Not rs.EOF
            If db_err_proc() Then Exit Sub
            Dim ix As Integer = rs.Fields("region_id").Value
            ' Regions come in ascending order, so the first id above Max_Regions means all later
            ' ids are too large as well.
            If ix > Max_Regions Then Exit Do
            RegDesc(ix) = rs.Fields("description").Value
            rs.MoveNext()
        Loop
        rs.Close()
        Exit Sub

err_1:
        show_err(Err.Description)
        Resume Next
    End Sub

    Public Sub Main_Process()
        On Error GoTo err_1
        Dim wait As Integer
        Dim file As String = ""
        ' Each pass pauses 2000 ms.
        wait = 2000
        Do While Not Shutdown_Flag
            ' Command files are handled only when FileRead is False and Dir finds at least one
            ' file in Commands.
            If Not FileRead Then
                file = Dir(LocalPath & "\Commands\*.*")
                If Len(file) > 0 Then Exec_CMDs()
            End If
            Exec_dbCMDs()
            Process2()
            Threading.Thread.Sleep(wait)
        Loop
        Exit Sub

err_1:
        errName = "err_Main_Process"
        show_err("Main_Process:  " & Err.Description)
        Resume Next
    End Sub
    Private Sub Process2()
        On Error GoTo err_1
        Dim x As Short
        Dim stmp As String = ""
        Dim tmp As String = ""
        Dim tmp2 As String = ""
        Dim tmp3 As String = ""
        Dim q2 As String = ""
        Dim emsg As String = ""
        Dim alarm_on As String = ""
        ' Set before Process_Evt_Files; Scrn_Driver runs only if it is still True afterwards.
        Write_Out = True
        Process_Evt_Files()
        ' TimerCount cycles from 0 to 8; the increment that reaches 9 resets it to 0.
        TimerCount = TimerCount + 1
        If TimerCount > 8 Then TimerCount = 0
        If Write_Out Then Scrn_Driver(Driver_ID)
        ' The flag stays True while controller slots 0 to 254 are scanned. Online_Count ends as
        ' the number of slots with Status 1.
        Process_Online_Flag = True
        Online_Count = 0
        For x = 0 To 254
            If Controller(x).Status = 1 Then
                Online_Count = Online_Count + 1
                Scrn_Controller(x)
            End If
        Next
        Process_Online_Flag = False
        ' When the Temp_Sensor feature value is 0, the driver logs a licence event and shuts down.
        If SystemBridge.Features.Temp_Sensor = 0 Then
            I_logevent("", CStr(Driver_ID) & "", "HS003", "", 103, "License Exceeded")
            Add_List("License Exceeded:  You've exceeded the maximum allowed sub-controllers for Demo Mode.  ")
            Shutdown()
        End If
        Exit Sub
err_1:
        errName = "err_Process2"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub

End Module
