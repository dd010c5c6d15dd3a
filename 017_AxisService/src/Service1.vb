' Hosts a Windows service that prepares and launches a controller driver whose working state lives
' in the shared AntipassbackControl members. OnStart first installs an assembly resolver, then
' calls AntipassbackControl.Start_Main, then runs START_UP. START_UP reads settings from system
' and config files, finds this machine's row for driver type 26000 in the hardware database, and
' resets that driver's command, state and controller rows. It then prepares the local folders,
' sizes the per-controller arrays, and starts main_ProcessRunner on its own thread. OnStop hands
' shutdown to AntipassbackControl.Shutdown.
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Reflection
Imports ADODB
Imports System.Net
Imports System.Threading
Imports System.EventArgs
Imports System.IO
Imports System.Security
Imports AxisInterface
Imports System.ComponentModel
Imports IS2000Common

Public Class Service1
    Inherits System.ServiceProcess.ServiceBase
    
    ''' <summary>
    ''' Runs AntipassbackControl.main_ProcessRunner, so that OnStart can return to the service
    ''' controller while the driver loop keeps working.
    ''' </summary>
    Private mainProcessThread As Thread

#Region " Me.Component Designer generated code "

    Private components As System.ComponentModel.IContainer

    Public Sub New()
		MyBase.New()

        ' This call is required by the Me.Component Designer.
        InitializeComponent()


    End Sub

    ' Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The base Dispose sits in Finally, so it runs even if disposing the component container
        ' throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()

        ' Runs this one service instance in the process and blocks until the service stops.
        System.ServiceProcess.ServiceBase.Run(New ServiceBase() {New Service1})

    End Sub


    'NOTE: The Me.Components Designer requires the following method
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "Service1"
    End Sub


#End Region

    ''' <summary>
    ''' The resolver is attached before anything else, so referenced assemblies that later fail to
    ''' load the normal way can be looked for in the driver's lib folder.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, New ResolveEventHandler(AddressOf ResolveDllHell)
        AntipassbackControl.Start_Main()
        START_UP()
    End Sub

    Protected Overrides Sub OnStop()
        AntipassbackControl.Shutdown()
    End Sub

    ''' <summary>
    ''' Sets up driver state in a fixed order. Settings are read, then the driver ID is looked up,
    ''' then the database rows and folders that depend on that ID are touched, and only then is the
    ''' worker thread started. The On Error handler logs a failing step and resumes at the next
    ''' statement, so a single failed step does not stop startup.
    ''' </summary>
    Sub START_UP()
        On Error GoTo err_Start_UP

        Dim i As Integer
        Dim LocalPath As String = ""
        Dim look_for As String = ""
        Dim rs As ADODB.Recordset
        Dim y As Short

        ' Resets the timer counters and the read and process flags, so that a fresh start does not
        ' carry values over from earlier state.
        AntipassbackControl.GmtOffset = AntipassbackControl.Get_GMT()
        AntipassbackControl.TimerCount = 0
        AntipassbackControl.TimerEventCount = 0
        AntipassbackControl.FileRead = False
        AntipassbackControl.Process_Flag = False
        AntipassbackControl.DllVersion = "1.0"
        AntipassbackControl.RemotePath = IS2_Lib.ReadSys1("OS", "RemotePath")
        ' Prefixing "0" lets a missing or empty setting parse as zero: "" becomes "0", which gives
        ' 0, and "1" becomes "01", which gives 1. The same pattern is used throughout this method.
        AntipassbackControl.Hex_Mode = Val("0" & IS2_Lib.ReadSys1("OS", "Hex_Mode"))

        AntipassbackControl.Add_List("Begin Start_UP")

        Dim strHostName As String = System.Net.Dns.GetHostName()
        ' Uses the first address returned for the host name; further addresses are ignored.
        Dim strIPAddress As String = System.Net.Dns.GetHostByName(strHostName).AddressList(0).ToString()

        AntipassbackControl.IP_Address = strIPAddress


        ' Dir$ on a folder path returns its first file name. If that is empty and the remote folder
        ' is missing, End stops the whole process at once.
        LocalPath = Dir$(AntipassbackControl.RemotePath & "\")
        ' End terminates the process, so the service cannot run without its remote folder.
        If LocalPath = "" AndAlso Not Directory.Exists(AntipassbackControl.RemotePath) Then
            End
        End If

        ' IS2_Lib gets the remote path before the trailing backslash is trimmed further down.
        IS2_Lib.RemotePath = AntipassbackControl.RemotePath
        IS2_Lib.LocalPath = IS2_Lib.ReadSys1("OS", "LocalPath")
        IS2_Lib.RandNum = IS2_Lib.lastmod()

        AntipassbackControl.StandAlone_Mode = 0
        AntipassbackControl.StandAlone_Mode = Val("0" & Read_Config("General", "StandAlone"))
        AntipassbackControl.ZULU_Time = Val("0" & Read_Config("General", "ZULU_Time"))
        AntipassbackControl.Controller_Time = Val("0" & Read_Config("General", "Controller_Time"))

        Dim controllerTimeVal = Read_Config("General", "Controller_Time")

        If controllerTimeVal Is Nothing Then
            controllerTimeVal = "NULL"
        End If

        Logger.Instance.LoggerWriteLine(Enums.ISLoggingLevel.Debug, $"Controller Time from File is : [{controllerTimeVal}]")

        ' Server time is used when the parsed value is 0 and the raw text is not empty. For
        ' example, "0" gives True. Nothing is replaced by "NULL", which parses as 0 and is not
        ' empty, so it also gives True. "" gives False, and "1" gives False.
        If AntipassbackControl.Controller_Time = 0 And Not String.IsNullOrEmpty(controllerTimeVal) Then
            AxisInterface.AxisManager.UseServerTimeForEvents = True
        Else
            AxisInterface.AxisManager.UseServerTimeForEvents = False
        End If


        ' Trims one trailing backslash, for example "D:\Site\" becomes "D:\Site". Later paths add
        ' their own "\" separators.
        If Right(AntipassbackControl.RemotePath, 1) = "\" Then
            AntipassbackControl.RemotePath = Left(AntipassbackControl.RemotePath, Len(AntipassbackControl.RemotePath) - 1)
        End If
        AntipassbackControl.SitePath = IS2_Lib.ReadSys1("OS", "SitePath")

        If (AntipassbackControl.StandAlone_Mode = 0) Then
            ' Outside standalone mode, the driver name is the Description value in the Parameters
            ' section of <RemotePath>\hardware\26000.dvr.
            AntipassbackControl.Driver_Name = IS2_Lib.read_info(AntipassbackControl.RemotePath & "\hardware\" & 26000 & ".dvr", "Parameters", "Description", False)
        Else
            AntipassbackControl.Driver_Name = "Axis Driver"
        End If

        AntipassbackControl.Add_List("Got the Driver Name " & AntipassbackControl.Driver_Name)

        ComputerName = ""

        ' The name starts as this machine's name. A non-empty "General" config entry keyed by that
        ' name replaces it, in upper case.
        If ComputerName = "" Then
            ComputerName = System.Environment.MachineName.ToString
            look_for = ""

            look_for = UCase(Read_Config("General", ComputerName))

            If look_for <> "" Then
                ComputerName = look_for
            End If

        End If


        AntipassbackControl.Set_ConneX(1)

        If Display_MCS Then AntipassbackControl.Add_List("Reader License:  " & CStr(Features.Doors))
        AntipassbackControl.Add_List("Reader License:  " & CStr(Features.Doors))

        ' A missing or zero status timer falls back to 1000.
        Status_Timer = Val("0" & IS2_Lib.ReadSys1("OS", "Status_Timer"))
        If Status_Timer = 0 Then
            Status_Timer = 1000
        End If

        AntipassbackControl.DriverMode = Val("0" & IS2_Lib.Read_Data("global_settings", 1, "Driver_Mode"))
        AntipassbackControl.Max_Access_Levels = Val("0" & IS2_Lib.Read_Data("global_settings", 1, "Max_Access_Levels"))
        ' A missing or zero access level limit falls back to 255. The result is also copied into
        ' IS2_Lib.Max_Access_Levels below.
        If AntipassbackControl.Max_Access_Levels = 0 Then
            AntipassbackControl.Max_Access_Levels = 255
        End If

        IS2_Lib.Do_Not_Show = 1
        IS2_Lib.Ten_Digit = Val("0" & IS2_Lib.ReadSys1("OS", "10_digits"))

        IS2_Lib.Max_Access_Levels = AntipassbackControl.Max_Access_Levels

        ' Loads the database layout values from the "Access Database Specification" section
        ' through Read_Config2.
        AntipassbackControl.ACL_CARD_MAX = Read_Config2("Access Database Specification", "ACL_CARD_MAX")
        AntipassbackControl.Add_List("ACL_Card_Max = " & CStr(AntipassbackControl.ACL_CARD_MAX))

        AntipassbackControl.Issue_Code = Read_Config2("Access Database Specification", "Issue_Code")
        AntipassbackControl.APB_Location = Read_Config2("Access Database Specification", "APB_Location")
        AntipassbackControl.Activation_Date = Read_Config2("Access Database Specification", "Activation_Date")
        AntipassbackControl.Deactivation_Date = Read_Config2("Access Database Specification", "Deactivation_Date")
        AntipassbackControl.Vacation_Date = Read_Config2("Access Database Specification", "Vacation_Date")
        AntipassbackControl.Upgrade_Date = Read_Config2("Access Database Specification", "Upgrade_Date")
        AntipassbackControl.Trigger_Code_Entries = Read_Config2("Access Database Specification", "Trigger_Code_Entries")
        AntipassbackControl.Use_Limit = Read_Config2("Access Database Specification", "Use_Limit")
        AntipassbackControl.APB_Save_Time = Read_Config2("Access Database Specification", "APB_Save_Time")
        AntipassbackControl.Precision_Access = Read_Config2("Access Database Specification", "Precision_Access")
        AntipassbackControl.Asset_Group = Read_Config2("Access Database Specification", "Asset_Group")

        ' Dir$ with vbDirectory returns an empty string when nothing by that name exists, which is
        ' the test used for creating each folder here and below.
        LocalPath = Dir$(AntipassbackControl.RemotePath & "\info", vbDirectory)
        If Len(LocalPath) = 0 Then
            MkDir(AntipassbackControl.RemotePath & "\info")
        End If

        ' Debug_Mode 1 switches on the extra messages gated by Display_MCS; any other value
        ' switches them off.
        AntipassbackControl.Debug_Mode = Read_Config("General", "Debug_Mode")
        If AntipassbackControl.Debug_Mode = 1 Then
            Display_MCS = True
        Else
            Display_MCS = False
        End If

        AntipassbackControl.Add_List("Driver Number:  " & 26000)
        rs = New ADODB.Recordset
        rs.ActiveConnection = AntipassbackControl.DB_Hardware
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorLocation = CursorLocationEnum.adUseClient
        ' Looks for the one drivers row for this computer name and driver type 26000. Single
        ' quotes in the name are doubled so that they stay inside the SQL string literal.
        rs.Open(IS2_Lib.TSQL("select top 1 * from drivers where computer_name = '" & Replace(UCase(ComputerName), "'", "''") & "' and driver_type = '" & 26000 & "'"))
        If (rs.EOF = False) Then
            AntipassbackControl.Driver_ID = Val("0" & rs.Fields("driver_id").Value)
            AntipassbackControl.Controller_Description = Val("0" & rs.Fields("inc_cnr_desc").Value)
            AntipassbackControl.Add_List("ComputerName:  " & ComputerName & " and Driver_Type:  " & 26000 & " was found in the Drivers table as Driver ID " & AntipassbackControl.Driver_ID & ".")
        Else
            ' With no matching row the recordset is closed here, and End stops the process, so the
            ' Close after the If is never reached on this path.
            rs.Close()
            AntipassbackControl.Add_List("ComputerName:  " & ComputerName & " and Driver_Type:  " & 26000 & " where NOT found in the Drivers table.")
            AntipassbackControl.Shutdown()
            End
        End If
        rs.Close()

        ' Every per-driver folder lives under <RemotePath>\Drivers\<Driver_ID>.
        AntipassbackControl.LocalPath = AntipassbackControl.RemotePath & "\Drivers\" & AntipassbackControl.Driver_ID
        ' Address patterns such as "7.%" match every address that starts with driver 7 and a dot,
        ' but not "17.1". Pending commands for this driver are deleted, and its controllers are
        ' marked with cstatus 0.
        AntipassbackControl.DB_Hardware.Execute(IS2_Lib.TSQL("Delete from controller_commands where address like '" & AntipassbackControl.Driver_ID & ".%'"))
        AntipassbackControl.DB_Hardware.Execute(IS2_Lib.TSQL("update Drivers set Version = '" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & "' where driver_id=" & AntipassbackControl.Driver_ID))
        AntipassbackControl.DB_Hardware.Execute(IS2_Lib.TSQL("update [states] set [State] = 0 where address like '" & AntipassbackControl.Driver_ID & ".%' and address not like '" & AntipassbackControl.Driver_ID & ".%.%.%'"))
        AntipassbackControl.DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=0 where address like '" & AntipassbackControl.Driver_ID & ".%'"))

        AntipassbackControl.Add_List("This checks for Driver ID 0:  Driver_ID is " & AntipassbackControl.Driver_ID)

        ' A driver ID of 0 means no usable row was found, so the driver is shut down and the
        ' process ends.
        If AntipassbackControl.Driver_ID = 0 Then
            AntipassbackControl.Add_List("ERROR:  Driver ID is 0, could not find Computername:  " & ComputerName & " in drivers table.")
            AntipassbackControl.Shutdown()
            End
        End If

        If Display_MCS Then AntipassbackControl.Add_List("Driver_ID:  " & AntipassbackControl.Driver_ID)
        AntipassbackControl.Add_List("DLL Ver:  " & AntipassbackControl.DllVersion)
        AntipassbackControl.Add_List("Remotepath:  " & AntipassbackControl.RemotePath)
        AntipassbackControl.Add_List("Localpath:  " & AntipassbackControl.LocalPath)
        AntipassbackControl.Add_List("Driver_ID:  " & AntipassbackControl.Driver_ID)
        AntipassbackControl.Add_List("ComputerName:  " & ComputerName)
        AntipassbackControl.Add_List("Debug_Mode:  " & AntipassbackControl.Debug_Mode)
        AntipassbackControl.Add_List("Host Name:  " & strHostName)
        AntipassbackControl.Add_List("IP Address:  " & AntipassbackControl.IP_Address)

        'to track license activity
        Verify_License()

        ' Registers each event code with its description and the value 103. Refresh_RegDesc runs
        ' after all of them are added.
        AntipassbackControl.Add_Event_Type("OO006", "Accessed", 103)
        AntipassbackControl.Add_Event_Type("OO009", "Double Locked", 103)
        AntipassbackControl.Add_Event_Type("OO012", "Locked Down", 103)
        AntipassbackControl.Add_Event_Type("OO013", "Locked Open", 103)
        AntipassbackControl.Add_Event_Type("RI010", "Reader Mode:  Blocked", 103)
        AntipassbackControl.Add_Event_Type("RO074", "Access Granted:  Opening", 103)
        AntipassbackControl.Add_Event_Type("RO075", "Access Granted:  Closing", 103)
        AntipassbackControl.Add_Event_Type("SE060", "Download Complete:  Hardware", 103)
        AntipassbackControl.Add_Event_Type("SE061", "Download Failed:  Hardware", 103)
        AntipassbackControl.Add_Event_Type("SE101", "Intercomm Request:  Incoming", 103)
        AntipassbackControl.Add_Event_Type("SE102", "Intercomm Request:  Active Session", 103)
        AntipassbackControl.Add_Event_Type("SE103", "Intercomm Request:  No Answer", 103)
        AntipassbackControl.Add_Event_Type("SE104", "Intercomm Request:  Call Ended", 103)
        AntipassbackControl.Add_Event_Type("SE105", "Intercomm Request:  Call Answered", 103)

        AntipassbackControl.Add_Event_Type("SA003", "Open Window Violation", 103)
        AntipassbackControl.Add_Event_Type("SA004", "Close Window Violation", 103)

        AntipassbackControl.Add_Event_Type("SA005", "Failure to Open", 103)
        AntipassbackControl.Add_Event_Type("SA006", "Failure to Close", 103)

        AntipassbackControl.Refresh_RegDesc()

        ' Logs event HS001 for this driver. The log type comes from the event description table
        ' and falls back to 0 when it is missing.
        AntipassbackControl.F_logevent("0", CStr(AntipassbackControl.Driver_ID), "HS001", "", CStr(Val("0" & m_data.r_event_desc("HS001", "Log_Type"))))

        AntipassbackControl.Add_List("<<<<<<<<<<<  Initializing Variables >>>>>>>>>>>>>>>")
        AntipassbackControl.dlindex = 0

        ' Upper bound 254 gives 255 slots, indexed 0 to 254, one per controller. timeschedule_scrn
        ' has 255 by 100 entries.
        ReDim AntipassbackControl.Controller(254)
        ReDim AntipassbackControl.Write_Status(254)
        ReDim AntipassbackControl.PollDriver(254)
        ReDim AntipassbackControl.timeschedule_scrn(254, 99)
        ReDim AntipassbackControl.HardwareVersions(254)
        ReDim Macro_Done(254)
        ReDim Time_Reset(254)
        ReDim Elevator_Reset(254)

        LocalPath = Dir$(AntipassbackControl.LocalPath, vbDirectory)
        If Len(LocalPath) = 0 Then
            MkDir(AntipassbackControl.LocalPath)
        End If

        ' CBuffer is created if it is missing, and otherwise emptied. Kill with a wildcard raises
        ' an error when nothing matches, so each delete here is guarded by a Dir$ check.
        LocalPath = Dir$(AntipassbackControl.LocalPath & "\CBuffer", vbDirectory)
        If Len(LocalPath) = 0 Then
            MkDir(AntipassbackControl.LocalPath & "\CBuffer")
        Else
            LocalPath = Dir$(AntipassbackControl.LocalPath & "\CBuffer\*.*")
            If LocalPath <> "" Then
                Kill(AntipassbackControl.LocalPath & "\CBuffer\*.*")
            End If
        End If

        LocalPath = Dir$(AntipassbackControl.LocalPath & "\Data", vbDirectory)
        If Len(LocalPath) = 0 Then
            MkDir(AntipassbackControl.LocalPath & "\Data")
        End If
        LocalPath = Dir$(AntipassbackControl.LocalPath & "\Status", vbDirectory)
        If Len(LocalPath) = 0 Then
            MkDir(AntipassbackControl.LocalPath & "\Status")
        End If

        ' Only the *.stp files are removed from an existing Commands folder; other command files
        ' stay.
        LocalPath = Dir$(AntipassbackControl.LocalPath & "\Commands", vbDirectory)
        If Len(LocalPath) = 0 Then
            MkDir(AntipassbackControl.LocalPath & "\Commands")
        Else
            LocalPath = Dir$(AntipassbackControl.LocalPath & "\Commands\*.stp")
            If Len(LocalPath) Then
                Kill(AntipassbackControl.LocalPath & "\Commands\*.stp")
            End If
        End If

        LocalPath = Dir$(AntipassbackControl.LocalPath & "\Events", vbDirectory)
        If Len(LocalPath) = 0 Then
            MkDir(AntipassbackControl.LocalPath & "\Events")
        End If

        ' Clears the .alm, .aln, .evt and .dsp files left in the driver folder by an earlier run.
        LocalPath = Dir$(AntipassbackControl.LocalPath & "\*.alm")
        If Len(LocalPath) Then
            Kill(AntipassbackControl.LocalPath & "\*.alm")
        End If

        LocalPath = Dir$(AntipassbackControl.LocalPath & "\*.aln")
        If Len(LocalPath) Then
            Kill(AntipassbackControl.LocalPath & "\*.aln")
        End If

        LocalPath = Dir$(AntipassbackControl.LocalPath & "\*.evt")
        If Len(LocalPath) Then
            Kill(AntipassbackControl.LocalPath & "\*.evt")
        End If

        LocalPath = Dir$(AntipassbackControl.LocalPath & "\*.dsp")
        If Len(LocalPath) Then
            Kill(AntipassbackControl.LocalPath & "\*.dsp")
        End If

        If Display_MCS Then AntipassbackControl.Add_List("GMT=" & AntipassbackControl.GmtOffset)
        AntipassbackControl.Add_List("GMT Offset:  " & AntipassbackControl.GmtOffset)
        AntipassbackControl.Add_List("Zulu Time:  " & AntipassbackControl.ZULU_Time)

        AntipassbackControl.Add_List("<<<<<<<<<<<  About to Clear Arrays >>>>>>>>>>>>>>>")

        ' Each controller slot gets fresh sub-arrays: three entries for the first-man alarms,
        ' check times and lock names, and six for door verify and first-man. Write_Status is
        ' cleared and then raised to 3, so every slot ends at 3.
        For y = 0 To 254
            AntipassbackControl.HardwareVersions(y) = ""
            AntipassbackControl.Write_Status(y) = 0
            AntipassbackControl.Controller(y).Status = 0
            AntipassbackControl.Controller(y).Polly = 0


            ReDim AntipassbackControl.Controller(y).FirstManOpenAlarm(2)
            ReDim AntipassbackControl.Controller(y).FirstManCloseAlarm(2)
            ReDim AntipassbackControl.Controller(y).FirstManOpenCheckTime(2)
            ReDim AntipassbackControl.Controller(y).FirstManCloseCheckTime(2)

            ReDim AntipassbackControl.Controller(y).Lock_Name(2)
            ReDim AntipassbackControl.Controller(y).DoorVerify(5)
            ReDim AntipassbackControl.Controller(y).FirstMan(5)
            If AntipassbackControl.Write_Status(y) < 3 Then
                AntipassbackControl.Write_Status(y) = 3
            End If
            For i = 0 To 99
                AntipassbackControl.timeschedule_scrn(y, i) = 0
            Next i
        Next

        AntipassbackControl.i_Init("I")
       
        ' The worker thread starts only after the arrays, folders and i_Init are done, because
        ' main_ProcessRunner works with that shared state.
        Dim mainProcess As New ThreadStart(AddressOf AntipassbackControl.main_ProcessRunner)
        Me.mainProcessThread = New Thread(mainProcess)

        Me.mainProcessThread.Start()

        AntipassbackControl.Add_List("<<<<<<<<<<<  Timer1 has Started  (" & DateAndTime.Timer & ") >>>>>>>>>>>>>>>")
        Exit Sub
' Records the error text in errName, shows it and logs it. Resume Next then continues with the
' statement after the one that failed.
err_Start_UP:
        AntipassbackControl.errName = "err_Start_UP:  " & Err.Description
        AntipassbackControl.show_err(AntipassbackControl.errName)
        AntipassbackControl.Add_List(AntipassbackControl.errName)
        Resume Next
    End Sub

    ''' <summary>
    ''' Handles only names that exactly match the full name of an assembly this one references. It
    ''' loads &lt;LocalPath&gt;\lib\&lt;simple name&gt;.dll: "Foo, Version=..., Culture=..." gives
    ''' "Foo.dll". LocalPath is empty until START_UP sets it, so an earlier lookup uses "\lib\".
    ''' Returning Nothing leaves the load failure to the runtime.
    ''' </summary>
    Function ResolveDllHell(sender As Object, args As System.ResolveEventArgs) As System.Reflection.Assembly
        Dim dll As String = String.Empty
        Dim loaded_assembly As System.Reflection.Assembly = Nothing

        Try
            For Each asm As AssemblyName In Assembly.GetExecutingAssembly().GetReferencedAssemblies()
                If asm.FullName = args.Name Then
                    dll = AntipassbackControl.LocalPath & "\lib\" & args.Name.Substring(0, args.Name.IndexOf(",")) & ".dll"
                    Exit For
                End If
            Next

            If Not dll = String.Empty Then
                loaded_assembly = Assembly.LoadFrom(dll)
            End If

        Catch ex As Exception
        End Try

        Return loaded_assembly
    End Function

End Class
