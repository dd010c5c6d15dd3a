' Runs a Windows service that, when started, reads settings, finds its own row in the drivers
' table for driver type 9000, prepares per-driver folders and per-controller arrays, and then
' hands the ongoing work to a worker thread running CommandProcessor.main_ProcessRunner. All state
' is kept in members of CommandProcessor and SystemApi, which START_UP fills in a fixed order:
' paths first, then driver identity, then arrays and folders, and the thread last. An
' AssemblyResolve handler loads referenced DLLs from a lib folder under a LocalPath read from the
' registry. OnStop passes teardown to CommandProcessor.Shutdown.
Imports System.Threading
Imports System.Net

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Worker thread started at the end of START_UP; it keeps running main_ProcessRunner after
    ''' OnStart returns.
    ''' </summary>
    Private mainProcessThread As Thread

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()

    End Sub

    ''' <summary>
    ''' The resolve handler is attached before Start_Main and START_UP run, so assembly loads that
    ''' fail during them can fall back to the lib folder.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method is executed when your service starts.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveDllHell
        CommandProcessor.Start_Main()
        START_UP()
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear down necessary to stop your service.
        CommandProcessor.Shutdown()
    End Sub

    Public Sub START_UP()
        ' Every error is logged by err_Start_UP, and Resume Next then continues with the following
        ' statement. A failed step therefore does not stop the later steps, which run with
        ' whatever values were set before the error.
        On Error GoTo err_Start_UP
        Dim iz As Integer
        Dim rsT As ADODB.Recordset
        Dim i As Short, ComputerName2 As String = "", temp_str As String = ""
        Dim temp As String

        ' Resets shared counters and flags so a restart does not inherit values from an earlier
        ' run.
        CommandProcessor.GmtOffset = CommandProcessor.Get_GMT
        CommandProcessor.TimerCount = 0
        CommandProcessor.TimerEventCount = 0
        CommandProcessor.FileRead = False
        CommandProcessor.Process_Flag = False

        CommandProcessor.DllVersion = "1.0"
        CommandProcessor.RemotePath = SystemApi.IS2_Lib.ReadSys1("OS", "RemotePath")

        CommandProcessor.Add_List("Begin Start_UP")
        temp = Dns.GetHostName
        CommandProcessor.IP_Address = Dns.GetHostByName(temp).AddressList(0).ToString()


        ' Dir$ returns the first ordinary file in the remote folder, or an empty string when there
        ' is none or the folder cannot be reached. In that case End terminates the whole process.
        ComputerName2 = Dir$(CommandProcessor.RemotePath & "\", FileAttribute.Normal)
        If ComputerName2 = "" Then End

        ' IS2_Lib receives RemotePath before the trailing backslash is removed below.
        SystemApi.IS2_Lib.RemotePath = CommandProcessor.RemotePath
        SystemApi.IS2_Lib.LocalPath = SystemApi.IS2_Lib.ReadSys1("OS", "LocalPath")
        SystemApi.IS2_Lib.RandNum = SystemApi.IS2_Lib.lastmod()

        CommandProcessor.StandAlone_Mode = 0
        ' Prefixing "0" makes an empty setting parse as zero: "" becomes "0", giving 0, and "1"
        ' becomes "01", giving 1. The same pattern is used for the other numeric settings below.
        CommandProcessor.StandAlone_Mode = Val("0" + Read_Config("General", "StandAlone"))

        CommandProcessor.ZULU_Time = Val("0" + Read_Config("General", "ZULU_Time"))

        ' Removes one trailing backslash, e.g. "D:\Remote\" becomes "D:\Remote", so later
        ' concatenations such as "\hardware\" do not produce a double separator.
        If Right(CommandProcessor.RemotePath, 1) = "\" Then
            CommandProcessor.RemotePath = Left(CommandProcessor.RemotePath, Len(CommandProcessor.RemotePath) - 1)
        End If

        CommandProcessor.SitePath = SystemApi.IS2_Lib.ReadSys1("OS", "SitePath")
        If CommandProcessor.StandAlone_Mode = 0 Then
            ' Outside stand-alone mode the name comes from the Description value under Parameters
            ' in the 9000.dvr file; in stand-alone mode a fixed name is used.
            CommandProcessor.Driver_Name = SystemApi.IS2_Lib.read_info(CommandProcessor.RemotePath & "\hardware\" & 9000 & ".dvr", "Parameters", "Description")
        Else
            CommandProcessor.Driver_Name = "KeyStorage Driver"
        End If

        CommandProcessor.Add_List("Got the Driver Name " + CommandProcessor.Driver_Name)

        SystemApi.ComputerName = ""
        ' The name is cleared on the line above, so this branch always runs. The config entry
        ' keyed by the machine name, when non-empty, replaces that name in upper case.
        If SystemApi.ComputerName = "" Then
            SystemApi.ComputerName = System.Environment.MachineName.ToString()
            temp_str = ""
            temp_str = UCase(Read_Config("General", SystemApi.ComputerName))
            If temp_str <> "" Then SystemApi.ComputerName = temp_str
        End If

        CommandProcessor.Set_ConneX(1)
        If Display_MCS = True Then
            CommandProcessor.Add_List("Reader License:  " & Features.Doors)
        End If
        CommandProcessor.Add_List("Reader License:  " & Features.Doors)
        Status_Timer = Val("0" + SystemApi.IS2_Lib.ReadSys1("OS", "Status_Timer"))
        ' A missing or zero Status_Timer defaults to 1000.
        If Status_Timer = 0 Then Status_Timer = 1000

        CommandProcessor.DriverMode = Val("0" + SystemApi.IS2_Lib.Read_Data("global_settings", 1, "Driver_Mode"))

        CommandProcessor.Max_Access_Levels = Val("0" + SystemApi.IS2_Lib.Read_Data("global_settings", 1, "Max_Access_Levels"))
        ' A missing or zero Max_Access_Levels defaults to 255. The value is then copied into
        ' IS2_Lib so both sides use the same limit.
        If CommandProcessor.Max_Access_Levels = 0 Then CommandProcessor.Max_Access_Levels = 255

        SystemApi.IS2_Lib.Do_Not_Show = 1
        SystemApi.IS2_Lib.Ten_Digit = Val("0" + SystemApi.IS2_Lib.ReadSys1("OS", "10_digits"))

        SystemApi.IS2_Lib.Max_Access_Levels = CommandProcessor.Max_Access_Levels

        ' Copies each entry of the Access Database Specification section into CommandProcessor
        ' without parsing it.
        CommandProcessor.ACL_CARD_MAX = Read_Config2("Access Database Specification", "ACL_CARD_MAX")
        CommandProcessor.Add_List("ACL_Card_Max = " & CommandProcessor.ACL_CARD_MAX)
        CommandProcessor.Issue_Code = Read_Config2("Access Database Specification", "Issue_Code")
        CommandProcessor.APB_Location = Read_Config2("Access Database Specification", "APB_Location")
        CommandProcessor.Activation_Date = Read_Config2("Access Database Specification", "Activation_Date")
        CommandProcessor.Deactivation_Date = Read_Config2("Access Database Specification", "Deactivation_Date")
        CommandProcessor.Vacation_Date = Read_Config2("Access Database Specification", "Vacation_Date")
        CommandProcessor.Upgrade_Date = Read_Config2("Access Database Specification", "Upgrade_Date")
        CommandProcessor.Trigger_Code_Entries = Read_Config2("Access Database Specification", "Trigger_Code_Entries")
        CommandProcessor.Use_Limit = Read_Config2("Access Database Specification", "Use_Limit")
        CommandProcessor.APB_Save_Time = Read_Config2("Access Database Specification", "APB_Save_Time")
        CommandProcessor.Precision_Access = Read_Config2("Access Database Specification", "Precision_Access")
        CommandProcessor.Asset_Group = Read_Config2("Access Database Specification", "Asset_Group")

        temp_str = Dir(CommandProcessor.RemotePath & "\info", FileAttribute.Directory)
        If Len(temp_str) = 0 Then Call MkDir(CommandProcessor.RemotePath & "\info")

        CommandProcessor.Debug_Mode = Read_Config("General", "Debug_Mode")
        ' Only a Debug_Mode of exactly 1 turns on Display_MCS, which gates the extra log lines
        ' further down.
        If CommandProcessor.Debug_Mode = 1 Then
            Display_MCS = True
        Else
            Display_MCS = False

        End If
        CommandProcessor.Add_List("Driver Number:  " & 9000)

        ' A client-side keyset cursor with optimistic locking lets the fetched row be edited and
        ' written back with Update. Apostrophes in the computer name are doubled so they stay
        ' inside the SQL string literal.
        rsT = New ADODB.Recordset
        rsT.ActiveConnection = CommandProcessor.DB_Hardware
        rsT.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
        rsT.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rsT.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rsT.Open(SystemApi.IS2_Lib.TSQL("select top 1 * from drivers where computer_name = '" & Replace(UCase(SystemApi.ComputerName), "'", "''") & "' and driver_type = '" & 9000 & "'"))

        If Not rsT.EOF Then
            ' Val("0" & ...) gives 0 when the column is empty or not numeric, which the Driver_ID
            ' check below treats as not found.
            CommandProcessor.Driver_ID = Val("0" & rsT!driver_id.Value)
            CommandProcessor.Controller_Description = Val("0" & rsT!inc_cnr_desc.Value)
            CommandProcessor.Offline_Delay = Val("0" & rsT!tcp_listen_port.Value)
            CommandProcessor.Add_List("ComputerName:  " & SystemApi.ComputerName & " and Driver_Type:  " & 9000 & " was found in the Drivers table as Driver ID " & CommandProcessor.Driver_ID & ".")
            ' The IP address is written only when the column is empty. Status is set to 1 in both
            ' branches.
            If "" & rsT!IP_address.Value = "" Then
                rsT!IP_address.Value = CommandProcessor.IP_Address
                rsT!status.Value = 1
                rsT.Update()
            Else
                rsT!status.Value = 1
                rsT.Update()
            End If
        Else
            ' Without a matching row, the service logs the miss, calls Shutdown and terminates the
            ' process with End. Resume Next does not prevent this.
            rsT.Close()
            CommandProcessor.Add_List("ComputerName:  " & SystemApi.ComputerName & " and Driver_Type:  " & 9000 & " where NOT found in the Drivers table.")
            CommandProcessor.Shutdown()
            End
        End If
        rsT.Close()


        ' Removes queued commands whose address starts with this driver's ID and a dot. For
        ' example, Driver_ID 7 matches "7.3" but not "17.3" or "70.3".
        CommandProcessor.DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("Delete from controller_commands where address like '" & CommandProcessor.Driver_ID & ".%'"))
        CommandProcessor.DB_Hardware.Execute(SystemApi.IS2_Lib.TSQL("update Drivers set Version = '" & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Revision.ToString & "' where driver_id=" & CommandProcessor.Driver_ID))
        ' For example, Driver_ID 7 gives RemotePath\Drivers\7, the root of the folders created
        ' below.
        CommandProcessor.LocalPath = CommandProcessor.RemotePath & "\Drivers\" & CommandProcessor.Driver_ID
        CommandProcessor.Add_List("This checks for Driver ID 0:  Driver_ID is " & CommandProcessor.Driver_ID)
        If CommandProcessor.Driver_ID = 0 Then
            CommandProcessor.Add_List("ERROR:  Driver ID is 0, could not find Computername:  " & SystemApi.ComputerName & " in drivers table.")
            CommandProcessor.Shutdown()
            End
        End If
        If Display_MCS = True Then CommandProcessor.Add_List("Driver_ID:  " & CommandProcessor.Driver_ID)
        CommandProcessor.Add_List("DLL Ver:  " & CommandProcessor.DllVersion)
        CommandProcessor.Add_List("Remotepath:  " & CommandProcessor.RemotePath)
        CommandProcessor.Add_List("Localpath:  " & CommandProcessor.LocalPath)
        CommandProcessor.Add_List("Driver_ID:  " & CommandProcessor.Driver_ID)
        CommandProcessor.Add_List("ComputerName:  " & SystemApi.ComputerName)
        CommandProcessor.Add_List("Debug_Mode:  " & CommandProcessor.Debug_Mode)
        CommandProcessor.Add_List("Host Name:  " & temp)
        CommandProcessor.Add_List("IP Address:  " & CommandProcessor.IP_Address)
        SystemApi.Verify_License()
        ' Registers the four event types this driver raises before Refresh_RegDesc and before the
        ' startup event is logged.
        CommandProcessor.Add_Event_Type("RO061", "Asset Checked-in", 103)
        CommandProcessor.Add_Event_Type("RO062", "Asset Checked-out", 103)
        CommandProcessor.Add_Event_Type("RO063", "Asset Alarm", 111)
        CommandProcessor.Add_Event_Type("RO064", "Asset Unlocked", 103)
        CommandProcessor.Refresh_RegDesc()
        ' Logs HS001 under this driver's ID, using the log type looked up for HS001.
        CommandProcessor.F_logevent("0", CommandProcessor.Driver_ID & "", "HS001", "", Val("0" + m_data.r_event_desc("HS001", "Log_Type")))

        CommandProcessor.Add_List("<<<<<<<<<<<  Initializing Variables >>>>>>>>>>>>>>>")

        CommandProcessor.dlindex = 0

        ' An upper bound of 254 gives 255 slots (0 to 254). These ReDims must run before the loop
        ' below, which indexes every slot.
        ReDim CommandProcessor.Controller(254)
        ReDim CommandProcessor.Write_Status(254)
        ReDim CommandProcessor.PollDriver(254)
        ReDim CommandProcessor.timeschedule_scrn(254, 99)
        ReDim CommandProcessor.HardwareVersions(254)
        ReDim SystemApi.Macro_Done(254)
        ReDim SystemApi.Time_Reset(254)
        ReDim SystemApi.Elevator_Reset(254)

        temp_str = Dir(CommandProcessor.LocalPath, FileAttribute.Directory)
        If Len(temp_str) = 0 Then Call MkDir(CommandProcessor.LocalPath)

        ' Every file in CBuffer is deleted at startup, while Commands only loses its .stp files.
        ' Data, Status and Events are created when missing and otherwise left alone.
        temp_str = Dir(CommandProcessor.LocalPath + "\CBuffer", FileAttribute.Directory)
        If Len(temp_str) = 0 Then
            Call MkDir(CommandProcessor.LocalPath + "\CBuffer")
        Else
            temp_str = Dir(CommandProcessor.LocalPath + "\CBuffer\*.*")
            If temp_str <> "" Then Kill(CommandProcessor.LocalPath & "\CBuffer\*.*")
        End If

        temp_str = Dir(CommandProcessor.LocalPath & "\Data", FileAttribute.Directory)
        If Len(temp_str) = 0 Then Call MkDir(CommandProcessor.LocalPath + "\Data")

        temp_str = Dir(CommandProcessor.LocalPath & "\Status", FileAttribute.Directory)
        If Len(temp_str) = 0 Then Call MkDir(CommandProcessor.LocalPath + "\Status")

        temp_str = Dir(CommandProcessor.LocalPath & "\Commands", FileAttribute.Directory)
        If Len(temp_str) = 0 Then
            Call MkDir(CommandProcessor.LocalPath + "\Commands")
        Else
            temp_str = Dir(CommandProcessor.LocalPath & "\Commands\*.stp")
            If Len(temp_str) <> 0 Then Call Kill(CommandProcessor.LocalPath & "\Commands\*.stp")
        End If

        temp_str = Dir(CommandProcessor.LocalPath & "\Events", FileAttribute.Directory)
        If Len(temp_str) = 0 Then Call MkDir(CommandProcessor.LocalPath + "\Events")

        If Display_MCS = True Then CommandProcessor.Add_List("GMT=" & CommandProcessor.GmtOffset)
        CommandProcessor.Add_List("GMT Offset:  " & CommandProcessor.GmtOffset)
        CommandProcessor.Add_List("Zulu Time:  " & CommandProcessor.ZULU_Time)
        CommandProcessor.Add_List("<<<<<<<<<<<  About to Clear Arrays >>>>>>>>>>>>>>>")
        ' Each controller gets fresh arrays of 34 slots (0 to 33), Lock_Status gets 3 slots, and
        ' its row of 100 time-schedule entries is zeroed.
        For i = 0 To 254
            CommandProcessor.HardwareVersions(i) = "" : CommandProcessor.Write_Status(i) = 0
            CommandProcessor.Controller(i).Status = 0
            CommandProcessor.Controller(i).Polly = 0
            CommandProcessor.Controller(i).Alarm_Time = 0

            ReDim CommandProcessor.Controller(i).Alarm_Reported(33)
            ReDim CommandProcessor.Controller(i).Name(33)
            ReDim CommandProcessor.Controller(i).CardID(33)
            ReDim CommandProcessor.Controller(i).NameCMD(33)
            ReDim CommandProcessor.Controller(i).CheckDate(33)
            ReDim CommandProcessor.Controller(i).Lock_Status(2)

            ' Write_Status was set to 0 just above, so every controller ends this loop with
            ' Write_Status 3.
            If CommandProcessor.Write_Status(i) < 3 Then
                CommandProcessor.Write_Status(i) = 3
            End If
            For iz = 0 To 99
                CommandProcessor.timeschedule_scrn(i, iz) = 0
            Next iz
        Next i

        ' i_Init runs on this thread before the worker starts, so the worker begins after the
        ' arrays and folders are in place.
        CommandProcessor.i_Init("I")
        Dim threadDelegate As New ThreadStart(AddressOf CommandProcessor.main_ProcessRunner)
        mainProcessThread = New Thread(threadDelegate)
        mainProcessThread.Start()

        CommandProcessor.Add_List("<<<<<<<<<<<  Timer1 has Started  (" & DateAndTime.Timer & ") >>>>>>>>>>>>>>>")
        Exit Sub
' Records the error description in errName, shows it, logs it, and then resumes after the failing
' line.
err_Start_UP:
        CommandProcessor.errName = "err_Start_UP:  " + Err.Description
        CommandProcessor.show_err(CommandProcessor.errName)
        CommandProcessor.Add_List(CommandProcessor.errName)
        Resume Next
    End Sub

    ''' <summary>
    ''' Handles AssemblyResolve. It returns an assembly only when the requested name exactly matches
    ''' the full name of one of this executable's references, and returns Nothing otherwise, so the
    ''' normal load failure follows.
    ''' </summary>
    Public Function ResolveDllHell(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly
        ' NOTE :
        ' libPath is the path where my all dlls are located.
        ' change this path for your own usage.
        Dim dllName As String = String.Empty
        Dim dllAss As System.Reflection.Assembly = Nothing
        Try
            Dim libPath As String

            ' The fallback key is read when the first key is missing or its value is empty. A
            ' missing fallback key throws, and the Catch returns Nothing.
            Dim osKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\\JALBELIX Corporation\\IS2000\\OS\\")
            If osKey IsNot Nothing Then libPath = osKey.GetValue("LocalPath")
            If libPath = "" Then
                libPath = My.Computer.Registry.LocalMachine.OpenSubKey("Software\\JALBELIX Corporation\\IS1001\\OS\\").GetValue("LocalPath")
            End If
            ' Only assemblies referenced directly by this executable are resolved. Dependencies of
            ' those DLLs produce no match and are left unresolved.
            For Each Asm As System.Reflection.AssemblyName In System.Reflection.Assembly.GetExecutingAssembly.GetReferencedAssemblies
                If Asm.FullName = args.Name Then
                    dllName = libPath & "\lib\" & args.Name.Substring(0, args.Name.IndexOf(",")) & ".dll"
                    Exit For
                End If
            Next

            ' Any exception from LoadFrom or from the registry reads goes to the Catch, and dllAss
            ' stays Nothing.
            If dllName <> String.Empty Then dllAss = System.Reflection.Assembly.LoadFrom(dllName)

        Catch ex As Exception
            ''failed to resolve assembly
        End Try

        Return dllAss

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
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Blocks until the service stops, passing control to the service control manager, which
        ' calls OnStart and OnStop.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.ServiceName = "Service1"

    End Sub

End Class
