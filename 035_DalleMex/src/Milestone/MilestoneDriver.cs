/*
 * Runs the Milestone ACM driver as a UBaseService. The constructor fills the shared
 * MilestoneACMManager with database settings, paths and the _functions object, then reads this
 * host's listen port from the Drivers table. StartDriver builds the command folder path, hooks
 * HandleSingleEvent, raises a driver-start event and only then starts the manager's listener;
 * StopDriver stops the listener and unhooks the handler. Commands come in as lists of strings
 * through ExecuteCommand. ProcessSingleEvent handles events whose source is the driver, choosing
 * database, alarm and display actions from the event's configured Log_Type and sending mail when
 * an address is set.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data.Common;
using UCommon;
using UCommon.Base;

namespace DalleMex.Milestone
{
    internal class MilestoneDriver : UBaseService
    {
        /// <summary>
        /// The shared manager singleton; the constructor pushes settings into it and
        /// StartDriver/StopDriver start and stop its ACM listener, so all of them act on the same
        /// instance.
        /// </summary>
        private MilestoneACMManager Manager = MilestoneACMManager.Instance;

        public MilestoneDriver() :
            base(30302, "Milestone ACM Driver")
        {
            // Any failure from here on, including the database lookup, is only logged, so the
            // driver is still built even when ACMServerPort was never set.
            try
            {
                Manager.DbFactory = DbFactory;
                Manager.ISLibFunctions = _functions;
                // Controller and door states are read through the library's access and hardware connections.
                _functions.Init_CXN("access", 1);
                _functions.Init_CXN("hardware", 1);
                Manager.DBAppUsername = DBAppUsername;
                Manager.DBAppPassword = DBAppPassword;
                Manager.AccessControlDB = DBConnString;
                Manager.RemotePath = UConstants.RemotePath;
                Manager.LocalPath = UConstants.LocalPath;
                Manager.DBType = DBType;
                using (DbConnection sqlDbConnection = DbFactory.CreateConnection())
                {
                    using (DbCommand miscCommand = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter dbDataAdapter = DbFactory.CreateDataAdapter())
                        {
                            sqlDbConnection.ConnectionString = DBConnString;

                            miscCommand.Connection = sqlDbConnection;

                            sqlDbConnection.Open();
                            // SetAppRole is given the command only after Open, so whatever it runs
                            // uses the already open connection that the Drivers query then reuses.
                            SetAppRole(miscCommand);

                            miscCommand.CommandText = "select * from Drivers where Computer_Name=@computerName AND Driver_Type=@driverType";
                            DbParameter computerNameParam = miscCommand.CreateParameter();
                            computerNameParam.ParameterName = "@computerName";
                            // The ?? falls back to DBNull.Value only when the conversion yields
                            // null, so the parameter is always added to the command.
                            computerNameParam.Value = (object)Convert.ToString(UConstants.HostName) ?? DBNull.Value;
                            miscCommand.Parameters.Add(computerNameParam);
                            DbParameter driverTypeParam = miscCommand.CreateParameter();
                            driverTypeParam.ParameterName = "@driverType";
                            driverTypeParam.Value = (object)Convert.ToString(DriverNumber) ?? DBNull.Value;
                            miscCommand.Parameters.Add(driverTypeParam);
                            var reader = miscCommand.ExecuteReader(System.Data.CommandBehavior.SingleRow);
                            if (reader.Read())
                            {
                                // A NULL tcp_listen_port becomes null, and Convert.ToInt32 of a
                                // null object returns 0, so the manager gets port 0 instead of an
                                // exception.
                                var portObj = reader["tcp_listen_port"] == System.DBNull.Value ? null : reader["tcp_listen_port"];
                                Manager.ACMServerPort = Convert.ToInt32(portObj);
                            }
                            else
                            {
                                // With no matching row, ACMServerPort keeps whatever value the
                                // manager already held.
                                Logger.Error("Could not find the Driver in the Drivers table");
                            }
                            reader.Close();
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public override void StartDriver()
        {
            Logger.Info("Starting Milestone Driver... ");
            // Builds LocalPath\RemoteRootFolder\RemoteDriversFolder\DriverId; CommandFolderPath
            // then appends \Commands\ to it, so DriverId must be set before StartDriver runs.
            LocalDriverPath = $"{UConstants.LocalPath}\\{UConstants.RemoteRootFolder}\\{UConstants.RemoteDriversFolder}\\{DriverId}";
            CommandFolderPath = LocalDriverPath + @"\Commands\";

            // The handler is attached before the driver-start event is raised below, so that start
            // event already reaches HandleSingleEvent.
            DriverEventAvailable += HandleSingleEvent;

            StartCommandWatcher();

            UEventArgs eventArgs = new UEventArgs
            {
                Source = EventSource.Driver,
                EventCode = UConstants.EVT_HARDWARESERVER_DRIVER_START,
                EventTime = DateTime.Now,
                ControllerID = (uint)DriverId
            };
            OnDriverEventAvailable(eventArgs);

            // The ACM listener starts last, after the command watcher and the start event.
            Manager.StartACMListener();

        }

        public override void StopDriver()
        {
            ConsoleLogger.Info("Milestone Driver - Stop has been called");
            try
            {
                // If StopACMListener throws, the unsubscribe and the StopService flag below are
                // skipped and only the error is logged.
                Manager.StopACMListener();
                DriverEventAvailable -= HandleSingleEvent;
                StopService = true;
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }

        }

        protected override void ExecuteCommand(List<string> commandData)
        {
            string cmd = string.Empty;
            try
            {
                foreach (var command in commandData)
                {
                    // Remembers the command being worked on so the catch block can log which one
                    // failed.
                    cmd = command;
                    var dataArray = REGEX_SPLITTER.Split(command);
                    // The && short-circuits: a command whose first field parses as an integer is
                    // skipped without calling ExecuteDriverCommand. Otherwise a false result stops
                    // the loop, and the commands after it in the list are not run.
                    if (!int.TryParse(dataArray[0], out int retVal) && !ExecuteDriverCommand(dataArray))
                    {
                        // Return when ExecuteDriverCommand is unsuccessful.
                        return;
                    }

                }
            }
            catch (Exception e)
            {
                Logger.Error(e);
                Logger.Error("Command that failed : {0}", cmd);

            }
        }

        protected override void LicenseCheck()
        {
            // Only stamps the check time; nothing is validated here.
            UBaseService.LastLicenseCheck = DateTime.Now;
        }

        protected override void ProcessSingleEvent(UEventArgs msg)
        {
            if (msg == null)
            {
                return;
            }

            var hostName = string.Empty;
            var driverInfo = string.Empty;
            var evtCode = string.Empty;
            var displayText = string.Empty;
            var controlpointState = string.Empty;
            var segment_name = string.Empty;
            var logType = 0;
            var mailTo = string.Empty;
            var emailText = string.Empty;
            var sendEmailFlag = true;
            var battery = 0.0;
            var description = string.Empty;
            var licenseLimit = 0;
            try
            {
                ConsoleLogger.Trace($"ProcessSingleEvent - ControllerID [{msg.ControllerID}] - Event Code: [{msg.EventCode}] - EventId : [{msg.EventID}]");
                // Only events whose source is the driver are processed; any other source returns
                // without logging or status updates.
                if (msg.Source == EventSource.Driver)
                {
                    hostName = DriverId.ToString();
                    var driverInfoRow = GetDriverInfo(hostName);
                    if (driverInfoRow != null)
                    {
                        driverInfo = Convert.ToString(driverInfoRow["Description"]);
                    }

                    // Data2 is moved into segment_name and cleared on the message, so later calls
                    // get the text only as the segment name and not again through msg.
                    if (!string.IsNullOrEmpty(msg.Data2))
                    {
                        segment_name = msg.Data2;
                        msg.Data2 = string.Empty;
                    }
                }
                else
                {
                    return;
                }

                evtCode = GetEventDescription(msg.EventCode);

                var evtLogLevel = EventLogLevel.LogToDatabase | EventLogLevel.DisplayInEventManager;
                var drEvtInfo = GetEventInformation(msg.EventCode, hostName);

                // Without an event information row, logType stays 0 and mailTo stays empty. The
                // switch then sets Unknown and no mail is sent.
                if (drEvtInfo != null)
                {
                    emailText = drEvtInfo.IsNull("Alarm_Message") ? string.Empty : (string)drEvtInfo["Alarm_Message"];
                    mailTo = drEvtInfo.IsNull("Email") ? string.Empty : (string)drEvtInfo["Email"];
                    logType = Convert.ToInt32(drEvtInfo["Log_Type"]);
                }
                // Worked cases: 102 logs to the database only; 50 logs to the database and raises
                // an alarm; 150 logs, displays and raises an alarm; 0 gives Unknown. 999 and
                // values the cases miss, such as 100, 105 or 300, keep the database-plus-display
                // level set above.
                switch (logType)
                {
                    case 101:
                        evtLogLevel = EventLogLevel.LogToDatabase | EventLogLevel.DisplayInEventManager;
                        break;
                    case 102:
                        evtLogLevel = EventLogLevel.LogToDatabase;
                        break;
                    case 103:
                        evtLogLevel = EventLogLevel.LogToDatabase | EventLogLevel.DisplayInEventManager;
                        break;
                    case 999:
                        break;
                    default:
                        if (logType == 0)
                        {
                            evtLogLevel = EventLogLevel.Unknown;
                        }
                        else if (logType > 0 && logType < 100)
                        {
                            evtLogLevel = EventLogLevel.LogToDatabase | EventLogLevel.LogAlarm;
                        }
                        else if (logType > 110 && logType < 209)
                        {
                            evtLogLevel = EventLogLevel.LogToDatabase | EventLogLevel.DisplayInEventManager | EventLogLevel.LogAlarm;
                        }
                        break;
                }

                // The status update runs for every processed event, whatever log level was chosen.
                UpdateStatus(hostName, msg.EventCode, msg.EventTime, msg.DeviceID);

                if (evtLogLevel.HasFlag(EventLogLevel.LogToDatabase))
                {
                    sendEmailFlag &=
                        LogEvent(
                            msg,
                            hostName,
                            driverInfo,
                            description,
                            segment_name,
                            battery,
                            licenseLimit,
                            logType
                    );
                }

                if (evtLogLevel.HasFlag(EventLogLevel.LogAlarm))
                {
                    sendEmailFlag &=
                        LogAlarm(
                            msg,
                            hostName,
                            driverInfo,
                            description,
                            segment_name,
                            battery,
                            controlpointState,
                            logType
                    );
                }

                if (evtLogLevel.HasFlag(EventLogLevel.DisplayInEventManager))
                {
                    DisplayInEventManager(msg, hostName, driverInfo, segment_name, battery);
                }

                // Mail depends only on a configured address, not on the log level chosen above.
                if (!string.IsNullOrEmpty(mailTo))
                {
                    SendNotification(msg, mailTo, hostName, battery, driverInfo, evtCode, emailText, displayText);
                }


            }
            catch (Exception e)
            {

                Logger.Error(e);
                // The whole message is logged so that a failing event can be identified.
                Logger.Error("Could not process event - Evt Code:{0}", msg.ToString());
            }
        }


        protected override void PollController(uint controllerId, bool startPolling)
        {
        }

        protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId)
        {
            return null;
        }

    }
}
