Imports Xunit
Imports IS2000Common
Imports Onity_Service

Namespace VBTests.OnityService016
    Public Class OnityServiceTests
        Private Shared Function Msg(ByVal c As UInteger, ByVal line As String) As ISMessage
            Dim m As New ISMessage With {.ControllerID = c}
            Dim parts = line.Split(" "c)
            m.results("type") = parts(0)
            For Each p In parts.Skip(1)
                If p.Contains("=") Then m.results(p.Split("="c)(0)) = p.Split("="c)(1) Else m.results("lock") = p
            Next
            Return m
        End Function

        <Fact>
        Public Sub WapConfigAndLockStatusMarkTheLocksOfTheirController()
            ReDim m_cnr.Controller(254)
            ReDim m_cnr.Write_Status(254)
            m_cnr.Controller(2).serial_num = "S"
            ReDim m_cnr.Controller(2).Lock_Status(70)
            ReDim m_cnr.Controller(2).Door_Status(70)
            ReDim m_cnr.Controller(2).Lock_Battery_Level(70)
            ' Lock ids run on over the controllers, 32 a WAP: 33 and 34 are locks 1 and 2 of WAP 2.
            m_cnr.Handle_WAP_Message(Msg(2, "CONFIG serial=S locks=33+34"))
            Assert.Equal(3S, m_cnr.STAT_CNTRL(2, 1, 2))
            Assert.Equal(3S, m_cnr.STAT_CNTRL(2, 2, 2))
            Assert.Equal(0S, m_cnr.STAT_CNTRL(2, 3, 2))
            m_cnr.Handle_WAP_Message(Msg(2, "LOCK 64 status=Unlocked door=Open battery=15"))
            Assert.Equal("Unlocked", m_cnr.Controller(2).Lock_Status(32))
            Assert.Equal("15", m_cnr.Controller(2).Lock_Battery_Level(32))
            Assert.Equal(3S, m_cnr.STAT_CNTRL(2, 32, 2))
            Assert.Equal(3S, m_cnr.Write_Status(2))
        End Sub
    End Class
End Namespace
