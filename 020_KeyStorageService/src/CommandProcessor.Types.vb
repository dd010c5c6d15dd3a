' Declares the shared record types the command processor works with: per-controller state,
' database connection strings, driver link settings, Windows registry root keys, message framing
' strings and holiday schedule entries.
Partial Module CommandProcessor
    ''' <summary>
    ''' Every array field here starts as Nothing in a new structure value, so code must ReDim it
    ''' before indexing.
    ''' </summary>
    Public Structure Controller_Type
        Dim Alarm_Reported() As Boolean
        Dim Alarm_Time As Integer
        Dim IP As String
        Dim Info As String
        Dim Serial_Num As String
        Dim DateTime As String
        Dim Description As String
        Dim Status As Short
        Dim StatusTimer As Double
        Dim Counter As Short
        Dim ScpQueue As Integer
        Dim Model As String
        Dim Polly As Short
        Dim Doors As String
        Dim Inputs As String
        Dim Outputs As String
        Dim DoorState As Short
        Dim Assets As String
        Dim Asset_Count As Integer        'Total number of existing assets
        Dim Name() As String
        Dim CardID() As String
        Dim NameCMD() As String
        Dim CheckDate() As String
        Dim CardNumber As String
        Dim Lock_Status() As String
        Dim Num_Users As String
        Dim Firmware_Version As String
    End Structure

    Public Structure DatabaseConnections
        Dim Provider As String
        Dim StrCnn As String
        Dim Cnn_Access As String
        Dim Cnn_Hardware As String
        Dim Cnn_Alarms As String
        Dim Cnn_Events As String
    End Structure
    Public Structure Driver_Com
        Dim Connection_Type As Short '0:RS-232, 1:USB, 2:Ethernet
        Dim Password As String
        Dim baud_rate As String
    End Structure


    ''' <summary>
    ''' Each value is the bitwise Not of a positive constant, giving the high-bit registry root
    ''' handles: Not(&amp;H7FFFFFFF) is &amp;H80000000 (-2147483648 as Integer), and
    ''' Not(&amp;H7FFFFFFA) is &amp;H80000005.
    ''' </summary>
    Public Enum T_KeyClasses As Integer
        '32 bit ( 4 Bytes ) values Supported ONLY on Windows NT 4.0 and Windows 95 and above.
        'Win16 == 2 Byte values
        HKEY_CLASSES_ROOT = Not (&H7FFFFFFF)
        HKEY_CURRENT_USER = Not (&H7FFFFFFE)
        HKEY_LOCAL_MACHINE = Not (&H7FFFFFFD)
        HKEY_USERS = Not (&H7FFFFFFC)
        HKEY_CURRENT_CONFIG = Not (&H7FFFFFFA)
    End Enum

    ''' <summary>
    ''' Groups the framing strings that mark where a message starts and ends, plus its checksum.
    ''' </summary>
    Public Structure Uni_Comm
        Dim EndOfMessage As String
        Dim StartOfMessage As String
        Dim Checksum As String
    End Structure

    ''' <summary>
    ''' Start_Time and End_Time are unbounded arrays that stay Nothing until ReDim'd, so reading
    ''' them before allocation throws.
    ''' </summary>
    Public Structure Holidays_Type
        Dim HolidayType As Integer
        Dim year As Integer
        Dim month As Integer
        Dim day As Integer
        Dim duration As Integer
        Dim Start_Time() As Integer
        Dim End_Time() As Integer
        Dim sStart_Time() As Integer ' arreglo auxiliar utilizado para recibir nuevo calendario
        Dim sEnd_Time() As Integer ' arreglo auxiliar utilizado para recibir nuevo calendario
        Dim TimeSlot As Integer
    End Structure




End Module
