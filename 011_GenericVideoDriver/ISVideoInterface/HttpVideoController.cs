/*
 * Talks to one video server over HTTP with JSON answers and reports through ISMessage results.
 * Each queue pass, started by the manager's timer, first connects if needed by reading /status,
 * then runs the queued commands, of which only CameraList does anything, then polls /events after
 * the highest sequence number seen so far, kept in _lastEvent. Any failure in a pass is logged
 * and, if the server was connected, marks it offline, so the next pass connects again.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Web.Script.Serialization;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;

namespace ISVideoInterface
{
    /// <summary>
    /// One video server reached over HTTP (digest login, JSON answers), used for every VideoServerType:
    /// GET /status (serial, firmware), GET /cameras ([{id,name,server}]) and GET /events?after=seq
    /// ([{seq,code,item,card,detail,time}]). Results go out as "code|time|ctrl|detail|item|card|fw".
    /// </summary>
    public class HttpVideoController : VideoController
    {
        private const string TIME_FORMAT = "MMM dd, yyyy  HH:mm:ss";
        private static readonly int TIMEOUT = 5; // s
        private readonly JavaScriptSerializer _json = new JavaScriptSerializer();
        private long _lastEvent;

        public HttpVideoController(uint controllerID, VideoServerType serverType, Dictionary<string, string> parameters)
            : base(controllerID, parameters)
        {
            ServerType = serverType;
        }

        public VideoServerType ServerType { get; private set; }

        protected override void CreateVMS(Dictionary<string, string> parameters)
        {
            string value;
            CommandQueue = new Queue<ISCommand>();
            Username = parameters.TryGetValue("UserName", out value) ? value : "";
            Password = parameters.TryGetValue("Password", out value) ? value : "";
            Address = parameters.TryGetValue("Address", out value) ? value : "";
            // Prefixing "0" lets an empty value parse as port 0; "8080" becomes "08080" and parses
            // to 8080, while non-digits throw.
            Port = parameters.TryGetValue("Port", out value) ? uint.Parse("0" + value) : 80;
        }

        private string Url(string path)
        {
            return (Address.ToLower().StartsWith("http") ? Address : "http://" + Address + ":" + Port) + path;
        }

        private object Get(string path)
        {
            // JavaScriptSerializer returns a dictionary for a JSON object and an object array for
            // a JSON array, which the callers cast to.
            return _json.DeserializeObject(ChilKatHttp("HttpVideoController", Url(path), TIMEOUT, TIMEOUT));
        }

        private static string Field(IDictionary<string, object> item, string name)
        {
            object value;
            // A missing or null field yields an empty string; numbers are formatted with the
            // invariant culture.
            return item.TryGetValue(name, out value) && value != null ? Convert.ToString(value, CultureInfo.InvariantCulture) : "";
        }

        private void Send(params string[] results)
        {
            var message = new ISMessage { ControllerID = ControllerID, IPAddress = Address };
            // All results share one message, keyed event0, event1 and so on.
            for (int i = 0; i < results.Length; i++)
                message.results.Add("event" + i, results[i]);
            OnEventAvailable(new ISMessageArgs { message = message });
        }

        /// <summary>Reads the server's status; the first answer brings the controller online.</summary>
        public override void Connect()
        {
            // The status request comes before the Connected check, so a failure throws before
            // anything is marked; an already connected server is queried but raises no messages.
            var status = (IDictionary<string, object>)Get("/status");
            if (Connected) return;
            Connected = true;
            ControllerOnlineMessage();
            Send($"SE007|{DateTime.Now.ToString(TIME_FORMAT)}|{ControllerID}|{Field(status, "serial")}|0||{Field(status, "firmware")}");
        }

        public override void Disconnect()
        {
            Connected = false;
        }

        public override bool NeedsProcessQueue()
        {
            return true;
        }

        /// <summary>Connects if needed, runs the queued commands, then fetches the new events. A failed
        /// request on a connected server takes it offline.</summary>
        public override void ProcessQueues()
        {
            try
            {
                if (!Connected) Connect();
                while (true)
                {
                    ISCommand cmd;
                    lock (_commandListLock)
                    {
                        if (CommandQueue.Count == 0) break;
                        // The command is only peeked while it runs and dequeued afterwards, so if
                        // GetCameraList throws it stays queued for the next pass; other command
                        // types are dequeued with no action.
                        cmd = CommandQueue.Peek();
                    }
                    if (cmd.CommandType == ISCommandType.CameraList) GetCameraList();
                    lock (_commandListLock) CommandQueue.Dequeue();
                }
                var results = new List<string>();
                foreach (IDictionary<string, object> e in (IEnumerable)Get("/events?after=" + _lastEvent))
                {
                    // _lastEvent keeps the largest seq, not the last: seq 5, 7, 6 leave 7, so the
                    // next request asks for events after 7.
                    _lastEvent = Math.Max(_lastEvent, long.Parse(Field(e, "seq")));
                    DateTime time;
                    // Event times are parsed with the current culture; one that does not parse is
                    // stamped with the local time now.
                    string when = DateTime.TryParse(Field(e, "time"), out time) ? time.ToString(TIME_FORMAT) : DateTime.Now.ToString(TIME_FORMAT);
                    results.Add($"{Field(e, "code")}|{when}|{ControllerID}|{Field(e, "detail")}|{Field(e, "item")}|{Field(e, "card")}|");
                }
                if (results.Count > 0) Send(results.ToArray());
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
                // The offline event is raised only on the change from connected, so repeated
                // failures give a single PO003.
                if (Connected)
                {
                    Connected = false;
                    ControllerOfflineMessage();
                }
            }
        }

        /// <summary>Sends the camera list as SE099|time|ctrl|server|name|id| results, one per camera.</summary>
        public override void GetCameraList()
        {
            var results = new List<string>();
            foreach (IDictionary<string, object> camera in (IEnumerable)Get("/cameras"))
                results.Add($"SE099|{DateTime.Now.ToString(TIME_FORMAT)}|{ControllerID}|{Field(camera, "server")}|{Field(camera, "name")}|{Field(camera, "id")}|");
            Send(results.ToArray());
        }

        protected override void ControllerOnlineMessage()
        {
            Send($"PO001|{DateTime.Now.ToString(TIME_FORMAT)}|{ControllerID}|{Address}|0||");
        }

        protected override void ControllerOfflineMessage()
        {
            Send($"PO003|{DateTime.Now.ToString(TIME_FORMAT)}|{ControllerID}|{Address}|0||");
        }
    }
}
