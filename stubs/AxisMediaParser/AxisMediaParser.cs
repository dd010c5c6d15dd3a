// Stand-in for the COM class AxisMediaParserLib.AxisMediaParser (Windows only, no package).
// It reads the device's metadata stream over HTTP (digest auth): each line the device sends is one
// metadata XML document, handed to OnMetaDataSample. The callers' delegates live in 021
// (AxisMediaParserLib.IAxisMediaParserEvents_*EventHandler), so the events here use plain Action types.
using System;
using System.IO;
using System.Net;
using System.Threading;

namespace AxisMediaParserLib
{
    /// <summary>Parser states as the callers compare them (1 initialized, 2 connected).</summary>
    public static class EventParserStatus
    {
        public const int stInitialized = 1;
        public const int stConnected = 2;
    }

    public class AxisMediaParser
    {
        private HttpWebResponse _response;
        private Thread _reader;
        private int _cookie;

        public string MediaURL { get; set; }
        public string MediaUsername { get; set; } = string.Empty;
        public string MediaPassword { get; set; } = string.Empty;
        public int MediaType { get; set; }
        public int Status { get; private set; } = EventParserStatus.stInitialized;

        public event Action<int, int, int, ulong, ulong, string> OnMetaDataSample;
        public event Action<int> OnError;

        public void Connect(out int cookieID, out int numberOfStreams, out object mediaTypeBuffer)
        {
            var request = (HttpWebRequest)WebRequest.Create(MediaURL);
            request.Credentials = new NetworkCredential(MediaUsername, MediaPassword);
            request.Timeout = 10000;
            _response = (HttpWebResponse)request.GetResponse();
            cookieID = Interlocked.Increment(ref _cookie);
            numberOfStreams = 1;
            mediaTypeBuffer = null;
            Status = EventParserStatus.stConnected;
        }

        public void Start()
        {
            var response = _response;
            int cookie = _cookie;
            _reader = new Thread(() =>
            {
                try
                {
                    using (var reader = new StreamReader(response.GetResponseStream()))
                    {
                        string line;
                        while ((line = reader.ReadLine()) != null)
                            if (line.Trim().Length > 0)
                                OnMetaDataSample?.Invoke(cookie, 0, 0, 0, 0, line);
                    }
                }
                catch (Exception) { }
                if (Status == EventParserStatus.stConnected) OnError?.Invoke(-1);
            }) { IsBackground = true };
            _reader.Start();
        }

        public void Stop() { }

        public void Disconnect()
        {
            Status = EventParserStatus.stInitialized;
            try { _response?.Close(); } catch (Exception) { }
            _response = null;
        }
    }
}
