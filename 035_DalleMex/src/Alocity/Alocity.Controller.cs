/*
 * Runs the command side of one Alocity access controller. Commands queued on the base class are
 * drained by ProcessQueues while the controller is Connected, and the ProcessingCommands event
 * keeps drains from overlapping. Each command goes through ProcessSingleCommand, which sends user
 * lists to AddOrModifyUsers and marks whether the list is a full download. Separately, the
 * constructor starts a one-shot timer that calls GetSystemDateTime, which re-arms the timer after
 * every tick.
 */
using Chilkat;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;

namespace DalleMex.Alocity
{
    internal class AlocityController : UBaseWebAccessController
    {
        /// <summary>
        /// Milliseconds, because it is passed to System.Threading.Timer. It is both the first delay
        /// and every re-arm delay, so each tick starts about 3000 ms after the previous one
        /// finished.
        /// </summary>
        internal static readonly int EVENT_POLL_INTERVAL = 3000;
        protected static readonly string BaseUri = "https://api.alocity.com/";
        protected Timer GetSystemTimeTimer;

        protected int MissedHeartbeats
        {
            get; set;
        }

        /// <summary>
        /// Starts as an empty string, never null.
        /// </summary>
        protected string BearerToken { get; set; } = string.Empty;

        public AlocityController(uint controllerID)
        {
            ControllerID = controllerID;
            // A period of Timeout.Infinite makes this a one-shot timer. GetSystemDateTime re-arms
            // it itself, so its callbacks never run concurrently.
            GetSystemTimeTimer = new Timer(GetSystemDateTime, null, EVENT_POLL_INTERVAL, Timeout.Infinite);
        }
        public override void Connect()
        {
        }

        public override void Disconnect()
        {

        }

        public override bool NeedsProcessQueue()
        {
            return false;
        }

        public override void ProcessQueues()
        {
            var sw = new Stopwatch();
            // One GUID per call tags every log line of this drain, so lines from a single drain
            // can be matched up.
            Guid traceId = Guid.NewGuid();
            sw.Start();

            string cmdTypeStr = string.Empty;

            // WaitOne(1) returns true if ProcessingCommands is already signalled, which means
            // another drain is running, so this call skips. Otherwise the event is set on entry
            // and reset in finally, even if an exception occurs.
            if (_commandQueue.Count > 0 && Connected && !ProcessingCommands.WaitOne(1))
            {

                try
                {
                    ProcessingCommands.Set();
                    while (_commandQueue.Count > 0 && Connected)
                    {
                        UCommand cmd = null;
                        // The queue can be emptied between the Count check and this dequeue. A
                        // failed dequeue ends the loop instead of passing a null command on.
                        if (!_commandQueue.TryDequeue(out cmd))
                        {
                            break;
                        }

                        Logger.Info($"Controller {ControllerID} - Command Dequeued - CommandQueue Count : {_commandQueue.Count} - GUID : {traceId}");
                        cmdTypeStr = cmd.CommandType.ToString();
                        Logger.Info($"Controller {ControllerID} - {cmdTypeStr} - GUID : {traceId}");
                        ProcessSingleCommand(cmd);
                    }
                }
                catch (Exception ex)
                {
                    Logger.Error(ex, $"Controller : {ControllerID} - ProcessQueues()\n");
                }
                finally
                {
                     ProcessingCommands.Reset();
                    sw.Stop();
                    // cmdTypeStr is only filled once a command was dequeued, so a drain that
                    // handled nothing logs no timing. The elapsed time covers the whole drain but
                    // is labelled with the last command's type.
                    if (cmdTypeStr != string.Empty)
                    {
                        Logger.Debug($"Controller {ControllerID} - {cmdTypeStr} - Elapsed Time:{sw.ElapsedMilliseconds} - GUID : {traceId}");
                    }
                }
            }

        }
        protected override void AccessLevels(List<AccessLevel> acl)
        {
        }

        protected override void AddOrModifyHoliday(List<Holiday> holidays)
        {
        }

        protected override void AddOrModifyTimeschedule(List<TimeSchedule> timeSchedules)
        {
        }

        protected override void AddOrModifyUsers(List<Personnel> user, bool isFullDownload)
        {

        }

        protected override void InputMasking(Input input, bool masking)
        {

        }

        protected override void MaskDoorContact(int doorID, DoorMaskType maskType)
        {

        }

        protected override void ProcessSingleCommand(UCommand cmd)
        {
            try
            {

                // Example: a FullDownloadStart command whose Parameters["users"] is a
                // List<Personnel> leads to AddOrModifyUsers(users, true). Any other command type
                // matches no case and does nothing.
                switch (cmd.CommandType)
                {
                    case UCommandType.AddOrModifyMultipleEmployeeInformation:
                        {
                            var users = (List<Personnel>)cmd.Parameters["users"];
                            AddOrModifyUsers(users, false);
                        }
                        break;

                    case UCommandType.FullDownloadStart:
                        {
                            var users = (List<Personnel>)cmd.Parameters["users"];
                            AddOrModifyUsers(users, true);
                        }
                        break;


                }
            }
            catch (Exception ex)
            {
                // A missing "users" key or a value of the wrong type throws and is caught here.
                // That keeps one bad command from ending the ProcessQueues loop.
                Logger.Error(ex, $"Controller {ControllerID} : ProcessSingleCommand() - Command:{cmd.CommandType}");
            }
        }


        protected void GetDoorList()
        {

        }

        protected void GetSystemDateTime(object placeholder)
        {
            try
            {
            }
            finally
            {
                // Re-arming in finally schedules the next tick even when the body throws, and only
                // after this tick has ended.
                GetSystemTimeTimer.Change(EVENT_POLL_INTERVAL, Timeout.Infinite);
            }
        }

        protected override void SubcontrollerOnlineMessage(uint subcontroller)
        {

        }
    }

}
