/*
 * Base for video management system controllers that run queued commands on a periodic loop. A
 * caller polls NeedsProcessQueue and, when it returns true, calls ProcessQueues, which drains the
 * shared command queue one command at a time through ProcessSingleCommand. ProcessingCommands
 * serves as a busy flag: it is set for the whole drain and reset in finally, and both methods skip
 * work while it is set. The only command acted on here is GetCameraList, which each subclass
 * implements; the connection and subcontroller hooks do nothing at this level.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Diagnostics;
using System.Linq;
using System.Security.Cryptography;

namespace UCommon.Base
{
    // Create a base class for Video Management System Controllers
    public abstract class UBaseVMSController : UBaseController
    {
        /// <summary>
        /// DbFactory and DBConnectionString have public setters but protected getters, so outside
        /// code supplies them after construction and only subclasses read them; the constructor
        /// sets neither.
        /// </summary>
        public DbProviderFactory DbFactory { protected get; set; }
        public string Username { get; set; } = String.Empty;
        public string Password { get; set; } = String.Empty;
        public string DBConnectionString { protected get; set; } = String.Empty;

        protected UBaseVMSController(UInt32 controllerId, String address, Int32 port, String username, String password)
        {
            ControllerID = controllerId;
            Address = address;
            Port = port;
            Username = username;
            Password = password;
        }

        public override void Connect()
        {
        }

        public override void Disconnect()
        {
        }

        public override bool NeedsProcessQueue()
        {
            bool needsProcessing = false;

            // True only when no drain is in progress and the queue holds at least one command; for
            // example, two queued commands with the flag reset give true, while the same queue
            // mid-drain gives false.
            if (!ProcessingCommands.WaitOne(1) && _commandQueue.Count() > 0)
            {
                needsProcessing = true;
            }

            return needsProcessing;
        }

        /// <summary>
        /// Method to be called by the periodic loop after NeedsProcessQueue() returns true
        /// </summary>
        public override void ProcessQueues()
        {
            var sw = new Stopwatch();
            // One GUID per call tags every log line of this drain so they can be matched up, and
            // the stopwatch times the whole drain rather than single commands.
            var guid = Guid.NewGuid();
            sw.Start();
            String cmdType = String.Empty;

            if (_commandQueue.Count > 0)
            {
                if (!ProcessingCommands.WaitOne(1))
                {
                    try
                    {
                        ProcessingCommands.Set();
                        // Loops until the queue is empty, so commands enqueued during the drain
                        // run in the same call; a failed TryDequeue ends the loop early.
                        while (_commandQueue.Count > 0)
                        {
                            UCommand cmd = null;
                            if (!_commandQueue.TryDequeue(out cmd))
                            {
                                break;
                            }
                            Logger.Info("{0} - {1} - Command Dequeued - CommandQueue Count : {2} - GUID : {3}", DateTime.Now.ToString(UConstants.DATE_FORMAT_STRING), Address, _commandQueue.Count, guid);
                            // cmdType keeps only the latest command's type, so the elapsed-time
                            // line after the loop names the final command, and it is skipped when
                            // nothing was dequeued.
                            cmdType = cmd.CommandType.ToString();

                            Logger.Info("{0} - {1} - {2} - GUID : {3}", DateTime.Now.ToString(UConstants.DATE_FORMAT_STRING), Address, cmdType, guid);

                            ProcessSingleCommand(cmd);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex);
                    }
                    finally
                    {
                        // Reset sits in finally so an exception mid-drain still clears the busy
                        // flag; if it stayed set, NeedsProcessQueue would keep returning false.
                        ProcessingCommands.Reset();
                        sw.Stop();

                        if (cmdType != String.Empty)
                        {
                            Logger.Debug("{0} - {1} - {2} - Elapsed Time:{3} - GUID : {4}", DateTime.Now.ToString(UConstants.DATE_FORMAT_STRING), Address, cmdType, sw.ElapsedMilliseconds, guid);
                        }
                    }
                }
            }
        }

        abstract protected void GetCameraList();

        /// <summary>
        /// Method to execute a single command object
        /// </summary>
        /// <param name="cmd">UNET command position object</param>
        protected override void ProcessSingleCommand(UCommand cmd)
        {
            try
            {
                // Any command type other than GetCameraList falls to default and is dropped
                // without logging; exceptions are logged with controller ID, address and command
                // type instead of reaching ProcessQueues.
                switch (cmd.CommandType)
                {                
                    case UCommandType.GetCameraList:
                        GetCameraList();
                        break;                
                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                // CCR-19108 catch errors from disconnected controllers
                Logger.Error("Controller {0} : Address {1} : ProcessSingleCommand() - Command:{2}: - {3} - {4}", ControllerID, Address, cmd.CommandType, ex.Message, ex.StackTrace);
            }
        }
        #region Subcontroller Handlers
        protected override void SubcontrollerOnlineMessage(UInt32 subcontroller)
        {
                   
        }
        #endregion Subcontroller Handlers
    }
}
