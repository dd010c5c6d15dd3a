' Builds one driver command string from a device address and an action code, then hands it to
' DynScrn_Req under the controller's driver folder. The address in a is split into controller,
' ctrlr, sctrlr and a port number. cmd picks the action, and the controller type from
' Return_Controller_Type (and for type 19000 the sub-controller type) picks the text format. Some
' branches read the devices table in DB_Hardware to get a reader index, a reader mode or a
' momentary time, and most actions also write an Audit_Log entry. Option Strict Off lets Val
' results land in Short variables without explicit casts.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class LibFunctions
    '----------------------------------------------------------------------------------------------------
    Public Sub Outputs(ByVal cmd As Short, ByRef a As String, ByVal module_id As Short, _
                     Optional ByVal RP As String = "")

        On Error Resume Next
        ' Any error jumps to error_handler, which reports it and resumes at the next statement, so
        ' the command is still built and sent with whatever values were set.
        On Error GoTo error_handler

        Dim dscxCmd As String
        Dim ExtHdwrPtr As Short
        Dim ctrlr, sctrlr As String
        Dim controller, port_addr As Short
        Dim rs As ADODB.Recordset
        Dim sub_port_addr, reader_mode As Short
        Dim foo As Short
        Dim nextBarPos, topBarPos As Short
        Dim dr_path As String

        ' The wait cursor stays up through the database lookups and the send, and is set back to
        ' the arrow just before the normal exit.
        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
        dscxCmd = ""

        'Get the end unit
        topBarPos = InStr(a, ".")
        ' The address is dot-separated. For "1.5.2.O003" the first dot is at 2 and the second at
        ' 4, giving controller 1.
        nextBarPos = InStr(topBarPos + 1, a, ".")
        controller = Val(Left(a, topBarPos - 1))
        'projects aren't always on drive "C"
        dr_path = RemotePath & "\Drivers\" & CStr(controller)

        ' ctrlr is the second segment left-padded to three digits, so "5" becomes "005". topBarPos
        ' is then reused for the third dot (6), so sctrlr is "2", kept as unpadded text.
        ctrlr = Right("000" & Mid(a, topBarPos + 1, nextBarPos - (topBarPos + 1)), 3)
        topBarPos = InStr(nextBarPos + 1, a, ".")
        sctrlr = Mid(a, nextBarPos + 1, topBarPos - (nextBarPos + 1))
        ' The port letter is searched for across the whole string, trying O, then D, then R. If
        ' none occurs, the pointer stays 0 and the port is read from the first three characters.
        ' In the example O is at 7, so port_addr is Val("003") = 3.
        ExtHdwrPtr = InStr(a, "O")
        If ExtHdwrPtr = 0 Then
            ExtHdwrPtr = InStr(a, "D")
        End If
        If ExtHdwrPtr = 0 Then
            ExtHdwrPtr = InStr(a, "R")
        End If
        port_addr = Val(Mid(a, ExtHdwrPtr + 1, 3))

        Select Case cmd
            Case 0, 1, 2
                ' Looks for a reader on the same controller and board whose door strike is this
                ' sub-controller and port. Its last address digit, minus one, becomes
                ' sub_port_addr, and with no match the offset is 0.
                rs = New ADODB.Recordset()
                With rs
                    .ActiveConnection = is2_global.DB_Hardware
                    .CursorType = ADODB.CursorTypeEnum.adOpenStatic
                    .LockType = ADODB.LockTypeEnum.adLockOptimistic
                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    .Open(TSQL("select address,default_reader_mode from devices where address like '" & CStr(controller) & "." & CStr(Val(ctrlr)) & _
                        ".%.R%' and Door_Strike_Sub_Controller = " & CStr(Val(sctrlr)) & " and Door_Strike_Address = " & CStr(port_addr)))
                End With
                If rs.EOF = False Then
                    ' The "0" prefix makes an empty value read as 0. A reader address ending in 2
                    ' gives an offset of 1.
                    sub_port_addr = Val("0" & Right(CStr(rs.Fields("address").Value), 1)) - 1
                Else
                    sub_port_addr = 1 - 1
                End If

                Select Case Return_Controller_Type(controller & "." & Val(ctrlr))
                    Case 19000, 24000
                        ' For these types, port 1 maps to 0 and every other port maps to 16.
                        If port_addr = 1 Then
                            port_addr = 0
                        Else
                            port_addr = 16
                        End If

                        ' The trailing 1, 0 or 2 follows cmd 0, 1 or 2. reader_mode is never read
                        ' in this branch, so cmd 1 logs 654.
                        Select Case cmd
                            Case 0
                                dscxCmd = "307 " & ctrlr & " " & sctrlr & " " & CStr(port_addr) & " 1"
                                Audit_Log(module_id, 656, a, "", "")
                            Case 1
                                dscxCmd = "307 " & ctrlr & " " & sctrlr & " " & CStr(port_addr) & " 0"
                                Audit_Log(module_id, 654 + reader_mode, a, "", "")
                            Case 2
                                dscxCmd = "307 " & ctrlr & " " & sctrlr & " " & CStr(port_addr) & " 2"
                                Audit_Log(module_id, 674, a, "", "")
                        End Select
                    Case 22000
                        Select Case cmd
                            Case 0
                                dscxCmd = "307 " & ctrlr & " " & CStr(port_addr) & " 1"
                                Audit_Log(module_id, 656, a, "", "")
                            Case 1
                                dscxCmd = "307 " & ctrlr & " " & CStr(port_addr) & " 0"
                                Audit_Log(module_id, 654 + reader_mode, a, "", "")
                            Case 2
                                dscxCmd = "307 " & ctrlr & " " & CStr(port_addr) & " 2"
                                Audit_Log(module_id, 674, a, "", "")
                        End Select
                    Case Else
                        Select Case cmd
                            Case 0
                                ' The reader index is sctrlr times two plus sub_port_addr. For
                                ' sctrlr "2" and a reader ending in 2 this gives 5.
                                dscxCmd = "308 " & ctrlr & " " & CStr((Val(sctrlr) * 2) + sub_port_addr) & " 2"
                                Audit_Log(module_id, 656, a, "", "")
                            Case 1
                                ' reader_mode comes from the matched reader's default_reader_mode
                                ' and is 0 with no row or an empty field. Mode 0 is sent as 5, yet
                                ' the audit code stays 654 + reader_mode.
                                If rs.EOF = False Then reader_mode = Val("0" & rs.Fields("default_reader_mode").Value)
                                If reader_mode = 0 Then
                                    dscxCmd = "308 " & ctrlr & " " & CStr((Val(sctrlr) * 2) + sub_port_addr) & " " & CStr(5)
                                Else
                                    dscxCmd = "308 " & ctrlr & " " & CStr((Val(sctrlr) * 2) + sub_port_addr) & " " & CStr(reader_mode)
                                End If
                                Audit_Log(module_id, 654 + reader_mode, a, "", "")
                            Case 2
                                ' cmd 2 on these types uses command 311 with no trailing mode.
                                dscxCmd = "311 " & ctrlr & " " & CStr((Val(sctrlr) * 2) + sub_port_addr)
                                Audit_Log(module_id, 674, a, "", "")
                        End Select
                End Select
                ' The recordset is opened on every path through cmd 0 to 2, so it is closed once
                ' here.
                rs.Close()
                rs = Nothing
            ' cmd 3 leaves dscxCmd empty, and the empty string is still passed to DynScrn_Req
            ' below.
            Case 3
                'Do nothing

            Case 4
                Select Case Return_Controller_Type(controller & "." & Val(ctrlr))
                    Case 11000, 11001, 11002, 11003
                        ' sctrlr is compared as text, so only exactly "0" or "1" match. Any other
                        ' value leaves foo at 0, and the command then starts with "0".
                        Select Case sctrlr
                            Case "0"
                                ' On sub-controller 0 the port becomes zero-based and outputs 0
                                ' and 1 swap: port 1 stays 1, port 2 becomes 0, and port 3 becomes
                                ' 2.
                                port_addr = port_addr - 1
                                Select Case port_addr
                                    Case 0
                                        port_addr = 1
                                    Case 1
                                        port_addr = 0
                                End Select
                                foo = 322
                            Case "1"
                                foo = 323
                        End Select

                        dscxCmd = CStr(foo) & " " & ctrlr & " on " & CStr(port_addr)
                    Case 12000, 16000
                        ' The output index is sctrlr times 16 plus the port, so sctrlr "1" with
                        ' port 3 gives 19. The first field after it is 2 here and 1 in the off
                        ' form under cmd 5.
                        dscxCmd = "307 " & ctrlr & " " & CStr((Val(sctrlr) * 16) + port_addr) & " 2 1 1 1"
                    Case 18000
                        ' Port and ctrlr are each padded to three digits around seven zeros. That
                        ' is the same width as the five-digit time plus two zeros that cmd 6 uses
                        ' for this type.
                        dscxCmd = "002 0Ecn" & Right("000" & CStr(port_addr), 3) & "0000000" & Right("000" & ctrlr, 3)
                    Case 19000
                        ' The sub-controller type decides the port numbering. Any other
                        ' sub-controller type leaves dscxCmd empty.
                        Select Case Return_Sub_Controller_Type(controller & "." & Val(ctrlr) & "." & Val(sctrlr))
                            Case 19101, 19102
                                ' Port 2 becomes 1 and port 4 becomes 17. Other ports pass through
                                ' unchanged.
                                Select Case port_addr
                                    Case 2
                                        port_addr = 1
                                    Case 4
                                        port_addr = 17
                                End Select
                                dscxCmd = "307 " & ctrlr & " " & CStr(Val(sctrlr)) & " " & CStr(port_addr) & " 1"
                            Case 19110
                                ' These sub-controller types take a zero-based port.
                                dscxCmd = "307 " & ctrlr & " " & CStr(Val(sctrlr)) & " " & CStr(port_addr - 1) & " 1"
                            Case 19111
                                dscxCmd = "307 " & ctrlr & " " & CStr(Val(sctrlr)) & " " & CStr(port_addr - 1) & " 1"
                        End Select
                    Case 14000 To 14999   'AllMode, 4-28-2005 resv 14012-14999
                        ' Ports are counted eight per sub-controller from 1 upward, and
                        ' sub-controller 0 is offset by 32. sctrlr "2" with port 3 gives 11, and
                        ' sctrlr "0" with port 3 gives 35. The number then goes through Dec2Bin
                        ' and Bin2Hex before it is sent.
                        If CDbl(sctrlr) > 0 Then port_addr = ((CDbl(sctrlr) - 1) * 8) + port_addr
                        If Val(sctrlr) = 0 Then
                            port_addr = port_addr + 32
                            dscxCmd = Dec2Bin(CStr(port_addr))
                            dscxCmd = Bin2Hex(dscxCmd)
                        Else
                            dscxCmd = Dec2Bin(CStr(port_addr))
                            dscxCmd = Bin2Hex(dscxCmd)
                        End If

                        ' The controller is sent as Val(ctrlr) here, without the zero padding.
                        dscxCmd = "307 " & CStr(Val(ctrlr)) & " " & dscxCmd & " 1"

                    Case 17000
                        ' sctrlr and the port are joined and cut to their last three characters,
                        ' so sctrlr "1" with port 5 gives "015". The final letter is S here, O for
                        ' cmd 5 and P for cmd 6.
                        dscxCmd = "001 " & ctrlr & " !Q" & Right("000" & sctrlr & CStr(port_addr), 3) & "S"

                    Case 22000
                        dscxCmd = "307 " & ctrlr & " " & CStr(port_addr) & " 1"
                End Select
                ' Code 653 is logged for every controller type, even when no command text was
                ' built.
                Audit_Log(module_id, 653, a, "", "")
            Case 5
                Select Case Return_Controller_Type(controller & "." & Val(ctrlr))
                    Case 11000, 11001, 11002, 11003
                        Select Case sctrlr
                            Case "0"
                                port_addr = port_addr - 1
                                Select Case port_addr
                                    Case 0
                                        port_addr = 1
                                    Case 1
                                        port_addr = 0
                                End Select
                                foo = 322
                            Case "1"
                                foo = 323
                        End Select

                        ' Same port mapping as cmd 4, with "off" in place of "on".
                        dscxCmd = CStr(foo) & " " & ctrlr & " off " & CStr(port_addr)

                    Case 12000, 16000
                        dscxCmd = "307 " & ctrlr & " " & CStr((Val(sctrlr) * 16) + port_addr) & " 1 1 1 1"
                    Case 18000
                        ' The off form uses its own prefix and only two zeros between the port and
                        ' ctrlr.
                        dscxCmd = "002 09cf" & Right("000" & CStr(port_addr), 3) & "00" & Right("000" & ctrlr, 3)
                    Case 19000
                        Select Case Return_Sub_Controller_Type(controller & "." & Val(ctrlr) & "." & Val(sctrlr))
                            Case 19101, 19102
                                Select Case port_addr
                                    Case 2
                                        port_addr = 1
                                    Case 4
                                        port_addr = 17
                                End Select
                                dscxCmd = "307 " & ctrlr & " " & CStr(Val(sctrlr)) & " " & CStr(port_addr) & " 0"
                            Case 19110
                                dscxCmd = "307 " & ctrlr & " " & CStr(Val(sctrlr)) & " " & CStr(port_addr - 1) & " 0"
                            Case 19111
                                dscxCmd = "307 " & ctrlr & " " & CStr(Val(sctrlr)) & " " & CStr(port_addr - 1) & " 0"
                        End Select
                    Case 14000 To 14999   'AllMode, 4-28-2005 resv 14012-14999
                        If CDbl(sctrlr) > 0 Then port_addr = ((CDbl(sctrlr) - 1) * 8) + port_addr
                        If Val(sctrlr) = 0 Then
                            port_addr = port_addr + 32
                            dscxCmd = Dec2Bin(CStr(port_addr))
                            dscxCmd = Bin2Hex(dscxCmd)
                        Else
                            dscxCmd = Dec2Bin(CStr(port_addr))
                            dscxCmd = Bin2Hex(dscxCmd)
                        End If
                        dscxCmd = "307 " & CStr(Val(ctrlr)) & " " & dscxCmd & " 0"
                    Case 17000
                        dscxCmd = "001 " & ctrlr & " !Q" & Right("000" & sctrlr & CStr(port_addr), 3) & "O"
                    Case 22000
                        dscxCmd = "307 " & ctrlr & " " & CStr(port_addr) & " 0"
                End Select
                ' Every off request is logged with code 654, whatever the controller type.
                Audit_Log(module_id, 654, a, "", "")
            Case 6
                Select Case Return_Controller_Type(controller & "." & Val(ctrlr))
                    Case 11000, 11001, 11002, 11003
                        Select Case sctrlr
                            Case "0"
                                port_addr = port_addr - 1
                                Select Case port_addr
                                    Case 0
                                        port_addr = 1
                                    Case 1
                                        port_addr = 0
                                End Select
                                foo = 322
                            Case "1"
                                foo = 323
                        End Select

                        dscxCmd = CStr(foo) & " " & ctrlr & " toggle " & CStr(port_addr)
                    Case 17000
                        dscxCmd = "001 " & ctrlr & " !Q" & Right("000" & sctrlr & CStr(port_addr), 3) & "P"
                    Case 18000
                        rs = New ADODB.Recordset()
                        With rs
                            .ActiveConnection = is2_global.DB_Hardware
                            .CursorType = ADODB.CursorTypeEnum.adOpenStatic
                            .LockType = ADODB.LockTypeEnum.adLockOptimistic
                            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            ' The pulse length comes from this device's momentary_time, matched on
                            ' the full address with quotes doubled. 5 is used when no row exists.
                            .Open(TSQL("select momentary_time from devices where address = '" & Replace(a, "'", "''") & "'"))
                        End With
                        If rs.EOF = False Then
                            foo = Val("0" & rs.Fields("momentary_time").Value)
                        Else : foo = 5
                        End If
                        rs.Close()
                        rs = Nothing
                        ' The time is padded to five digits, so port 3 with time 7 gives "003"
                        ' followed by "00007".
                        dscxCmd = "002 0Ecn" & Right("000" & CStr(port_addr), 3) & Right("00000" & CStr(foo), 5) & "00" & Right("000" & ctrlr, 3)

                    Case 19000
                        Select Case Return_Sub_Controller_Type(controller & "." & Val(ctrlr) & "." & Val(sctrlr))
                            Case 19101, 19102
                                Select Case port_addr
                                    Case 2
                                        port_addr = 1
                                    Case 4
                                        port_addr = 17
                                End Select
                                dscxCmd = "307 " & ctrlr & " " & CStr(Val(sctrlr)) & " " & CStr(port_addr) & " 2"
                            Case 19110
                                dscxCmd = "307 " & ctrlr & " " & CStr(Val(sctrlr)) & " " & CStr(port_addr - 1) & " 2"
                            Case 19111
                                dscxCmd = "307 " & ctrlr & " " & CStr(Val(sctrlr)) & " " & CStr(port_addr - 1) & " 2"
                        End Select
                    Case 22000
                        dscxCmd = "307 " & ctrlr & " " & CStr(port_addr) & " 2"
                    Case Else
                        ' Other controller types get the same momentary_time lookup. They send
                        ' mode 3 with that time on output sctrlr*16+port.
                        rs = New ADODB.Recordset()
                        With rs
                            .ActiveConnection = is2_global.DB_Hardware
                            .CursorType = ADODB.CursorTypeEnum.adOpenStatic
                            .LockType = ADODB.LockTypeEnum.adLockOptimistic
                            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            .Open(TSQL("select momentary_time from devices where address = '" & Replace(a, "'", "''") & "'"))
                        End With
                        If rs.EOF = False Then
                            foo = Val("0" & rs.Fields("momentary_time").Value)
                        Else : foo = 5
                        End If
                        rs.Close()
                        rs = Nothing
                        dscxCmd = "307 " & ctrlr & " " & CStr((Val(sctrlr) * 16) + port_addr) & " 3 " & CStr(foo) & " 1 1"

                End Select
                ' Every pulse request is logged with code 652.
                Audit_Log(module_id, 652, a, "", "")

            ' Alarm actions cmd 8 to 12 send command 321 with action codes 0 to 4 and write no
            ' audit entry.
            Case 8
                'begin silent alarm
                dscxCmd = "321 " & ctrlr & " " & CStr(port_addr) & " 0"

            Case 9
                'silence alarm
                dscxCmd = "321 " & ctrlr & " " & CStr(port_addr) & " 1"

            Case 10
                'reset alarm
                dscxCmd = "321 " & ctrlr & " " & CStr(port_addr) & " 2"

            Case 11
                'acknowledge alarm
                dscxCmd = "321 " & ctrlr & " " & CStr(port_addr) & " 3"

            Case 12
                'disarm alarm
                dscxCmd = "321 " & ctrlr & " " & CStr(port_addr) & " 4"

            Case 13
                ' cmd 13 appends the caller's RP text after mode 4 and logs both 653 and 654.
                dscxCmd = "307 " & ctrlr & " " & CStr((Val(sctrlr) * 16) + port_addr) & " 4 " & RP
                Audit_Log(module_id, 653, a, "", "")
                Audit_Log(module_id, 654, a, "", "")
        End Select

        ' Every cmd reaches this call, including 3 and any value not listed, which arrive with an
        ' empty command. dr_path is the controller number's folder under RemotePath\Drivers.
        Call DynScrn_Req(dr_path, dscxCmd, "")
        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Arrow
        ' Exit Sub keeps normal flow from running into error_handler.
        Exit Sub
        '-----------------------------------------------------------------------
error_handler:
        SHOW_ERR(Err.Number, Err.Description)
        ' Resume Next returns to the statement after the failing one, so later steps, the send and
        ' the cursor reset still run.
        Resume Next

    End Sub
    '----------------------------------------------------------------------------------------------------
End Class
