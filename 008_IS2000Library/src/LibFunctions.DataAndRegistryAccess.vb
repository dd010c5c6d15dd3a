' Database and registry helpers for the library class: key/value rows looked up by an id column
' and a field name, credential rows, a single-row Backup_Info settings table, event descriptions,
' and string values stored under the Windows registry. Most database methods open an ADODB
' recordset with a client-side cursor on the shared DB_Access connection, passing their SQL
' through TSQL or IS2Props_TSQL. The registry methods build their paths from a vendor and product
' subkey chosen by the OEM_Index value under SOFTWARE\Microsoft. A reader therefore finds a value
' only when it uses the same hive and section as the writer. Create_Backup_Table fills its first
' row from values it reads through ReadSys2, and Write_Backup calls it when an error mentions the
' table.
Imports Microsoft.Win32
Imports System
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.Net.Sockets
Imports System.Double
Partial Public Class LibFunctions

    ''' <summary>
    ''' Returns the mValue stored for field fd of record id in table t. The id column is named from
    ''' the table's first letter followed by "id", so for t = "Users" the filter is [Uid] = id. The
    ''' result is Nothing when id is zero or negative, and an empty string when no row matches.
    ''' </summary>
    Public Function Read_Data(ByVal t As String, ByVal id As Integer, ByVal fd As String) As String
        ' Errors are skipped one statement at a time, so no exception ever reaches the caller.
        On Error Resume Next
        Read_Data = Nothing
        If id > 0 Then
            Dim RS_V As New ADODB.Recordset
            RS_V.ActiveConnection = DB_Access
            RS_V.CursorType = 0
            RS_V.LockType = 3
            RS_V.CursorLocation = 3
            ' Single quotes in fd are doubled so a name such as O'Hara stays one SQL literal.
            RS_V.Open(IS2Props_TSQL("select top 1 * from [" & t & "] where [" & Left(t, 1) & "id] = " & id & " and mField = '" & Replace(fd, "'", "''") & "'"))
            If Not RS_V.EOF Then
                Read_Data = "" & RS_V.Fields("mValue").Value
            Else
                Read_Data = ""
            End If

            RS_V.Close()
            ' These fixed names override whatever the table holds. For example, 12000_acl_card_max
            ' comes back as "32" whenever id is positive, even if a different value is stored.
            ' LCase makes the match ignore case, and any other field keeps the stored value.
            Select Case LCase(fd)
                Case "12000_acl_card_max"
                    Read_Data = "32"
                Case "12000_precision_access"
                    Read_Data = "64"
                Case "12000_asset_group"
                    Read_Data = "0"
                Case "12000_issue_code"
                    Read_Data = "1"
                Case "12000_apb_location"
                    Read_Data = "1"
                Case "12000_activation_date"
                    Read_Data = "1"
                Case "12000_deactivation_date"
                    Read_Data = "1"
                Case "12000_vacation_date"
                    Read_Data = "1"
                Case "12000_upgrade_date"
                    Read_Data = "1"
                Case "12000_trigger_code_entries"
                    Read_Data = "1"
                Case "12000_use_limit"
                    Read_Data = "1"
                Case "12000_apb_save_time"
                    Read_Data = "1"
                Case Else
            End Select
        End If

    End Function

    ''' <summary>
    ''' Inserts or updates one key/value row. It finds the row for id and fd in table t with the
    ''' same filter as Read_Data, adds the row when it is absent, and then stores KeyValue in
    ''' mValue. Nothing is written when id is zero or negative.
    ''' </summary>
    Public Sub Write_Data(ByVal t As String, ByVal id As Integer, ByVal fd As String, ByVal KeyValue As String)
        On Error GoTo oops
        If id > 0 Then
            Dim RS_V As New ADODB.Recordset
            RS_V.ActiveConnection = DB_Access
            ' This uses a keyset cursor (1) with optimistic locking (3), unlike the forward-only
            ' cursor in Read_Data, because the row is edited and saved through this recordset.
            RS_V.CursorType = 1
            RS_V.LockType = 3
            RS_V.CursorLocation = 3
            RS_V.Open(IS2Props_TSQL("select top 1 * from [" & t & "] where [" & Left(t, 1) & "id] = " & id & " and mField = '" & Replace(fd, "'", "''") & "'"))
            If RS_V.EOF Then
                RS_V.AddNew()
                ' A new row receives id in its first column, so the table's first column must be
                ' the same id column that the filter names.
                RS_V.Fields(0).Value = id
                RS_V.Fields("mField").Value = fd
            End If
            RS_V.Fields("mValue").Value = KeyValue
            RS_V.Update()
            RS_V.Close()
        End If
        Exit Sub
' A failing step is skipped and the method carries on, so a failed Open or Update is not reported
' to the caller.
oops:
        Resume Next
    End Sub
    '
    '*****************************************************************
    '
    Public Sub WriteSys(ByVal Key As String, ByVal Value As String)
        ' Writes Key directly under SOFTWARE\<vendor> in both the machine hive and the
        ' current-user hive. This is the vendor key itself, not the product and section subkey
        ' that WriteSys1 and ReadSys1 use.
        On Error Resume Next
        Dim ROOT_KEY As String
        Dim Myro As String
        Dim Mykey As String
        Myro = "JALBELIX Corporation"
        Mykey = "DraroNex"
        ROOT_KEY = "HKEY_LOCAL_MACHINE"
        ' OEM_Index is prefixed with "0" before Val. A missing value gives Val("0") = 0, and a
        ' stored "7" gives Val("07") = 7. Any index other than 0, 7 or 10 keeps the defaults set
        ' above.
        Select Case CShort(Val("0" & My.Computer.Registry.GetValue(ROOT_KEY & "\SOFTWARE\Microsoft", "OEM_Index", "")))
            Case 0
                Myro = "JALBELIX Corporation"
                Mykey = "IS2000"
            Case 7
                Myro = "JALBELIX Corporation"
                Mykey = "DraroNex"
            Case 10
                Myro = "Bellarel"
                Mykey = "Symphony AC"
        End Select


        ' Writing HKEY_LOCAL_MACHINE usually needs administrator rights. With Resume Next, a
        ' refused write there still lets the current-user write below run.
        My.Computer.Registry.SetValue(ROOT_KEY & "\SOFTWARE\" & Myro, Key, Value)
        ROOT_KEY = "HKEY_CURRENT_USER"
        My.Computer.Registry.SetValue(ROOT_KEY & "\SOFTWARE\" & Myro, Key, Value)
    End Sub
    '
    '*****************************************************************
    '
    Public Function r_CredNum(ByVal rid As Double, ByVal cIndex As Integer) As String
        ' Returns the credential_number stored in slot cIndex of record rid, or "" when there is
        ' no such row.
        On Error GoTo oops
        Dim RS_Get As New ADODB.Recordset
        RS_Get.ActiveConnection = DB_Access
        RS_Get.CursorType = 0
        'OPT_FORWARD_ONLY
        RS_Get.LockType = 3
        RS_Get.CursorLocation = 3
        'USE_CLIENTSIDE
        RS_Get.Open(TSQL("select top 1 credential_number from credentials where (record_id =" & rid & " and record_number = " & cIndex & ")"))
        If Not RS_Get.EOF Then
            r_CredNum = "" & RS_Get.Fields("credential_number").Value
        Else
            r_CredNum = ""
        End If
        RS_Get.Close()

        Exit Function
' Errors resume at the following statement instead of leaving the function.
oops:
        Resume Next
        Exit Function
    End Function
    ''' <summary>
    ''' Reverse of r_CredNum: maps a credential number to the record_id that owns it, or 0 when no
    ''' row holds that number. Record ids are carried as Double here and in Update_Cred.
    ''' </summary>
    Public Function r_CredID(ByVal cn As String) As Double
        On Error GoTo oops
        Dim RS_Get As New ADODB.Recordset
        RS_Get.ActiveConnection = DB_Access
        RS_Get.CursorType = 0
        'OPT_FORWARD_ONLY
        RS_Get.LockType = 3
        RS_Get.CursorLocation = 3
        'USE_CLIENTSIDE
        RS_Get.Open(TSQL("select top 1 record_id from credentials where credential_number = '" & Replace(cn, "'", "''") & "'"))
        If Not RS_Get.EOF Then
            r_CredID = RS_Get.Fields("record_id").Value
        Else
            r_CredID = 0
        End If
        RS_Get.Close()

        Exit Function
oops:
        Resume Next
        Exit Function
    End Function
    ''' <summary>
    ''' Stores credential cn for record id in slot cIndex unless cn is already on file. It returns 0
    ''' after writing, or the record_id of the row that already holds cn, in which case nothing is
    ''' changed. For example, cn "1234" held by record 55 returns 55, while an unused cn is written
    ''' and returns 0.
    ''' </summary>
    Public Function Update_Cred(ByVal cn As String, ByVal id As Double, ByVal cIndex As Integer, ByVal Status As Integer, ByVal fc As Integer, ByVal rc As Integer, ByVal hs As Integer, Optional ByVal mobile As Integer = 0) As Integer
        On Error Resume Next
        ' Slot 0 is treated as slot 1, so callers may pass 0 for the first credential.
        If cIndex = 0 Then cIndex = 1
        Dim RS_V As New ADODB.Recordset
        Dim z2 As Integer
        RS_V.ActiveConnection = DB_Access
        RS_V.CursorType = 1
        RS_V.LockType = 3
        RS_V.CursorLocation = 3
        RS_V.Open(TSQL("select top 1 * from credentials where credential_number = '" & Replace(cn, "'", "''") & "'"))
        ' When cn is new, the method looks up the row already in this record's slot. If one
        ' exists, it is reused and its number overwritten; otherwise a new row is appended.
        If RS_V.EOF Then
            RS_V.Close()
            RS_V.Open(TSQL("select top 1 * from credentials where record_id = " & id & " and record_number = " & cIndex))
            If RS_V.EOF Then RS_V.AddNew()
            RS_V.Fields("record_id").Value = id
            RS_V.Fields("credential_number").Value = cn
            RS_V.Fields("record_number").Value = cIndex
            RS_V.Fields("mobile").Value = mobile
            RS_V.Fields("status").Value = Status
            ' A value of -1 or less for fc, rc or hs leaves that column untouched. On a reused row
            ' this keeps the earlier value; on a new row it leaves whatever the database supplies.
            If fc > -1 Then RS_V.Fields("facility_code").Value = fc
            If rc > -1 Then RS_V.Fields("re_issue_code").Value = rc
            If hs > -1 Then RS_V.Fields("hot_stamp_number").Value = hs
            RS_V.Update()
            z2 = 0
        Else
            z2 = RS_V.Fields("record_id").Value
        End If
        RS_V.Close()
        Return z2

    End Function
    '
    '*****************************************************************
    '*****************************************************************
    '                      SYS READ/WRITE
    '*****************************************************************
    '*****************************************************************
    Public Sub WriteSys1(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        ' Writes under SOFTWARE\<vendor>\<product>\Section in the machine hive only. ReadSys1
        ' checks that same path first.
        On Error Resume Next
        Dim ROOT_KEY As String
        Dim Myro As String
        Dim Mykey As String
        Myro = "JALBELIX Corporation"
        Mykey = "DraroNex"
        ROOT_KEY = "HKEY_LOCAL_MACHINE"
        Select Case CShort(Val("0" & My.Computer.Registry.GetValue(ROOT_KEY & "\SOFTWARE\Microsoft", "OEM_Index", "")))
            Case 0
                Myro = "JALBELIX Corporation"
                Mykey = "IS2000"
            Case 7
                Myro = "JALBELIX Corporation"
                Mykey = "DraroNex"
            Case 10
                Myro = "Bellarel"
                Mykey = "Symphony AC"
        End Select

        My.Computer.Registry.SetValue(ROOT_KEY & "\SOFTWARE\" & Myro & "\" & Mykey & "\" & Section, Key, Value)
    End Sub
    '
    '*****************************************************************
    '
    Public Sub WriteSys2(ByVal Section As String, ByVal Key As String, ByVal Value As String, Optional ByVal h As Integer = 0)
        ' Works like WriteSys1, but h selects the hive: 1 means HKEY_LOCAL_MACHINE, and any other
        ' value, including the default 0, means HKEY_CURRENT_USER.
        On Error Resume Next
        Dim ROOT_KEY As String
        Dim Myro As String
        Dim Mykey As String
        Myro = "JALBELIX Corporation"
        Mykey = "DraroNex"
        If h = 1 Then
            ROOT_KEY = "HKEY_LOCAL_MACHINE"
        Else
            ROOT_KEY = "HKEY_CURRENT_USER"
        End If
        ' OEM_Index is read from the same hive that will be written. In the current-user hive, a
        ' missing index falls back to case 0 even when the machine hive holds another index, so
        ' the value can land under a different vendor path than WriteSys1 would use.
        Select Case CShort(Val("0" & My.Computer.Registry.GetValue(ROOT_KEY & "\SOFTWARE\Microsoft", "OEM_Index", "")))
            Case 0
                Myro = "JALBELIX Corporation"
                Mykey = "IS2000"
            Case 7
                Myro = "JALBELIX Corporation"
                Mykey = "DraroNex"
            Case 10
                Myro = "Bellarel"
                Mykey = "Symphony AC"
        End Select
        My.Computer.Registry.SetValue(ROOT_KEY & "\SOFTWARE\" & Myro & "\" & Mykey & "\" & Section, Key, Value)
    End Sub
    '
    '*****************************************************************
    '*****************************************************************
    '                      SYS READ/WRITE
    '*****************************************************************
    '*****************************************************************
    Public Function ReadSys1(ByVal Section As String, ByVal Key As String) As String
        ' Reads Section\Key from the machine hive and falls back to the current-user hive. Both
        ' lookups use the vendor and product chosen from the machine hive's OEM_Index.
        On Error Resume Next
        Dim ROOT_KEY As String
        Dim Myro As String
        Dim Mykey As String
        Myro = "JALBELIX Corporation"
        Mykey = "DraroNex"
        ReadSys1 = ""
        ROOT_KEY = "HKEY_LOCAL_MACHINE"

        Select Case CShort(Val("0" & My.Computer.Registry.GetValue(ROOT_KEY & "\SOFTWARE\Microsoft", "OEM_Index", "")))
            Case 0
                Myro = "JALBELIX Corporation"
                Mykey = "IS2000"
            Case 7
                Myro = "JALBELIX Corporation"
                Mykey = "DraroNex"
            Case 10
                Myro = "Bellarel"
                Mykey = "Symphony AC"
        End Select
        Dim mvalue As String
        mvalue = ""
        mvalue = My.Computer.Registry.GetValue(ROOT_KEY & "\SOFTWARE\" & Myro & "\" & Mykey & "\" & Section, Key, "")
        ' An empty string stored in HKEY_LOCAL_MACHINE counts as no value, so the current-user
        ' copy is returned in that case too.
        If mvalue = "" Then
            ROOT_KEY = "HKEY_CURRENT_USER"
            mvalue = My.Computer.Registry.GetValue(ROOT_KEY & "\SOFTWARE\" & Myro & "\" & Mykey & "\" & Section, Key, "")
        End If
        ReadSys1 = mvalue
    End Function
    '
    '*****************************************************************
    '
    Public Function ReadSys2(ByVal Section As String, ByVal Key As String, Optional ByVal h As Integer = 0) As String
        ' Reads from one hive only, chosen by h as in WriteSys2. A value written by WriteSys2 with
        ' the same h and section comes back here; the default h of 0 reads the current-user hive.
        On Error Resume Next
        Dim ROOT_KEY As String = ""
        Dim Myro As String
        Dim Mykey As String

        Myro = "JALBELIX Corporation"
        Mykey = "DraroNex"
        If h = 1 Then
            ROOT_KEY = "HKEY_LOCAL_MACHINE"
        Else
            ROOT_KEY = "HKEY_CURRENT_USER"
        End If

        Select Case CShort(Val("0" & My.Computer.Registry.GetValue(ROOT_KEY & "\SOFTWARE\Microsoft", "OEM_Index", "")))
            Case 0
                Myro = "JALBELIX Corporation"
                Mykey = "IS2000"
            Case 7
                Myro = "JALBELIX Corporation"
                Mykey = "DraroNex"
            Case 10
                Myro = "Bellarel"
                Mykey = "Symphony AC"
        End Select
        ReadSys2 = ""
        ' GetValue yields "" when the value is missing and Nothing when the key itself does not
        ' exist.
        ReadSys2 = My.Computer.Registry.GetValue(ROOT_KEY & "\SOFTWARE\" & Myro & "\" & Mykey & "\" & Section, Key, "")
    End Function
    '
    '*****************************************************************
    '*****************************************************************
    '                      SYS READ/WRITE
    '*****************************************************************
    '*****************************************************************
    Public Sub PutRegistryString(ByVal pKeyName As String, ByVal pValueName As String, ByVal pStringValue As String)
        ' Expects a full key path that starts with a hive name, such as
        ' HKEY_CURRENT_USER\SOFTWARE\..., and creates the key when needed. There is no error trap
        ' here, so a refused write raises to the caller.
        My.Computer.Registry.SetValue(pKeyName, pValueName, pStringValue)
    End Sub
    '
    '*****************************************************************
    '
    Public Function GetRegistryString(ByVal pKeyName As String, ByVal pValueName As String) As String
        ' Passing Nothing as the default makes a missing key or value return Nothing rather than
        ' "".
        Return My.Computer.Registry.GetValue(pKeyName, pValueName, Nothing)
    End Function
    '
    '*****************************************************************
    '
    Public Sub Write_Backup(ByVal fd As String, ByVal v As String)
        ' Sets column fd of the single Backup_Info row to v, adding that row when the table is
        ' empty. Appending "" turns a Nothing value into an empty string.
        On Error GoTo oops
        Dim RS_V As New ADODB.Recordset
        RS_V.ActiveConnection = DB_Access
        RS_V.CursorType = 1
        RS_V.LockType = 3
        RS_V.CursorLocation = 3
        RS_V.Open(TSQL("select top 1 * from Backup_Info"))
        If Not RS_V.EOF Then
            RS_V.Fields(fd).Value = v & ""
            RS_V.Update()
        Else
            RS_V.AddNew()
            RS_V.Fields(fd).Value = v & ""
            RS_V.Update()
        End If

        RS_V.Close()
        Exit Sub
' An error whose text contains Backup_Info leads to creating the table. Any other error is dropped
' and the sub ends.
oops:
        If InStr(Err.Description, "Backup_Info") Then
            Create_Backup_Table()
            RS_V.Open(TSQL("select " & fd & " from Backup_Info"))
        Else

        End If


    End Sub
    '
    '*****************************************************************
    '
    Public Sub Create_Backup_Table()
        ' Creates Backup_Info with column types for the active engine and inserts one default row.
        ' Paths and the file count are copied from the current-user registry through ReadSys2; the
        ' times, BackupDOW and archive months are fixed numbers.
        On Error GoTo oops
        Dim TSQL_String As String = ""
        Dim rsX As ADODB.Recordset
        ' SQL_Server = 0 selects Text(n) column syntax; any other value uses nvarchar columns in
        ' the dbo schema.
        If SQL_Server = 0 Then
            TSQL_String = "CREATE TABLE Backup_Info ([BackupPath] Text(250),[Backup_Files_Keep] integer,[BackupTime] integer,[BackupDOW] integer,[ArchivePath] Text(250),[ArchiveTime] integer,[ArchiveMonths] integer)"
            DB_Access.Execute(TSQL_String)
        Else
            TSQL_String = "CREATE TABLE [dbo].[Backup_Info] ([BackupPath] [nvarchar] (250),[Backup_Files_Keep] integer,[BackupTime] integer,[BackupDOW] integer,[ArchivePath] [nvarchar] (250),[ArchiveTime] integer,[ArchiveMonths] integer)"
            DB_Access.Execute(TSQL_String)
        End If
        Wait(2)
        rsX = New ADODB.Recordset
        rsX.ActiveConnection = DB_Access
        rsX.CursorType = 1
        rsX.LockType = 3
        rsX.CursorLocation = 3
        ' Only the table name is passed, so the recordset opens the whole table for AddNew.
        rsX.Open(TSQL("Backup_Info"))
        rsX.AddNew()
        rsX.Fields("BackupPath").Value = ReadSys2("Backup", "BackupPath") & ""
        rsX.Fields("Backup_Files_Keep").Value = ReadSys2("Backup", "Backup_Files_Keep") & ""
        rsX.Fields("BackupTime").Value = 100
        rsX.Fields("BackupDOW").Value = 64
        rsX.Fields("ArchivePath").Value = ReadSys2("OS", "ArchivePath") & ""
        rsX.Fields("ArchiveTime").Value = 200
        rsX.Fields("ArchiveMonths").Value = 12
        rsX.Update()
        rsX.Close()
        ' The flag goes to the current-user hive, the same hive the values above were read from.
        WriteSys2("OS", "Backup_Converted", "1")
        Exit Sub
' Each error is shown in a message box, and then execution continues with the next statement.
oops:
        MsgBox(Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the description for event id eid, matched as a quoted string with single quotes
    ''' doubled, or "" when no row matches.
    ''' </summary>
    Public Function Read_Event_Desc(ByVal eid As String) As String
        On Error Resume Next
        Dim rsX As ADODB.Recordset
        Read_Event_Desc = ""
        rsX = New ADODB.Recordset
        rsX.ActiveConnection = DB_Access
        rsX.CursorType = 0
        rsX.LockType = 3
        rsX.CursorLocation = 3
        rsX.Open(TSQL("select description from event_descriptions where event_id = '" & Replace(eid, "'", "''") & "'"))
        If Not rsX.EOF Then
            Read_Event_Desc = "" & rsX.Fields("description").Value
        Else
            Read_Event_Desc = ""
        End If
        rsX.Close()
    End Function
    ''' <summary>
    ''' Reads the whole file at path p with Input, which splits on commas and line breaks, and joins
    ''' the fields with no separator. A line a,b followed by a line c returns "abc".
    ''' </summary>
    Public Function Web_X(ByVal p As String) As String
        On Error Resume Next
        Dim Q As String = ""
        Dim k As Short
        Dim ret1 As String
        Web_X = ""
        ret1 = ""
        ' FreeFile supplies a file number not currently in use, so this read does not clash with
        ' other open files.
        k = FreeFile()
        FileOpen(k, p, OpenMode.Input)
        ' A file that is missing or cannot be opened reads as "": Resume Next would take a failing
        ' EOF back into the loop for ever.
        If Err.Number <> 0 Then Exit Function
        Do Until EOF(k)
            Input(k, Q)
            ret1 &= Q
        Loop
        FileClose(k)
        Web_X = ret1
    End Function
End Class
