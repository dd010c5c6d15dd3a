/*
 * Turns pipe-separated records from the access control system into plugin configuration elements,
 * and keeps a lookup tree of controllers, sub-controllers, doors and access points so that command
 * requests can be filtered quickly. StartFetchConfiguration resets the fetch state and then
 * connects, or refreshes the server state if already connected. Each record passed to
 * ParseConfigString is collected into one of four lists, and progress is reported as the three
 * completion markers arrive. Once all three have been seen, the lists plus the server element and
 * the fixed type, event, state and command elements are built into a new ACConfiguration, which is
 * raised to the framework. ApplyConfiguration stores a configuration and rebuilds the dictionary
 * and the ServerItem tree under the write lock that LookupItem and ServerItem take for reading.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using VideoOS.Platform.AccessControl.Plugin;
using VideoOS.Platform.AccessControl.Elements;
using SyteDex.Plugin;
using System.Threading;
using VideoOS.Platform.Login;
using VideoOS.Platform;
using VideoOS.Platform.AccessControl;
using System.Collections;
using SyteDex.Objects;
using SyteDex.Enums;
using System.Diagnostics;

namespace SyteDex.Managers
{
    public class SyteDexConfigurationManager : ACConfigurationManager
    {
        /// <summary>
        /// NumOps allows us to properly calculate the percentage of elements retrieved
        /// </summary>
        private static readonly int NUM_OPS = 3;

        /// <summary>
        /// Starts as a fresh random id and is replaced by the stored server element's id.
        /// Guid.TryParse writes its out value even on failure, so an id that does not parse leaves
        /// Guid.Empty here.
        /// </summary>
        private Guid _serverID = Guid.NewGuid();
        /// <summary>
        /// Root of the item tree. Controllers are appended to its Children by
        /// BuildHardwareDictionary, so that list must be emptied before each rebuild.
        /// </summary>
        private ServerItem _serverItem;
        /// <summary>
        /// Guards _configurationItems and _serverItem. LookupItem and ServerItem take it for
        /// reading, while ApplyConfiguration and UnloadConfiguration take it for writing.
        /// </summary>
        private ReaderWriterLockSlim _configLock = new ReaderWriterLockSlim();

        /// <summary>
        /// we keep a dictionary of configured objects so that we can quickly filter command requests to limit only the valid ones.
        /// </summary>
        internal Dictionary<string, ConfigurationItem> _configurationItems = new Dictionary<string, ConfigurationItem>();
        private ISystem _system;
        private ACConfiguration _configuration;
        /// <summary>
        /// These four lists collect units during a fetch. StartFetchConfiguration clears them, and
        /// they are merged into one configuration once all three completion markers are seen.
        /// </summary>
        private List<ACElement> _controllers;
        private List<ACElement> _doors;
        private List<ACElement> _points;       
        private List<ACElement> _subControllers;
        private List<byte> configBuffer;
        private object configBufferLock = new object();

        internal String ServerID
        {
            get
            {
                return _serverID.ToString();
            }

        }
        internal string Address { get; set; }
        internal int Port { get; set; }
        internal bool DebugOn { get; set; }
        /// <summary>
        /// Set to true by StartFetchConfiguration and back to false by CancelFetchConfiguration or
        /// when a fetch completes.
        /// </summary>
        internal bool FetchInitiated { get; set; }

        /// <summary>
        /// Access to current configuration
        /// </summary>
        public ACConfiguration CurrentConfiguration
        {
            get
            {
                return _configuration;
            }
        }

        internal ServerItem ServerItem
        {
            get
            {
                _configLock.EnterReadLock();
                try
                {
                
                    return _serverItem;
                }
                finally
                {
                    _configLock.ExitReadLock();
                }
            }
       }

        /// <summary>
        /// Wraps up a simple check to see if returned object is of correct type as specified.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="id"></param>
        /// <returns></returns>
        internal T LookupItem<T>(string id)
            where T : ConfigurationItem
        {
            _configLock.EnterReadLock();
            try
            {
                ConfigurationItem item;
                // Returns null both when the id is missing and when the stored item is not a T, so
                // callers cannot tell the two cases apart.
                if (_configurationItems.TryGetValue(id, out item))
                {
                    return item as T;
                }
                return null;
            }
            finally
            {
                _configLock.ExitReadLock();
            }
        }


        /// <summary>
        /// Build the initial configuration provided to the server when first connected.  
        /// </summary>
        /// 
        /// <param name="system"></param>
        /// <param name="storedConf"></param>
        internal SyteDexConfigurationManager(SyteDexSystem system, ACConfiguration storedConf)
        {
            // Any exception is logged and swallowed, so construction never fails even if the
            // fields are left only partly set.
            try
            {
                Stopwatch sw = new Stopwatch();
                Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "SyteDexConfigurationManager()");
                sw.Start();
                _system = (ISystem)system;
                _configuration = storedConf;

                _controllers = new List<ACElement>();
                _subControllers = new List<ACElement>();
                _doors = new List<ACElement>();
                _points = new List<ACElement>();
                configBuffer = new List<byte>();

                // With no stored configuration, one is built from an empty element list. It still
                // holds the server and the fixed elements that FillTypes adds, so ACServer is
                // present for the lines below.
                if (_configuration == null)
                {
                    _configuration = BuildConfiguration(new List<ACElement>());
                }

                if (_configuration.ACServer != null)
                {
                    // Reusing the stored server id keeps ServerID equal to the id of the server
                    // element in the configuration.
                    Guid.TryParse(_configuration.ACServer.Id, out _serverID);
                }

                if (_serverItem == null)
                {
                    // The server is cast to ACElement to read its Name, which becomes the display
                    // name of the root item.
                    _serverItem = new ServerItem(ServerID, ((ACElement)_configuration.ACServer).Name);
                    _serverItem.Server = _configuration.ACServer;
                }
                else
                {
                    _serverItem.ID = ServerID;
                    _serverItem.Name = ((ACElement)_configuration.ACServer).Name;
                    _serverItem.Server = _configuration.ACServer;
                }
                sw.Stop();

                Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "SyteDexConfigurationManager() - Elapsed Time : " + sw.ElapsedMilliseconds);

                // Fills the dictionary and the tree from whatever configuration was stored or
                // built above.
                BuildHardwareDictionary();
            }
            catch (Exception ex)
            {
                    Logger.Instance.LogException(ex);
            }
        }

        public override void ApplyConfiguration(ACConfiguration configuration)
        {
            try
            {
                // The log level is reset on every apply, so changing DebugOn takes effect at the
                // next configuration.
                if (DebugOn)
                    Logger.Instance.LogLevel = LoggingLevel.Debug;
                else
                    Logger.Instance.LogLevel = LoggingLevel.Normal;

                Stopwatch sw = new Stopwatch();
                Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "ApplyConfiguration()");
                sw.Start();

                _configLock.EnterWriteLock();

                _configuration = configuration;

                // BuildHardwareDictionary uses Dictionary.Add, which throws on an existing key, so
                // the old entries must be removed first.
                _configurationItems.Clear();             
                
                
                sw.Stop();

                Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "ApplyConfiguration() - Elapsed Time : " + sw.ElapsedMilliseconds);

                
                
                // _serverItem is kept, but its Children list is emptied so that the controllers
                // added by earlier builds are not added again.
                _serverItem.Children.Clear();
                // This runs while the write lock is still held, so LookupItem and ServerItem never
                // see a half-built dictionary.
                BuildHardwareDictionary();  
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
            finally
            {
                _configLock.ExitWriteLock();
            }
        }
      


        /// <summary>
        /// called when the system is disconnected and the configuration should not longer be considered valid.
        /// </summary>
        internal void UnloadConfiguration()
        {
            // The write lock is held here because this method replaces _serverItem and
            // clears the dictionary.
            _configLock.EnterWriteLock();
            try
            {
                Stopwatch sw = new Stopwatch();
                Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "UnloadConfiguration() ");
                sw.Start();

                // The root is replaced by an item with an empty name and no children. Together
                // with the cleared dictionary, this makes LookupItem return null for every id
                // until the next ApplyConfiguration.
                _serverItem = new ServerItem(_serverID.ToString(), "");

                _configurationItems.Clear();

                sw.Stop();

                Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "UnloadConfiguration() - Elapsed Time : " + sw.ElapsedMilliseconds);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
            finally
            {
                _configLock.ExitWriteLock();
            }
        }

        public override void StartFetchConfiguration()
        {

            Stopwatch sw = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "StartFetchConfiguration()");
            sw.Start();
            FetchInitiated = true;

            //Stop any current fetch configuration is running.
            _fetchControllersCompleted = false;
            // All three flags must be false so that every marker is counted again. The counter
            // restarts at zero so that progress begins at 1/3.
            _fetchSubControllersCompleted = false;
            _fetchDoorsCompleted = false;
            _numFetchCompleted = 0;

            // Units from an earlier fetch would otherwise be merged into the new configuration.
            _controllers.Clear();
            _subControllers.Clear();
            _doors.Clear();
            _points.Clear();

            sw.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "StartFetchConfiguration() - Elapsed Time : " + sw.ElapsedMilliseconds);
            
            try
            {
                // A failure to connect or to update the state is only logged, so the caller gets
                // no sign that the fetch could not start.
                if (!_system.ConnectionManager.Connected)
                {
                    _system.ConnectionManager.Connect();
                }
                else
                {
                    _system.StateManager.UpdateServerState();
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }            
        }


        internal void ParseConfigString(String s)
        {
            Stopwatch sw = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "ParseConfigString()");
            sw.Start();

            try
            {
                // Field 0 selects the record kind, and field 1 is not read here. A record with too
                // few fields throws IndexOutOfRangeException, which the outer catch logs, so that
                // record is dropped.
                String[] splits = s.Split('|');
                String subControllerAddress = String.Empty;
                String subControllerSerialNum = String.Empty;
                String deviceAddress = String.Empty;
                String deviceId = String.Empty;

                switch (splits[0])
                {
                    case "RR001":

                        // Controller records use field 2 as the id and field 3 as the name. A
                        // repeated id is ignored, so the first name seen wins.
                        if (_controllers.Any(c => c.Id == splits[2]) == false)
                        {
                            _controllers.Add(new ACUnit(splits[2], splits[3], ACBuiltInIconKeys.Controller, Properties.Empty, "Controller", String.Empty));
                        }

                        break;
                    case "RR002":
                        subControllerSerialNum = splits[2];
                        subControllerAddress = splits[3];
                        // An empty field 4 falls back to the address. For example,
                        // "RR002|x|SN9|S1|" adds a unit with id S1, name S1 and serial SN9.
                        deviceAddress = !String.IsNullOrEmpty(splits[4]) ? splits[4] : subControllerAddress;
                        // Sub-controllers are deduplicated by address, not by serial number.
                        if (_subControllers.Any(sc => sc.Id == subControllerAddress) == false)
                        {
                            _subControllers.Add(new ACUnit(subControllerAddress, deviceAddress, ACBuiltInIconKeys.Controller, Properties.Empty, "SubController", subControllerSerialNum));
                        }
                        
                        break;
                    case "RR003":                        

                        subControllerAddress = splits[2];
                        deviceAddress = splits[3];
                        // The display name comes from field 4, or from the device address when
                        // field 4 is empty.
                        deviceId = !String.IsNullOrEmpty(splits[4]) ? splits[4] : deviceAddress;
                        String doorAddress = splits[6];
                        // Field 7 is optional. When it is missing or not numeric, TryParse leaves
                        // type at 0 and the plain door type is used.
                        String controllerType = splits.Length >= 8 ? splits[7] : String.Empty;
                        Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "tcontrollerType = [" + controllerType + "]");
                        Int32 type = 0;
                            Int32.TryParse(controllerType, out type);
                        if (deviceAddress.Contains('D') && _doors.Any(d => d.Id == deviceAddress) == false)
                        {
                            // Both door instance types are treated alike by
                            // BuildHardwareDictionary.
                            if (type == 28000)
                            {
                                _doors.Add(new ACUnit(deviceAddress, deviceId, ACBuiltInIconKeys.Door, Properties.Empty, "Assa Door", subControllerAddress));
                            }
                            else
                            {
                                _doors.Add(new ACUnit(deviceAddress, deviceId, ACBuiltInIconKeys.Door, Properties.Empty, "Door", subControllerAddress));
                            }
                        }
                        else if (deviceAddress.Contains('R'))
                        {
                            // A reader record also creates its door from field 6 if that door is
                            // not there yet, using the reader's name. For example,
                            // "RR003|x|S1|R1|Front||D1" adds door D1 named Front under S1, and
                            // reader R1 named Front under D1.
                            if (_doors.Any(d => d.Id == doorAddress) == false)
                            {
                                _doors.Add(new ACUnit(doorAddress, deviceId, ACBuiltInIconKeys.Door, Properties.Empty, "Door", subControllerAddress));
                            }
                            if (_points.Any(p => p.Id == deviceAddress) == false)
                            {
                                _points.Add(new ACUnit(deviceAddress, deviceId, ACBuiltInIconKeys.AccessPoint, Properties.Empty, "Reader", doorAddress));
                            }
                        }
                        else if (deviceAddress.Contains('O') && _points.Any(p => p.Id == deviceAddress) == false)
                        {
                            // An output goes under its door when field 6 is set, otherwise under
                            // the sub-controller. Outputs under a sub-controller stay in the
                            // configuration but are not linked into the dictionary, because only
                            // door parents are linked there.
                            if (!String.IsNullOrEmpty(doorAddress))
                            {
                                _points.Add(new ACUnit(deviceAddress, deviceId, ACBuiltInIconKeys.AccessPoint, Properties.Empty, "Output", doorAddress));
                            }
                            else
                            {
                                _points.Add(new ACUnit(deviceAddress, deviceId, ACBuiltInIconKeys.AccessPoint, Properties.Empty, "Output", subControllerAddress));
                            }
                        }
                        else if (deviceAddress.Contains('I') && _points.Any(d => d.Id == deviceAddress) == false)
                        {
                            if (!String.IsNullOrEmpty(doorAddress))
                            {
                                _points.Add(new ACUnit(deviceAddress, deviceId, ACBuiltInIconKeys.AccessPoint, Properties.Empty, "Input", doorAddress));
                            }
                            else
                            {
                                _points.Add(new ACUnit(deviceAddress, deviceId, ACBuiltInIconKeys.AccessPoint, Properties.Empty, "Input", subControllerAddress));
                            }
                        }
                        else if (deviceAddress.Contains('P') && _points.Any(d => d.Id == deviceAddress) == false)
                        {
                            // Programmable points always go under the sub-controller, so
                            // BuildHardwareDictionary never links them to a door.
                            _points.Add(new ACUnit(deviceAddress, deviceId, ACBuiltInIconKeys.AccessPoint, Properties.Empty, "Programmable", subControllerAddress));
                        }

                        break;
                    case "RR101":
                        // Each marker is counted only once per fetch, so a repeated RR101 does not
                        // push progress past its share.
                        if (!_fetchControllersCompleted)
                        {
                            _numFetchCompleted++;
                            _fetchControllersCompleted = true;
                            base.FireFetchConfigurationStatusChanged(new ACFetchConfigurationStatusChangedEventArgs((Double)_numFetchCompleted / (Double)NUM_OPS, "Controllers Retrieved"));
                            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "Controller retrieved Event Fired.");
                            
                        }
                        break;
                    case "RR102":
                        if (!_fetchSubControllersCompleted)
                        {
                            _numFetchCompleted++;
                            _fetchSubControllersCompleted = true;
                            base.FireFetchConfigurationStatusChanged(new ACFetchConfigurationStatusChangedEventArgs((Double)_numFetchCompleted / (Double)NUM_OPS, "Sub-controllers Retrieved"));
                            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "Sub-controllers retrieved Event Fired.");
                            
                        }
                        break;
                    case "RR103":
                        if (!_fetchDoorsCompleted)
                        {
                            _numFetchCompleted++;
                            _fetchDoorsCompleted = true;
                            base.FireFetchConfigurationStatusChanged(new ACFetchConfigurationStatusChangedEventArgs((Double)_numFetchCompleted / (Double)NUM_OPS, "Doors Retrieved"));
                            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "Doors retrieved Event Fired.");
                            
                        }
                        break;
                }

                //If the fetch configuration has completed, we need to assemble the discovered pieces                 
                if (_fetchControllersCompleted && _fetchSubControllersCompleted && _fetchDoorsCompleted)
                {
                    try
                    {
                        FetchInitiated = false;
                        List<ACElement> newElements = new List<ACElement>();                        
                        // The lists are merged in the order controllers, sub-controllers, doors,
                        // points. BuildHardwareDictionary filters by instance type, so it does not
                        // depend on this order.
                        newElements.AddRange(_controllers);
                        newElements.AddRange(_subControllers);
                        newElements.AddRange(_doors);
                        newElements.AddRange(_points);

                        // build the actual _configuration                    
                        
                        _configuration = BuildConfiguration(newElements);
                        
                        
                                              
                        // The overload that carries the configuration is the one that signals
                        // completion to the framework, unlike the progress overload used for the
                        // markers.
                        base.FireFetchConfigurationStatusChanged(new ACFetchConfigurationStatusChangedEventArgs(_configuration));

                        
                    }
                    catch(Exception ex)
                    {
                        Logger.Instance.LogException(ex);
                    }                   
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
            sw.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "ParseConfigString() - Elapsed Time : " + sw.ElapsedMilliseconds);
 }

        public override void CancelFetchConfiguration()
        {
            // Only the flag is cleared. The collected lists and the completion flags are left as
            // they are until the next StartFetchConfiguration.
            FetchInitiated = false;
        }


        #region Private
       
        private Boolean _fetchControllersCompleted;
        private Boolean _fetchSubControllersCompleted;
        private Boolean _fetchDoorsCompleted;
        private Int32 _numFetchCompleted = 0;
      
        private ACConfiguration BuildConfiguration(IEnumerable<ACElement> remoteConf)
        {
            // Copies the input, so the fixed elements added by FillTypes never change the caller's
            // collection.
            List<ACElement> newElements = new List<ACElement>(remoteConf);
            FillTypes(newElements);
            // The configuration is stamped with the current UTC time.
            return ACConfiguration.CreateACConfiguration(DateTime.UtcNow, newElements);
        }


        /// <summary>
        /// Adds the server element and the fixed type, event, state and command elements to the configuration.
        /// </summary>
        /// <param name="allElements"></param>
        private void FillTypes(List<ACElement> allElements)
        {

            // The server element uses _serverID, so its id matches ServerID and the root
            // ServerItem. Its name ends with the connection Address.
            ACServer currentPlugin =   new ACServer(_serverID.ToString(),"Jalbelix Corporation Access Control System @ " + Address,ACBuiltInIconKeys.ServerConnected, Properties.Empty, "Server");
            // The fixed elements are appended on every call. This does not duplicate them, because
            // BuildConfiguration always passes a fresh list.
            allElements.Add(SyteDex.Enums.ConfigurationConstants.serverType);
            allElements.Add(currentPlugin);
            allElements.AddRange(SyteDex.Enums.ConfigurationConstants.Hardware);
            allElements.AddRange(SyteDex.Enums.ConfigurationConstants.IS2000Events);
            allElements.AddRange(SyteDex.Enums.ConfigurationConstants.States);
            allElements.AddRange(SyteDex.Enums.ConfigurationConstants.Commands);
        }

       
        /// <summary>
        /// build the _configurationItem dictionary to be quickly searched
        /// </summary>
        private void BuildHardwareDictionary()
        {
            Stopwatch sw = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "BuildHardwareDictionary()");
            sw.Start();


            //Add controllers
            ACUnit[] hardware = _configuration.ACElements.OfType<ACUnit>().ToArray();
            foreach (ACUnit unit in hardware.Where(u => u.InstanceTypeId == "Controller"))
            {
                // An empty name falls back to the id, so every item has a display name.
                ControllerItem temp = new ControllerItem(unit.Id, String.IsNullOrEmpty(unit.Name) ? unit.Id : unit.Name, _serverItem);
                _configurationItems.Add(temp.ID, temp);
                _serverItem.Children.Add(temp);

               
            }


            //add subcontrollers
            foreach (ACUnit unit in hardware.Where(u => u.InstanceTypeId == "SubController"))
            {   
                // At this point only controllers are in the dictionary, so a sub-controller is
                // added only when its parent id names a controller; any other sub-controller is
                // skipped without a log entry.
                if (_configurationItems.ContainsKey(unit.ParentUnitId))
                {
                    ControllerItem parent = _configurationItems[unit.ParentUnitId] as ControllerItem;
                    ControllerItem subController = new ControllerItem(unit.Id, String.IsNullOrEmpty(unit.Name) ? unit.Id : unit.Name, parent);
                    _configurationItems.Add(subController.ID, subController);

                    parent.Children.Add(subController);

                    
                    
                }
            }

            //add doors
            foreach (ACUnit unit in hardware.Where(u => u.InstanceTypeId == "Door" || u.InstanceTypeId == "Assa Door"))
            {
                // A door may sit under a controller or a sub-controller, since both are stored as
                // ControllerItem.
                if (_configurationItems.ContainsKey(unit.ParentUnitId))
                {
                    ControllerItem parent = _configurationItems[unit.ParentUnitId] as ControllerItem;

                    DoorItem door = new DoorItem(unit.Id, String.IsNullOrEmpty(unit.Name) ? unit.Id : unit.Name, parent);
                    // Doors start in an unknown physical state until a state update sets it.
                    door.PhysicalState = "DoorStateUnknown";
                    _configurationItems.Add(door.ID, door);

                    parent.Children.Add(door);                    
                }
            }


            //Link Access Points
            foreach (ACUnit unit in hardware.Where(u => (u.InstanceTypeId != "Door" && u.InstanceTypeId != "Assa Door" && u.InstanceTypeId != "SubController" && u.InstanceTypeId != "Controller" && u.InstanceTypeId != "Server")))
            {
                ConfigurationItem parent;
                // The exact type comparison links a point only when its parent is a DoorItem
                // itself. Points under a sub-controller or a controller are left out of the
                // dictionary.
                if (_configurationItems.TryGetValue(unit.ParentUnitId, out parent) && parent.GetType() == typeof(DoorItem))
                {
                    AccessPointItem point = new AccessPointItem(unit.Id, String.IsNullOrEmpty(unit.Name) ? unit.Id : unit.Name, parent as DoorItem, parent.ID, true);
                    _configurationItems.Add(point.ID, point);
                    
                    
                    (parent as DoorItem).Children.Add(point);

                     
                }                
            }

            //Special Case:   When we have a default door where its Reader is marked as an Input, fix that now.
            foreach (ACUnit unit in hardware.Where(u =>  u.InstanceTypeId == "Input" && u.ParentUnitId.Contains('D') ))
            {
                if (_configurationItems.ContainsKey(unit.ParentUnitId) && _configurationItems.ContainsKey(unit.Id) == false)
                {
                    DoorItem parent = _configurationItems[unit.ParentUnitId] as DoorItem;

                    AccessPointItem point = new AccessPointItem(unit.Id, String.IsNullOrEmpty(unit.Name) ? unit.Id : unit.Name, parent, parent.ID, true);
                    _configurationItems.Add(point.ID, point);
                    
                    parent.Children.Add(point);
                }
            }




            // The elapsed time covers every pass above, including this final one for inputs.
            sw.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "BuildHardwareDictionary() - Elapsed Time : " + sw.ElapsedMilliseconds);
        }


       
        #endregion
    }
}
