' Holds library helpers that push a cancel command to driver folders, report free memory and save
' a stored personnel photo to disk. Others read a controller's secured-area status from a driver
' status file and build the spaced hex command line for one device address. Many of them rely on
' class members set elsewhere: the DB_Hardware and DB_Access connections, LocalPath, RemotePath
' and RandNum. Each database routine opens its own client-side ADO Recordset and closes it before
' returning. Several run under On Error Resume Next, so a failing statement is skipped and the
' caller gets whatever value had been built by then.
Imports ADODB

Partial Public Class LibFunctions


    Public Sub Cancel_All()
        Dim LastPath As String = ""
        Dim Cancelfn As Short
        Cancelfn = FreeFile()
        ' One local temp file holding "CLR" is written once and then copied to every driver.
        ' RandNum in its name keeps it apart from other instances' temp files.
        FileOpen(Cancelfn, LocalPath & "\cancel" & RandNum & ".tmp", OpenMode.Output)
        PrintLine(Cancelfn, "CLR")
        FileClose(Cancelfn)

        Dim d As Short
        Dim RS As New Recordset
        RS.ActiveConnection = DB_Hardware
        RS.CursorType = CursorTypeEnum.adOpenForwardOnly
        RS.LockType = LockTypeEnum.adLockOptimistic
        RS.CursorLocation = CursorLocationEnum.adUseClient
        ' The LIKE patterns select drivers whose driver_type begins with 12 or 14, such as 12 or
        ' 1400.
        RS.Open(TSQL("select [driver_id] from drivers where [driver_type] like '12%' or [driver_type] like '14%'"))
        ' The error number is cleared before the loop and db_err_proc is checked before each row.
        ' On a reported error the temp file is deleted and the recordset closed, and
        ' Cancel_Download is left unchanged.
        gbl_errnum = 0
        Do While Not RS.EOF
            If db_err_proc() Then
                hide_ani()
                Kill(LocalPath & "\cancel" & RandNum & ".tmp")
                RS.Close()
                Exit Sub
            End If
            d = RS.Fields.Item("driver_id").Value
            LastPath = RemotePath & "\Drivers\" & d
            ' Each selected driver receives the command as Commands\cancel.cm0 under its own
            ' folder in RemotePath.
            FileCopy(LocalPath & "\cancel" & RandNum & ".tmp", LastPath & "\Commands\cancel.cm0")
            RS.MoveNext()
        Loop

        Kill(LocalPath & "\cancel" & RandNum & ".tmp")
        ' Cancel_Download is set only after every driver row has been copied and the temp file
        ' removed.
        Cancel_Download = "True"
        RS.Close()
    End Sub


    ' Get Actual Available RAM

    Public Function GetFreeRAM() As String
        Dim Temp_RAM As String
        ' Returns two whole-number percentages separated by a space, virtual first and physical
        ' second. For example, 3 of 8 GB virtual free and 4 of 16 GB physical free gives "38 25".
        ' Math.Round rounds halves to even, so 12.5 becomes 12.
        Temp_RAM = Math.Round(100 * (My.Computer.Info.AvailableVirtualMemory / My.Computer.Info.TotalVirtualMemory), 0)
        Temp_RAM = Temp_RAM & " " & Math.Round(100 * (My.Computer.Info.AvailablePhysicalMemory / My.Computer.Info.TotalPhysicalMemory), 0)
        GetFreeRAM = Temp_RAM
    End Function


    'LOAD PICTURE FROM DB
    Public Sub LoadPictureFromDB(ByVal fn As String)
        ' On any error, L0 resumes at the statement after the failing one, so a missing table or
        ' blob never reaches the caller.
        On Error GoTo L0
        ' Only SQL_Server values 1 and 4 load a photo; any other value returns without touching
        ' the disk.
        Select Case SQL_Server
            Case 1, 4
                Dim Blob As Stream
                Dim Blob_RS As New Recordset
                Blob_RS.ActiveConnection = DB_Access
                Blob_RS.CursorType = CursorTypeEnum.adOpenStatic
                Blob_RS.LockType = LockTypeEnum.adLockOptimistic
                Blob_RS.CursorLocation = CursorLocationEnum.adUseClient
                ' The same fn is the lookup key and the output file name, with single quotes
                ' doubled for the SQL literal.
                Blob_RS.Open(TSQL("select blobdata from personnel_photos where [file] = '" & Replace(fn, "'", "''") & "'"))
                ' When no row matches, no file is written and any existing local photo stays as it
                ' was.
                If Not Blob_RS.EOF Then
                    Blob = New Stream
                    Blob.Type = StreamTypeEnum.adTypeBinary
                    Blob.Open()
                    Blob.Write(Blob_RS.Fields.Item("BlobData").Value)
                    Blob.SaveToFile(LocalPath & "\Data\Graphics\Photos\" & fn, SaveOptionsEnum.adSaveCreateOverWrite)
                    Blob.Close()
                End If
                Blob_RS.Close()
        End Select
        Exit Sub
L0:
        Resume Next
    End Sub

    ' Max Access Levels Property

    Public Property Max_Access_Levels() As Short
        Get
            'used when retrieving value of a reference to an object from the collection
            'syntax: someobject.Max_Access_Levels
            Max_Access_Levels = mvarMax_Access_Levels
        End Get
        Set(ByVal value As Short)
            'used when setting a value to the reference to an object added to the collection
            'syntax: someobject.Max_Access_Levels = value
            mvarMax_Access_Levels = value
        End Set
    End Property

    'RandNum Property
    'contains an unique randum number
    Public Property RandNum() As String
        Get
            ' Cancel_All puts this value into its temp file name.
            RandNum = mvarRandNum
        End Get
        Set(ByVal value As String)
            mvarRandNum = value
        End Set
    End Property

    Public Property Ten_Digit() As Short
        Get
            Ten_Digit = mvarTen_Digit
        End Get
        Set(ByVal value As Short)
            mvarTen_Digit = value
        End Set
    End Property

    Public Function GetSecuredAreasPts(ByVal Controller_Address As Short, ByVal sa As Short) As String
        GetSecuredAreasPts = ""
    End Function

    Public Function GetSecuredAreas(ByVal Driver_Address As Short, ByVal Controller_Address As Short) As String
        GetSecuredAreas = ""
        ' From here any failure is skipped, so the result stays "" unless read_info returns.
        On Error Resume Next
        Dim temp_string As String = ""
        Dim Tran_Path As String = ""
        Tran_Path = RemotePath & "\Drivers\" & Driver_Address
        Dim FN As String
        ' The controller number is zero-padded to three digits, so driver 2 and controller 7 read
        ' Drivers\2\Status\Controller007. Numbers above 999 keep only their last three digits.
        FN = Tran_Path & "\Status\Controller" & Microsoft.VisualBasic.Right("000" & Controller_Address, 3)
        temp_string = read_info(FN, "Status_Controllers", "Status_SA", False)
        GetSecuredAreas = temp_string
    End Function


    'get address being used for dcReader back door contact
    Public Function Get_dcReader_Address(ByVal DVR As Short, ByVal ca As Short, ByVal sca As Short, ByVal da As Short) As Short
        On Error Resume Next
        Dim Device_RS As New Recordset
        Device_RS.ActiveConnection = DB_Hardware
        Device_RS.CursorType = CursorTypeEnum.adOpenDynamic
        Device_RS.LockType = LockTypeEnum.adLockOptimistic
        Device_RS.CursorLocation = CursorLocationEnum.adUseClient
        ' Matches reader addresses of the form driver.controller.anything.Rn whose door strike
        ' sub-controller and door contact address equal sca and da. Only the first row is used.
        Device_RS.Open(TSQL("select address,default_reader_mode from devices where address like '" & DVR & "." & Val(ca) & ".%.R%' and Door_Strike_Sub_Controller = " & sca & " and Door_Contact_Address = " & da & ""))
        If Not Device_RS.EOF() Then
            ' The reader number is the address's last character minus one, so "1.2.0.R3" gives 2.
            ' A match on R1 and no match both return 0.
            Get_dcReader_Address = Val("0" & Microsoft.VisualBasic.Right(Device_RS.Fields.Item("address").Value, 1)) - 1
        Else
            Get_dcReader_Address = 0
        End If
        Device_RS.Close()
    End Function

    Public Function Device_String(ByVal ga As String, ByVal ct As Short, ByVal s As Short, ByVal pa As Short) As String
        On Error Resume Next
        Dim dot1 As Short
        Dim dot2 As Short
        Dim Stand_Alone_Panel As Short
        Dim Sub_Address As Short
        Dim Access_Type As Short
        Dim Board_Num As Short
        Dim Temp_String As String = ""
        Dim Temp_Lng As String = ""
        Dim Temp_Evt As String = ""
        Dim Temp_Sht As String = ""
        Dim Temp_Flags As String = ""
        Dim Rdr_Num As Short
        Dim Ned_Add_mv As Short
        Dim Temp_Rdr_Add As String = ""
        Device_String = ""
        Temp_Rdr_Add = ga
        ' The address is split on its first two dots. For "1.5.2.O3", the text before the first
        ' dot is "1", Sub_Address is 5 and Board_Num is Val("2.O") = 2.
        dot1 = InStr(ga, ".") + 1
        dot2 = InStr(dot1, ga, ".")
        Stand_Alone_Panel = Left(ga, dot1 - 2)
        Sub_Address = Val(Mid(ga, dot1, dot2 - dot1))
        Board_Num = Val(Mid(ga, dot2 + 1, 3))
        ' Each letter O, I, R and D is tested separately, and each sets the progress text and the
        ' point number used later.
        If InStr(ga, "O") <> 0 Then
            DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31905) & " (" & ga & ")"
            Access_Type = Val(Mid(ga, InStr(ga, "O") + 1, 3))
            ' Board 0 adds 32 to the output number, so O3 becomes 35. Otherwise eight outputs per
            ' board are counted, so board 2, O3 becomes (2-1)*8+3 = 11 before conversion through
            ' Dec2Bin and Bin2Hex.
            If Val(Board_Num) = 0 Then   'Already Checked And = 0 For Reader
                Access_Type = Access_Type + 32
                Temp_String = Dec2Bin(Access_Type)
                Temp_String = Bin2Hex(Temp_String)
            Else
                Access_Type = ((Board_Num - 1) * 8) + Access_Type
                Temp_String = Dec2Bin(Access_Type)
                Temp_String = Bin2Hex(Temp_String)
            End If
        End If
        If InStr(ga, "I") <> 0 Then
            DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31903) & " (" & ga & ")"
            ' Inputs use the same eight-per-board numbering, for example board 3, I2 gives 18.
            Access_Type = ((Board_Num - 1) * 8) + Val(Mid(ga, InStr(ga, "I") + 1, 3))
        End If
        If InStr(ga, "R") <> 0 Then
            DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31907) & " (" & ga & ")"
            Access_Type = Val(Mid(ga, InStr(ga, "R") + 1, 3))
            ' Readers are handled in pairs: Access_Type is the pair number, Ned_Add_mv the odd
            ' reader and Rdr_Num the even one. R4 gives pair 2, odd 3 and even 4, and numbers
            ' outside 1 to 8 leave the odd reader at 0.
            Select Case Access_Type
                Case 1, 2
                    Access_Type = 1
                    Ned_Add_mv = 1
                    Rdr_Num = 2
                Case 3, 4
                    Access_Type = 2
                    Ned_Add_mv = 3
                    Rdr_Num = 4
                Case 5, 6
                    Access_Type = 3
                    Ned_Add_mv = 5
                    Rdr_Num = 6
                Case 7, 8
                    Access_Type = 4
                    Ned_Add_mv = 7
                    Rdr_Num = 8
            End Select

            ' Settings are read from the odd reader of the pair, so "1.5.0.R4" is looked up as
            ' "1.5.0.R3".
            Temp_Rdr_Add = Left(ga, InStr(ga, "R")) & Ned_Add_mv
        End If
        If InStr(ga, "D") <> 0 Then
            DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31906) & " (" & ga & ")"
            Access_Type = Val(Mid(ga, InStr(ga, "D") + 1, 3))
        End If
        Dim tmp_RS As New Recordset
        tmp_RS.ActiveConnection = DB_Hardware
        tmp_RS.CursorType = CursorTypeEnum.adOpenStatic
        tmp_RS.LockType = LockTypeEnum.adLockOptimistic
        tmp_RS.CursorLocation = CursorLocationEnum.adUseClient
        If InStr(ga, "O") <> 0 Then
            tmp_RS.Open(TSQL("select event_source,latch_mode,shunt_time,momentary_time,abort_delay_time,elevator_flags,time_schedule,event_type FROM DEVICES where Address = '" & Replace(ga, "'", "''") & "'"))
            Temp_Lng = "" & tmp_RS.Fields.Item("event_type").Value
            Temp_Evt = ""
            ' Sixteen two-character pairs are read from positions 1 to 31, with short text padded
            ' to "00". Event-type pairs are converted as decimal numbers to hex, so "15" becomes
            ' "F", while event-source pairs are copied unchanged.
            For dot1 = 1 To 32 Step 2
                Temp_Evt = Temp_Evt & Hex(Microsoft.VisualBasic.Right("00" & Mid(Temp_Lng, dot1, 2), 2)) & " "
            Next dot1
            Temp_Lng = "" & tmp_RS.Fields.Item("event_source").Value
            Temp_Sht = ""
            For dot1 = 1 To 32 Step 2
                Temp_Sht = Temp_Sht & Microsoft.VisualBasic.Right("00" & Mid(Temp_Lng, dot1, 2), 2) & " "
            Next dot1
            Temp_Flags = Dec2Bin("0" & tmp_RS.Fields.Item("elevator_flags").Value)
            Temp_Flags = RTrim(LTrim(Bin2Hex(Temp_Flags)))
            ' An empty flag conversion is sent as "0" so the field count of the line stays fixed.
            If Temp_Flags = "" Then
                Temp_Flags = "0"
            End If
            ' The line is "310", the sub address and "C13", then hex s, hex pa, the output code,
            ' 16 event types, 16 sources, latch mode and the hex times, flags and schedule.
            Temp_String = "310 " & Sub_Address & " C13 " & Hex(s) & " " & Hex(pa) & " " & Temp_String & " " & Temp_Evt & Temp_Sht & Val("0" & tmp_RS.Fields.Item("latch_mode").Value) & " " & Hex(Val("0" & tmp_RS.Fields.Item("momentary_time").Value)) & " " & Hex(Val("0" & tmp_RS.Fields.Item("shunt_time").Value)) & " " & Hex(Val("0" & tmp_RS.Fields.Item("abort_delay_time").Value)) & " " & Temp_Flags & " " & Hex(Val("0" & tmp_RS.Fields.Item("time_schedule").Value))
        End If
        If InStr(ga, "I") <> 0 Then
            tmp_RS.Open(TSQL("select shunt_time,time_schedule,hold_time FROM DEVICES where Address = '" & Replace(ga, "'", "''") & "'"))
            dot2 = tmp_RS.Fields.Item("shunt_time").Value
            Temp_Lng = Dec2Bin(dot2)
            ' The last character of the Dec2Bin result for shunt_time is sent on its own. The
            ' remaining characters go through Bin2Hex as the final field.
            dot2 = Microsoft.VisualBasic.Right(Temp_Lng, 1)
            Temp_Lng = Microsoft.VisualBasic.Left(Temp_Lng, Len(Temp_Lng) - 1)
            Temp_Lng = Bin2Hex(Temp_Lng)
            Temp_String = "309 " & Sub_Address & " " & "C14 " & Hex(s) & " " & Hex(pa) & " " & Hex(Access_Type) & " " & Hex(Val("0" & tmp_RS.Fields.Item("time_schedule").Value)) & " " & dot2 & " " & tmp_RS.Fields.Item("hold_time").Value & " " & Temp_Lng
        End If
        If InStr(ga, "R") <> 0 Then
            tmp_RS.Open(TSQL("select default_reader_mode,led_configuration,reader_functions,override_reader_mode,apb_in_area,apb_out_area FROM DEVICES where Address = '" & Replace(Temp_Rdr_Add, "'", "''") & "'"))
            dot2 = Val("0" & tmp_RS.Fields.Item("apb_in_area").Value)
            Temp_Lng = Val("0" & tmp_RS.Fields.Item("apb_out_area").Value)
            ' The reader slot counts four pairs per pa, so pa 2 with pair 2 gives 6.
            Ned_Add_mv = ((pa - 1) * 4) + Access_Type
            ' Types 14000 to 14199 build no reader line here.
            Select Case ct
                Case 14000 To 14199

                Case 14200 To 14999
                    ' Only the odd reader of a pair produces a line, so the even reader returns ""
                    ' and the pair is sent once.
                    If Val(Microsoft.VisualBasic.Right(ga, 1)) Mod 2 = 1 Then
                        Temp_String = "312 " & Sub_Address & " C19 " & Hex(s) & " " & "0" & " " & Hex(Ned_Add_mv) & " " & Hex(Val("0" & tmp_RS.Fields.Item("default_reader_mode").Value)) & " " & Hex(Val("0" & tmp_RS.Fields.Item("led_configuration").Value)) & " " & Hex("0" & tmp_RS.Fields.Item("reader_functions").Value) & " " & Hex(Val("0" & tmp_RS.Fields.Item("override_reader_mode").Value))
                    Else
                        Temp_String = ""
                    End If
            End Select
            If Temp_String <> "" Then
                ' The recordset is closed and recreated because an open ADO Recordset cannot be
                ' opened again. The even partner's override mode and both anti-passback areas are
                ' then appended.
                Temp_Rdr_Add = Left(Temp_Rdr_Add, InStr(Temp_Rdr_Add, "R")) & Rdr_Num
                tmp_RS.Close()
                tmp_RS = New Recordset
                tmp_RS.ActiveConnection = DB_Hardware
                tmp_RS.CursorType = CursorTypeEnum.adOpenStatic
                tmp_RS.LockType = LockTypeEnum.adLockOptimistic
                tmp_RS.CursorLocation = CursorLocationEnum.adUseClient
                tmp_RS.Open(TSQL("select override_reader_mode FROM DEVICES where Address = '" & Replace(Temp_Rdr_Add, "'", "''") & "'"))
                Rdr_Num = Val("0" & tmp_RS.Fields.Item("override_reader_mode").Value)
                Temp_String = Temp_String & " " & Rdr_Num & " " & dot2 & " " & Temp_Lng
            End If
        End If
        If InStr(ga, "D") <> 0 Then
            tmp_RS.Open(TSQL("select shunt_time,time_schedule,momentary_time,reader_functions,abort_delay_time,override_reader_mode FROM DEVICES where Address = '" & Replace(ga, "'", "''") & "'"))
            dot2 = tmp_RS.Fields.Item("reader_functions").Value
            Temp_Lng = Dec2Bin(dot2)
            Temp_Lng = Bin2Hex(Temp_Lng)
            ' Door lines use command C0 for types 14000 to 14199 and C1B for 14200 to 14999, and
            ' C1B adds the override reader mode. Any other type leaves the door line empty.
            Select Case ct
                Case 14000 To 14199
                    Ned_Add_mv = ((pa - 1) * 4) + Access_Type
                    Temp_String = "311 " & Sub_Address & " C0 " & Hex(s) & " " & Hex(pa) & " " & Hex(Ned_Add_mv) & " " & Hex(Val("0" & tmp_RS.Fields.Item("momentary_time").Value)) & " " & Hex(Val("0" & tmp_RS.Fields.Item("shunt_time").Value)) & " " & Hex("0" & tmp_RS.Fields.Item("time_schedule").Value) & " " & Temp_Lng & " " & Hex(Val("0" & tmp_RS.Fields.Item("abort_delay_time").Value))
                Case 14200 To 14999
                    Ned_Add_mv = ((pa - 1) * 4) + Access_Type
                    Temp_String = "311 " & Sub_Address & " C1B " & Hex(s) & " " & Hex(pa) & " " & Hex(Ned_Add_mv) & " " & Hex(Val("0" & tmp_RS.Fields.Item("momentary_time").Value)) & " " & Hex(Val("0" & tmp_RS.Fields.Item("shunt_time").Value)) & " " & Hex("0" & tmp_RS.Fields.Item("time_schedule").Value) & " " & Temp_Lng & " " & Hex(Val("0" & tmp_RS.Fields.Item("abort_delay_time").Value)) & " " & Hex(Val("0" & tmp_RS.Fields.Item("override_reader_mode").Value))
            End Select

        End If
        ' Every path reaches this Close, and the string returned is whatever the matching branches
        ' built.
        tmp_RS.Close()
        Device_String = Temp_String
    End Function
End Class
