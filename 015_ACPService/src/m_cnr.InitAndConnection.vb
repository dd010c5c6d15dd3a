' Reads controller and driver settings from the hardware database, opens device links for
' controllers flagged for polling, and exchanges parameters, history and real-time events with
' connected devices. i_Init loads each polled controller row into Controller(ca) and calls
' Connect_Controller, which stores a handle in hAdr(ca); the other routines act only when that
' handle is nonzero. Every ZK call is made under lockThis, while changes to Controller(ca) fields
' are made under lockStatusUpdate. Failures are reported through show_err, F_logevent, or the
' ErrorFlag and Ret fields on the controller.
Imports System.IO
Imports System.Threading
Imports OS.IS2_Lib

Partial Module m_cnr

    ''' <summary>
    ''' Returns one column of this driver's row in drivers, or the string "0" when no row matches;
    ''' fd is inserted into the SQL as a column name.
    ''' </summary>
    Function R_Driver(ByVal fd As String) As String
        Dim rec As New ADODB.Recordset
        rec.ActiveConnection = DB_Hardware
        rec.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rec.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rec.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rec.Open(TSQL("select top 1 " & fd & " from drivers where driver_id = " & Driver_ID))
        If Not rec.EOF Then
            ' Concatenating onto "" turns the field value into a String.
            R_Driver = "" & rec.Fields(fd).Value
        Else
            R_Driver = CStr(0)
        End If
        rec.Close()
    End Function

    ''' <summary>
    ''' Reads column fd of the controller whose address is Driver_ID and ca joined by a dot, such as
    ''' "3.12". It returns 0 for a missing row or a null value; any other value is converted
    ''' implicitly to Double, so it must be numeric.
    ''' </summary>
    Function R_CNR(ByVal ca As UInteger, ByVal fd As String) As Double
        Dim rec As New ADODB.Recordset
        rec.ActiveConnection = DB_Hardware
        rec.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rec.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rec.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rec.Open(TSQL("select " & fd & " from controllers where address = '" & Driver_ID & "." & ca & "'"))
        If Not rec.EOF Then
            If IsDBNull(rec.Fields(fd).Value) Then R_CNR = 0 Else R_CNR = "" & rec.Fields(fd).Value
        Else
            R_CNR = 0
        End If
        rec.Close()
    End Function

    ''' <summary>
    ''' Refreshes the cached web IP and SDK port from Global_Settings, changing each only when the
    ''' stored value differs.
    ''' </summary>
    Public Sub Refresh_Server_IP()
        Dim v As String

        v = Read_Data("Global_Settings", 1, "WebIP")
        If v <> Web_IP Then Web_IP = v

        v = Read_Data("Global_Settings", 1, "SDK_Port")
        ' Prefixing "0" makes an empty setting parse as 0 rather than fail.
        If SDK_Port <> Val("0" & v) Then SDK_Port = Val("0" & v)
        ' A missing or zero port falls back to 5371.
        If SDK_Port = 0 Then SDK_Port = 5371
    End Sub

    ''' <summary>
    ''' Loads controller rows for this driver and connects each one whose poll column is 1. Passing
    ''' "I" loads all of them in controller_address order; any other value selects the single row
    ''' with that address.
    ''' </summary>
    Sub i_Init(ByVal adr As String)
        On Error GoTo err_handler
        Dim i_Temp As String = ""
        Dim rst As ADODB.Recordset
        Dim rstOpened As Boolean
        Dim cl As String = ""
        Dim md As String = ""
        Dim ip As String = ""
        Dim sn As String = ""
        Dim intv As String = ""
        Dim vo As String = ""
        Dim t_out As String = ""
        Dim rty As String = ""
        Dim mod_msg As String = ""
        Dim vm As String = ""
        Dim pe As String = ""
        Dim ca As UInteger
        Dim pwd As String = ""
        Dim gmtOffset As Double

        Dim mac As String = "", rev As String = "", fw As String = ""

        Log_Error_Events("I_Init Function Started")
        rstOpened = False
        ' The offset is reset to 0 immediately, so utag() is called only for its side effects and
        ' its result is ignored.
        gmtOffset = utag()
        gmtOffset = 0

        rstOpened = True

        rst = New ADODB.Recordset
        rst.ActiveConnection = DB_Hardware
        rst.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rst.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rst.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        If adr = "I" Then
            rst.Open(TSQL("select * from controllers where driver_id = " & Driver_ID & " order by controller_address"))
        Else
            ' Single quotes in adr are doubled so the value stays inside the SQL string literal.
            rst.Open(TSQL("select * from controllers where driver_id = " & Driver_ID & " and address = '" & Replace(adr, "'", "''") & "'"))
        End If

        gbl_errnum = 0

        Refresh_Server_IP()
        While Not rst.EOF
            ' A pending database error stops the whole load, and the recordset is closed before
            ' leaving.
            If db_err_proc() Then
                rst.Close()
                Exit Sub
            End If

            pe = Val("0" & rst.Fields("poll").Value)
            ' The controller_address column is used as the index into Controller and hAdr.
            ca = Val("0" & rst.Fields("controller_address").Value)

            If pe = 1 Then
                Log_Error_Events("Turn POLLING ON for " & Driver_ID & "." & ca & "      (" & adr & ")")
                SyncLock lockStatusUpdate
                    Controller(ca).ProcessingCommand = False
                    Controller(ca).ProcessingCommandLockObject = New Object
                    Controller(ca).GMT = Val("0" & rst.Fields("gmt_offset").Value)
                    ' Offsets larger than 13 in magnitude are taken to be stored in tenths, so a
                    ' value of 55 becomes 5.5.
                    If Math.Abs(Val(Controller(ca).GMT)) > 13 Then
                        Controller(ca).GMT = Controller(ca).GMT / 10
                    End If
                    Controller(ca).DSM = Val("0" & rst.Fields("Daylight_Saving").Value)
                    Controller(ca).Baud_Rate = 38400
                    Controller(ca).Physical_Address = Val("0" & rst.Fields("physical_address").Value)
                    Controller(ca).Port = Val("0" & rst.Fields("channel").Value)
                    Controller(ca).Connection_Type = Val("0" & rst.Fields("Connection_Type").Value)
                    ' The IP comes from the EC_1_Name column and the serial number from
                    ' EC_1_IP_Address; other code reads these fields under those meanings.
                    Controller(ca).IP = "" & rst.Fields("EC_1_Name").Value
                    Controller(ca).Model = "" & rst.Fields("model").Value
                    Controller(ca).Serial_Num = "" & rst.Fields("EC_1_IP_Address").Value
                    Log_Error_Events("Controller " & ca & " has IP " & Controller(ca).IP & ":" & Controller(ca).Baud_Rate)
                End SyncLock

                pwd = "" & rst.Fields("password").Value
                ' A blank password becomes the literal "NULL"; otherwise at most 16 characters are
                ' kept.
                If LTrim(RTrim(pwd)) = "" Then pwd = "NULL" Else pwd = Left(pwd, 16)

                vo = Val("0" & rst.Fields("Poll_Delay").Value) & ""
                ' The Poll_Delay value read above is replaced by a fixed 2000 before the connect
                ' call.
                vo = CStr(2000)
                rty = Val("0" & rst.Fields("retry_count").Value) & ""
                ' The connection is made synchronously, so rows are connected one after another.
                Connect_Controller(ca, vo)
            End If
            gbl_errnum = 0
            rst.MoveNext()
        End While

        If rstOpened Then rst.Close()

        Exit Sub

err_handler:
        errName = "err_I_Init"
        show_err("I_Init:  " & Err.Description)
        ' Error 91 ends the load. Any other error is logged, and execution resumes at the
        ' statement after the failing one.
        If Err.Number = 91 Then Exit Sub
        Resume Next
    End Sub

    ''' <summary>
    ''' Raises Write_Status(cnr) to v but never lowers it, and only while the controller's Status is
    ''' 1.
    ''' </summary>
    Sub uWrite_Status(ByVal cnr As Integer, ByVal v As Short)
        If Write_Status(cnr) < v And Controller(cnr).Status = 1 Then
            SyncLock lockStatusUpdate
                Write_Status(cnr) = v
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Runs Connect_Controller on a thread-pool thread. The delegate is passed as the state object
    ''' so FinishWorkConnect can call EndInvoke on it.
    ''' </summary>
    Sub Create_Connect_Thread(ByVal cnr As Integer, ByVal timo As Integer)
        Dim cad As New ConnectDelegate(AddressOf Connect_Controller)
        Dim ar As IAsyncResult = cad.BeginInvoke(cnr, timo, AddressOf FinishWorkConnect, cad)
    End Sub

    ''' <summary>
    ''' Opens a device link using the controller's connection type and records the handle in
    ''' hAdr(ca); timo is not used. Types 0 and 4 connect over TCP on port 4370 when an IP is set;
    ''' any other type uses RS485 on COM port Port when Port is above 0. If neither condition holds,
    ''' hAdr(ca) keeps its previous value, and that value decides the branch below.
    ''' </summary>
    Sub Connect_Controller(ByVal ca As UInteger, ByVal timo As UInteger)
        SyncLock lockThis
            Select Case Controller(ca).Connection_Type
                Case 0, 4
                    If Controller(ca).IP <> "" Then hAdr(ca) = ZK.Connect("protocol=TCP,ipaddress=" & Controller(ca).IP & ",port=4370,timeout=2000,passwd=")
                Case Else
                    If Controller(ca).Port > 0 Then hAdr(ca) = ZK.Connect("protocol=RS485,port=COM" & Controller(ca).Port & ",baudrate=" & Controller(ca).Baud_Rate & "bps,deviceid=" & Controller(ca).Physical_Address & ",timeout=2000,passwd=")
            End Select
        End SyncLock
        If hAdr(ca) <> IntPtr.Zero Then
            ' Poll is read again from the database, so a controller switched off during connecting
            ' is disconnected rather than brought online.
            If Val("0" & R_CNR(ca, "POLL")) = 1 Then
                Go_Online(ca)
            Else
                ZK.Disconnect(hAdr(ca))
            End If
        Else
            Go_Offline(ca)
        End If
    End Sub

    ''' <summary>
    ''' EndInvoke rethrows any exception from the background Connect_Controller, which is then
    ''' reported here instead of being lost.
    ''' </summary>
    Sub FinishWorkConnect(ByVal ar As IAsyncResult)
        ' get your delegate
        Dim caller As ConnectDelegate = CType(ar.AsyncState, ConnectDelegate)

        ' complete the call
        Try
            caller.EndInvoke(ar)
        Catch ex As Exception
            show_err("Connect_Controller:  " & ex.Message)
        End Try
    End Sub
    Sub FinishWorkGoOffline(ByVal ar As IAsyncResult)
        ' Errors from the completed GoOffline call are ignored.
        On Error Resume Next

        ' get your delegate
        Dim caller As GoOfflineDelegate = CType(ar.AsyncState, GoOfflineDelegate)

        ' complete the call
        caller.EndInvoke(ar)
    End Sub

    ''' <summary>
    ''' Sends a file's bytes to the device as "emfw.cfg", but only when the whole file was read in
    ''' one call and the controller has a handle.
    ''' </summary>
    Sub Set_DevFile(ByVal ca As Integer, ByVal filename As String)
        Dim i As Integer = 0
        Dim num As Integer = 0
        Dim args As String = ""
        Using fs As FileStream = File.OpenRead(filename)
        Dim len As Integer = fs.Length
        Dim param(len - 1) As Byte
        If fs.Read(param, 0, len) = len Then
            If hAdr(ca) <> IntPtr.Zero Then
                SyncLock lockThis
                    i = ZK.SetDeviceFileData(hAdr(ca), "emfw.cfg", param(0), len, args)
                End SyncLock
                If i >= 0 Then
                    ' On success a Reboot=1 parameter is queued through Add_Q, which presumably
                    ' lets the new file take effect; on failure SE041 is logged.
                    Add_Q(ca, "Set_Param", "Reboot=1")
                Else
                    F_logevent("0", CStr(Driver_ID) & "." & ca, "SE041", "", "")
                End If
            End If

            fs.Close()
        End If
        End Using
    End Sub

    ''' <summary>
    ''' Sends a parameter string to the device. "DateTime=1" is first replaced by the controller's
    ''' local time, encoded as a second count. On success it mirrors FixAlarmState and door verify
    ''' types into Controller(ca); on failure it sets ErrorFlag and Ret.
    ''' </summary>
    Sub Set_Param(ByVal ca As UInteger, ByVal str As String)
        Try
            Dim i As Integer = 0
            Dim n As Integer = 0
            Dim dt As Integer = 0
            Dim v1 As Short = 0
            Dim dtm As DateTime
            Dim s As String
            Dim sFunction As String = ""
            Dim d As Short = 0
            Dim d1 As Short
            Dim vrf As String = ""
            Dim ok As Boolean = False

            If InStr(str, "DateTime=1") Then
                dtm = Now
                GMT = Get_GMT()
                ' The current time is shifted back by GMT seconds, using the value just read from
                ' Get_GMT.
                dtm = DateAdd(DateInterval.Second, -GMT, Now)
                ' str may have the form "DateTime=1|offset|dst", which supplies the offset and
                ' daylight flag directly instead of reading them from the database.
                Dim v() As String = Split(str, "|")
                ' For a controller that cannot send daylight savings in the settime command.
                ' get daylight savings from "Get Params"
                If UBound(v) = 2 Then
                    SyncLock lockStatusUpdate
                        Controller(ca).GMT = v(1)
                        If Math.Abs(Val(Controller(ca).GMT)) > 13 Then Controller(ca).GMT = Controller(ca).GMT / 10
                        Controller(ca).DSM = Val("0" & v(2))
                    End SyncLock
                Else
                    SyncLock lockStatusUpdate
                        Controller(ca).GMT = R_CNR(ca, "gmt_offset")
                        If Math.Abs(Val(Controller(ca).GMT)) > 13 Then Controller(ca).GMT = Controller(ca).GMT / 10
                        Controller(ca).DSM = R_CNR(ca, "daylight_saving")
                    End SyncLock
                End If
                Dim gmto As Double = Controller(ca).GMT + DaylightSaving(ca)
                ' The controller's offset in hours, plus its daylight adjustment, is added back in
                ' seconds; an offset of 5.5 adds 19800 seconds.
                If gmto <> 0 Then dtm = DateAdd(DateInterval.Second, gmto * 3600, dtm)
                ' Each month counts as 31 days and each year as 12 such months from 2000. For
                ' example, Year-2000 = 1, Month = 2, Day = 3 at 04:05:06 gives (372 + 31 + 2) ×
                ' 86400 + 14706 = 35006706.
                dt = ((dtm.Year - 2000) * 12 * 31 + (dtm.Month - 1) * 31 + dtm.Day - 1) * 86400 + dtm.Hour * 60 * 60 + dtm.Minute * 60 + dtm.Second
                ' Only the part before the first "|" is sent, with its DateTime value replaced.
                s = Replace(v(0), "DateTime=1", "DateTime=" & dt.ToString)
            Else
                s = str
            End If

            If hAdr(ca) <> IntPtr.Zero And s <> "" Then
                SyncLock lockThis
                    i = ZK.SetDeviceParam(hAdr(ca), s)
                End SyncLock
                If i >= 0 Then
                    ok = True
                    If InStr(s, "FixAlarmState") Then
                        SyncLock lockStatusUpdate
                            ' The new alarm state is taken from the last character of the string
                            ' sent.
                            Controller(ca).FixAlarmState = Val("0" & Right(s, 1))
                        End SyncLock
                    End If
                    If InStr(str, "VerifyType=") Then
                        For d1 = 1 To 4
                            n = InStr(s, "Door" & d1 & "VerifyType=")
                            If n Then
                                ' "DoorNVerifyType=" is 16 characters long, so n + 16 points at
                                ' the value. Two characters are taken, and a trailing comma is
                                ' dropped; "Door1VerifyType=4," yields 4.
                                vrf = Mid(s, n + 16, 2)
                                If Right(vrf, 1) = "," Then vrf = Left(vrf, 1)
                                v1 = Val("0" & vrf)
                                sFunction = ""
                                d = 0
                                ' Only verify types 1, 4, 6, 10 and 11 are recognised; each maps
                                ' to an event code and a stored DoorVerify value. Other values are
                                ' ignored.
                                Select Case v1
                                    Case 1 : sFunction = "RI013" : d = 6
                                    Case 4 : sFunction = "RI005" : d = 5
                                    Case 6 : sFunction = "RI015" : d = 8
                                    Case 10 : sFunction = "RI014" : d = 7
                                    Case 11 : sFunction = "RI007" : d = 4
                                End Select
                                If sFunction <> "" Then
                                    ' The event is logged only when the stored value actually
                                    ' changes, so repeating the same setting does not log it
                                    ' again.
                                    If Controller(ca).DoorVerify(d1) <> d Then
                                        SyncLock lockStatusUpdate
                                            Controller(ca).DoorVerify(d1) = d
                                        End SyncLock
                                        F_logevent("0", CStr(Driver_ID) & "." & ca & ".1.R" & d1, sFunction, "", "")
                                    End If
                                End If
                            End If
                        Next d1
                    End If
                Else
                    ' A failed Reboot=1 request is still treated as success, and the controller is
                    ' taken offline.
                    If InStr(str, "Reboot=1") Then
                        ok = True
                        Go_Offline(ca)
                    Else
                        SyncLock lockStatusUpdate
                            Controller(ca).ErrorFlag = True
                            Controller(ca).Ret = i
                        End SyncLock
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            show_err("Set_Param:  " & ex.Message)
            SyncLock lockStatusUpdate
                Controller(ca).ErrorFlag = True
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the device's transaction table into a 10 MB buffer. Each well-formed line is
    ''' passed to pWrite_Events, and the table is then deleted. pHistory is cleared on both the
    ''' success and the exception path.
    ''' </summary>
    Sub Process_History(ByVal ca As UInteger)
        Try
            Dim i As Integer = 0
            Dim ar() As String
            Dim j As Integer
            Dim ok As Boolean = False
            Dim ec As String = ""
            Dim ecs() As String
            Dim len As Integer = 10 * 1024 * 1024
            Dim param(len) As Byte
            Dim cmd As String = ""
            Dim h As IntPtr
            Dim r As Short = 0
            Dim d As Boolean
            Dim s As Boolean

            ' The requested field list is tab-separated and names the seven columns expected in
            ' each returned row.
            ec = "Time_second" & vbTab & "Pin" & vbTab & "Cardno" & vbTab & "DoorID" & vbTab & "EventType" & vbTab & "InOutState" & vbTab & "Verified"
            h = hAdr(ca)
            If h <> IntPtr.Zero Then
                d = True
                SyncLock lockThis
                    i = ZK.GetDeviceData(h, param(0), len, "transaction", ec, "", cmd)
                End SyncLock
                If i >= 0 Then
                    ok = True
                    ' The whole buffer is decoded, so the text after the data is made of null
                    ' characters; these are stripped from the lines below.
                    ec = System.Text.Encoding.Default.GetString(param)
                    ecs = Split(ec, vbCr)
                    If UBound(ecs) >= 1 Then
                        ' Index 0 is skipped, so the first line returned is never written as an
                        ' event.
                        For j = 1 To UBound(ecs)
                            ar = Split(ecs(j), ",")
                            ' Only lines with exactly seven comma-separated fields are written.
                            ' Splitting on vbCr leaves vbLf at the start of each line, which is
                            ' why it is removed.
                            If UBound(ar) = 6 Then
                                ecs(j) = Replace(ecs(j), vbLf, "")
                                ecs(j) = Replace(ecs(j), vbCr, "")
                                ecs(j) = Replace(ecs(j), vbNullChar, "")
                                ecs(j) = Replace(ecs(j), vbTab, "")
                                pWrite_Events(ca, ecs(j), 0)
                            End If
                        Next
                        ' The device table is deleted only when at least two lines came back,
                        ' regardless of how many of them passed the field check.
                        Delete_Table(ca, "transaction", "")
                    End If
                End If

            End If

            SyncLock lockStatusUpdate
                Controller(ca).pHistory = False
            End SyncLock


            ' The large buffers are replaced with one-element arrays so their memory can be
            ' reclaimed.
            ReDim ecs(0)
            ReDim ar(0)
            ReDim param(0)

        Catch ex As Exception
            show_err("Process_History:  " & ex.Message)
            SyncLock lockStatusUpdate
                Controller(ca).pHistory = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Fetches pending real-time events into a 1 MB buffer and passes each vbCr-separated piece to
    ''' pWrite_Events with mode 1. A negative return sets ErrorFlag and Ret on the controller.
    ''' </summary>
    Sub RTLog(ByVal ca As UInteger)
        On Error GoTo err_handler
        Dim ret As Integer = 0
        Dim s As String = ""
        Dim ev() As String
        Dim i As Integer
        Dim rtText() As Byte
        Dim len As Integer = 1024 * 1024
        ReDim rtText(len)
        Dim h As IntPtr

        h = hAdr(ca)
        If h <> IntPtr.Zero Then
            SyncLock lockThis
                ret = ZK.GetRTLog(h, rtText(0), len)
            End SyncLock
            ' The wait happens after lockThis is released, so other device calls can run during
            ' it.
            Thread.Sleep(COMMAND_CHECK_INTERVAL)
            If ret >= 0 Then
                ' As in Process_History, the whole buffer is decoded, so the final piece carries
                ' the unused buffer as null characters.
                s = System.Text.Encoding.Default.GetString(rtText)
                ev = Split(s, vbCr)
                For i = 0 To UBound(ev)
                    pWrite_Events(ca, ev(i), 1)
                Next
            Else
                SyncLock lockStatusUpdate
                    Controller(ca).ErrorFlag = True
                    Controller(ca).Ret = ret
                End SyncLock
            End If

        End If
        ReDim ev(0)
        ReDim rtText(0)
        Exit Sub

err_handler:
        ' Any error simply ends the call; no error is logged.
        Return
        Resume Next
    End Sub
End Module
