''' <summary>
''' Holds a lock's name and its string ID, both Nothing until assigned.
''' </summary>
Public Class DoorDeckLock
    Public Property Name() As String
    Public Property LockID() As String
End Class
