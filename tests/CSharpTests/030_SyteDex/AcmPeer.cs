using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace CSharpTests.Part030
{
    /// <summary>
    /// Test-only IS2000 ACM server side of the plug-in's link on 127.0.0.1 (free port): frames end in '\0', fields are
    /// '|'-separated, the second field is the time "MMM dd, yyyy HH:mm:ss:fff". It answers the requests the plug-in sends
    /// with one controller, one sub-controller, a door with reader, input and output, and one credential holder.
    /// </summary>
    sealed class AcmPeer : IDisposable
    {
        readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        readonly List<string> _received = new List<string>();
        NetworkStream _stream;
        public int Port { get; }
        public string Photo { get; set; } = "";

        public AcmPeer()
        {
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            new Thread(Run) { IsBackground = true }.Start();
        }

        void Run()
        {
            try
            {
                _stream = _listener.AcceptTcpClient().GetStream();
                var buffer = new List<byte>();
                var chunk = new byte[4096];
                int n, i;
                while ((n = _stream.Read(chunk, 0, chunk.Length)) > 0)
                {
                    buffer.AddRange(chunk.Take(n));
                    while ((i = buffer.IndexOf(0)) >= 0)
                    {
                        string frame = Encoding.UTF8.GetString(buffer.GetRange(0, i).ToArray());
                        buffer.RemoveRange(0, i + 1);
                        lock (_received) _received.Add(frame);
                        Answer(frame.Split('|')[0]);
                    }
                }
            }
            catch (Exception) { }
        }

        void Answer(string code)
        {
            switch (code)
            {
                case "RC000": Send("RR001|{0}|1|Main Controller||1|", "RR101|{0}|||"); break;
                case "RC001": Send("RR002|{0}|1|1.1|Sub 1|", "RR102|{0}|||"); break;
                case "RC002":
                    Send("RR003|{0}|1.1|1.1.D1|Front Door|0|1.1.D1|", "RR003|{0}|1.1|1.1.R1|Front Reader|0|1.1.D1|",
                        "RR003|{0}|1.1|1.1.I1|Door Contact|0|1.1.D1|", "RR003|{0}|1.1|1.1.O1|Strike|0|1.1.D1|", "RR103|{0}|||");
                    break;
                case "RC022": Send("RR020|{0}|Jane|Doe|" + Photo + "|42|12345|"); break;
                case "RC999": Send("RR999|{0}||||"); break;
            }
        }

        /// <summary>Sends frames; {0} becomes the current time in the link's format.</summary>
        public void Send(params string[] frames)
        {
            foreach (string f in frames)
            {
                byte[] data = Encoding.UTF8.GetBytes(string.Format(f, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff", CultureInfo.InvariantCulture)) + "\0");
                lock (this) _stream.Write(data, 0, data.Length);
            }
        }

        public string[] Received(string code)
        {
            lock (_received) return _received.Where(f => f.StartsWith(code + "|")).ToArray();
        }

        public void Dispose()
        {
            _listener.Stop();
            _stream?.Close();
        }
    }
}
