Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation

Module MAC_ID

    ''' <summary>
    ''' Finds the hardware address of a host of the local network: a local interface that holds the
    ''' address, else the neighbour table. Returns 0 and "aa-bb-cc-dd-ee-ff" when found.
    ''' </summary>
    Public Function GetRemoteMACAddress(ByVal sRemoteIP As String, ByRef sRemoteMacAddress As String) As Integer
        ' An address that does not parse returns 1 at once and leaves sRemoteMacAddress unchanged.
        Dim target As IPAddress = Nothing
        If Not IPAddress.TryParse(sRemoteIP, target) Then Return 1
        For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            For Each ua As UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                ' If the address belongs to one of this machine's own interfaces, that interface's
                ' hardware address is returned, formatted by FormatMac.
                If ua.Address.Equals(target) Then Return FormatMac(nic.GetPhysicalAddress().GetAddressBytes(), sRemoteMacAddress)
            Next
        Next
        Try
            Dim p As New Ping()
            ' The reply and any exception are ignored; the ping, with a 1000 ms timeout, only
            ' prompts the neighbour table read below to hold an entry for the host.
            p.Send(target, 1000)
        Catch
        End Try
        If File.Exists("/proc/net/arp") Then
            For Each line As String In File.ReadAllLines("/proc/net/arp")
                Dim cols As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                ' Column 0 holds the IP address and column 3 the hardware address; an all-zero
                ' address is skipped. The IP is matched as text against sRemoteIP, not against the
                ' parsed address.
                If cols.Length > 3 AndAlso cols(0) = sRemoteIP AndAlso cols(3) <> "00:00:00:00:00:00" Then
                    sRemoteMacAddress = cols(3).Replace(":", "-")
                    Return 0
                End If
            Next
        End If
        Return 1
    End Function

    Private Function FormatMac(ByVal b As Byte(), ByRef mac As String) As Integer
        ' An empty address gives 1 and leaves mac unchanged.
        If b.Length = 0 Then Return 1
        ' BitConverter.ToString writes uppercase hex pairs joined by hyphens, so {&H0, &H1A, &H2B}
        ' becomes "00-1A-2B".
        mac = BitConverter.ToString(b)
        Return 0
    End Function

End Module
