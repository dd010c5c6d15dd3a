''' <summary>
''' Requests to other drivers: command files into their Commands folders.
''' </summary>
Module PEL

    ''' <summary>
    ''' Writes msg as a one-line .cm0 command file into p\Commands (p is a driver folder).
    ''' </summary>
    Sub DynScrn_Req(ByVal p As String, ByVal msg As String)
        On Error GoTo tagError
        Dim Hndl As Short = FreeFile()
        Dim scrFileName As String = ComputerName & IS2_Lib.lastmod & ".tmp"
        FileOpen(Hndl, LocalPath & "\" & scrFileName, OpenMode.Output)
        PrintLine(Hndl, msg)
        FileClose(Hndl)
        FileCopy(LocalPath & "\" & scrFileName, p & "\Commands\" & ComputerName & IS2_Lib.lastmod & ".cm0")
        Kill(LocalPath & "\" & scrFileName)
        Exit Sub
tagError:
        show_err("err_DynScrn_Req:  " & Err.Description)
        FileClose(Hndl)
    End Sub

    ''' <summary>
    ''' For a camera URL c (ct 30000): the URL of PTZ command CMD_G (0 home, 19-22 right/left/up/
    ''' down, 50-55 focus/iris/zoom), "" for any other command.
    ''' </summary>
    Function Video_CMD(ByVal CMD_G As Short, ByVal ct As Short, ByVal c As String) As String
        If ct <> 30000 Then Return ""
        Dim actions As New Dictionary(Of Integer, String) From {{0, "move=home"}, {19, "move=right"}, {20, "move=left"}, {21, "move=up"},
            {22, "move=down"}, {50, "focus=near"}, {51, "focus=far"}, {52, "iris=open"}, {53, "iris=close"}, {54, "zoom=tele"}, {55, "zoom=wide"}}
        If Not actions.ContainsKey(CMD_G) Then Return ""
        Dim pos As Integer = InStrRev(c, "/")
        If pos <> 0 Then c = Left(c, pos - 1)
        Return c & "/cgi-bin/camctrl.cgi?" & actions(CMD_G)
    End Function

    ''' <summary>
    ''' Sends video command cmd (or the text d) for monitor m and camera c, both addresses of the
    ''' same video driver, as a "001:" line to that driver; the command text comes from the driver's
    ''' hardware\&lt;type&gt;.dvr [Protocol] section with &lt;Mon&gt; and &lt;Cam&gt; filled in.
    ''' </summary>
    Sub send_vid_cmd(ByVal cmd As Short, ByRef m As String, ByRef c As String, ByVal d As String)
        On Error Resume Next
        If StandAlone_Mode <> 0 Then Exit Sub
        Dim drv As String = Left(m, InStr(m, ".") - 1)
        If drv <> Left(c, InStr(c, ".") - 1) Then Exit Sub
        Dim dvr As String = RemotePath & "\hardware\" & r_driver("drivers", drv, "driver_type") & ".dvr"
        Dim line As String = IIf(d = "", IS2_Lib.read_info(dvr, "Protocol", "" & cmd), d)
        line = Replace(Replace(line, "<Mon>", Val("0" & Mid(m, InStr(m, "M") + 1, 4))), "<Cam>", Val("0" & Mid(c, InStr(c, "C") + 1, 4)))
        DynScrn_Req(RemotePath & "\Drivers\" & drv, "001:" & line)
    End Sub
End Module
