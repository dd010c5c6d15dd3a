// Stand-in for the ViconNet video ActiveX control object (CoClass of VICONNETCONTROLLib; the real one is the video
// vendor's OCX, not to be had on Mono). No video and no ViconNet server: it keeps the state it is given (sites and
// cameras through AddSite, selection, live/playback mode, playback time, PTZ presets), records every call in Calls
// and raises the control's events to the sinks advised through IConnectionPointContainer, as the real control does
// through its connection point.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices.ComTypes;

namespace VICONNETCONTROLLib
{
    public class VideoPlayerClass : IVideoPlayer, IConnectionPointContainer, IConnectionPoint
    {
        /// <summary>Every call the control got, as "Name(arg, arg)".</summary>
        public readonly List<string> Calls = new List<string>();
        private readonly Dictionary<string, List<string>> sites = new Dictionary<string, List<string>>();
        private readonly List<_IVideoPlayerEvents> sinks = new List<_IVideoPlayerEvents>();
        private readonly HashSet<int> presets = new HashSet<int>();
        private int cameraNumber;
        private DateTime playbackTime, playbackStart;
        private int archivingPercent;

        /// <summary>Makes a site with its cameras (numbered from 1) known, as the ViconNet server would.</summary>
        public void AddSite(string siteName, params string[] cameraNames)
        {
            sites[siteName] = cameraNames.ToList();
        }

        /// <summary>Raises any event of _IVideoPlayerEvents by name with its arguments to every sink.</summary>
        public void Raise(string eventName, params object[] args)
        {
            foreach (_IVideoPlayerEvents sink in sinks.Where(x => x != null).ToArray())
                typeof(_IVideoPlayerEvents).GetMethod(eventName).Invoke(sink, args);
        }

        private void Record(string name, params object[] args)
        {
            Calls.Add(name + "(" + string.Join(", ", args.Select(a => Convert.ToString(a))) + ")");
        }

        private string CameraNameOf(string site, int camera)
        {
            List<string> cameras;
            return site != null && sites.TryGetValue(site, out cameras) && camera >= 1 && camera <= cameras.Count ? cameras[camera - 1] : null;
        }

        private static void Split(DateTime t, out int y, out int mo, out int d, out int h, out int mi, out int s, out int ms)
        {
            y = t.Year; mo = t.Month; d = t.Day; h = t.Hour; mi = t.Minute; s = t.Second; ms = t.Millisecond;
        }

        // Properties
        public NetStatus ViconNetStatus { get; private set; }
        public string SiteName { get; set; }
        public string StorageSiteName { get; set; }
        public string StorageArchiveComboName { get; set; }
        public int CameraNumber
        {
            get { return cameraNumber; }
            set
            {
                Record("CameraNumber", value);
                cameraNumber = value;
                if (GetCameraStatus(SiteName, value) == DeviceStatus.Online) Raise("OnDeviceOnline", SiteName, value);
                else Raise("OnDeviceOffline", SiteName, value);
            }
        }
        public string CameraName { get { return CameraNameOf(SiteName, cameraNumber); } }
        public string AudioSiteName { get; set; }
        public int AudioDeviceNumber { get; set; }
        public SiteStatus SiteStatus { get { return GetSiteStatus(SiteName); } }
        public PlayerType VideoMode { get; private set; }
        public PlayerState VideoState { get; private set; }
        public DeviceStatus CameraStatus { get { return GetCameraStatus(SiteName, cameraNumber); } }
        public int LiveVideoQuality { get; set; }
        public int LiveVideoUpdateModeEnabled { get; set; }

        // Session and sites
        public void InitializeViconNet(int nucleusIp1, int nucleusIp2, int nucleusIp3, int nucleusIp4) { Record("InitializeViconNet", nucleusIp1, nucleusIp2, nucleusIp3, nucleusIp4); ViconNetStatus = NetStatus.Initialized; }
        public void InitializeNucleus(int ipPart1, int ipPart2, int ipPart3, int ipPart4) { Record("InitializeNucleus", ipPart1, ipPart2, ipPart3, ipPart4); }
        public void Login(string userName, string loginPassword)
        {
            Record("Login", userName, loginPassword);
            ViconNetStatus = NetStatus.LoggedIn;
            foreach (string site in sites.Keys.ToArray()) Raise("OnSiteUp", site);
        }
        public void TerminateViconNet()
        {
            Record("TerminateViconNet");
            bool was = ViconNetStatus == NetStatus.LoggedIn;
            ViconNetStatus = NetStatus.Terminated;
            if (was) foreach (string site in sites.Keys.ToArray()) Raise("OnSiteDown", site);
        }
        public void SetCOMServerTerminationDelay(uint nSeconds) { Record("SetCOMServerTerminationDelay", nSeconds); }
        public string GetViconNetVersion() { Record("GetViconNetVersion"); return "stand-in"; }
        public string GetActiveNucleusInfoAsXml() { Record("GetActiveNucleusInfoAsXml"); return "<Nucleus status=\"" + ViconNetStatus + "\"/>"; }
        public object GetSitesNames() { Record("GetSitesNames"); return sites.Keys.ToArray(); }
        public object GetSiteCameras(string bsSiteName) { Record("GetSiteCameras", bsSiteName); return sites.ContainsKey(bsSiteName) ? sites[bsSiteName].ToArray() : new string[0]; }
        public string[] GetSiteArchiveComboNames(string bsSiteName) { Record("GetSiteArchiveComboNames", bsSiteName); return new string[0]; }
        public object GetSitesByKind(SiteKind eSiteKind) { Record("GetSitesByKind", eSiteKind); return sites.Keys.ToArray(); }
        public string GetCameraNameFromCameraID(string bsSiteName, int nCameraId) { Record("GetCameraNameFromCameraID", bsSiteName, nCameraId); return CameraNameOf(bsSiteName, nCameraId); }
        public int GetLocalTimeZoneOffsetSeconds() { Record("GetLocalTimeZoneOffsetSeconds"); return (int)TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalSeconds; }
        public void StartListenToEvents() { Record("StartListenToEvents"); }
        public void StopListenToEvents() { Record("StopListenToEvents"); }
        public DeviceStatus GetCameraStatus(string bsSiteName, int nCameraNumber)
        {
            if (ViconNetStatus != NetStatus.LoggedIn) return DeviceStatus.Unknown;
            return CameraNameOf(bsSiteName, nCameraNumber) != null ? DeviceStatus.Online : DeviceStatus.Offline;
        }
        public SiteStatus GetSiteStatus(string bsSiteName)
        {
            if (bsSiteName == null || !sites.ContainsKey(bsSiteName)) return SiteStatus.Unknown;
            return ViconNetStatus == NetStatus.LoggedIn ? SiteStatus.Up : SiteStatus.Down;
        }

        // Live video
        public void StartLiveVideo() { StartLiveVideoEx(1, 0); }
        public void StartLiveVideoAsync() { StartLiveVideoEx(1, 1); }
        public void StartLiveVideoEx(int bUseVideoOutput, int bRunAsynchronously) { Record("StartLiveVideoEx", bUseVideoOutput, bRunAsynchronously); VideoMode = PlayerType.Live; VideoState = PlayerState.Playing; }
        public void StopLiveVideo() { Record("StopLiveVideo"); VideoState = PlayerState.Stopped; }
        public void StopLiveVideoAsync() { StopLiveVideo(); }
        public int GetCurrentFrameTime_t() { Record("GetCurrentFrameTime_t"); return (int)DateTimeOffset.Now.ToUnixTimeSeconds(); }
        public object GetCurrentFrameVariantTime() { Record("GetCurrentFrameVariantTime"); return DateTime.Now; }
        public void GetCurrentFrameSystemTime(out int nYear, out int nMonth, out int nDay, out int nHour, out int nMinute, out int nSecond, out int nMilliseconds) { Record("GetCurrentFrameSystemTime"); Split(DateTime.Now, out nYear, out nMonth, out nDay, out nHour, out nMinute, out nSecond, out nMilliseconds); }
        public void StartLiveRecording() { Record("StartLiveRecording"); }
        public void StopLiveRecording() { Record("StopLiveRecording"); }
        public void GetLiveVideoSnapshot(string snapshotFileName) { Record("GetLiveVideoSnapshot", snapshotFileName); }
        public object GetLiveVideoJpegSnapshotBytes() { Record("GetLiveVideoJpegSnapshotBytes"); return new byte[0]; }
        public int MakeLiveVideoPrimary(int bForce) { Record("MakeLiveVideoPrimary", bForce); Raise("OnGotReplyMakeLiveVideoPrimary", 1); return 1; }
        public int AcknowledgeRequestToBePrimary(int nRequestID, int bAgreeToGiveUpPrimary) { Record("AcknowledgeRequestToBePrimary", nRequestID, bAgreeToGiveUpPrimary); return 1; }
        public void StartLiveVideoStatistics() { Record("StartLiveVideoStatistics"); }
        public void StopLiveVideoStatistics() { Record("StopLiveVideoStatistics"); }
        public string GetLiveVideoStatisticsAsXml() { Record("GetLiveVideoStatisticsAsXml"); return "<Statistics/>"; }

        // PTZ
        public bool PTZCameraIsPTZAvailable() { Record("PTZCameraIsPTZAvailable"); return CameraStatus == DeviceStatus.Online; }
        public void PTZCameraPanLeft(int speedPercents) { Record("PTZCameraPanLeft", speedPercents); }
        public void PTZCameraPanRight(int speedPercents) { Record("PTZCameraPanRight", speedPercents); }
        public void PTZCameraTiltUp(int speedPercents) { Record("PTZCameraTiltUp", speedPercents); }
        public void PTZCameraTiltDown(int speedPercents) { Record("PTZCameraTiltDown", speedPercents); }
        public void PTZCameraPanLeftTiltUp(int panSpeedPercents, int tiltSpeedPercents) { Record("PTZCameraPanLeftTiltUp", panSpeedPercents, tiltSpeedPercents); }
        public void PTZCameraPanRightTiltUp(int speedPercents, int tiltSpeedPercents) { Record("PTZCameraPanRightTiltUp", speedPercents, tiltSpeedPercents); }
        public void PTZCameraPanLeftTiltDown(int speedPercents, int tiltSpeedPercents) { Record("PTZCameraPanLeftTiltDown", speedPercents, tiltSpeedPercents); }
        public void PTZCameraPanRightTiltDown(int speedPercents, int tiltSpeedPercents) { Record("PTZCameraPanRightTiltDown", speedPercents, tiltSpeedPercents); }
        public void PTZCameraZoomIn() { Record("PTZCameraZoomIn"); }
        public void PTZCameraZoomOut() { Record("PTZCameraZoomOut"); }
        public void PTZCameraStopAction() { Record("PTZCameraStopAction"); }
        public void PTZCameraSetPreset(int presetID) { Record("PTZCameraSetPreset", presetID); presets.Add(presetID); }
        public void PTZCameraMoveToPreset(int presetID) { Record("PTZCameraMoveToPreset", presetID, presets.Contains(presetID) ? "set" : "unset"); }
        public void ZoomDigitally(int xMouseCursor, int yMouseCursor, int nZoomPercentFactor) { Record("ZoomDigitally", xMouseCursor, yMouseCursor, nZoomPercentFactor); }

        // Playback: a position in recorded time that play, pause, steps and seeks move
        public void StartPlaybackMode(int goBackNumSeconds) { StartPlayback(goBackNumSeconds); }
        public void StartPlayback(int goBackNumSeconds) { Record("StartPlayback", goBackNumSeconds); playbackStart = playbackTime = DateTime.Now.AddSeconds(-goBackNumSeconds); VideoMode = PlayerType.Playback; VideoState = PlayerState.Playing; }
        public void StartPlaybackBackward(int goBackNumSeconds) { StartPlayback(goBackNumSeconds); }
        public void StartPlaybackFromTime(object startTime) { Record("StartPlaybackFromTime", startTime); playbackStart = playbackTime = Convert.ToDateTime(startTime); VideoMode = PlayerType.Playback; VideoState = PlayerState.Playing; }
        public void StartPlaybackFromSystemTime(int nYear, int nMonth, int nDay, int hour, int minute, int seconds) { StartPlaybackFromTime(new DateTime(nYear, nMonth, nDay, hour, minute, seconds)); }
        public void GoPlaybackToTime(int nYear, int nMonth, int nDay, int nHour, int nMinute, int nSecond) { Record("GoPlaybackToTime", nYear, nMonth, nDay, nHour, nMinute, nSecond); playbackTime = new DateTime(nYear, nMonth, nDay, nHour, nMinute, nSecond); }
        public void PlayPlayback(int step) { Record("PlayPlayback", step); VideoState = PlayerState.Playing; }
        public void PausePlayback() { Record("PausePlayback"); VideoState = PlayerState.Paused; }
        public void ResumePlayback() { Record("ResumePlayback"); VideoState = PlayerState.Playing; }
        public void StepFrameForward() { Record("StepFrameForward"); playbackTime = playbackTime.AddSeconds(1); }
        public void StepFrameBackward() { Record("StepFrameBackward"); playbackTime = playbackTime.AddSeconds(-1); }
        public void StopPlayback() { Record("StopPlayback"); VideoState = PlayerState.Stopped; Raise("OnPlaybackFinished"); }
        public void StopPlaybackMode() { StopPlayback(); VideoMode = PlayerType.None; }
        public void GetCurrentPlaybackTimeValue(out int nYear, out int nMonth, out int nDay, out int nHour, out int nMinute, out int nSecond, out int nMilliseconds) { Record("GetCurrentPlaybackTimeValue"); Split(playbackTime, out nYear, out nMonth, out nDay, out nHour, out nMinute, out nSecond, out nMilliseconds); }
        public int GetCurrentPlaybackFrameTime_t() { Record("GetCurrentPlaybackFrameTime_t"); return (int)new DateTimeOffset(playbackTime).ToUnixTimeSeconds(); }
        public object GetPlaybackCurrentTime() { Record("GetPlaybackCurrentTime"); return playbackTime; }
        public object GetPlaybackStartTime() { Record("GetPlaybackStartTime"); return playbackStart; }
        public object GetPlaybackEndTime() { Record("GetPlaybackEndTime"); return DateTime.Now; }
        public void GetPlaybackVideoSnapshot(string snapshotFileName) { Record("GetPlaybackVideoSnapshot", snapshotFileName); }
        public object GetPlaybackVideoJpegSnapshotBytes() { Record("GetPlaybackVideoJpegSnapshotBytes"); return new byte[0]; }

        // Archiving
        public void InitializeArchiver(object channelStorageSourcesArray, string targetSiteName) { Record("InitializeArchiver", channelStorageSourcesArray, targetSiteName); archivingPercent = 0; }
        public void GetArchiverEstimatedMBSize(object startTime, object endTime, out int pvnEstimatedMBSize) { Record("GetArchiverEstimatedMBSize", startTime, endTime); pvnEstimatedMBSize = 0; }
        public void StartArchiving(object startTime, object endTime, string targetArchiveComboName, int bWithExecutables) { Record("StartArchiving", startTime, endTime, targetArchiveComboName, bWithExecutables); archivingPercent = 100; Raise("OnArchivingProgress"); }
        public void GetArchivingProgressPercent(out int pnArchivingProgressPercent) { Record("GetArchivingProgressPercent"); pnArchivingProgressPercent = archivingPercent; }
        public void CancelArchiving() { Record("CancelArchiving"); }
        public void TerminateArchiver() { Record("TerminateArchiver"); }

        // Type-library marshalling samples
        public string[] GetDummyStringArray(ChannelStorageSource[] dummyChannelSources) { Record("GetDummyStringArray", dummyChannelSources); return new string[dummyChannelSources == null ? 0 : dummyChannelSources.Length]; }
        public PlaybackDevice GetDummyPlaybackDevice() { Record("GetDummyPlaybackDevice"); return new PlaybackDevice(); }
        public PlaybackDevice[] GetDummyPlaybackDeviceArray() { Record("GetDummyPlaybackDeviceArray"); return new PlaybackDevice[0]; }
        public PlaybackDevice GetDummyPlaybackDeviceFromArray(object aPlaybackDevices, int idx) { Record("GetDummyPlaybackDeviceFromArray", aPlaybackDevices, idx); return ((PlaybackDevice[])aPlaybackDevices)[idx]; }
        public void ModifyItemOfDummyPlaybackDeviceArray(PlaybackDevice[] aPlaybackDevices, int idx) { Record("ModifyItemOfDummyPlaybackDeviceArray", aPlaybackDevices, idx); }

        // The event connection point: sinks advise here for _IVideoPlayerEvents
        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) { ppCP = riid == typeof(_IVideoPlayerEvents).GUID ? this : null; }
        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { throw new NotSupportedException(); }
        public void GetConnectionInterface(out Guid pIID) { pIID = typeof(_IVideoPlayerEvents).GUID; }
        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) { ppCPC = this; }
        /// <summary>
        /// The COM contract asks the sink for the connection interface and returns
        /// CONNECT_E_CANNOTCONNECT when the sink lacks it. Here the cast throws
        /// InvalidCastException instead, and a null sink is added to the list without any error.
        /// </summary>
        public void Advise(object pUnkSink, out int pdwCookie) { sinks.Add((_IVideoPlayerEvents)pUnkSink); pdwCookie = sinks.Count; }
        /// <summary>
        /// Under the COM contract, a cookie that is not in use gives CONNECT_E_NOCONNECTION. Here,
        /// a cookie that was already unadvised is accepted silently, and one outside 1 to the
        /// number of Advise calls throws ArgumentOutOfRangeException.
        /// </summary>
        public void Unadvise(int dwCookie) { sinks[dwCookie - 1] = null; }
        public void EnumConnections(out IEnumConnections ppEnum) { throw new NotSupportedException(); }
    }
}
