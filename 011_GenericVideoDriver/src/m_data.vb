Option Strict Off
Option Explicit On
Imports ADODB

Module m_data
    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal; for example
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
    ''' <summary>
    ''' Builds a numeric SQL literal from the leading digits of the value, skipping whitespace
    ''' wherever it appears and stopping at the first other character. For example " 12 3a4" gives
    ''' "123", and "-5" gives "0".
    ''' </summary>
    Private Function SqlNumber(ByVal value As String) As String
        Dim digits As String = ""
        For Each c As Char In value
            If Char.IsWhiteSpace(c) Then Continue For
            ' Exit For rather than Continue For, so everything after the first non-digit is
            ' dropped.
            If c < "0"c OrElse c > "9"c Then Exit For
            digits &= c
        Next
        ' An empty or non-numeric value becomes "0", so the query built from the result always has
        ' a number in it.
        If digits = "" Then digits = "0"
        Return digits
    End Function
    ''' <summary>
    ''' Finds the person whose card_number or card_number2 equals cn. It returns their name, at most
    ''' 50 characters, and leaves their id in PID. It returns "Not in Database" when no row matches.
    ''' It returns "" when cn has no leading numeric value or StandAlone_Mode is nonzero. For some
    ''' event codes it also updates the person's row and sends requests through DynScrn_Req.
    ''' </summary>
    Public Function R_Card(ByVal cn As String, ByVal fld As String, Optional ByVal evt As String = "", Optional ByVal dt As String = "") As String
        R_Card = ""
        ' In stand-alone mode the function returns "" at once and PID keeps whatever value it had
        ' before.
        If StandAlone_Mode = 0 Then
            On Error GoTo errHandle
            Dim rs As Recordset
            Dim trs As Recordset
            Dim rstring As String = ""
            Dim devaddr As String = ""
            Dim driveraddr As Short
            Dim deviceaddr As Short
            Dim name As String = ""
            Dim spcx As Short
            Dim fn As String = ""
            Dim ln As String = ""

            ' PID is cleared before any lookup, so a blank card or a card with no match leaves it
            ' 0.
            PID = 0
            ' Prefixing "0" makes an empty cn evaluate to 0 instead of failing: "" gives 0, "123"
            ' becomes "0123" and gives 123, and "abc" gives 0, which returns "".
            If Val("0" & cn) = 0 Then
                R_Card = ""
            Else
                Dim tai_id As Double = 0
                If Val("0" & cn) > 0 Then
                    rs = New Recordset
                    rs.ActiveConnection = DB_Access
                    rs.CursorType = CursorTypeEnum.adOpenDynamic
                    rs.LockType = LockTypeEnum.adLockOptimistic
                    rs.CursorLocation = CursorLocationEnum.adUseClient
                    ' Both card columns are matched. If several rows share the number, only the
                    ' first row returned is used.
                    rs.Open(IS2_Lib.TSQL("select id,first_name, last_name, card_number,card_number2,ai_id from PERSONNEL where card_number = " & SqlNumber(cn) & " or card_number2 = " & SqlNumber(cn)))
                    If rs.EOF = False Then
                        fn = "" & rs.Fields("first_name").Value
                        ln = "" & rs.Fields("last_name").Value
                        ' A space is added only when both parts are present. "Ann" with an empty
                        ' last name gives "Ann".
                        If fn <> "" And ln <> "" Then
                            name = fn & " " & ln
                        Else
                            name = fn & ln
                        End If
                        ' Semicolons are removed before the name is cut to 50 characters, so the
                        ' result never contains ";".
                        name = Replace(name, ";", "")
                        R_Card = Left(name, 50)
                        ' PID keeps the matched row's id for callers once the function returns.
                        PID = rs.Fields("ID").Value
                        ' Only the listed event codes record the reader (Padr) and, when dt is
                        ' given, last_used. dt is placed into the SQL unquoted, so the caller must
                        ' pass it already formatted as a literal the database accepts.
                        Select Case evt
                            Case "RO001", "RO002", "RO020", "RO021", "RO022", "RO023", "RO024", "RO025", "RO044", "RO045", "RO071", "RO074", "RO075"
                                DB_Access.Execute(IS2_Lib.TSQL("update Personnel set [last_reader] = '" & SqlText(Padr) & "' where id = " & PID))
                                If dt <> "" Then DB_Access.Execute(IS2_Lib.TSQL("update Personnel set [last_used] = " & dt & " where id = " & PID))
                                ' A subset of the codes above also sends disarm requests, built
                                ' from the person's ai_id and the current reader.
                                Select Case evt
                                    Case "RO001", "RO002", "RO024", "RO025", "RO074", "RO075"
                                        ' A null or zero ai_id skips the disarm step entirely.
                                        tai_id = Val("0" & rs.Fields("ai_id").Value)
                                        If tai_id > 0 Then
                                            trs = New Recordset
                                            trs.ActiveConnection = DB_Access
                                            trs.CursorType = CursorTypeEnum.adOpenDynamic
                                            trs.LockType = LockTypeEnum.adLockOptimistic
                                            trs.CursorLocation = CursorLocationEnum.adUseClient
                                            trs.Open(IS2_Lib.TSQL("select Controller_Address,Disarm_Areas from alarm_integration where AI_ID = " & tai_id & " and reader = '" & SqlText(Padr) & "'"))
                                            If trs.EOF = False Then
                                                devaddr = "" & trs.Fields("controller_address").Value
                                                ' controller_address is split at its first dot:
                                                ' "3.12" gives driveraddr 3 and deviceaddr 12. With
                                                ' no dot, InStr returns 0 and nothing is sent.
                                                spcx = InStr(devaddr, ".")
                                                If spcx Then
                                                    driveraddr = Val("0" & Left(devaddr, spcx - 1))
                                                    deviceaddr = Val("0" & Mid(devaddr, spcx + 1))
                                                    rstring = "" & trs.Fields("disarm_areas").Value
                                                    If rstring <> "" Then
                                                        ' disarm_areas is read from its last character
                                                        ' backwards, so area 1 is the rightmost character.
                                                        ' For "0101", areas 1 and 3 are sent and areas 2 and
                                                        ' 4 are not.
                                                        For spcx = 1 To Len(rstring)
                                                            If Mid(rstring, Len(rstring) - (spcx - 1), 1) = "1" Then
                                                                ' With driver 3, device 12 and area 3, the request
                                                                ' goes to RemotePath\Drivers\3 with the text "001
                                                                ' 012 !O03,". The device is padded to three digits
                                                                ' and the area to two.
                                                                DynScrn_Req(RemotePath & "\Drivers\" & driveraddr, "001 " & Right("000" & deviceaddr, 3) & " !O" & Right("00" & spcx, 2) & ",")
                                                            End If
                                                        Next spcx
                                                    End If
                                                End If
                                            End If
                                            ' trs is opened and closed only inside the ai_id
                                            ' branch, so it is never closed without having been
                                            ' opened.
                                            trs.Close()
                                        End If
                                End Select
                        End Select
                    Else
                        R_Card = "Not in Database"
                        PID = 0
                    End If
                    rs.Close()
                Else
                    R_Card = "Not in Database"
                    PID = 0
                End If
            End If
        End If
        ' Exit Function keeps the normal path from falling into the error handler.
        Exit Function
errHandle:
        ' errName is not set in this function, so the message carries whatever value errName
        ' already holds. Resume Next continues after the failing statement, so later steps still
        ' run and any further error is reported the same way.
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Returns the region_id whose address equals adr in DB_Hardware, or 0 when there is none.
    ''' Unlike its neighbours it ignores StandAlone_Mode and has no error handler, so database
    ''' errors reach the caller.
    ''' </summary>
    Public Function Region_Return(ByVal adr As String) As Integer
        Dim rs As Recordset
        Region_Return = 0
        rs = New Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenDynamic
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        rs.Open(IS2_Lib.TSQL("select region_id from regions where address = '" & SqlText(adr) & "'"))
        If rs.EOF = False Then
            Region_Return = rs.Fields("region_id").Value
            rs.Close()
        Else
            rs.Close()
        End If
    End Function
    ''' <summary>
    ''' Returns the region column of the PERSONNEL row with id CrdID. It returns 0 when there is no
    ''' row, in stand-alone mode, or when any step fails, because Resume Next leaves the initial 0
    ''' in place.
    ''' </summary>
    Public Function r_Region(ByVal CrdID As Double) As Short
        On Error Resume Next
        r_Region = 0
        If StandAlone_Mode = 0 Then
            Dim rs As Recordset
            rs = New Recordset
            rs.ActiveConnection = DB_Access
            rs.CursorType = CursorTypeEnum.adOpenDynamic
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select region from PERSONNEL where id = " & CrdID & ""))
            If rs.EOF = False Then
                r_Region = rs.Fields("region").Value
            Else
                r_Region = 0
            End If
            rs.Close()
        End If
    End Function
    ''' <summary>
    ''' Returns the value of column fld for the person holding card cn on either card column, or ""
    ''' otherwise. fld serves both as the select list and as the field to read, so it must name a
    ''' single column.
    ''' </summary>
    Public Function r_card2(ByVal cn As String, ByVal fld As String) As String
        On Error Resume Next
        Dim rs As Recordset
        Dim tai_id As Double = 0
        r_card2 = ""
        If StandAlone_Mode = 0 Then
            If Val("0" & cn) = 0 Then
                r_card2 = ""
            Else
                If cn <> "" Then
                    rs = New Recordset
                    rs.ActiveConnection = DB_Access
                    rs.CursorType = CursorTypeEnum.adOpenDynamic
                    rs.LockType = LockTypeEnum.adLockOptimistic
                    rs.CursorLocation = CursorLocationEnum.adUseClient
                    rs.Open(IS2_Lib.TSQL("select " & fld & " from PERSONNEL where card_number = " & SqlNumber(cn) & " or card_number2 = " & SqlNumber(cn) & ""))
                    If rs.EOF = False Then
                        If Val("0" & cn) > 0 Then
                            r_card2 = "" & rs.Fields(fld).Value
                        Else
                            r_card2 = ""
                        End If
                    Else
                        r_card2 = ""
                    End If
                    rs.Close()
                Else
                    r_card2 = ""
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the description of time schedule tz within region r, or "" when there is no row, in
    ''' stand-alone mode, or on error.
    ''' </summary>
    Public Function r_timesched(ByVal tz As Short, ByVal r As Short) As String
        On Error Resume Next
        Dim rs As Recordset
        r_timesched = ""
        If StandAlone_Mode = 0 Then
            rs = New Recordset
            rs.ActiveConnection = DB_Access
            r_timesched = ""
            rs.CursorType = CursorTypeEnum.adOpenDynamic
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select description from TimeSchedule_Descriptions where timeschedule_id = " & tz & " and region_id = " & r))
            If rs.EOF = False Then
                r_timesched = "" & rs.Fields("description").Value
            End If
            rs.Close()
        End If
    End Function
    ''' <summary>
    ''' Reads column fd from table tbl for macro am at controller address gt, matched exactly as
    ''' passed, so gt must be the full address.
    ''' </summary>
    Public Function r_Macro(ByVal fd As String, ByVal tbl As String, ByVal gt As String, ByVal am As Short) As String
        On Error Resume Next
        Dim rs As Recordset
        r_Macro = ""
        If StandAlone_Mode = 0 Then
            rs = New Recordset
            rs.ActiveConnection = DB_Hardware
            r_Macro = ""
            rs.CursorType = CursorTypeEnum.adOpenDynamic
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select " & fd & " from " & tbl & " where macro_id = " & am & " and controller_address = '" & SqlText(gt) & "'"))
            If rs.EOF = False Then
                r_Macro = "" & rs.Fields(fd).Value
            End If
            rs.Close()
        End If
    End Function
    ''' <summary>
    ''' Unlike r_Macro, the address is built as Driver_ID, a dot, then gt, so gt holds only the part
    ''' after the dot. gt "12" matches "&lt;Driver_ID&gt;.12".
    ''' </summary>
    Public Function r_trigger(ByVal gt As String, ByVal am As Short) As String
        On Error Resume Next
        Dim rs As Recordset
        r_trigger = ""
        If StandAlone_Mode = 0 Then
            rs = New Recordset
            rs.ActiveConnection = DB_Hardware
            r_trigger = ""
            rs.CursorType = CursorTypeEnum.adOpenDynamic
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select description from triggers where trigger_id = " & am & " and controller_address = '" & Driver_ID & "." & SqlText(gt) & "'"))
            If rs.EOF = False Then
                r_trigger = "" & rs.Fields("description").Value
            End If
            rs.Close()
        End If
    End Function
    ''' <summary>
    ''' Returns column fd of the controllers row whose address is adr. Because fd is placed in the
    ''' select list, it must be an existing column of controllers. Errors, stand-alone mode and a
    ''' missing row all give "".
    ''' </summary>
    Public Function GetControllerField(ByVal fd As String, ByVal adr As String) As String
        On Error Resume Next
        Dim rs As Recordset
        GetControllerField = ""
        If StandAlone_Mode = 0 Then
            rs = New Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = CursorTypeEnum.adOpenDynamic
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select address," & fd & " from controllers where address = '" & SqlText(adr) & "'"))
            If rs.EOF = False Then
                GetControllerField = "" & rs.Fields(fd).Value
            Else
                GetControllerField = ""
            End If
            rs.Close()
        Else
        End If
    End Function
    ''' <summary>
    ''' Same lookup as GetControllerField, but against sub_controllers.
    ''' </summary>
    Public Function r_Sub(ByVal fd As String, ByVal adr As String) As String
        On Error Resume Next
        Dim rs As Recordset
        r_Sub = ""
        If StandAlone_Mode = 0 Then
            rs = New Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = CursorTypeEnum.adOpenDynamic
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select address," & fd & " from sub_controllers where address = '" & SqlText(adr) & "'"))
            If rs.EOF = False Then
                r_Sub = "" & rs.Fields(fd).Value
            Else
                r_Sub = ""
            End If
            rs.Close()
        Else
        End If
    End Function
    ''' <summary>
    ''' Returns the description of area am, using the same Driver_ID-prefixed address as r_trigger.
    ''' </summary>
    Public Function r_area(ByVal gt As String, ByVal am As Short) As String
        On Error Resume Next
        Dim rs As Recordset
        r_area = ""
        If StandAlone_Mode = 0 Then
            rs = New Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = CursorTypeEnum.adOpenDynamic
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select description from area_control where area_number = " & am & " and controller_address = '" & Driver_ID & "." & SqlText(gt) & "'"))
            If rs.EOF = False Then
                r_area = "" & rs.Fields("description").Value
            Else
                r_area = ""
            End If
            rs.Close()
        End If
    End Function
    ''' <summary>
    ''' Returns column fld of the first EVENT_Descriptions row for event id en. An empty result is
    ''' replaced according to the field name. In stand-alone mode it returns "" without any
    ''' defaulting.
    ''' </summary>
    Public Function r_event_desc(ByVal en As String, ByVal fld As String) As String
        Dim rs As Recordset
        r_event_desc = ""
        If StandAlone_Mode = 0 Then
            On Error Resume Next
            rs = New Recordset
            rs.ActiveConnection = DB_Access
            rs.CursorType = CursorTypeEnum.adOpenDynamic
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select top 1 " & fld & " from EVENT_Descriptions where event_id = '" & SqlText(en) & "'"))
            If rs.EOF = False Then
                r_event_desc = "" & rs.Fields(fld).Value
            Else
                r_event_desc = ""
            End If
            rs.Close()
            ' Comparing in lower case means "RouteID" and "routeid" both receive the "0" default.
            Select Case LCase(fld)
                Case "routeid"
                    If r_event_desc = "" Then
                        r_event_desc = "0"
                    End If
                ' These two fields keep an empty result as "".
                Case "email", "alarm_message"

                ' Every other field falls back to "999" when empty or missing.
                Case Else
                    If r_event_desc = "" Then
                        r_event_desc = "999"
                    End If
            End Select
        End If
    End Function
    ''' <summary>
    ''' Builds a resource id from the event id. The two-letter prefix chooses a base and the numeric
    ''' value of the last three characters is added, so "RO012" gives 25000 + 12 = 25012. An
    ''' unlisted prefix leaves the base at 0, so only the three-digit number is passed to
    ''' Resource_Str.
    ''' </summary>
    Public Function res_event_desc(ByVal eid As String) As Object
        Dim res_id As Short
        Select Case Left(eid, 2)
            Case "AZ"
                res_id = 15000
            Case "CE"
                res_id = 16000
            Case "DO"
                res_id = 17000
            Case "HS"
                res_id = 18000
            Case "II"
                res_id = 19000
            Case "IO"
                res_id = 20000
            Case "MC"
                res_id = 21000
            Case "OO"
                res_id = 22000
            Case "PO"
                res_id = 23000
            Case "RI"
                res_id = 24000
            Case "RO"
                res_id = 25000
            Case "SA"
                res_id = 26000
            Case "SE"
                res_id = 27000
            Case "TC"
                res_id = 28000
            Case "TS"
                res_id = 29000
            Case "UC"
                res_id = 30000
            Case "PC"
                res_id = 31000
        End Select
        res_event_desc = IS2_Lib.Resource_Str(res_id + Val(Right(eid, 3)))
    End Function
    ''' <summary>
    ''' In database mode, reads column fld from table DB for address ga. In stand-alone mode it
    ''' reads only the controllers, drivers and devices tables through Read_Config, and any other
    ''' table gives "".
    ''' </summary>
    Public Function r_device(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String
        Dim rs As Recordset
        Dim tdb As String
        r_device = ""
        If StandAlone_Mode = 0 Then
            On Error GoTo errHandle
            rs = New Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = CursorTypeEnum.adOpenDynamic
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select " & fld & " from " & DB & " where address = '" & SqlText(ga) & "'"))
            If rs.EOF = False Then
                r_device = "" & rs.Fields(fld).Value
            End If
            rs.Close()
        Else
            Select Case LCase(DB)
                Case "controllers", "drivers", "devices"
                Case Else
                    Return r_device
            End Select
            ' Drops the last character of the table name to form the config section: DB "drivers"
            ' with ga "5" reads section "driver_5".
            tdb = Left(DB, Len(DB) - 1)
            r_device = Read_Config(tdb & "_" & ga, fld)
        End If
        Exit Function
errHandle:
        ' errName is set here so the report names this function. Resume Next then carries on after
        ' the failing statement.
        errName = "err_r_device"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Reads column fld from table DB for the row whose numeric driver_id matches ga. A ga without
    ''' leading digits queries driver_id 0. Stand-alone mode returns "".
    ''' </summary>
    Public Function r_driver(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String
        Dim rs As Recordset
        r_driver = ""
        If StandAlone_Mode = 0 Then
            On Error GoTo errHandle
            rs = New Recordset
            rs.ActiveConnection = DB_Hardware
            rs.CursorType = CursorTypeEnum.adOpenDynamic
            rs.LockType = LockTypeEnum.adLockOptimistic
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.Open(IS2_Lib.TSQL("select " & fld & " from " & DB & " where driver_id = " & SqlNumber(ga) & ""))
            If rs.EOF = False Then
                r_driver = "" & rs.Fields(fld).Value
            End If
            rs.Close()
        End If
        Exit Function
errHandle:
        errName = "err_r_driver"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Reads key fld from section ga of the INI-style file LocalPath\Data\&lt;DB&gt;.dat through
    ''' the Windows GetPrivateProfileString call. No database is involved, so this works in either
    ''' mode.
    ''' </summary>
    Public Function r_devicel(ByVal DB As String, ByRef ga As String, ByVal fld As String) As String
        Dim r As Short
        Dim buffer As String
        Dim pn As String
        r_devicel = ""
        buffer = ""
        pn = LocalPath & "\Data\" & DB & ".dat"
        ' The API copies the value into the 512-character buffer and returns the number of
        ' characters copied, so Left(buffer, r) removes the padding. A missing key returns 0 and
        ' gives "", and longer values are truncated to fit the buffer.
        buffer = Space(512)
        r = GetPrivateProfileString(ga, fld, "", buffer, Len(buffer), pn)
        r_devicel = Left(buffer, r)
    End Function
End Module
