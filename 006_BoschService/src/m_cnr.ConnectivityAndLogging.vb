' Opens and closes the access and hardware database connections, routes status values to a TCP
' endpoint or to profile files, writes timestamped log lines, and supplies small helpers for
' daylight-saving rule strings, unique tags and binary conversion. Write_Info chooses the
' destination: in driver mode two section names become tagged messages through Send_Data, and
' everything else goes to a profile file. show_err stores Err.Number in gbl_errnum. db_err_proc
' later reads that value and clears it for the codes it recognises. Add_List is the shared log
' sink that the error paths write to.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports ADODB
Imports System.Net.Sockets

Imports IS2000Common.Enums
Imports IS2000Common.Structures
Imports IS2000Common


Partial Module m_cnr


#Region "Declares"

    'Local Variables for SQL Options

#End Region

#Region " Connectivity / Logging Procedures"


    ''' <summary>
    ''' beX = 1 opens both connections, using strings read from the "OS" system settings. It applies
    ''' the application role only when SQL_AppRole and SQL_Server are both 1, then initialises each
    ''' connection in the library. Any other beX closes both connections. Nothing happens in
    ''' standalone mode.
    ''' </summary>
    Sub Set_ConneX(ByVal beX As Short)
        On Error GoTo enable_Error
        Dim t As Short

        If StandAlone_Mode = 0 Then
            OS.Data_Error = False
            If beX = 1 Then
                DB_CNX.StrCnn = ""
                DB_Access = New ADODB.Connection()
                DB_CNX.Cnn_Access = OS.IS2_Lib.ReadSys1("OS", "Cxn_Access_Control")
                DB_Access.Open(DB_CNX.Cnn_Access, DB_UserName, DB_Password, ADODB.ConnectOptionEnum.adConnectUnspecified)
                If SQL_AppRole = 1 And SQL_Server = 1 Then
                    OS.IS2_Lib.AppRole_Set(DB_Access, DB_AppName, DB_AppPassword)
                End If

                DB_Hardware = New ADODB.Connection()
                DB_CNX.Cnn_Hardware = OS.IS2_Lib.ReadSys1("OS", "Cxn_Hardware")
                DB_Hardware.Open(DB_CNX.Cnn_Hardware, DB_UserName, DB_Password, ADODB.ConnectOptionEnum.adConnectUnspecified)
                If SQL_AppRole = 1 And SQL_Server = 1 Then
                    OS.IS2_Lib.AppRole_Set(DB_Hardware, DB_AppName, DB_AppPassword)
                End If

                OS.IS2_Lib.Init_CXN("access", 1, 1)

                OS.IS2_Lib.Init_CXN("hardware", 1, 1)

            Else
                DB_Access.Close()
                DB_Hardware.Close()

            End If
        End If

        Exit Sub

enable_Error:
        err_Log("Data Error occured in Set_Connex")

        If OS.Display_MCS Then
            Add_List("!!!!!!  Data Error " & Err.Number & "- " & Err.Description)
        End If

        t = FreeFile()
        ' When opening, the error time is stamped to the minute and the sub ends, so connections
        ' later in the sequence stay unopened. When closing, Resume Next lets the second Close run
        ' even if the first one fails.
        If t > 0 And beX = 1 Then

            If OS.Data_Error_Time <> Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm") Then

                OS.Data_Error_Time = Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm")

            End If

        Else
            Resume Next

        End If

    End Sub


    ''' <summary>
    ''' Each call makes a new TCP connection to Web_IP:SDK_Port, writes the message as ASCII and
    ''' closes the connection in Finally. Connect or write failures pass to the caller.
    ''' </summary>
    Public Sub Send_Data(ByVal strMsg As String)

        Dim client As TcpClient
        Dim stream As NetworkStream

        client = New TcpClient()
        Try
            client.Connect(Web_IP, CInt(SDK_Port))
            stream = client.GetStream()
            Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(strMsg)
            stream.Write(bytes, 0, bytes.Length)
        Finally
            client.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Section names are matched case-insensitively. Errors, including TCP failures from Send_Data,
    ''' are swallowed by the handler below.
    ''' </summary>
    Public Sub Write_Info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal DB As String)
        On Error GoTo err_section
        Dim buf As String = ""

        If DriverMode = 1 Then
            Select Case LCase(APPname)
                Case "status_controllers"
                    ' The controller number is the numeric value of DB's last three characters;
                    ' "0" is prefixed so a non-numeric tail gives 0. For example, Driver_ID 7 and
                    ' DB "ctl005" give "<controller> 7.5 fld=dta</controller>" followed by a
                    ' carriage return.
                    Send_Data("<controller> " & Driver_ID & "." & Val("0" & Microsoft.VisualBasic.Right(DB, 3)) & " " & fld & "=" & dta & "</controller>" & Chr(13))
                Case "status_drivers"
                    Send_Data("<driver> " & Driver_ID & " " & fld & "=" & dta & "</driver>" & Chr(13))
                Case Else
                    ' Profile files are resolved under LocalPath, whereas Write_Info2 takes a full
                    ' file name.
                    buf = LocalPath & "\" & DB
                    WritePrivateProfileStringIS(APPname, fld, dta, buf)
            End Select
        Else
            buf = LocalPath & "\" & DB
            WritePrivateProfileStringIS(APPname, fld, dta, buf)
        End If


        Exit Sub

err_section:
        Resume Next

    End Sub

    Public Sub Write_Info2(ByVal APPname As String, ByVal fld As String, ByVal dta As String, ByVal filename As String)

        On Error GoTo Write_Error
        WritePrivateProfileStringIS(APPname, fld, dta, filename)

        Exit Sub

Write_Error:
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns twelve space-separated fields: start year, month, day, 2, 0, 0, then end year,
    ''' month, day, 1, 0, 0. Mode 1 runs from the second Sunday of March to the first Sunday of
    ''' November. Mode 2 runs from the first Sunday of October to the first Sunday of April in the
    ''' next year. Modes 3 to 5 run from the last Sunday of March to the last Sunday of October.
    ''' Mode 6 uses the last Friday of April and of September.
    ''' </summary>
    Public Function DaylightSaving(ByVal Y As Short, ByVal dsm As Short) As String
        Dim strDS As String = "", i As Short, di As Short, D As Short, wk As Short
        On Error Resume Next
        wk = Y
        Select Case dsm
            Case 1
                ' Setting i past the loop bound ends the search at the first match. If no day
                ' matches, or the date conversion fails under Resume Next, di or D stays 0 and is
                ' written as 0.
                For i = 8 To 14
                    If Weekday(CDate("3/" & i & "/" & wk), FirstDayOfWeek.Sunday) = vbSunday Then
                        di = i
                        i = 30
                    End If
                Next
                For i = 1 To 7
                    If Weekday(CDate("11/" & i & "/" & wk), FirstDayOfWeek.Sunday) = vbSunday Then
                        D = i
                        i = 30
                    End If
                Next
                strDS = wk & " 3 " & di & " 2 0 0 " & wk & " 11 " & D & " 1 0 0"
            Case 2
                For i = 1 To 7
                    If Weekday(CDate("10/" & i & "/" & wk), FirstDayOfWeek.Sunday) = vbSunday Then
                        di = i
                        i = 30
                    End If
                Next
                For i = 1 To 7
                    If Weekday(CDate("4/" & i & "/" & (wk + 1)), FirstDayOfWeek.Sunday) = vbSunday Then
                        D = i
                        i = 30
                    End If
                Next
                strDS = wk & " 10 " & di & " 2 0 0 " & wk + 1 & " 4 " & D & " 1 0 0"
            Case 3 To 5
                ' This loop counts down from the month's end, so the first Sunday found is the
                ' last one. The assignment i = 10 drops the counter below 25 and stops the loop.
                For i = 31 To 25 Step -1
                    If Weekday(CDate("3/" & i & "/" & wk), FirstDayOfWeek.Sunday) = vbSunday Then
                        di = i
                        i = 10
                    End If
                Next
                For i = 31 To 25 Step -1
                    If Weekday(CDate("10/" & i & "/" & wk), FirstDayOfWeek.Sunday) = vbSunday Then
                        D = i
                        i = 10
                    End If
                Next
                strDS = wk & " 3 " & di & " 2 0 0 " & wk & " 10 " & D & " 1 0 0"
            Case 6
                For i = 30 To 24 Step -1
                    If Weekday(CDate("4/" & i & "/" & wk), FirstDayOfWeek.Sunday) = vbFriday Then
                        di = i
                        i = 10
                    End If
                Next
                For i = 30 To 24 Step -1
                    If Weekday(CDate("9/" & i & "/" & wk), FirstDayOfWeek.Sunday) = DayOfWeek.Friday Then
                        D = i
                        i = 10
                    End If
                Next
                strDS = wk & " 4 " & di & " 2 0 0 " & wk & " 9 " & D & " 1 0 0"

            Case Else
                ' Unknown modes get a fixed rule set in 1980, which no current year reaches.
                strDS = "1980 1 1 1 0 0 1980 12 1 1 0 0"
        End Select
        DaylightSaving = strDS
    End Function

    Public Function utag() As String
        Dim strid As String
        ' The tick count puts a time-ordered prefix on the tag, and the GUID suffix keeps two tags
        ' made in the same tick distinct.
        strid = System.DateTime.Now.Ticks.ToString & System.Guid.NewGuid().ToString()
        utag = strid
    End Function

    ''' <summary>
    ''' Each character's value is weighted by 2 raised to its distance from the right end, so "101"
    ''' gives 4 + 0 + 1 = 5. Non-numeric characters count as 0. A 16-character string with a leading
    ''' "1" exceeds the Short range.
    ''' </summary>
    Public Function bintodec(ByVal s As String) As Short
        Dim bin_val As Short
        Dim bin_dec As Short
        bin_val = 0
        For bin_dec = 1 To Len(s)
            bin_val = bin_val + Val("0" & Mid(s, bin_dec, 1)) * 2 ^ (Len(s) - bin_dec)
        Next bin_dec
        bintodec = bin_val
    End Function

    ''' <summary>
    ''' Produces exactly eight bits, most significant first, by subtracting 128, 64, ..., 1 whenever
    ''' the result stays non-negative. For example, 5 gives "00000101". Because d is ByRef, the
    ''' caller's variable is left holding the remainder: 0 for inputs from 0 to 255. A negative
    ''' input yields "00000000" and is unchanged.
    ''' </summary>
    Public Function dectobin(ByRef d As Short) As String
        Dim strbits As String
        Dim ck As Short
        strbits = ""
        Dim iter As Short

        strbits = ""


        For iter = 7 To 0 Step -1

            ck = d - (2 ^ iter)
            If ck >= 0 Then
                strbits = strbits & "1"
                d = ck
            Else
                strbits = strbits & "0"
            End If

        Next

        dectobin = strbits

    End Function

    Public Sub show_err(ByVal j As String)
        ' gbl_errnum keeps the code after Err is reset, so db_err_proc can inspect it later.
        gbl_errnum = Err.Number
        Add_List(gbl_errnum & ":  " & j)

        Select Case gbl_errnum

            ' On these two connection errors with SQL Server, the process ends after Shutdown. An
            ' error inside Shutdown itself is only logged, as Shutdown goes on to its own End.
            Case -2147467259, -2147217846

                If SQL_Server = 1 And errName <> "err_MDIForm_Unload" Then
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.Error, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") _
                                      & " - ERROR: SQL DISCONNECT ! SHUTTING DOWN")
                    Shutdown()
                    End
                End If
        End Select

    End Sub

    Public Sub Add_List(ByVal m As String)
        On Error Resume Next
        Dim logID As Integer

        ' Logging happens only in debug mode. The file is opened and closed for every line, in
        ' append mode, and write failures are ignored.
        If Debug_Mode > 0 Then

            logID = FreeFile()
            FileOpen(logID, RemotePath & "\Drivers\" & Driver_Num & "-" & Driver_ID & ".log", OpenMode.Append)
            If ZULU_Time = 0 Then
                PrintLine(logID, "(" & Now.ToString("MM/dd/yyyy") & "  " & Now.ToString("HH:mm:ss") & ")  " & m)
            Else
                ' In zulu mode, the Get_GMT offset in seconds is subtracted from local time before
                ' formatting.
                GMT = Get_GMT()
                PrintLine(logID, "(" & DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy") & "  " & DateAdd(DateInterval.Second, -GMT, Now).ToString("HH:mm:ss") & ")  " & m)

            End If
            FileClose(logID)
        End If

    End Sub

    ''' <summary>
    ''' Same line format as Add_List, but it always writes, whatever the debug mode, to a single
    ''' test.log under RemotePath.
    ''' </summary>
    Public Sub Test_Log(ByVal m As String)
        On Error Resume Next
        Dim logID As Integer


        logID = FreeFile()
        FileOpen(logID, RemotePath & "\test.log", OpenMode.Append)
        If ZULU_Time = 0 Then
            PrintLine(logID, "(" & Now.ToString("MM/dd/yyyy") & "  " & Now.ToString("HH:mm:ss") & ")  " & m)
        Else
            GMT = Get_GMT()
            PrintLine(logID, "(" & DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy") & "  " & DateAdd(DateInterval.Second, -GMT, Now).ToString("HH:mm:ss") & ")  " & m)

        End If
        FileClose(logID)

    End Sub

    ''' <summary>
    ''' Returns True for the listed codes, logs them and resets gbl_errnum to 0 so the same error is
    ''' not handled twice. Any other code returns False and leaves gbl_errnum set.
    ''' </summary>
    Public Function db_err_proc() As Boolean

        'DB Error Codes
        Dim Err_Code As Integer = gbl_errnum
        Select Case Err_Code

            Case 91, 3420, 3704, -2147217864
                db_err_proc = True
                Add_List("*** DB Error " & gbl_errnum & " Procedure ***")
                gbl_errnum = 0
            Case Else
                db_err_proc = False
        End Select
    End Function
#End Region



End Module
