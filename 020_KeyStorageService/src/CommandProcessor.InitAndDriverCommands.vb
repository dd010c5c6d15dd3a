' Loads controller settings from the hardware database, or from per-controller config sections in
' standalone mode, registers each polled controller with KeySystemManager, publishes controller
' and driver state through Update_State, and tears the driver down on shutdown. The shared state
' is module-level: the Controller and PollDriver arrays indexed by controller number, Driver_ID,
' DB_Hardware, Web_IP and SDK_Port. i_Init clears PollDriver and refreshes Web_IP and SDK_Port
' through Refresh_Server_IP before registering controllers. Shutdown is the reverse: it removes
' connected controllers, stops the manager, clears command files and ends the process.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports KeySystemsInterface
Imports ADODB
Imports IS2000Common
Imports IS2000Common.SharedClasses
Imports IS2000Common.KeyEvents
Imports IS2000Common.BaseClass

Partial Module CommandProcessor

    ''' <summary>
    ''' Fills Controller(cnr) from the row whose address is "&lt;Driver_ID&gt;.&lt;cnr&gt;", then
    ''' writes one description key per matching device into that controller's status section; with
    ''' Resume Next, a failed query leaves the fields unchanged.
    ''' </summary>
    Public Sub Refresh_Controller_Name(ByVal cnr As Integer)
        On Error Resume Next

        '******************************************************************
        'Purpose: Read all controller names from the LOCAL DB
        '*** NOTE: DON'T Check for lock
        '******************************************************************

        Dim RecordSet1 As Recordset
        RecordSet1 = New Recordset
        RecordSet1.ActiveConnection = DB_Hardware
        RecordSet1.CursorType = CursorTypeEnum.adOpenForwardOnly
        RecordSet1.LockType = LockTypeEnum.adLockOptimistic
        RecordSet1.CursorLocation = CursorLocationEnum.adUseClient
        ' With Driver_ID 3 and cnr 12 the query matches address '3.12'.
        RecordSet1.Open(SystemApi.IS2_Lib.TSQL("select description,address,poll_delay from controllers where address = '" & Driver_ID & "." & cnr & "'"))

        If RecordSet1.EOF <> True Then
            Controller(cnr).Description = "" & RecordSet1.Fields("description").value

            ' The "0" prefix makes Val return 0 for a null or empty column; "15" becomes "015",
            ' which is 15.
            Controller(cnr).Alarm_Time = Val("0" & RecordSet1.Fields("poll_delay").value)

            ' The controller number is padded to three digits, so cnr 7 writes to
            ' "\Status\Controller007".
            Write_Info("Status_Controllers", "Description", Controller(cnr).Description, "\Status\Controller" & Right("000" & cnr, 3))

        End If
        ' The same recordset object is reopened for the device query, keeping its connection and
        ' cursor settings.
        RecordSet1.Close()

        Dim d As Integer
        ' The pattern matches only device addresses under this controller whose fourth segment
        ' starts with "A".
        RecordSet1.Open(SystemApi.IS2_Lib.TSQL("select address,description from devices where address like '" & Driver_ID & "." & cnr & ".%.A%'"))
        While RecordSet1.EOF <> True
            ' Only the last character of the address becomes the key suffix, so device "3.12.1.A2"
            ' is written as "Description2".
            d = Right(RecordSet1.Fields("address").value, 1)
            Write_Info("Status_Controllers", "Description" & d, "" & RecordSet1.Fields("description").value, "\Status\Controller" & Right("000" & cnr, 3))
            RecordSet1.MoveNext()
        End While
        RecordSet1.Close()
        RecordSet1 = Nothing

    End Sub

    ''' <summary>
    ''' Sums doors over every controller of this driver: dialect 2 counts two, any other value one.
    ''' Dialects 2, 0 and 5 give 2+1+1 = 4, and no rows give 0.
    ''' </summary>
    Public Function DoorCount() As Integer
        On Error GoTo Pro_err

        '******************************************************************
        'Purpose:   Counts the number of door IN the driver's database
        '           based on the dialect from the Controllers table.
        '******************************************************************

        DoorCount = 0
        Dim is_rec1 As Recordset
        is_rec1 = New Recordset
        is_rec1.ActiveConnection = DB_Hardware
        is_rec1.CursorType = CursorTypeEnum.adOpenForwardOnly
        is_rec1.LockType = LockTypeEnum.adLockOptimistic
        is_rec1.CursorLocation = CursorLocationEnum.adUseClient
        Dim Dialect As Double

        ' SQL statement to select dialect and address from the controllers table;
        ' only from the addresses for the current driver

        is_rec1.Open(SystemApi.IS2_Lib.TSQL("select dialect,address from controllers where address like '" & Driver_ID & ".%'"))

        ' Reset so the loop below runs; if gbl_errnum becomes positive, the partial count is
        ' returned.
        gbl_errnum = 0
        While is_rec1.EOF = False  'cycle through the controllers in the controllers table
            If gbl_errnum > 0 Then Exit While
            ' For the current record (the current controller),
            ' this switch statement determines if there is one (1) or two (2)
            ' doors associated with it

            ' Select Case on the dialect of the current controller
            Dialect = Val("0" & is_rec1.Fields("dialect").value)
            ' A null dialect becomes 0 through the "0" prefix and so counts as one door.
            Select Case Dialect
                Case 2      'mini controller w/ 2 doors
                    DoorCount = DoorCount + 2
                Case Else     'everything else has 1 door
                    DoorCount = DoorCount + 1
            End Select
            is_rec1.MoveNext()    'next controller
        End While
        is_rec1.Close()
        is_rec1 = Nothing
        Exit Function

Pro_err:
        show_err("DoorCount:  " & Err.Description)
        ' Error 91 (object not set) ends the function with the count so far; other errors resume
        ' at the next statement.
        If Err.Number = 91 Then Exit Function
        Resume Next
    End Function

    ''' <summary>
    ''' Check the global_settings webip field to see if it has changed
    ''' If it has,update it (Web_IP)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Refresh_Server_IP()
        Dim IP As String
        IP = SystemApi.IS2_Lib.Read_Data("Global_Settings", 1, "WebIP")
        If Web_IP <> IP Then
            Web_IP = IP
        End If
        ' A missing SDK_Port value converts to 0 and is then replaced by the default 5371 below.
        IP = SystemApi.IS2_Lib.Read_Data("Global_Settings", 1, "SDK_Port")
        If SDK_Port <> Val("0" & IP) Then
            SDK_Port = Val("0" & IP)
        End If
        If SDK_Port = 0 Then
            SDK_Port = 5371
        End If
    End Sub

    ''' <summary>
    ''' Reads the badge and reissue lengths with defaults 6 and 1, clears the poll flags, then walks
    ''' the controllers and registers each one whose Poll value is 1 with KeySystemManager.
    ''' </summary>
    Public Sub i_Init(ByVal adr As String)
        On Error GoTo Pro_err

        '******************************************************************
        ' Purpose: Initialize all variables and controller records, etc.
        '           ADR contains the specific controller being initialized.
        '           If ADR = "I" then initialize ALL controllers
        '******************************************************************

        Dim RecordSet As Recordset
        Dim s_port, s_ip As String
        Dim s_model, s_password, s_channel As String
        Dim ar As Short
        Dim i As UInt32
        Dim st_cont As Short
        Dim end_cont As Short
        Dim close_rec As Boolean

        s_port = ""
        s_ip = ""
        s_model = ""
        s_password = ""
        s_channel = ""
        Dim tok() As String
        Add_List("I_Init Function Started")
        close_rec = False
        Badge_Length = Val("0" & SystemApi.Read_Config("General", "Badge_Length"))
        If Badge_Length = 0 Then Badge_Length = 6
        Reissue_Length = Val("0" & SystemApi.Read_Config("General", "Reissue_Length"))
        If Reissue_Length = 0 Then Reissue_Length = 1
        Add_List("Badge Length: " & Badge_Length)
        Add_List("Re-issue Length:  " & Reissue_Length)
        ' "I" clears flags 0 through 254; any other value clears only the controller named by the
        ' address.
        If adr = "I" Then
            i = 0
            While i < 255
                PollDriver(i) = 0
                i = i + 1
            End While
        Else
            i = InStr(adr, ".")
            ' For "3.12", InStr returns 2 and Mid from position 3 gives "12", so PollDriver(12) is
            ' cleared.
            i = Val("0" & Mid(adr, i + 1))
            PollDriver(i) = 0
        End If

        'Create local recordset
        close_rec = True
        If StandAlone_Mode = 0 Then
            RecordSet = New Recordset
            RecordSet.ActiveConnection = DB_Hardware
            RecordSet.CursorType = CursorTypeEnum.adOpenForwardOnly
            RecordSet.LockType = LockTypeEnum.adLockOptimistic
            RecordSet.CursorLocation = CursorLocationEnum.adUseClient

            ' All controllers are read in controller_address order; a single address has its
            ' quotes doubled before it is placed in the query.
            If adr = "I" Then
                RecordSet.Open(SystemApi.IS2_Lib.TSQL("select * from controllers where driver_id = " & Driver_ID & " order by controller_address"))
            Else
                RecordSet.Open(SystemApi.IS2_Lib.TSQL("select * from controllers where driver_id = " & Driver_ID & " and address = '" & Replace(adr, "'", "''") & "'"))
            End If
        Else
            ' Without a database the loop counts controller numbers instead: 0 to 254 for "I", or
            ' the one number after the dot.
            If adr = "I" Then
                st_cont = 0
                end_cont = 254
                i = 0
            Else
                ar = InStr(adr, ".")
                st_cont = Mid(adr, ar + 1)
                end_cont = st_cont
                i = st_cont
            End If

        End If
        gbl_errnum = 0
        Refresh_Server_IP()
        ' Offline_Delay is in minutes and the manager takes seconds, so 5 becomes 300.
        KeySystemManager.Instance.OfflineSecondsBuffer = Offline_Delay * 60
        ' The loop ends at end of recordset in database mode, or once i passes end_cont in
        ' standalone mode.
        Do
            Dim p As Short
            If StandAlone_Mode = 0 Then
                If RecordSet.EOF = True Then Exit Do
                ' On a database error the recordset is closed and the sub returns, so no further
                ' controllers are registered.
                If db_err_proc() Then
                    RecordSet.Close()
                    RecordSet = Nothing
                    Exit Sub
                End If
                p = Val("0" & RecordSet.Fields("poll").value)
                ' i is taken from controller_address and indexes Controller and PollDriver for
                ' this row.
                i = Val("0" & RecordSet.Fields("controller_address").value)
            Else
                If i > end_cont Then Exit Do
                p = Val("0" & SystemApi.Read_Config("Controller_" & Driver_ID & "." & i, "Poll"))
            End If
            ' Only Poll = 1 registers a controller; p is reused for other columns afterwards
            ' because this test has already been made.
            If p = 1 Then
                Add_List("Turn POLLING ON for " & i)
                If StandAlone_Mode = 0 Then
                    Max_Events = Val("0" & RecordSet.Fields("max_events").value)
                    ' A zero or null max_events falls back to 5000.
                    If Max_Events = 0 Then Max_Events = 5000
                    p = Val("0" & RecordSet.Fields("physical_address").value)
                    PollDriver(i) = 1
                    Dim connType As Integer
                    connType = Val("0" & RecordSet.Fields("Connection_Type").value)
                    s_password = "" & RecordSet.Fields("password").value
                    If LTrim(RTrim(s_password)) = "" Then s_password = "password"    'Default password ???
                    ' The port starts out as the baud_rate column value and can be overridden by a
                    ' port in EC_1_Name.
                    s_port = "" & Val("0" & RecordSet.Fields("baud_rate").value)          'Use port for baud
                    p = Val("0" & RecordSet.Fields("Poll_Delay").value)
                    Dim null As Integer
                    null = Val("0" & RecordSet.Fields("retry_count").value)               'Use for null
                    s_ip = "" & RecordSet.Fields("EC_1_Name").value
                    Dim clck As Integer
                    clck = Val("0" & RecordSet.Fields("channel").value)  'Use for ticks
                    s_model = "" & RecordSet.Fields("model").value
                End If

                ' "host:4001" splits into s_ip "host" and s_port 4001, replacing the baud_rate
                ' value.
                If InStr(s_ip, ":") Then
                    tok = Split(s_ip, ":")
                    s_ip = tok(0)
                    s_port = Val("0" & tok(1))
                End If
                'Set connection information
                Controller(i).IP = s_ip
                ' A zero port falls back to "1010".
                If s_port = 0 Then
                    s_port = "1010"
                End If
                Add_List("Controller " & i & " has IP " & Controller(i).IP & ":" & s_port)

                ' The controller is registered under its number with user "admin" and the password
                ' read above.
                KeySystemManager.Instance.AddController(i, Controller(i).IP, CInt(s_port), "admin", s_password)

                ' The model is always stored as "Key", whatever the model column held.
                s_model = "Key"
                Controller(i).Serial_Num = ""
                Controller(i).Firmware_Version = ""

                Controller(i).IP = s_ip
                Controller(i).StatusTimer = 0
                Controller(i).Num_Users = 0
                Controller(i).Model = s_model
                Controller(i).Polly = 3
            End If
            ' Cleared for each controller so an error on one row does not carry into the next.
            gbl_errnum = 0
            If StandAlone_Mode = 0 Then
                RecordSet.MoveNext()
                If RecordSet.EOF = True Then Exit Do
            Else
                i = i + 1
                If i > end_cont Then Exit Do
            End If
        Loop
        ' close_rec is set True before the mode check, so the recordset is closed whenever
        ' database mode opened it.
        If StandAlone_Mode = 0 Then
            If close_rec = True Then
                RecordSet.Close()
                RecordSet = Nothing
            End If
        End If
        Exit Sub

Pro_err:
        errName = "err_I_Init"
        show_err("I_Init:  " & Err.Description)
        ' As in DoorCount, error 91 leaves the sub and other errors resume at the next statement.
        If Err.Number = 91 Then Exit Sub
        Resume Next
    End Sub

    ''' <summary>
    ''' Reads up to ten Monitor, Camera and Protocol key sets from section s of
    ''' camera&lt;Driver_ID&gt;.ini under RemotePath and sends a video command for each set that has
    ''' both a camera and a monitor.
    ''' </summary>
    Public Sub Trigger_Camera(ByRef s As String)
        On Error Resume Next

        '***********************************************************************
        'PURPOSE:   Triggers the appropriate camera and monitor on the main
        '           server so that the user can view the key storage
        '           controller when it has been used.
        '***********************************************************************

        Dim mon_num, cam_num, proto As String
        Dim i As Short

        mon_num = ""
        cam_num = ""
        proto = ""

        'Loop through all of the possible cams/monitors
        'associated with the appropriate format
        For i = 1 To 10

            ' Read from the global INI file, through the Data driver, format information
            mon_num = SystemApi.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Monitor" & i, False)
            cam_num = SystemApi.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Camera" & i, False)
            proto = SystemApi.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Protocol" & i, False)

            ' If we have BOTH a CAM and MON number to switch, then do it
            If cam_num <> "" And mon_num <> "" Then
                If SystemApi.Display_MCS Then
                    Add_List("CCTV Command: cam=" & cam_num & " mon=" & mon_num & " protocol=" & proto & "")
                End If
                DriverCommands.send_vid_cmd(1, "" & mon_num & "", "" & cam_num & "", "" & proto & "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Publishes "&lt;Status&gt;|&lt;DateTime&gt;" for controller cc under the key
    ''' "&lt;Driver_ID&gt;.&lt;cc&gt;"; s stays empty, so the error text shows "()".
    ''' </summary>
    Public Sub Scrn_Controller(ByVal cc As UInt32)
        On Error GoTo Scrn_Controller_Err

        Dim s As String = ""
        SystemApi.IS2_Lib.Update_State(CStr(Controller(cc).Status) & "|" & Controller(cc).DateTime, Driver_ID & "." & cc)
        Exit Sub

Scrn_Controller_Err:
        errName = "err_Scrn_Controller"
        show_err("scrn_Controller:  (" & s & ") " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs in a fixed order: disconnect controllers, stop the manager, detach the event handler,
    ''' log HS002, mark the driver's row status 0, clear the command files, reset the arrays, then
    ''' end the process.
    ''' </summary>
    <MethodImplAttribute(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Sub Shutdown()
        On Error GoTo Pro_err

        Dim p As UInt32
        p = 0
        Do Until p > 254
            ' Only controllers with Status 1 are removed from the manager and published with state
            ' "0".
            If Controller(p).Status = 1 Then
                KeySystemManager.Instance.RemoveController(p)
                SystemApi.IS2_Lib.Update_State("0", Driver_ID & "." & p)
            End If
            p = p + 1
        Loop

        KeySystemManager.Instance.Stop()

        ' The handler is removed only after Stop has been called on the manager.
        RemoveHandler KeySystemManager.Instance.EventAvailable, AddressOf HandleISEvent

        Shutdown_Flag = True

        ' The log type for HS002 comes from the event description table; a missing value becomes
        ' 0.
        F_logevent("0", Driver_ID, "HS002", "", Val("0" & m_data.r_event_desc("HS002", "Log_Type")))

        DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("update [drivers] set status=0 where driver_id =" & Driver_ID))

        Set_ConneX(0)

        'Remove the Data folder status files
        Dim tfile As String
        ' Dir returns the first matching file name or an empty string, so Kill runs only when at
        ' least one file exists.
        tfile = Dir(LocalPath & "\Status\*.*")
        tfile = Dir(LocalPath & "\Commands\*.*")
        If tfile <> "" Then Kill(LocalPath & "\Commands\*.*")
        tfile = Dir(LocalPath & "\CBuffer\*.*")
        If tfile <> "" Then Kill(LocalPath & "\CBuffer\*.*")
        ReDim HardwareVersions(0)
        ReDim SystemApi.Macro_Done(0)
        ReDim SystemApi.Time_Reset(0)
        ReDim SystemApi.Elevator_Reset(0)

        End
        Exit Sub

Pro_err:
        ' Errors during shutdown are logged and skipped so that the remaining cleanup steps still
        ' run.
        errName = "err_MDIForm_Unload"
        show_err("Shutdown:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Publishes "1|yyyy-MM-dd HH:mm:ss" under the driver's own key; when ZULU_Time is set,
    ''' GmtOffset seconds are subtracted first, so an offset of 3600 reports one hour earlier.
    ''' </summary>
    Public Sub Scrn_Driver(ByVal cc As Short)
        On Error GoTo Pro_err

        Dim d_date As String
        GmtOffset = Get_GMT()

        If ZULU_Time = 0 Then
            d_date = Now.ToString("yyyy-MM-dd") & " " & Now.ToString("HH:mm:ss")
        Else
            d_date = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("yyyy-MM-dd") & " " & DateAdd(DateInterval.Second, -GmtOffset, Now).ToString("HH:mm:ss")  ' - Zulu Time
        End If
        SystemApi.IS2_Lib.Update_State("1|" & d_date, Driver_ID & "")
        Exit Sub

Pro_err:
        errName = "err_scrn_driver"
        show_err("scrn_Driver:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes msg into a new file named Driver_Num, a unique tag, "." and a three-character
    ''' extension in p\Commands, then copies a same-named file from p into Commands and deletes it
    ''' from p. With Resume Next, a failed step does not stop the later ones.
    ''' </summary>
    <MethodImplAttribute(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Sub Send_Driver_Cmd(ByVal p As String, msg As String, c As Short, Optional ByRef ext As String = "")
        On Error Resume Next

        Dim file_num As Short
        Dim i As Integer
        Dim Str As String
        file_num = FreeFile()
        i = GenerateUniqueTag()
        ' The extension is ext followed by c padded to three digits, cut to three characters: ""
        ' with c 5 gives "005", and "AB" with c 5 gives "AB0". Because ext is ByRef, the caller
        ' receives this value.
        ext = Left(ext & Right("000" & c, 3), 3)
        Str = Driver_Num & i & "." & ext
        FileOpen(file_num, p & "\Commands\" & Str, OpenMode.Output)
        PrintLine(file_num, msg)
        FileClose(file_num)
        FileCopy(p & "\" & Str, p & "\Commands\" & Str)
        Kill(p & "\" & Str)
    End Sub

End Module
