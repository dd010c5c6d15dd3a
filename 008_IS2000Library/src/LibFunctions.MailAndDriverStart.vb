' Holds three independent helpers for outside work. One sends an email through CDO, using SMTP
' settings read with ReadSys2 from the EMail section. One drops a command file for a driver into
' its workstation folder under RemotePath. One queues controller commands in the
' controller_commands table on DB_Hardware. The two database helpers report errors through
' SHOW_ERR, while the mail helper returns the error number, or 0 when the send succeeds.
Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class LibFunctions

    Public Function Send_Mail(ByVal txtTo As String, ByVal txtFrom As String, ByVal txtSubject As String, ByVal txtBody As String, Optional ByVal txtAtt As String = "") As Double
        ' Any error jumps to bye, which stores Err.Number as the result and resumes at the next
        ' statement, so the later steps still run.
        On Error Resume Next
        On Error GoTo bye
        Dim bCancel As Boolean
        Dim oMessage As Object
        Dim strSmtpServer As String = ""
        Dim intSmtpServerPort As Short
        Dim intSmtpAuthenticate As Short
        Dim strSMTPUsername As String = ""
        Dim strSMTPPassword As String = ""
        strSmtpServer = ReadSys2("EMail", "SMTP")
        ' Prefixing "0" makes an empty setting parse as 0, which then becomes port 25; "587" reads
        ' as "0587", which is 587.
        intSmtpServerPort = Val("0" & ReadSys2("EMail", "SMTP_Port"))
        If intSmtpServerPort = 0 Then intSmtpServerPort = 25
        intSmtpAuthenticate = Val("0" & ReadSys2("EMail", "SMTP_Authenticate"))
        strSMTPUsername = ReadSys2("EMail", "SMTP_UserName")
        strSMTPPassword = ReadSys2("EMail", "SMTP_Password")

        oMessage = VB.CreateObject("CDO.Message")
        oMessage.Subject = txtSubject
        oMessage.From = txtFrom
        oMessage.To = txtTo
        oMessage.textbody = txtBody
        ' Attachments are pipe-separated paths. Empty pieces are skipped, so the default "" adds
        ' nothing and "a.pdf||b.txt" adds two files.
        Dim attList As String() = txtAtt.Split("|")
        For Each att As String In attList
            If Not String.IsNullOrEmpty(att) Then
                oMessage.addattachment(att)
            End If
        Next

        With oMessage.Configuration.Fields
            ' A sendusing value of 2 tells CDO to send over the network to the SMTP server below,
            ' rather than through a local pickup folder.
            .Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
            .Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = strSmtpServer
            .Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = intSmtpServerPort
            .Item("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate") = intSmtpAuthenticate
            .Item("http://schemas.microsoft.com/cdo/configuration/sendusername") = strSMTPUsername
            .Item("http://schemas.microsoft.com/cdo/configuration/sendpassword") = strSMTPPassword
            ' Update commits the configuration fields; it must come before send for the settings
            ' to apply.
            .Update()
        End With

        oMessage.send()
        Exit Function
bye:
        Send_Mail = Err.Number
        bCancel = False
        Resume Next
    End Function

    Public Sub start_driver(ByVal d As Short)
        On Error GoTo bye
        Dim r As ADODB.Recordset
        r = New ADODB.Recordset
        r.ActiveConnection = DB_Hardware
        r.CursorType = CursorTypeEnum.adOpenStatic
        r.LockType = LockTypeEnum.adLockOptimistic
        r.CursorLocation = CursorLocationEnum.adUseClient
        ' Looks up the workstation that hosts the driver. If no row matches, nothing is written.
        r.Open(TSQL("select computer_name from drivers where driver_id = " & d))

        If Not r.EOF Then
            ' MkDir raises an error if the folder already exists; only that step is skipped on
            ' error, so the command file is still written.
            On Error Resume Next
            MkDir(RemotePath & "\Workstations\" & r.Fields("computer_name").Value)
            On Error GoTo bye
            Dim n As Short
            n = FreeFile()
            ' The file name comes from lastmod() with a .cm0 extension. Its single line "ss:<id>",
            ' for example "ss:5", is the command left for that workstation.
            FileOpen(n, RemotePath & "\Workstations\" & r.Fields("computer_name").Value & "\" & lastmod() & ".cm0", OpenMode.Output)
            PrintLine(n, "ss:" & d)
            FileClose(n)
        End If
        r.Close()
        Exit Sub
bye:
        SHOW_ERR(Err.Number, Err.Description)
    End Sub

    Public Sub DynScrn_Req(ByVal p As String, ByVal msg As String, Optional ByVal msg2 As String = "")
        On Error GoTo bye
        Dim loc As Integer
        Dim bbb() As String

        bbb = Split(p, "\")
        ' The location number is the last backslash-separated segment of p. "a\b\12" gives 12, and
        ' a non-numeric tail gives 0.
        loc = Val("0" & bbb(UBound(bbb)))

        Dim r As ADODB.Recordset

        r = New ADODB.Recordset
        r.ActiveConnection = DB_Hardware
        r.CursorType = CursorTypeEnum.adOpenKeyset
        r.LockType = LockTypeEnum.adLockOptimistic
        r.CursorLocation = CursorLocationEnum.adUseClient
        ' The row is added only when no identical address and command pair exists, so repeated
        ' requests do not queue duplicates.
        r.Open(TSQL("select top 1 * from controller_commands where address = '" & loc & ".x' and cmd = '" & Replace(msg, "'", "''") & "'"))
        If r.EOF Then
            r.AddNew()
            r.Fields("address").Value = loc & ".x"
            r.Fields("cmd").Value = msg
            r.Update()
        End If
        r.Close()

        ' The optional second command is queued the same way under the same "<loc>.x" address.
        If msg2 <> "" Then
            r = New ADODB.Recordset
            r.ActiveConnection = DB_Hardware
            r.CursorType = CursorTypeEnum.adOpenKeyset
            r.LockType = LockTypeEnum.adLockOptimistic
            r.CursorLocation = CursorLocationEnum.adUseClient
            r.Open(TSQL("select top 1 * from controller_commands where address = '" & loc & ".x' and cmd = '" & Replace(msg2, "'", "''") & "'"))
            If r.EOF Then
                r.AddNew()
                r.Fields("address").Value = loc & ".x"
                r.Fields("cmd").Value = msg2
                r.Update()
            End If
            r.Close()
        End If
        Exit Sub
bye:
        SHOW_ERR(Err.Number, Err.Description)
        ' After the error is shown, execution continues at the next statement instead of leaving
        ' the sub.
        Resume Next
    End Sub

End Class
