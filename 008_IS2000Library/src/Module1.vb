Module Module1

    ''' <summary>Reads a value of the profile file (admin.prx), stored encrypted under the given pass phrase.</summary>
    Public Function xcd_Show(ByVal txt As String, ByVal key As String) As String
        Return Encrpytion.iDecrypt(txt, key)
    End Function

End Module
