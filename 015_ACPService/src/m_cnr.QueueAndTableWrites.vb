' Runs the per-controller command queue and the device table reads, writes and deletes it
' dispatches to. Add_Q appends "command|data" strings to a controller's CommandBuffer, and
' Process_Q takes the head item, splits it and calls the matching handler. Handlers report failure
' by setting ErrorFlag and Ret, which Process_Q then uses to retry the item or drop it and take
' the controller offline. Every ZK call is made under lockThis, so device calls are serialized
' across all controllers. Controller status fields and the buffers are changed under
' lockStatusUpdate.
Imports ISCommon
Imports IS2000Common
Imports IS2000_Library
Imports IS2000Common.Enums
Partial Module m_cnr

    ''' <summary>
    ''' Handles one queued item per call. CommandBuffer must be non-empty, because First() is read
    ''' before the Try. The item stays in the buffer until the handler succeeds or has failed four
    ''' times.
    ''' </summary>
    Public Sub Process_Q(ByVal ca As Integer)
        Dim MessageID As Guid
        Dim stpw As New Stopwatch()
        Dim commandItem As String
        Dim i As Integer
        Dim scmd As String = "", str As String = ""

        MessageID = System.Guid.[NewGuid]()
        stpw.Start()
        Logger.Instance.LoggerWriteLine(ISLoggingLevel.Trace, $"{Date.Now:MMM dd, yyyy HH:mm:ss:fff} - {Controller(ca).IP} - Controller {ca} -  Process_Q Called.  Commands Queued:{Controller(ca).CommandBuffer.Count} {MessageID}")
        commandItem = Controller(ca).CommandBuffer.First()
        Logger.Instance.LoggerWriteLine(ISLoggingLevel.Detailed, $"{Date.Now:MMM dd, yyyy HH:mm:ss:fff} - {Controller(ca).IP} - Controller {ca} -  {MessageID} - Command : {commandItem}")
        'extract command & string data
        i = InStr(commandItem, "|")
        If i > 0 Then str = Mid(commandItem, i + 1) : scmd = Left(commandItem, i - 1)

        Dim bSplit() As String
        Try
            ' LCase makes matching case-insensitive, so the "Read_Table" items that Write_Table
            ' queues reach the "read_table" case.
            Select Case LCase(scmd)
                Case "write_single_user"
                    bSplit = Split(str, "|")
                    ' Val("0" + x) turns an empty field into 0 instead of failing, and "1" becomes
                    ' "01", which is 1. A missing field index throws and is only logged by the
                    ' Catch below.
                    Write_Single_User(ca, bSplit(0), bSplit(1), Val("0" + bSplit(2)))
                Case "write_table"
                    bSplit = Split(str, "|")
                    Write_Table(ca, bSplit(0), bSplit(1), Val("0" + bSplit(2)))
                Case "read_table"
                    bSplit = Split(str, "|")
                    ' Field 0 is skipped. Write_Table queues "3|timezone|", which splits to
                    ' {"3","timezone",""} and calls Read_Table(ca, "timezone", "").
                    Read_Table(ca, bSplit(1), bSplit(2))
                Case "get_param"
                    Get_Param(ca, str)
                Case "set_param"
                    Set_Param(ca, str)
                Case "delete_table"
                    bSplit = Split(str, "|")
                    Delete_Table(ca, bSplit(0), bSplit(1))
                Case "process_history"
                    Process_History(ca)
                Case "output"
                    bSplit = Split(str, "|")
                    Output(Val("0" + bSplit(0)), ca, Val("0" + bSplit(1)), Val("0" + bSplit(2)), Val("0" + bSplit(3)))
                Case "setdevicefiledata"
                    Set_DevFile(ca, str)
                Case "getusercount"
                    Get_NumUsers(ca)
                Case "getbiocount"
                Case "resume_doorschedule"
                    Resume_DoorSchedule(ca, Val("0" + str))
                Case "rtlog"
                    RTLog(ca)
            End Select

            ' ErrorFlag is set by the handler just run. Clearing it here stops the next item from
            ' inheriting the failure.
            If Controller(ca).ErrorFlag Then
                Log_Error_Events("Packet Failure:  Controller " & ca & "  (" & scmd & ")  (Retry=" & Controller(ca).Retry & ")")

                SyncLock lockStatusUpdate
                    Controller(ca).ErrorFlag = False
                    Controller(ca).Retry += 1
                End SyncLock
                ' Retry goes 1, 2, 3 on the first three failures and leaves the item at the head
                ' to be tried again. The fourth failure resets Retry, discards the item and calls
                ' Go_Offline.
                If Controller(ca).Retry >= 4 Then
                    SyncLock lockStatusUpdate
                        Controller(ca).Retry = 0
                        Controller(ca).CommandBuffer.Remove(commandItem)
                    End SyncLock
                    Go_Offline(ca)
                End If
            Else
                SyncLock lockStatusUpdate
                    Controller(ca).CommandBuffer.Remove(commandItem)
                    Controller(ca).Retry = 0
                End SyncLock
            End If
        Catch ex As Exception
            Logger.Instance.LogException(ISLoggingLevel.Error, ex)
        Finally
            ' ProcessingCommand is cleared on every exit from the Try, including after an
            ' exception, under its own per-controller lock.
            SyncLock Controller(ca).ProcessingCommandLockObject
                Controller(ca).ProcessingCommand = False
            End SyncLock
        End Try
        stpw.[Stop]()
        Logger.Instance.LoggerWriteLine(ISLoggingLevel.Trace, $"{Date.Now:MMM dd, yyyy HH:mm:ss:fff} - {Controller(ca).IP} - Controller {ca} -  Process_Q finished. Commands Queued:{Controller(ca).CommandBuffer.Count} {MessageID}  - Elapsed Time for Command :{stpw.ElapsedMilliseconds}")

    End Sub

    ''' <summary>
    ''' Joins cmd and str with "|" so Process_Q can split them at the first separator. Errors are
    ''' swallowed, so a bad ca index adds nothing and reports nothing.
    ''' </summary>
    Public Sub Add_Q(ca As Integer, cmd As String, str As String)
        'put command into controller queue

        On Error Resume Next
        SyncLock lockStatusUpdate
            Controller(ca).CommandBuffer.Add(cmd & "|" & str)
        End SyncLock
    End Sub

    Public Sub Delete_Table(ByVal ca As Integer, ByVal dTable As String, ByVal Data As String)
		'This sub deletes a table from a device
		Try
			' ret starts at 0, so when there is no handle the delete is skipped and treated as
			' success.
			Dim ret As Integer = 0

			Dim hHandle As IntPtr = hAdr(ca)
			If IntPtr.Zero <> hHandle Then
                SyncLock lockThis
                    ret = ZK.DeleteDeviceData(hHandle, dTable, Data, "")
                End SyncLock
			End If

			' A negative ZK result is the failure signal. It is stored in Ret so Process_Q retries
			' the item.
			If ret < 0 Then
                SyncLock lockStatusUpdate
                    Controller(ca).ErrorFlag = True
                    Controller(ca).Ret = ret
                End SyncLock
			Else
				Select Case LCase(dTable)
					Case "user", "userauthorize", "transaction"

				End Select
			End If
		Catch ex As Exception
        End Try
	End Sub

    ''' <summary>
    ''' When DriverCardCount is 1, the count is forced to 0 without querying the device. The status
    ''' update runs even when there is no handle.
    ''' </summary>
    Public Sub Get_BioCount(ca As Integer)
        'example biocount is string (check) but the returned value of getdevicedatacount command is 0/numeric
        'use on error to ensure assignment of bioview succeeds
        On Error Resume Next
        Dim hHandle As IntPtr = hAdr(ca)
        If IntPtr.Zero <> hHandle Then

            SyncLock lockThis
                If (DriverCardCount = 1) Then
                    Controller(ca).BioCount = 0
                Else
                    Controller(ca).BioCount = ZK.GetDeviceDataCount(hHandle, "templatev10", "", "")
                End If
            End SyncLock
        End If
        Driver_Status_Update(ca)
    End Sub
    Public Sub Get_NumUsers(ca As Integer)
        ' The user count is queried only when DriverCardCount is 0. Otherwise Num_Users keeps its
        ' previous value before the status is written.
        If (DriverCardCount = 0) Then

            Dim hHandle As IntPtr = hAdr(ca)
            If IntPtr.Zero <> hHandle Then
                SyncLock lockThis
                    Controller(ca).Num_Users = ZK.GetDeviceDataCount(hHandle, "user", "", "")
                End SyncLock
            End If
        End If
        If Controller(ca).Num_Users = 0 Then
            SyncLock lockStatusUpdate
                Controller(ca).Num_Users = 0
            End SyncLock
        End If
        Driver_Status_Update(ca)
        Call uWrite_Status(ca, 3)
    End Sub

    ''' <summary>
    ''' Writes the user record first, then the authorization levels. A negative result from either
    ''' step logs SE063 and sets ErrorFlag for Process_Q's retry.
    ''' </summary>
    Public Sub Write_Single_User(ByVal ca As Integer, ByVal userInfo As String, ByVal authLevels As String, ByVal qFlag As Integer)
		'This sub writes Single User Info and TimeZone Allocation to a device
		Dim hHandle As IntPtr
		Dim strStatus As String = ""
		Dim ret As Integer = 0
		Try
			Dim strMsg As String

			hHandle = hAdr(ca)

			If IntPtr.Zero <> hHandle Then
				' An empty userInfo skips the write, leaving ret at 0, so the authorization step
				' still runs.
				If userInfo <> "" Then
                    SyncLock lockThis
                        ret = ZK.SetDeviceData(hHandle, "user", userInfo, strStatus)
                    End SyncLock
				End If
			End If

			If ret >= 0 Then
				' qFlag 0 turns on event logging. Any other value writes silently.
				If qFlag = 0 Then
					strMsg = Driver_ID & "." & ca
                    F_logevent("0", strMsg, "SE062", "", "")
				End If
				If authLevels <> "" Then
                    SyncLock lockThis
                        ' This result replaces the user-write result, so the check below judges
                        ' only the authorization write.
                        ret = ZK.SetDeviceData(hHandle, "userauthorize", authLevels, strStatus)
                    End SyncLock
                End If
				' Queues a user-count refresh after the user write succeeds, whether or not the
				' authorization write succeeds.
				Add_Q(ca, "getusercount", "test")
				If ret >= 0 Then
					If qFlag = 0 Then
						strMsg = Driver_ID & "." & ca
                        F_logevent("0", strMsg, "SE068", "", "")
					End If
                Else
                    strMsg = Driver_ID & "." & ca
                    F_logevent("0", strMsg, "SE063", ret, "")

                    SyncLock lockStatusUpdate
                        Controller(ca).ErrorFlag = True
                        Controller(ca).Ret = ret
                    End SyncLock
                End If
            Else
                strMsg = Driver_ID & "." & ca
                F_logevent("0", strMsg, "SE063", ret, "")

                SyncLock lockStatusUpdate
                    Controller(ca).ErrorFlag = True
                    Controller(ca).Ret = ret
                End SyncLock
            End If

        Catch ex As Exception

        End Try
	End Sub
	''' <summary>
	''' Writes one table row set, then handles success per table name and, separately, failure per
	''' table name. Unhandled names log HS003 on failure without setting ErrorFlag.
	''' </summary>
	Public Sub Write_Table(ByVal ca As Integer, ByVal dTable As String, ByVal Data As String, ByVal qFlag As Integer)
		Try
			Dim ret As Integer = 0

			Dim sStatus As String = ""
			Dim strMsg As String
			Dim hHandle As IntPtr = hAdr(ca)
            If IntPtr.Zero <> hHandle Then
                SyncLock lockThis
                    ret = ZK.SetDeviceData(hHandle, dTable, Data, sStatus)
                End SyncLock
			End If
			Select Case LCase(dTable)
				Case "templatev10"
				Case "user"
					' Queued for "user" whatever ret is, so the count is refreshed after failed
					' writes too.
					Add_Q(ca, "getusercount", "test")
					If ret >= 0 Then
						If qFlag = 0 Then
							strMsg = Driver_ID & "." & ca
                            F_logevent("0", strMsg, "SE062", "", "")
						End If
					End If
				Case "userauthorize"
					If ret >= 0 And qFlag = 0 Then
						strMsg = Driver_ID & "." & ca
                        F_logevent("0", strMsg, "SE068", "", "")
					End If
				Case "timezone"
					If ret >= 0 Then
						' Queues a read-back of the table just written. With ca 3 the item is
						' "Read_Table|3|timezone|".
						Add_Q(ca, "Read_Table", ca & "|" & "timezone" & "|")
						If qFlag = 0 Then
							strMsg = Driver_ID & "." & ca
                            F_logevent("0", strMsg, "SE064", "", "")
						End If
					End If
				Case "holiday"

					If ret >= 0 Then
						Add_Q(ca, "Read_Table", ca & "|" & "holiday" & "|")
						If qFlag = 0 Then
							strMsg = Driver_ID & "." & ca
                            F_logevent("0", strMsg, "SE066", "", "")
						End If
					End If
				Case "inoutfun"
					If ret >= 0 And qFlag = 0 Then
						strMsg = Driver_ID & "." & ca
                        F_logevent("0", strMsg, "SE072", "", "")
					End If
			End Select
			' Failure handling differs by table. For "user", "templatev10" and "inoutfun",
			' ErrorFlag is set only when qFlag is 0, so quiet writes are never retried. For
			' "timezone", "holiday" and "userauthorize", it is always set.
			If ret < 0 Then
				Select Case LCase(dTable)
					Case "user"
						If qFlag = 0 Then
							strMsg = Driver_ID & "." & ca
                            F_logevent("0", strMsg, "SE063", ret, "")

                            SyncLock lockStatusUpdate
                                Controller(ca).ErrorFlag = True
                                Controller(ca).Ret = ret
                            End SyncLock
                        End If
					Case "templatev10"
						If qFlag = 0 Then
							strMsg = Driver_ID & "." & ca
                            F_logevent("0", strMsg, "SE071", ret, "")


                            SyncLock lockStatusUpdate
                                Controller(ca).ErrorFlag = True
                                Controller(ca).Ret = ret
                            End SyncLock
                        End If
					Case "timezone"
						If qFlag = 0 Then
							strMsg = Driver_ID & "." & ca
                            F_logevent("0", strMsg, "SE065", ret, "")
						End If

                        SyncLock lockStatusUpdate
                            Controller(ca).ErrorFlag = True
                            Controller(ca).Ret = ret
                        End SyncLock
                    Case "holiday"
						If qFlag = 0 Then
							strMsg = Driver_ID & "." & ca
                            F_logevent("0", strMsg, "SE067", ret, "")
						End If

                        SyncLock lockStatusUpdate
                            Controller(ca).ErrorFlag = True
                            Controller(ca).Ret = ret
                        End SyncLock
                    Case "userauthorize"
						If qFlag = 0 Then
							strMsg = Driver_ID & "." & ca
                            F_logevent("0", strMsg, "SE069", ret, "")
						End If

                        SyncLock lockStatusUpdate
                            Controller(ca).ErrorFlag = True
                            Controller(ca).Ret = ret
                        End SyncLock
                    Case "inoutfun"
						If qFlag = 0 Then
							strMsg = Driver_ID & "." & ca
                            F_logevent("0", strMsg, "SE073", ret, "")
						End If
						If qFlag = 0 Then
							SyncLock lockStatusUpdate
								Controller(ca).ErrorFlag = True
								Controller(ca).Ret = ret
							End SyncLock
						End If
					Case Else
						strMsg = Driver_ID & "." & ca
                        ' The log type comes from the event description for HS003, read through
                        ' Val("0" & ...) so an empty value gives 0.
                        I_logevent("0", strMsg, "HS003", ret, Val("0" & r_event_desc("HS003", "Log_Type")), "")

                End Select
			End If
		Catch ex As Exception

        End Try
	End Sub
	''' <summary>
	''' Looks up the row whose address is Driver_ID &amp; "." &amp; cnr and copies its description
	''' into the controller. With no matching row, Description is left unchanged.
	''' </summary>
	Public Sub Refresh_Controller_Name(ByVal cnr As Integer)
		'checks to see if a controller has a database entry and updates its name
		On Error Resume Next
		Dim oRs As New ADODB.Recordset
        With oRs
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .Open("select description,address from controllers where address = '" & Driver_ID & "." & cnr & "'")
        End With
		If Not oRs.EOF Then
			SyncLock lockStatusUpdate
				' Concatenating with "" turns a database Null into an empty string.
				Controller(cnr).Description = "" & oRs.Fields("description").Value
			End SyncLock
		End If

        oRs.Close()
    End Sub
End Module
