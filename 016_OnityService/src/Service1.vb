' Runs a Windows service whose start-up builds shared driver state and then hands control to a
' background processing loop. Main registers one Service1 with ServiceBase.Run. OnStart calls
' m_cnr.Start_Main and then START_UP, and OnStop calls m_cnr.Shutdown. START_UP reads settings
' from the sys2 and config files and finds the driver ID, either from the drivers table or, in
' stand-alone mode, from configuration. It then sizes and clears the per-connection arrays held in
' m_cnr and OS and prepares the driver's working folders. Its last step starts m_cnr.Main_Process
' on a new thread, so the arrays it prepares are already in place when that thread runs.
Imports System.ServiceProcess
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.

        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Designer container for components; it may stay Nothing, which is why Dispose tests it before
    ''' use.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Holds the thread that START_UP starts on m_cnr.Main_Process.
    ''' </summary>
    Private mainProcessThread As System.Threading.Thread
    Private mainProcessThread2 As System.Threading.Thread

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base class still releases its resources even if
        ' disposing the components throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If

                ' Add any cleanup code here.

            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' ServicesToRun is handed to ServiceBase.Run, which blocks on this thread and dispatches the
    ''' start and stop requests for the listed services until they all stop.
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        'More than one NT Service may run within the same process. To add
        'another service to this process, change the following line to
        'create a second service object. For example,
        '
        ' ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "Service1"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Start_Main is called before START_UP, so whatever it sets up on m_cnr already exists
        ' when the settings below are written into m_cnr.
        m_cnr.Start_Main()
        START_UP()
    End Sub
    Protected Overrides Sub OnStop()
        ' Only m_cnr.Shutdown is called here; the thread started in START_UP is not referenced
        ' again in this file.
        m_cnr.Shutdown()
    End Sub
    Sub START_UP()
        ' From here on, any error jumps to Err_Start_UP, which reports it and resumes at the
        ' statement after the one that failed. Start-up therefore runs to its end even when
        ' individual steps fail.
        On Error GoTo Err_Start_UP
        Dim FullPathName As String = ""
        Dim strtp_File As String = ""
        Dim Scanner_Module As Integer
        Dim Encoder_Module As Short
        Dim Active_Letters As String
        Dim Comm_Driver As String
        Dim Metra_Comm_Driver As String
        Dim Aperio_Comm_Driver As String
        Dim Precision_Comm_Driver As String
        Dim Precision2_Comm_Driver As String
        Dim Precision3_Comm_Driver As String
        Dim Simplex_Comm_Driver As String
        Dim Onity_Comm_Driver As String
        Dim outbox_driver As String = ""
        Dim readyfolder As String
        Dim purgetime As String
        Dim Keypad_numbers As String
        Dim Common_Logfile As String = ""
        Dim tempdrv As String = ""
        Dim tempstr As String = ""
        Dim OS_license As String = ""
        Dim ComputerName_Leftover As String = ""
        Dim file_name As String = ""
        Dim temp As String
        Dim Match As String = ""
        Dim Driver_check As String = ""
        Dim counter As String = ""
        Dim cntrl_index As Short
        Dim Dir_Section As String = ""
        Dim temp1 As String = ""
        Dim temp2 As String = ""
        Dim tmp_str As String = ""
        Dim ThreadStart2 As System.Threading.ThreadStart

        ' Captures the GMT offset once at start; it is logged further down together with the
        ' ZULU_Time setting.
        m_cnr.GMT = m_cnr.Get_GMT
        m_cnr.TimerCount = 0
        m_cnr.TimerEventCount = 0
        m_cnr.FileRead = False
        m_cnr.Process_Flag = False 'Used to determine if already processing another driver file still (if flag is still set to true).
        m_cnr.dll_ver = "1.0"
        m_cnr.RemotePath = OS.IS2_Lib.readsys2("OS", "RemotePath")

        Dim HOSTNAME As String = System.Net.Dns.GetHostName()
        ' Uses the first address listed for the host name; it is stored in m_cnr and written to
        ' the log below.
        Dim IPADDRESS As String = System.Net.Dns.GetHostByName(HOSTNAME).AddressList(0).ToString()
        m_cnr.IP_Address = IPADDRESS

        ' Dir lists normal files in the remote folder. If it finds none, it returns an empty
        ' string and End terminates the whole process at once, without running the rest of
        ' start-up.
        counter = Dir(m_cnr.RemotePath & "\", FileAttribute.Normal)
        If counter = "" Then
            End
        End If
        OS.IS2_Lib.RemotePath = m_cnr.RemotePath
        OS.Wait(10)

        OS.IS2_Lib.LocalPath = OS.IS2_Lib.readsys2("OS", "LocalPath")
        '************************************************
        '** This is to fix the problem of the dongle versions
        OS.IS2_Lib.RandNum = OS.IS2_Lib.lastmod
        '************************************************

        m_cnr.StandAlone_Mode = 0
        ' Prefixing "0" makes an empty or missing setting read as 0 instead of failing. For
        ' example, "" becomes Val("0") = 0, and "1" becomes Val("01") = 1. The same pattern is
        ' used for every numeric setting below.
        m_cnr.StandAlone_Mode = Val("0" & OS.Read_Config("General", "StandAlone"))
        m_cnr.ZULU_Time = Val("0" & OS.Read_Config("General", "ZULU_Time"))
        m_cnr.Utag_Counter = Val("0" & OS.IS2_Lib.readsys2("OS", "UTAG"))

        'Check if = \
        If Right(m_cnr.RemotePath, 1) = "\" Then
            ' Removes one trailing backslash so that later joins such as RemotePath & "\info"
            ' produce a single separator. For example, "C:\Site\" becomes "C:\Site".
            m_cnr.RemotePath = Left(m_cnr.RemotePath, Len(m_cnr.RemotePath) - 1)
        End If

        m_cnr.SitePath = OS.IS2_Lib.readsys2("OS", "SitePath")

        '******************************************************************************************************************************
        'Get Driver name from dvr file
        '******************************************************************************************************************************
        If m_cnr.StandAlone_Mode = 0 Then
            ' In database mode, the display name comes from the Description entry of the
            ' Parameters section in the driver's .dvr file, which is named after the same 24000
            ' type code used in the drivers query.
            m_cnr.Driver_Name = OS.IS2_Lib.read_info(m_cnr.RemotePath & "\hardware\" & 24000 & ".dvr", "Parameters", "Description")
        Else
            m_cnr.Driver_Name = "Onity Driver"
        End If

        '******************************************************************************************************************************
        OS.ComputerName = ""
        'Check if already pulled the Computer's name
        If OS.ComputerName = "" Then
            ' Because ComputerName is cleared just above, this block runs on every start. It takes
            ' the Windows machine name, then looks for a General entry keyed by that name, and if
            ' one exists its upper-cased value replaces the name.
            OS.ComputerName = System.Environment.MachineName.ToString()
            ComputerName_Leftover = ""
            ComputerName_Leftover = UCase(OS.Read_Config("General", OS.ComputerName))
            If ComputerName_Leftover <> "" Then 'There is a different Computer name assigned to it in the sys2 instead of pulling the name from Windows
                OS.ComputerName = ComputerName_Leftover
            End If
        End If

        m_cnr.Set_ConneX(1)
        If OS.Display_MCS = True Then
            m_cnr.Add_List("OWL License:  " & OS.Features.OWL)
        End If

        ' Registers six extra event codes with their display texts, all with the same numeric
        ' third argument.
        m_cnr.Add_Event_Type("RI009", "Reader Mode:  Office First", 103)
        m_cnr.Add_Event_Type("RI010", "Reader Mode:  Blocked", 103)
        m_cnr.Add_Event_Type("RI011", "Reader Mode:  Emergency Lock", 103)
        m_cnr.Add_Event_Type("RI012", "Reader Mode:  Emergency Unlock", 103)
        m_cnr.Add_Event_Type("OO006", "Door is Momentarily Unlocked", 103)
        m_cnr.Add_Event_Type("DO499", "Low Battery Warning", 103)
        ' A zero or missing Status_Timer falls back to 1000.
        OS.Status_Timer = Val("0" & OS.IS2_Lib.ReadSys2("OS", "Status_Timer"))
        If OS.Status_Timer = 0 Then
            OS.Status_Timer = 1000
        End If

        ' A zero or missing Max_Access_Levels falls back to 255, and the same value is copied into
        ' IS2_Lib on the line below.
        m_cnr.Max_Access_Levels = Val("0" & OS.IS2_Lib.ReadSys2("OS", "Max_Access_Levels"))
        If m_cnr.Max_Access_Levels = 0 Then
            m_cnr.Max_Access_Levels = 255
        End If

        OS.IS2_Lib.Do_Not_Show = 1
        OS.IS2_Lib.Ten_Digit = Val("0" & OS.IS2_Lib.ReadSys2("OS", "10_digits"))
        OS.IS2_Lib.Max_Access_Levels = m_cnr.Max_Access_Levels


        '***
        '*** Get the Access Database Specification **************************************
        '***
        m_cnr.ACL_CARD_MAX = OS.Read_Config2("Access Database Specification", "ACL_CARD_MAX")

        m_cnr.Log_Error_Events("ACL_Card_Max = " & m_cnr.ACL_CARD_MAX)

        m_cnr.Issue_Code = OS.Read_Config2("Access Database Specification", "Issue_Code")
        m_cnr.APB_Location = OS.Read_Config2("Access Database Specification", "APB_Location")
        m_cnr.Activation_Date = OS.Read_Config2("Access Database Specification", "Activation_Date")
        m_cnr.Deactivation_Date = OS.Read_Config2("Access Database Specification", "Deactivation_Date")
        m_cnr.Vacation_Date = OS.Read_Config2("Access Database Specification", "Vacation_Date")
        m_cnr.Upgrade_Date = OS.Read_Config2("Access Database Specification", "Upgrade_Date")
        m_cnr.Trigger_Code_Entries = OS.Read_Config2("Access Database Specification", "Trigger_Code_Entries")
        m_cnr.Use_Limit = OS.Read_Config2("Access Database Specification", "Use_Limit")
        m_cnr.APB_Save_Time = OS.Read_Config2("Access Database Specification", "APB_Save_Time")
        m_cnr.Precision_Access = OS.Read_Config2("Access Database Specification", "Precision_Access")
        m_cnr.Asset_Group = OS.Read_Config2("Access Database Specification", "Asset_Group")

        ' Dir with the Directory attribute returns an empty name when the info folder is absent,
        ' and in that case the folder is created.
        file_name = Dir(m_cnr.RemotePath & "\info", FileAttribute.Directory)
        If Len(file_name) = 0 Then
            MkDir(m_cnr.RemotePath & "\info")
        End If

        If OS.Display_MCS = True Then
            m_cnr.Add_List("RemotePath:  " & m_cnr.RemotePath)
        End If

        '******************************************************************************************************************************
        '*** Get the Driver ID from the drivers table
        '******************************************************************************************************************************
        Dim rsDriverList As ADODB.Recordset
        Dim pSQL As String

        If m_cnr.StandAlone_Mode = 0 Then
            rsDriverList = New ADODB.Recordset

            rsDriverList.ActiveConnection = m_cnr.DB_Hardware
            rsDriverList.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rsDriverList.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rsDriverList.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Single quotes in the computer name are doubled so the name stays a valid SQL
            ' literal; for example, O'HARA is sent as 'O''HARA'. Only the first returned row's
            ' driver_id is used.
            rsDriverList.Open(OS.TSQL("select driver_id, debug_mode, max_log_file_size from drivers where computer_name = '" & Replace(UCase(OS.ComputerName), "'", "''") & "' and driver_type = '" & 24000 & "'"))
            m_cnr.Driver_ID = rsDriverList.Fields("driver_id").Value
            rsDriverList.Close()

        Else
            ' In stand-alone mode there is no database query; the ID comes from the General
            ' section, and it is 0 when the entry is missing.
            m_cnr.Driver_ID = Val("0" & OS.Read_Config("General", "Driver_ID"))

        End If
        ' Per-driver working folder; for example, with RemotePath "C:\Site" and ID 7 this gives
        ' "C:\Site\Drivers\7".
        m_cnr.LocalPath = m_cnr.RemotePath & "\Drivers\" & m_cnr.Driver_ID

        m_cnr.err_Log(Now & ":  Driver Started")

        ' This deletes the previous log for this driver, for example
        ' "C:\Site\Drivers\24000-7.log". Kill raises an error when the file is absent; the handler
        ' reports it and startup continues.
        Kill(m_cnr.RemotePath & "\Drivers\" & 24000 & "-" & m_cnr.Driver_ID & ".log")
        ' A zero ID is logged but start-up goes on, so the folders below are then built under the
        ' Drivers\0 path.
        If m_cnr.Driver_ID = 0 Then
            m_cnr.Log_Error_Events("ERROR:  Driver ID is 0, could not find Computername:  " & OS.ComputerName & " in drivers table.")
        End If
        If OS.Display_MCS = True Then
            m_cnr.Add_List("Driver_ID:  " & m_cnr.Driver_ID)
        End If
        m_cnr.Debug_Mode = OS.Read_Config("General", "Debug_Mode")
        m_cnr.Log_Error_Events("DLL Ver:  " & m_cnr.dll_ver)
        m_cnr.Log_Error_Events("Remotepath:  " & m_cnr.RemotePath)
        m_cnr.Log_Error_Events("Localpath:  " & m_cnr.LocalPath)
        m_cnr.Log_Error_Events("Driver_ID:  " & m_cnr.Driver_ID)
        m_cnr.Log_Error_Events("ComputerName:  " & OS.ComputerName)

        m_cnr.Log_Error_Events("Debug_Mode:  " & m_cnr.Debug_Mode)
        m_cnr.Log_Error_Events("Host Name:  " & HOSTNAME)
        m_cnr.Log_Error_Events("IP Address:  " & m_cnr.IP_Address)

        OS.Verify_License()

        '*************************************************************************
        '**** Get the number of possible regions for this driver
        '*************************************************************************
        m_cnr.Max_Regions = Val("0" & OS.IS2_Lib.ReadSys2("OS", "Max_Regions"))
        ' A zero or missing Max_Regions falls back to 20. RegDesc is then sized to Max_Regions +
        ' 1, giving indexes 0 to 21 by default, so each valid region_id can be used directly as an
        ' index.
        If m_cnr.Max_Regions = 0 Then
            m_cnr.Max_Regions = 20
        End If
        ReDim m_cnr.RegDesc(m_cnr.Max_Regions + 1)


        '************************************************************************
        '*** Get all the region descriptions in the database
        '************************************************************************
        Dim rsProgramList As ADODB.Recordset
        Dim region_id As Short

        If m_cnr.StandAlone_Mode = 0 Then
            rsProgramList = New ADODB.Recordset

            rsProgramList.ActiveConnection = m_cnr.DB_Hardware
            rsProgramList.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rsProgramList.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rsProgramList.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rsProgramList.Open(OS.TSQL("select region_id,description from region_descriptions order by region_id"))
            ' Rows arrive ordered by region_id, so the first ID above Max_Regions means every
            ' later row is larger too. The loop stops there instead of writing past RegDesc.
            While rsProgramList.EOF = False
                region_id = rsProgramList.Fields("region_id").Value
                If region_id <= m_cnr.Max_Regions Then
                    m_cnr.RegDesc(region_id) = rsProgramList.Fields("description").Value
                    rsProgramList.MoveNext()
                Else
                    Exit While
                End If
            End While
            rsProgramList.Close()

        End If

        If m_cnr.StandAlone_Mode = 0 Then
            ' Logs the HS001 start event. Database mode uses I_logevent and stand-alone mode uses
            ' F_logevent, and the log type read from the event description defaults to 0 when
            ' blank.
            m_cnr.I_logevent("0", CStr(m_cnr.Driver_ID), "HS001", "", Val("0" & m_data.r_event_desc("HS001", "Log_Type")), "")
        Else
            Dim driver_Text As String
            driver_Text = CStr(m_cnr.Driver_ID)
            m_cnr.F_logevent("0", driver_Text, "HS001", "", Val("0" & m_data.r_event_desc("HS001", "Log_Type")))
        End If
        m_cnr.dlindex = 0

        '**********************************************************************
        ReDim m_cnr.LockMsg(256, 33, 1000)
        ' Each of these arrays has one entry per connection number 0–254; the per-connection loop
        ' further down fills in their contents.
        ReDim m_cnr.Controller(254) 'Allocate for max number of conX (would be 0-254)
        ReDim m_cnr.Write_Status(254)
        ReDim m_cnr.PollDriver(254)
        ReDim m_cnr.STAT_CNTRL(254, 32, 5)
        ReDim m_cnr.Lock_Info_Flag(254, 32)
        ReDim m_cnr.output_scrn(254, 532)
        ReDim m_cnr.input_scrn(254, 532)
        ReDim m_cnr.trans_input_scrn(254, 532)
        ReDim m_cnr.Reader_Scrn(254, 70)
        ReDim m_cnr.timeschedule_scrn(254, 99)
        ReDim m_cnr.TimeY(254)
        ReDim m_cnr.TimeL(254)
        ReDim m_cnr.ava_ram(254)
        ReDim m_cnr.tot_ram(254)
        ReDim m_cnr.hw_ver(254)
        ReDim m_cnr.sw_ver(254)
        ReDim m_cnr.LastCardy(254)
        ReDim m_cnr.cardy(254)
        ReDim m_cnr.Bio1Cardy(254)
        ReDim m_cnr.Bio2Cardy(254)
        ReDim m_cnr.RoundRobin(254)
        ReDim OS.Macro_Done(254)
        ReDim OS.Time_Reset(254)
        ReDim OS.Elevator_Reset(254)
        ReDim OS.DT_Menu(254, 64)

        '***********************************************************************
        '** Check to see if this driver's backdoor directories exist.
        '***********************************************************************
        counter = Dir(m_cnr.LocalPath, FileAttribute.Directory)
        If Len(counter) = 0 Then
            MkDir(m_cnr.LocalPath)
        End If

        counter = Dir(m_cnr.LocalPath & "\CBuffer", FileAttribute.Directory)
        If Len(counter) = 0 Then
            MkDir(m_cnr.LocalPath & "\CBuffer")
        Else 'If directory was there, then delete all previous files
            ' An existing CBuffer folder is emptied on every start, so no buffered files from a
            ' previous run are picked up.
            counter = Dir(m_cnr.LocalPath & "\CBuffer\*.*", FileAttribute.Normal)
            If counter <> "" Then
                Kill(m_cnr.LocalPath & "\CBuffer\*.*")
            End If
        End If

        counter = Dir(m_cnr.LocalPath & "\Data", FileAttribute.Directory)
        If Len(counter) = 0 Then
            MkDir(m_cnr.LocalPath & "\Data")
        End If

        counter = Dir(m_cnr.LocalPath & "\Status", FileAttribute.Directory)
        If Len(counter) = 0 Then
            MkDir(m_cnr.LocalPath & "\Status")
        End If

        counter = Dir(m_cnr.LocalPath & "\Commands", FileAttribute.Directory)
        If Len(counter) = 0 Then
            MkDir(m_cnr.LocalPath & "\Commands")
        Else
            file_name = Dir(m_cnr.LocalPath & "\Commands\*.stp", FileAttribute.Normal)
            ' Len is used here as a Boolean: any non-empty match counts as True, and every
            ' leftover .stp command file is then deleted.
            If Len(file_name) Then
                Kill(m_cnr.LocalPath & "\Commands\*.stp")
            End If
        End If

        counter = Dir(m_cnr.LocalPath & "\Events", FileAttribute.Directory)
        If Len(counter) = 0 Then
            MkDir(m_cnr.LocalPath & "\Events")
        End If

        If OS.Display_MCS Then
            m_cnr.Add_List("GMT=" & m_cnr.GMT)
        End If
        m_cnr.Log_Error_Events("GMT Offset:  " & m_cnr.GMT)
        m_cnr.Log_Error_Events("Zulu Time:  " & m_cnr.ZULU_Time)

        ' Resets the state of each of the 255 connections. The per-lock arrays get indexes 0–70,
        ' while the disconnect fields are seeded only for locks 1–32: the time is set to now, the
        ' flag to False and the value to 30.
        For cntrl_index = 0 To 254
            m_cnr.hw_ver(cntrl_index) = ""
            m_cnr.Write_Status(cntrl_index) = 0
            m_cnr.Controller(cntrl_index).Status = 0
            m_cnr.Controller(cntrl_index).Polly = 0
            ReDim m_cnr.Controller(cntrl_index).Lock_Name(70)
            ReDim m_cnr.Controller(cntrl_index).Lock_Deadbolt(70)
            ReDim m_cnr.Controller(cntrl_index).Door_Status(70)
            ReDim m_cnr.Controller(cntrl_index).Lock_Status(70)
            ReDim m_cnr.Controller(cntrl_index).Lock_Num_Users(70)
            ReDim m_cnr.Controller(cntrl_index).Lock_Battery_Level(70)
            ReDim m_cnr.Controller(cntrl_index).Lock_Firmware_Version(70)
            ReDim m_cnr.Controller(cntrl_index).Lock_Reader_Firmware_Version(70)
            ReDim m_cnr.Controller(cntrl_index).Lock_Hardware_Version(70)
            ReDim m_cnr.Controller(cntrl_index).Lock_WLM_Version(70)
            ReDim m_cnr.Controller(cntrl_index).DC_Flag(70)
            ReDim m_cnr.Controller(cntrl_index).DC_Time(70)
            ReDim m_cnr.Controller(cntrl_index).DC_ACTime(70)
            For Scanner_Module = 1 To 32
                m_cnr.Controller(cntrl_index).DC_Time(Scanner_Module) = Now
                m_cnr.Controller(cntrl_index).DC_Flag(Scanner_Module) = False
                m_cnr.Controller(cntrl_index).DC_ACTime(Scanner_Module) = 30
                For Encoder_Module = 0 To 999
                    m_cnr.LockMsg(cntrl_index, Scanner_Module, Encoder_Module) = ""
                Next
            Next

            ' Clears the 64 menu entries 0–63 that OS.DT_Menu holds for each connection.
            For Scanner_Module = 0 To 63
                OS.DT_Menu(cntrl_index, Scanner_Module).mode = False
                OS.DT_Menu(cntrl_index, Scanner_Module).State = 0
                OS.DT_Menu(cntrl_index, Scanner_Module).status = 0
                OS.DT_Menu(cntrl_index, Scanner_Module).Timer = 0
                OS.DT_Menu(cntrl_index, Scanner_Module).SA = 0
                OS.DT_Menu(cntrl_index, Scanner_Module).InArea = 0
                OS.DT_Menu(cntrl_index, Scanner_Module).Keypad = False
            Next

            m_cnr.RoundRobin(cntrl_index) = 0


            For Scanner_Module = 1 To 32
                For Encoder_Module = 1 To 5
                    m_cnr.STAT_CNTRL(cntrl_index, Scanner_Module, Encoder_Module) = 0
                Next
                m_cnr.Lock_Info_Flag(cntrl_index, Scanner_Module) = False
            Next
            ' Only indexes 0–64 are zeroed here, although Reader_Scrn was sized to 70; entries
            ' 65–70 keep the value that ReDim gave them.
            For Scanner_Module = 0 To 64
                m_cnr.Reader_Scrn(cntrl_index, Scanner_Module) = 0
            Next

            For Scanner_Module = 0 To 532
                m_cnr.output_scrn(cntrl_index, Scanner_Module) = 0
                m_cnr.input_scrn(cntrl_index, Scanner_Module) = 0
                ' The transaction copy is taken from input_scrn after that entry is zeroed, so
                ' both start equal at 0.
                m_cnr.trans_input_scrn(cntrl_index, Scanner_Module) = m_cnr.input_scrn(cntrl_index, Scanner_Module)
            Next
            ' Write_Status was set to 0 at the top of this loop, so this check always raises it to
            ' 3 for each connection.
            If m_cnr.Write_Status(cntrl_index) < 3 Then
                m_cnr.Write_Status(cntrl_index) = 3
            End If

            For Scanner_Module = 0 To 99
                m_cnr.timeschedule_scrn(cntrl_index, Scanner_Module) = 0
            Next
        Next

        If m_cnr.StandAlone_Mode = 0 Then
            ' The receive buffer is set up only in database mode; stand-alone mode skips it.
            m_cnr.i_init("I") 'Initialize receive buffer for Cnrls
        End If

        OS.IS2_Lib.hide_ani()

        ' Main_Process runs on its own thread so that OnStart can return to the service controller
        ' while processing continues. It is started last, after every array above has been sized
        ' and cleared.
        ThreadStart2 = New System.Threading.ThreadStart(AddressOf m_cnr.Main_Process)
        Me.mainProcessThread = New System.Threading.Thread(ThreadStart2)
        Me.mainProcessThread.Start()
        ' Timer is the number of seconds since midnight, shown here as the start mark.
        m_cnr.Add_List("<<<<<<<<<<<  Timer1 has Started  (" & Timer & ") >>>>>>>>>>>>>>>")
        Exit Sub
' Records the handler name, reports the error text, then resumes after the failing statement.
' Because of this, a failed step such as deleting a missing log file does not stop start-up.
Err_Start_UP:
        m_cnr.errName = "err_Start_UP"
        m_cnr.show_err(m_cnr.errName & ":  " & Err.Description)
        Resume Next
    End Sub
End Class
