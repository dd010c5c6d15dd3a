' Reads numbered time-schedule and holiday entries from a data file and turns them into lists of
' TimeSchedule and Holiday objects. The file sits under RemotePath, in a folder picked by
' Driver_ID, and its extension is built from cnr. Both functions probe keys 1 to 100 of one
' section. Each splits an entry on spaces and skips entries that are blank or too short. Neither
' function depends on the other, and they can be called in any order.
Option Strict Off
Option Explicit On

Imports OnityInterface

Partial Module m_cnr

    ''' <summary>
    ''' Every key from 1 to 100 is checked, so a gap in the numbering does not end the scan. The
    ''' list follows key order, while each schedule's own number comes from token 3 of its entry.
    ''' </summary>
    Function Build_Schedules(ByVal cnr As String) As List(Of TimeSchedule)

        Dim r(), lines As String

        Dim coll As New List(Of TimeSchedule)
        Dim ts As New TimeSchedule
        ' This variable is reused: first it holds the schedule number from token 3, then it
        ' becomes the interval counter 1 to 5.
        Dim index As UShort
        Dim ts_index As UShort

        For ts_index = 1 To 100
            ' The extension keeps the last three characters of "000" & cnr. So cnr "7" gives
            ' PDA.007, "12" gives PDA.012, and "1234" gives PDA.234.
            lines = Trim(OS.IS2_Lib.read_info(RemotePath & "\Drivers\" & Driver_ID & "\Data\PDA." & Right("000" & cnr, 3), "Time Schedules", "" & ts_index))
            If lines <> "" Then
                ' Splitting on a single space turns doubled spaces into empty tokens, which shift
                ' every later field position. An empty token still reads as 0 through Val("0" &
                ' ...).
                r = Split(lines, " ")
                ' Interval 5 starts at token 5 + 11 * 4 = 49, and its Sunday flag is at 49 + 9 =
                ' 58. An entry therefore needs at least 59 tokens, and shorter entries are dropped
                ' without a log line.
                If UBound(r) >= 58 Then
                    index = Val("0" & r(3))
                    ts = New TimeSchedule
                    ' A schedule number above 255 makes Byte.Parse throw, and nothing here catches
                    ' it.
                    ts.index = Byte.Parse(index)
                    ' Each interval spans 11 tokens starting at 5 + 11 * (index - 1). They are, in
                    ' order: start, end, holiday, Saturday through Monday, and Sunday at offset 9,
                    ' while offset 10 is never read. For interval 2, start is r(16), end is r(17)
                    ' and Sunday is r(25).
                    For index = 1 To 5
                        ' Every field is logged before it is assigned. If a later Parse throws,
                        ' the log still shows the raw values of that interval.
                        Log_Error_Events("Start Time for TS" & ts.index & " Index " & index & ": " & Val("0" & r(5 + (11 * (index - 1)))))
                        Log_Error_Events("End Time for TS" & ts.index & " Index " & index & ": " & Val("0" & r(6 + (11 * (index - 1)))))
                        Log_Error_Events("Holiday for TS" & ts.index & " Index " & index & ": " & BitBool(Val("0" & r(7 + (11 * (index - 1))))))
                        Log_Error_Events("Saturday for TS" & ts.index & " Index " & index & ": " & BitBool(Val("0" & r(8 + (11 * (index - 1))))))
                        Log_Error_Events("Friday for TS" & ts.index & " Index " & index & ": " & BitBool(Val("0" & r(9 + (11 * (index - 1))))))
                        Log_Error_Events("Thursday for TS" & ts.index & " Index " & index & ": " & BitBool(Val("0" & r(10 + (11 * (index - 1))))))
                        Log_Error_Events("Wednesday for TS" & ts.index & " Index " & index & ": " & BitBool(Val("0" & r(11 + (11 * (index - 1))))))
                        Log_Error_Events("Tuesday for TS" & ts.index & " Index " & index & ": " & BitBool(Val("0" & r(12 + (11 * (index - 1))))))
                        Log_Error_Events("Monday for TS" & ts.index & " Index " & index & ": " & BitBool(Val("0" & r(13 + (11 * (index - 1))))))
                        Log_Error_Events("Sunday for TS" & ts.index & " Index " & index & ": " & BitBool(Val("0" & r(14 + (11 * (index - 1))))))
                        Select Case index
                            Case 1
                                ' With Option Strict Off, Val's Double becomes text before
                                ' UInteger.Parse reads it. A whole number parses, but a fractional
                                ' token such as 1.5 throws FormatException.
                                ts.interval1.startTime = UInteger.Parse(Val("0" & r(5 + (11 * (index - 1)))))
                                ts.interval1.endTime = UInteger.Parse(Val("0" & r(6 + (11 * (index - 1)))))
                                ts.interval1.holiday = BitBool(Val("0" & r(7 + (11 * (index - 1)))))
                                ts.interval1.saturday = BitBool(Val("0" & r(8 + (11 * (index - 1)))))
                                ts.interval1.friday = BitBool(Val("0" & r(9 + (11 * (index - 1)))))
                                ts.interval1.thursday = BitBool(Val("0" & r(10 + (11 * (index - 1)))))
                                ts.interval1.wedensday = BitBool(Val("0" & r(11 + (11 * (index - 1)))))
                                ts.interval1.tuesday = BitBool(Val("0" & r(12 + (11 * (index - 1)))))
                                ts.interval1.monday = BitBool(Val("0" & r(13 + (11 * (index - 1)))))
                                ts.interval1.sunday = BitBool(Val("0" & r(14 + (11 * (index - 1)))))
                            Case 2
                                ts.interval2.startTime = UInteger.Parse(Val("0" & r(5 + (11 * (index - 1)))))
                                ts.interval2.endTime = UInteger.Parse(Val("0" & r(6 + (11 * (index - 1)))))
                                ts.interval2.holiday = BitBool(Val("0" & r(7 + (11 * (index - 1)))))
                                ts.interval2.saturday = BitBool(Val("0" & r(8 + (11 * (index - 1)))))
                                ts.interval2.friday = BitBool(Val("0" & r(9 + (11 * (index - 1)))))
                                ts.interval2.thursday = BitBool(Val("0" & r(10 + (11 * (index - 1)))))
                                ts.interval2.wedensday = BitBool(Val("0" & r(11 + (11 * (index - 1)))))
                                ts.interval2.tuesday = BitBool(Val("0" & r(12 + (11 * (index - 1)))))
                                ts.interval2.monday = BitBool(Val("0" & r(13 + (11 * (index - 1)))))
                                ts.interval2.sunday = BitBool(Val("0" & r(14 + (11 * (index - 1)))))
                            Case 3
                                ts.interval3.startTime = UInteger.Parse(Val("0" & r(5 + (11 * (index - 1)))))
                                ts.interval3.endTime = UInteger.Parse(Val("0" & r(6 + (11 * (index - 1)))))
                                ts.interval3.holiday = BitBool(Val("0" & r(7 + (11 * (index - 1)))))
                                ts.interval3.saturday = BitBool(Val("0" & r(8 + (11 * (index - 1)))))
                                ts.interval3.friday = BitBool(Val("0" & r(9 + (11 * (index - 1)))))
                                ts.interval3.thursday = BitBool(Val("0" & r(10 + (11 * (index - 1)))))
                                ts.interval3.wedensday = BitBool(Val("0" & r(11 + (11 * (index - 1)))))
                                ts.interval3.tuesday = BitBool(Val("0" & r(12 + (11 * (index - 1)))))
                                ts.interval3.monday = BitBool(Val("0" & r(13 + (11 * (index - 1)))))
                                ts.interval3.sunday = BitBool(Val("0" & r(14 + (11 * (index - 1)))))
                            Case 4
                                ts.interval4.startTime = UInteger.Parse(Val("0" & r(5 + (11 * (index - 1)))))
                                ts.interval4.endTime = UInteger.Parse(Val("0" & r(6 + (11 * (index - 1)))))
                                ts.interval4.holiday = BitBool(Val("0" & r(7 + (11 * (index - 1)))))
                                ts.interval4.saturday = BitBool(Val("0" & r(8 + (11 * (index - 1)))))
                                ts.interval4.friday = BitBool(Val("0" & r(9 + (11 * (index - 1)))))
                                ts.interval4.thursday = BitBool(Val("0" & r(10 + (11 * (index - 1)))))
                                ts.interval4.wedensday = BitBool(Val("0" & r(11 + (11 * (index - 1)))))
                                ts.interval4.tuesday = BitBool(Val("0" & r(12 + (11 * (index - 1)))))
                                ts.interval4.monday = BitBool(Val("0" & r(13 + (11 * (index - 1)))))
                                ts.interval4.sunday = BitBool(Val("0" & r(14 + (11 * (index - 1)))))
                            Case 5
                                ts.interval5.startTime = UInteger.Parse(Val("0" & r(5 + (11 * (index - 1)))))
                                ts.interval5.endTime = UInteger.Parse(Val("0" & r(6 + (11 * (index - 1)))))
                                ts.interval5.holiday = BitBool(Val("0" & r(7 + (11 * (index - 1)))))
                                ts.interval5.saturday = BitBool(Val("0" & r(8 + (11 * (index - 1)))))
                                ts.interval5.friday = BitBool(Val("0" & r(9 + (11 * (index - 1)))))
                                ts.interval5.thursday = BitBool(Val("0" & r(10 + (11 * (index - 1)))))
                                ts.interval5.wedensday = BitBool(Val("0" & r(11 + (11 * (index - 1)))))
                                ts.interval5.tuesday = BitBool(Val("0" & r(12 + (11 * (index - 1)))))
                                ts.interval5.monday = BitBool(Val("0" & r(13 + (11 * (index - 1)))))
                                ts.interval5.sunday = BitBool(Val("0" & r(14 + (11 * (index - 1)))))
                        End Select
                    Next index
                    ' The schedule is added only after all five intervals are filled. Because a
                    ' new TimeSchedule is created for each accepted entry, every list item starts
                    ' from fresh values.
                    coll.Add(ts)
                End If
            End If
        Next ts_index

        Build_Schedules = coll
        coll = Nothing

    End Function

    ''' <summary>
    ''' The scan mirrors Build_Schedules over the "Holidays" section, but an entry needs only five
    ''' tokens: the start date in token 3 and a day count in token 4.
    ''' </summary>
    Function Build_Holidays(ByVal cnr As String) As List(Of Holiday)

        Dim hol As New Holiday
        Dim r() As String, lines As String
        Dim hol_index As Short

        Dim coll = New List(Of Holiday)

        For hol_index = 1 To 100

            lines = Trim(OS.IS2_Lib.read_info(RemotePath & "\Drivers\" & Driver_ID & "\Data\PDA." & Right("000" & cnr, 3), "Holidays", "" & CStr(hol_index)))
            If lines <> "" Then
                r = Split(lines, " ")
                If UBound(r) >= 4 Then
                    hol = New Holiday
                    ' DateTime.Parse reads the date with the current culture's format, and a date
                    ' it cannot read throws here. Appending 00:00 puts the start at the beginning
                    ' of that day.
                    hol.startDate = DateTime.Parse(r(3) & " 00:00")
                    ' The day count is added to the start date. The result is turned back into
                    ' text and 23:59 is appended, so the span ends at the last minute of the final
                    ' day. A count of 0 or an empty token ends the same day. A count of 3 ends
                    ' three days later, covering four calendar days.
                    hol.endDate = DateTime.Parse(hol.startDate.AddDays(Val("0" & r(4))) & " 23:59")
                    Log_Error_Events("Holiday span " & hol.startDate & " to " & hol.endDate)
                    coll.Add(hol)
                End If
            End If

        Next hol_index

        Build_Holidays = coll
        coll = Nothing

    End Function

End Module
