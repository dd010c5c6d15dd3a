' Signs in to a cloud video API with the inherited Username and Password, holds the returned
' tokens and expiry in instance state, and turns a camera address into a script call for live
' viewing. GetVortextAuthToken is the entry point: it refreshes an expired token and falls back to
' a fresh sign-in when no token is held. GetLiveJson calls it first, then looks up the camera's
' LocationId in the devices table and embeds that id with the token in an InitLiveVideo call.
Imports System.Object
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Video
Friend Class VivotekCloud
	Inherits BaseWebVms

	Private Property AccessToken As String = String.Empty
	Private Property RefreshToken As String = String.Empty
	''' <summary>
	''' DateTime.MinValue together with an empty AccessToken marks that no usable token is held.
	''' </summary>
	Private Property ExpirationTime As DateTime = DateTime.MinValue

	Private ReadOnly Property VIVOTEK_VORTEX_ENDPOINT As String = $"https://{LibFunctions.SettingOr("Vortex_Server", "api.dev.vortexcloud.com")}/v1"

	Public Function GetVortextAuthToken() As String
		Dim retVal As String = String.Empty

		Try
			' Only a held token is refreshed; since RefreshAuthToken empties AccessToken before
			' posting, a failed refresh leaves it empty and the check below then signs in again
			' with the stored credentials.
			If Not String.IsNullOrEmpty(AccessToken) And ExpirationTime < DateTime.Now Then
				RefreshAuthToken()
			End If
			If String.IsNullOrEmpty(AccessToken) Then
				GetNewAuthToken()
			End If
		Catch ex As Exception
			Throw
		End Try
		' Empty when both sign-in paths fail without an exception; exceptions are rethrown above.
		Return AccessToken
	End Function

	''' <summary>
	''' Replaces both tokens and the expiry only on a 2xx reply; otherwise the cleared state set
	''' below remains.
	''' </summary>
	Public Sub RefreshAuthToken()
		Dim apiEndpoint As String = String.Format("{0}/refresh", VIVOTEK_VORTEX_ENDPOINT)
		Dim requestJson As New JObject
		requestJson.Add(New JProperty("refresh_token", RefreshToken))
		'This will clear the values that have been set for the next call to the API
		AccessToken = String.Empty
		ExpirationTime = DateTime.MinValue

		Dim http As New Chilkat.Http
		Dim resp As Chilkat.HttpResponse = http.PostJson2(apiEndpoint, "application/json", requestJson.ToString)

		'Check value of the response
		If http.LastMethodSuccess = True AndAlso resp.StatusCode >= 200 AndAlso resp.StatusCode < 300 Then
			'This is the response to the post request
			Dim respBody As String = resp.BodyStr
			Dim respJson As JObject = JObject.Parse(respBody)

			AccessToken = respJson.Item("access_token").ToString
			RefreshToken = respJson.Item("refresh_token").ToString
			' A reply with expires_in 3600 gives ExpirationTime = now + 3590 s, so the token is
			' refreshed shortly before the server would reject it.
			Dim expireSeconds As Integer = Convert.ToInt32(respJson.Item("expires_in"))
			'Set Expiration time to 10 seconds less than actual expiration
			ExpirationTime = DateTime.Now.AddSeconds(expireSeconds - 10)
		End If
	End Sub

	''' <summary>
	''' Success here rests on LastMethodSuccess alone, so the body is parsed whatever its status
	''' code; a non-JSON body or a missing field raises an exception that GetVortextAuthToken
	''' rethrows.
	''' </summary>
	Public Sub GetNewAuthToken()
		Dim apiEndpoint As String = String.Format("{0}/auth", VIVOTEK_VORTEX_ENDPOINT)
		Dim requestJson As New JObject
		requestJson.Add(New JProperty("username", Username))
		requestJson.Add(New JProperty("password", Password))

		Dim http As New Chilkat.Http
		Dim resp As Chilkat.HttpResponse = http.PostJson2(apiEndpoint, "application/json", requestJson.ToString)

		'Check value of the response
		If http.LastMethodSuccess = True Then
			'This is the response to the post request
			Dim respBody As String = resp.BodyStr
			Dim respJson As JObject = JObject.Parse(respBody)

			AccessToken = respJson.Item("access_token").ToString
			RefreshToken = respJson.Item("refresh_token").ToString
			Dim expireSeconds As Integer = Convert.ToInt32(respJson.Item("expires_in"))
			'Set Expiration time to 10 seconds less than actual expiration
			ExpirationTime = DateTime.Now.AddSeconds(expireSeconds - 10)
		End If
	End Sub

	''' <summary>
	''' Returns an empty string when any step throws, because the catch below discards the
	''' exception.
	''' </summary>
	Friend Overrides Function GetLiveJson(cameraAddress As String) As String
		Dim retVal As String = String.Empty
		Dim uniqueId As String = ""
		Try
			GetVortextAuthToken()

			Using conn As DbConnection = DbFactory.CreateConnection
				Using cmd As DbCommand = DbFactory.CreateCommand, sda As DbDataAdapter = DbFactory.CreateDataAdapter
					conn.ConnectionString = DBConnString
					cmd.Connection = conn
					cmd.CommandTimeout = 20
					conn.Open()
					cmd.CommandText = "SELECT LocationId FROM devices where address = @address"
					Dim addressParam As DbParameter = cmd.CreateParameter
					addressParam.ParameterName = "@address"
					addressParam.Value = If(cameraAddress, String.Empty)
					cmd.Parameters.Add(addressParam)
					' ExecuteScalar gives Nothing when no device matches, which Convert.ToString
					' turns into an empty id; the call string is still built in that case.
					uniqueId = Convert.ToString(cmd.ExecuteScalar)
				End Using
			End Using
			' Id 42 and token abc give InitLiveVideo("42", "abc");
			retVal = String.Format("InitLiveVideo(""{0}"", ""{1}"");", uniqueId, AccessToken)
		Catch ex As Exception

		End Try
		Return retVal
	End Function

	Friend Overrides Function GetRecordedJson(cameraAddress As String, startTime As Long, durationInSeconds As Integer) As String

	End Function

	Friend Overrides Function GetRecordedIntervals(cameraAddress As String, startTime As String, endtime As String) As String

	End Function

	Friend Overrides Sub PtzCommand(cameraAddress As String, direction As String)

	End Sub

	Friend Overrides Sub PtzPreset(cameraAddress As String, preset As String)

	End Sub

	Friend Overrides Function RefreshUrl(cameraAddress As String)
		Return String.Empty
	End Function

	Friend Overrides Function GetPresetList(cameraAddress As String) As String
		Return String.Empty
	End Function
End Class
End Namespace
