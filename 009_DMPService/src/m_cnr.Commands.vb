' Exec_CMDs takes one command file from the Commands folder, chosen by a fixed order of file
' patterns, moves it out of that folder and reads it entry by entry. Each entry is dispatched
' either by its first three letters (control words such as poll, clear, shutdown) or by a leading
' numeric code sent to a controller through DMPManager.Instance. Files matched by the later,
' poll-type patterns are also buffered in CBuffer under the controller number taken from their
' last three characters, depending on that controller's Status. Exec_Flag is shared module state
' that blocks a second run while one is busy, and FileRead is True while a command file is open;
' the exit paths clear them. Errors go to a handler that stops only on error 52 and otherwise
' resumes.
Imports IS2000Common
Imports IS2000Common.ISCommon
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports DMPInterface

Imports ADODB

Partial Module m_cnr
    Public Sub Exec_CMDs()
On Error GoTo err_exec_cmds
        Dim read_file As Short
        Dim v_message As String = ""
        Dim v_file_name As String = ""
        Dim v_err_flag As Short
        Dim message_return As Integer
        Dim v_count As UInteger
        Dim v_params() As String
        Dim controller_event As Boolean
        Dim set_mom As Boolean
        Dim update_val As Boolean
        Dim arm_flag As Boolean
        Dim DLP_Level As UShort
        Dim flag(0 To 32) As Boolean
        Dim mismatch As Boolean
        Dim output_number As UShort
        Dim sound_piezo As Boolean = False
        Dim light_led As Boolean = False
        Dim current_password_index As Short = 0
        Dim controller_list As List(Of ISCardFormat) = New List(Of ISCardFormat)()
        Dim controllerId As UInteger
        Dim poll_start As Boolean
        Dim ret_value As Short
        Dim out_ret_val As Boolean
        Dim str As String = ""
        set_mom = False
        mismatch = False
        arm_flag = False
        update_val = False
        controller_event = False
        ' Re-entrancy guard: if a run is already in progress, or a run left the flag set, return
        ' at once without touching any files.
        If Exec_Flag Then Exit Sub
        Exec_Flag = True
        out_ret_val = False
        poll_start = False
        controllerId = 0

        ' Search order is .stp, then .cm0, .cm1, .cm2, any .cm*; only the first name Dir returns
        ' is used, so one file is handled per call.
        v_message = Dir$(LocalPath + "\Commands\*.stp")
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*.cm0")
        End If
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*.cm1")
        End If
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*.cm2")
        End If
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*.cm*")
        End If
        ' For these patterns the controller number comes from the last three characters of the
        ' name, e.g. "x_IS_0_D.012" gives Val("0012") = 12; a non-numeric suffix such as "txt"
        ' gives 0.
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*IS_0_D.*")
            If v_message <> "" Then
                controllerId = Val("0" & Microsoft.VisualBasic.Right(v_message, 3))
                poll_start = True
            End If
        End If
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*IS_1_D.*")
            If v_message <> "" Then
                controllerId = Val("0" & Microsoft.VisualBasic.Right(v_message, 3))
                poll_start = True
            End If
        End If
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*IS_2_D.*")
            If v_message <> "" Then
                controllerId = Val("0" & Microsoft.VisualBasic.Right(v_message, 3))
                poll_start = True
            End If
        End If
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*IS_3_D.*")
            If v_message <> "" Then
                controllerId = Val("0" & Microsoft.VisualBasic.Right(v_message, 3))
                poll_start = True
            End If
        End If
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*IS_4_D.*")
            If v_message <> "" Then
                controllerId = Val("0" & Microsoft.VisualBasic.Right(v_message, 3))
                poll_start = True
            End If
        End If
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*_D.*")
            If v_message <> "" Then
                controllerId = Val("0" & Microsoft.VisualBasic.Right(v_message, 3))
                poll_start = True
            End If
        End If
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*_U.*")
            If v_message <> "" Then
                controllerId = Val("0" & Microsoft.VisualBasic.Right(v_message, 3))
                poll_start = True
            End If
        End If
        ' The catch-all pattern treats any remaining file as poll-type as well.
        If Len(v_message) = 0 Then
            v_message = Dir(LocalPath + "\Commands\*.*")
            If v_message <> "" Then
                controllerId = Val("0" & Microsoft.VisualBasic.Right(v_message, 3))
                poll_start = True
            End If
        End If

        If Len(v_message) > 0 Then
            ' Status 2 or 0 moves the file to CBuffer and ends the run without executing it;
            ' status 1 first removes older buffered files for that controller, keeps a copy and
            ' goes on; any other status does neither.
            If poll_start Then
                Select Case Controller(controllerId).Status
                    Case 2, 0
                        FileSystem.FileCopy(LocalPath + "\Commands\" & v_message, LocalPath + "\CBuffer\" & v_message)
                        Kill(LocalPath + "\Commands\" & v_message)
                        Exec_Flag = False
                        Exit Sub
                    Case 1
                        ' Right("000" & id, 3) pads to three digits, e.g. 7 becomes "007",
                        ' matching the buffered file extension.
                        If Dir$(LocalPath + "\CBuffer\*." & Microsoft.VisualBasic.Right("000" & controllerId, 3), FileAttribute.Normal) <> "" Then
                            Kill(LocalPath + "\CBuffer\*." & Microsoft.VisualBasic.Right("000" & controllerId, 3))
                        End If
                        FileSystem.FileCopy(LocalPath + "\Commands\" & v_message, LocalPath + "\CBuffer\" & v_message)
                End Select
            End If
            v_err_flag = 1
            ' The file is copied to the LocalPath root and deleted from Commands before it is
            ' opened, so the next call cannot pick it up again.
            FileSystem.FileCopy(LocalPath + "\Commands\" & v_message, LocalPath & "\" & v_message)
            Kill(LocalPath + "\Commands\" & v_message)
            FileRead = True
            read_file = FreeFile()
            FileSystem.FileOpen(read_file, LocalPath & "\" & v_message, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)         'open the command file for reading
            v_err_flag = 0
            ret_value = 0
            gbl_errnum = 0
            Do While Not EOF(read_file)          'read commands until the end of the file
                If gbl_errnum > 0 Then
                    FileClose(read_file)
                    FileRead = False
                    Exec_Flag = False
                    Kill(LocalPath & "\" & v_message)
                    Exit Sub
                End If
                ' Input reads one delimited field, so a line holding commas is processed as
                ' several commands.
                FileSystem.Input(read_file, v_file_name)
                v_file_name = Trim(v_file_name)
                Add_List("Received Command " + v_file_name)
                ' Appending a space guarantees Split returns at least two elements, e.g. "fin"
                ' becomes "fin " giving {"fin", ""}, so v_params(1) exists for the word commands.
                If InStr(v_file_name, " ") Then

                Else
                    v_file_name = v_file_name & " "
                End If
                If InStr(v_file_name, " ") = False Then
                Else
                    v_params = Split(v_file_name, " ")
                    ' Word commands are matched on their first three letters in lower case, e.g.
                    ' "POLL 12 1" is handled as "pol".
                    Select Case LCase(Left(v_params(0), 3))
                        Case "cnr"
                            Refresh_Controller_Name(Val("0" & v_params(1)))
                        Case "cnd"
                            Controller_Description = Val("0" & v_params(1))
                        Case "pol"
                            ' Takes up to ten characters after "POLL ", e.g. "POLL 12 1" gives "12
                            ' 1"; its last character later selects the action.
                            v_file_name = Trim(Mid(v_file_name, InStr(v_file_name, "POLL") + 5, 10))
                            If v_file_name <> "" Then
                                controllerId = Val("0" & v_params(1))
                                ' The controller's status file is deleted before it is
                                ' reinitialised or taken offline.
                                If Dir$(LocalPath & "\Status\controller" & Microsoft.VisualBasic.Right("000" & controllerId, 3), FileAttribute.Normal) <> "" Then
                                    Kill(LocalPath & "\Status\controller" & Microsoft.VisualBasic.Right("000" & controllerId, 3))
                                End If
                            End If
                            ' A poll ends the whole file: it is closed and deleted, and any later
                            ' entries are dropped.
                            FileClose(read_file)
                            Kill(LocalPath + "\" & v_message)
                            FileRead = False
                            If v_file_name <> "" Then
                                ' A trailing "1" clears the controller's Info and reinitialises it
                                ' under "Driver_ID.controllerId"; anything else removes it from
                                ' DMPManager and marks it offline.
                                Select Case Microsoft.VisualBasic.Right(v_file_name, 1)
                                    Case "1"
                                        Controller(controllerId).Info = ""
                                        i_Init(Driver_ID & "." & controllerId)
                                    Case Else
                                        DMPManager.Instance.RemoveController(controllerId)
                                        Go_Offline(controllerId)
                                End Select
                            End If
                            Exec_Flag = False
                            Exit Sub
                        ' "ini" discards the rest of the file without acting on it.
                        Case "ini"
                            FileClose(read_file)
                            Kill(LocalPath & "\" & v_message)
                            FileRead = False
                            Exec_Flag = False
                            Exit Sub

                        ' "ram" and "sa_" are accepted and ignored.
                        Case "ram"

                        Case "sa_"

                        Case "dbg"
                            ' The debug level is the last character of the entry, e.g. "dbg 1"
                            ' gives 1.
                            Debug_Mode = Val("0" & Microsoft.VisualBasic.Right(v_file_name, 1)) 'get debug state
                        Case "clr"                           'clear buffers
                            FileClose(read_file)
                            ' Clearing deletes every pending command file as well as the current
                            ' one, then logs event SE041.
                            Kill(LocalPath & "\Commands\*.*")
                            Kill(LocalPath & "\" & v_message)
                            FileRead = False
                            I_logevent("0", Driver_ID & "", "SE041", "", 0, "")
                            Exec_Flag = False
                            Exit Sub
                        Case "dnl"
                            ' Starts download.exe hidden; Shell returns without waiting for it to
                            ' finish.
                            message_return = Shell(RemotePath & "\download.exe", AppWinStyle.Hide)
                        Case "fin"
                            FileClose(read_file)
                            Kill(LocalPath & "\" & v_message)
                            FileRead = False
                            Add_List("Driver has received a command to shutdown from the remote host.")
                            ' The file is closed and deleted before Shutdown so nothing is left to
                            ' be re-read.
                            Shutdown()
                            Exec_Flag = False
                            Exit Sub

                        ' Numeric commands have the form "code controller args", e.g. "322 5 on 3"
                        ' switches output 3 of controller 5 on.
                        Case Else
                            If Len(v_file_name) > 0 Then
                                v_file_name = Trim(v_file_name)
                                ' Re-splitting after Trim drops the padding space added above.
                                v_params = Split(v_file_name, " ")
                                controllerId = Val("0" & v_params(1))
                                Select Case Val("0" & v_params(0))
                                    ' These codes and several below are recognised but do nothing;
                                    ' unknown codes also fall through, and every entry in this
                                    ' branch is logged afterwards.
                                    Case 999, 120

                                    Case 301
                                        v_count = InStr(v_file_name, " ")
                                        If v_count <> 0 Then
                                            ' Clears all buffered files for the controller and
                                            ' restarts its status timer.
                                            Kill(LocalPath & "\CBuffer\*." & Microsoft.VisualBasic.Right("000" & controllerId, 3))
                                            Controller(controllerId).StatusTimer = 0
                                        End If
                                    Case 2305
                                    Case 302
                                        DMPManager.Instance.SetDateTime(controllerId, "", False)
                                    Case 305
                                    Case 306
                                    Case 311
                                        v_count = InStr(v_file_name, " ")
                                        If v_count <> 0 Then
                                            ' Only the third field is read here as the level, and
                                            ' the result is just logged; no controller call is
                                            ' made.
                                            DLP_Level = Val("0" & v_params(2))
                                            Add_List("Mom Unlock to " & Driver_ID & "." & controllerId & "." & DLP_Level)
                                        End If
                                    Case 308

                                    Case 322, 323    'on output/off output
                                        ' The output number is sent as three digits (3 becomes
                                        ' "003"); "on" pulses it on and any other word, including
                                        ' "off", switches it off, whatever the code 322 or 323
                                        ' says.
                                        output_number = Val("0" & v_params(3))
                                        If v_params(2) = "on" Then
                                            DMPManager.Instance.SetOutput(controllerId, output_number.ToString("D3"), DMPInterface.Enums.DMPOutputMode.ON_PULSE)
                                        Else
                                            DMPManager.Instance.SetOutput(controllerId, output_number.ToString("D3"), DMPInterface.Enums.DMPOutputMode.OFF)
                                        End If
                                    Case 324    'arm area
                                        Select Case v_params(2)
                                            Case "ArmArea"
                                                ' With loose typing the area string is converted and
                                                ' incremented, e.g. area "2" becomes 3 before it is
                                                ' sent; unrecognised arm words do nothing.
                                                DMPManager.Instance.ArmArea(controllerId, Val("0" & (v_params(3) + 1)), DMPInterface.Enums.DmpAreaMode.Arm)
                                            Case "ForceArmArea"
                                                DMPManager.Instance.ArmArea(controllerId, Val("0" & (v_params(3) + 1)), DMPInterface.Enums.DmpAreaMode.ForceArm)
                                            Case Else
                                        End Select
                                    Case 325    'disarm area
                                        ' Disarm reads the area from the third field, with the
                                        ' same increment by one.
                                        DMPManager.Instance.ArmArea(controllerId, Val("0" & (v_params(2) + 1)), DMPInterface.Enums.DmpAreaMode.Disarm)
                                    Case 326
                                    Case 330
                                        Select Case v_params(2)
                                            Case "unbypass"
                                                ' Point number comes from the fourth field; words
                                                ' other than bypass and unbypass are ignored.
                                                DMPManager.Instance.UnbypassPoint(controllerId, Val("0" & v_params(3)))
                                            Case "bypass"
                                                DMPManager.Instance.BypassPoint(controllerId, Val("0" & v_params(3)))
                                            Case Else
                                        End Select
                                End Select
                                Add_List(v_file_name)
                            End If
                    End Select
                End If
                gbl_errnum = 0
            Loop
            ' Normal end of file: close and delete the processed copy.
            FileClose(read_file)
            Kill(LocalPath & "\" & v_message)
            FileRead = False
        Else
            ' No command file was found, so the guard is released and nothing else happens.
            Exec_Flag = False
            Exit Sub
        End If
        FileRead = False
        Exec_Flag = False
Exit Sub
err_exec_cmds:
        errName = "err_exec_cmds"
        show_err(errName & ":  " & Err.Description)
        ' Error 52 closes the file and releases both flags, and the method then ends; any other
        ' error is logged and execution resumes at the next statement, so one failing entry does
        ' not stop the rest.
        If Err.Number = 52 Then
            FileClose(read_file)
            FileRead = False
            Exec_Flag = False
        Else
            Resume Next
        End If
    End Sub
#Region " Variables "
#End Region

End Module
