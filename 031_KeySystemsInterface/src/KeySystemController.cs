/*
 * Drives one networked panel that reports keys being removed and returned, over a plain TCP
 * socket. It turns queued ISCommand objects into the panel's tag-style text commands and turns the
 * panel's newline-separated replies into pipe-delimited event strings raised through
 * OnEventAvailable. Callers add work with QueueCommand. A poller calls NeedsProcessQueue and then
 * ProcessQueues, which sends one command at a time, remembers it in LastSentCommand and
 * LastSentData, and resends it after a timeout until a reply releases ProcessingQueue. Replies are
 * rewritten into well-formed XML by ConvertToXML, dispatched by ParseEvent, and matched against
 * LastSentCommand, so only one request may be outstanding. Bulk jobs expand into a counter reset,
 * one command per item and a closing report command that compares the shared counters.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using System.Net;
using System.Runtime.InteropServices;

using IS2000Common;
using IS2000Common.Enums;
using IS2000Common.Network;
using System.Net.Sockets;

namespace KeySystemsInterface
{
    /// <summary>
    /// Holds all per-panel state: the socket, the single command awaiting a reply, the reply
    /// counters for bulk jobs, and the user IDs and group names the panel has reported. The
    /// lock-wrapped properties are written by ProcessQueues and read by NeedsProcessQueue, so a
    /// poller can ask whether a pass is needed while another pass may be running.
    /// </summary>
    public class KeySystemController : IS2000Common.BaseClass.Controller
    {
        private static readonly int DATETIME_HEARTBEAT = 10;
        /// <summary>
        /// Number of resends allowed after the first send. With 3, a command that gets no reply
        /// goes out at most four times: the first send plus resends 1, 2 and 3. On the next
        /// timed-out pass, ProcessQueues abandons it.
        /// </summary>
        private static readonly int MAX_SEND_ATTEMPTS = 3;
        /// <summary>
        /// Seconds NeedsProcessQueue waits after the last send or resend before requesting a resend
        /// pass. Together with MAX_SEND_ATTEMPTS, an unanswered command is abandoned no sooner than
        /// about 40 seconds after its first send (four 10-second waits).
        /// </summary>
        private static readonly int COMMAND_TIMEOUT = 10;
        /// <summary>
        /// Name of the INI file that stores the last event ID per panel. It is opened once through
        /// the static _iniFile, so every controller instance shares it.
        /// </summary>
        internal static readonly string KEY_SYSTEMS_INI_FILE = "keySystems.ini";

        /// <summary>
        /// Backing value for LastSentCommandDateTime. DateTime.MinValue means nothing has been sent
        /// yet.
        /// </summary>
        private DateTime _lastSentCommandTime = DateTime.MinValue;
        /// <summary>
        /// Guards only the ProcessQueueCalled flag.
        /// </summary>
        private readonly object _processQueueCalledLock = new object();
        /// <summary>
        /// Guards only the LastSentCommandDateTime value.
        /// </summary>
        private readonly object _lastSentCommandDateLock = new object();
        /// <summary>
        /// Guards _acPowerFail and _acPowerFailDateTime. ParseAlarmEvent sets and clears them, and
        /// NeedsProcessQueue may dispatch and clear them at the same time.
        /// </summary>
        private readonly object _acPowerLock = new object();

        /// <summary>
        /// Static, so one INI object serves every controller. The constructor creates it only while
        /// it is still null, and entries are keyed by PanelID, which keeps different panels apart.
        /// </summary>
        private static ISINIFile _iniFile;

        private ISSocket _socket;
        /// <summary>
        /// Backing flag for ProcessQueueCalled. It is true only while a ProcessQueues pass is
        /// running.
        /// </summary>
        private bool _attemptProcessCommand = false;
        /// <summary>
        /// Counts replies for whichever bulk transfer is running: key status, user or group
        /// uploads, or key, group or card-format downloads. A queued 'ResetDownload' command zeroes
        /// it at the start of each batch, and the report commands compare it with
        /// _numDownloadExpected.
        /// </summary>
        private int _numDownloaded = 0;
        private int _numDownloadExpected = 0;
        /// <summary>
        /// User-download counters, kept apart from the general ones. 'ResetDownloadPersonnel'
        /// zeroes them, each acknowledged CardholderModify increments _numUsersDownloaded, and
        /// SendDownloadUserEvent compares the two.
        /// </summary>
        private int _numUsersDownloaded = 0;
        private int _numUsersDownloadExpected = 0;

        /// <summary>
        /// User IDs seen in command replies. ProcessQueues clears the list when a GetUser upload
        /// starts. AddOrModifyUser uses it to choose between add and change, and FullDownloadUsers
        /// uses it to find users to delete.
        /// </summary>
        private List<string> _usersInLock;
        /// <summary>
        /// Group names seen in the 'name' attribute of replies. ProcessQueues clears the list when
        /// a GetAccessLevel upload starts. BulkAddOrModifyAccessLevel uses it to choose between
        /// add, change and delete. Unlike _usersInLock, duplicates are not filtered.
        /// </summary>
        private List<string> _accessLevelsInLock;
        private List<string> _cardFormatsInKeybox;

        /// <summary>
        /// Holds a power-fail event back for five minutes. A 'clear' that arrives in that window
        /// discards it unsent. Otherwise NeedsProcessQueue dispatches it once the time has passed.
        /// </summary>
        private ISMessage _acPowerFail = null;
        private DateTime _acPowerFailDateTime = DateTime.MinValue;

        internal int Port { get; set; }

        internal string Username { get; set; }

        internal string Password { get; set; }

        internal string PanelID { get; set; }

        /// <summary>
        /// Resends made for the current LastSentData. It is reset to zero when a new command is
        /// dequeued and when the current one is abandoned.
        /// </summary>
        private int LastCommandRetryCount { get; set; }

        /// <summary>
        /// Keeps NeedsProcessQueue from queuing a second heartbeat while one is still pending. It
        /// is cleared when the heartbeat reply arrives or when ProcessQueues abandons an unanswered
        /// heartbeat.
        /// </summary>
        private bool HeartbeatQueued { get; set; }

        private string FirmwareVersion { get; set; }

        /// <summary>
        /// Refreshed by the panel's 'hello' event, by heartbeat replies and on going online.
        /// NeedsProcessQueue queues a heartbeat once it is more than 30 seconds old.
        /// </summary>
        private DateTime LastHeartbeat { get; set; }

        private int NumKeys { get; set; }

        /// <summary>
        /// Start of the event range requested by GetCachedEvents. It comes from the INI file or
        /// from the panel's earliest event ID. While it is zero, UpdateEventID does not write to
        /// the INI file.
        /// </summary>
        private uint LastReceivedEventID { get; set; }

        /// <summary>
        /// End of the event range. It is set by the EndEventID reply and by every incoming element
        /// that carries an 'eventid' attribute.
        /// </summary>
        internal uint LatestEventID { get; set; }

        private uint NextEventID { get; set; }

        internal DateTime ControllerOfflineTime { get; set; }

        /// <summary>
        /// The command whose reply is awaited. ParseCommandReply reads every cmdreply according to
        /// this command's type, so it must stay unchanged until that reply arrives or the command
        /// is abandoned.
        /// </summary>
        private ISCommand LastSentCommand { get; set; }

        /// <summary>
        /// Exact text last written to the socket, kept for resends. It stays null when a dequeued
        /// command produced nothing to send, which also stops NeedsProcessQueue from asking for a
        /// resend.
        /// </summary>
        private string LastSentData { get; set; }

        /// <summary>
        /// Set to true only by ControllerOnlineMessage, that is, after the panel's 'connected'
        /// event. While it is false, ProcessQueues sends nothing and only asks the socket to
        /// reconnect.
        /// </summary>
        private bool Online { get; set; }

        /// <summary>
        /// True while the last state reported upstream is offline. It makes sure PO001 is raised
        /// only after a PO003 or on the first connection, so repeated 'connected' events do not
        /// report online twice.
        /// </summary>
        internal bool ControllerOfflineSent { get; set; }

        /// <summary>
        /// True while a ProcessQueues pass runs. NeedsProcessQueue returns false during that time,
        /// so a poller does not start an overlapping pass.
        /// </summary>
        private bool ProcessQueueCalled
        {
            get { lock (_processQueueCalledLock) { return _attemptProcessCommand; } }
            set { lock (_processQueueCalledLock) { _attemptProcessCommand = value; } }
        }

        /// <summary>
        /// Time of the last send or resend. NeedsProcessQueue measures COMMAND_TIMEOUT from this
        /// value.
        /// </summary>
        private DateTime LastSentCommandDateTime
        {
            get { lock (_lastSentCommandDateLock) { return _lastSentCommandTime; } }
            set { lock (_lastSentCommandDateLock) { _lastSentCommandTime = value; } }
        }

        #region Methods

        /// <summary>
        /// No socket is opened here, so Connect must follow. ControllerOfflineSent starts as true
        /// so that the first 'connected' event from the panel raises the online message.
        /// </summary>
        internal KeySystemController(uint controllerID, string address, int port, string username, string password)
        {
            ControllerID = controllerID;
            Address = address;
            Port = port;
            Username = username;
            Password = password;

            _usersInLock = new List<string>();
            _accessLevelsInLock = new List<string>();

            LastSentCommand = null;

            ControllerOfflineTime = DateTime.MinValue;

            ControllerOfflineSent = true;

            // The first controller created opens the shared INI file, and later instances reuse
            // it.
            if (_iniFile == null)
                _iniFile = new ISINIFile(KEY_SYSTEMS_INI_FILE);
        }

        /// <summary>
        /// Only enqueues. Nothing is sent until ProcessQueues dequeues the command, one per pass,
        /// first in first out. The bulk methods rely on this order: the counter reset runs before
        /// the item commands, and the report command runs after all of them.
        /// </summary>
        internal void QueueCommand(ISCommand cmd)
        {
            lock (_processingCommandsLock)
            {
                _commandQueue.Enqueue(cmd);
            }
        }

        /// <summary>
        /// Expects Connect to have created _socket. If it was not created, the exception is logged
        /// as critical and no offline message is raised.
        /// </summary>
        public override void Disconnect()
        {
            try
            {
                _socket.Close();

                _socket.Dispose();

                Online = false;

                ControllerOfflineMessage();
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }
        }

        public override void Connect()
        {
            // An empty address leaves _socket null. ProcessQueues then neither reconnects nor
            // sends, because the reconnect guard needs a socket and sending needs Online.
            if (Address != String.Empty)
            {
                _socket = new ISSocket();
                _socket.HostName = Address;
                _socket.Port = Port;
                _socket.SSLEnabled = false;
                _socket.ClearQueueOnDisconnect = true;

                _socket.ConnectedEvent += SocketConnected;
                _socket.DisconnectedEvent += SocketDisconnected;

                // DataReceived parses whatever has built up in the socket's receive buffer each
                // time this event fires.
                _socket.DataAvailable += DataReceived;

                _socket.SetKeepAlive(10000, 10000);

                // Connecting runs asynchronously. The controller counts as online only when the
                // panel later sends its 'connected' panel event, not when the socket connects.
                _socket.BeginConnect();
            }
        }

        /// <summary>
        /// Sending happens in ProcessQueues through _socket.Enqueue, not through this override.
        /// </summary>
        protected override void SendCommand(ISCommand cmd)
        {
        }

        /// <summary>
        /// Resending is handled in ProcessQueues from LastSentData, not through this override.
        /// </summary>
        protected override void ResendCommand()
        {
        }

        /// <summary>
        /// Marks the controller online, builds PO001 with the ID, address, key count and firmware,
        /// queues a key audit and a clock set, and restarts the heartbeat timer. ParsePanelEvent
        /// sets NumKeys and FirmwareVersion before calling this, so the message carries the values
        /// from the current 'connected' event.
        /// </summary>
        protected override void ControllerOnlineMessage()
        {
            Online = true;
            //create controller online event and dispatch
            string content = "PO001|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") +
                            "|" + ControllerID.ToString() + "|CONTROLLER|" + Address + "|" + NumKeys.ToString() + "|" + FirmwareVersion + "|";

            ISMessage message = new ISMessage();

            message.ControllerID = ControllerID;
            message.CommandType = ISCommandType.ControllerDownload;
            message.IPAddress = Address;
            message.PointType = ISPoint.Controller;
            message.results.Add(Guid.NewGuid().ToString(), content);

            Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, content);

            //retrieve key status
            var keyStatusCmd = new ISCommand(ControllerID, 0);
            // The key audit is queued before the clock set, so after any commands already waiting
            // it is the first request sent on this connection.
            keyStatusCmd.CommandType = ISCommandType.DataUpload;
            keyStatusCmd.Parameters.Add("DataRequestType", "KeyStatus");
            keyStatusCmd.IPAddress = Address;
            this.QueueCommand(keyStatusCmd);

            var heartBeatInitiateCmd = new ISCommand(ControllerID, 0);
            heartBeatInitiateCmd.CommandType = ISCommandType.DateTimeSet;
            heartBeatInitiateCmd.IPAddress = Address;
            this.QueueCommand(heartBeatInitiateCmd);

            // Starts a fresh 30-second heartbeat window, so no heartbeat is queued right after
            // connecting.
            HeartbeatQueued = false;
            LastHeartbeat = DateTime.Now;


            // PO001 goes upstream only when offline was the last state reported. The flags below
            // then record the online state for the next disconnect.
            if (ControllerOfflineSent)
                OnEventAvailable(new ISMessageArgs() { message = message });

            ControllerOfflineTime = DateTime.MinValue;
            ControllerOfflineSent = false;
        }

        /// <summary>
        /// Raises SE007 carrying the panel ID, address, firmware version and key count reported in
        /// the 'connected' event. ParsePanelEvent calls it on each move to online.
        /// </summary>
        private void GenerateControllerInfoMessage()
        {
            string content = string.Format("SE007|{0}|{1}|{2}|{3}|{4}|{5}", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID,PanelID, Address, FirmwareVersion, NumKeys);

            ISMessage message = new ISMessage();
            message.ControllerID = ControllerID;
            message.CommandType = ISCommandType.HardwareVersion;
            message.IPAddress = Address;
            message.PointType = ISPoint.Controller;
            message.results.Add(Guid.NewGuid().ToString(), content);

            OnEventAvailable(new ISMessageArgs() { message = message });
        }

        /// <summary>
        /// Lets other code mark the controller offline without closing the socket. The next
        /// ProcessQueues pass then asks the socket to reconnect, if one exists.
        /// </summary>
        public void TriggerControllerOfflineMessage()
        {
            Online = false;
            ControllerOfflineMessage();
        }

        /// <summary>
        /// Sets ControllerOfflineSent before raising PO003, so the next 'connected' event raises
        /// PO001 again. It leaves Online unchanged, so callers set that flag themselves.
        /// </summary>
        protected override void ControllerOfflineMessage()
        {
            try
            {
                ControllerOfflineSent = true;

                string content = "PO003|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") +
                                "|" + ControllerID.ToString() + "|CONTROLLER|" + Address + "||";

                ISMessage message = new ISMessage();

                message.ControllerID = ControllerID;
                message.CommandType = ISCommandType.ControllerDownload;
                message.IPAddress = Address;
                message.PointType = ISPoint.Controller;
                message.results.Add(Guid.NewGuid().ToString(), content);

                Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, content);

                OnEventAvailable(new ISMessageArgs() { message = message });
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }
        }

        /// <summary>
        /// Sends at most one command per call. If offline, it reconnects and returns. If a reply is
        /// overdue, it resends or abandons the command. If idle, it dequeues the next command and
        /// either builds its text and sends it, or expands it into more queued commands.
        /// ProcessingQueue stays true from send until ParseEvent sees the matching reply, which
        /// keeps replies paired with LastSentCommand.
        /// </summary>
        public override void ProcessQueues()
        {
            var stopWatch = new Stopwatch();
            // One GUID ties together the two Diag log lines written during this pass.
            var commandProcessGUID = Guid.NewGuid();

            stopWatch.Start();
            string strCommand = string.Empty;

            try
            {
                ProcessQueueCalled = true;

                string command = null;

                // While offline, the queue is left untouched and only a reconnect is started.
                // Commands queued in the meantime go out after the panel reports 'connected'
                // again.
                if (!Online && _socket != null)
                {
                    _socket.Reconnect();
                    return;
                }

                // ProcessingQueue still true means the last command has had no reply.
                // NeedsProcessQueue asks for a pass in this state only after COMMAND_TIMEOUT, when
                // LastSentData is set.
                if (ProcessingQueue)
                {
                    // Worked example: sent at t=0 with no reply, resend 1 goes out at about t=10,
                    // resend 2 at t=20 and resend 3 at t=30. The timestamp is refreshed each time,
                    // so every wait is another 10 seconds.
                    if (LastCommandRetryCount < MAX_SEND_ATTEMPTS && !String.IsNullOrEmpty(LastSentData))
                    {
                        LastSentCommandDateTime = DateTime.Now;
                        command = LastSentData;
                        LastCommandRetryCount++;

                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, String.Format(DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " +
                                Address + " - Request timed out... attempting resend {0} of {1}.", LastCommandRetryCount, MAX_SEND_ATTEMPTS));
                        _socket.Enqueue(Encoding.ASCII.GetBytes(command));
                    }
                    else
                    {
                        // The resends are used up, so the command is abandoned and the queue
                        // released. For a heartbeat, the flag is cleared so a new one can be
                        // queued. The pass then falls through and sends the next command at once.
                        command = LastSentData;
                        LastCommandRetryCount = 0;
                        ProcessingQueue = false;

                        if (LastSentCommand.CommandType == ISCommandType.HeartBeat)
                            HeartbeatQueued = false;
                    }
                }

                if (!ProcessingQueue && Online)
                {
                    string tempstr;

                    // Claims the single send slot before dequeuing. Every path below that ends
                    // without sending sets it back to false, or the queue would stall with nothing
                    // to resend.
                    ProcessingQueue = true;
                    ISCommand cmd = null;

                    lock (_commandListLock)
                    {
                        if (!_commandQueue.Any() || !Online)
                        {
                            ProcessingQueue = false;
                            return;
                        }
                        cmd = _commandQueue.Dequeue();

                        LastCommandRetryCount = 0;
                        // LastSentCommand is set before any text exists, because ParseCommandReply
                        // chooses how to read a reply from its type. LastSentData is cleared so
                        // that a failure before sending cannot resend the previous command's text.
                        LastSentCommand = cmd;
                        LastSentData = null;

                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, String.Format("{0} - Command Dequeued - {1} - Command Count : {2} - CommandType : {3}",
                            DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _commandQueue.Count, cmd.CommandType));
                    }

                    strCommand = cmd.CommandType.ToString();

                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.Diag, String.Format("{0} - {1} - {2} - GUID : {3}",
                            DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, strCommand, commandProcessGUID));

                    // Each case either builds one panel string or leaves command null. A null
                    // comes from cases that expand into more queued commands, that raise report
                    // events from the counters, or that only reset counters.
                    switch (cmd.CommandType)
                    {
                        case ISCommandType.DateTimeSet:
                            command = SetSystemDatetime(DateTime.Now);
                            break;
                        case ISCommandType.EventDownload:
                            command = GetCachedEvents();
                            break;
                        // Expands the user list into queued commands. The queue is released here
                        // and again by the null check below.
                        case ISCommandType.CardholderDownloadAll:
                            var usersToAdd = (List<KeySystemUser>)cmd.Parameters["Users"];
                            FullDownloadUsers(usersToAdd);
                            command = null;
                            ProcessingQueue = false;
                            break;
                        case ISCommandType.CardholderModify:
                            var user = (KeySystemUser)cmd.Parameters["User"];
                            command = AddOrModifyUser(user);
                            break;
                        case ISCommandType.AccessGroupModify:
                            // Both parameters are unboxed by exact type, so 'IsAdd' must be stored
                            // as a bool.
                            var acl = (KeySystemAccessLevel)cmd.Parameters["acl"];
                            var isAdd = (bool)cmd.Parameters["IsAdd"];
                            command = AddOrModifyAccessLevel(acl, isAdd);
                            break;
                        case ISCommandType.CardholderDelete:
                            var userToRemove = (string)cmd.Parameters["UserToRemove"];
                            command = RemoveUser(userToRemove);
                            break;
                        // Expands into queued group commands. The null check below releases the
                        // queue.
                        case ISCommandType.AccessGroupSetAll:
                            var accessLevels = (List<KeySystemAccessLevel>)cmd.Parameters["AccessLevels"];
                            BulkAddOrModifyAccessLevel(accessLevels);
                            command = null;
                            break;
                        case ISCommandType.AccessGroupDelete:
                            var acLevelToRemove = (string)cmd.Parameters["ACLToRemove"];
                            command = RemoveAccessLevel(acLevelToRemove);
                            break;
                        case ISCommandType.UnitModify:
                            var keyToUpdate = (KeySystemKey)cmd.Parameters["keyToUpdate"];
                            command = UpdateKeyProperties(keyToUpdate);
                            break;
                        case ISCommandType.HeartBeat:
                            command = PanelPing();
                            break;
                        case ISCommandType.DataDownload:
                            // 'Hello' sends the heartbeat setting, 'UpdateKeyProperties' expands
                            // into key commands, and 'CardData' sends text prepared by
                            // UpdateCardFormat. Any other value leaves command null, so nothing is
                            // sent.
                            tempstr = (string)cmd.Parameters["DataRequestType"];
                            switch (tempstr)
                            {
                                case "Hello":
                                    command = SetHello();
                                    break;
                                case "UpdateKeyProperties":
                                    var keys = (List<KeySystemKey>)cmd.Parameters["keys"];
                                    DownloadHardwareConfiguration(keys);
                                    command = null;
                                    break;
                                case "CardData":
                                    command = (string)cmd.Parameters["CardFormatCommandString"];
                                    break;
                            }
                            break;
                        case ISCommandType.DataUpload:
                            tempstr = (string)cmd.Parameters["DataRequestType"];
                            switch (tempstr)
                            {
                                case "GetUser":
                                    // Clears the known users so the upload rebuilds _usersInLock
                                    // from the replies. ParseCommandReply then sets
                                    // _numDownloadExpected from the reply that carries 'count'.
                                    _numDownloaded = 0;
                                    _usersInLock.Clear();
                                    command = GetUser();
                                    break;
                                case "KeyStatus":
                                    _numDownloaded = 0;
                                    // Each position is expected to reply once, so the expected
                                    // count is the key count from the 'connected' event.
                                    _numDownloadExpected = NumKeys;
                                    command = GetKeyStatus();
                                    break;
                                case "GetAccessLevel":
                                    _numDownloaded = 0;
                                    _accessLevelsInLock.Clear();
                                    command = GetAccessLevels();
                                    break;
                                // The report commands reach the front only after every item
                                // command queued ahead of them has been answered or abandoned,
                                // because one command runs at a time. The counters are therefore
                                // final when they are compared.
                                case "Download:CardFormat":
                                    command = null;
                                    SendCardFormatEvent();
                                    break;
                                case "Download:Personnel":
                                    command = null;
                                    SendDownloadUserEvent();
                                    break;
                                case "Download:AccessLevel":
                                    command = null;
                                    SendDownloadAccessLevelEvent();
                                    break;
                                case "Download:Hardware":
                                    command = null;
                                    SendDownloadHardwareEvent();
                                    break;
                                case "StartEventID":
                                    command = GetStartEventID();
                                    break;
                                case "EndEventID":
                                    command = GetEndEventID();
                                    break;
                                // Sends nothing to the panel. It only zeroes the counters at its
                                // place in the queue, so counting starts exactly at the first item
                                // of the batch that follows it.
                                case "ResetDownload":
                                    _numDownloaded = 0;
                                    _numDownloadExpected = (int)cmd.Parameters["NumExpected"];
                                    command = null;
                                    break;
                                case "ResetDownloadPersonnel":
                                    _numUsersDownloaded = 0;
                                    _numUsersDownloadExpected = (int)cmd.Parameters["NumExpected"];
                                    command = null;
                                    break;
                                default:
                                    command = null;
                                    break;
                            }
                            break;
                        case ISCommandType.OutputControl:
                            tempstr = (string)cmd.Parameters["DataRequestType"];
                            switch (tempstr)
                            {
                                case "Door":
                                    command = OpenDoor();
                                    break;
                                case "Asset":
                                    // The asset number must be boxed as a ushort. Any other
                                    // numeric type throws InvalidCastException on unboxing, and
                                    // the catch below logs it.
                                    var assetNum = (ushort)cmd.Parameters["AssetNumber"];
                                    command = UnlockAsset(assetNum);
                                    break;
                                default:
                                    command = null;
                                    break;
                            }
                            break;
                        case ISCommandType.CredentialModify:
                            // Expands the formats through UpdateCardFormat. The null check below
                            // then releases the queue.
                            var cardFormats = (List<ISCardFormat>)cmd.Parameters["formats"];
                            UpdateCardFormat(cardFormats);
                            command = null;
                            break;
                    }

                    // No reply is expected, so the slot is freed now. Otherwise the queue would
                    // wait for a timeout that never comes, because NeedsProcessQueue needs
                    // LastSentData set before it asks for a resend.
                    if (command == null)
                    {
                        ProcessingQueue = false;
                        return;
                    }
                    LastSentData = command;
                    LastSentCommandDateTime = DateTime.Now;
                    // The text is logged through MaskPins so PIN values in user commands do not
                    // reach the log.
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, MaskPins(command));
                    // Encoding.ASCII writes '?' in place of any non-ASCII character, for example
                    // in a user's name.
                    _socket.Enqueue(Encoding.ASCII.GetBytes(command));
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
                // A command that failed before it was sent (no LastSentData) awaits no reply:
                // the queue is released as for a null command, or no later poll would take it.
                if (LastSentData == null)
                    ProcessingQueue = false;
            }
            finally
            {
                // Cleared on every exit, including the early returns, so NeedsProcessQueue can
                // request the next pass.
                ProcessQueueCalled = false;
                stopWatch.Stop();

                // The timing line is written only when a command was dequeued in this pass.
                if (strCommand != string.Empty)
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.Diag, String.Format("{0} - {1} - {2} - Elapsed Time:{3} - GUID : {4}",
                            DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, strCommand, stopWatch.ElapsedMilliseconds, commandProcessGUID));
            }
        }

        /// <summary>
        /// Masks the digits after 'pin=' with or without a leading quote. For example, 'pin=1234'
        /// becomes 'pin=****' and 'pin="1234"' becomes 'pin="****'. The \b stops matches inside
        /// longer words.
        /// </summary>
        private static string MaskPins(string data)
        {
            return data == null ? null : Regex.Replace(data, "\\bpin=(\"?)\\d+", "pin=$1****");
        }

        /// <summary>
        /// Rewrites all five card-format slots. Each slot gets four CardData commands: select the
        /// slot, then set the length, the card-number bit range and the facility-code bit range.
        /// The commands sit between a reset and a report command, and each acknowledgement
        /// increments _numDownloaded.
        /// </summary>
        private void UpdateCardFormat(List<ISCardFormat> formats)
        {
            try
            {
                //fill out formats

                var resetCommand = new ISCommand(ControllerID, 0);
                resetCommand.CommandType = ISCommandType.DataUpload;
                resetCommand.Parameters.Add("DataRequestType", "ResetDownload");
                // 20 is 5 slots times 4 commands per slot, which matches what the loop queues
                // whether or not a format exists for a slot.
                resetCommand.Parameters.Add("NumExpected", 20);
                resetCommand.IPAddress = Address;
                this.QueueCommand(resetCommand);

                for (var i = 1; i <= 5; i++)
                {
                    var sendCmd = new ISCommand(ControllerID, 0);
                    sendCmd.CommandType = ISCommandType.DataDownload;
                    sendCmd.IPAddress = Address;
                    sendCmd.Parameters.Add("DataRequestType", "CardData");
                    sendCmd.Parameters.Add("CardFormatCommandString", string.Format("<panel type=set name=c_number>{0}</panel>", i));
                    this.QueueCommand(sendCmd);

                    // A format whose ID is i-1 fills slot i, so ID 0 goes to slot 1 and ID 4 to
                    // slot 5. Formats with other IDs are not sent.
                    var format = formats.FirstOrDefault(a => a.ID == i - 1);
                    if (format != null)
                    {
                        sendCmd = new ISCommand(ControllerID, 0);
                        sendCmd.CommandType = ISCommandType.DataDownload;
                        sendCmd.Parameters.Add("DataRequestType", "CardData");
                        sendCmd.Parameters.Add("CardFormatCommandString", string.Format("<panel type=set name=c_length>{0}</panel>", format.NumBits));
                        sendCmd.IPAddress = Address;
                        this.QueueCommand(sendCmd);

                        sendCmd = new ISCommand(ControllerID, 0);
                        sendCmd.CommandType = ISCommandType.DataDownload;
                        sendCmd.Parameters.Add("DataRequestType", "CardData");
                        // Bit ranges are sent 1-based and inclusive. For example, CardNumberOffset
                        // 9 with 16 bits gives '10-25'.
                        sendCmd.Parameters.Add("CardFormatCommandString", string.Format("<panel type=set name=c_id>{0}-{1}</panel>", format.CardNumberOffset + 1, format.CardNumberOffset + format.CardNumberBits));
                        sendCmd.IPAddress = Address;
                        this.QueueCommand(sendCmd);

                        sendCmd = new ISCommand(ControllerID, 0);
                        sendCmd.CommandType = ISCommandType.DataDownload;
                        sendCmd.Parameters.Add("DataRequestType", "CardData");
                        // The same numbering applies to the facility code. For example, offset 1
                        // with 8 bits gives '2-9'.
                        sendCmd.Parameters.Add("CardFormatCommandString", string.Format("<panel type=set name=c_sc>{0}-{1}</panel>", format.FacilityCodeOffset + 1, format.FacilityCodeOffset + format.FacilityCodeBits));
                        sendCmd.IPAddress = Address;
                        this.QueueCommand(sendCmd);
                    }
                    else
                    {
                        // A slot without a format is sent empty values, so every slot still takes
                        // four commands and the expected 20 holds.
                        sendCmd = new ISCommand(ControllerID, 0);
                        sendCmd.CommandType = ISCommandType.DataDownload;
                        sendCmd.Parameters.Add("DataRequestType", "CardData");
                        sendCmd.Parameters.Add("CardFormatCommandString", string.Format("<panel type=set name=c_length>{0}</panel>", string.Empty));
                        sendCmd.IPAddress = Address;
                        this.QueueCommand(sendCmd);

                        sendCmd = new ISCommand(ControllerID, 0);
                        sendCmd.CommandType = ISCommandType.DataDownload;
                        sendCmd.Parameters.Add("DataRequestType", "CardData");
                        sendCmd.Parameters.Add("CardFormatCommandString", string.Format("<panel type=set name=c_id>{0}</panel>", string.Empty));
                        sendCmd.IPAddress = Address;
                        this.QueueCommand(sendCmd);

                        sendCmd = new ISCommand(ControllerID, 0);
                        sendCmd.CommandType = ISCommandType.DataDownload;
                        sendCmd.Parameters.Add("DataRequestType", "CardData");
                        sendCmd.Parameters.Add("CardFormatCommandString", string.Format("<panel type=set name=c_sc>{0}</panel>", string.Empty));
                        sendCmd.IPAddress = Address;
                        this.QueueCommand(sendCmd);
                    }
                }

                var updateCmd = new ISCommand(ControllerID, 0);
                updateCmd.CommandType = ISCommandType.DataUpload;
                updateCmd.Parameters.Add("DataRequestType", "Download:CardFormat");
                // SendCardFormatEvent reads CheckTotal, so it must be present on this command.
                updateCmd.Parameters.Add("CheckTotal", true);
                updateCmd.IPAddress = Address;
                this.QueueCommand(updateCmd);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }
        }

        /// <summary>
        /// Builds the clock-set command with two-digit month, day and year and a 24-hour time, for
        /// example '&lt;panel type=set name=datetime&gt;MM/dd/yy HH:mm:ss&lt;/panel&gt;' filled in.
        /// </summary>
        private string SetSystemDatetime(DateTime datetime)
        {
            var stringBuilder = new StringBuilder("<panel type=set name=datetime>" + datetime.ToString("MM/dd/yy HH:mm:ss") + "</panel>");

            return stringBuilder.ToString();
        }

        /// <summary>
        /// Sets the panel's heartbeat value to 0.
        /// </summary>
        private string SetHello()
        {
            var stringBuilder = new StringBuilder("<panel type=set name=heartbeat>0</panel>");

            return stringBuilder.ToString();
        }

        /// <summary>
        /// Makes the panel's users match usersToAdd. Example: the panel reported A, B and C, and
        /// the list holds A and D. The method queues a change for A and an add for D (decided by
        /// AddOrModifyUser), then deletes for B and C, then a fresh user upload, then the report.
        /// </summary>
        private void FullDownloadUsers(List<KeySystemUser> usersToAdd)
        {
            ISCommand downloadCmd = null;
            // A copy is taken so that removing matched IDs leaves _usersInLock intact for
            // AddOrModifyUser, which runs later when each command is dequeued.
            var tempUsers = new List<string>(_usersInLock);

            downloadCmd = new ISCommand(ControllerID, 0);
            downloadCmd.CommandType = ISCommandType.DataUpload;
            downloadCmd.Parameters.Add("DataRequestType", "ResetDownloadPersonnel");
            // The expected count is the number of users sent. A user skipped by AddOrModifyUser is
            // never acknowledged, so the report then shows a mismatch.
            downloadCmd.Parameters.Add("NumExpected", usersToAdd.Count);
            downloadCmd.IPAddress = Address;
            this.QueueCommand(downloadCmd);

            foreach (var user in usersToAdd)
            {
                // _usersInLock holds no duplicates, so removing the first match is enough to take
                // a user out of the delete list.
                tempUsers.Remove(user.UserID);

                downloadCmd = new ISCommand(ControllerID, 0);
                downloadCmd.CommandType = ISCommandType.CardholderModify;
                downloadCmd.Parameters.Add("User", user);
                downloadCmd.IPAddress = Address;
                this.QueueCommand(downloadCmd);
            }

            foreach (var userToRemove in tempUsers)
            {
                downloadCmd = new ISCommand(ControllerID, 0);
                downloadCmd.CommandType = ISCommandType.CardholderDelete;
                downloadCmd.Parameters.Add("UserToRemove", userToRemove);
                downloadCmd.IPAddress = Address;
                this.QueueCommand(downloadCmd);
            }

            // Uploads the panel's users again after the changes, so _usersInLock matches the panel
            // for the next full download.
            downloadCmd = new ISCommand(ControllerID, 0);
            downloadCmd.CommandType = ISCommandType.DataUpload;
            downloadCmd.Parameters.Add("DataRequestType", "GetUser");
            downloadCmd.IPAddress = Address;
            this.QueueCommand(downloadCmd);

            downloadCmd = new ISCommand(ControllerID, 0);
            downloadCmd.CommandType = ISCommandType.DataUpload;
            downloadCmd.Parameters.Add("DataRequestType", "Download:Personnel");
            downloadCmd.Parameters.Add("Users", usersToAdd.Count + 1);
            downloadCmd.Parameters.Add("CheckTotal", true);
            downloadCmd.IPAddress = Address;
            this.QueueCommand(downloadCmd);
        }

        /// <summary>
        /// Makes the panel's groups match acl. Example: the panel has Access_Level_1 and
        /// Access_Level_2, and the input holds levels 1 and 3, both with keys. The method queues a
        /// change for 1, an add for 3 and a delete for Access_Level_2, and sets the expected count
        /// to 2.
        /// </summary>
        private void BulkAddOrModifyAccessLevel(List<KeySystemAccessLevel> acl)
        {
            try
            {
                var aclTemp = new List<string>(_accessLevelsInLock);
                ISCommand sendCmd = new ISCommand(ControllerID, 0);

                // Removal runs over an array copy, because removing from a List while iterating
                // over it throws. Levels with no keys are taken out of the caller's own list.
                var forRemove = acl.ToArray();
                for (int i = 0; i < forRemove.Length; i++)
                {
                    if (forRemove[i].KeyList.Count == 0)
                        acl.Remove(forRemove[i]);

                }

                sendCmd.CommandType = ISCommandType.DataUpload;
                sendCmd.Parameters.Add("DataRequestType", "ResetDownload");
                // The expected count is set after filtering, so only levels actually sent are
                // counted. Deletes do not increment the counter.
                sendCmd.Parameters.Add("NumExpected", acl.Count);
                sendCmd.IPAddress = Address;
                this.QueueCommand(sendCmd);

                foreach (var a in acl)
                {
                    sendCmd = new ISCommand(ControllerID, 0);
                    sendCmd.CommandType = ISCommandType.AccessGroupModify;
                    sendCmd.Parameters.Add("acl", a);
                    // Panel groups are matched by the same 'Access_Level_N' name that
                    // AddOrModifyAccessLevel writes.
                    if (_accessLevelsInLock.Any(t => t == "Access_Level_" + a.AccessLevel.ToString()))
                    {
                        aclTemp.Remove("Access_Level_" + a.AccessLevel.ToString());
                        sendCmd.Parameters.Add("IsAdd", false);
                    }
                    else
                        sendCmd.Parameters.Add("IsAdd", true);

                    this.QueueCommand(sendCmd);
                }

                // Whatever is left is on the panel but not in the input, so it is deleted.
                foreach (var temp in aclTemp)
                {
                    sendCmd = new ISCommand(ControllerID, 0);
                    sendCmd.CommandType = ISCommandType.AccessGroupDelete;
                    sendCmd.Parameters.Add("ACLToRemove", temp);
                    this.QueueCommand(sendCmd);
                }

                sendCmd = new ISCommand(ControllerID, 0);
                sendCmd.CommandType = ISCommandType.DataUpload;
                sendCmd.Parameters.Add("DataRequestType", "Download:AccessLevel");
                sendCmd.Parameters.Add("CheckTotal", true);
                sendCmd.IPAddress = Address;
                this.QueueCommand(sendCmd);
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Queues a reset with the key count, one UnitModify per key, whose acknowledgements
        /// increment _numDownloaded, and a report that raises SE060 on a full match or SE061
        /// otherwise.
        /// </summary>
        private void DownloadHardwareConfiguration(List<KeySystemKey> keysToUpdate)
        {
            try
            {
                ISCommand sendCmd = new ISCommand(ControllerID, 0);
                sendCmd.CommandType = ISCommandType.DataUpload;
                sendCmd.Parameters.Add("DataRequestType", "ResetDownload");
                sendCmd.Parameters.Add("NumExpected", keysToUpdate.Count);
                sendCmd.IPAddress = Address;
                this.QueueCommand(sendCmd);

                foreach (var key in keysToUpdate)
                {
                    sendCmd = new ISCommand(ControllerID, 0);
                    sendCmd.CommandType = ISCommandType.UnitModify;
                    sendCmd.Parameters.Add("keyToUpdate", key);
                    this.QueueCommand(sendCmd);
                }

                sendCmd = new ISCommand(ControllerID, 0);
                sendCmd.CommandType = ISCommandType.DataUpload;
                sendCmd.Parameters.Add("DataRequestType", "Download:Hardware");
                sendCmd.IPAddress = Address;
                this.QueueCommand(sendCmd);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Queues the requests that fetch events cached on the panel. The start ID comes from the
        /// INI file, or from the panel when the file has none, and the end ID always comes from the
        /// panel. The EventDownload is queued last so both IDs are known when GetCachedEvents
        /// builds the range at dequeue time.
        /// </summary>
        private void RetrieveEvents()
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO,
                            "Controller : " + ControllerID.ToString() + " Attempting to read last event ID for : " + PanelID);

            // Read by PanelID, so ParsePanelEvent must set PanelID before calling this.
            var lastEventId = _iniFile.IniReadValue("LastEventID", PanelID);

            ISCommand sendCmd = null;

            Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO,
                            "Controller : " + ControllerID.ToString() + " Last Event ID for Panel : " + lastEventId);

            // A value that is not a number throws here. The EndEventID and EventDownload commands
            // are then not queued, and ParsePanelEvent logs the exception.
            if (!string.IsNullOrEmpty(lastEventId))
                LastReceivedEventID = uint.Parse(lastEventId);
            else
            {
                // With no saved ID, the range starts at the panel's earliest stored event, which
                // the StartEventID reply fills in.
                LastReceivedEventID = 0;

                sendCmd = new ISCommand(ControllerID, 0);
                sendCmd.CommandType = ISCommandType.DataUpload;
                sendCmd.Parameters.Add("DataRequestType", "StartEventID");
                sendCmd.IPAddress = Address;
                this.QueueCommand(sendCmd);
            }

            sendCmd = new ISCommand(ControllerID, 0);
            sendCmd.CommandType = ISCommandType.DataUpload;
            sendCmd.Parameters.Add("DataRequestType", "EndEventID");
            sendCmd.IPAddress = Address;
            this.QueueCommand(sendCmd);

            sendCmd = new ISCommand(ControllerID, 0);
            sendCmd.CommandType = ISCommandType.EventDownload;
            sendCmd.IPAddress = Address;
            this.QueueCommand(sendCmd);
        }

        private string GetStartEventID()
        {
            StringBuilder command = new StringBuilder("<panel type=get name=earliesteventid></panel>");

            return command.ToString();
        }

        private string GetEndEventID()
        {
            StringBuilder command = new StringBuilder("<panel type=get name=nexteventid></panel>");

            return command.ToString();
        }

        /// <summary>
        /// For example, LastReceivedEventID 100 and LatestEventID 250 give '&lt;upload type=event
        /// start=100 end=250&gt;&lt;/upload&gt;'.
        /// </summary>
        private string GetCachedEvents()
        {
            StringBuilder command = new StringBuilder("<upload type=event start=" + LastReceivedEventID.ToString() +
                                                            " end=" + LatestEventID.ToString() + "></upload>");

            return command.ToString();
        }

        private string OpenDoor()
        {
            StringBuilder command = new StringBuilder("<opendoor door=1></opendoor>");

            return command.ToString();
        }

        /// <summary>
        /// Asks for all users. The replies carry 'userid' attributes, which ParseCommandReply
        /// collects, and one reply carries a 'count'.
        /// </summary>
        private string GetUser()
        {
            StringBuilder command = new StringBuilder("<upload type=user control=all></upload>");
            return command.ToString();
        }

        /// <summary>
        /// Returns null for an empty ID, so ProcessQueues sends nothing and releases the queue.
        /// Example: ID 12, facility 5, card 100, level 2, active, not yet on the panel gives
        /// '&lt;user type=add userid=12 priv=0001 sc=5 extid=100 group=Access_Level_2
        /// activate=1&gt;First Last&lt;/user&gt;'.
        /// </summary>
        private string AddOrModifyUser(KeySystemUser user)
        {
            if (string.IsNullOrEmpty(user.UserID))
                return null;

            StringBuilder command = new StringBuilder();

            // Add or change depends on _usersInLock as it stands when this command is dequeued,
            // that is, on the most recent user upload.
            var isModify = _usersInLock.Any(t => t == user.UserID);

            command.Append(isModify ? "<user type=change " : "<user type=add ");
            command.Append("userid=" + user.UserID);
            command.Append(" priv=0001");

            // Values of zero or below are left out of the command entirely.
            if (user.FacilityCode > 0)
                command.Append(" sc=" + user.FacilityCode.ToString());

            if (user.CardNumber > 0)
                command.Append(" extid=" + user.CardNumber.ToString());

            // The PIN is sent in plain text, which is why every log line passes through MaskPins.
            if (user.PIN > 0)
                command.Append(" pin=" + user.PIN.ToString());

            // A positive level assigns the named group. Otherwise the user gets an override with
            // the keys listed directly.
            if (user.AccessLevel > 0)
            {
                command.Append(" group=Access_Level_" + user.AccessLevel.ToString());
            }
            else
            {
                command.Append(" tzlist=override");
                command.Append(" keylist=" + String.Join(",", user.KeyList));
            }

            command.Append(user.IsActive ? " activate=1" : " activate=0");

            // The user's display name goes between the tags, joined by a single space.
            command.Append(">" + user.FirstName + " " + user.LastName + "</user>");

            return command.ToString();
        }

        /// <summary>
        /// Builds one group command. Each day with a non-zero stop time adds a segment
        /// 'sN-HH-MM-eN-HH-MM', where N runs from 1 (Monday) to 7 (Sunday) and times are HHMM
        /// integers.
        /// </summary>
        private string AddOrModifyAccessLevel(KeySystemAccessLevel acl, bool isAdd)
        {
            StringBuilder command = new StringBuilder("<group type=");
            command.Append(isAdd ? "add " : "change ");
            command.Append(" priv=0001 ");

            StringBuilder tmsb = new StringBuilder();

            // Example: MondayStart 830 and MondayStop 1730 give 's1-08-30-e1-17-30', since
            // 830/100=8 and 830%100=30. A day whose stop time is 0 is left out even if its start
            // time is set.
            if (acl.MondayStop != 0)
                tmsb.Append(String.Format("s1-{0}-{1}-e1-{2}-{3}",
                                            (acl.MondayStart / 100).ToString("D2"),
                                            (acl.MondayStart % 100).ToString("D2"),
                                            (acl.MondayStop / 100).ToString("D2"),
                                            (acl.MondayStop % 100).ToString("D2")
                                           ));

            if (acl.TuesdayStop != 0)
            {
                // Segments are joined with '-', so Monday and Tuesday give
                // 's1-...-e1-...-s2-...-e2-...'.
                if (!string.IsNullOrEmpty(tmsb.ToString()))
                    tmsb.Append("-");

                tmsb.Append(String.Format("s2-{0}-{1}-e2-{2}-{3}",
                                            (acl.TuesdayStart / 100).ToString("D2"),
                                            (acl.TuesdayStart % 100).ToString("D2"),
                                            (acl.TuesdayStop / 100).ToString("D2"),
                                            (acl.TuesdayStop % 100).ToString("D2")
                                           ));
            }

            if (acl.WedensdayStop != 0)
            {
                if (!string.IsNullOrEmpty(tmsb.ToString()))
                    tmsb.Append("-");

                tmsb.Append(String.Format("s3-{0}-{1}-e3-{2}-{3}",
                                            (acl.WedensdayStart / 100).ToString("D2"),
                                            (acl.WedensdayStart % 100).ToString("D2"),
                                            (acl.WedensdayStop / 100).ToString("D2"),
                                            (acl.WedensdayStop % 100).ToString("D2")
                                           ));
            }

            if (acl.ThursdayStop != 0)
            {
                if (!string.IsNullOrEmpty(tmsb.ToString()))
                    tmsb.Append("-");

                tmsb.Append(String.Format("s4-{0}-{1}-e4-{2}-{3}",
                                            (acl.ThursdayStart / 100).ToString("D2"),
                                            (acl.ThursdayStart % 100).ToString("D2"),
                                            (acl.ThursdayStop / 100).ToString("D2"),
                                            (acl.ThursdayStop % 100).ToString("D2")
                                           ));
            }

            if (acl.FridayStop != 0)
            {
                if (!string.IsNullOrEmpty(tmsb.ToString()))
                    tmsb.Append("-");

                tmsb.Append(String.Format("s5-{0}-{1}-e5-{2}-{3}",
                                            (acl.FridayStart / 100).ToString("D2"),
                                            (acl.FridayStart % 100).ToString("D2"),
                                            (acl.FridayStop / 100).ToString("D2"),
                                            (acl.FridayStop % 100).ToString("D2")
                                           ));
            }

            if (acl.SaturdayStop != 0)
            {
                if (!string.IsNullOrEmpty(tmsb.ToString()))
                    tmsb.Append("-");

                tmsb.Append(String.Format("s6-{0}-{1}-e6-{2}-{3}",
                                            (acl.SaturdayStart / 100).ToString("D2"),
                                            (acl.SaturdayStart % 100).ToString("D2"),
                                            (acl.SaturdayStop / 100).ToString("D2"),
                                            (acl.SaturdayStop % 100).ToString("D2")
                                           ));
            }

            if (acl.SundayStop != 0)
            {
                if (!string.IsNullOrEmpty(tmsb.ToString()))
                    tmsb.Append("-");

                tmsb.Append(String.Format("s7-{0}-{1}-e7-{2}-{3}",
                                            (acl.SundayStart / 100).ToString("D2"),
                                            (acl.SundayStart % 100).ToString("D2"),
                                            (acl.SundayStop / 100).ToString("D2"),
                                            (acl.SundayStop % 100).ToString("D2")
                                           ));
            }

            // When no day has a stop time, tzlist is left out and only the key list is sent.
            if (!string.IsNullOrEmpty(tmsb.ToString()))
                command.Append("tzlist=" + tmsb.ToString() + " ");

            command.Append("keylist=" + String.Join(",", acl.KeyList));

            // The group name written here is the one BulkAddOrModifyAccessLevel compares against
            // _accessLevelsInLock.
            command.Append(">Access_Level_" + acl.AccessLevel.ToString() + "</group>");

            return command.ToString();
        }

        private string RemoveUser(string userID)
        {
            var command = string.Format("<user type=delete userid={0}></user>", userID);

            return command;
        }

        private string RemoveAccessLevel(string aclName)
        {
            // aclName is used exactly as the panel reported it, for example 'Access_Level_2'.
            var command = string.Format("<group type=delete>" + aclName + "</group>");

            return command;
        }

        private string GetKeyStatus()
        {
            // The panel replies once per key position. ParseCommandReply counts the replies that
            // carry 'pos' and raises SE099 for each.
            StringBuilder command = new StringBuilder("<keyaudit type=all></keyaudit>");

            return command.ToString();
        }

        private string GetAccessLevels()
        {
            StringBuilder command = new StringBuilder("<upload type=group control=all></upload>");

            return command.ToString();
        }

        private string UpdateKeyProperties(KeySystemKey key)
        {
            // Sets one key position's timeout. Each acknowledgement increments _numDownloaded for
            // the hardware report.
            var command = string.Format("<key keylist={0} timeout={1}></key>", key.KeyNumber, key.MaxTimeout);

            return command;
        }

        private string UnlockAsset(ushort assetNumber)
        {
            // The reply's 'pos' is echoed in the OO006 event that ParseCommandReply raises on
            // acknowledgement.
            StringBuilder command = new StringBuilder("<lightkey type=on pos=" + assetNumber + "></lightkey>");

            return command.ToString();
        }

        private string PanelPing()
        {
            StringBuilder command = new StringBuilder("<panelping></panelping>");

            return command.ToString();
        }

        #region Socket Events
        private void SocketConnected(object sender)
        {
            // The controller does not go online here. That waits for the panel's 'connected'
            // event.
            ISSocket sock = (ISSocket)sender;
        }

        private void SocketDisconnected(object sender)
        {
            // Only the first disconnect time is kept. ControllerOnlineMessage resets it to
            // MinValue, and the Online flag is not changed here.
            ISSocket sock = (ISSocket)sender;

            if (ControllerOfflineTime == DateTime.MinValue)
                ControllerOfflineTime = DateTime.Now;
        }

        /// <summary>
        /// Takes complete lines from the front of the receive buffer, converts each to XML and
        /// hands it to ParseEvent. Processed bytes are removed from the buffer, and unfinished text
        /// stays for the next event.
        /// </summary>
        private void DataReceived(object sender)
        {
            ISSocket sock = (ISSocket)sender;
            try
            {
                // The flag on the socket stops a second handler from parsing the same buffer while
                // one is already working on it.
                if (!sock.ProcessingData)
                {
                    sock.ProcessingData = true;

                    // Works on a copy, and the real buffer is trimmed line by line below.
                    byte[] dataBytes = sock.ReceivedDataBuffer.ToArray();
                    string strMsg = Encoding.ASCII.GetString(dataBytes);

                    string[] stringSeparators = new string[] { "\n" };
                    string[] strMsgArray = strMsg.Split(stringSeparators, StringSplitOptions.RemoveEmptyEntries);

                    int bufferConsumed = 0;
                    foreach (var str in strMsgArray)
                    {
                        // Stops at the first line that is not a whole tag, usually a partial line
                        // still arriving. It and all later lines stay in the buffer.
                        if (str.StartsWith("<") && str.EndsWith(">"))
                        {
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, "Attempting to parse Receivied Data: " + MaskPins(str));

                            var convertedData = ConvertToXML(str);

                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, MaskPins(str) + "has been converted to xml: " + MaskPins(convertedData));

                            try
                            {
                                // Wrapping in <root> lets ParseEvent loop over the top-level
                                // elements with Elements().
                                var xml = XDocument.Parse("<root>" + convertedData + "</root>");
                                ParseEvent(xml.Root);
                            }
                            finally
                            {
                                // Runs in finally so a line that fails to parse is dropped rather
                                // than retried on every later event. The +1 also removes the '\n',
                                // and ASCII has one byte per character, so the lengths match.
                                sock.RemoveFromBuffer(0, (str.Length + 1));
                            }
                        }
                        else
                        {
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }
            finally
            {
                sock.ProcessingData = false;
            }
        }

        /// <summary>
        /// Quotes bare attribute values so XDocument can parse the panel's text. Example:
        /// '&lt;cmdreply status=ack pos=3&gt;' splits into '&lt;cmdreply', 'status=ack' and
        /// 'pos=3&gt;', which become 'status="ack"' and 'pos="3"&gt;'. Tokens that are already
        /// quoted pass through unchanged, and the result ends with a space.
        /// </summary>
        private string ConvertToXML(string data)
        {
            String[] strArray = data.Split(' ');

            StringBuilder sb = new StringBuilder();

            // convert the k=v params to a=b
            foreach (String str in strArray)
            {
                string newStr = (str.Contains("=") && !str.Contains("=\"")) ? str.Replace("=", "=\"") : str;

                int paramEnd = str.IndexOf(">");

                // A token holding a '>' gets its closing quote before that '>', so
                // 'time=10:00:00>removed' becomes 'time="10:00:00">removed'.
                if (str.Contains("=") && !str.Contains("=\""))
                {
                    if (str.Contains(">"))
                    {
                        // The quote is inserted at the index found in the original token, before
                        // '=' is widened, so it lands right before the '>'.
                        newStr = str.Insert(paramEnd, "\"").Replace("=", "=\"");
                    }
                    else
                    {
                        newStr = str.Replace("=", "=\"");
                        newStr = newStr + "\"";
                    }
                }
                // Every token is rejoined with one space, so runs of spaces in the input shrink to
                // one.
                sb.Append(newStr + " ");
            }

            return sb.ToString();
        }
        #endregion
        #endregion

        #region EventHandling
        /// <summary>
        /// Routes each element by name to its parser. Nested cmdreply children are parsed
        /// recursively, and every 'eventid' updates the stored event position. When a command reply
        /// completes the awaited command, ProcessingQueue is cleared here, which lets
        /// NeedsProcessQueue allow the next send.
        /// </summary>
        private bool ParseEvent(XElement eventToParse)
        {
            bool commandReply = false;

            try
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Extreme, string.Format("{0} - Controller {1} - Receivied Data: {2}",
                                                                                        DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, MaskPins(eventToParse.ToString())));
                foreach (XElement ev in eventToParse.Elements())
                {
                    switch (ev.Name.ToString())
                    {
                        case "keyevent":
                            ParseKeyEvent(ev);
                            break;
                        case "doorevent":
                            ParseDoorEvent(ev);
                            break;
                        case "panelevent":
                            ParsePanelEvent(ev);
                            break;
                        case "alarmevent":
                            ParseAlarmEvent(ev);
                            break;
                        case "userevent":
                            ParseUserEvent(ev);
                            break;
                        case "enrollevent":
                            ParseEnrollEvent(ev);
                            break;
                        case "promptevent":
                            ParsePromptEvent(ev);
                            break;
                        case "cardevent":
                            ParseCardEvent(ev);
                            break;
                        case "cmdreply":
                            // Only ParseCommandReply decides whether this reply ends the awaited
                            // command. Partial replies, such as one key in an audit, leave the
                            // queue waiting.
                            if (ParseCommandReply(ev))
                                commandReply = true;
                            // Events nested inside a reply, such as uploaded events, are handled
                            // like top-level ones.
                            if (ev.HasElements)
                                ParseEvent(ev);
                            break;
                    }

                    // update the latest event ID
                    if (ev.Attribute("eventid") != null)
                    {
                        UpdateEventID(ev.Attribute("eventid").Value);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.CRITICAL, "ParseEvent Error : " + MaskPins(eventToParse?.ToString()));
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }

            // reset ProcessingQueue to false if command is a reply
            if (commandReply)
                ProcessingQueue = false;

            // Always returns true. The callers shown here ignore the value.
            return true;
        }

        /// <summary>
        /// Maps the element text 'removed', 'returned', 'violation' and 'broken' to RO062, RO061,
        /// RO063 and RO065, each carrying the user and key position. Other texts raise nothing.
        /// </summary>
        private void ParseKeyEvent(XElement eventToParse) // when keys are removed or returned
        {
            try
            {
                var pos = eventToParse.Attribute("pos").Value;
                // Replace removes every 't' in the value, not only a leading one, so 't123'
                // becomes '123'.
                var userID = eventToParse.Attribute("userid").Value.Replace("t", "");
                var date = eventToParse.Attribute("date").Value;
                var time = eventToParse.Attribute("time").Value;

                // DateTime.Parse uses the current culture, so the panel's date format must be one
                // that culture accepts, or the exception is logged and no event is raised.
                var eventDateTime = DateTime.Parse(date + " " + time);
                var eventAsset = string.Empty;

                ISMessage message = new ISMessage();
                message.ControllerID = ControllerID;
                message.CommandType = ISCommandType.ControllerDownload;
                message.IPAddress = Address;
                message.PointType = ISPoint.Controller;

                // Value is the element's text content, for example 'removed' in '<keyevent
                // ...>removed</keyevent>'.
                switch (eventToParse.Value)
                {
                    case "removed":
                        eventAsset = string.Format("RO062|{0}|{1}|{2}|{3}|{4}|",
                                                    eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"),
                                                    ControllerID, Address, userID, pos);
                        break;
                    case "returned":
                        eventAsset = string.Format("RO061|{0}|{1}|{2}|{3}|{4}|",
                                                    eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"),
                                                    ControllerID, Address, userID, pos);
                        break;
                    case "violation":
                        eventAsset = string.Format("RO063|{0}|{1}|{2}|{3}|{4}|",
                                                    eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"),
                                                    ControllerID, Address, userID, pos);
                        break;
                    case "broken":
                        eventAsset = string.Format("RO065|{0}|{1}|{2}|{3}|{4}|",
                                                    eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"),
                                                    ControllerID, Address, userID, pos);
                        break;
                }

                if (!String.IsNullOrEmpty(eventAsset))
                {
                    message.results.Add(Guid.NewGuid().ToString(), eventAsset);

                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, eventAsset);
                    OnEventAvailable(new ISMessageArgs() { message = message });
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }
        }

        /// <summary>
        /// Maps door texts to IO012 (opened), IO011 (closed) and OO003 (lock). 'unlock' adds both
        /// RO001 and OO004 to one message. The 'userid' attribute is required for every text, so a
        /// door event without it raises nothing.
        /// </summary>
        private void ParseDoorEvent(XElement eventToParse) // when the door opens or closes
        {
            try
            {
                var eventDoor = string.Empty;
                var date = eventToParse.Attribute("date").Value;
                var time = eventToParse.Attribute("time").Value;
                var eventDateTime = DateTime.Parse(date + " " + time);

                ISMessage message = new ISMessage();
                message.ControllerID = ControllerID;
                message.CommandType = ISCommandType.ControllerDownload;
                message.IPAddress = Address;
                message.PointType = ISPoint.Controller;

                var userID = eventToParse.Attribute("userid").Value.Replace("t", "");

                switch (eventToParse.Value)
                {
                    case "opened":
                        eventDoor = string.Format("IO012|{0}|{1}|{2}||{3}|",
                                                    eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"),
                                                    ControllerID, Address, userID);

                        message.results.Add(Guid.NewGuid().ToString(), eventDoor);
                        break;
                    case "closed":
                        eventDoor = string.Format("IO011|{0}|{1}|{2}||{3}|",
                                                    eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"),
                                                    ControllerID, Address, userID);

                        message.results.Add(Guid.NewGuid().ToString(), eventDoor);
                        break;
                    case "lock":
                        eventDoor = string.Format("OO003|{0}|{1}|{2}||{3}|",
                                                    eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"),
                                                    ControllerID, Address, userID);

                        message.results.Add(Guid.NewGuid().ToString(), eventDoor);
                        break;
                    case "unlock":
                        eventDoor = string.Format("RO001|{0}|{1}|{2}||{3}|",
                                                    eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"),
                                                    ControllerID, Address, userID);

                        message.results.Add(Guid.NewGuid().ToString(), eventDoor);

                        eventDoor = string.Format("OO004|{0}|{1}|{2}||{3}|",
                                                    eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"),
                                                    ControllerID, Address, userID);

                        message.results.Add(Guid.NewGuid().ToString(), eventDoor);
                        break;
                }

                // Unknown texts add no results, so nothing is raised for them.
                if (message.results.Count > 0)
                {
                    OnEventAvailable(new ISMessageArgs() { message = message });
                }

            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }
        }

        /// <summary>
        /// 'hello' only refreshes the heartbeat time. 'connected' records the panel's ID, event ID,
        /// key count and firmware, and brings the controller online if it is not already. The other
        /// listed texts are accepted and ignored.
        /// </summary>
        private void ParsePanelEvent(XElement eventToParse) // when the connection is made, check initial connection stuff/prime things
        {
            try
            {
                switch (eventToParse.Value)
                {
                    case "hello":
                        var date = eventToParse.Attribute("date").Value;
                        var time = eventToParse.Attribute("time").Value;
                        var eventTime = DateTime.Parse(date + " " + time);

                        LastHeartbeat = DateTime.Now;

                        break;
                    case "connected":
                        uint nextEventID;
                        // A value that does not parse leaves nextEventID at 0 instead of throwing.
                        uint.TryParse(eventToParse.Attribute("eventid").Value, out nextEventID);

                        PanelID = eventToParse.Attribute("panelid").Value;
                        NextEventID = nextEventID;
                        NumKeys = Int32.Parse(eventToParse.Attribute("assets").Value);
                        FirmwareVersion = eventToParse.Attribute("version").Value;

                        // Only the move to online runs these, in this order.
                        // ControllerOnlineMessage needs NumKeys and FirmwareVersion, and
                        // RetrieveEvents needs PanelID, all set just above.
                        if (!Online)
                        {
                            ControllerOnlineMessage();
                            GenerateControllerInfoMessage();
                            RetrieveEvents();
                        }

                        break;
                    case "disconnected":
                        break;
                    case "boot":
                        break;
                    case "simulation":
                        break;
                    case "meter":
                        break;

                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }
        }

        /// <summary>
        /// Converts alarm elements to events. The element text names the source and the 'type'
        /// attribute says whether the alarm is set or cleared. Sources with an empty case are read
        /// and ignored.
        /// </summary>
        private void ParseAlarmEvent(XElement eventToParse) // when alarms are set/cleared
        {
            try
            {
                var eventAlarm = string.Empty;
                var date = eventToParse.Attribute("date").Value;
                var time = eventToParse.Attribute("time").Value;
                

                var eventDateTime = DateTime.Parse(date + " " + time);

                ISMessage message = new ISMessage();
                message.ControllerID = ControllerID;
                message.CommandType = ISCommandType.ControllerDownload;
                message.IPAddress = Address;
                message.PointType = ISPoint.Controller;

                // 'type' is required, while 'condition' is optional and defaults to empty.
                var alarmType = eventToParse.Attribute("type").Value;
                var alarmCondition = string.Empty;

                if (eventToParse.Attribute("condition") != null)
                    alarmCondition = eventToParse.Attribute("condition").Value;

                switch (eventToParse.Value)
                {
                    case "door":
                    // Door and box alarms raise IO008 for a timer set and IO009 for a tamper set.
                    // Clears raise nothing.
                    case "box":
                        if (!String.IsNullOrEmpty(alarmCondition) && alarmCondition.Equals("timer") && alarmType.Equals("set"))
                            eventAlarm = string.Format("IO008|{0}|{1}|{2}|||", eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address);
                        if (!String.IsNullOrEmpty(alarmCondition) && alarmCondition.Equals("tamper") && alarmType.Equals("set"))
                            eventAlarm = string.Format("IO009|{0}|{1}|{2}|||", eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address);

                        if (eventAlarm != string.Empty)
                            message.results.Add(Guid.NewGuid().ToString(), eventAlarm);

                        break;
                    case "keypad":
                        break;
                    case "power":
                        // A set replaces any pending power-fail with a new one. A clear within
                        // five minutes cancels the pending one silently. A clear with nothing
                        // pending raises PO020 at once.
                        lock (_acPowerLock)
                        {
                            if (alarmType.Equals("set"))
                            {
                                _acPowerFail = new ISMessage();
                                _acPowerFail.ControllerID = ControllerID;
                                _acPowerFail.CommandType = ISCommandType.ControllerDownload;
                                _acPowerFail.IPAddress = Address;
                                _acPowerFail.PointType = ISPoint.Controller;
                                _acPowerFail.results.Add(Guid.NewGuid().ToString(), string.Format("PO021|{0}|{1}|{2}|||", eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address));
                                _acPowerFailDateTime = eventDateTime;
                            }
                            else if (alarmType.Equals("clear"))
                            {
                                if(_acPowerFail != null)
                                {
                                    _acPowerFail = null;
                                    _acPowerFailDateTime = DateTime.MinValue;
                                }
                                else
                                    eventAlarm = string.Format("PO020|{0}|{1}|{2}|||", eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address);
                            }

                            if (eventAlarm != string.Empty)
                                message.results.Add(Guid.NewGuid().ToString(), eventAlarm);
                        }

                        break;
                    case "asset":
                        break;
                    case "eventlog":
                        break;
                    case "adminlog":
                        break;
                    case "duress":
                        break;
                    case "battery":
                        // A battery set raises DO499, and a clear raises nothing.
                        if (alarmType.Equals("set"))
                            eventAlarm = string.Format("DO499|{0}|{1}|{2}|||", eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address);
                        else if (alarmType.Equals("clear"))
                            eventAlarm = string.Empty;

                        if (eventAlarm != string.Empty)
                            message.results.Add(Guid.NewGuid().ToString(), eventAlarm);

                        break;
                    case "sysmaint":
                        break;

                }
                if (message.results.Count > 0)
                    OnEventAvailable(new ISMessageArgs() { message = message });
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }
        }

        /// <summary>
        /// Only failed panel logins are reported, with the reason attribute mapped to RO005, RO003,
        /// RO026 or RO009. Reasons '1' and '14' share RO040, and other reasons raise nothing.
        /// </summary>
        private void ParseUserEvent(XElement eventToParse) // when users are added/deleted, etc
        {
            try
            {
                var eventUser = string.Empty;
                var date = eventToParse.Attribute("date").Value;
                var time = eventToParse.Attribute("time").Value;
                var eventDateTime = DateTime.Parse(date + " " + time);

                ISMessage message = new ISMessage();
                message.ControllerID = ControllerID;
                message.CommandType = ISCommandType.ControllerDownload;
                message.IPAddress = Address;
                message.PointType = ISPoint.Controller;

                // These attributes are optional and default to empty, so missing card or PIN
                // values leave empty fields in the event string.
                var type = eventToParse.Attribute("type") != null ? eventToParse.Attribute("type").Value : string.Empty;
                var status = eventToParse.Attribute("status") != null ? eventToParse.Attribute("status").Value : string.Empty;
                var extid = eventToParse.Attribute("extid") != null ? eventToParse.Attribute("extid").Value : string.Empty;
                var pin = eventToParse.Attribute("pin") != null ? eventToParse.Attribute("pin").Value : string.Empty;

                switch (type)
                {
                    case "panellogin":
                        if(status.Equals("fail"))
                        {
                            // 'reason' is required on failed logins. Without it, the exception is
                            // logged and nothing is raised.
                            switch (eventToParse.Attribute("reason").Value)
                            {
                                case "4":
                                    eventUser = string.Format("RO005|{0}|{1}|{2}||{3}|{4}", eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address, extid, pin);
                                    message.results.Add(Guid.NewGuid().ToString(), eventUser);
                                    break;
                                case "7":
                                    eventUser = string.Format("RO003|{0}|{1}|{2}||{3}|{4}", eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address, extid, pin);
                                    message.results.Add(Guid.NewGuid().ToString(), eventUser);
                                    break;
                                case "8":
                                    eventUser = string.Format("RO026|{0}|{1}|{2}||{3}|{4}", eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address, extid, pin);
                                    message.results.Add(Guid.NewGuid().ToString(), eventUser);
                                    break;
                                case "11":
                                    eventUser = string.Format("RO009|{0}|{1}|{2}||{3}|{4}", eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address, extid, pin);
                                    message.results.Add(Guid.NewGuid().ToString(), eventUser);
                                    break;
                                case "1":
                                case "14":
                                    eventUser = string.Format("RO040|{0}|{1}|{2}||{3}|{4}", eventDateTime.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address, extid, pin);
                                    message.results.Add(Guid.NewGuid().ToString(), eventUser);
                                    break;
                                default:
                                    break;
                            }
                        }
                        break;
                    default:
                        break;
                }

                if (message.results.Count > 0)
                    OnEventAvailable(new ISMessageArgs() { message = message });
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }
        }

        private void ParseEnrollEvent(XElement eventToParse)
        {
        }

        private void ParsePromptEvent(XElement eventToParse)
        {
        }

        private void ParseCardEvent(XElement eventToParse)
        {
        }

        /// <summary>
        /// Reads a cmdreply according to the type of LastSentCommand and returns true when that
        /// command is finished. It also collects user IDs and group names from any reply and raises
        /// SE099 key-status events for replies that carry 'pos'.
        /// </summary>
        private bool ParseCommandReply(XElement eventToParse)
        {
            ISMessage message = new ISMessage();

            message.ControllerID = ControllerID;
            message.CommandType = ISCommandType.ControllerDownload;
            message.IPAddress = Address;
            message.PointType = ISPoint.Controller;

            Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, "Parsing Command Reply - " + MaskPins(eventToParse.ToString()));
            bool commandReply = false;

            ISCommandType lastCommandSent;

            // With nothing sent, Disable stands in for the type so that no case matches and only
            // the shared attribute handling below runs.
            if (LastSentCommand == null)
                lastCommandSent = ISCommandType.Disable;
            else
                lastCommandSent = LastSentCommand.CommandType;

            try
            {
                switch (lastCommandSent)
                {
                    case ISCommandType.OutputControl:
                        // A missing 'pos' gives asset 0, while 'status' is required. The command
                        // counts as answered whether or not the panel acknowledged it.
                        var assetNumberString = eventToParse.Attribute("pos") == null ? 0 : int.Parse(eventToParse.Attribute("pos").Value);
                        var isAck = eventToParse.Attribute("status").Value;
                        if (isAck == "ack")
                            message.results.Add(Guid.NewGuid().ToString(), String.Format("OO006|{0}|{1}|{2}||{3}|", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, Address, assetNumberString));
                        commandReply = true;
                        break;
                    case ISCommandType.EventDownload:
                    case ISCommandType.AccessGroupDelete:
                    case ISCommandType.DateTimeSet:
                    case ISCommandType.DateTimeGet:
                        commandReply = true;
                        break;
                    // Uploads can take many replies. This case returns true only when the reply
                    // count reaches the expected count, for example after 3 user replies when the
                    // panel reported count=3.
                    case ISCommandType.DataUpload:
                        var xValue = (string)LastSentCommand.Parameters["DataRequestType"];
                        // The ID is taken only from a reply whose text is 'panel'. The early
                        // return skips the attribute collection and event raising below.
                        if (xValue == "StartEventID")
                        {
                            if (eventToParse.Value == "panel")
                            {
                                uint eventID = uint.Parse(eventToParse.Attribute("info").Value);
                                LastReceivedEventID = eventID;
                                return true;
                            }
                        }
                        else if (xValue == "EndEventID")
                        {
                            if (eventToParse.Value == "panel")
                            {
                                uint eventID = 0;
                                if (uint.TryParse(eventToParse.Attribute("info").Value, out eventID))
                                    LatestEventID = eventID;
                                return true;
                            }
                        }
                        else if (xValue == "KeyStatus")
                        {
                            if (eventToParse.Attribute("pos") != null)
                            {
                                _numDownloaded++;
                                if (_numDownloaded == NumKeys)
                                    commandReply = true;
                            }
                        }
                        // The reply carrying 'count' sets the target and is not itself counted.
                        // Every other upload reply moves the counter forward.
                        if ((xValue == "GetUser" || xValue == "GetAccessLevel") &&
                                eventToParse.Attribute("count") != null)
                        {
                            _numDownloadExpected = Int32.Parse(eventToParse.Attribute("count").Value);
                        }
                        else
                        {
                            _numDownloaded++;

                            if (_numDownloaded == _numDownloadExpected)
                                commandReply = true;
                        }
                        break;
                    case ISCommandType.CardholderModify:
                        // Only acknowledged users count toward the personnel report. A failure is
                        // logged with the user ID, and either way the command is finished.
                        if (eventToParse.Attribute("status").Value == "ack")
                        {
                            _numUsersDownloaded++;
                        }
                        else
                        {
                            var dataUser = (KeySystemUser)LastSentCommand.Parameters["User"];
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Extreme, string.Format("{0} - Controller {1} - Could Not add/modify user : {2}  -- Response from Panel {3}",
                                                        DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, dataUser.UserID, MaskPins(eventToParse.ToString())));
                        }
                        commandReply = true;
                        break;
                    case ISCommandType.UnitModify:
                    case ISCommandType.AccessGroupModify:
                        // Acknowledgements count toward the hardware or group report.
                        // Non-acknowledged replies still finish the command.
                        if (eventToParse.Attribute("status").Value == "ack")
                        {
                            _numDownloaded++;
                        }
                        commandReply = true;
                        break;
                    case ISCommandType.DataDownload:
                        var xCommand = (string)LastSentCommand.Parameters["DataRequestType"];
                        // Only CardData acknowledgements count toward the card-format total of 20.
                        // A 'Hello' reply just finishes the command.
                        if (xCommand.Equals("CardData"))
                        {
                            if (eventToParse.Attribute("status").Value == "ack")
                            {
                                _numDownloaded++;
                            }
                        }
                        commandReply = true;
                        break;
                    case ISCommandType.CardholderDelete:
                        if (eventToParse.Attribute("status").Value != "ack")
                        {
                            var ID = (string)LastSentCommand.Parameters["UserToRemove"];
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Extreme, string.Format("{0} - Controller {1} - Could Not add/modify user : {2} -- Response from Panel {3}",
                                                        DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") , ControllerID , ID , MaskPins(eventToParse.ToString())));
                        }
                        commandReply = true;
                        break;
                    case ISCommandType.HeartBeat:
                        // Clears the pending flag and restarts the 30-second timer, so
                        // NeedsProcessQueue queues the next heartbeat only after another quiet
                        // period.
                        HeartbeatQueued = false;
                        LastHeartbeat = DateTime.Now;
                        commandReply = true;
                        break;
                }

                // Users are recorded without duplicates, which FullDownloadUsers relies on when it
                // removes matches from its copy.
                if (eventToParse.Attribute("userid") != null && !_usersInLock.Contains(eventToParse.Attribute("userid").Value))
                    _usersInLock.Add(eventToParse.Attribute("userid").Value);

                if (eventToParse.Attribute("name") != null)
                    _accessLevelsInLock.Add(eventToParse.Attribute("name").Value);

                if (eventToParse.Attribute("somethingorother") != null)
                    _cardFormatsInKeybox.Add(eventToParse.Attribute("name").Value);

                string keyNum = null;
                string isLocked = null;
                string assetDetectedStatus = null;

                if (eventToParse.Attribute("pos") != null)
                    keyNum = eventToParse.Attribute("pos").Value;

                if (eventToParse.Attribute("lock") != null)
                    isLocked = eventToParse.Attribute("lock").Value;

                if (eventToParse.Attribute("info") != null)
                    assetDetectedStatus = eventToParse.Attribute("info").Value;

                // SE099 carries the key position and two booleans, formatted as True or False:
                // whether the asset was detected (info 'yes') and whether it is locked (lock
                // 'yes').
                if (!string.IsNullOrEmpty(keyNum))
                    message.results.Add(Guid.NewGuid().ToString(), string.Format("SE099|{0}|{1}|{2}|{3}|{4}", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, keyNum, assetDetectedStatus == "yes", isLocked == "yes"));

                if (message.results.Count > 0)
                    OnEventAvailable(new ISMessageArgs() { message = message });
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }

            return commandReply;
        }

        /// <summary>
        /// Every event ID moves LatestEventID. It is saved to the INI file under this PanelID only
        /// once LastReceivedEventID is non-zero, so the first download starts from the last ID
        /// seen.
        /// </summary>
        private void UpdateEventID(string eventID)
        {
            try
            {
                LatestEventID = uint.Parse(eventID);
                if(LastReceivedEventID != 0)
                {
                    _iniFile.IniWriteValue("LastEventID", PanelID, eventID);
                }

            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, ex);
            }
        }

        private void SendCardFormatEvent()
        {
            ISMessage message = new ISMessage();

            message.ControllerID = ControllerID;
            message.CommandType = ISCommandType.ControllerDownload;
            message.IPAddress = Address;
            message.PointType = ISPoint.Controller;

            var lastCommand = LastSentCommand;
            // LastSentCommand is the Download:CardFormat command itself, set when it was dequeued.
            // A missing CheckTotal throws here, and ProcessQueues logs it.
            var checkTotal = (bool)LastSentCommand.Parameters["CheckTotal"];
            var successfulDownload = checkTotal ? _numDownloaded == _numDownloadExpected : true;
        }

        /// <summary>
        /// Raises SE062 when the acknowledged users equal the number sent and SE063 otherwise.
        /// Example: three users queued and two acknowledged gives 2 against 3, so SE063 is raised.
        /// </summary>
        private void SendDownloadUserEvent()
        {
            ISMessage message = new ISMessage();

            message.ControllerID = ControllerID;
            message.CommandType = ISCommandType.ControllerDownload;
            message.IPAddress = Address;
            message.PointType = ISPoint.Controller;

            var lastCommand = LastSentCommand;
            var checkTotal = (bool)LastSentCommand.Parameters["CheckTotal"];
            var successfulDownload = checkTotal ? _numUsersDownloaded + 1 == _usersInLock.Count : true;

            Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, string.Format("{0} - {1} - SendDownloadUserEvent() - Number Downloaded:{2} - Number Expected: {3} ",
                                                                            DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _numUsersDownloaded, _numUsersDownloadExpected));
            if (_numUsersDownloaded == _numUsersDownloadExpected)
                message.results.Add(Guid.NewGuid().ToString(), string.Format("SE062|{0}|{1}||||", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID));
            else
                message.results.Add(Guid.NewGuid().ToString(), string.Format("SE063|{0}|{1}||||", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID));

            OnEventAvailable(new ISMessageArgs() { message = message });
        }

        /// <summary>
        /// Raises SE068 when acknowledged group changes equal the count set by the reset, and SE069
        /// otherwise. Deletes are not counted.
        /// </summary>
        private void SendDownloadAccessLevelEvent()
        {
            ISMessage message = new ISMessage();

            message.ControllerID = ControllerID;
            message.CommandType = ISCommandType.ControllerDownload;
            message.IPAddress = Address;
            message.PointType = ISPoint.Controller;

            var lastCommand = LastSentCommand;

            if (_numDownloaded == _numDownloadExpected)
                message.results.Add(Guid.NewGuid().ToString(), string.Format("SE068|{0}|{1}||||", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID));
            else
                message.results.Add(Guid.NewGuid().ToString(), string.Format("SE069|{0}|{1}||||", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID));

            OnEventAvailable(new ISMessageArgs() { message = message });
        }

        /// <summary>
        /// Raises SE060 when acknowledged key updates equal the count set by the reset, and SE061
        /// otherwise.
        /// </summary>
        private void SendDownloadHardwareEvent()
        {
            ISMessage message = new ISMessage();

            message.ControllerID = ControllerID;
            message.CommandType = ISCommandType.ControllerDownload;
            message.IPAddress = Address;
            message.PointType = ISPoint.Controller;

            var lastCommand = LastSentCommand;

            if (_numDownloaded == _numDownloadExpected)
                message.results.Add(Guid.NewGuid().ToString(), string.Format("SE060|{0}|{1}||||", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID));
            else
                message.results.Add(Guid.NewGuid().ToString(), string.Format("SE061|{0}|{1}||||", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID));

            OnEventAvailable(new ISMessageArgs() { message = message });
        }

        #endregion EventHandling

        #region Heartbeat
        /// <summary>
        /// Called by the poller before ProcessQueues. It releases a power-fail event once it is
        /// five minutes old, queues a heartbeat after 30 quiet seconds, and reports whether a pass
        /// is needed.
        /// </summary>
        public override bool NeedsProcessQueue()
        {
            try
            {
                lock (_acPowerLock)
                {
                    // Five minutes after the 'set', with no 'clear' in between, the held PO021 is
                    // raised and the slot emptied.
                    if (_acPowerFail != null && _acPowerFailDateTime.AddMinutes(5) < DateTime.Now)
                    {
                        OnEventAvailable(new ISMessageArgs() { message = _acPowerFail });
                        _acPowerFail = null;
                        _acPowerFailDateTime = DateTime.MinValue;
                    }
                }
            }
            catch
            {
                // do nothing
            }

            // controller heartbeat
            if (!HeartbeatQueued)
            {
                // HeartbeatQueued stops repeats, so at most one heartbeat is queued until it is
                // answered or abandoned.
                if (LastHeartbeat.AddSeconds(30) < DateTime.Now)
                {
                    var cmd = new ISCommand(ControllerID, 0);
                    cmd.CommandType = ISCommandType.HeartBeat;
                    cmd.IPAddress = Address;
                    this.QueueCommand(cmd);
                    HeartbeatQueued = true;
                }
            }

            // True when no pass is running and either the controller is idle with commands queued,
            // or a sent command has gone more than COMMAND_TIMEOUT seconds without a reply. For
            // example, text sent at second 0 with no reply makes this true from second 11.
            return
                !ProcessQueueCalled &&
                (!ProcessingQueue && _commandQueue.Count > 0 ||
                   ProcessingQueue && LastSentCommandDateTime.AddSeconds(COMMAND_TIMEOUT) < DateTime.Now && !string.IsNullOrEmpty(LastSentData));
        }
        #endregion
    }
}
