' Resolves host names to an IP string, waits while pumping UI messages, and forwards profile
' lookups, with errors suppressed throughout.
Imports Microsoft.VisualBasic.Compatibility
Imports System.DirectoryServices.Protocols
Imports System.DirectoryServices
Imports System.Net.Mail
Imports System.Net
Imports System.Web
Imports System.Text.Encoding
Partial Public Class LibFunctions

    Public Function Ret_IP(ByVal n As String) As String
        On Error Resume Next

        If n <> "" Then

            Dim iphe As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(n)
            Dim ips() As System.Net.IPAddress = iphe.AddressList
            ' Only the first resolved address is returned, and a failed lookup leaves the result
            ' unset.
            Ret_IP = ips(0).ToString()
        Else
            Ret_IP = ""
        End If

    End Function


    Public Function Wait(ByVal WaitTime As Double)
        On Error Resume Next

        Dim TimeOut As Double
        TimeOut = Timer

        Do Until Timer >= TimeOut + WaitTime
            ' Timer counts seconds since midnight and resets there, so the wait ends early near
            ' midnight rather than looping forever.
            If Timer > 86395 Or Timer = 0 Then Exit Function
            System.Windows.Forms.Application.DoEvents()
        Loop

    End Function

    Function Lookup_Profile(ByVal fd As String, ByVal v As String) As String

        On Error Resume Next

        ' Preset so that a failing lookup returns an empty string.
        Lookup_Profile = ""

        Lookup_Profile = is2_global.IS2Props_Lookup_Profile(fd, v)
    End Function
End Class
