''' <summary>
''' Settings, licence and shared state of the DMP service (the sibling services each hold such a
''' module OS).
''' </summary>
Module OS
    Structure Feature_Code
        ''' <summary>
        ''' Raw licence code until Reader_Adjust maps it to a door count.
        ''' </summary>
        Dim Doors As Short
    End Structure
    Public Features As Feature_Code
    Public serial_num As String

    Public IS2_Lib As New IS2000_Library.LibFunctions
    Public Time_Reset() As Boolean
    Public Elevator_Reset() As Boolean
    Public Macro_Done() As Boolean
    Public Data_Error As Boolean
    Public Data_Error_Time As String
    Public ComputerName As String
    Public Display_MCS As Boolean
    Public ReaderCount As Short

    ''' <summary>
    ''' Single quotes become backticks, so the result cannot close a quoted SQL literal.
    ''' </summary>
    Public Function Clean_Str(ByVal m As String) As String
        Return Replace(m, "'", "`")
    End Function

    ''' <summary>
    ''' Reads the driver's own settings file, RemotePath\Drivers\17000.ini.
    ''' </summary>
    Public Function Read_Config(ByVal mKey As String, ByVal mField As String) As String
        Return IS2_Lib.read_info(m_cnr.RemotePath & "\Drivers\" & m_cnr.Driver_Num & ".ini", mKey, mField)
    End Function

    ''' <summary>
    ''' The licence text is colon-separated: field 0 the serial number, field 1 the door code, used
    ''' only when there are at least eight fields. Without a licence Features.Doors stays 0.
    ''' </summary>
    Public Sub Verify_License()
        On Error Resume Next
        Dim s_dat As String = IS2_Lib.Read_RKSN()
        If s_dat = "" Or InStr(s_dat, ":") <= 0 Then Exit Sub
        Dim tString() As String = Split(s_dat, ":")
        serial_num = tString(0)
        If UBound(tString) > 6 Then
            Features.Doors = CShort(tString(1))
            Reader_Adjust()
            m_cnr.Add_List("Door License:  " & CStr(Features.Doors))
        End If
    End Sub

    ''' <summary>
    ''' Maps the licence code to a door count; codes from 1000 carry the count plus 1000.
    ''' </summary>
    Public Sub Reader_Adjust()
        Select Case Features.Doors
            Case 1 : Features.Doors = 16
            Case 2 : Features.Doors = 64
            Case 3 : Features.Doors = 128
            Case 4 : Features.Doors = 256
            Case 5 : Features.Doors = 512
            Case 6 : Features.Doors = 1024
            Case 7 : Features.Doors = 2048
            Case 108 : Features.Doors = 8
            Case 132 : Features.Doors = 32
            Case 1000 To 20000 : Features.Doors = Features.Doors - 1000
        End Select
    End Sub
End Module
