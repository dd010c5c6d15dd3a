Imports System.ServiceProcess

''' <summary>
''' The Bosch panel driver as a Windows service: OnStart connects the panels of this computer's
''' 11000 driver and runs the command loop; OnStop shuts the driver down.
''' </summary>
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Holds the worker thread that runs m_cnr.main_ProcessRunner; START_UP creates and starts it
    ''' only after every other startup step has run.
    ''' </summary>
    Private mainProcessThread As System.Threading.Thread

    Public Sub New()
        MyBase.New()
        Me.ServiceName = "BoschService"
    End Sub

    ''' <summary>
    ''' The service control manager receives a single Service1 instance and from then on calls
    ''' OnStart and OnStop on it.
    ''' </summary>
    <MTAThread()>
    Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New Service1})
    End Sub

    ''' <summary>
    ''' Start_Main runs before START_UP, so anything it prepares in m_cnr is in place before the
    ''' settings, database and folder steps.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        m_cnr.Start_Main()
        START_UP()
    End Sub

    Protected Overrides Sub OnStop()
        m_cnr.Shutdown()
    End Sub

    ''' <summary>
    ''' The order of steps matters. Read_Config builds its file path from RemotePath and Driver_Num,
    ''' so RemotePath is read first. Driver_ID must be known before LocalPath, because the folders
    ''' and status files hang off LocalPath. The arrays are sized before the controllers are reset
    ''' and before i_Init and the worker thread use them.
    ''' </summary>
    Sub START_UP()
        ' A failing step is reported and skipped, so startup goes on with the next one.
        On Error GoTo Err_Start_UP
        Dim counter As String
        Dim cntrl_index As Short

        m_cnr.GMT = m_cnr.Get_GMT
        m_cnr.TimerCount = 0
        m_cnr.FileRead = False
        m_cnr.dll_ver = "1.0"
        m_cnr.RemotePath = OS.IS2_Lib.ReadSys2("OS", "RemotePath")
        ' A trailing backslash is cut so that later joins such as RemotePath & "\Drivers\" do not
        ' produce a doubled separator.
        If Right(m_cnr.RemotePath, 1) = "\" Then m_cnr.RemotePath = Left(m_cnr.RemotePath, Len(m_cnr.RemotePath) - 1)
        OS.IS2_Lib.RemotePath = m_cnr.RemotePath
        OS.IS2_Lib.LocalPath = OS.IS2_Lib.ReadSys2("OS", "LocalPath")

        ' Val("0" & ...) turns a missing or empty setting into 0, so an absent StandAlone key
        ' means networked mode.
        m_cnr.StandAlone_Mode = Val("0" & OS.Read_Config("General", "StandAlone"))
        m_cnr.ZULU_Time = Val("0" & OS.Read_Config("General", "ZULU_Time"))
        If m_cnr.StandAlone_Mode = 0 Then
            m_cnr.Driver_Name = OS.IS2_Lib.read_info(m_cnr.RemotePath & "\hardware\" & m_cnr.Driver_Num & ".dvr", "Parameters", "Description")
        Else
            m_cnr.Driver_Name = "Bosch Driver"
        End If

        ' A settings entry keyed by the machine name can replace the machine name.
        OS.ComputerName = System.Environment.MachineName
        If OS.Read_Config("General", OS.ComputerName) <> "" Then OS.ComputerName = UCase(OS.Read_Config("General", OS.ComputerName))

        ' Set_ConneX(1) is called before DB_Hardware is first used below.
        m_cnr.Set_ConneX(1)

        If m_cnr.StandAlone_Mode = 0 Then
            Dim rs As New ADODB.Recordset
            rs.ActiveConnection = m_cnr.DB_Hardware
            rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The row is matched on the upper-cased machine name, with quotes doubled, and on the
            ' driver type; only the first returned row's driver_id is read.
            rs.Open(OS.IS2_Lib.TSQL("select driver_id from drivers where computer_name = '" & Replace(UCase(OS.ComputerName), "'", "''") & "' and driver_type = '" & m_cnr.Driver_Num & "'"))
            m_cnr.Driver_ID = rs.Fields("driver_id").Value
            rs.Close()
        Else
            m_cnr.Driver_ID = Val("0" & OS.Read_Config("General", "Driver_ID"))
        End If
        m_cnr.LocalPath = m_cnr.RemotePath & "\Drivers\" & m_cnr.Driver_ID
        m_cnr.Debug_Mode = Val("0" & OS.Read_Config("General", "Debug_Mode"))
        m_cnr.Add_List("Driver_ID:  " & m_cnr.Driver_ID & "  ComputerName:  " & OS.ComputerName)

        OS.Verify_License()
        m_cnr.Refresh_RegDesc()

        ' Each per-controller array is sized 0 to 254, so the controller number can be used
        ' directly as the index.
        ReDim m_cnr.Controller(254)
        ReDim m_cnr.Write_Status(254)
        ReDim m_cnr.PollDriver(254)
        ReDim m_cnr.hw_ver(254)
        ReDim OS.Macro_Done(254)
        ReDim OS.Time_Reset(254)
        ReDim OS.Elevator_Reset(254)

        ' The empty first entry creates LocalPath itself, so the subfolders can then be made
        ' beneath it.
        For Each counter In New String() {"", "\CBuffer", "\Data", "\Status", "\Commands", "\Events"}
            If Len(Dir(m_cnr.LocalPath & counter, FileAttribute.Directory)) = 0 Then MkDir(m_cnr.LocalPath & counter)
        Next
        ' Leftover CBuffer files and pending .stp files are deleted, so Exec_CMDs does not pick up
        ' work left from a previous run.
        If Dir(m_cnr.LocalPath & "\CBuffer\*.*", FileAttribute.Normal) <> "" Then Kill(m_cnr.LocalPath & "\CBuffer\*.*")
        If Dir(m_cnr.LocalPath & "\Commands\*.stp", FileAttribute.Normal) <> "" Then Kill(m_cnr.LocalPath & "\Commands\*.stp")

        For cntrl_index = 0 To 254
            m_cnr.hw_ver(cntrl_index) = ""
            m_cnr.Controller(cntrl_index).Status = 0
        Next

        If m_cnr.StandAlone_Mode = 0 Then
            ' In networked mode startup is logged as event HS001 using that event's own log type,
            ' and the driver row is set to status 1.
            m_cnr.I_logevent("0", CStr(m_cnr.Driver_ID), "HS001", "", Val("0" & m_data.r_event_desc("HS001", "Log_Type")), "")
            m_cnr.DB_Hardware.Execute(OS.IS2_Lib.TSQL("update [drivers] set status=1 where driver_id =" & m_cnr.Driver_ID))
        End If

        m_cnr.i_Init("I")

        mainProcessThread = New System.Threading.Thread(AddressOf m_cnr.main_ProcessRunner)
        ' As a background thread it does not keep the process alive once the service stops.
        mainProcessThread.IsBackground = True
        mainProcessThread.Start()
        Exit Sub

Err_Start_UP:
        m_cnr.show_err("START_UP:  " & Err.Description)
        Resume Next
    End Sub
End Class
