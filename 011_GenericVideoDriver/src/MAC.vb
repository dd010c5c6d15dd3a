Module MAC
    ''' <summary>
    ''' Mirrors the table GetIpAddrTable fills: an entry count followed by that many entries.
    ''' </summary>
    Public Structure MIB_IPADDRTABLE
        ' Holds all IP addresses of current PC
        Public dEntrys As Integer  ' number of entries in the table
        Public mIPInfo() As IPINFO ' array of IP addresses
        Public Sub Initialize()
            ' VB array bounds are inclusive, so this makes MAX_IP + 1 = 6 slots, indexed 0 to 5.
            ReDim mIPInfo(MAX_IP)
        End Sub
    End Structure
    Public Structure IPINFO 'IP information
        Public dwAddr As Integer        ' IP address
        Public dwIndex As Integer       ' interface index
        Public dwMask As Integer        ' subnet mask
        Public dwBCastAddr As Integer   ' broadcast address
        Public dwReasmSize As Integer   ' assembly size
        Public unused1 As Short
        Public unused2 As Short
    End Structure
    Public Structure IP_Array
        Public mBuffer As MIB_IPADDRTABLE
        Public BufferLen As Integer
    End Structure
    Private Declare Function inet_addr Lib "WSOCK32.DLL" (ByVal s As String) As Integer
    Private Declare Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As Integer, ByVal SrcIP As Integer, ByRef pMacAddr As Integer, ByRef PhyAddrLen As Integer) As Integer
    ''' <summary>
    ''' The first byte of a caller buffer is passed ByRef, so the table is written from there on.
    ''' pdwSize carries the buffer size in and the needed size out.
    ''' </summary>
    Public Declare Function GetIpAddrTable Lib "Iphlpapi" (ByRef pIPAdrTable As Byte, ByRef pdwSize As Integer, ByVal Sort As Integer) As Integer
    Private Const MAX_IP As Short = 5S
    Private Const NO_ERROR As Short = 0S
    Private sMACcodes() As String
    Public VertX_List(256) As String

End Module
