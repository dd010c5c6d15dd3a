' Reads this driver's pending rows from the controller_commands table in id order and acts on each
' one, then deletes the rows it has handled. The first three letters of a command choose among
' download, shutdown, poll, init, debug and clear. Any other command falls through to a numeric
' code. The fin, pol, ini and clr cases delete rows up to the current id, close the recordset and
' leave early. Otherwise every row up to the last id read is deleted after the loop.
Imports ADODB
Imports OS.IS2_Lib
Imports ISVideoInterface

Partial Module DriverState

    Public Sub Exec_dbCMDs()
        Dim fileNum As Short
        On Error GoTo return_

        Dim cmdstr1 As String = ""
        Dim cmdstr2 As String = ""
        Dim f1 As Integer, data1 As UInteger
        Dim cmd_array() As String, data2 As String, dbl_id As Double, cid As Integer
        Dim reboot As Boolean = False
        Dim change As Boolean = False
        Dim ct As Short = 0
        data1 = 0
        Dim lastID As Short = 0
        gbl_errnum = 0
        dbl_id = 0
        Dim Rs As Recordset = New Recordset
        Rs.ActiveConnection = DB_Hardware
        Rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        Rs.LockType = LockTypeEnum.adLockOptimistic
        Rs.CursorLocation = CursorLocationEnum.adUseClient
        ' The pattern matches addresses that begin with this driver's ID and a dot, so driver 3
        ' matches "3.12". Ordering by id lets the id-bounded deletes cover exactly the rows
        ' already read.
        Rs.Open(TSQL("select * from controller_commands where address like '" & Driver_ID & ".%' order by id"))
        ' If the open raised an error, the handler resumes here with the recordset still closed,
        ' so the routine ends.
        If Rs.State = ObjectStateEnum.adStateClosed Then Exit Sub

        Do While Rs.EOF = False
            cmdstr2 = Trim("" & Rs.Fields("cmd").Value)
            ' A command with no space gets a trailing space, so "FIN" becomes "FIN " and still
            ' reaches the parsing branch. An empty command stays empty and is skipped, but its row
            ' is still deleted later.
            If cmdstr2 <> "" Then
                If InStr(cmdstr2, " ") <> 0 Then
                    'Do nothing
                Else
                    cmdstr2 = cmdstr2 & " "
                End If
            End If

            ' Holds the last id read. Every delete uses "id < dbl_id + 1", which removes this row
            ' and all earlier rows for the driver.
            dbl_id = Rs.Fields("id").Value

            Add_List("Received Command " & cmdstr2)
            'If next line is true, then go parse it into pieces...
            If InStr(cmdstr2, " ") <> 0 Then
                cmd_array = Split(cmdstr2, " ")
                ' With no second token, cmd_array(1) is "", so data1 becomes 0.
                data1 = Val("0" & cmd_array(1))
                ' Only the first three letters, lowercased, are compared, so "POLL" and "poll"
                ' both pick "pol".
                Select Case LCase(Left$(cmd_array(0), 3))
                    Case "dnl"
                        f1 = Shell(RemotePath & "\download.exe", 0, False)
                    Case "fin"
                        ' Rows are removed before shutdown so the same command does not run again.
                        DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & dbl_id + 1 & " and address like '" & Driver_ID & ".%'"))
                        Rs.Close()
                        Add_List("Driver has received a command to shutdown from the remote host.")
                        Shutdown()
                        Exit Sub
                    Case "cnr"
                    Case "cnd"
                    Case "pol" 'for offline support
                        ' For "POLL 12 1" this keeps "12 1". Its last character is then read below
                        ' as the online flag.
                        cmdstr2 = Trim(Mid$(cmdstr2, InStr(cmdstr2, "POLL") + 5, 10))
                        If cmdstr2 <> "" Then
                            data1 = Val(cmd_array(1))
                            ' The status record has the form "0;id;IP;IP;Model".
                            data2 = "0;" & CStr(data1) & ";" & Controller(data1).IP & ";" & Controller(data1).IP & ";" & Controller(data1).Model
                            Write_Info("Status_Drivers", CStr(data1) & "", data2, "\Status\Driver")
                            DB_Hardware.Execute(TSQL("update [controllers] set cstatus= 0 where address = '" & Driver_ID & "." & CStr(data1) & "'"))
                            Update_State("0|" & Controller(data1).DateTime, Driver_ID & "." & CStr(data1))
                        End If

                        DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & dbl_id + 1 & " and address like '" & Driver_ID & ".%'"))

                        Rs.Close()
                        ' A last character of "1" reinitializes the controller. Anything else
                        ' removes it from the video manager and marks it offline.
                        Select Case Right$(cmdstr2, 1)  'want to know on/offline status
                            Case "1"
                                Controller(data1).Info = ""
                                Call i_Init(Driver_ID & "." & CStr(data1))
                            Case Else
                                GeneralVideoManager.Instance.RemoveController(data1)
                                Call Go_Offline(data1)
                        End Select

                        Exec_Flag = False
                        Exit Sub
                    Case "ini"
                        DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & dbl_id + 1 & " and address like '" & Driver_ID & ".%'"))

                        Rs.Close()
                        Exit Sub

                    Case "ram"
                    Case "sa_"

                    Case "dbg"
                        Debug_Mode = Val(Right$(cmdstr2, 1))
                    Case "clr"
                        FileClose(fileNum)
                        Kill(LocalPath & "\Commands\*.*")
                        I_logevent("0", Driver_ID & "", "SE041", "", 0, "")
                        DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & dbl_id + 1 & " and address like '" & Driver_ID & ".%'"))

                        Rs.Close()
                        Exec_Flag = False
                        Exit Sub
                    Case Else
                        ' The first token is read as a numeric code. Most codes only parse
                        ' arguments, and the command is then logged.
                        Select Case Val(cmd_array(0))
                    Case 108
                        data1 = Val("0" & cmd_array(2))
                        cid = Val("0" & cmd_array(3))

                    Case 115, 9115
                        data1 = Val("0" & cmd_array(2))
                    Case 999
                    Case 9099
                    Case 9100
                    Case 9103
                        data1 = Val("0" & cmd_array(2))
                        ' Code 9103 reinitializes the controller named by the third token.
                        Call i_Init(Driver_ID & "." & CStr(data1))
                    Case 15
                        data1 = Val("0" & cmd_array(1))
                    Case 206
                    Case 301
                    Case 302
                        data1 = Val("0" & cmd_array(1))
                        Add_List("Set Date Time for WAP " & data1)
                        End Select
                End Select
                Add_List(cmdstr2)
            End If
            gbl_errnum = 0
            Rs.MoveNext()
        Loop

        Rs.Close()

        ' If no row was read, dbl_id stays 0 and nothing is deleted.
        If dbl_id > 0 Then
            DB_Hardware.Execute(TSQL("Delete from controller_commands where id < " & dbl_id + 1 & " and address like '" & Driver_ID & ".%'"))
        End If

        Exit Sub
return_:
        errName = "err_exec_DBcmds"
        show_err(errName & ":  " & Err.Description)
        ' After the error is reported, execution continues at the statement after the one that
        ' failed, so one bad row does not stop the loop.
        Resume Next
    End Sub

End Module
