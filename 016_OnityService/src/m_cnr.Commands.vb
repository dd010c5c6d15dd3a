' Processes one command file per call from the Commands folder and turns each text line into
' actions on WAPs and their locks, using WAPManager.Instance, the ADO databases and several INI
' files. Exec_CMDs picks a file by extension priority, may buffer it per controller in CBuffer,
' copies it to LocalPath and reads it line by line. Control lines (dnl, fin, pol, ini, dbg, clr)
' act at once, and several of them end the call. Numeric commands either act immediately or
' accumulate card formats, time schedules, holidays, delete lists and per-lock card entries, which
' are sent after the last line to each eligible lock of the last controller number parsed.
' Exec_Flag is shared module state that blocks reentry and is cleared on each exit after the
' guard; FileRead is set while the command file is open.
Imports ADODB
Imports OnityInterface
Partial Module m_cnr
    ''' <summary>
    ''' Takes no arguments and returns nothing; all results are side effects on files, databases,
    ''' the Controller array and the WAPs. It is meant to be called repeatedly, handles at most one
    ''' command file per call, and returns at once while an earlier call is still inside.
    ''' </summary>
    Public Sub Exec_CMDs()
        ' Any runtime error jumps to err_exec_cmds. Error 52 closes the file and leaves. Any other
        ' error is shown and execution resumes at the statement after the failing one, so a bad
        ' line usually loses only that statement and processing goes on.
        On Error GoTo err_exec_cmds
        ' Lock number parsed from a command. It is also reused as the access-level number in the
        ' card-list fallback and as the interval counter in 1103, so its value is not stable
        ' across cases.
        Dim lsn As Short
        ' Set when the file was chosen by one of the last three patterns. Its three-character
        ' extension then names the controller, and the file goes through the CBuffer status checks
        ' before processing.
        Dim acrg As Boolean
        Dim readerAddress As String
        ' Controller number. It is first taken from the file extension and then overwritten by
        ' each numeric command. Its value after the last line decides which controller the
        ' end-of-file loop sends to.
        Dim cntr As UInteger
        Dim mbuf2() As String
        Dim stemp As String
        ' Counts the nonzero badges seen in card-list lines of this file. Each count is a key in
        ' Cards<cntr>.ini, and the read-back loop at the end runs from 1 to this value.
        Dim User_Count As Double
        Dim zbuf, wbuf As Recordset
        Dim buf1 As String
        Dim sline As String = ""
        Dim hndl As Short
        Dim tempFormats As New List(Of ACFFormat)
        Dim tmpForm As ACFFormat = New ACFFormat()
        Dim tempScnFormats As List(Of SCFFormat) = New List(Of SCFFormat)()
        Dim tmpScf As SCFFormat = New SCFFormat()
        ' Per-lock flag, indexed 1 to 32 with index 0 unused, marking that the matching mnbuf list
        ' has badges to delete.
        Dim temp_so(32) As Boolean
        Dim tempaLMLst As List(Of OnityAutomaticLockMode) = New List(Of OnityAutomaticLockMode)()
        Dim tmpOuML As OnityAutomaticLockMode = New OnityAutomaticLockMode()
        Dim tempTimes As List(Of TimeSchedule) = New List(Of TimeSchedule)()
        Dim tmpTSP As TimeSchedule = New TimeSchedule()
        Dim tempHols As List(Of Holiday) = New List(Of Holiday)()
        Dim tmpHol As Holiday = New Holiday()
        Dim lckSettings As LockSettings = New LockSettings()
        Dim adaFlag As Boolean = False
        Dim lockOwner As Boolean = False
        Dim cmndNum As Short = 0
        Dim tmpUser As OnityUser
        ' Set by the first card-list line of the file. It limits the reset of Cards<cntr>.ini to
        ' once per file and enables the read-back of that file in the end loop.
        Dim pdaStuff As Boolean = False
        Dim lclist As List(Of OnityUser) = New List(Of OnityUser)
        ' Per-lock lists of badge numbers to delete, indexed 1 to 32 like temp_so. They are
        ' created just before the first line is read.
        Dim mnbuf(32) As List(Of ULong)
        Dim mPDAOpers As List(Of PDAOperator) = New List(Of PDAOperator)
        ' Priority event list. It is shared by 9099 and 9100 and is cleared before each rebuild.
        Dim IS2_EV1 As List(Of EventID) = New List(Of EventID)()
        Dim mPDAOper As PDAOperator = New PDAOperator()
        ' Set by 1102 lines; tells the end loop to send tempScnFormats.
        Dim SCFs As Boolean = False
        ' Set by 1102 lines with a format type of 1 to 7; tells the end loop to send tempFormats.
        Dim ACFs As Boolean = False
        Dim smart As Short
        ' Set by 1103 lines so the end loop sends tempTimes.
        Dim send_time As Boolean = False
        ' Set by valid 1104 lines so the end loop sends tempHols.
        Dim order_it As Boolean = False
        ' General numeric scratch. Depending on the command it holds an issue code, a format
        ' priority, a time schedule index or an InStr result.
        Dim csum As UInteger
        Dim cbadge As ULong
        Dim sSite As Byte
        ' Momentary time read from a lock's O1 device in 9103.
        Dim wlockzero As Short
        ' Shunt time read from a lock's I1 device in 9103.
        Dim shuntTime As Short
        Dim lockIdx As UInteger
        Dim cmdLine As String = ""
        ' Reentry guard. If a previous call has not finished, this call does nothing. Each later
        ' exit path must clear the flag, or no further command file would be handled.
        If Exec_Flag Then
            Exit Sub
        End If
        Exec_Flag = True
        acrg = False
        cntr = 0
        ' The file is chosen by pattern priority: .stp first, then .cm0, .cm1, .cm2, any .cm*,
        ' then the controller-addressed _D and _U files and finally any file. Dir returns only its
        ' first match, so one file is handled per call.
        sline = Dir(LocalPath & "\Commands\*.stp")
        If Len(sline) = 0 Then
            sline = Dir(LocalPath & "\Commands\*.cm0")
        End If
        If Len(sline) = 0 Then
            sline = Dir(LocalPath & "\Commands\*.cm1")
        End If
        If Len(sline) = 0 Then
            sline = Dir(LocalPath & "\Commands\*.cm2")
        End If
        If Len(sline) = 0 Then
            sline = Dir(LocalPath & "\Commands\*.cm*")
        End If
        If Len(sline) = 0 Then
            sline = Dir(LocalPath & "\Commands\*_D.*")
            If sline <> "" Then
                ' The last three characters of the name give the controller. For example, a name
                ' ending in .012 gives Val("012") = 12.
                cntr = Val(Right(sline, 3))
                acrg = True
            End If
        End If
        If Len(sline) = 0 Then
            sline = Dir(LocalPath & "\Commands\*_U.*")
            If sline <> "" Then
                cntr = Val(Right(sline, 3))
                acrg = True
            End If
        End If
        If Len(sline) = 0 Then
            sline = Dir(LocalPath & "\Commands\*.*")
            If sline <> "" Then
                cntr = Val(Right(sline, 3))
                acrg = True
            End If
        End If
        If Len(sline) > 0 Then
            If acrg = True Then
                ' Controller-addressed files depend on the controller's Status. A status of 0 or 2
                ' moves the file to CBuffer without processing it and ends the call. A status of 1
                ' replaces any earlier buffered files for that controller with a copy of this one
                ' and then processes it.
                Select Case Controller(cntr).Status
                    Case 0, 2
                        FileCopy(LocalPath & "\Commands\" & sline, LocalPath & "\CBuffer\" & sline)
                        Kill(LocalPath & "\Commands\" & sline)
                        Exec_Flag = False
                        Exit Sub
                    Case 1
                        ' Right("000" & cntr, 3) pads the controller to the three-digit extension,
                        ' so 7 becomes 007. Only that controller's buffered files are deleted.
                        If Dir(LocalPath & "\CBuffer\*." & Right("000" & cntr, 3)) <> "" Then
                            Kill(LocalPath & "\CBuffer\*." & Right("000" & cntr, 3))
                        End If
                        FileCopy(LocalPath & "\Commands\" & sline, LocalPath & "\CBuffer\" & sline)
                End Select
            End If
            ' Locks are numbered 1 to 32 throughout, so index 0 of mnbuf and temp_so is never
            ' filled.
            For ebnd As UInteger = 1 To 32
                mnbuf(ebnd) = New List(Of ULong)
                temp_so(ebnd) = False
            Next
            smart = 1
            ' The file is copied to LocalPath and removed from Commands before reading, so the
            ' next Dir scan cannot pick it up again. The control lines and the normal end delete
            ' the local copy.
            FileCopy(LocalPath & "\Commands\" & sline, LocalPath & "\" & sline)
            Kill(LocalPath & "\Commands\" & sline)
            FileRead = True
            ' FreeFile returns an unused file number. hndl is also what the error handler closes
            ' on error 52.
            hndl = FreeFile()
            FileOpen(hndl, LocalPath & "\" & sline, OpenMode.Input)
            smart = 0
            Dim lsnID As Short = 0
            ' gbl_errnum is cleared before reading. A nonzero value at the top of an iteration
            ' abandons the file: it is closed and deleted and nothing accumulated is sent.
            gbl_errnum = 0

            ' Lock identifier passed to WAPManager. It is always derived from LockNum(cntr, lock
            ' number), never from the lock number alone.
            Dim lockIDKey As UInteger
            Do Until EOF(hndl)
                If gbl_errnum > 0 Then
                    FileClose(hndl)
                    FileRead = False
                    Exec_Flag = False
                    Kill(LocalPath & "\" & sline)
                    Exit Sub
                End If

                ' Input reads one delimited field, so a comma inside a line ends the command there
                ' and the rest is read as the following line.
                Input(hndl, cmdLine)
                cmdLine = Trim(cmdLine)
                ' Each line is logged before it is parsed, including lines that are later ignored.
                Log_Error_Events("Received Command " & cmdLine)
                ' Lines without a space are skipped. Otherwise the first three letters of the
                ' first token, lower-cased, select a control command, and anything else goes to
                ' the numeric branch.
                If InStr(cmdLine, " ") Then
                    mbuf2 = Split(cmdLine, " ")
                    Select Case LCase(Left(mbuf2(0), 3))
                        Case "dnl"
                            'download new directory
                            Shell(RemotePath & "\download.exe", AppWinStyle.Hide)
                        Case "fin"
                            ' Ends both the file and the driver. The remaining lines are discarded
                            ' with the file before Shutdown runs, and nothing accumulated is sent.
                            FileClose(hndl)
                            Kill(LocalPath & "\" & sline)
                            FileRead = False
                            Log_Error_Events("Driver has received a command to shutdown from the remote host.")
                            Shutdown()
                            Exec_Flag = False
                            Exit Sub
                        Case "pol"
                            ' Takes up to ten characters after "POLL ", since the InStr position +
                            ' 5 skips the word and one space. For "POLL 3 1" this leaves "3 1":
                            ' the controller comes from the second token (3) and the new status
                            ' from the last character (1).
                            cmdLine = Trim(Mid(cmdLine, InStr(cmdLine, "POLL") + 5, 10))
                            If cmdLine <> "" Then
                                cntr = Val(mbuf2(1))
                                Controller(cntr).Status = Val(Right(cmdLine, 1))
                                ' The controller's status file is deleted so that it is written
                                ' again after reinitialisation.
                                If Dir(LocalPath & "\Status\controller" & Right("000" & cntr, 3)) <> "" Then
                                    Kill(LocalPath & "\Status\controller" & Right("000" & cntr, 3))
                                End If
                            End If
                            ' A poll always ends the file: any lines after it are lost with the
                            ' deleted copy.
                            FileClose(hndl)
                            Kill(LocalPath & "\" & sline)
                            FileRead = False
                            ' Status 1 only clears Info before reinitialising. Any other status
                            ' also clears the serial number, waits two seconds and blanks the
                            ' controller's entry in Status\Driver before i_Init runs.
                            Select Case Right(cmdLine, 1)
                                Case "1"
                                    Controller(cntr).Info = ""
                                    i_Init(Driver_ID & "." & cntr)
                                Case Else
                                    Controller(cntr).serial_num = ""
                                    Controller(cntr).Info = ""
                                    OS.Wait(2)
                                    Write_Info("Status_Drivers", "" & cntr,
                                    "", "\Status\Driver")
                                    i_Init(Driver_ID & "." & cntr)
                            End Select
                            Exec_Flag = False
                            Exit Sub
                        ' Discards the file, including all later lines, without sending anything
                        ' gathered from earlier lines.
                        Case "ini"
                            FileClose(hndl)
                            Kill(LocalPath & "\" & sline)
                            FileRead = False
                            Exec_Flag = False
                            Exit Sub
                        Case "ram"
                        Case "sa_"
                        Case "dbg"
                            ' Only the last character is used, so "dbg 1" gives 1 and a two-digit
                            ' value keeps only its final digit.
                            Debug_Mode = Val(Right(cmdLine, 1))
                        Case "clr"
                            ' Clears the queue. Every pending file in Commands is deleted together
                            ' with the current one, and event SE041 is logged for the driver.
                            FileClose(hndl)
                            Kill(LocalPath & "\Commands\*.*")
                            Kill(LocalPath & "\" & sline)
                            FileRead = False
                            I_logevent("0", Driver_ID & "", "SE041", "", 0, "")
                            Exec_Flag = False
                            Exit Sub
                        Case Else
                            ' The line is split again after trimming. For every numeric command
                            ' the controller is first read from the third token, and several cases
                            ' below then overwrite it from the second token.
                            If Len(cmdLine) > 0 Then
                                cmdLine = Trim(cmdLine)
                                mbuf2 = Split(cmdLine, " ")
                                ' Val("0" & token) turns an empty token into 0 instead of failing
                                ' on it.
                                cntr = Val("0" & mbuf2(2))
                                Select Case Val("0" & mbuf2(0))
                                    Case 115
                                        ' Lock parameter update. Token 3 is the lock, and the
                                        ' whole line goes to Update_Lock only when
                                        ' STAT_CNTRL(cntr, lock, 2) is 3. The 120 and 9103 sends
                                        ' and the end-of-file loop use the same test.
                                        lsn = Val(mbuf2(3))
                                        lockIDKey = LockNum(cntr, lsn)
                                        If STAT_CNTRL(cntr, lsn, 2) = 3 Then
                                            Update_Lock(cmdLine)
                                        End If
                                    Case 120 'OpenViP
                                        lsn = Val(mbuf2(3))
                                        lockIDKey = LockNum(cntr, lsn)
                                        If STAT_CNTRL(cntr, lsn, 2) = 3 Then
                                            ' lsnID keeps this region for the rest of the file.
                                            ' The card-list branch reuses it and looks it up again
                                            ' only while it is still 0.
                                            lsnID = CShort(OS.IS2_Lib.Region_Return(Driver_ID & "." & cntr))
                                            'One WAP/lock message for Auto Lock Time Schedules
                                            tempaLMLst = New List(Of OnityAutomaticLockMode)()
                                            zbuf = New Recordset
                                            zbuf.ActiveConnection = DB_Access
                                            zbuf.CursorType = CursorTypeEnum.adOpenForwardOnly
                                            zbuf.LockType = LockTypeEnum.adLockOptimistic
                                            zbuf.CursorLocation = CursorLocationEnum.adUseClient
                                            ' Each of the five intervals of the schedule named in
                                            ' token 4 for this region is read in a separate query.
                                            ' The same recordset is opened and closed once per
                                            ' interval.
                                            For i As Integer = 1 To 5
                                                zbuf.Open(OS.TSQL("select * from timeschedules where timeschedule_ID =" & Val("0" & mbuf2(4)) & " and [interval]=" & i & " and region_id =" & lsnID))
                                                If Not zbuf.EOF Then
                                                    ' Times are stored as numbers and padded to four
                                                    ' digits. For example, 730 becomes "0730", which
                                                    ' gives hours 07 and minutes 30.
                                                    Dim timeToUnlock As String = Right("0000" & zbuf.Fields("begin_time").Value, 4)
                                                    Dim timeToLock As String = Right("0000" & zbuf.Fields("end_time").Value, 4)
                                                    ' An interval whose begin and end times are equal
                                                    ' adds nothing. Any other interval yields two mode
                                                    ' changes with the same day flags: one at the begin
                                                    ' time and one at the end time.
                                                    If (timeToUnlock <> timeToLock) Then
                                                        ' NOTE:  BUILD AUTO LOCK LIST WITH Both unlock and lock times in place only 
                                                        tmpOuML = New OnityAutomaticLockMode()
                                                        tmpOuML.startMinutes = Byte.Parse(Right(timeToUnlock, 2))
                                                        tmpOuML.startHours = Byte.Parse(Left(timeToUnlock, 2))
                                                        tmpOuML.monday = BitBool(Val("0" & zbuf.Fields("monday").Value))
                                                        tmpOuML.tuesday = BitBool(Val("0" & zbuf.Fields("tuesday").Value))
                                                        tmpOuML.wedensday = BitBool(Val("0" & zbuf.Fields("wednesday").Value))
                                                        tmpOuML.thursday = BitBool(Val("0" & zbuf.Fields("thursday").Value))
                                                        tmpOuML.friday = BitBool(Val("0" & zbuf.Fields("friday").Value))
                                                        tmpOuML.saturday = BitBool(Val("0" & zbuf.Fields("saturday").Value))
                                                        tmpOuML.sunday = BitBool(Val("0" & zbuf.Fields("sunday").Value))
                                                        tmpOuML.holiday = BitBool(Val("0" & zbuf.Fields("holiday").Value))
                                                        'NOTE: THE BELOW LINE CHANGES ADDITIONAL VALUES FROM THE DRIVER INTO THE MODES
                                                        Select Case Val("0" & mbuf2(6))
                                                            ' The begin-time entry takes its mode from token 6.
                                                            ' Codes 5 and 8 both mean CardOnly, and a code
                                                            ' outside 1 to 8 leaves the mode at the type's
                                                            ' default value.
                                                            Case 1
                                                                tmpOuML.mode = LockMode.Blocked
                                                            Case 2
                                                                tmpOuML.mode = LockMode.ExitUnlocked
                                                            Case 3
                                                                tmpOuML.mode = LockMode.IntelligentAccess
                                                            Case 4
                                                                tmpOuML.mode = LockMode.FacilityCodeOnly
                                                            Case 5, 8
                                                                tmpOuML.mode = LockMode.CardOnly
                                                            Case 6
                                                                tmpOuML.mode = LockMode.ClosedOffice
                                                            Case 7
                                                                tmpOuML.mode = LockMode.UnlockedExit
                                                        End Select
                                                        tempaLMLst.Add(tmpOuML)

                                                        Log_Error_Events("Auto Lock Schedule (" & Driver_ID & "." & cntr & "." & lsn & ") mode " & Val("0" & mbuf2(6)) & " start at " & tmpOuML.startHours & ":" & tmpOuML.startMinutes & " " & tmpOuML.monday & " " & tmpOuML.tuesday & " " & tmpOuML.wedensday & " " & tmpOuML.thursday & " " & tmpOuML.friday & " " & tmpOuML.saturday & " " & tmpOuML.sunday & " " & tmpOuML.holiday)
                                                        ' The end-time entry takes its mode from token 5.
                                                        ' For example, begin 0800, end 1700, token 6 = 2 and
                                                        ' token 5 = 6 give ExitUnlocked at 08:00 and
                                                        ' ClosedOffice at 17:00.
                                                        tmpOuML = New OnityAutomaticLockMode()
                                                        tmpOuML.startMinutes = Byte.Parse(Right(timeToLock, 2))
                                                        tmpOuML.startHours = Byte.Parse(Left(timeToLock, 2))
                                                        tmpOuML.monday = BitBool(Val("0" & zbuf.Fields("monday").Value))
                                                        tmpOuML.tuesday = BitBool(Val("0" & zbuf.Fields("tuesday").Value))
                                                        tmpOuML.wedensday = BitBool(Val("0" & zbuf.Fields("wednesday").Value))
                                                        tmpOuML.thursday = BitBool(Val("0" & zbuf.Fields("thursday").Value))
                                                        tmpOuML.friday = BitBool(Val("0" & zbuf.Fields("friday").Value))
                                                        tmpOuML.saturday = BitBool(Val("0" & zbuf.Fields("saturday").Value))
                                                        tmpOuML.sunday = BitBool(Val("0" & zbuf.Fields("sunday").Value))
                                                        tmpOuML.holiday = BitBool(Val("0" & zbuf.Fields("holiday").Value))
                                                        Select Case Val("0" & mbuf2(5))
                                                            Case 1
                                                                tmpOuML.mode = LockMode.Blocked
                                                            Case 2
                                                                tmpOuML.mode = LockMode.ExitUnlocked
                                                            Case 3
                                                                tmpOuML.mode = LockMode.IntelligentAccess
                                                            Case 4
                                                                tmpOuML.mode = LockMode.FacilityCodeOnly
                                                            Case 5, 8
                                                                tmpOuML.mode = LockMode.CardOnly
                                                            Case 6
                                                                tmpOuML.mode = LockMode.ClosedOffice
                                                            Case 7
                                                                tmpOuML.mode = LockMode.UnlockedExit
                                                        End Select
                                                        tempaLMLst.Add(tmpOuML)
                                                        Log_Error_Events("Auto Lock Schedule (" & Driver_ID & "." & cntr & "." & lsn & ") mode " & Val("0" & mbuf2(5)) & " start at " & tmpOuML.startHours & ":" & tmpOuML.startMinutes & " " & tmpOuML.monday & " " & tmpOuML.tuesday & " " & tmpOuML.wedensday & " " & tmpOuML.thursday & " " & tmpOuML.friday & " " & tmpOuML.saturday & " " & tmpOuML.sunday & " " & tmpOuML.holiday)
                                                    End If
                                                End If
                                                zbuf.Close()
                                            Next
                                            ' Sort uses the default comparer of
                                            ' OnityAutomaticLockMode. The list holds at most ten
                                            ' entries for five intervals and is sent to the lock
                                            ' in a single call.
                                            tempaLMLst.Sort()
                                            Log_Error_Events("Auto Lock Schedule was sent to " & Driver_ID & "." & cntr & "." & lsn)
                                            ' Replaces the lock's automatic mode schedule. The
                                            ' list is then dropped, and the next 120 line builds a
                                            ' new one.
                                            WAPManager.Instance.ChangeAutomaticMode(cntr, lockIDKey, tempaLMLst)
                                            tempaLMLst = Nothing
                                        End If
                                    Case 34304 'mdec
                                        'writes the card to a badge in the encoder on the driver station
                                        Dim encoder As IntegraEncoder = New IntegraEncoder("COM" + mbuf2(1))
                                        ' Encodes a card locally. Token 1 is the COM port number,
                                        ' so 3 opens COM3; the controller token parsed above is
                                        ' not used by this case.
                                        Dim tempBadge As Objects.IntegraBadge = New Objects.IntegraBadge()
                                        tempBadge.BadgeID = Val("0" & mbuf2(3))
                                        tempBadge.SequenceID = Val("0" & mbuf2(4))
                                        tempBadge.TimeSchedule = 0
                                        ' Token 5 is the expiration date and token 6 the
                                        ' activation date, both converted by CType under the
                                        ' current culture's date rules.
                                        tempBadge.ExpirationDate = CType(mbuf2(5), Date)
                                        tempBadge.ActivationDate = CType(mbuf2(6), Date)
                                        ' Any nonzero value in token 7 makes the badge an owner;
                                        ' token 8 does the same for ADA.
                                        If Val("0" & mbuf2(7)) = 0 Then 'boolean value "no"
                                            tempBadge.Owner = False
                                        Else
                                            tempBadge.Owner = True  'boolean value "yes"
                                        End If
                                        If Val("0" & mbuf2(8)) = 0 Then 'boolean value "no"
                                            tempBadge.ADA = False
                                        Else
                                            tempBadge.ADA = True  'boolean value "yes"
                                        End If
                                        ' The card is written with the site ID from GetSiteID and
                                        ' a fixed time schedule of 0.
                                        Dim site As UInteger = GetSiteID()
                                        encoder.WriteCard(site, tempBadge)
                                    ' Card list entries are collected over the whole file. Each
                                    ' badge is recorded per lock in Data\Cards<cntr>.ini under the
                                    ' key User_Count, and that file is read back after the last
                                    ' entry to build the add lists.
                                    Case 2304, 304, 4304, 5304 'adds lock to wap(A99)
                                        ' Only the first card-list line of a file starts a new
                                        ' session. It deletes Cards<cntr>.ini and restarts
                                        ' User_Count, so the later lines of the same file append
                                        ' to it.
                                        If Not pdaStuff Then
                                            If lsnID = 0 Then
                                                lsnID = CShort(OS.IS2_Lib.Region_Return(Driver_ID & "." & cntr))
                                            End If
                                            pdaStuff = True
                                            User_Count = 0
                                            If FileLen(LocalPath & "\Data\Cards" & cntr & ".ini") > 0 Then
                                                Kill(LocalPath & "\Data\Cards" & cntr & ".ini")
                                            End If

                                        End If
                                        'Each badge in the card list is written per lock to the session card file
                                        cbadge = Val("0" & mbuf2(4))
                                        ' Token 4 is the badge and token 5 its issue code. Badge 0
                                        ' is skipped below, so it gets no key and is neither
                                        ' deleted nor added.
                                        csum = Val("0" & mbuf2(5))
                                        ' Holds the padded Dec2Bin result of token 3 as eight
                                        ' characters. The last character chooses add (1) or delete
                                        ' (0), the sixth becomes the owner field and the fifth the
                                        ' ADA field. For example, 00011001 adds the card with
                                        ' owner 0 and ADA 1.
                                        Dim cardFlagBits As String = Right("00000000" + Dec2Bin(Val("0" & mbuf2(3))), 8)

                                        If cbadge > 0 Then
                                            User_Count = User_Count + 1
                                            ' Each of the 32 locks on this controller that passes
                                            ' STAT_CNTRL gets an entry under key User_Count in
                                            ' section Lock<n>: either a full card line or an empty
                                            ' string. Locks that fail the test get no entry.
                                            For lcsv As UInteger = 1 To 32
                                                If STAT_CNTRL(cntr, lcsv, 2) = 3 Then
                                                    Dim nbadge As String = ""
                                                    Dim tztbl As Byte = 0
                                                    ' Per-lock time schedules sit at every second token
                                                    ' after 24 + ACL_CARD_MAX: lock 1 at 25 +
                                                    ' ACL_CARD_MAX, lock 2 at 27 + ACL_CARD_MAX, and so
                                                    ' on.
                                                    tztbl = Val(mbuf2(24 + ACL_CARD_MAX + ((2 * lcsv) - 1)))
                                                    If tztbl > 0 Then
                                                        'IF REQUEST IS VALID TIME SCHEDULE
                                                        If Right(cardFlagBits, 1) = "0" Then ' 0 = validating and not adding badge
                                                            ' A last flag character of 0 puts the badge on this
                                                            ' lock's delete list and stores an empty entry.
                                                            ' nbadge becomes a space so the empty-schedule
                                                            ' fallback below does not queue it a second time.
                                                            mnbuf(lcsv).Add(cbadge)
                                                            temp_so(lcsv) = True
                                                            write_info("Lock" & lcsv, "" & User_Count, "", "Data\Cards" & cntr & ".ini")
                                                            nbadge = " "
                                                        Else 'straight through settings to send to the wap
                                                            ' The stored line is badge, issue code, schedule,
                                                            ' owner character, ADA character, 0, 0. For example,
                                                            ' badge 1234, issue 2, schedule 4 and flags 00011001
                                                            ' give "1234 2 4 0 1 0 0", which the end loop reads
                                                            ' back.
                                                            nbadge = cbadge & " " & csum & " " & tztbl & " " & Mid(cardFlagBits, 6, 1) &
                                                                     " " & Mid(cardFlagBits, 5, 1) & " 0 0"
                                                            write_info("Lock" & lcsv, "" & User_Count, "" & nbadge, "Data\Cards" & cntr & ".ini")
                                                        End If
                                                        Log_Error_Events("*** ACRG Single " & Driver_ID & "." & cntr & " Lock ID " & lcsv & " and TS=" & tztbl)
                                                    Else
                                                        ' this section triggered if the time schedule was invalid
                                                        ' NOTE:  cmndNum steps through the time schedule fields of the command
                                                        For cmndNum = 7 To (6 + ACL_CARD_MAX)
                                                            ' With no direct schedule, the access levels in
                                                            ' tokens 7 to 6 + ACL_CARD_MAX are tried. ACL_Check
                                                            ' maps each nonzero level for this lock's R1 reader
                                                            ' to a schedule, and a later match overwrites the
                                                            ' entry written by an earlier one.
                                                            lsn = Val("0" & mbuf2(cmndNum))
                                                            If lsn > 0 Then
                                                                ' Reader addresses follow the form
                                                                ' Driver_ID.controller.lock.R1, the same pattern
                                                                ' used for the O1 and I1 devices in 9103.
                                                                readerAddress = Driver_ID & "." & cntr & "." & lcsv & ".R1"
                                                                tztbl = ACL_Check(lsnID, lsn, readerAddress)
                                                                If tztbl > 0 Then
                                                                    If Right(cardFlagBits, 1) = "0" Then
                                                                        mnbuf(lcsv).Add(cbadge)
                                                                        temp_so(lcsv) = True
                                                                        write_info("Lock" & lcsv, "" & User_Count, "", "Data\Cards" & cntr & ".ini")
                                                                        nbadge = " "
                                                                    Else
                                                                        nbadge = cbadge & " " & csum & " " & tztbl & " " & Mid(cardFlagBits, 6, 1) &
                                                                                 " " & Mid(cardFlagBits, 5, 1) & " 0 0"
                                                                        write_info("Lock" & lcsv, "" & User_Count, "" & nbadge, "Data\Cards" & cntr & ".ini")
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                    'no valid time schedule: the card is written empty and deleted from the lock
                                                    If nbadge = "" Then
                                                        ' nbadge is still empty only when neither path found
                                                        ' a schedule. Such a badge is stored empty and
                                                        ' queued for deletion from this lock.
                                                        write_info("Lock" & lcsv, "" & User_Count, "" & nbadge, "Data\Cards" & cntr & ".ini")
                                                        mnbuf(lcsv).Add(cbadge)
                                                        temp_so(lcsv) = True
                                                    End If

                                                End If
                                            Next
                                        End If ' (do not include validating cards {cbadge} of zero)
                                    Case 2305 'del info to wap (A90)
                                        ' Deletes one badge from all 32 locks. The controller
                                        ' comes from token 1 and the badge from token 2, and no
                                        ' STAT_CNTRL test is made here; the end loop still sends
                                        ' only to locks that pass it.
                                        cntr = Val(mbuf2(1))
                                        For x As Integer = 1 To 32
                                            mnbuf(x).Add(Val(mbuf2(2)))
                                            temp_so(x) = True
                                        Next
                                    ' No action is taken, but the line still reaches Add_List.
                                    Case 999
                                    Case 9099
                                        ' Full lock update for the lock in token 3. Every list is
                                        ' rebuilt from the database for this controller, which
                                        ' replaces in tempHols, tempTimes, tempFormats and
                                        ' tempScnFormats anything gathered from earlier 1102 to
                                        ' 1104 lines of the same file.
                                        Dim nlock As UInteger = Val("0" & mbuf2(3))
                                        Dim _SiteID As UInteger = GetSiteID()
                                        ' The list is cleared first because it is shared with 9100
                                        ' and may already hold events from an earlier line.
                                        IS2_EV1.Clear()
                                        IS2_EV1.Add(EventID.UnknownCard)
                                        IS2_EV1.Add(EventID.FirstCardIn)
                                        IS2_EV1.Add(EventID.RoomOccupied)
                                        IS2_EV1.Add(EventID.BasementOpen)
                                        IS2_EV1.Add(EventID.ExitClose)
                                        IS2_EV1.Add(EventID.EnterClose)
                                        IS2_EV1.Add(EventID.BarricadeClosed)
                                        IS2_EV1.Add(EventID.DoorForcedCleared)
                                        IS2_EV1.Add(EventID.HVACStartStop)
                                        IS2_EV1.Add(EventID.TakeItemPass)
                                        IS2_EV1.Add(EventID.DoorAjar)
                                        IS2_EV1.Add(EventID.CardUpdate)
                                        IS2_EV1.Add(EventID.LowBattery)
                                        ' The four alarm events are added only while
                                        ' OS/Ignore_OWL_Alarms reads as 0. An empty setting also
                                        ' reads as 0 through the "0" prefix.
                                        If Val("0" & OS.IS2_Lib.readsys2("OS", "Ignore_OWL_Alarms")) = 0 Then
                                            IS2_EV1.Add(EventID.TheftAlarm)
                                            IS2_EV1.Add(EventID.DoorForced)
                                            IS2_EV1.Add(EventID.ToggleOpened)
                                            IS2_EV1.Add(EventID.RoomWatchNotification)
                                        End If
                                        IS2_EV1.Add(EventID.LockOpened)
                                        IS2_EV1.Add(EventID.DeadBoltExtended)
                                        IS2_EV1.Add(EventID.DeadBoltRetracted)

                                        tempHols = Build_Holidays(cntr)
                                        tempTimes = Build_Schedules(cntr)
                                        tempFormats = Build_Formats(cntr)
                                        tempScnFormats = Build_scfFormats(cntr)
                                        lckSettings = New LockSettings()
                                        ' Priority events and office mode are set after
                                        ' Build_Settings, so these values override whatever it
                                        ' returned.
                                        lckSettings = Build_Settings(cntr, nlock) 'lock master and inits, enterClose...
                                        lckSettings.priorityEvents = IS2_EV1
                                        lckSettings.enableOfficeMode = True
                                        lockIDKey = LockNum(cntr, nlock)
                                        'THIS IS CALLED AUTOMATIC LOCK MODE - HANDLED IN CLASS
                                        tempaLMLst = Build_lockModeSchedules(cntr, lockIDKey)
                                        ' Cards for this lock are built from the database here,
                                        ' not from Cards<cntr>.ini.
                                        lclist = Build_Cards(cntr, nlock)
                                        ' Sends settings, cards, holidays, schedules, automatic
                                        ' modes and both format lists to the lock in one call,
                                        ' using European date format and the module's badge and
                                        ' reissue lengths.
                                        WAPManager.Instance.UpdateLock(cntr, lockIDKey, Badge_Length, Reissue_Length, OnityDateFormat.European, lckSettings, lclist, "", tempHols, tempTimes, tempaLMLst, tempFormats, tempScnFormats)
                                        Log_Error_Events("*** UPDATE LOCK was written to " & Driver_ID & "." & cntr & " Lock ID " & nlock)
                                    Case 9100 ' update PDA
                                        'builds the PDA configuration file for all locks of the WAP
                                        Dim nlock As UInteger
                                        ' Builds one PDA configuration for the whole WAP. The
                                        ' operator, application, holidays and schedules are added
                                        ' once, then each lock listed for this controller in
                                        ' sub_controllers is added.
                                        mPDAOper = New PDAOperator()
                                        mPDAOper.operatorID = 1
                                        mPDAOper.operatorName = "admin"
                                        mPDAOper.operatorLogin = "admin"
                                        mPDAOper.operatorPassword = "<pda-operator-password>"
                                        mPDAOper.canInitialize = True
                                        mPDAOper.canOpen = True
                                        mPDAOper.canPowerUp = True
                                        mPDAOper.canReadDiagnostics = True
                                        mPDAOper.canReadLockAudits = True
                                        mPDAOper.canUpdate = True
                                        mPDAOper.canChangeMode = True
                                        mPDAOper.canInitialize = True
                                        mPDAOper.canOpen = True
                                        mPDAOper.canPowerUp = True
                                        mPDAOper.canReadDiagnostics = True
                                        mPDAOper.canReadLockAudits = True
                                        mPDAOper.canUpdate = True
                                        mPDAOper.canUpdateFirmware = True
                                        mPDAOper.canUploadPDAAudits = True
                                        mPDAOper.canUploadLockAudits = True
                                        mPDAOper.canViewLockAudits = True
                                        mPDAOper.canViewPDAAudits = True
                                        mPDAOper.canWLMDiagnostics = True
                                        ' The operator list is cleared so that only this single
                                        ' operator is passed.
                                        mPDAOpers.Clear()
                                        mPDAOpers.Add(mPDAOper)
                                        WAPManager.Instance.AddOperatorToPDAConfig(mPDAOpers)
                                        Dim _SiteID As UInteger = GetSiteID()
                                        WAPManager.Instance.AddApplicationToPDAConfig(_SiteID, False, 0, False, 3, 3)
                                        IS2_EV1.Clear()
                                        IS2_EV1.Add(EventID.UnknownCard)
                                        IS2_EV1.Add(EventID.FirstCardIn)
                                        IS2_EV1.Add(EventID.RoomOccupied)
                                        IS2_EV1.Add(EventID.BasementOpen)
                                        IS2_EV1.Add(EventID.ExitClose)
                                        IS2_EV1.Add(EventID.EnterClose)
                                        IS2_EV1.Add(EventID.BarricadeClosed)
                                        IS2_EV1.Add(EventID.DoorForcedCleared)
                                        IS2_EV1.Add(EventID.HVACStartStop)
                                        IS2_EV1.Add(EventID.TakeItemPass)
                                        IS2_EV1.Add(EventID.DoorAjar)
                                        IS2_EV1.Add(EventID.CardUpdate)
                                        IS2_EV1.Add(EventID.LowBattery)
                                        If Val("0" & OS.IS2_Lib.readsys2("OS", "Ignore_OWL_Alarms")) = 0 Then
                                            IS2_EV1.Add(EventID.TheftAlarm)
                                            IS2_EV1.Add(EventID.DoorForced)
                                            IS2_EV1.Add(EventID.ToggleOpened)
                                            IS2_EV1.Add(EventID.RoomWatchNotification)
                                        End If
                                        IS2_EV1.Add(EventID.LockOpened)
                                        IS2_EV1.Add(EventID.DeadBoltExtended)
                                        IS2_EV1.Add(EventID.DeadBoltRetracted)
                                        tempHols = Build_Holidays(cntr)
                                        tempTimes = Build_Schedules(cntr)
                                        tempFormats = Build_Formats(cntr)
                                        tempScnFormats = Build_scfFormats(cntr)
                                        WAPManager.Instance.AddHolidaysToPDAConfig(tempHols)
                                        WAPManager.Instance.AddSchedulesToPDAConfig(tempTimes)
                                        ' Locks come from the hardware database rather than from
                                        ' STAT_CNTRL, so every configured sub-controller of this
                                        ' controller is included.
                                        zbuf = New Recordset()
                                        zbuf.ActiveConnection = DB_Hardware
                                        zbuf.CursorType = CursorTypeEnum.adOpenForwardOnly
                                        zbuf.LockType = LockTypeEnum.adLockOptimistic
                                        zbuf.CursorLocation = CursorLocationEnum.adUseClient
                                        zbuf.Open(OS.TSQL("select sub_controller_address from sub_controllers where controller_address = '" & Driver_ID & "." & cntr & "'"))
                                        If Not zbuf.EOF Then
                                            Do While Not zbuf.EOF
                                                nlock = Val("0" & zbuf.Fields("sub_controller_address").Value)
                                                lckSettings = New LockSettings()
                                                lckSettings = Build_Settings(cntr, nlock)
                                                lockIDKey = LockNum(cntr, nlock)
                                                ' Each lock is added first, then its events, unlock
                                                ' schedule, cards and both format lists, all keyed
                                                ' by the same lockIDKey.
                                                WAPManager.Instance.AddLockToPDAConfig(lockIDKey, lckSettings)
                                                WAPManager.Instance.AddPriorityEventsToPDAConfig(lockIDKey, IS2_EV1)
                                                tempaLMLst = Build_lockModeSchedules(cntr, lockIDKey)
                                                WAPManager.Instance.AddDoorUnlockScheduleToPDAConfig(lockIDKey, tempaLMLst)
                                                lclist = Build_Cards(cntr, nlock)
                                                WAPManager.Instance.AddUserToPDAConfig(lockIDKey, lclist)
                                                WAPManager.Instance.AddACFToPDAConfig(lockIDKey, tempFormats)
                                                WAPManager.Instance.AddSCFToPDAConfig(lockIDKey, tempScnFormats)
                                                zbuf.MoveNext()
                                            Loop
                                        End If
                                        zbuf.Close()
                                        ' The configuration is written to RemotePath as
                                        ' ppdata_<controller>.txt (controller 3 gives
                                        ' ppdata_3.txt). ClearPDAConfigCache then runs before the
                                        ' next line is read.
                                        WAPManager.Instance.WritePDAConfig(RemotePath & "\ppdata_" & cntr & ".txt")
                                        WAPManager.Instance.ClearPDAConfigCache()
                                        Log_Error_Events("*** PDA was written to " & Driver_ID & "." & cntr)
                                    Case 9103 'smart system parameters
                                        'WAP configuration from the parameters of the command and the hardware database
                                        i_Init(Driver_ID & "." & cntr) 'reinitialize the WAP
                                        ' The WAP has just been reinitialised by i_Init. A new
                                        ' WAPConfig is now filled from tokens 3 to 6 and the
                                        ' hardware database, and it is written at the end of this
                                        ' case.
                                        Dim updatedWAPConfig = New WAPConfig()
                                        Dim dbLockAddresses As UInteger
                                        updatedWAPConfig.updatedWAPID() = cntr
                                        updatedWAPConfig.siteID() = GetSiteID
                                        updatedWAPConfig.missedBeats = 5
                                        updatedWAPConfig.channelID = Val("0" & mbuf2(3))
                                        ' The channel and frequency agility are also stored in
                                        ' Controller(cntr) so other code sees the new values.
                                        Controller(cntr).Channel_ID = updatedWAPConfig.channelID
                                        updatedWAPConfig.outputPower = Val("0" & mbuf2(4))
                                        updatedWAPConfig.freqAgile = BitBool(Val("0" & mbuf2(5)))
                                        Controller(cntr).Frequency_Agility = updatedWAPConfig.freqAgile
                                        ' DO NOT remove this heartbeat limit
                                        If Val("0" & mbuf2(6)) < 60 Then
                                            ' Heartbeat is floored at 60 seconds: a token 6 of 30
                                            ' becomes 60, while 90 stays 90. The same floor is
                                            ' applied to each lock's heartbeat below.
                                            updatedWAPConfig.heartbeatSec() = 60
                                        Else
                                            updatedWAPConfig.heartbeatSec() = Val("0" & mbuf2(6))
                                        End If

                                        Dim wlockone As UInteger
                                        wbuf = New Recordset()
                                        wbuf.ActiveConnection = DB_Hardware
                                        wbuf.CursorType = CursorTypeEnum.adOpenForwardOnly
                                        wbuf.LockType = LockTypeEnum.adLockOptimistic
                                        wbuf.CursorLocation = CursorLocationEnum.adUseClient
                                        zbuf = New Recordset()
                                        zbuf.ActiveConnection = DB_Hardware
                                        zbuf.CursorType = CursorTypeEnum.adOpenForwardOnly
                                        zbuf.LockType = LockTypeEnum.adLockOptimistic
                                        zbuf.CursorLocation = CursorLocationEnum.adUseClient
                                        zbuf.Open(OS.TSQL("select * from [sub_controllers] where controller_address = '" & Driver_ID & "." & cntr & "'"))
                                        Do While Not zbuf.EOF
                                            ' Each sub-controller row of this controller is one
                                            ' lock. Its address is turned into lockIDKey and added
                                            ' to the config with its floored heartbeat.
                                            dbLockAddresses = Val("0" & zbuf.Fields("sub_controller_address").Value)
                                            lockIDKey = LockNum(cntr, dbLockAddresses)
                                            wlockone = Val("0" & zbuf.Fields("heartbeat").Value)
                                            If wlockone < 60 Then wlockone = 60
                                            updatedWAPConfig.locks.Add(lockIDKey, wlockone)
                                            Log_Error_Events("Set WAP Config for Lock:  " & cntr & "." & dbLockAddresses & " -> " & lockIDKey)
                                            ' Momentary time comes from the lock's O1 device and
                                            ' shunt time from its I1 device. Both variables live
                                            ' outside the loop, so when a row is missing the
                                            ' previous lock's value is kept, or 0 for the first
                                            ' lock.
                                            wbuf.Open(OS.TSQL("select momentary_time FROM DEVICES where Address = '" & Driver_ID & "." & cntr & "." & dbLockAddresses & ".O1'"))
                                            If Not wbuf.EOF Then wlockzero = Val("0" & wbuf.Fields("momentary_time").Value)
                                            wbuf.Close()
                                            wbuf.Open(OS.TSQL("select shunt_time FROM DEVICES where Address = '" & Driver_ID & "." & cntr & "." & dbLockAddresses & ".I1'"))
                                            If Not wbuf.EOF Then shuntTime = Val("0" & wbuf.Fields("shunt_time").Value)
                                            wbuf.Close()
                                            wbuf.Open(OS.TSQL("select * FROM DEVICES where Address = '" & Driver_ID & "." & cntr & "." & dbLockAddresses & ".R1'"))
                                            If Not wbuf.EOF Then
                                                Dim lockLine As String
                                                ' Builds a 115 line so Update_Lock gets the same
                                                ' layout as a received command: controller at token
                                                ' 2 and lock at token 3, followed by shunt time,
                                                ' momentary time, channel, heartbeat, ADA strike
                                                ' time, ADA held time, reader functions, comms setup
                                                ' and description.
                                                lockLine = "115 0 " & cntr & " " & dbLockAddresses & " " & shuntTime & " " & wlockzero & " " & Val("0" & zbuf.Fields("Comm_Channel").Value) & " " & wlockone & " " & Val("0" & wbuf.Fields("ADA_Strike_Time").Value) & " " & Val("0" & wbuf.Fields("ADA_Held_Time").Value) & " " & Val("0" & wbuf.Fields("reader_functions").Value) & " " & zbuf.Fields("comms_setup").Value & " " & zbuf.Fields("description").Value
                                                If STAT_CNTRL(cntr, dbLockAddresses, 2) = 3 Then
                                                    Update_Lock(lockLine)
                                                End If
                                            End If
                                            wbuf.Close()
                                            zbuf.MoveNext()
                                        Loop
                                        zbuf.Close()
                                        ' The WAP config is written only after every lock has been
                                        ' added to it.
                                        WAPManager.Instance.WriteWAPConfig(cntr, updatedWAPConfig)

                                    Case 15 'WAP removal
                                        ' WAP removal. The controller comes from token 1, and its
                                        ' serial number, Status and Polly are cleared before the
                                        ' status line is written.
                                        cntr = Val("0" & mbuf2(1))
                                        Controller(cntr).serial_num = ""
                                        Controller(cntr).Status = 0
                                        Controller(cntr).Polly = 0
                                        ' Builds a line of the form
                                        ' "0;<controller>;;<IP>;<Model>", with an empty serial
                                        ' field because the serial was blanked just above.
                                        buf1 = "0" & ";" & cntr & ";" & Controller(cntr).serial_num & ";" &
                                               Controller(cntr).IP & ";" & Controller(cntr).Model
                                        write_info("Status_Drivers", "" & cntr, buf1, "\Status\Driver")
                                        WAPManager.Instance.RemoveWAP(cntr)
                                    Case 206
                                        ' Copies each .crc file from RemotePath into the local
                                        ' Data folder.
                                        buf1 = Dir(RemotePath & "\*.crc")
                                        Do Until buf1 = ""
                                            FileCopy(RemotePath & "\" & buf1, OS.IS2_Lib.LocalPath & "\Data\" & buf1)
                                            buf1 = Dir()
                                        Loop
                                        ' Rewrites [path] to the local Data folder; Add_List below
                                        ' receives the rewritten line.
                                        cmdLine = Replace(cmdLine, "[path]", OS.IS2_Lib.LocalPath & "\Data", 1)
                                    Case 301
                                        ' Reboots the WAP in token 1 after deleting its buffered
                                        ' CBuffer files and zeroing its download and status
                                        ' timers.
                                        csum = InStr(cmdLine, " ")
                                        If csum <> 0 Then
                                            cntr = Val("0" & mbuf2(1))
                                            Kill(LocalPath & "\CBuffer\*." & Right("000" & cntr, 3))
                                            Controller(cntr).DownloadTimer = 0
                                            Controller(cntr).StatusTimer = 0
                                            WAPManager.Instance.RebootWAP(cntr)
                                        End If
                                    Case 302
                                        ' Sets the clock of the WAP in token 1.
                                        cntr = Val("0" & mbuf2(1))
                                        Log_Error_Events("Set Date Time for WAP " & cntr)
                                        WAPManager.Instance.SetWAPTime(cntr)
                                    Case 307
                                        csum = InStr(cmdLine, " ")
                                        If csum <> 0 Then
                                            ' Momentary unlock of the lock in token 2 on the WAP
                                            ' in token 1, with no STAT_CNTRL test.
                                            cntr = Val("0" & mbuf2(1))
                                            lsn = Val("0" & mbuf2(2))
                                            lockIDKey = LockNum(cntr, lsn)
                                            Log_Error_Events("Mom Unlock to " & Driver_ID & "." & cntr & "." & lsn)
                                            WAPManager.Instance.OpenLock(cntr, lockIDKey)
                                        End If
                                    Case 308
                                        cntr = Val("0" & mbuf2(1))
                                        lsn = Val("0" & mbuf2(2))
                                        lockIDKey = LockNum(cntr, lsn)
                                        cmndNum = Val("0" & mbuf2(3))
                                        ' The mode code in token 3 maps as in the 120 schedules,
                                        ' except that 8 is not accepted here. Any other value does
                                        ' nothing.
                                        Select Case cmndNum
                                            Case 1  'Blocked
                                                WAPManager.Instance().ChangeLockMode(cntr, lockIDKey, LockMode.Blocked)
                                                Log_Error_Events("Reader Mode Blocked for " & Driver_ID & "." & cntr & "." & lsn)
                                            Case 2  'Open
                                                WAPManager.Instance().ChangeLockMode(cntr, lockIDKey, LockMode.ExitUnlocked)
                                                Log_Error_Events("Reader Mode Unlocked for " & Driver_ID & "." & cntr & "." & lsn)
                                            Case 3  'OO
                                                WAPManager.Instance().ChangeLockMode(cntr, lockIDKey, LockMode.IntelligentAccess)
                                                Log_Error_Events("Reader Mode Office First for " & Driver_ID & "." & cntr & "." & lsn)
                                            Case 4  'facility code
                                                WAPManager.Instance().ChangeLockMode(cntr, lockIDKey, LockMode.FacilityCodeOnly)
                                                Log_Error_Events("Reader Mode Fac. Code for " & Driver_ID & "." & cntr & "." & lsn)
                                            Case 5  'card only
                                                WAPManager.Instance().ChangeLockMode(cntr, lockIDKey, LockMode.CardOnly)
                                                Log_Error_Events("Reader Mode Card Only for " & Driver_ID & "." & cntr & "." & lsn)
                                            Case 6  'Emergency lock
                                                WAPManager.Instance().ChangeLockMode(cntr, lockIDKey, LockMode.ClosedOffice)
                                                Log_Error_Events("Reader Mode Emergency Lock for " & Driver_ID & "." & cntr & "." & lsn)
                                            Case 7  'Emergency unlock
                                                WAPManager.Instance().ChangeLockMode(cntr, lockIDKey, LockMode.UnlockedExit)
                                                Log_Error_Events("Reader Mode Emergency Unlock for " & Driver_ID & "." & cntr & "." & lsn)
                                            Case Else

                                        End Select
                                    Case 1102
                                        ' Card format. The priority is token 3 plus one, so tokens
                                        ' 0 to 3 give priorities 1 to 4 and any other value is
                                        ' ignored. Token 6 is the format type, and only types 1 to
                                        ' 7 add a format.
                                        csum = 1 + Val("0" & mbuf2(3))
                                        Select Case csum
                                            Case 1, 2, 3, 4
                                                Select Case Val("0" & mbuf2(6))
                                                    Case 1 To 7
                                                        ACFs = True
                                                        'Card Format array
                                                        tmpForm = New ACFFormat()
                                                        Select Case Val("0" & mbuf2(6))
                                                            ' Types 1 to 5 are bit formats with even parity.
                                                            ' They take total bits from token 8, the facility
                                                            ' code from token 4, its start and length from
                                                            ' tokens 14 and 13, the card number start and length
                                                            ' from tokens 16 and 15, and parity info from tokens
                                                            ' 10 and 11.
                                                            Case 1 To 5
                                                                tmpForm.parType = ParityType.Even
                                                                tmpForm.acfType = ACFFormatType.Bit
                                                                tmpForm.priority = Byte.Parse(csum)
                                                                tmpForm.totalBitCount = UShort.Parse(Val("0" & mbuf2(8)))
                                                                tmpForm.facilityCode = UInteger.Parse(Val("0" & mbuf2(4)))
                                                                tmpForm.facilityCodeStartIndex = Byte.Parse(Val("0" & mbuf2(14)))
                                                                tmpForm.facilityCodeNumBits = Byte.Parse(Val("0" & mbuf2(13)))
                                                                tmpForm.cardNumberStartIndex = Byte.Parse(Val("0" & mbuf2(16)))
                                                                tmpForm.cardNumberNumBits = Byte.Parse(Val("0" & mbuf2(15)))
                                                                tmpForm.evenParityInfo = UShort.Parse(Val("0" & mbuf2(10)))
                                                                tmpForm.oddParityInfo = UShort.Parse(Val("0" & mbuf2(11)))
                                                            ' Type 6 sets only priority, type and odd parity.
                                                            ' Type 7 is added with the new object's default
                                                            ' values plus nothing else.
                                                            Case 6
                                                                tmpForm.priority = Byte.Parse(csum)
                                                                tmpForm.acfType = ACFFormatType.Tlecomm
                                                                tmpForm.parType = ParityType.Odd
                                                        End Select
                                                        tempFormats.Add(tmpForm)
                                                        'smart card formats take the same priority as the card format
                                                        Select Case Val("0" & mbuf2(6))
                                                            ' Types 2 to 5 also add a smart card format with the
                                                            ' same priority; for example, token 3 = 1 and token
                                                            ' 6 = 3 give a card format and an ADA smart format,
                                                            ' both at priority 2. Types 6 and 7 set SCFs but add
                                                            ' no smart format.
                                                            Case 2 To 7
                                                                SCFs = True
                                                                tmpScf = New SCFFormat()
                                                                tmpScf.priorityNum = Byte.Parse(csum)
                                                                Select Case Val("0" & mbuf2(6))
                                                                    Case 2 'check-in access
                                                                        tmpScf.formatType = SCFFormatType.CheckIn
                                                                    Case 3 'ADA access
                                                                        tmpScf.formatType = SCFFormatType.ADA
                                                                    Case 4
                                                                        tmpScf.formatType = SCFFormatType.AccessControl
                                                                    Case 5
                                                                        tmpScf.formatType = SCFFormatType.Blocked
                                                                End Select
                                                                Select Case Val("0" & mbuf2(6))
                                                                    Case 2 To 5
                                                                        tempScnFormats.Add(tmpScf)
                                                                        Log_Error_Events("Smart Card Format " & csum & ":format type=" & Val("0" & mbuf2(6)))
                                                                End Select
                                                        End Select
                                                        Log_Error_Events("Card Format " & csum & ":bitcount=" & tmpForm.totalBitCount & ":facility=" & tmpForm.facilityCode)
                                                End Select
                                            Case Else
                                        End Select
                                    Case 1103
                                        send_time = True
                                        ' Time schedule whose index is token 3. It is appended to
                                        ' tempTimes and sent to each eligible lock at the end.
                                        csum = Val("0" & mbuf2(3)) 'index number at end of command
                                        tmpTSP = New TimeSchedule()
                                        tmpTSP.index = csum
                                        ' Interval n starts at token 5 + 11 × (n - 1), that is 5,
                                        ' 16, 27, 38 and 49. Its fields are start, end, holiday,
                                        ' Saturday, Friday, Thursday, Wednesday, Tuesday, Monday
                                        ' and Sunday; the eleventh token of each interval is not
                                        ' read.
                                        For lsn = 1 To 5
                                            Log_Error_Events("Start Time for TS" & tmpTSP.index & " Index " & lsn & ": " & Val("0" & mbuf2(5 + 11 * (lsn - 1))))
                                            Log_Error_Events("End Time for TS" & tmpTSP.index & " Index " & lsn & ": " & Val("0" & mbuf2(6 + 11 * (lsn - 1))))
                                            Log_Error_Events("Holiday for TS" & tmpTSP.index & " Index " & lsn & ": " & BitBool(Val("0" & mbuf2(7 + 11 * (lsn - 1)))))
                                            Log_Error_Events("Saturday for TS" & tmpTSP.index & " Index " & lsn & ": " & BitBool(Val("0" & mbuf2(8 + 11 * (lsn - 1)))))
                                            Log_Error_Events("Friday for TS" & tmpTSP.index & " Index " & lsn & ": " & BitBool(Val("0" & mbuf2(9 + 11 * (lsn - 1)))))
                                            Log_Error_Events("Thursday for TS" & tmpTSP.index & " Index " & lsn & ": " & BitBool(Val("0" & mbuf2(10 + 11 * (lsn - 1)))))
                                            Log_Error_Events("Wednesday for TS" & tmpTSP.index & " Index " & lsn & ": " & BitBool(Val("0" & mbuf2(11 + 11 * (lsn - 1)))))
                                            Log_Error_Events("Tuesday for TS" & tmpTSP.index & " Index " & lsn & ": " & BitBool(Val("0" & mbuf2(12 + 11 * (lsn - 1)))))
                                            Log_Error_Events("Monday for TS" & tmpTSP.index & " Index " & lsn & ": " & BitBool(Val("0" & mbuf2(13 + 11 * (lsn - 1)))))
                                            Log_Error_Events("Sunday for TS" & tmpTSP.index & " Index " & lsn & ": " & BitBool(Val("0" & mbuf2(14 + 11 * (lsn - 1)))))

                                            Select Case lsn
                                                Case 1
                                                    tmpTSP.interval1.startTime = UInteger.Parse(Val("0" & mbuf2(5 + 11 * (lsn - 1))))
                                                    tmpTSP.interval1.endTime = UInteger.Parse(Val("0" & mbuf2(6 + 11 * (lsn - 1))))
                                                    tmpTSP.interval1.holiday = BitBool(Val("0" & mbuf2(7 + 11 * (lsn - 1))))
                                                    tmpTSP.interval1.saturday = BitBool(Val("0" & mbuf2(8 + 11 * (lsn - 1))))
                                                    tmpTSP.interval1.friday = BitBool(Val("0" & mbuf2(9 + 11 * (lsn - 1))))
                                                    tmpTSP.interval1.thursday = BitBool(Val("0" & mbuf2(10 + 11 * (lsn - 1))))
                                                    tmpTSP.interval1.wedensday = BitBool(Val("0" & mbuf2(11 + 11 * (lsn - 1))))
                                                    tmpTSP.interval1.tuesday = BitBool(Val("0" & mbuf2(12 + 11 * (lsn - 1))))
                                                    tmpTSP.interval1.monday = BitBool(Val("0" & mbuf2(13 + 11 * (lsn - 1))))
                                                    tmpTSP.interval1.sunday = BitBool(Val("0" & mbuf2(14 + 11 * (lsn - 1))))
                                                Case 2
                                                    tmpTSP.interval2.startTime = UInteger.Parse(Val("0" & mbuf2(5 + 11 * (lsn - 1))))
                                                    tmpTSP.interval2.endTime = UInteger.Parse(Val("0" & mbuf2(6 + 11 * (lsn - 1))))
                                                    tmpTSP.interval2.holiday = BitBool(Val("0" & mbuf2(7 + 11 * (lsn - 1))))
                                                    tmpTSP.interval2.saturday = BitBool(Val("0" & mbuf2(8 + 11 * (lsn - 1))))
                                                    tmpTSP.interval2.friday = BitBool(Val("0" & mbuf2(9 + 11 * (lsn - 1))))
                                                    tmpTSP.interval2.thursday = BitBool(Val("0" & mbuf2(10 + 11 * (lsn - 1))))
                                                    tmpTSP.interval2.wedensday = BitBool(Val("0" & mbuf2(11 + 11 * (lsn - 1))))
                                                    tmpTSP.interval2.tuesday = BitBool(Val("0" & mbuf2(12 + 11 * (lsn - 1))))
                                                    tmpTSP.interval2.monday = BitBool(Val("0" & mbuf2(13 + 11 * (lsn - 1))))
                                                    tmpTSP.interval2.sunday = BitBool(Val("0" & mbuf2(14 + 11 * (lsn - 1))))
                                                Case 3
                                                    tmpTSP.interval3.startTime = UInteger.Parse(Val("0" & mbuf2(5 + 11 * (lsn - 1))))
                                                    tmpTSP.interval3.endTime = UInteger.Parse(Val("0" & mbuf2(6 + 11 * (lsn - 1))))
                                                    tmpTSP.interval3.holiday = BitBool(Val("0" & mbuf2(7 + 11 * (lsn - 1))))
                                                    tmpTSP.interval3.saturday = BitBool(Val("0" & mbuf2(8 + 11 * (lsn - 1))))
                                                    tmpTSP.interval3.friday = BitBool(Val("0" & mbuf2(9 + 11 * (lsn - 1))))
                                                    tmpTSP.interval3.thursday = BitBool(Val("0" & mbuf2(10 + 11 * (lsn - 1))))
                                                    tmpTSP.interval3.wedensday = BitBool(Val("0" & mbuf2(11 + 11 * (lsn - 1))))
                                                    tmpTSP.interval3.tuesday = BitBool(Val("0" & mbuf2(12 + 11 * (lsn - 1))))
                                                    tmpTSP.interval3.monday = BitBool(Val("0" & mbuf2(13 + 11 * (lsn - 1))))
                                                    tmpTSP.interval3.sunday = BitBool(Val("0" & mbuf2(14 + 11 * (lsn - 1))))
                                                Case 4
                                                    tmpTSP.interval4.startTime = UInteger.Parse(Val("0" & mbuf2(5 + 11 * (lsn - 1))))
                                                    tmpTSP.interval4.endTime = UInteger.Parse(Val("0" & mbuf2(6 + 11 * (lsn - 1))))
                                                    tmpTSP.interval4.holiday = BitBool(Val("0" & mbuf2(7 + 11 * (lsn - 1))))
                                                    tmpTSP.interval4.saturday = BitBool(Val("0" & mbuf2(8 + 11 * (lsn - 1))))
                                                    tmpTSP.interval4.friday = BitBool(Val("0" & mbuf2(9 + 11 * (lsn - 1))))
                                                    tmpTSP.interval4.thursday = BitBool(Val("0" & mbuf2(10 + 11 * (lsn - 1))))
                                                    tmpTSP.interval4.wedensday = BitBool(Val("0" & mbuf2(11 + 11 * (lsn - 1))))
                                                    tmpTSP.interval4.tuesday = BitBool(Val("0" & mbuf2(12 + 11 * (lsn - 1))))
                                                    tmpTSP.interval4.monday = BitBool(Val("0" & mbuf2(13 + 11 * (lsn - 1))))
                                                    tmpTSP.interval4.sunday = BitBool(Val("0" & mbuf2(14 + 11 * (lsn - 1))))
                                                Case 5
                                                    tmpTSP.interval5.startTime = UInteger.Parse(Val("0" & mbuf2(5 + 11 * (lsn - 1))))
                                                    tmpTSP.interval5.endTime = UInteger.Parse(Val("0" & mbuf2(6 + 11 * (lsn - 1))))
                                                    tmpTSP.interval5.holiday = BitBool(Val("0" & mbuf2(7 + 11 * (lsn - 1))))
                                                    tmpTSP.interval5.saturday = BitBool(Val("0" & mbuf2(8 + 11 * (lsn - 1))))
                                                    tmpTSP.interval5.friday = BitBool(Val("0" & mbuf2(9 + 11 * (lsn - 1))))
                                                    tmpTSP.interval5.thursday = BitBool(Val("0" & mbuf2(10 + 11 * (lsn - 1))))
                                                    tmpTSP.interval5.wedensday = BitBool(Val("0" & mbuf2(11 + 11 * (lsn - 1))))
                                                    tmpTSP.interval5.tuesday = BitBool(Val("0" & mbuf2(12 + 11 * (lsn - 1))))
                                                    tmpTSP.interval5.monday = BitBool(Val("0" & mbuf2(13 + 11 * (lsn - 1))))
                                                    tmpTSP.interval5.sunday = BitBool(Val("0" & mbuf2(14 + 11 * (lsn - 1))))
                                            End Select
                                        Next
                                        tempTimes.Add(tmpTSP)
                                    Case 1104
                                        ' Holiday. It needs at least five tokens and is appended
                                        ' to tempHols for the end loop.
                                        If UBound(mbuf2) >= 4 Then
                                            order_it = True
                                            tmpHol = New Holiday()
                                            ' Starts at midnight on the date in token 3, parsed
                                            ' under the current culture.
                                            tmpHol.startDate = DateTime.Parse(mbuf2(3) + " 00:00")
                                            ' Ends at 23:59 a number of days after the start given
                                            ' by token 4. For example, 2 ends two days after the
                                            ' start day and 0 ends on the same day.
                                            tmpHol.endDate = DateTime.Parse(tmpHol.startDate.AddDays(Val("0" & mbuf2(4))) & " 23:59")
                                            Log_Error_Events("Holiday span " & tmpHol.startDate & " to " & tmpHol.endDate)
                                            tempHols.Add(tmpHol)
                                        End If
                                End Select
                                ' Every numeric line, whether handled above or not, is passed to
                                ' Add_List after its case runs.
                                Add_List(cmdLine)
                            End If
                    End Select
                End If
                ' The error marker is cleared after each line, so it cannot carry over into the
                ' check for the next line.
                gbl_errnum = 0
            Loop
            ' The whole file has been read, so the local copy is closed and deleted before the
            ' accumulated data is sent.
            FileClose(hndl)
            Kill(LocalPath & "\" & sline)
                ' Each of locks 1 to 32 that passes STAT_CNTRL on cntr, the controller from the
                ' last line read, receives what the file accumulated: formats, schedules and
                ' holidays, then deletions, then additions.
                lockIdx = 1
                Do
                    If STAT_CNTRL(cntr, lockIdx, 2) = 3 Then
                        lockIDKey = LockNum(cntr, lockIdx)
                        ' The same format lists go to every eligible lock; each flag is checked
                        ' separately, so one list can be sent without the other.
                        If ACFs = True Or SCFs = True Then
                            If STAT_CNTRL(cntr, lockIdx, 2) = 3 Then
                                If ACFs = True Then
                                    WAPManager.Instance.UpdateACF(cntr, lockIDKey, tempFormats)
                                    Log_Error_Events("Card Formats sent to " & Driver_ID & "." & cntr & "." & lockIdx)
                                End If
                                If SCFs = True Then
                                    WAPManager.Instance.UpdateSCF(cntr, lockIDKey, tempScnFormats)
                                    Log_Error_Events("Smart Card Formats sent to " & Driver_ID & "." & cntr & "." & lockIdx)
                                End If
                            End If
                        End If
                        If send_time = True Then
                            ' The full tempTimes list is sent, including schedules rebuilt by a
                            ' 9099 line if one appeared in the file.
                            WAPManager.Instance.ModifyTimeSchedule(cntr, lockIDKey, tempTimes, False)
                            Log_Error_Events("Time Schedules sent to " & Driver_ID & "." & cntr & "." & lockIdx)
                        End If
                        If order_it = True Then
                            WAPManager.Instance.WriteHolidays(cntr, lockIDKey, tempHols)
                            Log_Error_Events("Holidays sent to " & Driver_ID & "." & cntr & "." & lockIdx)
                        End If
                        If temp_so(lockIdx) = True Then
                            ' A 0 is appended to the lock's delete list before it is sent.
                            ' Deletions reach the lock before the additions below.
                            mnbuf(lockIdx).Add(0)
                            WAPManager.Instance.DeleteUser(cntr, lockIDKey, Badge_Length, mnbuf(lockIdx))
                            Log_Error_Events("*** Deleted Badges at " & cntr & "." & lockIDKey & ")")
                        End If
                        'section to add users
                        stemp = Dir(LocalPath & "\Data\Cards" & cntr & ".ini")
                        'read cards array here
                        If pdaStuff = True And stemp <> "" Then
                            'export those to a LIST FOR USERS
                            lclist = New List(Of OnityUser)()
                            ' Additions run only if a card-list line was seen and Cards<cntr>.ini
                            ' exists. For this lock, keys 1 to User_Count are read from section
                            ' Lock<n>.
                            For clockreader As UInteger = 1 To User_Count
                                cmdLine = OS.IS2_Lib.read_info(LocalPath & "\Data\Cards" & cntr & ".ini", "Lock" & lockIdx, "" & clockreader)
                                cmdLine = Trim(cmdLine)
                                If cmdLine <> "" Then
                                    mbuf2 = Split(cmdLine, " ")
                                    ' Entries with fewer than five tokens are skipped, including
                                    ' the empty ones written for deleted badges and keys this lock
                                    ' never received.
                                    If UBound(mbuf2) >= 4 Then
                                        cbadge = Val("0" & mbuf2(0))
                                        csum = Val("0" & mbuf2(1))
                                        ' The third stored field is the time schedule. It is held
                                        ' in sSite and passed on as timeScheduleID.
                                        sSite = Val("0" & mbuf2(2))
                                        If Val("0" & mbuf2(3)) = 0 Then
                                            lockOwner = False
                                        Else
                                            lockOwner = True
                                        End If

                                        If Val("0" & mbuf2(4)) = 0 Then
                                            adaFlag = False
                                        Else
                                            adaFlag = True
                                        End If
                                        tmpUser = New OnityUser()
                                        tmpUser.badgeID = cbadge
                                        tmpUser.issueCode = csum
                                        tmpUser.timeScheduleID = sSite
                                        tmpUser.dateFormat = OnityDateFormat.European
                                        tmpUser.lockOwner = lockOwner
                                        ' The owner character sets both lockOwner and
                                        ' blockingOverride.
                                        tmpUser.blockingOverride = lockOwner
                                        tmpUser.ADA = adaFlag
                                        lclist.Add(tmpUser)
                                        tmpUser = Nothing
                                        Log_Error_Events("Add to List for WAP " & cntr & " Lock " & lockIdx & " -> Add Card " & cbadge & " with TS " & sSite & " (IssueID=" & csum & "  VIP=" & lockOwner & "  ADA=" & adaFlag & ")")
                                    End If
                                End If
                            Next
                            ' Nothing is sent when no entry for this lock survived the checks
                            ' above.
                            If lclist.Count > 0 Then
                                WAPManager.Instance.AddOrModifyUser(cntr, lockIDKey, Badge_Length, Reissue_Length, OnityDateFormat.European, lclist)
                                Log_Error_Events("****** " & cntr & "." & lockIDKey & "  " & Badge_Length & "," & Reissue_Length)
                                Log_Error_Events("Send to WAP " & cntr & " Lock " & lockIdx & " -> Add Card Submitted the LIST as lock " & lockIDKey)
                            End If
                            ' The list is dropped so the next lock builds its own from the INI
                            ' file.
                            lclist = Nothing
                        End If
                    End If
                    lockIdx = lockIdx + 1
                Loop Until lockIdx > 32
                FileRead = False
            Else
                ' No command file matched any pattern, so only the reentry flag is cleared.
                Exec_Flag = False
                Exit Sub
        End If

            ' Normal end: both flags are cleared so the next call can pick up a new file.
            FileRead = False
            Exec_Flag = False
        Exit Sub
err_exec_cmds:
        ' The error is logged through show_err together with the handler name.
        errName = "err_exec_cmds"
        show_err(errName & ":  " & Err.Description)
        ' Error 52 (bad file name or number) closes the file and clears both flags before leaving,
        ' without sending anything accumulated.
        If Err.Number = 52 Then
            FileClose(hndl)
            FileRead = False
            Exec_Flag = False
            Exit Sub
        Else
            ' Any other error continues with the statement after the one that failed, leaving the
            ' flags as they were.
            Resume Next
        End If
    End Sub
End Module
