' Parses one line of event text reported by an access controller and turns it into updates of the
' shared Controller(c) state, entries written through F_logevent, and follow-up work such as
' queued commands (Add_Q), personnel downloads (IS2_Lib.Download_Manager) and linked-output
' requests (Dyn_Req). A three-field line is a plain status change that only sets a door, aux-input
' or door-contact flag. A seven-field line is a timestamped event whose numeric code in field 4
' selects the handling. Every write to the shared Controller fields is made inside SyncLock
' lockStatusUpdate, while uWrite_Status is called after the lock has been released. Input-on and
' input-off events also read link settings from the ControlPoint ini file and fire requests at
' other drivers.
Imports System.IO.File
Imports ADODB
Imports ISCommon
Imports IS2000_Library

Partial Module m_cnr

    ''' <summary>
    ''' c indexes Controller(). Evt is the raw comma-separated line. R chooses how the controller's
    ''' clock fields are refreshed and whether future-dated events are dropped; it is passed ByVal
    ''' and reused later as a region number, so the caller never sees it change.
    ''' </summary>
    Public Sub pWrite_Events(ByVal c As UInteger, ByVal Evt As String, ByVal R As Short)
        ' Any runtime error, such as a bad array index or an unparsable date, is printed and
        ' execution resumes at the next statement, so the rest of the handler still runs on
        ' partial data.
        On Error GoTo errHand
Dim T As String = ""
Dim D() As String = Nothing
Dim T1 As String = ""
Dim I%, d2$()
Dim E1%
Dim UT As Short
Dim Sensor_No As Short
Dim Reader_Times As Integer, Reader_Disable As Integer
Dim FILE_NAME As String
Dim Key As String, Input_group As Integer, IO_IF As String
Dim i1%, i3%, i5%, i6%
Dim ON_Count As Integer, ON_Time As Integer, OFF_Time As Integer

' Line feeds, carriage returns and NUL characters are stripped before splitting so that trailing
' terminators do not end up inside the last field and break the string comparisons below.
T = Evt
T = Strings.Replace(T, vbLf, "")
T = Strings.Replace(T, vbCr, "")
T = Strings.Replace(T, vbNullChar, "")
D = Split(T, ",")
' Three fields (UBound 2) form a status line: "<anything>,<index>,<status text>". The text is
' matched case-insensitively and unknown texts are ignored.
If UBound(D) = 2 Then
    ' The leading "0" keeps Val from seeing an empty string; for example, "" becomes "0", which
    ' gives 0, and "3" becomes "03", which gives 3.
    E1 = Val("0" & D(1))
    Select Case LCase(D(2))
        Case "door locked"
            Controller(c).Doors(E1) = 0
        Case "door unlocked"
            Controller(c).Doors(E1) = 1
        Case "aux input open"
            Controller(c).Inputs(E1) = 1
        Case "aux input closed"
            Controller(c).Inputs(E1) = 0
        Case "door contact open"
            Controller(c).Sensors(E1) = 1
        Case "door contact closed"
            Controller(c).Sensors(E1) = 0
    End Select
ElseIf UBound(D) = 6 Then
    ' Seven-field rows with an empty event code are skipped, as are rows whose third field is
    ' "Cardno", which are treated as a header rather than as an event.
    If D(4) <> "" Then
        If D(2) <> "Cardno" Then
            ' A timestamp that already contains "-" is used as a date string. Any other value is
            ' read as a number and converted by DTNum before the Date.Parse calls below.
            If InStr(D(0), "-") Then
            Else
                D(0) = DTNum(Val("0" & D(0)))
            End If
            ' With R = 0, an event stamped even one second later than the local clock is discarded
            ' before it changes any state or reaches the log.
            If DateDiff("s", Format(Date.Parse(Now), "ddd MMM dd, yyyy   hh:mm:ss tt"), Format(Date.Parse(D(0)), "ddd MMM dd, yyyy   hh:mm:ss tt")) > 0 And R = 0 Then
                Exit Sub
            End If

            ' With R = 1, the controller's clock fields are refreshed from the event time. With R
            ' = 0, EventTime is simply overwritten.
            If R = 1 Then
                Select Case Val(D(4))
                    ' Code 255 here only records the controller's own clock; the sensor decoding
                    ' for 255 happens in the second Select below.
                    Case 255 'power-up
                        SyncLock lockStatusUpdate
                            Controller(c).DateTime = Format(Date.Parse(D(0)), "yyyy-MM-dd hh:mm:ss tt")
                        End SyncLock
                    Case Else
                        ' When Middleware_Flag is 0, EventTime only moves forward. For example, a
                        ' stored "2020-01-01 10:00:05" is kept when a late event stamped 10:00:03
                        ' arrives, because DateDiff returns -2.
                        If Middleware_Flag = 0 Then
                            If DateDiff("s", Controller(c).EventTime, Format(Date.Parse(D(0)), "yyyy-MM-dd HH:mm:ss")) > 0 Then
                                SyncLock lockStatusUpdate
                                    Controller(c).EventTime = Format(Date.Parse(D(0)), "yyyy-MM-dd HH:mm:ss")
                                End SyncLock
                            End If
                        Else
                            SyncLock lockStatusUpdate
                                Controller(c).DateTime = Format(Date.Parse(D(0)), "yyyy-MM-dd hh:mm:ss tt")
                                Controller(c).EventTime = Format(Date.Parse(D(0)), "yyyy-MM-dd HH:mm:ss")
                                ' OffsetDT holds the seconds from the local clock to the
                                ' controller's clock. It is positive when the controller runs
                                ' ahead.
                                Controller(c).OffsetDT = DateDiff("s", Now, Controller(c).DateTime)
                            End SyncLock
                        End If
                End Select
            Else
                SyncLock lockStatusUpdate
                    Controller(c).EventTime = Format(Date.Parse(D(0)), "yyyy-MM-dd HH:mm:ss")
                End SyncLock
            End If

            ' From this point on D(0) holds the display form used for every log entry written
            ' below.
            D(0) = Format(Date.Parse(D(0)), "MMM dd, yyyy   HH:mm:ss")
            ' Each code handled below picks a point string and a log code.
            ' "<Driver_ID>.<c>.1.R<n>" names a reader, ".1.D<n>" a door, ".1.I<n>" a door input,
            ' ".0.O<n>" an output and ".0.I<n>" an aux input. Select Case takes the first matching
            ' branch.
            Select Case Val(D(4))
                Case 0, 1, 2, 3, 4, 17, 18, 19, 26, 32, 203       'cnr 4->1
                    ' Reader_Address maps the door number (D(3)) and the direction (D(5)) to a
                    ' reader number for this controller model. That number also indexes InOut.
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    ' Directions 0 and 2 are logged as RO001 and directions 1 and 3 as RO002. Any
                    ' other direction value writes no reader entry.
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO001", D(2), "")
                        Case 1, 3
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO002", D(2), "")
                    End Select
                    ' Code 4 writes an extra RI012 entry on top of the entry from the direction
                    ' switch.
                    Select Case Val(D(4))
                        Case 4
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RI012", D(2), "")
                    End Select
                    ' When the reader's InOut setting is 2, the credential in D(2) is queued for
                    ' download to the controller's region through Download_Manager, using the
                    ' extra arguments "0" and "1".
                    Select Case Controller(c).InOut(I)
                        Case 2
                            R = Region_Return(Driver_ID & "." & c)
                            IS2_Lib.Download_Manager("Is_Personnel", r_CredID(D(2)), R, "0", "1")
                    End Select
                    ' A door state of 9 is cleared to 0 and the status is rewritten. Any other
                    ' door state is left as it is.
                    If Controller(c).Doors(Val("0" & D(3))) = 9 Then
                        SyncLock lockStatusUpdate
                            Controller(c).Doors(Val("0" & D(3))) = 0
                        End SyncLock
                        uWrite_Status(c, 3)
                    End If
                ' These events carry no card number in D(2); the credential is built as "i"
                ' followed by D(1).
                Case 14, 15, 16, 17  'this part was for WIEGAND keys.
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO001", "i" & D(1), "")
                        Case 1, 3
                            ' Setting D(3) to "2" makes the door-state check further down look at
                            ' door 2, not at the reported door number.
                            D(3) = "2"
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO002", "i" & D(1), "")
                    End Select
                    Select Case Controller(c).InOut(I)
                        Case 2
                            R = Region_Return(Driver_ID & "." & c)
                            IS2_Lib.Download_Manager("Is_Personnel", r_CredID(D(1)), R, "0", "1")
                    End Select
                    If Controller(c).Doors(Val("0" & D(3))) = 9 Then
                        SyncLock lockStatusUpdate
                            Controller(c).Doors(Val("0" & D(3))) = 0
                        End SyncLock
                        uWrite_Status(c, 3)
                    End If
                Case 6
                    F_logevent(D(0), Driver_ID & "." & c, "TC001", D(2), "")
                Case 7
                    F_logevent(D(0), Driver_ID & "." & c, "PO005", "", "")
                ' On the inBIO160 and ACP-100 models the door or point number is forced to 1
                ' whatever the event reports; the same override recurs in the branches below.
                Case 8
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    F_logevent(D(0), Driver_ID & "." & c & ".1.D" & D(3), "OO006", "", "")
                    SyncLock lockStatusUpdate
                        Controller(c).Doors(Val("0" & D(3))) = 0
                    End SyncLock
                    uWrite_Status(c, 3)
                ' The door is only logged as OO003 and reset when its flag is nonzero, so a
                ' repeated event produces no duplicate entry. The status is rewritten either way.
                Case 9
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    If Controller(c).Doors(Val("0" & D(3))) Then
                        F_logevent(D(0), Driver_ID & "." & c & ".1.D" & D(3), "OO003", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).Doors(Val("0" & D(3))) = 0
                        End SyncLock
                    End If
                    uWrite_Status(c, 3)
                ' Code 10 always logs OO010, logs OO003 and clears the flag only if the door was
                ' flagged, and then zeroes DoorTime for that door.
                Case 10
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    F_logevent(D(0), Driver_ID & "." & c & ".1.D" & D(3), "OO010", "", "")
                    If Controller(c).Doors(Val("0" & D(3))) Then
                        F_logevent(D(0), Driver_ID & "." & c & ".1.D" & D(3), "OO003", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).Doors(Val("0" & D(3))) = 0
                        End SyncLock
                    End If
                    SyncLock lockStatusUpdate
                        Controller(c).DoorTime(Val("0" & D(3))) = 0
                    End SyncLock
                    uWrite_Status(c, 3)
                ' Code 11 logs OO011 and sets DoorTime to 1. The door flag itself is not touched.
                Case 11
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    F_logevent(D(0), Driver_ID & "." & c & ".1.D" & D(3), "OO011", "", "")
                    SyncLock lockStatusUpdate
                        Controller(c).DoorTime(Val("0" & D(3))) = 1
                    End SyncLock
                    uWrite_Status(c, 3)
                ' Code 12 turns the output on, logging OO002 only when the output was not already
                ' on.
                Case 12
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    If Controller(c).Outputs(Val(D(3))) <> 1 Then
                        F_logevent(D(0), Driver_ID & "." & c & ".0.O" & D(3), "OO002", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).Outputs(Val(D(3))) = 1
                        End SyncLock
                    End If
                    ' An output whose OutMom flag is 1 is logged straight back off as OO001, and
                    ' both flags are cleared in the same locked block.
                    If Controller(c).OutMom(Val("0" & D(3))) = 1 Then
                        F_logevent(D(0), Driver_ID & "." & c & ".0.O" & D(3), "OO001", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).OutMom(Val("0" & D(3))) = 0
                            Controller(c).Outputs(Val(D(3))) = 0
                        End SyncLock
                        uWrite_Status(c, 3)
                    End If
                ' Code 13 turns the output off and clears OutMom. An output already at 0 produces
                ' no log entry and no status write.
                Case 13
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    If Controller(c).Outputs(Val(D(3))) Then
                        F_logevent(D(0), Driver_ID & "." & c & ".0.O" & D(3), "OO001", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).Outputs(Val(D(3))) = 0
                            Controller(c).OutMom(Val("0" & D(3))) = 0
                        End SyncLock
                        uWrite_Status(c, 3)
                    End If
                Case 20
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO048", D(2), "")
                ' Code 21 checks the credential with VIP. When D(2) reads as 0, whether it is "0"
                ' or not numeric, the credential is "i" followed by D(1); otherwise it is D(2).
                Case 21
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            If Val(D(2)) = 0 Then
                                If VIP("i" & D(1)) Then
                                    F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO001", "i" & D(1), "")
                                    ' For a VIP on directions 0 and 2, two commands are queued for
                                    ' the controller in order: an output command "1|<door>|3|5"
                                    ' and a Set_Param of "Door<door>ValidTZ=101".
                                    Add_Q(c, "Output", "1|" & D(3) & "|3|5")
                                    Add_Q(c, "Set_Param", "Door" & D(3) & "ValidTZ=101")
                                Else
                                    F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO007", "i" & D(1), "")
                                End If
                            Else
                                If VIP(D(2)) Then
                                    F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO001", D(2), "")
                                    Add_Q(c, "Output", "1|" & D(3) & "|3|5")
                                    Add_Q(c, "Set_Param", "Door" & D(3) & "ValidTZ=101")
                                Else
                                    F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO007", D(2), "")
                                End If
                            End If

                        ' Directions 1 and 3 never run the VIP check. They log RO007 for an
                        ' "i"-style credential and RO008 otherwise.
                        Case 1, 3
                            If Val(D(2)) = 0 Then
                                F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO007", "i" & D(1), "")
                            Else
                                F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO008", D(2), "")
                            End If
                    End Select
                ' Code 22 logs RO005 on the reader, choosing between the "i" + D(1) credential and
                ' D(2) by the same zero test used for code 21.
                Case 22
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    If Val(D(2)) = 0 Then
                        F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO005", "i" & D(1), "")
                    Else
                        F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO005", D(2), "")
                    End If
                ' Code 23 logs RO003 for directions 0 and 2 and RO004 for direction 1. Direction 3
                ' writes nothing.
                Case 23
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            If Val(D(2)) = 0 Then
                                F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO003", "i" & D(1), "")
                            Else
                                F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO003", D(2), "")
                            End If

                        Case 1
                            If Val(D(2)) = 0 Then
                                F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO004", "i" & D(1), "")
                            Else
                                F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO004", D(2), "")
                            End If

                    End Select
                ' Codes 24 and 25 log RO013 or RO014 by direction, with the same credential choice
                ' as code 23.
                Case 24, 25
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            If Val(D(2)) = 0 Then
                                F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO013", "i" & D(1), "")
                            Else
                                F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO013", D(2), "")
                            End If
                        Case 1
                            If Val(D(2)) = 0 Then
                                F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO014", "i" & D(1), "")
                            Else
                                F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO014", D(2), "")
                            End If
                    End Select
                ' Code 27 logs RO009 for directions 0 and 2 and RO010 for directions 1 and 3.
                Case 27
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO009", D(2), "")
                        Case 1, 3
                            D(3) = "2"
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO010", D(2), "")
                    End Select
                ' Codes 31 and 34 each write one reader entry no matter the direction.
                Case 31
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO048", "i" & D(1), "")
                Case 34
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO072", D(2), "")
                Case 35
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO005", "i" & D(1), "")
                        Case 1
                            D(3) = "2"
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO006", "i" & D(1), "")
                    End Select

                ' Code 36 is logged against the door point without any model override.
                Case 36
                    F_logevent(D(0), Driver_ID & "." & c & ".1.D" & D(3), "IO014", "", "")
                ' Code 28 logs IO008 and raises the door-input sensor flag without checking its
                ' previous value.
                Case 28
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    F_logevent(D(0), Driver_ID & "." & c & ".1.I" & D(3), "IO008", "", "")
                    SyncLock lockStatusUpdate
                        Controller(c).Sensors(Val(D(3))) = 1
                    End SyncLock
                    uWrite_Status(c, 3)
                ' Code 29 logs RO030 or RO031 by direction, then acts on the reader's InOut
                ' setting.
                Case 29
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO030", D(2), "")
                        Case 1
                            D(3) = "2"
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO031", D(2), "")
                    End Select
                    ' Only readers with InOut 1 trigger a download, and that download passes empty
                    ' extra arguments. For any other InOut value the method returns at once; since
                    ' nothing follows the Select, that is the same as finishing.
                    Select Case Controller(c).InOut(I)
                        Case 1
                            R = Region_Return(Driver_ID & "." & c)
                            IS2_Lib.Download_Manager("Is_Personnel", r_CredID(D(2)), R, "", "")
                        Case Else
                            Exit Sub
                    End Select
                ' Code 33 mirrors code 29 but takes the credential from D(1) both for the log
                ' entry (with "i") and for r_CredID (without it).
                Case 33
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO030", "i" & D(1), "")
                        Case 1
                            D(3) = "2"
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO031", "i" & D(1), "")
                    End Select
                    Select Case Controller(c).InOut(I)
                        Case 1
                            R = Region_Return(Driver_ID & "." & c)
                            IS2_Lib.Download_Manager("Is_Personnel", r_CredID(D(1)), R, "", "")
                        Case Else
                            Exit Sub
                    End Select
                ' Codes 30, 101 and 103 log a pair of reader codes chosen by direction. Code 103
                ' uses the "i" + D(1) credential and the other two use D(2).
                Case 30
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO040", D(2), "")
                        Case 1
                            D(3) = "2"
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO041", D(2), "")
                    End Select
                ' Code 42 writes a single RO017 reader entry with D(2) as the credential.
                Case 42
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO017", D(2), "")
                Case 101
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO044", D(2), "")
                        Case 1
                            D(3) = "2"
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO045", D(2), "")
                    End Select
                Case 103
                    I = Reader_Address(Val("0" & D(3)), Val("0" & D(5)), Controller(c).Model)
                    Select Case Val("0" & D(5))
                        Case 0, 2
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO044", "i" & D(1), "")
                        Case 1
                            D(3) = "2"
                            F_logevent(D(0), Driver_ID & "." & c & ".1.R" & I, "RO045", "i" & D(1), "")
                    End Select
                ' Code 102 logs IO009 and sets the door-input sensor flag.
                Case 102
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    F_logevent(D(0), Driver_ID & "." & c & ".1.I" & D(3), "IO009", "", "")
                    SyncLock lockStatusUpdate
                        Controller(c).Sensors(Val(D(3))) = 1
                    End SyncLock
                    uWrite_Status(c, 3)
                ' Codes 200 and 201 change the sensor flag and rewrite status only when it
                ' actually changes, so repeated reports add no log entries.
                Case 200
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    If Controller(c).Sensors(Val(D(3))) <> 1 Then
                        F_logevent(D(0), Driver_ID & "." & c & ".1.I" & D(3), "IO012", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).Sensors(Val(D(3))) = 1
                        End SyncLock
                        uWrite_Status(c, 3)
                    End If
                Case 201
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    If Controller(c).Sensors(Val(D(3))) Then
                        F_logevent(D(0), Driver_ID & "." & c & ".1.I" & D(3), "IO011", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).Sensors(Val(D(3))) = 0
                        End SyncLock
                        uWrite_Status(c, 3)
                    End If
                ' Codes 202 and 209 only write IO010 against the door point.
                Case 202, 209
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    F_logevent(D(0), Driver_ID & "." & c & ".1.D" & D(3), "IO010", "", "")
                Case 204
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    If Controller(c).Doors(Val("0") & D(3)) Then
                        F_logevent(D(0), Driver_ID & "." & c & ".1.D" & D(3), "OO003", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).Doors(Val("0") & D(3)) = 0
                        End SyncLock
                        uWrite_Status(c, 3)
                    End If
                ' Codes 205 and 5 mark the door as 1 and log OO004 only on a change. Unlike the
                ' close events, they do not call uWrite_Status.
                Case 205, 5      'open 
                    If Controller(c).Model = "inBIO160" Or Controller(c).Model = "ACP-100" Then
                        D(3) = 1
                    End If
                    If Controller(c).Doors(Val("0" & D(3))) <> 1 Then
                        F_logevent(D(0), Driver_ID & "." & c & ".1.D" & D(3), "OO004", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).Doors(Val("0" & D(3))) = 1
                        End SyncLock
                    End If
                ' Leaving programming mode flushes any pending Cardstr to the controller as a
                ' "user|<Cardstr>|0" Write_Table command, and then clears Cardstr so it is sent
                ' only once.
                Case 206        'exit from prog mode
                    F_logevent(D(0), Driver_ID & "." & c, "PO004", "", "")
                    If Controller(c).Cardstr <> "" Then
                        Add_Q(c, "Write_Table", "user|" & Controller(c).Cardstr & "|0")
                        SyncLock lockStatusUpdate
                            Controller(c).Cardstr = ""
                        End SyncLock
                    End If
                ' Code 220 turns an aux input on. The log entry, status write and link actions
                ' below all run only when the flag was not already 1, so a repeated report does
                ' not re-fire the links.
                Case 220
                    If Controller(c).Inputs(Val(D(3))) <> 1 Then
                        F_logevent(D(0), Driver_ID & "." & c & ".0.I" & D(3), "IO002", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).Inputs(Val(D(3))) = 1
                        End SyncLock
                        uWrite_Status(c, 3)

                        ' The ini section for the input is named after its own point string, for
                        ' example "<Driver_ID>.5.0.I2" for input 2 on controller 5.
                        Key = Driver_ID & "." & c & ".0.I" & D(3)
                        Input_group = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Command", False))

                        ' A Command of 0, or a missing Command, means the input has no links and
                        ' nothing more happens.
                        If Input_group > 0 Then

                            ' Command 4 is treated as 2 on input-on. The input-off handler (code
                            ' 221) turns the same 4 into 1.
                            If Input_group = 4 Then
                                Input_group = 2
                            End If
                            ' Repeat_Count and OFF_Time are each sent one higher than stored. For
                            ' example, stored values of 1 and 2 go out as 2 and 3.
                            ON_Count = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Repeat_Count", False)) + 1
                            ON_Time = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "ON_Time", False))
                            OFF_Time = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "OFF_Time", False)) + 1
                            Reader_Disable = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Disable_Reader", False))
                            ' The loop reads up to 513 link addresses: "Address" first, then
                            ' "Address1", "Address2" and so on.
                            For UT = 0 To 512
                                T1 = ""
                                If UT = 0 Then
                                    T1 = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Address", False)
                                Else
                                    T1 = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Address" & UT, False)
                                    ' The first missing numbered AddressN ends the whole method,
                                    ' so the numbered links must be contiguous. A missing plain
                                    ' "Address" does not stop the loop.
                                    If T1 = "" Then Exit Sub 'IO link change to LINUX format
                                    ' A positive CommandN replaces Input_group and Disable_Reader
                                    ' for this address. The replacement is never reset, so it also
                                    ' applies to every later address that has no CommandN of its
                                    ' own.
                                    Reader_Times = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Command" & UT, False))
                                    If Reader_Times > 0 Then
                                        Input_group = Reader_Times
                                        Reader_Disable = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Disable_Reader" & UT, False))
                                    End If
                                End If
                                If T1 <> "" Then

                                    ' An address is expected to have four dot-separated parts,
                                    ' "driver.controller.x.Tn". Any other count is skipped
                                    ' silently. The third part is parsed but not used.
                                    d2 = Split(T1, ".")
                                    If UBound(d2) = 3 Then
                                        i1 = Val("0" & d2(0))
                                        i3 = Val("0" & d2(1))
                                        i5 = Val("0" & d2(2))

                                        ' The last part starts with a type letter followed by a
                                        ' number. For example, "O4" gives type "O" with number 4,
                                        ' and "D1" gives type "D" with number 1.
                                        i6 = Val("0" & Mid(d2(3), 2))
                                        IO_IF = Left(d2(3), 1)
                                        ' Requests are sent to the target driver by its numeric id
                                        ' under RemotePath\Drivers.
                                        FILE_NAME = RemotePath & "\Drivers\" & i1

                                        ' Commands 1 and 2 are simple switches. Other positive
                                        ' commands go to the timed form in the Else branch.
                                        If Input_group >= 1 And Input_group <= 2 Then


                                            If IO_IF = "O" Then
                                                ' For example, Address "3.12.0.O4" with Command 1
                                                ' sends "307 12 4 1" to RemotePath\Drivers\3.
                                                Dyn_Req(FILE_NAME, "307 " & i3 & " " & i6 & " " & Input_group)
                                            ElseIf IO_IF = "D" Then
                                                ' For a door target, Command 1 sends mode 5 and
                                                ' Command 2 sends mode 2 with request 308.
                                                Select Case Input_group
                                                    Case 1
                                                        Dyn_Req(FILE_NAME, "308 " & i3 & " " & i6 & " 5")
                                                    Case 2
                                                        Dyn_Req(FILE_NAME, "308 " & i3 & " " & i6 & " 2")
                                                End Select
                                                ' After the 308 request, request 215 sends 0 to the
                                                ' target controller when Disable_Reader is 1 and
                                                ' sends 1 otherwise.
                                                If Reader_Disable = 1 Then
                                                    Dyn_Req(FILE_NAME, "215 0 " & i3 & " 0")
                                                Else
                                                    Dyn_Req(FILE_NAME, "215 0 " & i3 & " 1")
                                                End If
                                            End If


                                        Else

                                            ' With Command 3, ON_Time 5, stored OFF_Time 2 and
                                            ' Repeat_Count 1, "3.12.0.O4" sends "307 12 4 3 5 3
                                            ' 2". Door targets get "311 12 4 5", which carries
                                            ' only ON_Time.
                                            If IO_IF = "O" Then
                                                Dyn_Req(FILE_NAME, "307 " & i3 & " " & i6 & " " & Input_group & " " & ON_Time & " " & OFF_Time & " " & ON_Count)
                                            ElseIf IO_IF = "D" Then
                                                Dyn_Req(FILE_NAME, "311 " & i3 & " " & i6 & " " & ON_Time)
                                            End If
                                        End If

                                    End If
                                End If
                            Next UT
                        End If
                    End If
                ' Code 221 turns an aux input off. As with code 220, the follow-up runs only when
                ' the flag was set.
                Case 221
                    If Controller(c).Inputs(Val(D(3))) Then
                        F_logevent(D(0), Driver_ID & "." & c & ".0.I" & D(3), "IO001", "", "")
                        SyncLock lockStatusUpdate
                            Controller(c).Inputs(Val(D(3))) = 0
                        End SyncLock
                        uWrite_Status(c, 3)

                        Key = Driver_ID & "." & c & ".0.I" & D(3)
                        Input_group = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Command", False))
                        ' On input-off, only Command 4 has a follow-up, and it is replayed as
                        ' Command 1. Per-address CommandN values are not read here, so every
                        ' address takes the Command-1 branch.
                        If Input_group = 4 Then
                            If Input_group = 4 Then
                                Input_group = 1

                            End If
                            ON_Count = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Repeat_Count", False)) + 1
                            ON_Time = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "ON_Time", False))
                            OFF_Time = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "OFF_Time", False)) + 1
                            Reader_Disable = Val("0" & IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Disable_Reader", False))
                            For UT = 0 To 512
                                T1 = ""
                                If UT = 0 Then
                                    T1 = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Address", False)
                                Else
                                    T1 = IS2_Lib.read_info(RemotePath & "\ControlPoint" & Driver_ID & ".ini", Key, "Address" & UT, False)
                                    ' As on input-on, the first missing numbered AddressN ends the
                                    ' method.
                                    If T1 = "" Then Exit Sub
                                End If
                                If T1 <> "" Then
                                    d2 = Split(T1, ".")
                                    If UBound(d2) = 3 Then
                                        i1 = Val("0" & d2(0))
                                        i3 = Val("0" & d2(1))
                                        i5 = Val("0" & d2(2))

                                        i6 = Val("0" & Mid(d2(3), 2))
                                        IO_IF = Left(d2(3), 1)
                                        FILE_NAME = RemotePath & "\Drivers\" & i1

                                        ' With Input_group 1, an output link gets "307
                                        ' <controller> <n> 1". A door link gets "308 <controller>
                                        ' <n> 5" and then "215 0 <controller> 1", whatever
                                        ' Disable_Reader holds.
                                        If Input_group >= 1 And Input_group <= 2 Then
                                            If IO_IF = "O" Then
                                                Dyn_Req(FILE_NAME, "307 " & i3 & " " & i6 & " " & Input_group)
                                            ElseIf IO_IF = "D" Then
                                                Dyn_Req(FILE_NAME, "308 " & i3 & " " & i6 & " 5")
                                                Dyn_Req(FILE_NAME, "215 0 " & i3 & " 1")
                                            End If
                                        Else

                                            If IO_IF = "O" Then
                                                Dyn_Req(FILE_NAME, "307 " & i3 & " " & i6 & " " & Input_group & " " & ON_Time & " " & OFF_Time & " " & ON_Count)
                                            ElseIf IO_IF = "D" Then
                                                Dyn_Req(FILE_NAME, "311 " & i3 & " " & i6 & " " & ON_Time)
                                            End If
                                        End If

                                    End If
                                End If
                            Next UT
                        End If
                    End If
                ' Code 255 carries a packed sensor word in D(1). The controller status is written
                ' first, and then door contacts 1 to 4 are updated from that word.
                Case 255
                    ' The value is turned into an 8-digit hex string padded with zeros. For
                    ' example, 512 becomes "00000200".
                    D(1) = Right("00000000" & Hex(Val("0" & D(1))), 8)
                    uWrite_Status(c, 1)
                    For Sensor_No = 1 To 4
                        ' Sensor n reads the two characters starting at position 9 - 2n, so sensor
                        ' 1 uses characters 7-8 and sensor 4 uses characters 1-2. Val reads those
                        ' characters as decimal up to the first non-digit, so "02" gives 2.
                        Select Case Val("0" & Mid(D(1), 9 - 2 * Sensor_No, 2))
                            ' A pair that reads as 0 or 1 clears the sensor flag, and any other
                            ' value sets it. In the 512 example, sensor 2 reads "02" and is set,
                            ' while sensors 1, 3 and 4 read "00" and are cleared.
                            Case 0, 1
                                If Controller(c).Sensors(Sensor_No) Then
                                    SyncLock lockStatusUpdate
                                        Controller(c).Sensors(Sensor_No) = 0
                                    End SyncLock
                                End If
                            Case Else

                                If Not Controller(c).Sensors(Sensor_No) = 1 Then
                                    SyncLock lockStatusUpdate
                                        Controller(c).Sensors(Sensor_No) = 1
                                    End SyncLock
                                End If
                        End Select
                    Next Sensor_No
                ' These codes, and the numeric ranges on the next branch, are logged as RO017
                ' against an output point, with the event code itself passed in the credential
                ' slot.
                Case 25, 37
                    F_logevent(D(0), Driver_ID & "." & c & ".0.O" & D(3), "RO017", D(4), "")
                Case 38 To 100, 104 To 199, 207 To 219, 222 To 254
                    F_logevent(D(0), Driver_ID & "." & c & ".0.O" & D(3), "RO017", D(4), "")
                ' Code 999 is accepted and ignored.
                Case 999
                Case Else
                    ' An unrecognised code is still recorded, as CE001 with time "0" and the code
                    ' placed in the text "Event <code>", so that new event types show up in the
                    ' log.
                    F_logevent("0", Driver_ID & "." & c, "CE001", D(2) & "", "Event " & D(4))
            End Select

        End If
    End If
End If

' Keeps normal completion from falling into the error handler below.
Exit Sub
errHand:
Debug.Print(Err.Description)
' Resume Next continues at the statement after the failing one. An error inside an If or Select
' test therefore carries on inside that block and does not skip it.
Resume Next
End Sub

End Module
