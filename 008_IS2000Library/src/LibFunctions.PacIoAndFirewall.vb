' Builds a controller command line for one I/O point and places it in a driver's command folder,
' and adds Windows Firewall rules through the HNetCfg COM objects. PAC_IO splits a dotted point
' address into driver, controller and board numbers plus an output, input, reader or door letter
' and its number. It looks up the polled controller and the point's DEVICES row in DB_Hardware and
' formats their settings into one space-separated line. That line is written to a temporary file
' under LocalPath, copied into the driver's Commands folder under RemotePath, and the temporary
' file is deleted, while DLMeter_Val and DLMeter_MSG report progress. The two firewall methods
' fill in a rule object and then add it to the current policy.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class LibFunctions



    ''' <summary>
    ''' Expects ga in the form driver.controller.board followed by O, I, R or D and a point number.
    ''' Each letter found runs its own branch, so when several appear, a later branch overwrites d
    ''' and the progress message set by an earlier one.
    ''' </summary>
    Sub PAC_IO(ByVal ga As String)

        On Error GoTo BadFile
        Dim rs As Object
        Dim a, b, c, d, e, y1, y2, y3, i, f, g As Short
        Dim var_io_add As String

        Dim Val1 As String
        Dim Val2 As String
        Dim Val7 As String
        Dim Temp_PHY_ADD As String
        Dim S1_Val As String
        Dim s2_val As String
        Dim temp1 As String
        Dim temp3 As String
        Dim Drivers_path As String
        Var_io_add = ""
        Val1 = ""
        Val2 = ""
        Val7 = ""
        S1_Val = ""
        s2_val = ""
        temp1 = ""
        temp3 = ""
        Drivers_path = ""
        temp1 = ga


        ' Example: for "3.12.2O5", b is 3, c is 5, i is "3", y1 is 12 and y2 is Val("2O5") = 2,
        ' because Val stops at the first non-digit.
        b = InStr(ga, ".") + 1
        c = InStr(CInt(b), ga, ".")
        i = Left(ga, b - 2)
        y1 = Val(Mid(ga, b, CShort(c - b)))
        y2 = Val(Mid(ga, c + 1, 3))

        If InStr(ga, "O") <> 0 Then


            DLMeter_MSG = Resource_Str(31991) + " " + Resource_Str(31905) + " (" & ga & ")"

            d = Val(Mid(ga, InStr(ga, "O") + 1, 3))


            ' Board 0 outputs are offset by 32, so O5 gives 37. Other boards number eight outputs
            ' per board, so board 2 with O5 gives (2-1)*8+5 = 13. The result is then passed
            ' through Dec2Bin and Bin2Hex.
            If Val(CStr(y2)) = 0 Then

                d = d + 32

                Var_io_add = Dec2Bin(CStr(d))

                Var_io_add = Bin2Hex(Var_io_add)
            Else

                d = (CShort(y2) - 1) * 8 + d
                Var_io_add = Dec2Bin(CStr(d))
                Var_io_add = Bin2Hex(Var_io_add)
            End If

        End If
        If InStr(ga, "I") <> 0 Then


            DLMeter_MSG = Resource_Str(31991) + " " + Resource_Str(31903) + " (" & ga & ")"

            ' Inputs use the same eight-per-board numbering without the board 0 offset, so board 2
            ' with I3 gives 11.
            d = ((CShort(y2) - 1) * 8) + Val(Mid(ga, InStr(ga, "I") + 1, 3))


        End If

        If InStr(ga, "R") <> 0 Then


            DLMeter_MSG = Resource_Str(31991) + " " + Resource_Str(31907) + " (" & ga & ")"

            d = Val(Mid(ga, InStr(ga, "R") + 1, 3))

            ' Readers are paired: d becomes the pair number, and e and f become the odd and even
            ' reader of the pair, so R4 gives d 2, e 3 and f 4. A number outside 1 to 8 leaves d
            ' as read and e and f at zero.
            Select Case d
                Case 1, 2 : d = 1 : e = 1 : f = 2
                Case 3, 4 : d = 2 : e = 3 : f = 4
                Case 5, 6 : d = 3 : e = 5 : f = 6
                Case 7, 8 : d = 4 : e = 7 : f = 8
            End Select

            ' S1_Val addresses the pair's odd reader, for example "3.12.2R3" for R4, and the
            ' reader query below reads that row.
            S1_Val = (Left(ga, InStr(ga, "R"))) & CStr(e)


        End If

        If InStr(ga, "D") <> 0 Then


            DLMeter_MSG = Resource_Str(31991) + " " + Resource_Str(31906) + " (" & ga & ")"

            d = Val(Mid(ga, InStr(ga, "D") + 1, 3))

        End If

        Drivers_path = RemotePath + "\Drivers\" + CStr(i)

        ' A controller is used only if it is polled by driver i, its type starts with 14, and its
        ' address equals y1 padded to four digits (12 becomes '0012'). If no row matches, no
        ' command file is written.
        rs = New Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient

        '   check if controller exist

        rs.Open(TSQL("select * from controllers where Controller_Address = '" & Right("0000" & CStr(y1), 4) & "' and Controller_Type like '14%' AND poll = 1 and driver_id = " & CStr(i)))

        If Do_Not_Show = 0 Then

            Call show_ani("filecopy")
        End If

        Call DLMeter_Val(0.25)

        If Not rs.EOF Then

            ' The controller row replaces y1 and supplies y3 and the type in e. The reader number
            ' e held before is no longer needed because S1_Val already contains it, but f still
            ' holds the even reader number.
            y1 = Val("0" & rs("CONTROLLER_ADDRESS"))
            y3 = Val("0" & rs("physical_address"))
            e = Val("0" & rs("controller_type"))

            Dim rs1 As Recordset

            rs1 = New Recordset

            rs1.ActiveConnection = DB_Hardware

            rs1.CursorType = CursorTypeEnum.adOpenForwardOnly
            rs1.LockType = LockTypeEnum.adLockOptimistic
            rs1.CursorLocation = CursorLocationEnum.adUseClient


            If InStr(ga, "O") <> 0 Then

                rs1.Open(TSQL("select event_source,latch_mode,shunt_time,momentary_time,abort_delay_time,elevator_flags,time_schedule,event_type FROM DEVICES where Address = '" & Replace(ga, "'", "''") & "'"))

                Val2 = "" & rs1.Fields("event_type").Value

                temp3 = ""
                c = 1

                ' Reads event_type as sixteen two-character fields at positions 1, 3 and so on up
                ' to 31, and converts each one with Hex. A field past the end of a short value
                ' pads to "00" and gives 0.
                While c <= 32
                    temp3 = temp3 + Hex(Right("00" & Mid(Val2, c, 2), 2)) + " "
                    c = c + 2
                End While

                Val2 = "" & rs1.Fields("event_source").Value
                Val7 = ""
                c = 1
                ' The event_source fields are padded the same way but copied without conversion.
                While c <= 32
                    Val7 = Val7 + Right("00" & Mid(Val2, c, 2), 2) + " "
                    c = c + 2
                End While

                s2_val = modConv.Dec2Bin("0" & rs1.Fields("elevator_flags").Value)

                s2_val = RTrim(LTrim(modConv.Bin2Hex(s2_val)))

                ' An empty conversion result is sent as 0 so that the line keeps its field count.
                If s2_val = "" Then s2_val = "0"

                Var_io_add = "310 " + CStr(y1) + " C13 " + Hex(rs("site")) + " " + Hex((y3)) + " " + Var_io_add + " " + temp3 + Val7 + CStr(Val("0" & rs1.Fields("latch_mode").Value)) + " " + Hex(Val("0" & rs1.Fields("momentary_time").Value)) + " " + Hex(Val("0" & rs1.Fields("shunt_time").Value)) + " " + Hex(Val("0" & rs1.Fields("abort_delay_time").Value)) + " " + s2_val + " " + Hex(Val("0" & rs1.Fields("time_schedule").Value))


            End If

            If InStr(ga, "I") <> 0 Then

                rs1.Open(TSQL("select shunt_time,time_schedule,hold_time FROM DEVICES where Address = '" & Replace(ga, "'", "''") & "'"))
                a = rs1.Fields("shunt_time").Value
                Temp_PHY_ADD = modConv.Dec2Bin(CStr(a) & "")
                ' The last character of the Dec2Bin result for shunt_time goes into a and is sent
                ' as its own field. The remaining characters go through Bin2Hex.
                a = Right(Temp_PHY_ADD, 1)
                Temp_PHY_ADD = Left(Temp_PHY_ADD, (Len(Temp_PHY_ADD) - 1))
                Temp_PHY_ADD = modConv.Bin2Hex(Temp_PHY_ADD)

                Var_io_add = "309 " + CStr(y1) + " C14 " + Hex(rs("site")) + " " + Hex((y3)) + " " + Hex((d)) + " " + Hex(Val("0" & rs1.Fields("time_schedule").Value)) + " " + CStr(a) + " " & rs1.Fields("hold_time").Value & " " & Temp_PHY_ADD


            End If

            If InStr(ga, "R") <> 0 Then


                rs1.Open(TSQL("select default_reader_mode,led_configuration,reader_functions,override_reader_mode,apb_in_area,apb_out_area FROM DEVICES where Address = '" & Replace(S1_Val, "'", "''") & "'"))

                ' Types 14000 to 14199, and any type outside 14000 to 14999, get an empty reader
                ' command.
                Select Case e

                    Case 14000 To 14199


                        Var_io_add = ""

                    Case 14200 To 14999

                        Val1 = CShort(Val("0" & rs1.Fields("apb_in_area").Value))
                        Val2 = Val("0" & rs1.Fields("apb_out_area").Value)

                        ' Val7 numbers the reader pair across the controller at four pairs per
                        ' physical address, so y3 of 2 with pair 2 gives (2-1)*4+2 = 6.
                        Val7 = ((y3 - 1) * 4) + d

                        Var_io_add = "312 " + CStr(y1) + " C19 " + Hex(rs("site")) + " 0 " + Hex(CShort(Val7)) + " " + Hex(Val("0" & rs1.Fields("default_reader_mode").Value)) + " " + Hex(Val("0" & rs1.Fields("led_configuration").Value)) + " " + Hex("0" & rs1.Fields("reader_functions").Value) + " " + Hex(Val("0" & rs1.Fields("override_reader_mode").Value))


                        ' A second lookup reads override_reader_mode for the pair's even reader.
                        ' It is appended after the odd reader's fields, followed by the odd
                        ' reader's anti-passback in and out areas.
                        S1_Val = Left(ga, InStr(ga, "R")) & CStr(f)

                        ' rs1 is closed and set up again before it is opened with a different
                        ' query.
                        rs1.Close()
                        rs1 = New Recordset
                        rs1.ActiveConnection = DB_Hardware
                        rs1.CursorType = CursorTypeEnum.adOpenForwardOnly
                        rs1.LockType = LockTypeEnum.adLockOptimistic
                        rs1.CursorLocation = CursorLocationEnum.adUseClient
                        rs1.Open(TSQL("select override_reader_mode FROM DEVICES where Address = '" & Replace(S1_Val, "'", "''") & "'"))

                        f = Val("0" & rs1.Fields("override_reader_mode").Value)


                        Var_io_add = Var_io_add + " " + CStr(f) + " " + Val1 + " " + Val2


                    Case Else


                        Var_io_add = ""

                End Select

            End If

            If InStr(ga, "D") <> 0 Then

                rs1.Open(TSQL("select shunt_time,time_schedule,momentary_time,reader_functions,abort_delay_time,override_reader_mode FROM DEVICES where Address = '" & Replace(ga, "'", "''") & "'"))
                a = rs1.Fields("reader_functions").Value

                Temp_PHY_ADD = modConv.Dec2Bin(CStr(a) & "")
                Temp_PHY_ADD = modConv.Bin2Hex(Temp_PHY_ADD)

                ' The door command uses C0 for types 14000 to 14199 and C1B for 14200 to 14999,
                ' where it adds an override field. Other types leave Var_io_add as it was.
                Select Case e


                    Case 14000 To 14199

                        Val7 = ((y3 - 1) * 4) + d
                        Var_io_add = "311 " + CStr(y1) + " C0 " + Hex(rs("site")) + " " + Hex(y3) + " " + Hex(CShort(Val7)) + " " + Hex(Val("0" & rs1.Fields("momentary_time").Value)) + " " + Hex(Val("0" & rs1.Fields("shunt_time").Value)) + " " + Hex("0" & rs1.Fields("time_schedule").Value) + " " + Temp_PHY_ADD + " " + Hex(Val("0" & rs1.Fields("abort_delay_time").Value))


                    Case 14200 To 14999


                        Val7 = ((y3 - 1) * 4) + d
                        Var_io_add = "311 " + CStr(y1) + " C1B " + Hex(rs("site")) + " " + Hex((y3)) + " " + Hex(CShort(Val7)) + " " + Hex(Val("0" & rs1.Fields("momentary_time").Value)) + " " + Hex(Val("0" & rs1.Fields("shunt_time").Value)) + " " + Hex("0" & rs1.Fields("time_schedule").Value) + " " + Temp_PHY_ADD + " " + Hex(Val("0" & rs1.Fields("abort_delay_time").Value)) + " " + Hex(Val("0" & rs1.Fields("override_reader_mode").Value))

                End Select

            End If

            g = FreeFile()

            Call DLMeter_Val(0.5)

            ' Dots become underscores so that the address can be used in file names, for example
            ' "3_12_2O5".
            temp1 = Replace(temp1, ".", "_")

            ' RandNum goes into the temporary name. The file receives the single command line even
            ' when that line is empty.
            FileOpen(g, LocalPath + "\devicesio" + temp1 + RandNum & ".tmp", OpenMode.Output)
            PrintLine(g, Var_io_add)
            FileClose(g)

            Call DLMeter_Val(0.75)

            If Not rs.EOF Then

                ' The command file name joins lastmod(), ComputerName, "dev", the underscored
                ' address, the controller address padded to three digits, and "_U.cm3".
                FileCopy(LocalPath + "\devicesio" + temp1 + RandNum & ".tmp", Drivers_path + "\Commands\" & lastmod() & ComputerName + "dev" + temp1 & Right("000" & CStr(y1), 3) + "_U" + ".cm3")


            End If

            Kill(LocalPath + "\devicesio" + temp1 + RandNum & ".tmp")

            rs1.Close()

        End If


        rs.Close()

        Call DLMeter_Val(1.0)

        DLMeter_MSG = ""

        Exit Sub
' Errors are shown through SHOW_ERR. Runtime error 91 (object variable not set) ends the sub. Any
' other error resumes at the next statement, so the remaining steps still run with the values
' already set, and a failed DEVICES lookup can still produce a command file.
BadFile:
        Call SHOW_ERR(Err.Number, Err.Description)
        If Err.Number = 91 Then
            Exit Sub
        End If
        Resume Next

    End Sub

    ''' <summary>
    ''' Creates an enabled rule for the program at path on all interface types. allow chooses allow
    ''' or block, and any direction other than INBOUND gives an outbound rule.
    ''' </summary>
    Public Sub AddProgramToFirewall(ByVal name As String, ByVal path As String, ByVal direction As FirewallDirection, ByVal allow As Boolean)
        Try
            Dim myInboundRule As NetFwTypeLib.INetFwRule = CreateObject("HNetCfg.FWRule")
            Dim myFirewallType As System.Type

            myInboundRule.Enabled = True
            myInboundRule.Action = If(allow, NetFwTypeLib.NET_FW_ACTION_.NET_FW_ACTION_ALLOW, NetFwTypeLib.NET_FW_ACTION_.NET_FW_ACTION_BLOCK)
            myInboundRule.Direction = If(direction = FirewallDirection.INBOUND, NetFwTypeLib.NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_IN, NetFwTypeLib.NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_OUT)
            myInboundRule.InterfaceTypes = "All"
            myInboundRule.Name = name
            myInboundRule.ApplicationName = path

            Dim myWindowsFirewallInstance As NetFwTypeLib.INetFwPolicy2
            ' The finished rule is added through the policy object obtained here.
            myWindowsFirewallInstance = CreateObject("HNetCfg.FwPolicy2")
            ' Failures are passed to the caller here too, and a repeated name adds a second rule.
            myWindowsFirewallInstance.Rules.Add(myInboundRule)
        Catch ex As Exception
            ' The bare Throw rethrows the original exception with its stack trace intact.
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Works like AddProgramToFirewall, except that the rule matches local ports instead of a
    ''' program. The ports text is passed through unchanged.
    ''' </summary>
    Public Sub AddPortToFirewall(ByVal name As String, ByVal ports As String, ByVal direction As FirewallDirection, ByVal protocol As FirewallProtocol, ByVal allow As Boolean)
        Try
            Dim myInboundRule As NetFwTypeLib.INetFwRule = CreateObject("HNetCfg.FWRule")
            Dim myFirewallType As System.Type

            myInboundRule.Enabled = True
            myInboundRule.Action = If(allow, NetFwTypeLib.NET_FW_ACTION_.NET_FW_ACTION_ALLOW, NetFwTypeLib.NET_FW_ACTION_.NET_FW_ACTION_BLOCK)
            myInboundRule.Direction = If(direction = FirewallDirection.INBOUND, NetFwTypeLib.NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_IN, NetFwTypeLib.NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_OUT)
            myInboundRule.InterfaceTypes = "All"
            myInboundRule.Name = name
            ' Protocol is set before LocalPorts because the firewall rule object rejects local
            ' ports while the protocol is any.
            myInboundRule.Protocol = protocol
            myInboundRule.LocalPorts = ports

            Dim myWindowsFirewallInstance As NetFwTypeLib.INetFwPolicy2
            myWindowsFirewallInstance = CreateObject("HNetCfg.FwPolicy2")
            ' Any failure, such as lacking rights to change the firewall policy, is passed to
            ' the caller. Adding a rule with an existing name creates another
            ' rule.
            myWindowsFirewallInstance.Rules.Add(myInboundRule)
        Catch ex As Exception
            ' The bare Throw rethrows the original exception with its stack trace intact.
            Throw

        End Try

    End Sub

End Class
