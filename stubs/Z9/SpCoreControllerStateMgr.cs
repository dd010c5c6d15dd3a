// Stand-in for the controller vendor's controller-state manager (Z9.Protobuf): a TLS listener that panels connect to;
// each connection sends an Identification first, is matched to a controller added with Add() (by identification id =
// MAC address, else by remote IP) and then exchanges length-delimited Envelope messages (transport.proto).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using Google.Protobuf;
using Google.Protobuf.Collections;
using Z9.Spcore.Proto;

namespace Z9 { internal static class NamespaceMarker { } }
namespace Z9Lib { internal static class NamespaceMarker { } }
namespace Z9.Protobuf.Spec { internal static class NamespaceMarker { } }

namespace Z9.Protobuf
{
    public interface ISpCoreSslSettings { bool IgnoreErrors { get; } }
    public class IgnoreSslErrorsSettings : ISpCoreSslSettings { public bool IgnoreErrors => true; }
    public class NoSslSettings : ISpCoreSslSettings { public bool IgnoreErrors => false; }

    public interface ISpCoreTakeoverStorage { bool StoreMacAddress(string macAddress); }

    public class UnknownControllerRejectedOptions { public bool DoNotSendStfu { get; set; } }

    public interface ISpCoreControllerMgrObserver
    {
        void OnUnknownControllerRejected(Identification identification, UnknownControllerRejectedOptions options);
    }

    public interface ISpCoreControllerStateObserver
    {
        void OnOnline(ISpCoreControllerState state);
        void OnOffline(ISpCoreControllerState state);
        void OnEvts(ISpCoreControllerState state, List<Evt> evts);
        void OnDevStateRecords(ISpCoreControllerState state, List<DevStateRecord> devStateRecords);
        void OnCredStateRecord(ISpCoreControllerState state, RepeatedField<CredStateRecord> credStateRecords);
        void OnCredHolderStateRecord(ISpCoreControllerState state, RepeatedField<CredHolderStateRecord> credHolderStateRecords);
        void OnDbChangeResp(ISpCoreControllerState state, DbChange dbChange, DbChangeResp dbChangeResp);
        void OnDbQueryResp(ISpCoreControllerState state, DbQuery dbQuery, DbQueryResp dbQueryResp);
        void OnDevActionResp(ISpCoreControllerState state, DevActionReq devActionReq, DevActionResp devActionResp);
        void OnPullFileChunkResp(ISpCoreControllerState state, PullFileChunkReq pullFileChunkReq, PullFileChunkResp pullFileChunkResp);
        void OnPushFileChunkResp(ISpCoreControllerState state, PushFileChunkReq pushFileChunkReq, PushFileChunkResp pushFileChunkResp);
        void OnReportResp(ISpCoreControllerState state, ReportReq reportReq, ReportResp reportResp);
        void OnSaveEvtResp(ISpCoreControllerState state, SaveEvtReq saveEvtReq, SaveEvtResp saveEvtResp);
        void OnGetTimeResp(ISpCoreControllerState state, DateTimeConfig resp);
        bool OnNewIdentificationCertificate(ISpCoreControllerState state, string identificationId, X509Certificate2 x509Certificate2);
        void OnUpgradeResp(ISpCoreControllerState state, UpgradeReq upgradeReq, UpgradeResp upgradeResp);
    }

    public interface ISpCoreControllerState
    {
        Identification GetIdentification();
        string GetLogPrefix();
        void DbChange(DbChange req);
        void DbQuery(DbQuery req);
        void DevActionReq(DevActionReq req);
        void PushFileChunkReq(PushFileChunkReq req);
        void PullFileChunkReq(PullFileChunkReq req);
        void ReportReq(ReportReq req);
        void Upgrade(UpgradeReq req);
        void StartEvts();
        void StartDevStateRecords();
        void ConsumeEvts(IEnumerable<long> evtIds);
        void SendCredStateRecords(IEnumerable<CredStateRecord> records);
        void GetTimeReq();
        void SetTimeReq(DateTimeConfig config);
        void Restart();
        void Stop();
    }

    public class SpCoreControllerStateMgrConfig
    {
        public SpCoreControllerStateMgrConfig(string hostAddress, int listenPort, X509Certificate2 serverCertificate)
        { HostAddress = hostAddress; ListenPort = listenPort; ServerCertificate = serverCertificate; }
        public string HostAddress { get; }
        public int ListenPort { get; }
        public X509Certificate2 ServerCertificate { get; }
    }

    public class SpCoreControllerStateConnectionInfo
    {
        public Dev Controller { get; set; }
        public ISpCoreSslSettings SslSettings { get; set; }
        public ISpCoreTakeoverStorage TakeoverStorage { get; set; }
    }

    public class SpCoreControllerStateMgr
    {
        private readonly SpCoreControllerStateMgrConfig _config;
        private readonly ISpCoreControllerMgrObserver _observer;
        private readonly List<ControllerState> _states = new List<ControllerState>();
        private TcpListener _listener;

        public SpCoreControllerStateMgr(SpCoreControllerStateMgrConfig config, ISpCoreSslSettings sslSettings, ISpCoreControllerMgrObserver observer)
        { _config = config; _observer = observer; Start(); }

        private void Start()
        {
            var ip = string.IsNullOrEmpty(_config.HostAddress) || !IPAddress.TryParse(_config.HostAddress, out var a) ? IPAddress.Any : a;
            _listener = new TcpListener(ip, _config.ListenPort);
            _listener.Start();
            new Thread(AcceptLoop) { IsBackground = true, Name = "SpCoreAccept" }.Start();
        }

        public ISpCoreControllerState Add(SpCoreControllerStateConnectionInfo info, ISpCoreControllerStateObserver observer)
        {
            var s = new ControllerState(info, observer);
            lock (_states) _states.Add(s);
            return s;
        }

        public void StopAll()
        {
            try { _listener?.Stop(); } catch (Exception) { }
            lock (_states) foreach (var s in _states) s.Stop();
        }

        private void AcceptLoop()
        {
            while (true)
            {
                TcpClient client;
                try { client = _listener.AcceptTcpClient(); } catch (Exception) { return; }
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private void Serve(TcpClient client)
        {
            try
            {
                var ssl = new SslStream(client.GetStream(), false);
                ssl.AuthenticateAsServer(_config.ServerCertificate ?? SelfSignedCertificate.Get(), false, System.Security.Authentication.SslProtocols.Tls12, false);
                var first = Envelope.Parser.ParseDelimitedFrom(ssl);
                var ident = first.Identification ?? new Identification();
                var remote = ((IPEndPoint)client.Client.RemoteEndPoint).Address.ToString();
                ControllerState state;
                lock (_states)
                    state = _states.FirstOrDefault(s => !string.IsNullOrEmpty(s.Info.Controller.MacAddress) && string.Equals(s.Info.Controller.MacAddress, ident.Id, StringComparison.OrdinalIgnoreCase))
                         ?? _states.FirstOrDefault(s => s.Info.Controller.Address == remote || (remote == "127.0.0.1" && s.Info.Controller.Address == "localhost"));
                if (state == null)
                {
                    var options = new UnknownControllerRejectedOptions();
                    _observer?.OnUnknownControllerRejected(ident, options);
                    if (!options.DoNotSendStfu) new Envelope { Stfu = true }.WriteDelimitedTo(ssl);
                    client.Close();
                    return;
                }
                state.Run(client, ssl, ident);
            }
            catch (Exception) { client.Close(); }
        }
    }

    /// <summary>One panel's link: requests are sent as envelopes and their answers handed to the observer.</summary>
    internal class ControllerState : ISpCoreControllerState
    {
        internal readonly SpCoreControllerStateConnectionInfo Info;
        private readonly ISpCoreControllerStateObserver _observer;
        private readonly ConcurrentDictionary<long, IMessage> _pending = new ConcurrentDictionary<long, IMessage>();
        private readonly object _writeLock = new object();
        private Stream _stream;
        private TcpClient _client;
        private Identification _identification;
        private long _nextId;

        internal ControllerState(SpCoreControllerStateConnectionInfo info, ISpCoreControllerStateObserver observer) { Info = info; _observer = observer; }

        internal void Run(TcpClient client, Stream stream, Identification ident)
        {
            _client?.Close();
            _client = client; _stream = stream; _identification = ident;
            Info.TakeoverStorage?.StoreMacAddress(ident.Id);
            _observer.OnOnline(this);
            try
            {
                while (true) Dispatch(Envelope.Parser.ParseDelimitedFrom(stream));
            }
            catch (Exception) { }
            if (_client == client) { _stream = null; _observer.OnOffline(this); }
        }

        private T Req<T>(long id) where T : class, IMessage { _pending.TryRemove(id, out var m); return m as T; }

        private void Dispatch(Envelope e)
        {
            switch (e.BodyCase)
            {
                case Envelope.BodyOneofCase.DbChangeResp: _observer.OnDbChangeResp(this, Req<DbChange>(e.RequestId), e.DbChangeResp); break;
                case Envelope.BodyOneofCase.DbQueryResp: _observer.OnDbQueryResp(this, Req<DbQuery>(e.RequestId), e.DbQueryResp); break;
                case Envelope.BodyOneofCase.DevActionResp: _observer.OnDevActionResp(this, Req<DevActionReq>(e.RequestId), e.DevActionResp); break;
                case Envelope.BodyOneofCase.PushFileChunkResp: _observer.OnPushFileChunkResp(this, Req<PushFileChunkReq>(e.RequestId), e.PushFileChunkResp); break;
                case Envelope.BodyOneofCase.PullFileChunkResp: _observer.OnPullFileChunkResp(this, Req<PullFileChunkReq>(e.RequestId), e.PullFileChunkResp); break;
                case Envelope.BodyOneofCase.ReportResp: _observer.OnReportResp(this, Req<ReportReq>(e.RequestId), e.ReportResp); break;
                case Envelope.BodyOneofCase.UpgradeResp: _observer.OnUpgradeResp(this, Req<UpgradeReq>(e.RequestId), e.UpgradeResp); break;
                case Envelope.BodyOneofCase.GetTimeResp: _observer.OnGetTimeResp(this, e.GetTimeResp); break;
                case Envelope.BodyOneofCase.Evts: _observer.OnEvts(this, e.Evts.Evt.ToList()); break;
                case Envelope.BodyOneofCase.DevStateRecords: _observer.OnDevStateRecords(this, e.DevStateRecords.Record.ToList()); break;
                case Envelope.BodyOneofCase.CredStateRecords: _observer.OnCredStateRecord(this, e.CredStateRecords.Record); break;
                case Envelope.BodyOneofCase.Identification: _identification = e.Identification; break;
            }
        }

        private void Send(Envelope e, IMessage request = null)
        {
            var s = _stream ?? throw new IOException("controller offline");
            e.RequestId = Interlocked.Increment(ref _nextId);
            if (request != null) _pending[e.RequestId] = request;
            lock (_writeLock) { e.WriteDelimitedTo(s); s.Flush(); }
        }

        public Identification GetIdentification() => _identification;
        public string GetLogPrefix() => "[" + (Info.Controller?.Name ?? "") + "] ";
        public void DbChange(DbChange req) => Send(new Envelope { DbChange = req }, req);
        public void DbQuery(DbQuery req) => Send(new Envelope { DbQuery = req }, req);
        public void DevActionReq(DevActionReq req) => Send(new Envelope { DevActionReq = req }, req);
        public void PushFileChunkReq(PushFileChunkReq req) => Send(new Envelope { PushFileChunkReq = req }, req);
        public void PullFileChunkReq(PullFileChunkReq req) => Send(new Envelope { PullFileChunkReq = req }, req);
        public void ReportReq(ReportReq req) => Send(new Envelope { ReportReq = req }, req);
        public void Upgrade(UpgradeReq req) => Send(new Envelope { UpgradeReq = req }, req);
        public void StartEvts() => Send(new Envelope { StartEvts = true });
        public void StartDevStateRecords() => Send(new Envelope { StartDevStateRecords = true });
        public void ConsumeEvts(IEnumerable<long> evtIds) { var l = new EvtIdList(); l.Id.AddRange(evtIds); Send(new Envelope { ConsumeEvts = l }); }
        public void SendCredStateRecords(IEnumerable<CredStateRecord> records) { var l = new CredStateRecordList(); l.Record.AddRange(records); Send(new Envelope { CredStateRecords = l }); }
        public void GetTimeReq() => Send(new Envelope { GetTimeReq = true });
        public void SetTimeReq(DateTimeConfig config) => Send(new Envelope { SetTimeReq = config });
        public void Restart() => Send(new Envelope { Restart = true });
        public void Stop() { var c = _client; _client = null; _stream = null; c?.Close(); }
    }

    /// <summary>A self-signed server certificate made at run time when the caller gives none.</summary>
    internal static class SelfSignedCertificate
    {
        private static X509Certificate2 _cert;
        internal static X509Certificate2 Get()
        {
            if (_cert != null) return _cert;
            var dir = Path.Combine(Path.GetTempPath(), "z9cert");
            var pfx = Path.Combine(dir, "server.pfx");
            if (!File.Exists(pfx))
            {
                Directory.CreateDirectory(dir);
                Run("openssl", $"req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=spcore -keyout \"{dir}/key.pem\" -out \"{dir}/cert.pem\"");
                Run("openssl", $"pkcs12 -export -passout pass:spcore -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -inkey \"{dir}/key.pem\" -in \"{dir}/cert.pem\" -out \"{pfx}\"");
            }
            return _cert = new X509Certificate2(pfx, "spcore");
        }
        private static void Run(string file, string args)
        {
            using (var p = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardError = true }))
            { p.StandardError.ReadToEnd(); p.WaitForExit(); }
        }
    }
}
