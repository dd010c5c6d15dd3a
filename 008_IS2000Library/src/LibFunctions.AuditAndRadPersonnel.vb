' Writes audit rows to the audits table and pushes one person's access settings to a region's slot
' file and its controllers. Audit_Log builds an INSERT whose date and time literals depend on
' SQL_Server, then runs it on DB_Audits. Is_RAD_Personnel reads a person's record for one region
' and finds or claims a numbered slot in the Personnel<region>.rad file under RemotePath. It
' writes the person's areas, group and passcode into that slot, then sends three numbered commands
' to each matching controller through DynScrn_Req. Token_Format normalizes the tokens placed in
' the second of those commands.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports System.Math
Imports Microsoft.Win32


Partial Public Class LibFunctions
	Public Sub Audit_Log(ByVal mi As Short, ByVal cmd As Short, ByRef d As String, Optional ByRef u As String = "", Optional ByRef cn As String = "")
		On Error GoTo ERR_
		Dim SQL_Command, sql_date, sql_time As String
        SQL_Command = "" : sql_date = "" : sql_time = ""
        ' With SQL_Server 0 the date is a #yyyy-MM-dd# literal. Otherwise it is a quoted yyyyMMdd
        ' string, and sql_time is filled only in that case, because every statement after Else on
        ' a single-line If belongs to the Else.
        If SQL_Server = 0 Then sql_date = "#" & CDate(Now).ToString("yyyy-MM-dd") & "#" Else sql_date = "'" & CDate(Now).ToString("yyyyMMdd") & "'" : sql_time = "'" & VB.Format$(Now, "yyyy-MM-dd HH:mm:ss") & "'"
        ' d, u and cn are ByRef, so these defaults are written back to the caller's variables; an
        ' empty data string becomes a single space.
        If d = "" Then d = " "
		If u = "" Then u = UserName
		If cn = "" Then cn = ComputerName
		SQL_Command = "INSERT INTO audits ([date], [time], time_num, time_string, module_id, module_description, [command], [data], [user], [computername]) "
		Select Case SQL_Server
			Case 2
				' time_num is HHmm.ss as a number, so 14:35:07 gives 1435.07. This branch converts
				' the time with To_Date and the hh24:mi:ss mask. Single quotes in the data, user
				' and computer name are doubled so they stay inside their literals.
				SQL_Command = SQL_Command & "VALUES (" & sql_date & ",To_Date('" & CDate(Now).ToString("HH:mm:ss") & "','hh24:mi:ss')," & CDate(Now).ToString("HHmm.ss") & "," & Chr(39) & CDate(Now).ToString("HH:mm:ss") & Chr(39) & "," & mi & "," & Chr(39) & Resource_Str(mi) & Chr(39) & "," & Chr(39) & Resource_Str(cmd) & Chr(39) & "," & Chr(39) & Replace(d, "'", "''") & Chr(39) & "," & Chr(39) & Replace(u, "'", "''") & Chr(39) & "," & Chr(39) & Replace(cn, "'", "''") & Chr(39) & ") "
			Case 4
				' This branch uses sql_time, the full yyyy-MM-dd HH:mm:ss string set above, for
				' the time column.
				SQL_Command = SQL_Command & "VALUES (" & sql_date & "," & sql_time & "," & CDate(Now).ToString("HHmm.ss") & "," & Chr(39) & CDate(Now).ToString("HH:mm:ss") & Chr(39) & "," & mi & "," & Chr(39) & Resource_Str(mi) & Chr(39) & "," & Chr(39) & Resource_Str(cmd) & Chr(39) & "," & Chr(39) & Replace(d, "'", "''") & Chr(39) & "," & Chr(39) & Replace(u, "'", "''") & Chr(39) & "," & Chr(39) & Replace(cn, "'", "''") & Chr(39) & ") "
			Case Else
				SQL_Command = SQL_Command & "VALUES (" & sql_date & "," & Chr(39) & CDate(Now.ToString("HH:mm:ss")) & Chr(39) & "," & CDate(Now).ToString("HHmm.ss") & "," & Chr(39) & CDate(Now).ToString("HH:mm:ss") & Chr(39) & "," & mi & "," & Chr(39) & Resource_Str(mi) & Chr(39) & "," & Chr(39) & Resource_Str(cmd) & Chr(39) & "," & Chr(39) & Replace(d, "'", "''") & Chr(39) & "," & Chr(39) & Replace(u, "'", "''") & Chr(39) & "," & Chr(39) & Replace(cn, "'", "''") & Chr(39) & ") "
		End Select
		' TSQL is applied to the finished statement before it runs on DB_Audits.
		DB_Audits.Execute(TSQL(SQL_Command))
        Exit Sub
' The error is shown and execution resumes at the next statement, so a failed insert does not stop
' the caller.
ERR_:   SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub
    Public Function Token_Format(ByVal tf As String) As String
        ' Returns a properly formatted 10-digit token/card-pin number
        On Error Resume Next
        Token_Format = ""
        On Error GoTo ERR_
        Dim w As String = ""
        Dim x As String = ""
        w = tf : x = ""
        x = w
        ' Empty input, or input starting with six F characters, becomes ten F characters. Anything
        ' else is right-padded with zeros and cut to ten, so "1A2B" gives "1A2B000000", a
        ' twelve-character value keeps its first ten, and every normal result is ten characters
        ' long.
        If Left$(x, 6) <> "FFFFFF" Then
            If x <> "" Then x = Left$(x & "0000000000", 10) Else x = "FFFFFFFFFF"
        Else
            x = "FFFFFFFFFF"
        End If
        Token_Format = x
        Exit Function
ERR_:   Resume Next
    End Function
    ''' <summary>
    ''' cidx is a personnel id and rgn a region. The record comes from DB_Access, the slot file is
    ''' Personnel&lt;rgn&gt;.rad under RemotePath, and commands go to every controller listed for
    ''' the region.
    ''' </summary>
    Public Sub Is_RAD_Personnel(ByVal cidx As Double, ByVal rgn As Short)
        On Error GoTo ERR_
        Dim rsCards As ADODB.Recordset
        Dim rsControllers As ADODB.Recordset, controller_addr As String
        Dim cardnum, Last_Cn As String
        Dim pos1 As Short, i As Integer
        Dim sql_fields_str As String = ""
        Dim user_flag As Short
        Dim usr_cn, sq1, temp_str As String
        Dim cn, d_cn As Short
        Dim is_master As Boolean
        Dim RT_Usr As Card_Name
        Dim RT_Auth As Card_Privileges
        Dim RT_Alarm As Card_Alarm_Privileges
        Dim Dcode, cnt As Integer
        Dim new_user_flag As Boolean = True
        rsCards = New ADODB.Recordset
        rsCards.ActiveConnection = DB_Access
        rsCards.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rsCards.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rsCards.CursorLocation = CursorLocationEnum.adUseClient
        sql_fields_str = "personnel.master_id,personnel.first_name,personnel.last_name,personnel.card_number,personnel.card_type, personnel.user_flag, personnel.re_issue_code, personnel.p_i_n, personnel.trigger_code, personnel.activate_date, personnel.de_activate_date, personnel.vacation_start_date, personnel.vacation_stop_date, personnel.temp_start_date, personnel.temp_stop_date, personnel.use_limit, personnel_rec.region, personnel.card_number2,personnel_rec.area1,personnel_rec.area2,personnel_rec.area3,personnel_rec.area4,personnel_rec.area5,personnel_rec.area6,personnel_rec.area7,personnel_rec.area8,personnel_rec.user_group"
        ' The inner join yields a row only when the person has a personnel_rec row for this
        ' region. With no row, the sub takes the final Else and returns.
        rsCards.Open(TSQL("select " & sql_fields_str & " from personnel_rec INNER JOIN personnel ON personnel_rec.record_id = personnel.id where personnel.id = " & cidx & " and personnel_rec.region =" & rgn))
        If rsCards.EOF = False Then
            cardnum = "" & rsCards.Fields("Card_Number").Value
            user_flag = CShort(rsCards.Fields("user_flag").Value)
            ' Only the last character of mDec2Bin's result is kept, and only a value of 1 later
            ' turns on areas, group and passcode.
            user_flag = Val(Right$("0" & mDec2Bin(user_flag), 1))
            ' For a sub-user, cardnum stays the sub-user's own card, but the recordset is reopened
            ' on the master's row. The name, areas, passcode and re-issue code below therefore
            ' come from the master. usr_cn becomes the master's card, with blank or 0 replaced by
            ' 65535.
            If rsCards.Fields("card_type").Value = "[Sub-User]" Then
                is_master = False
                cidx = CDbl((rsCards.Fields("master_id").Value))
                rsCards.Close()
                rsCards.Open(TSQL("select " & sql_fields_str & " from personnel_rec INNER JOIN personnel ON personnel_rec.record_id = personnel.id where personnel.id = " & cidx & " and personnel_rec.region =" & rgn))
                usr_cn = CStr(rsCards.Fields("card_number").Value)
                If usr_cn = "" Or usr_cn = "0" Then usr_cn = "65535"
            Else
                is_master = True
                If cardnum = "" Or cardnum = "0" Then cardnum = "65535"
                usr_cn = cardnum
            End If
            ' Slots 1 to 249 are sections in the .rad file. A master matches on its Master key. A
            ' sub-user first finds its master's slot and stops if its card is already in Sub1 to
            ' Sub3. Otherwise it takes the first empty of Sub1 and Sub2, or overwrites Sub3 when
            ' both are filled.
            For i = 1 To 249
                If is_master Then
                    If cardnum = read_info(RemotePath & "\Personnel" & rgn & ".rad", CStr(i), "Master", False) Then
                        RT_Usr.User_ID = CShort(i)
                        new_user_flag = False
                        Exit For
                    End If
                Else
                    If usr_cn = read_info(RemotePath & "\Personnel" & rgn & ".rad", CStr(i), "Master", False) Then
                        RT_Usr.User_ID = CShort(i)
                        If cardnum = read_info(RemotePath & "\Personnel" & rgn & ".rad", CStr(i), "Sub1", False) Then new_user_flag = False : Exit For
                        If cardnum = read_info(RemotePath & "\Personnel" & rgn & ".rad", CStr(i), "Sub2", False) Then new_user_flag = False : Exit For
                        If cardnum = read_info(RemotePath & "\Personnel" & rgn & ".rad", CStr(i), "Sub3", False) Then new_user_flag = False : Exit For
                        If Val("0" & read_info(RemotePath & "\Personnel" & rgn & ".rad", CStr(i), "Sub1", False)) = 0 Then
                            write_info(CStr(i), "Sub1", cardnum, RemotePath & "\Personnel" & rgn & ".rad")
                            new_user_flag = False : Exit For
                        ElseIf Val("0" & read_info(RemotePath & "\Personnel" & rgn & ".rad", CStr(i), "Sub2", False)) = 0 Then
                            write_info(CStr(i), "Sub2", cardnum, RemotePath & "\Personnel" & rgn & ".rad")
                            new_user_flag = False : Exit For
                        Else
                            write_info(CStr(i), "Sub3", cardnum, RemotePath & "\Personnel" & rgn & ".rad")
                            new_user_flag = False : Exit For
                        End If
                    End If
                End If
            Next
            'no new_user_flag.. look for first available master # and use that
            If new_user_flag Then
                ' This runs only when no slot matched. A master claims the first slot whose Master
                ' value reads as 0 or empty. A sub-user whose master holds no slot leaves at i = 1
                ' without writing anything.
                For i = 1 To 249
                    If is_master Then
                        If Val("0" & read_info(RemotePath & "\Personnel" & rgn & ".rad", CStr(i), "Master", False)) = 0 Then
                            write_info(CStr(i), "Master", usr_cn, RemotePath & "\Personnel" & rgn & ".rad")
                            RT_Usr.User_ID = CShort(i)
                            Exit For
                        End If
                    Else
                        rsCards.Close()
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
                        DLMeter_MSG = ""
                        Exit Sub

                    End If
                Next
                ' If the loop finishes without Exit For, i ends at 250, meaning every Master slot
                ' is taken.
                If i > 249 Then
                    rsCards.Close()
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
                    DLMeter_MSG = ""
                    Exit Sub
                End If
            End If
            RT_Usr.User_Name = rsCards.Fields("first_name").Value & " " & rsCards.Fields("last_name").Value
            ' A name over 16 characters becomes the first initial plus the last name, all in upper
            ' case. For example, 11 and 10 letter names (22 characters with the space) give a
            ' 12-character result.
            If Len(RT_Usr.User_Name) > 16 Then RT_Usr.User_Name = UCase(Left$(rsCards.Fields("first_name").Value, 1) & " " & rsCards.Fields("last_name").Value)
            ' Padding to exactly 16 means any shorter name now ends in spaces.
            RT_Usr.User_Name = Left$(RT_Usr.User_Name & Space(16), 16)
            ' The re-issue code becomes two hex digits, so 10 gives "0A".
            temp_str = Right$("00" & Hex(Val("0" & rsCards.Fields("re_issue_code").Value)), 2)
            ' cardnum was already replaced for masters, so this branch is reached by a sub-user
            ' whose own card is blank or 0.
            If Val("0" & cardnum) = 0 Then
                RT_Auth.Master_Token = "65535"
            Else
                ' The two re-issue digits are followed by usr_cn as four hex digits, so re-issue
                ' 10 and card 1234 give "0A04D2". A master whose blank card became 65535 ends in
                ' "FFFF".
                RT_Auth.Master_Token = temp_str & Right$("0000" & Hex(Val("0" & usr_cn)), 4)
            End If
            If user_flag = 1 Then
                ' Hex adds no padding, so 12 gives "C" and 200 gives "C8". The 305 command later
                ' joins the areas in pairs with no separator between them.
                RT_Auth.Area1 = Hex(Val("0" & rsCards.Fields("area1").Value))
                RT_Auth.Area2 = Hex(Val("0" & rsCards.Fields("area2").Value))
                RT_Auth.Area3 = Hex(Val("0" & rsCards.Fields("area3").Value))
                RT_Auth.Area4 = Hex(Val("0" & rsCards.Fields("area4").Value))
                RT_Auth.Area5 = Hex(Val("0" & rsCards.Fields("area5").Value))
                RT_Auth.Area6 = Hex(Val("0" & rsCards.Fields("area6").Value))
                RT_Auth.Area7 = Hex(Val("0" & rsCards.Fields("area7").Value))
                RT_Auth.Area8 = Hex(Val("0" & rsCards.Fields("area8").Value))
                RT_Auth.UserGroup = CShort(Val("0" & rsCards.Fields("User_Group").Value))
                RT_Auth.Passcode = "" : RT_Auth.Passcode = Trim$("" & rsCards.Fields("p_i_n").Value)
                ' A passcode shorter than three characters, including an empty one, is sent as
                ' DISABLE.
                If Len(RT_Auth.Passcode) < 3 Then RT_Auth.Passcode = "DISABLE"
            Else
                RT_Auth.Area1 = "0"
                RT_Auth.Area2 = "0"
                RT_Auth.Area3 = "0"
                RT_Auth.Area4 = "0"
                RT_Auth.Area5 = "0"
                RT_Auth.Area6 = "0"
                RT_Auth.Area7 = "0"
                RT_Auth.Area8 = "0"
                RT_Auth.UserGroup = 0
                RT_Auth.Passcode = "DISABLE"
            End If
            ' The Auth, UserGroup and Passcode keys go under section i, so i must still hold the
            ' slot found by the loops above. If all 249 Master slots are taken, the sub returns
            ' before reaching these writes.
            write_info(CStr(i), "Auth1", RT_Auth.Area1, RemotePath & "\Personnel" & rgn & ".rad")
            write_info(CStr(i), "Auth2", RT_Auth.Area2, RemotePath & "\Personnel" & rgn & ".rad")
            write_info(CStr(i), "Auth3", RT_Auth.Area3, RemotePath & "\Personnel" & rgn & ".rad")
            write_info(CStr(i), "Auth4", RT_Auth.Area4, RemotePath & "\Personnel" & rgn & ".rad")
            write_info(CStr(i), "Auth5", RT_Auth.Area5, RemotePath & "\Personnel" & rgn & ".rad")
            write_info(CStr(i), "Auth6", RT_Auth.Area6, RemotePath & "\Personnel" & rgn & ".rad")
            write_info(CStr(i), "Auth7", RT_Auth.Area7, RemotePath & "\Personnel" & rgn & ".rad")
            write_info(CStr(i), "Auth8", RT_Auth.Area8, RemotePath & "\Personnel" & rgn & ".rad")
            write_info(CStr(i), "UserGroup", CStr(RT_Auth.UserGroup), RemotePath & "\Personnel" & rgn & ".rad")
            write_info(CStr(i), "Passcode", RT_Auth.Passcode, RemotePath & "\Personnel" & rgn & ".rad")
            ' Get_SubUsers receives the region, the master id, the slot, the re-issue hex and the
            ' three Subuser fields that the 304 command sends.
            Get_SubUsers(rgn, cidx, RT_Usr.User_ID, temp_str, RT_Auth.Subuser1, RT_Auth.Subuser2, RT_Auth.Subuser3)
            rsControllers = New ADODB.Recordset
            rsControllers.ActiveConnection = DB_Hardware
            rsControllers.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rsControllers.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rsControllers.CursorLocation = CursorLocationEnum.adUseClient
            rsControllers.Open(TSQL("select address from regions where region_id = " & rgn))
            gbl_errnum = 0
            Do While rsControllers.EOF = False
                ' db_err_proc is checked before each row and can end the loop; gbl_errnum is
                ' cleared again after each controller.
                If db_err_proc() Then Exit Do
                controller_addr = rsControllers.Fields("address").Value
                ' Only controllers whose type is 11000 to 11003 receive commands; every other type
                ' is skipped.
                Select Case Val("0" & CStr(Return_Controller_Type(controller_addr)))
                    Case 11000, 11001, 11002, 11003
                        ' The address is split at the first dot, so "5.012" gives driver folder 5
                        ' and device number 12, since d_cn is a Short and Mid$ takes at most three
                        ' characters.
                        pos1 = InStr(controller_addr, ".")
                        cn = Left$(controller_addr, pos1 - 1)
                        d_cn = Mid$(controller_addr, pos1 + 1, 3)
                        ' A name containing any space is wrapped in ^ characters. Because of the
                        ' padding, this includes every name shorter than 16 characters.
                        If InStr(RT_Usr.User_Name, " ") Then
                            DynScrn_Req(RemotePath & "\Drivers\" & cn, "303 " & d_cn & " " & RT_Usr.User_ID & " ^" & RT_Usr.User_Name & "^", "")
                        Else
                            DynScrn_Req(RemotePath & "\Drivers\" & cn, "303 " & d_cn & " " & RT_Usr.User_ID & " " & RT_Usr.User_Name, "")
                        End If
                        ' Each token passes through Token_Format, so all four token fields are ten
                        ' characters.
                        DynScrn_Req(RemotePath & "\Drivers\" & cn, "304 " & d_cn & " " & RT_Usr.User_ID & " " & Token_Format(RT_Auth.Master_Token) & " " & Token_Format(RT_Auth.Subuser1) & " " & Token_Format(RT_Auth.Subuser2) & " " & Token_Format(RT_Auth.Subuser3), "")
                        DynScrn_Req(RemotePath & "\Drivers\" & cn, "305 " & d_cn & " " & RT_Usr.User_ID & " " & RT_Auth.Passcode & " " & RT_Auth.UserGroup & " " & RT_Auth.Area1 & RT_Auth.Area2 & " " & RT_Auth.Area3 & RT_Auth.Area4 & " " & RT_Auth.Area5 & RT_Auth.Area6 & " " & RT_Auth.Area7 & RT_Auth.Area8, "")
                End Select
                gbl_errnum = 0
                rsControllers.MoveNext()
            Loop
        Else
            rsCards.Close()
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            DLMeter_MSG = ""
            Exit Sub
        End If
        ' Every return path restores the arrow cursor and clears DLMeter_MSG.
        rsCards.Close()
        rsControllers.Close()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
        DLMeter_MSG = ""
        Exit Sub
' The error is shown and execution resumes at the next statement, so the remaining writes and
' commands still run.
ERR_:   SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub

End Class
