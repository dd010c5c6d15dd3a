/*
 * Logs in to a cloud video service, keeps its bearer token in the hardware_properties table, and
 * reports the organization, site locations and video devices it finds as SE099 events.
 * GetCameraList first calls GetJwt. GetJwt loads the stored token and drops it if the time check
 * fails or a test request to the organizations endpoint is refused. Otherwise it posts the
 * username and password to the login endpoint and writes the new token back. AccessToken is the
 * state the two methods share, and GetCameraList only proceeds when GetJwt leaves it non-empty.
 * Events go out in a fixed order: the organization, then locations, then cameras, and each camera
 * carries its location id as subcontrollerUnid.
 */
using Chilkat;
using Newtonsoft.Json.Linq;
using System;
using System.Text;
using System.Linq;
using System.Net;
using System.Net.WebSockets;
using NLog;
using System.Net.Http;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using UCommon.Base;
using UCommon;
using UCommon.Enum;
using System.Data.Common;

namespace DalleMex.Video
{
    class Arcules : UBaseVMSController
    {
        /// <summary>
        /// Bearer token that GetJwt sets or clears and that GetCameraList sends on its requests;
        /// empty means no usable token is held.
        /// </summary>
        internal string AccessToken { get; set; } = string.Empty;
        /// <summary>
        /// Chilkat JWT helper, used here only to check a token's time claims before the token is
        /// reused.
        /// </summary>
        private Jwt ChilJwt = new Jwt();

        private static readonly string ARCULES_SERVER = "https://msapi.arcules.com/v1";
        private static readonly string ARCULES_SERVER_WSS = "wss://msapi.arcules.com/v1";
        private static readonly string JWT_URI = ARCULES_SERVER + "/login";
        private static readonly string ORG_URI = ARCULES_SERVER + "/organizations";
        private static readonly string SITE_URI = ARCULES_SERVER + "/sites";
        private static readonly string CAMERA_URI = ARCULES_SERVER + "/devices?type=video";
        /// <summary>
        /// Format placeholders: {0} is the channel id, {1} and {2} fill the from and to query
        /// values.
        /// </summary>
        private static readonly string SEQUENCE_URI = ARCULES_SERVER + "/channels/{0}/sequences?from={1}&to={2}&type=recording";
        /// <summary>
        /// Format placeholders: {0} is the channel id, {1} the token and {2} the organization id.
        /// </summary>
        private static readonly string LIVE_URI = ARCULES_SERVER_WSS + "/channels/{0}/live?token={1}&org_id={2}&format=json&payload_format=default";
        private static readonly string PLAYBACK_URI = ARCULES_SERVER_WSS + "/channels/{0}/playback?token={1}&org_id={2}&format=json&payload_format=default";
        internal Arcules(uint controllerId, string address, int port, string username, string password) : base(controllerId, address, port, username, password) { }
        /// <summary>
        /// The Source of each SE099 event marks its level: Controller for the organization,
        /// SubControllerVideo for each site location, and Device for each camera. Any exception,
        /// such as a missing JSON key or a body that is not JSON, is logged and ends the whole
        /// listing, while events raised before it stay raised.
        /// </summary>
        protected override void GetCameraList()
        {
            try
            {
                // If GetJwt obtains no token, AccessToken stays empty and the body below is
                // skipped, so nothing is reported.
                GetJwt();

                if (!string.IsNullOrEmpty(AccessToken))
                {
                    // One client serves all the requests below, so the Authorization header added
                    // here goes with each of them.
                    Chilkat.Http ChilHttp = new Chilkat.Http();
                    ChilHttp.AddQuickHeader("Authorization", "Bearer " + AccessToken);

                    // Only the first organization in the data array is used; an empty array makes
                    // the indexer throw, and the catch below logs it.
                    JObject orgInfo = JObject.Parse(ChilHttp.QuickGetStr(ORG_URI));
                    JArray orgList = (JArray)orgInfo["data"];
                    string organizationID = orgList[0]["id"].ToString();
                    string organizationName = orgList[0]["org_name"].ToString();

                    UEventArgs eventArgs = new UEventArgs() { ControllerID = ControllerID, Source = EventSource.Controller, EventCode = "SE099", DeviceUnid = organizationID };
                    eventArgs.ExtraData.Add("description", organizationName);
                    RaiseEvent(eventArgs);

                    string siteInfo = ChilHttp.QuickGetStr(SITE_URI);
                    // The sites endpoint returns a bare JSON array, while the organization and
                    // device responses wrap their lists in an object.
                    JArray siteList = JArray.Parse(siteInfo);

                    foreach (JObject siteItem in siteList)
                    {
                        string siteName = siteItem["name"].ToString();
                        JArray locationList = (JArray)siteItem["locations"];
                        // Each location is reported on its own, described as site name, dash,
                        // location name, for example 'Main - Lobby'.
                        foreach (JObject locationItem in locationList)
                        {
                            string locationID = locationItem["id"].ToString();
                            string locationName = locationItem["name"].ToString();
                            eventArgs = new UEventArgs() { ControllerID = ControllerID, Source = EventSource.SubControllerVideo, EventCode = "SE099", DeviceUnid = locationID };
                            eventArgs.ExtraData.Add("description", siteName + " - " + locationName);
                            RaiseEvent(eventArgs);
                        }
                    }

                    // Cursor for paging the device list; an empty value requests the first page.
                    string nextToken = string.Empty;
                    do
                    {
                        // Pages hold at most 20 devices; after the first page, the cursor returned
                        // by the previous page is appended.
                        string cameraListPath = string.IsNullOrEmpty(nextToken) ? CAMERA_URI + "&limit=20" : CAMERA_URI + "&limit=20&cursor=" + nextToken;
                        string deviceInfo = ChilHttp.QuickGetStr(cameraListPath);
                        JObject deviceList = JObject.Parse(deviceInfo);
                        JArray camList = (JArray)deviceList["devices"];
                        // The next cursor is read before this page is processed; an empty value
                        // ends the loop after this page, and a missing page or next key throws and
                        // stops paging.
                        nextToken = deviceList["page"]["next"].ToString();

                        foreach (JObject device in camList)
                        {
                            string id = device["id"].ToString();
                            // name and locationId are optional; missing keys become empty strings
                            // instead of throwing.
                            string description = device["name"] == null ? string.Empty : device["name"].ToString();
                            string locationID = device["locationId"] == null ? string.Empty : device["locationId"].ToString();
                            eventArgs = new UEventArgs() { ControllerID = ControllerID, DeviceUnid = id, Source = EventSource.Device, EventCode = "SE099" };
                            eventArgs.ExtraData.Add("description", description == null ? string.Empty : description.ToString());
                            eventArgs.ExtraData.Add("serverType", "2");
                            // Links the camera to the location event above through its id; the
                            // value is empty when the device names no location.
                            eventArgs.ExtraData.Add("subcontrollerUnid", locationID);
                            RaiseEvent(eventArgs);
                        }
                    }
                    while (!string.IsNullOrEmpty(nextToken));
                }
            }
            catch (Exception ex) { Logger.Error(ex); }
        }
        /// <summary>
        /// Leaves AccessToken either usable or empty. It reads the stored token and drops it if the
        /// time check fails. It then probes the organizations endpoint and returns early on HTTP
        /// 200. Only when the token is still empty does it log in with Username and Password and
        /// store the new token. Failures are logged, not thrown, so the caller must check
        /// AccessToken afterwards.
        /// </summary>
        internal void GetJwt()
        {
            try
            {
                using (DbConnection conn = DbFactory.CreateConnection())
                using (DbCommand cmd = DbFactory.CreateCommand())
                using (DbDataAdapter adp = DbFactory.CreateDataAdapter())
                {
                    conn.ConnectionString = DBConnectionString;
                    // The command keeps this connection for both the read and the later write, so
                    // the new token is stored over the same open connection.
                    cmd.Connection = conn;

                    conn.Open();

                    // First get the Token from the DB
                    cmd.CommandText = string.Format("SELECT blobval FROM hardware_properties where address = '{0}.{1}' AND propName='AccessToken'", UBaseService.DriverId, ControllerID);
                    // ExecuteScalar gives null when no row exists; authToken then stays empty and
                    // the login below runs.
                    object obj = cmd.ExecuteScalar();

                    string authToken = string.Empty;
                    if (obj != null)
                    {
                        // The blob column's bytes are read back as ASCII text.
                        authToken = Encoding.ASCII.GetString(obj as byte[]);
                    }
                    if (!AccessToken.Equals(authToken))
                    {
                        AccessToken = authToken;
                    }

                    if (!string.IsNullOrEmpty(AccessToken))
                    {
                        // Ensure that:
                        // The Token we got has not expired
                        // Also if we do have an AccessToken, check to make sure that it is valid
                        if (!ChilJwt.IsTimeValid(AccessToken, 5))
                        {
                            AccessToken = string.Empty;
                        }
                        // we are reusing the AccessToken - Also check to see if we are authorized
                        if (!string.IsNullOrEmpty(AccessToken))
                        {
                            Chilkat.Http ChilHttp = new Chilkat.Http();
                            ChilHttp.AddQuickHeader("Authorization", "Bearer " + AccessToken);
                            // A GET with the token decides reuse; only the status code is checked.
                            string sResp = ChilHttp.QuickGetStr(ORG_URI);
                            if (ChilHttp.LastStatus == 200)
                            {
                                // Good to go
                                return;
                            }
                            else
                            {
                                // Any status other than 200 clears the token, so the login block
                                // below runs within this same call.
                                AccessToken = string.Empty;
                            }
                        }
                    }

                    if (string.IsNullOrEmpty(AccessToken))
                    {
                        Chilkat.Http ChilHttp = new Http();
                        Chilkat.HttpRequest ChilReq = new HttpRequest();
                        Chilkat.HttpResponse ChilResp = new HttpResponse();

                        JObject JwtRequestJson = new JObject(
                            new JProperty("email", Username),
                            new JProperty("password", Password));

                        // The credentials go as a JSON body with email and password fields.
                        ChilResp = ChilHttp.PostJson2(JWT_URI, "application/json; charset=utf-8", JwtRequestJson.ToString());

                        if (ChilResp.StatusCode == 200)
                        {
                            JObject jsonToParse = JObject.Parse(ChilResp.BodyStr);
                            // A 200 response without jwtToken leaves AccessToken empty; the save
                            // below still runs and stores that empty value.
                            AccessToken = (jsonToParse["jwtToken"] == null) ? string.Empty : jsonToParse["jwtToken"].ToString();

                            // Save the new AccessToken

                            string newHardwareID = string.Format("{0}.{1}", UBaseService.DriverId, ControllerID);
                            DbParameter addressParameter = cmd.CreateParameter();
                            addressParameter.ParameterName = "@address";
                            addressParameter.Value = newHardwareID;
                            // Both parameters are added once and serve the count query and then
                            // the update or insert.
                            cmd.Parameters.Add(addressParameter);
                            DbParameter tokenParameter = cmd.CreateParameter();
                            tokenParameter.ParameterName = "@token";
                            tokenParameter.Value = AccessToken;
                            cmd.Parameters.Add(tokenParameter);
                            cmd.CommandText = "SELECT COUNT(*) FROM hardware_properties WHERE address = @address AND propName='AccessToken';";
                            // Two-step upsert keyed on 'DriverId.ControllerID': count the matching
                            // row, then update it if present or insert a new one.
                            if (Convert.ToInt32(cmd.ExecuteScalar()) > 0)
                            {
                                cmd.CommandText = "UPDATE hardware_properties SET blobval = @token WHERE address = @address AND propName='AccessToken';";
                            }
                            else
                            {
                                cmd.CommandText = "INSERT INTO hardware_properties (address, propname, blobval) VALUES (@address, 'AccessToken', @token);";
                            }
                            cmd.ExecuteNonQuery();
                        }
                        else
                        {
                            Logger.Warn($"Could not retrieve token for Arcules Controller : ControllerID : {ControllerID}");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
    }
}
