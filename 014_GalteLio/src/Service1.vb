Imports System.ServiceProcess
Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.Net


Imports System.Threading
Imports ISCommon


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase
    Private components As System.ComponentModel.IContainer
    Private mainProcessThread As Thread
    Private mainProcessThread2 As Thread

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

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

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' This five-second wait counts against the service control manager's start timeout.
        Thread.Sleep(5000)
        ' Registered before the first call into m_cnr, so referenced assemblies the loader cannot
        ' find are looked up through ResolveDllHell from the start.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Me.ResolveDllHell
        m_cnr.Start_Main()
        START_UP()

    End Sub

    Protected Overrides Sub OnStop()
        m_cnr.Shutdown()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.ServiceName = "Service1"

    End Sub

    Public Sub START_UP()
        ' Any failing statement jumps to err_Start_UP, which logs and resumes with the next
        ' statement; a driver ID left unset by a failed lookup stops the start below.
        On Error GoTo err_Start_UP
        Dim description As String = ""
        Dim equipment_code As String = ""
        Dim name As String
        Dim debug_file As String
        Dim temp_str_desc As String
        Dim Q_ As ADODB.Recordset
        Dim temp_con As String
        Dim temp_name As String
        Dim Face_Str_IP As String
        Dim temp_loc As String
        Dim temp_schedule As String
        Dim temp_mcs_version As String = ""
        Dim temp_pin_num As String
        Dim temp_str As String = ""
        Dim temp As String
        Dim temp_filename As String
        Dim temp_str1 As String
        Dim temp_str_file As String
        Dim temp_start As String
        Dim temp_end As String
        Dim temp_mcs As String = ""
        Dim temp_dir As String
        Dim temp_status_time As String = ""
        Dim host As String
        Dim temp_pass As String = ""
        Dim temp_card As String = ""
        Dim temp_box As String = ""
        Dim temp_in As String = ""
        Dim temp_out As String = ""
        Dim temp_descrip As String = ""
        Dim msg_str As String = ""
        Dim str As String = ""
        Dim message As String
        Dim REG_ID As Short
        Dim x As Integer
        Dim msg2 As String
        Dim msg1 As String = ""
        Dim temp_str2 As String = ""
        Dim temp_str3 As String = ""
        Dim Event_Str As String = ""
        Dim loop_ As Short

        m_cnr.GMT = m_cnr.Get_GMT()
        m_cnr.TimerCount = 0 ' reset timer counter
        m_cnr.TimerEventCount = 0
        m_cnr.FileRead = False
        m_cnr.Process_Flag = False ' let everyone know that we are not processing a status request   
        m_cnr.dll_ver = "1.0" ' dll version
        m_cnr.RemotePath = OS.IS2_Lib.readsys2("OS", "RemotePath")
        m_cnr.Add_List("Begin Start_UP")
        host = Dns.GetHostName
        m_cnr.IP_Address = Dns.GetHostByName(host).AddressList(0).ToString()
        ' EXITS PROGRAM IF DIRECTORY IS NOT PRESENT... NETWORK DOWN
        temp_filename = Dir(m_cnr.RemotePath & "\", FileAttribute.Normal)
        ' Dir returns an empty string when RemotePath holds no normal file; End then terminates
        ' the whole process at once, without running OnStop, when the folder is missing.
        If temp_filename = "" AndAlso Not IO.Directory.Exists(m_cnr.RemotePath) Then
            End
        End If
        ' Copied before the trailing backslash is trimmed below, so OS.IS2_Lib.RemotePath keeps
        ' any trailing backslash the setting had.
        OS.IS2_Lib.RemotePath = m_cnr.RemotePath
        OS.IS2_Lib.LocalPath = OS.IS2_Lib.readsys2("OS", "LocalPath")
        OS.IS2_Lib.RandNum = OS.IS2_Lib.lastmod
        m_cnr.StandAlone_Mode = 0
        ' Prefixing "0" makes a missing or empty setting read as 0, for example "" gives "0" and
        ' 0, and "12" gives "012" and 12.
        m_cnr.StandAlone_Mode = Val("0" & OS.Read_Config("General", "StandAlone"))
        m_cnr.ZULU_Time = Val("0" & OS.Read_Config("General", "ZULU_Time"))
        m_cnr.Utag_Counter = Val("0" & OS.IS2_Lib.readsys2("OS", "UTAG"))
        ' Trimmed so later paths built as RemotePath & "\..." get a single separator.
        If Right(m_cnr.RemotePath, 1) = "\" Then
            m_cnr.RemotePath = Left(m_cnr.RemotePath, Len(m_cnr.RemotePath) - 1)
        End If

        m_cnr.SitePath = OS.IS2_Lib.readsys2("OS", "SitePath")
        If m_cnr.StandAlone_Mode = 0 Then
            m_cnr.Driver_Name = OS.IS2_Lib.read_info(m_cnr.RemotePath & "\hardware\" & CStr(21000) & ".dvr", "Parameters", "Description")
        Else
            m_cnr.Driver_Name = "Axis Driver"
        End If
        m_cnr.Add_List("Got the Driver Name " & m_cnr.Driver_Name)
        OS.ComputerName = ""
        ' ComputerName is cleared just above, so this branch always runs; the machine name may
        ' then be replaced by an upper-cased alias stored under its own key in the General
        ' section.
        If (OS.ComputerName = "") Then
            OS.ComputerName = System.Environment.MachineName.ToString
            temp_loc = ""
            temp_loc = UCase(OS.Read_Config("General", OS.ComputerName))
            If temp_loc <> "" Then
                OS.ComputerName = temp_loc
            End If
        End If
        m_cnr.Set_ConneX(1)
        If OS.Display_MCS Then
            m_cnr.Add_List("Reader License:  " & OS.Features.Doors)
        End If
        m_cnr.Add_List("Reader License:  " & OS.Features.Doors)

        OS.Status_Timer = Val("0" & OS.IS2_Lib.ReadSys2("OS", "Status_Timer"))
        If OS.Status_Timer = 0 Then
            OS.Status_Timer = 1000
        End If
        m_cnr.Max_Access_Levels = Val("0" & OS.IS2_Lib.ReadSys2("OS", "Max_Access_Levels"))
        If m_cnr.Max_Access_Levels = 0 Then
            m_cnr.Max_Access_Levels = 255
        End If
        OS.IS2_Lib.Do_Not_Show = 1
        OS.IS2_Lib.Ten_Digit = Val("0" & OS.IS2_Lib.ReadSys2("OS", "10_digits"))
        OS.IS2_Lib.Max_Access_Levels = m_cnr.Max_Access_Levels

        m_cnr.ACL_CARD_MAX = OS.Read_Config2("Access Database Specification", "ACL_CARD_MAX")
        m_cnr.Add_List("ACL_Card_Max = " & CStr(m_cnr.ACL_CARD_MAX))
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
        temp_filename = Dir(m_cnr.RemotePath & "\info", FileAttribute.Directory)
        If Len(temp_filename) = 0 Then
            MkDir(m_cnr.RemotePath & "\info")
        End If

        m_cnr.Debug_Mode = OS.Read_Config("General", "Debug_Mode")
        ' Display_MCS is set here, so the Display_MCS check for the reader license above sees
        ' whatever value it held before.
        If m_cnr.Debug_Mode = 1 Then
            OS.Display_MCS = True
        Else
            OS.Display_MCS = False
        End If
        m_cnr.Add_List("Driver Number:  " & CStr(21000))
        Q_ = New ADODB.Recordset
        Q_.ActiveConnection = m_cnr.DB_Hardware
        Q_.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        Q_.LockType = ADODB.LockTypeEnum.adLockOptimistic   ' 3
        Q_.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' The computer name is upper-cased and single quotes are doubled so it stays one SQL
        ' string literal.
        Q_.Open(OS.TSQL("select * from drivers where computer_name = '" & Replace(UCase(OS.ComputerName), "'", "''") & "' and driver_type = '" & CStr(21000) & "'"))
        If Not Q_.EOF Then
            m_cnr.Driver_ID = Val("0" & Q_.Fields("driver_id").Value)
            m_cnr.Add_List("ComputerName:  " & OS.ComputerName & " and Driver_Type:  " & CStr(21000) & " was found in the Drivers table as Driver ID " & CStr(m_cnr.Driver_ID) & ".")

        Else
            ' With no matching driver row the service shuts down and ends the process; nothing
            ' after this runs.
            Q_.Close()
            m_cnr.Add_List("ComputerName:  " & OS.ComputerName & " and Driver_Type:  " & CStr(21000) & " where NOT found in the Drivers table.")
            m_cnr.Shutdown()
            End
        End If

        Q_.Close()
        ' For example Driver_ID 7 gives RemotePath\Drivers\7; all working folders below live under
        ' this path.
        m_cnr.LocalPath = m_cnr.RemotePath & "\Drivers\" & m_cnr.Driver_ID

        m_cnr.Add_List("This checks for Driver ID 0:  Driver_ID is " & CStr(m_cnr.Driver_ID))
        ' A failed drivers lookup leaves the ID at 0; the service then shuts down like a missing row.
        ' Stand-alone mode opens no database, keeps the ID 0 and reads its controllers from the ini.
        If (m_cnr.Driver_ID = 0) And m_cnr.StandAlone_Mode = 0 Then
            m_cnr.Add_List("ERROR:  Driver ID is 0, could not find Computername:  " & OS.ComputerName & " in drivers table.")
            m_cnr.Shutdown()
            End
        End If
        If OS.Display_MCS Then
            m_cnr.Add_List("Driver_ID:  " & CStr(m_cnr.Driver_ID))
        End If
        m_cnr.Add_List("DLL Ver:  " & m_cnr.dll_ver)
        m_cnr.Add_List("Remotepath:  " & m_cnr.RemotePath)
        m_cnr.Add_List("Localpath:  " & m_cnr.LocalPath)
        m_cnr.Add_List("Driver_ID:  " & CStr(m_cnr.Driver_ID))
        m_cnr.Add_List("ComputerName:  " & OS.ComputerName)
        m_cnr.Add_List("Debug_Mode:  " & CStr(m_cnr.Debug_Mode))
        m_cnr.Add_List("Host Name:  " & host)
        m_cnr.Add_List("IP Address:  " & m_cnr.IP_Address)

        OS.Verify_License()
        '------------------------------------------------------------------------------------------------------------------------------------------------------------

        ' inputs
        m_cnr.Add_Event_Type("OO006", "Accessed", 103)
        m_cnr.Add_Event_Type("OO009", "Double Locked", 103)
        m_cnr.Add_Event_Type("OO012", "Locked Down", 103)
        m_cnr.Add_Event_Type("OO013", "Locked Open", 103)
        m_cnr.Add_Event_Type("RI010", "Reader Mode:  Blocked", 103)
        m_cnr.Max_Regions = Val("0" & OS.IS2_Lib.ReadSys2("OS", "Max_Regions"))
        If m_cnr.Max_Regions = 0 Then
            m_cnr.Max_Regions = 20
        End If
        ' Indexed directly by region_id, so valid slots run from 0 to Max_Regions + 1.
        ReDim m_cnr.RegDesc(m_cnr.Max_Regions + 1)
        If m_cnr.StandAlone_Mode = 0 Then
            Dim Q_2 As ADODB.Recordset
            Q_2 = New ADODB.Recordset
            Q_2.ActiveConnection = m_cnr.DB_Hardware
            Q_2.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            Q_2.LockType = ADODB.LockTypeEnum.adLockOptimistic   ' 3
            Q_2.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            Q_2.Open(OS.TSQL("select region_id,description from region_descriptions order by region_id"))
            Do While Not Q_2.EOF
                REG_ID = Q_2.Fields("region_id").Value
                ' Rows come in region_id order, so the first id above Max_Regions ends the loop
                ' and every later row is skipped too.
                If REG_ID <= m_cnr.Max_Regions Then
                    m_cnr.RegDesc(REG_ID) = Q_2.Fields("description").Value
                    Q_2.MoveNext()
                Else
                    Exit Do
                End If
            Loop
            Q_2.Close()
        End If
        '--------------------------------------------------------------------------------------
        Event_Str = "" & m_cnr.Driver_ID
        ' Logs the HS001 startup event with the driver ID as text; a missing Log_Type reads as 0.
        m_cnr.I_logevent("0", Event_Str, "HS001", "", Val("0" & m_data.r_event_desc("HS001", "Log_Type")), "")
        m_cnr.Add_List("<<<<<<<<<<<  Initializing Variables >>>>>>>>>>>>>>>")
        m_cnr.dlindex = 0
        ' Upper bound 254 gives 255 slots per controller array; the clearing loop below must use
        ' the same range.
        ReDim m_cnr.Controller(254)
        ReDim m_cnr.Write_Status(254)
        ReDim m_cnr.PollDriver(254)
        ReDim m_cnr.Lock_Info_Flag(254, 32)
        ReDim m_cnr.timeschedule_scrn(254, 99)
        ReDim m_cnr.TimeY(254)
        ReDim m_cnr.TimeL(254)
        ReDim m_cnr.ava_ram(254) 'New not used by mux 
        ReDim m_cnr.tot_ram(254) 'New not used by mux 
        ReDim m_cnr.hw_ver(254) 'New not used by mux 
        ReDim m_cnr.sw_ver(254) 'New not used by mux 
        ReDim m_cnr.LastCardy(254) 'New not used by mux 
        ReDim m_cnr.cardy(254)
        ReDim m_cnr.Bio1Cardy(254)
        ReDim m_cnr.Bio2Cardy(254)
        ReDim OS.Macro_Done(254)
        ReDim OS.Time_Reset(254)
        ReDim OS.Elevator_Reset(254)
        ' ******************************************************************************************************
        ' * Create any necessary directories if they don't exist
        ' ******************************************************************************************************
        temp_filename = Dir(m_cnr.LocalPath, FileAttribute.Directory)
        If Len(temp_filename) = 0 Then   ' make sure at least one is found
            MkDir(m_cnr.LocalPath)
        End If

        ' create Cbuffer directory the first time ever
        temp_filename = Dir(m_cnr.LocalPath & "\CBuffer", FileAttribute.Directory)
        If Len(temp_filename) = 0 Then   ' make sure at least one is found
            MkDir(m_cnr.LocalPath & "\CBuffer")
        Else
            ' Clean up extra cbuffer files
            temp_filename = Dir(m_cnr.LocalPath & "\CBuffer\*.*", FileAttribute.Normal)
            If temp_filename <> "" Then
                ' Kill raises an error when the wildcard matches nothing, which is why Dir checks
                ' for a file first; buffered files from a previous run are discarded on every
                ' start.
                Kill(m_cnr.LocalPath & "\CBuffer\*.*")
            End If
        End If

        ' create Data directory the first time ever
        temp_filename = Dir(m_cnr.LocalPath & "\Data", FileAttribute.Directory)
        If Len(temp_filename) = 0 Then   ' make sure at least one is found
            MkDir(m_cnr.LocalPath & "\Data")
        End If

        ' create Status directory the first time ever
        temp_filename = Dir(m_cnr.LocalPath & "\Status", FileAttribute.Directory)
        If Len(temp_filename) = 0 Then   ' make sure at least one is found
            MkDir(m_cnr.LocalPath & "\Status")
        End If


        ' create Commands directory the first time ever
        ' Command files may remain if driver was shut down before they could be run.
        temp_filename = Dir(m_cnr.LocalPath & "\Commands", FileAttribute.Directory)
        If Len(temp_filename) = 0 Then
            MkDir(m_cnr.LocalPath & "\Commands")
        Else
            ' Clean up leftover command files
            temp_filename = Dir(m_cnr.LocalPath & "\Commands\*.stp", FileAttribute.Normal)
            ' A non-zero length counts as True here.
            If Len(temp_filename) Then
                ' Leftover .stp command files are deleted rather than run.
                Kill(m_cnr.LocalPath & "\Commands\*.stp")
            End If
        End If

        ' create Events directory the first time ever
        temp_filename = Dir(m_cnr.LocalPath & "\Events", FileAttribute.Directory)
        If Len(temp_filename) = 0 Then   ' make sure at least one is found
            MkDir(m_cnr.LocalPath & "\Events")
        End If
        '-------------------------------------------------------------------------------------
        If OS.Display_MCS Then
            m_cnr.Add_List("GMT=" & CStr(m_cnr.GMT))
        End If
        m_cnr.Add_List("GMT Offset:  " & CStr(m_cnr.GMT))
        m_cnr.Add_List("Zulu Time:  " & CStr(m_cnr.ZULU_Time))

        '--------------------------------------------------------------------------------------
        m_cnr.Add_List("<<<<<<<<<<<  About to Clear Arrays >>>>>>>>>>>>>>>")
        For loop_ = 0 To 254
            ' clear controller status and lock information
            m_cnr.hw_ver(loop_) = ""
            m_cnr.Write_Status(loop_) = 0
            m_cnr.Controller(loop_).Status = 0
            m_cnr.Controller(loop_).Polly = 0
            ' New String(2) {} gives three elements, indices 0 to 2; DoorVerify gets six.
            m_cnr.Controller(loop_).Lock_Name = New String(2) {}
            m_cnr.Controller(loop_).Lock_Status = New String(2) {}
            m_cnr.Controller(loop_).DoorVerify = New String(5) {}
            ' Write_Status was zeroed just above, so every controller ends with 3.
            If m_cnr.Write_Status(loop_) < 3 Then
                m_cnr.Write_Status(loop_) = 3
            End If
            ' Clear the time schedule flags
            For x = 0 To 99

                m_cnr.timeschedule_scrn(loop_, x) = 0

            Next x
        Next loop_
        ' Read in External Files
        m_cnr.i_Init("I")

        ' Started last so the runner finds the arrays, folders and settings already in place; a
        ' new Thread is a foreground thread by default, so it keeps the process alive after
        ' OnStart returns.
        Dim newProcessThread As New ThreadStart(AddressOf m_cnr.main_ProcessRunner)
        mainProcessThread = New Thread(newProcessThread)
        mainProcessThread.Start()
        ' Timer is the number of seconds since midnight.
        m_cnr.Add_List("<<<<<<<<<<<  Timer1 has Started  (" & DateAndTime.Timer & ") >>>>>>>>>>>>>>>")
        Exit Sub

err_Start_UP:
        m_cnr.errName = "err_Start_UP:  " & Err().Description
        m_cnr.show_err(m_cnr.errName)
        m_cnr.Add_List(m_cnr.errName)
        ' Resuming after the failed statement means later steps may run with values that were
        ' never set; the driver ID is checked after its lookup.
        Resume Next
    End Sub

    Public Function ResolveDllHell(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly

        Dim keyPath As String = String.Empty
        Dim currentAssembly As System.Reflection.Assembly = Nothing

        Try
            'Retrieve the assembly path from the registry for this application
            Dim localPath As String = My.Computer.Registry.LocalMachine.OpenSubKey("Software\\JALBELIX Corporation\\IS2000\\OS\\").GetValue("LocalPath")

            'Get all of the referenced assemblies from the current executing assembly
            Dim referencedAssemblies As System.Reflection.AssemblyName() = System.Reflection.Assembly.GetExecutingAssembly().GetReferencedAssemblies()

            'Find the refereced assembly that failed to load using the full name passed in for the failed assembly name.
            For Each referencedAssembly As System.Reflection.AssemblyName In referencedAssemblies
                ' A full name always contains a comma after the simple name, so the Substring
                ' below has a valid end.
                If referencedAssembly.FullName = args.Name Then

                    'build the fully qualifed path including file name for the failed assembly
                    keyPath = localPath & "\lib\" & args.Name.Substring(0, args.Name.IndexOf(",")) & ".dll"
                    Exit For
                End If
            Next
            'Attempt to load the assembly from the path defined in the registry
            If keyPath <> String.Empty Then
                currentAssembly = System.Reflection.Assembly.LoadFrom(keyPath)
            End If

        Catch ex As Exception

        End Try

        'Return the assembly that was loaded so the file can be resolved.
        Return currentAssembly

    End Function
End Class
