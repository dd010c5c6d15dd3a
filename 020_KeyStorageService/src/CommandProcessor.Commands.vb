' Picks one command file from the Commands folder by a fixed order of filename patterns, copies it
' into LocalPath, deletes the original and reads the copy line by line, dispatching each line on
' its first token. Text tokens (dnl, fin, pol, ini, dbg, clr) handle driver-level actions, and
' several of them close and delete the file and end the run at once. Numeric codes set up card
' formats, access levels, users, keys and controller state through the KeySystemManager singleton.
' Card formats and full-download users are collected across the whole file and sent after the
' loop, using the controller number left in c_num by the last line that set it. Exec_Flag blocks
' re-entry and each return path sets it back to False, while FileRead is True while a command file
' is being read.
Imports System.Timers
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports ADODB
Imports modConv
Imports KeySystemsInterface
Imports System.Math
Imports System.Int32
Imports System.Net.Sockets

Partial Module CommandProcessor
#Region "Declarations"
    'Driver Paths
#End Region

    ''' <summary>
    ''' Processes at most one command file per call, so a caller must call it repeatedly to drain
    ''' the Commands folder.
    ''' </summary>
    Public Sub Exec_CMDs()
        On Error GoTo err_exec_cmds
        Dim FileName As String = ""
        Dim FileNum As Short
        Dim FileInput As String = ""
        Dim ckacl(32) As Boolean
        Dim schedule As List(Of IS2000Common.ISTimeSchedule) = New List(Of IS2000Common.ISTimeSchedule)
        Dim work_schedule As IS2000Common.ISTimeSchedule = New IS2000Common.ISTimeSchedule()
        Dim acl_val As Short
        Dim info(9) As String
        Dim add_users As Boolean = False
        Dim add_identificationCommand As Boolean = False
        Dim c_num As UInteger
        Dim x(9) As String
        Dim t As String
        Dim add_access As Boolean
        Dim IsActive As Boolean
        Dim curr_val As String
        Dim pass As Integer
        Dim card_add As ULong
        Dim group_num As UShort
        Dim user_list As List(Of KeySystemUser) = New List(Of KeySystemUser)
        Dim user As KeySystemUser
        Dim keyAccessLevel As KeySystemAccessLevel
        Dim accessList As List(Of KeySystemAccessLevel)
        Dim addReader As IS2000Common.ISCardFormat
        Dim readerList As List(Of IS2000Common.ISCardFormat) = New List(Of IS2000Common.ISCardFormat)
        ' Set by code 1105 and changes how user lines are applied: collected for one bulk call
        ' instead of being applied one by one.
        Dim fullDown As Boolean
        Dim region As Short
        Dim addlock As Boolean = False
        Dim fullVal As String = ""
        ' True when the file was found by one of the controller-suffixed patterns, so its
        ' extension names a controller and the file may be buffered instead of run.
        Dim allowControllerBypass As Boolean = False


        ' A call made while another is still running returns without touching any file.
        If Exec_Flag Then Exit Sub
        Exec_Flag = True

        fullDown = False
        addlock = False

        c_num = 0

        ' Precedence: .stp files first, then .cm0, .cm1, .cm2, any .cm*, then the IS_0_D to IS_4_D
        ' patterns, any _D, any _U, and finally any file at all. Dir$ returns the first matching
        ' name or an empty string.
        FileName = Dir$(LocalPath & "\Commands\*.stp")
        If Len(FileName) = 0 Then FileName = Dir$(LocalPath & "\Commands\*.cm0")
        If Len(FileName) = 0 Then FileName = Dir$(LocalPath & "\Commands\*.cm1")
        If Len(FileName) = 0 Then FileName = Dir$(LocalPath & "\Commands\*.cm2")
        If Len(FileName) = 0 Then FileName = Dir$(LocalPath & "\Commands\*.cm*")
        If Len(FileName) = 0 Then
            FileName = Dir$(LocalPath & "\Commands\*IS_0_D.*")
            If FileName <> "" Then
                ' The controller number comes from the last three characters of the name, e.g.
                ' "X_IS_0_D.005" gives Val("0005") = 5. The "0" prefix makes a non-numeric ending
                ' read as 0.
                c_num = Val("0" & Microsoft.VisualBasic.Right$(FileName, 3))
                allowControllerBypass = True
            End If
        End If
        If Len(FileName) = 0 Then
            FileName = Dir$(LocalPath & "\Commands\*IS_1_D.*")
            If FileName <> "" Then
                c_num = Val("0" & Microsoft.VisualBasic.Right$(FileName, 3))
                allowControllerBypass = True
            End If
        End If
        If Len(FileName) = 0 Then
            FileName = Dir$(LocalPath & "\Commands\*IS_2_D.*")
            If FileName <> "" Then
                c_num = Val("0" & Microsoft.VisualBasic.Right$(FileName, 3))
                allowControllerBypass = True
            End If
        End If
        If Len(FileName) = 0 Then
            FileName = Dir$(LocalPath & "\Commands\*IS_3_D.*")
            If FileName <> "" Then
                c_num = Val("0" & Microsoft.VisualBasic.Right$(FileName, 3))
                allowControllerBypass = True
            End If
        End If
        If Len(FileName) = 0 Then
            FileName = Dir$(LocalPath & "\Commands\*IS_4_D.*")
            If FileName <> "" Then
                c_num = Val("0" & Microsoft.VisualBasic.Right$(FileName, 3))
                allowControllerBypass = True
            End If
        End If

        If Len(FileName) = 0 Then
            FileName = Dir$(LocalPath & "\Commands\*_D.*")
            If FileName <> "" Then
                c_num = Val("0" & Microsoft.VisualBasic.Right$(FileName, 3))
                allowControllerBypass = True
            End If
        End If
        If Len(FileName) = 0 Then
            FileName = Dir$(LocalPath & "\Commands\*_U.*")
            If FileName <> "" Then
                c_num = Val("0" & Microsoft.VisualBasic.Right$(FileName, 3))
                allowControllerBypass = True
            End If
        End If
        If Len(FileName) = 0 Then
            ' This catch-all also takes files with non-numeric extensions; a file ending in "txt"
            ' gives Val("0txt") = 0, so controller 0 is assumed.
            FileName = Dir$(LocalPath & "\Commands\*.*")
            If FileName <> "" Then
                c_num = Val("0" & Microsoft.VisualBasic.Right$(FileName, 3))
                allowControllerBypass = True
            End If
        End If

        If Len(FileName) > 0 Then
            ' Only the controller-suffixed files reach this check. Status 0 or 2 moves the file to
            ' CBuffer and does not run it. Status 1 replaces any buffered file for the same
            ' controller and then runs the command. Any other status runs it without buffering.
            If allowControllerBypass Then
                Select Case Controller(c_num).Status
                    Case 0, 2
                        ' If the copy fails the file stays in Commands and is picked up again on a
                        ' later call.
                        If CopyCommandFile(LocalPath & "\Commands\" & FileName, LocalPath & "\CBuffer\" & FileName) Then
                            Kill(LocalPath & "\Commands\" & FileName)
                        End If
                        Exec_Flag = False
                        Exit Sub
                    Case 1
                        ' The three-digit extension is rebuilt with zero padding, so controller 5
                        ' matches "*.005" in CBuffer.
                        If Dir(LocalPath & "\CBuffer\*." & Right("000" & CStr(c_num), 3), vbNormal) <> "" Then
                            Kill(LocalPath & "\CBuffer\*." & Right("000" & CStr(c_num), 3))
                        End If
                        FileCopy(LocalPath & "\Commands\" & FileName, LocalPath & "\CBuffer\" & FileName)
                    Case Else

                End Select
            End If
            ' The file is run from a working copy in LocalPath. If the copy fails the original is
            ' left in Commands and the run ends.
            If Not CopyCommandFile(LocalPath & "\Commands\" & FileName, LocalPath & "\" & FileName) Then
                Exec_Flag = False
                Exit Sub
            End If
            ' The original is deleted only after a successful copy, so the same command file is
            ' not processed twice.
            Kill(LocalPath & "\Commands\" & FileName)

            FileRead = True
            FileNum = FreeFile()
            FileOpen(FileNum, LocalPath & "\" & FileName, OpenMode.Input)
            acl_val = 0
            gbl_errnum = 0
            allowControllerBypass = False

            Do Until EOF(FileNum)
                ' Checked before each line. A nonzero value closes and deletes the working copy
                ' and ends the run, so batched card formats and users are not sent.
                If gbl_errnum > 0 Then
                    FileClose(FileNum)
                    FileRead = False
                    Exec_Flag = False
                    Kill(LocalPath & "\" & FileName)
                    Exit Sub
                End If
                FileInput = LineInput(FileNum)
                FileInput = Trim(FileInput)
                Add_List("Received Command " & FileInput)

                ' Lines that contain a space are kept as they are. Commas become pipes. A line
                ' with neither gets a trailing space, so "fin" splits into {"fin", ""} and x(1)
                ' exists.
                If InStr(FileInput, " ") <> 0 Then
                ElseIf InStr(FileInput, ",") <> 0 Then
                    FileInput = Replace(FileInput, ",", "|")
                Else
                    FileInput = FileInput & " "
                End If
                ' When a pipe is present the line is split on pipes even if it also contains
                ' spaces.
                If InStr(FileInput, "|") <> 0 Then
                    x = Split(FileInput, "|")
                ElseIf InStr(FileInput, " ") <> 0 Then
                    ReDim x(9)
                    x = Split(FileInput, " ")
                End If

                Select Case LCase(x(0))
                    Case "dnl"
                        ' Starts download.exe hidden without waiting for it, and reading goes on
                        ' with the next line.
                        Shell(RemotePath & "\download.exe", AppWinStyle.Hide)
                    Case "fin"
                        ' The file is closed and deleted before Shutdown, so the remaining lines
                        ' are discarded and are not replayed on a later call.
                        FileClose(FileNum)
                        Kill(LocalPath & "\" & FileName)
                        FileRead = False
                        Add_List("Driver has received a command to shutdown from the remote host.")

                        Shutdown()
                        Exec_Flag = False
                        Exit Sub
                    Case "cnr"
                        Refresh_Controller_Name(Val("0" & x(1)))
                    Case "cnd"
                        Controller_Description = Val("0" & x(1))
                    Case "pol"
                        ' Takes up to ten characters starting five after where "POLL" occurs, and
                        ' InStr is case-sensitive. If "POLL" is absent, InStr returns 0 and the
                        ' text starts at position 5, so "pol 7 1" gives "7 1".
                        curr_val = Trim(Microsoft.VisualBasic.Mid$(FileInput, InStr(FileInput, "POLL") + 5, 10))
                        If curr_val <> "" Then
                            c_num = Val("0" & x(1))
                            If Dir(LocalPath & "\Status\controller" & Right("000" & c_num, 3), vbNormal) <> "" Then
                            End If
                        End If
                        ' A pol line always ends the run, even when nothing was extracted.
                        FileClose(FileNum)
                        Kill(LocalPath & "\" & FileName)
                        FileRead = False

                        If curr_val <> "" Then
                            ' The last character chooses the action. "1" clears the controller's
                            ' Info and calls i_Init with "Driver_ID.c_num". Anything else removes
                            ' the controller from the manager and calls Go_Offline.
                            Select Case Microsoft.VisualBasic.Right$(curr_val, 1)
                                Case "1"
                                    Controller(c_num).Info = ""
                                    i_Init(CStr(Driver_ID) & "." & CStr(c_num))
                                Case Else
                                    KeySystemsInterface.KeySystemManager.Instance.RemoveController(c_num)
                                    Go_Offline(c_num)
                            End Select
                        End If
                        Exec_Flag = False
                        Exit Sub
                    Case "ini"

                        ' An ini line discards the rest of the file and ends the run without any
                        ' other action.
                        FileClose(FileNum)
                        Kill(LocalPath & "\" & FileName)
                        FileRead = False
                        Exec_Flag = False
                        Exit Sub
                    Case "ram"

                    Case "sa_"

                    Case "dbg"
                        ' Uses the last character of the line, so "dbg 1" sets 1. A bare "dbg" was
                        ' padded with a space, so Val("0 ") gives 0.
                        Debug_Mode = Val("0" & Microsoft.VisualBasic.Right$(FileInput, 1))

                    Case "clr"

                        FileClose(FileNum)
                        ' Deletes every file still waiting in Commands as well as the working
                        ' copy, then logs event SE041 for this driver.
                        Kill(LocalPath & "\Commands\*.*")
                        Kill(LocalPath & "\" & FileName)
                        FileRead = False
                        I_logevent("0", CStr(Driver_ID), "SE041", "", 0, "")
                        Exec_Flag = False
                        Exit Sub


                    Case Else
                        If Len(FileInput) > 0 Then
                            FileInput = Trim(FileInput)
                            ' Numeric commands are always split again on spaces. x(0) is the code
                            ' and x(2) the default controller number, which several codes read
                            ' from x(1) instead.
                            x = Split(FileInput, " ")
                            c_num = Val("0" & x(2))
                            Select Case Val("0" & x(0))
                                Case 1102

                                    ' The first 1102 line of a file starts a new list. Every
                                    ' format line is added to it, and the list is sent once after
                                    ' the loop.
                                    If Not add_identificationCommand Then
                                        readerList = New List(Of IS2000Common.ISCardFormat)
                                        add_identificationCommand = True
                                    End If

                                    addReader = New IS2000Common.ISCardFormat
                                    ' Field layout: x(3) format ID, x(8) total bits, x(9) to x(12)
                                    ' even and odd parity bit and offset pairs, x(13) to x(16)
                                    ' facility code and card number bit and offset pairs.
                                    addReader.ID = CInt(Val("0" & x(3)))
                                    addReader.NumBits = CInt(Val("0" & x(8)))
                                    addReader.FacilityCodeBits = CInt(Val("0" & x(13)))
                                    addReader.FacilityCodeOffset = CInt(Val("0" & x(14)))
                                    addReader.CardNumberBits = CInt(Val("0" & x(15)))
                                    addReader.CardNumberOffset = CInt(Val("0" & x(16)))
                                    addReader.EvenParityBits = CInt(Val("0" & x(9)))
                                    addReader.EvenParityOffset = CInt(Val("0" & x(10)))
                                    addReader.OddParityBits = CInt(Val("0" & x(11)))
                                    addReader.OddParityOffset = CInt(Val("0" & x(12)))

                                    readerList.Add(addReader)

                                Case 116
                                    group_num = Val("0" & x(3))
                                    ' Group 1 starts a new list, so a file's access levels must
                                    ' begin with group 1. The list is downloaded when the group
                                    ' equal to Max_Access_Levels arrives.
                                    If group_num = 1 Then
                                        accessList = New List(Of KeySystemAccessLevel)
                                    End If
                                    keyAccessLevel = New KeySystemAccessLevel()
                                    Dim validKeyList As List(Of Integer) = New List(Of Integer)
                                    pass = 1
                                    keyAccessLevel.AccessLevel = CInt(group_num)
                                    ' Reads the eight fields x(6), x(9), up to x(27). The k-th
                                    ' nonzero field grants key k: x(6)=1, x(9)=0, x(12)=5 gives
                                    ' keys 1 and 3.
                                    For u = 6 To 27 Step 3
                                        If Val("0" & x(u)) > 0 Then
                                            validKeyList.Add(pass)
                                        End If
                                        pass = pass + 1

                                    Next
                                    keyAccessLevel.KeyList = validKeyList
                                    ' Every day is open for the full 0 to 2359 window, so only the
                                    ' key list limits the level.
                                    keyAccessLevel.MondayStart = 0
                                    keyAccessLevel.MondayStop = 2359
                                    keyAccessLevel.TuesdayStart = 0
                                    keyAccessLevel.TuesdayStop = 2359
                                    keyAccessLevel.WedensdayStart = 0
                                    keyAccessLevel.WedensdayStop = 2359
                                    keyAccessLevel.ThursdayStart = 0
                                    keyAccessLevel.ThursdayStop = 2359
                                    keyAccessLevel.FridayStart = 0
                                    keyAccessLevel.FridayStop = 2359
                                    keyAccessLevel.SaturdayStart = 0
                                    keyAccessLevel.SaturdayStop = 2359
                                    keyAccessLevel.SundayStart = 0
                                    keyAccessLevel.SundayStop = 2359

                                    accessList.Add(keyAccessLevel)
                                    If group_num = Max_Access_Levels Then
                                        KeySystemsInterface.KeySystemManager.Instance.DownloadAccessLevels(c_num, accessList)
                                    End If

                                Case 120

                                Case 404
                                    ' Reads x(1) without the "0" prefix. The value also feeds the
                                    ' batched calls after the loop if no later line changes c_num.
                                    c_num = Microsoft.VisualBasic.Conversion.Val(x(1))
                                Case 1105
                                    fullDown = True
                                    ' fullVal holds each card number between pipes, e.g.
                                    ' "|100|25|", so a search for "|25|" matches exactly and "|2|"
                                    ' does not.
                                    fullVal = "|"
                                Case 2304, 304, 4304, 5304
                                    If Not add_access Then
                                        add_access = True
                                        user_list = New List(Of KeySystemUser)
                                    End If

                                    Dim tthruDate As Double = Val("0" & x(9 + ACL_CARD_MAX))

                                    Dim tfromDate As Double = Val("0" & x(10 + ACL_CARD_MAX))

                                    If Precision_Access = 0 Then
                                        DateAdd(DateInterval.Day, tthruDate, CDate("1900-1-1"))
                                        DateAdd(DateInterval.Day, tfromDate, CDate("1900-1-1"))
                                    Else
                                        DateAdd(DateInterval.Second, tthruDate, CDate("1970-1-1"))
                                        DateAdd(DateInterval.Second, tfromDate, CDate("1970-1-1"))
                                    End If

                                    ' At least seven fields are needed before any card data is
                                    ' read.
                                    If UBound(x) > 5 Then
                                        c_num = Val("0" & x(2))
                                        ' The region is looked up once per file, from the
                                        ' controller on the first user line that needs it.
                                        If region = 0 Then
                                            region = Region_Return(CStr(Driver_ID) & "." & CStr(c_num))
                                        End If
                                        card_add = Val("0" & x(4))
                                        Dim FCN As UInteger = Val("0" & x(5))
                                        acl_val = Val("0" & x(3))
                                        ' The status value in x(3) is passed through Dec2Bin and
                                        ' left-padded to eight characters. Its last character
                                        ' later decides IsActive: "1" means active.
                                        curr_val = Microsoft.VisualBasic.Right$("00000000" & Dec2Bin(CStr(Val("0" & x(3)))), 8)

                                        If fullDown Then
                                            ' During a full download, a repeated card number is
                                            ' set to 0, so only its first line in the file is
                                            ' processed.
                                            If InStr(fullVal, "|" & card_add & "|") <> 0 Then
                                                card_add = 0
                                            Else
                                                fullVal = fullVal & card_add & "|"
                                            End If
                                        End If

                                        If card_add > 0 Then
                                            user = New KeySystemUser
                                            add_users = False
                                            pass = 0
                                            ' Scans 32 group fields, x(7) through x(38). Each
                                            ' group that passes Check_ACLKeys rewrites the same
                                            ' user object, so the last passing group becomes
                                            ' AccessLevel. If x(7)=3 and x(8)=9 both pass, the
                                            ' level is 9.
                                            Do Until pass > 31
                                                group_num = Val("0" & x(pass + 7))
                                                If group_num > 0 Then
                                                    If Check_ACLKeys(group_num, region, CStr(Driver_ID) & "." & CStr(c_num)) Then
                                                        add_users = True
                                                        user.FirstName = x(119)
                                                        user.LastName = x(120)
                                                        ' The "t" prefix plus card number, e.g. "t1234", is
                                                        ' the same key that the removal calls for codes 304
                                                        ' and 2305 build.
                                                        user.UserID = "t" & card_add
                                                        user.CardNumber = card_add
                                                        user.FacilityCode = Val("0" & x(5))
                                                        user.PIN = 0
                                                        user.MaxKeys = 8

                                                        user.AccessLevel = group_num
                                                        If Microsoft.VisualBasic.Right$(curr_val, 1) = "1" Then
                                                            user.IsActive = True
                                                        Else
                                                            user.IsActive = False
                                                        End If
                                                    End If
                                                End If
                                                pass = pass + 1
                                            Loop
                                            ' The user is added at most once, however many groups
                                            ' passed.
                                            If add_users Then user_list.Add(user)
                                            ' Outside a full download each card is applied as its line is read:
                                            ' removed when no group qualified, added or modified when one did.
                                            If Not fullDown Then
                                                If Not add_users Then
                                                    Dim rmvUsrs As List(Of String) = New List(Of String)
                                                    rmvUsrs.Add("t" & card_add)
                                                    KeySystemsInterface.KeySystemManager.Instance.RemoveUsers(c_num, rmvUsrs)
                                                Else
                                                    KeySystemsInterface.KeySystemManager.Instance.AddOrModifyUser(c_num, user)
                                                End If
                                            End If
                                        End If
                                    End If
                                Case 2305
                                    ' Here x(1) is the controller and x(2) the card number, the
                                    ' opposite order from the user-add lines.
                                    c_num = Val(x(1))
                                    Dim usrs As List(Of String) = New List(Of String)
                                    usrs.Add("t" & x(2))
                                    KeySystemsInterface.KeySystemManager.Instance.RemoveUsers(c_num, usrs)
                                Case 998
                                Case 999

                                Case 9099


                                Case 9100

                                Case 9103
                                    Offline_Delay = Val(x(1))
                                    ' The delay arrives in minutes and the manager takes seconds:
                                    ' 5 becomes 300.
                                    KeySystemsInterface.KeySystemManager.Instance.OfflineSecondsBuffer = Offline_Delay * 60
                                Case 15
                                    c_num = Val("0" & x(1))
                                    ' Resets the local controller record before writing its status
                                    ' line "0;number;serial;IP;model". The serial field is empty
                                    ' because it was just cleared.
                                    Controller(c_num).Serial_Num = ""
                                    Controller(c_num).Status = 0
                                    Controller(c_num).Polly = 0
                                    curr_val = "0;" & CStr(c_num) & ";" & Controller(c_num).Serial_Num & ";" & Controller(c_num).IP & ";" & Controller(c_num).Model
                                    SystemApi.IS2_Lib.Update_State("0", CStr(Driver_ID) & "." & CStr(c_num))
                                    Write_Info("Status_Drivers", CStr(c_num), curr_val, "\Status\Driver")
                                    KeySystemsInterface.KeySystemManager.Instance.RemoveController(c_num)
                                Case 206

                                Case 301

                                Case 302
                                    c_num = Val("0" & x(1))
                                    Add_List("Set Date Time for Controller " & CStr(c_num))
                                    ' Asks the manager to set the controller's date and time.
                                    KeySystemsInterface.KeySystemManager.Instance.SetSystemDateTime(c_num)

                                Case 311

                                Case 307
                                    c_num = Val("0" & x(1))
                                    ' Only subcommand 2 acts: it stores x(4) as the name for asset
                                    ' x(2) in NameCMD and then unlocks that asset.
                                    Select Case Val("0" & x(3))
                                        Case 2
                                            Controller(c_num).NameCMD(Val("0" & x(2))) = x(4)
                                            KeySystemsInterface.KeySystemManager.Instance.UnlockAsset(c_num, Val("0" & x(2)))
                                    End Select

                                Case 121
                                    c_num = Val("0" & x(2))
                                    Dim keyList As List(Of KeySystemKey) = New List(Of KeySystemKey)
                                    Dim tempKey As KeySystemKey

                                    ' Every asset from 1 to Asset_Count gets the same MaxTimeout
                                    ' from x(3). An Asset_Count of 0 sends an empty list.
                                    For pass = 1 To Controller(c_num).Asset_Count
                                        tempKey = New KeySystemKey()
                                        tempKey.KeyNumber = pass
                                        tempKey.MaxTimeout = Val("0" & x(3))
                                        keyList.Add(tempKey)
                                    Next
                                    KeySystemsInterface.KeySystemManager.Instance.SetKeyProperties(c_num, keyList)
                                    Refresh_Controller_Name(c_num)



                            End Select
err_sup:
                            ' Each non-empty numeric line is echoed to the list after its code has
                            ' been handled.
                            Add_List(FileInput)
                        End If
                End Select

errout:
                ' Cleared after every line, so the check at the top of the loop starts each line
                ' from 0.
                gbl_errnum = 0
            Loop

            ' The working copy is removed before the batched sends, so a failure in them does not
            ' replay the file.
            FileClose(FileNum)
            Kill(LocalPath & "\" & FileName)
            If add_identificationCommand Then
                ' Sent once for all 1102 lines, to the controller left in c_num by the last line
                ' that set it, with 0 as the second argument.
                KeySystemsInterface.KeySystemManager.Instance.ModifyCardFormat(c_num, 0, readerList)
                add_identificationCommand = False
            End If

            If add_access Then
                add_access = False
                ' A full download sends every collected user in one call. Otherwise each card
                ' was already applied as its line was read.
                If fullDown Then
                    fullDown = False
                    ' Sends the de-duplicated list built from every user line, replacing the
                    ' controller's users in a single call.
                    KeySystemsInterface.KeySystemManager.Instance.FullDownloadUsers(c_num, user_list)
                End If

            End If

            FileRead = False

        Else
            Exec_Flag = False
            Exit Sub
        End If

        FileRead = False
        Exec_Flag = False
        Exit Sub
err_exec_cmds:
        errName = "err_exec_cmds"
        Call show_err(errName & ":  " & Err.Description)
        ' Error 52 closes the file and clears both flags, ending the run. Any other error resumes
        ' at the statement after the one that failed, so a bad field usually skips only that
        ' statement.
        If Err.Number = 52 Then
            FileClose(FileNum)
            FileRead = False
            Exec_Flag = False
        Else
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Turns any exception from FileCopy into False, so callers can leave the source file where it
    ''' is and try again later.
    ''' </summary>
    Private Function CopyCommandFile(ByVal src As String, ByVal dest As String) As Boolean
        Try
            FileCopy(src, dest)
            Return True
        Catch
            Return False
        End Try
    End Function
End Module
