' Holds the controller driver's shared data structures, its startup routines and two timer
' callbacks. Start_Main loads configuration through OS.IS2_Lib into module-level database and
' option fields. When Middleware_Flag is 1, Start_Middleware starts ZKManager, routes its events
' to ProcessISEvent and starts a periodic timer that runs EventHandlerTimerFunction; that function
' drains _eventQueue into pWrite_Events. CommandTimerFunction scans the Controller array and
' passes controllers with pending commands to Create_Thread. Both callbacks use a lock-protected
' busy flag, so a tick that overlaps one still running returns at once.
Imports System.Threading
Imports IS2000Common
Imports IS2000Common.Enums
Imports ZKInterface

Partial Module m_cnr

    Structure Uni_Comm
        Dim EOM As String      'Binary To Disable
        Dim SOM As String      'Binary To Disable
        Dim CKM As String      'Binary To Disable
    End Structure

    Structure Driver_Com
        Dim Connection_Type As Short
        Dim Password As String
        Dim baud_rate As String
    End Structure

    Structure DB_Con                 'Database Connection Keys
        Dim Provider As String
        Dim StrCnn As String
        Dim Cnn_Access As String
        Dim Cnn_Hardware As String
        Dim Cnn_Alarms As String
        Dim Cnn_Events As String
    End Structure

    ''' <summary>
    ''' Per-controller state kept in the Controller array. CommandTimerFunction reads Status,
    ''' ProcessingCommand and CommandBuffer from it, and Readin_Reader_InOut fills InOut, indexed by
    ''' reader digit.
    ''' </summary>
    Structure Controller_Type     'Controller parameters   
        Dim ProcessingCommand As Boolean
        ''' <summary>
        ''' Must be assigned before CommandTimerFunction reaches this controller, because SyncLock
        ''' on Nothing throws; the per-controller Try there would catch and log the exception.
        ''' </summary>
        Dim ProcessingCommandLockObject As Object
        Dim IP As String
        Dim DateTime As String
        Dim EventTime As String
        Dim OffsetDT As Double
        Dim Baud_Rate As Double
        Dim Physical_Address As Int32
        Dim Port As Int32
        Dim Connection_Type As Int32
        Dim SN As String
        Dim Info As String
        Dim Serial_Num As String
        Dim Status As Short
        Dim Description As String
        Dim Model As String
        Dim Polly As Short
        Dim Off_Time As Double
        Dim GMT As Double
        Dim DSM As Short
        Dim GetPar As Boolean
        Dim pHistory As Boolean
        ''' <summary>
        ''' A non-empty buffer on a controller with Status 1 is what makes CommandTimerFunction
        ''' start a thread for it.
        ''' </summary>
        Dim CommandBuffer As List(Of String)
        Dim Cardstr As String
        Dim Paramstr As String
        Dim FixAlarmState As Short
        Dim AuxOutCount As Int32
        Dim AuxInCount As Int32
        Dim LockCount As Int32
        Dim ReaderCount As Int32
        Dim ErrorFlag As Boolean
        Dim Midnight As Boolean
        Dim PingCount As Int32
        Dim QUE As Boolean
        Dim Doors() As Int32
        Dim InOut() As Int32
        Dim Sensors() As Int32
        Dim DoorVerify() As Int32
        Dim DoorTime() As Int32
        Dim Inputs() As Int32
        Dim Outputs() As Int32
        Dim OutMom() As Int32
        Dim Num_Users As Double
        Dim dbCardy As Double
        Dim BioCount As Int32
        Dim Firmware_Version As String
        Dim FP_Firmware_Version As String
        Dim Retry As Int32
        Dim LastMinute As Short
        Dim Time_Schedules As String
        Dim flag_Hol As Boolean
        Dim flag_TS As Boolean
        Dim Ret As Int32
    End Structure

    Public Delegate Sub ConnectDelegate(ByVal cntlr As UInt32, ByVal timeo As UInt32)
    Public Delegate Sub GoOfflineDelegate(ByVal cntlr As UInt32)
    Public Delegate Function ProcessQDelegate(ByVal x As UInt32) As Integer

    ''' <summary>
    ''' Flattens a 1-based controller number and a lock into one number, with 32 locks per
    ''' controller: c=2, l=5 gives 32*1+5 = 37. If c is below 1 and l is under 32, the result is
    ''' negative and the conversion to UInt32 raises an overflow.
    ''' </summary>
    Function LockNum(ByVal c As Short, ByVal l As Short) As UInt32
        LockNum = CInt(32 * (c - 1) + l)
    End Function
    ''' <summary>
    ''' Returns a lock's position within its controller, undoing LockNum: n Mod 32, except that
    ''' multiples of 32 map to 32. So 37 gives 5 and 64 gives 32.
    ''' </summary>
    Function LockAdrN(ByVal n As Short) As UInt32         'provides the number of locks in cluster for models other than ACP-32
        Dim l As String
        Dim nn As UInt32
        If n Mod 32 = 0 Then
            l = CStr(n \ 32) + ".32"
            nn = 32
        Else
            l = CStr(1 + n \ 32) + "." + CStr(n Mod 32)
            nn = n Mod 32
        End If
        LockAdrN = nn
    End Function
    Sub Start_Middleware()  'Detects whether middleware has been started and starts if not

        If Middleware_Flag = 1 Then
            ' The port is set before Start is called.
            ZKManager.Instance.TalvetorPort = 8089
            ZKManager.Instance.Start()
            AddHandler ZKManager.Instance.EventAvailable, AddressOf ProcessISEvent
            ' The delegate and the timer are kept in module fields so they stay referenced. The
            ' timer first fires after TIMER_START_DELAY and then every EVENT_CHECK_INTERVAL
            ' milliseconds.
            _tcb = AddressOf EventHandlerTimerFunction
            _eventTimer = New Threading.Timer(_tcb, Nothing, TIMER_START_DELAY, EVENT_CHECK_INTERVAL)
        End If
    End Sub
    ''' <summary>
    ''' Formats a flat lock number as "controller.lock", matching LockNum: 37 gives "2.5", 64 gives
    ''' "2.32", and 32 gives "1.32".
    ''' </summary>
    Function LockAdr(ByVal n As Short) As String
        Dim l As String
        If n Mod 32 = 0 Then
            l = CStr(n \ 32) + ".32"
        Else
            l = CStr(1 + n \ 32) + "." + CStr(n Mod 32)
        End If
        LockAdr = l
    End Function
    Sub Start_Main()

        ' Any failing read is reported through show_err, and Resume Next then continues with the
        ' next statement, so the remaining settings still load.
        On Error GoTo err_Main
        Dim ini As String = ""
        Dim Msg_line As String = ""

        ' note the image in .net does not live in the same memory space, no need to make it instanciable
        OS.IS2_Lib.init()

        ini = OS.IS2_Lib.ReadSys1("OS", "LocalPath")

        ' Prefixing "0" makes a missing or empty setting parse as 0, while "0"+"12" still gives
        ' 12.
        SQL_Server = Val(String.Concat("0", OS.IS2_Lib.ReadSys1("OS", "SQL_Server")))
        SQL_AppRole = Val(String.Concat("0", OS.IS2_Lib.ReadSys1("OS", "SQL_AppRole")))
        DB_AppName = OS.IS2_Lib.ReadSys1("OS", "Database_AppName")
        ' The stored password goes through xKeyShow before it is used.
        DB_AppPassword = OS.IS2_Lib.xKeyShow(OS.IS2_Lib.ReadSys1("OS", "Database_AppPassword"), "KEY_PLACEHOLDER")

        ' User credentials are read only in SQL Server mode; otherwise they are cleared.
        If SQL_Server <> 0 Then
            DB_UserName = OS.IS2_Lib.ReadSys1("OS", "Database_UserName")
            DB_Password = OS.IS2_Lib.ReadSys1("OS", "Database_Passwordn")
            DB_Password = OS.IS2_Lib.xKeyShow(DB_Password, "KEY_PLACEHOLDER")
        Else
            DB_UserName = ""
            DB_Password = ""
        End If

        ' Passes the mode to the library so that its own calls use the same setting.
        OS.IS2_Lib.SQL_Server = SQL_Server
        DB_Timeout = Val(String.Concat("0", OS.IS2_Lib.ReadSys1("OS", "Database_Timeout")))
        UK_Date = Val(String.Concat("0", OS.IS2_Lib.ReadSys1("OS", "UK_Date")))
        Driver_Service = Val(String.Concat("0", OS.IS2_Lib.ReadSys1("OS", "Driver_Service")))
        Exit Sub

err_Main:
        errName = "err_Main"
        show_err("Start_Main:  " + Err().Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Imports spooled event files from LocalPath\Events, all .alm files first and then .evt files.
    ''' Process_Flag keeps a second caller from entering while a pass is running. Each file supplies
    ''' keys "0" to "5" from section "OS", and key 4 is converted to a number. A file is deleted
    ''' only when I_logevent leaves Data_Error False, so a file that fails stays and is retried on
    ''' the next call.
    ''' </summary>
    Public Sub Process_Evt_Files()

        On Error GoTo err_Process_Evt_Files

        Dim file As String = ""
        Dim Msg_line As String = ""
        Dim Index As Short
        Dim values(5) As String

        If Not Process_Flag Then
            Process_Flag = True
            file = Dir(LocalPath & "\Events\*.alm", FileAttribute.Normal)
            If Len(file) > 0 Then
                While Len(file) > 0
                    For Index = 0 To 5
                        values(Index) = ""
                        values(Index) = OS.IS2_Lib.read_info(LocalPath & "\Events\" & file, "OS", CStr(Index), False)
                    Next Index
                    I_logevent(values(0), values(1), values(2), values(3), Val(String.Concat("0", values(4))), values(5))

                    If Data_Error = False Then
                        Kill(LocalPath & "\Events\" & file)
                    End If
                    ' Dir() with no arguments returns the next match for the last pattern, and an
                    ' empty string ends the loop.
                    file = Dir()
                End While
            End If

            file = Dir(LocalPath & "\Events\*.evt", FileAttribute.Normal)
            If Len(file) > 0 Then
                While Len(file) > 0
                    For Index = 0 To 5
                        values(Index) = ""
                        values(Index) = OS.IS2_Lib.read_info(LocalPath & "\Events\" & file, "OS", CStr(Index), False)
                    Next Index
                    I_logevent(values(0), values(1), values(2), values(3), Val(String.Concat("0", values(4))), values(5))
                    If Data_Error = False Then
                        Kill(LocalPath & "\Events\" & file)
                    End If
                    file = Dir()
                End While
            End If
            ' Because errors resume at the next statement, this reset is still reached after a
            ' failure, and later calls are not blocked.
            Process_Flag = False
        End If
        ReDim values(0)
        Exit Sub

err_Process_Evt_Files:
        errName = "err_Process_Evt_Files"
        show_err("Process_Evt_Files:  " + Err().Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Loads latch_mode for each reader of controller cnr from devices whose address starts with
    ''' "&lt;Driver_ID&gt;.&lt;cnr&gt;.1.R". Only the last character of the address is used as the
    ''' reader index, so "...R3" sets InOut(3). Errors are skipped silently, and a recordset that
    ''' failed to open ends the call early.
    ''' </summary>
    Public Sub Readin_Reader_InOut(ByVal cnr As Integer)

        On Error Resume Next
        Dim rs As ADODB.Recordset = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.IS2_Lib.TSQL("select address,latch_mode from devices where address like '" & CStr(Driver_ID) & "." & CStr(cnr) & ".1.R%'"))
        Dim reader As Integer
        If rs.State = ADODB.ObjectStateEnum.adStateClosed Then Exit Sub
        ' Writes are made under lockStatusUpdate, so other code that uses that lock does not see a
        ' partial update.
        SyncLock lockStatusUpdate
            While Not rs.EOF
                reader = Val("0" & Right("" & rs.Fields("address").Value, 1))
                Controller(cnr).InOut(reader) = Val("0" & rs.Fields("latch_mode").Value)
                rs.MoveNext()
            End While
        End SyncLock
        rs.Close()
    End Sub
    ''' <summary>
    ''' Writes only when Debug_Mode &gt; 0, appending to errors.log and creating it if it is absent.
    ''' The time is local unless ZULU_Time is nonzero; then GMT seconds are subtracted, so with
    ''' GMT=3600, 10:00 local is logged as 09:00. GMT is refreshed from Get_GMT on each call.
    ''' </summary>
    Public Sub err_Log(ByVal msg As String)
        If Debug_Mode > 0 Then
            GMT = Get_GMT()
            Dim FileNum As Short = FreeFile()
            If Len(Dir(LocalPath + "\errors.log", FileAttribute.Normal)) > 0 Then
                FileOpen(FileNum, LocalPath + "\errors.log", OpenMode.Append)
            Else
                FileOpen(FileNum, LocalPath + "\errors.log", OpenMode.Output)
            End If
            Dim timeText As String
            If ZULU_Time = 0 Then
                timeText = CStr(Now)
            Else
                timeText = DateAdd(DateInterval.Second, -GMT, Now).ToString()
            End If
            PrintLine(FileNum, timeText + ":  " + msg)
            FileClose(FileNum)
        End If
    End Sub
    ''' <summary>
    ''' A dialog is shown only when Display_MCS is True; otherwise it returns 0 without showing
    ''' anything.
    ''' </summary>
    Public Function MBOX(ByVal p As String, Optional ByVal b As Short = 0, Optional ByVal t As String = "", Optional ByVal h As String = "", Optional ByVal c As Short = 0) As Short
        Dim m As Short
        Dim Err_Msg As String = ""
        m = 0
        If Display_MCS = True Then
            m = MsgBox(p, b, t)
        End If
        MBOX = m
    End Function
    ''' <summary>
    ''' Each dequeued ISMessage has every value in results written through pWrite_Events with its
    ''' ControllerID and 1. An exception stops draining for this tick, but Finally clears the busy
    ''' flag so the next tick carries on.
    ''' </summary>
    Public Sub EventHandlerTimerFunction(ByVal randomObject As Object)
        SyncLock _eventLock
            If _eventProcessing Then
                Exit Sub
            End If
            _eventProcessing = True
        End SyncLock
        Dim evt As ISMessage
        Try
            While _eventQueue.Any
                SyncLock _eventLock
                    evt = _eventQueue.Dequeue()
                End SyncLock
                For Each _event In evt.results.Values
                    pWrite_Events(evt.ControllerID, _event, 1)
                Next
            End While
        Catch ex As Exception
            Logger.Instance.LogException(ISLoggingLevel.Error, String.Concat(Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), " - Controller.vb EventHandlerTimerFunction "), "", ex)
        Finally
            evt = Nothing
            SyncLock _eventLock
                _eventProcessing = False
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' Scans controller slots 0 to 511 on each tick. The inner Try means one failing controller is
    ''' logged and the scan moves on to the next.
    ''' </summary>
    Sub CommandTimerFunction(ByVal randomObject As Object)
        SyncLock _commandQueueProcessingLock
            If _commandQueueProcessing Then
                Exit Sub
            End If
            _commandQueueProcessing = True
        End SyncLock

        Try
            For CNR As Integer = 0 To 511
                Try
                ' And evaluates all three operands, so a CommandBuffer of Nothing throws even when
                ' Status is not 1; the inner Catch logs it.
                If Controller(CNR).Status = 1 And Not Controller(CNR).ProcessingCommand And Controller(CNR).CommandBuffer.Any Then
                    SyncLock Controller(CNR).ProcessingCommandLockObject
                        ' Set before the thread is created, so later ticks skip this controller
                        ' until the flag is cleared again.
                        Controller(CNR).ProcessingCommand = True
                    End SyncLock
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.Info, String.Concat(Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), " - CommandTimerFunction() Controller ", CNR, " has ", Controller(CNR).CommandBuffer.Count, " commands. Queueing thread"))
                    Create_Thread(CNR)
                End If
                Catch ex As Exception
                    Logger.Instance.LogException(ISLoggingLevel.Error, String.Concat(Date.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), " - CommandTimerFunction() Controller ", CNR), "", ex)
                End Try
            Next
        Catch ex As Exception

        Finally
            SyncLock _commandQueueProcessingLock
                _commandQueueProcessing = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' The values match the predefined Windows registry root key handles.
    ''' </summary>
    Enum T_KeyClasses
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_CONFIG = &H80000005
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
    End Enum

End Module
