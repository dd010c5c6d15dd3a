' Loads controller settings for this driver, either from the hardware database or, in standalone
' mode, from per-controller config sections. It then registers each polled controller with
' AxisManager under its port address. i_Init drives the pass: it clears PollDriver flags,
' refreshes the server IP and port, walks controllers with a GoTo loop, and fills the shared
' Controller array, marking each polled slot in PollDriver. DoorCount and Refresh_Controller_Name
' query the same controllers table by addresses of the form Driver_ID.number, and Scrn_Controller
' publishes status under that same key. Trigger_Camera sends CCTV commands for camera/monitor
' pairs listed in an ini section.
Imports ADODB
Imports AxisInterface

Partial Module AntipassbackControl

    ''' <summary>
    ''' Copies the description of controller "Driver_ID.cnr" into Controller(cnr).Description; if no
    ''' row matches, the existing description is left as it was.
    ''' </summary>
    Public Sub Refresh_Controller_Name(cnr As Integer)
        On Error Resume Next

        Dim hw As New ADODB.Recordset
        hw.ActiveConnection = DB_Hardware
        hw.CursorType = CursorTypeEnum.adOpenForwardOnly
        hw.LockType = LockTypeEnum.adLockOptimistic
        hw.CursorLocation = CursorLocationEnum.adUseClient

        hw.Open(IS2_Lib.TSQL("select description,address from controllers where address = '" & Driver_ID & "." & cnr & "'"))
        If hw.EOF = False Then
            ' Prefixing "" turns a Null field into an empty string.
            Controller(cnr).Description = "" & hw.Fields("description").Value
        End If
        hw.Close()
    End Sub

    ''' <summary>
    ''' Counts doors across polled controllers of this driver and stores each dialect in
    ''' Controller(n).DoorSetup. Dialect 2 counts as two doors and any other value as one; for
    ''' example, dialects 2, 0 and 1 give 2+1+1 = 4.
    ''' </summary>
    Public Function DoorCount() As Integer
        On Error GoTo hell
        Dim dc As Integer
        dc = 0

        Dim hw As New ADODB.Recordset
        hw.ActiveConnection = DB_Hardware
        hw.CursorType = CursorTypeEnum.adOpenForwardOnly
        hw.LockType = LockTypeEnum.adLockOptimistic
        hw.CursorLocation = CursorLocationEnum.adUseClient

        ' The like pattern matches addresses that start with this driver id followed by a dot.
        hw.Open("select dialect,address from controllers where address like '" & Driver_ID & ".%' and poll = 1")
        gbl_errnum = 0

        Dim pos() As String
        Dim ip As UInteger
        Do While hw.EOF = False
            ' gbl_errnum is cleared just before the loop, so the scan stops as soon as it becomes
            ' positive.
            If gbl_errnum > 0 Then Exit Do
            pos = Split("" & hw.Fields("address").Value, ".")
            ' An address "3.12" splits into "3" and "12", so the slot is 12; the "0" prefix turns
            ' an empty segment into 0.
            ip = Val("0" & pos(1))
            Controller(ip).DoorSetup = Val("0" & hw.Fields("dialect").Value)
            Select Case Controller(ip).DoorSetup
                Case 2
                    dc = dc + 2
                Case Else
                    dc = dc + 1
            End Select
            hw.MoveNext()
        Loop
        hw.Close()
        DoorCount = dc

        Exit Function
hell:
        show_err("DoorCount:  " & Err.Description)
        ' Error 91 ends the function with whatever DoorCount already holds; any other error is
        ' logged and execution resumes at the next statement.
        If Err.Number = 91 Then Exit Function
        Resume Next
    End Function

    ''' <summary>
    ''' Reads WebIP and SDK_Port from Global_Settings record 1; a missing or non-numeric port
    ''' becomes 0 and then falls back to 5371.
    ''' </summary>
    Public Sub Refresh_Server_IP()
        Dim wip As String = IS2_Lib.Read_Data("Global_Settings", 1, "WebIP")
        If Not wip = Web_IP Then Web_IP = wip
        Dim temp As String = IS2_Lib.Read_Data("Global_Settings", 1, "SDK_Port")
        If SDK_Port <> Val("0" & temp) Then SDK_Port = Val("0" & temp)

        If SDK_Port = 0 Then SDK_Port = 5371
    End Sub

    ''' <summary>
    ''' adr "I" initialises every controller of this driver; any other value is taken as "driver.N"
    ''' and initialises only controller N.
    ''' </summary>
    Public Sub i_Init(adr As String)
        On Error GoTo Init_Error

        Dim open_log_table As Boolean
        Dim hw As ADODB.Recordset
        Dim jo As Short

        Dim ccbaud, ccip, ccpd As String
        Dim pcard, port_addr As UInteger

        Dim rvstr As String
        Add_List("I_Init Function Started")

        open_log_table = False
        ' A missing or zero setting falls back to 6 for badge length and 1 for reissue length.
        Badge_Length = Val("0" & Read_Config("General", "Badge_Length"))
        If Badge_Length = 0 Then Badge_Length = 6

        Reissue_Length = Val("0" & Read_Config("General", "Reissue_Length"))
        If Reissue_Length = 0 Then Reissue_Length = 1

        Add_List("Badge Length: " & Badge_Length)

        Add_List("Re-issue Length:  " & Reissue_Length)
        If adr = "I" Then
            For pcard = 0 To 254
                PollDriver(pcard) = 0
            Next
        Else
            ' For adr "3.12", InStr returns 2, Mid from position 3 yields "12", so only
            ' PollDriver(12) is cleared.
            pcard = InStr(adr, ".")
            pcard = Val("0" & Mid(adr, pcard + 1))
            PollDriver(pcard) = 0
        End If

        ' Init_Exit closes hw only when this flag is set.
        open_log_table = True

        If StandAlone_Mode = 0 Then
            hw = New Recordset
            hw.ActiveConnection = DB_Hardware
            hw.CursorType = CursorTypeEnum.adOpenForwardOnly
            hw.LockType = LockTypeEnum.adLockOptimistic
            hw.CursorLocation = CursorLocationEnum.adUseClient
            If adr = "I" Then
                ' A full init walks rows in controller_address order.
                hw.Open(IS2_Lib.TSQL("select * from controllers where driver_id = " & Driver_ID & " order by controller_address"))
            Else
                hw.Open(IS2_Lib.TSQL("select * from controllers where driver_id = " & Driver_ID & " and address = '" & Replace(adr, "'", "''") & "'"))
            End If
        Else
            ' In standalone mode the loop scans port numbers io..jo: 0 to 254 for "I", or just the
            ' single requested number, since port_addr and jo start equal.
            Dim io As Short
            If adr = "I" Then
                io = 0 : jo = 254
                port_addr = 0
            Else
                io = InStr(adr, ".")
                io = Mid(adr, io + 1)
                jo = io
                port_addr = CInt(io)
            End If
        End If

        gbl_errnum = 0
        Refresh_Server_IP()

' Loop head, re-entered by GoTo once per database row or once per standalone port number.
nextcpt:
        Dim ccp As Short
        If StandAlone_Mode = 0 Then
            If hw.EOF Then GoTo Init_Exit
            ' If db_err_proc reports an error, the recordset is closed and the whole init is
            ' abandoned.
            If db_err_proc() Then
                hw.Close()
                Exit Sub
            End If
            ccp = Val("0" & hw.Fields("poll").Value)
            port_addr = Val("0" & hw.Fields("controller_address").Value)
        Else
            If port_addr > jo Then GoTo Init_Exit
            ccp = Val("0" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Poll"))
        End If

        ' Only entries whose Poll value is 1 are configured; others are skipped but still advanced
        ' past below.
        If ccp = 1 Then
            Dim Phys_Addr As Short
            Dim Con_type, rcount As String
            Dim chan, model, Pass As String
            Dim cc_type, cc_site As String

            Add_List("Turn POLLING ON for " & port_addr)
            If StandAlone_Mode = 0 Then
                Max_Events = Val("0" & hw.Fields("max_events").Value)
                ' Zero or missing Max_Events defaults to 5000.
                If Max_Events = 0 Then Max_Events = 5000
                Phys_Addr = "" & Val("0" & hw.Fields("physical_address").Value)  'for future use to write poll='x'
                PollDriver(port_addr) = 1
                Con_type = Val("0" & hw.Fields("Connection_Type").Value)
                Pass = "" & hw.Fields("password").Value
                If LTrim(RTrim(Pass)) = "" Then Pass = "password"
                ' A password stored with a leading "~~~" has all leading tildes stripped, and the
                ' rest is passed through IS2_Lib.xKeyShow; the result becomes the password.
                If Pass.StartsWith("~~~") Then
                    Pass = Pass.TrimStart("~")
                    rvstr = IS2_Lib.xKeyShow(Pass, "KEY_PLACEHOLDER")
                    Pass = rvstr
                End If
                ccbaud = "" & Val("0" & hw.Fields("baud_rate").Value)
                ccpd = "" & Val("0" & hw.Fields("Poll_Delay").Value)
                ' In database mode, a Poll_Delay of exactly 1 switches Access_Control on for this
                ' controller.
                If CDbl(ccpd) = 1 Then
                    Controller(port_addr).Access_Control = True
                Else
                    Controller(port_addr).Access_Control = False
                End If
                rcount = Val("0" & hw.Fields("retry_count").Value)

                ' EC_1_Name supplies the controller's IP, and baud_rate is used as its TCP port in
                ' the Axis registration below.
                ccip = "" & hw.Fields("EC_1_Name").Value
                chan = Val("0" & hw.Fields("channel").Value)
                model = "" & hw.Fields("model").Value
                cc_type = "" & hw.Fields("controller_type").Value
                cc_site = "" & hw.Fields("site").Value
            Else
                Max_Events = Val("0" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Max_Events"))
                If Max_Events = 0 Then Max_Events = 5000
                Phys_Addr = Val("0" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Physical_Address"))
                PollDriver(port_addr) = 1

                Con_type = Val("0" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Connection_Type"))
                Pass = "" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Password")
                If Trim(Pass) = "" Then Pass = "password"
                If Pass.StartsWith("~~~") Then
                    Pass = Pass.TrimStart("~")
                    rvstr = IS2_Lib.xKeyShow(Pass, "KEY_PLACEHOLDER")
                    Pass = rvstr
                End If
                ccbaud = "" & Val("0" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Baud_Rate"))

                ccpd = "" & Val("0" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Poll_Delay"))
                ccpd = "5000"

                rcount = Val("0" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Retry_Count"))

                ccip = "" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "EC_1_Name")

                chan = Val("0" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Channel"))
                model = Read_Config("Controller_" & Driver_ID & "." & port_addr, "Model")
                cc_type = "" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Controller_Type")
                cc_site = "" & Read_Config("Controller_" & Driver_ID & "." & port_addr, "Site")
            End If
            Add_List("Controller " & port_addr & " has IP " & ccip & ":" & ccbaud)

            ' cc_type picks the Axis model: 26004 gives A8004, 26188 gives A9188 and 26000 gives
            ' A1001. Any other type is not registered with AxisManager but still gets its
            ' Controller fields reset below, using the configured model.
            Select Case cc_type
                Case "26004"
                    Controller(port_addr).IpAddress = ccip
                    ' A port of 0 means unset and defaults to 80.
                    If CDbl(ccbaud) = 0 Then ccbaud = 80
                    AxisManager.Instance.AddA8004Controller(Controller(port_addr).IpAddress, CInt(ccbaud), port_addr)
                    AxisManager.Instance.SetCredentials(port_addr, "root", Pass)
                    model = "A8004"
                Case "26188"
                    Controller(port_addr).IpAddress = ccip
                    If CDbl(ccbaud) = 0 Then ccbaud = 80
                    AxisManager.Instance.AddA9188Controller(Controller(port_addr).IpAddress, CInt(ccbaud), port_addr)
                    AxisManager.Instance.SetCredentials(port_addr, "root", Pass)
                    model = "A9188"
                Case "26000"
                    Controller(port_addr).IpAddress = ccip
                    ' A zero or empty site registers with False and a default port of 80; a
                    ' nonzero site registers with True and a default port of 443.
                    If Val("0" & cc_site) = 0 Then
                        If CDbl(ccbaud) = 0 Then ccbaud = 80
                        AxisManager.Instance.AddController(Controller(port_addr).IpAddress, CInt(ccbaud), port_addr, False)
                    Else
                        If CDbl(ccbaud) = 0 Then ccbaud = 443
                        AxisManager.Instance.AddController(Controller(port_addr).IpAddress, CInt(ccbaud), port_addr, True)
                    End If
                    AxisManager.Instance.SetCredentials(port_addr, "root", Pass)
                    AxisManager.Instance.UseFacilityCode(_useFacilityCode)
                    model = "A1001"
            End Select

            ' Runtime fields are reset for every polled controller whatever its type, and Polly
            ' starts at 3.
            Controller(port_addr).Serial_Num = ""
            Controller(port_addr).Firmware_Version = ""
            Controller(port_addr).IpAddress = ccip
            Controller(port_addr).StatusTimer = 0
            Controller(port_addr).Num_Users = 0
            Controller(port_addr).Model = model
            Controller(port_addr).Polly = 3


        End If
        gbl_errnum = 0
        ' Database mode advances to the next row and stops at EOF; standalone mode moves to the
        ' next port number, which the check at nextcpt bounds by jo.
        If StandAlone_Mode = 0 Then
            hw.MoveNext()
            If Not hw.EOF Then GoTo nextcpt
        Else
            port_addr = port_addr + 1
            If port_addr > 254 Then GoTo Init_Exit
            GoTo nextcpt
        End If
Init_Exit:
        If StandAlone_Mode = 0 Then
            If open_log_table Then hw.Close()
        End If

        Exit Sub
' Error 91 aborts the init; any other error is logged and execution resumes at the next statement.
Init_Error:
        errName = "err_I_Init"
        show_err("I_Init:  " & Err.Description)
        If Err.Number = 91 Then Exit Sub
        Resume Next
    End Sub

    ''' <summary>
    ''' s names a section of RemotePath\camera&lt;Driver_ID&gt;.ini holding keys
    ''' Monitor1..Monitor10, Camera1..Camera10 and Protocol1..Protocol10. A command is sent only
    ''' when both the camera and the monitor are non-empty, while the protocol may be blank.
    ''' Display_MCS controls logging only, not sending.
    ''' </summary>
    Public Sub Trigger_Camera(ByRef s As String)
        On Error Resume Next
        Dim itx As Short
        Dim camm, camc, cpro As String
        camm = "" : camc = "" : cpro = ""

        For itx = 1 To 10
            camm = IS2_Lib.read_info(RemotePath + "\camera" & Driver_ID & ".ini", s, "Monitor" & itx, False)
            camc = IS2_Lib.read_info(RemotePath + "\camera" & Driver_ID & ".ini", s, "Camera" & itx, False)
            cpro = IS2_Lib.read_info(RemotePath + "\camera" & Driver_ID & ".ini", s, "Protocol" & itx, False)
            If camc <> "" And camm <> "" Then
                If Display_MCS Then
                    Add_List("CCTV Command: cam=" & camc & " mon=" & camm & " protocol=" & cpro & "")
                End If
                PEL.send_vid_cmd(1, camm & "", camc & "", cpro & "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Publishes "Status|DateTime" of Controller(cc) through IS2_Lib.Update_State under the key
    ''' "Driver_ID.cc"; for example, driver 3 and controller 12 give key "3.12".
    ''' </summary>
    Public Sub Scrn_Controller(ByVal cc As UInteger)
        On Error GoTo Scrn_Controller_Error
        Dim ln As String

        IS2_Lib.Update_State(Controller(cc).Status & "|" & Controller(cc).DateTime, Driver_ID & "." & cc)

        Exit Sub
Scrn_Controller_Error:
        errName = "err_Scrn_Controller"
        show_err("scrn_Controller:  (" & ln & ") " & Err.Description)
        Resume Next
    End Sub

End Module
