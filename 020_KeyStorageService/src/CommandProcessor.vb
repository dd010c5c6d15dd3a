' Runs stored system macros for this driver and holds the module-wide state the rest of the driver
' shares. Execute_SysMacro reads the macro rows for one macro and source controller from the
' hardware database. It turns each row into an action: a request written into another driver's
' folder through DynScrn_Req, a command file copied into the local Commands folder, or an INI
' request file that is then handed to is2_shell. INI writes go through
' WritePrivateProfileStringIS, so threads take turns on one lock. Write_DevDesc copies device
' descriptions for one controller into that controller's status file. Both procedures read
' DB_Hardware, Driver_ID and the path globals, so those must be set before either is called.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading
Imports IS2000Common

Partial Module CommandProcessor

    ' Timer callback and variables
    Private _eventTimer As Threading.Timer
    Private _eventTimerCallback As TimerCallback

    Public RMS_Counter As Integer = 0
    ''' <summary>
    ''' Error flag shared across the module: it is cleared to 0 right after each recordset Open
    ''' here, and any value above 0 ends the macro loop in Execute_SysMacro before its next row.
    ''' </summary>
    Public gbl_errnum As Integer
    Public Start As Boolean
    Public Exec_Flag As Boolean = False
    'Controller global variables
    Public Controller() As Controller_Type
    Public FileRead As Boolean
    Public GmtOffset As Double
    Public EventSequence, EventData2Text As String
    Public PID As Single
    Public Padr, Pdat As String
    ''' <summary>
    ''' This driver's own number. Address-based macro commands skip rows whose first dot-separated
    ''' part equals it, and Write_DevDesc uses it as the first part of its device address pattern.
    ''' </summary>
    Public Driver_ID As Integer
    Public Const Driver_Num As Integer = 9000
    Public CurrentController As Short
    Public Driver_Name As String
    Public DB_CNX As DatabaseConnections
    Public DB_Access As ADODB.Connection
    ''' <summary>
    ''' The connection that every recordset in this module is opened on.
    ''' </summary>
    Public DB_Hardware As ADODB.Connection
    Public DB_Events As ADODB.Connection
    Public Const Max_CNRs As Short = 255
    Public Max_Access_Levels As Short
    Public gbl_Data As String
    Public gbl_Header As Long
    Public Shutdown_Flag As Boolean
    Public Write_Out As Boolean
    Public logfilesize As Double
    Public RemotePath As String
    Public Process_Flag As Boolean
    Public DriverMode As Integer
    ''' <summary>
    ''' The registry root handle value for HKEY_LOCAL_MACHINE as the Windows API defines it.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Offline_Delay As Integer
    Public Web_IP As String
    Public SDK_Port As Double    ' Port ID
    Public Write_Status() As Short
    Public dlindex As Integer
    Public DllVersion As String
    Public errName As String
    Public checknum() As Short
    Public StandAlone_Mode As Integer
    Public HardwareVersions() As String
    Public TimerCount As Short
    Public TimerEventCount As Short
    Public Global_Count As Short = 0
    Public Const Max_Log_File_Size As Integer = 50000
    Public Badge_Length As Byte
    Public Reissue_Length As Byte
    Public Process_Online_Flag As Boolean
    Public Online_Count As Short
    Public IP_Address As String
    ''' <summary>
    ''' VB array bounds are inclusive, so this is 257 by 34 flags (indices 0 to 256 and 0 to 33);
    ''' timeschedule_scrn below is likewise 257 by 100.
    ''' </summary>
    Public Lock_Info_Flag(256, 33) As Boolean
    Public timeschedule_scrn(256, 99) As Short
    Public Controller_Description As Integer
    Public ZULU_Time As Integer
    Public TCP_IP As String
    Public TCP_Port As Short
    Public UK_Date As Short
    Public Max_Regions As Short
    Public RegDesc() As String
    Public DB_AppName As String
    Public DB_AppPassword As String
    Public LocalPath As String
    Public SitePath As String
    Public DB_UserName As String
    Public DB_Password As String
    Public DB_Timeout As Integer
    Public SQL_Server As Short
    Public Debug_Mode As Short
    Public SQL_AppRole As Integer
    Public Issue_Code, APB_Location As Short
    Public Activation_Date, Deactivation_Date, Vacation_Date, Upgrade_Date, Trigger_Code_Entries, Use_Limit, APB_Save_Time, Precision_Access As Short
    Public Asset_Group As Short
    Public PollDriver() As Short
    Public Const Action_Max As Short = 1000
    Public Const Trigger_Max As Short = 1000
    Public ACL_CARD_MAX As Short
    Public Max_Events As Double
    Public Const MAX_ACR_PER_WAP As Short = 2
    Public Const MAX_Inputs_PER_WAP As Short = 16
    Public Const MAX_Outputs_PER_WAP As Short = 16

    Private Const TIMER_START_DELAY As Integer = 1000 ' start event timer after this many ms
    Private Const EVENT_CHECK_INTERVAL As Integer = 50 ' check flag or queue every this many ms

    Private ReadOnly _eventQueue As New Queue(Of ISMessage)()
    Private ReadOnly _eventLock As New Object()
    Private _eventProcessing As Boolean = False
    ''' <summary>
    ''' Held by WritePrivateProfileStringIS, so only one thread at a time writes an INI file through
    ''' it.
    ''' </summary>
    Private _iniLock As New Object()
    Private _writeAlarmLock As New Object()

    ''' <summary>
    ''' Wide-character kernel32 INI read; VBByRefStr marshaling lets the API copy the value back
    ''' into lpReturnedString, which must already hold at least nSize characters.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="GetPrivateProfileStringW", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True)> Public Function GetPrivateProfileString(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDefault As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpReturnedString As String, ByVal nSize As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
    End Function
    ''' <summary>
    ''' Wide-character kernel32 INI write; it creates the file, section or key when absent and sets
    ''' the key to lpString.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="WritePrivateProfileStringW", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True)> Public Function WritePrivateProfileString(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpApplicationName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' Takes its strings ByVal, so the ByRef marshaling of the raw declaration works on local
    ''' copies and never alters the caller's variables. It holds _iniLock for the write so two
    ''' threads filling the same request file cannot interleave.
    ''' </summary>
    Public Function WritePrivateProfileStringIS(ByVal lpApplicationName As String,
                                                ByVal lpKeyName As String,
                                                ByVal lpString As String,
                                                ByVal lpFileName As String) As Integer
        SyncLock (_iniLock)
            WritePrivateProfileString(lpApplicationName, lpKeyName, lpString, lpFileName)
        End SyncLock
    End Function

    Public Sub Execute_SysMacro(ByVal m As Short, ByVal src As String)
        ' With this handler, an error in any row is reported and execution resumes at the
        ' following statement instead of leaving the procedure.
        On Error GoTo err_SysMacro
        Dim cmdval As String = ""
        ' Cleared at the start of every row and set only by the error handler; the address-based
        ' cases test it just before building their request.
        Dim rowFailed As Boolean = False
        ' A nonzero StandAlone_Mode makes the whole procedure a no-op.
        If StandAlone_Mode = 0 Then
            Dim Macro_Value As Short
            Dim DU As String = ""
            Dim dot As Short
            Dim MD1 As String = ""
            Dim MD2 As String = ""
            Dim Prop_Num As Short
            Dim rc As Integer
            Dim tmp As String = ""
            Dim Rs As ADODB.Recordset
            Dim Macro As Short
            Dim rs2 As ADODB.Recordset
            Rs = New ADODB.Recordset
            With Rs
                .ActiveConnection = DB_Hardware
                .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                .LockType = ADODB.LockTypeEnum.adLockOptimistic
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' The forward-only cursor reads each matching row once. src has its quotes doubled
                ' so it stays inside its SQL literal, and only the listed command codes come back.
                .Open(SystemApi.IS2_Lib.TSQL("select address,property1,property2,property3,command,message from macros where macro_id = " & CStr(m) & " and controller_address = '" & Replace(src, "'", "''") & "' and (command=2 or command=3 or command=4 or command=19 or command =26 or command=30 or command =31 or command = 33 or command = 34 or command =35 or command=36)"))
                gbl_errnum = 0
                Do While Not .EOF
                    If gbl_errnum > 0 Then Exit Do
                    rowFailed = False
                    ' Prefixing "0" turns an empty or non-numeric command into 0, which matches no
                    ' Case, so such a row is skipped.
                    cmdval = CStr(Val("0" & .Fields("command").Value))
                    ' Fetched for every row, but only the email case keeps it; the address-based
                    ' cases overwrite DU with the row's address.
                    DU = r_Macro("Description", "macro_descriptions", src, m)
                    Select Case Val("0" & cmdval)
                        ' Needs an address with at least two dots. The part before the first dot
                        ' picks the target driver, the part between the first two dots becomes the
                        ' closing three-digit value, and the digits after the first letter O
                        ' become the leading number. Example: address 12.3.O5 with property1 42
                        ' under command 2 sends "002 0Ecn" + "005" + "00042" + "00" + "003" to
                        ' RemotePath\Drivers\12.
                        Case 2 To 4
                            DU = "" & .Fields("address").Value
                            MD1 = DU
                            dot = InStr(MD1, ".")
                            MD1 = Left(MD1, dot - 1)
                            Prop_Num = InStr(dot + 1, DU, ".")
                            Macro_Value = CShort(Mid(Left(DU, Prop_Num - 1), dot + 1))
                            ' Rows addressed to this driver's own number are left alone; only
                            ' another driver's folder under RemotePath\Drivers receives a request.
                            If Driver_ID <> CDbl(MD1) Then
                                If rowFailed Then GoTo next_row
                                MD1 = RemotePath & "\Drivers\" & MD1
                                Prop_Num = CShort(.Fields("property1").Value)
                                ' Commands 2 and 3 differ only in the middle field: 2 sends
                                ' property1 as five zero-padded digits, 3 sends seven zeros.
                                ' Command 4 uses the shorter 09cf form with no property.
                                Select Case cmdval
                                    Case 2
                                        Macro = InStr(DU, "O")
                                        Macro = CShort(Val("0" & Mid(DU, Macro + 1)))
                                        ' Right with a zero prefix pads to a fixed width and keeps
                                        ' only the last digits, so a number such as 1234 would go
                                        ' out as 234.
                                        SystemApi.IS2_Lib.DynScrn_Req(MD1, "002 0Ecn" & Right("000" & CStr(Macro), 3) & Right("00000" & CStr(Prop_Num), 5) & "00" & Right("000" & CStr(Macro_Value), 3), "")
                                    Case 3
                                        Macro = InStr(DU, "O")
                                        Macro = CShort(Val("0" & Mid(DU, Macro + 1)))
                                        SystemApi.IS2_Lib.DynScrn_Req(MD1, "002 0Ecn" & Right("000" & CStr(Macro), 3) & "0000000" & Right("000" & CStr(Macro_Value), 3), "")
                                    Case 4
                                        Macro = InStr(DU, "O")
                                        Macro = CShort(Val("0" & Mid(DU, Macro + 1)))
                                        SystemApi.IS2_Lib.DynScrn_Req(MD1, "002 09cf" & Right("000" & CStr(Macro), 3) & "00" & Right("000" & CStr(Macro_Value), 3), "")
                                End Select
                            End If
                        Case 30
                            DU = "" & .Fields("address").Value
                            MD1 = DU
                            'Get Controller Address (0.0)
                            dot = InStr(MD1, ".")
                            MD1 = Left(MD1, dot - 1)
                            If Driver_ID <> CDbl(MD1) Then
                                Prop_Num = InStr(dot + 1, DU, ".")
                                Macro_Value = CShort(Mid(Left(DU, Prop_Num - 1), dot + 1))
                                ' The address must end in a digit, which becomes the single digit
                                ' right after "2Edm".
                                Macro = CShort(Right(DU, 1))
                                If rowFailed Then GoTo next_row
                                MD1 = RemotePath & "\Drivers\" & MD1
                                ' Any positive property3 is sent as 1, so this field is always one
                                ' digit, 0 or 1.
                                Prop_Num = CShort(Val("0" & .Fields("property3").Value))
                                If Prop_Num > 0 Then Prop_Num = 1
                                ' The message is padded with spaces or cut to exactly 32
                                ' characters, and property2 is padded to five digits. property1 is
                                ' sent as a plain number of whatever width it has.
                                SystemApi.IS2_Lib.DynScrn_Req(MD1, "002 2Edm" & CStr(Macro) & CStr(Val("0" & .Fields("property1").Value)) & CStr(Prop_Num) & Right("00000" & .Fields("property2").Value, 5) & Left(.Fields("message").Value & Space(32), 32) & "00" & Right("000" & CStr(Macro_Value), 3), "")
                            End If
                        ' Copies the file named in message from LocalPath\Data into
                        ' LocalPath\Commands, taking a fresh tag from GenerateUniqueTag for the
                        ' new cf…cm0 name.
                        Case 19
                            tmp = "" & .Fields("message").Value
                            If SystemApi.Display_MCS = True Then
                                Add_List("Command File- " & tmp)
                            End If
                            FileCopy(LocalPath & "\Data\" & tmp, LocalPath & "\Commands\cf" & GenerateUniqueTag() & ".cm0")
                        ' Builds an [OS] request file in RemotePath, named from the computer name
                        ' and lastmod(). It writes every key and only then starts is2_shell on it
                        ' with window style 0, which runs it hidden.
                        Case 26
                            ' Get Comma delimited email addresses
                            tmp = "" & .Fields("message").Value
                            ' Create the file
                            MD2 = SystemApi.ComputerName & "_email" & SystemApi.IS2_Lib.lastmod() & ".IS2"
                            ' Command="EMail"
                            rc = WritePrivateProfileStringIS("OS", "Command", "EMail", RemotePath & "\" & MD2)
                            'To="(whom)"
                            rc = WritePrivateProfileStringIS("OS", "To", tmp, RemotePath & "\" & MD2)
                            'Subject="(macro description)"
                            rc = WritePrivateProfileStringIS("OS", "Subject", DU, RemotePath & "\" & MD2)
                            ' Body="IS2000 executed Macro <name>"
                            cmdval = "IS2000 executed Macro """ & DU & """"
                            rc = WritePrivateProfileStringIS("OS", "Body", cmdval, RemotePath & "\" & MD2)
                            ' Use the Shell command to run the file
                            rc = Shell(RemotePath & "\is2_shell " & MD2, 0)
                        ' Same request-file pattern, with Command=Shell and the message as the
                        ' Path to run.
                        Case 31
                            tmp = "" & .Fields("message").Value
                            ' Create the file
                            MD2 = SystemApi.ComputerName & "_shell" & SystemApi.IS2_Lib.lastmod() & ".IS2"
                            ' Command="Shell"
                            rc = WritePrivateProfileStringIS("OS", "Command", "Shell", RemotePath & "\" & MD2)
                            'Path="(path)"
                            rc = WritePrivateProfileStringIS("OS", "Path", tmp, RemotePath & "\" & MD2)
                            ' Use the Shell command to run the file
                            rc = Shell(RemotePath & "\is2_shell " & MD2, 0)
                        ' URL request with the same write-then-is2_shell order. The URL is also
                        ' echoed to the list with its source controller when Display_MCS is on.
                        Case 33
                            tmp = "" & .Fields("message").Value
                            MD2 = SystemApi.ComputerName & "_url" & SystemApi.IS2_Lib.lastmod() & ".IS2"
                            ' Command="URL"
                            rc = WritePrivateProfileStringIS("OS", "Command", "URL", RemotePath & "\" & MD2)
                            'URL="(url)"
                            rc = WritePrivateProfileStringIS("OS", "URL", tmp, RemotePath & "\" & MD2)
                            ' Use the Shell command to run the file
                            rc = Shell(RemotePath & "\is2_shell " & MD2, 0)
                            If SystemApi.Display_MCS = True Then
                                Add_List(src & ":" & tmp)
                            End If
                        ' Unlike the other address cases, this one does not compare against
                        ' Driver_ID. The controller type picks the syntax: 17000 sends !C…,NN,
                        ' !C…,YY or !O… for property2 1 to 3, and 18000 sends ARM, ARM1 or DISARM.
                        ' Any other type or property2 value sends nothing, and property1 is sent
                        ' as two digits.
                        Case 34
                            ' issue control on/off
                            MD1 = .Fields("address").Value
                            MD2 = MD1
                            'Get Controller type
                            rc = SystemApi.IS2_Lib.Return_Controller_Type(MD2)
                            dot = InStr(MD2, ".")
                            MD1 = RemotePath & "\Drivers\" & Left(MD2, dot - 1)
                            Prop_Num = CShort(.Fields("property1").Value)
                            Select Case rc
                                Case 17000
                                    Select Case .Fields("property2").Value
                                        Case 1
                                            ' The controller field is the last three characters of
                                            ' up to four after the first dot, zero-padded; for
                                            ' address 12.7 that gives 007.
                                            SystemApi.IS2_Lib.DynScrn_Req(MD1, "001 " & Right("000" & Mid(MD2, dot + 1, 4), 3) & " !C" & Right("00" & CStr(Prop_Num), 2) & ",NN", "")
                                        Case 2
                                            SystemApi.IS2_Lib.DynScrn_Req(MD1, "001 " & Right("000" & Mid(MD2, dot + 1, 4), 3) & " !C" & Right("00" & CStr(Prop_Num), 2) & ",YY", "")
                                        Case 3
                                            SystemApi.IS2_Lib.DynScrn_Req(MD1, "001 " & Right("000" & Mid(MD2, dot + 1, 4), 3) & " !O" & Right("00" & CStr(Prop_Num), 2) & ",", "")
                                    End Select
                                Case 18000
                                    Select Case .Fields("property2").Value
                                        Case 1 ' Arm
                                            SystemApi.IS2_Lib.DynScrn_Req(MD1, "001 " & Right("000" & Mid(MD2, dot + 1, 4), 3) & " ARM " & Right("00" & CStr(Prop_Num), 2), "")
                                        Case 2 ' Arm 1
                                            SystemApi.IS2_Lib.DynScrn_Req(MD1, "001 " & Right("000" & Mid(MD2, dot + 1, 4), 3) & " ARM1 " & Right("00" & CStr(Prop_Num), 2), "")
                                        Case 3
                                            SystemApi.IS2_Lib.DynScrn_Req(MD1, "001 " & Right("000" & Mid(MD2, dot + 1, 4), 3) & " DISARM " & Right("00" & CStr(Prop_Num), 2), "")
                                    End Select
                            End Select
                        ' Looks up the device at address.C<property1>. When it exists, its
                        ' alarm_message and property2 become a URL through Video_CMD; with no
                        ' device row, nothing is sent.
                        Case 35 ' Video Control
                            MD1 = .Fields("address").Value
                            MD2 = MD1 & ".C" & CStr(Val("0" & .Fields("property1").Value))
                            rs2 = New ADODB.Recordset
                            With rs2
                                .ActiveConnection = DB_Hardware
                                .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                .LockType = ADODB.LockTypeEnum.adLockOptimistic
                                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                .Open(SystemApi.IS2_Lib.TSQL("select alarm_message from devices where address = '" & Replace(MD2, "'", "''") & "'"))
                                gbl_errnum = 0
                                If Not .EOF Then
                                    MD2 = "" & .Fields("alarm_message").Value
                                    ' Inside the With rs2 block, Rs is named explicitly so
                                    ' property2 comes from the macro row and not the device row.
                                    tmp = DriverCommands.Video_CMD(CShort(Val("0" & Rs.Fields("property2").Value)), 30000, MD2) & ""
                                    MD2 = SystemApi.ComputerName & "_url" & SystemApi.IS2_Lib.lastmod() & ".IS2"
                                    ' Command="URL"
                                    rc = WritePrivateProfileStringIS("OS", "Command", "URL", RemotePath & "\" & MD2)
                                    'URL="(url)"
                                    rc = WritePrivateProfileStringIS("OS", "URL", tmp, RemotePath & "\" & MD2)
                                    ' Use the Shell command to run the file
                                    rc = Shell(RemotePath & "\is2_shell " & MD2, 0)
                                End If
                                .Close()
                            End With
                        ' Uses the same address parsing as commands 2 to 4. The message goes
                        ' unpadded between "005 " and the three-digit value, so its length sets
                        ' the request's length.
                        Case 36
                            tmp = "" & .Fields("message").Value
                            DU = "" & .Fields("address").Value
                            MD1 = DU
                            dot = InStr(MD1, ".")
                            MD1 = Left(MD1, dot - 1)
                            Prop_Num = InStr(dot + 1, DU, ".")
                            Macro_Value = CShort(Mid(Left(DU, Prop_Num - 1), dot + 1))
                            If Driver_ID <> CDbl(MD1) Then
                                If rowFailed Then GoTo next_row
                                MD1 = RemotePath & "\Drivers\" & MD1
                                SystemApi.IS2_Lib.DynScrn_Req(MD1, "005 " & tmp & Right("000" & CStr(Macro_Value), 3), "")
                            End If
                    End Select
' Reached at the end of every Case and by the GoTo from a failed row, so each path advances the
' cursor exactly once.
next_row:
                    .MoveNext()
                Loop
                .Close()
            End With
        End If
        ' Keeps a normal finish from falling into the handler.
        Exit Sub
err_SysMacro:
        ' cmdval holds the failing row's command number. If the email case had already reached its
        ' body step, it holds the mail body text instead.
        errName = "err_SysMacro:  Command=" & cmdval
        show_err("Execute_SysMacro:  " & Err.Description)

        ' Execution picks up at the statement after the one that failed. A row whose address
        ' fails to parse sends no driver request. show_err has set gbl_errnum, so the loop
        ' then stops before the next macro row.
        rowFailed = True
        Resume Next
    End Sub

    ''' <summary>
    ''' cc is the controller number within this driver. The LIKE pattern picks devices addressed
    ''' Driver_ID.cc.&lt;anything&gt;.A&lt;n&gt;, and the number after A names the Description key.
    ''' Example: with Driver_ID 12 and cc 5, device 12.5.2.A7 writes its description as Description7
    ''' under Status_Controllers in \Status\Controller005.
    ''' </summary>
    Public Sub Write_DevDesc(ByVal cc As Integer)
        Dim Rs As ADODB.Recordset
        Dim tmp() As String
        Dim I As Integer
        Rs = New ADODB.Recordset
        With Rs
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .Open(SystemApi.IS2_Lib.TSQL("select address,description from devices where address like '" & CStr(Driver_ID) & "." & CStr(cc) & ".%.A%'"))
            gbl_errnum = 0
            Do While Not .EOF
                tmp = Split("" & .Fields("address").Value, ".")
                ' Dropping the leading letter and applying Val with a "0" prefix turns A7 into 7,
                ' and a non-numeric remainder into 0.
                I = CInt(Val("0" & Mid(tmp(3), 2)))
                ' Controller numbers above 999 keep only their last three digits in the status
                ' file name.
                Write_Info("Status_Controllers", "Description" & I, "" & .Fields("description").Value, "\Status\Controller" & Right("000" & CStr(cc), 3))
                .MoveNext()
            Loop
            .Close()
        End With
    End Sub

End Module
