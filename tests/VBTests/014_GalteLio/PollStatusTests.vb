Imports System.IO
Imports MySqlConnector
Imports Xunit

Namespace GalteLio014

    ''' <summary>POLL off and on through a command file, against the service that GalteLioFixture starts.</summary>
    Public Class PollStatusTests
        Implements IClassFixture(Of GalteLioFixture)
        Private ReadOnly f As GalteLioFixture

        Public Sub New(fixture As GalteLioFixture)
            f = fixture
        End Sub

        Private Shared Function Status() As Object
            Using c As New MySqlConnection("Server=127.0.0.1;Database=IS2000;Uid=is2000;Pwd=is2000")
                c.Open()
                Using cmd As New MySqlCommand("select cstatus from controllers where address='1400.1'", c)
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        End Function

        Private Function Closed() As Integer
            SyncLock f.Dispatch.Received
                Return f.Dispatch.Received.FindAll(Function(l) l.EndsWith(" closed")).Count
            End SyncLock
        End Function

        <Fact>
        Public Sub PollOffClosesTheLinksAndMarksTheRowOfflineAndPollOnBringsItBack()
            Assert.True(GalteLioFixture.WaitFor(Function() Equals(Status(), 1), 15))
            File.WriteAllText(f.Commands & "off.cm0", "POLL 1 0" & vbCrLf)
            Assert.True(GalteLioFixture.WaitFor(Function() Equals(Status(), 0) AndAlso Closed() = 2, 15))
            Dim beats = f.Frames("heartbeat").Count
            File.WriteAllText(f.Commands & "on.cm0", "POLL 1 1" & vbCrLf)
            Assert.True(GalteLioFixture.WaitFor(Function() Equals(Status(), 1) AndAlso f.Frames("heartbeat").Count > beats + 1, 30))
            Dim calls = f.Frames("call").Count
            File.WriteAllText(f.Commands & "t.cm0", "1 1 5 0 1 1 3 1" & vbCrLf)
            Assert.True(GalteLioFixture.WaitFor(Function() f.Frames("call").Count = calls + 1, 15))
        End Sub
    End Class
End Namespace
