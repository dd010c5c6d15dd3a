' Starts the Axis service and runs its event pump. Start_Main reads system and driver settings,
' sets the AxisManager limits, subscribes HandleISEvent to AxisManager events and starts a timer.
' HandleISEvent only queues each incoming message under _eventLock. On each tick,
' EventHandlerTimerFunction drains that queue into ProcessISEvent, and the _eventProcessing flag
' keeps ticks from draining at the same time. The remaining routines are helpers for controller
' requests, error logging, message boxes and secured-area lookups.
Imports System.Threading
Imports AxisInterface
Imports ADODB
Imports IS2000Common
Imports IS2000_Library
Imports IS2000Common.Enums
Imports AxisInterface.Enums
Imports AxisInterface.Helpers
Imports System.Reflection


Partial Module AntipassbackControl

    Public Sub Start_Main()
	'*************************************
	' *** Start Main Instance in module ***
	'*************************************
        On Error GoTo err_Main

        Dim ini_path As String = ""

        IS2_Lib.init()
        ini_path = IS2_Lib.ReadSys1("OS", "LocalPath")
        ' Prefixing "0" makes a missing setting read as zero. For example, "" becomes "0", which
        ' is 0, and "1" becomes "01", which is 1.
        SQL_Server = Val("0" & IS2_Lib.ReadSys1("OS", "SQL_Server"))
        SQL_AppRole = Val("0" & IS2_Lib.ReadSys1("OS", "SQL_AppRole"))
        DB_AppName = IS2_Lib.ReadSys1("OS", "Database_AppName")
        DB_AppPassword = IS2_Lib.xKeyShow(IS2_Lib.ReadSys1("OS", "Database_AppPassword"), "KEY_PLACEHOLDER")
        ' When SQL_Server is 0, the credentials stay empty. Otherwise they are read from the
        ' settings, and the password is passed through xKeyShow.
        If SQL_Server = 0 Then
            DB_UserName = ""
            DB_Password = ""
        Else
            DB_UserName = IS2_Lib.ReadSys1("OS", "Database_UserName")
            DB_Password = IS2_Lib.ReadSys1("OS", "Database_Passwordn")
            DB_Password = IS2_Lib.xKeyShow(DB_Password, "KEY_PLACEHOLDER")
        End If
        IS2_Lib.SQL_Server = SQL_Server
        DB_Timeout = Val("0" & IS2_Lib.ReadSys1("OS", "Database_Timeout"))
        UK_Date = Val("0" & IS2_Lib.ReadSys1("OS", "UK_Date"))

        Add_List("About to Start Axis Instance")
        Dim m = AxisManager.Instance
        ' Events raised by AxisManager are only queued here. The timer below processes them on its
        ' own thread.
        AddHandler m.EventAvailable, AddressOf HandleISEvent

        _timerCallback = AddressOf EventHandlerTimerFunction
        ' The first tick comes after TIMER_START_DELAY, then one every EVENT_CHECK_INTERVAL. The
        ' delegate is held in _timerCallback so it stays referenced while the timer runs.
        _eventTimer = New Timer(_timerCallback, Nothing, TIMER_START_DELAY, EVENT_CHECK_INTERVAL)

        ' Only the exact text "0" turns this off. An empty or any other value turns it on.
        Select Case IS2_Lib.ReadSys1("OS", "RealtimeErrorTriggersControllerOffline")
            Case "0"
                AxisManager.RealtimeErrorDisconnects = False
            Case Else
                AxisManager.RealtimeErrorDisconnects = True
        End Select
        ' Waits 30 seconds before reading the driver settings and starting the manager.
        Thread.Sleep(30000)

        Dim initValue As String

        initValue = IS2_Lib.read_info(ini_path & "\Drivers\" & Driver_Num & ".ini", "Driver", "MaxPersonnelDownload", False)
        Dim maxValue As Integer = 0
        ' Falls back to 15 when the entry is empty or not an integer. For example, "20" gives 20
        ' and "abc" gives 15.
        AxisManager.MaxSimulatenousPersonnelDownload = IIf((Not String.IsNullOrEmpty(initValue)) And Integer.TryParse(initValue, maxValue), maxValue, 15)

        initValue = IS2_Lib.read_info(ini_path & "\Drivers\" & Driver_Num & ".ini", "Driver", "MaxRequestTimeMinutes", False)
        maxValue = 0
        ' Same parsing as above, with a default of 3.
        AxisManager.MaxRequestWaitTime = IIf((Not String.IsNullOrEmpty(initValue)) And Integer.TryParse(initValue, maxValue), maxValue, 3)

        initValue = IS2_Lib.read_info(ini_path & "\Drivers\" & Driver_Num & ".ini", "Driver", "UseFacilityCode", False)

        ' If the entry is empty, _useFacilityCode keeps its current value. Any nonzero integer
        ' sets it True, while "0" or text that is not a number sets it False.
        If Not String.IsNullOrEmpty(initValue) Then
            maxValue = 0
            _useFacilityCode = IIf(Integer.TryParse(initValue, maxValue), maxValue <> 0, False)
        End If

        AxisManager.Instance.Start()
        Add_List("Finished Axis Instance")

        Exit Sub
' The error is reported, then Resume Next goes on with the next statement, so one failing step
' does not stop startup.
err_Main:
        errName = "err_Main"
        show_err("Start_Main:  " & Err.Description)
        Resume Next
    End Sub

    Public Sub Request_IO(cc As UInteger)
        On Error GoTo err_request_io


        AxisManager.Instance.GetControllerInformation(cc)
        AxisManager.Instance.GetDoorStatus(cc)


        Exit Sub
err_request_io:
        errName = "err_request_io"
        show_err("Request_IO:  " & Err.Description)
        Resume Next
    End Sub

    Public Sub err_Log(ByVal msg As String)
        ' Writes only when Debug_Mode is above 0. It appends to errors.log if the file exists and
        ' creates it otherwise.
        If Debug_Mode > 0 Then
            GmtOffset = Get_GMT()
            Dim fil As Short
            fil = FreeFile()
            If Len(Dir(LocalPath & "\errors.log")) > 0 Then
                FileOpen(fil, LocalPath & "\errors.log", OpenMode.Append)
            Else
                FileOpen(fil, LocalPath & "\errors.log", OpenMode.Output)
            End If
            Dim currentTime As String
            ' A nonzero ZULU_Time moves the timestamp back by GmtOffset seconds. For example, an
            ' offset of 3600 stamps the line one hour earlier.
            If ZULU_Time = 0 Then
                currentTime = CStr(Now)
            Else
                currentTime = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString
            End If
            PrintLine(fil, currentTime & ":  " & msg)
            FileClose(fil)
        End If
    End Sub
    Public Function MBOX(ByVal p As String, Optional ByVal b As Short = 0, Optional ByVal t As String = "", Optional ByVal h As String = "", Optional ByVal c As Short = 0) As Short
        Dim bc As Short

        bc = 0
        ' Returns 0 without showing anything when Display_MCS is off.
        If Display_MCS Then
            bc = MsgBox(p, b, t)
        End If
        MBOX = bc
    End Function

    Private Sub HandleISEvent(sender As Object, msg As ISMessageArgs)
        SyncLock _eventLock
            _eventQueue.Enqueue(msg.message)
        End SyncLock
    End Sub

    Function ReadSecuredArea(ByVal SecaID As Integer, ByVal adr As String, ByVal fd As String) As String
        ' If no row matches, rc is never assigned and the function returns Nothing.
        On Error Resume Next
        Dim rc As String
        Dim seca As New Recordset
        seca.ActiveConnection = DB_Hardware
        seca.CursorType = CursorTypeEnum.adOpenForwardOnly
        seca.LockType = LockTypeEnum.adLockOptimistic
        seca.CursorLocation = CursorLocationEnum.adUseClient
        ' Single quotes in adr are doubled, so O'Neil becomes O''Neil. The fd value is used both
        ' as the selected column and as the field that is read.
        seca.Open(IS2_Lib.TSQL("select " & fd & " from Secured_Areas where address = '" & Replace(adr, "'", "''") & "' and id = " & CStr(SecaID)) & "")
        If Not (seca.EOF) Then
            rc = seca.Fields(fd).Value
        End If
        seca.Close()
        Return rc
    End Function

    Public Sub EventHandlerTimerFunction(ByVal randomObject As Object)
        SyncLock _eventLock
            ' If an earlier tick is still draining the queue, this tick returns at once.
            If _eventProcessing Then Return
            _eventProcessing = True
        End SyncLock

        Dim nextEvent As ISMessage
        Try
            While _eventQueue.Count > 0
                SyncLock _eventLock
                    nextEvent = _eventQueue.Dequeue
                End SyncLock
                ' Each event is processed outside the lock, so HandleISEvent can keep adding
                ' events meanwhile.
                ProcessISEvent(nextEvent)
            End While
        Catch ex As Exception
            ' An exception ends this pass. Any events still queued wait for the next tick.
            Logger.Instance.LogException(ISLoggingLevel.Critical, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - Controller.vb EventHandlerTimerFunction ", "", ex)
        Finally
            nextEvent = Nothing
            SyncLock _eventLock
                ' The flag is cleared in Finally, so later ticks still run after a failure.
                _eventProcessing = False
            End SyncLock
        End Try
    End Sub

End Module
