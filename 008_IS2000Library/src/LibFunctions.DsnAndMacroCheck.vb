Imports ADODB

Partial Public Class LibFunctions

    ' SQL Server application role, read by Init_CXN from OS\SQL_AppRole, OS\Database_AppName, OS\Database_AppPassword.
    Public SQL_AppRole As Integer
    Public DB_AppName As String = ""
    Public DB_AppPassword As String = ""

    ' ODBC data sources live under SOFTWARE\ODBC\ODBC.INI: one key per source, listed in "ODBC Data Sources".
    Private Function CreateODBCDSN(ByVal DSN As String, ByVal DriverName As String, ByVal Server As String, ByVal db As String) As Boolean
        Dim root As String = "HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI"
        My.Computer.Registry.SetValue(root & "\ODBC Data Sources", DSN, DriverName)
        My.Computer.Registry.SetValue(root & "\" & DSN, "Driver", DriverName)
        If Server <> "" Then My.Computer.Registry.SetValue(root & "\" & DSN, "Server", Server)
        My.Computer.Registry.SetValue(root & "\" & DSN, IIf(Server = "", "DBQ", "Database"), db)
        Return True
    End Function

    Private Function CreateSQLServerDSN(ByVal DSN As String, ByVal Server As String, ByVal db As String) As Boolean
        Return CreateODBCDSN(DSN, "SQL Server", Server, db)
    End Function

    Private Function CreateAccessDSN(ByVal DSN As String, ByVal db As String) As Boolean
        Return CreateODBCDSN(DSN, "Microsoft Access Driver (*.mdb)", "", db)
    End Function

    ''' <summary>The macro that a trigger of controller MCS.SelAdr runs: its id when the controller holds that macro, else 0.</summary>
    Private Function Check_Macro(ByVal MCS As Integer, ByVal SelAdr As Integer, ByVal macro_id As Short) As Short
        If macro_id = 0 Then Return 0
        Dim rs As New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockReadOnly
        rs.Open(TSQL("SELECT macro_id FROM macros WHERE controller_address = '" & MCS & "." & SelAdr & "' AND macro_id = " & macro_id))
        Check_Macro = IIf(rs.EOF, 0, macro_id)
        rs.Close()
    End Function

End Class
