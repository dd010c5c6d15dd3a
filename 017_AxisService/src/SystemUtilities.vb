Module SystemUtilities
#Region "   ----- Win32 API Declares -----"

    ''' <summary>
    ''' Alias binds the ANSI export. The two buffer strings are passed ByVal so the API writes into
    ''' them, and callers must fill each with at least as many characters as the size argument given
    ''' beside it. The serial number, maximum component length and flags come back through the ByRef
    ''' Integer arguments.
    ''' </summary>
    Public Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    ''' <summary>
    ''' Waits on a process or other handle for up to dwMilliseconds; passing INFINITE waits until
    ''' the handle is signalled.
    ''' </summary>
    Public Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    ''' <summary>
    ''' Every pointer argument except the command line and the two structures is declared As
    ''' Integer, so callers can pass only 0 for them and must give the program and its arguments
    ''' together in lpCommandLine. On success lpProcessInformation receives the process and thread
    ''' handles.
    ''' </summary>
    Public Declare Function CreateProcessA Lib "kernel32" (ByVal lpApplicationName As Integer, ByVal lpCommandLine As String, ByVal lpProcessAttributes As Integer, ByVal lpThreadAttributes As Integer, ByVal bInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As Integer, ByVal lpCurrentDirectory As Integer, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer
    ''' <summary>
    ''' Releases a handle from CreateProcessA, OpenProcess or CreateToolhelpSnapshot; the two
    ''' handles in PROCESS_INFORMATION each need their own call.
    ''' </summary>
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    ''' <summary>
    ''' nSize goes in as the buffer length and comes back as the number of characters written, so
    ''' the caller trims lpBuffer to that length.
    ''' </summary>
    Public Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Public Declare Function TerminateProcess Lib "kernel32" (ByVal ApphProcess As Integer, ByVal uExitCode As Integer) As Integer
    ''' <summary>
    ''' Returns a handle that TerminateProcess and WaitForSingleObject can use when the requested
    ''' access allows it, or 0 on failure.
    ''' </summary>
    Public Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal blnheritHandle As Integer, ByVal dwAppProcessId As Integer) As Integer
    ''' <summary>
    ''' ProcessFirst and ProcessNext walk a snapshot from CreateToolhelpSnapshot, filling one
    ''' PROCESSENTRY32 per call and returning 0 when no entry remains; dwSize must hold the
    ''' structure's marshalled size before the first call.
    ''' </summary>
    Public Declare Function ProcessFirst Lib "kernel32" Alias "Process32First" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function ProcessNext Lib "kernel32" Alias "Process32Next" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    ''' <summary>
    ''' Returns the snapshot handle read by ProcessFirst and ProcessNext; it stays open until
    ''' CloseHandle is called on it.
    ''' </summary>
    Public Declare Function CreateToolhelpSnapshot Lib "kernel32" Alias "CreateToolhelp32Snapshot" (ByVal lFlags As Integer, ByRef lProcessID As Integer) As Integer
    Public Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
    ''' <summary>
    ''' GetConsoleTitle, FindWindow and ShowWindow together let a caller find the window whose title
    ''' matches the console title and change how it is shown with the SW_ values below.
    ''' </summary>
    Public Declare Function GetConsoleTitle Lib "kernel32" Alias "GetConsoleTitleA" (ByVal lpConsoleTitle As String, ByVal nSize As Integer) As Integer
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer

    ''' <summary>
    ''' nCmdShow codes for ShowWindow; SW_NORMAL and SW_SHOWNORMAL share the value 1. Being Private,
    ''' they can be used only inside this module.
    ''' </summary>
    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_NORMAL As Integer = 1
    Private Const SW_SHOWMINIMIZED As Integer = 2

#End Region

    ''' <summary>
    ''' A single library instance, created when the module is first used, serves every TSQL,
    ''' Read_RKSN and read_info call made here.
    ''' </summary>
    Public IS2_Lib As IS2000_Library.LibFunctions = New IS2000_Library.LibFunctions
    ''' <summary>
    ''' Mirrors the Toolhelp process entry. szexeFile is marshalled as a fixed 260-character inline
    ''' buffer so the structure size matches what Process32First and Process32Next expect; another
    ''' SizeConst would change that size.
    ''' </summary>
    Public Structure PROCESSENTRY32
        Public dwSize As Integer
        Public cntUsage As Integer
        Public th32ProcessID As Integer
        Public th32DefaultHeapID As Integer
        Public th32ModuleID As Integer
        Public cntThreads As Integer
        Public th32ParentProcessID As Integer
        Public pcPriClassBase As Integer
        Public dwFlags As Integer
        <VBFixedString(260), Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)> _
        Public szexeFile As String
    End Structure
    ''' <summary>
    ''' Filled by CreateProcessA. hProcess can be passed to WaitForSingleObject or TerminateProcess,
    ''' and hProcess and hThread both stay open until CloseHandle is called on each.
    ''' </summary>
    Public Structure PROCESS_INFORMATION
        Public hProcess As Integer
        Public hThread As Integer
        Public dwProcessID As Integer
        Public dwThreadID As Integer
    End Structure

    ''' <summary>
    ''' Passed to CreateProcessA by reference. cb must be set to the structure's size first, and
    ''' wShowWindow takes effect only when dwFlags asks for it.
    ''' </summary>
    Public Structure STARTUPINFO
        Public cb As Integer
        Public lpReserved As String
        Public lpDesktop As String
        Public lpTitle As String
        Public dwX As Integer
        Public dwY As Integer
        Public dwXSize As Integer
        Public dwYSize As Integer
        Public dwXCountChars As Integer
        Public dwYCountChars As Integer
        Public dwFillAttribute As Integer
        Public dwFlags As Integer
        Public wShowWindow As Short
        Public cbReserved2 As Short
        Public lpReserved2 As Integer
        Public hStdInput As Integer
        Public hStdOutput As Integer
        Public hStdError As Integer
    End Structure

    ''' <summary>
    ''' Doors first holds the license code read by Verify_License and, after Reader_Adjust, the
    ''' converted door count.
    ''' </summary>
    Public Structure Feature_Code
        Public Message As String
        Public ID_Badging As Boolean
        Public Doors As Short
    End Structure
    ''' <summary>
    ''' Set by Verify_License from the first colon-separated field of the license text.
    ''' </summary>
    Public serial_num As String
    Public reg_code As String
    ''' <summary>
    ''' These arrays are declared without bounds, so they must be ReDim'd before any element is read
    ''' or written.
    ''' </summary>
    Public Time_Reset() As Boolean
    Public Elevator_Reset() As Boolean
    Public Macro_Done() As Boolean
    Public Data_Error As Boolean
    Public Data_Error_Time As String
    Public Status_Timer As Short
    Public ComputerName As String
    Public Display_MCS As Boolean
    Public ReaderCount As Short
    Public Features As Feature_Code
    ''' <summary>
    ''' Passed as dwMilliseconds to WaitForSingleObject; widening -1 to Integer gives the
    ''' all-bits-set value that the API treats as an unlimited wait.
    ''' </summary>
    Public Const INFINITE As Short = -1
    ''' <summary>
    ''' Creation flag for the dwCreationFlags argument of CreateProcessA; &amp;H20 fits in a Short
    ''' and widens unchanged to Integer.
    ''' </summary>
    Public Const NORMAL_PRIORITY_CLASS As Short = &H20


    ''' <summary>
    ''' Decides whether card holder cid may pass reader rdr in region r, and crd is used only in the
    ''' log entries. rdr is a dotted address: its first two parts give door and reader numbers, and
    ''' its fourth part, after its first character, gives the door index used for unlocking.
    ''' l_result starts at RO009, becomes RO003 once the person is found, RO005 when a matching
    ''' entry fails its schedule, and RO001 on a grant. When r is 0 or less nothing is checked and
    ''' nothing is logged.
    ''' </summary>
    Public Sub Access_Control_Check(ByVal rdr As String, ByVal crd As String, ByVal cid As String, ByVal r As Integer)
        On Error GoTo proc_err
        Dim rs_acl As ADODB.Recordset
        Dim rs_personnel As ADODB.Recordset
        Dim l_acl As Integer
        Dim t_sched As Integer
        Dim l_result As String
        Dim l_reader As Integer
        Dim l_addr() As String
        Dim l_door As Integer
        Dim l_macro As Integer
        Dim s_addr As String
        Dim ix As Integer
        Dim l_acrg As Integer
        Dim rs_macrg As ADODB.Recordset
        Dim l_sArea As String

        l_result = ""
        ' Both numbers pass through Val("0" & part), which drops leading zeros and turns an empty
        ' part into 0. Example: rdr "02.5.1.X3" gives l_door 2, l_reader 5 and s_addr "2.5". An
        ' address with fewer than two parts raises an error here and jumps to proc_err with
        ' l_result still empty, so nothing is logged.
        l_addr = Split(rdr, ".")
        l_reader = Val("0" & l_addr(1))
        l_door = Val("0" & l_addr(0))
        s_addr = l_door & "." & l_reader
        ' If the passback, occupancy and control feature was not enabled i would have retrieve all this data when
        ' the reader module is started
        If r > 0 Then
            ' RO009 is kept only when the personnel id lookup finds no row.
            l_result = "RO009"
            ' A non-numeric id would break the numeric comparison in the queries below, so it is
            ' replaced by 0, which finds no person unless a row with id 0 exists.
            If Not IsNumeric(cid) Then cid = "0"
            rs_personnel = New ADODB.Recordset
            rs_personnel.ActiveConnection = AntipassbackControl.DB_Access
            ' Each recordset here is read once from first to last row, which is all a forward-only
            ' cursor allows.
            rs_personnel.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs_personnel.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs_personnel.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' This first query only tests existence; the same recordset object is then reopened on
            ' personnel_rec for the region.
            rs_personnel.Open(IS2_Lib.TSQL("select id from personnel where id = " & cid))
            If Not rs_personnel.EOF Then
                ' From here on RO003 stands unless a failed schedule or a grant replaces it.
                l_result = "RO003"
                rs_personnel.Close()
                ' The personnel_rec row for this person and region supplies the acl1 to acl32,
                ' acr1, acr2, time_schedule1 and time_schedule2 columns read below; if there is no
                ' row, RO003 stays.
                rs_personnel.Open(IS2_Lib.TSQL("select * from personnel_rec where record_id = " & cid & " and region =" & CStr(r)))
                If Not rs_personnel.EOF Then
                    ' Checks the 32 ACL slots acl1 to acl32 in order. A null or empty slot reads
                    ' as 0 through Val("0" & value) and is skipped, while a value of 12 reads as
                    ' "012", which is 12.
                    For ix = 1 To 32
                        l_acl = 0
                        l_acl = Val("0" & rs_personnel.Fields("acl" & CStr(ix)).Value)
                        If l_acl > 0 Then
                            ' get access control list and check for read only door
                            rs_acl = New ADODB.Recordset
                            ' ACL, MACRG and ACRG rows come from the DB_Hardware connection, while
                            ' personnel and schedule rows come from DB_Access.
                            rs_acl.ActiveConnection = AntipassbackControl.DB_Hardware
                            rs_acl.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                            rs_acl.LockType = ADODB.LockTypeEnum.adLockOptimistic
                            rs_acl.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            rs_acl.Open(IS2_Lib.TSQL("select * from acl where acl_ID = " & l_acl & " and region_id = " & CStr(r)))
                            If Not rs_acl.EOF Then
                                ' Every row of the ACL is tried until one grants; a row whose time
                                ' schedule is 0 is ignored entirely.
                                While Not rs_acl.EOF
                                    t_sched = Val("0" & rs_acl.Fields("time_schedule").Value)
                                    If t_sched > 0 Then
                                        l_sArea = "" & rs_acl.Fields("device_address").Value
                                        ' Plain string equality, so the stored device_address must
                                        ' match rdr character for character, leading zeros
                                        ' included.
                                        If rdr = l_sArea Then
                                            ' check if its the right door
                                            If Chk_Time(t_sched, r) Then
                                                ' Exit While leaves only this row loop; the RO001
                                                ' test after the loop then leaves the slot loop too.
                                                l_result = "RO001"
                                                Exit While
                                            Else
                                                ' RO005 does not stop the scan: a later row or slot
                                                ' may still grant, and the result set last is the
                                                ' one logged.
                                                l_result = "RO005"
                                            End If
                                        Else
                                            ' A row that does not name rdr directly can still
                                            ' grant through a macro reader group, whose MACRG rows
                                            ' each list a reader group tested with this ACL row's
                                            ' schedule. The r > 0 part always holds here because
                                            ' of the outer check.
                                            l_macro = Val("0" & rs_acl.Fields("macrg_id").Value)
                                            If l_macro > 0 And r > 0 Then
                                                rs_macrg = New ADODB.Recordset
                                                rs_macrg.ActiveConnection = AntipassbackControl.DB_Hardware
                                                rs_macrg.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                                rs_macrg.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                                rs_macrg.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                                ' Only MACRG rows of this group and region are read,
                                                ' and each one with a non-zero acrg_id is tested.
                                                rs_macrg.Open(IS2_Lib.TSQL("select * from MACRG where macrg_id =" & l_macro & " and region_id = " & CStr(r)))
                                                If Not rs_macrg.EOF Then
                                                    While Not rs_macrg.EOF
                                                        l_acrg = Val("0" & rs_macrg.Fields("acrg_id").Value)
                                                        If l_acrg > 0 Then
                                                            If Chk_Time(t_sched, r) Then
                                                                'check if its the right door
                                                                If Chk_ACRG(l_acrg, rdr, r) Then
                                                                    l_result = "RO001"
                                                                    ' This Exit While leaves only the MACRG loop, so the
                                                                    ' RO001 test after that loop is what stops the ACL
                                                                    ' row loop.
                                                                    Exit While
                                                                End If
                                                            Else
                                                                l_result = "RO005"
                                                            End If
                                                            l_acrg = 0
                                                        End If
                                                        rs_macrg.MoveNext()
                                                    End While
                                                End If
                                                rs_macrg.Close()
                                            End If
                                            If l_result = "RO001" Then Exit While
                                            ' After the macro group, the row's own acrg_id gets
                                            ' the same schedule-then-group test.
                                            l_acrg = Val("0" & rs_acl.Fields("acrg_id").Value)
                                            If l_acrg > 0 Then
                                                If Chk_Time(t_sched, r) Then
                                                    If Chk_ACRG(l_acrg, rdr, r) Then
                                                        l_result = "RO001"
                                                        Exit While
                                                    End If
                                                Else
                                                    l_result = "RO005"
                                                End If
                                                l_acrg = 0
                                            Else
                                                l_sArea = "" & rs_acl.Fields("alarm_area").Value
                                                If l_sArea <> "" Then
                                                End If
                                            End If
                                        End If
                                    End If
                                    rs_acl.MoveNext()
                                End While
                            End If
                            ' Each non-zero slot opens and closes its own recordset.
                            rs_acl.Close()
                        End If
                        If l_result = "RO001" Then Exit For
                    Next
                    ' The two direct reader groups acr1 and acr2 are tried only when no ACL
                    ' granted, each with its own time_schedule1 or time_schedule2 column.
                    If l_result <> "RO001" Then
                        'do the aacr code here
                        For ix = 1 To 2
                            ' acr1 pairs with time_schedule1 and acr2 with time_schedule2; a zero
                            ' group is skipped without touching the result.
                            l_acrg = Val("0" & rs_personnel.Fields("acr" & CStr(ix)).Value)
                            If l_acrg > 0 Then
                                t_sched = Val("0" & rs_personnel.Fields("time_schedule" & CStr(ix)).Value)
                                If Chk_Time(t_sched, r) Then
                                    If Chk_ACRG(l_acrg, rdr, r) Then
                                        l_result = "RO001"
                                        Exit For
                                    End If
                                Else
                                    l_result = "RO005"
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            ' Closing here also covers the case where the personnel_rec query found no row.
            rs_personnel.Close()
            ' l_result can only be RO009, RO003, RO005 or RO001 at this point, so only a grant
            ' reaches the Select, and the three denial codes are logged at proc_end instead.
            If l_result <> "RO009" AndAlso
               l_result <> "RO003" AndAlso
               l_result <> "RO005" Then
                Select Case l_result
                    Case "RO001"
                        ' send door open here
                        l_door = Val("0" & Mid(l_addr(3), 2))
                        Call AntipassbackControl.Unlock_Door(l_reader, l_door - 1)
                        ' The grant is logged here, right after unlocking, so proc_end does not
                        ' log RO001 a second time. The log type comes from the event description
                        ' record for the code.
                        Call AntipassbackControl.I_logevent("0", rdr, l_result, crd, Val("0" & m_data.r_event_desc(l_result, "Log_Type")), "")
                    Case Else
                        l_result = "RO017"
                End Select
            End If
        End If
proc_end:
        ' From here on errors are ignored, so a failing log call cannot re-enter proc_err.
        On Error Resume Next
        ' Denials are logged once, whether the check finished or an error ended it early. An empty
        ' result, from r of 0 or less or from an error before the first assignment, logs nothing.
        If l_result = "RO017" OrElse l_result = "RO003" OrElse l_result = "RO009" OrElse l_result = "RO005" Then
            Call AntipassbackControl.I_logevent("0", rdr, l_result, crd, Val("0" & m_data.r_event_desc(l_result, "Log_Type")), "")
        End If
        Exit Sub
proc_err:
        ' Resume proc_end abandons the rest of the check and logs whatever denial result it had
        ' reached.
        AntipassbackControl.show_err("Access_Control_Check:  " & Err.Description)
        Resume proc_end
    End Sub

    ''' <summary>
    ''' Removes every .alm file under RemotePath\info and writes a single new one named R plus
    ''' GenerateTag() that holds the one line "I". On Error Resume Next lets the write go ahead when
    ''' Kill finds no file to delete, and it also hides any failure of the write itself.
    ''' </summary>
    Public Sub Alarm_Refresh_ALM()
        On Error Resume Next
        Dim m_file As Short
        Kill(AntipassbackControl.RemotePath & "\info\*.alm")
        ' FreeFile returns a file number not currently open, so the new file cannot collide with
        ' other open files.
        m_file = FreeFile()
        FileOpen(m_file, AntipassbackControl.RemotePath & "\info\R" & AntipassbackControl.GenerateTag() & ".alm", OpenMode.Output)
        PrintLine(m_file, "I")
        FileClose(m_file)
    End Sub

    ''' <summary>
    ''' Blocks the calling thread for at least dblSecs seconds by polling the clock every 100 ms, so
    ''' the real delay can run about a tenth of a second longer: Wait(2) returns roughly 2.0 to 2.1
    ''' seconds after the call. A value of 0 or less returns after at most one sleep. No value is
    ''' assigned, so the result is Nothing.
    ''' </summary>
    Public Function Wait(ByVal dblSecs As Double)
        Dim datStart As DateTime
        Dim datStop As DateTime

        datStart = Now
        datStart.AddSeconds(1.1574074074074073E-05)
        datStart = Now
        ' The offset added to the start is about 0.0000116 seconds, too small to change the delay.
        datStart = datStart.AddSeconds(1.1574074074074073E-05)
        datStop = datStart.AddSeconds(dblSecs)
        Do While Now <= datStop
            System.Threading.Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>
    ''' Swaps each single quote for a backtick so the text can sit inside a single-quoted SQL
    ''' literal without closing it; O'Neil becomes O`Neil.
    ''' </summary>
    Public Function Clean_Str(ByVal m As String) As String
        Clean_Str = Replace(m, "'", "`")
    End Function
    ''' <summary>
    ''' Reverses a string by putting each character in front of those already collected: "ABC" gives
    ''' "CBA", and an empty string gives an empty string.
    ''' </summary>
    Public Function Flipper(ByVal f As String) As String
        Dim ix As Integer
        Dim s1 As String

        s1 = ""
        For ix = 1 To Len(f)
            s1 = Mid(f, ix, 1) & s1
        Next ix
        Flipper = s1
    End Function
    ''' <summary>
    ''' Turns the license code in Features.Doors into a door count in place. Codes 1 to 7 map to 16,
    ''' 64, 128, 256, 512, 1024 and 2048, 108 maps to 8 and 132 to 32, and 1000 to 20000 lose 1000,
    ''' so 1250 becomes 250. Zero and all other values stay. It must run only once, since some
    ''' results are codes again: 7 gives 2048, and a second call turns that into 1048.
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
            Case 108
                Features.Doors = 8
            Case 132
                Features.Doors = 32
            Case Is >= 1000
                If Features.Doors <= 20000 Then
                    Features.Doors = Features.Doors - 1000
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Reads the license text from IS2_Lib.Read_RKSN and expects colon-separated fields, the first
    ''' a serial number and the second a door code. InStr gives 0 when there is no colon, so empty
    ''' text or text without a colon returns at once and leaves serial_num and Features untouched.
    ''' </summary>
    Public Sub Verify_License()
        On Error Resume Next
        Dim r_k As Short
        Dim r_license As String
        Dim s_dat As String
        Dim ValidLicense As Boolean

        s_dat = ""
        s_dat = IS2_Lib.Read_RKSN()
        r_k = InStr(s_dat, ":")
        If s_dat = "" Or r_k <= 0 Then
            ValidLicense = True
            Exit Sub
        End If
        Dim tString() As String
        tString = Split(s_dat, ":")
        ' serial_num is stored before the field count is checked, so text with too few fields
        ' still replaces it while Features.Doors keeps its old value.
        serial_num = tString(0)
        r_k = UBound(tString)
        ' A UBound above 6 means at least eight fields; for example "S:5:a:b:c:d:e:f" has UBound 7
        ' and passes, storing 5 as the door code.
        If r_k > 6 Then
            r_license = tString(1)
            ' If field 1 is not a number, CShort fails and On Error Resume Next skips the
            ' assignment, so Features.Doors keeps its previous value, and that is what the list
            ' then shows.
            Features.Doors = CShort(r_license)
            ValidLicense = True
            ' Add_List receives the raw code, because Reader_Adjust has not converted it at this
            ' point.
            AntipassbackControl.Add_List("Door License:  " & CStr(Features.Doors))
            AntipassbackControl.Add_List("Valid License:  " & CStr(ValidLicense))
        Else
            ValidLicense = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one acrg row exists for the group in region r whose device address
    ''' equals rdr.
    ''' </summary>
    Public Function Chk_ACRG(ByVal ACRG As Integer,
                             ByVal rdr As String,
                             ByVal r As Integer) As Boolean

        ' Any failure, including one in Open, moves on to the next statement.
        On Error Resume Next
        Dim rs_acrg As ADODB.Recordset
        Dim l_addr() As String
        l_addr = Split(rdr, ".")

        rs_acrg = New ADODB.Recordset
        rs_acrg.ActiveConnection = AntipassbackControl.DB_Hardware
        rs_acrg.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs_acrg.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs_acrg.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        Dim cmd_acrg As New ADODB.Command
        cmd_acrg.ActiveConnection = AntipassbackControl.DB_Hardware
        ' The group and region ids are joined into the text as numbers, while the reader address
        ' is sent at the ? mark as a bound adVarChar parameter of up to 50 characters.
        cmd_acrg.CommandText = IS2_Lib.TSQL("select * from acrg where acrg_id = " & CStr(ACRG) & " and region_id = " & CStr(r) & " and device_address = ?")
        cmd_acrg.Parameters.Append(cmd_acrg.CreateParameter("", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 50, rdr))
        ' Opening the recordset from the command runs the parameterized query with the cursor
        ' settings made above.
        rs_acrg.Open(cmd_acrg)

        ' A failed query leaves the result at its default, False, because the failing assignment
        ' is skipped.
        Chk_ACRG = Not rs_acrg.EOF
        rs_acrg.Close()

    End Function

    ''' <summary>
    ''' Returns True when the current time falls inside an interval of time schedule t in region r
    ''' for today. Today counts as Holiday instead of its weekday whenever it lies inside a holiday
    ''' span of that region. The first query picks the day column and the second reads the intervals
    ''' for that column.
    ''' </summary>
    Public Function Chk_Time(ByVal t As Short,
                             r As Short) As Boolean
        'Rs_Holiday
        On Error GoTo proc_err
        Dim dow As String
        Dim t_begin As String
        Dim t_end As String
        Dim now_tm As String
        Dim day_of_week As Short
        Dim ts_state As Boolean
        Dim Holiday_Duration As Short
        Dim HD As Short
        Dim HolidayDate As String

        Dim rs_sch As ADODB.Recordset
        Chk_Time = False
        ' DayOfWeek is 0 for Sunday, so adding 1 gives 1 to 7, and 8 is kept for holidays.
        ' Example: a Wednesday gives 3 + 1 = 4, which selects the Wednesday column.
        day_of_week = Now.DayOfWeek + 1

        rs_sch = New ADODB.Recordset
        rs_sch.ActiveConnection = AntipassbackControl.DB_Access
        rs_sch.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs_sch.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs_sch.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Only holidays with a positive duration in this region are read.
        rs_sch.Open(IS2_Lib.TSQL("select holiday_date,holiday_duration from holidays where holiday_duration > 0 and region_id = " & CInt(r)))
        AntipassbackControl.gbl_errnum = 0
        While Not rs_sch.EOF
            ' db_err_proc is checked before each row; when it reports an error the recordset is
            ' closed and False is returned.
            If AntipassbackControl.db_err_proc() Then
                rs_sch.Close()
                Exit Function
            End If
            Holiday_Duration = CShort(rs_sch.Fields("holiday_duration").Value)
            ' A holiday lasting 3 days covers its start date and the two following days, with HD
            ' running 0, 1, 2.
            For HD = 0 To Holiday_Duration - 1
                HolidayDate = DateAdd("d", HD, "" & rs_sch.Fields("holiday_date").Value)
                ' Both sides are formatted MM/dd/yyyy, so the comparison does not depend on how
                ' the stored date was written.
                HolidayDate = Format(Date.Parse(HolidayDate), "MM/dd/yyyy")
                If HolidayDate = Now.ToString("MM/dd/yyyy") Then
                    day_of_week = 8
                    ' GoTo leaves both loops with the recordset still open; it is closed right
                    ' after the Select.
                    GoTo Found_Holiday
                End If
            Next
            rs_sch.MoveNext()
        End While
Found_Holiday:
        ' dow becomes the column name used in the next query, so timeschedules needs a column for
        ' each weekday plus Holiday.
        Select Case day_of_week
            Case 1 '"Sunday"
                dow = "Sunday"
            Case 2 '"Monday"
                dow = "Monday"
            Case 3 '"Tuesday"
                dow = "Tuesday"
            Case 4 '"Wednesday"
                dow = "Wednesday"
            Case 5 '"Thursday"
                dow = "Thursday"
            Case 6 '"Friday"
                dow = "Friday"
            Case 7 '"Saturday"
                dow = "Saturday"
            Case 8 '"Holiday"
                dow = "Holiday"
        End Select
        ' The holiday recordset is closed here whether the loop ran out or the GoTo jumped out of
        ' it.
        rs_sch.Close()
        rs_sch = New ADODB.Recordset
        rs_sch.ActiveConnection = AntipassbackControl.DB_Access
        rs_sch.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs_sch.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs_sch.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' The Holiday column counts when it is greater than 0, but a weekday column only when it
        ' is exactly 1.
        If dow = "Holiday" Then
            rs_sch.Open(IS2_Lib.TSQL("select * from timeschedules where timeschedule_id = " & t & " and " & dow & " > 0 and region_id = " & CInt(r) & " order by [interval]"))
        Else
            rs_sch.Open(IS2_Lib.TSQL("select * from timeschedules where timeschedule_id = " & t & " and " & dow & " = 1 and region_id = " & CInt(r) & " order by [interval]"))
        End If

        Chk_Time = False
        ts_state = False
        ' HHmm text read with Val becomes a number: 14:05 gives "1405", that is 1405, comparable
        ' with begin_time and end_time stored the same way.
        now_tm = Now.ToString("HHmm")
        AntipassbackControl.gbl_errnum = 0
        While Not rs_sch.EOF
            ' gbl_errnum was reset before the loop; a positive value ends the scan with the result
            ' as it stands.
            If AntipassbackControl.gbl_errnum > 0 Then
                Exit While
            End If

            t_begin = "" & rs_sch.Fields("begin_time").Value
            t_end = "" & rs_sch.Fields("end_time").Value
            ' Both ends are inclusive: begin 800 and end 1700 accept 1405 and 1700 but not 1701. A
            ' range whose end is below its begin matches no time, and an empty begin or end reads
            ' as 0.
            If Val("0" & t_begin) <= Val("0" & now_tm) And Val("0" & now_tm) <= Val("0" & t_end) Then
                Chk_Time = True
                Exit While
            End If
            rs_sch.MoveNext()
        End While
        rs_sch.Close()
        Exit Function
' Each error is reported through show_err under errName err_Chk_Time, and execution resumes at the
' statement after the failing one.
proc_err:
        AntipassbackControl.errName = "err_Chk_Time"
        AntipassbackControl.show_err("err_Chk_Time:  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Finds today's day column the same way as Chk_Time and returns the begin_time of schedule t
    ''' for that column as a number, or 0 when there is none. Unlike Chk_Time, the Holiday column
    ''' must equal 1 here, and errors are reported under the same err_Chk_Time name.
    ''' </summary>
    Public Function FMI_Time(ByVal t As Short,
                             r As Short) As Short
        'Rs_Holiday
        On Error GoTo proc_err
        Dim dow As String
        Dim day_of_week As Short
        Dim ts_state As Boolean
        Dim Holiday_Duration As Short
        Dim HD As Short
        Dim HolidayDate As String

        Dim rs_sch As ADODB.Recordset
        FMI_Time = 0
        day_of_week = Now.DayOfWeek + 1

        rs_sch = New ADODB.Recordset
        rs_sch.ActiveConnection = AntipassbackControl.DB_Access
        rs_sch.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs_sch.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs_sch.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs_sch.Open(IS2_Lib.TSQL("select holiday_date,holiday_duration from holidays where holiday_duration > 0 and region_id = " & CInt(r)))
        AntipassbackControl.gbl_errnum = 0
        While Not rs_sch.EOF
            If AntipassbackControl.db_err_proc() Then
                rs_sch.Close()
                Exit Function
            End If
            Holiday_Duration = CShort(rs_sch.Fields("holiday_duration").Value)
            For HD = 0 To Holiday_Duration - 1
                HolidayDate = DateAdd("d", HD, "" & rs_sch.Fields("holiday_date").Value)
                HolidayDate = Format(Date.Parse(HolidayDate), "MM/dd/yyyy")
                If HolidayDate = Now.ToString("MM/dd/yyyy") Then
                    day_of_week = 8
                    GoTo Found_Holiday
                End If
            Next
            rs_sch.MoveNext()
        End While
Found_Holiday:
        Select Case day_of_week
            Case 1 '"Sunday"
                dow = "Sunday"
            Case 2 '"Monday"
                dow = "Monday"
            Case 3 '"Tuesday"
                dow = "Tuesday"
            Case 4 '"Wednesday"
                dow = "Wednesday"
            Case 5 '"Thursday"
                dow = "Thursday"
            Case 6 '"Friday"
                dow = "Friday"
            Case 7 '"Saturday"
                dow = "Saturday"
            Case 8 '"Holiday"
                dow = "Holiday"
        End Select
        rs_sch.Close()
        rs_sch = New ADODB.Recordset
        rs_sch.ActiveConnection = AntipassbackControl.DB_Access
        rs_sch.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs_sch.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs_sch.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Only begin_time is selected, and ordering by interval makes the first row the one with
        ' the lowest interval value.
        rs_sch.Open(IS2_Lib.TSQL("select begin_time from timeschedules where timeschedule_id = " & t & " and " & dow & " = 1 and region_id = " & CInt(r) & " order by [interval]"))
        AntipassbackControl.gbl_errnum = 0
        If Not rs_sch.EOF Then
            ' Only the first row counts; begin_time "0730" reads as Val("00730"), which is 730.
            FMI_Time = Val("0" & rs_sch.Fields("begin_time").Value)
        End If
        rs_sch.Close()
        Exit Function
proc_err:
        AntipassbackControl.errName = "err_Chk_Time"
        AntipassbackControl.show_err("err_Chk_Time:  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the SQL text, rewritten for the target server when AntipassbackControl.SQL_Server
    ''' calls for it. In the rewrite, bracket delimiters are removed and DISTINCTROW becomes
    ''' distinct. Single-quoted month/day/year literals become To_Date calls, and each known column
    ''' name that stands as a separate word is wrapped in double quotes with the spelling from
    ''' itable.
    ''' </summary>
    Public Function TSQL(ByVal SQL As String) As Object
        On Error GoTo proc_err
        Dim vtable() As String
        Dim itable() As String
        TSQL = SQL
        ' SQL_Server 4 (MySQL/MariaDB) takes the library's rewrite, and 2 rewrites the statement
        ' here. For any other value the text is returned unchanged.
        If AntipassbackControl.SQL_Server = 4 Then Return IS2_Lib.TSQL(SQL)
        If AntipassbackControl.SQL_Server = 2 Then
            ' itable holds column names at indexes 1 to 513. ReDim 520 makes UBound 520, so the
            ' loop limit UBound - 7 is 513 and covers exactly the filled entries. Names repeat
            ' across tables, and a repeat finds its earlier matches already quoted and leaves
            ' them.
            ReDim itable(520)

            itable(1) = "ID"
            itable(2) = "Module"
            itable(3) = "Feature"
            itable(4) = "Message"
            itable(5) = "ID"
            itable(6) = "Description"
            itable(7) = "Region"
            itable(8) = "ID"
            itable(9) = "Name"
            itable(10) = "Home_Phone_Number"
            itable(11) = "Work_Phone_Number"
            itable(12) = "Pager_Number"
            itable(13) = "Pager_Information"
            itable(14) = "E_Mail_Address"
            itable(15) = "Address1"
            itable(16) = "Address2"
            itable(17) = "Address3"
            itable(18) = "Address4"
            itable(19) = "Region"
            itable(20) = "Ver"
            itable(21) = "ID"
            itable(22) = "Description"
            itable(23) = "Region"
            itable(24) = "ID"
            itable(25) = "Event_ID"
            itable(26) = "Description"
            itable(27) = "Log_Type"
            itable(28) = "Triggerred"
            itable(29) = "Alarm_MM"
            itable(30) = "Alarm_Message"
            itable(31) = "RouteID"
            itable(32) = "ID"
            itable(33) = "Holiday_ID"
            itable(34) = "Holiday_Date"
            itable(35) = "Description"
            itable(36) = "Holiday_Duration"
            itable(37) = "Holiday_Type"
            itable(38) = "Region_ID"
            itable(39) = "ID"
            itable(40) = "Card_Number"
            itable(41) = "Re_Issue_Code"
            itable(42) = "Hot_Stamp_Number"
            itable(43) = "Last_Name"
            itable(44) = "First_Name"
            itable(45) = "Activate_Date"
            itable(46) = "De_Activate_Date"
            itable(47) = "Access_Level1"
            itable(48) = "Access_Level2"
            itable(49) = "Access_Level3"
            itable(50) = "Access_Level4"
            itable(51) = "Access_Level5"
            itable(52) = "Access_Level6"
            itable(53) = "Card_Type"
            itable(54) = "Trigger_Code"
            itable(55) = "PIN"
            itable(56) = "Bar_Code"
            itable(57) = "Modified_Date"
            itable(58) = "Modified_By"
            itable(59) = "Company"
            itable(60) = "Department"
            itable(61) = "Title"
            itable(62) = "Employee_Number"
            itable(63) = "Photo"
            itable(64) = "Signature"
            itable(65) = "DOB"
            itable(66) = "DOH"
            itable(67) = "Work_Number"
            itable(68) = "Home_Number"
            itable(69) = "Address1"
            itable(70) = "Address2"
            itable(71) = "E_Mail"
            itable(72) = "Vacation_Start_Date"
            itable(73) = "Vacation_Stop_Date"
            itable(74) = "Temp_Start_Date"
            itable(75) = "Temp_Stop_Date"
            itable(76) = "Region"
            itable(77) = "Last_Used"
            itable(78) = "User_Flag"
            itable(79) = "Use_Limit"
            itable(80) = "Custom1"
            itable(81) = "Custom2"
            itable(82) = "Custom3"
            itable(83) = "Custom4"
            itable(84) = "Custom5"
            itable(85) = "Custom6"
            itable(86) = "Custom7"
            itable(87) = "Custom8"
            itable(88) = "Custom9"
            itable(89) = "Custom10"
            itable(90) = "Custom11"
            itable(91) = "Custom12"
            itable(92) = "Custom13"
            itable(93) = "Custom14"
            itable(94) = "Custom15"
            itable(95) = "Custom16"
            itable(96) = "Custom17"
            itable(97) = "Custom18"
            itable(98) = "Custom19"
            itable(99) = "Custom20"
            itable(100) = "Custom21"
            itable(101) = "Custom22"
            itable(102) = "Custom23"
            itable(103) = "Custom24"
            itable(104) = "Custom25"
            itable(105) = "Custom26"
            itable(106) = "Custom27"
            itable(107) = "Custom28"
            itable(108) = "Custom29"
            itable(109) = "Custom30"
            itable(110) = "Custom31"
            itable(111) = "Custom32"
            itable(112) = "Custom33"
            itable(113) = "Custom34"
            itable(114) = "Custom35"
            itable(115) = "Custom36"
            itable(116) = "Custom37"
            itable(117) = "Custom38"
            itable(118) = "Custom39"
            itable(119) = "Custom40"
            itable(120) = "Custom41"
            itable(121) = "Custom42"
            itable(122) = "Custom43"
            itable(123) = "Custom44"
            itable(124) = "Custom45"
            itable(125) = "Custom46"
            itable(126) = "Custom47"
            itable(127) = "Custom48"
            itable(128) = "Custom49"
            itable(129) = "Custom50"
            itable(130) = "Facility_Code_Flag"
            itable(131) = "Facility_Code"
            itable(132) = "Card_Number2"
            itable(133) = "P_I_N"
            itable(134) = "Badge_Type"
            itable(135) = "Last_Printed"
            itable(136) = "SSN"
            itable(137) = "Middle_Initial"
            itable(138) = "Record_Number"
            itable(139) = "ACR1"
            itable(140) = "ACR2"
            itable(141) = "Time_Schedule1"
            itable(142) = "Time_Schedule2"
            itable(143) = "Guard_Tour"
            itable(144) = "Biometric"
            itable(145) = "Record_ID"
            itable(146) = "Region"
            itable(147) = "Record_Number"
            itable(148) = "ACL1"
            itable(149) = "ACL2"
            itable(150) = "ACL3"
            itable(151) = "ACL4"
            itable(152) = "ACL5"
            itable(153) = "ACL6"
            itable(154) = "ACR1"
            itable(155) = "ACR2"
            itable(156) = "Time_Schedule1"
            itable(157) = "Time_Schedule2"
            itable(158) = "ACL7"
            itable(159) = "ACL8"
            itable(160) = "ACL9"
            itable(161) = "ACL10"
            itable(162) = "ACL11"
            itable(163) = "ACL12"
            itable(164) = "ACL13"
            itable(165) = "ACL14"
            itable(166) = "ACL15"
            itable(167) = "ACL16"
            itable(168) = "ACL17"
            itable(169) = "ACL18"
            itable(170) = "ACL19"
            itable(171) = "ACL20"
            itable(172) = "ACL21"
            itable(173) = "ACL22"
            itable(174) = "ACL23"
            itable(175) = "ACL24"
            itable(176) = "ACL25"
            itable(177) = "ACL26"
            itable(178) = "ACL27"
            itable(179) = "ACL28"
            itable(180) = "ACL29"
            itable(181) = "ACL30"
            itable(182) = "ID"
            itable(183) = "TimeSchedule_ID"
            itable(184) = "Description"
            itable(185) = "TS_ID"
            itable(186) = "Region_ID"
            itable(187) = "ID"
            itable(188) = "TimeSchedule_ID"
            itable(189) = "Interval"
            itable(190) = "Begin_Time"
            itable(191) = "End_Time"
            itable(192) = "Monitor_Point_Group_ID"
            itable(193) = "Control_Point_Group_ID"
            itable(194) = "Reader_Group_ID"
            itable(195) = "Monday"
            itable(196) = "Tuesday"
            itable(197) = "Wednesday"
            itable(198) = "Thursday"
            itable(199) = "Friday"
            itable(200) = "Saturday"
            itable(201) = "Sunday"
            itable(202) = "Holiday"
            itable(203) = "Region_ID"
            itable(204) = "ID"
            itable(205) = "Description"
            itable(206) = "ACL_ID"
            itable(207) = "ACRG_ID"
            itable(208) = "Time_Schedule"
            itable(209) = "Device_Address"
            itable(210) = "Floor_Group_ID"
            itable(211) = "Region_ID"
            itable(212) = "ACL_ID"
            itable(213) = "Description"
            itable(214) = "Region_ID"
            itable(215) = "ACRG_ID"
            itable(216) = "Device_Address"
            itable(217) = "Region_ID"
            itable(218) = "ACRG_ID"
            itable(219) = "Description"
            itable(220) = "Region_ID"
            itable(221) = "Controller_Address"
            itable(222) = "Area_Number"
            itable(223) = "Description"
            itable(224) = "Multi_Occupancy"
            itable(225) = "Access_Control"
            itable(226) = "Occupancy_Control"
            itable(227) = "Occupancy_Count"
            itable(228) = "Maximum_Occupancy"
            itable(229) = "Occ_Up"
            itable(230) = "Occ_Down"
            itable(231) = "Address"
            itable(232) = "MSG"
            itable(233) = "Send"
            itable(234) = "ID"
            itable(235) = "Driver_ID"
            itable(236) = "Channel"
            itable(237) = "Type"
            itable(238) = "Port"
            itable(239) = "Baud_Rate"
            itable(240) = "Time_Out"
            itable(241) = "Retry"
            itable(242) = "Modem_Name"
            itable(243) = "Port2"
            itable(244) = "Port_Type"
            itable(245) = "Baud_Rate2"
            itable(246) = "Phone_Number"
            itable(247) = "Dial_Time1"
            itable(248) = "Dial_Time2"
            itable(249) = "ON_Time"
            itable(250) = "Description"
            itable(251) = "Site"
            itable(252) = "ID"
            itable(253) = "Driver_ID"
            itable(254) = "Address"
            itable(255) = "Controller_Address"
            itable(256) = "Physical_Address"
            itable(257) = "Controller_Type"
            itable(258) = "Description"
            itable(259) = "Baud_Rate"
            itable(260) = "Channel"
            itable(261) = "Card_Format1"
            itable(262) = "Card_Format2"
            itable(263) = "Card_Format3"
            itable(264) = "Card_Format4"
            itable(265) = "Card_Format5"
            itable(266) = "Card_Format6"
            itable(267) = "Card_Format7"
            itable(268) = "Card_Format8"
            itable(269) = "Connection_Type"
            itable(270) = "Retry_Count"
            itable(271) = "Poll_Delay"
            itable(272) = "Password"
            itable(273) = "EC_1_Name"
            itable(274) = "EC_1_Physical_Address"
            itable(275) = "EC_1_IP_Address"
            itable(276) = "EC_1_Subnet_Mask"
            itable(277) = "EC_1_Default_Gateway"
            itable(278) = "EC_1_Baud_Rate"
            itable(279) = "Max_Time_Schedules"
            itable(280) = "Max_Holidays"
            itable(281) = "Max_Cards"
            itable(282) = "GMT_Offset"
            itable(283) = "Daylight_Saving"
            itable(284) = "Poll"
            itable(285) = "Auto_Disconnect_Time"
            itable(286) = "Model"
            itable(287) = "Max_Events"
            itable(288) = "Max_PIN_Digits"
            itable(289) = "Site"
            itable(290) = "Area1"
            itable(291) = "Area2"
            itable(292) = "Area3"
            itable(293) = "Area4"
            itable(294) = "Area5"
            itable(295) = "Area6"
            itable(296) = "Area7"
            itable(297) = "Broadcast"
            itable(298) = "Max_Bio_Records"
            itable(299) = "Bio_Record_Type"
            itable(300) = "Bio_Flags"
            itable(301) = "Bio_Default_Min_Score"
            itable(302) = "Bio_Min_Score"
            itable(303) = "Bio_Template_Size"
            itable(304) = "ID"
            itable(305) = "Driver"
            itable(306) = "Controller"
            itable(307) = "Begin_Year"
            itable(308) = "Begin_Month"
            itable(309) = "Begin_Day"
            itable(310) = "Begin_Hour"
            itable(311) = "Begin_Minute"
            itable(312) = "Begin_Second"
            itable(313) = "End_Year"
            itable(314) = "End_Month"
            itable(315) = "End_Day"
            itable(316) = "End_Hour"
            itable(317) = "End_Minute"
            itable(318) = "End_Second"
            itable(319) = "ID"
            itable(320) = "Address"
            itable(321) = "Sub_Controller_Address"
            itable(322) = "Device_Address"
            itable(323) = "Device"
            itable(324) = "Device_Type"
            itable(325) = "Group_ID"
            itable(326) = "Status"
            itable(327) = "Description"
            itable(328) = "Alarm_MM"
            itable(329) = "Alarm_Message"
            itable(330) = "Ack_MM"
            itable(331) = "Ack_Message"
            itable(332) = "Priority"
            itable(333) = "Contact"
            itable(334) = "Graphic"
            itable(335) = "X"
            itable(336) = "Y"
            itable(337) = "Layer"
            itable(338) = "Size"
            itable(339) = "Time_Schedule"
            itable(340) = "Logging"
            itable(341) = "Shunt_Time"
            itable(342) = "Abort_Delay_Time"
            itable(343) = "Debounce_Time"
            itable(344) = "Input_Supervision"
            itable(345) = "Hold_Time"
            itable(346) = "Momentary_Time"
            itable(347) = "Default_Relay_State"
            itable(348) = "Anti_Passback"
            itable(349) = "APB_In_Area"
            itable(350) = "APB_Out_Area"
            itable(351) = "APB_Delay"
            itable(352) = "LED_Configuration"
            itable(353) = "Default_Reader_Mode"
            itable(354) = "Offline_Reader_Mode"
            itable(355) = "Override_Reader_Mode"
            itable(356) = "Reader_Functions"
            itable(357) = "Door_Strike_Sub_Controller"
            itable(358) = "Door_Strike_Address"
            itable(359) = "Door_Strike_Mode"
            itable(360) = "Door_Contact_Sub_Controller"
            itable(361) = "Door_Contact_Address"
            itable(362) = "REX1_Sub_Controller"
            itable(363) = "REX1_Address"
            itable(364) = "REX2_Sub_Controller"
            itable(365) = "REX2_Address"
            itable(366) = "Pre_Alarm_Time"
            itable(367) = "ADA_Strike_Time"
            itable(368) = "ADA_Held_Time"
            itable(369) = "Reader_Settings"
            itable(370) = "Notify"
            itable(371) = "_Bypass"
            itable(372) = "Latch_Mode"
            itable(373) = "Entry_Delay"
            itable(374) = "Exit_Delay"
            itable(375) = "Enabled"
            itable(376) = "Event_Type"
            itable(377) = "Event_Source"
            itable(378) = "Elevator_Flags"
            itable(379) = "Alarm_Area_Config"
            itable(380) = "LPD_Flag"
            itable(381) = "LPD_Limit"
            itable(382) = "LPD_Time"
            itable(383) = "ID"
            itable(384) = "Driver_ID"
            itable(385) = "Driver_Type"
            itable(386) = "Computer_Name"
            itable(387) = "Description"
            itable(388) = "Max_Controllers"
            itable(389) = "Max_Channels"
            itable(390) = "Debug_Mode"
            itable(391) = "Max_Log_File_Size"
            itable(392) = "Max_Time_Schedules"
            itable(393) = "Max_Holidays"
            itable(394) = "Elevator_Floor_ID"
            itable(395) = "Description"
            itable(396) = "Region_ID"
            itable(397) = "Floor_Group_ID"
            itable(398) = "Description"
            itable(399) = "Region_ID"
            itable(400) = "Floor_Group_ID"
            itable(401) = "Floor_Address"
            itable(402) = "TimeSchedule"
            itable(403) = "Region_ID"
            itable(404) = "Device_Address"
            itable(405) = "Guard_Tour_ID"
            itable(406) = "Description"
            itable(407) = "Region_ID"
            itable(408) = "Guard_Tour_ID"
            itable(409) = "Region_ID"
            itable(410) = "Address"
            itable(411) = "Status"
            itable(412) = "Time_Interval"
            itable(413) = "ID"
            itable(414) = "Macro_ID"
            itable(415) = "Controller_Address"
            itable(416) = "Description"
            itable(417) = "ID"
            itable(418) = "Macro_ID"
            itable(419) = "Controller_Address"
            itable(420) = "Command"
            itable(421) = "Address"
            itable(422) = "Property1"
            itable(423) = "Property2"
            itable(424) = "Property3"
            itable(425) = "Property4"
            itable(426) = "Property5"
            itable(427) = "Property6"
            itable(428) = "Message"
            itable(429) = "Action_Prefix"
            itable(430) = "ID"
            itable(431) = "Description"
            itable(432) = "ID"
            itable(433) = "Region_ID"
            itable(434) = "Address"
            itable(435) = "ID"
            itable(436) = "Address"
            itable(437) = "Controller_Address"
            itable(438) = "Sub_Controller_Address"
            itable(439) = "Sub_Controller_Type"
            itable(440) = "Description"
            itable(441) = "Serial_Number"
            itable(442) = "Comm_Channel"
            itable(443) = "Poll"
            itable(444) = "Comms_Setup"
            itable(445) = "Alarm_Panel_Config"
            itable(446) = "ID"
            itable(447) = "Trigger_ID"
            itable(448) = "Description"
            itable(449) = "Controller_Address"
            itable(450) = "Event_ID"
            itable(451) = "Source"
            itable(452) = "Property"
            itable(453) = "Time_Schedule"
            itable(454) = "Macro_ID"
            itable(455) = "TVar1"
            itable(456) = "TVar2"
            itable(457) = "TVar3"
            itable(458) = "TVar4"
            itable(459) = "ID"
            itable(460) = "Date"
            itable(461) = "Time"
            itable(462) = "Time_Num"
            itable(463) = "Time_String"
            itable(464) = "Status"
            itable(465) = "Address"
            itable(466) = "Address_Description"
            itable(467) = "Event_Description"
            itable(468) = "Name"
            itable(469) = "Data"
            itable(470) = "Priority"
            itable(471) = "Event_ID"
            itable(472) = "Device"
            itable(473) = "Device_Type"
            itable(474) = "Dispatch"
            itable(475) = "Data2"
            itable(476) = "Region_ID"
            itable(477) = "ID"
            itable(478) = "Date"
            itable(479) = "Time"
            itable(480) = "Time_Num"
            itable(481) = "Time_String"
            itable(482) = "Address"
            itable(483) = "Address_Description"
            itable(484) = "Device"
            itable(485) = "Device_Type"
            itable(486) = "Event_ID"
            itable(487) = "Event_Description"
            itable(488) = "Name"
            itable(489) = "Data"
            itable(490) = "Log_Type"
            itable(491) = "User_Ack_Time"
            itable(492) = "User_Ack_Date"
            itable(493) = "User_Ack_Msg"
            itable(494) = "User"
            itable(495) = "Group_ID"
            itable(496) = "Alarm_MM"
            itable(497) = "Alarm_Message"
            itable(498) = "Ack_Message"
            itable(499) = "Ack_MM"
            itable(500) = "Data2"
            itable(501) = "Region_ID"
            itable(502) = "Video_Path"
            itable(503) = "ID"
            itable(504) = "Date"
            itable(505) = "Time"
            itable(506) = "Time_Num"
            itable(507) = "Time_String"
            itable(508) = "Module_ID"
            itable(509) = "Command"
            itable(510) = "Module_Description"
            itable(511) = "Data"
            itable(512) = "User"
            itable(513) = "ComputerName"

            ' Brackets go first, so a name like [interval] is free to be quoted by the column
            ' pass: order by [interval] ends as order by "Interval".
            TSQL = Replace(TSQL, "[", "")
            TSQL = Replace(TSQL, "]", "")
            ' Only the all-lower and all-upper spellings are replaced.
            TSQL = Replace(TSQL, "distinctrow", "distinct")
            TSQL = Replace(TSQL, "DISTINCTROW", "distinct")
            Dim pos As Integer
            Dim pos2 As Integer
            pos = InStr(TSQL, "/")
            Dim dte As String
            Dim dte_start As String
            Dim mth As String
            Dim yr As String
            ' Each slash with at least three characters before it is a possible date separator.
            ' The scan looks for a single-quoted literal in the 12 characters that start three
            ' before the slash.
            While pos > 3
                'pull out the date and convert to American
                dte = Mid(TSQL, pos - 3, 12)
                pos2 = InStr(dte, "'")
                If pos2 > 0 Then
                    dte = Mid(dte, pos2 + 1)
                    pos2 = InStr(dte, "'")
                    If pos2 > 0 Then
                        dte = Left(dte, pos2 - 1)
                        ' The first part becomes MM and the second DD. A one-digit part followed
                        ' by a slash is padded with a leading zero, and the second part is read
                        ' from position 3 or 4, depending on whether the first part had one digit
                        ' or two.
                        dte_start = Left(dte, 2)
                        If Right(dte_start, 1) = "/" Then
                            dte_start = Left("0" & dte_start, 2)
                            mth = Mid(dte, 3, 2)
                        Else
                            mth = Mid(dte, 4, 2)
                        End If
                        If Right(mth, 1) = "/" Then
                            mth = Left("0" & mth, 2)
                        End If

                        ' The last four characters of the literal become the year.
                        yr = Right(dte, 4)
                        ' Every identical literal in the statement is replaced in one call. The
                        ' To_Date text holds no slash, so the scan does not convert it a second
                        ' time. Other quoted text with a slash, such as 'N/A' or a path, stays as
                        ' it is.
                        If System.Text.RegularExpressions.Regex.IsMatch(dte, "^\d{1,2}/\d{1,2}/\d{4}$") Then TSQL = Replace(TSQL, "'" & dte & "'", "To_Date('" & dte_start & "-" & mth & "-" & yr & "','MM-DD-YYYY')")
                    End If
                End If
                ' The next search starts one past the current slash, so a literal left unchanged
                ' is passed over.
                pos = InStr(pos + 1, TSQL, "/")
            End While
            ' Add quotes to column variables

            Dim ix As Integer
            Dim dbl_check As Boolean
            Dim ix2 As Integer
            ' For each name, every case-insensitive match in the statement is tested.
            For ix = 1 To UBound(itable) - 7
                ix2 = 0
                pos = InStr(ix2 + 1, LCase(TSQL), LCase(itable(ix)))
                While pos > 1
                    ' Added to test for non-related column names
                    Select Case Asc(Mid(TSQL, pos - 1, 1))
                        Case 48 To 57, 65 To 90, 95, 97 To 122, 34
                        Case Else

                            ' A match right after a single quote is left as it is when other text
                            ' follows it inside the quotes. When a single quote also follows it,
                            ' dbl_check is cleared and the match is quoted like any other.
                            If Asc(Mid(TSQL, pos - 1, 1)) = 39 Then
                                dbl_check = True
                            Else
                                dbl_check = False
                            End If
                            ' The same character test is applied after the match when text
                            ' remains; a match that ends the statement takes the Else branch and
                            ' is quoted at the end.
                            If pos + Len(itable(ix)) <= Len(TSQL) Then

                                Select Case Asc(Mid(TSQL, pos + Len(itable(ix)), 1))
                                    Case 48 To 57, 65 To 90, 95, 97 To 122, 34
                                    Case Else
                                        If dbl_check Then
                                            If Asc(Mid(TSQL, pos + Len(itable(ix)), 1)) = 39 Then
                                                dbl_check = False
                                            End If
                                        End If
                                        If dbl_check = False Then
                                            ' The replacement keeps the table's spelling, so
                                            ' interval in the text is written back as "Interval".
                                            TSQL = Left(TSQL, pos - 1) & Chr(34) & itable(ix) & Chr(34) & Mid(TSQL, pos + Len(itable(ix)))
                                        End If
                                End Select
                            Else
                                If dbl_check = False Then
                                    TSQL = Left(TSQL, pos - 1) & Chr(34) & itable(ix) & Chr(34)
                                End If
                            End If
                    End Select
                    ' Quoting moves the match one place right, behind a double quote. The next
                    ' search starts one past the old position, finds the same name again, and the
                    ' first test skips it.
                    pos = InStr(pos + 1, LCase(TSQL), LCase(itable(ix)))
                End While
            Next
            ' Shrinking the array releases the name strings before returning.
            ReDim itable(0)
        End If
        Exit Function
proc_err:
        ' An error shows a message box and resumes at the next statement, so partly rewritten text
        ' can be returned.
        MsgBox(Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Passes mKey, mField and mValue to WritePrivateProfileStringIS for 26000.ini in
    ''' RemotePath\Drivers, the same file Read_Config reads; any error is ignored.
    ''' </summary>
    Public Sub Write_Config(ByVal mKey As String,
                            ByVal mField As String,
                            ByVal mValue As String)

        'write config file
        On Error GoTo err_Write_Config
        ' CStr(26000) gives the text 26000, so the path ends in \Drivers\26000.ini.
        Call AntipassbackControl.WritePrivateProfileStringIS(mKey, mField, mValue, AntipassbackControl.RemotePath & "\Drivers\" & CStr(26000) & ".ini")
        Exit Sub
err_Write_Config:
        Resume Next

    End Sub

    ''' <summary>
    ''' Reads mField under mKey from the 26000.ini that Write_Config writes, through
    ''' IS2_Lib.read_info.
    ''' </summary>
    Public Function Read_Config(ByVal mKey As String,
                                ByVal mField As String) As String

        'read config file
        Read_Config = IS2_Lib.read_info(AntipassbackControl.RemotePath & "\Drivers\" & CStr(26000) & ".ini",
                                                   mKey, mField, False)

    End Function
    ''' <summary>
    ''' Works like Read_Config but reads 12000.ini in the same folder, a file that Write_Config does
    ''' not write.
    ''' </summary>
    Public Function Read_Config2(ByVal mKey As String,
                                 ByVal mField As String) As String

        Read_Config2 = IS2_Lib.read_info(AntipassbackControl.RemotePath & "\Drivers\12000.ini",
                                                   mKey, mField, False)

    End Function

End Module
