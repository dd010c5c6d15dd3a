' Holds the driver service's shared global state and runs system macros. That state covers
' configuration values, controller tables, database connections and thread-locked INI-file writes.
' Execute_SysMacro reads a macro's steps from the hardware database over DB_Hardware and turns
' each row into an action: a DynScrn_Req message to another driver's folder under
' RemotePath\Drivers, a copied command file, or an .IS2 INI request file started through
' is2_shell. Every INI write it makes goes through WritePrivateProfileStringIS, which serializes
' writes on one lock. Refresh_Controller_Name reloads one controller's description into the
' Controller array. DB_Hardware, RemotePath, LocalPath and Driver_ID must be set before either
' routine is called.
Option Strict Off
Option Explicit On

Imports System.Configuration.Install
Imports System.Threading
Imports DMPInterface
Imports DMPInterface.AlarmLog
Imports IS2000Common
Imports IS2_Lib


Partial Module m_cnr
    ''' <summary>
    ''' Uses the Unicode entry point, so nSize counts characters; the caller supplies a pre-filled
    ''' string as the return buffer and gets back the number of characters copied.
    ''' </summary>
    Public Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    ''' <summary>
    ''' Creates the INI file and section if they do not exist; callers in this module go through
    ''' WritePrivateProfileStringIS so writes from different threads do not overlap.
    ''' </summary>
    Public Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32

    Private _eventTimer As System.Threading.Timer
    Private _tcb As TimerCallback
    
    Public Driver_ID As Integer
    Public Const Driver_Num As Integer = 17000
    Public Driver_Name As String

    Public Const Max_CNRs As Short = 255

    Private Const TIMER_START_DELAY As Integer = 1000
    Private Const EVENT_CHECK_INTERVAL As Integer = 50
    Public Const MAX_ACR_PER_WAP As Short = 2
    Public Const MAX_Inputs_PER_WAP As Short = 16
    Public Const MAX_Outputs_PER_WAP As Short = 16

    Public RMS_Counter As Integer = 0
    Public Exec_Flag As Boolean = False

    Public Global_Count As Short = 0

    ''' <summary>
    ''' VB array bounds are inclusive upper bounds, so this holds 257 by 34 flags, one row for each
    ''' controller index 0 through 256.
    ''' </summary>
    Public Lock_Info_Flag(Max_CNRs + 1, 33) As Boolean
    ''' <summary>
    ''' Same inclusive bounds: 257 rows of 100 entries each.
    ''' </summary>
    Public timeschedule_scrn(Max_CNRs + 1, 99) As Short

    Public errName As String

    Public Shutdown_Flag As Boolean

    Public RemotePath As String
    Public Process_Flag As Boolean
    Public Process_Online_Flag As Boolean
    Public Online_Count As Short
    Public Badge_Length As Byte
    Public Reissue_Length As Byte


    Public IP_Address As String

    Public Controller_Description As Integer

    'Mode Configuration
    Public ZULU_Time As Integer
    ''' <summary>
    ''' Standard Win32 handle value for the local-machine registry root.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public StandAlone_Mode As Integer
    Public UK_Date As Short
    Public Max_Regions As Short
    Public RegDesc() As String
    Public Debug_Mode As Short
    Public SQL_Server As Short
    Public SQL_AppRole As Integer
    'SQL_CX application role will be Viewer or Service

    Public DB_AppName As String
    Public DB_AppPassword As String
    Public LocalPath As String
    Public SitePath As String
    Public DB_UserName As String
    Public DB_Password As String
    Public DB_Timeout As Integer
    Public TCP_IP As String
    Public TCP_Port As Short


    Public PollDriver() As Short
    Public ca As Short
    Public logfilesize As Double
    Public TimerCount As Short
    Public TimerEventCount As Short
    Public Write_Out As Boolean
    Public gbl_errnum As Integer
    Public Const Max_Log_File_Size As Integer = 50000
    Public Const Action_Max As Short = 1000
    Public Const Trigger_Max As Short = 1000

    Public Controller() As Controller_Type


    Public Write_Status() As Short
    Public dlindex As Integer
    Public dll_ver As String
    Public checknum() As Short
    Public hw_ver() As String

    Public DB_CNX As DB_Con
    Public DB_Access As ADODB.Connection
    Public DB_Hardware As ADODB.Connection

    Public Start As Boolean
    Public FileRead As Boolean
    Public GMT As Double
    Public C1 As String
    Public C2 As String
    Public PID As Single
    Public Padr As String
    Public Pdat As String

    'IS2000 FIELDS
    Public Max_Access_Levels As Short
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

    Public Max_Events As Double

    'Define events
    Private ReadOnly _eventQueue As New Queue(Of ISMessage)
    Private ReadOnly _eventLock As New Object
    Private _eventProcessing As Boolean = False

    ''' <summary>
    ''' Serializes every INI write made through WritePrivateProfileStringIS, across all threads of
    ''' the process.
    ''' </summary>
    Private _iniLock As New Object
    Private _writeAlarmLock As New Object

    'This method will handle file writes as a thread safe method.
    Public Function WritePrivateProfileStringIS(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32
        ' Each call is locked on its own, so a group of keys written one after another by a caller
        ' is not atomic as a whole.
        SyncLock _iniLock
            WritePrivateProfileString(lpApplicationName, lpKeyName, lpString, lpFileName)
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs each step of macro m defined for controller address src, but only when StandAlone_Mode
    ''' is 0; the query selects commands 2, 3, 4, 19, 26, 30, 31 and 33 through 36.
    ''' </summary>
    Public Sub Execute_SysMacro(ByVal m As Short, ByVal src As String)
        ' A run-time error is reported through show_err and execution resumes after the failing
        ' statement, so a bad row still reaches MoveNext and the loop goes on.
        On Error GoTo err_SysMacro

        Dim cmd_message As String = ""
        If StandAlone_Mode = 0 Then
            Dim cmd As String
            Dim rs As ADODB.Recordset
            Dim s1 As String = ""
            Dim s As String = ""
            Dim i As Integer
            Dim struct As Short
            Dim ca As Short
            Dim arg1 As String = ""
            Dim cnr_adr As String = ""

            Dim rs2 As ADODB.Recordset

            rs = New ADODB.Recordset

            With rs
                .ActiveConnection = DB_Hardware
                .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                .LockType = ADODB.LockTypeEnum.adLockOptimistic
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' Single quotes in src are doubled so the address stays one SQL string literal; m
                ' is numeric and is inserted as is.
                .Open(OS.IS2_Lib.TSQL("select address,property1,property2,property3,command,message from macros where macro_id = " & m & " and controller_address = '" & Replace(src, "'", "''") & "'" & " and (command=2 or command=3 or command=4 or command=19 or command =26 or command=30 or command =31 or command = 33 or command = 34 or command =35 or command=36)"))
            End With

            gbl_errnum = 0
            ' The loop stops early once gbl_errnum becomes positive; it is reset to zero here and
            ' again before the command 35 lookup.
            While Not rs.EOF
                If gbl_errnum > 0 Then
                    Exit While
                End If
                cmd = Val("0" & rs.Fields("command").Value)
                ' The macro description is fetched for every row; command 26 uses it as the email
                ' subject and inside the body text.
                arg1 = r_Macro("Description", "macro_descriptions", src, m)

                Select Case Val("0" & cmd)

                    '---------- Latch open (04), Latch Closed (03) , & Momentary Trigger (02) 
                    Case 2 To 4

                        arg1 = "" & rs.Fields("address").Value

                        'Parse apart the address for the real info 10 chars
                        'Get a Structure number
                        cnr_adr = arg1
                        ' The address is split on periods, e.g. "5.12.O3": the first period is at
                        ' 2, so the driver part is "5"; the second is at 5, so struct is "12".
                        i = InStr(cnr_adr, ".")  'Peek at period seperator
                        cnr_adr = Left$(cnr_adr, i - 1)

                        Dim sp2 As Short

                        sp2 = InStr(i + 1, arg1, ".")  'Peek at period seperator
                        struct = CType(Mid(Left(arg1, sp2 - 1), i + 1), Short)

                        ' Option Strict Off lets the Integer Driver_ID be compared with the text
                        ' prefix; steps for this driver's own number are skipped, and the rest go
                        ' to the target driver's folder.
                        If Driver_ID <> cnr_adr Then


                            cnr_adr = RemotePath & "\Drivers\" & cnr_adr
                            ' sp2 is reused: after locating the second period it now holds the
                            ' zone number from property1.
                            sp2 = CType(rs.Fields("property1").Value, Short) 'zone_number

                            Select Case cmd
                                Case 2
                                    'Get Relay number

                                    ca = InStr(1, arg1, "O")
                                    ' The relay number is the digits after the first letter O; the
                                    ' leading "0" makes an empty tail give 0, and Val stops at the
                                    ' first non-digit.
                                    ca = Val("0" & Mid(arg1, ca + 1))
                                    ' For "5.12.O3" with zone 7 this sends "002 0Ecn" & "003" &
                                    ' "00007" & "00" & "012" to RemotePath\Drivers\5.
                                    DynScrn_Req(cnr_adr, "002 0Ecn" & Right("000" & ca, 3) & Right("00000" & sp2, 5) & "00" & Right("000" & struct, 3))
                                Case 3
                                    'Get Relay number

                                    ca = InStr(1, arg1, "O")
                                    ca = Val("0" & Mid(arg1, ca + 1))
                                    ' The seven zeros fill the five-digit zone and the "00" field,
                                    ' so this message is as long as the command 2 one.
                                    DynScrn_Req(cnr_adr, "002 0Ecn" & Right("000" & ca, 3) & "0000000" & Right("000" & struct, 3))
                                Case 4
                                    'Get Relay number

                                    ca = InStr(1, arg1, "O")
                                    ca = Val("0" & Mid(arg1, ca + 1))
                                    ' This message has no zone field, only relay, "00" and struct.
                                    DynScrn_Req(cnr_adr, "002 09cf" & Right("000" & ca, 3) & "00" & Right("000" & struct, 3))
                            End Select
                        End If
                    Case 30

                        arg1 = "" & rs.Fields("address").Value

                        'Parse apart the address for the real info 10 chars
                        'Get a Structure number

                        'Parse the out cnr_adr
                        cnr_adr = arg1
                        i = InStr(cnr_adr, ".")

                        cnr_adr = Left(cnr_adr, i - 1)

                        If Driver_ID <> cnr_adr Then
                            Dim sp2 As Short
                            sp2 = InStr(i + 1, arg1, ".")  'Peek at period seperator
                            ' The struct number is parsed only for steps sent to another driver.
                            struct = CType(Mid(Left(arg1, sp2 - 1), i + 1), Short)
                            ' Only the last character of the address is taken, so the item number
                            ' here is a single character.
                            ca = Right(arg1, 1)

                            cnr_adr = RemotePath & "\Drivers\" & cnr_adr
                            sp2 = Val("0" & rs.Fields("property3").Value)
                            ' Any positive property3 becomes 1, so the flag always takes one
                            ' character.
                            If sp2 > 0 Then sp2 = 1
                            ' property1 is added unpadded, property2 is padded to five digits, and
                            ' the message is space-padded or cut to exactly 32 characters before
                            ' the "00" and struct fields.
                            DynScrn_Req(cnr_adr, "002 2Edm" & ca & Val("0" & rs.Fields("property1").Value) & sp2 & Right("00000" & rs.Fields("property2").Value, 5) & Left(rs.Fields("message").Value & Space(32), 32) & "00" & Right("000" & struct, 3))

                        End If

                    Case 19
                        ' ===========================  Command Files

                        s = "" & rs.Fields("message").Value
                        If OS.Display_MCS = True Then
                            Add_List("Command File- " & s)
                        End If
                        ' The copy is named with utag() so each run writes its own .cm0 file into
                        ' the Commands folder.
                        FileCopy(LocalPath & "\Data\" & s, LocalPath & "\Commands\cf" & utag() & ".cm0")


                    Case 26
                        '--------------------------------------------------------------
                        '   10.  Email
                        '--------------------------------------------------------------
                        s = "" & rs.Fields("message").Value
                        ' The request file name joins the computer name, a kind tag and lastmod();
                        ' it is written to RemotePath and its name is passed to is2_shell.
                        s1 = OS.ComputerName & "_email" & OS.IS2_Lib.lastmod() & ".IS2"
                        i = WritePrivateProfileStringIS("OS", "Command", "EMail", RemotePath & "\" & s1)
                        i = WritePrivateProfileStringIS("OS", "To", s, RemotePath & "\" & s1)
                        i = WritePrivateProfileStringIS("OS", "Subject", arg1, RemotePath & "\" & s1)
                        ' cmd_message is set only by this case, so the error handler reports it
                        ' only once an email step has run.
                        cmd_message = "IS2000 executed Macro """ & arg1 & """"
                        i = WritePrivateProfileStringIS("OS", "Body", cmd_message, RemotePath & "\" & s1)
                        ' Window style 0 hides the helper, and False makes Shell return at once
                        ' with the process id instead of waiting.
                        i = Shell(RemotePath & "\is2_shell " & s1, 0, False)
                    Case 31
                        '--------------------------------------------------------------
                        '   11.  Shell
                        '--------------------------------------------------------------

                        s = "" & rs.Fields("message").Value
                        s1 = OS.ComputerName & "_shell" & OS.IS2_Lib.lastmod() & ".IS2"
                        i = WritePrivateProfileStringIS("OS", "Command", "Shell", RemotePath & "\" & s1)
                        ' The macro's message text is passed as the path for is2_shell to run.
                        i = WritePrivateProfileStringIS("OS", "Path", s, RemotePath & "\" & s1)
                        i = Shell(RemotePath & "\is2_shell " & s1, 0, False)
                    Case 33
                        '--------------------------------------------------------------
                        '   13. URL
                        '--------------------------------------------------------------
                        s = "" & rs.Fields("message").Value
                        s1 = OS.ComputerName & "_url" & OS.IS2_Lib.lastmod() & ".IS2"
                        i = WritePrivateProfileStringIS("OS", "Command", "URL", RemotePath & "\" & s1)
                        i = WritePrivateProfileStringIS("OS", "URL", s, RemotePath & "\" & s1)
                        i = Shell(RemotePath & "\is2_shell " & s1, 0, False)
                        If OS.Display_MCS Then
                            Add_List(src & ":" & s)
                        End If

                    Case 34
                        cnr_adr = CType(rs.Fields("address").Value, String)

                        s1 = cnr_adr

                        ' The returned controller type picks the command syntax below; only 17000
                        ' and 18000 send anything.
                        i = OS.IS2_Lib.Return_Controller_Type(s1)

                        Dim sp1 As Short
                        sp1 = InStr(s1, ".")  'Peek at period seperator
                        cnr_adr = RemotePath & "\Drivers\" & Left(s1, sp1 - 1)
                        Dim sp2 As Short
                        ' A null property1 raises an error here, and the step sends nothing.
                        sp2 = CType(rs.Fields("property1").Value, Short) 'zone_number
                        ' Because the error handler resumes at this line after a failed
                        ' conversion, forcing i to 0 keeps the Select below from sending with an
                        ' old zone.
                        If IsDBNull(rs.Fields("property1").Value) Then i = 0
                        Select Case i
                            Case 17000
                                Select Case rs.Fields("property2").Value
                                    Case 1
                                        ' Up to four characters after the period are padded and
                                        ' cut to three; for address "5.7" and zone 3 this sends
                                        ' "001 007 !C03,NN".
                                        DynScrn_Req(cnr_adr, "001 " & Right("000" & Mid(s1, sp1 + 1, 4), 3) & " !C" & Right("00" & sp2, 2) & ",NN")
                                    Case 2
                                        DynScrn_Req(cnr_adr, "001 " & Right("000" & Mid(s1, sp1 + 1, 4), 3) & " !C" & Right("00" & sp2, 2) & ",YY")
                                    Case 3
                                        DynScrn_Req(cnr_adr, "001 " & Right("000" & Mid(s1, sp1 + 1, 4), 3) & " !O" & Right("00" & sp2, 2) & ",")
                                End Select
                            Case 18000
                                Select Case rs.Fields("property2").Value
                                    Case 1
                                        ' This controller type takes word commands ARM, ARM1 or
                                        ' DISARM followed by the two-digit zone.
                                        DynScrn_Req(cnr_adr, "001 " & Right("000" & Mid(s1, sp1 + 1, 4), 3) & " ARM " & Right("00" & sp2, 2))
                                    Case 2
                                        DynScrn_Req(cnr_adr, "001 " & Right("000" & Mid(s1, sp1 + 1, 4), 3) & " ARM1 " & Right("00" & sp2, 2))
                                    Case 3
                                        DynScrn_Req(cnr_adr, "001 " & Right("000" & Mid(s1, sp1 + 1, 4), 3) & " DISARM " & Right("00" & sp2, 2))
                                End Select
                        End Select

                    Case 35
                        cnr_adr = CType(rs.Fields("address").Value, String)
                        ' The device address adds ".C" and property1 to the step address, e.g.
                        ' "5.2" with property1 4 gives "5.2.C4".
                        s1 = cnr_adr & ".C" & Val("0" & rs.Fields("property1").Value)
                        rs2 = New ADODB.Recordset

                        With rs2
                            .ActiveConnection = DB_Hardware
                            .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                            .LockType = ADODB.LockTypeEnum.adLockOptimistic
                            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            .Open(OS.IS2_Lib.TSQL("select alarm_message from devices where address = '" & Replace(s1, "'", "''") & "'"))
                        End With

                        gbl_errnum = 0
                        ' If no device row matches, no URL request is written.
                        If Not rs2.EOF Then
                            s1 = "" & rs2.Fields("alarm_message").Value
                            ' Video_CMD builds the URL from the property2 value and the device's
                            ' alarm message; the result is handed to is2_shell like a command 33
                            ' step.
                            s = Video_CMD(CType(Val("0" & rs.Fields("property2").Value), Short), 30000, s1) & ""
                            s1 = OS.ComputerName & "_url" & OS.IS2_Lib.lastmod() & ".IS2"
                            i = WritePrivateProfileStringIS("OS", "Command", "URL", RemotePath & "\" & s1)
                            i = WritePrivateProfileStringIS("OS", "URL", s, RemotePath & "\" & s1)
                            i = Shell(RemotePath & "\is2_shell " & s1, 0, False)
                        End If
                        rs2.Close()

                    Case 36

                        s = "" & rs.Fields("message").Value
                        arg1 = "" & rs.Fields("address").Value

                        'Parse apart the address for the real info 10 chars
                        'Get a Structure number

                        'Parse the out cnr_adr
                        cnr_adr = arg1
                        i = InStr(cnr_adr, ".")

                        cnr_adr = Left(cnr_adr, i - 1)

                        Dim sp2 As Short
                        sp2 = InStr(i + 1, arg1, ".")  'Peek at period seperator
                        struct = CType(Mid(Left(arg1, sp2 - 1), i + 1), Short)

                        If Driver_ID <> cnr_adr Then
                            cnr_adr = RemotePath & "\Drivers\" & cnr_adr
                            ' The message text follows "005 " directly and the three-digit struct
                            ' comes last, so this message's length depends on the text.
                            DynScrn_Req(cnr_adr, "005 " & s & Right("000" & struct, 3))

                        End If

                End Select

                rs.MoveNext()
            End While
            rs.Close()
        End If
        Exit Sub
err_SysMacro:
        ' errName carries the last email body, or stays empty, before show_err reports the error
        ' text.
        errName = "err_SysMacro:  Command=" & cmd_message
        show_err("Execute_SysMacro:  " & Err.Description)
        ' Execution continues within the same row, after the statement that failed.
        Resume Next
    End Sub


    ''' <summary>
    ''' Reloads the description of controller cnr of this driver from the controllers table into
    ''' Controller(cnr).
    ''' </summary>
    Public Sub Refresh_Controller_Name(ByVal cnr As Integer)
        ' Errors are ignored: a missing row or an unsized Controller array leaves the description
        ' unchanged.
        On Error Resume Next
        Dim rs As ADODB.Recordset
        rs = New ADODB.Recordset

        With rs
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The address is built as Driver_ID and cnr joined by a period, e.g. driver 5 and
            ' controller 12 give '5.12'.
            .Open("select description,address from controllers where address = '" & Driver_ID & "." & cnr & "'")
        End With

        If Not rs.EOF Then
            ' Prefixing "" turns a null description into an empty string.
            Controller(cnr).Description = "" & rs.Fields("description").Value
        End If
        rs.Close()

    End Sub


End Module
