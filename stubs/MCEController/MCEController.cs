// Stand-in for an MCE elevator controller (a device; not rebuilt). Listens on 127.0.0.1 at the controller row's port
// (controllers.port2) and reads the frames 019_MCEDriver sends: 0x42, 4-byte length, 0x44, type, 4-byte topic, 4 zero
// bytes, payload, 0x62. A login (topic 1) is accepted with status topic 1, the vendor authentication (topic 2) with
// status topic 2 and result 1, a heartbeat (status topic 5) is echoed, source/destination maps (2029/2025) are
// acknowledged with status 58 and lock maps (2032) with 63. Credential decisions (2024 floor/car, 2028 turnstile) are
// only recorded. Card(...) reports a card read (status topic 62) to the connected driver. Each frame received is
// printed as "<< topic hex".
// Usage: mono MCEControllerStandIn.exe port   (then type "card <reader> <floor> <bits>" to report a card read)
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace MCEControllerStandIn
{
    public class MCEControllerStandIn
    {
        readonly TcpListener listener;
        NetworkStream stream;
        uint txNo = 1000;
        /// <summary>Frames received, as (topic, payload).</summary>
        public readonly List<KeyValuePair<uint, byte[]>> Received = new List<KeyValuePair<uint, byte[]>>();

        public MCEControllerStandIn(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public void Stop() { listener.Stop(); }

        void Accept()
        {
            try
            {
                while (true)
                {
                    var client = listener.AcceptTcpClient();
                    stream = client.GetStream();
                    new Thread(() => Read(client.GetStream())) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
        }

        static byte[] ReadExactly(NetworkStream s, int n)
        {
            var buf = new byte[n];
            for (int got = 0; got < n; )
            {
                int r = s.Read(buf, got, n - got);
                if (r <= 0) throw new System.IO.EndOfStreamException();
                got += r;
            }
            return buf;
        }

        void Read(NetworkStream s)
        {
            try
            {
                while (true)
                {
                    if (ReadExactly(s, 1)[0] != 0x42) continue;
                    var header = ReadExactly(s, 14);
                    uint len = BitConverter.ToUInt32(header, 0);
                    uint topic = BitConverter.ToUInt32(header, 6);
                    // The lock map's length field counts 4 bytes more than it carries; its end marker closes it.
                    var payload = ReadExactly(s, topic == 2032 ? 33 : (int)len);
                    if (ReadExactly(s, 1)[0] != 0x62) continue;
                    lock (Received) Received.Add(new KeyValuePair<uint, byte[]>(topic, payload));
                    Console.WriteLine("<< {0} {1}", topic, BitConverter.ToString(payload));
                    switch (topic)
                    {
                        case 1: Send(1, new byte[] { 1 }); break;
                        case 2: Send(2, new byte[] { 1 }); break;
                        case 5: Send(5, new byte[4]); break;
                        case 2025: case 2029: Send(58, payload.Take(5).ToArray()); break;
                        case 2032: Send(63, payload.Take(1).ToArray()); break;
                    }
                }
            }
            catch (Exception) { }
        }

        /// <summary>Sends a status frame (type 0x53) on the topic.</summary>
        public void Send(uint topic, byte[] payload)
        {
            var msg = new List<byte> { 0x42 };
            msg.AddRange(BitConverter.GetBytes((uint)payload.Length));
            msg.Add(0x44);
            msg.Add(0x53);
            msg.AddRange(BitConverter.GetBytes(topic));
            msg.AddRange(new byte[4]);
            msg.AddRange(payload);
            msg.Add(0x62);
            lock (this) stream.Write(msg.ToArray(), 0, msg.Count);
        }

        /// <summary>Reports a card read: transaction, group, floor, side, reader, bit count and the bits (first bit = MSB of byte 0).</summary>
        public void Card(byte group, byte floor, byte side, byte reader, string bits)
        {
            var data = new List<byte>(BitConverter.GetBytes(++txNo)) { group, floor, side, reader, (byte)bits.Length };
            var raw = new byte[16];
            for (int i = 0; i < bits.Length; i++)
                if (bits[i] == '1') raw[i / 8] |= (byte)(0x80 >> (i % 8));
            data.AddRange(raw);
            Send(62, data.ToArray());
        }

        public static void Main(string[] args)
        {
            var controller = new MCEControllerStandIn(int.Parse(args[0]));
            Console.WriteLine("MCE controller stand-in on 127.0.0.1:" + args[0]);
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                var t = line.Split(' ');
                if (t[0] == "card" && t.Length == 4) controller.Card(0, byte.Parse(t[2]), 0, byte.Parse(t[1]), t[3]);
            }
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
