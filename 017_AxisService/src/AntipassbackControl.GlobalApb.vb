' Pushes a card's anti-passback out-area to every other active controller when the reading
' device's anti-passback mode is 1 or 2.
Option Strict Off
Option Explicit On

Partial Module AntipassbackControl

    Public Sub Global_APB(ByVal s As String, ByVal CRD As String)
        On Error Resume Next
        Dim drv_area As UInt16
        Dim dd As Integer, di As Integer
        Dim f As UInteger
        Dim DEV, intbuf As String

        ' The controller number is the text between the first two dots: "R.3.1" gives "3" and the
        ' device key "D.3.1".
        dd = InStr(s, ".", CompareMethod.Binary) + 1
        di = InStr(dd, s, ".", CompareMethod.Binary)
        intbuf = Mid(s, dd, di - dd)
        DEV = Replace(s, "R", "D")
        Select Case Val("0" & r_device("devices", DEV, "anti_passback"))
            Case 1, 2
                drv_area = Val("0" & r_device("devices", DEV, "APB_Out_Area"))
                If drv_area > 0 Then
                    ' Only controllers with Status 1 receive the update, and the source controller
                    ' is skipped.
                    For f = 0 To 254
                        If (Controller(f).Status = 1) And (f <> CDbl(intbuf)) Then
                            AxisInterface.AxisManager.Instance.SetAntipassback(f, CRD, drv_area)
                        End If
                    Next
                End If
        End Select
    End Sub

End Module
