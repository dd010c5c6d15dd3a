' Builds command files that download holiday tables and time schedules to controllers of type
' '12000', and places them in each driver's Commands folder under RemotePath. I_RAD_Holidays reads
' the holidays table into an array indexed by holiday id and writes one "1104" line per holiday
' for each matching controller. I_Skeds walks the drivers and their polled controllers, and writes
' one "1103" line for each schedule id found between 1 and 100. Both routines write to a temp file
' under LocalPath, copy it out, delete it, and stamp lines and file names with a single lastmod()
' value. The argument "I" selects every controller, and any other value is a single controller
' address.
Partial Public Class LibFunctions

    ''' <summary>
    ''' Sends the holiday list to controllers, either to one per region address (RAD_ADR = "I") or
    ''' to the controller at RAD_ADR. Errors go to HandleErrors, which reports them and resumes at
    ''' the next statement.
    ''' </summary>
    Sub I_RAD_Holidays(ByVal RAD_ADR As String)
        On Error GoTo HandleErrors
        Dim Hol_rs, Sensors, Skeds, Ctrl_RS As ADODB.Recordset
        Dim CMND, CNT, str1, MyAddress, Rad_PATH As String
        Dim LastModVal As Double
        Dim REGID, ADR, RADNUM, PNTNUM As Single
        Dim CTRL_NUM, I, IFN As Short
        Dim NumHols, HOLNUM As Short
        ' Slots 0–100, indexed by holiday_id, hold the formatted tail of each 1104 command.
        Dim holds(100) As String
        Dim Hol_List() As String

        IFN = FreeFile()

        Hol_rs = New ADODB.Recordset
        With Hol_rs
            .ActiveConnection = Is2_Global.DB_Hardware
            .CursorType = 0
            .LockType = 3
            .CursorLocation = 3
            .Open(TSQL("select region_id, address from regions order by region_id"))
        End With
        Is2_Global.gbl_errnum = 0
        Do Until Hol_rs.EOF
            If Is2_Global.db_err_proc() = True Then Exit Do
            REGID = Hol_rs.Fields("region_id").Value
            CloseOpenRecordsets(Skeds)
            Skeds = New ADODB.Recordset
            With Skeds
                .ActiveConnection = Is2_Global.DB_Hardware
                .CursorType = 0
                .LockType = 3
                .CursorLocation = 3
                .Open(TSQL("select * from holidays"))
            End With
            If Skeds.EOF = False Then
                ' The record count is read after MoveLast. CTRL_NUM becomes the upper bound of the
                ' holiday loop below.
                Skeds.MoveLast()
                CTRL_NUM = Skeds.RecordCount()
                Is2_Global.DLMeter_MSG = "Downloading Holidays for Region " & REGID
                Skeds.MoveFirst()
                ' A single lastmod() value stamps every line and the file name for this batch.
                LastModVal = lastmod()
                Is2_Global.gbl_errnum = 0
                Do Until Skeds.EOF
                    If Is2_Global.db_err_proc() = True Then Exit Sub
                    ' Prefixing "0" makes a null or empty id become 0 instead of failing in Val.
                    NumHols = Val("0" & Skeds.Fields("holiday_id").Value)
                    str1 = "" & Skeds.Fields("holiday_date").Value
                    ' Tracing "12/25" as holiday_date gives "2/25 12 25", which comes from the
                    ' last four characters, the first two, and the two starting at position 4.
                    ' Duration and type are then appended.
                    holds(NumHols) = NumHols & " " & Right("0000" & str1, 4) & " " & _
                                     Left(str1 & "00", 2) & " " & Mid(str1, 4, 2) & " " & Skeds.Fields("holiday_duration").Value & " " & Skeds.Fields("holiday_type").Value
                    Skeds.MoveNext()
                    If Is2_Global.Cancel_Flag = True Then Exit Do
                Loop
                If Is2_Global.Cancel_Flag = True Then Exit Do
                CloseOpenRecordsets(Ctrl_RS)
                Ctrl_RS = New ADODB.Recordset
                With Ctrl_RS
                    .ActiveConnection = Is2_Global.DB_Hardware
                    .CursorType = 0
                    .LockType = 3
                    .CursorLocation = 3
                    ' With "I", the controller is matched to the current region's address.
                    ' Otherwise RAD_ADR is used, with quotes doubled for the SQL literal.
                    Select Case RAD_ADR
                        Case "I"
                            .Open(TSQL("select * from controllers where controller_type = '12000' and address = '" & Replace("" & Hol_rs.Fields("address").Value, "'", "''") & "'"))
                        Case Else
                            .Open(TSQL("select * from controllers where address = '" & Replace(RAD_ADR, "'", "''") & "' and controller_type = '12000'"))
                    End Select

                End With
                Is2_Global.gbl_errnum = 0
                Do Until Ctrl_RS.EOF
                    If Is2_Global.db_err_proc() = True Then Exit Sub
                    ' The controller number is also padded to three digits for the file extension,
                    ' so 7 becomes ".007".
                    RADNUM = Val("0" & Ctrl_RS.Fields("controller_address").Value)
                    MyAddress = Ctrl_RS.Fields("address").Value
                    ' The driver folder number is the text before the first "." in the address, so
                    ' "3.12" gives folder 3.
                    ADR = Val(Left(MyAddress, InStr(MyAddress, ".") - 1))
                    Rad_PATH = RemotePath & "\Drivers\" & ADR
                    If Len(Rad_PATH) > 0 Then
                        FileOpen(IFN, LocalPath & "\hol.tmp", OpenMode.Output, OpenAccess.Default, OpenShare.Default, -1)
                        ' Holiday ids 1 to CTRL_NUM are sent, so ids outside that range are never
                        ' written.
                        For HOLNUM = 1 To CTRL_NUM
                            CMND = "1104 " & LastModVal & " " & RADNUM & " " & holds(HOLNUM)
                            PrintLine(IFN, CMND)
                        Next
                        FileClose(IFN)
                        ' An example target name is ComputerName & LastModVal & ".007" in the
                        ' driver's Commands folder.
                        FileCopy(LocalPath & "\hol.tmp", Rad_PATH & "\Commands\" & ComputerName & LastModVal & "." & Right("000" & RADNUM, 3))
                        Kill(LocalPath & "\hol.tmp")
                    End If
                    Ctrl_RS.MoveNext()
                    If Is2_Global.Cancel_Flag = True Then Exit Do
                Loop
                ' For a single address the download is done once, so the region loop stops after
                ' the first region that has holidays.
                If RAD_ADR <> "I" Then Exit Do
            End If
            Hol_rs.MoveNext()
            If Is2_Global.Cancel_Flag = True Then Exit Do
        Loop
        Skeds.Close()
        Hol_rs.Close()
        If Not Ctrl_RS Is Nothing Then Ctrl_RS.Close()
        Is2_Global.DLMeter_MSG = ""
        Erase Hol_List
        Exit Sub

HandleErrors:
        ' The error is shown, and execution continues with the statement after the one that
        ' failed.
        Is2_Global.SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Sends time schedules 1–100 to every polled '12000' controller of each driver. With a
    ''' specific RAD_ADR, only that controller is sent schedules.
    ''' </summary>
    Sub I_Skeds(ByVal RAD_ADR As String)
        On Error Resume Next

        ' MAIN DATABASE FUNCTION:

        On Error GoTo HandleErrors
        Dim LastModVal, RADNUM As Double

        Dim Skeds, DRV_RS As ADODB.Recordset
        Dim MyDB As Object
        Dim RADHEAD, RAD_CMND, CMND, CNT, STR1, MyAddress, Rad_PATH As String
        Dim TMP_RAD, TMP_NAM, PATH, P_PATH As String
        Dim HOUR, MINUTE, DAY, TIMESCHED As Short
        Dim Ctrl_RS As ADODB.Recordset
        Dim DB_PATH As String
        Dim SCHED_NUM, IFN As Short
        Dim I, DRVNUM, RADDRV, RADCNT As Short
        Dim PNTNUM As Single
        Dim brkstr As String
        Dim INUM, IDRV As Short
        Dim ENDTIME, BEGTIME, INT_RAD As Short


        DRV_RS = New ADODB.Recordset
        With DRV_RS
            .ActiveConnection = Is2_Global.DB_Hardware
            .CursorType = 0
            .LockType = 3
            .CursorLocation = 3
            .Open(TSQL("select driver_id from Drivers"))
        End With

        Is2_Global.gbl_errnum = 0
        Do Until DRV_RS.EOF
            If Is2_Global.db_err_proc() = True Then Exit Sub
            DRVNUM = Val("0" & DRV_RS.Fields("driver_id").Value)
            ' The folder is named by driver_id here, unlike the holiday routine, which uses the
            ' address prefix.
            Rad_PATH = RemotePath & "\Drivers\" & (DRVNUM)
            MyDB = New ADODB.Connection
            MyDB.Open(DB_CNX.Cnn_Hardware)
            Ctrl_RS = New ADODB.Recordset
            With Ctrl_RS
                .ActiveConnection = Is2_Global.DB_Hardware
                .CursorType = 0
                .LockType = 3
                .CursorLocation = 3
                If RAD_ADR = "I" Then
                    .Open(TSQL("select * from controllers where poll = 1 and controller_type = '12000' and driver_id = " & DRVNUM))
                Else
                    .Open(TSQL("select * from controllers where address = '" & Replace(RAD_ADR, "'", "''") & "' and poll = 1 and controller_type = '12000' and driver_id = " & DRVNUM))
                End If
            End With
            If Ctrl_RS.EOF = False Then
                Is2_Global.DLMeter_MSG = "Processing Time Schedules"
                Is2_Global.gbl_errnum = 0
                Do Until Ctrl_RS.EOF
                    If Is2_Global.db_err_proc() = True Then Exit Sub
                    RADNUM = Val("0" & Ctrl_RS.Fields("CONTROLLER_ADDRESS").Value)
                    Is2_Global.DLMeter_MSG = "Downloading Time Schedules for Controller " & RADNUM
                    ' A fresh file number is taken for each controller, and all of that
                    ' controller's schedule lines go into one time.tmp.
                    IFN = FreeFile()
                    FileOpen(IFN, LocalPath & "\time.tmp", OpenMode.Output, OpenAccess.Default, OpenShare.Default, -1)
                    LastModVal = lastmod()
                    ' Each schedule id is queried separately, and ids with no rows produce no
                    ' line.
                    For SCHED_NUM = 1 To 100
                        CloseOpenRecordsets(Skeds)
                        Skeds = New ADODB.Recordset
                        With Skeds
                            .ActiveConnection = Is2_Global.DB_Access
                            .CursorType = 0
                            .LockType = 3
                            .CursorLocation = 3
                            .Open(TSQL("select * FROM timeschedules where timeschedule_id = " & SCHED_NUM))
                        End With
                        Is2_Global.gbl_errnum = 0
                        If Skeds.EOF = False Then
                            If Is2_Global.db_err_proc() = True Then
                                FileClose(IFN)
                                CloseOpenRecordsets(Skeds)
                                Ctrl_RS.Close()
                                DRV_RS.Close()
                                MyDB.Close()
                                Exit Sub
                            End If
                            ' The header carries the command code, batch stamp, controller number,
                            ' schedule id, and the constants 2 and 12, followed by twelve day
                            ' entries.
                            RADHEAD = "1103 " & LastModVal & " " & RADNUM & " " & SCHED_NUM & " 2 12"

                            brkstr = ""
                            ' Each pass reads the current row and then calls MoveNext, so twelve
                            ' consecutive rows for this schedule id are consumed.
                            For DAY = 1 To 12
                                begtime = "0"  'PRR #2296 if none entered, apply midnight (to prevent 9E0 error)
                                endtime = "0"  'PRR #2296 if none entered, apply midnight (to prevent 9E0 error)
                                ' HHMM is converted to minutes after midnight. For example, "930"
                                ' is padded to "0930", giving 9×60 + 30 = 570.
                                begtime = (60 * Val(Left(Right("0000" & Skeds.Fields("begin_time").Value, 4), 2))) + Val(Right(Right("0000" & Skeds.Fields("begin_time").Value, 4), 2))
                                endtime = (60 * Val(Left(Right("0000" & Skeds.Fields("end_time").Value, 4), 2))) + Val(Right(Right("0000" & Skeds.Fields("end_time").Value, 4), 2))
                                ' The first character of each flag field is joined in
                                ' Sunday…Saturday order, then Holiday, giving an eight-character
                                ' string of digits.
                                CMND = Left(Skeds.Fields("sunday").Value, 1) & Left(Skeds.Fields("monday").Value, 1) & Left(Skeds.Fields("tuesday").Value, 1) & Left(Skeds.Fields("wednesday").Value, 1) & Left(Skeds.Fields("thursday").Value, 1) & Left(Skeds.Fields("friday").Value, 1) & Left(Skeds.Fields("saturday").Value, 1) & Left(Skeds.Fields("holiday").Value, 1)

                                '*** Change below to support 8 actions
                                INT_RAD = 0
                                ' Sunday through Saturday take weights 1, 2, 4 … 64, and the
                                ' holiday flag (I = 8) takes 2^8 = 256. For example, Sunday,
                                ' Saturday and holiday set give "10000011", which is 1 + 64 + 256
                                ' = 321.
                                For I = 1 To 8
                                    If I = 8 Then
                                        INT_RAD = INT_RAD + (2 ^ I) * Val(Mid(CMND, I, 1))
                                    Else
                                        INT_RAD = INT_RAD + (2 ^ (I - 1)) * Val(Mid(CMND, I, 1))
                                    End If
                                Next
                                ' Each day contributes "mask begin end" to the line, for example "
                                ' 321 570 1020 ".
                                brkstr = brkstr & " " & INT_RAD & " " & CStr(begtime) & " " & CStr(endtime) & " "
                                'PRR #2190-2193
                                Skeds.MoveNext()
                            Next DAY
                            CMND = RADHEAD & brkstr
                            PrintLine(IFN, CMND)

                        End If
                    Next SCHED_NUM
                    FileClose(IFN)
                    ' "time." in the name keeps this file apart from the holiday file for the same
                    ' controller and stamp.
                    FileCopy(LocalPath & "\time.tmp", Rad_PATH & "\Commands\" & ComputerName & LastModVal & "time." & Right("000" & RADNUM, 3))
                    Kill(LocalPath & "\time.tmp")
                    Ctrl_RS.MoveNext()
                    ' Cancellation is checked only after a controller's file has been copied, so
                    ' no partial file is left.
                    If Is2_Global.Cancel_Flag = True Then Exit Do
                Loop

                Skeds.Close()
            End If
            Ctrl_RS.Close()
            MyDB.Close()
            DRV_RS.MoveNext()
            If Is2_Global.Cancel_Flag = True Then Exit Do
        Loop
        DRV_RS.Close()
        Is2_Global.DLMeter_MSG = ""
        Exit Sub

HandleErrors:
        ' This handler works the same way as the holiday routine's: it reports the error and
        ' resumes at the next statement.
        Is2_Global.SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub
End Class
