/*
 * Pushes a panel's reader, REX and elevator-floor setup to the controller through its legacy ID
 * point, remote IO and door control services. GenerateIDPointsLegacy turns the door setup into two
 * parallel lists, ID point configurations and ID points, joined by tokens made of SerialNumber
 * plus a suffix. It sends the configurations before the ID points. AddRemoteIOBoards removes every
 * remote IO device already registered, then registers each A9188 peripheral from settings with its
 * SubControllerAddress as the device token. GenerateElevatorDoors makes sixteen floor doors per
 * A9188 peripheral, and their lock hardware addresses embed that same SubControllerAddress. Door
 * configurations likewise go out before the doors they share tokens with.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.ServiceModel;
using System.Threading;
using AxisInterface.AxisObjects;
using IS2000Common;
using IS2000Common.BaseClass;
using System.ServiceModel.Description;
using AxisInterface.IdPointServiceLegacy;
using AxisInterface.AxisIdPointServiceLegacy;
using AxisInterface.AxisDoorControlService;
using AxisInterface.AxisRemoteIO;
using Chilkat;

namespace AxisInterface
{
    internal partial class AxisController : WebAccessControlController
    {
        //<V3.3.1> Needed due to some Axis devices do not support the new IdPoint service yet
        #region Private method for generate legacy ID Points
        /// <summary>
        /// Generates ID points based on the provided settings and card formats.
        /// </summary>
        /// <param name="settings">The panel settings containing door setup and reader configuration.</param>
        /// <param name="cardFormats">An array of card formats to be used for identification.</param>
        private void GenerateIDPointsLegacy(AxisPanelSettings settings, string[] cardFormats)
        {
            // Lists to hold configurations and ID points
            List<AxisIdPointServiceLegacy.IdPointConfiguration> ConfigList = new List<AxisIdPointServiceLegacy.IdPointConfiguration>();
            // Config is reassigned to a new object before every ID point and then appended to
            // ConfigList. Each entry therefore carries its own configuration array, card formats
            // and token.
            AxisIdPointServiceLegacy.IdPointConfiguration Config;
            // Gets one ID point per configuration added to ConfigList. Each ID point is paired
            // with its configuration only through an identical token string such as SerialNumber +
            // "_Reader_1", so a changed suffix must be changed in both places.
            List<IdPointServiceLegacy.IdPoint> list = new List<IdPointServiceLegacy.IdPoint>();
            // Holds the name/value pairs of the configuration being built. It is replaced by a new
            // list for each ID point and frozen into an array when assigned to
            // Config.Configuration.
            List<AxisIdPointServiceLegacy.Configuration> param;
            // This string local shares its name with the ReaderType enum. Inside this method the
            // simple name ReaderType binds to the local, which is why the enum comparisons below
            // spell out AxisInterface.ReaderType.None in full.
            string ReaderType;

            // The door setup decides how many reader and REX ID points are built. OneDoor gives
            // two, OneDoorTwoReader gives two to four, TwoDoor gives four and ElevatorControl
            // gives one. Any other value falls to default and builds none.
            switch (settings.DoorSetupType)
            {
                // One door with one reader and one REX, both driven by Door1 settings. With
                // SerialNumber "ABC123" the tokens become "ABC123_Reader_1" and "ABC123_REX_1".
                case DoorSetup.OneDoor:
                    #region Reader 1
                    // Configuration for Reader 1
                    Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                    // The reader type string comes from the Reader1 selection for this door. It is
                    // sent even when the selection is ReaderType.None.
                    ReaderType = GetReaderTypeString(settings.Door1.Reader1);
                    // Reader configurations set IdPoint.REX.Type to "None" because the REX is
                    // configured as a separate ID point with its own token further down.
                    param = new List<AxisIdPointServiceLegacy.Configuration>();
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = ReaderType });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    // The LED, beeper and tamper values are the ToString text of the Door1
                    // settings, sent verbatim as configuration values.
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door1.LEDActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door1.BeeperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door1.TamperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    // Keypress type is always "Auto" here, regardless of any PIN settings on the
                    // door.
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    // The RS485 descriptor is added only when a reader is actually selected. With
                    // ReaderType.None the configuration keeps just the generic reader, LED, beeper
                    // and tamper entries.
                    if (settings.Door1.Reader1 != AxisInterface.ReaderType.None)
                    {
                        // Appends the extra reader descriptor that RS485IdPointDescriptiorLegacy
                        // builds from the reader selection. It is the only entry whose name and
                        // value come from that helper rather than from this method.
                        param.Add(RS485IdPointDescriptiorLegacy(settings.Door1.Reader1));
                    }
                    // ToArray copies the entries collected so far. Adding to param afterwards
                    // would not change what this configuration sends.
                    Config.Configuration = param.ToArray();
                    // Only reader configurations receive the card format list. REX configurations
                    // leave IdDataConfiguration unset.
                    Config.IdDataConfiguration = cardFormats;
                    // Must equal the token of the "Reader 1" ID point created just below, or the
                    // configuration and the ID point are not paired.
                    Config.token = SerialNumber + "_Reader_1";
                    // DeviceUUID is always sent as an empty string in every configuration this
                    // method builds.
                    Config.DeviceUUID = "";
                    ConfigList.Add(Config);

                    // ID Point for Reader 1
                    list.Add(new IdPointServiceLegacy.IdPoint()
                    {
                        Name = "Reader 1",
                        Action = "Access",
                        Area = "",
                        MinPINSize = settings.Door1.MinPINSize,
                        MaxPINSize = settings.Door1.MaxPINSize,
                        EndOfPIN = settings.Door1.EndOfPINChar.ToString(),
                        MaxPINSizeSpecified = true,
                        MinPINSizeSpecified = true,
                        Timeout = string.Format("PT{0}S", settings.Door1.PINTimeout),
                        HeartbeatInterval = "",
                        Location = "",
                        token = SerialNumber + "_Reader_1"
                    });
                    #endregion

                    #region REX 1
                    // Configuration for REX 1

                    Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                    // A REX configuration has only three entries: reader type "None", the door's
                    // REX active level and keypress "Auto". No LED, beeper, tamper or reader
                    // descriptor entries are included.
                    param = new List<AxisIdPointServiceLegacy.Configuration>();
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = "None" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = settings.Door1.REXActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    Config.Configuration = param.ToArray();
                    Config.token = SerialNumber + "_REX_1";
                    Config.DeviceUUID = "";
                    // The REX ID point that follows uses Action "AccessDoorWithoutUnlock" when
                    // Door1.SilentREX is true and "Access" otherwise. It still carries Door1's PIN
                    // limits, and its Timeout is PINTimeout written as an ISO 8601 duration, so 10
                    // becomes "PT10S".
                    ConfigList.Add(Config);

                    // ID Point for REX 1
                    list.Add(new IdPointServiceLegacy.IdPoint()
                    {
                        Name = "REX 1",
                        Action = settings.Door1.SilentREX == true ? "AccessDoorWithoutUnlock" : "Access",
                        Area = "",
                        MinPINSize = settings.Door1.MinPINSize,
                        MaxPINSize = settings.Door1.MaxPINSize,
                        EndOfPIN = settings.Door1.EndOfPINChar.ToString(),
                        MaxPINSizeSpecified = true,
                        MinPINSizeSpecified = true,
                        Timeout = string.Format("PT{0}S", settings.Door1.PINTimeout),
                        HeartbeatInterval = "",
                        Location = "",
                        token = SerialNumber + "_REX_1"
                    });
                    #endregion
                    // Leaves the switch with ConfigList and list each holding two entries.
                    break;

                // One door read from both sides. Reader IN takes Door1's reader and settings, and
                // Reader OUT takes Door2's reader and settings. REX IN and REX OUT are each added
                // only when the matching REX on Door1 is not NoREX.
                case DoorSetup.OneDoorTwoReader:
                    #region Reader IN
                    // Configuration for Reader IN
                    ReaderType = GetReaderTypeString(settings.Door1.Reader1);
                    // The reader type string was already computed from Door1.Reader1 just above,
                    // before this new configuration object is created.
                    Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                    param = new List<AxisIdPointServiceLegacy.Configuration>();
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = ReaderType });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door1.LEDActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door1.BeeperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door1.TamperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    // With ReaderType.None, Reader IN is still configured and still gets an ID
                    // point, just without the reader descriptor entry.
                    if (settings.Door1.Reader1 != AxisInterface.ReaderType.None)
                    {
                        param.Add(RS485IdPointDescriptiorLegacy(settings.Door1.Reader1));
                    }
                    Config.Configuration = param.ToArray();
                    Config.IdDataConfiguration = cardFormats;
                    // Suffix "_Reader_IN" pairs this configuration with the "Reader IN" ID point
                    // below.
                    Config.token = SerialNumber + "_Reader_IN";
                    Config.DeviceUUID = "";
                    ConfigList.Add(Config);

                    // ID Point for Reader IN
                    list.Add(new IdPointServiceLegacy.IdPoint()
                    {
                        Name = "Reader IN",
                        Action = "Access",
                        Area = "",
                        MinPINSize = settings.Door1.MinPINSize,
                        MaxPINSize = settings.Door1.MaxPINSize,
                        EndOfPIN = settings.Door1.EndOfPINChar.ToString(),
                        MaxPINSizeSpecified = true,
                        MinPINSizeSpecified = true,
                        Timeout = string.Format("PT{0}S", settings.Door1.PINTimeout),
                        HeartbeatInterval = "",
                        Location = "",
                        token = SerialNumber + "_Reader_IN"
                    });
                    #endregion

                    #region Reader OUT
                    // Configuration for Reader OUT
                    ReaderType = GetReaderTypeString(settings.Door2.Reader1);
                    // Reader OUT is built from Door2 throughout: reader type, LED, beeper, tamper,
                    // and PIN limits and timeout on its ID point.
                    Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                    param = new List<AxisIdPointServiceLegacy.Configuration>();
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = ReaderType });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door2.LEDActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door2.BeeperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door2.TamperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    // The descriptor check looks at Door2.Reader1 here, matching the reader type
                    // used for Reader OUT.
                    if (settings.Door2.Reader1 != AxisInterface.ReaderType.None)
                    {
                        param.Add(RS485IdPointDescriptiorLegacy(settings.Door2.Reader1));
                    }
                    Config.Configuration = param.ToArray();
                    Config.IdDataConfiguration = cardFormats;
                    // Suffix "_Reader_OUT" pairs this configuration with the "Reader OUT" ID point
                    // below.
                    Config.token = SerialNumber + "_Reader_OUT";
                    Config.DeviceUUID = "";
                    ConfigList.Add(Config);

                    // ID Point for Reader OUT
                    list.Add(new IdPointServiceLegacy.IdPoint()
                    {
                        Name = "Reader OUT",
                        Action = "Access",
                        Area = "",
                        MinPINSize = settings.Door2.MinPINSize,
                        MaxPINSize = settings.Door2.MaxPINSize,
                        EndOfPIN = settings.Door2.EndOfPINChar.ToString(),
                        MaxPINSizeSpecified = true,
                        MinPINSizeSpecified = true,
                        Timeout = string.Format("PT{0}S", settings.Door2.PINTimeout),
                        HeartbeatInterval = "",
                        Location = "",
                        token = SerialNumber + "_Reader_OUT"
                    });
                    #endregion

                    #region REX IN
                    // When Door1.FirstREX is NoREX, neither a configuration nor an ID point is
                    // created for REX IN, so the device receives nothing under the "_REX_IN"
                    // token.
                    if (settings.Door1.FirstREX != REXType.NoREX)
                    {
                        // Configuration for REX IN
                        Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                        param = new List<AxisIdPointServiceLegacy.Configuration>();
                        param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = "None" });
                        // The REX IN active level comes from Door1, the same door that supplies
                        // Reader IN.
                        param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = settings.Door1.REXActiveLevel.ToString() });
                        param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                        Config.Configuration = param.ToArray();
                        Config.token = SerialNumber + "_REX_IN";
                        Config.DeviceUUID = "";
                        // Added only inside this branch. The configuration and ID point lists
                        // therefore still grow in step when REX IN is skipped.
                        ConfigList.Add(Config);

                        // ID Point for REX IN
                        list.Add(new IdPointServiceLegacy.IdPoint()
                        {
                            Name = "REX IN",
                            Action = settings.Door1.SilentREX == true ? "AccessDoorWithoutUnlock" : "Access",
                            Area = "",
                            MinPINSize = settings.Door1.MinPINSize,
                            MaxPINSize = settings.Door1.MaxPINSize,
                            EndOfPIN = settings.Door1.EndOfPINChar.ToString(),
                            MaxPINSizeSpecified = true,
                            MinPINSizeSpecified = true,
                            Timeout = string.Format("PT{0}S", settings.Door1.PINTimeout),
                            HeartbeatInterval = "",
                            Location = "",
                            token = SerialNumber + "_REX_IN"
                        });
                    }
                    #endregion

                    #region REX OUT
                    // REX OUT is gated by Door1.SecondREX. Its REX active level and PIN settings
                    // are taken from Door2, and its Action from Door1.SilentREX.
                    if (settings.Door1.SecondREX != REXType.NoREX)
                    {
                        // Configuration for REX OUT
                        Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                        param = new List<AxisIdPointServiceLegacy.Configuration>();
                        param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = "None" });
                        // The active level comes from Door2.REXActiveLevel, the door whose reader
                        // serves as Reader OUT.
                        param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = settings.Door2.REXActiveLevel.ToString() });
                        param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                        Config.Configuration = param.ToArray();
                        // Suffix "_REX_OUT" pairs this configuration with the REX OUT ID point
                        // below.
                        Config.token = SerialNumber + "_REX_OUT";
                        Config.DeviceUUID = "";
                        ConfigList.Add(Config);

                        // ID Point for REX OUT
                        list.Add(new IdPointServiceLegacy.IdPoint()
                        {
                            Name = " REX OUT",
                            Action = settings.Door1.SilentREX == true ? "AccessDoorWithoutUnlock" : "Access",
                            Area = "",
                            MinPINSize = settings.Door2.MinPINSize,
                            MaxPINSize = settings.Door2.MaxPINSize,
                            EndOfPIN = settings.Door2.EndOfPINChar.ToString(),
                            MaxPINSizeSpecified = true,
                            MinPINSizeSpecified = true,
                            Timeout = string.Format("PT{0}S", settings.Door2.PINTimeout),
                            HeartbeatInterval = "",
                            Location = "",
                            token = SerialNumber + "_REX_OUT"
                        });
                    }
                    #endregion
                    // Leaves the switch with two, three or four entries in each list, depending on
                    // the two REX checks.
                    break;

                // Two independent doors, each with one reader and one REX. Unlike
                // OneDoorTwoReader, both REX ID points are added unconditionally, giving four
                // configurations and four ID points.
                case DoorSetup.TwoDoor:
                    #region Reader 1
                    // Configuration for Reader 1
                    Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                    // The reader type for door 1 comes from Door1.Reader1, and the descriptor
                    // check below uses the same field.
                    ReaderType = GetReaderTypeString(settings.Door1.Reader1);
                    param = new List<AxisIdPointServiceLegacy.Configuration>();
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = ReaderType });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door1.LEDActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door1.BeeperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door1.TamperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    if (settings.Door1.Reader1 != AxisInterface.ReaderType.None)
                    {
                        param.Add(RS485IdPointDescriptiorLegacy(settings.Door1.Reader1));
                    }
                    Config.Configuration = param.ToArray();
                    Config.IdDataConfiguration = cardFormats;
                    // Same "_Reader_1" suffix as in OneDoor. Only one case runs per call, so
                    // tokens within one call stay unique.
                    Config.token = SerialNumber + "_Reader_1";
                    Config.DeviceUUID = "";
                    ConfigList.Add(Config);

                    // ID Point for Reader 1
                    list.Add(new IdPointServiceLegacy.IdPoint()
                    {
                        Name = "Reader 1",
                        Action = "Access",
                        Area = "",
                        MinPINSize = settings.Door1.MinPINSize,
                        MaxPINSize = settings.Door1.MaxPINSize,
                        EndOfPIN = settings.Door1.EndOfPINChar.ToString(),
                        MaxPINSizeSpecified = true,
                        MinPINSizeSpecified = true,
                        Timeout = string.Format("PT{0}S", settings.Door1.PINTimeout),
                        HeartbeatInterval = "",
                        Location = "",
                        token = SerialNumber + "_Reader_1"
                    });
                    #endregion

                    #region Reader 2
                    // Configuration for Reader 2
                    Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                    // Door 2's reader type comes from Door2.Reader1 and drives both the
                    // Reader.Type entry and the descriptor check.
                    ReaderType = GetReaderTypeString(settings.Door2.Reader1);
                    param = new List<AxisIdPointServiceLegacy.Configuration>();
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = ReaderType });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door2.LEDActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door2.BeeperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door2.TamperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    if (settings.Door2.Reader1 != AxisInterface.ReaderType.None)
                    {
                        param.Add(RS485IdPointDescriptiorLegacy(settings.Door2.Reader1));
                    }
                    Config.Configuration = param.ToArray();
                    Config.IdDataConfiguration = cardFormats;
                    // Suffix "_Reader_2" pairs this configuration with the "Reader 2" ID point
                    // below.
                    Config.token = SerialNumber + "_Reader_2";
                    Config.DeviceUUID = "";
                    ConfigList.Add(Config);

                    // ID Point for Reader 2
                    list.Add(new IdPointServiceLegacy.IdPoint()
                    {
                        Name = "Reader 2",
                        Action = "Access",
                        Area = "",
                        MinPINSize = settings.Door2.MinPINSize,
                        MaxPINSize = settings.Door2.MaxPINSize,
                        EndOfPIN = settings.Door2.EndOfPINChar.ToString(),
                        MaxPINSizeSpecified = true,
                        MinPINSizeSpecified = true,
                        Timeout = string.Format("PT{0}S", settings.Door2.PINTimeout),
                        HeartbeatInterval = "",
                        Location = "",
                        token = SerialNumber + "_Reader_2"
                    });
                    #endregion

                    #region REX 1
                    // Configuration for REX 1
                    Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                    // The REX 1 configuration mirrors OneDoor's: reader "None", Door1 REX active
                    // level, keypress "Auto".
                    param = new List<AxisIdPointServiceLegacy.Configuration>();
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = "None" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = settings.Door1.REXActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    Config.Configuration = param.ToArray();
                    Config.token = SerialNumber + "_REX_1";
                    Config.DeviceUUID = "";
                    ConfigList.Add(Config);

                    // ID Point for REX 1
                    list.Add(new IdPointServiceLegacy.IdPoint()
                    {
                        Name = "REX 1",
                        Action = settings.Door1.SilentREX == true ? "AccessDoorWithoutUnlock" : "Access",
                        Area = "",
                        MinPINSize = settings.Door1.MinPINSize,
                        MaxPINSize = settings.Door1.MaxPINSize,
                        EndOfPIN = settings.Door1.EndOfPINChar.ToString(),
                        MaxPINSizeSpecified = true,
                        MinPINSizeSpecified = true,
                        Timeout = string.Format("PT{0}S", settings.Door1.PINTimeout),
                        HeartbeatInterval = "",
                        Location = "",
                        token = SerialNumber + "_REX_1"
                    });
                    #endregion

                    #region REX 2
                    // Configuration for REX 2
                    Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                    // The REX 2 configuration uses Door2.REXActiveLevel, and its ID point uses
                    // Door2's SilentREX and PIN settings.
                    param = new List<AxisIdPointServiceLegacy.Configuration>();
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = "None" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = settings.Door2.REXActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    Config.Configuration = param.ToArray();
                    // Suffix "_REX_2" pairs this configuration with the "REX 2" ID point below.
                    Config.token = SerialNumber + "_REX_2";
                    Config.DeviceUUID = "";
                    ConfigList.Add(Config);

                    // ID Point for REX 2
                    list.Add(new IdPointServiceLegacy.IdPoint()
                    {
                        Name = "REX 2",
                        Action = settings.Door2.SilentREX == true ? "AccessDoorWithoutUnlock" : "Access",
                        Area = "",
                        MinPINSize = settings.Door2.MinPINSize,
                        MaxPINSize = settings.Door2.MaxPINSize,
                        EndOfPIN = settings.Door2.EndOfPINChar.ToString(),
                        MaxPINSizeSpecified = true,
                        MinPINSizeSpecified = true,
                        Timeout = string.Format("PT{0}S", settings.Door2.PINTimeout),
                        HeartbeatInterval = "",
                        Location = "",
                        token = SerialNumber + "_REX_2"
                    });
                    #endregion
                    // Leaves the switch with four entries in each list.
                    break;

                // Elevator setup builds only the Door1 reader ID point, with no REX. Floor outputs
                // are configured separately as doors by GenerateElevatorDoors.
                case DoorSetup.ElevatorControl:
                    #region Reader 1
                    // Configuration for Reader 1
                    Config = new AxisIdPointServiceLegacy.IdPointConfiguration();
                    // The reader type and descriptor follow Door1.Reader1, as in the single-door
                    // case.
                    ReaderType = GetReaderTypeString(settings.Door1.Reader1);
                    param = new List<AxisIdPointServiceLegacy.Configuration>();
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Reader.Type", Value = ReaderType });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door1.LEDActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door1.BeeperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door1.TamperActiveLevel.ToString() });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    param.Add(new AxisIdPointServiceLegacy.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    if (settings.Door1.Reader1 != AxisInterface.ReaderType.None)
                    {
                        param.Add(RS485IdPointDescriptiorLegacy(settings.Door1.Reader1));
                    }
                    Config.Configuration = param.ToArray();
                    Config.IdDataConfiguration = cardFormats;
                    // Uses the same "_Reader_1" token as the other setups, so one reader ID point
                    // exists per serial number whichever setup is chosen.
                    Config.token = SerialNumber + "_Reader_1";
                    Config.DeviceUUID = "";
                    ConfigList.Add(Config);

                    // ID Point for Reader 1
                    list.Add(new IdPointServiceLegacy.IdPoint()
                    {
                        Name = "Reader 1",
                        Action = "Access",
                        Area = "",
                        MinPINSize = settings.Door1.MinPINSize,
                        MaxPINSize = settings.Door1.MaxPINSize,
                        EndOfPIN = settings.Door1.EndOfPINChar.ToString(),
                        MaxPINSizeSpecified = true,
                        MinPINSizeSpecified = true,
                        Timeout = string.Format("PT{0}S", settings.Door1.PINTimeout),
                        HeartbeatInterval = "",
                        Location = "",
                        token = SerialNumber + "_Reader_1"
                    });
                    #endregion
                    // Leaves the switch with a single configuration and a single ID point.
                    break;

                // For any unlisted setup both lists stay empty. The configuration call and the ID
                // point call after the switch still run, each with an empty array. In every case
                // configurations are sent first, then ID points.
                default:
                    break;
            }
            //(1). Set ID Point Configuration Operation
            _axisIDpointServiceLegacy.SetIdPointConfiguration(ConfigList.ToArray());

            //(2). Add ID Point Operation
            _idpointServiceLegacy.SetIdPoint(list.ToArray());
        }
        #endregion

        //<V3.3.1> we are using A9188 for elevator control
        #region Private method for Add RemoteIO Boards required by Elevator Control
        /// <summary>
        /// Adds remote IO boards required by Elevator Control.
        /// </summary>
        /// <param name="settings">The panel settings containing network peripherals.</param>
        private void AddRemoteIOBoards(AxisPanelSettings settings)
        {
            // Collects the A9188 peripherals to register after the existing devices are cleared.
            List<AxisRemoteIO.Device> listDevices = new List<AxisRemoteIO.Device>();
            // Asks the remote IO service for every device currently registered on the controller.
            AxisRemoteIO.Device[] currentDevice = _remoteIOService.GetAddedDeviceList();
            List<string> devicesToRemove = new List<string>();
            // Every registered device token is queued for removal, not just A9188 devices.
            foreach (var device in currentDevice)
            {
                devicesToRemove.Add(device.token);
            }
            // RemoveDevices is called only when at least one device is registered, so an empty
            // list skips the call.
            if (devicesToRemove.Count > 0)
            {
                _remoteIOService.RemoveDevices(devicesToRemove.ToArray());
            }

            // Walks every peripheral in settings, keeping only those whose ProductType is A9188.
            foreach (AxisNetworkPeripheral peripheral in settings.PeripheralList)
            {
                if(peripheral.ProductType == AxisProductType.A9188)
                {
                    AxisRemoteIO.Device device = new AxisRemoteIO.Device();
                    // Falls back to a generated name when the peripheral's name is null or empty.
                    // A SubControllerAddress of "5" with no name gives "5 A9188 Controller".
                    device.Name = string.IsNullOrEmpty(peripheral.Name) ? peripheral.SubControllerAddress+" A9188 Controller" : peripheral.Name;
                    device.IPAddress = peripheral.ipAddress;
                    device.MACAddress = peripheral.MACAddress;
                    device.Username = peripheral.UserName;
                    device.Password = peripheral.Password;
                    // The SubControllerAddress becomes the device token. GenerateElevatorDoors
                    // builds lock addresses of the form "remote/{SubControllerAddress}/{output}"
                    // from the same value.
                    device.token = peripheral.SubControllerAddress;
                    listDevices.Add(device);
                }
            }
            // With no A9188 peripherals SetDevice is skipped. After the removal above, the
            // controller is then left with no remote IO devices.
            if (listDevices.Count>0) _remoteIOService.SetDevice(listDevices.ToArray());
        }
        #endregion

        #region Private method for configuring the Elevator Floor Control device
        /// <summary>
        /// Configures the Elevator Floor Control device based on the provided panel settings.
        /// </summary>
        /// <param name="settings">The panel settings containing network peripherals and door configurations.</param>
        private void GenerateElevatorDoors(AxisPanelSettings settings)
        {
            //Set ID Point Configuration
            List<AxisDoorControlService.DoorConfiguration> cList = new List<AxisDoorControlService.DoorConfiguration>();

            //Add Door
            List<AxisDoorControlService.Door> dList = new List<AxisDoorControlService.Door>();
            // Each A9188 peripheral contributes sixteen floor doors. If there are none, both lists
            // stay empty, and the configuration and door calls below still run with empty arrays.
            foreach (AxisNetworkPeripheral peripheral in settings.PeripheralList)
            {
                //Only support A9188 as Elevator floors
                if (peripheral.ProductType == AxisProductType.A9188)
                {
                    // Outputs 0 through 15 of the board each become one elevator-floor door with
                    // its own configuration and door entry.
                    for (int i = 0; i < 16; i++)
                    {
                        // A new parameter list and configuration object per output keep each
                        // floor's settings and token separate.
                        List<AxisDoorControlService.Configuration> CParam = new List<AxisDoorControlService.Configuration>();
                        AxisDoorControlService.DoorConfiguration config = new AxisDoorControlService.DoorConfiguration();

                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DebounceTime", Value = "0" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.Type", Value = "RemoteIO" });
                        // Points the lock at one output of the remote board. With
                        // SubControllerAddress "5" and i = 3 the address is "remote/5/3".
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.Hardware.Address", Value = string.Format("remote/{0}/{1}", peripheral.SubControllerAddress, i) });
                        // Marks the door as an elevator floor rather than a regular door.
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Door.Type", Value = "ElevatorFloor" });
                        // Locked is "12V" and unlocked is "Gnd". The DoubleLock entries below use
                        // the opposite pair but set DoubleLock.Type to "None".
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.ValueWhenLocked", Value = "12V" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.ValueWhenUnlocked", Value = "Gnd" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.LockWhenDoorOpens", Value = "true" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.Protocol", Value = "None" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.RelayStateWhenLocked", Value = "Open" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.BoltOutTime", Value = "700" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.BoltInTime", Value = "700" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.LockMonitor.ValueWhenLocked", Value = "None" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "Lock.LockMonitor.ValueWhenUnlocked", Value = "None" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoubleLock.Type", Value = "None" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoubleLock.ValueWhenLocked", Value = "Gnd" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoubleLock.ValueWhenUnlocked", Value = "12V" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoubleLock.RelayStateWhenLocked", Value = "Open" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoubleLock.BoltOutTime", Value = "700" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoubleLock.BoltInTime", Value = "700" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoubleLock.LockMonitor.ValueWhenLocked", Value = "None" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoubleLock.LockMonitor.ValueWhenUnlocked", Value = "None" });
                        // Door monitor values are "None" and DoorMonitor.Type is "None" below. The
                        // supervised threshold entries are still sent as fixed strings.
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoorMonitor.ValueWhenOpen", Value = "None" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoorMonitor.ValueWhenClosed", Value = "None" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoorMonitor.SupervisedHigh", Value = "1530" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoorMonitor.SupervisedLow", Value = "505" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoorMonitor.SupervisedShort", Value = "0" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoorMonitor.SupervisedCut", Value = "2712" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoorMonitor.Type", Value = "None" });
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoorMonitor.Protocol", Value = "None" });
                        // The door monitor hardware address is always "0" for every floor.
                        CParam.Add(new AxisDoorControlService.Configuration() { Name = "DoorMonitor.Hardware.Address", Value = "0" });

                        config.Configuration = CParam.ToArray();
                        // The token joins address and output with ".O", so board "5" output 3
                        // gives "5.O3". The same string is used as the DoorScheduleConfiguration
                        // value and as the door token, which pairs each configuration with its
                        // door.
                        config.token = peripheral.SubControllerAddress + ".O" + i.ToString();
                        config.DoorScheduleConfiguration = peripheral.SubControllerAddress + ".O" + i.ToString();
                        config.DeviceUUID = "";
                        // Added in the same iteration as the matching door, so cList and dList
                        // have the same length and order.
                        cList.Add(config);

                        AxisDoorControlService.Door value1 = new AxisDoorControlService.Door();
                        // The display name is the token followed by " Floor", for example "5.O3
                        // Floor".
                        value1.Name = peripheral.SubControllerAddress + ".O" + i.ToString() + " Floor";
                        // Every floor door takes its description and all timing values from Door1,
                        // so floors cannot be timed individually here.
                        value1.Description = settings.Door1.Description;
                        value1.token = peripheral.SubControllerAddress + ".O" + i.ToString();
                        // Seconds are written as ISO 8601 durations. An AccessGrantedTime of 7
                        // becomes "PT7S", and the other times follow the same pattern.
                        value1.AccessTime = string.Format("PT{0}S", settings.Door1.AccessGrantedTime);
                        value1.ExtendedAccessTime = string.Format("PT{0}S", settings.Door1.ExtendedAccessGrantedTime);
                        value1.PreAlarmTime = string.Format("PT{0}S", settings.Door1.PreAlarmTime);
                        value1.OpenTooLongTime = string.Format("PT{0}S", settings.Door1.DoorHeldOpenTime);
                        value1.ExtendedOpenTooLongTime = string.Format("PT{0}S", settings.Door1.ExtendedDoorHeldOpenTime);
                        // The heartbeat interval comes from the panel-level DoorHeartbeatInterval,
                        // not from a door setting.
                        value1.HeartbeatInterval = string.Format("PT{0}S", settings.DoorHeartbeatInterval);
                        value1.DefaultPriority = "";
                        value1.PriorityConfiguration = "";
                        // Configurations and doors are collected across all boards and sent
                        // together after the loop, configurations first.
                        dList.Add(value1);
                    }
                }
            }
            //(1). Set Door Configuration Operation
            _axisDoorService.SetDoorConfiguration(cList.ToArray());
            //(2). Set Door Operation
            _axisDoorService.SetDoor(dList.ToArray());
        }
        #endregion

    }


}
