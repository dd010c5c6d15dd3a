// Stand-in for the ViconNet video control's COM type library (the interop assembly that tlbimp makes of the
// vendor's ActiveX, VICONNETCONTROLLib): the types AxVICONNETCONTROLLib.AxVideoPlayer (022) uses, with member
// lists taken from the wrapper's calls. Enum members are this stand-in's own.
using System;

namespace VICONNETCONTROLLib
{
    public enum NetStatus { NotInitialized, Initialized, LoggedIn, Terminated }
    public enum SiteStatus { Unknown, Up, Down }
    public enum DeviceStatus { Unknown, Online, Offline }
    public enum PlayerType { None, Live, Playback }
    public enum PlayerState { Stopped, Playing, Paused }
    public enum SiteKind { All, Video, Storage }

    public struct PlaybackDevice
    {
    }

    public struct ChannelStorageSource
    {
    }

    /// <summary>
    /// The control's interface: every property and method AxVideoPlayer forwards to.
    /// </summary>
    public interface IVideoPlayer
    {
        /// <summary>
        /// Unlike an interface that tlbimp generates from a type library, this one has no ComImport
        /// or Guid attribute, so it is a plain .NET interface and not a COM one.
        /// </summary>
        NetStatus ViconNetStatus { get; }
        string SiteName { get; set; }
        string StorageSiteName { get; set; }
        string StorageArchiveComboName { get; set; }
        int CameraNumber { get; set; }
        string CameraName { get; }
        string AudioSiteName { get; set; }
        int AudioDeviceNumber { get; set; }
        SiteStatus SiteStatus { get; }
        PlayerType VideoMode { get; }
        PlayerState VideoState { get; }
        DeviceStatus CameraStatus { get; }
        int LiveVideoQuality { get; set; }
        int LiveVideoUpdateModeEnabled { get; set; }
        void StartPlaybackFromTime(object startTime);
        void StartPlaybackFromSystemTime(int nYear, int nMonth, int nDay, int hour, int minute, int seconds);
        int GetCurrentPlaybackFrameTime_t();
        void GetPlaybackVideoSnapshot(string snapshotFileName);
        object GetPlaybackVideoJpegSnapshotBytes();
        void ZoomDigitally(int xMouseCursor, int yMouseCursor, int nZoomPercentFactor);
        void InitializeArchiver(object channelStorageSourcesArray, string targetSiteName);
        void GetArchiverEstimatedMBSize(object startTime, object endTime, out int pvnEstimatedMBSize);
        void StartArchiving(object startTime, object endTime, string targetArchiveComboName, int bWithExecutables);
        void GetArchivingProgressPercent(out int pnArchivingProgressPercent);
        void CancelArchiving();
        void TerminateArchiver();
        string[] GetDummyStringArray(ChannelStorageSource[] dummyChannelSources);
        PlaybackDevice GetDummyPlaybackDevice();
        PlaybackDevice[] GetDummyPlaybackDeviceArray();
        PlaybackDevice GetDummyPlaybackDeviceFromArray(object aPlaybackDevices, int idx);
        void ModifyItemOfDummyPlaybackDeviceArray(PlaybackDevice[] aPlaybackDevices, int idx);
        void InitializeViconNet(int nucleusIp1, int nucleusIp2, int nucleusIp3, int nucleusIp4);
        void Login(string userName, string loginPassword);
        void TerminateViconNet();
        void InitializeNucleus(int ipPart1, int ipPart2, int ipPart3, int ipPart4);
        void SetCOMServerTerminationDelay(uint nSeconds);
        string GetViconNetVersion();
        string GetActiveNucleusInfoAsXml();
        object GetSitesNames();
        object GetSiteCameras(string bsSiteName);
        string[] GetSiteArchiveComboNames(string bsSiteName);
        object GetSitesByKind(SiteKind eSiteKind);
        string GetCameraNameFromCameraID(string bsSiteName, int nCameraId);
        int GetLocalTimeZoneOffsetSeconds();
        void StartListenToEvents();
        void StopListenToEvents();
        DeviceStatus GetCameraStatus(string bsSiteName, int nCameraNumber);
        SiteStatus GetSiteStatus(string bsSiteName);
        void StartLiveVideo();
        void StartLiveVideoAsync();
        void StartLiveVideoEx(int bUseVideoOutput, int bRunAsynchronously);
        void StopLiveVideo();
        void StopLiveVideoAsync();
        int GetCurrentFrameTime_t();
        object GetCurrentFrameVariantTime();
        void GetCurrentFrameSystemTime(out int nYear, out int nMonth, out int nDay, out int nHour, out int nMinute, out int nSecond, out int nMilliseconds);
        void StartLiveRecording();
        void StopLiveRecording();
        void GetLiveVideoSnapshot(string snapshotFileName);
        object GetLiveVideoJpegSnapshotBytes();
        int MakeLiveVideoPrimary(int bForce);
        int AcknowledgeRequestToBePrimary(int nRequestID, int bAgreeToGiveUpPrimary);
        void StartLiveVideoStatistics();
        void StopLiveVideoStatistics();
        string GetLiveVideoStatisticsAsXml();
        void PTZCameraPanLeft(int speedPercents);
        void PTZCameraStopAction();
        void PTZCameraTiltUp(int speedPercents);
        void PTZCameraPanRight(int speedPercents);
        void PTZCameraTiltDown(int speedPercents);
        bool PTZCameraIsPTZAvailable();
        void PTZCameraZoomIn();
        void PTZCameraZoomOut();
        void PTZCameraPanLeftTiltUp(int panSpeedPercents, int tiltSpeedPercents);
        void PTZCameraPanRightTiltUp(int speedPercents, int tiltSpeedPercents);
        void PTZCameraPanLeftTiltDown(int speedPercents, int tiltSpeedPercents);
        void PTZCameraPanRightTiltDown(int speedPercents, int tiltSpeedPercents);
        void PTZCameraMoveToPreset(int presetID);
        void PTZCameraSetPreset(int presetID);
        void StartPlaybackMode(int goBackNumSeconds);
        void StopPlaybackMode();
        void PlayPlayback(int step);
        void PausePlayback();
        void GoPlaybackToTime(int nYear, int nMonth, int nDay, int nHour, int nMinute, int nSecond);
        void GetCurrentPlaybackTimeValue(out int nYear, out int nMonth, out int nDay, out int nHour, out int nMinute, out int nSecond, out int nMilliseconds);
        void StepFrameForward();
        void StepFrameBackward();
        void StartPlayback(int goBackNumSeconds);
        void StopPlayback();
        void ResumePlayback();
        object GetPlaybackCurrentTime();
        object GetPlaybackStartTime();
        object GetPlaybackEndTime();
        void StartPlaybackBackward(int goBackNumSeconds);
    }

    /// <summary>
    /// The control's event (source) interface, implemented by AxVideoPlayerEventMulticaster.
    /// </summary>
    public interface _IVideoPlayerEvents
    {
        /// <summary>
        /// The interface has no Guid attribute here, unlike the tlbimp interop type, so
        /// typeof(_IVideoPlayerEvents).GUID is an identifier .NET generates from the type, not the
        /// type library's. That value is the one VideoPlayerClass compares against in
        /// FindConnectionPoint.
        /// </summary>
        void OnSiteDown(string bstrSiteName);
        void OnSiteUp(string bstrSiteName);
        void OnDeviceOffline(string bstrSiteName, int nCameraNumber);
        void OnDeviceOnline(string bstrSiteName, int nCameraNumber);
        void OnPlaybackFinished();
        void OnDeviceNameChanged(string bstrSiteName, int nCameraNumber);
        void OnDeviceMotionDetection(string bstrSiteName, int nCameraNumber, int nYear, int nMonth, int nDay, int nHour, int nMinute, int nSecond, int nMilliseconds);
        void OnOleDrop(string bstrDropped);
        void OnLButtonDown(int cursorX, int cursorY);
        void OnLButtonUp(int cursorX, int cursorY);
        void OnRButtonDown(int cursorX, int cursorY);
        void OnRButtonUp(int cursorX, int cursorY);
        void OnDoubleClick(int cursorX, int cursorY);
        void OnGotRequestToBePrimary(string xmlRequesterData);
        void OnGotReplyMakeLiveVideoPrimary(int bSuccess);
        void OnSensorActivation(string bstrSiteName, string bstrSensorName, int nYear, int nMonth, int nDay, int nHour, int nMinute, int nSecond, int nMilliseconds);
        void OnArchivingProgress();
        void OnUserNotifyReceived(string notification);
    }
}
