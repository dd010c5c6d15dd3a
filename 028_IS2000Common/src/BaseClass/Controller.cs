/*
 * Abstract base for a controller reached over a raw Socket. It owns the socket, a queue of pending
 * ISCommand objects and several lock objects. Derived classes implement connecting, queue
 * processing, sending, resending and online/offline reporting. They raise results to subscribers
 * through OnEventAvailable. SetKeepAlive needs _client to hold a created socket before it is
 * called. GetSequenceID hands out nonzero 16-bit message IDs from the shared _messageID counter.
 */
using IS2000Common.Enums;
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;


namespace IS2000Common.BaseClass
{
    public abstract class Controller
    {
        /// <summary>
        /// Starts at 1, so the first GetSequenceID call returns 2.
        /// </summary>
        protected ushort _messageID = 1;
        protected Socket _client;
        protected object _syncLock = new object();
        protected object _responseQueueLock = new object();
        protected object _processingCommandsLock = new object();
        protected object _commandListLock = new object();
        protected AsyncCallback _receivedCallback;        
        protected bool _validController;
        protected bool _processingQueue;
        protected int _heartbeatInterval;
        protected uint _controllerID;
        protected ushort _messageIDToWaitFor;
        protected Queue<ISCommand> _commandQueue;

        public string Address { get; protected set; }
        public uint ControllerID
        {
            get
            {
                return _controllerID;
            }
            protected set
            {
                _controllerID = value;
            }
        }

        public bool ProcessingQueue
        {
            get
            {
                // Reads and writes go through _syncLock, so a queue-processing thread and a
                // polling thread see a consistent flag.
                lock(_syncLock)
                {
                    return _processingQueue;
                }
            }
            set
            {
                lock(_syncLock)
                {
                    _processingQueue = value;
                }
            }
        }

        protected Controller()
        {
            _commandQueue = new Queue<ISCommand>();
        }
        public event ISEventHandler EventAvailable;
        public abstract void Disconnect();
        public abstract void Connect();
        protected void SetKeepAlive(uint timeBeforeFirstKeepAlive, uint interval)
        {
            unchecked
            {
                // setup the keep alive
                int keepAlive = 1;
                // Builds the 12-byte Windows tcp_keepalive input for IOControl. It holds three
                // 32-bit values in machine byte order: the on flag, the idle time before the first
                // probe and the interval between probes, both times in milliseconds.
                List<byte> vals = new List<byte>();
                foreach (byte b in BitConverter.GetBytes((uint)keepAlive))
                {
                    vals.Add(b);
                }

                // time before first keep alive
                foreach (byte b in BitConverter.GetBytes(timeBeforeFirstKeepAlive))
                {
                    vals.Add(b);
                }

                // time interval between keepalives
                foreach (byte b in BitConverter.GetBytes(interval))
                {
                    vals.Add(b);
                }
                // IOControl needs an output buffer even though this control code returns nothing
                // useful; four bytes are enough.
                byte[] outValues = BitConverter.GetBytes(0);
                // SO_KEEPALIVE is switched on first; the IOControl call then sets the timing for
                // that same socket.
                _client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, true);
                _client.IOControl(IOControlCode.KeepAliveValues, vals.ToArray(), outValues);
            }
        }

        /// <summary>
        /// Skips zero when the 16-bit counter wraps. For example, 65535 becomes 0 in the default
        /// unchecked context and is then bumped to 1. Callers can therefore treat 0 as "no
        /// message".
        /// </summary>
        protected ushort GetSequenceID()
        {
            _messageID++;

            if (_messageID == 0)
            {
                _messageID++;
            }

            return _messageID;
        }

        public abstract bool NeedsProcessQueue();
        public abstract void ProcessQueues();
        protected abstract void SendCommand(ISCommand cmd);
        protected abstract void ResendCommand();
        protected abstract void ControllerOnlineMessage();
        protected abstract void ControllerOfflineMessage();

        protected virtual void OnEventAvailable(ISMessageArgs e)
        {
            // Copies the delegate to a local, so a subscriber removed between the null test and
            // the call cannot cause a NullReferenceException.
            ISEventHandler handler = EventAvailable;
            if (handler != null)
            {
                handler(this, e);
            }
        }
    }
}
