''' <summary>
''' Settings, licence and shared state of the temperature-sensor service (the sibling services each
''' hold such a module).
''' </summary>
Module SystemBridge
    Structure Feature_Code
        ''' <summary>
        ''' Licensed sensor count; 0 (no licence) makes Process2 stop the driver.
        ''' </summary>
        Dim Temp_Sensor As Short
    End Structure
    Public Features As Feature_Code
    Public serial_num As String

    ''' <summary>
    ''' Late-bound library object, created in Start_Main.
    ''' </summary>
    Public IS2_Lib As Object
    Public Time_Reset() As Boolean
    Public Elevator_Reset() As Boolean
    Public Macro_Done() As Boolean
    Public Data_Error As Boolean
    Public Data_Error_Time As String
    Public Status_Timer As Short
    Public ComputerName As String
    Public Display_MCS As Boolean

    ''' <summary>
    ''' Single quotes become backticks, so the result cannot close a quoted SQL literal.
    ''' </summary>
    Public Function Clean_Str(ByVal m As String) As String
        Return Replace(m, "'", "`")
    End Function

    ''' <summary>
    ''' Reads the driver's own settings file, RemotePath\Drivers\27000.ini.
    ''' </summary>
    Public Function Read_Config(ByVal mKey As String, ByVal mField As String) As String
        Return IS2_Lib.read_info(RemotePath & "\Drivers\" & Driver_Num & ".ini", mKey, mField)
    End Function

    ''' <summary>
    ''' Reads the shared database specification, RemotePath\Drivers\12000.ini.
    ''' </summary>
    Public Function Read_Config2(ByVal mKey As String, ByVal mField As String) As String
        Return IS2_Lib.read_info(RemotePath & "\Drivers\12000.ini", mKey, mField)
    End Function

    ''' <summary>
    ''' The licence text is colon-separated: field 0 the serial number, field 1 the driver's device
    ''' count, used only when there are at least eight fields. Without a licence Temp_Sensor stays 0.
    ''' </summary>
    Public Sub Verify_License()
        On Error Resume Next
        Dim s_dat As String = IS2_Lib.Read_RKSN()
        If s_dat = "" Or InStr(s_dat, ":") <= 0 Then Exit Sub
        Dim tString() As String = Split(s_dat, ":")
        serial_num = tString(0)
        If UBound(tString) > 6 Then
            Features.Temp_Sensor = CShort(tString(1))
            Add_List("Temp Sensor License:  " & CStr(Features.Temp_Sensor))
        End If
    End Sub

    ''' <summary>
    ''' True when now falls inside an interval (HHmm, ends included) of time schedule t for today's
    ''' column, or the Holiday column on a day covered by a holiday.
    ''' </summary>
    Public Function Chk_Time(ByVal t As Short) As Boolean
        On Error GoTo err_Chk_Time
        Dim day As String = Now.DayOfWeek.ToString()
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = DB_Access
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(IS2_Lib.TSQL("select holiday_date,holiday_duration from holidays where holiday_duration > 0"))
        Do Until rs.EOF
            Dim first As Date = CDate(rs.Fields("holiday_date").Value).Date
            If Today >= first And Today < first.AddDays(Val("0" & rs.Fields("holiday_duration").Value)) Then day = "Holiday"
            rs.MoveNext()
        Loop
        rs.Close()
        Dim now_t As Integer = Val(Now.ToString("HHmm"))
        rs.Open(IS2_Lib.TSQL("select begin_time,end_time from timeschedules where timeschedule_id = " & t & " and " & day & " = 1"))
        Do Until rs.EOF
            If Val("0" & rs.Fields("begin_time").Value) <= now_t And now_t <= Val("0" & rs.Fields("end_time").Value) Then Chk_Time = True
            rs.MoveNext()
        Loop
        rs.Close()
        Exit Function
err_Chk_Time:
        errName = "err_Chk_Time"
        show_err(errName & ":  " & Err.Description)
    End Function

    ''' <summary>
    ''' Replaces the .alm files in RemotePath\info with one new R*.alm holding "I", which tells the
    ''' alarm screens to refresh.
    ''' </summary>
    Public Sub Alarm_Refresh_ALM()
        On Error Resume Next
        Kill(RemotePath & "\info\*.alm")
        Dim f As Short = FreeFile()
        FileOpen(f, RemotePath & "\info\R" & IS2_Lib.lastmod & ".alm", OpenMode.Output)
        PrintLine(f, "I")
        FileClose(f)
    End Sub
End Module
