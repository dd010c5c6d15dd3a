' Generates the download command file for one sub-controller board from the hardware database; the
' board is given as a "controller.sub-controller.board" address. Is_devices first checks the
' driver, the polled main controller and the board record. It then writes fixed 122 lines and one
' 109 line for the board, and walks the board's reader (R), input (I) and output (O) devices in
' that order, writing numbered command lines for each. The reader pass records in x_door which
' inputs and relays act as contacts, selectors, exit requests, strikes or elevator relays, and the
' input and output passes read those marks, so the passes must keep this order. Device types are
' written back along the way, and the finished temporary file is copied into the driver's Commands
' folder; CloseOpenRecordsets is the shared cleanup for early exits.
Imports ADODB
Imports IS2000_Library.is2_global

Partial Public Class LibFunctions
#Region "Interface Functions"
    ''' <summary>
    ''' ga needs two dots: the text before the first dot is the controller ID, the text between the
    ''' dots is the sub-controller address, and up to three characters after the second dot give the
    ''' board address. Progress goes to DLMeter_Val and DLMeter_MSG. Problems surface only through
    ''' SHOW_ERR and the early exits taken on db_err_proc or Cancel_Flag.
    ''' </summary>
    Sub Is_devices(ByVal ga As String)

        On Error Resume Next
        Dim s_reader As String = ""
        ' From here every runtime error jumps to l41, which shows it and resumes at the statement
        ' after the failing one. A failed query or field read therefore does not abort the build;
        ' the target variable just keeps its earlier value.
        On Error GoTo l41

        Dim fn_return_value As Short
        Dim rs, rs1, rs2, rs3, rs4, rs5 As ADODB.Recordset
        Dim s_linkstream As String = ""
        Dim brd_addr As String = ""
        Dim rdr_num As Short
        Dim momentary_time As Short
        Dim j As Short
        Dim LINE1 As String = ""
        Dim cs As Short
        Dim port As Short
        Dim x As Short
        Dim period As Double
        Dim grd As Short
        Dim s_drvr As String = ""
        Dim controller_ID As Short
        Dim sub_controller_address As Short
        Dim dev_address As Short
        Dim num_extra As Short
        Dim idx As Short
        Dim sub_period As Short
        Dim sba As Short
        Dim latch As Short
        Dim latch_hi As Short
        Dim latch_lo As Short
        Dim rex1_time As Short
        Dim rex2_time As Short
        ' Marks per board (0-31), one-based point (1-16) and kind: layer 2 holds input roles (DC,
        ' FS, REX) and layer 3 relay roles (DS, ER). Layer 1 is cleared but never marked.
        Dim x_door(31, 16, 3) As String

        ReDim x_door(31, 16, 3)

        gModuleName = "Is_Devices"

        ' Parsing example for "5.12.3": x becomes 3, just past the first dot, and period becomes
        ' 5, the second dot. That gives controller "5", sub-controller Mid(ga, 3, 2) = 12 and
        ' board Mid(ga, 6, 3) = 3. Without a second dot period is 0, the Mid length goes negative,
        ' and the error is handled by l41.
        x = InStr(ga, ".") + 1
        period = InStr(x, ga, ".")
        ' Left returns text that is converted to Short on assignment, so a non-numeric controller
        ' part raises an error. The number is later pasted into SQL text and into the driver
        ' folder path.
        controller_ID = Left(ga, x - 2)
        sub_controller_address = Val(Mid(ga, x, period - x))
        dev_address = Val(Mid(ga, period + 1, 3))

        ' Every lookup uses the same ADO settings: forward-only cursor (0), optimistic locking (3)
        ' and client-side cursor (3). The device passes rely on these to Update device_type in
        ' place.
        rs = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = 0
        rs.LockType = 3
        rs.CursorLocation = 3
        ' Only the existence of the driver row matters. It is never read; it gates the whole build
        ' and fixes s_drvr, the driver's folder under RemotePath.
        rs.Open(TSQL("select top 1 * from drivers where driver_id = " & controller_ID))
        If Not rs.EOF Then
            s_drvr = RemotePath & "\Drivers\" & controller_ID

            rs1 = New ADODB.Recordset
            rs1.ActiveConnection = DB_Hardware
            rs1.CursorType = 0
            rs1.LockType = 3
            rs1.CursorLocation = 3
            ' The sub-controller address is zero-padded to four characters to match the stored
            ' text, e.g. 12 becomes '0012'. Only polled controllers of the three listed types
            ' qualify; otherwise no file is written.
            rs1.Open(TSQL("select * from controllers where Controller_Address = '" & _
                          Right("0000" & sub_controller_address, 4) & _
                          "' and (Controller_Type = '12000' or controller_type = '16000' or controller_type = '19000') AND poll = 1 and driver_id = " & controller_ID))

            ' The progress meter moves to a quarter after the controller lookup and to half once
            ' the file is opened. It is set to three quarters on each output relay.
            Call DLMeter_Val(0.25R)

            If Not rs1.EOF Then

                ' Clears the marks for boards 0-31, points 1-16 and layers 1-3 before the reader
                ' pass fills them in again.
                For rdr As Integer = 0 To 31
                    For j = 1 To 16
                        For cs = 1 To 3
                            x_door(rdr, j, cs) = ""
                        Next cs
                    Next j
                Next rdr

                ' Re-read from the controller row so the value is numeric, e.g. '0012' becomes 12.
                ' The "0" prefix turns an empty field into 0 instead of an error.
                sub_controller_address = Val("0" & rs1.Fields("CONTROLLER_ADDRESS").Value)

                ' The temporary name includes RandNum and lives under LocalPath until it is copied
                ' and deleted at the end. Every early exit closes and Kills it too, so a stopped
                ' run leaves no file behind.
                fn_return_value = FreeFile
                Call DLMeter_Val(0.5R)
                DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31909) & " (" & controller_ID & "." & sub_controller_address & ")"
                FileOpen(fn_return_value, LocalPath & "\devices" & RandNum & ".tmp", OpenMode.Output)
                ' period is no longer the dot position. From here it is the constant 0, written as
                ' the second field of most lines and into the destination file name.
                period = 0
                ' Nine fixed 122 lines where only the sub-controller number varies, e.g. "122 0 12
                ' 1 1 0 0 1 1 0 0 0 0" for sub-controller 12.
                PrintLine(fn_return_value, "122 " & period & " " & sub_controller_address & " 1 1 0 0 1 1 0 0 0 0")
                PrintLine(fn_return_value, "122 " & period & " " & sub_controller_address & " 1 2 2 2 1 1 0 0 0 0")
                PrintLine(fn_return_value, "122 " & period & " " & sub_controller_address & " 1 4 3 3 1 1 0 0 0 0")
                PrintLine(fn_return_value, "122 " & period & " " & sub_controller_address & " 1 5 1 1 4 4 0 0 0 0")
                PrintLine(fn_return_value, "122 " & period & " " & sub_controller_address & " 1 6 1 1 4 4 0 0 0 0")
                PrintLine(fn_return_value, "122 " & period & " " & sub_controller_address & " 1 7 1 1 4 4 0 0 0 0")
                PrintLine(fn_return_value, "122 " & period & " " & sub_controller_address & " 1 8 1 1 4 4 0 0 0 0")
                PrintLine(fn_return_value, "122 " & period & " " & sub_controller_address & " 1 11 0 1 3 3 4 0 0 0")
                PrintLine(fn_return_value, "122 " & period & " " & sub_controller_address & " 1 12 2 2 5 5 2 0 0 0")

                rs3 = New ADODB.Recordset
                rs3.ActiveConnection = DB_Hardware
                rs3.CursorType = 0
                rs3.LockType = 3
                rs3.CursorLocation = 3
                ' Board lookup with the full three-part address. If no row exists, the file still
                ' gets the 122 lines and the closing blank line, and it is still copied.
                rs3.Open(TSQL("select * from sub_controllers where address = '" & controller_ID & "." & sub_controller_address & "." & dev_address & "'"))

                If Not rs3.EOF Then

                    ' x is reused as the board's poll flag, 1 or 0, which is written into the 109
                    ' line.
                    If rs3.Fields("POLL").Value = 1 Then
                        x = 1
                    Else
                        x = 0
                    End If
                    ' comm_channel selects a pair of values, cs and port. Channel 20 gives cs 34
                    ' and port 51, channel 10 gives cs 0 and port 17, and an unknown or empty
                    ' channel gives 0 and 0. The model switch below then turns the pair into what
                    ' the 109 line carries.
                    cs = Val("0" & rs3.Fields("comm_channel").Value)
                    Select Case cs
                        Case 3
                            cs = 17
                            port = cs
                        Case 4
                            cs = 34
                            port = cs
                        Case 5
                            cs = 51
                            port = cs
                        Case 10
                            cs = 0
                            port = 17
                        Case 20
                            cs = 34
                            port = 51
                        Case Else
                            cs = 0
                            port = cs
                    End Select
                    sub_period = 0


                    ' Per-model adjustment of cs, port and sub_period. SCP-2 and EPC-1 discard the
                    ' channel values and set sub_period to 1 for any board above 0. EPC-1 PIM and
                    ' unlisted models keep the mapped values.
                    Select Case rs1.Fields("model").Value.ToString
                        Case "SCP-2", "EPC-1"
                            If dev_address = 0 Then
                                sub_period = 0
                            Else
                                sub_period = 1
                            End If

                            cs = 0
                            port = 0
                        Case "EPC-1 PIM"
                            sub_period = 0
                        ' Worked cases for these models: channel 10 (0/17) becomes cs 0 port 1,
                        ' channel 4 (34/34) becomes 0/0, and channel 20 (34/51) becomes cs 0 port
                        ' 1. Channel 5 (51/51) becomes 1/1. The last three also set sub_period to
                        ' 1. Channel 3 (17/17) matches no inner case and keeps 17/17.
                        Case "Ethernet", "Extended", "SCP-M", "SCP-M PIM"
                            Select Case cs
                                Case 0
                                    If cs = port Then
                                        cs = 0
                                        port = 0
                                        sub_period = 0
                                    Else
                                        cs = 0
                                        port = 1
                                        sub_period = 0
                                    End If
                                Case 34
                                    sub_period = 1
                                    If cs = port Then
                                        cs = 0
                                        port = 0
                                    Else
                                        cs = 0
                                        port = 1
                                    End If
                                Case 51
                                    sub_period = 1
                                    cs = 1
                                    port = 1
                            End Select
                        ' For Compact only channel 10 (cs 0, port 17) changes, becoming cs 0 port
                        ' 1. Channel 20 has port 51 and stays as mapped.
                        Case "Compact"
                            If cs <> port Then
                                If port = 17 Then
                                    cs = 0
                                    port = 1
                                End If
                            End If
                    End Select

                    ' sba stays -1 except for board type 12202, where it takes the board address
                    ' and switches reader numbering below to sixteen readers per board.
                    sba = -1

                    ' Builds the board's 109 line from its type. idx, the points-per-board
                    ' multiplier used in the 114 lines, is 16 for every listed type. For an
                    ' unlisted type idx stays 0 and s_linkstream is still empty, so an empty line
                    ' is written. Type 12104 writes fixed values instead of the poll flag,
                    ' sub_period and channel fields.
                    Select Case rs3.Fields("sub_controller_type").Value.ToString
                        Case "12100"
                            idx = 16
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 2 2 1 80 0 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 16 16 2 80 0 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                        Case "12110"
                            idx = 16
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 16 2 0 81 1 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 16 16 2 81 1 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                        Case "12111"
                            idx = 16
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 0 16 0 82 1 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 16 16 2 82 1 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                        Case "12102"
                            idx = 16
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 8 6 2 84 0 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 16 16 2 84 0 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                        Case "12101"
                            idx = 16
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 0 0 1 83 0 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0"
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 16 16 1 83 0 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0"
                        Case "12103"
                            idx = 16
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 8 4 2 85 0 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 16 16 2 85 0 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                        Case "12104"
                            idx = 16
                            s_linkstream = "109 0 " & sub_controller_address & " " & dev_address & " 2 2 2 88 0 0 -1 1 0 0 0 0 3 0"
                            s_linkstream = "109 0 " & sub_controller_address & " " & dev_address & " 16 16 2 88 0 0 -1 1 0 0 0 0 3 0"
                        Case "12201"
                            idx = 16
                            s_linkstream = "109 " & period & " " & sub_controller_address & " " & dev_address & " 0 0 8 100 0 0 -1 " & x & " " & sub_period & " " & cs & " " & port & " " & dev_address & " 3 0 -1 -1 -1"
                        Case "12202"
                            idx = 16
                            sba = dev_address
                            s_linkstream = "109 0 " & sub_controller_address & " " & dev_address & " 32 16 16 101 0 0 -1 " & x & " " & sub_period & " 0 0 " & sba & " 3 0 -1 -1 -1 0 0 0"
                        Case "16102"
                            idx = 16
                            ' A 16102 at board address 0 writes 0 0 in the two fields where other
                            ' boards write 1 1.
                            If dev_address = 0 Then
                                s_linkstream = "109 0 " & sub_controller_address & " " & dev_address & " 4 2 2 64 0 -1 0 -1 " & x & " 0 0 0 " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                            Else
                                s_linkstream = "109 0 " & sub_controller_address & " " & dev_address & " 4 2 2 64 0 -1 0 -1 " & x & " 0 1 1 " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                            End If
                        Case "16110"
                            idx = 16
                            s_linkstream = "109 0 " & sub_controller_address & " " & dev_address & " 8 0 0 61 0 -1 0 -1 " & x & " 0 1 1 " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                        Case "16111"
                            idx = 16
                            s_linkstream = "109 0 " & sub_controller_address & " " & dev_address & " 0 8 0 62 0 -1 0 -1 " & x & " 0 1 1 " & dev_address & " 3 0 " & dev_address + 1 & " " & dev_address + 1 & " -1"
                    End Select
                    ' Exactly one 109 line is written per board, whatever the type.
                    PrintLine(fn_return_value, s_linkstream)

                    DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31907) & " (" & controller_ID & "." & sub_controller_address & ")"


                    rs5 = New ADODB.Recordset
                    rs5.ActiveConnection = DB_Hardware
                    rs5.CursorType = 0
                    rs5.LockType = 3
                    rs5.CursorLocation = 3
                    ' Reader pass over every device whose address starts with "ctrl.sub.board.R",
                    ' in DEVICE_ADDRESS order. Its results feed both the command lines and the
                    ' x_door marks that the input and output passes read.
                    rs5.Open(TSQL("select * FROM DEVICES where ADDRESS LIKE '" & controller_ID & "." & sub_controller_address & "." & dev_address & ".R%' order by DEVICE_ADDRESS"))
                    ' gbl_errnum is reset to 0 before each pass, and db_err_proc is consulted at
                    ' the top of each row. When it returns True, the file is closed and deleted,
                    ' the recordsets are closed, and the method leaves without copying anything.
                    gbl_errnum = 0
                    If Not rs5.EOF Then
                        Do While Not rs5.EOF
                            If db_err_proc() Then
                                FileClose(fn_return_value)
                                Call CloseOpenRecordsets(rs, rs1, rs2, rs3, rs4, rs5)
                                Kill(LocalPath & "\devices" & RandNum & ".tmp")
                                DLMeter_MSG = ""
                                Call hide_ani()
                                Exit Sub
                            End If
                            s_reader = "" & rs5.Fields("device_type").Value
                            ' InStr returns a position, so any type containing "Reader" (for
                            ' example "Elevator Reader") is kept. Anything else is rewritten to
                            ' "Reader" and saved at once.
                            If InStr(s_reader, "Reader") Then
                            Else
                                rs5.Fields("device_type").Value = "Reader"
                                rs5.Update()
                                s_reader = "Reader"
                            End If

                            ' The reader number comes from the last three characters of
                            ' DEVICE_ADDRESS. When that yields 0 (empty or non-numeric), the last
                            ' character of the address is used instead, e.g. "5.12.3.R2" gives 2;
                            ' this fallback reads a single digit only.
                            num_extra = Val(Right("" & rs5.Fields("DEVICE_ADDRESS").Value, 3))
                            If num_extra = 0 Then
                                num_extra = Val(Right(rs5.Fields("address").Value, 1))
                            End If

                            LINE1 = Val("0" & rs5.Fields("anti_passback").Value) & " " & Val("0" & rs5.Fields("APB_In_Area").Value) & " " & Val("0" & rs5.Fields("APB_Out_Area").Value)

                            ' rdr_num is zero-based. brd_addr numbers readers across the whole
                            ' sub-controller: two per board normally and sixteen per board for
                            ' 12202. For board 3, reader 2 that is 3*2+1 = 7, or 3*16+1 = 49 when
                            ' sba is set.
                            rdr_num = num_extra - 1

                            If sba > -1 Then
                                brd_addr = dev_address * 16 + rdr_num
                            Else
                                brd_addr = dev_address * 2 + rdr_num
                            End If

                            grd = Val("0" & rs5.Fields("DEFAULT_READER_MODE").Value)
                            Dim dc_sub As Short = Val("" & rs5.Fields("Door_Contact_sub_controller").Value)
                            ' Val without the "0" prefix turns an empty field into 0, so only an
                            ' explicit -1 means "this board"; 0 selects board 0.
                            If dc_sub = -1 Then
                                dc_sub = dev_address
                            End If
                            ' Stored port addresses are one-based, so subtracting 1 makes them
                            ' zero-based. An empty or 0 field gives -1, which means no door
                            ' contact and is written as -1 in the 115 line.
                            Dim dc_port As Short = Val("0" & rs5.Fields("Door_Contact_Address").Value) - 1R
                            j = 0

                            ' The contact input is marked DC, or FS for an elevator reader, at its
                            ' one-based point so the input pass can type it. Other reader types
                            ' set no mark but still read the shunt time.
                            If dc_port >= 0 Then
                                If s_reader = "Reader" Then
                                    x_door(dc_sub, dc_port + 1, 2) = "DC"
                                ElseIf s_reader = "Elevator Reader" Then
                                    x_door(dc_sub, dc_port + 1, 2) = "FS"
                                End If

                                rs2 = New ADODB.Recordset
                                rs2.ActiveConnection = DB_Hardware
                                rs2.CursorType = 0
                                rs2.LockType = 3
                                rs2.CursorLocation = 3
                                ' Reads the contact input's own shunt_time into j. If that input
                                ' row does not exist, the field read fails, l41 reports it, and j
                                ' keeps the 0 set above.
                                rs2.Open(TSQL("select shunt_time FROM DEVICES where Address = '" & controller_ID & "." & sub_controller_address & "." & dc_sub & ".I" & dc_port + 1 & "'"))

                                j = rs2.Fields("shunt_time").Value
                                rs2.Close()
                            End If

                            ' Same board rule as the contact: an explicit -1 means this board, and
                            ' an empty field means board 0.
                            Dim ds_sub As Short = Val("" & rs5.Fields("Door_Strike_sub_controller").Value)
                            If ds_sub = -1 Then
                                ds_sub = dev_address
                            End If

                            ' Same scheme for the strike relay: the port is zero-based and -1 when
                            ' unset, the relay is marked DS or ER on layer 3, and its
                            ' momentary_time becomes the strike time.
                            Dim ds_port As Short = Val("0" & rs5.Fields("Door_Strike_Address").Value) - 1R
                            If ds_port >= 0 Then
                                If s_reader = "Reader" Then
                                    x_door(ds_sub, ds_port + 1, 3) = "DS"
                                ElseIf s_reader = "Elevator Reader" Then
                                    x_door(ds_sub, ds_port + 1, 3) = "ER"
                                End If

                                rs4 = New ADODB.Recordset
                                rs4.ActiveConnection = DB_Hardware
                                rs4.CursorType = 0
                                rs4.LockType = 3
                                rs4.CursorLocation = 3
                                rs4.Open(TSQL("select momentary_time FROM DEVICES where Address = '" & controller_ID & "." & sub_controller_address & "." & ds_sub & ".O" & ds_port + 1 & "'"))

                                momentary_time = rs4.Fields("momentary_time").Value
                                rs4.Close()
                            Else
                                ' With no strike relay, the strike time falls back to j, which
                                ' holds the door contact's shunt time read above, or 0 when no contact
                                ' is assigned.
                                momentary_time = j
                            End If

                            ' Exit-request inputs always sit on the reader's own board. Each is
                            ' marked REX on layer 2 unless the reader's type is "Elevator Reader".
                            ' If an exit request shares an input with the door contact, the later
                            ' REX mark wins.
                            Dim rex1_sub As Short = dev_address
                            Dim rex1_port As Short = Val("0" & rs5.Fields("REX1_Address").Value) - 1R
                            rex1_time = 0
                            If rex1_port >= 0 Then
                                If rs5.Fields("device_type").Value <> "Elevator Reader" Then
                                    x_door(rex1_sub, rex1_port + 1, 2) = "REX"
                                End If

                                rs2 = New ADODB.Recordset
                                rs2.ActiveConnection = DB_Hardware
                                rs2.CursorType = 0
                                rs2.LockType = 3
                                rs2.CursorLocation = 3
                                rs2.Open(TSQL("select Time_Schedule FROM DEVICES where Address = '" & controller_ID & "." & sub_controller_address & "." & rex1_sub & ".I" & rex1_port + 1 & "'"))

                                ' Time_Schedule of the exit input, 0 when empty. rex1_time and
                                ' rex2_time are reset for each reader, so a reader without that
                                ' input writes 0.
                                rex1_time = Val("0" & rs2.Fields("Time_Schedule").Value)
                                rs2.Close()
                            End If

                            Dim rex2_sub As Short = dev_address
                            Dim rex2_port As Short = Val("0" & rs5.Fields("REX2_Address").Value) - 1R
                            rex2_time = 0
                            If rex2_port >= 0 Then
                                If rs5.Fields("device_type").Value <> "Elevator Reader" Then
                                    x_door(rex2_sub, rex2_port + 1, 2) = "REX"
                                End If

                                rs2 = New ADODB.Recordset
                                rs2.ActiveConnection = DB_Hardware
                                rs2.CursorType = 0
                                rs2.LockType = 3
                                rs2.CursorLocation = 3
                                rs2.Open(TSQL("select Time_Schedule FROM DEVICES where Address = '" & controller_ID & "." & sub_controller_address & "." & dev_address & ".I" & rex2_port + 1 & "'"))

                                rex2_time = Val("0" & rs2.Fields("Time_Schedule").Value)
                                rs2.Close()
                            End If

                            ' s_linkstream now holds the reader model from the device field. It
                            ' selects the short form below and names the read_hw lookups.
                            s_linkstream = "" & rs5.Fields("device").Value

                            ' Plain "Reader" and "Bioscrypt Reader" models get only a 112 line,
                            ' with the one-based reader number and a fixed "1 1 1". They skip the
                            ' 114, 115, 151, 315 and 308 lines, but their x_door marks were
                            ' already set above.
                            If s_linkstream = "Reader" OrElse s_linkstream = "Bioscrypt Reader" Then
                                PrintLine(fn_return_value, "112 " & period & " " & sub_controller_address & " " & dev_address & " " & num_extra & " 1 1 1")
                                GoTo step_linestream3
                            End If

                            ' Other models take card format, keypad type and reader configuration
                            ' from read_hw under "<model>.rdr", with the zero-based reader number.
                            PrintLine(fn_return_value, "112 " & period & " " & sub_controller_address & " " & dev_address & " " & rdr_num & " " & read_hw(s_linkstream & ".rdr", "card_data_format") & " " & read_hw(s_linkstream & ".rdr", "KEYPAD_TYPE") & " " & read_hw(s_linkstream & ".rdr", "READER_CONFIGURATION"))

                            ' The point is idx * strike board + strike port, e.g. 16*3+1 = 49 for
                            ' the second relay on board 3. With no strike relay, ds_port is -1
                            ' here.
                            PrintLine(fn_return_value, "114 " & period & " " & sub_controller_address & " " & (idx * Val(ds_sub) + ds_port) & " " & ds_sub & " 255")

                            ' reader_settings chooses the layout of the 115 line. The leading and
                            ' trailing fields are the same in each layout; only the middle slots
                            ' change meaning.
                            Select Case rs5.Fields("reader_settings").Value.ToString

                                Case 1
                                    If rs5.Fields("input_supervision").Value = 0 Then
                                        PrintLine(fn_return_value, "115 " & period & " " & sub_controller_address & " " & brd_addr & " " & rs5.Fields("reader_settings").Value & " " & Val("0" & rs5.Fields("latch_Mode").Value) & " " & dev_address & " " & rdr_num & " " & ds_sub & " " & ds_port & " 1 " & momentary_time & " " & Val("0" & rs5.Fields("Door_Strike_Mode").Value) & " " & dc_sub & " " & dc_port & " " & j & " " & rex1_sub & " " & rex1_port & " " & rex2_sub & " " & rex2_port & " " & rex1_time & " " & rex2_time & " -1 0 0 255 " & LINE1 & " 0 " & Val("0" & rs5.Fields("reader_functions").Value) & " " & Val("0" & rs5.Fields("OFFLINE_READER_MODE").Value) & " " & grd & " " & Val("0" & rs5.Fields("LED_CONFIGURATION").Value) & " " & Val("0" & rs5.Fields("Pre_Alarm_Time").Value) & " " & Val("0" & rs5.Fields("apb_delay").Value) & " " & Val("0" & rs5.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs5.Fields("ADA_Held_Time").Value))
                                    Else
                                        ' With input supervision on, latch_mode is split with
                                        ' integer division: latch_hi = latch \ 16 and latch_lo =
                                        ' remainder + 1, so 35 gives 2 and 4. These two values and
                                        ' the supervision value fill the slots that hold "-1 0 0"
                                        ' in the unsupervised line, and the two slots after
                                        ' brd_addr become 0 0.
                                        latch = CShort("" & rs5.Fields("latch_mode").Value)
                                        latch_hi = latch \ 16
                                        latch_lo = Math.Abs(latch - 16 * latch_hi) + 1
                                        PrintLine(fn_return_value, "115 " & period & " " & sub_controller_address & " " & brd_addr & " 0 0 " & dev_address & " " & rdr_num & " " & ds_sub & " " & ds_port & " 1 " & momentary_time & " " & Val("0" & rs5.Fields("Door_Strike_Mode").Value) & " " & dc_sub & " " & dc_port & " " & j & " " & rex1_sub & " " & rex1_port & " " & rex2_sub & " " & rex2_port & " " & rex1_time & " " & rex2_time & " " & latch_hi & " " & latch_lo & " " & Val("0" & rs5.Fields("input_supervision").Value) & " 255 " & LINE1 & " 0 " & Val("0" & rs5.Fields("reader_functions").Value) & " " & Val("0" & rs5.Fields("OFFLINE_READER_MODE").Value) & " " & grd & " " & Val("0" & rs5.Fields("LED_CONFIGURATION").Value) & " " & Val("0" & rs5.Fields("Pre_Alarm_Time").Value) & " " & Val("0" & rs5.Fields("apb_delay").Value) & " " & Val("0" & rs5.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs5.Fields("ADA_Held_Time").Value))
                                    End If
                                ' Setting 2 writes the strike and contact fields but -1 for both
                                ' exit-request boards, ports and times.
                                Case 2
                                    PrintLine(fn_return_value, "115 " & period & " " & sub_controller_address & " " & brd_addr & " " & rs5.Fields("reader_settings").Value & " " & Val("0" & rs5.Fields("latch_Mode").Value) & " " & dev_address & " " & rdr_num & " " & ds_sub & " " & ds_port & " 1 " & momentary_time & " " & Val("0" & rs5.Fields("Door_Strike_Mode").Value) & " " & dc_sub & " " & dc_port & " " & j & " -1 -1 -1 -1 -1 -1 -1 0 0 255 " & LINE1 & " 0 " & Val("0" & rs5.Fields("reader_functions").Value) & " " & Val("0" & rs5.Fields("OFFLINE_READER_MODE").Value) & " " & grd & " " & Val("0" & rs5.Fields("LED_CONFIGURATION").Value) & " " & Val("0" & rs5.Fields("Pre_Alarm_Time").Value) & " " & Val("0" & rs5.Fields("apb_delay").Value) & " " & Val("0" & rs5.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs5.Fields("ADA_Held_Time").Value))
                                ' Settings 4 and 5 use a strike time of 5 when none was found.
                                ' They put the reader's shunt_time in the latch slot, and
                                ' abort_delay_time and debounce_time where other layouts put the
                                ' exit-request times.
                                Case 4, 5
                                    If momentary_time = 0 Then
                                        momentary_time = 5
                                    End If
                                    PrintLine(fn_return_value, "115 " & period & " " & sub_controller_address & " " & brd_addr & " " & rs5.Fields("reader_settings").Value & " " & Val("0" & rs5.Fields("shunt_time").Value) & " " & dev_address & " " & rdr_num & " " & ds_sub & " " & ds_port & " 1 " & momentary_time & " " & Val("0" & rs5.Fields("Door_Strike_Mode").Value) & " " & dc_sub & " " & dc_port & " " & j & " " & rex1_sub & " " & rex1_port & " " & rex2_sub & " " & rex2_port & " " & Val("0" & rs5.Fields("abort_delay_time").Value) & " " & Val("0" & rs5.Fields("debounce_time").Value) & " -1 0 0 255 " & LINE1 & " 0 " & Val("0" & rs5.Fields("reader_functions").Value) & " " & Val("0" & rs5.Fields("OFFLINE_READER_MODE").Value) & " " & grd & " " & Val("0" & rs5.Fields("LED_CONFIGURATION").Value) & " " & Val("0" & rs5.Fields("Pre_Alarm_Time").Value) & " " & Val("0" & rs5.Fields("apb_delay").Value) & " " & Val("0" & rs5.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs5.Fields("ADA_Held_Time").Value))

                                Case Else
                                    ' Any other setting writes the zero-based reader number in the
                                    ' latch slot.
                                    PrintLine(fn_return_value, "115 " & period & " " & sub_controller_address & " " & brd_addr & " " & rs5.Fields("reader_settings").Value & " " & rdr_num & " " & dev_address & " " & rdr_num & " " & ds_sub & " " & ds_port & " 1 " & momentary_time & " " & Val("0" & rs5.Fields("Door_Strike_Mode").Value) & " " & dc_sub & " " & dc_port & " " & j & " " & rex1_sub & " " & rex1_port & " " & rex2_sub & " " & rex2_port & " " & rex1_time & " " & rex2_time & " -1 0 0 255 " & LINE1 & " 0 " & Val("0" & rs5.Fields("reader_functions").Value) & " " & Val("0" & rs5.Fields("OFFLINE_READER_MODE").Value) & " " & grd & " " & Val("0" & rs5.Fields("LED_CONFIGURATION").Value) & " " & Val("0" & rs5.Fields("Pre_Alarm_Time").Value) & " " & Val("0" & rs5.Fields("apb_delay").Value) & " " & Val("0" & rs5.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs5.Fields("ADA_Held_Time").Value))
                            End Select

                            ' Three per-reader lines keyed by brd_addr rather than board and
                            ' point: 151 carries the lpd fields, 315 the LED configuration and 308
                            ' the default reader mode.
                            PrintLine(fn_return_value, "151 " & sub_controller_address & " " & brd_addr & " " & Val("0" & rs5.Fields("lpd_flag").Value) & " " & Val("0" & rs5.Fields("lpd_limit").Value) & " " & Val("0" & rs5.Fields("lpd_time").Value))
                            PrintLine(fn_return_value, "315 " & sub_controller_address & " " & brd_addr & " " & Val("0" & rs5.Fields("LED_CONFIGURATION").Value))
                            PrintLine(fn_return_value, "308 " & sub_controller_address & " " & brd_addr & " " & grd)
step_linestream3:
                            ' Cancel_Flag is checked after each row. Cancelling deletes the
                            ' partial file, so nothing reaches the Commands folder.
                            rs5.MoveNext()
                            If Cancel_Flag Then
                                FileClose(fn_return_value)
                                Call CloseOpenRecordsets(rs, rs1, rs2, rs3, rs4, rs5)
                                Kill(LocalPath & "\devices" & RandNum & ".tmp")
                                Call hide_ani()
                                Exit Sub
                            End If
                        Loop
                    End If

                    DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31903) & " (" & controller_ID & "." & sub_controller_address & ")"

                    rs2 = New ADODB.Recordset
                    rs2.ActiveConnection = DB_Hardware
                    rs2.CursorType = 0
                    rs2.LockType = 3
                    rs2.CursorLocation = 3
                    ' Input pass over "ctrl.sub.board.I" devices, using the layer-2 marks the
                    ' reader pass left for this board.
                    rs2.Open(TSQL("select * FROM DEVICES where ADDRESS LIKE '" & controller_ID & "." & sub_controller_address & "." & dev_address & ".I%' order by DEVICE_ADDRESS"))

                    gbl_errnum = 0
                    If Not rs2.EOF Then
                        Do While Not rs2.EOF
                            If db_err_proc() Then
                                FileClose(fn_return_value)
                                Call CloseOpenRecordsets(rs, rs1, rs2, rs3, rs4, rs5)
                                Kill(LocalPath & "\devices" & RandNum & ".tmp")
                                DLMeter_MSG = ""
                                Call hide_ani()
                                Exit Sub
                            End If

                            ' num_extra is the one-based input number. It indexes x_door directly,
                            ' and 16 * board + num_extra numbers the point across the
                            ' sub-controller, e.g. board 3, input 5 gives 53.
                            num_extra = Val(Right(rs2.Fields("DEVICE_ADDRESS").Value, 3))
                            PrintLine(fn_return_value, "110 " & period & " " & sub_controller_address & " " & dev_address & " " & num_extra - 1 & " " & Val("0" & rs2.Fields("input_supervision").Value) & " " & Val("0" & rs2.Fields("debounce_time").Value) & " " & Val("0" & rs2.Fields("hold_time").Value))
                            ' Every input first gets a default 113 line with -1 -1. Floor
                            ' selectors and monitor points then get a second 113 line for the same
                            ' point carrying latch_mode, entry_delay and exit_delay.
                            PrintLine(fn_return_value, "113 " & period & " " & sub_controller_address & " " & (16 * Val(dev_address) + num_extra) & " -1 -1 0 0 0 0")
                            Select Case x_door(dev_address, num_extra, 2)
                                Case "DC"
                                    ' The value from Get_dcReader_Address, converted with CDbl, is
                                    ' added to 2 * board to form the address in the 309 and 310
                                    ' lines. The input is typed "Door Contact" and gets no second
                                    ' 113 line.
                                    brd_addr = Get_dcReader_Address(controller_ID, sub_controller_address, dev_address, num_extra)
                                    s_linkstream = "309 " & sub_controller_address & " " & 2 * dev_address + CDbl(brd_addr) & " 0"
                                    PrintLine(fn_return_value, s_linkstream)
                                    s_linkstream = "310 " & sub_controller_address & " " & 2 * dev_address + CDbl(brd_addr) & " 0"
                                    PrintLine(fn_return_value, s_linkstream)

                                    s_linkstream = "Door Contact"

                                Case "FS"
                                    PrintLine(fn_return_value, "113 " & period & " " & sub_controller_address & " " & (16 * Val(dev_address) + num_extra) & " " & dev_address & " " & num_extra - 1 & " 0 " & Val("0" & rs2.Fields("latch_mode").Value) & " " & Val("0" & rs2.Fields("entry_delay").Value) & " " & Val("0" & rs2.Fields("exit_delay").Value))
                                    s_linkstream = "Floor Selector"
                                ' Exit-request inputs get no extra line, only their type.
                                Case "REX"
                                    s_linkstream = "Request to Exit"
                                Case Else
                                    ' Unmarked inputs whose device is "Floor Selector" keep that
                                    ' type, and anything else becomes "Monitor Point". Both
                                    ' branches write the same 113 line.
                                    Select Case rs2.Fields("device").Value.ToString
                                        Case "Floor Selector"
                                            PrintLine(fn_return_value, "113 " & period & " " & sub_controller_address & " " & (16 * Val(dev_address) + num_extra) & " " & dev_address & " " & num_extra - 1 & " 0 " & Val("0" & rs2.Fields("latch_mode").Value) & " " & Val("0" & rs2.Fields("entry_delay").Value) & " " & Val("0" & rs2.Fields("exit_delay").Value))
                                            s_linkstream = "Floor Selector"
                                        Case Else
                                            PrintLine(fn_return_value, "113 " & period & " " & sub_controller_address & " " & (16 * Val(dev_address) + num_extra) & " " & dev_address & " " & num_extra - 1 & " 0 " & Val("0" & rs2.Fields("latch_mode").Value) & " " & Val("0" & rs2.Fields("entry_delay").Value) & " " & Val("0" & rs2.Fields("exit_delay").Value))
                                            s_linkstream = "Monitor Point"
                                    End Select


                            End Select
                            ' device_type is saved only when it differs, so a rerun on unchanged
                            ' data writes nothing back.
                            If rs2.Fields("device_type").Value <> s_linkstream Then
                                rs2.Fields("device_type").Value = s_linkstream
                                rs2.Update()
                            End If
                            rs2.MoveNext()
                            If Cancel_Flag Then
                                FileClose(fn_return_value)
                                Call CloseOpenRecordsets(rs, rs1, rs2, rs3, rs4, rs5)
                                Kill(LocalPath & "\devices" & RandNum & ".tmp")
                                Call hide_ani()
                                Exit Sub
                            End If
                        Loop
                    End If

                    DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31905) & " (" & controller_ID & "." & sub_controller_address & ")"

                    rs4 = New ADODB.Recordset
                    rs4.ActiveConnection = DB_Hardware
                    rs4.CursorType = 0
                    rs4.LockType = 3
                    rs4.CursorLocation = 3
                    ' Output pass over "ctrl.sub.board.O" devices, reading the layer-3 marks.
                    rs4.Open(TSQL("select * FROM DEVICES where ADDRESS LIKE '" & controller_ID & "." & sub_controller_address & "." & dev_address & ".O%' order by DEVICE_ADDRESS"))

                    gbl_errnum = 0
                    If Not rs4.EOF Then
                        Do While Not rs4.EOF
                            If db_err_proc() Then
                                FileClose(fn_return_value)
                                Call CloseOpenRecordsets(rs, rs1, rs2, rs3, rs4, rs5)
                                DLMeter_MSG = ""
                                Kill(LocalPath & "\devices" & RandNum & ".tmp")
                                Call hide_ani()
                                Exit Sub
                            End If
                            num_extra = Val(Right(rs4.Fields("DEVICE_address").Value, 3))
                            Call DLMeter_Val(0.75R)
                            ' 111 line with the zero-based relay number and the relay's default
                            ' state.
                            PrintLine(fn_return_value, "111 " & period & " " & sub_controller_address & " " & dev_address & " " & num_extra - 1 & " " & Val("0" & rs4.Fields("Default_Relay_State").Value))

                            ' Strike relays get a 114 line ending in "board 255". Elevator and
                            ' plain control relays get one with the zero-based relay number and
                            ' Momentary_Time instead. The point uses idx, so for an unlisted board
                            ' type it is just num_extra.
                            Select Case x_door(dev_address, num_extra, 3)
                                Case "DS"
                                    PrintLine(fn_return_value, "114 " & period & " " & sub_controller_address & " " & (idx * Val(dev_address) + num_extra) & " " & dev_address & " 255")
                                    s_linkstream = "Door Strike"
                                Case "ER"
                                    PrintLine(fn_return_value, "114 " & period & " " & sub_controller_address & " " & (idx * Val(dev_address) + num_extra) & " " & dev_address & " " & num_extra - 1 & " " & rs4.Fields("Momentary_Time").Value)
                                    s_linkstream = "Elevator Relay"
                                Case Else
                                    Select Case rs4.Fields("device_type").Value.ToString
                                        Case "Elevator Relay"
                                            PrintLine(fn_return_value, "114 " & period & " " & sub_controller_address & " " & (idx * Val(dev_address) + num_extra) & " " & dev_address & " " & num_extra - 1 & " " & rs4.Fields("Momentary_Time").Value)
                                            s_linkstream = "Elevator Relay"
                                        Case Else
                                            PrintLine(fn_return_value, "114 " & period & " " & sub_controller_address & " " & (idx * Val(dev_address) + num_extra) & " " & dev_address & " " & num_extra - 1 & " " & rs4.Fields("Momentary_Time").Value)
                                            s_linkstream = "Control Point"
                                    End Select

                            End Select
                            ' As with inputs, the type is written back only on change.
                            If rs4.Fields("device_type").Value <> s_linkstream Then
                                rs4.Fields("device_type").Value = s_linkstream
                                rs4.Update()
                            End If
                            rs4.MoveNext()
                            If Cancel_Flag Then
                                FileClose(fn_return_value)
                                Call CloseOpenRecordsets(rs, rs1, rs2, rs3, rs4, rs5)
                                Kill(LocalPath & "\devices" & RandNum & ".tmp")
                                Call hide_ani()
                                Exit Sub
                            End If
                        Loop
                    End If

                End If
                ' A single-space line ends the file.
                PrintLine(fn_return_value, " ")
                FileClose(fn_return_value)

                If Not rs1.EOF Then
                    ' Destination is
                    ' "<RemotePath>\Drivers\<controller>\Commands\<ComputerName>0_U.<sub as 3
                    ' digits>". For sub-controller 12 that ends in "0_U.012".
                    FileCopy(LocalPath & "\devices" & RandNum & ".tmp", s_drvr & "\Commands\" & ComputerName & period & "_U." & Right("000" & sub_controller_address, 3))
                End If

                ' After the copy only the file under the driver's Commands folder remains.
                Kill(LocalPath & "\devices" & RandNum & ".tmp")

                rs3.Close()
                rs2.Close()
                rs5.Close()
                rs4.Close()
            End If
            rs1.Close()
        End If
        rs.Close()

        ' Normal end: the status text is cleared and the animation hidden. Exit Sub keeps the flow
        ' from falling into the error handler below.
        DLMeter_MSG = ""
        Call hide_ani()
        Exit Sub

l41:
        Call SHOW_ERR(Err.Number, Err.Description)
        ' Resume Next continues with the statement after the failing one, so after a reported
        ' error the method carries on with whatever values it has, including inside the pass
        ' loops.
        Resume Next
    End Sub

    ''' <summary>
    ''' Closes each of the recordsets that is set and open.
    ''' </summary>
    Private Sub CloseOpenRecordsets(ByVal ParamArray sets() As ADODB.Recordset)
        ' Accepts any mix of recordsets, including ones never created on the current path
        ' (Nothing) and ones already closed, such as rs2 after a lookup.
        For Each r As ADODB.Recordset In sets
            ' Both checks are needed: Nothing cannot be closed, and Close on an already closed ADO
            ' recordset raises an error.
            If r IsNot Nothing AndAlso r.State <> ADODB.ObjectStateEnum.adStateClosed Then
                r.Close()
            End If
        Next
    End Sub


#End Region


End Class
