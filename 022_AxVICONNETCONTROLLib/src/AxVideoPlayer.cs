/*
 * Wraps an ActiveX video player object in a Windows Forms control. Every public property accessor
 * and public virtual method first checks the ocx field, throwing InvalidActiveXStateException with
 * the member name and kind of access while it is null, and otherwise forwards its arguments and
 * result unchanged. AttachInterfaces fills ocx from the hosted object, CreateSink then connects a
 * multicaster built with this instance to the object's _IVideoPlayerEvents connection point, and
 * DetachSink disconnects it. Incoming events reach subscribers through the internal RaiseOn
 * methods, which invoke private delegate fields that the public events update with lock-free
 * compare-and-swap loops. Several parameterless overloads forward fixed argument values to the
 * object's full methods.
 */
namespace AxVICONNETCONTROLLib
{
    #pragma warning disable 1591


    [System.ComponentModel.DefaultEvent("OnSiteDown")]
    [System.ComponentModel.DesignTimeVisible(true)]
    [System.Windows.Forms.AxHost.ClsidAttribute("{8b499b36-a2ae-4d8d-a74c-59799f0dfeb6}")]
    public partial class AxVideoPlayer : System.Windows.Forms.AxHost
    {
        /// <summary>
        /// Interface to the hosted object that every property and method forwards to. It is null
        /// until AttachInterfaces succeeds, and each member tests it before use. A call made before
        /// the object exists therefore fails with InvalidActiveXStateException naming the member,
        /// not with a NullReferenceException deep in a forwarding line.
        /// </summary>
        private VICONNETCONTROLLib.IVideoPlayer ocx;
        /// <summary>
        /// Built in CreateSink with this instance passed in, and registered as the sink for the
        /// object's event interface. Its only link back to this control in the shown code is that
        /// constructor argument, which lets it reach the internal RaiseOn methods.
        /// </summary>
        private AxVICONNETCONTROLLib.AxVideoPlayerEventMulticaster eventMulticaster;
        /// <summary>
        /// Holds the connection made in CreateSink between the object and eventMulticaster.
        /// DetachSink calls Disconnect on it. If CreateSink failed before assigning it, that call
        /// throws, and DetachSink's catch absorbs the exception.
        /// </summary>
        private System.Windows.Forms.AxHost.ConnectionPointCookie cookie;
        /// <summary>
        /// Backing delegate for OnSiteDown. Like every delegate field below, it starts null and
        /// changes only through its event's add and remove loops. It is read and invoked only by
        /// its RaiseOn method, and a null value means there are no subscribers.
        /// </summary>
        private _IVideoPlayerEvents_OnSiteDownEventHandler AxVideoPlayerOnSiteDown;
        /// <summary>
        /// Backing delegate for OnSiteUp, updated by that event's compare-and-swap loops and
        /// invoked by RaiseOnOnSiteUp.
        /// </summary>
        private _IVideoPlayerEvents_OnSiteUpEventHandler AxVideoPlayerOnSiteUp;
        /// <summary>
        /// Backing delegate for OnDeviceOffline, read by RaiseOnOnDeviceOffline.
        /// </summary>
        private _IVideoPlayerEvents_OnDeviceOfflineEventHandler AxVideoPlayerOnDeviceOffline;
        /// <summary>
        /// Backing delegate for OnDeviceOnline, read by RaiseOnOnDeviceOnline.
        /// </summary>
        private _IVideoPlayerEvents_OnDeviceOnlineEventHandler AxVideoPlayerOnDeviceOnline;
        /// <summary>
        /// Typed as plain System.EventHandler because RaiseOnOnPlaybackFinished passes a bare
        /// EventArgs. Handlers of this event receive no event-specific data from this wrapper.
        /// </summary>
        private System.EventHandler AxVideoPlayerOnPlaybackFinished;
        /// <summary>
        /// Backing delegate for OnDeviceNameChanged, invoked by RaiseOnOnDeviceNameChanged.
        /// </summary>
        private _IVideoPlayerEvents_OnDeviceNameChangedEventHandler AxVideoPlayerOnDeviceNameChanged;
        /// <summary>
        /// Backing delegate for OnDeviceMotionDetection, invoked by RaiseOnOnDeviceMotionDetection.
        /// </summary>
        private _IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler AxVideoPlayerOnDeviceMotionDetection;
        /// <summary>
        /// Backing delegate for OnOleDrop, invoked by RaiseOnOnOleDrop.
        /// </summary>
        private _IVideoPlayerEvents_OnOleDropEventHandler AxVideoPlayerOnOleDrop;
        /// <summary>
        /// Backing delegate for OnLButtonDown. It and the next four fields for the other mouse
        /// events are filled only by handlers added through the matching public events.
        /// </summary>
        private _IVideoPlayerEvents_OnLButtonDownEventHandler AxVideoPlayerOnLButtonDown;
        private _IVideoPlayerEvents_OnLButtonUpEventHandler AxVideoPlayerOnLButtonUp;
        private _IVideoPlayerEvents_OnRButtonDownEventHandler AxVideoPlayerOnRButtonDown;
        private _IVideoPlayerEvents_OnRButtonUpEventHandler AxVideoPlayerOnRButtonUp;
        /// <summary>
        /// Backing delegate for OnDoubleClick, invoked by RaiseOnOnDoubleClick.
        /// </summary>
        private _IVideoPlayerEvents_OnDoubleClickEventHandler AxVideoPlayerOnDoubleClick;
        /// <summary>
        /// Backing delegate for OnGotRequestToBePrimary, invoked by RaiseOnOnGotRequestToBePrimary.
        /// </summary>
        private _IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler AxVideoPlayerOnGotRequestToBePrimary;
        /// <summary>
        /// Backing delegate for OnGotReplyMakeLiveVideoPrimary, invoked by
        /// RaiseOnOnGotReplyMakeLiveVideoPrimary.
        /// </summary>
        private _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler AxVideoPlayerOnGotReplyMakeLiveVideoPrimary;
        /// <summary>
        /// Backing delegate for OnSensorActivation, invoked by RaiseOnOnSensorActivation.
        /// </summary>
        private _IVideoPlayerEvents_OnSensorActivationEventHandler AxVideoPlayerOnSensorActivation;
        /// <summary>
        /// Plain EventHandler like the playback-finished field, since RaiseOnOnArchivingProgress
        /// passes only EventArgs. Any numeric progress has to be read separately through
        /// GetArchivingProgressPercent.
        /// </summary>
        private System.EventHandler AxVideoPlayerOnArchivingProgress;
        /// <summary>
        /// Backing delegate for OnUserNotifyReceived, the last event field, invoked by
        /// RaiseOnOnUserNotifyReceived.
        /// </summary>
        private _IVideoPlayerEvents_OnUserNotifyReceivedEventHandler AxVideoPlayerOnUserNotifyReceived;
        /// <summary>
        /// The CLSID string given to the AxHost base constructor is the one AxHost uses to create
        /// the hosted object. It is the same value as the ClsidAttribute on the class, and the two
        /// must be kept identical, or the designer and the runtime would refer to different COM
        /// classes.
        /// </summary>
        public AxVideoPlayer() : 
                base("8b499b36-a2ae-4d8d-a74c-59799f0dfeb6")
        {
        }

        /// <summary>
        /// Hidden serialization keeps this live value out of designer-written initialization code,
        /// so it is only ever read from the running object. The DispId attribute records the
        /// dispatch id 72 for the member.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(72)]
        public virtual VICONNETCONTROLLib.NetStatus ViconNetStatus
        {
            // No cached value is kept. Each read goes to the object, so the result reflects its
            // state at the moment of the call.
            get
            {
                // Precondition shared by every forwarding member: ocx must already have been set
                // by AttachInterfaces. Reading the property before then raises the exception
                // naming ViconNetStatus with PropertyGet.
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ViconNetStatus", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                // There is no setter, so the status can be observed through this wrapper but not
                // assigned.
                return this.ocx.ViconNetStatus;
            }
        }
        
        /// <summary>
        /// Read-write property backed directly by the object. The wrapper stores nothing itself, so
        /// a value set here is only as durable as the object keeps it.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        public virtual string SiteName
        {
            // Each get goes straight to the object and is not cached locally.
            get
            {
                // The same null guard as every other member. Before AttachInterfaces runs, even
                // reading a name fails with the exception instead of returning a default.
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SiteName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.SiteName;
            }
            // The setter reports PropertySet in its exception, so a failed write can be told apart
            // from a failed read of the same property.
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SiteName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                // The string is forwarded as given. Null or empty values are not checked here, and
                // whatever the object does with them applies.
                this.ocx.SiteName = value;
            }
        }
        
        /// <summary>
        /// Another read-write string held only by the object, with dispatch id 52. Its guards
        /// mirror SiteName's.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(52)]
        public virtual string StorageSiteName
        {
            // Reads go to the object on every call, with no local copy.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StorageSiteName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.StorageSiteName;
            }
            // The write is forwarded without validation after the usual null check.
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StorageSiteName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                // Null or empty names are passed through untouched to the object.
                this.ocx.StorageSiteName = value;
            }
        }
        
        /// <summary>
        /// Read-write string with dispatch id 87, forwarded the same way as the other site and
        /// storage names.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(87)]
        public virtual string StorageArchiveComboName
        {
            // The getter throws with PropertyGet while ocx is null.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StorageArchiveComboName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.StorageArchiveComboName;
            }
            // The setter throws with PropertySet while ocx is null, and otherwise writes straight
            // to the object.
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StorageArchiveComboName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                this.ocx.StorageArchiveComboName = value;
            }
        }
        
        /// <summary>
        /// Integer camera selector with dispatch id 7. The wrapper applies no range check.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        public virtual int CameraNumber
        {
            // Returns whatever number the object currently holds.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CameraNumber", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.CameraNumber;
            }
            // Negative or out-of-range numbers are forwarded unchanged. Any rejection happens in
            // the object, not here.
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CameraNumber", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                // The object receives the raw int.
                this.ocx.CameraNumber = value;
            }
        }
        
        /// <summary>
        /// Read-only name with no setter, so it cannot be assigned through this wrapper. Writes go
        /// through CameraNumber instead.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(28)]
        public virtual string CameraName
        {
            // The name is fetched fresh from the object on each access.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CameraName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.CameraName;
            }
        }
        
        /// <summary>
        /// Read-write audio site name with dispatch id 77, kept only by the object like the video
        /// site names.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(77)]
        public virtual string AudioSiteName
        {
            // Each get goes to the object.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("AudioSiteName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.AudioSiteName;
            }
            // The setter forwards the string without checks once ocx is present.
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("AudioSiteName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                this.ocx.AudioSiteName = value;
            }
        }
        
        /// <summary>
        /// Read-write integer with dispatch id 78. As with CameraNumber, no bounds are enforced in
        /// the wrapper.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(78)]
        public virtual int AudioDeviceNumber
        {
            // The value comes straight from the object.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("AudioDeviceNumber", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.AudioDeviceNumber;
            }
            // The value goes straight to the object, including negative values.
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("AudioDeviceNumber", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                this.ocx.AudioDeviceNumber = value;
            }
        }
        
        /// <summary>
        /// Read-only status enum from the interop library, returned exactly as the object reports
        /// it.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(23)]
        public virtual VICONNETCONTROLLib.SiteStatus SiteStatus
        {
            // The getter only. Status can be read here but not set.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SiteStatus", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.SiteStatus;
            }
        }
        
        /// <summary>
        /// This attribute pair is listed in the opposite order from most neighbouring properties,
        /// which makes no difference to either attribute.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(15)]
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        public virtual VICONNETCONTROLLib.PlayerType VideoMode
        {
            // Reports the object's current player mode as the library's PlayerType enum, with no
            // setter.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("VideoMode", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.VideoMode;
            }
        }
        
        /// <summary>
        /// Read-only player state with dispatch id 16. It is not cached, so polling it queries the
        /// object each time.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(16)]
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        public virtual VICONNETCONTROLLib.PlayerState VideoState
        {
            // Returns the PlayerState value unchanged.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("VideoState", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.VideoState;
            }
        }
        
        /// <summary>
        /// Takes no arguments, unlike GetCameraStatus, which asks about an explicitly named site
        /// and camera number. This property reads the status from the object's own current state.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(17)]
        public virtual VICONNETCONTROLLib.DeviceStatus CameraStatus
        {
            // Throws while ocx is null; otherwise returns the DeviceStatus enum unchanged.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CameraStatus", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.CameraStatus;
            }
        }
        
        /// <summary>
        /// Read-write integer with dispatch id 47. The wrapper neither clamps nor validates the
        /// quality value.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(47)]
        public virtual int LiveVideoQuality
        {
            // The current quality is read from the object on each call.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("LiveVideoQuality", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.LiveVideoQuality;
            }
            // Any int, including negatives, is forwarded as is.
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("LiveVideoQuality", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                this.ocx.LiveVideoQuality = value;
            }
        }
        
        /// <summary>
        /// Typed as int rather than bool. The wrapper does not map it to true or false, so callers
        /// pass and read whatever integers the object uses.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(48)]
        public virtual int LiveVideoUpdateModeEnabled
        {
            // The getter returns the raw integer.
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("LiveVideoUpdateModeEnabled", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.LiveVideoUpdateModeEnabled;
            }
            // The setter writes the raw integer after the null check.
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("LiveVideoUpdateModeEnabled", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                this.ocx.LiveVideoUpdateModeEnabled = value;
            }
        }
        
        /// <summary>
        /// Custom accessors replace the default field-like event so that the backing field can be
        /// updated without a lock. Concurrent add and remove calls from different threads each take
        /// effect, because a write is published only when the field still holds the value it was
        /// computed from.
        /// </summary>
        public event _IVideoPlayerEvents_OnSiteDownEventHandler OnSiteDown
        {
            add
            {
                // Takes a snapshot of the current chain. The loop builds the new chain from this
                // copy and retries if the field moves on first.
                _IVideoPlayerEvents_OnSiteDownEventHandler handler = this.AxVideoPlayerOnSiteDown;
                _IVideoPlayerEvents_OnSiteDownEventHandler prev;
                do
                {
                    prev = handler;
                    // Delegate.Combine returns value itself when prev is null, and otherwise
                    // appends it. For example, null plus A gives A, then A plus B gives a chain
                    // that calls A then B. Adding the same handler twice makes it run twice.
                    _IVideoPlayerEvents_OnSiteDownEventHandler newValue = ((_IVideoPlayerEvents_OnSiteDownEventHandler)(System.Delegate.Combine(prev, value)));
                    // CompareExchange stores newValue only if the field still equals prev, and
                    // returns the value it found. Example: this thread reads null, another thread
                    // stores A first, so the exchange returns A, which differs from null. The loop
                    // then repeats, combines A with value, and stores the full chain, so neither
                    // subscription is lost.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnSiteDown, newValue, prev);
                }
                while ((handler != prev));
            }
            // Removal mirrors add, swapping Combine for Remove inside the same retry loop.
            remove
            {
                // The snapshot that the Remove result is computed from.
                _IVideoPlayerEvents_OnSiteDownEventHandler handler = this.AxVideoPlayerOnSiteDown;
                _IVideoPlayerEvents_OnSiteDownEventHandler prev;
                do
                {
                    prev = handler;
                    // Delegate.Remove drops the last occurrence of value. Removing a handler that
                    // was never added returns prev unchanged, so the exchange rewrites the same
                    // chain. Removing the only handler returns null, which RaiseOnOnSiteDown
                    // treats as no subscribers.
                    _IVideoPlayerEvents_OnSiteDownEventHandler newValue = ((_IVideoPlayerEvents_OnSiteDownEventHandler)(System.Delegate.Remove(prev, value)));
                    // The loop ends only when the exchange found the field still equal to prev,
                    // meaning this removal was applied to the chain that was current at that
                    // moment.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnSiteDown, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Same lock-free add and remove scheme as OnSiteDown, applied to AxVideoPlayerOnSiteUp and
        /// fired by RaiseOnOnSiteUp.
        /// </summary>
        public event _IVideoPlayerEvents_OnSiteUpEventHandler OnSiteUp
        {
            add
            {
                _IVideoPlayerEvents_OnSiteUpEventHandler handler = this.AxVideoPlayerOnSiteUp;
                _IVideoPlayerEvents_OnSiteUpEventHandler prev;
                do
                {
                    prev = handler;
                    // Combine with a null prev yields value alone, which is the first-subscriber
                    // case.
                    _IVideoPlayerEvents_OnSiteUpEventHandler newValue = ((_IVideoPlayerEvents_OnSiteUpEventHandler)(System.Delegate.Combine(prev, value)));
                    // A changed field makes the exchange return a different chain, and the loop
                    // retries with it.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnSiteUp, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnSiteUpEventHandler handler = this.AxVideoPlayerOnSiteUp;
                _IVideoPlayerEvents_OnSiteUpEventHandler prev;
                do
                {
                    prev = handler;
                    // Remove leaves the chain as it was when value is not present.
                    _IVideoPlayerEvents_OnSiteUpEventHandler newValue = ((_IVideoPlayerEvents_OnSiteUpEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnSiteUp, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Subscription to device-offline notifications, using the same compare-and-swap accessors.
        /// The delegate type must match both the field and RaiseOnOnDeviceOffline's parameter.
        /// </summary>
        public event _IVideoPlayerEvents_OnDeviceOfflineEventHandler OnDeviceOffline
        {
            add
            {
                _IVideoPlayerEvents_OnDeviceOfflineEventHandler handler = this.AxVideoPlayerOnDeviceOffline;
                _IVideoPlayerEvents_OnDeviceOfflineEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnDeviceOfflineEventHandler newValue = ((_IVideoPlayerEvents_OnDeviceOfflineEventHandler)(System.Delegate.Combine(prev, value)));
                    // The retry loop makes concurrent subscriptions each land in the final chain.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnDeviceOffline, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnDeviceOfflineEventHandler handler = this.AxVideoPlayerOnDeviceOffline;
                _IVideoPlayerEvents_OnDeviceOfflineEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnDeviceOfflineEventHandler newValue = ((_IVideoPlayerEvents_OnDeviceOfflineEventHandler)(System.Delegate.Remove(prev, value)));
                    // When the last handler is removed the field becomes null, and
                    // RaiseOnOnDeviceOffline then does nothing.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnDeviceOffline, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Device-online subscription, with the same CAS pattern and its own backing field.
        /// </summary>
        public event _IVideoPlayerEvents_OnDeviceOnlineEventHandler OnDeviceOnline
        {
            add
            {
                _IVideoPlayerEvents_OnDeviceOnlineEventHandler handler = this.AxVideoPlayerOnDeviceOnline;
                _IVideoPlayerEvents_OnDeviceOnlineEventHandler prev;
                do
                {
                    prev = handler;
                    // A duplicate add appends a second copy, so the handler would run twice per
                    // event.
                    _IVideoPlayerEvents_OnDeviceOnlineEventHandler newValue = ((_IVideoPlayerEvents_OnDeviceOnlineEventHandler)(System.Delegate.Combine(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnDeviceOnline, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnDeviceOnlineEventHandler handler = this.AxVideoPlayerOnDeviceOnline;
                _IVideoPlayerEvents_OnDeviceOnlineEventHandler prev;
                do
                {
                    prev = handler;
                    // A single remove takes away one copy, the last occurrence, of a duplicated
                    // handler.
                    _IVideoPlayerEvents_OnDeviceOnlineEventHandler newValue = ((_IVideoPlayerEvents_OnDeviceOnlineEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnDeviceOnline, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Uses plain EventHandler, so subscribers receive the sender and EventArgs exactly as
        /// RaiseOnOnPlaybackFinished is given them, with no playback-specific payload.
        /// </summary>
        public event System.EventHandler OnPlaybackFinished
        {
            add
            {
                System.EventHandler handler = this.AxVideoPlayerOnPlaybackFinished;
                System.EventHandler prev;
                do
                {
                    prev = handler;
                    // The cast back to EventHandler is needed because Delegate.Combine returns the
                    // base Delegate type.
                    System.EventHandler newValue = ((System.EventHandler)(System.Delegate.Combine(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnPlaybackFinished, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                System.EventHandler handler = this.AxVideoPlayerOnPlaybackFinished;
                System.EventHandler prev;
                do
                {
                    prev = handler;
                    // Delegate.Remove likewise returns Delegate, hence the cast. A null result
                    // means no handlers remain.
                    System.EventHandler newValue = ((System.EventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnPlaybackFinished, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Device-name-change subscription, following the same add and remove loops.
        /// </summary>
        public event _IVideoPlayerEvents_OnDeviceNameChangedEventHandler OnDeviceNameChanged
        {
            add
            {
                _IVideoPlayerEvents_OnDeviceNameChangedEventHandler handler = this.AxVideoPlayerOnDeviceNameChanged;
                _IVideoPlayerEvents_OnDeviceNameChangedEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnDeviceNameChangedEventHandler newValue = ((_IVideoPlayerEvents_OnDeviceNameChangedEventHandler)(System.Delegate.Combine(prev, value)));
                    // The exchange compares references, so any change by another thread, even one
                    // producing an equal chain, triggers a retry.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnDeviceNameChanged, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnDeviceNameChangedEventHandler handler = this.AxVideoPlayerOnDeviceNameChanged;
                _IVideoPlayerEvents_OnDeviceNameChangedEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnDeviceNameChangedEventHandler newValue = ((_IVideoPlayerEvents_OnDeviceNameChangedEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnDeviceNameChanged, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Motion-detection subscription. The event argument type comes from the interop library
        /// and is passed to handlers unaltered.
        /// </summary>
        public event _IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler OnDeviceMotionDetection
        {
            add
            {
                _IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler handler = this.AxVideoPlayerOnDeviceMotionDetection;
                _IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler newValue = ((_IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler)(System.Delegate.Combine(prev, value)));
                    // The same publish-if-unchanged step as the other events.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnDeviceMotionDetection, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler handler = this.AxVideoPlayerOnDeviceMotionDetection;
                _IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler newValue = ((_IVideoPlayerEvents_OnDeviceMotionDetectionEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnDeviceMotionDetection, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// OLE drop subscription, maintained with the same lock-free accessors.
        /// </summary>
        public event _IVideoPlayerEvents_OnOleDropEventHandler OnOleDrop
        {
            add
            {
                _IVideoPlayerEvents_OnOleDropEventHandler handler = this.AxVideoPlayerOnOleDrop;
                _IVideoPlayerEvents_OnOleDropEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnOleDropEventHandler newValue = ((_IVideoPlayerEvents_OnOleDropEventHandler)(System.Delegate.Combine(prev, value)));
                    // Retries until the snapshot and the field agree.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnOleDrop, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnOleDropEventHandler handler = this.AxVideoPlayerOnOleDrop;
                _IVideoPlayerEvents_OnOleDropEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnOleDropEventHandler newValue = ((_IVideoPlayerEvents_OnOleDropEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnOleDrop, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Left-button-down subscription. This and the next three button events each have their own
        /// field, so handlers for one button action never see another.
        /// </summary>
        public event _IVideoPlayerEvents_OnLButtonDownEventHandler OnLButtonDown
        {
            add
            {
                _IVideoPlayerEvents_OnLButtonDownEventHandler handler = this.AxVideoPlayerOnLButtonDown;
                _IVideoPlayerEvents_OnLButtonDownEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnLButtonDownEventHandler newValue = ((_IVideoPlayerEvents_OnLButtonDownEventHandler)(System.Delegate.Combine(prev, value)));
                    // The publish step for the left-button-down chain.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnLButtonDown, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnLButtonDownEventHandler handler = this.AxVideoPlayerOnLButtonDown;
                _IVideoPlayerEvents_OnLButtonDownEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnLButtonDownEventHandler newValue = ((_IVideoPlayerEvents_OnLButtonDownEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnLButtonDown, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Left-button-up subscription, with accessors identical in shape to OnLButtonDown's.
        /// </summary>
        public event _IVideoPlayerEvents_OnLButtonUpEventHandler OnLButtonUp
        {
            add
            {
                _IVideoPlayerEvents_OnLButtonUpEventHandler handler = this.AxVideoPlayerOnLButtonUp;
                _IVideoPlayerEvents_OnLButtonUpEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnLButtonUpEventHandler newValue = ((_IVideoPlayerEvents_OnLButtonUpEventHandler)(System.Delegate.Combine(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnLButtonUp, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnLButtonUpEventHandler handler = this.AxVideoPlayerOnLButtonUp;
                _IVideoPlayerEvents_OnLButtonUpEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnLButtonUpEventHandler newValue = ((_IVideoPlayerEvents_OnLButtonUpEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnLButtonUp, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Right-button-down subscription, using the same pattern.
        /// </summary>
        public event _IVideoPlayerEvents_OnRButtonDownEventHandler OnRButtonDown
        {
            add
            {
                _IVideoPlayerEvents_OnRButtonDownEventHandler handler = this.AxVideoPlayerOnRButtonDown;
                _IVideoPlayerEvents_OnRButtonDownEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnRButtonDownEventHandler newValue = ((_IVideoPlayerEvents_OnRButtonDownEventHandler)(System.Delegate.Combine(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnRButtonDown, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnRButtonDownEventHandler handler = this.AxVideoPlayerOnRButtonDown;
                _IVideoPlayerEvents_OnRButtonDownEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnRButtonDownEventHandler newValue = ((_IVideoPlayerEvents_OnRButtonDownEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnRButtonDown, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Right-button-up subscription, using the same pattern.
        /// </summary>
        public event _IVideoPlayerEvents_OnRButtonUpEventHandler OnRButtonUp
        {
            add
            {
                _IVideoPlayerEvents_OnRButtonUpEventHandler handler = this.AxVideoPlayerOnRButtonUp;
                _IVideoPlayerEvents_OnRButtonUpEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnRButtonUpEventHandler newValue = ((_IVideoPlayerEvents_OnRButtonUpEventHandler)(System.Delegate.Combine(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnRButtonUp, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnRButtonUpEventHandler handler = this.AxVideoPlayerOnRButtonUp;
                _IVideoPlayerEvents_OnRButtonUpEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnRButtonUpEventHandler newValue = ((_IVideoPlayerEvents_OnRButtonUpEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnRButtonUp, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Double-click subscription. Its handlers run from RaiseOnOnDoubleClick in the order they
        /// were added.
        /// </summary>
        public event _IVideoPlayerEvents_OnDoubleClickEventHandler OnDoubleClick
        {
            add
            {
                _IVideoPlayerEvents_OnDoubleClickEventHandler handler = this.AxVideoPlayerOnDoubleClick;
                _IVideoPlayerEvents_OnDoubleClickEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnDoubleClickEventHandler newValue = ((_IVideoPlayerEvents_OnDoubleClickEventHandler)(System.Delegate.Combine(prev, value)));
                    // On success the field holds the combined chain, and handler equals prev, so
                    // the loop exits.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnDoubleClick, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnDoubleClickEventHandler handler = this.AxVideoPlayerOnDoubleClick;
                _IVideoPlayerEvents_OnDoubleClickEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnDoubleClickEventHandler newValue = ((_IVideoPlayerEvents_OnDoubleClickEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnDoubleClick, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Subscription for the request-to-be-primary event, using the same compare-and-swap
        /// accessors. Replies to the object go through AcknowledgeRequestToBePrimary, which the
        /// wrapper forwards like any other method.
        /// </summary>
        public event _IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler OnGotRequestToBePrimary
        {
            add
            {
                _IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler handler = this.AxVideoPlayerOnGotRequestToBePrimary;
                _IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler newValue = ((_IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler)(System.Delegate.Combine(prev, value)));
                    // The exchange-and-compare step that makes concurrent adds safe to interleave.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnGotRequestToBePrimary, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler handler = this.AxVideoPlayerOnGotRequestToBePrimary;
                _IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler newValue = ((_IVideoPlayerEvents_OnGotRequestToBePrimaryEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnGotRequestToBePrimary, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Subscription for replies about making live video primary. Its handlers are fired by
        /// RaiseOnOnGotReplyMakeLiveVideoPrimary.
        /// </summary>
        public event _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler OnGotReplyMakeLiveVideoPrimary
        {
            add
            {
                _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler handler = this.AxVideoPlayerOnGotReplyMakeLiveVideoPrimary;
                _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler newValue = ((_IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler)(System.Delegate.Combine(prev, value)));
                    // The retry loop for this event's chain.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnGotReplyMakeLiveVideoPrimary, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler handler = this.AxVideoPlayerOnGotReplyMakeLiveVideoPrimary;
                _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler newValue = ((_IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnGotReplyMakeLiveVideoPrimary, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Sensor-activation subscription, fired by RaiseOnOnSensorActivation with the library's
        /// event argument object.
        /// </summary>
        public event _IVideoPlayerEvents_OnSensorActivationEventHandler OnSensorActivation
        {
            add
            {
                _IVideoPlayerEvents_OnSensorActivationEventHandler handler = this.AxVideoPlayerOnSensorActivation;
                _IVideoPlayerEvents_OnSensorActivationEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnSensorActivationEventHandler newValue = ((_IVideoPlayerEvents_OnSensorActivationEventHandler)(System.Delegate.Combine(prev, value)));
                    // The field is written only when it still equals prev.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnSensorActivation, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnSensorActivationEventHandler handler = this.AxVideoPlayerOnSensorActivation;
                _IVideoPlayerEvents_OnSensorActivationEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnSensorActivationEventHandler newValue = ((_IVideoPlayerEvents_OnSensorActivationEventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnSensorActivation, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// Archiving-progress subscription using plain EventHandler. Because the event carries only
        /// EventArgs, handlers read the actual percentage through GetArchivingProgressPercent.
        /// </summary>
        public event System.EventHandler OnArchivingProgress
        {
            add
            {
                System.EventHandler handler = this.AxVideoPlayerOnArchivingProgress;
                System.EventHandler prev;
                do
                {
                    prev = handler;
                    System.EventHandler newValue = ((System.EventHandler)(System.Delegate.Combine(prev, value)));
                    // The same compare-and-swap step as every other event here.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnArchivingProgress, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                System.EventHandler handler = this.AxVideoPlayerOnArchivingProgress;
                System.EventHandler prev;
                do
                {
                    prev = handler;
                    System.EventHandler newValue = ((System.EventHandler)(System.Delegate.Remove(prev, value)));
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnArchivingProgress, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// User-notification subscription, the last event, with the same lock-free accessors.
        /// </summary>
        public event _IVideoPlayerEvents_OnUserNotifyReceivedEventHandler OnUserNotifyReceived
        {
            add
            {
                _IVideoPlayerEvents_OnUserNotifyReceivedEventHandler handler = this.AxVideoPlayerOnUserNotifyReceived;
                _IVideoPlayerEvents_OnUserNotifyReceivedEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnUserNotifyReceivedEventHandler newValue = ((_IVideoPlayerEvents_OnUserNotifyReceivedEventHandler)(System.Delegate.Combine(prev, value)));
                    // Publishes the combined chain only if no other thread changed it first.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnUserNotifyReceived, newValue, prev);
                }
                while ((handler != prev));
            }
            remove
            {
                _IVideoPlayerEvents_OnUserNotifyReceivedEventHandler handler = this.AxVideoPlayerOnUserNotifyReceived;
                _IVideoPlayerEvents_OnUserNotifyReceivedEventHandler prev;
                do
                {
                    prev = handler;
                    _IVideoPlayerEvents_OnUserNotifyReceivedEventHandler newValue = ((_IVideoPlayerEvents_OnUserNotifyReceivedEventHandler)(System.Delegate.Remove(prev, value)));
                    // Publishes the reduced chain under the same condition.
                    handler = System.Threading.Interlocked.CompareExchange(ref this.AxVideoPlayerOnUserNotifyReceived, newValue, prev);
                }
                while ((handler != prev));
            }
        }
        
        /// <summary>
        /// startTime is typed object and forwarded without conversion. COM interop turns it into a
        /// VARIANT, so the object receives whatever value and type the caller supplied; for
        /// example, a DateTime passed here is marshalled as a VARIANT date.
        /// </summary>
        public virtual void StartPlaybackFromTime(object startTime)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartPlaybackFromTime", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartPlaybackFromTime(startTime);
        }
        
        /// <summary>
        /// The six date and time parts are forwarded as separate ints with no validation here. A
        /// month of 13 or a day of 0 reaches the object unchanged.
        /// </summary>
        public virtual void StartPlaybackFromSystemTime(int nYear, int nMonth, int nDay, int hour, int minute, int seconds)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartPlaybackFromSystemTime", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartPlaybackFromSystemTime(nYear, nMonth, nDay, hour, minute, seconds);
        }
        
        /// <summary>
        /// Returns the object's int result unchanged. No conversion to DateTime is done here.
        /// </summary>
        public virtual int GetCurrentPlaybackFrameTime_t()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetCurrentPlaybackFrameTime_t", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetCurrentPlaybackFrameTime_t();
        }
        
        /// <summary>
        /// The file path is passed through as is. The wrapper neither checks the path nor creates
        /// or opens the file.
        /// </summary>
        public virtual void GetPlaybackVideoSnapshot(string snapshotFileName)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetPlaybackVideoSnapshot", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.GetPlaybackVideoSnapshot(snapshotFileName);
        }
        
        /// <summary>
        /// The result is returned as object without conversion, so callers must cast it to whatever
        /// type the object actually returns.
        /// </summary>
        public virtual object GetPlaybackVideoJpegSnapshotBytes()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetPlaybackVideoJpegSnapshotBytes", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetPlaybackVideoJpegSnapshotBytes();
        }
        
        /// <summary>
        /// The cursor coordinates and the zoom factor are forwarded as raw ints, with no clamping
        /// of the percent value.
        /// </summary>
        public virtual void ZoomDigitally(int xMouseCursor, int yMouseCursor, int nZoomPercentFactor)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ZoomDigitally", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.ZoomDigitally(xMouseCursor, yMouseCursor, nZoomPercentFactor);
        }
        
        /// <summary>
        /// The sources array is passed as object, so COM interop wraps whatever array the caller
        /// supplies. The wrapper does not check its element type or length.
        /// </summary>
        public virtual void InitializeArchiver(object channelStorageSourcesArray, string targetSiteName)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("InitializeArchiver", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.InitializeArchiver(channelStorageSourcesArray, targetSiteName);
        }
        
        /// <summary>
        /// pvnEstimatedMBSize is assigned only when the object call returns normally. If ocx is
        /// null, the exception is thrown before the call, and the caller's variable is never
        /// assigned through this method.
        /// </summary>
        public virtual void GetArchiverEstimatedMBSize(object startTime, object endTime, out int pvnEstimatedMBSize)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetArchiverEstimatedMBSize", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.GetArchiverEstimatedMBSize(startTime, endTime, out pvnEstimatedMBSize);
        }
        
        /// <summary>
        /// bWithExecutables is an int, not a bool, and is forwarded unchanged. The start and end
        /// times are VARIANT-marshalled like startTime in StartPlaybackFromTime.
        /// </summary>
        public virtual void StartArchiving(object startTime, object endTime, string targetArchiveComboName, int bWithExecutables)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartArchiving", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartArchiving(startTime, endTime, targetArchiveComboName, bWithExecutables);
        }
        
        /// <summary>
        /// An out parameter filled by the object. It complements OnArchivingProgress, which carries
        /// no value of its own.
        /// </summary>
        public virtual void GetArchivingProgressPercent(out int pnArchivingProgressPercent)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetArchivingProgressPercent", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.GetArchivingProgressPercent(out pnArchivingProgressPercent);
        }
        
        /// <summary>
        /// Forwards with no arguments. Any required order among InitializeArchiver, StartArchiving,
        /// CancelArchiving and TerminateArchiver is enforced, if at all, by the object; this
        /// wrapper tracks no archiver state.
        /// </summary>
        public virtual void CancelArchiving()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CancelArchiving", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.CancelArchiving();
        }
        
        /// <summary>
        /// Like CancelArchiving, this keeps no local state, so calling it twice simply forwards
        /// twice.
        /// </summary>
        public virtual void TerminateArchiver()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("TerminateArchiver", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.TerminateArchiver();
        }
        
        /// <summary>
        /// Forwarded like the other methods. The wrapper attaches no meaning to the array it passes
        /// or the strings it returns.
        /// </summary>
        public virtual string[] GetDummyStringArray(VICONNETCONTROLLib.ChannelStorageSource[] dummyChannelSources)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetDummyStringArray", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetDummyStringArray(dummyChannelSources);
        }
        
        /// <summary>
        /// Returns the object's PlaybackDevice unchanged.
        /// </summary>
        public virtual VICONNETCONTROLLib.PlaybackDevice GetDummyPlaybackDevice()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetDummyPlaybackDevice", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetDummyPlaybackDevice();
        }
        
        /// <summary>
        /// Returns the object's array unchanged. Null or empty results are passed back as received.
        /// </summary>
        public virtual VICONNETCONTROLLib.PlaybackDevice[] GetDummyPlaybackDeviceArray()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetDummyPlaybackDeviceArray", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetDummyPlaybackDeviceArray();
        }
        
        /// <summary>
        /// The array is passed as object and idx as a raw int. No bounds check is made here, so an
        /// invalid index reaches the object.
        /// </summary>
        public virtual VICONNETCONTROLLib.PlaybackDevice GetDummyPlaybackDeviceFromArray(object aPlaybackDevices, int idx)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetDummyPlaybackDeviceFromArray", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetDummyPlaybackDeviceFromArray(aPlaybackDevices, idx);
        }
        
        /// <summary>
        /// Takes a typed array, unlike GetDummyPlaybackDeviceFromArray, and forwards it with idx
        /// unchecked.
        /// </summary>
        public virtual void ModifyItemOfDummyPlaybackDeviceArray(VICONNETCONTROLLib.PlaybackDevice[] aPlaybackDevices, int idx)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ModifyItemOfDummyPlaybackDeviceArray", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.ModifyItemOfDummyPlaybackDeviceArray(aPlaybackDevices, idx);
        }
        
        /// <summary>
        /// Parameterless convenience overload. It is exactly equivalent to calling
        /// InitializeViconNet(0, 0, 0, 0) on this wrapper, since it passes four zeros to the
        /// object's four-argument method.
        /// </summary>
        public virtual void InitializeViconNet()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("InitializeViconNet", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.InitializeViconNet(0, 0, 0, 0);
        }
        
        /// <summary>
        /// The four parts are forwarded separately with no range check. Values outside 0 to 255 are
        /// not rejected here.
        /// </summary>
        public virtual void InitializeViconNet(int nucleusIp1, int nucleusIp2, int nucleusIp3, int nucleusIp4)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("InitializeViconNet", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.InitializeViconNet(nucleusIp1, nucleusIp2, nucleusIp3, nucleusIp4);
        }
        
        /// <summary>
        /// Both strings go straight to the object. The wrapper stores neither of them.
        /// </summary>
        public virtual void Login(string userName, string loginPassword)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("Login", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.Login(userName, loginPassword);
        }
        
        /// <summary>
        /// Forwards the call and keeps no state. Whether other members work afterwards depends on
        /// the object, not on any flag here.
        /// </summary>
        public virtual void TerminateViconNet()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("TerminateViconNet", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.TerminateViconNet();
        }
        
        /// <summary>
        /// Parameterless overload that passes four zeros, so it behaves exactly like
        /// InitializeNucleus(0, 0, 0, 0).
        /// </summary>
        public virtual void InitializeNucleus()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("InitializeNucleus", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.InitializeNucleus(0, 0, 0, 0);
        }
        
        /// <summary>
        /// Like InitializeViconNet, the four ints are forwarded without range checks.
        /// </summary>
        public virtual void InitializeNucleus(int ipPart1, int ipPart2, int ipPart3, int ipPart4)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("InitializeNucleus", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.InitializeNucleus(ipPart1, ipPart2, ipPart3, ipPart4);
        }
        
        /// <summary>
        /// Passes 0u to the object. It matches calling the uint overload with zero.
        /// </summary>
        public virtual void SetCOMServerTerminationDelay()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetCOMServerTerminationDelay", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetCOMServerTerminationDelay(0);
        }
        
        /// <summary>
        /// The parameter is uint, so negative delays cannot be expressed. The value is forwarded
        /// unchanged.
        /// </summary>
        public virtual void SetCOMServerTerminationDelay(uint nSeconds)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetCOMServerTerminationDelay", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetCOMServerTerminationDelay(nSeconds);
        }
        
        /// <summary>
        /// Returns the object's string as received, without parsing it.
        /// </summary>
        public virtual string GetViconNetVersion()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetViconNetVersion", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetViconNetVersion();
        }
        
        /// <summary>
        /// The XML text is returned verbatim. It is not parsed or validated here.
        /// </summary>
        public virtual string GetActiveNucleusInfoAsXml()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetActiveNucleusInfoAsXml", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetActiveNucleusInfoAsXml();
        }
        
        /// <summary>
        /// Returns object, unlike GetSiteArchiveComboNames, which is typed string[]. Callers cast
        /// this result themselves.
        /// </summary>
        public virtual object GetSitesNames()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetSitesNames", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetSitesNames();
        }
        
        /// <summary>
        /// The site name is forwarded unchecked, and the result comes back as an untyped object.
        /// </summary>
        public virtual object GetSiteCameras(string bsSiteName)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetSiteCameras", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetSiteCameras(bsSiteName);
        }
        
        /// <summary>
        /// Already typed as string[], so no cast is needed. The site name is not validated here.
        /// </summary>
        public virtual string[] GetSiteArchiveComboNames(string bsSiteName)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetSiteArchiveComboNames", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetSiteArchiveComboNames(bsSiteName);
        }
        
        /// <summary>
        /// Forwards the SiteKind enum value and returns an untyped object.
        /// </summary>
        public virtual object GetSitesByKind(VICONNETCONTROLLib.SiteKind eSiteKind)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetSitesByKind", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetSitesByKind(eSiteKind);
        }
        
        /// <summary>
        /// Both the site name and the camera id go through unchanged. The returned name is the
        /// object's.
        /// </summary>
        public virtual string GetCameraNameFromCameraID(string bsSiteName, int nCameraId)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetCameraNameFromCameraID", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetCameraNameFromCameraID(bsSiteName, nCameraId);
        }
        
        /// <summary>
        /// Returns the object's offset in seconds unchanged. For example, a reported value of -3600
        /// would mean one hour behind, exactly as the object computed it.
        /// </summary>
        public virtual int GetLocalTimeZoneOffsetSeconds()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetLocalTimeZoneOffsetSeconds", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetLocalTimeZoneOffsetSeconds();
        }
        
        /// <summary>
        /// Forwards only. The cookie and eventMulticaster set up in CreateSink are not touched by
        /// this call.
        /// </summary>
        public virtual void StartListenToEvents()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartListenToEvents", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartListenToEvents();
        }
        
        /// <summary>
        /// Likewise leaves the connection point in place. It only forwards to the object.
        /// </summary>
        public virtual void StopListenToEvents()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StopListenToEvents", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StopListenToEvents();
        }
        
        /// <summary>
        /// Looks up status by an explicit site and camera, rather than using the CameraStatus
        /// property's current selection.
        /// </summary>
        public virtual VICONNETCONTROLLib.DeviceStatus GetCameraStatus(string bsSiteName, int nCameraNumber)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetCameraStatus", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetCameraStatus(bsSiteName, nCameraNumber);
        }
        
        /// <summary>
        /// The site name is forwarded unchecked, and the SiteStatus enum is returned as reported.
        /// </summary>
        public virtual VICONNETCONTROLLib.SiteStatus GetSiteStatus(string bsSiteName)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetSiteStatus", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetSiteStatus(bsSiteName);
        }
        
        /// <summary>
        /// Forwards with no arguments. Compare StartLiveVideoEx, which exposes two int flags.
        /// </summary>
        public virtual void StartLiveVideo()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartLiveVideo", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartLiveVideo();
        }
        
        /// <summary>
        /// A separate object method, not a wrapper over StartLiveVideo. The two differ only in what
        /// the object does.
        /// </summary>
        public virtual void StartLiveVideoAsync()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartLiveVideoAsync", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartLiveVideoAsync();
        }
        
        /// <summary>
        /// Parameterless overload that passes 1 as bUseVideoOutput and 0 as bRunAsynchronously.
        /// Editing these defaults changes behaviour for every caller of the short form.
        /// </summary>
        public virtual void StartLiveVideoEx()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartLiveVideoEx", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartLiveVideoEx(1, 0);
        }
        
        /// <summary>
        /// Both flags are ints forwarded unchanged. Values other than 0 and 1 are not rejected
        /// here.
        /// </summary>
        public virtual void StartLiveVideoEx(int bUseVideoOutput, int bRunAsynchronously)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartLiveVideoEx", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartLiveVideoEx(bUseVideoOutput, bRunAsynchronously);
        }
        
        /// <summary>
        /// Forwards only. No local video state is changed.
        /// </summary>
        public virtual void StopLiveVideo()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StopLiveVideo", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StopLiveVideo();
        }
        
        /// <summary>
        /// The asynchronous counterpart, also forwarded without local bookkeeping.
        /// </summary>
        public virtual void StopLiveVideoAsync()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StopLiveVideoAsync", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StopLiveVideoAsync();
        }
        
        /// <summary>
        /// Returns the object's int frame time unchanged, with no conversion.
        /// </summary>
        public virtual int GetCurrentFrameTime_t()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetCurrentFrameTime_t", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetCurrentFrameTime_t();
        }
        
        /// <summary>
        /// Returns the frame time as an untyped object, which callers cast according to what the
        /// object returns.
        /// </summary>
        public virtual object GetCurrentFrameVariantTime()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetCurrentFrameVariantTime", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetCurrentFrameVariantTime();
        }
        
        /// <summary>
        /// All seven parts are out parameters filled by the object. None are assigned if the null
        /// check throws.
        /// </summary>
        public virtual void GetCurrentFrameSystemTime(out int nYear, out int nMonth, out int nDay, out int nHour, out int nMinute, out int nSecond, out int nMilliseconds)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetCurrentFrameSystemTime", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.GetCurrentFrameSystemTime(out nYear, out nMonth, out nDay, out nHour, out nMinute, out nSecond, out nMilliseconds);
        }
        
        /// <summary>
        /// Forwards only. The recording state lives in the object.
        /// </summary>
        public virtual void StartLiveRecording()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartLiveRecording", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartLiveRecording();
        }
        
        /// <summary>
        /// Forwards only, like StartLiveRecording.
        /// </summary>
        public virtual void StopLiveRecording()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StopLiveRecording", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StopLiveRecording();
        }
        
        /// <summary>
        /// The snapshot path is passed through unchecked, as in GetPlaybackVideoSnapshot.
        /// </summary>
        public virtual void GetLiveVideoSnapshot(string snapshotFileName)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetLiveVideoSnapshot", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.GetLiveVideoSnapshot(snapshotFileName);
        }
        
        /// <summary>
        /// Returns an untyped object that callers cast, like the playback snapshot bytes method.
        /// </summary>
        public virtual object GetLiveVideoJpegSnapshotBytes()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetLiveVideoJpegSnapshotBytes", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetLiveVideoJpegSnapshotBytes();
        }
        
        /// <summary>
        /// bForce is an int flag, and the int result is returned exactly as the object gives it.
        /// </summary>
        public virtual int MakeLiveVideoPrimary(int bForce)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("MakeLiveVideoPrimary", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.MakeLiveVideoPrimary(bForce);
        }
        
        /// <summary>
        /// Forwards the request id and the agree flag as raw ints, and returns the object's int
        /// result.
        /// </summary>
        public virtual int AcknowledgeRequestToBePrimary(int nRequestID, int bAgreeToGiveUpPrimary)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("AcknowledgeRequestToBePrimary", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.AcknowledgeRequestToBePrimary(nRequestID, bAgreeToGiveUpPrimary);
        }
        
        /// <summary>
        /// Forwards only. Statistics are then read through GetLiveVideoStatisticsAsXml.
        /// </summary>
        public virtual void StartLiveVideoStatistics()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartLiveVideoStatistics", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartLiveVideoStatistics();
        }
        
        /// <summary>
        /// Forwards only, keeping no local flag.
        /// </summary>
        public virtual void StopLiveVideoStatistics()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StopLiveVideoStatistics", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StopLiveVideoStatistics();
        }
        
        /// <summary>
        /// Returns the object's XML text unparsed.
        /// </summary>
        public virtual string GetLiveVideoStatisticsAsXml()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetLiveVideoStatisticsAsXml", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetLiveVideoStatisticsAsXml();
        }
        
        /// <summary>
        /// speedPercents is not clamped to 0 to 100 here.
        /// </summary>
        public virtual void PTZCameraPanLeft(int speedPercents)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraPanLeft", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraPanLeft(speedPercents);
        }
        
        /// <summary>
        /// A no-argument call forwarded to the object.
        /// </summary>
        public virtual void PTZCameraStopAction()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraStopAction", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraStopAction();
        }
        
        /// <summary>
        /// Speed is forwarded unchanged, as with the pan methods.
        /// </summary>
        public virtual void PTZCameraTiltUp(int speedPercents)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraTiltUp", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraTiltUp(speedPercents);
        }
        
        /// <summary>
        /// Speed is forwarded unchanged.
        /// </summary>
        public virtual void PTZCameraPanRight(int speedPercents)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraPanRight", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraPanRight(speedPercents);
        }
        
        /// <summary>
        /// Speed is forwarded unchanged.
        /// </summary>
        public virtual void PTZCameraTiltDown(int speedPercents)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraTiltDown", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraTiltDown(speedPercents);
        }
        
        /// <summary>
        /// Returns the object's bool as is. Nothing here prevents calling the other PTZ methods
        /// when it is false.
        /// </summary>
        public virtual bool PTZCameraIsPTZAvailable()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraIsPTZAvailable", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.PTZCameraIsPTZAvailable();
        }
        
        /// <summary>
        /// Forwarded with no arguments.
        /// </summary>
        public virtual void PTZCameraZoomIn()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraZoomIn", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraZoomIn();
        }
        
        /// <summary>
        /// Forwarded with no arguments.
        /// </summary>
        public virtual void PTZCameraZoomOut()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraZoomOut", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraZoomOut();
        }
        
        /// <summary>
        /// Pan and tilt speeds are forwarded positionally. The differing parameter names across
        /// these four diagonal methods have no effect on the call.
        /// </summary>
        public virtual void PTZCameraPanLeftTiltUp(int panSpeedPercents, int tiltSpeedPercents)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraPanLeftTiltUp", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraPanLeftTiltUp(panSpeedPercents, tiltSpeedPercents);
        }
        
        /// <summary>
        /// The first argument is the pan speed even though it is named speedPercents.
        /// </summary>
        public virtual void PTZCameraPanRightTiltUp(int speedPercents, int tiltSpeedPercents)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraPanRightTiltUp", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraPanRightTiltUp(speedPercents, tiltSpeedPercents);
        }
        
        /// <summary>
        /// Forwarded positionally like the other diagonal moves.
        /// </summary>
        public virtual void PTZCameraPanLeftTiltDown(int speedPercents, int tiltSpeedPercents)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraPanLeftTiltDown", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraPanLeftTiltDown(speedPercents, tiltSpeedPercents);
        }
        
        /// <summary>
        /// Forwarded positionally like the other diagonal moves.
        /// </summary>
        public virtual void PTZCameraPanRightTiltDown(int speedPercents, int tiltSpeedPercents)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraPanRightTiltDown", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraPanRightTiltDown(speedPercents, tiltSpeedPercents);
        }
        
        /// <summary>
        /// presetID is forwarded with no range check.
        /// </summary>
        public virtual void PTZCameraMoveToPreset(int presetID)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraMoveToPreset", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraMoveToPreset(presetID);
        }
        
        /// <summary>
        /// presetID is forwarded with no range check.
        /// </summary>
        public virtual void PTZCameraSetPreset(int presetID)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PTZCameraSetPreset", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PTZCameraSetPreset(presetID);
        }
        
        /// <summary>
        /// Short form that passes 60 as goBackNumSeconds. StartPlayback() uses the same default.
        /// </summary>
        public virtual void StartPlaybackMode()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartPlaybackMode", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartPlaybackMode(60);
        }
        
        /// <summary>
        /// goBackNumSeconds is forwarded unchanged, including zero or negative values.
        /// </summary>
        public virtual void StartPlaybackMode(int goBackNumSeconds)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartPlaybackMode", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartPlaybackMode(goBackNumSeconds);
        }
        
        /// <summary>
        /// Forwards only. No local mode flag is kept.
        /// </summary>
        public virtual void StopPlaybackMode()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StopPlaybackMode", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StopPlaybackMode();
        }
        
        /// <summary>
        /// step is a raw int forwarded without interpretation.
        /// </summary>
        public virtual void PlayPlayback(int step)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PlayPlayback", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PlayPlayback(step);
        }
        
        /// <summary>
        /// Forwards only.
        /// </summary>
        public virtual void PausePlayback()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PausePlayback", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.PausePlayback();
        }
        
        /// <summary>
        /// Date and time parts are forwarded unchecked, as in StartPlaybackFromSystemTime.
        /// </summary>
        public virtual void GoPlaybackToTime(int nYear, int nMonth, int nDay, int nHour, int nMinute, int nSecond)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GoPlaybackToTime", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.GoPlaybackToTime(nYear, nMonth, nDay, nHour, nMinute, nSecond);
        }
        
        /// <summary>
        /// Seven out parameters filled by the object, with the same assignment rule as
        /// GetCurrentFrameSystemTime.
        /// </summary>
        public virtual void GetCurrentPlaybackTimeValue(out int nYear, out int nMonth, out int nDay, out int nHour, out int nMinute, out int nSecond, out int nMilliseconds)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetCurrentPlaybackTimeValue", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.GetCurrentPlaybackTimeValue(out nYear, out nMonth, out nDay, out nHour, out nMinute, out nSecond, out nMilliseconds);
        }
        
        /// <summary>
        /// Forwarded with no arguments.
        /// </summary>
        public virtual void StepFrameForward()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StepFrameForward", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StepFrameForward();
        }
        
        /// <summary>
        /// Forwarded with no arguments.
        /// </summary>
        public virtual void StepFrameBackward()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StepFrameBackward", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StepFrameBackward();
        }
        
        /// <summary>
        /// Short form that passes 60 as goBackNumSeconds, matching StartPlaybackMode().
        /// </summary>
        public virtual void StartPlayback()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartPlayback", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartPlayback(60);
        }
        
        /// <summary>
        /// The value is forwarded as given.
        /// </summary>
        public virtual void StartPlayback(int goBackNumSeconds)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartPlayback", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartPlayback(goBackNumSeconds);
        }
        
        /// <summary>
        /// Forwards only.
        /// </summary>
        public virtual void StopPlayback()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StopPlayback", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StopPlayback();
        }
        
        /// <summary>
        /// Forwards only. Whether it follows PausePlayback correctly is up to the object.
        /// </summary>
        public virtual void ResumePlayback()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ResumePlayback", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.ResumePlayback();
        }
        
        /// <summary>
        /// Returns the current position as an untyped object for the caller to cast.
        /// </summary>
        public virtual object GetPlaybackCurrentTime()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetPlaybackCurrentTime", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetPlaybackCurrentTime();
        }
        
        /// <summary>
        /// Returns an untyped object, like GetPlaybackCurrentTime.
        /// </summary>
        public virtual object GetPlaybackStartTime()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetPlaybackStartTime", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetPlaybackStartTime();
        }
        
        /// <summary>
        /// Returns an untyped object, like GetPlaybackCurrentTime.
        /// </summary>
        public virtual object GetPlaybackEndTime()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetPlaybackEndTime", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetPlaybackEndTime();
        }
        
        /// <summary>
        /// Short form that passes 0 as goBackNumSeconds, unlike the forward playback defaults of
        /// 60. Keep the two defaults distinct when editing.
        /// </summary>
        public virtual void StartPlaybackBackward()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartPlaybackBackward", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartPlaybackBackward(0);
        }
        
        /// <summary>
        /// The value is forwarded unchanged.
        /// </summary>
        public virtual void StartPlaybackBackward(int goBackNumSeconds)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("StartPlaybackBackward", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.StartPlaybackBackward(goBackNumSeconds);
        }
        
        /// <summary>
        /// AxHost override that wires the object's events to this control. It uses ocx as the event
        /// source, so it depends on AttachInterfaces having already set that field. If building the
        /// multicaster or the connection throws, the exception is caught here, cookie stays
        /// unassigned, and no RaiseOn method will be reached.
        /// </summary>
        protected override void CreateSink()
        {
            try
            {
                // The multicaster gets this instance so that incoming COM events can be turned
                // into calls on the internal RaiseOn methods.
                this.eventMulticaster = new AxVideoPlayerEventMulticaster(this);
                // ConnectionPointCookie finds the connection point for _IVideoPlayerEvents on ocx
                // and registers eventMulticaster as its sink. The type given must be the event
                // interface the multicaster implements.
                this.cookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(this.ocx, this.eventMulticaster, typeof(VICONNETCONTROLLib._IVideoPlayerEvents));
            }
            catch (System.Exception )
            {
            }
        }
        
        /// <summary>
        /// AxHost override that undoes CreateSink. Any exception, including the one raised when
        /// cookie was never assigned, is caught, so teardown continues.
        /// </summary>
        protected override void DetachSink()
        {
            try
            {
                // Ends event delivery from the object. After this no RaiseOn method is called
                // through the multicaster.
                this.cookie.Disconnect();
            }
            catch (System.Exception )
            {
            }
        }
        
        /// <summary>
        /// AxHost override that obtains the underlying object and stores it as IVideoPlayer. If
        /// GetOcx or the cast throws, the exception is caught and ocx keeps its previous value, so
        /// members keep throwing InvalidActiveXStateException while it is null.
        /// </summary>
        protected override void AttachInterfaces()
        {
            try
            {
                // The explicit cast throws InvalidCastException if the object does not implement
                // IVideoPlayer, and the catch below absorbs it.
                this.ocx = ((VICONNETCONTROLLib.IVideoPlayer)(this.GetOcx()));
            }
            catch (System.Exception )
            {
            }
        }
        
        /// <summary>
        /// Internal entry point for firing OnSiteDown. With no subscribers the field is null and
        /// nothing happens. Otherwise every handler in the chain runs in the order it was added,
        /// and an exception from one stops the rest and propagates to the caller of this method.
        /// </summary>
        internal void RaiseOnOnSiteDown(object sender, _IVideoPlayerEvents_OnSiteDownEvent e)
        {
            if ((this.AxVideoPlayerOnSiteDown != null))
            {
                // sender and e are passed through exactly as received from the caller.
                this.AxVideoPlayerOnSiteDown(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnSiteUp, doing nothing when no handler is subscribed.
        /// </summary>
        internal void RaiseOnOnSiteUp(object sender, _IVideoPlayerEvents_OnSiteUpEvent e)
        {
            if ((this.AxVideoPlayerOnSiteUp != null))
            {
                this.AxVideoPlayerOnSiteUp(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnDeviceOffline with the library's event object unchanged.
        /// </summary>
        internal void RaiseOnOnDeviceOffline(object sender, _IVideoPlayerEvents_OnDeviceOfflineEvent e)
        {
            if ((this.AxVideoPlayerOnDeviceOffline != null))
            {
                this.AxVideoPlayerOnDeviceOffline(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnDeviceOnline. The null check skips the call when no handler is subscribed.
        /// </summary>
        internal void RaiseOnOnDeviceOnline(object sender, _IVideoPlayerEvents_OnDeviceOnlineEvent e)
        {
            if ((this.AxVideoPlayerOnDeviceOnline != null))
            {
                this.AxVideoPlayerOnDeviceOnline(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnPlaybackFinished with a plain EventArgs.
        /// </summary>
        internal void RaiseOnOnPlaybackFinished(object sender, System.EventArgs e)
        {
            if ((this.AxVideoPlayerOnPlaybackFinished != null))
            {
                this.AxVideoPlayerOnPlaybackFinished(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnDeviceNameChanged, passing sender and the event object through.
        /// </summary>
        internal void RaiseOnOnDeviceNameChanged(object sender, _IVideoPlayerEvents_OnDeviceNameChangedEvent e)
        {
            if ((this.AxVideoPlayerOnDeviceNameChanged != null))
            {
                this.AxVideoPlayerOnDeviceNameChanged(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnDeviceMotionDetection. Handlers run in subscription order.
        /// </summary>
        internal void RaiseOnOnDeviceMotionDetection(object sender, _IVideoPlayerEvents_OnDeviceMotionDetectionEvent e)
        {
            if ((this.AxVideoPlayerOnDeviceMotionDetection != null))
            {
                this.AxVideoPlayerOnDeviceMotionDetection(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnOleDrop with the drop event object unchanged.
        /// </summary>
        internal void RaiseOnOnOleDrop(object sender, _IVideoPlayerEvents_OnOleDropEvent e)
        {
            if ((this.AxVideoPlayerOnOleDrop != null))
            {
                this.AxVideoPlayerOnOleDrop(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnLButtonDown, and does nothing if the chain is empty.
        /// </summary>
        internal void RaiseOnOnLButtonDown(object sender, _IVideoPlayerEvents_OnLButtonDownEvent e)
        {
            if ((this.AxVideoPlayerOnLButtonDown != null))
            {
                this.AxVideoPlayerOnLButtonDown(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnLButtonUp, and does nothing if the chain is empty.
        /// </summary>
        internal void RaiseOnOnLButtonUp(object sender, _IVideoPlayerEvents_OnLButtonUpEvent e)
        {
            if ((this.AxVideoPlayerOnLButtonUp != null))
            {
                this.AxVideoPlayerOnLButtonUp(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnRButtonDown, and does nothing if the chain is empty.
        /// </summary>
        internal void RaiseOnOnRButtonDown(object sender, _IVideoPlayerEvents_OnRButtonDownEvent e)
        {
            if ((this.AxVideoPlayerOnRButtonDown != null))
            {
                this.AxVideoPlayerOnRButtonDown(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnRButtonUp, and does nothing if the chain is empty.
        /// </summary>
        internal void RaiseOnOnRButtonUp(object sender, _IVideoPlayerEvents_OnRButtonUpEvent e)
        {
            if ((this.AxVideoPlayerOnRButtonUp != null))
            {
                this.AxVideoPlayerOnRButtonUp(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnDoubleClick for all current subscribers.
        /// </summary>
        internal void RaiseOnOnDoubleClick(object sender, _IVideoPlayerEvents_OnDoubleClickEvent e)
        {
            if ((this.AxVideoPlayerOnDoubleClick != null))
            {
                this.AxVideoPlayerOnDoubleClick(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnGotRequestToBePrimary. Any reply is made separately by calling
        /// AcknowledgeRequestToBePrimary.
        /// </summary>
        internal void RaiseOnOnGotRequestToBePrimary(object sender, _IVideoPlayerEvents_OnGotRequestToBePrimaryEvent e)
        {
            if ((this.AxVideoPlayerOnGotRequestToBePrimary != null))
            {
                this.AxVideoPlayerOnGotRequestToBePrimary(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnGotReplyMakeLiveVideoPrimary with the reply event object unchanged.
        /// </summary>
        internal void RaiseOnOnGotReplyMakeLiveVideoPrimary(object sender, _IVideoPlayerEvents_OnGotReplyMakeLiveVideoPrimaryEvent e)
        {
            if ((this.AxVideoPlayerOnGotReplyMakeLiveVideoPrimary != null))
            {
                this.AxVideoPlayerOnGotReplyMakeLiveVideoPrimary(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnSensorActivation for all current subscribers.
        /// </summary>
        internal void RaiseOnOnSensorActivation(object sender, _IVideoPlayerEvents_OnSensorActivationEvent e)
        {
            if ((this.AxVideoPlayerOnSensorActivation != null))
            {
                this.AxVideoPlayerOnSensorActivation(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnArchivingProgress with a plain EventArgs and no progress value.
        /// </summary>
        internal void RaiseOnOnArchivingProgress(object sender, System.EventArgs e)
        {
            if ((this.AxVideoPlayerOnArchivingProgress != null))
            {
                this.AxVideoPlayerOnArchivingProgress(sender, e);
            }
        }
        
        /// <summary>
        /// Fires OnUserNotifyReceived, the last of the raise methods, passing sender and e through
        /// unchanged.
        /// </summary>
        internal void RaiseOnOnUserNotifyReceived(object sender, _IVideoPlayerEvents_OnUserNotifyReceivedEvent e)
        {
            if ((this.AxVideoPlayerOnUserNotifyReceived != null))
            {
                this.AxVideoPlayerOnUserNotifyReceived(sender, e);
            }
        }
    }
    #pragma warning restore 1591
}
