' Initializes the DMP driver's controllers from the hardware database or, in StandAlone_Mode, from
' per-controller config entries, registering each polled controller with DMPManager and filling
' the shared Controller and PollDriver arrays. The other routines reuse that shared state: status
' writers turn Controller entries and driver timing into status files, and Shutdown removes the
' controllers, stops the manager, closes connections through Set_ConneX and deletes the work
' folders. Set_ConneX(1) must have opened DB_Hardware before i_Init or DoorCount query it.
' Commands and camera triggers go out through files and INI lookups keyed by Driver_ID.
Imports ADODB

Partial Module m_cnr

    ''' <summary>
    '''  Loads into the array Controller a controller record
    ''' </summary>
    ''' <param name="adr">(I) Address of the controller in question.  If adr = "I" then all controllers records are loaded.</param>
    ''' <remarks>Adapted from SR3000 driver controller.bas function I_Init  
    ''' Initializes SCP Connections</remarks>
    Public Sub i_Init(ByVal adr As String)

        ' Any error jumps to err_I_Init, which logs it and, except for error 91, resumes at the
        ' next statement, so one bad field leaves that setting unchanged instead of stopping
        ' initialization.
        On Error GoTo err_I_Init

        Dim rst1 As ADODB.Recordset
        Dim tmpsts, adr1 As String
        Dim type As String = ""
        Dim i2, i3, b2, s As String
        Dim txt1, txt2 As String
        Dim txt3, txt4 As String
        Dim txt6, txt7 As String
        Dim txt10, txt11 As String
        Dim txt12, txt13 As String
        Dim txt14, txt15 As String
        Dim Temp4 As String
        Dim chk1, chk2 As Short
        Dim tmpctl As UInt32
        Dim tempctl3 As UInt32
        Dim nopoll As Short
        Dim pword As String = ""
        Dim tmax_evts As Double
        Dim i5 As String = ""
        Dim temp_str As String = ""
        Dim tmp_ip As String
        Dim i6 As String = ""
        Dim i7 As String = ""
        Dim e_addr As Short

        Add_List("I_Init Function Started")

        Dim dial As Boolean = False
        tmax_evts = 0

        ' Only the targeted PollDriver flags are cleared. The number after the first dot is the
        ' controller number: "3.12" gives InStr 2, Mid "12", so tmpctl = 12. With no dot the whole
        ' string is used.
        If adr = "I" Then
            For tmpctl = 0 To 254
                PollDriver(tmpctl) = 0
            Next
        Else
            tmpctl = InStr(adr, ".")
            tmpctl = Val("0" & Mid(adr, tmpctl + 1))
            PollDriver(tmpctl) = 0
        End If

        dial = True
        ' Controller settings come either from a recordset on the controllers table or from
        ' Read_Config sections named "Controller_<Driver_ID>.<n>".
        If StandAlone_Mode = 0 Then
            ' Not StandAlone mode.  Get data from database
            rst1 = New ADODB.Recordset
            rst1.ActiveConnection = DB_Hardware
            rst1.CursorType = CursorTypeEnum.adOpenForwardOnly
            rst1.LockType = LockTypeEnum.adLockOptimistic
            rst1.CursorLocation = CursorLocationEnum.adUseClientBatch
            ' With "I", every controller row for this driver is read in controller_address order.
            ' Otherwise one row is read, matched on the full address with single quotes doubled.
            If adr = "I" Then
                rst1.Open(OS.IS2_Lib.TSQL("select * from controllers where driver_id = " & Driver_ID &
                    " order by controller_address"))

            Else
                rst1.Open(OS.IS2_Lib.TSQL("select top 1 * from controllers where driver_id = " & Driver_ID &
                    " and address = '" & Replace(adr, "'", "''") & "'"))
            End If
        Else
            Dim s_addr As Short
            If adr = "I" Then
                s_addr = 0
                e_addr = 254
                tmpctl = 0
            Else
                ' In standalone mode the same dot rule picks a single number as both the start and
                ' the end, so only that controller is visited. With "I", addresses 0 to 254 are
                ' walked.
                s_addr = InStr(adr, ".")
                s_addr = Mid(adr, s_addr + 1)
                e_addr = s_addr
                tmpctl = s_addr
            End If
        End If

        gbl_errnum = 0

        ' Database mode ends at EOF. Standalone mode ends once tmpctl passes e_addr or 254.
        Do While True

            ' Loop for each controller
            If StandAlone_Mode = 0 Then
                If rst1.EOF Then Exit Do
                ' If db_err_proc reports a database error, the recordset is closed and
                ' initialization is abandoned for the remaining controllers.
                If db_err_proc() Then
                    rst1.Close()
                    Exit Sub
                End If
                nopoll = Val("0" & rst1.Fields("poll").Value)
                tmpctl = Val("0" & rst1.Fields("controller_address").Value)
            Else
                If tmpctl > e_addr Then Exit Do
                nopoll = Val("0" & Read_Config("Controller_" & Driver_ID & "." & tmpctl, "Poll"))
            End If

            ' Only a poll value of exactly 1 sets up the controller. Any other value leaves its
            ' PollDriver flag at 0 and skips it.
            If nopoll = 1 Then
                Add_List("Turn POLLING ON for " & tmpctl)

                If StandAlone_Mode = 0 Then
                    Max_Events = Val("0" & rst1.Fields("max_events").Value)
                    ' A missing or zero max_events falls back to 5000.
                    If Max_Events = 0 Then Max_Events = 5000
                    chk1 = Val("0" & rst1.Fields("physical_address").Value) & ""
                    PollDriver(tmpctl) = 1
                    pword = "" & rst1.Fields("password").Value

                    If LTrim(RTrim(pword)) = "" Or pword = "NULL" Then pword = ""
                    type = Val("0" & rst1.Fields("baud_rate").Value) & ""
                    txt10 = Val("0" & rst1.Fields("Poll_Delay").Value) & ""
                    txt10 = "5000"

                    txt7 = Val("0" & rst1.Fields("retry_count").Value) & ""
                    txt14 = "" & rst1.Fields("EC_1_Name").Value
                    tmpsts = Val("0" & rst1.Fields("channel").Value) & ""
                    i7 = "" & rst1.Fields("model").Value
                    tmp_ip = "" & rst1.Fields("ec_1_physical_address").Value
                Else
                    Max_Events = Val("0" & Read_Config("Controller_" & Driver_ID & "." & tmpctl, "Max_Events"))
                    If Max_Events = 0 Then Max_Events = 5000
                    chk1 = Val("0" & Read_Config("Controller_" & Driver_ID & "." & tmpctl, "Physical_Address"))
                    PollDriver(tmpctl) = 1
                    txt1 = Val("0" & Read_Config("Controller_" & Driver_ID & "." & tmpctl, "Connection_Type"))
                    pword = Read_Config("Controller_" & Driver_ID & "." & tmpctl, "Password") & ""
                    If Trim(pword) = "" Then
                    End If
                    type = Val("0" & Read_Config("Controller_" & Driver_ID & "." & tmpctl, "Baud_Rate")) & ""
                    txt10 = Val("0" & Read_Config("Controller_" & Driver_ID & "." & tmpctl, "Poll_Delay")) & ""
                    txt10 = "5000"
                    txt7 = Val("0" & Read_Config("Controller_" & Driver_ID & "." & tmpctl, "Retry_Count")) & ""
                    txt14 = Read_Config("Controller_" & Driver_ID & "." & tmpctl, "EC_1_Name") & ""
                    tmpsts = Val("0" & Read_Config("Controller_" & Driver_ID & "." & tmpctl, "Channel")) & ""
                    'Added in the model
                    i7 = Read_Config("Controller_" & Driver_ID & "." & tmpctl, "Model")
                End If

                Add_List("Controller " + CStr(tmpctl) + " has IP " + txt14 + ":" + type)
                Controller(tmpctl).IP = txt14

                ' The baud_rate value is logged after the IP with a colon and passed to
                ' AddController. A zero or missing value becomes 7700.
                If type = 0 Then
                    type = 7700
                End If

                ' The controller is registered with the DMP manager using its number, the IP taken
                ' from EC_1_Name, the type value, the ec_1_physical_address field (database mode
                ' only) and the password.
                DMPInterface.DMPManager.Instance.AddController(tmpctl, Controller(tmpctl).IP, type, tmp_ip, pword)

                i7 = "B Series"

                Controller(tmpctl).Serial_Num = ""
                Controller(tmpctl).Firmware_Version = ""
                Controller(tmpctl).IP = txt14
                Controller(tmpctl).StatusTimer = 0
                Controller(tmpctl).Num_Users = CStr(0)
                Controller(tmpctl).Model = i7

                Controller(tmpctl).Polly = 3
            End If

            gbl_errnum = 0


            ' Advancing happens at the bottom, so the top-of-loop EOF and range checks see the
            ' next controller.
            If StandAlone_Mode = 0 Then
                rst1.MoveNext()
                If rst1.EOF Then Exit Do
            Else
                tmpctl += 1
                If tmpctl > 254 Then Exit Do
            End If

        Loop


        If StandAlone_Mode = 0 Then
            If dial Then rst1.Close()
        End If


        Exit Sub

err_I_Init:
        errName = "err_I_Init"
        show_err("I_Init:  " & Err.Description)
        ' Error 91 (object variable not set) ends initialization. Every other error is logged and
        ' skipped.
        If Err.Number = 91 Then Exit Sub
        Resume Next      ' Ignore Errors

    End Sub

    ''' <summary>
    ''' Counts doors from every controllers row whose address starts with "&lt;Driver_ID&gt;.".
    ''' Dialect 2 counts as two doors and any other dialect as one, so three rows with dialects 0, 2
    ''' and 1 give 4.
    ''' </summary>
    Public Function DoorCount() As Integer

        ' Returns the number of registered Doors on this SCP

        On Error GoTo err_DoorCount

        Dim rst1 As ADODB.Recordset
        Dim dyn_type As Double
        Dim dc As Integer = 0

        rst1 = New ADODB.Recordset
        rst1.ActiveConnection = DB_Hardware
        rst1.CursorType = CursorTypeEnum.adOpenForwardOnly
        rst1.LockType = LockTypeEnum.adLockOptimistic
        rst1.CursorLocation = CursorLocationEnum.adUseClientBatch
        rst1.Open("select dialect,address from controllers where address like '" & Driver_ID & ".%'")

        gbl_errnum = 0
        Do While Not rst1.EOF
            ' A nonzero gbl_errnum set elsewhere stops the count early, returning the partial
            ' total.
            If gbl_errnum > 0 Then Exit Do

            dyn_type = Val("0" & rst1.Fields("dialect").Value)
            Select Case dyn_type
                Case 2  ' dynamic type E
                    dc += 2
                Case Else
                    dc += 1
            End Select
            rst1.MoveNext()
        Loop

        rst1.Close()

        DoorCount = dc

        Exit Function
err_DoorCount:
        show_err("DoorCount:  " & Err.Description)
        If Err.Number = 91 Then Exit Function
        Resume Next      ' Ignore Errors

    End Function


    ''' <summary>
    ''' Reads up to ten numbered Monitor/Camera/Protocol triples from section s of
    ''' camera&lt;Driver_ID&gt;.ini under RemotePath and sends one video command per complete pair.
    ''' Indexes with a blank entry are skipped rather than ending the loop.
    ''' </summary>
    Sub Trigger_Camera(ByRef s As String)

        ' Loads INI values of monitor and Camera and formats a CCTV command and 
        ' sends it over comlink

        On Error Resume Next

        Dim Monitor As String = ""
        Dim Camera As String = ""
        Dim protocol As String = ""
        Dim temp4 As Short

        temp4 = 1

        Do

            Monitor = OS.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Monitor" & temp4, False)
            Camera = OS.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Camera" & temp4, False)
            protocol = OS.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Protocol" & temp4, False)
            ' Both camera and monitor must be present. A blank protocol is still sent.
            If Camera <> "" And Monitor <> "" Then
                If Display_MCS Then Add_List("CCTV Command: cam=" & Camera & " mon=" & Monitor & " protocol=" & protocol & "")
                send_vid_cmd(1, Monitor & "", Camera & "", protocol & "")
            End If


            temp4 += 1
        Loop Until temp4 > 10

    End Sub


    ''' <summary>
    ''' Writes one controller's status values to its status file while it is online (Status = 1),
    ''' and otherwise deletes that file.
    ''' </summary>
    Public Sub Scrn_Controller(cnr As Integer)
        'Write status info to screen

        On Error GoTo ERR_scrn_controller

        Dim status(8) As String
        Dim tmstr As String
        Dim cnr_cc As Integer
        cnr_cc = cnr
        ReDim status(7)
        ' Status is padded to two digits, so Status 1 becomes "01", followed by date/time,
        ' firmware, queue and description joined with "|". Areas and doors share one value
        ' separated by ":".
        status(0) = Right("00" & Controller(cnr).Status, 2) & "|" & Controller(cnr).DateTime & "|" & Controller(cnr).Firmware_Version & "|" & Controller(cnr).SCP_Que & "|" & Controller(cnr).Description
        status(1) = "Controller " & cnr
        status(2) = Controller(cnr).Input_Status

        status(4) = Controller(cnr).Output_Status
        status(5) = Controller(cnr).Areas_Status & ":" & Controller(cnr).Door_Status
        ' Delete any residue status logs for scp if needed.
        If Controller(cnr).Status = 1 Then
            ' Write the current status into the status (interface) folder
            Write_Info("Status_Controllers", "Ver_Info", status(0), "\Status\Controller" & Right("000" & cnr_cc, 3))
            Write_Info("Status_Controllers", "ControllerName", status(1), "\Status\Controller" & Right("000" & cnr_cc, 3))
            Write_Info("Status_Controllers", "Inputs", status(2), "\Status\Controller" & Right("000" & cnr_cc, 3))
            Write_Info("Status_Controllers", "Outputs", status(4), "\Status\Controller" & Right("000" & cnr_cc, 3))
            Write_Info("Status_Controllers", "Areas", status(5), "\Status\Controller" & Right("000" & cnr_cc, 3))
        Else
            ' The file name uses a three-digit number, so cnr 7 maps to
            ' LocalPath\Status\controller007. Dir returns an empty string when no such file
            ' exists, which avoids calling Kill on a missing file.
            tmstr = Dir(LocalPath & "\Status\controller" & Right("000" & cnr_cc, 3))
            If Len(tmstr) <> 0 Then
                Kill(LocalPath & "\Status\controller" & Right("000" & cnr_cc, 3))
            End If
        End If

        Exit Sub

ERR_scrn_controller:
        errName = "ERR_scrn_controller"
        show_err(Err.Description)
        Resume Next ' Ignore Errors

    End Sub

    ''' <summary>
    ''' Every online controller is removed before the manager is stopped.
    ''' </summary>
    Public Sub Shutdown()

        'This sub is executed when the program closes and other actions besides unloading the
        'image from screen are required.  Includes logging the DRIVER OFF LINE event, closing
        'COMM ports and connections and any other closing activies added in future releases.
        On Error GoTo err_MDIForm_Unload

        Dim i, j As UInt32
        Dim pstr As String = ""
        Dim msg2 As String = ""

        'integration - need to close COMM's with controllers on this SCP
        For i = 0 To 254
            If Controller(i).Status = 1 Then
                DMPInterface.DMPManager.Instance.RemoveController(i)
                pstr = ""
                msg2 = ""
            End If
        Next i

        ' The manager is stopped after the removals and before the driver is marked offline.
        DMPInterface.DMPManager.Instance.Stop()

        Shutdown_Flag = True


        ' Logs the HS002 event for this driver, with its log type looked up through r_event_desc.
        Call F_logevent("0", "" & Driver_ID & "", "HS002", "", Val("0" & r_event_desc("HS002", "Log_Type")))

        ' This update must run before Set_ConneX(0) closes DB_Hardware.
        DB_Hardware.Execute(OS.IS2_Lib.TSQL("update [drivers] set status=0 where driver_id =" & Driver_ID))

        ' Closes both database connections, and only when not in StandAlone_Mode.
        Set_ConneX(0)

        ''''''''''''''''' DELETE STATUS Folder Files '''''''''''''''''''''''''''''''

        If Dir(LocalPath & "\Status\*.*", FileAttribute.Normal) <> "" Then
            Kill(LocalPath & "\Status\*.*")
        End If

        If Dir(LocalPath & "\Commands\*.*", FileAttribute.Normal) <> "" Then
            Kill(LocalPath & "\Commands\*.*")
        End If

        If Dir(LocalPath & "\CBuffer\*.*", FileAttribute.Normal) <> "" Then
            Kill(LocalPath & "\CBuffer\*.*")
        End If


        ' The per-controller arrays are shrunk to a single element. The following End then
        ' terminates the whole application.
        ReDim hw_ver(0)
        ReDim Macro_Done(0)
        ReDim Time_Reset(0)
        ReDim Elevator_Reset(0)

        End
        Exit Sub

err_MDIForm_Unload:
        errName = "err_MDIForm_Unload"
        show_err("Shutdown:  " & Err.Description)
        Resume Next      ' Ignore Errors

    End Sub


    ''' <summary>
    ''' Writes the driver's date/time line, online count and version string to the Status\Driver
    ''' file.
    ''' </summary>
    Public Sub Scrn_Driver(ByVal cc As Short)
        'Write status info to screen

        On Error GoTo err_scrn_driver

        Dim i2 As String = ""
        Dim tmstr As String = ""
        Dim tmp_text As String


        GMT = Get_GMT()

        ' If ZULU_Time = 1 set local "static" time to UTC GMT time in seconds (Not the DateTime.Now universal )
        If ZULU_Time = 0 Then
            ' The last field is the GMT offset in hours: with GMT = -18000 it shows -5.
            tmstr = Now.ToString("MM/dd/yyyy") & "   " & Now.ToString("HH:mm:ss") & "   " & GMT / 3600
        Else
            ' With ZULU_Time set, -GMT seconds are added to the local time; for GMT = -18000 that
            ' shifts the clock forward five hours.
            tmstr = DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy") & "   " & DateAdd(DateInterval.Second, -GMT, Now).ToString("HH:mm:ss") & "   " & GMT / 3600
        End If

        ' Online_Count is written only while Process_Online_Flag is False.
        If Process_Online_Flag = False Then
            Write_Info("Status_Drivers", "Online_Count", CStr(Online_Count) & "", "\Status\Driver")
        End If

        Write_Info("Status_Drivers", "DT_Info", tmstr, "\Status\Driver")

        ' The version string looks like "Driver:Major.Minor.Revision   DLL:<dll_ver>".
        tmp_text = "Driver:" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
        tmp_text += "   DLL:" & dll_ver

        Write_Info("Status_Drivers", "Version", tmp_text, "\Status\Driver")

        Exit Sub

err_scrn_driver:
        errName = "err_scrn_driver"
        show_err("scrn_Driver:  " & Err.Description)
        Resume Next ' ignore all errors

    End Sub


    ''' <summary>
    ''' Delivers a command as a file named from Driver_Num, a utag() value and a three-character
    ''' extension, written into p\Commands.
    ''' </summary>
    Public Sub Send_Driver_Cmd(ByVal p As String, ByVal msg As String, c As Short, Optional ByRef ext As String = "")

        On Error Resume Next
        ' this procedure will send control commands to the controller
        Dim filename2 As String
        Dim filehandle As Short
        Dim inputstr As String = ""

        filehandle = FreeFile() ' Get unused file number.
        Dim unq As Integer = utag()

        ' The caller's ext is overwritten because it is ByRef. With ext "" and c 5 it becomes
        ' "005". With ext "AB" it becomes "AB0", since only the first three characters are kept.
        ext = Left(ext & Right("000" & c, 3), 3)
        filename2 = Driver_Num & unq & "." & ext

        ' msg is written as a single line into the Commands folder.
        FileOpen(filehandle, p & "\Commands\" & filename2, OpenMode.Output)
        PrintLine(filehandle, msg)
        FileClose(filehandle)

        ' A same-named file is copied from p into Commands and then deleted from p. Because of On
        ' Error Resume Next, a failure in any step is not reported to the caller.
        FileCopy(p & "\" & filename2, p & "\Commands\" & filename2)
        Kill(p & "\" & filename2)
    End Sub


    ''' <summary>
    ''' Does nothing in StandAlone_Mode. beX = 1 opens DB_Access and DB_Hardware from the OS system
    ''' settings, and any other value closes both.
    ''' </summary>
    Public Sub Set_ConneX(ByVal beX As Short)

        '   This subroutine is used to open and close the data connections used by the various forms.
        '   Each time it is run with the beX parameter = 1 it will set up new connections.  If run 
        '   with beX = 0 it will close all connections.


        On Error GoTo err_setconn
        ' Data_Error is reset on every non-standalone call.
        If StandAlone_Mode = 0 Then
            Data_Error = False

            If beX = 1 Then
                DB_CNX.StrCnn = ""

                ' identify database source file
                DB_Access = New ADODB.Connection
                DB_CNX.Cnn_Access = IS2_Lib.ReadSys1("OS", "Cxn_Access_Control")
                DB_Access.Open(DB_CNX.Cnn_Access, DB_UserName, DB_Password)

                ' The application role is applied only when both SQL_AppRole and SQL_Server are 1.
                If SQL_AppRole = 1 And SQL_Server = 1 Then OS.IS2_Lib.AppRole_Set(DB_Access, DB_AppName, DB_AppPassword)

                ' identify database source file
                DB_Hardware = New ADODB.Connection
                DB_CNX.Cnn_Hardware = IS2_Lib.ReadSys1("OS", "Cxn_Hardware")
                DB_Hardware.Open(DB_CNX.Cnn_Hardware, DB_UserName, DB_Password)

                If SQL_AppRole = 1 And SQL_Server = 1 Then OS.IS2_Lib.AppRole_Set(DB_Hardware, DB_AppName, DB_AppPassword)

                ' Save the newly formed connection in the global CL_ACCESS variable so
                ' IS2 common functions can use the new connection.
                OS.IS2_Lib.Init_CXN("access", 1, 1)
                ' Registers the new access and hardware connections with the shared library after
                ' both are open.
                OS.IS2_Lib.Init_CXN("hardware", 1, 1)

            Else
                ' Closing assumes both connections were opened earlier. A failure here goes to the
                ' handler and resumes.
                DB_Access.Close()
                DB_Hardware.Close()
            End If
        End If


        Exit Sub

err_setconn:
        err_Log("Data Error occured in Set_Connex")
        If Display_MCS Then Add_List("!!!!!!  Data Error " & Err.Number & "- " & Err.Description)

        ' Now beginning temp code to check system logout times...
        Dim FH As Short = FreeFile()
        ' Ignore initial logout when the scp connexions are created...
        If FH > 0 And beX = 1 Then
            ' FreeFile returns a file number from 1 up, so an error while opening records the
            ' minute (12-hour clock) in Data_Error_Time and leaves the routine, skipping the
            ' remaining open steps.
            If Data_Error_Time <> Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm") Then
                Data_Error_Time = Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm")
            End If
            Exit Sub
        End If

        ' Errors while closing, or with beX other than 1, resume at the next statement.
        Resume Next  ' Ignore all errors

    End Sub

End Module
