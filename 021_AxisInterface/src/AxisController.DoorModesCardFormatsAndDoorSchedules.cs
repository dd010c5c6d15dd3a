/*
 * Drives doors and readers on an Axis controller through its door control, PACS and ID point web
 * services. Most operations come in two forms, one on the current service proxies and one on the
 * legacy proxies, and MomentaryUnlock picks between them by firmware version. Door operations turn
 * a point ID into a door token and make one lock, unlock, access or schedule call. Reader mode
 * changes lock the door and rewrite the authentication profiles of the matching access point. Card
 * format changes replace every ID data configuration on the device, then attach all the new ones
 * to each reader whose type is set. Each method logs any exception inside its try block as
 * critical, so callers get no error back.
 */
using AxisInterface.AxisDoorControlService;
using AxisInterface.AxisDoorControlServiceLegacy;
using AxisInterface.AxisIdPointService;
using AxisInterface.AxisIdPointServiceLegacy;
using AxisInterface.DoorControlService;
using AxisInterface.DoorControlServiceLegacy;
using AxisInterface.PACSService;
using AxisInterface.PACSServiceLegacy;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using System;
using System.Collections.Generic;

namespace AxisInterface
{
    internal partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Sets a reader's mode through the legacy services. Free access only unlocks the door.
        /// Eight other modes lock the door and then rewrite the authentication profile list of the
        /// access point that owns the reader. Any other mode does nothing.
        /// </summary>
        protected void ChangeReaderModeLegacy(ushort pointID, ISReaderMode mode)
        {
            string doorToken = string.Empty;

            try
            {
                // The door token is looked up from the reader's point ID. A null or empty token
                // ends the call with no service call and no log entry.
                doorToken = PointIDToTokenLegacy(pointID, TokenType.Reader, TokenType.DoorToken);                

                if (doorToken != null && doorToken != string.Empty)
                {
                    // This switch decides which modes reach the profile code below. Only the eight
                    // modes grouped here fall through to it.
                    switch (mode)
                    {
                        case ISReaderMode.Free_Access:
                            // Free access unlocks the door and returns, so the access point's
                            // profiles stay as they were.
                            _doorControlServiceLegacy.UnlockDoor(doorToken, string.Empty, null);
                            return;
                        case ISReaderMode.Card_only_and_VIP:
                        case ISReaderMode.Card_and_PIN_and_VIP:
                        case ISReaderMode.Card_or_Number:
                        case ISReaderMode.FacilityCode_only:
                        case ISReaderMode.Card_Only:
                        case ISReaderMode.PIN_only:
                        case ISReaderMode.Card_and_PIN:
                        case ISReaderMode.Card_and_PIN_or_Facility_Code:
                            break;
                        // Any mode not named above ends the call with nothing sent.
                        default:
                            return;
                    }

                    // This runs for each of the eight profile modes, before the door is locked and
                    // before the cached access points are searched.
                    CheckAuthProfilesLegacy();
                    // The door is locked before the new profile is written, so the reader enforces
                    // the mode rather than staying unlocked.
                    _doorControlServiceLegacy.LockDoor(doorToken, string.Empty, null);

                    string[] authProfile = null;
                    // This ID point token is what the search below compares against each device's
                    // IdPoint and each access point's Entity.
                    string idPointToken = PointIDToToken(pointID, TokenType.Reader, TokenType.IDPointToken);
                    PACSServiceLegacy.AccessPoint accessPoint = null;
                    bool bHasREX = false;

                    // Finds the first cached access point that owns the reader, either through one
                    // of its devices or through its Entity. The break after each point stops the
                    // search at the first match.
                    foreach (PACSServiceLegacy.AccessPoint a in _accessPointsLegacy)
                    {
                        foreach (PACSServiceLegacy.IdPointDevice idd in a.IdPointDevice)
                        {
                            if (idd.IdPoint == idPointToken)
                                accessPoint = a;

                            // The REX check only counts once a match has been found. A device
                            // whose IdPoint contains "REX" adds the REX token to every profile
                            // below.
                            if (accessPoint != null && idd.IdPoint.Contains("REX"))
                                bHasREX = true;
                        }

                        // The Entity comparison is only a fallback when no device of this access
                        // point matched.
                        if (accessPoint == null && a.Entity == idPointToken)
                            accessPoint = a;

                        if (accessPoint != null)
                            break;
                    }

                    // Every device of the matched access point is checked for REX, whatever its
                    // place in the list and however the point was matched.
                    if (accessPoint != null)
                        foreach (PACSServiceLegacy.IdPointDevice idd in accessPoint.IdPointDevice)
                            if (idd.IdPoint.Contains("REX"))
                                bHasREX = true;

                    // Maps the mode to profile tokens. When the access point has a REX device, the
                    // REX token is always added last. For example, Card_Only with UseFacilityCode
                    // set and a REX device gives CARD_ONLY2, CARD_RAW_ONLY, REX.
                    switch (mode)
                    {
                        case ISReaderMode.Card_or_Number:
                            // Without a REX device, this mode sends an empty profile list.
                            authProfile = bHasREX ? new string[] { AxisConstants.REX.token } : new string[] { };
                            break;
                        case ISReaderMode.Card_Only:
                            // UseFacilityCode picks the tokens ending in 2 instead of the plain
                            // ones. CARD_RAW_ONLY is sent in both cases.
                            if (UseFacilityCode)
                                authProfile = bHasREX ? new string[] { AxisConstants.CARD_ONLY2.token, AxisConstants.CARD_RAW_ONLY.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_ONLY2.token, AxisConstants.CARD_RAW_ONLY.token };
                            else
                                authProfile = bHasREX ? new string[] { AxisConstants.CARD_ONLY.token, AxisConstants.CARD_RAW_ONLY.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_ONLY.token, AxisConstants.CARD_RAW_ONLY.token };
                            break;
                        case ISReaderMode.Card_or_PIN:
                            authProfile = bHasREX ? new string[] { AxisConstants.CARD_RAW_ONLY.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_RAW_ONLY.token };
                            break;
                        case ISReaderMode.Card_or_Raw_Number:
                            authProfile = bHasREX ? new string[] { AxisConstants.CARD_RAW_AND_PIN.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_RAW_AND_PIN.token };
                            break;
                        // The same facility code choice applies here, between CARD_AND_PIN2 and
                        // CARD_AND_PIN, and CARD_RAW_AND_PIN is always kept.
                        case ISReaderMode.Card_and_PIN:
                            if (UseFacilityCode)
                                authProfile = bHasREX ? new string[] { AxisConstants.CARD_AND_PIN2.token, AxisConstants.CARD_RAW_AND_PIN.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_AND_PIN2.token, AxisConstants.CARD_RAW_AND_PIN.token };
                            else
                                authProfile = bHasREX ? new string[] { AxisConstants.CARD_AND_PIN.token, AxisConstants.CARD_RAW_AND_PIN.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_AND_PIN.token, AxisConstants.CARD_RAW_AND_PIN.token };
                            break;
                        case ISReaderMode.PIN_only:
                            authProfile = bHasREX ? new string[] { AxisConstants.PIN_ONLY.token, AxisConstants.REX.token } : new string[] { AxisConstants.PIN_ONLY.token };
                            break;
                        case ISReaderMode.Card_or_Number_or_Pin:
                            authProfile = bHasREX ? new string[] { AxisConstants.CARD_RAW_ONLY.token, AxisConstants.PIN_ONLY.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_RAW_ONLY.token, AxisConstants.PIN_ONLY.token };
                            break;
                        // The token order differs with REX. With a REX device it is PIN_ONLY, then
                        // the card token, then CARD_RAW_ONLY, then REX. Without one it is
                        // CARD_RAW_ONLY, PIN_ONLY, then the card token.
                        case ISReaderMode.Card_and_PIN_or_Facility_Code:
                            if (UseFacilityCode)
                                authProfile = bHasREX ? new string[] { AxisConstants.PIN_ONLY.token, AxisConstants.CARD_ONLY2.token, AxisConstants.CARD_RAW_ONLY.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_RAW_ONLY.token, AxisConstants.PIN_ONLY.token, AxisConstants.CARD_ONLY2.token };
                            else
                                authProfile = bHasREX ? new string[] { AxisConstants.PIN_ONLY.token, AxisConstants.CARD_ONLY.token, AxisConstants.CARD_RAW_ONLY.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_RAW_ONLY.token, AxisConstants.PIN_ONLY.token, AxisConstants.CARD_ONLY.token };
                            break;
                        // The VIP modes use the same pattern: the facility code variant or the
                        // plain variant, plus a raw VIP token.
                        case ISReaderMode.Card_only_and_VIP:
                            if (UseFacilityCode)
                                authProfile = bHasREX ? new string[] { AxisConstants.CARD_ONLY_VIP2.token, AxisConstants.CARD_RAW_AND_VIP.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_ONLY_VIP2.token, AxisConstants.CARD_RAW_AND_VIP.token };
                            else
                                authProfile = bHasREX ? new string[] { AxisConstants.CARD_ONLY_VIP.token, AxisConstants.CARD_RAW_AND_VIP.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_ONLY_VIP.token, AxisConstants.CARD_RAW_AND_VIP.token };                            
                            break;
                        case ISReaderMode.Card_and_PIN_and_VIP:
                            if (UseFacilityCode)
                                authProfile = bHasREX ? new string[] { AxisConstants.CARD_AND_PIN2_AND_VIP.token, AxisConstants.CARD_RAW_AND_PIN_AND_VIP.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_AND_PIN2_AND_VIP.token, AxisConstants.CARD_RAW_AND_PIN_AND_VIP.token };
                            else
                                authProfile = bHasREX ? new string[] { AxisConstants.CARD_AND_PIN_AND_VIP.token, AxisConstants.CARD_RAW_AND_PIN_AND_VIP.token, AxisConstants.REX.token } : new string[] { AxisConstants.CARD_AND_PIN_AND_VIP.token, AxisConstants.CARD_RAW_AND_PIN_AND_VIP.token };
                            break;
                        // The facility code only mode sends just FACILITY_CODE, plus REX when a
                        // REX device is present.
                        case ISReaderMode.FacilityCode_only:
                            authProfile = bHasREX ? new string[] { AxisConstants.FACILITY_CODE.token, AxisConstants.REX.token } : new string[] { AxisConstants.FACILITY_CODE.token };
                            break;
                    }

                    // The new array replaces the whole profile list. The matched access point is
                    // then sent back as a one-element array, with all its other fields as they
                    // were in the cache.
                    accessPoint.AuthenticationProfile = authProfile;
                    _pacsServiceLegacy.SetAccessPoint(new PACSServiceLegacy.AccessPoint[] { accessPoint });
                }
            }
            catch (Exception e)
            {
                // Failures are logged under the name ChangeReaderMode(), the same name as the
                // non-legacy method.
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, "Controller " + base.Address, "ChangeReaderMode()", e);
            }
        }        

        /// <summary>
        /// Sends one door command on the current door control service, chosen by mode. Each command
        /// gets the door token and leaves its other two arguments as an empty string and null.
        /// </summary>
        internal void ChangeDoorMode(ushort pointID, AxisDoorMode mode)
        {
            try
            {
                string doorToken = string.Empty;

                // The token comes from the reader's point ID, the same lookup that
                // ChangeReaderModeLegacy does through the legacy path.
                doorToken = PointIDToToken(pointID, TokenType.Reader, TokenType.DoorToken);

                // A mode with no case here makes no call.
                switch (mode)
                {
                    case AxisDoorMode.Unlocked:
                        _doorControlService.UnlockDoor(doorToken, string.Empty, null);
                        break;
                    case AxisDoorMode.Locked:
                        _doorControlService.LockDoor(doorToken, string.Empty, null);
                        break;
                    case AxisDoorMode.LockedOpen:
                        _doorControlService.LockOpenDoor(doorToken, string.Empty, null);
                        break;
                    case AxisDoorMode.LockedDown:
                        _doorControlService.LockDownDoor(doorToken, string.Empty, null);
                        break;
                    case AxisDoorMode.ReleaseLockedOpen:
                        _doorControlService.LockOpenReleaseDoor(doorToken, string.Empty, null);
                        break;
                    case AxisDoorMode.ReleaseLockDown:
                        _doorControlService.LockDownReleaseDoor(doorToken, string.Empty, null);
                        break;
                    case AxisDoorMode.Blocked:
                        _doorControlService.BlockDoor(doorToken, string.Empty, null);
                        break;
                    case AxisDoorMode.DoubleLocked:
                        _doorControlService.DoubleLockDoor(doorToken, string.Empty, null);
                        break;                       
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, "Controller " + base.Address, "ChangeDoorMode()", e);
            }
        }
        
        /// <summary>
        /// Replaces every card format on the device with the given list, using the current ID point
        /// service. It reads and removes every existing ID data configuration and builds one new
        /// configuration per usable format. It then gives every configured reader the full set of
        /// new format tokens and adds a MODIFY_CARD_FORMAT result entry.
        /// </summary>
        protected override void ModifyCardFormat(List<ISCardFormat> format)
        {
            List<AxisIdPointService.IdDataConfiguration> idConfigList = new List<AxisIdPointService.IdDataConfiguration>();
            List<AxisIdPointService.IdDataFieldMap> mapList;
            List<string> token = new List<string>();
            List<string> oldToken = new List<string>();

            try
            {
                // Reads every ID data configuration currently on the device. The null arguments
                // apply no limit or start point.
                _axisIDpointService.GetIdDataConfigurationList(null, null, out AxisIdPointService.IdDataConfiguration[] list);

                foreach(AxisIdPointService.IdDataConfiguration idc in list)
                {
                    oldToken.Add(idc.token);
                }
                //remove any stale card format config entries
                if (oldToken.Count > 0)
                {
                    // Removal happens only when at least one configuration exists, and it covers
                    // all of them, including ones this code did not create.
                    _axisIDpointService.RemoveIdDataConfiguration(oldToken.ToArray());
                }

                foreach (ISCardFormat cf in format)
                {
                    // A format with no card number bits is skipped. It gets no configuration and
                    // no token, so readers will not be linked to it.
                    if (cf.CardNumberBits == 0) continue;

                    AxisIdPointService.IdDataConfiguration idConfig = new AxisIdPointService.IdDataConfiguration();
                    // Name, token and description all share one value. For example, format ID 5
                    // becomes card_format_5. The token list collects these names for the reader
                    // step below.
                    idConfig.Name = "card_format_" + cf.ID.ToString();
                    idConfig.token = "card_format_" + cf.ID.ToString();
                    idConfig.Description = "card_format_" + cf.ID.ToString();
                    token.Add(idConfig.Name);
                    mapList = new List<AxisIdPointService.IdDataFieldMap>();                    
                    
                    // The input bit length is the format's total bit count. The field maps below
                    // give positions within it.
                    idConfig.InputBitlength = cf.NumBits;

                    // Offsets in ISCardFormat start at 0 and map positions start at 1. A single
                    // parity bit is therefore written as one position: offset 0 gives "1".
                    if (cf.EvenParityBits == 1)
                    {
                        mapList.Add(new AxisIdPointService.IdDataFieldMap() { Map = ((int)cf.EvenParityOffset + 1).ToString(), Name = "ParityEven", Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int });
                    }
                    else if(cf.EvenParityBits > 1)
                    {
                        // Several parity bits are written as an inclusive range. Offset 0 with 2
                        // bits gives "1-2".
                        mapList.Add(new AxisIdPointService.IdDataFieldMap() { Map = ((int)cf.EvenParityOffset + 1).ToString() + "-" + ((int)cf.EvenParityOffset + (int)cf.EvenParityBits).ToString(), 
                            Name = "ParityEven", Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int });
                    }
                    if (cf.FacilityCodeBits > 0)
                    {
                        // The facility code map is added only when the format has facility code
                        // bits. With offset 1 and 8 bits the range is "2-9".
                        mapList.Add(new AxisIdPointService.IdDataFieldMap() { Map = ((int)cf.FacilityCodeOffset + 1).ToString() + "-" + ((int)cf.FacilityCodeOffset + (int)cf.FacilityCodeBits).ToString(), 
                            Name = "FacilityCode", Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int });
                    }
                    // The card number map is always added, because formats without card number
                    // bits were skipped. With offset 9 and 16 bits the range is "10-25".
                    mapList.Add(new AxisIdPointService.IdDataFieldMap() { Map = ((int)cf.CardNumberOffset + 1).ToString() + "-" + ((int)cf.CardNumberOffset + (int)cf.CardNumberBits).ToString(), 
                        Name = "CardNr", Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int });
                    // Odd parity follows the same single-position and range rules as even parity.
                    // For example, one bit at offset 25 gives "26".
                    if (cf.OddParityBits == 1)
                    {
                        mapList.Add(new AxisIdPointService.IdDataFieldMap() { Map = ((int)cf.OddParityOffset + 1).ToString(), Name = "ParityOdd", Encoding= AxisIdPointService.IdDataEncoding.BinLE2Int });
                    }
                    else if (cf.OddParityBits > 1)
                    {
                        mapList.Add(new AxisIdPointService.IdDataFieldMap() { Map = ((int)cf.OddParityOffset + 1).ToString() + "-" + ((int)cf.OddParityOffset + (int)cf.OddParityBits).ToString(), 
                            Name = "ParityOdd", Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int });
                    }
                    // Every format also gets a VIP field with this fixed map.
                    mapList.Add(new AxisIdPointService.IdDataFieldMap() { Map = "x1", Name = "VIP", Encoding = AxisIdPointService.IdDataEncoding.BinLE2Int });

                    idConfig.IdDataFieldMap = mapList.ToArray();
                    idConfigList.Add(idConfig);
                }
                // The new configurations are sent even when the list is empty. The legacy variant
                // checks the count first.
                _axisIDpointService.SetIdDataConfiguration(idConfigList.ToArray());

                // Reads every ID point (reader) configuration so their format links can be
                // replaced.
                _axisIDpointService.GetIdPointConfigurationList(null, null, out AxisIdPointService.IdPointConfiguration[] idList);

                foreach(AxisIdPointService.IdPointConfiguration idpc in idList)
                {
                    bool isSet = false;
                    // A reader counts as set when it has an IdPoint.Reader.Type entry whose value
                    // is not "None". The first such entry ends the scan.
                    foreach(AxisIdPointService.Configuration c in idpc.Configuration)
                    {
                        if (c.Name.Equals("IdPoint.Reader.Type") && (!c.Value.Equals("None")))
                        {
                            isSet = true;
                            break;
                        }
                    }
                    if (isSet)
                        idpc.IdDataConfiguration = token.ToArray();
                }
                // The whole list is written back, including readers that were left unchanged.
                _axisIDpointService.SetIdPointConfiguration(idList);

                // A result entry is added to a new ISMessage's results. The value is
                // pipe-separated: a code, the local time as "MMM dd, yyyy  HH:mm:ss", the
                // controller ID, CONTROLLER, an empty field and 0. The key is a fresh GUID, so the
                // key never clashes.
                Dictionary<string, string> m = (new ISMessage() { ControllerID = _controllerID, CommandType = ISCommandType.MODIFY_CARD_FORMAT,
                    IPAddress = base.Address, PointType = ISPoint.Controller }).results;
                m.Add(Guid.NewGuid().ToString(), "SE062|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, "Controller " + _controllerID.ToString(), "ModifyCardFormat()", e);
            }
        }

        /// <summary>
        /// Does the same work as ModifyCardFormat, but on the legacy ID point service. The steps
        /// are the same: remove all configurations, build one per format with card number bits,
        /// link the tokens to set readers, and add the result entry.
        /// </summary>
        protected void ModifyCardFormatLegacy(List<ISCardFormat> format)
        {
            List<AxisIdPointServiceLegacy.IdDataConfiguration> idConfigList = new List<AxisIdPointServiceLegacy.IdDataConfiguration>();
            List<AxisIdPointServiceLegacy.IdDataFieldMap> mapList;
            List<string> token = new List<string>();
            List<string> oldToken = new List<string>();

            
            try
            {
                _axisIDpointServiceLegacy.GetIdDataConfigurationList(null, null, out AxisIdPointServiceLegacy.IdDataConfiguration[] list);
                
                foreach (AxisIdPointServiceLegacy.IdDataConfiguration idc in list)
                {
                    // Every existing token is collected, so the removal below clears the device's
                    // whole list.
                    oldToken.Add(idc.token);
                }
                //remove any stale card format config entries
                if (oldToken.Count > 0)
                {
                    _axisIDpointServiceLegacy.RemoveIdDataConfiguration(oldToken.ToArray());
                }

                foreach (ISCardFormat cf in format)
                {
                    // Formats with zero card number bits are skipped here as well, so they get no
                    // token.
                    if (cf.CardNumberBits == 0) continue;

                    AxisIdPointServiceLegacy.IdDataConfiguration idConfig = new AxisIdPointServiceLegacy.IdDataConfiguration();
                    idConfig.Name = "card_format_" + cf.ID.ToString();
                    idConfig.token = "card_format_" + cf.ID.ToString();
                    idConfig.Description = "card_format_" + cf.ID.ToString();
                    token.Add(idConfig.Name);
                    mapList = new List<AxisIdPointServiceLegacy.IdDataFieldMap>();

                    // Field map positions are 1-based ranges inside this many input bits, computed
                    // the same way as in ModifyCardFormat.
                    idConfig.InputBitlength = cf.NumBits;

                    if (cf.EvenParityBits == 1)
                    {
                        mapList.Add(new AxisIdPointServiceLegacy.IdDataFieldMap()
                        {
                            Map = ((int)cf.EvenParityOffset + 1).ToString(),
                            Name = "ParityEven",
                            Encoding = AxisIdPointServiceLegacy.IdDataEncoding.BinLE2Int
                        });
                    }
                    else if (cf.EvenParityBits > 1)
                    {
                        mapList.Add(new AxisIdPointServiceLegacy.IdDataFieldMap()
                        {
                            Map = ((int)cf.EvenParityOffset + 1).ToString() + "-" + ((int)cf.EvenParityOffset + (int)cf.EvenParityBits).ToString(),
                            Name = "ParityEven",
                            Encoding = AxisIdPointServiceLegacy.IdDataEncoding.BinLE2Int
                        });
                    }
                    if (cf.FacilityCodeBits > 0)
                    {
                        mapList.Add(new AxisIdPointServiceLegacy.IdDataFieldMap()
                        {
                            Map = ((int)cf.FacilityCodeOffset + 1).ToString() + "-" + ((int)cf.FacilityCodeOffset + (int)cf.FacilityCodeBits).ToString(),
                            Name = "FacilityCode",
                            Encoding = AxisIdPointServiceLegacy.IdDataEncoding.BinLE2Int
                        });
                    }
                    mapList.Add(new AxisIdPointServiceLegacy.IdDataFieldMap()
                    {
                        Map = ((int)cf.CardNumberOffset + 1).ToString() + "-" + ((int)cf.CardNumberOffset + (int)cf.CardNumberBits).ToString(),
                        Name = "CardNr",
                        Encoding = AxisIdPointServiceLegacy.IdDataEncoding.BinLE2Int
                    });
                    if (cf.OddParityBits == 1)
                    {
                        mapList.Add(new AxisIdPointServiceLegacy.IdDataFieldMap()
                        {
                            Map = ((int)cf.OddParityOffset + 1).ToString(),
                            Name = "ParityOdd",
                            Encoding = AxisIdPointServiceLegacy.IdDataEncoding.BinLE2Int
                        });
                    }
                    else if (cf.OddParityBits > 1)
                    {
                        mapList.Add(new AxisIdPointServiceLegacy.IdDataFieldMap() { Map = ((int)cf.OddParityOffset + 1).ToString() + "-" + ((int)cf.OddParityOffset + (int)cf.OddParityBits).ToString(), 
                            Name = "ParityOdd", Encoding = AxisIdPointServiceLegacy.IdDataEncoding.BinLE2Int });
                    }
                    // The fixed VIP field is added to every legacy format too.
                    mapList.Add(new AxisIdPointServiceLegacy.IdDataFieldMap() { Map = "x1", Name = "VIP", Encoding = AxisIdPointServiceLegacy.IdDataEncoding.BinLE2Int });

                    idConfig.IdDataFieldMap = mapList.ToArray();
                    idConfigList.Add(idConfig);
                }
                // The set call is made only when at least one format produced a configuration.
                if (idConfigList.Count > 0)
                {
                    _axisIDpointServiceLegacy.SetIdDataConfiguration(idConfigList.ToArray());
                }

                _axisIDpointServiceLegacy.GetIdPointConfigurationList(null, null, out AxisIdPointServiceLegacy.IdPointConfiguration[] readerlist);

                foreach (AxisIdPointServiceLegacy.IdPointConfiguration idpc in readerlist)
                {
                    bool isSet = false;
                    foreach (AxisIdPointServiceLegacy.Configuration c in idpc.Configuration)
                    {
                        // The same reader type test applies: any value other than "None" marks the
                        // reader as set.
                        if (c.Name.Equals("IdPoint.Reader.Type") && (!c.Value.Equals("None")))
                        {
                            isSet = true;
                            break;
                        }
                    }
                    if (isSet)
                        idpc.IdDataConfiguration = token.ToArray();
                }
                // The full reader list goes back to the device, whether or not any entry changed.
                _axisIDpointServiceLegacy.SetIdPointConfiguration(readerlist);

                Dictionary<string, string> m = (new ISMessage()
                {
                    ControllerID = _controllerID,
                    CommandType = ISCommandType.MODIFY_CARD_FORMAT,
                    IPAddress = base.Address,
                    PointType = ISPoint.Controller
                }).results;
                m.Add(Guid.NewGuid().ToString(), "SE062|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            catch (Exception e)
            {
                // Failures are logged under the name ModifyCardFormat(), with no mark to say they
                // came from the legacy path.
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, "Controller " + _controllerID.ToString(), "ModifyCardFormat()", e);
            }
        }

        /// <summary>
        /// Grants one access cycle at the reader's door, without changing the door's mode.
        /// </summary>
        internal void MomentaryUnlock(ushort pointID)
        {
            try
            {
                string doorToken = string.Empty;

                // Firmware 1.50 and later, including any later major version, uses the current
                // services. Every older version uses the legacy ones.
                if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                {
                    // The point ID must be below the number of known doors, or nothing is sent.
                    // For example, with 4 doors only IDs 0 to 3 are accepted.
                    if (_doors.Length > (int)pointID)
                    {
                        doorToken = PointIDToToken(pointID, TokenType.Reader, TokenType.DoorToken);

                        // The access request passes false and leaves every optional argument null.
                        _doorControlService.AccessDoor(doorToken, false, null, null, null, null);
                    }
                }
                else
                {
                    // The legacy path checks its own door array, which can differ in length from
                    // the current one.
                    if (_doorsLegacy.Length > (int)pointID)
                    {
                        doorToken = PointIDToTokenLegacy(pointID, TokenType.Reader, TokenType.DoorToken);

                        _doorControlServiceLegacy.AccessDoor(doorToken, false, null, null, null, null);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, "Controller " + _controllerID.ToString(), "MomentaryUnlock()", e);
            }
        }

        /// <summary>
        /// Gives a door a schedule configuration through the current door control service. The door
        /// unlocks on entering the given schedule or its two holiday variants, and locks under the
        /// standard_always schedule.
        /// </summary>
        private void AddOrModifyDoorSchedule(ushort pointID, ushort scheduleID)
        {
            AxisDoorControlService.DoorScheduleConfiguration dsc = new AxisDoorControlService.DoorScheduleConfiguration();
            AxisDoorControlService.DoorSchedule ds = new AxisDoorControlService.DoorSchedule();
            List<AxisDoorControlService.ScheduledState> scList = new List<AxisDoorControlService.ScheduledState>();

            AxisDoorControlService.ScheduledState sc = new AxisDoorControlService.ScheduledState();
            string doorToken = string.Empty;

            try
            {
                // The lookup uses the door token type for both arguments. A null or empty result
                // skips the whole update with no log entry.
                doorToken = PointIDToToken(pointID, TokenType.Door, TokenType.Door);

                if (doorToken != null && doorToken != string.Empty)
                {
                    // The schedule tokens are built from the schedule ID. For example, ID 3 gives
                    // time_schedule_3, holiday_time_schedule_3 and
                    // holiday_additive_time_schedule_3, and entering any of them unlocks the door.
                    sc.ScheduleToken = new string[] { "time_schedule_" + scheduleID.ToString(), "holiday_time_schedule_" + scheduleID.ToString(), "holiday_additive_time_schedule_" + scheduleID.ToString() };
                    sc.EnterAction = AxisDoorControlService.DoorActionType.Unlock;
                    scList.Add(sc);

                    // A new instance is created so that the unlock state already in the list keeps
                    // its values.
                    sc = new AxisDoorControlService.ScheduledState();
                    sc.ScheduleToken = new string[] { "standard_always" };
                    // The second state locks the door when the standard_always schedule is
                    // entered.
                    sc.EnterAction = AxisDoorControlService.DoorActionType.Lock;
                    scList.Add(sc);

                    // Both states go into one DoorSchedule, with the unlock state first.
                    ds.ScheduledState = scList.ToArray();

                    dsc.DoorSchedule = new AxisDoorControlService.DoorSchedule[] { ds };
                    // The configuration token is the door token, so each door has one schedule
                    // configuration, and a new call for the same door sets that same one.
                    dsc.token = doorToken;
                    dsc.Name = string.Empty;
                    dsc.Description = string.Empty;

                    // The configuration is sent as a one-element array.
                    _axisDoorService.SetDoorScheduleConfiguration(new AxisDoorControlService.DoorScheduleConfiguration[] { dsc });
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, "Controller " + _controllerID.ToString(), "AddOrModifyDoorSchedule()", e);
            }
        }

        /// <summary>
        /// Does the same work as AddOrModifyDoorSchedule, but on the legacy door control service
        /// and with the legacy token lookup.
        /// </summary>
        private void AddOrModifyDoorScheduleLegacy(ushort pointID, ushort scheduleID)
        {
            AxisDoorControlServiceLegacy.DoorScheduleConfiguration dsc = new AxisDoorControlServiceLegacy.DoorScheduleConfiguration();
            AxisDoorControlServiceLegacy.DoorSchedule ds = new AxisDoorControlServiceLegacy.DoorSchedule();
            List<AxisDoorControlServiceLegacy.ScheduledState> scList = new List<AxisDoorControlServiceLegacy.ScheduledState>();

            AxisDoorControlServiceLegacy.ScheduledState sc = new AxisDoorControlServiceLegacy.ScheduledState();
            string doorToken = string.Empty;

            try
            {
                // A null or empty door token skips the update, as in the current version.
                doorToken = PointIDToTokenLegacy(pointID, TokenType.Door, TokenType.Door);

                if (doorToken != null && doorToken != string.Empty)
                {
                    // The unlock state is bound to the same three schedule tokens that are derived
                    // from the schedule ID.
                    sc.ScheduleToken = new string[] { "time_schedule_" + scheduleID.ToString(), "holiday_time_schedule_" + scheduleID.ToString(), "holiday_additive_time_schedule_" + scheduleID.ToString() };
                    sc.EnterAction = AxisInterface.AxisDoorControlServiceLegacy.DoorActionType.Unlock;
                    scList.Add(sc);

                    sc = new AxisDoorControlServiceLegacy.ScheduledState();
                    // The lock state again uses standard_always.
                    sc.ScheduleToken = new string[] { "standard_always" };
                    sc.EnterAction = AxisInterface.AxisDoorControlServiceLegacy.DoorActionType.Lock;
                    scList.Add(sc);

                    ds.ScheduledState = scList.ToArray();

                    dsc.DoorSchedule = new  AxisInterface.AxisDoorControlServiceLegacy.DoorSchedule[] { ds };
                    // The configuration is keyed by the door token, so each door holds one legacy
                    // schedule configuration.
                    dsc.token = doorToken;
                    dsc.Name = string.Empty;
                    dsc.Description = string.Empty;

                    _axisDoorServiceLegacy.SetDoorScheduleConfiguration(new  AxisDoorControlServiceLegacy.DoorScheduleConfiguration[] { dsc });
                }
            }
            catch (Exception e)
            {
                // Failures are logged under the name AddOrModifyDoorSchedule(), the same name as
                // the current version.
                Logger.Instance.LogException(ISLoggingLevel.CRITICAL, "Controller " + _controllerID.ToString(), "AddOrModifyDoorSchedule()", e);
            }
        }
    }
}
