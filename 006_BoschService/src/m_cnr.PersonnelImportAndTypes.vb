Imports Microsoft.Win32
Imports DalteDor
Imports ADODB
Imports OS

Partial Module m_cnr
  
  Public Enum T_KeyClasses
    HKEY_CLASSES_ROOT = &H80000000
    HKEY_CURRENT_USER = &H80000001
    HKEY_LOCAL_MACHINE = &H80000002
    HKEY_USERS = &H80000003
    HKEY_CURRENT_CONFIG = &H80000005
  End Enum
  Public Structure DB_Con
    Dim Provider As String   'typed as of 11/3/03
    Dim StrCnn As String
    Dim Cnn_Access As String
    Dim Cnn_Hardware As String
    Dim Cnn_Alarms As String
    Dim Cnn_Events As String
  End Structure
  
  Public Structure Driver_Com
    Dim Connection_Type As Short
    Dim Password As String
    Dim baud_rate As String
  End Structure
  Public Structure Controller_Type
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
    Dim ImportPIN As Boolean
    Dim ImportCN As Boolean
    Dim PanelType As DalteDor.Enums.BoschPanelType
  End Structure
  Public Structure Uni_Comm
    Dim EOM As String
    Dim SOM As String
    Dim CKM As String
  End Structure
    
    
  Public Structure Holidays_Type
    Dim ht As Integer
    Dim year As Integer
    Dim month As Integer
    Dim day As Integer
    Dim duration As Integer
    Dim Start_Time() As Integer
    Dim End_Time() As Integer
    Dim sStart_Time() As Integer
    Dim sEnd_Time() As Integer
    Dim TS As Integer
  End Structure
    
    
  Public Structure Status_Message
    Dim Field As String
    Dim Address As String
    Dim Data As String
    Dim Data2 As String
  End Structure
  
  
  Sub Write_Personnel(ByVal cc As Integer, ByVal u As Integer)
    On Error GoTo PROC_ERR
    Dim r0 As String
    Dim r1 As String
    Dim r2 As String
    Dim r3 As UInteger
    Dim record_number As Integer
    Dim IDNum As Integer
    Dim temp_id As UInteger
    Dim fac As Integer
    Dim master As String
    Dim saving As Boolean
    
    ' The region key is the driver ID and controller index joined by a dot, the same form used for
    ' controller_address in skeds.
    record_number = Region_Return(Driver_ID & "." & cc)
    r0 = IS2_Lib.R_Bosch(record_number, u, "Name")
    r2 = Trim$(IS2_Lib.R_Bosch(record_number, u, "Passcode"))
    master = Trim$(IS2_Lib.R_Bosch(record_number, u, "Master"))
    fac = Val("0" & IS2_Lib.R_Bosch(record_number, u, "FacilityCode"))
    
    ' The name is split at its first space: the part before it is the first name and everything
    ' after it is the last name. For example "JOHN VAN DYKE" gives "John" and "Van dyke".
    IDNum = InStr(r0, " ")
    If IDNum Then
      r1 = RTrim(Mid(r0, IDNum + 1)) & ""
      r1 = UCase(Left(r1, 1)) & LCase(Mid(r1, 2))
    Else
      r1 = ""
    End If
    If IDNum Then r0 = Left(r0, IDNum - 1) & ""
    If r0 <> "" Then r0 = UCase(Left$(r0, 1)) & LCase(Mid$(r0, 2))
    
    Dim rr1 As ADODB.Recordset
    
    If r2 <> "" Then 'issue #95... don't write the user if the pin is blank
      rr1 = New ADODB.Recordset
      rr1.ActiveConnection = DB_Access
      rr1.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
      rr1.LockType = ADODB.LockTypeEnum.adLockOptimistic
      rr1.CursorLocation = ADODB.CursorLocationEnum.adUseClient
      ' Personnel are matched on PIN alone, so a user whose PIN changes on the panel gets a new
      ' personnel row.
      rr1.Open("select * from personnel where P_I_N = '" & Replace(r2, "'", "''") & "'")
      If rr1.EOF Then rr1.AddNew()
      If Trim(r2) <> "" Then rr1.Fields("P_I_N").Value = r2
      rr1.Fields("card_type").Value = "Normal"
      rr1.Fields("first_name").Value = r0
      rr1.Fields("last_name").Value = r1
      ' The full name is cut to 64 characters.
      rr1.Fields("name").Value = Left$(r0 & " " & r1, 64)
      saving = True
      rr1.Update()
      ' The id is read back after Update so the credential and personnel_rec rows can point at
      ' this person.
      temp_id = rr1.Fields("id").Value
      saving = False
      rr1.Close()
      ' The master code is always stored as credential index 1. Passing -1 leaves the facility
      ' flag, re-issue code and hot stamp as they are on an existing row.
      If master <> "" Then Update_Cred(master, temp_id, 1, 1, -1, fac, -1, -1, "1/1/2010", "1/1/2039") 'added a valid default start date... I2000 Tech pers 2000 not but this is better to have entered a start & end date.
      
      'make sure that the personnel_rec entry is made also
      rr1.Open("select * from personnel_rec where record_id =" & temp_id & " and region = " & record_number)
      If rr1.EOF Then
        rr1.AddNew()
        rr1.Fields("record_id").Value = temp_id
        rr1.Fields("region").Value = record_number
      End If
      rr1.Fields("record_number").Value = u
      rr1.Fields("user_id").Value = u
      rr1.Fields("user_group").Value = Val("0" & IS2_Lib.R_Bosch(record_number, u, "UserGroup"))
      Dim i As Integer
      ' Areas 1 to 32 come from Auth1..Auth32, and a blank value is stored as 0.
      For i = 1 To 32
        r3 = Val("0" & IS2_Lib.R_Bosch(record_number, u, "Auth" & i))
        rr1.Fields("area" & i).Value = r3
      Next
      rr1.Update()
      rr1.Close()
    End If
    Exit Sub
    
PROC_ERR:
    IS2000Common.Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.Caution, "Error writing personnel : " & Err.Description & " - User ID- " & u) '#156
    ' Resume Next logs the error and carries on with the next statement, so later fields can still
    ' be written after a failure, unless the personnel row itself could not be saved.
    If saving Then Exit Sub
    Resume Next
  
  End Sub
  
  Sub Import_UserName(ByVal cc As Integer, ByVal msg As String)
    On Error GoTo PROC_ERR
    Dim iU() As String
    Dim user As UInteger
    Dim region As Integer
    
    iU = Split(msg, "|") ' username message has facility and master codes.
    user = Val("0" & iU(1))
    
    ' got rid of annoying 65535 master code
    If Val(iU(6)) = 65535 Then iU(6) = ""
    If Val(iU(5)) = 255 Then iU(5) = "" 'poor mans fix...wrong value is in fac code field.. for some reason
    ' as of 12/20/2015  the raw message is for facility code '0' not blank
    Dim r0 As String
    r0 = iU(6)
    
    region = Region_Return(Driver_ID & "." & cc)
    
    IS2_Lib.W_Bosch(region, CInt(user), "Master", iU(6)) 'added region & removed  Str$(DriverID) & "."
    IS2_Lib.W_Bosch(region, CInt(user), "FacilityCode", "" & Val("0" & iU(5))) ' removed  Str(DriverID) &
    
    ' Personnel are written only if ImportPIN is already set, so the record is not written before
    ' that flag is on.
    Controller(cc).ImportCN = True
    If Controller(cc).ImportPIN = True Then Write_Personnel(cc, CInt(user))
    Exit Sub
    
PROC_ERR:
    show_err("Import_UserName:  " & Err.Description)
    Resume Next
  
  End Sub
  
  Sub Import_Sked(ByVal jj As Integer, ByVal t As Integer, ByVal msg As String)
    On Error GoTo PROC_ERR
    Dim sk() As String
    Dim dow As String
    Dim tmp As String
    Dim r As ADODB.Recordset
    sk = Split(msg, "|")
    r = New ADODB.Recordset
    r.ActiveConnection = DB_Access
    r.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
    r.LockType = ADODB.LockTypeEnum.adLockOptimistic
    r.CursorLocation = ADODB.CursorLocationEnum.adUseClient
    
    r.Open("select * from skeds where controller_address = '" & Driver_ID & "." & jj & "' and sked_id = " & t)
    gbl_errnum = 0  ' added to handle pulling sked when better tech is running.  added to fix over lay issue
    
    ' A missing schedule is first inserted with defaults, then read again so the fields below
    ' update the new row.
    If r.EOF Then
      ' added so they can change the default week skeds
      r.AddNew()
      r.Fields("controller_address").Value = Driver_ID & "." & jj
      r.Fields("sked_id").Value = t
      r.Fields("description").Value = "Sked#" & t
      r.Fields("function_code").Value = 0 'default to open
      r.Fields("time_edit").Value = 0
      r.Update()
      r.Close()
      
      r = New ADODB.Recordset
      r.ActiveConnection = DB_Access
      r.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
      r.LockType = ADODB.LockTypeEnum.adLockOptimistic
      r.CursorLocation = ADODB.CursorLocationEnum.adUseClient
      r.Open("select * from skeds where controller_address = '" & Driver_ID & "." & jj & "' and sked_id = " & t)
      
    End If
    
    If r.EOF = False Then
      
      sk = Split(msg, "|")
      
      'this might not be right if executes on public holidays...make sure to look into it if necessary.
      r.Fields("Xept_Holidays").Value = Val("0" & sk(4))
      
      ' added as of 7/1/05
      dow = Right("00000000" & Dec2Bin(sk(3)), 7)
      
      r.Fields("sunday").Value = Val("0" & Mid(dow, 1, 1))
      r.Fields("monday").Value = Val("0" & Mid(dow, 2, 1))
      r.Fields("tuesday").Value = Val("0" & Mid(dow, 3, 1))
      r.Fields("wednesday").Value = Val("0" & Mid(dow, 4, 1))
      r.Fields("thursday").Value = Val("0" & Mid(dow, 5, 1))
      r.Fields("friday").Value = Val("0" & Mid(dow, 6, 1))
      r.Fields("saturday").Value = Val("0" & Mid(dow, 7, 1))
      
      Dim Count As Integer
      
      ' Only the first character of field 4 feeds holiday1..4. Xept_Holidays takes Val of the
      ' whole field.
      tmp = Left(sk(4), 1)
      dow = Hex2Bin(tmp)
      For Count = 1 To 4
        r.Fields("holiday" & Count).Value = Mid(dow, Count, 1)
      Next
      
      
      ' The date is always given the current year.
      r.Fields("sked_date").Value = sk(5) & "/" & sk(6) & "/" & Year(Now)
      
      
      
      ' Only the exact text "True" turns time editing on.
      If sk(9) = "True" Then
        sk(9) = "1"
      Else
        sk(9) = "0"
      End If
      
      r.Fields("Time_Edit").Value = Val("0" & sk(9))
      
      Dim iHr As Integer
      Dim imin As Integer
      
      iHr = Val("0" & sk(7))
      imin = Val("0" & sk(8))
      
      ' Hours above 24 become "00:00", while 24 itself passes through. Minutes are padded and
      ' hours are not, so 7 and 5 give "7:05".
      If iHr > 24 Then
        r.Fields("sked_time").Value = "00:00"
      Else
        r.Fields("sked_time").Value = iHr & ":" & Right("00" & imin, 2)
      End If
      
      r.Update()
    End If
    
    r.Close()
    Exit Sub
    
PROC_ERR:
    show_err("Import Sked:  " & Err.Description)
    Resume Next
  
  End Sub
  
  ''' <summary>
  ''' Returns 0 when the credential was written. If the card already belongs to another existing
  ''' person, it writes nothing and returns that person's id. There is no error handler here, so
  ''' errors go back to the caller.
  ''' </summary>
  Function Update_Cred(ByVal cn As String, ByVal id As Double, ByVal cIndex As Integer, ByVal Status As Integer, ByVal ff As Integer, ByVal fc As Integer, ByVal rc As Integer, ByVal hs As Double, ByVal Act_Date As String, ByVal Dact_Date As String) As Double
    ' for I2000... id is the card holder id... the record_number is the index... if its 5 seconds it will be 5... if its the first card in pers2000 it will be 1
    Dim r As ADODB.Recordset
    Dim b As Boolean
    Dim nID As Double
    
    ' An index of 0 is treated as the first card.
    If cIndex = 0 Then cIndex = 1
    r = New ADODB.Recordset
    r.ActiveConnection = DB_Access
    r.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
    r.LockType = ADODB.LockTypeEnum.adLockOptimistic
    r.CursorLocation = ADODB.CursorLocationEnum.adUseClient
    'this code allows 1 card number to circulate between multiple persons. I find this practice used in some older unstructured businesses.
    'simply open the credential table, and add to the card_number  field the person's id. phew!
    'this works well for visitor badges that are re-used in security systems
    If Val("0" & cn) > 0 Then
      r.Open(IS2_Lib.TSQL("select * from credentials where credential_number = '" & Replace(cn, "'", "''") & "' and record_id <> " & id))
      If r.EOF Then
        b = False
      Else
        'verify that id is associated with a valid record.... 7/30/07
        Dim recid As Double
        recid = r.Fields("record_id").Value
        Dim r1 As ADODB.Recordset
        r1 = New ADODB.Recordset
        r1.ActiveConnection = DB_Access
        r1.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        r1.LockType = ADODB.LockTypeEnum.adLockOptimistic
        r1.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        r1.Open(IS2_Lib.TSQL("select id from personnel where id = " & recid))
        If Not r1.EOF Then
          b = True
          nID = r.Fields("record_id").Value
        Else
          b = False
          ' A card whose owner has no personnel row is moved to this person before the write
          ' below.
          r.Fields("record_id").Value = id
          r.Update()
        End If
        r1.Close()
      End If
      r.Close()
    Else
      b = False
    End If
    If b = False Then 'no duplicate values found.
      r.Open(IS2_Lib.TSQL("select * from credentials where record_id = " & id & " and record_number = " & cIndex))
      'note...record_numbers start at '1'    with Bosch... seconds in card query.
      'this revision handles 509 versions
      
      If r.EOF Then
        r.AddNew()
        r.Fields("record_id").Value = id
      End If
      ' -1 in ff, fc, rc or hs and an empty date leave that field unchanged on an existing row.
      If ff > -1 Then
        r.Fields("facility_code_flag").Value = ff
      End If
      r.Fields("credential_number").Value = cn
      r.Fields("record_number").Value = cIndex
      r.Fields("status").Value = Status
      If fc > -1 Then r.Fields("facility_code").Value = fc
      If rc > -1 Then r.Fields("re_issue_code").Value = rc
      If hs > -1 Then r.Fields("hot_stamp_number").Value = hs
      
      If Act_Date <> "" Then r.Fields("activate_date").Value = Act_Date
      If Dact_Date <> "" Then r.Fields("de_activate_date").Value = Dact_Date
      
      r.Update()
      Update_Cred = 0
      r.Close()
    Else
      Update_Cred = nID
    End If
  
  End Function
End Module
