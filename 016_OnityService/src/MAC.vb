''' <summary>
''' Declares the Win32 calls for turning a dotted IP string into an integer, resolving a hardware
''' address over ARP, and reading the local IP address table, along with structures that hold that
''' table's entries.
''' </summary>
Module MAC

  ' Requires Win32 SendARP for Win 2000 / XP and GetIpAddrTable
  Private Declare Function inet_addr Lib "WSOCK32.DLL" (ByVal s As String) As Integer

  Private Declare Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As Integer, _
                                                       ByVal SrcIP As Integer, _
                                                       ByRef pMacAddr As Integer, _
                                                       ByRef PhyAddrLen As Integer) As Integer
  ''' <summary>
  ''' pdwSize carries the buffer size in bytes; when the buffer is too small, the call reports the
  ''' size it needs there.
  ''' </summary>
  Declare Function GetIpAddrTable Lib "Iphlpapi" (ByRef pIPAdrTable As Byte, ByRef  pdwSize As Integer, ByVal Sort As Integer) As Integer

  Const MAX_IP As Short = 5 ' Maximum expected IP addresses on this computer.
  Const NO_ERROR As Short = 0

  ' Data structures for the IP address table.
  Structure IPINFO
    Dim dwAddr As Integer
    Dim dwIndex As Integer
    Dim dwMask As Integer
    Dim dwBCastAddr As Integer
    Dim dwReasmSize As Integer
    Dim unused1 As Short
    Dim unused2 As Short
  End Structure

  Structure MIB_IPADDRTABLE
    Dim dEntrys As Integer
    Dim mIPInfo() As IPINFO
    Public Sub Initialize()
      ' The bound MAX_IP gives indexes 0 to 5, so six entries; mIPInfo is Nothing until this runs.
      ReDim mIPInfo(MAX_IP)
    End Sub
  End Structure

  Structure IP_Array
    Dim mBuffer As MIB_IPADDRTABLE
    Dim BufferLen As Integer
  End Structure

  ''' <summary>
  ''' Indexes run from 0 to 256, giving 257 slots.
  ''' </summary>
  Public VertX_List(256) As String
  Private sMACcodes() As String

End Module
