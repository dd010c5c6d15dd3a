Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>010_BrataLix cloud jobs (mobile credentials, smart-lock sync, face identities) against peers on 127.0.0.1,
''' reached through the OS settings that name the services; each setting is restored after the test.</summary>
<Collection("BrataLix010")>
Public Class BrataLixCloudTests
    Implements IDisposable
    ''' <summary>
    ''' One shared library instance reads and writes the OS settings. The Collection attribute keeps
    ''' these tests from running in parallel with the other tests of that collection, which change
    ''' settings too.
    ''' </summary>
    Private Shared ReadOnly is2 As New IS2000_Library.LibFunctions()
    ''' <summary>
    ''' Holds each changed OS setting's value from before the test, keyed by setting name.
    ''' </summary>
    Private ReadOnly saved As New Dictionary(Of String, String)

    ''' <summary>
    ''' Only the first write of a key records its old value. Calling this twice for one key
    ''' therefore still restores the value the test started with, not the one written in between.
    ''' </summary>
    Private Sub Setting(key As String, value As String)
        If Not saved.ContainsKey(key) Then saved(key) = is2.ReadSys1("OS", key)
        is2.WriteSys1("OS", key, value)
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards. This writes back every
    ''' setting that test changed, whether the test passed or failed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each kv In saved
            is2.WriteSys1("OS", kv.Key, kv.Value)
        Next
    End Sub

    ''' <summary>
    ''' Calls probe up to 100 times, 150 ms apart (about 15 s of sleeping in all), and returns its
    ''' first non-Nothing result, or Nothing if none came. Callers turn a condition into If(cond,
    ''' "", Nothing) so that Assert.NotNull passes once the condition holds. With Sql as the probe,
    ''' the result stays Nothing while the query returns no row.
    ''' </summary>
    Private Shared Function Until(Of T As Class)(probe As Func(Of T)) As T
        For i = 1 To 100
            Dim found = probe()
            If found IsNot Nothing Then Return found
            Threading.Thread.Sleep(150)
        Next
        Return Nothing
    End Function

    Private Shared Function Png() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), $"bx010-{Guid.NewGuid():N}.png")
        Using b As New Drawing.Bitmap(8, 8)
            b.Save(path, Drawing.Imaging.ImageFormat.Png)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Site 7 gets configuration "3" and layout "11", which the tests refer to by these ids and
    ''' names. The cloud's ports are read back from it and written into the settings the library
    ''' uses to reach the service.
    ''' </summary>
    Private Function Stid() As StidMobile.StidCloud
        Dim cloud As New StidMobile.StidCloud(0, 0, "at-1", "cid", "sec", 5)
        Dim site = cloud.AddSite(7, "HQ")
        site.Configurations("3") = "Lobby readers"
        site.Layouts("11") = "Staff"
        Setting("STID_Server", "127.0.0.1")
        Setting("STID_Port", cloud.ApiPort.ToString())
        Setting("STID_OAuth_Port", cloud.OAuthPort.ToString())
        Return cloud
    End Function

    <Fact>
    Public Sub StidVirtualCredentialCreateListRevokeDelete()
        Using cloud = Stid()
            Dim brx As New BrataLix.LibFunctions()
            Dim id As Long, code As Integer
            Dim cred As New BrataLix.VirtualCredential With {.FirstName = "Ann", .LastName = "Lee", .Email = "ann@site.test", .ConfigurationId = 3}
            ' A token the cloud does not know fails the call and leaves id at -1.
            Assert.False(brx.CreateVirtualCredential("wrong", 7, cred, id, code))
            Assert.Equal(-1L, id)
            Assert.True(brx.CreateVirtualCredential("at-1", 7, cred, id, code))
            Dim listed = brx.GetVirtualCredentialList("at-1", 7, code).Single()
            ' The listed configuration name comes from the site's configuration map, looked up by
            ' the card's ConfigurationId 3.
            Assert.Equal({"Ann", "ann@site.test", "Lobby readers"}, {listed.FirstName, listed.Email, listed.ConfigurationName})
            Assert.Equal(id, CLng(listed.VirtualCardId))
            Assert.True(brx.RevokeVirtualCredential("at-1", 7, New List(Of Long) From {id}))
            Assert.True(brx.DeleteVirtualCredential("at-1", 7, New List(Of Long) From {id}))
            ' A second delete of the same id fails, so delete reports whether the card still
            ' existed.
            Assert.False(brx.DeleteVirtualCredential("at-1", 7, New List(Of Long) From {id}))
            Assert.Empty(brx.GetVirtualCredentialList("at-1", 7, code))
            ' Without an access token the OAuth port is used: a client-credentials token, then bearer calls.
            brx.ClientId = "cid" : brx.ClientSecret = "sec"
            ' This form returns the HTTP status as text and hands back the new id as a string. Its
            ' list comes back as JSON text, and an empty list is "[]".
            Dim newId As String = Nothing
            Assert.Equal("200", brx.CreateVirtualCredential2(7, cred, newId, code))
            Assert.Equal(newId, CStr(JArray.Parse(brx.GetVirtualCredentialList2(7, code)).Single()("VirtualCardId")))
            Assert.True(brx.DeleteVirtualCredential2(7, New List(Of Long) From {CLng(newId)}))
            Assert.Equal("[]", brx.GetVirtualCredentialList2(7, code))
            ' Two cards were created in this test, the second after the first was deleted, and the
            ' count of remaining credentials is 3.
            Assert.Equal(3, brx.GetRemainingCredential())
        End Using
    End Sub

    <Fact>
    Public Sub StidReaderConfigLayoutPhotoSendImport()
        ' The CSV has three semicolon-separated rows. One is valid, one has an empty email, and
        ' one names configuration 9, which site 7 does not have.
        Dim photo = Png(), csv = IO.Path.GetTempFileName()
        IO.File.WriteAllText(csv, "FirstName;LastName;Email;ConfigurationId" & vbLf & "Bo;Ray;bo@site.test;3" & vbLf & "No;Mail;;3" & vbLf & "Cy;Wu;cy@site.test;9" & vbLf)
        Using cloud = Stid()
            Dim brx As New BrataLix.LibFunctions()
            Dim id As Long, code As Integer
            ' The configuration list is keyed by id, and the layout list holds layout names as
            ' values.
            Assert.Equal("3", brx.GetReaderConfigurationListCOM("at-1", 7, code).Single().Key)
            Assert.Equal("Staff", brx.GetCardLayoutList("at-1", 7, code).Single().Value)
            ' A card may name only an uploaded photo and a layout of the site.
            Dim cred As New BrataLix.VirtualCredential With {.FirstName = "Ann", .Email = "ann@site.test", .ConfigurationId = 3, .PhotoName = "ann.png", .CardLayoutName = "Staff"}
            ' This fails because the card names a photo that has not been uploaded yet.
            Assert.False(brx.CreateVirtualCredential("at-1", 7, cred, id, code))
            Assert.True(brx.UploadPhoto("at-1", 7, "ann.png", photo, code))
            Assert.Equal(85, code)
            ' A CSV file sent as a photo is refused.
            Assert.False(brx.UploadPhoto("at-1", 7, "csv.png", csv, code))
            Assert.True(brx.CreateVirtualCredential("at-1", 7, cred, id, code))
            ' The single-card call returns JSON, and the layout name given at creation is stored
            ' as layout id 11.
            Assert.Equal(11L, JsonConvert.DeserializeObject(Of BrataLix.VirtualCredential)(brx.GetVirtualCredentialSingle("at-1", 7, id, code)).CardLayoutId)
            Assert.True(brx.SendVirtualCredentialCOM("at-1", 7, id, code))
            Assert.Equal(20, code)
            ' A revoked card is not sent again.
            Assert.True(brx.RevokeVirtualCredentialCOM("at-1", 7, id, code))
            ' After revoking, sending fails with code 409.
            Assert.False(brx.SendVirtualCredential("at-1", 7, New List(Of Long) From {id}, code))
            Assert.Equal(409, code)
            ' The result has one entry per CSV row, written as email:success:code and followed by
            ' "|". Only the valid row is created. The other two get 400, with the second row's
            ' email empty.
            Assert.Equal("bo@site.test:True:39|:False:400|cy@site.test:False:400|", brx.ImportVirtualCredentials("at-1", 7, "cards.csv", csv))
            Assert.Equal({"ann@site.test", "bo@site.test"}, brx.GetVirtualCredentialList("at-1", 7, code).Select(Function(c) c.Email))
        End Using
    End Sub

    ''' <summary>
    ''' Removes the sign-in settings and every person with an address in the test domain, together
    ''' with their access, credential, property and record rows. The LEFT JOINs let a person be
    ''' deleted even when some of those rows are missing. It runs both before setup and in each
    ''' test's Finally.
    ''' </summary>
    Private Shared Sub DoorDeckCleanup()
        BrataLixTests.Sql("DELETE FROM global_settings WHERE mField IN ('Sentry_Username', 'Sentry_Password')")
        BrataLixTests.Sql("DELETE a, c, pp, r, p FROM personnel p LEFT JOIN precision_access a ON a.personnel_id = p.id LEFT JOIN credentials c ON c.record_id = p.id " &
                          "LEFT JOIN personnel_properties pp ON pp.personnel_id = p.id LEFT JOIN personnel_rec r ON r.record_id = p.id WHERE p.e_mail LIKE '%@dd.test'")
    End Sub

    ''' <summary>A lock cloud whose signed-in admin holds locks dd-lock-91 and dd-lock-93 (devices 91.1.0.1 and 91.1.0.3, region 9).</summary>
    Private Function LockCloud() As DoorDeckCloud.LockCloud
        DoorDeckCleanup()
        BrataLixTests.Sql("REPLACE INTO controllers (address, driver_id) VALUES ('91.1', 91)")
        BrataLixTests.Sql("REPLACE INTO regions (address, region_id) VALUES ('91.1', 9)")
        BrataLixTests.Sql("REPLACE INTO sub_controllers (address, controller_address) VALUES ('91.1.0', '91.1')")
        BrataLixTests.Sql("REPLACE INTO devices (address, sub_controller_address, external_id) VALUES ('91.1.0.1', '91.1.0', 'dd-lock-91'), ('91.1.0.3', '91.1.0', 'dd-lock-93')")
        Dim cloud As New DoorDeckCloud.LockCloud(0)
        ' This address and password are the ones the tests store in global_settings as the account
        ' the jobs sign in with.
        Dim admin = cloud.AddUser("admin@dd.test", "Admin", "dd-pass")
        Dim site = cloud.AddSite("HQ", admin)
        cloud.AddLock(site, "dd-lock-91", "Front", admin)
        cloud.AddLock(site, "dd-lock-93", "Side", admin)
        Setting("DoorDeck_Server", "127.0.0.1")
        Setting("DoorDeck_Port", cloud.Port.ToString())
        Return cloud
    End Function

    ''' <summary>
    ''' Returns the user's role on the lock, or "-" when the user is Nothing or holds no role there.
    ''' It reads under SyncLock on cloud.Users because the background jobs change roles while the
    ''' test polls.
    ''' </summary>
    Private Shared Function Role(cloud As DoorDeckCloud.LockCloud, lockId As String, user As DoorDeckCloud.User) As String
        SyncLock cloud.Users
            Return If(user IsNot Nothing AndAlso cloud.Locks(lockId).Roles.ContainsKey(user.Id), cloud.Locks(lockId).Roles(user.Id), "-")
        End SyncLock
    End Function

    <Fact>
    Public Sub DoorDeckImportAndSignedRevoke()
        Using cloud = LockCloud()
            Dim site = cloud.Sites.Keys.Single()
            ' Ann's account is created as foreign, and she holds USER on dd-lock-91. Bob is a site
            ' member with no role on any lock.
            Dim ann = cloud.AddUser("ann@dd.test", "Ann Marie Lee", foreign:=True), bob = cloud.AddUser("bob@dd.test", "Bob")
            cloud.Sites(site).Item2.UnionWith({ann.Id, bob.Id})
            cloud.Locks("dd-lock-91").Roles(ann.Id) = "USER"
            ' dd-lock-92 has no device row, and Ann is its administrator.
            cloud.AddLock(site, "dd-lock-92", "Back", ann)
            Dim brx As New BrataLix.LibFunctions()
            Try
                BrataLixTests.Sql("INSERT INTO global_settings (gid, mField, mValue) VALUES (0, 'Sentry_Username', 'admin@dd.test'), (0, 'Sentry_Password', 'dd-pass')")
                brx.AsyncImportDoorDeck()
                ' The inner joins make the query return no row until the person, the cloud-id
                ' property, a credential and an access row all exist. CONCAT_WS joins the columns
                ' with "|".
                Dim row = Until(Function() BrataLixTests.Sql("SELECT CONCAT_WS('|', p.first_name, p.last_name, pp.stringValue, c.status, a.device_Address, a.region_id, a.time_schedule) " &
                    "FROM personnel p JOIN personnel_properties pp ON pp.personnel_id = p.id AND pp.propName = 'DoorDeckID' JOIN credentials c ON c.record_id = p.id " &
                    "JOIN precision_access a ON a.personnel_id = p.id WHERE p.e_mail = 'ann@dd.test'"))
                Assert.Equal($"Ann|Marie Lee|{ann.Id}|1|91.1.0.1|9|2", row)
                ' Bob holds no lock role, so no person is made for him.
                Assert.Null(BrataLixTests.Sql("SELECT id FROM personnel WHERE e_mail = 'bob@dd.test'"))
                ' Revoking a user takes them off their locks by operations signed with the account's key; the lock they administer stays.
                brx.AsyncDoorDeckDelete("ann@dd.test")
                Assert.NotNull(Until(Function() If(Role(cloud, "dd-lock-91", ann) = "-", "", Nothing)))
                Assert.Equal("ADMIN", Role(cloud, "dd-lock-92", ann))
            Finally
                DoorDeckCleanup()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DoorDeckAccessLevelSyncAndSingleUser()
        Using cloud = LockCloud()
            Dim bob = cloud.AddUser("bob@dd.test", "Bob")
            ' Bob holds the front lock directly, with no access level in the database behind it.
            cloud.Locks("dd-lock-91").Roles(bob.Id) = "USER"
            BrataLixTests.Sql("REPLACE INTO acl (acl_id, region_id, device_address, acrg_id, time_schedule) VALUES (51, 91, '91.1.0.1', 0, 2), (52, 92, '91.1.0.3', 0, 2)")
            BrataLixTests.Sql("REPLACE INTO acl_descriptions (region_id, acl_id, description) VALUES (91, 51, 'DD front'), (92, 52, 'DD side')")
            BrataLixTests.Sql("INSERT INTO personnel (first_name, e_mail, user_flag) VALUES ('Cy', 'cy@dd.test', 1)")
            Dim cyId = BrataLixTests.Sql("SELECT id FROM personnel WHERE e_mail = 'cy@dd.test'")
            ' Cy gets acl 51 in region 91 and none (0) in region 92. The same @p0 serves both
            ' rows.
            BrataLixTests.Sql("INSERT INTO personnel_rec (record_id, region, acl1) VALUES (@p0, 91, 51), (@p0, 92, 0)", cyId)
            Dim brx As New BrataLix.LibFunctions()
            ' Joins the roles on the front lock and then the side lock. "USER-" means USER on the
            ' front lock only, and "--" means no role on either.
            Dim state = Function(u As DoorDeckCloud.User) Role(cloud, "dd-lock-91", u) & Role(cloud, "dd-lock-93", u)
            Try
                BrataLixTests.Sql("INSERT INTO global_settings (gid, mField, mValue) VALUES (0, 'Sentry_Username', 'admin@dd.test'), (0, 'Sentry_Password', 'dd-pass')")
                ' Cy's access level grants the front lock; Bob holds it without one and loses it.
                brx.AsyncDoorDeck()
                ' Cy has no cloud account beforehand, and Role treats a missing user as "-". The
                ' wait therefore lasts until the sync has both created and enrolled Cy and removed
                ' Bob.
                Assert.NotNull(Until(Function() If(state(cloud.ByEmail("cy@dd.test")) = "USER-" AndAlso state(bob) = "--", "", Nothing)))
                ' One person's sync follows the levels of all their regions.
                BrataLixTests.Sql("UPDATE personnel_rec SET acl1 = CASE region WHEN 91 THEN 0 ELSE 52 END WHERE record_id = @p0", cyId)
                brx.AsyncDoorDeckUser(cyId.ToString())
                Assert.NotNull(Until(Function() If(state(cloud.ByEmail("cy@dd.test")) = "-USER", "", Nothing)))
            Finally
                DoorDeckCleanup()
                ' DoorDeckCleanup only clears people and settings, so the acl rows are removed
                ' here.
                BrataLixTests.Sql("DELETE FROM acl WHERE acl_id IN (51, 52) AND region_id IN (91, 92)")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SafrIdentityCreateAndUpdate()
        Dim photo = Png()
        Using cloud As New SafrCloud.FaceCloud(0, "face", "pw")
            ' The server setting carries the host and port joined by a colon.
            Setting("SAFR_Cloud_Server", "127.0.0.1:" & cloud.Port)
            Dim brx As New BrataLix.LibFunctions() With {.SafrUsername = "face", .SafrPassword = "bad"}
            ' A wrong password returns this exact message rather than raising. Success is reported
            ' as an empty string.
            Assert.Equal("Not authorized. check username/password", brx.SafrCreateOrUpdateIdentity(photo, "r-71", "Ann", "Lee", "1234", "17"))
            brx.SafrPassword = "pw"
            Assert.Equal("", brx.SafrCreateOrUpdateIdentity(photo, "r-71", "Ann", "Lee", "1234", "17"))
            Dim ann = cloud.People().Values.Single()
            ' Each key is read from the stored person in order. accessOrigin holds a fixed value,
            ' and rootPersonId equals the person's own id.
            Assert.Equal({"r-71", "Ann", "Lee", "1234", "17", "DraroNex", CStr(ann("personId"))},
                         {"externalId", "firstName", "lastName", "accessCardId", "accessFacilityId", "accessOrigin", "rootPersonId"}.Select(Function(k) CStr(ann(k))))
            ' A photo that is not there leaves the identity as it was and is reported.
            Assert.NotEqual("", brx.SafrCreateOrUpdateIdentity(photo & ".gone", "r-71", "Ann", "Lee", "1234", "17"))
            ' The personId is unchanged, so the failed call did not replace the identity.
            Assert.Equal(CStr(ann("personId")), CStr(cloud.People().Values.Single()("personId")))
            ' The second form updates the identity found by its external id.
            Assert.Equal("", brx.SafrCreateOrUpdateIdentity2(photo, "r-71", "Ann", "Lee-Ray", "5678", "17"))
            Dim again = cloud.People().Values.Single()
            ' The personId stays the same, the last name and card are the new ones, and this form
            ' also sets a card format.
            Assert.Equal({CStr(ann("personId")), "Lee-Ray", "5678", "RFID-ISO14443-A-32-Bit"},
                         {"personId", "lastName", "accessCardId", "accessCardFormat"}.Select(Function(k) CStr(again(k))))
            Assert.Equal(1, brx.SafrDeleteIdentity("r-71"))
            Assert.Empty(cloud.People())
        End Using
    End Sub

    <Fact>
    Public Sub SafrCloudIdentitiesDeleted()
        Using cloud As New SafrCloud.FaceCloud(0, "face", "pw")
            ' 120 people over two pages, some rooted in another.
            For i = 1 To 120
                ' {i:000} pads the number to three digits, e.g. f-007. Every third person (3, 6, …
                ' 120, 40 in all) is rooted in f-001, and the rest have no root.
                cloud.People()($"f-{i:000}") = New JObject From {{"personId", $"f-{i:000}"}, {"rootPersonId", If(i Mod 3 = 0, "f-001", Nothing)}}
            Next
            ' The "other" collection is separate from the default one that People() returns
            ' without a name.
            cloud.People("other")("o-1") = New JObject From {{"personId", "o-1"}}
            Setting("SAFR_Cloud_Server", "127.0.0.1:" & cloud.Port)
            Dim brx As New BrataLix.LibFunctions() With {.SafrUsername = "face", .SafrPassword = "pw"}
            ' All 120 people go, but the call returns 1. Only the default collection is emptied,
            ' and "other" keeps its person.
            Assert.Equal(1, brx.SafrDeleteDraroNexIdentities())
            Assert.Empty(cloud.People())
            Assert.Single(cloud.People("other"))
        End Using
    End Sub
End Class
