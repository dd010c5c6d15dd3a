/*
 * Builds the ID point layout of an Axis door controller from panel settings and sends it to the
 * device through the ID point service. GenerateIDPoints switches on the door setup type and, for
 * each reader or REX input that the setup uses, creates two matching records: an
 * IdPointConfiguration that describes the hardware (reader type, LED, beeper, tamper, REX level,
 * keypress mode) and an IdPoint that describes behaviour (name, action, PIN limits, timeout). Each
 * pair shares a token made from the SerialNumber member plus a suffix. Once the switch ends, every
 * configuration is sent in a single call, followed by every ID point in a second call on
 * _axisIDpointService.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using System.ServiceModel;
using System.Xml.XPath;

namespace AxisInterface
{
    partial class AxisController : IS2000Common.BaseClass.WebAccessControlController
    {


        /// <summary>
        /// Fills two lists that grow in step, one IdPointConfiguration and one IdPoint per input,
        /// and then sends both lists to the device. Only the reader configurations get cardFormats
        /// as their IdDataConfiguration; REX configurations leave it unset. If DoorSetupType
        /// matches none of the four cases, both lists stay empty, and the two service calls still
        /// run with empty arrays.
        /// </summary>
        private void GenerateIDPoints(AxisPanelSettings settings, string[] cardFormats)
        {
            // Configurations for the device, in the same order as newIdPoints. The entry at index
            // i and the ID point at index i always carry the same token.
            List<AxisInterface.AxisIdPointService.IdPointConfiguration> confs = new List<AxisIdPointService.IdPointConfiguration>();
            // Set to a new object before each input is built. This matters because the previous
            // object is already held in confs, so changing it instead of replacing it would change
            // that earlier entry too.
            AxisInterface.AxisIdPointService.IdPointConfiguration conf;
            List<AxisInterface.AxisIdPointService.IdPoint> newIdPoints = new List<AxisIdPointService.IdPoint>();
            // Also rebuilt for each input. ToArray later copies its current entries into
            // conf.Configuration, so each configuration gets its own array.
            List<AxisInterface.AxisIdPointService.Configuration> configList;
            string readerType;

            // Number of ID points per setup: OneDoor gives 2 (Reader_1, REX_1). OneDoorTwoReader
            // gives 2 to 4 (Reader_IN and Reader_OUT always, plus REX_IN and REX_OUT if enabled).
            // TwoDoor gives 4. ElevatorControl gives 1 (Reader_1).
            switch (settings.DoorSetupType)
            {
                // One door, served by one reader and one REX input, both taken from the Door1
                // settings.
                case DoorSetup.OneDoor:
                    #region reader 1
                    conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();

                    // Maps the reader enum to the text the device expects as the
                    // IdPoint.Reader.Type value.
                    readerType = GetReaderTypeString(settings.Door1.Reader1);

                    configList = new List<AxisIdPointService.Configuration>();
                    // Name/value pairs sent to the device as they stand. The reader point sets
                    // IdPoint.REX.Type to "None" because the REX input gets its own ID point
                    // below.
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = readerType });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    // The ToString() text of the active-level settings becomes the configuration
                    // value, so the way these settings print must match the values the device
                    // accepts.
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door1.LEDActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door1.BeeperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door1.TamperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    // Keypress mode is fixed at "Auto" for every ID point this method builds,
                    // reader and REX alike.
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });

                    // The RS485 descriptor entry is added only when a reader is selected. With
                    // ReaderType.None the configuration keeps just the seven fixed entries.
                    if (settings.Door1.Reader1 != ReaderType.None)
                        configList.Add(RS485IdPointDescriptior(settings.Door1.Reader1));

                    conf.Configuration = configList.ToArray();
                    // The same cardFormats array is assigned to every reader configuration. Arrays
                    // are reference types, so no copy is made.
                    conf.IdDataConfiguration = cardFormats;
                    // The token links this configuration to the IdPoint built just below. With a
                    // serial of "ABC" it becomes "ABC_Reader_1", and both records must use exactly
                    // that string.
                    conf.token = SerialNumber + "_Reader_1";
                    conf.DeviceUUID = "";

                    confs.Add(conf);

                    // Behaviour of the reader point. Timeout is written as an ISO 8601 duration,
                    // so a PINTimeout of 10 gives "PT10S". The two *Specified flags are set to
                    // true so that XmlSerializer writes MinPINSize and MaxPINSize; otherwise those
                    // value-type fields would be left out of the request.
                    newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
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
                    #region rex 1
                    // The REX input becomes its own ID point with reader type "None". Its
                    // configuration has only three entries and no IdDataConfiguration, because no
                    // card data is read at this point.
                    conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();
                    configList = new List<AxisIdPointService.Configuration>();
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = "None" });
                    // Uses the door's REX active level, while the reader point above fixed
                    // REX.Type at "None".
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = settings.Door1.REXActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    conf.Configuration = configList.ToArray();
                    conf.token = SerialNumber + "_REX_1";
                    conf.DeviceUUID = "";
                    confs.Add(conf);

                    // With SilentREX set, the REX point uses the action "AccessDoorWithoutUnlock";
                    // otherwise it uses "Access", like a reader. PIN limits and timeout are still
                    // copied from Door1.
                    newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
                    {
                        Name = "REX 1",
                        Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access",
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
                    // OneDoor ends with exactly two configurations and two ID points.
                    break;

                // One door with an entry reader and an exit reader. The entry side takes every
                // setting from Door1, and the exit side takes its reader, LED, beeper, tamper and
                // PIN settings from Door2.
                case DoorSetup.OneDoorTwoReader:
                    #region reader in
                    // The reader type is looked up before conf is created here, unlike the other
                    // blocks. Both happen before anything is added to the lists, so the order has
                    // no effect.
                    readerType = GetReaderTypeString(settings.Door1.Reader1);
                    conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();
                    configList = new List<AxisIdPointService.Configuration>();
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = readerType });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door1.LEDActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door1.BeeperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door1.TamperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });

                    // Same rule as the single-door reader: the RS485 descriptor is added only when
                    // Door1.Reader1 is not None.
                    if (settings.Door1.Reader1 != ReaderType.None)
                        configList.Add(RS485IdPointDescriptior(settings.Door1.Reader1));

                    conf.Configuration = configList.ToArray();
                    conf.IdDataConfiguration = cardFormats;
                    // The "_IN" suffix keeps this token separate from "_OUT", so the two readers
                    // of the one door each get a unique token.
                    conf.token = SerialNumber + "_Reader_IN";
                    conf.DeviceUUID = "";

                    confs.Add(conf);

                    // The entry reader's PIN limits and timeout come from Door1.
                    newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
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

                    #region reader out
                    conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();

                    // The exit reader is set by Door2.Reader1, even though this setup has a single
                    // physical door.
                    readerType = GetReaderTypeString(settings.Door2.Reader1);

                    configList = new List<AxisIdPointService.Configuration>();
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = readerType });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door2.LEDActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door2.BeeperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door2.TamperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });

                    // The descriptor for the exit reader depends on Door2.Reader1.
                    if (settings.Door2.Reader1 != ReaderType.None)
                        configList.Add(RS485IdPointDescriptior(settings.Door2.Reader1));

                    conf.Configuration = configList.ToArray();
                    conf.IdDataConfiguration = cardFormats;
                    // Token for the exit reader; its IdPoint below must carry the same value.
                    conf.token = SerialNumber + "_Reader_OUT";
                    conf.DeviceUUID = "";

                    confs.Add(conf);

                    // The exit reader's PIN limits and timeout come from Door2, so the two readers
                    // of this door can have different PIN rules.
                    newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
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

                    // Unlike OneDoor and TwoDoor, the REX points in this setup are optional. The
                    // REX_IN pair is built only when Door1.FirstREX is anything other than NoREX.
                    if (settings.Door1.FirstREX != REXType.NoREX)
                    {
                        #region rex in
                        conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();
                        configList = new List<AxisIdPointService.Configuration>();
                        configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = "None" });
                        // Uses Door1's REX active level, matching the entry side.
                        configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = settings.Door1.REXActiveLevel.ToString() });
                        configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                        conf.Configuration = configList.ToArray();
                        conf.token = SerialNumber + "_REX_IN";
                        conf.DeviceUUID = "";
                        confs.Add(conf);

                        // Its action depends on Door1.SilentREX, and its PIN settings come from
                        // Door1.
                        newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
                        {
                            Name = "REX IN",
                            Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access",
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
                        #endregion
                    }

                    // REX_OUT is built only when Door1.SecondREX is not NoREX. Its active level
                    // and PIN settings are read from Door2, while its Action is chosen from
                    // Door1.SilentREX.
                    if (settings.Door1.SecondREX != REXType.NoREX)
                    {
                        #region rex out
                        conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();
                        configList = new List<AxisIdPointService.Configuration>();
                        configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = "None" });
                        // The active level comes from Door2, although the condition above checks a
                        // Door1 field.
                        configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = settings.Door2.REXActiveLevel.ToString() });
                        configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                        conf.Configuration = configList.ToArray();
                        conf.token = SerialNumber + "_REX_OUT";
                        conf.DeviceUUID = "";
                        confs.Add(conf);

                        // The Name value is a literal with a leading space. The token below has no
                        // space, so configuration and point are matched on the token.
                        newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
                        {
                            Name = " REX OUT",
                            Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access",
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
                        #endregion
                    }
                    // OneDoorTwoReader ends with two to four pairs, depending on the two REX
                    // checks.
                    break;

                // Two independent doors, each with one reader and one REX input. Unlike
                // OneDoorTwoReader, all four points are always built, whatever the REX settings
                // are.
                case DoorSetup.TwoDoor:
                    #region reader 1
                    conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();

                    // The reader type for door 1 comes from Door1.Reader1.
                    readerType = GetReaderTypeString(settings.Door1.Reader1);

                    configList = new List<AxisIdPointService.Configuration>();
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = readerType });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door1.LEDActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door1.BeeperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door1.TamperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });

                    // As in the other cases, the RS485 descriptor is added only for a selected
                    // reader.
                    if (settings.Door1.Reader1 != ReaderType.None)
                        configList.Add(RS485IdPointDescriptior(settings.Door1.Reader1));

                    conf.Configuration = configList.ToArray();
                    conf.IdDataConfiguration = cardFormats;
                    // The "_1" and "_2" suffixes keep tokens unique for each door. Door 1 uses the
                    // same tokens as OneDoor.
                    conf.token = SerialNumber + "_Reader_1";
                    conf.DeviceUUID = "";

                    confs.Add(conf);

                    newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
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

                    #region reader 2
                    conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();

                    // Door 2's reader is set by Door2.Reader1, and every other setting in this
                    // block is also read from Door2.
                    readerType = GetReaderTypeString(settings.Door2.Reader1);

                    configList = new List<AxisIdPointService.Configuration>();
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = readerType });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door2.LEDActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door2.BeeperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door2.TamperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });

                    if (settings.Door2.Reader1 != ReaderType.None)
                        configList.Add(RS485IdPointDescriptior(settings.Door2.Reader1));

                    conf.Configuration = configList.ToArray();
                    conf.IdDataConfiguration = cardFormats;
                    // Token for door 2's reader; its IdPoint below must carry the same value.
                    conf.token = SerialNumber + "_Reader_2";
                    conf.DeviceUUID = "";

                    confs.Add(conf);

                    // PIN rules and timeout for door 2's reader come from Door2.
                    newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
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

                    #region rex 1
                    // Door 1's REX point, built without any condition. Its active level and its
                    // SilentREX action both come from Door1.
                    conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();
                    configList = new List<AxisIdPointService.Configuration>();
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = "None" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = settings.Door1.REXActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    conf.Configuration = configList.ToArray();
                    conf.token = SerialNumber + "_REX_1";
                    conf.DeviceUUID = "";
                    confs.Add(conf);

                    // The action is chosen from Door1.SilentREX, the same as the OneDoor REX
                    // point.
                    newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
                    {
                        Name = "REX 1",
                        Action = settings.Door1.SilentREX ? "AccessDoorWithoutUnlock" : "Access",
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

                    #region rex 2
                    // Door 2's REX point. Unlike REX_OUT in the two-reader case, every field here,
                    // including the SilentREX action, comes from Door2.
                    conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();
                    configList = new List<AxisIdPointService.Configuration>();
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = "None" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = settings.Door2.REXActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });
                    conf.Configuration = configList.ToArray();
                    conf.token = SerialNumber + "_REX_2";
                    conf.DeviceUUID = "";
                    confs.Add(conf);

                    // PIN limits, timeout and action all come from Door2.
                    newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
                    {
                        Name = "REX 2",
                        Action = settings.Door2.SilentREX ? "AccessDoorWithoutUnlock" : "Access",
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
                    // TwoDoor always ends with four configurations and four ID points.
                    break;

                // Elevator control builds only a reader point from the Door1 settings and no REX
                // point. The token and name are the same as door 1's reader in the other setups.
                case DoorSetup.ElevatorControl:
                    #region reader 1
                    conf = new AxisInterface.AxisIdPointService.IdPointConfiguration();

                    readerType = GetReaderTypeString(settings.Door1.Reader1);

                    configList = new List<AxisIdPointService.Configuration>();
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Reader.Type", Value = readerType });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.Type", Value = "SingleLED" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.LED.ActiveLevel", Value = settings.Door1.LEDActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Beeper.Type", Value = settings.Door1.BeeperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Tampering.Type", Value = settings.Door1.TamperActiveLevel.ToString() });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.REX.Type", Value = "None" });
                    configList.Add(new AxisInterface.AxisIdPointService.Configuration() { Name = "IdPoint.Keypress.Type", Value = "Auto" });

                    // The RS485 descriptor is added under the same condition as the door setups.
                    if (settings.Door1.Reader1 != ReaderType.None)
                        configList.Add(RS485IdPointDescriptior(settings.Door1.Reader1));

                    conf.Configuration = configList.ToArray();
                    conf.IdDataConfiguration = cardFormats;
                    conf.token = SerialNumber + "_Reader_1";
                    conf.DeviceUUID = "";

                    confs.Add(conf);

                    // The single ID point gets Action "Access" with Door1's PIN rules.
                    newIdPoints.Add(new AxisInterface.AxisIdPointService.IdPoint()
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
                    // ElevatorControl ends with one configuration and one ID point.
                    break;
            }

            // All configurations are sent in one call before the ID points. If this call throws,
            // the method stops, and SetIdPoint on the next line is never called.
            _axisIDpointService.SetIdPointConfiguration(confs.ToArray());
            // Sends the ID points. Each one carries the same token as the configuration at the
            // same index in the array sent above.
            _axisIDpointService.SetIdPoint(newIdPoints.ToArray());
        }
    }
}
