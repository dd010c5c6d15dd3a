''' <summary>
''' Turns video switching requests into driver-specific command text and hands it to driver
''' processes by writing files into their Commands folders under the remote path. Send_InterComm
''' pads its parameters to four characters and appends one line to a fixed file for driver 199.
''' send_vid_cmd works only when standalone_mode is 0: it resolves monitor and camera addresses
''' through the hardware database and the driver's .dvr profile, expands the profile's template
''' tokens, and writes one line per &lt;BRK&gt;-separated segment. It calls read_protocol for each
''' profile value and asc2hex for hex encoding. Video_CMD only builds and returns a camera control
''' URL or call string, and DynScrn_Req writes a message to a local temp file and then copies it
''' into the target Commands folder.
''' </summary>
Module DriverCommands
    Public Sub Send_InterComm(ByVal cmd As String, ByRef AA As String, ByRef BB As String)
        On Error GoTo err_Send_InterComm
        Dim msg As String = ""
        Dim p_block As String = ""
        Dim s_block As String = ""
        Dim x2, fno As Short
        Dim msg1 As String = ""
        Dim path As String = ""

        'builds the InterComm command string to be sent to server
        msg = ""

        Select Case cmd
            Case "I", "H", "V", "K", "J"
                'direct cmd with two params
                AA = Right("FFFF" & AA, 4)
                BB = Right("FFFF" & BB, 4)

                ' The message is the command letter plus eight characters, e.g. "I" with AA "FF12"
                ' and BB "0003" gives "IFF120003".
                msg = cmd & AA & BB

            Case "Q", "P", "L", "T", "t"
                'one param & "one" cmd
                '   AA contains INFO
                AA = Right("FFFF" & AA, 4)
                BB = Right("FFFF" & BB, 4)
                ' BB is padded for the caller, but only AA goes into the message.
                msg = cmd & AA

            Case "R", "M", "S"
                'one param & NO cmd
                AA = Right("0000" & AA, 4)
                msg = cmd & AA

            Case "N"
                'undocumented
                'send to pass only
                AA = Right("FFFF" & AA, 4)
                BB = Right("FFFF" & BB, 4)
                msg = cmd & AA & BB
            Case "O"
                'undocumented
                'send to pass only
                AA = (Right("0000" & AA, 4))
                ' Only this case adds a carriage return, and PrintLine then adds its own line
                ' ending after it.
                msg = cmd & AA & vbCr

        End Select

        ' A cmd that matches no case leaves msg empty, so nothing is written.
        If Len(msg) > 0 Then
            'NO poll for video
            'send to server
            x2 = 199
            ' FreeFile returns a file number not currently in use, which FileOpen and FileClose
            ' then share.
            fno = FreeFile()
            path = RemotePath & "\Drivers\" & x2
            ' The file name is fixed; Append mode adds to it, so a command the server has not
            ' picked up yet is kept.
            FileOpen(fno, path & "\Commands\it.000", OpenMode.Append)
            PrintLine(fno, msg)
            FileClose(fno)
        End If

        Exit Sub
' The handler reports the error and Resume Next continues with the statement after the one that
' failed.
err_Send_InterComm:
        errName = "err_Send_InterComm"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Encodes each character as two hex digits of its Asc code, e.g. "A1" becomes "4131"; Right$
    ''' of "00" &amp; Hex keeps a leading zero, so vbCr (13) becomes "0D", and an empty input gives
    ''' an empty result.
    ''' </summary>
    Public Function asc2hex(jk As String) As String
        Dim c As Short
        Dim tempstring As String

        tempstring = ""
        For c = 1 To Len(jk)
            tempstring = tempstring & Right$("00" & Hex(Asc(Mid(jk, c, 1))), 2)
        Next c
        asc2hex = tempstring
    End Function
    ''' <summary>
    ''' Reads key from the [Protocol] section of the named file under remotepath\hardware via
    ''' GetPrivateProfileString into a 512-space buffer; the returned character count trims the
    ''' padding, and the empty default makes a missing key give an empty string.
    ''' </summary>
    Public Function read_protocol(filename As String, ByVal key As String) As String
        Dim tempstring, x As String
        Dim path As String
        path = remotepath & "\hardware\" & filename
        tempstring = Space(512)
        x = GetPrivateProfileString("Protocol", key, "", tempstring, Len(tempstring), path)
        read_protocol = Left$(tempstring, CInt(x))
    End Function
    ''' <summary>
    ''' m and c are ByRef and come back replaced by the absolute, padded monitor and camera
    ''' addresses; d, when given, is the command template itself and also fills the &lt;Data&gt;
    ''' token.
    ''' </summary>
    Public Sub send_vid_cmd(ByVal cmd As Short, ByRef m As String, ByRef c As String, ByVal d As String)
        Dim adr As String = "" 'CONTROLLER ADDRESS
        Dim fno As Short
        On Error GoTo err_send_vid_cmd

        If standalone_mode = 0 Then

            Dim rs As ADODB.Recordset
            Dim vidaddr As String = "" 'SUB CONTROLLER ADDRESS
            Dim x1 As Short       'TEMP VARIABLE
            Dim port As String = "" 'COMM PORT OF SENDER
            Dim msg_array(9) As String 'BUFFER TO HOLD UNIQUE CONTROLLER MSG
            Dim text1 As String = ""
            Dim ct As Short
            Dim path As String = "" 'REMOTE DIRECTORY
            Dim pwd As String = ""
            Dim uc As Uni_Comm
            Dim m_addr, drv_id As Short
            Dim lp As Short 'LOOP COUNTER

            'clear contents of buffer array
            For lp = 0 To 9
                msg_array(lp) = ""
            Next lp


            'get last address from beginning of m
            If Left(m, InStr(m, ".") - 1) = Left(c, InStr(c, ".") - 1) Then
                Dim x As Short 'BRK POSITION, THEN LAST COMMAND INDEX
                Dim dc As Driver_Com
                Dim mconntest As Short
                Dim fname As String

                'begin the Monitor message
                x1 = InStr(m, ".")
                m_addr = CShort(Left(m, x1 - 1))
                x1 = InStr(x1 + 1, m, ".") - 1
                adr = Left$(m, x1)
                x1 = InStr(x1 + 2, m, ".") - 1
                vidaddr = Left$(m, x1)


                'Connect to access table
                rs = New ADODB.Recordset
                rs.ActiveConnection = DB_Hardware
                rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                rs.Open(SystemHelper.IS2_Lib.TSQL("select driver_type from drivers where driver_id = " & Val(m_addr) & ""))

                ' Prefixing "0" makes Val return 0 for an empty or null driver_type; the value
                ' names the .dvr profile file used below.
                mconntest = Val("0" & rs.Fields("driver_type").Value)
                rs.Close()

                '*** Replace M with Monitor devices absolute address
                m = Val("0" & Mid(m, InStr(m, "M") + 1, 4)) + Val("0" & SystemHelper.IS2_Lib.read_info(remotepath & "\hardware\" & mconntest & ".dvr", "Parameters", "Mon_Offset", False)) & ""

                '*** Replace C with Camera devices absolute address and omit factory
                c = Val("0" & Mid(c, InStr(c, "C") + 1, 4)) + Val("0" & SystemHelper.IS2_Lib.read_info(remotepath & "\hardware\" & mconntest & ".dvr", "Parameters", "Cam_Offset", False)) & ""

                'Pad Camera device address with leading 0's from protocol settings
                x1 = Val("0" & SystemHelper.IS2_Lib.read_info(remotepath & "\hardware\" & mconntest & ".dvr", "Parameters", "camera_padding", False))
                ' Example camera_padding 4: c "15" becomes "0015", while a longer c keeps only its
                ' last four digits; 0 or a missing setting leaves c unchanged.
                If x1 > 0 Then
                    c = Right(StrDup(x1, "0") & c, x1)
                End If

                'Pad Monitor device address with leading 0's from protocol settings
                x1 = Val("0" & SystemHelper.IS2_Lib.read_info(remotepath & "\hardware\" & mconntest & ".dvr", "Parameters", "monitor_padding", False))
                If x1 > 0 Then
                    m = Right(StrDup(x1, "0") & m, x1)
                End If

                'Connect to access table
                rs = New ADODB.Recordset
                rs.ActiveConnection = DB_Hardware
                rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' The controller row is found by adr, the first two dot fields of m, with single
                ' quotes doubled for the SQL literal.
                rs.Open(SystemHelper.IS2_Lib.TSQL("select connection_type, baud_rate, password from controllers where address = '" & Replace(adr, "'", "''") & "'"))

                dc.Connection_Type = Val("0" & rs.Fields("connection_type").Value)
                dc.baud_rate = Val("0" & rs.Fields("baud_rate").Value)
                dc.Password = "" & rs.Fields("password").Value
                rs.Close()

                'get driver commands
                uc.CKM = read_protocol(mconntest & ".dvr", "CKM")
                uc.EOM = read_protocol(mconntest & ".dvr", "EOM")
                uc.SOM = read_protocol(mconntest & ".dvr", "SOM")

                'get command string from \hardware\####.dvr file
                If d = "" Then
                    msg_array(0) = read_protocol(mconntest & ".dvr", CStr(cmd))
                Else
                    msg_array(0) = d
                End If

                'convert data into array and detect <brk>
                x = InStr(msg_array(0), "<BRK>")
                lp = 0
                While x <> 0
                    msg_array(lp + 1) = Mid(msg_array(lp), x + 5, 255)
                    msg_array(lp) = Left(msg_array(lp), x - 1)
                    lp = lp + 1
                    x = InStr(msg_array(lp), "<BRK>")
                End While
                ' x now holds the index of the last segment and bounds both loops below.
                x = lp
                For lp = 0 To x


                    ' Replace is case-sensitive, so the tokens must appear in the template exactly
                    ' as written here.
                    msg_array(lp) = Replace(msg_array(lp), "<SOM>", "" & uc.SOM)
                    msg_array(lp) = Replace(msg_array(lp), "<EOM>", "" & uc.EOM)
                    msg_array(lp) = Replace(msg_array(lp), "<CKM>", "" & uc.CKM)
                    msg_array(lp) = Replace(msg_array(lp), "<Data>", "" & d)
                    msg_array(lp) = Replace(msg_array(lp), "<Mon>", "" & m)
                    msg_array(lp) = Replace(msg_array(lp), "<Cam>", "" & c)

                    ' Mode is read again for each segment; in HEX mode the whole expanded segment,
                    ' including SOM, EOM and CKM text, is encoded by asc2hex.
                    Select Case UCase(read_protocol(mconntest & ".dvr", "Mode"))
                        Case "HEX"
                            msg_array(lp) = asc2hex(msg_array(lp))
                    End Select

                Next lp

                'write Command String to the driver's command folder
                fname = ""
                path = remotepath & "\Drivers\" & m_addr
                fname = Right(path, 2)
                If Left(fname, 1) = "\" Then
                    fname = Mid(fname, 2, 1)
                End If
                ' Behind an interconnect (connection type 50) the file goes to the interconnect's
                ' driver, the part of the password before the dot, as below.
                If dc.Connection_Type = 50 Then path = remotepath & "\Drivers\" & Left$(dc.Password, InStr(dc.Password, ".") - 1)
                fno = FreeFile()
                ' The file name is the computer name plus utag() plus drv_id padded to three
                ' digits; OpenMode.Output replaces any file already under that name.
                FileOpen(fno, path & "\Commands\" & SystemHelper.ComputerName & utag() & "." & Right("000" & drv_id, 3), OpenMode.Output)
                For lp = 0 To x
                    Select Case dc.Connection_Type
                        ' Connection types 0 and 4 get a "001:" prefix on each line; any other
                        ' type besides 50 writes nothing into the file.
                        Case 0, 4
                            msg_array(lp) = "001:" & msg_array(lp)
                            PrintLine(fno, msg_array(lp))
                        Case 50

                            ' The sub-controller lookup runs only for the first segment; port, ct
                            ' and the path found there are reused for the remaining segments.
                            If lp = 0 Then
                                'Get Comm Channel
                                rs = New ADODB.Recordset
                                rs.ActiveConnection = DB_Hardware
                                rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
                                rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                rs.Open(SystemHelper.IS2_Lib.TSQL("select [comm_channel] from sub_controllers where address = '" & Replace(vidaddr, "'", "''") & "'"))

                                port = dc.Password
                                x1 = CShort(rs.Fields("comm_channel").Value)
                                ' comm_channel 3, 4 and 5 map to ct 1, 2 and 3; any other channel
                                ' gives 0.
                                Select Case x1
                                    Case 3
                                        ct = 1
                                    Case 4
                                        ct = 2
                                    Case 5
                                        ct = 3
                                    Case Else
                                        ct = 0
                                End Select


                                'SEL "COM_PORT.0002"
                                x1 = InStr(port, ".")
                                path = Left$(port, x1 - 1)
                                path = remotepath & "\Drivers\" & path
                                port = Mid$(port, x1 + 1, 4)
                                rs.Close()
                            End If

                            'Prepare message for transmitting
                            text1 = asc2hex(msg_array(lp))
                            ' Example port "0002", baud 9600, ct 1 and segment "AB" give "320 0002
                            ' 9600 0 1 41420", the segment's hex followed by a trailing "0".
                            msg_array(lp) = "320 " & port & " " & dc.baud_rate & " 0 " & ct & " " & text1 & "0"
                            PrintLine(fno, msg_array(lp))
                    End Select
                Next lp
                FileClose(fno)

            End If
        End If
        Exit Sub
' The file is closed only when a number was taken; with no Resume the sub then ends.
err_send_vid_cmd:
        errName = "err_send_vid_cmd"
        show_err(errName & ":  " & Err.Description)
        If fno > 0 Then FileClose(fno)
    End Sub
    ''' <summary>
    ''' Only ct 30000 builds a result, from the camera string c; ct values from 10000 to 10999 and
    ''' all others leave the function returning Nothing.
    ''' </summary>
    Public Function Video_CMD(CMD_G As Short, ct As Short, c As String) As String
        Dim AxisDelimPos As Short
        Dim addr As String
        Dim vid_adr As String
        Dim tcp_delim_loc As Short
        Dim vid As String

        vid_adr = CStr(Driver_ID)
        Select Case ct
            Case 10000 To 10999
            Case 30000
                vid = c

                ' Call form: the string is lower-cased and viewlivevideo is replaced by
                ' SetCameraPTZ; later cases drop the last character and add an argument, e.g.
                ' "x.viewlivevideo(5)" with CMD_G 19 gives "x.SetCameraPTZ(5,1)".
                If InStr(LCase(vid), "viewlivevideo") Then
                    tcp_delim_loc = 2
                    vid = LCase(vid)
                    vid = Replace(vid, "viewlivevideo", "SetCameraPTZ")

                Else
                    tcp_delim_loc = 0
                    AxisDelimPos = InStrRev(vid, "/")
                    If AxisDelimPos Then vid = Left(vid, AxisDelimPos - 1)
                End If

                ' A CMD_G that matches no case makes the result an empty string.
                Select Case CMD_G
                    Case 0 'Select PTZ Control
                        Select Case tcp_delim_loc
                            Case 0
                                vid = vid & "/cgi-bin/camctrl.cgi?move=home"
                            Case 1
                                vid = vid & "/cgi-bin/camctrl.cgi?cust=1"
                            Case 2
                                vid = Left(vid, Len(vid) - 1) & ",0)"
                        End Select
                    ' Colour commands change only the call form; a URL-form camera gets its base
                    ' address back unchanged.
                    Case 6 To 8 'Color Controls
                        Select Case tcp_delim_loc
                            Case 2
                                vid = Left(vid, Len(vid) - 1) & "," & CStr(CMD_G) & ")"
                        End Select
                    Case 19 'PTZ Pan Right
                        Select Case tcp_delim_loc
                            Case 0
                                vid = vid & "/cgi-bin/camctrl.cgi?move=right"
                            Case 1
                            Case 2
                                vid = Left(vid, Len(vid) - 1) & ",1)"
                        End Select
                    Case 20 'PTZ Pan Left
                        Select Case tcp_delim_loc
                            Case 0
                                vid = vid & "/cgi-bin/camctrl.cgi?move=left"
                            Case 1
                            Case 2
                                vid = Left(vid, Len(vid) - 1) & ",0)"
                        End Select
                    Case 21 'PTZ Tilt Up
                        Select Case tcp_delim_loc
                            Case 0
                                vid = vid & "/cgi-bin/camctrl.cgi?move=up"
                            Case 1
                            Case Else
                                vid = Left(vid, Len(vid) - 1) & ",2)"
                        End Select
                    Case 22  'PTZ Tilt Down
                        Select Case tcp_delim_loc
                            Case 0
                                vid = vid & "/cgi-bin/camctrl.cgi?move=down"
                            Case 1
                            Case 2
                                vid = Left(vid, Len(vid) - 1) & ",3)"
                        End Select
                    ' The focus and iris cases append the URL query whichever form was detected.
                    Case 50 'Focus Near
                        vid = vid & "/cgi-bin/camctrl.cgi?focus=near"
                    Case 51 'Focus Far
                        vid = vid & "/cgi-bin/camctrl.cgi?focus=far"
                    Case 52 'Iris Open
                        vid = vid & "/cgi-bin/camctrl.cgi?iris=open"
                    Case 53 'Iris Close
                        vid = vid & "/cgi-bin/camctrl.cgi?iris=close"
                    Case 54 'PTZ Zoom in (tele)
                        Select Case tcp_delim_loc
                            Case 0
                                vid = vid & "/cgi-bin/camctrl.cgi?zoom=tele"
                            Case 1
                            Case 2
                                vid = Left(vid, Len(vid) - 1) & ",4)"
                        End Select
                    Case 55 'PTZ Zoom out (wide)
                        Select Case tcp_delim_loc
                            Case 0
                                vid = vid & "/cgi-bin/camctrl.cgi?zoom=wide"
                            Case 1
                            Case 2
                                vid = Left(vid, Len(vid) - 1) & ",5)"
                        End Select
                    ' Recording commands switch the call to SetCameraRecord and pass CMD_G minus
                    ' 60, so 62 gives argument 2.
                    Case 60 To 64
                        Select Case tcp_delim_loc
                            Case 2
                                vid = Replace(vid, "SetCameraPTZ", "SetCameraRecord")
                                vid = Left(vid, Len(vid) - 1) & "," & CStr(CMD_G - 60) & ")"
                        End Select
                    Case Else
                        vid = ""
                End Select
                Video_CMD = vid
            Case Else
                'ignore
        End Select
    End Function
    ''' <summary>
    ''' Writes msg to a temp file in LocalPath, copies it into p\Commands under a .cm0 name built
    ''' from the computer name and lastmod(), and then deletes the temp file.
    ''' </summary>
    Public Sub DynScrn_Req(ByVal p As String, ByVal msg As String)
        On Error GoTo err_DynScrn_Req

        Dim fno As Short
        Dim path1 As String
        Dim fname As String
        Dim dirx As String
        path1 = SystemHelper.ComputerName & (SystemHelper.IS2_Lib.lastmod()) & ".tmp"
        dirx = Right(p, 2)
        If Left(dirx, 1) = "\" Then
            dirx = Mid(dirx, 2, 1)
        End If
        fname = p & "\Commands\" & SystemHelper.ComputerName & (SystemHelper.IS2_Lib.lastmod()) & ".cm0"
        fno = FreeFile()
        FileOpen(fno, LocalPath & "\" & path1, OpenMode.Output)
        PrintLine(fno, msg)
        FileClose(fno)
        FileCopy(LocalPath & "\" & path1, fname)
        Kill(LocalPath & "\" & path1)
        Exit Sub
' The handler reports the error and closes the file number; with no Resume the sub ends.
err_DynScrn_Req:
        errName = "err_DynScrn_Req"
        show_err(errName & ":  " & Err.Description)
        FileClose(fno)
    End Sub

End Module
