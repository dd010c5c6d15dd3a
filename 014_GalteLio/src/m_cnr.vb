Option Explicit On
Imports Microsoft.VisualBasic.Strings
Partial Module m_cnr

    ''' <summary>
    ''' Queue(Of T) is not thread-safe by itself, so sharing it between threads needs a lock such as
    ''' _eventLock.
    ''' </summary>
    Private ReadOnly _eventQueue As New Queue(Of IS2000Common.ISMessage)
    Private ReadOnly _eventLock As New Object
    Private _eventProcessing As Boolean = False
    Private Const TIMER_START_DELAY As Integer = 1000
    Private Const EVENT_CHECK_INTERVAL As Integer = 50
    Private _eventTimer As Threading.Timer
    Private _tcb As Threading.TimerCallback
#Region "m_cnr Variables"
    Public Driver_ID As Integer ' Driver Node Address
    Public Const Driver_Num As Integer = 21000 ' Driver Number

    Public Driver_Name As String 'Driver name
    Public Const Max_CNRs As Short = 255 ' Maximum number of CNR controllers supported

    Public Const MAX_ACR_PER_WAP As Short = 2
    Public Const MAX_Inputs_PER_WAP As Short = 16
    Public Const MAX_Outputs_PER_WAP As Short = 16

    Public errName As String ' Current driver name including version #
    Public Shutdown_Flag As Boolean ' TRUE - driver shutting down
    Public RemotePath As String ' Path to SG live data directory
    Public Process_Flag As Boolean ' FALSE - Master, TRUE - Dual

    ''' <summary>
    ''' Byte holds 0 to 255, and assigning a larger value throws OverflowException.
    ''' </summary>
    Public Badge_Length As Byte 'Derived from HKEY Local Machine
    Public Reissue_Length As Byte 'Derived from HKEY Local Machine
    Public IP_Address As String 'Derived from HKEY Local Machine
    Public Controller_Description As Integer 'Derived from HKEY Local Machine
    Public ZULU_Time As Integer
    ' Copy from Alarm Monitor so security coding works
    Public Write_Out As Boolean ' TRUE - Write status buffers out
    Public gbl_errnum As Integer  ' Global error number
    ''' <summary>
    ''' These arrays are Nothing until ReDim sizes them, so indexing them earlier throws.
    ''' </summary>
    Public Controller() As Controller_Type
    Public Write_Status() As Short
    Public dlindex As Integer ' Card dll version index number
    Public dll_ver As String ' Card downloader dll version number + node #
    Public checknum() As Short  ' Checksum point - poll count
    Public ava_ram() As String  ' Available ram on host computer
    Public tot_ram() As String  ' Total ram on host computer
    Public hw_ver() As String  ' Host hardware version
    Public sw_ver() As String  ' Host software version
    Public TimeY() As String  ' Yesterday's date/time stamp
    Public TimeL() As String  ' Today's date/time stamp
    Public LastCardy() As Short  ' Last operational mode after a reset (used in SmartILC cards)
    Public cardy() As String  ' String holding the comport addresses and baud rates
    Public Bio1Cardy() As String  ' String holding the bio1 data information
    Public Bio2Cardy() As String  ' String holding the bio2 data information
    Public DB_CNX As DB_Con
    Public DB_Access As ADODB.Connection
    Public DB_Hardware As ADODB.Connection
    Public Start As Boolean
    Public FileRead As Boolean
#Region "Timer Variables"
    Public GMT As Double 'Time adjusted to zulu
    ''' <summary>
    ''' Declared Unicode with the W entry point, so strings go across as UTF-16. lpReturnedString
    ''' must already hold at least nSize characters, because the API writes into that buffer. The
    ''' result is the count of characters copied, not counting the terminating null, so callers keep
    ''' only that many.
    ''' </summary>
    Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Returns zero on failure and nonzero on success. A Nothing key deletes the whole section, and
    ''' a Nothing value deletes the key.
    ''' </summary>
    Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
#End Region
#Region "CNR_EnableManualReset Flags"
    Public C1 As String 'Determines by the controller address if this variable
    'equals the controller number the number will be set to q
    Public C2 As String 'if the values are less then 10 or less then 1
#End Region
    Public Const Max_Log_File_Size As Integer = 50000 ' Maximum log file size
    Public logfilesize As Double ' Maximum log file bytes
    Public PID As Single
    Public Const Action_Max As Short = 1000 'Max number of actions
    Public Const Trigger_Max As Short = 1000

    Public Padr As String
    Public Pdat As String
    Public Debug_Mode As Short

#Region "CNR_SetReaderInformation"
    Public Max_Events As Double '  maximum number of events allowed

    ' This array holds the top value for security related regions
    ' which are valid (from UI conventions) in Configs;
    ' these equate to elevator regions, reader regions, input regions, output regions,
    ' HID regions, etc.  The actual Max_Regions value for ACUs can vary
    ' depending on ACU model, which has different limits defined in the 
    ' variable ACU_Region_Max in m_Globals. That code has to compensate
    ' downward to meet the Action/Trigger limitations (and to stay in the legacy
    ' coding parameteres), while we permit any security regions value to be used
    ' in the Config without comment from the UI.
    '

    Public Max_Regions As Short
    Public RegDesc() As String


    Public Max_Access_Levels As Short ' Maximum number of access levels
    Public Issue_Code As Short ' Issue code byte
    Public UK_Date As Short ' UK date flag - False(1,8,89) vs True(19,8,89)
    Public APB_Location As Short ' Starting location card data for APB
    Public Activation_Date As Short ' Activation date information is stored
    Public Deactivation_Date As Short ' Deactivation date information is stored
    Public Vacation_Date As Short ' Vacation date information is stored
    Public Upgrade_Date As Short ' Upgrade date information is stored
    ''' <summary>
    ''' Stored as Short, so assigning True gives -1. A test against True matches only -1, never 1.
    ''' </summary>
    Public SQL_Server As Short ' TRUE - running SQL_Server, FALSE - local access
    ''' <summary>
    ''' As Integer, True is stored as -1 and a test against True matches only -1.
    ''' </summary>
    Public SQL_AppRole As Integer 'SQL application role flag - TRUE - use current app name and password
    'FALSE - use SQL account username and password
    Public DB_AppName As String ' database application name
    Public DB_AppPassword As String ' database application password
    Public Trigger_Code_Entries As Short ' Trigger code byte
    Public Use_Limit As Short ' Card use limit byte
    Public APB_Save_Time As Short ' Save global APB time record byte
    Public Precision_Access As Short ' Precision access byte
    Public Asset_Group As Short


#End Region
    Public LocalPath As String ' Path to SQL server file location
    Public SitePath As String ' Path to sg driver file location
    Public DB_UserName As String ' database user name
    Public DB_Password As String ' database password
    Public DB_Timeout As Integer ' database timeout value



    Public TimerCount As Short 'counter for timer flag
    Public TimerEventCount As Short 'counter for timer flag



    Public StandAlone_Mode As Integer 'Derived from HKEY Local Machine
    Public TCP_IP As String 'Derived from HKEY Local Machine
    Public TCP_Port As Short
    Public PollDriver() As Short
    ''' <summary>
    ''' Untyped, so without Option Strict it becomes Integer. This is &amp;H80000002 read as signed
    ''' 32-bit: 2147483650 - 4294967296 = -2147483646.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE = -2147483646
#End Region
    ''' <summary>
    ''' As Short, True is stored as -1, and a stored 1 does not equal True.
    ''' </summary>
    Public ca As Short  ' Poll status flag - TRUE - CI Valid Data
    ' FALSE - No Valid Data
    ' Utag_Counter prevents more than one utag function being run in paralleal
    Public Utag_Counter As Integer = 0

    Public RMS_Counter As Integer = 0
    Public Exec_Flag As Boolean = False
    ''' <summary>
    ''' VB bounds are upper indices, so this is 257 x 34 flags. The first index runs from 0 to 256,
    ''' which covers Max_CNRs (255).
    ''' </summary>
    Public Lock_Info_Flag(256, 33) As Boolean
    ''' <summary>
    ''' Also sized by upper bound: 257 x 100 entries.
    ''' </summary>
    Public timeschedule_scrn(256, 99) As Short
    Public Global_Count As Short = 0
    '***********ACL Constants Begin Here
    Public ACL_CARD_MAX As Short ' Compatibility flag for the next generation
End Module
