// Stand-in for a Spcore door controller (panel): connects with TLS to the host's SpCoreControllerStateMgr listener
// (stubs/Z9), identifies itself, keeps the records of DbChanges in its own database and answers DbQueries from it,
// answers device actions, time, file chunk, report and upgrade requests, and sends events until they are consumed.
// Run: mono Z9Panel.exe <host> <port> <mac>; each line on stdin is an Evt in protobuf JSON and is sent as an event.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Security;
using System.Net.Sockets;
using System.Threading;
using Google.Protobuf;
using Google.Protobuf.Reflection;
using Z9.Protobuf;
using Z9.Spcore.Proto;

namespace Z9Panel
{
    public class Panel
    {
        public Identification Identification { get; } = new Identification { SoftwareVersion = "1.0.0", OemSoftwareVersion = "1.0.0", MaxBodyLength = 65536 };
        /// <summary>The panel database: records by DbChange field name ("dev", "cred", "sched", ...) and unid.</summary>
        public Dictionary<string, SortedDictionary<int, IMessage>> Db { get; } = new Dictionary<string, SortedDictionary<int, IMessage>>();
        public List<Envelope> Received { get; } = new List<Envelope>();
        public DateTimeConfig Time { get; set; } = new DateTimeConfig { TimeZone = "UTC" };
        public Dictionary<string, MemoryStream> Files { get; } = new Dictionary<string, MemoryStream>();
        public bool Restarted { get; private set; }
        private readonly List<Evt> _evts = new List<Evt>();
        private bool _evtsStarted;
        private long _nextEvtUnid;
        private TcpClient _client;
        private Stream _stream;
        private readonly object _lock = new object();

        public Panel(string mac)
        {
            Identification.Id = mac;
            Identification.SerialNumber = mac.Replace(":", "");
            Store("dev", new Dev { Unid = 0, DevType = DevType.DtController, DevUse = DevUse.DuAccess, Name = "Controller" });
        }

        public void Connect(string host, int port)
        {
            _client = new TcpClient(host, port);
            var ssl = new SslStream(_client.GetStream(), false, (s, c, ch, e) => true);
            ssl.AuthenticateAsClient("spcore");
            _stream = ssl;
            Send(new Envelope { Identification = Identification });
            new Thread(ReadLoop) { IsBackground = true, Name = "Z9Panel" }.Start();
        }

        public void Close() => _client?.Close();

        /// <summary>Queues an event; it is sent now when the host has started events, and again until consumed.</summary>
        public void SendEvt(Evt evt)
        {
            lock (_lock)
            {
                if (evt.Unid == 0) evt.Unid = Interlocked.Increment(ref _nextEvtUnid);
                if (evt.HwTime == null) evt.HwTime = new DateTimeData { Millis = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() };
                _evts.Add(evt);
                if (_evtsStarted) SendEvts(new[] { evt });
            }
        }

        public List<T> Records<T>(string name) where T : IMessage
        {
            lock (_lock) return Db.TryGetValue(name, out var t) ? t.Values.Cast<T>().ToList() : new List<T>();
        }

        public bool WaitFor(Func<Panel, bool> condition, int timeoutMs = 10000)
        {
            var end = DateTime.Now.AddMilliseconds(timeoutMs);
            while (DateTime.Now < end) { lock (_lock) if (condition(this)) return true; Thread.Sleep(50); }
            lock (_lock) return condition(this);
        }

        private void ReadLoop()
        {
            try
            {
                while (true)
                {
                    var e = Envelope.Parser.ParseDelimitedFrom(_stream);
                    lock (_lock) { Received.Add(e); Handle(e); }
                }
            }
            catch (Exception) { }
        }

        private void Handle(Envelope e)
        {
            var answer = new Envelope { RequestId = e.RequestId };
            switch (e.BodyCase)
            {
                case Envelope.BodyOneofCase.DbChange: Apply(e.DbChange); answer.DbChangeResp = new DbChangeResp(); break;
                case Envelope.BodyOneofCase.DbQuery: answer.DbQueryResp = Query(e.DbQuery); break;
                case Envelope.BodyOneofCase.DevActionReq: answer.DevActionResp = new DevActionResp(); break;
                case Envelope.BodyOneofCase.GetTimeReq:
                    answer.GetTimeResp = new DateTimeConfig(Time) { DateTime = new DateTimeData { Millis = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() } };
                    break;
                case Envelope.BodyOneofCase.SetTimeReq: Time = e.SetTimeReq; return;
                case Envelope.BodyOneofCase.PushFileChunkReq:
                    {
                        var c = e.PushFileChunkReq;
                        if (!Files.TryGetValue(c.Filename, out var f)) Files[c.Filename] = f = new MemoryStream();
                        f.Position = c.Offset; c.Bytes.WriteTo(f);
                        answer.PushFileChunkResp = new PushFileChunkResp();
                        break;
                    }
                case Envelope.BodyOneofCase.PullFileChunkReq:
                    {
                        var c = e.PullFileChunkReq;
                        if (!Files.TryGetValue(c.Filename, out var f)) { answer.PullFileChunkResp = new PullFileChunkResp { Exception = "no such file" }; break; }
                        var b = f.ToArray().Skip(c.Offset).Take(Identification.MaxBodyLength / 2).ToArray();
                        answer.PullFileChunkResp = new PullFileChunkResp { Bytes = ByteString.CopyFrom(b), Eof = c.Offset + b.Length >= f.Length };
                        break;
                    }
                case Envelope.BodyOneofCase.ReportReq:
                    {
                        var content = new SystemStatusReportContent();
                        content.LicensedQuantitiesConsumed.Add(new LicensedQuantity { Key = Quantifiable.Account, Value = Records<Cred>("cred").Count + 1 });
                        answer.ReportResp = new ReportResp { SystemStatusReportContent = content };
                        break;
                    }
                case Envelope.BodyOneofCase.UpgradeReq:
                    answer.UpgradeResp = Files.ContainsKey(e.UpgradeReq.Filename) ? new UpgradeResp() : new UpgradeResp { Exception = "no such file" };
                    break;
                case Envelope.BodyOneofCase.StartEvts: _evtsStarted = true; SendEvts(_evts.ToArray()); return;
                case Envelope.BodyOneofCase.ConsumeEvts: _evts.RemoveAll(x => e.ConsumeEvts.Id.Contains(x.Unid)); return;
                case Envelope.BodyOneofCase.Restart: Restarted = true; return;
                case Envelope.BodyOneofCase.Stfu: Close(); return;
                default: return;
            }
            Send(answer);
        }

        private void SendEvts(IEnumerable<Evt> evts)
        {
            var list = new EvtList();
            list.Evt.AddRange(evts);
            if (list.Evt.Count > 0) Send(new Envelope { Evts = list });
        }

        /// <summary>Each repeated record field of a DbChange (dev, cred, sched, ...) is stored by unid; x_delete_all and x_delete remove, before the change's own records are stored.</summary>
        private void Apply(DbChange change)
        {
            foreach (var f in DbChange.Descriptor.Fields.InFieldNumberOrder().OrderBy(x => !x.Name.Contains("_delete")))
            {
                var value = f.Accessor.GetValue(change);
                if (f.Name.EndsWith("_delete_all") && f.Accessor.HasValue(change) && (bool)value)
                    Db.Remove(f.Name.Substring(0, f.Name.Length - "_delete_all".Length));
                else if (f.IsRepeated && f.Name.EndsWith("_delete") && Db.TryGetValue(f.Name.Substring(0, f.Name.Length - "_delete".Length), out var table))
                    foreach (int id in (IList)value) table.Remove(id);
                else if (f.IsRepeated && f.FieldType == FieldType.Message)
                    foreach (IMessage m in (IList)value) Store(f.Name, m);
            }
        }

        private void Store(string name, IMessage m)
        {
            if (!Db.TryGetValue(name, out var table)) Db[name] = table = new SortedDictionary<int, IMessage>();
            table[(int)m.Descriptor.FindFieldByName("unid").Accessor.GetValue(m)] = m;
        }

        /// <summary>Each x_all flag set on the query answers the records stored under x.</summary>
        private DbQueryResp Query(DbQuery query)
        {
            var resp = new DbQueryResp();
            foreach (var f in DbQuery.Descriptor.Fields.InFieldNumberOrder())
            {
                if (!(f.Accessor.GetValue(query) is bool b && b)) continue;
                var name = f.Name.Substring(0, f.Name.Length - "_all".Length);
                var target = DbQueryResp.Descriptor.FindFieldByName(name);
                if (target != null && Db.TryGetValue(name, out var table))
                    foreach (var m in table.Values) ((IList)target.Accessor.GetValue(resp)).Add(m);
            }
            return resp;
        }

        private void Send(Envelope e)
        {
            lock (_stream) { e.WriteDelimitedTo(_stream); _stream.Flush(); }
        }

        public static void Main(string[] args)
        {
            var panel = new Panel(args.Length > 2 ? args[2] : "00:22:00:00:00:01");
            panel.Connect(args.Length > 0 ? args[0] : "127.0.0.1", args.Length > 1 ? int.Parse(args[1]) : 9723);
            Console.WriteLine("connected as " + panel.Identification.Id);
            int seen = 0;
            new Thread(() =>
            {
                while (true)
                {
                    lock (panel._lock) for (; seen < panel.Received.Count; seen++) Console.WriteLine("<- " + JsonFormatter.Default.Format(panel.Received[seen]));
                    Thread.Sleep(100);
                }
            }) { IsBackground = true }.Start();
            string line;
            while ((line = Console.ReadLine()) != null)
                if (line.Trim().Length > 0) panel.SendEvt(JsonParser.Default.Parse<Evt>(line));
            Thread.Sleep(1000);
        }
    }
}
