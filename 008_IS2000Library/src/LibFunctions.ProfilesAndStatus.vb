' Reads controller, driver and operator details from INI-style files under RemotePath, using
' GetPrivateProfileString or read_info, and from ADODB recordsets on DB_Hardware and DB_Access,
' whose SQL goes through TSQL or IS2Props_TSQL. Controller addresses are dotted strings. Status
' file paths use the first segment as the driver folder and the second, padded to three digits, as
' the controller file. Every function runs under On Error Resume Next, so a failure leaves the
' default or partial value assigned before it. Single quotes in lookup values are doubled before
' they are embedded in SQL literals.
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports System.IO.Ports
Imports System.DirectoryServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class LibFunctions
    ''' <summary>
    ''' Reads Key from the [Protocol] section of RemotePath\hardware\Filename. A missing key gives
    ''' the empty default, so zero characters are copied and the result is "".
    ''' </summary>
    Public Function read_protocol(ByVal Filename As String, ByVal Key As String) As String

        On Error Resume Next
        read_protocol = ""
        Dim string_ As String = ""
        Dim i As Integer
        Dim file_ As String = ""

        file_ = RemotePath & "\hardware\" & Filename
        ' GetPrivateProfileString writes into a buffer that must already exist, so the value is
        ' capped at 1023 characters. Left keeps only the count of characters it reports copying,
        ' which drops the padding spaces.
        string_ = Space(1024)
        i = GetPrivateProfileString("Protocol", Key, "", string_, Len(string_), file_)
        read_protocol = Left(string_, i)

    End Function
    ''' <summary>
    ''' Returns the d-th field enclosed by pipes, and text before the first pipe is ignored. For b =
    ''' "|a|b|c|" and d = 2, the first pass finds "a" (cnt 1). Cutting at the second pipe leaves
    ''' "|b|c|", and the next pass sets "b" (cnt 2). The third pass has cnt 3 &gt; d and exits,
    ''' returning "b". If d = 0 or d is past the last field, the result is "".
    ''' </summary>
    Public Function pField(ByVal d As Short, ByVal b As String) As String
        On Error Resume Next

        Dim i As Short
        Dim i1 As Short
        Dim cnt As Short
        Dim source As String = ""

        pField = ""
        cnt = 0
        source = b

        Do
            'define first pipe
            i = InStr(source, "|")

            If i = 0 Then
                Exit Function
            Else

                'define second pipe
                i1 = InStr(i + 1, source, "|")

                If i1 = 0 Then
                    Exit Function
                Else
                    cnt = cnt + 1
                    If cnt > d Then
                        Exit Function
                    ElseIf cnt = d Then
                        pField = Mid(source, i + 1, i1 - i - 1)
                    End If

                    'Remove first pipe
                    source = Mid(source, i1)

                End If
            End If
        Loop

    End Function

    ''' <summary>
    ''' Looks up the file name stored for an address in google_earth. No row leaves "", and
    ''' concatenating with "" turns a Null column into "".
    ''' </summary>
    Public Function Return_Google_Earth_Link(ByVal adr As String) As String
        On Error Resume Next
        Return_Google_Earth_Link = ""
        On Error Resume Next
        Dim rs As New ADODB.Recordset

        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic

        rs.Open(TSQL("select filename from google_earth where address = '" & Replace(adr, "'", "''") & "'"))
        If rs.EOF = False Then Return_Google_Earth_Link = "" & rs.Fields("filename").Value
        rs.Close()
    End Function

    ''' <summary>
    ''' No EOF check is done here; when no row matches, the field read raises an error that is
    ''' skipped, and the Short result stays 0.
    ''' </summary>
    Public Function Return_PA(ByVal cca As String) As Short

        On Error Resume Next
        Dim rss As ADODB.Recordset
        rss = New ADODB.Recordset
        rss.ActiveConnection = DB_Hardware
        rss.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rss.LockType = ADODB.LockTypeEnum.adLockOptimistic

        rss.Open(TSQL("select physical_address from controllers where address = '" & Replace(cca, "'", "''") & "'"))

        Return_PA = Val(rss.Fields("physical_address").Value)

        rss.Close()

    End Function

    ''' <summary>
    ''' Same lookup as Return_PA, but it reads the site column and converts it with Val.
    ''' </summary>
    Public Function Return_Cluster(ByVal cca As String) As Short

        On Error Resume Next
        Dim rss As ADODB.Recordset
        rss = New ADODB.Recordset
        rss.ActiveConnection = DB_Hardware
        rss.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rss.LockType = ADODB.LockTypeEnum.adLockOptimistic

        rss.Open(TSQL("select site from controllers where address = '" & Replace(cca, "'", "''") & "'"))

        Return_Cluster = Val(rss.Fields("site").Value)

        rss.Close()

    End Function


    ''' <summary>
    ''' Concatenating with "" turns a Null model into "". A missing row ends in the skipped error,
    ''' and the result stays "".
    ''' </summary>
    Public Function Return_Controller_Model(ByVal cc As String) As String
        Return_Controller_Model = ""
        On Error Resume Next
        Dim rs As New ADODB.Recordset

        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic

        rs.Open(TSQL("select model from controllers where address = '" & Replace(cc, "'", "''") & "'"))

        Return_Controller_Model = "" & rs.Fields("model").Value

        rs.Close()
    End Function


    ''' <summary>
    ''' Reduces the address to its first two dot segments before the lookup: "3.12.4" becomes
    ''' "3.12", and "3.12" is used unchanged. An address without a dot returns 0 without querying.
    ''' </summary>
    Public Function Return_Controller_Type(ByVal cc As String) As Short

        On Error Resume Next
        Dim rs As ADODB.Recordset
        Dim cont As String = ""
        Dim i As Short
        cont = cc
        i = InStr(cont, ".")
        If i = 0 Then
            Return_Controller_Type = 0
            Exit Function
        End If
        i = InStr(i + 1, cont, ".")
        If i <> 0 Then cont = Left(cont, i - 1)


        rs = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        rs.Open(TSQL("select controller_type from controllers where address = '" & Replace(cont, "'", "''") & "'"))

        If Not rs.EOF Then
            Return_Controller_Type = rs.Fields("controller_type").Value
        Else
            Return_Controller_Type = 0
        End If

        rs.Close()
    End Function

    Public Function Return_Sub_Controller_Type(ByVal cc As String) As Short

        On Error Resume Next
        Dim rs As ADODB.Recordset
        Dim cont As String = ""
        Dim i As Short
        cont = cc
        i = InStr(cont, ".")
        If i = 0 Then
            Return_Sub_Controller_Type = 0
            Exit Function
        End If
        i = InStr(i + 1, cont, ".")
        If i <> 0 Then
            i = InStr(i + 1, cont, ".")
            If i <> 0 Then cont = Left(cont, i - 1)
        End If


        rs = New ADODB.Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        rs.Open(TSQL("select sub_controller_type from sub_controllers where address = '" & Replace(cont, "'", "''") & "'"))

        If Not rs.EOF Then
            Return_Sub_Controller_Type = rs.Fields("sub_controller_type").Value
        Else
            Return_Sub_Controller_Type = 0
        End If

        rs.Close()

    End Function

    ''' <summary>
    ''' Scans sections u1 to uMax_Users of users.lsx. Each Name is decoded with xKeyShow and
    ''' compared without regard to case, and the Profile of the first match is returned decoded the
    ''' same way.
    ''' </summary>
    Public Function Get_Profile_old(ByVal User As String) As String
        Get_Profile_old = ""
        On Error Resume Next
        Dim i As Short

        Dim kk As String = ""
        Dim s As String = ""
        Dim field As String = ""
        Dim temp As String = ""

        For i = 1 To Max_Users
            kk = "u" & i
            field = "Name"
            s = read_info(RemotePath & "\users.lsx", kk, field, False)
            s = LCase(xKeyShow(s, "IMY"))
            If LCase(User) = s Then
                Exit For
            End If
        Next i
        ' A For loop that finishes without Exit For leaves i at Max_Users + 1, so this means no
        ' match and the result is "". On a match, kk still names the section that matched.
        If i > Max_Users Then Exit Function

        temp = read_info(RemotePath & "\users.lsx", kk, "Profile", False)
        temp = xKeyShow(temp, "IMY")

        Get_Profile_old = temp

    End Function

    ''' <summary>
    ''' Operators holds one row per field, as mField/mValue pairs keyed by oid. The first oid whose
    ''' Name equals User is passed to Read_Data to fetch its Profile field, and no match gives "".
    ''' </summary>
    Public Function Get_Profile(ByVal User As String) As String

        On Error Resume Next

        Dim RR As ADODB.Recordset
        Dim ii As Integer
        RR = New ADODB.Recordset
        RR.ActiveConnection = DB_Access
        RR.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        RR.LockType = ADODB.LockTypeEnum.adLockReadOnly
        RR.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        RR.Open(IS2Props_TSQL("select top 1 * from [Operators] where [mField]= 'Name' and [mValue] = '" & Replace(User, "'", "''") & "'"))

        If Not RR.EOF Then
            ii = RR.Fields("oid").Value
            Get_Profile = Read_Data("Operators", ii, "Profile")

        Else
            Get_Profile = ""
        End If

        RR.Close()

    End Function
    ''' <summary>
    ''' For "3.7" the file is RemotePath\Drivers\3\Status\Controller007. Right keeps only three
    ''' digits, so "1234" maps to Controller234. An address without a dot returns "".
    ''' </summary>
    Public Function Get_Secured_Area_Status(ByVal Controller_Address As String) As String
        Get_Secured_Area_Status = ""
        On Error Resume Next

        Dim s As String
        Dim array1() As String

        s = ""
        array1 = Split(Controller_Address, ".")

        If UBound(array1) > 0 Then
            s = Trim(read_info(RemotePath & "\Drivers\" & array1(0) & "\Status\Controller" & Right("000" & array1(1), 3), "Status_Controllers", "status_sa", False))
        End If

        Get_Secured_Area_Status = s

    End Function


    ''' <summary>
    ''' Same path rule as Get_Secured_Area_Status, reading Status_OCC instead.
    ''' </summary>
    Public Function Get_Area_Status(ByVal Controller_Address As String) As String

        On Error Resume Next
        Get_Area_Status = ""

        Dim s As String
        Dim array1() As String

        s = ""
        array1 = Split(Controller_Address, ".")

        If UBound(array1) > 0 Then
            s = Trim(read_info(RemotePath & "\Drivers\" & array1(0) & "\Status\Controller" & Right("000" & array1(1), 3), "Status_Controllers", "Status_OCC", False))
        End If

        Get_Area_Status = s

    End Function

    ''' <summary>
    ''' Same path rule, reading status_timeschedules.
    ''' </summary>
    Public Function Get_TimeSchedule_Status(ByVal Controller_Address As String) As String
        On Error Resume Next
        Get_TimeSchedule_Status = ""

        Dim s As String
        Dim array1() As String

        s = ""
        array1 = Split(Controller_Address, ".")

        If UBound(array1) > 0 Then
            s = Trim(read_info(RemotePath & "\Drivers\" & array1(0) & "\Status\Controller" & Right("000" & array1(1), 3), "Status_Controllers", "status_timeschedules", False))
        End If

        Get_TimeSchedule_Status = s
    End Function

    ''' <summary>
    ''' Same path rule, reading status_tvars.
    ''' </summary>
    Public Function Get_Trigger_Var_Status(ByVal Controller_Address As String) As String
        On Error Resume Next
        Get_Trigger_Var_Status = ""

        Dim s As String
        Dim array1() As String

        s = ""
        array1 = Split(Controller_Address, ".")

        If UBound(array1) > 0 Then
            s = Trim(read_info(RemotePath & "\Drivers\" & array1(0) & "\Status\Controller" & Right("000" & array1(1), 3), "Status_Controllers", "status_tvars", False))
        End If

        Get_Trigger_Var_Status = s

    End Function

    ''' <summary>
    ''' Driver address 0 is treated as the web server and reads Running from the [OS] section of
    ''' WebServer.ini. Other addresses read field fd from that driver's status file, and If(..., "")
    ''' replaces Nothing with "".
    ''' </summary>
    Public Function Get_Driver_Status2(ByVal adr As Short, ByVal fd As String) As Object
        On Error Resume Next


        If adr = 0 Then
            Get_Driver_Status2 = If(read_info(RemotePath & "\WebServer.ini", "OS", "Running", False), "")

        Else
            Get_Driver_Status2 = If(read_info(RemotePath & "\Drivers\" & adr & "\Status\Driver", "Status_Drivers", fd, False), "")

        End If


    End Function
    ''' <summary>
    ''' Same as the nonzero branch of Get_Driver_Status2; here 0 is used as a folder name like any
    ''' other address.
    ''' </summary>
    Public Function Get_Driver_CNR_Status(ByVal adr As Short, ByVal fd As String) As Object
        On Error Resume Next


        Get_Driver_CNR_Status = If(read_info(RemotePath & "\Drivers\" & adr & "\Status\Driver", "Status_Drivers", fd, False), "")

    End Function

    ''' <summary>
    ''' Splits DT_Info on three spaces and needs at least four parts. "D   T   5   X" gives
    ''' &lt;Status&gt;5&lt;/Status&gt;&lt;Date&gt;D&lt;/Date&gt;&lt;Time&gt;T&lt;/Time&gt;, and
    ''' fewer parts give &lt;Status&gt;0&lt;/Status&gt;. An address without a dot returns "".
    ''' </summary>
    Public Function Get_Controller_Status(ByVal adr As String) As String

        On Error Resume Next

        Dim s As String = ""
        Dim array1() As String

        Get_Controller_Status = ""
        array1 = Split(adr, ".")

        If UBound(array1) > 0 Then
            s = read_info(RemotePath & "\Drivers\" & array1(0) & "\Status\Controller" & Right("000" & array1(1), 3), "Status_Controllers", "DT_Info", False)
            array1 = Split(s, "   ")
            If UBound(array1) >= 3 Then
                ' Prefixing "0" makes an empty part read as 0. A part such as "-3" becomes "0-3",
                ' which Val reads as 0.
                s = "<Status>" & Val("0" & array1(2)) & "</Status>"
                s = s & "<Date>" & array1(0) & "</Date>"
                s = s & "<Time>" & array1(1) & "</Time>"
            Else
                s = "<Status>0</Status>"
            End If
            Get_Controller_Status = s
        End If
    End Function

    ''' <summary>
    ''' Returns any status field fd from the controller's status file, trimmed; an address without a
    ''' dot returns "".
    ''' </summary>
    Public Function Get_Controller_Status2(ByVal adr As String, ByVal fd As String) As String

        On Error Resume Next

        Dim array1() As String

        Get_Controller_Status2 = ""
        array1 = Split(adr, ".")

        If UBound(array1) > 0 Then
            Get_Controller_Status2 = Trim(read_info(RemotePath & "\Drivers\" & array1(0) & "\Status\Controller" & Right("000" & array1(1), 3), "Status_Controllers", fd, False))
        End If
    End Function

    ''' <summary>
    ''' Reads cStatus from controllers on DB_Hardware. Prefixing "0" turns a Null or empty value
    ''' into 0, and no row also returns 0.
    ''' </summary>
    Public Function Get_Controller_Status3(ByVal adr As String) As Integer

        On Error Resume Next
        Dim S_rs As ADODB.Recordset
        S_rs = New ADODB.Recordset
        S_rs.ActiveConnection = DB_Hardware
        S_rs.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        S_rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
        S_rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        S_rs.Open(IS2Props_TSQL("select [cStatus] from controllers where [address]= '" & Replace(adr, "'", "''") & "'"))

        If Not S_rs.EOF Then
            Get_Controller_Status3 = Val("0" & S_rs.Fields("cStatus").Value)
        Else
            Get_Controller_Status3 = 0
        End If
        S_rs.Close()

    End Function

End Class
