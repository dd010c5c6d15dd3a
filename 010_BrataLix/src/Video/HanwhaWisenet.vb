' Connects the camera pages to a video management server's REST API, building live and recorded
' player script calls, PTZ requests and preset lists for a camera address. Each override looks up
' the camera's LocationId in the devices table and puts it into URLs aimed at
' ServerAddress:ServerPort. Two credentials are kept as instance state. AuthToken is a base64 hash
' made by GetAuthKey and sent as the auth query parameter on media URLs. AccessToken is a bearer
' token made by GetAccessToken, cached in hardware_properties and sent in the Authorization header
' on ptz calls. Both helpers swallow their errors, so a caller can go on with a stale or empty
' token.
Imports System
Imports System.Data.Common
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports ChilkatDtoNet452 = Chilkat
Imports IS2000_Library
Imports Newtonsoft.Json.Linq

Namespace Video

    Friend Class HanwhaWisenet
        Inherits BaseWebVms

#Region " Constants "

        ''' <summary>
        ''' Relative pan/tilt step that PtzCommand adds or subtracts for each direction; the server
        ''' treats the values as relative moves, not as absolute positions.
        ''' </summary>
        Private Shared ReadOnly MOVE_INCREMENT As Double = 0.02
        Private Shared ReadOnly ZOOM_INCREMENT As Double = 0.02
        ''' <summary>
        ''' Declared without an As clause, so the field is typed Object; PtzPreset doubles it to 0.2
        ''' through late binding.
        ''' </summary>
        Private Shared ReadOnly MOVE_SPEED = 0.1
#End Region

#Region " Constructors "

        ''' <summary>
        ''' Both tokens start as empty strings rather than Nothing, because GetAccessToken calls
        ''' AccessToken.Equals and both tokens are placed into URLs.
        ''' </summary>
        Public Sub New()
            AccessToken = String.Empty
            AuthToken = String.Empty
        End Sub

#End Region

#Region " Properties "
        ''' <summary>
        ''' Bearer token for the REST API, loaded from or saved to hardware_properties by
        ''' GetAccessToken.
        ''' </summary>
        Private Property AccessToken As String

        ''' <summary>
        ''' Base64 hash from GetAuthKey, placed in the auth query parameter of every media URL.
        ''' </summary>
        Private Property AuthToken As String

#End Region

#Region " Private Functions "

        Private Shared Sub AddParameter(command As DbCommand, name As String, value As Object)
            Dim parameter = command.CreateParameter()
            parameter.ParameterName = name
            parameter.Value = value
            command.Parameters.Add(parameter)
        End Sub

        ''' <summary>
        ''' Leaves AuthToken unchanged when getNonce does not return 200 or when any step throws, so
        ''' callers then build URLs with the previous value or an empty one.
        ''' </summary>
        Private Sub GetAuthKey()
            ' Need to hash the provided credentials. First step is to issue a "GET /api/getNonce" request. The response to the GET request will contain two pieces of data in the nonce and realm properties. You will need this data to hash the users credentials. The steps are as follows:

            'MD5 hash of the concatenated string of "username:realm:password".
            'MD5 hash of the string "GET:".
            'MD5 hash of the concatenated hashes from step 1, step 2 and the nonce.

            'The calculated values will be used to create a hash value in the following format: "username:nonce:hashResponse".  This value is base64 encoded.
            Try
                'Step 1. first get nonce
                Dim getNonceUrl As String = $"https://{ServerAddress}:{ServerPort}/api/getNonce"
                ' Sends the configured login and password on the nonce request itself; the nonce
                ' and realm from the reply are then used for the hash below.
                Dim get_nonce_http As New ChilkatDtoNet452.Http() With {.Login = Username, .Password = Password}
                Dim response As String = get_nonce_http.QuickGetStr(getNonceUrl)
                If get_nonce_http.LastStatus = 200 Then
                    Dim jsonNonce As JObject = Newtonsoft.Json.Linq.JObject.Parse(response)
                    ' Both values are read from the "reply" object; if a key is missing, the value
                    ' becomes Nothing and is put into the hash input as an empty string.
                    Dim nonce As String = CType(jsonNonce("reply")("nonce"), String)
                    Dim realm As String = CType(jsonNonce("reply")("realm"), String)

                    Using md5Hash As System.Security.Cryptography.MD5 = MD5.Create()
                        ' The username is lowercased here but keeps its original case in
                        ' hashResponse below; the server must see the two forms consistently.
                        Dim hashBytes = md5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes($"{Username.ToLower()}:{realm}:{Password}"))
                        Dim hash1 = GetByteString(hashBytes)

                        ' This input is fixed, so hash2 is the same on every call.
                        Dim hash2Bytes = md5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes($"GET:"))
                        Dim hash2 = GetByteString(hash2Bytes)

                        ' hash1 and hash2 are 32-character lowercase hex strings from
                        ' GetByteString, joined around the nonce with colons.
                        Dim hash3Bytes = md5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes($"{hash1}:{nonce}:{hash2}"))
                        Dim hash3 = GetByteString(hash3Bytes)

                        Dim hashResponse = $"{Username}:{nonce}:{hash3}"
                        ' For user "op" and nonce "n1", the encoded text is "op:n1:" followed by
                        ' the 32 hex characters of hash3.
                        AuthToken = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(hashResponse))
                    End Using

                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Reuses a cached bearer token when the server still accepts it, and logs in again only
        ''' when it does not. The cache row in hardware_properties is keyed by
        ''' "DriverId.ControllerId" with propName AccessToken. A fresh token is written back,
        ''' updating the row or inserting one. Exceptions are swallowed, so AccessToken may end up
        ''' empty.
        ''' </summary>
        Private Sub GetAccessToken()
            Try

                Dim apiResource As String = $"https://{ServerAddress}:{ServerPort}/rest/v2/login/sessions"

                ' With DriverId 3 and ControllerId 7, the key is "3.7". This key is per
                ' controller, not per camera, so every camera on the controller shares one token.
                Dim dvcId As String = $"{DriverId}.{ControllerId}"
                Dim hanwhaLoginHttp As New ChilkatDtoNet452.Http()

                Using dbConn = DbFactory.CreateConnection()
                    Using dbComm = DbFactory.CreateCommand()
                        Using dataAdapter = DbFactory.CreateDataAdapter()
                            dbConn.ConnectionString = DBConnString
                            dbComm.Connection = dbConn
                            dbComm.CommandTimeout = 20

                            dbConn.Open()
                            AddParameter(dbComm, "@address", dvcId)
                            dbComm.CommandText = "SELECT blobval FROM hardware_properties where address = @address AND propName='AccessToken'"
                            ' ExecuteScalar returns Nothing when no row matches, which leads to an
                            ' empty token and a fresh login.
                            Dim refreshTokenTemp = dbComm.ExecuteScalar()
                            Dim refreshToken = String.Empty
                            If refreshTokenTemp Is Nothing Then
                                refreshToken = String.Empty
                            Else
                                ' The token is stored as ASCII bytes in blobval, which matches the
                                ' string written as @token below.
                                refreshToken = Encoding.ASCII.GetString(CType(refreshTokenTemp, Byte()))
                            End If
                            If Not AccessToken.Equals(refreshToken) Then
                                AccessToken = refreshToken
                            End If

                            ' The Bearer header is added with AddQuickHeader on hanwhaLoginHttp,
                            ' and that same object then sends the login POST further down.
                            If Not String.IsNullOrEmpty(AccessToken) Then
                                hanwhaLoginHttp.AddQuickHeader("Authorization", $"Bearer {AccessToken}")

                                ' A 200 from sessions/current means the cached token still works,
                                ' so the method returns without logging in or writing to the
                                ' database.
                                hanwhaLoginHttp.QuickGetStr($"https://{ServerAddress}:{ServerPort}/rest/v2/login/sessions/current")
                                If hanwhaLoginHttp.LastStatus = 200 Then
                                    Return
                                Else
                                    ' The rejected token is cleared, so if the login below fails,
                                    ' callers send an empty bearer value.
                                    AccessToken = String.Empty
                                End If
                            End If
                            Dim credentials As New JObject

                            credentials.Add(New JProperty("username", Username))
                            credentials.Add(New JProperty("password", Password))

                            Dim json = credentials

                            ' The body is a JSON object with username and password, for example
                            ' {"username":"op","password":"..."}.
                            Dim accessTokenResponse As ChilkatDtoNet452.HttpResponse = hanwhaLoginHttp.PostJson2(apiResource, "application/json", json.ToString())

                            If accessTokenResponse.StatusCode = 200 Then

                                Dim obj As JObject = Newtonsoft.Json.Linq.JObject.Parse(accessTokenResponse.BodyStr)

                                ' If the reply has no "token" field, ToString throws on Nothing
                                ' and the exception handler leaves AccessToken empty.
                                Dim newToken As String = obj("token").ToString()
                                AccessToken = newToken
                                ' Reuses the @address parameter added earlier; the count decides
                                ' whether to update or insert, so there is at most one cached row
                                ' per key.
                                dbComm.CommandText = "SELECT COUNT(*) FROM hardware_properties WHERE address = @address AND propName='AccessToken';"
                                Dim exists As Integer = Convert.ToInt32(dbComm.ExecuteScalar())
                                ' @token is added only after the count query, because that SELECT
                                ' does not use it.
                                AddParameter(dbComm, "@token", AccessToken)
                                If exists > 0 Then
                                    dbComm.CommandText = "UPDATE hardware_properties SET blobval = @token WHERE address = @address AND propName='AccessToken';"
                                Else
                                    dbComm.CommandText = "INSERT INTO hardware_properties (address, propname, blobval) VALUES (@address, 'AccessToken', @token);"
                                End If
                                dbComm.ExecuteNonQuery()
                            Else
                                Console.WriteLine($"Could not get a token for Controller [{ControllerId}], UserName :{Username}; Reason : {hanwhaLoginHttp.LastErrorText}")
                            End If
                        End Using
                    End Using
                End Using

            Catch ex As Exception
            End Try
        End Sub

#End Region

#Region " Overridden Functions "

        ''' <summary>
        ''' Returns a JavaScript call, InitLivePlayer("&lt;media url&gt;","&lt;base64
        ''' metadata&gt;");. It returns an empty string when the camera has no LocationId or when
        ''' anything throws. The metadata holds cameraAddress and, for PTZ cameras, the
        ''' pan/tilt/zoom flags and a preset list fetched from the server.
        ''' </summary>
        Friend Overrides Function GetLiveJson(cameraAddress As String) As String
            Dim locationId = ""
            Dim liveUrl As String = String.Empty
            Dim ptzCapabilitiesString As String = String.Empty
            Dim capabilities As PtzCapabilities = PtzCapabilities.None
            Dim videoObj As New JObject()

            Dim cameraMetadata As String = String.Empty

            ' AuthToken goes into the media URL and AccessToken is used for the preset request, so
            ' both are refreshed first.
            GetAuthKey()
            GetAccessToken()

            Try
                Using dbConn = DbFactory.CreateConnection()
                    Using dbComm = DbFactory.CreateCommand()

                        Using dataAdapter = DbFactory.CreateDataAdapter()
                            dbConn.ConnectionString = DBConnString
                            dbComm.Connection = dbConn
                            dbComm.CommandTimeout = 20

                            dbConn.Open()

                            ' This @address is the camera address and is reused by the
                            ' ptzCapabilities query below.
                            AddParameter(dbComm, "@address", cameraAddress)
                            dbComm.CommandText = "SELECT LocationId FROM devices where address = @address;"
                            locationId = Convert.ToString(dbComm.ExecuteScalar())
                            If Not String.IsNullOrEmpty(locationId) Then

                                dbComm.CommandText = "SELECT stringval FROM hardware_properties WHERE address=@address AND propName='ptzCapabilities';"
                                Dim ptz = dbComm.ExecuteScalar()
                                videoObj.Add(New JProperty("cameraAddress", cameraAddress))
                                If ptz <> Nothing Then
                                    ptzCapabilitiesString = IIf(ptz = Nothing, String.Empty, Convert.ToString(ptz))
                                    ' Enum.Parse accepts a name, a comma list such as "Pan, Tilt",
                                    ' or a number. Any other text throws, and the catch then
                                    ' returns an empty string instead of a partial URL.
                                    capabilities = [Enum].Parse(GetType(PtzCapabilities), ptzCapabilitiesString)
                                    ' With None, no pan, tilt, zoom or presets keys are added, so
                                    ' the metadata holds only cameraAddress.
                                    If capabilities <> PtzCapabilities.None Then
                                        videoObj.Add(New JProperty("pan", capabilities.HasFlag(PtzCapabilities.Pan)))
                                        videoObj.Add(New JProperty("tilt", capabilities.HasFlag(PtzCapabilities.Tilt)))
                                        videoObj.Add(New JProperty("zoom", capabilities.HasFlag(PtzCapabilities.Zoom)))

                                        Dim http As New ChilkatDtoNet452.Http()
                                        http.AddQuickHeader("Authorization", $"Bearer {AccessToken}")
                                        Dim url As String = $"https://{ServerAddress}:{ServerPort}/api/ptz?cameraId={locationId}&command=GetPresetsPtzCommand"

                                        Dim response As String = http.QuickGetStr(url)
                                        Dim presetList As JArray = New JArray()
                                        If http.LastStatus = 200 Then
                                            Dim apiClient As JObject = Newtonsoft.Json.Linq.JObject.Parse(response)
                                            ' The reply is expected to be an array of objects with
                                            ' "name" and "id" fields.
                                            Dim presets As JArray = apiClient("reply")
                                            For Each item In presets

                                                Dim presetObj As New JObject

                                                presetObj.Add(New JProperty("description", item("name").ToString()))
                                                ' Braces are removed from each id, so "{abc}"
                                                ' becomes "abc"; PtzPreset adds them back when it
                                                ' activates a preset.
                                                presetObj.Add(New JProperty("presetId", item("id").ToString().Trim({"{"c, "}"c})))
                                                presetList.Add(presetObj)
                                            Next

                                        End If
                                        ' When the preset request fails, an empty array is still
                                        ' added, so PTZ metadata always carries a "presets" key.
                                        videoObj.Add(New JProperty("presets", presetList))
                                    End If

                                End If
                                ' The metadata is base64 encoded, which keeps its quotes from
                                ' breaking the quoted script argument.
                                cameraMetadata = Convert.ToBase64String(Encoding.ASCII.GetBytes(videoObj.ToString()))
                                ' Requests the secondary stream as MP4 and authenticates through
                                ' the auth query parameter instead of a header.
                                liveUrl = $"InitLivePlayer(""https://{ServerAddress}:{ServerPort}/media/{locationId}.mp4?stream=secondary&auth={AuthToken}"",""{cameraMetadata}"");"
                            End If
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            Return liveUrl
        End Function

        ''' <summary>
        ''' Needs only AuthToken, so GetAccessToken is not called. Returns
        ''' InitRecordedPlayer("&lt;url&gt;"); with the start in the pos parameter and the length in
        ''' seconds in duration. It returns an empty string when the camera has no LocationId or
        ''' when an error occurs.
        ''' </summary>
        Friend Overrides Function GetRecordedJson(cameraAddress As String, startTimeEpoc As Long, durationInSeconds As Integer) As String
            Dim locationId = ""
            Dim webBrowserUrl As String = String.Empty
            GetAuthKey()
            Try
                Using dbConn = DbFactory.CreateConnection()
                    Using dbComm = DbFactory.CreateCommand()

                        Using dataAdapter = DbFactory.CreateDataAdapter()
                            dbConn.ConnectionString = DBConnString
                            dbComm.Connection = dbConn
                            dbComm.CommandTimeout = 20

                            dbConn.Open()

                            AddParameter(dbComm, "@address", cameraAddress)
                            dbComm.CommandText = "SELECT LocationId FROM devices where address = @address"
                            locationId = Convert.ToString(dbComm.ExecuteScalar())
                        End Using
                    End Using
                End Using

                If Not String.IsNullOrEmpty(locationId) Then
                    webBrowserUrl = $"InitRecordedPlayer(""https://{ServerAddress}:{ServerPort}/media/{locationId}.mp4?stream=secondary&pos={startTimeEpoc}&duration={durationInSeconds}&auth={AuthToken}"");"
                End If

            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            Return webBrowserUrl
        End Function

        Friend Overrides Function GetRecordedIntervals(cameraAddress As String, startTime As String, endtime As String) As String
            Return String.Empty
        End Function

        ''' <summary>
        ''' Turns a direction word into one relative move of MOVE_INCREMENT or ZOOM_INCREMENT and
        ''' sends it as RelativeMovePtzCommand. In this mapping, negative tilt means up. An unknown
        ''' word leaves all three values at 0, and the request is still sent. A direction of Nothing
        ''' throws at Trim, which is caught and logged.
        ''' </summary>
        Friend Overrides Sub PtzCommand(cameraAddress As String, direction As String)
            Dim newPan As Double = 0.0
            Dim newTilt As Double = 0.0
            Dim newZoom As Double = 0.0
            Dim locationId As String = String.Empty
            Dim http As New ChilkatDtoNet452.Http()
            Try

                GetAccessToken()

                Using dbConn = DbFactory.CreateConnection()
                    Using dbComm = DbFactory.CreateCommand()
                        Using dataAdapter = DbFactory.CreateDataAdapter()
                            dbConn.ConnectionString = DBConnString
                            dbComm.Connection = dbConn
                            dbComm.CommandTimeout = 20

                            dbConn.Open()

                            AddParameter(dbComm, "@address", cameraAddress)
                            dbComm.CommandText = "SELECT LocationId FROM devices where address = @address"
                            locationId = Convert.ToString(dbComm.ExecuteScalar)
                        End Using
                    End Using
                End Using

                If Not String.IsNullOrEmpty(locationId) Then


                    ' For example, "UpperRight" becomes "upperright", which gives pan 0.02, tilt
                    ' -0.02 and zoom 0.
                    Select Case direction.Trim().ToLower()

                        Case "right"
                            newPan += MOVE_INCREMENT
                        Case "left"
                            newPan -= MOVE_INCREMENT
                        Case "up"
                            newTilt -= MOVE_INCREMENT
                        Case "upperright"
                            newTilt -= MOVE_INCREMENT
                            newPan += MOVE_INCREMENT
                        Case "upperleft"
                            newTilt -= MOVE_INCREMENT
                            newPan -= MOVE_INCREMENT
                        Case "down"
                            newTilt += MOVE_INCREMENT
                        Case "lowerright"
                            newTilt += MOVE_INCREMENT
                            newPan += MOVE_INCREMENT
                        Case "lowerleft"
                            newTilt += MOVE_INCREMENT
                            newPan -= MOVE_INCREMENT
                        Case "zoomin"
                            newZoom += ZOOM_INCREMENT
                        Case "zoomout"
                            newZoom -= ZOOM_INCREMENT
                    End Select


                    ' For example:
                    ' cameraId=5&pan=0.02&tilt=-0.02&zoom=0&speed=0.1&command=RelativeMovePtzCommand.
                    Dim strParams As String = $"cameraId={locationId}&pan={newPan}&tilt={newTilt}&zoom={newZoom}&speed={MOVE_SPEED}&command=RelativeMovePtzCommand"

                    Dim url As String = $"https://{ServerAddress}:{ServerPort}/api/ptz?{strParams}"

                    http.AddQuickHeader("Authorization", $"Bearer {AccessToken}")

                    Dim response As String = http.QuickGetStr(url)


                    ' Failures are only written to the console; the caller is not told whether the
                    ' move ran.
                    If http.LastStatus <> 200 Then
                        Console.WriteLine($"Could not execute command : HTTP STATUS {http.LastStatus}")
                        Console.WriteLine()
                        Console.WriteLine($"Message : {http.LastErrorText}")
                        Console.WriteLine()
                        Console.WriteLine($"Response : {response}")
                    End If

                End If

            Catch ex As Exception
                Dim msgFormat As String = $"Msg : [{ex.Message}]; \n {ex.StackTrace}"
                Console.WriteLine(msgFormat)
            End Try

        End Sub

        ''' <summary>
        ''' Moves the camera to a preset at twice MOVE_SPEED. It expects the preset id without
        ''' braces, in the form GetPresetList and GetLiveJson return.
        ''' </summary>
        Friend Overrides Sub PtzPreset(cameraAddress As String, preset As String)

            Dim http As New ChilkatDtoNet452.Http()
            Dim locationId As String = String.Empty
            Try

                GetAccessToken()

                Using dbConn = DbFactory.CreateConnection()
                    Using dbComm = DbFactory.CreateCommand()
                        Using dataAdapter = DbFactory.CreateDataAdapter()
                            dbConn.ConnectionString = DBConnString
                            dbComm.Connection = dbConn
                            dbComm.CommandTimeout = 20

                            dbConn.Open()

                            AddParameter(dbComm, "@address", cameraAddress)
                            dbComm.CommandText = "SELECT LocationId FROM devices where address = @address"
                            locationId = Convert.ToString(dbComm.ExecuteScalar)
                        End Using
                    End Using
                End Using

                If Not String.IsNullOrEmpty(locationId) Then

                    ' The triple braces produce a literal "{id}" around the value, so preset "abc"
                    ' is sent as presetId={abc} with speed 0.2.
                    Dim url As String = $"https://{ServerAddress}:{ServerPort}/api/ptz?command=ActivatePresetPtzCommand&speed={MOVE_SPEED * 2}&presetId={{{preset}}}&cameraId={locationId}"


                    http.AddQuickHeader("Authorization", $"Bearer {AccessToken}")

                    Dim response As String = http.QuickGetStr(url)

                    If http.LastStatus <> 200 Then
                        Console.WriteLine($"Could not execute command : HTTP STATUS {http.LastStatus}")
                        Console.WriteLine()
                        Console.WriteLine($"Message : {http.LastErrorText}")
                        Console.WriteLine()
                        Console.WriteLine($"Response : {response}")
                    End If

                End If

            Catch ex As Exception
                Dim msgFormat As String = $"Msg : [{ex.Message}]; \n {ex.StackTrace}"
                Console.WriteLine(msgFormat)
            End Try
        End Sub

        ''' <summary>
        ''' Returns a JSON text such as {"refreshUrl": "&lt;media url&gt;"}, built from the same
        ''' media URL as GetLiveJson. This gives the player a URL holding the freshly computed
        ''' AuthToken. It returns an empty string when the LocationId is missing or when an error
        ''' occurs.
        ''' </summary>
        Friend Overrides Function RefreshUrl(cameraAddress As String) As Object
            Dim locationId = ""
            Dim urlJson As String = String.Empty
            GetAuthKey()
            ' Only AuthToken goes into this URL; the AccessToken refresh has no effect on the
            ' result.
            GetAccessToken()
            Try
                Using dbConn = DbFactory.CreateConnection()
                    Using dbComm = DbFactory.CreateCommand()

                        Using dataAdapter = DbFactory.CreateDataAdapter()
                            dbConn.ConnectionString = DBConnString
                            dbComm.Connection = dbConn
                            dbComm.CommandTimeout = 20

                            dbConn.Open()

                            AddParameter(dbComm, "@address", cameraAddress)
                            dbComm.CommandText = "SELECT LocationId FROM devices where address = @address;"
                            locationId = Convert.ToString(dbComm.ExecuteScalar())
                            If Not String.IsNullOrEmpty(locationId) Then
                                urlJson = $"{{""refreshUrl"": ""https://{ServerAddress}:{ServerPort}/media/{locationId}.mp4?stream=secondary&auth={AuthToken}""}}"
                            End If

                        End Using
                    End Using
                End Using

            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            Return urlJson
        End Function

        ''' <summary>
        ''' Returns the presets as "name=id|name=id", with the braces removed from ids. For example,
        ''' presets "Door" {1} and "Gate" {2} give "Door=1|Gate=2". It returns an empty string on a
        ''' non-200 status, on an empty reply or on any exception.
        ''' </summary>
        Friend Overrides Function GetPresetList(cameraAddress As String) As String
            Dim presetString = String.Empty
            Dim locationId As String = String.Empty
            GetAccessToken()
            Try
                Using dbConn = DbFactory.CreateConnection()
                    Using dbComm = DbFactory.CreateCommand()

                        Using dataAdapter = DbFactory.CreateDataAdapter()
                            dbConn.ConnectionString = DBConnString
                            dbComm.Connection = dbConn
                            dbComm.CommandTimeout = 20

                            dbConn.Open()

                            AddParameter(dbComm, "@address", cameraAddress)
                            dbComm.CommandText = "SELECT LocationId FROM devices where address = @address;"
                            ' There is no check for an empty LocationId here, so the request goes
                            ' out with an empty cameraId.
                            locationId = Convert.ToString(dbComm.ExecuteScalar())

                            Dim http As New ChilkatDtoNet452.Http()
                            http.AddQuickHeader("Authorization", $"Bearer {AccessToken}")

                            Dim url As String = $"https://{ServerAddress}:{ServerPort}/api/ptz?cameraId={locationId}&command=GetPresetsPtzCommand"
                            Dim response As String = http.QuickGetStr(url)
                            Dim presetList As JArray = New JArray()
                            If http.LastStatus = 200 Then

                                Dim obj As JObject = Newtonsoft.Json.Linq.JObject.Parse(response)

                                Dim sb As StringBuilder = New StringBuilder()


                                Dim resp As JArray = obj("reply")
                                For Each ob As JToken In resp
                                    sb.Append(ob("name").ToString() + "=" + ob("id").ToString().Trim({"{"c, "}"c}) + "|")
                                Next
                                ' Each entry ends with "|", so the last separator is trimmed off.
                                presetString = sb.ToString().TrimEnd("|"c)
                            End If
                        End Using
                    End Using
                End Using

            Catch ex As Exception
            End Try
            Return presetString
        End Function

        ''' <summary>
        ''' Writes each byte as two lowercase hex digits, so 0x0A becomes "0a" and a 16-byte MD5
        ''' becomes 32 characters, the form the hash steps in GetAuthKey join together.
        ''' </summary>
        Friend Function GetByteString(bytes As Byte()) As String
            Dim builder As System.Text.StringBuilder = New System.Text.StringBuilder()
            For Each b As Byte In bytes
                builder.Append($"{b:x2}")
            Next

            Return builder.ToString()
        End Function

#End Region

    End Class

End Namespace
