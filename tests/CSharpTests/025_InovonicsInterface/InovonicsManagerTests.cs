/*
 * Drives the Inovonics manager end to end through a pseudo-terminal. The test opens the master
 * side and hands the slave device path to AddController as controller 25's serial port. It then
 * writes hand-built receiver frames into the master and records every result string the manager
 * raises, prefixed with its controller ID. It checks temperature values, a status-driven event,
 * reassembly of a frame split over two writes, that a frame with a bad sum raises nothing, and the
 * events raised on adding and removing the controller.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using InovonicsInterface;
using IS2000Common;
using Xunit;

namespace CSharpTests.Inovonics025
{
    /// <summary>
    /// 025 jobs through InovonicsManager: receiver frames written into a pseudo-terminal that the
    /// manager opens as its serial port (the process needs LD_PRELOAD=/usr/local/lib/libptyline.so,
    /// stubs/InovonicsReceiver/build.sh).
    /// </summary>
    public class InovonicsManagerTests
    {
        [DllImport("libc")] static extern int posix_openpt(int flags);
        [DllImport("libc")] static extern int grantpt(int fd);
        [DllImport("libc")] static extern int unlockpt(int fd);
        [DllImport("libc")] static extern IntPtr ptsname(int fd);
        [DllImport("libc")] static extern IntPtr write(int fd, byte[] buf, IntPtr count);

        // 0x72 frame: id in bytes 3..5, type byte 13, big-endian floats from byte 14, status byte, sum byte.
        static byte[] Frame(int id, byte type, float t0, float t1 = 0, byte status = 0, int badSum = 0)
        {
            // Type 0x2A frames are 19 bytes and any other type is 27, so byte 1, the length minus
            // one, is 18 or 26.
            byte[] f = new byte[type == 0x2A ? 19 : 27];
            f[0] = 0x72; f[1] = (byte)(f.Length - 1);
            f[3] = (byte)(id >> 16); f[4] = (byte)(id >> 8); f[5] = (byte)id; f[13] = type;
            // BitConverter gives host-order bytes, so reversing them writes a big-endian float to
            // bytes 14..17 on a little-endian host.
            Enumerable.Reverse(BitConverter.GetBytes(t0)).ToArray().CopyTo(f, 14);
            // Only type 0x37 carries a second float at bytes 18..21 and a status byte at 25.
            if (type == 0x37) { Enumerable.Reverse(BitConverter.GetBytes(t1)).ToArray().CopyTo(f, 18); f[25] = status; }
            // The last byte is the low byte of the sum of all earlier bytes; badSum 1 makes it one
            // too large, so the frame fails its check.
            f[f.Length - 1] = (byte)(f.Take(f.Length - 1).Sum(b => b) + badSum);
            return f;
        }

        [Fact]
        public void FramesBecomeTemperatureAndLowBatteryEvents()
        {
            int master = posix_openpt(2 | 0x100); // O_RDWR | O_NOCTTY
            // grantpt and unlockpt must succeed before the manager can open the slave side.
            Assert.True(master >= 0 && grantpt(master) == 0 && unlockpt(master) == 0);
            // ptsname gives the slave device path that the manager opens as its port.
            string port = Marshal.PtrToStringAnsi(ptsname(master));
            var seen = new ConcurrentQueue<string>();
            // Results are stored as 'controllerID:result' in a concurrent queue, because the
            // handler may run on another thread while the test reads them.
            InovonicsManager.ISEventHandler h = (s, e) => { foreach (string r in e.message.results.Values) seen.Enqueue(e.message.ControllerID + ":" + r); };
            InovonicsManager.Instance.EventAvailable += h;
            try
            {
                Assert.True(InovonicsManager.Instance.AddController(25, port));
                // Asserted at once, so the PO001 result for ID 25 must already be recorded when
                // AddController returns.
                Assert.Contains(seen, r => r.StartsWith("25:PO001|"));
                foreach (byte[] f in new[] { Frame(0x0A0B0C, 0x2A, 55f, badSum: 1), Frame(40961, 0x2A, 21.5f),
                                             Frame(40962, 0x37, 85.25f, 1200f, 0x40) })
                    write(master, f, (IntPtr)f.Length);
                // Polls up to 50 × 100 ms, or 5 s, until three results name 40962: its two
                // temperature values and the DO499 event.
                for (int i = 0; i < 50 && seen.Count(r => r.Contains("|40962|")) < 3; i++) Thread.Sleep(100);
                byte[] split = Frame(40963, 0x2A, 30f);   // arrives in two parts
                // The first 8 bytes go alone and the rest follow 300 ms later, so the manager must
                // hold the partial frame until it completes.
                write(master, split.Take(8).ToArray(), (IntPtr)8);
                Thread.Sleep(300);
                write(master, split.Skip(8).ToArray(), (IntPtr)(split.Length - 8));
                for (int i = 0; i < 50 && !seen.Any(r => r.Contains("|40963|")); i++) Thread.Sleep(100);

                // Keeps each result from its second '|' on: '25:X|Y|40961|...' becomes
                // '|40961|...'.
                string[] got = seen.Select(r => r.Substring(r.IndexOf('|', r.IndexOf('|') + 1))).ToArray();
                Assert.Contains("|40961|TEMPERATURE|0|21.5000", got);
                Assert.Contains("|40962|TEMPERATURE|0|85.2500", got);
                // The 0x37 frame's second float comes out as channel 1, with a thousands
                // separator.
                Assert.Contains("|40962|TEMPERATURE|1|1,200.0000", got);
                Assert.Contains("|40963|TEMPERATURE|0|30.0000", got);
                // Status byte 0x40 is expected to give a DO499 result for 40962, raised with
                // controller ID 0.
                Assert.Contains(seen, r => r.StartsWith("0:DO499|") && r.Contains("|40962|"));
                // 0x0A0B0C prints as 658188, so no result may contain '|658188|'.
                Assert.DoesNotContain(seen, r => r.Contains("|" + 0x0A0B0C + "|"));   // bad checksum: dropped
            }
            finally
            {
                InovonicsManager.Instance.RemoveController(25);
                InovonicsManager.Instance.EventAvailable -= h;
            }
            // Checked after the handler is detached, so the PO003 must have been recorded while
            // RemoveController ran.
            Assert.Contains(seen, r => r.StartsWith("25:PO003|"));
        }
    }
}
