' Loads driver settings at startup, replays queued event files, and turns device messages into
' stored temperatures and alarm events. Start_Main reads settings through a COM library object
' into module fields, then starts the device manager and sends its messages to HandleISEvent.
' HandleISEvent splits each result on '|', marks controllers online or offline, and for SE015
' readings stores temperatures per sub-controller, writes a status line and logs an event when the
' value passes the device's shunt_time. Transmitter-2 resistances become temperatures through the
' gRes/gTemp tables that Read_Temp loads from a tab-separated file, so those tables must be filled
' for that lookup to find entries.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32
Imports IS2000Common
Imports System.Math
Imports InovonicsInterface


Partial Module DriverModule

    Public Structure Driver_Com
        Dim Connection_Type As Int16
        Dim Password As String
        Dim baud_rate As String
    End Structure

    Public Structure DbConnectionInfo
        Dim Provider As String
        Dim StrCnn As String
        Dim Cnn_Access As String
        Dim Cnn_Hardware As String
        Dim Cnn_Alarms As String
        Dim Cnn_Events As String
    End Structure
    Public Structure Controller_Type
        Dim IP As String
        Dim Info As String
        Dim Serial_Num As String
        ''' <summary>
        ''' Holds the last SE015 message timestamp as formatted text, not as a date value.
        ''' </summary>
        Dim [DateTime] As String
        Dim Status As Short
        Dim StatusTimer As Double
        Dim Counter As Short
        Dim SCP_Que As Integer
        Dim Model As String
        Dim Polly As Short
        Dim LockCount As Short
        Dim AuxInCount As Short
        Dim AuxOutCount As Short
        Dim Doors As String
        Dim Inputs As String
        Dim Outputs As String
        Dim Sensors As String
        Dim DoorVerify As String
        Dim DoorTime As String
        ''' <summary>
        ''' Indexed by sub-controller address; HandleISEvent writes readings here, so the array must
        ''' be allocated large enough before SE015 messages arrive or the store fails.
        ''' </summary>
        Dim Temp1 As String()
        Dim Temp2 As String()
        ''' <summary>
        ''' Seconds since midnight of the last transmitter-1 reading marked for saving;
        ''' HandleISEvent compares it with the current time so saves happen at most once per 120
        ''' seconds.
        ''' </summary>
        Dim Time1 As Double
        ''' <summary>
        ''' Same as Time1, for transmitter-2 readings stored in Temp2.
        ''' </summary>
        Dim Time2 As Double
        Dim Lock_Status As String()
        Dim Num_Users As String
        Dim Firmware_Version As String
    End Structure
    Public Structure Uni_Comm
        Dim EOM As String
        Dim SOM As String
        Dim CKM As String
    End Structure
    ''' <summary>
    ''' The values equal the predefined Windows registry root handles, so a member can be passed
    ''' where a raw root key handle is expected.
    ''' </summary>
    Public Enum T_KeyClasses As Integer
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_CONFIG = &H80000005
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
    End Enum

    ''' <summary>
    ''' The error handler reports and resumes at the next statement, so a failing settings read
    ''' leaves that field unchanged and startup carries on.
    ''' </summary>
    Sub Start_Main()
        On Error GoTo err_Main

        Dim Data As String = ""
        Dim xErr_File As String = ""

        SystemBridge.IS2_Lib = CreateObject("IS2000_Library.LibFunctions")
        SystemBridge.IS2_Lib.init()
        Data = CStr(SystemBridge.IS2_Lib.ReadSys1("OS", "LocalPath"))

        ' Prefixing "0" makes Val return 0 for a missing or blank setting: "" becomes "0" giving
        ' 0, while "1" becomes "01" giving 1.
        SQL_Server = CShort(Val("0" & SystemBridge.IS2_Lib.ReadSys1("OS", "SQL_Server")))
        SQL_AppRole = CInt(Val("0" & SystemBridge.IS2_Lib.ReadSys1("OS", "SQL_AppRole")))
        DB_AppName = SystemBridge.IS2_Lib.ReadSys1("OS", "Database_AppName")
        DB_AppPassword = SystemBridge.IS2_Lib.xKeyShow(SystemBridge.IS2_Lib.ReadSys1("OS", "Database_AppPassword"), "KEY_PLACEHOLDER")

        ' A non-zero SQL_Server value selects user credentials read from settings; zero blanks
        ' both.
        If SQL_Server Then
            DB_UserName = SystemBridge.IS2_Lib.ReadSys1("OS", "Database_UserName")
            DB_Password = SystemBridge.IS2_Lib.ReadSys1("OS", "Database_Passwordn")
            DB_Password = SystemBridge.IS2_Lib.xKeyShow(DB_Password, "KEY_PLACEHOLDER")
        Else
            DB_UserName = ""
            DB_Password = ""
        End If
        ' Passes the same server-type flag to the library object so both sides use one setting.
        SystemBridge.IS2_Lib.SQL_Server = SQL_Server
        DB_Timeout = CInt(Val("0" & SystemBridge.IS2_Lib.ReadSys1("OS", "Database_Timeout")))
        UK_Date = CShort(Val("0" & SystemBridge.IS2_Lib.ReadSys1("OS", "UK_Date")))

        ' After the manager starts, every message it raises through EventAvailable is handled by
        ' HandleISEvent.
        InovonicsManager.Instance.Start()
        AddHandler InovonicsManager.Instance.EventAvailable, AddressOf HandleISEvent

        Exit Sub
err_Main:
        errName = "err_Main"
        show_err("Start_Main:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Process_Flag keeps a second call from working while one is active, and standalone mode skips
    ''' the replay entirely; .alm files are handled before .evt files.
    ''' </summary>
    Sub Process_Evt_Files()
        On Error GoTo err_Process_Evt_Files
        Dim Data As String = ""
        Dim xErr_File As String = ""
        Dim cnt As Short

        Dim EVT_Data(5) As String

        If Process_Flag = False Then
            Process_Flag = True
            If StandAlone_Mode = False Then
                xErr_File = Dir$(LocalPath & "\Events\*.alm")


                If Len(xErr_File) > 0 Then
                    Do While Len(xErr_File) > 0
                        For cnt = 0 To 5
                            ' Clearing first means that if the read fails, the error handler
                            ' resumes and the slot stays blank instead of keeping the previous
                            ' file's value.
                            EVT_Data(cnt) = ""
                            EVT_Data(cnt) = SystemBridge.IS2_Lib.read_info(LocalPath & "\Events\" & xErr_File, "OS", CStr(cnt) & "")
                        Next cnt
                        ' Field 4 is passed as a number; blank or non-numeric text gives 0.
                        I_logevent(EVT_Data(0), EVT_Data(1), EVT_Data(2), EVT_Data(3), Val("0" & EVT_Data(4)), EVT_Data(5))
                        ' The file is deleted only when logging reported no data error, so a
                        ' failed file stays in the folder and is retried on the next call.
                        If Not SystemBridge.Data_Error Then
                            Kill(LocalPath & "\Events\" & xErr_File)
                        End If
                        ' Dir$ with no argument continues the listing started by the pattern call
                        ' above.
                        xErr_File = Dir$()
                    Loop
                End If
                xErr_File = Dir$(LocalPath & "\Events\*.evt")
                If Len(xErr_File) > 0 Then
                    Do While Len(xErr_File) > 0
                        For cnt = 0 To 5
                            EVT_Data(cnt) = ""
                            EVT_Data(cnt) = SystemBridge.IS2_Lib.read_info(LocalPath & "\Events\" & xErr_File, "OS", CStr(cnt) & "")
                        Next cnt
                        I_logevent(EVT_Data(0), EVT_Data(1), EVT_Data(2), EVT_Data(3), Val("0" & EVT_Data(4)), EVT_Data(5))
                        If Not SystemBridge.Data_Error Then
                            Kill(LocalPath & "\Events\" & xErr_File)
                        End If
                        xErr_File = Dir$()
                    Loop
                End If
            End If
            Process_Flag = False
        End If

        Exit Sub

err_Process_Evt_Files:
        errName = "err_Process_Evt_Files"
        show_err("Process_Evt_Files:  " & Err.Description)
        Resume Next
    End Sub

    Sub Request_IO(ByVal cc As UInteger)
        On Error GoTo err_request_io
        Exit Sub
err_request_io:
        errName = "err_request_io"
        show_err("Request_IO:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Nothing is written unless Debug_Mode is above 0; errors.log under LocalPath is appended to,
    ''' or created when Dir$ finds no such file.
    ''' </summary>
    Sub err_Log(ByVal msg As String)
        Dim File_Num As Int16
        Dim d_time As String

        If Debug_Mode > 0 Then
            GmtOffset = Get_GMT()
            File_Num = FreeFile()
            If Len(Dir$(LocalPath & "\errors.log")) > 0 Then
                FileOpen(CInt(File_Num), LocalPath & "\errors.log", OpenMode.Append)
            Else
                FileOpen(CInt(File_Num), LocalPath & "\errors.log", OpenMode.Output)
            End If


            If ZULU_Time = 0 Then
                d_time = CStr(Now)
            Else
                ' With ZULU_Time set, GmtOffset seconds are subtracted from local time; for
                ' example GmtOffset = -18000 moves the stamp five hours later.
                d_time = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString
            End If


            PrintLine(File_Num, d_time & ":  " & msg)
            FileClose(File_Num)
        End If
    End Sub
    ''' <summary>
    ''' Shows a message box only when Display_MCS is True and returns the button chosen; otherwise
    ''' no box appears and 0 is returned, which matches no MsgBoxResult value.
    ''' </summary>
    Public Function MBOX(ByVal p As String, Optional ByVal b As Int16 = MsgBoxStyle.OkOnly, Optional ByVal t As String = "", Optional ByVal h As String = "", Optional ByVal c As Int16 = Nothing) As Int16

        Dim temp As Int16
        Dim xmsg As String = ""
        temp = 0
        If SystemBridge.Display_MCS = True Then
            temp = CInt(MsgBox(p, b, t))
        End If
        Return temp


    End Function
    ''' <summary>
    ''' Returns the shunt_time of the device with this address, or 0 when no row matches;
    ''' HandleISEvent uses it as the alarm threshold. Quotes in the address are doubled so they stay
    ''' inside the SQL literal.
    ''' </summary>
    Public Function Ret_Temp(ByVal adr As String) As Int32
        Dim rs As New ADODB.Recordset
        With rs
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .Open(SystemBridge.IS2_Lib.tsql("select shunt_time,address from devices where address = '" & Replace(adr, "'", "''") & "'"))
        End With
        If rs.EOF = False Then
            ' A blank shunt_time also yields 0 through the "0" prefix.
            Ret_Temp = Val("0" & rs.Fields("shunt_time").Value)
        Else
            Ret_Temp = 0
        End If
        rs.Close()
    End Function
    ''' <summary>
    ''' Runs under On Error Resume Next, so a failing step is skipped and processing continues with
    ''' the next statement. For SE015 results, part 1 is a timestamp, part 2 the serial number, part
    ''' 4 a zero-based transmitter number and part 5 the reading.
    ''' </summary>
    Private Sub HandleISEvent(ByVal sender As Object, ByVal msg As ISMessageArgs)
        On Error Resume Next
        Dim alarm As ISMessage = msg.message

        Dim ControllerAddress As UInteger
        Dim SubControllerAddress As UInteger
        Dim SubControllerSerialNumber As String
        Dim TransmitterIndex As UInteger
        Dim strTempParts() As String

        Dim Timeset As ADODB.Recordset


        For Each sResult In alarm.results.Values
            Dim Save_Temp As Boolean = True

            strTempParts = sResult.Split("|")
            ControllerAddress = alarm.ControllerID

            Select Case strTempParts(0)
                Case "PO001"
                    Go_Online(ControllerAddress)
                Case "PO003"
                    Go_Offline(ControllerAddress)
                Case "SE015"
                    Controller(ControllerAddress).Serial_Num = strTempParts(2)
                    Timeset = New ADODB.Recordset
                    With Timeset
                        .ActiveConnection = DB_Hardware
                        .CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                        .LockType = ADODB.LockTypeEnum.adLockOptimistic
                        .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                        ' The serial number finds a sub_controllers row giving the sub-controller
                        ' address and description; with no row both fall back to 0 and blank.
                        .Open(SystemBridge.IS2_Lib.tsql("select sub_controller_address,serial_number,description from sub_controllers where serial_number = '" & Replace(Controller(ControllerAddress).Serial_Num, "'", "''") & "'"))
                    End With
                    gbl_errnum = 0
                    If Timeset.EOF = False Then
                        SubControllerAddress = Val("0" & Timeset.Fields("sub_controller_address").Value)
                        SubControllerSerialNumber = "" & Timeset.Fields("description").Value
                    Else
                        SubControllerAddress = 0
                        SubControllerSerialNumber = ""
                    End If
                    Timeset.Close()
                    ' Part 4 is zero-based, so "0" gives transmitter 1 and "1" gives transmitter
                    ' 2.
                    TransmitterIndex = CUInt(CDbl(strTempParts(4)) + 1)
                    Select Case TransmitterIndex
                        ' Transmitter-1 readings are stored exactly as received, without
                        ' conversion.
                        Case 1
                            Controller(ControllerAddress).Temp1(SubControllerAddress) = strTempParts(5) & ""
                            ' A reading is marked for saving only if more than 120 seconds of the
                            ' day separate it from the last marked one; last 3600 and now 3700
                            ' gives 100, so no save. Across midnight the difference is large, so
                            ' the first reading after it saves.
                            If Abs(Controller(ControllerAddress).Time1 - Now.TimeOfDay.TotalSeconds) > 120 Then
                                Controller(ControllerAddress).Time1 = Now.TimeOfDay.TotalSeconds
                                Save_Temp = True
                            Else
                                Save_Temp = False
                            End If
                        Case 2
                            ' Transmitter 2 sends a resistance: Ret_cTemp maps it through the
                            ' tables and the result, treated as Celsius, becomes Fahrenheit, so 20
                            ' becomes 68. "Infinity" is kept as text.
                            Select Case strTempParts(5)
                                Case "Infinity"
                                Case Else
                                    strTempParts(5) = Ret_cTemp(CDbl(strTempParts(5)))
                                    strTempParts(5) = GetFahrenheitForCelsius(CDbl(strTempParts(5)))
                            End Select
                            If Abs(Controller(ControllerAddress).Time2 - Now.TimeOfDay.TotalSeconds) > 120 Then
                                Controller(ControllerAddress).Time2 = Now.TimeOfDay.TotalSeconds
                                Save_Temp = True
                            Else
                                Save_Temp = False
                            End If
                            Controller(ControllerAddress).Temp2(SubControllerAddress) = Trim(strTempParts(5) & "")
                        ' Any other transmitter number is always marked for saving and stored in
                        ' Temp1.
                        Case Else
                            Save_Temp = True
                            Controller(ControllerAddress).Temp1(SubControllerAddress) = Trim(strTempParts(5) & "")
                    End Select
                    ' The status entry is keyed by sub-controller address and reads
                    ' 1;address;serial;description;Temp1, then four spaces and Temp2.
                    Write_Info("Status_Drivers", SubControllerAddress & "", "1;" & SubControllerAddress & ";" & Controller(ControllerAddress).Serial_Num & ";" & SubControllerSerialNumber & ";" & Controller(ControllerAddress).Temp1(SubControllerAddress) & "    " & Controller(ControllerAddress).Temp2(SubControllerAddress), "\Status\Driver")
                    Controller(ControllerAddress).DateTime = Format(DateTime.Parse(strTempParts(1)), "ddd MMM dd, yyyy   hh:mm:ss tt")
                    ' The recordset is reopened with the options set above; the address
                    ' Driver_ID.controller.subcontroller.I plus transmitter number must match an
                    ' enabled device row for any event to be logged.
                    Timeset.Open(SystemBridge.IS2_Lib.tsql("select address from devices where address = '" & Driver_ID & "." & ControllerAddress & "." & SubControllerAddress & ".I" & TransmitterIndex & "' and enabled = 1"))
                    If Timeset.EOF = False Then
                        'if the temp was above the top of the alarmed range
                        If Val("0" & strTempParts(5)) > Ret_Temp(Driver_ID & "." & ControllerAddress & "." & SubControllerAddress & ".I" & TransmitterIndex) Or _
                            strTempParts(5) = "Infinity" Then
                            ' The threshold is that device's shunt_time; with threshold 80, a
                            ' reading of "85" logs an SE015 event carrying "85", but only if the
                            ' 120-second check marked it for saving. Text Val cannot read counts
                            ' as 0.
                            If Save_Temp = True Then
                                F_logevent("0", Driver_ID & "." & ControllerAddress & "." & SubControllerAddress & ".I" & TransmitterIndex, "SE015", strTempParts(5), "")
                            End If
                        End If
                    End If
                    Timeset.Close()
            End Select
        Next
        ' Process2 runs once after every result of the message has been handled.
        Process2()
    End Sub

    Public Function GetCelsiusForFahrenheit(ByVal fahrenheit As Double) As Double
        ' For example, 212 gives 100.
        Return 5 / 9 * (fahrenheit - 32)
    End Function

    Public Function GetFahrenheitForCelsius(ByVal celsius As Double) As Double
        ' For example, 100 gives 212.
        Return 9 / 5 * celsius + 32
    End Function

    ''' <summary>
    ''' Entries 0 to 140 are scanned for the first resistance below r, and the temperature of the
    ''' entry before it is returned. For example, with gRes(3)=1200, gRes(4)=1100 and r=1150, the
    ''' result is gTemp(3). If gRes(0) is already below r, gTemp(0) is returned. If no entry is
    ''' below r, the result is "".
    ''' </summary>
    Public Function Ret_cTemp(ByVal r As Double) As String
        Dim i As Integer
        Ret_cTemp = ""
        For i = 0 To 140
            If r > gRes(i) Then
                Ret_cTemp = gTemp(Max(i - 1, 0))
                Exit For
            End If
        Next i
    End Function

    ''' <summary>
    ''' Fills gTemp and gRes from Drivers\27000.dll under LocalPath, one entry per line starting at
    ''' index 0: column 0 is the temperature text and column 1 the resistance, blank giving 0. When
    ''' the file is absent, the tables are left unchanged.
    ''' </summary>
    Public Sub Read_Temp()
        Dim i As Integer
        Dim A() As String
        Dim B As String
        Dim sr As StreamReader = Nothing
        Dim xfile As String = CStr(SystemBridge.IS2_Lib.LocalPath & "\Drivers\27000.dll")
        If File.Exists(xfile) Then
            sr = New StreamReader(xfile)
            ' Using closes the reader when the loop ends, including when a line without a tab
            ' makes A(1) throw.
            Using sr
            i = 0
            Do While sr.Peek() <> -1
                B = sr.ReadLine()
                A = Split(B, vbTab)
                gTemp(i) = A(0)
                gRes(i) = Val("0" & A(1))
                i += 1
            Loop
            End Using
        Else
        End If
    End Sub


End Module
