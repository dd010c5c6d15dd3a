Option Strict Off
Option Explicit On

Namespace Global.OS
    ''' <summary>
    ''' The name that DriverState.6/7 import (Imports OS.IS2_Lib) for the library's TSQL and Update_State:
    ''' both go to the driver's LibFunctions instance, SystemHelper.IS2_Lib.
    ''' </summary>
    Public Module IS2_Lib
        Public Function TSQL(ByVal SQL As String) As Object
            Return GenericVideoDriver.SystemHelper.IS2_Lib.TSQL(SQL)
        End Function

        Public Sub Update_State(ByVal evt As String, ByVal adr As String)
            GenericVideoDriver.SystemHelper.IS2_Lib.Update_State(evt, adr)
        End Sub
    End Module
End Namespace
