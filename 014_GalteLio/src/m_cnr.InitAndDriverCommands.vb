' Sets up and drives the controllers of one driver. i_Init reads controller settings from the
' hardware database, or from ini sections in stand-alone mode, and sets PollDriver flags. For each
' controller marked for polling, it fills its Controller entry and registers four host:port
' endpoints with VELDADEXManager. Scrn_Controller and Scrn_Driver write status lines through
' Write_Info from that Controller data and the clock. Trigger_Camera sends video commands,
' Send_Driver_Cmd writes command files, and Shutdown releases the connected controllers, logs the
' stop, empties the working folders and stops the service. The shared state is the Controller and
' PollDriver arrays, indexed 0 to 254 by controller address, along with StandAlone_Mode and
' Driver_ID.
Partial Module m_cnr


    Public Sub i_Init(ByVal adr As String)
        ' ******************************************************************************************************************
        ' *  Name: i_Init                                                                                                  *
        ' *  Inputs:     adr - String contains the address.                                                                *
        ' ******************************************************************************************************************

        Dim rth As ADODB.Recordset
        Dim x, y, card_format As Short
        Dim ff_option() As String
        Dim temp_badge, sCardRead, temp_camera, tcam, tz1, cnt, temp_dc As String
        Dim temp_type, temp_module, temp_baud, temp_channel, temp_d, temp_r As String
        Dim temp_port, temp_host_port As String
        Dim temp_format, temp_username, temp_password, temp_password_type, firmware_upgrade As String
        Dim temp_upgrade_type, upgrade_server, upgrade_file As String
        Dim temp_tcp_ip As String
        Dim temp_dialup As String
        Dim de As Boolean
        Dim loopcount As UInteger

        On Error GoTo err_I_Init
        Dim tz_check As Double
        temp_badge = ""
        sCardRead = ""
        temp_camera = ""
        tcam = ""
        tz1 = ""
        temp_type = ""
        cnt = ""
        temp_dc = ""
        temp_baud = ""
        temp_port = ""
        temp_host_port = ""
        temp_username = ""
        temp_password = ""
        temp_password_type = ""
        firmware_upgrade = ""
        temp_format = ""
        temp_upgrade_type = ""
        upgrade_server = ""
        upgrade_file = ""
        temp_tcp_ip = ""
        temp_dialup = ""
        ' adr "I" initializes every controller; any other value names one controller, and the
        ' number after its first dot is the controller address.
        Add_List("I_Init Function Started")
        de = False

        'read utag
        tz_check = utag()
        tz_check = 0.0

        'get fresh settings for badge & re-issue length
        Badge_Length = Val("0" & OS.Read_Config("General", "Badge_Length"))
        If Badge_Length = 0 Then Badge_Length = 6   'not have diag value of 0
        Reissue_Length = Val("0" & OS.Read_Config("General", "Reissue_Length"))
        If Reissue_Length = 0 Then Reissue_Length = 1   'not have diag value of 0
        Add_List("Badge Length: " & Badge_Length)
        Add_List("Re-issue Length:  " & Reissue_Length)

        If adr = "I" Then
            For loopcount = 0 To 254
                PollDriver(loopcount) = 0
            Next
        Else
            'driver reset only: set the controller poll value to 0 so it tries to sync again
            loopcount = InStr(adr, ".")
            loopcount = Val("0" & Mid(adr, loopcount + 1))
            PollDriver(CInt(loopcount)) = 0
        End If

        de = True

        ' Both modes feed the same loop below: the database path walks recordset rows, and
        ' stand-alone mode walks addresses x through y, which is 0 to 254 for "I" or the single
        ' given address.
        If StandAlone_Mode = 0 Then
            rth = New ADODB.Recordset
            rth.ActiveConnection = DB_Hardware
            rth.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rth.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rth.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            If adr = "I" Then
                rth.Open(OS.TSQL("select * from controllers where driver_id = " & Driver_ID & _
                " order by controller_address"))
            Else
                ' Single quotes are doubled so the address stays inside the SQL string literal.
                rth.Open(OS.TSQL("select * from controllers where driver_id = " & Driver_ID & " and address = '" & Replace(adr, "'", "''") & "'"))

            End If
        Else  'stand alone mode reads the ini settings
            If adr = "I" Then
                x = 0
                y = 254
                loopcount = 0
            Else
                x = InStr(adr, ".")
                x = CShort(Mid(adr, x + 1))
                y = x
                loopcount = CInt(x)
            End If
        End If
        gbl_errnum = 0
        Do While True
            If StandAlone_Mode = 0 Then
                ' Checking EOF at the top of the loop ends it at once when the query returns no
                ' rows.
                If rth.EOF Then Exit Do
                ' If db_err_proc reports a database error, the recordset is closed and
                ' initialization stops before any further controllers are read.
                If db_err_proc() Then rth.Close() : Exit Sub
                x = Val("0" & rth.Fields("poll").Value)
                loopcount = Val("0" & rth.Fields("controller_address").Value)
            Else    'stand alone mode use inis
                ' In stand-alone mode the loop ends once loopcount passes the last address y.
                If loopcount > y Then Exit Do
                x = Val("0" & OS.Read_Config("Controller_" & Driver_ID & "." & loopcount, "Poll"))

            End If

            ' Only controllers whose Poll value is 1 are set up; any other value leaves their
            ' PollDriver entry at the 0 set above.
            If x = 1 Then
                Add_List("Turn POLLING ON for " & loopcount)
                ' Max_Events is a single shared value, so after the loop it holds the setting of
                ' the last polled controller, or 5000 if that was blank or 0.
                Max_Events = Val("0" & Init_Field(rth, loopcount, "max_events"))
                If Max_Events = 0 Then Max_Events = 5000
                card_format = "" & Val("0" & Init_Field(rth, loopcount, "physical_address"))
                PollDriver(CInt(loopcount)) = 1 '1 = turn on polling
                temp_module = "" & Val("0" & Init_Field(rth, loopcount, "Connection_Type"))
                temp_password = "" & Init_Field(rth, loopcount, "password")
                If Trim(temp_password) = "" Then temp_password = "password"

                temp_baud = "" & Val("0" & Init_Field(rth, loopcount, "baud_rate"))
                temp_d = "" & Val("0" & Init_Field(rth, loopcount, "Poll_Delay"))
                temp_d = "5000"
                temp_r = "" & Val("0" & Init_Field(rth, loopcount, "retry_count"))
                ' Each Card_Format field is read as "host:port"; element 0 becomes the IP and
                ' element 1 the port of endpoint 1 to 4. A value without a colon makes index 1
                ' raise an error, and the handler reports it and resumes at the next line.
                temp_format = "" & Init_Field(rth, loopcount, "Card_Format1")
                ff_option = Split(temp_format, ":")
                temp_format = ff_option(0)
                temp_baud = ff_option(1)
                Controller(loopcount).IP1 = temp_format
                Controller(loopcount).Port1 = temp_baud
                temp_format = "" & Init_Field(rth, loopcount, "Card_Format2")
                ff_option = Split(temp_format, ":")
                temp_format = ff_option(0)
                temp_baud = ff_option(1)
                Controller(loopcount).IP2 = temp_format
                Controller(loopcount).Port2 = temp_baud
                temp_format = "" & Init_Field(rth, loopcount, "Card_Format3")
                ff_option = Split(temp_format, ":")
                temp_format = ff_option(0)
                temp_baud = ff_option(1)
                Controller(loopcount).IP3 = temp_format
                Controller(loopcount).Port3 = temp_baud
                temp_format = "" & Init_Field(rth, loopcount, "Card_Format4")
                ff_option = Split(temp_format, ":")
                temp_format = ff_option(0)
                temp_baud = ff_option(1)
                Controller(loopcount).IP4 = temp_format
                Controller(loopcount).Port4 = temp_baud
                temp_channel = "" & Val("0" & Init_Field(rth, loopcount, "channel"))
                temp_type = "" & Init_Field(rth, loopcount, "model")
                ' At this point temp_format and temp_baud still hold the Card_Format4 values, so
                ' the log shows the fourth endpoint.
                Add_List("Controller " & loopcount & " has IP " & temp_format & ":" & temp_baud)
                ' The arguments go in the order hosts 3, 4, 1, 2, then ports 3, 4, 1, 2, then the
                ' address; reordering them changes which endpoint AddController receives in each
                ' position.
                VELDADEXInterface.VELDADEXManager.Instance.AddController(Controller(loopcount).IP3, Controller(loopcount).IP4,
                    Controller(loopcount).IP1, Controller(loopcount).IP2, Controller(loopcount).Port3, Controller(loopcount).Port4,
                                                                Controller(loopcount).Port1, Controller(loopcount).Port2, loopcount)
                ' The stored model is "Veldadex" whatever the model column held.
                temp_type = "Veldadex"

                Controller(loopcount).Serial_Num = ""
                Controller(loopcount).Firmware_Version = ""
                Controller(loopcount).StatusTimer = 0
                Controller(loopcount).Num_Users = 0
                Controller(loopcount).Model = temp_type
                Controller(loopcount).Polly = 3

            End If
            gbl_errnum = 0

            If StandAlone_Mode = 0 Then
                rth.MoveNext()
                ' This EOF test after MoveNext ends the loop as soon as the last row has been
                ' handled.
                If rth.EOF Then Exit Do
            Else
                loopcount = loopcount + 1
            End If
        Loop

        If StandAlone_Mode = 0 Then
            If de Then rth.Close()
        End If

        Exit Sub

err_I_Init:
        errName = "err_I_Init"
        show_err("I_Init:  " & Err.Description)
        ' Error 91 (object variable not set) ends the routine. Any other error is reported and
        ' execution resumes at the statement after the one that failed, so the remaining
        ' controllers are still processed.
        If Err.Number = 91 Then
            Exit Sub
        End If

        Resume Next

    End Sub

    ' A controllers field for i_Init: from the row in rth, or in stand-alone mode from the key of the
    ' same name in the ini section "Controller_" & Driver_ID & "." & n, where Poll is read too.
    Private Function Init_Field(ByVal rth As ADODB.Recordset, ByVal n As UInteger, ByVal key As String) As Object
        If StandAlone_Mode = 0 Then Return rth.Fields(key).Value
        Return OS.Read_Config("Controller_" & Driver_ID & "." & n, key)
    End Function

    ''' <summary>
    ''' Checks slots 1 to 10 of section s in camera&lt;Driver_ID&gt;.ini under RemotePath and sends
    ''' one video command per slot that has both a monitor and a camera. The protocol may be blank
    ''' and is passed on as read.
    ''' </summary>
    Public Sub Trigger_Camera(ByRef s As String)

        Dim cam, mon As String
        Dim prot As String
        Dim x As Short
        mon = ""
        cam = ""
        prot = ""
        For x = 1 To 10
            mon = OS.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Monitor" & x)
            cam = OS.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Camera" & x)
            prot = OS.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Protocol" & x)
            If cam <> "" And mon <> "" Then
                If OS.Display_MCS Then
                    Add_List("CCTV Command: cam=" & cam & " mon=" & mon & " protocol=" & prot & "")
                End If
                Call PEL.send_vid_cmd(1, "" & mon, "" & cam, "" & prot)
            End If
        Next
        Exit Sub
    End Sub


    ''' <summary>
    ''' Writes the status lines for controller cc into the file "\Status\Controller" plus the
    ''' three-digit address; cc 7 gives "Controller007".
    ''' </summary>
    Public Sub Scrn_Controller(ByVal cc As UInteger)
        'updates the status->controllers lists for each controller
        Dim driver_comm, online_comm, card_line As String
        Dim port_num, port_name As String
        Dim status_temp, temp_p1, locks As String
        Dim machine_type As String
        Dim sub_option As Short
        Dim temp_1, temp_3 As String

        Dim k As Short
        Dim DT_line As String

        On Error GoTo err_scrn_Controller
        card_line = ""
        driver_comm = ""
        online_comm = ""
        temp_1 = ""
        machine_type = ""
        port_num = ""
        temp_p1 = ""
        locks = ""
        status_temp = ""
        temp_3 = ""
        sub_option = 0

        ' The date/time line combines the controller's DateTime and Status with a fixed trailing
        ' "0".
        DT_line = Controller(cc).DateTime & "   " & CStr(Controller(cc).Status) & "   0"

        'MCS Tab
        For k = 0 To 1
            ' port_name is kept for the error message, so an error after this loop reports
            ' "Stat_Cntrl: 1".
            port_name = "Stat_Cntrl: " & k

            card_line = ""
            Select Case k
                Case 0
                    temp_p1 = "12103   1 "
                    card_line = "I-" & Controller(cc).Inputs & "   O-" & Controller(cc).Outputs
                Case 1
                    temp_p1 = " 1453   1 "
                    port_num = ""
                    card_line = ""
                    card_line = "I-" & Controller(cc).Sensors & "   O-" & Controller(cc).Doors
                    card_line = card_line & "   R-" & Controller(cc).DoorVerify(1) & Controller(cc).DoorVerify(2)
                    card_line = card_line & "   T-" & Controller(cc).DoorTime
            End Select

            If temp_p1 <> "" Then
                card_line = temp_p1 & card_line
            Else
                card_line = ""
            End If
            ' Right("0" & k, 2) pads the index, so the lines start "00" and "01".
            Write_Info("Status_Controllers", "Sub_Status" & k, Right("0" & k, 2) & card_line, "\Status\Controller" & Right("000" & cc, 3))
        Next
        ' While SCP_Que is above zero, the user-count line shows "Processing..." instead of a
        ' count.
        If Controller(cc).SCP_Que > 0 Then
            Write_Info("Status_Controllers", "crd_info", "100   Processing...", "\Status\Controller" & Right("000" & cc, 3))
        Else
            ' Text containing "Load", or an empty value, is shown unchanged. Otherwise the count
            ' is formatted with thousands separators; for example, "12345" becomes "12,345 of
            ' 30,000".
            If InStr(Controller(cc).Num_Users, "Load") Or Controller(cc).Num_Users = "" Then
                Write_Info("Status_Controllers", "crd_info", "100   " & Controller(cc).Num_Users, "\Status\Controller" & Right("000" & cc, 3))
            Else
                Write_Info("Status_Controllers", "crd_info", "100   " & Format(Val("0" & Controller(cc).Num_Users), "#,###") & " of 30,000", "\Status\Controller" & Right("000" & cc, 3))
            End If

        End If
        'make sure that the other info is uptodate if a screen reload occurs
        Write_Info("Status_Controllers", "DT_Info", DT_line, "\Status\Controller" & Right("000" & cc, 3))
        Write_Info("Status_Controllers", "Serial_Num", Controller(cc).Serial_Num, "\Status\Controller" & Right("000" & cc, 3))
        Write_Info("Status_Controllers", "Comm_Info", "Port=1   Baud Rate=0   SCP Queue=", "\Status\Controller" & Right("000" & cc, 3))
        Write_Info("Status_Controllers", "Ver_Info", "Firmware:" & Controller(cc).Firmware_Version & "   Hardware:" & Controller(cc).Firmware_Version, "\Status\Controller" & Right("000" & cc, 3))
        ' Write_Status for this controller is set to 0 only after all of its status lines have
        ' been written.
        Write_Status(cc) = 0
        Exit Sub

err_scrn_Controller:
        ' Resume Next lets the remaining status lines be written after an error.
        errName = "err_Scrn_Controller"
        show_err("scrn_Controller:  (" & port_name & ") " & Err.Description)
        Resume Next
    End Sub
    Public Sub Shutdown()
        'disconnect from the panels, log the stop, clean up folders and stop the service
        Dim c2 As UInteger
        Dim tag As Integer
        Dim p, om As String
        On Error GoTo err_MDIForm_Unload
        p = ""
        om = ""
        'disconnect all panels
        For c2 = 0 To 254
            If Controller(c2).Status = 1 Then
                VELDADEXInterface.VELDADEXManager.Instance.RemoveController(c2)
                p = "" : om = ""    'error or omitted
            End If    'status=1
        Next c2
        VELDADEXInterface.VELDADEXManager.Instance.Stop()
        'log that the driver has stopped
        tag = Driver_ID
        ' The stop event HS002 is logged with the driver number as its tag, and its log type is
        ' looked up from the event descriptions.
        Call I_logevent("0", "" & tag, "HS002", "", Val("0" & m_data.r_event_desc("HS002", "Log_Type")), "")
        Set_ConneX(0)
        'OFFLINE baseDir cleanup
        If Dir(LocalPath & "\Status\*.*", FileAttribute.Normal) <> "" Then Kill(LocalPath & "\Status\*.*")
        If Dir(LocalPath & "\Commands\*.*", FileAttribute.Normal) <> "" Then Kill(LocalPath & "\Commands\*.*")
        If Dir(LocalPath & "\CBuffer\*.*", FileAttribute.Normal) <> "" Then Kill(LocalPath & "\CBuffer\*.*")
        'reset some global arrays to conserve ram
        ReDim TimeY(0), TimeL(0), ava_ram(0), tot_ram(0), hw_ver(0), sw_ver(0)
        ReDim LastCardy(0), cardy(0), Bio1Cardy(0), Bio2Cardy(0)
        ReDim OS.Macro_Done(0), OS.Time_Reset(0), OS.Elevator_Reset(0)
        ' Utag_Counter is written to the system settings so the counter survives the restart.
        OS.IS2_Lib.WRITEsys2("OS", "UTAG", Utag_Counter)  'save the user tag number
        Shutdown_Flag = True
        'stop the driver service
        Shell("net stop 21000", AppWinStyle.MinimizedFocus)
        Exit Sub

' Because of Resume Next, each later shutdown step is still attempted when an earlier one fails.
err_MDIForm_Unload:
        errName = "err_MDIForm_Unload"
        show_err("Shutdown:  " & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes the driver's clock line and version line into "\Status\Driver"; cc is not used.
    ''' </summary>
    Public Sub Scrn_Driver(ByVal cc As Short)
        On Error GoTo Err_Label

        Dim temp, temp_dt As String
        GMT = Get_GMT()
        ' When ZULU_Time is nonzero, GMT seconds are subtracted from the local time. For example,
        ' GMT = -18000 shows local time plus five hours, and the offset column reads -5.
        If ZULU_Time = 0 Then
            temp_dt = Now.ToString("MM/dd/yyyy") & "   " & Now.ToString("HH:mm:ss") & "   " & GMT / 3600
        Else
            temp_dt = DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy") & "   " & DateAdd(DateInterval.Second, -GMT, Now).ToString("HH:mm:ss") & "   " & GMT / 3600
        End If

        Write_Info("Status_Drivers", "DT_Info", temp_dt, "\Status\Driver")

        'make sure that the other info is up to date if a screen reload occurs
        temp = "Driver:" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & "   DLL:" & dll_ver
        Write_Info("Status_Drivers", "Version", temp, "\Status\Driver")

        Exit Sub

Err_Label:
        errName = "err_scrn_driver"
        show_err("scrn_Driver:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes msg as one line into a command file in p\Commands. Under On Error Resume Next, any
    ''' failing step is skipped without a report.
    ''' </summary>
    Public Sub Send_Driver_Cmd(ByVal p As String, ByVal msg As String, ByVal c As Short, Optional ByRef ext As String = "")
        On Error Resume Next
        Dim fnum As Short, file_name As String
        Dim temp1 As String = ""
        fnum = FreeFile()
        Dim clockZ As Integer = utag()
        ' ext is ByRef, so the caller sees the change. Example: ext "" with c = 5 gives "005", and
        ' ext "AB" with c = 5 gives "AB0", because the result is cut to three characters.
        ext = Left(ext & Right("000" & c, 3), 3)    'max extension length = 3
        ' The file name is Driver_Num followed by the value from utag, so each call's name depends
        ' on what utag returns.
        file_name = Driver_Num & clockZ & "." & ext
        FileOpen(fnum, p & "\Commands\" & file_name, OpenMode.Output)
        PrintLine(fnum, msg)
        FileClose(fnum)
        FileCopy(p & "\" & file_name, p & "\Commands\" & file_name)
        Kill(p & "\" & file_name)
    End Sub
End Module
