Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' Test peer for 010_BrataLix on 127.0.0.1: answers HTTP and HTTPS (self-signed certificate) on one port through
''' a handler. Requests are kept in Seen.
''' </summary>
Public Class Peer010
    Implements IDisposable
    Private Const CertPfx As String = "MIIGAQIBAzCCBccGCSqGSIb3DQEHAaCCBbgEggW0MIIFsDCCAq8GCSqGSIb3DQEHBqCCAqAwggKcAgEAMIIClQYJKoZIhvcNAQcBMBwGCiqGSIb3DQEMAQYwDgQInusUexZiX7kCAggAgIICaMT8ouR4RquA0oschA40MgO5+F0pKa1UyY4ETv0WKrcHKxReiOJNT+OLvh+mzN8+bLjDEpvtJFqF0FLgcZ2BSp5rrKRPgRGvL1+8u9utqjVqN0EMrZth7K3Rc8BuaZ3uHKTdaJd364DDKDhMKd3VAYdbu+IbFkELfdJjEQz2fQ2AJbks71Mh+W6zriHz7mddg1azKu3bod/WCnWIPMgXRvcCbyMTYGf0dBAhkOPLdRmMZLpVfICQDu01/09e5ceFbKbW5aX/elzvAE2HDMWEQjV7zQUah9xW9BYIr33BFfPK9Z5vquLliwp3qOIGQ3DH2dOhFl2WdJvxPaiFwjoG5/Pw16C9/Xg0KBJzX2HL0kHqJPpV4DVUUpky2nPjxVOuHiQVV7mTP43eOwhe5T8hbLA8fj1rKTNRX6Wm428quO2j7UjsJxUgAeY+k5A3R0DRuE6H0ySamWHxaeyNBtSleeWOWNB1DBYJfgxpyuW5OJvmKTRomsg3anO70RQMJUdgMqahLVqkCCyk83qXugUMcUnGtwfmUUcZc4tcleoVS6K8XHbzCtACNpYjHaznd2YB+NXumNleaMcwfoUhWxh4OS2Ouym9iQD6N+HFWR6gOeYVPF37cYu5++KjB7p1rYt6RroOHaOxHIoYl6dH+SpTeJcozLkFN+9I0KF37RE5vWJQaOp3hTMw9g9BPjZyLsBLU1YMtrgCPNlTOOq1XJuASwBMKXg4ryTGdqkUiaEWgan9j0dFxvaGFrrajxSzJHzkVgAzlfeFfm7wA3L3IbwZ8owuGarvynkhX+HrFA1jKmCn74XHvh32gUEwggL5BgkqhkiG9w0BBwGgggLqBIIC5jCCAuIwggLeBgsqhkiG9w0BDAoBAqCCAqYwggKiMBwGCiqGSIb3DQEMAQMwDgQIHgXj9NNRE1ACAggABIICgF4ix3S4NHGuxp7tQsEXo5bL7R8W2jO7p50NygxCxeBmtiJycSru1G0zyVLhHgg6jn2w8Q5maL4gn+ZWRtgqetAPnqwa8kdya9BkR7VXZNni1rNqFPVdCaOJzZTAMh44KcTeIv/U7B9GPwI+zcxxwZSpKo29hQVkSt8htLWfkqzegP3TBwmZNCScpRqpGQ8iorHqwnSXmjM51q+kM3oIU5LTovYmygN3ryp61niV+S3oHepdgRvhTQvJKWBpgJvFI3Y6eTXjdJ3G8DcLEAaRVbpr9P8Ci+ABeRMfoN4zxQ9JmnfacWA5tRvi8fGVL3UOZ9e4MQM5AjuMd53qbJ0edzELFryJYxt3erypkPpEXAbkDKDaF1+NvIRrPBAToZJy/470ttYBTXxfaD5vF7FeGjnEGofwpcvnQCL7JsRJmxlXqsCQnyuMvutJL/jnpkiu2zuRSnXc1t+YT/qNe822aAI3+cto4SW/0S4M3LF8ZmXS6frHIp6vEvhxzvIBmS8AyKgAKXA+VmaT/6TNDq3N0dJ0ap1ux6oHPt62zNUwqu8XGnnyDEwKG1q0kY/cmymOHJIc5VrOl1NDsFBdNVlo9FB0Uw7IKJUEbCugUqUmFqy3qfgxBOmyPRz3JZuoAIKsKiK4qXcUSUROSqXkXocWr/nUqWJKA8Apa3lmcm5If3q6oqN3Eg93HfEtear5D66+kOkPipHsn4FZQyOAmirNJ6jnxAfI+zdugrLLT6myRRvSAnDK811htDzpFijHoprnBXK7WYXPGUU/czyPDqBKDiwHxBYAsRVTbUiQ+pNmB/DvAG0v+tjgG9gmr1opceXS/Y8CSZy6WnNosPwu6kbvVQQxJTAjBgkqhkiG9w0BCRUxFgQUbiXLVGD3bhptvPP/pwL5aPdFa3IwMTAhMAkGBSsOAwIaBQAEFBC5tc+uT5b8Cq/BmeWoNjqiLFCHBAg3Mn8M0wdQKQICCAA="
    Private listener As TcpListener
    Public Port As Integer
    Private probeTls As Boolean
    Public ReadOnly Seen As New BlockingCollection(Of String)

    Public Sub New(port As Integer, handler As Func(Of String, String, Tuple(Of Integer, String)))
        probeTls = True
        Start(port, Sub(s As Stream) Http(s, handler))
    End Sub

    Private Sub Start(port As Integer, serve As Action(Of Stream))
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Me.Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Threading.Thread(
            Sub()
                Try
                    While True
                        Dim client = listener.AcceptTcpClient()
                        Threading.ThreadPool.QueueUserWorkItem(Sub() Serve1(client, serve))
                    End While
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve1(client As TcpClient, serve As Action(Of Stream))
        Try
            Using client
                Dim first(0) As Byte
                If probeTls Then client.Client.Receive(first, SocketFlags.Peek)
                Dim s As Stream = client.GetStream()
                If first(0) = &H16 Then
                    Dim ssl As New SslStream(s)
                    ssl.AuthenticateAsServer(New X509Certificate2(Convert.FromBase64String(CertPfx), "x"))
                    s = ssl
                End If
                serve(s)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function ReadLine(s As Stream) As String
        Dim sb As New StringBuilder
        Do
            Dim b = s.ReadByte()
            If b < 0 OrElse b = 10 Then Return sb.ToString().TrimEnd(ChrW(13))
            sb.Append(ChrW(b))
        Loop
    End Function

    ''' <summary>One request a connection: handler(method and path, body) gives status and JSON body.</summary>
    Private Sub Http(s As Stream, handler As Func(Of String, String, Tuple(Of Integer, String)))
        Dim request = ReadLine(s), length = 0, headers As New StringBuilder
        Do
            Dim h = ReadLine(s)
            If h = "" Then Exit Do
            headers.AppendLine(h)
            If h.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(h.Substring(15))
        Loop
        Dim body(length - 1) As Byte, read = 0
        While read < length
            read += s.Read(body, read, length - read)
        End While
        Dim req = String.Join(" ", request.Split(" "c).Take(2))
        Dim answer = handler(req, Encoding.UTF8.GetString(body))
        Seen.Add(req & vbLf & headers.ToString() & Encoding.UTF8.GetString(body))
        Dim data = Encoding.UTF8.GetBytes(answer.Item2)
        Dim head = Encoding.ASCII.GetBytes($"HTTP/1.1 {answer.Item1} X{vbCrLf}Content-Type: application/json{vbCrLf}Content-Length: {data.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}")
        s.Write(head, 0, head.Length)
        s.Write(data, 0, data.Length)
        s.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
