/*
 * Maps a panel's door and reader settings onto the device's named I/O ports. It reads the current
 * port assignments and the available I/O users from _axisIOService, then rewrites the mode and
 * user list of each port the settings call for. Only those rewritten ports are written back, in
 * one SetIoAssignment call. Both methods follow this read, rewrite, write order and give the same
 * result for the same settings and device lists. Every user lookup goes through FindUser, keyed by
 * a user kind and a token built from SerialNumber plus a door, reader or REX suffix.
 */
using IS2000Common;
using IS2000Common.BaseClass;
using System;
using System.Collections.Generic;
using System.Linq;
using Service = AxisInterface.AxisIOService;

namespace AxisInterface
{
    internal partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Builds the port layout for one settings snapshot. Both lists are fetched fresh on each
        /// call, so ports and tokens reflect the device at that moment. The loop edits the fetched
        /// assignment objects in place and gathers the ones to send.
        /// </summary>
        private void GenerateIO(AxisPanelSettings settings)
        {
            var assignments = _axisIOService.GetIoAssignmentList();
            var userList = _axisIOService.GetIoUserInfoList();
            // Only entries added here reach SetIoAssignment, so a port that is never added is not
            // part of the write at all.
            var toApply = new List<Service.IoAssignment>();

            foreach (var assignment in assignments)
            {
                // apply stays false for any IoName without a case and for any case that breaks at
                // its guard, which keeps those ports out of toApply.
                bool apply = false;
                switch (assignment.IoName)
                {
                    // H1 is bound to door 1's Lock_Standard user only when door 1 is not
                    // relay-driven. With Door1.UseRelay set, the port is skipped before its mode
                    // is touched, and the relay1 case binds the lock instead.
                    case "H1":
                        if (settings.Door1.UseRelay) break;
                        assignment.IoMode = "inout:12V/gnd";
                        assignment.IoUser = new[] { FindUser(userList, "Lock_Standard", SerialNumber + "_Door_1") };
                        apply = true;
                        break;
                    // Same rule as H1 for door 2. With Door2.UseRelay set, H2 is skipped whether
                    // or not relay1 ends up serving door 2.
                    case "H2":
                        if (settings.Door2.UseRelay) break;
                        assignment.IoMode = "inout:12V/gnd";
                        assignment.IoUser = new[] { FindUser(userList, "Lock_Standard", SerialNumber + "_Door_2") };
                        apply = true;
                        break;
                    case "IN1":
                        assignment.IoMode = "in:pu/gnd";
                        // IN1 gets two users at once, door 1's DoorOpenMonitor and
                        // DoorClosedMonitor, so the single input is tied to both monitor lookups.
                        // IN3 does the same for door 2.
                        assignment.IoUser = new[] { FindUser(userList, "DoorOpenMonitor", SerialNumber + "_Door_1"), FindUser(userList, "DoorClosedMonitor", SerialNumber + "_Door_1") };
                        apply = true;
                        break;
                    case "IN2":
                        assignment.IoMode = "in:pu/gnd";
                        // The suffix depends on the setup type. In OneDoorTwoReader the token is
                        // SerialNumber followed by "_REX_IN", otherwise "_REX_1". IN4 mirrors this
                        // with "_REX_OUT" or "_REX_2". The same IN/OUT versus 1/2 split runs
                        // through every reader case below.
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "REX", SerialNumber + "_REX_IN") } : new[] { FindUser(userList, "REX", SerialNumber + "_REX_1") };
                        apply = true;
                        break;
                    case "IN3":
                        assignment.IoMode = "in:pu/gnd";
                        assignment.IoUser = new[] { FindUser(userList, "DoorOpenMonitor", SerialNumber + "_Door_2"), FindUser(userList, "DoorClosedMonitor", SerialNumber + "_Door_2") };
                        apply = true;
                        break;
                    case "IN4":
                        assignment.IoMode = "in:pu/gnd";
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "REX", SerialNumber + "_REX_OUT") } : new[] { FindUser(userList, "REX", SerialNumber + "_REX_2") };
                        apply = true;
                        break;
                    case "IO3":
                        // The mode is assigned before the guard. When door 1's first reader is not
                        // Wiegand, this object carries the new mode but apply stays false, so it
                        // is not included in the write.
                        assignment.IoMode = "inout:pu/gnd";
                        // IO3, IO5, IO6 and Wiegand1 all key on Door1.Reader1, and IO7, IO9, IO10
                        // and Wiegand2 key on Door2.Reader1. With a Wiegand reader on door 1, all
                        // four door-1 ports are sent together. With any other reader type, none of
                        // them are.
                        if (settings.Door1.Reader1 != ReaderType.Wiegand) break;
                        // Worked case: with DoorSetupType OneDoorTwoReader and a Wiegand reader on
                        // door 1, the Tampering lookup uses SerialNumber + "_Reader_IN". With any
                        // other setup type it uses SerialNumber + "_Reader_1".
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Tampering", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "Tampering", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "IO5":
                        assignment.IoMode = "inout:pu/gnd";
                        if (settings.Door1.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "LedSingle", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "LedSingle", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "IO6":
                        assignment.IoMode = "inout:pu/gnd";
                        if (settings.Door1.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Beeper", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "Beeper", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "IO7":
                        assignment.IoMode = "inout:pu/gnd";
                        // Door-2 reader ports are gated on door 2's own first reader, independent
                        // of door 1. One door can therefore have its Wiegand ports sent while the
                        // other does not.
                        if (settings.Door2.Reader1 != ReaderType.Wiegand) break;
                        // In OneDoorTwoReader, door 2's reader tokens use "_Reader_OUT" rather
                        // than "_Reader_2", matching the IN/OUT naming used for door 1.
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Tampering", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "Tampering", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    case "IO9":
                        assignment.IoMode = "inout:pu/gnd";
                        if (settings.Door2.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "LedSingle", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "LedSingle", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    case "IO10":
                        assignment.IoMode = "inout:pu/gnd";
                        if (settings.Door2.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Beeper", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "Beeper", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    // Wiegand1 is the data port for door 1's reader, and the Wiegand user is
                    // resolved with the same token as the IO3, IO5 and IO6 helpers.
                    case "Wiegand1":
                        assignment.IoMode = "wiegand";
                        if (settings.Door1.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Wiegand", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "Wiegand", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "Wiegand2":
                        assignment.IoMode = "wiegand";
                        if (settings.Door2.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Wiegand", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "Wiegand", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    case "Ser0fd":
                        assignment.IoMode = "rs485fd";
                        // Ser0fd accepts either full-duplex reader type (HADP or OSDP), while
                        // Ser0hd below accepts either half-duplex type. A reader has one type, so
                        // at most one of the two is sent for door 1. Neither is sent when the
                        // reader is Wiegand.
                        if (settings.Door1.Reader1 != ReaderType.RS485_Full_HADP && settings.Door1.Reader1 != ReaderType.RS485_Full_OSDP) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "RS-485FD", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "RS-485FD", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "Ser0hd":
                        assignment.IoMode = "rs485hd";
                        if (settings.Door1.Reader1 != ReaderType.RS485_Half_HADP && settings.Door1.Reader1 != ReaderType.RS485_Half_OSDP) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "RS-485HD", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "RS-485HD", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    // Ser2fd and Ser2hd apply the same full versus half duplex split to
                    // Door2.Reader1, resolving "_Reader_OUT" or "_Reader_2" tokens.
                    case "Ser2fd":
                        assignment.IoMode = "rs485fd";
                        if (settings.Door2.Reader1 != ReaderType.RS485_Full_HADP && settings.Door2.Reader1 != ReaderType.RS485_Full_OSDP) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "RS-485FD", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "RS-485FD", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    case "Ser2hd":
                        assignment.IoMode = "rs485hd";
                        if (settings.Door2.Reader1 != ReaderType.RS485_Half_HADP && settings.Door2.Reader1 != ReaderType.RS485_Half_OSDP) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "RS-485HD", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "RS-485HD", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    // relay1 serves at most one door. If both doors set UseRelay, only door 1's
                    // Lock_Relay is bound, and door 2's flag then only suppresses H2. If only door
                    // 2 sets it, door 2 is bound. If neither does, the port is skipped after its
                    // mode is set.
                    case "relay1":
                        assignment.IoMode = "open/closed";
                        if (!settings.Door1.UseRelay && !settings.Door2.UseRelay) break;
                        // Door 1 is tested first, so it wins when both flags are set. Swapping
                        // these branches would hand the relay to door 2 in that case.
                        if (settings.Door1.UseRelay)
                        {
                            assignment.IoUser = new[] { FindUser(userList, "Lock_Relay", SerialNumber + "_Door_1") };
                        }
                        else if (settings.Door2.UseRelay)
                        {
                            assignment.IoUser = new[] { FindUser(userList, "Lock_Relay", SerialNumber + "_Door_2") };
                        }
                        apply = true;
                        break;
                    // Eth0 collects one Lock_Remote lookup for each user whose IoUser.Type is
                    // "doorcontrol", reusing that user's token as the lookup key. If no user
                    // matches, the port is still sent, with an empty user array.
                    case "Eth0":
                        assignment.IoMode = "ethernet";
                        var IoUserList = new List<Service.IoUser>();
                        assignment.IoMode = "ethernet";
                        // The filter reads z.IoUser.Type on every entry of userList, so an entry
                        // with a null IoUser would throw here.
                        foreach (var user in userList.Where(z => z.IoUser.Type == "doorcontrol"))
                        {
                            // Users are added in userList order, so the array order follows the
                            // order returned by GetIoUserInfoList.
                            IoUserList.Add(FindUser(userList, "Lock_Remote", user.IoUser.token));
                        }
                        assignment.IoUser = IoUserList.ToArray();
                        apply = true;
                        break;
                }
                // Collecting only applied entries keeps skipped or unknown ports out of the
                // request, even when their mode field was already changed above.
                if (apply)
                {
                    toApply.Add(assignment);
                }
            }

            // A single write carries every collected assignment. If no case applied, an empty
            // array is still passed.
            _axisIOService.SetIoAssignment(toApply.ToArray());
        }

        /// <summary>
        /// The body matches GenerateIO case for case, so the same settings and device lists produce
        /// the same toApply. A change to the port mapping made in only one of the two methods makes
        /// their output differ.
        /// </summary>
        private void GenerateIOLegacy(AxisPanelSettings settings)
        {
            var assignments = _axisIOService.GetIoAssignmentList();
            var userList = _axisIOService.GetIoUserInfoList();
            var toApply = new List<Service.IoAssignment>();

            // As in GenerateIO, the fetched assignment objects are edited in place, and only those
            // flagged by apply are sent.
            foreach (var assignment in assignments)
            {
                bool apply = false;
                switch (assignment.IoName)
                {
                    // Skipped when door 1 is relay-driven, since relay1 then carries door 1's
                    // lock.
                    case "H1":
                        if (settings.Door1.UseRelay) break;
                        assignment.IoMode = "inout:12V/gnd";
                        assignment.IoUser = new[] { FindUser(userList, "Lock_Standard", SerialNumber + "_Door_1") };
                        apply = true;
                        break;
                    case "H2":
                        if (settings.Door2.UseRelay) break;
                        assignment.IoMode = "inout:12V/gnd";
                        assignment.IoUser = new[] { FindUser(userList, "Lock_Standard", SerialNumber + "_Door_2") };
                        apply = true;
                        break;
                    case "IN1":
                        assignment.IoMode = "in:pu/gnd";
                        assignment.IoUser = new[] { FindUser(userList, "DoorOpenMonitor", SerialNumber + "_Door_1"), FindUser(userList, "DoorClosedMonitor", SerialNumber + "_Door_1") };
                        apply = true;
                        break;
                    case "IN2":
                        assignment.IoMode = "in:pu/gnd";
                        // The OneDoorTwoReader layout selects "_REX_IN" here and "_REX_OUT" on
                        // IN4, and the other layouts select "_REX_1" and "_REX_2".
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "REX", SerialNumber + "_REX_IN") } : new[] { FindUser(userList, "REX", SerialNumber + "_REX_1") };
                        apply = true;
                        break;
                    case "IN3":
                        assignment.IoMode = "in:pu/gnd";
                        assignment.IoUser = new[] { FindUser(userList, "DoorOpenMonitor", SerialNumber + "_Door_2"), FindUser(userList, "DoorClosedMonitor", SerialNumber + "_Door_2") };
                        apply = true;
                        break;
                    case "IN4":
                        assignment.IoMode = "in:pu/gnd";
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "REX", SerialNumber + "_REX_OUT") } : new[] { FindUser(userList, "REX", SerialNumber + "_REX_2") };
                        apply = true;
                        break;
                    case "IO3":
                        assignment.IoMode = "inout:pu/gnd";
                        // Door-1 reader helper ports are only sent for a Wiegand reader on door 1.
                        // Their mode is set on the object either way.
                        if (settings.Door1.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Tampering", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "Tampering", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "IO5":
                        assignment.IoMode = "inout:pu/gnd";
                        if (settings.Door1.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "LedSingle", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "LedSingle", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "IO6":
                        assignment.IoMode = "inout:pu/gnd";
                        if (settings.Door1.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Beeper", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "Beeper", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "IO7":
                        assignment.IoMode = "inout:pu/gnd";
                        // Door-2 reader helper ports depend only on Door2.Reader1.
                        if (settings.Door2.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Tampering", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "Tampering", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    case "IO9":
                        assignment.IoMode = "inout:pu/gnd";
                        if (settings.Door2.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "LedSingle", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "LedSingle", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    case "IO10":
                        assignment.IoMode = "inout:pu/gnd";
                        if (settings.Door2.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Beeper", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "Beeper", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    case "Wiegand1":
                        assignment.IoMode = "wiegand";
                        if (settings.Door1.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Wiegand", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "Wiegand", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "Wiegand2":
                        assignment.IoMode = "wiegand";
                        if (settings.Door2.Reader1 != ReaderType.Wiegand) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "Wiegand", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "Wiegand", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    case "Ser0fd":
                        assignment.IoMode = "rs485fd";
                        // Either full-duplex type selects Ser0fd, and either half-duplex type
                        // selects Ser0hd on the next case. Neither port is sent for a Wiegand
                        // reader.
                        if (settings.Door1.Reader1 != ReaderType.RS485_Full_HADP && settings.Door1.Reader1 != ReaderType.RS485_Full_OSDP) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "RS-485FD", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "RS-485FD", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "Ser0hd":
                        assignment.IoMode = "rs485hd";
                        if (settings.Door1.Reader1 != ReaderType.RS485_Half_HADP && settings.Door1.Reader1 != ReaderType.RS485_Half_OSDP) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "RS-485HD", SerialNumber + "_Reader_IN") } : new[] { FindUser(userList, "RS-485HD", SerialNumber + "_Reader_1") };
                        apply = true;
                        break;
                    case "Ser2fd":
                        assignment.IoMode = "rs485fd";
                        if (settings.Door2.Reader1 != ReaderType.RS485_Full_HADP && settings.Door2.Reader1 != ReaderType.RS485_Full_OSDP) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "RS-485FD", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "RS-485FD", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    case "Ser2hd":
                        assignment.IoMode = "rs485hd";
                        if (settings.Door2.Reader1 != ReaderType.RS485_Half_HADP && settings.Door2.Reader1 != ReaderType.RS485_Half_OSDP) break;
                        assignment.IoUser = settings.DoorSetupType == DoorSetup.OneDoorTwoReader ? new[] { FindUser(userList, "RS-485HD", SerialNumber + "_Reader_OUT") } : new[] { FindUser(userList, "RS-485HD", SerialNumber + "_Reader_2") };
                        apply = true;
                        break;
                    case "relay1":
                        assignment.IoMode = "open/closed";
                        // Neither door relay-driven means relay1 is not sent. Both relay-driven
                        // means door 1 takes it, because of the branch order below.
                        if (!settings.Door1.UseRelay && !settings.Door2.UseRelay) break;
                        if (settings.Door1.UseRelay)
                        {
                            assignment.IoUser = new[] { FindUser(userList, "Lock_Relay", SerialNumber + "_Door_1") };
                        }
                        else if (settings.Door2.UseRelay)
                        {
                            assignment.IoUser = new[] { FindUser(userList, "Lock_Relay", SerialNumber + "_Door_2") };
                        }
                        apply = true;
                        break;
                    case "Eth0":
                        assignment.IoMode = "ethernet";
                        var IoUserList = new List<Service.IoUser>();
                        assignment.IoMode = "ethernet";
                        // Each "doorcontrol" user's token becomes a Lock_Remote lookup on Eth0. An
                        // empty match still sends the port with no users.
                        foreach (var user in userList.Where(z => z.IoUser.Type == "doorcontrol"))
                        {
                            IoUserList.Add(FindUser(userList, "Lock_Remote", user.IoUser.token));
                        }
                        assignment.IoUser = IoUserList.ToArray();
                        apply = true;
                        break;
                }
                if (apply)
                {
                    toApply.Add(assignment);
                }
            }

            // Sends only the collected assignments, in the same order the device listed them.
            _axisIOService.SetIoAssignment(toApply.ToArray());
        }
    }
}
