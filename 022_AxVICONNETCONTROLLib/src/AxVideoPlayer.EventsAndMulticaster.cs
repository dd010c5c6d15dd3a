/*
 * Turns calls arriving on the video player's _IVideoPlayerEvents callback interface into events on
 * an AxVideoPlayer. AxVideoPlayerEventMulticaster holds a reference to its AxVideoPlayer. For each
 * callback it implements, it packs the callback's arguments into a small argument object and
 * passes that object to the parent's matching RaiseOnOn method, with the parent itself as sender.
 * The argument classes only store what they are given, without checks or conversion, and the
 * delegate types give each event a handler signature of sender plus its argument class.
 * OnPlaybackFinished and OnArchivingProgress take no arguments and send a plain System.EventArgs
 * instead.
 */
namespace AxVICONNETCONTROLLib
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Argument object for the site-down callback; it holds the site name exactly as the callback
    /// passed it, null included, in a public writable field.
    /// </summary>
    public class _IVideoPlayerEvents_OnSiteDownEvent
    {
        public string bstrSiteName;

        public _IVideoPlayerEvents_OnSiteDownEvent(string bstrSiteName)
        {
            this.bstrSiteName = bstrSiteName;
        }
    }

    /// <summary>
    /// Same shape as the site-down arguments; the two differ only in type, so handlers tell them
    /// apart by the event they subscribe to, not by the data.
    /// </summary>
    public class _IVideoPlayerEvents_OnSiteUpEvent
    {
        public string bstrSiteName;

        public _IVideoPlayerEvents_OnSiteUpEvent(string bstrSiteName)
        {
            this.bstrSiteName = bstrSiteName;
        }
    }

    /// <summary>
    /// Arguments for a device going offline, identified by the pair of site name and camera number;
    /// the number is stored as given with no range check, so zero or negative values reach handlers
    /// unchanged.
    /// </summary>
    public class _IVideoPlayerEvents_OnDeviceOfflineEvent
    {
        public string bstrSiteName;
        public int nCameraNumber;

        public _IVideoPlayerEvents_OnDeviceOfflineEvent(string bstrSiteName, int nCameraNumber)
        {
            this.bstrSiteName = bstrSiteName;
            this.nCameraNumber = nCameraNumber;
        }
    }

    public class _IVideoPlayerEvents_OnDeviceOnlineEvent
    {
        public string bstrSiteName;
        public int nCameraNumber;

        public _IVideoPlayerEvents_OnDeviceOnlineEvent(string bstrSiteName, int nCameraNumber)
        {
            this.bstrSiteName = bstrSiteName;
            this.nCameraNumber = nCameraNumber;
        }
    }

    /// <summary>
    /// Carries only the site and camera number, so the event object itself does not hold the
    /// device's name.
    /// </summary>
    public class _IVideoPlayerEvents_OnDeviceNameChangedEvent
    {
        public string bstrSiteName;
        public int nCameraNumber;

        public _IVideoPlayerEvents_OnDeviceNameChangedEvent(string bstrSiteName, int nCameraNumber)
        {
            this.bstrSiteName = bstrSiteName;
            this.nCameraNumber = nCameraNumber;
        }
    }

    /// <summary>
    /// The time stamp is kept as seven separate integers rather than a DateTime, so nothing here
    /// checks it: a callback with nMonth 13 or nDay 0 is stored as is, while building a DateTime
    /// from those values later would throw ArgumentOutOfRangeException.
    /// </summary>
    public class _IVideoPlayerEvents_OnDeviceMotionDetectionEvent
    {
        public string bstrSiteName;
        public int nCameraNumber;
        public int nYear;
        public int nMonth;
        public int nDay;
        public int nHour;
        public int nMinute;
        public int nSecond;
        public int nMilliseconds;

        /// <summary>
        /// Parameter order matters: the camera number comes second, then year down to milliseconds;
        /// swapping two int arguments still compiles but mislabels the time.
        /// </summary>
        public _IVideoPlayerEvents_OnDeviceMotionDetectionEvent(string bstrSiteName, int nCameraNumber, int nYear, int nMonth, int nDay, int nHour, int nMinute, int nSecond, int nMilliseconds)
        {
            this.bstrSiteName = bstrSiteName;
            this.nCameraNumber = nCameraNumber;
            this.nYear = nYear;
            this.nMonth = nMonth;
            this.nDay = nDay;
            this.nHour = nHour;
            this.nMinute = nMinute;
            this.nSecond = nSecond;
            this.nMilliseconds = nMilliseconds;
        }
    }

    /// <summary>
    /// Dropped content arrives as one string; no parsing or splitting is done here.
    /// </summary>
    public class _IVideoPlayerEvents_OnOleDropEvent
    {
        public string bstrDropped;

        public _IVideoPlayerEvents_OnOleDropEvent(string bstrDropped)
        {
            this.bstrDropped = bstrDropped;
        }
    }

    /// <summary>
    /// Mouse coordinates are stored as received, with no conversion between coordinate spaces; the
    /// left and right button down and up events and the double-click event all share this
    /// two-integer shape in separate types.
    /// </summary>
    public class _IVideoPlayerEvents_OnLButtonDownEvent
    {
        public int cursorX;
        public int cursorY;

        public _IVideoPlayerEvents_OnLButtonDownEvent(int cursorX, int cursorY)
        {
            this.cursorX = cursorX;
            this.cursorY = cursorY;
        }
    }

    public class _IVideoPlayerEvents_OnLButtonUpEvent
    {
        public int cursorX;
        public int cursorY;

        public _IVideoPlayerEvents_OnLButtonUpEvent(int cursorX, int cursorY)
        {
            this.cursorX = cursorX;
            this.cursorY = cursorY;
        }
    }

    public class _IVideoPlayerEvents_OnRButtonDownEvent
    {
        public int cursorX;
        public int cursorY;

        public _IVideoPlayerEvents_OnRButtonDownEvent(int cursorX, int cursorY)
        {
            this.cursorX = cursorX;
            this.cursorY = cursorY;
        }
    }

    public class _IVideoPlayerEvents_OnRButtonUpEvent
    {
        public int cursorX;
        public int cursorY;

        public _IVideoPlayerEvents_OnRButtonUpEvent(int cursorX, int cursorY)
        {
            this.cursorX = cursorX;
            this.cursorY = cursorY;
        }
    }

    public class _IVideoPlayerEvents_OnDoubleClickEvent
    {
        public int cursorX;
        public int cursorY;

        public _IVideoPlayerEvents_OnDoubleClickEvent(int cursorX, int cursorY)
        {
            this.cursorX = cursorX;
            this.cursorY = cursorY;
        }
    }

    /// <summary>
    /// The requester data is kept as a raw string; any XML parsing is left to the handler, and
    /// malformed text is not detected here.
    /// </summary>
    public class _IVideoPlayerEvents_OnGotRequestToBePrimaryEvent
    {
        public string xmlRequesterData;

        public _IVideoPlayerEvents_OnGotRequestToBePrimaryEvent(string xmlRequesterData)
        {
            this.xmlRequesterData = xmlRequesterData;
        }
    }

    /// <summary>
    /// bSuccess stays an int rather than becoming a bool, so handlers decide how to read it; a
    /// value of 2, for example, is passed on unchanged.
    /// </summary>
    public class _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEvent
    {
        public int bSuccess;

        public _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEvent(int bSuccess)
        {
            this.bSuccess = bSuccess;
        }
    }

    /// <summary>
    /// Same time-stamp layout as the motion detection arguments, but the second value is a sensor
    /// name string in place of a camera number.
    /// </summary>
    public class _IVideoPlayerEvents_OnSensorActivationEvent
    {
        public string bstrSiteName;
        public string bstrSensorName;
        public int nYear;
        public int nMonth;
        public int nDay;
        public int nHour;
        public int nMinute;
        public int nSecond;
        public int nMilliseconds;

        public _IVideoPlayerEvents_OnSensorActivationEvent(string bstrSiteName, string bstrSensorName, int nYear, int nMonth, int nDay, int nHour, int nMinute, int nSecond, int nMilliseconds)
        {
            this.bstrSiteName = bstrSiteName;
            this.bstrSensorName = bstrSensorName;
            this.nYear = nYear;
            this.nMonth = nMonth;
            this.nDay = nDay;
            this.nHour = nHour;
            this.nMinute = nMinute;
            this.nSecond = nSecond;
            this.nMilliseconds = nMilliseconds;
        }
    }

    /// <summary>
    /// The notification text is forwarded without change, including null or empty strings.
    /// </summary>
    public class _IVideoPlayerEvents_OnUserNotifyReceivedEvent
    {
        public string notification;

        public _IVideoPlayerEvents_OnUserNotifyReceivedEvent(string notification)
        {
            this.notification = notification;
        }
    }

    /// <summary>
    /// Each delegate pairs the sender object with one argument class, so a handler written for one
    /// event cannot be attached to another even when the fields match, as with the five mouse
    /// events.
    /// </summary>
    public delegate void _IVideoPlayerEvents_OnSiteDownEventHandler(object sender, _IVideoPlayerEvents_OnSiteDownEvent e);

    public delegate void _IVideoPlayerEvents_OnSiteUpEventHandler(object sender, _IVideoPlayerEvents_OnSiteUpEvent e);

    public delegate void _IVideoPlayerEvents_OnDeviceOfflineEventHandler(object sender, _IVideoPlayerEvents_OnDeviceOfflineEvent e);

    public delegate void _IVideoPlayerEvents_OnDeviceOnlineEventHandler(object sender, _IVideoPlayerEvents_OnDeviceOnlineEvent e);

    public delegate void _IVideoPlayerEvents_OnDeviceNameChangedEventHandler(object sender, _IVideoPlayerEvents_OnDeviceNameChangedEvent e);

    public delegate void _IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler(object sender, _IVideoPlayerEvents_OnDeviceMotionDetectionEvent e);

    public delegate void _IVideoPlayerEvents_OnOleDropEventHandler(object sender, _IVideoPlayerEvents_OnOleDropEvent e);

    public delegate void _IVideoPlayerEvents_OnLButtonDownEventHandler(object sender, _IVideoPlayerEvents_OnLButtonDownEvent e);

    public delegate void _IVideoPlayerEvents_OnLButtonUpEventHandler(object sender, _IVideoPlayerEvents_OnLButtonUpEvent e);

    public delegate void _IVideoPlayerEvents_OnRButtonDownEventHandler(object sender, _IVideoPlayerEvents_OnRButtonDownEvent e);

    public delegate void _IVideoPlayerEvents_OnRButtonUpEventHandler(object sender, _IVideoPlayerEvents_OnRButtonUpEvent e);

    public delegate void _IVideoPlayerEvents_OnDoubleClickEventHandler(object sender, _IVideoPlayerEvents_OnDoubleClickEvent e);

    public delegate void _IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler(object sender, _IVideoPlayerEvents_OnGotRequestToBePrimaryEvent e);

    public delegate void _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler(object sender, _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEvent e);

    public delegate void _IVideoPlayerEvents_OnSensorActivationEventHandler(object sender, _IVideoPlayerEvents_OnSensorActivationEvent e);

    public delegate void _IVideoPlayerEvents_OnUserNotifyReceivedEventHandler(object sender, _IVideoPlayerEvents_OnUserNotifyReceivedEvent e);

    /// <summary>
    /// ClassInterfaceType.None stops COM interop from generating a class interface for this type,
    /// so COM sees it only through the interfaces it implements, here _IVideoPlayerEvents.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    public class AxVideoPlayerEventMulticaster : VICONNETCONTROLLib._IVideoPlayerEvents
    {
        /// <summary>
        /// Set once in the constructor and never changed; every callback dereferences it, so
        /// constructing with null makes the first callback throw NullReferenceException.
        /// </summary>
        private AxVideoPlayer parent;

        public AxVideoPlayerEventMulticaster(AxVideoPlayer parent)
        {
            this.parent = parent;
        }

        /// <summary>
        /// The methods are virtual, so a subclass can intercept a callback; an override that skips
        /// the base call stops that event from reaching the parent.
        /// </summary>
        public virtual void OnSiteDown(string bstrSiteName)
        {
            _IVideoPlayerEvents_OnSiteDownEvent e = new _IVideoPlayerEvents_OnSiteDownEvent(bstrSiteName);
            parent.RaiseOnOnSiteDown(parent, e);
        }

        public virtual void OnSiteUp(string bstrSiteName)
        {
            _IVideoPlayerEvents_OnSiteUpEvent e = new _IVideoPlayerEvents_OnSiteUpEvent(bstrSiteName);
            parent.RaiseOnOnSiteUp(parent, e);
        }

        public virtual void OnDeviceOffline(string bstrSiteName, int nCameraNumber)
        {
            _IVideoPlayerEvents_OnDeviceOfflineEvent e = new _IVideoPlayerEvents_OnDeviceOfflineEvent(bstrSiteName, nCameraNumber);
            parent.RaiseOnOnDeviceOffline(parent, e);
        }

        public virtual void OnDeviceOnline(string bstrSiteName, int nCameraNumber)
        {
            _IVideoPlayerEvents_OnDeviceOnlineEvent e = new _IVideoPlayerEvents_OnDeviceOnlineEvent(bstrSiteName, nCameraNumber);
            parent.RaiseOnOnDeviceOnline(parent, e);
        }

        /// <summary>
        /// Playback finished carries no data, so a fresh System.EventArgs is created instead of a
        /// dedicated argument class.
        /// </summary>
        public virtual void OnPlaybackFinished()
        {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnOnPlaybackFinished(parent, e);
        }

        public virtual void OnDeviceNameChanged(string bstrSiteName, int nCameraNumber)
        {
            _IVideoPlayerEvents_OnDeviceNameChangedEvent e = new _IVideoPlayerEvents_OnDeviceNameChangedEvent(bstrSiteName, nCameraNumber);
            parent.RaiseOnOnDeviceNameChanged(parent, e);
        }

        /// <summary>
        /// All nine callback values pass straight through, in the same order, to the argument
        /// constructor, and the result is raised on the parent.
        /// </summary>
        public virtual void OnDeviceMotionDetection(string bstrSiteName, int nCameraNumber, int nYear, int nMonth, int nDay, int nHour, int nMinute, int nSecond, int nMilliseconds)
        {
            _IVideoPlayerEvents_OnDeviceMotionDetectionEvent e = new _IVideoPlayerEvents_OnDeviceMotionDetectionEvent(bstrSiteName, nCameraNumber, nYear, nMonth, nDay, nHour, nMinute, nSecond, nMilliseconds);
            parent.RaiseOnOnDeviceMotionDetection(parent, e);
        }

        public virtual void OnOleDrop(string bstrDropped)
        {
            _IVideoPlayerEvents_OnOleDropEvent e = new _IVideoPlayerEvents_OnOleDropEvent(bstrDropped);
            parent.RaiseOnOnOleDrop(parent, e);
        }

        /// <summary>
        /// The parent, not this multicaster, is passed as the sender argument, so the source handed
        /// on with the click is the AxVideoPlayer.
        /// </summary>
        public virtual void OnLButtonDown(int cursorX, int cursorY)
        {
            _IVideoPlayerEvents_OnLButtonDownEvent e = new _IVideoPlayerEvents_OnLButtonDownEvent(cursorX, cursorY);
            parent.RaiseOnOnLButtonDown(parent, e);
        }

        public virtual void OnLButtonUp(int cursorX, int cursorY)
        {
            _IVideoPlayerEvents_OnLButtonUpEvent e = new _IVideoPlayerEvents_OnLButtonUpEvent(cursorX, cursorY);
            parent.RaiseOnOnLButtonUp(parent, e);
        }

        public virtual void OnRButtonDown(int cursorX, int cursorY)
        {
            _IVideoPlayerEvents_OnRButtonDownEvent e = new _IVideoPlayerEvents_OnRButtonDownEvent(cursorX, cursorY);
            parent.RaiseOnOnRButtonDown(parent, e);
        }

        public virtual void OnRButtonUp(int cursorX, int cursorY)
        {
            _IVideoPlayerEvents_OnRButtonUpEvent e = new _IVideoPlayerEvents_OnRButtonUpEvent(cursorX, cursorY);
            parent.RaiseOnOnRButtonUp(parent, e);
        }

        public virtual void OnDoubleClick(int cursorX, int cursorY)
        {
            _IVideoPlayerEvents_OnDoubleClickEvent e = new _IVideoPlayerEvents_OnDoubleClickEvent(cursorX, cursorY);
            parent.RaiseOnOnDoubleClick(parent, e);
        }

        public virtual void OnGotRequestToBePrimary(string xmlRequesterData)
        {
            _IVideoPlayerEvents_OnGotRequestToBePrimaryEvent e = new _IVideoPlayerEvents_OnGotRequestToBePrimaryEvent(xmlRequesterData);
            parent.RaiseOnOnGotRequestToBePrimary(parent, e);
        }

        /// <summary>
        /// The result value is forwarded without being interpreted.
        /// </summary>
        public virtual void OnGotReplyMakeLiveVideoPrimary(int bSuccess)
        {
            _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEvent e = new _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEvent(bSuccess);
            parent.RaiseOnOnGotReplyMakeLiveVideoPrimary(parent, e);
        }

        /// <summary>
        /// Builds the sensor arguments from the nine callback values, then hands them to the
        /// parent; no filtering happens here.
        /// </summary>
        public virtual void OnSensorActivation(string bstrSiteName, string bstrSensorName, int nYear, int nMonth, int nDay, int nHour, int nMinute, int nSecond, int nMilliseconds)
        {
            _IVideoPlayerEvents_OnSensorActivationEvent e = new _IVideoPlayerEvents_OnSensorActivationEvent(bstrSiteName, bstrSensorName, nYear, nMonth, nDay, nHour, nMinute, nSecond, nMilliseconds);
            parent.RaiseOnOnSensorActivation(parent, e);
        }

        /// <summary>
        /// Like OnPlaybackFinished, progress arrives with no amount attached, so the raised event
        /// tells only that progress occurred.
        /// </summary>
        public virtual void OnArchivingProgress()
        {
            System.EventArgs e = new System.EventArgs();
            parent.RaiseOnOnArchivingProgress(parent, e);
        }

        /// <summary>
        /// Follows the same create-then-raise pattern as the other callbacks, with the notification
        /// as the only value.
        /// </summary>
        public virtual void OnUserNotifyReceived(string notification)
        {
            _IVideoPlayerEvents_OnUserNotifyReceivedEvent e = new _IVideoPlayerEvents_OnUserNotifyReceivedEvent(notification);
            parent.RaiseOnOnUserNotifyReceived(parent, e);
        }
    }
}
