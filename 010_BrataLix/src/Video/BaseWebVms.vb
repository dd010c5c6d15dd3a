' Defines the operations every web video driver supplies: live and recorded player snippets,
' recorded intervals, PTZ moves and presets, the preset list and URL refresh, all keyed by camera
' address. It also holds the connection settings that subclasses read, such as credentials and the
' driver and controller ids.
Imports BrataLix.CrestronPro

Namespace Video

    MustInherit Class BaseWebVms

        Friend Sub New()

        End Sub

        Friend Sub New(controllerId As Integer)

        End Sub

        ''' <summary>
        ''' Together with ControllerId, forms the "DriverId.ControllerId" key under which Arcules
        ''' stores its token row.
        ''' </summary>
        Public Property DriverId As Integer
        Public Property ControllerId As Integer
        Public Property Username As String
        Public Property Password As String
        Public Property ServerAddress As String
        Public Property ServerPort As String

        Friend MustOverride Function GetLiveJson(cameraAddress As String) As String

        Friend MustOverride Function GetRecordedJson(cameraAddress As String, startTimeEpoc As Long, durationInSeconds As Integer) As String

        Friend MustOverride Function GetRecordedIntervals(cameraAddress As String, startTime As String, endtime As String) As String

        Friend MustOverride Sub PtzCommand(cameraAddress As String, direction As String)

        Friend MustOverride Sub PtzPreset(cameraAddress As String, preset As String)

        Friend MustOverride Function GetPresetList(cameraAddress As String) As String

        Friend MustOverride Function RefreshUrl(cameraAddress As String) As Object

    End Class

End Namespace
