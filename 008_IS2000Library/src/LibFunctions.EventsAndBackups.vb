Imports System.IO
Imports System.Runtime.CompilerServices

Imports ADODB


Partial Public Class LibFunctions

#Region "Client"

    ''' <summary>
    ''' Turns a controller event into its outputs, and reads or writes the single rows that support
    ''' them. Create_Event sorts the event by its log type: it may drop an e-mail command file in
    ''' RemotePath, send alarm types to Create_Alarm, insert log-type 103 rows into the events
    ''' table, and build a tab-separated display line for Write_EventAlarm. Write_EventAlarm writes
    ''' the text to a local file and copies it to RemotePath\Events; Write_EventMan queues lines,
    ''' and ProcessEventUpdate drains that queue through Write_EventAlarm under
    ''' _eventProcessingLock. Create_Event changes its ByRef arguments ad, n and ed, so callers see
    ''' the altered values. The other functions use ADODB recordsets on RTEvents, Bosch_Users,
    ''' personnel and Backup_Info.
    ''' </summary>
    Public Sub Create_Event(a As String, ByRef ad As String, dev As String, e As String, ByRef ed As String, ByRef n As String, d As String)

        ' Any error is shown through SHOW_ERR with Error_Flag set to 2 for that call only, then
        ' execution resumes at the next statement, so one failed step does not stop the later
        ' ones.
        On Error GoTo lCreate_Event_Err

        Dim f, h, i As String
        Dim j, k, del, t, v As String
        Dim l As String
        Dim ti As String
        Dim c, nm, st As String
        Dim qa, qdev, qe, qed, qd As String

        Dim eSend, rslt As String
        Dim eMail, eBody, eSubject As String
        Dim eRegion As Short

        Dim x As Short

        j = ""
        del = ""
        t = ""
        v = ""
        f = ""
        i = ""
        h = ""
        l = ""
        ti = ""
        c = ""
        nm = ""
        st = ""

        eRegion = 0

        ' t is the N prefix placed before the quoted text columns, used only when SQL_Server is 1.
        If SQL_Server = 1 Then
            t = "N"
        Else
            t = ""
        End If

        ' j is the time text and k is the hour and minute for time_num; 14:05:09 gives j
        ' "14:05:09" and k "1405".
        j = Now.ToString("HH:mm:ss")
        k = Now.ToString("HHmm")
        v = Now.ToString("MMM dd, yyyy") & "  " & j

        ' ad and n go into the SQL below without doubling quotes, so their single quotes are
        ' removed here and each is cut to 50 characters; being ByRef, the caller gets them back
        ' changed.
        ad = Left(Replace(ad, "'", ""), 50)
        n = Left(Replace(n, "'", ""), 50)

        x = Log_Type_Return(e)

        ' del is the date literal: #yyyy-MM-dd# when SQL_Server is 0, otherwise a quoted yyyyMMdd
        ' string.
        If SQL_Server = 0 Then
            del = "#" & Now.ToString("yyyy-MM-dd") & "#"
        Else
            del = "'" & Now.ToString("yyyyMMdd") & "'"
        End If

        'Check EMail Status
        eSend = ""
        eMail = ""
        eBody = ""
        eSubject = ""

        eSend = Email_Return(e)
        ' An empty result or "999" skips mailing; otherwise the recipient is used only if it
        ' contains a dot and is longer than five characters.
        If eSend = "" Or eSend = "999" Then GoTo NoEMail_send

        If InStr(eSend, ".") > 0 And Len(eSend) > 5 Then
            v = Replace(v, vbCr, "")
            v = Replace(v, vbLf, "")


            eMail = ReadSys2("EMail", "From", 0)
            eSubject = ed & ": " & ad
            eBody = "<b>Date:</b> " & v & vbCrLf
            ' eRegion is still 0 here, so Region_Return is called; later checks reuse the value
            ' instead of looking it up again.
            If eRegion = 0 Then eRegion = Region_Return(a)
            If eRegion > 0 Then
                eBody = eBody & "<b>Controller Group " & eRegion & ":</b> " & Region_Description(eRegion) & vbCrLf
            End If
            eBody = eBody & "<b>Address:</b> " & a & vbCrLf
            eBody = eBody & "<b>Where:</b> " & ad & vbCrLf
            eBody = eBody & "<b>Event:</b> " & ed & vbCrLf
            If n <> "" Then
                eBody = eBody & "<b>Name:</b> " & n & vbCrLf
            End If

            rslt = ComputerName & "_email" & lastmod() & ".IS2"

            ' The command is stored as INI keys in section OS, and the file name is then passed to
            ' is2_shell, which runs hidden.
            WritePrivateProfileString("OS", "Command", "EMail", RemotePath & "\" & rslt)
            WritePrivateProfileString("OS", "To", eSend, RemotePath & "\" & rslt)
            WritePrivateProfileString("OS", "Subject", eSubject, RemotePath & "\" & rslt)
            WritePrivateProfileString("OS", "Body", eBody, RemotePath & "\" & rslt)

            Shell(RemotePath & "\is2_shell " & rslt, AppWinStyle.Hide)

        End If

NoEMail_send:

        ' Log types 1 to 99 and 111 to 208 are alarms; the alarm number is x, less 110 for the
        ' upper range, so 115 gives 5 and 42 stays 42. v is reused for this number.
        Select Case x
            Case 1 To 99, 111 To 208
                Select Case x
                    Case 1 To 99
                        v = x
                    Case 111 To 208
                        v = x - 110
                End Select
                Call Create_Alarm(a, ad, e, ed, n, d, v)
            ' Types 102 and 103 are both stored with log_type 103.
            Case 102, 103

                If eRegion = 0 Then eRegion = Region_Return(a)

                ' Quotes are doubled in a, dev, e, ed and d; ad and n already had theirs removed.
                qa = Replace(a, "'", "''")
                qdev = Replace(dev, "'", "''")
                qe = Replace(e, "'", "''")
                qed = Replace(ed, "'", "''")
                qd = Replace(d, "'", "''")

                ' The data2 column is only written when d is not empty.
                If d <> "" Then
                    l = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type) "
                    Select Case SQL_Server
                        Case 2
                            l = l & "VALUES (" & eRegion & "," & del & "," & k & ",'" & j & "','" & qa & "'," & t & "'" & ad & "','" & qdev & "','" & qe & "'," & t & "'" & qed & "'," & t & "'" & n & "','" & qd & "',103) "
                        Case Else
                            l = l & "VALUES (" & eRegion & "," & del & "," & k & ",'" & j & "','" & qa & "'," & t & "'" & ad & "','" & qdev & "','" & qe & "'," & t & "'" & qed & "'," & t & "'" & n & "','" & qd & "',103) "
                    End Select
                Else
                    l = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, log_type) "
                    Select Case SQL_Server
                        Case 2
                            l = l & "VALUES (" & eRegion & "," & del & "," & k & ",'" & j & "','" & qa & "'," & t & "'" & ad & "','" & qdev & "','" & qe & "'," & t & "'" & qed & "'," & t & "'" & n & "',103) "
                        Case Else
                            l = l & "VALUES (" & eRegion & "," & del & "," & k & ",'" & j & "','" & qa & "'," & t & "'" & ad & "','" & qdev & "','" & qe & "'," & t & "'" & qed & "'," & t & "'" & n & "',103) "
                    End Select
                End If

                DB_Events.Execute(TSQL(l))

        End Select

        ' This runs after the block above, so type 103 is both logged and displayed, and types 111
        ' to 208 both raise an alarm and are displayed.
        Select Case x
            Case 101, 103, 111 To 208

                ti = Left(ad, 50)
                nm = Left(n, 50)

                ' Because ed is ByRef, the caller gets this marker back in place of its
                ' description; it fills the event column, as in Read_EventMan.
                ed = "~~^EVENT^~~"

                If eRegion = 0 Then eRegion = Region_Return(a)
                st = Region_Description(eRegion)

                ' Columns are date, time, region description, address, where, marker, name, data,
                ' an empty column and the event id; Right keeps the last five characters, so "42"
                ' becomes "00042".
                c = del & vbTab & j & vbTab & st & vbTab & a & vbTab & ti & vbTab & ed & vbTab
                c = c & nm & vbTab & d & vbTab & "" & vbTab & Right("00000" & e, 5)

                Call Write_EventAlarm(c, 2)

        End Select

        Exit Sub

lCreate_Event_Err:

        Dim err_flag As Short

        err_flag = Error_Flag
        Error_Flag = 2
        SHOW_ERR(Err.Number, Err.Description)
        Error_Flag = err_flag

        Resume Next

    End Sub

    ''' <summary>
    ''' o picks .evn (0), .aln (1) or .dsp (2); any other value leaves the file name empty. Errors
    ''' are ignored throughout.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)> Public Sub Write_EventAlarm(msg As String, o As Short)

        On Error Resume Next

        Dim fn, result As String

        fn = ""
        result = ""

        Select Case o
            Case 0
                fn = lastmod() & "_" & lastmod() & ".evn"
            Case 1
                fn = lastmod() & "_" & lastmod() & ".aln"
            Case 2
                fn = lastmod() & "_" & lastmod() & ".dsp"
        End Select

        ' The text goes through xKeyHide with "IMY" before it is written.
        result = xKeyHide(msg, "IMY")

        Using outputFile As New StreamWriter(LocalPath & "\" & fn)
            outputFile.Write(result)
        End Using

        ' Err is cleared so that the check below reflects only FileCopy; the local file is deleted
        ' only after a successful copy, otherwise it stays in LocalPath.
        Err.Clear()
        FileCopy(LocalPath & "\" & fn, RemotePath & "\Events\" & fn)
        If Err.Number = 0 Then Kill(LocalPath & "\" & fn)

    End Sub

    Public Sub Write_EventMan(ew As String)

        On Error GoTo err_Write_EventMan

        ' Nothing is written here; lines wait until ProcessEventUpdate drains the queue.
        _eventQueue.Enqueue(ew)

        Exit Sub

err_Write_EventMan:

        Call SHOW_ERR(Err.Number, "")

        Resume Next

    End Sub

    ' Drains the queue of Write_EventMan into event files for the server, one at a time.
    Public Sub ProcessEventUpdate(robject As Object)
        ' Setting the flag under the lock lets only one caller drain at a time; a second caller
        ' returns at once and its items are taken by the running loop. Finally clears the flag
        ' even if a write throws.
        SyncLock _eventProcessingLock
            If _eventProcessing Or _eventQueue.Count = 0 Then Exit Sub
            _eventProcessing = True
        End SyncLock
        Try
            While _eventQueue.Count > 0
                Write_EventAlarm(_eventQueue.Dequeue(), 2)
            End While
        Finally
            SyncLock _eventProcessingLock
                _eventProcessing = False
            End SyncLock
        End Try
    End Sub

    Public Function Read_Pro(section As Integer, Key As String, Optional f As Integer = 0) As String

        On Error GoTo Read_Pro_Err

        ' An f of 0 or less means the current Profile_ID.
        If f > 0 Then
        Else
            f = Profile_ID
        End If

        Read_Pro = IS2Props_read_pro(section, Key, f)

        Exit Function

Read_Pro_Err:

        Resume Next

    End Function

    Public Function Read_EventMan_ID() As Short

        On Error GoTo Read_EventMan

        Dim RS As Recordset
        Dim res As String

        res = ""

        RS = New ADODB.Recordset
        RS.ActiveConnection = DB_Hardware
        RS.CursorType = CursorTypeEnum.adOpenForwardOnly
        RS.LockType = LockTypeEnum.adLockOptimistic
        RS.CursorLocation = CursorLocationEnum.adUseClient

        ' The id is kept in the date column of the rtid 0 row; "0" & value turns null or empty
        ' into 0, and a missing row or any error also returns 0.
        RS.Open(TSQL("select [Date] from RTEvents where rtid = 0"))

        If Not RS.EOF Then
            Read_EventMan_ID = CShort(Val("0" & RS.Fields("date").Value))
        End If

        RS.Close()

        Exit Function

Read_EventMan:

        Exit Function

    End Function

    Public Function Read_EventMan(j As Short) As String


        On Error GoTo Read_EventMan

        Dim RS As Recordset
        Dim res As String

        res = ""

        RS = New ADODB.Recordset
        RS.ActiveConnection = DB_Hardware
        RS.CursorType = CursorTypeEnum.adOpenForwardOnly
        RS.LockType = LockTypeEnum.adLockOptimistic
        RS.CursorLocation = CursorLocationEnum.adUseClient

        ' With no matching row or on error, the result stays Nothing. The fields follow the column
        ' order of Create_Event's display line.
        RS.Open(TSQL("select top 1 * from RTEvents where rtid = " & j))

        If Not RS.EOF Then

            Read_EventMan = RS.Fields("date").Value & vbTab &
                      RS.Fields("time").Value & vbTab &
                      RS.Fields("region").Value & vbTab &
                      RS.Fields("address").Value & vbTab &
                      RS.Fields("address_description").Value & vbTab &
                      "~~^EVENT^~~" & vbTab &
                      RS.Fields("name").Value & vbTab &
                      RS.Fields("data").Value & vbTab &
                      RS.Fields("data2").Value & vbTab &
                      RS.Fields("event_id").Value

        End If

        RS.Close()

        Exit Function

Read_EventMan:

        Exit Function

    End Function

    Public Function R_Bosch(r As Integer, id As Integer, fd As String) As String

        On Error GoTo lR_Bosch_Err

        Dim RS As Recordset

        RS = New Recordset
        RS.ActiveConnection = DB_Access
        RS.CursorType = CursorTypeEnum.adOpenForwardOnly
        RS.LockType = LockTypeEnum.adLockOptimistic
        RS.CursorLocation = CursorLocationEnum.adUseClient

        ' QuoteColumn brackets fd; the "" & turns a null value into an empty string.
        RS.Open(TSQL("select top 1 " & QuoteColumn(fd) & " from [Bosch_Users] where region =" & r & " and user_id = " & id))
        If Not RS.EOF Then
            R_Bosch = "" & RS.Fields(0).Value
        Else
            R_Bosch = ""
        End If

        RS.Close()

        Exit Function

lR_Bosch_Err:

        Resume Next

    End Function

    Public Sub W_Bosch(r As Integer, id As Integer, fd As String, v As String)

        On Error GoTo lSet_Bosch_Err

        Dim RS As Recordset

        RS = New Recordset
        RS.ActiveConnection = DB_Access
        RS.CursorType = CursorTypeEnum.adOpenKeyset
        RS.LockType = LockTypeEnum.adLockOptimistic
        RS.CursorLocation = CursorLocationEnum.adUseClient

        ' A missing region and user pair is added as a new row, so the update works as an insert
        ' or an edit.
        RS.Open(TSQL("select top 1 * from [Bosch_Users] where region =" & r & " and user_id = " & id))
        If RS.EOF Then
            RS.AddNew()
            RS.Fields("region").Value = r
            RS.Fields("user_id").Value = id
        End If

        ' The listed columns are stored as text; any other column gets Val("0" & v), so an empty
        ' or non-numeric v stores 0.
        Select Case LCase(fd)
            Case "name", "name1", "name2", "name3", "passcode", "master", "sub1", "sub2", "sub3"
                RS.Fields(fd).Value = v
            Case Else
                RS.Fields(fd).Value = Val("0" & v)
        End Select

        RS.Update()
        RS.Close()

        Exit Sub

lSet_Bosch_Err:

        Resume Next

    End Sub

    Public Function R_Cardi(Idx As String) As String

        On Error Resume Next

        Dim RS As Recordset
        R_Cardi = ""

        RS = New Recordset
        RS.ActiveConnection = DB_Access
        RS.CursorType = CursorTypeEnum.adOpenForwardOnly
        RS.LockType = LockTypeEnum.adLockOptimistic
        RS.CursorLocation = CursorLocationEnum.adUseClient

        ' Idx passes through Val and CLng, so non-numeric text looks up id 0.
        RS.Open(TSQL("select top 1 first_name,last_name from personnel where id = " & CLng(Val(Idx)) & ""))
        If Not RS.EOF Then
            R_Cardi = "" & RS.Fields("first_name").Value & " " & RS.Fields("last_name").Value
        Else
            R_Cardi = ""
        End If

        RS.Close()

    End Function

    Public Function Read_Backup(fd As String) As String

        On Error Resume Next

        Dim RS As Recordset

        Read_Backup = ""

        On Error GoTo Read_Backup_Err

        RS = New Recordset
        RS.ActiveConnection = DB_Access
        RS.CursorType = CursorTypeEnum.adOpenStatic
        RS.LockType = LockTypeEnum.adLockOptimistic
        RS.CursorLocation = CursorLocationEnum.adUseClient

        RS.Open(TSQL("select " & QuoteColumn(fd) & " from Backup_Info"))
        If Not RS.EOF Then
            Read_Backup = "" & RS.Fields(fd).Value
        End If
        RS.Close()

        Exit Function

Read_Backup_Err:

        ' An error that mentions Backup_Info is taken to mean the table is missing: it is created,
        ' the query is run again, and execution resumes after the failed Open. Any other error
        ' returns "".
        If InStr(Err.Description, "Backup_Info") Then
            Create_Backup_Table()
            RS.Open(TSQL("select " & QuoteColumn(fd) & " from Backup_Info"))
        Else
            Exit Function
        End If

        Resume Next

    End Function

    Private Shared Function QuoteColumn(name As String) As String
        ' Closing brackets are doubled, so a]b becomes [a]]b].
        Return "[" & Replace(name, "]", "]]") & "]"
    End Function

#End Region

End Class
