Option Strict Off
Option Explicit On

Imports System
Imports System.ServiceProcess
Imports System.Timers
Imports ADODB
Imports Microsoft.Win32
Imports System.Configuration.Install.TransactedInstaller
Imports Microsoft.VisualBasic


Partial Module m_cnr

    ''' <summary>
    ''' Returns the value as text, turning a negative 16-bit or 32-bit reading into its unsigned
    ''' form: offset 0 adds 65536, so -1 gives "65535", and offset 1 adds 4294967296, so -1 gives
    ''' "4294967295". A negative value with any other offset returns "", and a value of zero or more
    ''' is returned unchanged as text.
    ''' </summary>
    Public Function IntegerToUnsigned(ByVal Value As Integer, ByVal offset As Short) As String
        IntegerToUnsigned = ""
        If Value < 0 Then
            Select Case offset
                Case 0
                    IntegerToUnsigned = (Value + 65536)
                Case 1
                    IntegerToUnsigned = (Value + 4294967296.0)
            End Select
        Else
            IntegerToUnsigned = Value
        End If
    End Function

    '-----------------------------------------------------------------------------------
    '  Name:    II_LogEvent
    '  Inputs:  t, src, dev, e, ed, RegRet, cnr, da
    '  Outputs: 
    '  Comment: Insert event from controller into datbase based on d350 type commands.
    '-----------------------------------------------------------------------------------
    Public Sub II_LogEvent(ByVal t As String, ByVal src As String, ByVal lt As Short,
        ByVal t1 As String, ByVal dev As String, ByVal e As String, ByVal ed As String,
        ByVal RegRet As Short, ByVal cnr As String, ByVal c As String, ByVal ad As String,
        ByVal n As String, ByVal SQLt As String)
        On Error GoTo L3

        Dim da, q, evas As String

        ' A region of 0 means the caller did not supply one, so it is looked up from the source
        ' address.
        If RegRet = 0 Then RegRet = Region_Return(src)
        ' SQLt is placed into the VALUES list as it is, without quotes, so the caller must pass it
        ' already in SQL form.
        da = SQLt
        q = ""

        ad = Clean_Str(ad)
        ' The name is cleaned and then cut to EVENT_CHECK_INTERVAL characters before it goes into
        ' the name column.
        n = Microsoft.VisualBasic.Left(Clean_Str(n), EVENT_CHECK_INTERVAL)
        ' Each text value that goes inside quotes has its single quotes doubled so that it stays
        ' inside its SQL string literal.
        t = Replace(t, "'", "''")
        src = Replace(src, "'", "''")
        dev = Replace(dev, "'", "''")
        e = Replace(e, "'", "''")
        ed = Replace(ed, "'", "''")

        ' The value of c picks one of three row shapes: an empty c leaves out data2, a c
        ' containing a space writes a single space to data2, and any other c also fills data and
        ' group_id from C1, C2 and PID.
        If c <> "" Then
            ' InStr returns the position of the space, and under Option Strict Off any position
            ' other than 0 counts as True.
            If InStr(c, " ") Then
                q = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type) "
                Select Case SQL_Server
                    Case 2
                        q = q & "VALUES (" & RegRet & "," & da & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                    Case Else
                        q = q & "VALUES (" & RegRet & "," & da & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "',' '," & lt & ") "
                End Select
            Else
                q = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, data, group_id) "
                If c = "" Then c = " "
                If C2 = "" Then C2 = " "
                Select Case SQL_Server
                    Case 2
                        ' Prefixing "0" to C1 makes an empty C1 read as 0, so the data column
                        ' always gets a number.
                        q = q & "VALUES (" & RegRet & "," & da & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Replace(C2, "'", "''") & "'," & lt & "," &
                            Val("0" & C1) & "," & PID & ") "
                    Case Else
                        q = q & "VALUES (" & RegRet & "," & da & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "','" & Replace(C2, "'", "''") & "'," & lt & "," &
                            Val("0" & C1) & "," & PID & ") "
                End Select
            End If
        Else
            q = "INSERT INTO events ([region_id],[date], time_num, time_string, address, address_description, device, event_id, event_description, name, log_type) "

            Select Case SQL_Server
                Case 2
                    q = q & "VALUES (" & RegRet & "," & da & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
                Case Else
                    q = q & "VALUES (" & RegRet & "," & da & "," & t1 & ",'" & t & "','" & src & "','" & ad & "','" & dev & "','" & e & "','" & ed & "','" & n & "'," & lt & ") "
            End Select
        End If

        If InStr(q, "VALUES") Then
            ' The finished INSERT text goes to the library's event writer with a second argument
            ' of 0.
            Call IS2_Lib.Write_EventAlarm(q, 0)
        End If

        Exit Sub
L3:
        Call show_err("II_LogEvent:  " & Err.Description)

        ' After the error is reported, execution carries on at the line after the one that failed.
        Resume Next
    End Sub

    Public Sub Site_Router(ByVal evt As String, ByVal msg As String)
        On Error Resume Next

        Dim cs As String = ""
        Dim evts As String = ""

    End Sub

    '-----------------------------------------------------------------------------------
    '  Name:    Go_Offline
    '  Inputs:
    '  Outputs:
    '  Comment: Copy driver status based on loss of connection
    '-----------------------------------------------------------------------------------
    Public Sub Go_Offline(ByVal ca As Short)
        On Error Resume Next

        Dim ls As String
        Dim si As String
        Dim chs As Short
        Dim g As String
        Dim x As String

        ls = ca
        ' update driver status, controller status
        '  1) driver status
        Add_List("Status Offline:  SCP=" & ca)
        ' The serial number, IP and model are written to the driver status record before they are
        ' blanked, so that record keeps the last known identity together with status 0.
        chs = Controller(ca).Status
        si = "0;" & ca & ";" & Controller(ca).Serial_Num & ";" & Controller(ca).IP & ";" & Controller(ca).Model
        Write_Info("Status_Drivers", ca & "", si, "\Status\Driver")

        'blank things out
        Controller(ca).Serial_Num = ""
        Controller(ca).Info = ""
        Controller(ca).Firmware_Version = ""

        ' A status of 0 lets Go_Online tell, when the controller answers again, that it is coming
        ' back rather than already online.
        Controller(ca).Status = 0   '---[ No response ]---

        ' update database controller status
        g = DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=0 where address = '" & Driver_ID & "." & ca & "'")).ToString
        DMPInterface.DMPManager.Instance.RemoveController(CUInt(ca))

        ' The per-controller status file name pads the number to three digits, so controller 7
        ' gives "Controller007". Under On Error Resume Next, a missing file does not stop the
        ' rest.
        Kill(LocalPath & "\Status\Controller" & Microsoft.VisualBasic.Right("000" & ca, 3))

        ' Write_Status for this controller is raised to at least 1 and never lowered.
        If Write_Status(ca) < 1 Then
            Write_Status(ca) = 1
        End If
    End Sub

    '-----------------------------------------------------------------------------------
    '  Name:    F_LogEvent
    '  Inputs:	
    '  Outputs:	
    '  Comment:	Filter events by q350 type, store short events and send long messages 
    '-----------------------------------------------------------------------------------                          
    Public Sub F_logevent _
                    (ByVal dt As String, ByRef src As String, ByVal e As String, ByVal c As String,
                     Optional ByVal cardinfo As String = "")
        On Error GoTo L1

        Dim scp_start As Short
        Dim scp_end As Short
        Dim filenum As Short
        Dim fn As String
        Dim q As Short
        Dim rd As Short
        Dim scp_length As Short

        fn = ""
        rd = 999
        '  Lookup event
        If StandAlone_Mode = 0 Then
            ' The event's Log_Type from the database decides how it is handled. When there is no
            ' row, r_event_desc gives "999", which is logged below as a data error.
            rd = Val("0" & r_event_desc(e, "Log_Type"))
        Else
            rd = 103    'unknown
        End If
        ' The library's state record is updated for every event, before any filtering by log type.
        IS2_Lib.Update_State(e, src)
        ' For a source such as "5.12.3", scp_start is 3 and scp_end is 5, so the device file is
        ' "devices12" and the key is looked up in section "5.12.3".
        scp_start = InStr(src, ".") + 1
        scp_end = InStr(scp_start, src, ".")
        If True Then
            Select Case Left(e, 2)
                ' Only events with these prefixes may have their log type overridden by a value
                ' from the device file.
                Case "RO", "RI", "UC", "IO", "II", "OO"

                    If StandAlone_Mode = 0 Then
                        scp_length = Val("0" & r_devicel("devices" & Mid(src, scp_start, scp_end - scp_start), src, e))
                    Else
                        scp_length = rd
                    End If

                    ' A device value from 1 to 998 replaces the log type. A value of 0 or 999
                    ' keeps the value from the event table.
                    Select Case scp_length
                        Case 1 To 998
                            rd = scp_length
                    End Select
            End Select
        End If

        ' Log type 0 is dropped. Types 1 to 99 and 111 to 208 become .alm files and types 101 to
        ' 103 become .evt files; 999 is logged as an error, and any other value does nothing.
        Select Case rd
            Case 0

            Case 1 To 99, 111 To 208 ' alarm
                filenum = FreeFile()
                If filenum > 0 Then
                    fn = utag() & ".alm"
                    I_logevent(dt, src, e, c, rd, cardinfo)
                    ' The file named from utag() is copied from LocalPath into the Events folder
                    ' and then deleted from LocalPath.
                    FileCopy(LocalPath & "\" & fn, LocalPath & "\Events\" & fn)
                    Kill(LocalPath & "\" & fn)
                End If
            Case 101 To 103 ' event
                fn = utag() & ".evt"
                If StandAlone_Mode > 0 Then
                    ' In stand-alone mode, a time string shorter than 8 characters, such as the
                    ' "0" that Go_Online passes, is replaced by the current time, either local or
                    ' UTC.
                    If Len(dt) < 8 Then
                        If ZULU_Time = 0 Then
                            dt = Format(Now, "MM/dd/yyyy HH:mm:ss")
                        Else
                            GMT = Get_GMT()
                            ' Get_GMT gives the offset in seconds, so at UTC+1 this subtracts 3600
                            ' seconds and at UTC-5 it adds 18000.
                            dt = Format(DateAdd(DateInterval.Second, -GMT, Now), "MM/dd/yyyy HH:mm:ss")
                        End If
                    End If
                End If
                I_logevent(dt, src, e, c, rd, cardinfo)
                FileCopy(LocalPath & "\" & fn, LocalPath & "\Events\" & fn)
                Kill(LocalPath & "\" & fn)
            Case 999
                err_Log("Data Error occured in F_Logevent case 999 for event " & e)
        End Select

        q = Len(c)

        Exit Sub
L1:
        errName = "err_F_logevent"
        Call show_err("F_LogEvent:  " & Err.Description)

        Resume Next
    End Sub

    Public Function Get_GMT() As Double
        Dim gt As TimeZone = TimeZone.CurrentTimeZone
        Dim u As DateTime
        u = gt.ToUniversalTime(Now)
        ' The offset from UTC in seconds, positive east of Greenwich, for the current moment, so
        ' it follows daylight saving.
        Get_GMT = gt.GetUtcOffset(Now).TotalSeconds
    End Function

    '-----------------------------------------------------------------------------------
    '  Name:	Go_Online
    '  Inputs:	ByVal
    '  Outputs:	
    '  Comment:	
    '-----------------------------------------------------------------------------------
    Public Sub Go_Online(ByVal ca As UInt32)
        On Error Resume Next

        Dim chs As Short
        Dim ctlr As UInt32
        Dim q As String
        Dim si As String
        Dim cnr As String


        ctlr = ca
        ' The PO001 event and the reset of the status strings happen only when the controller
        ' changes to online. Repeated calls only refresh the name, the status record and the
        ' database.
        If Controller(ctlr).Status <> 1 Then
            chs = 1  '---[ update controller status ]---
            Controller(ctlr).Status = chs
            cnr = "0"
            si = Driver_ID & "." & ctlr
            ' si is passed by reference, so F_logevent could change it.
            F_logevent(cnr, si, "PO001", "", "")

            ' The point status strings start all "0": 599 characters for inputs and outputs, and
            ' 32 for doors and areas.
            Controller(ctlr).Input_Status = New String("0"c, 599)
            Controller(ctlr).Output_Status = New String("0"c, 599)
            Controller(ctlr).Door_Status = New String("0"c, 32)
            Controller(ctlr).Areas_Status = New String("0"c, 32)
        End If
        Refresh_Controller_Name(ctlr)

        ' The status record uses the same "status;number;serial;IP;model" layout as Go_Offline,
        ' with a leading 1.
        q = "1;" & ctlr & ";" & Controller(ctlr).Serial_Num & ";" & Controller(ctlr).IP & ";" & Controller(ctlr).Model
        Write_Info("Status_Drivers", ctlr & "", q, "\Status\Driver")

        Dim g As String
        g = DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=1 where address = '" & Driver_ID & "." & ctlr & "'")).ToString

        Add_List("Status Online:  AXIS=" & ctlr)
    End Sub

    '-----------------------------------------------------------------------------------
    '  Name: Add_Event_Type
    '  Inputs: evt (Event ID, desc (Description of Event, lt (Log Type of event)
    '  Outputs:
    '  Comment: If event does not exist in the database, add it to the event_
    '-----------------------------------------------------------------------------------
    Public Sub Add_Event_Type(ByVal evt As String, ByVal desc As String, ByVal lt As Short)
        On Error GoTo ERR_Add_Event_Type

        Dim prs As New ADODB.Recordset

        prs.ActiveConnection = DB_Access
        prs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        prs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        prs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' A client-side, forward-only cursor is enough here because the recordset is only checked
        ' for EOF.
        prs.Open(IS2_Lib.TSQL(("select * from event_descriptions where event_id = '" & Replace(evt, "'", "''") & "'")))

        ' An event id that already exists is left as it is, so repeated calls do not overwrite its
        ' description or log type.
        If prs.EOF Then
            DB_Access.Execute(IS2_Lib.TSQL("INSERT INTO Event_Descriptions (Event_ID, Description, Log_Type, Triggerred) VALUES ('" & Replace(evt, "'", "''") & "','" & Replace(desc, "'", "''") & "', " & lt & ", 0)"))
        End If
        prs.Close()

Exit_ERR_Add_Event_Type:
        Exit Sub

ERR_Add_Event_Type:
        errName = "ERR_Add_Event_Type"
        Call show_err(errName & ":  " & Err.Description)
        ' On a failure, execution goes on with the next line, so prs.Close still runs.
        Resume Next
    End Sub
End Module
