Imports System.Drawing
Imports System.IO
Imports MySqlConnector
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>010_BrataLix jobs through LibFunctions against MariaDB (db/setup.sh) and peers on 127.0.0.1.</summary>
<Collection("BrataLix010")>
Public Class BrataLixTests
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
    Public Sub WisenetCameraInfoAndPtz()
        Dim pw = New IS2000_Library.LibFunctions().xKeyHide("camPass", "IMY")
        Sql("REPLACE INTO controllers (address, driver_id, controller_address, model, password, card_format1, EC_1_Name) VALUES ('90.7', 90, 7, 'wisenet', @p0, 'Admin', '127.0.0.1')", "~" & pw)
        Sql("REPLACE INTO channels (driver_id, Channel) VALUES (90, 7)")
        Sql("REPLACE INTO devices (address, LocationId) VALUES ('90.7.1', 'cam-1')")
        Sql("REPLACE INTO hardware_properties (address, propName, stringval) VALUES ('90.7.1', 'ptzCapabilities', 'Pan, Tilt')")
        Sql("DELETE FROM hardware_properties WHERE address = '90.7' AND propName = 'AccessToken'")
        Using peer As New Peer010(7001, Function(req, body)
                                            If req.Contains("/api/getNonce") Then Return Tuple.Create(200, "{""reply"":{""nonce"":""n1"",""realm"":""VMS""}}")
                                            If req.StartsWith("POST /rest/v2/login/sessions") Then
                                                Return If(JObject.Parse(body)("password").ToString() = "camPass", Tuple.Create(200, "{""token"":""tok-1""}"), Tuple.Create(401, "{}"))
                                            End If
                                            If req.Contains("GetPresetsPtzCommand") Then Return Tuple.Create(200, "{""reply"":[{""id"":""{p-1}"",""name"":""Gate""}]}")
                                            Return Tuple.Create(200, "{}")
                                        End Function)
            Dim info = brx.GetLiveCameraInfo("90.7.1")
            Assert.StartsWith("InitLivePlayer(""https://127.0.0.1:7001/media/cam-1.mp4?stream=secondary&auth=", info)
            Dim meta = JObject.Parse(System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(info.Split(""""c)(3))))
            Assert.True(CBool(meta("pan")))
            Assert.False(CBool(meta("zoom")))
            Assert.Equal("p-1", meta("presets")(0)("presetId").ToString())
            brx.PtzCommand("90.7.1", "right")
            Dim ptz = peer.Seen.Where(Function(r) r.Contains("RelativeMovePtzCommand")).Single()
            Assert.Contains("cameraId=cam-1&pan=", ptz)
            Assert.Contains("Bearer tok-1", ptz)
        End Using
    End Sub

    <Fact>
    Public Sub BadgeIniToJsonAndBack()
        Dim ini = Path.Combine(dir, "b.ini"), json = Path.Combine(dir, "b.json"), back = Path.Combine(dir, "b2.ini")
        File.WriteAllText(ini, "[Badge]" & vbLf & "Orientation=0" & vbLf & "Height=2540" & vbLf & "Width=1270" & vbLf & "PrintOffsetX=254" & vbLf & "PrintOffsetY=0" & vbLf &
            "[S1Object0]" & vbLf & "Type=Text" & vbLf & "Height=254" & vbLf & "Width=1270" & vbLf & "Left=0" & vbLf & "Top=508" & vbLf & "Fontname=Arial" & vbLf &
            "FontSize=12" & vbLf & "FontBold=1" & vbLf & "FontUnderline=false" & vbLf & "Caption=Name" & vbLf & "DataLink=1" & vbLf & "Alignment=2" & vbLf &
            "[S2Object0]" & vbLf & "Type=Shape" & vbLf & "Height=254" & vbLf & "Width=254" & vbLf & "Left=254" & vbLf & "Top=254" & vbLf & "BackColor=255" & vbLf)
        brx.IniToJson(ini, json, dir & "/")
        Dim badge = JObject.Parse(File.ReadAllText(json))
        Assert.Equal(9.6, CDbl(badge("front")("offsetX")))
        Assert.Equal(0.0, CDbl(badge("front")("offsetY")))
        Dim text = badge("front")("objects")(0)
        Assert.Equal("textbox", text("type").ToString())
        Assert.Equal("<Name>", text("text").ToString())
        Assert.Equal("center", text("textAlign").ToString())
        Assert.Equal("rect", badge("back")("objects")(0)("type").ToString())
        brx.JsonToIni(json, back, dir & "/")
        Dim lines = File.ReadAllLines(back)
        Assert.Contains("Height=2540", lines)
        Assert.Contains("[S1Object0]", lines)
        Assert.Contains("Type=Text", lines)
        Assert.Contains("Top=508", lines)
        Assert.Contains("Type=Shape", lines)
        Assert.Contains("BackColor=255", lines)
    End Sub

    <Fact>
    Public Sub QrCodePng()
        Dim png = Path.Combine(dir, "qr.png")
        Assert.True(brx.GenerateQRCode("VC-1234", png))
        Using bmp As New Bitmap(png)
            Assert.Equal(300, bmp.Width)
            Assert.Equal("VC-1234", New ZXing.BarcodeReader().Decode(bmp).Text)
        End Using
    End Sub

    <Fact>
    Public Sub WebPageByName()
        Assert.Contains("<title>alarm manager</title>", brx.Web_Page("Alarm_Manager"))
        Assert.Null(brx.Web_Page("no_such_page"))
    End Sub

    <Fact>
    Public Sub MailSent()
        Dim seen As New Concurrent.BlockingCollection(Of String)
        Dim att = Path.Combine(dir, "report.txt")
        File.WriteAllText(att, "door report")
        Using peer As New Peer010(0, Sub(s As Stream) Peer010.Smtp(s, seen))
            brx.Send_Mail("ops@site.test;guard@site.test", "is2000@site.test", "Door forced", "Door 3 forced open", "", "127.0.0.1|mailer|secret|" & peer.Port, att)
            Dim msg As String = Nothing
            Assert.True(seen.TryTake(msg, 10000))
            Assert.Contains("Subject: Door forced", msg)
            Assert.Contains("guard@site.test", msg)
            Assert.Contains("report.txt", msg)
        End Using
    End Sub
End Class
