' Writes time-schedule command files for the controllers of one region. Is_Time reads the
' controllers table from DB_Hardware and keeps each controller whose Region_Return key equals
' Regs. For each one it reads schedule ts's rows for that region from DB_Access in interval order.
' It then writes one "1103" line to a temporary file under LocalPath, copies that file into the
' controller's Commands folder under RemotePath\Drivers, and deletes the temporary file. Progress
' goes to DLMeter_Val, and db_err_proc or Cancel_Flag end the run between controllers.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class LibFunctions

    ''' <summary>
    ''' ts selects the schedule rows and appears in the 12000-family header. tsm appears in the
    ''' 24000 header and decides which rows are consumed. Regs filters both controllers and schedule
    ''' rows.
    ''' </summary>
    Public Sub Is_Time(ByVal ts As Short, ByVal tsm As String, ByVal Regs As Short)
        ' Any runtime error is reported through SHOW_ERR, then execution resumes at the following
        ' statement, so the loop keeps going.
        On Error GoTo ERROR_HANDLER
        Dim tmp_msg, msg As String
        Dim RS, RS1 As ADODB.Recordset
        Dim swflash_ADDR, swflash_ADDR1 As String
        Dim physical_address As Short
        Dim swflash_ID As Short
        Dim percentage, percentage_inc As Single
        Dim response, total As Short
        Dim A, t1 As Short

        Dim f_val As Short
        Dim ms, ms1 As String
        Dim ms_val As Double
        Dim ms_5 As Short

        tmp_msg = ""
        msg = ""

        RS1 = New ADODB.Recordset
        With RS1
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The 19% and 24% patterns admit any type starting with those digits, but a line is
            ' written only when the type's value exactly equals a Select Case value. Any other
            ' matching controller gets an empty command file.
            .Open(TSQL("select site,controller_type,address,controller_address,physical_address from controllers where controller_type = '12000' or controller_type = '16000' or controller_type like '19%' or controller_type like '24%' or controller_type = '22000'"))
        End With
        If RS1.EOF = False Then
            DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31911)
            gbl_errnum = 0
            Do While RS1.EOF = False
                ' db_err_proc is checked before each controller, and a True result ends the run.
                If db_err_proc() Then
                    hide_ani()
                    Exit Sub
                End If
                swflash_ADDR1 = RS1.Fields("address").Value
                ' Keeps the part before the first dot as a number: "003.1" gives "003", which
                ' gives 3, which gives "3". An address without a dot makes Left receive -1 and
                ' raise, which lands in the handler.
                swflash_ADDR = CStr(Val((Microsoft.VisualBasic.Left(swflash_ADDR1, InStr(swflash_ADDR1, ".") - 1))))
                swflash_ADDR1 = RemotePath & "\Drivers\" & swflash_ADDR
                ' Prefixing "0" makes Val read an empty field as 0.
                physical_address = Val("0" & RS1.Fields("CONTROLLER_ADDRESS").Value)
                response = 0
                f_val = 0
                ms = ""
                ms_5 = 0

                swflash_ID = CShort(Val("0" & RS1.Fields("PHYSICAL_ADDRESS").Value))
                A = CShort(Val("0" & RS1.Fields("controller_type").Value))

                ' The region key joins the trimmed address and the controller address, for example
                ' "3.7".
                If Region_Return(swflash_ADDR & "." & CStr(physical_address)) = Regs Then
                    ' RandNum from lastmod() keeps this pass's temporary file name apart from
                    ' others.
                    RandNum = CStr(lastmod())
                    response = FreeFile
                    FileOpen(response, LocalPath & "\time" & physical_address & RandNum & ".tmp", OpenMode.Output)
                    percentage = 0
                    RS = New ADODB.Recordset
                    With RS
                        .ActiveConnection = DB_Access
                        .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                        .LockType = ADODB.LockTypeEnum.adLockOptimistic
                        .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                        .Open(TSQL("select * FROM timeschedules where timeschedule_id = " & ts & " and region_id = " & Regs & " order by [interval]"))
                    End With
                    ' A schedule with no rows writes no line, but the empty file is still copied
                    ' and deleted.
                    If RS.EOF = False Then
                        Select Case A
                            ' Twelve slots follow a fixed "2 12" header, each slot sent as mask,
                            ' begin minutes, end minutes.
                            Case 12000, 16000, 19000, 22000
                                tmp_msg = "1103 " & CStr(percentage) & " " & physical_address & " " & ts & " 2 12"
                                msg = ""
                                For t1 = 1 To 12
                                    ms_val = 0
                                    f_val = "0"
                                    ms_5 = "0"
                                    ' Past the last row a slot is sent empty, as 0 0 0.
                                    If RS.EOF Then
                                        msg = msg & " 0 0 0 "
                                        Continue For
                                    End If
                                    ' Times are stored as HHMM, padded to four digits and
                                    ' converted to minutes since midnight: 830 gives "0830", which
                                    ' gives 8*60+30 = 510.
                                    f_val = 60 * Val(Left(Right("0000" & RS.Fields("begin_time").Value, 4), 2)) + Val(Right(Right("0000" & RS.Fields("begin_time").Value, 4), 2)) & ""
                                    ms_5 = 60 * Val(Left(Right("0000" & RS.Fields("end_time").Value, 4), 2)) + Val(Right(Right("0000" & RS.Fields("end_time").Value, 4), 2)) & ""
                                    ' Builds a 16-character bit string from the right eight
                                    ' characters of holiday's Dec2Bin form, a 0, then Saturday
                                    ' down to Sunday. Each day contributes the first character of
                                    ' its field, or "0" when the field is empty.
                                    ms = Right("00000000" & Dec2Bin(Val("0" & RS.Fields("holiday").Value)), 8) & _
                                        "0" & _
                                        Left(RS.Fields("saturday").Value & "0", 1) & _
                                        Left(RS.Fields("friday").Value & "0", 1) & _
                                        Left(RS.Fields("thursday").Value & "0", 1) & _
                                        Left(RS.Fields("wednesday").Value & "0", 1) & _
                                        Left(RS.Fields("tuesday").Value & "0", 1) & _
                                        Left(RS.Fields("monday").Value & "0", 1) & _
                                        Left(RS.Fields("sunday").Value & "0", 1)
                                    ' A slot whose begin and end are both zero sends a zero mask
                                    ' whatever days are set.
                                    If (Val(f_val) = 0) And (Val(ms_5) = 0) Then
                                        ms = StrDup(16, "0")
                                    End If

                                    ms_val = 0
                                    ' The bit string goes through Bin2Hex and Hex2Dec to become
                                    ' the decimal value sent.
                                    ms1 = Bin2Hex(ms)
                                    ms_val = Hex2Dec(ms1)
                                    msg = msg & " " & ms_val & " " & f_val & " " & ms_5 & " "
                                    RS.MoveNext()
                                Next
                                ms = tmp_msg & msg
                                ' The 12000-family line ends with an extra " 0".
                                PrintLine(response, ms & " 0")
                            Case 24000
                                tmp_msg = "1103 " & CStr(percentage) & " " & physical_address & " " & tsm & ""
                                msg = ""
                                ' Always five slots, numbered 1 to 5 in the output.
                                For total = 1 To 5
                                    f_val = If(RS.EOF, -1, RS.Fields("timeschedule_id").Value)
                                    ' Only rows matching tsm are consumed. Any other position, or
                                    ' one past the last row (-1), gets a zero entry and leaves the
                                    ' row for the next slot.
                                    If tsm = f_val Then
                                        ' Here times are sent as stored, with no conversion to
                                        ' minutes.
                                        f_val = Val("0" & RS.Fields("begin_time").Value)
                                        ms_5 = Val("0" & RS.Fields("end_time").Value)

                                        ms = "0 0 0 0 0 0 0 0"
                                        ' Holiday is cut to the last character of its Dec2Bin
                                        ' form. The days are sent as separate numbers, Saturday
                                        ' first.
                                        ms = Right("00000000" & Dec2Bin(Val("0" & RS.Fields("holiday").Value)), 1) & " " & _
                                            Val("0" & RS.Fields("saturday").Value) & " " & _
                                            Val("0" & RS.Fields("friday").Value) & " " & _
                                            Val("0" & RS.Fields("thursday").Value) & " " & _
                                            Val("0" & RS.Fields("wednesday").Value) & " " & _
                                            Val("0" & RS.Fields("tuesday").Value) & " " & _
                                            Val("0" & RS.Fields("monday").Value) & " " & _
                                            Val("0" & RS.Fields("sunday").Value)

                                        msg = msg & " " & total & " " & f_val & " " & ms_5 & " " & ms
                                        RS.MoveNext()
                                    Else
                                        f_val = 0
                                        ms_5 = 0

                                        ms = "0 0 0 0 0 0 0 0"
                                        msg = msg & " " & total & " " & f_val & " " & ms_5 & " " & ms
                                    End If
                                Next
                                PrintLine(response, tmp_msg & msg)
                        End Select
                    End If
                    FileClose(response)
                    ' The target name is lastmod(), ComputerName, the address padded to three
                    ' digits (7 gives "007") and "time_U.cm3".
                    FileCopy(LocalPath & "\time" & physical_address & RandNum & ".tmp", swflash_ADDR1 & "\Commands\" & lastmod() & ComputerName & Right("000" & physical_address, 3) & "time_U.cm3")
                    Kill(LocalPath & "\time" & physical_address & RandNum & ".tmp")
                    RS.Close()
                End If

                RS1.MoveNext()
                ' The meter is updated after every controller, whether or not it matched the
                ' region.
                percentage = percentage + percentage_inc
                DLMeter_Val(percentage)
                ' Cancel_Flag is checked only between controllers, so a file already being built
                ' is finished first.
                If Cancel_Flag Then
                    hide_ani()
                    Exit Sub
                End If

            Loop
            RS1.Close()
        End If

        DLMeter_MSG = ""
        hide_ani()
        Exit Sub
ERROR_HANDLER:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub

End Class
