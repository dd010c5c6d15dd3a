' Builds script calls that start live or recorded video over a WebSocket to a camera recorder at
' ServerAddress and ServerPort. Each call first fetches a session id by logging in to the recorder
' with the inherited Username and Password, then looks up the camera's LocationId in the devices
' table by address. The recorder URL, that id, the user name and the session id are formatted into
' an InitLiveVideo or InitRecordedVideo call, and an empty string comes back when no device
' matches.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.Common
Imports Chilkat
Imports System.Diagnostics

Namespace Video
	Friend Class VivotekVast
	Inherits BaseWebVms

	Private Property SessionId As String = String.Empty
	Private Property SessionDateTime As DateTime = DateTime.MinValue
	''' <summary>
	''' Returns a SessionId from the GET:	 https://[ip.address]:[port]/fcgi-bin/system.login
	''' This retrieval will be done with the logged in users' camera recorder  username / password
	''' </summary>
	''' <returns></returns>
	Public Function GetVivotekSessionId() As String
		Dim retVal As String = String.Empty
		Dim watch As Stopwatch = New Stopwatch
		Try
			Dim getSession As String = String.Format("https://{0}:{1}/fcgi-bin/system.login", ServerAddress, ServerPort)
			' Chilkat sends Login and Password as HTTP credentials; the body of a 200 reply is the
			' session id, while any other status or an exception yields an empty string.
			Dim http As Chilkat.Http = New Chilkat.Http() With {.Login = Username, .Password = Password}

			watch.Start()
			Dim str As String = http.QuickGetStr(getSession)
			watch.Stop()
			Console.WriteLine($"Retrieving token from {ServerAddress} took [{watch.ElapsedMilliseconds}] ms.")
			If http.LastStatus = 200 Then
				retVal = str
			End If

		Catch ex As Exception

		End Try
		Return retVal
	End Function

	''' <summary>
	''' Any exception, including a database failure, is discarded and yields an empty string.
	''' </summary>
	Friend Overrides Function GetLiveJson(cameraAddress As String) As String
		Dim json As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject
		Dim uniqueId As String = ""
		Dim retVal As String = String.Empty
		Try
			' The session id is fetched before the database lookup, so a failed login still
			' produces a call, with an empty session id in it.
			Dim sessionId As String = GetVivotekSessionId()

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
					uniqueId = Convert.ToString(cmd.ExecuteScalar)
				End Using
			End Using
			If Not String.IsNullOrEmpty(uniqueId) Then
				retVal = String.Format("InitLiveVideo(""wss://{0}:{1}"",""Media/Live/Normal?camera={2}&streamindex=1"", ""{3}"", ""{4}"");", ServerAddress, ServerPort, uniqueId, Username, sessionId)
			End If

		Catch ex As Exception

		End Try
		Return retVal
	End Function

	Friend Overrides Function GetRecordedJson(cameraAddress As String, startTime As Long, durationInSeconds As Integer) As String
		Dim retVal As String = String.Empty
		Dim uniqueId As String = ""
		' startTime is Unix milliseconds; the DateTime has no time zone kind and is not converted,
		' so 90061000 becomes 1970-01-02 01:01:01 and is written as STIME=19700102_010101_000, the
		' trailing 000 being literal text.
		Dim playbackStartTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
		playbackStartTime = playbackStartTime.AddMilliseconds(startTime)
		Dim sessionId As String = GetVivotekSessionId()
		' No Try block here, so a database failure propagates to the caller, unlike in
		' GetLiveJson.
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
				uniqueId = Convert.ToString(cmd.ExecuteScalar)
			End Using
		End Using
		If Not String.IsNullOrEmpty(uniqueId) Then
			retVal = String.Format("InitRecordedVideo(""wss://{0}:{1}"",""Media/Database/Normal?HNAME={2}&STIME={3:yyyyMMdd_HHmmss_000}"", ""{4}"", ""{5}"");", ServerAddress, ServerPort, uniqueId, playbackStartTime, Username, sessionId)

		End If
		Return retVal
	End Function
	Friend Overrides Function GetRecordedIntervals(cameraAddress As String, startTime As String, endtime As String) As String
		Dim returnJson As New JObject
		' An empty JObject serialises as {}.
		Return returnJson.ToString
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
