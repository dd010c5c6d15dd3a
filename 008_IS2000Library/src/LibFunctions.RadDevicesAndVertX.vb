' Builds text commands for controllers whose controller_type starts with 1100, and for their
' readers, from database rows. Is_RAD_Skeds turns one stored schedule into a 306 command for each
' matching controller. I_RAD_Devices sends each polled controller a 350 command that lists its
' monitor point descriptions. Both pass their commands to DynScrn_Req with a path under
' RemotePath\Drivers named by the driver id. VertX_Build_Submit_String parses a space-separated
' card message into a VertX_Card_Type and returns a command line, using CardBytes for the card
' number width, and r_Sub reads one column of a sub-controller row.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.SqlClient
Imports System.IO         ' for StreamWriter
Imports System.Math
Imports System.DirectoryServices 'Required for AD USER
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.Threading

Partial Public Class LibFunctions

    ''' <summary>
    ''' Sends schedule skd to each controller at address skca whose type starts with 1100.
    ''' Controller rows come from DB_Hardware and the schedule row from DB_Access; a controller with
    ''' no matching schedule row gets no command.
    ''' </summary>
    Public Sub Is_RAD_Skeds(ByVal skca As String, ByVal skd As Short)
        Dim skr_ As ADODB.Recordset = Nothing
        On Error Resume Next
        ' The GoTo handler replaces the Resume Next set just before it, so errors reach ehandle,
        ' are shown, and execution continues at the next statement.
        On Error GoTo ehandle

        Dim rs_junction As ADODB.Recordset

        Dim i As Integer
        Dim skedz As String = ""
        Dim Date_Day_String As String = ""
        Dim TtE As Short, tta As Short
        Dim Etp As Short
        Dim addy As Short
        Dim Date_String As String = ""
        Dim Time_String As String = ""
        Dim Hol_EX As String
        Dim Edit_Time As String
        Dim p1 As Short
        Dim tsDriverId As Short

        Dim p2 As Short

        DLMeter_MSG = "Downloading Skeds"
        gbl_errnum = 0

        rs_junction = New ADODB.Recordset
        rs_junction.ActiveConnection = DB_Hardware
        rs_junction.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs_junction.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs_junction.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        'see if this controller is a TS4
        rs_junction.Open(TSQL("select * from controllers where address = '" & Replace(skca, "'", "''") & "' and controller_type LIKE '1100%'"))

        gbl_errnum = 0
        While Not rs_junction.EOF
            ' db_err_proc is checked on each pass, and when it returns True the sub exits at once.
            If db_err_proc() Then Exit Sub

            ' The "0" prefix makes Val return 0 for an empty value instead of failing, while "7"
            ' reads as "07" and gives 7.
            tsDriverId = Val("0" & rs_junction.Fields("driver_id").Value)
            addy = Val("0" & rs_junction.Fields("CONTROLLER_ADDRESS").Value)
            ' Any schedule recordset left from the previous controller is closed before a new one
            ' is opened.
            CloseOpenRecordsets(skr_)
            skr_ = New ADODB.Recordset
            skr_.ActiveConnection = DB_Access
            skr_.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            skr_.LockType = ADODB.LockTypeEnum.adLockOptimistic
            skr_.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            skr_.Open(TSQL("select * FROM skeds where sked_id = " & skd & " and controller_address = '" & Replace(skca, "'", "''") & "'"))
            If Not skr_.EOF Then

                Hol_EX = skr_.Fields("Xept_Holidays").Value
                ' Only the exact text "0" maps to false; any other value is sent as true.
                If Hol_EX = "0" Then
                    Hol_EX = "false"
                Else
                    Hol_EX = "true"
                End If
                Edit_Time = skr_.Fields("time_edit").Value
                If Edit_Time = "0" Then
                    Edit_Time = "false"
                Else
                    Edit_Time = "true"
                End If

                ' The seven day flags are joined Sunday first into one digit string, then taken
                ' through mBin2Hex and mHex2Dec to give the single number tta.
                skedz = Val("0" & skr_.Fields("sunday").Value) & Val("0" & skr_.Fields("monday").Value) & Val("0" & skr_.Fields("tuesday").Value) & Val("0" & skr_.Fields("wednesday").Value) & Val("0" & skr_.Fields("thursday").Value) & Val("0" & _
                    skr_.Fields("friday").Value) & Val("0" & skr_.Fields("saturday").Value)
                tta = mHex2Dec(mBin2Hex(skedz))

                ' The four holiday flags are joined the same way, holiday1 first, to give TtE.
                skedz = Val("0" & skr_.Fields("holiday1").Value) & Val("0" & skr_.Fields("holiday2").Value) & Val("0" & skr_.Fields("holiday3").Value) & Val("0" & skr_.Fields("holiday4").Value)
                TtE = mHex2Dec(mBin2Hex(skedz))

                Date_String = "" & skr_.Fields("sked_date").Value
                If Len(Date_String) Then
                    'encode date for skeds
                    Date_Day_String = Right("00" & Hex(Val(CDate(Date_String).ToString("dd"))), 2)
                    Date_String = mHex2Bin(Hex(Val(CDate(Date_String).ToString("MM")))) & Right(mHex2Bin(Left(Date_Day_String, 1)), 4) & Right(mHex2Bin(Right(Date_Day_String, 1)), 4)
                    Date_String = mHex2Dec(mBin2Hex(Date_String))
                Else
                    ' With no date, Val reads the hex literal &HFF as 255, so the command carries
                    ' 255 in the date position.
                    Date_String = Val("&HFF")
                End If

                Time_String = "" & skr_.Fields("sked_time").Value
                If Len(Time_String) Then
                    ' The first two characters are read as hours and the last two as minutes,
                    ' giving minutes since midnight, so "07:30" gives 7*60 + 30 = 450.
                    Time_String = (Val("0" & Left(Time_String, 2)) * 60) + Val("0" & Right(Time_String, 2))
                Else
                    Time_String = "0"
                End If

                Etp = Val("0" & skr_.Fields("function_code").Value)

                p1 = Val("0" & skr_.Fields("parameter1").Value)
                p2 = Val("0" & skr_.Fields("parameter2").Value)
                ' Fields go out space separated in a fixed order, and the schedule id is sent one
                ' lower than stored, so sked 1 is sent as 0.
                skedz = "306" & " " & addy & " " & skd - 1 & " " & Hol_EX & " " & tta & " " & TtE & " " & Date_String & " " & Edit_Time & " " & Time_String & " " & Etp & " " & p1 & " " & p2

                DynScrn_Req(RemotePath & "\Drivers\" & tsDriverId, skedz, "")

            End If
            rs_junction.MoveNext()
            ' The cancel check comes after MoveNext, so the controller just sent is finished
            ' before the loop stops.
            If Cancel_Flag = True Then Exit While
        End While
        CloseOpenRecordsets(skr_)
        rs_junction.Close()
        ' The meter message is cleared only on this normal path; an exit through db_err_proc
        ' leaves it set.
        DLMeter_MSG = ""
        i = 0
        Exit Sub

ehandle:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub


    ''' <summary>
    ''' For each driver of type 11000, sends a 350 command to each polled controller whose type
    ''' starts with 1100, carrying the descriptions of its monitor points. Passing "I" covers every
    ''' such controller, and any other value limits the command to the controller with that address.
    ''' </summary>
    Public Sub I_RAD_Devices(ByVal SCP_ADR As String)
        Dim Rs_Temp As ADODB.Recordset
        Dim expr_temp As String = ""
        Dim polling_rs As ADODB.Recordset
        Dim devices_rs As ADODB.Recordset
        Dim mpcount As Short


        On Error GoTo ehandle

        'now Download All Monitor points on each Junction controller
        Rs_Temp = New ADODB.Recordset
        Rs_Temp.ActiveConnection = DB_Hardware
        Rs_Temp.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        Rs_Temp.LockType = ADODB.LockTypeEnum.adLockOptimistic
        Rs_Temp.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        Rs_Temp.Open(TSQL("select driver_id from Drivers where driver_type = '11000'"))
        gbl_errnum = 0
        While Not Rs_Temp.EOF
            If db_err_proc() Then Rs_Temp.Close() : Exit Sub 'Err Trapping

            Dim DRV_Id As Short
            Dim TS4_Adr As Short
            DRV_Id = Val("0" & Rs_Temp.Fields("driver_id").Value)


            polling_rs = New ADODB.Recordset
            polling_rs.ActiveConnection = DB_Hardware
            polling_rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            polling_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            polling_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic

            If SCP_ADR = "I" Then
                polling_rs.Open(TSQL("select * from controllers where poll = 1 and controller_type LIKE '1100%' and driver_id = " & DRV_Id))
            Else
                polling_rs.Open(TSQL("select * from controllers where Address = '" & Replace(SCP_ADR, "'", "''") & "' and Controller_Type LIKE '1100%' AND poll = 1 and driver_id = " & DRV_Id))
            End If

            If Not polling_rs.EOF Then
                gbl_errnum = 0
                While Not polling_rs.EOF

                    If db_err_proc() Then polling_rs.Close() : Rs_Temp.Close() : Exit Sub 'Err Trapping

                    TS4_Adr = Val("0" & polling_rs.Fields("CONTROLLER_ADDRESS").Value)    'get TS4 Controller Address
                    DLMeter_MSG = "Downloading Point Descriptions for Controller " & DRV_Id & "." & TS4_Adr

                    devices_rs = New ADODB.Recordset
                    devices_rs.ActiveConnection = DB_Hardware
                    devices_rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                    devices_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    devices_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
                    ' The pattern has a dot before the %, so for driver 3 and controller 2 it
                    ' matches 3.2.x but not 3.21.x.
                    devices_rs.Open(TSQL("select * from devices where device_type = 'Monitor Point' and address like '" & DRV_Id & "." & TS4_Adr & ".%'"))
                    expr_temp = "^"
                    mpcount = 0
                    While Not devices_rs.EOF
                        ' Descriptions are joined in the order the query returns them, each
                        ' followed by ~.
                        expr_temp = expr_temp & devices_rs.Fields("description").Value & "~"
                        mpcount = mpcount + 1
                        devices_rs.MoveNext()
                    End While
                    devices_rs.Close()

                    ' Closes the list with a 16-space entry and ^. Two points "Door A" and "Door
                    ' B" on controller 2 give 350 2 ^Door A~Door B~ followed by 16 spaces, ~ and
                    ' ^.
                    expr_temp = expr_temp & Space(16) & "~" & "^"

                    'use dynamic screen for async communication
                    DynScrn_Req(RemotePath & "\Drivers\" & DRV_Id, "350 " & TS4_Adr & " " & expr_temp, "")

                    polling_rs.MoveNext()

                End While

            End If
            polling_rs.Close()
            Rs_Temp.MoveNext()

        End While
        Rs_Temp.Close()
        Exit Sub


ehandle:

        ' Errors are not reported here; execution just continues with the next statement.
        Resume Next

    End Sub
    Public Function VertX_Build_Submit_String(ByVal adr As String, ByVal msg As String, ByVal Idx As Double, ByVal fn As String, ByVal LN As String, ByVal m As String) As String
        Dim veri As VertX_Card_Type
        VertX_Build_Submit_String = ""

        On Error GoTo ehandle

        Dim tx As Short
        Dim tmp As String = ""
        Dim dss As Short
        Dim b() As String
        Dim tsa As Short
        Dim Reader_Address As Short
        Dim funct As String = ""

        'database field mapping--------------------
        msg = Replace(msg, "   ", " ")
        ' A run of three or four spaces becomes one space, so Split yields one token per field.
        msg = Replace(msg, "  ", " ")                         'clean msg

        ' Tokens used are b(1) the reader address, b(3) option bits as a decimal number, b(4) the
        ' card number, b(6) the PIN, b(7) onward the access levels, and b(ACL_CARD_MAX + 9) and
        ' b(ACL_CARD_MAX + 10) the start and end times in seconds.
        b = Split(msg, " ")

        Reader_Address = Val(b(1))
        tsa = Val(b(2))
        'command = 'c 1 234 666 11100011 9 10 11 12 13 14 15 16 17 18'

        veri.accessType = 1 'does not get used nor would any one code this for anything else.
        veri.Cardset = 1 ' def use this one
        veri.NoFmt = 0 'we are using no formats in our commads as a rule.

        funct = Dec2Bin(Val(b(3)) & "")
        ' Zero padding lets short Dec2Bin results be tested. For "1101", the fourth character from
        ' the right is 1 so extended is 1, the third is 1 so passback is 1, and the last is 1 so
        ' tx is 1. For "1", extended and passback are both 0.
        If Left(Right("0000" & funct, 4), 1) = "1" Then
            veri.extended = 1
        Else
            veri.extended = 0
        End If
        If Left(Right("000" & funct, 3), 1) = "1" Then
            veri.passback = 1
        Else
            veri.passback = 0
        End If
        veri.pincmd = 0

        veri.CardNumber = Val(b(4))
        veri.ID = Idx

        'If modified by data ex set is called then we pass the values to card info
        veri.PIN = b(6)
        tx = Val(Right(funct, 1))
        veri.Level1 = 0
        veri.Level2 = 0
        veri.Level3 = 0
        veri.Level4 = 0
        veri.Level5 = 0
        veri.Level6 = 0
        veri.Level7 = 0
        veri.Level8 = 0

        ' Only the first ACL_CARD_MAX levels are read, from b(7) upward, and the rest stay 0.
        For dss = 1 To 8
            If dss <= ACL_CARD_MAX Then
                Select Case dss
                    Case 1
                        veri.Level1 = b(7)
                    Case 2
                        veri.Level2 = b(8)
                    Case 3
                        veri.Level3 = b(9)
                    Case 4
                        veri.Level4 = b(10)
                    Case 5
                        veri.Level5 = b(11)
                    Case 6
                        veri.Level6 = b(12)
                    Case 7
                        veri.Level7 = b(13)
                    Case 8
                        veri.Level8 = b(14)
                End Select
            End If
        Next
        ' When tx is 1, the start token is read as seconds after 1/1/1970 and formatted
        ' yyyy/MM/dd, so 86400 gives 1970/01/02. Otherwise the fixed text 1970/1/1 is used, and
        ' the end date below works the same way.
        If tx = 1 Then veri.startDate = DateAdd("s", Val(b(ACL_CARD_MAX + 9)), "1/1/1970").ToString("yyyy/MM/dd") Else veri.startDate = "1970/1/1"

        veri.StartTime = "0"

        If tx = 1 Then veri.endDate = DateAdd("s", Val(b(ACL_CARD_MAX + 10)), "1/1/1970").ToString("yyyy/MM/dd") Else veri.endDate = "1970/1/1"

        veri.endTime = "0"
        veri.Escort = 0
        veri.OutElev = 0

        ' A reader address above zero produces a c command with the card number in decimal. Zero
        ' or less produces an n command with the card number as hex text.
        If Reader_Address > 0 Then 'RAD COMMANDS
            ' The literal is a PIN made of two double-quote characters; that value or an empty PIN
            ' sends 0 in the PIN position.
            If veri.PIN = """""" Or veri.PIN = "" Then
                tmp = "c" & " " & Reader_Address & " " & veri.CardNumber & " " & "0" & " " & Idx & " " & veri.Level1 & " " & veri.Level2 & " " & veri.Level3 & " " & veri.Level4 & " " & veri.Level5 & " " & veri.Level6 & " " & veri.Level7 & " " & veri.Level8 & " " & veri.passback & " " & veri.extended & " " & veri.pincmd & " " & "0" & " " & veri.startDate & " " & veri.StartTime & " " & veri.endDate & " " & veri.endTime & " " & "0" & " " & "0"
            Else
                tmp = "c" & " " & Reader_Address & " " & veri.CardNumber & " " & veri.PIN & " " & Idx & " " & veri.Level1 & " " & veri.Level2 & " " & veri.Level3 & " " & veri.Level4 & " " & veri.Level5 & " " & veri.Level6 & " " & veri.Level7 & " " & veri.Level8 & " " & veri.passback & " " & veri.extended & " " & veri.pincmd & " " & "0" & " " & veri.startDate & " " & veri.StartTime & " " & veri.endDate & " " & veri.endTime & " " & "0" & " " & "0"
            End If

        Else 'SCP COMMANDS
            Dim csp As Short
            csp = CardBytes(adr)
            tmp = Bin2Hex(Dec2Bin(veri.CardNumber))
            ' Pads the hex text with zeros on the left to csp characters. A longer value keeps
            ' only its last csp characters, and a csp of 0 leaves an empty string.
            tmp = Right(StrDup(csp, "0") & tmp, csp)
            If veri.PIN = """""" Or veri.PIN = "" Then
                tmp = "n" & " " & Reader_Address & " " & tmp & " " & "0" & " " & Idx & " " & veri.Level1 & " " & veri.Level2 & " " & veri.Level3 & " " & veri.Level4 & " " & veri.Level5 & " " & veri.Level6 & " " & veri.Level7 & " " & veri.Level8 & " " & veri.passback & " " & veri.extended & " " & veri.pincmd & " " & "0" & " " & veri.startDate & " " & veri.StartTime & " " & veri.endDate & " " & veri.endTime & " " & "0" & " " & "0"
            Else
                tmp = "n" & " " & Reader_Address & " " & tmp & " " & veri.PIN & " " & Idx & " " & veri.Level1 & " " & veri.Level2 & " " & veri.Level3 & " " & veri.Level4 & " " & veri.Level5 & " " & veri.Level6 & " " & veri.Level7 & " " & veri.Level8 & " " & veri.passback & " " & veri.extended & " " & veri.pincmd & " " & "0" & " " & veri.startDate & " " & veri.StartTime & " " & veri.endDate & " " & veri.endTime & " " & "0" & " " & "0"
            End If
        End If

        VertX_Build_Submit_String = tmp

        Exit Function

ehandle:

        ' Logs the error together with tmp, msg and the upper bound of b, so a message with too
        ' few tokens can be traced. Resume Next then continues, and the field that failed keeps
        ' its earlier value.
        SHOW_ERR(Err.Number, "VertX_Build_Submit:  " & Err.Description)
        SHOW_ERR(1, "VertX_Build_Submit:  tmp=" & tmp)
        SHOW_ERR(1, "VertX_Build_Submit:  msg=" & msg)
        SHOW_ERR(1, "VertX_Build_Submit:  ubound b=" & UBound(b))


        Resume Next

    End Function
    ''' <summary>
    ''' Returns the hex characters needed for the card bits of cnr, rounded up to whole bytes. 26
    ''' bits gives 26 \ 8 = 3 with remainder 2, so 3*2 + 2 = 8, and 32 bits also gives 8. If
    ''' Read_In_CardBits fails, tmp stays 0 and the result is 0.
    ''' </summary>
    Public Function CardBytes(ByVal cnr As String) As Short
        On Error Resume Next
        Dim tmp As Short
        tmp = Read_In_CardBits(cnr)

        If tmp Mod 8 > 0 Then
            CardBytes = (tmp \ 8) * 2 + 2
        Else
            CardBytes = (tmp \ 8) * 2
        End If

    End Function


    ''' <summary>
    ''' Returns column fd of the first sub_controllers row with address adr as text. The result is
    ''' an empty string when no row matches or the value is null. fd is placed into the query
    ''' unquoted, so it must be a column name.
    ''' </summary>
    Public Function r_Sub(ByVal fd As String, ByVal adr As String) As String

        r_Sub = ""

        On Error GoTo ehandle

        Dim rs_2 As ADODB.Recordset

        rs_2 = New ADODB.Recordset
        rs_2.ActiveConnection = DB_Hardware
        rs_2.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
        rs_2.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs_2.CursorLocation = ADODB.CursorLocationEnum.adUseClient


        rs_2.Open(TSQL("select top 1 address," & fd & " from sub_controllers where address = '" & Replace(adr, "'", "''") & "'"))

        If Not rs_2.EOF Then
            r_Sub = "" & rs_2.Fields(fd).Value
        Else
            r_Sub = ""
        End If

        rs_2.Close()

        Exit Function

ehandle:
        ' Any error continues with the next statement, so a failed query leaves the result empty.
        Resume Next

    End Function
End Class
