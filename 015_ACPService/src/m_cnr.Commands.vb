' Drains one queued command file per call from the Commands folder under LocalPath. A file is
' chosen by extension priority, moved to LocalPath and read line by line, and each line is
' dispatched either on a three-letter keyword or on a leading numeric code. Most numeric codes
' become controller operations queued through Add_Q for the controller number held in nret. User,
' fingerprint template, authorization, time zone, holiday and in/out rows are instead collected
' into CRLF-joined buffers during the loop and written as single Write_Table entries after the
' file closes. Exec_Flag blocks re-entry and is cleared before every Exit Sub, and the Controller
' fields changed here are written only inside SyncLock lockStatusUpdate.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports ZKInterface
Partial Module m_cnr

    ''' <summary>
    ''' Handles at most one command file per call, because each Dir lookup below returns only the
    ''' first matching name. Callers are expected to call this repeatedly to drain the folder.
    ''' </summary>
    Public Sub Exec_CMDs()
        ' Any runtime error jumps to err_exec_cmds. For every error number except 52, that handler
        ' resumes at the next statement, so a line with too few fields skips only the failing
        ' statement and processing goes on.
        On Error GoTo err_exec_cmds

        Dim strFile As String = "", Handle As Short, q As Short, strInfo As String = ""
        ' nret is the controller number that queued operations target. It is not reset between
        ' lines, so a command that does not set it reuses the previous line's value, and the
        ' buffered writes after the loop all go to the value left by the last line.
        Dim MsgErr As UInteger, iReader As Short, strComm As String, comma As Integer, nret As UInteger
        Dim retstr() As String, strLine As String, flg As Boolean, t15 As Boolean = False
        Dim strBits As String, tfKey As String = "", iAntiOut As Boolean = False, iAliasCmd As String = ""
        Dim strItem As String, ik As ULong, strTZ As UInteger, strInitTZ As String
        Dim UsrRegion As Short, istestf As Boolean, iAntiTimeout As Integer
        Dim strHol As String = "", Expass As Boolean = False, strTmp As String = "", mKey As String = ""
        Dim tzFlag As Boolean = False, vxKey As String = "", InOutFlag As Boolean = False, strInOut As String = ""
        Dim iCmd As Integer, ledMode As ZKLedMode, ledMode2 As ZKLedMode

        flg = False
        ' Re-entry guard: a second call while a file is being processed returns at once. Every
        ' exit path must clear Exec_Flag, otherwise no later call would ever process another file.
        If Exec_Flag Then Exit Sub
        Exec_Flag = True
        istestf = False
        nret = 0
        ' Search order is .stp, then .cm0, .cm1, .cm2, any .cm*, then *_D.*, *_U.* and finally any
        ' file at all, so higher-priority kinds are always handled before lower ones that are
        ' already waiting.
        strFile = Dir(LocalPath & "\Commands\*.stp", vbNormal)
        If Len(strFile) = 0 Then strFile = Dir(LocalPath & "\Commands\*.cm0", vbNormal)
        If Len(strFile) = 0 Then strFile = Dir(LocalPath & "\Commands\*.cm1", vbNormal)
        If Len(strFile) = 0 Then strFile = Dir(LocalPath & "\Commands\*.cm2", vbNormal)
        If Len(strFile) = 0 Then strFile = Dir(LocalPath & "\Commands\*.cm*", vbNormal)
        If Len(strFile) = 0 Then
            strFile = Dir(LocalPath & "\Commands\*_D.*", vbNormal)
            ' For the last three patterns the final three characters of the file name are taken as
            ' the controller number. For example "X_D.007" gives nret 7, and istestf marks the
            ' file as belonging to one controller.
            If strFile <> "" Then nret = Val(Right(strFile, 3)) : istestf = True
        End If
        If Len(strFile) = 0 Then
            strFile = Dir(LocalPath & "\Commands\*_U.*", vbNormal)
            If strFile <> "" Then nret = Val(Right(strFile, 3)) : istestf = True
        End If
        If Len(strFile) = 0 Then
            strFile = Dir(LocalPath & "\Commands\*.*", vbNormal)
            If strFile <> "" Then nret = Val(Right(strFile, 3)) : istestf = True
        End If
        If Len(strFile) > 0 Then
            ' Per-controller files are routed by the controller's Status. With 0 or 2 the file is
            ' moved into CBuffer and the call ends without executing it. With 1, older parked
            ' files for that controller are removed, a copy is kept in CBuffer, and the file is
            ' then executed. Any other status skips the buffering.
            If istestf Then
                Select Case Controller(nret).Status
                    Case 0, 2 ' offline
                        FileCopy(LocalPath & "\Commands\" & strFile, LocalPath & "\CBuffer\" & strFile)
                        Kill(LocalPath & "\Commands\" & strFile)
                        Exec_Flag = False
                        Exit Sub
                    Case 1  ' delete Cmd Buffer
                        ' The extension is padded to three digits, so nret 7 matches "*.007". The
                        ' Dir test comes first because Kill raises an error when no file matches
                        ' the pattern.
                        If Dir(LocalPath & "\CBuffer\*." & Right("000" & nret, 3), vbNormal) <> "" Then Kill(LocalPath & "\CBuffer\*." & Right("000" & nret, 3))
                        FileCopy(LocalPath & "\Commands\" & strFile, LocalPath & "\CBuffer\" & strFile)
                End Select
            End If
            q = 1

            'Copy to command file buffer

            FileCopy(LocalPath & "\Commands\" & strFile, LocalPath & "\" & strFile)
            ' The command file leaves Commands before it is read, so the next call's Dir search
            ' cannot pick it up again. The working copy in LocalPath is deleted on each exit path
            ' below.
            Kill(LocalPath & "\Commands\" & strFile)
            ' FileRead is true only while the working copy is open, and is reset on each path that
            ' closes it.
            FileRead = True
            Handle = FreeFile()
            ' The working copy is opened for sequential input so that Input can read it field by
            ' field.
            FileOpen(Handle, LocalPath & "\" & strFile, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
            q = 0
            UsrRegion = 0

            ' gbl_errnum is checked before each read and cleared after each line. If it is nonzero
            ' at the check, the rest of the file is abandoned and nothing collected in the buffers
            ' is written.
            gbl_errnum = 0
            Do While Not EOF(Handle)
                ' This abort path closes and deletes the working copy without running the
                ' Write_Table flushes that follow the loop.
                If gbl_errnum > 0 Then
                    FileClose(Handle)
                    FileRead = False
                    Exec_Flag = False
                    Kill(LocalPath & "\" & strFile)
                    Exit Sub
                End If
                ' Input reads one comma- or line-delimited field at a time. Fields inside a
                ' command must therefore be separated by spaces, since a comma would split the
                ' line into separate commands.
                Input(Handle, strInfo)
                strInfo = Trim(strInfo)

                Log_Error_Events("Received Command " & strInfo)
                ' A space is appended to one-word lines so that Split always yields at least two
                ' elements and retstr(1) exists. For example "scd" becomes "scd " and splits to
                ' {"scd", ""}.
                If InStr(strInfo, " ") = 0 Then
                    strInfo = strInfo + " "
                End If

                If InStr(strInfo, " ") Then
                    retstr = Split(strInfo, " ")
                    ' Keywords are matched case-insensitively on their first three characters, so
                    ' "POLL" and "poll" both hit "pol". A line starting with digits, such as "304
                    ' ...", matches no keyword and falls to the numeric parser in Case Else.
                    Select Case LCase(Left(retstr(0), 3))
                        Case "ali"
                            ' Prefixing "0" makes an empty field read as 0. It also stops Val at a
                            ' minus sign, so "-5" becomes "0-5" and reads as 0.
                            AliasRID = Val("0" & retstr(1))
                            AliasID = Val("0" & retstr(2))
                        Case "scd"
                            Search_Device()
                        Case "cnr"
                            ' The controller number for the refresh comes from the first field
                            ' after the keyword.
                            Refresh_Controller_Name(Val(retstr(1)))
                        Case "cnd"
                            Controller_Description = Val(retstr(1))
                        Case "ntc"
                            NoTimeScheduleCMD = Val("0" & retstr(1))
                        Case "dnl"
                            ' Starts download.exe from RemotePath hidden. Shell returns the
                            ' process id, which is stored in comma and not used further here.
                            comma = Shell(RemotePath & "\download.exe", AppWinStyle.Hide)
                        ' Closes and deletes the working copy before Shutdown, so the shutdown
                        ' command is not replayed, and any lines after it in the file are
                        ' discarded.
                        Case "fin"      '  Shutdown Driver 
                            FileClose(Handle)
                            Kill(LocalPath & "\" & strFile)
                            FileRead = False
                            ' Time to abort whats left of the service
                            Log_Error_Events("Driver has received a command to shutdown from the remote host.")
                            Shutdown()
                            Exec_Flag = False
                            Exit Sub
                        Case "pol"
                            ' Takes up to ten characters after the text "POLL". InStr is
                            ' case-sensitive here, so a lower-case "poll" gives 0 and Mid starts
                            ' at position 5. Worked example: "POLL 7 1" yields "7 1", nret 7, and
                            ' the broadcast branch below.
                            strInfo = Trim(Mid(strInfo, InStr(strInfo, "POLL") + 5, 10))
                            If strInfo <> "" Then nret = Val(retstr(1))
                            FileClose(Handle)
                            Kill(LocalPath & "\" & strFile)
                            FileRead = False

                            ' The branch reads the last character only when the remainder contains
                            ' a space. "7 1" selects i_Init, while "7" alone or "7 0" takes the
                            ' controller offline.
                            Select Case If(InStr(strInfo, " ") > 0, Right(strInfo, 1), "")
                                Case "1"    'Broadcast on all doors
                                    Call i_Init(Driver_ID & "." & nret)
                                Case Else    ' For offline or Broadcast off doors
                                    Go_Offline(nret)
                                    ' MUST adjust the SD_Status flag manually
                                    Write_Info("Status_Drivers", "" & nret, "", "\Status\Driver")

                            End Select
                            ' A poll ends the call, and any lines after it in the file have
                            ' already been discarded with the working copy.
                            Exec_Flag = False
                            Exit Sub

                        ' Discards the working copy and every remaining line without acting on
                        ' them.
                        Case "ini"
                            FileClose(Handle)
                            Kill(LocalPath & "\" & strFile)
                            FileRead = False
                            Exec_Flag = False
                            Exit Sub

                        ' These keywords are accepted and ignored. Matching them here keeps them
                        ' out of the numeric parser.
                        Case "ram"
                        Case "sa_"
                        Case "dbg"
                            ' Uses the last character of the line as the debug level. "dbg 2"
                            ' gives 2, while a bare "dbg" becomes "dbg " and gives 0.
                            Debug_Mode = Val(Right(strInfo, 1))
                        ' Clears every pending command file as well as the current one, logs event
                        ' SE041, and ends the call.
                        Case "clr"   ' Clear All = clr
                            FileClose(Handle)
                            ' The Dir test prevents Kill from raising an error when the Commands
                            ' folder is already empty.
                            If Dir(LocalPath & "\Commands\*.*", FileAttribute.Normal) <> "" Then Kill(LocalPath & "\Commands\*.*")
                            Kill(LocalPath & "\" & strFile)
                            FileRead = False
                            Dim Err_num As String = "0"
                            I_logevent(Err_num, "" & Driver_ID, "SE041", "", 0, "")
                            Exec_Flag = False
                            Exit Sub
                        Case Else
                            ' Numeric commands take the form "code field1 field2 ...". The line is
                            ' trimmed and split again so the padding space added earlier does not
                            ' become an extra empty field.
                            If Len(strInfo) > 0 Then
                                strInfo = Trim(strInfo)
                                retstr = Split(strInfo)
                                ' Field 2 becomes the default controller number only when it
                                ' exists. Many codes below override it with field 1 instead.
                                If UBound(retstr) >= 2 Then nret = Val("0" & retstr(2))
                                iCmd = Val("0" & retstr(0))
                                Select Case iCmd
                                    ' Clears the controller's serial values, status and poll
                                    ' counter under the lock, publishes the change through
                                    ' Driver_Status_Update, and only then takes the controller
                                    ' offline.
                                    Case 15      ' Reset
                                        nret = Val("0" & retstr(1))
                                        SyncLock lockStatusUpdate
                                            Controller(nret).Serial_Num = ""
                                            Controller(nret).SN = ""
                                            Controller(nret).Status = 0
                                            Controller(nret).Polly = 0
                                        End SyncLock
                                        Driver_Status_Update(nret)
                                        Go_Offline(nret)
                                    ' Maps positional fields 4 to 43 onto per-door parameters for
                                    ' doors 1 to 4, sent as four separate Set_Param batches of
                                    ' "Name=value" pairs joined by commas.
                                    Case 115
                                        strTmp = "Door1Drivertime=" & Val("0" & retstr(4)) & ",Door2Drivertime=" & Val("0" & retstr(5)) & _
                                            ",Door3Drivertime=" & Val("0" & retstr(6)) & ",Door4Drivertime=" & Val("0" & retstr(7))
                                        strTmp = strTmp & ",Door1Detectortime=" & Val("0" & retstr(8)) & ",Door2Detectortime=" & Val("0" & retstr(9)) & _
                                            ",Door3Detectortime=" & Val("0" & retstr(10)) & ",Door4Detectortime=" & Val("0" & retstr(11))
                                        strTmp = strTmp & ",Door1REXTimeout=" & Val("0" & retstr(16)) & ",Door2REXTimeout=" & Val("0" & retstr(17)) & _
                                            ",Door3REXTimeout=" & Val("0" & retstr(18)) & ",Door4REXTimeout=" & Val("0" & retstr(19))
                                        Add_Q(nret, "Set_Param", strTmp)
                                        strTmp = "Door1SensorType=" & Val("0" & retstr(12)) & ",Door2SensorType=" & Val("0" & retstr(13)) & _
                                            ",Door3SensorType=" & Val("0" & retstr(14)) & ",Door4SensorType=" & Val("0" & retstr(15))
                                        ' Door valid time zones pass through First_Man instead of
                                        ' being sent raw like the other values.
                                        strTmp = strTmp & ",Door1ValidTZ=" & First_Man(Val("0" & retstr(40))) & ",Door2ValidTZ=" & First_Man(Val("0" & retstr(41))) & _
                                            ",Door3ValidTZ=" & First_Man(Val("0" & retstr(42))) & ",Door4ValidTZ=" & First_Man(Val("0" & retstr(43)))
                                        strTmp = strTmp & ",Door1Intertime=" & Val("0" & retstr(20)) & ",Door2Intertime=" & Val("0" & retstr(21)) & _
                                            ",Door3Intertime=" & Val("0" & retstr(22)) & ",Door4Intertime=" & Val("0" & retstr(23))
                                        Add_Q(nret, "Set_Param", strTmp)
                                        ' Request-to-exit input values are inverted as 1 minus the
                                        ' field: "1" sends 0, while "0" or an empty field sends 1.
                                        strTmp = "Door1REXInput=" & (1 - Val("0" & retstr(24))) & ",Door2REXInput=" & (1 - Val("0" & retstr(25))) & _
                                            ",Door3REXInput=" & (1 - Val("0" & retstr(26))) & ",Door4REXInput=" & (1 - Val("0" & retstr(27)))
                                        strTmp = strTmp & ",Door1KeepOpenTimeZone=" & Val("0" & retstr(28)) & ",Door2KeepOpenTimeZone=" & Val("0" & retstr(29)) & _
                                            ",Door3KeepOpenTimeZone=" & Val("0" & retstr(30)) & ",Door4KeepOpenTimeZone=" & Val("0" & retstr(31))
                                        strTmp = strTmp & ",Door1VerifyType=" & Val("0" & retstr(32)) & ",Door2VerifyType=" & Val("0" & retstr(33)) & _
                                            ",Door3VerifyType=" & Val("0" & retstr(34)) & ",Door4VerifyType=" & Val("0" & retstr(35))
                                        Add_Q(nret, "Set_Param", strTmp)
                                        strTmp = "Door1CloseAndLock=" & Val("0" & retstr(36)) & ",Door2CloseAndLock=" & Val("0" & retstr(37)) & _
                                            ",Door3CloseAndLock=" & Val("0" & retstr(38)) & ",Door4CloseAndLock=" & Val("0" & retstr(39))
                                        ' First-card-open is always switched off on all four
                                        ' doors, whatever the input line contains.
                                        strTmp = strTmp & ",Door1FirstCardOpenDoor=0,Door2FirstCardOpenDoor=0,Door3FirstCardOpenDoor=0,Door4FirstCardOpenDoor=0"
                                        Add_Q(nret, "Set_Param", strTmp)
                                        strTmp = ""
                                    ' Used only when the line has exactly six fields. Add_UserAuth
                                    ' is called with the region from field 5, the controller from
                                    ' field 2, then fields 4 and 3. Its row is collected in strHol
                                    ' and written as a single userauthorize table after the loop.
                                    Case 116   ' Write New User
                                        nret = Val(retstr(2))
                                        If UBound(retstr) = 5 Then
                                            UsrRegion = Val("0" & retstr(5))
                                            strItem = Add_UserAuth(UsrRegion, nret, Val("0" & retstr(4)), Val("0" & retstr(3)))
                                            ' strHol is not used by the 9304 path, which
                                            ' sends its own authorisation.
                                            If strHol = "" Then
                                                strHol = strItem
                                            Else
                                                strHol = strHol & vbCrLf & strItem
                                            End If
                                            Expass = True
                                        End If
                                    ' Used only with exactly nine fields. Fields 3 to 8 form one
                                    ' tab-separated inoutfun row, collected in strInOut and
                                    ' written after the loop.
                                    Case 117
                                        If UBound(retstr) = 8 Then
                                            strItem = "Index=" & Val("0" & retstr(3)) & vbTab & "EventType=" & Val("0" & retstr(4)) & _
                                            vbTab & "InAddr=" & Val("0" & retstr(5)) & vbTab & "OutType=" & Val("0" & retstr(6)) & vbTab & "OutAddr=" & _
                                            Val("0" & retstr(7)) & vbTab & "OutTime=" & Val("0" & retstr(8))
                                            If strInOut = "" Then
                                                strInOut = strItem
                                            Else
                                                strInOut = strInOut & vbCrLf & strItem
                                            End If
                                            InOutFlag = True
                                        End If
                                    Case 118
                                    ' Wipes the controller's whole inoutfun table. The delete is
                                    ' queued during the loop and the collected rows only after it,
                                    ' so within one file a 119 line is queued ahead of the 117
                                    ' rows whatever their order in the file.
                                    Case 119   ' Clear Data
                                        Add_Q(nret, "Delete_Table", "inoutfun|")
                                    Case 206   ' Send a Firmware File from remote to Controller
                                        ' The firmware file is queued only if emfw.cfg exists
                                        ' under RemotePath\Firmware\<Driver_ID>-<nret>.
                                        strComm = Dir(RemotePath & "\Firmware\" & Driver_ID & "-" & nret & "\emfw.cfg", vbNormal)
                                        If strComm <> "" Then Add_Q(nret, "SetDeviceFileData", RemotePath & "\Firmware\" & Driver_ID & "-" & nret & "\emfw.cfg")
                                    ' Field 3 sets the turnstile mode, field 4 the interlock and
                                    ' field 5 the alarm state. DateTime, WatchDog, OutTimeUnit and
                                    ' Door4ToDoor2 are sent with fixed values.
                                    Case 208
                                        'TripodTurnstileFunOn:	 0-Entrance fun; 1-Entrance out fun;2-Entrance and out fun
                                        strTmp = "DateTime=1,TripodTurnstileFunOn=" & Val("0" & retstr(3)) & ",Door4ToDoor2=0,InterLock=" & Val("0" & retstr(4)) & ",WatchDog=1"
                                        'FixAlarmState	0:off alarm signal output;
                                        'FixAlarmState	5:remain alarm output;
                                        strTmp = strTmp & ",OutTimeUnit=100" & ",FixAlarmState=" & Val("0" & retstr(5))
                                        Add_Q(nret, "Set_Param", strTmp)
                                        strTmp = ""
                                    ' When field 3 is 1, all four doors get time zone 101, the
                                    ' same id as the fixed row appended after uploaded time zones
                                    ' at the end of this method. Any other value sets 0.
                                    Case 215
                                        Select Case Val("0" & retstr(3))
                                            Case 1
                                                strTmp = "Door1ValidTZ=101,Door2ValidTZ=101,Door3ValidTZ=101,Door4ValidTZ=101"
                                            Case Else
                                                strTmp = "Door1ValidTZ=0,Door2ValidTZ=0,Door3ValidTZ=0,Door4ValidTZ=0"
                                        End Select
                                        Add_Q(nret, "Set_Param", strTmp)
                                    ' Records an in/out value in the controller's InOut array at
                                    ' the index in field 3. Nothing is queued for the device.
                                    Case 216
                                        SyncLock lockStatusUpdate
                                            Controller(nret).InOut(Val("0" & retstr(3))) = Val("0" & retstr(4))
                                        End SyncLock
                                    ' Queues an output operation with the current controller
                                    ' number in the second position.
                                    Case 300
                                        Add_Q(nret, "Output", "0|" & nret & "|0|0")
                                    Case 301
                                        ' A bare "301" with no space skips everything. Otherwise
                                        ' field 1 selects the controller, server settings are
                                        ' queued first only when Middleware_Flag is 1, then the
                                        ' reboot, and any parked CBuffer files for that controller
                                        ' are deleted.
                                        MsgErr = InStr(strInfo, " ")
                                        If MsgErr <> 0 Then
                                            nret = Val("0" & retstr(1))
                                            If Middleware_Flag = 1 Then
                                                Add_Q(nret, "Set_Param", "WebServerURL=http://" & R_Driver("IP_Address") & ":8089")
                                                Add_Q(nret, "Set_Param", "CheckServerInterval=3")
                                                Add_Q(nret, "Set_Param", "HttpTimeOut=5")
                                            End If
                                            Add_Q(nret, "Set_Param", "Reboot=1")
                                            strComm = Dir(LocalPath & "\CBuffer\*." & Right("000" & nret, 3), vbNormal)
                                            If strComm <> "" Then Kill(LocalPath & "\CBuffer\*." & Right("000" & nret, 3))
                                        End If
                                    Case 302
                                        nret = Val("0" & retstr(1))
                                        ' Fields 2 and 3 are passed through unchanged after
                                        ' "DateTime=1".
                                        Add_Q(nret, "Set_Param", "DateTime=1|" & retstr(2) & "|" & retstr(3))
                                    ' User record codes need at least 48 fields. Field 1 is the id
                                    ' used for templates and authorization, field 3 holds flags,
                                    ' field 4 is the card number used as both CardNo and Pin,
                                    ' field 6 the password, fields 41 and 42 the start and end
                                    ' times, and field 47 the group.
                                    Case 304, 2304, 4304, 5304, 9304
                                        If UBound(retstr) >= 47 Then
                                            For iFld As Integer = 0 To UBound(retstr)
                                                ' Tabs are removed from every field because tabs
                                                ' separate the row's own columns.
                                                retstr(iFld) = Replace(retstr(iFld), vbTab, "")
                                            Next
                                            ik = Val("0" & retstr(4))
                                            strTZ = Val("0" & retstr(5))
                                            retstr(6) = Replace(retstr(6), """", "")
                                            ' Only the last character of this padded Dec2Bin
                                            ' result is tested, at the date choice below.
                                            strBits = Right("00000000" & Dec2Bin(Val("0" & retstr(3))), 8)
                                            'Use datetimeadd function to make sure dates are correct.
                                            retstr(41) = Format(DateAdd("s", Val("0" & retstr(41)), "1/1/1970"), "yyyyMMdd")
                                            retstr(42) = Format(DateAdd("s", Val("0" & retstr(42)), "1/1/1970"), "yyyyMMdd")
                                            ' A password whose numeric value is 0 is sent empty.
                                            ' This also covers non-numeric text such as "abc",
                                            ' because Val("0abc") is 0.
                                            If Val("0" & retstr(6)) = 0 Then retstr(6) = ""

                                            ' Code 9304 handles one user immediately. Unless
                                            ' No_Card_Update is nonzero, it looks up the region on
                                            ' every line and queues deletion of any existing
                                            ' authorization and user row for the card. Other codes
                                            ' look up the region once per batch through t15,
                                            ' unless a 116 line has already set UsrRegion.
                                            Select Case Val("0" & retstr(0))
                                                Case 9304
                                                    If No_Card_Update = 0 Then
                                                        UsrRegion = OS.IS2_Lib.Region_Return(Driver_ID & "." & nret)
                                                        If Val("0" & ik) > 0 Then Add_Q(nret, "Delete_Table", "userauthorize|Pin=" & ik)
                                                        If Val("0" & ik) > 0 Then Add_Q(nret, "Delete_Table", "user|CardNo=" & ik)
                                                    End If
                                                Case Else
                                                    If Not t15 Then
                                                        If UsrRegion = 0 Then UsrRegion = OS.IS2_Lib.Region_Return(Driver_ID & "." & nret)
                                                        t15 = True
                                                    End If
                                            End Select

                                            ' A row is built only when the card number and the
                                            ' flags are both nonzero. For 9304, No_Card_Update
                                            ' must also be 0.
                                            If Val("0" & ik) > 0 And Val("0" & retstr(3)) > 0 And (Val("0" & retstr(0)) <> 9304 Or No_Card_Update = 0) Then
                                                ' When the flags end in "1" the supplied start and
                                                ' end dates are used. Otherwise both dates are fixed
                                                ' at 20100101.
                                                If Right(strBits, 1) = "1" Then
                                                    strItem = "CardNo=" & ik & vbTab & "Pin=" & ik & vbTab & "Password=" & retstr(6) & vbTab & "Group=" & _
                                                        Val("0" & retstr(47)) & vbTab & "StartTime=" & retstr(41) & vbTab & "EndTime=" & retstr(42)
                                                Else
                                                    strItem = "CardNo=" & ik & vbTab & "Pin=" & ik & vbTab & "Password=" & retstr(6) & vbTab & "Group=" & _
                                                        Val("0" & retstr(47)) & vbTab & "StartTime=20100101" & vbTab & "EndTime=20100101"
                                                End If

                                                ' User rows accumulate in tfKey, joined with CRLF,
                                                ' until they are written in bulk after the loop or
                                                ' sent by a 9304 line.
                                                If tfKey = "" Then
                                                    tfKey = strItem
                                                Else
                                                    tfKey = tfKey & vbCrLf & strItem
                                                End If
                                                ' For batch codes with DriverCardCount = 1,
                                                ' Num_Users is reset on the first row and then
                                                ' incremented, so it counts the rows in the batch.
                                                ' Three user lines leave it at 3.
                                                If Val("0" & retstr(0)) <> 9304 Then
                                                    If DriverCardCount = 1 Then
                                                        If tfKey = strItem Then
                                                            SyncLock lockStatusUpdate
                                                                Controller(nret).Num_Users = 0
                                                            End SyncLock
                                                        End If
                                                        SyncLock lockStatusUpdate
                                                            Controller(nret).Num_Users += 1
                                                        End SyncLock
                                                    End If
                                                End If

                                                ' On the three listed models, up to ten fingerprint
                                                ' slots are read for the id in field 1. Entries
                                                ' longer than three characters become templatev10
                                                ' rows: Valid=1 when the entry starts with "0",
                                                ' otherwise Valid=3, with the template taken from
                                                ' the third character on.
                                                Select Case LCase(Controller(nret).Model)
                                                    Case "inbio160", "inbio260", "inbio460"
                                                        For iFinger As Integer = 1 To 10
                                                            strLine = Read_TPL(retstr(1), iFinger - 1)
                                                            If Len(strLine) > 3 Then
                                                                If Left(strLine, 1) = "0" Then
                                                                    strItem = "Pin=" & ik & vbTab & "FingerID=" & iFinger & vbTab & "Valid=1" & vbTab & "Template=" & Mid(strLine, 3)
                                                                Else
                                                                    strItem = "Pin=" & ik & vbTab & "FingerID=" & iFinger & vbTab & "Valid=3" & vbTab & "Template=" & Mid(strLine, 3)
                                                                End If
                                                                If mKey = "" Then
                                                                    mKey = strItem
                                                                Else
                                                                    ' A Pin and FingerID pair already present in mKey is
                                                                    ' skipped, so the first template seen for a slot is
                                                                    ' the one kept.
                                                                    If InStr(mKey, "Pin=" & ik & vbTab & "FingerID=" & iFinger & vbTab) Then
                                                                    Else
                                                                        mKey = mKey & vbCrLf & strItem
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                End Select

                                                ' For 9304, the collected user rows are sent at once
                                                ' with this user's authorization through
                                                ' write_single_user, followed by any templates. The
                                                ' buffers and t15 are then cleared. Rows left in
                                                ' tfKey by earlier batch lines in the same file are
                                                ' included in this send.
                                                Select Case Val("0" & retstr(0))
                                                    Case 9304
                                                        If No_Card_Update = 0 Then
                                                            If Val("0" & ik) > 0 Then
                                                                strItem = Add_UserAuth(UsrRegion, nret, Val("0" & retstr(1)), ik)
                                                                Add_Q(nret, "write_single_user", tfKey & "|" & strItem & "|1")
                                                                tfKey = ""
                                                                strItem = ""
                                                                If mKey <> "" Then
                                                                    Select Case LCase(Controller(nret).Model)
                                                                        Case "inbio160", "inbio260", "inbio460"
                                                                            Add_Q(nret, "Write_Table", "templatev10|" & mKey & "|1")
                                                                            mKey = ""
                                                                    End Select
                                                                End If
                                                                ' Clearing t15 here stops the post-loop batch from
                                                                ' resending rows that 9304 has already sent.
                                                                t15 = False
                                                            End If
                                                        End If
                                                End Select
                                            End If
                                        End If
                                    ' Field 1 is the controller. With exactly four fields, field 3
                                    ' fills both of the last two positions. With five to eight
                                    ' fields, field 4 is used for the last position. Other lengths
                                    ' queue nothing.
                                    Case 307
                                        MsgErr = InStr(strInfo, " ")
                                        If MsgErr > 0 Then
                                            nret = Val("0" & retstr(1))
                                            Select Case UBound(retstr)
                                                Case 3
                                                    Add_Q(nret, "Output", "2|" & retstr(2) & "|" & retstr(3) & "|" & retstr(3))
                                                Case 4 To 7
                                                    Add_Q(nret, "Output", "2|" & retstr(2) & "|" & retstr(3) & "|" & retstr(4))
                                            End Select
                                        End If
                                    ' Always queues the output. Unless NoTimeScheduleCMD is set,
                                    ' value 2 in field 3 also sets the door's keep-open zone to 1
                                    ' and value 5 sets it to 0, each followed by resuming the door
                                    ' schedule.
                                    Case 308
                                        nret = Val("0" & retstr(1))
                                        Add_Q(nret, "Output", "1|" & retstr(2) & "|" & retstr(3) & "|0")
                                        If NoTimeScheduleCMD = 0 Then
                                            Select Case Val(retstr(3))
                                                Case 2
                                                    strTmp = "Door" & Val("0" & retstr(2)) & "KeepOpenTimeZone=1"
                                                    Add_Q(nret, "Set_Param", strTmp)
                                                    Add_Q(nret, "Resume_DoorSchedule", retstr(2))
                                                Case 5
                                                    strTmp = "Door" & Val("0" & retstr(2)) & "KeepOpenTimeZone=0"
                                                    Add_Q(nret, "Set_Param", strTmp)
                                                    Add_Q(nret, "Resume_DoorSchedule", retstr(2))
                                            End Select
                                        End If
                                    Case 311
                                        nret = Val("0" & retstr(1))
                                        ' Queues an output for the door in field 2 with 3 in the
                                        ' third position and field 3 in the last.
                                        Add_Q(nret, "Output", "1|" & retstr(2) & "|3|" & retstr(3))
                                    Case 314
                                        nret = Val("0" & retstr(1))
                                        ' Reads the door's configured schedule from device key
                                        ' "<Driver_ID>.<nret>.1.D<door>". For example Driver_ID 2,
                                        ' controller 5 and door 3 give "2.5.1.D3". A zero or
                                        ' missing value skips the Set_Param, but the schedule is
                                        ' still resumed.
                                        MsgErr = Val("0" & r_device("devices", Driver_ID & "." & nret & ".1.D" & retstr(2), "Time_Schedule"))
                                        If MsgErr > 0 Then
                                            strTmp = "Door" & Val("0" & retstr(2)) & "KeepOpenTimeZone=" & MsgErr
                                            Add_Q(nret, "Set_Param", strTmp)
                                        End If
                                        Add_Q(nret, "Resume_DoorSchedule", retstr(2))
                                    ' Field 4 picks the primary LED mode and field 5 the
                                    ' secondary. A code not listed leaves the variable as it was
                                    ' from an earlier 315 line in this call, or at its default
                                    ' value.
                                    Case 315
                                        nret = Val("0" & retstr(1))
                                        Select Case Val("0" & retstr(4))
                                            Case 0
                                                ledMode = ZKLedMode.Off
                                            Case 1
                                                ledMode = ZKLedMode.Red
                                            Case 2
                                                ledMode = ZKLedMode.Green
                                            Case 3
                                                ledMode = ZKLedMode.Yellow
                                            Case 4
                                                ledMode = ZKLedMode.Blue
                                            Case 5
                                                ledMode = ZKLedMode.White
                                            Case 8
                                                ledMode = ZKLedMode.RedFlash
                                            Case 9
                                                ledMode = ZKLedMode.GreenFlash
                                        End Select
                                        Select Case Val("0" & retstr(5))
                                            Case 1
                                                ledMode2 = ZKLedMode.Red
                                            Case 3
                                                ledMode2 = ZKLedMode.Yellow
                                            Case 4
                                                ledMode2 = ZKLedMode.Blue
                                        End Select
                                        ' The LED change goes straight to ZKManager instead of
                                        ' through Add_Q. Field 3 is passed as the second argument.
                                        ZKManager.Instance.ChangeLedColor(nret, Val("0" & retstr(3)), ledMode, ledMode2)
                                    ' Used only with exactly five fields. Field 3 picks the action
                                    ' for the door in field 4: 2 queues an output, while 4 to 8
                                    ' set the door's VerifyType to 11, 4, 1, 10 or 6 respectively.
                                    Case 321
                                        strInitTZ = ""
                                        MsgErr = InStr(strInfo, " ")
                                        If UBound(retstr) = 4 Then
                                            iAntiTimeout = -1
                                            Select Case Val("0" & retstr(3))
                                                Case 2
                                                    Add_Q(nret, "Output", "2|" & retstr(4) & "|2|255")
                                                Case 4
                                                    Add_Q(nret, "Set_Param", "Door" & Val("0" & retstr(4)) & "VerifyType=11")
                                                    strInitTZ = "RI007"
                                                Case 5
                                                    Add_Q(nret, "Set_Param", "Door" & Val("0" & retstr(4)) & "VerifyType=4")
                                                    strInitTZ = "RI005"
                                                Case 6
                                                    Add_Q(nret, "Set_Param", "Door" & Val("0" & retstr(4)) & "VerifyType=1")
                                                    strInitTZ = "RI013"
                                                Case 7
                                                    Add_Q(nret, "Set_Param", "Door" & Val("0" & retstr(4)) & "VerifyType=10")
                                                    strInitTZ = "RI014"
                                                Case 8
                                                    Add_Q(nret, "Set_Param", "Door" & Val("0" & retstr(4)) & "VerifyType=6")
                                                    strInitTZ = "RI015"
                                            End Select
                                        End If
                                    ' Table reads put the controller number first in the payload,
                                    ' ahead of the table name.
                                    Case 404
                                        nret = Val("0" & retstr(1))
                                        Add_Q(nret, "Read_Table", nret & "|user|")
                                    Case 406
                                        nret = Val("0" & retstr(1))
                                        Add_Q(nret, "Read_Table", nret & "|holiday|")
                                    Case 407
                                        nret = Val("0" & retstr(1))
                                        Add_Q(nret, "Read_Table", nret & "|timezone|")
                                    ' Requests door, Wiegand, anti-passback and turnstile
                                    ' parameters in four Get_Param batches. The names match those
                                    ' written by codes 115, 208, 911, 1102 and 9115.
                                    Case 408
                                        nret = Val("0" & retstr(1))
                                        strTmp = "DateTime,Door1Drivertime,Door2Drivertime,Door3Drivertime,Door4Drivertime"
                                        strTmp = strTmp & ",Door1Detectortime,Door2Detectortime,Door3Detectortime,Door4Detectortime"
                                        strTmp = strTmp & ",Door1REXTimeout,Door2REXTimeout,Door3REXTimeout,Door4REXTimeout"
                                        strTmp = strTmp & ",Door1SensorType,Door2SensorType,Door3SensorType,Door4SensorType"
                                        Add_Q(nret, "Get_Param", strTmp)
                                        strTmp = "Door1Intertime,Door2Intertime,Door3Intertime,Door4Intertime"
                                        strTmp = strTmp & ",Door1REXInput,Door2REXInput,Door3REXInput,Door4REXInput"
                                        strTmp = strTmp & ",Door1SupperPassWord,Door2SupperPassWord,Door3SupperPassWord,Door4SupperPassWord"
                                        strTmp = strTmp & ",Door1ForcePassWord,Door2ForcePassWord,Door3ForcePassWord,Door4ForcePassWord"
                                        Add_Q(nret, "Get_Param", strTmp)
                                        strTmp = "DefWGFmt_26,DefWGFmt_30,DefWGFmt_32,DefWGFmt_34"
                                        strTmp = strTmp & ",DefWGFmt_35,DefWGFmt_36,DefWGFmt_37,DefWgFmt_48,DefWGFmt_50,DefWGFmt_66"
                                        Add_Q(nret, "Get_Param", strTmp)
                                        strTmp = "AntiPassback,Door1InTimeAPB,Door2InTimeAPB,Door3InTimeAPB,Door4InTimeAPB,Door1KeepOpenTimeZone,Door2KeepOpenTimeZone,Door3KeepOpenTimeZone,Door4KeepOpenTimeZone"
                                        strTmp = strTmp & ",TripodTurnstileFunOn,Door4ToDoor2,InterLock,WatchDog,OutTimeUnit,FixAlarmState"
                                        strTmp = strTmp & ",Door1CloseAndLock,Door2CloseAndLock,Door3CloseAndLock,Door4CloseAndLock,Door1FirstCardOpenDoor,Door2FirstCardOpenDoor,Door3FirstCardOpenDoor,Door4FirstCardOpenDoor"
                                        Add_Q(nret, "Get_Param", strTmp)
                                    Case 409
                                        nret = Val("0" & retstr(1))
                                        Add_Q(nret, "Read_Table", nret & "|userauthorize|")
                                    Case 410
                                        nret = Val("0" & retstr(1))
                                        Add_Q(nret, "Read_Table", nret & "|inoutfun|")
                                    ' With six fields, the door in field 3 gets its super password
                                    ' from field 5 and its force password from field 4. With any
                                    ' other length both are sent empty. The target is the default
                                    ' controller from field 2.
                                    Case 911
                                        If UBound(retstr) = 5 Then
                                            strTmp = "Door" & Val("0" & retstr(3)) & "SupperPassWord=" & Val("0" & retstr(5)) & _
                                            ",Door" & Val("0" & retstr(3)) & "ForcePassWord=" & Val("0" & retstr(4))
                                        Else
                                            strTmp = "Door" & Val("0" & retstr(3)) & "SupperPassWord=" & ",Door" & Val("0" & retstr(3)) & "ForcePassWord="
                                        End If
                                        Add_Q(nret, "Set_Param", strTmp)
                                        strTmp = ""
                                    ' When field 1 is 0 or 4, the address change is applied with
                                    ' fields 3, 4, 6 and 5 in that order. In every case the
                                    ' controller in field 2 is then taken offline and, after a
                                    ' two-unit wait, initialised again.
                                    Case 998
                                        If UBound(retstr) >= 2 Then
                                            nret = Val(retstr(2))
                                            Select Case Val(retstr(1))
                                                Case 0, 4
                                                    Call Modify_IP(retstr(3), retstr(4), retstr(6), retstr(5))
                                            End Select
                                            Go_Offline(nret)
                                            OS.Wait(2)
                                            Call i_Init(Driver_ID & "." & nret)
                                        End If
                                    ' Codes 999, 1116, 9099 and 9103 take no action here. Like
                                    ' every numeric line, they still reach Add_List.
                                    Case 999
                                    ' Turns on auto-match for all four readers and sets the
                                    ' Wiegand formats from fields 3 to 12. Note the order: fields
                                    ' 10, 11 and 12 map to formats 50, 66 and 48. Reader Wiegand
                                    ' types are sent empty.
                                    Case 1102
                                        MsgErr = 1
                                        strTmp = "Reader1AutoMatch=" & MsgErr & ",Reader2AutoMatch=" & MsgErr & ",Reader3AutoMatch=" & MsgErr & ",Reader4AutoMatch=" & MsgErr
                                        strTmp = strTmp & ",DefWGFmt_26=" & retstr(3) & ",DefWGFmt_30=" & retstr(4) & ",DefWGFmt_32=" & retstr(5) & ",DefWGFmt_34=" & retstr(6)
                                        strTmp = strTmp & ",DefWGFmt_35=" & retstr(7) & ",DefWGFmt_36=" & retstr(8) & ",DefWGFmt_37=" & retstr(9) & _
                                            ",DefWGFmt_50=" & retstr(10) & ",DefWGFmt_66=" & retstr(11) & ",DefWGFmt_48=" & retstr(12)
                                        strTmp = strTmp & ",Reader1WGType=,Reader2WGType=,Reader3WGType=,Reader4WGType="
                                        Add_Q(nret, "Set_Param", strTmp)
                                    ' Until a valid row has been collected, each 1103 line queues
                                    ' a wipe of the timezone table. A valid row needs exactly 34
                                    ' fields: field 3 is the zone id and fields 4 to 33 are three
                                    ' values each for Sunday to Saturday and the three holiday
                                    ' types.
                                    Case 1103
                                        If Not tzFlag Then Add_Q(nret, "Delete_Table", "timezone|")
                                        If UBound(retstr) = 33 Then
                                            strItem = "TimezoneId=" & Val("0" & retstr(3)) & vbTab
                                            strItem = strItem & "SunTime1=" & Val("0" & retstr(4)) & vbTab & "SunTime2=" & Val("0" & retstr(5)) & vbTab & "SunTime3=" & Val("0" & retstr(6)) & vbTab
                                            strItem = strItem & "MonTime1=" & Val("0" & retstr(7)) & vbTab & "MonTime2=" & Val("0" & retstr(8)) & vbTab & "MonTime3=" & Val("0" & retstr(9)) & vbTab
                                            strItem = strItem & "TueTime1=" & Val("0" & retstr(10)) & vbTab & "TueTime2=" & Val("0" & retstr(11)) & vbTab & "TueTime3=" & Val("0" & retstr(12)) & vbTab
                                            strItem = strItem & "WedTime1=" & Val("0" & retstr(13)) & vbTab & "WedTime2=" & Val("0" & retstr(14)) & vbTab & "WedTime3=" & Val("0" & retstr(15)) & vbTab
                                            strItem = strItem & "ThuTime1=" & Val("0" & retstr(16)) & vbTab & "ThuTime2=" & Val("0" & retstr(17)) & vbTab & "ThuTime3=" & Val("0" & retstr(18)) & vbTab
                                            strItem = strItem & "FriTime1=" & Val("0" & retstr(19)) & vbTab & "FriTime2=" & Val("0" & retstr(20)) & vbTab & "FriTime3=" & Val("0" & retstr(21)) & vbTab
                                            strItem = strItem & "SatTime1=" & Val("0" & retstr(22)) & vbTab & "SatTime2=" & Val("0" & retstr(23)) & vbTab & "SatTime3=" & Val("0" & retstr(24)) & vbTab
                                            strItem = strItem & "Hol1Time1=" & Val("0" & retstr(25)) & vbTab & "Hol1Time2=" & Val("0" & retstr(26)) & vbTab & "Hol1Time3=" & Val("0" & retstr(27)) & vbTab
                                            strItem = strItem & "Hol2Time1=" & Val("0" & retstr(28)) & vbTab & "Hol2Time2=" & Val("0" & retstr(29)) & vbTab & "Hol2Time3=" & Val("0" & retstr(30)) & vbTab
                                            strItem = strItem & "Hol3Time1=" & Val("0" & retstr(31)) & vbTab & "Hol3Time2=" & Val("0" & retstr(32)) & vbTab & "Hol3Time3=" & Val("0" & retstr(33))
                                            If vxKey = "" Then
                                                vxKey = strItem
                                            Else
                                                vxKey = vxKey & vbCrLf & strItem
                                            End If
                                            tzFlag = True
                                        End If
                                    ' Same pattern for holidays. The first line queues the table
                                    ' wipe, and each five-field line adds a row with date, type
                                    ' and a fixed Loop=2, written after the loop.
                                    Case 1104
                                        If Not iAntiOut Then Add_Q(nret, "Delete_Table", "Holiday|")
                                        If UBound(retstr) = 4 Then
                                            strItem = "Holiday=" & retstr(3) & vbTab & "HolidayType=" & retstr(4) & vbTab & "Loop=2"
                                            If iAliasCmd = "" Then
                                                iAliasCmd = strItem
                                            Else
                                                iAliasCmd = iAliasCmd & vbCrLf & strItem
                                            End If
                                            iAntiOut = True
                                        End If
                                    ' Deletes all users, plus templates on the three listed
                                    ' models, and zeroes the cached counts. It also clears tfKey,
                                    ' so user rows collected from earlier lines in the same file
                                    ' are dropped and will not be written.
                                    Case 1105
                                        Add_Q(nret, "Delete_Table", "user|")
                                        Select Case LCase(Controller(nret).Model)
                                            Case "inbio160", "inbio260", "inbio460"
                                                Add_Q(nret, "Delete_Table", "templatev10|")
                                        End Select
                                        SyncLock lockStatusUpdate
                                            Controller(nret).Num_Users = 0
                                            Controller(nret).BioCount = 0
                                        End SyncLock
                                        Driver_Status_Update(nret)
                                        tfKey = ""
                                        uWrite_Status(nret, 3)
                                    Case 1107
                                        Add_Q(nret, "Delete_Table", "userauthorize|")
                                    Case 1116
                                    ' Field 1 is the controller and field 2 the pin. Nothing is
                                    ' deleted unless field 3 is greater than 0.
                                    Case 2305
                                        nret = Val(retstr(1))
                                        If Val(retstr(3)) > 0 Then
                                            Add_Q(nret, "Delete_Table", "user|Pin=" & Val(retstr(2)))
                                            Add_Q(nret, "Delete_Table", "userauthorize|Pin=" & Val(retstr(2)))
                                            Select Case LCase(Controller(nret).Model)
                                                Case "inbio160", "inbio260", "inbio460"
                                                    Add_Q(nret, "Delete_Table", "templatev10|Pin=" & Val(retstr(2)))
                                            End Select
                                        End If
                                    Case 9099
                                    Case 9103
                                    ' Field 4 is used as the in-time anti-passback value for all
                                    ' four doors. Multi-card open is forced off on every door.
                                    Case 9115
                                        strTmp = "AntiPassback=" & Val("0" & retstr(3)) & ",Door1InTimeAPB=" & Val("0" & retstr(4)) & _
                                                ",Door2InTimeAPB=" & Val("0" & retstr(4)) & ",Door3InTimeAPB=" & Val("0" & retstr(4)) & _
                                                ",Door4InTimeAPB=" & Val("0" & retstr(4)) & ",InBIOTwoWay=" & Val("0" & retstr(5))
                                        strTmp = strTmp & ",Door1MultiCardOpenDoor=0,Door2MultiCardOpenDoor=0,Door3MultiCardOpenDoor=0,Door4MultiCardOpenDoor=0"
                                        Add_Q(nret, "Set_Param", strTmp)
                                        strTmp = ""
                                        ' Field 6 is turned into eight characters. Reader n takes
                                        ' character 9 minus n, so Reader1 uses the rightmost
                                        ' character and Reader8 the leftmost.
                                        strLine = Right("00000000" & Dec2Bin(retstr(6)), 8)
                                        iReader = 1
                                        Do
                                            strTmp = strTmp & ",Reader" & iReader & "IOState=" & Mid(strLine, 9 - iReader, 1)
                                            iReader += 1
                                        Loop Until iReader > 8
                                        Add_Q(nret, "Set_Param", strTmp)
                                        strTmp = ""
                                End Select
                                ' Every numeric line, recognised or not, is passed to Add_List
                                ' after it has been handled.
                                Add_List(strInfo)
                            End If

                    End Select
                End If
                ' Clearing the flag after each line means the check at the top of the loop only
                ' sees values that are present when the next read begins.
                gbl_errnum = 0
            Loop
            ' The file is closed and deleted before the buffered writes are queued. Each write
            ' below targets the nret left by the last line, so one file should address one
            ' controller.
            FileClose(Handle)
            FileRead = False
            Kill(LocalPath & "\" & strFile)
            ' All authorization rows from 116 lines go out as a single userauthorize write.
            If Expass = True Then
                Add_Q(nret, "Write_Table", "userauthorize|" & strHol & "|0")
                Expass = False
            End If
            ' The user and template batches are written only if a batch user line set t15 and no
            ' later 9304 line has cleared it.
            If t15 Then
                If tfKey <> "" Then
                    Add_Q(nret, "Write_Table", "user|" & tfKey & "|0")
                    tfKey = ""
                End If

                If mKey <> "" Then
                    Select Case LCase(Controller(nret).Model)
                        Case "inbio160", "inbio260", "inbio460"
                            Add_Q(nret, "Write_Table", "templatev10|" & mKey & "|0")
                            mKey = ""
                    End Select
                End If
                t15 = False
            End If
            ' A fixed zone 101 row, with Time1 set to 2359 and the other slots 0 for every day and
            ' holiday type, is appended to the uploaded zones. Two 1103 rows therefore produce
            ' three rows in the write.
            If tzFlag Then
                strItem = "TimezoneId=101" & vbTab
                strItem = strItem & "SunTime1=2359" & vbTab & "SunTime2=0" & vbTab & "SunTime3=0" & vbTab
                strItem = strItem & "MonTime1=2359" & vbTab & "MonTime2=0" & vbTab & "MonTime3=0" & vbTab
                strItem = strItem & "TueTime1=2359" & vbTab & "TueTime2=0" & vbTab & "TueTime3=0" & vbTab
                strItem = strItem & "WedTime1=2359" & vbTab & "WedTime2=0" & vbTab & "WedTime3=0" & vbTab
                strItem = strItem & "ThuTime1=2359" & vbTab & "ThuTime2=0" & vbTab & "ThuTime3=0" & vbTab
                strItem = strItem & "FriTime1=2359" & vbTab & "FriTime2=0" & vbTab & "FriTime3=0" & vbTab
                strItem = strItem & "SatTime1=2359" & vbTab & "SatTime2=0" & vbTab & "SatTime3=0" & vbTab
                strItem = strItem & "Hol1Time1=2359" & vbTab & "Hol1Time2=0" & vbTab & "Hol1Time3=0" & vbTab
                strItem = strItem & "Hol2Time1=2359" & vbTab & "Hol2Time2=0" & vbTab & "Hol2Time3=0" & vbTab
                strItem = strItem & "Hol3Time1=2359" & vbTab & "Hol3Time2=0" & vbTab & "Hol3Time3=0"
                vxKey = vxKey & vbCrLf & strItem
                Add_Q(nret, "Write_Table", "timezone|" & vxKey & "|0")
                tzFlag = False
            End If
            ' Holiday rows collected from 1104 lines are written in one call.
            If iAntiOut Then
                Add_Q(nret, "Write_Table", "holiday|" & iAliasCmd & "|0")
                iAntiOut = False
            End If
            ' In/out function rows collected from 117 lines are written in one call.
            If InOutFlag Then
                Add_Q(nret, "Write_Table", "inoutfun|" & strInOut & "|0")
                InOutFlag = False
            End If
        End If
        ' On the normal exit both flags are reset so the next call can pick up another file. ReDim
        ' then releases the split fields.
        FileRead = False
        Exec_Flag = False
        ReDim retstr(0)
        Exit Sub
err_exec_cmds:
        ' Error details are reported through show_err, tagged with the handler name.
        errName = "err_exec_cmds"
        show_err(errName & ":  " & Err.Description)
        ' Error 52, "Bad file name or number", stops processing: the handle is closed and both
        ' flags are cleared so later calls are not blocked.
        If Err.Number = 52 Then
            FileClose(Handle)
            FileRead = False
            Exec_Flag = False
        Else
            ' Every other error continues at the statement after the one that failed, so the rest
            ' of the line and the file are still processed.
            Resume Next
        End If
    End Sub

End Module
