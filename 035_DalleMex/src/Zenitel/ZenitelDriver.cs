/*
 * Windows service host for the Zenitel driver. The base constructor receives the value 1234, and
 * the controller query filters on controller_type '1234'. PopulateInitialControllers reads this
 * driver's controller rows from the database and registers each polled row that has an address
 * with the shared ZenitelManager. The event queue for a controller comes from that manager.
 * ProcessSingleEvent passes each event through trigger execution and then post-event processing.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using System.ServiceProcess;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;

namespace DalleMex.Zenitel
{
    class ZenitelDriver : UBaseService 
    {
        /// <summary>
        /// Cached reference to the manager singleton, taken when the driver is constructed.
        /// </summary>
        private ZenitelManager Manager = ZenitelManager.Instance;

        public ZenitelDriver() :
            base(1234,"Zenitel Driver")
        {
            SetDriverProperties();
        }

        protected void SetDriverProperties()
        {
        }

        /// <summary>
        /// Loads controller rows for DriverId and registers them. The whole loop sits inside one
        /// try, so an exception on any row stops the rows after it.
        /// </summary>
        protected void PopulateInitialControllers()
        {
            // Assigned from each row, so the log line in the catch block reports the last
            // controller read.
            uint ControllerId = 0;
            try
            {
                using (DbConnection dbConnection = DbFactory.CreateConnection())
                using (DbCommand dbCommand = DbFactory.CreateCommand())
                using (DbDataAdapter dbDataAdaptor = DbFactory.CreateDataAdapter())
                {
                    dbConnection.ConnectionString = DBConnString;
                    dbConnection.Open();
                    dbCommand.Connection = dbConnection;
                    // The application role is set on the command once it has an open connection
                    // and before the query runs.
                    SetAppRole(dbCommand);

                    // The left join keeps controllers that have no matching channel row. Rows are
                    // matched on driver_id and on controller_address cast to INT against Channel,
                    // and they come back ordered by controller address.
                    dbCommand.CommandText = "select * from controllers as c left join channels on c.driver_id = channels.driver_id AND cast(c.controller_address AS INT) = channels.Channel where c.driver_id = @driverId AND controller_type='1234' order by c.controller_address;";
                    DbParameter driverIdParameter = dbCommand.CreateParameter();
                    driverIdParameter.ParameterName = "@driverId";
                    driverIdParameter.Value = DriverId;
                    dbCommand.Parameters.Add(driverIdParameter);
                    dbDataAdaptor.SelectCommand = dbCommand;
                    DataTable mainContTable = new DataTable();
                    dbDataAdaptor.Fill(mainContTable);

                    //Process main controllers
                    foreach (DataRow row in mainContTable.Rows)
                    {
                        ControllerId = Convert.ToUInt32(row["controller_address"]);
                        bool isPolled = Convert.ToBoolean(row["poll"]);
                        // EC_1_Name supplies the controller's network address; an empty value
                        // skips the row.
                        string ipAddress = Convert.ToString(row["EC_1_Name"]);

                        if (isPolled == true && !string.IsNullOrEmpty(ipAddress))
                        {
                            // baud_rate is used as the port. For example, a NULL baud_rate gives
                            // 8098, and 9000 gives 9000.
                            int commPort = Convert.ToInt32(row["baud_rate"] == DBNull.Value ? 8098 : row["baud_rate"]);
                            var parameters = new Dictionary<String, Object>();
                            // The parameter dictionary is empty, so the manager falls back to its
                            // default password.
                            Manager.AddController(ipAddress, commPort, ControllerId, parameters);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                // Reports the ID from the last row read, which is the row that failed only if the
                // failure happened during that row's processing.
                Logger.Error("Failed to process controller : {0}", ControllerId);
            }
            ConsoleLogger.Debug("PopulateInitialControllers() completed...");
        }

        protected override void ExecuteCommand(List<string> commandData)
        {
        }

        protected override System.Collections.Concurrent.ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId)
        {
            // Delegates to the manager, which owns the per-controller event queues.
            return Manager.GetEventQueue(controllerId);
        }

        protected override void PollController(uint controllerId, bool startPolling)
        {
        }

        /// <summary>
        /// A null message returns at once. Every other event is passed to the triggers with an
        /// empty cardholder ID and marked valid, and then to post-event processing. An exception is
        /// logged along with msg.ToString().
        /// </summary>
        protected override void ProcessSingleEvent(UEventArgs msg)
        {
            if (msg == null) { return; }
            string wiegandInput = string.Empty;
            string eventData = string.Empty;
            string cardHolderID = string.Empty;
            string eventName = string.Empty;
            string aacsMessageCode = string.Empty;
            string eventConsequence = string.Empty;
            bool validAaxsEvent = true;

            try
            {
                ConsoleLogger.Trace($"ProcessSingleEvent - ControllerID [{msg.ControllerID}] - Event Code: [{msg.EventCode}] - EventId : [{msg.EventID}]");

                bool sendBulkupdates = msg.EventCode == "";

                ExecuteEventTriggers(msg.EventCode, cardHolderID, validAaxsEvent);

                ExecutePostEventProcessing(msg, validAaxsEvent);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                Logger.Error("Could not process event - Evt Code:{0}", msg.ToString());
            }
        }
        protected override void LicenseCheck() { 
        }

    }
}
