' Shared state and helpers used across the program: Win32 declarations, license and door-count
' setup, time-schedule and device-status checks against ADO databases, epoch-time formatting, SQL
' dialect rewriting and INI file access. Most helpers read settings from m_cnr and call the
' late-bound IS2_Lib object, so both must be ready before these methods run. Verify_License fills
' serial_num and Features.Doors, and passes the raw door code through Reader_Adjust. Chk_Time and
' PT_Chk build their queries through TSQL, so each statement is rewritten for the configured
' server before ADO opens it. PT_Chk reads each device's state by parsing its address with
' get_dev_status. Errors are caught inside each method, reported through show_err or a message
' box, and execution then resumes.
Option Strict Off
Option Explicit On


Imports System.IO
Imports System.Xml.Serialization
Imports System.Linq
Imports System.Runtime.InteropServices

Module OS
    ''' <summary>
    ''' IS2_Lib is an Object under Option Strict Off, so read_rksn, TSQL and read_info are resolved
    ''' at run time. It must be assigned before Verify_License, TSQL with SQL_Server 4, or the
    ''' Read_Config functions run, or those calls raise an error.
    ''' </summary>
    Public IS2_Lib As Object

    ''' <summary>
    ''' Integer fields give the 32-bit handle layout that CreateProcessA fills with the new process
    ''' and thread handles and ids. Both handles stay open until they are passed to CloseHandle.
    ''' </summary>
    Structure PROCESS_INFORMATION
        Dim hProcess As Integer
        Dim hThread As Integer
        Dim dwProcessID As Integer
        Dim dwThreadID As Integer
    End Structure

    ''' <summary>
    ''' Win32 requires cb to hold the structure's size before CreateProcessA reads it. All pointer
    ''' and handle members are declared Integer, which gives the 32-bit layout.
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

    ''' <summary>
    ''' Win32 requires dwSize to hold the marshaled size of this structure before ProcessFirst is
    ''' called. szexeFile is marshaled as a fixed 260-character inline buffer, so the layout matches
    ''' the native entry.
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
        <VBFixedString(260), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szexeFile As String
    End Structure

    ''' <summary>
    ''' Doors first receives the raw door code from the license string; after Reader_Adjust it holds
    ''' the adjusted count that Verify_License logs.
    ''' </summary>
    Structure Feature_Code
        Dim Message As String
        Dim ID_Badging As Boolean
        Dim Doors As Short
    End Structure

    ''' <summary>
    ''' These are nCmdShow values for ShowWindow. SW_SHOWNORMAL and SW_NORMAL carry the same value.
    ''' </summary>
    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_NORMAL As Integer = 1
    Private Const SW_SHOWMINIMIZED As Integer = 2

    ''' <summary>
    ''' INFINITE is declared Short; when it is passed to WaitForSingleObject it widens to Integer
    ''' -1, which the API treats as waiting with no timeout. NORMAL_PRIORITY_CLASS is a
    ''' CreateProcessA creation flag.
    ''' </summary>
    Public Const NORMAL_PRIORITY_CLASS As Short = &H20S
    Public Const INFINITE As Short = -1

    ''' <summary>
    ''' The A aliases are the ANSI entry points, so String arguments are marshaled as ANSI. The APIs
    ''' write into the string buffers passed to GetVolumeInformation, GetComputerName and
    ''' GetConsoleTitle, so callers must preallocate them with at least the size they pass.
    ''' </summary>
    Public Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    Public Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    ''' <summary>
    ''' lpApplicationName, lpEnvironment and lpCurrentDirectory are declared Integer, so callers
    ''' pass 0 (NULL) and the program is taken from the first token of lpCommandLine.
    ''' WaitForSingleObject on hProcess with INFINITE blocks until that process ends.
    ''' </summary>
    Public Declare Function CreateProcessA Lib "kernel32" (ByVal lpApplicationName As Integer, ByVal lpCommandLine As String, ByVal lpProcessAttributes As Integer, ByVal lpThreadAttributes As Integer, ByVal bInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As Integer, ByVal lpCurrentDirectory As Integer, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Public Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Public Declare Function TerminateProcess Lib "kernel32" (ByVal ApphProcess As Integer, ByVal uExitCode As Integer) As Integer
    Public Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal blnheritHandle As Integer, ByVal dwAppProcessId As Integer) As Integer
    ''' <summary>
    ''' ProcessFirst and then ProcessNext walk a CreateToolhelpSnapshot handle one entry at a time,
    ''' each returning 0 when no entry is left. The snapshot handle is closed with CloseHandle.
    ''' </summary>
    Public Declare Function ProcessFirst Lib "kernel32" Alias "Process32First" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function ProcessNext Lib "kernel32" Alias "Process32Next" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function CreateToolhelpSnapshot Lib "kernel32" Alias "CreateToolhelp32Snapshot" (ByVal lFlags As Integer, ByRef lProcessID As Integer) As Integer
    Public Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
    Public Declare Function GetConsoleTitle Lib "kernel32" Alias "GetConsoleTitleA" (ByVal lpConsoleTitle As String, ByVal nSize As Integer) As Integer
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer

    ''' <summary>
    ''' Verify_License sets serial_num from the first colon-separated field of the license string.
    ''' </summary>
    Public serial_num As String
    Public reg_code As String

    ''' <summary>
    ''' These arrays are declared without bounds, so they stay Nothing until they are sized with
    ''' ReDim.
    ''' </summary>
    Public Time_Reset() As Boolean
    Public Elevator_Reset() As Boolean
    Public Macro_Done() As Boolean

    Public Data_Error As Boolean
    Public Data_Error_Time As String
    Public Status_Timer As Short

    Public ComputerName As String
    Public Display_MCS As Boolean

    ''' <summary>
    ''' Verify_License writes Doors here. The other members keep their default values: empty Message
    ''' and False ID_Badging.
    ''' </summary>
    Public Features As Feature_Code
    Public ReaderCount As Short

#Region "All Driver Functions"

    ''' <summary>
    ''' Kill must run before the new file is written, because its *.alm pattern would also delete
    ''' R&lt;utag&gt;.alm. On Error Resume Next lets the method continue when no .alm file exists
    ''' and Kill raises an error.
    ''' </summary>
    Public Sub Alarm_Refresh_ALM()
        On Error Resume Next
        Kill(m_cnr.RemotePath & "\info\*.alm")
        Dim f As Short = FreeFile()
        ' The file holds the single line "I". Its name is R followed by m_cnr.utag(), and it sits
        ' in the info folder under RemotePath.
        FileOpen(f, m_cnr.RemotePath & "\info\R" & m_cnr.utag() & ".alm", OpenMode.Output)
        PrintLine(f, "I")
        FileClose(f)
    End Sub


    ''' <summary>
    ''' Wait blocks the calling thread and checks the clock every 100 ms, so it can finish up to
    ''' about 100 ms after dblSecs; Wait(2) runs about 20 sleeps. It has no declared return type and
    ''' returns Nothing.
    ''' </summary>
    Public Function Wait(ByVal dblSecs As Double)
        '   Useing Now/Date function and the AddSeconds of a date function as a basis for a wait function.

        Dim t0 As Date = Now.AddSeconds(1 / 24 / 60 / 60)
        ' t0 is only 1/86400 of a second past Now, so the deadline is in effect Now plus dblSecs.
        ' A zero or negative dblSecs makes the loop run at most once.
        Dim t1 As Date = t0.AddSeconds(dblSecs)
        While Now <= t1

            ' This idle loop is preemptive, allowing other applications
            ' to take over until this one is done with "background" execution.
            ' VB tightly loops without this, and will take up 100 % of the CPU
            Threading.Thread.Sleep(100)

        End While
    End Function

    ''' <summary>
    ''' Every apostrophe becomes a backtick, so "O'Neil" returns "O`Neil" and the result never
    ''' contains a single quote.
    ''' </summary>
    Public Function Clean_Str(ByVal m As String) As String
        Clean_Str = Replace(m, "'", "`")
    End Function

    ''' <summary>
    ''' The string is reversed by placing each character in front of the text built so far: "abc"
    ''' builds "a", then "ba", then "cba". Empty input skips the loop and returns "".
    ''' </summary>
    Public Function Flipper(ByVal f As String) As String
        Dim x As Integer
        Dim s As String
        s = ""
        For x = 1 To Len(f)
            s = Mid(f, x, 1) & s
        Next
        Flipper = s
    End Function

    ''' <summary>
    ''' The raw door code is mapped in place. Zero returns unchanged, each listed code takes its
    ''' fixed value, and 1000 through 20000 lose 1000, so 1250 becomes 250. Any other value, such as
    ''' 10 or 500, is kept. Call it once per raw value: code 6 gives 1024, and a second call turns
    ''' 1024 into 24.
    ''' </summary>
    Public Sub Reader_Adjust()
        Select Case Features.Doors
            Case 0 : Exit Sub
            Case 1 : Features.Doors = 16
            Case 2 : Features.Doors = 64
            Case 3 : Features.Doors = 128
            Case 4 : Features.Doors = 256
            Case 5 : Features.Doors = 512
            Case 6 : Features.Doors = 1024
            Case 7 : Features.Doors = 2048
            Case 8 : Features.Doors = 8
            Case 9 : Features.Doors = 32
            Case 108 : Features.Doors = 8
            Case 132 : Features.Doors = 32
            Case 1000 To 20000 : Features.Doors -= 1000
        End Select
    End Sub

    ''' <summary>
    ''' The license string comes from IS2_Lib.read_rksn and is split on ":". The first field becomes
    ''' serial_num; when there are at least eight fields, the second is the door code. Example:
    ''' "S1:3:a:b:c:d:e:f" has UBound 7, so Doors is set to 3 and then to 128 by Reader_Adjust.
    ''' </summary>
    Public Sub Verify_License()
        ' With On Error Resume Next, a failing read_rksn leaves r empty. A second field that
        ' CShort cannot convert leaves Doors at its previous value, and Reader_Adjust then maps
        ' that old value.
        On Error Resume Next
        Dim s() As String, ok As Boolean, e As String, l As String, r As String
        e = "" : l = "" : r = "" : Dim f As Short
        r = IS2_Lib.read_rksn
        ' l is a String holding the InStr position; under Option Strict Off the test l > 0
        ' converts it back to a number.
        l = InStr(r, ":") : ok = False
        ' An empty string, or one without ":", skips all parsing, so serial_num and Features.Doors
        ' keep their earlier values.
        If r <> "" And l > 0 Then
            s = Split(r, ":")
            serial_num = s(0)
            f = UBound(s)
            ' Seven or fewer fields exit without setting Doors, although serial_num has already
            ' been stored.
            If f > 6 Then
                e = s(1)
                Features.Doors = CShort(e)
                ' Reader_Adjust runs right after the raw code is stored, so the logged value is
                ' the adjusted count, not the code.
                Reader_Adjust()
                ok = True
                Add_List("Door License:  " & Features.Doors)
                Add_List("Valid License:  " & ok)
            Else
                ok = False
                Exit Sub
            End If
        Else
            ok = True
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the current clock time falls in an interval of time schedule t that is
    ''' enabled for today's column. Today counts as "Holiday" if it lies within any holiday's span.
    ''' When db_err_proc reports a database error, the method ends with False.
    ''' </summary>
    Public Function Chk_Time(ByVal t As Short) As Boolean
        ' The handler reports the error through show_err and resumes after the failing line, so
        ' later steps still run and the method returns ok as it stands at that point.
        On Error GoTo err_Chk_Time
        Dim s_temp As String, sch_begin As String, sch_end As String, sch_tod As String, ok As Boolean, day_today As Short, sSQL As String
        Dim rec_day As String, dt As Date, holiday As Short, hrecordset As ADODB.Recordset, L As Short
        rec_day = "" : s_temp = "" : sch_end = "" : sch_tod = "" : ok = False
        ' DayOfWeek counts Sunday as 0, so adding 1 gives 1 for Sunday through 7 for Saturday,
        ' matching the Select below.
        dt = Now : day_today = dt.DayOfWeek + 1 : sSQL = ""
        hrecordset = New ADODB.Recordset
        hrecordset.ActiveConnection = m_cnr.DB_Access
        hrecordset.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        hrecordset.LockType = ADODB.LockTypeEnum.adLockOptimistic
        hrecordset.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        hrecordset.Open(TSQL("select holiday_date,holiday_duration from holidays where holiday_duration > 0"))
        m_cnr.gbl_errnum = 0   'reset
        Do While Not hrecordset.EOF
            ' When db_err_proc returns True, the recordset is closed and the function returns its
            ' default, False.
            If m_cnr.db_err_proc Then
                hrecordset.Close()
                Exit Function
            End If
            ' holiday is a Short day count; a duration of 1 covers only holiday_date itself.
            holiday = hrecordset.Fields("holiday_duration").Value
            ' A holiday covers holiday_duration days starting at holiday_date: 12/24 with duration
            ' 3 covers 12/24, 12/25 and 12/26. Dates are compared as MM/dd/yyyy text, so the time
            ' of day in either value is ignored.
            For L = 0 To holiday - 1
                dt = DateAdd("d", L, hrecordset.Fields("holiday_date").Value)
                sSQL = dt.ToString("MM/dd/yyyy")
                If sSQL = Now.ToString("MM/dd/yyyy") Then
                    day_today = 8
                    ' Exit Do leaves both the For loop and the holiday Do loop, so the first
                    ' matching holiday ends the search and the schedule query uses the Holiday
                    ' column.
                    Exit Do
                End If
            Next L
            hrecordset.MoveNext()
        Loop

        ' rec_day is the name of a timeschedules column and goes into the SQL as is; a row counts
        ' for today only when that column is 1.
        Select Case day_today
            Case 1 : rec_day = "Sunday"
            Case 2 : rec_day = "Monday"
            Case 3 : rec_day = "Tuesday"
            Case 4 : rec_day = "Wednesday"
            Case 5 : rec_day = "Thursday"
            Case 6 : rec_day = "Friday"
            Case 7 : rec_day = "Saturday"
            Case 8 : rec_day = "Holiday"
        End Select
        hrecordset.Close()
        hrecordset = New ADODB.Recordset
        hrecordset.ActiveConnection = m_cnr.DB_Access
        hrecordset.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        hrecordset.LockType = ADODB.LockTypeEnum.adLockOptimistic
        hrecordset.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' t is concatenated as a number. When SQL_Server is 2, TSQL strips the brackets from
        ' [interval] and quotes the known column names.
        hrecordset.Open(TSQL("select * from timeschedules where timeschedule_id = " & t & " and " & rec_day & " = 1 order by [interval]"))
        ok = False

        ' HHmm turns the time into a four-digit 24-hour string, so 14:05 becomes 1405.
        sch_tod = Now.ToString("HHmm")
        m_cnr.gbl_errnum = 0   'reset
        Do While Not hrecordset.EOF
            If m_cnr.db_err_proc Then
                hrecordset.Close()
                Exit Function
            End If
            sch_begin = "" & hrecordset.Fields("begin_time").Value
            sch_end = "" & hrecordset.Fields("end_time").Value
            ' The "0" prefix makes an empty begin or end time read as 0. Both bounds are
            ' inclusive: with begin 0800 and end 1700, 12:30 (1230) returns True and 17:01 (1701)
            ' does not.
            If Val("0" & sch_begin) <= Val("0" & sch_tod) And Val("0" & sch_tod) <= Val("0" & sch_end) Then
                ok = True
                Exit Do
            End If
            hrecordset.MoveNext()
        Loop
        hrecordset.Close()
        Chk_Time = ok
        Exit Function
err_Chk_Time:
        errName = "err_Chk_Time"
        show_err("err_Chk_Time:  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the description of the first row in group gi, under address prefix cnr and with a
    ''' device_address starting with I, whose status reads 2. It returns "" when no row does, or
    ''' when StandAlone_Mode is not 0.
    ''' </summary>
    Public Function PT_Chk(ByVal cnr As String, ByVal gi As Short) As String
        Dim rscont As ADODB.Recordset, not_on As String, addr As String, rec_str As String
        PT_Chk = "" : not_on = ""
        On Error GoTo L1
        rec_str = "" : addr = "" : PT_Chk = ""
        If m_cnr.StandAlone_Mode = 0 Then
            rscont = New ADODB.Recordset
            rscont.ActiveConnection = m_cnr.DB_Hardware
            rscont.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rscont.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rscont.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Single quotes in cnr are doubled so the value stays inside the LIKE literal. The
            ' pattern cnr.% needs the dot, so cnr "5" matches "5.12.3.I002" but not "51.2.3.I002".
            rscont.Open(TSQL("select address,description from devices where group_id = " & gi & " and address like '" & Replace(cnr, "'", "''") & ".%' and device_address like 'I%'"))
            not_on = ""
            m_cnr.gbl_errnum = 0   'reset
            Do While Not rscont.EOF
                ' On a flagged database error the method returns the "" it set at the start.
                If m_cnr.db_err_proc Then
                    Exit Function
                End If
                addr = "" : addr = rscont.Fields("address").Value
                ' An empty address ends the scan, so rows after it are never checked.
                If addr = "" Then
                    Exit Do
                End If
                ' The status is read from the address text itself, not from another query. Only
                ' status 2 stops the scan; every other value moves on to the next row.
                Select Case get_dev_status(addr)
                    Case 1 ' on 
                    Case 2 ' off
                        not_on = "" & rscont.Fields("description").Value
                        Exit Do
                    Case 3 ' access_denied
                    Case 4 ' force_alarm
                    Case 5 ' latched_open
                    Case 6 ' time_out
                    Case 7 ' ground_fault
                End Select
                rscont.MoveNext()
            Loop
            rscont.Close()
            PT_Chk = not_on
        End If
        Exit Function
L1: errName = "err_PT_Chk"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Reads the status digits from a dotted address. It finds three dots, then returns Val of
    ''' three characters starting two past the third dot, skipping the single character right after
    ''' that dot. For "5.12.3.I002" the dots are at 2, 5 and 7, so the result is Val("002") = 2 and
    ''' term is "I".
    ''' </summary>
    Public Function get_dev_status(ByVal adr As String) As Short
        On Error GoTo L0
        Dim sp1 As Short, sp2 As Short, d_add As String, term As String, d As Int16
        d_add = "" : term = ""
        sp1 = InStr(adr, ".")
        sp2 = InStr(sp1 + 1, adr, ".")
        ' The second segment is padded to three digits, so "12" becomes "012"; the third segment
        ' is then read as a number into d.
        d_add = Right("000" & Mid(adr, sp1 + 1, sp2 - (sp1 + 1)), 3)
        sp1 = sp2
        sp2 = InStr(sp1 + 1, adr, ".")
        ' With fewer than three dots, an InStr returns 0 and a Mid length goes negative. That
        ' raises an error, and the handler reports it and resumes at the following line.
        d = Val(Mid(adr, sp1 + 1, sp2 - (sp1 + 1)))
        get_dev_status = Val(Mid(adr, sp2 + 2, 3))
        term = Mid(adr, sp2 + 1, 1)
        Exit Function
L0: errName = "err_get_dev_status"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' e_sec counts seconds from midnight on 1 Jan 1970, local time; one second is 10,000,000
    ''' ticks. With e_sec 86400 and no offset, the result is 2 Jan 1970 00:00:00.
    ''' </summary>
    Public Function LongToDTS(ByVal e_sec As Long, Optional ByVal lt As Integer = 0) As String
        On Error Resume Next
        Dim tix As Long, dte As Date, retStr As String
        If m_cnr.ZULU_Time = 0 Or lt = 3 Then  'lt = 3 is a message from driver_mgr regarding local fqtm's
            tix = (e_sec * 10000000) + (New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Local)).Ticks
        Else
            ' When ZULU_Time is nonzero and lt is not 3, m_cnr.GMT is read as seconds and
            ' subtracted. With GMT 3600, 86400 becomes 1 Jan 1970 23:00:00.
            tix = (e_sec * 10000000) + (New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Local)).Ticks - (m_cnr.GMT * 10000000)
        End If
        dte = New DateTime(tix, DateTimeKind.Local)
        ' StandAlone_Mode 0 gives text such as "Fri Jan 02 00:00:00 1970". Day and month names
        ' follow the current culture, as does the "/" separator in the other format.
        If m_cnr.StandAlone_Mode = 0 Then
            retStr = Trim(dte.ToString("ddd MMM dd HH:mm:ss yyyy")) ' 020419 use this style for the net
        Else
            retStr = Trim(dte.ToString("MM/dd/yyyy HH:mm:ss")) ' 020419 use this style for other
        End If
        Return retStr
    End Function

    ''' <summary>
    ''' Rewrites a statement when m_cnr.SQL_Server is 2; 4 (MySQL/MariaDB) takes the library's
    ''' rewrite, and any other setting returns the text unchanged. The steps for 2 run in a fixed
    ''' order: first brackets and DISTINCTROW, then quoted dates, then known column names are
    ''' wrapped in double quotes.
    ''' </summary>
    Public Function TSQL(ByVal SQL As String)
        On Error GoTo err_1
        ' Column names sit at indexes 1 to 513; index 0 and 514 to 520 stay Nothing and are never
        ' read. Several names repeat, such as ID, Description and Region_ID. A repeat pass finds
        ' the earlier matches already wrapped in double quotes and skips them.
        Dim aMyDBKeys(520) As String
        Dim bQuotes As Boolean, sSQL As String, sName As String
        ' sqlOut starts as the input and is rewritten step by step; as an Object it takes the
        ' string results of Replace and Mid under Option Strict Off.
        Dim sqlOut As Object = SQL
        Dim pos As Integer, p As Integer, buffer As String, i As String
        If m_cnr.SQL_Server = 4 Then Return IS2_Lib.TSQL(SQL)
        If m_cnr.SQL_Server = 2 Then ' mysql
            aMyDBKeys(1) = "ID"
            aMyDBKeys(2) = "Module"
            aMyDBKeys(3) = "Feature"
            aMyDBKeys(4) = "Message"
            aMyDBKeys(5) = "ID"
            aMyDBKeys(6) = "Description"
            aMyDBKeys(7) = "Region"
            aMyDBKeys(8) = "ID"
            aMyDBKeys(9) = "Name"
            aMyDBKeys(10) = "Home_Phone_Number"
            aMyDBKeys(11) = "Work_Phone_Number"
            aMyDBKeys(12) = "Pager_Number"
            aMyDBKeys(13) = "Pager_Information"
            aMyDBKeys(14) = "E_Mail_Address"
            aMyDBKeys(15) = "Address1"
            aMyDBKeys(16) = "Address2"
            aMyDBKeys(17) = "Address3"
            aMyDBKeys(18) = "Address4"
            aMyDBKeys(19) = "Region"
            aMyDBKeys(20) = "Ver"
            aMyDBKeys(21) = "ID"
            aMyDBKeys(22) = "Description"
            aMyDBKeys(23) = "Region"
            aMyDBKeys(24) = "ID"
            aMyDBKeys(25) = "Event_ID"
            aMyDBKeys(26) = "Description"
            aMyDBKeys(27) = "Log_Type"
            aMyDBKeys(28) = "Triggerred"
            aMyDBKeys(29) = "Alarm_MM"
            aMyDBKeys(30) = "Alarm_Message"
            aMyDBKeys(31) = "RouteID"
            aMyDBKeys(32) = "ID"
            aMyDBKeys(33) = "Holiday_ID"
            aMyDBKeys(34) = "Holiday_Date"
            aMyDBKeys(35) = "Description"
            aMyDBKeys(36) = "Holiday_Duration"
            aMyDBKeys(37) = "Holiday_Type"
            aMyDBKeys(38) = "Region_ID"
            aMyDBKeys(39) = "ID"
            aMyDBKeys(40) = "Card_Number"
            aMyDBKeys(41) = "Re_Issue_Code"
            aMyDBKeys(42) = "Hot_Stamp_Number"
            aMyDBKeys(43) = "Last_Name"
            aMyDBKeys(44) = "First_Name"
            aMyDBKeys(45) = "Activate_Date"
            aMyDBKeys(46) = "De_Activate_Date"
            aMyDBKeys(47) = "Access_Level1"
            aMyDBKeys(48) = "Access_Level2"
            aMyDBKeys(49) = "Access_Level3"
            aMyDBKeys(50) = "Access_Level4"
            aMyDBKeys(51) = "Access_Level5"
            aMyDBKeys(52) = "Access_Level6"
            aMyDBKeys(53) = "Card_Type"
            aMyDBKeys(54) = "Trigger_Code"
            aMyDBKeys(55) = "PIN"
            aMyDBKeys(56) = "Bar_Code"
            aMyDBKeys(57) = "Modified_Date"
            aMyDBKeys(58) = "Modified_By"
            aMyDBKeys(59) = "Company"
            aMyDBKeys(60) = "Department"
            aMyDBKeys(61) = "Title"
            aMyDBKeys(62) = "Employee_Number"
            aMyDBKeys(63) = "Photo"
            aMyDBKeys(64) = "Signature"
            aMyDBKeys(65) = "DOB"
            aMyDBKeys(66) = "DOH"
            aMyDBKeys(67) = "Work_Number"
            aMyDBKeys(68) = "Home_Number"
            aMyDBKeys(69) = "Address1"
            aMyDBKeys(70) = "Address2"
            aMyDBKeys(71) = "E_Mail"
            aMyDBKeys(72) = "Vacation_Start_Date"
            aMyDBKeys(73) = "Vacation_Stop_Date"
            aMyDBKeys(74) = "Temp_Start_Date"
            aMyDBKeys(75) = "Temp_Stop_Date"
            aMyDBKeys(76) = "Region"
            aMyDBKeys(77) = "Last_Used"
            aMyDBKeys(78) = "User_Flag"
            aMyDBKeys(79) = "Use_Limit"
            aMyDBKeys(80) = "Custom1"
            aMyDBKeys(81) = "Custom2"
            aMyDBKeys(82) = "Custom3"
            aMyDBKeys(83) = "Custom4"
            aMyDBKeys(84) = "Custom5"
            aMyDBKeys(85) = "Custom6"
            aMyDBKeys(86) = "Custom7"
            aMyDBKeys(87) = "Custom8"
            aMyDBKeys(88) = "Custom9"
            aMyDBKeys(89) = "Custom10"
            aMyDBKeys(90) = "Custom11"
            aMyDBKeys(91) = "Custom12"
            aMyDBKeys(92) = "Custom13"
            aMyDBKeys(93) = "Custom14"
            aMyDBKeys(94) = "Custom15"
            aMyDBKeys(95) = "Custom16"
            aMyDBKeys(96) = "Custom17"
            aMyDBKeys(97) = "Custom18"
            aMyDBKeys(98) = "Custom19"
            aMyDBKeys(99) = "Custom20"
            aMyDBKeys(100) = "Custom21"
            aMyDBKeys(101) = "Custom22"
            aMyDBKeys(102) = "Custom23"
            aMyDBKeys(103) = "Custom24"
            aMyDBKeys(104) = "Custom25"
            aMyDBKeys(105) = "Custom26"
            aMyDBKeys(106) = "Custom27"
            aMyDBKeys(107) = "Custom28"
            aMyDBKeys(108) = "Custom29"
            aMyDBKeys(109) = "Custom30"
            aMyDBKeys(110) = "Custom31"
            aMyDBKeys(111) = "Custom32"
            aMyDBKeys(112) = "Custom33"
            aMyDBKeys(113) = "Custom34"
            aMyDBKeys(114) = "Custom35"
            aMyDBKeys(115) = "Custom36"
            aMyDBKeys(116) = "Custom37"
            aMyDBKeys(117) = "Custom38"
            aMyDBKeys(118) = "Custom39"
            aMyDBKeys(119) = "Custom40"
            aMyDBKeys(120) = "Custom41"
            aMyDBKeys(121) = "Custom42"
            aMyDBKeys(122) = "Custom43"
            aMyDBKeys(123) = "Custom44"
            aMyDBKeys(124) = "Custom45"
            aMyDBKeys(125) = "Custom46"
            aMyDBKeys(126) = "Custom47"
            aMyDBKeys(127) = "Custom48"
            aMyDBKeys(128) = "Custom49"
            aMyDBKeys(129) = "Custom50"
            aMyDBKeys(130) = "Facility_Code_Flag"
            aMyDBKeys(131) = "Facility_Code"
            aMyDBKeys(132) = "Card_Number2"
            aMyDBKeys(133) = "P_I_N"
            aMyDBKeys(134) = "Badge_Type"
            aMyDBKeys(135) = "Last_Printed"
            aMyDBKeys(136) = "SSN"
            aMyDBKeys(137) = "Middle_Initial"
            aMyDBKeys(138) = "Record_Number"
            aMyDBKeys(139) = "ACR1"
            aMyDBKeys(140) = "ACR2"
            aMyDBKeys(141) = "Time_Schedule1"
            aMyDBKeys(142) = "Time_Schedule2"
            aMyDBKeys(143) = "Guard_Tour"
            aMyDBKeys(144) = "Biometric"
            aMyDBKeys(145) = "Record_ID"
            aMyDBKeys(146) = "Region"
            aMyDBKeys(147) = "Record_Number"
            aMyDBKeys(148) = "ACL1"
            aMyDBKeys(149) = "ACL2"
            aMyDBKeys(150) = "ACL3"
            aMyDBKeys(151) = "ACL4"
            aMyDBKeys(152) = "ACL5"
            aMyDBKeys(153) = "ACL6"
            aMyDBKeys(154) = "ACR1"
            aMyDBKeys(155) = "ACR2"
            aMyDBKeys(156) = "Time_Schedule1"
            aMyDBKeys(157) = "Time_Schedule2"
            aMyDBKeys(158) = "ACL7"
            aMyDBKeys(159) = "ACL8"
            aMyDBKeys(160) = "ACL9"
            aMyDBKeys(161) = "ACL10"
            aMyDBKeys(162) = "ACL11"
            aMyDBKeys(163) = "ACL12"
            aMyDBKeys(164) = "ACL13"
            aMyDBKeys(165) = "ACL14"
            aMyDBKeys(166) = "ACL15"
            aMyDBKeys(167) = "ACL16"
            aMyDBKeys(168) = "ACL17"
            aMyDBKeys(169) = "ACL18"
            aMyDBKeys(170) = "ACL19"
            aMyDBKeys(171) = "ACL20"
            aMyDBKeys(172) = "ACL21"
            aMyDBKeys(173) = "ACL22"
            aMyDBKeys(174) = "ACL23"
            aMyDBKeys(175) = "ACL24"
            aMyDBKeys(176) = "ACL25"
            aMyDBKeys(177) = "ACL26"
            aMyDBKeys(178) = "ACL27"
            aMyDBKeys(179) = "ACL28"
            aMyDBKeys(180) = "ACL29"
            aMyDBKeys(181) = "ACL30"
            aMyDBKeys(182) = "ID"
            aMyDBKeys(183) = "TimeSchedule_ID"
            aMyDBKeys(184) = "Description"
            aMyDBKeys(185) = "TS_ID"
            aMyDBKeys(186) = "Region_ID"
            aMyDBKeys(187) = "ID"
            aMyDBKeys(188) = "TimeSchedule_ID"
            aMyDBKeys(189) = "Interval"
            aMyDBKeys(190) = "Begin_Time"
            aMyDBKeys(191) = "End_Time"
            aMyDBKeys(192) = "Monitor_Point_Group_ID"
            aMyDBKeys(193) = "Control_Point_Group_ID"
            aMyDBKeys(194) = "Reader_Group_ID"
            aMyDBKeys(195) = "Monday"
            aMyDBKeys(196) = "Tuesday"
            aMyDBKeys(197) = "Wednesday"
            aMyDBKeys(198) = "Thursday"
            aMyDBKeys(199) = "Friday"
            aMyDBKeys(200) = "Saturday"
            aMyDBKeys(201) = "Sunday"
            aMyDBKeys(202) = "Holiday"
            aMyDBKeys(203) = "Region_ID"
            aMyDBKeys(204) = "ID"
            aMyDBKeys(205) = "Description"
            aMyDBKeys(206) = "ACL_ID"
            aMyDBKeys(207) = "ACRG_ID"
            aMyDBKeys(208) = "Time_Schedule"
            aMyDBKeys(209) = "Device_Address"
            aMyDBKeys(210) = "Floor_Group_ID"
            aMyDBKeys(211) = "Region_ID"
            aMyDBKeys(212) = "ACL_ID"
            aMyDBKeys(213) = "Description"
            aMyDBKeys(214) = "Region_ID"
            aMyDBKeys(215) = "ACRG_ID"
            aMyDBKeys(216) = "Device_Address"
            aMyDBKeys(217) = "Region_ID"
            aMyDBKeys(218) = "ACRG_ID"
            aMyDBKeys(219) = "Description"
            aMyDBKeys(220) = "Region_ID"
            aMyDBKeys(221) = "Controller_Address"
            aMyDBKeys(222) = "Area_Number"
            aMyDBKeys(223) = "Description"
            aMyDBKeys(224) = "Multi_Occupancy"
            aMyDBKeys(225) = "Access_Control"
            aMyDBKeys(226) = "Occupancy_Control"
            aMyDBKeys(227) = "Occupancy_Count"
            aMyDBKeys(228) = "Maximum_Occupancy"
            aMyDBKeys(229) = "Occ_Up"
            aMyDBKeys(230) = "Occ_Down"
            aMyDBKeys(231) = "Address"
            aMyDBKeys(232) = "MSG"
            aMyDBKeys(233) = "Send"
            aMyDBKeys(234) = "ID"
            aMyDBKeys(235) = "Driver_ID"
            aMyDBKeys(236) = "Channel"
            aMyDBKeys(237) = "Type"
            aMyDBKeys(238) = "Port"
            aMyDBKeys(239) = "Baud_Rate"
            aMyDBKeys(240) = "Time_Out"
            aMyDBKeys(241) = "Retry"
            aMyDBKeys(242) = "Modem_Name"
            aMyDBKeys(243) = "Port2"
            aMyDBKeys(244) = "Port_Type"
            aMyDBKeys(245) = "Baud_Rate2"
            aMyDBKeys(246) = "Phone_Number"
            aMyDBKeys(247) = "Dial_Time1"
            aMyDBKeys(248) = "Dial_Time2"
            aMyDBKeys(249) = "ON_Time"
            aMyDBKeys(250) = "Description"
            aMyDBKeys(251) = "Site"
            aMyDBKeys(252) = "ID"
            aMyDBKeys(253) = "Driver_ID"
            aMyDBKeys(254) = "Address"
            aMyDBKeys(255) = "Controller_Address"
            aMyDBKeys(256) = "Physical_Address"
            aMyDBKeys(257) = "Controller_Type"
            aMyDBKeys(258) = "Description"
            aMyDBKeys(259) = "Baud_Rate"
            aMyDBKeys(260) = "Channel"
            aMyDBKeys(261) = "Card_Format1"
            aMyDBKeys(262) = "Card_Format2"
            aMyDBKeys(263) = "Card_Format3"
            aMyDBKeys(264) = "Card_Format4"
            aMyDBKeys(265) = "Card_Format5"
            aMyDBKeys(266) = "Card_Format6"
            aMyDBKeys(267) = "Card_Format7"
            aMyDBKeys(268) = "Card_Format8"
            aMyDBKeys(269) = "Connection_Type"
            aMyDBKeys(270) = "Retry_Count"
            aMyDBKeys(271) = "Poll_Delay"
            aMyDBKeys(272) = "Password"
            aMyDBKeys(273) = "EC_1_Name"
            aMyDBKeys(274) = "EC_1_Physical_Address"
            aMyDBKeys(275) = "EC_1_IP_Address"
            aMyDBKeys(276) = "EC_1_Subnet_Mask"
            aMyDBKeys(277) = "EC_1_Default_Gateway"
            aMyDBKeys(278) = "EC_1_Baud_Rate"
            aMyDBKeys(279) = "Max_Time_Schedules"
            aMyDBKeys(280) = "Max_Holidays"
            aMyDBKeys(281) = "Max_Cards"
            aMyDBKeys(282) = "GMT_Offset"
            aMyDBKeys(283) = "Daylight_Saving"
            aMyDBKeys(284) = "Poll"
            aMyDBKeys(285) = "Auto_Disconnect_Time"
            aMyDBKeys(286) = "Model"
            aMyDBKeys(287) = "Max_Events"
            aMyDBKeys(288) = "Max_PIN_Digits"
            aMyDBKeys(289) = "Site"
            aMyDBKeys(290) = "Area1"
            aMyDBKeys(291) = "Area2"
            aMyDBKeys(292) = "Area3"
            aMyDBKeys(293) = "Area4"
            aMyDBKeys(294) = "Area5"
            aMyDBKeys(295) = "Area6"
            aMyDBKeys(296) = "Area7"
            aMyDBKeys(297) = "Broadcast"
            aMyDBKeys(298) = "Max_Bio_Records"
            aMyDBKeys(299) = "Bio_Record_Type"
            aMyDBKeys(300) = "Bio_Flags"
            aMyDBKeys(301) = "Bio_Default_Min_Score"
            aMyDBKeys(302) = "Bio_Min_Score"
            aMyDBKeys(303) = "Bio_Template_Size"
            aMyDBKeys(304) = "ID"
            aMyDBKeys(305) = "Driver"
            aMyDBKeys(306) = "Controller"
            aMyDBKeys(307) = "Begin_Year"
            aMyDBKeys(308) = "Begin_Month"
            aMyDBKeys(309) = "Begin_Day"
            aMyDBKeys(310) = "Begin_Hour"
            aMyDBKeys(311) = "Begin_Minute"
            aMyDBKeys(312) = "Begin_Second"
            aMyDBKeys(313) = "End_Year"
            aMyDBKeys(314) = "End_Month"
            aMyDBKeys(315) = "End_Day"
            aMyDBKeys(316) = "End_Hour"
            aMyDBKeys(317) = "End_Minute"
            aMyDBKeys(318) = "End_Second"
            aMyDBKeys(319) = "ID"
            aMyDBKeys(320) = "Address"
            aMyDBKeys(321) = "Sub_Controller_Address"
            aMyDBKeys(322) = "Device_Address"
            aMyDBKeys(323) = "Device"
            aMyDBKeys(324) = "Device_Type"
            aMyDBKeys(325) = "Group_ID"
            aMyDBKeys(326) = "Status"
            aMyDBKeys(327) = "Description"
            aMyDBKeys(328) = "Alarm_MM"
            aMyDBKeys(329) = "Alarm_Message"
            aMyDBKeys(330) = "Ack_MM"
            aMyDBKeys(331) = "Ack_Message"
            aMyDBKeys(332) = "Priority"
            aMyDBKeys(333) = "Contact"
            aMyDBKeys(334) = "Graphic"
            aMyDBKeys(335) = "X"
            aMyDBKeys(336) = "Y"
            aMyDBKeys(337) = "Layer"
            aMyDBKeys(338) = "Size"
            aMyDBKeys(339) = "Time_Schedule"
            aMyDBKeys(340) = "Logging"
            aMyDBKeys(341) = "Shunt_Time"
            aMyDBKeys(342) = "Abort_Delay_Time"
            aMyDBKeys(343) = "Debounce_Time"
            aMyDBKeys(344) = "Input_Supervision"
            aMyDBKeys(345) = "Hold_Time"
            aMyDBKeys(346) = "Momentary_Time"
            aMyDBKeys(347) = "Default_Relay_State"
            aMyDBKeys(348) = "Anti_Passback"
            aMyDBKeys(349) = "APB_In_Area"
            aMyDBKeys(350) = "APB_Out_Area"
            aMyDBKeys(351) = "APB_Delay"
            aMyDBKeys(352) = "LED_Configuration"
            aMyDBKeys(353) = "Default_Reader_Mode"
            aMyDBKeys(354) = "Offline_Reader_Mode"
            aMyDBKeys(355) = "Override_Reader_Mode"
            aMyDBKeys(356) = "Reader_Functions"
            aMyDBKeys(357) = "Door_Strike_Sub_Controller"
            aMyDBKeys(358) = "Door_Strike_Address"
            aMyDBKeys(359) = "Door_Strike_Mode"
            aMyDBKeys(360) = "Door_Contact_Sub_Controller"
            aMyDBKeys(361) = "Door_Contact_Address"
            aMyDBKeys(362) = "REX1_Sub_Controller"
            aMyDBKeys(363) = "REX1_Address"
            aMyDBKeys(364) = "REX2_Sub_Controller"
            aMyDBKeys(365) = "REX2_Address"
            aMyDBKeys(366) = "Pre_Alarm_Time"
            aMyDBKeys(367) = "ADA_Strike_Time"
            aMyDBKeys(368) = "ADA_Held_Time"
            aMyDBKeys(369) = "Reader_Settings"
            aMyDBKeys(370) = "Notify"
            aMyDBKeys(371) = "_Bypass"
            aMyDBKeys(372) = "Latch_Mode"
            aMyDBKeys(373) = "Entry_Delay"
            aMyDBKeys(374) = "Exit_Delay"
            aMyDBKeys(375) = "Enabled"
            aMyDBKeys(376) = "Event_Type"
            aMyDBKeys(377) = "Event_Source"
            aMyDBKeys(378) = "Elevator_Flags"
            aMyDBKeys(379) = "Alarm_Area_Config"
            aMyDBKeys(380) = "LPD_Flag"
            aMyDBKeys(381) = "LPD_Limit"
            aMyDBKeys(382) = "LPD_Time"
            aMyDBKeys(383) = "ID"
            aMyDBKeys(384) = "Driver_ID"
            aMyDBKeys(385) = "Driver_Type"
            aMyDBKeys(386) = "Computer_Name"
            aMyDBKeys(387) = "Description"
            aMyDBKeys(388) = "Max_Controllers"
            aMyDBKeys(389) = "Max_Channels"
            aMyDBKeys(390) = "Debug_Mode"
            aMyDBKeys(391) = "Max_Log_File_Size"
            aMyDBKeys(392) = "Max_Time_Schedules"
            aMyDBKeys(393) = "Max_Holidays"
            aMyDBKeys(394) = "Elevator_Floor_ID"
            aMyDBKeys(395) = "Description"
            aMyDBKeys(396) = "Region_ID"
            aMyDBKeys(397) = "Floor_Group_ID"
            aMyDBKeys(398) = "Description"
            aMyDBKeys(399) = "Region_ID"
            aMyDBKeys(400) = "Floor_Group_ID"
            aMyDBKeys(401) = "Floor_Address"
            aMyDBKeys(402) = "TimeSchedule"
            aMyDBKeys(403) = "Region_ID"
            aMyDBKeys(404) = "Device_Address"
            aMyDBKeys(405) = "Guard_Tour_ID"
            aMyDBKeys(406) = "Description"
            aMyDBKeys(407) = "Region_ID"
            aMyDBKeys(408) = "Guard_Tour_ID"
            aMyDBKeys(409) = "Region_ID"
            aMyDBKeys(410) = "Address"
            aMyDBKeys(411) = "Status"
            aMyDBKeys(412) = "Time_Interval"
            aMyDBKeys(413) = "ID"
            aMyDBKeys(414) = "Macro_ID"
            aMyDBKeys(415) = "Controller_Address"
            aMyDBKeys(416) = "Description"
            aMyDBKeys(417) = "ID"
            aMyDBKeys(418) = "Macro_ID"
            aMyDBKeys(419) = "Controller_Address"
            aMyDBKeys(420) = "Command"
            aMyDBKeys(421) = "Address"
            aMyDBKeys(422) = "Property1"
            aMyDBKeys(423) = "Property2"
            aMyDBKeys(424) = "Property3"
            aMyDBKeys(425) = "Property4"
            aMyDBKeys(426) = "Property5"
            aMyDBKeys(427) = "Property6"
            aMyDBKeys(428) = "Message"
            aMyDBKeys(429) = "Action_Prefix"
            aMyDBKeys(430) = "ID"
            aMyDBKeys(431) = "Description"
            aMyDBKeys(432) = "ID"
            aMyDBKeys(433) = "Region_ID"
            aMyDBKeys(434) = "Address"
            aMyDBKeys(435) = "ID"
            aMyDBKeys(436) = "Address"
            aMyDBKeys(437) = "Controller_Address"
            aMyDBKeys(438) = "Sub_Controller_Address"
            aMyDBKeys(439) = "Sub_Controller_Type"
            aMyDBKeys(440) = "Description"
            aMyDBKeys(441) = "Serial_Number"
            aMyDBKeys(442) = "Comm_Channel"
            aMyDBKeys(443) = "Poll"
            aMyDBKeys(444) = "Comms_Setup"
            aMyDBKeys(445) = "Alarm_Panel_Config"
            aMyDBKeys(446) = "ID"
            aMyDBKeys(447) = "Trigger_ID"
            aMyDBKeys(448) = "Description"
            aMyDBKeys(449) = "Controller_Address"
            aMyDBKeys(450) = "Event_ID"
            aMyDBKeys(451) = "Source"
            aMyDBKeys(452) = "Property"
            aMyDBKeys(453) = "Time_Schedule"
            aMyDBKeys(454) = "Macro_ID"
            aMyDBKeys(455) = "TVar1"
            aMyDBKeys(456) = "TVar2"
            aMyDBKeys(457) = "TVar3"
            aMyDBKeys(458) = "TVar4"
            aMyDBKeys(459) = "ID"
            aMyDBKeys(460) = "Date"
            aMyDBKeys(461) = "Time"
            aMyDBKeys(462) = "Time_Num"
            aMyDBKeys(463) = "Time_String"
            aMyDBKeys(464) = "Status"
            aMyDBKeys(465) = "Address"
            aMyDBKeys(466) = "Address_Description"
            aMyDBKeys(467) = "Event_Description"
            aMyDBKeys(468) = "Name"
            aMyDBKeys(469) = "Data"
            aMyDBKeys(470) = "Priority"
            aMyDBKeys(471) = "Event_ID"
            aMyDBKeys(472) = "Device"
            aMyDBKeys(473) = "Device_Type"
            aMyDBKeys(474) = "Dispatch"
            aMyDBKeys(475) = "Data2"
            aMyDBKeys(476) = "Region_ID"
            aMyDBKeys(477) = "ID"
            aMyDBKeys(478) = "Date"
            aMyDBKeys(479) = "Time"
            aMyDBKeys(480) = "Time_Num"
            aMyDBKeys(481) = "Time_String"
            aMyDBKeys(482) = "Address"
            aMyDBKeys(483) = "Address_Description"
            aMyDBKeys(484) = "Device"
            aMyDBKeys(485) = "Device_Type"
            aMyDBKeys(486) = "Event_ID"
            aMyDBKeys(487) = "Event_Description"
            aMyDBKeys(488) = "Name"
            aMyDBKeys(489) = "Data"
            aMyDBKeys(490) = "Log_Type"
            aMyDBKeys(491) = "User_Ack_Time"
            aMyDBKeys(492) = "User_Ack_Date"
            aMyDBKeys(493) = "User_Ack_Msg"
            aMyDBKeys(494) = "User"
            aMyDBKeys(495) = "Group_ID"
            aMyDBKeys(496) = "Alarm_MM"
            aMyDBKeys(497) = "Alarm_Message"
            aMyDBKeys(498) = "Ack_Message"
            aMyDBKeys(499) = "Ack_MM"
            aMyDBKeys(500) = "Data2"
            aMyDBKeys(501) = "Region_ID"
            aMyDBKeys(502) = "Video_Path"
            aMyDBKeys(503) = "ID"
            aMyDBKeys(504) = "Date"
            aMyDBKeys(505) = "Time"
            aMyDBKeys(506) = "Time_Num"
            aMyDBKeys(507) = "Time_String"
            aMyDBKeys(508) = "Module_ID"
            aMyDBKeys(509) = "Command"
            aMyDBKeys(510) = "Module_Description"
            aMyDBKeys(511) = "Data"
            aMyDBKeys(512) = "User"
            aMyDBKeys(513) = "ComputerName"

            ' Brackets are dropped outright, so "order by [interval]" becomes "order by interval",
            ' and the key pass below then quotes it. Replace is case-sensitive, which is why there
            ' are separate lower- and upper-case DISTINCTROW lines; a mixed-case DistinctRow is
            ' left as it is.
            sqlOut = Replace(sqlOut, "[", "")
            sqlOut = Replace(sqlOut, "]", "")
            sqlOut = Replace(sqlOut, "distinctrow", "distinct")
            sqlOut = Replace(sqlOut, "DISTINCTROW", "distinct")
            ' Each "/" past the third character is examined once, and a quoted M/D/YYYY date
            ' around it is converted. Worked example: '1/5/2024' becomes
            ' To_Date('01-05-2024','MM-DD-YYYY').
            pos = InStr(sqlOut, "/")
            ' When the first slash is within the first three characters, or there is no slash, the
            ' date pass is skipped. buffer is a 12-character window starting three characters
            ' before the slash, so the literal's opening quote must fall inside it.
            Do While pos > 3
                buffer = Mid(sqlOut, pos - 3, 12)
                p = InStr(buffer, "'")
                If p > 0 Then
                    buffer = Mid(buffer, p + 1)
                    p = InStr(buffer, "'")
                    ' A date with a time part, such as '12/25/2023 10:00', has no closing quote
                    ' inside the window and is left as it is.
                    If p > 0 Then
                        buffer = Left(buffer, p - 1)
                        ' The month is the first two characters, padded when the second one is a
                        ' slash ("1/" becomes "01"); the day then starts at character 3 or 4 to
                        ' match. For '12/25/2023' the parts are 12, 25 and 2023.
                        sSQL = Left(buffer, 2) ' month
                        If Right(sSQL, 1) = "/" Then
                            sSQL = Left("0" & sSQL, 2)
                            sName = Mid(buffer, 3, 2) ' day
                        Else
                            sName = Mid(buffer, 4, 2) ' day
                        End If
                        If Right(sName, 1) = "/" Then
                            sName = Left("0" & sName, 2)
                        End If
                        ' Right takes the last four characters whatever they are. Nothing is
                        ' replaced until the regex below confirms the d/d/yyyy shape.
                        i = Right(buffer, 4) ' get year from end
                        ' Replacing the literal removes its slashes, and the next search starts
                        ' after the current "/". Other quoted text with a slash, such as 'N/A' or
                        ' a path, stays as it is.
                        If System.Text.RegularExpressions.Regex.IsMatch(buffer, "^\d{1,2}/\d{1,2}/\d{4}$") Then sqlOut = Replace(sqlOut, "'" & buffer & "'", "To_Date('" & sSQL & "-" & sName & "-" & i & "','MM-DD-YYYY')")
                    End If
                End If
                ' The search restarts one past the current slash in the rewritten text. The
                ' inserted To_Date text contains no slash, so it adds no new stops.
                pos = InStr(pos + 1, sqlOut, "/")
            Loop
            ' Each key is matched case-insensitively by lower-casing both sides, and the wrapped
            ' text takes the key's own casing: group_id = 3 becomes "Group_ID" = 3.
            For p = 1 To 513
                pos = 0
                pos = InStr(pos + 1, LCase(sqlOut), LCase(aMyDBKeys(p)), CompareMethod.Binary)
                Do While pos > 1
                    ' The character before a match decides what happens. A letter, digit,
                    ' underscore or double quote means the match is part of a longer name or is
                    ' already quoted, so it is left alone.
                    Select Case Asc(Mid(sqlOut, pos - 1, 1))
                        Case 48 To 57, 65 To 90, 97 To 122, 95, 34  ' any character we don't want to replace
                        Case Else
                            ' bQuotes records only whether an apostrophe sits directly before the
                            ' match; the checks below use it to decide whether the name is
                            ' wrapped.
                            If Asc(Mid(sqlOut, pos - 1, 1)) = 39 Then
                                bQuotes = True
                            Else
                                bQuotes = False
                            End If
                            If pos + Len(aMyDBKeys(p)) <= Len(sqlOut) Then
                                ' The character after the match is tested the same way. The Device
                                ' key is skipped inside device_address because an underscore
                                ' follows, and Address is skipped there because an underscore
                                ' comes before it.
                                Select Case Asc(Mid(sqlOut, pos + Len(aMyDBKeys(p)), 1))
                                    Case 48 To 57, 65 To 90, 97 To 122, 95, 34 : GoTo leave_it  ' ignore it it's a substring
                                End Select
                                If bQuotes Then
                                    If Asc(Mid(sqlOut, pos + Len(aMyDBKeys(p)), 1)) = 39 Then
                                        bQuotes = False
                                    End If
                                End If
                                If Not bQuotes Then
                                    ' The opening double quote now sits at pos, so the key starts
                                    ' at pos+1 with a quote before it. The next InStr from pos+1
                                    ' finds it there and skips it, which stops the loop from
                                    ' wrapping the same name again.
                                    sqlOut = Left(sqlOut, pos - 1) & Chr(34) & aMyDBKeys(p) & Chr(34) & Mid(sqlOut, pos + Len(aMyDBKeys(p)))
                                End If
                            Else
                                If Not bQuotes Then
                                    ' A key that ends the statement has nothing after it, so only
                                    ' the leading text and the quoted key are kept: "order by
                                    ' interval" ends as order by "Interval".
                                    sqlOut = Left(sqlOut, pos - 1) & Chr(34) & aMyDBKeys(p) & Chr(34)
                                End If
                            End If
                    End Select
leave_it:
                    pos = InStr(pos + 1, LCase(sqlOut), LCase(aMyDBKeys(p)), CompareMethod.Binary)
                Loop
            Next p
            ReDim aMyDBKeys(0)
        End If
        Return sqlOut
err_1:
        ' Any error shows its description in a message box that blocks until it is dismissed.
        ' Execution then resumes at the next line, so the statement is returned as far as it was
        ' rewritten.
        MsgBox(Err.Description)
        Resume Next
    End Function

    'writes config file 21000.ini
    Public Sub Write_Config(ByVal mKey As String, ByVal mField As String, ByVal mValue As String)
        On Error GoTo errHandler
        Dim iReturnCode As Integer
        Dim sFILE As String
        ' The number 21000 is concatenated into the path, giving RemotePath\Drivers\21000.ini.
        sFILE = m_cnr.RemotePath & "\Drivers\" & 21000 & ".ini"
        ' The return code is not checked and the handler resumes past any error, so a failed write
        ' leaves no trace.
        iReturnCode = m_cnr.WritePrivateProfileString(mKey, mField, mValue, sFILE)
        Exit Sub
errHandler:
        Resume Next
    End Sub

    'reads config file from 21000.ini
    Public Function Read_Config(ByVal mKey As String, ByVal mField As String) As String
        ' Reading goes through the late-bound IS2_Lib.read_info, while Write_Config writes through
        ' m_cnr.WritePrivateProfileString; both use the same 21000.ini.
        Return IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\" & 21000 & ".ini", mKey, mField)
    End Function
    ''' <summary>
    ''' This is the same lookup as Read_Config, but on 12000.ini in the same Drivers folder; nothing
    ''' in this module writes to that file.
    ''' </summary>
    Public Function Read_Config2(ByVal mKey As String, ByVal mField As String) As String
        Return IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\12000.ini", mKey, mField)
    End Function

#End Region

End Module
