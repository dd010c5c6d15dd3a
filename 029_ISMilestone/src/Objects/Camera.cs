/*
 * Holds the text fields that describe one camera, and each field defaults to an empty string
 * rather than null.
 */
namespace ISMilestone.Objects
{
    public class Camera
    {
        private string _serverName = string.Empty;
        public string ServerName    {get { return _serverName; } set { _serverName = value; }}

        private string _cameraName = string.Empty;
        public string CameraName  { get { return _cameraName; } set { _cameraName = value; } }
        
        private string _cameraPath = string.Empty;
        public string CameraPath    { get { return _cameraPath; } set { _cameraPath = value; } }
        
        private string _cameraID = string.Empty;
        /// <summary>
        /// GetCameraList fills this with the item's object ID converted to a string.
        /// </summary>
        public string CameraID { get { return _cameraID; } set { _cameraID = value; } }

        public Camera()
        {
        }
    }
}
