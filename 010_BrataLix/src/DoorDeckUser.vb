''' <summary>
''' Holds a user's ID, email and public key, which all start as empty strings, and compares users by
''' value. Two users are equal only when all three strings match exactly, case included. Non-user
''' objects compare unequal. The hash uses the same three fields, so equal users hash alike.
''' </summary>
Public Class DoorDeckUser
    Implements IEquatable(Of DoorDeckUser)

    Public Property UserID() As String = String.Empty
    Public Property Email() As String = String.Empty
    Public Property PublicKey() As String = String.Empty

    Public Overloads Function Equals(ByVal other As DoorDeckUser) As Boolean Implements IEquatable(Of DoorDeckUser).Equals
        Return other IsNot Nothing AndAlso
               String.Equals(UserID, other.UserID) AndAlso
               String.Equals(Email, other.Email) AndAlso
               String.Equals(PublicKey, other.PublicKey)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Equals(TryCast(obj, DoorDeckUser))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return (UserID, Email, PublicKey).GetHashCode()
    End Function
End Class
