' Rebuilds the I/O linker rule script for one controller line and pushes it to the remote driver
' folder. Write_IO_Linker takes a "slot.line" address and gets the user's script, either from the
' text after a start marker in the existing remote rules file or from the text passed in. It
' stores that script in the io_linker table. It then writes a new local rules file: two fixed
' settings, generated E/O/G rule lines built from the controller model, its sub-controllers and
' their secured-area schedules, the advanced marker, and finally the script lines. The file is
' copied to the remote Drivers\slot folder, and a trigger command file is dropped into its
' Commands folder.
Imports ADODB
Imports System.Windows.Forms 'DR13401
Imports System.IO.Ports
Imports System.IO
Imports System.Runtime.InteropServices
Imports Chilkat
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Partial Public Class LibFunctions

#Region "Be Comm Write Functions"

    ''' <summary>
    ''' TCA is split at its first dot: "3.7" gives TC 2, Slot Val("3") = 3 and Line Val("7") = 7.
    ''' When tf is False the script is reread from the remote rules file; when True, mm is used
    ''' instead.
    ''' </summary>
    Sub Write_IO_Linker(TCA As String, tf As Boolean, mm As String)
        Dim lineArray() As String
        On Error GoTo err_
        Dim file As String = ""
        Dim dfl As String = ""
        Dim fileNum As Short
        Dim FileData() As Byte
        Dim i As Integer
        Dim fileText As String = ""
        Dim TC As Double
        Dim Col As Short
        Dim EN As Short
        Dim DL As Short
        Dim ss As String = ""
        Dim schf As String = ""
        Dim ScCol As Short
        Dim SC As String = ""

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        TC = InStr(TCA, ".")
        Dim LfPos As Short
        Dim IO_Linker_file As ADODB.Recordset
        Dim Slot As Short = Val(Microsoft.VisualBasic.Left(TCA, TC - 1))
        Dim Line As Short = Val(Mid(TCA, TC + 1))
        dfl = "IOLinkerRules"
        Dim ADC As ADODB.Recordset
        Dim Schedule As Short
        If tf = False Then
            'figure out file size
            TC = FileLen(RemotePath & "\Drivers\" & Slot & "\" & dfl & "_" & Line)
            ' FileLen gives the byte count, so the buffer spans indexes 0 to length-1 and FileGet
            ' fills it in one call.
            ReDim FileData(TC - 1)

            ' Get a free file handle.
            fileNum = FreeFile()

            'read file into array
            FileOpen(fileNum, RemotePath & "\Drivers\" & Slot & "\" & dfl & "_" & Line, OpenMode.Binary)
            FileGet(fileNum, FileData)
            FileClose(fileNum)

            ' convert field to string
            fileText = ""
            ' Each byte becomes one character through Chr, building the text one character at a
            ' time.
            For TC = 0 To UBound(FileData)
                fileText = fileText + Chr(FileData(TC))
            Next

            ' Dropping CR leaves LF as the only line separator, which the later Split relies on.
            fileText = Replace(fileText, vbCr, "")
            ' The advanced marker is looked for first, and the plain one only if it is absent.
            ' Example: in "abc#####Start####x" the plain marker (14 characters) starts at 4, so
            ' Mid from 18 keeps "x". With neither marker, the script is empty.
            ss = "#####Start Advanced####"
            ScCol = InStr(fileText, ss)
            If ScCol > 0 Then
            Else
                ss = "#####Start####"
                ScCol = InStr(fileText, ss)
            End If

            If ScCol <> 0 Then
                fileText = Mid(fileText, ScCol + Len(ss))
            Else
                fileText = ""
            End If
        Else
            ' The caller's text is taken as the script after trimming.
            fileText = Trim(mm)
        End If

        ' One row per controller address: a row is added when none matches, then its script is
        ' overwritten. Quotes in the address are doubled inside the SQL literal.
        IO_Linker_file = New ADODB.Recordset
        With IO_Linker_file
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .Open(TSQL("select top 1 * from io_linker where controller_address = '" & Replace(TCA, "'", "''") & "'"))
            If IO_Linker_file.EOF Then
                IO_Linker_file.AddNew()
                IO_Linker_file.Fields("controller_address").Value = TCA
            End If
            IO_Linker_file.Fields("script").Value = fileText
            IO_Linker_file.Update()
            IO_Linker_file.Close()
        End With

        LfPos = InStr(fileText, vbLf)
        ' A one-line script longer than 3 characters gets a trailing LF so it goes through the
        ' Split path. A shorter one without LF keeps LfPos 0 and is printed unchanged near the
        ' end.
        If (LfPos = 0 And Len(fileText) > 3) Then
            fileText = fileText + vbLf
        End If
        LfPos = InStr(fileText, vbLf)
        If LfPos > 0 Then
            lineArray = Split(fileText, vbLf)
        Else
            LfPos = 0
        End If

        ' Any existing local copy is deleted before the file is recreated for output.
        file = Dir(LocalPath & "\" & dfl & "_" & Line, FileAttribute.Normal)
        If file <> "" Then
            Kill(LocalPath & "\" & dfl & "_" & Line)
        End If
        ' Get a free file handle.
        fileNum = FreeFile()

        ' Write the file.
        FileOpen(fileNum, LocalPath & "\" & dfl & "_" & Line, OpenMode.Output)
        ' These two fixed settings always head the generated file.
        PrintLine(fileNum, "set peer_notification_interval 300")
        PrintLine(fileNum, "set schedule_poll_interval 60")
        Dim DevID As ADODB.Recordset

        DevID = New ADODB.Recordset

        With DevID
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenStatic
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Only the V1000 model adds extra lines, all at column 32.
            .Open(TSQL("select model from controllers where address = '" & Replace(TCA, "'", "''") & "'"))
            If Not .EOF Then
                Select Case .Fields("model").Value.ToString
                    Case "V1000"
                        Col = 32
                        PrintLine(fileNum, "E(911," & Col & ", 20) = I(" & Col & ", 8)")
                        PrintLine(fileNum, "E(913," & Col & ", 20) = I(" & Col & ", 10)")
                        PrintLine(fileNum, "E(915," & Col & ", 20) = I(" & Col & ", 12)")
                        'schedule
                        For EN = 0 To 2 Step 2
                            ' EN takes 0 and 2, giving "E(900,32, 20) = I(32, 0)" and "E(902,32,
                            ' 20) = I(32, 2)".
                            PrintLine(fileNum, "E(90" & EN & "," & Col & ", 20) = I(" & Col & ", " & EN & ")")
                        Next
                    Case Else

                End Select
            End If


            .Close()
        End With

        ' DevID is reopened with its earlier cursor settings, this time to list every
        ' sub-controller of this controller.
        DevID.Open(TSQL("select sub_controller_address,sub_controller_type from sub_controllers where controller_address = '" & Replace(TCA, "'", "''") & "'"))
        ' gbl_errnum is cleared before the loop. Whenever db_err_proc returns True, the open file
        ' and recordset are closed, the cursor is restored, and the method leaves without copying
        ' anything to the remote folder.
        gbl_errnum = 0
        Do While Not DevID.EOF
            If db_err_proc() Then
                FileClose(fileNum)
                DevID.Close()
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
                Exit Sub
            End If
            Col = Val(DevID.Fields("sub_controller_address").Value)
            ' The "0" prefix makes a null or empty type read as 0, which matches no case and adds
            ' no lines.
            Select Case Val("0" & DevID.Fields("sub_controller_type").Value)
                Case 19102, 19101
                    ADC = New ADODB.Recordset

                    With ADC
                        .ActiveConnection = DB_Hardware
                        .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                        .LockType = ADODB.LockTypeEnum.adLockOptimistic
                        .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    End With


                    ' DL takes 1 and then 3. For each value, the device at slot.line.col.I<DL>
                    ' supplies a group_id, and a positive group looks up that secured area's
                    ' Time_Schedule. Schedule stays 0 when the device, group or area is missing.
                    For DL = 1 To 3 Step 2
                        Schedule = 0
                        ADC.Open(TSQL("select [group_id],[address] from devices where address = '" & Slot & "." & Line & "." & Col & ".I" & DL & "'"))
                        If Not ADC.EOF Then
                            Schedule = Val("0" & ADC.Fields("group_id").Value)
                            If Schedule > 0 Then
                                ADC.Close()
                                ADC.Open(TSQL("select [id],[Time_Schedule] from Secured_Areas where address = '" & Slot & "." & Line & "' and id = " & Schedule))
                                If Not ADC.EOF Then
                                    Schedule = Val("0" & ADC.Fields("Time_Schedule").Value)
                                End If
                            End If
                        End If
                        ADC.Close()
                        If Schedule = 0 Then
                            file = ""
                        Else
                            ' The file variable is reused as a suffix for the door lines. For
                            ' example, Schedule 4 at Col 5 gives "E(925,5, 20) = I(5, 25) & S(4)".
                            file = " & S(" & Schedule & ")"
                        End If
                        'put in door stuff
                        Select Case DL
                            Case 1
                                PrintLine(fileNum, "E(925," & Col & ", 20) = I(" & Col & ", 25)" & file)
                                PrintLine(fileNum, "E(924," & Col & ", 20) = I(" & Col & ", 24)" & file)
                                PrintLine(fileNum, "E(912," & Col & ", 20) = I(" & Col & ", 12)" & file)

                            Case 3
                                PrintLine(fileNum, "E(927," & Col & ", 20) = I(" & Col & ", 27)" & file)
                                PrintLine(fileNum, "E(926," & Col & ", 20) = I(" & Col & ", 26)" & file)
                                PrintLine(fileNum, "E(914," & Col & ", 20) = I(" & Col & ", 14)" & file)

                        End Select
                    Next
                    ' put in common part for zb1 
                    PrintLine(fileNum, "E(908," & Col & ", 20) = I(" & Col & ", 8)")
                    PrintLine(fileNum, "E(910," & Col & ", 20) = I(" & Col & ", 10)")
                    PrintLine(fileNum, "E(919," & Col & ", 20) = I(" & Col & ", 18)")
                    PrintLine(fileNum, "E(921," & Col & ", 20) = I(" & Col & ", 20)")
                    PrintLine(fileNum, "E(923," & Col & ", 20) = I(" & Col & ", 22)")
                    'change to mktg req.

                    PrintLine(fileNum, "O(" & Col & ",11)=~(!I(" & Col & ",12)&I(" & Col & ",25))")
                    ' These two output rules are written once per sub-controller of these types,
                    ' with no schedule suffix.
                    PrintLine(fileNum, "O(" & Col & ",27)=~(!I(" & Col & ",14)&I(" & Col & ",27))")
                ' EN runs 17, 19 … 47, which is sixteen passes, while DL counts 1 to 16 to pick
                ' device inputs I1 to I16. The first pass emits "E(917,Col, 20) = I(Col, 16)",
                ' plus " & S(n)" when a schedule is found.
                Case 19110 'invert 3

                    Dim DO30 As ADODB.Recordset
                    DO30 = New ADODB.Recordset

                    With DO30
                        .ActiveConnection = DB_Hardware
                        .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                        .LockType = ADODB.LockTypeEnum.adLockOptimistic
                        .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    End With


                    PrintLine(fileNum, "E(911," & Col & ", 20) = I(" & Col & ", 10)")
                    PrintLine(fileNum, "E(913," & Col & ", 20) = I(" & Col & ", 12)")
                    PrintLine(fileNum, "E(915," & Col & ", 20) = I(" & Col & ", 14)")

                    DL = 1
                    For EN = 17 To 47 Step 2
                        Schedule = 0
                        DO30.Open(TSQL("select [group_id],[address] from devices where address = '" & Slot & "." & Line & "." & Col & ".I" & DL & "'"))
                        If Not DO30.EOF Then
                            Schedule = Val("0" & DO30.Fields("group_id").Value)
                            If Schedule > 0 Then
                                DO30.Close()
                                DO30.Open(TSQL("select [id],[Time_Schedule] from Secured_Areas where address = '" & Slot & "." & Line & "' and id = " & Schedule))
                                If Not DO30.EOF Then
                                    Schedule = Val("0" & DO30.Fields("Time_Schedule").Value)
                                End If
                            End If
                        End If
                        DO30.Close()
                        If Schedule = 0 Then
                            PrintLine(fileNum, "E(9" & EN & "," & Col & ", 20) = I(" & Col & ", " & EN - 1 & ")")
                        Else
                            PrintLine(fileNum, "E(9" & EN & "," & Col & ", 20) = I(" & Col & ", " & EN - 1 & ") & S(" & Schedule & ")")

                        End If
                        DL = DL + 1
                    Next
                ' This type gets fixed input lines only, with no schedule lookups.
                Case 19111 'input
                    PrintLine(fileNum, "E(911," & Col & ", 20) = I(" & Col & ", 10)")
                    PrintLine(fileNum, "E(913," & Col & ", 20) = I(" & Col & ", 12)")
                    PrintLine(fileNum, "E(915," & Col & ", 20) = I(" & Col & ", 14)")
                    PrintLine(fileNum, "E(901," & Col & ", 20) = I(" & Col & ", 0)")
                    PrintLine(fileNum, "E(905," & Col & ", 20) = I(" & Col & ", 4)")
            End Select
            DevID.MoveNext()
        Loop

        ' A fresh recordset is built because the one in the loop was left closed.
        ADC = New ADODB.Recordset

        With ADC
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        ' Each secured area on this slot.line with a positive Time_Schedule becomes a "G(id) =
        ' S(schedule)" line. Areas with 0 or an empty schedule are skipped.
        ADC.Open(TSQL("select [id],[Time_Schedule] from Secured_Areas where address = '" & Slot & "." & Line & "'"))
        If Not ADC.EOF Then
            gbl_errnum = 0
            Do While Not ADC.EOF
                If db_err_proc() Then
                    ADC.Close()
                    DevID.Close()
                    FileClose(fileNum)
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
                    Exit Sub
                End If

                Schedule = Val("0" & ADC.Fields("Time_Schedule").Value)
                If Schedule > 0 Then
                    PrintLine(fileNum, "G(" & ADC.Fields("id").Value & ") = S(" & Schedule & ")")

                End If
                ADC.MoveNext()
            Loop
        End If
        ADC.Close()
        ' This marker separates the generated rules from the user script, so the next run with tf
        ' False keeps only the script after it.
        PrintLine(fileNum, "#####Start Advanced####")

        DevID.Close()
        ' Script lines are trimmed and blank lines dropped. In the else branch the short script is
        ' printed as it is, which may be an empty line.
        If LfPos <> 0 Then
            i = UBound(lineArray)
            For TC = 0 To i
                If Trim(lineArray(TC)) <> "" Then PrintLine(fileNum, Trim(lineArray(TC)))
            Next
        Else
            PrintLine(fileNum, fileText)
        End If
        FileClose(fileNum)

        ' copy to remote system
        FileCopy(LocalPath & "\" & dfl & "_" & Line, RemotePath & "\Drivers\" & Slot & "\" & dfl & "_" & Line)

        ' Get a free file handle.
        fileNum = FreeFile()
        ' The command file holds "117 " and the line number. It is copied into the remote Commands
        ' folder as trig__<line>.cmd, and the local copy is deleted.
        FileOpen(fileNum, LocalPath & "\trig_" & Line & ".cmd", OpenMode.Output)
        PrintLine(fileNum, "117 " & Line)
        FileClose(fileNum)

        FileCopy(LocalPath & "\trig_" & Line & ".cmd", RemotePath & "\Drivers\" & Slot & "\Commands\trig__" & Line & ".cmd")
        Kill(LocalPath & "\trig_" & Line & ".cmd")

        ' The cursor is restored only on this normal path and on the two early exits.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
        Exit Sub
err_:
        ' Resume Next continues at the statement after the failing one, so a failed read, query or
        ' copy does not end the method and the later steps still run.
        Call SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub

#End Region

End Class
