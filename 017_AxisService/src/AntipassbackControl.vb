' Holds the service's shared global state (configuration values, database connections, timers,
' event and command-file collections) and runs system macros. Execute_SysMacro reads the macro
' rows for one source controller from DB_Hardware and handles each row by its command code.
' Depending on the code, a row becomes a fixed-width request string passed to IS2_Lib.DynScrn_Req
' for another driver, a copied command file, or an INI request file that is launched hidden
' through is2_shell. All INI writes go through WritePrivateProfileStringIS, which serializes them
' on _iniLock.
Imports System.IO
Imports IS2000Common

Partial Module AntipassbackControl
    Private _lastSyncTime As String
    Private _eventTimer As System.Threading.Timer
    Private _timerCallback As System.Threading.TimerCallback
    Public Driver_ID As Integer
    Public Process_Online_Flag As Boolean
    Public Online_Count As Short
    Public Const Driver_Num As Integer = 26000
    Public Driver_Name As String
    Public Const Max_CNRs As Short = 255
    Private Const TIMER_START_DELAY As Integer = 1000
    Private Const EVENT_CHECK_INTERVAL As Integer = 50
    Public Const MAX_ACR_PER_WAP As Short = 2
    Public Const MAX_Inputs_PER_WAP As Short = 16
    Public Const MAX_Outputs_PER_WAP As Short = 16
    Public errName As String
    Public Shutdown_Flag As Boolean
    Public RemotePath As String
    Public Hex_Mode As Integer
    Public Process_Flag As Boolean
    Public Web_IP As String
    Public SDK_Port As Double
    Public gbl_Data As String
    Public gbl_Header As Long
    Public DriverMode As Integer
    Public Badge_Length As Byte
    Public Reissue_Length As Byte
    Public IP_Address As String
    Public Controller_Description As Integer
    Public ZULU_Time As Integer
    Public Controller_Time As Integer
    ''' <summary>
    ''' Win32 predefined handle value for the local-machine registry root; as a VB Integer the
    ''' literal is negative.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public StandAlone_Mode As Integer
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
    Public TCP_IP As String
    Public TCP_Port As Short
    Public PollDriver() As Short
    Public CurrentController As Short
    Public logfilesize As Double
    Public TimerCount As Short
    Public TimerEventCount As Short
    Public Write_Out As Boolean
    Public gbl_errnum As Integer
    Public Controller() As Controller_Type
    Public Write_Status() As Short
    Public dlindex As Integer
    Public DllVersion As String
    Private _commandMessageQueueWatcherCallback As System.Threading.TimerCallback
    Private _commandMessageQueueWatcherTimer As System.Threading.Timer
    Private _fileCommandWatcherCallback As System.Threading.TimerCallback
    Private _fileCommandWatcherTimer As System.Threading.Timer
    Public checknum() As Short
    Public HardwareVersions() As String

    Public DatabaseLinkInstance As DatabaseLink
    Public DB_Access As ADODB.Connection               ' Access Database Connection variable
    Public DB_Hardware As ADODB.Connection
    Public Start As Boolean        ' used as first pass through flag 
    Public FileRead As Boolean               ' flag is set when the ini file has been read
    Public GmtOffset As Double
    Public CurrentValue As String
    Public PreviousValue As String
    Public PID As Single
    Public Padr As String
    Public Pdat As String

    ' Tcard variables
    Public Max_Access_Levels As Int16
    Public Issue_Code As Int16
    Public APB_Location As Int16
    Public Activation_Date As Int16
    Public Deactivation_Date As Int16
    Public Vacation_Date As Int16
    Public Upgrade_Date As Int16
    Public Trigger_Code_Entries As Int16
    Public Use_Limit As Int16
    Public APB_Save_Time As Int16
    Public Precision_Access As Int16
    Public Asset_Group As Int16
    Public ACL_CARD_MAX As Int16

    Public Max_Events As Double
    Public Const Max_Log_File_Size As Integer = 50000
    Public Const Action_Max As Short = 1000
    Public Const Trigger_Max As Short = 1000

    ''' <summary>
    ''' Unicode entry point, so lpReturnedString must already be a string of at least nSize
    ''' characters for the API to fill.
    ''' </summary>
    Public Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' ReadOnly keeps the queue and its lock object from being replaced, so code that locks
    ''' _eventLock always locks the same object.
    ''' </summary>
    Private ReadOnly _eventQueue As New Queue(Of ISMessage)()
    Private ReadOnly _eventLock As New Object()
    Private _eventProcessing As Boolean = False

    Private _useFacilityCode As Boolean = False
    Public RMS_Counter As Integer = 0
    Public Exec_Flag As Boolean = False
    ' Reporting Variables
    Public Global_Count As Int16 = 0                ' Count of records found by get databases
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 257 by 34 flags (indexes 0 to 256 and 0 to 33).
    ''' </summary>
    Public Lock_Info_Flag(256, 33) As Boolean
    ''' <summary>
    ''' Inclusive bounds give 257 by 100 entries.
    ''' </summary>
    Public timeschedule_scrn(256, 99) As Int16

    ''' <summary>
    ''' Thread-safe map from an Integer key to a synchronized list of file names, so timer callbacks
    ''' on different threads can add and remove entries without extra locking.
    ''' </summary>
    Public CommandFileTracker As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, SynchronizedCollection(Of String))
    Public CommandFileList As New SynchronizedCollection(Of String)
    Public NonControllerCommandFileList As New SynchronizedCollection(Of String)
    Private ReadOnly CMD_POLL_DELAY As Integer = 150
    Private ReadOnly CMD_DISPATCHER_DELAY As Integer = 50

    ''' <summary>
    ''' Shared by every profile write in the module, so two threads never write the same INI file at
    ''' once.
    ''' </summary>
    Private _iniLock As Object = New Object()
    Private _writeAlarmLock As Object = New Object()
    Private CommandWatcher As New FileSystemWatcher()

    ''' <summary>
    ''' Wraps the Win32 write under _iniLock. No return value is assigned, so callers should not
    ''' rely on the Integer result.
    ''' </summary>
    Function WritePrivateProfileStringIS(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        SyncLock (_iniLock)
            Call WritePrivateProfileString(lpApplicationName, lpKeyName, lpString, lpFileName)
        End SyncLock
    End Function

    Public Sub Update_Point_Status(v As Integer, adr As String)
        On Error Resume Next
        Exit Sub
    End Sub

    ''' <summary>
    ''' m is the macro number and src the controller address that raised it. Only command codes 2,
    ''' 3, 4, 19, 26, 30, 31, 33, 34, 35 and 36 are selected; other codes in the table are ignored.
    ''' </summary>
    Public Sub Execute_SysMacro(ByVal m As Int16, ByVal src As String) ' get message from source controller, send it to the binded device

        ' Any error is logged through L1; an error within a row skips the rest of that row, so a
        ' bad row does not stop the remaining rows.
        On Error GoTo L1
        ' True while a row is being handled. The error handler checks it to choose between
        ' skipping to the next row and resuming after the failing statement.
        Dim rowBusy As Boolean = False
        Dim sysmacro_cmd_rs As ADODB.Recordset
        Dim p As Int16
        Dim mess As String = ""
        Dim mdriver As String = ""
        Dim dev_address As String = ""
        Dim rel As Int16
        Dim wro As Int16
        Dim mn As String = ""
        Dim ret As Int32
        Dim xcmd As String = ""
        Dim cmd As String = ""

        Dim rs As ADODB.Recordset

        ' In standalone mode nothing is read and the call does nothing.
        If StandAlone_Mode = 0 Then ' Non Standalone mode
            sysmacro_cmd_rs = New ADODB.Recordset
            sysmacro_cmd_rs.ActiveConnection = DB_Hardware
            sysmacro_cmd_rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            sysmacro_cmd_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            sysmacro_cmd_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The source address has its quotes doubled so it can sit inside the SQL string
            ' literal.
            sysmacro_cmd_rs.Open(IS2_Lib.TSQL("select address,property1,property2,property3,command,message " &
                                      "from macros where macro_id = " & m & " and controller_address = '" & Replace(src, "'", "''") & "' and (command=2 or command=3 or command=4 or command=19 or command =26 or command=30 or command =31 or command = 33 or command = 34 or command =35 or command=36)"))
            ' Cleared after the query, so only a positive value set while rows are handled ends
            ' the loop early.
            gbl_errnum = 0

            Do While Not sysmacro_cmd_rs.EOF
                If gbl_errnum > 0 Then Exit Do
                rowBusy = True
                ' Prefixing "0" (Chr(48)) makes Val return 0 for a null or empty field instead of
                ' failing; Val("0" & "26") gives 26.
                xcmd = Val((Chr(48) & sysmacro_cmd_rs.Fields("command").Value))
                ' The macro description is read again for each row; only the e-mail case keeps it
                ' (as the subject), since other cases overwrite mn with the address.
                mn = m_data.r_Macro("Description", "macro_descriptions", src, m)
                Select Case Val(Chr(48) & xcmd)
                    Case 2 To 4 ' Activate / Deactivate  relay
                        mn = "" & sysmacro_cmd_rs.Fields("address").Value
                        dev_address = mn
                        ' Addresses are dotted: the text before the first dot is the driver, and
                        ' the part between the first and second dots becomes rel. For "12.3.O5",
                        ' mdriver = "12" and rel = 3.
                        p = InStr(dev_address, ".")
                        mdriver = Left(dev_address, p - 1)
                        wro = InStr(p + 1, mn, ".")
                        rel = CType(Mid(Left(mn, wro - 1), p + 1), Short)
                        ' Rows aimed at this service's own Driver_ID are skipped; only other
                        ' drivers get a request, at RemotePath\Drivers\<driver>.
                        If Driver_ID <> mdriver Then
                            mdriver = RemotePath & "\Drivers\" & mdriver
                            wro = (sysmacro_cmd_rs.Fields("property1").Value)
                            Select Case xcmd
                                Case Is = 2 ' activate relay
                                    p = InStr(mn, "O")
                                    p = Val((Chr(48) + Mid(mn, p + 1)))
                                    ' Right("000" & x, 3) zero-pads to a fixed width and keeps
                                    ' only the last digits of longer numbers. For "12.3.O5" with
                                    ' property1 = 20, the text after "O" gives p = 5, and the
                                    ' string is "002 0Ecn" + "005" + "00020" + "00" + "003".
                                    Call IS2_Lib.DynScrn_Req(mdriver, "002 0Ecn" + Right(Chr(48) + Chr(48) + Chr(48) + CStr(p), 3) _
                   + Right(Chr(48) + Chr(48) + Chr(48) + Chr(48) + Chr(48) + CStr(wro), 5) + Chr(48) + Chr(48) _
                   + Right(Chr(48) + Chr(48) + Chr(48) + CStr(rel), 3), "")
                                Case Is = 3 'deactivate relay
                                    p = InStr(mn, "O")
                                    p = Val((Chr(48) + Mid(mn, p + 1)))
                                    ' Same layout as activate, but the five-digit time field and
                                    ' the two-zero filler become seven zeros: "002
                                    ' 0Ecn0050000000003" in the example.
                                    Call IS2_Lib.DynScrn_Req(mdriver, "002 0Ecn" + Right(Chr(48) + Chr(48) + Chr(48) + CStr(p), 3) _
                   + Chr(48) + Chr(48) + Chr(48) + Chr(48) + Chr(48) + Chr(48) + Chr(48) + Right(Chr(48) + Chr(48) + Chr(48) + CStr(rel), 3), "")
                                Case Is = 4 'pulse relay
                                    p = InStr(mn, "O")
                                    p = Val((Chr(48) + Mid(mn, p + 1)))
                                    ' Pulse uses a shorter form with no time field: "002 09cf005"
                                    ' + "00" + "003" in the example.
                                    Call IS2_Lib.DynScrn_Req(mdriver, "002 09cf" + Right(Chr(48) + Chr(48) + Chr(48) + CStr(p), 3) _
                   + Chr(48) + Chr(48) + Right(Chr(48) + Chr(48) + Chr(48) + CStr(rel), 3), "")
                            End Select
                        End If
                    Case Is = 30 ' Talk
                        mn = "" & sysmacro_cmd_rs.Fields("address").Value
                        dev_address = mn
                        p = InStr(dev_address, ".")
                        mdriver = Left(dev_address, p - 1)
                        If Driver_ID <> mdriver Then
                            wro = InStr(p + 1, mn, ".")
                            rel = CType(Mid(Left(mn, wro - 1), p + 1), Short)
                            ' The last character of the address is taken as a single digit.
                            p = CType(Right(mn, 1), Int16)
                            mdriver = RemotePath & "\Drivers\" & mdriver
                            wro = Val((Chr(48) & sysmacro_cmd_rs.Fields("property3").Value))
                            ' property3 is reduced to a 0/1 flag.
                            If wro > 0 Then wro = 1
                            ' property1 is not padded, property2 is padded to five digits, and the
                            ' message is space-padded or cut to exactly 32 characters, so the
                            ' later fields stay at fixed positions.
                            Call IS2_Lib.DynScrn_Req(mdriver, "002 2Edm" + CType(p, String) _
                                             + CType(Val((Chr(48) & sysmacro_cmd_rs.Fields("property1").Value)), String) + CType(wro, String) _
                                             + Right((Chr(48) + Chr(48) + Chr(48) + Chr(48) + Chr(48) & sysmacro_cmd_rs.Fields("property2").Value), 5) _
                                             + Left(sysmacro_cmd_rs.Fields("message").Value & Space(32), 32) + Chr(48) + Chr(48) _
                                             + Right(Chr(48) + Chr(48) + Chr(48) + CStr(rel), 3), "")
                        End If
                    Case Is = 19 ' Command File
                        mess = "" & sysmacro_cmd_rs.Fields("message").Value
                        If Display_MCS Then Add_List("Command File- " & mess)
                        ' Copies a stored file from Data into Commands under a new cf<tag>.cm0
                        ' name; GenerateTag supplies the name part.
                        FileCopy(LocalPath + "\Data\" + mess, LocalPath + "\Commands\cf" + GenerateTag() + ".cm0")

                    Case Is = 26 ' EMail
                        mess = "" & sysmacro_cmd_rs.Fields("message").Value
                        ' The file name joins the computer name, a type tag and IS2_Lib.lastmod().
                        ' The same name is used for every key written and as the is2_shell
                        ' argument.
                        cmd = SystemUtilities.ComputerName & "_email" & IS2_Lib.lastmod() & ".IS2"

                        ' All e-mail settings go into section OS of one INI file, which must be
                        ' complete before is2_shell is started.
                        ret = WritePrivateProfileStringIS("OS", "Command", "EMail", RemotePath & "\" & cmd)
                        ret = WritePrivateProfileStringIS("OS", "To", mess, RemotePath & "\" & cmd)
                        ' mn still holds the macro description from the start of the row, so the
                        ' subject is the macro's name.
                        ret = WritePrivateProfileStringIS("OS", "Subject", mn, RemotePath & "\" & cmd)
                        xcmd = "IS2000 executed Macro " & Chr(34) & mn & Chr(34)
                        ret = WritePrivateProfileStringIS("OS", "Body", xcmd, RemotePath & "\" & cmd)

                        ' is2_shell runs hidden with the INI file name as its only argument; the
                        ' service does not wait for it.
                        ret = Shell(RemotePath & "\is2_shell " & cmd, AppWinStyle.Hide)

                    Case Is = 31 ' Shell Program
                        mess = "" & sysmacro_cmd_rs.Fields("message").Value
                        cmd = SystemUtilities.ComputerName & "_shell" & IS2_Lib.lastmod() & ".IS2"
                        ret = WritePrivateProfileStringIS("OS", "Command", "Shell", RemotePath & "\" & cmd)
                        ' The message field is used as the program path.
                        ret = WritePrivateProfileStringIS("OS", "Path", mess, RemotePath & "\" & cmd)

                        ret = Shell(RemotePath & "\is2_shell " & cmd, AppWinStyle.Hide)
                    Case Is = 33 ' url
                        mess = "" & sysmacro_cmd_rs.Fields("message").Value
                        cmd = SystemUtilities.ComputerName & "_url" & IS2_Lib.lastmod() & ".IS2"

                        ret = WritePrivateProfileStringIS("OS", "Command", "URL", RemotePath & "\" & cmd)
                        ret = WritePrivateProfileStringIS("OS", "URL", mess, RemotePath & "\" & cmd)
                        ret = Shell(RemotePath & "\is2_shell " & cmd, AppWinStyle.Hide)
                        ' Unlike the other file-based cases, the URL is also shown with its source
                        ' controller when Display_MCS is set.
                        If Display_MCS Then Add_List(src & ":" & mess)

                    Case Is = 34 'Activate alarm output
                        dev_address = CType(sysmacro_cmd_rs.Fields("address").Value, String)
                        mdriver = dev_address
                        ' The controller type decides which command syntax is built. This case has
                        ' no Driver_ID check, so it runs for any driver.
                        ret = IS2_Lib.Return_Controller_Type(mdriver)
                        p = InStr(mdriver, ".")
                        dev_address = RemotePath & "\Drivers\" & Left(mdriver, p - 1)
                        wro = CType(sysmacro_cmd_rs.Fields("property1").Value, Int16)
                        Select Case ret
                            Case Controller_Type.bi2_b16 ' Binary I/O boards
                                Select Case sysmacro_cmd_rs.Fields("property2").Value
                                    Case 1 ' Activate Alarm Output
                                        ' Board number is up to four characters after the first
                                        ' dot, zero-padded to three; output is two digits. Address
                                        ' "12.5" with property1 = 3 gives "001 005 !C03,NN".
                                        Call IS2_Lib.DynScrn_Req(dev_address, "001 " + Right(Chr(48) + Chr(48) + Chr(48) + Mid(mdriver, p + 1, 4), 3) + " !C" + Right(Chr(48) + Chr(48) + CStr(wro), 2) + ",NN", "")
                                    Case 2 ' Deactivate Alarm Output
                                        Call IS2_Lib.DynScrn_Req(dev_address, "001 " + Right(Chr(48) + Chr(48) + Chr(48) + Mid(mdriver, p + 1, 4), 3) + " !C" + Right(Chr(48) + Chr(48) + CStr(wro), 2) + ",YY", "")
                                    Case 3 ' pulse alarm output
                                        Call IS2_Lib.DynScrn_Req(dev_address, "001 " + Right(Chr(48) + Chr(48) + Chr(48) + Mid(mdriver, p + 1, 4), 3) + " !O" + Right(Chr(48) + Chr(48) + CStr(wro), 2) + ",", "")
                                End Select

                            ' For this type, property2 1, 2 and 3 select ARM, ARM1 and DISARM,
                            ' each followed by the two-digit number from property1.
                            Case Controller_Type.bi216 ' wiegand boards
                                Select Case sysmacro_cmd_rs.Fields("property2").Value
                                    Case 1
                                        Call IS2_Lib.DynScrn_Req(dev_address, "001 " + Right(Chr(48) + Chr(48) + Chr(48) + Mid(mdriver, p + 1, 4), 3) + " ARM " + Right(Chr(48) + Chr(48) + CStr(wro), 2), "")
                                    Case 2
                                        Call IS2_Lib.DynScrn_Req(dev_address, "001 " + Right(Chr(48) + Chr(48) + Chr(48) + Mid(mdriver, p + 1, 4), 3) + " ARM1 " + Right(Chr(48) + Chr(48) + CStr(wro), 2), "")
                                    Case 3
                                        Call IS2_Lib.DynScrn_Req(dev_address, "001 " + Right(Chr(48) + Chr(48) + Chr(48) + Mid(mdriver, p + 1, 4), 3) + " DISARM " + Right(Chr(48) + Chr(48) + CStr(wro), 2), "")
                                End Select
                        End Select
                    Case Is = 35 ' display video first waypoint from device
                        dev_address = CType(sysmacro_cmd_rs.Fields("address").Value, String)
                        ' Device address is the macro address plus ".C" and property1, such as
                        ' "12.4.C2" for property1 = 2, which is used to look up its alarm_message.
                        mdriver = dev_address + ".C" + CStr(Val((Chr(48) & sysmacro_cmd_rs.Fields("property1").Value)))
                        rs = New ADODB.Recordset
                        rs.ActiveConnection = DB_Hardware
                        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                        rs.Open(IS2_Lib.TSQL("select alarm_message from devices where address = '" & Replace(mdriver, "'", "''") & "'"))
                        gbl_errnum = 0
                        If Not rs.EOF Then
                            mdriver = "" & rs.Fields("alarm_message").Value
                            ' property2 and the looked-up alarm_message go to PEL.Video_CMD. Its
                            ' result is handed to is2_shell as a URL, as in command 33; if no
                            ' device row matches, nothing is sent.
                            mess = PEL.Video_CMD(CShort(Val((Chr(48) & sysmacro_cmd_rs.Fields("property2").Value))), 30000, mdriver) & ""
                            cmd = SystemUtilities.ComputerName & "_url" & IS2_Lib.lastmod() & ".IS2"

                            ret = WritePrivateProfileStringIS("OS", "Command", "URL", RemotePath & "\" & cmd)
                            ret = WritePrivateProfileStringIS("OS", "URL", mess, RemotePath & "\" & cmd)
                            ret = Shell(RemotePath & "\is2_shell " & cmd, AppWinStyle.Hide)

                        End If
                        rs.Close()
                    ' Sends the raw message text followed by the three-digit rel from the address,
                    ' only to other drivers.
                    Case Is = 36  ' generic tcp/ip connection
                        mess = "" & sysmacro_cmd_rs.Fields("message").Value
                        mn = "" & sysmacro_cmd_rs.Fields("address").Value
                        dev_address = mn
                        p = InStr(dev_address, ".")
                        mdriver = Left(dev_address, p - 1)
                        wro = InStr(p + 1, mn, ".")
                        rel = CType(Mid(Left(mn, wro - 1), p + 1), Short)
                        If Driver_ID <> mdriver Then
                            mdriver = RemotePath & "\Drivers\" & mdriver
                            Call IS2_Lib.DynScrn_Req(mdriver, "005 " + mess + Right(Chr(48) + Chr(48) + Chr(48) + CStr(rel), 3), "")
                        End If
                End Select
' Error recovery re-enters here, so the row cleanup and MoveNext still run after a failed row.
NextRow:        rowBusy = False
                ' rs is Nothing until a video row runs. If that row failed before its own Close,
                ' the recordset is closed here, so the next video row can reuse rs.
                If rs IsNot Nothing AndAlso rs.State <> ADODB.ObjectStateEnum.adStateClosed Then rs.Close()
                sysmacro_cmd_rs.MoveNext()
            Loop
            ' Reached only through the loop; the non-standalone check above means it runs only in
            ' non-standalone mode.
            sysmacro_cmd_rs.Close()
        End If
        ' Keeps normal completion from falling into the error handler.
        Exit Sub
' xcmd is recorded so the log names the failing command. Within a row, execution resumes at the
' next row; elsewhere Resume Next continues after the failing statement.
L1:     errName = "err_SysMacro: " & " Command=" & xcmd : Call show_err("Execute_SysMacro:  " & Err.Description) : If rowBusy Then Resume NextRow Else Resume Next

    End Sub

End Module
