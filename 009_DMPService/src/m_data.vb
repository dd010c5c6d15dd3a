Imports ADODB

''' <summary>
''' Database look-ups of the panel services (009, and 006 compiles this file too).
''' </summary>
Module m_data

    Public Function TSQL(ByVal SQL As String) As String
        ' Thin wrapper, so code in this module can call TSQL without naming the library.
        Return IS2_Lib.TSQL(SQL)
    End Function

    Public Function Region_Return(ByVal adr As String) As Short
        Return IS2_Lib.Region_Return(adr)
    End Function

    Private Function Open_Rs(ByVal cn As ADODB.Connection, ByVal sql As String) As ADODB.Recordset
        ' Each look-up opens a forward-only, client-side recordset that the caller must close.
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = cn
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        rs.Open(TSQL(sql))
        Return rs
    End Function

    ''' <summary>
    ''' Field fd of macro am of controller gt, or "" when there is none.
    ''' </summary>
    Public Function r_Macro(ByVal fd As String, ByVal tbl As String, ByVal gt As String, ByVal am As Short) As String
        On Error Resume Next
        ' In stand-alone mode, and when no macro row matches, the result stays "".
        r_Macro = ""
        If StandAlone_Mode = 0 Then
            Dim rs As ADODB.Recordset = Open_Rs(DB_Hardware, "select " & fd & " from " & tbl & " where macro_id = " & am & " and controller_address = '" & Replace(gt, "'", "''") & "'")
            ' Concatenating with "" turns a database null into an empty string.
            If rs.EOF = False Then r_Macro = "" & rs.Fields(fd).Value
            rs.Close()
        End If
    End Function

    ''' <summary>
    ''' Field fld of event en; a missing row gives "999" ("0" for RouteID).
    ''' </summary>
    Public Function r_event_desc(ByVal en As String, ByVal fld As String) As String
        r_event_desc = ""
        If StandAlone_Mode = 0 Then
            On Error Resume Next
            Dim rs As ADODB.Recordset = Open_Rs(DB_Access, "select " & fld & " from EVENT_Descriptions where event_id = '" & Replace(en, "'", "''") & "'")
            If rs.EOF = False Then r_event_desc = "" & rs.Fields(fld).Value
            rs.Close()
            ' An empty result from a missing row or a null field becomes "999", or "0" when the
            ' field is RouteID in any case. In stand-alone mode the result stays "".
            If r_event_desc = "" Then r_event_desc = IIf(LCase(fld) = "routeid", "0", "999")
        End If
    End Function

    ''' <summary>
    ''' The event's text from the library's string table: each two-letter prefix has its block.
    ''' </summary>
    Public Function res_event_desc(ByVal eid As String) As Object
        Dim prefixes() As String = {"AZ", "CE", "DO", "HS", "II", "IO", "MC", "OO", "PO", "RI", "RO", "SA", "SE", "TC", "TS", "UC", "PC"}
        Dim i As Integer = Array.IndexOf(prefixes, Left(eid, 2))
        ' Each prefix has a block of 1000 ids starting at 15000, so "PO001" (index 8) gives 23000
        ' + 1 = 23001. An unknown prefix uses base 0, so only the three-digit suffix is used.
        Dim baseId As Integer = IIf(i < 0, 0, 15000 + 1000 * i)
        Return IS2_Lib.Resource_Str(baseId + Val(Right(eid, 3)))
    End Function

    ''' <summary>
    ''' Field fld of the row at address ga in table DB; stand-alone mode reads the settings file.
    ''' </summary>
    Public Function r_device(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String
        r_device = ""
        If StandAlone_Mode = 0 Then
            On Error GoTo L2
            Dim rs As ADODB.Recordset = Open_Rs(DB_Hardware, "select " & fld & " from " & DB & " where address = '" & Replace(ga, "'", "''") & "'")
            If rs.EOF = False Then r_device = "" & rs.Fields(fld).Value
            rs.Close()
            Exit Function
        End If
        ' In stand-alone mode, only these three tables are read, from a config section named after
        ' the table without its last letter plus the address, for example "device_5.12.3". Any
        ' other table gives "".
        Select Case LCase(DB)
            Case "controllers", "drivers", "devices"
                r_device = Read_Config(Left(DB, Len(DB) - 1) & "_" & ga, fld)
        End Select
        Exit Function
L2:
        show_err("err_r_device:  " & Err.Description)
        Resume Next
    End Function

    Public Function r_driver(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String
        r_driver = ""
        If StandAlone_Mode = 0 Then
            On Error GoTo L0
            ' The address is read as a number, so an empty or non-numeric address matches
            ' driver_id 0.
            Dim rs As ADODB.Recordset = Open_Rs(DB_Hardware, "select " & fld & " from " & DB & " where driver_id = " & Val("0" & ga))
            If rs.EOF = False Then r_driver = "" & rs.Fields(fld).Value
            rs.Close()
        End If
        Exit Function
L0:
        show_err("err_r_driver:  " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Key fld of section ga in LocalPath\Data\&lt;DB&gt;.dat.
    ''' </summary>
    Public Function r_devicel(ByVal DB As String, ByRef ga As String, ByVal fld As String) As String
        Dim buffer As String = Space(512)
        ' The call returns how many characters it copied, so the buffer is cut to that length. A
        ' missing key gives "" and values are limited by the 512-character buffer.
        Dim length As Integer = GetPrivateProfileString(ga, fld, "", buffer, Len(buffer), LocalPath & "\Data\" & DB & ".dat")
        Return Left(buffer, length)
    End Function

    ''' <summary>
    ''' True when now lies in an interval of time schedule t for today's day column (Holiday on a
    ''' holiday).
    ''' </summary>
    Public Function Chk_Time(ByVal t As Short) As Boolean
        On Error GoTo L1
        ' The English day name, such as "Monday", is used as the column name in the schedule
        ' query.
        Dim day As String = WeekdayName(Weekday(Now), False, FirstDayOfWeek.Sunday)
        Dim rs As ADODB.Recordset = Open_Rs(DB_Access, "select holiday_date,holiday_duration from holidays where holiday_duration > 0")
        If rs Is Nothing Then Exit Function
        Do While Not rs.EOF
            Dim first As Date = CDate(rs.Fields("holiday_date").Value).Date
            ' A holiday that starts on 24 December and lasts 2 days covers 24 and 25 December. On
            ' those days the Holiday column is checked instead of the weekday.
            If Today >= first And Today < first.AddDays(CInt(rs.Fields("holiday_duration").Value)) Then day = "Holiday"
            rs.MoveNext()
        Loop
        rs.Close()
        ' The time becomes an HHmm number, so 14:05 is 1405 and is compared with both interval
        ' ends, inclusive.
        Dim hhmm As Integer = CInt(Now.ToString("HHmm"))
        rs = Open_Rs(DB_Access, "select * from timeschedules where timeschedule_id = " & t & " and " & day & " = 1 order by [interval]")
        If rs.State = ADODB.ObjectStateEnum.adStateClosed Then Exit Function
        Do While Not rs.EOF
            ' The result is True if any interval matches, and stays False when none does.
            If Val("0" & rs.Fields("begin_time").Value) <= hhmm And hhmm <= Val("0" & rs.Fields("end_time").Value) Then Chk_Time = True
            rs.MoveNext()
        Loop
        rs.Close()
        Exit Function
L1:
        show_err("err_Chk_Time:  " & Err.Description)
        Resume Next
    End Function
End Module
