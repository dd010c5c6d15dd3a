' Runs the driver's main polling loop and the work it does on each cycle. Main_Process repeats
' until Shutdown_Flag is set. Each cycle it runs any file commands waiting in the Commands folder,
' then Exec_dbCMDs, then Process2, then sleeps. Exec_dbCMDs reads this driver's rows from
' controller_commands in id order, acts on each one and deletes the rows it has read.
' main_ProcessRunner wraps the loop so that an exception escaping it is logged as fatal and shuts
' the driver down. ACL_Check and Refresh_RegDesc read the ACL, ACRG and region tables over the
' same DB_Hardware connection, and the "rgn" command reloads region names through Refresh_RegDesc.
Imports System.Threading
Imports KeySystemsInterface
Imports ADODB
Imports System.IO.Ports
Imports System.Runtime.InteropServices

Partial Module CommandProcessor

    ''' <summary>
    ''' Reads every queued command row for this driver, dispatches on the first space-separated word
    ''' and then deletes the rows it has read. Most commands pass their arguments straight on to
    ''' KeySystemManager or the Controller array.
    ''' </summary>
    Public Sub Exec_dbCMDs()
        ' Any error is shown and execution resumes at the next statement, so a row with too few
        ' fields only loses the statement that indexed past the end of t.
        On Error GoTo err_exec_DBcmds

        Dim s As String
        Dim t() As String
        Dim p As UInt32
        Dim l As Int32
        Dim x As Int16
        ' Holds the id of the last row read, and every delete in this method removes rows up to
        ' and including it.
        Dim idx As Double
        ' Controller number set by several commands. After the loop it is also the target for the
        ' collected card formats.
        Dim idx1 As UInt32
        Dim TimeSchedule As Int32

        Dim DBcmd_rec As ADODB.Recordset
        Dim dbcmds As String = ""

        Dim cc As IS2000Common.ISCardFormat

        ' Collects the 1102 card-format rows of one call so they are sent together after the loop.
        ' accept records whether any were seen.
        Dim formatList As List(Of IS2000Common.ISCardFormat) = New List(Of IS2000Common.ISCardFormat)

        p = 0
        Dim accept As Boolean = False
        gbl_errnum = 0

        idx = 0

        DBcmd_rec = New ADODB.Recordset
        With DBcmd_rec
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient

            ' The address pattern matches rows whose address starts with the driver id and a dot
            ' (for driver 3, "3.7" but not "13.7"). Ordering by id runs commands in the order they
            ' were queued.
            .Open(SystemApi.IS2_Lib.TSQL("select * from controller_commands where address like '" & Driver_ID & ".%' order by id"))
            ' If the open failed and the recordset stayed closed, nothing is processed or deleted.
            If DBcmd_rec.State = ADODB.ObjectStateEnum.adStateClosed Then Exit Sub

            Do While Not DBcmd_rec.EOF

                dbcmds = Trim("" & DBcmd_rec.Fields("cmd").Value)
                ' A lone word gets a trailing space so Split always yields t(1). For example,
                ' "INI" becomes "INI " and t is {"INI", ""}.
                If dbcmds <> "" Then
                    If InStr(dbcmds, " ") Then
                        GoTo skip_add_space
                    End If

                    dbcmds = dbcmds & " "
                End If

skip_add_space:

                ' idx advances even for an empty cmd, so empty rows are still deleted by the final
                ' delete.
                idx = DBcmd_rec.Fields("id").Value
                Add_List("Received Command " & dbcmds)

                If InStr(dbcmds, " ") Then

                    t = Split(dbcmds, " ")
                    ' The "0" prefix makes an empty field read as 0, and a field starting with a
                    ' minus sign also reads as 0.
                    p = Val("0" & t(1))

                    ' The command word is lower-cased first, so "FIN" and "fin" are handled alike.
                    Select Case LCase(t(0))
                        Case "dnl"
                            Shell(RemotePath & "\download.exe", vbHide)
                            Exit Select

                        Case "fin"

                            ' Deletes rows up to the current one (idx 42 gives "id < 43") before
                            ' shutting down, so this command is not met again.
                            DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("Delete from controller_commands where id < " & idx + 1 & " and address like '" & Driver_ID & ".%'"))
                            ' The recordset is closed here because Return skips the Close after
                            ' the loop.
                            .Close()
                            Add_List("Driver has received a command to shutdown from the remote host.")
                            Shutdown()
                            Return

                        Case "cnr"
                            Refresh_Controller_Name(Val("0" & t(1)))
                            Exit Select

                        Case "cnd"
                            Controller_Description = Val("0" & t(1))
                            Exit Select

                        Case "pol"
                            ' Keeps up to 10 characters after "POLL ". For "POLL 3 1" that leaves
                            ' "3 1". With no "POLL" in the text InStr gives 0 and Mid starts at 5,
                            ' so "POL 3 1" also gives "3 1".
                            dbcmds = Trim(Mid(dbcmds, InStr(dbcmds, "POLL") + 5, 10))
                            If dbcmds <> "" Then
                                p = Val(t(1))
                                s = "0;" & p & ";" & Controller(p).IP & ";" & Controller(p).IP & ";" & Controller(p).Model
                                DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("update [controllers] set cstatus= 0 where address = '" & Driver_ID & "." & p & "'"))
                            End If

                            DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("Delete from controller_commands where id < " & idx + 1 & " and address like '" & Driver_ID & ".%'"))
                            .Close()

                            ' The last character decides the action. "1" clears the controller's
                            ' Info and reinitialises it at address Driver_ID.p, and anything else
                            ' removes the controller and takes it offline.
                            Select Case Right(dbcmds, 1)
                                Case "1"
                                    Controller(p).Info = ""

                                    i_Init(Driver_ID & "." & p)
                                Case Else
                                    KeySystemManager.Instance.RemoveController(p)
                                    Go_Offline(p)
                            End Select

                            Exec_Flag = False

                            ' Returning leaves any later rows in the table, and the next
                            ' Main_Process cycle reads them.
                            Return

                        Case "ini"
                            DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("Delete from controller_commands where id < " & idx + 1 & " and address like '" & Driver_ID & ".%'"))
                            .Close()

                            Return

                        Case "ram"
                            Exit Select

                        Case "rgn"
                            DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("Delete from controller_commands where id < " & idx + 1 & " and address like '" & Driver_ID & ".%'"))
                            .Close()
                            Refresh_RegDesc()
                            Return

                        Case "sa_"
                            Exit Select

                        Case "dbg"
                            ' The mode comes from the last character only, so "DBG 1" sets 1.
                            Debug_Mode = Val(Right(dbcmds, 1))

                        Case "clr"

                            'Kill Subscript
                            FileClose(x)
                            ' Deletes every file in the Commands folder, so pending file commands
                            ' are dropped along with the queued rows.
                            Kill(LocalPath & "\Commands\*.*")
                            I_logevent("0", Driver_ID & "", "SE041", "", 0, "")
                            DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("Delete from controller_commands where id < " & idx + 1 & " and address like '" & Driver_ID & ".%'"))
                            .Close()
                            Exec_Flag = False
                            Return

                        Case "108"
                            ' Fields 2 and 3 are only parsed into locals here.
                            idx1 = Val("0" & t(2))
                            TimeSchedule = Val("0" & t(3))

                        Case "115", "9115"
                            idx1 = Val("0" & t(2))

                            Exit Select

                        Case "999"

                            Exit Select

                        Case "9099"

                            Exit Select

                        Case "9100"

                            Exit Select

                        Case "9103"
                            ' The delay is given in minutes and stored in seconds, so 5 gives 300.
                            Offline_Delay = Val(t(1))
                            KeySystemManager.Instance.OfflineSecondsBuffer = (Offline_Delay * 60)
                            Exit Select

                        Case "15"
                            idx1 = Val("0" & t(1))

                            Exit Select

                        Case "206"

                            Exit Select

                        Case "301"

                            Exit Select

                        Case "302"
                            idx1 = Val("0" & t(1))
                            Add_List("Set Date Time for Controller " & idx1)
                            ' Field 1 is the controller whose date and time are set.
                            KeySystemManager.Instance.SetSystemDateTime(idx1)

                            Exit Select

                        Case "307"

                            idx1 = Val("0" & t(1))

                            With Controller(idx1)

                                ' Field 3 selects the kind of name, and only kind 2 is acted on.
                                ' Field 2 is the asset number and field 4 the text, so only one
                                ' word of text is kept.
                                Select Case Val("0" & t(3))
                                    Case 2 '0-3 = 2 is Validation Number etc
                                        .NameCMD(Val("0" & t(2))) = t(4)
                                        KeySystemManager.Instance.UnlockAsset(idx1, Val("0" & t(2)))

                                End Select

                                Exit Select

                            End With

                        Case "121" 'Process Everything Timeout

                            idx1 = Val("0" & t(2))

                            Dim keySettings As New List(Of KeySystemKey)
                            ' Gives every asset from 1 to Asset_Count the same MaxTimeout from
                            ' field 3. With an Asset_Count of 0 an empty list is sent.
                            For l = 1 To Controller(idx1).Asset_Count
                                Dim keySettingEntry As KeySystemKey = New KeySystemKey
                                keySettingEntry.KeyNumber = l
                                keySettingEntry.MaxTimeout = Val("0" & t(3))

                                keySettings.Add(keySettingEntry)

                            Next

                            KeySystemManager.Instance.SetKeyProperties(idx1, keySettings)

                            Refresh_Controller_Name(idx1)

                            Exit Select
                        Case "1102"

                            ' The first 1102 row of this call starts a fresh list. Later rows
                            ' append to it.
                            If (Not accept) Then
                                formatList = New List(Of IS2000Common.ISCardFormat)
                                accept = True
                            End If

                            cc = New IS2000Common.ISCardFormat()
                            ' Field 2 is the controller, field 3 the format id and field 8 the
                            ' total bits. Fields 9–12 hold the parity bits and offsets, and 13–16
                            ' the facility and card-number bits and offsets.
                            cc.ID = Val("0" & t(3))
                            idx1 = Val("0" & t(2))

                            cc.NumBits = Val("0" & t(8))
                            cc.FacilityCodeBits = Val("0" & t(13))
                            cc.FacilityCodeOffset = Val("0" & t(14))
                            cc.CardNumberBits = Val("0" & t(15))
                            cc.CardNumberOffset = Val("0" & t(16))
                            cc.EvenParityBits = Val("0" & t(9))
                            cc.EvenParityOffset = Val("0" & t(10))
                            cc.OddParityBits = Val("0" & t(11))
                            cc.OddParityOffset = Val("0" & t(12))

                            formatList.Add(cc)

                            Exit Select

                    End Select

                    ' Rows that stay in the loop are logged again with their command text.
                    Add_List(dbcmds)
                End If
                ' Clears any error number left by this row before moving on.
                gbl_errnum = 0
                DBcmd_rec.MoveNext()

            Loop
            .Close()
            ' As the file form: the formats go once, to the controller of the last 1102 row.
            If accept Then KeySystemManager.Instance.ModifyCardFormat(idx1, 0, formatList)

        End With

        ' Deletes only up to the last id read, so rows queued after the query opened survive for
        ' the next pass. idx stays 0 when no row was read.
        If idx > 0 Then DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("Delete from controller_commands where id < " & idx + 1 & " and address like '" & Driver_ID & ".%'"))

        Exit Sub

err_exec_DBcmds:
        errName = "err_exec_DBcmds"
        show_err(errName & ":  " & Err.Description)
        ' Execution continues after the failing statement, so one bad row does not stop the rest
        ' of the pass.
        Resume Next

    End Sub
    ''' <summary>
    ''' Finds the time schedule that applies to reader adr under ACL al in region Regs. A row naming
    ''' the reader directly wins. Otherwise the first ACL row whose reader group (ACRG) contains the
    ''' reader is used.
    ''' </summary>
    Public Function ACL_Check(ByVal Regs As Int16, ByVal al As Int16, ByVal adr As String) As Byte
        On Error GoTo Err_
        Dim t_rec As ADODB.Recordset
        Dim I As Int16
        Dim ts As Int16

        ' 0 is returned when nothing matches or when db_err_proc reports an error.
        ACL_Check = 0

        'Check the system based upon the REgion and ACL
        'If the ACl and Region have reader in ACL list
        'then use the time schedule otherwise give access
        'Check region records controlled by an acl controller
        t_rec = New ADODB.Recordset
        With t_rec
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Single quotes in the reader address are doubled so the SQL literal stays intact.
            .Open(SystemApi.IS2_Lib.TSQL("select acl_id,device_address,time_schedule,region_id from ACL where ACL_ID = " & al & " and device_address = '" & Replace(adr, "'", "''") & "' and region_id = " & Regs))
            gbl_errnum = 0
            If Not .EOF Then

                If db_err_proc() Then
                    Exit Function
                End If

                ts = Val("0" & .Fields("time_schedule").Value)

                ACL_Check = ts
                .Close()
                Add_List("ACL_Check1:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & ts)
                Exit Function
            End If
            .Close()
            ' No direct row was found, so every ACL row for this list and region is tried through
            ' its reader group.
            .Open(SystemApi.IS2_Lib.TSQL("select acl_id,acrg_id,time_schedule from ACL where ACL_ID = " & al & " and region_id = " & Regs))
            gbl_errnum = 0
            Do While Not .EOF

                If gbl_errnum > 0 Then Exit Do

                I = Val("0" & .Fields("ACRG_ID").Value) & ""
                ' Rows with an empty or zero ACRG_ID have no group to check and are skipped.
                If Val(I) > 0 Then
                    'Check that Controller for Reader exists in ACL Region
                    Dim s_rec As ADODB.Recordset = New ADODB.Recordset
                    With s_rec
                        .ActiveConnection = DB_Hardware
                        .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                        .LockType = ADODB.LockTypeEnum.adLockOptimistic
                        .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                        ' The group matches only if it has a row for this exact reader address.
                        .Open(SystemApi.IS2_Lib.TSQL("select * from ACRG where ACRG_ID = " & Val(I) & " and device_address = '" & Replace(adr, "'", "''") & "'"))
                        gbl_errnum = 0
                        If Not .EOF Then
                            If db_err_proc() Then
                                t_rec.Close()
                                s_rec.Close()
                                Exit Function
                            End If
                            ' The schedule is taken from the outer ACL row, not from the ACRG row.
                            ts = Val("0" & t_rec.Fields("time_schedule").Value)
                            ACL_Check = ts
                            t_rec.Close()
                            s_rec.Close()

                            Add_List("ACL_Check2:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & ts & ")")
                            Exit Function
                        End If
                        .Close()

                    End With

                End If

                .MoveNext()

            Loop

            .Close()
        End With

        ' Reached only when no row matched, so ts is still 0 here.
        Add_List("ACL_Check3:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & ts & ")")
        Exit Function

Err_:
        show_err(Err.Description)
        ' Error 91 (object variable not set) ends the check with the result it has so far. Other
        ' errors resume at the next statement.
        If Err.Number = 91 Then
            Exit Function
        End If
        Resume Next

    End Function

    ''' <summary>
    ''' Only exceptions that escape Main_Process's own error handler reach this catch, and they end
    ''' the driver.
    ''' </summary>
    Public Sub main_ProcessRunner()
        Try
            Main_Process()
        Catch ex As Exception
            IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Fatal, "DRIVER FATAL ERROR")
            IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.Fatal, ex)
            IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Fatal, "DRIVER FATAL ERROR")
            Shutdown()
        End Try
    End Sub

    Public Sub Refresh_RegDesc()
        'This will refresh the Region description list

        On Error GoTo Err_
        Dim I As Integer
        Dim RD_rec As ADODB.Recordset

        ' A missing or zero setting falls back to 20 regions.
        Max_Regions = Val("0" & SystemApi.IS2_Lib.Read_Data("global_settings", 1, "Max_Regions"))
        If Max_Regions = 0 Then
            Max_Regions = 20
        End If
        ' ReDim without Preserve clears the old descriptions. Valid indexes run from 0 to
        ' Max_Regions + 1.
        ReDim RegDesc(Max_Regions + 1)

        RD_rec = New ADODB.Recordset
        With RD_rec
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .Open(SystemApi.IS2_Lib.TSQL("select region_id,description from region_descriptions order by region_id"))
            gbl_errnum = 0
            Do While Not .EOF
                If db_err_proc() Then
                    Exit Sub
                End If
                I = .Fields("region_id").Value
                ' Rows come in region_id order, so the first id above Max_Regions ends the load.
                ' With a limit of 20, a row for region 21 stops it.
                If I <= Max_Regions Then
                    RegDesc(I) = .Fields("description").Value
                    .MoveNext()
                Else
                    Exit Do
                End If
            Loop

            .Close()
        End With

        Exit Sub

Err_:
        show_err(Err.Description)
        Resume Next

    End Sub

    Public Sub Main_Process()
        On Error GoTo Err_
        Dim I As UInteger
        Dim cno As UInteger
        Dim c_d(255) As Date
        Dim interval As Integer 'sleep interval

        ' The sleep between cycles is TIMER_START_DELAY milliseconds and does not change inside
        ' the loop.
        interval = TIMER_START_DELAY

        TimerCount = 0

        ' Fills entries 0 to 254 with today's date.
        For I = 0 To 254
            c_d(I) = Today
        Next

        ' The server IP is refreshed at start-up only if this runs during second 0 of a minute.
        If Now.Second = 0 Then Refresh_Server_IP()

        Do
            If Shutdown_Flag Then Exit Sub
            Dim cmdfile = ""

            ' File commands are checked only when FileRead is false, and they run before the
            ' database commands of the same cycle.
            If Not FileRead Then
                cmdfile = Dir(LocalPath & "\Commands\*.*")
                If Len(cmdfile) > 0 Then Call Exec_CMDs()

            End If
            Exec_dbCMDs()

            Process2()
            ' The loop ends only through the Shutdown_Flag check at the top of the next cycle.
            Thread.Sleep(interval)
        Loop

        Exit Sub
Err_:
        errName = "err_Main_Process"
        show_err("Main_Process: " & " (" & cno & "):  " & Err.Description)
        ' An error inside the loop resumes at the following statement, so the loop keeps running.
        Resume Next

    End Sub

End Module
