/*
 * Connects to a video management server through the VideoOS Platform SDK and reports its cameras
 * as pipe-delimited event messages. The constructor builds _serverURI, which Connect uses to
 * register and log in and which Disconnect uses to remove the server from the SDK environment.
 * GetCameraList recursively filters the configured camera items and packs one SE099 line per
 * camera into a single message raised through OnEventAvailable. Online and offline notices use the
 * same message shape with a different code. Nothing is queued, so queue processing does no work.
 */
using IS2000Common;
using IS2000Common.Enums;
using System;
using System.Collections.Generic;
using System.Net;
using VideoOS.Platform.SDK;
using VideoOS.Platform.Login;
using Environment = VideoOS.Platform.SDK.Environment;
using ISMilestone.Objects;
using VideoOS.Platform;

namespace ISMilestone
{
    public class MilestoneVMS : IS2000Common.BaseClass.VideoController
    {
        /// <summary>
        /// Server address shared by Connect and Disconnect; it is fixed once the constructor runs.
        /// </summary>
        private Uri _serverURI = null;
        internal MilestoneVMS(uint controllerID, string ipAddress, uint port, string username, string password)
        {
            this.ControllerID = controllerID;
            this.Address = ipAddress;
            this.Port = port;
            this.Username = username;
            this.Password = password;

            _serverURI = new Uri(!ipAddress.ToLower().Contains("http") ? "http://" + ipAddress + ":" + Port.ToString() : ipAddress);
        }

        /// <summary>MilestoneVMS is built by its own constructor; the parameter form of the base class is not used.</summary>
        protected override void CreateVMS(Dictionary<string, string> parameters)
        {
        }

        /// <summary>Cameras are listed on request; nothing is queued for the server.</summary>
        public override bool NeedsProcessQueue()
        {
            return false;
        }

        /// <summary>
        /// Empty because NeedsProcessQueue returns false.
        /// </summary>
        public override void ProcessQueues()
        {
        }

        protected override void ControllerOnlineMessage()
        {
            RaiseControllerMessage("PO001");
        }

        protected override void ControllerOfflineMessage()
        {
            RaiseControllerMessage("PO003");
        }

        private void RaiseControllerMessage(string code)
        {
            IS2000Common.ISMessage message = new IS2000Common.ISMessage();
            message.ControllerID = ControllerID;
            message.CommandType = ISCommandType.ControllerDownload;
            message.IPAddress = Address;
            message.PointType = ISPoint.Controller;
            // The only entry is event0, with the fields code|timestamp|controller ID|address|,
            // then an empty field and a trailing pipe.
            message.results.Add("event0", $"{code}|{DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss")}|{this.ControllerID}|{this.Address}||");
            OnEventAvailable(new ISMessageArgs() { message = message });
        }

        public override void Connect()
        {
            try
            {
                // Builds credentials for this URI with Basic authentication.
                var loginResult = Util.BuildCredentialCache(_serverURI, Username, Password, "Basic");
                // The server is added before Login is called on the same URI. Each failure below
                // is logged and not rethrown, so the caller cannot tell from this method whether
                // login succeeded.
                Environment.AddServer(_serverURI, loginResult, false);
                Environment.Login(_serverURI, false);
            }
            catch (VideoOS.Platform.SDK.Platform.InvalidCredentialsMIPException e)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Level1, String.Format("Invalid Credentials - Server : {0} /t Username : {1}", _serverURI, Username));
                Logger.Instance.LogException(ISLoggingLevel.Level1, e);
            }
            catch (VideoOS.Platform.SDK.Platform.ServerNotFoundMIPException e)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Level1, String.Format("Server Not Found - Server : {0}", _serverURI));
                Logger.Instance.LogException(ISLoggingLevel.Level1, e);
            }
            catch (VideoOS.Platform.SDK.Platform.LoginFailedInternalMIPException e)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Level1, String.Format("Internal Login Failure - Server : {0} /t Username : {1}", _serverURI, Username));
                Logger.Instance.LogException(ISLoggingLevel.Level1, e);
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.Level1, e);
            }
        }

        public override void Disconnect()
        {
            try
            {
                // A failure is only logged, so Disconnect never throws.
                Environment.RemoveServer(_serverURI);
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.Level1, e);
            }
        }

        public override void GetCameraList()
        {
            List<Camera> cameraList = new List<Camera>();
            // The configured items go through the recursive filter, which keeps only camera items
            // that are not folders.
            var itemList = Configuration.Instance.GetItemsByKind(Kind.Camera);

            itemList = GetCameraList(itemList);

            foreach (var item in itemList)
            {
                Camera cam = new Camera();
                cam.CameraName = item.Name;
                cam.ServerName = item.FQID.ServerId.ServerHostname;
                cam.CameraID = item.FQID.ObjectId.ToString();
                cameraList.Add(cam);
            }

            IS2000Common.ISMessage message = new IS2000Common.ISMessage();
            message.ControllerID = ControllerID;
            message.CommandType = ISCommandType.CameraList;
            message.IPAddress = Address;
            message.PointType = ISPoint.Camera;

            // The counter gives the result keys event0, event1 and so on, in list order. With no
            // cameras the message is still raised, but its results are empty.
            int i = 0;

            foreach (Camera camera in cameraList)
            {
                string formattedMsg = $"SE099|{DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss")}|{this.ControllerID}|{camera.ServerName}|{camera.CameraName}|{camera.CameraID}|";
                message.results.Add($"event{i++}", formattedMsg);
                // Each line is also logged at Level16, with a millisecond timestamp.
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Level16, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - GetCameraList Event - " + this.Address + " - " + formattedMsg);
            }

            OnEventAvailable(new ISMessageArgs() { message = message });
        }

        /// <summary>
        /// Walks the tree depth-first. A qualifying item is added before its descendants, and any
        /// item whose HasChildren is not No is descended into, whatever its kind. Duplicates are
        /// not removed.
        /// </summary>
        private List<VideoOS.Platform.Item> GetCameraList(List<VideoOS.Platform.Item> itemList)
        {
            List<VideoOS.Platform.Item> returnedList = new List<VideoOS.Platform.Item>();

            foreach (var item in itemList)
            {
                if(item.FQID.Kind == Kind.Camera && item.FQID.FolderType == FolderType.No)
                    returnedList.Add(item);

                if (item.HasChildren != HasChildren.No)
                {
                    returnedList.AddRange(GetCameraList(item.GetChildren()));
                }
            }

            return returnedList;
        }
    }
}
