// Plain stand-in for the Windows Firewall COM interop NetFwTypeLib (no firewall here): HNetCfg.FwPolicy2 and
// HNetCfg.FWRule are classes found by their ProgId; the rules live in one process-wide list in memory.
// Only the members that 008_IS2000Library (LibFunctions.PacIoAndFirewall.vb, LibFunctions.FirewallRulesAndTypes.vb) calls.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace NetFwTypeLib
{
    public enum NET_FW_IP_PROTOCOL_ { NET_FW_IP_PROTOCOL_TCP = 6, NET_FW_IP_PROTOCOL_UDP = 17, NET_FW_IP_PROTOCOL_ANY = 256 }
    public enum NET_FW_ACTION_ { NET_FW_ACTION_BLOCK = 0, NET_FW_ACTION_ALLOW = 1 }
    public enum NET_FW_RULE_DIRECTION_ { NET_FW_RULE_DIR_IN = 1, NET_FW_RULE_DIR_OUT = 2 }

    public interface INetFwRule
    {
        string Name { get; set; }
        string ApplicationName { get; set; }
        int Protocol { get; set; }
        string LocalPorts { get; set; }
        NET_FW_RULE_DIRECTION_ Direction { get; set; }
        string InterfaceTypes { get; set; }
        bool Enabled { get; set; }
        NET_FW_ACTION_ Action { get; set; }
    }

    public interface INetFwRules : IEnumerable
    {
        void Add(INetFwRule rule);
        void Remove(string name);
    }

    public interface INetFwPolicy2
    {
        INetFwRules Rules { get; }
    }

    [ProgId("HNetCfg.FWRule")]
    public class NetFwRule : INetFwRule
    {
        public string Name { get; set; }
        public string ApplicationName { get; set; }
        public int Protocol { get; set; } = (int)NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_ANY;
        public string LocalPorts { get; set; } = "*";
        public NET_FW_RULE_DIRECTION_ Direction { get; set; } = NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_IN;
        public string InterfaceTypes { get; set; } = "All";
        public bool Enabled { get; set; }
        public NET_FW_ACTION_ Action { get; set; } = NET_FW_ACTION_.NET_FW_ACTION_ALLOW;
    }

    [ProgId("HNetCfg.FwPolicy2")]
    public class NetFwPolicy2 : INetFwPolicy2
    {
        public INetFwRules Rules => RuleList.All;
    }

    class RuleList : INetFwRules
    {
        /// <summary>
        /// Every NetFwPolicy2 shares this one list, and the rules vanish when the process ends,
        /// where Windows keeps them in its firewall policy store.
        /// </summary>
        internal static readonly RuleList All = new RuleList();
        readonly List<INetFwRule> rules = new List<INetFwRule>();

        public void Add(INetFwRule rule) { lock (rules) rules.Add(rule); }

        // Removes one rule of that name (names compare without regard to case).
        public void Remove(string name)
        {
            lock (rules)
            {
                int i = rules.FindIndex(r => string.Equals(r.Name, name, System.StringComparison.OrdinalIgnoreCase));
                if (i >= 0) rules.RemoveAt(i);
            }
        }

        public IEnumerator GetEnumerator() { lock (rules) return rules.ToArray().GetEnumerator(); }
    }
}
