Imports System.IO
Imports System.Net
Imports IS2000Common

''' <summary>
''' Reader LED modes of ChangeLedColor: the colours of the reader LED and the patterns of its red and
''' yellow lamps (the service uses both sets).
''' </summary>
Public Enum ZKLedMode
    Off = 0
    Red
    Green
    Yellow
    Blue
    White
    RedFlash
    GreenFlash
    Solid
    Fast1HzFlash
    Slow1Third
    Slow1HzFlash
    Slow2HzFlash
    SolidSwitched
    FeedBack
End Enum

''' <summary>
''' The "middleware": panels push their real-time lines over HTTP to TalvetorPort and fetch the
''' commands queued for them. A POST to /push?SN=(serial) carries event lines in the real-time log
''' format ("time,pin,card,door,event,inout,verify" or "x,door,state text"), one a line; each is raised
''' as a result of an ISMessage for the controller that was added with that serial number.
''' A GET of /cmd?SN=(serial) answers the queued commands for the panel, one a line, and clears them.
''' </summary>
Public Class ZKManager
    Public Shared ReadOnly Property Instance As New ZKManager()

    Public Property TalvetorPort As Integer = 8089
    Public Event EventAvailable(ByVal sender As Object, ByVal e As ISMessageArgs)

    Private ReadOnly _bySN As New Dictionary(Of String, UInteger)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _commands As New Dictionary(Of UInteger, List(Of String))
    Private _listener As HttpListener

    Public Sub Start()
        If _listener IsNot Nothing Then Exit Sub
        _listener = New HttpListener()
        _listener.Prefixes.Add("http://*:" & TalvetorPort & "/")
        _listener.Start()
        _listener.BeginGetContext(AddressOf OnRequest, Nothing)
    End Sub

    Public Sub AddController(ByVal ip As String, ByVal port As Integer, ByVal id As UInteger, ByVal sn As String)
        SyncLock _bySN
            _bySN(sn & "") = id
            If Not _commands.ContainsKey(id) Then _commands(id) = New List(Of String)
        End SyncLock
    End Sub

    Public Sub GetDoorStatus(ByVal id As UInteger, ByVal door As Integer)
        Queue(id, "GET DOOR " & door)
    End Sub

    Public Sub GetContactStatus(ByVal id As UInteger, ByVal door As Integer)
        Queue(id, "GET CONTACT " & door)
    End Sub

    Public Sub GetInputStatus(ByVal id As UInteger, ByVal input As Integer)
        Queue(id, "GET INPUT " & input)
    End Sub

    Public Sub ChangeLedColor(ByVal id As UInteger, ByVal door As Integer, ByVal mode1 As ZKLedMode, ByVal mode2 As ZKLedMode)
        Queue(id, "LED " & door & " " & mode1.ToString() & " " & mode2.ToString())
    End Sub

    Private Sub Queue(ByVal id As UInteger, ByVal cmd As String)
        SyncLock _bySN
            If _commands.ContainsKey(id) Then _commands(id).Add(cmd)
        End SyncLock
    End Sub

    Private Sub OnRequest(ByVal ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = _listener.EndGetContext(ar)
        Catch
            Exit Sub
        End Try
        _listener.BeginGetContext(AddressOf OnRequest, Nothing)
        Dim answer As String = ""
        Dim id As UInteger
        Dim known As Boolean
        SyncLock _bySN
            known = _bySN.TryGetValue(ctx.Request.QueryString("SN") & "", id)
        End SyncLock
        If Not known Then
            ctx.Response.StatusCode = 404
        ElseIf ctx.Request.Url.AbsolutePath.ToLower() = "/cmd" Then
            SyncLock _bySN
                answer = String.Join(vbCrLf, _commands(id))
                _commands(id).Clear()
            End SyncLock
        Else
            Dim body As String
            Using r As New StreamReader(ctx.Request.InputStream)
                body = r.ReadToEnd()
            End Using
            Dim msg As New ISMessage()
            msg.ControllerID = id
            msg.IPAddress = ctx.Request.RemoteEndPoint.Address.ToString()
            Dim n As Integer = 0
            For Each line As String In body.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                msg.results(CStr(n)) = line
                n += 1
            Next
            If n > 0 Then RaiseEvent EventAvailable(Me, New ISMessageArgs With {.message = msg})
            answer = "OK"
        End If
        Dim b As Byte() = Text.Encoding.ASCII.GetBytes(answer)
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub
End Class
