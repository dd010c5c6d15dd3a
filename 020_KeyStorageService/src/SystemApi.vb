' Shared helpers and Windows API declarations. Verify_License and Reader_Adjust fill and reshape
' the global Features door count, Chk_Time checks the current time against schedule rows in
' DB_Access, and LongToDTS formats epoch seconds. Write_Config, Read_Config and Read_Config2 read
' and write INI files under RemotePath\Drivers, and Alarm_Refresh_ALM drops a marker file under
' RemotePath\info. Most routines depend on module-level state defined elsewhere, such as
' RemotePath, DB_Access, ZULU_Time, GmtOffset and StandAlone_Mode, so those must be set before the
' helpers are called.
Imports ADODB

Module SystemApi


    ''' <summary>
    ''' Shared library instance used for license reads, SQL wrapping (TSQL) and INI reads by the
    ''' routines below.
    ''' </summary>
    Public IS2_Lib As New IS2000_Library.LibFunctions

    'Process Constants
    Public Const NORMAL_PRIORITY_CLASS As Short = &H20S
    ''' <summary>
    ''' Passed to WaitForSingleObject, a Short -1 widens to an all-ones DWORD, which is the API's
    ''' wait-forever value.
    ''' </summary>
    Public Const INFINITE As Short = -1
    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_NORMAL As Integer = 1
    Private Const SW_SHOWMINIMIZED As Integer = 2

    Public serial_num, reg_code As String
    Public Time_Reset() As Boolean

    Public Elevator_Reset() As Boolean
    Public Macro_Done() As Boolean
    Public Data_Error As Boolean
    Public Data_Error_Time As String
    Public Status_Timer As Short
    Public ComputerName As String
    Public Display_MCS As Boolean
    Public ReaderCount As Short
    ''' <summary>
    ''' Field order and sizes mirror the native STARTUPINFO layout expected by CreateProcessA, so
    ''' fields must not be reordered.
    ''' </summary>
    Structure STARTUPINFO
        Dim cb As Integer
        Dim lpReserved As String
        Dim lpDesktop As String
        Dim lpTitle As String
        Dim dwX As Integer
        Dim dwY As Integer
        Dim dwXSize As Integer
        Dim dwYSize As Integer
        Dim dwXCountChars As Integer
        Dim dwYCountChars As Integer
        Dim dwFillAttribute As Integer
        Dim dwFlags As Integer
        Dim wShowWindow As Short
        Dim cbReserved2 As Short
        Dim lpReserved2 As Integer
        Dim hStdInput As Integer
        Dim hStdOutput As Integer
        Dim hStdError As Integer
    End Structure
    Structure PROCESS_INFORMATION
        Dim hProcess As Integer
        Dim hThread As Integer
        Dim dwProcessID As Integer
        Dim dwThreadID As Integer
    End Structure

    ''' <summary>
    ''' dwSize must be set to the structure's size before Process32First is called, or the API
    ''' rejects the call.
    ''' </summary>
    Structure PROCESSENTRY32
        Dim dwSize As Integer
        Dim cntUsage As Integer
        Dim th32ProcessID As Integer
        Dim th32DefaultHeapID As Integer
        Dim th32ModuleID As Integer
        Dim cntThreads As Integer
        Dim th32ParentProcessID As Integer
        Dim pcPriClassBase As Integer
        Dim dwFlags As Integer

        ''' <summary>
        ''' The fixed 260-character buffer keeps the marshalled layout identical to the native
        ''' PROCESSENTRY32 structure.
        ''' </summary>
        <VBFixedString(260), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)> Dim szexeFile As String
    End Structure

    Structure Feature_Code
        Dim Message As String
        Dim ID_Badging As Boolean
        Dim Doors As Short
    End Structure
    ''' <summary>
    ''' Holds license data; Doors is set from the license string by Verify_License and may then be
    ''' remapped by Reader_Adjust.
    ''' </summary>
    Public Features As Feature_Code

    Public Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    Public Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Public Declare Function CreateProcessA Lib "kernel32" (ByVal lpApplicationName As Integer, ByVal lpCommandLine As String, ByVal lpProcessAttributes As Integer, ByVal lpThreadAttributes As Integer, ByVal bInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As Integer, ByVal lpCurrentDirectory As Integer, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer

    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    ''' <summary>
    ''' The ANSI alias writes into a preallocated string buffer; nSize goes in as the buffer length
    ''' and comes back as the name length.
    ''' </summary>
    Public Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Public Declare Function TerminateProcess Lib "kernel32" (ByVal ApphProcess As Integer, ByVal uExitCode As Integer) As Integer
    Public Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal blnheritHandle As Integer, ByVal dwAppProcessId As Integer) As Integer
    Public Declare Function ProcessFirst Lib "kernel32" Alias "Process32First" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function ProcessNext Lib "kernel32" Alias "Process32Next" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function CreateToolhelpSnapshot Lib "kernel32" Alias "CreateToolhelp32Snapshot" (ByVal lFlags As Integer, ByRef lProcessID As Integer) As Integer
    Public Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
    Public Declare Function GetConsoleTitle Lib "kernel32" Alias "GetConsoleTitleA" (ByVal lpConsoleTitle As String, ByVal nSize As Integer) As Integer
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer

    Public Sub Alarm_Refresh_ALM()
        ' Errors are ignored so that a Kill with no matching .alm files does not stop the new file
        ' from being written.
        On Error Resume Next
        Kill(RemotePath & "\info\*.alm")

        Dim filenum As Short = FreeFile()
        ' Every old .alm file has already been removed, so after this runs the folder holds one
        ' R-prefixed file whose name comes from GenerateUniqueTag and whose only line is "I".
        FileOpen(filenum, RemotePath & "\info\R" & GenerateUniqueTag() & ".alm", OpenMode.Output)
        PrintLine(filenum, "I")
        FileClose(filenum)
    End Sub


    ''' <summary>
    ''' Blocks the calling thread by polling the clock every 100 ms, so Wait(2) returns after
    ''' roughly 2 to 2.1 seconds; it returns no value.
    ''' </summary>
    Function Wait(ByVal dblSecs As Double) As Object

        Const conSecondsInDay As Double = 86400.0#
        Dim dtmAlarmTime As Date

        Dim dtmNow As Date = Now()
        dtmNow.AddSeconds(1 / conSecondsInDay)
        dtmAlarmTime = Now()
        dtmAlarmTime = dtmAlarmTime.AddSeconds(1 / conSecondsInDay)

        dtmAlarmTime = dtmAlarmTime.AddSeconds(dblSecs)

        Do While Now <= dtmAlarmTime
            System.Threading.Thread.Sleep(100)
        Loop
    End Function
    Function Clean_Str(ByVal m As String) As String
        ' Single quotes become backticks so the text can sit inside single-quoted SQL literals
        ' without closing them, e.g. "O'Brien" becomes "O`Brien".
        Dim Ntext As String = Replace(m, Chr(39), "`")
        Return Ntext
    End Function
    Public Function Flipper(ByVal f As String) As String
        Dim pass As String
        Dim s As Integer
        Dim cwhat As String
        s = Len(f)
        pass = ""
        ' Prepends each character to pass, so "abc" yields "cba"; an empty input returns "".
        For x = 1 To s
            cwhat = Mid(f, x, 1)
            pass = cwhat + pass
        Next
        Flipper = pass
    End Function
    ''' <summary>
    ''' Remaps a small license code into a door count: 1 to 7 become 16, 64, 128 up to 2048, 8 and
    ''' 108 become 8, 9 and 132 become 32, and 1000 to 20000 drop 1000 (1500 becomes 500). Zero and
    ''' any other value are left as they are.
    ''' </summary>
    Public Sub Reader_Adjust()
        Select Case Features.Doors
            Case 0
            Case 1
                Features.Doors = 16
            Case 2
                Features.Doors = 64
            Case 3
                Features.Doors = 128
            Case 4
                Features.Doors = 256
            Case 5
                Features.Doors = 512
            Case 6
                Features.Doors = 1024
            Case 7
                Features.Doors = 2048
            Case 8
                Features.Doors = 8
            Case 9
                Features.Doors = 32
            Case 108
                Features.Doors = 8
            Case 132
                Features.Doors = 32
            Case 1000 To 20000
                Features.Doors -= 1000
        End Select
    End Sub
    Public Sub Verify_License()
        On Error Resume Next
        Dim l As String
        Dim Tk As String
        Dim l_chk As Boolean
        ' The license text is colon-separated; field 0 is taken as the serial number and field 1
        ' as the door code.
        Tk = IS2_Lib.Read_RKSN
        Dim pos As Short = InStr(Tk, ":", vbBinaryCompare)
        If Tk <> "" And pos > 0 Then
            Dim s() As String = Split(Tk, ":")
            serial_num = s(0)
            pos = UBound(s)

            ' Needs at least eight fields (UBound above 6), e.g. "S:3:a:b:c:d:e:f" gives Doors =
            ' 3. Shorter strings leave Doors unchanged. A non-numeric field 1 fails the
            ' conversion, and that error is skipped by Resume Next.
            If pos > 6 Then
                l = s(1)
                Features.Doors = l
                l_chk = True
                Add_List("Door License:  " & Features.Doors)
                Add_List("Valid License:  " & l_chk)
            Else
                l_chk = False
            End If
        Else
            l_chk = True      'True for no serial
        End If


    End Sub
    Public Function Chk_Time(ByVal t As Short) As Boolean
        On Error GoTo err_Chk_Time
        Dim daycode As Short
        Dim b, m As String
        Dim start_time As String = ""
        Dim stop_time As String = ""
        Dim end_time As String = ""
        Dim It As String = ""
        Dim rtn As Boolean = False
        Dim timerecord, rs As ADODB.Recordset
        ' DayOfWeek is 0 for Sunday, so daycode runs 1 (Sunday) to 7 (Saturday). Code 8 is kept
        ' for holidays.
        daycode = Now.DayOfWeek + 1
        'Check for holidays
        Dim Tot_days As Short
        Dim rdy As Short
        Dim c_date As String = ""
        rs = New ADODB.Recordset
        With rs
            .ActiveConnection = DB_Access
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .Open(IS2_Lib.TSQL("select holiday_date,holiday_duration from holidays where holiday_duration > 0"))
        End With
        gbl_errnum = 0
        ' Each holiday row covers holiday_date plus duration-1 following days. A holiday on the
        ' 24th with duration 3 matches the 24th, 25th and 26th. On a match, Exit Do leaves both
        ' loops at once.
        Do Until rs.EOF
            If db_err_proc() Then
                rs.Close()
                Return rtn
            End If
            Tot_days = rs.Fields("holiday_duration").Value
            For rdy = 0 To Tot_days - 1
                c_date = DateAdd("d", rdy, "" & rs.Fields("holiday_date").Value)
                c_date = Format(Date.Parse(c_date), "MM/dd/yyyy")
                If c_date = Now.ToString("MM/dd/yyyy") Then
                    daycode = 8
                    Exit Do
                End If
            Next
            rs.MoveNext()
        Loop
        rs.Close()
        ' b becomes the day column name used in the schedule query, so it must match a column of
        ' timeschedules.
        Select Case daycode
            Case 1
                b = "Sunday"
            Case 2
                b = "Monday"
            Case 3
                b = "Tuesday"
            Case 4
                b = "Wednesday"
            Case 5
                b = "Thursday"
            Case 6
                b = "Friday"
            Case 7
                b = "Saturday"
            Case 8
                b = "Holiday"
        End Select
        timerecord = New ADODB.Recordset
        With timerecord
            .ActiveConnection = DB_Access
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Selects only the intervals of schedule t that are enabled for today's day column, or
            ' for the Holiday column when today falls in a holiday range.
            .Open(IS2_Lib.TSQL("select * from timeschedules where timeschedule_id = " & t & " and " & b & " = 1 order by [interval]"))
        End With

        rtn = False
        It = Now.ToString("HHmm")

        gbl_errnum = 0
        Do Until timerecord.EOF Or gbl_errnum > 0
            start_time = "" & timerecord.Fields("begin_time").Value
            end_time = "" & timerecord.Fields("end_time").Value
            ' Times are compared as HHmm numbers, inclusive at both ends, and Val("0" & ...) turns
            ' an empty value into 0. Begin 0800, end 1730 and now 09:15 give 800 <= 915 <= 1730,
            ' so the result is True. The first matching interval ends the search.
            If Val("0" & start_time) <= Val("0" & It) And Val("0" & It) <= Val("0" & end_time) Then
                rtn = True
                Exit Do
            End If
            timerecord.MoveNext()
        Loop

        timerecord.Close()
        Chk_Time = rtn
        Exit Function
' Reports the error and resumes at the statement after the one that failed, so the function
' carries on with whatever values it has.
err_Chk_Time:

        errName = "err_Chk_Time"
        show_err("err_Chk_Time:  " & Err.Description)
        Resume Next
    End Function

    Public Function get_dev_status(ByVal adr As String) As Short
        Dim a As Short
        Dim b As Short
        Dim d_type As String
        On Error GoTo Err_get_dev_status
        ' Parses a dotted address such as "1.5.12.A003". The second field is zero-padded to three
        ' digits ("005"), the third is read as a number (12), and after the third dot one
        ' character is taken (A) followed by a three-digit number (3). Fewer than three dots make
        ' Mid fail, which goes to the error handler.
        a = InStr(adr, ".")
        b = InStr(a + 1, adr, ".")
        d_type = Right("000" & Mid(adr, a + 1, b - (a + 1)), 3)
        a = b
        b = InStr(a + 1, adr, ".")
        Dim d_num As Short
        Dim sub_num As Short
        d_num = Val(Mid(adr, a + 1, b - (a + 1)))
        sub_num = Val(Mid(adr, b + 2, 3))
        Dim accregion As String
        accregion = Mid(adr, b + 1, 1)

        Exit Function
Err_get_dev_status:

        errName = "err_get_dev_status"
        show_err("" & errName & ":  " & Err.Description)
        Resume Next
    End Function
    Public Function LongToDTS(ByVal e_sec As Long, Optional ByVal lt As Integer = 0) As String
        On Error Resume Next
        Dim BaseDate As Long
        Dim readdate As DateTime
        Dim rtn As String
        If ZULU_Time = 0 Or lt = 3 Then
            ' Ticks are 100 ns, so seconds are multiplied by 10,000,000 and added to local
            ' 1970-01-01 00:00. An e_sec of 3600 gives 01:00 on that day. In zulu mode, unless lt
            ' is 3, GmtOffset seconds are also subtracted.
            BaseDate = (e_sec * 10000000) + (New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Local)).Ticks
        Else
            BaseDate = (e_sec * 10000000) + (New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Local)).Ticks - CLng(GmtOffset * 10000000.0)
        End If
        readdate = New DateTime(BaseDate, DateTimeKind.Local)
        ' A zero StandAlone_Mode gives "Thu Jan 01 01:00:00 1970" for the example above; any other
        ' value gives "01/01/1970 01:00:00".
        If StandAlone_Mode = 0 Then 'Do not change this
            rtn = Trim(readdate.ToString("ddd MMM dd HH:mm:ss yyyy"))
        Else
            rtn = Trim(readdate.ToString("MM/dd/yyyy HH:mm:ss"))
        End If
        LongToDTS = rtn
    End Function
    Public Sub Write_Config(ByVal mKey As String, ByVal mField As String, ByVal mValue As String)
        On Error GoTo Err_Write_Config
        ' Writes into RemotePath\Drivers\9000.ini, the same file Read_Config reads, and any error
        ' is silently ignored.
        WritePrivateProfileStringIS(mKey, mField, mValue, RemotePath & "\Drivers\" & 9000 & ".ini")
        Exit Sub
Err_Write_Config:
        Resume Next
    End Sub
    Public Function Read_Config(ByVal mKey As String, ByVal mField As String) As String
        Dim rtn As String
        Dim rtn1 As String
        On Error GoTo Err_Read_Config
        rtn1 = RemotePath & "\Drivers\" & 9000 & ".ini"
        rtn = IS2_Lib.read_info(rtn1, mKey, mField, False)
        Read_Config = rtn
        Exit Function
' Resume Next continues after the failed read, and the following assignment copies rtn, so the
' caller still receives "ERROR".
Err_Read_Config:
        rtn = "ERROR"
        Read_Config = "ERROR"
        Resume Next
    End Function

    Public Function Read_Config2(ByVal mKey As String, ByVal mField As String) As String
        Dim rtn As String
        Dim rtn1 As String
        On Error GoTo Err_Read_Config2
        ' Same as Read_Config but reads 12000.ini; a failed read returns "ERROR" in the same way.
        rtn1 = RemotePath & "\Drivers\" & "12000.ini"
        rtn = IS2_Lib.read_info(rtn1, mKey, mField, False)
        Read_Config2 = rtn
        Exit Function
Err_Read_Config2:
        rtn = "ERROR"
        Read_Config2 = "ERROR"
        Resume Next
    End Function

End Module
