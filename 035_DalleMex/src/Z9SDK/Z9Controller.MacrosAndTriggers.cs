/*
 * Builds controller policy records from macro and trigger definitions and queues them as database
 * changes. DownloadMacros first queues deletions for the macro ids to clear. It then turns each
 * macro into a policy started by an explicit trigger, whose actions follow the macro steps in
 * order. DownloadTriggers turns each usable trigger into a policy. That policy is gated by a
 * schedule condition, a source-specific condition and variable checks, and its actions log an
 * event and then run a macro policy. The two methods meet through CreateMacroId, which gives each
 * macro policy its Unid and lets RunTrigger steps and triggers address it. They also share the
 * TVAR_ variable names, which macros set and triggers test.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using UCommon.AccessControl;
using UCommon.Api;
using UCommon.Base;
using UCommon.Database;
using UCommon.Logging;
using Z9.Protobuf;
using Z9.Spcore.Proto;

namespace DalleMex.Z9SDK
{
    public abstract partial class Z9Controller : UBaseAccessController, ISpCoreControllerStateObserver
    {
        #region Public Methods

        /// <summary>
        /// Queues the deletions for macrosToClear first, then a single WriteTables change holding
        /// every macro policy, so removals are queued ahead of the new definitions. A parse failure
        /// in any step throws after the deletions have already been queued and before any policy
        /// write is queued.
        /// </summary>
        protected virtual void DownloadMacros(List<Procedure> macros, List<int> macrosToClear)
        {
            List<Policy> policies = new List<Policy>();

            DbChange clearChanges = new DbChange();

            // Ids are sent in batches: when a batch reaches 400 it is queued and a fresh DbChange
            // started, so 950 ids go out as 400 and 400, with the last 150 queued after the loop.
            foreach (var macroId in macrosToClear)
            {
                clearChanges.PolicyDelete.Add(macroId);

                if (clearChanges.PolicyDelete.Count == 400)
                {
                    QueueDbChange(clearChanges);
                    clearChanges = new DbChange();
                }
            }

            // Skips an empty trailing batch, so an empty macrosToClear queues nothing before the
            // policy write.
            if (clearChanges.PolicyDelete.Count > 0)
            {
                QueueDbChange(clearChanges);
            }

            foreach (var macro in macros)
            {
                int macroId = CreateMacroId(macro.ProcedureId);

                Policy policy = new Policy();

                policy.InitRequired();

                // The Unid is the CreateMacroId result rather than the raw ProcedureId; RunTrigger
                // steps and DownloadTriggers use the same mapping to reach this policy.
                policy.Unid = macroId;
                policy.Enabled = true;
                policy.Name = "Macro " + macro.ProcedureId;

                // The policy is started by an explicit trigger rather than by conditions, and the
                // event action holds number 0, so the step actions below are numbered from 1.
                policy.StartTriggers.Add(CommonPolicies.CreateExplicitPolicyTrigger());
                policy.Actions.Add(CommonPolicies.CreateEvtPolicyAction(0, "MC001", "Macro Executed"));

                // seq numbers the emitted step actions. Comment steps and the other step types
                // that build nothing consume no number, so steps WriteOut, Comment, Delay yield
                // actions 1 and 2.
                int seq = 1;

                foreach (var action in macro.Actions)
                {
                    // pAction stays null for step types that produce nothing; the check after the
                    // switch relies on this to skip them.
                    PolicyAction pAction = null;

                    switch (action.Action)
                    {
                        case MacroActionType.WriteOut:
                            {
                                // control a digital output
                                pAction = new PolicyAction();
                                pAction.Num = seq;
                                pAction.Type = PolicyActionType.ExtDevAction;
                                pAction.InitRequired();

                                DevActionPolicyAction devAction = pAction.ExtDevActionPolicyAction;

                                //command parameters
                                //output id
                                //output state, 1=on|2=off|3=pulse
                                //pulse duration in seconds

                                var outputId = int.Parse(action.CommandParameters[1]) - 1;
                                // Parsing reaches index 5, so a WriteOut step needs at least six
                                // parameters, or indexing or int.Parse throws and aborts the whole
                                // download.
                                int outputState = int.Parse(action.CommandParameters[2]);
                                int pulseDuration = int.Parse(action.CommandParameters[3]);
                                int args3 = int.Parse(action.CommandParameters[4]);
                                int args4 = int.Parse(action.CommandParameters[5]);

                                // The zero-based output is split into 16 outputs per board:
                                // parameter 20 gives outputId 19, which is board 1, output 3.
                                int outputBoard = outputId / 16;
                                int outputNumber = outputId % 16;

                                // The board becomes the sub-controller and the output the device
                                // within it, under the actuator device type.
                                int id = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.ActDevType, SubControllerID = outputBoard, DeviceID = outputNumber });

                                devAction.DevExpression = NewDevExpression(id);

                                // A state outside 1 to 4 assigns no action type here, leaving
                                // DevActionType as it was after InitRequired.
                                switch (outputState)
                                {
                                    case 1: //on
                                        devAction.DevActionType = DevActionType.SetActuatorState;
                                        break;

                                    case 2: //off
                                        devAction.DevActionType = DevActionType.ResetActuatorState;
                                        break;

                                    case 3: //pulse
                                        devAction.DevActionType = DevActionType.StartActuatorPulse;
                                        devAction.DevActionParams = new DevActionParams { Type = DevActionParamsType.ActuatorPulseDevActionParams };
                                        devAction.DevActionParams.InitRequired();
                                        // Seconds become milliseconds, so a 3 second pulse gives
                                        // PulseMillis 3000.
                                        devAction.DevActionParams.ExtActuatorPulseDevActionParams = new ActuatorPulseDevActionParams
                                        {
                                            PulseMillis = pulseDuration * 1000
                                        };
                                        break;

                                    case 4: //dynamic
                                        // Mode 4 asserts the actuator and attaches an explicit
                                        // no-parameters block.
                                        devAction.DevActionType = DevActionType.AssertActuator;
                                        devAction.DevActionParams = new DevActionParams { Type = DevActionParamsType.NoParams };
                                        devAction.DevActionParams.InitRequired();
                                        break;
                                }

                            }
                            break;

                        case MacroActionType.Delay:
                            {
                                //command parameters
                                //delay duration in seconds
                                int delay = int.Parse(action.CommandParameters[0]);
                                // The delay is converted to milliseconds, so 5 becomes 5000, and
                                // it is numbered with seq like any other step.
                                pAction = CommonPolicies.CreateDelayPolicyAction(seq, delay * 1000);
                            }
                            break;

                        case MacroActionType.ReadInput:
                            {
                                // arm an input
                                pAction = new PolicyAction();
                                pAction.Num = seq;
                                pAction.Type = PolicyActionType.ExtDevAction;
                                pAction.InitRequired();

                                DevActionPolicyAction devAction = pAction.ExtDevActionPolicyAction;

                                // The input number here is one-based, and the -1 is applied
                                // before the split. Id 17 gives board 1, input 0. Id
                                // 16 gives board 0, input 15.
                                int id1 = int.Parse(action.CommandParameters[0]);
                                int board = (id1 - 1) / 16;
                                int input = (id1 - 1) % 16;

                                devAction.DevActionType = DevActionType.ArmSensorInput;
                                // Inputs use the sensor device type addressed by board and input,
                                // the same one-based split DownloadTriggers applies to Supervisory
                                // and Sensor sources.
                                devAction.DevExpression = NewDevExpression(GetZ9Id(new Z9AddressUnid { DeviceType = DevType.SngDevType, SubControllerID = board, DeviceID = input }));
                            }
                            break;

                        case MacroActionType.Accelerate:
                            {
                                //arm reader accelerate input

                                pAction = new PolicyAction();
                                pAction.Num = seq;
                                pAction.Type = PolicyActionType.ExtDevAction;
                                pAction.InitRequired();

                                // Unlike ReadInput, the number is used directly as the device id,
                                // with no board split or one-based adjustment, so 17 addresses
                                // device 17 with SubControllerID left unset.
                                int id1 = int.Parse(action.CommandParameters[0]);

                                DevActionPolicyAction devAction = pAction.ExtDevActionPolicyAction;

                                devAction.DevActionType = DevActionType.ArmReaderInput;

                                devAction.DevExpression = NewDevExpression(GetZ9Id(new Z9AddressUnid { DeviceType = DevType.SngDevType, DeviceID = id1 }));
                            }
                            break;

                        case MacroActionType.PartitionArm:
                            {
                                //arm a partition
                                pAction = new PolicyAction();
                                pAction.Num = seq;
                                pAction.Type = PolicyActionType.ExtDevAction;
                                pAction.InitRequired();

                                DevActionPolicyAction devAction = pAction.ExtDevActionPolicyAction;

                                // As with Accelerate, the raw number is the device id of a
                                // sensor-type address, with no board split.
                                int id1 = int.Parse(action.CommandParameters[0]);

                                devAction.DevActionType = DevActionType.ArmPartition;

                                devAction.DevExpression = NewDevExpression(GetZ9Id(new Z9AddressUnid { DeviceType = DevType.SngDevType, DeviceID = id1 }));
                            }
                            break;

                        case MacroActionType.PartitionDisarm:
                            {
                                //momentarily unlock a door
                                pAction = new PolicyAction();
                                pAction.Num = seq;

                                // The door number comes from parameter 1, not 0, and is used
                                // directly as the door device id.
                                int id1 = int.Parse(action.CommandParameters[1]);
                                int doorId = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.DoorDevType, DeviceID = id1 });

                                pAction.Type = PolicyActionType.ExtDevAction;
                                pAction.InitRequired();

                                DevActionPolicyAction devAction = pAction.ExtDevActionPolicyAction;

                                devAction.DevExpression = NewDevExpression(doorId);
                                devAction.DevActionType = DevActionType.DoorMomentaryUnlock;
                            }
                            break;

                        case MacroActionType.Door:
                            {
                                //command parameters (3)
                                //door id
                                //door mode
                                int id2 = int.Parse(action.CommandParameters[1]);
                                int doorMode = int.Parse(action.CommandParameters[2]);

                                // The numeric mode is decoded with the shared reader-mode decoder,
                                // then converted with ConvertDoorMode into the door mode that the
                                // action sets on the door id.
                                DoorMode newMode = ConvertDoorMode(UCommon.AccessControl.AccessControl.DecodeReaderMode(doorMode));
                                int devId = GetZ9Id(new Z9AddressUnid { DeviceType = DevType.DoorDevType, DeviceID = id2 });
                                pAction = CommonPolicies.CreateDoorModeDevActionPolicyAction(seq, devId, newMode);
                            }
                            break;

                        case MacroActionType.SetVariable:
                            {
                                // The variable number comes from parameter 1 and its value, parsed
                                // as a double, from parameter 2; double.Parse follows the current
                                // culture, so a decimal separator that culture does not accept
                                // throws.
                                int variable = int.Parse(action.CommandParameters[1]);
                                double variableValue = double.Parse(action.CommandParameters[2]);

                                // The variable is named TVAR_ plus the absolute number, so -4 and
                                // 4 both write TVAR_4. This is the name DownloadTriggers tests in
                                // its variable conditions, and the write targets the variable
                                // device with DeviceID 1.
                                pAction = CommonPolicies.CreateSetPolicyVariableDevActionPolicyAction(seq++, GetZ9Id(new Z9AddressUnid { DeviceType = DevType.VarDevType, DeviceID = 1 }), $"TVAR_{Math.Abs(variable)}", variableValue);
                            }

                            break;

                        case MacroActionType.RunTrigger:
                            {
                                //command parameters (1)
                                //trigger id

                                int trigger = Convert.ToInt32(action.CommandParameters[0]);
                                int triggerId = CreateMacroId(trigger);

                                pAction = new PolicyAction();
                                pAction.Num = seq;
                                pAction.Type = PolicyActionType.ExtDevAction;
                                pAction.InitRequired();

                                DevActionPolicyAction devAction = pAction.ExtDevActionPolicyAction;
                                // The action is addressed to the controller itself by
                                // ControllerID, while the policy to run travels in the parameters
                                // below.
                                devAction.DevExpression = NewDevExpression((int)this.ControllerID);
                                devAction.DevActionType = DevActionType.ExecAction;

                                var devActionParams = new DevActionParams
                                {
                                    Type = DevActionParamsType.PolicyTriggerDevActionParams
                                };
                                devActionParams.InitRequired();

                                // A hardcoded policy expression selects one fixed policy by its
                                // Unid.
                                devActionParams.ExtPolicyTriggerDevActionParams = new PolicyTriggerDevActionParams
                                {
                                    PolicyExpression = new PolicyExpression
                                    {
                                        Type = PolicyExpressionType.HardcodedPolicyExpression,
                                        PolicyUnid = triggerId
                                    },
                                };

                                devAction.DevActionParams = devActionParams;
                            }
                            break;

                        case MacroActionType.Comment:
                            //comment
                            //do nothing on the panel side
                            break;

                        // These step types build no action, so they add nothing to the policy and
                        // consume no sequence number.
                        case MacroActionType.PartitionBypass:
                            break;

                        case MacroActionType.UpdateAccessLevel:
                            break;

                        case MacroActionType.Stop:
                            break;

                        case MacroActionType.Start:
                            break;

                        case MacroActionType.UpdateDeviceLabel:
                            break;

                        case MacroActionType.SendEvent:
                            break;

                        case MacroActionType.SendApiMessage:
                            break;

                        case MacroActionType.SendPdf:
                            break;

                        case MacroActionType.Remote:
                            break;
                    }

                    // Steps that produced an action are appended in order, and seq advances past
                    // them.
                    if (pAction != null)
                    {
                        policy.Actions.Add(pAction);
                        seq++;
                    }
                }

                // A macro is added even when none of its steps produced an action, leaving just
                // the explicit trigger and the event action.
                policies.Add(policy);

            }

            // All macro policies travel in one change under WriteTables, queued after the
            // deletions; an empty macros list still queues an empty change.
            DbChange changes = new DbChange();
            changes.Policy.AddRange(policies);
            QueueDbChange(changes, UCommandType.WriteTables);
        }

        /// <summary>
        /// Builds one policy per usable trigger and ends by queuing a single WriteTriggers change
        /// that holds the unflushed deletions and every built policy. Delete commands are
        /// collected, flushed early in batches of 400, and never built into policies.
        /// </summary>
        protected virtual void DownloadTriggers(List<Trigger> triggers)
        {
            List<Policy> zTriggers = new List<Policy>();

            // Deletion ids are the raw TriggerId, matching the Unid given to built trigger
            // policies, whereas macro policy ids pass through CreateMacroId.
            List<int> triggersToDelete = new List<int>();
            foreach (var t in triggers)
            {
                // if this is a trigger that is an existing macro, then it is to be deleted
                if (t.TrigCmd == TriggerCommand.Delete)
                {
                    triggersToDelete.Add(t.TriggerId);

                    // At 400 ids the batch is queued with the default command and the list
                    // cleared, so 850 deletes give two early batches of 400 and leave 50 for the
                    // final change.
                    if (triggersToDelete.Count == 400)
                    {
                        DbChange deletions = new DbChange();
                        deletions.PolicyDelete.AddRange(triggersToDelete);
                        QueueDbChange(deletions);
                        triggersToDelete.Clear();
                    }

                    continue;
                }

                // skip sending incomplete policies
                if (t.ProcedureId == 0 || t.TriggerId >= 900)
                {
                    // Deletes are handled before this check, so a trigger id of 900 or more can
                    // still be deleted even though it is never built; such triggers, and those
                    // with ProcedureId 0, are dropped without a log entry.
                    continue;
                }

                Policy pTrigger = new Policy();
                pTrigger.InitRequired();

                // The policy Unid is the raw TriggerId, the same value a later delete for this
                // trigger sends.
                pTrigger.Unid = t.TriggerId;
                pTrigger.Name = "Trigger " + t.TriggerId;
                pTrigger.Enabled = true;

                //add the schedule of when this trigger is enabled
                int id = 0;

                // id numbers the conditions: the schedule condition takes 0, and id then holds 1
                // for the source condition below, which does not increment it.
                PolicyCondition schedTrigger = new PolicyCondition
                {
                    Type = PolicyConditionType.SchedPolicyCondition,
                    Num = id++
                };
                schedTrigger.InitRequired();

                // Every built trigger is restricted by its ScheduleId schedule, so this condition
                // is always present and the completeness check at the end needs more than one
                // condition.
                schedTrigger.ExtSchedPolicyCondition.SchedRestriction = new SchedRestriction { SchedUnid = t.ScheduleId };
                schedTrigger.ExtSchedPolicyCondition.SchedRestriction.InitRequired();

                pTrigger.Conditions.Add(schedTrigger);

                // Each handled source adds at most one condition numbered 1. A source missing from
                // the switch adds none, and BadCard, ValidCard and PartitionArm are handed to
                // ProcessAcrTrigger along with the policy.
                switch (t.TrigSource)
                {
                    case TriggerSource.Controller:
                        {
                            PolicyCondition pc = new PolicyCondition
                            {
                                Type = PolicyConditionType.DevAspectStatePolicyCondition,
                                Num = id
                            };

                            pc.InitRequired();

                            DevAspectStatePolicyCondition extDevAspect = pc.ExtDevAspectStatePolicyCondition;
                            ActivityStateRestriction asr;
                            // The assignment inside the expression keeps a local handle to the
                            // restriction just stored on the condition, so it can be filled in
                            // below.
                            extDevAspect.ActivityStateRestriction = asr = new ActivityStateRestriction();

                            MaskingStateRestriction msr;
                            extDevAspect.MaskingStateRestriction = msr = new MaskingStateRestriction();

                            //this describes which part of the device state the condition reflects
                            extDevAspect.DevAspect = DevAspect.ActualDevActivityState;

                            asr.InitRequired();

                            // CodeMap 8 asks for the active state and 16 for the inactive state;
                            // any other value leaves the state list empty.
                            switch (t.CodeMap)
                            {
                                case 8: //active
                                    asr.ActivityStates.Add(ActivityState.ActiveState);
                                    break;

                                case 16: //inactive
                                    asr.ActivityStates.Add(ActivityState.InactiveState);
                                    break;
                            }

                            // SourceId 0 watches the variable-type TAMPER_UNID address and 1 the
                            // POWER_UNID one; any other SourceId sets no device expression.
                            switch (t.SourceId)
                            {
                                case 0: //tamper switch
                                    extDevAspect.DevExpression = NewDevExpression(GetZ9Id(new Z9AddressUnid
                                    {
                                        DeviceType = DevType.VarDevType,
                                        DeviceID = TAMPER_UNID
                                    }));
                                    break;

                                case 1: //power
                                    extDevAspect.DevExpression = NewDevExpression(GetZ9Id(new Z9AddressUnid
                                    {
                                        DeviceType = DevType.VarDevType,
                                        DeviceID = POWER_UNID
                                    }));
                                    break;
                            }

                            // Every device-state condition in this method ends with the same
                            // masking restriction: UnmaskedState with Invert set to true.
                            msr.InitRequired();
                            msr.Invert = true;

                            msr.MaskingStates.Add(MaskingState.UnmaskedState);

                            pTrigger.Conditions.Add(pc);
                        }
                        break;

                    case TriggerSource.ExpansionBoard:
                        {
                            PolicyCondition pc = new PolicyCondition
                            {
                                Type = PolicyConditionType.DevAspectStatePolicyCondition,
                                Num = id
                            };
                            pc.InitRequired();

                            DevAspectStatePolicyCondition extDevAspect = pc.ExtDevAspectStatePolicyCondition;

                            extDevAspect.ActivityStateRestriction = new ActivityStateRestriction();

                            MaskingStateRestriction msr;
                            extDevAspect.MaskingStateRestriction = msr = new MaskingStateRestriction();

                            //this describes which part of the device state the condition reflects
                            extDevAspect.DevAspect = DevAspect.ActualDevActivityState;

                            extDevAspect.ActivityStateRestriction.InitRequired();

                            // Here CodeMap 8 selects InactiveState and any other value
                            // ActiveState, so the list is never empty; the device is the
                            // sensor-type TAMPER_UNID address rather than the variable type used
                            // by the Controller source.
                            if (t.CodeMap == 8)
                            {
                                extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.InactiveState);
                            }
                            else
                            {
                                extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.ActiveState);
                            }

                            extDevAspect.DevExpression = NewDevExpression(GetZ9Id(new Z9AddressUnid
                            {
                                DeviceType = DevType.SngDevType,
                                DeviceID = TAMPER_UNID
                            }));
                            msr.InitRequired();
                            msr.Invert = true;
                            msr.MaskingStates.Add(MaskingState.UnmaskedState);

                            pTrigger.Conditions.Add(pc);
                        }
                        break;

                    case TriggerSource.PowerSupply:
                        {
                            PolicyCondition pc = new PolicyCondition
                            {
                                Type = PolicyConditionType.DevAspectStatePolicyCondition,
                                Num = id
                            };
                            pc.InitRequired();

                            DevAspectStatePolicyCondition extDevAspect = pc.ExtDevAspectStatePolicyCondition;

                            extDevAspect.ActivityStateRestriction = new ActivityStateRestriction();

                            MaskingStateRestriction msr;
                            extDevAspect.MaskingStateRestriction = msr = new MaskingStateRestriction();

                            //this describes which part of the device state the condition reflects
                            extDevAspect.DevAspect = DevAspect.ActualDevActivityState;

                            extDevAspect.ActivityStateRestriction.InitRequired();

                            // Same state mapping as ExpansionBoard, applied to the sensor-type
                            // POWER_UNID address.
                            if (t.CodeMap == 8)
                            {
                                extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.InactiveState);
                            }
                            else
                            {
                                extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.ActiveState);
                            }

                            extDevAspect.DevExpression = NewDevExpression(GetZ9Id(new Z9AddressUnid
                            {
                                DeviceType = DevType.SngDevType,
                                DeviceID = POWER_UNID
                            }));

                            msr.InitRequired();
                            msr.Invert = true;

                            msr.MaskingStates.Add(MaskingState.UnmaskedState);

                            pTrigger.Conditions.Add(pc);
                        }
                        break;

                    case TriggerSource.Supervisory:
                        {
                            PolicyCondition pc = new PolicyCondition
                            {
                                Type = PolicyConditionType.DevAspectStatePolicyCondition,
                                Num = id
                            };
                            pc.InitRequired();

                            pc.Num = id;

                            DevAspectStatePolicyCondition extDevAspect = pc.ExtDevAspectStatePolicyCondition;

                            extDevAspect.ActivityStateRestriction = new ActivityStateRestriction();

                            MaskingStateRestriction msr;
                            extDevAspect.MaskingStateRestriction = msr = new MaskingStateRestriction();

                            //this describes which part of the device state the condition reflects
                            extDevAspect.DevAspect = DevAspect.ActualDevActivityState;

                            extDevAspect.ActivityStateRestriction.InitRequired();

                            // Besides 8 and 16, CodeMap 32 selects the supervisory fault state;
                            // other values leave the list empty.
                            switch (t.CodeMap)
                            {
                                case 8:
                                    extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.ActiveState);
                                    break;

                                case 16:
                                    extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.InactiveState);
                                    break;

                                case 32:
                                    extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.SupervisoryFaultState);
                                    break;

                                default:
                                    break;
                            }

                            // SourceId is one-based with 16 points per board, so 1 gives board 0
                            // point 0 and 18 gives board 1 point 1. Integer division truncates
                            // toward zero, so SourceId must be at least 1 to give a non-negative
                            // point.
                            int b = (t.SourceId - 1) / 16;
                            int p = (t.SourceId - 1) % 16;

                            extDevAspect.DevExpression = NewDevExpression(GetZ9Id(new Z9AddressUnid
                            {
                                DeviceType = DevType.SngDevType,
                                SubControllerID = b,
                                DeviceID = p
                            }));

                            msr.InitRequired();
                            msr.Invert = true;

                            msr.MaskingStates.Add(MaskingState.UnmaskedState);
                            pTrigger.Conditions.Add(pc);
                        }
                        break;

                    case TriggerSource.Door:
                        {
                            // An anonymous object holds the door id so that it can be replaced
                            // below by another of the same shape.
                            var doorEntry = new
                            {
                                doorId = GetZ9Id(new Z9AddressUnid
                                {
                                    DeviceType = DevType.DoorDevType,
                                    DeviceID = t.SourceId
                                })
                            };

                            // Finds the first configuration entry with a positive
                            // LogicalParentUnid whose Unid equals the door id; entries without a
                            // parent never match.
                            var dev = this.CurrentConfiguration.FirstOrDefault(l =>
                            {
                                if (l.LogicalParentUnid > 0)
                                {
                                    return l.Unid == doorEntry.doorId;
                                }
                                else
                                {
                                    return false;
                                }
                            });

                            // When that entry is a door-use device, the condition watches its
                            // logical parent instead; an entry with parent 500 is watched as 500.
                            // Otherwise the GetZ9Id address is used as is.
                            if (dev != null && dev.DevUse == DevUse.DOOR)
                            {
                                doorEntry = new
                                {
                                    doorId = dev.LogicalParentUnid
                                };
                            }

                            PolicyCondition condition = new PolicyCondition
                            {
                                Type = PolicyConditionType.DevAspectStatePolicyCondition,
                                Num = id
                            };
                            condition.InitRequired();

                            DevAspectStatePolicyCondition extDevAspect = condition.ExtDevAspectStatePolicyCondition;

                            extDevAspect.ActivityStateRestriction = new ActivityStateRestriction();

                            MaskingStateRestriction msr;
                            extDevAspect.MaskingStateRestriction = msr = new MaskingStateRestriction();

                            extDevAspect.DevExpression = NewDevExpression(doorEntry.doorId);

                            //describes what aspect of the device is being evaluated
                            switch (t.CodeMap) //aspect
                            {
                                // For CodeMap 8 and 16, Args[0] picks the case, so Args needs at
                                // least one element for those codes. Each handled pair sets both
                                // the aspect and one activity state, while any other CodeMap or
                                // Args value sets neither.
                                case 8: //state
                                    switch (t.Args[0])
                                    {
                                        case 2: //forced
                                            extDevAspect.DevAspect = DevAspect.ShuntState;
                                            extDevAspect.ActivityStateRestriction.InitRequired();
                                            extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.ActiveState);
                                            break;

                                        case 3: //held
                                            extDevAspect.DevAspect = DevAspect.ForceArmState;
                                            extDevAspect.ActivityStateRestriction.InitRequired();
                                            extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.ActiveState);
                                            break;

                                        case 4: //tamper
                                            extDevAspect.DevAspect = DevAspect.MaintModeState;
                                            extDevAspect.ActivityStateRestriction.InitRequired();
                                            extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.ActiveState);
                                            break;

                                        case 5: //open
                                            // Open and closed share DoorOpenState and differ only
                                            // in asking for the active or the inactive state.
                                            extDevAspect.DevAspect = DevAspect.DoorOpenState;
                                            extDevAspect.ActivityStateRestriction.InitRequired();
                                            extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.ActiveState);
                                            break;

                                        case 6: //closed
                                            extDevAspect.DevAspect = DevAspect.DoorOpenState;
                                            extDevAspect.ActivityStateRestriction.InitRequired();
                                            extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.InactiveState);
                                            break;

                                        default:
                                            break;
                                    }

                                    break;

                                case 16: //mode
                                    switch (t.Args[0])
                                    {
                                        case 1: //secure
                                            extDevAspect.DevAspect = DevAspect.ShuntState;
                                            extDevAspect.ActivityStateRestriction.InitRequired();
                                            extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.InactiveState);
                                            break;

                                        case 4: //unlocked
                                            extDevAspect.DevAspect = DevAspect.ForceArmState;
                                            extDevAspect.ActivityStateRestriction.InitRequired();
                                            extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.InactiveState);
                                            break;

                                        default:
                                            break;
                                    }

                                    break;

                                default:
                                    break;
                            }

                            msr.InitRequired();

                            msr.Invert = true;
                            msr.MaskingStates.Add(MaskingState.UnmaskedState);

                            pTrigger.Conditions.Add(condition);
                        }
                        break;

                    case TriggerSource.BadCard:
                    case TriggerSource.ValidCard:
                        ProcessAcrTrigger(t, pTrigger);
                        break;

                    case TriggerSource.PartitionArm:
                        ProcessAcrTrigger(t, pTrigger);
                        break;

                    case TriggerSource.TimeZone:
                        {
                            // Adds a second schedule condition, on schedule SourceId, alongside
                            // the ScheduleId one; it is inverted when CodeMap is 2.
                            PolicyCondition pc = new PolicyCondition
                            {
                                Type = PolicyConditionType.SchedPolicyCondition,
                                Num = id
                            };
                            pc.InitRequired();

                            pc.Num = id;

                            SchedRestriction schedRestriction;
                            pc.ExtSchedPolicyCondition.SchedRestriction = schedRestriction = new SchedRestriction();

                            schedRestriction.InitRequired();
                            schedRestriction.SchedUnid = t.SourceId;
                            schedRestriction.Invert = t.CodeMap == 2;

                            pTrigger.Conditions.Add(pc);
                        }
                        break;

                    case TriggerSource.Sensor:
                        {
                            PolicyCondition pc = new PolicyCondition
                            {
                                Type = PolicyConditionType.DevAspectStatePolicyCondition,
                                Num = id
                            };
                            pc.InitRequired();

                            pc.Num = id;
                            DevAspectStatePolicyCondition extDevAspect = pc.ExtDevAspectStatePolicyCondition;

                            extDevAspect.ActivityStateRestriction = new ActivityStateRestriction();

                            MaskingStateRestriction msr;
                            extDevAspect.MaskingStateRestriction = msr = new MaskingStateRestriction();

                            //this describes which part of the device state the condition reflects
                            extDevAspect.DevAspect = DevAspect.ActualDevActivityState;

                            extDevAspect.ActivityStateRestriction.InitRequired();

                            switch (t.CodeMap)
                            {
                                case 8:
                                    extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.ActiveState);
                                    break;

                                case 16:
                                    extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.InactiveState);
                                    break;

                                case 32:
                                    extDevAspect.ActivityStateRestriction.ActivityStates.Add(ActivityState.SupervisoryFaultState);
                                    break;

                                default:
                                    break;
                            }

                            // The split is the same as for Supervisory. SourceId 16 gives board 0,
                            // point 15.
                            int b = (t.SourceId - 1) / 16;
                            int p = (t.SourceId - 1) % 16;

                            // With the same split, SourceId 33 gives board 2, point 0.
                            extDevAspect.DevExpression = NewDevExpression(GetZ9Id(new Z9AddressUnid { DeviceType = DevType.SngDevType, SubControllerID = b, DeviceID = p }));

                            msr.InitRequired();
                            msr.Invert = true;
                            msr.MaskingStates.Add(MaskingState.UnmaskedState);

                            pTrigger.Conditions.Add(pc);
                        }
                        break;
                }

                // create conditions for checking policy variables
                foreach (var tVarId in t.TVars)
                {
                    // id is incremented before each entry, including zero entries that add
                    // nothing. So TVars {3, -5, 0, 2} give conditions numbered 2, 3 and 5, testing
                    // TVAR_3 = 1, TVAR_5 = 0 and TVAR_2 = 1.
                    id++; // pce.Num
                    if (tVarId != 0)
                    {
                        var varId = Math.Abs(tVarId);
                        // The sign carries the expected value: a positive entry requires the
                        // variable to equal 1 and a negative one requires 0, on the same TVAR_
                        // names that SetVariable macro steps write.
                        var varValue = tVarId >= 0 ? 1 : 0;

                        PolicyCondition pcp = CommonPolicies.CreatePolicyVariableEqualsPolicyCondition(id,
                            $"TVAR_{varId}", varValue);

                        pTrigger.Conditions.Add(pcp);
                    }
                }

                // Every built trigger logs a triggered event as action 0 before running its macro.
                PolicyAction pat = new PolicyAction
                {
                    Type = PolicyActionType.EvtAction,
                    Num = 0
                };
                pat.InitRequired();

                pat.ExtEvtPolicyAction.EvtCode = EvtCode.EtceventTriggered;
                pat.ExtEvtPolicyAction.ExternalEvtCodeId = "TC001";

                pTrigger.Actions.Add(pat);

                // The macro policy id comes from CreateMacroId, the mapping DownloadMacros uses
                // for Unids, and it is run through the variable device with DeviceID 1 as action
                // 1.
                int mId = CreateMacroId(t.ProcedureId);
                PolicyAction runMacro = CommonPolicies.CreatePolicyTriggerDevActionPolicyAction(1, GetZ9Id(new Z9AddressUnid { DeviceType = DevType.VarDevType, DeviceID = 1 }), mId);
                pTrigger.Actions.Add(runMacro);

                // the trigger must have at least one condition and at least one action to be considered complete
                if (pTrigger.Conditions.Count > 1 || pTrigger.StartTriggers.Count > 0)
                {
                    zTriggers.Add(pTrigger);
                }
            }

            // The remaining deletions and all built policies travel together under WriteTriggers;
            // with no triggers, an empty change is still queued.
            DbChange changes = new DbChange();
            changes.PolicyDelete.AddRange(triggersToDelete);
            changes.Policy.AddRange(zTriggers);
            QueueDbChange(changes, UCommandType.WriteTriggers);
        }

        #endregion Public Methods
    }
}
