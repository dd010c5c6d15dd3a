''' <summary>
''' Shared module for the service: it declares the Windows API calls and structures used for
''' processes, windows, console titles and volume data, and holds global state such as the license
''' fields, the feature settings and the `DT_Menu` table. Its helpers take database connections,
''' paths and settings from `m_cnr`. `Chk_Time` and `PT_Chk` build their SQL through `TSQL`, which
''' rewrites a statement according to `m_cnr.SQL_Server`, and read it with forward-only, client-side
''' ADODB recordsets. `Verify_License` fills `serial_num` and `Features.OWL` from the stored license
''' string, so it must run before either is read. The `Write_Config` and `Read_Config` helpers read
''' and write INI files under `m_cnr.RemotePath\Drivers`.
''' </summary>
Module OS
#Region "Windows Messaging"
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '                      Windows OS Profile Sub Routines
    '
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Const NORMAL_PRIORITY_CLASS As Short = &H20

    ''' <summary>
    ''' Standard `ShowWindow` command values; `SW_SHOWNORMAL` and `SW_NORMAL` are the same command
    ''' under two names.
    ''' </summary>
    Private Const SW_HIDE = 0
    Private Const SW_SHOWNORMAL = 1
    Private Const SW_NORMAL = 1
    Private Const SW_SHOWMINIMIZED = 2

    ''' <summary>
    ''' Declared as `Short` but passed to `Integer` API parameters, so -1 widens to all bits set,
    ''' which is the Windows "wait forever" value for `WaitForSingleObject`.
    ''' </summary>
    Public Const INFINITE As Short = -1

    ''' <summary>
    ''' First colon-separated field of the stored license string, set by `Verify_License`.
    ''' </summary>
    Public serial_num As String
    Public reg_code As String
    ''' <summary>
    ''' ANSI entry point: string buffers must be filled with spaces to their size before the call,
    ''' because the API writes into them and stops at the given length.
    ''' </summary>
    Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer

    ''' <summary>
    ''' Blocks the calling thread for roughly `dblSecs` seconds plus a small fixed margin, checking
    ''' the clock every 100 ms, so it can overshoot by up to one sleep period.
    ''' </summary>
    Public Function Wait(ByVal dblSecs As Double)
        Dim T As Date
        Dim F As Date
        T = Now
        T.AddSeconds(0.0000115740740740741)

        ' The deadline is computed once from the current time, so changes to the system clock
        ' during the wait shorten or lengthen it.
        F = Now.AddSeconds(0.0000115740740740741).AddSeconds(dblSecs)   'Changed to Add seconds to Second
        ' Uses `<=`, so the loop runs at least one more sleep once the deadline equals the current
        ' time.
        Do While Now() <= F
            System.Threading.Thread.Sleep(100)
        Loop
    End Function

#End Region
    ''' <summary>
    ''' Filled in by `CreateProcessA`; the process and thread handles it returns stay open until
    ''' they are passed to `CloseHandle`.
    ''' </summary>
    Public Structure PROCESS_INFORMATION
        Dim hProcess As Integer
        Dim hThread As Integer
        Dim dwProcessID As Integer
        Dim dwThreadID As Integer
    End Structure
    ''' <summary>
    ''' `cb` must hold the structure's size before it is passed to `CreateProcessA`, and
    ''' `wShowWindow` takes effect only when the matching flag is set in `dwFlags`.
    ''' </summary>
    Public Structure STARTUPINFO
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
    ''' <summary>
    ''' Feature switches read from the license; only `OWL` is assigned in this module, by
    ''' `Verify_License`.
    ''' </summary>
    Structure Feature_Code
        Dim Message As String
        Dim ID_Badging As Boolean
        Dim OWL As Short
    End Structure
    ''' <summary>
    ''' Single global instance; it keeps its defaults, such as an `OWL` of 0, until `Verify_License`
    ''' finds a license string with enough fields.
    ''' </summary>
    Public Features As Feature_Code


    Public IS2_Lib
    Public Time_Reset() As Boolean
    Public Elevator_Reset() As Boolean
    Public Macro_Done() As Boolean
    ''' <summary>
    ''' One entry per cell of `DT_Menu`, holding the display mode, state, timer and area values for
    ''' that slot.
    ''' </summary>
    Structure SA_Menu   'Structure of Display an array of Areas
        Dim mode As Boolean
        Dim State As Short
        Dim Timer As Double
        Dim SA As Short
        Dim InArea As Short
        Dim status As Short
        Dim Keypad As Boolean
    End Structure
    Public Data_Error As Boolean
    Public Data_Error_Time As String
    ''' <summary>
    ''' Bounds are inclusive, so the table holds 255 × 65 entries, indexed 0–254 by 0–64.
    ''' </summary>
    Public DT_Menu(254, 64) As SA_Menu  ' Daemon Transaction
    Public Status_Timer As Short
    Public ComputerName As String
    Public Display_MCS As Boolean
    Public ReaderCount As Short

    ' Kernel functions

    Declare Function WaitForSingleObject Lib "kernel32" Alias "WaitForSingleObject" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    ''' <summary>
    ''' The command line is passed ByVal as a string, and the application name, security attributes,
    ''' environment and directory as integers, so 0 can be passed for those to mean "not supplied".
    ''' </summary>
    Declare Function CreateProcessA Lib "kernel32" (ByVal lpApplicationName As Integer, ByVal lpCommandLine As String, ByVal lpProcessAttributes As Integer, ByVal lpThreadAttributes As Integer, ByVal bInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As Integer, ByVal lpCurrentDirectory As Integer, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer
    ''' <summary>
    ''' Releases a kernel handle such as those in `PROCESS_INFORMATION` or a Toolhelp snapshot; the
    ''' object itself lives on while other handles to it exist.
    ''' </summary>
    Declare Function CloseHandle Lib "kernel32" Alias "CloseHandle" (ByVal hObject As Integer) As Integer
    Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Public Declare Function TerminateProcess Lib "kernel32" _
 (ByVal ApphProcess As Integer, _
  ByVal uExitCode As Integer) As Integer

    Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, _
    ByVal blnheritHandle As Integer, ByVal dwAppProcessId As Integer) As Integer

    ''' <summary>
    ''' Toolhelp process record; `dwSize` must be set to the structure size before `ProcessFirst` is
    ''' called, and the same variable is then reused for each `ProcessNext`.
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
        ''' `szexeFile` carries the executable name in a fixed 260-character field, the Windows
        ''' maximum path length.
        ''' </summary>
        <VBFixedString(260)> Public szexeFile As Char
    End Structure

    ''' <summary>
    ''' Walk a snapshot from `CreateToolhelpSnapshot`: call `ProcessFirst` once, then `ProcessNext`
    ''' until it returns 0, and close the snapshot handle with `CloseHandle` afterwards.
    ''' </summary>
    Declare Function ProcessFirst Lib "kernel32" Alias "Process32First" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Declare Function ProcessNext Lib "kernel32" Alias "Process32Next" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer

    ''' <summary>
    ''' Takes the process ID ByRef, so the callee receives its address rather than its value.
    ''' </summary>
    Declare Function CreateToolhelpSnapshot Lib "kernel32" Alias "CreateToolhelp32Snapshot" (ByVal lFlags As Integer, ByRef lProcessID As Integer) As Integer
    Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
    Declare Function GetConsoleTitle Lib "kernel32" Alias "GetConsoleTitleA" (ByVal lpConsoleTitle As String, ByVal nSize As Integer) As Integer
    Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer

    Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer

    ''' <summary>
    ''' Resets the alarm marker files: it removes every `.alm` file in the remote `info` folder,
    ''' then writes a new `R&lt;utag&gt;.alm` holding the single line "I".
    ''' </summary>
    Sub Alarm_Refresh_ALM()
        On Error Resume Next

        ' Deleting first matters, because the wildcard would otherwise remove the file written
        ' below; if no `.alm` files exist, the error is skipped through `On Error Resume Next`.
        Kill(m_cnr.RemotePath & "\info\*.alm")

        Dim y As Short
        y = FreeFile()
        ' `FreeFile` supplies an unused file number, so the open does not collide with files other
        ' code holds open.
        FileOpen(y, m_cnr.RemotePath & "\info\R" & m_cnr.utag & ".alm", OpenMode.Output)
        PrintLine(y, "I")
        FileClose(y)
    End Sub
    ''' <summary>
    ''' Swaps every apostrophe for a backtick so the text can sit inside a single-quoted SQL
    ''' literal, for example `O'Brien` becomes ``O`Brien``.
    ''' </summary>
    Public Function Clean_Str(ByVal m As String) As String
        Dim o As String
        o = Replace(m, "'", "`")
        Return o
    End Function
    ''' <summary>
    ''' Returns the characters of `f` in reverse order by prepending each one to the result, so
    ''' "abc" becomes "cba" and an empty string stays empty.
    ''' </summary>
    Public Function Flipper(ByVal f As String) As String
        Dim n As String = ""
        For i = 1 To Len(f)
            n = Mid(f, i, 1) & n
        Next i
        Flipper = n
    End Function

    ''' <summary>
    ''' Reads the stored license string from `IS2_Lib`, splits it on colons, and sets `serial_num`
    ''' from field 0 and `Features.OWL` from field 6. Runtime errors are skipped, so a failing step
    ''' leaves the fields as they were.
    ''' </summary>
    Sub Verify_License()
        On Error Resume Next

        Dim Pos As Short
        Dim SN As String
        Dim Mfg As String = ""
        Dim SH5 As String = ""
        Dim sMsg As String
        Dim Last_Pos As Short
        Dim storedRKSN As String
        Dim validLicense As Boolean
        Pos = 0
        SH5 = ""
        Mfg = ""
        sMsg = ""
        storedRKSN = ""

        ' An empty result, or one with no colon, takes the outer `Else` branch, leaving
        ' `serial_num` and `Features` unchanged.
        storedRKSN = IS2_Lib.read_rksn()
        Pos = InStr(storedRKSN, ":")

        If storedRKSN <> "" And Pos > 0 Then    ' If Not BLANK AND Position of colon > 0 Then
            Dim Licy() As String
            ' Fields are positional: 0 is the serial number, 1 goes to `Mfg` and 6 is the `OWL`
            ' code.
            Licy = Split(storedRKSN, ":")
            serial_num = Licy(0)          ' Serial Number is always First
            'Read in Gross Features

            Pos = UBound(Licy)            ' Get last element
            ' `UBound` is the last index, so at least eight fields are needed, for example
            ' "SN:M:a:b:c:d:3:x"; a string with only seven fields has an upper bound of 6 and is
            ' not read.
            If Pos > 6 Then
                Mfg = Licy(1)
                ' `CShort` on a non-numeric field raises an error that `On Error Resume Next`
                ' skips, so `Features.OWL` keeps its prior value and the `Select` below maps that
                ' value instead.
                Features.OWL = CShort(Licy(6))
                ' Maps code n from 1 to 8 to 16 × 2^(n−1): 1 gives 16, 3 gives 64 and 8 gives
                ' 2048. Code 0 stays 0, and any other value becomes 0.
                Select Case Features.OWL
                    Case 0
                    Case 1
                        Features.OWL = 16
                    Case 2
                        Features.OWL = 32
                    Case 3
                        Features.OWL = 64
                    Case 4
                        Features.OWL = 128
                    Case 5
                        Features.OWL = 256
                    Case 6
                        Features.OWL = 512
                    Case 7
                        Features.OWL = 1024
                    Case 8
                        Features.OWL = 2048

                    Case Else
                        Features.OWL = 0
                End Select
                validLicense = True
                m_cnr.Log_Error_Events("OWL License:  " & CStr(Features.OWL))
                m_cnr.Log_Error_Events("Valid License:  " & CStr(validLicense))
            Else
                validLicense = False
            End If
        Else
            'REGISTER AGAIN
            validLicense = True
        End If

    End Sub

    ''' <summary>
    ''' Returns `True` when the current time falls inside any interval of time schedule `t` that is
    ''' enabled for today, with today treated as "Holiday" when it lies within a holiday's run of
    ''' days.
    ''' </summary>
    Public Function Chk_Time(ByVal t As Short) As Boolean
        On Error GoTo L1
        Dim Sh_Time, ch_time As String
        Dim utc As Short
        Dim TSRS As ADODB.Recordset
        Dim SH_Day As String
        Dim str As String = ""
        Dim v As System.Guid = New System.Guid("00000535-0000-0010-8000-00AA006D2EA4")
        Dim h, i As Short
        Dim myDate As Date
        SH_Day = ""
        str = ""
        Sh_Time = ""
        ch_time = ""
        Chk_Time = False
        ' `DayOfWeek` counts Sunday as 0, so `utc` runs from 1 (Sunday) to 7 (Saturday) to match
        ' the `Select` below; 8 is kept for holidays.
        utc = Now.DayOfWeek + 1
        TSRS = New ADODB.Recordset
        TSRS.ActiveConnection = m_cnr.DB_Access
        TSRS.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        TSRS.LockType = ADODB.LockTypeEnum.adLockOptimistic
        TSRS.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Only holidays with a positive duration are read; each covers `holiday_duration` days
        ' from `holiday_date`.
        TSRS.Open(TSQL("select holiday_date,holiday_duration from holidays where holiday_duration > 0"))
        m_cnr.gbl_errnum = 0
        Do While Not TSRS.EOF
            ' When `m_cnr.db_err_proc` reports true, the function stops and returns `False`.
            If m_cnr.db_err_proc Then
                TSRS.Close()
                Exit Function
            End If
            h = TSRS.Fields("holiday_duration").Value
            ' A holiday dated 12/24 with a duration of 3 covers 12/24, 12/25 and 12/26; the dates
            ' are compared as `MM/dd/yyyy` strings.
            For i = 0 To h - 1
                myDate = DateAdd("d", i, TSRS.Fields("holiday_date").Value)
                SH_Day = myDate.ToString("MM/dd/yyyy")
                If SH_Day = Now.ToString("MM/dd/yyyy") Then
                    ' `Exit Do` leaves both the `For` and the `Do`, so the first matching holiday
                    ' decides and no further rows are read.
                    utc = 8
                    Exit Do
                End If
            Next
            TSRS.MoveNext()
        Loop

        ' The chosen name is used below as a column of `timeschedules`, so it must match a day or
        ' holiday flag column there.
        Select Case utc
            Case 1
                str = "Sunday"
            Case 2
                str = "Monday"
            Case 3
                str = "Tuesday"
            Case 4
                str = "Wednesday"
            Case 5
                str = "Thursday"
            Case 6
                str = "Friday"
            Case 7
                str = "Saturday"
            Case 8
                str = "Holiday"
        End Select
        TSRS.Close()
        v = New System.Guid("00000535-0000-0010-8000-00AA006D2EA4")
        TSRS = New ADODB.Recordset
        TSRS.ActiveConnection = m_cnr.DB_Access
        TSRS.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        TSRS.LockType = ADODB.LockTypeEnum.adLockOptimistic
        TSRS.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Rows are read in `[interval]` order, so when intervals overlap, the first in that order
        ' is the one tested first.
        TSRS.Open(TSQL("select * from timeschedules where timeschedule_id = " & t & " and " & str & " = 1 order by [interval]"))
        Chk_Time = False
        ' The time is a four-digit 24-hour string, so it compares as a number, for example 09:15
        ' gives 915.
        ch_time = Now.ToString("HHmm")                             ' mm added
        m_cnr.gbl_errnum = 0
        While Not TSRS.EOF
            If m_cnr.db_err_proc Then
                TSRS.Close()
                Exit Function
            End If
            Sh_Time = "" & TSRS.Fields("begin_time").Value
            SH_Day = "" & TSRS.Fields("end_time").Value
            ' Both ends are inclusive. With `begin_time` "800" and `end_time` "1730", 915 is
            ' inside. Prefixing "0" makes an empty field evaluate to 0 rather than fail.
            If Val("0" & Sh_Time) <= Val("0" & ch_time) And Val("0" & ch_time) <= Val("0" & SH_Day) Then
                Chk_Time = True
                Exit While
            End If
            TSRS.MoveNext()
        End While
        TSRS.Close()
        Exit Function
' `Resume Next` continues at the statement after the one that failed, so an error while reading is
' reported and the function goes on with `Chk_Time` as last set.
L1:     m_cnr.errName = "err_Chk_Time"
        m_cnr.show_err("err_Chk_Time:  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the description of the first input device in group `gi` under controller `cnr` whose
    ''' live status is 1, or an empty string when none is, when in standalone mode, or on a database
    ''' error.
    ''' </summary>
    Public Function PT_Chk(ByVal cnr As String, ByVal gi As Short) As String
        Dim PTRS As ADODB.Recordset
        Dim Cfg As String
        Dim Status_Desc As String = ""
        On Error GoTo L1
        Cfg = ""
        Status_Desc = ""
        PT_Chk = ""
        ' Only when `StandAlone_Mode` is 0 is the device table queried; otherwise the result is
        ' empty at once.
        If m_cnr.StandAlone_Mode = 0 Then
            Dim A As System.Guid = New System.Guid("00000535-0000-0010-8000-00AA006D2EA4")
            PTRS = New ADODB.Recordset
            PTRS.ActiveConnection = m_cnr.DB_Hardware
            PTRS.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            PTRS.LockType = ADODB.LockTypeEnum.adLockOptimistic
            PTRS.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Matches addresses that start with `cnr` and a dot, with `cnr`'s apostrophes doubled
            ' so they stay inside the literal; only devices whose `device_address` begins with "I"
            ' are read.
            PTRS.Open(TSQL("select address,description from devices where group_id = " & gi & " and address like '" & Replace(cnr, "'", "''") & ".%' and device_address like 'I%'"))
            Status_Desc = ""
            m_cnr.gbl_errnum = 0
            Do While Not PTRS.EOF
                If m_cnr.db_err_proc Then
                    Return PT_Chk
                End If
                Cfg = ""
                Cfg = PTRS.Fields("address").Value
                ' An empty address ends the scan, so rows after it are not checked.
                If Cfg = "" Then
                    Exit Do
                End If
                ' Each address is resolved through `get_dev_status`; the first device reporting 1
                ' supplies the description and stops the scan.
                Select Case get_dev_status(Cfg)
                    Case 1
                        Status_Desc = "" & PTRS.Fields("description").Value
                        Exit Do
                End Select
                PTRS.MoveNext()
            Loop
            PTRS.Close()
        End If
        Return Status_Desc
L1:     m_cnr.errName = "err_PT_Chk"
        m_cnr.show_err(m_cnr.errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Parses a dotted device address and looks up its live status in `m_cnr.input_scrn`, keyed by
    ''' the zero-padded second segment and by `Sub_Adr × 16 + Seq_Num`.
    ''' </summary>
    Public Function get_dev_status(ByVal adr As String) As Short
        Dim Sub_Adr As Short
        Dim tcc As String
        Dim Seq_Num As Short
        Dim p1, p2 As Short
        Dim Status As String = ""
        On Error GoTo L0
        Seq_Num = 0
        tcc = ""
        ' The address needs at least three dots; with fewer, the `Mid` lengths below go negative
        ' and the error handler takes over.
        p1 = InStr(adr, ".")
        p2 = InStr(p1 + 1, adr, ".")
        ' The second segment is padded to three characters, for example "5" becomes "005" and "12"
        ' becomes "012".
        Status = Right("000" & Mid(adr, p1 + 1, p2 - (p1 + 1)), 3)
        p1 = p2
        p2 = InStr(p1 + 1, adr, ".")
        ' The third segment is the sub-address between the second and third dots.
        Sub_Adr = Val(Mid(adr, p1 + 1, p2 - (p1 + 1)))
        ' After the third dot, one type character is skipped and up to three digits are read, for
        ' example "I03" gives 3.
        Seq_Num = Val(Mid(adr, p2 + 2, 3))
        tcc = Mid(adr, p2 + 1, 1)
        ' For "1.5.2.I03", `Status` is "005", `Sub_Adr` is 2 and `Seq_Num` is 3, so the lookup
        ' index is 2 × 16 + 3 = 35.
        get_dev_status = Val(m_cnr.input_scrn(Status, (Sub_Adr * 16) + Seq_Num))
        Exit Function
L0:     m_cnr.errName = "err_get_dev_status"
        m_cnr.show_err(m_cnr.errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Turns a count of seconds since 1970-01-01 00:00 local time into display text, shifting it by
    ''' `m_cnr.GMT` seconds when ZULU mode is on and `lt` is not 3.
    ''' </summary>
    Public Function LongToDTS(ByVal e_sec As Long, Optional ByVal lt As Integer = 0) As String
        On Error Resume Next

        Dim t As Long
        Dim gt As Date
        ' .NET ticks are 100 ns, so each second is 10,000,000 ticks; `e_sec` 86400 lands at
        ' 1970-01-02 00:00:00.
        If m_cnr.ZULU_Time = 0 Or lt = 3 Then
            t = e_sec * 10000000 + (New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Local)).Ticks
        Else
            ' `GMT` is subtracted as seconds, so with `e_sec` 3600 and `GMT` 3600 the result is
            ' 1970-01-01 00:00:00.
            t = e_sec * 10000000 + (New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Local)).Ticks - CLng(m_cnr.GMT * 10000000)
        End If
        ' Errors are skipped by `On Error Resume Next`; if the tick count is out of range, `gt`
        ' keeps its default value and that value is formatted.
        gt = New DateTime(t, DateTimeKind.Local)
        ' The format depends on mode: the networked form gives "Fri Jan 02 00:00:00 1970", and
        ' standalone gives "01/02/1970 00:00:00".
        If m_cnr.StandAlone_Mode = 0 Then
            LongToDTS = Trim(gt.ToString("ddd MMM dd HH:mm:ss yyyy"))
        Else
            LongToDTS = Trim(gt.ToString("MM/dd/yyyy HH:mm:ss"))
        End If
    End Function

    Public Function TSQL(ByVal SQL As String)   'Used to convert SQL-92 format SQL statements to ACCESS compatible SQL statements
        On Error GoTo L0
        Dim i As Integer
        Dim f As Integer
        Dim sw As Boolean
        Dim s As String
        Dim d As String
        Dim m As String
        ' Column names to wrap in double quotes, in entries 1 to 513; entry 0 and the entries
        ' above 513 are unused. A name may appear several times, because a second pass over a name
        ' that is already quoted finds the `"` before it and leaves it alone.
        Dim kw(0 To 520) As String
        TSQL = SQL
        ' SQL_Server = 4 (MySQL/MariaDB) takes the library's rewrite; 2 rewrites the statement
        ' here. Every other setting returns the SQL unchanged.
        If m_cnr.SQL_Server = 4 Then Return IS2_Lib.TSQL(SQL)
        If m_cnr.SQL_Server = 2 Then
            'MSSQL
            kw(1) = "ID"
            kw(2) = "Module"
            kw(3) = "Feature"
            kw(4) = "Message"
            'DRIVERS
            kw(5) = "ID"
            kw(6) = "Description"
            kw(7) = "Region"
            'People
            kw(8) = "ID"                    '8
            kw(9) = "Name"                  '9
            kw(10) = "Home_Phone_Number"     '10
            kw(11) = "Work_Phone_Number"     '11
            kw(12) = "Pager_Number"          '12
            kw(13) = "Pager_Information"     '13
            kw(14) = "E_Mail_Address"        '14
            kw(15) = "Address1"              '15
            kw(16) = "Address2"              '16
            kw(17) = "Address3"              '17
            kw(18) = "Address4"              '18
            kw(19) = "Region"               '19
            kw(20) = "Ver"                    '20
            'REGIONS
            kw(21) = "ID"                    '21
            kw(22) = "Description"          '22
            kw(23) = "Region"               '23
            'EVENTS
            kw(24) = "ID"                    '24
            kw(25) = "Event_ID"              '25
            kw(26) = "Description"          '26
            kw(27) = "Log_Type"              '27
            kw(28) = "Triggerred"            '28
            kw(29) = "Alarm_MM"              '29
            kw(30) = "Alarm_Message"         '30
            kw(31) = "RouteID"               '31
            'Holidays
            kw(32) = "ID"                    '32
            kw(33) = "Holiday_ID"            '33
            kw(34) = "Holiday_Date"          '34
            kw(35) = "Description"          '35
            kw(36) = "Holiday_Duration"      '36
            kw(37) = "Holiday_Type"          '37
            kw(38) = "Region_ID"            '38
            'HUIDS Card Holder Records
            kw(39) = "ID"                    '39
            kw(40) = "Card_Number"           '40
            kw(41) = "Re_Issue_Code"         '41
            kw(42) = "Hot_Stamp_Number"      '42
            kw(43) = "Last_Name"             '43
            kw(44) = "First_Name"            '44
            kw(45) = "Activate_Date"         '45
            kw(46) = "De_Activate_Date"      '46
            kw(47) = "Access_Level1"         '47
            kw(48) = "Access_Level2"         '48
            kw(49) = "Access_Level3"         '49
            kw(50) = "Access_Level4"         '50
            kw(51) = "Access_Level5"         '51
            kw(52) = "Access_Level6"         '52
            kw(53) = "Card_Type"             '53
            kw(54) = "Trigger_Code"          '54
            kw(55) = "PIN"                   '55
            kw(56) = "Bar_Code"              '56
            kw(57) = "Modified_Date"         '57
            kw(58) = "Modified_By"           '58
            kw(59) = "Company"               '59
            kw(60) = "Department"           '60
            kw(61) = "Title"                 '61
            kw(62) = "Employee_Number"      '62
            kw(63) = "Photo"                 '63
            kw(64) = "Signature"             '64
            kw(65) = "DOB"                   '65
            kw(66) = "DOH"                   '66
            kw(67) = "Work_Number"          '67
            kw(68) = "Home_Number"          '68
            kw(69) = "Address1"             '69
            kw(70) = "Address2"             '70
            kw(71) = "E_Mail"                '71
            kw(72) = "Vacation_Start_Date"   '72
            kw(73) = "Vacation_Stop_Date"    '73
            kw(74) = "Temp_Start_Date"       '74
            kw(75) = "Temp_Stop_Date"        '75
            kw(76) = "Region"               '76
            kw(77) = "Last_Used"             '77
            kw(78) = "User_Flag"             '78
            kw(79) = "Use_Limit"             '79
            kw(80) = "Custom1"               '80
            kw(81) = "Custom2"               '81
            kw(82) = "Custom3"               '82
            kw(83) = "Custom4"               '83
            kw(84) = "Custom5"               '84
            kw(85) = "Custom6"               '85
            kw(86) = "Custom7"               '86
            kw(87) = "Custom8"               '87
            kw(88) = "Custom9"               '88
            kw(89) = "Custom10"              '89
            kw(90) = "Custom11"              '90
            kw(91) = "Custom12"              '91
            kw(92) = "Custom13"              '92
            kw(93) = "Custom14"              '93
            kw(94) = "Custom15"              '94
            kw(95) = "Custom16"              '95
            kw(96) = "Custom17"              '96
            kw(97) = "Custom18"              '97
            kw(98) = "Custom19"              '98
            kw(99) = "Custom20"              '99
            kw(100) = "Custom21"             '100
            kw(101) = "Custom22"             '101
            kw(102) = "Custom23"             '102
            kw(103) = "Custom24"             '103
            kw(104) = "Custom25"             '104
            kw(105) = "Custom26"             '105
            kw(106) = "Custom27"             '106
            kw(107) = "Custom28"             '107
            kw(108) = "Custom29"             '108
            kw(109) = "Custom30"             '109
            kw(110) = "Custom31"             '110
            kw(111) = "Custom32"             '111
            kw(112) = "Custom33"             '112
            kw(113) = "Custom34"             '113
            kw(114) = "Custom35"             '114
            kw(115) = "Custom36"             '115
            kw(116) = "Custom37"             '116
            kw(117) = "Custom38"             '117
            kw(118) = "Custom39"             '118
            kw(119) = "Custom40"             '119
            kw(120) = "Custom41"             '120
            kw(121) = "Custom42"             '121
            kw(122) = "Custom43"             '122
            kw(123) = "Custom44"             '123
            kw(124) = "Custom45"             '124
            kw(125) = "Custom46"             '125
            kw(126) = "Custom47"             '126
            kw(127) = "Custom48"             '127
            kw(128) = "Custom49"             '128
            kw(129) = "Custom50"             '129
            kw(130) = "Facility_Code_Flag"
            kw(131) = "Facility_Code"
            kw(132) = "Card_Number2"
            kw(133) = "P_I_N"
            kw(134) = "Badge_Type"
            kw(135) = "Last_Printed"
            kw(136) = "SSN"
            kw(137) = "Middle_Initial"
            kw(138) = "Record_Number"
            kw(139) = "ACR1"
            kw(140) = "ACR2"
            kw(141) = "Time_Schedule1"
            kw(142) = "Time_Schedule2"
            kw(143) = "Guard_Tour"
            kw(144) = "Biometric"
            kw(145) = "Record_ID"
            kw(146) = "Region"
            kw(147) = "Record_Number"
            kw(148) = "ACL1"
            kw(149) = "ACL2"
            kw(150) = "ACL3"
            kw(151) = "ACL4"
            kw(152) = "ACL5"
            kw(153) = "ACL6"
            kw(154) = "ACR1"
            kw(155) = "ACR2"
            kw(156) = "Time_Schedule1"
            kw(157) = "Time_Schedule2"
            kw(158) = "ACL7"
            kw(159) = "ACL8"
            kw(160) = "ACL9"
            kw(161) = "ACL10"
            kw(162) = "ACL11"
            kw(163) = "ACL12"
            kw(164) = "ACL13"
            kw(165) = "ACL14"
            kw(166) = "ACL15"
            kw(167) = "ACL16"
            kw(168) = "ACL17"
            kw(169) = "ACL18"
            kw(170) = "ACL19"
            kw(171) = "ACL20"
            kw(172) = "ACL21"
            kw(173) = "ACL22"
            kw(174) = "ACL23"
            kw(175) = "ACL24"
            kw(176) = "ACL25"
            kw(177) = "ACL26"
            kw(178) = "ACL27"
            kw(179) = "ACL28"
            kw(180) = "ACL29"
            kw(181) = "ACL30"
            'TIMESCHEDULES
            kw(182) = "ID"                   '182
            kw(183) = "TimeSchedule_ID"      '183
            kw(184) = "Description"          '184
            kw(185) = "TS_ID"
            kw(186) = "Region_ID"            '186
            'SCHEDULES
            kw(187) = "ID"
            kw(188) = "TimeSchedule_ID"      '188
            kw(189) = "Interval"             '189
            kw(190) = "Begin_Time"           '190
            kw(191) = "End_Time"             '191
            kw(192) = "Monitor_Point_Group_ID"
            kw(193) = "Control_Point_Group_ID"
            kw(194) = "Reader_Group_ID"
            kw(195) = "Monday"               '195
            kw(196) = "Tuesday"              '196
            kw(197) = "Wednesday"            '197
            kw(198) = "Thursday"             '198
            kw(199) = "Friday"               '199
            kw(200) = "Saturday"             '200
            kw(201) = "Sunday"               '201
            kw(202) = "Holiday"              '202
            kw(203) = "Region_ID"            '203
            'ACL
            kw(204) = "ID"                   '204
            kw(205) = "Description"          '205
            kw(206) = "ACL_ID"               '206
            kw(207) = "ACRG_ID"              '207
            kw(208) = "Time_Schedule"        '208
            kw(209) = "Device_Address"       '209
            kw(210) = "Floor_Group_ID"       '210
            kw(211) = "Region_ID"            '211
            'ACL Description
            kw(212) = "ACL_ID"               '212
            kw(213) = "Description"          '213
            kw(214) = "Region_ID"            '214
            'ACL Reader Group Description
            kw(215) = "ACRG_ID"
            kw(216) = "Device_Address"
            'Reader Group
            kw(217) = "Region_ID"            '217
            kw(218) = "ACRG_ID"              '218
            kw(219) = "Description"          '219
            kw(220) = "Region_ID"            '220
            'ADB_AREAS
            kw(221) = "Controller_Address"   '221
            kw(222) = "Area_Number"          '222
            kw(223) = "Description"          '223
            kw(224) = "Multi_Occupancy"      '224
            kw(225) = "Access_Control"       '225
            kw(226) = "Occupancy_Control"    '226
            kw(227) = "Occupancy_Count"      '227
            kw(228) = "Maximum_Occupancy"    '228
            kw(229) = "Occ_Up"               '229
            kw(230) = "Occ_Down"             '230
            'ACTION_COMMANDS
            kw(231) = "Address"              '231
            kw(232) = "MSG"                  '232
            kw(233) = "Send"                 '233
            'drivers
            kw(234) = "ID"                   '234
            kw(235) = "Driver_ID"            '235
            kw(236) = "Channel"              '236
            kw(237) = "Type"                 '237
            kw(238) = "Port"                 '238
            kw(239) = "Baud_Rate"            '239
            kw(240) = "Time_Out"             '240
            kw(241) = "Retry"                '241
            kw(242) = "Modem_Name"           '242
            kw(243) = "Port2"                '243
            kw(244) = "Port_Type"            '244
            kw(245) = "Baud_Rate2"           '245
            kw(246) = "Phone_Number"         '246
            kw(247) = "Dial_Time1"           '247
            kw(248) = "Dial_Time2"           '248
            kw(249) = "ON_Time"              '249
            kw(250) = "Description"          '250
            kw(251) = "Site"                 '251
            'Controllers
            kw(252) = "ID"                   '252
            kw(253) = "Driver_ID"            '253
            kw(254) = "Address"              '254
            kw(255) = "Controller_Address"   '255
            kw(256) = "Physical_Address"     '256
            kw(257) = "Controller_Type"      '257
            kw(258) = "Description"          '258
            kw(259) = "Baud_Rate"            '259
            kw(260) = "Channel"              '260
            kw(261) = "Card_Format1"         '261
            kw(262) = "Card_Format2"         '262
            kw(263) = "Card_Format3"         '263
            kw(264) = "Card_Format4"         '264
            kw(265) = "Card_Format5"         '265
            kw(266) = "Card_Format6"         '266
            kw(267) = "Card_Format7"         '267
            kw(268) = "Card_Format8"         '268
            kw(269) = "Connection_Type"      '269
            kw(270) = "Retry_Count"          '270
            kw(271) = "Poll_Delay"           '271
            kw(272) = "Password"             '272
            kw(273) = "EC_1_Name"            '273
            kw(274) = "EC_1_Physical_Address"
            kw(275) = "EC_1_IP_Address"      '275
            kw(276) = "EC_1_Subnet_Mask"     '276
            kw(277) = "EC_1_Default_Gateway" '277
            kw(278) = "EC_1_Baud_Rate"       '278
            kw(279) = "Max_Time_Schedules"   '279
            kw(280) = "Max_Holidays"         '280
            kw(281) = "Max_Cards"            '281
            kw(282) = "GMT_Offset"           '282
            kw(283) = "Daylight_Saving"
            kw(284) = "Poll"
            kw(285) = "Auto_Disconnect_Time"
            kw(286) = "Model"
            kw(287) = "Max_Events"
            kw(288) = "Max_PIN_Digits"
            kw(289) = "Site"
            kw(290) = "Area1"
            kw(291) = "Area2"
            kw(292) = "Area3"
            kw(293) = "Area4"
            kw(294) = "Area5"
            kw(295) = "Area6"
            kw(296) = "Area7"
            kw(297) = "Broadcast"
            kw(298) = "Max_Bio_Records"      '298
            kw(299) = "Bio_Record_Type"      '299
            kw(300) = "Bio_Flags"            '300
            kw(301) = "Bio_Default_Min_Score" '301
            kw(302) = "Bio_Min_Score"        '302
            kw(303) = "Bio_Template_Size"    '303
            'Holidays
            kw(304) = "ID"                   '304
            kw(305) = "Driver"
            kw(306) = "Controller"
            kw(307) = "Begin_Year"
            kw(308) = "Begin_Month"
            kw(309) = "Begin_Day"
            kw(310) = "Begin_Hour"
            kw(311) = "Begin_Minute"
            kw(312) = "Begin_Second"
            kw(313) = "End_Year"
            kw(314) = "End_Month"
            kw(315) = "End_Day"
            kw(316) = "End_Hour"
            kw(317) = "End_Minute"
            kw(318) = "End_Second"
            kw(319) = "ID"
            kw(320) = "Address"
            kw(321) = "Sub_Controller_Address"
            kw(322) = "Device_Address"
            '*Devices
            kw(323) = "Device"
            kw(324) = "Device_Type"
            kw(325) = "Group_ID"
            kw(326) = "Status"
            kw(327) = "Description"
            kw(328) = "Alarm_MM"
            kw(329) = "Alarm_Message"
            kw(330) = "Ack_MM"
            kw(331) = "Ack_Message"
            kw(332) = "Priority"
            kw(333) = "Contact"
            kw(334) = "Graphic"
            kw(335) = "X"
            kw(336) = "Y"
            kw(337) = "Layer"
            kw(338) = "Size"
            kw(339) = "Time_Schedule"
            kw(340) = "Logging"
            kw(341) = "Shunt_Time"
            kw(342) = "Abort_Delay_Time"
            kw(343) = "Debounce_Time"
            kw(344) = "Input_Supervision"
            kw(345) = "Hold_Time"
            kw(346) = "Momentary_Time"
            kw(347) = "Default_Relay_State"
            kw(348) = "Anti_Passback"
            kw(349) = "APB_In_Area"
            kw(350) = "APB_Out_Area"
            kw(351) = "APB_Delay"
            kw(352) = "LED_Configuration"
            kw(353) = "Default_Reader_Mode"
            kw(354) = "Offline_Reader_Mode"
            kw(355) = "Override_Reader_Mode"
            kw(356) = "Reader_Functions"
            kw(357) = "Door_Strike_Sub_Controller"
            kw(358) = "Door_Strike_Address"
            kw(359) = "Door_Strike_Mode"
            kw(360) = "Door_Contact_Sub_Controller"
            kw(361) = "Door_Contact_Address"
            kw(362) = "REX1_Sub_Controller"
            kw(363) = "REX1_Address"
            kw(364) = "REX2_Sub_Controller"
            kw(365) = "REX2_Address"
            kw(366) = "Pre_Alarm_Time"
            kw(367) = "ADA_Strike_Time"
            kw(368) = "ADA_Held_Time"
            kw(369) = "Reader_Settings"
            kw(370) = "Notify"
            kw(371) = "_Bypass"
            kw(372) = "Latch_Mode"
            kw(373) = "Entry_Delay"
            kw(374) = "Exit_Delay"
            kw(375) = "Enabled"
            kw(376) = "Event_Type"
            kw(377) = "Event_Source"
            kw(378) = "Elevator_Flags"

            kw(379) = "Alarm_Area_Config"
            kw(380) = "LPD_Flag"
            kw(381) = "LPD_Limit"
            kw(382) = "LPD_Time"
            'Drivers
            kw(383) = "ID"
            kw(384) = "Driver_ID"
            kw(385) = "Driver_Type"
            kw(386) = "Computer_Name"
            kw(387) = "Description"
            kw(388) = "Max_Controllers"
            kw(389) = "Max_Channels"
            kw(390) = "Debug_Mode"
            kw(391) = "Max_Log_File_Size"
            kw(392) = "Max_Time_Schedules"
            kw(393) = "Max_Holidays"
            kw(394) = "Elevator_Floor_ID"
            kw(395) = "Description"
            kw(396) = "Region_ID"
            kw(397) = "Floor_Group_ID"
            kw(398) = "Description"
            kw(399) = "Region_ID"
            kw(400) = "Floor_Group_ID"
            kw(401) = "Floor_Address"
            kw(402) = "TimeSchedule"
            kw(403) = "Region_ID"
            kw(404) = "Device_Address"
            kw(405) = "Guard_Tour_ID"
            kw(406) = "Description"
            kw(407) = "Region_ID"
            kw(408) = "Guard_Tour_ID"
            kw(409) = "Region_ID"
            kw(410) = "Address"
            kw(411) = "Status"
            kw(412) = "Time_Interval"

            'macros
            kw(413) = "ID"
            kw(414) = "Macro_ID"
            kw(415) = "Controller_Address"
            kw(416) = "Description"
            kw(417) = "ID"
            kw(418) = "Macro_ID"
            kw(419) = "Controller_Address"
            kw(420) = "Command"
            kw(421) = "Address"
            kw(422) = "Property1"
            kw(423) = "Property2"
            kw(424) = "Property3"
            kw(425) = "Property4"
            kw(426) = "Property5"
            kw(427) = "Property6"
            kw(428) = "Message"
            '*Site
            kw(429) = "Action_Prefix"

            kw(430) = "ID"
            kw(431) = "Description"

            kw(432) = "ID"
            kw(433) = "Region_ID"
            kw(434) = "Address"

            kw(435) = "ID"
            kw(436) = "Address"
            kw(437) = "Controller_Address"
            kw(438) = "Sub_Controller_Address"
            kw(439) = "Sub_Controller_Type"
            kw(440) = "Description"
            kw(441) = "Serial_Number"
            kw(442) = "Comm_Channel"
            kw(443) = "Poll"
            kw(444) = "Comms_Setup"
            kw(445) = "Alarm_Panel_Config"

            kw(446) = "ID"
            kw(447) = "Trigger_ID"
            kw(448) = "Description"
            kw(449) = "Controller_Address"
            kw(450) = "Event_ID"
            kw(451) = "Source"
            kw(452) = "Property"
            kw(453) = "Time_Schedule"
            kw(454) = "Macro_ID"
            kw(455) = "TVar1"
            kw(456) = "TVar2"
            kw(457) = "TVar3"
            kw(458) = "TVar4"
            kw(459) = "ID"
            kw(460) = "Date"
            kw(461) = "Time"
            kw(462) = "Time_Num"
            kw(463) = "Time_String"
            kw(464) = "Status"
            kw(465) = "Address"
            kw(466) = "Address_Description"
            kw(467) = "Event_Description"
            kw(468) = "Name"
            kw(469) = "Data"
            kw(470) = "Priority"
            kw(471) = "Event_ID"
            kw(472) = "Device"
            kw(473) = "Device_Type"
            kw(474) = "Dispatch"
            kw(475) = "Data2"
            kw(476) = "Region_ID"
            kw(477) = "ID"
            kw(478) = "Date"
            kw(479) = "Time"
            kw(480) = "Time_Num"
            kw(481) = "Time_String"
            kw(482) = "Address"
            kw(483) = "Address_Description"

            kw(484) = "Device"
            kw(485) = "Device_Type"

            kw(486) = "Event_ID"
            kw(487) = "Event_Description"
            kw(488) = "Name"
            kw(489) = "Data"
            kw(490) = "Log_Type"
            kw(491) = "User_Ack_Time"
            kw(492) = "User_Ack_Date"
            kw(493) = "User_Ack_Msg"
            kw(494) = "User"
            kw(495) = "Group_ID"
            kw(496) = "Alarm_MM"
            kw(497) = "Alarm_Message"
            kw(498) = "Ack_Message"
            kw(499) = "Ack_MM"
            kw(500) = "Data2"
            kw(501) = "Region_ID"
            kw(502) = "Video_Path"
            kw(503) = "ID"
            kw(504) = "Date"
            kw(505) = "Time"
            kw(506) = "Time_Num"
            kw(507) = "Time_String"
            kw(508) = "Module_ID"
            kw(509) = "Command"
            kw(510) = "Module_Description"
            kw(511) = "Data"
            kw(512) = "User"
            kw(513) = "ComputerName"

            '''''''''''''''''''''''''''''''''''''
            'for security purpose remove brackets
            'and distinctrows replace with distinct

            TSQL = Replace(TSQL, "[", "")
            ' Brackets are stripped so that bracketed names such as `[interval]` become bare words
            ' that the keyword pass below can quote.
            TSQL = Replace(TSQL, "]", "")
            ' Only the all-lowercase and all-uppercase spellings are replaced; mixed case such as
            ' "DistinctRow" passes through unchanged.
            TSQL = Replace(TSQL, "distinctrow", "distinct")
            TSQL = Replace(TSQL, "DISTINCTROW", "distinct")

            ''''''''''''''''New method to convert dates to SQL Server compatible statement
            f = InStr(TSQL, "/")
            ' A slash is rewritten only when it sits inside a quoted date literal that starts and
            ' ends within the 12 characters around it. Each pass rewrites at most one literal and
            ' then searches on from the next character, so other slashes are left as they are.
            While f > 3
                ' The 12-character window begins three characters before the slash, which is why
                ' the loop needs `f > 3`, so that `Mid` starts at position 1 or later.
                d = Mid(TSQL, f - 3, 12)
                i = InStr(d, "'")  'If position of the quote
                If i > 0 Then
                    d = Mid(d, i + 1)   'Extract date string
                    i = InStr(d, "'")   'Locate the last quote
                    If i > 0 Then   'If last quote found
                        d = Left(d, i - 1)   'Extract the date
                        m = Left(d, 2)  'Extract month
                        ' A second character of "/" means a one-digit month, so the day begins at
                        ' position 3 instead of 4.
                        If Right(m, 1) = "/" Then    'If month is single digit
                            m = Left("0" & m, 2)     'Change back to 2 digits
                            s = Mid(d, 3, 2)    'Extract Day
                        Else
                            s = Mid(d, 4, 2)    'Extract Day
                        End If

                        ' For "12/5/2024", the day read from position 4 is "5/", which is padded
                        ' here to "05".
                        If Right(s, 1) = "/" Then  'If day is one digit
                            s = Left("0" & s, 2)   'Add zero and trim
                        End If

                        Dim y As String
                        y = Right(d, 4) 'Extract year
                        ' For example '1/5/2024' becomes To_Date('01-05-2024','MM-DD-YYYY') and
                        ' '12/25/2024' becomes To_Date('12-25-2024','MM-DD-YYYY'). Every copy of
                        ' the same literal is replaced at once. Other quoted text with a slash,
                        ' such as 'N/A' or a path, stays as it is.
                        If System.Text.RegularExpressions.Regex.IsMatch(d, "^\d{1,2}/\d{1,2}/\d{4}$") Then TSQL = Replace(TSQL, "'" & d & "'", "To_Date('" & m & "-" & s & "-" & y & "','MM-DD-YYYY')")
                    End If
                End If
                ' The search restarts after the old position in the rewritten text, so slashes
                ' before it are never looked at again.
                f = InStr(f + 1, TSQL, "/")
            End While

            ' Each keyword is handled in table order; for every occurrence, the text is rewritten
            ' in place and the search goes on.
            For f = 1 To 513

                i = 0

                ' The search is case-insensitive, but a rewrite puts in the table's spelling, so
                ' "holiday_date" becomes "Holiday_Date" within double quotes.
                i = InStr(i + 1, LCase(TSQL), LCase(kw(f)))
                ' A match at position 1 is never quoted, because the character before it is
                ' checked.
                While i > 1
                    ' A letter, digit, underscore or double quote before the match means it is
                    ' part of a longer name or already quoted, so "holidays" is not touched when
                    ' "Holiday" is searched, nor "holiday_date" when "Date" is.
                    Select Case Asc(Mid(TSQL, i - 1, 1))
                        Case 48 To 57, 65 To 90, 97 To 122, 95, 34
                            'Do Nothing
                        Case Else
                            If Asc(Mid(TSQL, i - 1, 1)) = 39 Then
                                sw = True
                            Else
                                sw = False
                            End If
                            ' The character after the match is tested the same way, so "Holiday"
                            ' inside "holidays" is skipped because "s" follows it.
                            If i + Len(kw(f)) <= Len(TSQL) Then
                                Select Case Asc(Mid(TSQL, i + Len(kw(f)), 1))
                                    Case 48 To 57, 65 To 90, 97 To 122, 95, 34
                                    Case Else
                                        If sw Then
                                            If Asc(Mid(TSQL, i + Len(kw(f)), 1)) = 39 Then
                                                sw = False
                                            End If
                                        End If
                                        If Not sw Then
                                            ' For example `select holiday_date from holidays`
                                            ' becomes `select "Holiday_Date" from holidays`, and
                                            ' the text after the match shifts right by one
                                            ' character.
                                            TSQL = Left(TSQL, i - 1) & Chr(34) & kw(f) & Chr(34) & Mid(TSQL, i + Len(kw(f)))
                                        End If
                                End Select
                            Else
                                ' A match that ends the statement gets the closing quote with
                                ' nothing after it.
                                If Not sw Then TSQL = Left(TSQL, i - 1) & Chr(34) & kw(f) & Chr(34)
                            End If
                    End Select
                    ' After an insertion, the next search from `i + 1` lands on the same name just
                    ' inside its new opening quote, and the `"` check skips it, so each occurrence
                    ' is quoted once.
                    i = InStr(i + 1, LCase(TSQL), LCase(kw(f)))
                End While
            Next
            ' Shrinks the table so the 514 strings can be released before the function returns.
            ReDim kw(0)
        End If
        Exit Function
' An error shows a message box and then continues at the next statement, so `TSQL` returns
' whatever text it held at that point.
L0:     MsgBox(Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Writes one key under section `mKey` of the driver INI file under `RemotePath\Drivers`; the
    ''' result code is kept in `n`, and any error is skipped.
    ''' </summary>
    Public Sub Write_Config(ByVal mKey As String, ByVal mField As String, ByVal mValue As String)
        On Error GoTo L0
        Dim n As Integer
        Dim Config_File As String

        ' The file name is built by joining the number 24000 into the string, giving
        ' `...\Drivers\24000.ini`.
        Config_File = m_cnr.RemotePath & "\Drivers\" & 24000 & ".ini"
        n = m_cnr.WritePrivateProfileString(mKey, mField, mValue, Config_File)
        Exit Sub
L0:
        ' Continues after the failing statement, so a failed write is silent to the caller.
        Resume Next
    End Sub
    ''' <summary>
    ''' Reads key `mField` of section `mKey` from the same `24000.ini` that `Write_Config` writes,
    ''' through `IS2_Lib.read_info`.
    ''' </summary>
    Public Function Read_Config(ByVal mKey As String, ByVal mField As String) As String
        Dim tmp As String = IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\" & 24000 & ".ini", mKey, mField)
        Return tmp
    End Function
    ''' <summary>
    ''' Same lookup as `Read_Config`, but against `12000.ini` in the same `Drivers` folder.
    ''' </summary>
    Public Function Read_Config2(ByVal mKey As String, ByVal mField As String) As String
        Dim tmp As String = IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\12000.ini", mKey, mField)
        Return tmp
    End Function


End Module
