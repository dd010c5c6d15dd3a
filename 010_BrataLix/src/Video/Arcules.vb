' Builds browser-side video player calls for a web video system. It keeps a bearer token for the
' configured account and looks up per-camera identifiers in the local database. It then formats
' WebSocket URLs into JavaScript snippets or a JSON object. Each URL-building method first calls
' GetJwt, which reuses the token cached in hardware_properties while a test request still
' succeeds, and otherwise logs in again and stores the new token. The lookup then maps a camera
' address to an org id from the controllers table and a channel id from the devices table, and
' AccessToken is the state shared between GetJwt and these builders.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports BrataLix.CrestronPro
Imports System.Data.Common

Namespace Video

    Class Arcules
        Inherits BaseWebVms

        ''' <summary>
        ''' The host for both the HTTPS and WSS bases comes from LibFunctions.SettingOr with the key
        ''' Arcules_Server, so REST calls and sockets always target the same server.
        ''' </summary>
        Shared ReadOnly ARCULES_SERVER As String = $"https://{LibFunctions.SettingOr("Arcules_Server", "msapi.arcules.com")}/v1"
        Shared ReadOnly ARCULES_SERVER_WSS As String = $"wss://{LibFunctions.SettingOr("Arcules_Server", "msapi.arcules.com")}/v1"
        Shared ReadOnly JWT_URI As String = ARCULES_SERVER & "/login"
        Shared ReadOnly ORG_URI As String = ARCULES_SERVER & "/organizations"
        Shared ReadOnly SITE_URI As String = ARCULES_SERVER & "/sites"
        Shared ReadOnly CAMERA_URI As String = ARCULES_SERVER & "/devices?type=video"
        Shared ReadOnly SEQUENCE_URI As String = ARCULES_SERVER & "/channels/{0}/sequences?from={1}&to={2}&type=recording"
        ''' <summary>
        ''' Placeholders: {0} is the camera's devices.LocationId, {1} the bearer token, {2} the
        ''' controller's ec_1_physical_address sent as org_id; PLAYBACK_URI uses the same order.
        ''' </summary>
        Shared ReadOnly LIVE_URI As String = ARCULES_SERVER_WSS & "/channels/{0}/live?token={1}&org_id={2}&format=json&payload_format=default"
        Shared ReadOnly PLAYBACK_URI As String = ARCULES_SERVER_WSS & "/channels/{0}/playback?token={1}&org_id={2}&format=json&payload_format=default"

        ''' <summary>
        ''' Cached bearer token, where empty means none is known; only GetJwt sets it, so each
        ''' builder calls GetJwt before reading it.
        ''' </summary>
        Private Property AccessToken As String = String.Empty

        Public Sub New()
            MyBase.New()


        End Sub

        ''' <summary>
        ''' Creates the parameter through the DbCommand itself, so it matches whatever provider
        ''' LibFunctions.DbFactory produces.
        ''' </summary>
        Private Shared Sub AddParameter(cmd As DbCommand, name As String, value As Object)
            Dim l_Param As DbParameter = cmd.CreateParameter
            l_Param.ParameterName = name
            l_Param.Value = value
            cmd.Parameters.Add(l_Param)
        End Sub

        Public Sub GetJwt()
            Dim l_URL As String = String.Empty
            Try
                Using l_Conn As DbConnection = LibFunctions.DbFactory.CreateConnection
                    Using l_Cmd As DbCommand = LibFunctions.DbFactory.CreateCommand
                        Using l_DBA As DbDataAdapter = LibFunctions.DbFactory.CreateDataAdapter
                            ' Key of the token row, e.g. DriverId 4 and ControllerId 2 give
                            ' address "4.2".
                            Dim l_Addr As String = String.Format("{0}.{1}", DriverId, ControllerId)

                            l_Conn.ConnectionString = DBConnString
                            l_Cmd.Connection = l_Conn
                            l_Cmd.CommandTimeout = 20
                            l_Conn.Open()

                            l_Cmd.CommandText = "SELECT blobval FROM hardware_properties where address = @addr AND propName='AccessToken'"
                            AddParameter(l_Cmd, "@addr", l_Addr)
                            ' ExecuteScalar gives Nothing when no row matches; a stored value is
                            ' read as a byte array and decoded as ASCII.
                            Dim l_Result As Object = l_Cmd.ExecuteScalar
                            Dim l_TempToken As String = String.Empty
                            If l_Result Is Nothing Then
                                l_TempToken = String.Empty
                            Else
                                l_TempToken = System.Text.Encoding.ASCII.GetString(CType(l_Result, Byte()))
                            End If
                            If Not AccessToken.Equals(l_TempToken) Then
                                AccessToken = l_TempToken
                            End If

                            ' Checks a cached token with an authenticated GET on the organizations
                            ' endpoint; status 200 returns at once, and any other status clears
                            ' the token so the login branch below runs.
                            If Not String.IsNullOrEmpty(AccessToken) Then
                                Dim l_Http2 As New Chilkat.Http
                                l_Http2.AddQuickHeader("Authorization", String.Format("Bearer {0}", AccessToken))
                                l_Http2.QuickGetStr(ORG_URI)
                                If l_Http2.LastStatus = 200 Then
                                    Return
                                Else
                                    AccessToken = String.Empty
                                End If
                            End If

                            ' Logs in with Username and Password as a JSON body and takes jwtToken
                            ' from the reply; a non-200 reply leaves AccessToken empty, so the URL
                            ' builders then embed an empty token.
                            If String.IsNullOrEmpty(AccessToken) Then
                                Dim l_Http As New Chilkat.Http
                                Dim l_Request As New Chilkat.HttpRequest
                                Dim l_Response As Chilkat.HttpResponse
                                Dim l_PostData As New JObject
                                l_PostData.Add(New JProperty("email", Username))
                                l_PostData.Add(New JProperty("password", Password))

                                l_Response = l_Http.PostJson2(JWT_URI, "application/json; charset=utf-8", l_PostData.ToString)
                                If l_Response.StatusCode = 200 Then
                                    Dim l_JO As JObject = JObject.Parse(l_Response.BodyStr)
                                    Dim l_Token As String = l_JO.Item("jwtToken").ToString
                                    AccessToken = l_Token
                                    ' The same command object is reused, so @addr bound for the
                                    ' first SELECT is still attached and only @token is added; the
                                    ' count chooses UPDATE or INSERT so the address keeps a single
                                    ' token row.
                                    l_Cmd.CommandText = "SELECT COUNT(*) FROM hardware_properties WHERE address = @addr AND propName='AccessToken';"
                                    If Convert.ToInt32(l_Cmd.ExecuteScalar) > 0 Then
                                        l_Cmd.CommandText = "UPDATE hardware_properties SET blobval = @token WHERE address = @addr AND propName='AccessToken';"
                                    Else
                                        l_Cmd.CommandText = "INSERT INTO hardware_properties (address, propname, blobval) VALUES (@addr, 'AccessToken', @token);"
                                    End If
                                    AddParameter(l_Cmd, "@token", AccessToken)
                                    l_Cmd.ExecuteNonQuery()
                                End If
                            End If
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                ' Any database, HTTP or JSON failure ends here without rethrowing, so callers go
                ' on with whatever AccessToken holds at that point.
                Dim l_StrEx As String = ex.Message
            End Try
            Return
        End Sub

        ''' <summary>
        ''' Returns a JavaScript call that starts the live player in the arcules-player element, or
        ''' an empty string if any step throws, for instance on a camera address with fewer than two
        ''' dot-separated parts or a missing row.
        ''' </summary>
        Friend Overrides Function GetLiveJson(cameraAddress As String) As String
            Dim l_Result As String = String.Empty
            Dim l_Id As String = String.Empty
            Dim l_URL As String = ""
            Try
                GetJwt()
                Using l_Conn As DbConnection = LibFunctions.DbFactory.CreateConnection
                    Using l_Cmd As DbCommand = LibFunctions.DbFactory.CreateCommand
                        Using l_DBA As DbDataAdapter = LibFunctions.DbFactory.CreateDataAdapter
                            l_Conn.ConnectionString = DBConnString
                            l_Cmd.Connection = l_Conn
                            l_Cmd.CommandTimeout = 20
                            l_Conn.Open()
                            ' The controller address is the first two dot parts of the camera
                            ' address, e.g. "3.7.12" gives controller "3.7".
                            Dim l_Split() As String = cameraAddress.Split("."c)
                            Dim l_Ds As New DataSet
                            ' Both statements run in one batch and fill two DataSet tables: table
                            ' 0 holds the controller's org id and table 1 the camera's channel id;
                            ' Rows(0) throws if either query finds nothing.
                            l_Cmd.CommandText = String.Concat("SELECT ec_1_physical_address from controllers where address = @controller;",
                                                              "SELECT LocationId FROM devices where address = @camera;"
                                                             )
                            AddParameter(l_Cmd, "@controller", String.Format("{0}.{1}", l_Split(0), l_Split(1)))
                            AddParameter(l_Cmd, "@camera", cameraAddress)
                            l_DBA.SelectCommand = l_Cmd
                            l_DBA.Fill(l_Ds)

                            Dim l_LocalServerAddress As String = Convert.ToString(l_Ds.Tables(0).Rows(0).Item("ec_1_physical_address"))
                            l_Id = Convert.ToString(l_Ds.Tables(1).Rows(0).Item("LocationId"))

                            ' E.g. LocationId 55, token T and org 9 give a URL ending in
                            ' /channels/55/live?token=T&org_id=9&format=json&payload_format=default.
                            l_URL = String.Format(LIVE_URI, l_Id, AccessToken, l_LocalServerAddress)
                        End Using
                    End Using
                End Using

                l_Result = String.Format("GetArculesLiveVideo('arcules-player','{0}', '{1}');", l_URL, cameraAddress)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Console.WriteLine(ex.StackTrace)
            End Try
            Return l_Result
        End Function

        ''' <summary>
        ''' Same lookup as GetLiveJson, but it builds the playback socket URL; there is no Try here,
        ''' so database and indexing errors reach the caller.
        ''' </summary>
        Friend Overrides Function GetRecordedJson(cameraAddress As String, startTimeEpoc As Long, durationInSeconds As Integer) As String
            Dim l_Id As String = ""
            Dim l_Result As String = String.Empty
            Dim l_URL As String = String.Empty
            GetJwt()
            Using l_Conn As DbConnection = LibFunctions.DbFactory.CreateConnection
                Using l_Cmd As DbCommand = LibFunctions.DbFactory.CreateCommand
                    Using l_DBA As DbDataAdapter = LibFunctions.DbFactory.CreateDataAdapter
                        l_Conn.ConnectionString = DBConnString
                        l_Cmd.Connection = l_Conn
                        l_Cmd.CommandTimeout = 20
                        l_Conn.Open()
                        Dim l_Split() As String = cameraAddress.Split("."c)
                        Dim l_Ds As New DataSet
                        l_Cmd.CommandText = String.Concat("SELECT ec_1_physical_address from controllers where address = @controller;",
                                                          "SELECT LocationId FROM devices where address = @camera;"
                                                         )
                        AddParameter(l_Cmd, "@controller", String.Format("{0}.{1}", l_Split(0), l_Split(1)))
                        AddParameter(l_Cmd, "@camera", cameraAddress)
                        l_DBA.SelectCommand = l_Cmd
                        l_DBA.Fill(l_Ds)

                        Dim l_LocalServerAddress As String = Convert.ToString(l_Ds.Tables(0).Rows(0).Item("ec_1_physical_address"))
                        l_Id = Convert.ToString(l_Ds.Tables(1).Rows(0).Item("LocationId"))

                        l_URL = String.Format(PLAYBACK_URI, l_Id, AccessToken, l_LocalServerAddress)
                    End Using
                End Using
            End Using

            ' A null LocationId converts to an empty string and yields an empty result; otherwise
            ' URL u, start 1000 and duration 60 give
            ' GetArculesPlaybackVideo('arcules-player','u',1000, 60); with the numbers unquoted.
            If Not String.IsNullOrEmpty(l_Id) Then
                l_Result = String.Format("GetArculesPlaybackVideo('arcules-player','{0}',{1}, {2});", l_URL, startTimeEpoc, durationInSeconds)
            End If
            Return l_Result
        End Function

        Friend Overrides Function GetRecordedIntervals(cameraAddress As String, startTime As String, endtime As String) As String
            Return Nothing
        End Function

        Friend Overrides Sub PtzCommand(cameraAddress As String, direction As String)

        End Sub

        Friend Overrides Sub PtzPreset(cameraAddress As String, preset As String)

        End Sub

        ''' <summary>
        ''' Returns a JSON object string {"refreshUrl": "&lt;live URL&gt;"} built with the token
        ''' GetJwt has just checked or renewed; the doubled braces are String.Format escapes.
        ''' </summary>
        Friend Overrides Function RefreshUrl(cameraAddress As String) As Object
            Dim l_Id As String = String.Empty
            Dim l_Result As String = String.Empty
            Try
                GetJwt()
                Using l_Conn As DbConnection = LibFunctions.DbFactory.CreateConnection
                    Using l_Cmd As DbCommand = LibFunctions.DbFactory.CreateCommand
                        Using l_DBA As DbDataAdapter = LibFunctions.DbFactory.CreateDataAdapter
                            l_Conn.ConnectionString = DBConnString
                            l_Cmd.Connection = l_Conn
                            l_Cmd.CommandTimeout = 20
                            l_Conn.Open()
                            Dim l_Split() As String = cameraAddress.Split("."c)
                            Dim l_Ds As New DataSet
                            l_Cmd.CommandText = String.Concat("SELECT ec_1_physical_address from controllers where address = @controller;",
                                                              "SELECT LocationId FROM devices where address = @camera;"
                                                             )
                            AddParameter(l_Cmd, "@controller", String.Format("{0}.{1}", l_Split(0), l_Split(1)))
                            AddParameter(l_Cmd, "@camera", cameraAddress)
                            l_DBA.SelectCommand = l_Cmd
                            l_DBA.Fill(l_Ds)

                            Dim l_LocalServerAddress As String = Convert.ToString(l_Ds.Tables(0).Rows(0).Item("ec_1_physical_address"))
                            l_Id = Convert.ToString(l_Ds.Tables(1).Rows(0).Item("LocationId"))

                            ' With no token the result stays an empty string rather than a URL
                            ' carrying an empty token; exceptions also leave it empty.
                            If Not String.IsNullOrEmpty(AccessToken) Then
                                l_Result = String.Format("{{""refreshUrl"": ""{0}""}}", String.Format(LIVE_URI, l_Id, AccessToken, l_LocalServerAddress))
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Console.WriteLine(ex.StackTrace)
            End Try
            Return l_Result
        End Function

        ''' <summary>
        ''' Returns an empty string, not Nothing, so callers always get a string here.
        ''' </summary>
        Friend Overrides Function GetPresetList(cameraAddress As String) As String
            Return String.Empty
        End Function
    End Class

End Namespace
