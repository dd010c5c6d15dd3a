' Holds the driver's shared state as module-wide globals, declares the Win32 INI-file functions,
' and reads the hardware database over ADODB to act on it. Execute_SysMacro reads the macro rows
' for one macro and source controller and handles each command code in turn. Depending on the
' code, it builds a request string and passes it with another driver's folder to PEL.DynScrn_Req,
' copies a command file, or writes an INI request file and launches is2_shell on it.
' Refresh_Controller_Name and DoorCount query the controllers table for addresses under this
' Driver_ID. Every INI write from this module goes through WritePrivateProfileStringIS, which
' serializes callers on _iniLock.
Imports ADODB
Imports ISCommon
Imports DalteDor
Imports IS2000_Library.OS
Imports System.Text
Imports System.Threading
Imports IS2000Common

Partial Module m_cnr
    Private _eventTimer As Timer
    Private _tcb As TimerCallback
    Private ReadOnly _eventQueue As New Queue(Of ISMessage)
    Private ReadOnly _eventLock As New Object
    Private _eventProcessing As Boolean = False

    Private Const TIMER_START_DELAY As Integer = 1000
    Private Const EVENT_CHECK_INTERVAL As Integer = 50

    Public Const MAX_ACR_PER_WAP As Int16 = 2
    Public Const MAX_Inputs_PER_WAP As Int16 = 16
    Public Const MAX_Outputs_PER_WAP As Int16 = 16

    ''' <summary>
    ''' With the Unicode declaration, strings are marshalled as UTF-16. The caller must pre-size
    ''' lpReturnedString to at least nSize characters, because the API writes the value into that
    ''' buffer and returns the number of characters copied.
    ''' </summary>
    Public Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias _
        "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName _
        As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal _
        nSize As Integer, ByVal lpFileName As String) As Integer

    Public Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias _
        "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName _
        As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Wraps the raw API call in a SyncLock, so threads writing INI files through this module never
    ''' update a file at the same moment.
    ''' </summary>
    Public Function WritePrivateProfileStringIS(ByVal lpApplicationName As String,
                                                ByVal lpKeyName As String,
                                                ByVal lpString As String,
                                                ByVal lpFileName As String) As Integer
        ' _iniLock is a module field with an initializer, so it already exists before any caller
        ' can reach this lock.
        SyncLock _iniLock
            WritePrivateProfileString(lpApplicationName, lpKeyName, lpString, lpFileName)
        End SyncLock
    End Function

    Public Const Driver_Num As Integer = 11000
    Public Driver_Name As String

    ''' <summary>
    ''' This array and the other unbounded arrays below stay Nothing until they are ReDim'd, so
    ''' indexing them earlier raises an error.
    ''' </summary>
    Public Write_Status() As Int16
    Public Const Max_CNRs As Int16 = 255

    Public dlindex As Integer
    Public dll_ver As String 'version of the dll
    Public hw_ver() As String 'Version of the Hardware board
    Public checknum() As Int16

    Public DB_CNX As DB_Con 'db connections

    Public DB_Access As Connection

    Public Start As Boolean 'start driver flag
    Public FileRead As Boolean 'ini file read flag
    Public Shutdown_Flag As Boolean 'flag to shutdown driver
    Public Process_Flag As Boolean 'CNR processing flag

    Public GMT As Double 'Universal mean time (GMT)

    Public Web_IP As String
    Public SDK_Port As Double

    Public gbl_Data As String '1024 bytes of input read from alarm socket
    Public gbl_Header As Long
    Public DriverMode As Int32 '1 Terminal, 2 Server, 4 Central Monitoring Station
    Public Process_Online_Flag As Boolean 'CNR Online processing flag
    Public Online_Count As Int16 'Controller count for Online process
    Public Badge_Length As Byte 'expanded badge length
    Public Reissue_Length As Byte 'expanded reissue string length
    ''' <summary>
    ''' In VB.NET, "As String" here types both C1 and C2.
    ''' </summary>
    Public C1, C2 As String
    Public PID As Single 'point ID
    Public Padr As String
    Public Pdat As String
    Public IP_Address As String

    Public ZULU_Time As Int32
    ''' <summary>
    ''' This is the signed 32-bit form of the Win32 predefined HKEY_LOCAL_MACHINE handle,
    ''' 0x80000002.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Int32 = -2147483646
    Public StandAlone_Mode As Int32
    Public UK_Date As Int16 'control string date format

    Public Max_Regions As Int16
    Public RegDesc() As String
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
    Public SQL_Server As Int16
    Public SQL_AppRole As Int32
    Public DB_AppName As String
    Public DB_AppPassword As String
    Public ACL_CARD_MAX As Int16

    Public SitePath As String

    Public Global_Count As Int16 = 0
    Public Max_Events As Double
    Public Const Max_Log_File_Size As Integer = 50000

    Public Const Action_Max As Int16 = 1000
    Public Const Trigger_Max As Int16 = 1000

    Public RMS_Counter As Int32 = 0

    Public Exec_Flag As Boolean = False

    Public Write_Out As Boolean

    Public DB_UserName As String
    Public DB_Password As String
    Public DB_Timeout As Int32

    ''' <summary>
    ''' VB array bounds are inclusive, so this holds indices 0 to 256 by 0 to 33, which is 257 x 34
    ''' flags.
    ''' </summary>
    Public Lock_Info_Flag(256, 33) As Boolean

    ''' <summary>
    ''' With inclusive bounds this is 257 x 100 entries, indexed 0 to 256 by 0 to 99.
    ''' </summary>
    Public timeschedule_scrn(256, 99) As Int16

    Public PollDriver() As Int16

    Public TCP_IP As String

    Public TCP_Port As Int16

    Public ca As Int16
    Public logfilesize As Double
    Public TimerCount As Int16
    Public TimerEventCount As Int16

    ''' <summary>
    ''' The attribute stops the JIT from inlining or optimizing this method.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining _
        Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Sub Execute_SysMacro(ByVal m As Int16, ByVal src As String)
        ' Any runtime error jumps to err_SysMacro, which logs it and resumes at the next
        ' statement, so one bad row does not end the whole macro.
        On Error GoTo err_SysMacro

        Dim SysM As String = ""

        ' When StandAlone_Mode is nonzero, nothing runs and the sub returns at once.
        If StandAlone_Mode = 0 Then

            Dim rs As Recordset
            Dim rs1 As Recordset
            Dim td As String
            Dim tp As String
            Dim r As Int32
            Dim macro_name As String
            Dim tdevname As String
            Dim tc As Int16
            Dim tm As Int16
            Dim entry As String
            Dim ttc As Int16
            Dim tdriver As String


            macro_name = ""
            entry = ""
            td = ""
            tp = ""

            rs = New Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = CursorTypeEnum.adOpenForwardOnly
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient

            ' The query selects only the command codes that the Select Case below handles. Single
            ' quotes in src are doubled so it stays inside the SQL string literal.
            rs.Open(OS.IS2_Lib.TSQL("select address,property1,property2,property3,command,message from macros where macro_id = " _
            & CStr(m) & " and controller_address = '" & Replace(src, "'", "''") &
            "' and (command=2 or command=3 or command=4 or command=19 or command =26 or command=30 or command =31 or command = 33 or command = 34 or command =35 or command=36)"))

            ' The loop stops as soon as gbl_errnum becomes positive, so it is cleared here before
            ' the first row.
            gbl_errnum = 0

            While Not rs.EOF
                If gbl_errnum > 0 Then Exit While
                ' Prefixing "0" before Val makes a Null or empty command field read as 0, which
                ' matches no case, so the row is skipped.
                SysM = CStr(Val("0" & rs.Fields("command").Value))
                ' Only Case 26 keeps this description, using it as the mail subject. The other
                ' cases overwrite macro_name with the row's address.
                macro_name = r_Macro("Description", "macro_descriptions", src, m)
                Select Case Val(String.Concat("0", SysM))
                    Case 2 To 4
                        ' The address is parsed as driver.controller.rest. For example, "7.5.O3"
                        ' gives td "7", tc 2, tm 4 and tp "5"; the text after the first "O" then
                        ' gives output 3.
                        macro_name = "" & rs.Fields("address").Value
                        td = macro_name
                        tc = InStr(td, ".", CompareMethod.Binary)
                        td = Left(td, tc - 1)
                        tm = InStr(tc + 1, macro_name, ".", CompareMethod.Binary)
                        tp = CShort(Mid(Left(macro_name, tm - 1), tc + 1))
                        ' Only addresses that belong to another driver are forwarded. td becomes
                        ' that driver's folder under RemotePath, and it is the target passed to
                        ' DynScrn_Req.
                        If Driver_ID <> CDbl(td) Then
                            td = RemotePath & "\Drivers\" & td
                            tm = rs.Fields("property1").Value
                            Select Case SysM
                                Case 2 'all on
                                    ttc = InStr(macro_name, "O", CompareMethod.Binary)
                                    ttc = Val("0" & Mid(macro_name, ttc + 1))
                                    ' Right("000" & x, 3) pads to three digits and keeps only the
                                    ' last three. Output 3, property1 250 and controller 5 give
                                    ' "002 0Ecn003002500000005".
                                    PEL.DynScrn_Req(td, "002 0Ecn" & Right("000" & CStr(ttc), 3) & Right("00000" & CStr(tm), 5) & "00" & Right("000" & tp, 3))
                                Case 3 'everything off
                                    ttc = InStr(macro_name, "O", CompareMethod.Binary)
                                    ttc = Val("0" & Mid(macro_name, ttc + 1))
                                    ' This is the same layout as the all-on request, with seven
                                    ' zeros filling the places of property1 and the "00".
                                    PEL.DynScrn_Req(td, "002 0Ecn" & Right("000" & CStr(ttc), 3) & "0000000" & Right("000" & tp, 3))

                                Case 4 'conditional toggle
                                    ttc = InStr(macro_name, "O", CompareMethod.Binary)
                                    ttc = Val("0" & Mid(macro_name, ttc + 1))
                                    ' The layout is "002 09cf", then the 3-digit output, "00", and
                                    ' the 3-digit controller.
                                    PEL.DynScrn_Req(td, "002 09cf" & Right("000" & CStr(ttc), 3) & "00" & Right("000" & tp, 3))

                            End Select
                        End If
                    Case 30 '007 set custom device text

                        macro_name = "" & rs.Fields("address").Value
                        td = macro_name
                        tc = InStr(td, ".", CompareMethod.Binary)
                        td = Left(td, tc - 1)

                        If Driver_ID <> CDbl(td) Then

                            tm = InStr(tc + 1, macro_name, ".", CompareMethod.Binary)
                            tp = CShort(Mid(Left(macro_name, tm - 1), tc + 1))
                            ' The last character of the address must be a digit, because it is
                            ' converted into the Int16 tc.
                            tc = Right(macro_name, 1)
                            td = RemotePath & "\Drivers\" & td
                            tm = Val("0" & rs.Fields("property3").Value)
                            ' property3 is reduced to a 0 or 1 flag.
                            If tm > 0 Then tm = 1

                            ' property1 is added without padding, while property2 is padded to
                            ' five digits. The message is padded with spaces or cut to exactly 32
                            ' characters, so "Lobby" is followed by 27 spaces.
                            PEL.DynScrn_Req(td, "002 2Edm" & tc & Val("0" & rs.Fields("property1").Value) & tm &
                                            Right(CStr("00000" & rs.Fields("property2").Value), 5) &
                                            Left(CStr(rs.Fields("message").Value & Space(32)), 32) & "00" & Right("000" & tp, 3))
                        End If

                    Case 19 'runs command file

                        tdevname = CStr("" & rs.Fields("message").Value)
                        If Display_MCS = True Then
                            Add_List("Command File- " & tdevname)
                        End If

                        ' The file named in the message is copied from Data into Commands, and
                        ' utag() supplies the target name.
                        FileCopy(LocalPath & "\Data\" & tdevname, LocalPath & "\Commands\cf" & utag() & ".cm0")

                    Case 26

                        tdevname = "" & rs.Fields("message").Value
                        ' The request file name combines ComputerName and OS.IS2_Lib.lastmod. Its
                        ' OS section carries Command=EMail plus To, Subject and Body keys, and all
                        ' writes finish before is2_shell is started.
                        td = ComputerName & "_email" & OS.IS2_Lib.lastmod & ".IS2"
                        r = WritePrivateProfileStringIS("OS", "Command", "EMail", RemotePath & "\" & td)
                        r = WritePrivateProfileStringIS("OS", "To", tdevname, RemotePath & "\" & td)
                        r = WritePrivateProfileStringIS("OS", "Subject", macro_name, RemotePath & "\" & td)
                        entry = "IS2000 executed Macro " & Chr(34) & macro_name & Chr(34)
                        r = WritePrivateProfileStringIS("OS", "Body", entry, RemotePath & "\" & td)
                        ' Shell starts is2_shell hidden with the request file name and does not
                        ' wait for it to exit.
                        r = Shell(RemotePath & "\is2_shell " & td, AppWinStyle.Hide, False)

                    Case 31

                        tdevname = "" & rs.Fields("message").Value
                        ' This is the same request-file pattern with Command=Shell, and the
                        ' message is the Path value.
                        td = ComputerName & "_shell" & OS.IS2_Lib.lastmod & ".IS2"
                        r = WritePrivateProfileStringIS("OS", "Command", "Shell", RemotePath & "\" & td)
                        r = WritePrivateProfileStringIS("OS", "Path", tdevname, RemotePath & "\" & td)
                        r = Shell(RemotePath & "\is2_shell " & td, AppWinStyle.Hide, False)

                    Case 33

                        tdevname = "" & rs.Fields("message").Value
                        ' This is the same pattern with Command=URL, and the row's message is the
                        ' URL.
                        td = ComputerName & "_url" & OS.IS2_Lib.lastmod & ".IS2"
                        r = WritePrivateProfileStringIS("OS", "Command", "URL", RemotePath & "\" & td)
                        r = WritePrivateProfileStringIS("OS", "URL", tdevname, RemotePath & "\" & td)
                        r = Shell(RemotePath & "\is2_shell " & td, AppWinStyle.Hide, False)
                        If OS.Display_MCS Then
                            OS.Add_List(src & ":" & tdevname)
                        End If

                        ' *****************************************************
                        ' BEGIN - Issue 45 - Load URL from Devices.Alarm_Message
                        ' *****************************************************
                    Case 34
                        tdriver = rs.Fields("address").Value
                        macro_name = tdriver
                        ' The controller type returned here picks the request format below. Types
                        ' other than 17000 and 18000 send nothing. Unlike the other cases, this
                        ' one sends no matter which driver owns the address.
                        r = OS.IS2_Lib.Return_Controller_Type(macro_name)
                        tc = InStr(macro_name, ".", CompareMethod.Binary)
                        td = RemotePath & "\Drivers\" & Left(macro_name, tc - 1)
                        tm = rs.Fields("property1").Value

                        Select Case r

                            Case 17000
                                Select Case rs.Fields("property2").Value
                                    Case 1
                                        ' Mid takes up to four characters after the first dot and
                                        ' Right keeps the last three. Address "7.3" and property1
                                        ' 4 give "001 003 !C04,NN", while property2 2 sends ",YY"
                                        ' and 3 sends "!O04,".
                                        PEL.DynScrn_Req(td, "001 " & Right("000" & Mid(macro_name, tc + 1, 4), 3) &
                                                        " !C" & Right("00" & CStr(tm), 2) & ",NN")
                                    Case 2
                                        PEL.DynScrn_Req(td, "001 " & Right("000" & Mid(macro_name, tc + 1, 4), 3) &
                                                        " !C" & Right("00" & CStr(tm), 2) & ",YY")
                                    Case 3
                                        PEL.DynScrn_Req(td, "001 " & Right("000" & Mid(macro_name, tc + 1, 4), 3) &
                                                        " !O" & Right("00" & CStr(tm), 2) & ",")

                                End Select
                            Case 18000
                                Select Case rs.Fields("property2").Value
                                    Case 1
                                        ' property2 1, 2 and 3 select ARM, ARM1 and DISARM. The
                                        ' 2-digit value comes from property1.
                                        PEL.DynScrn_Req(td, "001 " & Right("000" & Mid(macro_name, tc + 1, 4), 3) & " ARM " & Right("00" & CStr(tm), 2))
                                    Case 2
                                        PEL.DynScrn_Req(td, "001 " & Right("000" & Mid(macro_name, tc + 1, 4), 3) & " ARM1 " & Right("00" & CStr(tm), 2))
                                    Case 3
                                        PEL.DynScrn_Req(td, "001 " & Right("000" & Mid(macro_name, tc + 1, 4), 3) & " DISARM " & Right("00" & CStr(tm), 2))
                                End Select

                        End Select

                    Case 35
                        tdriver = rs.Fields("address").Value
                        ' This builds the device address. For example, address "7.5" with
                        ' property1 4 gives "7.5.C4".
                        macro_name = CStr(tdriver & ".C" & Val("0" & rs.Fields("property1").Value))
                        rs1 = New Recordset
                        rs1.ActiveConnection = DB_Hardware
                        rs1.CursorType = CursorTypeEnum.adOpenForwardOnly
                        rs1.LockType = LockTypeEnum.adLockOptimistic
                        rs1.CursorLocation = CursorLocationEnum.adUseClient
                        rs1.Open(OS.IS2_Lib.TSQL("select alarm_message from devices where address = '" & Replace(macro_name, "'", "''") & "'"))
                        ' The flag is cleared again after the second query, so the outer loop does
                        ' not stop on this row.
                        gbl_errnum = 0
                        If Not rs1.EOF Then
                            macro_name = "" & rs1.Fields("alarm_message").Value
                            ' The device's alarm_message and property2 go to PEL.Video_CMD, and
                            ' its result, turned into a string, becomes the URL written into the
                            ' request file.
                            tdevname = CStr(PEL.Video_CMD(Val("0" & rs.Fields("property2").Value), 30000, macro_name) & "")
                            macro_name = OS.ComputerName & "_url" & OS.IS2_Lib.lastmod & ".IS2"
                            r = WritePrivateProfileStringIS("OS", "Command", "URL", RemotePath & "\" & macro_name)
                            r = WritePrivateProfileStringIS("OS", "URL", tdevname, RemotePath & "\" & macro_name)
                            r = Shell(RemotePath & "\is2_shell " & macro_name, AppWinStyle.Hide, False)
                        End If
                        ' rs1 is closed whether or not the device row was found.
                        rs1.Close()
                        ' *****************************************************
                        ' END - Issue 45 - Load URL from Devices.Alarm_Message
                        ' *****************************************************

                    Case 36 '002 send ascii data to custom device

                        tdevname = CStr(("" & rs.Fields("message").Value))
                        macro_name = CStr("" & rs.Fields("address").Value)
                        td = macro_name
                        tc = InStr(td, ".", CompareMethod.Binary)
                        td = Left(td, tc - 1)
                        tm = InStr(tc + 1, macro_name, ".", CompareMethod.Binary)
                        ' This uses the same driver.controller parsing as commands 2 to 4.
                        tp = CShort(Mid(Left(macro_name, tm - 1), tc + 1))

                        If Driver_ID <> CDbl(td) Then
                            td = RemotePath & "\Drivers\" & td
                            ' The layout is "005 ", then the raw message, then the 3-digit
                            ' controller.
                            PEL.DynScrn_Req(td, "005 " & tdevname & Right("000" & tp, 3))
                        End If

                End Select

                rs.MoveNext()
            End While
            rs.Close()
        End If

        ' Exit Sub keeps the normal path from falling through into the error handler.
        Exit Sub

err_SysMacro:
        ' errName records which command code was running when the error occurred.
        errName = "err_SysMacro:  Command=" & SysM
        show_err("Execute_SysMacro:  " & Err.Description)
        ' Resume Next continues with the statement after the one that failed. If gbl_errnum is now
        ' positive, the loop ends at its next check.
        Resume Next

    End Sub


    Public Sub Refresh_Controller_Name(ByVal cnr As Integer)

        ' Any failure, such as a missing connection or a missing Controller entry, is skipped
        ' without any message.
        On Error Resume Next

        Dim rs As Recordset

        rs = New Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        ' This reads the description of the controller at address Driver_ID.cnr.
        rs.Open("select description,address from controllers where address = '" & CStr(Driver_ID) & "." & CStr(cnr) & "'")
        If Not rs.EOF Then
            ' Concatenating with "" turns a Null description into an empty string. When no row
            ' exists, the old description stays.
            Controller(cnr).Description = "" & rs.Fields("description").Value
        End If
        rs.Close()

    End Sub

    Public Function DoorCount() As Int32
        On Error GoTo Err_DoorCount

        Dim tc As Int32 = 0

        Dim rs As Recordset
        rs = New Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        ' The LIKE pattern matches every controller address under this Driver_ID.
        rs.Open("select dialect,address from controllers where address like '" & CStr(Driver_ID) & ".%'")
        gbl_errnum = 0
        While Not rs.EOF
            If gbl_errnum > 0 Then Exit While
            ' A dialect of 2 counts as two doors, and every other value counts as one, including a
            ' Null dialect, which reads as 0. For example, dialects 2, 1 and Null give 4.
            Select Case Val("0" & rs.Fields("dialect").Value)
                Case 2
                    tc = tc + 2
                Case Else
                    tc = tc + 1
            End Select
            rs.MoveNext()
        End While
        rs.Close()

        DoorCount = tc
        Exit Function

' For error 91 the function exits before DoorCount is assigned, so it returns 0. Other errors
' resume at the next statement.
Err_DoorCount:
        show_err("DoorCount:  " & Err.Description)
        If Err.Number = 91 Then

            Exit Function

        End If
        Resume Next

    End Function

    ''' <summary>
    ''' This lock object serializes the INI writes made in WritePrivateProfileStringIS.
    ''' </summary>
    Private _iniLock As New Object

    Private _writeAlarmLock As New Object

End Module
