' Keeps people and door access in step between a local access-control database and a remote
' lock-sharing REST API, reached over HTTPS with Chilkat and read with Newtonsoft JSON.
' UpdateCredentials loads the API login from global_settings, and CheckBearerToken then obtains or
' renews a bearer token through GetAuthKey and RefreshBearerToken before any API work; most
' requests take that token from CreateHttpRequest. RetrieveUsersFromDoordeck pulls foreign API
' users and per-device grants into the personnel, credentials and precision_access tables.
' SyncAccessLevels, SingleUser and DeleteUser push database access levels outward: they invite
' users and send signed ADD_USER or REMOVE_USER operations through ShareRequest and
' UnshareRequest. Two ManualResetEvent flags are set for the length of an import or sync, so a
' call that finds its flag set does nothing.
Imports System.Data.Common
Imports Newtonsoft.Json.Linq



Public Class DoorDeck
	''' <summary>
	''' Checked on entry and set by SyncAccessLevels, then reset in its Finally; a call made while
	''' it is set logs a message and returns.
	''' </summary>
	Private ReadOnly Property ProcessingSync As New Threading.ManualResetEvent(False)
	''' <summary>
	''' The same guard for RetrieveUsersFromDoordeck, except that a call made while it is set
	''' returns silently.
	''' </summary>
	Private ReadOnly Property ProcessingImport As New Threading.ManualResetEvent(False)
	''' <summary>
	''' Supplies replacement credential numbers when a personnel id is already in use as some
	''' credential_number.
	''' </summary>
	Private ReadOnly Property RandomNumGenerator As New Random
	''' <summary>
	''' An empty value means there is no usable token. UpdateCredentials and CheckBearerToken clear
	''' it, and public methods test it after CheckBearerToken to decide whether to do any API work.
	''' </summary>
	Private Property BearerToken As String = String.Empty
	''' <summary>
	''' Sent as the bearer value to the refresh endpoint. It is replaced together with BearerToken
	''' on each successful login or refresh.
	''' </summary>
	Private Property RefreshToken As String = String.Empty
	''' <summary>
	''' Set by GetAuthKey from the id returned when the login account invites its own email. It
	''' becomes the iss claim of every signed lock operation.
	''' </summary>
	Private Property DoorDeckAdminID As String = String.Empty
	Private Property PublicKey As New Chilkat.PublicKey
	''' <summary>
	''' Filled by GetAuthKey and used by ShareRequest and UnshareRequest to sign their RS256 JWTs.
	''' </summary>
	Private Property PrivateKey As New Chilkat.PrivateKey
	''' <summary>
	''' Host and port come from settings, with defaults. They are read once, when the instance is
	''' built.
	''' </summary>
	Private ReadOnly DOORDECK_ADDRESS As String = LibFunctions.SettingOr("DoorDeck_Server", "api.doordeck.com")
	Private ReadOnly DOORDECK_PORT As Integer = CInt(LibFunctions.SettingOr("DoorDeck_Port", "443"))
	Public Property Username As String = String.Empty
	Public Property Password As String = String.Empty

	''' <summary>
	''' The surname is cut to LAST_NAME_MAX_LENGTH. FIRST_NAME_MAX_LENGTH is applied only when the
	''' first name falls back to the email address; a first name taken from the display name is not
	''' cut.
	''' </summary>
	Private Const FIRST_NAME_MAX_LENGTH As Integer = 30
	Private Const LAST_NAME_MAX_LENGTH As Integer = 30

	''' <summary>
	''' Only checks that both values are non-empty; it does not test whether they log in.
	''' </summary>
	Friend ReadOnly Property HasValidDoordeck() As Boolean
		Get
			Return Not String.IsNullOrEmpty(Me.Username) AndAlso Not String.IsNullOrEmpty(Me.Password)
		End Get
	End Property

	''' <summary>
	''' Loads the login at construction, so a new instance starts with empty tokens and
	''' authenticates on first use.
	''' </summary>
	Public Sub New()
		Me.UpdateCredentials()
	End Sub

	''' <summary>
	''' Reads the two login settings. When a value differs from the one held, it replaces it and
	''' clears both tokens, so the next CheckBearerToken logs in again with the new login. A missing
	''' row leaves the current value as it is. Errors are written to the console and not rethrown.
	''' </summary>
	Friend Sub UpdateCredentials()
		Try
			Using db As DbConnection = DbFactory.CreateConnection(), com As DbCommand = DbFactory.CreateCommand(), adp As DbDataAdapter = DbFactory.CreateDataAdapter()
				Dim dt As DataTable = New DataTable

				db.ConnectionString = DBConnString
				com.Connection = db
				com.CommandTimeout = 20
				db.Open()

				com.CommandText = "SELECT * from global_settings where mfield in ('Sentry_Username', 'Sentry_Password');"
				adp.SelectCommand = com

				adp.Fill(dt)

				For Each row As DataRow In dt.Rows
					' An mvalue of DBNull cannot convert to String. That exception leaves the loop
					' through the Catch below, so rows after it are not applied.
					Dim Var As String = row("mfield")
					Dim Val As String = row("mvalue")

					If Var.Equals("Sentry_Username") And Not Val.Equals(Me.Username) Then
						Me.Username = Val
						Me.BearerToken = String.Empty
						Me.RefreshToken = String.Empty
					ElseIf Var.Equals("Sentry_Password") And Not Val.Equals(Me.Password) Then
						Me.Password = Val
						Me.BearerToken = String.Empty
						Me.RefreshToken = String.Empty
					End If
				Next
			End Using
		Catch ex As Exception
			Console.WriteLine(String.Format("Error - {0}", ex.Message))
			Console.WriteLine(ex.StackTrace)
		End Try
	End Sub

	''' <summary>
	''' Logs in with the stored email and password. On status 200 it stores both tokens, loads the
	''' signing keys, then invites the account's own email to learn its id. Other statuses log the
	''' body and change nothing. Exceptions are dropped silently, which can leave the tokens set
	''' while DoorDeckAdminID keeps its old value.
	''' </summary>
	Private Sub GetAuthKey()
		Try
			Dim chiHttp As New Chilkat.Http()
			Dim chiRequest As New Chilkat.HttpRequest
			chiRequest.Path = "auth/token"
			chiRequest.HttpVerb = "POST"
			chiRequest.ContentType = "application/json; charset=utf-8"
			' Builds the login body as a JSON object with email and password fields.
			Dim jsonBody As JObject = New JObject(New JProperty("email", Me.Username), New JProperty("password", Me.Password))
			chiRequest.LoadBodyFromString(jsonBody.ToString(), "utf-8")
			' The arguments are host, port, TLS on, and the request; the request supplies the path
			' and verb.
			Dim chiResp As Chilkat.HttpResponse = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, chiRequest)
			Dim respBody As JObject
			Dim newBearerToken As String
			Dim newRefreshToken As String
			If chiResp.StatusCode = 200 Then
				respBody = Newtonsoft.Json.Linq.JObject.Parse(chiResp.BodyStr)
				newBearerToken = respBody("authToken").ToString()
				newRefreshToken = respBody("refreshToken").ToString()
				Dim pubKeyStr As String = respBody("privateKey").ToString()
				Dim priKeyString As String = respBody("publicKey").ToString()
				Me.BearerToken = newBearerToken
				Me.RefreshToken = newRefreshToken

				' The response's privateKey field is Base64-decoded and loaded as PKCS#8 into
				' PrivateKey. The publicKey field is loaded into PublicKey straight from its
				' Base64 text.
				Dim decPub = System.Convert.FromBase64String(priKeyString)
				Dim decPri = System.Convert.FromBase64String(pubKeyStr)
				Dim adminPublicKey As Chilkat.PublicKey = New Chilkat.PublicKey()
				Me.PrivateKey.LoadPkcs8(decPri)

				Me.PublicKey.LoadBase64(priKeyString)

				' Reuses the same request object: the path changes, a Bearer header with the new
				' token is added, the body is emptied, and the JSON content type carries over.
				chiRequest.Path = String.Format("share/invite/{0}", Me.Username)
				chiRequest.HttpVerb = "POST"
				chiRequest.AddHeader("Authorization", String.Format("Bearer {0}", Me.BearerToken))
				chiRequest.LoadBodyFromString(String.Empty, "utf-8")
				chiResp = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, chiRequest)
				' The invite response's id field becomes the admin id. A non-JSON reply or one
				' without id throws into the silent Catch.
				Dim adminId = Newtonsoft.Json.Linq.JObject.Parse(chiResp.BodyStr)("id").ToString()

				Me.DoorDeckAdminID = adminId
			Else
				Console.WriteLine("Could not retrieve BearerToken")
				Console.WriteLine(chiResp.BodyStr)
			End If
		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Sends the refresh token as the bearer value, with no body. On status 200 it replaces both
	''' tokens and returns True. On any other status or an exception it returns False and leaves the
	''' tokens unchanged; CheckBearerToken has already cleared the bearer token by then.
	''' </summary>
	Private Function RefreshBearerToken() As Boolean
		Dim refreshed As Boolean = False

		Try
			Dim chiHttp As New Chilkat.Http()
			Dim chiRequest As New Chilkat.HttpRequest
			chiRequest.Path = "auth/token/refresh"
			chiRequest.HttpVerb = "POST"
			chiRequest.ContentType = "application/json; charset=utf-8"
			chiRequest.AddHeader("Authorization", String.Format("Bearer {0}", Me.RefreshToken))
			Dim chiResp As Chilkat.HttpResponse = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, chiRequest)

			If chiResp.StatusCode = 200 Then
				Dim respBody As JObject = Newtonsoft.Json.Linq.JObject.Parse(chiResp.BodyStr)
				Dim newBearerToken As String = respBody("authToken").ToString()
				Dim newRefreshToken As String = respBody("refreshToken").ToString()

				Me.BearerToken = newBearerToken
				Me.RefreshToken = newRefreshToken
				refreshed = True
			End If
		Catch ex As Exception

		End Try

		Return refreshed
	End Function


	''' <summary>
	''' No token means a full login. An existing token is checked for time validity with 60 seconds
	''' of clock leeway; when it fails, the token is cleared, a refresh is tried, and a full login
	''' is the fallback. Callers must still check for an empty token afterwards, because every path
	''' can fail silently.
	''' </summary>
	Private Sub CheckBearerToken()
		Dim chiJwt = New Chilkat.Jwt

		If String.IsNullOrEmpty(Me.BearerToken) Then
			Me.GetAuthKey()
		Else
			If chiJwt.IsTimeValid(Me.BearerToken, 60) = False Then
				Me.BearerToken = String.Empty
				If Not RefreshBearerToken() Then Me.GetAuthKey()
			End If
		End If
	End Sub

	'Invites User to Database
	Public Sub EnsureUsersExist()
		' Collects the emails of active personnel and, site by site, invites each one not yet
		' among that site's users. It stops at the first site whose user list cannot be read, and
		' skips all work when no token could be obtained.
		Try
			CheckBearerToken()
			If String.IsNullOrEmpty(Me.BearerToken) Then Exit Sub

			Dim dt As DataTable = New DataTable
			Dim chiHttp As New Chilkat.Http()
			Using db As DbConnection = DbFactory.CreateConnection(), com As DbCommand = DbFactory.CreateCommand(), adp As DbDataAdapter = DbFactory.CreateDataAdapter()

				db.ConnectionString = DBConnString
				com.Connection = db
				com.CommandTimeout = 20
				db.Open()

				' user_flag % 2 = 1 keeps only rows with the lowest flag bit set; the same filter
				' is used in SyncAccessLevels and SingleUser.
				com.CommandText = "SELECT id, e_mail FROM Personnel p WHERE p.e_mail is not null and p.user_flag % 2 = 1"

				adp.SelectCommand = com
                adp.Fill(dt)
            End Using
			Dim UnityUsers As New HashSet(Of String)

			For Each r As DataRow In dt.Rows
                Dim email As String = Convert.ToString(r("e_mail"))

                ' Lower-casing plus the HashSet drops blank emails and case-only duplicates.
                If Not String.IsNullOrEmpty(email) Then UnityUsers.Add(email.ToLower)
            Next

			Dim Sites As JArray = Me.GetSites()
			Dim doorDeckEmails As HashSet(Of String)
            If Not Sites Is Nothing Then
				For Each site In Sites
					' Rebuilt for each site, so an email missing from two sites is invited once
					' for each of them.
					doorDeckEmails = New HashSet(Of String)
                    Dim siteId As String = site("id")
                    ' CreateHttpRequest stamps the current bearer token. This POST carries no
                    ' body.
                    Dim chiRequest As Chilkat.HttpRequest = Me.CreateHttpRequest(String.Format("site/{0}/user", siteId), "POST")

                    Dim chiResp As Chilkat.HttpResponse = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, chiRequest)

                    If chiResp.StatusCode = 200 Then
                        Dim jsonData As JArray = Newtonsoft.Json.Linq.JArray.Parse(chiResp.BodyStr)
                        For Each obj As JToken In jsonData
                            doorDeckEmails.Add(obj.Item("email").ToString.ToLower)
                        Next
                        ' Picks local emails that have no equal in the site list. For example,
                        ' local {a@x, b@x} against site {a@x} invites only b@x. Both sides are
                        ' lower-cased, so letter case never causes a miss.
                        For Each newEmail In UnityUsers.Where(Function(s) doorDeckEmails.All(Function(s2) s2 <> s))
                            Me.InviteUser(newEmail)
                        Next
                    Else
                        Console.WriteLine(String.Format("Could not retrieve list of users for site {0}.", siteId))
                        Console.WriteLine(chiResp.BodyStr)
                        ' Exit Sub leaves the method here, so sites after this one are not
                        ' processed.
                        Exit Sub
                    End If
                Next
            Else
                Console.WriteLine("EnsureUsersExist() - Could not retrieve list of sites.")
            End If

        Catch ex As Exception
            Console.WriteLine(String.Format("ERROR - {0}", ex.Message))
            Console.WriteLine(ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Imports from the API into the database. It gathers foreign users across all sites, plus a
    ''' map from each device id to the userIds allowed on it. Then, on one connection, it makes sure
    ''' each foreign user has a personnel row linked through a DoorDeckID property, an active
    ''' credential, and precision_access rows matching their devices. Finally it clears access for
    ''' linked personnel who are no longer among the foreign users.
    ''' </summary>
    Public Sub RetrieveUsersFromDoordeck()
        Dim chiHttp As New Chilkat.Http()
        Dim chiRequest As New Chilkat.HttpRequest

        chiRequest.Path = "auth/token"
        chiRequest.HttpVerb = "POST"
        chiRequest.ContentType = "application/json; charset=utf-8"

        Dim externalUsers As JArray
        Dim legitUsers As HashSet(Of JToken)
        Dim licensedDevices As Dictionary(Of String, HashSet(Of String))
        Dim UnityUsers As HashSet(Of String)

        ' WaitOne(0) only tests the flag without blocking. When an import is already running, this
        ' call returns without work or log.
        If Not ProcessingImport.WaitOne(0) Then
            Try
                ProcessingImport.Set()
                Me.CheckBearerToken()
                ' Holds the site array from GetSites. When that is Nothing, no users are gathered,
                ' and the revoke pass below then clears precision_access for every personnel row
                ' that has a DoorDeckID.
                externalUsers = Me.GetSites()
                legitUsers = New HashSet(Of JToken)
                licensedDevices = New Dictionary(Of String, HashSet(Of String))
                If Not externalUsers Is Nothing Then
                    For Each site In externalUsers
                        Dim siteId As String = site("id")
                        Dim uReq As Chilkat.HttpRequest = Me.CreateHttpRequest(String.Format("site/{0}/user", siteId), "GET")

                        Dim chiResp As Chilkat.HttpResponse = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, uReq)
                        If chiResp.StatusCode = 200 Then
                            Dim jsonData As JArray = Newtonsoft.Json.Linq.JArray.Parse(chiResp.BodyStr)
                            For Each obj As JToken In jsonData
                                ' Only foreign users are imported. HashSet(Of JToken) compares
                                ' tokens by reference, so a user listed on two sites is added
                                ' twice and processed twice below.
                                If (Convert.ToBoolean(obj("foreign")) = True) Then
                                    Console.WriteLine(String.Format("Found third party user : {0}: UserID {1}", obj.Item("email"), obj.Item("userId")))
                                    legitUsers.Add(obj)
                                End If
                            Next
                        End If

                        ' For each device on the site, records which userIds may use it.
                        ' Dictionary.Add throws on a repeated device id, such as one listed under
                        ' two sites, and that ends the whole import through the Catch.
                        Dim lReq As Chilkat.HttpRequest = Me.CreateHttpRequest(String.Format("site/{0}/device", siteId), "GET")

                        chiResp = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, lReq)
                        If chiResp.StatusCode = 200 Then
                            Dim jsonData As JArray = Newtonsoft.Json.Linq.JArray.Parse(chiResp.BodyStr)
                            For Each obj As JToken In jsonData
                                Dim allowedUsers As HashSet(Of String) = New HashSet(Of String)


                                Dim DoorDeckId As String = obj.Item("id").ToString()
                                Dim req As Chilkat.HttpRequest = Me.CreateHttpRequest(String.Format("device/{0}/users", DoorDeckId), "GET")
                                Dim resp = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, req)

                                ' Parsed without checking the status code, so an error body that
                                ' is not a JSON array throws into the Catch.
                                Dim usrsJson = Newtonsoft.Json.Linq.JArray.Parse(resp.BodyStr)
                                For Each usr In usrsJson
                                    allowedUsers.Add(usr("userId").ToString())
                                Next
                                licensedDevices.Add(DoorDeckId, allowedUsers)
                            Next
                        End If
                    Next
                End If
                UnityUsers = New HashSet(Of String)
                Using db As DbConnection = DbFactory.CreateConnection, com As DbCommand = DbFactory.CreateCommand, adp As DbDataAdapter = DbFactory.CreateDataAdapter

                    db.ConnectionString = DBConnString
                    com.Connection = db
                    com.CommandTimeout = 20
                    db.Open()

                    ' Activation is midnight of the run day. Expiry is 1 January ten years on: a
                    ' run in year Y gives expiry on 1 January of Y+10.
                    Dim nowDate As Date = Date.Now
                    Dim startDate As New Date(nowDate.Year, nowDate.Month, nowDate.Day, 0, 0, 0)
                    Dim endDate As New Date(nowDate.Year + 10, 1, 1, 0, 0, 0)

                    For Each usr In legitUsers
                        Dim isForeign As Boolean = Convert.ToBoolean(usr("foreign"))
                        Dim email As String = usr("email").ToString
                        Dim displayName As String = usr("displayName").ToString
                        Dim doorDeckID As String = usr("userId").ToString
                        UnityUsers.Add(doorDeckID)

                        ' Splits at the first space: "Ann Marie Lee" gives first name "Ann" and
                        ' last name "Marie Lee". With no space, or a space only at index 0, the
                        ' whole display name becomes the first name and the last name stays empty.
                        Dim firstSpaceIx As Integer = displayName.IndexOf(" ")
                        Dim firstName As String = displayName
						If (firstSpaceIx > 0) Then
							firstName = displayName.Substring(0, firstSpaceIx)
						End If
						Dim lastName As String = String.Empty
						If (firstSpaceIx > 0) Then
                            lastName = displayName.Substring(firstSpaceIx + 1)
                            If lastName.Length > LAST_NAME_MAX_LENGTH Then
                                lastName = lastName.Substring(0, LAST_NAME_MAX_LENGTH)
                            End If
                        End If

                        ' An empty display name falls back to the email address, cut to 30
                        ' characters.
                        If String.IsNullOrEmpty(firstName) Then
                            firstName = If(email.Length <= FIRST_NAME_MAX_LENGTH, email, email.Substring(0, FIRST_NAME_MAX_LENGTH))
                        End If

                        ' Finds personnel already linked to this API user id. ExecuteScalar
                        ' returns Nothing when there is no row, and Convert.ToInt32 turns that
                        ' into 0, so 0 means not linked.
                        com.CommandText = "SELECT a.id from personnel a LEFT JOIN personnel_properties b ON a.id = b.personnel_id WHERE b.propName = 'DoorDeckID' AND b.stringValue = @tDoorDeckID;"
                        Dim doorDeckIdParam As IDbDataParameter = com.CreateParameter
                        doorDeckIdParam.ParameterName = "@tDoorDeckID"
                        doorDeckIdParam.Value = doorDeckID
                        com.Parameters.Add(doorDeckIdParam)
                        Dim unityId As Integer = Convert.ToInt32(com.ExecuteScalar())
                        ' Clearing lets the command be reused for the next query. The
                        ' doorDeckIdParam object itself is kept and added again for the link
                        ' inserts.
                        com.Parameters.Clear()
                        If unityId = 0 Then
                            'check if the user is in Unity, matching only on email address
                            com.CommandText = "SELECT id from personnel a WHERE a.e_mail = @tEmail;"
                            Dim emailParam = com.CreateParameter()
                            emailParam.ParameterName = "@tEmail"
                            emailParam.Value = email
                            com.Parameters.Add(emailParam)
                            unityId = Convert.ToInt32(com.ExecuteScalar())
                            com.Parameters.Clear()
                            ' An exact email match is linked by adding the DoorDeckID property
                            ' instead of creating a new person.
                            If unityId <> 0 Then
                                com.CommandText = String.Format("INSERT INTO personnel_properties (personnel_id, propName, stringValue) VALUES ({0}, 'DoorDeckID', @tDoorDeckID);", unityId)
                                com.Parameters.Add(doorDeckIdParam)
                                com.ExecuteNonQuery()
                                com.Parameters.Clear()
                            End If
                        End If

                        'If the user is not in Unity, then insert the user
                        If unityId = 0 Then
                            ' Inserts a new person whose dates are embedded as formatted text. The
                            ' name column gets "first last" rebuilt from the split parts, so a
                            ' display name with no space is stored with a trailing space.
                            com.CommandText = "INSERT into personnel (first_name, last_name, name, e_mail, modified_date, modified_by, activate_date, de_activate_date) " &
                            $" VALUES (@tFirstName, @tLastName, @tDisplayName, @tEmail, " &
                            $"'{startDate:yyyy-MM-dd HH:mm:ss.fff}', 'DoorDeck Sync', '{startDate:yyyy-MM-dd HH:mm:ss.fff}', '{endDate:yyyy-MM-dd HH:mm:ss.fff}');"

                            'Since the value of the first and last names can contain a single quote unescaped, using parameters here to avoid injecting invalid sql
                            Dim firstNameParam As IDbDataParameter = com.CreateParameter
                            firstNameParam.ParameterName = "@tFirstName"
                            firstNameParam.Value = firstName
                            com.Parameters.Add(firstNameParam)

                            Dim lastNameParam As IDbDataParameter = com.CreateParameter
                            lastNameParam.ParameterName = "@tLastName"
                            lastNameParam.Value = lastName
                            com.Parameters.Add(lastNameParam)

                            Dim displayNameParam As IDbDataParameter = com.CreateParameter
                            displayNameParam.ParameterName = "@tDisplayName"
                            displayNameParam.Value = $"{firstName} {lastName}"
                            com.Parameters.Add(displayNameParam)

                            Dim emailParam As IDbDataParameter = com.CreateParameter
                            emailParam.ParameterName = "@tEmail"
                            emailParam.Value = email
                            com.Parameters.Add(emailParam)

                            com.ExecuteNonQuery()

                            com.Parameters.Clear()
                            ' Reads back the new id by matching all four inserted values,
                            ' re-adding the same parameter objects after the Clear. Then it links
                            ' the row through a DoorDeckID property.
                            com.CommandText = "SELECT id from personnel a WHERE a.e_mail = @tEmail AND first_name = @tFirstName AND last_name = @tLastName AND name = @tDisplayName;"
                            com.Parameters.Add(emailParam)
                            com.Parameters.Add(firstNameParam)
                            com.Parameters.Add(lastNameParam)
                            com.Parameters.Add(displayNameParam)


                            unityId = Convert.ToInt32(com.ExecuteScalar())
                            com.Parameters.Clear()
                            com.CommandText = $"INSERT INTO personnel_properties (personnel_id, propName, stringValue) VALUES ({unityId}, 'DoorDeckID', @tDoorDeckID);"
                            com.Parameters.Add(doorDeckIdParam)
                            com.ExecuteNonQuery()
                            com.Parameters.Clear()
                            Console.WriteLine($"No one matching email found. Adding user for : {email}: UserID {doorDeckID}")
                        End If

                        'Check the credentials
                        com.CommandText = $"SELECT count(*) FROM credentials WHERE record_id = '{unityId}' AND status = 1;"
                        ' Counts only active (status = 1) credentials for this person.
                        Dim credCount As Integer = com.ExecuteScalar
                        ' Runs only when the person has no active credential. It takes the next
                        ' record_number (1 when none exist) and first tries the personnel id as
                        ' the credential number. For example, person 57 with records 1 and 2 gets
                        ' record 3 and number "57", unless "57" is already used by anyone.
                        If credCount = 0 Then
                            'DoorDeckID sometimes has -
                            'Draronex not able to handle credentials with '-' so I am going to generate a random number instead
                            Dim HasAdded As Boolean = False
                            Dim chk As String = unityId.ToString
                            com.CommandText = $"SELECT MAX(record_number) FROM credentials WHERE record_id = {unityId};"
                            Dim rNumber = com.ExecuteScalar()
                            Dim recNumber As Integer = If(rNumber Is DBNull.Value, 1, Convert.ToInt32(rNumber) + 1)
                            While Not HasAdded
                                com.CommandText = $"SELECT count(*) FROM credentials WHERE credential_number= '{chk}' ;"
                                Dim matchedCreds As Integer = Convert.ToInt32(com.ExecuteScalar())
                                If matchedCreds = 0 Then
                                    com.CommandText = "INSERT INTO credentials (record_id, record_number, credential_number, facility_code, facility_code_flag, status, activate_date, de_activate_date, modified_date) " &
                                    $"VALUES('{unityId}',{recNumber}, '{chk}','0', '0', '1', " &
                                    $"'{startDate:yyyy-MM-dd HH:mm:ss.fff}','{endDate:yyyy-MM-dd HH:mm:ss.fff}','{startDate:yyyy-MM-dd HH:mm:ss.fff}')"
                                    com.ExecuteNonQuery()
                                    HasAdded = True
                                Else
                                    ' When the number is taken, it tries a random non-negative
                                    ' Integer, turned into text, and loops until an unused one is
                                    ' found.
                                    chk = RandomNumGenerator.Next
                                End If
                            End While
                        End If

                        'Update the devices and access for the user
                        Dim matchingKeys = licensedDevices.Where(Function(kv) kv.Value.Contains(doorDeckID))

                        Dim extLocks = (From vl As KeyValuePair(Of String, HashSet(Of String)) In matchingKeys Select vl.Key).ToArray
                        Dim lockParamNames As New List(Of String)
                        ' Adds one parameter per device id, @tLock0, @tLock1 and so on, for the IN
                        ' list below.
                        For lockIx As Integer = 0 To extLocks.Length - 1
                            Dim lockParam As IDbDataParameter = com.CreateParameter
                            lockParam.ParameterName = $"@tLock{lockIx}"
                            lockParam.Value = extLocks(lockIx)
                            com.Parameters.Add(lockParam)
                            lockParamNames.Add(lockParam.ParameterName)
                        Next
                        ' With no devices, the filter becomes IN (''), which stays valid SQL and
                        ' returns no lock rows.
                        If lockParamNames.Count = 0 Then lockParamNames.Add("''")
                        ' Two statements run in one batch: the licensed devices with their region
                        ' found through the sub-controller and controller, then the person's
                        ' current precision_access rows. Tables(0) and Tables(1) follow that
                        ' order.
                        com.CommandText = "SELECT r.region_id, c.address AS controllerAddress, sc.address AS subcontrollerAddress, d.address as deviceAddress " &
                        "from devices d left join sub_controllers sc on d.sub_controller_address = sc.address " &
                        "LEFT JOIN controllers c ON c.address = sc.controller_address " &
                        "LEFT JOIN regions r ON r.address = c.address " &
                        $"WHERE d.external_id in ({String.Join(",", lockParamNames)});" &
                        $"SELECT * from precision_access WHERE personnel_id = {unityId};"

                        Dim unTables As DataSet = New DataSet
                        adp.SelectCommand = com
                        adp.Fill(unTables)
                        com.Parameters.Clear()

                        Dim dtLocks = unTables.Tables(0)
                        Dim dtAccess = unTables.Tables(1)

                        Dim licensedLocks As New List(Of String)
                        For Each row In dtLocks.Rows
                            licensedLocks.Add(Convert.ToString(row("deviceAddress")))
                        Next
                        Dim existingLocks As New List(Of String)
                        For Each row In dtAccess.Rows
                            existingLocks.Add(Convert.ToString(row("device_Address")))
                        Next

                        ' Set differences decide the changes: licensed {A,B} against existing
                        ' {B,C} adds A and removes C.
                        Dim lockToAdd As List(Of String) = licensedLocks.Except(existingLocks).ToList
                        Dim lockToRemove As List(Of String) = existingLocks.Except(licensedLocks).ToList
						If (lockToRemove.Count > 0) Then
                            com.CommandText = $"DELETE from precision_access WHERE personnel_id = {unityId} AND device_Address in ('{String.Join("','", lockToRemove)}')"
                            com.ExecuteNonQuery()
                        End If

                        For Each extId In lockToAdd
                            ' Takes region_id from the lock row with this device address. A null
                            ' region, left by the LEFT JOINs, cannot convert to Double and ends
                            ' the import through the Catch.
                            Dim regionId As Double = Convert.ToDouble(dtLocks.Select($"deviceAddress = '{extId}'")(0).Item("region_id"))
                            Dim ts As Integer = 2 '2 = Ignore Schedule / Unrestricted Access
                            com.CommandText = $"INSERT into precision_access (personnel_id, device_Address, time_schedule, region_id) VALUES('{unityId}','{extId}', '{ts}', {regionId});"
                            com.ExecuteNonQuery()
                        Next
                    Next

                    'disable Unity users that have been revoked from having access. 
                    com.CommandText = "SELECT personnel_id, stringValue FROM personnel_properties where propName = 'DoorDeckID';"
                    ' Reads every DoorDeckID link and deletes all precision_access rows for links
                    ' whose id was not among this run's foreign users. The personnel row and
                    ' credentials are kept.
                    Dim dtUnityUsers As DataTable = New DataTable
                    adp.Fill(dtUnityUsers)
                    Dim UnityUsersToAdd = New HashSet(Of String)
                    For Each r In dtUnityUsers.Rows
                        Dim doorDeckId = Convert.ToString(r("stringValue"))
                        Dim unityId = Convert.ToString(r("personnel_id"))

                        If Not UnityUsers.Any(Function(z) z.Equals(doorDeckId)) Then
                            'DoorDeck admin has revoked access from this user.
                            'Disable this user in Unity by clearing all rights (Access Level Assisgnments)
                            com.CommandText = $"DELETE from precision_access where personnel_id = {unityId};"
                            com.ExecuteNonQuery()

                        End If
                    Next
                End Using
            Catch ex As Exception
                Console.WriteLine("Error.")
                Console.WriteLine(ex.Message)
                Console.WriteLine(ex.StackTrace)
            Finally
                ' The flag is reset even after an error, so the next import can run.
                ProcessingImport.Reset()
            End Try

        End If
    End Sub

	''' <summary>
	''' Exports database access levels to the API. It lists all devices with their non-foreign users
	''' and admins, then loads ACL definitions and each active person's 32 ACL slots per region.
	''' From these it builds, per email, the set of device external ids the person should open. It
	''' then invites, grants and revokes to match, and finally revokes every remaining non-admin
	''' user who has no access-level row.
	''' </summary>
	Public Sub SyncAccessLevels()
		If Not ProcessingSync.WaitOne(0) Then
			Try
				ProcessingSync.Set()

				Dim DTSets = New DataSet

				Dim dtLocks As DataTable
				Dim dtAccess As DataTable

				Dim unityAccessLevels = New HashSet(Of DoorDeckAccessLevel)
				Dim DoorDeckUsers = New HashSet(Of DoorDeckUser)

				' siteOneUsers maps each lock to the emails of its non-foreign, non-admin users,
				' and siteOneAdmins holds the admins. SiteOneOnlyUsers starts with those users
				' minus the login account and is trimmed as emails are matched below.
				Dim siteOneUsers = New Dictionary(Of DoorDeckLock, HashSet(Of String))
				Dim siteOneAdmins = New Dictionary(Of DoorDeckLock, HashSet(Of String))
				Dim siteTwoSet = New HashSet(Of DoorDeckLock)
				Dim SiteOneOnlyUsers As New HashSet(Of String)

				CheckBearerToken()
				' Exiting inside the Try still runs the Finally, so the flag is reset.
				If String.IsNullOrEmpty(Me.BearerToken) Then Exit Sub

				Dim chiHttp As New Chilkat.Http()
				Dim chiReq As Chilkat.HttpRequest = Me.CreateHttpRequest("device", "GET")
				Dim chiResp As Chilkat.HttpResponse = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, chiReq)
				' When the device list fails, the lock maps stay empty. Users are still invited
				' below, but nothing is granted or revoked.
				If chiResp.StatusCode = 200 Then
					Dim jsonData As JArray = Newtonsoft.Json.Linq.JArray.Parse(chiResp.BodyStr)
					For Each obj As JToken In jsonData
						Dim lockId As String = obj.Item("id")
						Dim lockName As String = obj.Item("name")

						Dim outLock As New DoorDeckLock With {
							.Name = lockName,
							.LockID = lockId
						}

						Console.WriteLine($"Getting users for Lock {outLock.Name} with LockID [{outLock.LockID}]...")
						Dim usrReq As Chilkat.HttpRequest = Me.CreateHttpRequest(String.Format("device/{0}/users", lockId), "GET")
						Dim usrResp = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, usrReq)

						Dim tmpUsers = New HashSet(Of String)
						Dim tmpAdmins = New HashSet(Of String)
						Dim usrsJson = Newtonsoft.Json.Linq.JArray.Parse(usrResp.BodyStr)
						For Each usr In usrsJson
							Dim usrEmail As String = usr("email").ToString
							Dim foreignUser As Boolean = Convert.ToBoolean(usr("foreign"))
							Dim isAdmin As Boolean = Convert.ToString(usr("role")).Equals("admin", StringComparison.CurrentCultureIgnoreCase)
							' Foreign users are ignored entirely. A non-foreign admin is only
							' recorded as an admin of the lock. The role is compared without
							' regard to case.
							If Not foreignUser And Not isAdmin Then
								Dim dcUser As New DoorDeckUser With {
								.Email = usrEmail,
								.PublicKey = usr("publicKey").ToString,
								.UserID = usr("userId").ToString
								}
								DoorDeckUsers.Add(dcUser)
								tmpUsers.Add(usrEmail)
								' The login account is left out so the final pass never removes it
								' from a lock.
								If Not usrEmail.Equals(Me.Username, StringComparison.InvariantCultureIgnoreCase) Then
									SiteOneOnlyUsers.Add(usrEmail)
								End If
							ElseIf Not foreignUser And isAdmin Then
								tmpAdmins.Add(usrEmail)
							End If
						Next

						siteOneAdmins.Add(outLock, tmpAdmins)
						siteOneUsers.Add(outLock, tmpUsers)
					Next
				End If

				Using db As DbConnection = DbFactory.CreateConnection, com As DbCommand = DbFactory.CreateCommand, adp As DbDataAdapter = DbFactory.CreateDataAdapter
					db.ConnectionString = DBConnString
					com.Connection = db
					com.CommandTimeout = 20
					db.Open()

					' The first result maps each ACL, directly or through its acrg group, to
					' devices that have an external id. The second returns active personnel with
					' an email, their region, and acl1 to acl32.
					com.CommandText = "SELECT a.region_id, a.acl_id, b.acrg_id, a.time_schedule, a.device_address AS da1, b.device_address AS da2, ad.description, d.External_ID, d.description AS devDescription " &
					"FROM acl a left outer JOIN acrg b ON a.region_id = b.region_id AND a.acrg_id = b.acrg_id " &
					"JOIN acl_descriptions ad ON a.acl_id = ad.acl_id AND a.region_id = ad.region_id " &
					"LEFT JOIN devices d ON (a.device_address = d.address OR b.device_address = d.address) " &
					"WHERE d.external_id IS NOT NULL ORDER BY region_id, acl_id,acrg_id;" &
					"SELECT p.id, p.e_mail, pr.region, pr.acl1, pr.acl2, pr.acl3, pr.acl4, pr.acl5, pr.acl6, pr.acl7, pr.acl8, pr.acl9, pr.acl10, " &
					"pr.acl11, pr.acl12, pr.acl13, pr.acl14, pr.acl15, pr.acl16, pr.acl17, pr.acl18, pr.acl19, pr.acl20, " &
					"pr.acl21, pr.acl22, pr.acl23, pr.acl24, pr.acl25, pr.acl26, pr.acl27, pr.acl28, pr.acl29, pr.acl30, " &
					"pr.acl31, pr.acl32 " &
					"FROM personnel p LEFT JOIN personnel_rec pr ON p.id = pr.record_id " &
					"where p.e_mail is not null " &
					"and pr.region is not null " &
					"and user_flag % 2 = 1;"

					adp.SelectCommand = com
					adp.Fill(DTSets)

					dtLocks = DTSets.Tables(0)
					dtAccess = DTSets.Tables(1)
				End Using

				' Builds one access level per (acl_id, region) pair, found by linear search. Rows
				' for the same pair merge their external device ids.
				For Each row As DataRow In dtLocks.Rows
					Dim AclId = Convert.ToInt32(row("acl_id"))
					Dim regionId = Convert.ToInt32(row("region_id"))
					Dim da1 As String = If(row("da1") Is DBNull.Value, String.Empty, row("da1"))
					Dim da2 As String = If(row("da2") Is DBNull.Value, String.Empty, row("da2"))
					Dim externalId = If(row("external_id") Is DBNull.Value, String.Empty, row("external_id"))

					Dim accessLevel As DoorDeckAccessLevel = unityAccessLevels.FirstOrDefault(Function(z) z.AclID = AclId And z.Region = regionId)
					If accessLevel Is Nothing Then
						accessLevel = New DoorDeckAccessLevel With {
							.AclID = AclId,
							.Region = regionId
						}
						unityAccessLevels.Add(accessLevel)
					End If
					If Not String.IsNullOrEmpty(externalId) Then accessLevel.DoorDeckIds.Add(externalId)


				Next

				' Maps each lower-cased email to the union of device ids over all of that person's
				' regions and ACL slots. For example, region 1 with acl1 = 3 and the other slots
				' zero yields the ids of level (3, 1). Null or non-positive slots add nothing.
				Dim AccessLevels = New Dictionary(Of String, HashSet(Of String))

				For Each emplRow As DataRow In dtAccess.Rows
					Dim region = Convert.ToInt32(emplRow("region"))
					Dim eml As String = Convert.ToString(emplRow("e_mail")).ToLower
					Dim listOfDoorDeckIds As HashSet(Of String)
					' A person with several personnel_rec rows for different regions adds to the
					' same set.
					If Not AccessLevels.ContainsKey(eml) Then
						listOfDoorDeckIds = New HashSet(Of String)
						AccessLevels.Add(eml, listOfDoorDeckIds)
					Else
						listOfDoorDeckIds = AccessLevels(eml)
					End If

					For i As Integer = 1 To 32
						If Not emplRow($"acl{i}") Is DBNull.Value Then
							Dim ACL As Integer = Convert.ToInt32(emplRow($"acl{i}"))
							If ACL > 0 Then
								' lookup the access level
								Dim accessLevel As DoorDeckAccessLevel = unityAccessLevels.FirstOrDefault(Function(z) z.AclID = ACL And z.Region = region)
								If Not accessLevel Is Nothing Then
									listOfDoorDeckIds.UnionWith(accessLevel.DoorDeckIds)
								End If
							End If
						End If
					Next
				Next

				For Each row In AccessLevels
					Dim userEmail As String = row.Key
					Dim listOfDeviceIds As HashSet(Of String) = row.Value

					' The match is exact and case-sensitive against the email as the API returned
					' it. A miss invites the address and fetches that user's record to get the
					' public key.
					Dim existingDoorDeckUser As DoorDeckUser = DoorDeckUsers.FirstOrDefault(Function(z) z.Email.Equals(userEmail))
					If existingDoorDeckUser Is Nothing Then
						Dim doorDeckId As String = InviteUser(userEmail)
						Dim cReq As Chilkat.HttpRequest = CreateHttpRequest($"user/{doorDeckId}", "GET")
						Dim usrResp = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, cReq)

						Dim usrObj = Newtonsoft.Json.Linq.JObject.Parse(usrResp.BodyStr)
						Dim devices = usrObj("devices")
						existingDoorDeckUser = New DoorDeckUser With {
						.Email = userEmail,
						.PublicKey = usrObj("publicKey").ToString,
						.UserID = doorDeckId
					}
						DoorDeckUsers.Add(existingDoorDeckUser)
					End If

					' For each lock: grant when the person's level includes it and they are
					' neither a user nor an admin there; revoke when the level excludes it and
					' they are a plain user there. Admins are never revoked here.
					For Each prm In siteOneUsers.Keys
						'Check the user list for this lock. If the user is not allowed access, revoke their key
						Dim usrsList = siteOneUsers(prm)
						Dim lckAdminsList = siteOneAdmins(prm)
						If listOfDeviceIds.Contains(prm.LockID) And Not usrsList.Contains(userEmail) And Not lckAdminsList.Contains(userEmail) Then
							ShareRequest(existingDoorDeckUser, prm.LockID)
							Console.WriteLine($"Giving Access to Email : {userEmail}; for Lock : {prm.Name}; Lock ID : {prm.LockID} ")
						ElseIf Not listOfDeviceIds.Contains(prm.LockID) And usrsList.Contains(userEmail) Then
							UnshareRequest(existingDoorDeckUser, prm.LockID)
							Console.WriteLine($"Revoking Access to Email : {userEmail}; for Lock : {prm.Name}")
						End If
					Next
					' Emails left in SiteOneOnlyUsers after this loop have no access-level entry
					' in this run.
					SiteOneOnlyUsers.Remove(userEmail)
				Next

				' we have the access levels setup

				' now remove any remaining users granted access via the 
				' access API but not in the access level list

				For Each email In SiteOneOnlyUsers
					' Revokes these users from every lock that lists them. The DoorDeckUser exists
					' because only users added to DoorDeckUsers were put in SiteOneOnlyUsers.
					Dim doorDeckUser As DoorDeckUser = DoorDeckUsers.FirstOrDefault(Function(z) z.Email.Equals(email))

					For Each locks In siteOneUsers
						Dim allowedusrs = locks.Value
						If allowedusrs.Any(Function(s) s.Equals(email, StringComparison.InvariantCultureIgnoreCase)) Then
							UnshareRequest(doorDeckUser, locks.Key.LockID)
						End If
					Next
				Next

			Catch ex As Exception
				Console.WriteLine("Error.")
				Console.WriteLine(ex.Message)
				Console.WriteLine(ex.StackTrace)
			Finally
				' Reset in Finally so a failed sync does not block later ones.
				ProcessingSync.Reset()
			End Try
		Else
			Console.WriteLine("Not running sync because it is already running.")
		End If
	End Sub


	''' <summary>
	''' Pushes one personnel id's access to the API. It collects the lower-cased external ids of the
	''' person's ACLs, resolves their API id by inviting the email, then compares with the devices
	''' the API reports: extra devices are unshared and missing ones are shared. For example, wanted
	''' {a, b} against current {b, c} unshares c and shares a.
	''' </summary>
	Public Sub SingleUser(ByVal userid As String)
		CheckBearerToken()
		Dim chiHttp As New Chilkat.Http()


		If Not String.IsNullOrEmpty(Me.BearerToken) Then
			Dim DTSets = New DataSet
			Dim dtAccess As DataTable = New DataTable
			Dim dtLocks As DataTable = New DataTable

			Using db As DbConnection = DbFactory.CreateConnection(), com As DbCommand = DbFactory.CreateCommand(), adp As DbDataAdapter = DbFactory.CreateDataAdapter()


				db.ConnectionString = DBConnString
				com.Connection = db
				com.CommandTimeout = 20
				db.Open()

				com.CommandText = "SELECT a.region_id, a.acl_id, b.acrg_id, a.time_schedule, a.device_address AS da1, " &
				"b.device_address AS da2, ad.description, d.External_ID, d.description AS devDescription " &
				"FROM acl a left outer JOIN acrg b ON a.region_id = b.region_id AND a.acrg_id = b.acrg_id " &
				"JOIN acl_descriptions ad ON a.acl_id = ad.acl_id AND a.region_id = ad.region_id " &
				"LEFT JOIN devices d ON (a.device_address = d.address OR b.device_address = d.address) " &
				"WHERE d.external_id IS NOT NULL ORDER BY region_id, acl_id,acrg_id;" &
				"SELECT p.id, p.e_mail, pr.region, pr.acl1, pr.acl2, pr.acl3, pr.acl4, pr.acl5, pr.acl6, pr.acl7, pr.acl8, pr.acl9, pr.acl10, " &
				"pr.acl11, pr.acl12, pr.acl13, pr.acl14, pr.acl15, pr.acl16, pr.acl17, pr.acl18, pr.acl19, pr.acl20, " &
				"pr.acl21, pr.acl22, pr.acl23, pr.acl24, pr.acl25, pr.acl26, pr.acl27, pr.acl28, pr.acl29, pr.acl30, " &
				"pr.acl31, pr.acl32 " &
				"FROM personnel p LEFT JOIN personnel_rec pr ON p.id = pr.record_id where p.e_mail is not null and user_flag % 2 = 1 AND p.id=@tUserId;"

				' The id is passed as a parameter into the second statement, which filters to that
				' one person.
				Dim userIdParam As IDbDataParameter = com.CreateParameter
				userIdParam.ParameterName = "@tUserId"
				userIdParam.Value = userid
				com.Parameters.Add(userIdParam)

				adp.SelectCommand = com

				adp.Fill(DTSets)

				dtLocks = DTSets.Tables(0)
				dtAccess = DTSets.Tables(1)
			End Using
			' No matching personnel row means there is nothing to sync.
			If (dtAccess.Rows.Count = 0) OrElse String.IsNullOrEmpty(Convert.ToString(dtAccess.Rows(0))) Then
				Exit Sub 'there is no matching user. 
			End If

			Dim emplRow As DataRow = dtAccess.Rows(0)
			Dim eml As String = Convert.ToString(emplRow("e_mail"))
			Dim listOfDoorDeckIds As HashSet(Of String) = New HashSet(Of String)


			For Each row In dtAccess.Rows
				Dim region = Convert.ToInt32(row("region"))
				For i As Integer = 1 To 32
					' This method has no Catch, so a null region or ACL slot throws out to the
					' caller. That happens, for example, for a person without a personnel_rec row,
					' whom the LEFT JOIN still returns.
					Dim ACL As Integer = row($"acl{i}")
					If ACL > 0 Then
						' DataTable.Select filters the loaded ACL rows in memory by region and ACL
						' number.
						Dim dlRows As DataRow() = dtLocks.Select($"region_id = {region} AND acl_id = {ACL}")
						For Each dlRow In dlRows
							If Not dlRow("External_ID") Is DBNull.Value Then
								Dim Ext_Id = Convert.ToString(dlRow("External_ID")).ToLower()

								listOfDoorDeckIds.Add(Ext_Id)
							End If
						Next
					End If
				Next
			Next

			' InviteUser doubles as an id lookup; it returns the id for an existing user as well
			' as a new one.
			Dim doorDeckId As String = Me.InviteUser(eml)
			Dim usrreq As Chilkat.HttpRequest = Me.CreateHttpRequest($"user/{doorDeckId}", "GET")
			Dim resp = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, usrreq)
			If resp.StatusCode = 200 Then
				Dim usrObj = Newtonsoft.Json.Linq.JObject.Parse(resp.BodyStr)
				Dim devices = usrObj("devices")

				Dim existingDoorDeckUser As DoorDeckUser = New DoorDeckUser With {
					.Email = eml,
					.PublicKey = usrObj("publicKey").ToString,
					.UserID = doorDeckId
				}

				'remove access to unauthorized devices
				For Each dev In devices
					' Lower-cased so it compares with the lower-cased ids collected above.
					Dim devId As String = dev("deviceId").ToString.ToLower
					If Not listOfDoorDeckIds.Contains(devId) Then
						Me.UnshareRequest(existingDoorDeckUser, devId)

					Else
						' Removing matched devices leaves only the ones still to be shared.
						listOfDoorDeckIds.Remove(devId)
					End If
				Next

				'add access to authorized devices. 
				For Each id In listOfDoorDeckIds
					ShareRequest(existingDoorDeckUser, id)
				Next
			End If
		End If
	End Sub


	''' <summary>
	''' Removes a user, found by email, from every device where their role is not admin. Only the
	''' API is changed, not the database. A failed user lookup does nothing.
	''' </summary>
	Public Sub DeleteUser(ByVal email As String)
		CheckBearerToken()

		Dim chiHttp As New Chilkat.Http()


		If Not String.IsNullOrEmpty(Me.BearerToken) Then
			Dim doorDeckId As String = Me.InviteUser(email)
			Dim chiReq As Chilkat.HttpRequest = Me.CreateHttpRequest($"user/{doorDeckId}", "GET")
			Dim chiResp = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, chiReq)
			If chiResp.StatusCode = 200 Then
				Dim usrObj As JObject = Newtonsoft.Json.Linq.JObject.Parse(chiResp.BodyStr)
				Dim devices As JArray = DirectCast(usrObj("devices"), JArray)

				Dim specifiedUser As DoorDeckUser = New DoorDeckUser With {
				.Email = email,
				.PublicKey = usrObj("publicKey").ToString,
				.UserID = doorDeckId
			}

				For Each devObj In devices
					Dim usrDev As JObject = devObj
					If Not Convert.ToString(usrDev("role")).Equals("admin", StringComparison.CurrentCultureIgnoreCase) Then
						Dim lck As String = usrDev("deviceId").ToString.ToLower
						Me.UnshareRequest(specifiedUser, lck)
					End If
				Next
			End If
		End If

	End Sub

	''' <summary>
	''' Returns the parsed site array, or Nothing after logging the status on a non-200 reply.
	''' Request or parse exceptions are not caught here and reach the caller's Catch.
	''' </summary>
	Private Function GetSites() As JArray
		Dim sites As JArray = Nothing

		Dim chiHttp As New Chilkat.Http()
		Dim chiReq As Chilkat.HttpRequest = Me.CreateHttpRequest("site", "GET")
		Dim chiResp As Chilkat.HttpResponse = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, chiReq)

		If chiResp.StatusCode = 200 Then
			sites = Newtonsoft.Json.Linq.JArray.Parse(chiResp.BodyStr)
		Else
			Console.WriteLine("GetSites()- Could not retrieve site list")
			Console.WriteLine($"GetSites() - Status Code [{chiResp.StatusCode}]")
		End If
		Return sites
	End Function

	''' <summary>
	''' Posts an invite for the email and returns the id from the reply. It returns an empty string
	''' on any other status or an exception, logging either case.
	''' </summary>
	Private Function InviteUser(ByVal emailToAdd As String) As String
		Dim outStr As String = String.Empty

		Try
			Dim chiHttp As New Chilkat.Http()
			Dim chiRequest As Chilkat.HttpRequest = Me.CreateHttpRequest(String.Format("share/invite/{0}", emailToAdd), "POST")
			Dim chiResp As Chilkat.HttpResponse = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, chiRequest)

			If chiResp.StatusCode = 200 Then
				outStr = Newtonsoft.Json.Linq.JObject.Parse(chiResp.BodyStr)("id").ToString
			Else
				Console.WriteLine(String.Format("Could not get id for email address : {0}", emailToAdd))
			End If
		Catch ex As Exception
			Console.WriteLine($"Could not invite user -  {emailToAdd}")
		End Try

		Return outStr
	End Function

	''' <summary>
	''' Grants a lock to a user by posting a compact RS256 JWT signed with PrivateKey as the request
	''' body. The claims are iss = admin id, sub = lock id and a short validity window, and the
	''' operation is ADD_USER with the user's public key, id and role USER. Status 204 or 202 counts
	''' as success; all else is logged.
	''' </summary>
	Private Sub ShareRequest(ByVal ddUser As DoorDeckUser, ByVal lockId As String)
		Try
			Dim chiHttp As New Chilkat.Http()
			Dim chiRequest As Chilkat.HttpRequest = Me.CreateHttpRequest($"device/{lockId}/execute", "POST")
			Dim chiJwt = New Chilkat.Jwt


			Dim jsonHeader As JObject = New JObject(New JProperty("alg", "RS256"), New JProperty("typ", "JWT"))

			Dim op As JObject = New JObject(New JProperty("type", "ADD_USER"), New JProperty("publicKey", ddUser.PublicKey),
			New JProperty("user", ddUser.UserID), New JProperty("role", "USER"))
			' GenNumericDate(0) gives the current Unix time in seconds. At 1,000,000 the token has
			' nbf 999,990, iat 1,000,000 and exp 1,000,060.
			Dim NumericDate As Integer = chiJwt.GenNumericDate(0)
			Dim jsonPayload As JObject = New JObject(New JProperty("iss", Me.DoorDeckAdminID), New JProperty("sub", lockId),
			New JProperty("nbf", NumericDate - 10), New JProperty("iat", NumericDate), New JProperty("exp", NumericDate + 60),
													 New JProperty("operation", op))

			Dim ajwt = chiJwt.CreateJwtPk(jsonHeader.ToString(Newtonsoft.Json.Formatting.None), jsonPayload.ToString(Newtonsoft.Json.Formatting.None), Me.PrivateKey)

			chiRequest.LoadBodyFromString(ajwt, "utf-8")
			Dim chiResp As Chilkat.HttpResponse = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, chiRequest)
			If chiResp.StatusCode = 204 Or chiResp.StatusCode = 202 Then
				Console.WriteLine($"Added {ddUser.Email} to Lock with LockID {lockId}")
			Else
				Console.WriteLine($"Didn't work. Status Code : {chiResp.StatusCode}")
			End If
		Catch ex As Exception
			Console.WriteLine($"ShareRequest() Error - email:[{ddUser.Email}]; lockid [{lockId}]")
			Console.WriteLine(ex.Message)
			Console.WriteLine(ex.StackTrace)
		End Try
	End Sub

	''' <summary>
	''' Builds the same signed envelope as ShareRequest, with a REMOVE_USER operation listing the
	''' single user id. Its request is assembled by hand with the same verb, content type and bearer
	''' header that CreateHttpRequest would set. Status 200, 202 or 204 counts as success.
	''' </summary>
	Private Sub UnshareRequest(ByVal ddUser As DoorDeckUser, ByVal lockId As String)
		Try
			Dim chiHttp As New Chilkat.Http()
			Dim chiRequest As New Chilkat.HttpRequest With {
			.HttpVerb = "POST",
			.Path = $"device/{lockId}/execute",
			.ContentType = "application/json; charset=utf-8"
		}
			chiRequest.AddHeader("Authorization", String.Format("Bearer {0}", Me.BearerToken))

			Dim chiJwt = New Chilkat.Jwt

			Dim jsonHeader As JObject = New JObject(New JProperty("alg", "RS256"), New JProperty("typ", "JWT"))

			Dim op As JObject = New JObject(New JProperty("type", "REMOVE_USER"), New JProperty("users", New String() {ddUser.UserID}))
			Dim NumericDate As Integer = chiJwt.GenNumericDate(0)
			Dim jsonPayload As JObject = New JObject(New JProperty("iss", Me.DoorDeckAdminID), New JProperty("sub", lockId),
			New JProperty("nbf", NumericDate - 10), New JProperty("iat", NumericDate), New JProperty("exp", NumericDate + 60),
													 New JProperty("operation", op))

			Dim ajwt = chiJwt.CreateJwtPk(jsonHeader.ToString(Newtonsoft.Json.Formatting.None), jsonPayload.ToString(Newtonsoft.Json.Formatting.None), Me.PrivateKey)

			chiRequest.LoadBodyFromString(ajwt, "utf-8")

			Dim chiResp As Chilkat.HttpResponse = chiHttp.SynchronousRequest(Me.DOORDECK_ADDRESS, Me.DOORDECK_PORT, True, chiRequest)
			If chiResp.StatusCode = 200 Or chiResp.StatusCode = 202 Or chiResp.StatusCode = 204 Then
				Console.WriteLine($"Removed {ddUser.Email} from Lock with LockID {lockId}")
			Else
				Console.WriteLine($"Didn't work. Status Code : {chiResp.StatusCode}")
			End If
		Catch ex As Exception
			Console.WriteLine($"UnshareRequest() Error - email:[{ddUser.Email}]; lockid [{lockId}]")
			Console.WriteLine(ex.Message)
			Console.WriteLine(ex.StackTrace)
		End Try
	End Sub

	''' <summary>
	''' Reads the bearer token when the request is built, so a request built before a token change
	''' keeps the old value. An empty token produces the header "Bearer " with nothing after it.
	''' </summary>
	Private Function CreateHttpRequest(ByVal path As String, ByVal operation As String) As Chilkat.HttpRequest
		Dim outReq As New Chilkat.HttpRequest With {
			.HttpVerb = operation,
			.Path = path,
			.ContentType = "application/json; charset=utf-8"
		}
		outReq.AddHeader("Authorization", String.Format("Bearer {0}", Me.BearerToken))
		Return outReq
	End Function
End Class
