Imports System.Threading

' Members that the service's files call and that no other file of the part holds.
Partial Module OS

    ' The files import OS.IS2_Lib (a field, which cannot be imported) to reach these two unqualified.
    Public Function TSQL(ByVal SQL As String) As Object
        TSQL = IS2_Lib.TSQL(SQL)
    End Function

    Public Function Read_Data(ByVal t As String, ByVal id As Integer, ByVal fd As String) As String
        Read_Data = IS2_Lib.Read_Data(t, id, fd)
    End Function

End Module

Partial Module m_cnr

    ' 0: networked, as in 014 (read by the PEL module linked from there).
    Public StandAlone_Mode As Integer

    Public Sub Add_Event_Type(ByVal evt As String, ByVal desc As String, ByVal lt As Short)
        On Error GoTo Add_Event_Type_Error
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = DB_Access
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.Open(OS.TSQL("select * from event_descriptions where event_id = '" & Replace(evt, "'", "''") & "'"))
        If rs.EOF Then
            DB_Access.Execute("INSERT INTO Event_Descriptions (Event_ID, Description, Log_Type, Triggerred) VALUES ('" & Replace(evt, "'", "''") & "','" & Replace(desc, "'", "''") & "', " & lt & ", 0)")
        End If
        rs.Close()
        Exit Sub
Add_Event_Type_Error:
        errName = "ERR_Add_Event_Type"
        show_err(errName & ":  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Publishes the counts read from a controller (users, fingerprints, serial number) in its
    ''' Status\ControllerNNN file, as ACP_Commands does for Num_Users.
    ''' </summary>
    Public Sub Driver_Status_Update(ByVal ca As Integer)
        Dim f As String = "\Status\Controller" & Right("000" & ca, 3)
        Write_Info("Controller_Status", "Num_Users", CStr(Controller(ca).Num_Users), f)
        Write_Info("Controller_Status", "BioCount", CStr(Controller(ca).BioCount), f)
        Write_Info("Controller_Status", "SN", Controller(ca).SN & "", f)
        Write_Info("Controller_Status", "Status", CStr(Controller(ca).Status), f)
    End Sub

    ''' <summary>The panel time zone for a door's ValidTZ: an IS2000 schedule number, 1 (always) when none.</summary>
    Public Function First_Man(ByVal n As Integer) As String
        If n > 0 Then First_Man = CStr(n) Else First_Man = "1"
    End Function

    ''' <summary>
    ''' The userauthorize rows for pin, one a time zone: the doors of controller ca whose entry or exit reader
    ''' an acl row of the access level and region names, directly or through its reader group (acrg), with
    ''' that row's time schedule. A schedule of 0 gives no access.
    ''' </summary>
    Public Function Add_UserAuth(ByVal region As Integer, ByVal ca As Integer, ByVal level As Integer, ByVal pin As String) As String
        Dim n As Integer = IIf(Controller(ca).LockCount > 0, Controller(ca).LockCount, 4)
        Dim zones As New SortedDictionary(Of Integer, Integer)
        Dim cmd As New ADODB.Command, rs As New ADODB.Recordset
        cmd.ActiveConnection = DB_Hardware
        cmd.CommandText = "select a.time_schedule, coalesce(g.device_address, a.device_address) as reader from acl a left join acrg g " &
            "on a.acrg_id > 0 and g.acrg_id = a.acrg_id and g.region_id = a.region_id where a.acl_id = ? and a.region_id = ? and a.time_schedule > 0"
        cmd.Parameters.Append(cmd.CreateParameter("", , , , level))
        cmd.Parameters.Append(cmd.CreateParameter("", , , , region))
        rs.Open(cmd)
        Do While Not rs.EOF
            For d As Integer = 1 To n
                If rs.Fields("reader").Value = Driver_ID & "." & ca & ".1.R" & Reader_Address(d, 0, Controller(ca).Model) Or
                   rs.Fields("reader").Value = Driver_ID & "." & ca & ".1.R" & Reader_Address(d, 1, Controller(ca).Model) Then
                    Dim tz As Integer = rs.Fields("time_schedule").Value
                    zones(tz) = If(zones.ContainsKey(tz), zones(tz), 0) Or (1 << (d - 1))
                End If
            Next
            rs.MoveNext()
        Loop
        rs.Close()
        Add_UserAuth = String.Join(vbCrLf, zones.Select(Function(z) "Pin=" & pin & vbTab & "AuthorizeTimezoneId=" & z.Key & vbTab & "AuthorizeDoorId=" & z.Value))
    End Function

    ''' <summary>
    ''' A fingerprint template of a person, from RemotePath\Data\Templates\(id)_(finger).tpl: its
    ''' first character is "0" for a valid finger, the template starts at the third; "" when none.
    ''' </summary>
    Public Function Read_TPL(ByVal id As String, ByVal finger As Integer) As String
        Dim f As String = RemotePath & "\Data\Templates\" & id & "_" & finger & ".tpl"
        If IO.File.Exists(f) Then Read_TPL = Trim(IO.File.ReadAllText(f)) Else Read_TPL = ""
    End Function

    ''' <summary>Searches the network for panels and logs what answered in Data\search.txt.</summary>
    Public Sub Search_Device()
        Dim buf(64 * 1024) As Byte
        Dim ret As Integer
        SyncLock lockThis
            ret = ZK.SearchDevice("UDP", "255.255.255.255", buf(0))
        End SyncLock
        If ret >= 0 Then
            Dim s As String = Text.Encoding.Default.GetString(buf)
            If InStr(s, vbNullChar) > 0 Then s = Left(s, InStr(s, vbNullChar) - 1)
            IO.File.WriteAllText(RemotePath & "\Data\search.txt", s)
        End If
    End Sub

    ''' <summary>Sets a panel's IP address, gateway and subnet mask (command 998).</summary>
    Public Sub Modify_IP(ByVal ip As String, ByVal gateway As String, ByVal mask As String, ByVal setting As String)
        SyncLock lockThis
            ZK.ModifyIPAddress("UDP", "255.255.255.255", "IPAddress=" & ip & ",GATEIPAddress=" & gateway & ",NetMask=" & mask)
        End SyncLock
    End Sub

End Module

''' <summary>Runs one controller's command queue (Create_Thread starts it on a task).</summary>
Public Class ProcessQClass
    Public ca As UInteger
    Public Sub ProcessQ()
        Process_Q(ca)
    End Sub
End Class
