' Runs the driver's polling loop until Shutdown_Flag is set: each pass runs database commands,
' picks up one command file from the Commands folder when no file is being read, handles event
' files, refreshes the status screens and checks the video licence. Exec_CMDs chooses a file by
' extension priority, moves it into LocalPath and handles it line by line, using either a
' three-letter keyword or a numeric code. Exec_Flag and FileRead are shared module state;
' Exec_Flag blocks re-entry and FileRead stops Main_Process from starting another file. ACL_Check
' finds an access-list time schedule by device address, first directly and then through reader
' groups.
Option Strict Off
Option Explicit On

Imports System.IO
Imports OS.IS2_Lib

Partial Module DriverState

#Region "Variables"

    ' Flag to indicate command file is being read. If an error  occurs in the process
    ' the file is closed

#End Region


    Public Sub Exec_CMDs()
        On Error GoTo err_exec_cmds
        Dim i As Short
        Dim EvtFileInstance As Short
        Dim CMD As String
        Dim arg() As String
        Dim tmp As String
        Dim SemPos As UInt32
        Dim Ctl_Nbr As UInt32
        Dim rebooting(32) As Boolean
        Dim Modem_Retry_Sent As Boolean
        Dim Modem_Init_Sent As Boolean
        Dim Hang_On As UInt16
        Dim Reg_Nbr As Short
        Dim Result As Integer

        Dim FileName As String
        Dim Read_Full_File As Boolean
        Dim Sched_Update As Boolean
        Modem_Retry_Sent = False
        Sched_Update = False
        Modem_Init_Sent = False

        ' Re-entry guard: the exit paths below clear Exec_Flag again, so a path that left it set
        ' would stop all later command files from being handled.
        If Exec_Flag = True Then
            Exit Sub
        End If
        Exec_Flag = True
        Read_Full_File = False

        Ctl_Nbr = 0

        ' Dir returns one matching name, so only one file is handled per call, in this order:
        ' .stp, .cm0, .cm1, .cm2, any other .cm*, then *_D.*, *_U.*, and finally any file.
        FileName = Dir(LocalPath & "\Commands\*.stp")
        If Len(FileName) = 0 Then FileName = Dir(LocalPath & "\Commands\*.cm0")
        If Len(FileName) = 0 Then FileName = Dir(LocalPath & "\Commands\*.cm1")
        If Len(FileName) = 0 Then FileName = Dir(LocalPath & "\Commands\*.cm2")
        If Len(FileName) = 0 Then FileName = Dir(LocalPath & "\Commands\*.cm*")
        If Len(FileName) = 0 Then
            FileName = Dir(LocalPath & "\Commands\*_D.*")
            If FileName <> "" Then
                ' The controller number is the last three characters of the name, so "X_D.012"
                ' gives Ctl_Nbr 12. These last three kinds are also copied into CBuffer for that
                ' controller.
                Ctl_Nbr = Val(Microsoft.VisualBasic.Right(FileName, 3))
                Read_Full_File = True
            End If
        End If
        If Len(FileName) = 0 Then
            FileName = Dir(LocalPath & "\Commands\*_U.*")
            If FileName <> "" Then
                Ctl_Nbr = Val(Microsoft.VisualBasic.Right(FileName, 3))
                Read_Full_File = True
            End If
        End If
        If Len(FileName) = 0 Then
            FileName = Dir(LocalPath & "\Commands\*.*")
            If FileName <> "" Then
                Ctl_Nbr = Val(Microsoft.VisualBasic.Right(FileName, 3))
                Read_Full_File = True
            End If
        End If

        If Len(FileName) > 0 Then
            If Read_Full_File = True Then ' Priority Commands File Transfer
                ' If we can put the commands into the buffer, good, if not wait
                Select Case Controller(Ctl_Nbr).Status
                    ' For status 0 or 2 the file is moved into CBuffer and not run, and the sub
                    ' returns without touching FileRead.
                    Case 0, 2 ' should never happen but...
                        FileCopy(LocalPath & "\Commands\" & FileName, LocalPath & "\CBuffer\" & FileName)
                        Kill(LocalPath & "\Commands\" & FileName)
                        Exec_Flag = False
                        Exit Sub
                    Case 1 ' On-Line
                        ' When the controller is on-line, older buffered files for it are deleted
                        ' first, matched by its zero-padded number as the extension (controller 7
                        ' gives "*.007"). The file is then copied into CBuffer and also run below.
                        If Dir(LocalPath & "\CBuffer\*." & Microsoft.VisualBasic.Right("000" & Ctl_Nbr, 3), FileAttribute.Normal) <> "" Then
                            Kill(LocalPath & "\CBuffer\*." & Microsoft.VisualBasic.Right("000" & Ctl_Nbr, 3))
                        End If
                        FileCopy(LocalPath & "\Commands\" & FileName, LocalPath & "\CBuffer\" & FileName)

                End Select
            End If
            EvtFileInstance = 1
            ' Copy the file to the local directory
            FileCopy(LocalPath & "\Commands\" & FileName, LocalPath & "\" & FileName)
            Kill(LocalPath & "\Commands\" & FileName)
            FileRead = True
            i = FreeFile()
            FileOpen(i, LocalPath & "\" & FileName, OpenMode.Input)
            EvtFileInstance = 0
            gbl_errnum = 0
            ' gbl_errnum is cleared before each read. A non-zero value at the top of a pass stops
            ' the file, deletes it and clears both flags.
            Do Until EOF(i)
                If gbl_errnum > 0 Then
                    FileClose(i)
                    FileRead = False
                    Exec_Flag = False
                    Kill(LocalPath & "\" & FileName)
                    Exit Sub
                Else
                    ' Get the Commands From the File and process each one.......
                    Input(i, CMD)
                    CMD = Trim(CMD)
                    Add_List("Received Command " & CMD)
                    ' Adding a space ensures that Split returns at least two elements, so arg(1)
                    ' exists even for a one-word command.
                    If InStr(CMD, " ") = 0 Then
                        CMD = CMD & " " ' if no space exists add one here
                    End If
                    If InStr(CMD, " ") <> 0 Then
                        arg = Split(CMD, " ")
                        ' Keywords are matched on their first three letters in any case, so
                        ' "POLL", "poll" and "Polling" all reach the "pol" branch.
                        Select Case LCase(Microsoft.VisualBasic.Left(arg(0), 3))
                            Case "dnl" : Result = Shell(RemotePath & "\download.exe", AppWinStyle.Hide)
                            Case "fin"
                                FileClose(i)
                                Kill(LocalPath & "\" & FileName)
                                FileRead = False
                                Add_List("Driver has received a command to shutdown from the remote host.")
                                Shutdown()
                                Exec_Flag = False
                                Exit Sub
                            Case "pol"
                                ' Takes up to ten characters after "POLL " (case-sensitive
                                ' search). For "POLL 12 1" this gives "12 1": controller 12, its
                                ' status file "controller012" is deleted, and the final "1"
                                ' re-initialises it. If the text is empty, Ctl_Nbr keeps its
                                ' earlier value.
                                CMD = Trim(Mid(CMD, InStr(CMD, "POLL") + 5, 10))
                                If CMD <> "" Then
                                    Ctl_Nbr = Val(arg(1))
                                    If Dir(LocalPath & "\Status\controller" & Microsoft.VisualBasic.Right("000" & Ctl_Nbr, 3), FileAttribute.Normal) <> "" Then
                                        Kill(LocalPath & "\Status\controller" & Microsoft.VisualBasic.Right("000" & Ctl_Nbr, 3))
                                    End If
                                End If
                                FileClose(i)
                                Kill(LocalPath & "\" & FileName)
                                FileRead = False

                                ' A final "1" clears the controller's Info and re-initialises it.
                                ' Any other ending removes it from the video manager and takes it
                                ' off-line.
                                Select Case Microsoft.VisualBasic.Right(CMD, 1)
                                    Case "1"
                                        Controller(Ctl_Nbr).Info = ""
                                        i_Init(Driver_ID & "." & Ctl_Nbr)
                                    Case Else
                                        'Deleted Scenario
                                        ISVideoInterface.GeneralVideoManager.Instance.RemoveController(Ctl_Nbr)
                                        Go_Offline(Ctl_Nbr)
                                End Select

                                Exec_Flag = False
                                Exit Sub
                            Case "ini"
                                FileClose(i)
                                Kill(LocalPath & "\" & FileName)
                                FileRead = False
                                Exec_Flag = False
                                Exit Sub
                            Case "ram"
                            Case "sa_"
                            ' The last character sets the debug level, so "DBG 2" gives Debug_Mode
                            ' 2.
                            Case "dbg" : Debug_Mode = Val(Microsoft.VisualBasic.Right(CMD, 1))
                            Case "clr"
                                FileClose(i)
                                ' Clearing deletes every pending command file as well as the
                                ' current one, then logs the event.
                                Kill(LocalPath & "\Commands\*.*")
                                Kill(LocalPath & "\" & FileName)
                                FileRead = False
                                I_logevent("0", CStr(Driver_ID), "SE041", "", 0, "")
                                Exec_Flag = False
                                Exit Sub
                            Case Else
                                ' Numeric commands hold the code in the first field and, by
                                ' default, the controller in the third, so "999 x 5" requests the
                                ' camera list for controller 5. The "0" prefix makes an empty
                                ' field parse as 0.
                                If Len(CMD) > 0 Then

                                    CMD = Trim(CMD)
                                    arg = Split(CMD, " ")
                                    Ctl_Nbr = Val("0" & arg(2))

                                    Select Case Val("0" & arg(0))
                                        Case 120
                                        Case 34304
                                        Case 1105
                                        Case 2304, 304, 4304, 5304
                                        Case 999
                                            ISVideoInterface.GeneralVideoManager.Instance.GetCameraList(Ctl_Nbr)

                                        Case 9099
                                        Case 9100
                                        Case 9103
                                            i_Init(Driver_ID & "." & Ctl_Nbr)

                                        'DELETE CONTROLLER
                                        Case 15
                                            ' The delete-controller code reads the controller from
                                            ' the second field, clears its serial and status,
                                            ' writes a status line of the form
                                            ' "0;ctl;serial;ip;model" and removes it from the
                                            ' video manager.
                                            Ctl_Nbr = Val("0" & arg(1))

                                            Controller(Ctl_Nbr).Serial_Num = ""
                                            Controller(Ctl_Nbr).Status = 0
                                            Controller(Ctl_Nbr).Polly = 0
                                            tmp = "0" & ";" & Ctl_Nbr & ";" & Controller(Ctl_Nbr).Serial_Num & ";" & Controller(Ctl_Nbr).IP & ";" & Controller(Ctl_Nbr).Model

                                            Write_Info("Status_Drivers", CStr(Ctl_Nbr), tmp, "\Status\Driver")
                                            ISVideoInterface.GeneralVideoManager.Instance.RemoveController(Ctl_Nbr)

                                        Case 206
                                        Case 301
                                            ' Code 301 deletes the controller's buffered command
                                            ' files and resets its status timer.
                                            SemPos = InStr(CMD, " ")
                                            If SemPos <> 0 Then
                                                Ctl_Nbr = Val("0" & arg(1))
                                                Kill(LocalPath & "\CBuffer\*." & Microsoft.VisualBasic.Right("000" & Ctl_Nbr, 3))
                                                Controller(Ctl_Nbr).StatusTimer = 0
                                            End If
                                        Case 302
                                            Ctl_Nbr = Val("0" & arg(1))
                                            Add_List("Set Date Time for WAP " & Ctl_Nbr)
                                        Case 311
                                        Case 308
                                            Ctl_Nbr = Val("0" & arg(1))
                                            ' Code 308 reads the controller from the second field,
                                            ' a value one less than the third field, and a
                                            ' register number from the fourth field.
                                            Hang_On = Val("0" & arg(2)) - 1
                                            Reg_Nbr = Val("0" & arg(3))
                                        Case 1103
                                    End Select
                                    ' Each command that reaches the numeric branch is logged after
                                    ' it has been handled.
                                    Add_List(CMD)
                                End If
                        End Select
                    End If
                    gbl_errnum = 0
                End If
            Loop
            FileClose(i)
            Kill(LocalPath & "\" & FileName)
            FileRead = False
        Else
            Exec_Flag = False
            Exit Sub
        End If
        FileRead = False
        Exec_Flag = False
        Exit Sub
' Error 52 (bad file name or number) closes the file, clears both flags and ends the sub. Any
' other error resumes at the next statement, so the loop keeps going.
err_exec_cmds:
        errName = "err_exec_cmds"
        show_err(errName & ":  " & Err.Description)
        If Err.Number = 52 Then
            FileClose(i)
            FileRead = False
            Exec_Flag = False
        Else
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the time schedule for an access list and region at a device address, or 0 when none
    ''' is found. A direct device-address row wins over a group match.
    ''' </summary>
    Public Function ACL_Check(Regs As Short, al As Short, adr As String) As Byte
        On Error GoTo err_acl_check
        Dim rs As ADODB.Recordset
        Dim ts As Short
        Dim acrg As Short
        ACL_Check = 0
        ' First Check the Device Address

        rs = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Doubling apostrophes in adr keeps the quoted address valid inside the SQL text.
        rs.Open(TSQL("select acl_id,device_address,time_schedule,region_id from ACL where ACL_ID = " & al & " and device_address = '" & Replace(adr, "'", "''") & "' and region_id = " & Regs))
        gbl_errnum = 0
        If Not rs.EOF Then
            ' If db_err_proc reports a database error, the function returns the 0 set above.
            If db_err_proc() Then
                rs.Close()
                Exit Function
            End If
            ts = Val("0" & rs.Fields("time_schedule").Value)
            ACL_Check = ts
            rs.Close()
            Add_List("ACL_Check1:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & ts)
            Exit Function
        End If
        rs.Close()


        ' If not found than check for groups
        rs.Open(TSQL("select acl_id,acrg_id,time_schedule from ACL where ACL_ID = " & al & " and region_id = " & Regs))
        Do While Not rs.EOF
            acrg = Val("0" & rs.Fields("ACRG_ID").Value)
            If Val(acrg) > 0 Then
                Dim rs2 As ADODB.Recordset
                rs2 = New ADODB.Recordset
                rs2.ActiveConnection = DB_Hardware
                rs2.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                rs2.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rs2.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                rs2.Open(TSQL("select * from ACRG where ACRG_ID = " & Val(acrg) & " and device_address = '" & Replace(adr, "'", "''") & "'"))
                gbl_errnum = 0
                If Not rs2.EOF Then
                    If db_err_proc() Then
                        rs.Close()
                        rs2.Close()
                        Exit Function
                    End If
                    ' The schedule is read from rs, the ACL row, so rs2 is used only to confirm
                    ' membership.
                    ts = Val("0" & rs.Fields("time_schedule").Value)
                    ACL_Check = ts
                    rs.Close()
                    rs2.Close()
                    Add_List("ACL_Check2:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & ts & ")")

                    Exit Function
                Else
                    rs2.Close()
                End If
            End If
            rs.MoveNext()
        Loop
        rs.Close()

        Add_List("ACL_Check3:  ACL=" & Regs & ":" & al & " Reader=" & adr & " TS Results =" & ts & ")")
        Exit Function
err_acl_check:
        show_err(Err.Description)
        ' Error 91 ends the function with the value it has so far. Other errors resume at the next
        ' statement.
        If Err.Number = 91 Then 'object variable not set
        Else
            Resume Next
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Main loop: each pass runs database commands, starts a command file only when none is being
    ''' read, runs Process2, then sleeps Timer_Val milliseconds (1000, so about one pass a second).
    ''' </summary>
    Public Sub Main_Process()
        On Error GoTo err_Main_Process

        Dim CurCtl As UInt32
        Dim TimerIdx As UInt32
        Dim Timer_Value(255) As Date
        Dim Timer_Val As Integer
        Dim msg As String

        Timer_Val = 1000
        ' Entries 0 to 254 are set to today's date, and entry 255 keeps its default.
        For TimerIdx = 0 To 254
            Timer_Value(TimerIdx) = Today
        Next TimerIdx

        Do Until Shutdown_Flag = True

            msg = ""

            Exec_dbCMDs()

            If FileRead = False Then
                If Len(Dir(LocalPath & "\Commands\*.*")) > 0 Then Exec_CMDs()
            End If

            Process2()

            System.Threading.Thread.Sleep(Timer_Val)

        Loop
        Exit Sub
err_Main_Process:
        errName = "err_Main_Process"
        show_err("Main_Process:  (" & CurCtl & "):  " & Err.Description)
        ' Resume Next keeps the loop running after an error instead of leaving Main_Process.
        Resume Next
    End Sub
    Private Sub Process2()
        On Error GoTo err_Process2
        Dim Ctl As Short
        Dim Start_Time, rearm As String
        Dim msg2, msg As String
        Dim STime, password, FName As String

        ' Write_Out is set before event files are processed, and the driver screen is refreshed
        ' only if it is still True afterwards.
        Write_Out = True

        ' Process Any Event Files if they exist....

        Process_Evt_Files()

        ' TimerCount cycles through 0 to 8, nine values, resetting once it passes 8.
        TimerCount = TimerCount + 1
        If TimerCount > 8 Then TimerCount = 0

        If Write_Out = True Then Scrn_Driver(Driver_ID)

        ReaderCount = 0
        ' ReaderCount adds two for each on-line controller among 0 to 254, so three on-line
        ' controllers give 6. Only on-line controllers get a screen refresh.
        For Ctl = 0 To 254
            If Controller(Ctl).Status = 1 Then
                Dim RdrCnt As Short
                For RdrCnt = 1 To 2
                    ReaderCount = ReaderCount + 1
                Next RdrCnt
                Scrn_Controller(Ctl)
            End If

        Next Ctl

        ' When the CCTV licence level is 0, the driver logs a licence event and calls Shutdown on
        ' that pass.
        If Features.CctvLevel = 0 Then
            I_logevent("", CStr(Driver_ID), "HS003", "", 103, "License Exceeded")
            Add_List("License Exceeded:  You must enable the Video Manager License in order to use this driver.")
            Shutdown()
        End If

        Exit Sub
err_Process2:
        errName = "err_Process2"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub

End Module
