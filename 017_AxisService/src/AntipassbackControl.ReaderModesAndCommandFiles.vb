' Sets reader modes and door outputs on controllers through AxisManager, loads first-man check
' times from secured-area settings, registers event descriptions and requests clock syncs. It also
' moves command files from the Commands folder to execution. PopulateFileQueue and CommandCreated
' add bare file names to CommandFileList. CommandFileMessageQueue then sorts those names by
' numeric extension into per-controller collections in CommandFileTracker, or into
' NonControllerCommandFileList. CommandFileDispatcher runs every non-controller file and at most
' one file per idle controller on each pass. Each of the two timer-driven stages re-arms its own
' one-shot timer, and each shared collection is touched under its SyncRoot.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.ServiceModel
Imports System.Threading
Imports AxisInterface
Imports IS2000Common
Imports IS2000Common.Enums
Partial Module AntipassbackControl

#Region "Globals"
#End Region
#Region "Sub routines that in Access database but no subroutine"
    ''' <summary>
    ''' nLockID is 1-based. LogicLock is the 0-based index passed to ChangeReaderMode, while
    ''' DoorVerify, FirstMan in the first test and the state key use LogicLock + 1. LockCnt is 2
    ''' only when DoorSetup is 2. Example: nLockID 2 on a DoorSetup 2 controller gives LogicLock 1,
    ''' virtual IO 21, reader index 1 and key "Driver_ID.c.0.R2".
    ''' </summary>
    Public Sub Reader_Mode(ByVal c As UInt32, ByVal nLockID As Integer, ByVal rm As Integer)
        ' Any failing call is skipped and the next statement runs, so DoorVerify and Update_State
        ' are still reached when a hardware call fails.
        On Error Resume Next
        Dim LogicLock As Integer
        Dim LockCnt As Integer = If(Controller(c).DoorSetup = 2, 2, 1)

        LogicLock = nLockID - 1
        Dim rm2 = rm
        ' Only mode 2 (Unlocked) drives the virtual IO on; every other mode drives it off.
        Dim isUnlock As Boolean = rm2 = 2
        ' The virtual IO number is LogicLock + 20, so lock 1 uses 20 and lock 2 uses 21. VB's And
        ' evaluates both operands, so both conditions are always computed.
        If Controller(c).FirstMan(LogicLock + 1) <> 0 And (LogicLock + 1 <= LockCnt) Then
            AxisManager.Instance.SetVirtualIO(c, CUShort(LogicLock + 20), isUnlock)
            If isUnlock Then
                ' An unlock sets FirstMan and AccessEvent to 1; any other mode only clears
                ' AccessEvent and leaves FirstMan as it was.
                Controller(c).FirstMan(LogicLock) = 1
                Controller(c).AccessEvent = 1
            Else
                Controller(c).AccessEvent = 0
            End If
        ElseIf (Controller(c).DoorSetup = 1 Or Controller(c).DoorSetup = 3) And LogicLock + 1 = 2 And
               Controller(c).FirstMan(LogicLock) <> 0 Then
            'For mixed doors : 1 se : 2position, 3 se : Is2_Door
            AxisManager.Instance.SetVirtualIO(c, CUShort(20), isUnlock)
            ' This branch handles lock 2 on a DoorSetup 1 or 3 controller. There LockCnt is 1, so
            ' the first test fails, and the output driven is virtual IO 20, the same one lock 1
            ' uses.
            If isUnlock Then
                Controller(c).FirstMan(LogicLock) = 1
                Controller(c).AccessEvent = 1
            Else
                Controller(c).AccessEvent = 0
            End If
        End If

        ' Maps mode numbers 1 to 9 to ISReaderMode values. The log address uses the 0-based
        ' LogicLock. A value outside 1 to 9 changes nothing on the reader, but it is still stored
        ' and published below.
        Select Case rm2
            Case 1
                AxisManager.Instance.ChangeReaderMode(c, CUShort(LogicLock), ISReaderMode.Disabled)
                Add_List("Reader Mode Disabled for " & Driver_ID & "." & c & "." & LogicLock)
            Case 2
                AxisManager.Instance.ChangeReaderMode(c, CUShort(LogicLock), ISReaderMode.Unlocked)
                Add_List("Reader Mode Unlocked for " & Driver_ID & "." & c & "." & LogicLock)
            Case 3
                AxisManager.Instance.ChangeReaderMode(c, CUShort(LogicLock), ISReaderMode.Locked)
                Add_List("Reader Mode Locked for " & Driver_ID & "." & c & "." & LogicLock)
            Case 4
                AxisManager.Instance.ChangeReaderMode(c, CUShort(LogicLock), ISReaderMode.FacilityCode)
                Add_List("Reader Mode Fac. Code for " & Driver_ID & "." & c & "." & LogicLock)
            Case 5
                AxisManager.Instance.ChangeReaderMode(c, CUShort(LogicLock), ISReaderMode.CardOnly)
                Add_List("Reader Mode Card Only for " & Driver_ID & "." & c & "." & LogicLock)
            Case 6
                AxisManager.Instance.ChangeReaderMode(c, CUShort(LogicLock), ISReaderMode.Pin)
                Add_List("Reader Mode PIN for " & Driver_ID & "." & c & "." & LogicLock)
            Case 7
                AxisManager.Instance.ChangeReaderMode(c, CUShort(LogicLock), ISReaderMode.CardAndPin)
                Add_List("Reader Mode Card and PIN for " & Driver_ID & "." & c & "." & LogicLock)

            Case 8
                AxisManager.Instance.ChangeReaderMode(c, CUShort(LogicLock), ISReaderMode.CardOrPin)
                Add_List("Reader Mode Card or PIN for " & Driver_ID & "." & c & "." & LogicLock)
            Case 9
                AxisManager.Instance.ChangeReaderMode(c, CUShort(LogicLock), ISReaderMode.DisabledPlus)
                Add_List("Reader Mode Disabled Plus for " & Driver_ID & "." & c & "." & LogicLock)
        End Select
        ' The requested mode is recorded per 1-based lock, even when the reader call failed.
        Controller(c).DoorVerify(LogicLock + 1) = rm2

        ' Publishes "mode|controller time" under Driver_ID.c.0.R<n>, with n 1-based, e.g.
        ' "5|<time>" under "...0.R1" for card-only on lock 1.
        SystemUtilities.IS2_Lib.Update_State(rm2 & "|" & Controller(c).DateTime, Driver_ID & "." & c & ".0.R" & LogicLock + 1)
        Exit Sub
    End Sub
    ''' <summary>
    ''' LockID must be at least 1: LockID 0 gives -1, and CUShort of -1 raises an overflow error.
    ''' </summary>
    Public Sub Unlock_Door(ByVal c As UInt32, ByVal LockID As Integer)
        AxisManager.Instance.MomentaryUnlockDoor(c, CUShort(LockID - 1))
    End Sub
    ''' <summary>
    ''' Resets the alarms and check times for doors 1 and 2 of controller c. For a door whose device
    ''' row has a Group_ID, it reads that secured area's armed and disarmed reader-mode values and
    ''' converts each nonzero value into a check time with FMI_Time and the controller's region T.
    ''' </summary>
    Public Sub Read_First_Man_In_VARS(ByVal c As Integer)
        Dim Di As Short
        Dim T As Short
        Dim x As String
        Dim Rmodels As Short
        Dim FMO, FMC As Short
        Controller(c).FMI_Date = Format(Now, "ddd MMM dd, yyyy")
        T = Region_Return(Driver_ID & "." & c)
        For Di = 1 To 2
            Controller(c).FirstManOpenAlarm(Di) = False
            Controller(c).FirstManCloseAlarm(Di) = False
            Controller(c).FirstManOpenCheckTime(Di) = 0
            Controller(c).FirstManCloseCheckTime(Di) = 0
            x = Driver_ID & "." & c & ".0.D" & Di
            ' Prefixing "0" makes Val return 0 for an empty or missing value. A door with no group
            ' is therefore skipped and keeps the zeroed times set above.
            Rmodels = Val("0" & r_device("devices", x, "Group_ID"))
            If Rmodels > 0 Then
                FMO = Val("0" & ReadSecuredArea(Rmodels, Driver_ID & "." & c, "Armed_Reader_Mode"))
                FMC = Val("0" & ReadSecuredArea(Rmodels, Driver_ID & "." & c, "Disarmed_Reader_Mode"))
                ' A zero or missing setting leaves the check time at 0.
                If FMO > 0 Then Controller(c).FirstManOpenCheckTime(Di) = FMI_Time(FMO, T)
                If FMC > 0 Then Controller(c).FirstManCloseCheckTime(Di) = FMI_Time(FMC, T)
            End If
        Next Di
    End Sub
    ''' <summary>
    ''' Inserts a description only when no row with this Event_ID exists, so repeated calls with the
    ''' same evt add nothing. Single quotes are doubled to keep the values inside SQL string
    ''' literals, and Triggerred starts at 0.
    ''' </summary>
    Public Sub Add_Event_Type(ByVal evt As String, ByVal desc As String, ByVal lt As Short)
        On Error GoTo ERR_Add_Event_Type
        Dim rs As ADODB.Recordset
        Dim xx As String
        rs = New ADODB.Recordset
        With rs
            .ActiveConnection = DB_Access
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Only whether a row exists matters, so one row is enough.
            .Open(SystemUtilities.IS2_Lib.TSQL("select top 1 * from event_descriptions where event_id = '" & Replace(evt, "'", "''") & "'"))

        End With
        With rs
            If .EOF Then

                DB_Access.Execute(SystemUtilities.IS2_Lib.TSQL("INSERT INTO Event_Descriptions (Event_ID, Description, Log_Type, Triggerred) " & "VALUES ('" & Replace(evt, "'", "''") & "','" & Replace(desc, "'", "''") & "', " & CStr(lt) & ", 0)"))
            End If
            .Close()
        End With
        Exit Sub
' Each failure is reported through show_err, and execution resumes at the statement after the
' failing one instead of leaving the sub.
ERR_Add_Event_Type:
        errName = "ERR_Add_Event_Type"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Looks up controller Driver_ID.c only if it is polled (poll = 1). If found, it sends "302 c
    ''' gmt_offset daylight_saving" through DynScrn_Req to the driver folder under RemotePath, e.g.
    ''' "302 3 -5 1". If no row matches, nothing is sent.
    ''' </summary>
    Public Sub Clock_Sync(ByVal c As Short)
        On Error Resume Next
        Dim myConn As ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim xx As String
        Dim x As String
        rs = New ADODB.Recordset
        With rs
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .Open(SystemUtilities.IS2_Lib.TSQL("select address,gmt_offset,daylight_saving from controllers where poll = 1 and " & "address = '" & Driver_ID & "." & CStr(c) & "'"))

        End With
        With rs
            If Not .EOF Then
                x = RemotePath & "\Drivers\" & Driver_ID
                SystemUtilities.IS2_Lib.DynScrn_Req(x, "302 " & CStr(c) & " " & .Fields("gmt_offset").Value & " " & .Fields("daylight_saving").Value, "")
            End If
            .Close()
        End With
    End Sub
#End Region
    ''' <summary>
    ''' Queues every file already in the Commands folder by name, as CommandCreated does; a name already queued
    ''' is skipped, and any error (for example a missing folder) leaves the queue unchanged.
    ''' </summary>
    Public Sub PopulateFileQueue()
        Try
            ' Only the file name is queued, matching the names CommandCreated stores, so the
            ' Contains check below catches the same file from either source.
            Dim files = Directory.GetFiles(LocalPath + "\Commands\")


            SyncLock CommandFileList.SyncRoot
                For Each file In files
                    If Not CommandFileList.Contains(Path.GetFileName(file)) Then
                        CommandFileList.Add(Path.GetFileName(file))
                    End If
                Next
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' File-system event handler that queues the new file by name only; the FileInfo is used just
    ''' to get that name.
    ''' </summary>
    Public Sub CommandCreated(sender As Object, e As FileSystemEventArgs)
        Dim info As FileInfo = New FileInfo(e.FullPath)

        Logger.Instance.LoggerWriteLine(ISLoggingLevel.Debug3, $"New command file has been found : {e.FullPath}")
        SyncLock CommandFileList.SyncRoot
            If Not CommandFileList.Contains(info.Name) Then
                CommandFileList.Add(info.Name)
            End If

        End SyncLock
    End Sub
    ''' <summary>
    ''' Drains CommandFileList. A file whose extension parses as an integer goes to that
    ''' controller's collection, e.g. "cards.12" goes to controller 12. A file such as "x.stp" goes
    ''' to the non-controller list.
    ''' </summary>
    Public Sub CommandFileMessageQueue()
        Dim CommandToRemoveFromList As New List(Of String)
        Try
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Debug3, $"CommandFileMessageQueue() start")
            SyncLock CommandFileList.SyncRoot
                For Each commandFile In CommandFileList
                    Dim extension = Path.GetExtension(commandFile)
                    Dim ControllerNumber As Integer = -1
                    If extension.Length > 1 And Integer.TryParse(extension.Substring(1), ControllerNumber) Then
                        ' TryAdd leaves an entry already present in place, and TryGetValue then
                        ' returns whichever collection is stored.
                        If Not CommandFileTracker.ContainsKey(ControllerNumber) Then
                            CommandFileTracker.TryAdd(ControllerNumber, New Generic.SynchronizedCollection(Of String))
                        End If
                        Dim tempCommandFileCollection As Generic.SynchronizedCollection(Of String)
                        If CommandFileTracker.TryGetValue(ControllerNumber, tempCommandFileCollection) Then
                            SyncLock tempCommandFileCollection.SyncRoot
                                tempCommandFileCollection.Add(commandFile)
                                CommandToRemoveFromList.Add(commandFile)
                                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Debug3, $"Putting command into queue for controller : {ControllerNumber}")
                            End SyncLock
                        End If
                    Else
                        SyncLock NonControllerCommandFileList.SyncRoot
                            NonControllerCommandFileList.Add(commandFile)
                            CommandToRemoveFromList.Add(commandFile)
                        End SyncLock
                    End If

                Next
                ' Names are removed after the loop because changing CommandFileList inside its own
                ' For Each would raise an error.
                For Each commandFile In CommandToRemoveFromList
                    CommandFileList.Remove(commandFile)
                Next
            End SyncLock

        Catch ex As Exception
            Logger.Instance.LogException(ISLoggingLevel.Exception, ex)
        Finally
            ' The period of -1 makes the timer one-shot. Re-arming in Finally schedules the next
            ' pass CMD_POLL_DELAY later, even after an exception.
            _commandMessageQueueWatcherTimer.Change(CMD_POLL_DELAY, -1)

        End Try
        Logger.Instance.LoggerWriteLine(ISLoggingLevel.Debug3, $"CommandFileMessageQueue() End")
    End Sub
    ''' <summary>
    ''' Runs every non-controller file, then at most one file for each controller that AxisManager
    ''' reports as not processing. Files for a busy controller wait for a later pass.
    ''' </summary>
    Public Sub CommandFileDispatcher()
        Try
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Debug3, $"CommandFileDispatcher() Start")
            Dim nonControllerFilesList As New List(Of String)
            SyncLock NonControllerCommandFileList.SyncRoot
                For Each file In NonControllerCommandFileList
                    ' These run while NonControllerCommandFileList is locked, so
                    ' CommandFileMessageQueue blocks on that lock until they finish.
                    Exec_CMDs(file)
                    nonControllerFilesList.Add(file)

                Next
                For Each file In nonControllerFilesList
                    NonControllerCommandFileList.Remove(file)
                Next

            End SyncLock
            For Each controllerKey In CommandFileTracker.Keys
                ' This empty collection is only a placeholder, since TryGetValue replaces it with
                ' the stored one.
                Dim tempCommandFileCollection As New Generic.SynchronizedCollection(Of String)
                If Not AxisManager.Instance.IsProcessing(controllerKey) And CommandFileTracker.TryGetValue(controllerKey, tempCommandFileCollection) Then
                    If tempCommandFileCollection.Count > 0 Then
                        Dim file As String = String.Empty
                        SyncLock tempCommandFileCollection.SyncRoot
                            ' The choice follows a priority order: a name containing IS_0_D first,
                            ' then IS_1_D through IS_4_D, then any _D, then any _U, then the first
                            ' queued name. Example: with ["cards.3", "a_U.3", "b_IS_2_D.3"],
                            ' b_IS_2_D.3 is chosen.
                            file = tempCommandFileCollection.FirstOrDefault(Function(x) x.Contains("IS_0_D"))
                            If String.IsNullOrEmpty(file) Then
                                file = tempCommandFileCollection.FirstOrDefault(Function(x) x.Contains("IS_1_D"))
                            End If

                            If String.IsNullOrEmpty(file) Then
                                file = tempCommandFileCollection.FirstOrDefault(Function(x) x.Contains("IS_2_D"))
                            End If

                            If String.IsNullOrEmpty(file) Then
                                file = tempCommandFileCollection.FirstOrDefault(Function(x) x.Contains("IS_3_D"))
                            End If
                            If String.IsNullOrEmpty(file) Then
                                file = tempCommandFileCollection.FirstOrDefault(Function(x) x.Contains("IS_4_D"))
                            End If
                            If String.IsNullOrEmpty(file) Then
                                file = tempCommandFileCollection.FirstOrDefault(Function(x) x.Contains("_D"))
                            End If
                            If String.IsNullOrEmpty(file) Then
                                file = tempCommandFileCollection.FirstOrDefault(Function(x) x.Contains("_U"))
                            End If
                            If String.IsNullOrEmpty(file) Then
                                ' Reached only when no queued name contains _D or _U.
                                file = tempCommandFileCollection.First()
                                ' Card downloads count against a limit shared by all controllers.
                                ' When the limit is reached, the count is not raised and the next
                                ' queued file that is not a card file goes instead.
                                If file.StartsWith("cards") Then
                                    ' Example: with a maximum of 2 and a current count of 2, the
                                    ' cards file is passed over and the scan looks for a non-cards
                                    ' name. If every name starts with "cards", file stays empty
                                    ' and nothing runs for this controller on this pass.
                                    If AxisManager.CurrentSimultaneousPersonnelDownload < AxisManager.MaxSimulatenousPersonnelDownload Then
                                        AxisManager.CurrentSimultaneousPersonnelDownload += 1
                                    Else
                                        file = String.Empty
                                        ' The scan starts at 1 because index 0 is the cards file
                                        ' just rejected.
                                        For i = 1 To tempCommandFileCollection.Count - 1
                                            Dim filetoProcess = tempCommandFileCollection.ElementAt(i)
                                            If Not filetoProcess.StartsWith("cards") Then
                                                file = filetoProcess
                                                Exit For
                                            End If
                                        Next


                                    End If
                                End If

                            End If


                        End SyncLock
                        ' The file is taken out under the lock, then executed outside it, so the
                        ' collection stays free while the command runs.
                        If Not String.IsNullOrEmpty(file) Then
                            SyncLock tempCommandFileCollection.SyncRoot
                                tempCommandFileCollection.Remove(file)
                            End SyncLock
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Debug3, $"Calling Exec_Cmds() For file : {file}")
                            Exec_CMDs(file)
                        End If


                    End If
                End If

            Next
        Catch ex As Exception
            Logger.Instance.LogException(ISLoggingLevel.Exception, ex)
        Finally
            ' The timer is re-armed only while Shutdown_Flag is false, so dispatching stops once
            ' shutdown begins.
            If (Not Shutdown_Flag) Then
                _fileCommandWatcherTimer.Change(CMD_DISPATCHER_DELAY, -1)
            End If

        End Try
        Logger.Instance.LoggerWriteLine(ISLoggingLevel.Debug3, $"CommandFileDispatcher() End")
    End Sub
	''' <summary>
	''' Uses Dir to pick one file from the Commands folder by pattern order: .stp, then .cm0, .cm1,
	''' .cm2, any .cm*, then the IS_0_D to IS_4_D, _D and _U names, then anything. Dir returns a
	''' bare name, and an empty string when nothing matches; either is passed to Exec_CMDs.
	''' </summary>
	Public Sub Exec_CMDs_Old()
		Dim Fname As String = ""

		Fname = Dir(LocalPath & "\Commands\*.stp")
		If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*.cm0")
		If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*.cm1")
		If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*.cm2")
		If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*.cm*")
        If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*IS_0_D.*")
        If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*IS_1_D.*")
        If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*IS_2_D.*")
        If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*IS_3_D.*")
        If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*IS_4_D.*")
        If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*_D.*")
        If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*_U.*")
        If Len(Fname) = 0 Then Fname = Dir(LocalPath & "\Commands\*.*")

        Exec_CMDs(Fname)
	End Sub


End Module
