' Builds one alarm-door command for a device address and drops it as a command file into that
' driver's folder under RemotePath. Is_Alarm_Door splits the address into driver, controller and
' door numbers. It then looks up a matching polled Enhanced controller of type 14xxx in
' DB_Hardware. For types 14200–14999 it reads the device's alarm_area_config to build a "311 … C21
' …" line. That line is written to a local temp file, copied into the driver's Commands folder,
' and the temp file is deleted, while DLMeter_Val reports progress in quarter steps.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ADODB

Partial Public Class LibFunctions

    Public Sub Is_Alarm_Door(ByVal ga As String)
        Dim sinp As Short
        Dim He As ADODB.Recordset
        On Error GoTo HandleErrs

        Dim ss As Object
        Dim f As Integer
        Dim rt As Short
        Dim i As Short
        Dim DBIndex As Short
        Dim idx As Short
        Dim rp As Short
        Dim ainp As Short
        Dim cote As Short
        Dim aide As String = ""
        Dim aare As String = ""
        Dim adrr As String = ""
        Dim adev As String = ""
        Dim aare1 As String = ""
        Dim apar As String = ""
        Dim adat As String = ""
        Dim aadr As String = ""
        Dim asat As String = ""

        aadr = ga
        ' The address is split on its first two dots. For example, "3.12.005.D02" gives idx "3",
        ' rt 12, DBIndex 5 and, through the D part below, sinp 2.
        cote = InStr(ga, ".") + 1
        ainp = InStr(cote, ga, ".")
        idx = Left(ga, cote - 2)
        rt = CShort(Val(Mid(ga, cote, ainp - cote)))
        DBIndex = CShort(Val(Mid(ga, ainp + 1, 3)))

        If InStr(ga, "D") <> 0 Then
            DLMeter_MSG = String.Concat(Resource_Str(31991), " ", Resource_Str(31906), " (", ga, ")")
            sinp = CShort(Val(Mid(ga, InStr(ga, "D") + 1, 3)))
        End If

        asat = RemotePath & "\Drivers\" & idx

        ss = New ADODB.Recordset
        ss.ActiveConnection = DB_Hardware
        ss.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        ss.LockType = ADODB.LockTypeEnum.adLockOptimistic
        ss.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' The controller address is zero-padded to four characters, so rt 12 is matched as '0012'.
        ' Without a matching row, no command is produced.
        ss.Open(TSQL("select * from controllers where Controller_Address = '" & Right("0000" & rt, 4) & "' and Controller_Type like '14%' AND poll = 1 and driver_id = " & idx & " and model = 'Enhanced'"))

        Dim yy, aact As Short
        Dim Ip_Value As Single = 0.25
        DLMeter_Val(Ip_Value)

        If Not (ss.EOF) Then
            rt = CShort(Val("0" & ss("CONTROLLER_ADDRESS")))
            rp = CShort(Val("0" & ss("physical_address")))
            yy = CShort(Val("0" & ss("controller_type")))
            Select Case yy
                ' Controller types 14000–14199 fall into this empty case and produce no command
                ' file.
                Case 14000 To 14199
                Case 14200 To 14999
                    He = New ADODB.Recordset
                    He.ActiveConnection = DB_Hardware
                    He.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                    He.LockType = ADODB.LockTypeEnum.adLockOptimistic
                    He.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    If InStr(ga, "D") <> 0 Then
                        ' The device is looked up by the full original address, with single quotes
                        ' doubled for the SQL literal.
                        He.Open(TSQL("select alarm_area_config FROM DEVICES where Address = '" & Replace(ga, "'", "''") & "'"))
                        aare1 = CStr(He.Fields("alarm_area_config").Value)
                        aare = ""
                        ' The values of pField 3, 4 and 5 are joined as digits into one string,
                        ' which Bin2Hex then converts.
                        For f = 0 To 2
                            aare = aare & CStr(Val(pField(f + 3, aare1)))
                        Next
                        aare = Bin2Hex(aare)
                        ' The door number is offset by four per physical address. For example, rp
                        ' 3 and sinp 2 give 10, which is sent as Hex "A".
                        aact = CShort(Val(((rp - 1) * 4) + sinp))
                        aide = "311 " & rt & " C21 " & Hex(ss("site")) & " " & Hex(rp) & " " & Hex(aact) & " " & Val(pField(1, aare1)) & " " & Bin2Hex(Dec2Bin(CStr(Val(pField(2, aare1))))) & " " & aare & " " & Bin2Hex(Dec2Bin(CStr(Val(pField(6, aare1))))) & " " & Bin2Hex(Dec2Bin(CStr(Val(pField(7, aare1))))) & " " & Bin2Hex(Dec2Bin(CStr(Val(pField(8, aare1))))) & " " & Bin2Hex(Dec2Bin(CStr(Val(pField(9, aare1)))))
                    End If
                    ' Without a D in the address, aide stays empty, so the file gets an empty
                    ' line.
                    i = CShort(FreeFile())
                    Ip_Value = 0.5
                    DLMeter_Val(Ip_Value)

                    aadr = Replace(aadr, ".", "_")
                    FileOpen(i, String.Concat(String.Concat(LocalPath, "\devicesaa", aadr), RandNum, ".tmp"), OpenMode.Output)
                    PrintLine(i, aide)
                    FileClose(i)

                    Ip_Value = 0.75
                    DLMeter_Val(Ip_Value)
                    If Not (ss.EOF) Then
                        ' The command file name joins lastmod(), ComputerName, the underscored
                        ' address and rt padded to three digits, so 12 becomes "012".
                        FileCopy(String.Concat(String.Concat(LocalPath, "\devicesaa", aadr), RandNum, ".tmp"), asat & "\Commands\" & lastmod() & ComputerName & "dev" & aadr & Right("000" & rt, 3) & "_U.cm3")
                    End If
                    Kill(String.Concat(String.Concat(LocalPath, "\devicesaa", aadr), RandNum, ".tmp"))
            End Select
            If He IsNot Nothing Then He.Close()
        End If
        ss.Close()

        Ip_Value = 1
        DLMeter_Val(Ip_Value)
        DLMeter_MSG = ""

        hide_ani()
        Exit Sub

HandleErrs:
        SHOW_ERR(Err.Number, Err.Description)
        ' Error 91 ends the sub right here without calling hide_ani. Any other error resumes at
        ' the statement after the one that failed.
        If Err.Number = 91 Then
        Else
            Resume Next
        End If
    End Sub

End Class
