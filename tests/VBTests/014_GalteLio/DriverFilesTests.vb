Imports System.IO
Imports VBTests.KeyStorage020
Imports Xunit

Namespace GalteLio014

    ''' <summary>What the service that GalteLioFixture starts leaves for the rest of the system: event texts from english.res (put into IS2000_HOME by db/setup.sh) and its controller status file.</summary>
    Public Class DriverFilesTests
        Implements IClassFixture(Of GalteLioFixture)
        Private ReadOnly f As GalteLioFixture
        Private ReadOnly L As New IS2000_Library.LibFunctions()

        Public Sub New(fixture As GalteLioFixture)
            f = fixture
            L.init()
        End Sub

        ' RO001 reads resource 25001 for the events row and for the 326 line to the driver of the reader's event source (1401).
        <Fact>
        Public Sub AccessEventCarriesItsTextIntoTheEventRowAndTheEventSourceCommand()
            Dim remote = L.RemotePath.Replace("\", "/")
            KeyStorageServiceFixture.Sql("insert into devices (address, event_source) values ('1400.1.0.R1', '1401.1.0.R1')")
            Directory.CreateDirectory(remote & "/Drivers/1401/Commands")
            Try
                Dim t0 = DateTime.Now.AddSeconds(-1)
                File.WriteAllText(f.Commands & "../Events/t.evt", "[OS]" & vbCrLf & "0=0" & vbCrLf & "1=1400.1.0.R1" & vbCrLf & "2=RO001" & vbCrLf & "4=103" & vbCrLf)
                Assert.True(GalteLioFixture.WaitFor(Function() Directory.GetFiles(remote & "/Drivers/1401/Commands").Any(
                    Function(c) File.ReadAllText(c).StartsWith("326 1 0 2 5 1 5 0 0 ""Access Granted  ")), 20))
                Assert.True(GalteLioFixture.WaitFor(Function() Directory.GetFiles(remote & "/Events", "1400_*.evn").Any(
                    Function(e) File.GetLastWriteTime(e) > t0 AndAlso CStr(L.xKeyShow(File.ReadAllText(e), "IMY")).Contains("'RO001','Access Granted'")), 20))
            Finally
                KeyStorageServiceFixture.Sql("delete from devices where address='1400.1.0.R1'")
                Directory.Delete(remote & "/Drivers/1401", True)
            End Try
        End Sub

        <Fact>
        Public Sub StatusFileThatTheDriverWritesIsReadBack()
            Assert.True(GalteLioFixture.WaitFor(Function() L.Read_IN_CNR_File("1400.1").Contains("Serial_Num="), 20))
        End Sub
    End Class
End Namespace
