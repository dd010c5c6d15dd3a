' Writes controller password commands for drivers of type 12000, either for every such driver or
' for the single controller named by adr. For each driver row it opens that driver's controllers,
' and for each polled controller it writes a local temp file and then copies it into the driver's
' Commands folder. The process shares state with the rest of the program through is2_global (the
' database connection, the error check and Max_Events) and through the path members RemotePath,
' LocalPath, ComputerName and RandNum.
Option Explicit On

Imports System 
Imports System.Math 
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System.Runtime.CompilerServices
Imports System.Drawing.Imaging
Imports System.DirectoryServices



Partial Public Class LibFunctions

    ''' <summary>
    ''' adr is either "I", meaning all type 12000 drivers, or a controller address whose part before
    ''' the first "." is the driver id. For example, "3.12" selects driver 3.
    ''' </summary>
    Public Sub I_Load_Key(ByVal adr As String)
        Dim rsControllers As ADODB.Recordset
        On Error GoTo L0
        Dim rsDrivers As ADODB.Recordset
        Dim fileNum, charCode, idx, physAddr, ctrlAddr, driverId As Short
        Dim password As String = ""
        Dim driverPath As String = ""
        Dim hexKey As String = ""
        Dim encKey As String = ""

        rsDrivers = New ADODB.Recordset
        rsDrivers.ActiveConnection = is2_global.DB_Hardware
        rsDrivers.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rsDrivers.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rsDrivers.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        If adr = "I" Then
            rsDrivers.Open(TSQL("select * from Drivers where driver_type = '12000'"))
        Else
            ' For adr "3.12", Left returns "3", and Val("03") gives driver id 3. The "0" prefix
            ' makes an empty prefix read as 0.
            driverId = CShort(Val("0" & Left(adr, InStr(adr, ".") - 1)))
            rsDrivers.Open(TSQL("select * from Drivers where driver_id = " & driverId & " and driver_type = '12000'"))
        End If
        is2_global.gbl_errnum = 0
        While Not rsDrivers.EOF
            If is2_global.db_err_proc() Then
                Exit Sub
            End If
            driverId = CShort(Val("0" & rsDrivers.Fields("driver_id").Value))
            driverPath = RemotePath & "\Drivers\" & driverId
            rsControllers = New ADODB.Recordset
            rsControllers.ActiveConnection = is2_global.DB_Hardware
            rsControllers.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rsControllers.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rsControllers.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If adr = "I" Then
                rsControllers.Open(TSQL("select * from controllers where driver_id = " & driverId & " order by controller_address"))
            Else
                ' This branch selects controllers by their address column alone, with quotes
                ' doubled for SQL. The driver id is not part of the filter.
                rsControllers.Open(TSQL("select * from controllers where address = '" & Replace(adr, "'", "''") & "' order by controller_address"))
            End If
            is2_global.gbl_errnum = 0
            ' The loop stops as soon as db_err_proc returns true, and the routine exits without
            ' closing the recordsets.
            While Not rsControllers.EOF
                If is2_global.db_err_proc() Then
                    Exit Sub
                End If
                If rsControllers.Fields("poll").Value = 1 Then
                    ' The global is overwritten for each polled controller, so the last one
                    ' processed sets it. A blank or 0 max_events falls back to 5000.
                    is2_global.Max_Events = Val("0" & rsControllers.Fields("max_events").Value)
                    If is2_global.Max_Events = 0 Then
                        is2_global.Max_Events = 5000
                    End If
                    physAddr = CShort(Val(rsControllers.Fields("physical_address").Value) & "")
                    ctrlAddr = CShort(Val(rsControllers.Fields("controller_address").Value))
                    fileNum = CShort(FreeFile())
                    ' The same temp name is reused for every controller. OpenMode.Output starts
                    ' each file empty.
                    FileOpen(fileNum, LocalPath & "\" & ComputerName & "128bit" & RandNum & ".tmp", OpenMode.Output)
                    If Val("0" & rsControllers.Fields("site").Value) = 1 Then
                        hexKey = ""
                        ' The ini key is padded with "0" characters and cut to exactly 16
                        ' characters.
                        encKey = Left(read_info(RemotePath & "\Drivers\12000.ini", "General", "Encryption_Key", False) & StrDup(16, "0"), 16)
                        Randomize()
                        For idx = 1 To 16
                            charCode = CShort(Asc(Mid(encKey, idx, 1)))
                            ' Each character code is passed through modConv and kept to its last
                            ' two characters, zero-padded on the left. This adds two characters
                            ' per position, giving 32 in all.
                            hexKey = hexKey & Right("00" & modConv.Bin2Hex(modConv.Dec2Bin(charCode & "")), 2)
                        Next
                        password = "" & rsControllers.Fields("password").Value
                        If LTrim(RTrim(password)) = "" Then
                            ' A blank password is sent as the literal NULL. Any other password is
                            ' limited to 16 characters.
                            password = "NULL"
                        Else
                            password = Left(password, 16)
                        End If
                        ' For controller 7 with password abc, the line is: 317 7 "abc" followed by
                        ' a space.
                        PrintLine(fileNum, "317 " & ctrlAddr & " """ & password & """ ")
                    End If
                    FileClose(fileNum)
                    ' Only a file that received a command is copied. For controller 7, the target
                    ' name ends in driver128_D.007.
                    If FileLen(LocalPath & "\" & ComputerName & "128bit" & RandNum & ".tmp") > 0 Then
                        FileCopy(LocalPath & "\" & ComputerName & "128bit" & RandNum & ".tmp", driverPath & "\Commands\" & ComputerName & "driver128_D." & Right("000" & ctrlAddr, 3))
                        Kill(LocalPath & "\" & ComputerName & "128bit" & RandNum & ".tmp")
                    End If
                End If
                rsControllers.MoveNext()
            End While
            rsDrivers.MoveNext()
        End While
        ' If no driver row was read, rsControllers was never assigned, so Close raises error 91.
        ' The handler shows that error and then leaves the routine instead of resuming.
        rsControllers.Close()
        rsDrivers.Close()
        Exit Sub
L0:
        is2_global.SHOW_ERR(Err.Number, Err.Description)
        If Err.Number = 91 Then
        Else
            ' Any other error is shown and execution continues at the following statement.
            Resume Next
        End If
    End Sub

End Class
