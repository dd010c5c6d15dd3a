' Holds driver-wide shared state (configuration values, database connections, per-controller
' arrays) and runs system macros with Execute_SysMacro. Execute_SysMacro reads the macro's rows
' from the hardware database and handles each row by its command code. Output, text, arm/disarm
' and code-36 commands go to other drivers' folders through PanelLink.DynScrn_Req. Command 19
' copies a prepared command file. Email, shell, URL and camera-preset actions are written as INI
' request files and handed to is2_shell. StandAlone_Mode, DB_Hardware, RemotePath, LocalPath and
' Driver_ID must be set before the macro routine is called.
Imports ADODB
Imports ISCommon
Imports ISCommon.Común

Partial Module DriverModule

    ''' <summary>
    ''' Unicode (W) form of the Win32 INI reader, so section, key and file names pass as UTF-16
    ''' strings.
    ''' </summary>
    Public Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Win32 INI writer: puts key=value under the given [section], creating the file if needed, and
    ''' returns nonzero on success; Execute_SysMacro ignores the result.
    ''' </summary>
    Public Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Compared with the numeric unit prefix of a macro row's address, so rows aimed at this
    ''' driver's own unit are not forwarded.
    ''' </summary>
    Public Driver_ID As Short
    Public Const Driver_Num As Short = 27000
    Public Driver_Name As String
    Public Const Max_CNRs As Short = 255

    Public Process_Online_Flag As Boolean
    Public Online_Count As Short

    ''' <summary>
    ''' VB.NET bounds are inclusive, so each of these arrays holds 141 elements, indexes 0 to 140.
    ''' </summary>
    Public gTemp(140) As Double  ' T2000 RTD Inputs Temperature
    Public gRes(140) As Double   ' T2000 RTD Inputs Resistance

    Public Const MAX_ACR_PER_WAP As Short = 2

    Public Const MAX_Inputs_PER_WAP As Short = 16

    Public Const MAX_Outputs_PER_WAP As Short = 16

    Public errName As String

    Public Shutdown_Flag As Boolean ' Set after system shutdown command has been sent

    ''' <summary>
    ''' Root of the Drivers\&lt;unit&gt; folders that receive DynScrn requests, and of the .IS2
    ''' request files and the is2_shell program.
    ''' </summary>
    Public RemotePath As String
    Public Process_Flag As Boolean
    Public Exec_Flag As Boolean = False
    Public Badge_Length As Byte
    Public Reissue_Length As Byte
    Public IP_Address As String
    Public ZULU_Time As Integer
    Public Utag_Counter As Integer = 0
    Public RMS_Counter As Integer = 0
    ''' <summary>
    ''' Standard Win32 handle value for the HKEY_LOCAL_MACHINE registry root.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    ''' <summary>
    ''' Any nonzero value makes Execute_SysMacro return without touching the database.
    ''' </summary>
    Public StandAlone_Mode As Integer
    Public UK_Date As Short
    Public Max_Regions As Short

    Public RegDesc() As String
    Public Debug_Mode As Short
    Public SQL_Server As Short
    Public Global_Count As Short = 0
    Public SQL_AppRole As Integer
    Public DB_AppName As String
    Public DB_AppPassword As String
    ''' <summary>
    ''' Command 19 copies from LocalPath\Data into LocalPath\Commands.
    ''' </summary>
    Public LocalPath As String
    Public SitePath As String

    Public DB_UserName As String
    Public DB_Password As String
    Public DB_Timeout As Integer
    Public TCP_IP As String
    Public TCP_Port As Short

    Public PollDriver() As Short
    Public ControllerCount As Short

    Public logfilesize As Double

    Public TimerCount As Short
    Public TimerEventCount As Short
    Public Write_Out As Boolean
    Public gbl_errnum As Integer

    Public Controller() As Controller_Type

    Public Write_Status() As Short

    Public dlindex As Integer
    Public DllVersion As String
    Public checknum() As Short
    Public LastCardy() As Short
    Public cardy() As String
    Public Bio1Cardy() As String
    Public Bio2Cardy() As String

    Public DbConnections As DbConnectionInfo

    Public DB_Access As Connection

    ''' <summary>
    ''' Must be open before Execute_SysMacro runs; both of its recordsets use it.
    ''' </summary>
    Public DB_Hardware As Connection

    ''' <summary>
    ''' Inclusive bounds give 257 by 34 flags.
    ''' </summary>
    Public Lock_Info_Flag(256, 33) As Boolean

    Public timeschedule_scrn(256, 99) As Short

    Public Start As Boolean
    Public FileRead As Boolean
    Public GmtOffset As Double
    Public PID As Single

    Public Const Action_Max As Short = 1000
    Public Const Trigger_Max As Short = 1000

    ''' <summary>
    ''' In VB.NET both names are typed String by the single As clause.
    ''' </summary>
    Public Padr, Pdat As String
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

    Public Max_Events As Double

    ''' <summary>
    ''' Runs system macro m for controller address src, handling one fetched row at a time.
    ''' </summary>
    Public Sub Execute_SysMacro(ByVal m As Short, ByVal src As String)
        ' Any runtime error jumps to the handler at the end, which reports it and resumes at the
        ' following statement.
        On Error GoTo Err_Renamed

        ' Declared outside the standalone test so the error handler can report the current
        ' command.
        Dim Cmd As String = ""
        If StandAlone_Mode = 0 Then
            Dim sql As String = ""
            Dim act_info As String = ""
            Dim asset_cntl_unit As String = ""
            Dim p, pps, pp, ppv As Short
            Dim rs As Recordset
            Dim rc As Integer
            Dim address As String = ""
            rs = New Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = CursorTypeEnum.adOpenForwardOnly
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            ' Quotes in src are doubled for the SQL literal. The command filter fetches only the
            ' codes handled by the Select below, so no other row is ever read.
            rs.Open(SystemBridge.IS2_Lib.tsql("select address,property1,property2,property3,command,message from macros where macro_id = " & m & " and controller_address = '" & Replace(src, "'", "''") & "' and (command=2 or command=3 or command=4 or command=19 or command =26 or command=30 or command =31 or command = 33 or command = 34 or command =35 or command=36)"))
            gbl_errnum = 0
            Do While Not rs.EOF
                ' A True result from db_err_proc ends the row loop early.
                If db_err_proc() Then Exit Do
                ' Prefixing "0" makes a null or empty field yield 0. Cmd holds the text form, e.g.
                ' "2", which the inner Select compares as a string.
                Cmd = Val("0" & rs.Fields("command").Value)
                ' The macro description is used as the email subject in case 26. Other cases
                ' overwrite act_info with the row's address.
                act_info = r_Macro("Description", "macro_descriptions", src, m)
                Select Case Val(Cmd)
                    Case 2 To 4

                        'create command file holding on,off or pulse commands
                        act_info = "" & rs.Fields("address").Value
                        asset_cntl_unit = act_info
                        ' Address parsing example: for "12.3.O5", pp=3 gives unit "12"; the second
                        ' dot is at 5, so p = Mid("12.3", 4) = 3.
                        pp = InStr(asset_cntl_unit, ".")
                        asset_cntl_unit = Left(asset_cntl_unit, pp - 1)
                        ppv = InStr(pp + 1, act_info, ".")
                        p = Mid(Left(act_info, ppv - 1), pp + 1)
                        ' Only addresses with a second dot and a numeric unit other than Driver_ID
                        ' are forwarded, to RemotePath\Drivers\<unit>.
                        If ppv > 0 AndAlso IsNumeric(asset_cntl_unit) AndAlso Driver_ID <> CDbl(asset_cntl_unit) Then
                            asset_cntl_unit = RemotePath & "\Drivers\" & asset_cntl_unit
                            ' ppv is reused to hold the value from property1.
                            ppv = CShort(rs.Fields("property1").Value)
                            Select Case Cmd
                                Case "2"  ' on
                                    pps = InStr(act_info, "O")
                                    ' Takes the number after the first "O". With "12.3.O5" and
                                    ' property1=10, the on request is "002 0Ecn" & "005" & "00010"
                                    ' & "00" & "003".
                                    pps = Val(Mid(act_info, pps + 1))
                                    PanelLink.DynScrn_Req(asset_cntl_unit, "002 0Ecn" & Right("000" & pps, 3) & Right("00000" & ppv, 5) & "00" & Right("000" & p, 3))
                                Case "3"  ' off
                                    pps = InStr(act_info, "O")
                                    pps = Val(Mid(act_info, pps + 1))
                                    ' Off sends seven zeros where the on request carries the
                                    ' five-digit value.
                                    PanelLink.DynScrn_Req(asset_cntl_unit, "002 0Ecn" & Right("000" & pps, 3) & "0000000" & Right("000" & p, 3))
                                Case "4" ' pulse
                                    pps = InStr(act_info, "O")
                                    pps = Val(Mid(act_info, pps + 1))
                                    ' Pulse uses a different request prefix and omits the value
                                    ' field.
                                    PanelLink.DynScrn_Req(asset_cntl_unit, "002 09cf" & Right("000" & pps, 3) & "00" & Right("000" & p, 3))
                            End Select
                        End If

                    Case 30

                        'create command file holding text maniuplation commands
                        act_info = "" & rs.Fields("address").Value
                        asset_cntl_unit = act_info
                        pp = InStr(asset_cntl_unit, ".")
                        asset_cntl_unit = Left(asset_cntl_unit, pp - 1)
                        If IsNumeric(asset_cntl_unit) AndAlso InStr(pp + 1, act_info, ".") > 0 AndAlso Driver_ID <> CDbl(asset_cntl_unit) Then
                            ppv = InStr(pp + 1, act_info, ".")
                            p = Mid(Left(act_info, ppv - 1), pp + 1)
                            ' The last character of the address becomes the output number.
                            pps = Right(act_info, 1)
                            asset_cntl_unit = RemotePath & "\Drivers\" & asset_cntl_unit
                            ppv = Val("0" & rs.Fields("property3").Value)
                            ' Any positive property3 is collapsed to the single flag digit 1.
                            If ppv > 0 Then ppv = 1
                            ' property1 is added without padding, so a multi-digit value lengthens
                            ' the request. property2 is padded to five digits, and the message is
                            ' padded or cut to exactly 32 characters.
                            PanelLink.DynScrn_Req(asset_cntl_unit, "002 2Edm" & pps & Val("0" & rs.Fields("property1").Value) & ppv & Right("00000" & rs.Fields("property2").Value, 5) & Left(rs.Fields("message").Value & Space(32), 32) & "00" & Right("000" & p, 3))
                        End If

                    Case 19
                        sql = "" & rs.Fields("message").Value
                        If SystemBridge.Display_MCS Then
                            Add_List("Command File- " & sql)
                        End If
                        ' The message field names a file in Data; it is copied into Commands under
                        ' a new cf<utag>.cm0 name.
                        FileCopy(LocalPath & "\Data\" & sql, LocalPath & "\Commands\cf" & NextUtag() & ".cm0")

                    Case 26  ' email
                        sql = "" & rs.Fields("message").Value
                        ' One request file name is reused for every key written below.
                        address = SystemBridge.ComputerName & "_email" & SystemBridge.IS2_Lib.lastmod & ".IS2"
                        rc = WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & address)
                        rc = WritePrivateProfileString("OS", "To", sql, RemotePath & "\" & address)

                        rc = WritePrivateProfileString("OS", "Subject", act_info, RemotePath & "\" & address)
                        ' Cmd is reused as the body text, so an error after this line reports that
                        ' text in errName.
                        Cmd = "IS2000 executed Macro " & Chr(34) & act_info & Chr(34)
                        rc = WritePrivateProfileString("OS", "Body", Cmd, RemotePath & "\" & address)
                        ' is2_shell receives the request file name and runs hidden. Shell's
                        ' process id goes into rc and is not used.
                        rc = Shell(RemotePath & "\is2_shell " & address, AppWinStyle.Hide)

                    Case 31  ' shell

                        sql = "" & rs.Fields("message").Value
                        address = SystemBridge.ComputerName & "_shell" & SystemBridge.IS2_Lib.lastmod & ".IS2"

                        rc = WritePrivateProfileString("OS", "Command", "Shell", RemotePath & "\" & address)

                        rc = WritePrivateProfileString("OS", "Path", sql, RemotePath & "\" & address)
                        rc = Shell(RemotePath & "\is2_shell " & address, AppWinStyle.Hide)

                    Case 33 ' URL

                        sql = "" & rs.Fields("message").Value
                        address = SystemBridge.ComputerName & "_url" & SystemBridge.IS2_Lib.lastmod & ".IS2"

                        rc = WritePrivateProfileString("OS", "Command", "URL", RemotePath & "\" & address)

                        rc = WritePrivateProfileString("OS", "URL", sql, RemotePath & "\" & address)
                        rc = Shell(RemotePath & "\is2_shell " & address, AppWinStyle.Hide)
                        If SystemBridge.Display_MCS Then
                            Add_List(src & ":" & sql)
                        End If
                    Case 34 ' arm/disarm
                        asset_cntl_unit = rs.Fields("address").Value
                        address = asset_cntl_unit
                        ' Only the 17000 and 18000 controller types below get a request; any other
                        ' type sends nothing.
                        rc = SystemBridge.IS2_Lib.Return_Controller_Type(address)
                        pp = InStr(address, ".")
                        asset_cntl_unit = RemotePath & "\Drivers\" & Left(address, pp - 1)
                        ppv = rs.Fields("property1").Value
                        Select Case rc
                            Case 17000  ' rmac
                                Select Case rs.Fields("property2").Value
                                    Case 1
                                        ' Example: address "5.12" with property1=3 gives "001 012
                                        ' !C03,NN". The text after the dot is cut to four
                                        ' characters, then to its last three.
                                        PanelLink.DynScrn_Req(asset_cntl_unit, "001 " & Right("000" & Mid(address, pp + 1, 4), 3) & " !C" & Right("00" & ppv, 2) & ",NN")
                                    Case 2
                                        PanelLink.DynScrn_Req(asset_cntl_unit, "001 " & Right("000" & Mid(address, pp + 1, 4), 3) & " !C" & Right("00" & ppv, 2) & ",YY")
                                    Case 3
                                        PanelLink.DynScrn_Req(asset_cntl_unit, "001 " & Right("000" & Mid(address, pp + 1, 4), 3) & " !O" & Right("00" & ppv, 2) & ",")

                                End Select
                            Case 18000  ' rmzc
                                Select Case rs.Fields("property2").Value
                                    Case 1
                                        ' For the same address, property2=1 on this type gives
                                        ' "001 012 ARM 03".
                                        PanelLink.DynScrn_Req(asset_cntl_unit, "001 " & Right("000" & Mid(address, pp + 1, 4), 3) & " ARM " & Right("00" & ppv, 2))
                                    Case 2
                                        PanelLink.DynScrn_Req(asset_cntl_unit, "001 " & Right("000" & Mid(address, pp + 1, 4), 3) & " ARM1 " & Right("00" & ppv, 2))
                                    Case 3
                                        PanelLink.DynScrn_Req(asset_cntl_unit, "001 " & Right("000" & Mid(address, pp + 1, 4), 3) & " DISARM " & Right("00" & ppv, 2))
                                End Select
                        End Select

                    Case 35  ' toggle camera preset
                        asset_cntl_unit = rs.Fields("address").Value
                        ' The device address is the macro address plus ".C" and the property1
                        ' number.
                        address = asset_cntl_unit & ".C" & Val("0" & rs.Fields("property1").Value)
                        Dim rsc As Recordset
                        rsc = New Recordset
                        rsc.ActiveConnection = DB_Hardware
                        rsc.CursorType = CursorTypeEnum.adOpenForwardOnly
                        rsc.LockType = LockTypeEnum.adLockOptimistic
                        rsc.CursorLocation = CursorLocationEnum.adUseClient
                        rsc.Open(SystemBridge.IS2_Lib.tsql("select alarm_message from devices where address = '" & Replace(address, "'", "''") & "'"))
                        gbl_errnum = 0
                        If Not rsc.EOF Then
                            address = "" & rsc.Fields("alarm_message").Value
                            ' property2 and the device's alarm_message are passed to Video_CMD.
                            ' Its text is stored as the URL for is2_shell; if no device row
                            ' matches, nothing is sent.
                            sql = PanelLink.Video_CMD(Val("0" & rs.Fields("property2").Value), 30000, address) & ""
                            address = SystemBridge.ComputerName & "_url" & SystemBridge.IS2_Lib.lastmod & ".IS2"
                            rc = WritePrivateProfileString("OS", "Command", "URL", RemotePath & "\" & address)
                            rc = WritePrivateProfileString("OS", "URL", sql, RemotePath & "\" & address)
                            rc = Shell(RemotePath & "\is2_shell " & address, AppWinStyle.Hide)
                        End If
                        ' Only the lookup recordset is closed here; the outer macro recordset
                        ' stays open.
                        rsc.Close()

                    Case 36
                        sql = "" & rs.Fields("message").Value
                        act_info = "" & rs.Fields("address").Value
                        asset_cntl_unit = act_info
                        pp = InStr(asset_cntl_unit, ".")
                        asset_cntl_unit = Left(asset_cntl_unit, pp - 1)
                        ppv = InStr(pp + 1, act_info, ".")
                        p = Mid(Left(act_info, ppv - 1), pp + 1)
                        If ppv > 0 AndAlso IsNumeric(asset_cntl_unit) AndAlso Driver_ID <> CDbl(asset_cntl_unit) Then
                            asset_cntl_unit = RemotePath & "\Drivers\" & asset_cntl_unit
                            ' Sends the message text followed by the three-digit p, using the same
                            ' address rules as commands 2 to 4.
                            PanelLink.DynScrn_Req(asset_cntl_unit, "005 " & sql & Right("000" & p, 3))
                        End If

                End Select
                rs.MoveNext()
            Loop
            ' Closed only after every fetched row has been handled or the loop has been left
            ' early.
            rs.Close()
        End If
        Exit Sub

Err_Renamed:
        ' Records the command text in errName before show_err displays the error description.
        errName = "err_SysMacro:  Command=" & Cmd
        show_err("Execute_SysMacro:  " & Err.Description)
        ' Execution continues after the failing statement, so one bad row does not end the loop.
        Resume Next
    End Sub

End Module
