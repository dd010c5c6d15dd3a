' Writes device commands as text files into per-driver "Commands" folders under RemotePath, and
' builds camera-control strings. Send_InterComm appends short padded letter commands to driver
' 199's it.000 file. send_vid_cmd uses the hardware database, the driver type's .dvr file (read
' through read_protocol and IS2_Lib.read_info) and asc2hex to write one file of protocol lines per
' call. Video_CMD only returns a string and writes nothing, while DynScrn_Req writes a message to
' a local temporary file and then copies it into a driver's Commands folder. All of them rely on
' shared globals such as RemotePath, LocalPath, ComputerName, DB_Hardware and StandAlone_Mode.
Imports ADODB
Imports Onity_Service.OS


Module PEL

    ''' <summary>
    ''' Builds one line from a command letter and up to two 4-character fields, then appends it to
    ''' driver 199's queue. AA and BB are ByRef, so the caller's variables get the padded values
    ''' back.
    ''' </summary>
    Sub Send_InterComm(ByVal cmd As String, ByRef AA As String, ByRef BB As String)
        On Error GoTo tagError

        Dim Hndl As Short
        Dim Driver_ID As Short
        Dim base_Msg, varStr As String
        Dim mFileName, sFileName As String
        Dim thread_suffix As String
        varStr = ""
        thread_suffix = ""
        mFileName = ""
        sFileName = ""
        base_Msg = ""

        Select Case cmd
            Case "I", "H", "V", "K", "J"
                ' Left-pads with "F" to exactly four characters and keeps only the last four, so
                ' "12" becomes "FF12" and "123456" becomes "3456".
                AA = Microsoft.VisualBasic.Right("FFFF" & AA, 4)
                BB = Microsoft.VisualBasic.Right("FFFF" & BB, 4)
                base_Msg = cmd & AA & BB
            ' BB is padded and returned to the caller even here, but only AA goes into the
            ' message. "T" and "t" are separate cases because this Select compares text with case.
            Case "Q", "P", "L", "T", "t"
                AA = Microsoft.VisualBasic.Right("FFFF" & AA, 4)
                BB = Microsoft.VisualBasic.Right("FFFF" & BB, 4)
                base_Msg = cmd & AA
            Case "R", "M", "S"
                ' These commands pad AA with zeros instead, so "7" becomes "0007". BB is left
                ' untouched.
                AA = Microsoft.VisualBasic.Right("0000" & AA, 4)
                base_Msg = cmd & AA
            Case "N"
                AA = Microsoft.VisualBasic.Right("FFFF" & AA, 4)
                BB = Microsoft.VisualBasic.Right("FFFF" & BB, 4)
                base_Msg = cmd & AA & BB
            Case "O"
                AA = Microsoft.VisualBasic.Right("0000" & AA, 4)
                ' The explicit carriage return comes before the line ending that PrintLine adds,
                ' so the written line ends with an extra CR.
                base_Msg = cmd & AA & Chr(13)
        End Select

        ' A command letter that matches no case leaves base_Msg empty, and nothing is written.
        If Microsoft.VisualBasic.Len(base_Msg) > 0 Then

            Driver_ID = 199
            Hndl = Microsoft.VisualBasic.FreeFile

            sFileName = RemotePath & "\Drivers\" & Driver_ID
            ' Every call appends to the same it.000 file in driver 199's commands folder.
            FileOpen(Hndl, sFileName & "\Commands" & "\it.000", OpenMode.Append)

            PrintLine(Hndl, base_Msg)
            FileClose(Hndl)

        End If

        Exit Sub

tagError:
        errName = "err_Send_InterComm"
        show_err(errName & ":  " & Err.Description)
        ' Any failure is reported through show_err, and execution continues at the statement after
        ' the one that failed.
        Resume Next
    End Sub

    ''' <summary>
    ''' Turns each character into two upper-case hex digits in order, so "A1" becomes "4131". An
    ''' empty input gives an empty result.
    ''' </summary>
    Function asc2hex(ByVal jk As String) As String
        Dim string1 As String = ""
        Dim count As Short
        Dim char1 As String = ""
        char1 = ""
        For count = 1 To Microsoft.VisualBasic.Len(jk)
            ' Right("00" & ..., 2) zero-pads codes below 16, so a line feed gives "0A", and keeps
            ' only the last two hex digits of any longer code.
            char1 = char1 & Microsoft.VisualBasic.Right("00" & Hex(Asc(Microsoft.VisualBasic.Mid(jk, count, 1))), 2)
        Next count
        asc2hex = char1
    End Function

    ''' <summary>
    ''' Reads one key from the [Protocol] section of an INI-style file in RemotePath\hardware
    ''' through the Windows GetPrivateProfileString call. A missing key returns the empty default.
    ''' </summary>
    Function read_protocol(ByVal filename As String, ByVal key As String) As String
        Dim temp1 As String = ""
        Dim what, szReturn, filepath As String
        what = ""
        szReturn = ""
        filepath = ""

        filepath = RemotePath & "\hardware\" & filename
        what = Space(512)
        szReturn = GetPrivateProfileString("Protocol", key, "", what, Len(what), filepath)
        ' The API returns how many characters it copied into the 512-space buffer, and Left cuts
        ' off the unused padding.
        temp1 = Microsoft.VisualBasic.Left(what, szReturn)
        read_protocol = temp1
    End Function

    ''' <summary>
    ''' Builds and writes the command lines for one video command. m and c are dotted identifiers
    ''' whose first part is the driver number. cmd selects a template from the .dvr file unless d
    ''' supplies one. Errors are skipped silently because of On Error Resume Next.
    ''' </summary>
    Sub send_vid_cmd(ByVal cmd As Short, ByRef m As String, ByRef c As String, ByVal d As String)
        On Error Resume Next
        Dim rs2 As Recordset
        Dim Hndl As Short
        Dim valid_members As Short
        Dim CNR_Command As String
        Dim amp1 As Short
        Dim address As String
        Dim com As Driver_Com
        Dim [type] As Short
        Dim filespecstr As String
        Dim mem_count As Short
        Dim uni_command As Uni_Comm
        Dim brackpos As Short
        Dim n1 As String()
        Dim in_file As Short
        Dim temp As String
        Dim dbpath As String
        Dim base_Msg As String
        Dim thread_suffix As String
        ReDim n1(9)
        thread_suffix = ""
        temp = ""
        CNR_Command = ""
        dbpath = ""
        base_Msg = ""


        ' Nothing is sent unless StandAlone_Mode is 0.
        If StandAlone_Mode = 0 Then

            For mem_count = 0 To 9
                n1(mem_count) = ""
            Next mem_count

            ' The monitor and the camera must share the same driver number (the text before the
            ' first dot); otherwise the call does nothing.
            If Microsoft.VisualBasic.Left(m, InStr(m, ".") - 1) = Microsoft.VisualBasic.Left(c, InStr(c, ".") - 1) Then

                amp1 = InStr(m, ".")
                in_file = Microsoft.VisualBasic.Left(m, amp1 - 1)

                ' With m = "3.12.1.M0005": in_file is "3", address is "3.12" (up to the second
                ' dot) and thread_suffix is "3.12.1" (up to the third dot).
                amp1 = InStr(amp1 + 1, m, ".") - 1
                address = Microsoft.VisualBasic.Left(m, amp1)
                amp1 = InStr(amp1 + 2, m, ".") - 1
                thread_suffix = Microsoft.VisualBasic.Left(m, amp1)


                Dim rs1 As New ADODB.Recordset
                rs1.ActiveConnection = DB_Hardware
                rs1.CursorType = 0
                rs1.LockType = 3
                rs1.CursorLocation = 3
                rs1.Open(TSQL("select driver_type from drivers where driver_id = " & Microsoft.VisualBasic.Val(in_file) & ""))
                ' Hndl holds the driver type here, not a file handle. It names the .dvr file read
                ' below, for example driver type 7 gives "7.dvr".
                Hndl = Microsoft.VisualBasic.Val("0" & rs1.Fields("driver_type").Value)
                rs1.Close()

                ' Takes up to four digits after the first "M" and adds Mon_Offset. For "...M0005"
                ' with an offset of 100, m becomes 105. The "0" prefix turns a missing value into
                ' 0.
                m = Microsoft.VisualBasic.Val("0" & Microsoft.VisualBasic.Mid(m, InStr(m, "M") + 1, 4)) + Microsoft.VisualBasic.Val("0" & IS2_Lib.read_info(RemotePath & "\hardware\" & Hndl & ".dvr", "Parameters", "Mon_Offset"))
                c = Microsoft.VisualBasic.Val("0" & Microsoft.VisualBasic.Mid(c, InStr(c, "C") + 1, 4)) + Microsoft.VisualBasic.Val("0" & IS2_Lib.read_info(RemotePath & "\hardware\" & Hndl & ".dvr", "Parameters", "Cam_Offset"))
                amp1 = Microsoft.VisualBasic.Val("0" & IS2_Lib.read_info(RemotePath & "\hardware\" & Hndl & ".dvr", "Parameters", "camera_padding"))

                If amp1 > 0 Then
                    ' Left-pads with zeros to the padding width, so camera 5 with a padding of 3
                    ' becomes "005". Longer numbers lose their leading digits.
                    c = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.StrDup(amp1, "0") & c, amp1)
                End If

                amp1 = Microsoft.VisualBasic.Val("0" & IS2_Lib.read_info(RemotePath & "\hardware\" & Hndl & ".dvr", "Parameters", "monitor_padding"))

                If amp1 > 0 Then
                    m = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.StrDup(amp1, "0") & m, amp1)
                End If

                Dim rs As New ADODB.Recordset
                rs.ActiveConnection = DB_Hardware
                rs.CursorType = 0
                rs.LockType = 3
                rs.CursorLocation = 3
                ' Looks up the controller by the "driver.address" prefix and doubles any quotes in
                ' it. Its connection type later picks the line format.
                rs.Open(TSQL("select connection_type, baud_rate, password from controllers where address = '" & Replace(address, "'", "''") & "'"))

                com.Connection_Type = Microsoft.VisualBasic.Val("0" & rs.Fields("connection_type").Value)
                com.baud_rate = Microsoft.VisualBasic.Val("0" & rs.Fields("baud_rate").Value)
                com.Password = "" & rs.Fields("password").Value
                rs.Close()

                uni_command.CKM = read_protocol(Hndl & ".dvr", "CKM")
                uni_command.EOM = read_protocol(Hndl & ".dvr", "EOM")
                uni_command.SOM = read_protocol(Hndl & ".dvr", "SOM")

                ' With no data, the template is the Protocol key named after the command number,
                ' such as "12". Otherwise d serves both as the template and as the <Data> value.
                If d = "" Then
                    n1(0) = read_protocol(Hndl & ".dvr", "" & cmd)
                Else
                    n1(0) = d
                End If

                ' Splits the template on "<BRK>" into n1(0), n1(1)… and each piece becomes its own
                ' output line. "A<BRK>B" gives two pieces and valid_members = 1. n1 holds ten
                ' pieces, and each remainder is cut to 255 characters.
                brackpos = InStr(n1(0), "<BRK>")
                mem_count = 0
                Do Until brackpos = 0
                    n1(mem_count + 1) = Microsoft.VisualBasic.Mid(n1(mem_count), brackpos + 5, 255)
                    n1(mem_count) = Microsoft.VisualBasic.Left(n1(mem_count), brackpos - 1)
                    mem_count = mem_count + 1
                    brackpos = InStr(n1(mem_count), "<BRK>")
                Loop
                valid_members = mem_count

                For mem_count = 0 To valid_members


                    ' Placeholder replacement compares case-sensitively (compare mode 0), so
                    ' "<som>" would not be replaced.
                    n1(mem_count) = Replace(n1(mem_count), "<SOM>", "" & uni_command.SOM, 1, -1, 0)
                    n1(mem_count) = Replace(n1(mem_count), "<EOM>", "" & uni_command.EOM, 1, -1, 0)
                    n1(mem_count) = Replace(n1(mem_count), "<CKM>", "" & uni_command.CKM, 1, -1, 0)
                    n1(mem_count) = Replace(n1(mem_count), "<Data>", "" & d, 1, -1, 0)
                    n1(mem_count) = Replace(n1(mem_count), "<Mon>", "" & m, 1, -1, 0)
                    n1(mem_count) = Replace(n1(mem_count), "<Cam>", "" & c, 1, -1, 0)

                    ' When the .dvr file's Mode is HEX in any letter case, each finished piece is
                    ' turned into hex text. Mode is read again on every pass.
                    Select Case Microsoft.VisualBasic.UCase(read_protocol(Hndl & ".dvr", "Mode"))
                        Case "HEX"
                            n1(mem_count) = asc2hex(n1(mem_count))
                    End Select

                Next mem_count
                filespecstr = ""
                dbpath = RemotePath & "\Drivers\" & in_file
                filespecstr = Microsoft.VisualBasic.Right(dbpath, 2)
                If Microsoft.VisualBasic.Left(filespecstr, 1) = "\" Then
                    filespecstr = Microsoft.VisualBasic.Mid(filespecstr, 2, 1)
                End If
                ' Behind an interconnect (connection type 50) the file goes to the interconnect's
                ' driver, the part of the controller's password before the dot, as below.
                If com.Connection_Type = 50 Then dbpath = RemotePath & "\Drivers\" & Microsoft.VisualBasic.Left(com.Password, InStr(com.Password, ".") - 1)
                ' Output mode (2) creates or overwrites a file named after this computer and
                ' utag(), with [type] padded to a three-digit extension.
                Hndl = FreeFile()
                FileOpen(Hndl, dbpath & "\Commands\" & ComputerName & utag() & "." & Microsoft.VisualBasic.Right("000" & [type], 3), 2)
                For mem_count = 0 To valid_members
                    Select Case com.Connection_Type
                        ' Serial-style connections (types 0 and 4) prefix each line with "001:".
                        ' Any other type apart from 50 writes no lines, and the file is left
                        ' empty.
                        Case 0
                            n1(mem_count) = "001:" & n1(mem_count)
                            PrintLine(Hndl, n1(mem_count))
                        Case 4
                            n1(mem_count) = "001:" & n1(mem_count)
                            PrintLine(Hndl, n1(mem_count))
                        Case 50
                            If mem_count = 0 Then

                                Dim rs3 As New ADODB.Recordset
                                rs3.ActiveConnection = DB_Hardware
                                rs3.CursorType = 3
                                rs3.LockType = 3
                                rs3.CursorLocation = 3
                                rs3.Open(TSQL("select [comm_channel] from sub_controllers where address = '" & Replace(thread_suffix, "'", "''") & "'"))
                                temp = com.Password

                                ' The sub-controller's comm_channel 3, 4 or 5 maps to port 1, 2 or
                                ' 3, and anything else maps to 0. This lookup runs only for the
                                ' first piece, and the result is reused for the rest.
                                amp1 = rs3.Fields("comm_channel").Value

                                Select Case amp1
                                    Case 3
                                        address = 1
                                    Case 4
                                        address = 2
                                    Case 5
                                        address = 3
                                    Case Else
                                        address = 0
                                End Select

                                ' The controller password holds "<driver>.<id>". The part after
                                ' the dot, up to four characters, goes into the "320" line.
                                amp1 = InStr(temp, ".")
                                dbpath = Microsoft.VisualBasic.Left(temp, amp1 - 1)
                                dbpath = RemotePath & "\Drivers\" & dbpath
                                temp = Microsoft.VisualBasic.Mid(temp, amp1 + 1, 4)
                                rs3.Close()

                            End If
                            ' Each piece is hex-encoded here whatever the Mode setting was, so a
                            ' piece already converted under HEX is encoded a second time.
                            base_Msg = asc2hex(n1(mem_count))
                            ' Example: id "0007", baud 9600, port 1 and piece "AB" give "320 0007
                            ' 9600 0 1 41420", with the hex data followed by a literal "0".
                            n1(mem_count) = "320 " & temp & " " & com.baud_rate & " " & "0 " & address & " " & base_Msg & "0"
                            PrintLine(Hndl, n1(mem_count))
                    End Select
                Next mem_count
                FileClose(Hndl)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the camera-control string for command code CMD_G on connection type ct, or "" when
    ''' nothing applies. Only ct 30000 produces output.
    ''' </summary>
    Function Video_CMD(ByVal CMD_G As Short, ByVal ct As Short, ByVal c As String) As String
        Dim return_str As String = ""
        Dim pos As Short
        Dim [type] As String
        Dim intfunc As Short
        Dim cmd2 As String

        return_str = ""
        [type] = ""
        cmd2 = ""
        [type] = Driver_ID
        Select Case ct
            ' Connection types 10000–10999, like any ct not listed, return an empty string.
            Case 10000 To 10999

            Case 30000
                cmd2 = c
                ' A command containing "viewlivevideo" in any case is treated as a function call.
                ' The whole string is lower-cased, and that word becomes "SetCameraPTZ", so
                ' "ViewLiveVideo(5)" becomes "SetCameraPTZ(5)".
                If InStr(LCase(cmd2), "viewlivevideo") <> 0 Then
                    intfunc = 2
                    cmd2 = Replace(LCase(cmd2), "viewlivevideo", "SetCameraPTZ")
                Else
                    intfunc = 0
                    pos = InStrRev(cmd2, "/")
                    If pos <> 0 Then
                        cmd2 = Microsoft.VisualBasic.Left(cmd2, pos - 1)
                    End If
                End If
                Select Case CMD_G
                    Case 0
                        Select Case intfunc
                            Case 0
                                cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?move=home"
                            Case 1
                                cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?cust=1"
                            Case 2
                                ' For the function form, the last character (the closing
                                ' parenthesis) is replaced with an added argument, so
                                ' "SetCameraPTZ(5)" becomes "SetCameraPTZ(5,0)".
                                cmd2 = Microsoft.VisualBasic.Left(cmd2, Microsoft.VisualBasic.Len(cmd2) - 1) & ",0)"
                        End Select
                    Case 1, 3, 4, 5
                        cmd2 = ""
                    ' For 6–8 only the function form changes, to "(5,6)" and so on. The URL form
                    ' returns the trimmed base unchanged.
                    Case 6, 7, 8
                        Select Case intfunc
                            Case 2
                                cmd2 = Microsoft.VisualBasic.Left(cmd2, Microsoft.VisualBasic.Len(cmd2) - 1) & "," & CMD_G & ")"
                        End Select
                    Case 9, 11, 12, 13, 14, 15, 16, 17, 18
                        cmd2 = ""
                    Case 19
                        Select Case intfunc
                            Case 0
                                cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?move=right"
                            Case 1

                            Case 2
                                cmd2 = Microsoft.VisualBasic.Left(cmd2, Microsoft.VisualBasic.Len(cmd2) - 1) & ",1)"
                        End Select
                    Case 20
                        Select Case intfunc
                            Case 0
                                cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?move=left"
                            Case 1

                            Case 2
                                cmd2 = Microsoft.VisualBasic.Left(cmd2, Microsoft.VisualBasic.Len(cmd2) - 1) & ",0)"
                        End Select
                    Case 21
                        Select Case intfunc
                            Case 0
                                cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?move=up"
                            Case 1

                            Case Else
                                cmd2 = Microsoft.VisualBasic.Left(cmd2, Microsoft.VisualBasic.Len(cmd2) - 1) & ",2)"
                        End Select
                    Case 22
                        Select Case intfunc
                            Case 0
                                cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?move=down"
                            Case 1

                            Case 2
                                cmd2 = Microsoft.VisualBasic.Left(cmd2, Microsoft.VisualBasic.Len(cmd2) - 1) & ",3)"
                        End Select
                    Case 23, 25, 26, 27, 28, 29, 30, 31, 32, 33, 34, 35, 36, 37, 38, 39, 40, 41, 42, 43, 44, 45, 46, 47, 48, 49
                        cmd2 = ""
                    ' The focus and iris codes 50–53 add their CGI path whatever intfunc is.
                    Case 50
                        cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?focus=near"
                    Case 51
                        cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?focus=far"
                    Case 52
                        cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?iris=open"
                    Case 53
                        cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?iris=close"
                    Case 54
                        Select Case intfunc
                            Case 0
                                cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?zoom=tele"
                            Case 2
                                cmd2 = Microsoft.VisualBasic.Left(cmd2, Microsoft.VisualBasic.Len(cmd2) - 1) & ",4)"
                            Case 1

                        End Select
                    Case 55
                        Select Case intfunc
                            Case 0
                                cmd2 = cmd2 & "/cgi-bin/camctrl.cgi?zoom=wide"
                            Case 2
                                cmd2 = Microsoft.VisualBasic.Left(cmd2, Microsoft.VisualBasic.Len(cmd2) - 1) & ",5)"
                        End Select
                    Case 56, 58, 59
                        cmd2 = ""
                    Case 60, 61, 62, 63, 64
                        Select Case intfunc
                            Case 2
                                cmd2 = Replace(cmd2, "SetCameraPTZ", "SetCameraRecord")
                                ' & binds more loosely than -, so CMD_G - 60 is computed first.
                                ' Code 62 on "SetCameraRecord(5)" gives "SetCameraRecord(5,2)".
                                cmd2 = Microsoft.VisualBasic.Left(cmd2, Microsoft.VisualBasic.Len(cmd2) - 1) & "," & CMD_G - 60 & ")"
                        End Select
                    Case Else
                        cmd2 = ""
                End Select
                return_str = cmd2
        End Select
        Video_CMD = return_str
    End Function

    ''' <summary>
    ''' Delivers msg as a one-line .cm0 command file into the Commands folder under path p. The file
    ''' name is built from ComputerName and IS2_Lib.lastmod.
    ''' </summary>
    Sub DynScrn_Req(ByVal p As String, ByVal msg As String)
        On Error GoTo tagError
        Dim Hndl As Short
        Dim szFileName, scrFileName As String
        Dim parent As String
        szFileName = ""
        scrFileName = ""
        parent = ""

        ' The temporary file in LocalPath and the final file share the same base name and differ
        ' only in extension.
        scrFileName = ComputerName & IS2_Lib.lastmod & ".tmp"
        parent = Microsoft.VisualBasic.Right(p, 2)

        If Microsoft.VisualBasic.Left(parent, 1) = "\" Then
            parent = Microsoft.VisualBasic.Mid(parent, 2, 1)
        End If
        szFileName = p & "\Commands\" & ComputerName & IS2_Lib.lastmod & ".cm0"


        ' Output mode creates or overwrites the temporary file, so an earlier leftover with the
        ' same name is replaced.
        Hndl = FreeFile()
        FileOpen(Hndl, LocalPath & "\" & scrFileName, OpenMode.Output)
        PrintLine(Hndl, msg)
        FileClose(Hndl)

        ' The message is written in full locally before FileCopy creates the .cm0 file, so the
        ' target file is never written line by line in place. The local copy is deleted
        ' afterwards.
        FileCopy(LocalPath & "\" & scrFileName, szFileName)
        Kill(LocalPath & "\" & scrFileName)

        Exit Sub

tagError:
        errName = "err_DynScrn_Req"
        show_err(errName & ":  " & Err.Description)
        ' On error the handler closes the file, removes any temporary file left in LocalPath and
        ' leaves the sub without resuming.
        FileClose(Hndl)
        If Len(scrFileName) > 0 AndAlso Dir(LocalPath & "\" & scrFileName) <> "" Then
            Kill(LocalPath & "\" & scrFileName)
        End If
    End Sub

End Module
