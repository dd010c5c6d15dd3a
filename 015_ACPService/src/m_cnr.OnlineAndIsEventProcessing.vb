' Brings one controller online for this driver and provides helpers for time-driven control
' points, timestamp decoding, event queuing and reader numbering. Go_Online resets the
' controller's shared record under lockStatusUpdate and sets its I/O counts from the model name.
' It then reloads stored point states from the states table under lockThis and queues follow-up
' commands through Add_Q rather than running them inline. Time_Control_Point reads target
' addresses from a per-driver ini file and sends requests through OS.Dyn_Req. ProcessISEvent only
' enqueues incoming messages, and DTNum and Reader_Address are pure conversions.
Imports System.ServiceProcess
Imports ADODB
Imports IS2000Common


Partial Module m_cnr

    ''' <summary>
    ''' ca and addr hold the same number. Errors go to errhandler, which reports them and resumes at
    ''' the next statement, so one failing step does not stop the rest of the sequence.
    ''' </summary>
    Sub Go_Online(ByVal ca As UInteger)
        On Error GoTo errhandler
        Dim ca_full1 As String = ""
        Dim addr As UInteger = ca
        Dim idx As UInteger
        Dim eventkey As String = "0"
        Dim tfile As String
        Dim temp() As String
        Dim i As Integer
        Dim targ As String
        Dim rs As Recordset

        F_logevent(eventkey, Driver_ID & "." & addr, "PO001", "", "")
        ' The reset, model counts and the first database updates happen together under
        ' lockStatusUpdate, the same lock later taken for flag_TS.
        SyncLock lockStatusUpdate
            Controller(addr).pHistory = False
            Controller(addr).Status = 1
            Controller(addr).PingCount = 0
            Controller(addr).Polly = 3
            Controller(addr).Off_Time = 0
            Controller(addr).Retry = 0
            Controller(addr).DateTime = Format$("--- --- --, ----   --:--:--", "")
            Controller(addr).SN = ""
            ' With Middleware_Flag 0, the local clock replaces the placeholder, written in 12-hour
            ' form with AM/PM.
            If Middleware_Flag = 0 Then
                Controller(addr).DateTime = Format(DateTime.Parse(Now()), "yyyy-MM-dd hh:mm:ss tt")
            End If
            ' An unrecognised model leaves LockCount and the other counts at their previous
            ' values. A LockCount other than 1, 2 or 4 means no Get_Param is queued below.
            Select Case Controller(addr).Model
                Case "inBIO160", "ACP-100"
                    Controller(addr).LockCount = 1
                    Controller(addr).AuxOutCount = 1
                    Controller(addr).AuxInCount = 1
                    Controller(addr).ReaderCount = 2
                Case "inBIO260", "ACP-200"
                    Controller(addr).LockCount = 2
                    Controller(addr).AuxOutCount = 2
                    Controller(addr).AuxInCount = 2
                    Controller(addr).ReaderCount = 4
                Case "inBIO460", "ACP-400"
                    Controller(addr).LockCount = 4
                    Controller(addr).AuxOutCount = 4
                    Controller(addr).AuxInCount = 4
                    Controller(addr).ReaderCount = 4
            End Select
            ' A missing CurrentTime value means no event time has been stored yet. A fixed start
            ' time is used and pHistory is set, which queues Process_History below.
            Controller(addr).EventTime = Read_Config(Driver_ID & "." & addr, "CurrentTime")
            If Controller(addr).EventTime = "" Then
                Controller(addr).EventTime = "2013-01-01 00:00:00"
                Controller(addr).pHistory = True
            End If
            ' The "0" prefix makes a blank setting read as 0; for example " 250 " becomes "0250",
            ' which gives 250.
            Controller(addr).Num_Users = Val("0" & Trim(Read_Config(Driver_ID & "." & addr, "CardsLoaded")))
            DB_Hardware.Execute(IS2_Lib.TSQL("update controllers set [cards_loaded] = " & Controller(addr).Num_Users & " where address = '" & Driver_ID & "." & addr & "'"))
            ' Only the last 10 characters of Serial_Num are stored, with single quotes doubled for
            ' the SQL literal.
            DB_Hardware.Execute(IS2_Lib.TSQL("update controllers set [serial_number]='" & Replace(Microsoft.VisualBasic.Right(Controller(addr).Serial_Num, 10), "'", "''") & "' where address ='" & Driver_ID & "." & addr & "'"))
        End SyncLock

        If Controller(addr).pHistory Then
            Add_Q(addr, "Process_History", "")
        End If
        ' With Middleware_Flag 1, no local time is stamped above; a DateTime parameter request is
        ' queued instead.
        If Middleware_Flag = 1 Then
            Add_Q(addr, "Set_Param", "DateTime=1")
        End If

        Refresh_Controller_Name(addr)

        ' One DoorNVerifyType name is requested per door, so the list grows with LockCount.
        Select Case Controller(addr).LockCount
            Case 1
                Add_Q(addr, "Get_Param", "FirmVer" & ",Door1VerifyType" & ",FixAlarmState" & ",~SerialNumber")
            Case 2
                Add_Q(addr, "Get_Param", "FirmVer" & ",Door1VerifyType" & ",Door2VerifyType" & ",FixAlarmState" & ",~SerialNumber")
            Case 4
                Add_Q(addr, "Get_Param", "FirmVer" & ",Door1VerifyType" & ",Door2VerifyType" & ",Door3VerifyType" & ",Door4VerifyType" & ",FixAlarmState" & ",~SerialNumber")
        End Select

        rs = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockReadOnly
        rs.CursorLocation = CursorLocationEnum.adUseClient
        ' Selects every point row whose address starts with "driver.controller.", for example
        ' "7.3.0.I2" for controller 3 on driver 7.
        rs.Open(IS2_Lib.TSQL("select address,state from states where address like '" & Driver_ID & "." & addr & ".%'"))

        gbl_errnum = 0
        While rs.State = ObjectStateEnum.adStateOpen AndAlso rs.EOF = False
            targ = "" & rs.Fields("address").Value
            temp = Split(targ, ".")
            ' InStr returns a position, and any nonzero position counts as true. The array index
            ' is only the last character of the address, so "7.3.0.I2" gives 2. Part 2 set to "0"
            ' stores the value in Inputs; any other value stores it in Sensors.
            If InStr(targ, "I") Then
                idx = Val("0" & Microsoft.VisualBasic.Right(targ, 1))
                SyncLock lockThis
                    If temp(2) = "0" Then
                        Controller(addr).Inputs(idx) = Val("0" & rs.Fields("state").Value)
                    Else
                        Controller(addr).Sensors(idx) = Val("0" & rs.Fields("state").Value)
                    End If
                End SyncLock
            End If
            ' Addresses containing "O" follow the same rule: part 2 set to "0" fills Outputs, and
            ' any other value fills Doors.
            If InStr(targ, "O") Then
                idx = Val("0" & Microsoft.VisualBasic.Right(targ, 1))
                SyncLock lockThis
                    If temp(2) = "0" Then
                        Controller(addr).Outputs(idx) = Val("0" & rs.Fields("state").Value)
                    Else
                        Controller(addr).Doors(idx) = Val("0" & rs.Fields("state").Value)
                    End If
                End SyncLock
            End If
            ' Addresses containing "R" fill DoorVerify, with no split on part 2.
            If InStr(targ, "R") Then
                idx = Val("0" & Microsoft.VisualBasic.Right(targ, 1))
                SyncLock lockThis
                    Controller(addr).DoorVerify(idx) = Val("0" & rs.Fields("state").Value)
                End SyncLock
            End If
            rs.MoveNext()
        End While
        rs.Close()

        ' Marks the controller row online and sets points .0 and .1 to state 1.
        DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=1 where address = '" & Driver_ID & "." & addr & "'"))
        DB_Hardware.Execute(IS2_Lib.TSQL("update [states] set [State] = 1 where address = '" & Driver_ID & "." & addr & ".0'"))
        DB_Hardware.Execute(IS2_Lib.TSQL("update [states] set [State] = 1 where address = '" & Driver_ID & "." & addr & ".1'"))

        Add_Q(ca, "GetUserCount", "test")

        Select Case LCase(Controller(ca).Model)
            Case "inbio160", "inbio260", "inbio460"

            Case Else

        End Select

        ' A door or auxiliary output whose reloaded state is 9 gets an Output command, unless
        ' Quiet_Start is nonzero. The first field is 1 for doors and 2 for auxiliary outputs.
        ' Doors also get their schedule resumed.
        For i = 1 To Controller(addr).LockCount
            If Controller(addr).Doors(i) = 9 And Quiet_Start = 0 Then
                Add_Q(addr, "Output", "1|" & i & "|1|0")
                Add_Q(addr, "Resume_DoorSchedule", i & "")
            End If
        Next
        For i = 1 To Controller(addr).AuxOutCount
            If Controller(addr).Outputs(i) = 9 And Quiet_Start = 0 Then
                Add_Q(addr, "Output", "2|" & i & "|1|0")
            End If
        Next
        Add_Q(addr, "Set_Param", "DaylightSavingTimeOn=0")
        Driver_Status_Update(addr)
        ' The file name pads ca to three digits, so 5 gives "TimeSchedules005.txt". Dir returns ""
        ' when the file is absent, and then flag_TS is set to True.
        tfile = Dir(RemotePath & "\Drivers\" & Driver_ID & "\Data\TimeSchedules" & Microsoft.VisualBasic.Right$("000" & ca, 3) & ".txt")
        SyncLock lockStatusUpdate
            If tfile <> "" Then
                Controller(addr).flag_TS = False
            Else
                Controller(addr).flag_TS = True
            End If
        End SyncLock

        Readin_Reader_InOut(addr)

        tfile = Dir(RemotePath & "\Drivers\" & Driver_ID & "\Data\Holidays" & Microsoft.VisualBasic.Right$("000" & ca, 3) & ".txt")

        uWrite_Status(addr, 3)

        Add_List("Status Online:  ACP=" & addr)

        Exit Sub

' Resume Next continues after the failing statement, so a failed query or update is only reported.
errhandler:
        show_err("Go_Online:  Error " & Err.Number & "- " & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Settings are read from section "driver.ca-T&lt;T&gt;". Because control is cmd + 1, only cmd
    ''' values 0 and 1 reach the Select below; any other value sends nothing.
    ''' </summary>
    Sub Time_Control_Point(ByVal ca As Integer, ByVal T As Integer, ByVal cmd As Integer)
        Dim cp As String
        Dim c As String = ""
        Dim io_type As String
        Dim temp() As String
        Dim cpc As Short
        Dim control As Integer
        Dim StateChange As Integer
        Dim ca1 As Integer
        Dim door As Integer
        Dim input As Integer
        Dim path As String

        cp = Driver_ID & "." & ca & "-T" & T
        control = cmd + 1

        Dim Disable_Reader As Integer = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", cp, "Disable_Reader", False))

        ' Key "Address" is read first, then "Address1" through "Address512". The loop stops at the
        ' first empty numbered key, but an empty "Address" key does not stop it.
        For cpc = 0 To 512
            c = ""
            If cpc = 0 Then
                c = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", cp, "Address", False)
            Else
                c = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", cp, "Address" & cpc, False)
                If c = "" Then Exit Sub
            End If

            If c <> "" Then
                temp = Split(c, ".")
                ' Each target needs four dot-separated parts. For example "3.2.0.D1" gives
                ' controller 3, door 2, type "D" and StateChange 1. The request path uses that
                ' controller number, not Driver_ID.
                If UBound(temp) = 3 Then
                    ca1 = Val("0" & temp(0))
                    door = Val("0" & temp(1))
                    input = Val("0" & temp(2))
                    StateChange = Val("0" & Mid$(temp(3), 2))
                    io_type = Left(temp(3), 1)
                    path = RemotePath & "\Drivers\" & ca1

                    Select Case control
                        Case 2, 1
                            Select Case io_type
                                Case "O"
                                    ' Outputs get request 307 with the door, state and control
                                    ' value.
                                    OS.Dyn_Req(path, "307 " & door & " " & StateChange & " " & control)
                                Case "D"
                                    ' Doors get request 308 with mode 5 when control is 1 and mode
                                    ' 2 when control is 2, followed by request 215 with the reader
                                    ' flag from Disable_Reader.
                                    Select Case control
                                        Case 1
                                            OS.Dyn_Req(path, "308 " & door & " " & StateChange & " 5")
                                        Case 2
                                            OS.Dyn_Req(path, "308 " & door & " " & StateChange & " 2")
                                    End Select
                                    If Disable_Reader = 1 Then
                                        OS.Dyn_Req(path, "215 0 " & door & " 0")
                                    Else
                                        OS.Dyn_Req(path, "215 0 " & door & " 1")
                                    End If
                            End Select


                    End Select
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Decodes a count of seconds with a fixed calendar of 31-day months and 12-month years counted
    ''' from 2000. For example, 90061 gives 1 second, then 1 minute, 1 hour and day 2 of month 1,
    ''' which produces "2000-01-02 01:01:01".
    ''' </summary>
    Function DTNum(ByVal dt As Double) As String
        Dim second As Integer
        Dim minute As Integer
        Dim hour As Integer
        Dim day As Integer
        Dim month As Integer
        Dim year1 As Integer
        Dim ltemp As Double

        ' A negative value yields "0-…", which Val reads as 0.
        ltemp = Val("0" & dt)

        second = ltemp Mod 60
        ltemp = ltemp \ 60

        minute = ltemp Mod 60
        ltemp = ltemp \ 60

        hour = ltemp Mod 24
        ltemp = ltemp \ 24

        day = ltemp Mod 31 + 1
        ltemp = ltemp \ 31

        month = ltemp Mod 12 + 1
        ltemp = ltemp \ 12

        year1 = ltemp + 2000
        DTNum = year1 & "-" & Microsoft.VisualBasic.Right$("00" & month, 2) & "-" & Microsoft.VisualBasic.Right$("00" & day, 2) & " " & Microsoft.VisualBasic.Right$("00" & hour, 2) & ":" & Microsoft.VisualBasic.Right$("00" & minute, 2) & ":" & Microsoft.VisualBasic.Right$("00" & second, 2)
    End Function

    ''' <summary>
    ''' Only adds the message text to _eventQueue under _eventLock, so the handler returns without
    ''' processing the event.
    ''' </summary>
    Public Sub ProcessISEvent(ByVal sender As Object, ByVal msg As ISMessageArgs)
        SyncLock _eventLock
            _eventQueue.Enqueue(msg.message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Readers 0 and 2 map to the first reader of a door, and readers 1 and 3 map to the second.
    ''' ACP-100 models give 1 or 2. ACP-200 models give 1/2 for door 1 and 3/4 for door 2. Other
    ''' models return the door number. Any other reader value, or an ACP-200 door other than 1 or 2,
    ''' returns 0.
    ''' </summary>
    Function Reader_Address(ByVal door As Integer, ByVal reader As Integer, ByVal model As String) As Integer
        Select Case reader
            Case 0, 2
                Select Case model
                    Case "inBIO160", "ACP-100"
                        Reader_Address = 1
                    Case "inBIO260", "ACP-200"
                        Select Case door
                            Case 1 : Reader_Address = 1
                            Case 2 : Reader_Address = 3
                        End Select
                    Case Else
                        Reader_Address = door
                End Select
            Case 1, 3
                Select Case model
                    Case "inBIO160", "ACP-100"
                        Reader_Address = 2
                    Case "inBIO260", "ACP-200"
                        Select Case door
                            Case 1 : Reader_Address = 2
                            Case 2 : Reader_Address = 4
                        End Select
                    Case Else
                        Reader_Address = door
                End Select
        End Select
    End Function

End Module
