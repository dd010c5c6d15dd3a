Imports System.IO
Imports Xunit
Imports IS2000Common
Imports Onity_Service

Namespace OnityService016
    Public Class OnityServiceTests
        ''' <summary>
        ''' Msg builds a message the way a WAP line arrives. The first word becomes "type", each
        ''' key=value word is stored under its key, and any other word goes under "lock". For
        ''' example, "LOCK 64 status=Unlocked" gives type LOCK, lock 64 and status Unlocked.
        ''' </summary>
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
            ' m_cnr is shared module state, so each test sizes its arrays afresh. The per-lock
            ' arrays of 70 leave room for index 32.
            ReDim m_cnr.Controller(254)
            ReDim m_cnr.Write_Status(254)
            m_cnr.Controller(2).serial_num = "S"
            ReDim m_cnr.Controller(2).Lock_Status(70)
            ReDim m_cnr.Controller(2).Door_Status(70)
            ReDim m_cnr.Controller(2).Lock_Battery_Level(70)
            ' Lock ids run on over the controllers, 32 a WAP: 33 and 34 are locks 1 and 2 of WAP 2.
            m_cnr.Handle_WAP_Message(Msg(2, "CONFIG serial=S locks=33+34"))
            ' Locks 1 and 2 of WAP 2 get status 3, while lock 3, which is not named in the config,
            ' stays 0.
            Assert.Equal(3S, m_cnr.STAT_CNTRL(2, 1, 2))
            Assert.Equal(3S, m_cnr.STAT_CNTRL(2, 2, 2))
            Assert.Equal(0S, m_cnr.STAT_CNTRL(2, 3, 2))
            ' Lock id 64 belongs to WAP 2 at position 64 − 32 = 32, so its status and battery are
            ' stored at index 32.
            m_cnr.Handle_WAP_Message(Msg(2, "LOCK 64 status=Unlocked door=Open battery=15"))
            Assert.Equal("Unlocked", m_cnr.Controller(2).Lock_Status(32))
            Assert.Equal("15", m_cnr.Controller(2).Lock_Battery_Level(32))
            Assert.Equal(3S, m_cnr.STAT_CNTRL(2, 32, 2))
            Assert.Equal(3S, m_cnr.Write_Status(2))
        End Sub

        <Fact>
        Public Sub AuditLineOfALockBecomesAnEvent()
            ' A fresh temporary folder keeps event files from other runs out of the search below.
            Dim dir As String = Path.Combine(Path.GetTempPath(), "onity016-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir & "/Events")
            ' Start_Main and Set_ConneX(1) set up the settings and database connection, as the
            ' service's start does, before Process_Evt_Files logs events.
            m_cnr.Start_Main()
            m_cnr.Set_ConneX(1)
            m_cnr.Driver_ID = 1601 : m_cnr.LocalPath = dir : m_cnr.RemotePath = dir
            ReDim m_cnr.Controller(254)
            ' The WAP line goes to the driver's Events folder as a file; the next pass logs it as an IS2000 event.
            m_cnr.Handle_WAP_Message(Msg(1, "AUDIT 1 event=FORCED_ENTRY"))
            m_cnr.Process_Evt_Files()
            ' Event files are stored encoded, and xKeyShow with the "IMY" key turns each back into
            ' text before it is matched.
            Dim logged = Directory.GetFiles(dir & "/Events", "*.evn").Select(Function(f) CStr(OS.IS2_Lib.xKeyShow(File.ReadAllText(f), "IMY"))).ToList()
            Assert.Contains(logged, Function(l) l.Contains("'1601.1.1.I1'") And l.Contains("'IO008'"))
        End Sub

        <Fact>
        Public Sub EncodeCommandWritesTheCardOnTheEncoder()
            Dim root As String = AppDomain.CurrentDomain.BaseDirectory
            ' This walks up from the test binaries' folder until it reaches a folder that holds
            ' stubs/OnityWAP.
            Do Until Directory.Exists(Path.Combine(root, "stubs/OnityWAP")) : root = Path.GetDirectoryName(root.TrimEnd("/"c)) : Loop
            Dim dir As String = Path.Combine(Path.GetTempPath(), "onity016-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir & "/Commands")
            ' The encoder stand-in's pseudo-terminal stands at COM97 in the working directory (opened under LD_PRELOAD of libptyline).
            Using enc = Process.Start(New ProcessStartInfo("python3", root & "/stubs/OnityWAP/encoder.py " & Path.GetFullPath("COM97")) With {.RedirectStandardOutput = True, .UseShellExecute = False})
                Try
                    enc.StandardOutput.ReadLine()
                    m_cnr.LocalPath = dir : m_cnr.Driver_ID = 1601
                    ReDim m_cnr.Controller(254)
                    File.WriteAllText(dir & "/Commands/enc.cm0", "34304 97 1 123456 1 2027-12-31 2026-12-15 1 0" & vbCrLf)
                    m_cnr.Exec_CMDs()
                    Dim card = enc.StandardOutput.ReadLineAsync()
                    ' Waiting at most 5 s on ReadLineAsync keeps a missing card line from hanging
                    ' the test.
                    Assert.True(card.Wait(5000), "no card line reached the encoder")
                    Assert.StartsWith("<< CARD site=1 BadgeID=123456 SequenceID=1", card.Result)
                Finally
                    enc.Kill()
                End Try
            End Using
            File.Delete("COM97")
        End Sub

        <Fact>
        Public Sub DateTimeLiteralLeavesTheSqlServerRewriteToFinish()
            ' SQL_Server is saved and restored because other tests read this shared value.
            Dim was As Short = m_cnr.SQL_Server
            m_cnr.SQL_Server = 2
            Try
                ' A literal with a time part, or a text with a slash, is left as it is; the date after it is still rewritten.
                Dim t = System.Threading.Tasks.Task.Run(Function() CStr(OS.TSQL("select * from events where d1 > '12/24/2024 10:00' and v = 'N/A' and d2 < '12/25/2024'")))
                Assert.True(t.Wait(10000), "TSQL did not return")
                Assert.Contains("'12/24/2024 10:00'", t.Result)
                Assert.Contains("v = 'N/A'", t.Result)
                ' With SQL_Server 2, the plain date '12/25/2024' becomes
                ' To_Date('12-25-2024','MM-DD-YYYY'), with dashes in place of slashes.
                Assert.Contains("To_Date('12-25-2024','MM-DD-YYYY')", t.Result)
            Finally
                m_cnr.SQL_Server = was
            End Try
        End Sub

        <Fact>
        Public Sub CardFormatsAfterABlankSlotAreBuilt()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "onity016-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir & "/Drivers/1601/Data")
            m_cnr.Start_Main()
            m_cnr.Driver_ID = 1601 : m_cnr.RemotePath = dir
            ' Slot 0 is blank; slot 1 is a 26-bit format of priority 2.
            File.WriteAllText(dir & "/Drivers/1601/Data/PDA.001", "[Card Formats]" & vbLf & "1=0 0 0 1 5 0 1 0 26 0 0 0 0 8 1 16 9" & vbLf)
            Try
                ' Single() also fails if the blank slot 0 yields a format, so this checks both
                ' that blank slots are skipped and that later slots are read.
                Dim f = m_cnr.Build_Formats("1").Single()
                Assert.Equal(26US, f.totalBitCount)
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub InterCommandsSentBeforeTheServerReadsThemAreAllKept()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "onity016-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir & "/Drivers/199/Commands")
            m_cnr.RemotePath = dir
            Try
                ' Both lines must end up in it.000, in the order they were sent. As the expected
                ' lines show, I's arguments 1 and 2 are each padded with F to four characters, and
                ' R's 3 is padded with 0.
                PEL.Send_InterComm("I", "1", "2")
                PEL.Send_InterComm("R", "3", "")
                Assert.Equal({"IFFF1FFF2", "R0003"}, File.ReadAllLines(dir & "/Drivers/199/Commands/it.000"))
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub VeryLongConvertTakesTheWholePartOfANumberWithAFraction()
            ' The fraction .5 is dropped, and 255 in base 10 gives FF in base 16.
            Assert.Equal("FF", modConv.VeryLongConvert("255.5", 10, 16))
        End Sub
        <Fact>
        Public Sub DetailedStatusWritesEachLockUnderItsNumber()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "onity016-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir & "/Status")
            m_cnr.LocalPath = dir
            ' Every array that Scrn_Controller reads is sized first, large enough for controller 2
            ' and lock 32.
            ReDim m_cnr.Controller(254) : ReDim m_cnr.Write_Status(254) : ReDim m_cnr.STAT_CNTRL(254, 32, 5)
            ReDim m_cnr.TimeL(254) : ReDim m_cnr.ava_ram(254) : ReDim m_cnr.tot_ram(254) : ReDim m_cnr.LastCardy(254) : ReDim m_cnr.cardy(254)
            ReDim m_cnr.Bio1Cardy(254) : ReDim m_cnr.Bio2Cardy(254) : ReDim m_cnr.hw_ver(254) : ReDim m_cnr.sw_ver(254)
            ReDim m_cnr.input_scrn(254, 532) : ReDim m_cnr.output_scrn(254, 532) : ReDim m_cnr.Reader_Scrn(254, 70)
            ReDim m_cnr.Controller(2).Lock_Status(70)
            ' Lock 32 of WAP 2 (lock id 64) is stored at 32.
            m_cnr.Controller(2).Lock_Status(32) = "Unlocked"
            ' These values are the ones the first test's LOCK 64 line leaves behind.
            m_cnr.STAT_CNTRL(2, 32, 2) = 3
            m_cnr.Write_Status(2) = 3
            Try
                m_cnr.Scrn_Controller(2)
                Dim lines = File.ReadAllLines(dir & "/Status/Controller002")
                ' Lock_Status is looked for only within six lines of the [Lock32] header, so it
                ' must appear in that lock's own section.
                Assert.Contains("Lock_Status=Unlocked", lines.SkipWhile(Function(l) l <> "[Lock32]").Take(6))
                Assert.Contains(lines, Function(l) l.StartsWith("Sub_Status32=3224100"))
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub
    End Class
End Namespace
