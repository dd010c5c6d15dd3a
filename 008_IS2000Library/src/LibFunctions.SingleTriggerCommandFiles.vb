' Builds a command file for one trigger on one controller and places it in that controller's
' driver folder. SCP_ADR is split into X1 and Y, and each matching controllers row gets one pass
' of the outer loop. In each pass, the triggers rows for that address and tid are turned into
' space-separated text lines, one layout per event_id code, and written to a temporary file under
' LocalPath. That file is then copied into RemotePath\Drivers\<X1>\Commands and deleted. Progress
' goes through DLMeter_MSG and DLMeter_Val, and the shared Cancel_Flag and db_err_proc both stop
' the work early, after which hide_ani is called.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Convert
Partial Public Class LibFunctions

    ''' <summary>
    ''' SCP_ADR is read as two numbers around its first dot, and tid is written into each line and
    ''' selects the trigger rows. X2, CNT, PORT and DES_CON_ADR are reused across rows, so a row
    ''' that does not set them carries the previous row's values.
    ''' </summary>
    Public Sub Is_Triggers(ByVal SCP_ADR As String, ByVal tid As Short)
        ' Any runtime error is passed to SHOW_ERR, and execution then goes on with the statement
        ' after the one that failed, so later steps run with whatever values were already set.
        On Error GoTo PROC_ERR


        Dim DB_rstData2 As Recordset
        Dim DB_rstData3 As Recordset
        Dim DB_rstData4 As Recordset
        Dim INSTR1 As String = ""
        Dim INSQ As String = ""
        Dim FILENAME As String = ""
        Dim PORT As Short
        Dim CHAN As Short
        Dim ACCESS_LEVEL As Short
        Dim DES_DB_ID As Double
        Dim FILE_DATE As Double
        Dim TR_SOURCE As String = ""
        Dim DEV_RX1 As String = ""
        Dim FR As Short
        Dim CMA As Short
        Dim X1 As Short
        Dim X2 As Short
        Dim Y As Short
        Dim DELAY As Short
        Dim CNT As Short
        Dim FX As Short
        Dim VS As String = ""
        Dim TR_MID As String = ""
        Dim TR_MONITOR As String = ""
        Dim DRIVER As String = ""
        Dim END_FILE As Short
        Dim CMI As Short
        Dim MAC As Short
        Dim B1 As Short
        Dim DES_CON_ADR As String = ""
        Dim BufferString As String = ""
        Dim PRCCNT As Short
        Dim RecordCount As Single
        Dim TimerBU As String = ""
        ' DEALT WITH IN TRIGGERS
        X2 = InStr(SCP_ADR, ".")
        ' For "3.12", X2 is 2, X1 is Val("03") = 3 and Y is Val("012") = 12. With no dot, Left
        ' gets a length of -1 and raises an error, which the handler reports before going on with
        ' X1 still 0.
        X1 = Val("0" & Left(SCP_ADR, X2 - 1))
        Y = Val("0" & Mid(SCP_ADR, X2 + 1))
        DLMeter_MSG = Resource_Str(31991) + " " + Resource_Str(31915) + " (" & X1 & "." & Y & ")"

        DB_rstData2 = New ADODB.Recordset
        DB_rstData2.ActiveConnection = DB_Hardware
        DB_rstData2.CursorType = CursorTypeEnum.adOpenForwardOnly
        DB_rstData2.LockType = LockTypeEnum.adLockOptimistic
        DB_rstData2.CursorLocation = CursorLocationEnum.adUseClient
        ' The address is rebuilt from the parsed numbers, so "03.012" is looked up as "3.12". Only
        ' the number of matching rows matters: each one writes and copies a file.
        DB_rstData2.Open(TSQL("select * from controllers where address = '" & X1 & "." & Y & "'"))
        ' gbl_errnum is cleared so that db_err_proc, checked at the top of each pass, reacts only
        ' to errors after this point.
        gbl_errnum = 0
        Do Until DB_rstData2.EOF
            If db_err_proc() Then
                hide_ani()
                Exit Sub
            End If


            ' PRCCNT counts the trigger rows handled for the progress bar and starts again for
            ' each controller row.
            PRCCNT = 0
            DB_rstData4 = New ADODB.Recordset
            DB_rstData4.ActiveConnection = DB_Hardware
            DB_rstData4.CursorType = CursorTypeEnum.adOpenForwardOnly
            DB_rstData4.LockType = LockTypeEnum.adLockOptimistic
            DB_rstData4.CursorLocation = CursorLocationEnum.adUseClient
            DB_rstData4.Open(TSQL("select * from drivers WHERE driver_id = " & X1))
            ' The file is copied into the Commands subfolder of this driver folder, named after
            ' X1.
            FILENAME = RemotePath & "\Drivers\" & X1

            DLMeter_MSG = Resource_Str(31991) + " " + Resource_Str(31915) + " (" & X1 & "." & Y & ")"
            RecordCount = 0
            DB_rstData4 = New ADODB.Recordset
            DB_rstData4.ActiveConnection = DB_Hardware
            DB_rstData4.CursorType = CursorTypeEnum.adOpenForwardOnly
            DB_rstData4.LockType = LockTypeEnum.adLockOptimistic
            DB_rstData4.CursorLocation = CursorLocationEnum.adUseClient
            ' These are the trigger rows whose lines go into this file. Their count decides
            ' between the per-row loop and the single placeholder line below.
            DB_rstData4.Open(TSQL("SELECT * FROM triggers WHERE controller_address = '" & X1 & "." & Y & "' and trigger_id = " & tid))
            ' The method moves to the last row and back to the first, so RecordCount is read
            ' before the loop starts at the first row.
            If Not DB_rstData4.EOF Then
                DB_rstData4.MoveLast()
                RecordCount = DB_rstData4.RecordCount
                DB_rstData4.MoveFirst()
            End If
            FX = FreeFile()
            ' Timer's decimal point becomes "_", so 45296.25 gives "45296_25" and the temp name is
            ' LocalPath\<ComputerName>trg45296_25<RandNum>.tmp, with one dot only before the
            ' extension.
            TimerBU = Convert.ToString(Timer)
            TimerBU = Replace(TimerBU, ".", "_")
            ' MacroID is taken once from the first trigger row and used for every line in this
            ' file; with no trigger row it is 0.
            Dim MacroID As Short = If(DB_rstData4.EOF, 0, Check_Macro(X1, Y, Val("0" & DB_rstData4.Fields("macro_id").Value)))
            ' Output mode creates the temp file, or empties an existing one of the same name,
            ' before any line is written.
            FileOpen(FX, LocalPath & "\" & ComputerName & "trg" & TimerBU & RandNum & ".tmp", OpenMode.Output)
            If RecordCount > 0 Then
                gbl_errnum = 0
                Do Until DB_rstData4.EOF
                    ' On a database error the temp file is closed and deleted before leaving, so
                    ' nothing partly written is copied to Commands.
                    If db_err_proc() Then
                        FileClose(FX)
                        Kill(LocalPath & "\" & ComputerName & "trg" & TimerBU & RandNum & ".tmp")
                        hide_ani()
                        Exit Sub
                    End If
                    ' An empty time_schedule reads as 0 because of the "0" prefix.
                    FR = Val("0" & DB_rstData4.Fields("time_schedule").Value)
                    ' The first letter of this code picks how X2 is found from Source. The full
                    ' code picks the line layout in the Select below.
                    DEV_RX1 = DB_rstData4.Fields("event_id").Value.ToString
                    VS = ""
                    ' X2 serves here only as a loop counter. Blank tvar1 to tvar4 become 0, so
                    ' values 5, empty, 7, 1 build " 5 0 7 1", which LTrim turns into "5 0 7 1".
                    For X2 = 0 To 3
                        TR_MID = "" & DB_rstData4.Fields("tvar" & X2 + 1).Value
                        If TR_MID = "" Then
                            VS = VS & " 0"
                        Else
                            VS = VS & " " & TR_MID
                        End If
                    Next X2
                    VS = LTrim(VS)
                    TR_SOURCE = "" & DB_rstData4.Fields("Source").Value
                    X2 = 0
                    B1 = 0
                    ' PORT is the text between the second and third dots of Source. In "3.12.2.R1"
                    ' the dots are at 2, 5 and 7, so PORT is Mid(6, 1) = 2.
                    X2 = InStr(TR_SOURCE, ".")
                    ' When Source has no dot, PORT and CNT keep their earlier values and X2 stays
                    ' 0.
                    If X2 > 0 Then
                        X2 = InStr(X2 + 1, TR_SOURCE, ".")
                        B1 = InStr(X2 + 1, TR_SOURCE, ".")
                        PORT = Val(Mid$(TR_SOURCE, X2 + 1, B1 - (X2 + 1)))
                        Select Case VB.Left(DEV_RX1, 1)
                            Case "R", "U"
                                ' "U" codes are also read after the first "R". For "3.12.2.R1"
                                ' that gives X2 = 1.
                                X2 = Val(Mid$(TR_SOURCE, InStr(TR_SOURCE, "R") + 1, 4)) 'list scanner port

                            Case "I"
                                X2 = Val(Microsoft.VisualBasic.Mid$(TR_SOURCE, InStr(TR_SOURCE, "I") + 1, 4))
                                ' For these four codes, X2 becomes the last character of the
                                ' address of the matching device. The devices searched are those
                                ' whose address starts with the part of Source before "I" and then
                                ' "R". The match is the row whose door_contact_address equals the
                                ' number after "I". If no row matches, X2 is 1.
                                If DEV_RX1 = "IO008" Or DEV_RX1 = "IO009" Or DEV_RX1 = "IO011" Or DEV_RX1 = "IO012" Then
                                    X2 = InStr(TR_SOURCE, "I")
                                    BufferString = VB.Left(TR_SOURCE, X2 - 1) & "R%"
                                    DB_rstData3 = New ADODB.Recordset
                                    DB_rstData3.ActiveConnection = DB_Hardware
                                    DB_rstData3.CursorType = CursorTypeEnum.adOpenForwardOnly
                                    DB_rstData3.LockType = LockTypeEnum.adLockOptimistic
                                    DB_rstData3.CursorLocation = CursorLocationEnum.adUseClient
                                    ' Single quotes in the prefix are doubled so they cannot end
                                    ' the SQL string literal. BufferString ends in "%" for the
                                    ' LIKE match.
                                    DB_rstData3.Open(TSQL("select [address],[door_contact_address] from devices where address like '" & Replace(BufferString, "'", "''") & "'"))
                                    gbl_errnum = 0
                                    Do Until DB_rstData3.EOF
                                        If db_err_proc() Then
                                            hide_ani()
                                            Exit Sub
                                        End If
                                        ' On a match the loop stops with the recordset still on
                                        ' that row, so its address can be read below.
                                        If Val(Microsoft.VisualBasic.Mid$(TR_SOURCE, X2 + 1)) = DB_rstData3.Fields("door_contact_address").Value Then
                                            Exit Do
                                        End If
                                        DB_rstData3.MoveNext()
                                    Loop
                                    ' Only the last single character of the address is taken, so
                                    ' an address ending in "R12" gives X2 = 2.
                                    If DB_rstData3.EOF Then X2 = 1 Else X2 = Right(DB_rstData3.Fields("address").Value.ToString, 1)
                                    DB_rstData3.Close()
                                ElseIf DEV_RX1 = "IO010" Then
                                    X2 = InStr(TR_SOURCE, "I")
                                    BufferString = VB.Left(TR_SOURCE, X2 - 1) & "R%"
                                    DB_rstData3 = New ADODB.Recordset
                                    DB_rstData3.ActiveConnection = DB_Hardware
                                    DB_rstData3.CursorType = CursorTypeEnum.adOpenForwardOnly
                                    DB_rstData3.LockType = LockTypeEnum.adLockOptimistic
                                    DB_rstData3.CursorLocation = CursorLocationEnum.adUseClient
                                    DB_rstData3.Open(TSQL("select [address],[rex1_address],[rex2_address] from devices where address like '" & Replace(BufferString, "'", "''") & "'"))
                                    If DB_rstData3.EOF = False Then
                                        If Val(Microsoft.VisualBasic.Mid$(TR_SOURCE, X2 + 1)) = DB_rstData3.Fields("REX1_address").Value Then
                                            X2 = Right(DB_rstData3.Fields("address").Value, 1)

                                        ElseIf Val(Microsoft.VisualBasic.Mid$(TR_SOURCE, X2 + 1)) = DB_rstData3.Fields("REX2_address").Value Then
                                            X2 = Right(DB_rstData3.Fields("address").Value, 1)
                                        Else
                                            DB_rstData3.MoveNext()
                                            If Not DB_rstData3.EOF AndAlso Val(Microsoft.VisualBasic.Mid$(TR_SOURCE, X2 + 1)) = DB_rstData3.Fields("REX1_address").Value Then
                                                X2 = Right(DB_rstData3.Fields("address").Value, 1)
                                            Else
                                                X2 = 1
                                            End If
                                        End If
                                    End If
                                    DB_rstData3.Close()
                                End If
                            Case "O"
                                ' For output sources, X2 is the number after the first "O", read
                                ' up to four characters.
                                X2 = Val(Microsoft.VisualBasic.Mid$(TR_SOURCE, InStr(TR_SOURCE, "O") + 1, 4))
                        End Select
                        ' Each port takes two slots. PORT 2 with X2 1 gives CNT = 4, and PORT 0
                        ' with X2 1 gives 0.
                        CNT = (PORT * 2) + X2 - 1
                    End If
                    ' An empty property becomes "0". Several RO layouts write it in place of the
                    ' fixed 2.
                    TR_MONITOR = "" & DB_rstData4.Fields("property").Value
                    If TR_MONITOR = "" Then
                        TR_MONITOR = "0"
                    End If
                    ' FILE_DATE stays 0, so every 117 line written here has 0 as its second field.
                    FILE_DATE = 0

                    ' Most branches set only the tail of a line, starting with a space. A tail
                    ' that is not empty later gets the common 117 prefix. RO001/RO002, RO100,
                    ' TS001 and TS002 also print prefixed lines themselves. Codes not listed leave
                    ' the tail empty, and no line is written for that row.
                    Select Case DEV_RX1
                        Case "MC001"
                            ' MC001 writes the controller number Y where other layouts write CNT
                            ' or PORT.
                            DES_CON_ADR = " 10 " & Y & " 255 -1 " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "PO010"
                            DES_CON_ADR = " 2 0 7 8 " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "PO011"
                            DES_CON_ADR = " 2 0 7 16 " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "PO020"
                            DES_CON_ADR = " 2 1 7 8 " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "PO021"
                            DES_CON_ADR = " 2 1 7 16 " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "DO299"
                            DES_CON_ADR = " 5 " & PORT & " 7 1 " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "DO399"
                            DES_CON_ADR = " 6 " & PORT & " 7 1 " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "OO003"
                            ' The powers add to 8+16+32+64+128+256 = 504, and that sum is what is
                            ' written.
                            DES_CON_ADR = " 9 " & CNT & " 13 " & 2 ^ 3 + 2 ^ 4 + 2 ^ 5 + 2 ^ 6 + 2 ^ 7 + 2 ^ 8 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "OO004"
                            DES_CON_ADR = " 9 " & CNT & " 13 " & 2 ^ 2 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "AZ003"
                            DES_CON_ADR = " 20 " & CNT & " 15 " & 2 ^ 2 & " " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "AZ004"
                            DES_CON_ADR = " 20 " & CNT & " 15 " & 2 ^ 3 & " " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "AZ005"
                            DES_CON_ADR = " 20 " & CNT & " 15 " & 2 ^ 4 & " " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "AZ006"
                            DES_CON_ADR = " 20 " & CNT & " 15 " & 2 ^ 5 & " " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "RO001", "RO002"
                            ' In this and the other RO branches, and in UC001, a Source of exactly
                            ' "-1" sets CNT to -1 in place of the value derived from the address.
                            If TR_SOURCE = "-1" Then '' reader 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            ' 4+128+256 gives 388. This first line gets ID 950+tid (tid 5 gives
                            ' 955) and is printed here. The second line set below gets the plain
                            ' tid through the common prefix.
                            DES_CON_ADR = " 9 " & CNT & " 5 " & 4 + 128 + 256 & " " & FR & " " & VS & " 0 " & TR_MONITOR & " -1 -1"
                            DES_CON_ADR = ("117" & " " & FILE_DATE & " " & "" & Y & " " & 950 + (tid) & " " & "2" & " " & "" & MacroID & DES_CON_ADR)

                            PrintLine(FX, DES_CON_ADR)
                            DES_CON_ADR = " 9 " & CNT & " 6 " & 2112896 & " " & FR & " " & VS & " 0 " & TR_MONITOR & " -1 -1"

                        Case "RO003", "RO004"
                            If TR_SOURCE = "-1" Then '' reader 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            ' 2^14 is written as 16384.
                            DES_CON_ADR = " 9 " & CNT & " 6 " & 2 ^ 14 & " " & FR & " " & VS & " 0 " & TR_MONITOR & " -1 -1"

                        Case "RO005", "RO006"
                            If TR_SOURCE = "-1" Then '' reader 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 6 " & 2 ^ 4 & " " & FR & " " & VS & " 0 " & TR_MONITOR & " -1 -1"

                        Case "RO007", "RO008"
                            If TR_SOURCE = "-1" Then '' reader 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 5 " & 2 ^ 1 & " " & FR & " " & VS & " 0 " & TR_MONITOR & " -1 -1"

                        Case "RO009", "RO010"
                            If TR_SOURCE = "-1" Then '' reader 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 5 " & 2 ^ 5 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RO011", "RO012"
                            If TR_SOURCE = "-1" Then '' reader 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            ' 2^4+2^3 is written as 24.
                            DES_CON_ADR = " 9 " & CNT & " 5 " & 2 ^ 4 + 2 ^ 3 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RO013", "RO014"
                            If TR_SOURCE = "-1" Then '' reader 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 6 " & 2 ^ 6 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RO015", "RO016"
                            If TR_SOURCE = "-1" Then '' reader 9 to 16
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 5 " & 2 ^ 6 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RO026"
                            If TR_SOURCE = "-1" Then '' reader 9 to 16
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 6 " & 2 ^ 1 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RO042", "RO043"
                            If TR_SOURCE = "-1" Then '' reader 9 to 16
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 6 " & 2 ^ 9 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RO020", "RO021"
                            If TR_SOURCE = "-1" Then '' rex 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 5 " & 2 ^ 2 & " " & FR & " " & VS & " 0 " & TR_MONITOR & " -1 -1"

                        Case "RO022", "RO023"
                            If TR_SOURCE = "-1" Then '' rex 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 6 " & (2 ^ 12) & " " & FR & " " & VS & " 0 " & TR_MONITOR & " -1 -1"

                        Case "RO024", "RO025"
                            If TR_SOURCE = "-1" Then '' rex 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 6 " & (2 ^ 13) & " " & FR & " " & VS & " 0 " & TR_MONITOR & " -1 -1"

                        Case "RO044", "RO045"
                            If TR_SOURCE = "-1" Then '' rex 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 6 " & (2 ^ 10) & " " & FR & " " & VS & " 0 " & TR_MONITOR & " -1 -1"

                        Case "RO046", "RO047"
                            If TR_SOURCE = "-1" Then '' rex 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 6 " & (2 ^ 11) & " " & FR & " " & VS & " 0 " & TR_MONITOR & " -1 -1"

                        Case "RO034", "RO035"
                            If TR_SOURCE = "-1" Then '' rex 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            ' 2^16 is written as 65536.
                            DES_CON_ADR = " 9 " & CNT & " 6 " & (2 ^ 16) & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RO100"
                            If TR_SOURCE = "-1" Then '' rex 1 to 15
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            DES_CON_ADR = " 9 " & CNT & " 3 " & 2 & " " & FR & " " & VS & " -1 -1 -1 -1"
                            ' RO100 writes three lines. The IDs are 900+tid, 950+tid and then tid
                            ' itself, so tid 7 gives 907, 957 and 7.
                            DES_CON_ADR = "117" & " " & FILE_DATE & " " & "" & Y & " " & 900 + (tid) & " " & "2" & " " & "" & MacroID & DES_CON_ADR
                            PrintLine(FX, DES_CON_ADR)
                            DES_CON_ADR = " 9 " & CNT & " 6 " & 14664318 & " " & FR & " " & VS & " -1 -1 -1 -1"
                            DES_CON_ADR = "117" & " " & FILE_DATE & " " & "" & Y & " " & 950 + (tid) & " " & "2" & " " & "" & MacroID & DES_CON_ADR
                            PrintLine(FX, DES_CON_ADR)
                            DES_CON_ADR = " 9 " & CNT & " 5 " & 634 & " " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "IO008"
                            DES_CON_ADR = " 11 " & CNT & " 9 " & 2 ^ 4 & " " & FR & " " & VS & " 4 -1 -1 -1"

                        Case "IO009"
                            DES_CON_ADR = " 11 " & CNT & " 9 " & 2 ^ 4 & " " & FR & " " & VS & " 1 -1 -1 -1"

                        Case "IO011"
                            DES_CON_ADR = " 11 " & CNT & " 9 " & 2 ^ 3 & " " & FR & " " & VS & " 5 -1 -1 -1"

                        Case "IO012"
                            DES_CON_ADR = " 11 " & CNT & " 9 " & 2 ^ 3 & " " & FR & " " & VS & " 6 -1 -1 -1"

                        Case "IO001", "IO043"
                            ' This address uses 16 slots per port rather than the 2 used by CNT.
                            ' PORT 2 with X2 3 gives 35.
                            DES_CON_ADR = " 7 " & PORT * 16 + X2 & " 7 8 " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "IO002", "IO044"
                            DES_CON_ADR = " 7 " & PORT * 16 + X2 & " 7 16 " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "IO003", "IO004", "IO005", "IO006", "IO007"
                            DES_CON_ADR = " 7 " & PORT * 16 + X2 & " 7 " & 32 & " " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "IO010"
                            DES_CON_ADR = " 9 " & CNT & " 8 " & 14 & " " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "II003"
                            ' 2^7+2^6 is written as 192.
                            DES_CON_ADR = " 7 " & PORT * 16 + X2 & " 7 " & 2 ^ 7 + 2 ^ 6 & " " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "IO050"

                            DES_CON_ADR = " 13 " & CNT & " 8 " & 126 & " " & FR & " " & VS & " -1 -1 -1 -1"
                        Case "OO001"
                            DES_CON_ADR = " 8 " & PORT * 16 + X2 & " 7 " & 2 ^ 3 & " " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "OO002"
                            DES_CON_ADR = " 8 " & PORT * 16 + X2 & " 7 " & 2 ^ 4 & " " & FR & " " & VS & " -1 -1 -1 -1"

                        Case "RI001"
                            DES_CON_ADR = " 9 " & CNT & " 13 " & 2 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RI002"
                            DES_CON_ADR = " 9 " & CNT & " 13 " & 2 ^ 2 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RI003"
                            DES_CON_ADR = " 9 " & CNT & " 13 " & 2 ^ 3 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RI004"
                            DES_CON_ADR = " 9 " & CNT & " 13 " & 2 ^ 4 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RI005"
                            DES_CON_ADR = " 9 " & CNT & " 13 " & 2 ^ 5 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RI006"
                            DES_CON_ADR = " 9 " & CNT & " 13 " & 2 ^ 6 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RI007"
                            DES_CON_ADR = " 9 " & CNT & " 13 " & 2 ^ 7 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "RI008"
                            DES_CON_ADR = " 9 " & CNT & " 13 " & 2 ^ 8 & " " & FR & " " & VS & " 2 -1 -1 -1"

                        Case "TS002"
                            ' The raw Source value is written, and the ID is tid with no offset. A
                            ' "314" line follows. The tail is then cleared so the common step adds
                            ' nothing for this row.
                            DES_CON_ADR = " 15 " & DB_rstData4.Fields("source").Value & " 12 4 " & FR & " " & VS & " 0 0 0 0"
                            DES_CON_ADR = ("117" & " " & FILE_DATE & " " & "" & Y & " " & tid & " " & "2" & " " & "" & MacroID & DES_CON_ADR)
                            PrintLine(FX, DES_CON_ADR)

                            PrintLine(FX, "314 " & Y & " " & DB_rstData4.Fields("source").Value & " 6")
                            DES_CON_ADR = ""
                        Case "TS001"
                            ' TS001 matches TS002 except that it writes 2 where TS002 writes 4.
                            DES_CON_ADR = " 15 " & DB_rstData4.Fields("source").Value & " 12 2 " & FR & " " & VS & " 0 0 0 0"
                            DES_CON_ADR = ("117" & " " & FILE_DATE & " " & "" & Y & " " & tid & " " & "2" & " " & "" & MacroID & DES_CON_ADR)
                            PrintLine(FX, DES_CON_ADR)
                            PrintLine(FX, "314 " & Y & " " & DB_rstData4.Fields("source").Value & " 6")
                            DES_CON_ADR = ""
                        Case "UC001"
                            Dim BufferString3 As String = ""
                            Dim BufferArray() As Short = New Short(8) {}
                            Dim BufferShort2 As Short
                            Dim BufferShort3 As Short
                            ' property is padded with "F" to eight characters. Each pair becomes a
                            ' byte, with the odd character times 16 plus the even one. "F" counts
                            ' as 15, and any other non-digit reads as 0 through Val. "12F4"
                            ' becomes "12F4FFFF", which gives 18, 244, 255 and 255.
                            BufferString3 = VB.Left(("" & DB_rstData4.Fields("property").Value & "FFFFFFFFF"), 8)
                            For BufferShort2 = 1 To 8
                                If Mid(BufferString3, BufferShort2, 1) = "F" Then
                                    BufferShort3 = 15
                                Else
                                    BufferShort3 = Val(Microsoft.VisualBasic.Mid$(BufferString3, BufferShort2, 1))
                                End If
                                If (BufferShort2 Mod 2 = 0) Then
                                    BufferArray(BufferShort2) = MAC + BufferShort3
                                Else
                                    ' MAC holds the high half of the current pair until the even
                                    ' character completes it. Only the even indices 2 to 8 of
                                    ' BufferArray are filled and read.
                                    MAC = 16 * BufferShort3
                                End If
                            Next
                            BufferString3 = ""
                            For BufferShort2 = 2 To 8 Step 2
                                BufferString3 = BufferString3 & " " & BufferArray(BufferShort2)
                            Next
                            If TR_SOURCE = "-1" Then '' actually a command|| reader 1 to 8
                                CNT = Val(TR_SOURCE) ' set -1 for all couple port
                                '' CMD REF ID FOR REPLACEMENT
                            End If
                            ' UC001 ends its line with the four bytes built above rather than the
                            ' usual trailing fields.
                            DES_CON_ADR = " 9 " & CNT & " 11 2 " & FR & " " & VS & " " & BufferString3
                        Case Else
                            DES_CON_ADR = ""
                    End Select
                    If DES_CON_ADR <> "" Then
                        ' The common prefix is "117", FILE_DATE, Y, tid, "2" and MacroID. With Y
                        ' 12, tid 5 and MacroID 3 a line starts "117 0 12 5 2 3", followed by the
                        ' tail.
                        DES_CON_ADR = ("117" & " " & FILE_DATE & " " & "" & Y & " " & tid & " " & "2" & " " & "" & MacroID & DES_CON_ADR)
                    End If
                    ' With tid above 1000 the row loop ends here, before this row's line is
                    ' printed and before progress is updated.
                    If tid > 1000 Then
                        Exit Do
                    End If
                    ' RecordCount is above zero in this branch, so the fraction is defined. It
                    ' runs from 0 toward (n-1)/n.
                    DLMeter_Val(PRCCNT / RecordCount)

                    If DES_CON_ADR = "" Then

                    Else
                        PrintLine(FX, DES_CON_ADR)
                    End If
                    PRCCNT = PRCCNT + 1

                    DB_rstData4.MoveNext()

                    ' On cancel the temp file is closed and the method leaves without copying it
                    ' to Commands.
                    If (Cancel_Flag = True) Then
                        FileClose(FX)
                        hide_ani()
                        Exit Sub
                    End If
                Loop
            Else
                ' With no trigger rows, the file still gets one line with this tid, "0 0" in place
                ' of the flag and MacroID fields, and a run of -1 values.
                DES_CON_ADR = ("117" & " " & FILE_DATE & " " & "" & Y & " " & tid & " " & "0" & " " & "0" & " " & "-1 -1 -1 -1 -1 -1 -1 -1 -1 -1 -1 -1 -1 -1 -1")
                PrintLine(FX, DES_CON_ADR)
            End If

            FileClose(FX)

            ' The target name is lastmod(), ComputerName and Y padded to three digits, then
            ' "_U.cm3". Y 7 gives "007", and Right keeps only the last three digits of a larger Y.
            FileCopy(LocalPath & "\" & ComputerName & "trg" & TimerBU & RandNum & ".tmp", FILENAME & "\Commands\" & lastmod() & ComputerName & Microsoft.VisualBasic.Right("000" & Y, 3) & "_U.cm3")
            Kill(LocalPath & "\" & ComputerName & "trg" & TimerBU & RandNum & ".tmp")
            DB_rstData2.MoveNext()
            ' Cancel is checked only after the copy, so the file for the current controller row is
            ' always finished first.
            If (Cancel_Flag = True) Then
                Exit Do
            End If
        Loop

        ' Clearing DLMeter_MSG and calling hide_ani end the progress display after a normal
        ' finish.
        DLMeter_MSG = ""
        DB_rstData2.Close()
        DB_rstData4.Close()
        hide_ani()
        Exit Sub
PROC_ERR:
        SHOW_ERR(Err.Number, Err.Description)
        ' Resume Next continues after the failed statement, so later work such as the copy and
        ' delete is still attempted.
        Resume Next

    End Sub
End Class
