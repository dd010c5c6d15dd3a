' Initialises a Bosch controller driver, reports controller and driver state, and shuts the driver
' down. i_Init loads settings for every controller or for one address, from the Controllers table
' or, in stand-alone mode, from configuration sections. It then registers each polled controller
' with BoschManager and resets its runtime fields. Scrn_Controller and Scrn_Driver publish status
' strings through IS2_Lib.Update_State. Shutdown stops the manager, marks the driver offline,
' clears the working folders and ends the process.
Option Strict Off
Option Explicit On
Imports DalteDor
Imports IS2000_Library.LibFunctions
Imports IS2000Common.BaseClass

Partial Module m_cnr
    Sub Refresh_Server_IP()
        Dim s As String

        ' Prefixing "0" before Val turns a blank or missing setting into 0, so an unset port falls
        ' through to the default of 5371.
        s = IS2_Lib.Read_Data("Global_Settings", 1, "WebIP")
        If s <> Web_IP Then Web_IP = s

        s = IS2_Lib.Read_Data("Global_Settings", 1, "SDK_Port")
        If Val("0" & s) <> SDK_Port Then
            SDK_Port = Val("0" & s)
        End If
        If SDK_Port = 0 Then SDK_Port = 5371
    End Sub

    ''' <summary>
    ''' adr is either "I", meaning every controller of this driver, or an address such as "3.12",
    ''' where the text after the first dot is the port. For "3.12", InStr returns 2, Mid takes "12",
    ''' and only PollDriver(12) is cleared.
    ''' </summary>
    Sub i_Init(adr As String)

        Dim rw As ADODB.Recordset
        Dim max_p As Short
        Dim first_p As Short
        Dim PHY As Short
        Dim CN As String

        On Error GoTo err_I_Init

        Dim db_open As Boolean
        Dim P1 As Short
        Dim R1 As String
        Dim baud As String = ""
        Dim IP As String = ""
        Dim port_num As UInteger
        Dim pw_ As String = ""
        Dim pdly As String = ""
        Dim rqc As String = ""
        Dim mdl As String = ""

        Add_List("I_Init Function Started")

        db_open = False

        ' A zero or blank badge length defaults to 6, and a zero or blank re-issue length defaults
        ' to 1.
        Badge_Length = CByte(Val("0" & Read_Config("General", "Badge_Length")))
        If Badge_Length = 0 Then Badge_Length = 6
        Reissue_Length = CByte(Val("0" & Read_Config("General", "Reissue_Length")))
        If Reissue_Length = 0 Then Reissue_Length = 1
        Add_List("Badge Length: " & Badge_Length)
        Add_List("Re-issue Length:  " & Reissue_Length)
        If adr = "I" Then
            For Port_Num = 0 To 254
                PollDriver(Port_Num) = 0
            Next
        Else
            Port_Num = InStr(adr, ".")
            Port_Num = Val("0" & Mid(adr, Port_Num + 1))
            PollDriver(Port_Num) = 0
        End If
        db_open = True

        ' In database mode the recordset drives the loop. In stand-alone mode the loop counts
        ' ports from first_p up to max_p, which is 0–254 for "I" or just the single requested
        ' port.
        If StandAlone_Mode = 0 Then
            rw = New ADODB.Recordset
            rw.ActiveConnection = DB_Hardware
            rw.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rw.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rw.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If adr = "I" Then
                rw.Open(IS2_Lib.TSQL("select * from controllers where driver_id = " & Driver_ID & " order by controller_address"))
            Else
                ' A single controller is matched on its full address text. Single quotes are
                ' doubled so the value stays inside the SQL literal.
                rw.Open(IS2_Lib.TSQL("select * from controllers where driver_id = " & Driver_ID & " and address = '" & Replace(adr, "'", "''") & "'"))
            End If
        Else
            If adr = "I" Then
                first_p = 0
                max_p = 254
                Port_Num = 0
            Else
                first_p = InStr(adr, ".")
                first_p = CShort(Mid(adr, first_p + 1))
                max_p = first_p
                Port_Num = first_p
            End If
        End If

        gbl_errnum = 0

        Call Refresh_Server_IP()
        Do
            If StandAlone_Mode = 0 Then
                If rw.EOF Then Exit Do
                ' If db_err_proc reports a database error, the recordset is closed and
                ' initialisation stops early.
                If db_err_proc() Then
                    rw.Close()
                    Exit Sub
                End If
                P1 = Val("0" & rw.Fields("poll").Value)
                Port_Num = Val("0" & rw.Fields("controller_address").Value)
            Else
                If Port_Num > max_p Then Exit Do
                P1 = Val("0" & Read_Config("Controller_" & Driver_ID & "." & Port_Num, "Poll"))
            End If

            ' Only controllers whose poll flag equals 1 are set up. The others keep PollDriver at
            ' 0 and are skipped.
            If P1 = 1 Then
                Add_List("Turn POLLING ON for " & Port_Num)

                If StandAlone_Mode = 0 Then
                    Max_Events = Val("0" & rw.Fields("max_events").Value)
                    If Max_Events = 0 Then Max_Events = 5000
                    PHY = Val("0" & rw.Fields("physical_address").Value) & ""
                    PollDriver(Port_Num) = 1
                    R1 = Val("0" & rw.Fields("Connection_Type").Value)
                    pw_ = "" & rw.Fields("password").Value
                    ' A blank password falls back to "Bosch_Auto". Missing numeric fields read as
                    ' 0, and a Max_Events of 0 becomes 5000.
                    If LTrim(RTrim(pw_)) = "" Then
                        pw_ = "Bosch_Auto"
                    End If
                    baud = Val("0" & rw.Fields("baud_rate").Value) & ""
                    pdly = Val("0" & rw.Fields("Poll_Delay").Value)
                    rqc = Val("0" & rw.Fields("retry_count").Value)
                    ' The controller's network address comes from the EC_1_Name column or config
                    ' key.
                    IP = "" & rw.Fields("EC_1_Name").Value
                    CN = Val("0" & rw.Fields("channel").Value)
                    mdl = "" & rw.Fields("model").Value
                Else
                    Max_Events = Val("0" & Read_Config("Controller_" & Driver_ID & "." & Port_Num, "Max_Events"))
                    If Max_Events = 0 Then Max_Events = 5000
                    PHY = Val("0" & Read_Config("Controller_" & Driver_ID & "." & Port_Num, "Physical_Address"))
                    PollDriver(Port_Num) = 1
                    R1 = Val("0" & Read_Config("Controller_" & Driver_ID & "." & Port_Num, "Connection_Type"))
                    pw_ = (Read_Config("Controller_" & Driver_ID & "." & Port_Num, "Password")) & ""
                    If Trim(pw_) = "" Then
                        pw_ = "Bosch_Auto"
                    End If
                    baud = (Val("0" & Read_Config("Controller_" & Driver_ID & "." & Port_Num, "Baud_Rate"))) & ""
                    pdly = Val("0" & Read_Config("Controller_" & Driver_ID & "." & Port_Num, "Poll_Delay"))
                    rqc = Val("0" & Read_Config("Controller_" & Driver_ID & "." & Port_Num, "Retry_Count"))
                    IP = (Read_Config("Controller_" & Driver_ID & "." & Port_Num, "EC_1_Name")) & ""
                    CN = Val("0" & Read_Config("Controller_" & Driver_ID & "." & Port_Num, "Channel"))
                    mdl = Read_Config("Controller_" & Driver_ID & "." & Port_Num, "Model")
                End If

                Add_List("Controller " & Port_Num & " has IP " & IP & ":" & baud)
                Controller(Port_Num).IP = IP

                ' A baud value of 0 is replaced with 7700 before AddController receives it as the
                ' connection's second parameter.
                If CDbl(baud) = 0 Then baud = 7700
                BoschManager.Instance.AddController(Port_Num, Controller(Port_Num).IP, baud, pw_)
                ' The model stored on the controller is fixed to "B Series" and replaces the value
                ' read above.
                mdl = "B Series"

                Controller(Port_Num).Serial_Num = ""
                Controller(Port_Num).Firmware_Version = ""
                Controller(Port_Num).IP = IP
                Controller(Port_Num).StatusTimer = 0
                Controller(Port_Num).Num_Users = 0
                Controller(Port_Num).Model = mdl

                Controller(Port_Num).Polly = 3
            End If

            gbl_errnum = 0
            If StandAlone_Mode = 0 Then
                rw.MoveNext()
                If rw.EOF Then Exit Do
            Else
                ' Stand-alone mode advances by port number. The top-of-loop check against max_p
                ' ends a single-port run after one pass.
                Port_Num = Port_Num + 1
                If Port_Num > 254 Then Exit Do
            End If
        Loop

        If StandAlone_Mode = 0 Then
            If db_open Then rw.Close()
        End If
        Exit Sub

err_I_Init:
        errName = "err_I_Init"

        Call show_err("I_Init:  " & Err.Description)
        ' Error 91, object variable not set, ends initialisation. Any other error is logged and
        ' execution continues at the next statement.
        If Err.Number = 91 Then Exit Sub
        Resume Next


    End Sub
    ''' <summary>
    ''' Reads up to ten Monitor/Camera/Protocol triples from section s of
    ''' camera&lt;Driver_ID&gt;.ini. It sends a video command for each numbered pair in which both
    ''' camera and monitor are set, while the protocol may be blank.
    ''' </summary>
    Sub Trigger_Camera(ByRef s As String)

        On Error Resume Next

        Dim bc As Short
        Dim dd As String = ""
        Dim da As String = ""
        Dim pro As String = ""

        For bc = 1 To 10
            dd = IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Monitor" & bc, False)
            da = IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Camera" & bc, False)
            pro = IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Protocol" & bc, False)

            If da <> "" And dd <> "" Then
                If Display_MCS = True Then Add_List(("CCTV Command: cam=" & da & " mon=" & dd & " protocol=" & pro) & "")
                send_vid_cmd(1, dd & "", da & "", pro & "")
            End If
        Next
    End Sub
    Sub Scrn_Controller(cnr As Integer)

        On Error GoTo ERR_scrn_controller

        Dim ioc As Integer

        ioc = cnr
        ' Publishes the state as "<status>|<DateTime>" under the key "<Driver_ID>.<cnr>". It also
        ' stores the controller's queue count in the matching Controllers row.
        IS2_Lib.Update_State((CInt(Controller(ioc).Status) & "|" & Controller(ioc).DateTime), Driver_ID & "." & ioc)
        DB_Hardware.Execute(IS2_Lib.TSQL("Update Controllers set [Queue]=" & Controller(ioc).SCP_Que & " where address ='" & Driver_ID & "." & ioc & "'"))
        Exit Sub

ERR_scrn_controller:
        errName = "ERR_scrn_controller"
        Call show_err(Err.Description)
        Resume Next

    End Sub
    Sub Shutdown()

        On Error GoTo err_MDIForm_Unload

        Dim jjj As Integer

        ' This loop checks each controller's status but takes no action on it.
        For jjj = 0 To 254
            If Controller(jjj).Status = 1 Then
            End If
        Next

        CType(BoschManager.Instance, Manager).[Stop]()

        ' Shutdown_Flag is set after the manager has stopped. The HS002 event is then logged with
        ' the log type found in that event's description.
        Shutdown_Flag = True

        F_logevent("0", Driver_ID & "", "HS002", "", Val("0" & r_event_desc("HS002", "Log_Type")))
        DB_Hardware.Execute(IS2_Lib.TSQL("update [drivers] set status=0 where driver_id =" & Driver_ID))


        Call Set_ConneX(0)

        ' The Dir check keeps Kill from raising an error when a folder has no files.
        If Dir(LocalPath & "\Status\*.*", vbNormal) <> "" Then Kill(LocalPath & "\Status\*.*")
        If Dir(LocalPath & "\Commands\*.*", vbNormal) <> "" Then Kill(LocalPath & "\Commands\*.*")
        If Dir(LocalPath & "\CBuffer\*.*", vbNormal) <> "" Then Kill(LocalPath & "\CBuffer\*.*")

        ' The per-controller arrays are shrunk before End terminates the whole process.
        ReDim hw_ver(0)
        ReDim Macro_Done(0)
        ReDim Time_Reset(0)
        ReDim Elevator_Reset(0)
        End

        Exit Sub

err_MDIForm_Unload:
        errName = "err_MDIForm_Unload"
        Call show_err("Shutdown:  " & Err.Description) : Resume Next
    End Sub
    Sub Scrn_Driver(cc As Short)

        On Error GoTo err_scrn_driver

        Dim dt2 As String

        GMT = Get_GMT()
        ' When ZULU_Time is non-zero, GMT seconds are subtracted from local time. For example,
        ' with GMT = 3600, a local time of 10:00:00 is reported as 09:00:00.
        If ZULU_Time = 0 Then
            dt2 = Now.ToString("yyyy-MM-dd") & " " & Now.ToString("HH:mm:ss")
        Else
            dt2 = DateAdd(DateInterval.Second, -GMT, Now).ToString("yyyy-MM-dd") & " " & DateAdd(DateInterval.Second, -GMT, Now).ToString("HH:mm:ss")
        End If
        ' A leading "1" marks the driver as running in the status published under its Driver_ID.
        IS2_Lib.Update_State("1|" & dt2, Driver_ID & "")
        Exit Sub

err_scrn_driver:
        errName = "err_scrn_driver"
        Call show_err("scrn_Driver:  " & Err.Description)
        Resume Next

    End Sub
    Sub Send_Driver_Cmd(p As String, msg As String, c As Short, Optional ByRef ext As String = "")

        On Error Resume Next

        Dim t As Integer
        Dim i As Short

        i = FreeFile()
        t = utag()

        ' The extension is three characters: any ext prefix, then c padded to three digits, cut to
        ' three. For example, ext "" and c 7 give "007", while ext "A" and c 7 give "A00".
        ext = Left(ext & Right("000" & c, 3), 3)

        ' The file name joins Driver_Num with a value from utag, so the base name changes between
        ' calls.
        Dim ss As String = Driver_Num & t & "." & ext
        FileOpen(i, p & "\Commands\" & ss, OpenMode.Output)
        PrintLine(i, msg)
        FileClose(i)
        FileCopy(p & "\" & ss, p & "\Commands\" & ss)
        Kill(p & "\" & ss)

    End Sub
End Module
