' Holds the process-wide settings, open ADO connections and Win32 declarations that the library
' shares, plus helpers that read INI-style profile, resource and controller status files, query
' the hardware and access databases, and report progress and errors. Every query here goes through
' IS2Props_TSQL before it is opened, and that function rewrites the SQL text for the backend
' chosen by gSQL_Server. Status helpers parse a dotted device address, look up the controller's
' type, then read keys from per-controller status files under gRemotePath\Drivers. Profile helpers
' read settings from the Profile_Settings table, fall back to admin.prx, and treat rows of the
' Profiles table as reusable numbered slots. The globals must be set, and DB_Hardware and
' DB_Access opened, before these helpers run; SHOW_ERR and db_err_proc pass error numbers to each
' other through gbl_errnum.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

''' <summary>
''' Members of a Module are shared, so every caller in the project reads and writes the same single
''' copy of each field below.
''' </summary>
Module is2_global

	''' <summary>
	''' Root folder for the profile files (profiles\), the per-driver controller status files
	''' (Drivers\&lt;n&gt;\Status\) and the IS2_Lib_Errors.log that SHOW_ERR appends to.
	''' </summary>
	Public gRemotePath As String
    ''' <summary>
    ''' Folder that holds the .res language files and admin.prx, which IS2Props_read_pro falls back
    ''' to.
    ''' </summary>
    Public gLocalPath As String
	''' <summary>
	''' SHOW_ERR writes its message to the error log only when this is 1 or more.
	''' </summary>
	Public gDebug_Mode As Short
    Public gModuleName As String
    Public gUK_Date As Short
	''' <summary>
	''' Chooses the rewrite in IS2Props_TSQL: 4 gives the backtick, Limit and doubled-backslash
	''' form, 2 gives double-quoted column names and To_Date literals, and any other value leaves
	''' the SQL as written.
	''' </summary>
	Public gSQL_Server As Short
	''' <summary>
	''' File name under gRemotePath\profiles that IS2Props_read_pro_Old and IS2Props_write_pro use
	''' when no file is passed. When it is admin.prx in any case, IS2Props_Profile_Check passes
	''' every key checked without an explicit PID.
	''' </summary>
	Public gPro_File As String
	''' <summary>
	''' Default PID for IS2Props_read_pro and the bit tested by IS2Props_Profile_Check, where
	''' profile 1 maps to bit 0.
	''' </summary>
	Public gProfile_ID As Short
	''' <summary>
	''' Base name of the .res file. OpenUTF16 sets it to english when it is empty, so after the
	''' first call IS2Props_Resource_Str takes its first branch.
	''' </summary>
	Public gResource_Language As String
	Public gReporter As String
	Public gMax_Users As Short
	''' <summary>
	''' Lines of the current .res file as OpenUTF16 loads them, split on CRLF. It keeps its old
	''' contents when the file does not exist.
	''' </summary>
	Public gLanguageBuf() As String
    ''' <summary>
    ''' A VB array declaration gives the upper index, so this holds 501 entries, 0 to 500. gFG below
    ''' likewise holds 130.
    ''' </summary>
    Public gACL(500) As String
    Public gEACL(500) As String
    Public gFG(129) As String
    Public ACL_CARD_MAX As Short = 32
    Public Precision_Access As Short = 0
	''' <summary>
	''' Value passed as nShowCmd to ShellExecute to show the opened window at its normal size.
	''' </summary>
	Public Const SW_SHOWNORMAL As Integer = 1
    ''' <summary>
    ''' Hardware database. The acl, acrg, regions, controllers and description tables are read
    ''' through it, so it must be open before ACL_Description, Check_Reader, RegionCNR,
    ''' IS2Props_Return_Controller_Type or Desc_Lookup run.
    ''' </summary>
    Public DB_Hardware As ADODB.Connection
    ''' <summary>
    ''' Access database with Profile_Settings, Profiles and TimeSchedule_Descriptions.
    ''' IS2Props_read_pro also inserts rows through it, and IS2Props_Lookup_Profile edits rows in
    ''' place.
    ''' </summary>
    Public DB_Access As ADODB.Connection
    Public DB_Alarms As ADODB.Connection
    Public DB_Events As ADODB.Connection
    Public DB_Audits As ADODB.Connection
    Public DB_Custom As ADODB.Connection
	Public Show_Error As Boolean
	''' <summary>
	''' SHOW_ERR switches on this value, where 1 is marked RETRY/CANCEL.
	''' </summary>
	Public Error_Flag As Short
    Public RepCol() As Report_Column
	''' <summary>
	''' Write_Report only appends to this, so it grows until something assigns it again.
	''' </summary>
	Public Write_to_FileStr As String
	Public Cancel_Flag As Boolean
    Public media_flag As Short
    ''' <summary>
    ''' Plays a named sound with the SND_ flags below combined by Or. For example, SND_ASYNC Or
    ''' SND_NODEFAULT returns at once and stays silent when the sound cannot be found.
    ''' </summary>
    Public Declare Function sndPlaySound Lib "winmm.dll" Alias "sndPlaySoundA" (ByVal lpszSoundName As String, ByVal uFlags As Integer) As Integer

        ''' <summary>
        ''' SND_SYNC is 0, so it adds nothing when combined and just means the call returns once the
        ''' sound has finished.
        ''' </summary>
        Public Const SND_SYNC As Short = &H0
        Public Const SND_ASYNC As Short = &H1
        Public Const SND_NODEFAULT As Short = &H2
        Public Const SND_MEMORY As Short = &H4
        Public Const SND_LOOP As Short = &H8
        Public Const SND_NOSTOP As Short = &H10
	Public SoundBuffer As String
    Public First_Time_DSN As Boolean
    ''' <summary>
    ''' db_err_proc sets this True whenever it traps one of its listed error numbers. Nothing in
    ''' this module sets it back.
    ''' </summary>
    Public Data_Error As Boolean
    Public Data_Error_Time As String
    Public Const Action_Max As Short = 1000
    Public Const Trigger_Max As Short = 1000
    Public Const MAX_SCPS As Short = 1000
    ''' <summary>
    ''' Copies a key's value into a buffer that the caller has already filled with spaces, and
    ''' returns the number of characters copied. A value that does not fit is cut to nSize minus one
    ''' characters.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public Declare Function GetProfileString Lib "kernel32" Alias "GetProfileStringA" (ByVal lpAppName As String, ByRef lpKeyNameAsAny As Integer, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer) As Integer
    Public Declare Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Writes one key. IS2Props_write_pro passes it the encrypted value, and the API creates the
    ''' file and the section when they do not exist.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Public Declare Function IsUserAnAdmin Lib "Shell32" () As Boolean

    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Public Declare Function GetDesktopWindow Lib "user32" () As Integer
    ''' <summary>
    ''' Both functions fill lpBuffer, which the caller must size first, and return the length they
    ''' copied.
    ''' </summary>
    Public Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Public Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Public Declare Function TerminateProcess Lib "kernel32" (ByVal ApphProcess As Integer, ByVal uExitCode As Integer) As Integer
	''' <summary>
	''' Layout passed by reference to Process32First and Process32Next. The API needs dwSize set to
	''' the size of this structure before the first call.
	''' </summary>
	Public Structure PROCESSENTRY32
		Dim dwSize As Integer
		Dim cntUsage As Integer
		Dim th32ProcessID As Integer
		Dim th32DefaultHeapID As Integer
		Dim th32ModuleID As Integer
		Dim cntThreads As Integer
		Dim th32ParentProcessID As Integer
		Dim pcPriClassBase As Integer
		Dim dwFlags As Integer
        <VBFixedString(260)> Dim szexeFile As Char
    End Structure

    Public Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal blnheritHandle As Integer, ByVal dwAppProcessId As Integer) As Integer
    Public Declare Function ProcessFirst Lib "kernel32" Alias "Process32First" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function ProcessNext Lib "kernel32" Alias "Process32Next" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function CreateToolhelpSnapshot Lib "kernel32" Alias "CreateToolhelp32Snapshot" (ByVal lFlags As Integer, ByRef lProcessID As Integer) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Public Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
	Public Structure FILERESINFO
		Dim wWidth As Integer
		Dim wHeight As Integer
		Dim wDepth As Integer
		Dim wFlags As Integer
    End Structure

    Public Structure VERSIONINFO
        Dim wLibVersion As Integer
        Dim wBetaVersion As Integer
        Dim wDebugStatus As Integer
        Dim wBusType As Integer
        Dim wVGAMem As Integer
        Dim wSClk As Integer
        Dim wBWidthLimit As Integer
        Dim wBIOSVersion As Integer
        Dim dwBoardCfg As Integer
        Dim wBoardRev As Integer
        Dim dwSerialNum As Integer
        Dim wScalerRev As Integer
        ''' <summary>
        ''' A field of a structure cannot declare its bounds, so this array stays Nothing until
        ''' Initialize runs.
        ''' </summary>
        Dim wReserved() As Integer

        ''' <summary>
        ''' ReDim to an upper bound of 18 gives 19 entries. Call this on each new VERSIONINFO before
        ''' using wReserved.
        ''' </summary>
        Public Sub Initialize()
            ReDim wReserved(18)
        End Sub
    End Structure

	Public Const Max_Log_File_Size As Integer = 50000
	Public RMPath As String
	Public Max_Events As Double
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
	Public Asset_Group As Short
	Public Const File_Lines As Short = 10000
	Public Controller_DTM As String
	Public CardBits As Short
	Public Const DLMeterW As Short = 4095
	''' <summary>
	''' Title text that show_ani puts on Mdlg and that DLMeter_Val restores whenever the form's
	''' title differs from it.
	''' </summary>
	Public DLMeter_MSG As String
    ''' <summary>
    ''' One d_download form is created with the module and shared by show_ani and DLMeter_Val, so
    ''' all progress appears in the same window.
    ''' </summary>
    Public Mdlg As New d_download
    ''' <summary>
    ''' Last error number recorded by SHOW_ERR. db_err_proc compares it with its list and clears it
    ''' to 0 on a match, and loops that call db_err_proc set it to 0 first so an earlier error does
    ''' not stop them.
    ''' </summary>
    Public gbl_errnum As Double
    Public gbl_errmsg As String

    Public Structure Personnel_Record
        Dim ID As Double
        Dim FirstName As String
        Dim LastName As String
        Dim MiddleInitial As String
        Dim CardNumber As String
        Dim CardNumber2 As String
        Dim ACL As String
        Dim ReIssue As String
        Dim PIN As String
        Dim TriggerCode As String
        Dim Act_Date As String
        Dim Dact_Date As String
        Dim Vac_Date As String
        Dim Vac_Stop_Date As String
        Dim Vac_Days As String
        Dim Tmp_Date As String
        Dim Tmp_StopDate As String
        Dim Tmp_Days As String
        Dim Use_Limit As Single
        Dim UserFlags As Short
        Dim BioMetric As String
        Dim FacilityCode As Short
        Dim FacilityCodeFlag As Short
    End Structure

    ''' <summary>
    ''' Returned by RegionCNR. cnr holds an SQL condition on the address column.
    ''' </summary>
    Public Structure RegCnrSubs
        Dim cnr As String
    End Structure

    Public Structure Report_Column
        Dim Description As String
        Dim FontSize As Short
        Dim Alignment As Short
        Dim Left As Double
        Dim Top As Double
        Dim Right As String
        Dim bottom As String
        Dim Field As String
        Dim FieldAlignment As Short
        Dim Parameter1 As String
        Dim Parameter2 As String
        Dim Parameter3 As String
        Dim Parameter4 As String
    End Structure

    Public Structure DB_Con
        Dim Provider As String
        Dim StrCnn As String
        Dim Cnn_Access As String
        Dim Cnn_Hardware As String
        Dim Cnn_Alarms As String
        Dim Cnn_Events As String
        Dim Cnn_Audits As String
    End Structure

    Public Structure Report_Parameters
        Dim Filename As String
        Dim region As String
        Dim Begin_Date As String
        Dim End_Date As String
        Dim Crit1 As String
        Dim Crit2 As String
        Dim Begin_Time As String
        Dim End_Time As String
        Dim Names As String
        Dim Time_Interval As Short
    End Structure


    ''' <summary>
    ''' Returns True when gbl_errnum is one of the listed numbers, and in that case also resets the
    ''' mouse cursor, clears gbl_errnum and sets Data_Error. Any other number, 0 included, returns
    ''' False and changes none of these. RegionCNR and IS2Props_Lookup_Profile call it once per row
    ''' and stop when it returns True.
    ''' </summary>
    Public Function db_err_proc() As Boolean
        ' Use this function to trap the only runtime errors you want to , let them all pass sometimes
        db_err_proc = False
        Select Case gbl_errnum
            Case 5, 91, 3420, 3704, 35600, -2147217864, -2147217908, -2147467259, -2147217900
                db_err_proc = True
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
                ' Zero out the current errno once processed
                gbl_errnum = 0
                Data_Error = True
        End Select

    End Function

    ''' <summary>
    ''' Returns the description of access level ACL in region r from ACL_Descriptions, or an empty
    ''' string when no row matches; only the first row is read. There is no error handler here, so a
    ''' failed open raises an error to the caller.
    ''' </summary>
    Public Function ACL_Description(ByVal ACL As Short, ByVal r As Short) As String

        Dim dbtmp_rs As New ADODB.Recordset
        Dim ss As String

        ACL_Description = ""
        ss = ""

        dbtmp_rs.ActiveConnection = DB_Hardware
        dbtmp_rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        dbtmp_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        dbtmp_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Both values are numbers, so they are joined without quotes, and IS2Props_TSQL then
        ' rewrites the text for the backend.
        Dim sql As String = "select description from ACL_Descriptions where acl_id = " & ACL & " and region_id = " & r
        Dim newSql As Object = IS2Props_TSQL(sql)
        dbtmp_rs.Open(newSql)
        If Not dbtmp_rs.EOF Then
            ss = CStr(dbtmp_rs.Fields("description").Value)
        End If
        dbtmp_rs.Close()
        ACL_Description = ss
    End Function

    ''' <summary>
    ''' Looks up key fd, written as text, in section Resource of gLocalPath\&lt;language&gt;.res and
    ''' returns its text, or an empty string when the key is missing.
    ''' </summary>
    Public Function IS2Props_Resource_Str(ByVal fd As Short) As String
        Dim Filename As String

        IS2Props_Resource_Str = ""
        If gResource_Language <> "" Then
            Filename = gLocalPath & "\" & gResource_Language & ".res"
            IS2Props_Resource_Str = IS2Props_read_info(Filename, "Resource", CStr(fd) & "", False)
        Else
            ' OpenUTF16 sets gResource_Language to english and fills gLanguageBuf, so the next
            ' call takes the branch above.
            OpenUTF16()
            Filename = gLocalPath & "\english.res"
            IS2Props_Resource_Str = IS2Props_read_info(Filename, "Resource", CStr(fd) & "", False)
        End If

    End Function

    ''' <summary>
    ''' Loads the whole .res file as UTF-16 into gLanguageBuf, one array entry per CRLF-separated
    ''' line. Its return value is always an empty string; its work lies in the two globals it sets.
    ''' </summary>
    Public Function OpenUTF16() As String
        Dim languageText, vd As String
        OpenUTF16 = ""
        If gResource_Language = "" Then gResource_Language = "english"
        vd = gLocalPath & "\" & gResource_Language & ".res"
        ' Dir gives a zero-length result when no file matches, so a missing file returns before
        ' gLanguageBuf is touched.
        If Len(Dir(vd)) = 0 Then Return ""
        languageText = System.IO.File.ReadAllText(vd, System.Text.Encoding.Unicode)
        gLanguageBuf = Split(languageText, vbCrLf)
    End Function

    ''' <summary>
    ''' Rewrites SQL written in the library's bracketed form for the backend named by gSQL_Server
    ''' and returns it as an Object. For any value other than 2 and 4 the text comes back as given.
    ''' Any runtime error resumes at the next statement, so a failed step leaves the text as it was
    ''' before that step.
    ''' </summary>
    Public Function IS2Props_TSQL(ByVal SQL As String)

        On Error GoTo ErrProc
        Dim fld() As String
        Dim a As Boolean
        Dim j, i, dy, y As String
        Dim Operator1 As String
        Dim pntr As Short, FLen As Short, d As Integer, n As Short
        Operator1 = ""
        j = ""
        i = ""
        dy = ""
        y = ""
        IS2Props_TSQL = SQL
        Select Case gSQL_Server
            Case 4 ' MYSQL
                ' Every backslash becomes two, since VB string literals have no escapes and MariaDB
                ' reads "\\" in a literal as one. Bracketed names lose their brackets, except
                ' [interval], which becomes a backtick name.
                SQL = Replace(SQL, "\", "\\")
                ' [dbo]. goes with its dot before the other brackets are removed, so
                ' [dbo].[Events] becomes Events.
                SQL = Replace(SQL, "[dbo].", "")
                SQL = Replace(SQL, "[interval]", "`interval`")
                SQL = Replace(SQL, "[", "")
                SQL = Replace(SQL, "]", "")
                FLen = Len("select top")
                ' The test is made in lower case, so SELECT TOP also converts. For example, select
                ' top 5 * from events order by id becomes SELECT * from events order by id Limit
                ' 5: Operator1 first takes everything after top, the text from its first space
                ' onward becomes the query, and the part before that space becomes the limit.
                If Left(LCase(SQL), FLen) = "select top" Then
                    Operator1 = Trim(Mid(SQL, FLen + 1))
                    pntr = InStr(Operator1, " ")
                    SQL = "SELECT" & Mid(Operator1, pntr)
                    Operator1 = Left(Operator1, pntr - 1)
                    SQL = SQL & " Limit " & Operator1
                End If
                IS2Props_TSQL = SQL
                Exit Function
            ' Case 2 continues to the column-name table and the date and quoting passes below.
            ' Case Else returns the original text unchanged.
            Case 2
            Case Else
                Exit Function
        End Select
        ' Entries 1 to 513 are filled and searched. Names repeat, such as ID; once the first copy
        ' has been processed, every match of that name is already quoted, so later copies find
        ' nothing new to wrap.
        ReDim fld(520)

        fld(1) = "ID"
        fld(2) = "Module"
        fld(3) = "Feature"
        fld(4) = "Message"
        fld(5) = "ID"
        fld(6) = "Description"
        fld(7) = "Region"
        fld(8) = "ID"
        fld(9) = "Name"
        fld(10) = "Home_Phone_Number"
        fld(11) = "Work_Phone_Number"
        fld(12) = "Pager_Number"
        fld(13) = "Pager_Information"
        fld(14) = "E_Mail_Address"
        fld(15) = "Address1"
        fld(16) = "Address2"
        fld(17) = "Address3"
        fld(18) = "Address4"
        fld(19) = "Region"
        fld(20) = "Ver"
        fld(21) = "ID"
        fld(22) = "Description"
        fld(23) = "Region"
        fld(24) = "ID"
        fld(25) = "Event_ID"
        fld(26) = "Description"
        fld(27) = "Log_Type"
        fld(28) = "Triggerred"
        fld(29) = "Alarm_MM"
        fld(30) = "Alarm_Message"
        fld(31) = "RouteID"
        fld(32) = "ID"
        fld(33) = "Holiday_ID"
        fld(34) = "Holiday_Date"
        fld(35) = "Description"
        fld(36) = "Holiday_Duration"
        fld(37) = "Holiday_Type"
        fld(38) = "Region_ID"
        fld(39) = "ID"
        fld(40) = "Card_Number"
        fld(41) = "Re_Issue_Code"
        fld(42) = "Hot_Stamp_Number"
        fld(43) = "Last_Name"
        fld(44) = "First_Name"
        fld(45) = "Activate_Date"
        fld(46) = "De_Activate_Date"
        fld(47) = "Access_Level1"
        fld(48) = "Access_Level2"
        fld(49) = "Access_Level3"
        fld(50) = "Access_Level4"
        fld(51) = "Access_Level5"
        fld(52) = "Access_Level6"
        fld(53) = "Card_Type"
        fld(54) = "Trigger_Code"
        fld(55) = "PIN"
        fld(56) = "Bar_Code"
        fld(57) = "Modified_Date"
        fld(58) = "Modified_By"
        fld(59) = "Company"
        fld(60) = "Department"
        fld(61) = "Title"
        fld(62) = "Employee_Number"
        fld(63) = "Photo"
        fld(64) = "Signature"
        fld(65) = "DOB"
        fld(66) = "DOH"
        fld(67) = "Work_Number"
        fld(68) = "Home_Number"
        fld(69) = "Address1"
        fld(70) = "Address2"
        fld(71) = "E_Mail"
        fld(72) = "Vacation_Start_Date"
        fld(73) = "Vacation_Stop_Date"
        fld(74) = "Temp_Start_Date"
        fld(75) = "Temp_Stop_Date"
        fld(76) = "Region"
        fld(77) = "Last_Used"
        fld(78) = "User_Flag"
        fld(79) = "Use_Limit"
        fld(80) = "Custom1"
        fld(81) = "Custom2"
        fld(82) = "Custom3"
        fld(83) = "Custom4"
        fld(84) = "Custom5"
        fld(85) = "Custom6"
        fld(86) = "Custom7"
        fld(87) = "Custom8"
        fld(88) = "Custom9"
        fld(89) = "Custom10"
        fld(90) = "Custom11"
        fld(91) = "Custom12"
        fld(92) = "Custom13"
        fld(93) = "Custom14"
        fld(94) = "Custom15"
        fld(95) = "Custom16"
        fld(96) = "Custom17"
        fld(97) = "Custom18"
        fld(98) = "Custom19"
        fld(99) = "Custom20"
        fld(100) = "Custom21"
        fld(101) = "Custom22"
        fld(102) = "Custom23"
        fld(103) = "Custom24"
        fld(104) = "Custom25"
        fld(105) = "Custom26"
        fld(106) = "Custom27"
        fld(107) = "Custom28"
        fld(108) = "Custom29"
        fld(109) = "Custom30"
        fld(110) = "Custom31"
        fld(111) = "Custom32"
        fld(112) = "Custom33"
        fld(113) = "Custom34"
        fld(114) = "Custom35"
        fld(115) = "Custom36"
        fld(116) = "Custom37"
        fld(117) = "Custom38"
        fld(118) = "Custom39"
        fld(119) = "Custom40"
        fld(120) = "Custom41"
        fld(121) = "Custom42"
        fld(122) = "Custom43"
        fld(123) = "Custom44"
        fld(124) = "Custom45"
        fld(125) = "Custom46"
        fld(126) = "Custom47"
        fld(127) = "Custom48"
        fld(128) = "Custom49"
        fld(129) = "Custom50"
        fld(130) = "Facility_Code_Flag"
        fld(131) = "Facility_Code"
        fld(132) = "Card_Number2"
        fld(133) = "P_I_N"
        fld(134) = "Badge_Type"
        fld(135) = "Last_Printed"
        fld(136) = "SSN"
        fld(137) = "Middle_Initial"
        fld(138) = "Record_Number"
        fld(139) = "ACR1"
        fld(140) = "ACR2"
        fld(141) = "Time_Schedule1"
        fld(142) = "Time_Schedule2"
        fld(143) = "Guard_Tour"
        fld(144) = "Biometric"
        fld(145) = "Record_ID"
        fld(146) = "Region"
        fld(147) = "Record_Number"
        fld(148) = "ACL1"
        fld(149) = "ACL2"
        fld(150) = "ACL3"
        fld(151) = "ACL4"
        fld(152) = "ACL5"
        fld(153) = "ACL6"
        fld(154) = "ACR1"
        fld(155) = "ACR2"
        fld(156) = "Time_Schedule1"
        fld(157) = "Time_Schedule2"
        fld(158) = "ACL7"
        fld(159) = "ACL8"
        fld(160) = "ACL9"
        fld(161) = "ACL10"
        fld(162) = "ACL11"
        fld(163) = "ACL12"
        fld(164) = "ACL13"
        fld(165) = "ACL14"
        fld(166) = "ACL15"
        fld(167) = "ACL16"
        fld(168) = "ACL17"
        fld(169) = "ACL18"
        fld(170) = "ACL19"
        fld(171) = "ACL20"
        fld(172) = "ACL21"
        fld(173) = "ACL22"
        fld(174) = "ACL23"
        fld(175) = "ACL24"
        fld(176) = "ACL25"
        fld(177) = "ACL26"
        fld(178) = "ACL27"
        fld(179) = "ACL28"
        fld(180) = "ACL29"
        fld(181) = "ACL30"
        fld(182) = "ID"
        fld(183) = "TimeSchedule_ID"
        fld(184) = "Description"
        fld(185) = "TS_ID"
        fld(186) = "Region_ID"
        fld(187) = "ID"
        fld(188) = "TimeSchedule_ID"
        fld(189) = "Interval"
        fld(190) = "Begin_Time"
        fld(191) = "End_Time"
        fld(192) = "Monitor_Point_Group_ID"
        fld(193) = "Control_Point_Group_ID"
        fld(194) = "Reader_Group_ID"
        fld(195) = "Monday"
        fld(196) = "Tuesday"
        fld(197) = "Wednesday"
        fld(198) = "Thursday"
        fld(199) = "Friday"
        fld(200) = "Saturday"
        fld(201) = "Sunday"
        fld(202) = "Holiday"
        fld(203) = "Region_ID"
        fld(204) = "ID"
        fld(205) = "Description"
        fld(206) = "ACL_ID"
        fld(207) = "ACRG_ID"
        fld(208) = "Time_Schedule"
        fld(209) = "Device_Address"
        fld(210) = "Floor_Group_ID"
        fld(211) = "Region_ID"
        fld(212) = "ACL_ID"
        fld(213) = "Description"
        fld(214) = "Region_ID"
        fld(215) = "ACRG_ID"
        fld(216) = "Device_Address"
        fld(217) = "Region_ID"
        fld(218) = "ACRG_ID"
        fld(219) = "Description"
        fld(220) = "Region_ID"
        fld(221) = "Controller_Address"
        fld(222) = "Area_Number"
        fld(223) = "Description"
        fld(224) = "Multi_Occupancy"
        fld(225) = "Access_Control"
        fld(226) = "Occupancy_Control"
        fld(227) = "Occupancy_Count"
        fld(228) = "Maximum_Occupancy"
        fld(229) = "Occ_Up"
        fld(230) = "Occ_Down"
        fld(231) = "Address"
        fld(232) = "MSG"
        fld(233) = "Send"
        fld(234) = "ID"
        fld(235) = "Driver_ID"
        fld(236) = "Channel"
        fld(237) = "Type"
        fld(238) = "Port"
        fld(239) = "Baud_Rate"
        fld(240) = "Time_Out"
        fld(241) = "Retry"
        fld(242) = "Modem_Name"
        fld(243) = "Port2"
        fld(244) = "Port_Type"
        fld(245) = "Baud_Rate2"
        fld(246) = "Phone_Number"
        fld(247) = "Dial_Time1"
        fld(248) = "Dial_Time2"
        fld(249) = "ON_Time"
        fld(250) = "Description"
        fld(251) = "Site"
        fld(252) = "ID"
        fld(253) = "Driver_ID"
        fld(254) = "Address"
        fld(255) = "Controller_Address"
        fld(256) = "Physical_Address"
        fld(257) = "Controller_Type"
        fld(258) = "Description"
        fld(259) = "Baud_Rate"
        fld(260) = "Channel"
        fld(261) = "Card_Format1"
        fld(262) = "Card_Format2"
        fld(263) = "Card_Format3"
        fld(264) = "Card_Format4"
        fld(265) = "Card_Format5"
        fld(266) = "Card_Format6"
        fld(267) = "Card_Format7"
        fld(268) = "Card_Format8"
        fld(269) = "Connection_Type"
        fld(270) = "Retry_Count"
        fld(271) = "Poll_Delay"
        fld(272) = "Password"
        fld(273) = "EC_1_Name"
        fld(274) = "EC_1_Physical_Address"
        fld(275) = "EC_1_IP_Address"
        fld(276) = "EC_1_Subnet_Mask"
        fld(277) = "EC_1_Default_Gateway"
        fld(278) = "EC_1_Baud_Rate"
        fld(279) = "Max_Time_Schedules"
        fld(280) = "Max_Holidays"
        fld(281) = "Max_Cards"
        fld(282) = "GMT_Offset"
        fld(283) = "Daylight_Saving"
        fld(284) = "Poll"
        fld(285) = "Auto_Disconnect_Time"
        fld(286) = "Model"
        fld(287) = "Max_Events"
        fld(288) = "Max_PIN_Digits"
        fld(289) = "Site"
        fld(290) = "Area1"
        fld(291) = "Area2"
        fld(292) = "Area3"
        fld(293) = "Area4"
        fld(294) = "Area5"
        fld(295) = "Area6"
        fld(296) = "Area7"
        fld(297) = "Broadcast"
        fld(298) = "Max_Bio_Records"
        fld(299) = "Bio_Record_Type"
        fld(300) = "Bio_Flags"
        fld(301) = "Bio_Default_Min_Score"
        fld(302) = "Bio_Min_Score"
        fld(303) = "Bio_Template_Size"
        fld(304) = "ID"
        fld(305) = "Driver"
        fld(306) = "Controller"
        fld(307) = "Begin_Year"
        fld(308) = "Begin_Month"
        fld(309) = "Begin_Day"
        fld(310) = "Begin_Hour"
        fld(311) = "Begin_Minute"
        fld(312) = "Begin_Second"
        fld(313) = "End_Year"
        fld(314) = "End_Month"
        fld(315) = "End_Day"
        fld(316) = "End_Hour"
        fld(317) = "End_Minute"
        fld(318) = "End_Second"
        fld(319) = "ID"
        fld(320) = "Address"
        fld(321) = "Sub_Controller_Address"
        fld(322) = "Device_Address"
        fld(323) = "Device"
        fld(324) = "Device_Type"
        fld(325) = "Group_ID"
        fld(326) = "Status"
        fld(327) = "Description"
        fld(328) = "Alarm_MM"
        fld(329) = "Alarm_Message"
        fld(330) = "Ack_MM"
        fld(331) = "Ack_Message"
        fld(332) = "Priority"
        fld(333) = "Contact"
        fld(334) = "Graphic"
        fld(335) = "X"
        fld(336) = "Y"
        fld(337) = "Layer"
        fld(338) = "Size"
        fld(339) = "Time_Schedule"
        fld(340) = "Logging"
        fld(341) = "Shunt_Time"
        fld(342) = "Abort_Delay_Time"
        fld(343) = "Debounce_Time"
        fld(344) = "Input_Supervision"
        fld(345) = "Hold_Time"
        fld(346) = "Momentary_Time"
        fld(347) = "Default_Relay_State"
        fld(348) = "Anti_Passback"
        fld(349) = "APB_In_Area"
        fld(350) = "APB_Out_Area"
        fld(351) = "APB_Delay"
        fld(352) = "LED_Configuration"
        fld(353) = "Default_Reader_Mode"
        fld(354) = "Offline_Reader_Mode"
        fld(355) = "Override_Reader_Mode"
        fld(356) = "Reader_Functions"
        fld(357) = "Door_Strike_Sub_Controller"
        fld(358) = "Door_Strike_Address"
        fld(359) = "Door_Strike_Mode"
        fld(360) = "Door_Contact_Sub_Controller"
        fld(361) = "Door_Contact_Address"
        fld(362) = "REX1_Sub_Controller"
        fld(363) = "REX1_Address"
        fld(364) = "REX2_Sub_Controller"
        fld(365) = "REX2_Address"
        fld(366) = "Pre_Alarm_Time"
        fld(367) = "ADA_Strike_Time"
        fld(368) = "ADA_Held_Time"
        fld(369) = "Reader_Settings"
        fld(370) = "Notify"
        fld(371) = "_Bypass"
        fld(372) = "Latch_Mode"
        fld(373) = "Entry_Delay"
        fld(374) = "Exit_Delay"
        fld(375) = "Enabled"
        fld(376) = "Event_Type"
        fld(377) = "Event_Source"
        fld(378) = "Elevator_Flags"
        fld(379) = "Alarm_Area_Config"
        fld(380) = "LPD_Flag"
        fld(381) = "LPD_Limit"
        fld(382) = "LPD_Time"
        fld(383) = "ID"
        fld(384) = "Driver_ID"
        fld(385) = "Driver_Type"
        fld(386) = "Computer_Name"
        fld(387) = "Description"
        fld(388) = "Max_Controllers"
        fld(389) = "Max_Channels"
        fld(390) = "Debug_Mode"
        fld(391) = "Max_Log_File_Size"
        fld(392) = "Max_Time_Schedules"
        fld(393) = "Max_Holidays"
        fld(394) = "Elevator_Floor_ID"
        fld(395) = "Description"
        fld(396) = "Region_ID"
        fld(397) = "Floor_Group_ID"
        fld(398) = "Description"
        fld(399) = "Region_ID"
        fld(400) = "Floor_Group_ID"
        fld(401) = "Floor_Address"
        fld(402) = "TimeSchedule"
        fld(403) = "Region_ID"
        fld(404) = "Device_Address"
        fld(405) = "Guard_Tour_ID"
        fld(406) = "Description"
        fld(407) = "Region_ID"
        fld(408) = "Guard_Tour_ID"
        fld(409) = "Region_ID"
        fld(410) = "Address"
        fld(411) = "Status"
        fld(412) = "Time_Interval"
        fld(413) = "ID"
        fld(414) = "Macro_ID"
        fld(415) = "Controller_Address"
        fld(416) = "Description"
        fld(417) = "ID"
        fld(418) = "Macro_ID"
        fld(419) = "Controller_Address"
        fld(420) = "Command"
        fld(421) = "Address"
        fld(422) = "Property1"
        fld(423) = "Property2"
        fld(424) = "Property3"
        fld(425) = "Property4"
        fld(426) = "Property5"
        fld(427) = "Property6"
        fld(428) = "Message"
        fld(429) = "Action_Prefix"
        fld(430) = "ID"
        fld(431) = "Description"
        fld(432) = "ID"
        fld(433) = "Region_ID"
        fld(434) = "Address"
        fld(435) = "ID"
        fld(436) = "Address"
        fld(437) = "Controller_Address"
        fld(438) = "Sub_Controller_Address"
        fld(439) = "Sub_Controller_Type"
        fld(440) = "Description"
        fld(441) = "Serial_Number"
        fld(442) = "Comm_Channel"
        fld(443) = "Poll"
        fld(444) = "Comms_Setup"
        fld(445) = "Alarm_Panel_Config"
        fld(446) = "ID"
        fld(447) = "Trigger_ID"
        fld(448) = "Description"
        fld(449) = "Controller_Address"
        fld(450) = "Event_ID"
        fld(451) = "Source"
        fld(452) = "Property"
        fld(453) = "Time_Schedule"
        fld(454) = "Macro_ID"
        fld(455) = "TVar1"
        fld(456) = "TVar2"
        fld(457) = "TVar3"
        fld(458) = "TVar4"
        fld(459) = "ID"
        fld(460) = "Date"
        fld(461) = "Time"
        fld(462) = "Time_Num"
        fld(463) = "Time_String"
        fld(464) = "Status"
        fld(465) = "Address"
        fld(466) = "Address_Description"
        fld(467) = "Event_Description"
        fld(468) = "Name"
        fld(469) = "Data"
        fld(470) = "Priority"
        fld(471) = "Event_ID"
        fld(472) = "Device"
        fld(473) = "Device_Type"
        fld(474) = "Dispatch"
        fld(475) = "Data2"
        fld(476) = "Region_ID"
        fld(477) = "ID"
        fld(478) = "Date"
        fld(479) = "Time"
        fld(480) = "Time_Num"
        fld(481) = "Time_String"
        fld(482) = "Address"
        fld(483) = "Address_Description"
        fld(484) = "Device"
        fld(485) = "Device_Type"
        fld(486) = "Event_ID"
        fld(487) = "Event_Description"
        fld(488) = "Name"
        fld(489) = "Data"
        fld(490) = "Log_Type"
        fld(491) = "User_Ack_Time"
        fld(492) = "User_Ack_Date"
        fld(493) = "User_Ack_Msg"
        fld(494) = "User"
        fld(495) = "Group_ID"
        fld(496) = "Alarm_MM"
        fld(497) = "Alarm_Message"
        fld(498) = "Ack_Message"
        fld(499) = "Ack_MM"
        fld(500) = "Data2"
        fld(501) = "Region_ID"
        fld(502) = "Video_Path"
        fld(503) = "ID"
        fld(504) = "Date"
        fld(505) = "Time"
        fld(506) = "Time_Num"
        fld(507) = "Time_String"
        fld(508) = "Module_ID"
        fld(509) = "Command"
        fld(510) = "Module_Description"
        fld(511) = "Data"
        fld(512) = "User"
        fld(513) = "ComputerName"

        ' Brackets are dropped first, so a bracketed name such as [Region_ID] is quoted by the
        ' pass below like any bare name. Only the all-lower and all-upper spellings of distinctrow
        ' are replaced.
        IS2Props_TSQL = Replace(IS2Props_TSQL, "[", "")
        IS2Props_TSQL = Replace(IS2Props_TSQL, "]", "")
        IS2Props_TSQL = Replace(IS2Props_TSQL, "distinctrow", "distinct")
        IS2Props_TSQL = Replace(IS2Props_TSQL, "DISTINCTROW", "distinct")

        ' Rewrites each quoted M/D/YYYY literal as a To_Date call. Each pass looks at the next
        ' slash, and the loop ends after the last one or at a slash within the first three
        ' characters.
        d = InStr(IS2Props_TSQL, "/")

        Do Until d <= 3
            ' j is a 12-character window that starts three characters before the slash. That is
            ' wide enough to hold a quoted 'MM/DD/YYYY' literal, which is exactly 12 characters,
            ' from its opening quote to its closing one.
            j = Mid(Convert.ToString(IS2Props_TSQL), d - 3, 12)
            ' determine beginning '
            pntr = InStr(j, "'")
            If pntr > 0 Then
                j = Mid(j, pntr + 1)
                pntr = InStr(j, "'")
                If d > 0 Then
                    j = Left(j, pntr - 1)
                    ' A one-digit month or day is padded with a leading zero, and the year is
                    ' always the last four characters. For example, '3/5/YYYY' gives i "03", dy
                    ' "05", and becomes To_Date('03-05-YYYY','MM-DD-YYYY'). Other quoted text
                    ' with a slash, such as 'N/A' or a path, stays as it is.
                    i = Left(j, 2)
                    If Right(i, 1) = "/" Then
                        i = Left("0" & i, 2)
                        dy = Mid(j, 3, 2)
                    Else
                        dy = Mid(j, 4, 2)
                    End If
                    If Right(dy, 1) = "/" Then dy = Left("0" & dy, 2)
                    y = Right(j, 4)
                    If System.Text.RegularExpressions.Regex.IsMatch(j, "^\d{1,2}/\d{1,2}/\d{4}$") Then IS2Props_TSQL = Replace(IS2Props_TSQL, "'" & j & "'", "To_Date('" & i & "-" & dy & "-" & y & "','MM-DD-YYYY')")
                End If
            End If
            ' The To_Date text contains no slash, and Replace has already converted every copy of
            ' the same literal, so searching on from the next character meets only slashes that
            ' have not yet been examined.
            d = InStr(d + 1, IS2Props_TSQL, "/")
        Loop
        ' Wraps each listed column name in double quotes, spelled as in fld, wherever it stands as
        ' a whole word, with a case-insensitive search. For example, select id, description from
        ' acl where region_id = 1 becomes select "ID", "Description" from acl where "Region_ID" =
        ' 1. The id inside region_id is skipped because an underscore comes before it.
        For n = 1 To 513
            d = 0
            d = InStr(d + 1, LCase(IS2Props_TSQL), LCase(fld(n)))
            Do Until d <= 1
                ' A letter, digit, underscore or double quote just before the match means it is
                ' part of a longer name or is already quoted, so it is left alone. The double
                ' quote check is what stops repeated names, and the match found again after an
                ' insertion, from being wrapped twice.
                Select Case Asc(Mid(Convert.ToString(IS2Props_TSQL), d - 1, 1))
                    Case 48 To 57, 65 To 90, 97 To 122, Asc("_"), Asc(Chr(34))
                    Case Else
                        If Asc(Mid(Convert.ToString(IS2Props_TSQL), d - 1, 1)) = 39 Then
                            a = True
                        Else
                            a = False
                        End If
                        ' The character after the match is tested the same way. A match at the
                        ' very end of the text has no following character and is wrapped unless a
                        ' single quote comes just before it.
                        If d + Len(fld(n)) <= Len(IS2Props_TSQL) Then
                            Select Case Asc(Mid(Convert.ToString(IS2Props_TSQL), d + Len(fld(n)), 1))
                                Case 48 To 57, 65 To 90, 97 To 122, Asc("_"), Asc(Chr(34))
                                Case Else
                                    If a Then
                                        If Asc(Mid(Convert.ToString(IS2Props_TSQL), d + Len(fld(n)), 1)) = 39 Then a = False
                                    End If
                                    If Not a Then
                                        ' Rebuilding the text moves everything after d right by
                                        ' one character, so the next search from d + 1 lands on
                                        ' this same name, now behind a double quote, and skips it.
                                        IS2Props_TSQL = Left(CStr(IS2Props_TSQL), d - 1) & Chr(34) & fld(n) & Chr(34) & Mid(Convert.ToString(IS2Props_TSQL), d + Len(fld(n)))
                                    End If
                            End Select
                        Else
                            If Not a Then
                                IS2Props_TSQL = Left(CStr(IS2Props_TSQL), d - 1) & Chr(34) & fld(n) & Chr(34)
                            End If
                        End If
                End Select
                d = InStr(d + 1, LCase(IS2Props_TSQL), LCase(fld(n)))
            Loop
        Next n

        ReDim fld(0)
        Exit Function
ErrProc:
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the value of Key in the given section of the INI-style file Filename, cut to the
    ''' length the API reports, or an empty string when the key is missing. When Enc is set, a
    ''' non-empty value goes through Encrpytion.iDecrypt with the same fixed arguments that
    ''' IS2Props_write_pro passes to iEncrypt.
    ''' </summary>
    Public Function IS2Props_read_info(ByRef Filename As String, ByVal section As String, ByVal Key As String, Optional ByVal Enc As Boolean = False) As String
        Dim P As String
        Dim L As String
        Dim s As String
        Dim K As String
        Dim b As String

        IS2Props_read_info = ""
        P = ""
        L = ""
        s = ""
        K = ""
        b = ""
        K = Key
        s = section
        ' The API fills this 512-space buffer, so values longer than 511 characters come back cut
        ' short.
        P = Space(512)
        L = GetPrivateProfileString(s, K, "", P, Len(P), Filename)
        b = Left(P, CInt(L))
        If Enc And (b <> "") Then b = Encrpytion.iDecrypt(b, "PASSPHRASE", "", "SHA1", 2, "INIT_VECTOR_16CH", 256)
        IS2Props_read_info = b
    End Function

    ''' <summary>
    ''' Returns True when reader rdr belongs to access level ACL in region r. It checks first for an
    ''' acl row with that device_address, and then for the reader group named by acrg_id on the
    ''' level's first acl row.
    ''' </summary>
    Public Function Check_Reader(ByVal ACL As Short, ByVal r As Short, ByVal rdr As String) As Boolean
        Dim dbtmp_rs As New ADODB.Recordset
        Dim acrg As Short
        Check_Reader = False
        On Error GoTo ErrProc
        dbtmp_rs.ActiveConnection = DB_Hardware
        dbtmp_rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        dbtmp_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        dbtmp_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Single quotes in rdr are doubled so that the address stays a single string literal.
        Dim sql As String = "select * from acl where acl_id = " & ACL & " and region_id = " & r & " and device_address = '" & Replace(rdr, "'", "''") & "'"
        Dim nsql As Object = IS2Props_TSQL(sql)

        dbtmp_rs.Open(nsql)
        If Not dbtmp_rs.EOF Then
            Check_Reader = True
        Else
            dbtmp_rs.Close()
            dbtmp_rs.Open(IS2Props_TSQL("select * from acl where acl_id = " & ACL & " and region_id = " & r))
            If Not dbtmp_rs.EOF Then
                ' The leading "0" keeps Val's input from being blank, so a blank acrg_id gives 0,
                ' which the next test treats as no group.
                acrg = Val("0" & dbtmp_rs.Fields("acrg_id").Value)
                If acrg > 0 Then
                    dbtmp_rs.Close()
                    dbtmp_rs.Open(IS2Props_TSQL("select * from acrg where acrg_id = " & acrg & " and region_id = " & r & " and device_address = '" & Replace(rdr, "'", "''") & "'"))
                    If Not dbtmp_rs.EOF Then
                        Check_Reader = True
                    Else
                        Check_Reader = False
                    End If
                Else
                    Check_Reader = False
                End If
            Else
                Check_Reader = False
            End If
        End If
        dbtmp_rs.Close()
        Exit Function
ErrProc:
        Resume Next
    End Function

    ''' <summary>
    ''' Turns a parenthesised list of region IDs such as (1,2) into an SQL condition naming every
    ''' address those regions hold. For example, if region 1 holds 3.1 and region 2 holds 4, cnr
    ''' becomes address in ('3.1','4'), and regions with no addresses give address = ''.
    ''' </summary>
    Public Function RegionCNR(ByVal r As String) As RegCnrSubs
        Dim rgn As ADODB.Recordset
        Dim cnr As String
        Dim cns As String
        Dim flt As String()
        Dim i As Short
        Dim a As String
        RegionCNR.cnr = cnr
        cnr = ""
        cns = ""
        ' The text must end in ). The first and last characters are dropped without checking the
        ' first, and each comma-separated part goes through Val, so a part that is not a number
        ' queries region 0.
        If Right(r, 1) <> ")" Then Exit Function
        a = Mid(r, 2)
        a = Left(a, Len(a) - 1)
        flt = Split(a, ",")

        For i = 0 To UBound(flt)
            rgn = New ADODB.Recordset
            rgn.ActiveConnection = DB_Hardware
            rgn.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rgn.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rgn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rgn.Open(IS2Props_TSQL("select address from regions where region_id = " & Val(flt(i))))
            ' Cleared before each region's rows so that db_err_proc reacts only to an error number
            ' recorded after this point.
            gbl_errnum = 0
            Do Until rgn.EOF
                If db_err_proc() Then Exit Function
                If cnr = "" Then
                    cnr = "address in ('" & rgn.Fields("address").Value & "'"
                Else
                    cnr = cnr & ",'" & rgn.Fields("address").Value & "'"
                End If
                If cns = "" Then
                    cns = "address like '" & rgn.Fields("address").Value & ".%'"
                Else
                    cns = cns & " or address like '" & rgn.Fields("address").Value & ".%'"
                End If
                rgn.MoveNext()
            Loop
            rgn.Close()
        Next i
        If Trim(cnr) <> "" Then
            cnr = cnr & ")"
        Else
            cnr = "address = ''"
        End If
        If Trim(cns) = "" Then cns = "address = ''"
        RegionCNR.cnr = cnr
    End Function

    ''' <summary>
    ''' Returns setting Key of the given section for profile f, or for gProfile_ID when f is 0, from
    ''' Profile_Settings, whose rows are keyed by PID and by mField in the form section_Key. On a
    ''' miss it reads the same key from admin.prx, passes it through Module1.xcd_Show and stores the
    ''' result as a new row. For example, section 12 with Key Caption looks up mField 12_Caption,
    ''' then key Caption in section [12] of admin.prx.
    ''' </summary>
    Public Function IS2Props_read_pro(ByVal section As Integer, ByVal Key As String, Optional ByVal f As Integer = 0) As String
        Dim o As String
        Dim K As String
        Dim P As Integer
        Dim vl() As String
        Dim uvl As String
        Dim dbtmp_rs As ADODB.Recordset

        On Error GoTo ErrProc
        If f > 0 Then
            P = f
        Else
            P = gProfile_ID
        End If
        o = CStr(section)
        K = CStr(section) & "_" & Key
        dbtmp_rs = New ADODB.Recordset
        dbtmp_rs.ActiveConnection = DB_Access
        dbtmp_rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        dbtmp_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        dbtmp_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' mField is quoted with its single quotes doubled; PID is a number and goes in bare.
        dbtmp_rs.Open(IS2Props_TSQL("select * from Profile_Settings where [PID]=" & P & " and [mField] = '" & Replace(K, "'", "''") & "'"))
        If Not dbtmp_rs.EOF Then
            IS2Props_read_pro = "" & dbtmp_rs.Fields("mValue").Value
        Else
            ' InStr returns positions, and their bitwise Or is 0 only when both are 0, so a key
            ' that contains _tooltip or _picture anywhere skips the admin.prx fallback.
            If (InStr(LCase(K), "_tooltip") Or InStr(LCase(K), "_picture")) = 0 Then
                ' Splitting on underscores means a Key that has its own underscore is looked up in
                ' admin.prx by its first part only. For example, 12_Save_As reads key Save of
                ' section 12.
                vl = Split(K, "_")
                uvl = ""
                If UBound(vl) > 0 Then
                    uvl = IS2Props_read_info(gLocalPath & "\admin.prx", vl(0), vl(1))
                    If uvl <> "" Then
                        uvl = Module1.xcd_Show(uvl, "PASSPHRASE")
                        ' The new row means the next read for this PID and key finds it in the
                        ' table and does not open the file.
                        DB_Access.Execute(IS2Props_TSQL("insert into [Profile_Settings] (PID,mfield,mValue) values (" & P & ",'" & Replace(K, "'", "''") & "','" & Replace(uvl, "'", "''") & "')"))
                    End If
                End If
                ' When admin.prx has no value, uvl is empty, nothing is inserted, and an empty
                ' string is returned.
                IS2Props_read_pro = uvl
            End If
        End If
        dbtmp_rs.Close()
        dbtmp_rs = Nothing
        Exit Function
ErrProc:
        Resume Next
    End Function

    ''' <summary>
    ''' Reads Key from the given section of a profile file under gRemotePath\profiles, f or else
    ''' gPro_File, and decrypts it, which undoes IS2Props_write_pro. The 5048-space buffer limits
    ''' the length of encrypted text it can return. An error shows its description in a message box
    ''' and resumes.
    ''' </summary>
    Public Function IS2Props_read_pro_Old(ByVal section As Short, ByVal Key As String, Optional ByVal f As String = "") As String
        Dim sc As String
        Dim scp As String
        Dim id As String
        Dim lk As String
        Dim Filename As String
        IS2Props_read_pro_Old = ""
        On Error GoTo ErrProc
        If f <> "" Then
            Filename = gRemotePath & "\profiles\" & f
        Else
            Filename = gRemotePath & "\profiles\" & gPro_File
        End If
        sc = Space(5048)
        id = CStr(section)
        scp = Key
        lk = GetPrivateProfileString(id, scp, "", sc, Len(sc), Filename)
        IS2Props_read_pro_Old = Encrpytion.iDecrypt(Left(sc, CInt(lk)), "PASSPHRASE", "", "SHA1", 2, "INIT_VECTOR_16CH", 256)
        Exit Function
ErrProc:
        MsgBox(Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Builds twelve space-separated numbers for year Y: the year, month and day of the first
    ''' change followed by 2 0 0, then the year, month and day of the second change followed by 1 0
    ''' 0. DSM picks the rule, and any other value returns the fixed string below.
    ''' </summary>
    Public Function DaylightSaving(ByVal Y As Short, ByVal DSM As Short) As String

        On Error Resume Next
        Dim ss As Short
        Dim rtn As Short
        Dim rtn2 As Short
        Dim Dow As Short

        DaylightSaving = ""

        ss = Y
        Select Case DSM
            ' Rule 1 uses the Sunday among March 8 to 14, which is always the second Sunday of
            ' March, and then the first Sunday of November.
            Case 1
                For Dow = 8 To 14
                    ' Each day is built as M/D/Y text, and Weekday returns 1 for Sunday by
                    ' default.
                    If Weekday("3/" & Dow & "/" & ss) = 1 Then
                        rtn = Dow
                        Exit For
                    End If
                Next Dow
                For Dow = 1 To 7
                    If Weekday("11/" & Dow & "/" & ss) = 1 Then
                        rtn2 = Dow
                        Exit For
                    End If
                Next Dow
                DaylightSaving = ss & " 3 " & rtn & " 2 0 0 " & ss & " 11 " & rtn2 & " 1 0 0"
            ' Rule 2 uses the first Sunday of October in year Y and the first Sunday of April in
            ' the following year, so the second half of the string carries Y + 1.
            Case 2
                For Dow = 1 To 7
                    If Weekday("10/" & Dow & "/" & ss) = 1 Then
                        rtn = Dow
                        Exit For
                    End If
                Next Dow
                For Dow = 1 To 7
                    If Weekday("4/" & Dow & "/" & ss + 1) = 1 Then
                        rtn2 = Dow
                        Exit For
                    End If
                Next Dow
                DaylightSaving = ss & " 10 " & rtn & " 2 0 0 " & ss + 1 & " 4 " & rtn2 & " 1 0 0"
            ' Rules 3 to 5 share one calculation: counting down from the 31st finds the last
            ' Sunday of March and the last Sunday of October.
            Case 3, 4, 5
                For Dow = 31 To 25 Step -1
                    If Weekday("3/" & Dow & "/" & ss) = 1 Then
                        rtn = Dow
                        Exit For
                    End If
                Next Dow
                For Dow = 31 To 25 Step -1
                    If Weekday("10/" & Dow & "/" & ss) = 1 Then
                        rtn2 = Dow
                        Exit For
                    End If
                Next Dow
                DaylightSaving = ss & " 3 " & rtn & " 2 0 0 " & ss & " 10 " & rtn2 & " 1 0 0"

            ' Rule 6 uses the last Friday of April and the last Thursday of September, each found
            ' by counting down from the 30th.
            Case 6
                For Dow = 30 To 24 Step -1
                    If Weekday("4/" & Dow & "/" & ss) = vbFriday Then
                        rtn = Dow
                        Exit For
                    End If
                Next Dow

                For Dow = 30 To 24 Step -1
                    If Weekday("9/" & Dow & "/" & ss) = vbThursday Then
                        rtn2 = Dow
                        Exit For
                    End If
                Next Dow
                DaylightSaving = ss & " 4 " & rtn & " 2 0 0 " & ss & " 9 " & rtn2 & " 1 0 0"
            Case Else
                DaylightSaving = "1980 1 1 1 0 0 1980 12 1 1 0 0"
        End Select
    End Function

    ''' <summary>
    ''' Packs a date into one number, at 416 per year since 1900, 32 per month and 1 per day, and
    ''' returns it in hexadecimal. Because d is ByRef, a date that parses is also rewritten in the
    ''' caller's variable as MM/dd/yyyy. For example, month 1, day 15 of year 2000 gives 41600 + 32
    ''' + 15 = 41647, which is returned as A2AF.
    ''' </summary>
    Public Function Pac_Date(ByRef d As String) As String
        Dim Y As Integer
        Dim m As Integer
        Dim d1 As Integer

        Pac_Date = ""
        If IsDate(d) Then d = Format(CDate(d), "MM/dd/yyyy")
        ' Fields are taken by position from MM/dd/yyyy, so for text that is not a date, any field
        ' that Val cannot read counts as 0.
        Y = Val(Right(d, 4))
        m = Val(Left(d, 2))
        d1 = Val(Mid(d, 4, 2))
        ' Years before 1900 are raised to 1900 so that the year term is never negative.
        If Y < 1900 Then Y = 1900
        ' Twelve months times 32 plus 31 days is at most 415, which is below 416, so no date's
        ' value runs into the next year's range.
        Pac_Date = Hex(((416 * (Y - 1900)) + Val(m * 32)) + d1)
    End Function

    ''' <summary>
    ''' Shows the shared Mdlg window with DLMeter_MSG as its title and repaints it at once, so it
    ''' appears even while the caller keeps the thread busy.
    ''' </summary>
    Public Sub show_ani(ByVal fi As String)

        Mdlg.Show()
        Mdlg.Text = DLMeter_MSG
        Mdlg.Visible = True
        Mdlg.Refresh()

    End Sub

    Public Sub DLMeter_Val(ByRef meterValue As Single)
        ' meterValue is a fraction scaled to percent in the caller's variable, since it is ByRef. For
        ' example, 0.47 becomes 47.
        meterValue = meterValue * 100
        ' Returning when nothing changed, and ignoring changes of 5 or less, keeps repaints few.
        ' With the bar at 40, 0.43 leaves it at 40, while 0.47 moves it to 47.
        If Mdlg.XP_ProgressBar1.Value = meterValue Then Exit Sub
        If Math.Abs(Mdlg.XP_ProgressBar1.Value - meterValue) > 5 Then Mdlg.XP_ProgressBar1.Value = CInt(meterValue)
        If Mdlg.Text <> DLMeter_MSG Then Mdlg.Text = DLMeter_MSG
    End Sub

    ''' <summary>
    ''' Encrypts valname with the same fixed arguments that IS2Props_read_pro_Old decrypts with, and
    ''' writes it as key keyname in section APPname of the profile file under gRemotePath\profiles.
    ''' Errors go to SHOW_ERR and execution resumes.
    ''' </summary>
    Public Sub IS2Props_write_pro(ByVal APPname As Short, ByVal keyname As String, ByVal valname As String, Optional ByVal f As String = "")
        Dim Filename As String
        Dim idd As String
        Dim scp As String
        Dim inx As Integer
        Dim enc As String

        On Error GoTo ErrProc
        If f <> "" Then
            Filename = gRemotePath & "\profiles\" & f
        Else
            Filename = gRemotePath & "\profiles\" & gPro_File
        End If
        idd = CStr(APPname)
        scp = keyname
        enc = Encrpytion.iEncrypt(valname, "PASSPHRASE", "", "SHA1", 2, "INIT_VECTOR_16CH", 256)
        inx = WritePrivateProfileString(idd, scp, enc, Filename)
        Exit Sub
ErrProc:
        SHOW_ERR(Err.Number, "IS2Props_write_pro:  " & Err.Description)
        Resume Next
    End Sub

    Public Function IS2Props_Return_Controller_Type(ByVal cc As String) As Short
        ' This Section will lookup the address and return the Controller type '
        Dim th_Controller As ADODB.Recordset
        Dim cp As String
        Dim p0 As Short

        cp = ""
        cp = cc
        ' Only the first two dot-separated parts name the controller: 1.5.3.O2 looks up 1.5, and a
        ' one-dot address such as 1.5 is used whole. An address with no dot returns 0 without a
        ' query.
        p0 = InStr(cp, ".")
        If p0 Then
            p0 = InStr(p0 + 1, cp, ".")
            If p0 Then cp = Left(cp, p0 - 1)
            th_Controller = New ADODB.Recordset
            th_Controller.ActiveConnection = DB_Hardware
            th_Controller.CursorType = ADODB.CursorTypeEnum.adOpenStatic
            th_Controller.LockType = ADODB.LockTypeEnum.adLockOptimistic
            th_Controller.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            th_Controller.Open(IS2Props_TSQL("select controller_type from controllers where address = '" & Replace(cp, "'", "''") & "'"))
            If Not th_Controller.EOF Then
                IS2Props_Return_Controller_Type = CShort(th_Controller.Fields("controller_type").Value)
            Else
                IS2Props_Return_Controller_Type = 0
            End If
            th_Controller.Close()
        Else
            IS2Props_Return_Controller_Type = 0
        End If

    End Function

    ''' <summary>
    ''' Returns a number for one device point's state by parsing its dotted address, finding its
    ''' controller's type, and reading that controller's status file or its sub_status lines. The
    ''' address is driver.controller.subcontroller, then a letter and the point number: 1.2.0.O3
    ''' gives n 1, FileLine 002, Sub_Ctrl 0, Controller O and Key 3, and the type is looked up for
    ''' 1.2. Most branches return 10 when the status text holds no usable value, and errors resume
    ''' at the next statement.
    ''' </summary>
    Public Function IS2Props_Get_Dev_Status(ByVal adr As String) As Short
        '=============================================================================='
        ' Get Device Status Begin '
        Dim mq As String
        Dim cdr As Short
        On Error GoTo ErrProc
        Dim i As Short
        Dim j As Short
        Dim l As Short
        Dim Key As Short
        Dim Sub_Ctrl As Short
        Dim Point_Num As Short
        Dim Line_Num As Short
        Dim ss As String
        Dim Status_Ind As New VB6.FixedLengthString(40)
        Dim FileLine As String
        Dim n, Controller_Type_Num As Short
        Dim ExpDr As String
        Dim Device_Val As String
        Dim Controller As String
        Dim j_Status_Strng As String
        Dim RelaySt As New VB6.FixedLengthString(1)

        ' =========================================================================='
        ' This Function will open the Status file for a controller and then read the
        ' status from that controller status file.
        i = InStr(adr, ".")
        n = CShort(Left(adr, i - 1))
        j = InStr(i + 1, adr, ".")
        ' The controller part is padded to three digits for the status file name, so 2 becomes
        ' 002.
        FileLine = Right("000" & Mid(adr, i + 1, j - (i + 1)), 3)
        i = j
        j = InStr(i + 1, adr, ".")
        Sub_Ctrl = CShort(Val(Mid(adr, i + 1, j - (i + 1))))
        Key = CShort(Val(Mid(adr, j + 2, 3)))
        Controller = Mid(adr, j + 1, 1)
        Controller_Type_Num = IS2Props_Return_Controller_Type(n & "." & Val(FileLine))
        Select Case Controller_Type_Num
            Case 11000
                Select Case Controller
                    Case "O"
                        If Sub_Ctrl = 0 Then
                            cdr = 1 + (Key - 1) \ 4
                            ExpDr = gRemotePath & "\Drivers\" & CStr(Val("0" & n)) & "\Status\controller" & Right("000" & FileLine, 3)
                            ' A value that contains Chr(0) returns 10 without being converted.
                            ss = IS2Props_read_info(ExpDr, "Status_Controllers", "OnBoardRelays")
                            If InStr(ss, Chr(0)) Then
                                IS2Props_Get_Dev_Status = 10
                            Else
                                j_Status_Strng = ""
                                j_Status_Strng = Hex2Bin(ss)
                                ' The last three characters are rotated left by one, so abc
                                ' becomes bca, and the character at position Key is returned as
                                ' the state. Key 1 therefore reads the middle one of the original
                                ' three.
                                j_Status_Strng = Right(j_Status_Strng, 3)
                                ss = Left(j_Status_Strng, 1)
                                ss = Mid(j_Status_Strng, 2, 2) & ss
                                j_Status_Strng = ss
                                If ss <> "" AndAlso Asc(ss) Then
                                    IS2Props_Get_Dev_Status = CShort(Mid(j_Status_Strng, Key, 1))
                                Else
                                    IS2Props_Get_Dev_Status = 10
                                End If
                            End If
                        Else
                            ' Off-board points are packed four to a character. Character 1 + (Key
                            ' - 1) \ 4 holds the point, and point 1 of each group is the rightmost
                            ' of its four binary digits. For example, Key 6 reads character 2 and,
                            ' because 6 Mod 4 is 2, position 3 of its four digits.
                            cdr = 1 + (Key - 1) \ 4
                            ExpDr = gRemotePath & "\Drivers\" & CStr(Val("0" & n)) & "\Status\controller" & Right("000" & FileLine, 3)
                            mq = IS2Props_read_info(ExpDr, "Status_Controllers", "OffBoardRelays")
                            mq = Mid(mq, cdr, 1)
                            If mq <> "" AndAlso Asc(mq) Then
                                mq = Right("0000" & Hex2Bin(mq), 4)
                                cdr = Key Mod 4
                                If cdr = 0 Then cdr = 4
                                IS2Props_Get_Dev_Status = CShort(Val("0" & Mid(mq, 5 - cdr, 1)))
                            Else
                                IS2Props_Get_Dev_Status = 10
                            End If
                        End If
                    Case "I"
                        ' Monitor points use the same four-per-character packing, read from the
                        ' MonitorPoints key.
                        cdr = 1 + (Key - 1) \ 4
                        ExpDr = gRemotePath & "\Drivers\" & CStr(Val("0" & n)) & "\Status\controller" & Right("000" & FileLine, 3)
                        mq = IS2Props_read_info(ExpDr, "Status_Controllers", "MonitorPoints")
                        mq = Mid(mq, cdr, 1)
                        If mq <> "" AndAlso Asc(mq) > 0 Then
                            mq = Right("0000" & Hex2Bin(mq), 4)
                            cdr = Key Mod 4
                            If cdr = 0 Then cdr = 4
                            IS2Props_Get_Dev_Status = CShort(Val("0" & Mid(mq, 5 - cdr, 1)))
                        Else
                            IS2Props_Get_Dev_Status = 10
                        End If
                End Select
            Case 17000
                Select Case Controller
                    Case "O"
                        Point_Num = CShort(Sub_Ctrl + Val(Mid(adr, j + 2)))
                        Line_Num = (Point_Num - 1) \ 40
                        Status_Ind.Value = IS2Props_Get_Sub_Status(Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & FileLine) & "." & 32 + Line_Num)
                        Line_Num = Point_Num - 40 * Line_Num
                        Select Case Mid(Status_Ind.Value, Line_Num, 1)
                            Case "O"
                                IS2Props_Get_Dev_Status = 0
                            Case "P"
                                IS2Props_Get_Dev_Status = 1
                            Case "S"
                                IS2Props_Get_Dev_Status = 1
                            Case Else
                                IS2Props_Get_Dev_Status = 10
                        End Select
                End Select
            Case 18000
                ' The point number is whatever follows the first occurrence of the letter in the
                ' address, and points are grouped 16 to a line, so point 20 is position 4 of group
                ' 2.
                j = InStr(adr, Controller)
                Point_Num = CShort(Mid(adr, j + 1))
                l = (Point_Num - 1) \ 16 + 1
                Point_Num = Point_Num + (-16 * (l - 1))
                ' For R the state starts at 0 and becomes 50 plus the digit after ~ on sub_status
                ' line Key + 15, but only when that line also contains a K.
                If Controller = "R" Then
                    IS2Props_Get_Dev_Status = 0
                    Status_Ind.Value = IS2Props_Get_Sub_Status(Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & FileLine) & "." & Key + 15)
                    j = InStr(Status_Ind.Value, "K")
                    If j Then
                        j = InStr(Status_Ind.Value, "~")
                        If j Then
                            ss = Mid(Status_Ind.Value, j + 1, 1)
                            IS2Props_Get_Dev_Status = CShort(Val(ss) + 50)
                        End If
                    End If
                Else
                    Status_Ind.Value = IS2Props_Get_Sub_Status(Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & FileLine) & "." & l)
                    ' The 16 state characters start two places after the letter on that line. 0
                    ' and 1 pass through, C to H give 2, A gives 11, and anything else gives 10.
                    j = InStr(Status_Ind.Value, Controller)
                    'j_Status_Strng = String of Status Indicators for a card reader'
                    j_Status_Strng = Mid(Status_Ind.Value, j + 2, 16)
                    Device_Val = Mid(j_Status_Strng, Point_Num, 1)
                    Select Case Device_Val
                        Case "0"
                            IS2Props_Get_Dev_Status = 0
                        Case "1"
                            IS2Props_Get_Dev_Status = 1
                        Case "C", "D", "E", "F", "G", "H"
                            IS2Props_Get_Dev_Status = 2
                        Case "A"
                            IS2Props_Get_Dev_Status = 11
                        Case "B"
                            IS2Props_Get_Dev_Status = 10

                        Case Else
                            IS2Props_Get_Dev_Status = 10

                    End Select
                End If
            Case Else
                ' Other controller types keep one sub_status line per sub-controller, and
                ' characters 10 and 11 of that line are read as a number. 0 and 3 return 10, and a
                ' number outside 0 to 3 leaves the default result of 0.
                Status_Ind.Value = IS2Props_Get_Sub_Status(Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & FileLine) & "." & Sub_Ctrl)
                Select Case Val(Mid(Status_Ind.Value, 10, 2))
                    Case 0
                        IS2Props_Get_Dev_Status = 10
                    Case 1, 2
                        If Controller = "R" Then
                            ' R reads the Key-th character after R- and adds 30. Other letters
                            ' read the Key-th character after the letter and its dash: A to H map
                            ' to 100 to 107 through their character codes plus 35, and digits pass
                            ' through as numbers.
                            IS2Props_Get_Dev_Status = CShort(30 + Val(Mid(Status_Ind.Value, InStr(Status_Ind.Value, " " & Controller & "-") + 2 + Key, 1)))
                        Else
                            RelaySt.Value = Mid(Status_Ind.Value, InStr(Status_Ind.Value, Controller & "-") + 1 + Key, 1)
                            Select Case RelaySt.Value
                                Case "A", "B", "C", "D", "E", "F", "G", "H"
                                    IS2Props_Get_Dev_Status = CShort(Asc(RelaySt.Value) + 35)
                                Case Else
                                    IS2Props_Get_Dev_Status = CShort(Val(RelaySt.Value))
                            End Select
                        End If
                    Case 3
                        IS2Props_Get_Dev_Status = 10
                End Select
        End Select
        Exit Function
ErrProc:
        Resume Next
    End Function


    ''' <summary>
    ''' Takes exactly three dot-separated parts, namely driver, controller and line, and returns key
    ''' sub_status&lt;line&gt; of section Status_Controllers in that controller's status file. Any
    ''' other number of parts, or a missing key, gives "0". For example, 1.2.33 reads sub_status33
    ''' from gRemotePath\Drivers\1\Status\Controller002.
    ''' </summary>
    Public Function IS2Props_Get_Sub_Status(ByVal adr As String) As String
        Dim a() As String
        Dim dr As String
        Dim fline As Short
        ' Get Device Sub_Status Begin '
        ' This Function will Open the Device Status File Locate the Device Information
        ' and Return the Sub- Status Value
        IS2Props_Get_Sub_Status = "0"
        a = Split(adr, ".")
        dr = ""
        If UBound(a) = 2 Then
            dr = a(1)
            fline = Val("0" & a(2))
        Else
            Exit Function
        End If
        Dim I_Filename As String = gRemotePath & "\Drivers\" & a(0) & "\Status\Controller" & Right("000" & dr, 3)
        IS2Props_Get_Sub_Status = IS2Props_read_info(I_Filename, "Status_Controllers", "sub_status" & CStr(fline))
        If IS2Props_Get_Sub_Status = "" Then IS2Props_Get_Sub_Status = "0"
    End Function

    ''' <summary>
    ''' Reads DT_Info for controller a(1) of driver a(0) and splits it on runs of three spaces. The
    ''' third field, taken as a number, becomes Status, the first Date and the second Time, and at
    ''' least four fields are needed. An address with no dot returns an empty string, and too few
    ''' fields give Status 0 alone. IS2Props_XML_Str passes this text through for ~controller_status
    ''' because it contains status.
    ''' </summary>
    Public Function IS2Props_Get_Controller_Status(ByVal adr As String) As String
        ' Get Controller Status Begin '
        Dim s As String
        Dim j As String
        Dim a() As String
        IS2Props_Get_Controller_Status = ""
        s = ""
        a = Split(adr, ".")
        If UBound(a) > 0 Then
            j = gRemotePath & "\Drivers\" & a(0) & "\Status\Controller" & Right("000" & a(1), 3)
            s = IS2Props_read_info(j, "Status_Controllers", "DT_Info")

            a = Split(s, "   ")
            If UBound(a) >= 3 Then

                s = "<Status>" & CStr(Val("0" & a(2))) & "</Status>"
                s = s & "<Date>" & a(0) & "</Date>"
                s = s & "<Time>" & a(1) & "</Time>"
            Else
                s = "<Status>0</Status>"
            End If

            IS2Props_Get_Controller_Status = s

        End If

    End Function

    ' Lets the forms process their messages. A process with no display (a service) has no forms to
    ' pump, and there DoEvents throws, so the call does nothing.
    Public Sub IS2Props_DoEvents()
        ' Only TypeInitializationException is caught, so any other exception from DoEvents still
        ' reaches the caller.
        Try
            System.Windows.Forms.Application.DoEvents()
        Catch ex As TypeInitializationException
        End Try
    End Sub

    ''' <summary>
    ''' Waits WaitTime seconds while letting forms process their messages, timing itself with Timer,
    ''' the number of seconds since midnight.
    ''' </summary>
    Public Function IS2Props_Wait(ByVal WaitTime As Double)
        Dim Start As Double
        Start = Timer
        Do While Timer < Start + WaitTime
            ' Timer restarts at midnight, so a target such as 86390 + 10 would never be reached.
            ' Leaving once Timer passes 86395 or reads 0 ends the wait early instead of looping
            ' on.
            If Timer > 86395 Or Timer = 0 Then Exit Do
            System.Windows.Forms.Application.DoEvents()
        Loop

    End Function

    ''' <summary>
    ''' Manages the Profiles table as a set of numbered slots, where a row with an empty description
    ''' is free. fd picks the action, and v supplies the name, the PID or an old%new pair. new,
    ''' nextpid and rename claim the first free slot in PID order when they need one, delete frees a
    ''' slot by blanking its description, and pid and description each read one field. Results are
    ''' PIDs or descriptions as text, and errors resume at the next statement.
    ''' </summary>
    Public Function IS2Props_Lookup_Profile(ByVal fd As String, ByVal v As String) As String
        Dim dbtmp_rs As ADODB.Recordset
        Dim profile1 As String
        Dim profile2 As String
        Dim pntr As Short
        On Error GoTo ErrProc
        IS2Props_Lookup_Profile = ""
        dbtmp_rs = New ADODB.Recordset

        dbtmp_rs.ActiveConnection = DB_Access
        dbtmp_rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        dbtmp_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        dbtmp_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        Select Case LCase(fd)
            ' new returns the PID of the row already named v, or else of the first free slot after
            ' naming it v. The name is stored exactly as given.
            Case "new"
                ' A keyset cursor lets the row be edited and saved with Update.
                dbtmp_rs.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
                dbtmp_rs.Open(IS2Props_TSQL("select * from Profiles where description = '" & Replace(v, "'", "''") & "'"))
                If dbtmp_rs.EOF Then
                    dbtmp_rs.Close()
                    dbtmp_rs.Open(IS2Props_TSQL("select * from Profiles order by PID"))
                    gbl_errnum = 0
                    Do Until dbtmp_rs.EOF
                        If db_err_proc() Then Exit Function
                        If "" & dbtmp_rs.Fields("description").Value = "" Then
                            dbtmp_rs.Fields("description").Value = v
                            dbtmp_rs.Update()
                            Exit Do
                        Else
                            dbtmp_rs.MoveNext()
                        End If
                    Loop
                End If
                IS2Props_Lookup_Profile = CStr(Val("0" & dbtmp_rs.Fields("PID").Value))
                dbtmp_rs.Close()
                Exit Function

            ' delete blanks the description of the row named v and returns an empty string.
            Case "delete"
                dbtmp_rs.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
                dbtmp_rs.Open(IS2Props_TSQL("select * from Profiles where description = '" & Replace(v, "'", "''") & "'"))
                If Not dbtmp_rs.EOF Then
                    dbtmp_rs.Fields("description").Value = ""
                    dbtmp_rs.Update()
                End If
                dbtmp_rs.Close()
                Exit Function

            ' rename takes old%new, upper-cased. When new is already taken, its PID is returned
            ' and old is freed. Otherwise old is renamed to new, and when old does not exist
            ' either, new claims the first free slot.
            Case "rename"

                pntr = 0
                pntr = InStr(v, "%")
                If pntr <> 0 Then
                    profile1 = UCase(Left(v, pntr - 1))
                    profile2 = UCase(Mid(v, pntr + 1))
                    dbtmp_rs.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
                    dbtmp_rs.Open(IS2Props_TSQL("select * from [Profiles] where description = '" & Replace(profile2, "'", "''") & "'"))
                    If Not dbtmp_rs.EOF Then
                        IS2Props_Lookup_Profile = CStr(Val("0" & dbtmp_rs.Fields("PID").Value))
                        dbtmp_rs.Close()
                        dbtmp_rs.Open(IS2Props_TSQL("select * from Profiles where description = '" & Replace(profile1, "'", "''") & "'"))
                        If Not dbtmp_rs.EOF Then
                            dbtmp_rs.Fields("description").Value = ""
                            dbtmp_rs.Update()
                        End If
                    Else
                        dbtmp_rs.Close()
                        dbtmp_rs.Open(IS2Props_TSQL("select * from [Profiles] where description = '" & Replace(profile1, "'", "''") & "'"))
                        If Not dbtmp_rs.EOF Then
                            dbtmp_rs.Fields("description").Value = profile2
                            dbtmp_rs.Update()
                            IS2Props_Lookup_Profile = CStr(Val("0" & dbtmp_rs.Fields("PID").Value))
                        Else
                            dbtmp_rs.Close()
                            dbtmp_rs.Open(IS2Props_TSQL("select * from Profiles order by PID"))
                            gbl_errnum = 0
                            Do Until dbtmp_rs.EOF
                                If db_err_proc() Then Exit Function
                                If "" & dbtmp_rs.Fields("description").Value = "" Then
                                    dbtmp_rs.Fields("description").Value = profile2
                                    dbtmp_rs.Update()
                                    IS2Props_Lookup_Profile = CStr(Val("0" & dbtmp_rs.Fields("PID").Value))
                                    Exit Do
                                Else
                                    dbtmp_rs.MoveNext()
                                End If
                            Loop
                        End If
                    End If
                    dbtmp_rs.Close()
                    Exit Function
                End If

            ' nextpid claims the first free slot for v and returns its PID; when no slot is free
            ' it returns an empty string.
            Case "nextpid"
                dbtmp_rs.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
                dbtmp_rs.Open(IS2Props_TSQL("select * from [Profiles] order by PID"))
                gbl_errnum = 0
                Do Until dbtmp_rs.EOF
                    If db_err_proc() Then Exit Function
                    If "" & dbtmp_rs.Fields("description").Value = "" Then
                        IS2Props_Lookup_Profile = CStr(dbtmp_rs.Fields("PID").Value)
                        dbtmp_rs.Fields("description").Value = v
                        dbtmp_rs.Update()
                        Exit Do
                    End If
                    dbtmp_rs.MoveNext()
                Loop
                dbtmp_rs.Close()
                Exit Function

            Case "pid"
                ' pid searches with v upper-cased, which matches the upper-case names that rename
                ' stores, and fd itself becomes the selected column.
                dbtmp_rs.Open(IS2Props_TSQL("select " & fd & " from [Profiles] where description = '" & Replace(UCase(v), "'", "''") & "'"))
            Case "description"
                dbtmp_rs.Open(IS2Props_TSQL("select " & fd & " from [Profiles] where PID = " & Val(v)))
        End Select
        If Not dbtmp_rs.EOF Then
            IS2Props_Lookup_Profile = "" & dbtmp_rs.Fields(fd).Value
        End If
        dbtmp_rs.Close()
        Exit Function
ErrProc:
        Resume Next
    End Function

    ''' <summary>
    ''' Treats Key as a bit mask of profiles, with profile n on bit n - 1, and reports whether the
    ''' given PID, or gProfile_ID when PID is 0, is in it. For example, Key 5, binary 101, passes
    ''' profiles 1 and 3 and fails profile 2. Key 0 or -1 passes every profile.
    ''' </summary>
    Public Function IS2Props_Profile_Check(ByVal Key As Double, Optional ByVal PID As Short = 0) As Boolean
        IS2Props_Profile_Check = False
        If Key = -1 Or Key = 0 Then
            IS2Props_Profile_Check = True
        Else
            If PID > 0 Then
                If (CLng(Key) And CLng(2 ^ (PID - 1))) > 0 Then IS2Props_Profile_Check = True Else IS2Props_Profile_Check = False
            Else
                If (CLng(Key) And CLng(2 ^ (gProfile_ID - 1))) > 0 Then IS2Props_Profile_Check = True Else IS2Props_Profile_Check = False
            End If
        End If
        ' When no PID is given and the profile file is admin.prx, every key passes, whatever the
        ' bit test gave.
        If PID = 0 And LCase(gPro_File) = "admin.prx" Then IS2Props_Profile_Check = True
    End Function

    ''' <summary>
    ''' Returns the description for ID from table TBL, choosing the connection by table:
    ''' TimeSchedule_Descriptions comes from DB_Access and the others from DB_Hardware. strID names
    ''' the ID column, and r is a region number except for Macro_Descriptions, where it is a
    ''' controller address. Devices ignores ID and looks up the address strID instead.
    ''' </summary>
    Public Function Desc_Lookup(ByVal r As String, ByVal ID As Double, ByVal TBL As String, ByVal strID As String) As String
        On Error Resume Next
        Dim dbtmp_rs As New ADODB.Recordset
        Dim Time_Scheduleodescription As String
        Desc_Lookup = ""

        dbtmp_rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        dbtmp_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        dbtmp_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        Time_Scheduleodescription = ""
        Select Case TBL
            Case "TimeSchedule_Descriptions"
                dbtmp_rs.ActiveConnection = DB_Access
                dbtmp_rs.Open(IS2Props_TSQL("select description from " & TBL & " where " & strID & " = " & ID & " and region_id = " & Val(r)))
            Case "ACRG_Descriptions", "Access Levels"
                dbtmp_rs.ActiveConnection = DB_Hardware
                dbtmp_rs.Open(IS2Props_TSQL("select description from " & TBL & " where " & strID & " = " & ID & " and region_id = " & Val(r)))
            Case "ACL_Descriptions"
                dbtmp_rs.ActiveConnection = DB_Hardware
                ' ACL_Descriptions first reads the level's Time_Schedule from ACL and appends it
                ' after three spaces, as in (Time Schedule = 2), to the description.
                dbtmp_rs.Open(IS2Props_TSQL("select Time_Schedule from ACL where " & strID & " = " & ID & " and region_id = " & Val(r)))
                If Not dbtmp_rs.EOF Then
                    Time_Scheduleodescription = "   (Time Schedule = " & dbtmp_rs.Fields(0).Value & ")"
                End If
                dbtmp_rs.Close()
                dbtmp_rs.Open(IS2Props_TSQL("select description from " & TBL & " where " & strID & " = " & ID & " and region_id = " & Val(r)))
            Case "Macro_Descriptions"
                dbtmp_rs.ActiveConnection = DB_Hardware
                dbtmp_rs.Open(IS2Props_TSQL("select description from " & TBL & " where " & strID & " = " & ID & " and controller_address = '" & Replace(r, "'", "''") & "'"))
            Case "Devices"
                dbtmp_rs.ActiveConnection = DB_Hardware
                dbtmp_rs.Open(IS2Props_TSQL("select description from " & TBL & " where address = '" & Replace(strID, "'", "''") & "'"))
        End Select
        If Not dbtmp_rs.EOF Then
            Desc_Lookup = "" & dbtmp_rs.Fields("description").Value & Time_Scheduleodescription
        End If
        dbtmp_rs.Close()

    End Function

	''' <summary>
	''' Records e in gbl_errnum for db_err_proc and the current Err description in gbl_errmsg. It
	''' appends m to IS2_Lib_Errors.log under gRemotePath when m is given and gDebug_Mode is 1 or
	''' more. Its own errors resume at the next statement, so it does not stop the caller.
	''' </summary>
	Public Sub SHOW_ERR(ByVal e As Integer, Optional ByVal m As String = "")
		'Depending on the value of Error_Flag, it takes different actions
		On Error Resume Next
		Dim dret As Short
		Dim s As String
		dret = 0
		gbl_errnum = e

        ' gbl_errmsg comes from the Err object, not from e, so it describes the last runtime error
        ' whatever number is passed in.
        gbl_errmsg = Err.Description & ""
        ' If extra message has been given, log it '
        If m <> "" And gDebug_Mode >= 1 Then
            ' FreeFile gives a file number not in use, and the log is opened for Append and closed
            ' again for each message, so each call adds one line.
            dret = FreeFile()
            FileOpen(dret, gRemotePath & "\IS2_Lib_Errors.log", OpenMode.Append)
            PrintLine(dret, m)
            FileClose(dret)
        End If
        Select Case Error_Flag
            Case 1 'RETRY/CANCEL
                s = " " & UCase(gbl_errmsg)
            Case 2
        End Select

    End Sub

    ''' <summary>
    ''' Formats dta for Write_Report: as a pipe-prefixed field when o is 0, and otherwise as an XML
    ''' element named fd. Because fd is ByRef, a ~status name is also changed to Status in the
    ''' caller's variable. For ~controller_status and ~sub-controller_status, dta already holds its
    ''' own elements, as IS2Props_Get_Controller_Status builds them, and it is passed through only
    ''' when it contains status in any case; otherwise nothing is added.
    ''' </summary>
    Public Function IS2Props_XML_Str(ByRef fd As String, ByVal dta As String, ByVal o As Short) As String
        Dim r As String
        IS2Props_XML_Str = ""
        r = dta
        If o = 0 Then
            r = Replace(r, "EOM", "_")

            ' With o = 0 the result is dta with "EOM" and "|" replaced by "_" and a leading "|".
            ' For example, "a|b" gives "|a_b".
            r = Replace(r, "|", "_")
            r = "|" & r
        Else
            Select Case (LCase(fd))
                Case "~status"
                    fd = "Status"
                    r = "<" & fd & ">" & dta & "</" & fd & ">"
                Case "~controller_status", "~sub-controller_status"
                    If InStr(LCase(dta), "status") Then r = dta Else r = ""
                Case Else
                    r = "<" & fd & ">" & dta & "</" & fd & ">"
            End Select
        End If

        IS2Props_XML_Str = r

    End Function

    ''' <summary>
    ''' Appends txt as an element named fd to Write_to_FileStr by calling IS2Props_XML_Str with o =
    ''' 1, so names starting with a tilde get the handling described there. Nothing is written to a
    ''' file, and the Double it returns is always 0.
    ''' </summary>
    Public Function Write_Report(ByVal ll As Double, ByVal tt As Double, ByVal rr As Double, ByVal bb As Double, ByVal txt As String, ByRef fd As String) As Double
        Write_to_FileStr = Write_to_FileStr & IS2Props_XML_Str(fd, txt, 1)
    End Function
End Module
