Imports Xunit

Namespace KeyStorage020

    ''' <summary>Card formats as a controller_commands row, against the service that KeyStorageServiceFixture starts.</summary>
    Public Class CardFormatRowTests
        Implements IClassFixture(Of KeyStorageServiceFixture)

        Private ReadOnly f As KeyStorageServiceFixture

        Public Sub New(fixture As KeyStorageServiceFixture)
            f = fixture
        End Sub

        <Fact>
        Public Sub CardFormatRowReachesTheCabinet()
            Assert.True(KeyStorageServiceFixture.WaitFor(Function() KeyStorageServiceFixture.Scalar("select cstatus from controllers where address='920.1'") = "1", 10))
            KeyStorageServiceFixture.Sql("insert into controller_commands (address,cmd) values ('920.1','1102 0 1 0 0 0 0 0 34 1 0 1 33 8 1 24 9')")
            Assert.True(KeyStorageServiceFixture.WaitFor(Function()
                                                             SyncLock f.Cabinet.Received
                                                                 Return f.Cabinet.Received.Contains("<panel type=set name=c_id>10-33</panel>")
                                                             End SyncLock
                                                         End Function, 20))
        End Sub
    End Class

End Namespace
