' Builds per-region user tables from the personnel database and sends them to RAD controllers.
' I_RAD_Personnel walks the selected regions and fills fixed-size name, token and controller
' strings. Slot 0 of these strings comes from the region's Personnel<region>.rad file, and slots 1
' to 249 come from master personnel rows. The three strings are then sent to each matching
' controller address through DynScrn_Req. For every master user it calls Get_SubUsers, which
' clears and rewrites that user's Sub1 to Sub3 entries in the same .rad file and returns up to
' three sub-user tokens built with the master's re-issue prefix. Both routines share the
' class-level connections, RemotePath and gbl_errnum.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class LibFunctions
    ''' <summary>
    ''' Returns up to three sub-user tokens for master MstID through tmp1 to tmp3, each staying
    ''' "FFFFFF" when fewer sub-users exist; hFC is the token prefix, and r and UsrID pick the .rad
    ''' file and the section the card numbers are recorded in.
    ''' </summary>
    Public Sub Get_SubUsers(ByVal r As Short, ByVal MstID As Double, ByVal UsrID As Short, ByVal hFC As String, ByRef tmp1 As String, ByRef tmp2 As String, ByRef tmp3 As String)
        Dim rsTmp As ADODB.Recordset
        Dim Token As String
        Dim N_Token As Short
        Dim tmp As String
        Dim Subusers As String

        Token = ""
        tmp = ""
        tmp1 = "FFFFFF"
        tmp2 = "FFFFFF"
        tmp3 = "FFFFFF"
        Subusers = ""
        N_Token = 1
        ' Blanks Sub1, Sub2 and Sub3 for this user first, so entries from an earlier download do
        ' not survive when the master now has fewer sub-users.
        Do While True
            write_info(UsrID & "", "Sub" & N_Token, Subusers, RemotePath & "\Personnel" & r & ".rad")
            N_Token = N_Token + 1
            If N_Token > 3 Then Exit Do
        Loop
        N_Token = 1
        rsTmp = New ADODB.Recordset
        With rsTmp
            .ActiveConnection = DB_Access
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .Open(TSQL("select card_number from personnel where card_type = '[Sub-User]' and master_id =" & MstID))
        End With
        ' When db_err_proc returns True on a row, the recordset is closed and the outputs keep
        ' only the tokens set so far.
        gbl_errnum = 0
        Do While rsTmp.EOF = False
            If db_err_proc() Then
                rsTmp.Close()
                Exit Sub
            End If
            ' Rows with an empty or zero card number are skipped and do not use up a token
            ' position.
            If Val("0" & rsTmp.Fields("card_number").Value) > 0 Then
                Subusers = "" & rsTmp.Fields("card_number").Value
                ' The token is hFC plus the card number as exactly four hex digits: with hFC "0A"
                ' and card 300, Hex gives "12C", padding gives "000012C" and Right keeps "012C",
                ' so the token is "0A012C"; numbers above FFFF lose their upper digits.
                Token = hFC & VB.Right(("0000" & Hex(Val("0" & Subusers))), 4)
                Select Case N_Token
                    Case 1 : tmp1 = Token
                    Case 2 : tmp2 = Token
                    Case 3 : tmp3 = Token
                End Select
                write_info(UsrID & "", "Sub" & N_Token, Subusers, RemotePath & "\Personnel" & r & ".rad")
                N_Token = N_Token + 1
            End If
            ' Checked before MoveNext so reading stops as soon as the third token is filled.
            If N_Token > 3 Then Exit Do
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
    End Sub
    ''' <summary>
    ''' Sends names, tokens and controller data for one region, or for every region in
    ''' region_descriptions when rgn is 0; rgn is then reused to hold each region id in turn.
    ''' </summary>
    Public Sub I_RAD_Personnel(ByVal rgn As Short)
        ' ====================================================================================
        '   This routine downloads the Personnel names and tokens to the RAD
        '   Note that this is sent to the RAD as a unique driver sequence
        ' ====================================================================================

        Dim rsTmp As ADODB.Recordset
        Dim rsTmp1 As ADODB.Recordset
        Dim rsTmp2 As ADODB.Recordset
        Dim N_Flds As String
        Dim Slot_No As Short
        Dim Driver_No As Short
        Dim Website As String
        Dim Urow As Short
        Dim OutStr As String
        Dim Controllers As String
        Dim UserSet As Card_Name
        Dim PC_Tokens As String
        Dim Privs As Card_Privileges
        Dim sfc As String
        Dim N_Name As String
        Dim sn4 As String
        Dim User_Flags As Short
        Dim Pflag As Short
        Dim I_Token As Short

        ' The Resume Next is replaced at once, so errors jump to ERROR_HANDLER, which reports them
        ' and resumes at the following statement, skipping the failed step rather than ending the
        ' download.
        On Error Resume Next
        On Error GoTo ERROR_HANDLER
        rsTmp2 = New ADODB.Recordset
        With rsTmp2
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If rgn = 0 Then
                .Open(TSQL("select region_id from region_descriptions order by region_id"))
            Else
                .Open(TSQL("select region_id from region_descriptions where region_id = " & rgn & " order by region_id"))
            End If
        End With
        ' rsTmp1 is set up once here, then opened and closed anew for each region.
        rsTmp1 = New ADODB.Recordset
        With rsTmp1
            .ActiveConnection = DB_Access
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With
        gbl_errnum = 0
        While rsTmp2.EOF = False
            If db_err_proc() Then
                rsTmp2.Close()
                Exit Sub
            End If
            rgn = rsTmp2.Fields("region_id").Value
            N_Flds = "personnel.id,personnel.first_name,personnel.last_name,personnel.card_number,personnel.card_type, personnel.user_flag, personnel.re_issue_code, personnel.p_i_n, personnel.trigger_code, personnel.activate_date, personnel.de_activate_date, personnel.vacation_start_date, personnel.vacation_stop_date, personnel.temp_start_date, personnel.temp_stop_date, personnel.use_limit, personnel_rec.region, personnel.card_number2,personnel_rec.area1,personnel_rec.area2,personnel_rec.area3,personnel_rec.area4,personnel_rec.area5,personnel_rec.area6,personnel_rec.area7,personnel_rec.area8,personnel_rec.user_group"
            With rsTmp1
                ' master_id = 0 limits this query to personnel not attached to a master; sub-users
                ' are gathered later per master by Get_SubUsers.
                .Open(TSQL("select " & N_Flds & " from personnel_rec INNER JOIN personnel ON personnel_rec.record_id = personnel.id where personnel_rec.region = " & rgn & " and personnel.master_id = 0"))
            End With
            ' Regions with no personnel rows send nothing to their controllers.
            If rsTmp1.EOF = False Then
                gbl_errnum = 0
                DLMeter_MSG = "Downloading Personnel Names and Tokens for Region " & rgn
                OutStr = ""
                PC_Tokens = ""
                Controllers = ""
                ' Pre-fills 250 slots: each name slot is 16 characters plus "~" (17 per slot) and
                ' each token slot is four ten-F fields each followed by ":" (44 per slot), so slot
                ' n starts at n*17+1 and n*44+1 when overwritten with Mid.
                For Urow = 0 To 249
                    OutStr = OutStr & VB.Left("User " & Urow & VB.Space(16), 16) & "~"
                    PC_Tokens = PC_Tokens & VB.StrDup(10, "F") & ":" & VB.StrDup(10, "F") & ":" & VB.StrDup(10, "F") & ":" & VB.StrDup(10, "F") & ":"
                Next Urow
                Pflag = 0
                ' Slot 0 is the "Installer" entry, whose areas, group, site code, master number
                ' and passcode come from section "0" of this region's .rad file rather than from
                ' the database.
                UserSet.User_ID = 0
                sfc = RemotePath & "\Personnel" & rgn & ".rad"
                UserSet.User_Name = "Installer"
                Privs.Area1 = Hex(Val("0" & read_info(sfc, "0", "Auth1", False)))
                Privs.Area2 = Hex(Val("0" & read_info(sfc, "0", "Auth2", False)))
                Privs.Area3 = Hex(Val("0" & read_info(sfc, "0", "Auth3", False)))
                Privs.Area4 = Hex(Val("0" & read_info(sfc, "0", "Auth4", False)))
                Privs.Area5 = Hex(Val("0" & read_info(sfc, "0", "Auth5", False)))
                Privs.Area6 = Hex(Val("0" & read_info(sfc, "0", "Auth6", False)))
                Privs.Area7 = Hex(Val("0" & read_info(sfc, "0", "Auth7", False)))
                Privs.Area8 = Hex(Val("0" & read_info(sfc, "0", "Auth8", False)))
                Privs.UserGroup = Val("0" & read_info(sfc, "0", "UserGroup", False))
                ' The token is two hex digits of SiteCode followed by four of Master, e.g.
                ' SiteCode 10 and Master 4660 give "0A" & "1234" = "0A1234".
                Privs.Master_Token = VB.Right("00" & Hex(Val("0" & read_info(sfc, "0", "SiteCode", False))), 2) & VB.Right("0000" & Hex(Val("0" & read_info(sfc, "0", "Master", False))), 4)
                Privs.Subuser1 = "FFFFFFFFFF"
                Privs.Subuser2 = "FFFFFFFFFF"
                Privs.Subuser3 = "FFFFFFFFFF"
                Privs.Passcode = read_info(sfc, "0", "Passcode", False)
                ' Passcodes shorter than three characters, including a missing entry, are sent as
                ' "DISABLE".
                If Len(Privs.Passcode & "") < 3 Then
                    Privs.Passcode = "DISABLE"
                End If
                Mid(OutStr, (UserSet.User_ID * 17) + 1, 16) = UserSet.User_Name
                Mid(PC_Tokens, (UserSet.User_ID * 44) + 1, 43) = Token_Format(Privs.Master_Token) & ":" & Privs.Subuser1 & ":" & Privs.Subuser2 & ":" & Privs.Subuser3
                ' Controller entries have no fixed width and are simply appended, so their order
                ' alone decides which slot each belongs to; slot 0 must be appended first.
                Controllers = Controllers & Privs.UserGroup & Privs.Passcode & "~" & Privs.Area1 & Privs.Area2 & Privs.Area3 & Privs.Area4 & Privs.Area5 & Privs.Area6 & Privs.Area7 & Privs.Area8
                I_Token = 1
                gbl_errnum = 0
                Do While rsTmp1.EOF = False
                    If db_err_proc() Then
                        rsTmp1.Close()
                        rsTmp2.Close()
                        DLMeter_MSG = ""
                        Exit Sub
                    End If

                    Dim pmstID As Double = rsTmp1.Fields("id").Value
                    User_Flags = 0
                    User_Flags = rsTmp1.Fields("user_flag").Value
                    ' Only the last character of the mDec2Bin result is kept; a value of 1 later
                    ' loads the row's areas, group and PIN, and anything else sends a disabled
                    ' entry.
                    User_Flags = Val(VB.Right("0" & mDec2Bin(User_Flags), 1))

                    ' Sub-user rows take no slot, and I_Token is not advanced for them.
                    If rsTmp1.Fields("card_type").Value <> "[Sub-User]" Then

                        'Set the Master User
                        UserSet.User_ID = I_Token
                        UserSet.User_Name = rsTmp1.Fields("first_name").Value & " " & rsTmp1.Fields("last_name").Value
                        ' Names longer than 16 characters become upper-case first initial plus
                        ' last name, then the name is padded or cut to 16 so it fills one name
                        ' slot exactly.
                        If Len(UserSet.User_Name) > 16 Then
                            UserSet.User_Name = UCase(VB.Left(rsTmp1.Fields("first_name").Value, 1) & " " & rsTmp1.Fields("last_name").Value)
                        End If
                        UserSet.User_Name = VB.Left(UserSet.User_Name & VB.Space(16), 16)

                        'Set the MasterKey 
                        sn4 = VB.Right("00" & Hex(Val("0" & rsTmp1.Fields("re_issue_code").Value)), 2)
                        ' Assigning the numeric Val result to a String gives "0" when the card
                        ' number is empty or zero, which the next test relies on.
                        N_Name = Val("0" & rsTmp1.Fields("card_number").Value)

                        ' A card number of 0 gives the fixed token "65535"; otherwise, e.g.,
                        ' re_issue_code 1 and card 300 give "01" & "012C" = "01012C", and the same
                        ' "01" prefix is passed to Get_SubUsers.
                        If N_Name = "0" Then
                            Privs.Master_Token = "65535"
                        Else
                            Privs.Master_Token = sn4 & VB.Right("0000" & Hex(Val("0" & N_Name)), 4)
                        End If

                        ' Records the card number under Master in this user's section of the .rad
                        ' file, next to the Sub entries Get_SubUsers writes.
                        write_info(UserSet.User_ID & "", "Master", N_Name, RemotePath & "\Personnel" & rgn & ".rad")
                        'Get the SubUsers
                        Get_SubUsers(rgn, pmstID, UserSet.User_ID, sn4, Privs.Subuser1, Privs.Subuser2, Privs.Subuser3)
                        'Write Token Data
                        Mid(OutStr, (UserSet.User_ID * 17) + 1, 16) = UserSet.User_Name
                        Mid(PC_Tokens, (UserSet.User_ID * 44) + 1, 43) = Token_Format(Privs.Master_Token) & ":" & Token_Format(Privs.Subuser1) & ":" & Token_Format(Privs.Subuser2) & ":" & Token_Format(Privs.Subuser3)

                        'Write Controller data
                        If User_Flags = 1 Then
                            Privs.Area1 = Hex(Val("0" & rsTmp1.Fields("area1").Value))
                            Privs.Area2 = Hex(Val("0" & rsTmp1.Fields("area2").Value))
                            Privs.Area3 = Hex(Val("0" & rsTmp1.Fields("area3").Value))
                            Privs.Area4 = Hex(Val("0" & rsTmp1.Fields("area4").Value))
                            Privs.Area5 = Hex(Val("0" & rsTmp1.Fields("area5").Value))
                            Privs.Area6 = Hex(Val("0" & rsTmp1.Fields("area6").Value))
                            Privs.Area7 = Hex(Val("0" & rsTmp1.Fields("area7").Value))
                            Privs.Area8 = Hex(Val("0" & rsTmp1.Fields("area8").Value))
                            Privs.UserGroup = Val("0" & rsTmp1.Fields("User_Group").Value)

                            'Get the PIN Number
                            Privs.Passcode = "" : Privs.Passcode = Trim("" & rsTmp1.Fields("p_i_n").Value)
                            If Len(Privs.Passcode) < 3 Then
                                Privs.Passcode = "DISABLE"
                            End If
                        Else
                            Privs.Area1 = "0"
                            Privs.Area2 = "0"
                            Privs.Area3 = "0"
                            Privs.Area4 = "0"
                            Privs.Area5 = "0"
                            Privs.Area6 = "0"
                            Privs.Area7 = "0"
                            Privs.Area8 = "0"
                            Privs.UserGroup = 0
                            Privs.Passcode = "DISABLE"
                        End If
                        Controllers = Controllers & Privs.UserGroup & Privs.Passcode & "~" & Privs.Area1 & Privs.Area2 & Privs.Area3 & Privs.Area4 & Privs.Area5 & Privs.Area6 & Privs.Area7 & Privs.Area8
                        I_Token = I_Token + 1
                        ' Slots run 1 to 249 after the Installer at 0, so reading stops once slot
                        ' 249 is filled and any further rows are not sent.
                        If I_Token > 249 Then Exit Do
                    End If

                    rsTmp1.MoveNext()
                Loop

                'Download the User_Names and PC_Tokens to the RAD 
                PC_Tokens = VB.Left(PC_Tokens, Len(PC_Tokens) - 1)
                ' Appends disabled entries for unused slots so Controllers holds one entry for
                ' every slot up to 249.
                If I_Token < 250 Then
                    For Urow = I_Token To 249
                        Privs.Area1 = "0"
                        Privs.Area2 = "0"
                        Privs.Area3 = "0"
                        Privs.Area4 = "0"
                        Privs.Area5 = "0"
                        Privs.Area6 = "0"
                        Privs.Area7 = "0"
                        Privs.Area8 = "0"
                        Privs.UserGroup = 0
                        Privs.Passcode = "DISABLE"
                        UserSet.User_ID = Urow
                        Controllers = Controllers & Privs.UserGroup & Privs.Passcode & "~" & Privs.Area1 & Privs.Area2 & Privs.Area3 & Privs.Area4 & Privs.Area5 & Privs.Area6 & Privs.Area7 & Privs.Area8
                    Next Urow
                End If

                'Download the Token List to the RAD
                rsTmp = New ADODB.Recordset
                With rsTmp
                    .ActiveConnection = DB_Hardware
                    .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                    .LockType = ADODB.LockTypeEnum.adLockOptimistic
                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    ' A region can have several address rows, and each is handled on its own.
                    .Open(TSQL("select address from regions where region_id = " & rgn))
                End With
                gbl_errnum = 0
                Do While rsTmp.EOF = False
                    If db_err_proc() Then
                        MsgBox("A Database Error Occurred!", MsgBoxStyle.Critical, "Database Error!")
                        rsTmp.Close()
                        rsTmp1.Close()
                        rsTmp2.Close()
                        Exit Sub
                    End If
                    Website = rsTmp.Fields("address").Value
                    ' Only controller types 11000 to 11003 receive data; other addresses are
                    ' passed over.
                    Select Case Val("0" & Return_Controller_Type(Website))
                        Case 11000, 11001, 11002, 11003
                            ' The address is read as the driver number before the first "." and up
                            ' to three characters after it as the slot, e.g. "4.012" gives driver
                            ' 4 and slot 12 once converted to Short.
                            Slot_No = InStr(Website, ".")
                            Driver_No = Left(Website, Slot_No - 1)
                            Slot_No = Mid(Website, Slot_No + 1, 3)
                            'This command moves the User Names into the RAD
                            DynScrn_Req(RemotePath & "\Drivers\" & Driver_No, "351 " & Slot_No & " ^" & OutStr & "^", "")
                            'This command moves the PC_Tokens into the RAD
                            DynScrn_Req(RemotePath & "\Drivers\" & Driver_No, "352 " & Slot_No & " " & PC_Tokens, "")
                            'This command moves the controller file to the RAD
                            DynScrn_Req(RemotePath & "\Drivers\" & Driver_No, "353 " & Slot_No & " " & Controllers, "")
                    End Select
                    ' gbl_errnum is reset after each address before the next db_err_proc check.
                    gbl_errnum = 0
                    rsTmp.MoveNext()
                Loop
                rsTmp.Close()
            End If
            rsTmp1.Close()
            rsTmp2.MoveNext()
        End While
        rsTmp2.Close()

        ' The cursor and progress message are reset only on this normal finish.
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Arrow
        DLMeter_MSG = ""
        Exit Sub

ERROR_HANDLER:
        ' Resume Next continues at the statement after the one that failed, so the loops go on
        ' with the next field, row or region.
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub

End Class
