' Builds one text command file per polled controller of the 12000, 16000, 19xxx and 24xxx families
' and copies it into the Commands folder of the controller's driver. Data flows from the Drivers
' table to controllers, then sub_controllers, then the DEVICES rows whose address starts with
' "driver.controller.sub-controller". Each sub-controller gets a 109 line and three passes:
' readers (R), inputs (I) and outputs (O). The reader pass marks door contact, strike, REX and
' elevator points in the shared device array, and the input and output passes read those marks, so
' the reader pass must run first. Device_type fields are written back along the way, and I_Areas
' runs after each controller's file is copied.
Option Strict Off
Option Explicit On
Imports System
Imports Chilkat
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Partial Public Class LibFunctions
    ''' <summary>
    ''' SCP_ADR "I" processes every matching controller of every driver. Any other value is compared
    ''' with the controllers.Address column, so only that controller is processed. Progress is shown
    ''' through DLMeter_MSG and DLMeter_Val.
    ''' </summary>
    Public Sub I_devices(ByVal SCP_ADR As String)

        ' Any runtime error jumps to endsub. That handler reports the error and resumes at the
        ' statement after the one that failed, so a single bad row or field does not end the whole
        ' run.
        On Error GoTo endsub
        Dim FILE_NUM As Short
        Dim disp As String = ""
        Dim rs2 As ADODB.Recordset
        Dim DRIVER_ID As Short
        Dim RS1 As ADODB.Recordset
        Dim DEV_NUM As Short
        Dim PROT_ED_STATUS As String = ""
        Dim PHONE_OUTPUT_REF As String = ""
        Dim CONTACT As String
        Dim MODEL As Short
        Dim READER_MODE As Short
        Dim CHANNEL As Short
        Dim Momentary_Time As Short
        Dim Controller_Type As Short
        Dim ONLINE_STATUS As Short
        Dim DEVICE_STATUS As String = ""
        Dim CD_ADR As Short
        Dim Dev_ad As Short
        Dim PA_TIME As Short
        Dim PA_FLAG As Short
        Dim G_ad As Short
        Dim G_NAME As String = ""
        Dim GCMD As String = ""
        Dim CHANNEL2 As Short
        Dim rs4 As ADODB.Recordset
        Dim rs3 As ADODB.Recordset
        Dim rs5 As ADODB.Recordset
        Dim rs6 As ADODB.Recordset
        Dim dc_flg As String = ""
        Dim LOCALDIR As String = ""
        Dim phy_adr As Short
        Dim site As Short
        Dim dev_add As Short
        Dim datalen As Double
        Dim Door_Contact_APM As Short
        Dim Door_Contact_address As Short
        Dim Door_Strike_APM As Short
        Dim Door_Strike_address As Short
        Dim REX1_APM As Short
        Dim REX1_address As Short
        Dim REX1_TZ As Short
        Dim REX2_APM As Short
        Dim REX2_address As Short
        Dim REX2_TZ As Short
        Dim L_M As Short
        Dim L_Strike As Short
        Dim L_Contact As Short
        Dim tmp_arr() As String
        ' Index one is the sub-controller address (0 to 31) and index two is the one-based point
        ' number (1 to 16). In index three, slot 2 holds input roles (DC, FS, REX) and slot 3
        ' holds output roles (DS, ER). An address or point outside these bounds raises an error
        ' that goes to endsub.
        Dim device(31, 16, 3) As String

        ReDim device(31, 16, 3)

        gModuleName = "I_Devices"


        ' Forward-only client-side recordset over every driver id. Each driver gets its own pass
        ' through its controllers.
        rs1 = New ADODB.Recordset
        rs1.ActiveConnection = DB_Hardware
        rs1.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
        rs1.LockType = ADODB.LockTypeEnum.adLockOptimistic
        rs1.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs1.Open(TSQL("select driver_id from Drivers"))
        ' gbl_errnum is cleared before each loop that tests db_err_proc. When db_err_proc returns
        ' True, the method clears the meter message, hides the animation and returns.
        gbl_errnum = 0
        While rs1.EOF = False
            If db_err_proc() Then
                DLMeter_MSG = ""
                Call hide_ani()
                Exit Sub
            End If

            DRIVER_ID = rs1.Fields("driver_id").Value
            ' Each driver has its own folder, and the finished file is copied into its "Commands"
            ' subfolder.
            LOCALDIR = RemotePath & "\Drivers\" & DRIVER_ID
            ' Holds the controllers for the current driver. It is opened with one of the two
            ' queries below, depending on SCP_ADR.
            rs4 = New ADODB.Recordset
            rs4.ActiveConnection = DB_Hardware
            rs4.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
            rs4.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs4.LockType = ADODB.LockTypeEnum.adLockOptimistic

            If SCP_ADR = "I" Then
                ' Only rows with poll = 1 are taken. The type must equal 12000 or 16000, or start
                ' with 24 or 19, and the row must belong to the current driver.
                rs4.Open(TSQL("select * from controllers where poll = 1 and (controller_type = '12000' or controller_type = '16000' or controller_type like '24%' or controller_type like '19%') and driver_id = " & DRIVER_ID))
            Else
                ' Single quotes in SCP_ADR are doubled so the value stays inside the SQL string
                ' literal.
                rs4.Open(TSQL("select * from controllers where Address = '" & Replace(SCP_ADR, "'", "''") & "' and (controller_type = '12000' or controller_type = '16000' or Controller_Type like '24%' or controller_type like '19%') AND poll = 1 and driver_id = " & DRIVER_ID))
            End If

            If Not rs4.EOF Then
                gbl_errnum = 0
                While rs4.EOF = False
                    If db_err_proc() Then
                        DLMeter_MSG = ""
                        Call hide_ani()
                        Exit Sub
                    End If

                    ' Prefixing "0" makes Val return 0 for a Null or empty field; for example ""
                    ' becomes "0" and gives 0, and "16000" becomes "016000" and gives 16000. A
                    ' stored type such as 24100 passes the query filter but matches no Case below,
                    ' so no file is produced for it.
                    Controller_Type = Val("0" & rs4.Fields("controller_type").Value)
                    CD_ADR = Val("0" & rs4.Fields("CONTROLLER_ADDRESS").Value)
                    phy_adr = Val("0" & rs4.Fields("physical_address").Value)
                    site = Val("0" & rs4.Fields("site").Value)
                    Select Case Controller_Type
                        Case 12000, 16000, 19000, 24000
                            ' The role array is cleared for every controller. Without this,
                            ' DC/DS/REX marks left by the previous controller's readers would
                            ' change how this controller's inputs and outputs are written.
                            For brd_idx As Integer = 0 To 31
                                For PA_TIME = 1 To 16
                                    For CHANNEL = 1 To 3
                                        device(brd_idx, PA_TIME, CHANNEL) = ""
                                    Next CHANNEL
                                Next PA_TIME
                            Next brd_idx

                            ' Progress text shows the driver and controller address, for example
                            ' "(1.5)".
                            DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31909) & " (" & DRIVER_ID & "." & CD_ADR & ")"

                            ' One temporary file under LocalPath, named with RandNum, is reused
                            ' for every controller. It is copied and then deleted before the next
                            ' controller starts.
                            FILE_NUM = FreeFile()
                            FileOpen(FILE_NUM, LocalPath & "\devices" & RandNum & ".tmp", OpenMode.Output)

                            ' datalen stays 0 for the whole run. It fills the second field of the
                            ' 122, 109 (for most types), 110 to 114 and 115 lines.
                            datalen = 0
                            ' Nine fixed 122 lines come first in every file, and only CD_ADR
                            ' changes between controllers. For example, CD_ADR 5 gives "122 0 5 1
                            ' 1 0 0 1 1 0 0 0 0".
                            PrintLine(FILE_NUM, "122 " & datalen & " " & CD_ADR & " 1 1 0 0 1 1 0 0 0 0")
                            PrintLine(FILE_NUM, "122 " & datalen & " " & CD_ADR & " 1 2 2 2 1 1 0 0 0 0")
                            PrintLine(FILE_NUM, "122 " & datalen & " " & CD_ADR & " 1 4 3 3 1 1 0 0 0 0")
                            PrintLine(FILE_NUM, "122 " & datalen & " " & CD_ADR & " 1 5 1 1 4 4 0 0 0 0")
                            PrintLine(FILE_NUM, "122 " & datalen & " " & CD_ADR & " 1 6 1 1 4 4 0 0 0 0")
                            PrintLine(FILE_NUM, "122 " & datalen & " " & CD_ADR & " 1 7 1 1 4 4 0 0 0 0")
                            PrintLine(FILE_NUM, "122 " & datalen & " " & CD_ADR & " 1 8 1 1 4 4 0 0 0 0")
                            PrintLine(FILE_NUM, "122 " & datalen & " " & CD_ADR & " 1 11 0 1 3 3 4 0 0 0")
                            PrintLine(FILE_NUM, "122 " & datalen & " " & CD_ADR & " 1 12 2 2 5 5 2 0 0 0")


                            rs3 = New ADODB.Recordset
                            rs3.ActiveConnection = DB_Hardware
                            rs3.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                            rs3.LockType = ADODB.LockTypeEnum.adLockOptimistic
                            rs3.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            ' Sub-controllers are matched on the controller's text address column,
                            ' not on CONTROLLER_ADDRESS. Quotes in that value are doubled.
                            rs3.Open(TSQL("select * from sub_controllers where controller_address = '" & Replace("" & rs4.Fields("address").Value, "'", "''") & "'"))
                            If Do_Not_Show = 0 Then Call show_ani(("filecopy"))
                            Dim dispcnt As Single = 0
                            ' Moving to the last row and back gives RecordCount. That count is the
                            ' denominator for the progress fraction updated after each
                            ' sub-controller.
                            rs3.MoveLast()
                            Dim recount As Single = rs3.RecordCount
                            rs3.MoveFirst()
                            gbl_errnum = 0
                            If rs3.EOF = False Then
                                While Not rs3.EOF
                                    If db_err_proc() Then
                                        FileClose(FILE_NUM)
                                        DLMeter_MSG = ""
                                        Kill(LocalPath & "\devices" & RandNum & ".tmp")
                                        Call hide_ani()
                                        Exit Sub
                                    End If

                                    ' Only POLL = 1 marks the sub-controller online. Any other
                                    ' value, including 0, writes 0 into the 109 line.
                                    If rs3.Fields("POLL").Value = 1 Then
                                        ONLINE_STATUS = 1
                                    Else
                                        ONLINE_STATUS = 0
                                    End If
                                    Dev_ad = Val("0" & rs3.Fields("sub_controller_ADDRESS").Value)
                                    ' comm_channel is turned into a CHANNEL/CHANNEL2 pair: 3 gives
                                    ' 17/17, 4 gives 34/34, 5 gives 51/51, 10 gives 0/17, 20 gives
                                    ' 34/51, and anything else gives 0/0. The model switch below
                                    ' may rewrite the pair.
                                    CHANNEL = Val("0" & rs3.Fields("comm_channel").Value)
                                    If CHANNEL = 3 Then
                                        CHANNEL = 17
                                        CHANNEL2 = CHANNEL
                                    ElseIf CHANNEL = 4 Then
                                        CHANNEL = 34
                                        CHANNEL2 = CHANNEL
                                    ElseIf CHANNEL = 5 Then
                                        CHANNEL = 51
                                        CHANNEL2 = CHANNEL
                                    ElseIf CHANNEL = 10 Then
                                        CHANNEL = 0
                                        CHANNEL2 = 17
                                    ElseIf CHANNEL = 20 Then
                                        CHANNEL = 34
                                        CHANNEL2 = 51
                                    Else
                                        CHANNEL = 0
                                        CHANNEL2 = CHANNEL
                                    End If
                                    ' PA_FLAG starts at 0 for every sub-controller. Only the model
                                    ' cases below can set it to 1.
                                    PA_FLAG = 0
                                    Select Case rs4.Fields("model").Value.ToString
                                        ' On these models both channels are forced to 0. PA_FLAG
                                        ' is 1 for every sub-controller except address 0.
                                        Case "SCP-2", "EPC-1"
                                            CHANNEL = 0
                                            CHANNEL2 = 0
                                            If Dev_ad = 0 Then
                                                PA_FLAG = 0
                                            Else
                                                PA_FLAG = 1
                                            End If
                                        Case "EPC-1 PIM"
                                            PA_FLAG = 0
                                        ' On these models the pair is reduced further. 0/0 stays
                                        ' 0/0, and 0/17 (comm_channel 10) becomes 0/1, both with
                                        ' PA_FLAG 0. 34/34 becomes 0/0 and 34/51 becomes 0/1, both
                                        ' with PA_FLAG 1. 51/51 becomes 1/1 with PA_FLAG 1. 17/17
                                        ' matches no Case and stays as it is with PA_FLAG 0.
                                        Case "Ethernet", "Extended", "SCP-M", "SCP-M PIM"
                                            Select Case CHANNEL
                                                Case 0
                                                    If CHANNEL = CHANNEL2 Then
                                                        CHANNEL = 0
                                                        CHANNEL2 = 0
                                                        PA_FLAG = 0
                                                    Else
                                                        CHANNEL = 0
                                                        CHANNEL2 = 1
                                                        PA_FLAG = 0
                                                    End If
                                                Case 34
                                                    PA_FLAG = 1
                                                    If CHANNEL = CHANNEL2 Then
                                                        CHANNEL = 0
                                                        CHANNEL2 = 0
                                                    Else
                                                        CHANNEL = 0
                                                        CHANNEL2 = 1
                                                    End If
                                                Case 51
                                                    PA_FLAG = 1
                                                    CHANNEL = 1
                                                    CHANNEL2 = 1
                                            End Select
                                        ' On Compact only the 0/17 pair from comm_channel 10 is
                                        ' changed, to 0/1. Other pairs such as 34/51 keep their
                                        ' mapped values. Models not listed here keep the mapped
                                        ' pair unchanged.
                                        Case "Compact"
                                            If CHANNEL <> CHANNEL2 Then
                                                If CHANNEL2 = 17 Then
                                                    CHANNEL = 0
                                                    CHANNEL2 = 1

                                                End If

                                            End If

                                    End Select

                                    CONTACT = "" & rs3.Fields("description").Value

                                    ' MODEL is reset for every sub-controller. Type 12202 sets it
                                    ' to Dev_ad, which makes reader numbers Dev_ad*16+G_ad instead
                                    ' of Dev_ad*2+G_ad. Type 24100 sets it to -2, which forces
                                    ' every reader row into the OWL Reader branch.
                                    MODEL = -1
                                    DEVICE_STATUS = ""

                                    ' The sub-controller type picks the 109 line layout. A type
                                    ' not listed here writes no 109 line, but its readers, inputs
                                    ' and outputs are still processed. DEV_NUM is set only by the
                                    ' listed 12xxx and 16xxx cases; otherwise it keeps its earlier
                                    ' value.
                                    Select Case rs3.Fields("sub_controller_type").Value.ToString
                                        Case "12100"
                                            DEV_NUM = 16
                                            ' Worked example: CD_ADR 5, Dev_ad 2, online, PA_FLAG
                                            ' 1, channels 0/1 gives "109 0 5 2 16 16 2 80 0 0 -1 1
                                            ' 1 0 1 2 3 0 3 3 -1". The + is evaluated before &, so
                                            ' Dev_ad + 1 is the number 3.
                                            DEVICE_STATUS = "109 " & datalen & " " & CD_ADR & " " & Dev_ad & " 16 16 2 80 0 0 -1 " & ONLINE_STATUS & " " & PA_FLAG & " " & CHANNEL & " " & CHANNEL2 & " " & Dev_ad & " 3 0 " & Dev_ad + 1 & " " & Dev_ad + 1 & " -1"
                                        Case "12110"
                                            DEV_NUM = 16
                                            DEVICE_STATUS = "109 " & datalen & " " & CD_ADR & " " & Dev_ad & " 16 16 2 81 1 0 -1 " & ONLINE_STATUS & " " & PA_FLAG & " " & CHANNEL & " " & CHANNEL2 & " " & Dev_ad & " 3 0 " & Dev_ad + 1 & " " & Dev_ad + 1 & " -1"
                                        Case "12111"
                                            DEV_NUM = 16
                                            DEVICE_STATUS = "109 " & datalen & " " & CD_ADR & " " & Dev_ad & " 16 16 2 82 1 0 -1 " & ONLINE_STATUS & " " & PA_FLAG & " " & CHANNEL & " " & CHANNEL2 & " " & Dev_ad & " 3 0 " & Dev_ad + 1 & " " & Dev_ad + 1 & " -1"
                                        Case "12102"
                                            DEV_NUM = 16
                                            DEVICE_STATUS = "109 " & datalen & " " & CD_ADR & " " & Dev_ad & " 16 16 2 84 0 0 -1 " & ONLINE_STATUS & " " & PA_FLAG & " " & CHANNEL & " " & CHANNEL2 & " " & Dev_ad & " 3 0 " & Dev_ad + 1 & " " & Dev_ad + 1 & " -1"
                                        Case "12101"
                                            DEV_NUM = 16
                                            ' The 12101 layout ends after "3 0" and does not have
                                            ' the two Dev_ad + 1 fields or the final -1.
                                            DEVICE_STATUS = "109 " & datalen & " " & CD_ADR & " " & Dev_ad & " 16 16 2 83 0 0 -1 " & ONLINE_STATUS & " " & PA_FLAG & " " & CHANNEL & " " & CHANNEL2 & " " & Dev_ad & " 3 0"
                                        Case "12103"
                                            DEV_NUM = 16
                                            DEVICE_STATUS = "109 " & datalen & " " & CD_ADR & " " & Dev_ad & " 16 16 2 85 0 0 -1 " & ONLINE_STATUS & " " & PA_FLAG & " " & CHANNEL & " " & CHANNEL2 & " " & Dev_ad & " 3 0 " & Dev_ad + 1 & " " & Dev_ad + 1 & " -1"
                                        Case "12104"
                                            DEV_NUM = 16
                                            ' The 12104 line is fixed apart from the addresses. It
                                            ' always writes online 1 and zero channels, whatever
                                            ' POLL and the channel mapping produced.
                                            DEVICE_STATUS = "109 0 " & CD_ADR & " " & Dev_ad & " 16 16 2 88 0 0 -1 1 0 0 0 0 3 0"
                                        Case "12201"
                                            DEV_NUM = 16
                                            DEVICE_STATUS = "109 " & datalen & " " & CD_ADR & " " & Dev_ad & " 0 0 8 100 0 0 -1 " & ONLINE_STATUS & " " & PA_FLAG & " " & CHANNEL & " " & CHANNEL2 & " " & Dev_ad & " 3 0 " & Dev_ad + 1 & " " & Dev_ad + 1 & " -1"
                                        Case "12202"
                                            DEV_NUM = 16
                                            MODEL = Dev_ad
                                            ' In the 12202 line the channel fields are always "0
                                            ' 0", and MODEL (here equal to Dev_ad) takes the
                                            ' position used by Dev_ad in the other layouts.
                                            DEVICE_STATUS = "109 0 " & CD_ADR & " " & Dev_ad & " 32 16 16 101 0 0 -1 " & ONLINE_STATUS & " " & PA_FLAG & " 0 0 " & MODEL & " 3 0 -1 -1 -1 0 0 0"


                                        Case "16102"
                                            DEV_NUM = 16
                                            ' The 16xxx layouts ignore the mapped channels and
                                            ' PA_FLAG. For 16102, address 0 writes "0 0 0" and any
                                            ' other address writes "0 1 1".
                                            If Dev_ad = 0 Then
                                                DEVICE_STATUS = "109 0 " & CD_ADR & " " & Dev_ad & " 4 2 2 64 0 -1 0 -1 " & ONLINE_STATUS & " 0 0 0 " & Dev_ad & " 3 0 " & (Dev_ad + 1) & " " & (Dev_ad + 1) & " -1"
                                            Else
                                                DEVICE_STATUS = "109 0 " & CD_ADR & " " & Dev_ad & " 4 2 2 64 0 -1 0 -1 " & ONLINE_STATUS & " 0 1 1 " & Dev_ad & " 3 0 " & (Dev_ad + 1) & " " & (Dev_ad + 1) & " -1"
                                            End If
                                        Case "16110"
                                            DEV_NUM = 16
                                            DEVICE_STATUS = "109 0 " & CD_ADR & " " & Dev_ad & " 8 0 0 61 0 -1 0 -1 " & ONLINE_STATUS & " 0 1 1 " & Dev_ad & " 3 0 " & (Dev_ad + 1) & " " & (Dev_ad + 1) & " -1"
                                        Case "16111"
                                            DEV_NUM = 16
                                            DEVICE_STATUS = "109 0 " & CD_ADR & " " & Dev_ad & " 0 8 0 62 0 -1 0 -1 " & ONLINE_STATUS & " 0 1 1 " & Dev_ad & " 3 0 " & (Dev_ad + 1) & " " & (Dev_ad + 1) & " -1"
                                        Case "24100"
                                            ' 24100 writes no 109 line. Its readers are written
                                            ' later as single 115 lines built from sub-controller
                                            ' and reader fields.
                                            MODEL = -2
                                    End Select
                                    ' DEVICE_STATUS is empty only for types without a 109 layout.
                                    ' It is reused later as a scratch string.
                                    If DEVICE_STATUS <> "" Then PrintLine(FILE_NUM, DEVICE_STATUS)
                                    rs2 = New ADODB.Recordset
                                    rs2.ActiveConnection = DB_Hardware
                                    rs2.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                    rs2.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                    rs2.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                    ' Reader rows of this sub-controller, in DEVICE_ADDRESS order.
                                    ' For driver 1, CD_ADR 5 and Dev_ad 2 the pattern is
                                    ' '1.5.2.R%'.
                                    rs2.Open(TSQL("select * FROM DEVICES where ADDRESS LIKE '" & DRIVER_ID & "." & CD_ADR & "." & Dev_ad & ".R%' order by DEVICE_ADDRESS"))
                                    gbl_errnum = 0
                                    ' Progress text changes to the reader-stage string for the
                                    ' same driver.controller pair.
                                    DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31907) & " (" & DRIVER_ID & "." & CD_ADR & ")"
                                    If rs2.EOF = False Then
                                        While rs2.EOF = False
                                            If db_err_proc() Then
                                                FileClose(FILE_NUM)
                                                Kill(LocalPath & "\devices" & RandNum & ".tmp")
                                                DLMeter_MSG = ""
                                                Call hide_ani()
                                                Exit Sub
                                            End If

                                            ' A device_type that does not contain "Reader" is
                                            ' overwritten with "Reader" and saved. "Elevator
                                            ' Reader" contains the word, so it is kept, and it
                                            ' selects the FS/ER marks below.
                                            dc_flg = "" & rs2.Fields("device_type").Value
                                            If InStr(dc_flg, "Reader") <> 0 Then
                                            Else
                                                rs2.Fields("device_type").Value = "Reader"
                                                rs2.Update()
                                                dc_flg = "Reader"
                                            End If

                                            ' The reader number comes from the last three
                                            ' characters of DEVICE_ADDRESS, so "003" gives 3. If
                                            ' that gives 0, the last character of the address is
                                            ' used instead, so '1.5.2.R2' gives 2.
                                            dev_add = Val(Right("" & rs2.Fields("DEVICE_ADDRESS").Value, 3))
                                            If dev_add = 0 Then
                                                dev_add = Val(Right(rs2.Fields("address").Value, 1))
                                            End If
                                            ' GCMD holds the three anti-passback numbers separated
                                            ' by spaces, for example "1 3 4". It is inserted
                                            ' unchanged into every 115 layout except OWL.
                                            GCMD = "" & Val("0" & rs2.Fields("anti_passback").Value) & " " & Val("0" & rs2.Fields("APB_In_Area").Value) & " " & Val("0" & rs2.Fields("APB_Out_Area").Value)
                                            ' G_ad is the zero-based reader number on this
                                            ' sub-controller; reader 1 gives 0.
                                            G_ad = dev_add - 1
                                            If MODEL > -1 Then
                                                ' Example: Dev_ad 3 and reader 2 (G_ad 1) give "49"
                                                ' for 12202 and "7" for the other types. The result
                                                ' is kept as a string.
                                                PROT_ED_STATUS = Dev_ad * 16 + G_ad & ""
                                            Else
                                                PROT_ED_STATUS = Dev_ad * 2 + G_ad & ""
                                            End If
                                            READER_MODE = Val("0" & rs2.Fields("DEFAULT_READER_MODE").Value)
                                            ' -1 means the door contact is on the reader's own
                                            ' sub-controller. An empty field gives Val("") = 0,
                                            ' which is sub-controller 0.
                                            Door_Contact_APM = Val("" & rs2.Fields("Door_Contact_sub_controller").Value)
                                            If Door_Contact_APM = -1 Then
                                                Door_Contact_APM = Dev_ad
                                            End If
                                            ' PA_TIME is reused here as the door contact's shunt
                                            ' time. It resets to 0 for each reader, so a reader
                                            ' with no contact writes 0.
                                            PA_TIME = 0
                                            ' Addresses are stored one-based. Subtracting 1 gives
                                            ' the zero-based point used in the command lines, and
                                            ' an empty or 0 field gives -1, meaning none.
                                            Door_Contact_address = Val("0" & rs2.Fields("Door_Contact_Address").Value) - 1
                                            If Door_Contact_address >= 0 Then
                                                If dc_flg = "Reader" Then
                                                    ' The mark goes into the input slot at the one-based
                                                    ' point. The input pass then finds it when it
                                                    ' reaches that DEVICE_ADDRESS.
                                                    device(Door_Contact_APM, Door_Contact_address + 1, 2) = "DC"
                                                ElseIf dc_flg = "Elevator Reader" Then
                                                    device(Door_Contact_APM, Door_Contact_address + 1, 2) = "FS"
                                                End If

                                                rs5 = New ADODB.Recordset
                                                rs5.ActiveConnection = DB_Hardware
                                                rs5.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                                rs5.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                                rs5.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                                ' The shunt time is read from the contact's own
                                                ' input row, addressed as driver.controller.APM.I
                                                ' plus the one-based point.
                                                rs5.Open(TSQL("select shunt_time FROM DEVICES where Address = '" & DRIVER_ID & "." & CD_ADR & "." & Door_Contact_APM & ".I" & (Door_Contact_address + 1) & "'"))

                                                PA_TIME = rs5.Fields("shunt_time").Value
                                                rs5.Close()
                                            End If
                                            ' The door strike follows the same rules as the
                                            ' contact: -1 means the reader's own sub-controller
                                            ' and an empty field gives 0. The address is stored
                                            ' one-based.
                                            Door_Strike_APM = Val("" & rs2.Fields("Door_Strike_sub_controller").Value)
                                            If Door_Strike_APM = -1 Then
                                                Door_Strike_APM = Dev_ad
                                            End If
                                            Door_Strike_address = Val("0" & rs2.Fields("Door_Strike_Address").Value) - 1
                                            If Door_Strike_address >= 0 Then
                                                If dc_flg = "Reader" Then
                                                    ' "DS" or "ER" is stored in the output slot. The
                                                    ' output pass uses it to choose the 114 line and the
                                                    ' device_type label it writes back.
                                                    device(Door_Strike_APM, Door_Strike_address + 1, 3) = "DS"
                                                ElseIf dc_flg = "Elevator Reader" Then
                                                    device(Door_Strike_APM, Door_Strike_address + 1, 3) = "ER"
                                                End If

                                                rs6 = New ADODB.Recordset
                                                rs6.ActiveConnection = DB_Hardware
                                                rs6.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                                rs6.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                                rs6.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                                ' The strike's momentary time is read from its
                                                ' output row, addressed with O plus the one-based
                                                ' point.
                                                rs6.Open(TSQL("select momentary_time FROM DEVICES where Address = '" & DRIVER_ID & "." & CD_ADR & "." & Door_Strike_APM & ".O" & (Door_Strike_address + 1) & "'"))

                                                Momentary_Time = rs6.Fields("momentary_time").Value
                                                rs6.Close()
                                            Else
                                                ' Without a strike, the pulse time falls back to the
                                                ' contact's shunt time, or 0 if there is no contact
                                                ' either.
                                                Momentary_Time = PA_TIME
                                            End If
                                            ' REX inputs are always taken from the reader's own
                                            ' sub-controller. A REX mark on the same point as a
                                            ' door contact replaces the DC mark, so that input is
                                            ' then treated as Request to Exit.
                                            REX1_APM = Dev_ad
                                            REX1_address = Val("0" & rs2.Fields("REX1_Address").Value) - 1
                                            REX1_TZ = 0
                                            If REX1_address >= 0 Then
                                                If rs2.Fields("device_type").Value <> "Elevator Reader" Then
                                                    device(REX1_APM, REX1_address + 1, 2) = "REX"
                                                End If


                                                rs5 = New ADODB.Recordset
                                                rs5.ActiveConnection = DB_Hardware
                                                rs5.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                                rs5.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                                rs5.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                                rs5.Open(TSQL("select time_schedule FROM DEVICES where Address = '" & DRIVER_ID & "." & CD_ADR & "." & Dev_ad & ".I" & (REX1_address + 1) & "'"))

                                                ' The REX time schedule comes from that input's
                                                ' Time_Schedule. It is 0 when the field is empty or
                                                ' when the reader has no REX1.
                                                REX1_TZ = Val("0" & rs5.Fields("Time_Schedule").Value)
                                                rs5.Close()
                                            End If
                                            REX2_APM = Dev_ad
                                            REX2_address = Val("0" & rs2.Fields("REX2_Address").Value) - 1
                                            REX2_TZ = 0
                                            ' REX2 follows the same rules as REX1. Elevator
                                            ' readers still read the schedule but leave no REX
                                            ' mark.
                                            If REX2_address >= 0 Then
                                                If rs2.Fields("device_type").Value <> "Elevator Reader" Then
                                                    device(REX2_APM, REX2_address + 1, 2) = "REX"
                                                End If

                                                rs5 = New ADODB.Recordset
                                                rs5.ActiveConnection = DB_Hardware
                                                rs5.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                                rs5.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                                rs5.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                                rs5.Open(TSQL("select Time_Schedule FROM DEVICES where Address = '" & DRIVER_ID & "." & CD_ADR & "." & Dev_ad & ".I" & (REX2_address + 1) & "'"))

                                                REX2_TZ = Val("0" & rs5.Fields("Time_Schedule").Value)
                                                rs5.Close()
                                            End If

                                            ' The reader's device field chooses the output form.
                                            ' Any name other than the two plain reader names is
                                            ' looked up as "<name>.rdr" through read_hw.
                                            DEVICE_STATUS = "" & rs2.Fields("device").Value
                                            If MODEL = -2 Then DEVICE_STATUS = "OWL Reader"
                                            Select Case DEVICE_STATUS
                                                Case "OWL Reader"
                                                    ' The OWL line uses the sub-controller's raw
                                                    ' comm_channel, not the mapped pair, along with
                                                    ' heartbeat, comms_setup and description. It has no
                                                    ' datalen field, and no 114, 151, 315 or 308 line
                                                    ' follows it.
                                                    PrintLine(FILE_NUM, "115 0 " & CD_ADR & " " & Dev_ad & " " & PA_TIME & " " & Momentary_Time & " " & Val("0" & rs3.Fields("Comm_Channel").Value) & " " & Val("0" & rs3.Fields("heartbeat").Value) & " " & Val("0" & rs2.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs2.Fields("ADA_Held_Time").Value) & " " & Val("0" & rs2.Fields("reader_functions").Value) & " " & rs3.Fields("comms_setup").Value & " " & rs3.Fields("description").Value)
                                                Case "Reader", "Bioscrypt Reader"
                                                    ' Plain and Bioscrypt readers get only a 112 line
                                                    ' with the one-based reader number and "1 1 1". No
                                                    ' strike, 115 or LED/mode lines are written for
                                                    ' them.
                                                    PrintLine(FILE_NUM, "112 " & datalen & " " & CD_ADR & " " & Dev_ad & " " & dev_add & " 1 1 1")
                                                Case Else
                                                    PrintLine(FILE_NUM, "112 " & datalen & " " & CD_ADR & " " & Dev_ad & " " & G_ad & " " & read_hw(DEVICE_STATUS & ".rdr", "card_data_format") & " " & read_hw(DEVICE_STATUS & ".rdr", "KEYPAD_TYPE") & " " & read_hw(DEVICE_STATUS & ".rdr", "READER_CONFIGURATION"))

                                                    ' The strike point is DEV_NUM*Door_Strike_APM +
                                                    ' Door_Strike_address. For example, 16*2 + 0 gives
                                                    ' 32, and with no strike the address -1 gives 31.
                                                    PrintLine(FILE_NUM, "114 " & datalen & " " & CD_ADR & " " & DEV_NUM * Val(Door_Strike_APM) + Door_Strike_address & " " & Door_Strike_APM & " 255")

                                                    ' reader_settings chooses the 115 layout: 1 with or
                                                    ' without input supervision, 2, 4 or 5, or anything
                                                    ' else.
                                                    Select Case Val("0" & rs2.Fields("reader_settings").Value)
                                                        Case 1
                                                            ' An input_supervision of 0 writes latch_Mode and
                                                            ' the two REX schedules. The fields after the REX
                                                            ' schedules are fixed at "-1 0 0 255".
                                                            If rs2.Fields("input_supervision").Value = 0 Then
                                                                PrintLine(FILE_NUM, "115 " & datalen & " " & CD_ADR & " " & PROT_ED_STATUS & " " & Val("0" & rs2.Fields("reader_settings").Value) & " " & Val("0" & rs2.Fields("latch_Mode").Value) & " " & Dev_ad & " " & G_ad & " " & Door_Strike_APM & " " & Door_Strike_address & " 1 " & Momentary_Time & " " & Val("0" & rs2.Fields("Door_Strike_Mode").Value) & " " & Door_Contact_APM & " " & Door_Contact_address & " " & PA_TIME & " " & REX1_APM & " " & REX1_address & " " & REX2_APM & " " & REX2_address & " " & REX1_TZ & " " & REX2_TZ & " -1 0 0 255 " & GCMD & " 0 " & Val("0" & rs2.Fields("reader_functions").Value) & " " & Val("0" & rs2.Fields("OFFLINE_READER_MODE").Value) & " " & READER_MODE & " " & Val("0" & rs2.Fields("LED_CONFIGURATION").Value) & " " & Val("0" & rs2.Fields("Pre_Alarm_Time").Value) & " " & Val("0" & rs2.Fields("apb_delay").Value) & " " & Val("0" & rs2.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs2.Fields("ADA_Held_Time").Value))
                                                            Else
                                                                ' latch_mode is split into strike and contact parts.
                                                                ' 35 gives L_Strike 35\16 = 2 and L_Contact
                                                                ' |35-32|+1 = 4, and these replace the fixed "-1 0
                                                                ' 0" fields together with input_supervision.
                                                                L_M = "" & rs2.Fields("latch_mode").Value
                                                                L_Strike = (L_M \ 16)
                                                                L_Contact = Math.Abs(L_M - (16 * (L_Strike))) + 1
                                                                PrintLine(FILE_NUM, "115 " & datalen & " " & CD_ADR & " " & PROT_ED_STATUS & " 0 0 " & Dev_ad & " " & G_ad & " " & Door_Strike_APM & " " & Door_Strike_address & " 1 " & Momentary_Time & " " & Val("0" & rs2.Fields("Door_Strike_Mode").Value) & " " & Door_Contact_APM & " " & Door_Contact_address & " " & PA_TIME & " " & REX1_APM & " " & REX1_address & " " & REX2_APM & " " & REX2_address & " " & REX1_TZ & " " & REX2_TZ & " " & L_Strike & " " & L_Contact & " " & Val("0" & rs2.Fields("input_supervision").Value) & " 255 " & GCMD & " 0 " & Val("0" & rs2.Fields("reader_functions").Value) & " " & Val("0" & rs2.Fields("OFFLINE_READER_MODE").Value) & " " & READER_MODE & " " & Val("0" & rs2.Fields("LED_CONFIGURATION").Value) & " " & Val("0" & rs2.Fields("Pre_Alarm_Time").Value) & " " & Val("0" & rs2.Fields("apb_delay").Value) & " " & Val("0" & rs2.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs2.Fields("ADA_Held_Time").Value))
                                                            End If
                                                        Case 2
                                                            ' Layout 2 writes reader_settings unconverted and
                                                            ' replaces all REX addresses and schedules with -1.
                                                            PrintLine(FILE_NUM, "115 " & datalen & " " & CD_ADR & " " & PROT_ED_STATUS & " " & rs2.Fields("reader_settings").Value & " " & Val("0" & rs2.Fields("latch_Mode").Value) & " " & Dev_ad & " " & G_ad & " " & Door_Strike_APM & " " & Door_Strike_address & " 1 " & Momentary_Time & " " & Val("0" & rs2.Fields("Door_Strike_Mode").Value) & " " & Door_Contact_APM & " " & Door_Contact_address & " " & PA_TIME & " -1 -1 -1 -1 -1 -1 -1 0 0 255 " & GCMD & " 0 " & Val("0" & rs2.Fields("reader_functions").Value) & " " & Val("0" & rs2.Fields("OFFLINE_READER_MODE").Value) & " " & READER_MODE & " " & Val("0" & rs2.Fields("LED_CONFIGURATION").Value) & " " & Val("0" & rs2.Fields("Pre_Alarm_Time").Value) & " " & Val("0" & rs2.Fields("apb_delay").Value) & " " & Val("0" & rs2.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs2.Fields("ADA_Held_Time").Value))
                                                        Case 4, 5
                                                            ' Layouts 4 and 5 need a pulse time, so 0 becomes 5.
                                                            ' shunt_time takes the latch position, and
                                                            ' abort_delay_time and debounce_time take the places
                                                            ' of the REX schedules.
                                                            If Momentary_Time = 0 Then Momentary_Time = 5
                                                            PrintLine(FILE_NUM, "115 " & datalen & " " & CD_ADR & " " & PROT_ED_STATUS & " " & rs2.Fields("reader_settings").Value & " " & Val("0" & rs2.Fields("shunt_time").Value) & " " & Dev_ad & " " & G_ad & " " & Door_Strike_APM & " " & Door_Strike_address & " 1 " & Momentary_Time & " " & Val("0" & rs2.Fields("Door_Strike_Mode").Value) & " " & Door_Contact_APM & " " & Door_Contact_address & " " & PA_TIME & " " & REX1_APM & " " & REX1_address & " " & REX2_APM & " " & REX2_address & " " & Val("0" & rs2.Fields("abort_delay_time").Value) & " " & Val("0" & rs2.Fields("debounce_time").Value) & " -1 0 0 255 " & GCMD & " 0 " & Val("0" & rs2.Fields("reader_functions").Value) & " " & Val("0" & rs2.Fields("OFFLINE_READER_MODE").Value) & " " & READER_MODE & " " & Val("0" & rs2.Fields("LED_CONFIGURATION").Value) & " " & Val("0" & rs2.Fields("Pre_Alarm_Time").Value) & " " & Val("0" & rs2.Fields("apb_delay").Value) & " " & Val("0" & rs2.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs2.Fields("ADA_Held_Time").Value))
                                                        Case Else
                                                            ' In the default layout G_ad fills the latch
                                                            ' position, so the zero-based reader number appears
                                                            ' twice.
                                                            PrintLine(FILE_NUM, "115 " & datalen & " " & CD_ADR & " " & PROT_ED_STATUS & " " & rs2.Fields("reader_settings").Value & " " & G_ad & " " & Dev_ad & " " & G_ad & " " & Door_Strike_APM & " " & Door_Strike_address & " 1 " & Momentary_Time & " " & Val("0" & rs2.Fields("Door_Strike_Mode").Value) & " " & Door_Contact_APM & " " & Door_Contact_address & " " & PA_TIME & " " & REX1_APM & " " & REX1_address & " " & REX2_APM & " " & REX2_address & " " & REX1_TZ & " " & REX2_TZ & " -1 0 0 255 " & GCMD & " 0 " & Val("0" & rs2.Fields("reader_functions").Value) & " " & Val("0" & rs2.Fields("OFFLINE_READER_MODE").Value) & " " & READER_MODE & " " & Val("0" & rs2.Fields("LED_CONFIGURATION").Value) & " " & Val("0" & rs2.Fields("Pre_Alarm_Time").Value) & " " & Val("0" & rs2.Fields("apb_delay").Value) & " " & Val("0" & rs2.Fields("ADA_Strike_Time").Value) & " " & Val("0" & rs2.Fields("ADA_Held_Time").Value))
                                                    End Select
                                                    ' Every non-OWL, non-plain reader also gets 151, 315
                                                    ' and 308 lines keyed by PROT_ED_STATUS. Their field
                                                    ' order differs from the 1xx lines: they have no
                                                    ' datalen field.
                                                    PrintLine(FILE_NUM, "151 " & CD_ADR & " " & PROT_ED_STATUS & " " & Val("0" & rs2.Fields("lpd_flag").Value) & " " & Val("0" & rs2.Fields("lpd_limit").Value) & " " & Val("0" & rs2.Fields("lpd_time").Value))
                                                    PrintLine(FILE_NUM, "315 " & CD_ADR & " " & PROT_ED_STATUS & " " & Val("0" & rs2.Fields("LED_CONFIGURATION").Value))
                                                    PrintLine(FILE_NUM, "308 " & CD_ADR & " " & PROT_ED_STATUS & " " & READER_MODE)
                                            End Select
                                            rs2.MoveNext()
                                        End While
                                    End If

                                    ' Progress text changes to the input-stage string.
                                    DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31903) & " (" & DRIVER_ID & "." & CD_ADR & ")"

                                    rs5 = New ADODB.Recordset
                                    rs5.ActiveConnection = DB_Hardware
                                    rs5.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                    rs5.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                    rs5.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                    ' Input rows of this sub-controller, in DEVICE_ADDRESS order,
                                    ' matched with the pattern driver.controller.sub.I%.
                                    rs5.Open(TSQL("select * FROM DEVICES where ADDRESS LIKE '" & DRIVER_ID & "." & CD_ADR & "." & Dev_ad & ".I%' order by DEVICE_ADDRESS"))
                                    gbl_errnum = 0
                                    If rs5.EOF = False Then
                                        While rs5.EOF = False
                                            If db_err_proc() Then
                                                FileClose(FILE_NUM)
                                                Kill(LocalPath & "\devices" & RandNum & ".tmp")
                                                DLMeter_MSG = ""
                                                Call hide_ani()
                                                Exit Sub
                                            End If


                                            ' dev_add here is the one-based input number. The 110
                                            ' line writes it zero-based, so input 3 is written as
                                            ' 2.
                                            dev_add = Val(Right(rs5.Fields("DEVICE_ADDRESS").Value, 3))
                                            PrintLine(FILE_NUM, "110 " & datalen & " " & CD_ADR & " " & Dev_ad & " " & dev_add - 1 & " " & Val("0" & rs5.Fields("input_supervision").Value) & " " & Val("0" & rs5.Fields("debounce_time").Value) & " " & Val("0" & rs5.Fields("hold_time").Value))
                                            ' Every input first gets a placeholder 113 line with
                                            ' "-1 -1 0 0 0 0". Its point number is 16*Dev_ad +
                                            ' dev_add, one-based, so Dev_ad 2 and input 3 give 35.
                                            PrintLine(FILE_NUM, "113 " & datalen & " " & CD_ADR & " " & 16 * Val(Dev_ad) + dev_add & " -1 -1 0 0 0 0")

                                            ' The role stored by the reader pass decides what else
                                            ' is written and which device_type label is saved.
                                            Select Case device(Dev_ad, dev_add, 2)
                                                Case "DC"
                                                    PROT_ED_STATUS = Get_dcReader_Address(DRIVER_ID, CD_ADR, Dev_ad, dev_add)
                                                    ' PROT_ED_STATUS is a string here. With Option
                                                    ' Strict Off, + adds it as a number, so Dev_ad 3 and
                                                    ' a result of "1" give 7.
                                                    DEVICE_STATUS = "309 " & CD_ADR & " " & (2 * Dev_ad) + PROT_ED_STATUS & " 0"
                                                    PrintLine(FILE_NUM, DEVICE_STATUS)
                                                    DEVICE_STATUS = "310 " & CD_ADR & " " & (2 * Dev_ad) + PROT_ED_STATUS & " 0"
                                                    PrintLine(FILE_NUM, DEVICE_STATUS)
                                                    DEVICE_STATUS = "Door Contact"
                                                Case "REX"
                                                    ' A REX input gets no line beyond the placeholder
                                                    ' 113. Only its label is set.
                                                    DEVICE_STATUS = "Request to Exit"
                                                Case "FS"
                                                    ' Floor-selector inputs marked by an elevator reader
                                                    ' get a second 113 line. It carries the zero-based
                                                    ' point, latch_mode and the entry and exit delays.
                                                    PrintLine(FILE_NUM, "113 " & datalen & " " & CD_ADR & " " & 16 * Val(Dev_ad) + dev_add & " " & Dev_ad & " " & dev_add - 1 & " 0 " & Val("0" & rs5.Fields("latch_mode").Value) & " " & Val("0" & rs5.Fields("entry_delay").Value) & " " & Val("0" & rs5.Fields("exit_delay").Value))
                                                    DEVICE_STATUS = "Floor Selector"
                                                Case Else
                                                    ' Unmarked inputs all get the same second 113 line.
                                                    ' Only the label differs: "Floor Selector" when the
                                                    ' device field says so, "Monitor Point" otherwise.
                                                    Select Case rs5.Fields("device").Value.ToString
                                                        Case "Floor Selector"
                                                            PrintLine(FILE_NUM, "113 " & datalen & " " & CD_ADR & " " & 16 * Val(Dev_ad) + dev_add & " " & Dev_ad & " " & dev_add - 1 & " 0 " & Val("0" & rs5.Fields("latch_mode").Value) & " " & Val("0" & rs5.Fields("entry_delay").Value) & " " & Val("0" & rs5.Fields("exit_delay").Value))
                                                            DEVICE_STATUS = "Floor Selector"
                                                        Case Else
                                                            PrintLine(FILE_NUM, "113 " & datalen & " " & CD_ADR & " " & 16 * Val(Dev_ad) + dev_add & " " & Dev_ad & " " & dev_add - 1 & " 0 " & Val("0" & rs5.Fields("latch_mode").Value) & " " & Val("0" & rs5.Fields("entry_delay").Value) & " " & Val("0" & rs5.Fields("exit_delay").Value))
                                                            DEVICE_STATUS = "Monitor Point"
                                                    End Select
                                            End Select

                                            ' device_type is written back only when it differs
                                            ' from the label, which avoids needless updates.
                                            If rs5.Fields("device_type").Value <> DEVICE_STATUS Then
                                                rs5.Fields("device_type").Value = DEVICE_STATUS
                                                rs5.Update()

                                            End If

                                            rs5.MoveNext()
                                        End While
                                    End If

                                    ' Progress text changes to the output-stage string.
                                    DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31905) & " (" & DRIVER_ID & "." & CD_ADR & ")"

                                    rs6 = New ADODB.Recordset
                                    rs6.ActiveConnection = DB_Hardware
                                    rs6.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly
                                    rs6.LockType = ADODB.LockTypeEnum.adLockOptimistic
                                    rs6.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                                    ' Output rows of this sub-controller, in DEVICE_ADDRESS order,
                                    ' matched with the pattern driver.controller.sub.O%.
                                    rs6.Open(TSQL("select * FROM DEVICES where ADDRESS LIKE '" & DRIVER_ID & "." & CD_ADR & "." & Dev_ad & ".O%' order by DEVICE_ADDRESS"))
                                    gbl_errnum = 0
                                    If rs6.EOF = False Then
                                        While rs6.EOF = False
                                            If db_err_proc() Then
                                                FileClose(FILE_NUM)
                                                Kill(LocalPath & "\devices" & RandNum & ".tmp")
                                                DLMeter_MSG = ""
                                                Call hide_ani()
                                                Exit Sub
                                            End If


                                            dev_add = Val(Right(rs6.Fields("DEVICE_address").Value, 3))
                                            ' Every output gets a 111 line with its zero-based
                                            ' number and default relay state.
                                            PrintLine(FILE_NUM, "111 " & datalen & " " & CD_ADR & " " & Dev_ad & " " & dev_add - 1 & " " & Val("0" & rs6.Fields("Default_Relay_State").Value))
                                            Select Case device(Dev_ad, dev_add, 3)
                                                Case "DS"
                                                    ' A strike output uses DEV_NUM*Dev_ad + the
                                                    ' one-based output number, so 16*2+3 gives 35, and
                                                    ' ends in 255. No momentary time is written on this
                                                    ' line.
                                                    PrintLine(FILE_NUM, "114 " & datalen & " " & CD_ADR & " " & DEV_NUM * Val(Dev_ad) + dev_add & " " & Dev_ad & " 255")
                                                    DEVICE_STATUS = "Door Strike"
                                                Case "ER"
                                                    PrintLine(FILE_NUM, "114 " & datalen & " " & CD_ADR & " " & DEV_NUM * Val(Dev_ad) + dev_add & " " & Dev_ad & " " & dev_add - 1 & " " & Val("0" & rs6.Fields("Momentary_Time").Value))
                                                    DEVICE_STATUS = "Elevator Relay"
                                                Case Else
                                                    ' Unmarked outputs are labelled from their current
                                                    ' device_type, "Elevator Relay" or "Control Point".
                                                    ' Both get the same 114 line with the momentary
                                                    ' time.
                                                    Select Case rs6.Fields("device_type").Value.ToString
                                                        Case "Elevator Relay"
                                                            PrintLine(FILE_NUM, "114 " & datalen & " " & CD_ADR & " " & DEV_NUM * Val(Dev_ad) + dev_add & " " & Dev_ad & " " & dev_add - 1 & " " & Val("0" & rs6.Fields("Momentary_Time").Value))
                                                            DEVICE_STATUS = "Elevator Relay"
                                                        Case Else
                                                            PrintLine(FILE_NUM, "114 " & datalen & " " & CD_ADR & " " & DEV_NUM * Val(Dev_ad) + dev_add & " " & Dev_ad & " " & dev_add - 1 & " " & Val("0" & rs6.Fields("Momentary_Time").Value))
                                                            DEVICE_STATUS = "Control Point"
                                                    End Select
                                            End Select


                                            If rs6.Fields("device_type").Value <> DEVICE_STATUS Then
                                                rs6.Fields("device_type").Value = DEVICE_STATUS
                                                rs6.Update()
                                            End If

                                            rs6.MoveNext()
                                        End While
                                    End If
                                    rs3.MoveNext()
                                    dispcnt = dispcnt + 1
                                    ' The progress fraction is the share of sub-controllers done,
                                    ' for example 3 of 4 gives 0.75.
                                    Dim tmpdsp As Single = dispcnt / recount
                                    DLMeter_Val(tmpdsp)
                                End While
                                ' The per-sub-controller recordsets are closed only after the
                                ' sub-controller loop ends. Each pass opened a new recordset for
                                ' every sub-controller.
                                rs5.Close()
                                rs2.Close()
                                rs6.Close()
                            End If
                            ' The file must be closed before FileCopy can copy it.
                            FileClose(FILE_NUM)

                            If rs4.EOF = False Then
                                ' The target name is "dev" + lastmod() + ComputerName + the
                                ' three-digit CD_ADR + "_D.". Controller 0 gets the extension
                                ' "cm3", and any other controller uses its three-digit address, so
                                ' CD_ADR 7 ends in "_D.007".
                                If CD_ADR = 0 Then
                                    FileCopy(LocalPath & "\devices" & RandNum & ".tmp", LOCALDIR & "\Commands\dev" & lastmod() & ComputerName & VB.Right("000" & CStr(CD_ADR), 3) & "_D.cm3")
                                Else
                                    FileCopy(LocalPath & "\devices" & RandNum & ".tmp", LOCALDIR & "\Commands\dev" & lastmod() & ComputerName & VB.Right("000" & CStr(CD_ADR), 3) & "_D." & VB.Right("000" & CStr(CD_ADR), 3))
                                End If
                            End If

                            ' The temporary file is deleted after copying, so the next controller
                            ' starts with an empty file of the same name.
                            Kill(LocalPath & "\devices" & RandNum & ".tmp")
                            rs3.Close()
                            ' Areas are processed for this controller's text address only after
                            ' its device file has been copied.
                            I_Areas(rs4.Fields("address").Value, 0, 0, 0)
                    End Select
                    ' Cancellation is checked once per controller, after its file is finished. A
                    ' cancelled run stops here without processing the remaining controllers or
                    ' drivers.
                    If Cancel_Flag = True Then
                        Call Cancel_All()
                        Cancel_Download = True
                        Call hide_ani()
                        Exit Sub
                    End If
                    rs4.MoveNext()

                End While
            End If
            rs4.Close()
            rs1.MoveNext()
        End While
        rs1.Close()
        ' A normal finish clears the meter message and hides the animation, the same steps the
        ' early exits take.
        DLMeter_MSG = ""
        Call hide_ani()
        Erase tmp_arr

        Exit Sub
endsub:
        ' Every error is reported through SHOW_ERR. Resume Next then continues with the statement
        ' after the one that raised it, even inside the loops.
        Call SHOW_ERR(Err.Number, Err.Description)

        Resume Next

    End Sub
End Class
