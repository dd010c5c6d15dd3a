' Builds access-level command files for polled controllers from the hardware database. I_EAccess
' walks every driver and its matching controllers. For 12000, 16000 and 19000 controllers it first
' calls Access_Ma, which rebuilds the shared gACL, gEACL and gFG strings for that controller's
' region from the ACL, ACRG and floor_groups tables; I_EAccess then writes them to a local temp
' file and copies that file into the driver's Commands folder. Each level string is a run of
' space-prefixed three-digit tokens, so slot k's digits start at character 4k-2. ACL_Blank_Check
' tests whether such a string holds only zero tokens.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.IO.FileSystemInfo
Imports System.Security.Cryptography
Imports System.DirectoryServices
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.AccessControl
Imports System.Security.Principal

Partial Public Class LibFunctions

    ''' <summary>
    ''' Returns True unless some space-separated token has a numeric value above zero; for example "
    ''' 000 000 007" gives False, while "" or " 000 000" give True because empty tokens evaluate to
    ''' 0.
    ''' </summary>
    Public Function ACL_Blank_Check(Astr As String) As Boolean

        On Error Resume Next

        Dim I As Integer
        Dim ARY() As String
        Dim RTN As Boolean
        RTN = True

        ARY = Split(Astr, " ")

        For I = 0 To UBound(ARY)

            If Val(ARY(I)) > 0 Then
                RTN = False
                Exit For
            End If

        Next I

        ACL_Blank_Check = RTN

    End Function

    ''' <summary>
    ''' SCP_ADR is either "I" for all polled controllers or one controller address; region is not
    ''' read, since each controller's region comes from Region_Return.
    ''' </summary>
    Sub I_EAccess(SCP_ADR As String, region As Single, Optional ACL_str As String = "")

        On Error Resume Next
        ' This replaces the Resume Next above, so errors jump to L3, which reports them and
        ' resumes at the following statement unless the error is 91.
        On Error GoTo L3

        Dim Rs As Recordset
        Dim Rs2 As Recordset
        Dim HCON As Short
        Dim Tmp As String = ""
        Dim File_Num As Short
        Dim Tmp_Arr(16) As String
        Dim CON As Short
        Dim REG_NUM As Short
        Dim TCNT As Short
        Dim ACL_EXT As Integer
        Dim EMPTY_ACL As String = ""
        Dim EMPTY_ACRG As String = ""
        Dim TACRG As String = ""
        Dim EMPTY_REG As String = ""
        Dim R1 As Short
        Dim RCNT As Short
        Dim LVL_STR As String = ""
        Dim TSTR As String = ""
        Dim TSTR2 As String = ""
        Dim CON_TYPE As Short
        Dim EMPTY_FG As String = ""

        DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31900) & " (" & SCP_ADR & ")"
        If Do_Not_Show = 0 Then
            Call show_ani("filecopy")
        End If
        TSTR = ""
        For R1 = 1 To 64
            TSTR = TSTR & " 000"
        Next R1

        TSTR2 = TSTR & TSTR


        Rs = New Recordset

        With Rs
            .ActiveConnection = DB_Hardware
            .CursorType = CursorTypeEnum.adOpenForwardOnly
            .LockType = LockTypeEnum.adLockOptimistic
            .CursorLocation = CursorLocationEnum.adUseClient

            .Open(TSQL("Drivers"))

            gbl_errnum = 0

            Do Until .EOF

                If db_err_proc() = True Then
                    Call hide_ani()
                    .Close()
                    Exit Sub
                End If

                REG_NUM = .Fields("driver_id").Value
                LVL_STR = RemotePath & "\Drivers\" & REG_NUM


                Rs2 = New Recordset
                With Rs2
                    .ActiveConnection = DB_Hardware
                    .CursorType = CursorTypeEnum.adOpenForwardOnly
                    .LockType = LockTypeEnum.adLockOptimistic
                    .CursorLocation = CursorLocationEnum.adUseClient

                    ' "I" selects every polled controller of the listed types on this driver; any
                    ' other value is quoted with doubled apostrophes and matched against the
                    ' address column.
                    If SCP_ADR = "I" Then
                        .Open(TSQL("select * from controllers where poll = 1 and (controller_type = '12000' or controller_type = '16000' or controller_type like '19%' or controller_type like '14%' or controller_type like '22%') and driver_id = " & REG_NUM))
                    Else
                        .Open(TSQL("select * from controllers where address = '" & Replace(SCP_ADR, "'", "''") & "' and poll = 1 and (controller_type = '12000' or controller_type = '16000' or controller_type like '19%' or controller_type like '14%' or controller_type like '22%') and driver_id = " & REG_NUM))
                    End If

                    If .EOF = False Then
                        gbl_errnum = 0
                        Do Until .EOF

                            If db_err_proc() = True Then
                                FileClose(File_Num)
                                Call hide_ani()
                                .Close()
                                Rs.Close()
                                Exit Sub
                            End If

                            ' ACL_EXT stays 0, so every line written below carries 0 as its second
                            ' field.
                            ACL_EXT = 0

                            CON = Val(.Fields("controller_address").Value)
                            HCON = Val(.Fields("physical_address").Value)

                            ' Progress text is refreshed per controller as driver.controller, for
                            ' example (3.5).
                            If DLMeter_MSG <> Resource_Str(31991) & " " & Resource_Str(31900) & " (" & REG_NUM & "." & CON & ")" Then
                                DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31900) & " (" & REG_NUM & "." & CON & ")"
                            End If

                            CON_TYPE = Val(.Fields("controller_type").Value)

                            ' The region looked up from "driver.controller" decides which ACL rows
                            ' Access_Ma loads.
                            Dim REG_ID As Short = Region_Return(REG_NUM & "." & CON)

                            ' The query also admits 14xx and other 19xx types, but only these
                            ' exact values write a file; any other matched type is skipped.
                            Select Case CON_TYPE

                                Case 12000, 16000, 19000

                                    ' Access_Ma must run before the writes below because it resets
                                    ' and fills gACL and gFG, which this loop then reads.
                                    Call Access_Ma(REG_NUM, CON, REG_ID)
                                    File_Num = FreeFile()

                                    FileOpen(File_Num, LocalPath & "\acl" & RandNum & ".tmp", OpenMode.Output)

                                    For TCNT = 1 To Max_Access_Levels

                                        ' Writes one "116 0 controller level data" line per access
                                        ' level from 1 to Max_Access_Levels, where the data is
                                        ' that level's token string.
                                        PrintLine(File_Num, "116 " & ACL_EXT & " " & CON & " " & TCNT & " " & LTrim(gACL(TCNT)))
                                        DLMeter_Val(TCNT / Max_Access_Levels)
                                        RCNT = RCNT + 1

                                    Next TCNT

                                    ' Only floor groups that Access_Ma filled are written, as "502
                                    ' 0 controller group data" lines.
                                    For R1 = 1 To 128

                                        If gFG(R1) <> "" Then
                                            PrintLine(File_Num, "502 " & ACL_EXT & " " & CON & " " & R1 & " " & LTrim(gFG(R1)))
                                        End If

                                    Next R1

                                    FileClose(File_Num)

                                    ' The target name keeps the last three digits of the
                                    ' controller address with zero padding, so controller 7 gives
                                    ' ComputerName & "ACCESS_D.007".
                                    FileCopy(LocalPath & "\acl" & RandNum & ".tmp", LVL_STR & "\Commands\" & ComputerName & "ACCESS_D." & Right("000" & CStr(CON), 3))
                                    Kill(LocalPath & "\acl" & RandNum & ".tmp")

                                Case 22000

                                    File_Num = FreeFile()

                                    FileOpen(File_Num, LocalPath & "\acl" & RandNum & ".tmp", OpenMode.Output)

                                    ' For 22000 controllers the file holds a single 116 line with
                                    ' no level data.
                                    PrintLine(File_Num, "116 " & ACL_EXT & " " & CON)

                                    FileClose(File_Num)

                                    FileCopy(LocalPath & "\acl" & RandNum & ".tmp", LVL_STR & "\Commands\" & ComputerName & "ACCESS_D." & Right("000" & CStr(CON), 3))
                                    Kill(LocalPath & "\acl" & RandNum & ".tmp")

                            End Select
                            .MoveNext()
                            ' Cancel is checked after each controller; Cancel_All runs,
                            ' Cancel_Download is raised, and both open recordsets are closed
                            ' before leaving.
                            If Cancel_Flag = True Then
                                Call Cancel_All()
                                Cancel_Download = True
                                Call hide_ani()
                                .Close()
                                Rs.Close()
                                Exit Sub
                            End If

                        Loop


                    End If
                    .Close()
                End With
                .MoveNext()
                ' Cancel is checked again after each driver; only the driver recordset is open at
                ' this point.
                If Cancel_Flag = True Then
                    Call Cancel_All()
                    Cancel_Download = True
                    Call hide_ani()
                    .Close()
                    Exit Sub
                End If

            Loop

            .Close()
        End With
        CloseOpenRecordsets(Rs2)
        Call hide_ani()
        DLMeter_MSG = ""
        Exit Sub
' Error 91 ends the sub; any other error is shown and execution resumes after the failing
' statement.
L3:
        SHOW_ERR(Err().Number, "I_EAccess:  " & Err().Description)
        If Err().Number = 91 Then
            Exit Sub
        End If
        Resume Next

    End Sub

    ''' <summary>
    ''' ha is the driver number, ca the controller address and Regs the region id; it fills gACL
    ''' with time schedules and gFG with floor-group strings for that controller only.
    ''' </summary>
    Sub Access_Ma(ha As Short, ca As Short, Regs As Short)

        On Error GoTo L0

        Dim Rs1 As Recordset
        Dim Rs2 As Recordset
        Dim Rs3 As Recordset
        Dim TMP_FLOOR_SQL As String = ""
        Dim floor_group As Short
        Dim TMP_FLOOR As String = ""
        Dim ACL, Holiday As Short
        Dim DeviceAdr As String = ""
        Dim Adr As String = ""
        Dim ACL_EXT As String = ""
        Dim Port As String = ""
        Dim Counters, R9 As Short
        Dim TSTR As String = ""

        DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31900) & " (" & ha & "." & ca & ")"

        If Do_Not_Show = 0 Then
            Call show_ani("filecopy")
        End If
        Dim R8 As Short
        Dim R1 As Short
        ' Each of the 500 level strings is reset to 64 tokens of " 000" (256 characters); gEACL
        ' gets a doubled, 128-token copy.
        For R8 = 1 To 500
            gACL(R8) = ""
            For R1 = 1 To 64
                gACL(R8) = gACL(R8) & " 000"
            Next R1

        Next R8
        For R8 = 1 To 500
            gEACL(R8) = gACL(R8) & gACL(R8)
        Next R8

        For R1 = 1 To 128
            gFG(R1) = ""
        Next R1
        Rs1 = New Recordset

        With Rs1
            .ActiveConnection = DB_Hardware
            .CursorType = CursorTypeEnum.adOpenForwardOnly
            .LockType = LockTypeEnum.adLockOptimistic
            .CursorLocation = CursorLocationEnum.adUseClient

            ' Rows come in acl_id order, and acl_id is the index into gACL, so a later row with
            ' the same acl_id overwrites earlier slots.
            .Open(TSQL("select * from ACL where region_id = " & Regs & " order by acl_id"))

            gbl_errnum = 0

            Do Until .EOF

                If db_err_proc() = True Then
                    Call hide_ani()
                    .Close()
                    Exit Sub
                End If

                ' Prefixing "0" makes a null or empty field evaluate to 0 instead of failing.
                TMP_FLOOR = Val("0" & .Fields("time_schedule").Value)
                DeviceAdr = Val("0" & .Fields("ACRG_ID").Value) & ""
                floor_group = Val("0" & .Fields("floor_group_id").Value) & ""
                Counters = Val("0" & .Fields("acl_id").Value)

                DLMeter_Val(Counters / Max_Access_Levels)

                ' A positive ACRG_ID means the addresses come from that ACRG group; otherwise the
                ' ACL row's own device_address is used.
                If Val(DeviceAdr) > 0 Then
                    Rs2 = New Recordset

                    With Rs2
                        .ActiveConnection = DB_Hardware
                        .CursorType = CursorTypeEnum.adOpenForwardOnly
                        .LockType = LockTypeEnum.adLockOptimistic
                        .CursorLocation = CursorLocationEnum.adUseClient

                        .Open(TSQL("select device_address from ACRG where ACRG_ID = " & Val(DeviceAdr) & " and region_id = " & Regs))

                        gbl_errnum = 0

                        Do Until .EOF

                            If db_err_proc() = True Then
                                Call hide_ani()
                                .Close()
                                Rs1.Close()
                                Exit Sub
                            End If


                            ' The address is split on dots: part one must equal ha and part two
                            ' ca; part three and the number after the first "R" pick the slot.
                            DeviceAdr = .Fields("device_address").Value
                            R8 = InStr(DeviceAdr, ".")
                            R9 = InStr(R8 + 1, DeviceAdr, ".")

                            If ha = Val(Left(DeviceAdr, R8 - 1)) Then
                                If ca = Val(Mid(DeviceAdr, R8 + 1, R9 - (R8 + 1))) Then

                                    R8 = InStr(R9 + 1, DeviceAdr, ".")
                                    ACL = Val(Mid(DeviceAdr, R9 + 1, R8 - (R9 + 1)))
                                    R8 = InStr(DeviceAdr, "R") + 1
                                    Holiday = Val(Mid(DeviceAdr, R8, 5))
                                    ' Slot index is 2 * part three + the R value; for "3.5.2.R1"
                                    ' that is 2*2+1 = 5, so a time schedule of 7 writes "007" at
                                    ' characters 18 to 20.
                                    Mid(gACL(Counters), ((2 * ACL + Holiday) * 4) - 2, 3) = Right("000" & TMP_FLOOR, 3)

                                End If
                            End If
                            .MoveNext()
                        Loop

                        .Close()
                    End With
                Else
                    ' Without an ACRG group, the same parsing is applied to the ACL row's own
                    ' address.
                    DeviceAdr = "" & .Fields("device_address").Value
                    If Len(DeviceAdr) > 0 Then
                        R8 = InStr(DeviceAdr, ".")
                        R9 = InStr(R8 + 1, DeviceAdr, ".")

                        If ha = Val(Left(DeviceAdr, R8 - 1)) Then
                            If ca = Val(Mid(DeviceAdr, R8 + 1, R9 - (R8 + 1))) Then

                                R8 = InStr(R9 + 1, DeviceAdr, ".")
                                ACL = Val(Mid(DeviceAdr, R9 + 1, R8 - (R9 + 1)))
                                R8 = InStr(DeviceAdr, "R") + 1
                                Holiday = Val(Mid(DeviceAdr, R8, 5))
                                DeviceAdr = "" & .Fields("floor_group_id").Value
                                ' A zero floor_group_id stores the time schedule in the slot;
                                ' otherwise the floor group id itself is stored there.
                                If Val("0" & DeviceAdr) = 0 Then
                                    Mid(gACL(Counters), ((2 * ACL + Holiday) * 4) - 2, 3) = Right("000" & TMP_FLOOR, 3)
                                Else
                                    Mid(gACL(Counters), ((2 * ACL + Holiday) * 4) - 2, 3) = Right("000" & DeviceAdr, 3)
                                End If

                            End If
                        End If

                    End If
                End If

                ' The floor string is rebuilt from 128 zero tokens each time, so a group shared by
                ' several ACL rows is written the same way each time.
                If floor_group > 0 Then
                    TMP_FLOOR_SQL = ""
                    For R8 = 1 To 128

                        TMP_FLOOR_SQL = TMP_FLOOR_SQL & " 000"

                    Next R8

                    Rs3 = New Recordset

                    With Rs3
                        .ActiveConnection = DB_Hardware
                        .CursorType = CursorTypeEnum.adOpenForwardOnly
                        .LockType = LockTypeEnum.adLockOptimistic
                        .CursorLocation = CursorLocationEnum.adUseClient

                        .Open(TSQL("select * from floor_groups where floor_group_id = " & floor_group & " and region_id = " & Regs))

                        gbl_errnum = 0

                        Do Until .EOF

                            If db_err_proc() = True Then
                                Call hide_ani()
                                .Close()
                                Rs1.Close()
                                Exit Sub
                            End If

                            TMP_FLOOR = Val("0" & .Fields("timeschedule").Value)
                            ' Val always returns a number, so DeviceAdr is never empty and the Len
                            ' test below is always met.
                            DeviceAdr = Val("0" & .Fields("floor_address").Value) & ""

                            If Len(DeviceAdr) > 0 Or .Fields("device_address").Value <> "" Then

                                ' Floor address 0 is mapped to slot 1.
                                If DeviceAdr = 0 Then
                                    DeviceAdr = 1
                                End If

                                ' The floor's time schedule goes into the same slot both in this
                                ' level's gEACL entry and in the group string.
                                Mid(gEACL(Counters), (DeviceAdr * 4) - 2, 3) = Right("000" & TMP_FLOOR, 3)
                                Mid(TMP_FLOOR_SQL, (DeviceAdr * 4) - 2, 3) = Right("000" & TMP_FLOOR, 3)
                            End If

                            .MoveNext()

                        Loop


                        .Close()
                    End With
                    ' gFG is indexed by floor_group_id, and I_EAccess writes each non-empty entry
                    ' as a 502 line.
                    gFG(floor_group) = TMP_FLOOR_SQL

                End If
                .MoveNext()

            Loop

            .Close()
        End With
        Call hide_ani()

        Exit Sub

' Error 91 also hides the animation before exiting; other errors resume at the next statement.
L0:
        SHOW_ERR(Err().Number, Err().Description)
        If Err().Number = 91 Then
            Call hide_ani()
            Exit Sub
        Else
            Resume Next
        End If


    End Sub


End Class
