// The MCE driver's files were written against an older form of UCommon's base classes (a driver that is itself the
// Windows service, controllers with settable ids and a ProcessingQueue flag, a manager with Pause/Resume, event code
// constants). These classes give that form on today's UCommon.Base classes, handing each older member to the
// member that does the same work today.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.ServiceProcess;
using System.Threading;
using UCommon;
using UCommon.Base;
using UCommon.AccessControl;
using UCommon.Enum;

namespace MCEDriver
{
    /// <summary>Event codes the MCE driver raises and handles.</summary>
    public static class EventCode
    {
        public const string HS001_SERVICE_STARTED = "HS001";
        public const string HS002_SERVICE_STOPPED = "HS002";
        public const string EC001_CARD_READ_VALID_READER_CHIME = "EC001";
        public const string EC010_AUXILARY_INPUT = "EC010";
        public const string EC011_FIRE_ALARM = "EC011";
        public const string EC012_AUTO_MODE_ENABLE = "EC012";
        public const string EC013_MANUAL_MODE_ENABLE = "EC013";
        public const string PO001_CONTROLLER_POLLED_OUTPUTS = "PO001";
    }

    /// <summary>
    /// A driver that runs as its own service: mono-service runs the ServiceBase this class converts to, whose
    /// OnStart/OnStop call the driver's. Events not handled by the driver are recorded by ProcessSingleEvent.
    /// </summary>
    public abstract class MCEServiceBase : UBaseAccessControlService
    {
        private readonly Host _host;

        protected MCEServiceBase(int driverNumber, string driverName) : base(driverNumber, driverName)
        {
            _host = new Host(this);
        }

        private class Host : ServiceBase
        {
            private readonly MCEServiceBase _driver;
            public Host(MCEServiceBase driver) { _driver = driver; }
            protected override void OnStart(string[] args) { _driver.OnStart(args); }
            protected override void OnStop() { _driver.OnStop(); }
        }

        public static implicit operator ServiceBase(MCEServiceBase driver) { return driver._host; }

        public string ServiceName { get { return _host.ServiceName; } set { _host.ServiceName = value; } }

        protected virtual void OnStart(string[] args) { }
        protected virtual void OnStop() { }
        protected virtual void Dispose(bool disposing)
        {
            if (disposing) _host.Dispose();
        }

        /// <summary>Console start: runs until a line is read, then stops.</summary>
        public void TestStartup(string[] args)
        {
            OnStart(args);
            Console.ReadLine();
            OnStop();
        }

        protected virtual void HandleEvent(object o, EventArgs messageArgs) { HandleSingleEvent(o, messageArgs); }

        protected virtual void ExecuteEventTriggers(string eventCode, string address) { }
        protected override void ExecuteEventTriggers(string eventCode, string address, bool logged) { ExecuteEventTriggers(eventCode, address); }

        protected virtual void ExecuteReaderCommand(uint controllerID, uint subControllerID, string deviceID, int mode) { }
        protected override void ExecuteReaderCommand(uint controllerID, string doorID, int mode) { ExecuteReaderCommand(controllerID, 0, doorID, mode); }

        protected virtual void ExecuteControlPointCommand(uint controllerID, uint subControllerID) { }
        protected override void ExecuteControlPointCommand(uint controllerID, uint subControllerID, string deviceAddress, RelayMode mode, int pulseDuration = 1) { ExecuteControlPointCommand(controllerID, subControllerID); }

        protected virtual void ProcessSetControllerTime(uint controllerID, string timezone, bool hasDST) { }
        protected override void ProcessSetControllerTime(uint controllerID, bool hasDST, bool useNtp, List<string> ntpServer) { ProcessSetControllerTime(controllerID, string.Empty, hasDST); }

        // Requests the elevator controllers have no counterpart for.
        protected override void SetDriverProperties() { }
        protected override void MomentaryUnlock(uint controllerID, string doorID) { }
        protected override void ProcessUpgradeFirmware(uint controllerID, uint subcontrollerID, string filePath) { }
        protected override void ProcessRebootController(uint controllerId) { }
        protected override void ProcessExecuteMacro(uint controllerId, int macroId) { }
        protected override void ProcessTimeScheduleCommand(uint controllerId, uint timeScheduleId, ScheduleCommand sCommand) { }
        protected override void ProcessMaskInput(uint controllerId, int inputId, bool mask) { }
        protected override void ProcessMaskContact(uint controllerId, ushort inputId, DoorMaskType mask) { }
        protected override void PollController(uint controllerId, bool startPolling) { }
        protected override System.Collections.Concurrent.ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId) { return null; }

        /// <summary>A connection of the configured provider (MariaDB: MySqlConnector) on the driver's connection string.</summary>
        protected DbConnection CreateConnection()
        {
            DbConnection connection = DbFactory.CreateConnection();
            connection.ConnectionString = DBConnString;
            return connection;
        }
    }

    /// <summary>'?' placeholders take the parameters in order, so the names are only labels.</summary>
    internal static class DbParameterExtensions
    {
        public static void AddWithValue(this DbParameterCollection parameters, string name, object value)
        {
            parameters.Add(new MySqlConnector.MySqlParameter { Value = value });
        }
    }

    public abstract class MCEControllerBase : UBaseController
    {
        public bool ProcessingQueue { get { return _processingQueue; } set { _processingQueue = value; } }

        protected void OnEventAvailable(EventArgs e) { RaiseEvent(e); }

        protected virtual void ResendCommand() { }
        protected virtual void SendCommand(UCommand cmd) { }
        protected override void ProcessSingleCommand(UCommand cmd) { SendCommand(cmd); }
        protected override void SubcontrollerOnlineMessage(uint subcontroller) { }
    }

    public abstract class MCEManagerBase : UBaseManager
    {
        protected TimerCallback commandWatcherCallback { get { return _commandWatcherCallback; } set { _commandWatcherCallback = value; } }

        public virtual void Resume() { }
        public virtual void Pause() { }
        protected virtual void FinishedProcessingQueue(IAsyncResult ar) { }
    }
}
