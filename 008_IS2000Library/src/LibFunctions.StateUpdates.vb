Partial Public Class LibFunctions
    ' Create a new state record for the Event,
    ' by changing the state value according to the defined logic for the given event.
    Public Sub Update_State(ByVal evt As String, ByVal adr As String)
        On Error GoTo Err_Manager
        ' Addresses containing ".O0", ".I0" or ".-1" are skipped, so no state row is written for
        ' them.
        If (InStr(adr, ".O0") > 0 Or InStr(adr, ".I0") > 0 Or InStr(adr, ".-1") > 0) Then Exit Sub
        Dim ST As Short, dtSt As String, i As Short
        Dim stVal, strdt As String
        ' The event text may carry a time after "|". For example, "IO002|x" splits into the event
        ' "IO002" and the time text "x".
        i = InStr(evt, "|")
        strdt = ""
        If i > 0 Then
            strdt = Mid(evt, i + 1)
            evt = Left(evt, i - 1)
        End If
        ST = -1

        ' The time is embedded in a SQL literal, so single quotes are doubled. Without a supplied
        ' time, the current local time is used.
        If strdt = "" Then dtSt = Now.ToString("yyyy-MM-dd HH:mm:ss") Else dtSt = Replace(strdt, "'", "''")
        ' SQL_Server 4 also needs backslashes doubled inside string literals.
        If SQL_Server = 4 Then dtSt = Replace(dtSt, "\", "\\")
        Select Case evt
            Case "HS001"
                ST = 1
            Case "HS002"
                ST = 0
            Case "PO001"
                ST = 1
            Case "PO002", "PO003"
                ST = 0
            Case "DO001", "DO002", "DO003", "DO011", "DO012", "DO013", "DO004", "DO099"
                ST = 0
            Case "IO010", "IO013", "IO014"
                ST = 0
            Case "IO001", "IO011", "IO031", "IO043"
                ST = 0
                ' Every "D" in the address becomes "I" before the row is stored.
                adr = Replace(adr, "D", "I")
            Case "II001", "II005", "II006"
                ST = 10
                adr = Replace(adr, "D", "I")
            Case "IO002", "IO008", "IO009", "IO012", "IO032", "IO044", "IO046", "IO047"
                ST = 1
                adr = Replace(adr, "D", "I")
            Case "IO003", "IO004", "IO005", "IO006", "IO007", "IO023", "IO024", "IO025", "IO026", "IO027", "IO033", "IO034", "IO035", "IO036", "IO037"
                ' The state is the last digit of the event, so IO005 gives 5.
                ST = Val("0" & Right(evt, 1))
                adr = Replace(adr, "D", "I")
            Case "OO001", "OO003", "OO007", "OO008", "OO009", "OO012", "OO013"
                ST = 0
            Case "OO002", "OO004"
                ST = 1
            Case "RI001", "RI002", "RI003", "RI004", "RI005", "RI006", "RI007", "RI008", "RI009", "RI010", "RI011", "RI012", "RI013", "RI014", "RI015"
                ' The state is the last two digits, so RI012 gives 12.
                ST = Val("0" & Right(evt, 2))
                adr = Replace(adr, "D", "R")
            Case "RO061", "RO062", "RO063"
                ST = Val("0" & Right(evt, 1))
            Case "TS001", "TS002"
                ' TS001 gives 0 and TS002 gives 1.
                ST = Val("0" & Right(evt, 1)) - 1
            Case Else
                ' An event whose first character has no case, such as a digit, is read as a
                ' number, so "7" gives state 7.
                If UCase(Left(evt, 1)) = LCase(Left(evt, 1)) Then
                    ST = Val("0" & evt)
                End If
        End Select

        ' An unrecognised event leaves ST at -1, and nothing is written.
        If ST > -1 Then
            Select Case SQL_Server
                Case Is = 2
                    ' SQL_Server 2 wraps the time in To_Date. Every other server gets a plain
                    ' quoted literal.
                    stVal = "To_Date('" & dtSt & "','yyyy-mm-dd""T""hh24:mi:ss')"
                Case Else
                    stVal = "'" & dtSt & "'"
            End Select

            ' Addresses containing ".T" go to states_ts instead of states.
            If InStr(adr, ".T") > 0 Then ' timestamps records
                Add_or_Update("states_ts", "address", adr, "state", CStr(ST) & "", stVal)
            Else
                Add_or_Update("states", "address", adr, "state", CStr(ST) & "", stVal)
            End If
        End If

        Exit Sub
Err_Manager:
        SHOW_ERR(Err.Number, Err.Description)
        ' After the error is reported, execution continues at the next statement.
        Resume Next
    End Sub

    ' Add or update a record if the primary key values already exists or not, in given table.
    Public Sub Add_or_Update(ByVal tb As String, ByVal pKey As String, ByVal pKeyVal As String, ByVal mField As String, ByVal mValue As String, ByVal dt As String)
        On Error GoTo Err_Manager
        Dim sSQL As String = ""
        pKeyVal = Replace(pKeyVal, "'", "''")
        ' dt arrives already quoted, so only slashes are normalised here, e.g. "2/3" becomes
        ' "2-3".
        dt = Replace(dt, "/", "-")
        Select Case SQL_Server
            Case Is = 4 ' Mysql
                pKeyVal = Replace(pKeyVal, "\", "\\")
                ' REPLACE INTO removes any row with the same key and inserts a fresh one.
                sSQL = "REPLACE INTO `" & tb & "` SET `" & pKey & "` = '" & pKeyVal & "',`last_updated` = STR_TO_DATE(" & dt & ", '%Y-%c-%e %H:%i:%s'),`" & mField & "` = " & mValue & ";"
            Case Is = 5 ' PostgreSQL
                ' ON CONFLICT needs a unique constraint on pKey to detect the existing row.
                sSQL = "insert into " & tb & " (" & pKey & "," & mField & ",last_updated) values('" & pKeyVal & "'," & mValue & "," & dt & ") ON CONFLICT (" & pKey & ") Do update Set " & mField & "=" & mValue & ", last_updated=" & dt & " where " & tb & "." & pKey & "='" & pKeyVal & "';"
            Case Else
                ' The space between date and time becomes "T".
                dt = Replace(dt, " ", "T")
                ' mValue is inserted unquoted, so callers pass a numeric text.
                sSQL = "IF EXISTS(select * from [" & tb & "] where " & pKey & "='" & pKeyVal & "') update [" & tb & "] set [" & mField & "]=" & mValue & ", [last_updated]=" & dt & " where " & pKey & "='" & pKeyVal & "' Else insert into " & tb & "(" & pKey & "," & mField & ",[last_updated]) values('" & pKeyVal & "'," & mValue & "," & dt & ")"
        End Select
        DB_Hardware.Execute(TSQL(sSQL))
        Exit Sub
Err_Manager:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub
End Class
