' Builds the driver's status files, writes command and event files, and shuts the driver down.
' Scrn_Controller and Scrn_Driver put status text together and pass it to Write_Info, which stores
' it as INI keys under LocalPath\Status. Write_Status(cc) sets how much controller detail is
' written, and it is reset to 0 after each write. Shutdown removes active WAPs, logs HS002, closes
' the databases through Set_ConneX(0), clears the local folders and saves Utag_Counter.
' Send_Driver_Cmd and Write_EventAlarm name their files with utag() so that each write gets a
' fresh file name.
Imports System.Data.SqlClient: Imports System.Text
Imports System.IO: Imports System.IO.Ports
Imports System.Data: Imports System.Math
Imports OnityInterface


Partial Module m_cnr



    Sub Scrn_Controller(ByVal cc As Short)
        ' Every error is reported with the stage held in ii, and Resume Next then carries on with
        ' the next statement, so one failed step does not stop the rest of the status write.
        On Error GoTo err_Scrn_Controller
        Dim ss, row, row1, row2, row3, col, pp, ii, id(33), sub_stat, dta, arg As String
        Dim com, sub_id, io4float, kk, ll As Short
        Dim n_sn, n_buf_size, n_queue_space As Integer
        Dim crd_info As String
        Dim c_info, sw, sw1, val_str, val_str1 As String
        Dim adminnum, alrm_str, alrm_str1, adminnum1, scrn_val, err_msg As String
        Dim meta_ch, i As Short, port, baud_val, state As Short
        Dim curr_msg, adminnum2, Port_Data1 As String
        curr_msg = ""
        ss = ""
        val_str = ""
        row = ""
        meta_ch = 0

        '  update status files
        n_sn = CInt(Val("0" & Controller(cc).serial_num))


        io4float = 0
        ' crd_info is cut from fixed positions of this string: the first 10 characters, the last 4
        ' characters and characters 12 to 19, then the controller status and "0", trimmed to 41
        ' characters.
        TimeL(cc) = LongToDTS(Timer, 0)
        crd_info = Trim(Left(Left(TimeL(cc) & Space(10), 10) & ", " & _
            Right(TimeL(cc), 4) & "   " & _
            Mid(TimeL(cc), 12, 8) & "   " & _
            Controller(cc).Status & "   0", 41))
        ll = 0
        ' This gives available RAM as a whole percent of total RAM, for example 512 of 2048 gives
        ' 25. It runs only when both strings are non-empty, and the "0" prefix keeps Val from
        ' failing on odd text.
        If Len(ava_ram(cc)) > 0 And Len(tot_ram(cc)) > 0 Then _
            ll = Int(Val("0" & ava_ram(cc)) / Val("0" & tot_ram(cc)) * 100)

        ' Each call shows one card source and moves LastCardy on, so repeated calls show cardy,
        ' then Bio1Cardy if it is set, then Bio2Cardy if it is set. Case 3 falls into Case Else
        ' and starts the cycle again. The percent is padded to three digits, so 25 shows as "025".
        Select Case LastCardy(cc)
            Case 1
                val_str = Right("000" & ll, 3) & "   " & Bio1Cardy(cc) & " Bio"
                If Bio2Cardy(cc) <> "" Then
                    LastCardy(cc) = 2
                Else
                    LastCardy(cc) = 3
                End If
            Case 2
                val_str = Right("000" & ll, 3) & "   " & Bio2Cardy(cc) & " Bio"
                LastCardy(cc) = 3
            Case Else
                val_str = Right("000" & ll, 3) & "   " & cardy(cc)
                If Bio1Cardy(cc) <> "" Then
                    LastCardy(cc) = 1
                ElseIf Bio2Cardy(cc) <> "" Then
                    LastCardy(cc) = 2
                End If
        End Select

        For kk = 1 To 32
            ' ii is updated at each stage so the error handler can say which lock index was being
            ' handled.
            ii = "Stat_Cntrl: " & kk

            ' Only status 3 gives a non-empty prefix, and only that status counts toward io4float.
            Select Case Val(STAT_CNTRL(cc, kk, 2))
                Case 0 To 1
                    ss = "" 'Door held open
                Case 2
                    ss = "" 'Delayed entry
                Case 3
                    ss = "24100   1 " 'dats aft
                    io4float = io4float + 1
            End Select


            val_str1 = ""
            ' Two input slots are read per lock at kk*16+1 and kk*16+2, so kk=3 reads slots 49 and
            ' 50. A value outside 0 to 9 is shown as "x".
            For com = 1 To 2
                ii = "Input_Scrn: " & kk

                'put digial input in first
                i = input_scrn(cc, kk * 16 + com)

                Select Case i
                    Case 0 To 9
                        val_str1 = val_str1 & i
                    Case Else
                        val_str1 = val_str1 & "x"
                End Select
            Next
            val_str1 = "I-" & val_str1 & "   O-"

            For com = 1 To 2
                ii = "Output_Scrn: " & kk

                ' Output slots use the same kk*16+com index as the inputs, but a value outside 0
                ' to 9 is shown as a space.
                Select Case output_scrn(cc, kk * 16 + com)
                    Case 0 To 9
                        val_str1 = val_str1 & output_scrn(cc, kk * 16 + com)
                    Case Else
                        val_str1 = val_str1 & " "
                End Select
            Next


            val_str1 = val_str1 & "   R-"
            ' Statuses 2 and 4 replace the whole I/O text with a message. The other listed
            ' statuses append reader slot kk*2+1, so kk=3 reads slot 7.
            Select Case Val(STAT_CNTRL(cc, kk, 2))
                Case 0, 1, 3, 5 'ready, door held open, delayed door forced open, het_comm
                    ii = "Reader_Scrn: " & kk
                    val_str1 = val_str1 & Reader_Scrn(cc, kk * 2 + 1)
                Case 2
                    val_str1 = "Timeout"
                Case 4
                    val_str1 = "Command too Long"
            End Select

            ' Only entries with a prefix are kept. All other entries are written out as empty
            ' sub-status text.
            If ss <> "" Then
                id(kk) = ss & val_str1
            Else
                id(kk) = ""
            End If
        Next

        ' Write_Status works in levels: above 0 writes DT_Info, above 1 adds diagnostics, and
        ' above 2 adds the per-lock detail. Files go to Status\ControllerNNN, so cc=7 writes to
        ' Controller007.
        If Write_Status(cc) > 2 Then ' detailed lock information
            For kk = 1 To 32
                ' Each Sub_Status value starts with the two-digit lock index, for example "05" for
                ' lock 5.
                Write_Info("Status_Controllers", "Sub_Status" & kk, Right("0" & kk, 2) & id(kk), _
                    "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Lock" & kk, "Name", Controller(cc).Lock_Name(kk), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Lock" & kk, "Deadbolt", Controller(cc).Lock_Deadbolt(kk), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Lock" & kk, "Door_Status", Controller(cc).Door_Status(kk), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Lock" & kk, "Lock_Status", Controller(cc).Lock_Status(kk), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Lock" & kk, "Num_Users", Controller(cc).Lock_Num_Users(kk), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Lock" & kk, "Battery_Level", Controller(cc).Lock_Battery_Level(kk), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Lock" & kk, "Firmware_Version", Controller(cc).Lock_Firmware_Version(kk), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Lock" & kk, "Reader_Firmware_Version", Controller(cc).Lock_Reader_Firmware_Version(kk), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Lock" & kk, "Hardware_Version", Controller(cc).Lock_Hardware_Version(kk), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Lock" & kk, "WLM_Firmware_Version", Controller(cc).Lock_WLM_Version(kk), "\Status\Controller" & Right("000" & cc, 3))
            Next
        End If


        If Write_Status(cc) > 0 Then 'controller
            Write_Info("Status_Controllers", "DT_Info", crd_info, "\Status\Controller" & Right("000" & cc, 3))
            If Write_Status(cc) > 1 Then 'diagnostic
                Write_Info("Status_Controllers", "Serial_Num", Trim(n_sn), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Status_Controllers", "CRD_Info", Left(RTrim(val_str), 25), "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Status_Controllers", "Comm_Info", "Port=1   Baud Rate=0   SCP Queue=", "\Status\Controller" & Right("000" & cc, 3))
                Write_Info("Status_Controllers", "Ver_Info", "Firmware:" & sw_ver(cc) & _
                     "   Hardware:" & hw_ver(cc) & "s", "\Status\Controller" & Right("000" & cc, 3))
            End If
        End If
        ' Resetting to 0 means the next call writes nothing until Write_Status(cc) is raised
        ' again.
        Write_Status(cc) = 0

        Exit Sub

err_Scrn_Controller:

        errName = "err_Scrn_Controller"
        show_err("scrn_Controller:  (" & ii & ") " & Err.Description)
        Resume Next
    End Sub


    Sub Shutdown()
        On Error GoTo err_MDIForm_Unload
        Dim k, r, i As Short
        Dim utc, wap_msg, wap_state, ss As String
        wap_msg = ""
        utc = ""
        ' Controllers 0 to 254 are checked, and the WAP of each one with Status 1 is removed
        ' before the manager is stopped.
        For k = 0 To 254
            If Controller(k).Status = 1 Then
                WAPManager.Instance.RemoveWAP(k)
                wap_msg = ""
                utc = ""
            End If
        Next
        WAPManager.Instance.Stop()


        ' The HS002 shutdown event goes through I_logevent when connected and through F_logevent
        ' in standalone mode. The log type comes from the event description, and the "0" prefix
        ' keeps Val working on an empty value.
        If m_cnr.StandAlone_Mode = 0 Then
            I_logevent("0", CStr(m_cnr.Driver_ID), "HS002", "", Val("0" & r_event_desc("HS002", "Log_Type")), "")
        Else
            F_logevent("0", CStr(m_cnr.Driver_ID), "HS002", "", Val("0" & r_event_desc("HS002", "Log_Type")))
        End If


        ' This closes both database connections; Set_ConneX does nothing in standalone mode.
        Call Set_ConneX(0)

        ' Kill raises an error when a wildcard matches no file, so each folder is checked with Dir
        ' first.
        If Dir(LocalPath & "\Status\*.*") <> "" Then Kill(LocalPath & "\Status\*.*")
        If Dir(LocalPath & "\Commands\*.*") <> "" Then Kill(LocalPath & "\Commands\*.*")
        If Dir(LocalPath & "\CBuffer\*.*") <> "" Then Kill(LocalPath & "\CBuffer\*.*")

        ' Each per-controller array is shrunk to a single element, which drops the data held for
        ' all controllers.
        ReDim TimeY(0), TimeL(0), ava_ram(0), tot_ram(0), hw_ver(0), sw_ver(0), LastCardy(0), cardy(0), Bio1Cardy(0), Bio2Cardy(0), RoundRobin(0), _
            Macro_Done(0), Time_Reset(0), Elevator_Reset(0)

        ' The current Utag_Counter is stored under section OS, key UTAG.
        IS2_Lib.WRITEsys2("OS", "UTAG", Utag_Counter)

        Shutdown_Flag = True

        Exit Sub

err_MDIForm_Unload:

        errName = "err_MDIForm_Unload"
        show_err("Shutdown:  " & Err.Description)
        Resume Next
    End Sub


    Sub Scrn_Driver(ByVal cc As Short)
        On Error GoTo err_scrn_driver

        Dim ss, ii As String
        Dim val_str As String
        Dim curr_msg As String
        GMT = Get_GMT()
        ' With ZULU_Time set, GMT seconds are taken away from local time. The last field is GMT in
        ' hours, so 3600 shows as 1.
        If ZULU_Time = 0 Then
            val_str = Now.ToString("MM/dd/yyyy") & "   " & _
            Now.ToString("HH:mm:ss") & "   " & (m_cnr.GMT / 3600)
        Else
            val_str = DateAdd(DateInterval.Second, -m_cnr.GMT, Now).ToString("MM/dd/yyyy") & "   " & _
            DateAdd(DateInterval.Second, -m_cnr.GMT, Now).ToString("HH:mm:ss") & "   " & (m_cnr.GMT / 3600)
        End If

        Write_Info("Status_Drivers", "DT_Info", val_str, "\Status\Driver")

        ' The version is Major.Minor.Revision; the Build part is left out.
        val_str = "Driver:" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & "   DLL:" & dll_ver
        Write_Info("Status_Drivers", "Version", val_str, "\Status\Driver")

        Exit Sub

err_scrn_driver:
        errName = "err_scrn_driver"
        show_err("scrn_Driver:  " & Err.Description)
        Resume Next
    End Sub


    Sub Send_Driver_Cmd(ByVal p As String, ByVal msg As String, ByVal c As Short, Optional ByRef ext As String = "")
        ' Every failing step is skipped without any report.
        On Error Resume Next
        Dim fnum As Short
        Dim cfile As String
        Dim ss As String = ""
        fnum = FreeFile()
        Dim u As Integer = utag()
        ' ext is padded with the three-digit controller number and cut to 3 characters, so an
        ' empty ext with c=5 becomes "005". Because ext is ByRef, the caller gets the result back.
        ext = Left(ext & Right("000" & c, 3), 3)
        ' The name is "24000" followed by the utag value, for example u=17 with ext "005" gives
        ' 2400017.005.
        cfile = CStr(24000) & u & "." & ext
        FileOpen(fnum, p & "\Commands\" & cfile, OpenMode.Output)
        PrintLine(fnum, msg)
        FileClose(fnum)
        ' If a file with the same name exists in p, it is copied over the command just written and
        ' then deleted. Errors from either step are ignored.
        FileCopy(p & "\" & cfile, p & "\Commands\" & cfile)
        Kill(p & "\" & cfile)

    End Sub


    Sub Set_ConneX(ByVal beX As Short)
        On Error GoTo connex_err

        Dim fnm1 As Short
        ' Only connected mode uses the databases. beX=1 opens both connections from the strings
        ' stored under OS, and any other value closes them.
        If StandAlone_Mode = 0 Then
            Data_Error = False
            If beX = 1 Then
                DB_CNX.StrCnn = ""
                DB_Access = New ADODB.Connection
                DB_CNX.Cnn_Access = IS2_Lib.readsys2("OS", "Cxn_Access_Control")
                DB_Access.Open(DB_CNX.Cnn_Access, DB_UserName, DB_Password)
                DB_Hardware = New ADODB.Connection
                DB_CNX.Cnn_Hardware = IS2_Lib.readsys2("OS", "Cxn_Hardware")
                DB_Hardware.Open(DB_CNX.Cnn_Hardware, DB_UserName, DB_Password)
                ' The library's own access and hardware connections are set up after the module's
                ' connections open.
                IS2_Lib.Init_CXN("access", 1)
                IS2_Lib.Init_CXN("hardware", 1)
            Else
                DB_Access.Close()
                DB_Hardware.Close()
            End If
        End If

        Exit Sub
        ' @1.0.0.6
connex_err:
        err_Log("Data Error occured in Set_Connex")
        If OS.Display_MCS = True Then Add_List("!!!!!!  Data Error " & Err.Number & "- " & Err.Description)
        fnm1 = FreeFile()
        ' When opening, the minute of the failure is saved as MM/dd/yyyy:hh:mm on a 12-hour clock,
        ' and the sub exits, skipping the remaining open steps. When closing, Resume Next goes on
        ' to the next close.
        If fnm1 > 0 And beX = 1 Then
            If Data_Error_Time <> Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm") Then _
            Data_Error_Time = Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm")
            Exit Sub
        End If
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes key fld=dta in section APPname of the file LocalPath\DB. The return value is not
    ''' checked, and errors are passed over.
    ''' </summary>
    Sub Write_Info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal DB As String)
        On Error GoTo wi_err

        Dim lpFilename As String
        Dim StringVal As String
        Dim RetVal As Integer
        lpFilename = LocalPath & "\" & DB

        RetVal = WritePrivateProfileString(APPname, fld, dta, lpFilename)
        Exit Sub

wi_err:
        Resume Next

    End Sub

    ''' <summary>
    ''' Works like Write_Info but takes a full file path instead of one relative to LocalPath.
    ''' </summary>
    Sub Write_Info2(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal filename As String)
        On Error GoTo wi_err
        Dim RetVal As Integer
        RetVal = WritePrivateProfileString(APPname, fld, dta, filename)
        Exit Sub
wi_err:
        Resume Next

    End Sub

    ''' <summary>
    ''' o=0 writes an .evn file and any other value writes an .aln file, named Driver_ID_utag. There
    ''' is no error handler, so failures are raised to the caller.
    ''' </summary>
    Sub Write_EventAlarm(ByVal msg As String, ByVal o As Short)
        Dim fnum As Short
        Dim cfile As String
        Dim ss As String = ""
        fnum = FreeFile()
        If fnum > 0 Then
            If o = 0 Then
                cfile = CStr(Driver_ID) & "_" & utag() & ".evn"
            Else
                cfile = CStr(Driver_ID) & "_" & utag() & ".aln"
            End If
            ' The message is passed through xKeyHide with "IMY" before it is written.
            ss = IS2_Lib.xKeyHide(msg, "IMY")
            FileOpen(fnum, LocalPath & "\" & cfile, OpenMode.Output)
            PrintLine(fnum, ss)
            FileClose(fnum)
            ' The file is fully written locally first, then copied into RemotePath\Events, and the
            ' local copy is deleted.
            FileCopy(LocalPath & "\" & cfile, RemotePath & "\Events\" & cfile)
            Kill(LocalPath & "\" & cfile)
        End If
    End Sub
End Module
