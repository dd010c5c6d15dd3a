Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports ChilkatSftp
Imports Chilkat
Partial Public Class LibFunctions

    ''' <summary>
    ''' Sends command cmd to the reader at address a and logs it under module_id. With a =
    ''' "3.12.2.R2", the folder is Drivers\3, xddd is "012", driver_path is "2" and rdr is 2.
    ''' </summary>
    Public Sub Readers(ByVal cmd As Short, ByRef a As String, ByVal module_id As Short)
        On Error GoTo ErrHandler
        Dim SorC As Double
        Dim cmdstring As String = ""
        Dim xddd As String = ""
        Dim driver_path As String = ""
        Dim rdr As Short
        Dim v As Integer, v2 As Integer

        Dim door_task_path As String = ""

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        v = InStr(a, ".")
        v2 = InStr(v + 1, a, ".")
        SorC = Val(Microsoft.VisualBasic.Left(a, v - 1))
        door_task_path = RemotePath & "\Drivers\" & Microsoft.VisualBasic.Left(a, v - 1)

        xddd = Microsoft.VisualBasic.Right("000" & Mid(a, v + 1, v2 - (v + 1)), 3)

        v = InStr(v2 + 1, a, ".")
        driver_path = Mid(a, v2 + 1, v - (v2 + 1))
        ' The reader number comes from up to three characters after the first "R" anywhere in the
        ' address.
        rdr = CType(Val(Mid(a, InStr(a, "R") + 1, 3)), Short)


        ' This default (cmd + 1) is the value forwarded unchanged for the 24000 and fallback
        ' types. For 19000 it is also what gets sent when cmd is not 1, 4 or 9.
        cmdstring = CStr(cmd + 1)


        ' The lookup key uses Val(xddd), so the padded "012" becomes "3.12".
        Select Case Return_Controller_Type(CStr(SorC) & "." & CStr(Val(xddd)))

            Case 19000
                ' On 19000 controllers reader 1 becomes 0 and reader 2 becomes 16; any other
                ' number passes through unchanged.
                Select Case rdr

                    Case 1
                        rdr = 0
                    Case 2
                        rdr = 16
                End Select
                Select Case cmd

                    Case 1
                        cmdstring = "307 " + xddd + " " & driver_path + " " & rdr & " 1"
                        Call Audit_Log(module_id, 436 + cmd, a, "", "")
                    Case 4
                        cmdstring = "307 " + xddd + " " & driver_path + " " & rdr & " 0"
                        Call Audit_Log(module_id, 436 + cmd, a, "", "")
                    Case 9
                        cmdstring = "307 " + xddd + " " & driver_path + " " & rdr & " 2"
                        Call Audit_Log(module_id, 674, a, "", "")
                End Select
                ' This call runs for every cmd, not only the three mapped ones, but only cmd 1, 4
                ' and 9 write an audit entry.
                Call DynScrn_Req(door_task_path, cmdstring, "")


            Case 24000
                Select Case cmd

                    Case 0, 1, 2, 3, 4, 5, 6, 7
                        Call DynScrn_Req(door_task_path, "308 " + xddd + " " & driver_path & " " & cmdstring, "")
                        Call Audit_Log(module_id, 436 + cmd, a, "", "")
                    Case 9
                        Call DynScrn_Req(door_task_path, "307 " & xddd & " " & driver_path & " " & rdr & " 2", "")
                        Call Audit_Log(module_id, 674, a, "", "")
                End Select


            Case 11000 To 11003
                Select Case cmd

                    Case 1
                        ' These controllers number readers from zero, so R2 is sent as 1. A cmd
                        ' other than 1 or 4 sends and logs nothing.
                        cmdstring = "321 " + xddd + " unlock " + CStr(rdr - 1)
                        Call DynScrn_Req(door_task_path, cmdstring, "")
                        Call Audit_Log(module_id, 436 + cmd, a, "", "")
                    Case 4
                        cmdstring = "321 " + xddd + " TerminateUnlock " + CStr(rdr - 1)
                        Call DynScrn_Req(door_task_path, cmdstring, "")
                        Call Audit_Log(module_id, 436 + cmd, a, "", "")
                End Select
            Case Else

                Select Case cmd

                    Case 0, 1, 2, 3, 4, 5, 6, 7
                        ' The reader index is driver_path * 2 + rdr - 1, so sub-board "2" and R2
                        ' give 5, and cmd 1 sends "308 012 5 2". CDbl raises an error on a
                        ' non-numeric segment, which skips this send, but the log line still runs.
                        ' Val in the 311 branch yields 0 instead.
                        Call DynScrn_Req(door_task_path, "308 " + xddd + " " + CStr(CDbl(driver_path) * 2 + rdr - 1) + " " & cmdstring, "")
                        Call Audit_Log(module_id, 436 + cmd, a, "", "")
                    Case 9
                        Call DynScrn_Req(door_task_path, "311 " + xddd + " " + CStr(Val(driver_path) * 2 + rdr - 1), "")

                        Call Audit_Log(module_id, 674, a, "", "")

                End Select

        End Select


        ' Resume Next continues after any handled error, so the cursor is still restored.
        System.Windows.Forms.Cursor.Current = Cursors.Arrow

        Exit Sub

ErrHandler:
        Call SHOW_ERR(Err.Number, Err.Description)

Resume Next

    End Sub

    ''' <summary>
    ''' Returns an empty string unless pwd matches one of the two cases, because temp_str3 starts
    ''' empty. On Error Resume Next keeps any failing step from stopping the function.
    ''' </summary>
    Public Function Gen_RegKey(ByVal sn As String, ByVal fc As String, ByVal pwd As String) As String

        '------------------------------------------------------
        'Summary: generates vendor software registration key
        '------------------------------------------------------
        'PARAMETER USAGE & DESCRIPTION
        'sn   -  Serial_#
        'fc   -  Facility_code
        '------------------------------------------------------

        On Error Resume Next

        Dim pw As String = ""
        Dim temp_str2 As String = "", temp_str3 As String = ""
        Dim total As Short
        Dim l As Short
        Dim hex_text As String = "", tag_str As String = ""

        Select Case pwd
            Case Flipper("REG_PASSWORD_1")

                'start of serial number
                '----------------------------------------------------------
                hex_text = Left(sn, 6)
                ' The first six characters of sn are read as hex and pass through scale, binary,
                ' Flipper, hex and scale steps. The last six characters get the same treatment
                ' below.
                temp_str3 = mDec2Bin(CStr(Val("0" & CStr(mHex2Dec(hex_text))) * 184))

                pw = Flipper(temp_str3)

                Dim _hex As String = mBin2Hex(pw)
                temp_str3 = CStr(mHex2Dec(_hex))

                temp_str3 = CStr(Val("0" & temp_str3) * 1236)

                hex_text = Right(sn, 6)
                tag_str = mDec2Bin(CStr(mHex2Dec(hex_text) * 184))

                pw = Flipper(tag_str)

                _hex = mBin2Hex(pw)

                tag_str = CStr(mHex2Dec(_hex))

                tag_str = CStr(Val("0" & tag_str) * 1236)
                ' The two results are summed and left-padded with zeros. Taking the right 12
                ' characters also truncates a longer sum.
                temp_str3 = Right("000000000000" & CStr(Val(temp_str3) + Val(tag_str)), 12)

                'start of facility code
                '---------------------------------------------------------

                temp_str2 = fc
                total = 0
                ' The facility code digits are summed. A non-digit character adds 0 because Val
                ' returns 0 for it.
                For l = 1 To Len(temp_str2)
                    total = total + Val(Mid(temp_str2, l, 1))
                Next l

                For l = 1 To Len(temp_str3)
                    ' Each digit becomes the last digit of total plus itself. With fc = "123",
                    ' total is 6, so a 7 becomes "3".
                    Mid(temp_str3, l, 1) = Right(CStr(total + Val(Mid(temp_str3, l, 1))), 1)
                Next l


            Case "REG_PASSWORD_2"

                ' Dashes and spaces are removed from the serial and spaces from the facility code
                ' before both go to xKeyHide.
                temp_str3 = Replace(sn, "-", "")
                temp_str3 = Trim(Replace(temp_str3, " ", ""))
                fc = Replace(fc, " ", "")


                temp_str3 = UCase(xKeyHide(temp_str3, fc))
                temp_str3 = Replace(temp_str3, "=", "")

                ' Any character that is not A–Z or 0–9 becomes "I", so only letters and digits
                ' remain.
                For l = 1 To Len(temp_str3)

                    Select Case Asc(Mid(temp_str3, l, 1))

                        Case 65 To 90 'A-Z
                        Case 48 To 57 '0-9
                        Case Else
                            Mid(temp_str3, l, 1) = "I"
                    End Select

                Next l


                temp_str3 = Replace(temp_str3, "O", "S")

                temp_str3 = Replace(temp_str3, "0", "R")

                ' A 12-character string comes back unchanged. A 16-character one keeps its first
                ' eight and last four characters. A 10-character "ABCDEFGHIJ" becomes
                ' "ABCDEFGHGHIJ" because the slices overlap.
                temp_str3 = Left(temp_str3, 4) & Mid(temp_str3, 5, 4) & Right(temp_str3, 4)

        End Select

        Gen_RegKey = temp_str3

    End Function

    ''' <summary>
    ''' Controls the input at address a and logs it under module_id. Cmd 0 and 1 toggle bypass or
    ''' shunt, 3–6 act on the reader whose door contact is this input, 2 does nothing, and 7 sends a
    ''' command without an audit entry.
    ''' </summary>
    Public Sub Inputs(ByVal cmd As Short, ByRef a As String, ByVal module_id As Short)

        On Error GoTo ErrHandler

        Dim lx As String = ""
        Dim ldriver_path As String = ""
        Dim lxddd As String = ""
        Dim lDriver_Type As Short
        Dim lInput_Type As Short
        Dim l_Sub_Board_Num As String = ""

        Dim v As Integer, v2 As Integer


        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        ' With a = "2.5.1.I03", dnum is 2, lxddd is "005", the sub-board is "1" and the input
        ' number is 3.
        v = InStr(a, ".")
        v2 = InStr(v + 1, a, ".")

        Dim dnum As Short = CType(Val(Microsoft.VisualBasic.Left(a, v - 1)), Short)
        ldriver_path = RemotePath & "\Drivers\" & dnum
        lxddd = Microsoft.VisualBasic.Right("000" & Mid(a, v + 1, v2 - (v + 1)), 3)

        lDriver_Type = Return_Controller_Type(Microsoft.VisualBasic.Left(a, v - 1) & "." & Val(lxddd))

        v = InStr(v2 + 1, a, ".")

        l_Sub_Board_Num = Mid(a, v2 + 1, v - (v2 + 1))

        ' This takes the first "I" in the whole address, so the input number is read from just
        ' after it.
        v = InStr(a, "I")

        lInput_Type = CType(Val(Mid(a, v + 1, 3)), Short)

        Select Case cmd

            Case 0, 1
                Select Case lDriver_Type

                    Case 12000, 16000
                        ' The point number is sub-board * 16 + input, so sub-board "2" with input
                        ' 5 sends 37.
                        lx = "306 " & lxddd & " " & CStr(Val("0" & l_Sub_Board_Num) * 16 + lInput_Type) & " " & cmd


                    Case 14000 To 14999
                        Dim rs As New recordset
                        Dim ii As String = ""
                        rs.ActiveConnection = DB_Hardware
                        rs.CursorType = CursorTypeEnum.adOpenStatic
                        rs.LockType = LockTypeEnum.adLockOptimistic
                        rs.CursorLocation = CursorLocationEnum.adUseClient

                        ' For 14000-series types the state lives in the database: lx stays empty
                        ' and only the device's shunt_time is rewritten.
                        rs.Open(TSQL("select shunt_time from devices where address = '" & Replace(a, "'", "''") & "'"))
                        If Not rs.EOF Then
                            ii = Dec2Bin("0" & rs.Fields("shunt_time").Value)
                            ' The lowest binary bit of shunt_time is replaced by Abs(cmd - 1): cmd
                            ' 0 sets it to 1 and cmd 1 clears it.
                            ii = Microsoft.VisualBasic.Left(ii, Len(ii) - 1)
                            ' The flipped value is used only for shunt_time, so a 14000-series
                            ' input still logs 650 + cmd.
                            ii = ii & CStr(Math.Abs(cmd - 1))
                            ii = Bin2Hex(ii)
                            ii = CStr(Hex2Dec(ii))

                            DB_Hardware.Execute(CStr(TSQL("UPDATE devices SET [shunt_time] = " & ii & " where address = '" & Replace(a, "'", "''") & "'")))
                        End If
                        rs.Close()

                    Case 11000, 11001, 11002, 11003

                        If cmd = 0 Then
                            lx = "330 " & lxddd & " unbypass " & lInput_Type
                        Else
                            lx = "330 " & lxddd & " bypass " & lInput_Type
                        End If

                    Case 17000

                        If cmd = 0 Then
                            ' The sub-board and input are joined as text, not added. Sub-board "1"
                            ' with input 5 gives "00015", cut to "015".
                            lx = "001 " & lxddd & " !Y" & Microsoft.VisualBasic.Right("000" & l_Sub_Board_Num & lInput_Type, 3)
                        Else
                            lx = "001 " & lxddd & " !X" & Microsoft.VisualBasic.Right("000" & l_Sub_Board_Num & lInput_Type, 3)
                        End If

                End Select


                ' These calls run for every driver type. For types with no case above, and for the
                ' 14000 series, lx is still empty when sent and logged.
                Call DynScrn_Req(ldriver_path, lx, "")
                Call Audit_Log(module_id, 650 + cmd, a, "", "")
            Case 2

            Case 3, 4, 5, 6

                Dim Sub_Board_Addr As Short
                Dim rs As New recordset
                rs.ActiveConnection = DB_Hardware
                rs.CursorType = CursorTypeEnum.adOpenStatic
                rs.LockType = LockTypeEnum.adLockOptimistic
                rs.CursorLocation = CursorLocationEnum.adUseClient
                ' Finds a reader on the same driver and controller whose strike sub-controller is
                ' this sub-board and whose door contact is this input. Only the first row is used.
                rs.Open(TSQL("select address,default_reader_mode from devices where address like '" & CStr(dnum) & "." & CStr(Val(lxddd)) & ".%.R%' and Door_Strike_Sub_Controller = " & CStr(Val(l_Sub_Board_Num)) & " and Door_Contact_Address = " & lInput_Type & ""))
                If Not rs.EOF Then
                    ' The reader is taken from the last character of its address, counted from
                    ' zero. A ".R2" reader gives 1, and if no reader matches it stays 0.
                    Sub_Board_Addr = Val("0" & Microsoft.VisualBasic.Right(rs.Fields("address").Value, 1)) - 1
                End If
                rs.Close()

                Select Case cmd
                    Case 3, 4
                        ' Abs(cmd - 4) maps cmd 3 to 1 and cmd 4 to 0. Sub-board "1" with reader
                        ' index 1 gives target 3. The 310 branch maps cmd 5 and 6 the same way.
                        lx = "309 " + lxddd + " " + CStr(Val("0" & l_Sub_Board_Num) * 2 + Sub_Board_Addr) & " " & CStr(Math.Abs(cmd - 4))
                        Call DynScrn_Req(ldriver_path, lx, "")
                        ' The audit codes run 670–673 for cmd 3–6.
                        Call Audit_Log(module_id, 667 + cmd, a, "", "")

                    Case 5, 6
                        lx = "310 " + lxddd + " " + CStr(Val("0" & l_Sub_Board_Num) * 2 + Sub_Board_Addr) & " " & CStr(Math.Abs(cmd - 6))
                        Call DynScrn_Req(ldriver_path, lx, "")
                        Call Audit_Log(module_id, 667 + cmd, a, "", "")

                End Select

            Case 7
                lx = "401 " & lxddd & " " & lInput_Type
                Call DynScrn_Req(ldriver_path, lx, "")

        End Select

        System.Windows.Forms.Cursor.Current = Cursors.Arrow()


        Exit Sub

ErrHandler:
        Call SHOW_ERR(Err.Number, Err.Description)

Resume Next

    End Sub


    Public Sub ComputerNameAPI()

        ' Stores the machine name in upper case in the shared ComputerName field.
        ComputerName = UCase(System.Environment.MachineName)

    End Sub

    Public Function mBin2Hex(ByVal inp As String) As String

        On Error Resume Next
        ' Each m-prefixed wrapper suppresses errors from its conversion. The string versions
        ' return "" on failure because they are cleared first.
        mBin2Hex = ""
        mBin2Hex = Bin2Hex(inp)
        '------------------------------------------------------
    End Function

    Public Function mDec2Bin(ByVal inp As String) As String


        On Error Resume Next
        mDec2Bin = ""
        mDec2Bin = Dec2Bin(inp)
        '-----------------------------------------------------
    End Function

    Public Function mHex2Bin(ByRef inp As String) As String


        On Error Resume Next
        mHex2Bin = ""
        mHex2Bin = Hex2Bin(inp)
        '-----------------------------------------------------
    End Function

    Public Function mHex2Dec(ByRef inp As String) As Double


        On Error Resume Next
        ' On failure this returns 0, the default for Double.
        mHex2Dec = Hex2Dec(inp)
        '-----------------------------------------------------
    End Function


    ''' <summary>
    ''' Returns the description of the device at address dd. When no row matches, reading the field
    ''' raises an error that is shown, and Resume Next leaves the result empty.
    ''' </summary>
    Public Function get_acr_name(ByVal dd As String) As String
        get_acr_name = ""
        On Error GoTo Get_Out
        Dim acrs As New recordset
        'access
        acrs.ActiveConnection = DB_Hardware
        acrs.CursorType = CursorTypeEnum.adOpenForwardOnly
        acrs.LockType = LockTypeEnum.adLockOptimistic
        acrs.CursorLocation = CursorLocationEnum.adUseClient
        acrs.Open(TSQL("select description from devices where address = '" & Replace(dd, "'", "''") & "'"))
        get_acr_name = "" & acrs.Fields("description").Value
        acrs.Close()
        Exit Function
Get_Out:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next

    End Function

    '-------------------------------------------------------------
    Public Function Get_ACL_Desc(ByVal a As Short, ByVal r As Short)

        ' Has no declared return type, so it returns Object. It returns "" when no description
        ' exists for this ACL and region.
        On Error Resume Next

        Dim acds As New recordset
        acds.ActiveConnection = DB_Hardware
        acds.CursorType = CursorTypeEnum.adOpenForwardOnly
        acds.LockType = LockTypeEnum.adLockOptimistic
        acds.CursorLocation = CursorLocationEnum.adUseClient

        'access
        acds.Open(TSQL("select description from ACL_Descriptions where ACL_ID = " & a & " and region_id = " & r))

        ' gbl_errnum is cleared before db_err_proc is consulted. A true result from db_err_proc
        ' returns "".
        gbl_errnum = 0
        If Not acds.EOF Then
            If db_err_proc() Then
                Get_ACL_Desc = ""
                acds.Close()
                Exit Function
            End If

            Get_ACL_Desc = "" & acds.Fields("description").Value
        Else
            Get_ACL_Desc = ""
        End If

        acds.Close()
    End Function

    '-------------------------------------------------------------
    Public Function get_ACR_GroupName(ByVal n As Short, ByVal r As Short) As String

        ' Same pattern as Get_ACL_Desc, reading ACR group descriptions for group n in region r.
        On Error Resume Next

        get_ACR_GroupName = ""
        Dim acladesc As New recordset
        acladesc.ActiveConnection = DB_Hardware
        acladesc.CursorType = CursorTypeEnum.adOpenForwardOnly
        acladesc.LockType = LockTypeEnum.adLockOptimistic
        acladesc.CursorLocation = CursorLocationEnum.adUseClient
        acladesc.Open(TSQL("select description from ACRG_Descriptions where acrg_id = " & CStr(n) + " and region_id = " & r))

        gbl_errnum = 0
        If Not acladesc.EOF Then
            If db_err_proc() Then
                get_ACR_GroupName = ""
                acladesc.Close()
                Exit Function
            End If

            get_ACR_GroupName = "" & acladesc.Fields("description").Value
        Else
            get_ACR_GroupName = ""
        End If

        acladesc.Close()

    End Function

    '-------------------------------------------------------------
    Public Function get_ts_name(ByVal tms As Short, ByVal r As Short)

        On Error Resume Next

        Dim rs As New recordset
        ' Time schedule descriptions are read from DB_Access, not DB_Hardware.
        rs.ActiveConnection = DB_Access
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        rs.Open(TSQL("select description from timeschedule_descriptions where TimeSchedule_ID = " & CStr(tms) + " and region_id = " & r))

        ' There is no EOF check. If no row matches, the field read fails, Resume Next skips this
        ' assignment, and the untyped result stays Nothing rather than "".
        get_ts_name = "" & rs.Fields("description").Value

        rs.Close()

        Exit Function

    End Function


End Class
