Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Org.BouncyCastle.Security
Imports Xunit

''' <summary>010_BrataLix cloud jobs (mobile credentials, smart-lock sync, face identities) against peers on 127.0.0.1,
''' reached through the OS settings that name the services; each setting is restored after the test.</summary>
<Collection("BrataLix010")>
Public Class BrataLixCloudTests
    Implements IDisposable
    Private Shared ReadOnly is2 As New IS2000_Library.LibFunctions()
    Private ReadOnly saved As New Dictionary(Of String, String)

    Private Sub Setting(key As String, value As String)
        If Not saved.ContainsKey(key) Then saved(key) = is2.ReadSys1("OS", key)
        is2.WriteSys1("OS", key, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each kv In saved
            is2.WriteSys1("OS", kv.Key, kv.Value)
        Next
    End Sub

    Private Shared Function Answer(json As String, Optional status As Integer = 200) As Tuple(Of Integer, String)
        Return Tuple.Create(status, json)
    End Function

    Private Shared Function Until(Of T As Class)(probe As Func(Of T)) As T
        For i = 1 To 100
            Dim found = probe()
            If found IsNot Nothing Then Return found
            Threading.Thread.Sleep(150)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub StidVirtualCredentialCreateListRevokeDelete()
        Dim cards As New Concurrent.ConcurrentDictionary(Of Long, JObject)
        Dim handler = Function(req As String, body As String)
                          If req = "POST /token" Then Return Answer("{""access_token"":""oa-1"",""expires_in"":3600}")
                          If req.StartsWith("GET /api/GetVirtualCardListV2/") Then Return Answer(New JArray(cards.Values).ToString())
                          Dim o = JObject.Parse(body)
                          If o("accessToken") IsNot Nothing AndAlso o("accessToken").ToString() <> "at-1" Then Return Answer("{}", 401)
                          If req = "POST /api/AddVirtualCardV2/" Then
                              o("Id") = 500 + cards.Count
                              cards(CLng(o("Id"))) = o
                              Return Answer($"{{""VirtualCardId"":{o("Id")}}}")
                          End If
                          Dim ids = o("ids").Select(Function(i) CLng(i)).ToList()
                          If Not ids.All(Function(i) cards.ContainsKey(i)) Then Return Answer("{}", 404)
                          If req = "DELETE /api/DeleteVirtualCardV1" Then ids.ForEach(Sub(i) cards.TryRemove(i, Nothing))
                          Return Answer("{}")
                      End Function
        Using peer As New Peer010(0, handler), oauth As New Peer010(0, handler)
            Setting("STID_Server", "127.0.0.1")
            Setting("STID_Port", peer.Port.ToString())
            Setting("STID_OAuth_Port", oauth.Port.ToString())
            Dim brx As New BrataLix.LibFunctions()
            Dim id As Long, code As Integer
            Dim cred As New BrataLix.VirtualCredential With {.FirstName = "Ann", .LastName = "Lee", .Email = "ann@site.test", .ConfigurationId = 3}
            Assert.False(brx.CreateVirtualCredential("wrong", 7, cred, id, code))
            Assert.Equal(-1L, id)
            Assert.True(brx.CreateVirtualCredential("at-1", 7, cred, id, code))
            Assert.Equal(500L, id)
            Dim list = brx.GetVirtualCredentialList("at-1", 7, code)
            Assert.Equal(200, code)
            Assert.Equal("Ann", list.Single().FirstName)
            Assert.True(brx.RevokeVirtualCredential("at-1", 7, New List(Of Long) From {500}))
            Assert.True(brx.DeleteVirtualCredential("at-1", 7, New List(Of Long) From {500}))
            Assert.False(brx.DeleteVirtualCredential("at-1", 7, New List(Of Long) From {500}))
            Assert.Empty(brx.GetVirtualCredentialList("at-1", 7, code))
            ' Without an access token the OAuth port is used: a client-credentials token, then a bearer header.
            brx.ClientId = "cid" : brx.ClientSecret = "sec"
            Assert.Equal("[]", brx.GetVirtualCredentialList2(7, code))
            Dim seen = oauth.Seen.ToList()
            Assert.Contains("Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("cid:sec")), seen(0))
            Assert.StartsWith("GET /api/GetVirtualCardListV2/?SiteId=7", seen(1))
            Assert.Contains("Authorization: Bearer oa-1", seen(1))
        End Using
    End Sub

    <Fact>
    Public Sub DoorDeckImportAndSignedRevoke()
        Dim gen As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator()
        gen.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New SecureRandom(), 2048))
        Dim keys = gen.GenerateKeyPair()
        Dim b64url = Function(s As String) Convert.ToBase64String(Encoding.UTF8.GetBytes(s)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        Dim auth As New JObject From {{"authToken", "e30." & b64url("{""exp"":4102444800}") & ".x"}, {"refreshToken", "r-1"},
            {"privateKey", Convert.ToBase64String(Org.BouncyCastle.Pkcs.PrivateKeyInfoFactory.CreatePrivateKeyInfo(keys.Private).GetDerEncoded())},
            {"publicKey", Convert.ToBase64String(Org.BouncyCastle.X509.SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(keys.Public).GetDerEncoded())}}
        Dim cleanup = Sub()
                          BrataLixTests.Sql("DELETE FROM global_settings WHERE mField IN ('Sentry_Username', 'Sentry_Password')")
                          BrataLixTests.Sql("DELETE a, c, p FROM personnel p LEFT JOIN precision_access a ON a.personnel_id = p.id LEFT JOIN credentials c ON c.record_id = p.id WHERE p.e_mail = 'ann@dd.test'")
                          BrataLixTests.Sql("DELETE FROM personnel_properties WHERE propName = 'DoorDeckID' AND stringValue IN ('dd-u1', 'dd-u2')")
                      End Sub
        cleanup()
        BrataLixTests.Sql("REPLACE INTO controllers (address, driver_id) VALUES ('91.1', 91)")
        BrataLixTests.Sql("REPLACE INTO regions (address, region_id) VALUES ('91.1', 9)")
        BrataLixTests.Sql("REPLACE INTO sub_controllers (address, controller_address) VALUES ('91.1.0', '91.1')")
        BrataLixTests.Sql("REPLACE INTO devices (address, sub_controller_address, external_id) VALUES ('91.1.0.1', '91.1.0', 'dd-lock-91')")
        Using peer As New Peer010(0, Function(req, body)
                                         Select Case req
                                             Case "POST /auth/token"
                                                 Return If(JObject.Parse(body)("password").ToString() = "dd-pass", Answer(auth.ToString()), Answer("{}", 401))
                                             Case "POST /share/invite/admin@dd.test" : Return Answer("{""id"":""dd-admin""}")
                                             Case "POST /share/invite/ann@dd.test" : Return Answer("{""id"":""dd-u1""}")
                                             Case "GET /site" : Return Answer("[{""id"":""s1""}]")
                                             Case "GET /site/s1/user"
                                                 Return Answer("[{""email"":""ann@dd.test"",""userId"":""dd-u1"",""displayName"":""Ann Marie Lee"",""foreign"":true}," &
                                                               "{""email"":""bob@dd.test"",""userId"":""dd-u2"",""displayName"":""Bob"",""foreign"":false}]")
                                             Case "GET /site/s1/device" : Return Answer("[{""id"":""dd-lock-91""}]")
                                             Case "GET /device/dd-lock-91/users" : Return Answer("[{""userId"":""dd-u1""}]")
                                             Case "GET /user/dd-u1"
                                                 Return Answer("{""publicKey"":""pk-1"",""devices"":[{""deviceId"":""DD-LOCK-91"",""role"":""USER""},{""deviceId"":""dd-lock-92"",""role"":""ADMIN""}]}")
                                             Case "POST /device/dd-lock-91/execute" : Return Answer("", 204)
                                         End Select
                                         Return Answer("{}", 404)
                                     End Function)
            Setting("DoorDeck_Server", "127.0.0.1")
            Setting("DoorDeck_Port", peer.Port.ToString())
            Dim brx As New BrataLix.LibFunctions()
            Try
                BrataLixTests.Sql("INSERT INTO global_settings (gid, mField, mValue) VALUES (0, 'Sentry_Username', 'admin@dd.test'), (0, 'Sentry_Password', 'dd-pass')")
                brx.AsyncImportDoorDeck()
                Dim row = Until(Function() BrataLixTests.Sql("SELECT CONCAT_WS('|', p.first_name, p.last_name, pp.stringValue, c.status, a.device_Address, a.region_id, a.time_schedule) " &
                    "FROM personnel p JOIN personnel_properties pp ON pp.personnel_id = p.id AND pp.propName = 'DoorDeckID' JOIN credentials c ON c.record_id = p.id " &
                    "JOIN precision_access a ON a.personnel_id = p.id WHERE p.e_mail = 'ann@dd.test'"))
                Assert.Equal("Ann|Marie Lee|dd-u1|1|91.1.0.1|9|2", row)
                Assert.Null(BrataLixTests.Sql("SELECT id FROM personnel WHERE e_mail = 'bob@dd.test'"))
                ' Revoking a user pushes a REMOVE_USER operation signed RS256 with the account's key, for non-admin locks only.
                brx.AsyncDoorDeckDelete("ann@dd.test")
                Dim exec = Until(Function() peer.Seen.FirstOrDefault(Function(r) r.StartsWith("POST /device/")))
                Assert.StartsWith("POST /device/dd-lock-91/execute", exec)
                Dim jwt = exec.Split(ChrW(10)).Last().Split("."c)
                Dim signer = SignerUtilities.GetSigner("SHA-256withRSA")
                signer.Init(False, keys.Public)
                Dim signed = Encoding.ASCII.GetBytes(jwt(0) & "." & jwt(1))
                signer.BlockUpdate(signed, 0, signed.Length)
                Dim unb64 = Function(s As String) Convert.FromBase64String(s.Replace("-"c, "+"c).Replace("_"c, "/"c).PadRight(s.Length + (4 - s.Length Mod 4) Mod 4, "="c))
                Assert.True(signer.VerifySignature(unb64(jwt(2))))
                Dim claims = JObject.Parse(Encoding.UTF8.GetString(unb64(jwt(1))))
                Assert.Equal("dd-admin", claims("iss").ToString())
                Assert.Equal("REMOVE_USER", claims("operation")("type").ToString())
                Assert.Equal("dd-u1", claims("operation")("users")(0).ToString())
            Finally
                cleanup()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SafrCloudIdentitiesDeleted()
        Using peer As New Peer010(0, Function(req, body)
                                         If req.StartsWith("GET /rootpeople/") Then
                                             Return Answer("{""personCollectionResponse"":{""countReturned"":2,""startIndex"":0,""totalCount"":2}," &
                                                           """people"":[{""personId"":""f-1""},{""personId"":""f-2"",""rootPersonId"":""f-0""}]}")
                                         End If
                                         Return Answer("", 204)
                                     End Function)
            Setting("SAFR_Cloud_Server", "127.0.0.1:" & peer.Port)
            Dim brx As New BrataLix.LibFunctions() With {.SafrUsername = "face", .SafrPassword = "pw"}
            Assert.Equal(1, brx.SafrDeleteDraroNexIdentities())
            Dim deletes = peer.Seen.Where(Function(r) r.StartsWith("DELETE")).ToList()
            Assert.Equal({"DELETE /people/f-1", "DELETE /people/f-0"}, deletes.Select(Function(r) r.Split(ChrW(10))(0)))
            Assert.All(deletes, Sub(r) Assert.Contains("X-RPC-AUTHORIZATION: face:pw", r))
        End Using
    End Sub
End Class
