Imports System.IO
Imports Xunit
Imports Onity_Service

Namespace OnityService016
    ''' <summary>IS2000_Library's holiday download for an Onity controller (2916.1, type 24000) reaches the Commands folder the Onity driver reads.</summary>
    Public Class HolidayDownloadFolderTests
        <Fact>
        Public Sub HolidayDownloadIsTakenByTheOnityDriver()
            Dim L As New IS2000_Library.LibFunctions
            L.init()
            ' Both connections are opened first, since the replace and delete statements below run
            ' through the hardware and access connections.
            L.Init_CXN("access", 1) : L.Init_CXN("hardware", 1)
            Dim drv As String = L.RemotePath & "\Drivers\2916"
            ' The driver's folders, as its start makes them.
            For Each d In {"", "\Commands", "\CBuffer"}
                ' The library's path is built with backslashes and is turned into slashes only for
                ' the file-system calls.
                Directory.CreateDirectory((drv & d).Replace("\", "/"))
            Next
            L.Execute_DB_Hardware("replace into regions (address, region_id) values ('2916.1', 2916)")
            L.Execute_DB_Hardware("replace into controllers (address, driver_id, controller_address, physical_address, controller_type, poll) values ('2916.1', 2916, 1, 1, 24000, 1)")
            L.Execute_DB_Access("replace into holidays values (2916, 1, '2030-12-25', 1, 3)")
            Try
                ' I_holidays writes its download for 2916.1 as a file. Exec_CMDs below must then
                ' take that file out of Commands.
                L.I_holidays("2916.1")
                ' m_cnr is given the driver id and local path that match the folders made above,
                ' so Exec_CMDs reads the same Commands folder.
                m_cnr.LocalPath = drv : m_cnr.Driver_ID = 2916
                ReDim m_cnr.Controller(254)
                m_cnr.Controller(1).Status = 1
                m_cnr.Exec_CMDs()
                Assert.Empty(Directory.GetFiles((drv & "\Commands").Replace("\", "/")))
                ' Single() also fails if no hol001_D.001 file or more than one reached CBuffer.
                Dim taken = Directory.GetFiles((drv & "\CBuffer").Replace("\", "/"), "*hol001_D.001")
                Assert.StartsWith("1104 0 1 ", File.ReadAllText(taken.Single()))
            Finally
                ' The Finally removes the rows and the folder even when an assertion fails, so
                ' later runs start without controller 2916.1.
                L.Execute_DB_Hardware("delete from controllers where address = '2916.1'")
                L.Execute_DB_Hardware("delete from regions where address = '2916.1'")
                L.Execute_DB_Access("delete from holidays where region_id = 2916")
                Directory.Delete(drv.Replace("\", "/"), True)
            End Try
        End Sub
    End Class
End Namespace
