using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using VideoOS.Platform.AccessControl.Elements;
using VideoOS.Platform.AccessControl.Host;
using VideoOS.Platform.AccessControl.Plugin;
using Xunit;

namespace CSharpTests.Part030
{
    /// <summary>The plug-in loaded by the host stand-in, connected to the test peer, credential cache filled, configuration fetched.</summary>
    public sealed class SyteDexHostFixture : IDisposable
    {
        /// <summary>
        /// Created as a field initialiser, so the peer is already listening when the constructor
        /// passes its port to the plug-in.
        /// </summary>
        internal readonly AcmPeer Peer = new AcmPeer();
        public readonly ACPluginHost Host;
        public readonly ACConfiguration Configuration;

        public SyteDexHostFixture()
        {
            using (var bmp = new Bitmap(2, 2))
            using (var ms = new MemoryStream())
            {
                bmp.Save(ms, ImageFormat.Png);
                // The photo travels as text inside a '|'-separated frame, so it is base64-encoded.
                Peer.Photo = Convert.ToBase64String(ms.ToArray());
            }
            Host = ACPluginHost.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyteDex.dll"),
                new Dictionary<string, string> { { "address", "127.0.0.1" }, { "port", Peer.Port.ToString() } });
            // The link's start-up requests (RC600 ... RC601) and the holder cache come before the host fetches the configuration.
            ACPluginHost.WaitFor(() => Host.System.CredentialHolderManager.GetCredentialHolder("42") != null, 30000);
            Configuration = Host.FetchConfiguration(20000);
        }

        public void Dispose()
        {
            Host.Dispose();
            Peer.Dispose();
        }
    }

    public class SyteDexPluginTests : IClassFixture<SyteDexHostFixture>
    {
        readonly SyteDexHostFixture _f;
        public SyteDexPluginTests(SyteDexHostFixture f) { _f = f; }

        [Fact]
        public void FetchConfiguration_BuildsControllersDoorsReadersAndIO()
        {
            Assert.NotNull(_f.Configuration);
            var units = _f.Configuration.ACElements.OfType<ACUnit>().Select(u => u.Id + ":" + u.InstanceTypeId + ":" + u.ParentUnitId);
            // Equal also checks order; the reader, input and output are each expected under door
            // 1.1.D1, which is named in the last field of their frames.
            Assert.Equal(new[] { "1:Controller:", "1.1:SubController:1", "1.1.D1:Door:1.1", "1.1.R1:Reader:1.1.D1", "1.1.I1:Input:1.1.D1", "1.1.O1:Output:1.1.D1" }, units);
            Assert.Equal("Jalbelix Corporation Access Control System @ 127.0.0.1", _f.Configuration.ACServer.Name);
        }

        [Fact]
        public void DoorCommand_IsSentToTheDoorsReader()
        {
            Assert.True(_f.Host.System.CommandManager.ExecuteCommand("1.1.D1", "MomentaryUnlock").Success);
            Assert.True(ACPluginHost.WaitFor(() => _f.Peer.Received("RC012").Any(), 5000));
            // Field 1 of the frame is the time, so Skip(2) starts at the reader; a command on the
            // door is expected to go out addressed to the door's reader.
            Assert.Equal(new[] { "1.1.R1", "DOOR", "admin" }, _f.Peer.Received("RC012")[0].Split('|').Skip(2).Take(3));
        }

        [Fact]
        public void AccessEvent_BecomesACEventOnTheDoor_AndIsAcknowledged()
        {
            // Card 12345 is the card the peer gives holder 42, and 7001 is the number the plug-in
            // is expected to echo as field 3 of an ACKEVENT frame.
            _f.Peer.Send("RO001|{0}|1.1.R1||12345||7001|");
            Assert.True(ACPluginHost.WaitFor(() => _f.Host.Events.Any(e => e.EventTypeId == "RO001"), 5000));
            ACEvent ev = _f.Host.Events.First(e => e.EventTypeId == "RO001");
            Assert.Equal("1.1.D1", ev.SourceId);
            Assert.Equal(new[] { "42" }, ev.CredentialHolderIds);
            Assert.True(ACPluginHost.WaitFor(() => _f.Peer.Received("ACKEVENT").Any(a => a.Split('|')[3] == "7001"), 5000));
        }

        [Fact]
        public void DoorStateFrame_UpdatesTheDoorsState()
        {
            // The frame has the same shape as the door's configuration frame, with 11 in the state
            // field instead of 0.
            _f.Peer.Send("RR003|{0}|1.1|1.1.D1|Front Door|11|1.1.D1|");
            Assert.True(ACPluginHost.WaitFor(() => _f.Host.States.ToArray().Any(s => s.SourceId == "1.1.D1"), 5000));
            ACState state = _f.Host.System.StateManager.GetStates(new[] { "1.1.D1" }).Single();
            Assert.Equal(new[] { "DoorStateOpen", "LockStateUnlocked" }, state.StateTypeIds);
        }

        [Fact]
        public void EmptyServerAddress_IsRefused()
        {
            // An address of only whitespace fails validation, and Key names the property that
            // failed.
            ACPropertyValidationResult result = _f.Host.Plugin.ValidateProperties(new[] { new ACProperty("address", " "), new ACProperty("port", "5000") });
            Assert.False(result.IsValid);
            Assert.Equal("address", result.Key);
        }

        [Fact]
        public void CredentialHolderSearch_FindsTheHolderWithPhoto()
        {
            // Reversed, mixed-case words still match, and one holder against a limit of 10 does
            // not exceed that limit.
            ACCredentialHolderSearchResults found = _f.Host.System.CredentialHolderManager.SearchCredentialHolders("doe JANE", 10);
            Assert.Equal("42:Jane Doe", string.Join(",", found.Results.Select(r => r.Id + ":" + r.Name)));
            Assert.False(found.SearchLimitExceeded);
            Assert.NotNull(_f.Host.System.CredentialHolderManager.GetCredentialHolder("42").Image);
        }
    }
}
