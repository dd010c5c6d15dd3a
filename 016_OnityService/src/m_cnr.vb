' Declares Win32 INI-file functions and the module-wide globals shared across the service
' (controller tables, screen arrays, paths, database connections, limits), and runs system macros.
' Execute_SysMacro reads every qualifying step of one macro for one source controller from the
' DB_Hardware connection and dispatches each row by its command code. Steps for other drivers
' become command strings passed to DynScrn_Req with a folder under RemotePath\Drivers. Email,
' shell and URL steps write an INI request file under RemotePath and launch is2_shell on it, and a
' command-file step copies a file into LocalPath\Commands. Any runtime error is logged with the
' current command and execution resumes at the next statement.
Partial Module m_cnr
    ''' <summary>
    ''' The Unicode (W) entry point is used, so strings marshal as UTF-16; because lpReturnedString
    ''' is passed ByVal as a String, a caller must pre-fill it to at least nSize characters to
    ''' receive the value.
    ''' </summary>
    Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" _
    (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As String, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Returns nonzero on success and creates the INI file if it does not exist, which is how the
    ''' request files for is2_shell are built one key at a time.
    ''' </summary>
    Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" _
    (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpString As String, _
    ByVal lpFileName As String) As Integer
    Public Driver_ID As Int16, Driver_Name As String
    Public Const Driver_Num As Int16 = 24000
    ''' <summary>
    ''' Arrays below sized Max_CNRs + 1 have an upper bound of 256, giving 257 slots per controller
    ''' index, from 0 to 256.
    ''' </summary>
    Public Const Max_CNRs As Int16 = 255, MAX_ACR_PER_WAP As Int16 = 70, MAX_Inputs_PER_WAP As Int16 = 532, MAX_Outputs_PER_WAP As Int16 = 532
    ''' <summary>
    ''' LockMsg is allocated when the module initializes: 257 × 34 × 1001 = 8,746,738 string slots.
    ''' </summary>
    Public LockMsg(Max_CNRs + 1, 33, 1000) As String, output_scrn(Max_CNRs + 1, 532) As Int16, errName As String, Reader_Scrn(Max_CNRs + 1, 70) As Int16
    Public STAT_CNTRL(Max_CNRs + 1, 33, 5) As Int16, Shutdown_Flag As Boolean, RemotePath As String, Process_Flag As Boolean
    Public Lock_Info_Flag(Max_CNRs + 1, 33) As Boolean, Badge_Length As Byte, Reissue_Length As Byte, IP_Address As String
    Public input_scrn(Max_CNRs + 1, MAX_Inputs_PER_WAP) As Int16, trans_input_scrn(Max_CNRs + 1, MAX_Inputs_PER_WAP) As Int16, ZULU_Time As Integer
    ''' <summary>
    ''' The signed 32-bit form of the Win32 predefined key handle 0x80000002.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = -2147483646
    Public StandAlone_Mode As Integer, Exec_Flag As Boolean = False, Driver_Service As Int16, UK_Date As Int16, Max_Regions As Int16
    Public Utag_Counter As Int32 = 0, RegDesc() As String, RMS_Counter As Int32 = 0, Debug_Mode As Int16, SQL_Server As Int16
    Public LocalPath As String, SitePath As String, DB_UserName As String, DB_Password As String, DB_Timeout As Integer
    Public TCP_IP As String, TCP_Port As Int16, PollDriver() As Int16, ca As Int16, logfilesize As Double
    Public timeschedule_scrn(Max_CNRs + 1, 99) As Int16, TimerCount As Int16, TimerEventCount As Int16, Global_Count As Int16 = 0
    Public Write_Out As Boolean = False, gbl_errnum As Integer, Controller() As Controller_Type, Write_Status() As Int16, dlindex As Integer
    Public dll_ver As String, checknum() As Int16, ava_ram() As String, tot_ram() As String, hw_ver() As String, sw_ver() As String
    Public TimeY() As String, TimeL() As String, LastCardy() As Int16, cardy() As String, Bio1Cardy() As String, Bio2Cardy() As String
    Public RoundRobin() As Int16, DB_CNX As DB_Con, DB_Access As ADODB.Connection, DB_Hardware As ADODB.Connection, Start As Boolean
    Public FileRead As Boolean, GMT As Double, PID As Single, Padr As String, Pdat As String, Max_Access_Levels As Int16
    Public Max_PIN_Digits As Int16, Issue_Code As Int16, APB_Location As Int16, Activation_Date As Int16, Deactivation_Date As Int16
    Public Vacation_Date As Int16, Upgrade_Date As Int16, Trigger_Code_Entries As Int16, Use_Limit As Int16, APB_Save_Time As Int16
    Public Precision_Access As Int16, Asset_Group As Int16, ACL_CARD_MAX As Int16, Max_Events As Double
    Public Const Max_Log_File_Size As Int32 = 50000
    Public Const Action_Max As Int16 = 1000, Trigger_Max As Int16 = 1000

    ''' <summary>
    ''' m is the macro id and src the controller address that owns it; nothing runs unless
    ''' StandAlone_Mode is 0.
    ''' </summary>
    Public Sub Execute_SysMacro(m As Int16, ByVal src As String)
        Dim port As Int16, rec As ADODB.Recordset, s As String, temp As String, i As Int16, dum As Int16, i2 As Int16, cmd As String
        Dim link As String, dummy As Integer, rec2 As ADODB.Recordset, command As String, macro As String
        On Error GoTo err_SysMacro
        cmd = ""
        If StandAlone_Mode = 0 Then
            command = ""
            link = ""
            macro = ""
            s = ""
            rec = New ADODB.Recordset
            rec.ActiveConnection = DB_Hardware
            rec.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rec.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rec.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Only command codes 2, 3, 4, 19, 26, 30, 31, 33, 34, 35 and 36 are fetched, matching
            ' the Select Case branches below; single quotes in src are doubled so the address
            ' stays a literal.
            rec.Open(TSQL("select address,property1,property2,property3,command,message from macros where macro_id = " & CInt(m) & " and controller_address = '" & Replace(src, "'", "''") & "' and (command=2 or command=3 or command=4 or command=19 or command =26 or command=30 or command =31 or command = 33 or command = 34 or command =35 or command=36)"))
            gbl_errnum = 0
            While rec.EOF = False
                ' The loop stops as soon as db_err_proc returns True.
                If db_err_proc() Then Exit While
                ' Prefixing "0" makes a Null or empty command read as 0; cmd is a String, so it
                ' holds the text form such as "2", which the inner Select Case compares against.
                cmd = Val("0" & rec.Fields("command").Value)
                ' The description is only used as the email subject in case 26; the other branches
                ' overwrite macro with the step address.
                macro = r_Macro("Description", "macro_descriptions", src, m)
                Select Case Val(cmd)
                    Case 2 To 4
                        macro = "" & rec.Fields("address").Value
                        link = macro
                        ' The address is split on dots: for "12.3.O5", i = 3 gives link "12", the
                        ' second dot at 5 gives i2 = 3, and the text after "O" gives port 5.
                        i = InStr(link, ".", CompareMethod.Binary)
                        link = Left(link, i - 1)
                        dum = InStr(i + 1, macro, ".", CompareMethod.Binary)
                        i2 = CShort(Mid(Left(macro, dum - 1), i + 1))
                        ' Steps are only forwarded when the address's first segment differs from
                        ' this driver's own Driver_ID.
                        If Driver_ID <> link Then
                            link = RemotePath & "\Drivers\" & link
                            dum = rec.Fields("property1").Value
                            Select Case cmd
                                Case "2"
                                    port = InStr(macro, "O", CompareMethod.Binary)
                                    port = Val(Mid(macro, port + 1))
                                    ' Fields are zero-padded to fixed widths: port 5, property1 30
                                    ' and i2 3 give "002 0Ecn0050003000003".
                                    DynScrn_Req(link, "002 0Ecn" & Right("000" & port, 3) & Right("00000" & dum, 5) & "00" & Right("000" & i2, 3))
                                Case "3"
                                    port = InStr(macro, "O", CompareMethod.Binary)
                                    port = Val(Mid(macro, port + 1))
                                    ' Same layout as case 2 with the five-digit property1 and the
                                    ' "00" filler replaced by seven zeros, so the string length is
                                    ' unchanged.
                                    DynScrn_Req(link, "002 0Ecn" & Right("000" & port, 3) & "0000000" & Right("000" & i2, 3))
                                Case "4"
                                    port = InStr(macro, "O", CompareMethod.Binary)
                                    port = Val(Mid(macro, port + 1))
                                    DynScrn_Req(link, "002 09cf" & Right("000" & port, 3) & "00" & Right("000" & i2, 3))
                            End Select
                        End If
                    Case 30
                        macro = "" & rec.Fields("address").Value
                        link = macro
                        i = InStr(link, ".", CompareMethod.Binary)
                        link = Left(link, i - 1)
                        If Driver_ID <> link Then
                            dum = InStr(i + 1, macro, ".", CompareMethod.Binary)
                            i2 = CShort(Mid(Left(macro, dum - 1), i + 1))
                            ' Only the last character of the address is taken, so the port here is
                            ' a single digit.
                            port = Right(macro, 1)
                            link = RemotePath & "\Drivers\" & link
                            dum = Val("0" & rec.Fields("property3").Value)
                            ' property3 is reduced to a 0/1 flag so it occupies one character of
                            ' the command.
                            If dum > 0 Then dum = 1
                            ' The message is padded with spaces and cut to exactly 32 characters,
                            ' keeping the trailing "00" and the three-digit i2 at fixed positions.
                            DynScrn_Req(link, "002 2Edm" & port & Val("0" & rec.Fields("property1").Value) & dum & Right("00000" & rec.Fields("property2").Value, 5) & Left(rec.Fields("message").Value & Space(32), 32) & "00" & Right("000" & i2, 3))
                        End If
                    Case 19
                        command = "" & rec.Fields("message").Value
                        If Display_MCS = True Then Add_List("Command File- " & command)
                        ' The copy gets a unique name from utag with the .cm0 extension in the
                        ' Commands folder.
                        FileCopy(LocalPath & "\Data\" & command, LocalPath & "\Commands\cf" & utag() & ".cm0")
                    Case 26
                        command = "" & rec.Fields("message").Value
                        ' The request file name combines ComputerName with IS2_Lib.lastmod, and
                        ' all keys go under the [OS] section read by is2_shell.
                        s = ComputerName & "_email" & IS2_Lib.lastmod & ".IS2"
                        dummy = WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & s)
                        dummy = WritePrivateProfileString("OS", "To", command, RemotePath & "\" & s)
                        dummy = WritePrivateProfileString("OS", "Subject", macro, RemotePath & "\" & s)
                        ' cmd is reused for the body text, so an error after this point logs the
                        ' body rather than the command code.
                        cmd = "IS2000 executed Macro " & Chr(34) & macro & Chr(34)
                        dummy = WritePrivateProfileString("OS", "Body", cmd, RemotePath & "\" & s)
                        ' Shell starts is2_shell hidden and returns its process id without waiting
                        ' for it to finish.
                        dummy = Shell(RemotePath & "\is2_shell " & s, AppWinStyle.Hide)
                    Case 31
                        command = "" & rec.Fields("message").Value
                        s = ComputerName & "_shell" & IS2_Lib.lastmod & ".IS2"
                        dummy = WritePrivateProfileString("OS", "Command", "Shell", RemotePath & "\" & s)
                        dummy = WritePrivateProfileString("OS", "Path", command, RemotePath & "\" & s)
                        dummy = Shell(RemotePath & "\is2_shell " & s, AppWinStyle.Hide)
                    Case 33
                        command = "" & rec.Fields("message").Value
                        s = ComputerName & "_url" & IS2_Lib.lastmod & ".IS2"
                        dummy = WritePrivateProfileString("OS", "Command", "URL", RemotePath & "\" & s)
                        dummy = WritePrivateProfileString("OS", "URL", command, RemotePath & "\" & s)
                        dummy = Shell(RemotePath & "\is2_shell " & s, AppWinStyle.Hide)
                        If Display_MCS = True Then Add_List(src & ":" & command)
                    Case 34
                        s = rec.Fields("address").Value
                        macro = s
                        ' The controller type chooses the command syntax; only types 17000 and
                        ' 18000 produce a command, and others are skipped.
                        dummy = IS2_Lib.Return_Controller_Type(macro)
                        i = InStr(macro, ".", CompareMethod.Binary)
                        link = RemotePath & "\Drivers\" & Left(macro, i - 1)
                        dum = rec.Fields("property1").Value
                        Select Case dummy
                            Case 17000
                                Select Case rec.Fields("property2").Value
                                    Case 1
                                        ' Up to four characters after the first dot are
                                        ' left-padded and the last three kept, so "5.7" yields
                                        ' "007"; property2 1, 2 and 3 choose the ",NN", ",YY" and
                                        ' "!O" forms.
                                        DynScrn_Req(link, "001 " & Right("000" & Mid(macro, i + 1, 4), 3) & " !C" & Right("00" & CStr(dum), 2) & ",NN")
                                    Case 2
                                        DynScrn_Req(link, "001 " & Right("000" & Mid(macro, i + 1, 4), 3) & " !C" & Right("00" & dum, 2) & ",YY")
                                    Case 3
                                        DynScrn_Req(link, "001 " & Right("000" & Mid(macro, i + 1, 4), 3) & " !O" & Right("00" & dum, 2) & ",")
                                End Select
                            Case 18000
                                Select Case rec.Fields("property2").Value
                                    Case 1
                                        ' property2 1, 2 and 3 map to ARM, ARM1 and DISARM, each
                                        ' followed by property1 as two digits.
                                        DynScrn_Req(link, "001 " & Right("000" & Mid(macro, i + 1, 4), 3) & " ARM " & Right("00" & CStr(dum), 2))
                                    Case 2
                                        DynScrn_Req(link, "001 " & Right("000" & Mid(macro, i + 1, 4), 3) & " ARM1 " & Right("00" & dum, 2))
                                    Case 3
                                        DynScrn_Req(link, "001 " & Right("000" & Mid(macro, i + 1, 4), 3) & " DISARM " & Right("00" & dum, 2))
                                End Select
                        End Select
                    Case 35
                        s = rec.Fields("address").Value
                        ' The device address is the step address plus ".C" and property1, for
                        ' example "5.7" with property1 2 gives "5.7.C2".
                        temp = s & ".C" & Val("0" & rec.Fields("property1").Value)
                        rec2 = New ADODB.Recordset
                        rec2.ActiveConnection = DB_Hardware
                        rec2.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                        rec2.LockType = ADODB.LockTypeEnum.adLockOptimistic
                        rec2.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                        rec2.Open(TSQL("select alarm_message from devices where address = '" & Replace(temp, "'", "''") & "'"))
                        gbl_errnum = 0
                        If Not rec2.EOF Then
                            temp = "" & rec2.Fields("alarm_message").Value
                            ' The device's alarm message, property2 and 30000 go to Video_CMD, and
                            ' its result is sent as a URL request through is2_shell.
                            command = "" & Video_CMD(Val("0" & rec.Fields("property2").Value), 30000, temp)
                            temp = ComputerName & "_url" & IS2_Lib.lastmod & ".IS2"
                            dummy = WritePrivateProfileString("OS", "Command", "URL", RemotePath & "\" & temp)
                            dummy = WritePrivateProfileString("OS", "URL", command, RemotePath & "\" & temp)
                            dummy = Shell(RemotePath & "\is2_shell " & temp, AppWinStyle.Hide)
                        End If
                        ' rec2 is closed whether or not the device row was found.
                        rec2.Close()
                    Case 36
                        command = "" & rec.Fields("message").Value
                        macro = "" & rec.Fields("address").Value
                        link = macro
                        i = InStr(link, ".", CompareMethod.Binary)
                        link = Left(link, i - 1)
                        dum = InStr(i + 1, macro, ".", CompareMethod.Binary)
                        i2 = CShort(Mid(Left(macro, dum - 1), i + 1))
                        If Driver_ID <> link Then
                            link = RemotePath & "\Drivers\" & link
                            ' The raw message text is sent between the "005 " prefix and the
                            ' three-digit i2.
                            DynScrn_Req(link, "005 " & command & Right("000" & i2, 3))
                        End If
                End Select
                rec.MoveNext()
            End While
            rec.Close()
        End If
        ' Prevents normal completion from falling into the error handler.
        Exit Sub
err_SysMacro:
        errName = "err_SysMacro:  Command=" & cmd
        show_err("Execute_SysMacro:  " & Err.Description)
        ' Resume Next continues with the statement after the one that failed, so a bad row inside
        ' the loop does not end processing of the remaining steps.
        Resume Next
    End Sub


End Module
