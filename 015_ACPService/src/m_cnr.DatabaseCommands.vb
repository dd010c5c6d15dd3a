' Exec_dbCMDs reads the controller_commands rows addressed to this driver, oldest id first, and
' turns each text command into an action. Most commands queue controller work through Add_Q or set
' shared module state; some call the controller immediately. A few control the driver itself by
' shutting down, re-initialising, taking a controller offline or regenerating the registry. Rows
' are deleted up to the last id handled. Commands that stop the scan early delete only up to and
' including themselves, so later rows wait for the next call. Runtime errors are reported through
' show_err and execution resumes at the following statement.
Imports ISCommon
Imports System.Threading
Imports System.ServiceProcess
Imports System.ServiceProcess.ServiceBase
Imports ADODB
Imports System.Runtime.InteropServices

Partial Module m_cnr

    ''' <summary>
    ''' Every command is a space-separated line. Token a(0) selects the case, and the later tokens
    ''' are read by position. Each case therefore depends on the token count the sender supplies.
    ''' </summary>
    Public Sub Exec_dbCMDs()
        'Exec database controller_commands for driver
        On Error GoTo err_exec_DBcmds
        Dim k As String = "", dbCMD As String = "", j As UInteger, rst As ADODB.Recordset, vResult As UInteger
        Dim sProperty As String
        Dim a() As String, b As Double
        Dim i As Short, Command_received As Boolean = False, Quick_Cmd As Boolean = False
        Dim iDiff As Short = 0
        Dim uCMD As String = ""
        Dim userID As UInteger = 0, acc_grp As Short = 0
        ' gbl_errnum is cleared again after each row, so an error number from one command does not
        ' carry over to the next.
        gbl_errnum = 0
        Dim j1 As UInteger

        ' b ends up holding the id of the last row read. If no rows were read it stays 0, and the
        ' final cleanup delete is skipped.
        b = 0
        rst = New ADODB.Recordset
        rst.ActiveConnection = DB_Hardware
        rst.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rst.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rst.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' The pattern needs a dot after the driver id. With Driver_ID 3 it matches "3.5" but not
        ' "13.5" or "31.5". Ordering by id processes commands in the order they were inserted.
        rst.Open(IS2_Lib.TSQL("select * from controller_commands where address like '" & Driver_ID & ".%' order by id"))
        ' If Open fails, the error handler resumes here with the recordset still closed, and the
        ' method returns without touching the table.
        If rst.State = ADODB.ObjectStateEnum.adStateClosed Then Exit Sub

        'loop through all commands
        Do While Not rst.EOF
            'capture current command.

            dbCMD = Trim("" & rst.Fields("cmd").Value)
            ' A trailing space is added to single-word commands so they still take the split
            ' branch below. For example, "scd" becomes "scd ", which splits to {"scd", ""}, so
            ' a(1) exists and is empty.
            If dbCMD <> "" Then
                If InStr(dbCMD, " ") Then
                Else
                    dbCMD = dbCMD & " "
                End If
            End If

            ' The id is captured before parsing, so the deletes below can remove this row and
            ' every earlier row for the driver.
            b = rst.Fields("id").Value
            Add_List("Received Command " & dbCMD)
            'get the command and parameter
            'break apart the command and command parameters.
            If InStr(dbCMD, " ") > 0 Then
                ' Prefixing "0" before Val turns missing or non-numeric tokens into 0. For
                ' example, "" becomes "0" and gives 0, and "12" becomes "012" and gives 12. A
                ' negative value such as "-5" becomes "0-5" and also gives 0.
                a = Split(dbCMD, " ")
                ' The default controller index is a(1). When a third token exists, a(2) overrides
                ' it. Cases that need a different token reassign j themselves.
                j = Val("0" & a(1))
                If UBound(a) >= 2 Then j = Val("0" & a(2))
                'parse specific commands first
                Select Case LCase(a(0))
                    Case "ali" 'ALias_setup <alias option> <RID or CID> <Optional RID or CID>
                        ' The alias values are stored only in module state here. Other code reads
                        ' AliasRID and AliasID later.
                        AliasRID = Val("0" & a(1))
                        AliasID = Val("0" & a(2))
                        GoTo exec_DBQC_next
                    Case "scd"
                        Search_Device()
                        GoTo exec_DBQC_next
                    Case "cnr" ''Update Controller Name
                        Refresh_Controller_Name(Val(a(1)))
                        GoTo exec_DBQC_next
                    Case "cnd" ''change reader descriptions
                        Controller_Description = Val(a(1))
                        GoTo exec_DBQC_next
                    Case "ntc" ''No Time Schedule command, suppress time schedule related function
                        NoTimeScheduleCMD = Val("0" & a(1))
                        GoTo exec_DBQC_next
                    Case "dnl"
                        ' Shell starts the download program hidden and does not wait for it. The
                        ' returned process id is kept in sProperty and is not used afterwards.
                        sProperty = Shell(RemotePath & "\download.exe", vbHide, False)
                        GoTo exec_DBQC_next
                    Case "fin" '
                        ' Using "id < b + 1" deletes this row and every earlier row for the
                        ' driver, so the shutdown command cannot be replayed on the next start.
                        DB_Hardware.Execute(IS2_Lib.TSQL("Delete from controller_commands where id < " & b + 1 & " and address like '" & Driver_ID & ".%'"))
                        rst.Close()
                        Add_List("Driver has received a command to shutdown from the remote host.")
                        Shutdown()
                        Exit Sub
                    Case "pol"
                        ' Poll Status
                        dbCMD = Trim(Mid(dbCMD, InStr(dbCMD, "POLL") + 5, 10))
                        If dbCMD <> "" Then
                            j = Val(a(1))
                            ' The status entry is five fields joined by semicolons: a leading 0,
                            ' the controller index, the controller IP twice, and the model.
                            sProperty = "0;" & j & ";" & Controller(j).IP & ";" & Controller(j).IP & ";" & Controller(j).Model
                            Write_Info("Status_Drivers", j & "", sProperty, "\Status\Driver")
                            ' Make sure the controller is set to Inactive
                            DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus= 0 where address = '" & Driver_ID & "." & j & "'"))
                        End If
                        ' Remove the command
                        DB_Hardware.Execute(IS2_Lib.TSQL("Delete from controller_commands where id < " & b + 1 & " and address like '" & Driver_ID & ".%'"))
                        rst.Close()
                        ' The last character decides the outcome only when the remainder still has
                        ' a space. So "3 1" re-initialises controller 3, while "3" or "3 0" forces
                        ' it offline.
                        Select Case If(InStr(dbCMD, " ") > 0, Right(dbCMD, 1), "")
                            Case "1" 'Reset the Controller Information
                                'Update the controller status and mark the driver as Online
                                Controller(j).Info = ""
                                Call i_Init(Driver_ID & "." & j)
                                ' This jump skips Go_Offline and the clearing of the status entry,
                                ' because the controller has just been re-initialised.
                                GoTo exec_FT_dbcmds
                            Case Else 'Force Offline
                        End Select
                        Call Go_Offline(j)
                        Write_Info("Status_Drivers", j & "", "", "\Status\Driver")
exec_FT_dbcmds:
                        ' Every poll path ends here. It clears Exec_Flag and returns without
                        ' reading any later rows.
                        Exec_Flag = False
                        Exit Sub
                    Case "ini"
                        ' Restart the Driver
                        DB_Hardware.Execute(IS2_Lib.TSQL("Delete from controller_commands where id < " & b + 1 & " and address like '" & Driver_ID & ".%'"))
                        rst.Close()
                        Exit Sub
                    Case "ram", "sa_" 'Rearrange ACP Modules
                        'Do nothing Must use Dcpip.ocx
                    Case "rgn" 'Regenerated registry and descriptions
                        ' The rows are deleted before Refresh_RegDesc runs, so the regeneration
                        ' request is removed even if the refresh raises an error.
                        DB_Hardware.Execute(IS2_Lib.TSQL("Delete from controller_commands where id < " & b + 1 & " and address like '" & Driver_ID & ".%'"))
                        rst.Close()
                        Call Refresh_RegDesc()
                        Exit Sub
                    Case "dbg" 'dbg x, where x=debug level
                        ' Only the final character is used, so "dbg 3" sets level 3 and "dbg 12"
                        ' sets level 2.
                        Debug_Mode = Val(Right(dbCMD, 1))
                    Case "clr"
                        FileClose(i)
                        ' This removes every file in the local Commands folder before logging
                        ' event SE041 and consuming the rows up to this one.
                        Kill(LocalPath & "\Commands\*.*")
                        I_logevent("0", Driver_ID & "", "SE041", "", 0, "")
                        'Control module has been reset
                        DB_Hardware.Execute(IS2_Lib.TSQL("Delete from controller_commands where id < " & b + 1 & " and address like '" & Driver_ID & ".%'"))
                        rst.Close()
                        Exec_Flag = False
                        Exit Sub
                    Case "208"
                        'set_NVCLParam <Serial Num> <TimeStamp (0,1)> <F1(1)> <InterLock(0,1)> <WatchDog (1)> <OutputTimeUnit (100)>
                        uCMD = "DateTime=1,TripodTurnstileFunOn=" & Val("0" & a(3)) & ",Door4ToDoor2=0,InterLock=" & Val("0" & a(4)) & ",WatchDog=1"
                        uCMD = uCMD & ",OutTimeUnit=100,FixAlarmState=" & Val("0" & a(5))

                        Add_Q(j, "Set_Param", uCMD)
                        uCMD = ""
                    Case "9115"
                        ' Set_APB <Serial Num> 
                        uCMD = "AntiPassback=" & Val("0" & a(3)) & ",Door1InTimeAPB=" & Val("0" & a(4)) & ",Door2InTimeAPB=" & Val("0" & a(4)) & ",Door3InTimeAPB=" & Val("0" & a(4)) _
                            & ",Door4InTimeAPB=" & Val("0" & a(4)) & ",InBIOTwoWay=" & Val("0" & a(5))
                        ' a(4) sets the in-time anti-passback for all four doors. The multi-card
                        ' open option is always sent as 0.
                        uCMD = uCMD & ",Door1MultiCardOpenDoor=0,Door2MultiCardOpenDoor=0,Door3MultiCardOpenDoor=0,Door4MultiCardOpenDoor=0"

                        Add_Q(j, "Set_Param", uCMD)
                        uCMD = ""

                        ' a(6) is padded to eight binary digits, and Reader1 reads the rightmost
                        ' bit. For example, 5 becomes "00000101", which gives Reader1IOState=1,
                        ' Reader3IOState=1 and 0 for the rest.
                        sProperty = Right("00000000" & Dec2Bin(a(6)), 8)
                        iDiff = 1
                        Do Until iDiff > 8
                            uCMD = uCMD & ",Reader" & iDiff & "IOState=" & Mid(sProperty, 9 - iDiff, 1)
                            iDiff = iDiff + 1
                        Loop
                        Add_Q(j, "Set_Param", uCMD)
                        uCMD = ""
                    Case "911"
                        ' Set_Door_SP <Serial Num> <Door Num> <Force PSW> <Super PSW>
                        If UBound(a) = 5 Then
                            uCMD = "Door" & Val("0" & a(3)) & "SupperPassWord=" & Val("0" & a(5)) & ",Door" & Val("0" & a(3)) & "ForcePassWord=" & Val("0" & a(4))
                        Else
                            ''delete Door<X>SupperPassWord, Door<X>ForcePassWord
                            uCMD = "Door" & Val("0" & a(3)) & "SupperPassWord=" & ",Door" & Val("0" & a(3)) & "ForcePassWord="
                        End If

                        Add_Q(j, "Set_Param", uCMD)
                        uCMD = ""

                    ' Reads fields up to a(43). a(8)-a(11) feed Detectortime and a(16)-a(19) REXTimeout.
                    ' The parameters go out in four separate Set_Param batches, in this order.
                    Case "115"
                        'ini_DoorSchd serial <f2 (time to relock> <Sensor type>

                        uCMD = "Door1Drivertime=" & Val("0" & a(4)) & ",Door2Drivertime=" & Val("0" & a(5)) _
                            & ",Door3Drivertime=" & Val("0" & a(6)) & ",Door4Drivertime=" & Val("0" & a(7))
                        uCMD = uCMD & ",Door1Detectortime=" & Val("0" & a(8)) & ",Door2Detectortime=" & Val("0" & a(9)) _
                            & ",Door3Detectortime=" & Val("0" & a(10)) & ",Door4Detectortime=" & Val("0" & a(11))
                        uCMD = uCMD & ",Door1REXTimeout=" & Val("0" & a(16)) & ",Door2REXTimeout=" & Val("0" & a(17)) _
                            & ",Door3REXTimeout=" & Val("0" & a(18)) & ",Door4REXTimeout=" & Val("0" & a(19))
                        ' The first batch carries drive time from a(4)-a(7) together with the
                        ' detector and REX timeout fields.
                        Add_Q(j, "Set_Param", uCMD)

                        ' The second batch combines sensor type from a(12)-a(15), valid time zones
                        ' from a(40)-a(43) passed through First_Man, and inter time from
                        ' a(20)-a(23).
                        uCMD = "Door1SensorType=" & Val("0" & a(12)) & ",Door2SensorType=" & Val("0" & a(13)) _
                            & ",Door3SensorType=" & Val("0" & a(14)) & ",Door4SensorType=" & Val("0" & a(15))

                        '--Updated 04/09/2008 - Added Valid Time Zones
                        uCMD = uCMD & ",Door1ValidTZ=" & First_Man(Val("0" & a(40))) & ",Door2ValidTZ=" & First_Man(Val("0" & a(41))) & ",Door3ValidTZ=" & First_Man(Val("0" & a(42))) & ",Door4ValidTZ=" & First_Man(Val("0" & a(43)))

                        uCMD = uCMD & ",Door1Intertime=" & Val("0" & a(20)) & ",Door2Intertime=" & Val("0" & a(21)) _
                            & ",Door3Intertime=" & Val("0" & a(22)) & ",Door4Intertime=" & Val("0" & a(23))
                        Add_Q(j, "Set_Param", uCMD)

                        '--Updated 04/09/2008 - Reserved a4-24-27 for new REX input configurations (code thinks low = programmed high = unprogrammed)
                        uCMD = "Door1REXInput=" & 1 - Val("0" & a(24)) & ",Door2REXInput=" & 1 - Val("0" & a(25)) _
                            & ",Door3REXInput=" & 1 - Val("0" & a(26)) & ",Door4REXInput=" & 1 - Val("0" & a(27))

                        ' The REXInput values just built are 1 minus the parameter. For example,
                        ' a(24)=1 sends Door1REXInput=0, and a missing or empty a(24) sends 1.
                        uCMD = uCMD & ",Door1KeepOpenTimeZone=" & Val("0" & a(28)) & ",Door2KeepOpenTimeZone=" & Val("0" & a(29)) _
                            & ",Door3KeepOpenTimeZone=" & Val("0" & a(30)) & ",Door4KeepOpenTimeZone=" & Val("0" & a(31))

                        '--Updated 04/11/2008 - Added Verification Type
                        uCMD = uCMD & ",Door1VerifyType=" & Val("0" & a(32)) & ",Door2VerifyType=" & Val("0" & a(33)) _
                            & ",Door3VerifyType=" & Val("0" & a(34)) & ",Door4VerifyType=" & Val("0" & a(35))

                        Add_Q(j, "Set_Param", uCMD)

                        '--Updated 04/09/2008 - Allow Close and Lock as seperate door option
                        uCMD = "Door1CloseAndLock=" & Val("0" & a(36)) & ",Door2CloseAndLock=" & Val("0" & a(37)) _
                            & ",Door3CloseAndLock=" & Val("0" & a(38)) & ",Door4CloseAndLock=" & Val("0" & a(39))
                        ' The last batch sends close-and-lock from a(36)-a(39) and always disables
                        ' first-card open on all four doors.
                        uCMD = uCMD & ",Door1FirstCardOpenDoor=0,Door2FirstCardOpenDoor=0,Door3FirstCardOpenDoor=0,Door4FirstCardOpenDoor=0"

                        Add_Q(j, "Set_Param", uCMD)
                        uCMD = ""

                    Case "215"
                        ''not exists in new software 4/16/2009        
                        ''left it here in case customer still need this function
                        Select Case Val("0" & a(3))
                            Case 1
                                'Set Door_All_Valid
                                'set_Door_Valid <Ctrl SN> <Door No> <Time Zone> <Enable/Disable>'Enable Disable
                                uCMD = "Door1ValidTZ=101,Door2ValidTZ=101,Door3ValidTZ=101,Door4ValidTZ=101"
                            Case Else
                                'Set Door_All_Invalid
                                'set_Door_Valid <Ctrl SN> <Door No> <Time Zone> <Enable/Disable>'Enable Disable
                                uCMD = "Door1ValidTZ=0,Door2ValidTZ=0,Door3ValidTZ=0,Door4ValidTZ=0"
                        End Select
                        Add_Q(j, "Set_Param", uCMD)
                    Case "216" 'chg_FunKey <Sno> <AUX0,1,2,3,4>
                        ' Taking lockStatusUpdate around the change means any other code that
                        ' takes the same lock never sees a half-updated Controller entry.
                        SyncLock lockStatusUpdate
                            Controller(j).InOut(Val("0" & a(3))) = Val("0" & a(4))
                        End SyncLock
                    Case "119" 'clr_Inoutfun <Sno >
                        ''should delete a row from inoutfun directly
                        Add_Q(j, "Delete_Table", "inoutfun|")
                    Case "1107" ''clr_userauthorize <ctrl ID>
                        Add_Q(j, "Delete_Table", "userauthorize|")
                    Case "998" ''ini_IP Sno> <IP address> <IP Gateway> <IP Setting> <Subnet Mask> <Port Number> <Communication Password>
                        ' Here a(1) is the addressing mode and a(2) the controller. The IP
                        ' settings are passed as a(3), a(4), a(6), a(5), in that order.
                        If UBound(a) >= 2 Then
                            j = Val(a(2))
                            Select Case Val(a(1))
                                Case 0, 4
                                    'Comm as: 0 (Static), 4 (DHCP and DNS) 
                                    'Added 4 support for DHCP and DNS Assignment.
                                    Modify_IP(a(3), a(4), a(6), a(5))
                                Case 1
                                    ''Comm as Dynamical
                                    ''not exist in new application
                                    ''instead uses DHCP
                            End Select
                            ' Every accepted 998 command, whatever its mode, takes the controller
                            ' offline, waits two seconds and re-initialises it, so it reconnects
                            ' with the new settings.
                            Call Go_Offline(j)
                            Wait(2)
                            Call i_Init(Driver_ID & "." & j)
                        End If
                        GoTo exec_DBQC_next
                    ' These commands are accepted and only logged. The rows are still removed by
                    ' the final delete.
                    Case "999" 'set_timezone <Sno> <Tzone Cfg>
                        GoTo exec_DBQC_next
                    Case "9099"
                        'ini_combrt <Sno> <Port Setting (Baudrate, Parity, Stop By)> <Controller ID> <communication password>
                        GoTo exec_DBQC_next
                    Case "9103"
                        GoTo exec_DBQC_next
                    Case "15" 'ini_resetparam <SN>
                        'set record status EDIT =0
                        j = Val("0" & a(1))
                        SyncLock lockStatusUpdate
                            Controller(j).Serial_Num = ""
                            Controller(j).Status = 0
                            Controller(j).SN = ""
                            Controller(j).Polly = 0
                        End SyncLock
                        Call Driver_Status_Update(j)
                        Call Go_Offline(j)
                    Case "206" '
                        ' The firmware config is queued only when the file exists in this
                        ' controller's folder, which is named from the driver id and the
                        ' controller index, such as "3-2".
                        k = Dir(RemotePath & "\Firmware\" & Driver_ID & "-" & j & "\emfw.cfg", vbNormal)
                        If k <> "" Then Add_Q(j, "SetDeviceFileData", RemotePath & "\Firmware\" & Driver_ID & "-" & j & "\emfw.cfg")
                    Case "300" ' lock door
                        ' The controller index is sent both as the target and as the second field
                        ' of the output command.
                        Add_Q(j, "Output", "0|" & j & "|0|0")
                    Case "301"
                        vResult = InStr(dbCMD, " ")
                        If vResult <> 0 Then
                            j = Val("0" & a(1))
                            ' With the middleware flag set, the controller is pointed at this
                            ' host's address on port 8089 before the reboot is queued.
                            If Middleware_Flag = 1 Then
                                Add_Q(j, "Set_Param", "WebServerURL=http://" & R_Driver("IP_Address") & ":8089")
                                Add_Q(j, "Set_Param", "CheckServerInterval=3")
                                Add_Q(j, "Set_Param", "HttpTimeOut=5")
                            End If
                            Add_Q(j, "Set_Param", "Reboot=1")
                            ' Buffered files carry the controller index padded to three digits as
                            ' their extension. For example, controller 7 clears CBuffer\*.007.
                            k = Dir(LocalPath & "\CBuffer\*." & Right("000" & j, 3), vbNormal)
                            If k <> "" Then
                                Kill(LocalPath & "\CBuffer\*." & Right("000" & j, 3))
                            End If
                        End If
                    Case "1116"
                        GoTo exec_DBQC_next
                    Case "302"
                        ' modify the system time on the controller
                        j = Val("0" & a(1))
                        ' The two tokens are forwarded unchanged after "DateTime=1" and separated
                        ' by pipes, so their format must already match what the controller
                        ' expects.
                        Add_Q(j, "Set_Param", "DateTime=1|" & a(2) & "|" & a(3))
                    Case "307" 'new command 4/27/2009 added for override
                        vResult = InStr(dbCMD, " ")
                        If vResult > 0 Then
                            j = Val("0" & a(1))
                            ' Four tokens repeat a(3) in the last field, which is the cancel form.
                            ' Five to eight tokens send a(4) there. Any other count queues
                            ' nothing.
                            Select Case UBound(a)
                                Case 3 'Cancel
                                    Add_Q(j, "Output", "2|" & a(2) & "|" & a(3) & "|" & a(3))
                                Case 4 To 7 'Other options
                                    Add_Q(j, "Output", "2|" & a(2) & "|" & a(3) & "|" & a(4))
                                Case Else
                                    'nothing to do
                            End Select
                        End If
                    Case "308" 'RD_Open_4 <Serial number> <Door Number> <Status> - Changed status to Weekday 2/16/2009
                        j = Val("0" & a(1))
                        ' The output command is queued first. The schedule update follows only
                        ' when "ntc" has not set NoTimeScheduleCMD to a non-zero value.
                        Add_Q(j, "Output", "1|" & a(2) & "|" & a(3) & "|0")
                        If NoTimeScheduleCMD = 0 Then
                            ' Status 2 sets keep-open time zone 1 and status 5 sets 0. Both then
                            ' resume the door schedule, and any other status only sends the output
                            ' command.
                            Select Case Val(a(3)) 'Lock Status Datum
                                Case 2 'Scheduled Unlock
                                    uCMD = "Door" & Val("0" & a(2)) & "KeepOpenTimeZone=1"
                                    Add_Q(j, "Set_Param", uCMD)
                                    Add_Q(j, "Resume_DoorSchedule", a(2))
                                Case 5 'Daily Unlock
                                    ''should be a value from the table
                                    uCMD = "Door" & Val("0" & a(2)) & "KeepOpenTimeZone=0"
                                    Add_Q(j, "Set_Param", uCMD)
                                    Add_Q(j, "Resume_DoorSchedule", a(2))
                            End Select
                        End If
                    Case "311"
                        ' Pulse HOld open Door 
                        j = Val("0" & a(1))
                        Add_Q(j, "Output", "1|" & a(2) & "|3|" & a(3))
                    Case "314" ''From scheduler, must load time schedule from database
                        j = Val("0" & a(1))
                        ' The schedule is read from the device keyed
                        ' "<driver>.<controller>.1.D<door>". A missing or non-positive value skips
                        ' the parameter, but the door schedule is still resumed.
                        j1 = Val("0" & r_device("devices", Driver_ID & "." & j & ".1.D" & a(2), "Time_Schedule"))
                        If j1 > 0 Then
                            uCMD = "Door" & Val("0" & a(2)) & "KeepOpenTimeZone=" & j1
                            Add_Q(j, "Set_Param", uCMD)
                        End If
                        Add_Q(j, "Resume_DoorSchedule", a(2))
                    Case "315" ' Change Reader LED Color - New rule (300-22) 2010.07.20
                        j = Val("0" & a(1))
                        ' chg_readerled Ctrl Scode code REDStatus YELStatus GRNStatus(default From RIM) - 300-22 rule doesn't have grnStatus
                        Dim red As ZKInterface.ZKLedMode
                        Dim ylw As ZKInterface.ZKLedMode
                        ' Red accepts codes 0-5, 8 and 9, and yellow accepts 1, 3 and 4. Any other
                        ' code assigns nothing to that variable in these Select blocks.
                        Select Case Val("0" & a(4))
                            Case 0
                                red = ZKInterface.ZKLedMode.Off
                            Case 1
                                red = ZKInterface.ZKLedMode.Solid
                            Case 2
                                red = ZKInterface.ZKLedMode.Fast1HzFlash
                            Case 3
                                red = ZKInterface.ZKLedMode.Slow1Third
                            Case 4
                                red = ZKInterface.ZKLedMode.Slow1HzFlash
                            Case 5
                                red = ZKInterface.ZKLedMode.Slow2HzFlash
                            Case 8
                                red = ZKInterface.ZKLedMode.SolidSwitched
                            Case 9
                                red = ZKInterface.ZKLedMode.FeedBack
                        End Select
                        Select Case Val("0" & a(5))
                            Case 1
                                ylw = ZKInterface.ZKLedMode.Solid
                            Case 3
                                ylw = ZKInterface.ZKLedMode.Slow1Third
                            Case 4
                                ylw = ZKInterface.ZKLedMode.Slow1HzFlash
                        End Select
                        ' Unlike most cases, this calls the controller manager immediately instead
                        ' of going through Add_Q, with a(3) as the second argument.
                        Call ZKInterface.ZKManager.Instance.ChangeLedColor(j, Val("0" & a(3)), red, ylw)
                        Exit Select
                    Case "321" 'add_verifytype <sno> <door no> <verify type> <time zone>
                        Dim sEvent As String = ""
                        vResult = InStr(dbCMD, " ")
                        ' Only five tokens are handled. j comes from a(2) through the general
                        ' parse, a(3) chooses the verification mode and a(4) is the door number.
                        ' Mode 2 sends an output command, and modes 4-8 each map to one VerifyType
                        ' value.
                        If UBound(a) = 4 Then
                            Select Case Val("0" & a(3))
                                Case 2
                                    Add_Q(j, "Output", "2|" & a(4) & "|2|255")
                                Case 4
                                    Add_Q(j, "Set_Param", "Door" & Val("0" & a(4)) & "VerifyType=11")
                                    sEvent = "RI007"
                                Case 5
                                    Add_Q(j, "Set_Param", "Door" & Val("0" & a(4)) & "VerifyType=4")
                                    sEvent = "RI005"
                                Case 6
                                    Add_Q(j, "Set_Param", "Door" & Val("0" & a(4)) & "VerifyType=1")
                                    sEvent = "RI013"
                                Case 7
                                    Add_Q(j, "Set_Param", "Door" & Val("0" & a(4)) & "VerifyType=10")
                                    sEvent = "RI014"
                                Case 8
                                    Add_Q(j, "Set_Param", "Door" & Val("0" & a(4)) & "VerifyType=6")
                                    sEvent = "RI015"
                            End Select
                        End If
                    Case "404" ' read users
                        j = Val("0" & a(1))
                        ' Each read command reassigns j from a(1) and queues a table read whose
                        ' first field is that same index.
                        Add_Q(j, "Read_Table", j & "|user|")
                    Case "408" ' read ACP
                        j = Val("0" & a(1))
                        ' The parameter read is split into four Get_Param batches that cover door
                        ' timing, door inputs and passwords, Wiegand formats, and the remaining
                        ' options.
                        uCMD = "DateTime,Door1Drivertime,Door2Drivertime,Door3Drivertime,Door4Drivertime"
                        uCMD = uCMD & ",Door1Detectortime,Door2Detectortime,Door3Detectortime,Door4Detectortime"
                        uCMD = uCMD & ",Door1REXTimeout,Door2REXTimeout,Door3REXTimeout,Door4REXTimeout"
                        uCMD = uCMD & ",Door1SensorType,Door2SensorType,Door3SensorType,Door4SensorType"
                        Add_Q(j, "Get_Param", uCMD)

                        uCMD = "Door1Intertime,Door2Intertime,Door3Intertime,Door4Intertime"
                        uCMD = uCMD & ",Door1REXInput,Door2REXInput,Door3REXInput,Door4REXInput"
                        uCMD = uCMD & ",Door1SupperPassWord,Door2SupperPassWord,Door3SupperPassWord,Door4SupperPassWord"
                        uCMD = uCMD & ",Door1ForcePassWord,Door2ForcePassWord,Door3ForcePassWord,Door4ForcePassWord"
                        Add_Q(j, "Get_Param", uCMD)

                        uCMD = "DefWGFmt_26,DefWGFmt_30,DefWGFmt_32,DefWGFmt_34"
                        uCMD = uCMD & ",DefWGFmt_35,DefWGFmt_36,DefWGFmt_37,DefWgFmt_48,DefWGFmt_50,DefWGFmt_66"
                        Add_Q(j, "Get_Param", uCMD)

                        uCMD = "AntiPassback,Door1InTimeAPB,Door2InTimeAPB,Door3InTimeAPB,Door4InTimeAPB,Door1KeepOpenTimeZone,Door2KeepOpenTimeZone,Door3KeepOpenTimeZone,Door4KeepOpenTimeZone"
                        uCMD = uCMD & ",TripodTurnstileFunOn,Door4ToDoor2,InterLock,WatchDog,OutTimeUnit,FixAlarmState"
                        uCMD = uCMD & ",Door1CloseAndLock,Door2CloseAndLock,Door3CloseAndLock,Door4CloseAndLock,Door1FirstCardOpenDoor,Door2FirstCardOpenDoor,Door3FirstCardOpenDoor,Door4FirstCardOpenDoor"
                        Add_Q(j, "Get_Param", uCMD)

                    Case "409" ' read auth
                        j = Val("0" & a(1))
                        Add_Q(j, "Read_Table", j & "|userauthorize|")
                    Case "407" ' read timezones
                        j = Val("0" & a(1))
                        Add_Q(j, "Read_Table", j & "|timezone|")
                    Case "406" ' read holidays
                        j = Val("0" & a(1))
                        Add_Q(j, "Read_Table", j & "|holiday|")
                    Case "410" ' read inout function
                        j = Val("0" & a(1))
                        Add_Q(j, "Read_Table", j & "|inoutfun|")
                    Case Else
                        'not a strong command format. 
                        GoTo exec_DBQC_next
                End Select

exec_DBQC_next:
                ' Every command that does not exit early reaches this point and is logged a second
                ' time, after its action has been queued.
                Add_List(dbCMD)
            End If

exec_DBQC_NC:
            gbl_errnum = 0
            rst.MoveNext()
        Loop
        ' This point is reached only when every row has been read. No command along the way
        ' returned early.
        rst.Close()

        ' This deletes every row handled in this pass, including unrecognised ones, up to the
        ' highest id read.
        If b > 0 Then
            DB_Hardware.Execute(IS2_Lib.TSQL("Delete from controller_commands where id < " & b + 1 & " and address like '" & Driver_ID & ".%'"))
        End If
        Exit Sub
err_exec_DBcmds:
        errName = "err_exec_DBcmds"
        ' Resume Next continues after the failing statement, so a bad row does not stop the rows
        ' that follow it.
        Call show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub

End Module
