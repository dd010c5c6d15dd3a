' Runs a Windows service that starts a video driver. OnStart hooks a fallback assembly resolver,
' starts DriverState and then runs START_UP. START_UP reads system and config settings, marks this
' computer's row in the drivers table, prepares folders and per-controller arrays, and finally
' starts DriverState.Main_Process on a worker thread. Nearly all state lives in shared DriverState
' members, so START_UP sets them up before the worker thread begins reading them. OnStop passes
' shutdown to DriverState, and startup errors are logged by an On Error handler that carries on
' with the next statement.
Imports System.Threading
Imports ADODB
Imports IS2000_Library
Imports ISVideoInterface

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Holds the worker thread running DriverState.Main_Process; it is started at the end of
    ''' START_UP.
    ''' </summary>
    Dim mainProcessThread As Threading.Thread
    Dim mainProcessThread2 As Threading.Thread
    ''' <summary>
    ''' The constructor only runs designer setup, which names the service "Service1"; all driver
    ''' setup waits for OnStart.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Registered before any other startup call, so referenced assemblies that fail to load
        ' during the steps below can fall back to ResolveDllHell.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveDllHell
        DriverState.Start_Main()
        START_UP()
    End Sub

    ''' <summary>
    ''' Only asks DriverState to shut down; the worker thread is not joined here.
    ''' </summary>
    Protected Overrides Sub OnStop()
        DriverState.Shutdown()
    End Sub

    ''' <summary>
    ''' Performs startup in a fixed order: paths and settings, the drivers-table row that yields
    ''' Driver_ID, folders derived from that id, arrays, then the worker thread. LocalPath and the
    ''' folder steps depend on Driver_ID, so that lookup must come first.
    ''' </summary>
    Sub START_UP()
        On Error GoTo err_Start_UP
        Dim i As Short
        Dim temp As String = ""
        Dim lock_cnt As Integer
        Dim rec As Recordset

        DriverState.GmtOffset = DriverState.Get_GMT()
        DriverState.TimerCount = 0
        DriverState.TimerEventCount = 0
        DriverState.FileRead = False
        DriverState.Process_Flag = False
        DriverState.dll_ver = "1.0"

        ' Several reads below put "0" in front of the raw text, so a missing setting parses as 0
        ' and "25" as "025" = 25; a 0 then selects the default.
        DriverState.RemotePath = IS2_Lib.ReadSys2("OS", "RemotePath", 0)
        Dim temporary As String = System.Net.Dns.GetHostName()
        ' Takes whichever address the host lookup lists first.
        DriverState.IP_Address = System.Net.Dns.GetHostByName(temporary).AddressList(0).ToString()

        ' Dir returns an empty string when no normal file exists under the remote path, and End
        ' then stops the whole process at once.
        temp = Dir(DriverState.RemotePath + "\", FileAttribute.Normal)
        If temp = "" Then
            End
        End If
        IS2_Lib.RemotePath = DriverState.RemotePath
        IS2_Lib.LocalPath = IS2_Lib.ReadSys2("OS", "LocalPath", 0)
        IS2_Lib.RandNum = IS2_Lib.lastmod()
        DriverState.StandAlone_Mode = 0
        DriverState.StandAlone_Mode = Val("0" & Read_Config("General", "StandAlone"))

        DriverState.ZULU_Time = Val("0" & Read_Config("General", "ZULU_Time"))
        DriverState.Utag_Counter = Val("0" & IS2_Lib.ReadSys2("OS", "UTAG", 0))

        ' Drops one trailing backslash, so "share\" becomes "share" and later joins such as
        ' RemotePath & "\info" do not double it.
        If Right(DriverState.RemotePath, 1) = "\" Then
            DriverState.RemotePath = Left(DriverState.RemotePath, Len(DriverState.RemotePath) - 1)
        End If
        DriverState.SitePath = IS2_Lib.ReadSys2("OS", "SitePath", 0)
        If DriverState.StandAlone_Mode = 0 Then
            ' Outside stand-alone mode the name comes from the Description entry of the driver's
            ' .dvr file in the hardware folder.
            DriverState.Driver_Name = IS2_Lib.read_info(DriverState.RemotePath + "\hardware\" & 30304 & ".dvr", "Parameters", "Description", False)
        Else
            DriverState.Driver_Name = "DraroNex Video Driver"
        End If

        ' Inbound and outbound program rules are added together, and only when no rule of that
        ' name exists yet, so restarts do not add duplicates.
        If Not IS2_Lib.FirewallRuleExists("DraroNex Video Driver") Then
            IS2_Lib.AddProgramToFirewall("DraroNex Video Driver", IS2_Lib.LocalPath + "\Drivers\30304.exe", LibFunctions.FirewallDirection.Inbound, True)
            IS2_Lib.AddProgramToFirewall("DraroNex Video Driver", IS2_Lib.LocalPath + "\Drivers\30304.exe", LibFunctions.FirewallDirection.Outbound, True)
        End If

        ' ComputerName is cleared so the machine name is always taken first. A General config
        ' entry keyed by that machine name, if present, then replaces it in upper case.
        ComputerName = ""
        If ComputerName = "" Then
            ComputerName = Environment.MachineName.ToString()
            ' GET THE COMPUTER_NAME from Read_Config
            Dim trans_comp_name As String = ""
            trans_comp_name = UCase(Read_Config("General", ComputerName))
            If trans_comp_name <> "" Then
                ComputerName = trans_comp_name
            End If
        End If
        DriverState.Set_ConneX(1)

        Status_Timer = Val("0" & IS2_Lib.ReadSys2("OS", "Status_Timer", 0))
        If Status_Timer = 0 Then
            'default to one second
            Status_Timer = 1000
        End If
        DriverState.Max_Access_Levels = Val("0" & IS2_Lib.ReadSys2("OS", "Max_Access_Levels", 0))
        If DriverState.Max_Access_Levels = 0 Then
            DriverState.Max_Access_Levels = 255
        End If

        IS2_Lib.Do_Not_Show = 1
        IS2_Lib.Ten_Digit = Val("0" & IS2_Lib.ReadSys2("OS", "10_digits", 0))
        IS2_Lib.Max_Access_Levels = DriverState.Max_Access_Levels

        '***** ACCESS DATABASE STRUCTURE *****
        DriverState.ACL_CARD_MAX = Read_Config2("Access Database Specification", "ACL_CARD_MAX")
        DriverState.Add_List("ACL_Card_Max = " & DriverState.ACL_CARD_MAX)
        ' Access database layout values are copied from the config section unchanged; Read_Config2
        ' decides how missing keys come back.
        DriverState.Issue_Code = Read_Config2("Access Database Specification", "Issue_Code")
        DriverState.APB_Location = Read_Config2("Access Database Specification", "APB_Location")
        DriverState.Activation_Date = Read_Config2("Access Database Specification", "Activation_Date")
        DriverState.Deactivation_Date = Read_Config2("Access Database Specification", "Deactivation_Date")
        DriverState.Vacation_Date = Read_Config2("Access Database Specification", "Vacation_Date")
        DriverState.Upgrade_Date = Read_Config2("Access Database Specification", "Upgrade_Date")
        DriverState.Trigger_Code_Entries = Read_Config2("Access Database Specification", "Trigger_Code_Entries")
        DriverState.Use_Limit = Read_Config2("Access Database Specification", "Use_Limit")
        DriverState.APB_Save_Time = Read_Config2("Access Database Specification", "APB_Save_Time")
        DriverState.Precision_Access = Read_Config2("Access Database Specification", "Precision_Access")
        DriverState.Asset_Group = Read_Config2("Access Database Specification", "Asset_Group")
        ' Creates the info folder under the remote path when Dir finds no such directory.
        temp = Dir(DriverState.RemotePath & "\info", FileAttribute.Directory)
        If Len(temp) = 0 Then
            MkDir(DriverState.RemotePath & "\info")
        End If

        If Display_MCS = True Then
            DriverState.Add_List("RemotePath:  " + DriverState.RemotePath)
        End If

        ' A client-side keyset cursor with optimistic locking lets the matched row be edited and
        ' written back with Update.
        rec = New Recordset
        rec.ActiveConnection = DriverState.DB_Hardware
        rec.CursorType = CursorTypeEnum.adOpenKeyset
        rec.LockType = LockTypeEnum.adLockOptimistic
        rec.CursorLocation = CursorLocationEnum.adUseClient
        ' Single quotes in the name are doubled so the SQL literal stays intact, e.g. A'B becomes
        ' A''B.
        rec.Open(IS2_Lib.TSQL("select * from drivers where computer_name = '" & Replace(UCase(ComputerName), "'", "''") & "' and driver_type = '" & 30304 & "'"))
        ' If no row matches, startup reports it and stops here, so no later step runs without a
        ' driver id.
        If rec.EOF Then
            DriverState.Add_List("ERROR:  Driver ID is 0, could not find Computername:  " & ComputerName & " in drivers table.")
            rec.Close()
            Exit Sub
        End If
        ' Status is set to 1 in both branches. The IP address is filled in only when the column is
        ' empty or null, which "" & turns into "", so an address already stored is kept.
        DriverState.Driver_ID = rec("driver_id").Value
        If "" & rec("IP_address").Value = "" Then
            rec("IP_address").Value = DriverState.IP_Address
            rec("status").Value = 1
            rec.Update()
        Else
            rec("status").Value = 1
            rec.Update()
        End If
        rec.Close()

        ' Removes pending commands whose address starts with this driver's id and a dot, e.g.
        ' driver 7 clears 7.1 and 7.12 but not 70.1.
        DriverState.DB_Hardware.Execute(IS2_Lib.TSQL("Delete from controller_commands where address like '" & DriverState.Driver_ID & ".%'"))
        Thread.Sleep(1000)

        ' Add event handlers for rt events
        AddHandler GeneralVideoManager.Instance.EventAvailable, AddressOf DriverState.HandleVideoEvent

        ' The per-driver working folder sits under the remote Drivers folder and is named by
        ' Driver_ID, so it needs the lookup above.
        DriverState.LocalPath = DriverState.RemotePath & "\Drivers\" & DriverState.Driver_ID
        DriverState.err_Log(Now & ":  Driver Started")
        ' Kill raises an error when the log file is absent; the handler logs it and resumes with
        ' the next line.
        Kill(DriverState.RemotePath & "\Drivers\" & 30304 & "-" & DriverState.Driver_ID & ".log")
        If DriverState.Driver_ID = 0 Then
            DriverState.Add_List("ERROR:  Driver ID is 0, could not find Computername:  " & ComputerName & " in drivers table.")
        End If
        If Display_MCS = True Then
            DriverState.Add_List("Driver_ID:  " & DriverState.Driver_ID)
        End If

        ' Display_MCS is only reassigned here, so the earlier Display_MCS checks used its prior
        ' value.
        DriverState.Debug_Mode = Read_Config("General", "Debug_Mode")
        If DriverState.Debug_Mode = 1 Then
            Display_MCS = True
        Else
            Display_MCS = False
        End If


        DriverState.Add_List("DLL Ver:  " & DriverState.dll_ver)
        DriverState.Add_List("Remotepath:  " & DriverState.RemotePath)
        DriverState.Add_List("Localpath:  " & DriverState.LocalPath)
        DriverState.Add_List("Driver_ID:  " & DriverState.Driver_ID)
        DriverState.Add_List("ComputerName:  " & ComputerName)
        DriverState.Add_List("Debug_Mode:  " & DriverState.Debug_Mode)
        DriverState.Add_List("Host Name:  " + temporary)
        DriverState.Add_List("IP Address:  " + DriverState.IP_Address)
        Verify_License()

        DriverState.Add_Event_Type("OO006", "Accessed", 103)
        DriverState.Add_Event_Type("OO009", "Double Locked", 103)
        DriverState.Add_Event_Type("OO012", "Locked Down", 103)
        DriverState.Add_Event_Type("OO013", "Locked Open", 103)
        DriverState.Add_Event_Type("RI010", "Reader Mode:  Blocked", 103)
        ' A missing or zero Max_Regions setting becomes 20.
        DriverState.Max_Regions = Val("0" & IS2_Lib.ReadSys2("OS", "Max_Regions", 0))
        If DriverState.Max_Regions = 0 Then
            DriverState.Max_Regions = 20
        End If
        ' ReDim gives indices 0 to Max_Regions + 1, so each region id up to Max_Regions fits.
        ReDim DriverState.RegDesc(DriverState.Max_Regions + 1)
        If DriverState.StandAlone_Mode = 0 Then
            Dim Lrec As Recordset
            Lrec = New Recordset

            Lrec.ActiveConnection = DriverState.DB_Hardware
            Lrec.CursorType = CursorTypeEnum.adOpenForwardOnly
            Lrec.LockType = LockTypeEnum.adLockOptimistic
            Lrec.CursorLocation = CursorLocationEnum.adUseClient
            Lrec.Open(IS2_Lib.TSQL("select region_id,description from region_descriptions order by region_id"))
            ' Rows come sorted by region_id, so the first id above Max_Regions ends the loop; with
            ' 20 regions, ids up to 20 are stored and 21 stops it.
            Do While Not (Lrec.EOF)
                i = Lrec("region_id").Value
                If i > DriverState.Max_Regions Then
                    Exit Do
                End If
                DriverState.RegDesc(i) = Lrec("description").Value
                Lrec.MoveNext()
            Loop
            Lrec.Close()
        End If
        If DriverState.StandAlone_Mode = 0 Then
            ' The startup event HS001 goes through I_logevent normally and F_logevent in
            ' stand-alone mode, with its log type looked up and parsed like the settings above.
            DriverState.I_logevent("0", DriverState.Driver_ID, "HS001", "", Val("0" & m_data.r_event_desc("HS001", "Log_Type")), "")
        Else
            DriverState.F_logevent("0", DriverState.Driver_ID, "HS001", "", Val("0" & m_data.r_event_desc("HS001", "Log_Type")))  ' Log Driver Startup Message
        End If

        DriverState.Add_List("<<<<<<<<<<<  Initializing Variables >>>>>>>>>>>>>>>")

        DriverState.dlindex = 0

        ' Each per-controller array gets indices 0 to 254, i.e. 255 slots, matching the clearing
        ' loop below that stops when i reaches 255.
        ReDim DriverState.Controller(254)
        ReDim DriverState.Write_Status(254)
        ReDim DriverState.PollDriver(254)
        ReDim DriverState.Lock_Info_Flag(254, 32)
        ReDim DriverState.timeschedule_scrn(254, 99)
        ReDim DriverState.TimeY(254)
        ReDim DriverState.TimeL(254)
        ReDim DriverState.ava_ram(254)
        ReDim DriverState.tot_ram(254)
        ReDim DriverState.HardwareVersion(254)
        ReDim DriverState.SoftwareVersion(254)
        ReDim DriverState.LastCardy(254)
        ReDim DriverState.cardy(254)
        ReDim DriverState.Bio1Cardy(254)
        ReDim DriverState.Bio2Cardy(254)
        ReDim Macro_Done(254)
        ReDim Time_Reset(254)
        ReDim Elevator_Reset(254)
        temp = Dir(DriverState.LocalPath, FileAttribute.Directory)
        If Len(temp) = 0 Then
            MkDir(DriverState.LocalPath)
        End If
        ' An existing CBuffer folder is emptied of all files, while in Commands only *.stp files
        ' are deleted; other command files stay.
        temp = Dir(DriverState.LocalPath & "\CBuffer", FileAttribute.Directory)
        If Len(temp) = 0 Then
            MkDir(DriverState.LocalPath & "\CBuffer")
        Else
            temp = Dir(DriverState.LocalPath & "\CBuffer\*.*", FileAttribute.Normal)
            If temp <> "" Then
                Kill(DriverState.LocalPath & "\CBuffer\*.*")
            End If
        End If
        temp = Dir(DriverState.LocalPath & "\Data", FileAttribute.Directory)
        If Len(temp) = 0 Then
            MkDir(DriverState.LocalPath & "\Data")
        End If
        temp = Dir(DriverState.LocalPath & "\Status", FileAttribute.Directory)
        If Len(temp) = 0 Then
            MkDir(DriverState.LocalPath & "\Status")
        End If
        temp = Dir(DriverState.LocalPath & "\Commands", FileAttribute.Directory)
        If Len(temp) = 0 Then
            MkDir(DriverState.LocalPath & "\Commands")
        Else
            temp = Dir(DriverState.LocalPath & "\Commands\*.stp", FileAttribute.Normal)
            If Len(temp) <> 0 Then
                Kill(DriverState.LocalPath & "\Commands\*.stp")
            End If

        End If
        temp = Dir(DriverState.LocalPath & "\Events", FileAttribute.Directory)
        If Len(temp) = 0 Then
            MkDir(DriverState.LocalPath & "\Events")
        End If
        If Display_MCS = True Then
            DriverState.Add_List("GMT=" & DriverState.GmtOffset)
        End If
        DriverState.Add_List("GMT Offset:  " & DriverState.GmtOffset)
        DriverState.Add_List("Zulu Time:  " & DriverState.ZULU_Time)


        DriverState.Add_List("<<<<<<<<<<<  About to Clear Arrays >>>>>>>>>>>>>>>")
        i = 0
        ' Resets each controller slot: status and polling are zeroed, lock and door arrays are
        ' re-sized to fresh 3 and 6 elements, and all 100 schedule entries are cleared.
        Do
            DriverState.HardwareVersion(i) = ""
            DriverState.Write_Status(i) = 0
            DriverState.Controller(i).Status = 0
            DriverState.Controller(i).Polly = 0
            ReDim DriverState.Controller(i).Lock_Status(2)
            ReDim DriverState.Controller(i).DoorVerify(5)
            ' Write_Status was just set to 0, so this always sets it to 3.
            If DriverState.Write_Status(i) < 3 Then
                DriverState.Write_Status(i) = 3 'Confrim initial mode change to standby
            End If
            For lock_cnt = 0 To 99
                DriverState.timeschedule_scrn(i, lock_cnt) = 0
            Next
            i = i + 1
        Loop Until i = 255
        ' i_Init runs after all arrays are sized and cleared and before the worker thread starts.
        DriverState.i_Init("I")

        ' Start Main Threads
        Dim main_ts As System.Threading.ThreadStart = AddressOf DriverState.Main_Process
        ' Once the thread is started, START_UP and OnStart return, so the service reports started
        ' while Main_Process keeps running.
        mainProcessThread = New System.Threading.Thread(main_ts)
        mainProcessThread.Start()
        DriverState.Add_List("<<<<<<<<<<<  Timer1 has Started  (" & DateAndTime.Timer & ") >>>>>>>>>>>>>>>")
        Exit Sub

' Logs the failing step's error text, then Resume Next continues at the statement after the one
' that failed, so startup goes on past any single failed step.
err_Start_UP:
        DriverState.errName = "err_Start_UP"
        DriverState.show_err(DriverState.errName & ":  " & Err.Description)

        Resume Next
    End Sub

    ''' <summary>
    ''' Handles AssemblyResolve by checking whether the requested full name matches one of this
    ''' assembly's references. If it does, it loads that file from the lib folder under the
    ''' LocalPath registry value. It returns Nothing when nothing matches or when any step throws,
    ''' such as a missing registry key.
    ''' </summary>
    Function ResolveDllHell(ByVal sender As Object,
   ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly

        Dim AssemblyPath As String = String.Empty


        ResolveDllHell = Nothing

        Try
            Dim ais As System.Reflection.AssemblyName()
            Dim LocalPath As String = My.Computer.Registry.LocalMachine.OpenSubKey("Software\\JALBELIX Corporation\\IS2000\\OS\\").GetValue("LocalPath")
            Dim assem As System.Reflection.Assembly
            assem = System.Reflection.Assembly.GetExecutingAssembly()
            ais = assem.GetReferencedAssemblies
            For Each ai As System.Reflection.AssemblyName In ais
                If ai.FullName = args.Name Then
                    AssemblyPath = LocalPath & "\lib\" & args.Name.Substring(0, args.Name.IndexOf(",")) & ".dll"
                    Exit For
                End If
            Next

            If AssemblyPath <> String.Empty Then ResolveDllHell = System.Reflection.Assembly.LoadFrom(AssemblyPath)

        Catch ex As Exception

        End Try

    End Function

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Hosts one Service1 instance; ServiceBase.Run blocks until the service control manager
        ' stops it.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.ServiceName = "Service1"

    End Sub
End Class
