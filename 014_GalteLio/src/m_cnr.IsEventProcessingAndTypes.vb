' Declares the plain data records used elsewhere in the module (driver link settings,
' per-controller state, holiday schedules, database connection strings) and a registry-root enum,
' plus the routine that turns one batch of pipe-delimited controller events into actions.
' ProcessISEvent walks every entry in the message's results, splits it into fields and dispatches
' on the event code. Depending on the code it marks a controller offline or online, refreshes
' serial number, clock and firmware in the shared Controller store, or logs the event. Coming
' online also reads floor masks from two hardware tables and pushes them to the VELDADEX manager
' singleton. Each entry has its own Try, so one bad entry is logged and the rest still run.
Imports System.IO.Ports

Partial Module m_cnr
    Structure Driver_Com
        Dim Connection_Type As Short
        Dim Password As String
        Dim baud_rate As String
    End Structure
    Structure Uni_Comm
        Dim EOM As String
        Dim SOM As String
        Dim CKM As String
    End Structure
    ''' <summary>
    ''' Values are the Win32 predefined registry root handles; written as hex literals that fill an
    ''' Integer, they are negative numbers.
    ''' </summary>
    Public Enum T_KeyClasses
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
        HKEY_CURRENT_CONFIG = &H80000005
    End Enum
    ''' <summary>
    ''' DoorVerify, Lock_Name and Lock_Status have no bounds here, so they are Nothing in a new
    ''' instance and must be ReDim'd before any element is used.
    ''' </summary>
    Structure Controller_Type
        Dim IP1 As String
        Dim IP2 As String
        Dim IP3 As String
        Dim IP4 As String
        Dim Port1 As String
        Dim Port2 As String
        Dim Port3 As String
        Dim Port4 As String
        Dim Info As String
        Dim Serial_Num As String
        Dim DateTime As String
        Dim Description As String
        Dim Status As Short
        Dim StatusTimer As Double
        Dim Counter As Short
        Dim SCP_Que As Integer
        Dim Model As String
        Dim Polly As Short
        Dim LockCount As Short
        Dim AuxInCount As Short
        Dim AuxOutCount As Short
        Dim Doors As String
        Dim Inputs As String
        Dim Outputs As String
        Dim Sensors As String
        Dim DoorVerify() As String
        Dim DoorTime As String
        Dim Lock_Name() As String
        Dim Lock_Status() As String
        Dim Num_Users As String
        Dim Firmware_Version As String

    End Structure
    ''' <summary>
    ''' As with Controller_Type, the four time arrays start as Nothing and need sizing before use.
    ''' </summary>
    Structure Holidays_Type
        Dim ht As Integer
        Dim year As Integer
        Dim month As Integer
        Dim day As Integer
        Dim duration As Integer
        Dim Start_Time() As Integer
        Dim End_Time() As Integer
        Dim sStart_Time() As Integer
        Dim sEnd_Time() As Integer
        Dim TS As Integer
    End Structure
    Structure DB_Con

        Dim Provider As String
        Dim StrCnn As String
        Dim Cnn_Access As String
        Dim Cnn_Hardware As String
        Dim Cnn_Alarms As String
        Dim Cnn_Events As String

    End Structure
    ''' <summary>
    ''' Handles one message that may carry several events, keyed by results key. Every key is logged
    ''' as processed, and the total elapsed time is logged at the end.
    ''' </summary>
    Private Sub ProcessISEvent(ByRef msgToProcess As IS2000Common.ISMessage)
        Dim Msgsplit() As String
        Dim Msg As String
        Dim ContNo As UInteger
        Dim ContAdd As UInteger
        Dim action As String
        Dim text As String
        Dim result As String
        Dim ID As String
        Dim ISEvent As String
        Dim ISDetail As String
        Dim ISMask As String

        Dim DriverId As String

        Dim sw As New Stopwatch
        sw.Start()

        ' Read once so the same address appears in every log line for this batch.
        Dim unitIp As String = msgToProcess.IPAddress

        For Each controlKey In msgToProcess.results.Keys
            Try


                Msg = msgToProcess.results(controlKey)

                If Msg <> "" Then

                    ' Expected layout is event|text|controller number|detail|result|mask, with an
                    ' optional seventh firmware field. UBound > 4 needs at least six fields, and
                    ' shorter entries are skipped without any log of their own.
                    Msgsplit = Split(Msg, "|")

                    If UBound(Msgsplit) > 4 Then
                        ' The "0" prefix makes an empty field give 0. Val stops at the first
                        ' non-numeric character, so "12x" becomes "012x" and then 12.
                        ContNo = CUInt(Val("0" + Msgsplit(2)))
                        ContAdd = CUInt(Val("0" + Msgsplit(4)) + 1)
                        ISEvent = Msgsplit(0)
                        text = Msgsplit(1)
                        ID = Msgsplit(2)
                        ISDetail = Msgsplit(3)
                        result = Msgsplit(4)
                        ISMask = Msgsplit(5)

                        ' PO003 goes offline and is logged. PO001 goes online and pushes masks,
                        ' without logging. SE007 and SE009 refresh controller details. Every other
                        ' code is only logged.
                        Select Case ISEvent
                            Case "PO003"

                                Call Go_Offline(ContNo)
                                ' The address is Driver_ID, a dot, then the controller number;
                                ' driver "5" and controller 12 give "5.12". Parentheses around
                                ' text pass a copy, so a ByRef parameter cannot change the local.
                                F_logevent((text), Driver_ID & "." & ContNo, ISEvent, ISMask)
                            Case "PO001"

                                Call Go_Online(ContNo)
                                Dim _values As New List(Of VELDADEXInterface.VELDADEXFloor)
                                Dim intCtrAux As UShort = 10
                                Dim RS_Hardware As New ADODB.Recordset
                                Dim SF As String
                                Dim SR As String
                                Dim DF As String
                                Dim DR As String
                                ' ADO settings: 0 is a forward-only cursor, 3 is optimistic
                                ' locking, and cursor location 3 is client-side.
                                RS_Hardware.ActiveConnection = DB_Hardware
                                RS_Hardware.CursorType = 0
                                RS_Hardware.LockType = 3
                                RS_Hardware.CursorLocation = 3
                                Try
                                ' Rows are matched on the same "driver.controller" address that
                                ' the log calls use.
                                RS_Hardware.Open(OS.TSQL("select * from veldadex_mask where controller_address ='" & Driver_ID & "." & ContNo & "'"))
                                gbl_errnum = 0
                                Do Until RS_Hardware.EOF
                                    ' A fresh list per row, so each row's mask carries only its
                                    ' own floors and a list already handed to the manager is not
                                    ' refilled.
                                    _values = New List(Of VELDADEXInterface.VELDADEXFloor)()
                                    SF = OS.IS2_Lib.mhex2bin("" & RS_Hardware.Fields("sf").Value)
                                    SR = OS.IS2_Lib.mhex2bin("" & RS_Hardware.Fields("sr").Value)
                                    DF = OS.IS2_Lib.mhex2bin("" & RS_Hardware.Fields("df").Value)
                                    DR = OS.IS2_Lib.mhex2bin("" & RS_Hardware.Fields("dr").Value)
                                    ' An empty SF becomes "0", so the loop still sends a single
                                    ' floor 1 with no flags. SF is padded on the left with "0" to
                                    ' the longest of the four, and SR, DF and DR to SF's length, so
                                    ' each rightmost character lines up with floor 1.
                                    If SF = "" Then SF = "0"
                                    SF = SF.PadLeft(Math.Max(Math.Max(SF.Length, ("" & SR).Length), Math.Max(("" & DF).Length, ("" & DR).Length)), "0"c)
                                    SR = ("" & SR).PadLeft(SF.Length, "0"c)
                                    DF = ("" & DF).PadLeft(SF.Length, "0"c)
                                    DR = ("" & DR).PadLeft(SF.Length, "0"c)
                                    ' Walks from the rightmost character, which is floor 1. For SF
                                    ' "0101": intCtr 4 gives floor 1 with SourceFront set, 3 gives
                                    ' floor 2 unset, 2 gives floor 3 set, and 1 gives floor 4
                                    ' unset.
                                    For intCtr As Integer = SF.Length To 1 Step -1
                                        Dim _floor As New VELDADEXInterface.VELDADEXFloor()
                                        _floor.FloorID = SF.Length - intCtr + 1
                                        ' Mid is 1-based. Any character other than "1" leaves the
                                        ' flag at its default.
                                        If Mid(SF, intCtr, 1) = "1" Then
                                            _floor.SourceFront = True
                                        End If
                                        If Mid(SR, intCtr, 1) = "1" Then
                                            _floor.SourceRear = True
                                        End If
                                        If Mid(DF, intCtr, 1) = "1" Then
                                            _floor.DestinationFront = True
                                        End If
                                        If Mid(DR, intCtr, 1) = "1" Then
                                            _floor.DestinationRear = True
                                        End If


                                        _values.Add(_floor)
                                    Next
                                    ' Type 0 is the global DOP mask and type 1 the global COP
                                    ' mask; other types in this table are ignored. Only state 1
                                    ' turns control on, and a blank state reads as 0, which means
                                    ' off.
                                    Select Case Val("0" & RS_Hardware.Fields("type").Value)
                                        Case 0
                                            If Val("0" & RS_Hardware.Fields("state").Value) = 1 Then

                                                VELDADEXInterface.VELDADEXManager.Instance.SetGlobalDOPMask(msgToProcess.ControllerID, VELDADEXInterface.ACSState.CONTROL_ON, _values)
                                            Else

                                                VELDADEXInterface.VELDADEXManager.Instance.SetGlobalDOPMask(msgToProcess.ControllerID, VELDADEXInterface.ACSState.CONTROL_OFF, _values)
                                            End If
                                        Case 1
                                            If Val("0" & RS_Hardware.Fields("state").Value) = 1 Then

                                                VELDADEXInterface.VELDADEXManager.Instance.SetGlobalCOPMask(msgToProcess.ControllerID, VELDADEXInterface.ACSState.CONTROL_ON, _values)
                                            Else

                                                VELDADEXInterface.VELDADEXManager.Instance.SetGlobalCOPMask(msgToProcess.ControllerID, VELDADEXInterface.ACSState.CONTROL_OFF, _values)
                                            End If
                                    End Select

                                    RS_Hardware.MoveNext()
                                Loop
                                ' The Finally below closes a recordset only if its State is not 0
                                ' (closed), so one that is still open is released if either loop
                                ' throws.
                                RS_Hardware.Close()

                                ' A new recordset object with the same cursor settings is used for
                                ' the second query.
                                RS_Hardware = New ADODB.Recordset
                                RS_Hardware.ActiveConnection = DB_Hardware
                                RS_Hardware.CursorType = 0
                                RS_Hardware.LockType = 3
                                RS_Hardware.CursorLocation = 3
                                ' The query has no controller condition, so every enabled row is
                                ' applied to msgToProcess.ControllerID.
                                RS_Hardware.Open(OS.TSQL("select * from veldadex_smask where mask_enabled = 1"))
                                Do Until RS_Hardware.EOF
                                    Dim _mask As New VELDADEXInterface.VELDADEXMask()
                                    SF = OS.IS2_Lib.mhex2bin("" & RS_Hardware.Fields("sf").Value)
                                    SR = OS.IS2_Lib.mhex2bin("" & RS_Hardware.Fields("sr").Value)
                                    DF = OS.IS2_Lib.mhex2bin("" & RS_Hardware.Fields("df").Value)
                                    DR = OS.IS2_Lib.mhex2bin("" & RS_Hardware.Fields("dr").Value)
                                    If SF = "" Then SF = "0"
                                    SF = SF.PadLeft(Math.Max(Math.Max(SF.Length, ("" & SR).Length), Math.Max(("" & DF).Length, ("" & DR).Length)), "0"c)
                                    SR = ("" & SR).PadLeft(SF.Length, "0"c)
                                    DF = ("" & DF).PadLeft(SF.Length, "0"c)
                                    DR = ("" & DR).PadLeft(SF.Length, "0"c)

                                    ' Blank id columns become 0 through the same "0" prefix.
                                    _mask.DOPFloorID = Val("0" & RS_Hardware.Fields("dop_floor_id").Value)
                                    _mask.DOPid = Val("0" & RS_Hardware.Fields("dop_id").Value)
                                    _mask.ElevatorGroupID = Val("0" & RS_Hardware.Fields("elevator_group_id").Value)
                                    _mask.ElevatorID = Val("0" & RS_Hardware.Fields("elevator_id").Value)

                                    For intCtr As Integer = SF.Length To 1 Step -1
                                        Dim _floor As New VELDADEXInterface.VELDADEXFloor()
                                        _floor.FloorID = SF.Length - intCtr + 1
                                        If Mid(SF, intCtr, 1) = "1" Then
                                            _floor.SourceFront = True
                                        End If
                                        If Mid(SR, intCtr, 1) = "1" Then
                                            _floor.SourceRear = True
                                        End If
                                        If Mid(DF, intCtr, 1) = "1" Then
                                            _floor.DestinationFront = True
                                        End If
                                        If Mid(DR, intCtr, 1) = "1" Then
                                            _floor.DestinationRear = True
                                        End If

                                        _mask.Floors.Add(_floor)
                                    Next
                                    ' Type 2 is the local DOP mask and type 3 the local COP mask.
                                    ' The test here is reversed from the global one: only state 0
                                    ' is off, so a blank state reads as 0 and means off, while any
                                    ' other value means on.
                                    Select Case Val("0" & RS_Hardware.Fields("type").Value)
                                        Case 2
                                            If Val("0" & RS_Hardware.Fields("state").Value) = 0 Then
                                                VELDADEXInterface.VELDADEXManager.Instance.SetLocalDOPMask(msgToProcess.ControllerID, VELDADEXInterface.ACSState.CONTROL_OFF, _mask)
                                            Else
                                                VELDADEXInterface.VELDADEXManager.Instance.SetLocalDOPMask(msgToProcess.ControllerID, VELDADEXInterface.ACSState.CONTROL_ON, _mask)
                                            End If
                                        Case 3
                                            If Val("0" & RS_Hardware.Fields("state").Value) = 0 Then
                                                VELDADEXInterface.VELDADEXManager.Instance.SetLocalCOPMask(msgToProcess.ControllerID, VELDADEXInterface.ACSState.CONTROL_OFF, _mask)
                                            Else
                                                VELDADEXInterface.VELDADEXManager.Instance.SetLocalCOPMask(msgToProcess.ControllerID, VELDADEXInterface.ACSState.CONTROL_ON, _mask)
                                            End If
                                    End Select

                                    RS_Hardware.MoveNext()
                                Loop
                                RS_Hardware.Close()
                                Finally
                                    If RS_Hardware.State <> 0 Then RS_Hardware.Close()
                                End Try

                            Case "SE007"
                                Dim CC As String

                                ' The status record is written only when the reported serial
                                ' differs from the stored one. Its value is
                                ' "1;controller;serial;IP1;model", stored under the controller
                                ' number as key.
                                If Controller(ContNo).Serial_Num <> ISDetail Then
                                    Controller(ContNo).Serial_Num = ISDetail
                                    CC = "Status_Drivers"
                                    Call Write_Info(CC, "" & ContNo, "1;" & ContNo & ";" & Controller(ContNo).Serial_Num & ";" & Controller(ContNo).IP1 & ";" & Controller(ContNo).Model, "\Status\Driver")

                                End If

                                ' The date is shown with abbreviated day and month names, a
                                ' 12-hour clock with AM/PM, and three spaces before the time.
                                ' Unparsable text throws into the outer Catch. Any serial update
                                ' made above stays in place, but the firmware below is not read.
                                Controller(ContNo).DateTime = Format(DateTime.Parse(text), "ddd MMM dd, yyyy   hh:mm:ss tt")
                                ' The firmware version is taken only when the optional seventh
                                ' field is present.
                                If UBound(Msgsplit) > 5 Then
                                    Controller(ContNo).Firmware_Version = Msgsplit(6)
                                End If

                            Case "SE009"
                                Controller(ContNo).DateTime = Format(DateTime.Parse(text), "ddd MMM dd, yyyy   hh:mm:ss tt")
                            Case Else
                                F_logevent((text), Driver_ID & "." & ContNo, ISEvent, ISMask)
                        End Select
                    End If
                End If

            Catch x As Exception
                ' The error line carries the raw entry, and the exception is logged separately.
                ' The loop then moves on to the next key.
                IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Error, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller.vb Event Handler Error - " + unitIp + " - " + controlKey + " - " + Msg)
                IS2000Common.Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.Error, unitIp, controlKey, x)
            End Try

            ' Written for every key, even one that was skipped or failed. It is logged at the All
            ' level.
            IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.All, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller.vb Processed Event - " + unitIp + " - " + controlKey + " - " + Msg)

        Next

        ' Milliseconds for the whole batch, across all keys.
        IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.All, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller.vb ProcessISEvent Elapsed Time:" + sw.ElapsedMilliseconds.ToString())

    End Sub
End Module
