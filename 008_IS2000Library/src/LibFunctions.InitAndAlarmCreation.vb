' Stores the installation's database and path settings, opens the library's shared ADODB
' connections, and records alarms. Init_OEM writes each setting twice through WriteSys2, with a
' last argument of 0 and of 1. It then calls Init_CXN, which reads the settings back through
' ReadSys2 for a chosen suffix and opens or closes one named connection. init only reloads the
' paths and the debug flag. Create_Alarm writes through DB_Alarms, so Init_CXN("alarms", 1) must
' have opened that connection first.
Imports System.IO
Imports System.Security.Cryptography
Imports System.DirectoryServices
Imports Microsoft.Win32
Imports ADODB

Partial Public Class LibFunctions
    '-----------------------------------------------------------------------------------------------
    ' Object: LibFunctions
    ' Module: LibFunctions_Init
    '-----------------------------------------------------------------------------------------------

    '---------------------------------------------------------------------------------
    '   SUBROUTINE  init_oem (OEM_Index As Integer, appPath As String, _
    '                         Data_User As String, Data_Password As String, Data_Name As String, Data_Computer as String, _
    '                         Data_Auth As Integer, Data_Type As Integer)
    '---------------------------------------------------------------------------------

    Sub Init_OEM(ByVal OEM_Index As Short, ByVal appPath As String, ByVal Data_User As String, ByVal Data_Password As String, ByVal Data_Name As String, ByVal Data_Computer As String, ByVal Data_Auth As Short, ByVal Data_Type As Short)
        ' Any failing registry write, read or connection open is skipped, and the remaining steps
        ' still run. The caller gets no error back.
        On Error Resume Next

        ' SET DEFAULT FOR ODBC
        Dim OEM_Name As String
        Dim OEM_Label As String = ""
        Dim xPath As String

        xPath = "HKEY_LOCAL_MACHINE"
        ' The same index goes to both the machine and user hives. A machine hive write needs
        ' elevated rights, and a refused write is skipped silently.
        My.Computer.Registry.SetValue(xPath & "\SOFTWARE\Microsoft", "OEM_Index", CStr(OEM_Index) & "")

        xPath = "HKEY_CURRENT_USER"
        My.Computer.Registry.SetValue(xPath & "\SOFTWARE\Microsoft", "OEM_Index", CStr(OEM_Index) & "")

        ' Only indices 0, 7 and 10 set a name and label. Any other index leaves OEM_Name
        ' unassigned and OEM_Label empty.
        Select Case OEM_Index
            Case 0
                OEM_Name = "JALBELIX Corporation"
                OEM_Label = "IS2000"
            Case 7
                OEM_Name = "JALBELIX Corporation"
                OEM_Label = "DraroNex"
            Case 10
                OEM_Name = "Bellarel"
                OEM_Label = "Symphony AC"
        End Select

        ' An empty appPath keeps the previously stored paths. Otherwise RemotePath is appPath plus
        ' "\Data", so "C:\App" gives "C:\App\Data".
        If appPath <> "" Then
            ' Every setting is written with both 0 and 1 as the last argument. The Suffix argument
            ' of Init_CXN selects which copy is read back.
            WriteSys2("OS", "LocalPath", appPath, 0)
            WriteSys2("OS", "LocalPath", appPath, 1)

            WriteSys2("OS", "RemotePath", appPath & "\Data", 0)
            WriteSys2("OS", "RemotePath", appPath & "\Data", 1)
        End If

        ' The paths are read back from storage rather than taken from appPath, so an empty appPath
        ' still yields the stored values.
        LocalPath = ReadSys1("OS", "LocalPath")
        RemotePath = ReadSys1("OS", "RemotePath")

        ComputerNameAPI()

        ' Init_CXN reloads this value. A nonzero value makes it pass the stored username and
        ' password, and makes the other databases reuse the access connection string.
        SQL_Server = Data_Type
        ' The app role starts switched off. Init_CXN calls AppRole_Set only when SQL_AppRole and
        ' SQL_Server are both 1.
        SQL_AppRole = 0                                    ' SQL Server Application Role

        Pro_File = "admin.prx"

        WriteSys2("OS", "SQL_Server", CStr(SQL_Server) & "", 0)
        WriteSys2("OS", "SQL_Server", CStr(SQL_Server) & "", 1)

        WriteSys2("OS", "SQL_AppRole", CStr(SQL_AppRole) & "", 0)
        WriteSys2("OS", "SQL_AppRole", CStr(SQL_AppRole) & "", 1)

        '-------------------------------------------------------------------------------------------
        ' Set ODBC - Database Source 
        WriteSys2("OS", "Database_UserName", Data_User, 0)
        WriteSys2("OS", "Database_UserName", Data_User, 1)

        ' The password is stored after xKeyHide transforms it. Init_CXN passes the stored value
        ' through iDecrypt before using it.
        WriteSys2("OS", "Database_Passwordn", xKeyHide(Data_Password, "KEY_PLACEHOLDER"), 0)
        WriteSys2("OS", "Database_Passwordn", xKeyHide(Data_Password, "KEY_PLACEHOLDER"), 1)

        WriteSys2("OS", "Database", Data_Name, 0)
        WriteSys2("OS", "Database", Data_Name, 1)

        WriteSys2("OS", "SQL_Server_ComputerName", Data_Computer, 0)
        WriteSys2("OS", "SQL_Server_ComputerName", Data_Computer, 1)

        WriteSys2("OS", "Database_Auth", CStr(Data_Auth) & "", 0)
        WriteSys2("OS", "Database_Auth", CStr(Data_Auth) & "", 1)

        '----------------------------------------------------------------------------------------
        ' 2011 - Set ADO Connection String

        Dim xConnect As String
        ' Data_Auth 0 omits any authentication clause, so credentials come from the Open call. Any
        ' other value adds Trusted_Connection=Yes. For example, "SRV1" and "DB1" give
        ' "Provider=MSOLEDBSQL;Data Source=SRV1;Initial Catalog=DB1".
        If Data_Auth = 0 Then
            xConnect = "Provider=MSOLEDBSQL;Data Source=" & Data_Computer & ";Initial Catalog=" & Data_Name
        Else
            xConnect = "Provider=MSOLEDBSQL;Data Source=" & Data_Computer & ";Initial Catalog=" & Data_Name & ";Trusted_Connection=Yes;"
        End If

        ' One string goes to all five connection keys. Init_CXN reads the non-access keys only
        ' when SQL_Server is 0.
        WriteSys2("OS", "Cxn_Access_Control", xConnect, 0)
        WriteSys2("OS", "Cxn_Access_Control", xConnect, 1)

        WriteSys2("OS", "Cxn_Hardware", xConnect, 0)
        WriteSys2("OS", "Cxn_Hardware", xConnect, 1)

        WriteSys2("OS", "Cxn_Alarms", xConnect, 0)
        WriteSys2("OS", "Cxn_Alarms", xConnect, 1)

        WriteSys2("OS", "Cxn_Events", xConnect, 0)
        WriteSys2("OS", "Cxn_Events", xConnect, 1)

        WriteSys2("OS", "Cxn_Audits", xConnect, 0)
        WriteSys2("OS", "Cxn_Audits", xConnect, 1)

        ' Access must open before hardware. When SQL_Server is nonzero, the hardware connection
        ' copies Cnn_Access. Both calls read the copies written with suffix 1.
        Init_CXN("access", 1, 1)
        Init_CXN("hardware", 1, 1)

        ' 2012 Sept 10
        '----------------------------------------------------------------------------------------
        Web_IP = Read_Data("Global_Settings", 1, "WebIP")
        ' Prefixing "0" turns an empty setting into 0, while "8080" becomes "08080" and so 8080.
        SDK_Port = CInt(Val("0" & Read_Data("Global_Settings", 1, "SDK_Port")))

        ' A missing or zero port falls back to 5371.
        If SDK_Port = 0 Then SDK_Port = 5371

    End Sub


    '---------------------------------------------------------------------------------
    '   SUBROUTINE  Init
    '---------------------------------------------------------------------------------
    Sub init()

        ' Nothing is written here; paths are loaded from storage as they stand.
        On Error Resume Next

        LocalPath = ReadSys1("OS", "LocalPath")
        RemotePath = ReadSys1("OS", "RemotePath")

        ComputerNameAPI()

        'the flag gdebug_mode is equivalent to now debug_mode in global_settings. reads from ini file just once in this application


        Dim xdebug As String = "0"
        ' The debug flag is read from an ini file under RemotePath, so the paths must be loaded
        ' first. The "0" prefix turns a missing key into 0, and "1" becomes "01", which gives 1.
        gDebug_Mode = CShort(Val(xdebug & read_info(RemotePath & "\Drivers\12000.ini", "General", "Debug_Mode", False)))
        _inilock = New Object

    End Sub


    '---------------------------------------------------------------------------------
    '   SUBROUTINE  Init_CXN (DB As String, Open As Integer)
    '---------------------------------------------------------------------------------
    Sub Init_CXN(ByVal DB As String, ByVal Open As Short, Optional ByVal Suffix As Integer = 0)

        ' The handler reports through SHOW_ERR and resumes at the next statement. A failed Open
        ' therefore still goes on to the AppRole_Set check.
        On Error GoTo Error_Handler

        ' On the close path (Open not 1) the credentials stay empty, and no settings are read.
        Dim DB_User As String = ""
        Dim DB_Password As String = ""

        '----------------------------------------------------------------------------------------------------------------------------
        ' Get UserName/Password
        If Open = 1 Then
            ' This overrides any SQL_Server value set earlier. If the stored text cannot convert,
            ' the handler resumes and SQL_Server keeps its previous value.
            SQL_Server = CShort(ReadSys2("OS", "SQL_Server", Suffix))

            '----------------------------------------------------------------------------------------------------------------------------
            ' Get SQL_AppRole and AppName if used
            SQL_AppRole = CInt(Val("0" & ReadSys2("OS", "SQL_AppRole", Suffix)))             ' Added in 1.8.1
            DB_AppName = ReadSys2("OS", "Database_AppName", Suffix)
            ' The app role password is read with xKeyShow, unlike the database password below.
            DB_AppPassword = xKeyShow(ReadSys2("OS", "Database_AppPassword", Suffix), "KEY_PLACEHOLDER")

            ' With SQL_Server 0, the user and password stay empty, so authentication depends only
            ' on the connection string.
            If SQL_Server <> 0 Then
                DB_User = ReadSys2("OS", "Database_UserName", Suffix)
                DB_Password = ReadSys2("OS", "Database_Passwordn", Suffix)
                DB_Password = iDecrypt(DB_Password, "KEY_PLACEHOLDER", "", "SHA1", 2, "@1B2c3D4e5F6g7H8", 256)
            Else
                DB_User = ""
                DB_Password = ""
            End If
        End If

        ' LCase makes the name case-insensitive, so "Access" and "ACCESS" match.
        Select Case LCase(DB)
            Case "access" ' -----------------------------------------------------------------------------------------------------
                If Open = 1 Then
                    DB_CNX.Cnn_Access = ReadSys2("OS", "Cxn_Access_Control", Suffix)
                    ' An empty stored string falls back to a bare name. ADO treats a string
                    ' without "=" as a data source name.
                    If DB_CNX.Cnn_Access = "" Then DB_CNX.Cnn_Access = "RDO_Access"
                    DB_Access = New ADODB.Connection
                    ' 2010 - changed from trusted connection to using username/passwords
                    DB_Access.Open(DB_CNX.Cnn_Access, DB_User, DB_Password)
                    If SQL_AppRole = 1 And SQL_Server = 1 Then AppRole_Set(DB_Access, DB_AppName, DB_AppPassword)
                Else
                    ' Closing uses the connection already held in DB_Access. If it was never
                    ' opened, the error goes to the handler.
                    DB_Access.Close()
                End If

            Case "hardware" ' -----------------------------------------------------------------------------------------------------

                If Open = 1 Then
                    ' With SQL_Server 0, each database has its own stored string. Otherwise the
                    ' access string is reused, so if "access" was not opened first, Cnn_Access is
                    ' empty and "RDO_Hardware" is used.
                    If SQL_Server = 0 Then
                        DB_CNX.Cnn_Hardware = ReadSys2("OS", "Cxn_Hardware", Suffix)
                    Else
                        DB_CNX.Cnn_Hardware = DB_CNX.Cnn_Access
                    End If
                    If DB_CNX.Cnn_Hardware = "" Then DB_CNX.Cnn_Hardware = "RDO_Hardware"
                    DB_Hardware = New ADODB.Connection
                    ' 2010 - changed from trusted connection to using username/passwords
                    DB_Hardware.Open(DB_CNX.Cnn_Hardware, DB_User, DB_Password)
                    If SQL_AppRole = 1 And SQL_Server = 1 Then AppRole_Set(DB_Hardware, DB_AppName, DB_AppPassword)
                Else
                    DB_Hardware.Close()
                End If

            ' The alarms connection follows the same rules as hardware. Create_Alarm depends on it
            ' being open.
            Case "alarms" ' -----------------------------------------------------------------------------------------------------

                If Open = 1 Then
                    If SQL_Server = 0 Then
                        DB_CNX.Cnn_Alarms = ReadSys2("OS", "Cxn_Alarms", Suffix)
                    Else
                        DB_CNX.Cnn_Alarms = DB_CNX.Cnn_Access
                    End If
                    If DB_CNX.Cnn_Alarms = "" Then DB_CNX.Cnn_Alarms = "RDO_Alarms"
                    DB_Alarms = New ADODB.Connection
                    ' 2010 - changed from trusted connection to using username/passwords
                    DB_Alarms.Open(DB_CNX.Cnn_Alarms, DB_User, DB_Password)
                    If SQL_AppRole = 1 And SQL_Server = 1 Then AppRole_Set(DB_Alarms, DB_AppName, DB_AppPassword)
                Else
                    DB_Alarms.Close()
                End If

            ' Events follows the same pattern, falling back to "RDO_Events".
            Case "events" ' -----------------------------------------------------------------------------------------------------

                If Open = 1 Then
                    If SQL_Server = 0 Then
                        DB_CNX.Cnn_Events = ReadSys2("OS", "Cxn_Events", Suffix)
                    Else
                        DB_CNX.Cnn_Events = DB_CNX.Cnn_Access
                    End If
                    If DB_CNX.Cnn_Events = "" Then DB_CNX.Cnn_Events = "RDO_Events"
                    DB_Events = New ADODB.Connection
                    ' 2010 - changed from trusted connection to using username/passwords
                    DB_Events.Open(DB_CNX.Cnn_Events, DB_User, DB_Password)
                    If SQL_AppRole = 1 And SQL_Server = 1 Then AppRole_Set(DB_Events, DB_AppName, DB_AppPassword)
                Else
                    DB_Events.Close()
                End If

            ' Audits follows the same pattern, falling back to "RDO_Audits".
            Case "audits" ' -----------------------------------------------------------------------------------------------------

                If Open = 1 Then
                    If SQL_Server = 0 Then
                        DB_CNX.Cnn_Audits = ReadSys2("OS", "Cxn_Audits", Suffix)
                    Else
                        DB_CNX.Cnn_Audits = DB_CNX.Cnn_Access
                    End If
                    If DB_CNX.Cnn_Audits = "" Then DB_CNX.Cnn_Audits = "RDO_Audits"
                    DB_Audits = New ADODB.Connection
                    ' 2010 - changed from trusted connection to using username/passwords
                    DB_Audits.Open(DB_CNX.Cnn_Audits, DB_User, DB_Password)
                    If SQL_AppRole = 1 And SQL_Server = 1 Then AppRole_Set(DB_Audits, DB_AppName, DB_AppPassword)
                Else
                    DB_Audits.Close()
                End If

            ' "badge" matches but neither opens nor closes anything.
            Case "badge" ' -----------------------------------------------------------------------------------------------------

            ' Any other name is passed through TSQL and opened as a connection string without
            ' credentials. Each open replaces DB_Custom, so only one custom connection is held at
            ' a time.
            Case Else
                If Open = 1 Then
                    DB_Custom = New ADODB.Connection
                    DB_Custom.Open(TSQL(DB))
                Else
                    DB_Custom.Close()
                End If
        End Select

        ' Exit Sub keeps the normal path out of the handler.
        Exit Sub

Error_Handler:
        SHOW_ERR(Err.Number, "Init_CXN:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Either inserts a new active alarm row or adds one to alarmcount on an existing row for the
    ''' same address. It then calls Alarm_Refresh_ALM.
    ''' </summary>
    Sub Create_Alarm(ByVal Address As String, ByVal Address_Description As String, ByVal Event_ID As String, ByVal Event_Description As String, ByVal Name As String, ByVal Data2 As String, ByVal Priority As String)

        On Error GoTo Error_Handler

        Dim myCount As Single
        Dim rs As ADODB.Recordset = New ADODB.Recordset

        ' A keyset cursor with optimistic locking lets AddNew and field changes be saved by
        ' rs.Update.
        rs.ActiveConnection = DB_Alarms
        rs.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        ' Quotes are doubled, so O'Hare becomes O''Hare. The match uses only the address and an
        ' event_id starting with I, PO or DO, whatever Event_ID was passed and whatever the row's
        ' status.
        rs.Open(TSQL("select top 1 * from alarms where address = '" & Replace(Address, "'", "''") & "' and (event_id like 'I%' or event_id like 'PO%' or event_id like 'DO%')"))

        If rs.EOF Then
            rs.AddNew()

            ' The date and time are formatted as text and parsed back by CDate, so the date
            ' follows Date_Format.
            rs.Fields("date").Value = CDate(Now.ToString(Date_Format))
            rs.Fields("time").Value = CDate(Now.ToString("HH:mm:ss"))
            ' The HH pattern is 24-hour, so 14:05:30 is stored as "1405.30".
            rs.Fields("time_num").Value = Now.ToString("HHmm.ss")
            rs.Fields("time_string").Value = Now.ToString("HH:mm:ss")
            rs.Fields("status").Value = "Active"
            rs.Fields("address").Value = Address
            rs.Fields("address_description").Value = Address_Description
            rs.Fields("event_id").Value = Event_ID
            rs.Fields("event_description").Value = Event_Description
            rs.Fields("region_id").Value = 0

            ' An empty Data2 or Name leaves that column at its database default.
            If Data2 <> "" Then rs.Fields("data2").Value = Data2

            ' An empty priority becomes 0, and "3" becomes 3.
            rs.Fields("priority").Value = Val("0" & Priority)
            If Name <> "" Then rs.Fields("name").Value = Name

            rs.Fields("alarmcount").Value = 1
        Else
            ' A null or empty count gives "0", so the result is 1; a count of 4 gives "04", so the
            ' result is 5.
            rs.Fields("alarmcount").Value = 1.0# + Val("0" & rs.Fields("alarmcount").Value)
        End If

        ' The single Update saves either the new row or the raised count.
        rs.Update()
        rs.MoveLast()
        myCount = rs.RecordCount
        rs.Close()

        ' This also runs after an earlier error, because the handler resumes at the next
        ' statement.
        Alarm_Refresh_ALM()


        Exit Sub
Error_Handler:
        SHOW_ERR(Err.Number, Err.Description)
        ' Resuming after a failed Open makes each later recordset step fail as well, and each
        ' failure is reported in turn.
        Resume Next
    End Sub
End Class
