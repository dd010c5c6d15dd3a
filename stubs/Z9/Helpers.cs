// Stand-in for the helper classes of the controller vendor's "Z9" protocol library (namespace Z9.Protobuf):
// the factories and conversions that 035_DalleMex/src/Z9SDK calls, written from those calls.
using System;
using System.Linq;
using System.Numerics;
using Google.Protobuf;
using Z9.Spcore.Proto;

namespace Z9.Protobuf
{
    public static class SpCoreProtoUtil
    {
        private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        // With withInit, the message's unset message fields (outside oneofs) are created empty, so callers can fill their members.
        public static T InitRequired<T>(this T message, bool withInit = true) where T : IMessage
        {
            if (withInit)
                foreach (var f in message.Descriptor.Fields.InFieldNumberOrder())
                    if (!f.IsRepeated && f.FieldType == Google.Protobuf.Reflection.FieldType.Message && f.ContainingOneof == null && f.Accessor.GetValue(message) == null)
                        f.Accessor.SetValue(message, f.MessageType.Parser.ParseFrom(ByteString.Empty));
            return message;
        }

        public static DateTimeData ToDateTimeData(DateTime value)
        {
            var utc = value.Kind == DateTimeKind.Local ? value.ToUniversalTime() : value;
            return new DateTimeData { Millis = (long)(utc - Epoch).TotalMilliseconds };
        }

        public static DateTime ToDateTime(this DateTimeData value) { return Epoch.AddMilliseconds(value.Millis); }

        public static BigIntegerData ToBigIntegerData(BigInteger value) { return new BigIntegerData { Value = ByteString.CopyFrom(value.ToByteArray()) }; }

        public static BigInteger ToBigInteger(this BigIntegerData value) { return value == null || value.Value.IsEmpty ? BigInteger.Zero : new BigInteger(value.Value.ToByteArray()); }

        // Room left in one message body for the chunk's bytes after the request's other fields.
        public static int OptimalPushFileChunkSize(int maxBodyLength) { return Math.Max(1024, (maxBodyLength > 0 ? maxBodyLength : 65536) - 512); }

        // Panels dial in to the manager's listener.
        public static bool DefaultDevInitiatesConnection(DevMod devMod) { return true; }
    }

    public static class DevAddrAuto
    {
        public static string DevAddrToAddress(DevAddr addr) { return addr.ToString(); }
    }

    public static class Logging
    {
        public static string EvtToString(Evt evt) { return evt == null ? "null" : evt.ToString(); }
    }

    public sealed class InMemoryUnidGenerator
    {
        private int keyMap;
        public int NextUnid_KeyMap() { return ++keyMap; }
    }

    public static class ApolloSupervisions
    {
        public static Supervision STANDARD_1K_2K() { return new Supervision { Name = "STANDARD_1K_2K", LowOhms = 1000, HighOhms = 2000 }; }
        public static Supervision STANDARD_3K_4_5K() { return new Supervision { Name = "STANDARD_3K_4_5K", LowOhms = 3000, HighOhms = 4500 }; }
        public static Supervision STANDARD_300_10K() { return new Supervision { Name = "STANDARD_300_10K", LowOhms = 300, HighOhms = 10000 }; }
    }

    public static class CommonKeyMaps
    {
        public static KeyMap AUTO() { return new KeyMap { Name = "AUTO" }; }
    }

    public static class CommonAppPrivs
    {
        public static Priv ADMIN() { return new Priv { Name = "ADMIN", Enabled = true }; }
    }

    public static class CommonCredTemplates
    {
        public static CredTemplate APP_USER_PASS() { return new CredTemplate { Name = "APP_USER_PASS", PinOnly = true }; }
        public static CredTemplate CARD_PIN() { return new CredTemplate { Name = "CARD_PIN" }; }
    }

    public static class CommonCreds
    {
        public static Cred ADMIN(int credTemplateUnid, int privUnid, string password)
        {
            var cred = new Cred { Enabled = true, CredTemplateUnid = credTemplateUnid, CardPin = new CardPin { Pin = password } };
            cred.PrivBindings.Add(new CredPrivBinding { PrivUnid = privUnid });
            return cred;
        }
    }

    public static class CommonDoorModes
    {
        private static DoorMode Mode(string name, DoorModeType type) { return new DoorMode { Name = name, DoorModeType = type }; }
        public static DoorMode CARD_ONLY() { return Mode("CARD_ONLY", DoorModeType.CardOnly); }
        public static DoorMode CARD_AND_CONFIRMING_PIN() { return Mode("CARD_AND_CONFIRMING_PIN", DoorModeType.CardAndPin); }
        public static DoorMode UNIQUE_PIN_ONLY() { return Mode("UNIQUE_PIN_ONLY", DoorModeType.CardOrPin); }
        public static DoorMode CARD_ONLY_OR_UNIQUE_PIN() { return Mode("CARD_ONLY_OR_UNIQUE_PIN", DoorModeType.CardOrPin); }
        public static DoorMode FACILITY_CODE_ONLY() { return Mode("FACILITY_CODE_ONLY", DoorModeType.FacilityCodeOnly); }
        public static DoorMode STATIC_STATE_LOCKED() { return Mode("STATIC_STATE_LOCKED", DoorModeType.Locked); }
        public static DoorMode STATIC_STATE_LOCKED_NO_REX() { return Mode("STATIC_STATE_LOCKED_NO_REX", DoorModeType.LockedNoAccess); }
        public static DoorMode STATIC_STATE_UNLOCKED() { return Mode("STATIC_STATE_UNLOCKED", DoorModeType.Unlocked); }

        public static DoorModeType? DoorModeToDoorModeType(DoorMode mode)
        {
            return mode == null || mode.DoorModeType == DoorModeType.Unknown ? (DoorModeType?)null : mode.DoorModeType;
        }
    }

    public static class CommonDataFormats
    {
        public static BinaryElement NewFieldBinaryElement(int offset, int bits, DataFormatField field, long facilityCode = 0)
        {
            return new BinaryElement { Offset = offset, Bits = bits, Field = field, FacilityCode = facilityCode };
        }

        public static DataFormat NewBinaryFormat(string name, int minBits, int maxBits, params BinaryElement[] elements)
        {
            var df = new DataFormat { Name = name, MinBits = minBits, MaxBits = maxBits };
            df.Elements.AddRange(elements);
            return df;
        }
    }

    public static class CommonDataLayouts
    {
        public static DataLayout ForDataFormat(DataFormat format) { return new DataLayout { Unid = format.Unid, Name = format.Name, DataFormatUnid = format.Unid }; }
    }

    public static class CommonPolicies
    {
        public static PolicyTrigger CreateExplicitPolicyTrigger() { return new PolicyTrigger { Type = PolicyTriggerType.Explicit }; }

        public static PolicyAction CreateEvtPolicyAction(int num, string externalEvtCodeId, string name)
        {
            return new PolicyAction { Num = num, Type = PolicyActionType.EvtAction, ExtEvtPolicyAction = new EvtPolicyAction { ExternalEvtCodeId = externalEvtCodeId, Name = name } };
        }

        public static PolicyAction CreateDelayPolicyAction(int num, long delayMillis) { return new PolicyAction { Num = num, Type = PolicyActionType.Delay, DelayMillis = delayMillis }; }

        private static PolicyAction DevAction(int num, int devUnid, DevActionType type, DevActionParams p)
        {
            return new PolicyAction { Num = num, Type = PolicyActionType.ExtDevAction, ExtDevActionPolicyAction = new DevActionPolicyAction { DevExpression = new DevExpression { Type = DevExpressionType.SpecificDev, DevUnid = devUnid }, DevActionType = type, DevActionParams = p } };
        }

        public static PolicyAction CreateDoorModeDevActionPolicyAction(int num, int doorUnid, DoorMode mode)
        {
            return DevAction(num, doorUnid, DevActionType.DOOR_CHANGE_RM_CR, new DevActionParams { Type = DevActionParamsType.EXT_DOOR_MODE, ExtDoorModeDevActionParams = new DoorModeDevActionParams { DoorMode = mode } });
        }

        public static PolicyAction CreateSetPolicyVariableDevActionPolicyAction(int num, int devUnid, string variable, double value)
        {
            return DevAction(num, devUnid, DevActionType.SET_POLICY_VARIABLE, new DevActionParams { Type = DevActionParamsType.EXT_SET_POLICY_VARIABLE, ExtSetPolicyVariableDevActionParams = new SetPolicyVariableDevActionParams { Variable = variable, Value = value } });
        }

        public static PolicyAction CreatePolicyTriggerDevActionPolicyAction(int num, int devUnid, int policyUnid)
        {
            return DevAction(num, devUnid, DevActionType.ACT_POLICY_TRIGGER, new DevActionParams { Type = DevActionParamsType.EXT_POLICY_TRIGGER, ExtPolicyTriggerDevActionParams = new PolicyTriggerDevActionParams { PolicyExpression = new PolicyExpression { Type = PolicyExpressionType.POLICY_REF, PolicyUnid = policyUnid } } });
        }

        public static PolicyCondition CreatePolicyVariableEqualsPolicyCondition(int num, string variable, int value)
        {
            return new PolicyCondition { Num = num, Type = PolicyConditionType.PolicyVariableEquals, ExtPolicyVariablePolicyCondition = new PolicyVariablePolicyCondition { Variable = variable, Value = value } };
        }
    }
}
