Module MAC
    '# --------------------------------------------- #
    '# Description: MAC.bas
    '# --------------------------------------------- #

    '# --------------------------------------------- #
    '# MAC SYSTEM CONSTANTS
    '# --------------------------------------------- #
    Private Const MAX_IP As Short = 5
    '  Error Codes
    Private Const NO_ERROR As Short = 0

    'Module Level Collection Variables
    Private sMACcodes() As String 'MAC List for Maintenence Terminals ONLY

    ''' <summary>
    ''' Matches the GetIpAddrTable layout, which is an entry count followed by the entries.
    ''' </summary>
    Structure MIB_IPADDRTABLE
        Dim dEntrys As Integer  ' number of entries in the table
        Dim mIPInfo() As IPINFO 'array of IP address entries

        ''' <summary>
        ''' Must be called before use, because a new structure has no entry array. ReDim to MAX_IP
        ''' gives six entries, 0 to 5.
        ''' </summary>
        Sub Initialize()
            ReDim mIPInfo(MAX_IP)
        End Sub
    End Structure

    Structure IP_Array
        Dim mBuffer As MIB_IPADDRTABLE
        Dim BufferLen As Integer
    End Structure

    ''' <summary>
    ''' Each entry is five Integers and two Shorts, 24 bytes in all.
    ''' </summary>
    Structure IPINFO        ' Defines IP address info structure
        Dim dwAddr As Integer   ' IP address
        Dim dwIndex As Integer  ' interface index
        Dim dwMask As Integer   ' subnet mask
        Dim dwBCastAddr As Integer  ' broadcast address
        Dim dwReasmSize As Integer  ' assembly size
        Dim unused1 As Short    ' not currently used
        Dim unused2 As Short    ' not currently used
    End Structure

'# --------------------------------------------- #
'# MAC DLL IMPORTATIONS
'# --------------------------------------------- #


' Declare for IPAddress manipulation in the Utility
    Private Declare Ansi Function inet_addr Lib "WSOCK32.DLL" (ByVal s As String) As Integer


    ' Declare for MAC address function in Utilities
    Private Declare Ansi Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As Integer, ByVal SrcIP As Integer, ByRef pMacAddr As Integer, ByRef PhyAddrLen As Integer) As Integer
    ' Get MIB Table function in Utilities
    Public Declare Ansi Function GetIpAddrTable Lib "Iphlpapi" (ByRef pIPAdrTable As Byte, ByRef pdwSize As Integer, ByVal Sort As Integer) As Integer

'# --------------------------------------------- #
'# MAC MODULE LEVEL TYPES AND VARIABLES
'# --------------------------------------------- #
    Public VertX_List(256) As String

End Module
