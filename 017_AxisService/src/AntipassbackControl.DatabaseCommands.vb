' Exec_dbCMDs drains the pending rows in controller_commands whose address starts with Driver_ID
' and a dot. It reads them in id order and dispatches each one on its first space-separated token
' to AxisManager.Instance calls, the Controller array or helper routines in the module. Argument
' tokens are mostly read as Val("0" & token), so an empty or non-numeric token becomes 0. DelTo
' holds the id of the row being handled, and handled rows up to and including it are deleted at
' the end or by the commands that stop early. Any runtime error goes to a handler that reports it
' and resumes at the following statement, so one bad command does not abort the pass.
Option Strict Off
Option Explicit On

Imports AxisInterface

Partial Module AntipassbackControl
    ''' <summary>
    ''' Depends on module-level state: Driver_ID, DB_Hardware/db_hardware, the Controller array,
    ''' RemotePath, LocalPath and the m_data readers. It must be called again to pick up rows left
    ''' behind by the commands that exit early.
    ''' </summary>
    Public Sub Exec_dbCMDs()

        ' The handler at err_exec_DBcmds ends with Resume Next, so a failing statement is skipped
        ' and the pass goes on. One example is reading a data(n) index past the end of a short
        ' command.
        On Error GoTo err_exec_DBcmds

        Dim sf As String
        Dim rst As ADODB.Recordset
        Dim cmd As String, ncmds As String
        Dim data() As String
        Dim ctrl_num As UInteger = 0
        Dim door_num As UShort
        Dim args As UInteger
        ' Holds the id of the current row. Because it is set before dispatch, the early-exit
        ' deletes also remove the row that caused the exit.
        Dim DelTo As Double = 0
        ' Flags whether any trigger was added to triggersandmacros; the 119 branch sends its list
        ' only when this is True.
        Dim v_stuff As Boolean
        Dim panelsettings As New AxisPanelSettings
        Dim triggerlist As AxisTriggerAndMacro
        Dim triggersandmacros As List(Of AxisTriggerAndMacro)
        ' relaylist and relaystruct are created once per call, before the loop, so they persist
        ' across every 307 command handled in the same pass.
        Dim relaylist As New List(Of AxisIoDefinition)
        Dim relaystruct As New AxisIoDefinition

        cmd = ""
        ' Reset here so that the check at the top of each loop pass only sees errors raised during
        ' this call.
        gbl_errnum = 0
        Dim db_readers As Short

        ' A forward-only, client-side recordset is enough because rows are only read once, front
        ' to back.
        rst = New ADODB.Recordset
        With rst
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The -1 arguments are ADO's unspecified cursor and lock types, so the properties set
            ' just above stay in effect. Ordering by id runs commands in the order they were
            ' inserted and leaves DelTo at the largest id handled.
            .Open(SystemUtilities.IS2_Lib.TSQL("select * from controller_commands where address like '" & Driver_ID & ".%' order by id"),, -1, -1)
        End With
        Do Until rst.EOF
            ' A positive gbl_errnum ends the pass. Rows after the current one are then not deleted
            ' by the final cleanup, because DelTo only reaches the rows already visited.
            If gbl_errnum > 0 Then Exit Do
            ' Concatenating with "" turns a Null field into an empty string before Trim.
            cmd = Trim("" & rst.Fields("cmd").Value)
            ' An empty command skips the space padding, so it fails the InStr test below. It is
            ' logged and its id is still counted for deletion.
            If cmd = "" Then GoTo LaDee
            ' Padding keeps argument-less commands dispatchable. "fin" becomes "fin ", which
            ' splits into {"fin", ""}, so data(1) exists and Val("0" & "") gives 0.
            If InStr(cmd, " ") = 0 Then cmd = cmd & " "
LaDee:
            Add_List("Received Command " & cmd)
            DelTo = rst.Fields("id").Value
            If InStr(cmd, " ") Then
                data = Split(cmd, " ")
                ' This is the default controller number. Many numeric commands reassign it from
                ' data(2) instead, because their field layout puts the controller there.
                ctrl_num = Val("0" & data(1))
                ' LCase only matters for the three-letter text codes; numeric codes compare
                ' unchanged.
                Select Case LCase(data(0))
                    Case "dnl" '' FILE DOWNLOAD TO HARDWARE
                        ' Shell starts the program hidden and does not wait for it to finish.
                        Shell(RemotePath & "\download.exe", AppWinStyle.Hide)
                    Case "fin" '' STOP driver ##
                        ' "id < DelTo + 1" deletes every id up to and including the current one.
                        ' For example, DelTo = 42 gives "id < 43". Rows after it stay in the table
                        ' for the next call.
                        db_hardware.Execute(SystemUtilities.IS2_Lib.TSQL("Delete from controller_commands where id < " & DelTo + 1 & " and address like '" & Driver_ID & ".%'"))
                        rst.Close()
                        Add_List("Driver has received a command to shutdown from the remote host.")
                        ' Control returns here only if Shutdown returns. The Exit Sub after it
                        ' then skips the rest of the rows.
                        Call Shutdown()
                        Exit Sub
                    Case "cnr" '' REFRESH CONTROLLER NAME ##
                        Refresh_Controller_Name(Val("0" & data(1)))
                    Case "cnd" '' Set Controller Description ##
                        Controller_Description = Val("0" & data(1))
                    Case "pol" '' CONTROLLER POLL (TOGGLE) ##
                        ' Takes up to ten characters starting five past "POLL". For "pol 3 POLL
                        ' 1", InStr finds 7, Mid starts at 12 and cmd becomes "1". InStr is
                        ' case-sensitive here, so a lowercase "poll" is not found.
                        cmd = Trim(Mid(cmd, InStr(cmd, "POLL") + 5, 10))
                        If cmd <> "" Then ctrl_num = Val("0" & data(1))
                        If cmd <> "" Then
                            ' A trailing "1" re-initialises the controller. Any other value takes
                            ' it out of polling and records status 0.
                            Select Case Right(cmd, 1)
                                Case "1"
                                    Controller(ctrl_num).Info = ""
                                    i_Init(Driver_ID & "." & ctrl_num)
                                Case Else
                                    AxisManager.Instance.RemoveController(ctrl_num)
                                    Controller(ctrl_num).Status = 0
                                    ' Update_State receives "status|DateTime" and the full
                                    ' controller address Driver_ID.ctrl_num.
                                    SystemUtilities.IS2_Lib.Update_State(Controller(ctrl_num).Status & "|" & Controller(ctrl_num).DateTime, Driver_ID & "." & ctrl_num)
                            End Select
                        End If
                        ' A poll toggle ends the pass after deleting the rows handled so far.
                        ' Later rows wait for the next call.
                        db_hardware.Execute(SystemUtilities.IS2_Lib.TSQL("Delete from controller_commands where id < " & DelTo + 1 & " and address like '" & Driver_ID & ".%'"))
                        rst.Close()
                        Exit Sub
                    Case "ini" '' INITIALIZE CONTROLLER ##
                        ' ini does nothing except delete the handled rows and end the pass.
                        db_hardware.Execute(SystemUtilities.IS2_Lib.TSQL("Delete from controller_commands where id < " & DelTo + 1 & " and address like '" & Driver_ID & ".%'"))
                        rst.Close()
                        Exit Sub
                    Case "rgn" '' REFRESH CONTROLLER DESCRIPTION ##
                        db_hardware.Execute(SystemUtilities.IS2_Lib.TSQL("Delete from controller_commands where id < " & DelTo + 1 & " and address like '" & Driver_ID & ".%'"))
                        rst.Close()
                        ' The recordset is closed and the rows deleted before Refresh_RegDesc
                        ' runs, so nothing is left open if that call fails.
                        Refresh_RegDesc()
                        Exit Sub
                    Case "ram" '' RE_ADD CONTROLLER ##
                    Case "sa_" '' Set All Controller Values ##
                    Case "dbg" '' SET DEBUG MODE ##
                        ' Reads the last character of the command. "dbg 1" gives 1, and a bare
                        ' "dbg" (padded to "dbg ") gives Val("0 ") = 0.
                        Debug_Mode = Val("0" & Right(cmd, 1))
                    Case "clr" '' CLEAR ALL PENDING COMMANDS ##
                        ' Kill raises an error when no file matches. The handler then skips it and
                        ' the event log and delete still run.
                        Kill(LocalPath & "\Commands\*.*")
                        Call I_logevent("0", "" & driver_id, "SE041", "", 0, "")
                        db_hardware.Execute(SystemUtilities.IS2_Lib.TSQL("Delete from controller_commands where id < " & DelTo + 1 & " and address like '" & Driver_ID & ".%'"))
                        rst.Close()
                        Exit Sub
                    Case "999" '' RESET DIALECT ## do nothing
                    Case "9103" ''Equivalent to clicking the reset button for the selected controller(s)
                        ' Val("") returns 0, so this matches the "0" & form used elsewhere.
                        ctrl_num = Val(data(1))
                        AxisManager.Instance.ResetController(ctrl_num)
                    Case "15" '' STOP controller  '' FORCED TO HALT STOP IDENTIFICATION
                        ctrl_num = Val("0" & data(1))
                        ' Clears the identity and polling fields before the state is written, so
                        ' the stored state and the database both show the controller as stopped.
                        Controller(ctrl_num).Serial_Num = ""
                        Controller(ctrl_num).Status = 0
                        Controller(ctrl_num).Polly = 0
                        ncmds = 0 & ";" & ctrl_num & ";Loaded " & Controller(ctrl_num).Num_Users & " Cards;" & Controller(ctrl_num).IpAddress & ";" & Controller(ctrl_num).Model & ";" & Controller(ctrl_num).Serial_Num
                        ' cstatus in the controllers table and the Update_State string are both
                        ' set to 0, to keep the two records of status in step.
                        db_hardware.Execute(SystemUtilities.IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & ctrl_num & "'"))
                        SystemUtilities.IS2_Lib.Update_State("0|" & Controller(ctrl_num).DateTime, Driver_ID & "." & ctrl_num)
                        AxisManager.Instance.RemoveController(ctrl_num)
                    Case "206" '' REFRESH FIRMWARE
                        sf = "axis.bin"
                        ' Dir returns an empty string when the file is missing, and in that case
                        ' no upgrade is attempted.
                        If Dir(RemotePath & "\" & sf) <> "" Then
                            ctrl_num = Val("0" & data(2))
                            AxisManager.Instance.UpgradeFirmware(ctrl_num, RemotePath & "\" & sf)
                        End If
                    ' 115 and 9115 carry the same field layout. data(0) decides at the end whether
                    ' the settings are updated or used to initialise the panel.
                    Case "115", "9115" '' Global Control Units 
                        ctrl_num = Val("0" & data(2))
                        ' Defaults are applied in order because later ones depend on earlier
                        ' results. With data(4)="0", data(5)="", data(6)="" and data(7)="9", the
                        ' values become 1, 2, 2 and then 0, since 9 is greater than the held-open
                        ' time of 2.
                        If Val("0" & data(4)) <= 0 Then data(4) = 1
                        If Val("0" & data(5)) <= 0 Then data(5) = Val("0" & data(4)) + 1
                        If Val("0" & data(6)) <= 0 Then data(6) = Val("0" & data(4)) + 1
                        If Val("0" & data(7)) > Val("0" & data(5)) Then data(7) = 0
                        panelsettings = New AxisPanelSettings
                        panelsettings.ControllerName = driver_id & "." & ctrl_num
                        panelsettings.ControllerDescription = driver_id & "." & ctrl_num
                        panelsettings.Door1.AccessGrantedTime = Val("0" & data(4))
                        panelsettings.Door1.DoorHeldOpenTime = Val("0" & data(5))
                        panelsettings.Door1.ExtendedAccessGrantedTime = Val("0" & data(6))
                        panelsettings.Door1.PreAlarmTime = Val("0" & data(7))
                        ' data(30) is read as two flags: the first character is door 1 and the
                        ' last is door 2. "10" sets only door 1. A flag that is not 1 leaves the
                        ' property as the new settings object has it.
                        If Val("0" & Left(data(30), 1)) = 1 Then
                            panelsettings.Door1.LockWhenDoorOpens = True
                        End If
                        If Val("0" & Right(data(30), 1)) = 1 Then
                            panelsettings.Door2.LockWhenDoorOpens = True
                        End If
                        ' The sense is inverted: 0 means grounded when closed, and any other value
                        ' means not grounded.
                        If Val("0" & data(8)) = 0 Then
                            panelsettings.Door1.GroundWhenDoorIsClosed = True
                        Else
                            panelsettings.Door1.GroundWhenDoorIsClosed = False
                        End If
                        ' Only an exact 1 clears GroundWhenLocked. Every other value, 0 included,
                        ' sets it.
                        If Val("0" & data(9)) = 1 Then
                            panelsettings.Door1.GroundWhenLocked = False
                        Else
                            panelsettings.Door1.GroundWhenLocked = True
                        End If
                        If Val("0" & data(10)) = 0 Then
                            panelsettings.Door1.REXActiveLevel = ActiveLevel.Open
                        Else
                            panelsettings.Door1.REXActiveLevel = ActiveLevel.Closed
                        End If
                        If Val("0" & data(11)) = 0 Then
                            panelsettings.Door1.SilentREX = False
                        Else
                            panelsettings.Door1.SilentREX = True
                        End If
                        ' Codes 1 to 4 choose a specific reader type. Any other value, including a
                        ' missing or 0 field, falls back to Keypad.
                        Select Case Val("0" & data(12))
                            Case 1
                                panelsettings.Door1.Reader1 = ReaderType.Wiegand
                            Case 2
                                panelsettings.Door1.Reader1 = ReaderType.InternalHID
                            Case 3
                                panelsettings.Door1.Reader1 = ReaderType.InternalAba
                            Case 4
                                panelsettings.Door1.Reader1 = ReaderType.InternalOptitouch
                            Case Else
                                panelsettings.Door1.Reader1 = ReaderType.Keypad
                        End Select
                        ' Door 2 timings get the same ordered defaults as door 1, using fields 13
                        ' to 16.
                        If Val("0" & data(13)) <= 0 Then data(13) = 1
                        If Val("0" & data(14)) <= 0 Then data(14) = Val("0" & data(13)) + 1
                        If Val("0" & data(15)) <= 0 Then data(15) = Val("0" & data(13)) + 1
                        If Val("0" & data(16)) > Val("0" & data(14)) Then data(16) = 0
                        ''door 2
                        panelsettings.Door2.AccessGrantedTime = Val("0" & data(13))
                        panelsettings.Door2.DoorHeldOpenTime = Val("0" & data(14))
                        panelsettings.Door2.ExtendedAccessGrantedTime = Val("0" & data(15))
                        panelsettings.Door2.PreAlarmTime = Val("0" & data(16))
                        If Val("0" & data(17)) = 0 Then
                            panelsettings.Door2.GroundWhenDoorIsClosed = True
                        Else
                            panelsettings.Door2.GroundWhenDoorIsClosed = False
                        End If
                        If Val("0" & data(18)) = 1 Then
                            panelsettings.Door2.GroundWhenLocked = False
                        Else
                            panelsettings.Door2.GroundWhenLocked = True
                        End If
                        If Val("0" & data(19)) = 0 Then
                            panelsettings.Door2.REXActiveLevel = ActiveLevel.Open
                        Else
                            panelsettings.Door2.REXActiveLevel = ActiveLevel.Closed
                        End If
                        If Val("0" & data(20)) = 0 Then
                            panelsettings.Door2.SilentREX = False
                        Else
                            panelsettings.Door2.SilentREX = True
                        End If
                        Select Case Val("0" & data(21))
                            Case 1
                                panelsettings.Door2.Reader1 = ReaderType.Wiegand
                            Case 2
                                panelsettings.Door2.Reader1 = ReaderType.InternalHID
                            Case 3
                                panelsettings.Door2.Reader1 = ReaderType.InternalAba
                            Case 4
                                panelsettings.Door2.Reader1 = ReaderType.InternalOptitouch
                            Case Else
                                panelsettings.Door2.Reader1 = ReaderType.Keypad
                        End Select
                        ' Read from stored configuration rather than the command. 1 and 3 both map
                        ' to OneDoorOneReaderIn, and values outside 0 to 3 leave DoorSetupType
                        ' unchanged.
                        Controller(ctrl_num).DoorSetup = Val("0" & m_data.r_CNR("Dialect", Driver_ID & "." & ctrl_num))
                        Select Case Controller(ctrl_num).DoorSetup
                            Case 0
                                panelsettings.DoorSetupType = AxisInterface.DoorSetup.TwoDoorTwoReaders
                            Case 1
                                panelsettings.DoorSetupType = AxisInterface.DoorSetup.OneDoorOneReaderIn
                            Case 2
                                panelsettings.DoorSetupType = AxisInterface.DoorSetup.OneDoorOneReaderOut
                            Case 3
                                panelsettings.DoorSetupType = AxisInterface.DoorSetup.OneDoorOneReaderIn
                        End Select
                        ' Area5 chooses which door, if any, uses the relay. Area6 then sets
                        ' RelayOpenWhenLocked for that door only. Values other than 0, 1 and 2
                        ' leave both doors as they were.
                        Select Case Val("0" & m_data.r_CNR("Area5", Driver_ID & "." & ctrl_num))
                            Case 0
                                panelsettings.Door1.UseRelay = False
                                panelsettings.Door2.UseRelay = False
                            Case 1
                                panelsettings.Door1.UseRelay = True
                                panelsettings.Door2.UseRelay = False
                                If Val("0" & m_data.r_CNR("Area6", Driver_ID & "." & ctrl_num)) = 1 Then
                                    panelsettings.Door1.RelayOpenWhenLocked = True
                                Else
                                    panelsettings.Door1.RelayOpenWhenLocked = False
                                End If
                            Case 2
                                panelsettings.Door1.UseRelay = False
                                panelsettings.Door2.UseRelay = True
                                If Val("0" & m_data.r_CNR("Area6", Driver_ID & "." & ctrl_num)) = 1 Then
                                    panelsettings.Door2.RelayOpenWhenLocked = True
                                Else
                                    panelsettings.Door2.RelayOpenWhenLocked = False
                                End If
                        End Select
                        ' A missing max_pin_digits setting yields 0 here. Both doors share the
                        ' same limits, with a fixed minimum of 2.
                        args = Val("0" & m_data.r_CNR("max_pin_digits", Driver_ID & "." & ctrl_num))
                        panelsettings.Door1.MinPINSize = 2
                        panelsettings.Door1.MaxPINSize = args

                        panelsettings.Door2.MinPINSize = 2
                        panelsettings.Door2.MaxPINSize = args
                        ' Only modes 0, 1 and 2 are mapped. Any other value leaves the door's
                        ' anti-passback mode untouched.
                        Select Case Val("0" & data(22))
                            Case 0 : panelsettings.Door1.AntiPassbackMode = IS2000Common.Enums.AntiPassbackType.Off
                            Case 1 : panelsettings.Door1.AntiPassbackMode = IS2000Common.Enums.AntiPassbackType.Timed
                            Case 2 : panelsettings.Door1.AntiPassbackMode = IS2000Common.Enums.AntiPassbackType.Strict
                        End Select
                        Select Case Val("0" & data(26))
                            Case 0 : panelsettings.Door2.AntiPassbackMode = IS2000Common.Enums.AntiPassbackType.Off
                            Case 1 : panelsettings.Door2.AntiPassbackMode = IS2000Common.Enums.AntiPassbackType.Timed
                            Case 2 : panelsettings.Door2.AntiPassbackMode = IS2000Common.Enums.AntiPassbackType.Strict
                        End Select
                        ' Times and areas are set only when positive, so 0 or an empty field keeps
                        ' the settings object's own value.
                        If Val("0" & data(25)) > 0 Then panelsettings.Door1.AntiPassbackTime = Val("0" & data(25))
                        If Val("0" & data(29)) > 0 Then panelsettings.Door2.AntiPassbackTime = Val("0" & data(29))
                        If Val("0" & data(23)) > 0 Then panelsettings.Door1.AreaFrom = Val("0" & data(23))
                        If Val("0" & data(24)) > 0 Then panelsettings.Door1.AreaTo = Val("0" & data(24))
                        If Val("0" & data(27)) > 0 Then panelsettings.Door2.AreaFrom = Val("0" & data(27))
                        If Val("0" & data(28)) > 0 Then panelsettings.Door2.AreaTo = Val("0" & data(28))
                        ' Val("0" & "9115") is 9115, so the original command code selects the
                        ' call. For 115 the panel is updated, and for 9115 it is initialised.
                        Select Case Val("0" & data(0))
                            Case 115
                                AxisManager.Instance.UpdatePanelSettings(ctrl_num, panelsettings)
                            Case 9115
                                AxisManager.Instance.InitializePanel(ctrl_num, panelsettings)
                        End Select
                        panelsettings = Nothing
                    Case "117" 'global control Units Input Macros
                        ctrl_num = Val("0" & data(2))
                        triggersandmacros = New List(Of AxisTriggerAndMacro)
                        ' Only IO001 and IO002 build an entry. IO001 triggers on a low input and
                        ' IO002 on a high one.
                        Select Case data(4)
                            Case "IO001", "IO002"
                                triggerlist = New AxisTriggerAndMacro
                                triggerlist.Macro = MacroType.NotifyAction_KeypadEventTrigger
                                triggerlist.IsInputTrigger = True
                                If data(4) = "IO001" Then
                                    triggerlist.InputStateHigh = False
                                Else
                                    triggerlist.InputStateHigh = True
                                End If
                                triggerlist.EventCodeTrigger = data(4)
                                ' The command gives a 1-based port, which is stored 0-based. A
                                ' non-numeric field makes Parse throw, and the handler then skips
                                ' this statement.
                                triggerlist.IOPort = UInteger.Parse(data(5)) - 1
                                triggerlist.Door = UShort.Parse(data(6))
                                ' With Option Strict Off the string field is compared numerically,
                                ' so "2" selects PIN-only and anything else selects card and PIN.
                                triggerlist.ReaderMode = If(data(7) = 2, IS2000Common.Enums.ISReaderMode.SimplyPIN_PINOnly_NP, IS2000Common.Enums.ISReaderMode.CardAndPIN_NP)
                                triggersandmacros.Add(triggerlist)
                                v_stuff = True
                            Case Else
                        End Select
                    Case "118"
                        'empty case statement ##
                        'Event codes not allowed for Global Input Macro Setting, they ae NA_Coded
                    Case "119"
                        'Reset and set reader 1&2 LED 
                        ctrl_num = Val("0" & data(2))
                        triggersandmacros = New List(Of AxisTriggerAndMacro)
                        triggerlist = New AxisTriggerAndMacro
                        ' v_stuff decides whether the list is sent at the end. Each block that
                        ' adds triggers sets it.
                        v_stuff = False
                        ' Existing triggers are cleared first, so the controller ends up with only
                        ' what this command rebuilds.
                        AxisManager.Instance.ClearTriggersAndMacros(ctrl_num)
                        db_readers = Val("0" & m_data.r_CNR("Area3", Driver_ID & "." & ctrl_num))
                        ' Area3 gives the I/O port for door 0's reader LED/beeper. A 0 or missing
                        ' value adds nothing for that door. Each door gets two entries: IO009 with
                        ' IO011 as its restore code, and IO008 alone.
                        If db_readers > 0 Then
                            triggerlist.IOPort = db_readers
                            triggerlist.Macro = MacroType.KeypadBeepandLED
                            triggerlist.OutputStateHigh = True
                            triggerlist.Door = 0
                            triggerlist.EventCodeTrigger = "IO009"
                            triggerlist.EventCodeRestore = "IO011"
                            triggersandmacros.Add(triggerlist)
                            ' A new object is made before each entry is filled in.
                            triggerlist = New AxisTriggerAndMacro
                            triggerlist.IOPort = db_readers
                            triggerlist.Macro = MacroType.KeypadBeepandLED
                            triggerlist.OutputStateHigh = True
                            triggerlist.Door = 0
                            triggerlist.EventCodeTrigger = "IO008"
                            triggersandmacros.Add(triggerlist)
                            v_stuff = True
                            ' Reader 1's entries come with I/O 1 switched to InputAlwaysActive.
                            ' The Area4 block does the same for door 1 with I/O 2.
                            AxisManager.Instance.ChangeIOMode(ctrl_num, 1, IS2000Common.Enums.IOType.InputAlwaysActive, True)
                        End If
                        db_readers = Val("0" & m_data.r_CNR("Area4", Driver_ID & "." & ctrl_num))
                        If db_readers > 0 Then
                            triggerlist = New AxisTriggerAndMacro
                            triggerlist.IOPort = db_readers
                            triggerlist.Macro = MacroType.KeypadBeepandLED
                            triggerlist.OutputStateHigh = True
                            triggerlist.Door = 1
                            triggerlist.EventCodeTrigger = "IO009"
                            triggerlist.EventCodeRestore = "IO011"
                            triggersandmacros.Add(triggerlist)
                            triggerlist = New AxisTriggerAndMacro
                            triggerlist.IOPort = db_readers
                            triggerlist.Macro = MacroType.KeypadBeepandLED
                            triggerlist.OutputStateHigh = True
                            triggerlist.Door = 1
                            triggerlist.EventCodeTrigger = "IO008"
                            triggersandmacros.Add(triggerlist)
                            v_stuff = True
                            AxisManager.Instance.ChangeIOMode(ctrl_num, 2, IS2000Common.Enums.IOType.InputAlwaysActive, True)
                        End If
                        ' Reader_Functions is read from the device record Driver_ID.ctrl.0.D1. A
                        ' value of 1 locks with reader 0 and 2 locks with reader 1, while both
                        ' unlock with reader 0. Other values add nothing.
                        db_readers = Val("0" & m_data.r_device("Devices", Driver_ID & "." & ctrl_num & ".0.D1", "Reader_Functions"))
                        Select Case db_readers
                            Case 1
                                triggerlist = New AxisTriggerAndMacro
                                triggerlist.Macro = MacroType.MomentaryUnlockDoor
                                triggerlist.Door = 0
                                triggerlist.Parameters.Add("UnlockReader", "0")
                                triggerlist.Parameters.Add("LockReader", "0")
                                triggersandmacros.Add(triggerlist)
                                v_stuff = True
                            Case 2
                                triggerlist = New AxisTriggerAndMacro
                                triggerlist.Macro = MacroType.MomentaryUnlockDoor
                                triggerlist.Door = 0
                                triggerlist.Parameters.Add("UnlockReader", "0")
                                triggerlist.Parameters.Add("LockReader", "1")
                                triggersandmacros.Add(triggerlist)
                                v_stuff = True
                            Case 0
                            Case Else
                        End Select
                        ' For door 2 only value 1 adds an entry, which unlocks and locks with
                        ' reader 1. Value 2 is accepted but adds nothing.
                        db_readers = Val("0" & m_data.r_device("Devices", Driver_ID & "." & ctrl_num & ".0.D2", "Reader_Functions"))
                        Select Case db_readers
                            Case 1
                                triggerlist = New AxisTriggerAndMacro
                                triggerlist.Macro = MacroType.MomentaryUnlockDoor
                                triggerlist.Door = 1
                                triggerlist.Parameters.Add("UnlockReader", "1")
                                triggerlist.Parameters.Add("LockReader", "1")
                                triggersandmacros.Add(triggerlist)
                                v_stuff = True
                            Case 2
                            Case 0
                            Case Else
                        End Select
                        ' The list is sent only if at least one block above added to it. If
                        ' nothing did, the controller is left with its triggers cleared.
                        If v_stuff = True Then
                            AxisManager.Instance.AddTriggerAndMacro(ctrl_num, triggersandmacros)
                        End If
                    Case "120"
                        'read first security in vars
                        ctrl_num = Val("0" & data(2))
                        Read_First_Man_In_VARS(ctrl_num)
                    Case "121"
                        'write first security to vars ##
                        ctrl_num = Val("0" & data(2))
                        ' Slots 1 and 2 of FirstMan belong to doors 0 and 1, as the 124 branch
                        ' reads them with door_num + 1. The cached values are refreshed right
                        ' after the write.
                        Controller(ctrl_num).FirstMan(Val("0" & data(3))) = Val("0" & data(4))
                        Read_First_Man_In_VARS(ctrl_num)
                    Case "123"
                        'set reader mode
                        ctrl_num = Val("0" & data(2))
                        Call Set_Reader_Mode(ctrl_num)
                    Case "124"
                        ' apply security schedules to readers ##
                        ctrl_num = Val("0" & data(2))
                        ' The schedule in data(3) goes only to doors whose FirstMan slot is 0.
                        ' Doors with a first-in rule keep their schedule.
                        For door_num = 0 To 1
                            If Controller(ctrl_num).FirstMan(door_num + 1) = 0 Then 'no first man in sine defined
                                AxisManager.Instance.AddOrModifyDoorSchedule(ctrl_num, door_num, Val("0" & data(3)))
                            End If
                        Next door_num
                    Case "199"
                        'read first security Rule
                        ctrl_num = Val("0" & data(2))
                        ' Only an exact 1 enables Access_Control. Any other value, including a
                        ' missing field, disables it.
                        If Val("0" & data(3)) = 1 Then
                            Controller(ctrl_num).Access_Control = True
                        Else
                            Controller(ctrl_num).Access_Control = False
                        End If
                    Case "404"
                        'download to controller
                        ctrl_num = Val(data(1))
                        ' The file extension is the controller number padded to three digits.
                        ' Controller 7 gives ".007", while Right keeps only three digits, so 1234
                        ' gives ".234".
                        AxisManager.Instance.ExportUserData(ctrl_num, RemotePath & "\a1001_users." & Right("000" & ctrl_num, 3))
                    Case "301"
                        'Panel Reboot
                        ctrl_num = Val("0" & data(1))
                        ' Buffered files for this controller use the same padded-number extension.
                        ' When none exist Kill errors, the error is skipped, and the timer reset
                        ' and reboot still happen.
                        Kill(LocalPath & "\CBuffer\*." & Right("000" & ctrl_num, 3))
                        Controller(ctrl_num).StatusTimer = 0
                        AxisManager.Instance.RebootController(ctrl_num)
                    Case "302"
                        ctrl_num = Val("0" & data(1))
                        Add_List("Set Date Time for Controller " & ctrl_num)
                        ' data(2) is passed through Axis_TZ as an index. data(3) = 0 sends False
                        ' to SetDateTime and any other value sends True.
                        args = Val("0" & data(2))
                        If Val("0" & data(3)) = 0 Then
                            AxisManager.Instance.SetDateTime(ctrl_num, Axis_TZ(args), False)
                        Else
                            AxisManager.Instance.SetDateTime(ctrl_num, Axis_TZ(args), True)
                        End If

                    Case "307"
                        'relay open or closed
                        ctrl_num = Val("0" & data(1))
                        door_num = Val("0" & data(2))
                        ' data(3) chooses the action: 1 and 2 are opposite relay or reader states,
                        ' and 3 is a momentary unlock. What each one does depends on the
                        ' controller model.
                        Select Case Val("0" & data(3))
                            Case 1
                                Select Case Controller(ctrl_num).Model
                                    Case "A9188"
                                        relaystruct.IoNumber = Val("0" & data(2))
                                        relaystruct.Active = False
                                        relaystruct.IoDefinition = IS2000Common.Enums.IOType.InputAlwaysActive
                                        ' The list is appended to rather than rebuilt, so a second
                                        ' 307 command in the same pass sends the earlier entry
                                        ' again as well.
                                        relaylist.Add(relaystruct)
                                        AxisManager.Instance.ChangeRelayState(ctrl_num, relaylist)
                                    Case "A8004"
                                    Case "A1001"
                                        ' On the A1001, door numbers from 100 up select a relay,
                                        ' so 101 means relay 1. Lower numbers restore the door's
                                        ' Default_Reader_Mode from the device record.
                                        If door_num < 100 Then
                                            db_readers = m_data.r_device("devices", Driver_ID & "." & ctrl_num & ".0.D" & door_num, "Default_Reader_Mode")
                                            Reader_Mode(ctrl_num, door_num, db_readers)
                                        Else
                                            AxisManager.Instance.ChangeRelayState(ctrl_num, door_num - 100, False)
                                        End If
                                    Case Else
                                End Select
                            Case 2
                                Select Case Controller(ctrl_num).Model
                                    Case "A9188"
                                        relaystruct.IoNumber = Val("0" & data(2))
                                        relaystruct.Active = True
                                        relaystruct.IoDefinition = IS2000Common.Enums.IOType.InputAlwaysActive
                                        relaylist.Add(relaystruct)
                                        AxisManager.Instance.ChangeRelayState(ctrl_num, relaylist)
                                    Case "A1001"
                                        If door_num < 100 Then
                                            ' Reader mode 2 is forced for the door, while the "1"
                                            ' action restores the stored default mode.
                                            db_readers = 2
                                            Reader_Mode(ctrl_num, door_num, db_readers)
                                        Else
                                            AxisManager.Instance.ChangeRelayState(ctrl_num, door_num - 100, True)
                                        End If
                                    Case Else
                                End Select
                            Case 3
                                Select Case Controller(ctrl_num).Model
                                    Case "A9188"
                                        AxisManager.Instance.MomentaryUnlockDoor(ctrl_num, Val("0" & data(2)))
                                    Case "A8004"
                                        ' A9188 and A8004 take data(2) as given, while other
                                        ' models get door_num - 1. That converts a 1-based door
                                        ' into the 0-based index MomentaryUnlockDoor receives
                                        ' here.
                                        AxisManager.Instance.PulseA8004Relay(ctrl_num, Val("0" & data(2)), 5)
                                    Case Else
                                        AxisManager.Instance.MomentaryUnlockDoor(ctrl_num, door_num - 1)
                                End Select
                            Case Else
                        End Select
                    Case "308"
                        'set reader door mode
                        ctrl_num = Val("0" & data(1))
                        ' The command's door is 0-based and Reader_Mode receives it 1-based. For
                        ' example, data(2) = "0" gives door 1.
                        door_num = Val("0" & data(2)) + 1
                        db_readers = Val("0" & data(3))
                        Call Reader_Mode(ctrl_num, door_num, db_readers)
                    Case "321"
                        'Global Control Units I/O Pins programming ##
                        ctrl_num = Val("0" & data(1))
                        door_num = Val("0" & data(2)) 'PORT
                        db_readers = Val("0" & data(3)) 'State, but for 1001  0 = monitor and more than one is mean controls a relay
                        ' data(4) carries the model as a number, not as the "A"-prefixed string in
                        ' Controller().Model. Models other than 1001 and 9188 are ignored.
                        Select Case Val("0" & data(4)) 'Model
                            Case 1001
                                If db_readers = 0 Then
                                    Call AxisManager.Instance.ChangeIOMode(ctrl_num, door_num, IS2000Common.Enums.IOType.Input, True)
                                Else
                                    Call AxisManager.Instance.ChangeIOMode(ctrl_num, door_num, IS2000Common.Enums.IOType.InputAlwaysActive, True)
                                End If
                            Case 9188
                                ''on board relay with index
                                Dim item As New AxisIoDefinition
                                Dim iolist As New List(Of AxisIoDefinition)
                                ' The 9188 path numbers I/O from 0 and names the pin with the
                                ' command's 1-based port, so port 3 becomes IoNumber 2 named "P3".
                                item.IoNumber = door_num - 1
                                item.Name = "P" & door_num
                                If db_readers = 0 Then
                                    item.IoDefinition = IS2000Common.Enums.IOType.Input
                                Else
                                    item.IoDefinition = IS2000Common.Enums.IOType.InputAlwaysActive
                                End If
                                item.ActiveStateIsGrounded = True
                                iolist.Add(item)
                                Call AxisManager.Instance.ChangeIOType(ctrl_num, iolist)
                        End Select
                    Case "311"
                        'momentary unlock
                        args = InStr(cmd, " ")
                        If args Then
                            ctrl_num = Val("0" & data(1))
                            door_num = Val("0" & data(2)) + 1
                            Add_List("Mom Unlock to " & Driver_ID & "." & ctrl_num & "." & door_num)
                            Select Case Controller(ctrl_num).Model
                                Case "A8004"
                                    ' The A8004 pulse gets the 1-based door and a value of 7.
                                    ' Other models unlock data(2) itself, because door_num - 1
                                    ' undoes the +1 above.
                                    AxisManager.Instance.PulseA8004Relay(ctrl_num, door_num, 7)
                                Case Else
                                    AxisManager.Instance.MomentaryUnlockDoor(ctrl_num, door_num - 1)
                            End Select
                        End If
                End Select
                ' The command is logged once it has been handled. Branches that exit early never
                ' reach this line.
                Add_List(cmd)
            End If
            rst.MoveNext()
        Loop
        rst.Close()
        ' When no rows were read, DelTo stays 0 and nothing is deleted. Otherwise every row up to
        ' the last one visited is removed, including rows whose commands raised errors.
        If DelTo > 0 Then db_hardware.Execute(SystemUtilities.IS2_Lib.TSQL("Delete from controller_commands where id < " & DelTo + 1 & " and address like '" & Driver_ID & ".%'"))
        Exit Sub

err_exec_DBcmds:
        errName = "err_exec_DBcmds"
        ' The error text is prefixed with errName so the log shows which routine raised it.
        show_err(errName & ":  " & Err.Description)
        ' Execution continues with the statement after the one that failed, even inside a Select
        ' Case branch. The rest of that command, and later rows, are still processed.
        Resume Next
    End Sub

End Module
