' Runs the driver's polling loop and carries out file-based commands. Main_Process repeats until
' Shutdown_Flag is set. On each pass it calls Exec_CMDs if no command file is being read and the
' Commands folder holds a file, takes a message from the manager queue, and then runs Process2 for
' event files, the periodic license check and screen refresh. Exec_CMDs picks one command file by
' priority, routes it by the target controller's status, and executes each item in it. The shared
' flags Exec_Flag and FileRead keep a second command run from starting while one is in progress.
' Go_Online marks a controller as online and publishes its status.
Imports System.IO.Ports
Imports VELDADEXInterface
Imports IS2000Common
Imports System.Threading

Partial Module m_cnr

    ''' <summary>
    ''' On Error Resume Next means a failing step is skipped and the steps after it still run.
    ''' </summary>
    Public Sub Go_Online(ByVal ca As UInt32)

        On Error Resume Next

L100:

        Dim Info As String
        Dim inf As String

        Info = ""

200:

        Dim k As UInt32
        k = ca

300:

        ' Only the first change to status 1 logs PO001 and resets the cached counts and states.
        ' Everything after End If runs on every call, even for a controller that is already
        ' online.
        If Controller(k).Status <> 1 Then


            '******************  Status Event Driver Online *******************

            Controller(k).Status = 1
            F_logevent("0", Driver_ID & "." & k, "PO001", "", "")

            ' The controller's cached counts and state strings are reset to fixed starting values,
            ' so it does not keep values from before it came online.
            Controller(k).LockCount = 2
            Controller(k).AuxInCount = 2
            Controller(k).AuxOutCount = 2
            Controller(k).Inputs = "00"
            Controller(k).Outputs = "00"
            Controller(k).Sensors = "00"
            Controller(k).Doors = "00"
            Controller(k).DoorVerify(1) = "0"
            Controller(k).DoorVerify(2) = "0"
            Controller(k).DoorTime = "00"
        End If
500:

        Refresh_Controller_Name(k)

502:
        ' Builds a semicolon-separated record of status, index, serial, IP and model. For example,
        ' k=5 gives "1;5;" followed by the serial, IP1 and model.
        Info = "1;" & k & ";" & Controller(k).Serial_Num & ";" & Controller(k).IP1 & ";" & Controller(k).Model
503:
        ' The record is stored under the controller index as its key in the Status_Drivers
        ' section.
        Write_Info("Status_Drivers", "" & CStr(k), Info, "\Status\Driver")

        Request_IO(k)

600:

        ' The row is matched on the "driver.index" address. For example, if Driver_ID were 3 and k
        ' were 5, the address would be '3.5'.
        DB_Hardware.Execute(OS.IS2_Lib.TSQL("update [controllers] set cstatus=1 where address = '" & Driver_ID & "." & CStr(k) & "'"))

        Add_List("Status Online:  Veldadex=" & k)

    End Sub
    ''' <summary>
    ''' Adds an event description only when no row with that event ID exists yet, so calling it
    ''' again with the same ID does not create a duplicate. New rows start with Triggerred = 0.
    ''' </summary>
    Public Sub Add_Event_Type(ByVal evt As String, ByVal desc As String, ByVal lt As Short)
        On Error GoTo Add_Event_Type_Error
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = DB_Access
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Doubling single quotes keeps the ID inside its SQL string literal. For example, a'b
        ' becomes a''b.
        rs.Open(OS.TSQL("select * from event_descriptions where event_id = '" & Replace(evt, "'", "''") & "'"))
        If rs.EOF Then
            DB_Access.Execute("INSERT INTO Event_Descriptions (Event_ID, Description, Log_Type, Triggerred) VALUES ('" & Replace(evt, "'", "''") & "','" & Replace(desc, "'", "''") & "', " & lt & ", 0)")
        End If
        rs.Close()
        Exit Sub
Add_Event_Type_Error:
        errName = "ERR_Add_Event_Type"
        show_err(errName & ":  " & Err.Description)
        ' Resume Next continues after the failing line, so rs.Close and Exit Sub are still reached
        ' after the error is reported.
        Resume Next
    End Sub

    ''*******************************************
    ''Name:          Exec_CMDs
    ''Outputs:       none
    ''Called By:     Main_Process
    ''Description:   Handler for "control" type commands from the main program.
    ''*******************************************
    Public Sub Exec_CMDs()

        ' Command files are looked up in a fixed order. A file that names a controller is first
        ' sent to CBuffer according to that controller's status. Then each item in the file is
        ' dispatched on its first word.
        On Error GoTo err_exec_cmds

        Dim t As Short
        Dim s As String
        Dim i As Short
        Dim sc As String
        Dim Args() As String
        Dim Temp1 As Integer

L800:

        Dim fn As String

        Dim F(32) As Boolean

L801:

        Dim Info As String
        Dim file_handle As Short

L802:

        Dim first_flag As Boolean
        Dim ui As Short

L803:

        Dim Time_Scheds As New List(Of ISTimeSchedule)
        Dim ts As New ISTimeSchedule
        Dim user_updated As Boolean
        user_updated = False
        Dim loop_counter As Short = 0

        Dim users As New List(Of ISUser)


50:     Dim cards As New List(Of ISCardFormat)

55:     Dim tc As String

L804:

        Dim validation_time_updated As Boolean
        Dim set_same_updated As Boolean

L805:

        Dim card_updated As Boolean

L808:

L806:

        Dim ID As UInt32

L807:

        Dim new_found As Boolean

L809:


L840:

L841:
        ' Guards against re-entry. Each Exit Sub path after this point clears Exec_Flag again, or
        ' no later call would process commands.
        If Exec_Flag = True Then Exit Sub
L842:
        Exec_Flag = True

2000:   new_found = False

2002:   ID = 0

        ' Dir returns only the first match for each pattern. Later patterns are tried only when
        ' earlier ones find nothing: .stp first, then .cm0, .cm1, .cm2 and other .cm files.
        fn = Dir(LocalPath & "\Commands\*.stp")
        If Len(fn) = 0 Then fn = Dir(LocalPath & "\Commands\*.cm0")
        If Len(fn) = 0 Then fn = Dir(LocalPath & "\Commands\*.cm1")
        If Len(fn) = 0 Then fn = Dir(LocalPath & "\Commands\*.cm2")
        If Len(fn) = 0 Then fn = Dir(LocalPath & "\Commands\*.cm*")

        If Len(fn) = 0 Then
            ' For these patterns the controller ID comes from the last three characters of the
            ' file name. For example, "A_IS_0_D.012" gives Val("0012") = 12. Non-numeric endings
            ' give 0 because of the leading "0".
            fn = Dir(LocalPath & "\Commands\*IS_0_D.*")
            If fn <> "" Then
                ID = Val("0" & Right(fn, 3))
                new_found = True
            End If
        End If

        If Len(fn) = 0 Then
            fn = Dir(LocalPath & "\Commands\*IS_1_D.*")
            If fn <> "" Then
                ID = Val("0" & Right(fn, 3))
                new_found = True
            End If
        End If

        If Len(fn) = 0 Then
            fn = Dir(LocalPath & "\Commands\*IS_2_D.*")
            If fn <> "" Then
                ID = Val("0" & Right(fn, 3))
                new_found = True
            End If
        End If

        If Len(fn) = 0 Then
            fn = Dir(LocalPath & "\Commands\*IS_3_D.*")
            If fn <> "" Then
                ID = Val("0" & Right(fn, 3))
                new_found = True
            End If
        End If

        If Len(fn) = 0 Then
            fn = Dir(LocalPath & "\Commands\*IS_4_D.*")
            If fn <> "" Then
                ID = Val("0" & Right(fn, 3))
                new_found = True
            End If
        End If

        If Len(fn) = 0 Then
            ' After the IS_0 to IS_4 patterns come any *_D file, then any *_U file, and finally
            ' any file at all. All of these take their ID the same way.
            fn = Dir(LocalPath & "\Commands\*_D.*")
            If fn <> "" Then
                ID = Val("0" & Right(fn, 3))
                new_found = True
            End If
        End If

        If Len(fn) = 0 Then
            fn = Dir(LocalPath & "\Commands\*_U.*")
            If fn <> "" Then
                ID = Val("0" & Right(fn, 3))
                new_found = True
            End If
        End If

        If Len(fn) = 0 Then
            fn = Dir(LocalPath & "\Commands\*.*")
            If fn <> "" Then
                ID = Val("0" & Right(fn, 3))
                new_found = True
            End If
        End If


        If Len(fn) > 0 Then


L1252:
            ' Only files matched by the ID patterns are routed here. Status 0 or 2 moves the file
            ' into CBuffer and ends this run without executing it. Status 1 deletes that
            ' controller's earlier buffered files and keeps a copy in CBuffer, then executes the
            ' file. For example, ID 7 deletes "*.007". Any other status executes the file without
            ' buffering.
            If new_found = True Then
                Select Case Controller(ID).Status
                    Case 0
                        FileCopy(LocalPath & "\Commands\" & fn, LocalPath & "\CBuffer\" & fn)
                        Kill(LocalPath & "\Commands\" & fn)
                        Exec_Flag = False
                        Exit Sub
                    Case 1
                        If Dir(LocalPath & "\CBuffer\*." & Right("000" & CStr(ID), 3)) <> "" Then Kill(LocalPath & "\CBuffer\*." & Right("000" & CStr(ID), 3))
                        FileCopy(LocalPath & "\Commands\" & fn, LocalPath & "\CBuffer\" & fn)
                    Case 2
                        FileCopy(LocalPath & "\Commands\" & fn, LocalPath & "\CBuffer\" & fn)
                        Kill(LocalPath & "\Commands\" & fn)
                        Exec_Flag = False
                        Exit Sub
                End Select
            End If
1255:


            t = 1

1260:

            ' The working copy is placed in LocalPath and the original is deleted, so Dir will not
            ' select the same file again. FileRead=True keeps Main_Process from calling in while
            ' the file is being read.
            FileCopy(LocalPath & "\Commands\" & fn, LocalPath & "\" & fn)

1265:

            Kill(LocalPath & "\Commands\" & fn)

1270:

            FileRead = True
1275:

            file_handle = FreeFile()

1280:

            FileOpen(file_handle, LocalPath & "\" & fn, OpenMode.Input)

            t = 0
            ui = 0
            gbl_errnum = 0
300:
            While EOF(file_handle) = False

                ' A nonzero gbl_errnum, which is cleared after each item, abandons the rest of the
                ' file. The working copy is deleted and both flags are released.
                If gbl_errnum > 0 Then
                    FileClose(file_handle)
                    FileRead = False
                    Exec_Flag = False
                    Kill(LocalPath & "\" & fn)
                    Exit Sub
                End If

                ' Input reads one comma- or line-delimited field. A command containing a comma is
                ' therefore handled as two items.
                Input(file_handle, s)

                s = Trim(s)

                Add_List("Received Command " & s)

                ' Adding a trailing space makes sure Split returns at least two elements, so
                ' Args(1) exists. For example, "fin" becomes {"fin", ""}.
                If InStr(s, " ") = 0 Then
                    s = s & " "
                End If
                If InStr(s, " ") <> 0 Then
                    Args = Split(s, " ")

301:
                    ' Dispatch uses the first three letters of the first word, ignoring case. For
                    ' example, "POLL 12 1" selects "pol".
                    Select Case LCase(Left(Args(0), 3))
                        Case "dnl"
                            Temp1 = Shell(RemotePath & "\download.exe", 0)
                        Case "fin"
                            FileClose(file_handle)
                            Kill(LocalPath & "\" & fn)
                            FileRead = False
                            Add_List("Driver has received a command to shutdown from the remote host.")
                            Shutdown()
                            Exec_Flag = False
                            Exit Sub
                        Case "cnr"
                            Refresh_Controller_Name(Val("0" & Args(1)))
                        Case "cnd"
                            Controller_Description = Val("0" & Args(1))
                        Case "pol"
                            ' The value is taken from five characters after "POLL". For "POLL 12
                            ' 1" this gives "12 1", so ID=12, the file "controller012" is deleted,
                            ' and the final "1" re-initialises the controller. Any other final
                            ' character removes the controller and takes it offline. Any items
                            ' left in the file are not executed.
                            s = Trim(Mid(s, InStr(s, "POLL") + 5, 10))
                            If s <> "" Then
                                ID = Val("0" & Args(1))
                                If Dir(LocalPath & "\Status\controller" & Right("000" & CStr(ID), 3)) <> "" Then Kill(LocalPath & "\Status\controller" & Right("000" & CStr(ID), 3))
                            End If

                            FileClose(file_handle)
                            Kill(LocalPath & "\" & fn)
                            FileRead = False

                            Select Case Right(s, 1)
                                Case "1"
                                    Controller(ID).Info = ""
                                    i_Init(Driver_ID & "." & ID)
                                Case Else
                                    VELDADEXManager.Instance.RemoveController(ID)
                                    Go_Offline(ID)
                            End Select
                            Exec_Flag = False
                            Exit Sub
                        Case "ini"
                            FileClose(file_handle)
                            Kill(LocalPath & "\" & fn)
                            FileRead = False
                            Exec_Flag = False
                            Exit Sub

                        Case "ram"

                        Case "sa_"
                        Case "dbg"
                            ' Only the last character sets the mode. "dbg 1" gives 1. A bare "dbg"
                            ' becomes "dbg " and gives 0.
                            Debug_Mode = Val("0" & Right(s, 1))
                        Case "clr"
                            FileClose(file_handle)
                            ' Deletes every pending command file as well as the current one, then
                            ' logs SE041.
                            Kill(LocalPath & "\Commands\*.*")
                            Kill(LocalPath & "\" & fn)
                            FileRead = False
                            I_logevent("0", "" & Driver_ID, "SE041", "", 0, "")
                            Exec_Flag = False
                            Exit Sub

                        Case Else
                            ' Items whose first word is a number have the form "op id args…". ID
                            ' is always Args(1).
                            If Len(s) > 0 Then
                                s = Trim(s)
                                Args = Split(s, " ")
                                ID = Val("0" & Args(1))
343:
                                Select Case Val("0" & Args(0))
                                    Case 1
                                        ' Op 1 needs at least three words. Padding Args to index 7
                                        ' turns missing values into Val("0") = 0. For example, "1
                                        ' 4 2" calls with ID 4, value 2 and five zeros.
                                        If UBound(Args) >= 2 Then
                                            If UBound(Args) < 7 Then ReDim Preserve Args(7)
                                            VELDADEXManager.Instance.CallElevator(ID, Val("0" & Args(2)), Val("0" & Args(3)), Val("0" & Args(4)), Val("0" & Args(5)), Val("0" & Args(6)), Val("0" & Args(7)))
                                        End If
                                    Case 2
                                        Dim VELDADEXMask As New VELDADEXMask()
                                        Dim VELDADEXFloor As VELDADEXFloor
                                        Dim OpeningTimeMillis As UShort = 5000
                                        ' For op 2, Args(3) is the card code, Args(4) and Args(5)
                                        ' are the DOP ids, and Args(6) is a floor mask. Character
                                        ' i of the mask sets front access for floor i, and
                                        ' character i+200 sets rear access.
                                        Dim CardCode As String = Args(3)
                                        VELDADEXMask.DOPid = Val("0" & Args(4))
                                        VELDADEXMask.DOPFloorID = Val("0" & Args(5))
                                        For i = 1 To 200
                                            VELDADEXFloor = New VELDADEXFloor()
                                            VELDADEXFloor.FloorID = i
                                            Dim f1 As String = Mid$(Args(6), i, 1)
                                            Select Case f1
                                                Case "0"
                                                    VELDADEXFloor.DestinationFront = False
                                                Case "1"
                                                    VELDADEXFloor.DestinationFront = True
                                            End Select
                                            Dim f2 As String = Mid$(Args(6), i + 200, 1)
                                            Select Case f2
                                                Case "0"
                                                    VELDADEXFloor.DestinationRear = False
                                                Case "1"
                                                    VELDADEXFloor.DestinationRear = True
                                            End Select
                                            ' Only floors with front or rear set are added to the
                                            ' mask. For example, "1" at position 3 and "1" at
                                            ' position 205 add floor 3 as front and floor 5 as
                                            ' rear.
                                            If VELDADEXFloor.DestinationFront Or VELDADEXFloor.DestinationRear Then
                                                VELDADEXMask.Floors.Add(VELDADEXFloor)
                                            End If
                                        Next i
                                        VELDADEXManager.Instance.AccessGrantedDOP(ID, OpeningTimeMillis, CardCode, VELDADEXMask)
                                    Case 3
                                        'contains a VELDADEXFloor obj for each floor which drop allowed
                                        Dim VELDADEXMask As New VELDADEXMask()
                                        Dim VELDADEXFloor As VELDADEXFloor
                                        ' Op 3 reads the mask in the same way as op 2, but Args(4)
                                        ' and Args(5) are the elevator group and elevator ids, and
                                        ' the call is AccessGrantedCOP. Both ops use a fixed
                                        ' opening time of 5000 milliseconds.
                                        VELDADEXMask.ElevatorGroupID = Val("0" & Args(4))
                                        VELDADEXMask.ElevatorID = Val("0" & Args(5))
                                        Dim OpeningTimeMillis As UShort = 5000
                                        Dim CardCode As String = Args(3)
                                        For i = 1 To 200
                                            VELDADEXFloor = New VELDADEXFloor()
                                            VELDADEXFloor.FloorID = i
                                            Dim f1 As String = Mid$(Args(6), i, 1)
                                            Select Case f1
                                                Case "0"
                                                    VELDADEXFloor.DestinationFront = False
                                                Case "1"
                                                    VELDADEXFloor.DestinationFront = True
                                            End Select
                                            Dim f2 As String = Mid$(Args(6), i + 200, 1)
                                            Select Case f2
                                                Case "0"
                                                    VELDADEXFloor.DestinationRear = False
                                                Case "1"
                                                    VELDADEXFloor.DestinationRear = True
                                            End Select
                                            If VELDADEXFloor.DestinationFront Or VELDADEXFloor.DestinationRear Then
                                                VELDADEXMask.Floors.Add(VELDADEXFloor)
                                            End If
                                        Next i
                                        VELDADEXManager.Instance.AccessGrantedCOP(ID, OpeningTimeMillis, CardCode, VELDADEXMask)
                                End Select
                                Add_List(s)
                            End If
                    End Select
                End If

400:            gbl_errnum = 0

            End While

401:        FileClose(file_handle)
            ' When every item has been read, the working copy is deleted so it is not read again.
            Kill(LocalPath & "\" & fn)
            FileRead = False
        Else
            ' Nothing was found, so only the re-entry guard needs to be released.
            Exec_Flag = False
            Exit Sub
        End If

403:    FileRead = False
        Exec_Flag = False

500:
        Exit Sub

err_exec_cmds:
        errName = "err_exec_cmds"
        show_err(errName & ":  " & Err.Description)
        ' Error 52 is the runtime's bad-file-name-or-number error. It ends the run with the file
        ' closed and both flags cleared. Any other error resumes at the next statement.
        If Err.Number = 52 Then
            FileClose(file_handle)
            FileRead = False
            Exec_Flag = False
            Exit Sub
        End If
        Resume Next

    End Sub

    ''' <summary>
    ''' Any exception that escapes Main_Process is logged between two fatal-error lines, and then
    ''' the driver shuts down.
    ''' </summary>
    Public Sub main_ProcessRunner()
        Try
            Main_Process()
        Catch ex As Exception
            Logger.Instance.LoggerWriteLine(Enums.ISLoggingLevel.Normal_Error_Warning, "DRIVER FATAL ERROR")
            Logger.Instance.LogException(Enums.ISLoggingLevel.Normal_Error_Warning, ex)
            Logger.Instance.LoggerWriteLine(Enums.ISLoggingLevel.Normal_Error_Warning, "DRIVER FATAL ERROR")
            Shutdown()
        End Try
    End Sub

    '****************************************************
    '*****************  Main_Process ********************
    '****************************************************
    Public Sub Main_Process()

        On Error GoTo err_Main_Process

        Dim sTime As String
        Dim sEvent As String
        Dim sNode As String
        Dim sHall As String
        Dim sDeviceID As String
        Dim sDeviceID1 As String
        Dim lctr As UInt32
        Dim block As UInt32
        Dim n As UInt32
        Dim val_flag As Boolean
        Dim file_handle As Integer
        Dim pf As Boolean
        Dim dim_flag As Boolean
        Dim card_num As String
        Dim msg_name As String
        Dim timeout As Integer
        Dim CardCode, CardSite, pin_num, mwd, nam, eDN, modd As String
        Dim sid, stn, mwd1 As String

        Dim ControllerStatusCheckTimeLog(255) As DateTime
        Dim scn As String
        Dim mess As ISMessage

        ' Each pass sleeps for TIMER_START_DELAY milliseconds. TimerCount starts at zero so the
        ' first license check comes after a full count.
        timeout = TIMER_START_DELAY
        TimerCount = 0

        For block = 0 To 254
            ControllerStatusCheckTimeLog(block) = Today
        Next

        While Shutdown_Flag = False


            scn = ""


200:        If FileRead = False Then
                ' Exec_CMDs runs only when no command file is open and the Commands folder
                ' contains a file.
                scn = Dir(LocalPath & "\Commands\*.*")
                If Len(scn) > 0 Then
                    Exec_CMDs()
                End If
            End If

401:        mess = VELDADEXManager.Instance.GetMessageFromQueue()
            ' Process2 runs on every pass, whether or not a command file was handled.
            Process2()

            Thread.Sleep(timeout)

        End While

        Exit Sub

err_Main_Process:
        errName = "err_Main_Process"
        ' lctr and the field values are reported for diagnosis. Resume Next keeps the loop running
        ' after an error.
        show_err("Main_Process:  (" & lctr & "):  " & Err.Description)
        show_err("Main Process:  Fields:  1=" & sTime & ",2=" & sEvent & ",3=" & sDeviceID & ",4=" & sNode & ",5=" & sDeviceID1 & ",6=" & sHall)
        Resume Next

    End Sub

    ''' <summary>
    ''' Handles per-pass housekeeping: event files, a license check every 101 passes, and screen
    ''' refresh for the driver and each online controller.
    ''' </summary>
    Private Sub Process2()

        On Error GoTo err_Process2

        Dim tlock As Integer
        Dim i As Short
        Dim Info As String
        Dim d_stat As Short
        Dim ll As String
        Dim agc, agd, lkcom, d_com As String
        Dim d_add, d_sn, osrs As String
        Dim rail_item As Short
        Dim rail_state As Short
        Dim loop_counter As Short

        ll = ""
        d_stat = 0

        Write_Out = True

L1410:

        Process_Evt_Files()

L1415:  TimerCount = TimerCount + 1
        ' TimerCount goes above 100 on the 101st call. The reader count is then compared with the
        ' licensed door count, and a count over the limit logs HS003 and shuts the driver down.
        If TimerCount > 100 Then
            OS.ReaderCount = DoorCount()
            If OS.ReaderCount > OS.Features.Doors Then
                agd = "" & Driver_ID
                I_logevent("", agd, "HS003", "", 103, "License Exceeded")
                Add_List("License Exceeded:  You've exceeded the maximum allowed sub-controllers for this license.  Reader License=" & OS.Features.Doors & "  ReaderCount=" & OS.ReaderCount)
                Shutdown()
            End If
            TimerCount = 0
        End If


L1425:
        ' Write_Out is set to True on entry, so the driver screen is refreshed unless something in
        ' between clears it.
        If Write_Out = True Then
            Scrn_Driver(Driver_ID)
        End If

L1715:

        ' Controllers 0 to 254 are checked, and only those with status 1 are refreshed.
        For i = 0 To 254
            If Controller(i).Status = 1 Then
                Scrn_Controller(i)
            End If
        Next

        Exit Sub

err_Process2:
        errName = "err_Process2"
        show_err(errName & ":  " & Err.Description)
        Resume Next

    End Sub

End Module
