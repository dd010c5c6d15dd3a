' Reads driver settings into per-controller polling state, and sends CCTV camera-to-monitor
' commands for a device address. i_Init takes its settings from the hardware database when
' StandAlone_Mode is 0, and otherwise from config sections keyed by driver id and number. It walks
' channels first, then controllers. For each controller whose poll flag is 1, it fills that
' Controller slot, sets PollDriver, registers the unit with WAPManager and then fetches its
' config. Trigger_Camera reads up to ten Monitor/Camera/Protocol entries from a per-driver ini
' file and sends a video command for each complete pair.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports OnityInterface

Partial Module m_cnr


    ''' <summary>
    ''' An adr of "I" initialises every controller address from 0 to 254. Any other value is read as
    ''' text after its first dot to pick one controller; for example "1.12" selects controller 12.
    ''' </summary>
    Public Sub i_Init(ByVal adr As String) ' initialize
        ' A runtime error jumps to err_Init, which logs it and resumes at the next statement. Only
        ' error 91 stops the routine there.
        On Error GoTo err_Init
        Dim rs As ADODB.Recordset
        Dim strConnectionDetails As String
        Dim IPAddress As String
        Dim pause As Double
        Dim i_temp As Short
        Dim address As String
        Dim Check_Controllers As Boolean
        Dim j As UInteger
        Dim Remote_Path As String
        Dim Polling_Mode As Short
        Dim Controller_Name As String
        Dim Password As String
        Dim ComPort As String
        Dim BaudRate As String
        Dim RetryCount As String
        Dim PollDelay As String
        Dim Temp As String
        Dim DisplayChannels As String
        Dim Channel_ID As String
        Dim Channel_Type As String
        Dim TimeOut As String
        Dim t As Short
        Dim lo_Temp As String
        Dim Controller_Model As String
        Dim Physical_ID As Short

        'init
        Remote_Path = ""
        Password = ""
        Channel_Type = ""
        DisplayChannels = ""
        ComPort = ""
        Channel_ID = ""
        Controller_Name = ""
        BaudRate = ""
        RetryCount = ""
        PollDelay = ""
        lo_Temp = ""
        Controller_Model = ""
        TimeOut = ""
        Temp = ""
        strConnectionDetails = ""
        IPAddress = ""
        address = ""

        Log_Error_Events("I_Init Function Started")

        Check_Controllers = False
        pause = utag()
        pause = 0

        ' Prefixing "0" makes Val return 0 for a missing or blank setting, so such a setting falls
        ' back to 6. For example, "" becomes Val("0"), which is 0, so the length is 6, while "8"
        ' becomes "08", which gives 8.
        Badge_Length = Val(("0" & OS.Read_Config("General", "Badge_Length")))
        If Badge_Length = 0 Then
            Badge_Length = 6
        End If
        ' Uses the same "0" prefix trick, so a missing or zero re-issue length becomes 1.
        Reissue_Length = Val(("0" & OS.Read_Config("General", "Reissue_Length")))
        If Reissue_Length = 0 Then
            Reissue_Length = 1
        End If

        Log_Error_Events("Badge Length: " & Badge_Length)
        Log_Error_Events("Re-issue Length:  " & Reissue_Length)

        Check_Controllers = True
        ' In database mode the channels are read ordered by channel number. In standalone mode the
        ' channel counter starts at 0 and indexes config sections such as "Channel_3.5" for driver
        ' 3, channel 5.
        If StandAlone_Mode = 0 Then
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open(OS.TSQL("select * from channels where driver_id = " & CStr(Driver_ID) & " order by channel"))
        Else
            Channel_ID = 0
        End If

        gbl_errnum = 0

        ' In standalone mode this condition can never be true, so the loop ends only through the
        ' Exit Do after channel 254. In database mode an empty recordset skips the loop entirely.
        Do Until (StandAlone_Mode = 0 AndAlso rs.EOF)
            If StandAlone_Mode = 0 Then
                ' If db_err_proc reports a database error, the recordset is closed and
                ' initialisation stops without reading controllers.
                If db_err_proc() Then
                    rs.Close()
                    Exit Sub
                End If
            End If

            If StandAlone_Mode = 0 Then
                ' Each field goes through Val("0" & ...) so a null or empty column reads as 0, and
                ' the leading "" & turns the number back into a string.
                Channel_ID = "" & Val("0" & rs.Fields("channel").Value)
                Channel_Type = "" & Val("0" & rs.Fields("type").Value)
                ComPort = "" & Val("0" & rs.Fields("port").Value)
                BaudRate = "" & Val("0" & rs.Fields("baud_rate").Value)
                PollDelay = "" & Val("0" & rs.Fields("time_out").Value)
                RetryCount = "" & Val("0" & rs.Fields("retry").Value)
            Else
                Channel_Type = Val("0" & OS.Read_Config("Channel_" & CStr(Driver_ID) & "." & Channel_ID, "Type"))
                ComPort = Val("0" & OS.Read_Config("Channel_" & CStr(Driver_ID) & "." & Channel_ID, "Port"))
                BaudRate = Val("0" & OS.Read_Config("Channel_" & CStr(Driver_ID) & "." & Channel_ID, "Baud_Rate"))
                PollDelay = Val("0" & OS.Read_Config("Channel_" & CStr(Driver_ID) & "." & Channel_ID, "Time_Out"))
                RetryCount = Val("0" & OS.Read_Config("Channel_" & CStr(Driver_ID) & "." & Channel_ID, "Retry"))
            End If

            gbl_errnum = 0
            If StandAlone_Mode = 0 Then
                rs.MoveNext()
                If rs.EOF Then Exit Do
            Else
                ' Option Strict Off lets the string counter be added to numerically, so "0" + 1
                ' gives 1.
                Channel_ID = Channel_ID + 1
                If Channel_ID > 254 Then Exit Do
            End If
        Loop
        If StandAlone_Mode = 0 Then
            rs.Close()
        End If

        'Initialise Polling Driver controllers *******************
        If (adr = "I") Then
            ' A full initialisation clears all 255 poll flags. A single-address call clears only
            ' the slot it targets.
            For j = 0 To 254
                PollDriver(j) = 0
            Next
        Else
            j = InStr(adr, ".")
            ' If adr has no dot, InStr returns 0 and Mid starts at position 1, so the whole string
            ' is taken as the number.
            j = Val("0" & Mid(adr, j + 1))
            PollDriver(j) = 0
        End If

        Check_Controllers = True
        If StandAlone_Mode = 0 Then
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If adr = "I" Then
                rs.Open(OS.TSQL("select * from controllers where driver_id = " & CStr(Driver_ID) & " order by controller_address"))
            Else
                ' Single quotes in adr are doubled before being put into the SQL literal.
                rs.Open(OS.TSQL("select * from controllers where driver_id = " & CStr(Driver_ID) & " and address = '" & Replace(adr, "'", "''") & "'"))
            End If
        Else
            ' The standalone range is 0 to 254 for "I". Otherwise t and j are both set to the
            ' parsed address, so the loop runs once.
            If (adr = "I") Then
                i_temp = 0
                t = 254
                j = 0
            Else
                i_temp = InStr(adr, ".")
                i_temp = Mid(adr, i_temp + 1)
                t = i_temp
                j = i_temp
            End If
        End If

        gbl_errnum = 0

        Do Until (StandAlone_Mode = 0 AndAlso rs.EOF)
            If StandAlone_Mode = 0 Then
                If db_err_proc() Then
                    rs.Close()
                    Exit Sub
                End If
                Polling_Mode = Val("0" & rs.Fields("poll").Value)
                ' The controller_address column supplies the index used for both PollDriver and
                ' Controller.
                j = Val(rs.Fields("controller_address").Value)
            Else
                If j > t Then Exit Do
                Polling_Mode = Val("0" & OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "Poll"))
            End If
            ' Only controllers with poll set to 1 are set up. The others are skipped, but the loop
            ' still advances past them.
            If Polling_Mode = 1 Then
                Log_Error_Events("Turn POLLING ON for " & CStr(j))

                If StandAlone_Mode = 0 Then
                    Max_Events = Val("0" & rs.Fields("max_events").Value)
                    ' Max_Events is one shared value, overwritten for each polled controller.
                    ' After the loop it holds the last polled controller's value, or 5000 if that
                    ' value was zero or missing.
                    If Max_Events = 0 Then Max_Events = 5000

                    Physical_ID = "" & Val(rs.Fields("physical_address").Value)

                    PollDriver(j) = 1

                    Channel_Type = "" & Val("0" & rs.Fields("Connection_Type").Value)

                    Password = "" & rs.Fields("password").Value
                    ' A blank or all-space password is replaced with the literal text "NULL".
                    If LTrim(RTrim(Password)) = "" Then
                        Password = "NULL"
                    Else ' must be 16 characters or less
                        Password = Left(Password, 16)
                    End If
                    BaudRate = "" & Val("0" & rs.Fields("baud_rate").Value)
                    PollDelay = "" & Val("0" & rs.Fields("Poll_Delay").Value)

                    PollDelay = "5000"

                    RetryCount = "" & Val("0" & rs.Fields("retry_count").Value)

                    Controller_Name = "" & rs.Fields("EC_1_Name").Value

                    Channel_ID = "" & Val("0" & rs.Fields("channel").Value)

                    Controller_Model = "" & rs.Fields("model").Value
                    ' In database mode the heartbeat comes from the broadcast column. Standalone
                    ' mode always uses 60.
                    Controller(j).Heartbeat = Val("0" & rs.Fields("broadcast").Value)
                    Controller(j).Low_Battery_Count = 0

                Else

                    Max_Events = Val("0" & OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "Max_Events"))
                    If Max_Events = 0 Then Max_Events = 5000

                    Physical_ID = Val("0" & OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "Physical_Address"))

                    PollDriver(j) = 1

                    Channel_Type = Val("0" & OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "Connection_Type"))
                    Password = "" & OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "Password")
                    If LTrim(RTrim(Password)) = "" Then
                        Password = "NULL"
                    Else ' must be 16 characters or less
                        Password = Left(Password, 16)
                    End If
                    BaudRate = "" & Val("0" & OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "Baud_Rate"))
                    PollDelay = "" & Val("0" & OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "Poll_Delay"))

                    PollDelay = "5000"

                    RetryCount = "" & Val("0" & OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "Retry_Count"))

                    Controller_Name = "" & OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "EC_1_Name")

                    Channel_ID = "" & Val("0" & OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "Channel"))

                    Controller_Model = OS.Read_Config("Controller_" & CStr(Driver_ID) & "." & CStr(j), "Model")
                    Controller(j).Heartbeat = 60
                    Controller(j).Low_Battery_Count = 0

                End If

                ' The EC_1_Name value is treated as the controller's IP. It is logged together
                ' with BaudRate and then stored in Controller(j).IP.
                Log_Error_Events("Controller " & j & " has IP " & Controller_Name & ":" & BaudRate)
                Controller(j).IP = Controller_Name
                ' BaudRate has already been through Val, so CInt receives a numeric string here.
                ' GetWAPConfig is then called for the same index j that was just registered.
                WAPManager.Instance.AddWAP(Controller(j).IP, CInt(BaudRate), j)

                Call WAPManager.Instance.GetWAPConfig(j)

                ' Status is set to 1 and the download and status timers are zeroed, so each polled
                ' controller starts from a fresh state.
                Controller(j).Status = 1
                Controller(j).DownloadTimer = 0
                Controller(j).StatusTimer = 0

                Controller(j).Model = Controller_Model
                Controller(j).Polly = 3 ' start off with a high post value so that device can report status
                If StandAlone_Mode = 0 Then
                    ' These two fields are set only in database mode. Standalone initialisation
                    ' leaves whatever values Controller(j) already held.
                    Controller(j).Frequency_Agility = BitBool(Val("0" & rs.Fields("bio_flags").Value))
                    Controller(j).Channel_ID = Val("0" & rs.Fields("Bio_Record_Type").Value)
                End If

            End If
            gbl_errnum = 0
            If StandAlone_Mode = 0 Then
                rs.MoveNext()
                If rs.EOF Then Exit Do
            Else
                ' The standalone counter stops after 254, matching the size of the poll table.
                j = j + 1
                If j > 254 Then Exit Do
            End If
        Loop
        If StandAlone_Mode = 0 Then
            ' Check_Controllers was set True before the controller query, so the recordset opened
            ' in database mode is closed here.
            If Check_Controllers Then
                rs.Close()
            End If
        End If
        Exit Sub
err_Init:
        errName = "err_I_Init"
        show_err("I_Init:  " & Err.Description)
        ' Error 91, an object variable not set, ends initialisation. Every other error continues
        ' with the statement after the one that failed.
        If Err.Number = 91 Then
            Exit Sub
        End If

        Resume Next
    End Sub

    ''' <summary>
    ''' s is used as the section name in camera&lt;Driver_ID&gt;.ini under RemotePath; for example,
    ''' driver 3 reads camera3.ini. The loop reads keys Monitor1, Camera1, Protocol1 through
    ''' Monitor10, Camera10, Protocol10.
    ''' </summary>
    Public Sub Trigger_Camera(ByRef s As String)

        'search in remote path for device address

        Dim display As String
        Dim i As Short
        Dim cam As String
        Dim protocol As String

        display = ""
        cam = ""
        protocol = ""

        For i = 1 To 10 ' assign up to 10 monitors, cameras
            display = OS.IS2_Lib.read_info(RemotePath & "\camera" & CStr(Driver_ID) & ".ini", s, "Monitor" & CStr(i))
            cam = OS.IS2_Lib.read_info(RemotePath & "\camera" & CStr(Driver_ID) & ".ini", s, "Camera" & CStr(i))
            protocol = OS.IS2_Lib.read_info(RemotePath & "\camera" & CStr(Driver_ID) & ".ini", s, "Protocol" & CStr(i))

            ' A command is sent only when both the camera and the monitor entries are non-empty.
            ' The protocol may be empty and is passed through as it is.
            If cam <> "" And display <> "" Then

                ' The command text is echoed to the on-screen list only when Display_MCS is on.
                ' The video command is sent either way.
                If OS.Display_MCS = True Then
                    Add_List("CCTV Command: " & "cam=" & cam & " mon=" & display & " protocol=" & protocol & "")
                End If

                'send_vid_cmd(I2S_Channel, Interface_Display Serial Number, Camera Number, Protocol)
                Call PEL.send_vid_cmd(1, "" & display, "" & cam, "" & protocol)

            End If
        Next i
    End Sub


End Module
