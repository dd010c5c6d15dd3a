Option Strict Off
Option Explicit On

Partial Module DriverState
    ' DriverState.6/7 call the library's TSQL and Update_State unqualified (their Imports OS.IS2_Lib names a
    ' module field, not a type): both go to the driver's LibFunctions instance, SystemHelper.IS2_Lib.
    Public Function TSQL(ByVal SQL As String) As Object
        Return SystemHelper.IS2_Lib.TSQL(SQL)
    End Function

    Public Sub Update_State(ByVal evt As String, ByVal adr As String)
        SystemHelper.IS2_Lib.Update_State(evt, adr)
    End Sub
End Module
