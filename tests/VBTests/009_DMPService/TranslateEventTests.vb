Imports Xunit

Namespace DMPService009
    Public Class TranslateEventTests
        ''' <summary>
        ''' Panel events name the input, output or area by number; the driver turns them into device
        ''' addresses under the controller.
        ''' </summary>
        <Fact>
        Public Sub EventAddressesPointAtTheDevice()
            Dim pt As String = ""
            Dim adr As String = "1700.1"
            DMP_Service.m_cnr.Translate_Event_New(adr, pt, "II001", "", "0", "7", "", "")
            Assert.Equal("1700.1.0.I7", adr)
            adr = "1700.1"
            DMP_Service.m_cnr.Translate_Event_New(adr, pt, "OO002", "", "0", "3", "", "")
            Assert.Equal("1700.1.1.O3", adr)
        End Sub
    End Class
End Namespace
