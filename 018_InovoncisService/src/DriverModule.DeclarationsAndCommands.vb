' Takes one command file at a time from the Commands folder and runs the commands it holds, one
' per line. Exec_CMDs picks the file by extension priority and may stage a copy in CBuffer,
' depending on the target controller's status. It then moves the file to LocalPath and reads it
' record by record, dispatching on the first token. The shared flags Exec_Flag and FileRead are
' raised while a file is handled and cleared on every exit path. CopyCommandFile turns any copy
' failure into False, so a file that cannot be copied stays in Commands for a later call.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Net.Sockets
Imports System.Data.OleDb
Imports ADODB
Imports InovonicsInterface
Imports System.Timers
Imports System.ComponentModel
Imports System.Configuration.Install

Imports ISCommon

Partial Module DriverModule
#Region "Declarations"

#Region "Common Declarations"
    ' Purpose: Declare Global Records and Variables for the Controller
#End Region

#End Region

#Region "Main Module"


    ''' <summary>
    ''' Handles at most one command file per call, so the caller must invoke it repeatedly to drain
    ''' the Commands folder.
    ''' </summary>
    Public Sub Exec_CMDs()
        ' Purpose: Evaluate and Execute Commands within the Command Directory
        ' in Alphabetical Order. These Processed Commands require Different Actions
        ' for Notification to the Comm Thread.

        On Error GoTo err_exec_cmds
        Dim Comnd As String
        Dim FFile, Pass, Create As Short
        Dim Fname As String
        Dim Pcnt As UInteger
        Dim Units As UInteger
        Dim RetVal As Integer
        Dim Xfrd_Cnt As UInteger
        Dim Info() As String
        Dim lockTime, dummyTime As UInteger
        Dim Switches(32) As Boolean
        Dim svr_poll_time As Boolean
        Dim Poll_Acked As Boolean
        Dim pollCode As Boolean
        Dim failoverMode As Short = 0
        Comnd = ""
        Fname = ""
        '-------------------------------------------------------------------------
        ' Examine Directory for existence of Commands to Process
        If Exec_Flag Then
            ' Exec_Flag guards against re-entry, so a call made while another is still processing
            ' returns at once without touching any file.
            Exit Sub
        End If

        Exec_Flag = True
        ' Set only by the _D, _U and catch-all searches below, never by the .stp or .cm searches,
        ' so only those files go through the per-controller CBuffer staging.
        Dim process_file_exists As Boolean = False
        Dim process_device

        Units = 0

        ' Invoke Function to Search for Commands Files
        Comnd = Dir(LocalPath & "\Commands\*.stp", FileAttribute.Normal)
        ' Dir returns the first match of a pattern, so this chain sets the priority: .stp, then
        ' .cm0, .cm1, .cm2, any other .cm*, then _D, _U, and finally any file.
        If Len(Comnd) = 0 Then
            Comnd = Dir(LocalPath & "\Commands\*.cm0", FileAttribute.Normal)
        End If
        If Len(Comnd) = 0 Then
            Comnd = Dir(LocalPath & "\Commands\*.cm1", FileAttribute.Normal)
        End If
        If Len(Comnd) = 0 Then
            Comnd = Dir(LocalPath & "\Commands\*.cm2", FileAttribute.Normal)
        End If
        If Len(Comnd) = 0 Then
            Comnd = Dir(LocalPath & "\Commands\*.cm*", FileAttribute.Normal)
        End If
        'Add if _D or _U file exists 
        If Len(Comnd) = 0 Then
            Comnd = Dir(LocalPath & "\Commands\*_D.*", FileAttribute.Normal)
            If Comnd <> "" Then
                ' The unit number is taken from the last three characters of the name; for example
                ' "x_D.007" gives Val("007") = 7.
                Units = Val(Right(Comnd, 3))
                process_file_exists = True
            End If
        End If
        If Len(Comnd) = 0 Then
            Comnd = Dir(LocalPath & "\Commands\*_U.*", FileAttribute.Normal)
            If Comnd <> "" Then
                Units = Val(Right(Comnd, 3))
                process_file_exists = True
            End If
        End If

        If Len(Comnd) = 0 Then
            Comnd = Dir(LocalPath & "\Commands\*.*", FileAttribute.Normal)
            If Comnd <> "" Then
                Units = Val(Right(Comnd, 3))
                process_file_exists = True
            End If
        End If

        If Len(Comnd) > 0 Then

            If process_file_exists Then
                Select Case Controller(Units).Status
                    ' For a controller with status 0 or 2, the file is only moved into CBuffer and
                    ' nothing is executed. If the copy fails, the file remains in Commands and
                    ' will be found again on the next call.
                    Case 0, 2

                        If CopyCommandFile(LocalPath & "\Commands\" & Comnd, LocalPath & "\CBuffer\" & Comnd) Then
                            Kill(LocalPath & "\Commands\" & Comnd)
                        End If
                        Exec_Flag = False
                        Exit Sub

                    Case 1

                        ' Right("000" & CStr(Units), 3) pads the unit to three digits, such as 7
                        ' to "007", to match the extension. This step clears older buffered
                        ' commands for that unit before the new one is buffered.
                        If Dir(LocalPath & "\CBuffer\" & "*." & Right("000" & CStr(Units), 3), FileAttribute.Normal) <> "" Then
                            Kill(LocalPath & "\CBuffer\" & "*." & Right("000" & CStr(Units), 3))
                        End If
                        FileCopy(LocalPath & "\Commands\" & Comnd, LocalPath & "\CBuffer\" & Comnd)
                End Select
            End If

            Create = 1
            ' The file is copied to LocalPath and read from there. Only after a successful copy is
            ' it removed from Commands, so a failed copy leaves the command in place.
            If Not CopyCommandFile(LocalPath & "\Commands\" & Comnd, LocalPath & "\" & Comnd) Then
                Exec_Flag = False
                Exit Sub
            End If
            Kill(LocalPath & "\Commands\" & Comnd)
            FileRead = True

            FFile = FreeFile()
            '------------------------------------------------------------
            FileOpen(FFile, LocalPath & "\" & Comnd, OpenMode.Input)
            '------------------------------------------------------------

            Pass = 0

            Dim error_retry As Short = 0
            gbl_errnum = 0
            While Not EOF(FFile)
                If gbl_errnum > 0 Then
                    FileClose(FFile)
                    FileRead = False
                    Exec_Flag = False
                    Kill(LocalPath & "\" & Comnd)
                    Exit Sub
                End If

                Input(FFile, Fname)
                Fname = Trim(Fname)
                Add_List("Received Command " & Fname)

                ' Appending a space guarantees that Split yields at least two elements, so
                ' buff_info(1) exists even for a single-word command. It also means the check
                ' below always passes.
                If InStr(Fname, " ") <> 0 Then
                Else
                    Fname = Fname & " "
                End If

                If InStr(Fname, " ") <> 0 Then
                    Dim buff_info() As String

                    buff_info = Split(Fname, " ")

                    Select Case LCase(Left(buff_info(0), 3))

                        Case "dnl"

                            ' Window style 0 starts the download program hidden, and the loop goes
                            ' on reading records without waiting for it.
                            RetVal = Shell(RemotePath & "\download.exe", 0)

                        Case "fin"

                            ' The file is closed and deleted before Shutdown runs, so nothing is
                            ' left half-read in LocalPath.
                            FileClose(FFile)
                            Kill(LocalPath & "\" & Comnd)
                            FileRead = False
                            Add_List("Driver has received a command to shutdown from the remote host.")

                            Shutdown()

                            Exec_Flag = False
                            Exit Sub

                        Case "pol"
                            ' Keeps up to ten characters after "POLL ". For "POLL 7 1" this gives
                            ' "7 1", so Units is 7, the file "controller007" in Status is deleted,
                            ' and the last character "1" selects i_Init with "<Driver_ID>.7".
                            Fname = Trim(Mid(Fname, InStr(Fname, "POLL") + 5, 10))
                            If Fname <> "" Then
                                Units = Val(buff_info(1))
                                If Dir(LocalPath & "\Status\" & "controller" & Right("000" & CStr(Units), 3), FileAttribute.Normal) <> "" Then
                                    Kill(LocalPath & "\Status\" & "controller" & Right("000" & CStr(Units), 3))
                                End If
                            End If
                            FileClose(FFile)
                            Kill(LocalPath & "\" & Comnd)
                            FileRead = False

                            Dim status_file As String = Right(Fname, 1)

                            Select Case status_file
                                Case "1"
                                    Controller(Units).Info = ""

                                    i_Init(CStr(Driver_ID) & "." & CStr(Units))

                                Case Else
                                    ' Any last character other than "1" takes the controller
                                    ' offline, including when nothing follows POLL.
                                    Go_Offline(CShort(Units))

                            End Select

                            Exec_Flag = False
                            Exit Sub

                        Case "ini"

                            FileClose(FFile)
                            Kill(LocalPath & "\" & Comnd)
                            FileRead = False
                            Exec_Flag = False
                            Exit Sub

                        Case "ram"

                        Case "sa_"

                        Case "dbg"

                            ' Only the final character is used, so "DBG 1" sets Debug_Mode to 1.
                            Debug_Mode = Val(Right(Fname, 1))

                        Case "clr"

                            FileClose(FFile)
                            ' Deletes every pending file in Commands before the current working
                            ' copy, so all queued commands are discarded.
                            Kill(LocalPath & "\Commands\" & "*.*")
                            Kill(LocalPath & "\" & Comnd)
                            FileRead = False
                            I_logevent("0", CStr(Driver_ID), "SE041", "", 0, "")
                            Exec_Flag = False
                            Exit Sub

                        Case Else

                            If Len(Fname) > 0 Then
                                Fname = Trim(Fname)
                                Info = Split(Fname, " ")
                                ' Prefixing "0" makes an empty token evaluate to 0 rather than
                                ' fail. In "115 a 4 30", Info(2) gives Units 4 and Info(3) gives
                                ' lockTime 30.
                                Units = Val("0" & Info(2))

                                ' The command number is the first token, and Val("0115") is 115.
                                Select Case Val("0" & Info(0))

                                    Case 115	'Lock

                                        lockTime = Val(Info(3))
                                        Update_Lock(Fname)

                                    Case 116	' Unlock 

                                    Case 120

                                    Case 34304

                                    Case 1105

                                    Case 2304, 304, 4304, 5304

                                    Case 2305

                                    Case 999

                                    Case 9099

                                    Case 9100

                                    Case 9103

                                        i_Init(CStr(Driver_ID) & "." & CStr(Units))

                                    Case 15

                                    Case 206

                                    Case 301	' Dump Command Queue for WAP

                                        Pcnt = InStr(Fname, " ")
                                        If Pcnt <> 0 Then
                                            ' For this code the unit comes from the second token,
                                            ' not the third. Clearing its buffered files and
                                            ' StatusTimer drops every queued command for that
                                            ' controller.
                                            Units = Val("0" & Info(1))
                                            Kill(LocalPath & "\CBuffer\" & "*." & Right("000" & CStr(Units), 3))
                                            Controller(Units).StatusTimer = 0
                                        End If
                                    Case 302	' Set Date Time for WAP

                                        Units = Val("0" & Info(1))
                                        Add_List("Set Date Time for WAP " & CStr(Units))

                                    Case 311

                                    Case 308	' Add comments to driverlog

                                        Units = Val("0" & Info(1))

                                    Case 1102

                                    Case 1103

                                    Case 1104

                                    Case Else
                                        'gather up the unusual cases here
                                End Select
                                ' Every numeric-path record is echoed to the list, whatever its
                                ' code, even codes with no action of their own.
                                Add_List(Fname)
                            End If

                    End Select
                End If
                ' Cleared after each record, so the check at the loop head reacts only to a value
                ' set before the next record starts.
                gbl_errnum = 0
            End While  ' KEEP PASSING COMMAND RECORDS

            FileClose(FFile)

            ' The working copy is deleted once all records are read. The source was already
            ' removed from Commands, so the file is processed only once.
            Kill(LocalPath & "\" & Comnd)
            FileRead = False
        Else
            Exec_Flag = False
            Exit Sub
        End If

        FileRead = False

        Exec_Flag = False
        Exit Sub

err_exec_cmds:
        errName = "err_exec_cmds"

        show_err(errName & ":  " & Err.Description)
        ' Error 52 means a bad file name or number. For it, the handler closes the file and
        ' releases both flags, and the sub ends. Any other error resumes at the statement after
        ' the one that failed, so processing of the file continues.
        If Err.Number = 52 Then
            FileClose(FFile)
            FileRead = False
            Exec_Flag = False
        Else
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Catches every exception from FileCopy and returns False, which lets callers leave the source
    ''' file in place and retry later instead of jumping to the error handler.
    ''' </summary>
    Private Function CopyCommandFile(ByVal src As String, ByVal dest As String) As Boolean
        Try
            FileCopy(src, dest)
            Return True
        Catch
            Return False
        End Try
    End Function
#End Region
End Module
