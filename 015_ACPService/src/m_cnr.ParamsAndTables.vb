' Reads configuration parameters and data tables from access controllers through the ZK SDK and
' spreads the results into shared controller state, the database and per-controller text files.
' Get_Param parses a comma-separated key=value reply into Controller(ca), the controllers table
' and the Hardware file, renaming device keys and recoding some values into this program's names.
' Read_Table fetches one table (users, authorizations, time zones, holidays or input/output links)
' as CRLF-separated rows, writes the matching Cards, Access, Holidays or Triggers data, then sets
' a status flag. SDK calls run under lockThis and Controller(ca) writes under lockStatusUpdate,
' and both methods need a handle already stored in hAdr(ca).
Imports ISCore.CommonDB
Imports ISCore.modDeclare
Imports ISCore.modGeneral
Imports ADODB
Imports ISCore
Imports ZKInterface
Imports OS.IS2_Lib

Partial Module m_cnr

    ''' <summary>
    ''' Asks the controller for the parameters named in str and applies each key=value pair it
    ''' returns. Any exception is caught and discarded, so a bad reply leaves earlier pairs applied
    ''' and later ones skipped without any sign.
    ''' </summary>
    Public Sub Get_Param(ByVal ca As UInt32, ByVal str As String)
        Try
            Dim ret As Int32 = 0
            ' The 10 MB buffer must hold the whole reply; the SDK writes into it through pBuf(0).
            Dim iLength As Integer = 1024 * 1024 * 10
            Dim pBuf(iLength) As Byte
            Dim CntStringData As String = ""
            Dim i As Int32
            Dim p As Int32
            Dim ParamList() As String = Nothing
            Dim ParamItem() As String = Nothing
            If hAdr(ca) <> 0 Then
                Dim DoorIndex As Int32
                Dim Handle As IntPtr
                Handle = hAdr(ca)
                If (IntPtr.Zero <> hAdr(ca)) Then
                    SyncLock lockThis
                        ' lockThis serializes SDK calls so that two threads never use the library
                        ' at the same time.
                        ret = ZK.GetDeviceParam(Handle, pBuf(0), iLength, str)
                    End SyncLock
                End If
                If ret >= 0 Then
                    ' Encoding.Default decodes the whole buffer, and the cut at the first null
                    ' character below drops the unused zero-filled tail.
                    CntStringData = Trim(System.Text.Encoding.Default.GetString(pBuf))
                    p = InStr(CntStringData, vbNullChar)
                    If p <> 0 Then CntStringData = Left(CntStringData, p - 1)
                    ParamList = Split(CntStringData, ",")
                    For i = 0 To UBound(ParamList)
                        ParamItem = Nothing
                        ' Splitting on "=" gives at least two parts only when an equals sign is
                        ' present; entries without one are ignored by the check below.
                        ParamItem = ParamList(i).Split("=")
                        If UBound(ParamItem) >= 1 Then
                            ' Keys are matched in lower case, but the Replace calls in the
                            ' branches below use the default binary compare, so a rename only
                            ' happens when the key has exactly the casing written there.
                            Select Case LCase((ParamItem(0).ToString))
                                Case "datetime"
                                    SyncLock lockStatusUpdate
                                        ' The number is passed through DTNum, parsed and
                                        ' reformatted as yyyy-MM-dd hh:mm:ss with AM/PM. Prefixing
                                        ' "0" makes an empty value read as 0 instead of failing.
                                        Controller(ca).DateTime = Format(Date.Parse(DTNum(Val("0" & ParamItem(1).ToString))), "yyyy-MM-dd hh:mm:ss tt")
                                        ' OffsetDT is the controller clock minus the local clock
                                        ' in seconds. A controller 90 seconds ahead gives 90, and
                                        ' one behind gives a negative value.
                                        Controller(ca).OffsetDT = DateDiff("s", Now, Controller(ca).DateTime)
                                    End SyncLock
                                Case "~serialnumber"
                                    SyncLock lockStatusUpdate
                                        Controller(ca).SN = ParamItem(1).ToString
                                    End SyncLock
                                    ' With the middleware enabled, the controller is registered by
                                    ' IP, port and serial number, and the status of each door,
                                    ' contact and input is requested. The loop uses the LockCount
                                    ' already stored, so it covers doors only if lockcount was
                                    ' parsed earlier in this reply or by an earlier call.
                                    If Middleware_Flag = 1 Then
                                        ZKManager.Instance.AddController(Controller(ca).IP, Controller(ca).Port, ca, Controller(ca).SN)
                                        For j As Integer = 1 To Controller(ca).LockCount
                                            ZKManager.Instance.GetDoorStatus(ca, j)
                                            ZKManager.Instance.GetContactStatus(ca, j)
                                            ZKManager.Instance.GetInputStatus(ca, j)
                                        Next
                                    End If

                                Case "firmver"
                                    CntStringData = (ParamItem(1).ToString)
                                    ' Extracts the version after "Ver ", up to 10 characters and
                                    ' stopping at a dash. For example "X Ver 2.0.1-abc" gives
                                    ' "2.0.1". Without "Ver " the raw value is kept and cut to 10
                                    ' characters.
                                    p = InStr(CntStringData, "Ver ")
                                    If p > 0 Then
                                        CntStringData = Mid(CntStringData, p + 4, 10)
                                        p = InStr(CntStringData, "-")
                                        If p > 0 Then CntStringData = Left(CntStringData, p - 1)
                                    End If
                                    CntStringData = Left(CntStringData, 10)
                                    SyncLock lockStatusUpdate
                                        Controller(ca).Firmware_Version = CntStringData
                                    End SyncLock
                                    ' Single quotes are doubled for the SQL literal. The row is
                                    ' found by the address Driver_ID.ca, for example "3.7" for
                                    ' driver 3 and controller 7.
                                    Call DB_Hardware.Execute(TSQL("update controllers set [firmware]='" & Replace(Controller(ca).Firmware_Version, "'", "''") & "' where address ='" & CStr(Driver_ID) & "." & ca & "'"))
                                    Call uWrite_Status(ca, "2")

                                Case "auxincount"
                                    SyncLock lockStatusUpdate
                                        ' Each count uses Val on "0" plus the value, so an empty
                                        ' or non-numeric value stores 0.
                                        Controller(ca).AuxInCount = Val("0" & ParamItem(1).ToString)
                                    End SyncLock
                                Case "lockcount"
                                    SyncLock lockStatusUpdate
                                        Controller(ca).LockCount = Val("0" & ParamItem(1).ToString)
                                    End SyncLock
                                Case "readercount"
                                    SyncLock lockStatusUpdate
                                        Controller(ca).ReaderCount = Val("0" & ParamItem(1).ToString)
                                    End SyncLock
                                Case "auxoutcount"
                                    SyncLock lockStatusUpdate
                                        Controller(ca).AuxOutCount = Val("0" & ParamItem(1).ToString)
                                    End SyncLock
                                ' Device verify codes are mapped to this program's codes: 1→6,
                                ' 4→5, 6→8, 10→7, 11→4. Any other code is stored unchanged.
                                Case "door1verifytype", "door2verifytype", "door3verifytype", "door4verifytype"
                                    Select Case Val("0" & ParamItem(1).ToString)
                                        Case 1
                                            ParamItem(1) = "6"
                                        Case 4
                                            ParamItem(1) = "5"
                                        Case 6
                                            ParamItem(1) = "8"
                                        Case 10
                                            ParamItem(1) = "7"
                                        Case 11
                                            ParamItem(1) = "4"
                                    End Select
                                    ' The fifth character of the key is the door number, for
                                    ' example "door3verifytype" gives DoorIndex 3.
                                    DoorIndex = Val(Mid(ParamItem(0).ToString, 5, 1))
                                    SyncLock lockStatusUpdate
                                        Controller(ca).DoorVerify(DoorIndex) = CInt(ParamItem(1))
                                    End SyncLock
                                Case "fixalarmstate"
                                    SyncLock lockStatusUpdate
                                        Controller(ca).FixAlarmState = Val("0" & ParamItem(1).ToString)
                                    End SyncLock
                                    ' The value is both kept on the controller and written to the
                                    ' Hardware file under the key ReportAuxInputs.
                                    ParamItem(0) = Replace(ParamItem(0).ToString, "FixAlarmState", "ReportAuxInputs")
                                    Call Write_Info("Properties", ParamItem(0).ToString, ParamItem(1).ToString, "\Data\Hardware" & Right("000" & ca.ToString, 3) & ".txt")
                                ' Only door 4's close-and-lock key reaches this branch. The same
                                ' key for other doors falls to Case Else and is written under its
                                ' device name. This branch also sets status flag SE081.
                                Case "door4closeandlock"
                                    ParamItem(0) = Replace(ParamItem(0).ToString, "CloseAndLock", "LockDoorWhenOpened")
                                    Call Write_Info("Properties", ParamItem(0).ToString, ParamItem(1).ToString, "\Data\Hardware" & Right("000" & ca.ToString, 3) & ".txt")
                                    Call Write_Info("Status_Controllers", "SE081", "1", "\Status\Controller" & Right("000" & ca.ToString, 3))
                                Case Else
                                    ' Device key fragments are renamed to this program's property
                                    ' names before writing. Fragments not listed here are written
                                    ' as received.
                                    ParamItem(0) = Replace(ParamItem(0).ToString, "KeepOpenTimeZone", "TimeSchedule_Unlock")
                                    ParamItem(0) = Replace(ParamItem(0).ToString, "Drivertime", "AccessGrantTime")
                                    ParamItem(0) = Replace(ParamItem(0).ToString, "Detectortime", "DoorHeldOpenTime")
                                    ParamItem(0) = Replace(ParamItem(0).ToString, "SensorType", "Supervision")
                                    ParamItem(0) = Replace(ParamItem(0).ToString, "Intertime", "PunchInterval")
                                    ParamItem(0) = Replace(ParamItem(0).ToString, "SupperPassWord", "EmergencyCode")
                                    ParamItem(0) = Replace(ParamItem(0).ToString, "ForcePassWord", "DuressCode")
                                    ParamItem(0) = Replace(ParamItem(0).ToString, "TripodTurnstileFunOn", "TurnstileFunction")
                                    If InStr(ParamItem(0).ToString, "REXInput") <> 0 Then
                                        ' REXInput values are inverted as 1 minus the value, so 0
                                        ' becomes 1 and 1 becomes 0.
                                        ParamItem(1) = 1 - Val("0" & ParamItem(1).ToString)
                                    End If
                                    ' The controller number is zero-padded to three digits, so
                                    ' controller 7 writes to Hardware007.txt.
                                    Call Write_Info("Properties", ParamItem(0).ToString, ParamItem(1).ToString, "\Data\Hardware" & Right("000" & ca.ToString, 3) & ".txt")
                            End Select
                        End If
                    Next
                Else
                    ' A negative SDK result is recorded as ErrorFlag and Ret for other code to
                    ' inspect. No parameters are applied.
                    SyncLock lockStatusUpdate
                        Controller(ca).ErrorFlag = True
                        Controller(ca).Ret = ret
                    End SyncLock
                End If
            End If
            ' Shrinks the large buffers to a single element once parsing is done.
            ReDim ParamList(0)
            ReDim pBuf(0)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reads one device table, filtered by devdatfilter, and stores it per controller. Table names
    ''' other than the five handled here fetch with an empty field list and write nothing. There is
    ''' no exception handler, so file or parsing errors reach the caller.
    ''' </summary>
    Public Sub Read_Table(ByVal ca As Integer, ByVal devtablename As String, ByVal devdatfilter As String)
        Dim ret As Integer = 0
        Dim CntStr As String = "" 'FieldList
        Dim iLength As Integer = 1024 * 1024
        Dim pBuf(iLength) As Byte
        Dim Cntr As String = "" 'Counter
        Dim CntStringData As String = ""
        Dim Buf As Int16
        Dim Buf2 As String = ""
        Dim i As Integer
        Dim CardList() As String
        Dim ParameterList() As String
        Dim CardInfoFileName As String
        Dim FileNum As Integer
        Dim str1 As String = ""
        Dim str2 As String = ""

        ' With no open handle, the method releases its arrays and returns without touching any
        ' file.
        If IntPtr.Zero <> hAdr(ca) Then
            Dim Handle As IntPtr
            Handle = hAdr(ca)
            ' Each table name picks the tab-separated list of device fields to fetch. The
            ' positions of these fields are what the parsing below indexes into.
            Select Case devtablename
                Case "user"
                    CntStr = "CardNo" & vbTab & "Pin" & vbTab & "Password" & vbTab & "Group" & vbTab & "StartTime" & vbTab & "EndTime"
                Case "userauthorize"
                    CntStr = "Pin" & vbTab & "AuthorizeTimezoneId" & vbTab & "AuthorizeDoorId"
                Case "timezone"
                    CntStr = "TimezoneId" & vbTab & "SunTime1" & vbTab & "SunTime2" & vbTab & "SunTime3" & vbTab &
                            "MonTime1" & vbTab & "MonTime2" & vbTab & "MonTime3" & vbTab &
                            "TueTime1" & vbTab & "TueTime2" & vbTab & "TueTime3" & vbTab &
                            "WedTime1" & vbTab & "WedTime2" & vbTab & "WedTime3" & vbTab &
                            "ThuTime1" & vbTab & "ThuTime2" & vbTab & "ThuTime3" & vbTab &
                            "FriTime1" & vbTab & "FriTime2" & vbTab & "FriTime3" & vbTab &
                            "SatTime1" & vbTab & "SatTime2" & vbTab & "SatTime3" & vbTab &
                            "Hol1Time1" & vbTab & "Hol1Time2" & vbTab & "Hol1Time3" & vbTab &
                            "Hol2Time1" & vbTab & "Hol2Time2" & vbTab & "Hol2Time3" & vbTab &
                            "Hol3Time1" & vbTab & "Hol3Time2" & vbTab & "Hol3Time3"
                    ParameterList = Split(CntStr, vbTab)
                Case "holiday"
                    CntStr = "Holiday" & vbTab & "HolidayType" & vbTab & "Loop"
                Case "inoutfun"
                    CntStr = "Index" & vbTab & "EventType" & vbTab & "InAddr" & vbTab & "OutType" & vbTab & "OutAddr" & vbTab & "OutTime"
            End Select
            If IntPtr.Zero <> Handle Then
                SyncLock lockThis
                    ' The returned rows are CRLF-separated and comma-separated within a row, in
                    ' the field order requested.
                    ret = ZK.GetDeviceData(Handle, pBuf(0), iLength, devtablename, CntStr, devdatfilter, Cntr)
                End SyncLock
            End If
        Else
            ReDim CardList(0)
            ReDim ParameterList(0)
            ReDim pBuf(0)
            Exit Sub
        End If
        If ret >= 0 Then
            CardList = Split(System.Text.Encoding.Default.GetString(pBuf), vbCrLf)

            Select Case devtablename
                Case "user"
                    FileNum = FreeFile()
                    CardInfoFileName = LocalPath & "\Data\Cards" & Right("000" & ca, 3) & ".txt"
                    FileOpen(FileNum, CardInfoFileName, OpenMode.Output)
                    PrintLine(FileNum, "ID" & vbTab & "Card#" & vbTab & "PIN" & vbTab & "Group" & vbTab & "Activation Date" &
                          vbTab & "Expiration Date")
                    ' Every table loop starts at index 1, so the first returned line is never
                    ' written as a record.
                    For i = 1 To UBound(CardList)
                        ParameterList = Split(CardList(i), ",")
                        ' Rows with fewer than six fields are skipped. The columns swap the first
                        ' two fields, so Pin is written as ID and CardNo as Card#. The 8-digit
                        ' yyyyMMdd dates are rewritten as yyyy-MM-dd.
                        If UBound(ParameterList) >= 5 Then PrintLine(FileNum, ParameterList(1) & vbTab & ParameterList(0) & vbTab & ParameterList(2) & vbTab & ParameterList(3) &
                              vbTab & Left(ParameterList(4), 4) & "-" & Mid(ParameterList(4), 5, 2) & "-" & Right(ParameterList(4), 2) & vbTab &
                              Left(ParameterList(5), 4) & "-" & Mid(ParameterList(5), 5, 2) & "-" & Right(ParameterList(5), 2))
                    Next
                    FileClose(FileNum)
                    Call Write_Info("Status_Controllers", "SE082", "1", "\Status\Controller" & Right("000" & ca.ToString, 3))

                Case "userauthorize"
                    FileNum = FreeFile()

                    CardInfoFileName = LocalPath & "\Data\Access" & Right("000" & ca, 3) & ".txt"
                    FileOpen(FileNum, CardInfoFileName, OpenMode.Output)
                    PrintLine(FileNum, "ID" & vbTab & "Time Schedule" & vbTab & "Door ID")
                    For i = 1 To UBound(CardList)
                        ParameterList = Split(CardList(i), ",")
                        If UBound(ParameterList) >= 2 Then
                            ' Keeps the last four characters of Dec2Bin's result and reads them
                            ' right to left, so the rightmost character is door 1. For example
                            ' "0101" lists doors "1,3", and "0000" leaves Door ID empty.
                            ParameterList(2) = Right("0000" & Dec2Bin(ParameterList(2)), 4)
                            Buf2 = ""
                            For Buf = 1 To 4
                                If Mid(ParameterList(2), 5 - Buf, 1) = "1" Then
                                    If Buf2 = "" Then
                                        Buf2 = Buf
                                    Else
                                        Buf2 = Buf2 & "," & Buf
                                    End If
                                End If
                            Next
                            PrintLine(FileNum, ParameterList(0) & vbTab & ParameterList(1) & vbTab & Buf2)
                        End If
                    Next
                    FileClose(FileNum)
                    Call Write_Info("Status_Controllers", "SE080", "1", "\Status\Controller" & Right("000" & ca.ToString, 3))

                Case "timezone"
                    ' Time-zone rows are passed whole, including index 0, to
                    ' Write_TimeSchedule_DataFile.
                    Call Write_TimeSchedule_DataFile(ca, CardList)
                    Call Write_Info("Status_Controllers", "SE085", "1", "\Status\Controller" & Right("000" & ca.ToString, 3))
                Case "holiday"
                    ' Deletes any existing holidays file under RemotePath before the per-row
                    ' Write_Info calls.
                    CardInfoFileName = Dir(RemotePath & "\Drivers\" & Driver_ID & "\Data\Holidays" & Right("000" & ca, 3) & ".txt", vbNormal)
                    If CardInfoFileName <> "" Then
                        Kill(RemotePath & "\Drivers\" & Driver_ID & "\Data\Holidays" & Right("000" & ca, 3) & ".txt")
                    End If
                    For i = 1 To UBound(CardList)
                        CardList(i) = Replace(CardList(i), ",", vbTab)
                        Buf = InStr(CardList(i), vbTab)
                        If Buf <> 0 Then
                            Buf2 = Left(CardList(i), Buf - 1)
                            ' Only rows whose first field is exactly 8 characters are used. That
                            ' date becomes the section name yyyy-MM-dd, and the next two fields
                            ' are stored as Type and Loop.
                            If Len(Buf2) = 8 Then
                                Buf2 = Left(Buf2, 4) & "-" & Mid(Buf2, 5, 2) & "-" & Right(Buf2, 2)
                                CntStringData = Mid(CardList(i), Buf + 1)
                                Buf = InStr(CntStringData, vbTab)
                                str2 = Mid(CntStringData, Buf + 1)
                                CntStringData = Left(CntStringData, Buf - 1)
                                Call Write_Info(Buf2, "Type", CntStringData, "\Data\Holidays" & Right("000" & ca, 3) & ".txt")
                                Call Write_Info(Buf2, "Loop", str2, "\Data\Holidays" & Right("000" & ca, 3) & ".txt")
                            End If
                        End If
                    Next i
                    Call Write_Info("Status_Controllers", "SE086", "1", "\Status\Controller" & Right("000" & ca.ToString, 3))
                Case "inoutfun"
                    FileNum = FreeFile()

                    CardInfoFileName = LocalPath & "\Data\Triggers" & Right("000" & ca, 3) & ".txt"
                    FileOpen(FileNum, CardInfoFileName, OpenMode.Output)
                    PrintLine(FileNum, "ID" & vbTab & "Event" & vbTab & "InAddr" & vbTab & "OutAddr" & vbTab & "OutTime")
                    For i = 1 To UBound(CardList)
                        CardList(i) = Replace(CardList(i), ",", vbTab)
                        Buf = InStr(CardList(i), vbTab)
                        If Buf <> 0 Then
                            ParameterList = Split(CardList(i), vbTab)
                            ' OutType 0 labels the output as a door, anything else as an auxiliary
                            ' output. For example the row "1,2,3,0,1,5" writes ID 1, Event 2,
                            ' InAddr 3, Door1, OutTime 5. OutType itself is not written.
                            If ParameterList(3) = 0 Then
                                ParameterList(4) = "Door" & ParameterList(4)
                            Else
                                ParameterList(4) = "Aux" & ParameterList(4)
                            End If
                            PrintLine(FileNum, ParameterList(0) & vbTab & ParameterList(1) & vbTab & ParameterList(2) & vbTab & ParameterList(4) & vbTab & ParameterList(5))
                        End If
                    Next i
                    FileClose(FileNum)
                    Call Write_Info("Status_Controllers", "SE087", "1", "\Status\Controller" & Right("000" & ca.ToString, 3))
            End Select
        Else
        End If
        ' The arrays are reset on both the success path and the SDK-failure path. A failed read
        ' changes no files and sets no status flag.
        ReDim CardList(0)
        ReDim ParameterList(0)
        ReDim pBuf(0)
    End Sub
End Module
