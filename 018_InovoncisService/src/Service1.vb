' Runs the driver as a Windows service whose startup reads its settings, prepares state and
' folders, then hands the polling work to a background thread. OnStart first hooks assembly
' resolution, then calls DriverModule.Start_Main and START_UP; OnStop calls DriverModule.Shutdown.
' START_UP fills shared fields on DriverModule and SystemBridge from system settings, the config
' file and the drivers table. It finds this driver's row by computer name, sizes the
' per-controller arrays and creates the driver's working folders. Last, it starts
' DriverModule.Main_Process on its own thread so that OnStart can return.
Imports System.ServiceProcess
Imports System.Threading
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Holds the worker thread running DriverModule.Main_Process, started at the end of START_UP.
    ''' </summary>
    Dim mainProcessThread As Thread
    Dim mainProcessThread2 As Thread
    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()

    End Sub

    ' This function will get called when the Service is started.
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Registered before any DriverModule call, so a referenced assembly that normal probing
        ' cannot find can be loaded from the library folder when that code first needs it.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveDllHell
        DriverModule.Start_Main()
        START_UP()

    End Sub

    ' This function will get called when the Service is stopped.
    Protected Overrides Sub OnStop()
        DriverModule.Shutdown()
    End Sub
    ''' <summary>
    ''' Under the On Error handler below, a failing step is reported through show_err and execution
    ''' resumes at the following statement. A bad setting or missing folder is therefore logged
    ''' rather than stopping startup; only the two explicit exits end it early.
    ''' </summary>
    Public Sub START_UP()

        On Error GoTo err_Start_UP

        Dim Temp_File, Temp_Msg As String
        Dim I, Tries As Integer
        Dim Temp_Error_In As String = ""
        Dim Driver_Info As ADODB.Recordset
        Dim Return_Message As String = ""
        Dim TestTime As String = ""


        Dim Temp_Drivers As String = ""
        Dim Temp_Rate As String = ""
        Dim Temp_Elev As String = ""
        Dim Temp_Offline As String = ""
        Dim Temp_Offline_Threshold As String = ""
        Dim Temp_Online As String = ""
        Dim Temp_Max_Tries As String = ""
        Dim Temp_Min_Tries As String = ""
        Dim Temp_Short_Range As String = ""
        Dim Temp_Med_Range As String = ""
        Dim Temp_Long_Range As String = ""
        Dim L_Temp_Drivers As String = ""
        Dim Temp_Size As String = ""
        Dim L_Temp_Elev As String = ""
        Dim Message_Path As String = ""

        ' Counters and flags shared with Main_Process are reset here, before any configuration is
        ' read.
        DriverModule.GmtOffset = DriverModule.Get_GMT()
        DriverModule.TimerCount = 0
        DriverModule.TimerEventCount = 0
        DriverModule.FileRead = False
        DriverModule.Process_Flag = False
        DriverModule.DllVersion = "1.0"
        DriverModule.RemotePath = SystemBridge.IS2_Lib.ReadSys1("OS", "RemotePath")
        Dim localmachine As String = System.Net.Dns.GetHostName()
        ' Takes the first address the host name resolves to; that value is stored on the driver's
        ' row when the row has no address yet.
        DriverModule.IP_Address = System.Net.Dns.GetHostByName(localmachine).AddressList(0).ToString
        'Verify that the information file is there...
        Temp_File = Dir(DriverModule.RemotePath & "\")
        ' Dir returns an empty name when nothing matches under the remote path, and End then stops
        ' the whole process instead of only returning.
        If Temp_File = "" Then
            End
        End If

        SystemBridge.IS2_Lib.RemotePath = DriverModule.RemotePath
        SystemBridge.IS2_Lib.LocalPath = SystemBridge.IS2_Lib.ReadSys1("OS", "LocalPath") 'local path to is2000 directory
        SystemBridge.IS2_Lib.RandNum = SystemBridge.IS2_Lib.lastmod 'used for event time


        DriverModule.StandAlone_Mode = 0
        ' Prefixing "0" makes a missing setting read as 0, so database mode is the default; "1"
        ' gives "01", which is 1, and selects standalone mode.
        DriverModule.StandAlone_Mode = Val("0" & SystemBridge.Read_Config("General", "StandAlone"))

        DriverModule.Read_Temp()
        DriverModule.ZULU_Time = Val("0" & SystemBridge.Read_Config("General", "ZULU_Time"))
        DriverModule.Utag_Counter = Val("0" & SystemBridge.IS2_Lib.ReadSys1("OS", "UTAG"))

        ' Strips one trailing backslash, e.g. "D:\Share\" becomes "D:\Share", so the later path
        ' joins with "\" do not produce a double separator.
        If Right(DriverModule.RemotePath, 1) = "\" Then
            DriverModule.RemotePath = Left(DriverModule.RemotePath, Len(DriverModule.RemotePath) - 1)
        End If
        DriverModule.SitePath = SystemBridge.IS2_Lib.ReadSys1("OS", "SitePath")

        If DriverModule.StandAlone_Mode = 0 Then
            ' In database mode the displayed name comes from the Description entry of the driver's
            ' .dvr file; standalone mode uses a fixed name.
            DriverModule.Driver_Name = SystemBridge.IS2_Lib.read_info(DriverModule.RemotePath & "\hardware\" & 27000 & ".dvr", "Parameters", "Description")
        Else
            DriverModule.Driver_Name = "Axis Driver"
        End If

        ' The name is cleared first, so the block below always runs: it takes the machine name,
        ' and a General entry keyed by that name, if present, replaces it with its upper-cased
        ' value.
        SystemBridge.ComputerName = ""

        If SystemBridge.ComputerName = "" Then

            SystemBridge.ComputerName = System.Environment.MachineName.ToString

            'Take off a machine name if one exists...
            Temp_Msg = ""
            Temp_Msg = UCase(SystemBridge.Read_Config("General", SystemBridge.ComputerName))
            If Temp_Msg <> "" Then
                SystemBridge.ComputerName = Temp_Msg
            End If

        End If

        DriverModule.Set_ConneX(1)

        SystemBridge.Status_Timer = Val("0" & SystemBridge.IS2_Lib.ReadSys1("OS", "Status_Timer"))
        ' An empty or zero setting falls back to 1000; for example "250" reads as "0250", which is
        ' 250, and is kept.
        If SystemBridge.Status_Timer = 0 Then SystemBridge.Status_Timer = 1000

        DriverModule.Max_Access_Levels = Val("0" & SystemBridge.IS2_Lib.Read_Data("global_settings", 1, "Max_Access_Levels"))
        ' Zero, which is also what an absent setting reads as, falls back to 255 access levels,
        ' and the same value is copied into the library at the lines below.
        If DriverModule.Max_Access_Levels = 0 Then DriverModule.Max_Access_Levels = 255

        SystemBridge.IS2_Lib.Do_Not_Show = 1
        SystemBridge.IS2_Lib.Ten_Digit = Val("0" & SystemBridge.IS2_Lib.ReadSys1("OS", "10_digits"))
        SystemBridge.IS2_Lib.Max_Access_Levels = DriverModule.Max_Access_Levels

        ' The options from this config section are stored as read and are only echoed to the list
        ' here, except ACL_CARD_MAX.
        DriverModule.ACL_CARD_MAX = SystemBridge.Read_Config2("Access Database Specification", "ACL_CARD_MAX")
        DriverModule.Add_List("ACL_Card_Max = " & CStr(DriverModule.ACL_CARD_MAX))
        DriverModule.Issue_Code = SystemBridge.Read_Config2("Access Database Specification", "Issue_Code")
        DriverModule.APB_Location = SystemBridge.Read_Config2("Access Database Specification", "APB_Location")
        DriverModule.Activation_Date = SystemBridge.Read_Config2("Access Database Specification", "Activation_Date")
        DriverModule.Deactivation_Date = SystemBridge.Read_Config2("Access Database Specification", "Deactivation_Date")
        DriverModule.Vacation_Date = SystemBridge.Read_Config2("Access Database Specification", "Vacation_Date")
        DriverModule.Upgrade_Date = SystemBridge.Read_Config2("Access Database Specification", "Upgrade_Date")
        DriverModule.Trigger_Code_Entries = SystemBridge.Read_Config2("Access Database Specification", "Trigger_Code_Entries")
        DriverModule.Use_Limit = SystemBridge.Read_Config2("Access Database Specification", "Use_Limit")
        DriverModule.APB_Save_Time = SystemBridge.Read_Config2("Access Database Specification", "APB_Save_Time")
        DriverModule.Precision_Access = SystemBridge.Read_Config2("Access Database Specification", "Precision_Access")
        DriverModule.Asset_Group = SystemBridge.Read_Config2("Access Database Specification", "Asset_Group")
        'find initialization file
        Temp_File = Dir(DriverModule.RemotePath & "\info", FileAttribute.Directory)
        If Len(Temp_File) = 0 Then
            MkDir(DriverModule.RemotePath & "\info")
        End If

        ' Display_MCS still has its earlier value here and at the Driver_ID line below, because
        ' Debug_Mode only resets it further down.
        If SystemBridge.Display_MCS = True Then DriverModule.Add_List("RemotePath:  " & DriverModule.RemotePath)

        If DriverModule.StandAlone_Mode = 0 Then
            Driver_Info = New ADODB.Recordset

            Driver_Info.ActiveConnection = DriverModule.DB_Hardware
            Driver_Info.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            Driver_Info.LockType = ADODB.LockTypeEnum.adLockOptimistic ' Allow Updates.
            Driver_Info.CursorLocation = ADODB.CursorLocationEnum.adUseClientBatch
            ' Finds this machine's driver row: the computer name is upper-cased and its single
            ' quotes are doubled so a name such as O'NEIL stays inside the SQL literal.
            Driver_Info.Open(SystemBridge.IS2_Lib.tsql("select * from drivers where computer_name = '" & Replace(UCase(SystemBridge.ComputerName), "'", "''") & "' and driver_type = '" & 27000 & "'"))

            ' A matching row marks the driver as running with status 1, and fills in the IP
            ' address only when the stored one is blank, so an address already set is never
            ' overwritten.
            If Not Driver_Info.EOF Then
                DriverModule.Driver_ID = Driver_Info.Fields("driver_id").Value  'open new driver 

                If ("" & Driver_Info.Fields("IP_address").Value) = "" Then

                    Driver_Info.Fields("IP_address").Value = DriverModule.IP_Address
                    Driver_Info.Fields("status").Value = 1
                    Driver_Info.Update()
                    'We could have two computers with the same name making a change, but who cares.
                Else

                    Driver_Info.Fields("status").Value = 1
                    Driver_Info.Update()
                    'We could have two computers with the same name making a change, but who cares.
                End If

                Driver_Info.Close()
            Else


                ' Without a matching row the driver has no ID, so it is logged and shut down.
                Driver_Info.Close()

                DriverModule.Add_List("Database Error:  Couldn't find a driver associated to this computer name. ")
                ' START_UP returns here, so the remaining steps do not run after Shutdown.
                DriverModule.Shutdown()
                Exit Sub


            End If

        Else
            ' Standalone mode takes the ID from the General section of the config instead of the
            ' database.
            DriverModule.Driver_ID = Val("0" & SystemBridge.Read_Config("General", "Driver_ID"))

        End If

        ' Clears queued commands for this driver, whose addresses start with its ID and a dot.
        ' With ID 12 the pattern '12.%' matches "12.3" but not "120.3".
        DriverModule.DB_Hardware.Execute(SystemBridge.IS2_Lib.tsql("Delete from controller_commands where address like '" & DriverModule.Driver_ID & ".%'"))

        ' With a remote path of "D:\Share" and ID 12 the working folder becomes
        ' "D:\Share\Drivers\12"; every subfolder created below hangs off it.
        DriverModule.LocalPath = DriverModule.RemotePath & "\Drivers\" & CStr(DriverModule.Driver_ID)


        DriverModule.err_Log(Now & ":  Driver Started")

        ' With Driver_ID 12, this deletes "...\Drivers\27000-12.log". If the file is absent, Kill
        ' raises an error, which the handler reports before continuing.
        Kill(DriverModule.RemotePath & "\Drivers\" & 27000 & "-" & DriverModule.Driver_ID & ".log")



        ' An ID of 0 means neither the table nor the config supplied one; startup still continues
        ' with it.
        If DriverModule.Driver_ID = 0 Then DriverModule.Add_List("ERROR:  Driver ID is 0, could not find Computername:  " & SystemBridge.ComputerName & " in drivers table.")
        If SystemBridge.Display_MCS = True Then
            DriverModule.Add_List("Driver_ID:  " & CStr(DriverModule.Driver_ID))
        End If

        DriverModule.Debug_Mode = SystemBridge.Read_Config("General", "Debug_Mode")
        ' Only the value 1 turns on the detailed listing; any other value turns it off for the
        ' rest of the run.
        If DriverModule.Debug_Mode = 1 Then
            SystemBridge.Display_MCS = True
        Else
            SystemBridge.Display_MCS = False
        End If

        DriverModule.Add_List("DLL Ver:  " & DriverModule.DllVersion)
        DriverModule.Add_List("Remotepath:  " & DriverModule.RemotePath)
        DriverModule.Add_List("Localpath:  " & DriverModule.LocalPath)
        DriverModule.Add_List("Driver_ID:  " & CStr(DriverModule.Driver_ID))
        DriverModule.Add_List("ComputerName:  " & SystemBridge.ComputerName)
        DriverModule.Add_List("Debug_Mode:  " & CStr(DriverModule.Debug_Mode))
        DriverModule.Add_List("Host Name:  " & localmachine)
        DriverModule.Add_List("IP Address:  " & DriverModule.IP_Address)

        SystemBridge.Verify_License()

        'make sure there is an event type setup for this driver status change

        DriverModule.Add_Event_Type("SE015", "Temperature Change", 103)
        DriverModule.Refresh_RegDesc()

        If DriverModule.StandAlone_Mode = 0 Then
            ' The startup event HS001 is written through the database logger or the file logger
            ' depending on the mode, with its log type looked up from the event description.
            Call DriverModule.I_logevent("0", CStr(DriverModule.Driver_ID), "HS001", "", Val("0" & m_data.r_event_desc("HS001", "Log_Type")), "")
        Else
            DriverModule.F_logevent("0", CStr(DriverModule.Driver_ID), "HS001", "", Val("0" & m_data.r_event_desc("HS001", "Log_Type")))
        End If

        DriverModule.Add_List("<<<<<<<<<<<  Initializing Variables >>>>>>>>>>>>>>>")

        DriverModule.dlindex = 0

        ' Each ReDim with an upper bound of 254 gives 255 slots, indexes 0 to 254, which the
        ' clearing loop below walks in full.
        ReDim DriverModule.Controller(254)
        ReDim DriverModule.Write_Status(254)
        ReDim DriverModule.PollDriver(254)
        ReDim DriverModule.Lock_Info_Flag(254, 32)
        ReDim DriverModule.timeschedule_scrn(254, 99)
        ReDim DriverModule.LastCardy(254)
        ReDim DriverModule.cardy(254)
        ReDim DriverModule.Bio1Cardy(254)
        ReDim DriverModule.Bio2Cardy(254)
        ReDim SystemBridge.Macro_Done(254)
        ReDim SystemBridge.Time_Reset(254)
        ReDim SystemBridge.Elevator_Reset(254)

        'Create Board paths if they don't exist.

        Temp_File = Dir(DriverModule.LocalPath, FileAttribute.Directory)
        If Len(Temp_File) = 0 Then
            MkDir(DriverModule.LocalPath)
        End If

        ' CBuffer is emptied on every start, and in Commands only the .stp files are removed.
        ' Data, Status and Events are only created and keep their files.
        Temp_File = Dir(DriverModule.LocalPath & "\CBuffer", FileAttribute.Directory)
        If Len(Temp_File) = 0 Then
            MkDir(DriverModule.LocalPath & "\CBuffer")
        Else 'delete files
            Temp_File = Dir(DriverModule.LocalPath & "\CBuffer\*.*", FileAttribute.Normal)
            If Temp_File <> "" Then
                Kill(DriverModule.LocalPath & "\CBuffer\*.*")
            End If
        End If

        Temp_File = Dir(DriverModule.LocalPath & "\Data", FileAttribute.Directory)
        If Len(Temp_File) = 0 Then
            MkDir(DriverModule.LocalPath & "\Data")
        End If

        Temp_File = Dir(DriverModule.LocalPath & "\Status", FileAttribute.Directory)
        If Len(Temp_File) = 0 Then
            MkDir(DriverModule.LocalPath & "\Status")
        End If

        Temp_File = Dir(DriverModule.LocalPath & "\Commands", FileAttribute.Directory)
        If Len(Temp_File) = 0 Then
            MkDir(DriverModule.LocalPath & "\Commands")
        Else
            Temp_File = Dir(DriverModule.LocalPath & "\Commands\*.stp", FileAttribute.Normal)
            If Len(Temp_File) <> 0 Then
                Kill(DriverModule.LocalPath & "\Commands\*.stp")
            End If
        End If

        Temp_File = Dir(DriverModule.LocalPath & "\Events", FileAttribute.Directory)
        If Len(Temp_File) = 0 Then
            MkDir(DriverModule.LocalPath & "\Events")
        End If

        If SystemBridge.Display_MCS = True Then DriverModule.Add_List("GMT=" & DriverModule.GmtOffset)

        DriverModule.Add_List("GMT Offset:  " & CStr(DriverModule.GmtOffset))
        DriverModule.Add_List("Zulu Time:  " & CStr(DriverModule.ZULU_Time))

        DriverModule.Add_List("<<<<<<<<<<<  About to Clear Arrays >>>>>>>>>>>>>>>")
        ' Each of the 255 controller slots starts with status and poll state at 0, fresh Temp1 and
        ' Temp2 arrays of 257 entries, and an empty 100-entry time schedule.
        For I = 0 To 254
            DriverModule.Write_Status(I) = 0
            DriverModule.Controller(I).Status = 0
            DriverModule.Controller(I).Polly = 0
            ReDim DriverModule.Controller(I).Temp1(256)
            ReDim DriverModule.Controller(I).Temp2(256)
            DriverModule.Controller(I).Temp1(I) = "???"
            DriverModule.Controller(I).Temp2(I) = "???"
            If (DriverModule.Write_Status(I) < 3) Then DriverModule.Write_Status(I) = 3 'start logging when required.

            For Tries = 0 To 99 'clear time schedule
                DriverModule.timeschedule_scrn(I, Tries) = 0
            Next Tries

        Next I 'end of driver loop 


        'init modules
        DriverModule.i_Init("I")
        ' Main_Process runs on its own thread so START_UP, and with it OnStart, returns to the
        ' service manager instead of blocking in the polling loop.
        Dim td As ThreadStart = New ThreadStart(AddressOf DriverModule.Main_Process)
        mainProcessThread = New Thread(td)

        mainProcessThread.Start()
        DriverModule.Add_List("<<<<<<<<<<<  Timer1 has Started  (" & CStr(DateAndTime.Timer) & ") >>>>>>>>>>>>>>>")


        Exit Sub
' Records the routine name and the error text, then Resume Next continues after the failing
' statement.
err_Start_UP:
        DriverModule.errName = "err_Start_UP"
        DriverModule.show_err(DriverModule.errName & ":  " & Err.Description)
        Resume Next


    End Sub
    Public Function ResolveDllHell(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly
        Dim asm As System.Reflection.Assembly = Nothing
        Dim refAsmName As System.Reflection.AssemblyName
        Dim sDllPath As String
        Dim sFullDllPath As String = String.Empty

        Try
            ' Reads the install folder from the LocalPath value under the local-machine registry;
            ' if the key is missing, the resulting exception is swallowed below and Nothing is
            ' returned.
            sDllPath = My.Computer.Registry.LocalMachine.OpenSubKey("Software\\JALBELIX Corporation\\IS2000\\OS\\").GetValue("LocalPath") 'local machine

            'get list of referenced assemblies in this dotnet dll
            Dim arrAssemblyRefs() As System.Reflection.AssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetReferencedAssemblies

            For Each refAsmName In arrAssemblyRefs
                If refAsmName.FullName = args.Name Then
                    'get full path
                    sFullDllPath = sDllPath & "\lib\" & args.Name.Substring(0, args.Name.IndexOf(",")) & ".dll"
                    Exit For
                End If
            Next

            ' When no reference matches, the path stays empty and Nothing is returned, so the
            ' runtime reports its usual load failure.
            If sFullDllPath <> String.Empty Then asm = System.Reflection.Assembly.LoadFrom(sFullDllPath)
        Catch e As Exception
        End Try

        ' A Nothing result tells the runtime this handler could not supply the assembly.
        Return asm
    End Function

    'Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base service is disposed even if disposing the component list
        ' throws.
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

        ' Only this one service runs in the process.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Run hands the process to the service control manager and returns only after the service
        ' has stopped.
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
