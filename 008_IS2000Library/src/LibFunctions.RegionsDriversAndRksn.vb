' Looks up regions, stops drivers, stores the RKSN value and reads and writes INI profile values,
' using the shared ADODB connections is2_global.DB_Hardware and is2_global.DB_Access. The region
' helpers cut a card address to its first two dot-separated parts, map it to a region_id in the
' regions table, and can test that id against a per-region flag string. Stop_Driver and
' Stop_Drivers read this computer's drivers rows. They stop service-type drivers through NET STOP,
' ask other drivers to finish with a DynScrn_Req "FIN" request, and poll Check_if_Running until
' the processes end. The remaining methods reach INI files under RemotePath through the
' profile-string API, with iEncrypt and iDecrypt around the stored values.
Imports System.Windows.Forms
Imports System.IO
Imports ADODB
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Cryptography
Partial Public Class LibFunctions

    ''' <summary>
    ''' Returns True only when the regions table holds a row with exactly this address and region
    ''' id. Unlike Region_Check and Region_Return, the address is not cut to two parts first. Any
    ''' error is skipped by On Error Resume Next and leaves the result False.
    ''' </summary>
    Public Function Region_Checker(ByVal adr As String, ByVal r As Short) As Boolean
        ' If no regions are selected for the module then access is denied
        On Error Resume Next
        Dim ReturnResult As Boolean = False
        Dim rst As New ADODB.Recordset
        With rst
            .ActiveConnection = is2_global.DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        ' Single quotes in the address are doubled so the value stays inside the SQL string
        ' literal. The numeric region id is concatenated as is.
        rst.Open(TSQL("select address from regions where address = '" & Replace(adr, "'", "''") & "' and region_id = " & r))
        ' Checking State guards against an Open that failed silently under Resume Next, when EOF
        ' would not be meaningful.
        If rst.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rst.EOF = False Then
            ReturnResult = True
            rst.Close()
        Else
            rst.Close()
        End If
        Return ReturnResult
    End Function

    '__________________________________________________________________________________
    Public Sub Stop_Driver(ByVal d As Short, ByVal fs As Short)
        ' Stops one driver, d, on this computer; d = 0 is a special case that only stops the web
        ' service. fs > 0 forces NET STOP even when the row's stop_service flag is off, and fs = 2
        ' also removes the service.
        On Error Resume Next
        Dim rst As Recordset
        Dim i As Short
        Dim y As Short
        Dim hold As String = ""
        Dim SearchFile As String = ""
        Dim processid As Integer

        If d = 0 Then
            ' Shell starts NET STOP and returns its process id at once; nothing waits for the
            ' service to stop.
            processid = Shell("NET STOP IS2000_WEB_SERVICE")
            Exit Sub
        End If

        rst = New ADODB.Recordset
        With rst
            .ActiveConnection = is2_global.DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        ' The computer name is upper-cased before matching, so drivers rows must store
        ' computer_name in upper case to be found.
        rst.Open(TSQL("select * from drivers where computer_name = '" & Replace(UCase(ComputerName), "'", "''") & "' and driver_id = " & d))

        ' GBL_ERRNUM is cleared before the loop. Each row first calls db_err_proc, and the sub is
        ' left as soon as that returns True.
        GBL_ERRNUM = 0

        Do Until rst.EOF
            If db_err_proc() = True Then
                Exit Sub
            End If
            SearchFile = RemotePath & "\Drivers\" & d
            hold = "" & rst.Fields("driver_type").Value
            ' For these driver types the numeric type itself is used as the service name, so
            ' driver_type 12000 issues NET STOP 12000.
            Select Case Val(hold)
                Case 12000, 16000, 18000, 19000, 10020, 24000, 26000
                    ' Prefixing "0" makes an empty or null stop_service read as 0. "0" & "" is
                    ' "0", while "0" & "1" is "01", which Val reads as 1.
                    If Val("0" & rst.Fields("stop_service").Value) = 1 Or fs > 0 Then
                        processid = Shell("NET STOP " & Val(hold))
                    End If
                    If fs = 2 Then
                        ' The batch file is rewritten on each call with a single sc delete line
                        ' for this service, then launched through Shell without waiting for it to
                        ' finish.
                        i = FreeFile()
                        FileOpen(i, LocalPath & "\RemoveService.bat", OpenMode.Output)
                        Print(i, "sc delete " & Val(hold) & vbCrLf)
                        FileClose(i)

                        processid = Shell(LocalPath & "\RemoveService.bat")
                    End If
                Case Else
                    ' Drivers of any other type are asked to finish through a "FIN" request aimed
                    ' at the driver's folder under RemotePath\Drivers.
                    SearchFile = RemotePath & "\Drivers\" & d
                    DynScrn_Req(SearchFile, "FIN")
            End Select
            rst.MoveNext()
        Loop
        rst.Close()
    End Sub

    '__________________________________________________________________________________
    Public Sub Stop_Drivers(ByVal fs As Boolean)
        ' Stops every driver listed for this computer, after first stopping the web service.
        ' Errors are reported by SHOW_ERR and execution continues at the next statement. fs = True
        ' forces NET STOP for service-type drivers regardless of their stop_service flag.
        On Error GoTo St_error
        Dim rst As Recordset
        Dim x As Short
        Dim i As Short
        Dim y As Short
        Dim d As Double
        Dim z As Short
        Dim SearchFile As String = ""
        Dim hold As String = ""
        Dim showserv As String = ""
        Dim not_searchable As Boolean
        Dim loop_count As Short = 0

        d = Shell("NET STOP IS2000_WEB_SERVICE")

        rst = New ADODB.Recordset
        With rst
            .ActiveConnection = is2_global.DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        rst.Open(TSQL("select * from drivers where computer_name = '" & Replace(UCase(ComputerName), "'", "''") & "'"))

        GBL_ERRNUM = 0

        Do Until rst.EOF
            loop_count = loop_count + 1
            If db_err_proc() = True Then
                rst.Close()
                Exit Sub
            End If
            ' driver_id names the driver's folder, RemotePath\Drivers\<id>, which is used both for
            ' the FIN request and for the status files deleted below.
            y = Val("0" & rst.Fields("driver_id").Value)

            SearchFile = RemotePath & "\Drivers\" & y
            showserv = "" & rst.Fields("driver_type").Value
            Select Case Val(showserv)
                Case 12000, 16000, 18000, 19000, 10020, 23000, 24000
                    ' Service Type Drivers
                    If Val("0" & rst.Fields("stop_service").Value) = 1 Or fs = True Then
                        d = Shell("NET STOP " & Val(showserv))
                    End If
                Case 21000, 22000
                    ' Types 21000 and 22000 run as a process named after the type, e.g. 21000.exe,
                    ' and are sent FIN only when such a process exists.
                    If Check_if_Running(showserv & ".exe") > 0 Then
                        DynScrn_Req(SearchFile, "FIN")
                    End If
                Case Else
                    ' Type 11000 runs one process per listen port, named type plus port. With
                    ' tcp_Listen_port 5 the process checked is 11005.exe.
                    If Val(showserv) = 11000 Then
                        showserv = ((Val(showserv)) + (Val("0" & rst.Fields("tcp_Listen_port").Value)))
                    End If
                    If Check_if_Running(showserv & ".exe") > 0 Then
                        DynScrn_Req(SearchFile, "FIN")
                    End If
            End Select
            not_searchable = False
            Select Case showserv
                ' Types in this list are not polled for process exit below. showserv is text
                ' compared with numbers, so "12000" matches 12000, while an 11000 driver renamed
                ' to type plus port matches none of them.
                Case Is = 12000, 16000, 18000, 19000, 22000, 21000, 10020, 23000, 24000, 26000
                    not_searchable = True
            End Select
            ' An empty driver_type ends the whole sub here, so any drivers after that row are not
            ' processed.
            If showserv = "" Then
                rst.Close()
                Exit Sub
            End If
            If not_searchable = False Then
                ' Polls up to 20 times for the driver's process to disappear, calling Wait(0.5)
                ' between tries. Only then is the row's status set to 0 and the files in its
                ' Status folder deleted. If the process is still there after the last try, status
                ' and files are left unchanged.
                For z = 1 To 20
                    If Check_if_Running(showserv & ".exe") = 0 Then
                        rst.Fields("status").Value = 0
                        rst.Update()
                        Kill(RemotePath & "\Drivers\" & y & "\Status\*.*")
                        Exit For
                    End If
                    Wait(0.5)
                Next
            End If
            ' loop_count is raised at the top of each pass and tested after the row is handled, so
            ' at most 101 rows are processed.
            If loop_count > 100 Then
                Exit Do
            End If
            rst.MoveNext()
        Loop
        rst.Close()
        Exit Sub
St_error:
        SHOW_ERR(Err.Number, "")
        ' Resume Next continues with the statement after the one that failed, so one bad row or a
        ' failed Kill does not abort the loop.
        Resume Next
    End Sub

    '__________________________________________________________________________________
    Public Sub Window_Show(ByVal m As String, ByVal o As Short)
        ' Sub used to show or hide the general animation window

        On Error Resume Next

        ' o = 1 shows the window with message m; any other value hides it.
        If o = 1 Then
            show_ani(m)
        Else
            hide_ani()
        End If
    End Sub

    '__________________________________________________________________________________
    Public Function Check_if_Running(ByVal ProcessName As String) As Integer
        ' Strips the extension from the inputted file name, if any
        Dim ProcessCount As Integer
        Dim readdriver As String = ""

        readdriver = ProcessName
        ' Whenever the name contains a dot, the last four characters are cut, so "11005.exe"
        ' becomes "11005". The cut assumes a three-letter extension.
        If InStr(readdriver, ".") <> 0 Then
            readdriver = Left(readdriver, Len(readdriver) - 4)
        End If
        ' Lets grab the amount of processes running which have the given name
        Try
            ' GetUpperBound(0) is -1 when no process matches, so the count comes out as 0; any
            ' exception also gives 0.
            ProcessCount = Process.GetProcessesByName(readdriver).GetUpperBound(0) + 1
        Catch ex As Exception
            ProcessCount = 0
        End Try
        Return ProcessCount
    End Function

    '__________________________________________________________________________________
    Public Function Driver_Running(ByVal Driver_ID As Short, ByVal Driver_Type As String) As Boolean
        ' Returns True if the driver process is running
        On Error Resume Next
        Dim Readdriver As String = ""

        ' The Integer count converts to Boolean, so any running instance gives True.
        If Check_if_Running(Driver_Type & ".exe") Then
            Return True
        End If
        Return False
    End Function
    '__________________________________________________________________________________
    Public Function Region_Check(ByVal adr As String, ByVal myRegions As String) As Boolean
        ' False - No Region Acccess
        ' True - Card Region is Flagged
        On Error Resume Next
        Dim rst As Recordset
        Dim r As Short
        Dim x As Short
        Dim not_show As Boolean = False
        Dim slt As String = ""
        Dim cture As String = ""
        cture = adr
        ' The address is cut before its second dot, so "12.34.56" becomes "12.34". With fewer than
        ' two dots it is used whole.
        x = InStr(cture, ".")
        If x <> 0 Then
            x = InStr(x + 1, cture, ".")
            If x <> 0 Then
                cture = Left(cture, x - 1)
            End If
        End If

        Region_Check = False
        rst = New ADODB.Recordset

        With rst
            .ActiveConnection = is2_global.DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        rst.Open(TSQL("select top 1 region_id from regions where address = '" & Replace(cture, "'", "''") & "'"))
        If rst.EOF = False Then
            r = Val("" & rst.Fields("region_id").Value)
            ' myRegions holds one flag character per region id, starting at position 1. With
            ' myRegions "0101" and r = 2 the character is "1" and access is granted. When no row
            ' matches, the result stays False.
            If Mid(myRegions, r, 1) = "1" Then
                Region_Check = True
            Else
                Region_Check = False
            End If
        End If
        rst.Close()
    End Function
    '__________________________________________________________________________________
    Public Function Region_Return(ByVal adr As String) As Short
        ' Returns the CARD region number indicated by the carderial number
        On Error Resume Next
        Dim rst As Recordset
        Region_Return = 0
        Dim v() As String

        ' Split keeps only the first two dot-separated parts, as Region_Check does: "12.34.56"
        ' gives "12.34". An address without a dot is used unchanged.
        v = Split(adr, ".")
        If UBound(v) >= 1 Then
            adr = v(0) & "." & v(1)
        End If
        'DO NOT USE CARD_REGION. Use REGIONS TABLE
        rst = New ADODB.Recordset
        'Add-Ons
        With rst
            .ActiveConnection = is2_global.DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        rst.Open(TSQL("select top 1 region_id from regions where address = '" & Replace(adr, "'", "''") & "'"))
        If rst.EOF = False Then
            ' The region_id text is converted to the Short result; when no row matches, the
            ' function keeps its initial 0.
            Region_Return = "" & rst.Fields("region_id").Value
            rst.Close()
        Else
            rst.Close()
        End If
    End Function

    '__________________________________________________________________________________
    Public Function Log_Type_Return(ByVal EVT_ID As String) As Short
        ' Returns the log_type from the event_descriptions table
        On Error Resume Next
        Dim rst As Recordset
        Log_Type_Return = 0

        rst = New ADODB.Recordset
        'Add-Ons
        With rst
            .ActiveConnection = is2_global.DB_Access
            .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        ' event_id is compared as a quoted string with single quotes doubled; an unknown event
        ' leaves the result 0.
        rst.Open(TSQL("select top 1 log_type from event_descriptions where event_id = '" & Replace(EVT_ID, "'", "''") & "'"))
        If rst.EOF = False Then
            Log_Type_Return = "" & rst.Fields("log_type").Value
            rst.Close()
        Else
            rst.Close()
        End If
    End Function
    '__________________________________________________________________________________
    Public Function Email_Return(ByVal EVT_ID As String) As String
        ' Returns the email from the event_descriptions table
        On Error Resume Next
        Dim rst As ADODB.Recordset
        Email_Return = ""
        rst = New ADODB.Recordset

        'Add-Ons
        With rst
            .ActiveConnection = is2_global.DB_Access
            .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        ' An event with no row, or a null email, returns an empty string.
        rst.Open(TSQL("select top 1 email from event_descriptions where event_id = '" & Replace(EVT_ID, "'", "''") & "'"))
        If rst.EOF = False Then
            Email_Return = "" & rst.Fields("email").Value
        End If
        rst.Close()
    End Function
    '__________________________________________________________________________________
    Public Function Region_Description(ByVal r As Short) As String
        ' Returns the description of the inputted Card region
        On Error Resume Next
        Dim rst As ADODB.Recordset
        Region_Description = ""

        'DONT USE CARD REGION. ONLY USE REGIONS TABLE
        rst = New ADODB.Recordset

        'Add-Ons
        With rst
            .ActiveConnection = is2_global.DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        ' region_id is numeric and concatenated directly; an unknown region yields an empty
        ' description.
        rst.Open(TSQL("select top 1 description from region_descriptions where region_id = " & r))
        If rst.EOF = False Then
            Region_Description = "" & rst.Fields("description").Value
        Else
            Region_Description = ""
        End If
        rst.Close()
    End Function
    '__________________________________________________________________________________
    Public Sub Erase_RKSN()
        ' Erases the communication encyrption from the DB_Ver table
        On Error Resume Next
        Dim rst As ADODB.Recordset


        rst = New ADODB.Recordset
        With rst
            .ActiveConnection = is2_global.DB_Access
            .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        ' Only the first DB_Ver row is blanked. If the table has no rows, the field assignment
        ' fails and is skipped under On Error Resume Next.
        rst.Open(TSQL("select top 1 * from DB_Ver"))
        rst.Fields("rksn").Value = ""
        rst.Update()
        rst.Close()
    End Sub
    '__________________________________________________________________________________
    Public Function Read_RKSN() As String
        Read_RKSN = ""
        ' Returns the current comunication encryption
        On Error Resume Next
        Dim rst As ADODB.Recordset

        rst = New ADODB.Recordset
        With rst
            .ActiveConnection = is2_global.DB_Access
            .CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
        End With

        rst.Open(TSQL("select top 1 rksn from DB_Ver"))
        Read_RKSN = ""
        ' A null column is first read as an empty string, then passed through xKeyShow with key
        ' "IMY", the counterpart of the xKeyHide call in Write_RKSN.
        Read_RKSN = xKeyShow("" & rst.Fields("rksn").Value, "IMY")
        rst.Close()
    End Function
    '__________________________________________________________________________________
    Public Sub Write_RKSN(ByVal d As String)
        ' Changes the communication encryption
        On Error GoTo RKSN_error
        Dim xrksn As String = ""
        xrksn = xKeyHide(d, "IMY")
        ' The UPDATE has no WHERE clause, so every db_ver row receives the new value, while
        ' Read_RKSN reads only the first row.
        is2_global.DB_Access.Execute(TSQL("UPDATE db_ver SET [rksn] = '" & Replace(xrksn, "'", "''") & "'"))
        Exit Sub
RKSN_error:
        Resume Next
    End Sub
    '__________________________________________________________________________________
    Public Sub Broadcast_Refresh(ByVal Module_ID As Integer, ByVal Global_ID As Integer)
        ' Send a refresh for a global number with the inputted module number
        ' to all workstations that are online
        'Use when a global item such as acl has been updated
        On Error Resume Next

        Dim rst As Recordset
        Dim f As Short
        Dim s As String = ""
        Dim message As String = ""

        s = RemotePath & "\Workstations\"
        ' Dir with vbDirectory lists the entries of the Workstations folder, one per call. Dir()
        ' with no arguments returns the next entry, and "" ends the loop.
        message = Dir(s, vbDirectory)

        Do Until message = ""
            Select Case (UCase(message))
                ' Skipping this computer's own folder means the sender never refreshes itself.
                Case ".", "..", UCase(ComputerName)
                    'Do nothing since we cannot send users a message
                Case Else
                    ' Each other workstation folder gets a file named Module_Global.cm0 holding
                    ' one line. For module 5 and global 12 this is 5_12.cm0 containing rf:5:12,
                    ' and an existing file of that name is overwritten.
                    f = FreeFile()
                    'open the file
                    FileOpen(f, s & message & "\" & Module_ID & "_" & Global_ID & ".cm0", OpenMode.Output)
                    'write the information to the file
                    PrintLine(f, "rf" & ":" & Module_ID & ":" & Global_ID)
                    'close the file
                    FileClose(f)
            End Select

            message = Dir()
        Loop

    End Sub
    '__________________________________________________________________________________
    Public Sub write_wks(ByVal valname As String)
        On Error GoTo err_out
        Dim Filename As String = ""
        Dim return_code As Integer
        Dim section As String = ""
        Dim Key As String = ""
        Dim Value As String = ""

        ' The status file sits in this computer's own folder under RemotePath\Workstations, in its
        ' Status section.
        Filename = RemotePath & "\Workstations\" & ComputerName & "\s.sts"
        section = "Status"
        Key = "Module"
        ' Both the fixed module value and the ID are stored encrypted with iEncrypt and key "IMY",
        ' so readers must decrypt them, as read_info does when Enc is True.
        Value = iEncrypt("11039", "IMY")
        return_code = WritePrivateProfileString(section, Key, Value, Filename)
        Key = "ID"
        Value = iEncrypt(valname, "IMY")
        return_code = WritePrivateProfileString(section, Key, Value, Filename)

        Exit Sub
err_out:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub
    '__________________________________________________________________________________

    Public Sub write_pro(ByVal APPname As Short, ByVal keyname As String, ByVal valname As String, Optional ByVal f As String = "")
        On Error GoTo err_out
        Dim Filename As String = ""
        Dim return_code As Integer
        Dim section As String = ""
        Dim Key As String = ""
        Dim Value As String = ""
        ' An explicit file name f overrides the profile file held in Pro_File; both live under
        ' RemotePath\profiles.
        If f <> "" Then
            Filename = RemotePath & "\profiles\" & f
        Else
            Filename = RemotePath & "\profiles\" & Pro_File
        End If

        ' The section is APPname as text, so APPname 7 writes to section [7]. The value is
        ' encrypted with iEncrypt and key "IMY".
        section = "" & APPname
        Key = "" & keyname
        Value = iEncrypt(valname, "IMY")
        return_code = WritePrivateProfileString(section, Key, Value, Filename)
        Exit Sub
err_out:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub
    '__________________________________________________________________________________
    Public Function read_info(ByRef Filename As String, ByVal section As String, ByVal Key As String, Optional ByVal Enc As Boolean = False) As String
        On Error Resume Next
        read_info = ""
        Dim return_code As Integer
        Dim nullspaces As String
        Dim x1 As String = ""
        Dim y1 As String = ""
        Dim valreturn As String = ""

        x1 = Key
        y1 = section
        ' GetPrivateProfileString fills the 1024-space buffer and returns the number of characters
        ' copied, which Left uses to drop the padding. Longer values are truncated to fit the
        ' buffer.
        nullspaces = Space(1024)
        ' The read is done under _inilock so concurrent threads do not call the INI API at the
        ' same time.
        SyncLock _inilock
            return_code = GetPrivateProfileString(section, Key, "", nullspaces, Len(nullspaces), Filename)
        End SyncLock

        valreturn = Left(nullspaces, return_code)

        Select Case LCase(section)
            Case "access database specification"
                ' In the access database specification section, a missing or empty key gets a
                ' default. acl_card_max gets 32, precision_access 64, asset_group 0, and any other
                ' key 1.
                If valreturn = "" Then
                    Select Case LCase(Key)
                        Case "acl_card_max"
                            'for old style
                            valreturn = "32"
                        Case "precision_access"
                            valreturn = "64"
                        Case "asset_group"
                            valreturn = "0"
                        Case Else
                            valreturn = "1"
                    End Select
                End If
        End Select
        ' Values are decrypted only when Enc is True and the value is not empty.
        If Enc = True And valreturn <> "" Then
            valreturn = iDecrypt(valreturn, "IMY")
        End If
        Return valreturn
    End Function
    '__________________________________________________________________________________
    Public Function read_hw(ByVal Filename As String, ByVal Key As String) As String
        On Error Resume Next
        read_hw = ""
        Dim return_code As Integer
        Dim nullspaces As String = ""
        Dim myPath As String = ""

        myPath = RemotePath & "\hardware\" & Filename

        nullspaces = Space(512)
        ' Reads the Parameters section of a file under RemotePath\hardware. A missing key returns
        ' "0", the default passed to the call, and the 512-space buffer is trimmed to the returned
        ' length.
        return_code = GetPrivateProfileString("Parameters", Key, "0", nullspaces, Len(nullspaces), myPath)
        read_hw = Left(nullspaces, return_code)
    End Function
End Class
