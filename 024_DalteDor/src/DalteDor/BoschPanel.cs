/*
 * Runs one panel connection over an SSL socket and turns the panel's binary replies into
 * pipe-delimited result strings raised through OnEventAvailable. After the socket connects, a
 * handshake chain of panel info, then passcode, then capacities ends in ControllerOnlineMessage,
 * which marks the panel online and queues an initial status refresh. NeedsProcessQueue reports
 * when ProcessQueues has work, and each ProcessQueues run sends at most one frame: a timed-out
 * resend, an event poll, a date/time poll, or one queued ISCommand. DataReceived splits incoming
 * bytes into frames and hands each to a parser chosen by LastSentCommand, which normally clears
 * ProcessingQueue so the next frame can go out.
 */
using System;
using System.Collections.Generic;
using DalteDor.Enums;
using System.Linq;
using IS2000Common;
using IS2000Common.Enums;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using IS2000Common.Network;
using System.Diagnostics;
using System.Text;
using System.Security.Cryptography;

namespace DalteDor
{
  class BoschPanel : IS2000Common.BaseClass.Controller
  {
    /// <summary>
    /// Reply type codes found in the third byte of an incoming frame; DataReceived accepts a frame
    /// only when that byte is one of these four, and routes it to ParseACK, ParseNAK,
    /// ParseDataResponse or ParseDataResponse2.
    /// </summary>
    private const int ACK = 0xFC;
    private const int NAK = 0xFD;
    private const int DATA_RESPONSE = 0xFE;
    private const int DATA_RESPONSE_2 = 0xFF;

    /// <summary>
    /// File name for the shared ini store; the "SeqEvent" section keeps the last event sequence
    /// number per panel, keyed by Address.
    /// </summary>
    internal static readonly string AXIS_INI_FILE = "boschMode2.ini";

    /// <summary>
    /// Static, so every panel instance shares one ini store; it is created by the first constructor
    /// that finds it null, written after each event batch and read when a panel comes online.
    /// </summary>
    private static ISINIFile _iniFile;
    /// <summary>
    /// A frame with no reply is resent while LastCommandRetryCount is below this, giving three
    /// resends after the first send before ProcessQueues drops it.
    /// </summary>
    private static readonly int MAX_SEND_ATTEMPTS = 3;
    /// <summary>
    /// Seconds after LastSentCommandDateTime before NeedsProcessQueue treats a pending frame as
    /// timed out.
    /// </summary>
    private static readonly int COMMAND_TIMEOUT = 10;
    // Need to stay at 60 for CardAccess to not flip out.
    private static readonly int DATETIME_HEARTBEAT = 60;
    /// <summary>
    /// Seconds between event polls; ProcessQueues checks this before the date/time heartbeat, so
    /// event polling wins whenever both are due.
    /// </summary>
    private static readonly int EVENT_HEARTBEAT = 2;

    #region Properties
    /// <summary>
    /// Set from the panel-info reply; it picks the event record stride in ParseEventsRaw and the
    /// Sked count in ParsePanelCapacities.
    /// </summary>
    private BoschPanelType BoschPanelModel { get; set; }
    private string RPSProtocolVersion { get; set; }
    private string AutomationVersion { get; set; }
    private string ExecuteProtocolVersion { get; set; }
    /// <summary>
    /// The NumberOf values are filled from the capacities reply and stay 0 until then;
    /// NumberOfAreas sizes area status requests, arm bitmaps and per-area user bytes, and
    /// NumberOfPoints sizes the point status batches.
    /// </summary>
    public ushort NumberOfAreas { get; set; }
    public ushort NumberOfPoints { get; set; }
    public ushort NumberOfOutputs { get; set; }
    public ushort NumberOfUsers { get; set; }
    public ushort NumberOfKeypads { get; set; }
    public ushort NumberOfDoors { get; set; }
    public ushort NumberOfSkeds { get; set; }
    public ushort NumberOfAuthorityLevels { get; set; }
    /// <summary>
    /// True only between ControllerOnlineMessage and an offline or authentication error; queued
    /// commands are dequeued only while it is true, and while it is false each ProcessQueues run
    /// asks the socket to reconnect.
    /// </summary>
    private bool Online { get; set; }
    /// <summary>
    /// Counts resends of the current frame; reset to 0 each time ProcessQueues starts a fresh send
    /// cycle.
    /// </summary>
    private int LastCommandRetryCount { get; set; }

    internal int Port { get; set; }
    internal string PassCode { get; set; }

    /// <summary>
    /// Each frame builder records here which command it built, and the reply parsers decide how to
    /// read the next ACK, NAK or data reply from this value, so a reply is always interpreted as
    /// the answer to the frame built last.
    /// </summary>
    private BoschCommand LastSentCommand { get; set; }
    /// <summary>
    /// The three timestamps start at DateTime.MinValue so both heartbeat checks are already due on
    /// the first run.
    /// </summary>
    private DateTime _lastDatetime = DateTime.MinValue;
    private DateTime _lastSentCommandTime = DateTime.MinValue;
    private DateTime _lastEventDatetime = DateTime.MinValue;
    /// <summary>
    /// Sent in every event poll and advanced by the number of events in each batch; reloaded from
    /// the ini store when the panel comes online.
    /// </summary>
    private uint LastEventSequenceNumber { get; set; }

    /// <summary>
    /// Target set by the "ResetCount" request; the "Echo" request compares it with CompleteCounter.
    /// </summary>
    private int ExpectedComplete { get; set; }
    private int _counter;

    /// <summary>
    /// Each get and set takes _counterLock; parsers increment it for text, Sked, user and
    /// authority-level replies, ParseNAK for failed text and user requests, and ParseACK for
    /// acknowledged set commands.
    /// </summary>
    private int CompleteCounter
    {
      get
      {
        lock (_counterLock)
        {
          return _counter;
        }
      }
      set
      {
        lock (_counterLock)
        {
          _counter = value;
        }
      }
    }

    /// <summary>
    /// Set on disconnect and cleared on connect; it lets NeedsProcessQueue return true while not
    /// Online, which is when ProcessQueues calls the socket's Reconnect.
    /// </summary>
    private bool AttemptReconnect { get; set; }
    #endregion

    private bool _attemptProcessCommand;

    /// <summary>
    /// While true, NeedsProcessQueue returns false; ProcessQueues clears it in its finally block on
    /// every path, including early returns.
    /// </summary>
    internal bool ProcessQueueCalled
    {
      get
      {
        lock (_processQueueCalledLock)
        {
          return _attemptProcessCommand;
        }
      }
      set
      {
        lock (_processQueueCalledLock)
        {
          _attemptProcessCommand = value;
        }
      }
    }

    /// <summary>
    /// Time of the last date/time poll; set both when the poll is sent and when its reply is
    /// parsed.
    /// </summary>
    private DateTime LastDateTime
    {
      get
      {
        lock (_lastDatetimeLock)
        {
          return _lastDatetime;
        }
      }
      set
      {
        lock (_lastDatetimeLock)
        {
          _lastDatetime = value;
        }
      }
    }

    /// <summary>
    /// Time of the last event poll; refreshed on send, on reply, and on each follow-up batch
    /// request.
    /// </summary>
    private DateTime LastEventDateTime
    {
      get
      {
        lock (_lastEventDatetimeLock)
        {
          return _lastEventDatetime;
        }
      }
      set
      {
        lock (_lastEventDatetimeLock)
        {
          _lastEventDatetime = value;
        }
      }
    }

    /// <summary>
    /// Send time of the pending frame; NeedsProcessQueue measures COMMAND_TIMEOUT from it.
    /// </summary>
    private DateTime LastSentCommandDateTime
    {
      get
      {
        lock (_lastSentCommandDateLock)
        {
          return _lastSentCommandTime;
        }
      }
      set
      {
        lock (_lastSentCommandDateLock)
        {
          _lastSentCommandTime = value;
        }
      }
    }

    /// <summary>
    /// Each lock-wrapped property has its own lock object, so reading one timestamp or flag never
    /// waits on another.
    /// </summary>
    private readonly object _processQueueCalledLock = new object();
    private readonly object _lastDatetimeLock = new object();
    private readonly object _lastEventDatetimeLock = new object();
    private readonly object _lastSentCommandDateLock = new object();
    private readonly object _counterLock = new object();

    /// <summary>
    /// Replaced by a new instance in every Connect; only the instance built there has the
    /// connected, disconnected and data handlers attached.
    /// </summary>
    private ISSocket _socket;
    /// <summary>
    /// Raw bytes of the last frame handed to the socket; ProcessQueues resends them on timeout, and
    /// several parsers read the requested ID back from offset 3 of this array.
    /// </summary>
    private byte[] _lastSentCommand;

    /// <summary>
    /// Stores the connection settings and starts offline; the socket built here is replaced by
    /// Connect, and the shared ini store is created only on first use.
    /// </summary>
    internal BoschPanel(uint controllerID, string ipAddress, int port, string passCode)
    {
      ControllerID = controllerID;
      Address = ipAddress;
      Port = port;
      PassCode = passCode;
      Online = false;
      _socket = new ISSocket(Address, Port);
      LastEventSequenceNumber = 0;
      NumberOfSkeds = 0;

      if (_iniFile == null)
      {
        _iniFile = new ISINIFile(AXIS_INI_FILE);
      }
    }

    /// <summary>
    /// The disconnect handler is removed before closing so closing does not also run
    /// SocketDisconnected and set AttemptReconnect; the offline message sits in finally so it runs
    /// even if Close or Dispose throws.
    /// </summary>
    public override void Disconnect()
    {
      try
      {
        _socket.DisconnectedEvent -= SocketDisconnected;
        _socket.Close();
        _socket.Dispose();
      }
      catch (Exception e)
      {
        Logger.Instance.LogException(ISLoggingLevel.Normal, e);
      }
      finally
      {
        ControllerOfflineMessage();
      }
    }

    /// <summary>
    /// Builds a fresh SSL socket with all handlers, then starts an asynchronous connect; the
    /// handshake continues in SocketConnected once the connection completes, and exceptions here
    /// are only logged.
    /// </summary>
    public override void Connect()
    {
      try
      {
        _socket = new ISSocket();
        _socket.SSLEnabled = true;

        _socket.HostName = Address;
        _socket.Port = Port;
        _socket.ClearQueueOnDisconnect = true;
        _socket.ConnectedEvent += SocketConnected;
        _socket.DisconnectedEvent += SocketDisconnected;
        _socket.DataAvailable += DataReceived;
        _socket.CertCallback = CertificateValidationCallback;
        _socket.BeginConnect();
      }
      catch (Exception e)
      {
        Logger.Instance.LogException(ISLoggingLevel.Normal, e);
      }
    }

    private void Reconnect()
    {
    }

    protected override void SendCommand(ISCommand cmd)
    {
    }

    protected override void ResendCommand()
    {
    }

    /// <summary>
    /// Adds to the inherited queue under _commandListLock, the same lock ProcessQueues holds when
    /// dequeuing; internal callers include GetAllUsers, EchoEcho, ParseConfiguredDoors and
    /// ControllerOnlineMessage, so queued work can be generated from inside reply handling.
    /// </summary>
    internal void QueueCommand(ISCommand cmdToQueue)
    {
      try
      {
        lock (_commandListLock)
        {
          _commandQueue.Enqueue(cmdToQueue);
          Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, $"{DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - Command Queued - {Address} - Command Count : {_commandQueue.Count.ToString()}");
        }
      }
      catch (Exception e)
      {
        Logger.Instance.LogException(ISLoggingLevel.Normal, e);
      }
    }

    /// <summary>
    /// Sends at most one frame per run, chosen in this order: resend of a timed-out frame, event
    /// poll, date/time poll, then one queued command. After a send ProcessingQueue stays true until
    /// a reply parser or a disconnect clears it, which keeps later runs from sending anything but a
    /// timeout resend.
    /// </summary>
    public override void ProcessQueues()
    {
      Stopwatch sw = new Stopwatch();
      Guid queueProcessGuid = Guid.NewGuid();
      sw.Start();

      string command = string.Empty;

      try
      {
        byte[] commandToSend = null;
        // While offline, every run asks the socket to reconnect before deciding what to send.
        if (!Online && _socket != null)
        {
          _socket.Reconnect();
        }
        // ProcessingQueue still set here means no reply came for the last frame; the stored bytes
        // go out again, logged as attempt 1, 2 and 3 of 3 for counts 0, 1 and 2, and a fourth
        // timeout drops the frame.
        if (ProcessingQueue)
        {
          if (LastCommandRetryCount < MAX_SEND_ATTEMPTS)
          {
            LastSentCommandDateTime = DateTime.Now;
            commandToSend = _lastSentCommand;
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, string.Format(DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - Request timed out... attempting resend {0} of {1}.", ++LastCommandRetryCount, MAX_SEND_ATTEMPTS));
          }
          else
          {
            // Giving up clears the flag so this same run falls through to a fresh send cycle
            // below.
            ProcessingQueue = false;
          }
        }

        if (!ProcessingQueue)
        {
          LastCommandRetryCount = 0;
          // Heartbeats are checked before the command queue, so a queued command goes out only in
          // a run where neither the 2-second event poll nor the 60-second date/time poll is due.
          if (LastEventDateTime.AddSeconds(EVENT_HEARTBEAT) < DateTime.Now)
          {
            LastEventDateTime = DateTime.Now;
            commandToSend = GetEventsRaw();
          }
          else if (LastDateTime.AddSeconds(DATETIME_HEARTBEAT) < DateTime.Now)
          {
            LastDateTime = DateTime.Now;
            commandToSend = GetSystemDateTime();
          }
          else
          {
            // A command is dequeued only while Online, so commands queued during an outage wait;
            // with nothing to send the method returns, and finally still clears
            // ProcessQueueCalled.
            ISCommand cmd = null;
            lock (_commandListLock)
            {
              if (_commandQueue.Any() && Online)
              {
                cmd = _commandQueue.Dequeue();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, $"{DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")}" +
                    $" - Command Dequeued - {Address} - Command Count : {_commandQueue.Count.ToString()}");
              }
              else
              {
                return;
              }
            }
            // Recorded only for dequeued commands; heartbeat runs leave it empty, which suppresses
            // the elapsed-time log in finally.
            command = cmd.CommandType.ToString();
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.VerboseHidden, string.Format("{0} - {1} - {2} - GUID : {3}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, command, queueProcessGuid));

            // Each command type reads its arguments from Parameters by fixed keys and casts; a
            // missing key or wrong type throws into the catch below, and since the command was
            // already dequeued it is lost. An unmatched type or sub-type leaves commandToSend
            // null, so nothing is sent.
            switch (cmd.CommandType)
            {
              case ISCommandType.DateTime:
                var dateType = (string)cmd.Parameters["DateType"];
                switch (dateType)
                {
                  case "UTC":
                    commandToSend = SetSystemUTCTime();
                    break;
                  case "LOCAL":
                    commandToSend = SetSystemLocalTime();
                    break;
                }
                break;
              case ISCommandType.SetOutput:
                var outputNum = (ushort)cmd.Parameters["OutputNumber"];
                var active = (bool)cmd.Parameters["Active"];
                commandToSend = SetOutputState(outputNum, active);
                break;
              case ISCommandType.BypassPoint:
                var pointNumberB = (ushort)cmd.Parameters["PointNumber"];
                commandToSend = BypassPoint(pointNumberB);
                break;

              case ISCommandType.UnbypassPoint:
                var pointNumberUB = (ushort)cmd.Parameters["PointNumber"];
                commandToSend = UnbypassPoint(pointNumberUB);
                break;

              case ISCommandType.AreaSilenceBell:
                var areaNumber = (ushort)cmd.Parameters["AreaNumber"];
                commandToSend = SilenceBell(areaNumber);
                break;
              case ISCommandType.AreaArm:
                var areaToArm = (ushort)cmd.Parameters["AreaToArm"];
                var mode = (BoschAreaMode)cmd.Parameters["Mode"];
                commandToSend = ArmArea(areaToArm, mode);
                break;
              case ISCommandType.RequestData:
                var dataRequestType = (string)cmd.Parameters["DataRequestType"];
                switch (dataRequestType)
                {
                  case "AreaStatus":
                    commandToSend = GetAreaStatus();
                    break;
                  case "PointStatus":
                    var startingPoint = (ushort)cmd.Parameters["StartingPoint"];
                    commandToSend = GetPointStatus(startingPoint);
                    break;
                  case "OutputStatus":
                    commandToSend = GetOutputStatus();
                    break;
                  case "OutputText":
                    var outputID = (ushort)cmd.Parameters["OutputID"];
                    commandToSend = GetOutputText(outputID);
                    break;
                  case "ConfiguredDoors":
                    commandToSend = GetConfiguredDoors();
                    break;
                  case "DoorStatus":
                    var configuredDoors = (List<byte>)cmd.Parameters["ConfiguredDoors"];
                    commandToSend = GetDoorStatus(configuredDoors);
                    break;
                  case "SkedInfo":
                    var skedID = (ushort)cmd.Parameters["SkedID"];
                    commandToSend = GetSkedInfo(skedID);
                    break;
                  case "DoorText":
                    var doorID = (ushort)cmd.Parameters["DoorID"];
                    commandToSend = GetDoorText(doorID);
                    break;
                  case "AreaText":
                    var areaID = (ushort)cmd.Parameters["AreaID"];
                    commandToSend = GetAreaText(areaID);
                    break;
                  case "PointText":
                    var pointID = (ushort)cmd.Parameters["PointID"];
                    commandToSend = GetPointText(pointID);
                    break;
                  case "GetUser":
                    var reqUserID = (ushort)cmd.Parameters["UserID"];
                    commandToSend = GetUser(reqUserID);
                    break;
                  case "GetUserInfo":
                    var reqInfoUserID = (ushort)cmd.Parameters["UserID"];
                    commandToSend = GetUserInfo(reqInfoUserID);
                    break;
                  case "GetAuthorityLevel":
                    var authorityLevelID = (ushort)cmd.Parameters["AuthorityLevelID"];
                    commandToSend = GetAuthorityLevel(authorityLevelID);
                    break;
                  case "RequestBypassedPoint":
                    commandToSend = GetBypassedPoints();
                    break;
                  case "GetAllUsers":
                    // Expands into two queued requests per user instead of building a frame, so
                    // this run sends nothing.
                    var startIndex = (int)cmd.Parameters["StartIndex"];
                    var stopIndex = (int)cmd.Parameters["StopIndex"];
                    GetAllUsers(startIndex, stopIndex);
                    break;
                  // Pairs with "Echo": ResetCount zeroes the counter and sets the target, the
                  // caller queues the counted requests, and EchoEcho queues an Echo behind them so
                  // FIFO order makes it run only after they have been sent.
                  case "ResetCount":
                    ExpectedComplete = (int)cmd.Parameters["count"];
                    CompleteCounter = 0;
                    break;
                  case "EchoEcho":
                    var sEvent = (string)cmd.Parameters["SuccessEvent"];
                    var fEvent = (string)cmd.Parameters["FailedEvent"];
                    EchoEcho(sEvent, fEvent);
                    break;
                  case "Echo":
                    var successEvent = (string)cmd.Parameters["SuccessEvent"];
                    var failEvent = (string)cmd.Parameters["FailedEvent"];
                    var msg = new ISMessage();
                    msg.ControllerID = _controllerID;
                    msg.CommandType = ISCommandType.RequestData;
                    msg.IPAddress = Address;
                    msg.PointType = ISPoint.Controller;
                    // Example: ResetCount with count 10, then ten text requests; if all ten
                    // replies or NAKs incremented the counter, the success event string is raised,
                    // otherwise the failure one. An empty chosen string raises nothing.
                    var echoResults = ExpectedComplete == CompleteCounter ? successEvent : failEvent;

                    if (string.IsNullOrEmpty(echoResults)) break;

                    msg.results.Add(Guid.NewGuid().ToString(), echoResults);
                    OnEventAvailable(new ISMessageArgs { message = msg });
                    break;
                }
                break;
              case ISCommandType.SetData:
                var setDataRequestType = (string)cmd.Parameters["DataRequestType"];
                switch (setDataRequestType)
                {
                  case "SetSked":
                    var sked = (BoschSked)cmd.Parameters["Sked"];
                    commandToSend = SetSkedInfo(sked);
                    break;
                  case "UserData":
                    var boschUser = (BoschUser)cmd.Parameters["BoschUser"];
                    commandToSend = SetUser(boschUser);
                    break;
                  case "UserInfo":
                    boschUser = (BoschUser)cmd.Parameters["BoschUser"];
                    commandToSend = SetUserInfo(boschUser);
                    break;
                  case "PointText":
                    var pointID = (ushort)cmd.Parameters["PointID"];
                    var pointText = (string)cmd.Parameters["PointText"];
                    commandToSend = SetPointText(pointID, pointText);
                    break;
                  case "AreaText":
                    var areaID = (ushort)cmd.Parameters["AreaID"];
                    var areaText = (string)cmd.Parameters["AreaText"];
                    commandToSend = SetAreaText(areaID, areaText);
                    break;
                  case "OutputText":
                    var outputID = (ushort)cmd.Parameters["OutputID"];
                    var outputText = (string)cmd.Parameters["OutputText"];
                    commandToSend = SetOutputText(outputID, outputText);
                    break;
                }
                break;
              case ISCommandType.DoorResetRelay:
                var doorIDOR = (ushort)cmd.Parameters["DoorID"];
                var doorState = (BoschDoorState)cmd.Parameters["DoorState"];
                commandToSend = SetDoorState(doorIDOR, doorState);
                break;
              // A UserData command deletes the user with the given ID.
              case ISCommandType.UserData:
                ushort uid = (ushort)cmd.Parameters["UserID"];
                commandToSend = DeleteUser(uid);
                break;
            }
          }
        }

        // No frame built means nothing is pending, so ProcessingQueue is left as it is.
        if (null == commandToSend) return;
        // Marks a frame pending, stamps it for the timeout check and keeps its bytes for a resend
        // before queuing it on the socket.
        ProcessingQueue = true;

        LastSentCommandDateTime = DateTime.Now;
        _lastSentCommand = commandToSend;
        _socket.Enqueue(commandToSend);
      }
      catch (Exception e)
      {
        Logger.Instance.LogException(ISLoggingLevel.Normal, e);
      }
      finally
      {
        // Cleared on every exit so NeedsProcessQueue can schedule the next run.
        ProcessQueueCalled = false;
        sw.Stop();
        if (command != string.Empty)
        {
          Logger.Instance.LoggerWriteLine(ISLoggingLevel.VerboseHidden, string.Format("{0} - {1} - {2} - Elapsed Time:{3} - GUID : {4}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, command, sw.ElapsedMilliseconds, queueProcessGuid));
        }
      }
    }

    /// <summary>
    /// While a frame is pending only its timeout counts, e.g. a frame sent with no reply makes this
    /// true once more than 10 seconds have passed; otherwise any queued command or a due heartbeat
    /// counts. Online or AttemptReconnect must hold and no run may already be flagged.
    /// </summary>
    public override bool NeedsProcessQueue()
    {
      bool needsToProcess = ((Online || AttemptReconnect) && !ProcessQueueCalled
          && ((!ProcessingQueue && _commandQueue.Count > 0) || //Commands Need to be Queued
          (!ProcessingQueue && LastDateTime.AddSeconds(DATETIME_HEARTBEAT) < DateTime.Now) || // DateTime Heartbeat has triggered
          (!ProcessingQueue && LastEventDateTime.AddSeconds(EVENT_HEARTBEAT) < DateTime.Now) || // Event Heartbeat has triggered
          (ProcessingQueue && LastSentCommandDateTime.AddSeconds(COMMAND_TIMEOUT) < DateTime.Now) // Command has timed out
      ));

      Logger.Instance.LoggerWriteLine(ISLoggingLevel.Ultra, string.Format("{0} - {1} - NeedsProcessQueue() : {2} - LastSentCommandDateTime:{3} Commands Queued:{4} ProcessingQueue:{5} Online:{6} ProccessQueueCalled:{7} LastDateTime:{8} LastEventDateTime{9}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, needsToProcess, LastSentCommandDateTime.ToString("MMM dd, yyyy HH:mm:ss:fff"), _commandQueue.Count, ProcessingQueue, Online, ProcessQueueCalled, LastDateTime.ToString("MMM dd, yyyy HH:mm:ss:fff"), LastEventDateTime.ToString("MMM dd, yyyy HH:mm:ss:fff")));
      return needsToProcess;
    }

    /// <summary>
    /// Raises the offline message (only if the panel was online), keeps scheduling alive through
    /// AttemptReconnect, and clears ProcessingQueue so the next run starts a fresh cycle instead of
    /// resending over the new connection.
    /// </summary>
    void SocketDisconnected(object sender)
    {
      var board = (ISSocket)sender;
      ControllerOfflineMessage();
      AttemptReconnect = true;

      ProcessingQueue = false;
    }

    /// <summary>
    /// Frames are 0x01, a length byte L counting the type byte and payload, then the type byte and
    /// payload, L + 2 bytes in total; e.g. an ACK is 01 01 FC. The ProcessingData flag keeps a
    /// second call from parsing the same buffer while this one is running.
    /// </summary>
    private void DataReceived(object sender)
    {
      var board = (ISSocket)sender;
      try
      {
        if (board.ProcessingData) return;

        board.ProcessingData = true;

        var buffer = board.ReceivedDataBuffer.ToArray();

        var returnBufferDataPos = -1;

        Logger.Instance.LoggerWriteLine(ISLoggingLevel.VerboseHidden, string.Format("{0} - {1} - Recieved Data - ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address), buffer);
        // The bound keeps buffer[i + 1] and buffer[i + 2] in range; the length check below skips a
        // frame whose bytes have not all arrived.
        for (int i = 0; i < buffer.Length - 2; i++)
        {
          if (buffer[i] == 0x01 && (i + buffer[i + 1] + 2) <= buffer.Length)
          {
            if (buffer[i + 2] == ACK
            || buffer[i + 2] == NAK
            || buffer[i + 2] == DATA_RESPONSE
            || buffer[i + 2] == DATA_RESPONSE_2)
            {
              var length = buffer[i + 1];
              var resp = buffer[i + 2];
              var responseBuffer = new byte[length + 2];
              Array.Copy(buffer, i, responseBuffer, 0, length + 2);

              switch (resp)
              {
                case ACK:
                  ParseACK(responseBuffer);
                  break;
                case NAK:
                  ParseNAK(responseBuffer);
                  break;
                case DATA_RESPONSE:
                  ParseDataResponse(responseBuffer);
                  break;
                case DATA_RESPONSE_2:
                  ParseDataResponse2(responseBuffer);
                  break;
              }
              // Moves i to the frame's last byte so the loop's increment lands on the next frame;
              // e.g. a 3-byte ACK at 0 gives returnBufferDataPos 3 and the scan resumes at 3.
              returnBufferDataPos = i + length + 2;

              i = returnBufferDataPos - 1;
            }
          }
        }

        // Everything up to the end of the last parsed frame is removed, including any unmatched
        // bytes before it; a trailing partial frame stays for the next call, and with no complete
        // frame nothing is removed.
        if (returnBufferDataPos > 0)
          board.RemoveFromBuffer(0, returnBufferDataPos);
      }
      catch (Exception e)
      {
        Logger.Instance.LogException(ISLoggingLevel.Normal, e);
      }
      finally
      {
        board.ProcessingData = false;
      }
    }

    /// <summary>
    /// Starts the handshake; Online is not set until the capacities reply arrives.
    /// </summary>
    void SocketConnected(object sender)
    {
      AttemptReconnect = false;

      var board = (ISSocket)sender;

      WhatAreYou();
    }

    /// <summary>
    /// Sent straight to the socket, bypassing ProcessQueues, so no timeout or resend applies; its
    /// reply goes to ParsePanelInfo, which sends the passcode next.
    /// </summary>
    private void WhatAreYou()
    {
      LastSentCommand = BoschCommand.PanelInfo;
      _socket.Enqueue(new byte[] {
                0x1, // Start
                (byte)0x1, // Length
                (byte)0x1 // Command
            });
    }

    /// <summary>
    /// Length 26 counts the command byte, the direction byte and a zero-filled 24-byte passcode
    /// field; PassCode must be non-null and fit in 24 ASCII bytes or GetBytes throws, which
    /// DataReceived catches and logs.
    /// </summary>
    private void SendUserPasscode()
    {
      LastSentCommand = BoschCommand.Passcode;
      var buffer = new List<byte>() {
                0x1, 
                2 + 8 * 3
            };
      buffer.Add(6); // Check and send code    
      buffer.Add(1); // Upload and Download... we are Downloading
      var passcodeBytes = new byte[24];
      System.Text.Encoding.ASCII.GetBytes(PassCode, 0, PassCode.Length, passcodeBytes, 0);
      buffer.AddRange(passcodeBytes);

      _socket.Enqueue(buffer.ToArray());
    }

    /// <summary>
    /// Sent once the passcode is accepted; its reply is parsed by ParsePanelCapacities and then
    /// brings the panel online.
    /// </summary>
    private void GetPanelCapacities()
    {
      LastSentCommand = BoschCommand.GetPanelCapacities;
      var buffer = new byte[]{
                0x1, // Start
                0x1, // Length
                (byte)BoschCommand.GetPanelCapacities
            };
      _socket.Enqueue(buffer.ToArray());
    }

    private void ProductSerialNumber()
    {
      var buffer = new byte[] {
                0x3, // Start
                0x4A, // Length
                0x64 // Command
            };
    }

    /// <summary>
    /// Returned to ProcessQueues for sending; the reply becomes an SE009 record in ParseDateTime.
    /// </summary>
    private byte[] GetSystemDateTime()
    {
      LastSentCommand = BoschCommand.GetDateTime;
      var buffer = new byte[] {
                0x1, // Start
                0x1, // Length
                (byte)BoschCommand.GetDateTime // Command
            };
      Logger.Instance.LoggerWriteLine(ISLoggingLevel.Ultra, string.Format("{0} - {1} -  GetSystemDateTime() Called - ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address), buffer);
      return buffer;
    }

    /// <summary>
    /// Length 6 covers the command byte plus month, day, year as years past 2000, hour and minute
    /// from the UTC clock; seconds are not sent.
    /// </summary>
    private byte[] SetSystemUTCTime()
    {

      LastSentCommand = BoschCommand.SetPanelUTCDateTime;
      var now = DateTime.UtcNow;
      var buffer = new byte[] {
                0x1, // Start
                0x6, // Length
                (byte)BoschCommand.SetPanelUTCDateTime, // Command
                (byte)now.Month,
                (byte)now.Day,
                (byte)(now.Year - 2000),
                (byte)now.Hour,
                (byte)now.Minute,
            };
      return buffer;
    }
    /// <summary>
    /// Same layout as the UTC setter, filled from the local clock.
    /// </summary>
    private byte[] SetSystemLocalTime()
    {

      LastSentCommand = BoschCommand.SetPanelLocalTime;
      var now = DateTime.Now;
      var buffer = new byte[] {
                0x1, // Start
                0x6, // Length
                (byte)BoschCommand.SetPanelLocalTime, // Command
                (byte)now.Month,
                (byte)now.Day,
                (byte)(now.Year - 2000),
                (byte)now.Hour,
                (byte)now.Minute,
            };
      return buffer;
    }

    /// <summary>
    /// Length 6 covers the command byte, the 0xFF selector and four bytes of
    /// LastEventSequenceNumber; ParseEventsRaw advances that number after each batch, so each poll
    /// continues from where the last batch ended.
    /// </summary>
    private byte[] GetEventsRaw()
    {
      LastSentCommand = BoschCommand.GetEventAsRaw;
      var buffer = new List<byte>()
            {
                0x1, // Start
                0x6, // Length
                (byte)BoschCommand.GetEventAsRaw, // Command
                0xFF // Request Events Between Sequence
            };
      buffer.AddRange(BoschConverter.GetBytes(LastEventSequenceNumber));

      Logger.Instance.LoggerWriteLine(ISLoggingLevel.Ultra, string.Format("{0} - {1} -  GetEventsRaw() Called - ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address), buffer.ToArray());
      return buffer.ToArray();
    }

    /// <summary>
    /// Lists up to 66 point numbers, two bytes each. With 200 points, start 133 leaves 67
    /// remaining, so 66 are sent (133 to 198), length 133; start 199 leaves 1, so 2 are sent (199
    /// and 200), length 5.
    /// </summary>
    private byte[] GetPointStatus(ushort index)
    {
      LastSentCommand = BoschCommand.GetPointStatus;
      var points = NumberOfPoints - index > 66 ? (ushort)66 : (ushort)(NumberOfPoints - index + 1);
      var length = (byte)(points * 2 + 1); // Need to do a cast grind so the compiler doesn't act up
      var buffer = new List<byte>() {
                0x1, // Start
                length, // Length
                (byte)BoschCommand.GetPointStatus
            };
      for (ushort i = 0; i < points; i++) buffer.AddRange(BoschConverter.GetBytes((ushort)(index + i)));

      return buffer.ToArray();
    }

    /// <summary>
    /// Same shape as the area and output text requests; ParsePointText reads the ID back from
    /// offset 3 of the sent bytes.
    /// </summary>
    private byte[] GetPointText(ushort outputID)
    {
      LastSentCommand = BoschCommand.GetPointText;
      var buffer = BoschConverter.GetBytes(outputID);
      return new byte[] {
                0x1, // Start
                0x4, // Length
                (byte)BoschCommand.GetPointText,
                buffer[0],
                buffer[1],
                0x00 // Language (always 0x00)

            };
    }

    /// <summary>
    /// Layout after the command byte: two ID bytes, a zero byte, the ASCII name cut to 32
    /// characters, then a zero terminator.
    /// </summary>
    private byte[] SetPointText(ushort pointID, string pointName)
    {
      // We are only going to accept 32 chars, we are not bits in a register.
      if (pointName.Length > 32)
      {
        pointName = pointName.Substring(0, 32);
      }

      LastSentCommand = BoschCommand.SetPointText;
      var buffer = new List<byte>() { 0x1, (byte)(pointName.Length + 6), (byte)BoschCommand.SetPointText };
      buffer.AddRange(BoschConverter.GetBytes(pointID));
      buffer.Add(0x00);
      buffer.AddRange(System.Text.Encoding.ASCII.GetBytes(pointName));
      buffer.Add(0x00);
      return buffer.ToArray();
    }

    /// <summary>
    /// Asks for every output at once; the reply is a bitmap decoded in ParseOutputStatus.
    /// </summary>
    private byte[] GetOutputStatus()
    {
      LastSentCommand = BoschCommand.GetOutputStatus;
      return new byte[] {
                0x1, // Start
                0x01, // Length
                (byte)BoschCommand.GetOutputStatus
            };
    }

    /// <summary>
    /// Carries the two ID bytes followed by the language and output-type bytes, both 0.
    /// </summary>
    private byte[] GetOutputText(ushort outputID)
    {
      LastSentCommand = BoschCommand.GetOutputText;
      var buffer = BoschConverter.GetBytes(outputID);
      return new byte[] {
                0x1, // Start
                0x5, // Length
                (byte)BoschCommand.GetOutputText,
                buffer[0],
                buffer[1],
                0x00, // Language (always 0x00)
                0x00 // Output tyep (only supported value is 0x00)
            };
    }

    /// <summary>
    /// Layout after the command byte: a zero byte, two ID bytes, another zero byte, the ASCII text
    /// cut to 32 characters and a zero terminator.
    /// </summary>
    private byte[] SetOutputText(ushort outputID, string outputText)
    {
      // We are only going to accept 32 chars, we are not bits in a register.
      if (outputText.Length > 32)
      {
        outputText = outputText.Substring(0, 32);
      }

      LastSentCommand = BoschCommand.SetOutputText;
      var buffer = new List<byte>() { 0x1, (byte)(outputText.Length + 7), (byte)BoschCommand.SetOutputText, 0x00 };
      buffer.AddRange(BoschConverter.GetBytes(outputID));
      buffer.Add(0x00);
      buffer.AddRange(System.Text.Encoding.ASCII.GetBytes(outputText));
      buffer.Add(0x00);
      return buffer.ToArray();
    }
    /// <summary>
    /// Lists every area from 1 to NumberOfAreas, two bytes each; e.g. 8 areas give length 17.
    /// </summary>
    private byte[] GetAreaStatus()
    {
      LastSentCommand = BoschCommand.GetAreaStatus;
      var buffer = new List<byte>() {
                0x1, // Start
                (byte)(NumberOfAreas * 2 + 1), // Length
                (byte)BoschCommand.GetAreaStatus
            };
      for (ushort area = 1; area <= NumberOfAreas; area++)
        buffer.AddRange(BoschConverter.GetBytes(area));
      return buffer.ToArray();
    }

    /// <summary>
    /// ParseAreaText reads this ID back from offset 3 of the sent bytes.
    /// </summary>
    private byte[] GetAreaText(ushort areaID)
    {
      LastSentCommand = BoschCommand.GetAreaText;
      var buffer = BoschConverter.GetBytes(areaID);
      return new byte[] {
                0x1, // Start
                0x4, // Length
                (byte)BoschCommand.GetAreaText,
                buffer[0],
                buffer[1],
                0x00 // Language (always 0x00)
            };
    }

    /// <summary>
    /// Example: area text "Lobby" gives length 10, counting command 1, ID 2, zero byte 1, five text
    /// bytes and the terminator.
    /// </summary>
    private byte[] SetAreaText(ushort areaID, string areaText)
    {
      // We are only going to accept 32 chars, we are not bits in a register.
      if (areaText.Length > 32)
      {
        areaText = areaText.Substring(0, 32);
      }

      LastSentCommand = BoschCommand.SetAreaText;
      var buffer = new List<byte>() { 0x1, (byte)(areaText.Length + 5), (byte)BoschCommand.SetAreaText };
      buffer.AddRange(BoschConverter.GetBytes(areaID));
      buffer.Add(0x00);
      buffer.AddRange(System.Text.Encoding.ASCII.GetBytes(areaText));
      buffer.Add(0x00);
      return buffer.ToArray();
    }

    /// <summary>
    /// Each configured door number is one byte; the list comes from ParseConfiguredDoors, and an
    /// empty list yields a frame holding only the command.
    /// </summary>
    private byte[] GetDoorStatus(List<byte> configuredDoors)
    {
      LastSentCommand = BoschCommand.GetDoorStatus;
      var buffer = new List<byte>() {
                0x1, // Start
                (byte)(configuredDoors.Count + 1), // Length
                (byte)BoschCommand.GetDoorStatus
            };

      buffer.AddRange(configuredDoors.ToArray());
      return buffer.ToArray();
    }

    /// <summary>
    /// The reply is a door bitmap; ParseConfiguredDoors turns it into a queued DoorStatus request.
    /// </summary>
    private byte[] GetConfiguredDoors()
    {
      LastSentCommand = BoschCommand.GetConfiguredDoors;
      return new byte[] {
                0x1, // Start
                0x1, // Length
                (byte)BoschCommand.GetConfiguredDoors
            };
    }

    /// <summary>
    /// Outputs below 255 go out as one byte with length 3, e.g. output 12 active is 01 03 cmd 0C
    /// 01; 255 and above use two bytes from BoschConverter with length 4.
    /// </summary>
    private byte[] SetOutputState(ushort outputNum, bool active)
    {
      LastSentCommand = BoschCommand.SetOutputState;

      if (outputNum < 255)
      {
        return new byte[]{
                    0x1, // Start
                    0x3, // Length
                    (byte)BoschCommand.SetOutputState,
                    (byte)outputNum,
                    (byte)(active ? 1 : 0)
                };
      }
      else
      {
        var output = BoschConverter.GetBytes(outputNum);
        return new byte[]{
                    0x1, // Start
                    0x4, // Length
                    (byte)BoschCommand.SetOutputState,
                    (byte)output[0],
                    (byte)output[1],
                    (byte)(active ? 1 : 0)
                };
      }
    }
    /// <summary>
    /// Length is the bitmap size plus the command and mode bytes; the bitmap has one bit per area,
    /// area 1 in the high bit of the first byte. Example: 16 areas, area 10 gives index 9, block 1,
    /// bit 0x40, bitmap 00 40, length 4. Areas are 1-based; area 0 sets no bit.
    /// </summary>
    private byte[] ArmArea(ushort area, BoschAreaMode mode)
    {
      LastSentCommand = BoschCommand.ArmArea;
      var areaBlocks = (NumberOfAreas + 7) / 8 + 2;
      var areaIndex = area - 1; // index will always be +1
      var buffer = new List<byte>() {
                0x1, // Start
                (byte)areaBlocks, // Length
                (byte)BoschCommand.ArmArea, 
                (byte)mode
            };
      for (var areaBlockNum = 0; areaBlockNum < ((NumberOfAreas + 7) / 8); areaBlockNum++)
      {
        byte areaBit = 0x00;
        if (areaBlockNum == areaIndex / 8)
        {
          if ((areaIndex % 8) == 0) areaBit |= 0x80;
          if ((areaIndex % 8) == 1) areaBit |= 0x40;
          if ((areaIndex % 8) == 2) areaBit |= 0x20;
          if ((areaIndex % 8) == 3) areaBit |= 0x10;
          if ((areaIndex % 8) == 4) areaBit |= 0x08;
          if ((areaIndex % 8) == 5) areaBit |= 0x04;
          if ((areaIndex % 8) == 6) areaBit |= 0x02;
          if ((areaIndex % 8) == 7) areaBit |= 0x01;
        }
        buffer.Add(areaBit);
      }

      return buffer.ToArray();
    }

    /// <summary>
    /// Point number as two bytes after the command, length 3; UnbypassPoint uses the same layout.
    /// </summary>
    private byte[] BypassPoint(ushort point)
    {
      LastSentCommand = BoschCommand.BypassPoint;
      var bytes = BoschConverter.GetBytes(point);
      return new byte[] {
                0x1,
                0x3,
                (byte) BoschCommand.BypassPoint,
                bytes[0],
                bytes[1]
            };
    }

    private byte[] UnbypassPoint(ushort point)
    {
      LastSentCommand = BoschCommand.UnbypassPoint;
      var bytes = BoschConverter.GetBytes(point);
      return new byte[] {
                0x1,
                0x3,
                (byte) BoschCommand.UnbypassPoint,
                bytes[0],
                bytes[1]
            };
    }

    /// <summary>
    /// Same two-byte layout as the bypass frames, carrying the area number.
    /// </summary>
    private byte[] SilenceBell(ushort areaToSilence)
    {
      LastSentCommand = BoschCommand.UnbypassPoint;
      var bytes = BoschConverter.GetBytes(areaToSilence);
      return new byte[] {
                0x1,
                0x3,
                (byte) BoschCommand.SilenceBell,
                bytes[0],
                bytes[1]
            };
    }

    /// <summary>
    /// The Sked ID is truncated to one byte; ParseSkedInfo reads it back from offset 3 of the sent
    /// bytes.
    /// </summary>
    private byte[] GetSkedInfo(ushort skedID)
    {
      LastSentCommand = BoschCommand.RequestSkedInfo;
      return new byte[]{
                0x1,
                0x2,
                (byte) BoschCommand.RequestSkedInfo,
                (byte) skedID
            };
    }

    /// <summary>
    /// Length 16 covers command, ID, enabled, day bits, holiday bits, month, day of month, hour,
    /// minute, editable and six reserved bytes. Day bits run from ExceptHolidays in 0x80 through
    /// Sunday 0x40 down to Saturday 0x01, so Monday and Friday give 0x22; holidays 1 to 8 map high
    /// bit first.
    /// </summary>
    private byte[] SetSkedInfo(BoschSked sked)
    {
      LastSentCommand = BoschCommand.SetSkedInfo;
      byte dayBit = 0;
      byte holidayBit = 0;

      var buffer = new List<byte>() {
                0x1,
                0x10,
                (byte) BoschCommand.SetSkedInfo
            };
      buffer.Add((byte)sked.SkedID);
      buffer.Add((byte)(sked.Enabled ? 1 : 0));
      if (sked.ExceptHolidays) dayBit |= 0x80;
      if (sked.Sunday) dayBit |= 0x40;
      if (sked.Monday) dayBit |= 0x20;
      if (sked.Tuesday) dayBit |= 0x10;
      if (sked.Wedensday) dayBit |= 0x08;
      if (sked.Thursday) dayBit |= 0x04;
      if (sked.Friday) dayBit |= 0x02;
      if (sked.Saturday) dayBit |= 0x01;

      if (sked.Holiday1) holidayBit |= 0x80;
      if (sked.Holiday2) holidayBit |= 0x40;
      if (sked.Holiday3) holidayBit |= 0x20;
      if (sked.Holiday4) holidayBit |= 0x10;
      if (sked.Holiday5) holidayBit |= 0x08;
      if (sked.Holiday6) holidayBit |= 0x04;
      if (sked.Holiday7) holidayBit |= 0x02;
      if (sked.Holiday8) holidayBit |= 0x01;
      buffer.Add(dayBit);
      buffer.Add(holidayBit);
      buffer.Add(sked.Month);
      buffer.Add(sked.DayOfMonth);
      buffer.Add(sked.Hour);
      buffer.Add(sked.Minute);
      buffer.Add((byte)(sked.Editable ? 1 : 0));
      buffer.AddRange(new byte[] { 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 }); // Reserved

      return buffer.ToArray();
    }

    /// <summary>
    /// Door ID and state are each one byte.
    /// </summary>
    private byte[] SetDoorState(ushort doorID, BoschDoorState doorState)
    {
      LastSentCommand = BoschCommand.SetDoorState;
      return new byte[] {
        0x1,
        0x3,
        (byte) BoschCommand.SetDoorState,
        (byte) doorID,
        (byte) doorState
      };
    }

    /// <summary>
    /// One-byte door ID followed by a zero byte; ParseDoorText reads the ID back from offset 3.
    /// </summary>
    private byte[] GetDoorText(ushort doorID)
    {
      LastSentCommand = BoschCommand.GetDoorText;
      return new byte[]{
                0x1,
                0x3,
                (byte) BoschCommand.GetDoorText,
                (byte) doorID,
                0x00
            };
    }

    /// <summary>
    /// Queues a GetUser and a GetUserInfo request for each ID in the inclusive range, e.g. 1 to 3
    /// queues six commands; a start above the stop queues none.
    /// </summary>
    private void GetAllUsers(int startIndex, int stopIndex)
    {
      for (int i = startIndex; i <= stopIndex; i++)
      {
        var cmdUserPrep = new ISCommand(ControllerID, 0x0);
        cmdUserPrep.CommandType = ISCommandType.RequestData;
        cmdUserPrep.Parameters.Add("DataRequestType", "GetUser");
        cmdUserPrep.Parameters.Add("UserID", (ushort)i);
        cmdUserPrep.IPAddress = Address;
        QueueCommand(cmdUserPrep);

        cmdUserPrep = new ISCommand(ControllerID, 0x0);
        cmdUserPrep.CommandType = ISCommandType.RequestData;

        cmdUserPrep.Parameters.Add("DataRequestType", "GetUserInfo");
        cmdUserPrep.Parameters.Add("UserID", (ushort)i);
        cmdUserPrep.IPAddress = Address;
        QueueCommand(cmdUserPrep);
      }
    }

    /// <summary>
    /// Queued last, so the Echo check runs only after every command queued before it has been sent.
    /// </summary>
    private void EchoEcho(string success, string failure)
    {
      var cmdUserPrep = new ISCommand(this._controllerID, 0x0);
      cmdUserPrep.CommandType = ISCommandType.RequestData;
      cmdUserPrep.Parameters.Add("DataRequestType", "Echo");
      cmdUserPrep.Parameters.Add("SuccessEvent", success);
      cmdUserPrep.Parameters.Add("FailedEvent", failure);
      QueueCommand(cmdUserPrep);
    }

    /// <summary>
    /// Two-byte user ID after the command; the reply is parsed by ParseUser, and a NAK produces a
    /// placeholder record instead.
    /// </summary>
    private byte[] GetUser(ushort userID)
    {
      LastSentCommand = BoschCommand.RequestUser;
      var buffer = BoschConverter.GetBytes(userID);
      return new byte[]{
                0x1,
                0x03, // seriously?
                (byte) BoschCommand.RequestUser,
                buffer[0],
                buffer[1]

            };
    }

    /// <summary>
    /// Reply parsed by ParseUserInfo; a NAK produces an empty credential record.
    /// </summary>
    private byte[] GetUserInfo(ushort userID)
    {
      LastSentCommand = BoschCommand.RequestUserInfo;
      var buffer = BoschConverter.GetBytes(userID);
      return new byte[]{
                0x1,
                0x03, // seriously?
                (byte) BoschCommand.RequestUserInfo,
                buffer[0],
                buffer[1],

            };
    }

    private byte[] GetBypassedPoints()
    {
      LastSentCommand = BoschCommand.RequestBypassedPoint;
      return new byte[] {
                0x1,
                0x01,
                (byte) BoschCommand.RequestBypassedPoint
            };
    }

    /// <summary>
    /// Length is name + NumberOfAreas + 9: command 1, ID 2, group 1, PIN 4, name, terminator 1 and
    /// one authority byte per area. The name is cut to 32 characters on the passed user object
    /// itself.
    /// </summary>
    private byte[] SetUser(BoschUser user)
    {
      LastSentCommand = BoschCommand.SetUser;
      var buffer = new List<byte>();

      if (user.Username.Length > 32)
      {
        user.Username = user.Username.Substring(0, 32);
      }

      buffer.Add(0x01); // Start
      buffer.Add((byte)(user.Username.Length + NumberOfAreas + 9)); // Length
      buffer.Add((byte)BoschCommand.SetUser); // Command
      buffer.AddRange(BoschConverter.GetBytes(user.UserID));
      buffer.Add((byte)user.GroupID);
      // Packs PIN digits two per byte, high nibble first, padding missing digits with F, e.g.
      // "1234" becomes 12 34 FF FF; digits past the eighth are ignored and a non-digit makes
      // byte.Parse throw.
      for (int i = 0; i < 4; i++)
      {
        byte pinPart = 0x0;
        pinPart = ((i * 2) < user.Passcode.Length) ? (byte)(byte.Parse(user.Passcode.Substring((i * 2), 1)) << 4) : (byte)0xF0;
        pinPart = (((i * 2) + 1) < user.Passcode.Length) ? (byte)(pinPart | byte.Parse(user.Passcode.Substring((i * 2) + 1, 1))) : (byte)(pinPart | 0x0F);
        buffer.Add(pinPart);
      }
      buffer.AddRange(System.Text.Encoding.ASCII.GetBytes(user.Username));
      buffer.Add(0x00);

      // One byte per area from 1 to NumberOfAreas, taken from AuthorityLevels when that area is a
      // key, otherwise 0.
      for (byte areaIndex = 1; areaIndex <= NumberOfAreas; areaIndex++)
      {
        buffer.Add((user.AuthorityLevels.ContainsKey(areaIndex) ? user.AuthorityLevels[areaIndex] : (byte)0x0));
      }

      return buffer.ToArray();
    }

    /// <summary>
    /// Length 14 covers command, two ID bytes, language, supervised, four zero bytes, four card
    /// bytes and the facility code; a primary-language user sends 0.
    /// </summary>
    private byte[] SetUserInfo(BoschUser user)
    {
      LastSentCommand = BoschCommand.SetUserInfo;
      var buffer = new List<byte>();



      buffer.Add(0x01); // Start
      buffer.Add(0x0E); // Length
      buffer.Add((byte)BoschCommand.SetUserInfo); // Command
      buffer.AddRange(BoschConverter.GetBytes(user.UserID));
      buffer.Add((byte)(user.UserPrimaryLanguage ? 0x00 : 0x01));
      buffer.Add((byte)(user.Supervised ? 0x01 : 0x00));
      buffer.AddRange(new byte[] { 0x00, 0x00, 0x00, 0x00 });
      // Card bytes go out in the order bits 16-23, 24-31, 0-7, 8-15, so card 0x12345678 is sent as
      // 34 12 78 56.
      buffer.Add((byte)(user.CardNumber >> 16));
      buffer.Add((byte)(user.CardNumber >> 24));
      buffer.Add((byte)(user.CardNumber));
      buffer.Add((byte)(user.CardNumber >> 8));
      buffer.Add((byte)(user.FacilityCode));

      return buffer.ToArray();
    }

    /// <summary>
    /// Two-byte user ID after the command; reached through the UserData command type.
    /// </summary>
    private byte[] DeleteUser(ushort userID)
    {
      LastSentCommand = BoschCommand.DeleteUser;
      var buffer = BoschConverter.GetBytes(userID);
      return new byte[] {
        (byte)0x1, (byte)0x03, (byte)BoschCommand.DeleteUser,
        buffer[0], buffer[1]
      };
    }

    /// <summary>
    /// One-byte ID; ParseAuthorityLevel reads it back from offset 3.
    /// </summary>
    private byte[] GetAuthorityLevel(ushort authorityLevel)
    {
      LastSentCommand = BoschCommand.RequestAuthorityLevel;
      return new byte[]{
            0x1,
                0x02, // seriously?
                (byte) BoschCommand.RequestAuthorityLevel,
                (byte) authorityLevel
            };
    }

    #region Data Parsing
    /// <summary>
    /// A rejected text request still counts toward CompleteCounter so an Echo check can match; a
    /// rejected user request yields a placeholder UserInfo record and counts, and a rejected
    /// user-info request yields an empty credential record without counting. ProcessingQueue is
    /// cleared outside the try, so the queue moves on even if building the message throws.
    /// </summary>
    private void ParseNAK(byte[] dataToParse)
    {
      try
      {
        var results = new System.Text.StringBuilder();
        var currentCommand = LastSentCommand;
        var msg = new ISMessage();
        msg.ControllerID = _controllerID;
        msg.CommandType = ISCommandType.RequestData;
        msg.IPAddress = Address;
        msg.PointType = ISPoint.Controller;

        switch (currentCommand)
        {
          case BoschCommand.GetAreaText:
          case BoschCommand.GetDoorText:
          case BoschCommand.GetOutputText:
          case BoschCommand.GetPointText:
            CompleteCounter++;
            break;
          case BoschCommand.RequestUser:
            var reqUserID = BoschConverter.ToUInt16(_lastSentCommand, 3);
            // Same field order as ParseUser with empty name, group and PIN, then a 0 per area;
            // e.g. user 5 with 2 areas gives "UserInfo|5||||0|0|".
            results.Append("UserInfo|" + reqUserID + "||||");
            for (int x = 0; x < NumberOfAreas; x++)
              results.Append("0|");
            msg.results.Add(Guid.NewGuid().ToString(), results.ToString());
            CompleteCounter++;
            break;
          case BoschCommand.RequestUserInfo:
            var reqUserInfoID = BoschConverter.ToUInt16(_lastSentCommand, 3);
            msg.results.Add(Guid.NewGuid().ToString(), "UserCredentialInfo|" + reqUserInfoID + "||||||");
            break;
        }

        if (msg.results.Any())
          OnEventAvailable(new ISMessageArgs { message = msg });
      }
      catch (Exception e)
      {
        Logger.Instance.LogException(ISLoggingLevel.Normal, e);
      }
      ProcessingQueue = false;
    }

    /// <summary>
    /// Acknowledged set commands count toward CompleteCounter; any ACK releases the queue for the
    /// next frame.
    /// </summary>
    private void ParseACK(byte[] dataToParse)
    {
      var currentCommand = LastSentCommand;
      switch (currentCommand)
      {
        case BoschCommand.SetAreaText:
        case BoschCommand.SetOutputText:
        case BoschCommand.SetPointText:
        case BoschCommand.SetUser:
        case BoschCommand.SetSkedInfo:
          CompleteCounter++;
          break;
        case BoschCommand.SetPanelUTCDateTime:
          break;
      }
      ProcessingQueue = false;
    }

    /// <summary>
    /// Interprets a data reply according to LastSentCommand. The handshake chain runs panel info to
    /// passcode, passcode to capacities, and capacities to ControllerOnlineMessage. Text, Sked,
    /// user and authority-level replies count toward CompleteCounter, and the date/time and
    /// capacities parsers return strings sent as one message.
    /// </summary>
    private void ParseDataResponse(byte[] dataToParse) //ParseTypeData
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = EventMessages.Type252;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;
      string result = string.Empty;

      var parseEvents = false;
      var currentCommand = LastSentCommand;
      switch (currentCommand)
      {
        case BoschCommand.PanelInfo:
          ParsePanelInfo(dataToParse);
          SendUserPasscode(); // SEND USER ENTERED PASSCODE!!!
          break;
        case BoschCommand.Passcode:
          // A first payload byte of 1 means the passcode was accepted; any other value raises the
          // authentication error and no capacities request follows.
          if (dataToParse[3] == 1)
            GetPanelCapacities();
          else
            ControllerAuthenticationError();
          break;
        case BoschCommand.GetDateTime:
          LastDateTime = DateTime.Now;
          result = ParseDateTime(dataToParse);
          break;
        case BoschCommand.GetEventAsText:
          LastEventDateTime = DateTime.Now;
          ParseEventsText(dataToParse);
          break;
        case BoschCommand.GetEventAsRaw:
          LastEventDateTime = DateTime.Now;
          parseEvents = ParseEventsRaw(dataToParse);
          break;
        case BoschCommand.GetPanelCapacities:
          result = ParsePanelCapacities(dataToParse);
          ControllerOnlineMessage();
          break;
        case BoschCommand.GetAreaStatus:
          ParseAreaStatus(dataToParse);
          break;
        case BoschCommand.GetAreaText:
          ParseAreaText(dataToParse);
          CompleteCounter++;
          break;
        case BoschCommand.GetPointStatus:
          ParsePointStatus(dataToParse);
          break;
        case BoschCommand.GetPointText:
          ParsePointText(dataToParse);
          CompleteCounter++;
          break;
        case BoschCommand.GetOutputStatus:
          ParseOutputStatus(dataToParse);
          break;
        case BoschCommand.GetOutputText:
          ParseOutputText(dataToParse);
          CompleteCounter++;
          break;
        case BoschCommand.GetDoorStatus:
          ParseDoorStatus(dataToParse);
          break;
        case BoschCommand.GetDoorText:
          ParseDoorText(dataToParse);
          CompleteCounter++;
          break;
        case BoschCommand.GetConfiguredDoors:
          ParseConfiguredDoors(dataToParse);
          break;
        case BoschCommand.RequestSkedInfo:
          ParseSkedInfo(dataToParse);
          CompleteCounter++;
          break;
        case BoschCommand.RequestUser:
          ParseUser(dataToParse);
          CompleteCounter++;
          break;
        case BoschCommand.RequestUserInfo:
          ParseUserInfo(dataToParse);
          break;
        case BoschCommand.SetUser:
          Logger.Instance.LoggerWrite(ISLoggingLevel.VerboseHidden, "???");
          break;

        case BoschCommand.RequestAuthorityLevel:
          CompleteCounter++;
          ParseAuthorityLevel(dataToParse);
          break;

        case BoschCommand.RequestBypassedPoint:
          ParseBypassedPoint(dataToParse);
          break;
      }

      if (result != string.Empty)
        msg.results.Add(Guid.NewGuid().ToString(), result);

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });

      // A non-empty event batch triggers the next poll straight on the socket, refreshing both
      // timestamps and leaving ProcessingQueue set, so batches drain back to back until the panel
      // reports zero events.
      if (parseEvents)
      {
        LastSentCommandDateTime = DateTime.Now;
        LastEventDateTime = DateTime.Now;
        _socket.Enqueue(GetEventsRaw());
        return;
      }
      ProcessingQueue = false;
    }

    /// <summary>
    /// Releases the queue without interpreting the payload.
    /// </summary>
    private void ParseDataResponse2(byte[] dataToParse) //ParseTypeData
    {
      var dataLength = dataToParse[1];

      ProcessingQueue = false;
    }

    /// <summary>
    /// Payload: byte 3 is the event count, bytes 4 to 7 the sequence number, and records start at
    /// offset 8 with a 16-byte stride for the first two listed models and 24 for all others.
    /// Returns true when the count is above zero so ParseDataResponse polls again.
    /// </summary>
    private bool ParseEventsRaw(byte[] dataToParse) //ParseType404
    {
      var sendNext = false;

      try
      {
        var msg = new ISMessage();
        msg.ControllerID = _controllerID;
        msg.CommandType = EventMessages.Type252;
        msg.IPAddress = Address;
        msg.PointType = ISPoint.Controller;
        var messages = dataToParse[3];
        sendNext = messages > 0;
        var lastSequenceNum = BoschConverter.ToUInt32(dataToParse, 4);
        var jump = 0x0;
        switch (BoschPanelModel)
        {
          case BoschPanelType.D7412GV4:
          case BoschPanelType.D9412GV4:
            jump = 0x10;
            break;
          case BoschPanelType.B3512:
          case BoschPanelType.B4512:
          case BoschPanelType.B5512:
          case BoschPanelType.B6512:
          case BoschPanelType.B8512G:
          case BoschPanelType.B9512G:
          default:
            jump = 0x18;
            break;
        }
        for (int i = 0; i < messages; i++)
        {
          // Within a record: channel, point, two codes and area at two bytes each, then the
          // timestamp; e.g. with a 24-byte stride record 1 begins at 32 and its timestamp at 42.
          // The channel is padded to three digits, so 7 becomes "BH007".
          ushort secChannel = BoschConverter.ToUInt16(dataToParse, i * jump + 8);
          ushort pointNum = BoschConverter.ToUInt16(dataToParse, i * jump + 10);
          ushort code1 = BoschConverter.ToUInt16(dataToParse, i * jump + 12);
          ushort code2 = BoschConverter.ToUInt16(dataToParse, i * jump + 14);
          ushort areaNumber = BoschConverter.ToUInt16(dataToParse, i * jump + 16);
          var time = BoschConverter.BoschTimestampToDateTime(dataToParse, i * jump + 18);

          string results = string.Format("BH{0}|{1}|{2}|{3}|{4}|{5}", secChannel.ToString("D3"), time.ToString("MMM dd, yyyy HH:mm:ss:fff"), pointNum, code1, code2, areaNumber);

          msg.results.Add(Guid.NewGuid().ToString(), results);
        }
        // The count is added to the received sequence number and written to the ini store before
        // the field is updated, so the next poll and a later reconnect both resume from it.
        lastSequenceNum += messages;
        _iniFile.IniWriteValue("SeqEvent", Address, lastSequenceNum.ToString());
        LastEventSequenceNumber = lastSequenceNum;
        if (msg.results.Count > 0)
          OnEventAvailable(new ISMessageArgs { message = msg });
      }
      catch (Exception e)
      {
        Logger.Instance.LogException(ISLoggingLevel.Normal, e);
      }

      return sendNext;
    }

    /// <summary>
    /// Splits the payload from offset 8 into ASCII strings at each zero byte, one result per
    /// string; text after the last zero is not emitted. The sequence number is advanced and stored
    /// as in ParseEventsRaw.
    /// </summary>
    private void ParseEventsText(byte[] dataToParse) //ParseType405 : Not called
    {
      try
      {
        var msg = new ISMessage();
        msg.ControllerID = _controllerID;
        msg.CommandType = EventMessages.Type252;
        msg.IPAddress = Address;
        msg.PointType = ISPoint.Controller;

        var messages = dataToParse[3];
        var lastSequenceNum = BoschConverter.ToUInt32(dataToParse, 4);
        var start = 8;
        for (int i = 8; i < dataToParse.Length; i++)
        {
          if (dataToParse[i] == 0)
          {
            msg.results.Add(Guid.NewGuid().ToString(), System.Text.Encoding.ASCII.GetString(dataToParse, start, (i - start)));
            start = i + 1;
          }
        }
        lastSequenceNum += messages;

        _iniFile.IniWriteValue("SeqEvent", Address, lastSequenceNum.ToString());
        LastEventSequenceNumber = lastSequenceNum;
        OnEventAvailable(new ISMessageArgs { message = msg });
      }
      catch (Exception e)
      {
        Logger.Instance.LogException(ISLoggingLevel.Normal, e);
      }
    }

    /// <summary>
    /// Byte 3 is the model; bytes 4 to 15 are three version groups of four bytes, each formatted as
    /// "a.b.cd", so bytes 1, 2, 3, 4 read as "1.2.34".
    /// </summary>
    private void ParsePanelInfo(byte[] dataToParse) //ParseType253
    {
      BoschPanelModel = (BoschPanelType)dataToParse[3];
      RPSProtocolVersion = string.Format("{0}.{1}.{2}{3}", dataToParse[4], dataToParse[5], dataToParse[6],
          dataToParse[7]);
      AutomationVersion = string.Format("{0}.{1}.{2}{3}", dataToParse[8], dataToParse[9], dataToParse[10],
          dataToParse[11]);
      ExecuteProtocolVersion = string.Format("{0}.{1}.{2}{3}", dataToParse[12], dataToParse[13], dataToParse[14],
          dataToParse[15]);

      byte statusByte1 = dataToParse[16];
    }

    /// <summary>
    /// Bytes 3 to 7 are month, day, year past 2000, hour and minute; an out-of-range value makes
    /// the DateTime constructor throw, which DataReceived catches and logs.
    /// </summary>
    private string ParseDateTime(byte[] dataToParse) //ParseType318
    {
      var result = string.Empty;
      var month = dataToParse[3];
      var day = dataToParse[4];
      var year = 2000 + dataToParse[5]; //+2000
      var hour = dataToParse[6];
      var minute = dataToParse[7];

      var dateTime = new DateTime(year, month, day, hour, minute, 0);
      result = string.Format("SE009|{0}|{1}|CONTROLLER|||", dateTime.ToString("MMM dd, yyyy HH:mm:ss"), this.ControllerID);

      return result;
    }

    /// <summary>
    /// Reads four two-byte counts at offsets 4 to 11 and one-byte keypad and door counts at 12 and
    /// 13, then builds the SE007 record. The Sked count comes from a fixed per-model table; models
    /// with no entry keep the previous value, and only one model sets NumberOfAuthorityLevels.
    /// </summary>
    private string ParsePanelCapacities(byte[] dataToParse) //ParseType336
    {
      var result = string.Empty;
      NumberOfAreas = BoschConverter.ToUInt16(dataToParse, 4);
      NumberOfPoints = BoschConverter.ToUInt16(dataToParse, 6);
      NumberOfOutputs = BoschConverter.ToUInt16(dataToParse, 8);
      NumberOfUsers = BoschConverter.ToUInt16(dataToParse, 10);
      NumberOfKeypads = dataToParse[12];
      NumberOfDoors = dataToParse[13];

      result = string.Format("SE007|{0}|{1}|{2}|{3}|{4}|{5}|{6}|{7}|{8}|{9}|{10}|{11}|{12}|",
          DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"),
          this.ControllerID, this.Address, this.BoschPanelModel, this.RPSProtocolVersion,
          this.AutomationVersion, this.ExecuteProtocolVersion, NumberOfAreas, NumberOfPoints, NumberOfOutputs, NumberOfUsers, NumberOfKeypads, NumberOfDoors);

      switch (BoschPanelModel)
      {
        case BoschPanelType.D7412GV4:
          NumberOfSkeds = 40;
          break;
        case BoschPanelType.D9412GV4:
          NumberOfSkeds = 64;
          break;
        case BoschPanelType.B3512:
          NumberOfSkeds = 1;
          break;
        case BoschPanelType.B4512:
          NumberOfSkeds = 5;
          break;
        case BoschPanelType.B5512:
          NumberOfSkeds = 5;
          break;
        case BoschPanelType.B6512:
          NumberOfSkeds = 5;
          break;
        case BoschPanelType.B8512G:
          NumberOfSkeds = 40;
          break;
        case BoschPanelType.B9512G:
          NumberOfSkeds = 80;
          NumberOfAuthorityLevels = 15;
          break;
        case BoschPanelType.B3512E:
          break;
        case BoschPanelType.B4512E:
          break;
        case BoschPanelType.B5512E:
          break;
        case BoschPanelType.B6512E:
          break;
      }

      return result;
    }

    private void ParseAreaStatus(byte[] dataToParse) //ParseType383
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      // Payload size after the type byte, which decides between 3-byte records (area and status)
      // and 5-byte records that add a two-byte behind-door value.
      ushort dataLength = (ushort)(dataToParse[1] - 1); //Don't count the command in the length

      // Panel is setup to non supervisor... can only read area number and status byte
      if (dataLength % 3 == 0 && (dataLength % 5 != 0 || dataLength / 3 == NumberOfAreas))
      {
        for (int i = 0; i < dataLength / 3; i++)
        {
          ushort areaNum = BoschConverter.ToUInt16(dataToParse, (i * 3) + 3);
          byte areaStatus = dataToParse[(i * 3) + 5];
          msg.results.Add(Guid.NewGuid().ToString(), string.Format("AreaStatus|{0}|{1}||||", areaNum, areaStatus));
        }
      }
      // Panel is setup supervisor, can read area number and status byte and behind door status
      else if (dataLength % 5 == 0)
      {
        for (int i = 0; i < dataLength / 5; i++)
        {
          ushort areaNum = BoschConverter.ToUInt16(dataToParse, (i * 5) + 3);
          byte areaStatus = dataToParse[(i * 5) + 5];
          ushort behindDoor = BoschConverter.ToUInt16(dataToParse, (i * 5) + 6);
          msg.results.Add(Guid.NewGuid().ToString(), string.Format("AreaStatus|{0}|{1}|{2}|||", areaNum, areaStatus, behindDoor));
        }
      }

      // Raised even when no record layout matched, so the message may carry no results.
      OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParseAreaText(byte[] dataToParse)
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      // The reply holds only text, so the area ID is taken from offset 3 of the request bytes; NUL
      // padding is stripped from the text.
      var id = BoschConverter.ToUInt16(_lastSentCommand, 3);

      var str = System.Text.Encoding.ASCII.GetString(dataToParse, 3, dataToParse.Length - 3);
      msg.results.Add(Guid.NewGuid().ToString(), string.Format("AreaText|{0}|true|{1}|||", id, str.Replace("\0", "")));

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParsePointStatus(byte[] dataToParse) //ParseType392
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      // Three-byte records of point number and status follow the type byte; leftover bytes that do
      // not fill a record are ignored.
      var numberOfAreas = (dataToParse[1] - 1) / 3;
      for (int i = 0; i < numberOfAreas; i++)
      {
        ushort pointNum = BoschConverter.ToUInt16(dataToParse, (i * 3) + 3);
        byte status = dataToParse[(i * 3) + 5];
        msg.results.Add(Guid.NewGuid().ToString(), string.Format("PointStatus|{0}|{1}|||", pointNum, status));
      }

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParsePointText(byte[] dataToParse)
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      // As with area text, the point ID comes from the request bytes.
      var id = BoschConverter.ToUInt16(_lastSentCommand, 3);

      var str = System.Text.Encoding.ASCII.GetString(dataToParse, 3, dataToParse.Length - 3);
      msg.results.Add(Guid.NewGuid().ToString(), string.Format("PointText|{0}|true|{1}||", id, str.Replace("\0", "")));

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParseBypassedPoint(byte[] dataToParse)
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;
      var num = dataToParse[1]; //length #points (* 2) +3
      // Every two bytes after the type byte is one bypassed point number; an empty list raises
      // nothing.
      for (int i = 0; (i * 2) + 3 < dataToParse.Length; i++)
        msg.results.Add(Guid.NewGuid().ToString(), string.Format("BypassedPoint|{0}|||||", BoschConverter.ToUInt16(dataToParse, (i * 2) + 3)));

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParseOutputStatus(byte[] dataToParse) //ParseType373
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      // Each payload byte is a bitmap of eight outputs, high bit first: byte i covers outputs 8i+1
      // to 8i+8, so a first byte of 0xA0 reports outputs 1 and 3 as 1 and the other six as 0.
      // Every bit gets a record, set or not.
      int numberOfOutputs = dataToParse[1] - 1;
      for (int i = 0; i < numberOfOutputs; i++)
      {
        byte outputByte = dataToParse[i + 3];
        string results = string.Empty;
        results = ((outputByte & 0x80) == 0x80 ? string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 1, 1) : string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 1, 0));
        msg.results.Add(Guid.NewGuid().ToString(), results);

        results = ((outputByte & 0x40) == 0x40 ? string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 2, 1) : string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 2, 0));
        msg.results.Add(Guid.NewGuid().ToString(), results);

        results = ((outputByte & 0x20) == 0x20 ? string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 3, 1) : string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 3, 0));
        msg.results.Add(Guid.NewGuid().ToString(), results);

        results = ((outputByte & 0x10) == 0x10 ? string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 4, 1) : string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 4, 0));
        msg.results.Add(Guid.NewGuid().ToString(), results);

        results = ((outputByte & 0x08) == 0x08 ? string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 5, 1) : string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 5, 0));
        msg.results.Add(Guid.NewGuid().ToString(), results);

        results = ((outputByte & 0x04) == 0x04 ? string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 6, 1) : string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 6, 0));
        msg.results.Add(Guid.NewGuid().ToString(), results);

        results = ((outputByte & 0x02) == 0x02 ? string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 7, 1) : string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 7, 0));
        msg.results.Add(Guid.NewGuid().ToString(), results);

        results = ((outputByte & 0x01) == 0x01 ? string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 8, 1) : string.Format("OutputStatus|{0}|{1}|||", (i * 8) + 8, 0));
        msg.results.Add(Guid.NewGuid().ToString(), results);
      }

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParseOutputText(byte[] dataToParse)
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      // As with area text, the output ID comes from the request bytes.
      var id = BoschConverter.ToUInt16(_lastSentCommand, 3);

      var str = System.Text.Encoding.ASCII.GetString(dataToParse, 3, dataToParse.Length - 3);
      msg.results.Add(Guid.NewGuid().ToString(), string.Format("OutputText|{0}|true|{1}||", id, str.Replace("\0", "")));

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParseConfiguredDoors(byte[] dataToParse) //ParseType
    {
      var configuredDoors = new List<byte>();
      // Decodes the door bitmap high bit first, so 0x60 in the first byte gives doors 2 and 3,
      // then queues a DoorStatus request for exactly those doors.
      var numberOfOutputs = dataToParse[1] - 1;
      for (int i = 0; i < numberOfOutputs; i++)
      {
        var by = dataToParse[i + 3];
        if ((by & 0x80) == 0x80)
          configuredDoors.Add((byte)((i * 8) + 1));
        if ((by & 0x40) == 0x40)
          configuredDoors.Add((byte)((i * 8) + 2));
        if ((by & 0x20) == 0x20)
          configuredDoors.Add((byte)((i * 8) + 3));
        if ((by & 0x10) == 0x10)
          configuredDoors.Add((byte)((i * 8) + 4));
        if ((by & 0x08) == 0x08)
          configuredDoors.Add((byte)((i * 8) + 5));
        if ((by & 0x04) == 0x04)
          configuredDoors.Add((byte)((i * 8) + 6));
        if ((by & 0x02) == 0x02)
          configuredDoors.Add((byte)((i * 8) + 7));
        if ((by & 0x01) == 0x01)
          configuredDoors.Add((byte)((i * 8) + 8));
      }

      var cDoors = new ISCommand(ControllerID, 0x0);

      var dStatus = new ISCommand(ControllerID, 0x0);
      dStatus.CommandType = ISCommandType.RequestData;
      dStatus.IPAddress = Address;
      dStatus.Parameters.Add("DataRequestType", "DoorStatus");
      dStatus.Parameters.Add("ConfiguredDoors", configuredDoors);
      QueueCommand(dStatus);
    }

    private void ParseDoorStatus(byte[] dataToParse)
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      // Two-byte records of door number and status follow the type byte.
      var numberOfDoors = (dataToParse[1] - 1) / 2;
      for (int i = 0; i < numberOfDoors; i++)
      {
        byte doorNum = dataToParse[(i * 2) + 3];
        byte statusB = dataToParse[(i * 2) + 4];
        msg.results.Add(Guid.NewGuid().ToString(), string.Format("DoorStatus|{0}|{1}|||", doorNum, statusB));
      }
      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParseDoorText(byte[] dataToParse)
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      // GetDoorText sends a one-byte ID, so only byte 3 of the request is read.
      var id = _lastSentCommand[3];

      var str = System.Text.Encoding.ASCII.GetString(dataToParse, 3, dataToParse.Length - 3);
      msg.results.Add(Guid.NewGuid().ToString(), string.Format("DoorText|{0}|true|{1}||", id, str.Replace("\0", "")));

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParseSkedInfo(byte[] dataToParse)
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;
      string print = string.Empty;
      foreach (byte b in dataToParse)
        print = print + b.ToString("X2") + " ";
      // Fields from offset 3 are enabled, holiday bits, day bits, month, day of month, hour,
      // minutes and editable; the ID comes from the request bytes.
      var skedID = _lastSentCommand[3];
      var enabled = dataToParse[3] > 0;
      var holiday = dataToParse[4];
      var day = dataToParse[5];
      var month = dataToParse[6];
      var dayOfMonth = dataToParse[7];
      var hour = dataToParse[8];
      var minutes = dataToParse[9];
      var editable = dataToParse[10] > 0;
      msg.results.Add(Guid.NewGuid().ToString(), string.Format("SkedInfo|{0}|{1}|{2}|{3}|{4}|{5}|{6}|{7}|{8}|", skedID, enabled, holiday, day, month, dayOfMonth, hour, minutes, editable));

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParseUser(byte[] dataToParse)
    {
      var results = new System.Text.StringBuilder();
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      // Payload: two ID bytes, group, four packed PIN bytes, a name of up to 32 bytes ended by a
      // zero, then one authority byte per area.
      int nameLength = 32;
      var userID = BoschConverter.ToUInt16(dataToParse, 3);
      var userGroup = dataToParse[5];
      var pin = dataToParse[6].ToString("X2")
                + dataToParse[7].ToString("X2")
                + dataToParse[8].ToString("X2")
                + dataToParse[9].ToString("X2");
      string username;
      // The first zero byte ends the name; with no zero in 32 bytes the name is 32 long. Example:
      // "Ann" has its zero at 13, so area bytes start at 14.
      for (int i = 0; i < 32; i++)
      {
        if (dataToParse[10 + i] == 0x00)
        {
          nameLength = i;
          break;
        }
      }
      username = System.Text.Encoding.ASCII.GetString(dataToParse, 10, nameLength);
      results.Append("UserInfo|");
      results.Append(userID + "|");
      results.Append(username.Replace("\0", "") + "|");
      results.Append(userGroup + "|");
      // Hex text with the F padding removed, so 12 34 FF FF reads back as "1234".
      results.Append(pin.ToUpper().Replace("F", "") + "|");
      for (int i = 10 + nameLength + 1; i < dataToParse.Length; i++)
        results.Append(dataToParse[i] + "|");

      msg.results.Add(Guid.NewGuid().ToString(), results.ToString());

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParseUserInfo(byte[] dataToParse)
    {
      var results = new System.Text.StringBuilder();
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      // Reads ID, the byte at 6, bytes 7 to 10 as hex text, facility code at 11, the card number
      // from bytes 12 to 15 reordered as 13, 12, 15, 14 before conversion, and byte 16; the frame
      // needs at least 17 bytes.
      var userID = BoschConverter.ToUInt16(dataToParse, 3);
      var supervisory = dataToParse[6];
      var unknownVals = dataToParse[7].ToString("X2")
        + dataToParse[8].ToString("X2")
        + dataToParse[9].ToString("X2")
        + dataToParse[10].ToString("X2");
      var facilityCode = dataToParse[11];
      var unknownValOther = dataToParse[12].ToString("X2")
        + dataToParse[13].ToString("X2")
        + dataToParse[14].ToString("X2")
        + dataToParse[15].ToString("X2")
        + dataToParse[16].ToString("X2");
      var cardNumber = BoschConverter.ToUInt32(new[] { dataToParse[13], dataToParse[12], dataToParse[15], dataToParse[14] }, 0);
      var langSecondary = dataToParse[16];
      results.Append("UserCredentialInfo|");
      results.Append(userID + "|");
      results.Append(supervisory + "|");
      results.Append(unknownVals + "|");
      results.Append(facilityCode.ToString() + "|");
      results.Append(langSecondary.ToString() + "|");
      results.Append(cardNumber.ToString() + "|");
      msg.results.Add(Guid.NewGuid().ToString(), results.ToString());

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }

    private void ParseAuthorityLevel(byte[] dataToParse)
    {
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = ISCommandType.RequestData;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      var id = _lastSentCommand[3];

      // The payload after the type byte is written as uppercase hex with no separators, so bytes
      // 0A FF become "0AFF".
      var str = System.BitConverter.ToString(dataToParse, 3, dataToParse.Length - 3).Replace("-", "");

      var theString = string.Format("AuthorityLevel|{0}|{1}||||", id, str);

      msg.results.Add(Guid.NewGuid().ToString(), theString);

      if (msg.results.Any())
        OnEventAvailable(new ISMessageArgs { message = msg });
    }
    #endregion
    #region Messages

    /// <summary>
    /// Raises PO004 and marks the panel offline without closing the socket; Online stays false, so
    /// queued commands are held.
    /// </summary>
    protected void ControllerAuthenticationError()
    {
      var error =
        string.Format("PO004|{0}|{1}|{2}||", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), ControllerID, Address);

      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = EventMessages.Type252;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      msg.results.Add(Guid.NewGuid().ToString(), error);
      Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, error);
      Online = false;

      OnEventAvailable(new ISMessageArgs { message = msg });
    }

    /// <summary>
    /// Reloads the stored sequence number (TryParse leaves 0 when the entry is missing or
    /// unreadable), raises PO001 and sets Online, then queues the initial refresh: area status,
    /// point status batches, output status, configured doors (whose reply queues door status) and
    /// bypassed points.
    /// </summary>
    protected override void ControllerOnlineMessage()
    {
      uint seqNum = 0;
      uint.TryParse(_iniFile.IniReadValue("SeqEvent", Address), out seqNum);
      LastEventSequenceNumber = seqNum;
      var online = string.Format("PO001|{0}|{1}|{2}||", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"), ControllerID, Address);
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = EventMessages.Type252;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      msg.results.Add(Guid.NewGuid().ToString(), online);
      Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, online);
      Online = true;

      OnEventAvailable(new ISMessageArgs { message = msg });

      var cmdInitialArea = new ISCommand(ControllerID, 0x0);
      cmdInitialArea.CommandType = ISCommandType.RequestData;
      cmdInitialArea.IPAddress = Address;
      cmdInitialArea.Parameters.Add("DataRequestType", "AreaStatus");
      QueueCommand(cmdInitialArea);

      // One batch per 66 points, inclusive bound; e.g. 200 points give batches starting at 1, 67,
      // 133 and 199.
      for (int i = 0; i <= (NumberOfPoints / 66); i++)
      {
        var cmdInitialPoints = new ISCommand(ControllerID, 0x0);
        cmdInitialPoints.CommandType = ISCommandType.RequestData;
        cmdInitialPoints.IPAddress = Address;
        cmdInitialPoints.Parameters.Add("DataRequestType", "PointStatus");
        cmdInitialPoints.Parameters.Add("StartingPoint", (ushort)((i * 66) + 1));
        QueueCommand(cmdInitialPoints);
      }

      var stOutputs = new ISCommand(ControllerID, 0x0);
      stOutputs.CommandType = ISCommandType.RequestData;
      stOutputs.IPAddress = Address;
      stOutputs.Parameters.Add("DataRequestType", "OutputStatus");
      QueueCommand(stOutputs);

      var cDoors = new ISCommand(ControllerID, 0x0);
      cDoors.CommandType = ISCommandType.RequestData;
      cDoors.IPAddress = Address;
      cDoors.Parameters.Add("DataRequestType", "ConfiguredDoors");
      QueueCommand(cDoors);

      var getBypassed = new ISCommand(ControllerID, 0x0);
      getBypassed.CommandType = ISCommandType.RequestData;
      getBypassed.IPAddress = Address;
      getBypassed.Parameters.Add("DataRequestType", "RequestBypassedPoint");
      QueueCommand(getBypassed);
    }

    /// <summary>
    /// The record is always logged, but raised only on the change from online to offline, so
    /// repeated disconnects do not raise duplicate PO003 events.
    /// </summary>
    protected override void ControllerOfflineMessage()
    {
      var offline = string.Format("PO003|{0}|{1}|{2}||",
        DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss"),
       ControllerID, Address);
      var msg = new ISMessage();
      msg.ControllerID = _controllerID;
      msg.CommandType = EventMessages.Type252;
      msg.IPAddress = Address;
      msg.PointType = ISPoint.Controller;

      msg.results.Add(Guid.NewGuid().ToString(), offline);
      Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, offline);
      if (Online)
      {
        Online = false;

        OnEventAvailable(new ISMessageArgs { message = msg });
      }
    }

    #endregion

    // Panels present self-signed certificates, so certificate errors are reported but accepted.
    protected virtual bool CertificateValidationCallback(object sender, X509Certificate certificate,
        X509Chain chain, SslPolicyErrors sslPolicyErrors)
    {
      if (sslPolicyErrors == SslPolicyErrors.None)
        return true;
      Console.WriteLine("Certificate error: {0}", sslPolicyErrors);

      return true;
    }
  }
}
