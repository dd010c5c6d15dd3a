' Holds the driver's shared global state (settings, controller tables, database connections, timer
' and lock fields) and two routines that act on it. DisRecon drops and re-opens the ZK device
' connection for one controller slot, and takes the controller offline when the new handle is
' zero. Execute_SysMacro reads the rows of one macro from the hardware database and dispatches
' each row by its command number. Some commands build text requests for another driver through
' DynScrn_Req, one copies a command file, and others write an INI file and start is2_shell on it.
' Errors in the macro are logged, and execution resumes at the next statement, so later rows still
' run.
Imports ZKInterface.ZK
Imports System.Threading

Partial Module m_cnr

    ''' <summary>
    ''' System.Threading.Timer fires its callback on thread-pool threads, so a callback can run at
    ''' the same time as other code in this module.
    ''' </summary>
    Private _eventTimer As Timer
    Private _tcb As TimerCallback
    Private _commandTimer As Timer
    Private _commandTCB As TimerCallback
    Private _commandQueueProcessing As Boolean
    ''' <summary>
    ''' Values are in milliseconds, the unit System.Threading.Timer takes for its due time and
    ''' period.
    ''' </summary>
    Private Const TIMER_START_DELAY As Integer = 1000 ' 1 second
    Private Const EVENT_CHECK_INTERVAL As Integer = 50 ' 50 millisecond
    Private Const COMMAND_CHECK_INTERVAL As Integer = 200 ' 200 millisecond

    ''' <summary>
    ''' The Unicode declaration with the W entry point marshals strings as UTF-16. The caller must
    ''' pass lpReturnedString already filled to at least nSize characters, because the function
    ''' writes into that buffer and returns the count of characters copied.
    ''' </summary>
    Public Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Writes key=value under the given section of the INI file, creating the file, section or key
    ''' as needed, and returns nonzero on success. Execute_SysMacro uses it to build the request
    ''' files that it hands to is2_shell.
    ''' </summary>
    Public Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32

    Public Driver_ID As Short
    Public Const Driver_Num As Short = 23000
    Public Driver_Name As String
    Public Const Max_CNRs As Short = 512
    Public errName As String
    Public Shutdown_Flag As Boolean
    Public RemotePath As String
    Public NoTimeScheduleCMD As Integer
    Public DriverCardCount As Integer
    Public Process_Online_Flag As Boolean
    Public Online_Count As Short
    Public Quiet_Start As Integer
    Public Time_Restore As Integer
    Public No_Events As Integer
    Public AliasRID As Integer
    Public AliasID As UInteger
    Public Middleware_Flag As Integer
    Public Speed_Delay As Integer
    Public Speed_Interval As Integer
    Public No_Card_Update As Integer
    Public Process_Flag As Boolean
    Public Controller_Description As Integer
    Public IP_Address As String
    Public Web_IP As String
    Public SDK_Port As Double
    Public gbl_Data As String
    Public gbl_Header As Long
    Public DriverMode As Integer
    Public ZULU_Time As Integer
    ''' <summary>
    ''' Signed Int32 form of the Win32 predefined key 0x80000002.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = -2147483646

    Public Driver_Service As Short
    Public UK_Date As Short

    Public Max_Regions As Short
    Public RegDesc() As String
    Public Debug_Mode As Short
    Public SQL_Server As Short
    Public SQL_AppRole As Integer
    Public DB_AppName As String
    Public DB_AppPassword As String
    Public LocalPath As String
    Public SitePath As String

    Public DB_UserName As String
    Public DB_Password As String
    Public DB_Timeout As Integer
    Public TimerCount As Short
    Public TimerEventCount As Short
    Public Write_Out As Boolean

    Public gbl_errnum As Integer

    ''' <summary>
    ''' hAdr and Controller share the same controller index. An IntPtr.Zero handle marks a slot with
    ''' no open ZK connection, and DisRecon relies on that.
    ''' </summary>
    Public hAdr() As IntPtr
    Public Controller() As Controller_Type
    Public Write_Status() As Short
    Public dll_ver As String
    Public DB_CNX As DB_Con
    Public DB_Access As ADODB.Connection
    Public DB_Hardware As ADODB.Connection
    Public Utag_Counter As Integer = 0

    Public Start As Boolean
    Public FileRead As Boolean
    Public Exec_Flag As Boolean = False

    Public GMT As Double
    Public CNID As String
    Public C1 As String
    Public C2 As String

    Public PID As Single
    Public Padr As String
    Public Pdat As String

    Public Max_Access_Levels As Short
    Public Max_PIN_Digits As Short
    Public Issue_Code As Short
    Public APB_Location As Short
    Public Activation_Date As Short
    Public Deactivation_Date As Short
    Public Vacation_Date As Short
    Public Upgrade_Date As Short
    Public Trigger_Code_Entries As Short
    Public Use_Limit As Short
    Public APB_Save_Time As Short
    Public Precision_Access As Short
    Public Asset_Group As Short
    Public ACL_CARD_MAX As Short

    Public Const Max_Log_File_Size As Integer = 50000

    Public Const Action_Max As Short = 1000
    Public Const Trigger_Max As Short = 1000

    Private _commandQueueProcessingLock As New Object

    Private lockThis As Object = New Object()

    Private lockStatusUpdate As Object = New Object()

    ''' <summary>
    ''' Replaces the handle in slot ca with a fresh connection, and does nothing when the slot holds
    ''' no handle. Because of On Error Resume Next, a failing ZK call or a bad index is skipped
    ''' instead of raised.
    ''' </summary>
    Public Sub DisRecon(ByVal ca As UInteger)
        On Error Resume Next
        If IntPtr.Zero <> hAdr(ca) Then
            ' lockThis makes the disconnect-and-reconnect steps run one thread at a time.
            SyncLock lockThis
                ZK.Disconnect(hAdr(ca))
                ' Types 0 and 4 use TCP on port 4370, and every other type uses RS485. For
                ' example, Port 3, Baud_Rate 9600 and Physical_Address 1 give
                ' "port=COM3,baudrate=9600bps,deviceid=1".
                Select Case Controller(ca).Connection_Type
                    Case 0, 4
                        ' With no IP here, or Port 0 below, no reconnect is attempted and hAdr(ca)
                        ' keeps its previous value.
                        If Controller(ca).IP <> "" Then
                            hAdr(ca) = ZK.Connect("protocol=TCP,ipaddress=" & Controller(ca).IP & ",port=4370,timeout=2000,passwd=")
                        End If
                    Case Else
                        If Controller(ca).Port > 0 Then
                            hAdr(ca) = ZK.Connect("protocol=RS485,port=COM" & CStr(Controller(ca).Port) & ",baudrate=" & CStr(Controller(ca).Baud_Rate) & "bps,deviceid=" & CStr(Controller(ca).Physical_Address) & ",timeout=2000,passwd=")
                        End If
                End Select
            End SyncLock

            ' Checked outside the lock. A zero handle from Connect means the reconnect failed, so
            ' the controller is taken offline.
            If IntPtr.Zero = hAdr(ca) Then
                Go_Offline(CShort(ca))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs macro m as defined for controller address src. The query keeps only the command numbers
    ''' handled below, and src has its single quotes doubled so that it fits inside the T-SQL
    ''' literal.
    ''' </summary>
    Public Sub Execute_SysMacro(ByVal m As Short, ByVal src As String)
        On Error GoTo L2
        Dim Command As String = ""

        Dim db_rs As ADODB.Recordset
        Dim dot As Short
        Dim select_rs As ADODB.Recordset
        Dim address As Short
        Dim subaddress As Short

        Dim File_Path As String = ""
        Dim File_Name As String = ""

        Dim rc As Integer
        Dim Daddress As String = ""
        Dim cad As String = ""

        ' Client-side forward-only cursor on DB_Hardware. Command 35 repeats these settings for
        ' its device lookup.
        db_rs = New ADODB.Recordset
        db_rs.ActiveConnection = DB_Hardware
        db_rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        db_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        db_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        db_rs.Open(OS.IS2_Lib.TSQL("select address,property1,property2,property3,command,message from macros where macro_id = " & CStr(m) & " and controller_address = '" & Replace(src, "'", "''") & "' and (command=2 or command=3 or command=4 or command=19 or command =26 or command=30 or command =31 or command = 33 or command = 34 or command =35 or command=36)"))
        gbl_errnum = 0
        Do Until db_rs.EOF
            ' db_err_proc is checked before each row, and a True result ends the loop.
            If db_err_proc() Then Exit Do

            ' The "0" prefix makes a Null or empty field read as 0. For example, "26" becomes
            ' "026", Val gives 26, and Command holds "26". The number drives the outer Select and
            ' the string drives the inner one.
            Command = CStr(Val("0" & db_rs.Fields("command").Value))
            ' Computed for every row, but only command 26 uses it, as the mail subject and inside
            ' the body. Commands 2-4, 30, 34, 35 and 36 overwrite it with the row's address.
            Daddress = r_Macro("Description", "macro_descriptions", src, m)
            Select Case Val(Command)
                ' For "17000.12.O3", dot is 6 and cad is "17000". The second dot is at position 9,
                ' Left gives "17000.12", and so subaddress is 12.
                Case 2 To 4
                    Daddress = "" & db_rs.Fields("address").Value
                    cad = Daddress
                    dot = CShort(InStr(cad, "."))
                    cad = Left(cad, dot - 1)
                    address = CShort(InStr(dot + 1, Daddress, "."))
                    subaddress = CShort(Mid(Left(Daddress, address - 1), dot + 1))
                    ' Rows addressed to this driver's own number do nothing here. Other drivers
                    ' get a request at RemotePath\Drivers\<number>.
                    If Driver_ID = CDbl(cad) Then
                    Else
                        cad = RemotePath & "\Drivers\" & cad
                        address = CShort(db_rs.Fields("property1").Value)
                        Select Case Command
                            Case Is = "2"
                                ' dot is reused for the number after the first "O", so "...O3"
                                ' gives 3, sent as "003". property1 is padded to five digits and
                                ' subaddress to three.
                                dot = CShort(InStr(Daddress, "O"))
                                dot = CShort(Val(Mid(Daddress, dot + 1)))
                                DynScrn_Req(cad,
                                "002 0Ecn" &
                                Right("000" & CStr(dot), 3) &
                                Right("00000" & CStr(address), 5) &
                                "00" &
                                Right("000" & CStr(subaddress), 3)
                                )
                            ' Same fields as command 2, but zeros take the place of property1.
                            Case Is = "3"
                                dot = CShort(InStr(Daddress, "O"))
                                dot = CShort(Val(Mid(Daddress, dot + 1)))
                                DynScrn_Req(cad,
                                "002 0Ecn" &
                                Right("000" & CStr(dot), 3) &
                                "0000000" &
                                Right("000" & CStr(subaddress), 3)
                                )
                            ' This request has neither property1 nor the zero block.
                            Case Is = "4"
                                dot = CShort(InStr(Daddress, "O"))
                                dot = CShort(Val(Mid(Daddress, dot + 1)))
                                DynScrn_Req(cad,
                                "002 09cf" &
                                Right("000" & CStr(dot), 3) &
                                "00" &
                                Right("000" & CStr(subaddress), 3)
                                )
                        End Select
                    End If
                Case Is = 30
                    Daddress = "" & db_rs.Fields("address").Value
                    cad = Daddress
                    dot = CShort(InStr(cad, "."))
                    cad = Left(cad, dot - 1)
                    If Driver_ID = CDbl(cad) Then
                    Else
                        address = CShort(InStr(dot + 1, Daddress, "."))
                        subaddress = CShort(Mid(Left(Daddress, address - 1), dot + 1))
                        ' The last character of the address supplies a one-digit value.
                        dot = CShort(Right(Daddress, 1))
                        cad = RemotePath & "\Drivers\" & cad
                        ' Reduced to a flag: 0 stays 0 and any positive value becomes 1. The "0"
                        ' prefix keeps Val from returning a negative number.
                        address = CShort(Val("0" & db_rs.Fields("property3").Value))
                        If address > 0 Then
                            address = 1
                        End If
                        ' The message is padded with spaces or cut so that it is always exactly 32
                        ' characters. For example, "Door" is followed by 28 spaces.
                        DynScrn_Req(cad,
                        "002 2Edm" &
                        CStr(dot) &
                        CStr(Val("0" & db_rs.Fields("property1").Value)) &
                        CStr(address) &
                        Right("00000" & db_rs.Fields("property2").Value, 5) &
                        Left(db_rs.Fields("message").Value & Space(32), 32) &
                        "00" &
                        Right("000" & CStr(subaddress), 3)
                        )
                    End If
                Case Is = 19
                    File_Name = "" & db_rs.Fields("message").Value
                    If OS.Display_MCS Then Add_List("Command File- " & File_Name)
                    ' Copies the named file from LocalPath\Data into LocalPath\Commands under a
                    ' new cf<utag>.cm0 name, and leaves the source file in place.
                    FileCopy(LocalPath & "\Data\" & File_Name, LocalPath & "\Commands\cf" & CStr(utag()) & ".cm0")
                Case Is = 26
                    File_Name = "" & db_rs.Fields("message").Value
                    ' Commands 26, 31 and 33 each write an OS section into a new .IS2 file in
                    ' RemotePath, named from the computer name, the kind and lastmod(). They then
                    ' start is2_shell with that file name. Window style 0 runs it hidden, and rc
                    ' receives the process id.
                    File_Path = OS.ComputerName & "_email" & CStr(OS.IS2_Lib.lastmod()) & ".IS2"
                    rc = WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & File_Path)
                    rc = WritePrivateProfileString("OS", "To", File_Name, RemotePath & "\" & File_Path)
                    rc = WritePrivateProfileString("OS", "Subject", Daddress, RemotePath & "\" & File_Path)
                    ' Command is reused for the body text, so an error later in this row reports
                    ' this text in errName.
                    Command = "IS2000 executed Macro """ & Daddress & """"
                    rc = WritePrivateProfileString("OS", "Body", Command, RemotePath & "\" & File_Path)
                    rc = Shell(RemotePath & "\is2_shell " & File_Path, 0)
                Case Is = 31
                    File_Name = "" & db_rs.Fields("message").Value
                    File_Path = OS.ComputerName & "_shell" & CStr(OS.IS2_Lib.lastmod()) & ".IS2"
                    rc = WritePrivateProfileString("OS", "Command", "Shell", RemotePath & "\" & File_Path)
                    rc = WritePrivateProfileString("OS", "Path", File_Name, RemotePath & "\" & File_Path)
                    rc = Shell(RemotePath & "\is2_shell " & File_Path, 0)
                Case Is = 33
                    File_Name = "" & db_rs.Fields("message").Value
                    File_Path = OS.ComputerName & "_url" & CStr(OS.IS2_Lib.lastmod()) & ".IS2"
                    rc = WritePrivateProfileString("OS", "Command", "URL", RemotePath & "\" & File_Path)
                    rc = WritePrivateProfileString("OS", "URL", File_Name, RemotePath & "\" & File_Path)
                    rc = Shell(RemotePath & "\is2_shell " & File_Path, 0)
                    If OS.Display_MCS Then Add_List(src & ":" & File_Name)
                Case Is = 34
                    Daddress = CStr(db_rs.Fields("address").Value)
                    cad = Daddress
                    ' The controller type picks the request format. Types 17000 and 18000 each
                    ' have three variants chosen by property2 (1, 2 or 3), and any other type or
                    ' property2 value sends nothing.
                    rc = OS.IS2_Lib.Return_Controller_Type(cad)
                    dot = CShort(InStr(cad, "."))
                    Daddress = RemotePath & "\Drivers\" & Left(cad, dot - 1)
                    address = CShort(db_rs.Fields("property1").Value)
                    Select Case rc
                        Case Is = 17000 ' IS1000
                            Select Case db_rs.Fields("property2").Value
                                Case Is = 1
                                    ' Up to four characters after the first dot are right-aligned
                                    ' into three digits, so "17000.5" gives "005". property1 is
                                    ' sent as two digits, so 7 becomes "07".
                                    DynScrn_Req(Daddress, "001 " & Right("000" & Mid(cad, dot + 1, 4), 3) & " !C" & Right("00" & address, 2) & ",NN")
                                Case Is = 2
                                    DynScrn_Req(Daddress, "001 " & Right("000" & Mid(cad, dot + 1, 4), 3) & " !C" & Right("00" & address, 2) & ",YY")
                                Case Is = 3
                                    DynScrn_Req(Daddress, "001 " & Right("000" & Mid(cad, dot + 1, 4), 3) & " !O" & Right("00" & address, 2) & ",")
                            End Select
                        Case Is = 18000 ' IS2000
                            Select Case db_rs.Fields("property2").Value
                                Case Is = 1
                                    DynScrn_Req(Daddress, "001 " & Right("000" & Mid(cad, dot + 1, 4), 3) & " ARM " & Right("00" & address, 2))
                                Case Is = 2
                                    DynScrn_Req(Daddress, "001 " & Right("000" & Mid(cad, dot + 1, 4), 3) & " ARM1 " & Right("00" & address, 2))
                                Case Is = 3
                                    DynScrn_Req(Daddress, "001 " & Right("000" & Mid(cad, dot + 1, 4), 3) & " DISARM " & Right("00" & address, 2))
                            End Select
                    End Select
                Case Is = 35
                    Daddress = CStr(db_rs.Fields("address").Value)
                    ' Looks up the device at <address>.C<property1>, so address "17000.2" with
                    ' property1 4 gives "17000.2.C4". Video_CMD receives its alarm_message and
                    ' property2, and the result is sent as a URL request in the same way as
                    ' command 33. If no device row is found, nothing is sent.
                    cad = Daddress & ".C" & CStr(Val("0" & db_rs.Fields("property1").Value))
                    select_rs = New ADODB.Recordset
                    select_rs.ActiveConnection = DB_Hardware
                    select_rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                    select_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                    select_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    select_rs.Open(OS.IS2_Lib.TSQL("select alarm_message from devices where address = '" & Replace(cad, "'", "''") & "'"))
                    gbl_errnum = 0
                    If Not select_rs.EOF Then
                        cad = "" & select_rs.Fields("alarm_message").Value
                        File_Name = Video_CMD(CShort(Val("0" & db_rs.Fields("property2").Value)), 30000, cad) & ""
                        cad = OS.ComputerName & "_url" & CStr(OS.IS2_Lib.lastmod()) & ".IS2"
                        rc = WritePrivateProfileString("OS", "Command", "URL", RemotePath & "\" & cad)
                        rc = WritePrivateProfileString("OS", "URL", File_Name, RemotePath & "\" & cad)
                        rc = Shell(RemotePath & "\is2_shell " & cad, 0)
                    End If
                    ' select_rs is opened and closed within each command-35 row.
                    select_rs.Close()
                Case Is = 36
                    File_Name = "" & db_rs.Fields("message").Value
                    Daddress = "" & db_rs.Fields("address").Value
                    cad = Daddress
                    dot = CShort(InStr(cad, "."))
                    cad = Left(cad, dot - 1)
                    address = CShort(InStr(dot + 1, Daddress, "."))
                    subaddress = CShort(Mid(Left(Daddress, address - 1), dot + 1))
                    If Driver_ID = CDbl(cad) Then
                    Else
                        cad = RemotePath & "\Drivers\" & cad
                        ' The message text goes first, followed by the three-digit subaddress, so
                        ' subaddress 7 becomes "007".
                        DynScrn_Req(cad, "005 " & File_Name & Right("000" & CStr(subaddress), 3))
                    End If
            End Select
            db_rs.MoveNext()
        Loop
        db_rs.Close()
        Exit Sub
' Any runtime error lands here and is logged with the current Command value. Resume Next then
' continues at the statement after the one that failed.
L2:
        errName = "err_SysMacro:  Command=" & Command
        show_err("Execute_SysMacro:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' ReadOnly fixes the queue and its lock for the module's lifetime. Queue(Of T) is not
    ''' thread-safe on its own, so every access to it needs to go through one shared lock.
    ''' </summary>
    Private ReadOnly _eventQueue As New Queue(Of IS2000Common.ISMessage)
    Private ReadOnly _eventLock As New Object
    Private _eventProcessing As Boolean = False

    Private _iniLock As New Object

    Public Global_Count As Short = 0


End Module
