''' <summary>
''' Looks up personnel, credential, event and hardware values through ADODB recordsets opened on the
''' two shared connections in m_cnr: DB_Access for personnel, credentials, schedules and events, and
''' DB_Hardware for regions, macros, triggers, areas and devices. A card arrives either as a
''' credential number or as "i" followed by a personnel id. r_CredID turns a credential number into
''' the personnel id, and r_CredNum turns an id back into a credential number. VIP and R_Card both
''' choose their path on whether the card text contains "i". R_Card also leaves PID, CNID and C1 in
''' m_cnr for later callers, and for listed event codes it updates the personnel row and sends
''' disarm requests to a driver folder. Lookups give 0 or an empty string when no row matches, and
''' errors resume at the next statement, some after being reported through show_err.
''' </summary>
Module m_data

    ''' <summary>
    ''' Returns the region column of the personnel row whose id is CrdID, or 0 when no such row
    ''' exists.
    ''' </summary>
    Function r_Region(ByVal CrdID As Double) As Short

        On Error Resume Next

        Dim rs As New ADODB.Recordset
        Dim ns As Short = 0

        rs.ActiveConnection = m_cnr.DB_Access
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.IS2_Lib.TSQL("select region from PERSONNEL where id = " & CrdID & ""))

        If rs.EOF = False Then
            ns = rs.Fields("region").Value
        Else
            ns = 0
        End If

        rs.Close()

        r_Region = ns

    End Function

    ''' <summary>
    ''' Returns True when the personnel row for the card has the flag bit tested below set in
    ''' user_flag. Empty, "0", "i0" and unmatched cards give False.
    ''' </summary>
    Function VIP(ByVal cn As String) As Boolean

        On Error GoTo err_VIP

        Dim crs As ADODB.Recordset
        Dim x As Double
        Dim desc As String = ""
        Dim tcn As String = ""
        Dim irid As String = ""
        Dim bc As String = ""
        Dim uf As String = ""


        VIP = False

        ' For the "i" form CNID is cleared here, whereas R_Card stores the bare id. Any "i" in the
        ' text selects this path, not only a leading one.
        If InStr(cn, "i") <> 0 Then
            m_cnr.CNID = ""
        Else
            m_cnr.CNID = cn
        End If

        ' These three values mean "no card", so the function returns False without querying.
        If cn <> "" And cn <> "0" And cn <> "i0" Then

            x = 0
            crs = New ADODB.Recordset

            crs.ActiveConnection = m_cnr.DB_Access
            crs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            crs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            crs.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            If InStr(cn, "i") <> 0 Then

                ' When the incoming personnel id equals AliasRID, the lookup uses AliasID instead.
                ' For example, with AliasRID 12 and AliasID 40, "i12" becomes "i40" and row 40 is
                ' read. The "0" prefix makes Val of an empty suffix 0, not an error.
                If m_cnr.AliasID > 0 And m_cnr.AliasRID > 0 Then
                    If m_cnr.AliasRID = Val("0" & Mid(cn, 2)) Then
                        cn = "i" & m_cnr.AliasID
                    End If
                End If

                crs.Open(OS.IS2_Lib.TSQL("select id,user_flag from PERSONNEL where id = " & Val(Mid(cn, 2))))

            Else
                ' An unknown credential number gives id 0 from r_CredID, so the query simply finds
                ' no row.
                crs.Open(OS.IS2_Lib.TSQL("select id,user_flag from PERSONNEL where id = " & r_CredID(cn)))
            End If

            If crs.EOF = False Then

                ' The binary text is padded with "000", its last three characters are kept, and
                ' the first of those is tested. A result of "1101" gives "101" and then "1", so
                ' True. A result of "11" gives "011" and then "0", so False.
                If Left(Right("000" & OS.IS2_Lib.mDec2Bin(Val("0" & crs.Fields("user_flag").Value)), 3), 1) = "1" Then
                    VIP = True
                End If

            End If

            crs.Close()

            crs = Nothing

            Exit Function

        End If

        Exit Function

' Any failure skips ahead with VIP still False unless it was already set.
err_VIP:
        Resume Next

    End Function

    ''' <summary>
    ''' Returns the person's display name cut to 50 characters, "Not in Database" when no personnel
    ''' row matches, or "" for an empty or "0" card. It also sets m_cnr.PID, CNID and C1 for later
    ''' use.
    ''' </summary>
    Function R_Card(ByVal cn As String, ByVal fld As String, Optional ByVal evt As String = "", Optional ByVal dt As String = "") As String

        On Error GoTo err_R_card
        Dim rs As ADODB.Recordset
        Dim x As Double
        Dim gid As Double
        Dim rs2 As ADODB.Recordset
        Dim pid As Double
        Dim param As String = ""
        Dim port As String = ""
        Dim rid As Short
        Dim i As Short
        Dim name As String = ""
        Dim pos As Short
        Dim disptime As String = ""
        Dim fn As String = ""
        Dim ln As String = ""

        m_cnr.PID = 0
        R_Card = ""

        If dt <> "" Then

            'This routine will format dt to "yyyy-mm-dd hh:nn:ss"
            'This is used when a SQL query is needed to find a date between 2 dates.
            'All the dates in the timeattendevents database should be in this format

            dt = Replace(dt, "'", "")

            ' Only a value with a space, no "-" or "/", and a date part of exactly 8 characters is
            ' rewritten. Any other value is kept as given.
            pos = InStr(dt, " ")

            If pos > 0 Then
                If InStr(dt, "-") > 0 Or InStr(dt, "/") > 0 Then
                    'new style date.. do not convert just use as is
                Else
                    If Len(Left(dt, pos - 1)) = 8 Then
                        ' A value of the form "yyyymmdd hh:nn:ss" gets dashes after the fourth and
                        ' sixth characters. Mid(dt, pos) keeps the space and the time part.
                        dt = Left(dt, 4) & "-" & Mid(dt, 5, 2) & "-" & Mid(dt, 7, 2) & Mid(dt, pos)
                    End If
                End If
            End If
        End If

        ' CNID holds the bare personnel id; cn keeps its "i", which picks the personnel-id lookup below.
        If InStr(cn, "i") <> 0 Then
            m_cnr.CNID = ""
            m_cnr.CNID = Mid(cn, 2)
        Else
            m_cnr.CNID = cn
        End If

        ' The same "no card" values as in VIP skip the lookup, leaving R_Card as "" and PID as 0.
        If cn <> "" And cn <> "0" And cn <> "i0" Then

            x = 0

            rs = New ADODB.Recordset

            rs.ActiveConnection = m_cnr.DB_Access
            rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            If InStr(cn, "i") <> 0 Then

                ' The alias substitution matches VIP's, so the name, PID and credential number
                ' below all come from the alias row.
                If m_cnr.AliasID > 0 And m_cnr.AliasRID > 0 Then
                    If m_cnr.AliasRID = Val("0" & Mid(cn, 2)) Then
                        cn = "i" & m_cnr.AliasID
                    End If
                End If

                rs.Open(OS.IS2_Lib.TSQL("select id,first_name, last_name, ai_id from PERSONNEL where id = " & Val(Mid(cn, 2))))

            Else
                rs.Open(OS.IS2_Lib.TSQL("select id,first_name, last_name, ai_id from PERSONNEL where id = " & r_CredID(cn)))
            End If

            If rs.EOF = False Then

                If InStr(cn, "i") <> 0 Then
                    ' CNID becomes the person's first credential (record_number 1), or the second
                    ' if the first is missing. It is "" if neither exists.
                    m_cnr.CNID = r_CredNum(Mid(cn, 2), 1)
                    If m_cnr.CNID = "" Then
                        m_cnr.CNID = r_CredNum(Mid(cn, 2), 2)
                    End If
                Else
                    m_cnr.CNID = cn
                End If

                ' Prefixing "" turns a Null field into an empty string, so the name concatenation
                ' cannot fail.
                fn = "" & rs.Fields("first_name").Value
                ln = "" & rs.Fields("last_name").Value

                ' The space is added only when both parts are present. Semicolons are then removed
                ' before the 50-character cut.
                If fn <> "" And ln <> "" Then
                    name = fn & " " & ln
                Else
                    name = fn & ln
                End If

                name = Replace(name, ";", "")

                R_Card = Left(name, 50)

                ' C1 keeps the card text after alias substitution, and PID keeps the matched
                ' personnel id. Both stay in m_cnr for later callers.
                m_cnr.C1 = cn

                m_cnr.PID = rs.Fields("ID").Value
                ' For these event codes the person's last_reader is set to the current reader
                ' address Padr and last_used to the normalised dt. Each is a separate update.
                Select Case evt
                    Case "RO001", "RO002", "RO020", "RO021", "RO024", "RO025", "RO044", "RO045", "RO071", "RO074", "RO075"

                        m_cnr.DB_Access.Execute(OS.IS2_Lib.TSQL("update Personnel set [last_reader] = '" & Replace(m_cnr.Padr, "'", "''") & "' where id = " & m_cnr.PID))
                        m_cnr.DB_Access.Execute(OS.IS2_Lib.TSQL("update Personnel set [last_used] = '" & dt & "' where id = " & m_cnr.PID))
                End Select

                ' For this subset of the codes above, a person with an ai_id greater than 0
                ' triggers the alarm_integration row for that group and the current reader.
                Select Case evt
                    Case "RO001", "RO002", "RO024", "RO025", "RO074", "RO075"
                        'Check for AUTOOCNTROLS
                        gid = Val("0" & rs.Fields("ai_id").Value)
                        If gid > 0 Then
                            rs2 = New ADODB.Recordset

                            rs2.ActiveConnection = m_cnr.DB_Access

                            rs2.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                            rs2.LockType = ADODB.LockTypeEnum.adLockOptimistic
                            rs2.CursorLocation = ADODB.CursorLocationEnum.adUseClient

                            rs2.Open(OS.IS2_Lib.TSQL("select Controller_Address,Disarm_Areas from alarm_integration where AI_ID = " & gid & " and reader = '" & Replace(m_cnr.Padr, "'", "''") & "'"))

                            If rs2.EOF = False Then
                                port = "" & rs2.Fields("controller_address").Value
                                ' controller_address is split at the first dot. "3.7" gives rid 3,
                                ' the driver folder, and i 7, the address in the command.
                                pos = InStr(port, ".")
                                If pos <> 0 Then
                                    rid = Val("0" & Left(port, pos - 1))
                                    i = Val("0" & Mid(port, pos + 1))
                                    param = "" & rs2.Fields("disarm_areas").Value
                                    If param <> "" Then
                                        ' pos is reused as the area counter once the dot position
                                        ' is no longer needed. disarm_areas is read from its last
                                        ' character backwards, so the rightmost character is area
                                        ' 1.
                                        For pos = 1 To Len(param)
                                            If Mid(param, Len(param) - (pos - 1), 1) = "1" Then
                                                ' For example, disarm_areas "0101" with rid 3 and i
                                                ' 7 sends "001 007 !O01," and "001 007 !O03," to
                                                ' RemotePath\Drivers\3, one request per "1".
                                                PEL.DynScrn_Req(m_cnr.RemotePath & "\Drivers\" & rid, "001 " & Right("000" & i, 3) & " !O" & Right("00" & pos, 2) & ",")
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            rs2.Close()

                            rs2 = Nothing
                        End If
                End Select

            Else
                ' A matched card format with no personnel row returns this text, and PID stays 0.
                R_Card = "Not in Database"
            End If

            rs.Close()

            rs = Nothing
            Exit Function

        End If

        Exit Function


' The error is reported with whatever errName m_cnr already holds, and execution continues at the
' next statement.
err_R_card:
        m_cnr.show_err(m_cnr.errName & ":  " & Err.Description)
        Resume Next

    End Function

    ''' <summary>
    ''' Returns region_id for an exact address match in the hardware regions table, or 0 when none
    ''' is found.
    ''' </summary>
    Function Region_Return(ByVal adr As String) As Integer

        On Error Resume Next

        Dim rs As New ADODB.Recordset

        Region_Return = 0

        rs.ActiveConnection = m_cnr.DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.IS2_Lib.TSQL("select region_id from regions where address = '" & Replace(adr, "'", "''") & "'"))

        If rs.EOF = False Then
            Region_Return = rs.Fields("region_id").Value
            rs.Close()
        Else
            rs.Close()
        End If

    End Function

    ''' <summary>
    ''' Maps a credential number to its record_id, the personnel id used by VIP, R_Card and r_card2.
    ''' Returns 0 when the number is unknown.
    ''' </summary>
    Function r_CredID(ByVal cn As String) As Double


        On Error GoTo err_cr

        Dim rs As New ADODB.Recordset
        Dim x As Double

        rs.ActiveConnection = m_cnr.DB_Access
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open("select record_id from credentials where credential_number = '" & Replace(cn, "'", "''") & "'")

        If rs.EOF = False Then

            x = rs.Fields("record_id").Value

        Else
            x = 0
        End If

        rs.Close()

        r_CredID = x

        Exit Function

err_cr:
        Resume Next
    End Function
    ''' <summary>
    ''' Returns column fld of the personnel row owning credential cn. A card whose leading numeric
    ''' value is 0, such as "ABC" or "0", returns "" without a query, while "12A" passes because
    ''' Val("012A") is 12.
    ''' </summary>
    Function r_card2(ByVal cn As String, ByVal fld As String) As String

        'This is a maintrans specific Function to retrieve info from the Personnel table of m_cnr.DB_Access
        'in the database environtment.  A conversion is done to the val(0 & cn) to allow the inclusion of
        'cards named specially intead of using numeric designation for card numbers.

        On Error Resume Next


        Dim crs As ADODB.Recordset
        Dim x As Double = 0


        If Val("0" & cn) = 0 Then

            r_card2 = ""
            Exit Function

        End If

        If cn <> "" Then

            crs = New ADODB.Recordset

            crs.ActiveConnection = m_cnr.DB_Access
            crs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            crs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            crs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' fld is placed directly into the select list, so it must be a valid Personnel column
            ' name.
            crs.Open(OS.IS2_Lib.TSQL("select " & fld & " from PERSONNEL where id = " & r_CredID(cn)))


            If crs.EOF = False Then

                If Val("0" & cn) > 0 Then
                    r_card2 = "" & crs.Fields(fld).Value
                Else
                    r_card2 = ""
                End If

            Else

                r_card2 = ""

            End If

            crs.Close()

        Else
            r_card2 = ""
        End If

    End Function

    ''' <summary>
    ''' Returns the description of time schedule tz in region r, or "" when that pair has no row.
    ''' </summary>
    Function r_timesched(ByVal tz As Short, ByVal r As Short) As String

        On Error Resume Next


        Dim rs As New ADODB.Recordset
        Dim x As String = ""

        rs.ActiveConnection = m_cnr.DB_Access
        r_timesched = ""
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.IS2_Lib.TSQL("select description from TimeSchedule_Descriptions where timeschedule_id = " & tz & " and region_id = " & r))


        If rs.EOF = False Then

            r_timesched = rs.Fields("description").Value

        End If

        rs.Close()
    End Function

    ''' <summary>
    ''' Reads column fd from table tbl for macro am at controller address gt, returning "" when no
    ''' row or a Null value is found.
    ''' </summary>
    Function r_Macro(ByVal fd As String, ByVal tbl As String, ByVal gt As String, ByVal am As Short) As String

        On Error Resume Next

        Dim rs As New ADODB.Recordset

        rs.ActiveConnection = m_cnr.DB_Hardware
        r_Macro = ""
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.IS2_Lib.TSQL("select " & fd & " from " & tbl & " where macro_id = " & am & " and controller_address = '" & Replace(gt, "'", "''") & "'"))

        If rs.EOF = False Then

            r_Macro = "" & rs.Fields(fd).Value

        End If

        rs.Close()
    End Function
    Function r_trigger(ByVal gt As String, ByVal am As Short) As String

        On Error Resume Next


        Dim rs As New ADODB.Recordset
        Dim x As String = ""

        rs.ActiveConnection = m_cnr.DB_Hardware
        r_trigger = ""
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' The controller address is built as Driver_ID, a dot, then gt. Driver_ID 4 with gt "2"
        ' matches '4.2'.
        rs.Open(OS.IS2_Lib.TSQL("select description from triggers where trigger_id = " & am & " and controller_address = '" & m_cnr.Driver_ID & "." & Replace(gt, "'", "''") & "'"))


        If rs.EOF = False Then

            r_trigger = "" & rs.Fields("description").Value

        End If

        rs.Close()
    End Function
    ''' <summary>
    ''' Returns column fd of the sub-controller at exact address adr, or "" when none matches.
    ''' </summary>
    Function r_Sub(ByVal fd As String, ByVal adr As String) As String

        'This is used to read the sub_controller information

        On Error Resume Next

        Dim rs As New ADODB.Recordset

        rs.ActiveConnection = m_cnr.DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.IS2_Lib.TSQL("select address," & fd & " from sub_controllers where address = '" & Replace(adr, "'", "''") & "'"))

        If rs.EOF = False Then
            r_Sub = "" & rs.Fields(fd).Value
        Else
            r_Sub = ""
        End If

        rs.Close()
    End Function
    Function r_area(ByVal gt As String, ByVal am As Short) As String

        On Error Resume Next

        Dim rs As New ADODB.Recordset

        rs.ActiveConnection = m_cnr.DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Uses the same Driver_ID.gt address form as r_trigger to find the area's description.
        rs.Open(OS.IS2_Lib.TSQL("select description from area_control where area_number = " & am & " and controller_address = '" & m_cnr.Driver_ID & "." & Replace(gt, "'", "''") & "'"))

        If rs.EOF = False Then
            r_area = "" & rs.Fields("description").Value
        Else
            r_area = ""
        End If

        rs.Close()

    End Function
    ''' <summary>
    ''' Returns column fld for event en. With no row, the resource text from res_event_desc is used
    ''' instead.
    ''' </summary>
    Function r_event_desc(ByVal en As String, ByVal fld As String) As String

        r_event_desc = ""

        On Error Resume Next

        Dim rs As New ADODB.Recordset

        rs.ActiveConnection = m_cnr.DB_Access
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.IS2_Lib.TSQL("select top 1 " & fld & " from EVENT_Descriptions where event_id = '" & Replace(en, "'", "''") & "'"))

        If rs.EOF = False Then
            r_event_desc = "" & rs.Fields(fld).Value
        Else
            r_event_desc = CStr(res_event_desc(en))
        End If

        rs.Close()

        ' Empty results then get defaults: "0" for routeid and "999" for any other column except
        ' email and alarm_message, which may stay "".
        Select Case LCase(fld)
            Case "routeid"
                If r_event_desc = "" Then
                    r_event_desc = "0"
                    Exit Function
                End If
            Case "email", "alarm_message"
                'Nothing
            Case Else
                If r_event_desc = "" Then
                    r_event_desc = "999"
                End If
        End Select

    End Function

    ''' <summary>
    ''' Builds a resource number from the event's two-letter prefix and its last three characters.
    ''' "RO012" gives 25000 + 12 = 25012, and an unlisted prefix leaves the base at 0.
    ''' </summary>
    Function res_event_desc(ByVal eid As String) As Object

        Dim ari As Short

        On Error Resume Next
        Select Case Left(eid, 2)
            Case "AZ"
                ari = 15000
            Case "CE"
                ari = 16000
            Case "DO"
                ari = 17000
            Case "HS"
                ari = 18000
            Case "II"
                ari = 19000
            Case "IO"
                ari = 20000
            Case "MC"
                ari = 21000
            Case "OO"
                ari = 22000
            Case "PO"
                ari = 23000
            Case "RI"
                ari = 24000
            Case "RO"
                ari = 25000
            Case "SA"
                ari = 26000
            Case "SE"
                ari = 27000
            Case "TC"
                ari = 28000
            Case "TS"
                ari = 29000
            Case "UC"
                ari = 30000
            Case "PC"
                ari = 31000
            Case Else
        End Select

        res_event_desc = OS.IS2_Lib.Resource_Str(ari + Val(Right(eid, 3)))

    End Function
    ''' <summary>
    ''' Returns the credential_number in slot cIndex for personnel id rid, or "" when missing.
    ''' R_Card tries slot 1 and then slot 2.
    ''' </summary>
    Function r_CredNum(ByVal rid As Double, ByVal cIndex As Integer) As String

        On Error GoTo err_r_CredNum

        Dim rs As New ADODB.Recordset


        rs.ActiveConnection = m_cnr.DB_Access
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.IS2_Lib.TSQL("select credential_number from credentials where (record_id =" & rid & " and record_number = " & cIndex & ")"))


        If rs.EOF = False Then

            r_CredNum = "" & rs.Fields("credential_number").Value

        Else

            r_CredNum = ""

        End If

        rs.Close()

        Exit Function


err_r_CredNum:
        Resume Next

    End Function
    ''' <summary>
    ''' Reads column fld from hardware table DB at address ga. For devices.description with
    ''' Controller_Description equal to 1, the owning controller's description and " | " are put in
    ''' front of it.
    ''' </summary>
    Function r_device(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String


        Dim rs As ADODB.Recordset
        Dim rsv As String
        Dim tgt() As String
        Dim cnt As Integer

        On Error Resume Next

        r_device = ""

        ' The blank default is set before the handler that reports errors is installed. From here
        ' on, failures go through show_err and then continue.
        On Error GoTo err_r_device


        rs = New ADODB.Recordset

        rs.ActiveConnection = m_cnr.DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.IS2_Lib.TSQL("select " & fld & " from " & DB & " where address = '" & Replace(ga, "'", "''") & "'"))

        If rs.EOF = False Then

            rsv = "" & rs.Fields(fld).Value
            r_device = rsv

            Select Case LCase(DB)
                Case "devices"
                    Select Case LCase(fld)
                        Case "description"
                            If m_cnr.Controller_Description = 1 Then
                                ' The controller index is the second dot-separated part of ga, so
                                ' "4.2.1" uses Controller(2). This step needs ga to contain a dot.
                                tgt = Split(ga, ".")
                                cnt = Val("0" & tgt(1))
                                r_device = Trim(m_cnr.Controller(cnt).Description) & " | " & rsv
                            End If
                    End Select
            End Select

        Else
            r_device = ""
        End If

        rs.Close()

        rs = Nothing

        Exit Function

err_r_device:
        m_cnr.errName = "err_r_device"
        m_cnr.show_err(m_cnr.errName & ":  " & Err.Description)
        Resume Next

    End Function
    ''' <summary>
    ''' Returns column fld from the first row of table DB whose driver_id equals Val(ga). Text such
    ''' as "12abc" reads driver 12, and non-numeric text reads driver 0.
    ''' </summary>
    Function r_driver(ByVal DB As String, ByVal ga As String, ByVal fld As String) As String


        Dim rs As ADODB.Recordset

        r_driver = ""

        On Error GoTo err_r_driver

        rs = New ADODB.Recordset

        rs.ActiveConnection = m_cnr.DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.IS2_Lib.TSQL("select top 1 " & fld & " from " & DB & " where driver_id = " & Val(ga) & ""))

        If rs.EOF = False Then
            r_driver = "" & rs.Fields(fld).Value
        End If

        rs.Close()

        rs = Nothing

        Exit Function

err_r_driver:
        m_cnr.errName = "err_r_driver"
        m_cnr.show_err(m_cnr.errName & ":  " & Err.Description)
        Resume Next


    End Function


    ''' <summary>
    ''' Reads key fld in section ga of LocalPath\Data\DB.dat through the Windows profile-string API.
    ''' Returns "" when the key is absent.
    ''' </summary>
    Public Function r_devicel(ByVal DB As String, ByRef ga As String, ByVal fld As String) As String

        'This function retrieves the value form the controllers.dat file and can be used to replace the use sql datasbase.

        On Error Resume Next
        Dim rststr As String = ""
        Dim rsinf As String = ""
        Dim fname As String = ""
        Dim rslen As Short = 0

        r_devicel = ""

        fname = m_cnr.LocalPath & "\Data\" & DB & ".dat"
        rsinf = Space(512)

        ' The API returns the number of characters copied into the 512-character buffer, so Left
        ' drops the unused padding. Longer values come back truncated.
        rslen = m_cnr.GetPrivateProfileString(ga, fld, "", rsinf, Len(rsinf), fname)
        rststr = Left(rsinf, rslen)

        r_devicel = rststr

    End Function

End Module
