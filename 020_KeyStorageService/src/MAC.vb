''' <summary>
''' Declares Win32 interop for reading the local IP address table and resolving hardware addresses,
''' with structures shaped like native address-table rows and external functions from Iphlpapi and
''' WSOCK32.
''' </summary>
Module MAC
	
	Public Structure IPINFO
		Dim dwAddr As Integer
		Dim dwIndex As Integer
		Dim dwMask As Integer
		Dim dwBCastAddr As Integer
		Dim dwReasmSize As Integer
		Dim unused1 As Short
		Dim unused2 As Short
	End Structure
	Public Structure MIB_IPADDRTABLE
		Dim dEntrys As Integer
		Dim mIPInfo() As IPINFO
		Public Sub Initialize()
			' ReDim with upper bound 5 gives six entries, indices 0 to 5; call this before
			' indexing mIPInfo, which is Nothing until then.
			ReDim mIPInfo(5)
		End Sub
	End Structure
	Private Const MAX_IP As Short = 5
	Private Const NO_ERROR As Short = 0
	Public Declare Function GetIpAddrTable Lib "Iphlpapi" (ByRef pIPAdrTable As Byte, ByRef pdwSize As Integer, ByVal Sort As Integer) As Integer
	Public Structure IP_Array
		Dim mBuffer As MIB_IPADDRTABLE
		Dim BufferLen As Integer
	End Structure
	Private Declare Function inet_addr Lib "WSOCK32.DLL" (ByVal s As String) As Integer
	Dim sMACcodes() As String
	Private Declare Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As Integer, ByVal SrcIP As Integer, ByRef pMacAddr As Integer, ByRef PhyAddrLen As Integer) As Integer
	Public VertX_List(256) As String
End Module
