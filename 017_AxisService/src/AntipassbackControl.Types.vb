' Declares the record types shared by the antipassback control module: holiday entries with
' time-slot arrays, message framing strings, database connection strings, driver link settings,
' one record of live state per controller, and the registry root keys. With Option Strict Off,
' implicit narrowing conversions and late binding are allowed throughout this file.
Option Strict Off
Option Explicit On
Imports ADODB


Partial Module AntipassbackControl
	
    ' Types des variables de structure
	Public Structure Holidays_Type
		Dim HolidayKind As Integer
		Dim year As Integer
		Dim month As Integer
		Dim day As Integer
		Dim duration As Integer
		''' <summary>
		''' Array fields in a structure start as Nothing in every new value, so these must be sized
		''' with ReDim before any element is read or written.
		''' </summary>
		Dim Start_Time() As Integer
		Dim End_Time() As Integer
		Dim sStart_Time() As Integer
		Dim sEnd_Time() As Integer
		Dim TimeSlot As Integer
	End Structure

	Public Structure Uni_Comm
		Dim EndOfMessage As String
		Dim StartOfMessage As String
        Dim Checksum As String
	End Structure

	Public Structure DatabaseLink
		Dim Provider As String
		Dim StrCnn As String
		Dim Cnn_Access As String
		Dim Cnn_Hardware As String
		Dim Cnn_Alarms As String
		Dim Cnn_Events As String
	End Structure

    Public Structure Driver_Com
        Dim Connection_Type As Short
        Dim Password As String
        Dim baud_rate As String
	End Structure

    ''' <summary>
    ''' Because this is a value type, copying a Controller_Type duplicates its scalar fields, but
    ''' its array fields keep pointing at the same arrays as the original.
    ''' </summary>
    Public Structure Controller_Type
        ' Board type codes of the binary I/O and wiegand boards (Return_Controller_Type); no controller row of this driver carries them.
        Const bi2_b16 As Short = -1
        Const bi216 As Short = -2
        Dim IpAddress As String
        Dim Access_Control As Boolean
        Dim Info As String
        Dim Serial_Num As String
        Dim DateTime As String
        Dim Description As String
        Dim Status As Short
        Dim StatusTimer As Double
        Dim Counter As Short
        Dim Axis_Queue As Integer
        Dim Model As String
        Dim Polly As Short
        Dim DoorSetup As Short
        Dim LockCount As Short
        Dim AuxInCount As Short
        Dim AuxOutCount As Short
        Dim Doors As String
        Dim Inputs As String
        Dim Outputs As String
        Dim Sensors As String
        Dim DoorVerify() As String
        Dim FMI_Date As String
        Dim AccessEvent As Short
        Dim FirstMan() As Short
        Dim FirstManOpenAlarm() As Boolean
        Dim FirstManOpenCheckTime() As Short
        Dim FirstManCloseAlarm() As Boolean
        Dim FirstManCloseCheckTime() As Short
        Dim DoorTime As String
        Dim VIPCount As Integer
        Dim Lock_Name() As String
        Dim Num_Users As String
        Dim oNum_Users As String
        Dim Firmware_Version As String
	End Structure
	
	Public Enum T_KeyClasses
		''' <summary>
		''' Handles are written as signed 32-bit values: -2147483648 is the bit pattern
		''' &amp;H80000000, and each following root counts up from it.
		''' </summary>
		HKEY_CLASSES_ROOT = -2147483648
		HKEY_CURRENT_USER = -2147483647
		HKEY_LOCAL_MACHINE = -2147483646
		HKEY_USERS = -2147483645
		HKEY_CURRENT_CONFIG = -2147483643
	End Enum
	
End Module
