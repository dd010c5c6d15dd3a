' Turns the pipe-delimited messages a Bosch panel connection hands over into updates of panel
' state, stored descriptions, user records and logged events. ProcessISEvent walks each message
' result, first runs Translate_Event_New to rewrite the device address and build the text logged
' with the event, then branches on the event or record name. Status records patch characters
' inside the controller's status strings, text records rename rows in the hardware database, and
' user records go through Import_UserInfo. Controller state lives in the shared Controller array,
' indexed by the controller number each message carries.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports ADODB
Imports IS2000Common
Imports DalteDor
Imports DalteDor.Enums
Imports IS2000_Library
Imports IS2000_Library.Enums


Partial Module m_cnr

#Region "Translation functions"

    ''' <summary>
    ''' ADR comes in as at least "driver.controller" and PT is returned. The event family is the
    ''' last three characters of Event_ID read as a number, so "SE054" gives 54. The first matching
    ''' Case wins: 39 and 58 go to the first branch, and 130 and 131 go to the reader branch. With
    ''' On Error Resume Next, a failing step is skipped, so ADR and PT keep their last assigned
    ''' values.
    ''' </summary>
    Public Sub Translate_Event_New(ByRef ADR As String, ByRef PT As String, ByVal Event_ID As String, ByVal Datey As String, ByVal area As String, ByVal p1 As String, ByVal p2 As String, ByVal p3 As String)
        On Error Resume Next
        Dim X As UInteger
        Dim X1 As Integer
        Dim temp1() As String = Split(ADR, ".")
        ' Driver_ID keeps only the first two dot-separated parts, so later suffixes are built onto
        ' "driver.controller".
        Dim Driver_ID As String = (temp1(0) & "." & temp1(1))
        X = 0
        Select Case Val("0" & Right("000" & Event_ID, 3))
            Case 33 To 34, 36 To 39, 50 To 69, 77, 120 To 123
                Select Case Val("0" & Right("000" & Event_ID, 3))
                    Case 54, 55, 77
                        ' In "Area=" & Val(area) + 1, the + is evaluated before &, so area "0"
                        ' yields "Area=1".
                        PT = "Area=" & Val(area) + 1
                    Case Else
                        Select Case Val("0" & p2)
                            ' Only user numbers 1 to 2002 get a name lookup. Anything else,
                            ' including a blank or 0, leaves PT empty, so the result is just the
                            ' area text.
                            Case 1 To 2002
                                PT = "UserID=" & Val(p2)
                                X = CUInt(Region_Return(ADR))
                                PT = IS2_Lib.R_Bosch(X, Val(p2), "Name") & " (" & PT & ")"
                            Case Else
                                PT = ""
                        End Select
                        PT = Trim("Area=" & Val(area) + 1 & " " & PT)
                End Select
            Case 2, 3, 130 To 152, 155 To 158, 161 To 170
                ' p1 is a zero-based reader index, so p1 "0" becomes the address suffix ".3.R1".
                ADR = Driver_ID & ".3.R" & (p1 + 1)
                ' The Readers section of 11002.ini can remap a reader. A positive number replaces
                ' the default reader number; 0 or a missing key keeps it.
                X1 = Val("0" & IS2_Lib.read_info(RemotePath & "\Drivers\11002.ini", "Readers", ADR, False))
                Select Case X1
                    Case Is > 0
                        ADR = Replace(ADR, ".R" & p1 + 1, ".R" & X1)
                End Select
                Select Case Val("0" & p2)
                    Case 1 To 2002
                        X = CUInt(Region_Return(ADR))
                        PT = "UserID=" & Val(p2)
                        PT = IS2_Lib.R_Bosch(X, Val(p2), "Name") & " (" & PT & ")"
                    Case Else
                        PT = ""
                End Select
            Case 7 To 23, 25, 27 To 31, 35, 58, 115, 127, 128, 130, 131, 153, 154, 159, 160, 171
                ADR = Driver_ID & ".2.I" & p1 + 1
                PT = Trim("Area=" & Val(area) + 1)
            Case 39 To 47
                p3 = Val(p3)
                ' On panel types 121 and 132, output numbers from 252 up are built-in outputs. For
                ' example, p3 = 253 becomes ".0.O2", while lower numbers become ".1.O" with a
                ' one-based index.
                If p3 >= 252 And (Controller(CInt(Val(temp1(1)))).PanelType = CType(121, BoschPanelType) Or Controller(CInt(Val(temp1(1)))).PanelType = 132) Then
                    p3 = p3 - 251
                    ADR = Driver_ID & ".0.O" & p3
                Else
                    ADR = Driver_ID & ".1.O" & p3 + 1
                    Exit Sub
                End If
        End Select
    End Sub

#End Region
#Region "Import from controller functions"

    ''' <summary>
    ''' Each result value must have at least six fields: event, time, area, p1, p2, p3. Shorter
    ''' values are skipped. Errors jump to L44, which reports them and resumes at the next
    ''' statement, so one bad record does not stop the loop.
    ''' </summary>
    Private Sub ProcessISEvent(ByRef msgToProcess As ISMessage)
        On Error GoTo L44
        Dim w As Stopwatch = New Stopwatch()
        w.Start()

        Dim Device_Address As String = msgToProcess.IPAddress

        For Each key As String In msgToProcess.results.Keys

            Dim value As String = msgToProcess.results(key)

            If value = "" Then Continue For

            Dim line() As String = Split(value, "|")
            If UBound(line) > 4 Then
                Dim ControllerIndex As UInteger = msgToProcess.ControllerID
                Dim zoneIndex As UInteger = Val("0" & line(4)) + 1
                Dim Event_ID As String = line(0)
                Dim Time_Date As String = line(1)
                Dim Area As String = line(2)
                Dim p1 As String = line(3)
                Dim p2 As String = line(4)
                Dim p3 As String = line(5)

                ' This starts as the controller address. Translate_Event_New may turn it into a
                ' point, output or reader address, and that address is the one logged at the end.
                Dim ADR As String = Driver_ID & "." & msgToProcess.ControllerID
                Dim PT As String = ""
                Translate_Event_New(ADR, PT, Event_ID, Time_Date, Area, p1, p2, p3)

                Select Case Event_ID
#Region "PANEL_READ"
                    Case "PO003"
                        ' The offline event is logged only while the service is not shutting down
                        ' and the controller was marked online, with status 1. Go_Offline runs in
                        ' every case.
                        If Shutdown_Flag = False And Controller(ControllerIndex).Status = 1 Then
                            F_logevent(Time_Date, Driver_ID & "." & ControllerIndex, Event_ID, "", "")
                        End If
                        Go_Offline(ControllerIndex)
                    Case "PO001"
                        Go_Online(ControllerIndex)
                    Case "SE007" ' Panel Info
                        ' Model, panel type and the status file line are rewritten only when the
                        ' reported serial differs from the stored one.
                        If Controller(ControllerIndex).Serial_Num <> p1 Then
                            Controller(ControllerIndex).Serial_Num = p1
                            ControllerIndex = msgToProcess.ControllerID
                            Controller(ControllerIndex).Model = p2
                            ' Enum.Parse takes the model text from p2 and accepts either a member
                            ' name or a numeric value of BoschPanelType.
                            Controller(ControllerIndex).PanelType = [Enum].Parse(GetType(BoschPanelType), p2)
                            Write_Info("Status_Drivers", CStr(ControllerIndex), "1;" & ControllerIndex & ";" & Controller(ControllerIndex).Serial_Num & ";" & Controller(ControllerIndex).IP & ";" & Controller(ControllerIndex).Model, "\Status\Driver")
                        End If
                        Controller(ControllerIndex).DateTime = Format(DateTime.Parse(Time_Date), "ddd MMM dd, yyyy   hh:mm:ss tt")
                        ' A seventh field, when present, carries the firmware version.
                        If UBound(line) > 5 Then
                            Controller(ControllerIndex).Firmware_Version = line(6)
                        End If
                    Case "SE009" 'Set clock
                        Controller(ControllerIndex).DateTime = Format(DateTime.Parse(Time_Date), "ddd MMM dd, yyyy   hh:mm:ss tt")
#End Region

#Region "SE018s"
                    Case "AreaStatus"
                        ' For status records the fields are reused: line(1) is a one-based
                        ' position and line(2) the state character. For example, "AreaStatus|3|1"
                        ' sets character 3 of Areas_Status to "1".
                        Mid(Controller(ControllerIndex).Areas_Status, CInt(line(1)), 1) = line(2)
                    Case "PointStatus"
                        Mid(Controller(ControllerIndex).Input_Status, CInt(line(1)), 1) = line(2)
                    Case "OutputStatus"
                        Mid(Controller(ControllerIndex).Output_Status, CInt(line(1)), 1) = line(2)
                    Case "BypassedPoint"
                        ' A bypassed point is marked with the state character "9" in its input
                        ' status slot.
                        Mid(Controller(ControllerIndex).Input_Status, CInt(line(1)), 1) = CStr(9)
                    Case "DoorStatus"
                        Mid(Controller(ControllerIndex).Door_Status, CInt(line(1)), 1) = line(2)
#End Region

#Region "SETEXTs"
                    Case "AreaText"
                        ' The area's stored description is replaced by the trimmed name from p1.
                        ' The row is matched by controller address and by area id from line(1).
                        Dim rsTmp As New ADODB.Recordset
                        With rsTmp
                            .ActiveConnection = DB_Hardware
                            .CursorType = CursorTypeEnum.adOpenKeyset
                            .LockType = LockTypeEnum.adLockOptimistic
                            .CursorLocation = CursorLocationEnum.adUseClient
                            .Open(IS2_Lib.TSQL("select * from secured_areas where address = '" & Driver_ID & "." & ControllerIndex & "' and id =" & Val(line(1))))
                        End With
                        If Not rsTmp.EOF Then
                            rsTmp.Fields("description").Value = Trim(p1)
                            rsTmp.Update()
                        End If
                        rsTmp.Close()

                    Case "PointText"
                        ' Point, output and door names are matched by full device address; point,
                        ' output and door use the suffixes ".2.I", ".1.O" and ".3.R". Single
                        ' quotes in the number are doubled so the SQL text stays well formed.
                        Dim rsTmp As New ADODB.Recordset
                        With rsTmp
                            .ActiveConnection = DB_Hardware
                            .CursorType = CursorTypeEnum.adOpenKeyset
                            .LockType = LockTypeEnum.adLockOptimistic
                            .CursorLocation = CursorLocationEnum.adUseClient
                            .Open(IS2_Lib.TSQL("select * from devices where address = '" & Driver_ID & "." & ControllerIndex & ".2.I" & Replace(line(1), "'", "''") & "'"))
                        End With
                        If Not rsTmp.EOF Then
                            rsTmp.Fields("description").Value = Trim(p1)
                            rsTmp.Update()
                        End If
                        rsTmp.Close()


                    Case "OutputText"
                        Dim rsTmp As New ADODB.Recordset
                        With rsTmp
                            .ActiveConnection = DB_Hardware
                            .CursorType = CursorTypeEnum.adOpenKeyset
                            .LockType = LockTypeEnum.adLockOptimistic
                            .CursorLocation = CursorLocationEnum.adUseClient
                            .Open(IS2_Lib.TSQL("select * from devices where address = '" & Driver_ID & "." & ControllerIndex & ".1.O" & Replace(line(1), "'", "''") & "'"))
                        End With
                        If Not rsTmp.EOF Then
                            rsTmp.Fields("description").Value = Trim(p1)
                            rsTmp.Update()
                        End If
                        rsTmp.Close()


                    Case "DoorText"
                        Dim rsTmp As New ADODB.Recordset
                        With rsTmp
                            .ActiveConnection = DB_Hardware
                            .CursorType = CursorTypeEnum.adOpenKeyset
                            .LockType = LockTypeEnum.adLockOptimistic
                            .CursorLocation = CursorLocationEnum.adUseClient
                            .Open(IS2_Lib.TSQL("select * from devices where address = '" & Driver_ID & "." & ControllerIndex & ".3.R" & Replace(line(1), "'", "''") & "'"))
                        End With
                        If Not rsTmp.EOF Then
                            rsTmp.Fields("description").Value = Trim(p1)
                            rsTmp.Update()
                        End If
                        rsTmp.Close()


                        ' The door description is also written with a direct UPDATE on the same
                        ' address, with quotes in the name doubled.
                        DB_Hardware.Execute(IS2_Lib.TSQL("update devices set Description = '" & Replace(Trim(p1), "'", "''") & "' where [address] = '" & Driver_ID & "." & ControllerIndex & ".3.R" & Replace(line(1), "'", "''") & "'"))


                    Case "SkedInfo"
                        ' The schedule number comes from line(1), and "0" is prefixed so an empty
                        ' field reads as 0. The whole raw value is passed along for parsing.
                        Import_Sked(ControllerIndex, Val("0" & line(1)), value)
#End Region

                    Case "UserInfo"
                        Import_UserInfo(ControllerIndex, value)
                    Case "UserCredentialInfo"
                        Import_UserName(ControllerIndex, value)
                    Case Else
                        Select Case Event_ID
                            ' Only these SE08x codes set a flag in the controller's status file,
                            ' keyed by event code. Every event reaching Case Else is still logged
                            ' afterwards.
                            Case "SE080", "SE081", "SE082", "SE083", "SE084", "SE085", "SE088", "SE089", "SE090"
                                ' The file name pads the controller number to three digits:
                                ' controller 7 gives "\Status\controller007".
                                Write_Info("Status_Controllers", Event_ID, "1", "\Status\controller" & Right("000" & ControllerIndex, 3))
                        End Select
                        ' The log gets the address and text produced by Translate_Event_New, plus
                        ' p3.
                        F_logevent(Time_Date, ADR, Event_ID, p3, PT)
                End Select


            End If
        Next

        w.Stop()
        ' The elapsed time covers all results in the message and is written only at DEBUG level.
        Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.DEBUG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - Controller.vb EventHandler Elapsed Time:" & w.ElapsedMilliseconds.ToString())

        Exit Sub
L44:    show_err("ProcessISEvent:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' The field layout is user number, name, user group, passcode, then authority values. With
    ''' eight fields (UBound 7), Auth1 to Auth3 come from line(5) to line(7).
    ''' </summary>
    Public Sub Import_UserInfo(ByVal cc As Integer, ByVal msg As String)
        On Error Resume Next
        Dim line() As String = Split(msg, "|")
        Dim i As Integer
        Dim User_ID As UInteger = CUInt(Val("0" & line(1)))

        ' User data is stored per region, and the region is found from the controller's
        ' "driver.controller" address.
        Dim R_Num As Integer = Region_Return(Driver_ID & "." & cc)
        IS2_Lib.W_Bosch(R_Num, User_ID, "Name", line(2))
        For i = 1 To UBound(line) - 4
            IS2_Lib.W_Bosch(R_Num, User_ID, "Auth" & i, line(i + 4))
        Next
        IS2_Lib.W_Bosch(R_Num, User_ID, "Passcode", line(4))
        IS2_Lib.W_Bosch(R_Num, User_ID, "UserGroup", line(3))
        ' ImportPIN is set after every user info record. Write_Personnel runs only if the
        ' controller's ImportCN flag is already True at that moment.
        Controller(cc).ImportPIN = True
        If Controller(cc).ImportCN = True Then
            Write_Personnel(cc, User_ID)
        End If
    End Sub

#End Region
End Module
