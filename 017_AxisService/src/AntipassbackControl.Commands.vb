' Reads one command file for the driver, runs each command in it against the controllers through
' AxisManager, and holds back list-style updates until the whole file has been read. Exec_CMDs
' first moves the file out of LocalPath\Commands. For files whose extension is a controller index,
' a copy may also go to CBuffer, depending on that controller's Status. It then reads the working
' copy one field at a time. Word commands (fin, pol, ini, clr) stop processing at once, and
' numeric commands either act on a controller immediately or add to batched lists of users, access
' levels, time schedules, card formats and triggers. After the last field, those lists are sent
' together to the controller index left in SchedIndex. The routine shares module state such as
' Controller, FileRead, Exec_Flag and gbl_errnum with the rest of AntipassbackControl.
Imports IS2000Common
Imports IS2000Common.Enums
Imports AxisInterface
Partial Module AntipassbackControl
    ''' <summary>
    ''' Receives only a file name, which is looked up under LocalPath\Commands. An empty name just
    ''' clears Exec_Flag and returns. FileRead is True while the working copy is open and is reset
    ''' before each normal return, so other code in the module can tell whether a file is being
    ''' read.
    ''' </summary>
    Public Sub Exec_CMDs(ByVal fi As String)
        ' Any runtime error jumps to Err_Handler. Apart from error number 52, the handler resumes
        ' at the statement after the one that failed. A malformed field therefore usually skips
        ' just the statement that used it, and the rest of the line and file still runs.
        On Error GoTo Err_Handler
        Dim file_num As Short
        Dim buff As String = ""
        Dim cmds(32) As Boolean

        Dim issue_code As UInteger
        ' Controller index. It is first taken from the file extension, and then every numeric line
        ' reassigns it, as does pol. The batched sends after the loop use whatever value the last
        ' line left here, so all batched data from one file goes to a single controller.
        Dim SchedIndex As UInteger
        ' Reused for several unrelated values: InStr positions, the time zone index for 302, and
        ' the schedule ID and interval counter for 1103.
        Dim nodeindex As UInteger
        Dim doornum As UShort
        ' Reused for the relay door number from Area3/Area4, the reader function codes, and the
        ' reader mode passed to Reader_Mode.
        Dim em As Short
        Dim cmd_part() As String
        Dim IsAddOrChange As Boolean
        Dim IsTriggerCommand As Boolean
        Dim IsAccessLevelCommand As Boolean
        Dim IsUserCommand As Boolean
        Dim bits As String
        Dim formatindex As UInteger
        ' Collects the schedules built by 1103 lines; they are sent with AddOrModifyTimeschedule
        ' after the loop.
        Dim timeschedules2add As New List(Of ISTimeSchedule)
        Dim TimeSchedule As New ISTimeSchedule
        Dim IsTimeSchedule As Boolean
        Dim ndex As Integer
        Dim ak As UShort
        Dim cardnumber As String
        ' Built fresh by each 115, 9115 and 1107 line, sent at once, then set to Nothing. Nothing
        ' carries over between lines.
        Dim panelsettings As New AxisPanelSettings
        ' Replaced by a new empty list on the first user line in the file. Users are added by
        ' 304-family lines and sent after the loop as a full download or as add/modify.
        Dim userstoadd As New List(Of ISUser)
        ' Filled by 117 lines and replaced outright by a 119 line, so a 119 discards any 117
        ' entries read before it in the same file.
        Dim TriggerMacrosToAdd As New List(Of AxisTriggerAndMacro)
        Dim AccessLevelsToAdd As New List(Of AxisAccessLevel)
        Dim al As AxisAccessLevel
        Dim TheUser As ISUser
        ' Created once per file and never renewed. Every 307 line for an A9188 in the same file
        ' changes this same object and adds it again to IOsToChange, and then passes the whole
        ' list to ChangeRelayState.
        Dim ThisIO As New AxisIoDefinition
        Dim IOsToChange As New List(Of AxisIoDefinition)
        Dim credtoadd As ISCredential
        Dim IsCardFormat As Boolean
        Dim cardformat As ISCardFormat
        Dim cardformatstoadd As New List(Of ISCardFormat)
        ' Set by the first 116 line. After the loop it makes the access levels on the controller
        ' be cleared before the bulk add.
        Dim IsFullRefresh As Boolean
        ' A "|"-delimited set of card numbers already queued in this file, e.g. "|123|456|". A
        ' 1105 line starts it as "|", and the 304-family lines test it only while
        ' IsFullUserRefresh is set.
        Dim TokenList As String = ""
        ' Set by a 1105 line. This makes user lines skip repeated cards, and it makes the final
        ' send a FullDownloadUsers instead of AddOrModifyUser.
        Dim IsFullUserRefresh As Boolean

        IsTimeSchedule = False
        IsCardFormat = False
        IsUserCommand = False
        IsAccessLevelCommand = False
        IsFullRefresh = False
        IsFullUserRefresh = False
        IsAddOrChange = False
        SchedIndex = 0
        IS2000Common.Logger.Instance.LoggerWriteLine(ISLoggingLevel.Logging_Enabled, $"Exec_Cmds() Called Processing File : {fi}")
        ' A name containing neither ".stp" nor ".cm" is treated as a per-controller file whose
        ' last three characters are the controller index.
        If fi.Contains(".stp") = False And fi.Contains(".cm") = False And fi.Length > 0 Then
            ' The "0" prefix keeps Val from failing on odd text. For "cmd.007", Right gives "007",
            ' and Val("0007") gives index 7. A non-numeric tail such as "abc" gives 0.
            SchedIndex = Val("0" & Right(fi, 3))
            IsAddOrChange = True
        End If
        If Len(fi) > 0 Then
            If IsAddOrChange = True Then

                ' The controller's Status decides what happens to a per-controller file. For 0 or
                ' 2 the file is parked and not run. For 1 it is kept as a buffer copy and run. Any
                ' other status runs it without a buffer copy.
                Select Case Controller(SchedIndex).Status
                    Case 0, 2

                        ' The file is moved into CBuffer and the routine returns, so none of its
                        ' commands run until something else takes it from CBuffer.
                        FileCopy(LocalPath & "\Commands\" & fi, LocalPath & "\CBuffer\" & fi)
                        Kill(LocalPath & "\Commands\" & fi)
                        Exec_Flag = False
                        Exit Sub
                    Case 1

                        ' Kill raises an error when no file matches, so the Dir check runs Kill
                        ' only when an older buffered file for this index exists. For index 7 the
                        ' pattern is "*.007".
                        If Dir(LocalPath & "\CBuffer\*." & Right("000" & SchedIndex, 3), FileAttribute.Normal) <> "" Then

                            Kill(LocalPath & "\CBuffer\*." & Right("000" & SchedIndex, 3))
                        End If
                        ' The file is copied, not moved, so CBuffer keeps this file as the one
                        ' buffered command file for the index, replacing the older one deleted
                        ' just above.
                        FileCopy(LocalPath & "\Commands\" & fi, LocalPath & "\CBuffer\" & fi)
                End Select
            End If

            ' The file is moved out of Commands into LocalPath itself. The working copy there is
            ' what gets read, and each exit path except the error-52 one deletes it.
            FileCopy(LocalPath & "\Commands\" & fi, LocalPath & "\" & fi)
            Kill(LocalPath & "\Commands\" & fi)
            FileRead = True
            ' FreeFile returns a handle number not in use, so opening this file does not clash
            ' with other files open in the module.
            file_num = FreeFile()

            FileOpen(file_num, LocalPath & "\" & fi, OpenMode.Input)

            ' Cleared before the first read so that a value left over from earlier work does not
            ' stop the loop on its first pass.
            gbl_errnum = 0
            Do Until EOF(file_num)

                ' A positive gbl_errnum at the top of a pass stops the file. The working copy is
                ' closed and deleted, and the batched lists are dropped without being sent.
                If gbl_errnum > 0 Then
                    FileClose(file_num)
                    FileRead = False
                    Exec_Flag = False
                    Kill(LocalPath & "\" & fi)
                    Exit Sub
                End If
                ' Input reads up to the next comma or line end, so each pass handles one delimited
                ' field as a command.
                Input(file_num, buff)

                ' The text is trimmed before logging so that the echoed command and the split
                ' below are not thrown off by padding.
                buff = Trim$(buff)
                Call Add_List("Received Command " & buff)

                ' A trailing space is added when there is none, so Split gives at least two parts
                ' and cmd_part(1) exists. For example, "fin" becomes "fin " and splits to "fin"
                ' and an empty string.
                If InStr(buff, " ") Then
                Else
                    buff = buff & " "
                End If
                If InStr(buff, " ") Then
                    ' Split on single spaces, so two spaces in a row produce an empty field and
                    ' shift the later field positions.
                    cmd_part = Split(buff, " ")


                    ' Only the first three characters, lower-cased, pick a word command: "POLL 7
                    ' 1" selects "pol" and "Fin" selects "fin". Numeric command codes fall through
                    ' to Case Else.
                    Select Case LCase(Left$(cmd_part(0), 3))

                        'common commands, no buffer needed
                        Case "dnl"
                            ' Shell with style 0 starts download.exe hidden and returns without
                            ' waiting for it to finish.
                            Shell(RemotePath & "\download.exe", 0)
                        Case "fin"

                            ' The file is closed and deleted, and the driver shuts down. Lines
                            ' after fin are never read, and nothing from the batched lists is
                            ' sent.
                            FileClose(file_num)


                            Kill(LocalPath & "\" & fi)
                            FileRead = False

                            Call Add_List("Driver has received a command to shutdown from the remote host.")
                            Call Shutdown()
                            Exec_Flag = False
                            Exit Sub
                        Case "cnr"

                            ' The controller index comes from field 1. A bare "cnr" gives an empty
                            ' field, which "0" & "" turns into index 0.
                            Call Refresh_Controller_Name(Val("0" & cmd_part(1)))
                        Case "cnd"
                            ' Controller_Description is given the numeric value of field 1, not
                            ' text.
                            Controller_Description = Val("0" & cmd_part(1))
                        Case "pol"


                            ' Takes up to ten characters beginning five places after where "POLL"
                            ' starts. For "POLL 7 1", InStr returns 1, so Mid starts at 6 and
                            ' gives "7 1". The search is case-sensitive, unlike the command match
                            ' above.
                            buff = Trim$(Mid$(buff, InStr(buff, "POLL") + 5, 10))
                            If buff <> "" Then
                                ' The controller index is read from field 1 of the original split,
                                ' not from the trimmed text. For "POLL 7 1" it is 7.
                                SchedIndex = Val("0" & cmd_part(1))


                            End If
                            ' pol ends processing of the file: it is closed and deleted before the
                            ' controller is acted on, and later lines are never read.
                            FileClose(file_num)


                            Kill(LocalPath & "\" & fi)
                            FileRead = False
                            If buff <> "" Then
                                ' The last character of the poll text chooses the action. With "7
                                ' 1", the "1" re-initialises controller 7. Any other last
                                ' character, such as the "0" in "7 0", removes the controller from
                                ' AxisManager and records status 0.
                                Select Case Right(buff, 1)
                                    Case "1"
                                        Controller(SchedIndex).Info = ""
                                        ' Info is cleared first, so the init starts from an empty
                                        ' value. The controller is addressed as Driver_ID & "." &
                                        ' index.
                                        Call i_Init(Driver_ID & "." & SchedIndex)
                                    Case Else

                                        AxisManager.Instance.RemoveController(SchedIndex)
                                        Controller(SchedIndex).Status = 0
                                        ' The state is written as "status|DateTime" for the
                                        ' address Driver_ID.index. Here the status has just been
                                        ' set to 0.
                                        Call SystemUtilities.IS2_Lib.Update_State(Controller(SchedIndex).Status & "|" & Controller(SchedIndex).DateTime, Driver_ID & "." & SchedIndex)

                                End Select
                            End If
                            Exec_Flag = False
                            Exit Sub

                        Case "ini"


                            ' ini closes and deletes the file and returns, so any commands after
                            ' it in the same file are dropped.
                            FileClose(file_num)


                            Kill(LocalPath & "\" & fi)
                            FileRead = False
                            Exec_Flag = False
                            Exit Sub
                        Case "dbg"
                            ' The last character of the line sets Debug_Mode. "dbg 1" gives 1. A
                            ' bare "dbg" was padded with a space, so Right gives " " and Val("0 ")
                            ' gives 0.
                            Debug_Mode = Val("0" & Right(buff, 1))
                        ' These commands are accepted and ignored; they are still logged by
                        ' Add_List above.
                        Case "ram", "sa_"

                        Case "clr"
                            FileClose(file_num)


                            ' Deletes every file waiting in Commands, not just this one, then the
                            ' working copy, and records event SE041 for this driver before
                            ' returning.
                            Kill(LocalPath & "\Commands\*.*")
                            Kill(LocalPath & "\" & fi)
                            FileRead = False
                            Call I_logevent("0", (Driver_ID & ""), "SE041", "", 0, "")

                            Exec_Flag = False
                            Exit Sub
                        Case Else
                            If Len(buff) > 0 Then
                                ' The re-trim removes the space added above, so a field count
                                ' check such as UBound sees only the real fields.
                                buff = Trim(buff)
                                cmd_part = Split(buff, " ")
                                ' The default controller index is field 2. Several cases below
                                ' overwrite it from field 1. A line with fewer than three fields
                                ' raises an index error here, and the handler resumes with the
                                ' next statement.
                                SchedIndex = Val("0" & cmd_part(2))
                                ' The numeric code in field 0 picks the command. Text that does
                                ' not start with digits gives 0, which matches no case, so the
                                ' line is only echoed by Add_List below.
                                Select Case Val("0" & cmd_part(0))
                                    Case 115, 9115
                                        ' Door 1 timing defaults are fixed before use. A grant
                                        ' time of 0 or less becomes 1. Held-open and extended
                                        ' times of 0 or less become grant + 1. A pre-alarm time
                                        ' longer than held-open becomes 0. For example, fields 0 0
                                        ' 0 5 give 1, 2, 2 and 0.
                                        If Val("0" & cmd_part(4)) <= 0 Then cmd_part(4) = 1
                                        If Val("0" & cmd_part(5)) <= 0 Then cmd_part(5) = Val("0" & cmd_part(4)) + 1
                                        If Val("0" & cmd_part(6)) <= 0 Then cmd_part(6) = Val("0" & cmd_part(4)) + 1
                                        If Val("0" & cmd_part(7)) > Val("0" & cmd_part(5)) Then cmd_part(7) = 0
                                        panelsettings = New AxisPanelSettings
                                        panelsettings.ControllerName = Driver_ID & "." & SchedIndex
                                        panelsettings.ControllerDescription = Driver_ID & "." & SchedIndex

                                        ' CUShort raises an overflow error for values above 65535.
                                        ' The handler then resumes at the next statement, so that
                                        ' one setting keeps its default.
                                        panelsettings.Door1.AccessGrantedTime = CUShort(Val("0" & cmd_part(4)))
                                        panelsettings.Door1.DoorHeldOpenTime = CUShort(Val("0" & cmd_part(5)))
                                        panelsettings.Door1.ExtendedAccessGrantedTime = CUShort(Val("0" & cmd_part(6)))
                                        panelsettings.Door1.PreAlarmTime = CUShort(Val("0" & cmd_part(7)))
                                        ' Field 30 carries one digit per door. The first character
                                        ' drives door 1 and the last character drives door 2, so
                                        ' "10" sets LockWhenDoorOpens on door 1 only. A value
                                        ' other than 1 leaves the property at its default, not
                                        ' False.
                                        If Val("0" & Left(cmd_part(30), 1)) = 1 Then panelsettings.Door1.LockWhenDoorOpens = True
                                        If Val("0" & Right(cmd_part(30), 1)) = 1 Then panelsettings.Door2.LockWhenDoorOpens = True


                                        ' The flag is inverted here: 0 in field 8 means ground
                                        ' when closed, and any other value means do not.
                                        If Val("0" & cmd_part(8)) = 0 Then
                                            panelsettings.Door1.GroundWhenDoorIsClosed = True
                                        Else
                                            panelsettings.Door1.GroundWhenDoorIsClosed = False
                                        End If


                                        ' The logic here is inverted: field 9 set to exactly 1
                                        ' turns GroundWhenLocked off, and every other value,
                                        ' including blank, turns it on.
                                        If Val("0" & cmd_part(9)) = 1 Then
                                            panelsettings.Door1.GroundWhenLocked = False
                                        Else
                                            panelsettings.Door1.GroundWhenLocked = True
                                        End If
                                        ' Field 10 equal to 0 means the exit request input is
                                        ' active high; any other value means active low.
                                        If Val("0" & cmd_part(10)) = 0 Then
                                            panelsettings.Door1.REXActiveLevel = ActiveLevel.ActiveHigh
                                        Else
                                            panelsettings.Door1.REXActiveLevel = ActiveLevel.ActiveLow

                                        End If
                                        If Val("0" & cmd_part(11)) = 0 Then
                                            panelsettings.Door1.SilentREX = False
                                        Else
                                            panelsettings.Door1.SilentREX = True
                                        End If
                                        ' Field 12 maps codes 1 to 4 onto reader types. Every
                                        ' other value, including 0 or a blank field, means no
                                        ' reader is fitted.
                                        Select Case Val("0" & cmd_part(12))

                                            Case 1
                                                panelsettings.Door1.Reader1 = ReaderType.TwoWire
                                            Case 2
                                                panelsettings.Door1.Reader1 = ReaderType.Wiegand
                                            Case 3
                                                panelsettings.Door1.Reader1 = ReaderType.RS485
                                            Case 4
                                                panelsettings.Door1.Reader1 = ReaderType.RFID
                                            Case Else
                                                panelsettings.Door1.Reader1 = ReaderType.Not_Present

                                        End Select
                                        ' Door 2 uses the same default rules as door 1, applied to
                                        ' fields 13 to 16. A pre-alarm in field 16 longer than
                                        ' field 14 becomes 0.
                                        If Val("0" & cmd_part(13)) <= 0 Then cmd_part(13) = 1
                                        If Val("0" & cmd_part(14)) <= 0 Then cmd_part(14) = Val("0" & cmd_part(13)) + 1
                                        If Val("0" & cmd_part(15)) <= 0 Then cmd_part(15) = Val("0" & cmd_part(13)) + 1
                                        If Val("0" & cmd_part(16)) > Val("0" & cmd_part(14)) Then cmd_part(16) = 0
                                        panelsettings.Door2.AccessGrantedTime = CUShort(Val("0" & cmd_part(13)))
                                        panelsettings.Door2.DoorHeldOpenTime = CUShort(Val("0" & cmd_part(14)))
                                        panelsettings.Door2.ExtendedAccessGrantedTime = CUShort(Val("0" & cmd_part(15)))
                                        panelsettings.Door2.PreAlarmTime = CUShort(Val("0" & cmd_part(16)))


                                        ' Fields 17 to 21 mirror fields 8 to 12 for door 2, with
                                        ' the same inverted meanings for the grounding flags.
                                        If Val("0" & cmd_part(17)) = 0 Then
                                            panelsettings.Door2.GroundWhenDoorIsClosed = True
                                        Else
                                            panelsettings.Door2.GroundWhenDoorIsClosed = False
                                        End If
                                        If Val("0" & cmd_part(18)) = 1 Then
                                            panelsettings.Door2.GroundWhenLocked = False
                                        Else
                                            panelsettings.Door2.GroundWhenLocked = True
                                        End If
                                        If Val("0" & cmd_part(19)) = 0 Then
                                            panelsettings.Door2.REXActiveLevel = ActiveLevel.ActiveHigh
                                        Else
                                            panelsettings.Door2.REXActiveLevel = ActiveLevel.ActiveLow

                                        End If
                                        If Val("0" & cmd_part(20)) = 0 Then
                                            panelsettings.Door2.SilentREX = False
                                        Else
                                            panelsettings.Door2.SilentREX = True
                                        End If
                                        Select Case Val("0" & cmd_part(21))

                                            Case 1
                                                panelsettings.Door2.Reader1 = ReaderType.TwoWire
                                            Case 2
                                                panelsettings.Door2.Reader1 = ReaderType.Wiegand
                                            Case 3
                                                panelsettings.Door2.Reader1 = ReaderType.RS485
                                            Case 4
                                                panelsettings.Door2.Reader1 = ReaderType.RFID
                                            Case Else
                                                panelsettings.Door2.Reader1 = ReaderType.Not_Present

                                        End Select
                                        ' The door layout does not come from the command line; it
                                        ' is read from the controller's Dialect configuration
                                        ' value and stored on Controller for later use.
                                        Controller(SchedIndex).DoorSetup = Val("0" & r_CNR("Dialect", Driver_ID & "." & SchedIndex))

                                        ' Codes 1 and 3 both give one door with two readers.
                                        ' Values outside 0 to 3 leave DoorSetupType at the default
                                        ' of AxisPanelSettings.
                                        Select Case Controller(SchedIndex).DoorSetup
                                            '0=one door/one reader
                                            '2=two doors/two readers

                                            Case 0
                                                panelsettings.DoorSetupType = DoorSetup.OneDoorOneReader
                                            Case 1
                                                panelsettings.DoorSetupType = DoorSetup.OneDoorTwoReader
                                            Case 2
                                                panelsettings.DoorSetupType = DoorSetup.TwoDoorsTwoReaders
                                            Case 3
                                                panelsettings.DoorSetupType = DoorSetup.OneDoorTwoReader

                                            Case Else
                                        End Select
                                        ' Area5 chooses which door, if any, uses the relay: 0
                                        ' neither, 1 door 1, 2 door 2. Other values leave both
                                        ' UseRelay settings at their defaults.
                                        Select Case Val("0" & r_CNR("Area5", Driver_ID & "." & SchedIndex))
                                            Case 0
                                                panelsettings.Door1.UseRelay = False
                                                panelsettings.Door2.UseRelay = False
                                            Case 1
                                                panelsettings.Door1.UseRelay = True
                                                panelsettings.Door2.UseRelay = False
                                                ' Area6 equal to 1 keeps the chosen door's relay
                                                ' open while locked. It is read only when Area5
                                                ' picks a door.
                                                If Val("0" & r_CNR("Area6", Driver_ID & "." & SchedIndex)) = 1 Then
                                                    panelsettings.Door1.RelayOpenWhenLocked = True
                                                Else
                                                    panelsettings.Door1.RelayOpenWhenLocked = False

                                                End If
                                            Case 2
                                                panelsettings.Door1.UseRelay = False
                                                panelsettings.Door2.UseRelay = True
                                                If Val("0" & r_CNR("Area6", Driver_ID & "." & SchedIndex)) = 1 Then
                                                    panelsettings.Door2.RelayOpenWhenLocked = True
                                                Else
                                                    panelsettings.Door2.RelayOpenWhenLocked = False

                                                End If
                                            Case Else

                                        End Select
                                        ' Fields 22 and 26 set antipassback for doors 1 and 2: 0
                                        ' disabled, 1 soft, 2 hard. Other values leave the default
                                        ' mode.
                                        Select Case Val("0" & cmd_part(22))
                                            Case 0
                                                panelsettings.Door1.AntiPassbackMode = AntiPassbackType.Disabled

                                            Case 1
                                                panelsettings.Door1.AntiPassbackMode = AntiPassbackType.Soft

                                            Case 2
                                                panelsettings.Door1.AntiPassbackMode = AntiPassbackType.Hard

                                        End Select

                                        Select Case Val("0" & cmd_part(26))
                                            Case 0
                                                panelsettings.Door2.AntiPassbackMode = AntiPassbackType.Disabled

                                            Case 1
                                                panelsettings.Door2.AntiPassbackMode = AntiPassbackType.Soft

                                            Case 2
                                                panelsettings.Door2.AntiPassbackMode = AntiPassbackType.Hard

                                        End Select
                                        ' Antipassback times (fields 25 and 29) and areas (fields
                                        ' 23, 24, 27, 28) are applied only when positive, so a 0
                                        ' keeps the panel default instead of writing zero.
                                        If Val("0" & cmd_part(25)) > 0 Then
                                            panelsettings.Door1.AntiPassbackTime = CUShort(Val("0" & cmd_part(25)))

                                        End If
                                        If Val("0" & cmd_part(29)) > 0 Then
                                            panelsettings.Door2.AntiPassbackTime = CUShort(Val("0" & cmd_part(29)))

                                        End If
                                        If Val("0" & cmd_part(23)) > 0 Then
                                            panelsettings.Door1.AreaFrom = CUShort(Val("0" & cmd_part(23)))
                                        End If

                                        If Val("0" & cmd_part(24)) > 0 Then
                                            panelsettings.Door1.AreaTo = CUShort(Val("0" & cmd_part(24)))

                                        End If

                                        If Val("0" & cmd_part(27)) > 0 Then
                                            panelsettings.Door2.AreaFrom = CUShort(Val("0" & cmd_part(27)))
                                        End If

                                        If Val("0" & cmd_part(28)) > 0 Then
                                            panelsettings.Door2.AreaTo = CUShort(Val("0" & cmd_part(28)))

                                        End If
                                        ' formatindex is reused here to hold the max PIN digits
                                        ' from configuration. A missing setting gives a max of 0,
                                        ' while the min stays at 2 for both doors.
                                        formatindex = Val("0" & r_CNR("max_pin_digits", Driver_ID & "." & SchedIndex))
                                        panelsettings.Door1.MinPINSize = 2
                                        panelsettings.Door1.MaxPINSize = CUShort(formatindex)
                                        panelsettings.Door2.MinPINSize = 2
                                        panelsettings.Door2.MaxPINSize = CUShort(formatindex)
                                        ' The same settings are sent in two ways: 115 updates a
                                        ' running panel, and 9115 initialises it.
                                        Select Case Val("0" & cmd_part(0))
                                            Case 115
                                                AxisManager.Instance.UpdatePanelSettings(SchedIndex, panelsettings)
                                            Case 9115
                                                AxisManager.Instance.InitializePanel(SchedIndex, panelsettings)
                                        End Select
                                        ' Released at once so that a later 1107 or 115 line starts
                                        ' from new settings.
                                        panelsettings = Nothing
                                    Case 117
                                        'add new to add trigger and macro
                                        'only IO001 and IO002 are supported,
                                        'thus only add those macros to the controller.

                                        Select Case cmd_part(4)
                                            Case "IO001", "IO002"

                                                ' Only IO001 and IO002 make a macro, and both make a
                                                ' LockDown input trigger. IO001 triggers on the
                                                ' input going low, and IO002 on it going high.
                                                Dim macrotoadd As New AxisTriggerAndMacro
                                                macrotoadd.Macro = MacroType.LockDown
                                                macrotoadd.IsInputTrigger = True
                                                If cmd_part(4) = "IO001" Then
                                                    macrotoadd.InputStateHigh = False
                                                Else
                                                    macrotoadd.InputStateHigh = True
                                                End If
                                                macrotoadd.EventCodeTrigger = cmd_part(4)
                                                ' Field 5 is a one-based port number turned into a
                                                ' zero-based one, so "1" becomes port 0.
                                                macrotoadd.IOPort = UInteger.Parse(cmd_part(5)) - 1
                                                macrotoadd.Door = UShort.Parse(cmd_part(6))
                                                ' Field 7 equal to 2 locks the door with the reader
                                                ' disabled; any other value unlocks it.
                                                If cmd_part(7) = 2 Then
                                                    macrotoadd.ReaderMode = ISReaderMode.Disabled_DoorLocked
                                                Else
                                                    macrotoadd.ReaderMode = ISReaderMode.Unlocked
                                                End If

                                                TriggerMacrosToAdd.Add(macrotoadd)
                                                ' The macro is only queued here; it goes to the
                                                ' controller after the loop with AddTriggerAndMacro.
                                                IsTriggerCommand = True

                                        End Select
                                    Case 119
                                        ' 119 rebuilds the trigger list from configuration.
                                        ' Earlier 117 entries in this file are discarded, and the
                                        ' controller's existing triggers are cleared at once, not
                                        ' at the end of the file.
                                        TriggerMacrosToAdd = New List(Of AxisTriggerAndMacro)

                                        Dim tmr As New AxisTriggerAndMacro
                                        IsTriggerCommand = False
                                        AxisManager.Instance.ClearTriggersAndMacros(SchedIndex)
                                        ' Area3 names the door for IO port 1, counted from one.
                                        ' For example, 2 links the port to door 1. A value of 0 or
                                        ' less adds no macros for that port.
                                        em = CShort(Val("0" & r_CNR("Area3", Driver_ID & "." & SchedIndex)))
                                        If em > 0 Then
                                            ' Two LinkFormC macros are made for the port: one
                                            ' triggered by IO009 and restored by IO011, and one
                                            ' triggered by IO008 with no restore code.
                                            tmr.IOPort = 1
                                            tmr.Macro = MacroType.LinkFormC
                                            tmr.OutputStateHigh = True

                                            tmr.Door = em - 1

                                            tmr.EventCodeTrigger = "IO009"
                                            tmr.EventCodeRestore = "IO011"

                                            TriggerMacrosToAdd.Add(tmr)
                                            ' A new object is made for the second macro, because
                                            ' the first one is already in the list and reusing it
                                            ' would change both entries.
                                            tmr = New AxisTriggerAndMacro
                                            tmr.IOPort = 1

                                            tmr.Macro = MacroType.LinkFormC
                                            tmr.OutputStateHigh = True

                                            tmr.Door = em - 1

                                            tmr.EventCodeTrigger = "IO008"

                                            TriggerMacrosToAdd.Add(tmr)

                                            IsTriggerCommand = True

                                            ' The port's idle output state comes from the P1
                                            ' device's default_relay_state. Only "1" selects True.
                                            If r_device("devices", Driver_ID & "." & SchedIndex & ".0.P1", "default_relay_state") = "1" Then
                                                AxisManager.Instance.ChangeIOMode(SchedIndex, 1, IOType.Output, True)
                                            Else
                                                AxisManager.Instance.ChangeIOMode(SchedIndex, 1, IOType.Output, False)
                                            End If
                                        End If
                                        ' Area4 drives IO port 2 in the same way, with the default
                                        ' relay state taken from the P2 device.
                                        em = CShort(Val("0" & r_CNR("Area4", Driver_ID & "." & SchedIndex)))

                                        If em > 0 Then

                                            tmr = New AxisTriggerAndMacro
                                            tmr.IOPort = 2
                                            tmr.Macro = MacroType.LinkFormC
                                            tmr.OutputStateHigh = True
                                            tmr.Door = em - 1
                                            tmr.EventCodeTrigger = "IO009"
                                            tmr.EventCodeRestore = "IO011"
                                            TriggerMacrosToAdd.Add(tmr)
                                            tmr = New AxisTriggerAndMacro

                                            tmr.IOPort = 2

                                            tmr.Macro = MacroType.LinkFormC
                                            tmr.OutputStateHigh = True
                                            tmr.Door = em - 1
                                            tmr.EventCodeTrigger = "IO008"
                                            TriggerMacrosToAdd.Add(tmr)

                                            IsTriggerCommand = True
                                            'program relay
                                            If r_device("devices", Driver_ID & "." & SchedIndex & ".0.P2", "default_relay_state") = "1" Then
                                                AxisManager.Instance.ChangeIOMode(SchedIndex, 2, IOType.Output, True)
                                            Else
                                                AxisManager.Instance.ChangeIOMode(SchedIndex, 2, IOType.Output, False)
                                            End If
                                        End If
                                        ' Reader_Functions for D1 adds a ReaderControl macro on
                                        ' door 0. Code 1 passes UnlockReader 0 and LockReader 0,
                                        ' and code 2 passes LockReader 1. Other codes add nothing.
                                        em = CShort(Val("0" & r_device("Devices", Driver_ID & "." & SchedIndex & ".0.D1", "Reader_Functions")))
                                        Select Case em
                                            Case 1
                                                tmr = New AxisTriggerAndMacro
                                                tmr.Macro = MacroType.ReaderControl
                                                tmr.Door = 0
                                                tmr.Parameters.Add("UnlockReader", "0")
                                                tmr.Parameters.Add("LockReader", "0")
                                                TriggerMacrosToAdd.Add(tmr)
                                                IsTriggerCommand = True

                                            Case 2
                                                tmr = New AxisTriggerAndMacro
                                                tmr.Macro = MacroType.ReaderControl
                                                tmr.Door = 0
                                                tmr.Parameters.Add("UnlockReader", "0")
                                                tmr.Parameters.Add("LockReader", "1")
                                                TriggerMacrosToAdd.Add(tmr)
                                                IsTriggerCommand = True
                                            Case 0
                                                ' do nothing
                                            Case Else

                                        End Select
                                        ' For D2, only code 1 adds a macro: door 1 with both
                                        ' reader parameters set to 1.
                                        em = CShort(Val("0" & r_device("Devices", Driver_ID & "." & SchedIndex & ".0.D2", "Reader_Functions")))
                                        Select Case em
                                            Case 1
                                                tmr = New AxisTriggerAndMacro
                                                tmr.Macro = MacroType.ReaderControl
                                                tmr.Door = 1
                                                tmr.Parameters.Add("UnlockReader", "1")
                                                tmr.Parameters.Add("LockReader", "1")
                                                TriggerMacrosToAdd.Add(tmr)
                                                IsTriggerCommand = True

                                        End Select
                                    Case 116
                                        ' Any 116 line sets IsFullRefresh. After the loop, the
                                        ' controller's access levels are cleared before this
                                        ' file's levels are bulk-added.
                                        If IsFullRefresh = False Then IsFullRefresh = True
                                        If IsAccessLevelCommand = False Then
                                            IsAccessLevelCommand = True
                                            ' The list is created on the first 116 line of the
                                            ' file, and later 116 lines add to it.
                                            AccessLevelsToAdd = New List(Of AxisAccessLevel)
                                        End If
                                        al = New AxisAccessLevel
                                        al.AccessLevelID = CUShort(Val("0" & cmd_part(3)))

                                        ' Fields 4 and 5 are the schedules for doors 0 and 1. When
                                        ' both are equal and positive, one entry covers both
                                        ' doors: 3 and 3 give schedule 3 on doors 0 and 1. With 3
                                        ' and 0, only door 0 gets schedule 3.
                                        If Val("0" & cmd_part(5)) > 0 And Val("0" & cmd_part(4)) > 0 And Val("0" & cmd_part(5)) = Val("0" & cmd_part(4)) Then
                                            al.AddTimeSchedule(CUShort(Val("0" & cmd_part(4))), {0, 1})
                                        Else
                                            If Val("0" & cmd_part(4)) > 0 Then al.AddTimeSchedule(CUShort(Val("0" & cmd_part(4))), {0})




                                            If Val("0" & cmd_part(5)) > 0 Then al.AddTimeSchedule(CUShort(Val("0" & cmd_part(5))), {1})


                                        End If


                                        ' A level with no schedule for either door is not queued.
                                        ' In a full refresh it is therefore absent from the
                                        ' controller after the clear.
                                        If al.TimeAndDoors.Count > 0 Then AccessLevelsToAdd.Add(al)

                                    Case 120
                                        Call Read_First_Man_In_VARS(SchedIndex)
                                    Case 121
                                        ' Field 3 picks the FirstMan slot and field 4 gives its
                                        ' value. The first-man settings are then read again so
                                        ' that the change takes effect.
                                        Controller(SchedIndex).FirstMan(Val("0" & cmd_part(3))) = Val("0" & cmd_part(4))
                                        Call Read_First_Man_In_VARS(SchedIndex)
                                    Case 123

                                        ' 123 takes its controller index from field 2, the same
                                        ' field as the default above.
                                        SchedIndex = Val("0" & cmd_part(2))
                                        Call Set_Reader_Mode(SchedIndex)
                                    Case 124
                                        SchedIndex = Val("0" & cmd_part(2))
                                        Dim ctr As UShort
                                        ' Doors 0 and 1 map to FirstMan slots 1 and 2. A door gets
                                        ' the field 3 schedule only when its slot is 0. With
                                        ' FirstMan(1)=5 and FirstMan(2)=0, only door 1 is updated.
                                        For ctr = 0 To 1
                                            If Controller(SchedIndex).FirstMan(ctr + 1) = 0 Then
                                                AxisManager.Instance.AddOrModifyDoorSchedule(SchedIndex, ctr, CType(Val("0" & cmd_part(3)), UShort))
                                            End If
                                        Next

                                    Case 199
                                        ' Field 3 equal to 1 enables access control for the
                                        ' controller; any other value disables it.
                                        If Val("0" & cmd_part(3)) = 1 Then
                                            Controller(SchedIndex).Access_Control = True
                                        Else
                                            Controller(SchedIndex).Access_Control = False
                                        End If

                                    Case 404
                                        ' Val is used here without the "0" prefix, and the export
                                        ' runs straight away, not after the loop.
                                        SchedIndex = Val(cmd_part(1))

                                        ' The export file name ends in the index padded to three
                                        ' digits, so controller 7 writes a1001_users.007 under
                                        ' RemotePath.
                                        AxisInterface.AxisManager.Instance.ExportUserData(SchedIndex, RemotePath & "\a1001_users." & Right("000" & SchedIndex, 3))
                                    Case 1105
                                        ' Has to come before the user lines in the file. Only user
                                        ' lines read after it are checked against TokenList and
                                        ' counted toward a full download.
                                        IsFullUserRefresh = True
                                        TokenList = "|"
                                    Case 304, 2304, 4304, 5304
                                        ' The user list is reset on the first user line of the
                                        ' file, so users from an earlier file are never resent.
                                        If IsUserCommand = False Then
                                            IsUserCommand = True
                                            userstoadd = New List(Of ISUser)
                                        End If
                                        Dim intervaldate As DateTime
                                        Dim intervaldate2 As DateTime
                                        Dim cardtokenint As Integer = -1
                                        ' The activation and expiration values sit after the
                                        ' access-level slots, at fields 9 and 10 past
                                        ' ACL_CARD_MAX. They are read before the field count check
                                        ' below.
                                        Dim tempdate As Double = Val("0" & cmd_part(9 + ACL_CARD_MAX))
                                        Dim tempdate2 As Double = Val("0" & cmd_part(10 + ACL_CARD_MAX))

                                        ' Precision_Access 0 reads the values as whole days from
                                        ' the first base date. Any other setting reads them as
                                        ' seconds from the second base date. For example, 2 with
                                        ' precision 0 gives two days after the base.
                                        If Precision_Access = 0 Then
                                            intervaldate = DateAdd(DateInterval.Day, tempdate, Date.Parse("1900-1-1"))
                                            intervaldate2 = DateAdd(DateInterval.Day, tempdate2, Date.Parse("1900-1-1"))

                                        Else
                                            intervaldate = DateAdd(DateInterval.Second, tempdate, Date.Parse("1970-1-1"))
                                            intervaldate2 = DateAdd(DateInterval.Second, tempdate2, Date.Parse("1970-1-1"))
                                        End If

                                        ' The line needs more than six fields before any user is
                                        ' built. Shorter lines are skipped after the dates are
                                        ' read.
                                        If UBound(cmd_part) > 5 Then


                                            SchedIndex = Val("0" & cmd_part(2))
                                            cardnumber = cmd_part(4)
                                            issue_code = Val("0" & cmd_part(5))

                                            ' Field 3 is turned into a binary string padded or cut
                                            ' to 8 characters, so position 8 is the lowest bit.
                                            ' With "00000101", positions 8 and 6 are set.
                                            bits = Right("00000000" & Dec2Bin(Val("0" & cmd_part(3))), 8)
                                            If IsFullUserRefresh Then

                                                ' During a full refresh, the first line for a card
                                                ' is the one kept. The card is added to TokenList,
                                                ' and a later line with the same number is blanked
                                                ' and skipped. For example, "|" becomes "|123|", and
                                                ' a second 123 is dropped.
                                                If InStr(TokenList, "|" & cardnumber & "|") <> 0 Then
                                                    'already added this card so dont add it again, because the file has all the access levels at the end
                                                    'not cumulative, so if there are two entries for the same card it uses the second and ignores the first
                                                    cardnumber = ""


                                                Else
                                                    TokenList = TokenList & cardnumber & "|"
                                                End If

                                            End If
                                            ' A blank number, or the number 0, adds no user, which
                                            ' also covers cards blanked by the check above.
                                            If cardnumber <> "" And cardnumber <> "0" Then
                                                TheUser = New ISUser
                                                ndex = 0
                                                ' Fields 7 through 38, thirty-two slots, hold access
                                                ' level IDs. Only positive values are added to the
                                                ' user.
                                                Do Until ndex > 31
                                                    ak = Val("0" & cmd_part(ndex + 7))
                                                    If ak > 0 Then TheUser.AddAccessLevel(ak)
                                                    ndex = ndex + 1
                                                Loop

                                                ' Names come from fixed positions 119 and 120, so
                                                ' any shift in earlier fields puts the wrong text
                                                ' here.
                                                TheUser.FirstName = cmd_part(119)
                                                TheUser.LastName = cmd_part(120)
                                                TheUser.Token = "t" & cardnumber
                                                credtoadd = New ISCredential
                                                ' A facility code is set only when field 122 exists
                                                ' and parses as an integer. Otherwise the credential
                                                ' keeps its default.
                                                If cmd_part.Length > 122 AndAlso Integer.TryParse(cmd_part(122), cardtokenint) Then
                                                    credtoadd.FacilityCode = cardtokenint
                                                End If

                                                ' RAW_Check decides whether the card text is stored
                                                ' as raw card data or converted to a numeric card
                                                ' number.
                                                If RAW_Check(cardnumber) = True Then
                                                    credtoadd.CardRaw = cardnumber
                                                Else

                                                    credtoadd.CardNumber = CType(cardnumber, ULong)
                                                End If
                                                credtoadd.IssueCode = issue_code

                                                ' Double quotes are stripped from the PIN field
                                                ' before it is stored.
                                                credtoadd.PIN = Replace(cmd_part(6), Chr(34), "", 1)

                                                ' Bit 8 (value 1) marks the card active, bit 6
                                                ' (value 4) marks VIP, and bit 5 (value 8) marks
                                                ' ADA. Bit 7 (value 2) requests an antipassback
                                                ' reset below.
                                                If Mid(bits, 8, 1) = "1" Then credtoadd.CardActive = True Else credtoadd.CardActive = False
                                                If Mid(bits, 6, 1) = "1" Then credtoadd.VIP = True Else credtoadd.VIP = False
                                                If Mid(bits, 5, 1) = "1" Then credtoadd.ADA = True Else credtoadd.ADA = False
                                                ' A date equal to either base date counts as not
                                                ' set. A field of 0 converts to a base date, so the
                                                ' credential keeps no activation or expiration date.
                                                If intervaldate.Date <> Date.Parse("1-1-1970").Date _
                                                    And intervaldate.Date <> Date.Parse("1900-1-1").Date Then credtoadd.ActivationDate = intervaldate
                                                If intervaldate2.Date <> Date.Parse("1-1-1970").Date _
                                                    And intervaldate2.Date <> Date.Parse("1900-1-1").Date Then credtoadd.ExpirationDate = intervaldate2

                                                TheUser.AddCredential(credtoadd)
                                                ' The user is queued for the batched send after the
                                                ' loop. The antipassback reset on the next line is
                                                ' sent immediately.
                                                userstoadd.Add(TheUser)
                                                If Mid(bits, 7, 1) = "1" Then AxisManager.Instance.ResetAntipassback(SchedIndex, credtoadd.CardNumber)
                                                TheUser = Nothing
                                                credtoadd = Nothing
                                            End If
                                        End If
                                    Case 2305
                                        ' 2305 removes one user at once. Field 1 is the controller
                                        ' and field 2 the card. The card is stored raw or numeric
                                        ' by the same RAW_Check rule as for adding users.
                                        SchedIndex = CType(Val(cmd_part(1)), UInteger)
                                        TheUser = New ISUser
                                        TheUser.Token = "t" & cmd_part(2)
                                        credtoadd = New ISCredential
                                        If RAW_Check(cmd_part(2)) = True Then
                                            credtoadd.CardRaw = cmd_part(2)
                                        Else
                                            credtoadd.CardNumber = CType(cmd_part(2), ULong)

                                        End If
                                        TheUser.AddCredential(credtoadd)
                                        AxisManager.Instance.RemoveUser(SchedIndex, TheUser)
                                    ' These codes are accepted with no action; they are still
                                    ' echoed by Add_List below.
                                    Case 999, 9099, 9100
                                    Case 9103
                                        SchedIndex = CType(Val(cmd_part(1)), UInteger)

                                        ' 9103 resets the controller at once, using field 1 as the
                                        ' index.
                                        AxisInterface.AxisManager.Instance.ResetController(SchedIndex)
                                    Case 15
                                        'update the database to offline
                                        'set the status to zero
                                        'set the serial number to empty

                                        SchedIndex = Val("0" & cmd_part(1))


                                        ' 15 marks a controller offline in three places: the
                                        ' in-memory Controller entry, the controllers table row
                                        ' for its address, and the saved state. It is then removed
                                        ' from AxisManager.
                                        Controller(SchedIndex).Serial_Num = ""
                                        Controller(SchedIndex).Status = 0
                                        Controller(SchedIndex).Polly = 0

                                        'write to the database

                                        DB_Hardware.Execute(SystemUtilities.IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & SchedIndex & "'"))
                                        ' The state string is "0|DateTime" for the address
                                        ' Driver_ID.index, matching the status just written to the
                                        ' table.
                                        Call SystemUtilities.IS2_Lib.Update_State(0 & "|" & Controller(SchedIndex).DateTime, Driver_ID & "." & SchedIndex)

                                        AxisManager.Instance.RemoveController(SchedIndex)

                                    Case 206

                                        Dim fwfilename As String = "axis.bin"
                                        ' The upgrade runs only when axis.bin exists in
                                        ' RemotePath. Without it the line is ignored.
                                        If Dir(RemotePath & "\" & fwfilename, FileAttribute.Normal) <> "" Then
                                            SchedIndex = Val("0" & cmd_part(2))
                                            AxisManager.Instance.UpgradeFirmware(SchedIndex, RemotePath & "\" & fwfilename)
                                        End If

                                    Case 301
                                        ' Because buff was trimmed, a nonzero InStr means the line
                                        ' has more than one field.
                                        nodeindex = InStr(buff, " ")
                                        If nodeindex Then
                                            SchedIndex = Val("0" & cmd_part(1))
                                            ' If no buffered file exists for the index, Kill
                                            ' raises an error. The handler resumes at the next
                                            ' statement, so the timer reset and reboot still
                                            ' happen.
                                            Kill(LocalPath & "\CBuffer\*." & Right("000" & SchedIndex, 3))
                                            Controller(SchedIndex).StatusTimer = 0
                                            AxisManager.Instance.RebootController(SchedIndex)

                                        End If

                                    Case 302
                                        SchedIndex = Val("0" & cmd_part(1))
                                        Call Add_List("Set Date Time for Controller " & SchedIndex)
                                        nodeindex = Val("0" & cmd_part(2))
                                        ' Field 2 is the index into Axis_TZ. Field 3 equal to 0
                                        ' passes False to SetDateTime, and any other value passes
                                        ' True.
                                        If Val("0" & cmd_part(3)) = 0 Then

                                            AxisManager.Instance.SetDateTime(SchedIndex, Axis_TZ(CInt(nodeindex)), False)
                                        Else
                                            AxisManager.Instance.SetDateTime(SchedIndex, Axis_TZ(CInt(nodeindex)), True)
                                        End If




                                    Case 307
                                        SchedIndex = Val("0" & cmd_part(1))
                                        ' For 307, field 2 is the door or output number, field 3
                                        ' the action (1, 2 or 3), and the controller's Model
                                        ' string picks how it is carried out.
                                        doornum = Val("0" & cmd_part(2))
                                        Select Case Val("0" & cmd_part(3))

                                            Case 1  'Energize / Close (Disable Reader)

                                                Select Case Controller(SchedIndex).Model
                                                    Case "A9188"

                                                        ' For an A9188, field 2 is used as the IO number as
                                                        ' given, with no offset.
                                                        ThisIO.IoNumber = CInt(Val("0" & cmd_part(2)))
                                                        ThisIO.Active = False
                                                        ThisIO.IoDefinition = IOType.Output
                                                        IOsToChange.Add(ThisIO)
                                                        AxisManager.Instance.ChangeRelayState(SchedIndex, IOsToChange)
                                                    Case "A8004"
                                                        'dont allow A8004 as output has no reason why anything else be here.
                                                    Case "A1001"

                                                        ' For an A1001, numbers below 100 are doors, which
                                                        ' get the reader mode from the door's
                                                        ' Default_Reader_Mode device setting. Numbers of 100
                                                        ' and above are relays: 101 means relay 1.
                                                        If doornum < 100 Then

                                                            em = r_device("devices", Driver_ID & "." & SchedIndex & ".0.D" & CType(doornum, String), "Default_Reader_Mode")
                                                            Call Reader_Mode(SchedIndex, doornum, em)
                                                        Else
                                                            'program relay
                                                            AxisManager.Instance.ChangeRelayState(SchedIndex, CType(doornum - 100, UShort), False)
                                                        End If

                                                End Select
                                            Case 2 ' Energize / Open

                                                Select Case Controller(SchedIndex).Model
                                                    Case "A9188"

                                                        ThisIO.IoNumber = CInt(Val("0" & cmd_part(2)))
                                                        ThisIO.Active = True
                                                        ThisIO.IoDefinition = IOType.Output
                                                        IOsToChange.Add(ThisIO)
                                                        AxisManager.Instance.ChangeRelayState(SchedIndex, IOsToChange)
                                                    Case "A1001"

                                                        If doornum < 100 Then
                                                            ' Mode 2 is passed for the open action on an A1001
                                                            ' door.
                                                            em = 2
                                                            Call Reader_Mode(SchedIndex, doornum, em)
                                                        Else
                                                            'program relay
                                                            AxisManager.Instance.ChangeRelayState(SchedIndex, CType(doornum - 100, UShort), True)
                                                        End If

                                                    Case Else
                                                End Select
                                            Case 3  '3 = Momentary Unlock
                                                Select Case Controller(SchedIndex).Model

                                                    Case "A9188"
                                                        ' For momentary unlock, an A9188 uses field 2 as
                                                        ' given, and an A8004 pulses that relay with a value
                                                        ' of 5. Other models unlock door number minus one,
                                                        ' so 1 means door 0.
                                                        AxisManager.Instance.MomentaryUnlockDoor(SchedIndex, CType(Val("0" & cmd_part(2)), UShort))


                                                    Case "A8004"
                                                        AxisManager.Instance.PulseA8004Relay(SchedIndex, CType(Val("0" & cmd_part(2)), UShort), 5)
                                                    Case Else

                                                        AxisManager.Instance.MomentaryUnlockDoor(SchedIndex, CType(doornum - 1, UShort))
                                                End Select
                                        End Select
                                    Case 308
                                        SchedIndex = Val("0" & cmd_part(1))
                                        ' 308 adds one to the door field before calling
                                        ' Reader_Mode, so field 0 becomes door 1. Field 3 is the
                                        ' mode.
                                        doornum = CUShort(Val("0" & cmd_part(2)) + 1)
                                        em = CShort(Val("0" & cmd_part(3)))
                                        Call Reader_Mode(SchedIndex, doornum, em)

                                    Case 321
                                        SchedIndex = Val("0" & cmd_part(1))
                                        doornum = CType(Val("0" & cmd_part(2)), UShort)
                                        em = CShort(Val("0" & cmd_part(3)))
                                        ' Field 4 selects the call: 1001 switches IO mode
                                        ' directly, and 9188 rebuilds an IO definition. Other
                                        ' values do nothing.
                                        Select Case Val("0" & cmd_part(4))
                                            Case 1001
                                                Select Case em
                                                    Case 0
                                                        ' Mode 0 makes the port an input; any other value
                                                        ' makes it an output.
                                                        AxisManager.Instance.ChangeIOMode(SchedIndex, doornum, IOType.Input, True)
                                                    Case Else
                                                        AxisManager.Instance.ChangeIOMode(SchedIndex, doornum, IOType.Output, True)
                                                End Select
                                            Case 9188
                                                Dim PortIO As New AxisIoDefinition
                                                Dim Bucket As New List(Of AxisIoDefinition)
                                                ' The port is zero-based while its name stays
                                                ' one-based: field 2 = 3 gives IoNumber 2 named
                                                ' "P3", marked active when grounded.
                                                PortIO.IoNumber = CType(doornum - 1, Integer)
                                                PortIO.Name = "P" & CType(doornum, String)
                                                Select Case em
                                                    Case 0
                                                        PortIO.IoDefinition = IOType.Input
                                                    Case Else
                                                        PortIO.IoDefinition = IOType.Output
                                                End Select
                                                PortIO.ActiveStateIsGrounded = True
                                                Bucket.Add(PortIO)
                                                AxisManager.Instance.ChangeIOType(SchedIndex, Bucket)
                                        End Select
                                    Case 311
                                        nodeindex = InStr(buff, " ")
                                        If nodeindex Then
                                            SchedIndex = Val("0" & cmd_part(1))
                                            ' Field 2 is zero-based and becomes doornum one-based.
                                            ' For field 0, an A8004 pulses relay 1 with 7, and
                                            ' other models unlock door 0.
                                            doornum = CType(Val("0" & cmd_part(2)) + 1, UShort)

                                            Add_List("Mom Unlock to " & Driver_ID & "." & SchedIndex & "." & doornum)

                                            Select Case Controller(SchedIndex).Model
                                                Case "A8004"
                                                    AxisManager.Instance.PulseA8004Relay(SchedIndex, doornum, 7)

                                                Case Else

                                                    AxisManager.Instance.MomentaryUnlockDoor(SchedIndex, CType(doornum - 1, UShort))

                                            End Select
                                        End If
                                    Case 1102
                                        ' The card-format list is created on the first 1102 line.
                                        ' All formats are sent together after the loop with a
                                        ' second argument of 0.
                                        If IsCardFormat = False Then
                                            cardformatstoadd = New List(Of ISCardFormat)
                                            IsCardFormat = True
                                        End If

                                        cardformat = New ISCardFormat
                                        ' Field 3 is the format ID and field 8 the total bit
                                        ' count. Fields 9 to 16 are bit count and offset pairs:
                                        ' even parity, odd parity, facility code, then card
                                        ' number.
                                        cardformat.ID = Val("0" & cmd_part(3))
                                        cardformat.NumBits = CType(Val("0" & cmd_part(8)), UShort)
                                        cardformat.FacilityCodeBits = CType(Val("0" & cmd_part(13)), UShort)
                                        cardformat.FacilityCodeOffset = CType(Val("0" & cmd_part(14)), UShort)
                                        cardformat.CardNumberBits = CType(Val("0" & cmd_part(15)), UShort)
                                        cardformat.CardNumberOffset = CType(Val("0" & cmd_part(16)), UShort)
                                        cardformat.EvenParityBits = CType(Val("0" & cmd_part(9)), UShort)
                                        cardformat.EvenParityOffset = CType(Val("0" & cmd_part(10)), UShort)
                                        cardformat.OddParityBits = CType(Val("0" & cmd_part(11)), UShort)
                                        cardformat.OddParityOffset = CType(Val("0" & cmd_part(12)), UShort)
                                        cardformatstoadd.Add(cardformat)

                                    Case 1103
                                        ' On the first 1103 line of a file, the first-man settings
                                        ' are read and the controller's schedules are cleared at
                                        ' once. Later 1103 lines in the same file only add to the
                                        ' list.
                                        If IsTimeSchedule = False Then
                                            Call Read_First_Man_In_VARS(SchedIndex)
                                            IsTimeSchedule = True
                                            AxisManager.Instance.ClearTimeSchedule(SchedIndex)
                                        End If

                                        ' Field 3 is the schedule ID. nodeindex is then reused as
                                        ' the interval counter from 1 to 12.
                                        nodeindex = CType(Val("0" & cmd_part(3)), UInteger)

                                        TimeSchedule = New ISTimeSchedule
                                        TimeSchedule.ScheduleID = CType(nodeindex, Integer)
                                        For nodeindex = 1 To 12
                                            ' Interval n uses fields 5 to 14 shifted by 11*(n-1),
                                            ' and it is read only when all ten are present.
                                            ' Interval 2 uses fields 16 to 25 and needs UBound of
                                            ' at least 25.
                                            If UBound(cmd_part) >= 14 + 11 * (nodeindex - 1) Then
                                                ' An interval whose start is not before its stop is
                                                ' skipped without a log line and keeps its default
                                                ' values. For example, start 900 and stop 900 is
                                                ' skipped.
                                                If Not (UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1)))) >= UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))) Then
                                                    Add_List("Start Time for TS" & TimeSchedule.ScheduleID & " Index " & CType(nodeindex, String) & ": " & Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                    Add_List("End Time for TS" & TimeSchedule.ScheduleID & " Index " & CType(nodeindex, String) & ": " & Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                    Add_List("Holiday for TS" & TimeSchedule.ScheduleID & " Index " & CType(nodeindex, String) & ": " & BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1)))))
                                                    Add_List("Saturday for TS" & TimeSchedule.ScheduleID & " Index " & CType(nodeindex, String) & ": " & BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1)))))
                                                    Add_List("Friday for TS" & TimeSchedule.ScheduleID & " Index " & CType(nodeindex, String) & ": " & BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1)))))
                                                    Add_List("Thursday for TS" & TimeSchedule.ScheduleID & " Index " & CType(nodeindex, String) & ": " & BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1)))))
                                                    Add_List("Wednesday for TS" & TimeSchedule.ScheduleID & " Index " & CType(nodeindex, String) & ": " & BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1)))))
                                                    Add_List("Tuesday for TS" & TimeSchedule.ScheduleID & " Index " & CType(nodeindex, String) & ": " & BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1)))))
                                                    Add_List("Monday for TS" & TimeSchedule.ScheduleID & " Index " & CType(nodeindex, String) & ": " & BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1)))))
                                                    Add_List("Sunday for TS" & TimeSchedule.ScheduleID & " Index " & CType(nodeindex, String) & ": " & BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1)))))
                                                    ' The twelve interval properties are fixed members,
                                                    ' not a collection, so each counter value writes its
                                                    ' own block of assignments.
                                                    Select Case nodeindex
                                                        Case 1
                                                            TimeSchedule.Interval1.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval1.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval1.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval1.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval1.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval1.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval1.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval1.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval1.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval1.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 2
                                                            TimeSchedule.Interval2.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval2.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval2.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval2.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval2.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval2.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval2.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval2.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval2.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval2.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 3
                                                            TimeSchedule.Interval3.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval3.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval3.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval3.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval3.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval3.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval3.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval3.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval3.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval3.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 4
                                                            TimeSchedule.Interval4.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval4.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval4.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval4.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval4.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval4.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval4.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval4.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval4.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval4.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 5
                                                            TimeSchedule.Interval5.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval5.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval5.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval5.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval5.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval5.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval5.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval5.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval5.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval5.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 6
                                                            TimeSchedule.Interval6.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval6.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval6.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval6.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval6.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval6.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval6.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval6.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval6.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval6.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 7
                                                            TimeSchedule.Interval7.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval7.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval7.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval7.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval7.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval7.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval7.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval7.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval7.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval7.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 8
                                                            TimeSchedule.Interval8.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval8.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval8.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval8.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval8.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval8.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval8.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval8.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval8.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval8.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 9
                                                            TimeSchedule.Interval9.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval9.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval9.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval9.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval9.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval9.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval9.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval9.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval9.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval9.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 10
                                                            TimeSchedule.Interval10.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval10.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval10.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval10.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval10.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval10.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval10.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval10.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval10.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval10.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 11
                                                            TimeSchedule.Interval11.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval11.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval11.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval11.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval11.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval11.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval11.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval11.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval11.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval11.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                        Case 12
                                                            TimeSchedule.Interval12.StartTime = UInteger.Parse(Val("0" & cmd_part(5 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval12.StopTime = UInteger.Parse(Val("0" & cmd_part(6 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval12.Holiday1 = BitBool(Val("0" & cmd_part(7 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval12.Saturday = BitBool(Val("0" & cmd_part(8 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval12.Friday = BitBool(Val("0" & cmd_part(9 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval12.Thursday = BitBool(Val("0" & cmd_part(10 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval12.Wedensday = BitBool(Val("0" & cmd_part(11 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval12.Tuesday = BitBool(Val("0" & cmd_part(12 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval12.Monday = BitBool(Val("0" & cmd_part(13 + 11 * (nodeindex - 1))))
                                                            TimeSchedule.Interval12.Sunday = BitBool(Val("0" & cmd_part(14 + 11 * (nodeindex - 1))))
                                                    End Select

                                                End If
                                            Else
                                                ' Logged once for each interval whose fields are
                                                ' missing from the line. The schedule is still added
                                                ' with the intervals that were present.
                                                Call Add_List("!Time Schedule Not Added for interval " & nodeindex & ":  " & buff)
                                            End If
                                        Next
                                        'Name the schedule
                                        nodeindex = CType(InStr(buff, "~"), UInteger)
                                        ' The name is everything after the first "~" in the whole
                                        ' line, so it may contain spaces that the field split
                                        ' would have cut. Without "~", schedule 5 is named "TS5".
                                        If nodeindex Then
                                            TimeSchedule.Name = Mid(buff, nodeindex + 1)
                                            TimeSchedule.Description = Mid(buff, nodeindex + 1)
                                        Else
                                            TimeSchedule.Name = "TS" & CType(TimeSchedule.ScheduleID, String)
                                            TimeSchedule.Description = "TS" & CType(TimeSchedule.ScheduleID, String)

                                            'if name not present add name TSxxx [xxx will be the schedule ID]

                                        End If
                                        ' The schedule is queued and the reference released, so
                                        ' the next 1103 line builds a new object.
                                        timeschedules2add.Add(TimeSchedule)
                                        TimeSchedule = Nothing
                                    Case 1104
                                        ' Holiday lines are handed to Process_Holidays with the
                                        ' split fields and the current controller index.
                                        Process_Holidays(cmd_part, SchedIndex)
                                    Case 1107
                                        ' 1107 needs at least three fields. Field 2 sets the max
                                        ' PIN size for both doors, and this is sent at once as a
                                        ' panel update with the min fixed at 2.
                                        If UBound(cmd_part) >= 2 Then
                                            SchedIndex = CType(Val("0" & cmd_part(1)), UInteger)
                                            panelsettings = New AxisPanelSettings
                                            panelsettings.Door1.MinPINSize = 2
                                            panelsettings.Door1.MaxPINSize = CUShort(cmd_part(2))
                                            panelsettings.Door2.MinPINSize = 2
                                            panelsettings.Door2.MaxPINSize = CUShort(cmd_part(2))
                                            AxisManager.Instance.UpdatePanelSettings(SchedIndex, panelsettings)
                                            panelsettings = Nothing
                                        End If
                                End Select
                                ' Each numeric line is echoed after it has been handled, including
                                ' lines whose code matched no case.
                                Call Add_List(buff)
                            End If
                    End Select
                End If
                ' Cleared at the end of each pass, so the check at the top of the loop sees only a
                ' value set after this point.
                gbl_errnum = 0
            Loop

            ' After the last field, the working copy is closed and deleted before the batched
            ' lists are sent.
            FileClose(file_num)


            Kill(LocalPath & "\" & fi)
            ' The batched sends go in this order: card formats, schedules, access levels,
            ' triggers, users. Schedules go ahead of the access levels that name schedule IDs, and
            ' access levels ahead of the users that name level IDs.
            If IsCardFormat = True Then
                Call AxisManager.Instance.ModifyCardFormat(SchedIndex, 0, cardformatstoadd)
            End If
            ' All schedules from the file are sent in one call, with a second argument of 1, to
            ' the controller in SchedIndex.
            If IsTimeSchedule Then
                AxisManager.Instance.AddOrModifyTimeschedule(SchedIndex, 1, timeschedules2add)
                Add_List("Time Schedules sent to " & Driver_ID & "." & SchedIndex)
            End If

            If IsAccessLevelCommand = True Then
                IsAccessLevelCommand = False
                ' With a full refresh, the levels on the controller are cleared first, so after
                ' the bulk add only the levels in this file remain.
                If IsFullRefresh = True Then
                    IsFullRefresh = False
                    AxisManager.Instance.ClearAccessLevels(SchedIndex, AccessLevelsToAdd)
                    AxisManager.Instance.BulkAddOrModifyAccessLevel(SchedIndex, AccessLevelsToAdd)
                Else
                    AxisManager.Instance.BulkAddOrModifyAccessLevel(SchedIndex, AccessLevelsToAdd)
                End If



            End If
            ' Sends the triggers queued by 117 or rebuilt by 119. A 119 has already cleared the
            ' controller's triggers.
            If IsTriggerCommand Then
                IsTriggerCommand = False
                AxisManager.Instance.AddTriggerAndMacro(SchedIndex, TriggerMacrosToAdd)
            End If
            If IsUserCommand = True Then
                IsUserCommand = False

                ' After a 1105 line the users go as a full download; otherwise they are added or
                ' modified alongside the users already on the controller.
                If IsFullUserRefresh = True Then
                    IsFullUserRefresh = False

                    AxisManager.Instance.FullDownloadUsers(SchedIndex, userstoadd)
                Else
                    AxisManager.Instance.AddOrModifyUser(SchedIndex, userstoadd)
                End If

            End If

            ' The file has been fully read and sent, so the reading flag is dropped before the
            ' shared exit below.
            FileRead = False
        Else
            ' Reached only for an empty file name; nothing is read or moved.
            Exec_Flag = False
            Exit Sub
        End If
        ' The normal exit clears both flags so that the caller can start the next file.
        FileRead = False
        Exec_Flag = False
        Exit Sub
Err_Handler:
        ' The handler logs every error with the fixed name and the error description before
        ' choosing whether to stop or go on.
        errName = "err_exec_cmds"
        Call show_err(errName & ":  " & Err.Description)
        ' For error number 52, the file is closed, both flags are cleared, and the routine ends.
        ' The working copy stays in LocalPath, and the batched lists are not sent.
        If Err.Number = 52 Then
            FileClose(file_num)

            FileRead = False
            Exec_Flag = False


        Else
            ' Every other error continues at the statement after the one that failed, so the loop
            ' and any later batched sends still run.
            Resume Next
        End If
    End Sub

End Module
