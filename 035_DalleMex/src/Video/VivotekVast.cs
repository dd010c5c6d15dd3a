/*
 * Lists cameras from a video server's device tree over HTTPS, with Login and Password set on the
 * client, and reports each camera as SE099 events. GetCameraList fetches the tree and passes the
 * parsed root to ParseVivotekDeviceNode. That method recurses through children arrays and reports
 * leaf nodes whose nodeUID starts with C_. Each such camera is reported twice: first as a
 * SubControllerVideo, then as a Device whose subcontrollerUnid is its own uid.
 */
using System;
using System.Diagnostics;
using System.Security.Cryptography;
using Newtonsoft.Json.Linq;

using Chilkat;
using UCommon.Base;
using UCommon.Enum;
using UCommon;
using System.Net.WebSockets;
using System.Data.Common;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using NLog;

namespace DalleMex.Video
{
    class VivotekVast : UBaseVMSController
    {
        /// <summary>
        /// Falls back to 3443 when _port is 0.
        /// </summary>
        public override int Port
        {
            get
            {
                return this._port != 0 ? this._port : 3443;
            }
        }

        internal VivotekVast(uint controllerId, string address, int port, string username, string password) : base(controllerId, address, port, username, password)
        {
        }
        /// <summary>
        /// A status other than 200 skips parsing without a log entry; only exceptions are logged.
        /// </summary>
        protected override void GetCameraList()
        {
            try
            {
                Chilkat.Http ChilHttp = new Chilkat.Http();

                string path = "https://" + Address + ":" + Port + "/api/deviceTree";
                ChilHttp.Login = Username;
                ChilHttp.Password = Password;

                string responseRaw = ChilHttp.QuickGetStr(path);
                if (ChilHttp.LastStatus == 200)
                {
                    JObject parsedResponse = JObject.Parse(responseRaw);
                    ParseVivotekDeviceNode(parsedResponse);
                }
            }
            catch (Exception ex) { Logger.Error(ex); }
        }
        /// <summary>
        /// A node with a children array is treated as a branch, and only its children are visited
        /// even if it also has a nodeUID. For example, a root whose children hold one node with
        /// nodeUID 'C_7' and name 'Door' yields two events for C_7 described as 'Door'. An
        /// exception while handling a child is logged by that child's own call, and the parent goes
        /// on to the next sibling.
        /// </summary>
        internal void ParseVivotekDeviceNode(JObject jsonToParse)
        {
            try
            {
                JArray childArray = (JArray)jsonToParse["children"];
                JToken uidToken = jsonToParse["nodeUID"];
                if (childArray != null)
                {
                    foreach (JObject childNodeObj in childArray)
                    {
                        ParseVivotekDeviceNode(childNodeObj);
                    }
                }
                else if (uidToken != null)
                {
                    string uid = uidToken.ToString();
                    // Only leaves whose uid carries the C_ prefix are reported; other leaves are
                    // ignored.
                    if (uid.StartsWith("C_"))
                    {
                        JToken nameVal = jsonToParse["name"];
                        JToken modelVal = jsonToParse["model"];
                        UEventArgs eventArgs = new UEventArgs() { ControllerID = ControllerID, Source = EventSource.SubControllerVideo, EventCode = "SE099", DeviceUnid = uid };
                        eventArgs.ExtraData.Add("description", nameVal == null ? string.Empty : nameVal.ToString());
                        RaiseEvent(eventArgs);

                        eventArgs = new UEventArgs() { ControllerID = ControllerID, DeviceUnid = uid, Source = EventSource.Device, EventCode = "SE099" };
                        eventArgs.ExtraData.Add("description", nameVal == null ? string.Empty : nameVal.ToString());
                        eventArgs.ExtraData.Add("cameraModel", modelVal == null ? string.Empty : modelVal.ToString());
                        eventArgs.ExtraData.Add("serverType", "6");
                        eventArgs.ExtraData.Add("subcontrollerUnid", uid);
                        RaiseEvent(eventArgs);
                    }
                }

            }
            catch (Exception ex) { Logger.Error(ex, $"Controller : {ControllerID} - "); }
        }
        /// <summary>
        /// Returns the raw response body on HTTP 200, and an empty string on any other status or on
        /// an exception; the request time is logged after each completed request.
        /// </summary>
        protected string GetSessionID()
        {
            string ret = string.Empty;
            try
            {
                string path = "https://" + Address + ":3443/fcgi-bin/system.login";
                Stopwatch errorTimer = new Stopwatch();
                Chilkat.Http ChilHttp = new Chilkat.Http();
                ChilHttp.Login = Username;
                ChilHttp.Password = Password;

                errorTimer.Start();
                var responseRaw = ChilHttp.QuickGetStr(path);
                errorTimer.Stop();
                Logger.Info($"Retrieving SessionId for controller [{ControllerID}] @ [{Address}] using HTTPS took {errorTimer.ElapsedMilliseconds}ms.");

                if (ChilHttp.LastStatus == 200)
                {
                    ret = responseRaw;
                }
            }
            catch (Exception ex) { Logger.Error(ex); }
            return ret;
        }
    }
}
