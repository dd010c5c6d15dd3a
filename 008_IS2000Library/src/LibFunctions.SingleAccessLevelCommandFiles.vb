' Builds per-controller access-level download commands from the hardware database and copies them
' into each driver's Commands folder. Is_EAccess walks every driver and its polled controllers of
' the supported types, and keeps those whose region matches. For each one it calls Access_M, which
' fills the shared gACL, gEACL and gFG buffers for the requested level. It then formats those
' buffers into text command lines in a temporary file, which is copied to the driver's folder and
' deleted. Access_M must run before the buffers are read, because it resets these shared buffers.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices

Partial Public Class LibFunctions

	''' <summary>
	''' Fills gACL(al) with 64 three-digit slots, gEACL(al) with 128, and gFG with per-floor-group
	''' strings. It uses only the ACL rows of level al in region Regs whose device address names
	''' driver ha and controller ca. A device address is parsed as dot-separated fields: the first
	''' two are driver and controller, the third is tf, and the digits after 'R' are ti. The slot
	''' written is 2*tf+ti.
	''' </summary>
	Public Sub Access_M(ByVal ha As Short, ByVal ca As Short, ByVal al As Short, ByVal Regs As Short)

		On Error GoTo L0

		Dim db_links As ADODB.Recordset
		Dim ac_tz As ADODB.Recordset
		Dim fg_tz As ADODB.Recordset

		Dim tf As Short
		Dim tg As Short
		Dim ti As Short

		Dim gc As String
		Dim tz As String
		Dim tfg As String
        Dim r1 As Short, r2 As Short

        DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31900)
		
		If Do_Not_Show = 0 Then show_ani("filecopy")
		
		' Each slot is four characters, a space and three digits, so 64 slots give a 256-character
		' string. The digits of slot k start at character 4k-2, which is the formula used by every
		' Mid write below.
		gACL(al) = ""
		
		For r1 = 1 To 64
			gACL(al) = gACL(al) & " 000"
		Next r1
		
		' The extended buffer holds 128 slots and is indexed by floor address rather than by
		' reader.
		gEACL(al) = gACL(al) & gACL(al)
		
		' gFG is cleared for all 128 floor groups, so only groups referenced by this level are
		' non-empty when Is_EAccess prints them.
		For r1 = 1 To 128
			gFG(r1) = ""
		Next r1
		
		db_links = New ADODB.Recordset
		db_links.ActiveConnection = DB_Hardware
		db_links.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
		db_links.LockType = ADODB.LockTypeEnum.adLockOptimistic
		db_links.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        db_links.Open(TSQL("select * from ACL where ACL_ID = " & al & " and region_id = " & Regs))
		gbl_errnum = 0
		
		Do While Not db_links.EOF
			
			If db_err_proc Then
				hide_ani()
				Exit Sub
			End If
			
			' Prefixing '0' makes an empty field read as 0. tz keeps the schedule as a plain
			' number string, such as '5'.
			tz = Val("0" & db_links.Fields("time_schedule").Value)
			
			gc = Val("0" & db_links.Fields("ACRG_ID").Value) & ""
			
			tg = Val("0" & db_links.Fields("floor_group_id").Value) & ""
			
			' A row refers either to a reader group (ACRG_ID above 0), whose member devices are
			' looked up, or to a single device stored on the row itself.
			If Val(gc) > 0 Then
				
				ac_tz = New ADODB.Recordset
				ac_tz.ActiveConnection = DB_Hardware
				ac_tz.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
				ac_tz.LockType = ADODB.LockTypeEnum.adLockOptimistic
				ac_tz.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ac_tz.Open(TSQL("select * from ACRG where ACRG_ID = " & Val(gc) & " and region_id = " & Regs))
				gbl_errnum = 0
				
				Do While Not ac_tz.EOF
					
					If db_err_proc Then
						hide_ani()
						Exit Sub
					End If
					
					gc = ac_tz.Fields("device_address").Value
					
					' r1 and r2 are the positions of the first two dots. The text before r1 is the
					' driver, and the text between them is the controller.
					r1 = InStr(gc, ".")
					r2 = InStr(r1 + 1, gc, ".")
					
					If ha = Val(Left(gc, r1 - 1)) Then
						If ca = Val(Mid(gc, r1 + 1, r2 - (r1 + 1))) Then
							
							r1 = InStr(r2 + 1, gc, ".")
							tf = Val(Mid(gc, r2 + 1, r1 - (r2 + 1)))
							
							' ti is read from up to five characters after the first 'R'. If there
							' is no 'R', InStr returns 0 and reading starts at character 1.
							r1 = InStr(gc, "R") + 1
							
							ti = Val(Mid(gc, r1, 5))
							
							' Example: tf=1 and ti=1 give slot 3, so characters 10 to 12 are
							' replaced, and tz '5' is written as '005'. Right keeps only the last
							' three digits.
							Mid(gACL(al), (2 * tf + ti) * 4 - 2, 3) = Right("000" & tz, 3)
							
						End If
					End If
					
					ac_tz.MoveNext()
					
				Loop 
				
				ac_tz.Close()
				
			Else
				
				' A direct device uses the same address parsing, but only when the field is
				' non-empty.
				gc = "" & db_links.Fields("device_address").Value
                If Len(gc) > 0 Then
                    r1 = InStr(gc, ".")
                    r2 = InStr(r1 + 1, gc, ".")
                    If ha = Val(Left(gc, r1 - 1)) Then
                        If ca = Val(Mid(gc, r1 + 1, r2 - (r1 + 1))) Then

                            r1 = InStr(r2 + 1, gc, ".")
                            tf = Val(Mid(gc, r2 + 1, r1 - (r2 + 1)))
                            r1 = InStr(gc, "R") + 1
                            ti = Val(Mid(gc, r1, 5))

                            gc = "" & db_links.Fields("floor_group_id").Value
                            ' For a direct device, a non-zero floor group number is stored in the
                            ' slot instead of the time schedule.
                            If Val("0" & gc) = 0 Then
                                Mid(gACL(al), (2 * tf + ti) * 4 - 2, 3) = Right("000" & tz, 3)
                            Else
                                Mid(gACL(al), (2 * tf + ti) * 4 - 2, 3) = Right("000" & gc, 3)
                            End If

                        End If
                    End If
                End If
            End If
            ' tg was read before gc was reused, so it still refers to this ACL row's floor group.
            If tg > 0 Then
                tfg = ""
                For tf = 1 To 128
                    tfg = tfg & " 000"
                Next
                fg_tz = New ADODB.Recordset
                fg_tz.ActiveConnection = DB_Hardware
                fg_tz.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                fg_tz.LockType = ADODB.LockTypeEnum.adLockOptimistic
                fg_tz.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' Each floor group row supplies a floor address and its own time schedule.
                fg_tz.Open(TSQL("select * from floor_groups where floor_group_id = " & tg & " and region_id = " & Regs))

                gbl_errnum = 0
                Do While Not fg_tz.EOF

                    If db_err_proc() Then
                        hide_ani()
                        Exit Sub
                    End If

                    tz = Val("0" & fg_tz.Fields("timeschedule").Value)
                    gc = Val("0" & fg_tz.Fields("floor_address").Value) & ""

                    ' Floor address 0 is stored in slot 1. The schedule goes both into gEACL(al),
                    ' shared by all floor groups of the level, and into tfg, which belongs only to
                    ' this group.
                    If Len(gc) > 0 Or fg_tz.Fields("device_address").Value <> "" Then
                        If gc = 0 Then
                            gc = 1
                        End If
                        Mid(gEACL(al), gc * 4 - 2, 3) = Right("000" & tz, 3)
                        Mid(tfg, gc * 4 - 2, 3) = Right("000" & tz, 3)
                    End If

                    fg_tz.MoveNext()

                Loop

                fg_tz.Close()

                ' A group referenced by several ACL rows is rebuilt from the same query each time,
                ' so its stored string is the same.
                gFG(tg) = tfg
            End If

            db_links.MoveNext()
        Loop

        db_links.Close()


        hide_ani()
        Exit Sub


' Error 91 ends the routine after hiding the animation. Any other error is reported and execution
' resumes at the next statement, so one bad row does not stop the rest of the level.
L0:
        SHOW_ERR(Err.Number, Err.Description)
        If Err.Number = 91 Then
            hide_ani()
        Else
            Resume Next
        End If

    End Sub
	
	''' <summary>
	''' Writes one command file per matching controller for access level CACL in region Regs. Types
	''' 12000, 16000 and 19000 receive the raw slot string and floor-group lines. Types 14000 to
	''' 14999 receive the level packed into hexadecimal C18 and C1 records, plus C2 records for
	''' 14000 to 14199.
	''' </summary>
	Public Sub Is_EAccess(ByVal CACL As Short, ByVal Regs As Short)
        On Error GoTo L2

        Dim Site As Double
        Dim controllers As ADODB.Recordset
        Dim Drivers As ADODB.Recordset

        Dim ti As Short
        Dim gc As Short

        Dim tf2 As String

        Dim pns As String

        Dim tmppa As String
        Dim tmpr As Short

        Dim c As Short
        Dim x As String
        Dim da As Integer
        Dim Drvr_Num As Short
        Dim tmpR1 As Short, tmpR2 As Short, tmpR3 As Short
        Dim Ctrl_Type As Short
        Dim tmp_Acl As Short
        Dim emp_Acl As Short
        Dim dl As String

        Dim Blank_ACL As String
        Dim Blank_EACL As String

        DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31900)

        ' These blank templates match what Access_M leaves when no row applies, so the 14000
        ' branch can detect an empty level by string comparison.
        Blank_ACL = ""

        For c = 1 To 64
            Blank_ACL = Blank_ACL & " 000"
        Next c

        Blank_EACL = Blank_ACL & Blank_ACL

        Drivers = New ADODB.Recordset
        Drivers.ActiveConnection = DB_Hardware
        Drivers.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        Drivers.LockType = ADODB.LockTypeEnum.adLockOptimistic
        Drivers.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        Drivers.Open(TSQL("Drivers"))
        gbl_errnum = 0

        Do While Not Drivers.EOF
            If db_err_proc Then
                hide_ani()
                Exit Sub
            End If

            Drvr_Num = Drivers.Fields("driver_id").Value
            ' x is the driver's folder under RemotePath; its Commands subfolder receives the
            ' finished files.
            x = RemotePath & "\Drivers\" & Drvr_Num

            controllers = New ADODB.Recordset
            controllers.ActiveConnection = DB_Hardware
            controllers.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            controllers.LockType = ADODB.LockTypeEnum.adLockOptimistic
            controllers.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Only polled controllers of the listed types are fetched. A 19xx type other than
            ' 19000 matches no case in the Select below, so its file is copied with no lines.
            controllers.Open(TSQL("select * from controllers where poll = 1 and (controller_type = '12000'" & " or controller_type = '16000'" & " or controller_type like '19%' or controller_type like '14%') and driver_id = " & Drvr_Num))

            If Not controllers.EOF Then
                gbl_errnum = 0

                Do While Not controllers.EOF
                    If db_err_proc Then
                        hide_ani()
                        Exit Sub
                    End If
                    c = FreeFile()
                    da = 0

                    tmpR2 = Val(controllers.Fields("controller_address").Value)

                    ' Controllers are identified by driver and controller address, such as '3.7'.
                    ' Only controllers that Region_Return places in Regs get a file.
                    If Region_Return(Drvr_Num & "." & tmpR2) = Regs Then

                        tmpR1 = Val(controllers.Fields("physical_address").Value)

                        Ctrl_Type = Val(controllers.Fields("controller_type").Value)

                        DLMeter_MSG = Resource_Str(31991) & " " & Resource_Str(31900) & " (" & Drvr_Num & "." & tmpR2 & ")"

                        ' The same temporary name is reused for every controller, so the file must
                        ' be closed, copied and deleted before the next controller opens it.
                        FileOpen(c, LocalPath & "\acl" & RandNum & ".tmp", OpenMode.Output)

                        Select Case Ctrl_Type
                            Case 12000, 16000, 19000
                                tmpR3 = CACL
                                Call Access_M(Drvr_Num, tmpR2, tmpR3, Regs)
                                ' Record layout: code 116, da (always 0 here), controller address,
                                ' level, then the 64 slots without the leading space.
                                PrintLine(c, "116" & " " & da & " " & tmpR2 & " " & tmpR3 & " " & Microsoft.VisualBasic.LTrim(gACL(tmpR3)))
                                ' Code 502 lines carry each floor group that Access_M filled,
                                ' indexed by group number.
                                For ti = 1 To 128
                                    If gFG(ti) <> "" Then
                                        PrintLine(c, "502" & " " & da & " " & tmpR2 & " " & ti & " " & Microsoft.VisualBasic.LTrim(gFG(ti)))
                                    End If
                                Next ti
                                ' The progress meter shows the level number as a fraction of
                                ' Max_Access_Levels.
                                DLMeter_Val(tmpR3 / Max_Access_Levels)

                            Case 14000 To 14999
                                tmpR3 = CACL
                                Site = Val("0" & controllers.Fields("site").Value)

                                ' Access_M fills gEACL and gACL of this level for this controller
                                ' before its C18 and C1 records are built.
                                Call Access_M(Drvr_Num, tmpR2, tmpR3, Regs)

                                ' An empty extended buffer is sent as zeros instead of being
                                ' passed to Parse_EACL.
                                If gEACL(tmpR3) = Blank_EACL Then

                                    pns = StrDup(8, "0") & " 0 " & StrDup(8, "0") & " 0"
                                Else
                                    pns = gEACL(tmpR3)
                                    ' Parse_EACL receives the buffer along with tmp_Acl and
                                    ' emp_Acl. Their values after the call are appended in hex.
                                    tmppa = Parse_EACL(pns, tmp_Acl, emp_Acl, Drvr_Num & "." & tmpR2, tmpR3)
                                    pns = pns & " " & Hex(tmp_Acl) & " " & tmppa & " " & Hex(emp_Acl)

                                End If
                                ' The C18 record holds site, physical address and level in hex,
                                ' followed by the extended payload.
                                pns = "116" & " " & tmpR2 & " " & "C18" & " " & Hex(Site) & " " & Hex(tmpR1) & " " & Hex(tmpR3) & " " & pns

                                PrintLine(c, pns)

                                If gACL(tmpR3) = Blank_ACL Then

                                    pns = "0 0 0 0"
                                    PrintLine(c, "116" & " " & tmpR2 & " " & "C1" & " " & Hex(Site) & " " & Hex(tmpR1) & " " & Hex(tmpR3) & " " & pns)
                                Else

                                    ' Characters 2 to 32 cover the first eight slots, one per
                                    ' reader of this controller.
                                    pns = Mid(gACL(tmpR3), 2, 31)
                                    tmppa = ""

                                    tf2 = StrDup(8, "0")

                                    dl = StrDup(8, "0")

                                    tmp_Acl = 0
                                    emp_Acl = 0
                                    ' The first non-zero schedule becomes tmp_Acl and the first
                                    ' different one becomes emp_Acl. Any third distinct value is
                                    ' kept in tmppa but matches neither. tmppa is built by
                                    ' prepending, so slot 8 ends up first and slot 1 last.
                                    For gc = 1 To 8

                                        tmpr = Val("0" & Mid(pns, (gc - 1) * 4 + 1, 3))

                                        If tmpr > 0 Then

                                            If tmp_Acl > 0 And tmpr <> tmp_Acl Then
                                                If emp_Acl = 0 Then
                                                    emp_Acl = tmpr
                                                End If
                                            Else

                                                tmp_Acl = tmpr
                                            End If
                                        End If
                                        tmppa = Right("000" & tmpr, 3) & tmppa
                                    Next gc

                                    ' Walks tmppa in 3-character steps (gc = 1, 4, ..., 22), so
                                    ' gc\3+1 gives bit positions 1 to 8. Example: slots
                                    ' 5,5,7,0,0,0,0,0 give tmp_Acl 5, emp_Acl 7, tf2 '00000011'
                                    ' and dl '00000100'.
                                    gc = 1
                                    Do While gc <= 24
                                        ' Case 0 is tested first, so an empty slot never counts as
                                        ' tmp_Acl or emp_Acl, even when one of them is 0.
                                        Select Case Val(Mid(tmppa, gc, 3))
                                            Case 0
                                                Mid(tf2, gc \ 3 + 1, 1) = "0"
                                                Mid(dl, gc \ 3 + 1, 1) = "0"
                                            Case tmp_Acl
                                                Mid(tf2, gc \ 3 + 1, 1) = "1"
                                                Mid(dl, gc \ 3 + 1, 1) = "0"

                                            Case emp_Acl
                                                Mid(tf2, gc \ 3 + 1, 1) = "0"
                                                Mid(dl, gc \ 3 + 1, 1) = "1"
                                            Case Else
                                                Mid(tf2, gc \ 3 + 1, 1) = "0"
                                                Mid(dl, gc \ 3 + 1, 1) = "0"
                                        End Select
                                        gc = gc + 3
                                    Loop

                                    Select Case Ctrl_Type
                                        Case 14000 To 14199
                                            pns = ""

                                            For gc = 1 To 16
                                                pns = pns & " 00"
                                            Next gc

                                            ' These controllers take only the lower four bits,
                                            ' which are slots 1 to 4.
                                            tf2 = Right(tf2, 4)
                                            dl = Right(dl, 4)

                                            tf2 = Bin2Hex(tf2)
                                            dl = Bin2Hex(dl)

                                            ' Each of the 16 pairs holds two physical addresses.
                                            ' Even tmpR1 writes the first digit of pair tmpR1/2,
                                            ' and odd tmpR1 writes the second digit of pair
                                            ' (tmpR1+1)/2. Example: tmpR1=4 writes character 5,
                                            ' and tmpR1=3 writes character 6.
                                            If tmpR1 Mod 2 = 0 Then
                                                Mid(pns, (tmpR1 / 2 - 1) * 3 + 2, 1) = tf2
                                            Else
                                                Mid(pns, ((tmpR1 + 1) / 2 - 1) * 3 + 3, 1) = tf2
                                            End If
                                            ' pns already starts with a space, so none is added
                                            ' here. Each level uses two C2 masks: number 2*level-1
                                            ' for tmp_Acl and 2*level for emp_Acl.
                                            pns = "116" & " " & tmpR2 & " " & "C2" & " " & Hex(Site) & " " & Hex(tmpR1) & " " & Hex(tmpR3 * 2 - 1) & pns
                                            PrintLine(c, pns)

                                            pns = ""

                                            For gc = 1 To 16
                                                pns = pns & " 00"
                                            Next gc

                                            If tmpR1 Mod 2 = 0 Then

                                                Mid(pns, (tmpR1 / 2 - 1) * 3 + 2, 1) = dl
                                            Else
                                                Mid(pns, ((tmpR1 + 1) / 2 - 1) * 3 + 3, 1) = dl
                                            End If

                                            pns = "116" & " " & tmpR2 & " " & "C2" & " " & Hex(Site) & " " & Hex(tmpR1) & " " & Hex(tmpR3 * 2) & pns
                                            PrintLine(c, pns)

                                            ' The C1 record then links each mask number to its
                                            ' schedule; for example, level 3 gives masks 5 and 6.
                                            tf2 = Hex(tmpR3 * 2 - 1)
                                            dl = Hex(tmpR3 * 2)
                                            pns = tf2 & " " & Hex(tmp_Acl) & " " & dl & " " & Hex(emp_Acl)

                                            pns = "116" & " " & tmpR2 & " " & "C1" & " " & Hex(Site) & " " & Hex(tmpR1) & " " & Hex(tmpR3) & " " & pns
                                            PrintLine(c, pns)

                                        ' These types take all eight bits of both masks directly
                                        ' in the C1 record.
                                        Case 14200 To 14999


                                            pns = Bin2Hex(tf2) & " " & Hex(tmp_Acl) & " " & Bin2Hex(dl) & " " & Hex(emp_Acl)

                                            pns = "116" & " " & tmpR2 & " " & "C1" & " " & Hex(Site) & " " & Hex(tmpR1) & " " & Hex(tmpR3) & " " & pns

                                            PrintLine(c, pns)

                                    End Select
                                End If
                                DLMeter_Val(tmpR3 / Max_Access_Levels)

                        End Select

                        FileClose(c)

                        ' The target name is the computer name, 'ACCESS_', region, level, '_U.',
                        ' and the controller address padded to three digits. So region 1, level 5,
                        ' address 7 ends in 'ACCESS_1_5_U.007'.
                        FileCopy(LocalPath & "\acl" & RandNum & ".tmp", x & "\Commands\" & ComputerName & "ACCESS_" & Regs & "_" & CACL & "_U." & VB.Right("000" & tmpR2, 3))

                        Kill(LocalPath & "\acl" & RandNum & ".tmp")

                        gbl_errnum = 0
                    End If

                    controllers.MoveNext()

                    ' Cancel_Flag is checked after each controller and each driver, so the current
                    ' controller's file has already been copied when the routine stops.
                    If Cancel_Flag Then
                        hide_ani()
                        Exit Sub
                    End If
                Loop
            End If

            Drivers.MoveNext()

            If Cancel_Flag Then
                hide_ani()
                Exit Sub
            End If
        Loop

        Drivers.Close()
        controllers.Close()
        DLMeter_MSG = ""

        hide_ani()
        Exit Sub

' Error 91 hides the animation and leaves; any other error is reported and execution resumes at
' the next statement.
L2:
        SHOW_ERR(Err.Number, Err.Description)
        If Err.Number = 91 Then
            hide_ani()
            Exit Sub
        Else
            Resume Next
        End If
    End Sub

End Class
