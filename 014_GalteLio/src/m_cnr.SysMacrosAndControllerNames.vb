' Runs the system-side commands of a stored macro for one controller, and reads this driver's
' controller records from the hardware database. Execute_SysMacro fetches the macro's rows from
' the macros table and dispatches on each row's command number. Depending on the command, it sends
' a text request to another driver through PEL.DynScrn_Req, copies a command file, or writes an
' INI-style request file under RemotePath and starts is2_shell on it. Refresh_Controller_Name and
' DoorCount both query the controllers table by addresses that begin with this driver's Driver_ID.
' Execute_SysMacro and DoorCount reset the shared gbl_errnum before walking their rows.
Option Strict Off
Option Explicit On

Imports ADODB


Partial Module m_cnr

    ''' <summary>
    ''' m is the macro id and src the controller address; only rows whose command is one of the
    ''' handled numbers are fetched, so other command numbers in the same macro are not read here.
    ''' </summary>
    Sub Execute_SysMacro(ByVal m As Short, ByVal src As String)
        ' Any failing step is logged; an error within a row skips the rest of that row, so one bad
        ' row does not stop the remaining rows.
        On Error GoTo err_SysMacro
        ' True only while a row is being processed, which lets the error handler choose between
        ' jumping to NextRow and resuming after the failing statement.
        Dim rowBusy As Boolean = False

        Dim rs As Recordset
        Dim CMD As String = ""
        Dim ret As Integer
        Dim m2, Size, Loc, loc2 As Short
        Dim str, id, File_Name As String

        ' In stand-alone mode nothing is read or sent.
        If StandAlone_Mode Then
            Exit Sub
        End If

        Dim p1 As String = ""
        Dim ctrl As String = ""
        Dim rs2 As ADODB.Recordset

        rs = New Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        ' Single quotes in src are doubled so the address stays inside its string literal, and m
        ' passes through CInt so only a number reaches the query.
        rs.Open(TSQL("select address,property1,property2,property3,command,message from macros where macro_id = " & CInt(m) & " and controller_address = '" & Replace(src, "'", "''") & "' and (command=2 or command=3 or command=4 or command=19 or command =26 or command=30 or command =31 or command = 33 or command = 34 or command =35 or command=36)"))

        gbl_errnum = 0

        Do While rs.EOF = False
            ' Leaves the loop as soon as db_err_proc returns True, before the row is used.
            If db_err_proc() Then Exit Do
            rowBusy = True

            CMD = Val("0" & rs.Fields("command").Value)
            ' p1 starts each row as the macro's description, which command 26 uses as the email
            ' subject; the address-based cases overwrite it.
            p1 = r_Macro("Description", "macro_descriptions", src, m)

            Select Case Val("0" & CMD)
                ' Addresses read as controller.panel.rest, and requests go only to a driver other
                ' than this one. For example, "5.12.O3" with property1 7 under command 2 gives
                ' ctrl "5", loc2 12 and Size 3 (from the text after "O"), and sends "002
                ' 0Ecn00300007" & "00012". If there is no second dot, Left gets a negative length
                ' and raises an error, which skips the row.
                Case 2 To 4
                    p1 = "" & rs.Fields("address").Value
                    ctrl = p1
                    m2 = InStr(ctrl, ".")
                    ctrl = Left(ctrl, m2 - 1)
                    Loc = (InStr(m2 + 1, p1, "."))
                    loc2 = Mid(Left(p1, Loc - 1), m2 + 1)
                    If Driver_ID <> CDbl(ctrl) Then
                        ctrl = RemotePath & "\Drivers\" & ctrl
                        ' property1 is padded to five digits only for command 2; command 3 sends
                        ' zeros in its place.
                        Loc = CShort(rs.Fields("property1").Value)

                        Select Case CMD
                            Case 2
                                Size = InStr(p1, "O")
                                Size = Val("0" & Mid(p1, Size + 1))
                                PEL.DynScrn_Req(ctrl, "002 0Ecn" & Right$("000" & Size, 3) & Right$("00000" & Loc, 5) & "00" & Right$("000" & loc2, 3))
                            Case 3
                                Size = InStr(p1, "O")
                                Size = Val("0" & Mid(p1, Size + 1))

                                PEL.DynScrn_Req(ctrl, "002 0Ecn" & Right$("000" & Size, 3) & "0000000" & Right$("000" & loc2, 3))
                            Case 4
                                Size = InStr(p1, "O")
                                Size = Val("0" & Mid(p1, Size + 1))
                                PEL.DynScrn_Req(ctrl, "002 09cf" & Right$("000" & Size, 3) & "00" & Right$("000" & loc2, 3))
                        End Select
                    End If
                Case 30
                    p1 = "" & rs.Fields("address").Value
                    ctrl = p1
                    m2 = InStr(ctrl, ".")
                    ctrl = Left(ctrl, m2 - 1)
                    If Driver_ID <> CDbl(ctrl) Then
                        Loc = InStr(m2 + 1, p1, ".")
                        loc2 = Mid(Left(p1, Loc - 1), m2 + 1)
                        ' Here Size is the last character of the address, not the number after
                        ' "O".
                        Size = Right(p1, 1)
                        ctrl = RemotePath & "\Drivers\" & ctrl

                        Loc = Val("0" & rs.Fields("property3").Value)
                        If Loc > 0 Then
                            Loc = 1
                        End If

                        ' Loc is now a 0/1 flag, property2 is padded to five digits, and message
                        ' is padded with spaces or cut to exactly 32 characters. property1 goes in
                        ' unpadded, so its width varies with its value.
                        PEL.DynScrn_Req(ctrl, "002 2Edm" & CStr(Size) & Val("0" & rs.Fields("property1").Value) & CStr(Loc) & Right("00000" & rs.Fields("property2").Value, 5) & Left(rs.Fields("message").Value & Space(32), 32) & "00" & Right$("000" & loc2, 3))
                    End If
                Case 19
                    id = "" & rs.Fields("message").Value
                    If Display_MCS Then Call Add_List("Command File- " & id)
                    ' message names a file in LocalPath\Data that is copied into the Commands
                    ' folder under a cf…cm0 name built from utag().
                    FileCopy(LocalPath & "\Data\" & id, LocalPath & "\Commands\cf" & utag() & ".cm0")

                Case 26
                    'SEND EMAIL
                    id = "" & rs.Fields("message").Value
                    ' The request file is an INI-style file in RemotePath whose OS section tells
                    ' is2_shell what to do; its name combines ComputerName and IS2_Lib.lastmod.
                    File_Name = ComputerName & "_email" & IS2_Lib.lastmod & ".IS2"

                    ret = WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & File_Name)
                    ret = WritePrivateProfileString("OS", "To", id, RemotePath & "\" & File_Name)
                    ret = WritePrivateProfileString("OS", "Subject", p1, RemotePath & "\" & File_Name)
                    ' CMD is reused here for the body text after dispatch, so an error from this
                    ' point on reports that text in errName instead of the command number.
                    CMD = "IS2000 executed Macro " & Chr(34) & p1 & Chr(34)
                    ret = WritePrivateProfileString("OS", "Body", CMD, RemotePath & "\" & File_Name)

                    ' is2_shell is started hidden and not waited for; ret receives its process id.
                    ret = Shell(RemotePath & "\is2_shell " & File_Name, vbHide)

                Case 31
                    'RUN A SHELL
                    id = "" & rs.Fields("message").Value

                    File_Name = ComputerName & "_shell" & IS2_Lib.lastmod & ".IS2"

                    ret = WritePrivateProfileString("OS", "Command", "Shell", RemotePath & "\" & File_Name)
                    ret = WritePrivateProfileString("OS", "Path", id, RemotePath & "\" & File_Name)
                    ret = Shell(RemotePath & "\is2_shell " & File_Name, vbHide)

                Case 33
                    'RUN URL
                    id = "" & rs.Fields("message").Value
                    File_Name = ComputerName & "_url" & IS2_Lib.lastmod & ".IS2"

                    ret = WritePrivateProfileString("OS", "Command", "URL", RemotePath & "\" & File_Name)
                    ret = WritePrivateProfileString("OS", "URL", id, RemotePath & "\" & File_Name)
                    ret = Shell(RemotePath & "\is2_shell " & File_Name, vbHide)

                    If Display_MCS Then Call Add_List(src & ":" & id)

                Case 34
                    ctrl = rs.Fields("address").Value
                    str = ctrl

                    ' Unlike the other address cases, no Driver_ID check is made here. The
                    ' controller type picks the text syntax, and property2 values 1 to 3 pick the
                    ' action; any other type or value sends nothing. For example, "5.12" with Loc
                    ' 4, type 17000 and property2 1 sends "001 012 !C04,NN".
                    ret = IS2_Lib.Return_Controller_Type(str)
                    m2 = InStr(str, ".")
                    ctrl = RemotePath & "\Drivers\" & Left(str, m2 - 1)

                    Loc = rs.Fields("property1").Value

                    Select Case ret
                        Case 17000
                            Select Case rs.Fields("property2").Value
                                Case 1
                                    PEL.DynScrn_Req(ctrl, "001 " & Right("000" & Mid(str, m2 + 1, 4), 3) & " !C" & Right("00" & Loc, 2) & ",NN")
                                Case 2
                                    PEL.DynScrn_Req(ctrl, "001 " & Right("000" & Mid(str, m2 + 1, 4), 3) & " !C" & Right("00" & Loc, 2) & ",YY")
                                Case 3
                                    PEL.DynScrn_Req(ctrl, "001 " & Right("000" & Mid(str, m2 + 1, 4), 3) & " !O" & Right("00" & Loc, 2) & ",")
                            End Select

                        Case 18000
                            Select Case rs.Fields("property2").Value
                                Case 1
                                    PEL.DynScrn_Req(ctrl, "001 " & Right("000" & Mid(str, m2 + 1, 4), 3) & " ARM " & Right("00" & Loc, 2))
                                Case 2
                                    PEL.DynScrn_Req(ctrl, "001 " & Right("000" & Mid(str, m2 + 1, 4), 3) & " ARM1 " & Right("00" & Loc, 2))
                                Case 3
                                    PEL.DynScrn_Req(ctrl, "001 " & Right("000" & Mid(str, m2 + 1, 4), 3) & " DISARM " & Right("00" & Loc, 2))
                            End Select
                    End Select

                Case 35

                    ctrl = rs.Fields("address").Value


                    ' The device address is the macro address plus ".C" and property1, so "5.12"
                    ' with 3 becomes "5.12.C3".
                    str = ctrl & ".C" & Val("0" & rs.Fields("property1").Value)

                    rs2 = New ADODB.Recordset
                    rs2.ActiveConnection = DB_Hardware
                    rs2.CursorType = CursorTypeEnum.adOpenForwardOnly
                    rs2.LockType = LockTypeEnum.adLockOptimistic
                    rs2.CursorLocation = CursorLocationEnum.adUseClient

                    rs2.Open(TSQL("select alarm_message from devices where address = '" & Replace(str, "'", "''") & "'"))


                    gbl_errnum = 0

                    ' The device's alarm_message goes with property2 and 30000 to PEL.Video_CMD,
                    ' and the returned text is sent as a URL request, as in command 33. If no
                    ' device matches, nothing is sent.
                    If rs2.EOF = False Then
                        str = "" & rs2.Fields("alarm_message").Value

                        id = "" & PEL.Video_CMD(Val("0" & rs.Fields("property2").Value), 30000, str)

                        str = ComputerName & "_url" & IS2_Lib.lastmod & ".IS2"
                        ret = WritePrivateProfileString("OS", "Command", "URL", RemotePath & "\" & str)
                        ret = WritePrivateProfileString("OS", "URL", id, RemotePath & "\" & str)
                        ret = Shell(RemotePath & "\is2_shell " & str, vbHide)
                    End If

                    rs2.Close()

                Case 36
                    id = "" & rs.Fields("message").Value
                    p1 = "" & rs.Fields("address").Value
                    ctrl = p1
                    m2 = InStr(ctrl, ".")
                    ctrl = Left(ctrl, m2 - 1)
                    Loc = (InStr(m2 + 1, p1, "."))
                    loc2 = Mid(Left(p1, Loc - 1), m2 + 1)
                    If Driver_ID <> CDbl(ctrl) Then
                        ctrl = RemotePath & "\Drivers\" & ctrl
                        ' message is inserted verbatim between the "005 " prefix and the
                        ' three-digit loc2.
                        PEL.DynScrn_Req(ctrl, "005 " & id & Right$("000" & loc2, 3))
                    End If

            End Select
' The error handler lands here for a failing row. rs2 is closed if an error during command 35 left
' it open, so it is not still open when a later row reuses it.
NextRow:    rowBusy = False
            If rs2 IsNot Nothing AndAlso rs2.State <> ADODB.ObjectStateEnum.adStateClosed Then rs2.Close()
            rs.MoveNext()
        Loop
        rs.Close()

        Exit Sub
err_SysMacro:
        errName = "err_SysMacro:  Command=" & CMD
        show_err("Execute_SysMacro:  " & Err.Description)
        ' An error outside a row, such as while opening the query, resumes at the next statement
        ' instead.
        If rowBusy Then Resume NextRow Else Resume Next
    End Sub
    ''' <summary>
    ''' Loads the description of this driver's controller cnr (address Driver_ID.cnr) into
    ''' Controller(cnr).Description. Errors are ignored, and when no row matches, the old
    ''' description stays.
    ''' </summary>
    Public Sub Refresh_Controller_Name(ByVal cnr As Integer)
        On Error Resume Next

        Dim rs As Recordset
        rs = New Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        rs.Open("select description,address from controllers where address = '" & Driver_ID & "." & cnr & "'")
        If rs.EOF = False Then
            Controller(cnr).Description = "" & rs.Fields("description").Value
        End If
        rs.Close()
    End Sub
    ''' <summary>
    ''' Counts doors across every controller whose address starts with Driver_ID and a dot. Dialect
    ''' 2 counts as two doors, and any other or empty dialect counts as one; for example, dialects
    ''' 2, 0 and 2 give 5.
    ''' </summary>
    Function DoorCount() As Integer
        On Error GoTo err_doorcount

        Dim rs As Recordset
        Dim cnt As Integer = 0

        rs = New Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        rs.Open("select dialect,address from controllers where address like '" & Driver_ID & ".%'")

        gbl_errnum = 0
        While (rs.EOF = False)
            ' Stops counting once gbl_errnum is above zero, returning the count reached so far.
            If gbl_errnum > 0 Then
                Exit While
            End If


            Select Case (Val("0" & rs.Fields("dialect").Value))
                Case 2
                    cnt = cnt + 2
                Case Else
                    cnt += 1
            End Select

            rs.MoveNext()
        End While
        rs.Close()


        DoorCount = cnt
        Exit Function

err_doorcount:
        show_err("DoorCount:  " & Err.Description)
        ' Error 91 ends the function before DoorCount is assigned, so it returns 0; other errors
        ' resume at the next statement.
        If Err.Number = 91 Then
            Exit Function
        End If
        Resume Next
    End Function

End Module
