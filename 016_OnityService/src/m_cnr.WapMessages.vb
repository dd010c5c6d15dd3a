Imports IS2000Common
Imports OnityInterface

Partial Module m_cnr

    ' Lines from the WAPs, queued by the manager's reader threads and handled on the main thread.
    Private WAP_Events As New System.Collections.Concurrent.ConcurrentQueue(Of ISMessage)

    ''' <summary>
    ''' Loops until Shutdown_Flag is set. Each pass drains every queued WAP message, runs Exec_CMDs
    ''' when FileRead is False and the Commands folder holds at least one file, calls Process2, then
    ''' sleeps 2 seconds. A message queued during the sleep can wait about that long.
    ''' </summary>
    Public Sub Main_Process()
        On Error GoTo err_1
        Dim msg As ISMessage = Nothing
        Do While Not Shutdown_Flag
            ' TryDequeue returns False once the queue is empty, so each pass handles every message
            ' present at that moment before going on to commands and Process2.
            Do While WAP_Events.TryDequeue(msg)
                Handle_WAP_Message(msg)
            Loop
            If Not FileRead Then
                If Len(Dir(LocalPath & "\Commands\*.*")) > 0 Then Exec_CMDs()
            End If
            Process2()
            Threading.Thread.Sleep(2000)
        Loop
        Exit Sub
' Resume Next carries on at the statement after the failing one, so an error in one step does not
' end the loop.
err_1:
        errName = "err_Main_Process"
        show_err("Main_Process:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Only enqueues the message on the raising thread. The concurrent queue lets this run
    ''' alongside Main_Process, which does the handling.
    ''' </summary>
    Public Sub WAP_EventAvailable(ByVal sender As Object, ByVal e As ISMessageArgs)
        WAP_Events.Enqueue(e.message)
    End Sub

    ''' <summary>
    ''' Gives an empty string for a missing key, since concatenating with "" turns Nothing into "".
    ''' </summary>
    Private Function WAP_Field(ByVal msg As ISMessage, ByVal k As String) As String
        Dim v As String = ""
        msg.results.TryGetValue(k, v)
        Return "" & v
    End Function

    ''' <summary>
    ''' CONFIG (serial and the locks the WAP serves) brings the WAP online and marks its locks, OFFLINE takes it down,
    ''' LOCK/INFO keep the lock status, AUDIT lines become IS2000 events of the lock's reader.
    ''' </summary>
    Public Sub Handle_WAP_Message(ByVal msg As ISMessage)
        On Error GoTo err_1
        Dim c As Short = msg.ControllerID
        Dim l As Short = 0
        Dim lockID As String = WAP_Field(msg, "lock")
        Dim code As String = ""
        ' l stays 0 when the message has no lock field, and LOCK, INFO and AUDIT messages then
        ' return at once.
        If lockID <> "" Then l = LockAdrN(Val(lockID))
        Log_Error_Events("WAP " & c & ": " & String.Join(" ", msg.results.Select(Function(p) p.Key & "=" & p.Value)))
        Select Case WAP_Field(msg, "type")
            Case "CONFIG"
                ' A non-empty serial means an earlier CONFIG already arrived. OFFLINE clears it,
                ' so Go_Online runs on the first CONFIG after start and after each OFFLINE.
                Dim wasOnline As Boolean = Controller(c).serial_num <> ""
                Controller(c).serial_num = WAP_Field(msg, "serial")
                ' The locks field is a "+"-separated list of lock numbers. For example, "3+7"
                ' marks LockAdrN(3) and LockAdrN(7). Zero or non-numeric parts are skipped.
                For Each s As String In Split(WAP_Field(msg, "locks"), "+")
                    If Val("0" & s) > 0 Then STAT_CNTRL(c, LockAdrN(Val(s)), 2) = 3
                Next
                If Not wasOnline Then Go_Online(c)
            Case "OFFLINE"
                Go_Offline(c)
                Controller(c).serial_num = ""
            Case "LOCK", "INFO"
                If l = 0 Then Exit Sub
                STAT_CNTRL(c, l, 2) = 3
                ' Only fields present in the message overwrite the stored values, so a partial
                ' INFO keeps the earlier readings.
                If WAP_Field(msg, "status") <> "" Then Controller(c).Lock_Status(l) = WAP_Field(msg, "status")
                If WAP_Field(msg, "door") <> "" Then Controller(c).Door_Status(l) = WAP_Field(msg, "door")
                If WAP_Field(msg, "deadbolt") <> "" Then Controller(c).Lock_Deadbolt(l) = WAP_Field(msg, "deadbolt")
                If WAP_Field(msg, "battery") <> "" Then Controller(c).Lock_Battery_Level(l) = WAP_Field(msg, "battery")
                If WAP_Field(msg, "name") <> "" Then Controller(c).Lock_Name(l) = WAP_Field(msg, "name")
                If WAP_Field(msg, "firmware") <> "" Then Controller(c).Lock_Firmware_Version(l) = WAP_Field(msg, "firmware")
                If WAP_Field(msg, "hardware") <> "" Then Controller(c).Lock_Hardware_Version(l) = WAP_Field(msg, "hardware")
                If WAP_Field(msg, "wlm") <> "" Then Controller(c).Lock_WLM_Version(l) = WAP_Field(msg, "wlm")
                ' Both flags are set for every LOCK or INFO message with a lock, even one carrying
                ' no status fields.
                Lock_Info_Flag(c, l) = True
                Write_Status(c) = 3
            Case "AUDIT"
                If l = 0 Then Exit Sub
                Select Case WAP_Field(msg, "event")
                    ' Event names not listed here leave code empty, so no event is logged.
                    Case "ACCESS_GRANTED", "ACCESS_GRANTED_OVERRIDE", "LockOpened"
                        code = "RO001"
                    Case "UnknownCard", "ACCESS_DENIED_INVALID_CRC"
                        code = "RO002"
                    Case "FORCED_ENTRY", "DoorForced"
                        code = "IO008"
                    Case "DoorAjar"
                        ' Door held open: IO011 once the shunt time is over (Process2).
                        Controller(c).DC_Flag(l) = True
                        Controller(c).DC_Time(l) = Now
                    Case "LowBattery"
                        code = "DO499"
                    Case "UNLOCK_CMD"
                        code = "OO006"
                    Case "OFFICE_MODE_BEGIN"
                        code = "RI009"
                    Case "BLOCKED_MODE_BEGIN"
                        code = "RI010"
                    Case "LOCK_LOCKDOWN"
                        code = "RI011"
                    Case "UNLOCK_MODE_BEGIN"
                        code = "RI012"
                End Select
                If code <> "" Then
                    ' The address is Driver_ID, LockAdr of the lock, and a suffix. RO and RI codes
                    ' get .R1, OO006 gets .O1, and others such as IO008 and DO499 get .I1. The
                    ' badge field goes as the last argument.
                    F_logevent("0", Driver_ID & "." & LockAdr(Val(lockID)) & IIf(Left(code, 2) = "RO" Or Left(code, 2) = "RI", ".R1", IIf(code = "OO006", ".O1", ".I1")), code, WAP_Field(msg, "badge"))
                End If
        End Select
        Exit Sub
err_1:
        errName = "err_Handle_WAP_Message"
        show_err("Handle_WAP_Message:  " & Err.Description)
        Resume Next
    End Sub

End Module
