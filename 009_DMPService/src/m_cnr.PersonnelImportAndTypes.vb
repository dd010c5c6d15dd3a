' Imports users reported by a panel and merges them into the access database. Import_UserInfo and
' Import_UserName each parse one pipe-delimited message, store its fields per region and user
' through OS.IS2_Lib.W_Bosch, and set a flag on the controller entry. Whichever of the two finds
' the other's flag already set calls Write_Personnel, so the two messages may arrive in either
' order. Write_Personnel reads the stored fields back, upserts the personnel row keyed by PIN,
' hands the master card number to Update_Cred and upserts the per-region personnel_rec row.
' Update_Cred settles card-number clashes with other people before writing the credentials row.
Partial Module m_cnr
    Structure DB_Con
        Dim Provider As String
        Dim StrCnn As String
        Dim Cnn_Access As String
        Dim Cnn_Hardware As String
        Dim Cnn_Alarms As String
        Dim Cnn_Events As String
    End Structure

    Structure Uni_Comm
        Dim EOM As String
        Dim SOM As String
        Dim CKM As String
    End Structure

    Structure Holidays_Type
        Dim ht As Integer
        Dim year, month, day As Integer
        Dim duration As Integer
        Dim Start_Time() As Integer
        Dim End_Time() As Integer
        Dim sStart_Time() As Integer
        Dim sEnd_Time() As Integer
        Dim TS As Integer
    End Structure

    Structure Driver_Com
        Dim Connection_Type As Short
        Dim Password As String
        Dim baud_rate As String
    End Structure

    Structure Controller_Type
        Dim IP As String
        Dim Info As String
        Dim Serial_Num As String
        Dim DateTime As String
        Dim Description As String
        Dim Status As Short
        Dim StatusTimer As Double
        Dim Counter As Short
        Dim SCP_Que As Integer
        Dim Model As String
        Dim Polly As Short
        Dim Door_Status As String
        Dim Input_Status As String
        Dim Output_Status As String
        Dim Areas_Status As String
        Dim Num_Users As String
        Dim Firmware_Version As String
        ''' <summary>
        ''' Set by Import_UserInfo (ImportPIN) and Import_UserName (ImportCN); once both are True
        ''' for a controller, each further message from either routine writes that user to the
        ''' database.
        ''' </summary>
        Dim ImportPIN As Boolean
        Dim ImportCN As Boolean
    End Structure

    Structure Status_Message
        Dim Field As String
        Dim Address As String
        Dim Data As String
        Dim Data2 As String
    End Structure

    Enum T_KeyClasses
        ''' <summary>Defines the types of base keys that can be opened.</summary>
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
        HKEY_CURRENT_CONFIG = &H80000005
    End Enum

    '******************************************************************************************************************
    Public Sub Import_UserInfo(ByVal cc As Integer, ByVal msg As String)
        On Error Resume Next
        Dim i, n, p, r As Integer
        ' Fields by index: 1 user ID, 2 name, 3 user group, 4 passcode, 5 onward one authority
        ' value each. Under Resume Next a short message skips the failing statements instead of
        ' aborting.
        Dim tmp() As String = Split(msg, "|")
        Dim ctr As Integer
        Dim u As UInteger = Val("0" & tmp(1))    'User ID also uses record_number field in credentials files
        ' The region comes from the driver and controller number, the same key Write_Personnel
        ' uses to read the values back.
        r = Region_Return(Driver_ID & "." & cc)
        OS.IS2_Lib.W_Bosch(r, u, "Name", tmp(2))
        ' Fields from index 5 onward become Auth1, Auth2 and so on: a message with UBound 6 writes
        ' Auth1 from tmp(5) and Auth2 from tmp(6). Write_Personnel reads Auth1 to Auth32.
        For ctr = 1 To UBound(tmp) - 4
            OS.IS2_Lib.W_Bosch(r, u, "Auth" & ctr, tmp(ctr + 4))
        Next
        OS.IS2_Lib.W_Bosch(r, u, "Passcode", tmp(4))
        OS.IS2_Lib.W_Bosch(r, u, "UserGroup", tmp(3))
        Controller(cc).ImportPIN = True
        If Controller(cc).ImportCN Then Write_Personnel(cc, u)
    End Sub
    Public Sub Write_Personnel(ByVal cc As Integer, ByVal u As Integer)
        On Error GoTo errorout
        Dim rstCred As ADODB.Recordset
        Dim fname, lname, PIN As String
        Dim spaceatpos, tmp, tmp2, tmp_fc As Integer
        Dim tmp_user As String
        Dim tmp_area As UInteger
        Dim iRecordID As UInteger
        Dim iRegion As Integer
        iRegion = Region_Return(Driver_ID & "." & cc)
        fname = OS.IS2_Lib.R_Bosch(iRegion, u, "Name")
        PIN = Trim(OS.IS2_Lib.R_Bosch(iRegion, u, "Passcode"))
        tmp_user = Trim(OS.IS2_Lib.R_Bosch(iRegion, u, "Master"))
        tmp_fc = Val("0" & OS.IS2_Lib.R_Bosch(iRegion, u, "FacilityCode"))
        ' The name is split at the first space: "JOHN VAN DYKE" gives first name "John" and last
        ' name "Van dyke", each with only its first letter upper-case. A name without a space
        ' leaves the last name empty.
        spaceatpos = InStr(fname, " ")
        If Not spaceatpos = 0 Then
            lname = RTrim$(Mid$(fname, spaceatpos + 1)) & ""
            lname = UCase(Left(lname, 1)) & LCase(Mid$(lname, 2))
        Else
            lname = ""
        End If
        If Not spaceatpos = 0 Then
            fname = Left(fname, spaceatpos - 1) & ""
        End If

        If fname <> "" Then
            fname = UCase(Left(fname, 1)) & LCase(Mid$(fname, 2))
        End If
        ' Without a PIN nothing is written, because personnel rows are located by P_I_N.
        If PIN <> "" Then
            rstCred = New ADODB.Recordset
            rstCred.ActiveConnection = DB_Access
            rstCred.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            rstCred.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rstCred.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Quotes are doubled to keep the PIN inside the SQL literal. An existing row with this
            ' PIN is updated; otherwise a new row is added.
            rstCred.Open("select * from personnel where P_I_N = '" & Replace(PIN, "'", "''") & "'")
            If rstCred.EOF Then
                rstCred.AddNew()
            End If
            If Trim(PIN) <> "" Then rstCred.Fields("P_I_N").Value = PIN
            rstCred.Fields("card_type").Value = "Normal"
            rstCred.Fields("first_name").Value = fname
            rstCred.Fields("last_name").Value = lname
            rstCred.Fields("name").Value = Left(fname & " " & lname, 64)
            rstCred.Update()

            ' The id links the credentials and personnel_rec rows below. If it is zero, the method
            ' stops before writing them.
            iRecordID = rstCred.Fields("id").Value
            rstCred.Close()
            If iRecordID = 0 Then Exit Sub

            If tmp_user <> "" Then
                ' The master card number becomes credential index 1 with status 1. The -1
                ' arguments leave the facility code flag, reissue code and hot stamp unchanged.
                ' The return value, which is non-zero when another person holds the number, is
                ' ignored.
                Update_Cred(tmp_user, iRecordID, 1, 1, -1, tmp_fc, -1, -1, "1/1/2010", "1/1/2039")

            End If
            ' Keyed by person and region, so one person can have a separate row for each region.
            rstCred.Open("select * from personnel_rec where record_id =" & iRecordID & " and region = " & iRegion)
            If rstCred.EOF Then
                rstCred.AddNew()
                rstCred.Fields("record_id").Value = iRecordID
                rstCred.Fields("region").Value = iRegion
            End If
            rstCred.Fields("record_number").Value = u
            rstCred.Fields("user_id").Value = u
            rstCred.Fields("user_group").Value = Val("0" & OS.IS2_Lib.R_Bosch(iRegion, u, "UserGroup"))
            For tmp = 1 To 32 'auth1-auth32
                ' An empty AuthN value becomes 0 through the "0" prefix, so unused area columns
                ' are set to 0.
                tmp_area = Val("0" & OS.IS2_Lib.R_Bosch(iRegion, u, "Auth" & tmp))
                rstCred.Fields("area" & tmp).Value = tmp_area
            Next
            rstCred.Update()
            rstCred.Close()
        End If
        Exit Sub
errorout:
        IS2000Common.Logger.Instance.LoggerWriteLine(1, "Error writing personnel : " & Err.Description & " - User ID- " & u)
        ' Resume Next continues after the failing statement, so a failure is logged and the
        ' remaining steps still run.
        Resume Next
    End Sub
    Public Sub Import_UserName(ByVal cc As Integer, ByVal msg As String)
        On Error GoTo errorout
        Dim u As UInteger
        Dim n, p, r As Integer
        ' Fields by index: 1 user ID, 5 facility code, 6 master card number.
        Dim tmp() As String = Split(msg, "|")
        Dim spaceatpos, tmp2 As Integer
        Dim MasterCN, UserCN As String

        u = Val("0" & tmp(1))    'User ID also uses record_number field in credentials files
        If Val(tmp(6)) = 65535 Then tmp(6) = "" 'master CN = clear command on panel
        If Val(tmp(5)) = 255 Then tmp(5) = "" 'FC = clear command on panel

        ' A cleared master number is stored as an empty Master, which makes Write_Personnel skip
        ' the credential write.
        UserCN = tmp(6)
        r = Region_Return(Driver_ID & "." & cc)
        OS.IS2_Lib.W_Bosch(r, u, "Master", tmp(6))
        ' The facility code is stored as a number string, so a cleared or empty field is stored as
        ' "0".
        OS.IS2_Lib.W_Bosch(r, u, "FacilityCode", Val("0" & tmp(5)) & "")
        Controller(cc).ImportCN = True
        ' This mirrors Import_UserInfo: the write happens only after both halves of the user have
        ' arrived.
        If Controller(cc).ImportPIN Then Write_Personnel(cc, u)
        Exit Sub
errorout:
        show_err("Import_UserName:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns 0 after writing the credentials row for id at index cIndex. If another existing
    ''' person already holds number cn, it writes nothing and returns that person's record_id. An
    ''' ff, fc, rc or hs of -1, or an empty date string, leaves that column unchanged.
    ''' </summary>
    Public Function Update_Cred(ByVal cn As String, ByVal id As Double, ByVal cIndex As Integer, ByVal Status As Integer, ByVal ff As Integer, ByVal fc As Integer, ByVal rc As Integer, ByVal hs As Double, ByVal Act_Date As String, ByVal Dact_Date As String) As Double
        'Used to update credential information in credential database
        Dim oldID As Double
        Dim r As ADODB.Recordset
        Dim Rec_Info As ADODB.Recordset
        Dim dup As Boolean
        ' Index 0 is treated as index 1.
        If cIndex = 0 Then cIndex = 1
        r = New ADODB.Recordset
        r.ActiveConnection = DB_Access
        r.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
        r.LockType = ADODB.LockTypeEnum.adLockOptimistic
        r.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        ' Only numbers with a positive value are checked for clashes. For "0", empty or
        ' non-numeric cn, Val gives 0 and the write goes ahead directly.
        If Val("0" & cn) > 0 Then
            r.Open(OS.IS2_Lib.TSQL("select * from credentials where credential_number = '" & Replace(cn, "'", "''") & "' and record_id <> " & id))
            If r.EOF Then
                dup = False
            Else
                ' Now make sure we can use this credential
                Dim rInfo As ADODB.Recordset
                oldID = r.Fields("record_id").Value
                rInfo = New ADODB.Recordset
                rInfo.ActiveConnection = DB_Access
                rInfo.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                rInfo.LockType = ADODB.LockTypeEnum.adLockOptimistic
                rInfo.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                rInfo.Open(OS.IS2_Lib.TSQL("select id from personnel where id = " & oldID))
                ' A clash counts only if its owner still exists in personnel. A row whose owner is
                ' gone is taken over by moving it to id.
                If rInfo.EOF = False Then
                    dup = True
                    Update_Cred = r.Fields("record_id").Value
                Else
                    dup = False    'At this point the CN is duplicate, no existing personnel record
                    r.Fields("record_id").Value = id
                    r.Update()
                End If
                rInfo.Close()
            End If
            r.Close()
        Else
            dup = False
        End If

        If Not dup Then
            ' The target row is found by owner and index, not by number, so a changed card number
            ' overwrites the old one at that index.
            r.Open(OS.IS2_Lib.TSQL("select * from credentials where record_id = " & id & " and record_number = " & cIndex))
            If r.EOF Then
                r.AddNew()
                r.Fields("record_id").Value = id
            End If
            If ff > -1 Then r.Fields("facility_code_flag").Value = ff
            r.Fields("credential_number").Value = cn
            r.Fields("record_number").Value = cIndex
            r.Fields("status").Value = Status

            If fc > -1 Then
                r.Fields("facility_code").Value = fc
            End If

            If rc > -1 Then
                r.Fields("re_issue_code").Value = rc
            End If
            If hs > -1 Then
                r.Fields("hot_stamp_number").Value = hs
            End If
            If Act_Date <> "" Then
                r.Fields("activate_date").Value = Act_Date
            End If
            If Dact_Date <> "" Then
                r.Fields("de_activate_date").Value = Dact_Date
            End If
            r.Update()
            Update_Cred = 0
            r.Close()
        End If
    End Function

End Module
