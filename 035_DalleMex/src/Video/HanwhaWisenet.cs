/*
 * Reads the servers and devices of a video management server over its REST v2 API and reports
 * servers as SubControllerVideo events and cameras as Device events, all with code SE099.
 * GetCameraList first calls GetAccessToken. GetAccessToken reuses the bearer token stored in
 * hardware_properties when the current-session endpoint answers 200, and otherwise posts the
 * username and password to the sessions endpoint and saves the returned token. Ids have braces
 * trimmed, so a camera's serverId can match the id reported for its server. PTZ support is read
 * from each device's ptzCapabilities parameter and folded into Pan, Tilt and Zoom flags.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.WebSockets;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;
using System.Data.Common;
using Chilkat;
using NLog;
using UCommon.Base;
using UCommon;
using UCommon.Enum;
using System.Net.Security;

namespace DalleMex.Video
{
    class HanwhaWisenet : UBaseVMSController
    {
        /// <summary>
        /// Falls back to 7001 when _port is 0.
        /// </summary>
        public override int Port
        {
            get
            {
                return this._port != 0 ? this._port : 7001;
            }
        }
        /// <summary>
        /// Set by GetAccessToken and read when GetCameraList builds the Authorization header; empty
        /// means no session token.
        /// </summary>
        public string AccessToken { protected get; set; } = string.Empty;
        private DateTime SessionEndTime { get; set; } = DateTime.MinValue;
        internal HanwhaWisenet(uint controllerId, string address, int port, string username, string password) : base(controllerId, address, port, username, password) { }
        public override void Disconnect()
        {
        }
        /// <summary>
        /// Requests go over https to Address and Port. Servers are reported before devices, so each
        /// camera's subcontrollerUnid names a server that has already been reported. Any exception,
        /// such as a missing key or a body that is not an array, is logged with the controller id
        /// and stops the listing.
        /// </summary>
        protected override void GetCameraList()
        {
            try
            {
                // If no token is obtained, AccessToken stays empty and the requests below carry an
                // empty bearer value.
                GetAccessToken();

                Chilkat.Http ChilHttp = new Chilkat.Http();

                ChilHttp.SetRequestHeader("Authorization", "Bearer " + AccessToken);
                if (!ChilHttp.LastMethodSuccess)
                {
                    Logger.Warn($"Could not get a token for Controller [{ControllerID}], UserName :{Username}; Reason : {ChilHttp.LastErrorText}");
                    return;
                }
                string requestPath = $"https://{Address}:{Port}/rest/v2/servers";
                JArray serverList = JArray.Parse(ChilHttp.QuickGetStr(requestPath));
                foreach (JObject serverItem in serverList)
                {
                    // Trim removes leading and trailing '{' and '}' characters; for example
                    // '{ab-12}' becomes 'ab-12'.
                    string id = serverItem["id"].ToString().Trim(new char[] { '{', '}' });
                    string description = serverItem["name"].ToString();
                    UEventArgs eventArgs = new UEventArgs() { ControllerID = ControllerID, DeviceUnid = id, Source = EventSource.SubControllerVideo, EventCode = "SE099" };
                    eventArgs.ExtraData.Add("description", description == null ? string.Empty : description.ToString());
                    RaiseEvent(eventArgs);
                }
                requestPath = $"https://{Address}:{Port}/rest/v2/devices";
                JArray deviceList = JArray.Parse(ChilHttp.QuickGetStr(requestPath));

                foreach (JObject device in deviceList)
                {
                    // Lower-casing lets the check below match 'Camera' and 'camera' alike.
                    string type = device["deviceType"].ToString().ToLower();
                    string id = device["id"].ToString().Trim(new char[] { '{', '}' });
                    // model is optional; deviceType, id, name and serverId must be present, or
                    // ToString is called on null and throws.
                    string model = device.ContainsKey("model") ? device["model"].ToString() : string.Empty;
                    string description = device["name"].ToString();
                    string serverID = device["serverId"].ToString().Trim(new char[] { '{', '}' });
                    // A missing "parameters" object or "ptzCapabilities" key just means no PTZ
                    // support.
                    string ptzCapabilityString = device["parameters"]?["ptzCapabilities"] == null ? string.Empty : device["parameters"]["ptzCapabilities"].ToString();
                    PtzCapabilities ptzCapability = PtzCapabilities.None;
                    // The capability string is parsed as HanwhaPtz names or a number. An
                    // unknown value is treated as no PTZ support.
                    if (!string.IsNullOrEmpty(ptzCapabilityString) && Enum.TryParse(ptzCapabilityString, out HanwhaPtz hanwhaCapability))
                    {
                        // An axis counts as supported when any of its absolute, continuous or
                        // relative flags is set; for example, a value with only
                        // ContinuousPanCapability and RelativeZoomCapability yields Pan and Zoom.
                        if (hanwhaCapability.HasFlag(HanwhaPtz.AbsolutePanCapability) || hanwhaCapability.HasFlag(HanwhaPtz.ContinuousPanCapability) || hanwhaCapability.HasFlag(HanwhaPtz.RelativePanCapability)) { ptzCapability |= PtzCapabilities.Pan; }
                        if (hanwhaCapability.HasFlag(HanwhaPtz.AbsoluteTiltCapability) || hanwhaCapability.HasFlag(HanwhaPtz.ContinuousTiltCapability) || hanwhaCapability.HasFlag(HanwhaPtz.RelativeTiltCapability)) { ptzCapability |= PtzCapabilities.Tilt; }
                        if (hanwhaCapability.HasFlag(HanwhaPtz.AbsoluteZoomCapability) || hanwhaCapability.HasFlag(HanwhaPtz.ContinuousZoomCapability) || hanwhaCapability.HasFlag(HanwhaPtz.RelativeZoomCapability)) { ptzCapability |= PtzCapabilities.Zoom; }
                    }
                    // Only camera devices are reported; other device types are read and then
                    // skipped.
                    if (type.Equals("camera"))
                    {
                        UEventArgs eventArgs = new UEventArgs() { ControllerID = ControllerID, DeviceUnid = id, Source = EventSource.Device, EventCode = "SE099" };
                        eventArgs.ExtraData.Add("description", description);
                        eventArgs.ExtraData.Add("cameraModel", model);
                        eventArgs.ExtraData.Add("serverType", "4");
                        eventArgs.ExtraData.Add("subcontrollerUnid", serverID);
                        // ptzCapabilities is added only when at least one axis is supported, as
                        // the enum's string form.
                        if (ptzCapability != PtzCapabilities.None) { eventArgs.ExtraData.Add("ptzCapabilities", ptzCapability.ToString()); }
                        RaiseEvent(eventArgs);
                    }
                }
            }
            catch (Exception ex) { Logger.Error(ex, $"GetCameraList() - Controller : {ControllerID}\n"); }
        }
        /// <summary>
        /// Reads the stored token and, if present, tests it against the current-session endpoint,
        /// returning on 200. Otherwise it posts username and password to the sessions endpoint and
        /// upserts the returned token. Exceptions are caught and logged with the controller id
        /// instead of being thrown.
        /// </summary>
        protected void GetAccessToken()
        {
            try
            {

                string requestPath = $"https://{Address}:{Port}/rest/v2/login/sessions";
                string hardwareID = string.Format("{0}.{1}", UBaseService.DriverId, ControllerID);
                // One client serves both the session check and the login POST, so a header set for
                // the check is still present on the POST.
                Chilkat.Http ChilHttp = new Chilkat.Http();

                using (DbConnection conn = DbFactory.CreateConnection())
                using (DbCommand cmd = DbFactory.CreateCommand())
                using (DbDataAdapter adp = DbFactory.CreateDataAdapter())
                {
                    conn.ConnectionString = DBConnectionString;
                    cmd.Connection = conn;

                    conn.Open();

                    // First get the Token from the DB
                    cmd.CommandText = string.Format("SELECT blobval FROM hardware_properties where address = '{0}.{1}' AND propName='AccessToken'", UBaseService.DriverId, ControllerID);
                    // Null when no row exists; the token then stays empty and the code goes
                    // straight to the login.
                    object obj = cmd.ExecuteScalar();

                    string authToken = string.Empty;
                    if (obj != null)
                    {
                        authToken = Encoding.ASCII.GetString(obj as byte[]);
                    }
                    if (!AccessToken.Equals(authToken))
                    {
                        AccessToken = authToken;
                    }
                    if (!string.IsNullOrEmpty(AccessToken))
                    {
                        ChilHttp.SetRequestHeader("Authorization", "Bearer " + AccessToken);
                        // Only the status of this request decides whether the stored token is
                        // kept.
                        _ = ChilHttp.QuickGetStr($"https://{Address}:{Port}/rest/v2/login/sessions/current");
                        if (ChilHttp.LastStatus != 200)
                        {
                            AccessToken = string.Empty;
                        }
                        else
                        {
                            // A stored token that still works ends the method without touching the
                            // table.
                            return;
                        }
                    }
                    JObject json = new JObject(
                            new JProperty("username", Username),
                            new JProperty("password", Password)
                            );

                    // The login body carries username and password as JSON.
                    Chilkat.HttpResponse ChilResp = ChilHttp.PostJson2(requestPath, "application/json", json.ToString());
                    if (ChilResp.StatusCode == 200)
                    {
                        JObject jsonToParse = JObject.Parse(ChilResp.BodyStr);
                        // token, ageS and expiresInS must be present and the latter two numeric,
                        // or an exception ends the method before the token is saved.
                        AccessToken = jsonToParse["token"].ToString();
                        int ageS = int.Parse(jsonToParse["ageS"].ToString());
                        int expiresInS = int.Parse(jsonToParse["expiresInS"].ToString());

                        // Save the new AccessToken
                        DbParameter addressParameter = cmd.CreateParameter();
                        addressParameter.ParameterName = "@address";
                        addressParameter.Value = hardwareID;
                        // Parameters are added once and serve the count and then the update or
                        // insert.
                        cmd.Parameters.Add(addressParameter);
                        DbParameter tokenParameter = cmd.CreateParameter();
                        tokenParameter.ParameterName = "@token";
                        tokenParameter.Value = AccessToken;
                        cmd.Parameters.Add(tokenParameter);
                        cmd.CommandText = "SELECT COUNT(*) FROM hardware_properties WHERE address = @address AND propName='AccessToken';";
                        // Upsert keyed on the address 'DriverId.ControllerID': update when a row
                        // exists, insert otherwise.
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
                        Logger.Warn($"Could not get a token for Controller [{ControllerID}], UserName :{Username}; Reason : {ChilHttp.LastErrorText}");
                    }
                }
            }
            catch (Exception ex) { Logger.Error(ex, $"GetToken() - Controller [{ControllerID}] : Could not get token.\n"); }
        }
    }
}
