' Holds the driver's shared state as public module fields: configuration values, database
' connections, per-controller arrays and counters. It also declares the Windows INI-file functions
' and provides Execute_SysMacro, which runs the rows of one system macro. Execute_SysMacro reads
' the macro's rows through DB_Hardware. For each row it does one of three things: forwards a
' request string to another driver's folder through DriverCommands.DynScrn_Req, copies a command
' file, or writes an INI request file and starts is2_shell hidden. It relies on DB_Hardware being
' open and on RemotePath and LocalPath being set, and does nothing while StandAlone_Mode is
' nonzero.
Imports ISCommon
Imports ADODB
Partial Module DriverState
    ''' <summary>
    ''' Compared with the text before the first dot of a macro address. Rows of commands 2-4, 30 and
    ''' 36 whose address starts with this ID are not forwarded.
    ''' </summary>
    Public Driver_ID As Short
    Public Const Driver_Num As Short = 30304
    Public Driver_Name As String
    Public Const Max_CNRs As Short = 255
    Public Const MAX_ACR_PER_WAP As Short = 2
    Public Const MAX_Inputs_PER_WAP As Short = 16
    Public Const MAX_Outputs_PER_WAP As Short = 16
    Public errName As String
    Public Shutdown_Flag As Boolean
    ''' <summary>
    ''' Base folder for the "\Drivers\&lt;id&gt;" request targets, for the INI request files and for
    ''' the is2_shell program that Execute_SysMacro starts.
    ''' </summary>
    Public RemotePath As String
    Public Process_Flag As Boolean
    Public Badge_Length As Byte
    Public Reissue_Length As Byte
    Public IP_Address As String
    Public ZULU_Time As Integer
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    ''' <summary>
    ''' Any nonzero value makes Execute_SysMacro return without reading the database.
    ''' </summary>
    Public StandAlone_Mode As Integer
    Public UK_Date As Short
    Public Max_Regions As Short
    Public RegDesc() As String
    Public Debug_Mode As Short
    Public SQL_Server As Short
    Public SQL_AppRole As Integer
    Public DB_AppName As String
    Public DB_AppPassword As String
    ''' <summary>
    ''' Command 19 copies from its Data subfolder into its Commands subfolder.
    ''' </summary>
    Public LocalPath As String
    Public SitePath As String
    Public DB_UserName As String
    Public DB_Password As String
    Public DB_Timeout As Integer
    Public TCP_IP As String
    Public TCP_Port As Short
    Public PollDriver() As Short
    Public CardAddress As Short
    Public logfilesize As Double
    Public TimerCount As Short
    Public TimerEventCount As Short
    Public Write_Out As Boolean
    ''' <summary>
    ''' Execute_SysMacro sets this back to 0 right after each recordset it opens.
    ''' </summary>
    Public gbl_errnum As Integer
    Public Controller() As Controller_Type
    Public Write_Status() As Short
    Public dlindex As Integer
    Public dll_ver As String
    Public checknum() As Short
    Public ava_ram() As String
    Public tot_ram() As String
    Public HardwareVersion() As String
    Public SoftwareVersion() As String
    Public TimeY() As String
    Public TimeL() As String
    Public LastCardy() As Short
    Public cardy() As String
    Public Bio1Cardy() As String
    Public Bio2Cardy() As String
    Public DB_CNX As DbConnectionInfo
    Public DB_Access As ADODB.Connection
    ''' <summary>
    ''' Connection that Execute_SysMacro uses for both the macros query and the devices lookup, so
    ''' it must be open before a macro runs.
    ''' </summary>
    Public DB_Hardware As ADODB.Connection
    Public Start As Boolean
    Public FileRead As Boolean
    Public GmtOffset As Double
    Public PID As Single
    Public Padr As String
    Public Pdat As String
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
    Public Const Max_Log_File_Size As Integer = 50000
    Public Const Action_Max As Short = 1000
    Public Const Trigger_Max As Short = 1000

    ''' <summary>
    ''' The W entry points, declared Unicode, pass VB strings as UTF-16. WritePrivateProfileString
    ''' creates the named INI file if it does not yet exist.
    ''' </summary>
    Public Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

	Public Utag_Counter As Integer = 0
	Public RMS_Counter As Integer = 0
	Public Exec_Flag As Boolean = False

    Public Global_Count As Short = 0

    ''' <summary>
    ''' VB upper bounds are inclusive, so this holds 257 by 34 flags (indexes 0..256 and 0..33).
    ''' </summary>
    Public Lock_Info_Flag(256, 33) As Boolean
    ''' <summary>
    ''' Likewise 257 by 100 entries, indexes 0..256 and 0..99.
    ''' </summary>
    Public timeschedule_scrn(256, 99) As Short

    ''' <summary>
    ''' m is the macro ID and src is the controller address; both select rows in the macros table.
    ''' </summary>
    Public Sub Execute_SysMacro(ByVal m As Short, ByVal src As String)
        ' On an error within a row the handler logs it and moves on to the next row, so one bad
        ' row does not stop the rest. Any other error is logged and ends the run.
        On Error GoTo L2
        ' Declared before the handler is armed so the handler can put the current command code
        ' into errName.
        Dim command As String = ""
        ' True only while a row is being handled, so the handler knows whether it can resume at
        ' the next row.
        Dim inRow As Boolean = False
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset
            Dim dotPos As Short
            Dim rsDevice As ADODB.Recordset
            Dim message As String = ""
            Dim fileName As String = ""
            Dim result As Integer
            Dim address As String = ""
            Dim target As String = ""
            rs = New ADODB.Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The apostrophes in src are doubled to keep the SQL literal intact. Only the eleven
            ' listed command codes are returned, and each has a branch below.
            rs.Open(SystemHelper.IS2_Lib.TSQL("select address,property1,property2,property3,command,message from macros where macro_id = " & m & " and controller_address = '" & Replace(src, "'", "''") & "' and (command=2 or command=3 or command=4 or command=19 or command =26 or command=30 or command =31 or command = 33 or command = 34 or command =35 or command=36)"))
            gbl_errnum = 0
            Do While Not rs.EOF
                inRow = True
                ' A True result from db_err_proc ends the row loop.
                If db_err_proc() Then
                    Exit Do
                End If
                ' Prefixing "0" turns a null or empty field into 0. For example, null gives "0"
                ' and 0, while "19" gives "019" and 19.
                command = CStr(Val("0" & rs.Fields("command").Value))
                ' For command 26 this description becomes the e-mail subject; the other branches
                ' that need an address replace it with the row's own address.
                address = m_data.r_Macro("Description", "macro_descriptions", src, m)
                Dim outputNum, nodeNum, number As Short
                Select Case Val(command)
                    ' For an address such as "12.5.O3": dotPos is 3, target is "12", and the
                    ' second dot is at 5, so nodeNum is Mid("12.5", 4) = 5. An address without a
                    ' dot makes Left get a negative length. That raises an error, and the handler
                    ' logs it and skips the row.
                    Case 2 To 4
                        address = "" & rs.Fields("address").Value
                        target = address
                        dotPos = CShort(InStr(target, "."))
                        target = Left(target, dotPos - 1)
                        number = CShort(InStr(dotPos + 1, address, "."))
                        nodeNum = CShort(Mid(Left(address, number - 1), dotPos + 1))
                        ' Rows addressed to this driver itself are left alone; only other drivers
                        ' receive a request.
                        If Not (Driver_ID = CDbl(target)) Then
                            target = RemotePath & "\Drivers\" & target
                            number = CShort(rs.Fields("property1").Value)
                            ' command holds the code as text, so these cases compare its numeric
                            ' value.
                            Select Case command
                                Case 2
                                    outputNum = CShort(InStr(address, "O"))
                                    outputNum = CShort(Val(Mid(address, outputNum + 1)))
                                    ' With output 3, property1 45 and node 5, this sends "002
                                    ' 0Ecn" & "003" & "00045" & "00" & "005".
                                    DriverCommands.DynScrn_Req(target, "002 0Ecn" & Right("000" & outputNum, 3) & Right("00000" & number, 5) & "00" & Right("000" & nodeNum, 3))
                                Case 3
                                    outputNum = CShort(InStr(address, "O"))
                                    outputNum = CShort(Val(Mid(address, outputNum + 1)))
                                    ' Same layout as code 2, with seven zeros where the padded
                                    ' property1 value and its two-zero filler would be.
                                    DriverCommands.DynScrn_Req(target, "002 0Ecn" & Right("000" & outputNum, 3) & "0000000" & Right("000" & nodeNum, 3))
                                Case 4
                                    outputNum = CShort(InStr(address, "O"))
                                    outputNum = CShort(Val(Mid(address, outputNum + 1)))
                                    DriverCommands.DynScrn_Req(target, "002 09cf" & Right("000" & outputNum, 3) & "00" & Right("000" & nodeNum, 3))
                            End Select
                        End If
                    Case 30
                        address = "" & rs.Fields("address").Value
                        target = address
                        dotPos = CShort(InStr(target, "."))
                        target = Left(target, dotPos - 1)
                        If Not (Driver_ID = CDbl(target)) Then
                            number = CShort(InStr(dotPos + 1, address, "."))
                            nodeNum = CShort(Mid(Left(address, number - 1), dotPos + 1))
                            ' Only the last character of the address is taken as the output
                            ' number, so a single digit.
                            outputNum = CShort(Right(address, 1))
                            target = RemotePath & "\Drivers\" & target
                            ' Because of the "0" prefix, Val stops at a leading minus sign, so
                            ' this is never negative. Any positive value is collapsed to 1 so the
                            ' flag takes one character.
                            number = CShort(Val("0" & rs.Fields("property3").Value))
                            If number > 0 Then
                                number = 1
                            End If
                            ' The message is padded with spaces and cut to exactly 32 characters,
                            ' keeping the fields after it at fixed positions.
                            DriverCommands.DynScrn_Req(target, "002 2Edm" & outputNum & Val("0" & rs.Fields("property1").Value) & number & Right("00000" & rs.Fields("property2").Value, 5) & Left(CStr(rs.Fields("message").Value & Space(32)), 32) & "00" & Right("000" & nodeNum, 3))
                        End If
                    Case 19
                        message = "" & rs.Fields("message").Value
                        If SystemHelper.Display_MCS Then
                            Add_List("Command File- " & message)
                        End If
                        ' If Data\<message> does not exist, FileCopy raises an error; the handler
                        ' logs it and moves on to the next row.
                        FileCopy(LocalPath & "\Data\" & message, LocalPath & "\Commands\cf" & utag() & ".cm0")
                    Case 26
                        message = "" & rs.Fields("message").Value
                        ' The request file name joins the computer name, a kind tag and the
                        ' lastmod value, and is written under RemotePath.
                        fileName = SystemHelper.ComputerName & "_email" & SystemHelper.IS2_Lib.lastmod() & ".IS2"
                        result = WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & fileName)
                        result = WritePrivateProfileString("OS", "To", message, RemotePath & "\" & fileName)
                        result = WritePrivateProfileString("OS", "Subject", address, RemotePath & "\" & fileName)
                        ' command is reused for the body text. If a later step in this row fails,
                        ' errName shows this text instead of the code.
                        command = "IS2000 executed Macro """ & address & """"
                        result = WritePrivateProfileString("OS", "Body", command, RemotePath & "\" & fileName)
                        ' Wait is False, so Shell starts is2_shell hidden and returns its process
                        ' ID without waiting; the -1 timeout applies only when waiting.
                        result = Shell(RemotePath & "\is2_shell " & fileName, AppWinStyle.Hide, False, -1)
                    Case 31
                        message = "" & rs.Fields("message").Value
                        fileName = SystemHelper.ComputerName & "_shell" & SystemHelper.IS2_Lib.lastmod() & ".IS2"
                        result = WritePrivateProfileString("OS", "Command", "Shell", RemotePath & "\" & fileName)
                        result = WritePrivateProfileString("OS", "Path", message, RemotePath & "\" & fileName)
                        result = Shell(RemotePath & "\is2_shell " & fileName, AppWinStyle.Hide, False, -1)
                    Case 33
                        message = "" & rs.Fields("message").Value
                        fileName = SystemHelper.ComputerName & "_url" & SystemHelper.IS2_Lib.lastmod() & ".IS2"
                        result = WritePrivateProfileString("OS", "Command", "URL", RemotePath & "\" & fileName)
                        result = WritePrivateProfileString("OS", "URL", message, RemotePath & "\" & fileName)
                        result = Shell(RemotePath & "\is2_shell " & fileName, AppWinStyle.Hide, False, -1)
                        If SystemHelper.Display_MCS Then
                            Add_List(src & ":" & message)
                        End If
                    ' Unlike codes 2-4, 30 and 36, this branch does not check Driver_ID; it sends
                    ' to whatever driver folder the address prefix names.
                    Case 34
                        target = CStr(rs.Fields("address").Value)
                        fileName = target
                        result = SystemHelper.IS2_Lib.Return_Controller_Type(fileName)
                        dotPos = CShort(InStr(fileName, "."))
                        target = RemotePath & "\Drivers\" & Left(fileName, dotPos - 1)
                        number = CShort(rs.Fields("property1").Value)
                        ' What is sent depends on the controller type returned for the address.
                        ' Types other than 17000 and 18000 send nothing.
                        Select Case result
                            Case 17000
                                ' property2 values other than 1, 2 or 3 send nothing.
                                Select Case rs.Fields("property2").Value
                                    Case 1
                                        ' For an address "7.0012", Mid gives "0012" and
                                        ' Right("0000012", 3) gives "012". property1 is padded to
                                        ' two digits.
                                        DriverCommands.DynScrn_Req(target, "001 " & Right("000" & Mid(fileName, dotPos + 1, 4), 3) & " !C" & Right("00" & number, 2) & ",NN")
                                    Case 2
                                        DriverCommands.DynScrn_Req(target, "001 " & Right("000" & Mid(fileName, dotPos + 1, 4), 3) & " !C" & Right("00" & number, 2) & ",YY")
                                    Case 3
                                        DriverCommands.DynScrn_Req(target, "001 " & Right("000" & Mid(fileName, dotPos + 1, 4), 3) & " !O" & Right("00" & number, 2) & ",")
                                End Select
                            Case 18000
                                Select Case rs.Fields("property2").Value
                                    Case 1
                                        DriverCommands.DynScrn_Req(target, "001 " & Right("000" & Mid(fileName, dotPos + 1, 4), 3) & " ARM " & Right("00" & number, 2))
                                    Case 2
                                        DriverCommands.DynScrn_Req(target, "001 " & Right("000" & Mid(fileName, dotPos + 1, 4), 3) & " ARM1 " & Right("00" & number, 2))
                                    Case 3
                                        DriverCommands.DynScrn_Req(target, "001 " & Right("000" & Mid(fileName, dotPos + 1, 4), 3) & " DISARM " & Right("00" & number, 2))
                                End Select
                        End Select
                    Case 35
                        target = CStr(rs.Fields("address").Value)
                        ' Builds the device address from the macro address and property1, for
                        ' example "4.2" with property1 7 gives "4.2.C7".
                        fileName = target & ".C" & Val("0" & rs.Fields("property1").Value)
                        rsDevice = New ADODB.Recordset
                        rsDevice.ActiveConnection = DB_Hardware
                        rsDevice.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                        rsDevice.LockType = ADODB.LockTypeEnum.adLockOptimistic
                        rsDevice.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                        rsDevice.Open(SystemHelper.IS2_Lib.TSQL("select alarm_message from devices where address = '" & Replace(fileName, "'", "''") & "'"))
                        gbl_errnum = 0
                        If Not rsDevice.EOF Then
                            fileName = "" & rsDevice.Fields("alarm_message").Value
                            ' The device's alarm_message, the property2 value and 30000 go to
                            ' Video_CMD. Its result is written below as the URL of an is2_shell
                            ' request.
                            message = DriverCommands.Video_CMD(CShort(Val("0" & rs.Fields("property2").Value)), 30000, fileName) & ""
                            fileName = SystemHelper.ComputerName & "_url" & SystemHelper.IS2_Lib.lastmod() & ".IS2"
                            result = WritePrivateProfileString("OS", "Command", "URL", RemotePath & "\" & fileName)
                            result = WritePrivateProfileString("OS", "URL", message, RemotePath & "\" & fileName)
                            result = Shell(RemotePath & "\is2_shell " & fileName, AppWinStyle.Hide, False, -1)
                        End If
                        ' Closed whether or not a matching device was found; when none is found no
                        ' request is written.
                        rsDevice.Close()
                    Case 36
                        message = "" & rs.Fields("message").Value
                        address = "" & rs.Fields("address").Value
                        target = address
                        dotPos = CShort(InStr(target, "."))
                        target = Left(target, dotPos - 1)
                        number = CShort(InStr(dotPos + 1, address, "."))
                        nodeNum = CShort(Mid(Left(address, number - 1), dotPos + 1))
                        If Not (Driver_ID = CDbl(target)) Then
                            target = RemotePath & "\Drivers\" & target
                            ' Sends the raw message followed by the node number padded to three
                            ' digits, for example node 5 adds "005".
                            DriverCommands.DynScrn_Req(target, "005 " & message & Right("000" & nodeNum, 3))
                        End If
                End Select
' Resume point after a row error, so the cursor still advances and the next row runs.
L3:
                inRow = False
                rs.MoveNext()
            Loop
            rs.Close()
        End If
        Exit Sub
L2:
        errName = "err_SysMacro:  Command=" & command
        show_err("Execute_SysMacro:  " & Err.Description)
        ' An error outside a row, such as a failed query open, is only logged, and the routine
        ' then ends.
        If inRow Then
            Resume L3
        End If
    End Sub

End Module
