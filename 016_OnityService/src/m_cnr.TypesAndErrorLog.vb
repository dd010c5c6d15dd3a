Imports OnityInterface
Imports OnityInterface.WAPManager
Imports Microsoft.Win32

Partial Module m_cnr

    'All Existing Controllers for this Driver
    Public Structure Controller_Type
        Dim IP As String
        Dim Info As String                      'Additional info about the controller (Model#,HWRevision#,FWRevision, Protocol)
        Dim serial_num As String                'CPU Serial Number
        Dim Status As Int16                     '-1 = Not Installed; 0 = error1; -2 = for replace; 1 = active; -3 = No Gateway; -4 = FW between 23000 and 240000; -5 = failed to connect; -6 = Polling at a much slower rate
        Dim DownloadTimer As Double
        Dim StatusTimer As Double
        Dim Heartbeat As Int16                  'Monitors ethernet port for activity
        Dim Counter As Int16                    'Used to time out events being sent (acks not received)
        Dim SCP_Que As Int32                    'Location in the SCP_Que Array
        Dim Model As String                     'Model number
        Dim Polly As Int16                      'Status of Driver for this Controller. -1 = Downloading, 0 = Polling, -2 = Driver Advance Option
        Dim Frequency_Agility As Boolean        ' true = frequency agility
        Dim Channel_ID As UInt32                'Current Channel
        Dim Low_Battery_Count As Int16          'Issue a warning on the first low battery report for each lock
        Dim DC_Flag As Boolean()                'Download Control Flag
        Dim DC_Time As Date()                   'Download timer
        Dim DC_ACTime() As Int16                'Activation time for download timer
        Dim Lock_Name As String()               'Lock name returned from Primex as text
        Dim Lock_Deadbolt As String()           'Deadbolt status Either out or in
        Dim Door_Status As String()             'Door status Either Open or Closed (Not Monitored)
        Dim Lock_Status As String()             'Lock status Either locked, unlocked, failed dl, Downloading, Recieving_DL, Accepted_DL, Completed_DL
        Dim Lock_Num_Users As String()          'This was the Primex Users (0-5000) Now it is the open function number
        Dim Lock_Battery_Level As String()      'Battery life in percent
        Dim Lock_Firmware_Version As String()   'Reports the firmware version of the lock
        Dim Lock_Reader_Firmware_Version As String() ' For I5 and S5 - 3 bytes
        Dim Lock_Hardware_Version As String()   'Reports the lock hardware version. Primex is 0. S5 adds byte 7 onward.
        Dim Lock_WLM_Version As String()        'Reports the WLM version
    End Structure

    Public Enum T_KeyClasses
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
        HKEY_CURRENT_CONFIG = &H80000005
    End Enum

    Public Structure DB_Con
        Dim Provider As String
        Dim StrCnn As String
        Dim Cnn_Access As String
        Dim Cnn_Hardware As String
        Dim Cnn_Alarms As String
        Dim Cnn_Events As String
    End Structure

    Public Structure Uni_Comm
        Dim EOM As String
        Dim SOM As String
        Dim CKM As String
    End Structure

    Public Structure Driver_Com
        Dim baud_rate As String                     'The speed at which information will be transmitted
        Dim Connection_Type As Int16               'How will the software communicate to the COM port. RS-232 or RS-422 etc.
        Dim Password As String                      'Used to change hardware configuration
    End Structure

    ''' <summary>
    ''' cc indexes Controller, STAT_CNTRL and Write_Status, so it must be within their bounds. f
    ''' forces both the config request and an immediate status poll.
    ''' </summary>
    Public Sub Request_IO(ByVal cc As UInt32, ByVal f As Boolean)
        On Error GoTo err_request_io

        Dim strSN As String = Controller(cc).serial_num
        ' The WAP config is requested when the controller serial differs from the Onity_Site_ID
        ' setting, or on every forced call.
        If (strSN <> IS2_Lib.readsys2("OS", "Onity_Site_ID") Or f) Then
            OnityInterface.WAPManager.Instance.GetWAPConfig(cc)
        End If

        ' 22000 is above the 21600 threshold, so forcing always polls on this call.
        If f = True Then Controller(cc).StatusTimer = Timer + 22000

        ' Timer counts seconds since midnight, so this is negative while waiting. A poll runs once
        ' six hours (21600 s) have passed, e.g. StatusTimer 1000 and Timer 22700 gives -21700. It
        ' also runs after midnight resets Timer, e.g. 80000 - 100 = 79900.
        Select Case Controller(cc).StatusTimer - Timer
            Case Is > 21600, Is < -21600
                Controller(cc).StatusTimer = Timer
                WAPManager.Instance.GetConnectedLockStatus(cc)
                Log_Error_Events("->Request IO checking for " & cc)
                ' Only lock slots 1 to 32 whose poll flag is 3 get their audit trail and lock
                ' details read.
                For h As Integer = 1 To 32
                    If STAT_CNTRL(cc, h, 2) = 3 Then
                        Dim w As UInt32 = LockNum(cc, h)
                        Log_Error_Events("->Request IO was sent to " & Driver_ID & "." & cc & "." & h)
                        ' Get the complete audit trail from the lock.
                        WAPManager.Instance.GetCompleteAuditTrail(cc, w)
                        WAPManager.Instance.ReadLockInfo(cc, w)
                    End If
                Next
                ' Flags this controller's configuration for writing after every poll pass, even
                ' when no lock matched.
                Write_Status(cc) = 3
            Case Else
        End Select

        Exit Sub
err_request_io:
        errName = "err_request_io"
        show_err("Request_IO:  " & Err.Description)
        ' Resume Next carries on with the statement after the failing one, so one failed call does
        ' not stop the remaining locks.
        Resume Next
    End Sub

    Public Sub err_Log(ByVal msg As String)
        If Debug_Mode > 0 Then

            ' GMT is refreshed on every write, so ZULU timestamps follow offset changes.
            GMT = Get_GMT()
            Dim i As Int16 = FreeFile()
            ' Appends when the log exists. Otherwise Output mode creates it.
            If Len(Dir(LocalPath & "\errors.log")) > 0 Then
                FileOpen(i, LocalPath & "\errors.log", OpenMode.Append)
            Else
                FileOpen(i, LocalPath & "\errors.log", OpenMode.Output)
            End If
            Dim NOW_TIME As String
            If ZULU_Time = 0 Then
                NOW_TIME = Now
            Else
                ' GMT is in seconds and is subtracted from local time to get a GMT timestamp.
                NOW_TIME = DateAdd(DateInterval.Second, -GMT, Now).ToString
            End If
            PrintLine(i, NOW_TIME & ":  " & msg)
            FileClose(i)

        End If
    End Sub

    Public Function MBOX(ByVal p As String, _
                         Optional ByVal b As Int16 = 0, _
                         Optional ByVal t As String = "", _
                         Optional ByVal h As String = "", _
                         Optional ByVal c As Int16 = 0) As Int16
        Dim err_msg As String = ""
        ' Returns 0 without showing anything when Display_MCS is off. Otherwise it returns the
        ' MsgBox result.
        MBOX = 0
        If Display_MCS Then
            MBOX = MsgBox(p, b, t)
        End If
    End Function

End Module
