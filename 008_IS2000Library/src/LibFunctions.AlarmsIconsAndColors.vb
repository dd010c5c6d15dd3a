' Maps event codes to an icon index and a colour setting name, keeps alarm bookkeeping in the
' hardware and alarm databases, and copies registry settings between keys. icons and colors read a
' two-letter prefix with Left and a number with Val(Right(...,3)), so both expect five-character
' codes such as "PC014". Alarm_Count builds a region list from stored settings before it queries
' the alarm table. Create_Serial_Number and IS2Unity write to the registry, and IS2Unity hands
' each group to CopyRegistryGroup once per hive.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.Win32

Partial Public Class LibFunctions
    ''' <summary>
    ''' Returns 0 when the prefix matches no Case, or for OO codes other than OO001 to OO004,
    ''' because the Short result starts at 0 and nothing sets it.
    ''' </summary>
    Function icons(ByVal e As String) As Short

        ' A runtime error is shown through SHOW_ERR and execution resumes at the next statement,
        ' so the function still returns whatever icon value had been set by then.
        On Error GoTo ErrHandler
        'returns the associated graphics to be used
        'search the first two characters for the string identifier
        Select Case Left(e, 2)
            Case "DO", "PO"
                icons = 1

            Case "HS"
                icons = 3

            Case "II", "IO"
                ' II and IO codes get icon 4 unless the full code is one listed here; for example
                ' IO011 gives 7, IO012 gives 5, and II005 falls through to 4.
                Select Case e
                    Case "IO008", "IO009"
                        icons = 5

                    Case "IO010", "IO013", "IO014"
                        icons = 6

                    Case "IO011"
                        icons = 7

                    Case "IO012"
                        icons = 5

                    Case Else
                        icons = 4
                End Select

            Case "TC", "MC"
                icons = 8

            Case "OO"
                Select Case e
                    Case "OO001", "OO002"
                        icons = 9

                    Case "OO003"
                        icons = 20

                    Case "OO004"
                        icons = 19

                    Case Else

                End Select

            Case "RI", "AZ", "SA"
                icons = 10

            Case "RO"
                icons = 11

            Case "SE", "CE"

                Select Case e
                    ' Every SE or CE code ends as 22 except SE003 and SE999, which give 12; CE
                    ' codes never equal the listed SE strings, so they land in Case Else.
                    Case "SE001", "SE002", "SE004", "SE005", "SE099"
                        icons = 22

                    Case "SE003", "SE999"
                        icons = 12

                    Case Else
                        icons = 22
                End Select

            Case "TS"
                icons = 13

            Case "UC"
                icons = 21

            Case "PC"
                ' When media_flag is 0, a sound named after the numeric suffix plays first; for
                ' "PC014" Val gives 14, so the file is "14.wav" with the leading zero dropped.
                If is2_global.media_flag = 0 Then play_media(Val(Right(e, 3)) & ".wav", 0)

                ' Only the first matching Case runs, so a number listed twice takes the earlier
                ' entry: 0 and 1 give 11, and 3 gives 6 from the list with 37 and 43.
                Select Case Val(Right(e, 3))
                    Case 0 To 2, 39
                        icons = 11

                    Case 8 To 13, 31 To 32, 38, 44, 53, 88, 107, 113 To 128, 184 To 199
                        icons = 11

                    Case 14, 93, 94, 203
                        icons = 5

                    Case 0, 1, 3, 6, 7, 37, 43, 200, 201
                        icons = 6

                    Case 15
                        icons = 7

                    Case 20 To 23, 42, 54 To 57, 92
                        icons = 9

                    Case 26 To 30, 33 To 34, 58 To 64
                        icons = 9
                        'tune board statues
                    Case 112, 137 To 144
                        icons = 19
                        'tune board com error
                    Case 111, 129 To 136
                        icons = 20

                    Case 52, 146
                        icons = 12

                    Case 159
                        icons = 13

                    Case 3

                    Case 24, 25, 46, 47, 204
                        icons = 21

                    Case 48 To 51, 73 To 79, 108
                        icons = 1

                    ' Unlisted PC numbers get 9; a non-numeric suffix reads as 0 through Val and
                    ' so gets 11 instead.
                    Case Else
                        icons = 9

                End Select
        End Select

        Exit Function

ErrHandler:
        is2_global.SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Stamps the id column of the first alarm_info row with lastmod and adds a row when the table
    ''' is empty; only the single row returned by top 1 is changed.
    ''' </summary>
    Sub Alarm_Refresh_ALM()
        ' Errors are ignored, so a failed open or update leaves the table as it was and gives no
        ' notice.
        On Error Resume Next
        Dim prs As Recordset

        prs = New Recordset

        With prs
            .ActiveConnection = DB_Hardware
            .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient

            .Open(TSQL("select top 1 * from [alarm_info]"))

            If .EOF Then
                .AddNew()
            End If
            .Fields("id").Value = lastmod
            .Update()

            .Close()
        End With
        prs = Nothing

    End Sub
    ''' <summary>
    ''' Counts the alarms whose region_id is one of the regions switched on in the Regions profile
    ''' string, and returns 0 when none match.
    ''' </summary>
    Function Alarm_Count() As Short
        On Error Resume Next
        Dim rs As Recordset
        Dim r As String = ""
        Dim nDifference As Integer
        Dim t As Short
        Dim act As String = ""


        'get number of regions
        nDifference = Val("0" & Read_Data("global_settings", 1, "Max_Regions"))
        If nDifference = 0 Then nDifference = 20

        ' The Regions string holds one flag per region and is padded with zeros and cut to exactly
        ' nDifference characters, so missing trailing flags count as off and extra ones are
        ' dropped.
        act = Left(Read_Pro(0, "Regions", 0) & StrDup(nDifference, "0"), nDifference)

        r = ""

        ' The character position is the region id: with act "10100..." r becomes "1,3,".
        For t = 1 To Len(act)
            If Mid(act, t, 1) = "1" Then r = r & t & ","
        Next
        ' The trailing 0 closes the list and keeps the IN clause valid when no region is on,
        ' giving "in (0)".
        r = r & "0"

        rs = New Recordset

        With rs
            .ActiveConnection = DB_Alarms
            .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient

            .Open(TSQL("select id from alarms where [region_id] in (" & r & ")"))

            If Not .EOF Then
                ' MoveLast before reading RecordCount makes the client cursor report the full
                ' number of rows.
                .MoveLast()
                Alarm_Count = .RecordCount
            Else
                Alarm_Count = 0
            End If
            .Close()
        End With
    End Function
    Sub Config_Write(ByVal s As String, ByVal f As String, ByVal v As String)

    End Sub

    Sub ToastMsg(ByVal m As String)

    End Sub
    ''' <summary>
    ''' Returns the remote host's MAC address as plain hex digits and stores a value derived from it
    ''' in both registry hives; returns an empty string when the MAC lookup does not return 0.
    ''' </summary>
    Function Create_Serial_Number(ByVal IP_Address As String, ByVal OEM_Password As String, ByVal OEM_Path As String) As String
        On Error GoTo ErrorSub
        Create_Serial_Number = ""
        Dim MacAddr As String = ""
        Dim lp As Short
        Dim arr() As String
        Dim st As String = ""


        If MAC_ID.GetRemoteMACAddress(IP_Address, MacAddr) = 0 Then
            'create serial number from the mac address and the oem password
            arr = Split(MacAddr, "-")
            MacAddr = ""
            For lp = 0 To UBound(arr)
                MacAddr = MacAddr & (Right("00" & arr(lp), 2))
            Next

            ' xKeyHide combines the joined MAC string with OEM_Password, and the result is written
            ' under the same value name at OEM_Path in both HKEY_LOCAL_MACHINE and
            ' HKEY_CURRENT_USER.
            st = xKeyHide(MacAddr, OEM_Password)

            'now write out the serial number to the registry
            PutRegistryString("HKEY_LOCAL_MACHINE\" & OEM_Path, "{0001-qqwprtwerqwreqwra-FFFEWA-FFFBBF1}", st)
            PutRegistryString("HKEY_CURRENT_USER\" & OEM_Path, "{0001-qqwprtwerqwreqwra-FFFEWA-FFFBBF1}", st)

            Create_Serial_Number = MacAddr

        End If

ExitSub:
        Exit Function
ErrorSub:
        ' An error skips only the failing statement, so a failed registry write still lets the MAC
        ' string be returned.
        Resume Next
    End Function

    ''' <summary>
    ''' Copies six IS2000 registry groups to DraroNex in both hives and sets the product name. This
    ''' runs only while the user's OEM_Index is not 7.
    ''' </summary>
    Sub IS2Unity()
        'copy all the standard registry entries - JALBELIX key
        Dim i As Short
        Dim s As String = ""
        Dim h As RegistryKey
        Dim key As String
        Dim key2 As String
        Dim oemIndex As Short

        'reset the key for the product version
        oemIndex = Val("0" & My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft", "OEM_Index", ""))
        If oemIndex <> 7 Then
            ' The index is written as 7 to both hives before the copy, so later calls find 7 and
            ' skip the whole block.
            oemIndex = 7
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft", "OEM_Index", CStr(oemIndex) & "")
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft", "OEM_Index", CStr(oemIndex) & "")
            For i = 1 To 6
                Select Case i
                    Case 1
                        s = "11008"
                    Case 2
                        s = "OS"
                    Case 3
                        s = "Aspect_Ratio"
                    Case 4
                        s = "AutoLogon"
                    Case 5
                        s = "Event_Manager"
                    Case 6
                        s = "ID_Badging"
                End Select
                ' key is a full path under the hive root, while key2 is relative to the vendor
                ' key, because CopyRegistryGroup adds the "SOFTWARE\" vendor prefix itself.
                key = "SOFTWARE\JALBELIX Corporation\IS2000\" & s
                key2 = "DraroNex\" & s

                '############################ HKEY_LOCAL_MACHINE
                h = Registry.LocalMachine
                CopyRegistryGroup(h, key, key2)

                '############################ HKEY_CURRENT_USER
                h = Registry.CurrentUser
                CopyRegistryGroup(h, key, key2)
            Next

            ' ProductName is set after the loop, so it overrides any ProductName value copied over
            ' from the OS group.
            PutRegistryString("HKEY_LOCAL_MACHINE\SOFTWARE\JALBELIX Corporation\DraroNex\OS", "ProductName", "DraroNex")
            PutRegistryString("HKEY_CURRENT_USER\SOFTWARE\JALBELIX Corporation\DraroNex\OS", "ProductName", "DraroNex")
        End If
    End Sub

    ''' <summary>
    ''' Copies the values of group key in hive h to key2 under the JALBELIX key, each with its
    ''' registry type. OpenSubKey returns Nothing for a missing key, so a missing group is skipped.
    ''' </summary>
    Private Sub CopyRegistryGroup(ByVal h As RegistryKey, ByVal key As String, ByVal key2 As String)
        Using src As RegistryKey = h.OpenSubKey(key)
            If src IsNot Nothing Then
                ' CreateSubKey opens the target when it already exists, so values of the same name
                ' are overwritten and other values there are left in place.
                Using dst As RegistryKey = h.CreateSubKey("SOFTWARE\JALBELIX Corporation\" & key2)
                    For Each vname As String In src.GetValueNames()
                        ' DoNotExpandEnvironmentNames keeps expandable strings in their raw %NAME%
                        ' form, and passing GetValueKind keeps the type, so expandable values stay
                        ' expandable in the copy.
                        dst.SetValue(vname, src.GetValue(vname, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), src.GetValueKind(vname))
                    Next
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns the name of a colour setting rather than a colour; for example "SE003" gives
    ''' "lt2purple" and an unknown prefix gives "screen_fc".
    ''' </summary>
    Function colors(ByVal ed As String) As String
        On Error GoTo ErrHandler
        ' s starts empty, so a code whose inner Select has no matching Case, such as DO200 or
        ' HS003, returns an empty string.
        Dim s As String = ""
        'returns the associated colors to be used on the forms
        'search the first two characters for the string identifier
        Select Case Left(ed, 2)
            Case "AZ"
                Select Case Val(Right(ed, 3))
                    Case 1
                        s = "alarm_c"
                    Case 2
                        s = "online_c"
                    Case 6
                        s = "alarm_c"
                    Case Else
                        s = "screen_fc"
                End Select

            Case "DO"
                Select Case Val(Right(ed, 3))
                    Case 1 To 99
                        s = "alarm_c"
                    Case 101 To 199
                        s = "online_c"
                    ' These four numbers lie outside both main DO ranges: 298 and 398 count as
                    ' online, while 299 and 399 count as alarm.
                    Case 298, 398
                        s = "online_c"
                    Case 299, 399
                        s = "alarm_c"
                End Select

            Case "RO"
                Select Case Val(Right(ed, 3))
                    Case 1 To 2, 20 To 25, 44 To 47, 50, 71
                        s = "ac_c"
                    Case 3 To 19, 26 To 41, 60, 70, 72, 73
                        s = "alarm_c"
                End Select
            Case "IO"
                Select Case Val(Right(ed, 3))
                    Case 1
                        'COMFORT
                    Case 2, 8, 9, 44
                        s = "alarm_c"
                    Case 3 To 7
                        'occupied mode - same as gray bars
                        s = "fault_c"
                    Case 10, 13, 14
                        s = "ac_c"
                End Select
            Case "II"                   'new lights
                s = "mode_c"
            Case "MC"                   'mirror control
                s = "mode_c"
            Case "HS"
                Select Case Val(Right(ed, 3))
                    Case 1
                        s = "online_c"
                    Case 2
                        s = "alarm_c"
                End Select

            Case "PO"
                Select Case Val(Right(ed, 3))
                    Case 1
                        s = "online_c"
                    Case 2
                        s = "fault_c"
                    Case 3
                        s = "alarm_c"
                    Case 10, 20
                        s = "online_c"
                    Case 11, 21
                        s = "alarm_c"
                End Select

            ' SE codes take their colours from the later SE branch.
            Case "CE"
                Select Case Val(Right(ed, 3))
                    Case 1 To 99
                        s = "alarm_c"
                    Case 101 To 199
                        s = "online_c"
                End Select
            Case "OO"
                s = "mode_c"
                Select Case Val(Right(ed, 3))
                    Case 1 To 4
                        'mirror control
                End Select

            Case "RI"
                s = "mode_c"
            Case "SA"
                Select Case Val(Right(ed, 3))
                    Case 1, 3 To 5, 6
                        s = "alarm_c"
                    Case 2
                        s = "online_c"
                End Select

            Case "SE"
                ' Unlisted SE numbers fall to user_c, the same colour as SE001 and SE002.
                Select Case Val(Right(ed, 3))
                    Case 1 To 2
                        s = "user_c"
                    Case 3
                        s = "lt2purple"
                    Case 4
                        s = "alarm_c"
                    Case 20 To 22
                        s = "mode_c"
                    Case 23 To 24
                        s = "alarm_c"
                    Case 40, 42
                        s = "lt2purple"
                    Case 41
                        s = "alarm_c"
                    Case 999
                        s = "alarm_c"
                    Case Else
                        s = "user_c"
                End Select

            Case "TC"
                s = "mode_c"

            Case "TS"
                s = "mode_c"

            Case "UC"
                s = "initiate_c"

            Case "PC"
                ' A non-numeric suffix reads as 0 and gives ac_c; 14 is alarm_c here, although
                ' icons gives it icon 5.
                Select Case Val(Right(ed, 3))
                    ' As in icons, the first matching Case wins.
                    Case 0 To 2, 39
                        s = "ac_c"
                    Case 8 To 14, 31, 32, 38, 44, 53, 88, 107, 113 To 128, 184 To 199
                        s = "alarm_c"
                    Case 16, 18, 26, 48, 58, 77, 78, 79, 108, 146, 148, 157, 202, 208, 219, 220
                        s = "alarm_c"
                    Case 27, 49, 60, 76, 82
                        s = "online_c"
                    Case 3
                        s = "mode_c"
                    Case 204
                        s = "user_c"
                    Case Else
                        s = "black"
                End Select
            Case Else
                s = "screen_fc"
        End Select

        colors = s

        Exit Function

' Errors show through SHOW_ERR and then resume, so colors returns whatever s held when the error
' happened.
ErrHandler:
        is2_global.SHOW_ERR(Err.Number, Err.Description)
        Resume Next

    End Function
End Class
