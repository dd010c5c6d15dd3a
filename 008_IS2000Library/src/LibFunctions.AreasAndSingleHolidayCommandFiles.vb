' Builds controller command files for area settings and for one holiday, and delivers them to each
' controller's driver folder. Both methods read rows from the DB_Hardware and DB_Access recordsets
' and write text command lines to a local temp file named with RandNum. They copy that file to
' RemotePath\Drivers\<driver>\Commands under a name made from lastmod(), ComputerName and the
' controller address, then delete the temp file. They share the same controls: Cancel_Flag is
' checked per row, db_err_proc aborts on database errors, DLMeter_MSG carries progress text, and
' hide_ani runs on every exit path.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO.Ports
Imports System.Security.Cryptography.X509Certificates

Imports System.Runtime.InteropServices

Imports System.ComponentModel
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Runtime.CompilerServices
Imports System.IO

Partial Public Class LibFunctions

    ''' <summary>
    ''' Writes "121" area command lines for polled 12000/16000 controllers. SCP_ADR "I" selects
    ''' every polled controller; any other value names one controller address. mm above zero sends
    ''' only that area number; zero sends all areas. The mk and ma parameters are not read here.
    ''' </summary>
    Public Sub I_Areas(ByVal SCP_ADR As String, Optional ByVal mm As Short = 0, Optional ByVal mk As Double = 0, Optional ByVal ma As Short = 0)
        Dim errmsg As String = ""

        ' The dbErr1 handler reports the error and resumes at the following statement, so a
        ' failing row does not stop the remaining controllers.
        On Error GoTo dbErr1

        Dim rs, rs1 As ADODB.Recordset
        Dim o_fn, s_line As String
        Dim stat As String = ""
        Dim temp_path As String = ""

        gbl_errnum = 0
        DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31913)
        rs = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Quotes in SCP_ADR are doubled before they go into the SQL text. When SCP_ADR is "I", the
        ' address condition is dropped completely.
        rs.Open(TSQL("select * from controllers where " & IIf(SCP_ADR = "I", "", "address = '" & Microsoft.VisualBasic.Replace(SCP_ADR, "'", "''") & "' and ") & "poll = 1 and (controller_type = '12000' or controller_type = '16000' or controller_type like '14%')"))
        Dim x As Double
        Dim chan, ccc, vvv As Short
        Dim bt, ct As Short
        Dim dr_adr, j As Single
        If Not rs.EOF Then
            ' Only the first row's type is tested. When it is 12000 or 16000, the loop processes
            ' every returned row; otherwise nothing is written.
            ct = rs.Fields("controller_type").Value
            Select Case ct
                Case 12000, 16000
                    gbl_errnum = 0
                    Do While rs.EOF = False
                        ' db_err_proc returning True ends the download at once, with the animation
                        ' hidden.
                        If db_err_proc() = True Then
                            hide_ani()
                            Exit Sub
                        End If
                        j = Val("0" & rs.Fields("controller_address").Value)
                        stat = rs.Fields("address").Value
                        ' The driver number is the part of the address before the first dot, so
                        ' "3.12" gives 3.
                        dr_adr = Val(Microsoft.VisualBasic.Left(stat, InStr(stat, ".") - 1))
                        temp_path = RemotePath & "\Drivers\" & dr_adr

                        If Len(temp_path) > 0 Then
                            rs1 = New ADODB.Recordset
                            rs1.ActiveConnection = DB_Hardware
                            rs1.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                            rs1.LockType = ADODB.LockTypeEnum.adLockOptimistic
                            rs1.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            ' In "I" mode the area rows are found by rebuilding the address from
                            ' the driver and controller numbers, e.g. 3 and 12 give "3.12".
                            ' Otherwise SCP_ADR is used directly.
                            Select Case SCP_ADR
                                Case "I"
                                    rs1.Open(TSQL("select * from area_control where controller_address = '" & dr_adr & "." & j & "' order by area_number"))
                                Case Else
                                    If mm > 0 Then
                                        rs1.Open(TSQL("select * from area_control where controller_address = '" & Microsoft.VisualBasic.Replace(SCP_ADR, "'", "''") & "' and area_number = " & mm))
                                    Else
                                        rs1.Open(TSQL("select * from area_control where controller_address = '" & Microsoft.VisualBasic.Replace(SCP_ADR, "'", "''") & "' order by area_number"))
                                    End If
                            End Select
                            If Not rs1.EOF Then
                                x = 0
                                ' x stays 0 and is written as the second field of each command
                                ' line.
                                chan = FreeFile()

                                FileOpen(chan, LocalPath & "\area" & RandNum & ".tmp", OpenMode.Output)

                                If mm > 0 Then
                                    'write out the single driver command
                                    PrintLine(chan, "121 " & x & " " & j & " " & Val("0" & rs1.Fields("area_Number").Value) & " " & Val("0" & rs1.Fields("multi_occupancy").Value) & " " & Val("0" & rs1.Fields("access_control").Value) & " " & Val("0" & rs1.Fields("occupancy_control").Value) & " " & Val("0" & rs1.Fields("occupancy_count").Value) & " " & Val("0" & rs1.Fields("maximum_Occupancy").Value) & " " & Val("0" & rs1.Fields("occ_up").Value) & " " & Val("0" & rs1.Fields("occ_down").Value))
                                Else
                                    ' Always writes 255 lines, padding with all-zero entries after
                                    ' the last area row. For example, 3 area rows give 3 real
                                    ' lines and 252 zero lines, which clear stale areas on the
                                    ' controller.
                                    For ccc = 0 To 254
                                        If rs1.EOF = False Then
                                            PrintLine(chan, "121 " & x & " " & j & " " & Val("0" & rs1.Fields("area_Number").Value) & " " & Val("0" & rs1.Fields("multi_occupancy").Value) & " " & Val("0" & rs1.Fields("access_control").Value) & " " & Val("0" & rs1.Fields("occupancy_control").Value) & " " & Val("0" & rs1.Fields("occupancy_count").Value) & " " & Val("0" & rs1.Fields("maximum_Occupancy").Value) & " " & Val("0" & rs1.Fields("occ_up").Value) & " " & Val("0" & rs1.Fields("occ_down").Value))
                                            rs1.MoveNext()
                                        Else
                                            'fill in with zeros to clear extras in the file
                                            PrintLine(chan, "121 " & x & " " & j & " " & Val("0") & " " & Val("0") & " " & Val("0") & " " & Val("0") & " " & Val("0") & " " & Val("0") & " " & Val("0") & " " & Val("0"))
                                        End If
                                    Next
                                End If

                                FileClose(chan)

                                ' The controller address is padded to three digits in both the
                                ' name and the extension, so j = 7 gives "...007_D.007".
                                FileCopy(LocalPath & "\area" & RandNum & ".tmp", temp_path & "\Commands\area" & lastmod() & ComputerName & Microsoft.VisualBasic.Right("000" & j, 3) & "_D." & Microsoft.VisualBasic.Right("000" & j, 3))
                                Kill(LocalPath & "\area" & RandNum & ".tmp")
                            End If

                            rs1.Close()
                        End If
                        rs.MoveNext()

                        ' Cancellation is checked after each controller. It also calls Cancel_All
                        ' and sets Cancel_Download, then closes rs before leaving.
                        If Cancel_Flag = True Then
                            Call Cancel_All()
                            Cancel_Download = True
                            hide_ani()
                            rs.Close()
                            Exit Sub
                        End If
                    Loop
            End Select
        End If

        rs.Close()
ExitHere:
        DLMeter_MSG = ""

        hide_ani()
        Exit Sub
dbErr1:
        Call SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub


    ''' <summary>
    ''' Sends holiday hid of region Regs as a "1104" command to each polled 12000, 16000, 19xx or
    ''' 24xx controller at the region's address. Each controller gets its own file.
    ''' </summary>
    Public Sub Is_holidays(ByVal hid As Short, ByVal Regs As Short)

        On Error GoTo dbErr1

        Dim rs As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        Dim rs3 As ADODB.Recordset
        Dim rs1 As ADODB.Recordset
        Dim temp_path As String = ""

        Dim mys As String = ""
        Dim ndate As String = ""
        Dim f_num As Short

        ' One file number is taken once and reused for every open and close of the temp file.
        f_num = FreeFile()
        rs = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(TSQL("select * from regions where region_id = " & Regs))
        Dim x As Double
        Dim bt As Short
        Dim k As Short
        Dim q As Short

        Dim stat As String = ""
        Dim rec As String = ""
        Dim msg As String = ""
        Dim Sday, Smon, Syear, Sdura As String
        ' hols holds indices 0 to 100, so an hid outside that range raises an error that goes to
        ' dbErr1.
        Dim hols(100) As String
        Dim utt As String = ""
        gbl_errnum = 0
        Do While rs.EOF = False
            If db_err_proc() = True Then
                hide_ani()
                Exit Sub
            End If
            ' Any recordset left open from the previous pass is closed before the variable is
            ' reused.
            If rs2 IsNot Nothing Then rs2.Close()
            rs2 = New ADODB.Recordset
            rs2.ActiveConnection = DB_Access
            rs2.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs2.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs2.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The holiday itself comes from DB_Access, while regions and controllers come from
            ' DB_Hardware.
            rs2.Open(TSQL("select * from holidays where holiday_id = " & hid & " and region_id = " & Regs))
            If Not rs2.EOF Then
                DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31912)
                x = 0

                ndate = "" & rs2.Fields("holiday_date").Value
                ' The date text is split by position. For "12/25/2024" this gives "-1 2024 12 25",
                ' followed by the duration and the type.
                hols(hid) = "-1 " & Microsoft.VisualBasic.Right("0000" & ndate, 4) & " " & Microsoft.VisualBasic.Left(ndate & "00", 2) & " " & Microsoft.VisualBasic.Mid(ndate, 4, 2) & " " & rs2.Fields("holiday_duration").Value & " " & rs2.Fields("holiday_type").Value
                ' The 24000 format uses the date formatted with the MMM/dd/yyyy pattern and the
                ' duration as a number.
                utt = Microsoft.VisualBasic.Format(ndate, "MMM/dd/yyyy") & " " & Val("0" & rs2.Fields("holiday_duration").Value)


                If rs3 IsNot Nothing Then rs3.Close()
                rs3 = New ADODB.Recordset
                rs3.ActiveConnection = DB_Hardware
                rs3.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                rs3.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rs3.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' Controllers are matched on the address field of the current region row, with
                ' quotes doubled.
                rs3.Open(TSQL("select * from controllers where poll = 1 and (controller_type = '12000' or controller_type = '16000' or controller_type like '19%' or controller_type like '24%') and address = '" & Microsoft.VisualBasic.Replace("" & rs.Fields("address").Value, "'", "''") & "'"))

                gbl_errnum = 0
                Do While rs3.EOF = False
                    If db_err_proc() = True Then
                        hide_ani()
                        Exit Sub
                    End If

                    k = Val("0" & rs3.Fields("controller_address").Value)
                    q = Val("0" & rs3.Fields("physical_address").Value)
                    stat = rs3.Fields("address").Value
                    ' The driver number again comes from the address text before its first dot.
                    bt = Val(Microsoft.VisualBasic.Left(stat, InStr(stat, ".") - 1))

                    If rs1 IsNot Nothing Then rs1.Close()
                    rs1 = New ADODB.Recordset
                    rs1.ActiveConnection = DB_Hardware
                    rs1.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                    rs1.LockType = ADODB.LockTypeEnum.adLockOptimistic
                    rs1.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    rs1.Open(TSQL("select * from drivers where driver_id = " & bt))
                    stat = RemotePath & "\Drivers\" & bt
                    If Len(stat) > 0 Then
                        FileOpen(f_num, LocalPath & "\hol" & RandNum & ".tmp", OpenMode.Output)
                        ' 12000, 16000 and 19000 receive the positional hols string, and 24000
                        ' receives utt. Any other 19xx or 24xx type leaves the file empty, yet it
                        ' is still copied.
                        Select Case Val(rs3.Fields("controller_type").Value)
                            Case 12000, 16000, 19000
                                'no holidays for 12000 and 16000 controllers just send holiday on the last year of the .hol file
                                msg = "1104 " & x & " " & k & " " & hols(hid)
                                PrintLine(f_num, msg)
                            Case 24000
                                msg = "1104 " & x & " " & k & " " & utt
                                PrintLine(f_num, msg)
                        End Select
                        FileClose(f_num)

                        ' The name ends with the three-digit controller address and "_U.cm3", e.g.
                        ' k = 7 gives "...007_U.cm3".
                        FileCopy(LocalPath & "\hol" & RandNum & ".tmp", stat & "\Commands\" & lastmod() & ComputerName & Microsoft.VisualBasic.Right("000" & k, 3) & "_U.cm3")
                        Kill(LocalPath & "\hol" & RandNum & ".tmp")
                    End If
                    rs3.MoveNext()
                    ' On cancel, every recordset that exists is closed before leaving.
                    If Cancel_Flag = True Then
                        hide_ani()
                        If rs2 IsNot Nothing Then rs2.Close()
                        rs.Close()
                        If rs3 IsNot Nothing Then rs3.Close()
                        If rs1 IsNot Nothing Then rs1.Close()
                        Exit Sub
                    End If
                Loop

            End If

            rs.MoveNext()
            ' Cancellation is checked again after each region row.
            If Cancel_Flag = True Then
                hide_ani()
                If rs2 IsNot Nothing Then rs2.Close()
                rs.Close()
                If rs3 IsNot Nothing Then rs3.Close()
                If rs1 IsNot Nothing Then rs1.Close()
                Exit Sub
            End If
        Loop
        ' Normal completion closes all four recordsets; rs2, rs3 and rs1 may still be Nothing if
        ' no holiday row was found.
        If rs2 IsNot Nothing Then rs2.Close()
        rs.Close()
        If rs3 IsNot Nothing Then rs3.Close()
        If rs1 IsNot Nothing Then rs1.Close()

ExitHere:
        DLMeter_MSG = ""

        hide_ani()
        Exit Sub
' After reporting, Resume Next continues with the next statement, so processing goes on past the
' failed line.
dbErr1:
        Call SHOW_ERR(Err.Number, Err.Description)
        Resume Next

    End Sub

End Class
