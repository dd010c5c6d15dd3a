''' <summary>
''' The download progress meter of is2_global (DLMeter_Show/DLMeter_Val). It holds the caption,
''' visibility and bar value without a window, so that a service without a display can load
''' is2_global.
''' </summary>
Public Class d_download

    Public Class ProgressValue
        Public Value As Integer
    End Class

    Public Text As String = ""
    Public Visible As Boolean
    Public XP_ProgressBar1 As New ProgressValue

    Public Sub Show()
        Visible = True
    End Sub

    Public Sub Refresh()
    End Sub

End Class
