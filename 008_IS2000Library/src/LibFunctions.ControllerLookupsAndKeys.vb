Imports Microsoft.VisualBasic.Compatibility

Partial Public Class LibFunctions

    ''' <summary>
    ''' Reads one device's on/off or input state from the driver status files, choosing the decoding
    ''' by controller type. An address such as "3.7.0.O2" splits into driver 3, controller 7 (padded
    ''' to "007"), sub-device 0, type "O" and point 2.
    ''' </summary>
    Function Get_Dev_Status_Old(ByVal adr As String) As Short
		
		Dim cnr As Short
		Dim last_on As String
		Dim ct_index As Short
		Dim ix As Short
		Dim c As Short
		Dim q As Short
		Dim sub_ln As String
		Dim idx As Short
		Dim i_type As String
		Dim sn As Short
		Dim bp As Short
		Dim dum_str As String
		Dim sdat As String
		Dim sdum As String
		Dim buf As String
		
		On Error Resume Next
		On Error GoTo errhandler
		
		' Parse the Address into its Controller, SubDev & Device (Adr) pieces
		
		last_on = ""
		
		idx = InStr(adr, ".")
		cnr = Left(adr, idx - 1)
		ix = InStr(idx + 1, adr, ".")
		
		last_on = Right("000" & Mid(adr, idx + 1, ix - (idx + 1)), 3)
		idx = ix
		ix = InStr(idx + 1, adr, ".")
		sn = Val(Mid(adr, idx + 1, ix - (idx + 1)))
		c = Val(Mid(adr, ix + 2, 3))
		i_type = Mid(adr, ix + 1, 1)
		
		
		' The controller type is looked up on "driver.controller", e.g. "3.7".
		ct_index = Return_Controller_Type(cnr & "." & Val(last_on))
		
		Select Case ct_index
			
			Case 11000 To 11003
				
				Select Case i_type
					
					Case "O"
						
						If sn = 0 Then
							q = 1 + ((c - 1) \ 4)
							dum_str = RemotePath & "\Drivers\" & Val("0" & cnr) & "\Status\controller" & Right("000" & last_on, 3)
							sdat = read_info(dum_str, "Status_Controllers", "OnBoardRelays", False)
							If InStr(sdat, vbNullChar) Then
								Get_Dev_Status_Old = 10
							Else
								
								'return flag indicating Output On/Off ("O" type)
								sdum = ""
								sdum = mHex2Bin(sdat)
								' Only the last three bits of the onboard relay value are kept,
								' rotated left by one, so "101" becomes "011", and output c reads
								' character c of that.
								sdum = Right(sdum, 3)
								sdat = Left(sdum, 1)
								sdat = Mid(sdum, 2, 2) & sdat
								sdum = sdat
								If Asc(sdat) Then
									Get_Dev_Status_Old = Mid(sdum, c, 1)
								Else
									Get_Dev_Status_Old = 10
								End If
							End If
							
						Else
							' Offboard relays pack four outputs per hex digit. Output 6 reads
							' digit q = 2, and ix = 2 picks the second bit from the right; a
							' remainder of 0 maps to the fourth bit.
							q = 1 + ((c - 1) \ 4)
							dum_str = RemotePath & "\Drivers\" & Val("0" & cnr) & "\Status\controller" & Right("000" & last_on, 3)
							sdat = read_info(dum_str, "Status_Controllers", "OffBoardRelays", False)
							sdat = Mid(sdat, q, 1)
							If Asc(sdat) Then
								sdat = Right("0000" & mHex2Bin(sdat), 4)
								ix = c Mod 4
								If ix = 0 Then ix = 4
								'return flag indicating Output On/Off ("O" type)
								Get_Dev_Status_Old = Val("0" & Mid(sdat, 5 - ix, 1))
							Else
								Get_Dev_Status_Old = 10
							End If
						End If
					Case "I"
						' Monitor points use the same four-per-digit layout as offboard relays.
						q = 1 + ((c - 1) \ 4)
						dum_str = RemotePath & "\Drivers\" & Val("0" & cnr) & "\Status\controller" & Right("000" & last_on, 3)
						sdat = read_info(dum_str, "Status_Controllers", "MonitorPoints", False)
						sdat = Mid(sdat, q, 1)
						If Asc(sdat) > 0 Then
							sdat = Right("0000" & mHex2Bin(sdat), 4)
							ix = c Mod 4
							If ix = 0 Then ix = 4
							Get_Dev_Status_Old = Val("0" & Mid(sdat, 5 - ix, 1))
						Else
							Get_Dev_Status_Old = 10
						End If
					Case Else
				End Select
				Exit Function
				
			Case 17000
				
				If i_type <> "O" Then Exit Function
				ix = sn + Val(Mid(adr, ix + 2))
				bp = (ix - 1) \ 40
				sub_ln = Get_Sub_Status(Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & last_on) & "." & 32 + bp)
				bp = ix - (40 * bp)
				Select Case Mid(sub_ln, bp, 1)
					
					Case "O"
						Get_Dev_Status_Old = 0 'Off
					Case "P", "S" 'Powered and Secured
						Get_Dev_Status_Old = 1 'On
					Case Else
						Get_Dev_Status_Old = 10
						
				End Select
				
				Exit Function
				
			Case 18000
				'comes in as a for instance says 3,RL17 we need to clean this tp
				'1,RL1,
				' Point is an address but sn, i_type and idx are different
				ix = InStr(adr, i_type)
				' The number after the first occurrence of the type letter is split into blocks of
				' 16, so 17 gives block sn = 2 and position idx = 1.
				idx = CShort(Mid(adr, ix + 1))
				sn = (idx - 1) \ 16 + 1
				idx = idx + (-16 * (sn - 1))
				
				Select Case i_type
					Case "R" 'relay
						Get_Dev_Status_Old = 0
						' Relays read sub-status c + 15 and return 50 plus the digit after "~"
						' only when that line contains "K"; otherwise they return 0.
						sub_ln = Get_Sub_Status(Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & last_on) & "." & c + 15)
						
						ix = InStr(sub_ln, "K")
						If ix Then
							ix = InStr(sub_ln, "~")
							If ix Then
								buf = Mid(sub_ln, ix + 1, 1)
								Get_Dev_Status_Old = Val(buf) + 50
							End If
						End If
						
					Case Else 
						sub_ln = Get_Sub_Status(Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & last_on) & "." & sn)
						
						ix = InStr(sub_ln, i_type)
						' The sixteen state characters start two places after the type letter in
						' the sub-status line.
						buf = Mid(sub_ln, ix + 2, 16)
						Select Case Mid(buf, idx, 1)
							
							Case "0"
								Get_Dev_Status_Old = 0
							Case "1"
								Get_Dev_Status_Old = 1
							Case "C", "D", "E", "F", "G", "H" 'if shunt than reverse latched
								Get_Dev_Status_Old = 2
							Case "A"
								Get_Dev_Status_Old = 11
							Case "B"
								Get_Dev_Status_Old = 10
							Case Else
								Get_Dev_Status_Old = 10
						End Select
				End Select
				Exit Function
				
			Case Else
				
				sub_ln = Get_Sub_Status(Val(Left(adr, InStr(adr, ".") - 1)) & "." & Val("0" & last_on) & "." & sn)
				' Characters 10 and 11 of the sub-status line give a model number. Model 0 gives
				' 10, and any model not handled leaves the result at 0.
				Select Case Val(Mid(sub_ln, 10, 2))
					
					Case 0
						Get_Dev_Status_Old = 10
					Case 1, 2
						' mEMS Models id 1
						' mCCU 1728A model id 2
						Select Case i_type
							Case "R" 'relay
								' The relay digit is the c-th character after the "-" in " R-".
								Get_Dev_Status_Old = 30 + Val(Mid(sub_ln, InStr(sub_ln, " " & i_type & "-") + 2 + c, 1))
								Exit Function
							Case Else
						End Select
						i_type = Mid(sub_ln, InStr(sub_ln, i_type & "-") + 1 + c, 1)
						
						Select Case i_type
							Case "A", "B", "C", "D", "E", "F", "G", "H"
								' Letters A to H map to 100 to 107, since Asc("A") is 65.
								Get_Dev_Status_Old = Asc(i_type) + 35
							Case Else
								Get_Dev_Status_Old = Val(i_type)
						End Select
						
					Case 3
						Get_Dev_Status_Old = 10 ' if we have a 1750 temp sensor then the output should be an error on the status part
						Exit Function
					Case Else
						
				End Select
				Exit Function
				
		End Select
		
' This is reached only through an error, because every branch above exits first, so any failure in
' parsing or reading gives 10.
errhandler: 
		Get_Dev_Status_Old = 10
		
	End Function

    ''' <summary>
    ''' Reads sub_status&lt;n&gt; for an address "driver.controller.n" from that controller's status
    ''' file. For example, "3.7.33" reads key sub_status33 in Drivers\3\Status\Controller007. Any
    ''' other number of parts, or an empty value, gives "0".
    ''' </summary>
    Function Get_Sub_Status(ByVal adr As String) As String
		
		Dim snr As Short
		Dim dev_snr As String
		Dim strbuf As String
		Dim a() As String
		
		On Error Resume Next
		Get_Sub_Status = "0"
		
		a = Split(adr, ".")
		If UBound(a) = 2 Then
			dev_snr = a(1)
			snr = Val("0" & a(2))
		Else
            Exit Function
        End If
		strbuf = RemotePath & "\Drivers\" & a(0) & "\Status\Controller" & Right("000" & dev_snr, 3)
		Get_Sub_Status = read_info(strbuf, "Status_Controllers", "sub_status" & snr, False)
		If Get_Sub_Status = "" Then Get_Sub_Status = "0"
		
	End Function

    ''' <summary>
    ''' Returns the second dotted part as a number, so "3.7.0.O2" and "3.7" both give 7.
    ''' </summary>
    Function Get_Cnr(ByVal adr As String) As Short
		
		Dim ix As Short
		Dim idx As Short
		
		On Error Resume Next
		
		idx = InStr(adr, ".")
		ix = InStr(idx + 1, adr, ".")
		If ix Then
			Get_Cnr = Mid(adr, idx + 1, ix - (idx + 1))
		Else
			Get_Cnr = Mid(adr, idx + 1)
		End If
		
	End Function

    ''' <summary>
    ''' Keeps only the first two parts, so "3.7.0.O2" gives "3.7". An address with a single dot
    ''' comes back unchanged, and one with no dot leaves the result as Nothing.
    ''' </summary>
    Function Get_dCNR(ByVal adr As String) As String
		
		Dim ix As Short
		Dim idx As Short
		
		On Error Resume Next
		
		idx = InStr(adr, ".")
		If idx Then
			ix = InStr(idx + 1, adr, ".")
			If ix Then
				Get_dCNR = Left(adr, idx) & Mid(adr, idx + 1, ix - (idx + 1))
			Else
				Get_dCNR = adr
			End If
		End If
		
	End Function

    ''' <summary>
    ''' Returns the third dotted part, so "3.7.2.O1" and "3.7.2" both give 2.
    ''' </summary>
    Function Get_Sub(ByVal adr As String) As Short
		
		Dim i As Short
		Dim idx As Short
		
		Get_Sub = 0
		
		On Error Resume Next
		
		i = InStr(adr, ".")
		If i Then
			idx = InStr(i + 1, adr, ".")
			i = idx
			
			idx = InStr(i + 1, adr, ".")
			If idx Then
				Get_Sub = Val(Mid(adr, i + 1, idx - (i + 1)))
			Else
				Get_Sub = Val(Mid(adr, i + 1))
			End If
		End If
		
	End Function

    ''' <summary>
    ''' Gives a random whole number from 1 to 999999, reseeding from the system timer on each call;
    ''' Reset_All uses it in its temp and command file names.
    ''' </summary>
    Function lastmod() As Integer
		
		On Error Resume Next
		Randomize()
		lastmod = Int((999999 * Rnd()) + 1)
		
	End Function

    ''' <summary>
    ''' Scans user sections u1 to uMax_Users of users.lsx, decrypting each Name and comparing it
    ''' without regard to case. The first match returns its decrypted CardID, or "" if that is
    ''' empty, and the scan stops there.
    ''' </summary>
    Function IS2000_Operator_CardID(ByVal nm As String) As String
		
		Dim i As Short
		Dim sect As String
		Dim itm As String
		Dim path As String
		Dim tdat As String
		Dim dum As String
		
		On Error Resume Next
		IS2000_Operator_CardID = ""
		
		For i = 1 To Max_Users
			sect = "u" & CStr(i)
			itm = "Name"
            path = RemotePath & "\users.lsx"
			tdat = read_info(path, sect, itm, False)
			tdat = xKeyShow(tdat, "ENCRYPTION_KEY")
			If UCase(tdat) = UCase(nm) Then
				itm = "CardID"
                path = RemotePath & "\users.lsx"
				dum = read_info(path, sect, itm, False)
				dum = xKeyShow(dum, "ENCRYPTION_KEY")
				If dum <> "" Then
					IS2000_Operator_CardID = dum
				End If
				Exit Function
			End If
		Next i
		
	End Function

    Function SysDir(Optional ByVal AddSlash As Boolean = False) As String
		
		Dim s As New VB6.FixedLengthString(255)
		Dim itemp As Integer
		
		On Error Resume Next
		' The API returns the path length, which is used to trim the 255-character buffer.
		itemp = GetSystemDirectory(s.Value, Len(s.Value))
		SysDir = Left(s.Value, itemp)
		' A trailing backslash is added or removed so the result matches AddSlash.
		If AddSlash And Right(SysDir, 1) <> "\" Then
			SysDir = SysDir & "\"
		ElseIf Not AddSlash And Right(SysDir, 1) = "\" Then 
			SysDir = Left(SysDir, Len(SysDir) - 1)
		End If
		
	End Function

    Function WindowsDirectory() As String
		
		Dim treturn As Object
		Dim strbuf As String
		On Error Resume Next
		strbuf = StrDup(145, Chr(0))
		treturn = GetWindowsDirectory(strbuf, 145)
		' The path ends at the first null in the 145-character buffer.
		WindowsDirectory = Left(strbuf, InStr(strbuf, Chr(0)) - 1)
		
	End Function

    Function Event_Desc(ByVal eid As String) As String
		
		Dim idx As Short
		
		On Error Resume Next
		' The two-letter prefix picks a block of resource ids and the last three characters give
		' an offset, so "DO005" reads resource 17005; an unknown prefix leaves the base at 0.
		Select Case Left(eid, 2)
			Case "AZ"
				idx = 15000
			Case "CE"
				idx = 16000
			Case "DO"
				idx = 17000
			Case "HS"
				idx = 18000
			Case "II"
				idx = 19000
			Case "IO"
				idx = 20000
			Case "MC"
				idx = 21000
			Case "OO"
				idx = 22000
			Case "PO"
				idx = 23000
			Case "RI"
				idx = 24000
			Case "RO"
				idx = 25000
			Case "SA"
				idx = 26000
			Case "SE"
				idx = 27000
			Case "TC"
				idx = 28000
			Case "TS"
				idx = 29000
			Case "UC"
				idx = 30000
			Case "PC"
				idx = 31000
			Case "RD"
				idx = 21500
		End Select
		
		Event_Desc = ""
		
		Event_Desc = Resource_Str(idx + Val(Right(eid, 3)))
		
	End Function

    ''' <summary>
    ''' Encrypts txt with Key through Encrpytion.iEncrypt; xKeyShow calls iDecrypt with the same
    ''' fixed arguments.
    ''' </summary>
    Function xKeyHide(ByVal txt As String, ByVal Key As String) As String
		
		On Error Resume Next
		xKeyHide = Encrpytion.iEncrypt(txt, Key, "", "SHA1", 2, "@1B2c3D4e5F6g7H8", 256)
		
	End Function

    Function xKeyShow(ByRef txt As String, ByVal Key As String) As String
		
		On Error Resume Next
		xKeyShow = Encrpytion.iDecrypt(txt, Key, "", "SHA1", 2, "@1B2c3D4e5F6g7H8", 256)
		
	End Function

    Function xcdKeyShow(ByRef txt As String) As String
		
		On Error Resume Next
		' Decodes through Module1.xcd_Show with a fixed key name rather than one supplied by the
		' caller.
		xcdKeyShow = Module1.xcd_Show(txt, "ENCRYPTION_KEY")
		
	End Function

End Class
