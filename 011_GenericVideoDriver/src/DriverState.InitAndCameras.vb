' Manages the hardware side of the video driver. i_Init reads each polled controller's settings,
' from the controllers table or, in stand-alone mode, from the config file through Ctl_Field. It
' fills the shared Controller array and PollDriver flags, then registers each controller with
' GeneralVideoManager and asks for its camera list. Add_Cameras updates a camera's description;
' when no matching device row exists, it calls Add_Sub to create a new sub-controller with one
' camera device. Add_Sub numbers sub-controllers from Controller(ca).LastSub, which i_Init resets
' to -1. Trigger_Camera sends monitor/camera commands listed in an ini file, and Scrn_Controller
' publishes a controller's status.
Imports IS2000Common.Enums
Imports ISVideoInterface
Imports ADODB

Partial Module DriverState

#Region "Command line Subs"

    ''' <summary>
    ''' Creates sub-controller ha.ca.&lt;next number&gt; and one camera device under it. Example:
    ''' ha=3, ca=2, LastSub=-1, and the highest stored sub_controller_address is '0007'. Then
    ''' LastSub becomes 7 and l=8, so the rows written are sub-controller '3.2.8' with
    ''' sub_controller_address '0008' and device '3.2.8.C1' with device_address 'C001' and alarm_mm
    ''' set to DP.
    ''' </summary>
    Public Sub Add_Sub(ha As Integer, ca As Integer, cnt_type As Integer, desc As String, DP As String)
        ' A failing step is skipped and execution resumes at the next statement, so no error
        ' reaches the caller and later inserts still run.
        On Error GoTo oops
        Dim i, num, a As Integer, al As String
        Dim locrs As New Recordset
        locrs.ActiveConnection = DB_Hardware
        locrs.CursorType = CursorTypeEnum.adOpenKeyset
        locrs.LockType = LockTypeEnum.adLockOptimistic
        locrs.CursorLocation = CursorLocationEnum.adUseClient
        ' if this is the first one, find out where we are
        If Controller(ca).LastSub = -1 Then

            ' The 'ha.ca.%' pattern limits the lookup to this controller's sub-controllers, and
            ' descending order puts the highest sub_controller_address first. Only that first row
            ' is read. For rows written by this sub, the four-digit zero padding makes text order
            ' match numeric order.
            locrs.Open(SystemHelper.IS2_Lib.TSQL("select * from sub_controllers where address like '" & ha & "." & ca & ".%" & "' order by sub_controller_address desc"))
            ' With no rows, LastSub stays -1 and the first new sub-controller is numbered 0.
            If Not locrs.EOF Then ' anything available
                ' I am appending the 0 because most sub-controllers start at 23 not 123 
                Controller(ca).LastSub = Val("0" & locrs.Fields("sub_controller_address").Value)
            End If
            locrs.Close()
        End If
        ' increment and add one
        Dim l As Integer = Controller(ca).LastSub + 1
        ' LastSub is advanced before the insert, so the next call takes a new number even if this
        ' insert fails under the error handler.
        Controller(ca).LastSub = l
        ' Opens an updatable recordset on sub_controllers, which AddNew then uses to append the
        ' new row.
        locrs.Open(SystemHelper.IS2_Lib.TSQL("select * from sub_controllers where address = '" & ha & "." & ca & "." & l & "'"))
        locrs.AddNew()
        locrs.Fields("address").Value = ha & "." & ca & "." & l
        locrs.Fields("controller_address").Value = ha & "." & ca
        locrs.Fields("poll").Value = 1
        ' Keeps the last four characters: l=8 gives '0008', l=123 gives '0123'.
        locrs.Fields("sub_controller_address").Value = Right("0000" & l, 4)
        locrs.Fields("sub_controller_type").Value = cnt_type & ""
        locrs.Fields("description").Value = desc
        locrs.Fields("comm_channel").Value = 2
        locrs.Update()
        locrs.MoveLast()
        locrs.Close()

        Dim al1, gd As String
        al1 = ha & "." & ca & "." & l & "s"
        gd = ha & "." & ca & "c"
        al = ha & "." & ca & "." & l

        locrs = New Recordset
        locrs.ActiveConnection = DB_Hardware
        locrs.CursorType = CursorTypeEnum.adOpenStatic
        locrs.LockType = LockTypeEnum.adLockOptimistic
        locrs.CursorLocation = CursorLocationEnum.adUseClient
        ' The device table is opened by name only so that rows can be appended to it.
        locrs.Open(SystemHelper.IS2_Lib.TSQL("devices"))
        num = 0
        Dim a1 As Integer = 0
        a = 1
        ' With a fixed at 1, the loop adds a single camera device, C1 with device_address C001.
        For i = 1 To a
            locrs.AddNew()
            locrs.Fields("address").Value = al & ".C" & i
            locrs.Fields("sub_controller_address").Value = al
            locrs.Fields("device_address").Value = "C" & Right("000" & i, 3)
            locrs.Fields("device_type").Value = "Camera"
            locrs.Fields("Device").Value = "Camera"
            locrs.Fields("description").Value = desc
            locrs.Fields("alarm_mm").Value = DP
            locrs.Update()
        Next
        locrs.Close()

        Exit Sub
oops:
        Resume Next
    End Sub

    ''' <summary>
    ''' Astr is pipe-separated and needs at least six fields: field 2 is the controller number,
    ''' field 4 the camera description and field 5 the monitor, which is stored as alarm_mm. No
    ''' error handler is set, so a shorter string raises an exception to the caller.
    ''' </summary>
    Public Sub Add_Cameras(Astr As String)
        Dim ST() As String = Split(Astr, "|")
        Dim Mon As String = ST(5)
        Dim locrs As New Recordset
        locrs.ActiveConnection = DB_Hardware
        locrs.CursorType = CursorTypeEnum.adOpenForwardOnly
        locrs.LockType = LockTypeEnum.adLockOptimistic
        locrs.CursorLocation = CursorLocationEnum.adUseClient

        ' Single quotes are doubled so the values stay inside the SQL literals. The pattern
        ' matches any camera device under any sub-controller of that controller.
        locrs.Open(SystemHelper.IS2_Lib.TSQL("select * from devices where address like '" & Driver_ID & "." & Replace(ST(2), "'", "''") & ".%.C%' and alarm_mm = '" & Replace(Mon, "'", "''") & "'"))

        ' Only the first matching row is updated.
        If Not locrs.EOF Then
            locrs.Fields("description").Value = ST(4)
            locrs.Update()
            locrs.Close()
        Else
            locrs.Close()
            Dim ca As Integer
            'If the record was deleted then reassign it
            ca = Val(ST(2))
            ' Val of '0' plus ST(2) yields 0 for an empty field instead of failing. The Type
            ' stored for the controller by i_Init becomes the new sub-controller's type.
            Add_Sub(Driver_ID, Val("0" + ST(2)), Controller(ca).Type, ST(4), Mon)
        End If
    End Sub

#End Region

#Region "Controller Status and Initialize"

    ''' <summary>
    ''' Field fld of controller J: from rs, or in stand-alone mode, where there is no recordset, from
    ''' the Controller_<Driver_ID>.<J> section of the config file, whose keys are the column names.
    ''' </summary>
    Private Function Ctl_Field(rs As Recordset, J As UInt32, fld As String) As Object
        If StandAlone_Mode = 0 Then Return rs.Fields(fld).Value
        Return SystemHelper.Read_Config("Controller_" & Driver_ID & "." & J, fld)
    End Function

    Public Sub i_Init(ByVal adr As String)
        On Error GoTo oops
        Dim errstr As String = "", kill_setflag As Boolean, auto_reboot, reboot_time, cnt_stuff, rbt As String
        Dim tries, Err_Code As Short
        Dim cnt_timeout, Driver_Data, Log_It, Log_Path, Log_Name, Rcv_timeout As String
        Dim cntrl As Short
        Dim cntrl1, sec, zr, Lic_Key, ptr, Prt_info, Prt2_info, Prt2_SP, Prt_SP As String
        Dim I, num As Integer, J As UInt32
        Dim DRds, DGrp As Short, cnt_grp As String = ""
        Dim DTime, nowtime As Double, Ip_Addr As String = "", Net As String = ""
        Dim Soc, MAC, Client_SW, Model As String, Password As String = "", Comm_mode As String = ""

        Add_List("I_Init Function Started")

        Dim a1 As String
        Dim locrs As Recordset
        Dim drv1, drv2 As String
        Dim locstat As Boolean = False

        nowtime = utag()
        nowtime = 0.0#
        ' Only the PollDriver flags being re-initialized are cleared. A controller whose poll
        ' value is not 1 keeps its flag at 0.
        If adr = "I" Then
            ' Clear Array if initializing all
            For J = 0 To 254
                PollDriver(J) = 0
            Next J
        Else
            ' adr other than 'I' is an address whose part after the first dot is the controller
            ' number; for example, '5.12' gives InStr 2, Mid from 3 yields '12', so J=12.
            J = InStr(adr, ".")
            J = Val("0" + Mid(adr, J + 1))
            PollDriver(J) = 0
        End If
        locstat = True
        If StandAlone_Mode = 0 Then
            locrs = New Recordset
            locrs.ActiveConnection = DB_Hardware
            locrs.CursorType = CursorTypeEnum.adOpenForwardOnly
            locrs.LockType = LockTypeEnum.adLockOptimistic
            locrs.CursorLocation = CursorLocationEnum.adUseClient

            If adr = "I" Then
                locrs.Open(SystemHelper.IS2_Lib.TSQL("select * from controllers where driver_id = " & Driver_ID & " order by controller_address"))
            Else
                locrs.Open(SystemHelper.IS2_Lib.TSQL("select * from controllers where driver_id = " & Driver_ID & " and address = '" & Replace(adr, "'", "''") & "'"))
            End If
        Else ' get config file and set things up. 
            Dim t_chr As Short
            ' In stand-alone mode Err_Code holds the last controller number to read. It is 254 for
            ' all controllers, or J itself, so the loop runs once.
            If adr = "I" Then
                t_chr = 0
                Err_Code = 254
                J = 0
            Else
                t_chr = InStr(adr, ".")
                t_chr = Mid(adr, t_chr + 1)
                Err_Code = t_chr
                J = t_chr
            End If

        End If
        gbl_errnum = 0
        Do
            ' Reading through Ctl_Field lets the same line serve both database and stand-alone
            ' mode.
            Dim CT As Integer = Val("0" & Ctl_Field(locrs, J, "controller_type"))
            If StandAlone_Mode = 0 Then
                If locrs.EOF Then Exit Do
                ' When db_err_proc reports a database error, the recordset is closed and
                ' initialization ends.
                If db_err_proc() Then
                    locrs.Close()
                    Exit Sub
                End If
                cntrl = Val("0" & locrs.Fields("poll").Value)
                ' In database mode J comes from each row's controller_address, so Controller and
                ' PollDriver are indexed by that number.
                J = Val(locrs.Fields("controller_address").Value)
            Else
                ' get all the info from config file
                If J > Err_Code Then Exit Do
                cntrl = Val("0" & SystemHelper.Read_Config("Controller_" & Driver_ID & "." & J, "Poll"))

            End If
            Dim reg As String = "root"

            If cntrl = 1 Then
                Add_List("Turn POLLING ON for " & J)
                Max_Events = Val("0" & Ctl_Field(locrs, J, "max_events"))
                ' A zero or missing max_events falls back to 5000.
                If Max_Events = 0 Then Max_Events = 5000
                tries = Val(Ctl_Field(locrs, J, "physical_address")) & ""
                PollDriver(J) = 1
                drv1 = Val("0" & Ctl_Field(locrs, J, "Connection_Type")) & ""
                Controller(J).Password = "" & Ctl_Field(locrs, J, "password")
                ' A blank or whitespace-only password is replaced with 'password'.
                If LTrim(RTrim(Controller(J).Password)) = "" Then Controller(J).Password = "password"
                Controller(J).Port = Val("0" & Ctl_Field(locrs, J, "baud_rate"))
                ' Resetting LastSub makes the next Add_Sub for this controller query the database
                ' for the highest existing sub-controller number.
                Controller(J).LastSub = -1
                cnt_timeout = Val("0" & Ctl_Field(locrs, J, "Poll_Delay")) & ""
                cnt_timeout = "5000"
                Rcv_timeout = Val("0" & Ctl_Field(locrs, J, "retry_count")) & ""
                Controller(J).IP = "" & Ctl_Field(locrs, J, "EC_1_Name")
                Controller(J).User = "" & Ctl_Field(locrs, J, "ec_1_physical_address")
                Prt_info = Val("0" & Ctl_Field(locrs, J, "channel")) & ""
                Model = "" & Ctl_Field(locrs, J, "model")
                Controller(J).Type = CT

                Add_List("======================== Initializing Connection to IS Video Driver ====================")
                Add_List(String.Format("IP={0}", Controller(J).IP))
                Add_List(String.Format("Port={0}", Controller(J).Port))
                Add_List(String.Format("User={0}", Controller(J).User))
                Add_List(String.Format("Password={0}", "****"))
                ' The dictionary carries the connection settings handed to GeneralVideoManager;
                ' Port is stored in its string form.
                Dim dic As New Dictionary(Of String, String)
                dic.Add("UserName", Controller(J).User)
                dic.Add("Password", Controller(J).Password)
                dic.Add("Address", Controller(J).IP)
                dic.Add("Port", Controller(J).Port)
                Dim VST As IS2000Common.Enums.VideoServerType
                ' controller_type codes not listed, and the two cases with no statement, leave VST
                ' at its default value.
                Select Case CT 'NVR
                    Case 30301 : VST = VideoServerType.Exacq
                    Case 30304 : VST = VideoServerType.Milestone
                    Case 30306 : VST = VideoServerType.Pelco
                    Case 30305 : VST = VideoServerType.Dedicated
                    Case 30307 : VST = VideoServerType.Dallmeier
                    Case 30308 : VST = VideoServerType.Avigilon
                    Case 30309 : VST = VideoServerType.Genetec
                    Case 30000 : VST = VideoServerType.Proto
                        ' Only this case adds CommandPort, taken from the poll_delay column.
                        dic.Add("CommandPort", Val("0" & Ctl_Field(locrs, J, "poll_delay")))
                    Case 30302 'DVR
                    Case 30303 'Annex
                End Select
                ' The controller is registered under J, and its camera list is requested right
                ' after under the same J.
                GeneralVideoManager.Instance.AddController(J, VST, dic)
                GeneralVideoManager.Instance.GetCameraList(J)
                Add_List("======================== Connected to Milestone Controller ====================")

                Model = "IS Video Driver"
                Controller(J).Serial_Num = ""
                Controller(J).Firmware_Version = ""
                Controller(J).StatusTimer = 0
                Controller(J).Num_Users = 0
                Controller(J).Model = Model
                Controller(J).Polly = 3
            End If

            gbl_errnum = 0
            ' Database mode moves to the next row. Stand-alone mode tries the next number up to
            ' 254, and numbers whose Poll key is not 1 are passed over without setup.
            If StandAlone_Mode = 0 Then
                locrs.MoveNext()
                If locrs.EOF Then Exit Do
            Else
                J = J + 1
                If J > 254 Then Exit Do
            End If
        Loop
        If StandAlone_Mode = 0 Then
            If locstat Then locrs.Close()
        End If
        Exit Sub
oops:
        ' Errors are logged through show_err. Error 91 ends the sub after logging; any other error
        ' resumes at the next statement.
        errName = "err_I_Init"
        show_err("I_Init:  " & Err.Description)
        If Err.Number = 91 Then
        Else
            Resume Next
        End If
    End Sub
#End Region

#Region "Cameras Routines"

    '************************************************************************************************************
    '*                      TRIGGER_CAMERA
    '*    Purpose:  This function will trigger cameras
    '*
    '*    Input  :  [1] - String variable containing camera info
    '*    Output :  NONE
    '************************************************************************************************************
    Public Sub Trigger_Camera(ByRef s As String)
        Dim tb As Short
        Dim Camera As String = ""
        Dim Monitor As String = ""
        Dim Protocol As String = ""
        ' Section s of camera<Driver_ID>.ini under RemotePath can list Monitor, Camera and
        ' Protocol entries numbered 1 to 10. Each number with both Camera and Monitor set sends
        ' one command, even when its Protocol is empty.
        For tb = 1 To 10
            Monitor = SystemHelper.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Monitor" & tb, False)
            Camera = SystemHelper.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Camera" & tb, False)
            Protocol = SystemHelper.IS2_Lib.read_info(RemotePath & "\camera" & Driver_ID & ".ini", s, "Protocol" & tb, False)
            If Camera <> "" And Monitor <> "" Then
                ' The command is echoed to the list only when Display_MCS is set; it is sent
                ' either way.
                If SystemHelper.Display_MCS Then
                    Add_List("CCTV Command: cam=" & Camera & " mon=" & Monitor & " protocol=" & Protocol)
                End If
                DriverCommands.send_vid_cmd(1, Monitor & "", Camera & "", Protocol & "")
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Publishes controller cc's state as Status and DateTime joined by '|', under the key
    ''' Driver_ID.cc; for example, controller 7 of driver 4 is keyed '4.7'. Errors are logged and
    ''' execution resumes.
    ''' </summary>
    Public Sub Scrn_Controller(cc As UInt32)
        On Error GoTo oops

        Dim st1 As String
        SystemHelper.IS2_Lib.Update_State(Controller(cc).Status & "|" & Controller(cc).DateTime, Driver_ID & "." & cc)
        Exit Sub
oops:
        errName = "err_Scrn_Controller"
        show_err("scrn_Controller:  (" & st1 & ") " & Err.Description)
        Resume Next
    End Sub

End Module
