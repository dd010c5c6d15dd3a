' Starts a Windows service that brings up one driver instance after a delay and then hands off to
' a long-running worker thread. OnStart launches a thread that waits, calls m_cnr.Start_Main, then
' runs START_UP. START_UP reads settings from the system files, the driver ini and the
' global_settings table. It finds this computer's row in the drivers table, resets the driver's
' command, state and controller rows, and prepares the working folders and the 512 controller
' slots. Only after all of that does it start m_cnr.Main_Process on a thread kept in
' mainProcessThread. OnStop calls m_cnr.Shutdown.
Imports System.IO.Ports
Imports ADODB
Imports ISCommon
Imports IS2000_Library
Imports System.Net
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Holds the thread running m_cnr.Main_Process; it is assigned once, at the end of START_UP.
    ''' </summary>
    Dim mainProcessThread As Thread

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' The wait, Start_Main and START_UP run on a separate thread, so OnStart returns at once
        ' and none of that counts against the time the service control manager allows for startup.
        Dim startupThread As New Thread(Sub()
                                            ' 15,000 ms, so Start_Main and START_UP begin 15
                                            ' seconds after OnStart returns.
                                            Threading.Thread.Sleep(15000)
                                            Call m_cnr.Start_Main()
                                            Call START_UP()
                                        End Sub)
        startupThread.Start()
    End Sub

    Protected Overrides Sub OnStop()
        ' Only m_cnr.Shutdown is called here; mainProcessThread is not joined or referenced.
        Call m_cnr.Shutdown()

    End Sub

    ''' <summary>
    ''' Configures and registers this driver, clears its leftover state, and finally starts the
    ''' worker thread; each step reads values that earlier steps stored on m_cnr or IS2_Lib.
    ''' </summary>
    Sub START_UP()
        ' Any error is passed to show_err by the handler at the end, and Resume Next continues
        ' with the following statement, so a failed step does not stop the remaining setup.
        On Error GoTo errorhandler
        Dim N As String = ""
        Dim N1 As String = ""
        Dim R As ADODB.Recordset
        Dim s As String = ""
        Dim sp As String = ""
        Dim X As Short
        Dim y As String = ""
        Dim Y1 As String = ""
        Dim I As String = ""
        Dim a1 As String = ""
        Dim b3 As String = ""
        Dim S99 As String = ""
        Dim s1 As String = ""
        Dim u1 As String = ""
        Dim Y99 As String = ""
        Dim J As Short
        Dim Temp As String = ""
        Dim zFile As String = ""
        Dim zFolder As String = ""
        Dim zPath As String = ""
        Dim hostName As String = ""
        Dim IP_Address As String = ""
        Dim X1 As String = ""
        Dim Path As String = ""

        m_cnr.GMT = m_cnr.Get_GMT
        m_cnr.TimerCount = 0
        m_cnr.TimerEventCount = 0
        m_cnr.FileRead = False
        m_cnr.Process_Flag = False
        m_cnr.dll_ver = "1.0"


        m_cnr.RemotePath = IS2_Lib.ReadSys1("OS", "RemotePath")
        hostName = Dns.GetHostName()
        ' Takes the first address the DNS lookup returns for this host; it is stored in the
        ' drivers row below if that row has none.
        m_cnr.IP_Address = Dns.GetHostByName(hostName).AddressList(0).ToString()

        X1 = Dir$(m_cnr.RemotePath & "\", FileAttribute.Normal)
        ' End stops the whole process when Dir$ finds no normal file in the remote path.
        If X1 = "" Then End

        IS2_Lib.RemotePath = m_cnr.RemotePath
        IS2_Lib.LocalPath = IS2_Lib.ReadSys1("OS", "LocalPath")
        IS2_Lib.RandNum = IS2_Lib.lastmod


        ' Prefixing "0" lets Val turn a missing or empty setting into 0: "" becomes "0" and gives
        ' 0, while "12" becomes "012" and gives 12. The same pattern is used for every numeric
        ' read below.
        m_cnr.ZULU_Time = Val("0" & Read_Config("General", "ZULU_Time"))

        m_cnr.Utag_Counter = Val("0" & IS2_Lib.ReadSys1("OS", "UTAG"))

        ' Drops one trailing backslash, e.g. "Share\" becomes "Share", so later concatenations
        ' with "\" produce single separators.
        If Right(m_cnr.RemotePath, 1) = "\" Then m_cnr.RemotePath = Microsoft.VisualBasic.Left(m_cnr.RemotePath, Len(m_cnr.RemotePath) - 1)
        m_cnr.SitePath = IS2_Lib.ReadSys1("OS", "SitePath")

        m_cnr.Driver_Name = IS2_Lib.read_info(m_cnr.RemotePath & "\" & "hardware\" & 23000 & ".dvr", "Parameters", "Description", False)


        ComputerName = ""
        If ComputerName = "" Then
            ComputerName = Environment.MachineName.ToString
            Temp = ""
            ' A General entry keyed by the machine name overrides the name used for the drivers
            ' lookup, upper-cased. If no entry exists, the machine name stays.
            Temp = UCase(Read_Config("General", ComputerName))
            If Temp <> "" Then ComputerName = Temp
        End If


        Set_ConneX(1)

        If OS.Display_MCS = True Then Add_List(("ACP License:  ") & Features.Readers)

        ' LIKE 'ID.%' matches only addresses that begin with the driver ID followed by a dot, so
        ' driver 7 clears "7.3" but not "71.3".
        m_cnr.DB_Hardware.Execute(IS2_Lib.TSQL("Delete from controller_commands where address like '" & m_cnr.Driver_ID & ".%'"))

        ' Registers the event codes and texts this driver raises. Every call passes the same third
        ' argument, 103.
        Add_Event_Type("RI009", "Reader Mode:  Office First", 103)
        Add_Event_Type("RI010", "Reader Mode:  Blocked", 103)
        Add_Event_Type("RI011", "Reader Mode:  Emergency Lock", 103)
        Add_Event_Type("RI012", "Reader Mode:  Emergency Unlock", 103)

        Add_Event_Type("PO004", "Controller Restarting", 103)
        Add_Event_Type("PO005", "Alarm Canceled", 103)
        Add_Event_Type("OO006", "Door is Momentarily Unlocked", 103)
        Add_Event_Type("DO499", "Low Battery Warning", 103)

        Add_Event_Type("SE062", "Download Complete:  Personnel", 103)
        Add_Event_Type("SE063", "Download Failed:  Personnel", 103)
        Add_Event_Type("SE064", "Download Complete:  Time Schedules", 103)
        Add_Event_Type("SE065", "Download Failed:  Time Schedules", 103)
        Add_Event_Type("SE066", "Download Complete:  Holidays", 103)
        Add_Event_Type("SE067", "Download Failed:  Holidays", 103)
        Add_Event_Type("SE068", "Download Complete:  Access Levels", 103)
        Add_Event_Type("SE069", "Download Failed:  Access Levels", 103)
        Add_Event_Type("SE070", "Download Complete:  Fingerprints", 103)
        Add_Event_Type("SE071", "Download Failed:  Fingerprints", 103)
        Add_Event_Type("SE072", "Download Complete:  Triggers/Macros", 103)
        Add_Event_Type("SE073", "Download Failed:  Triggers/Macros", 103)
        Add_Event_Type("SE087", "Imported:  Triggers/Macros", 103)

        Add_Event_Type("RO048", "Access Denied:  Punch Interval", 103)

        Add_Event_Type("RI013", "Reader Mode:  Fingerprint Only", 103)
        Add_Event_Type("RI014", "Reader Mode:  Card and Fingerprint", 103)
        Add_Event_Type("RI015", "Reader Mode:  Card or Fingerprint", 103)

        Add_Event_Type("OO010", "Door Schedule is Disabled", 103)
        Add_Event_Type("OO011", "Door Schedule is Enabled", 103)

        m_cnr.DriverMode = Val("0" & IS2_Lib.Read_Data("global_settings", 1, "Driver_Mode"))

        m_cnr.Max_Access_Levels = Val("0" & IS2_Lib.Read_Data("global_settings", 1, "Max_Access_Levels"))
        ' A missing or zero setting falls back to 255. The result is then copied to IS2_Lib.
        If m_cnr.Max_Access_Levels = 0 Then m_cnr.Max_Access_Levels = 255


        IS2_Lib.Do_Not_Show = 1
        IS2_Lib.Ten_Digit = Val("0" & IS2_Lib.ReadSys1("OS", "10_digits"))

        IS2_Lib.Max_Access_Levels = m_cnr.Max_Access_Levels


        X1 = Dir$(m_cnr.RemotePath & "\info", FileAttribute.Directory)
        If Len(X1) = 0 Then MkDir(m_cnr.RemotePath & "\info")


        If OS.Display_MCS = True Then Add_List(("RemotePath:  ") & m_cnr.RemotePath)

        R = New ADODB.Recordset
        With R
            .ActiveConnection = m_cnr.DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Single quotes in the computer name are doubled so the name stays one SQL string
            ' literal. The driver_type filter ties the row to the same 23000 used for the ini, dvr
            ' and log file names.
            .Open(IS2_Lib.TSQL("select top 1 * from drivers where computer_name = '" & Replace(UCase(ComputerName), "'", "''") & "' and driver_type = '" & 23000 & "'"))
        End With

        m_cnr.Driver_ID = R.Fields("driver_id").Value
        ' Prefixing "" turns a DBNull field into an empty string. A blank IP_address is filled
        ' with this machine's address; in both branches status becomes 1 and the client-side
        ' optimistic recordset writes the row back with Update.
        If "" & R.Fields("IP_address").Value = "" Then
            R.Fields("IP_address").Value = m_cnr.IP_Address
            R.Fields("status").Value = 1
            R.Update()
        Else
            R.Fields("status").Value = 1
            R.Update()
        End If

        m_cnr.Controller_Description = Val("0" & R.Fields("inc_cnr_desc").Value)

        m_cnr.Middleware_Flag = Val("0" & R.Fields("tcp_listen_port").Value)

        R.Close()

        ' Runs after Middleware_Flag has been loaded from tcp_listen_port.
        m_cnr.Start_Middleware()


        m_cnr.No_Events = Val("0" & IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\23000.ini", "OS", "No_Events", False))
        m_cnr.Quiet_Start = Val("0" & IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\23000.ini", "OS", "Quiet_Start", False))
        m_cnr.Time_Restore = Val("0" & IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\23000.ini", "OS", "Time_Restore", False))


        m_cnr.Speed_Delay = Val("0" & IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\23000.ini", "OS", "Speed_Delay", False))
        m_cnr.DriverCardCount = Val("0" & IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\23000.ini", "OS", "Driver_Card_Count", False))


        ' A missing or zero Speed_Delay falls back to 500.
        If m_cnr.Speed_Delay = 0 Then m_cnr.Speed_Delay = 500

        m_cnr.Speed_Interval = Val("0" & IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\23000.ini", "OS", "Speed_Interval", False))

        m_cnr.No_Card_Update = Val("0" & IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\23000.ini", "OS", "No_Card_Update", False))
        ' Per-driver working folder, e.g. Driver_ID 7 gives RemotePath & "\Drivers\7"; all later
        ' subfolders sit under it.
        m_cnr.LocalPath = m_cnr.RemotePath & "\Drivers\" & m_cnr.Driver_ID

        ' Repeats the earlier delete now that Driver_ID has been read from the drivers row.
        m_cnr.DB_Hardware.Execute(IS2_Lib.TSQL("Delete from controller_commands where address like '" & m_cnr.Driver_ID & ".%'"))
        ' Stores the version as Major.Minor.Revision; the Build part is not included.
        m_cnr.DB_Hardware.Execute(IS2_Lib.TSQL("update Drivers set Version = '" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & "' where driver_id=" & m_cnr.Driver_ID))

        m_cnr.DB_Hardware.Execute(IS2_Lib.TSQL("update [states] set [State] = 0 where address like '" & m_cnr.Driver_ID & ".%' and address not like '" & m_cnr.Driver_ID & ".%.%.%'"))
        m_cnr.DB_Hardware.Execute(IS2_Lib.TSQL("update [controllers] set cstatus=0 where address like '" & m_cnr.Driver_ID & ".%'"))

        m_cnr.NoTimeScheduleCMD = Val("0" & IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\" & m_cnr.Driver_ID & "\Data\driver.dat", "OS", "NoTimeScheduleCMD", False))

        Call m_cnr.err_Log(Now & ":  Driver Started")

        ' Deletes this driver's previous log file if one exists.
        If Dir(m_cnr.RemotePath & "\Drivers\" & 23000 & "-" & m_cnr.Driver_ID & ".log") <> "" Then Kill(m_cnr.RemotePath & "\Drivers\" & 23000 & "-" & m_cnr.Driver_ID & ".log")

        ' A zero ID is only logged; startup carries on.
        If m_cnr.Driver_ID = 0 Then
            m_cnr.Log_Error_Events("ERROR:  Driver ID is 0, could not find Computername:  " & ComputerName & " in drivers table.")
        End If


        If OS.Display_MCS = True Then Add_List(("Driver_ID:  ") & m_cnr.Driver_ID)

        m_cnr.Debug_Mode = Val("0" & OS.Read_Config("General", "Debug_Mode"))

        m_cnr.Log_Error_Events("DLL Ver:  " & m_cnr.dll_ver)
        m_cnr.Log_Error_Events("Remotepath:  " & m_cnr.RemotePath)
        m_cnr.Log_Error_Events("Localpath:  " & m_cnr.LocalPath)
        m_cnr.Log_Error_Events("Driver_ID:  " & m_cnr.Driver_ID)
        m_cnr.Log_Error_Events("ComputerName:  " & ComputerName)
        m_cnr.Log_Error_Events("Debug_Mode:  " & m_cnr.Debug_Mode)
        m_cnr.Log_Error_Events("Host Name:  " & hostName)
        m_cnr.Log_Error_Events("IP Address:  " & m_cnr.IP_Address)


        Verify_License()

        m_cnr.Refresh_RegDesc()


        ' Logs HS001 for this driver, with the log type read from that event's description record.
        m_cnr.F_logevent(0, m_cnr.Driver_ID, "HS001", "", Val("0" & r_event_desc("HS001", "Log_Type")))

        ' ReDim with 511 gives 512 entries, indexes 0 to 511, matching the initialisation loop
        ' below.
        ReDim m_cnr.Controller(511)
        ReDim m_cnr.Write_Status(511)

        X1 = Dir$(m_cnr.LocalPath, FileAttribute.Directory)
        If Len(X1) = 0 Then MkDir(m_cnr.LocalPath)

        X1 = Dir$(m_cnr.LocalPath & "\CBuffer", FileAttribute.Directory)
        ' An existing CBuffer folder has all its files deleted; a missing one is created.
        If Len(X1) = 0 Then
            MkDir(m_cnr.LocalPath & "\CBuffer")
        Else
            X1 = Dir$(m_cnr.LocalPath & "\CBuffer" & "\*.*", FileAttribute.Normal)
            If X1 <> "" Then Kill(m_cnr.LocalPath & "\CBuffer" & "\*.*")
        End If

        X1 = Dir$(m_cnr.LocalPath & "\Data", FileAttribute.Directory)
        If Len(X1) = 0 Then MkDir(m_cnr.LocalPath & "\Data")


        X1 = Dir$(m_cnr.LocalPath & "\Status", FileAttribute.Directory)
        If Len(X1) = 0 Then MkDir(m_cnr.LocalPath & "\Status")

        X1 = Dir$(m_cnr.LocalPath & "\Commands", FileAttribute.Directory)
        If Len(X1) = 0 Then
            MkDir(m_cnr.LocalPath & "\Commands")
        Else
            ' Only *.stp files are cleared from an existing Commands folder.
            X1 = Dir$(m_cnr.LocalPath & "\Commands" & "\*.stp", FileAttribute.Normal)
            If Len(X1) <> 0 Then Kill(m_cnr.LocalPath & "\Commands" & "\*.stp")

        End If


        X1 = Dir$(m_cnr.LocalPath & "\Events", FileAttribute.Directory)
        If Len(X1) = 0 Then MkDir(m_cnr.LocalPath & "\Events")

        If OS.Display_MCS = True Then Add_List(("GMT=") & m_cnr.GMT)
        m_cnr.Log_Error_Events("GMT Offset:  " & m_cnr.GMT)
        m_cnr.Log_Error_Events("Zulu Time:  " & m_cnr.ZULU_Time)


        ' Sized with 512, so hAdr has 513 entries.
        ReDim m_cnr.hAdr(512)

        For J = 0 To 511
            m_cnr.Write_Status(J) = 0
            m_cnr.Controller(J).EventTime = "2013-01-01 00:00:00"
            m_cnr.Controller(J).Retry = 0
            m_cnr.Controller(J).Status = 0
            m_cnr.Controller(J).Polly = 0
            m_cnr.Controller(J).Num_Users = -1
            m_cnr.Controller(J).Cardstr = ""
            m_cnr.Controller(J).Paramstr = ""
            m_cnr.Controller(J).FixAlarmState = 0
            m_cnr.Controller(J).ErrorFlag = False
            ' A 100-character string of "0".
            m_cnr.Controller(J).Time_Schedules = StrDup(100, "0")
            m_cnr.Controller(J).Baud_Rate = 0
            m_cnr.Controller(J).Physical_Address = 0
            m_cnr.Controller(J).Port = 0
            m_cnr.Controller(J).Connection_Type = 0

            ' Each per-controller array gets 6 entries, indexes 0 to 5. The inner loop sets only 0
            ' to 4, and DoorVerify and DoorTime are not set here.
            ReDim m_cnr.Controller(J).Inputs(5)
            ReDim m_cnr.Controller(J).Outputs(5)
            ReDim m_cnr.Controller(J).OutMom(5)
            ReDim m_cnr.Controller(J).Doors(5)
            ReDim m_cnr.Controller(J).Sensors(5)
            ReDim m_cnr.Controller(J).DoorVerify(5)
            ReDim m_cnr.Controller(J).DoorTime(5)
            ReDim m_cnr.Controller(J).InOut(5)

            For X = 0 To 4
                m_cnr.Controller(J).Inputs(X) = 9
                m_cnr.Controller(J).Outputs(X) = 9
                m_cnr.Controller(J).OutMom(X) = 0
                m_cnr.Controller(J).Doors(X) = 9
                m_cnr.Controller(J).Sensors(X) = 0
                m_cnr.Controller(J).InOut(X) = 0
            Next

            ' Every controller gets its own list instance, so no command buffer is shared between
            ' slots.
            m_cnr.Controller(J).CommandBuffer = New List(Of String)


            m_cnr.Controller(J).pHistory = False
            m_cnr.Controller(J).QUE = False


            ' Write_Status was set to 0 at the top of the loop, so each entry ends at 3.
            If m_cnr.Write_Status(J) < 3 Then m_cnr.Write_Status(J) = 3

        Next

        m_cnr.i_Init("I")

        ' Main_Process starts only after the controller tables are sized and filled and i_Init has
        ' run.
        Dim mainProcessTheadDelegate As ThreadStart = New ThreadStart(AddressOf m_cnr.Main_Process)
        mainProcessThread = New Thread(mainProcessTheadDelegate)
        mainProcessThread.Start()

        Exit Sub

errorhandler:
        ' errName is not declared in this method; it is set before the message is built for
        ' show_err.
        errName = "err_Start_UP"
        Call m_cnr.show_err(errName & ":  " & Err.Description)
        Resume Next


    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' ServiceBase.Run blocks until the service stops. MTAThread sets the apartment of that main
    ''' thread.
    ''' </summary>
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase = New System.ServiceProcess.ServiceBase() {New Service1}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.CanShutdown = True
        Me.ServiceName = "Service1"
    End Sub
End Class
