' Opens and closes two ADODB connections, writes INI values, drops encoded event and alarm files
' into a remote Events folder, builds daylight-saving rule strings, converts between 8-bit binary
' strings and numbers, and appends timestamped lines to log files. Error handling is shared
' through gbl_errnum: show_err stores Err.Number there, and db_err_proc later reads it and clears
' it for a fixed set of database codes. Set_ConneX must be called with 1 before the connections
' are used and with any other value to close them. It does nothing at all while StandAlone_Mode is
' nonzero.
Imports ADODB
Imports IS2000Common
Imports IS2000Common.Enums
Partial Module m_cnr




    ''' <summary>
    ''' A beX of 1 opens both connections and any other value closes them. Each connection string
    ''' comes from the "OS" section through readsys2 and is kept in DB_CNX, and each connection uses
    ''' the same user name and password.
    ''' </summary>
    Public Sub Set_ConneX(ByVal beX As Short)
        On Error GoTo errhandler
        If StandAlone_Mode = 0 Then
            Data_Error = False
            If beX = 1 Then
                DB_CNX.StrCnn = ""
                DB_Access = New ADODB.Connection

                DB_CNX.Cnn_Access = CStr(IS2_Lib.readsys2("OS", "Cxn_Access_Control")) ' Read access DSN from IMOS.INI
                DB_Access.Open(DB_CNX.Cnn_Access, DB_UserName, DB_Password)

                ' The application role is set right after Open and before any other use, and only
                ' when both flags equal 1.
                If SQL_AppRole = 1 And SQL_Server = 1 Then
                    IS2_Lib.AppRole_Set(DB_Access, DB_AppName, DB_AppPassword)
                End If

                DB_Hardware = New ADODB.Connection
                DB_CNX.Cnn_Hardware = CStr(IS2_Lib.readsys2("OS", "Cxn_Hardware")) ' Read access DSN from IMOS.INI
                DB_Hardware.Open(DB_CNX.Cnn_Hardware, DB_UserName, DB_Password)

                If SQL_AppRole = 1 And SQL_Server = 1 Then
                    IS2_Lib.AppRole_Set(DB_Hardware, DB_AppName, DB_AppPassword)
                End If

                ' Init_CXN runs only after both connections are open and both app roles are set.
                IS2_Lib.Init_CXN("access", 1)
                IS2_Lib.Init_CXN("hardware", 1)

            Else
                ' If Access fails to close, the handler's Resume Next still lets the Hardware
                ' close run, because beX is not 1 here.
                DB_Access.Close()
                DB_Hardware.Close()
            End If
        End If

        Exit Sub

errhandler:
        err_Log("Data Error occured in Set_Connex")
        If Display_MCS Then
            Add_List("!!!!!!  Data Error " & Err.Number & "- " & Err.Description)
        End If
        Dim FreeNo As Short = FreeFile()
        ' On the open path a failure records the minute and leaves the sub, so the remaining open
        ' steps are skipped. On the close path execution continues with the next statement.
        If FreeNo > 0 And beX = 1 Then
            If Data_Error_Time <> Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm") Then
                Data_Error_Time = Now.ToString("MM/dd/yyyy") & ":" & Now.ToString("hh:mm")
            End If
            Exit Sub
        End If
        Resume Next
    End Sub

    ''' <summary>
    ''' A DB without a leading backslash gets one added, so "cfg.ini" becomes LocalPath &amp;
    ''' "\cfg.ini". Any write error is ignored.
    ''' </summary>
    Public Sub Write_Info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal DB As String)
        Dim DBname As String
        Dim I As Integer
        On Error GoTo errhandler
        DBname = ""
        If Left(DB, 1) = "\" Then
            DBname = LocalPath & DB
        Else
            DBname = LocalPath & "\" & DB
        End If

        I = WritePrivateProfileString(APPname, fld, dta, DBname)
        Exit Sub
errhandler:
        Resume Next
    End Sub
    ''' <summary>
    ''' Same write as Write_Info, but filename is used as given, with no LocalPath prefix.
    ''' </summary>
    Public Sub Write_Info2(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByVal filename As String)
        Dim I As Integer
        On Error GoTo errhandler
        I = WritePrivateProfileString(APPname, fld, dta, filename)
        Exit Sub
errhandler:
        Resume Next
    End Sub
    ''' <summary>
    ''' An o of 0 makes an .evn file and any other value an .aln file. The utag number keeps the
    ''' names distinct until the counter wraps. There is no error handler, so file failures reach
    ''' the caller.
    ''' </summary>
    Public Sub Write_EventAlarm(ByVal msg As String, ByVal o As Short)
        Dim CommonFileName As String = ""
        Dim fn As String = ""
        Dim FreeNo As Short = FreeFile()
        If FreeNo > 0 Then
            If o = 0 Then
                CommonFileName = Driver_ID & "_" & utag() & ".evn"
            Else
                CommonFileName = Driver_ID & "_" & utag() & ".aln"
            End If
            ' The message is passed through xKeyHide with key "IMY" before it is written.
            fn = IS2_Lib.xKeyHide(msg, "IMY")
            FileOpen(FreeNo, LocalPath & "\" & CommonFileName, OpenMode.Output)
            PrintLine(FreeNo, fn)
            FileClose(FreeNo)
            ' The file is built locally, copied to RemotePath\Events, and then the local copy is
            ' deleted.
            FileCopy(LocalPath & "\" & CommonFileName, RemotePath & "\Events\" & CommonFileName)
            Kill(LocalPath & "\" & CommonFileName)
        End If
    End Sub
    ''' <summary>
    ''' Returns twelve space-separated numbers: start year, month, day and hour 2, then end year,
    ''' month, day and hour 1. With On Error Resume Next, a failed lookup leaves AP or ON_ at 0.
    ''' </summary>
    Public Function DaylightSaving(ByVal Y As Short, ByVal dsm As Short) As String
        Dim t As String
        Dim n As Short
        Dim AP As Short
        Dim ON_ As Short
        t = ""
        ' DateSerial builds each date from numbers, so the result does not depend on the date
        ' culture.
        On Error Resume Next
        n = Y
        Select Case dsm
            Case 1 ' USA (daylight saving time for US & Canada)
                ' This gives the second Sunday of March and the first Sunday of November. For 2024
                ' the result is "2024 3 10 2 0 0 2024 11 3 1 0 0".
                For DoI_1 As Short = 8 To 14
                    If Weekday(DateSerial(n, 3, DoI_1), FirstDayOfWeek.Sunday) = 1 Then
                        AP = DoI_1
                        Exit For
                    End If
                Next
                For DoI_2 As Short = 1 To 7
                    If Weekday(DateSerial(n, 11, DoI_2), FirstDayOfWeek.Sunday) = 1 Then
                        ON_ = DoI_2
                        Exit For
                    End If
                Next
                t = n & " 3 " & AP & " 2 0 0 " & n & " 11 " & ON_ & " 1 0 0"
            Case 2 ' Latin America
                For DoI_1 As Short = 1 To 7
                    If Weekday(DateSerial(n, 10, DoI_1), FirstDayOfWeek.Sunday) = 1 Then
                        AP = DoI_1
                        Exit For
                    End If
                Next
                For DoI_2 As Short = 1 To 7
                    ' The end date is the first Sunday of April in the following year, so the
                    ' period crosses New Year.
                    If Weekday(DateSerial(n + 1, 4, DoI_2), FirstDayOfWeek.Sunday) = 1 Then
                        ON_ = DoI_2
                        Exit For
                    End If
                Next
                t = n & " 10 " & AP & " 2 0 0 " & n + 1 & " 4 " & ON_ & " 1 0 0"
            Case 3, 4, 5
                ' Europe
                For DoI_1 As Short = 31 To 25 Step -1
                    If Weekday(DateSerial(n, 3, DoI_1), FirstDayOfWeek.Sunday) = 1 Then
                        AP = DoI_1
                        Exit For
                    End If
                Next
                For DoI_2 As Short = 31 To 25 Step -1
                    If Weekday(DateSerial(n, 10, DoI_2), FirstDayOfWeek.Sunday) = 1 Then
                        ON_ = DoI_2
                        Exit For
                    End If
                Next
                t = n & " 3 " & AP & " 2 0 0 " & n & " 10 " & ON_ & " 1 0 0"
            Case 6
                ' Egypt
                For DoI_1 As Short = 30 To 24 Step -1
                    ' With Sunday as day 1, 6 is Friday and 5 is Thursday. This gives the last
                    ' Friday of April and the last Thursday of September.
                    If Weekday(DateSerial(n, 4, DoI_1), FirstDayOfWeek.Sunday) = 6 Then
                        AP = DoI_1
                        Exit For
                    End If
                Next
                For DoI_2 As Short = 30 To 24 Step -1
                    If Weekday(DateSerial(n, 9, DoI_2), FirstDayOfWeek.Sunday) = 5 Then
                        ON_ = DoI_2
                        Exit For
                    End If
                Next
                t = n & " 4 " & AP & " 2 0 0 " & n & " 9 " & ON_ & " 1 0 0"
            Case Else ' None '
                t = "1980 1 1 1 0 0 1980 12 1 1 0 0"
        End Select
        DaylightSaving = t
    End Function
    ''' <summary>
    ''' The counter is shared between calls. It returns 1 through 32000, then 0, and then starts
    ''' again.
    ''' </summary>
    Public Function utag() As Integer
        Utag_Counter += 1
        If Utag_Counter > 32000 Then
            Utag_Counter = 0
        End If
        utag = Utag_Counter
    End Function
    Function bintodec(ByVal s As String) As Short
        ' *****************************************************
        ' *  Convert 8-bit Binary string to decimal
        ' ******************************************************
        Dim J As Short
        Dim decnum As Short

        decnum = 0
        For J = 1 To Len(s)
            ' Each character is weighted by 2^(Len-J), so "00000101" gives 4+1=5. Non-digits count
            ' as 0. Sixteen or more 1s overflow Short and raise an error.
            decnum = CShort(decnum + Val("0" & Mid(s, J, 1)) * 2 ^ (Len(s) - J))
        Next J

        bintodec = decnum
    End Function

    ''' <summary>
    ''' Because d is ByRef, the caller's value is reduced as each power is subtracted. A value of 5
    ''' gives "00000101" and leaves d at 0. Any value of 255 or more gives "11111111" and leaves
    ''' d-255. A negative value gives all zeros.
    ''' </summary>
    Function dectobin(ByRef d As Short) As String
        Dim b As String = ""
        Dim c As Short
        Dim bin As String
        Dim t As Short
        bin = ""

        For c = 7 To 0 Step -1  ' Shift right 7 to 0
            t = d - (2 ^ c) ' Test is 2's Cmplmt's positive
            If t >= 0 Then
                bin += "1" ' It is 1's binary
                d = t ' Subtract that off & continue
            Else
                bin += "0"
            End If
        Next

        b = bin

        dectobin = b

    End Function
    Public Sub show_err(ByVal j As String)
        ' The code is kept in gbl_errnum so that db_err_proc can inspect it later.
        gbl_errnum = Err.Number
        Add_List(gbl_errnum & ":  " & j)
        Select Case gbl_errnum
            Case -2147467259, -2147217846 ' SQL; an error inside Shutdown itself is only logged
                ' For these two codes with SQL Server in use, the process logs a disconnect, runs
                ' Shutdown, and then ends.
                If SQL_Server = 1 And errName <> "err_MDIForm_Unload" Then
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.Mustinform, System.DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") & " - ERROR: SQL DISCONNECT ! SHUTTING DOWN")
                    Shutdown()
                    End
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Writes only when Debug_Mode is above 0. The file
    ''' RemotePath\Drivers\&lt;Driver_Num&gt;-&lt;Driver_ID&gt;.log is opened in append mode on
    ''' every call. Any error is ignored.
    ''' </summary>
    Public Sub Add_List(ByVal m As String)
        Dim SF, N As Integer
        On Error Resume Next
        If Debug_Mode > 0 Then
            SF = FreeFile()
            FileOpen(SF, RemotePath & "\Drivers\" & Driver_Num & "-" & Driver_ID & ".log", OpenMode.Append)

            If ZULU_Time = 0 Then
                PrintLine(SF, "(" & Now.ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
            Else
                ' In Zulu mode the timestamp is local time minus GMT seconds, as returned by
                ' Get_GMT.
                GMT = Get_GMT() ''Zulu Time VArg
                PrintLine(SF, "(" & DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
            End If
            N = SF : FileClose(N)
        End If
    End Sub
    ''' <summary>
    ''' Same format as Add_List, but it always writes, and it writes to RemotePath\test.log.
    ''' </summary>
    Public Sub Test_Log(ByVal m As String)
        Dim SF, N As Integer
        On Error Resume Next

        SF = FreeFile()
        FileOpen(SF, RemotePath & "\test.log", OpenMode.Append)
        If ZULU_Time = 0 Then
            PrintLine(SF, "(" & Now.ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
        Else
            GMT = Get_GMT() ''Zulu Time VArg
            PrintLine(SF, "(" & DateAdd(DateInterval.Second, -GMT, Now).ToString("MM/dd/yyyy  HH:mm:ss") & ")  " & m)
        End If
        N = SF : FileClose(N)

    End Sub
    ''' <summary>
    ''' Returns True and resets gbl_errnum to 0 for the four listed codes. A second call then
    ''' returns False until show_err stores a new code. Other codes are left unchanged.
    ''' </summary>
    Public Function db_err_proc() As Boolean
        db_err_proc = False
        Select Case gbl_errnum
            Case 91, 3420, 3704, -2147217864
                db_err_proc = True
                Add_List("*** DB Error " & gbl_errnum & " Procedure ***")
                gbl_errnum = 0
        End Select

    End Function
End Module
