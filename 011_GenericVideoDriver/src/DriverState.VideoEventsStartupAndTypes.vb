' Part of a video driver module that turns result messages from the video interface into logged
' events and per-controller state, and starts the driver from saved system settings. The module
' also replays queued event files, maps lock numbers to controller and lock positions, writes a
' debug error log and shows optional message boxes. Start_Main must run first, because it calls
' IS2_Lib.init, loads LocalPath and the database settings, and only then starts the video manager.
' After that, HandleVideoEvent updates the shared Controller array that the other routines use.
Option Strict Off
Option Explicit On

Imports System.ServiceProcess
Imports System.IO
Imports ADODB

Partial Module DriverState
    Public Structure Driver_Com
        Dim Connection_Type As Short
        Dim Password As String
        Dim baud_rate As String '        08/10/07 changed to string
    End Structure

    Public Structure Uni_Comm
        Dim EOM As String
        Dim SOM As String
        Dim CKM As String
    End Structure

    ''' <summary>
    ''' These values are the standard Windows registry root key handles, stored as their signed
    ''' 32-bit forms.
    ''' </summary>
    Public Enum T_KeyClasses
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
        HKEY_CURRENT_CONFIG = &H80000005
    End Enum

    ''' <summary>
    ''' Per-controller state. Doors and Sensors hold one "0" or "1" character per item, and
    ''' HandleVideoEvent finds each item's character by its one-based item number.
    ''' </summary>
    Public Structure Controller_Type
        Dim IP As String
        Dim Password As String
        Dim Port As Integer
        Dim User As String
        Dim LastSub As Integer
        Dim Type As Integer
        Dim Info As String
        Dim Serial_Num As String
        Dim DateTime As String     ' Controller Time
        Dim Status As Short        ' O = Offline, 1 = Online
        Dim StatusTimer As Double
        Dim Counter As Short
        Dim SCP_Que As Integer
        Dim Model As String
        Dim Polly As Short
        Dim LockCount As Short
        Dim AuxInCount As Short
        Dim AuxOutCount As Short
        ''' <summary>
        ''' A character becomes "1" when the door is reported open or ajar and "0" when it closes.
        ''' Mid$ assignment changes it in place, so the string must already be long enough.
        ''' </summary>
        Dim Doors As String
        Dim Inputs As String
        Dim Outputs As String
        Dim Sensors As String
        Dim DoorVerify() As String
        Dim DoorTime As String
        Dim Lock_Status() As String
        Dim Num_Users As String
        Dim Firmware_Version As String
    End Structure

    Public Structure DbConnectionInfo
        Dim Provider As String
        Dim StrCnn As String
        Dim Cnn_Access As String
        Dim Cnn_Hardware As String
        Dim Cnn_Alarms As String
        Dim Cnn_Events As String
    End Structure

    ''' <summary>
    ''' Each result value is a pipe-separated record: subcommand, timestamp, controller number,
    ''' serial number, zero-based item number and detail. Under On Error Resume Next, a failing
    ''' statement is skipped and processing goes on. This covers a bad controller index, a timestamp
    ''' that can't be parsed, or a missing field.
    ''' </summary>
    Public Sub HandleVideoEvent(ByVal sender As Object, ByVal e As IS2000Common.ISMessageArgs)
        ' Handles Return Data from Event
        On Error Resume Next
        Dim Rsp() As String
        Dim Msg As String
        Dim Key As String
        Dim MsgTmp As String
        Dim Ctrl_No As UInt32
        Dim Item_No As UInt32
        Dim Dbl_Tmp As Double
        Dim Txt As String
        Dim myPos As Integer
        Dim myCnt As Integer

        ' From Command and Subcommand Derived Below:
        For Each Key In e.message.results.Keys   '  Key = what is between <brackets> in our driver command string
            ' Each Key is one command from the result
            Msg = ""
            MsgTmp = ""
            Msg = e.message.results.Item(Key)
            If Msg <> "" Then
                Rsp = Split(Msg, "|")
                ' Records with fewer than six fields are ignored, so the indexes Rsp(0) to Rsp(5)
                ' below exist. Rsp(6) for SE007 is not checked.
                If UBound(Rsp) > 4 Then

                    Ctrl_No = Val(Rsp(2))  '  6/4/08 converted from a VariantType to a Double
                    ' The item number becomes one-based for Mid. For example, "RO009|t|3|s|0|c"
                    ' gives Ctrl_No 3 and Item_No 1, and the address is Driver_ID & ".3.0.D1".
                    Item_No = Val(Rsp(4)) + 1  '  6/4/08 converted from a VariantType to a Double

                    Select Case Rsp(0)  ' Subcommand

                        Case "RO001", "RO002", "RO003", "RO004", "RO005", "RO006", "RO007", "RO008", "RO009", "RO010"
                            Msg = Driver_ID & "." & Ctrl_No & ".0.D" & Item_No
                            F_logevent(Rsp(1), Msg, Rsp(0), Rsp(5), "")  '11/07/11 changed default msg
                            Select Case Rsp(0)
                                Case "RO009" ' Access Granted(0x09)
                                    ' On access granted, the card's person id comes from the
                                    ' detail field. Their region mask, as binary text, is
                                    ' left-padded with zeros to exactly Max_Regions characters.
                                    Dbl_Tmp = r_card2(Rsp(5), "id")
                                    Txt = Right(StrDup(Max_Regions, "0") & Dec2Bin(r_Region(Dbl_Tmp)), Max_Regions)  '5/3/12  Converted to String from Variant
                                    myPos = Region_Return(Driver_ID & "." & Ctrl_No)   ' Which Domain
                                    ' Region position 1 maps to the rightmost character. With
                                    ' Max_Regions 4, position 1 gives myCnt 4 and position 4 gives
                                    ' myCnt 1.
                                    myCnt = Max_Regions - (myPos - 1)
                                    If Not Data_Error And Dbl_Tmp <> 0 Then
                                        If Mid(Txt, myCnt, 1) = "1" Then
                                            ' The personnel record is queued for download only
                                            ' when the lookup succeeded and the person's mask has
                                            ' this controller's region bit set.
                                            IS2_Lib.Download_Manager("Is_Personnel", Dbl_Tmp, myPos)  '5/3/12  Converted to String from Variant
                                        End If
                                    End If
                                Case Else
                            End Select

                        Case "OO003", "OO004", "OO006"
                            Msg = Driver_ID & "." & Ctrl_No & ".0.D" & Item_No
                            Select Case Rsp(0)
                                Case "OO003"  ' Door Ajar Closed(03)
                                    ' The event is logged only when the door state changes, so
                                    ' repeated reports of the same state add no duplicate log
                                    ' entries.
                                    If Mid(Controller(Ctrl_No).Doors, Item_No, 1) <> "0" Then
                                        Mid$(Controller(Ctrl_No).Doors, Item_No, 1) = "0"
                                        F_logevent(Rsp(1), Msg, Rsp(0), "", "") '11/07/11 changed default msg
                                    End If
                                Case "OO004", "OO006"
                                    If Mid(Controller(Ctrl_No).Doors, Item_No, 1) <> "1" Then
                                        Mid$(Controller(Ctrl_No).Doors, Item_No, 1) = "1"
                                        F_logevent(Rsp(1), Msg, Rsp(0), "", "") '11/07/11 changed default msg
                                    End If
                                Case Else
                            End Select

                        Case "IO011", "IO012", "IO008", "IO009", "IO001", "IO002"
                            Msg = Driver_ID & "." & Ctrl_No & ".0.D" & Item_No
                            Select Case Rsp(0)
                                Case "IO011"  '  Exit request Inactive(0x11)
                                    If Mid(Controller(Ctrl_No).Sensors, Item_No, 1) <> "0" Then
                                        Mid$(Controller(Ctrl_No).Sensors, Item_No, 1) = "0"
                                        F_logevent(Rsp(1), Msg, Rsp(0), "", "") '11/07/11 changed default msg
                                    End If
                                Case "IO012"  '  Exit request Active(0x12)
                                    If Mid(Controller(Ctrl_No).Sensors, Item_No, 1) <> "1" Then
                                        Mid$(Controller(Ctrl_No).Sensors, Item_No, 1) = "1"
                                        F_logevent(Rsp(1), Msg, Rsp(0), "", "") '11/07/11 changed default msg
                                    End If
                                ' These subcommands set the sensor flag and log on every report,
                                ' with no check for a change.
                                Case "IO008", "IO009"
                                    Mid$(Controller(Ctrl_No).Sensors, Item_No, 1) = "1"
                                    F_logevent(Rsp(1), Msg, Rsp(0), "", "") '11/07/11 changed default msg
                                Case "IO001", "IO002"
                                    ' These are input events, so they use an "I" address in place
                                    ' of the door "D" address.
                                    Msg = Driver_ID & "." & Ctrl_No & ".0." & "I" & Item_No
                                    F_logevent(Rsp(1), Msg, Rsp(0), "", "")
                                Case Else
                                    F_logevent(Rsp(1), Msg, Rsp(0), "", "") '11/07/11 changed default msg
                            End Select

                        Case "IO013", "IO010", "IO014"
                            Msg = Driver_ID & "." & Ctrl_No & ".0.D" & Item_No
                            F_logevent(Rsp(1), Msg, Rsp(0), "", "") '11/07/11 changed default msg

                        Case "PO003"
                            Call Go_Offline(Ctrl_No)
                            Msg = Driver_ID & "." & Ctrl_No
                            F_logevent(Rsp(1), Msg, Rsp(0), Rsp(5), "") '11/07/11 changed default msg

                        Case "PO001"
                            Call Go_Online(Ctrl_No)

                        ' A changed serial number is written to the driver status info along with
                        ' IP and model. The controller clock comes from the record timestamp, and
                        ' the firmware version from a seventh field.
                        Case "SE007" ' Status Report
                            If Controller(Ctrl_No).Serial_Num <> Rsp(3) Then
                                Controller(Ctrl_No).Serial_Num = Rsp(3)
                                Write_Info("Status_Drivers", Ctrl_No, "1;" & Ctrl_No & ";" & Controller(Ctrl_No).Serial_Num & ";" & Controller(Ctrl_No).IP & ";" & Controller(Ctrl_No).Model, "\Status\Driver")
                            End If
                            Controller(Ctrl_No).DateTime = Format(DateTime.Parse(Rsp(1)), "yyyy-MM-dd hh:mm:ss tt")
                            Controller(Ctrl_No).Firmware_Version = Rsp(6)

                        Case "SE009"  ' Real-time Clock Report
                            Controller(Ctrl_No).DateTime = Format(DateTime.Parse(Rsp(1)), "yyyy-MM-dd hh:mm:ss tt")

                        Case "SE099" ' Get Model and Doors
                            ' Msg still holds the whole raw result string here, because no earlier
                            ' case in this pass reassigned it. The list and camera builders parse
                            ' it themselves.
                            Add_List(Msg)
                            Add_Cameras(Msg)
                            ' Timer is seconds since midnight, so this marks when the hardware was
                            ' last refreshed.
                            HW_Refresh_Timer = Timer

                        Case Else
                            F_logevent(Rsp(1), Driver_ID & "." & Ctrl_No, Rsp(0), Rsp(5), "") '11/07/11 changed default msg
                    End Select
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each controller has 32 lock slots. For example, controller 2, lock 5 gives 32 * 1 + 5 = 37.
    ''' </summary>
    Public Function LockNum(ByVal c As Short, ByVal l As Short) As UInt32
        LockNum = 32 * (c - 1) + l
    End Function

    ''' <summary>
    ''' Returns the lock's position within its controller, 1 to 32. For example, 37 gives 5, and 64
    ''' gives 32 instead of 0.
    ''' </summary>
    Public Function LockAdrN(ByVal n As Short) As UInt32
        Dim T1 As String
        Dim T2 As UInt32
        If n Mod 32 = 0 Then
            T1 = CStr(n \ 32) & "." & "32"
            T2 = 32
        Else
            T1 = CStr(1 + n \ 32) & "." & CStr(n Mod 32)
            T2 = n Mod 32
        End If
        LockAdrN = T2
    End Function

    ''' <summary>
    ''' This is the inverse of LockNum, written as "controller.lock". For example, 37 gives "2.5"
    ''' and 64 gives "2.32", because a multiple of 32 is the last lock of the previous controller.
    ''' </summary>
    Public Function LockAdr(ByVal n As Short) As String
        If n Mod 32 = 0 Then
            LockAdr = CStr(n \ 32) & "." & "32"
        Else
            LockAdr = CStr(1 + n \ 32) & "." & CStr(n Mod 32)
        End If
    End Function

    Public Sub Start_Main()
        On Error GoTo err_Main
        Dim Tmp_MSG As String
        Dim ts_Temp As String  ' Temporary response for timeset

        IS2_Lib.init()
        Tmp_MSG = ""
        ts_Temp = ""

        ' Every later file path, including the event queue and error log, is built from LocalPath.
        LocalPath = IS2_Lib.ReadSys2("OS", "LocalPath")

        ' Prefixing "0" makes a missing or empty setting read as 0, which means no SQL Server
        ' credentials are loaded.
        SQL_Server = Val("0" & IS2_Lib.ReadSys2("OS", "SQL_Server"))  '  2/15/09 compare
        SQL_AppRole = Val("0" & IS2_Lib.ReadSys2("OS", "SQL_AppRole")) '2/2/2012

        '2/2/2012   Added to get them from Init file
        DB_AppName = IS2_Lib.ReadSys2("OS", "Database_AppName")
        DB_AppPassword = IS2_Lib.xKeyShow(IS2_Lib.ReadSys2("OS", "Database_AppPassword"), "IMY")

        If SQL_Server = 0 Then
            DB_UserName = ""
            DB_Password = ""
        Else
            DB_UserName = IS2_Lib.ReadSys2("OS", "Database_UserName")
            DB_Password = IS2_Lib.ReadSys2("OS", "Database_Passwordn")
            DB_Password = IS2_Lib.xKeyShow(DB_Password, "KEY_PLACEHOLDER") '(Encrypted as "password xor security code")
        End If
        ' The flag is copied into the library so later database calls use it directly.
        IS2_Lib.SQL_Server = SQL_Server  ' Do this so as not to call ReadSys every time

        DB_Timeout = Val("0" & IS2_Lib.ReadSys2("OS", "Database_Timeout"))

        UK_Date = Val("0" & IS2_Lib.ReadSys2("OS", "UK_Date"))

        ' The video manager starts only after all settings are loaded. On an error, Resume Next
        ' continues at the next statement, so one bad setting does not stop startup.
        ISVideoInterface.GeneralVideoManager.Instance.Start()
        Exit Sub

err_Main:
        errName = "err_Main"
        show_err("Start_Main:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Replays queued event files into the database, handling alarm files (.alm) before event files
    ''' (.evt).
    ''' </summary>
    Public Sub Process_Evt_Files()
        On Error GoTo err_Process_Evt_Files
        Dim myName As String
        Dim myInfo As String
        Dim myCount As Short
        Dim myEvents(5) As String

        ' Process_Flag keeps a second call from running while a pass is in progress. It is cleared
        ' at the end, including after an error, because the handler resumes.
        If Process_Flag = False Then
            Process_Flag = True
            ' In standalone mode the queued files are left in place.
            If StandAlone_Mode = 0 Then
                myName = Dir(LocalPath & "\Events\*.alm")
                If Len(myName) > 0 Then
                    While Len(myName) > 0
                        For myCount = 0 To 5
                            myEvents(myCount) = ""
                            ' Each file stores the six event values under keys "0" to "5" in its
                            ' "OS" section. The value for key "4" is passed as a number.
                            myEvents(myCount) = IS2_Lib.read_info(LocalPath & "\Events\" & myName, "OS", CStr(myCount))
                        Next
                        I_logevent(myEvents(0), myEvents(1), myEvents(2), myEvents(3), Val("0" & myEvents(4)), myEvents(5))
                        ' If something did not get written to the database because it went offline then do not kill the file.
                        If Not Data_Error Then
                            Kill(LocalPath & "\Events\" & myName)
                        End If
                        ' Dir() with no argument continues the enumeration started by the wildcard
                        ' call above.
                        myName = Dir()
                    End While
                End If
                myName = Dir(LocalPath & "\Events\*.evt")
                myInfo = ""
                If Len(myName) > 0 Then
                    While Len(myName) > 0
                        For myCount = 0 To 5
                            myEvents(myCount) = ""
                            myEvents(myCount) = IS2_Lib.read_info(LocalPath & "\Events\" & myName, "OS", CStr(myCount))
                        Next
                        I_logevent(myEvents(0), myEvents(1), myEvents(2), myEvents(3), Val("0" & myEvents(4)), myEvents(5))
                        'If something did not get written to the database because it went offline then do not kill the file.
                        If Not Data_Error Then
                            Kill(LocalPath & "\Events\" & myName)
                        End If
                        myName = Dir()
                    End While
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

    Public Sub Request_IO(ByVal cc As UInteger)
        On Error GoTo err_request_io
        Exit Sub
err_request_io:
        errName = "err_request_io"
        show_err("Request_IO:  " & Err.Description)
        Resume Next
    End Sub


    ''' <summary>
    ''' Writes happen only when Debug_Mode is above zero. The log file is created on first use and
    ''' appended to after that.
    ''' </summary>
    Public Sub err_Log(ByVal msg As String)
        If Debug_Mode > 0 Then
            GmtOffset = Get_GMT()
            Dim FileNum As Short
            Dim CurTim As String = ""

            FileNum = FreeFile()

            If Len(Dir(LocalPath & "\errors.log")) > 0 Then
                FileOpen(FileNum, LocalPath & "\errors.log", OpenMode.Append)
            Else
                FileOpen(FileNum, LocalPath & "\errors.log", OpenMode.Output)
            End If

            ' When ZULU_Time is set, the timestamp is shifted by GmtOffset seconds from local
            ' time.
            If ZULU_Time = 0 Then
                CurTim = Now
            Else
                CurTim = DateAdd(DateInterval.Second, -GmtOffset, Now).ToString
            End If

            PrintLine(FileNum, CurTim & ":  " & msg)
            FileClose(FileNum)  ' Close the file.
        End If
    End Sub


    ''' <summary>
    ''' The message box appears only when Display_MCS is True. Otherwise 0 is returned, which
    ''' matches no MsgBoxResult value, so callers can tell that nothing was shown.
    ''' </summary>
    Function MBOX(ByVal p As String, Optional ByVal b As Short = 0, Optional ByVal t As String = "", Optional ByVal h As String = "", Optional ByVal c As Short = 0) As Short
        Dim Msg As String
        Dim Ask As Short
        Msg = ""
        Ask = 0
        If Display_MCS = True Then
            Ask = MsgBox(p, b, t)
        End If
        MBOX = Ask
    End Function
End Module
