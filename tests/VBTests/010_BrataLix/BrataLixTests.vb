Imports System.Drawing
Imports System.IO
Imports MySqlConnector
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>010_BrataLix jobs through LibFunctions against MariaDB (db/setup.sh) and peers on 127.0.0.1.</summary>
<Collection("BrataLix010")>
Public Class BrataLixTests
    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own library object and its own
    ''' temp folder, created in the constructor.
    ''' </summary>
    Private ReadOnly brx As New BrataLix.LibFunctions()
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "bratalix-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Friend Shared Function Sql(text As String, ParamArray values As Object()) As Object
        Using c As New MySqlConnection("Server=localhost;Database=IS2000;User ID=is2000;Password=is2000"), cmd = c.CreateCommand()
            c.Open()
            cmd.CommandText = text
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub WisenetCameraInfoPresetsAndPtz()
        ' The stored controller password is "~" followed by xKeyHide's output for the camera
        ' password.
        Dim pw = New IS2000_Library.LibFunctions().xKeyHide("camPass", "IMY")
        ' The server listens on fixed port 7001, which the expected media URLs below contain.
        Using vms As New VmsRest.VmsServer(7001, "Admin", "camPass")
            Dim cam = vms.AddCamera(vms.AddServer("nvr"), "Gate cam", "PTZ")
            Dim gate = vms.AddPreset(cam, "Gate")
            ' The user name is written to card_format1 and the server host to EC_1_Name.
            Sql("REPLACE INTO controllers (address, driver_id, controller_address, model, password, card_format1, EC_1_Name) VALUES ('90.7', 90, 7, 'wisenet', @p0, 'Admin', '127.0.0.1')", "~" & pw)
            Sql("REPLACE INTO channels (driver_id, Channel) VALUES (90, 7)")
            ' The device's LocationId holds the camera id the server assigned.
            Sql("REPLACE INTO devices (address, LocationId) VALUES ('90.7.1', @p0)", cam)
            ' Pan and tilt are listed and zoom is not, which the metadata flags below reflect.
            Sql("REPLACE INTO hardware_properties (address, propName, stringval) VALUES ('90.7.1', 'ptzCapabilities', 'Pan, Tilt')")
            ' The server never issued this token, so the first call has to sign in again.
            Sql("REPLACE INTO hardware_properties (address, propName, blobval) VALUES ('90.7', 'AccessToken', 'stale')")
            ' A stored token the server no longer knows leads to a new login, and the new token is stored.
            Dim info = brx.GetLiveCameraInfo("90.7.1")
            Assert.Equal(1, vms.Logins)
            ' blobval comes back as a byte array, and the stored token must have been replaced.
            Assert.NotEqual("stale", System.Text.Encoding.ASCII.GetString(CType(Sql("SELECT blobval FROM hardware_properties WHERE address = '90.7' AND propName = 'AccessToken'"), Byte())))
            Dim url = $"https://127.0.0.1:7001/media/{cam}.mp4?stream=secondary&auth="
            Assert.StartsWith("InitLivePlayer(""" & url, info)
            ' Splitting on quotes gives the first quoted argument at index 1 and the second at
            ' index 3. The auth key is what follows the URL prefix in the first argument.
            Assert.True(vms.AuthKeyValid(info.Split(""""c)(1).Substring(url.Length)))
            ' The second argument is Base64 of ASCII JSON holding the capability flags and
            ' presets.
            Dim meta = JObject.Parse(System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(info.Split(""""c)(3))))
            Assert.True(CBool(meta("pan")))
            Assert.False(CBool(meta("zoom")))
            Assert.Equal(gate, meta("presets")(0)("presetId").ToString())
            ' Presets are listed as name=id.
            Assert.Equal("Gate=" & gate, brx.GetPresetList("90.7.1"))
            Assert.StartsWith("{""refreshUrl"": """ & url, brx.RefreshLiveCamera("90.7.1"))
            ' The time position and duration become the pos and duration query parameters.
            Dim rec = brx.GetRecordedCameraInfo("90.7.1", "1700000000", 60)
            Assert.StartsWith($"InitRecordedPlayer(""https://127.0.0.1:7001/media/{cam}.mp4?stream=secondary&pos=1700000000&duration=60&auth=", rec)
            ' The key runs from just after "&auth=" (6 characters) to the next quote.
            Assert.True(vms.AuthKeyValid(rec.Substring(rec.IndexOf("&auth=") + 6).Split(""""c)(0)))
            brx.PtzCommand("90.7.1", "right")
            brx.PtzCommand("90.7.1", "upperleft")
            ' Only the position after both moves is checked.
            Assert.Equal({0.0, -0.02, 0.0}, vms.Positions(cam))
            brx.PtzPreset("90.7.1", gate)
            ' Going to the preset made by AddPreset returns the camera to all zeros.
            Assert.Equal({0.0, 0.0, 0.0}, vms.Positions(cam))
            ' Every call after the first reused the stored token, so there is one login in total.
            Assert.Equal(1, vms.Logins)
        End Using
    End Sub

    <Fact>
    Public Sub CloudCameraLiveInfo()
        Dim is2 As New IS2000_Library.LibFunctions()
        ' The password uses the same "~" plus xKeyHide form, and all three controllers share this
        ' account and password.
        Dim pw = "~" & is2.xKeyHide("cloudPass", "IMY")
        ' The two service settings are read first and written back in the Finally.
        Dim keys = {"Arcules_Server", "Vortex_Server"}, saved = keys.Select(Function(k) is2.ReadSys1("OS", k)).ToList()
        ' Controller 92.21 keeps its organisation id in ec_1_physical_address. Only 94.23 has a
        ' host in EC_1_Name; the other two are reached through the settings.
        Sql("REPLACE INTO controllers (address, driver_id, controller_address, model, password, card_format1, ec_1_physical_address, EC_1_Name) VALUES " &
            "('92.21', 92, 21, 'arcules', @p0, 'cam@site.test', 'org-9', NULL), ('93.22', 93, 22, 'vortex', @p0, 'cam@site.test', NULL, NULL), " &
            "('94.23', 94, 23, 'vast', @p0, 'cam@site.test', NULL, '127.0.0.1')", pw)
        Sql("REPLACE INTO devices (address, LocationId) VALUES ('92.21.1', 'ch-5'), ('93.22.1', 'vx-cam'), ('94.23.1', 'vast-cam')")
        Sql("REPLACE INTO hardware_properties (address, propName, blobval) VALUES ('92.21', 'AccessToken', 'stale')")
        ' The on-site recorder is reached at its fixed port 3443; the cloud services through the settings that name them.
        Using cloud As New CloudVideo.CloudVideoServer(3443) With {.ExpiresIn = 5}
            cloud.AddAccount("cam@site.test", "cloudPass", "org-9")
            Try
                keys.ToList().ForEach(Sub(k) is2.WriteSys1("OS", k, "127.0.0.1:3443"))
                Dim live = brx.GetLiveCameraInfo("92.21.1")
                ' The token saved in place of 'stale' is one the server issued, and it appears
                ' verbatim in each URL.
                Dim jwt = System.Text.Encoding.ASCII.GetString(CType(Sql("SELECT blobval FROM hardware_properties WHERE address = '92.21' AND propName = 'AccessToken'"), Byte()))
                Assert.True(cloud.TokenValid(jwt))
                Assert.Equal($"GetArculesLiveVideo('arcules-player','wss://127.0.0.1:3443/v1/channels/ch-5/live?token={jwt}&org_id=org-9&format=json&payload_format=default', '92.21.1');", live)
                Assert.Equal($"{{""refreshUrl"": ""wss://127.0.0.1:3443/v1/channels/ch-5/live?token={jwt}&org_id=org-9&format=json&payload_format=default""}}", brx.RefreshLiveCamera("92.21.1"))
                Assert.Equal($"GetArculesPlaybackVideo('arcules-player','wss://127.0.0.1:3443/v1/channels/ch-5/playback?token={jwt}&org_id=org-9&format=json&payload_format=default',1700000000, 60);",
                             brx.GetRecordedCameraInfo("92.21.1", "1700000000", 60))
                ' The live, refresh and recorded calls together signed in once, reusing the stored
                ' token.
                Assert.Equal(1, cloud.Requests.Where(Function(r) r = "POST /v1/login").Count())
                Assert.Equal("", brx.GetPresetList("92.21.1"))
                ' Vortex: the token of the sign-in is past its (5 s less 10 s) expiry at once, so the next call refreshes it.
                Dim first = brx.GetLiveCameraInfo("93.22.1"), second = brx.GetLiveCameraInfo("93.22.1")
                ' The first call signs in and the second refreshes; nothing else authenticates.
                Assert.Equal({"POST /v1/auth", "POST /v1/refresh"}, cloud.Requests.Where(Function(r) r.StartsWith("POST /v1/auth") OrElse r.StartsWith("POST /v1/refresh")))
                ' The second quoted argument is the token.
                Dim vx = second.Split(""""c)(3)
                Assert.Equal($"InitLiveVideo(""vx-cam"", ""{vx}"");", second)
                Assert.True(cloud.TokenValid(vx))
                ' The two results differ because the refreshed token replaced the first one.
                Assert.NotEqual(first, second)
                ' VAST: a recorder session per call; PTZ and presets are not offered.
                Dim vast = brx.GetLiveCameraInfo("94.23.1")
                Assert.StartsWith("InitLiveVideo(""wss://127.0.0.1:3443"",""Media/Live/Normal?camera=vast-cam&streamindex=1"", ""cam@site.test"", """, vast)
                ' Index 7 is the fourth quoted argument, the session token.
                Assert.True(cloud.TokenValid(vast.Split(""""c)(7)))
                ' Here the position is taken in milliseconds: 86400000 ms is exactly one day after
                ' the Unix epoch, which yields the STIME asserted.
                Assert.Contains("HNAME=vast-cam&STIME=19700102_000000_000", brx.GetRecordedCameraInfo("94.23.1", "86400000", 30))
                ' This call is only checked to return without error.
                brx.PtzCommand("94.23.1", "left")
                Assert.Equal("", brx.GetPresetList("94.23.1"))
                Assert.True(cloud.TokenValid(brx.GetVivotekSessionId("127.0.0.1:3443", "cam@site.test", "cloudPass")))
                ' A wrong password yields an empty string rather than a session id.
                Assert.Equal("", brx.GetVivotekSessionId("127.0.0.1:3443", "cam@site.test", "wrong"))
            Finally
                For i = 0 To keys.Length - 1
                    is2.WriteSys1("OS", keys(i), saved(i))
                Next
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub BadgeIniToJsonAndBack()
        Dim ini = Path.Combine(dir, "b.ini"), json = Path.Combine(dir, "b.json"), back = Path.Combine(dir, "b2.ini")
        ' S1 sections describe the front and S2 sections the back.
        File.WriteAllText(ini, "[Badge]" & vbLf & "Orientation=0" & vbLf & "Height=2540" & vbLf & "Width=1270" & vbLf & "PrintOffsetX=254" & vbLf & "PrintOffsetY=0" & vbLf &
            "[S1Object0]" & vbLf & "Type=Text" & vbLf & "Height=254" & vbLf & "Width=1270" & vbLf & "Left=0" & vbLf & "Top=508" & vbLf & "Fontname=Arial" & vbLf &
            "FontSize=12" & vbLf & "FontBold=1" & vbLf & "FontUnderline=false" & vbLf & "Caption=Name" & vbLf & "DataLink=1" & vbLf & "Alignment=2" & vbLf &
            "[S2Object0]" & vbLf & "Type=Shape" & vbLf & "Height=254" & vbLf & "Width=254" & vbLf & "Left=254" & vbLf & "Top=254" & vbLf & "BackColor=255" & vbLf)
        brx.IniToJson(ini, json, dir & "/")
        Dim badge = JObject.Parse(File.ReadAllText(json))
        ' Offsets scale by 96/2540, so PrintOffsetX 254 gives 9.6 and PrintOffsetY 0 stays 0.
        Assert.Equal(9.6, CDbl(badge("front")("offsetX")))
        Assert.Equal(0.0, CDbl(badge("front")("offsetY")))
        Dim text = badge("front")("objects")(0)
        Assert.Equal("textbox", text("type").ToString())
        ' A text with DataLink=1 shows its caption in angle brackets, and Alignment=2 becomes
        ' center.
        Assert.Equal("<Name>", text("text").ToString())
        Assert.Equal("center", text("textAlign").ToString())
        ' A Shape becomes a rect on the back side.
        Assert.Equal("rect", badge("back")("objects")(0)("type").ToString())
        brx.JsonToIni(json, back, dir & "/")
        ' Converting back restores the original height, sections, position and colour.
        Dim lines = File.ReadAllLines(back)
        Assert.Contains("Height=2540", lines)
        Assert.Contains("[S1Object0]", lines)
        Assert.Contains("Type=Text", lines)
        Assert.Contains("Top=508", lines)
        Assert.Contains("Type=Shape", lines)
        Assert.Contains("BackColor=255", lines)
    End Sub

    <Fact>
    Public Sub BadgePngImageIsSavedAsPng()
        Dim ms As New MemoryStream()
        Using bmp As New Bitmap(4, 4)
            bmp.Save(ms, Imaging.ImageFormat.Png)
        End Using
        Dim json = Path.Combine(dir, "p.json")
        File.WriteAllText(json, "{""front"":{""orientation"":""portrait"",""objects"":[{""type"":""image"",""width"":4,""height"":4,""left"":0,""top"":0,""fill"":""white""," &
            """backgroundColor"":""white"",""id"":""p.png"",""scaleX"":1,""scaleY"":1,""src"":""data:image/png;base64," & Convert.ToBase64String(ms.ToArray()) & """}]},""back"":{""objects"":[]}}")
        ' The image's id becomes the file name the decoded PNG is written under, in the folder
        ' passed as the third argument.
        brx.JsonToIni(json, Path.Combine(dir, "p.ini"), dir & "/")
        ' &H89 &H50 start every PNG signature, so the data URL was decoded and written as PNG.
        Assert.Equal({&H89, &H50}, File.ReadAllBytes(Path.Combine(dir, "p.png")).Take(2).Select(Function(b) CInt(b)))
    End Sub

    <Fact>
    Public Sub BadgeLayoutSavedAndPhotoSize()
        Dim idb = Path.Combine(dir, "badge.idb"), jpg = Path.Combine(dir, "photo.jpg")
        ' fontStyle "bold" becomes FontBold=true and the object's name becomes Tag. The file
        ' starts directly with the first front object section.
        brx.Save_IDB(idb, "{""front"":{""height"":324,""width"":204,""objects"":[{""name"":""nm"",""type"":""textbox"",""left"":10,""top"":20,""width"":100," &
            """height"":30,""angle"":0,""fill"":""#000000"",""opacity"":1,""backgroundColor"":"""",""fontFamily"":""Arial"",""fontStyle"":""bold"",""text"":""Name""}]}," &
            """back"":{""height"":324,""width"":204,""objects"":[]}}")
        Dim lines = File.ReadAllLines(idb)
        Assert.Equal("[S1Object0]", lines(0))
        Assert.Contains("Type=textbox", lines)
        Assert.Contains("Caption=Name", lines)
        Assert.Contains("FontBold=true", lines)
        Assert.Contains("Tag=nm", lines)
        ' A photo's size and its EXIF orientation (tag 274, here 6: turned 90 degrees).
        Dim ms As New MemoryStream()
        Using bmp As New Bitmap(40, 20)
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
        End Using
        ' The EXIF segment is inserted right after the JPEG's first two bytes, its start-of-image
        ' marker.
        Dim j = ms.ToArray(), exif As Byte() = {&HFF, &HE1, 0, 34, 69, 120, 105, 102, 0, 0, 73, 73, 42, 0, 8, 0, 0, 0, 1, 0, &H12, 1, 3, 0, 1, 0, 0, 0, 6, 0, 0, 0, 0, 0, 0, 0}
        File.WriteAllBytes(jpg, j.Take(2).Concat(exif).Concat(j.Skip(2)).ToArray())
        ' The result is width, height and orientation joined by "|". The size is reported as
        ' stored, not turned by the orientation.
        Assert.Equal("40|20|6", brx.Image_Dim(jpg))
    End Sub

    <Fact>
    Public Sub QrCodePng()
        Dim png = Path.Combine(dir, "qr.png")
        ' Returns True and writes a PNG 300 pixels wide that decodes back to the same text.
        Assert.True(brx.GenerateQRCode("VC-1234", png))
        Using bmp As New Bitmap(png)
            Assert.Equal(300, bmp.Width)
            Assert.Equal("VC-1234", New ZXing.BarcodeReader().Decode(bmp).Text)
        End Using
    End Sub

    <Fact>
    Public Sub WebPageByName()
        ' Pages are looked up by name, and an unknown name gives Nothing.
        Assert.Contains("<title>alarm manager</title>", brx.Web_Page("Alarm_Manager"))
        Assert.Null(brx.Web_Page("no_such_page"))
    End Sub

    <Fact>
    Public Sub MailSentAndAttachmentScan()
        Dim att = Path.Combine(dir, "report.txt"), inbox = Path.Combine(dir, "inbox")
        File.WriteAllText(att, "door report")
        ' IMAP is reached at the fixed port 993 (implicit TLS), SMTP at the port the mail settings name.
        Using mail As New MailServer.MailHost(0, 993)
            mail.AddAccount("mailer", "secret")
            mail.AddAccount("ops@site.test", "inbox-pw")
            ' The info string is host|user|password|port, and recipients are split on ";". With
            ' the wrong password nothing is delivered and no exception reaches the test.
            brx.Send_Mail("ops@site.test;guard@site.test", "is2000@site.test", "Door forced", "Door 3 forced open", "", "127.0.0.1|mailer|wrong|" & mail.SmtpPort, att)
            Assert.Empty(mail.Mailbox("guard@site.test"))
            brx.Send_Mail("ops@site.test;guard@site.test", "is2000@site.test", "Door forced", "Door 3 forced open", "", "127.0.0.1|mailer|secret|" & mail.SmtpPort, att)
            Dim msg = mail.Mailbox("guard@site.test").Single().Text
            Assert.Contains("Subject: Door forced", msg)
            Assert.Contains("report.txt", msg)
            ' Saves the attachments of unseen mail into the folder and marks that mail Seen.
            brx.ScanAndSaveAttachment(inbox, "127.0.0.1", "ops@site.test", "inbox-pw")
            Assert.Equal("door report", File.ReadAllText(Path.Combine(inbox, "report.txt")))
            Assert.Contains("Seen", mail.Mailbox("ops@site.test").Single().Flags)
            ' A mail once scanned is seen, so the next scan saves nothing.
            File.Delete(Path.Combine(inbox, "report.txt"))
            brx.ScanAndSaveAttachment(inbox, "127.0.0.1", "ops@site.test", "inbox-pw")
            Assert.Empty(Directory.GetFiles(inbox))
        End Using
    End Sub

    <Fact>
    Public Sub MailWithoutAnAccountInInfoGoesThroughTheMailSettings()
        ' An empty info string makes Send_Mail use the EMail settings. Their four values are saved
        ' first and restored in the Finally.
        Dim L As New IS2000_Library.LibFunctions(), keys = {"SMTP", "SMTP_Port", "SMTP_UserName", "SMTP_Password"}
        Dim saved = keys.Select(Function(k) L.ReadSys2("EMail", k)).ToArray()
        Using mail As New MailServer.MailHost(0, 0)
            mail.AddAccount("mailer", "secret")
            Dim values = {"127.0.0.1", CStr(mail.SmtpPort), "mailer", "secret"}
            Try
                For i = 0 To 3 : L.WriteSys2("EMail", keys(i), values(i)) : Next
                brx.Send_Mail("ops@site.test", "is2000@site.test", "Door forced", "Door 3 forced open", "", "")
                Assert.Contains("Subject: Door forced", mail.Mailbox("ops@site.test").Single().Text)
            Finally
                For i = 0 To 3 : L.WriteSys2("EMail", keys(i), saved(i)) : Next
            End Try
        End Using
    End Sub
End Class
