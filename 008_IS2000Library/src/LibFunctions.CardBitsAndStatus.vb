' Reads per-controller settings from the hardware database, writes device status, and builds
' controller command files, along with small helpers for disk space, string reversal and UI state.
' All database access goes through ADODB recordsets on DB_Hardware with SQL passed through TSQL,
' and addresses are quoted by doubling single quotes. Parse_EACL turns one ACL's floor-group time
' schedules into two 32-bit output masks, and Reset_All writes a reset command file into each
' driver's Commands folder. Status changes go from Set_Status into the shared _statusQueue and are
' written only when ProcessStatusUpdate drains it, and the _statusProcessing flag lets only one
' drain run at a time.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.DirectoryServices
Imports System.IO.Ports
Imports ADODB
Imports System.Math

Partial Public Class LibFunctions

    ''' <summary>
    ''' Returns the controller's retry_count, limited to 26 through 64. A missing row, a null or any
    ''' out-of-range value gives 26: 40 stays 40, but 0 or 70 becomes 26. Database errors are
    ''' ignored, so a failed query also gives 26.
    ''' </summary>
    Private Function Read_In_CardBits(ByVal cnr As String) As Short

        Dim uu As Short
        Dim rs_controllers As New ADODB.Recordset
        On Error Resume Next

        uu = 0

        rs_controllers.ActiveConnection = DB_Hardware
        rs_controllers.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs_controllers.LockType = LockTypeEnum.adLockOptimistic

        rs_controllers.Open(TSQL("select retry_count from controllers where address = '" & Replace(cnr, "'", "''") & "'"))

        If Not rs_controllers.EOF Then
            uu = Val("0" & rs_controllers.Fields("retry_count").Value)
        End If

        rs_controllers.Close()

        Select Case uu
            Case Is < 26
                uu = 26
            Case Is > 64
                uu = 26
        End Select

        Read_In_CardBits = uu

    End Function


    Public Property Do_Not_Show() As Short
        Get
            Do_Not_Show = mvarDo_Not_Show
        End Get
        Set(ByVal Value As Short)
            mvarDo_Not_Show = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting this also copies the value into Cancel_Flag, so both always hold the same string
    ''' after a set.
    ''' </summary>
    Public Property Cancel_Download() As String
        Get
            Cancel_Download = mvarCancel_Download
        End Get
        Set(ByVal Value As String)
            mvarCancel_Download = Value
            Cancel_Flag = Value
        End Set
    End Property

    Public Sub hide_ani()
        ' Errors are ignored, so calling this when Mdlg cannot be hidden does nothing.
        On Error Resume Next

        Mdlg.Visible = False

    End Sub
    ''' <summary>
    ''' Returns the percent of space free to the current user on the drive whose letter matches
    ''' LocalPath's first character, ignoring case, truncated by Fix. For example, 25 of 100 GB free
    ''' gives "25". If no drive matches, it returns "". Each drive's details are also written to the
    ''' console.
    ''' </summary>
    Public Function FreeDiskSpace() As String

        On Error Resume Next


        Dim allDrives As DriveInfo() = DriveInfo.GetDrives()
        Dim cReturn As String = ""

        For Each d As DriveInfo In allDrives
            Console.WriteLine("Drive {0}", d.Name)
            Console.WriteLine("  Drive type: {0}", d.DriveType)
            If d.IsReady = True Then
                Console.WriteLine("  Volume label: {0}", d.VolumeLabel)
                Console.WriteLine("  File system: {0}", d.DriveFormat)
                Console.WriteLine("  Available space to current user:{0, 15} bytes", d.AvailableFreeSpace)

                Console.WriteLine("  Total available space:          {0, 15} bytes", d.TotalFreeSpace)

                Console.WriteLine("  Total size of drive:            {0, 15} bytes ", d.TotalSize)
            End If

            If LCase(Left(LocalPath, 1)) = LCase(Left(d.Name, 1)) Then
                cReturn = Fix(100 * (d.AvailableFreeSpace / d.TotalSize))
                Exit For

            End If


        Next d

        FreeDiskSpace = cReturn

    End Function

    ''' <summary>
    ''' Reverses the string by copying character i into position Len-i+1 of a blank buffer of the
    ''' same length, so "abc" becomes "cba" and "" stays "".
    ''' </summary>
    Public Function Flip(ByVal f As String) As String

        Dim i As Short
        Dim x As String

        On Error Resume Next

        Flip = ""
        x = StrDup(Len(f), " ")


        For i = 1 To Len(f)
            Mid(x, Len(f) - i + 1, 1) = Mid(f, i, 1)
        Next i

        Flip = x

    End Function
    ''' <summary>
    ''' Converts the floor-group schedules of ACL jjACL on controller cnr into two masks. On return,
    ''' t1 and t2 hold the first two different nonzero schedules, e holds the t1 mask and the result
    ''' is the t2 mask. An early exit through db_err_proc returns "" and leaves e trimmed but
    ''' otherwise unchanged.
    ''' </summary>
    Function Parse_EACL(ByRef e As String, ByRef t1 As Short, ByRef t2 As Short, ByVal cnr As String, ByVal jjACL As Short) As String

        Dim rs As ADODB.Recordset
        Dim rs_fg As ADODB.Recordset

        'translate new EACL to OLD EACL 
        Dim i As Short, tsn As Short
        Dim ACL_bits As String
        Dim ACL_OUTSttr As String
        Dim ACL_OUTSttr_TRUE As String
        Dim fg_adr As String
        Dim reply_On As String

        Parse_EACL = ""
        On Error GoTo L0

        ACL_OUTSttr = StrDup(32, "0")
        ACL_OUTSttr_TRUE = StrDup(32, "0")

        ACL_bits = ""

        tsn = 0
        t1 = 0
        t2 = 0

        e = LTrim(e)

        reply_On = ""

        ' Builds 32 slots of "000", each separated by a space, so slot n starts at character
        ' (n-1)*4+1.
        For i = 1 To 32
            reply_On = reply_On & " " & "000"
        Next i

        reply_On = LTrim(reply_On)

        rs_fg = New ADODB.Recordset
        rs_fg.ActiveConnection = DB_Hardware
        rs_fg.CursorType = CursorTypeEnum.adOpenKeyset
        rs_fg.LockType = LockTypeEnum.adLockOptimistic
        rs_fg.CursorLocation = CursorLocationEnum.adUseClient

        rs_fg.Open(TSQL("select [floor_group_id] from acl where acl_id = " & jjACL & ""))

        If Not rs_fg.EOF Then

            gbl_errnum = 0
            Do While Not rs_fg.EOF

                If db_err_proc() Then Exit Function


                Dim floorGroupId As Short
                floorGroupId = Val("0" & rs_fg.Fields("floor_group_id").Value)

                If floorGroupId > 0 Then

                    rs = New ADODB.Recordset
                    rs.ActiveConnection = DB_Hardware
                    rs.CursorType = CursorTypeEnum.adOpenKeyset
                    rs.LockType = LockTypeEnum.adLockOptimistic
                    rs.CursorLocation = CursorLocationEnum.adUseClient

                    ' Only floor-group rows under this controller's address (cnr followed by a
                    ' dot) and in this floor group are read.
                    rs.Open(TSQL("select [Device_Address],[TimeSchedule] from floor_groups where device_address like '" & Replace(cnr, "'", "''") & ".%' and floor_group_id = " & floorGroupId))

                    If rs.EOF = False Then


                        gbl_errnum = 0
                        Do While Not rs.EOF


                            fg_adr = rs.Fields("device_address").Value

                            If InStr(fg_adr, "O") Then
                                tsn = (rs.Fields("timeschedule").Value)

                                If (tsn) > 0 Then

                                    Dim OutputNumber As Short
                                    Dim FloorNumber As Short


                                    ' The output number is everything after the "O", and the floor
                                    ' is the single character after the second dot. For "1.2.3O4",
                                    ' floor 3 and output 4 give slot 8*(3-1)+4 = 20, written at
                                    ' character 77.
                                    OutputNumber = CShort(Mid(fg_adr, InStr(fg_adr, "O") + 1))
                                    FloorNumber = 0

                                    FloorNumber = InStr(fg_adr, ".")
                                    If FloorNumber Then
                                        Dim r As Short = InStr(FloorNumber + 1, fg_adr, ".")
                                        FloorNumber = Val(Mid(fg_adr, r + 1, 1))
                                    End If

                                    i = 8 * (FloorNumber - 1) + OutputNumber

                                    Mid(reply_On, (i - 1) * 4 + 1, 3) = Right("000" & tsn, 3)

                                End If
                            End If
                            rs.MoveNext()
                        Loop
                    End If

                    rs.Close()

                End If

                rs_fg.MoveNext()

            Loop

        End If

        rs_fg.Close()

        e = reply_On

        ' t1 takes the first nonzero schedule and t2 the first different one after it. Any third
        ' distinct schedule is not kept in either variable, so its slots end up as 0 in both
        ' masks.
        For i = 1 To 32
            tsn = Val("0" & Mid(e, (i - 1) * 4 + 1, 3))
            If tsn > 0 Then
                If t1 > 0 And tsn <> t1 Then
                    If t2 = 0 Then t2 = tsn
                Else
                    t1 = tsn
                End If
            End If

            ' Prepends each schedule as three digits, so the first three characters of ACL_bits
            ' are slot 32 and the last three are slot 1.
            ACL_bits = Right("000" & tsn, 3) & ACL_bits
        Next i

        ' Character i of each mask matches slot 33-i, because ACL_bits is reversed. Slots on t1
        ' set a bit in ACL_OUTSttr, and slots on t2 set a bit in ACL_OUTSttr_TRUE.
        For i = 1 To 32
            Select Case Val(Mid(ACL_bits, (i - 1) * 3 + 1, 3))
                Case 0
                    Mid(ACL_OUTSttr, i, 1) = "0"
                    Mid(ACL_OUTSttr_TRUE, i, 1) = "0"
                Case t1
                    Mid(ACL_OUTSttr, i, 1) = "1"
                    Mid(ACL_OUTSttr_TRUE, i, 1) = "0"
                Case t2
                    Mid(ACL_OUTSttr, i, 1) = "0"
                    Mid(ACL_OUTSttr_TRUE, i, 1) = "1"
                Case Else
                    Mid(ACL_OUTSttr, i, 1) = "0"
                    Mid(ACL_OUTSttr_TRUE, i, 1) = "0"
            End Select
        Next i

        ' final processing
        ACL_bits = ""
        ' Prepending the byte taken from the end keeps the original order: characters 1-8 end up
        ' first. Each eight-character group goes through Bin2Hex and is padded to two characters.
        For i = 1 To 4  ' bytes 
            ACL_bits = Right("00" & Bin2Hex(Mid(ACL_OUTSttr, 32 - i * 8 + 1, 8)), 2) & ACL_bits
        Next i
        ACL_OUTSttr = ACL_bits

        ACL_bits = ""
        For i = 1 To 4  ' bytes 
            ACL_bits = Right("00" & Bin2Hex(Mid(ACL_OUTSttr_TRUE, 32 - i * 8 + 1, 8)), 2) & ACL_bits
        Next i

        ACL_OUTSttr_TRUE = ACL_bits

        e = ACL_OUTSttr
        Parse_EACL = ACL_OUTSttr_TRUE

        Exit Function

L0:
        SHOW_ERR(Err.Number, Err.Description)

        ' Any error is shown and then skipped by Resume Next. For error 91, the result is cleared
        ' first so the caller gets "" unless later statements set it again.
        If Err.Number = 91 Then     ' object variable
            Parse_EACL = ""
        End If

        Resume Next

    End Function
    ''' <summary>
    ''' Errors are ignored, so a failed enqueue drops the status change.
    ''' </summary>
    Sub Set_Status(Adr As String, s As Integer)
        On Error Resume Next
        Dim a As New StatusUpdate
        a.statusAddress = Adr
        a.status = s
        ' Only queues the change; the status timer's ProcessStatusUpdate writes it to the database.
        _statusQueue.Enqueue(a)
    End Sub
    ''' <summary>
    ''' The robject argument is not used. Only the caller that finds the flag clear and the queue
    ''' non-empty drains the queue, and any other caller returns at once.
    ''' </summary>
    Public Sub ProcessStatusUpdate(robject As Object)
        Dim su As StatusUpdate
        Dim process As Boolean = False
        SyncLock _statusProcessingLock
            If _statusProcessing = False And _statusQueue.Count > 0 Then
                process = True
                _statusProcessing = True
            End If
        End SyncLock
        If Not process Then Exit Sub
        Try
            While _statusQueue.Count > 0
                ' Peek, then write, then Dequeue: the item leaves the queue only after its row is
                ' written. If a write throws, the item stays at the head and is tried again on the
                ' next call.
                su = _statusQueue.Peek()
                Dim rs_dev As New ADODB.Recordset
                rs_dev.ActiveConnection = DB_Hardware
                rs_dev.CursorType = CursorTypeEnum.adOpenKeyset
                rs_dev.LockType = LockTypeEnum.adLockOptimistic
                rs_dev.CursorLocation = CursorLocationEnum.adUseClient
                rs_dev.Open(TSQL("select top 1 * from device_status where address = '" & Replace(su.statusAddress, "'", "''") & "'"))

                ' Inserts a device_status row for a new address, or else updates the existing
                ' row's status.
                If rs_dev.EOF Then
                    rs_dev.AddNew()
                    rs_dev.Fields("address").Value = su.statusAddress
                End If
                rs_dev.Fields("status").Value = su.status
                rs_dev.Update()
                rs_dev.Close()

                _statusQueue.Dequeue()
            End While
        Catch ex As Exception
            SHOW_ERR(Err.Number, "ProcessStatusUpdate()" & ex.Message)
            SHOW_ERR(Err.Number, "ProcessStatusUpdate()" & ex.StackTrace)
        Finally
            SyncLock _statusProcessingLock
                _statusProcessing = False
            End SyncLock
        End Try

    End Sub


    ''' <summary>
    ''' SCP_ADR "I" resets every polled 12000/16000 controller on all drivers. Otherwise it must be
    ''' "interface.controller". For "3.15", the dot at position 2 gives interface 3 and controller
    ''' 15, and only that address on driver 3 is reset.
    ''' </summary>
    Public Sub Reset_All(ByVal SCP_ADR As String)

        Dim rs_drivers As ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim Interface_NUM As Short
        Dim Controller_NUM As Short
        Dim driver_path As String
        Dim j As Short
        Dim OldMsg As String
        Dim NewMsg As String
        Dim invalid As Boolean


        On Error GoTo L1

        OldMsg = ""
        NewMsg = ""

        j = FreeFile()


        rs = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient

        Select Case SCP_ADR
            Case "I"
                rs.Open(TSQL("Drivers"))
            Case Else
                Controller_NUM = InStr(SCP_ADR, ".")
                Interface_NUM = Val(Left(SCP_ADR, Controller_NUM - 1))
                Controller_NUM = Val(Mid(SCP_ADR, Controller_NUM + 1))
                rs.Open(TSQL("select * from Drivers where driver_id = " & Interface_NUM))
        End Select


        gbl_errnum = 0
        Do While Not rs.EOF

            If db_err_proc() Then Exit Sub

            ' The lastmod() value makes the temporary file name unique for each driver in the
            ' loop.
            RandNum = lastmod()

            FileOpen(j, LocalPath & "\" & ComputerName & "reset" & RandNum & ".tmp", OpenMode.Output)

            Interface_NUM = Val("0" & rs.Fields("driver_id").Value)
            driver_path = RemotePath & "\Drivers\" & Interface_NUM

            rs_drivers = New ADODB.Recordset
            rs_drivers.ActiveConnection = DB_Hardware
            rs_drivers.CursorType = CursorTypeEnum.adOpenForwardOnly
            rs_drivers.LockType = LockTypeEnum.adLockOptimistic
            rs_drivers.CursorLocation = CursorLocationEnum.adUseClient

            If SCP_ADR = "I" Then
                rs_drivers.Open(TSQL("select * from controllers where poll = 1 and (controller_type = '12000' or controller_type = '16000') and driver_id = " & Interface_NUM))
            Else
                rs_drivers.Open(TSQL("select * from controllers where Address = '" & Replace(SCP_ADR, "'", "''") & "' and (controller_type = '12000' or controller_type = '16000') AND poll = 1 and driver_id = " & Interface_NUM))
            End If

            gbl_errnum = 0
            Do While Not rs_drivers.EOF

                If db_err_proc() Then Exit Sub

                Controller_NUM = Val("0" & rs_drivers.Fields("controller_address").Value)
                DLMeter_MSG = Resource_Str(31992) & " " & Resource_Str(1258) & " " & Interface_NUM & "." & Controller_NUM


                invalid = False
                If SCP_ADR = "I" Then
                    Select Case Val("0" & rs_drivers.Fields("controller_type").Value)
                        Case 14000 To 14999
                            invalid = True
                    End Select
                End If

                If Not invalid Then

                    If rs_drivers.Fields("poll").Value = 1 Then

                        ' Deletes the driver's data file before queuing command 301 for this
                        ' controller. If the file is missing, the error handler resumes at the
                        ' next line, so the command is still written.
                        Kill(driver_path & "\Data\data" & Interface_NUM & ".dat")
                        PrintLine(j, "301 " & Controller_NUM)
                    End If


                End If
                rs_drivers.MoveNext()
            Loop

            FileClose(j)

            If Len(Dir(LocalPath & "\" & ComputerName & "reset" & RandNum & ".tmp")) > 0 Then

                ' The file is named from a new lastmod() value, the computer name and the last
                ' controller number handled, padded to three digits.
                FileCopy(LocalPath & "\" & ComputerName & "reset" & RandNum & ".tmp", driver_path & "\Commands\" & lastmod() & ComputerName & Right("000" & Controller_NUM, 3) & "reset.cm3")

                Kill(LocalPath & "\" & ComputerName & "reset" & RandNum & ".tmp")
            End If

            rs.MoveNext()
        Loop


        rs.Close()

        ' Only the recordset from the last driver is closed here.
        rs_drivers.Close()


        DLMeter_MSG = Resource_Str(31992) & " " & Resource_Str(10) & Resource_Str(11)

        Exit Sub

L1:
        SHOW_ERR(Err.Number, Err.Description)

        ' Error 91 ends the sub without resuming. Any other error is shown and skipped, so the
        ' loop keeps going.
        If Err.Number = 91 Then     ' object variable
        Else
            Resume Next
        End If

    End Sub


End Class
