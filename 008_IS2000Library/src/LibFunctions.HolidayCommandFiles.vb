' Generates holiday download files for access controllers, one region at a time. The regions come
' from the hardware database: every region when SCP_ADR is "I", otherwise only the region with
' that address. For each region, its holidays are read from the access database and turned into
' three parallel text forms: dated start records, month-name end records and per-day span records.
' Then each polled controller of a supported type in that region gets a temp file in the form its
' type needs, and the file is copied under RemotePath\Drivers\<region number>. Every loop checks
' db_err_proc and Cancel_Flag, closes the recordsets, hides the animation and exits.
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Environment
Imports System.Math

Partial Public Class LibFunctions

    ''' <summary>
    ''' SCP_ADR is either "I" for all regions or a region address string; single quotes are doubled
    ''' before it is placed in SQL.
    ''' </summary>
    Sub I_holidays(ByVal SCP_ADR As String)

        ' Any runtime error is shown by the handler and execution resumes at the following
        ' statement, so a failing line is skipped rather than ending the run.
        On Error GoTo DbErrorHandler

        Dim rs_regions As ADODB.Recordset
        Dim rs_holidays As ADODB.Recordset
        Dim rs_controllers As ADODB.Recordset

        Dim local_var As String = ""
        Dim HOL_DATE As String = ""
        Dim from_str As String = ""
        Dim ch_file As Short
        Dim R#
        Dim region_id, region_num, r_addresss As Single
        Dim hol_cntr, hol_cnt, maxIndex As Short
        Dim Holiday_Type_Bin As String = ""
        Dim hol_val As Short
        Dim hol_date_des As String = ""
        Dim rs_span_cnt, hol_day, max_hol, C, cnt As Short
        Dim hol_list() As String

        gModuleName = "I_Holidays"

        rs_regions = New ADODB.Recordset
        rs_regions.ActiveConnection = DB_Hardware
        rs_regions.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs_regions.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs_regions.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        Select Case SCP_ADR
            Case "I"
                rs_regions.Open(TSQL("select [region_id], [address] from regions order by region_id"))
                DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31912)

            Case Else
                rs_regions.Open(TSQL("select [region_id], [address] from regions where address = '" & Replace(SCP_ADR, "'", "''") & "'"))
                DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31912) & " (" & SCP_ADR & ")"
        End Select

        ' Holiday_Start and Holiday_End are indexed by holiday_id itself, with indexes 0 to 100,
        ' not by record position.
        Dim Holiday_Start(100) As String
        Dim Holiday_End(100) As String

        ' Holiday_Span is filled from index 1 by a running counter, one entry per day per selected
        ' holiday type, and is limited to 255 entries.
        Dim Holiday_Span(255) As String

        gbl_errnum = 0
        Do While Not rs_regions.EOF

            If db_err_proc() Then
                DLMeter_MSG = ""
                CloseOpenRecordsets(rs_regions, rs_holidays, rs_controllers)
                hide_ani()
                Exit Sub
            End If

            region_id = rs_regions("region_id").Value
            ' The arrays are cleared for each region, so a region's controllers never receive
            ' entries left over from the previous region.
            Array.Clear(Holiday_Start, 0, Holiday_Start.Length)
            Array.Clear(Holiday_End, 0, Holiday_End.Length)
            Array.Clear(Holiday_Span, 0, Holiday_Span.Length)

            CloseOpenRecordsets(rs_holidays)
            rs_holidays = New ADODB.Recordset
            rs_holidays.ActiveConnection = DB_Access
            rs_holidays.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs_holidays.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs_holidays.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            rs_holidays.Open(TSQL("select * from holidays where region_id = " & region_id & " order by holiday_id"))
            If Not rs_holidays.EOF Then
                ' Moving to the last record makes RecordCount reliable; hol_cntr is then both the
                ' progress divisor and the highest index written for non-19000 controllers.
                rs_holidays.MoveLast()
                hol_cntr = rs_holidays.RecordCount
                If Do_Not_Show = 0 Then show_ani("filecopy")
                rs_holidays.MoveFirst()

                rs_span_cnt = 1

                ' R stays 0 here and is written as the second field of every 1104 record.
                R = 0
                gbl_errnum = 0
                While Not rs_holidays.EOF
                    If db_err_proc() Then
                        DLMeter_MSG = ""
                        CloseOpenRecordsets(rs_regions, rs_holidays, rs_controllers)
                        hide_ani()
                        Exit Sub
                    End If
                    ' The "0" prefix makes Val return 0 for a null or empty field instead of
                    ' failing.
                    hol_cnt = Val("0" & rs_holidays("holiday_id").Value)
                    HOL_DATE = Trim("" & rs_holidays("holiday_date").Value)

                    ' A missing date becomes the 1900 sentinel, which the checks below treat as no
                    ' holiday; it also fails the current-year test, so all three entries stay
                    ' blank.
                    If HOL_DATE = "" Then
                        HOL_DATE = "01/01/1900"
                    End If

                    ' Years are compared as four-character strings, which orders correctly for
                    ' four-digit years, and dates are assumed to be MM/dd/yyyy. Example:
                    ' "12/25/2030" with duration 2 and type 5 gives "-1 2030 12 25 2 5". Holidays
                    ' in earlier years leave the entry blank.
                    If Right("0000" & HOL_DATE, 4) >= Now.ToString("yyyy") Then
                        Holiday_Start(hol_cnt) = "-1 " & Right("0000" & HOL_DATE, 4) & " " & Left(HOL_DATE & "00", 2) & " " & Mid(HOL_DATE, 4, 2) & " " & Val("0" & rs_holidays("holiday_duration").Value) & " " & Val("0" & rs_holidays("holiday_type").Value)
                    Else
                        Holiday_Start(hol_cnt) = ""
                    End If
                    '---------------------------
                    If HOL_DATE = "01/01/1900" Then
                        Holiday_End(hol_cnt) = ""
                    Else
                        Holiday_End(hol_cnt) = Format(HOL_DATE, "MMM/dd/yyyy") & " " & Val("0" & rs_holidays("holiday_duration").Value)
                    End If

                    If HOL_DATE = "01/01/1900" Then
                        Holiday_Span(rs_span_cnt) = ""
                    Else
                        max_hol = Val("0" & rs_holidays("holiday_duration").Value)
                        ' holiday_type becomes an 8-character binary string, where the k-th
                        ' character from the right selects type k. Example: type 5 gives
                        ' "00000101", which selects types 1 and 3.
                        Holiday_Type_Bin = Right("00000000" & Dec2Bin(rs_holidays("holiday_type").Value), 8)
                        For hol_val = 1 To 8
                            hol_date_des = CDate(HOL_DATE).ToString("MM/dd/yyyy")
                            If Val("0" & Mid(Holiday_Type_Bin, 9 - hol_val, 1)) > 0 Then
                                ' Each selected type emits duration+1 consecutive days, starting
                                ' again from the holiday date each time. Example: 12/25/2030 with
                                ' duration 1 and type 5 gives "1  12 25 2030", "1  12 26 2030", "3
                                ' 12 25 2030", "3  12 26 2030".
                                For hol_day = 0 To max_hol
                                    ' This Exit For leaves only the day loop; the remaining type
                                    ' bits still run but stop at once.
                                    If rs_span_cnt > UBound(Holiday_Span) Then Exit For
                                    Holiday_Span(rs_span_cnt) = CStr(hol_val) & "  " & Left(hol_date_des & "00", 2) & " " & Mid(hol_date_des, 4, 2) & " " & Right(hol_date_des, 4)
                                    hol_date_des = DateAdd("d", 1, hol_date_des).ToString("MM/dd/yyyy")
                                    rs_span_cnt = rs_span_cnt + 1
                                Next
                            End If
                        Next
                    End If
                    '---------------------------
                    rs_holidays.MoveNext()

                    ' Progress is holiday_id divided by the record count, so it reaches 1 when the
                    ' last id equals the count.
                    DLMeter_Val(hol_cnt / hol_cntr)
                    If Cancel_Flag Then
                        Cancel_All()
                        Cancel_Download = True
                        CloseOpenRecordsets(rs_regions, rs_holidays, rs_controllers)
                        hide_ani()
                        Exit Sub
                    End If
                End While

                CloseOpenRecordsets(rs_controllers)
                rs_controllers = New ADODB.Recordset
                rs_controllers.ActiveConnection = DB_Hardware
                rs_controllers.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                rs_controllers.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rs_controllers.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                Select Case SCP_ADR
                    Case "I"
                        ' Only controllers that are polled and have type 12000, 16000, 19000 or a
                        ' type starting with 24 are selected, at the region's address or at the
                        ' address that was passed in.
                        rs_controllers.Open(TSQL("select * from controllers where (controller_type = '12000' or controller_type = '16000' or controller_type = '19000' or controller_type like '24%') and address = '" & Replace("" & rs_regions("address").Value, "'", "''") & "' AND poll = 1"))
                    Case Else
                        rs_controllers.Open(TSQL("select * from controllers where address = '" & Replace(SCP_ADR, "'", "''") & "' and (controller_type = '12000' or controller_type = '16000' or controller_type = '19000' or controller_type like '24%') AND poll = 1"))
                End Select

                gbl_errnum = 0
                While Not rs_controllers.EOF
                    If db_err_proc() Then
                        DLMeter_MSG = ""
                        CloseOpenRecordsets(rs_regions, rs_holidays, rs_controllers)
                        hide_ani()
                        Exit Sub
                    End If
                    r_addresss = Val("0" & rs_controllers("controller_address").Value)
                    C = Val("0" & rs_controllers("physical_address").Value)
                    Dim [cType] As Short = Val("0" & rs_controllers("controller_type").Value)
                    from_str = rs_controllers("address").Value
                    ' The region number is the text before the first dot of the address, so "3.17"
                    ' gives 3. Region_Return must map it and the controller address back to this
                    ' region's id, or the controller is skipped.
                    region_num = Val(Left(from_str, InStr(from_str, ".") - 1))
                    If region_id <> Region_Return(CStr(region_num) & "." & CStr(r_addresss)) Then
                        GoTo skip_region
                    End If

                    ' 19000 controllers get all 255 span slots, including blank ones. Other types
                    ' walk indexes 1 to the record count of the Start and End arrays, which are
                    ' indexed by holiday_id.
                    Select Case [cType]
                        Case 19000
                            maxIndex = 255
                        Case Else
                            maxIndex = hol_cntr
                    End Select

                    from_str = RemotePath & "\Drivers\" & CStr(region_num)
                    If Len(from_str) > 0 Then
                        cnt = 0
                        ch_file = FreeFile()
                        ' One temp file, named with RandNum, is rewritten for each controller and
                        ' deleted after it is copied.
                        FileOpen(ch_file, LocalPath & "\hol" & RandNum & ".tmp", OpenMode.Output)
                        For rs_span_cnt = 1 To maxIndex
                            ' cType is numeric, so a 24-series type other than exactly 24000
                            ' matches no case and produces an empty file.
                            Select Case [cType]
                                Case 12000, 16000
                                    If rs_span_cnt = 1 Then
                                        ' For 12000 and 16000 controllers, a "-1 0 0 0 0 0" record
                                        ' is written first, ahead of the dated holiday records.
                                        PrintLine(ch_file, "1104 " & R & " " & r_addresss & " -1 0 0 0 0 0")
                                    End If
                                    If Holiday_Start(rs_span_cnt) <> "" Then
                                        local_var = "1104 " & R & " " & r_addresss & " " & Holiday_Start(rs_span_cnt)
                                        PrintLine(ch_file, local_var)
                                    End If
                                Case 24000
                                    If Holiday_End(rs_span_cnt) <> "" Then
                                        local_var = "1104 " & R & " " & r_addresss & " " & Holiday_End(rs_span_cnt)
                                        PrintLine(ch_file, local_var)
                                    End If
                                Case 19000
                                    ' Blank span slots still produce a line holding only the "#
                                    ' Holiday n" comment.
                                    PrintLine(ch_file, Holiday_Span(rs_span_cnt) & " # Holiday " & rs_span_cnt)
                            End Select
                        Next
                        FileClose(ch_file)
                        ' Empty files are not copied, for example for a 24000 controller with no
                        ' dated holidays.
                        If FileLen(LocalPath & "\hol" & RandNum & ".tmp") > 0 Then
                            Select Case [cType]
                                Case 12000, 16000, 24000
                                    ' Example name for controller address 7: lastmod() &
                                    ' ComputerName & "hol007_D.007", placed in the region's
                                    ' Commands folder.
                                    FileCopy(LocalPath & "\hol" & RandNum & ".tmp", from_str & "\Commands\" & lastmod() & ComputerName & "hol" & Right("000" & r_addresss, 3) & "_D." & Right("000" & r_addresss, 3))
                                Case 19000
                                    ' 19000 files go directly into the region folder as
                                    ' Holidays_<address>, not into Commands.
                                    FileCopy(LocalPath & "\hol" & RandNum & ".tmp", from_str & "\Holidays_" & r_addresss)
                                Case Else
                                    FileCopy(LocalPath & "\hol" & RandNum & ".tmp", from_str & "\Commands\" & lastmod() & ComputerName & "hol" & Right("000" & r_addresss, 3) & "_D.cm3")
                            End Select
                        End If
                        Kill(LocalPath & "\hol" & RandNum & ".tmp")
                    End If
' Skipped controllers still advance the recordset and go through the cancel check.
skip_region:
                    rs_controllers.MoveNext()
                    If Cancel_Flag Then
                        Cancel_All()
                        Cancel_Download = True
                        CloseOpenRecordsets(rs_regions, rs_holidays, rs_controllers)
                        hide_ani()
                        Exit Sub
                    End If
                    ' Lets the interface process events between controllers.
                    IS2Props_DoEvents()
                End While

            End If

            rs_regions.MoveNext()

            If Cancel_Flag Then
                Cancel_All()
                Cancel_Download = True
                CloseOpenRecordsets(rs_regions, rs_holidays, rs_controllers)
                hide_ani()
                Exit Sub
            End If
        Loop

        ' Normal completion releases all three recordsets and clears the meter message.
        CloseOpenRecordsets(rs_holidays)
        rs_regions.Close()
        CloseOpenRecordsets(rs_controllers)
        DLMeter_MSG = ""
        Erase hol_list

        hide_ani()
        Exit Sub
' Because of Resume Next, execution continues after the error is reported, with whatever state the
' failed line left.
DbErrorHandler:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub

End Class
