' Runs one command given on the command line and then exits. Main splits the command into four
' "~"-separated fields and passes a TCP settings string to ZK.Connect. It keeps the returned
' handle in the module field hAdr, which Output, Read_Table and Write_Table all use without
' reconnecting, and calls ZK.Disconnect(hAdr) once the command is done. Results and status values
' go to INI-style files under LocalPath through Write_Info, and events go through F_logevent,
' which names each file with utag. Main must set LocalPath first, because every file path these
' writers build starts with it.
Imports System.IO
Imports System.Text

Module Module1
    ' Main
    Private Driver_ID As Integer
    ''' <summary>
    ''' Number after the dot in the first command field, or 0 if there is no dot. It picks the
    ''' status file StatusControllerNNN.
    ''' </summary>
    Private Controller_ID As Integer
    Private IS2_Lib As Object
    Private RemotePath As String
    ''' <summary>
    ''' Set in Main to RemotePath\Drivers\Driver_ID. It roots every status, data and event file
    ''' written here, and is separate from the LocalPath property set on IS2_Lib.
    ''' </summary>
    Private LocalPath As String
    ''' <summary>
    ''' Handle returned by ZK.Connect. IntPtr.Zero is treated as "not connected", and the device
    ''' calls are skipped in that case.
    ''' </summary>
    Private hAdr As IntPtr
    ''' <summary>
    ''' Windows API that writes key=value under [section] in an INI-style file, creating the file if
    ''' needed.
    ''' </summary>
    Public Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Utag_Counter As Integer = 0 'for open alarm files
    'This module is used to execute the command line parameters

    Sub Main()
        Dim TPar(), PieceP() As String
        Dim IP As String = ""
        Dim SN As Integer = 0
        Dim Param As String = ""

        ' Expected form is "driver[.controller]~ip~command~param". Any other field count leaves
        ' the process doing nothing.
        If Command() <> "" Then
            SN = InStr(Command(), "~")
            TPar = Split(Command(), "~")
            If UBound(TPar) = 3 Then
                ' For "12.3", Driver_ID is 12 and Controller_ID is 3. For "12", Driver_ID is 12
                ' and Controller_ID is 0. Prefixing "0" makes an empty piece become 0 through Val.
                PieceP = Split(TPar(0), ".")
                If UBound(PieceP) = 1 Then
                    Driver_ID = Val("0" & PieceP(0))
                    Controller_ID = Val("0" & PieceP(1))
                Else
                    Driver_ID = Val("0" & TPar(0))    'Driver_ID 
                    Controller_ID = 0
                End If

                IP = TPar(1)  'IP Address
                hAdr = ZK.Connect("protocol=TCP,ipaddress=" + IP + ",port=4370,timeout=2000,passwd=")
                Param = TPar(3)
                ' Late-bound object, so its members are resolved at run time. Its readsys2 result
                ' supplies the RemotePath that LocalPath is built from.
                IS2_Lib = CreateObject("IS2000_Library.LibFunctions")
                IS2_Lib.init
                RemotePath = IS2_Lib.readsys2("OS", "RemotePath")
                LocalPath = RemotePath & "\Drivers\" & Driver_ID
                IS2_Lib.RemotePath = RemotePath
                IS2_Lib.LocalPath = IS2_Lib.readsys2("OS", "LocalPath")
                IS2_Lib.RandNum = IS2_Lib.lastmod

                If hAdr <> IntPtr.Zero Then
                    ' The command name is matched case-insensitively. Unknown names fall through
                    ' to disconnect without any device call.
                    Select Case LCase(TPar(2))
                        Case "getusercount"                               ' get all cards
                            Dim ret As Integer = ZK.GetDeviceDataCount(hAdr, "user", "", "")
                            ' The status file name zero-pads the controller number to three
                            ' digits, so controller 3 writes to Status\Controller003.
                            Write_Info("Controller_Status", "Num_Users", ret, "Status\Controller" & Right("000" & Controller_ID, 3))
                        Case "output"
                            ' Param is read as four "|"-separated numbers: address type,
                            ' door/output id, command and time. ca is fixed at 0.
                            TPar = Split(Param, "|")
                            Call Output(Val("0" & TPar(0)), 0UI, Val("0" & TPar(1)), Val("0" & TPar(2)), Val("0" & TPar(3)))
                        Case "write_table"
                            ' Param is read as "table|data|flag". A flag of 0 lets Write_Table log
                            ' success events.
                            TPar = Split(Param, "|")
                            Write_Table(Controller_ID, TPar(0), TPar(1), Val("0" & TPar(2)))
                        Case Else
                    End Select
                End If
                ' Reached after every command branch, including when hAdr is IntPtr.Zero.
                ZK.Disconnect(hAdr)
            End If
        End If
    End Sub

    Public Sub Output(ByVal outputAddrType As Integer, ByVal ca As UInt32, ByVal doorOrAuxoutID As Integer, ByVal cmd As Integer, ByVal t As Integer)
        ' Any run-time error jumps to the end and returns silently, so callers get no error
        ' indication.
        On Error GoTo anyError

        Dim FunNo As Integer = 0
        Dim errno As Integer = 1

        Dim intRel As Integer
        Dim strLck As String
        intRel = 0          ' default time for relay/switch - set to 0
        strLck = String.Empty

        doorOrAuxoutID = doorOrAuxoutID
        intRel = intRel
        ' Each device call below is retried once after one second if it returns a negative value.
        ' The second result is not checked.
        Select Case cmd           ' Command Open-0,Close-1,Activate-2,Lock-3, Unlock-4
            ' Command 0 makes its own call with fixed arguments and returns, so it skips the
            ' shared call at the bottom.
            Case 0  'On
                FunNo = ZK.ControlDevice(hAdr, 2, 0, 0, intRel, strLck)
                If FunNo < 0 Then
                    Threading.Thread.Sleep(1000)
                    FunNo = ZK.ControlDevice(hAdr, 2, 0, 0, intRel, strLck)
                End If
                Exit Sub
            Case 2    ' activate momentary
                ' Momentary activation just sets the time to 255 and relies on the shared call
                ' below.
                intRel = 255
            Case 1, 4, 5, 6, 7, 8 ' Deactivate(Close)/Release/.../.../.../open All
                intRel = 0
                ' For address type 1 these commands make an extra call first, and then also reach
                ' the shared call below. Other address types only get the shared call.
                Select Case outputAddrType
                    Case 1
                        FunNo = ZK.ControlDevice(hAdr, 4, doorOrAuxoutID, 0, intRel, strLck)
                        If FunNo < 0 Then
                            Threading.Thread.Sleep(1000)
                            FunNo = ZK.ControlDevice(hAdr, 4, doorOrAuxoutID, 0, intRel, strLck)
                        End If
                End Select
            Case 3    ' set timed lock
                ' The lock time is clamped: t = 30 gives 30, while t = 0 or t = 90 both fall back
                ' to 5.
                Select Case t
                    Case 1 To 60
                        intRel = t
                    Case Else
                        intRel = 5
                End Select
        End Select
        ' Shared call for every command except 0. Its first argument is errno, which stays 1, and
        ' commands not listed above arrive here with intRel still 0.
        If System.IntPtr.Zero <> hAdr Then
            FunNo = ZK.ControlDevice(hAdr, errno, doorOrAuxoutID, outputAddrType, intRel, strLck)
            If FunNo < 0 Then
                Threading.Thread.Sleep(1000)
                FunNo = ZK.ControlDevice(hAdr, errno, doorOrAuxoutID, outputAddrType, intRel, strLck)
            End If
        End If
        Exit Sub
anyError:
    End Sub

    ''' <summary>
    ''' Returns a new GUID and the counter, which runs 1 to 32000, then 0, then counts up again.
    ''' The counter starts over in each process, so the GUID keeps event file names of separate
    ''' runs apart.
    ''' </summary>
    Public Function utag() As String
        Utag_Counter += 1
        If Utag_Counter > 32000 Then Utag_Counter = 0
        Return Guid.NewGuid().ToString() & "_" & Utag_Counter
    End Function
    Public Sub Read_Table(ByVal ca As Integer, ByVal devtablename As String, ByVal devdatfilter As String)
        Dim dev_data As String
        Dim tmp_data() As String
        Dim dev_data1 As String
        Dim datapointer As Integer
        Dim dev_rows() As String
        Dim ret1 As Integer = 0
        Dim pin As String = ""
        Dim DevTableData As String = ""
        ' A 1 MiB buffer receives the whole table in one call. The fixed column list chosen below
        ' tells the call which fields to return.
        Dim bSzieData As Integer = 1048576     'data block size
        Dim bufData(bSzieData - 1) As Byte
        Dim str As String = ""
        Dim Prevline As String = ""
        Dim tmpi As Int16

        dev_data = ""

        If hAdr <> IntPtr.Zero Then
            Select Case devtablename
                Case "user"
                    DevTableData = "CardNo" & vbTab & "Pin" & vbTab & "Password" & vbTab & "Group" & vbTab & "StartTime" & vbTab & "EndTime"
                Case "userauthorize"
                    DevTableData = "Pin" & vbTab & "AuthorizeTimezoneId" & vbTab & "AuthorizeDoorId"
                Case "timezone"
                    DevTableData = "TimezoneId" & vbTab & "SunTime1" & vbTab & "SunTime2" & vbTab & "SunTime3" & vbTab & "MonTime1" & vbTab & "MonTime2" & vbTab & "MonTime3" & vbTab & "TueTime1" & vbTab & "TueTime2" & vbTab & "TueTime3" & vbTab & "WedTime1" & vbTab & "WedTime2" & vbTab & "WedTime3" & vbTab & "ThuTime1" & vbTab & "ThuTime2" & vbTab & "ThuTime3" & vbTab & "FriTime1" & vbTab & "FriTime2" & vbTab & "FriTime3" & vbTab & "SatTime1" & vbTab & "SatTime2" & vbTab & "SatTime3" & vbTab & "Hol1Time1" & vbTab & "Hol1Time2" & vbTab & "Hol1Time3" & vbTab & "Hol2Time1" & vbTab & "Hol2Time2" & vbTab & "Hol2Time3" & vbTab & "Hol3Time1" & vbTab & "Hol3Time2" & vbTab & "Hol3Time3"
                Case "holiday"
                    DevTableData = "Holiday" & vbTab & "HolidayType" & vbTab & "Loop"
            End Select

            'try to get the desired data
            ret1 = ZK.GetDeviceData(hAdr, bufData(0), bSzieData, devtablename, DevTableData, devdatfilter, dev_data) 'ZK

            If ret1 >= 0 Then 'some data received
                'data was sucessfuly received
                dev_rows = Split(Encoding.Default.GetString(bufData), vbCrLf)
                Select Case devtablename
                    Case "user"
                        ret1 = FreeFile() 'get free file
                        dev_data1 = LocalPath & "\Data\Cards" & Right("000" & ca, 3) & ".txt"
                        ' OpenMode.Output replaces any existing file for this controller, so each
                        ' read rewrites the file in full.
                        FileOpen(ret1, dev_data1, OpenMode.Output)
                        PrintLine(ret1, "Card#" & vbTab & "PIN" & vbTab & "Group" & vbTab & "Activation Date" & vbTab & "Expiration Date")
                        For datapointer = 1 To UBound(dev_rows)
                            tmp_data = Split(dev_rows(datapointer), ",")
                            ' Rows with fewer than six fields are skipped. The eight-character
                            ' dates are reformatted by position, so "12345678" becomes
                            ' "1234-56-78".
                            If UBound(tmp_data) >= 5 Then 'Card#,Pin,Passwd,Group,StartTime,EndTime
                                PrintLine(ret1, tmp_data(0) & vbTab & tmp_data(2) & vbTab & tmp_data(3) & vbTab & Left(tmp_data(4), 4) & "-" & Mid(tmp_data(4), 5, 2) & "-" & Right(tmp_data(4), 2) & vbTab & Left(tmp_data(5), 4) & "-" & Mid(tmp_data(5), 5, 2) & "-" & Right(tmp_data(5), 2))
                            End If
                        Next datapointer
                        FileClose(ret1)
                        'reset read syste timer, so read not performed every time
                        Write_Info("Status_Controllers", "SE082", "1", "\Status\Controller" & Right("000" & ca, 3))
                    Case "userauthorize"
                        ret1 = FreeFile() ' get free file
                        dev_data1 = LocalPath & "\Data\Access" & Right("000" & ca, 3) & ".txt"
                        FileOpen(ret1, dev_data1, OpenMode.Output)
                        PrintLine(ret1, "Card#" & vbTab & "Time Schedule" & vbTab & "Door ID") 'heading 
                        For datapointer = 1 To UBound(dev_rows)
                            tmp_data = Split(dev_rows(datapointer), ",")
                            If UBound(tmp_data) >= 2 Then ' Pin,AuthorizeTimezoneId,AuthorizeDoorId
                                ' The door value becomes a four-character digit string that is
                                ' read right to left. Position n from the right being "1" adds
                                ' door n, so "0101" gives "1,3".
                                tmp_data(2) = Right("0000" & Dec2Bin(tmp_data(2)), 4)
                                str = ""
                                For tmpi = 1 To 4
                                    If Mid(tmp_data(2), 5 - tmpi, 1) = "1" Then
                                        If str = "" Then
                                            str = tmpi
                                        Else
                                            str &= "," & tmpi
                                        End If
                                    End If
                                Next
                                PrintLine(ret1, tmp_data(0) & vbTab & tmp_data(1) & vbTab & str)
                            End If
                        Next datapointer
                        FileClose(ret1)
                        'reset read syste timer, so read not performed every time
                        Write_Info("Status_Controllers", "SE080", "1", "\Status\Controller" & Right("000" & ca, 3))
                    Case "timezone"
                        ret1 = FreeFile() ' get free file
                        dev_data1 = LocalPath & "\Data\TimeSchedules" & Right("000" & ca, 3) & ".txt"
                        FileOpen(ret1, dev_data1, OpenMode.Output)
                        ' Unlike the other tables, the device header row is reused, with commas
                        ' turned into tabs and the id column renamed.
                        dev_rows(0) = Replace(dev_rows(0), "TimezoneId", "Time Schedule")
                        dev_rows(0) = Replace(dev_rows(0), ",", vbTab)
                        PrintLine(ret1, dev_rows(0)) 'first row of data is heading
                        For datapointer = 1 To UBound(dev_rows)
                            tmp_data = Split(dev_rows(datapointer), ",")
                            ' Only rows with more than nine fields are written. Each value after
                            ' the id is padded to eight characters and split into its left and
                            ' right four characters. Each half goes through Hex2Dec, and the
                            ' results are written as "left-right".
                            If UBound(tmp_data) > 8 Then
                                str = tmp_data(0)
                                For tmpi = 1 To UBound(tmp_data)
                                    pin = Right("00000000" & Bin2Hex(Dec2Bin(tmp_data(tmpi))), 8)
                                    Prevline = CStr(Hex2Dec(Right(pin, 4)))
                                    pin = CStr(Hex2Dec(Left(pin, 4)))
                                    str = str & vbTab & pin & "-" & Prevline

                                Next
                                PrintLine(ret1, str) 'back to normal datadisplay
                            End If
                        Next datapointer
                        FileClose(ret1)
                        Write_Info("Status_Controllers", "SE085", "1", "\Status\Controller" & Right("000" & ca, 3))
                    Case "holiday"
                        ret1 = FreeFile() ' get free file
                        dev_data1 = LocalPath & "\Data\Holidays" & Right("000" & ca, 3) & ".txt"
                        FileOpen(ret1, dev_data1, OpenMode.Output)
                        PrintLine(ret1, "Holiday" & vbTab & "Type" & vbTab & "Loop") 'first row is headers
                        For datapointer = 1 To UBound(dev_rows)
                            ' Commas become tabs first, so the first tab marks the end of the date
                            ' field.
                            dev_rows(datapointer) = Replace(dev_rows(datapointer), ",", vbTab)
                            tmpi = InStr((dev_rows(datapointer)), vbTab)
                            If tmpi <> 0 Then
                                str = Left(dev_rows(datapointer), tmpi - 1)
                                ' Only rows whose first field is exactly eight characters are
                                ' kept. The rest of the row, starting at its tab, is appended
                                ' after the reformatted date.
                                If Len(str) = 8 Then
                                    str = Left(str, 4) & "-" & Mid(str, 5, 2) & "-" & Right(str, 2)
                                    PrintLine(ret1, str & Mid(dev_rows(datapointer), tmpi))
                                End If
                            End If
                        Next datapointer
                        FileClose(ret1)
                        Write_Info("Status_Controllers", "SE086", "1", "\Status\Controller" & Right("000" & ca, 3))
                End Select
            End If
        End If

    End Sub

    Public Sub Write_Table(ByVal ca As Integer, ByVal dTable As String, ByVal Data As String, ByVal qFlag As Integer)
        Try
            Dim ret As Integer = 0
            Dim userCnt As Integer = 0
            Dim DevTableData As String = ""

            ' The data is sent as given. The same call serves both writes and deletes, depending
            ' on the content of Data.
            ret = ZK.SetDeviceData(hAdr, dTable, Data, DevTableData)                  ' write/delete card data

            ' Half-second pause before reading the user count back from the device.
            System.Threading.Thread.Sleep(500)
            Select Case LCase(dTable)
                Case "user"
                    ' The user count is refreshed and stored whether or not the write succeeded.
                    userCnt = ZK.GetDeviceDataCount(hAdr, "user", "", "")
                    Write_Info("Controller_Status", "Num_Users", userCnt, "Status\Controller" & Right("000" & Controller_ID, 3))
                    If ret >= 0 Then 'some data sent
                        ' A nonzero qFlag only suppresses success events. The failure events below
                        ' are logged regardless.
                        If qFlag = 0 Then
                            F_logevent("0", Driver_ID & "." & ca, "SE062", "", 103)
                        End If
                    End If
                Case "userauthorize"
                    If ret >= 0 And qFlag = 0 Then 'some data sent
                        F_logevent("0", Driver_ID & "." & ca, "SE068", "", 103)
                    End If
                Case "timezone"
                    If ret >= 0 And qFlag = 0 Then 'some data sent
                        F_logevent("0", Driver_ID & "." & ca, "SE064", "", 103)
                    End If
                Case "holiday"
                    If ret >= 0 And qFlag = 0 Then 'some data sent
                        F_logevent("0", Driver_ID & "." & ca, "SE066", "", 103)
                    End If
            End Select
            ' On failure, the negative return value is logged as the event's comment text. A table
            ' name outside the four known ones logs a generic code.
            If ret < 0 Then
                Select Case LCase(dTable)
                    Case "user"   ' write command was not successful
                        F_logevent("0", Driver_ID & "." & ca, "SE063", "" & ret, 103)
                    Case "timezone" ' write command was not successful
                        F_logevent("0", Driver_ID & "." & ca, "SE065", "" & ret, 103)
                    Case "holiday" 'write command was not successful
                        F_logevent("0", Driver_ID & "." & ca, "SE067", "" & ret, 103)
                    Case "userauthorize" 'write command was not successful
                        F_logevent("0", Driver_ID & "." & ca, "SE069", "" & ret, 103)
                    Case Else
                        F_logevent("0", Driver_ID & "." & ca, "HS003", "" & ret, 103)
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Write_Info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal DB As String)
        On Error GoTo anyError
        Dim filename As String = ""
        Dim nRet As Integer
        ' DB is a path relative to LocalPath, for example "Status\Controller003".
        filename = LocalPath & "\" & DB
        nRet = WritePrivateProfileString(APPname, fld, dta, filename)
        Exit Sub
' Resume Next skips a failing statement, so a write failure is ignored and the sub still exits.
anyError:
        Resume Next
    End Sub

    Public Sub F_logevent(ByVal dt As String, ByRef src As String, ByVal e As String, ByVal c As String, ByVal lt As Int16, Optional ByVal cardinfo As String = "")
        On Error GoTo anyError
        Dim fnum As Int16
        Dim filename As String
        Dim dta As String
        Dim x As Int16
        Dim y As Int16
        filename = ""
        dta = ""

        x = InStr(src, ".") + 1
        y = InStr(x, src, ".")
        ' Events whose code starts with one of these prefixes are always forced to type 103 and
        ' logged as .evt files, whatever lt was passed.
        Select Case Left(e, 2)
            Case "RO", "RI", "UC", "IO", "II", "OO" 'master gets override or release/in card, user cleared, Output ON/OFF, Input ON/OFF
                lt = 103
        End Select

        ' Type 0, type 999, and types 100, 104–110 and above 208 write nothing. Types 1–99 and
        ' 111–208 write .alm files, and types 101–103 write .evt files.
        Select Case lt
            Case Is = 0
            Case 1 To 99, 111 To 208 'file runs out when alarm acknowledged
                fnum = FreeFile()
                ' fnum is only checked for being positive and is never opened. The file itself is
                ' written through Write_Info2.
                If fnum > 0 Then
                    ' utag gives a new name on every call, so events never overwrite one another,
                    ' even within one run.
                    filename = utag & ".alm"
                    Write_Info2("OS", "0", dt, LocalPath & "\" & filename)
                    Write_Info2("OS", "1", src, LocalPath & "\" & filename)
                    Write_Info2("OS", "2", e, LocalPath & "\" & filename)
                    Write_Info2("OS", "3", c, LocalPath & "\" & filename)
                    ' Str puts a leading space before positive numbers, so type 103 is stored as "
                    ' 103".
                    Write_Info2("OS", "4", Str(lt), LocalPath & "\" & filename)
                    Write_Info2("OS", "5", cardinfo, LocalPath & "\" & filename)
                    ' The file is filled in LocalPath first and copied into Events only after all
                    ' six keys are written. The temporary copy is then deleted.
                    FileCopy(LocalPath & "\" & filename, LocalPath & "\Events\" & filename)
                    Kill(LocalPath & "\" & filename)
                End If
            Case 101 To 103 'we "acknowledge these events so they get saved"
                fnum = FreeFile() 'log any other alarms (Or errors) to alarm file
                If fnum > 0 Then
                    filename = utag & ".evt"
                    Write_Info2("OS", "0", dt, LocalPath & "\" & filename)
                    Write_Info2("OS", "1", src, LocalPath & "\" & filename)
                    Write_Info2("OS", "2", e, LocalPath & "\" & filename)
                    Write_Info2("OS", "3", c, LocalPath & "\" & filename)
                    Write_Info2("OS", "4", Str(lt), LocalPath & "\" & filename)
                    Write_Info2("OS", "5", cardinfo, LocalPath & "\" & filename)
                    ' Same staging as the alarm branch, so the Events copy is created only after
                    ' every key is written.
                    FileCopy(LocalPath & "\" & filename, LocalPath & "\Events\" & filename)
                    Kill(LocalPath & "\" & filename)
                End If
            Case Is = 999 'info on standard Output channel
        End Select
        Exit Sub
anyError:
        Resume Next
    End Sub

    ''' <summary>
    ''' Same as Write_Info, but the caller passes the full file path instead of a path relative to
    ''' LocalPath.
    ''' </summary>
    Public Sub Write_Info2(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal filename As String)
        On Error GoTo anyError
        Dim nRet As Integer
        nRet = WritePrivateProfileString(APPname, fld, dta, filename)
        Exit Sub
anyError:
        Resume Next
    End Sub

End Module
