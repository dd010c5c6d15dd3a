/*
 * Shared base for hardware controllers. Commands go into a concurrent FIFO queue through
 * QueueCommand, and the subclass drains it through NeedsProcessQueue, ProcessQueues and
 * ProcessSingleCommand. Status changes become UEventArgs that RaiseEvent appends to
 * ControllerEvents before it fires EventAvailable, so a listener can dequeue them there. The
 * RaiseSingleEvent overloads all fall into the eight-argument form, where DateTime.MinValue stands
 * for "now". GetSequenceID hands out non-zero 16-bit message numbers from the shared _messageID
 * counter.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace UCommon.Base
{
    public abstract class UBaseController
    {
        public event EventHandler EventAvailable;
        public event EventHandler CommandComplete;
        public event EventHandler DebugMessageAvailable;

        protected ushort _messageID = 1;

        /// <summary>
        /// Resolved through LogManager on every access, and named after the runtime type, so each
        /// subclass logs under its own full name.
        /// </summary>
        protected NLog.ILogger Logger => NLog.LogManager.GetLogger("DraroNex." + this.GetType().FullName);
        /// <summary>
        /// Consumers dequeue from this queue. RaiseEvent enqueues before raising EventAvailable, so
        /// a handler always finds the new event already in the queue.
        /// </summary>
        public ConcurrentQueue<UEventArgs> ControllerEvents { get; } = new ConcurrentQueue<UEventArgs>();
        public string Address { get; protected set; }
        public virtual int Port { get { return _port; } set { _port = value; } }
        public uint ControllerID { get; protected set; }
        public int DriverID { get; protected set; }

        public List<UProperty> Propeties = new List<UProperty>();

        protected Socket _client = null;
        protected byte ConnectionType { get; set; } = 4;
        protected bool Connected { get; set; } = false;
        /// <summary>
        /// True only when ConnectionType is 7; with the default of 4 it is false.
        /// </summary>
        protected bool ClientIP => ConnectionType == 7;
        protected System.AsyncCallback _receivedCallback;
        
        protected bool _processingQueue = false;
        protected int _port = 0;
        protected int _heartbeatInterval;
        
        protected object _syncLock = new object();
        protected ManualResetEvent ProcessingCommands { get; } = new ManualResetEvent(false);
        protected object _processingCommandsLock = new object();
        protected object _commandListLock = new object();
        protected ushort _messageIDToWaitFor = 0;


        protected NLog.ILogger ConsoleLogger { get { return NLog.LogManager.GetLogger("Console"); } }
        protected ConcurrentQueue<UCommand> _commandQueue = null;

        public abstract void Disconnect();
        public abstract void Connect();
        public abstract bool NeedsProcessQueue();
        public abstract void ProcessQueues();
        protected abstract void ProcessSingleCommand(UCommand cmd);
        protected abstract void SubcontrollerOnlineMessage(uint subcontroller);

        protected UBaseController()
        {
            _commandQueue = new ConcurrentQueue<UCommand>();
        }

        /// <summary>
        /// Appends to the tail of the shared queue, which the subclass drains in ProcessQueues.
        /// </summary>
        public void QueueCommand(UCommand cmd, bool isPriority = false)
        {
            _commandQueue.Enqueue(cmd);
        }

        /// <summary>
        /// Builds a 12-byte buffer of three uints in machine byte order: an enable flag of 1, the
        /// idle time before the first probe, and the probe interval. This is the keep-alive
        /// structure that IOControlCode.KeepAliveValues expects, with times in milliseconds.
        /// _client must already hold a socket.
        /// </summary>
        protected void SetKeepAlive(uint timeBeforeFirstKeepAlive, uint interval)
        {
            uint dummy = 1; //whether to enable keep-alive
            List<byte> inOptionValues = new List<byte>();

            foreach (var byteval in BitConverter.GetBytes(dummy))
                inOptionValues.Add(byteval);

            foreach (var byteval in BitConverter.GetBytes(timeBeforeFirstKeepAlive))
                inOptionValues.Add(byteval);

            foreach (var byteval in BitConverter.GetBytes(interval))
                inOptionValues.Add(byteval);

            // IOControl requires an output buffer even though this control code returns nothing in
            // it.
            byte[] outOptionValues = BitConverter.GetBytes((int)0); //Not used for input;

            _client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, true);
            _client.IOControl(IOControlCode.KeepAliveValues, inOptionValues.ToArray(), outOptionValues);
        }

        /// <summary>
        /// Reports the controller itself as online with code PO001 and the current time;
        /// SubControllerID keeps its default.
        /// </summary>
        protected virtual void ControllerOnlineMessage()
        {
            DateTime evtTime = DateTime.Now;
            UEventArgs fe = new UEventArgs();
            fe.ControllerID = ControllerID;
            fe.IPAddress = Address;
            fe.Source = EventSource.Controller;
            fe.EventCode = "PO001";
            fe.EventTime = evtTime;
            RaiseEvent(fe);
        }

        /// <summary>
        /// Exceptions are logged rather than thrown, so a failure here cannot break the disconnect
        /// path that calls it. SubControllerID is set to 0 explicitly.
        /// </summary>
        protected virtual void ControllerOfflineMessage()
        {
            try
            {
                DateTime evtTime = DateTime.Now;
                UEventArgs fe = new UEventArgs();
                fe.ControllerID = ControllerID;
                fe.IPAddress = Address;
                fe.Source = EventSource.Controller;
                fe.ControllerID = ControllerID;
                fe.SubControllerID = 0;
                fe.EventTime = evtTime;
                fe.EventCode = "PO003";
                RaiseEvent(fe);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        protected virtual void SubcontrollerOfflineMessage(uint subcontroller)
        {
            SubcontrollerOfflineMessage(subcontroller, DateTime.MinValue);
        }
        /// <summary>
        /// A DateTime.MinValue time is replaced by the current time. The subcontroller number fills
        /// both SubControllerID and DeviceID, and code DO899 marks it offline.
        /// </summary>
        protected virtual void SubcontrollerOfflineMessage(uint subcontroller, DateTime evtDateTime)
        {
            if (evtDateTime == DateTime.MinValue) evtDateTime = DateTime.Now;

            UEventArgs fe = new UEventArgs
            {
                ControllerID = ControllerID,
                SubControllerID = subcontroller,
                IPAddress = Address,
                DeviceID = subcontroller,
                Source = EventSource.SubController,
                EventCode = "DO899",
                EventTime = evtDateTime
            };
            RaiseEvent(fe);
        }

        /// <summary>
        /// Pre-increments the counter, so the first call returns 2 because the field starts at 1.
        /// On wrap, 65535 overflows to 0, which is skipped, so the call returns 1; 0 is never
        /// handed out.
        /// </summary>
        protected ushort GetSequenceID()
        {
            _messageID++;
            if (_messageID == 0) _messageID++;
            return _messageID;
        }

        /// <summary>
        /// Expects a UEventArgs. The event is enqueued and traced with the queue length before
        /// EventAvailable fires.
        /// </summary>
        protected virtual void RaiseEvent(EventArgs e)
        {
            UEventArgs tmpE = e as UEventArgs;
            ControllerEvents.Enqueue(e as UEventArgs);
            ConsoleLogger.Trace($"Controller {ControllerID} - Queueing Event - EventCode : [{tmpE.EventCode}] - EventId : [{tmpE.EventID}] - Queue Count : [{ControllerEvents.Count}]");
            if (EventAvailable != null)
                EventAvailable(this, e);
        }

        protected virtual void OnDebugEventAvailable(EventArgs e)
        {
            if (DebugMessageAvailable != null)
                DebugMessageAvailable(this, e);
        }

        protected virtual void OnCommandComplete(EventArgs e) {
            if (CommandComplete != null)
                CommandComplete(this, e);
        }


        /// <summary>
        /// Convenience form with no data1 (string.Empty) and no time (DateTime.MinValue, which
        /// becomes now below).
        /// </summary>
        protected virtual void RaiseSingleEvent(uint controllerId, uint subcontrollerId, uint deviceId, EventSource eventSource, string eventCode, string data2)
        {
            RaiseSingleEvent(controllerId, subcontrollerId, deviceId, eventSource, eventCode, string.Empty, data2, DateTime.MinValue);
        }

        protected virtual void RaiseSingleEvent(uint controllerId, uint subcontrollerId, uint deviceId, EventSource eventSource, string eventCode, string data1, string data2)
        {
            RaiseSingleEvent(controllerId, subcontrollerId, deviceId, eventSource, eventCode, data1, data2, DateTime.MinValue);
        }

        protected virtual void RaiseSingleEvent(uint controllerId, uint subcontrollerId, uint deviceId, EventSource eventSource, string eventCode, string data2, DateTime evtTime)
        {
            RaiseSingleEvent(controllerId, subcontrollerId, deviceId, eventSource, eventCode, string.Empty, data2, evtTime);
        }

        /// <summary>
        /// All overloads end here. IPAddress is not set on these events, unlike the online and
        /// offline messages.
        /// </summary>
        protected virtual void RaiseSingleEvent(uint controllerId, uint subcontrollerId, uint deviceId, EventSource eventSource, string eventCode, string data1, string data2, DateTime evtTime)
        {

            // DateTime.MinValue is the "no time given" marker; any other value, such as a
            // timestamp reported by the device, is kept as is.
            DateTime evtDateTime = evtTime == DateTime.MinValue ? DateTime.Now : evtTime;

            UEventArgs fe = new UEventArgs();
            fe.EventTime = evtDateTime;
            fe.ControllerID = controllerId;
            fe.SubControllerID = subcontrollerId;
            fe.DeviceID = deviceId;
            fe.EventCode = eventCode;
            fe.Source = eventSource;
            fe.Data1 = data1;
            fe.Data2 = data2;
            RaiseEvent(fe);
        }
    }
}
