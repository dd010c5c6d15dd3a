' Declares the native entry points of a device communication library as shared .NET methods.
' Connect returns a handle that the device calls take as their first argument, and Disconnect
' releases it. Calls that fill data take a Byte by reference plus a size: callers pass the first
' element of a byte array, so the native code writes into that array. The remaining calls pass
' table names, filters and options as strings.
Imports System.Runtime.InteropServices

Public Class ZK
    ''' <summary>
    ''' Takes no buffer; it returns an Integer whose meaning is defined by the library.
    ''' </summary>
    <DllImport("plcommpro.dll")>
    Public Shared Function GetDeviceDataCount(ByVal h As IntPtr, ByVal tablename As String, ByVal filter As String, ByVal options As String) As Integer
    End Function

    <DllImport("plcommpro.dll")>
    Public Shared Function SetDeviceData(ByVal h As IntPtr, ByVal tablename As String, ByVal data As String, ByVal options As String) As Integer
    End Function

    <DllImport("plcommpro.dll")>
    Public Shared Function GetRTLog(ByVal h As IntPtr, ByRef buffer As Byte, ByVal buffersize As Integer) As Integer
    End Function

    <DllImport("plcommpro.dll")>
    Public Shared Function ModifyIPAddress(ByVal commtype As String, ByVal address As String, ByVal buffer As String) As Integer
    End Function

    <DllImport("plcommpro.dll")>
    Public Shared Function DeleteDeviceData(ByVal h As IntPtr, ByVal tablename As String, ByVal data As String, ByVal options As String) As Integer
    End Function

    <DllImport("plcommpro.dll")>
    Public Shared Function Connect(ByVal Parameters As String) As IntPtr
    End Function

    <DllImport("plcommpro.dll")>
    Public Shared Sub Disconnect(ByVal h As IntPtr)
    End Sub

    <DllImport("plcommpro.dll")>
    Public Shared Function SetDeviceFileData(ByVal h As IntPtr, ByVal filename As String, ByRef buffer As Byte, ByVal buffersize As Integer, ByVal options As String) As Integer
    End Function

    <DllImport("plcommpro.dll")>
    Public Shared Function GetDeviceData(ByVal h As IntPtr, ByRef Buffer As Byte, ByVal BufferSize As Integer, ByVal TableName As String, ByVal FieldNames As String, ByVal Filter As String, ByVal Options As String) As Integer
    End Function

    <DllImport("plcommpro.dll")>
    Public Shared Function GetDeviceParam(ByVal h As IntPtr, ByRef Buffer As Byte, ByVal BufferSize As Integer, ByVal Items As String) As Integer
    End Function

    <DllImport("plcommpro.dll")>
    Public Shared Function PullLastError() As Integer
    End Function


    <DllImport("plcommpro.dll")>
    Public Shared Function SetDeviceParam(ByVal h As IntPtr, ByVal ItemAndValues As String) As Integer
    End Function

    ''' <summary>
    ''' Unlike the other buffer calls, this one passes no buffer size.
    ''' </summary>
    <DllImport("plcommpro.dll")>
    Public Shared Function SearchDevice(ByVal commtype As String, ByVal address As String, ByRef buffer As Byte) As Integer
    End Function

    <DllImport("plcommpro.dll")>
    Public Shared Function ControlDevice(ByVal h As IntPtr, ByVal OperationID As Integer, ByVal Param1 As Integer, ByVal Param2 As Integer, ByVal Param3 As Long, ByVal Options As String) As Integer
    End Function

End Class
