''' <summary>
''' Groups door deck IDs under a region and ACL number; the ID set starts empty and holds no
''' duplicates.
''' </summary>
Class DoorDeckAccessLevel
    Public Property Region As Integer
    Public Property AclID As Integer
    Public Property DoorDeckIds As HashSet(Of String) = New HashSet(Of String)
End Class
