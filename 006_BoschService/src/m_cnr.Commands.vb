Imports DalteDor.Enums
Imports DalteDor
Imports ISCommon
Imports System.IO
Imports OS
Imports ADODB

Partial Module m_cnr
#Region "Exec_cmd"
    ''' <summary>
    ''' Handles one command file per call. Exec_Flag makes a call that overlaps a running one return
    ''' at once, and every normal exit clears it again. The chosen file is moved to LocalPath and
    ''' read field by field. Each field is split on spaces and dispatched on its first three
    ''' letters, or on its leading number, and the file is deleted afterwards.
    ''' </summary>
    Public Sub Exec_CMDs()
        On Error GoTo err_exec_cmd
        Dim Dir1 As String, ctl_filenum As Short, sCurCmd$
        Dim ctlarr_str() As String
        Dim Flag_Array(32) As Boolean
        Dim CardList As New List(Of IS2000Common.ISCardFormat)
        Dim main_loop As Boolean

        ' Reentry guard: while a file is being processed, further calls exit immediately.
        If Exec_Flag Then Exit Sub
        Exec_Flag = True
        Dim currentController As UInteger

        Dim networkAddress As UInteger
        Dim val3, val4 As UInt16
        Dim val5$
        Dim val6 As Short
        currentController = 0
        main_loop = False
        ' do the following for only the first file found in the directory
        Dir1 = Dir$(LocalPath & "\Commands\*.stp", FileAttribute.Normal)

        ' if equal to "" then there are no files
        If Len(Dir1) = 0 Then Dir1 = Dir$(LocalPath & "\Commands\*.cm0", FileAttribute.Normal)
        ' Dir$ returns only the first match, so the order of the searches sets the priority: with
        ' both a.cm2 and b.cm0 present, b.cm0 runs first. Files found by the .stp and .cm searches
        ' leave main_loop False and skip the controller-status handling below.
        If Len(Dir1) = 0 Then Dir1 = Dir$(LocalPath & "\Commands\*.cm1", FileAttribute.Normal)
        If Len(Dir1) = 0 Then Dir1 = Dir$(LocalPath & "\Commands\*.cm2", FileAttribute.Normal)
        If Len(Dir1) = 0 Then Dir1 = Dir$(LocalPath & "\Commands\*.cm*", FileAttribute.Normal)

        If Len(Dir1) = 0 Then
            'check for IS_xsiz.des files - local interface code
            ' look for address 0
            Dir1 = Dir$(LocalPath & "\Commands\*IS_0_D.*", FileAttribute.Normal)
            If Not Dir1 = "" Then
                ' The controller number comes from the last three characters of the name, its
                ' extension: "x_IS_0_D.012" gives 12. An extension that is not a number, such as
                ' "txt", gives 0.
                currentController = Val("0" & Right$(Dir1, 3))
                main_loop = True
            End If
        End If
        If Len(Dir1) = 0 Then
            ' look for address 1
            Dir1 = Dir$(LocalPath & "\Commands\*IS_1_D.*", FileAttribute.Normal)
            If Not Dir1 = "" Then
                currentController = Val("0" & Right$(Dir1, 3))
                main_loop = True
            End If
        End If
        If Len(Dir1) = 0 Then
            ' look for address 2
            Dir1 = Dir$(LocalPath & "\Commands\*IS_2_D.*", FileAttribute.Normal)
            If Not Dir1 = "" Then
                currentController = Val("0" & Right$(Dir1, 3))
                main_loop = True
            End If
        End If
        If Len(Dir1) = 0 Then
            ' look for address 3
            Dir1 = Dir$(LocalPath & "\Commands\*IS_3_D.*", FileAttribute.Normal)
            If Not Dir1 = "" Then
                currentController = Val("0" & Right$(Dir1, 3))
                main_loop = True
            End If
        End If
        If Len(Dir1) = 0 Then
            ' look for address 4
            Dir1 = Dir$(LocalPath & "\Commands\*IS_4_D.*", FileAttribute.Normal)
            If Not Dir1 = "" Then
                currentController = Val("0" & Right$(Dir1, 3))
                main_loop = True
            End If
        End If

        If Len(Dir1) = 0 Then
            'look for downloads
            Dir1 = Dir$(LocalPath & "\Commands\*_D.*", FileAttribute.Normal)
            If Not Dir1 = "" Then
                currentController = Val("0" & Right$(Dir1, 3))
                main_loop = True
            End If
        End If
        If Len(Dir1) = 0 Then
            'look for uploads
            Dir1 = Dir$(LocalPath & "\Commands\*_U.*", FileAttribute.Normal)
            If Not Dir1 = "" Then
                currentController = Val("0" & Right$(Dir1, 3))
                main_loop = True
            End If
        End If


        If Len(Dir1) = 0 Then
            'look for other files
            Dir1 = Dir$(LocalPath & "\Commands\*.*", FileAttribute.Normal)
            If Not Dir1 = "" Then
                currentController = Val("0" & Right$(Dir1, 3))
                main_loop = True
            End If
        End If

        If Len(Dir1) > 0 Then

            ' For a file tied to a controller, status 0 or 2 parks the file in CBuffer, removes it
            ' from Commands, and runs nothing in this call. Status 1 deletes that controller's
            ' older buffered files, those with the same three-digit extension, keeps a copy in
            ' CBuffer, and goes on to execute the file.
            If main_loop Then
                Select Case Controller(currentController).Status
                    Case 0, 2
                        FileCopy(LocalPath & "\Commands\" & Dir1, LocalPath & "\CBuffer\" & Dir1)
                        Kill(LocalPath & "\Commands\" & Dir1)
                        Exec_Flag = False
                        Exit Sub
                    Case 1
                        'Poller Agent is currently active for controller in this file.
                        If Dir(LocalPath & "\CBuffer\*." & Right("000" & currentController, 3)) <> "" Then
                            Kill(LocalPath & "\CBuffer\*." & Right("000" & currentController, 3))
                        End If

                        FileCopy(LocalPath & "\Commands\" & Dir1, LocalPath & "\CBuffer\" & Dir1)
                End Select
            End If
            ' The file leaves Commands before it is read, so the next directory scan cannot select
            ' it again; FileRead stays True while it is open.
            FileCopy(LocalPath & "\Commands\" & Dir1, LocalPath & "\" & Dir1)
            Kill(LocalPath & "\Commands\" & Dir1)
            FileRead = True
            ctl_filenum = FreeFile()
            FileOpen(ctl_filenum, LocalPath & "\" & Dir1, OpenMode.Input)
            val6 = 0
            gbl_errnum = 0

            Do Until EOF(ctl_filenum)
                If gbl_errnum > 0 Then
                    FileClose(ctl_filenum)
                    FileRead = False
                    Exec_Flag = False
                    Kill(LocalPath & "\" & Dir1)
                    Exit Sub
                End If

                ' Input reads one comma-delimited field rather than a whole line, so a comma
                ' inside a line splits it into two separate commands.
                Input(ctl_filenum, sCurCmd)
                sCurCmd = Trim(sCurCmd)
                Add_List("Received Command " & sCurCmd)
                ' Appending a space guarantees that Split returns at least two elements, so
                ' ctlarr_str(1) exists even for one-word commands: "fin" becomes {"fin", ""}.
                If InStr(sCurCmd, " ") = 0 Then
                    sCurCmd = sCurCmd & " "
                End If
                If InStr(sCurCmd, " ") Then
                    ctlarr_str = Split(sCurCmd, " ")

                    ' Word commands match on their first three letters in lower case, so "POLL 5
                    ' 1" becomes "pol". Numeric codes fall through to Case Else.
                    Select Case LCase(Left(ctlarr_str(0), 3))
                        Case "dnl"
                            ' dnl starts download.exe from RemotePath hidden and carries on with
                            ' the next field.
                            Dim strUpdateFile As String = String.Concat(RemotePath, "\download.exe")
                            Shell(strUpdateFile, AppWinStyle.Hide)
                        Case "fin"
                            ' The file is closed and deleted before Shutdown, so nothing is left
                            ' in LocalPath when the driver stops.
                            FileClose(ctl_filenum)
                            Kill(LocalPath & "\" & Dir1)
                            FileRead = False

                            Add_List("Driver has received a command to shutdown from the remote host.")
                            Shutdown()
                            Exec_Flag = False
                            Exit Sub
                        Case "cnr"
                            Refresh_Controller_Name(Val("0" & ctlarr_str(1)))
                        Case "cnd"
                            Controller_Description = Val("0" & ctlarr_str(1))
                        Case "pol"
                            ' "POLL 5 1" yields the text "5 1", starting five characters after
                            ' "POLL". Its last character, "1", selects a local poll; anything else
                            ' removes controller 5 from BoschManager and takes it offline. The
                            ' controller's status file is deleted first.
                            sCurCmd = Trim(Mid(sCurCmd, InStr(sCurCmd, "POLL") + 5, 10))
                            If sCurCmd <> "" Then
                                currentController = Val("0" & ctlarr_str(1))

                                If Dir$(LocalPath & "\Status\controller" & Right("000" & currentController, 3), FileAttribute.Normal) <> "" Then
                                    Kill(LocalPath & "\Status\controller" & Right("000" & currentController, 3))
                                End If
                            End If
                            ' A poll line ends the file: any lines after it are discarded along
                            ' with the file.
                            FileClose(ctl_filenum)
                            Kill(LocalPath & "\" & Dir1)
                            FileRead = False
                            If sCurCmd <> "" Then
                                Select Case Right(sCurCmd, 1)
                                    Case "1"
                                        Controller(currentController).Info = "" 'local poll,
                                        i_Init(Driver_ID & "." & currentController) ' reinitialize controller following local CNR command

                                    Case Else
                                        'remote poll

                                        BoschManager.Instance.RemoveController(currentController)
                                        Go_Offline(currentController)
                                End Select
                            End If
                            Exec_Flag = False
                            Exit Sub
                        Case "ini"
                            ' ini discards the rest of the file unread.
                            FileClose(ctl_filenum)
                            Kill(LocalPath & "\" & Dir1)
                            FileRead = False
                            Exec_Flag = False
                            Exit Sub

                        Case "ram"
                        Case "sa_"
                        Case "dbg"
                            ' Only the last character is used, so "dbg 1" sets Debug_Mode to 1.
                            Debug_Mode = Val("0" & Right$(sCurCmd, 1))
                        Case "clr"
                            ' clr deletes every pending command file and the current one, logs
                            ' SE041 and ends the call.
                            FileClose(ctl_filenum)
                            Kill(LocalPath & "\Commands\*.*")
                            Kill(LocalPath & "\" & Dir1)
                            FileRead = False

                            I_logevent("0", Driver_ID & "", "SE041", "", 0, "")
                            Exec_Flag = False
                            Exit Sub
                        Case Else

                            If Len(sCurCmd) = 0 Then
                            Else
                                sCurCmd = Trim(sCurCmd)
                                ctlarr_str = Split(sCurCmd, " ")
                                ' Numeric lines carry the code in field 0 and the controller
                                ' number in field 1; "305 5 ..." gives code 305 for controller 5.
                                currentController = Val("0" & ctlarr_str(1))

                                Select Case Val("0" & ctlarr_str(0))

                                    Case 120
                                    Case 999
                                    Case 301
                                        ' 301 deletes that controller's buffered CBuffer files and
                                        ' resets its StatusTimer.
                                        networkAddress = InStr(sCurCmd, " ")
                                        If networkAddress <> 0 Then
                                            Kill(LocalPath & "\CBuffer\*." & Right$("000" & currentController, 3))
                                            Controller(currentController).StatusTimer = 0
                                        End If

                                    ' Field 2 is the user number to remove.
                                    Case 2305 ' delete user
                                        BoschManager.Instance.RemoveUser(currentController, Val("0" & ctlarr_str(2)))
                                    Case 302
                                        BoschManager.Instance.SetDateTime(currentController)
                                    ' 305 layout: field 2 is "card:facility", field 3 the user id,
                                    ' field 4 the passcode, field 5 the group, and fields 6-9
                                    ' eight hex digits each for authority levels 1-32. The name
                                    ' follows the first "^" with its last character dropped.
                                    ' "1234:17" gives card 1234 and facility 17; "12000000" gives
                                    ' level 1 = 1 and level 2 = 2; "^Ann^" gives "Ann".
                                    Case 305 ' download users
                                        Dim user As New BoschUser()
                                        user.UserID = Val("0" & ctlarr_str(3))
                                        user.CardNumber = Val("0" & Left(ctlarr_str(2), InStr(ctlarr_str(2), ":") - 1))
                                        user.FacilityCode = Val("0" & Mid(ctlarr_str(2), InStr(ctlarr_str(2), ":") + 1))
                                        user.GroupID = Val("0" & ctlarr_str(5))
                                        networkAddress = InStr(sCurCmd, "^")
                                        If networkAddress <> 0 Then
                                            user.Username = Mid(sCurCmd, networkAddress + 1)
                                            user.Username = Left(user.Username, Len(user.Username) - 1)
                                        Else
                                            user.Username = ""
                                        End If

                                        user.Passcode = ctlarr_str(4)

                                        ' networkAddress is reused here as the authority-level
                                        ' counter.
                                        For networkAddress = 1 To 8
                                            user.AuthorityLevels.Add(CByte(networkAddress), CByte(modConv.Hex2Dec(Mid(ctlarr_str(6), networkAddress, 1))))
                                        Next
                                        For networkAddress = 9 To 16
                                            user.AuthorityLevels.Add(CByte(networkAddress), CByte(modConv.Hex2Dec(Mid(ctlarr_str(7), networkAddress - 8, 1))))
                                        Next
                                        For networkAddress = 17 To 24
                                            user.AuthorityLevels.Add(CByte(networkAddress), CByte(modConv.Hex2Dec(Mid(ctlarr_str(8), networkAddress - 16, 1))))
                                        Next
                                        For networkAddress = 25 To 32
                                            user.AuthorityLevels.Add(CByte(networkAddress), CByte(modConv.Hex2Dec(Mid(ctlarr_str(9), networkAddress - 24, 1))))
                                        Next
                                        ' save new user

                                        BoschManager.Instance.DownloadUser(currentController, user)
                                    ' 306 layout: field 2 is the schedule id, and field 3 "false"
                                    ' clears ExceptHolidays while any other value sets it. Field 4
                                    ' is a day mask and field 5 a holiday mask, field 6 MMDD,
                                    ' fields 7 and 8 the hour and minute, and a non-zero field 9
                                    ' makes the schedule editable.
                                    Case 306 'download schedule
                                        Dim schedule As New BoschSked
                                        schedule.Enabled = True
                                        schedule.SkedID = Val("0" & ctlarr_str(2))

                                        If ctlarr_str(3) = "false" Then
                                            schedule.ExceptHolidays = False
                                        Else
                                            schedule.ExceptHolidays = True
                                        End If
                                        ' The mask string is left-padded to 7 characters, and only
                                        ' the last 7 are kept if it is longer. Character 1 is
                                        ' Sunday through character 7, Saturday, so "1000001" sets
                                        ' only Sunday and Saturday.
                                        val5 = Right$("0000000" & OS.IS2_Lib.mDec2Bin(ctlarr_str(4)), 7)
                                        If Mid(val5, 1, 1) = "1" Then
                                            schedule.Sunday = True
                                        Else
                                            schedule.Sunday = False
                                        End If

                                        If Mid(val5, 2, 1) = "1" Then
                                            schedule.Monday = True
                                        Else
                                            schedule.Monday = False
                                        End If

                                        If Mid(val5, 3, 1) = "1" Then
                                            schedule.Tuesday = True
                                        Else
                                            schedule.Tuesday = False
                                        End If

                                        If Mid(val5, 4, 1) = "1" Then
                                            schedule.Wedensday = True
                                        Else
                                            schedule.Wedensday = False
                                        End If

                                        If Mid(val5, 5, 1) = "1" Then
                                            schedule.Thursday = True
                                        Else
                                            schedule.Thursday = False
                                        End If

                                        If Mid(val5, 6, 1) = "1" Then
                                            schedule.Friday = True
                                        Else
                                            schedule.Friday = False
                                        End If

                                        If Mid(val5, 7, 1) = "1" Then
                                            schedule.Saturday = True
                                        Else
                                            schedule.Saturday = False
                                        End If

                                        ' Four characters map to Holiday1-4, so "0101" sets
                                        ' Holiday2 and Holiday4.
                                        val5 = Right$("0000" & OS.IS2_Lib.mDec2Bin(ctlarr_str(5)), 4)
                                        If Mid(val5, 1, 1) = "1" Then
                                            schedule.Holiday1 = True
                                        Else
                                            schedule.Holiday1 = False
                                        End If

                                        If Mid(val5, 2, 1) = "1" Then
                                            schedule.Holiday2 = True
                                        Else
                                            schedule.Holiday2 = False
                                        End If

                                        If Mid(val5, 3, 1) = "1" Then
                                            schedule.Holiday3 = True
                                        Else
                                            schedule.Holiday3 = False
                                        End If

                                        If Mid(val5, 4, 1) = "1" Then
                                            schedule.Holiday4 = True
                                        Else
                                            schedule.Holiday4 = False
                                        End If

                                        ' "1225" gives Month 12 and DayOfMonth 25.
                                        schedule.DayOfMonth = Val("0" & Right$(ctlarr_str(6), 2))
                                        schedule.Month = Val("0" & Left(ctlarr_str(6), 2))
                                        schedule.Hour = ctlarr_str(7)
                                        schedule.Minute = ctlarr_str(8)
                                        If Val("0" & ctlarr_str(9)) = 0 Then
                                            schedule.Editable = False
                                        Else
                                            schedule.Editable = True
                                        End If

                                        BoschManager.Instance.SetSketInfo(currentController, schedule)

                                    ' 311 only records the momentary unlock target as
                                    ' "Driver_ID.controller.number" in the status list; no panel
                                    ' call is made here.
                                    Case 311
                                        networkAddress = InStr(sCurCmd, " ")
                                        If networkAddress <> 0 Then
                                            val3 = (Val("0" & ctlarr_str(2))) 'can be either point or door operations
                                            Add_List("Mom Unlock to " & Driver_ID & "." & currentController & "." & val3)
                                        End If
                                    Case 308
                                    ' For 322, outputs 0, 1 and 2 become 254, 253 and 255; 323
                                    ' uses the number as given. Field 2 "on" switches the output
                                    ' on, and any other value switches it off.
                                    Case 322, 323
                                        'set output group
                                        val4 = (Val("0" & ctlarr_str(3)))
                                        If Val("0" & ctlarr_str(0)) = 322 Then
                                            If val4 = 0 Then
                                                val4 = 254
                                            ElseIf val4 = 1 Then
                                                val4 = 253
                                            ElseIf val4 = 2 Then
                                                val4 = 255
                                            End If
                                        End If
                                        If ctlarr_str(2) = "on" Then
                                            BoschManager.Instance.SetOutput(currentController, val4, True)
                                        Else
                                            BoschManager.Instance.SetOutput(currentController, val4, False)
                                        End If
                                    ' The area number is shifted from 0-based to 1-based: field
                                    ' "2" arms area 3. A mode text not listed here arms nothing.
                                    Case 324
                                        Select Case ctlarr_str(2)
                                            Case "ExitArea"
                                                BoschManager.Instance.ArmArea(currentController, (Val("0" & (ctlarr_str(3) + 1))), BoschAreaMode.ExitArea)
                                            Case "PerimeterDelayExit"
                                                BoschManager.Instance.ArmArea(currentController, (Val("0" & (ctlarr_str(3) + 1))), BoschAreaMode.PerimeterDelayExit)
                                            Case "PerimeterInstantAlarm"
                                                BoschManager.Instance.ArmArea(currentController, (Val("0" & (ctlarr_str(3) + 1))), BoschAreaMode.PerimeterInstantAlarm)
                                        End Select
                                    Case 325
                                        ' Disarm and silence use the same +1 shift, so "0" refers
                                        ' to area 1.
                                        BoschManager.Instance.ArmArea(currentController, (Val("0" & (ctlarr_str(2) + 1))), BoschAreaMode.Disarm)

                                    Case 326
                                        BoschManager.Instance.SilenceArea(currentController, (Val("0" & ctlarr_str(2)) + 1))
                                    Case 330
                                        Select Case ctlarr_str(2)
                                            Case "unbypass"
                                                BoschManager.Instance.UnbypassPoint(currentController, ctlarr_str(3))
                                            Case "bypass"
                                                BoschManager.Instance.BypassPoint(currentController, ctlarr_str(3))
                                        End Select
                                    ' 352 reads user slots 1-999 from the region's Bosch settings,
                                    ' skips any whose passcode is "" or "DISABLE", and cuts names
                                    ' to 16 characters. The whole list then goes to the controller
                                    ' in one FullDownloadUsers call.
                                    Case 352
                                        ' download all Users to the Controller
                                        'controller in this file with user info
                                        val6 = m_data.Region_Return(Driver_ID & "." & currentController)
                                        ' dowload the users to the controller

                                        Dim users As New List(Of BoschUser)

                                        ' loop through
                                        For userID As Integer = 1 To 999

                                            Dim user As New BoschUser()
                                            user.UserID = userID
                                            user.GroupID = OS.IS2_Lib.R_Bosch(val6, userID, "UserGroup")
                                            user.FacilityCode = OS.IS2_Lib.R_Bosch(val6, userID, "FacilityCode")
                                            user.CardNumber = OS.IS2_Lib.R_Bosch(val6, userID, "Master")
                                            user.Passcode = OS.IS2_Lib.R_Bosch(val6, userID, "Passcode")
                                            For networkAddress = 1 To 32
                                                user.AuthorityLevels.Add(CByte(networkAddress), CByte(Val("0" & OS.IS2_Lib.R_Bosch(val6, userID, "Auth" & networkAddress))))
                                            Next
                                            user.Username = Left(OS.IS2_Lib.R_Bosch(val6, userID, "Name"), 16)

                                            ' skip users without a passcode
                                            Select Case user.Passcode
                                                Case "", "DISABLE"
                                                Case Else
                                                    users.Add(user)
                                            End Select


                                        Next
                                        BoschManager.Instance.FullDownloadUsers(currentController, users)
                                    Case 402
                                        BoschManager.Instance.SetAreaText(currentController, 0, "")
                                        BoschManager.Instance.SetOutputText(currentController, 0, "")
                                        BoschManager.Instance.SetPointText(currentController, 0, "")
                                    Case 404
                                        ' Both import flags are reset to False before GetUserInfo
                                        ' is requested.
                                        Controller(currentController).ImportCN = False
                                        Controller(currentController).ImportPIN = False
                                        BoschManager.Instance.GetUserInfo(currentController)
                                    Case 407
                                        BoschManager.Instance.GetSkedInfo(currentController)
                                    Case 408
                                        BoschManager.Instance.GetPointText(currentController)
                                        BoschManager.Instance.GetOutputText(currentController)
                                    Case 409
                                        BoschManager.Instance.GetAreaText(currentController)
                                        BoschManager.Instance.GetDoorText(currentController)
                                End Select
                                ' Every numeric line, whether or not its code is handled, is
                                ' echoed to the status list.
                                Add_List(sCurCmd)
                            End If
                    End Select
                End If
                gbl_errnum = 0

            Loop

            ' After the last field the file is closed and deleted, and FileRead is cleared.
            FileClose(ctl_filenum)
            Kill(LocalPath & "\" & Dir1)
            FileRead = False
        Else
            ' No command file was found, so only the guard is released.
            Exec_Flag = False
            Exit Sub
        End If
        FileRead = False
        Exec_Flag = False
        Exit Sub

err_exec_cmd:
        errName$ = "err_exec_cmds"
        show_err(errName$ & ":  " & Err.Description)

        ' Error 52 (bad file name or number) closes the file, clears FileRead and releases the
        ' guard, ending the call; any other error resumes at the next statement.
        If Err.Number = 52 Then
            FileClose(ctl_filenum)
            FileRead = False
            Exec_Flag = False
        Else
            Resume Next
        End If
    End Sub
#End Region

End Module
