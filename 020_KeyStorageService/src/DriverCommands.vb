''' <summary>
''' Builds command text for hardware drivers and writes it as files into the Commands folder of a
''' driver under CommandProcessor.RemotePath. Send_InterComm appends fixed-format intercom entries
''' to one shared file. send_vid_cmd resolves the driver and controller for a video target from the
''' DB_Hardware database and the driver's .dvr protocol file, then expands a command template into
''' one new file per call; read_protocol and asc2hex serve it. Video_CMD only returns a camera
''' command string and writes nothing, while DynScrn_Req delivers a message by writing it locally
''' and then copying it into a driver folder.
''' </summary>
Module DriverCommands


    '****************************************************************************************
    'This Function sends all path based commands to IntercomServer 
    '****************************************************************************************
    Public Sub Send_InterComm(ByVal cmd As String, ByRef AA As String, ByRef BB As String)
        ' Each failing statement is reported through show_err and then skipped, so one failure
        ' (for example, in FileOpen) can be followed by further reported errors from the
        ' statements after it.
        On Error GoTo Err_Chk
        Dim Entry As String
        Dim O_DN As String
        Dim A11 As Short
        Dim I_dev As Short

        Entry = ""
        ' The command letter selects the entry layout; for example, cmd "I" with AA "12" and BB
        ' "3" gives the entry "IFF12FFF3".
        Select Case cmd
            Case "I", "H", "V", "K", "J" 'Single Door Ckt1/Ckt2
                ' AA and BB are ByRef, so the caller gets back the padded values; Right keeps only
                ' the last four characters, so "123456" becomes "3456".
                AA = Right("FFFF" & AA, 4)
                BB = Right("FFFF" & BB, 4)
                Entry = cmd & AA & BB
            Case "S", "Q", "P", "T", "t", "L", "R", "M" 'Single Path Ckt1/Ckt2
                ' BB is still padded and handed back to the caller, but only AA goes into the
                ' entry for these path commands.
                AA = Right("FFFF" & AA, 4)
                BB = Right("FFFF" & BB, 4)
                Entry = cmd & AA
            Case "N" ' Door Node's
                AA = Right("FFFF" & AA, 4)
                BB = Right("FFFF" & BB, 4)
                Entry = cmd & AA & BB
            Case "O" 'Outputs
                ' Outputs are padded with zeros instead of F, and the entry carries its own
                ' carriage return ahead of the line ending that PrintLine adds.
                AA = Right("0000" & AA, 4)
                Entry = cmd & AA & vbCr
        End Select
        ' A command letter not listed above leaves Entry empty, so nothing is written.
        If Len(Entry) > 0 Then
            A11 = 199
            I_dev = FreeFile()
            'Change 02/05/09 Added Pathing
            O_DN = CommandProcessor.RemotePath & "\Drivers\" & A11
            ' Always writes to driver folder 199. Opening for Append keeps any it.000 that is
            ' still there.
            FileOpen(I_dev, O_DN & "\Commands\it.000", OpenMode.Append)
            PrintLine(I_dev, Entry)
            FileClose(I_dev)
        End If
        Exit Sub
Err_Chk:
        CommandProcessor.errName = "err_Send_InterComm"
        CommandProcessor.show_err(CommandProcessor.errName & ":  " & Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Turns each character into its two-digit hex character code; an empty input returns an empty
    ''' string.
    ''' </summary>
    Public Function asc2hex(ByVal jk As String) As String
        Dim tmp As String
        Dim i As Short
        tmp = ""
        For i = 1 To Len(jk)
            ' For example, "A" has code 65, Hex gives "41", and "00" padding keeps single-digit
            ' codes such as 9 as "09".
            tmp = tmp & Right("00" & Hex(Asc(Mid(jk, i, 1))), 2)
        Next i
        asc2hex = tmp
    End Function

    'Added this function because when the routine from the SystemApi library was called, servers locked
    Function read_protocol(ByVal filename As String, ByVal key As String) As String
        Dim lpAppName, lpdefault As String
        Dim retval As String
        Dim lpReturnedString, TMP As String
        ' Only the [Protocol] section of a file in the shared hardware folder is read.
        TMP = CommandProcessor.RemotePath + "\hardware\" + filename
        lpReturnedString = Space(512)
        lpAppName = "Protocol"
        lpdefault = ""
        ' GetPrivateProfileString returns the number of characters it copied into the 512-space
        ' buffer, so Left trims the padding; a missing key yields the empty default and length 0,
        ' so the function returns "".
        retval = CommandProcessor.GetPrivateProfileString(lpAppName, key, lpdefault, lpReturnedString, Len(lpReturnedString), TMP)
        read_protocol = Left(lpReturnedString, CInt(retval))
        Return CStr(read_protocol)
    End Function
    ''' <summary>
    ''' Expands a driver command template for monitor m and camera c and writes the resulting lines
    ''' as one command file for the driver; m and c are ByRef and come back as the offset, padded
    ''' numbers that were used.
    ''' </summary>
    Public Sub send_vid_cmd(ByVal cmd As Short, ByRef m As String, ByRef c As String, ByVal d As String)
        Dim mon As String
        Dim HOLD As String
        On Error Resume Next
        Dim rs As ADODB.Recordset
        Dim HOLD1 As String
        Dim I As Short
        Dim I_dev As String
        Dim drive_comm(9) As String
        Dim JK As String
        Dim sub_dev As Short
        Dim O_DN As String
        Dim def_mon As Short
        Dim Port As Short
        Dim Comm As CommandProcessor.Uni_Comm
        Dim PreferredService As Short
        Dim model_name As String
        Dim J As Short
        Dim O_dev As Short
        Dim Drv_Comm As CommandProcessor.Driver_Com

        ' Nothing is done unless StandAlone_Mode is 0.
        If CommandProcessor.StandAlone_Mode = 0 Then
            For I = 0 To 9
                drive_comm(I) = ""
            Next I
            ' m and c must have the same driver id before their first dot; when they differ, no
            ' file is written.
            If Left(m, InStr(m, ".", CompareMethod.Binary) - 1) = Left(c, InStr(c, ".", CompareMethod.Binary) - 1) Then
                ' The dotted address is cut at successive dots; for m "5.12.3.M0007" this gives
                ' PreferredService 5, mon "5.12" and HOLD "5.12.3".
                I = InStr(m, ".", CompareMethod.Binary)
                PreferredService = Left(m, I - 1)
                I = InStr(I + 1, m, ".", CompareMethod.Binary) - 1
                mon = Left(m, I)
                I = InStr(I + 2, m, ".", CompareMethod.Binary) - 1
                HOLD = Left(m, I)
                rs = New ADODB.Recordset
                rs.ActiveConnection = CommandProcessor.DB_Hardware
                rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                'DB Support change 07/24/06
                rs.Open(SystemApi.IS2_Lib.TSQL("select driver_type from drivers where driver_id = " & Val(PreferredService)))
                ' Port holds the driver type here and names the .dvr file; later the same variable
                ' is reused for a channel number and a dot position.
                Port = Val("0" & rs.Fields("driver_type").Value)
                'Added pathing to files
                model_name = CommandProcessor.RemotePath & "\hardware\" & CStr(Port) & ".dvr"
                ' The four characters after "M" are read as a number and the driver's Mon_Offset
                ' is added, so "M0007" with an offset of 1 becomes "8"; a missing key counts as 0
                ' through the "0" prefix.
                m = CStr(Val("0" & Mid(m, InStr(m, "M", CompareMethod.Binary) + 1, 4)) + Val("0" + SystemApi.IS2_Lib.read_info(model_name, "Parameters", "Mon_Offset", False)))
                c = CStr(Val("0" & Mid(c, InStr(c, "C", CompareMethod.Binary) + 1, 4)) + Val("0" + SystemApi.IS2_Lib.read_info(model_name, "Parameters", "Cam_Offset", False)))
                model_name = CommandProcessor.RemotePath & "\hardware\" & CStr(Port) & ".dvr"
                I = Val("0" + SystemApi.IS2_Lib.read_info(model_name, "Parameters", "camera_padding", False))
                ' With camera_padding 3, camera "8" becomes "008"; a value longer than the padding
                ' keeps only its rightmost digits.
                If I > 0 Then c = Right(StrDup(I, "0") & c, I)
                model_name = CommandProcessor.RemotePath & "\hardware\" & CStr(Port) & ".dvr"
                I = Val("0" + SystemApi.IS2_Lib.read_info(model_name, "Parameters", "monitor_padding", False))
                If I > 0 Then m = Right(StrDup(I, "0") & m, I)
                rs = New ADODB.Recordset
                rs.ActiveConnection = CommandProcessor.DB_Hardware
                rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' The controller row is found by the driver.controller part of m; its connection
                ' type decides where the file goes and how each line is framed.
                rs.Open(SystemApi.IS2_Lib.TSQL("select connection_type, baud_rate, password from controllers " & "where address = '" & Replace(mon, "'", "''") & "'"))
                Drv_Comm.Connection_Type = Val("0" & rs.Fields("connection_type").Value)
                Drv_Comm.baud_rate = Val("0" & rs.Fields("baud_rate").Value)
                Drv_Comm.Password = "" & rs.Fields("password").Value
                Comm.Checksum = read_protocol(CStr(Port) & ".dvr", "CKM")
                Comm.EndOfMessage = read_protocol(CStr(Port) & ".dvr", "EOM")
                Comm.StartOfMessage = read_protocol(CStr(Port) & ".dvr", "SOM")
                ' With no data, the template is the protocol key named by the command number;
                ' otherwise d serves both as the template and as the <Data> value.
                If d = "" Then
                    drive_comm(0) = read_protocol(Port & ".dvr", CStr(cmd) & "")
                Else
                    drive_comm(0) = d
                End If
                ' Each <BRK> marker starts a new piece, so "A<BRK>B<BRK>C" fills drive_comm(0..2)
                ' with "A", "B" and "C"; Mid takes up to 255 characters after the marker.
                I = InStr(drive_comm(0), "<BRK>", CompareMethod.Binary)
                J = 0
                While I
                    drive_comm(J + 1) = Mid(drive_comm(J), I + 5, 255)
                    drive_comm(J) = Left(drive_comm(J), I - 1)
                    J = J + 1
                    I = InStr(drive_comm(J), "<BRK>", CompareMethod.Binary)
                End While
                ' sub_dev is the index of the last piece, which is the number of breaks found.
                sub_dev = J
                For J = 0 To sub_dev
                    ' Placeholders are filled before any hex conversion, so in HEX mode the
                    ' framing, data, monitor and camera text is encoded along with the rest of the
                    ' piece.
                    drive_comm(J) = Replace(drive_comm(J), "<SOM>", RTrim(Comm.StartOfMessage))
                    drive_comm(J) = Replace(drive_comm(J), "<EOM>", RTrim(Comm.EndOfMessage))
                    drive_comm(J) = Replace(drive_comm(J), "<CKM>", RTrim(Comm.Checksum))
                    drive_comm(J) = Replace(drive_comm(J), "<Data>", RTrim(d))
                    drive_comm(J) = Replace(drive_comm(J), "<Mon>", RTrim(m))
                    drive_comm(J) = Replace(drive_comm(J), "<Cam>", RTrim(c))
                    model_name = UCase(read_protocol(Port & ".dvr", "Mode"))
                    If model_name = "HEX" Then
                        drive_comm(J) = asc2hex(drive_comm(J))
                    End If

                Next J
                HOLD1 = ""
                O_DN = CommandProcessor.RemotePath & "\Drivers\" & CStr(PreferredService)
                HOLD1 = Right(O_DN, 2)
                If Left(HOLD1, 1) = "\" Then HOLD1 = Mid(HOLD1, 2, 1)
                ' Behind an interconnect (connection type 50) the file goes to the interconnect's
                ' driver, the part of the controller's password before the dot, as below.
                If Drv_Comm.Connection_Type = 50 Then O_DN = CommandProcessor.RemotePath & "\Drivers\" & Left(Drv_Comm.Password, InStr(Drv_Comm.Password, ".", CompareMethod.Binary) - 1)
                O_dev = FreeFile()
                ' The extension records the last piece index, so a template with two breaks writes
                ' a ".002" file, and GenerateUniqueTag keeps names from this computer apart;
                ' Output mode creates the file new.
                FileOpen(O_dev, O_DN & "\Commands\" & SystemApi.ComputerName & CommandProcessor.GenerateUniqueTag() & "." & Right("000" & CStr(sub_dev), 3), OpenMode.Output)
                For J = 0 To sub_dev
                    ' Types 0 and 4 prefix each line with "001:", type 50 wraps each line for the
                    ' interconnect, and any other type writes no lines into the file it opened.
                    Select Case Drv_Comm.Connection_Type
                        Case 0 'Series 2000
                            drive_comm(J) = "001:" & drive_comm(J)
                            PrintLine(O_dev, drive_comm(J))
                        Case 4
                            drive_comm(J) = "001:" & drive_comm(J)
                            PrintLine(O_dev, drive_comm(J))
                        Case 50 'Intercom
                            If J = 0 Then
                                rs = New ADODB.Recordset
                                rs.ActiveConnection = CommandProcessor.DB_Hardware
                                rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
                                rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                'DB Support change 07/24/06
                                rs.Open(SystemApi.IS2_Lib.TSQL("select [comm_channel] from sub_controllers where address = '" & Replace(HOLD, "'", "''") & "'"))
                                ' The channel and interconnect address are looked up once, for the
                                ' first piece, and reused for the rest; the four characters after
                                ' the dot in the controller's password become the address field.
                                I_dev = Drv_Comm.Password
                                Port = rs.Fields("comm_channel").Value
                                ' Channels 3, 4 and 5 map to 1, 2 and 3, and any other channel
                                ' maps to 0.
                                Select Case Port
                                    Case 3
                                        def_mon = 1
                                    Case 4
                                        def_mon = 2
                                    Case 5
                                        def_mon = 3
                                    Case Else
                                        def_mon = 0
                                End Select
                                Port = InStr(I_dev, ".", CompareMethod.Binary)
                                O_DN = Left(I_dev, Port - 1)
                                O_DN = CommandProcessor.RemotePath & "\Drivers\" & O_DN
                                I_dev = Mid(I_dev, Port + 1, 4)
                                rs.Close()
                            End If
                            JK = asc2hex(drive_comm(J))

                            ' Each interconnect line is "320", the address, the baud rate, 0, the
                            ' channel value and the piece as hex with a trailing "0", separated by
                            ' spaces.
                            drive_comm(J) = "320 " & I_dev & " " & Drv_Comm.baud_rate & " 0 " & def_mon & " " & JK & "0"
                            PrintLine(O_dev, drive_comm(J))
                        Case Else
                    End Select
                Next J
                FileClose(O_dev)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds a camera control string for command code CMD_G from the camera string c; only
    ''' controller type 30000 gives a result, and other types, including 10000 to 10999, return "".
    ''' </summary>
    Public Function Video_CMD(ByVal CMD_G As Short, ByVal ct As Short, ByVal c As String) As String
        Dim cmd_string As String
        Dim i1 As Short
        Dim em As String
        Dim tmp As String
        Dim pt_cm As Short

        cmd_string = ""
        tmp = "" & CommandProcessor.Driver_ID
        em = ""
        ' Any ct outside the listed cases leaves cmd_string empty.
        Select Case ct
            Case 10000 To 10999
            Case Is = 30000 'DNA SQL.
                em = c
                ' A call-style string is lower-cased and its viewlivevideo name is replaced with
                ' SetCameraPTZ (pt_cm 2); otherwise everything from the last "/" onward is dropped
                ' (pt_cm 0), so "a/b/view" becomes "a/b".
                If InStr(LCase(em), "viewlivevideo") Then
                    pt_cm = 2
                    em = LCase(em)
                    em = Replace(em, "viewlivevideo", "SetCameraPTZ")
                Else
                    pt_cm = 0
                    i1 = InStrRev(em, "/")
                    If i1 Then em = Left(em, i1 - 1)
                End If
                Select Case CMD_G
                    Case Is = 0 'Home
                        Select Case pt_cm
                            Case Is = 0 'Simple CGI command 
                                em = em & "/cgi-bin/camctrl.cgi?move=home"
                            Case Is = 1 'Not supported
                                em = em & "/cgi-bin/camctrl.cgi?cust=1"
                            Case Is = 2 'MSHOME command
                                ' In call style the closing character is replaced by an extra
                                ' argument, so "…SetCameraPTZ(3)" becomes "…SetCameraPTZ(3,0)" for
                                ' home.
                                em = Left(em, Len(em) - 1) & ",0)"
                        End Select
                    Case 6 To 8 'Goto Preset
                        If pt_cm = 2 Then
                            em = Left(em, Len(em) - 1) & "," & CMD_G & ")"
                        End If
                    Case Is = 19 'Pan Right
                        Select Case pt_cm
                            Case 0
                                em = em & "/cgi-bin/camctrl.cgi?move=right"
                            Case 2
                                em = Left(em, Len(em) - 1) & ",1)"
                        End Select
                    Case Is = 20 'Pan Left
                        Select Case pt_cm
                            Case 0
                                em = em & "/cgi-bin/camctrl.cgi?move=left"
                            Case 2
                                em = Left(em, Len(em) - 1) & ",0)"
                        End Select
                    Case Is = 21 'Pan Up
                        Select Case pt_cm
                            Case 1
                            Case 0
                                em = em & "/cgi-bin/camctrl.cgi?move=up"
                            Case Else
                                em = Left(em, Len(em) - 1) & ",2)"
                        End Select
                    Case Is = 22 'Pan Down
                        Select Case pt_cm
                            Case 0
                                em = em & "/cgi-bin/camctrl.cgi?move=down"
                            Case 2
                                em = Left(em, Len(em) - 1) & ",3)"
                        End Select
                    Case Is = 50
                        ' Focus and iris codes always append the CGI path, whatever pt_cm is.
                        em = em & "/cgi-bin/camctrl.cgi?focus=near"
                    Case Is = 51
                        em = em & "/cgi-bin/camctrl.cgi?focus=far"
                    Case Is = 52
                        em = em & "/cgi-bin/camctrl.cgi?iris=open"
                    Case Is = 53
                        em = em & "/cgi-bin/camctrl.cgi?iris=close"
                    Case Is = 54 'Zoom In
                        Select Case pt_cm
                            Case 0
                                em = em & "/cgi-bin/camctrl.cgi?zoom=tele"
                            Case 2
                                em = Left(em, Len(em) - 1) & ",4)"
                        End Select
                    Case Is = 55 'Zoom out
                        Select Case pt_cm
                            Case 0
                                em = em & "/cgi-bin/camctrl.cgi?zoom=wide"
                            Case 2
                                em = Left(em, Len(em) - 1) & ",5)"
                        End Select
                    ' Codes 60 to 64 become record index 0 to 4, so 62 turns "…SetCameraPTZ(3)"
                    ' into "…SetCameraRecord(3,2)"; outside call style the string is returned as
                    ' cut.
                    Case 60 To 64 'Demonstration Mode (Record)
                        If pt_cm = 2 Then
                            em = Replace(em, "SetCameraPTZ", "SetCameraRecord")
                            em = Left(em, Len(em) - 1) & "," & CMD_G - 60 & ")"
                        End If
                    Case Else
                        ' An unknown command code returns an empty string.
                        em = ""
                End Select
                cmd_string = em
        End Select
        Video_CMD = cmd_string
    End Function
    '*******************************************************************************************************************************
    Public Sub DynScrn_Req(ByVal p As String, ByVal msg As String)
        On Error GoTo get_out
        Dim i As Short
        Dim I_dev As String
        Dim HOLD As String
        Dim filename As String

        ' The local temporary file and the delivered .cm0 file share a base name made of the
        ' computer name and lastmod.
        filename = SystemApi.ComputerName & SystemApi.IS2_Lib.lastmod & ".tmp"

        'Added path into file name
        HOLD = ""
        HOLD = Right(p, 2)
        If Left(HOLD, 1) = "\" Then HOLD = Mid(HOLD, 2, 1)
        I_dev = p & "\Commands\" & SystemApi.ComputerName & SystemApi.IS2_Lib.lastmod & ".cm0"
        'Changed to FreeFile()
        i = FreeFile()
        ' The message is first written in full to a temporary file in LocalPath, and only then
        ' copied into the driver's Commands folder.
        FileOpen(i, CommandProcessor.LocalPath & "\" & filename, OpenMode.Output)
        PrintLine(i, msg)
        FileClose(i)
        'Copied not moved guarantees no two files same name.
        FileCopy(CommandProcessor.LocalPath & "\" & filename, I_dev)
        ' If the copy fails, control jumps to get_out before Kill, so the local temporary file is
        ' left in place.
        Kill(CommandProcessor.LocalPath & "\" & filename)
        Exit Sub
get_out:
        CommandProcessor.errName = "err_DynScrn_Req"
        CommandProcessor.show_err(CommandProcessor.errName & ":  " & Err.Description)
        ' Closing the handle here releases it when the error occurred while the temporary file was
        ' open.
        FileClose(i)
    End Sub
End Module
