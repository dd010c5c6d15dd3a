' Shared helpers for a service that runs in the same process as an object called m_cnr, whose
' paths, logging, error handling and database connection they use. The module declares Win32 entry
' points and their structures for starting, finding and ending processes and windows. It holds
' global state: the serial number, the feature set and the computer name. It also has small file
' writers for alarm and command files, and a time-schedule check against the holidays and
' timeschedules tables. Verify_License fills Features.Readers with a raw code, and Reader_Adjust
' maps that code to a reader count.
Imports System.IO
Imports System.Runtime.InteropServices
Module OS
    ''' <summary>
    ''' Passed ByRef to CreateProcessA. Handle and pointer fields are declared as 32-bit Integer.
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
    ''' Filled by CreateProcessA. hProcess and hThread are handles that the caller closes with
    ''' CloseHandle.
    ''' </summary>
    Structure PROCESS_INFORMATION
        Dim hProcess As Integer
        Dim hThread As Integer
        Dim dwProcessID As Integer
        Dim dwThreadID As Integer
    End Structure
    ''' <summary>
    ''' Filled in turn by Process32First and Process32Next over a snapshot from
    ''' CreateToolhelp32Snapshot.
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
        <VBFixedString(260)> Public szexeFile As Char
    End Structure
    ''' <summary>
    ''' Readers is set from the license string by Verify_License and rewritten by Reader_Adjust.
    ''' </summary>
    Structure Feature_Code
        Dim Message As String
        Dim ID_Badging As Boolean
        Dim Readers As Short
    End Structure
    ''' <summary>
    ''' The "A" aliases select the ANSI entry points, so String arguments go to them as ANSI
    ''' buffers. Callers must pre-size any String that the API writes into.
    ''' </summary>
    Public Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    Public Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Public Declare Function CreateProcessA Lib "kernel32" (ByVal lpApplicationName As Integer, ByVal lpCommandLine As String, ByVal lpProcessAttributes As Integer, ByVal lpThreadAttributes As Integer, ByVal bInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As Integer, ByVal lpCurrentDirectory As Integer, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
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
    Public serial_num As String
    Public reg_code As String
    Public Const NORMAL_PRIORITY_CLASS As Short = &H20
    ''' <summary>
    ''' Passing -1 as the timeout to WaitForSingleObject waits with no time limit.
    ''' </summary>
    Public Const INFINITE As Short = -1
    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_NORMAL As Integer = 1
    Private Const SW_SHOWMINIMIZED As Integer = 2
    Public Data_Error As Boolean
    Public Data_Error_Time As String
    Public ComputerName As String
    Public Display_MCS As Boolean
    Public DoorCount As Short
    Public Features As Feature_Code
    Public IS2_Lib As New IS2000_Library.LibFunctions
    ''' <summary>
    ''' Errors are ignored. If there are no .alm files to delete, or the folder is missing, the code
    ''' still tries to write the new file.
    ''' </summary>
    Public Sub Alarm_Refresh_ALM()
        On Error Resume Next
        ' Removes every .alm file first, so R<utag>.alm with its single "I" line is the only one
        ' left.
        Kill(m_cnr.RemotePath & "\info\*.alm")
        Dim F As Short = FreeFile()
        FileOpen(F, m_cnr.RemotePath & "\info\" & "R" & m_cnr.utag & ".alm", OpenMode.Output)
        PrintLine(F, "I")
        FileClose(F)
    End Sub

    ''' <summary>
    ''' Busy-waits by polling the clock every 100 ms, so the wait can run up to about 100 ms past
    ''' dblSecs.
    ''' </summary>
    Public Function Wait(ByVal dblSecs As Double)
        Dim finishTime As DateTime
        Dim x As DateTime = Now()
        x.AddSeconds(1.1574074074074073E-05)
        x = Now
        ' The deadline is Now plus a tiny constant plus dblSecs. The AddSeconds result on the line
        ' above is discarded, and Now is read again here.
        x = x.AddSeconds(1.1574074074074073E-05)
        finishTime = x.AddSeconds(dblSecs)
        Do While Now() <= finishTime
            Threading.Thread.Sleep(100)
        Loop
    End Function
    ''' <summary>
    ''' Replaces every single quote with a backtick, so "O'Neil" becomes "O`Neil".
    ''' </summary>
    Public Function Clean_Str(ByVal m As String) As String
        Clean_Str = Replace(m, "'", "`")
    End Function
    ''' <summary>
    ''' Builds the string in reverse by prepending each character, so "abc" returns "cba". An empty
    ''' input returns "".
    ''' </summary>
    Public Function Flipper(ByVal f As String) As String
        Dim x As Integer

        Flipper = ""
        For x = 1 To Len(f)
            Flipper = Mid(f, x, 1) & Flipper
        Next
    End Function
    ''' <summary>
    ''' Maps a license code to a reader count. For example, 3 becomes 128, 108 becomes 8, and 1050
    ''' becomes 50 (any value from 1000 to 20000 has 1000 subtracted). A code of 0 and any unlisted
    ''' value are left unchanged.
    ''' </summary>
    Public Sub Reader_Adjust()
        Select Case Features.Readers
            Case 0
                Exit Sub
            Case 1
                Features.Readers = 16
            Case 2
                Features.Readers = 64
            Case 3
                Features.Readers = 128
            Case 4
                Features.Readers = 256
            Case 5
                Features.Readers = 512
            Case 6
                Features.Readers = 1024
            Case 7
                Features.Readers = 2048
            Case 108
                Features.Readers = 8
            Case 132
                Features.Readers = 32
            Case 1000 To 20000
                Features.Readers = Features.Readers - 1000
        End Select

    End Sub
    ''' <summary>
    ''' Expects a serial of the form "serial:code". For example, "ABC:3" sets serial_num to "ABC"
    ''' and Features.Readers to 3. Without a colon, or with an empty serial, no globals change.
    ''' </summary>
    Public Sub Verify_License()
        On Error Resume Next
        Dim r, n As String, v As Integer
        Dim valid As Boolean

        Dim sn As String = IS2_Lib.Read_RKSN()
        v = InStr(sn, ":")
        If sn <> "" And v > 0 Then
            Dim x As String()
            x = Split(sn, ":")
            serial_num = x(0)
            If UBound(x) > 0 Then
                r = x(1)
                ' The "0" prefix makes an empty code after the colon yield 0 rather than fail.
                Features.Readers = Val("0" & r)
                valid = True
                m_cnr.Log_Error_Events("Reader License:  " & Features.Readers)
                m_cnr.Log_Error_Events("Valid License:  " & valid)
            Else
                valid = False

            End If
        Else
            valid = True
        End If
    End Sub
    ''' <summary>
    ''' Returns True when the current HHmm time falls inside any interval of schedule t that is
    ''' enabled for today's weekday column. On a holiday listed in the holidays table, the "Holiday"
    ''' column is checked instead.
    ''' </summary>
    Public Function Chk_Time(ByVal t As Short) As Boolean
        On Error GoTo err_Chk_Time
        Dim dow, b, e, gt, rx As String, v, f, k As Short
        dow = "" : b = "" : e = "" : rx = "" : gt = ""
        Chk_Time = False
        ' DayOfWeek runs from 0 for Sunday, so dn runs from 1 for Sunday to 7 for Saturday. The
        ' value 8 is reserved for holidays.
        Dim dn As Short = Now.DayOfWeek + 1

        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = m_cnr.DB_Access
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(IS2_Lib.TSQL("select holiday_date,holiday_duration from holidays where holiday_duration > 0"))
        m_cnr.gbl_errnum = 0
        While Not rs.EOF
            If m_cnr.db_err_proc() Then rs.Close() : Exit Function
            Dim dr As Short = CShort(rs.Fields("holiday_duration").Value)
            ' A holiday covers holiday_duration consecutive days starting at holiday_date. For
            ' example, 12/24 with duration 3 matches on 12/24, 12/25 and 12/26. The dates are
            ' compared as MM/dd/yyyy strings.
            For k = 0 To dr - 1
                gt = DateAdd("d", k, (rs.Fields("holiday_date").Value)).ToString("MM/dd/yyyy")
                If gt = Now.ToString("MM/dd/yyyy") Then
                    dn = 8
                    ' Exits the whole recordset loop, not just the For loop, once today is found
                    ' to be a holiday.
                    Exit While
                End If
            Next
            rs.MoveNext()
        End While
        rs.Close()
        Select Case dn
            Case 1 : dow = "Sunday"
            Case 2 : dow = "Monday"
            Case 3 : dow = "Tuesday"
            Case 4 : dow = "Wednesday"
            Case 5 : dow = "Thursday"
            Case 6 : dow = "Friday"
            Case 7 : dow = "Saturday"
            Case 8 : dow = "Holiday"
        End Select

        Dim rs1 As New ADODB.Recordset
        rs1.ActiveConnection = m_cnr.DB_Access
        rs1.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs1.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs1.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        ' The weekday name is used as a column name and filtered on the value 1, so a schedule row
        ' applies only on the days whose column is set.
        rs1.Open(IS2_Lib.TSQL("select * from timeschedules where timeschedule_id = " & t & " and " & dow & " = 1 order by [interval]"))
        Chk_Time = False
        rx = Now.ToString("HHmm")
        m_cnr.gbl_errnum = 0
        While Not rs1.EOF
            If m_cnr.db_err_proc() Then rs1.Close() : Exit Function
            b = "" & rs1.Fields("begin_time").Value
            e = "" & rs1.Fields("end_time").Value

            ' Times are compared as numbers with inclusive bounds. At 08:30, rx is 830, which lies
            ' in "0800" to "1700" (800 to 1700). Empty fields become 0 through the "0" prefix.
            If Val("0" & b) <= Val("0" & rx) And Val("0" & rx) <= Val("0" & e) Then
                Chk_Time = True
                Exit While
            End If
            rs1.MoveNext()
        End While
        rs1.Close()
        Exit Function
' After the error is reported, Resume Next continues at the statement after the one that failed.
' The result stays False unless a matching interval was already found.
err_Chk_Time:
        m_cnr.errName = "err_Chk_Time"
        m_cnr.show_err("err_Chk_Time:  " & Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Converts Unix-epoch seconds to text such as "Fri Jan 02 00:00:00 1970" for 86400. The epoch
    ''' is built as local time.
    ''' </summary>
    Public Function LongToDTS(ByVal e_sec As Long, Optional ByVal lt As Integer = 0) As String
        On Error Resume Next
        Dim ticks As Long
        Dim ret As String
        Dim dtDateTime As DateTime

        If m_cnr.ZULU_Time = 0 Or lt = 3 Then
            Dim dtDateTime1 As Date = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Local)
            ticks = e_sec * 10000000 + dtDateTime1.Ticks
        Else
            Dim dtDateTime1 As Date = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Local)
            ' When ZULU_Time is nonzero and lt is not 3, m_cnr.GMT seconds are subtracted. The
            ' value is scaled by 10,000,000 ticks per second.
            ticks = e_sec * 10000000 + dtDateTime1.Ticks - CLng(m_cnr.GMT * 10000000)
        End If
        dtDateTime = New DateTime(ticks, DateTimeKind.Local)

        ret = Trim(dtDateTime.ToString("ddd MMM dd HH:mm:ss yyyy"))
        LongToDTS = ret
    End Function
    ''' <summary>
    ''' Writes msg to p\Commands\&lt;ComputerName&gt;&lt;utag&gt;.cm0, replacing any existing file.
    ''' Any failure is ignored.
    ''' </summary>
    Public Sub Dyn_Req(ByVal p As String, ByVal msg As String)
        On Error Resume Next
        Dim fn As String = p & "\Commands\" & ComputerName & m_cnr.utag & ".cm0"
        Dim sw As New StreamWriter(fn)
        sw.WriteLine(msg)
        sw.Close()
    End Sub
    Public Function Read_Config(ByVal mKey As String, ByVal mField As String) As String
        ' The settings file is RemotePath\Drivers\<Driver_ID>\23000.ini.
        Dim f As String = m_cnr.RemotePath + "\Drivers\" + m_cnr.Driver_ID.ToString + "\" + CStr(23000) + ".ini"
        Return IS2_Lib.read_info(f, mKey, mField, False)
    End Function
    ''' <summary>
    ''' Writes to the same 23000.ini name that Read_Config reads. Only the file name is passed here;
    ''' m_cnr.Write_Info chooses the folder.
    ''' </summary>
    Public Sub Write_Config(ByVal mKey As String, ByVal mField As String, ByVal mValue As String)
        m_cnr.Write_Info(mKey, mField, mValue, "\" & CStr(23000) & ".ini")
    End Sub
End Module
