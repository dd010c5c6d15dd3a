/*
 * Builds the legacy access configuration for an Axis controller and converts between numeric point
 * IDs and device tokens. GenerateAccessLegacy turns the panel's door setup into one access
 * controller, a set of access points and one access profile, and pushes them to _pacsServiceLegacy
 * in that order. The two RS-485 helpers map a reader type to an IdPoint protocol setting, one for
 * the current ID point service and one for the legacy one. PointIDToToken and its legacy twin scan
 * the shared _ioAssign list, then access points or doors, to turn an index into a token. TokenToID
 * goes the other way, first by token substrings, then through access points and IO assignments,
 * and returns 0, 1 or -1.
 */
using IS2000Common.BaseClass;
using System;
using System.Collections.Generic;
using System.Linq;
using IS2000Common;
using AxisInterface.AxisIdPointService;
using AxisInterface.AxisDoorControlService;
using AxisInterface.AxisIOService;
using AxisInterface.AxisIdPointServiceLegacy;
using AxisInterface.PACSServiceLegacy;
using System.ServiceModel;
using AxisInterface.DoorControlServiceLegacy;
using AxisInterface.PACSAxisService;
using AxisInterface.AxisObjects;
using Legacy_AccessPoint = AxisInterface.PACSServiceLegacy.AccessPoint;
using Legacy_AccessController = AxisInterface.PACSServiceLegacy.AccessController;
using Legacy_AccessProfile = AxisInterface.PACSServiceLegacy.AccessProfile;
using Legacy_AccessPolicy = AxisInterface.PACSServiceLegacy.AccessPolicy;
using Legacy_Attribute = AxisInterface.PACSServiceLegacy.Attribute;
using Legacy_IdPointDevice = AxisInterface.PACSServiceLegacy.IdPointDevice;

namespace AxisInterface
{
    partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Builds every legacy access object from the panel settings and sends them to the device.
        /// Each access point gets a matching access policy with the "standard_always" schedule, and
        /// its token is also listed on the controller. So for every point the token must appear in
        /// apTokenList, apLegacyList and apList alike, or the controller, the point set and the
        /// profile no longer describe the same points.
        /// </summary>
        private void GenerateAccessLegacy(AxisPanelSettings settings)
        {
            List<Legacy_AccessPoint> apLegacyList = new List<Legacy_AccessPoint>();
            // Tokens that become the controller's AccessPoint array. In some cases they are added
            // up front with AddRange, and in others one by one as each point is built. Either way
            // they must equal the ap.token values set below.
            List<string> apTokenList = new List<string>();
            // Reused for each access point in turn. It is reassigned to a new instance before each
            // one, so earlier points already added to apLegacyList are not changed.
            Legacy_AccessPoint ap;
            Legacy_AccessController ac = new Legacy_AccessController();
            Legacy_AccessProfile ap1 = new Legacy_AccessProfile();
            // One policy per access point, all gathered into the single profile ap1 at the end.
            List<Legacy_AccessPolicy> apList = new List<Legacy_AccessPolicy>();

            ac.Name = settings.ControllerName;
            ac.Description = settings.ControllerName;
            // The controller token is derived from the serial number, so a serial of "X1" gives
            // "Axis-X1 AccessController".
            ac.token = string.Format("Axis-{0} AccessController", SerialNumber);

            // A DoorSetup value with no case here leaves all three lists empty. The controller is
            // then pushed with no access points, and the profile with no policies.
            switch (settings.DoorSetupType)
            {
                case DoorSetup.OneDoor:
                    // Listed first so the controller shows the reader before the REX, in the same
                    // order as the two points built below.
                    apTokenList.AddRange(new string[] { SerialNumber + "_AP_Door1_Reader", SerialNumber + "_AP_Door1_REX" });
                    ap = new Legacy_AccessPoint();
                    ap.Action = "Access";
                    ap.Description = "Door 1 Reader";
                    ap.Enabled = true;
                    // Both Door 1 points use the same Entity, so the reader and the REX act on one
                    // door.
                    ap.Entity = SerialNumber + "_Door_1";
                    ap.Name = "Door 1 Reader";
                    ap.Attribute = new Legacy_Attribute[] {
                        new Legacy_Attribute { Name = "Direction", Value = "in" }
                    };
                    // Ties the point to the reader's id point by token. TokenToID later follows
                    // this first IdPointDevice entry back to an IO assignment.
                    ap.IdPointDevice = new Legacy_IdPointDevice[] {
                        new Legacy_IdPointDevice { IdPoint = SerialNumber + "_Reader_1" }
                    };
                    ap.token = SerialNumber + "_AP_Door1_Reader";
                    // The reader point accepts only the card-only authentication profile.
                    ap.AuthenticationProfile = new string[] { AxisConstants.CARD_ONLY.token };
                    apLegacyList.Add(ap);
                    apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                    ap = new Legacy_AccessPoint();
                    // With SilentREX set, the REX point grants access without unlocking; otherwise
                    // it acts like a normal "Access" point.
                    ap.Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access";
                    ap.Description = "Door 1 REX";
                    ap.Enabled = true;
                    ap.Entity = SerialNumber + "_Door_1";
                    ap.Name = "Door 1 REX";
                    ap.Attribute = new Legacy_Attribute[] {
                        new Legacy_Attribute { Name = "Direction", Value = "out" }
                    };
                    ap.IdPointDevice = new Legacy_IdPointDevice[] {
                        new Legacy_IdPointDevice { IdPoint = SerialNumber + "_REX_1" }
                    };
                    ap.token = SerialNumber + "_AP_Door1_REX";
                    // The REX point accepts only the REX authentication profile, so a card shown
                    // to it would not match this point's profile.
                    ap.AuthenticationProfile = new string[] { AxisConstants.REX.token };
                    apLegacyList.Add(ap);
                    apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                    break;
                // One door with an IN reader and an OUT reader, plus up to two optional REX
                // points. Only the two reader tokens are listed up front; REX tokens are appended
                // inside their if blocks.
                case DoorSetup.OneDoorTwoReader:
                    apTokenList.AddRange(new string[] { SerialNumber + "_AP_DoorIN", SerialNumber + "_AP_DoorOUT" });
                    ap = new Legacy_AccessPoint();
                    ap.Action = "Access";
                    ap.Description = "Door Reader IN";
                    ap.Enabled = true;
                    ap.Entity = SerialNumber + "_Door_1";
                    ap.Name = "Door Reader IN";
                    ap.Attribute = new Legacy_Attribute[] {
                        new Legacy_Attribute { Name = "Direction", Value = "in" }
                    };
                    ap.IdPointDevice = new Legacy_IdPointDevice[] {
                        new Legacy_IdPointDevice { IdPoint = SerialNumber + "_Reader_IN" }
                    };
                    ap.token = SerialNumber + "_AP_DoorIN";
                    // When a first REX is fitted, the IN reader accepts both the card-only and REX
                    // profiles. With NoREX it keeps card-only, so FirstREX = NoREX gives one
                    // profile and any other value gives two.
                    ap.AuthenticationProfile = (settings.Door1.FirstREX == REXType.NoREX) ?
                        new string[] { AxisConstants.CARD_ONLY.token } : new string[] { AxisConstants.CARD_ONLY.token, AxisConstants.REX.token };
                    apLegacyList.Add(ap);
                    apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                    ap = new Legacy_AccessPoint();
                    ap.Action = "Access";
                    ap.Description = "Door Reader OUT";
                    ap.Enabled = true;
                    ap.Entity = SerialNumber + "_Door_1";
                    ap.Name = "Door Reader OUT";
                    ap.Attribute = new Legacy_Attribute[] {
                        new Legacy_Attribute { Name = "Direction", Value = "out" }
                    };
                    ap.IdPointDevice = new Legacy_IdPointDevice[] {
                        new Legacy_IdPointDevice { IdPoint = SerialNumber + "_Reader_OUT" }
                    };
                    ap.token = SerialNumber + "_AP_DoorOUT";
                    // Same choice for the OUT reader, driven by SecondREX instead of FirstREX.
                    ap.AuthenticationProfile = (settings.Door1.SecondREX == REXType.NoREX) ?
                        new string[] { AxisConstants.CARD_ONLY.token } : new string[] { AxisConstants.CARD_ONLY.token, AxisConstants.REX.token };
                    apLegacyList.Add(ap);
                    apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                    // The REX IN point exists only when FirstREX is not NoREX. Its token is added
                    // to apTokenList after the point is built, so it follows the two reader
                    // tokens.
                    if (settings.Door1.FirstREX != REXType.NoREX)
                    {
                        ap = new Legacy_AccessPoint();
                        // Door1.SilentREX covers both REX points of this single door.
                        ap.Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access";
                        ap.Description = "Door REX IN";
                        ap.Enabled = true;
                        ap.Entity = SerialNumber + "_Door_1";
                        ap.Name = "Door REX IN";
                        ap.Attribute = new Legacy_Attribute[] {
                            new Legacy_Attribute { Name = "Direction", Value = "in" }
                        };
                        ap.IdPointDevice = new Legacy_IdPointDevice[] {
                            new Legacy_IdPointDevice { IdPoint = SerialNumber + "_REX_IN" }
                        };
                        ap.token = SerialNumber + "_AP_DoorRexIN";
                        ap.AuthenticationProfile = new string[] { AxisConstants.REX.token };
                        apLegacyList.Add(ap);
                        apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                        apTokenList.Add(SerialNumber + "_AP_DoorRexIN");
                    }
                    // The REX OUT point depends on SecondREX alone. With both REX inputs fitted
                    // the controller lists four tokens: IN, OUT, RexIN, RexOUT.
                    if (settings.Door1.SecondREX != REXType.NoREX)
                    {
                        ap = new Legacy_AccessPoint();
                        ap.Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access";
                        ap.Description = "Door REX OUT";
                        ap.Enabled = true;
                        ap.Entity = SerialNumber + "_Door_1";
                        ap.Name = "Door REX OUT";
                        ap.Attribute = new Legacy_Attribute[] {
                            new Legacy_Attribute { Name = "Direction", Value = "out" }
                        };
                        ap.IdPointDevice = new Legacy_IdPointDevice[] {
                            new Legacy_IdPointDevice { IdPoint = SerialNumber + "_REX_OUT" }
                        };
                        ap.token = SerialNumber + "_AP_DoorRexOUT";
                        ap.AuthenticationProfile = new string[] { AxisConstants.REX.token };
                        apLegacyList.Add(ap);
                        apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                        apTokenList.Add(SerialNumber + "_AP_DoorRexOUT");
                    }
                    break;
                // Two independent doors, each with a reader and a REX point. All four tokens are
                // listed up front in the order the points are built below.
                case DoorSetup.TwoDoor:
                    apTokenList.AddRange(new string[] { SerialNumber + "_AP_Door1_Reader", SerialNumber + "_AP_Door1_REX", SerialNumber + "_AP_Door2_Reader", SerialNumber + "_AP_Door2_REX" });
                    ap = new Legacy_AccessPoint();

                    ap.Action = "Access";
                    ap.Description = "Door 1 Reader";
                    ap.Enabled = true;
                    ap.Entity = SerialNumber + "_Door_1";
                    ap.Name = "Door 1 Reader";
                    ap.Attribute = new Legacy_Attribute[] {
                        new Legacy_Attribute { Name = "Direction", Value = "in" }
                    };
                    ap.IdPointDevice = new Legacy_IdPointDevice[] {
                        new Legacy_IdPointDevice { IdPoint = SerialNumber + "_Reader_1" }
                    };
                    // Setting AuthenticationProfile before token here has the same effect as the
                    // reverse order used elsewhere, since both are plain assignments.
                    ap.AuthenticationProfile = new string[] { AxisConstants.CARD_ONLY.token };
                    ap.token = SerialNumber + "_AP_Door1_Reader";
                    apLegacyList.Add(ap);
                    apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                    ap = new Legacy_AccessPoint();

                    // Door 1's REX uses Door1.SilentREX, while Door 2's REX below uses
                    // Door2.SilentREX, so the two doors can differ.
                    ap.Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access";
                    ap.Description = "Door 1 REX";
                    ap.Enabled = true;
                    ap.Entity = SerialNumber + "_Door_1";
                    ap.Name = "Door 1 REX";
                    ap.Attribute = new Legacy_Attribute[] {
                        new Legacy_Attribute { Name = "Direction", Value = "out" }
                    };
                    ap.IdPointDevice = new Legacy_IdPointDevice[] {
                        new Legacy_IdPointDevice { IdPoint = SerialNumber + "_REX_1" }
                    };
                    ap.token = SerialNumber + "_AP_Door1_REX";
                    ap.AuthenticationProfile = new string[] { AxisConstants.REX.token };
                    apLegacyList.Add(ap);
                    apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                    ap = new Legacy_AccessPoint();

                    ap.Action = "Access";
                    ap.Description = "Door 2 Reader";
                    ap.Enabled = true;
                    // The Door 2 points use the "_Door_2" entity and the "_Reader_2"/"_REX_2" id
                    // points. TokenToID maps these names to index 1.
                    ap.Entity = SerialNumber + "_Door_2";
                    ap.Name = "Door 2 Reader";
                    ap.Attribute = new Legacy_Attribute[] {
                        new Legacy_Attribute { Name = "Direction", Value = "in" }
                    };
                    ap.IdPointDevice = new Legacy_IdPointDevice[] {
                        new Legacy_IdPointDevice { IdPoint = SerialNumber + "_Reader_2" }
                    };
                    ap.token = SerialNumber + "_AP_Door2_Reader";
                    ap.AuthenticationProfile = new string[] { AxisConstants.CARD_ONLY.token };
                    apLegacyList.Add(ap);
                    apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                    ap = new Legacy_AccessPoint();

                    ap.Action = settings.Door2.SilentREX ? "AccessDoorWithoutUnlock" : "Access";
                    ap.Description = "Door 2 REX";
                    ap.Enabled = true;
                    ap.Entity = SerialNumber + "_Door_2";
                    ap.Name = "Door 2 REX";
                    ap.Attribute = new Legacy_Attribute[] {
                        new Legacy_Attribute { Name = "Direction", Value = "out" }
                    };
                    ap.IdPointDevice = new Legacy_IdPointDevice[] {
                        new Legacy_IdPointDevice { IdPoint = SerialNumber + "_REX_2" }
                    };
                    ap.token = SerialNumber + "_AP_Door2_REX";
                    ap.AuthenticationProfile = new string[] { AxisConstants.REX.token };
                    apLegacyList.Add(ap);
                    apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                    break;
                // For each A9188 peripheral this creates 16 floor access points, one per output
                // index 0 to 15. Other product types are skipped, and with no A9188 in the list no
                // points are created.
                case DoorSetup.ElevatorControl:
                    ap = new Legacy_AccessPoint();
                    foreach (AxisNetworkPeripheral anp in settings.PeripheralList)
                    {
                        if (anp.ProductType == AxisProductType.A9188)
                        {
                            // Called once for each A9188 peripheral, before its 16 points are
                            // built.
                            SetupElevatorSubcontroller(anp, true);
                            for (int j = 0; j < 16; j++)
                            {
                                ap = new Legacy_AccessPoint();
                                ap.Action = "Access";
                                ap.Description = "Output " + j + " Floor";
                                ap.Enabled = true;
                                // The Entity joins the sub-controller address and output index.
                                // Address "2" with j = 5 gives "2.O5". PointIDToToken's Door
                                // branch searches door tokens for a suffix of this same form.
                                ap.Entity = anp.SubControllerAddress + ".O" + j;
                                ap.Name = anp.SubControllerAddress + ".O" + j + " Floor";
                                ap.Attribute = new Legacy_Attribute[] {
                                    new Legacy_Attribute { Name = "Direction", Value = "in" }
                                };
                                ap.IdPointDevice = new Legacy_IdPointDevice[] {
                                    new Legacy_IdPointDevice { IdPoint = SerialNumber + "_Reader_1" }
                                };
                                // Address "2" with j = 5 gives the token "2_AP_Output_5_Floor".
                                // This contains none of the substrings TokenToID checks first, so
                                // such tokens go on to its type-based lookup.
                                ap.token = anp.SubControllerAddress + "_AP_Output_" + j + "_Floor";
                                ap.AuthenticationProfile = new string[] { AxisConstants.CARD_ONLY.token };
                                apLegacyList.Add(ap);
                                // Added inline so apTokenList keeps the same order as apLegacyList
                                // for the elevator points.
                                apTokenList.Add(ap.token);
                                apList.Add(new Legacy_AccessPolicy { AccessPoint = ap.token, Schedule = new string[] { "standard_always" } });
                            }
                        }
                    }
                    break;
            }
            ac.AccessPoint = apTokenList.ToArray();
            ap1.Name = "rexEnablerAccessProfile";
            // A fixed literal token, the same on every call.
            ap1.token = "5ae2645fbb8ef92a3466b5c5dd6b4e21";
            ap1.Description = "";
            // The profile carries every policy built above, one per access point. Its own schedule
            // is also "standard_always".
            ap1.AccessPolicy = apList.ToArray();
            ap1.Schedule = new string[] { "standard_always" };
            ap1.Enabled = true;
            // Sent in order: controller, then access points, then profile. The controller and the
            // profile's policies both name access-point tokens built in this method.
            _pacsServiceLegacy.SetAccessController(new Legacy_AccessController[] { ac });
            _pacsServiceLegacy.SetAccessPoint(apLegacyList.ToArray());
            _pacsServiceLegacy.SetAccessProfile(new Legacy_AccessProfile[] { ap1 });
        }

        /// <summary>
        /// Maps an RS-485 reader type to the IdPoint protocol setting. Full types set the
        /// "RS-485FD" key and Half types the "RS-485HD" key, with value "HADP" or "OSDP". Any other
        /// reader type returns null, so callers must check for null before using the result.
        /// </summary>
        private AxisIdPointService.Configuration RS485IdPointDescriptior(ReaderType rType)
        {
            AxisIdPointService.Configuration config = null;
            switch (rType)
            {
                case ReaderType.RS485_Full_HADP:
                    config = new AxisIdPointService.Configuration { Name = "IdPoint.RS-485FD.Protocol", Value = "HADP" };
                    break;
                case ReaderType.RS485_Half_HADP:
                    config = new AxisIdPointService.Configuration { Name = "IdPoint.RS-485HD.Protocol", Value = "HADP" };
                    break;
                case ReaderType.RS485_Full_OSDP:
                    config = new AxisIdPointService.Configuration { Name = "IdPoint.RS-485FD.Protocol", Value = "OSDP" };
                    break;
                case ReaderType.RS485_Half_OSDP:
                    config = new AxisIdPointService.Configuration { Name = "IdPoint.RS-485HD.Protocol", Value = "OSDP" };
                    break;
            }
            return config;
        }

        /// <summary>
        /// The same mapping as RS485IdPointDescriptior, built with the legacy service's
        /// Configuration type. The two switches must be changed together to stay in step.
        /// </summary>
        private AxisIdPointServiceLegacy.Configuration RS485IdPointDescriptiorLegacy(ReaderType rType)
        {
            AxisIdPointServiceLegacy.Configuration config = null;
            switch (rType)
            {
                case ReaderType.RS485_Full_HADP:
                    config = new AxisIdPointServiceLegacy.Configuration { Name = "IdPoint.RS-485FD.Protocol", Value = "HADP" };
                    break;
                case ReaderType.RS485_Half_HADP:
                    config = new AxisIdPointServiceLegacy.Configuration { Name = "IdPoint.RS-485HD.Protocol", Value = "HADP" };
                    break;
                case ReaderType.RS485_Full_OSDP:
                    config = new AxisIdPointServiceLegacy.Configuration { Name = "IdPoint.RS-485FD.Protocol", Value = "OSDP" };
                    break;
                case ReaderType.RS485_Half_OSDP:
                    config = new AxisIdPointServiceLegacy.Configuration { Name = "IdPoint.RS-485HD.Protocol", Value = "OSDP" };
                    break;
            }
            return config;
        }

        /// <summary>
        /// Resolves a point index to a token. ttype picks which IO name to look for in _ioAssign,
        /// and the first IoUser token found there is taken. requestedTokenType then decides whether
        /// that token is returned as is, or turned into an access-point token, a door entity, or a
        /// door token by output suffix.
        /// </summary>
        private string PointIDToToken(ushort pointID, TokenType ttype, TokenType requestedTokenType)
        {
            string token = string.Empty;
            string searchToken = string.Empty;
            string relToken = string.Empty;
            bool isPointIDDoor2 = false;

            switch (ttype)
            {
                case TokenType.Door:
                    // Only 0 counts as the first point; every other value, such as 1 or 7, selects
                    // the second ("H2", "Reader2" or "IN4").
                    searchToken = pointID == 0 ? "H1" : "H2";
                    break;
                case TokenType.Reader:
                    searchToken = pointID == 0 ? "Reader1" : "Reader2";
                    break;
                case TokenType.REX:
                    searchToken = pointID == 0 ? "IN2" : "IN4";
                    break;
            }
            // Scans the assignments in list order and stops at the first match. Whatever entries
            // come after the match are never examined.
            foreach (IoAssignment ioa in _ioAssign)
            {
                // isPointIDDoor2 becomes true when any "H1" entry has users. Later it lets an "H2"
                // search fall back to the relay1 token.
                if (ioa.IoName == "H1")
                {
                    if (ioa.IoUser != null)
                    {
                        isPointIDDoor2 = true;
                    }
                }
                // Remembers the first user of "relay1" as a fallback token. A later "relay1" entry
                // would overwrite it. If the loop breaks before reaching relay1, relToken stays
                // empty.
                if (ioa.IoName == "relay1" && ioa.IoUser != null)
                {
                    relToken = ioa.IoUser[0].token;
                }
                // Direct IO-name match for Reader and REX searches. A Door search never matches
                // here, so for Door the loop always runs through every entry.
                if (ttype != TokenType.Door && ioa.IoName == searchToken && ioa.IoUser != null)
                {
                    token = ioa.IoUser[0].token;
                    break;
                }
                // Reader 1 can also be a Wiegand1 or serial port 0 (full or half duplex)
                // assignment. Whichever matching entry comes first in _ioAssign wins.
                if (searchToken == "Reader1" && ioa.IoUser != null &&
                    (ioa.IoName == "Wiegand1" || ioa.IoName == "Ser0fd" || ioa.IoName == "Ser0hd"))
                {
                    token = ioa.IoUser[0].token;
                    break;
                }
                if (searchToken == "Reader2" && ioa.IoUser != null &&
                    (ioa.IoName == "Wiegand2" || ioa.IoName == "Ser2fd" || ioa.IoName == "Ser2hd"))
                {
                    token = ioa.IoUser[0].token;
                    break;
                }
                // For every search other than Reader1/Reader2, any entry the loop passes without
                // breaking switches requestedTokenType to Door. Example: a REX search where "IN2"
                // is the second entry sets Door on the first pass. If "IN2" is the first entry,
                // the loop breaks before this line and the caller's requested type is kept.
                if (searchToken != "Reader2" && searchToken != "Reader1")
                {
                    requestedTokenType = TokenType.Door;
                }
            }
            // When nothing matched, an "H1" search, or an "H2" search while H1 has users, falls
            // back to the relay1 token. That token may itself be empty.
            if (token == string.Empty)
            {
                if (searchToken == "H1" || (isPointIDDoor2 && searchToken == "H2"))
                    token = relToken;
            }
            // Any requestedTokenType not listed here returns the token unchanged.
            switch (requestedTokenType)
            {
                case TokenType.AccessPointToken:
                    token = IDTokenToAPToken(token);
                    break;
                case TokenType.DoorToken:
                    // A DoorToken request first converts to an access-point token, then swaps it
                    // for that point's Entity. If no access point has that token, the access-point
                    // token itself is returned.
                    token = IDTokenToAPToken(token);
                    foreach (PACSAxisService.AccessPoint ax in _accessPoints)
                    {
                        if (ax.token == token)
                        {
                            token = ax.Entity;
                            break;
                        }
                    }
                    break;
                case TokenType.Door:
                    // Integer division splits the index into a prefix and an output number.
                    // pointID 37 gives 37 / 16 = 2 and 37 % 16 = 5, so the suffix is "2.O5".
                    string endingToken = (pointID / 16) + ".O" + pointID % 16;
                    // Takes the first door whose token ends with the suffix, ignoring case. If no
                    // door matches, token keeps the value found above.
                    AxisDoorControlService.Door d = _doors.FirstOrDefault(door => door.token.EndsWith(endingToken, StringComparison.InvariantCultureIgnoreCase));
                    if (d != null)
                    {
                        token = d.token;
                    }
                    break;
            }
            return token;
        }

        /// <summary>
        /// Works like PointIDToToken, but reads the legacy collections and the legacy conversion.
        /// Both share _ioAssign, so a change to the IO-name rules must be made in both methods.
        /// </summary>
        private string PointIDToTokenLegacy(ushort pointID, TokenType ttype, TokenType requestedTokenType)
        {
            string token = string.Empty;
            string searchToken = string.Empty;
            string relToken = string.Empty;
            bool isPointIDDoor2 = false;

            switch (ttype)
            {
                case TokenType.Door:
                    searchToken = pointID == 0 ? "H1" : "H2";
                    break;
                case TokenType.Reader:
                    searchToken = pointID == 0 ? "Reader1" : "Reader2";
                    break;
                case TokenType.REX:
                    searchToken = pointID == 0 ? "IN2" : "IN4";
                    break;
            }
            foreach (IoAssignment ioa in _ioAssign)
            {
                if (ioa.IoName == "H1")
                {
                    if (ioa.IoUser != null)
                    {
                        isPointIDDoor2 = true;
                    }
                }
                if (ioa.IoName == "relay1" && ioa.IoUser != null)
                {
                    relToken = ioa.IoUser[0].token;
                }
                // For Reader and REX searches the first assignment with a matching name and any
                // users supplies the token. A Door search never matches here.
                if (ttype != TokenType.Door && ioa.IoName == searchToken && ioa.IoUser != null)
                {
                    token = ioa.IoUser[0].token;
                    break;
                }
                if (searchToken == "Reader1" && ioa.IoUser != null &&
                    (ioa.IoName == "Wiegand1" || ioa.IoName == "Ser0fd" || ioa.IoName == "Ser0hd"))
                {
                    token = ioa.IoUser[0].token;
                    break;
                }
                if (searchToken == "Reader2" && ioa.IoUser != null &&
                    (ioa.IoName == "Wiegand2" || ioa.IoName == "Ser2fd" || ioa.IoName == "Ser2hd"))
                {
                    token = ioa.IoUser[0].token;
                    break;
                }
                // As in the non-legacy method, this can switch the requested type to Door before a
                // match is reached.
                if (searchToken != "Reader2" && searchToken != "Reader1")
                {
                    requestedTokenType = TokenType.Door;
                }
            }
            if (token == string.Empty)
            {
                if (searchToken == "H1" || (isPointIDDoor2 && searchToken == "H2"))
                    token = relToken;
            }
            switch (requestedTokenType)
            {
                case TokenType.AccessPointToken:
                    // Uses IDTokenToAPTokenLegacy in place of the non-legacy conversion.
                    token = IDTokenToAPTokenLegacy(token);
                    break;
                case TokenType.DoorToken:
                    token = IDTokenToAPTokenLegacy(token);
                    // Looks up the Entity among _accessPointsLegacy, so the legacy access-point
                    // list must be loaded for this branch to return an entity.
                    foreach (PACSServiceLegacy.AccessPoint ax in _accessPointsLegacy)
                    {
                        if (ax.token == token)
                        {
                            token = ax.Entity;
                            break;
                        }
                    }
                    break;
                case TokenType.Door:
                    // pointID 18 gives 18 / 16 = 1 and 18 % 16 = 2, so the suffix is "1.O2".
                    string endingToken = (pointID / 16) + ".O" + pointID % 16;
                    // Searches _doorsLegacy and returns the first door whose token has this
                    // suffix; with no match, the earlier token stands.
                    DoorControlServiceLegacy.Door d = _doorsLegacy.FirstOrDefault(door => door.token.EndsWith(endingToken, StringComparison.InvariantCultureIgnoreCase));
                    if (d != null)
                    {
                        token = d.token;
                    }
                    break;
            }
            return token;
        }

        /// <summary>
        /// Returns 0 or 1 for the first or second door-side point, and -1 when the token can't be
        /// placed. Known substrings are tried first. Only if none is present does tType choose a
        /// lookup through access points and IO assignments. A null token throws
        /// NullReferenceException at the first Contains call.
        /// </summary>
        private int TokenToID(string token, TokenType tType)
        {
            int returnVal = -1;                 // -1 is the return value if something goes wrong
            string searchToken = string.Empty;  // "Idpoint(ip)" is what we are looking for
            PACSAxisService.AccessPoint ap = null;        // access point holds the idpoint(ip)
            bool found = false;

            // check token for Door or Reader number.
            if (token.Contains("_Door_1") || token.Contains("_AP_Door1_Reader") || token.Contains("_AP_Door1_REX")
                || token.Contains("_Reader_1") || token.Contains("_REX_1") || token.Contains("Reader_IN") || token.Contains("REX_IN")
                || token.Contains("_AP_DoorIN"))
            {
                // Contains is case-sensitive and the first group is tested first. "X_AP_DoorRexIN"
                // matches neither group, since it holds "RexIN" and not "REX_IN", so it falls
                // through to the tType lookup.
                returnVal = 0;
            }
            else if (token.Contains("_Door_2") || token.Contains("_AP_Door2_Reader") || token.Contains("_AP_Door2_REX")
                || token.Contains("_Reader_2") || token.Contains("_REX_2") || token.Contains("Reader_OUT") || token.Contains("REX_OUT")
                || token.Contains("_AP_DoorOUT"))
            {
                returnVal = 1;
            }
            else
            {
                // A tType other than the three handled here leaves returnVal at -1.
                switch (tType)
                {
                    case TokenType.DoorToken:
                        // in the case a door token (Entity in the access point) is sent in,
                        // search through the token to get the Idpoint(ip) name
                        foreach (PACSAxisService.AccessPoint l_ap in _accessPoints)
                        {
                            // Takes the first access point whose Entity equals the token. Several
                            // points can share an Entity, such as a reader and a REX on one door.
                            if (l_ap.Entity == token)
                            {
                                ap = l_ap;
                                break;
                            }
                        }
                        // if the idpoint(ip) name is available, search throught the io assignment
                        // to see if its a Door, it should always be. However,
                        // microcontrollers can contain a lot of things, so you never know...
                        if (ap != null && ap.IdPointDevice != null)
                        {
                            // only the first 1 has the idpoint needed
                            searchToken = ap.IdPointDevice[0].IdPoint;
                            // An empty IdPointDevice array throws IndexOutOfRangeException when
                            // its first element is read just above. A user found under an IO name
                            // outside both lists does not stop the search, so a later assignment
                            // holding the same user can still decide the result.
                            foreach (IoAssignment ioa in _ioAssign)
                            {
                                if (ioa.IoUser != null)
                                {
                                    foreach (IoUser user in ioa.IoUser)
                                    {
                                        if (user.token == searchToken)
                                        {
                                            // search for H1 or H2, "Wiegand" relates to door paxton legacy readers
                                            // Ser0 and Ser2 are RS485 ports 0 and 2, could mean Door 1 or Door 2
                                            // which is to be assumed as #0 and #1 respectivly
                                            if (ioa.IoName == "H1" || ioa.IoName == "IN2" || ioa.IoName == "Wiegand1"
                                                || ioa.IoName == "Ser0fd" || ioa.IoName == "Ser0hd")
                                            {
                                                returnVal = 0;
                                                found = true;
                                                break;
                                            }
                                            else if (ioa.IoName == "H2" || ioa.IoName == "IN4" || ioa.IoName == "Wiegand2"
                                                || ioa.IoName == "Ser2fd" || ioa.IoName == "Ser2hd")
                                            {
                                                returnVal = 1;
                                                found = true;
                                                break;
                                            }
                                        }
                                    }
                                }
                                // found carries the inner break out to this loop, so the first
                                // deciding assignment fixes the result.
                                if (found)
                                {
                                    break;
                                }
                            }
                        }
                        break;
                    case TokenType.IDPointToken:
                        // An id point token is looked up directly, with no access-point step.
                        searchToken = token;
                        foreach (IoAssignment ioa in _ioAssign)
                        {
                            if (ioa.IoUser != null)
                            {
                                foreach (IoUser user in ioa.IoUser)
                                {
                                    if (user.token == searchToken)
                                    {
                                        // search for H1 or H2, "Wiegand" relates to door paxton legacy readers
                                        // Ser0 and Ser2 are RS485 ports 0 and 2, could mean Door 1 or Door 2
                                        // which is to be assumed as #0 and #1 respectivly
                                        if (ioa.IoName == "H1" || ioa.IoName == "IN2" || ioa.IoName == "Wiegand1"
                                            || ioa.IoName == "Ser0fd" || ioa.IoName == "Ser0hd")
                                        {
                                            returnVal = 0;
                                            found = true;
                                            break;
                                        }
                                        else if (ioa.IoName == "H2" || ioa.IoName == "IN4" || ioa.IoName == "Wiegand2"
                                            || ioa.IoName == "Ser2fd" || ioa.IoName == "Ser2hd")
                                        {
                                            returnVal = 1;
                                            found = true;
                                            break;
                                        }
                                    }
                                }
                            }
                            if (found)
                            {
                                break;
                            }
                        }
                        break;
                    case TokenType.AccessPointToken:
                        // in the case a access point token is sent in,
                        // search through the token to get the Idpoint(ip) name
                        foreach (PACSAxisService.AccessPoint l_ap in _accessPoints)
                        {
                            // Matches on the access point's own token, not its Entity as in the
                            // DoorToken branch.
                            if (l_ap.token == token)
                            {
                                ap = l_ap;
                                break;
                            }
                        }
                        // if the idpoint(ip) name is available, search throught the io assignment
                        // to see if its a Door, it should always be. However,
                        // microcontrollers can contain a lot of things, so you never know...
                        if (ap != null && ap.IdPointDevice != null)
                        {
                            // only the first 1 has the idpoint needed
                            searchToken = ap.IdPointDevice[0].IdPoint;
                            // The same IO-name scan as the other branches. Keep the name lists in
                            // the three branches identical so all token types map an IO name to
                            // the same index.
                            foreach (IoAssignment ioa in _ioAssign)
                            {
                                if (ioa.IoUser != null)
                                {
                                    foreach (IoUser user in ioa.IoUser)
                                    {
                                        if (user.token == searchToken)
                                        {
                                            // search for H1 or H2, "Wiegand" relates to door paxton legacy readers
                                            // Ser0 and Ser2 are RS485 ports 0 and 2, could mean Door 1 or Door 2
                                            // which is to be assumed as #0 and #1 respectivly
                                            if (ioa.IoName == "H1" || ioa.IoName == "IN2" || ioa.IoName == "Wiegand1"
                                                || ioa.IoName == "Ser0fd" || ioa.IoName == "Ser0hd")
                                            {
                                                returnVal = 0;
                                                found = true;
                                                break;
                                            }
                                            else if (ioa.IoName == "H2" || ioa.IoName == "IN4" || ioa.IoName == "Wiegand2"
                                                || ioa.IoName == "Ser2fd" || ioa.IoName == "Ser2hd")
                                            {
                                                returnVal = 1;
                                                found = true;
                                                break;
                                            }
                                        }
                                    }
                                }
                                if (found)
                                {
                                    break;
                                }
                            }
                        }
                        break;
                }
            }
            // Still -1 if no substring matched and no lookup found a known IO name.
            return returnVal;
        }
    }
}
