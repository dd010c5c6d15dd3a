Imports System.IO
Imports MySqlConnector
Imports VBTests.KeyStorage020
Imports Xunit

Namespace GalteLio014

    ''' <summary>POLL off and on through a command file, against the service that GalteLioFixture starts.</summary>
    Public Class PollStatusTests
        Implements IClassFixture(Of GalteLioFixture)
        Private ReadOnly f As GalteLioFixture

        Public Sub New(fixture As GalteLioFixture)
            f = fixture
        End Sub

        ''' <summary>
        ''' Returns the raw scalar without conversion. Callers test it with Equals, which needs both
        ''' the boxed type and the value to match the Integer they pass.
        ''' </summary>
        Friend Shared Function Status() As Object
            Using c As New MySqlConnection("Server=127.0.0.1;Database=IS2000;Uid=is2000;Pwd=is2000")
                c.Open()
                Using cmd As New MySqlCommand("select cstatus from controllers where address='1400.1'", c)
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Counts the dispatcher lines ending in " closed", one per link that was shut.
        ''' </summary>
        Private Function Closed() As Integer
            SyncLock f.Dispatch.Received
                Return f.Dispatch.Received.FindAll(Function(l) l.EndsWith(" closed")).Count
            End SyncLock
        End Function

        <Fact>
        Public Sub PollOffClosesTheLinksAndMarksTheRowOfflineAndPollOnBringsItBack()
            ' The fixture's service may still be linking up, so the test first waits for cstatus
            ' 1.
            Assert.True(GalteLioFixture.WaitFor(Function() Equals(Status(), 1), 15))
            File.WriteAllText(f.Commands & "off.cm0", "POLL 1 0" & vbCrLf)
            ' After POLL 1 0, both links (47241 and 47243) have to report closed as well as the
            ' row going to 0.
            Assert.True(GalteLioFixture.WaitFor(Function() Equals(Status(), 0) AndAlso Closed() = 2, 15))
            ' Heartbeats are counted before POLL 1 1. More than beats + 1 means at least two new
            ' ones arrived after relinking.
            Dim beats = f.Frames("heartbeat").Count
            File.WriteAllText(f.Commands & "on.cm0", "POLL 1 1" & vbCrLf)
            Assert.True(GalteLioFixture.WaitFor(Function() Equals(Status(), 1) AndAlso f.Frames("heartbeat").Count > beats + 1, 30))
            Dim calls = f.Frames("call").Count
            ' A call sent after relinking proves the controller accepts commands again.
            File.WriteAllText(f.Commands & "t.cm0", "1 1 5 0 1 1 3 1" & vbCrLf)
            Assert.True(GalteLioFixture.WaitFor(Function() f.Frames("call").Count = calls + 1, 15))
        End Sub
    End Class

    ''' <summary>The masks sent when POLL on links the controller of GalteLioFixture's service up again.</summary>
    Public Class PollMaskTests
        Implements IClassFixture(Of GalteLioFixture)
        Private ReadOnly f As GalteLioFixture

        Public Sub New(fixture As GalteLioFixture)
            f = fixture
        End Sub

        ' A global DOP mask whose rear-source value (hex 10, floor 5) is longer than its front-source value (hex 1, floor 1), sent
        ' when the controller links up again: 8 floors, floor 1 with the front-source bit 0x08 only, floor 5 with the rear-source bit 0x10.
        <Fact>
        Public Sub PollOnSendsAMaskWhoseValuesDifferInLengthFloorByFloor()
            KeyStorageServiceFixture.Sql("insert into veldadex_mask (controller_address,type,state,sf,sr,df,dr) values ('1400.1',0,1,'1','10','','')")
            Try
                Assert.True(GalteLioFixture.WaitFor(Function() Equals(PollStatusTests.Status(), 1), 15))
                File.WriteAllText(f.Commands & "off.cm0", "POLL 1 0" & vbCrLf)
                Assert.True(GalteLioFixture.WaitFor(Function() Equals(PollStatusTests.Status(), 0), 15))
                ' The cmd=1 frames are counted before relinking, so the mask sent on POLL on sits
                ' at index masks.
                Dim masks = f.Frames("eli").FindAll(Function(l) l.Contains(" cmd=1 ")).Count
                File.WriteAllText(f.Commands & "on.cm0", "POLL 1 1" & vbCrLf)
                Assert.True(GalteLioFixture.WaitFor(Function() f.Frames("eli").FindAll(Function(l) l.Contains(" cmd=1 ")).Count > masks, 30))
                ' The first four space-separated words of the frame line are skipped, and the rest
                ' are parsed as hex bytes. BitConverter reads them in the host's byte order.
                Dim b = f.Frames("eli").FindAll(Function(l) l.Contains(" cmd=1 "))(masks).Split(" "c).Skip(4).Select(Function(h) Convert.ToByte(h, 16)).ToArray()
                ' Offset 31 holds the floor count. The per-floor 4-byte values start at 33, so
                ' floor n sits at 33 + 4*(n-1): floor 1 at 33 and floor 5 at 49.
                Assert.Equal(8, BitConverter.ToUInt16(b, 31))
                Assert.Equal(&H8UI, BitConverter.ToUInt32(b, 33))
                Assert.Equal(&H10UI, BitConverter.ToUInt32(b, 33 + 4 * 4))
            Finally
                ' The mask row is removed even if an assertion fails, so later relinks of this
                ' controller send no mask from it.
                KeyStorageServiceFixture.Sql("delete from veldadex_mask where controller_address='1400.1'")
            End Try
        End Sub
    End Class
End Namespace
