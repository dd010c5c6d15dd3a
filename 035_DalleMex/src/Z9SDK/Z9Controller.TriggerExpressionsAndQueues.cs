/*
 * Builds Spcore policy pieces and database requests for a controller and hands them to the
 * underlying Controller link. ProcessAcrTrigger maps a Trigger's transaction type and code onto an
 * event start trigger made by CreateEvtTrigger, a door-mode condition, or both, and appends them
 * to a policy the caller supplies. NewDevExpression, NewGeneralDevRestriction and
 * DevTypeRestriction build the device filters those pieces use, and GetZ9Id packs a device address
 * into the integer unid they take. QueueDbChange logs every part of a DbChange, stamps it with a
 * random request id, records that id with its command type in PendingCommand and sends it.
 * QueueDevAction does the same registration for a device action request, and DBQueryHelper sends a
 * database query.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using Spcore = Z9.Spcore.Proto;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using UCommon.Extension;
using Z9.Protobuf;

namespace DalleMex.Z9SDK
{
    public abstract partial class Z9Controller : UBaseAccessController, ISpCoreControllerStateObserver
    {
        /// <summary>
        /// Appends to policy what trigger t describes and returns nothing. AcrBroken, AcrAccess and
        /// Door transactions each give at most one event start trigger, AcrMode gives only a
        /// door-mode condition, and DoorClosed gives both. Any TransType or CodeMap that no case
        /// matches leaves policy unchanged.
        /// </summary>
        protected virtual void ProcessAcrTrigger(Trigger t, Spcore.Policy policy)
        {
            // Used as Num for the condition and passed as triggerNum to CreateEvtTrigger, so both
            // pieces are numbered 1 in every call.
            int policyNum = 1;

            // use dummy policy condition as gate to triggers
            var condition = new Spcore.PolicyCondition
            {
                Type = Spcore.PolicyConditionType.ExtDevAspectState,
                Num = policyNum
            };
            SpCoreProtoUtil.InitRequired(condition);
            // devEvent is the condition's device-aspect sub-message, so the field writes made
            // through it in the DoorClosed and AcrMode cases shape condition itself; the condition
            // only reaches the policy if one of those cases adds it.
            var devEvent = condition.ExtDevAspectStatePolicyCondition;
            // Set only by the AcrMode cases and checked after the switch, so the condition is
            // added there once.
            bool conditionRequired = false;

            // Stays null for AcrMode, for unmatched codes, and when CreateEvtTrigger returns null
            // because no event code was given; a null trig is never added.
            Spcore.PolicyTrigger trig = null;
            switch (t.TransType)
            {
                case TriggerTransactionType.AcrBroken:
                    {
                        // A negative SourceId is kept as -1, which CreateEvtTrigger reads as no
                        // specific device and answers with a restriction on the AcrInput device
                        // type instead.
                        var sourceZ9Id = t.SourceId >= 0 ? GetZ9Id(new Z9AddressUnid { DeviceType = Spcore.DevType.AcrInput, DeviceID = t.SourceId }) : -1;
                        // The second entry of Args is passed as triggerCode, so Args needs at
                        // least two entries; a non-negative value becomes a credential-type
                        // restriction in CreateEvtTrigger, a negative one adds none.
                        var sensorState = t.Args[1];
                        // Each case picks the event codes that fire the trigger; only DoorClosed
                        // filters by plain event codes, the others use code-and-subcode pairs.
                        switch (t.CodeMap)
                        {
                            case (int)TriggerActionType.ACROpen:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EACRViolationClean });
                                    break;
                                }

                            // The only case that builds both pieces: a condition that the door
                            // aspect of this device is in Unlock mode, through a non-inverted
                            // restriction listing Unlock, and a trigger on the hardware door-open
                            // and door-closed events.
                            case (int)TriggerActionType.DoorClosed:
                                {
                                    var doorModeTypeRestriction = devEvent.DoorModeTypeRestriction = new Spcore.DoorModeTypeRestriction();
                                    devEvent.DevExpression = NewDevExpression(sourceZ9Id);
                                    devEvent.DevAspect = Spcore.DevAspect.DoorAspect;
                                    doorModeTypeRestriction.Invert = false;
                                    doorModeTypeRestriction.DoorModeTypes.Add(Spcore.DoorModeType.Unlock);
                                    // Added here directly while conditionRequired stays false, so
                                    // the block after the switch does not add the same condition a
                                    // second time.
                                    policy.Conditions.Add(condition);
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, new List<Spcore.EvtCode> { Spcore.EvtCode.EDoorOpenViaHardware, Spcore.EvtCode.EDoorClosedViaHardware }, null);
                                    break;
                                }

                            case (int)TriggerActionType.ForcedDoor:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EForcedDoorClos });
                                    break;
                                }

                            case (int)TriggerActionType.ForceToCloseFailed:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.ECardWasPresented, Spcore.EvtCodeAndSubCode.EExitWasUsed });
                                    break;
                                }

                            case (int)TriggerActionType.Held:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EHeldDoorClose });
                                    break;
                                }
                        }

                        break;
                    }

                case TriggerTransactionType.AcrAccess:
                    {
                        var sourceZ9Id = t.SourceId >= 0 ? GetZ9Id(new Z9AddressUnid { DeviceType = Spcore.DevType.AcrInput, DeviceID = t.SourceId }) : -1;
                        var sensorState = t.Args[1];
                        switch (t.CodeMap)
                        {
                            case (int)TriggerActionType.AccessGranted:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EAccessGranted });
                                    break;
                                }

                            case (int)TriggerActionType.AccessDenied:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EAccessDenied });
                                    break;
                                }

                            case (int)TriggerActionType.AccessGrantedExit:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.ERequestToExitAuthorized });
                                    break;
                                }

                            case (int)TriggerActionType.EmergencyMode:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.ERequestToExitEmerOn });
                                    break;
                                }

                            case (int)TriggerActionType.RequestExit:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.ERequestToExitClos });
                                    break;
                                }

                            case (int)TriggerActionType.TamperAlarm:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.ED_OTamperingTriggered });
                                    break;
                                }

                            case (int)TriggerActionType.DoorOpened:
                                {
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EForcedDoorOpen });
                                    break;
                                }

                            case (int)TriggerActionType.AllAcrEvents:
                                {
                                    // Lists only these two subcodes, so ACR events with any other
                                    // code and subcode do not match this trigger.
                                    trig = CreateEvtTrigger(policyNum, sourceZ9Id, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EHeldDoorClose, Spcore.EvtCodeAndSubCode.EDoorOpened });
                                    break;
                                }
                        }

                        break;
                    }

                // Mode cases build no start trigger: each fills the condition with a non-inverted
                // restriction listing one door mode for the device and sets conditionRequired, so
                // the policy gains a condition while its StartTriggers stay as they were. A
                // CodeMap outside these cases adds nothing.
                case TriggerTransactionType.AcrMode:
                    {
                        switch (t.CodeMap)
                        {
                            case (int)TriggerActionType.ModeLockdown:
                                {
                                    var sourceZ9Id = GetZ9Id(new Z9AddressUnid { DeviceType = Spcore.DevType.AcrInput, DeviceID = t.SourceId });
                                    devEvent.DevExpression = NewDevExpression(sourceZ9Id);
                                    var doorModeTypeRestriction = devEvent.DoorModeTypeRestriction = new Spcore.DoorModeTypeRestriction();
                                    devEvent.DevAspect = Spcore.DevAspect.DoorAspect;
                                    doorModeTypeRestriction.Invert = false;
                                    doorModeTypeRestriction.DoorModeTypes.Add(Spcore.DoorModeType.Lockdown);
                                    conditionRequired = true;
                                    break;
                                }

                            case (int)TriggerActionType.ModeUnlocked:
                                {
                                    var sourceZ9Id = GetZ9Id(new Z9AddressUnid { DeviceType = Spcore.DevType.AcrInput, DeviceID = t.SourceId });
                                    var doorModeTypeRestriction = devEvent.DoorModeTypeRestriction = new Spcore.DoorModeTypeRestriction();
                                    devEvent.DevExpression = NewDevExpression(sourceZ9Id);
                                    devEvent.DevAspect = Spcore.DevAspect.DoorAspect;
                                    doorModeTypeRestriction.Invert = false;
                                    doorModeTypeRestriction.DoorModeTypes.Add(Spcore.DoorModeType.Unlock);
                                    conditionRequired = true;
                                    break;
                                }

                            case (int)TriggerActionType.ModeLocked:
                                {
                                    var sourceZ9Id = GetZ9Id(new Z9AddressUnid { DeviceType = Spcore.DevType.AcrInput, DeviceID = t.SourceId });
                                    var doorModeTypeRestriction = devEvent.DoorModeTypeRestriction = new Spcore.DoorModeTypeRestriction();
                                    devEvent.DevExpression = NewDevExpression(sourceZ9Id);
                                    devEvent.DevAspect = Spcore.DevAspect.DoorAspect;
                                    doorModeTypeRestriction.Invert = false;
                                    doorModeTypeRestriction.DoorModeTypes.Add(Spcore.DoorModeType.LockedNoAccess);
                                    conditionRequired = true;
                                    break;
                                }

                            case (int)TriggerActionType.ModeCardOrPin:
                                {
                                    var sourceZ9Id = GetZ9Id(new Z9AddressUnid { DeviceType = Spcore.DevType.AcrInput, DeviceID = t.SourceId });
                                    var doorModeTypeRestriction = devEvent.DoorModeTypeRestriction = new Spcore.DoorModeTypeRestriction();
                                    devEvent.DevExpression = NewDevExpression(sourceZ9Id);
                                    devEvent.DevAspect = Spcore.DevAspect.DoorAspect;
                                    doorModeTypeRestriction.Invert = false;
                                    doorModeTypeRestriction.DoorModeTypes.Add(Spcore.DoorModeType.CardOrPin);
                                    conditionRequired = true;
                                    break;
                                }

                            case (int)TriggerActionType.ModeFacilityCode:
                                {
                                    var sourceZ9Id = GetZ9Id(new Z9AddressUnid { DeviceType = Spcore.DevType.AcrInput, DeviceID = t.SourceId });
                                    var doorModeTypeRestriction = devEvent.DoorModeTypeRestriction = new Spcore.DoorModeTypeRestriction();
                                    devEvent.DevExpression = NewDevExpression(sourceZ9Id);
                                    devEvent.DevAspect = Spcore.DevAspect.DoorAspect;
                                    doorModeTypeRestriction.Invert = false;
                                    doorModeTypeRestriction.DoorModeTypes.Add(Spcore.DoorModeType.FacilityCodeOnly);
                                    conditionRequired = true;
                                    break;
                                }

                            case (int)TriggerActionType.ModeCardOnly:
                                {
                                    var sourceZ9Id = GetZ9Id(new Z9AddressUnid { DeviceType = Spcore.DevType.AcrInput, DeviceID = t.SourceId });
                                    var doorModeTypeRestriction = devEvent.DoorModeTypeRestriction = new Spcore.DoorModeTypeRestriction();
                                    devEvent.DevExpression = NewDevExpression(sourceZ9Id);
                                    devEvent.DevAspect = Spcore.DevAspect.DoorAspect;
                                    doorModeTypeRestriction.Invert = false;
                                    doorModeTypeRestriction.DoorModeTypes.Add(Spcore.DoorModeType.CardOnly);
                                    conditionRequired = true;
                                    break;
                                }

                            case (int)TriggerActionType.ModeCardAndPin:
                                {
                                    var sourceZ9Id = GetZ9Id(new Z9AddressUnid { DeviceType = Spcore.DevType.AcrInput, DeviceID = t.SourceId });
                                    var doorModeTypeRestriction = devEvent.DoorModeTypeRestriction = new Spcore.DoorModeTypeRestriction();
                                    devEvent.DevExpression = NewDevExpression(sourceZ9Id);
                                    devEvent.DevAspect = Spcore.DevAspect.DoorAspect;
                                    doorModeTypeRestriction.Invert = false;
                                    doorModeTypeRestriction.DoorModeTypes.Add(Spcore.DoorModeType.CardAndPin);
                                    conditionRequired = true;
                                    break;
                                }
                        }

                        break;
                    }

                // Alarm triggers for a door or intrusion zone, filtered by device unid where a
                // source is given.
                case TriggerTransactionType.Door:
                    {
                        // Converted the same way as in the ACR cases, with -1 standing for no
                        // source.
                        var doorId = t.SourceId >= 0 ? GetZ9Id(new Z9AddressUnid { DeviceType = Spcore.DevType.AcrInput, DeviceID = t.SourceId }) : -1;
                        // Looks the converted id up among the devices in CurrentConfiguration;
                        // with no match, or a device of any other use, doorId stays as computed.
                        var doorDev = CurrentConfiguration.FirstOrDefault(d => d.Unid == doorId);
                        if (doorDev != null && doorDev.DevUse == Spcore.DevUse.IntrusionZone)
                        {
                            // An intrusion-zone device is replaced by its logical parent, so the
                            // trigger watches the parent's events; for example a zone whose
                            // LogicalParentUnid is 42 gives a trigger restricted to device 42.
                            doorId = doorDev.LogicalParentUnid;
                        }

                        var sensorState = t.Args[1];
                        switch (t.CodeMap)
                        {
                            case (int)TriggerActionType.AllAlarms:
                                {
                                    // Lists the intrusion, fire, panic and tamper alarm subcodes,
                                    // so any one of them fires the trigger; the cases below each
                                    // list one of these, and panic has no case of its own.
                                    trig = CreateEvtTrigger(policyNum, doorId, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EIntrusionAlarm, Spcore.EvtCodeAndSubCode.EDeviceFireAlarm, Spcore.EvtCodeAndSubCode.EDevicePanicAlarm, Spcore.EvtCodeAndSubCode.EDeviceTamperAlarm });
                                    break;
                                }

                            case (int)TriggerActionType.IntrusionAlarm:
                                {
                                    trig = CreateEvtTrigger(policyNum, doorId, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EIntrusionAlarm });
                                    break;
                                }

                            case (int)TriggerActionType.FireAlarm:
                                {
                                    trig = CreateEvtTrigger(policyNum, doorId, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EDeviceFireAlarm });
                                    break;
                                }

                            case (int)TriggerActionType.Tamper:
                                {
                                    trig = CreateEvtTrigger(policyNum, doorId, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EDeviceTamperAlarm });
                                    break;
                                }

                            case (int)TriggerActionType.BypassProcessed:
                                {
                                    trig = CreateEvtTrigger(policyNum, doorId, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EArmingByCoverup });
                                    break;
                                }

                            case (int)TriggerActionType.ByPass24:
                                {
                                    trig = CreateEvtTrigger(policyNum, doorId, Spcore.DevType.AcrInput, sensorState, null, new List<Spcore.EvtCodeAndSubCode> { Spcore.EvtCodeAndSubCode.EBypass24Hr });
                                    break;
                                }
                        }

                        break;
                    }
            }

            // Runs after the switch so every AcrMode case adds the condition in one place; nothing
            // is added when no case set the flag.
            if (conditionRequired)
            {
                policy.Conditions.Add(condition);
            }

            // Appended, so start triggers already on the policy are kept.
            if (trig != null)
            {
                policy.StartTriggers.Add(trig);
            }
        }

        /// <summary>
        /// Builds an external-event start trigger numbered triggerNum that fires on any of the
        /// given event codes or code-and-subcode pairs, from one device when sourceId is 0 or
        /// above, or from any device of type dType when it is negative. It returns null when both
        /// code lists are null or empty, throwing away the restrictions built so far, so callers
        /// must pass at least one code to get a trigger.
        /// </summary>
        protected virtual Spcore.PolicyTrigger CreateEvtTrigger(int triggerNum, int sourceId, Spcore.DevType dType, int triggerCode, List<Spcore.EvtCode> evtCodes, List<Spcore.EvtCodeAndSubCode> codeAndSubCodes)
        {
            // Becomes true once either code list contributes a restriction.
            var containsEvent = false;
            var trig = new Spcore.PolicyTrigger
            {
                Type = Spcore.PolicyTriggerType.ExtEvtPolicy,
                Num = triggerNum
            };
            SpCoreProtoUtil.InitRequired(trig);
            // A fresh restriction is assigned into the trigger before it is filled; each later
            // step adds one kind of filter to this same object.
            var evt = trig.ExtEvtPolicyTrigger.EvtRestriction = new Spcore.EvtRestriction();

            // online/offline
            evt.EvtModifiersRestriction = new Spcore.EvtModifiersRestriction
            {
                EvtModifiers = new Spcore.EvtModifiers
                {
                    OfflineBehavior = false
                }
            };

            SpCoreProtoUtil.InitRequired(evt);

            // ProcessAcrTrigger passes t.Args[1] here. A non-negative value is added as the single
            // credential-type unid in a non-inverted restriction, so triggerCode 3 limits the
            // trigger to credential type unid 3, while -1 leaves credentials unrestricted.
            if (triggerCode >= 0)
            {
                var credRestriction = evt.GeneralCredRestriction = new Spcore.GeneralCredRestriction();
                SpCoreProtoUtil.InitRequired(credRestriction);

                credRestriction.CredTypeRestriction = new Spcore.CredTypeRestriction();
                SpCoreProtoUtil.InitRequired(credRestriction.CredTypeRestriction);

                credRestriction.CredTypeRestriction.Invert = false;
                credRestriction.CredTypeRestriction.CredTypesUnid.Add(triggerCode);
            }

            // Plain event codes and code-and-subcode pairs go into separate restrictions; either
            // list being non-empty is enough to produce a trigger.
            if (evtCodes != null && evtCodes.Count > 0)
            {
                var codestr = evt.EvtCodeRestriction = new Spcore.EvtCodeRestriction();
                SpCoreProtoUtil.InitRequired(codestr);
                codestr.EvtCodes.AddRange(evtCodes);
                containsEvent = true;
            }

            if (codeAndSubCodes != null && codeAndSubCodes.Count > 0)
            {
                var subcodestr = evt.EvtCodeAndSubCodeRestriction = new Spcore.EvtCodeAndSubCodeRestriction();
                SpCoreProtoUtil.InitRequired(subcodestr);

                subcodestr.EvtCodeAndSubCodes.AddRange(codeAndSubCodes);
                containsEvent = true;
            }

            // Exactly one device filter is set on every path: a sourceId of 0 or above names that
            // single device through NewGeneralDevRestriction, and a negative id, such as the -1
            // ProcessAcrTrigger uses for an unset source, widens it to every device of type dType.
            if (sourceId >= 0)
            {
                evt.GeneralDevRestriction = NewGeneralDevRestriction(sourceId);
            }
            else
            {
                evt.GeneralDevRestriction = DevTypeRestriction(dType);
            }

            // Checked last, so the whole message is built even when it is then discarded.
            if (!containsEvent)
            {
                return null;
            }

            return trig;
        }

        /// <summary>
        /// Wraps a single-device restriction in a DevUnidOnly expression, the form the door-mode
        /// conditions in ProcessAcrTrigger use to name their device.
        /// </summary>
        protected Spcore.DevExpression NewDevExpression(int devUnid)
        {
            var exp = new Spcore.DevExpression
            {
                Type = Spcore.DevExpressionType.DevUnidOnly
            };
            SpCoreProtoUtil.InitRequired(exp);
            exp.GeneralDevRestriction = NewGeneralDevRestriction(devUnid);
            return exp;
        }

        /// <summary>
        /// Returns a general device restriction whose specific device list holds exactly devUnid;
        /// used for trigger device filters and by NewDevExpression.
        /// </summary>
        protected Spcore.GeneralDevRestriction NewGeneralDevRestriction(int devUnid)
        {
            var devRestriction = new Spcore.GeneralDevRestriction();
            SpCoreProtoUtil.InitRequired(devRestriction);

            var specific = new Spcore.SpecificDevRestriction();
            SpCoreProtoUtil.InitRequired(specific);

            specific.DevsUnid.Add(devUnid);
            devRestriction.SpecificDevRestriction = specific;
            return devRestriction;
        }

        /// <summary>
        /// Returns a general device restriction that matches by type, listing only dType with
        /// Invert false; CreateEvtTrigger uses it when no specific source device is given.
        /// </summary>
        protected Spcore.GeneralDevRestriction DevTypeRestriction(Spcore.DevType dType)
        {
            var samplerestr = new Spcore.GeneralDevRestriction();
            SpCoreProtoUtil.InitRequired(samplerestr);
            var sampletypeRestr = new Spcore.DevTypeRestriction
            {
                Invert = false
            };

            // initRequired not necessary
            samplerestr.DevTypeRestriction = sampletypeRestr;
            sampletypeRestr.DevTypes.Add(dType);
            return samplerestr;
        }

        /// <summary>
        /// Logs the contents of dbChange section by section, then gives it a new random RequestId,
        /// records that id with cmdType in PendingCommand and sends it through Controller.DbChange.
        /// Any RequestId already set on dbChange is overwritten. cmdType changes only the policy
        /// log labels and the value stored in PendingCommand; the default None is stored like any
        /// other value.
        /// </summary>
        protected void QueueDbChange(Spcore.DbChange dbChange, UCommandType cmdType = UCommandType.None)
        {
            // The delete-all flags are only logged here; they go to the controller unchanged with
            // the rest of the message.
            if (dbChange.DevDeleteAll)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Delete All Devs");
            }

            if (dbChange.DataFormatDeleteAll)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Delete All Data Formats");
            }

            if (dbChange.DataLayoutDeleteAll)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Delete All Data Layouts");
            }

            if (dbChange.CredTemplateDeleteAll)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Delete All Cred Templates");
            }

            if (dbChange.CredDeleteAll)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Delete All Cred");
            }

            // Each repeated section below follows one pattern: a Start line, one line per entry
            // from its ToString, and an End line, with the whole block skipped when the section is
            // empty. Each entry's ToString sits in its own try, so an entry that fails to print
            // logs only its index and the loop moves on to the next one.
            if (dbChange.Supervision.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start Supervision\n\n ");
                for (var i = 0; i < dbChange.Supervision.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.Supervision[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End Supervision \n\n");
            }

            if (dbChange.KeyMap.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start Keymap\n\n ");
                for (var i = 0; i < dbChange.KeyMap.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.KeyMap[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End Keymap \n\n");
            }

            if (dbChange.Dev.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start Dev\n\n ");
                for (var i = 0; i < dbChange.Dev.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.Dev[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End Dev \n\n");
            }

            // schedules
            if (dbChange.Sched.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start Schedules \n\n ");
                for (var i = 0; i < dbChange.Sched.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.Sched[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End Schedules \n\n");
            }

            // holidays
            if (dbChange.Hol.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start Holidays \n\n ");
                for (var i = 0; i < dbChange.Hol.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.Hol[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End Holidays \n\n");
            }

            //access levels
            if (dbChange.Priv.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start Access Levels \n\n ");
                for (var i = 0; i < dbChange.Priv.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.Priv[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End Access Levels \n\n");
            }

            // cred
            if (dbChange.CredTemplate.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] -  Start CredTemplate\n\n ");
                for (var i = 0; i < dbChange.CredTemplate.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.CredTemplate[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End CredTemplate \n\n");
            }

            var cred = dbChange.Cred.Count;

            //data layout
            if (dbChange.DataLayout.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start DataLayout \n\n ");
                for (var i = 0; i < dbChange.DataLayout.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.DataLayout[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End DataLayout \n\n");
            }

            //data format
            if (dbChange.DataFormat.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start DataFormat \n\n ");
                for (var i = 0; i < dbChange.DataFormat.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.DataFormat[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End DataFormat \n\n");
            }

            //cred template
            if (dbChange.DataLayout.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start CredTemplate \n\n ");
                for (var i = 0; i < dbChange.CredTemplate.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.CredTemplate[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End CredTemplate \n\n");
            }

            // cred holders
            if (dbChange.CredHolder.Count > 0)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start CredHolder \n\n ");
                for (var i = 0; i < dbChange.CredHolder.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.CredHolder[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info($"Controller [{ControllerID}] - End CredHolder \n\n");
            }

            // policy
            if (dbChange.Policy.Count > 0)
            {
                // Policies are labelled Triggers when cmdType is AddTrigger and Macros for any
                // other command type, including None.
                ConsoleLogger.Info((cmdType == UCommandType.AddTrigger) ? $"Controller [{ControllerID}] - Start Triggers\n\n " : $"Controller [{ControllerID}] - Start Macros\n\n ");
                for (var i = 0; i < dbChange.Policy.Count; i++)
                {
                    try
                    {
                        ConsoleLogger.Info(dbChange.Policy[i].ToString());
                    }
                    catch
                    {
                        ConsoleLogger.Info($"[{ControllerID}] - Could not reflect index : {i}");
                    }
                }

                ConsoleLogger.Info((cmdType == UCommandType.AddTrigger) ? $"Controller [{ControllerID}] - End Triggers\n\n " : $"Controller [{ControllerID}] - End Macros\n\n ");
            }

            // Eight random bytes from RequestIdGenerator become a 64-bit id; BitConverter reads
            // them in the machine's byte order, and any long value, negative ones included, can
            // come out.
            var buf = new byte[8];
            RequestIdGenerator.NextBytes(buf);
            dbChange.RequestId = BitConverter.ToInt64(buf, 0);
            // Registered before the send, so the id is already in PendingCommand when
            // Controller.DbChange runs.
            PendingCommand.TryAdd(dbChange.RequestId, cmdType);

            Controller.DbChange(dbChange);
        }

        /// <summary>
        /// No request id is made here: the caller must set req.RequestId before calling, and that
        /// value is what PendingCommand records against cmdType before the request is sent.
        /// </summary>
        protected void QueueDevAction(Spcore.DevActionReq req, UCommandType cmdType)
        {
            PendingCommand.TryAdd(req.RequestId, cmdType);
            Controller.DevActionReq(req);
        }

        /// <summary>
        /// Sends a database query built from queryType without recording anything in
        /// PendingCommand. Only GetController sets flags, asking for all devices and all
        /// credential-reader display configs; any other type sends a DbQuery with none of its
        /// fields set here.
        /// </summary>
        protected void DBQueryHelper(UCommandType queryType)
        {
            var query = new Z9.Spcore.Proto.DbQuery();
            if (queryType == UCommandType.GetController)
            {
                query.DevAll = true;
                query.CredReaderDisplayConfigAll = true;
            }

            Controller.DbQuery(query);
        }

        /// <summary>
        /// Packs an address into a 32-bit unid: bytes 0 and 1 hold DeviceID, byte 2 the DeviceType
        /// value and byte 3 SubControllerID. Each part is cut to its width, so DeviceID keeps only
        /// its low 16 bits (70000 becomes 4464) and the other two keep their low 8 bits.
        /// </summary>
        protected int GetZ9Id(Z9AddressUnid az)
        {
            byte[] id = new byte[4];
            // BitConverter uses the machine byte order both here and in ToInt32 below, so on a
            // little-endian machine DeviceID ends up in the low 16 bits of the result.
            byte[] idBytes = System.BitConverter.GetBytes((ushort)az.DeviceID);
            id[2] = (byte)az.DeviceType;
            id[3] = (byte)az.SubControllerID;
            // Copies only into indexes 0 and 1, so doing it after bytes 2 and 3 are set does not
            // overwrite them.
            System.Array.Copy(idBytes, 0, id, 0, idBytes.Length);

            // Example on a little-endian machine: DeviceID 0x0102, a DeviceType value of 3 and
            // SubControllerID 1 give bytes 02 01 03 01 and the result 0x01030102, which is
            // 16974082. A SubControllerID of 128 or more sets the top bit and yields a negative
            // id.
            return System.BitConverter.ToInt32(id, 0);
        }
    }
}
