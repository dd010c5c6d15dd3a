// Stand-in for the elevator dispatch system (a device/server; not rebuilt). Listens on 127.0.0.1 at each
// port given (the RCGIF and ELI ports of controllers.Card_Format1-4), reads the frames 032_VELDADEXInterface
// sends (header 0x80/0x81, 4-byte length, destination, source) and prints each as
// "<< port kind cmd=n len=n hex". A destination call (to 0x8000, cmd 1) is answered with an elevator
// assignment (cmd 2, from 0x8000) for its terminal and destination floor; a mask, grant or denial
// (to 0x8002, cmd 1-9) with a cmd 150 reply from 0x8003 that carries its ECID and a response code
// (0 OK, 4 IllegalNumFloors when the floor count doesn't fit the length). Heartbeats are only printed.
// Usage: mono ElevatorDispatch.exe port [port ...]
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace ElevatorDispatch
{
    public class Dispatcher
    {
        readonly List<TcpListener> listeners = new List<TcpListener>();
        public readonly List<string> Received = new List<string>();

        public Dispatcher(params int[] ports)
        {
            foreach (int port in ports)
            {
                var l = new TcpListener(IPAddress.Loopback, port);
                l.Start();
                listeners.Add(l);
                new Thread(() => Accept(l, port)) { IsBackground = true }.Start();
            }
        }

        public void Stop() { foreach (var l in listeners) l.Stop(); }

        void Accept(TcpListener l, int port)
        {
            try
            {
                while (true)
                {
                    var c = l.AcceptTcpClient();
                    Console.WriteLine("-- " + port + " connected");
                    new Thread(() => Serve(c, port)) { IsBackground = true }.Start();
                }
            }
            catch (Exception) { }
        }

        void Serve(TcpClient c, int port)
        {
            var s = c.GetStream();
            var buf = new List<byte>();
            var chunk = new byte[4096];
            try
            {
                int n;
                while ((n = s.Read(chunk, 0, chunk.Length)) > 0)
                {
                    for (int i = 0; i < n; i++) buf.Add(chunk[i]);
                    while (buf.Count >= 9)
                    {
                        if (buf[0] != 0x80 && buf[0] != 0x81) { buf.RemoveAt(0); continue; }
                        bool big = buf[0] == 0x80;
                        uint len = U32(buf, 1, big);
                        if (len < 9) { buf.RemoveAt(0); continue; }
                        if (buf.Count < len) break;
                        byte[] frame = buf.GetRange(0, (int)len).ToArray();
                        buf.RemoveRange(0, (int)len);
                        byte[] reply = Handle(port, frame, big);
                        if (reply != null) s.Write(reply, 0, reply.Length);
                    }
                }
            }
            catch (Exception) { }
            lock (Received) Received.Add(port + " closed");
            Console.WriteLine("-- " + port + " closed");
            c.Close();
        }

        /// <summary>Prints one frame and builds the answer (null for none).</summary>
        public byte[] Handle(int port, byte[] f, bool big)
        {
            ushort dest = U16(f, 5, big), src = U16(f, 7, big);
            string kind = f.Length == 17 ? "heartbeat" : dest == 0x8000 ? "call" : "eli";
            ushort cmd = f.Length > 10 && kind != "heartbeat" ? U16(f, 9, big) : (ushort)0;
            string line = port + " " + kind + " cmd=" + cmd + " len=" + f.Length + " " + BitConverter.ToString(f).Replace("-", " ");
            lock (Received) Received.Add(line);
            Console.WriteLine("<< " + line);
            if (kind == "heartbeat" || f.Length < 29) return null;
            uint ecid = U32(f, 13, big);
            if (kind == "call" && cmd == 1 && f.Length >= 56)
            {
                // assignment: departing terminal, destination terminal, port, pass id, boarding loads, request, floor
                var d = Common(2, ecid);
                d.AddRange(BitConverter.GetBytes(U16(f, 29, big)));
                d.AddRange(BitConverter.GetBytes(U16(f, 29, big)));
                d.Add(1);
                d.AddRange(new byte[16]);
                d.AddRange(new byte[7]);
                d.AddRange(BitConverter.GetBytes((ushort)(ecid & 0xFFFF)));
                d.Add(1); d.Add(1); d.Add(f[52]); d.Add(0);
                return Frame(0x8003, 0x8000, d);
            }
            if (kind == "eli" && cmd >= 1 && cmd <= 9)
            {
                ushort code = (ushort)(FloorsFit(f, cmd, big) ? 0 : 4);
                var d = Common(150, ecid);
                d.AddRange(BitConverter.GetBytes(code));
                return Frame(0x8002, 0x8003, d);
            }
            return null;
        }

        /// <summary>Checks that the floor count of a mask or grant matches the frame's length.</summary>
        static bool FloorsFit(byte[] f, ushort type, bool big)
        {
            int at;
            switch (type)
            {
                case 1: case 2: at = 31; break;   // state, 0, count
                case 3: at = 34; break;           // + DOP id, DOP floor
                case 5: at = 33; break;           // + elevator, group
                case 4: at = 50; break;           // DOP id, DOP floor, open time, pass
                case 6: at = 49; break;           // elevator, group, open time, pass
                default: return true;
            }
            return f.Length >= at + 2 && f.Length == at + 2 + 4 * U16(f, at, big);
        }

        static List<byte> Common(ushort cmd, uint ecid)
        {
            var d = new List<byte>();
            d.AddRange(BitConverter.GetBytes(cmd));
            d.Add(1); d.Add(0);
            d.AddRange(BitConverter.GetBytes(ecid));
            d.AddRange(BitConverter.GetBytes(0u));
            d.AddRange(BitConverter.GetBytes(DateTime.Now.ToFileTime()));
            return d;
        }

        static byte[] Frame(ushort dest, ushort src, List<byte> data)
        {
            var b = new List<byte> { 0x81 };
            b.AddRange(BitConverter.GetBytes((uint)(9 + data.Count)));
            b.AddRange(BitConverter.GetBytes(dest));
            b.AddRange(BitConverter.GetBytes(src));
            b.AddRange(data);
            return b.ToArray();
        }

        static ushort U16(IList<byte> b, int i, bool big) => big ? (ushort)(b[i] << 8 | b[i + 1]) : (ushort)(b[i] | b[i + 1] << 8);
        static uint U32(IList<byte> b, int i, bool big) => big ? (uint)(b[i] << 24 | b[i + 1] << 16 | b[i + 2] << 8 | b[i + 3]) : (uint)(b[i] | b[i + 1] << 8 | b[i + 2] << 16 | b[i + 3] << 24);

        static void Main(string[] args)
        {
            var ports = new List<int>();
            foreach (var a in args) ports.Add(int.Parse(a));
            if (ports.Count == 0) ports.Add(47010);
            new Dispatcher(ports.ToArray());
            Console.WriteLine("Elevator dispatch stand-in on 127.0.0.1:" + string.Join(",", ports));
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
