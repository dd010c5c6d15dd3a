/*
 * Keeps a registry of access points, each served by its own background thread over TCP, and also
 * collects lines for a handheld file. Items, Fields and Value use reflection to turn commands into
 * text. Send hands that text to the WAP with the matching id, which queues it and writes it once
 * its socket is connected. Lines that come back are turned into messages by Parse and passed to
 * EventAvailable subscribers through Raise. The waps map, each WAP's queue and the PDA line buffer
 * each have their own lock, and the buffer keeps growing until ClearPDAConfigCache empties it.
 */
using IS2000Common;
using IS2000Common.Enums;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;

namespace OnityInterface
{
    /// <summary>
    /// The wireless access points (WAPs) of the site, each reached over TCP at the address and port of its controller row.
    /// Every operation goes out as one text line "VERB [lock] name=value ..." (list items as further lines, values
    /// URL-escaped, lists joined with '+'); every line the WAP sends back ("CONFIG ...", "LOCK &lt;lock&gt; ...",
    /// "AUDIT &lt;lock&gt; ...", "INFO &lt;lock&gt; ...") is raised as an ISMessage whose results hold "type" and the
    /// line's name=value pairs; a WAP that connects or drops raises "ONLINE" / "OFFLINE".
    /// </summary>
    public class WAPManager
    {
        public delegate void ISEventHandler(object sender, ISMessageArgs e);
        /// <summary>
        /// Raised on each WAP's reader thread, not on the caller's thread, so handlers must not
        /// assume any particular thread.
        /// </summary>
        public event ISEventHandler EventAvailable;

        static readonly WAPManager _instance = new WAPManager();
        public static WAPManager Instance { get { return _instance; } }

        /// <summary>
        /// Keyed by wapID and locked on every lookup and change, since WAP threads and callers
        /// reach it at the same time.
        /// </summary>
        readonly Dictionary<uint, WAP> waps = new Dictionary<uint, WAP>();
        readonly List<string> pdaConfig = new List<string>();

        public void AddWAP(string ip, int port, uint wapID)
        {
            // Any WAP already under this id is stopped first, so re-adding an id never leaves two
            // connections running.
            RemoveWAP(wapID);
            var w = new WAP(this, wapID, ip, port);
            // The WAP is registered before Start so that commands sent while it is still
            // connecting are queued, not logged as unknown.
            lock (waps) waps[wapID] = w;
            w.Start();
        }

        public void RemoveWAP(uint wapID)
        {
            WAP w;
            // Only the map change happens under the lock, and Stop runs after it; an unknown id is
            // ignored.
            lock (waps) { if (!waps.TryGetValue(wapID, out w)) return; waps.Remove(wapID); }
            w.Stop();
        }

        /// <summary>
        /// The keys are copied first because RemoveWAP deletes entries, and a live key collection
        /// cannot be enumerated while it changes.
        /// </summary>
        public void Stop() { foreach (var id in waps.Keys.ToList()) RemoveWAP(id); }

        public void GetWAPConfig(uint wapID) { Send(wapID, "GETCONFIG"); }
        public void RebootWAP(uint wapID) { Send(wapID, "REBOOT"); }
        /// <summary>
        /// Sends local time as "yyyy-MM-ddTHH:mm:ss" in the invariant culture, with no zone offset.
        /// </summary>
        public void SetWAPTime(uint wapID) { Send(wapID, "TIME " + Value(DateTime.Now)); }
        public void GetConnectedLockStatus(uint wapID) { Send(wapID, "LOCKSTATUS"); }
        public void GetCompleteAuditTrail(uint wapID, uint lockID) { Send(wapID, "AUDIT " + lockID); }
        public void ReadLockInfo(uint wapID, uint lockID) { Send(wapID, "LOCKINFO " + lockID); }
        public void OpenLock(uint wapID, uint lockID) { Send(wapID, "OPEN " + lockID); }
        public void ChangeLockMode(uint wapID, uint lockID, LockMode mode) { Send(wapID, "MODE " + lockID + " mode=" + mode); }

        public void WriteWAPConfig(uint wapID, WAPConfig config)
        {
            // Fields leaves out dictionary-valued members, so the locks are written here as
            // key:value pairs joined with '+'; entries 3→A and 4→B give "locks=3:A+4:B".
            Send(wapID, "WAPCONFIG " + Fields(config) + " locks=" + string.Join("+", config.locks.Select(l => l.Key + ":" + l.Value)));
        }

        public void UpdateDoorSettings(uint wapID, uint lockID, LockSettings settings) { Send(wapID, Items("SETTINGS", lockID, settings)); }

        public void AddOrModifyUser(uint wapID, uint lockID, byte badgeLength, byte issueCodeLength, OnityDateFormat dateFormat, List<OnityUser> users)
        {
            // The count tells the receiver how many USER lines follow the header. The leading
            // newline in "\nUSER" puts the first user on its own line; with an empty list only
            // that newline is appended, so count=0 is followed by an empty line.
            Send(wapID, "USERS " + lockID + " badgeLength=" + badgeLength + " issueCodeLength=" + issueCodeLength + " dateFormat=" + dateFormat + " count=" + users.Count
                + Items("\nUSER", lockID, users));
        }

        public void DeleteUser(uint wapID, uint lockID, byte badgeLength, List<ulong> badges)
        {
            // Badges go out as one '+'-joined value, so [12, 34] gives "badges=12+34".
            Send(wapID, "DELETEUSERS " + lockID + " badgeLength=" + badgeLength + " badges=" + string.Join("+", badges));
        }

        public void ChangeAutomaticMode(uint wapID, uint lockID, List<OnityAutomaticLockMode> modes)
        {
            Send(wapID, "AUTOMODE " + lockID + " count=" + modes.Count + Items("\nAUTOSTEP", lockID, modes));
        }

        public void UpdateACF(uint wapID, uint lockID, List<ACFFormat> formats) { Send(wapID, Items("ACF", lockID, formats)); }
        public void UpdateSCF(uint wapID, uint lockID, List<SCFFormat> formats) { Send(wapID, Items("SCF", lockID, formats)); }
        public void ModifyTimeSchedule(uint wapID, uint lockID, List<TimeSchedule> schedules, bool replaceAll)
        {
            Send(wapID, "SCHEDULES " + lockID + " replace=" + Value(replaceAll) + " count=" + schedules.Count + Items("\nSCHEDULE", lockID, schedules));
        }
        public void WriteHolidays(uint wapID, uint lockID, List<Holiday> holidays)
        {
            Send(wapID, "HOLIDAYS " + lockID + " count=" + holidays.Count + Items("\nHOLIDAY", lockID, holidays));
        }

        /// <summary>The whole lock in one go: its settings, users, holidays, schedules, mode steps and card formats.</summary>
        public void UpdateLock(uint wapID, uint lockID, byte badgeLength, byte issueCodeLength, OnityDateFormat dateFormat, LockSettings settings,
            List<OnityUser> users, string masterKey, List<Holiday> holidays, List<TimeSchedule> schedules, List<OnityAutomaticLockMode> modes,
            List<ACFFormat> acfs, List<SCFFormat> scfs)
        {
            // SETTINGS has no leading newline, so one is added after the header by hand. The block
            // ends with "END lock" after the last SCF line. A null masterKey gives an empty
            // "master=".
            Send(wapID, "UPDATE " + lockID + " badgeLength=" + badgeLength + " issueCodeLength=" + issueCodeLength + " dateFormat=" + dateFormat
                + " master=" + Value(masterKey) + "\n" + Items("SETTINGS", lockID, settings) + Items("\nUSER", lockID, users)
                + Items("\nHOLIDAY", lockID, holidays) + Items("\nSCHEDULE", lockID, schedules) + Items("\nAUTOSTEP", lockID, modes)
                + Items("\nACF", lockID, acfs) + Items("\nSCF", lockID, scfs) + "\nEND " + lockID);
        }

        // The handheld (PDA) file: the same lines, gathered and written to a text file.
        public void AddOperatorToPDAConfig(List<PDAOperator> operators) { Pda(Items("OPERATOR", null, operators)); }
        /// <summary>
        /// The five values go through Value, so a=true, b=5, c=false, d=0, e=2 gives
        /// "values=1+5+0+0+2".
        /// </summary>
        public void AddApplicationToPDAConfig(uint siteID, bool a, uint b, bool c, uint d, uint e)
        {
            Pda("APPLICATION site=" + siteID + " values=" + string.Join("+", new object[] { a, b, c, d, e }.Select(Value)));
        }
        public void AddHolidaysToPDAConfig(List<Holiday> holidays) { Pda(Items("HOLIDAY", null, holidays)); }
        public void AddSchedulesToPDAConfig(List<TimeSchedule> schedules) { Pda(Items("SCHEDULE", null, schedules)); }
        public void AddLockToPDAConfig(uint lockID, LockSettings settings) { Pda(Items("SETTINGS", lockID, settings)); }
        /// <summary>
        /// The list becomes one '+'-joined value, each event written with its invariant ToString.
        /// </summary>
        public void AddPriorityEventsToPDAConfig(uint lockID, List<EventID> events) { Pda("EVENTS " + lockID + " events=" + Value(events)); }
        public void AddDoorUnlockScheduleToPDAConfig(uint lockID, List<OnityAutomaticLockMode> modes) { Pda(Items("AUTOSTEP", lockID, modes)); }
        public void AddUserToPDAConfig(uint lockID, List<OnityUser> users) { Pda(Items("USER", lockID, users)); }
        public void AddACFToPDAConfig(uint lockID, List<ACFFormat> formats) { Pda(Items("ACF", lockID, formats)); }
        public void AddSCFToPDAConfig(uint lockID, List<SCFFormat> formats) { Pda(Items("SCF", lockID, formats)); }
        /// <summary>
        /// Overwrites the file with one cached line per text line; the cache is kept until
        /// ClearPDAConfigCache runs.
        /// </summary>
        public void WritePDAConfig(string path) { lock (pdaConfig) File.WriteAllLines(path, pdaConfig); }
        public void ClearPDAConfigCache() { lock (pdaConfig) pdaConfig.Clear(); }
        /// <summary>
        /// An empty list makes Items return "", which is skipped here. Otherwise multi-item text is
        /// split so each item becomes its own cached line.
        /// </summary>
        void Pda(string lines) { if (lines != "") lock (pdaConfig) pdaConfig.AddRange(lines.Split('\n')); }

        void Send(uint wapID, string lines)
        {
            WAP w;
            // Only the lookup is locked; the write to the WAP happens outside it, under the WAP's
            // own queue lock.
            lock (waps) waps.TryGetValue(wapID, out w);
            if (w == null)
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, "WAP " + wapID + " is not added: " + lines);
            else
                w.Send(lines);
        }

        /// <summary>One line per item: "verb lock fields" (no lock for null), lines joined with newlines.</summary>
        static string Items(string verb, uint? lockID, object item)
        {
            // A single object such as LockSettings is wrapped in a one-element array, so one item
            // and a list give the same line format.
            var list = item as IEnumerable;
            if (list == null) list = new[] { item };
            // A leading newline is put once in front of the whole block and trimmed from each
            // line's verb. Items("\nUSER", 7, [u1, u2]) gives "\nUSER 7 f1\nUSER 7 f2", and a null
            // lock gives "OPERATOR f1".
            var lead = verb.StartsWith("\n") ? "\n" : "";
            return lead + string.Join("\n", list.Cast<object>().Select(o => verb.TrimStart('\n') + (lockID == null ? "" : " " + lockID) + " " + Fields(o)));
        }

        /// <summary>The public fields and properties of o as "name=value" pairs.</summary>
        internal static string Fields(object o)
        {
            var t = o.GetType();
            // Uses the default reflection lookup, so public instance and static members are both
            // included, fields first and then properties.
            var values = t.GetFields().Select(f => new { f.Name, V = f.GetValue(o) })
                .Concat(t.GetProperties().Select(p => new { p.Name, V = p.GetValue(o) }))
                .Where(x => !(x.V is IDictionary));
            // For example, a public field id=3 and a string name "A B" give "id=3 name=A%20B".
            return string.Join(" ", values.Select(x => x.Name + "=" + Value(x.V)));
        }

        static string Value(object v)
        {
            // Null becomes an empty value, as in "name=".
            if (v == null) return "";
            if (v is bool) return (bool)v ? "1" : "0";
            if (v is DateTime) return ((DateTime)v).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
            // Flags run Monday to Sunday, then holiday. An interval valid on weekdays only ends in
            // "-11111000".
            if (v is TimeInterval) { var i = (TimeInterval)v; return i.startTime + "-" + i.endTime + "-" + Days(i.monday, i.tuesday, i.wedensday, i.thursday, i.friday, i.saturday, i.sunday, i.holiday); }
            // Strings are checked before IEnumerable because a string is itself enumerable and
            // would otherwise be split into characters. Escaping also keeps spaces and '+' from
            // breaking the line format.
            if (v is string) return Uri.EscapeDataString((string)v);
            // Nested lists are flattened with the same '+' separator, so their inner grouping is
            // not kept.
            if (v is IEnumerable) return string.Join("+", ((IEnumerable)v).Cast<object>().Select(Value));
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        static string Days(params bool[] d) { return new string(d.Select(b => b ? '1' : '0').ToArray()); }

        /// <summary>Turns a line from a WAP into a message: "TYPE [lock] name=value ...".</summary>
        internal static ISMessage Parse(uint wapID, string line)
        {
            var m = new ISMessage { ControllerID = wapID };
            var parts = line.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            // A blank line yields null, which Raise ignores.
            if (parts.Length == 0) return null;
            m.results["type"] = parts[0].ToUpperInvariant();
            foreach (var p in parts.Skip(1))
            {
                int eq = p.IndexOf('=');
                uint id;
                // A bare unsigned number sets DeviceID and "lock", and a later bare number
                // replaces it. Other bare words, and tokens that start with '=', are dropped.
                // "lock 12 state=a%20b" gives type LOCK, lock "12" and state "a b".
                if (eq < 0 && uint.TryParse(p, out id)) { m.DeviceID = id; m.results["lock"] = p; }
                else if (eq > 0) m.results[p.Substring(0, eq)] = Uri.UnescapeDataString(p.Substring(eq + 1));
            }
            return m;
        }

        internal void Raise(ISMessage m)
        {
            if (m == null) return;
            // A handler that throws is logged and swallowed, so the reader thread of the WAP keeps
            // running.
            try { EventAvailable?.Invoke(this, new ISMessageArgs { message = m }); }
            catch (Exception e) { Logger.Instance.LoggerWriteLine(ISLoggingLevel.CRITICAL, "WAP event handler: " + e.Message); }
        }
    }

    /// <summary>One WAP: a TCP client that keeps reconnecting (5 s) and queues lines while it is down.</summary>
    class WAP
    {
        readonly WAPManager owner;
        readonly uint id;
        readonly string host;
        readonly int port;
        /// <summary>
        /// Holds lines written while the WAP is offline, and is also the lock that orders writes on
        /// the socket.
        /// </summary>
        readonly Queue<string> queue = new Queue<string>();
        TcpClient client;
        /// <summary>
        /// Volatile so the Run loop sees a Stop made on another thread.
        /// </summary>
        volatile bool running;
        Thread thread;

        public WAP(WAPManager owner, uint id, string host, int port) { this.owner = owner; this.id = id; this.host = host; this.port = port; }

        /// <summary>
        /// A background thread, so it does not keep the process alive at exit.
        /// </summary>
        public void Start() { running = true; thread = new Thread(Run) { IsBackground = true, Name = "WAP " + id }; thread.Start(); }

        /// <summary>
        /// Closing the socket ends a blocked read. Because running is already false, Run then
        /// raises no OFFLINE.
        /// </summary>
        public void Stop() { running = false; try { client?.Close(); } catch { } }

        public void Send(string lines)
        {
            // The line is always queued first, so Flush either writes it now or leaves it for the
            // next connection.
            lock (queue) queue.Enqueue(lines);
            Flush();
        }

        void Flush()
        {
            lock (queue)
            {
                // Read once into a local, because Run sets client to null on its own thread.
                var c = client;
                if (c == null || !c.Connected) return;
                try
                {
                    while (queue.Count > 0)
                    {
                        // ASCII encoding turns any non-ASCII character into '?'. String values are
                        // already percent-escaped by Value, but other values are not.
                        var b = Encoding.ASCII.GetBytes(queue.Peek() + "\n");
                        c.GetStream().Write(b, 0, b.Length);
                        // An item is removed only after its write succeeds, so a failed write
                        // keeps it queued for the next connect.
                        queue.Dequeue();
                    }
                }
                catch (Exception) { }
            }
        }

        void Run()
        {
            while (running)
            {
                try
                {
                    var c = new TcpClient();
                    c.Connect(host, port);
                    // Set only after Connect succeeds, so Flush never writes to a socket that is
                    // not yet open.
                    client = c;
                    // ONLINE is raised before the queue is flushed, and a handler that sends
                    // during it has its line flushed at once.
                    owner.Raise(WAPManager.Parse(id, "ONLINE"));
                    Flush();
                    var reader = new StreamReader(c.GetStream(), Encoding.ASCII);
                    string line;
                    while (running && (line = reader.ReadLine()) != null)
                        owner.Raise(WAPManager.Parse(id, line));
                    // A null from ReadLine means the WAP closed the connection; OFFLINE is raised
                    // only if no Stop is under way.
                    c.Close();
                    if (running) owner.Raise(WAPManager.Parse(id, "OFFLINE"));
                }
                catch (Exception e)
                {
                    // client is non-null only when this round's connect succeeded, so failed
                    // connect attempts raise nothing. The reason is escaped so Parse can unescape
                    // it.
                    if (client != null && running) owner.Raise(WAPManager.Parse(id, "OFFLINE reason=" + Uri.EscapeDataString(e.Message)));
                }
                client = null;
                // Waits 50 × 100 ms = 5 s before reconnecting, checking running every 100 ms so a
                // Stop ends the thread quickly.
                for (int i = 0; i < 50 && running; i++) Thread.Sleep(100);
            }
        }
    }
}
