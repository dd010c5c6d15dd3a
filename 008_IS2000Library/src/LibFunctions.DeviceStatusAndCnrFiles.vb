' Reads device and controller status for a driver-based system. Get_Dev_Status splits a dotted
' address into device, controller, I/O type, I/O letter and index. It looks up the controller type
' with Return_Controller_Type and decodes one character into an integer status code. That
' character comes either from a status file read with read_info or from a sub-status string
' returned by Get_Sub_Status. Read_IN_CNR asks the service at Web_IP and SDK_Port for a driver,
' controller or reference status string, and Read_IN_CNR_File returns the raw text of a controller
' status file under RemotePath. All three use On Error with Resume Next, so a failing step is
' skipped rather than raised to the caller.
Imports ADODB
Imports System.Windows.Forms
Imports System.Net.Sockets
Imports System.IO
Imports System.Text


Partial Public Class LibFunctions
    ''' <summary>
    ''' Returns a status code whose source depends on the controller type; 10 is the fallback used
    ''' throughout when the status data is empty, missing or not recognised.
    ''' </summary>
    Public Function Get_Dev_Status _
        (ByVal adr As String) As Integer
        ' Any runtime error resumes at the next statement, so a malformed address or missing
        ' status leaves the return value at whatever was last assigned, 0 if nothing was.
        On Error GoTo My_Err
        Dim U As Integer, W As String
        Dim i As Integer
        Dim S As String
        Dim search As Integer
        Dim adr_parts() As String
        Dim obj As Integer, obj_val As Integer
        Dim OBJ_Sub As String
        Dim chaine As String, adr_file As String, k As String
        Dim tmp As String
        Dim T As Boolean
        Dim BEP As Integer, tdc_loc_index As Integer
        Dim TDC_Index As Integer, Line_type As String

        '' adr : dev_id . ctrl_id . in/out_type . in/out_index . rel_type . TDC_mask . mode

        'Status < 0 --- 0 device is ON ---
        ' status                           Contact OFF     Contact ON      Action run
        '_______________________________________________________________________________
        ' 0    Enrolled Offline            ____Red         ____Green       ____None
        ' 1    Idle                        ____Black       ____Green       ____LockRelay - No
        ' 2    Relay Locked (Cap. Open)    ____Black       ____Green       ____LockRelay - Yes
        ' 3    Not Enrolled                ____Yellow      ____Green       ____None
        ' 4    Pending                     ____Orange      ____Green       ____None
        ' 5    Violation                   ____Red         ____Red         ____None
        ' 6    Processing/Unknown         Can't process a "Processing" device
        ' 7    Tamper                      ____Blue        ____Blue        ____None
        ' 8    Shunt                       ____Orange      ____Orange      ____None
        ' 9    Supervised(Alarm Tamper)    ____Blue        ____Red         ____None
        '10    Unknown                     ____Green       ____Green       ____None
        '11    Early Online                 None            None           Up/Down Devices only
        '12    Locked Out                   None            None           Up/Down Devices only

        i = InStr(adr, ".")                                                         ''  Dev_Id position in string
        adr_parts = Split(adr, ".")
        ' For "12.3.0.O005", search is 12, S becomes "003", obj is 0 from the third part, chaine
        ' is "O", and obj_val is 5 from the three characters after the letter.
        search = Left(adr, i - 1)
        U = InStr(i + 1, adr, ".")                                                  ''  Ctrl_Id position in string
        S = Right("000" & Mid(adr, i + 1, U - (i + 1)), 3)
        i = U
        'TYPE
        U = InStr(i + 1, adr, ".")                                                  ''  In/Out_Type position in string
        obj = Val(Mid(adr, i + 1, U - (i + 1)))
        obj_val = Val(Mid(adr, U + 2, 3))                                           ''   In/Out_Index position in string
        chaine = Mid(adr, U + 1, 1)                                                 ''   I/O type
        BEP = Return_Controller_Type(search & "." & Val(S))
        ' The device folder uses the numeric device id, so leading zeros are dropped, while the
        ' controller file name is always padded to three digits.
        adr_file = RemotePath & "\Drivers\" & Val("0" & search) & "\Status\controller" & Right("000" & S, 3)
        Select Case BEP
            Case 9000
                ' The third address part is used as the character position inside the Assets
                ' string.
                OBJ_Sub = adr_parts(2)
                W = read_info _
          (adr_file, "Status_Controllers", "Assets", False)
                If W = "" Then
                    Get_Dev_Status = 10
                Else
                    Get_Dev_Status = Val("0" & Mid(W, OBJ_Sub, 1))
                End If
            Case 11000 To 11003
                If chaine = "O" Then
                    If obj = 0 Then
                        OBJ_Sub = 1 + (obj_val - 1) \ 4
                        'Get value in file
                        W = read_info _
                          (adr_file, "Status_Controllers", "OnBoardRelays", False)
                        If InStr(W, Chr(0)) <> 0 Then
                            Get_Dev_Status = 10
                        Else
                            ' Only the last three characters of the mHex2Bin result are kept and
                            ' rotated so the first moves to the end, e.g. "abc" becomes "bca";
                            ' obj_val then picks a character from that order.
                            k = "" : k = mHex2Bin(W)
                            k = Right(k, 3)
                            W = Left(k, 1)
                            W = Mid(k, 2, 2) & W
                            k = W
                            If W <> "" AndAlso Asc(W) <> 0 Then
                                Get_Dev_Status = CInt(Mid(k, obj_val, 1))
                            Else
                                Get_Dev_Status = 10
                            End If
                        End If
                    Else
                        OBJ_Sub = 1 + (obj_val - 1) \ 4
                        'Get value in file
                        W = read_info _
                          (adr_file, "Status_Controllers", "OffBoardRelays", False)
                        ' Each character of OffBoardRelays covers four points, so OBJ_Sub selects
                        ' the group: for obj_val 6, OBJ_Sub is 2.
                        W = Mid(W, OBJ_Sub, 1)
                        If W <> "" AndAlso Asc(W) <> 0 Then
                            W = Right("0000" & mHex2Bin(W), 4)
                            ' Within a group the position counts from the right: for obj_val 6, i
                            ' is 2 and character 3 of the four-character value is read, so point 1
                            ' of a group is the rightmost character.
                            i = obj_val Mod 4
                            If i = 0 Then i = 4
                            Get_Dev_Status = Val("0" & Mid(W, 5 - i, 1))
                        Else
                            Get_Dev_Status = 10
                        End If
                    End If
                ElseIf chaine = "I" Then
                    ' Monitor points use the same four-per-character grouping and right-to-left
                    ' position as the off-board relays.
                    OBJ_Sub = 1 + (obj_val - 1) \ 4
                    W = read_info _
                      (adr_file, "Status_Controllers", "MonitorPoints", False)
                    W = Mid(W, OBJ_Sub, 1)
                    If W <> "" AndAlso Asc(W) > 0 Then
                        W = Right("0000" & mHex2Bin(W), 4)
                        i = obj_val Mod 4
                        If i = 0 Then i = 4
                        Get_Dev_Status = Val("0" & Mid(W, 5 - i, 1))
                    Else
                        Get_Dev_Status = 10
                    End If
                End If

            Case 11004
                If chaine = "O" Then
                    'Get value in file
                    W = read_info _
                      (adr_file, "Status_Controllers", "Outputs", False)
                    If W = "" Then
                        Get_Dev_Status = 10
                    Else
                        Get_Dev_Status = Val("0" & Mid(W, obj_val, 1))
                    End If

                ElseIf chaine = "I" Then
                    'Get value in file
                    W = read_info _
                      (adr_file, "Status_Controllers", "Inputs", False)
                    If W = "" Then
                        Get_Dev_Status = 10
                    Else
                        Select Case Val("0" & Mid(W, obj_val, 1))
                            Case 0                                                   ''  0 Undetermined = shunted
                                Get_Dev_Status = 10
                            Case 1
                                Get_Dev_Status = 1                                   ''  normal
                            Case 2
                                Get_Dev_Status = 10                                  ''  noise = undetermined
                            Case 3
                                Get_Dev_Status = 0                                   ''  Alarm
                            Case 4
                                Get_Dev_Status = 7                                   ''  Tamper
                            Case Else
                                Get_Dev_Status = 7                                   ''  Tamper
                        End Select
                    End If
                End If

            Case 17000
                If chaine <> "O" Then Exit Function
                ' Adds obj to the number after the I/O letter to get a line index; each sub-status
                ' block holds 40 lines and blocks are numbered from 32, so index 85 reads block 34
                ' at position 5.
                TDC_Index = obj + Val(Mid(adr, U + 2))
                tdc_loc_index = (TDC_Index - 1) \ 40           '' Line number
                tmp = Get_Sub_Status _
                  (Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & S) & "." & (32 + tdc_loc_index))
                tdc_loc_index = TDC_Index - (tdc_loc_index * 40)

                Line_type = Mid(tmp, tdc_loc_index, 1)
                Select Case Line_type
                    Case "O"    ''Normal
                        Get_Dev_Status = 0
                    Case "P", "S"                ''Short ON " / "Short OFF"
                        Get_Dev_Status = 1
                    Case Else
                        Get_Dev_Status = 10
                End Select

            Case 18000
                'tdc cnr position in string
                U = InStr(adr, chaine)
                ' The text after the first occurrence of the letter is the index, split into
                ' groups of 16: index 20 gives group obj 2 and position i 4.
                i = Mid(adr, U + 1)
                obj = ((i - 1) \ 16) + 1
                i = i - (16 * (obj - 1))
                If chaine = "R" Then
                    Get_Dev_Status = 0
                    tmp = Get_Sub_Status _
                       (Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & S) & "." & (obj_val + 15))
                    U = InStr(tmp, "K")
                    If U <> 0 Then
                        U = InStr(tmp, "~")
                        If U <> 0 Then
                            S = Mid(tmp, U + 1, 1)
                            Get_Dev_Status = Val(S) + 50
                        End If
                    End If
                Else
                    tmp = Get_Sub_Status _
                        (Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & S) & "." & obj)
                    ' The 16 state characters start two positions after the letter, skipping one
                    ' separator, and position i among them is decoded.
                    U = InStr(tmp, chaine)
                    S = Mid(tmp, U + 2, 16)
                    Select Case Mid(S, i, 1)
                        Case "0"
                            Get_Dev_Status = 0
                        Case "1"
                            Get_Dev_Status = 1
                        Case "C", "D", "E", "F", "G", "H"
                            Get_Dev_Status = 2
                        Case "A"
                            Get_Dev_Status = 11
                        Case "B"
                            Get_Dev_Status = 10
                        Case Else
                            Get_Dev_Status = 10
                    End Select
                End If
            Case Else

                ' A "D" point is read from the output section, with T remembering it so the "T-"
                ' section can adjust the result further down.
                If chaine = "D" Then
                    chaine = "O"
                    T = True
                Else
                    T = False
                End If
                ' Type 26000 controllers always read sub-status 1; other types use the I/O type
                ' from the third address part as the sub-status number.
                If BEP = 26000 Then
                    tmp = Get_Sub_Status _
                    (Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & S) & ".1")
                Else
                    tmp = Get_Sub_Status _
                    (Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & S) & "." & obj)
                End If

                ' Characters 10 and 11 of the sub-status hold a line-detect code; only codes 1 and
                ' 2 decode a point, and codes outside 0 to 3 leave the return value at 0.
                Select Case Val(Mid(tmp, 10, 2))
                    Case 0
                        Get_Dev_Status = 10     ''Line Detect OFF
                    Case 1, 2                   ''D per default = Line Detect ON
                        If chaine = "P" Then chaine = "I"
                        If chaine = "R" Then    ''for Smart Rel msg
                            ' For relays the character obj_val places after " R-" is read and
                            ' offset by 30, so digit 1 at obj_val 1 returns 31.
                            Get_Dev_Status = 30 + Val(Mid(tmp, InStr(tmp, " " & chaine & "-") + 2 + obj_val, 1))
                        Else
                            ' The character obj_val places after the letter and its dash is taken;
                            ' letters A to H map to 100 to 107 through their character codes plus
                            ' 35.
                            Dim SS As String = Mid(tmp, InStr(tmp, chaine & "-") + 1 + obj_val, 1)
                            Select Case SS
                                Case "A", "B", "C", "D", "E", "F", "G", "H"
                                    Get_Dev_Status = Asc(SS) + 35
                                Case Else
                                    Get_Dev_Status = Val(SS)
                                    Select Case BEP
                                        Case 23100, 23200, 23160, 23260, 23400, 23460, 26000
                                            Select Case Val(SS)
                                                Case 0, 1
                                                    If T = True Then
                                                        ' On these controller types a "D" point in state 0
                                                        ' or 1 becomes 100 or 101 when its matching
                                                        ' character in the "T-" section is "0"; state 9
                                                        ' returns 999.
                                                        If Mid(tmp, InStr(tmp, "T-") + 1 + obj_val, 1) = "0" Then
                                                            Get_Dev_Status = Val("0" & SS) + 100
                                                        End If
                                                    End If
                                                Case 9
                                                    Get_Dev_Status = 999       ''mode neutral
                                            End Select
                                    End Select
                            End Select
                        End If
                    Case 3
                        Get_Dev_Status = 10     ''Line Detect OFF
                    Case Else
                End Select
        End Select
        Exit Function

My_Err:
        Resume Next
    End Function
    ''' <summary>
    ''' Sends one status request to Web_IP on SDK_Port and returns the reply text with its echoed
    ''' address header removed.
    ''' </summary>
    Public Function Read_IN_CNR(ByVal adr As String) As String

        On Error GoTo My_Err
        Dim strm As NetworkStream
        Dim ret As String
        Dim num, Pos As Integer
        Dim TK As Short, TC As Short

        Dim TCPClinet As New TcpClient()
        Dim tmp As String
        Dim a() As String
        Dim Typ As String
        Dim F As String
        tmp = ""

        TCPClinet.Connect(Web_IP, SDK_Port)
        ' num is only set by the error handler, so a failed Connect makes it non-zero; the request
        ' is then skipped and the client closed without assigning a return value.
        If num = 0 Then
            a = Split(adr, ".")
            ' The number of dot-separated parts picks the request: one part asks for a driver
            ' (dvr), two for a controller (cnr), and more for a reference query that does not use
            ' adr.
            Select Case UBound(a, 1)
                Case 0
                    tmp = "Get(Admin) dvr-" & adr & " 0 5 " & adr & Chr(13)
                    Typ = "dvr"
                    TK = Val("0" & a(0))
                    F = RemotePath & "\Drivers\" & TK & "\Status\Driver"
                Case 1
                    tmp = "Get(Admin) cnr-" & adr & " 0 4 " & adr & Chr(13)
                    Typ = "cnr"
                    TK = Val("0" & a(0))
                    TC = Val("0" & a(1))
                    F = RemotePath & "\Drivers\" & TK & "\Status\Controller" & Right("000" & TC, 3)
                Case Else
                    tmp = "Get(Admin) ref 0 6 0" & Chr(13)
                    Typ = "ref"
                    F = ""
            End Select

            strm = TCPClinet.GetStream()
            Dim s = System.Text.Encoding.ASCII.GetBytes(tmp)
            strm.Write(s, 0, s.Length)
            Dim data(2048) As Byte
            Dim bytes As Int32
            ' A single Read is made, capped at 2048 bytes of the 2049-byte buffer, so only what
            ' that one call delivers is kept.
            bytes = strm.Read(data, 0, data.Length - 1)

            ret = ""
            ' The whole buffer is decoded, so unfilled bytes arrive as Chr(0) and are stripped
            ' next along with any Chr(3) characters.
            ret = System.Text.Encoding.ASCII.GetString(data)

            ret = Replace(ret, Chr(0), "")
            ret = Replace(ret, Chr(3), "")

            strm.Close()
            TCPClinet.Close()
            ' For adr "4.2" the reply is searched for "?(cnr-4.2)%" and everything up to and
            ' including it is dropped; if the header is absent the full reply is returned.
            Pos = InStr(ret, "?(" & Typ & "-" & adr & ")%")
            If Pos > 0 Then
                ret = Mid(ret, Len("?(" & Typ & "-" & adr & ")%") + Pos)
            End If
            Read_IN_CNR = ret
        Else
            TCPClinet.Close()
        End If
        Exit Function

My_Err: num = Err.Number
        Resume Next
    End Function


    Public Function Read_IN_CNR_File(ByVal adr As String) As String          '' read CNR state in controller file
        On Error GoTo My_Err
        Dim adr_file As String, a() As String, Dev_ID As Integer, Ctrlr_ID As Integer
        Dim num As Integer

        Dim ok As Boolean = False
        Dim s As String = ""
        Read_IN_CNR_File = ""
        a = Split(adr, ".")
        ' An address with fewer than two parts returns an empty string without touching the file
        ' system.
        If UBound(a, 1) > 0 Then
            Dev_ID = Val("0" & a(0))
            Ctrlr_ID = Val("0" & a(1))
            ' "3.7" reads RemotePath\Drivers\3\Status\Controller007, the file the drivers write.
            adr_file = RemotePath & "\Drivers\" & Dev_ID & "\Status\Controller" & Right("000" & Ctrlr_ID, 3)
            ' Dir returns an empty string for an absent file, so a missing controller file also
            ' yields an empty result instead of a read error.
            If Dir(adr_file, FileAttribute.Normal) <> "" Then
                Read_IN_CNR_File = My.Computer.FileSystem.ReadAllText(adr_file)
            End If
        End If
        Exit Function

My_Err: num = Err.Number
        Resume Next
    End Function

End Class
