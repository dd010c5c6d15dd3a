/*
 * Lists organizations and cameras from a cloud video endpoint and reports organizations as
 * SubControllerVideo events and cameras as Device events, all with code SE099. GetCameraList calls
 * GetToken first. GetToken holds AccessToken, RefreshToken and ExpirationTime in memory only; it
 * may refresh through the refresh endpoint, and it logs in with the username and password whenever
 * no access token is held afterwards. Devices are fetched page by page, following nextToken until
 * it is empty or a page has no data.
 */
using System;
using System.Net;
using System.Net.Security;
using Newtonsoft.Json.Linq;
using System.Data.Common;
using Chilkat;
using UCommon.Base;
using UCommon;

namespace DalleMex.Video
{
    class VivotekVortex : UBaseVMSController
    {
        protected static readonly string VIVOTEK_VORTEX_ENDPOINT = "https://api.backend.dev.vortexcloud.com/v1";
        protected string AccessToken { get; set; } = string.Empty;
        protected string RefreshToken { get; set; } = string.Empty;
        /// <summary>
        /// Set by GetToken from expire_in; DateTime.MinValue means no known expiry.
        /// </summary>
        protected DateTime ExpirationTime { get; set; } = DateTime.MinValue;

        internal VivotekVortex(uint controllerId, string address, int port, string username, string password) : base(controllerId, address, port, username, password)
        {
        }
        /// <summary>
        /// Each entry of the organizations array becomes a SubControllerVideo event keyed by
        /// organizationId, and cameras refer to that id as subcontrollerUnid. When
        /// LastMethodSuccess reports a failed request, the reason is logged and the method returns
        /// before any event. Other exceptions are logged by the outer catch.
        /// </summary>
        protected override void GetCameraList()
        {
            try
            {
                Chilkat.Http ChilHttp = new Chilkat.Http();
                // GetToken runs before the headers are set, so the header carries the token as it
                // stands after any refresh or login.
                GetToken();
                ChilHttp.SetRequestHeader("Authorization", "Bearer " + AccessToken);
                ChilHttp.SetRequestHeader("Accept", "application/json");

                string responseRaw = ChilHttp.QuickGetStr($"{VIVOTEK_VORTEX_ENDPOINT}/organizations");
                if (!ChilHttp.LastMethodSuccess)
                {
                    Logger.Warn($"Controller[{ControllerID}] - Could not retrieve organization list. Reason : {ChilHttp.LastErrorText}");
                    return;
                }

                //parsed response is a list of organizations.            
                JArray parsedResponse = JArray.Parse(responseRaw);
                foreach (JObject jobj in parsedResponse)
                {
                    string id = jobj["organizationId"].ToString();
                    string orgName = jobj["organizationName"] == null ? string.Empty : jobj["organizationName"].ToString();
                    UEventArgs eventArgs = new UEventArgs() { ControllerID = ControllerID, Source = EventSource.SubControllerVideo, EventCode = "SE099", DeviceUnid = id };
                    eventArgs.ExtraData.Add("description", orgName == null ? string.Empty : orgName.ToString());
                    RaiseEvent(eventArgs);
                }

                string nextToken = string.Empty;
                do
                {
                    // The first page is requested without a cursor; later pages pass the previous
                    // response's nextToken as a query parameter.
                    string path = nextToken == string.Empty ? $"{VIVOTEK_VORTEX_ENDPOINT}/devices" : $"{VIVOTEK_VORTEX_ENDPOINT}/devices?nextToken={nextToken}";
                    responseRaw = ChilHttp.QuickGetStr(path);
                    if (!ChilHttp.LastMethodSuccess)
                    {
                        Logger.Warn($"Controller[{ControllerID}] - Could not retrieve device list. Reason : {ChilHttp.LastErrorText}");
                        break;
                    }
                    JObject resp = JObject.Parse(responseRaw);
                    // A data value with no items ends paging even if a nextToken is present; a
                    // missing data key throws and is logged by the outer catch.
                    if (!resp["data"].HasValues) { break; }

                    JArray devices = (JArray)resp["data"];
                    // A missing nextToken becomes empty and makes this page the last.
                    nextToken = resp["nextToken"] == null ? string.Empty : resp["nextToken"].ToString();

                    foreach (JObject device in devices)
                    {
                        string deviceType = device["deviceType"] == null ? string.Empty : device["deviceType"].ToString().ToLower();
                        if (deviceType.Equals("camera"))
                        {
                            // online must be present and parse as true or false, or bool.Parse
                            // throws and ends the listing.
                            bool online = bool.Parse(device["online"].ToString());
                            string deviceID = device["deviceId"].ToString();
                            string model = device["model"] == null ? string.Empty : device["model"].ToString();
                            string name = device["name"] == null ? string.Empty : device["name"].ToString();
                            string organizationID = device["organizationId"] == null ? string.Empty : device["organizationId"].ToString();

                            UEventArgs eventArgs = new UEventArgs() { ControllerID = ControllerID, DeviceUnid = deviceID, Source = EventSource.Device, EventCode = "SE099" };
                            eventArgs.ExtraData.Add("description", name == null ? string.Empty : name.ToString());
                            eventArgs.ExtraData.Add("cameraModel", model == null ? string.Empty : model.ToString());
                            eventArgs.ExtraData.Add("serverType", "6");
                            // Links the camera to the organization event above; the value is empty
                            // when the device has no organizationId.
                            eventArgs.ExtraData.Add("subcontrollerUnid", organizationID);
                            RaiseEvent(eventArgs);
                        }
                    }
                }
                while (!string.IsNullOrEmpty(nextToken));

            }
            catch (Exception ex) { Logger.Error(ex, $"GetCameraList() - Controller : {ControllerID}\n"); }
        }
        /// <summary>
        /// A refresh is tried only when both tokens are held and the expiry condition below holds.
        /// A failed refresh clears AccessToken, so the login block below runs in the same call.
        /// Each successful response replaces AccessToken, RefreshToken and ExpirationTime together.
        /// </summary>
        protected void GetToken()
        {
            try
            {
                Chilkat.Http ChilHttp = new Chilkat.Http();

                if (!string.IsNullOrEmpty(AccessToken) && !string.IsNullOrEmpty(RefreshToken))
                {
                    //expired.
                    if (DateTime.Now >= ExpirationTime.AddSeconds(-10) && ExpirationTime < DateTime.Now)
                    {
                        // Cleared before the refresh, so a refresh that returns a status other
                        // than 200 falls through to the login block below.
                        AccessToken = string.Empty;
                        JObject json = new JObject(
                            new JProperty("refresh_token", RefreshToken));

                        HttpResponse ChilResp = ChilHttp.PostJson2(VIVOTEK_VORTEX_ENDPOINT + "/refresh", "application/json", json.ToString());
                        if (ChilResp.StatusCode != 200)
                        {
                            Logger.Warn($"Could not refresh the AuthToken for Controller [{ControllerID}], UserName :{Username}; Reason : {ChilHttp.LastErrorText}");
                            ExpirationTime = DateTime.MinValue;
                            AccessToken = string.Empty;
                        }
                        else
                        {
                            JObject jsonToParse = JObject.Parse(ChilResp.BodyStr);
                            AccessToken = jsonToParse["access_token"].ToString();
                            RefreshToken = jsonToParse["refresh_token"].ToString();
                            // expire_in is converted to an int and added as milliseconds to the
                            // current local time; for example, 3600000 gives an expiry one hour
                            // ahead.
                            int exp_in = Convert.ToInt32(jsonToParse["expire_in"]);
                            ExpirationTime = DateTime.Now.AddMilliseconds(exp_in);
                        }
                    }
                }
                // Runs when no token was held, or after a failed refresh cleared it.
                if (string.IsNullOrEmpty(AccessToken))
                {
                    JObject json = new JObject(
                            new JProperty("username", Username),
                            new JProperty("password", Password));

                    HttpResponse ChilResp = ChilHttp.PostJson2(VIVOTEK_VORTEX_ENDPOINT + "/auth", "application/json", json.ToString());
                    if (ChilResp.StatusCode != 200)
                    {
                        // On failure AccessToken stays empty, and GetCameraList still sends its
                        // requests with an empty bearer value.
                        Logger.Warn($"Could not get a token for Controller [{ControllerID}], UserName :{Username}; Reason : {ChilHttp.LastErrorText}");
                    }
                    else
                    {
                        JObject jsonToParse = JObject.Parse(ChilResp.BodyStr);
                        AccessToken = jsonToParse["access_token"].ToString();
                        RefreshToken = jsonToParse["refresh_token"].ToString();
                        int exp_in = Convert.ToInt32(jsonToParse["expire_in"]);
                        ExpirationTime = DateTime.Now.AddMilliseconds(exp_in);
                    }
                }
            }
            catch (Exception ex) { Logger.Error(ex, $"GetToken() - Controller [{ControllerID}] : Could not get token.\n"); }
        }
    }
}
