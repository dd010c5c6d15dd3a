' Builds, for each polled controller of type 12000 or 16000, a text command file listing its
' trigger table, and places it in that controller's driver Commands folder. Controller rows come
' from DB_Hardware. For each controller, its triggers are read in trigger_id order and written to
' a local temp file: first 1001 default "117" lines, then one or more lines per recognised
' event_id. The temp file is then copied to RemotePath\Drivers\<driver>\Commands and deleted.
' Progress (DLMeter_MSG, DLMeter_Val), cancellation (Cancel_Flag, Cancel_Download) and temp naming
' (ComputerName, RandNum) use state kept outside this method.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports ChilkatDotNet45
Imports Newtonsoft.Json
Imports System
Imports System.Linq
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Partial Public Class LibFunctions

#Region "Triggers"
    ''' <summary>
    ''' SCP_ADR is either "I", meaning every polled 12000/16000 controller, or one controller
    ''' address; the parameter is then overwritten with each controller row's address inside the
    ''' loop.
    ''' </summary>
    Public Sub I_Triggers(ByVal SCP_ADR As String)
        ' Any run-time error jumps to L134, which reports it and resumes at the following
        ' statement, so a failing step does not end the run.
        On Error GoTo L134
        Dim dl_com As String = ""
        Dim FNum As Short
        Dim timsch As Short
        Dim SLin As Short
        Dim TGN As Short
        Dim rs1 As ADODB.Recordset
        Dim Trigger As Double
        Dim MCS As Short
        ' ControllerID is reused as a loop counter, as a character position while parsing Source,
        ' and as the point number used to build PN.
        Dim ControllerID As Short
        ' PN first holds the dot position in the controller address, then the computed point value
        ' written into trigger lines.
        Dim PN As Short
        ' SrcVal holds the position of the third dot in Source, not a value.
        Dim SrcVal As Short
        Dim SelAdr As Short
        Dim STKNum As Short
        Dim PropNum As String = ""
        Dim DSRCFN As String = ""
        Dim DSRCCC As String = ""
        Dim rscheck As ADODB.Recordset
        Dim SrcNum As String = ""
        Dim CMDValue As String = ""
        Dim DLMAXLin As Single
        Dim Index As Short
        Dim Udata As Short
        Dim UDNam As String = ""
        Dim rsrex As Recordset
        Dim REXSourceID As String = ""
        DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31915)
        ' The animation is shown only when Do_Not_Show is 0; hide_ani is called on every exit path
        ' below.
        If Do_Not_Show = 0 Then
            Call show_ani("filecopy")
        End If

        ' A client-side cursor with optimistic locking; every recordset in this method is opened
        ' with these same settings.
        rs1 = New ADODB.Recordset
        rs1.ActiveConnection = DB_Hardware
        rs1.CursorType = 0 ' CursorTypeEnum.adOpenForwardOnly
        rs1.LockType = 3 'adLockOptimistic
        rs1.CursorLocation = 3 'adUseClient
        If SCP_ADR = "I" Then
            ' With "I", every polled controller of either type is processed; otherwise the extra
            ' address filter narrows it to one row, with single quotes doubled so the value stays
            ' inside the SQL literal.
            rs1.Open(TSQL("select * from controllers where poll = 1 and (controller_type = '12000' or controller_type = '16000')"), Missing.Value)
        Else
            rs1.Open(TSQL("select * from controllers where poll = 1 and (controller_type = '12000' or controller_type = '16000') and address = '" & Microsoft.VisualBasic.Replace(SCP_ADR, "'", "''") & "'"), Missing.Value)
        End If
        ' gbl_errnum is reset before each loop that polls db_err_proc; when db_err_proc returns
        ' true, the method closes what it opened and leaves.
        gbl_errnum = 0
        Do While Not rs1.EOF
            ' Closes the trigger recordset left open by the previous controller before a new one
            ' is built.
            If Not rsrex Is Nothing Then rsrex.Close()
            If db_err_proc() = True Then
                rs1.Close()
                Call hide_ani()
                Exit Sub
            End If
            TGN = 1
            ' The address is split at its first dot: the text to the left becomes MCS (the
            ' driver_id and the Drivers subfolder), and up to four characters after it become
            ' SelAdr; "3.12" gives MCS 3 and SelAdr 12.
            SCP_ADR = rs1.Fields("address").Value
            PN = InStr(SCP_ADR, ".")
            MCS = Val(Microsoft.VisualBasic.Left(SCP_ADR, PN - 1))
            SelAdr = Val(Microsoft.VisualBasic.Mid(SCP_ADR, PN + 1, 4))
            rsrex = New ADODB.Recordset
            rsrex.ActiveConnection = DB_Hardware
            rsrex.CursorType = 0 ' CursorTypeEnum.adOpenForwardOnly
            rsrex.LockType = 3 'adLockOptimistic
            rsrex.CursorLocation = 3 'adUseClient
            rsrex.Open(TSQL("select * from drivers WHERE driver_id = " & CStr(MCS)), Missing.Value)
            ' Destination folder for the finished file; the Commands subfolder is added at copy
            ' time.
            DSRCFN = RemotePath & "\Drivers\" & MCS
            DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31915) & " (" & MCS & "." & SelAdr & ")"
            FNum = FreeFile()
            ' Lines go first to a local temp file named from ComputerName, SelAdr and RandNum; the
            ' same name is rebuilt wherever the file is deleted or copied.
            FileOpen(FNum, LocalPath & "\" & ComputerName & "trg_" & SelAdr & "_" & RandNum & ".tmp", OpenMode.Output)

            rsrex.Close()
            rsrex = New ADODB.Recordset
            rsrex.ActiveConnection = DB_Hardware
            rsrex.CursorType = 0 ' CursorTypeEnum.adOpenForwardOnly
            rsrex.LockType = 3 'adLockOptimistic
            rsrex.CursorLocation = 3 'adUseClient
            rsrex.Open(TSQL("SELECT * FROM triggers WHERE controller_address = '" & Microsoft.VisualBasic.Replace(SCP_ADR, "'", "''") & "' order by trigger_id"), Missing.Value)

            ' MoveLast then MoveFirst on the client cursor fills RecordCount, and DLMAXLin becomes
            ' the divisor for the progress meter.
            rsrex.MoveLast()
            DLMAXLin = rsrex.RecordCount
            rsrex.MoveFirst()
            ' Slots 0 through 1000 are written first as default lines with trigger value 0 and -1
            ' fillers; lines for configured triggers follow and use slot numbers trigger_id, 900 +
            ' trigger_id or 950 + trigger_id.
            For ControllerID = 0 To 1000
                Trigger = 0
                dl_com = "117 " & Trigger & " " & SelAdr & " " & ControllerID & " 0 0 -1 -1 -1 -1 -1 -1 -1 -1 -1 -1 -1 -1 -1"
                PrintLine(FNum, dl_com)
            Next ControllerID

            ' The trigger loop runs only when the controller has trigger rows; otherwise the file
            ' holds just the 1001 default lines.
            If DLMAXLin > 0 Then
                gbl_errnum = 0
                Do While Not rsrex.EOF
                    ' On a database error, the partial temp file is closed and deleted without
                    ' being copied.
                    If db_err_proc() = True Then
                        rsrex.Close()
                        rs1.Close()
                        FileClose(FNum)
                        Kill(LocalPath & "\" & ComputerName & "trg_" & SelAdr & "_" & RandNum & ".tmp")
                        Call hide_ani()
                        Exit Sub
                    End If
                    ' Prefixing "0" makes a null or empty time_schedule evaluate to 0; macro_id
                    ' gets the same treatment before it goes through Check_Macro with this
                    ' controller's MCS and SelAdr.
                    timsch = CShort(Val("0" & rsrex.Fields("time_schedule").Value))
                    REXSourceID = rsrex.Fields("event_id").Value
                    SLin = rsrex.Fields("trigger_id").Value
                    Dim macro_id As Short = Check_Macro(MCS, SelAdr, CShort(Val("0" & rsrex.Fields("macro_id").Value)))
                    CMDValue = ""
                    ' tvar1 to tvar4 become four space-separated values, with an empty or null
                    ' field written as 0; tvar1 = 5 with the rest empty gives "5 0 0 0" after
                    ' LTrim.
                    For ControllerID = 0 To 3
                        UDNam = "" & rsrex.Fields("tvar" & ControllerID + 1).Value
                        If UDNam = "" Then
                            CMDValue = CMDValue & " 0"
                        Else
                            CMDValue = CMDValue & " " & UDNam
                        End If
                    Next ControllerID
                    CMDValue = LTrim(CMDValue)
                    ' Source is parsed only when it contains a dot; with no dot (such as "-1"),
                    ' STKNum and PN keep values left by earlier triggers or by the address split,
                    ' and the "-1" checks further down set PN explicitly.
                    SrcNum = rsrex.Fields("Source").Value
                    SrcVal = 0
                    ControllerID = 0
                    ControllerID = InStr(SrcNum, ".")
                    If ControllerID > 0 Then

                        ' ControllerID and SrcVal temporarily hold the positions of the second and
                        ' third dots.
                        ControllerID = InStr(ControllerID + 1, SrcNum, ".")
                        SrcVal = InStr(ControllerID + 1, SrcNum, ".")

                        ' A source with only two dots gets ".0" appended so that a third dot
                        ' exists and the segment after the second dot can be cut the same way.
                        If SrcVal = 0 Then
                            SrcNum = SrcNum & ".0"
                            ControllerID = InStr(SrcNum, ".")
                            ControllerID = InStr(ControllerID + 1, SrcNum, ".")
                            SrcVal = InStr(ControllerID + 1, SrcNum, ".")
                        End If
                        ' STKNum is the numeric value of the text between the second and third
                        ' dots, and Val stops at the first non-digit; "12.3.1R2" becomes
                        ' "12.3.1R2.0", the segment is "1R2", and STKNum is 1.
                        STKNum = Val(Microsoft.VisualBasic.Mid(SrcNum, ControllerID + 1, SrcVal - (ControllerID + 1)))
                        ' The first letter of event_id chooses which letter in Source precedes the
                        ' point number; R and U both read the digits after "R", so the example
                        ' gives ControllerID = Val("2.0") = 2.
                        Select Case Left(REXSourceID, 1)
                            Case "R", "U"
                                ControllerID = Val(Microsoft.VisualBasic.Mid(SrcNum, InStr(SrcNum, "R") + 1, 4))
                            Case "I"
                                ControllerID = Val(Microsoft.VisualBasic.Mid(SrcNum, InStr(SrcNum, "I") + 1, 4))
                                ' For these four events, the point number is replaced. The Source
                                ' text before "I" plus "R%" finds matching devices through LIKE.
                                ' The device whose door_contact_address equals the number after
                                ' "I" supplies ControllerID from the last character of its
                                ' address; no match gives 1.
                                If REXSourceID = "IO008" Or REXSourceID = "IO009" Or REXSourceID = "IO011" Or REXSourceID = "IO012" Then
                                    ControllerID = InStr(SrcNum, "I")
                                    DSRCCC = Microsoft.VisualBasic.Left(SrcNum, ControllerID - 1) & "R%"
                                    rscheck = New ADODB.Recordset
                                    rscheck.ActiveConnection = DB_Hardware
                                    rscheck.CursorType = 0 ' CursorTypeEnum.adOpenForwardOnly
                                    rscheck.LockType = 3 'adLockOptimistic
                                    rscheck.CursorLocation = 3 'adUseClient
                                    rscheck.Open(TSQL("select [address],[door_contact_address] from devices where address like '" & Microsoft.VisualBasic.Replace(DSRCCC, "'", "''") & "'"), Missing.Value)
                                    gbl_errnum = 0
                                    Do While Not rscheck.EOF
                                        If db_err_proc() = True Then
                                            rscheck.Close()
                                            rsrex.Close()
                                            rs1.Close()
                                            FileClose(FNum)
                                            Kill(LocalPath & "\" & ComputerName & "trg_" & SelAdr & "_" & RandNum & ".tmp")
                                            Call hide_ani()
                                            Exit Sub
                                        End If
                                        If Val(Microsoft.VisualBasic.Mid(SrcNum, ControllerID + 1)) = rscheck.Fields("door_contact_address").Value Then Exit Do
                                        rscheck.MoveNext()
                                    Loop
                                    If rscheck.EOF Then
                                        ControllerID = 1
                                    Else
                                        ControllerID = CShort(Microsoft.VisualBasic.Right(rscheck.Fields("address").Value, 1))
                                    End If
                                    rscheck.Close()
                                ElseIf REXSourceID = "IO010" Then
                                    ControllerID = InStr(SrcNum, "I")
                                    DSRCCC = Microsoft.VisualBasic.Left(SrcNum, ControllerID - 1) & "R%"
                                    rscheck = New ADODB.Recordset
                                    rscheck.ActiveConnection = DB_Hardware
                                    rscheck.CursorType = 0 ' CursorTypeEnum.adOpenForwardOnly
                                    rscheck.LockType = 3 'adLockOptimistic
                                    rscheck.CursorLocation = 3 'adUseClient
                                    rscheck.Open(TSQL("select [address],[rex1_address],[rex2_address] from devices where address like '" & Microsoft.VisualBasic.Replace(DSRCCC, "'", "''") & "'"), Missing.Value)
                                    If rscheck.EOF = False Then
                                        If Val(Microsoft.VisualBasic.Mid(SrcNum, ControllerID + 1)) = rscheck.Fields("REX1_address").Value Then
                                            ControllerID = CShort(Microsoft.VisualBasic.Right(rscheck.Fields("address").Value, 1))
                                        ElseIf Val(Microsoft.VisualBasic.Mid(SrcNum, ControllerID + 1)) = rscheck.Fields("REX2_address").Value Then
                                            ControllerID = CShort(Microsoft.VisualBasic.Right(rscheck.Fields("address").Value, 1))
                                        Else
                                            rscheck.MoveNext()
                                            If rscheck.EOF = False AndAlso Val(Microsoft.VisualBasic.Mid(SrcNum, ControllerID + 1)) = rscheck.Fields("REX1_address").Value Then
                                                ControllerID = CShort(Microsoft.VisualBasic.Right(rscheck.Fields("address").Value, 1))
                                            Else
                                                ControllerID = 1
                                            End If
                                        End If
                                    End If

                                    rscheck.Close()
                                End If
                                'IO001,IO002,IO010,IO011,IO003-007,IO043,IO044,IO012,IO050,
                            Case "O"
                                ' Output events read the digits after "O" as the point number.
                                ControllerID = Val(Microsoft.VisualBasic.Mid(SrcNum, InStr(SrcNum, "O") + 1, 4))
                        End Select
                        ' PN combines the stack segment and the point number; with the example
                        ' above, 1 * 2 + 2 - 1 = 3.
                        PN = STKNum * 2 + ControllerID - 1
                    End If
                    ' A null or empty property is written as 0.
                    PropNum = "" & rsrex.Fields("property").Value
                    If PropNum = "" Then
                        PropNum = "0"
                    End If
                    ' Trigger is 0 here, so every trigger line starts with "117 0".
                    Trigger = 0
                    ' Each recognised event_id builds the tail of a 117 line in dl_com; the shared
                    ' prefix with SelAdr, slot and macro id is added after the Select, and event
                    ' IDs not listed produce no line.
                    Select Case REXSourceID
                        Case "MC001"
                            dl_com = " 10 " & SelAdr & " 255 -1 " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "PO010"
                            dl_com = " 2 0 7 8 " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "PO011"
                            dl_com = " 2 0 7 16 " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "PO020"
                            dl_com = " 2 1 7 8 " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "PO021"
                            dl_com = " 2 1 7 16 " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "DO299"
                            dl_com = " 5 " & STKNum & " 7 1 " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "DO399"
                            dl_com = " 6 " & STKNum & " 7 1 " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "OO003"
                            dl_com = " 9 " & PN & " 13 " & CDbl(&H1F8) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "OO004"
                            dl_com = " 9 " & PN & " 13 " & CDbl(&H4) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "AZ003"
                            dl_com = " 20 " & PN & " 15 " & CDbl(&H4) & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "AZ004"
                            dl_com = " 20 " & PN & " 15 " & CDbl(&H8) & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "AZ005"
                            dl_com = " 20 " & PN & " 15 " & CDbl(&H10) & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "AZ006"
                            dl_com = " 20 " & PN & " 15 " & CDbl(&H20) & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "RO001", "RO002"
                            ' A source of exactly "-1" has no dot and sets PN to -1 in place of a
                            ' parsed value; the other RO cases and UC001 repeat this check.
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            ' RO001 and RO002 produce two lines: this one is written at once at
                            ' slot 950 + trigger_id, and the next goes through the shared prefix
                            ' at slot trigger_id.
                            dl_com = " 9 " & PN & " 5 " & &H184 & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                            dl_com = "117 " & Trigger & " " & SelAdr & " " & 950 + SLin & " 2 " & macro_id & dl_com
                            PrintLine(FNum, dl_com)
                            dl_com = " 9 " & PN & " 6 " & 2112896 & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                        Case "RO003", "RO004"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 6 " & CDbl(&H4000) & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                        Case "RO005", "RO006"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 6 " & CDbl(&H10) & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                        Case "RO007", "RO008"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 5 " & CDbl(&H2) & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                        Case "RO009", "RO010"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 5 " & CDbl(&H20) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RO011", "RO012"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 5 " & CDbl(&H18) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RO013", "RO014"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 6 " & CDbl(&H40) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RO015", "RO016"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 5 " & CDbl(&H40) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RO026"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 6 " & CDbl(&H2) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RO042", "RO043"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 6 " & CDbl(&H200) & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                        Case "RO020", "RO021"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 5 " & CDbl(&H4) & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                        Case "RO022", "RO023"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 6 " & CDbl(&H1000) & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                        Case "RO024", "RO025"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 6 " & CDbl(&H2000) & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                        Case "RO044", "RO045"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 6 " & CDbl(&H400) & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                        Case "RO046", "RO047"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 6 " & CDbl(&H800) & " " & timsch & " " & CMDValue & " 0 " & PropNum & " -1 -1"
                        Case "RO034", "RO035"
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            dl_com = " 9 " & PN & " 6 " & CDbl(&H10000) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RO100" 'Flash LED
                            If SrcNum = "-1" Then
                                PN = CShort(SrcNum)
                            End If
                            ' RO100 produces three lines: slots 900 + trigger_id and 950 +
                            ' trigger_id are written here, and the last one goes out at slot
                            ' trigger_id after the Select.
                            dl_com = " 9 " & PN & " 3 " & &H2 & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                            dl_com = "117 " & Trigger & " " & SelAdr & " " & 900 + SLin & " 2 " & macro_id & dl_com
                            PrintLine(FNum, dl_com)
                            dl_com = " 9 " & PN & " 6 " & 14664318 & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                            dl_com = "117 " & Trigger & " " & SelAdr & " " & 950 + SLin & " 2 " & macro_id & dl_com
                            PrintLine(FNum, dl_com)
                            dl_com = " 9 " & PN & " 5 " & &H27A & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "IO008"
                            dl_com = " 11 " & PN & " 9 " & CDbl(&H10) & " " & timsch & " " & CMDValue & " 4 -1 -1 -1"
                        Case "IO009"
                            dl_com = " 11 " & PN & " 9 " & CDbl(&H10) & " " & timsch & " " & CMDValue & " 1 -1 -1 -1"
                        Case "IO011"
                            dl_com = " 11 " & PN & " 9 " & CDbl(&H8) & " " & timsch & " " & CMDValue & " 5 -1 -1 -1"
                        Case "IO012"
                            dl_com = " 11 " & PN & " 9 " & CDbl(&H8) & " " & timsch & " " & CMDValue & " 6 -1 -1 -1"
                        Case "IO001", "IO043"
                            ' These input and output events address the point as STKNum * 16 +
                            ' ControllerID rather than PN; STKNum 1 and point 2 give 18.
                            dl_com = " 7 " & STKNum * 16 + ControllerID & " 7 8 " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "IO002", "IO044"
                            dl_com = " 7 " & STKNum * 16 + ControllerID & " 7 16 " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "IO003", "IO004", "IO005", "IO006", "IO007"
                            dl_com = " 7 " & STKNum * 16 + ControllerID & " 7 " & 32 & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "IO010"
                            dl_com = " 9 " & PN & " 8 " & &HE & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "II003"
                            dl_com = " 7 " & STKNum * 16 + ControllerID & " 7 " & CDbl(&HC0) & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "IO050"
                            dl_com = " 13 " & PN & " 8 " & &H7E & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "OO001"
                            dl_com = " 8 " & STKNum * 16 + ControllerID & " 7 " & CDbl(8) & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "OO002"
                            dl_com = " 8 " & STKNum * 16 + ControllerID & " 7 " & CDbl(16) & " " & timsch & " " & CMDValue & " -1 -1 -1 -1"
                        Case "RI001"
                            dl_com = " 9 " & PN & " 13 " & 2 & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RI002"
                            dl_com = " 9 " & PN & " 13 " & CDbl(4) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RI003"
                            dl_com = " 9 " & PN & " 13 " & CDbl(8) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RI004"
                            dl_com = " 9 " & PN & " 13 " & CDbl(16) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RI005"
                            dl_com = " 9 " & PN & " 13 " & CDbl(32) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RI006"
                            dl_com = " 9 " & PN & " 13 " & CDbl(64) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RI007"
                            dl_com = " 9 " & PN & " 13 " & CDbl(128) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "RI008"
                            dl_com = " 9 " & PN & " 13 " & CDbl(256) & " " & timsch & " " & CMDValue & " 2 -1 -1 -1"
                        Case "TS002"
                            ' TS001 and TS002 put the raw Source value into the line, write the
                            ' full 117 line and a following 314 line themselves, then clear dl_com
                            ' so nothing more is written for this trigger.
                            dl_com = " 15 " & rsrex.Fields("source").Value & " 12 4 " & timsch & " " & CMDValue & " 0 0 0 0"
                            dl_com = "117 " & Trigger & " " & SelAdr & " " & SLin & " 2 " & macro_id & dl_com
                            PrintLine(FNum, dl_com)
                            PrintLine(FNum, "314 " & SelAdr & " " & rsrex.Fields("source").Value & " 6")
                            dl_com = ""
                        Case "TS001"
                            dl_com = " 15 " & rsrex.Fields("source").Value & " 12 2 " & timsch & " " & CMDValue & " 0 0 0 0"
                            dl_com = "117 " & Trigger & " " & SelAdr & " " & SLin & " 2 " & macro_id & dl_com
                            PrintLine(FNum, dl_com)
                            PrintLine(FNum, "314 " & SelAdr & " " & rsrex.Fields("source").Value & " 6")
                            dl_com = ""
                        Case "UC001"
                            Dim CCS1 As String = ""
                            Dim Rtn() As Short
                            ReDim Rtn(8)
                            ' The property is padded with F to eight characters; each character
                            ' becomes a nibble (F gives 15, others go through Val), and pairs are
                            ' packed high nibble first.
                            CCS1 = Microsoft.VisualBasic.Left("" & rsrex.Fields("property").Value & "FFFFFFFFF", 8)
                            For Index = 1 To 8
                                Dim ton As Short
                                Dim tgt As Short
                                If Microsoft.VisualBasic.Mid(CCS1, Index, 1) = "F" Then ton = 15 Else ton = Val(Microsoft.VisualBasic.Mid(CCS1, Index, 1))
                                ' Udata carries the high nibble from an odd position to the even
                                ' position that follows it, where the packed value lands in Rtn.
                                If Index Mod 2 = 0 Then
                                    tgt = ton
                                    Rtn(Index) = Udata + tgt
                                Else
                                    Udata = 16 * ton
                                End If
                            Next
                            CCS1 = ""
                            ' Only Rtn(2), Rtn(4), Rtn(6) and Rtn(8) carry values; property "12"
                            ' pads to "12FFFFFF" and yields " 18 255 255 255".
                            For Index = 2 To 8 Step 2
                                CCS1 = CCS1 & " " & Rtn(Index)
                            Next
                            If SrcNum = "-1" Then PN = CShort(SrcNum)
                            dl_com = " 9 " & PN & " 11 2 " & timsch & " " & CMDValue & " " & CCS1
                        Case Else
                            dl_com = ""
                    End Select
                    ' The shared prefix is 117, trigger 0, SelAdr, the trigger_id slot, 2 and the
                    ' checked macro id.
                    If dl_com <> "" Then
                        dl_com = "117 " & Trigger & " " & SelAdr & " " & SLin & " 2 " & macro_id & dl_com
                    End If
                    ' TGN counts triggers from 1; once it passes 1000, the loop ends before that
                    ' trigger's shared line is written, though lines printed inside the Select for
                    ' it remain.
                    If TGN > 1000 Then Exit Do 'note 1000 limit
                    ' Progress is the fraction of trigger rows handled; TGN 25 of 100 rows gives
                    ' 0.25.
                    DLMeter_Val(TGN / DLMAXLin)
                    If dl_com <> "" Then PrintLine(FNum, dl_com)
                    rsrex.MoveNext()
                    ' On cancel, Cancel_All runs, Cancel_Download is set, and the partial temp
                    ' file is deleted without being copied.
                    If Cancel_Flag = True Then
                        Call Cancel_All()
                        Cancel_Download = True
                        rsrex.Close()
                        rs1.Close()
                        FileClose(FNum)
                        Kill(LocalPath & "\" & ComputerName & "trg_" & SelAdr & "_" & RandNum & ".tmp")
                        Call hide_ani()
                        Exit Sub
                    End If
                    TGN = TGN + 1 ' Increment relay number
                Loop
            End If
            ' The temp file is closed before copying so that all written lines are in it.
            FileClose(FNum)
            ' The target name joins lastmod(), ComputerName, SelAdr padded to three digits, "_D."
            ' and the same three digits; SelAdr 7 ends in "007_D.007".
            FileCopy(LocalPath & "\" & ComputerName & "trg_" & SelAdr & "_" & RandNum & ".tmp", DSRCFN & "\Commands\" & lastmod() & ComputerName & Microsoft.VisualBasic.Right("000" & SelAdr, 3) & "_D." & Microsoft.VisualBasic.Right("000" & SelAdr, 3))
            ' The local temp file is removed after the copy.
            Kill(LocalPath & "\" & ComputerName & "trg_" & SelAdr & "_" & RandNum & ".tmp")
            rs1.MoveNext()
            ' A cancel seen between controllers stops before the next controller's file is
            ' started; files already copied stay in place.
            If Cancel_Flag = True Then
                Call Cancel_All()
                Cancel_Download = True
                rsrex.Close()
                rs1.Close()
                Call hide_ani()
                Exit Sub
            End If
            ' Yields to pending events between controllers.
            IS2Props_DoEvents()
        Loop
        ' Normal completion clears the progress message and closes both recordsets.
        Call hide_ani()
        DLMeter_MSG = ""
        rs1.Close()
        rsrex.Close()
        Call hide_ani()
        Exit Sub
' Reports the error through SHOW_ERR and continues at the statement after the one that failed.
L134:
        Call SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub
#End Region

End Class
