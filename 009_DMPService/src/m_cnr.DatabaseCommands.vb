' Reads pending commands for this driver from the controller_commands table and dispatches each
' one by a three-letter prefix or, failing that, by a numeric code. Handled rows are deleted by id
' afterwards. Controller actions (outputs, arming, bypass, removal) go to DMPManager.Instance,
' while other commands refresh names or descriptions, set debug mode, clear files or shut the
' driver down. Add_EventDes seeds event_descriptions from an ini file, and Axis_TZ maps an index
' to a Windows time zone id. The database routines use On Error with Resume Next, so a failing
' statement is skipped and execution carries on.
Imports DMPInterface

Partial Module m_cnr
#Region "Controller Messaging Variables"

#End Region

#Region "Global Database Variables"

#End Region

#Region "Global Error function Variables"
#End Region

    ''' <summary>
    ''' lastid holds the id of the most recent row read. Every cleanup delete removes this driver's
    ''' rows with id &lt;= lastid. Commands that exit early delete and close before returning, so
    ''' later rows stay in the table for the next call.
    ''' </summary>
    Public Sub Exec_dbCMDs()
        On Error GoTo Err_Handler

        Dim intFileNum As Short
        Dim ret As Integer
        Dim delim As String = ""
        Dim cmd As String = ""
        Dim tokens() As String
        Dim IAddr As Integer
        Dim temp, tablename As String
        Dim lastid As Double
        Dim display As Boolean = False
        Dim tcode_set As Boolean = False
        Dim tcode As Short = 0
        Dim modNum As UInteger = 0
        Dim tm As UShort
        Dim state As Short = 0

        gbl_errnum = 0
        lastid = 0
        Dim rs As New ADODB.Recordset

        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' The pattern matches addresses that begin with Driver_ID and a dot. For example,
        ' Driver_ID 7 matches "7.3" but not "70.3".
        rs.Open(OS.IS2_Lib.TSQL("select * from controller_commands where address like '" & Driver_ID & ".%'"))
        ' If Open failed, the error handler resumes here with the recordset still closed, so there
        ' is nothing to read.
        If rs.State = ADODB.ObjectStateEnum.adStateClosed Then Exit Sub

        Do While Not rs.EOF
            cmd = Trim("" & rs.Fields.Item("cmd").Value)
            ' A one-word command gets a trailing space so the test below passes and Split gives at
            ' least two tokens. For example, "fin" becomes "fin ", giving tokens "fin" and "", so
            ' tokens(1) always exists. An empty cmd stays empty and is skipped.
            If cmd <> "" Then
                If InStr(cmd, " ") <> 0 Then
                    'Do Nothing
                Else
                    cmd = cmd & " "
                End If
            End If
            lastid = rs.Fields.Item("id").Value
            Add_List("Received Command " & cmd)
            If InStr(cmd, " ") <> 0 Then
                tokens = Split(cmd, " ")
                ' The "0" prefix makes an empty token read as 0. For example, "12" becomes "012",
                ' which reads as 12, and "" becomes "0".
                modNum = Val("0" & tokens(1))
                ' Only the first three characters are compared, in lower case, so "POLL" and
                ' "poll" both match "pol". Anything not listed falls through to the numeric codes.
                Select Case LCase(Left(tokens(0), 3))
                    Case "dnl"
                        ret = Shell(RemotePath & "\download.exe", AppWinStyle.Hide)
                    Case "fin"
                        ' Deleting up to and including this row before Shutdown keeps the shutdown
                        ' command from being read again.
                        DB_Hardware.Execute(OS.IS2_Lib.TSQL("Delete from controller_commands where id < " & lastid + 1 & " and address like '" & Driver_ID & ".%'"))
                        rs.Close()
                        Add_List("Driver has received a command to shutdown from the remote host.")
                        Shutdown()
                        Exit Sub
                    Case "cnr"
                        Refresh_Controller_Name(Val("0" & tokens(1)))
                    Case "cnd"
                        Controller_Description = Val("0" & tokens(1))
                    Case "pol"
                        ' This takes up to ten characters after "POLL ". For example, "POLL 3 1"
                        ' gives "3 1", so modNum is 3 and the last character "1" selects
                        ' reinitialisation below.
                        cmd = Trim(Mid(cmd, InStr(cmd, "POLL") + 5, 10))
                        If cmd <> "" Then
                            modNum = Val(tokens(1))
                            ' The status record is "0;module;IP;IP;Model" and is stored under the
                            ' module number as its key.
                            temp = 0 & ";" & modNum & ";" & Controller(modNum).IP & ";" & Controller(modNum).IP & ";" & Controller(modNum).Model
                            Write_Info("Status_Drivers", "" & modNum, temp, "\Status\Driver")
                            DB_Hardware.Execute(OS.IS2_Lib.TSQL("update [controllers] set cstatus= 0 where address = '" & Driver_ID & "." & modNum & "'"))
                        End If
                        DB_Hardware.Execute(OS.IS2_Lib.TSQL("Delete from controller_commands where id < " & lastid + 1 & " and address like '" & Driver_ID & ".%'"))
                        rs.Close()
                        ' A trailing "1" clears the cached Info and reinitialises the controller.
                        ' Any other character removes the controller from DMPManager and takes it
                        ' offline.
                        Select Case Right(cmd, 1)
                            Case "1"
                                Controller(modNum).Info = ""
                                i_Init(Driver_ID & "." & modNum)
                            Case Else
                                DMPManager.Instance.RemoveController(modNum)
                                Go_Offline(modNum)
                        End Select
                        Exec_Flag = False
                        Exit Sub
                    Case "ini"
                        DB_Hardware.Execute(OS.IS2_Lib.TSQL("Delete from controller_commands where id < " & lastid + 1 & " and address like '" & Driver_ID & ".%'"))
                        rs.Close()
                        Exit Sub
                    Case "rgn"
                        DB_Hardware.Execute(OS.IS2_Lib.TSQL("Delete from controller_commands where id < " & lastid + 1 & " and address like '" & Driver_ID & ".%'"))
                        rs.Close()
                        Refresh_RegDesc()
                        Exit Sub
                    Case "ram"
                        ' ram and sa_ commands are only logged, through the check label.
                        GoTo check
                    Case "sa_"
                        GoTo check
                    Case "dbg"
                        ' The level is the last character of the command. "dbg 1" sets 1, while a
                        ' bare "dbg" (padded to "dbg ") reads as "0 " and sets 0.
                        Debug_Mode = Val("0" & Right(cmd, 1))
                    Case "clr"
                        FileClose(intFileNum)
                        ' Every file under LocalPath\Commands is deleted before event SE041 is
                        ' logged.
                        Kill(LocalPath & "\Commands\*.*")
                        I_logevent("0", "" & Driver_ID, "SE041", "", 0, "")
                        DB_Hardware.Execute(OS.IS2_Lib.TSQL("Delete from controller_commands where id < " & lastid + 1 & " and address like '" & Driver_ID & ".%'"))
                        rs.Close()
                        Exec_Flag = False
                        Exit Sub
                    Case Else
                        ' For numeric codes, the field layout depends on the code. Code 108 reads
                        ' the module from tokens(2) and an address from tokens(3). Other codes
                        ' keep the modNum parsed from tokens(1) unless they reassign it.
                        Select Case Val(tokens(0))
                    Case 108
                        modNum = Val("0" & tokens(2))
                        IAddr = Val("0" & tokens(3))

                    Case 115, 9115
                        modNum = Val("0" & tokens(2))
                    Case 999
                        GoTo check
                    Case 9099
                        GoTo check
                    Case 9100
                        GoTo check
                    Case 9103
                        modNum = Val("0" & tokens(2))
                        i_Init(Driver_ID & "." & modNum)
                    Case 15
                        modNum = Val("0" & tokens(1))
                    Case 206
                        GoTo check
                    Case 301
                        ' Buffer files are matched by the module number padded to three digits as
                        ' the extension. For example, modNum 7 gives "*.007".
                        Kill(LocalPath & "\CBuffer\*." & Right("000" & modNum, 3))
                        Controller(modNum).StatusTimer = 0
                    Case 305
                        GoTo check
                    Case 322, 323
                        ' The output number is sent as three digits, so tokens(3) "5" becomes
                        ' "005". Only tokens(2) equal to exactly "on" sets Steady; anything else
                        ' turns the output Off.
                        tm = Val("0" & tokens(3))
                        If tokens(2) = "on" Then
                            DMPManager.Instance.SetOutput(modNum, tm.ToString("D3"), Enums.DMPOutputMode.Steady)
                        Else
                            DMPManager.Instance.SetOutput(modNum, tm.ToString("D3"), Enums.DMPOutputMode.Off)
                        End If

                    Case 324
                        Select Case tokens(2)
                            Case "ExitArea"
                                'Single Path
                                DMPManager.Instance.ArmArea(modNum, Val("0" & (tokens(3) + 1)), Enums.DmpAreaMode.Away)
                            Case "PerimeterDelayExit"
                                'Double Path
                            Case "PerimeterInstantAlarm"
                                'No point list
                                'Goes to Bell

                        End Select
                    Case 325
                        'Single Path ArmArea
                        DMPManager.Instance.ArmArea(modNum, Val("0" & tokens(2)) + 1, Enums.DmpAreaMode.Home)
                    Case 326
                        GoTo check
                    Case 330
                        Select Case tokens(2)
                            Case "unbypass"
                                ' The point number comes from tokens(3). Any verb other than
                                ' bypass or unbypass does nothing.
                                DMPManager.Instance.UnbypassPoint(modNum, Val("0" & tokens(3)))
                            Case "bypass"
                                DMPManager.Instance.BypassPoint(modNum, Val("0" & tokens(3)))
                            Case Else


                        End Select

                    Case 402
                    Case Else
                        End Select
                End Select
' GoTo check jumps here to log without acting. Every case that does not exit also falls through
' here, so each non-empty command is logged once more.
check:
                Add_List(cmd)
            End If
            ' The error number is reset per row, so one failed row does not carry its error into
            ' the next.
            gbl_errnum = 0
            rs.MoveNext()
        Loop
        rs.Close()
        ' lastid is still 0 when no row was read, so no delete is sent.
        If lastid > 0 Then
            DB_Hardware.Execute(OS.IS2_Lib.TSQL("Delete from controller_commands where id < " & lastid + 1 & " and address like '" & Driver_ID & ".%'"))
        End If
        Exit Sub
Err_Handler:
        errName = "err_exec_DBcmds"
        show_err(errName & ":  " & Err.Description)
        ' Resume Next continues after the failing statement, so one bad row or call does not stop
        ' the loop or the cleanup.
        Resume Next
    End Sub

    ''' <summary>
    ''' Sections 1 to 206 of the ini file are each read for an Event_ID. A row is inserted only when
    ''' that id is not already in event_descriptions and is exactly five characters long. Errors are
    ''' skipped silently.
    ''' </summary>
    Public Sub Add_EventDes()
        On Error GoTo Err_Handler
        Dim tablename, data As String
        Dim i As Integer
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = DB_Access
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        For i = 1 To 206
            tablename = OS.Clean_Str(OS.IS2_Lib.read_info(RemotePath & "\Drivers\11002.ini", "" & i, "Event_ID", False))
            ' Single quotes are doubled so an id containing one still forms a valid literal.
            rs.Open("select * from event_descriptions where Event_ID = '" & Replace(tablename, "'", "''") & "'")
            If rs.EOF And Len(tablename) = 5 Then
                rs.AddNew()
                rs.Fields.Item("event_id").Value = tablename
                data = OS.Clean_Str(OS.IS2_Lib.read_info(RemotePath & "\Drivers\11002.ini", "" & i, "Description", False))
                ' The description is truncated to EVENT_CHECK_INTERVAL characters before it is
                ' stored.
                rs.Fields.Item("description").Value = Left(data, EVENT_CHECK_INTERVAL)
                data = OS.Clean_Str(OS.IS2_Lib.read_info(RemotePath & "\Drivers\11002.ini", "" & i, "Log_Type", False))
                ' An empty or non-numeric Log_Type is stored as 0.
                rs.Fields.Item("log_type").Value = Val("0" & data)
                rs.Update()
            End If
            ' The recordset is closed on every pass so that it can be reopened for the next
            ' section.
            rs.Close()
        Next
        Exit Sub
Err_Handler:
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the Windows time zone id for indexes 0 to 56, and an empty string for any other
    ''' index.
    ''' </summary>
    Public Function Axis_TZ(j As Integer) As String
        Axis_TZ = ""
        Select Case j
            Case 0 : Axis_TZ = "UTC-11"
            Case 1 : Axis_TZ = "Hawaiian Standard Time"
            Case 2 : Axis_TZ = "Alaskan Standard Time"
            Case 3 : Axis_TZ = "Pacific Standard Time"
            Case 4 : Axis_TZ = "Mountain Standard Time"
            Case 5 : Axis_TZ = "Central Standard Time"
            Case 6 : Axis_TZ = "Central Standard Time (Mexico)"
            Case 7 : Axis_TZ = "SA Pacific Standard Time"
            Case 8 : Axis_TZ = "Eastern Standard Time"
            Case 9 : Axis_TZ = "Venezuela Standard Time"
            Case 10 : Axis_TZ = "Paraguay Standard Time"
            Case 11 : Axis_TZ = "Pacific SA Standard Time"
            Case 12 : Axis_TZ = "Atlantic Standard Time"
            Case 13 : Axis_TZ = "SA Western Standard Time"
            Case 14 : Axis_TZ = "Newfoundland Standard Time"
            Case 15 : Axis_TZ = "E. South America Standard Time"
            Case 16 : Axis_TZ = "UTC-02"
            Case 17 : Axis_TZ = "Azores Standard Time"
            Case 18 : Axis_TZ = "Cape Verde Standard Time"
            Case 19 : Axis_TZ = "GMT Standard Time"
            Case 20 : Axis_TZ = "W. Europe Standard Time"
            Case 21 : Axis_TZ = "Central European Standard Time"
            Case 22 : Axis_TZ = "GTB Standard Time"
            Case 23 : Axis_TZ = "Turkey Standard Time"
            Case 24 : Axis_TZ = "FLE Standard Time"
            Case 25 : Axis_TZ = "Egypt Standard Time"
            Case 26 : Axis_TZ = "Israel Standard Time"
            Case 27 : Axis_TZ = "South Africa Standard Time"
            Case 28 : Axis_TZ = "Middle East Standard Time"
            Case 29 : Axis_TZ = "Syria Standard Time"
            Case 30 : Axis_TZ = "Russian Standard Time"
            Case 31 : Axis_TZ = "Arab Standard Time"
            Case 32 : Axis_TZ = "Arabic Standard Time"
            Case 33 : Axis_TZ = "Iran Standard Time"
            Case 34 : Axis_TZ = "Arabian Standard Time"
            Case 35 : Axis_TZ = "Afghanistan Standard Time"
            Case 36 : Axis_TZ = "Pakistan Standard Time"
            Case 37 : Axis_TZ = "West Asia Standard Time"
            Case 38 : Axis_TZ = "India Standard Time"
            Case 39 : Axis_TZ = "Nepal Standard Time"
            Case 40 : Axis_TZ = "N. Central Asia Standard Time"
            Case 41 : Axis_TZ = "Myanmar Standard Time"
            Case 42 : Axis_TZ = "SE Asia Standard Time"
            Case 43 : Axis_TZ = "China Standard Time"
            Case 44 : Axis_TZ = "W. Australia Standard Time"
            Case 45 : Axis_TZ = "Tokyo Standard Time"
            Case 46 : Axis_TZ = "Korea Standard Time"
            Case 47 : Axis_TZ = "AUS Central Standard Time"
            Case 48 : Axis_TZ = "Cen. Australia Standard Time"
            Case 49 : Axis_TZ = "AUS Eastern Standard Time"
            Case 50 : Axis_TZ = "Central Pacific Standard Time"
            Case 51 : Axis_TZ = "New Zealand Standard Time"
            Case 52 : Axis_TZ = "Fiji Standard Time"
            Case 53 : Axis_TZ = "Russia Time Zone 11"
            Case 54 : Axis_TZ = "UTC+12"
            Case 55 : Axis_TZ = "Samoa Standard Time"
            Case 56 : Axis_TZ = "Tonga Standard Time"
        End Select
    End Function

End Module
