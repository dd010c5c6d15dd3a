/*
 * Process-wide manager for Alocity devices, shared through the static Instance. Start sets
 * running, arms the one-shot command-watcher timer and starts an HTTP webhook listener on a
 * background task. The listener receives each request on port 1234, reads its body, logs it at
 * trace level and closes the response. The IAccessManager members either log a warning and return
 * (RebootController, InputMasking, TimeScheduleCommand) or throw NotImplementedException.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using UCommon.Interfaces;

namespace DalleMex.Alocity
{
    internal class AlocityManager : UBaseManager, IAccessManager
    {
        private int CallbackPort = 1234;
        /// <summary>
        /// Created when the type initializes. The setter is public, so callers can swap the shared
        /// instance.
        /// </summary>
        public static AlocityManager Instance { get; set; } = new AlocityManager();
        public AlocityManager()
        {

        }

        public override bool AddController(string ipAddress, int port, uint controllerID, Dictionary<string, object> parameters)
        {
            return false;
        }

        public override void Start()
        {
            var http = new Chilkat.Http();

            Logger.Info("Starting Alocity Manager...");
            running = true;
            // One-shot timer: the first tick comes after TIMER_START_DELAY, and CommandWatcher
            // re-arms itself afterwards.
            _commandWatcherTimer = new Timer(Instance.CommandWatcher, null, TIMER_START_DELAY, Timeout.Infinite);

            // Runs the listener off the caller's thread, so Start returns without waiting for any
            // request.
            Task.Factory.StartNew(() =>
            {
                this.RunWebhookListener();
            });
        }

        private HttpListener WebhookListener { get; set; }


        private void go()
        {
            this.RunWebhookListener();
        }

        public async void RunWebhookListener()
        {
            try
            {
                WebhookListener = new HttpListener();
                // The + wildcard matches any host name on that port. If the prefix can't be
                // registered, Start throws, the outer catch logs the error and the listener is not
                // retried.
                WebhookListener.Prefixes.Add($"http://+:{CallbackPort}/");
                WebhookListener.Start();
                // running is only checked between requests, because the await below blocks until a
                // request arrives or the listener fails.
                while (running)
                {
                    try
                    {
                        // ConfigureAwait(false) lets the rest of each iteration run on a
                        // thread-pool thread.
                        var context = await WebhookListener.GetContextAsync().ConfigureAwait(false);
                        string payload = null;
                        string response = string.Empty;
                        var request = context.Request;
                        var requester = request.RemoteEndPoint;
                        // StreamReader decodes as UTF-8 by default, whatever charset the request
                        // declares.
                        using (var reader = new StreamReader(request.InputStream))
                        {
                            payload = reader.ReadToEnd();
                            Logger.Trace($"Received callback - Requester : {requester} - Request URI : {request.Url}  - Payload : {payload} ");
                        }
                        // Closes without setting a status or body, so the caller gets an empty
                        // response with the default status 200.
                        context.Response.Close();
                    }

                    catch (HttpListenerException wex)
                    {
                        // Logs every listener error except code 995 raised after running has
                        // become false, which is the expected error on shutdown.
                        if (wex.ErrorCode != 995 || (wex.ErrorCode == 995 && running))//The I/O operation has been aborted because of either a thread exit or an application request
                        {
                            Logger.Error(wex);
                        }
                    }
                    catch (Exception exInternal)
                    {
                        Logger.Error(exInternal);
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached when creating or starting the listener fails. The method then ends, and
                // because it is async void the caller never sees the exception.
                Logger.Error(ex);
            }
        }

        protected override void CommandWatcher(object placeholder)
        {
            try
            {
                do
                {
                }
                while (_commandQueue.Count > 0);
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
            finally
            {
                // Re-arms in finally so the watcher keeps running even after an exception. The
                // next tick is COMMANDWATCHER_HEARTBEAT after this one ends.
                _commandWatcherTimer.Change(COMMANDWATCHER_HEARTBEAT, Timeout.Infinite);
            }
        }

        #region IAccessManager
        /// <summary>
        /// Logs a warning and returns without throwing, unlike the members below that throw
        /// NotImplementedException.
        /// </summary>
        public void RebootController(uint controllerID)
        {
            Logger.Warn("RebootController() not implemented for Alocity Devices");
        }
        public void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
            throw new NotImplementedException();
        }
        public void RemoveTimeSchedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
            throw new NotImplementedException();
        }
        public void AddOrModifyHoliday(uint controllerID, List<Holiday> holidays)
        {
            throw new NotImplementedException();
        }
        public void RemoveHoliday(uint controllerID, ushort pointID, List<Holiday> holidays)
        {
            throw new NotImplementedException();
        }
        public void ChangeReaderMode(uint controllerID, ushort pointID, ReaderMode mode)
        {
            throw new NotImplementedException();
        }
        public void ModifyCardFormat(uint controllerID, ushort pointID, List<CardFormat> format)
        {
            throw new NotImplementedException();
        }
        public void AddOrModifyUser(uint controllerID, List<Personnel> user, bool isFullDownload)
        {
            throw new NotImplementedException();
        }
        public void RemoveCredential(uint controllerID, List<Personnel> user)
        {
            throw new NotImplementedException();

        }
        public void InputMasking(uint controllerID, Input input, bool mask)
        {
            Logger.Warn("InputMasking() not implemented for Alocity Devices");
        }
        public void TimeScheduleCommand(uint controllerID, uint scheduleID, ScheduleCommand sCommand)
        {
            Logger.Warn("TimeScheduleCommand() not implemented for Alocity Devices");

        }
        #endregion IAccessManager
    }
}
