' Sends driver and controller status to a TCP listener or into profile (INI-style) files. It also
' writes event, alarm and display messages as files that are copied to a remote Events folder, and
' it logs and reacts to errors. Write_Info picks network or file by DriverMode and section name.
' show_err stores Err.Number in gbl_errnum, which db_err_proc later reads and clears.
Imports System.Net.Sockets


Partial Module m_cnr

    ''' <summary>
    ''' A new connection is opened for each message and closed in Finally even when Connect or Write
    ''' throws; the exception still reaches the caller.
    ''' </summary>
    Public Sub Send_Data(ByVal strMsg As String)
        Dim client As New TcpClient()
        Try
            client.Connect(Web_IP, CInt(SDK_Port))
            Dim stream As IO.Stream = client.GetStream()
            Dim myByte() As Byte = Text.Encoding.ASCII.GetBytes(strMsg)
            stream.Write(myByte, 0, myByte.Length)
        Finally
            client.Close()
        End Try
    End Sub

    Public Sub Write_Info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal DB As String)

        ' Any error, including a failed Send_Data, resumes at the next statement, so the caller
        ' never sees it.
        On Error GoTo werror
        Dim RetVal As Integer
        Dim myPath As String = ""

        '-- for drivermode  = 1 or for a Service call
        If DriverMode = 1 Then
            Select Case LCase(APPname)
                Case "status_controllers"
                    '-- MUST send to network.
                    Send_Data("<controller> " & Driver_ID & "." & Val("0" & Right(DB, 3)) & " " & fld & "=" & dta & "</controller>" & vbCr)

                Case "status_drivers"
                    '-- MUST send to network.
                    Send_Data("<driver> " & Driver_ID & " " & fld & "=" & dta & "</driver>" & vbCr)
                Case Else
                    myPath = LocalPath & "\" & DB
                    RetVal = WritePrivateProfileStringIS(APPname, fld, dta, myPath)
            End Select
        Else
            myPath = LocalPath & "\" & DB
            RetVal = WritePrivateProfileStringIS(APPname, fld, dta, myPath)
        End If
        Exit Sub
werror:
        Resume Next
    End Sub
    Public Function WritePrivateProfileStringIS(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        ' Serializes profile writes made through this function across threads.
        SyncLock _iniLock
            WritePrivateProfileStringIS = WritePrivateProfileString(lpApplicationName, lpKeyName, lpString, lpFileName)
        End SyncLock
    End Function

    Public Sub Write_Info2(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal filename As String)
        On Error GoTo werror
        Dim RetVal As Integer
        ' Takes a full file path and writes directly, outside _iniLock.
        RetVal = WritePrivateProfileString(APPname, fld, dta, filename)

        Exit Sub
werror:
        Resume Next
    End Sub

    Public Sub Write_EventAlarm(ByVal msg As String, ByVal o As Short)
        Dim dst As String = ""
        Dim namep As String = ""
        Dim fno As Short
        fno = FreeFile()
        If fno > 0 Then
            Select Case o
                Case 0 'event
                    namep = Driver_ID & "_" & utag() & ".evn"
                Case 1 'alarm
                    namep = Driver_ID & "_" & utag() & ".aln"
                Case 2 'display
                    namep = Driver_ID & "_" & utag() & ".dsp"
            End Select
            dst = OS.IS2_Lib.xKeyHide(msg, "IMY")
            ' The file is written and closed before it is copied to RemotePath\Events, and the
            ' local copy is then deleted.
            FileOpen(fno, LocalPath & "\" & namep, OpenMode.Output)
            PrintLine(fno, dst)
            FileClose(fno)
            FileCopy(LocalPath & "\" & namep, RemotePath & "\Events\" & namep)
            Kill(LocalPath & "\" & namep)
        End If
    End Sub

    Public Function utag() As Integer
        Utag_Counter = Utag_Counter + 1
        ' At 32000 the increment gives 32001, which resets to 0, so values run 1 to 32000 and then
        ' 0, 1 again.
        If Utag_Counter > 32000 Then Utag_Counter = 0
        utag = Utag_Counter
    End Function

    Public Function bintodec(ByVal s As String) As Short
        'change s = bin (8) into a decimal.. eg: 11110000 = 240
        Dim n As Short
        bintodec = 0
        For n = 1 To Len(s)
            ' Each character is weighted by 2 raised to its distance from the right end, so "101"
            ' gives 4 + 0 + 1 = 5 and an empty string gives 0.
            bintodec = bintodec + (Val(Mid$(s, n, 1)) * (2 ^ (Len(s) - n)))
        Next
    End Function

    ''' <summary>
    ''' d is ByRef and is reduced as each bit is taken, so the caller's variable ends at 0 for
    ''' inputs 0 to 255. An input of 300 yields "11111111" and leaves d at 45.
    ''' </summary>
    Public Function dectobin(ByRef d As Short) As String
        'change d = decimal to bin.. eg: 240 = 11110000
        Dim temp As Short
        Dim n As Short
        Dim tstr As String
        tstr = ""
        For n = 7 To 0 Step -1 'go down from 7 to 0
            temp = d - (2 ^ n)
            If temp >= 0 Then
                tstr = tstr & "1"
                d = temp
            Else
                tstr = tstr & "0"
            End If
        Next n
        dectobin = tstr
    End Function

    Public Sub Add_List(ByVal m As String)
        System.Diagnostics.Trace.WriteLine(m)
    End Sub

    Public Sub show_err(ByVal j As String)
        ' Err.Number is read here, so this must run while the error is still set.
        gbl_errnum = Err.Number
        Log_Error_Events("*** " & j)
        If OS.Display_MCS = True Then Add_List(gbl_errnum & ":  " & j)
        ' End stops the process after Shutdown, so nothing after this runs. An error inside
        ' Shutdown itself is only logged.
        If OS.Data_Error = True And errName <> "err_MDIForm_Unload" Then
            Shutdown()
            End
        Else
            ' These two error numbers end the process only when SQL_Server is above 0 and errName
            ' is not "err_MDIForm_Unload"; otherwise the error is only logged.
            Select Case gbl_errnum
                Case -2147467259 '- SQL being stupid.
                    If SQL_Server > 0 And errName <> "err_MDIForm_Unload" Then
                        Shutdown()
                        End
                    End If
                Case -2147217846
                    If SQL_Server > 0 And errName <> "err_MDIForm_Unload" Then
                        Shutdown()
                        End
                    End If
            End Select
        End If
    End Sub

    Public Sub Log_Error_Events(ByVal m As String)
        ' Logging failures are ignored, and nothing is written unless Debug_Mode is above 0.
        On Error Resume Next
        Dim pathfilen As String
        Dim ft As Integer
        If Debug_Mode > 0 Then
            ft = FreeFile()
            pathfilen = RemotePath & "\Drivers\" & 23000 & "-" & Driver_ID & ".log"
            FileOpen(ft, pathfilen, OpenMode.Append)
            If ZULU_Time = 0 Then
                PrintLine(ft, "(" & Now.ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
            Else
                ' Get_GMT's value is kept in the global GMT and subtracted as seconds from local
                ' time, so GMT = 3600 stamps the entry one hour earlier.
                GMT = Get_GMT()
                PrintLine(ft, "(" & DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
            End If
            FileClose(ft)
        End If
    End Sub

    Public Function db_err_proc() As Boolean

        '******************************************************************************
        ' Check for ADO Errors and Handle them
        '******************************************************************************
        Select Case gbl_errnum
            Case -2147217864, 91, 3704, 3420 'VB error 91 when a FindNext fails.
                ' Because gbl_errnum is cleared here, a second call returns False until show_err
                ' sets it again.
                db_err_proc = True
                Add_List("*** DB Error " & gbl_errnum & " Procedure ***")
                gbl_errnum = 0
            Case Else
                db_err_proc = False
        End Select
    End Function

End Module
