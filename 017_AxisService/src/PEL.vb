Module PEL

    Private Utag_Counter As Integer

    Public Function utag() As Integer
        Utag_Counter += 1
        If Utag_Counter > 32000 Then
            Utag_Counter = 0
        End If
        utag = Utag_Counter
    End Function

    'this function converts ASCI to HEX
    Public Function asc2hex(ByVal jk As String) As String
        Dim strHexPart As String
        Dim Y As Short
        asc2hex = ""
        strHexPart = ""
        For Y = 1 To Len(jk)
            ' Two hex digits per character, e.g. "A" gives "41" and a line feed gives "0A". A code
            ' that needs more than two digits keeps only its last two.
            strHexPart = strHexPart + Right$("00" + Hex(Asc(Mid$(jk, Y, 1))), 2)
        Next
        asc2hex = strHexPart
    End Function
    'reads protocol from desired file
    Public Function read_protocol(ByVal filename As String, ByVal key As String) As String
        Dim returned, value As String
        Dim path As String
        read_protocol = ""
        returned = ""
        value = ""
        path = ""

        path = RemotePath + "\hardware\" + filename
        returned = Space$(512)
        ' value is the count of characters copied, so Left$ trims the 512-space buffer. A missing
        ' key gives the empty default and a count of 0, and entries longer than the buffer are
        ' cut.
        value = GetPrivateProfileString("Protocol", key, "", returned, Len(returned), path)
        read_protocol = Left$(returned, CInt(value))

    End Function

    'This sub creates the appropriate command to be sent to the file id.000
    'in the command seq for video
    Public Sub send_vid_cmd(ByVal cmd As Short, ByRef m As String, ByRef c As String, ByVal set_rest As String)
        Dim sid As Short
        Dim j As Integer
        Dim dvr_id As Short
        Dim connection_id As String = ""
        Dim dvr_type As Short
        Dim RS As ADODB.Recordset
        Dim i As Short
        Dim s As Short
        Dim tmp_p As String
        Dim ctid As String = ""
        Dim dc As Driver_Com
        Dim uni_com As Uni_Comm
        Dim commands(9) As String
        Dim v1 As String
        Dim d1 As String
        Dim it As String = ""
        Dim chn As Short
        Dim dv As Short
        Dim up As Short

        ' A failing step is skipped and the next statement runs, so a missing row or value leaves
        ' the default in place instead of stopping, e.g. with no driver row dvr_type stays 0.
        On Error Resume Next
        tmp_p = ""
        v1 = ""
        d1 = ""
        If StandAlone_Mode = 0 Then
            'split multiple cmds into single cams
            For i = 0 To 9
                commands(i) = ""
            Next i
            'THIS IS THE OLD METHOS FOR VIDEO COMMANDS
            'IF THE TELL AND REQ WERE THE SAME DVR- ONLY CHANGE CAMERA NUMBER
            If Left(m, InStr(m, ".", CompareMethod.Binary) - 1) = Left(c, InStr(c, ".", CompareMethod.Binary) - 1) Then
                'if camera number search greater than contr number then multiple cams
                i = InStr(m, ".", CompareMethod.Binary)
                dvr_id = Left(m, i - 1)
                ' Each search starts past the dot just found, so for m = "12.3.5.M0002" this gives
                ' dvr_id "12", ctid "12.3" and connection_id "12.3.5". Each id keeps all the
                ' segments before it.
                i = InStr(i + 1, m, ".", CompareMethod.Binary) - 1
                ctid = Left(m, i)
                i = InStr(i + 2, m, ".", CompareMethod.Binary) - 1
                connection_id = Left(m, i)
                RS = New ADODB.Recordset
                RS.ActiveConnection = DB_Hardware
                RS.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                RS.LockType = ADODB.LockTypeEnum.adLockOptimistic
                RS.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                RS.Open(TSQL("select driver_type from drivers where driver_id = " & Val(dvr_id) & ""))
                dvr_type = Val("0" & RS.Fields("driver_type").Value)
                RS.Close()
                ' m and c are ByRef, so the caller gets back the offset numbers. Up to four
                ' characters after the first "M" (or "C") are read, e.g. "M0002" with Mon_Offset 1
                ' gives 3. A missing offset reads as 0.
                m = Val("0" & Mid(m, InStr(m, "M", CompareMethod.Binary) + 1, 4)) + Val("0" & IS2_Lib.read_info(RemotePath & "\hardware\" & dvr_type & ".dvr", "Parameters", "Mon_Offset"))
                c = Val("0" & Mid(c, InStr(c, "C", CompareMethod.Binary) + 1, 4)) + Val("0" & IS2_Lib.read_info(RemotePath & "\hardware\" & dvr_type & ".dvr", "Parameters", "Cam_Offset"))
                i = Val("0" & IS2_Lib.read_info(RemotePath & "\hardware\" & dvr_type & ".dvr", "Parameters", "camera_padding"))
                If i > 0 Then
                    ' Padding both fills and cuts: with camera_padding 3, camera 7 becomes "007"
                    ' and camera 1234 becomes "234".
                    c = Right$(StrDup(i, "0") + c, i)
                End If
                i = Val("0" & IS2_Lib.read_info(RemotePath & "\hardware\" & dvr_type & ".dvr", "Parameters", "monitor_padding"))
                If i > 0 Then
                    m = Right$(StrDup(i, "0") + m, i)
                End If
                RS = New ADODB.Recordset
                RS.ActiveConnection = DB_Hardware
                RS.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                RS.LockType = ADODB.LockTypeEnum.adLockOptimistic
                RS.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                RS.Open(TSQL("select connection_type, baud_rate, password from controllers where address = '" & Replace(ctid, "'", "''") & "'"))
                dc.Connection_Type = Val("0" & RS.Fields("connection_type").Value)
                dc.baud_rate = Val("0" & RS.Fields("baud_rate").Value)
                dc.Password = "" & RS.Fields("password").Value
                RS.Close()
                uni_com.Checksum = read_protocol(dvr_type & ".dvr", "CKM")
                uni_com.EndOfMessage = read_protocol(dvr_type & ".dvr", "EOM")
                uni_com.StartOfMessage = read_protocol(dvr_type & ".dvr", "SOM")
                ' With set_rest empty, the template is the Protocol entry keyed by the command
                ' number in the .dvr file. Otherwise set_rest itself is the template and also
                ' fills <Data>.
                If set_rest = "" Then
                    'CREARTE THE PROTOCOL HERE
                    commands(0) = read_protocol(dvr_type & ".dvr", "" & cmd)
                Else
                    commands(0) = set_rest
                End If
                'Determine if multiple cam
                'any multiple cameras will have a <BRK>
                j = InStr(commands(0), "<BRK>", CompareMethod.Binary)
                s = 0
                'loop for <BRK>
                While j <> 0
                    ' Each <BRK> moves the rest into the next slot, e.g. "A<BRK>B<BRK>C" gives
                    ' "A", "B", "C" and s = 2. The tail after a marker is capped at 255
                    ' characters, and only nine markers fit in commands(0..9).
                    commands(s + 1) = Mid(commands(s), j + 5, 255)
                    commands(s) = Left(commands(s), j - 1)
                    s = s + 1
                    j = InStr(commands(s), "<BRK>", CompareMethod.Binary)
                End While
                'loop to replace constants and update monitor / cameras
                j = s
                For s = 0 To j
                    ' Order matters here. <Data> is filled in before <Mon> and <Cam>, so any <Mon>
                    ' or <Cam> markers inside set_rest are also replaced.
                    commands(s) = Replace(commands(s), "<SOM>", "" & uni_com.StartOfMessage, 1, -1, CompareMethod.Binary)
                    commands(s) = Replace(commands(s), "<EOM>", "" & uni_com.EndOfMessage, 1, -1, CompareMethod.Binary)
                    commands(s) = Replace(commands(s), "<CKM>", "" & uni_com.Checksum, 1, -1, CompareMethod.Binary)
                    commands(s) = Replace(commands(s), "<Data>", "" & set_rest, 1, -1, CompareMethod.Binary)
                    commands(s) = Replace(commands(s), "<Mon>", "" & m, 1, -1, CompareMethod.Binary)
                    commands(s) = Replace(commands(s), "<Cam>", "" & c, 1, -1, CompareMethod.Binary)
                    ' In HEX mode the whole piece, framing included, is converted after
                    ' substitution, so "AB" becomes "4142".
                    Select Case UCase(read_protocol(dvr_type & ".dvr", "Mode"))
                        Case "HEX"
                            commands(s) = asc2hex(commands(s))
                    End Select
                Next s
                it = ""
                d1 = RemotePath & "\Drivers\" & dvr_id
                it = Right$(d1, 2)
                If (Left$(it, 1) = "\") Then
                    it = Mid$(it, 2, 1)
                End If
                ' Behind an interconnect (connection type 50) the file goes to the interconnect's
                ' driver, the part of the controller's password before the dot, as below.
                If dc.Connection_Type = 50 Then d1 = RemotePath & "\Drivers\" & Left(dc.Password, InStr(dc.Password, ".", CompareMethod.Binary) - 1)
                'start to write data in commands file
                'get free file
                dv = FreeFile()
                ' The extension is the command number in three digits, e.g. cmd 5 gives ".005".
                ' Numbers above 999 keep only their last three digits.
                FileOpen(dv, d1 & "\Commands\" & ComputerName & "" & utag() & "." & Right("000" & CStr(cmd), 3), OpenMode.Output)
                'write until no more
                For s = 0 To j
                    ' Only connection types 0, 4 and 50 write lines. For any other type the
                    ' command file is still created, but empty.
                    Select Case dc.Connection_Type
                        Case 0, 4
                            commands(s) = "001:" & commands(s)
                            PrintLine(dv, commands(s))
                        Case 50 'interconnect
                            ' The port and address are looked up only for the first piece. Later
                            ' pieces reuse chn and it.
                            If (s = 0) Then
                                'find the port
                                RS = New ADODB.Recordset
                                RS.ActiveConnection = DB_Hardware
                                RS.CursorType = ADODB.CursorTypeEnum.adOpenStatic
                                RS.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                RS.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                RS.Open(TSQL("select [comm_channel] from sub_controllers where address = '" & Replace(connection_id, "'", "''") & "'"))
                                it = dc.Password
                                sid = RS.Fields("comm_channel").Value
                                ' comm_channel 3, 4 and 5 map to channels 1, 2 and 3. Any other
                                ' value sends on channel 0.
                                Select Case sid
                                    Case 3 ' Interconnect Port 1 
                                        chn = 1
                                    Case 4
                                        chn = 2
                                    Case 5
                                        chn = 3
                                    Case Else
                                        chn = 0
                                End Select
                                ' dc.Password is read as a driver, a dot, then an address. Up to
                                ' four characters after the first dot become the address, e.g.
                                ' "20.0005" gives "0005".
                                up = InStr(it, ".", CompareMethod.Binary)
                                d1 = Left(it, up - 1)
                                d1 = RemotePath & "\Drivers\" & d1
                                it = Mid(it, up + 1, 4)
                                RS.Close()
                            End If
                            v1 = asc2hex(commands(s))
                            ' Example: address "0005", baud 9600, channel 1 and command "AB" give
                            ' "320 0005 9600 0 1 41420". The single "0" after the hex data is
                            ' always added.
                            commands(s) = "320 " & it & " " & dc.baud_rate & " 0 " & chn & " " & v1 & "0"
                            PrintLine(dv, commands(s))
                    End Select
                Next s
                FileClose(dv)
            End If
        End If
    End Sub

    'handles all the video commands and CMD_G rules from REALTIME protocol
    Public Function Video_CMD(ByVal CMD_G As Short, ByVal ct As Short, ByVal c As String) As String

        Dim x As Short
        Dim Drv_ID As String
        Dim v As Short
        Dim s As String

        Dim vid_cmd As String

        ' Only ct = 30000 builds a command. Every other ct, 10000 to 10999 included, returns an
        ' empty string.
        Video_CMD = ""
        s = ""
        Drv_ID = ""
        vid_cmd = ""

        'drivers 10000 and 10080 dedicated to CCTV Protocol
        Drv_ID = CStr(Driver_ID)


        'filter through CMD# for valid Video CMDs
        Select Case ct
            'all commands below 11000 use cm to determine type of CMD
            Case 10000 To 10999
                'IP CAMERAS ares 30000 and use video cmds in this file
            Case 30000    'camera protocol 3.0
                'third parameter is used for camera #'s
                'Process Video Commands
                'The Following will determine which
                'type of video command to process
                vid_cmd = c
                ' The test ignores case, and the whole command is lowercased before the name is
                ' swapped, so the camera name is passed on in lowercase.
                If InStr(LCase(vid_cmd), "viewlivevideo") <> 0 Then
                    'This is the first command in the
                    'new Video Routine for IP Cameras
                    v = 2
                    'the objective is to format this command
                    'in a manner consistent with the other
                    'CMD_G options to accomodate the next
                    'event by swithching to VB Script
                    'modification for client

                    'this will preserve the camera name
                    'the vbscript format demand is
                    'SetCameraPTZ("camera_name",CMGCmd)
                    'the rules below will modify the
                    'viewlivevideo command for this effect
                    vid_cmd = LCase(vid_cmd)
                    ' Later steps drop the last character and append ",n)", so this form must end
                    ' in ")". e.g. ViewLiveVideo("Cam1") with CMD_G 19 becomes
                    ' SetCameraPTZ("cam1",1).
                    vid_cmd = Replace(vid_cmd, "viewlivevideo", "SetCameraPTZ")
                Else
                    'this is for all other Camera Commands
                    'not dealing with the viewlivevideo event
                    'this would be for first time access of
                    'an IP camera
                    v = 0
                    'This will remove the port number ie ":80"
                    'from the IP address for subsequent access
                    'to the IP camera
                    x = InStrRev(vid_cmd, "/")
                    ' Everything from the last "/" on is dropped, e.g. "cam1/view" becomes "cam1".
                    ' With no "/" the command is left as it is.
                    If x Then vid_cmd = Left(vid_cmd, x - 1)
                End If
                'the main objective is to append
                'the correct string for each
                'CMD_G cmd type to the existing
                'command sent
                Select Case CMD_G
                    ' With v = 0, a CMD_G that has no Case 0 branch (6, 7, 8, 60 to 64) returns
                    ' the shortened command unchanged.
                    Case 0
                        'Stop movement
                        Select Case v
                            Case 0
                                'Home Position
                                vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?move=home"
                            Case 1
                                'Stop Movement
                                vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?cust=1"
                            Case 2
                                'this is for vbscript
                                'modification stop movement
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & ",0)"
                        End Select
                    Case 6
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 2
                                'this is for vbscript
                                'modification define hot 1
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & "," & CMD_G & ")"
                        End Select
                    Case 7
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 2
                                'this is for vbscript
                                'modification define hot 2
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & "," & CMD_G & ")"
                        End Select
                    Case 8
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 2
                                'this is for vbscript
                                'modification define hot 3
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & "," & CMD_G & ")"
                        End Select
                    Case 19
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 0
                                'Move Right
                                vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?move=right"
                            Case 1
                                'cannot decide jolly boolean cmd 104
                            Case 2
                                'this is for vbscript
                                'modification move right
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & ",1)"
                        End Select
                    Case 20
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 0
                                'Move Left
                                vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?move=left"
                            Case 1
                                'cannot decide jolly boolean cmd 104
                            Case 2
                                'this is for vbscript
                                'modification move left
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & ",0)"
                        End Select
                    Case 21
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 0
                                'Move UP
                                vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?move=up"
                            Case 1
                                'Cannot decide jolly boolean cmd 106
                            Case Else
                                'this is for vbscript
                                'modification move up
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & ",2)"
                        End Select
                    Case 22
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 0
                                'Move Down
                                vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?move=down"
                            Case 1
                                'Cannot decide jolly boolean cmd 107
                            Case 2
                                'this is for vbscript
                                'modification move down
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & ",3)"
                        End Select
                    Case 50
                        'Focus Far not used for docu
                        vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?focus=near"
                    Case 51
                        'Focus Near not used for docu
                        vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?focus=far"
                    Case 52
                        'Iris Open not used for docu
                        vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?iris=open"
                    Case 53
                        'Iris Close not used for docu
                        vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?iris=close"
                    Case 54
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 0
                                'Zoom In
                                vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?zoom=tele"
                            Case 2
                                'this is for vbscript
                                'modification zoom in
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & ",4)"
                        End Select
                    Case 55
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 0
                                'Zoom Out
                                vid_cmd = vid_cmd & "/cgi-bin/camctrl.cgi?zoom=wide"
                            Case 2
                                'this is for vbscript
                                'modification zoom out
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & ",5)"
                        End Select
                    Case 60
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 2
                                'this is for vbscript
                                'modification record 1 start
                                'this requires a change in the base
                                'command for vbscript tagDeclarations
                                vid_cmd = Replace(vid_cmd, "SetCameraPTZ", "SetCameraRecord")
                                ' The subtraction runs before the "&" joins, so CMD_G 60 to 64
                                ' pass record values 0 to 4, e.g. 62 gives
                                ' SetCameraRecord("cam1",2).
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & "," & CMD_G - 60 & ")"
                        End Select
                    Case 61
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 2
                                'this is for vbscript
                                'modification record 2 start
                                'this requires a change in the base
                                'command for vbscript tagDeclarations
                                vid_cmd = Replace(vid_cmd, "SetCameraPTZ", "SetCameraRecord")
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & "," & CMD_G - 60 & ")"
                        End Select
                    Case 62
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 2
                                'this is for vbscript
                                'modification record 3 start
                                'this requires a change in the base
                                'command for vbscript tagDeclarations
                                vid_cmd = Replace(vid_cmd, "SetCameraPTZ", "SetCameraRecord")
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & "," & CMD_G - 60 & ")"
                        End Select
                    Case 63
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 2
                                'this is for vbscript
                                'modification stop record 1
                                'this requires a change in the base
                                'command for vbscript tagDeclarations
                                vid_cmd = Replace(vid_cmd, "SetCameraPTZ", "SetCameraRecord")
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & "," & CMD_G - 60 & ")"
                        End Select
                    Case 64
                        'the objective is to format this command
                        'in a manner consistent with the other
                        'CMD_G options to accomodate the next
                        'event by swithching to VB Script
                        'modification for client
                        Select Case v
                            Case 2
                                'this is for vbscript
                                'modification stop record 2
                                'this requires a change in the base
                                'command for vbscript tagDeclarations
                                vid_cmd = Replace(vid_cmd, "SetCameraPTZ", "SetCameraRecord")
                                vid_cmd = Left(vid_cmd, Len(vid_cmd) - 1) & "," & CMD_G - 60 & ")"
                        End Select
                    ' An unsupported CMD_G returns an empty string.
                    Case Else
                        'vbScript Command Not Supported
                        'This is a place holder for future
                        'enhancements on the VideoEvents script
                        vid_cmd = ""
                End Select
                Video_CMD = vid_cmd
            Case Else
        End Select
    End Function

    ''' <summary>
    ''' Writes msg as a command file into the commands folder under the driver path p.
    ''' </summary>
    Public Sub DynScrn_Req(ByVal p As String, ByVal msg As String)
        On Error GoTo ErrorHandler
        Dim a As Short
        Dim outfile As String
        Dim fn As String
        Dim infile As String
        Dim vt As String = ""

        infile = ""
        fn = ComputerName & IS2_Lib.lastmod() & ".tmp"
        vt = Right$(p, 2)
        If Left$(vt, 1) = "\" Then
            vt = Mid$(vt, 2, 1)
        End If
        ' The target file has a .cm0 extension and a name built from the computer name and
        ' lastmod(), like the temporary file.
        infile = p & "\" & "Commands\" & ComputerName & IS2_Lib.lastmod() & ".cm0"
        'write the file to Local Machine
        a = FreeFile()
        ' The message is written to a local temporary file first, then copied into place in one
        ' call.
        outfile = LocalPath & "\" & fn
        FileOpen(a, outfile, OpenMode.Output)
        PrintLine(a, msg)
        FileClose(a)
        'Send the Local file to the Remote PC C:\Drivers Folders
        FileCopy(LocalPath & "\" & fn, infile)
        ' If the copy fails, the handler runs and this delete is skipped, so the temporary file
        ' stays in LocalPath.
        Kill(LocalPath & "\" & fn)
        Exit Sub

ErrorHandler:
        errName = "err_DynScrn_Req"
        show_err(errName + ":  " + Err.Description)
        FileClose(a)
        Exit Sub
    End Sub

End Module
