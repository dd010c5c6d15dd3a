// Stand-in for the host program (the event server) that loads an access-control plug-in; the real host is not rebuilt.
// It loads the plug-in assembly, creates its ACPluginDefinition, Init, then per ACPlugin: Init, GenerateAccessControlSystem,
// system Init, SetProperties (definition defaults overridden by the given values), Connect; it records what the managers
// report, hands a fetched configuration back through ApplyConfiguration, and closes everything on Dispose.
// Start: mono VideoOS.Platform.exe <plug-in.dll> [key=value ...]   (e.g. address=127.0.0.1 port=5000)
// or the management-server stand-in: mono VideoOS.Platform.exe --vms <port> <user> <password> <camera name>...
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using VideoOS.Platform.AccessControl.Plugin;

namespace VideoOS.Platform.AccessControl.Host
{
    public sealed class ACPluginHost : IDisposable
    {
        public ACPluginDefinition Definition { get; private set; }
        public ACPlugin Plugin { get; private set; }
        public ACSystem System { get; private set; }
        public ACConfiguration Configuration { get; private set; }
        public List<ACEvent> Events { get; } = new List<ACEvent>();
        public List<ACState> States { get; } = new List<ACState>();
        /// <summary>Exceptions thrown by the plug-in's calls; the host logs them and goes on.</summary>
        public List<Exception> Errors { get; } = new List<Exception>();

        public static ACPluginHost Load(string pluginPath, IDictionary<string, string> properties, ACConfiguration stored = null)
        {
            var host = new ACPluginHost();
            Type type = Assembly.LoadFrom(pluginPath).GetTypes()
                .First(t => typeof(ACPluginDefinition).IsAssignableFrom(t) && !t.IsAbstract);
            host.Definition = (ACPluginDefinition)Activator.CreateInstance(type);
            host.Definition.Init();
            host.Plugin = host.Definition.ACPlugins.First();
            host.Plugin.Init();
            host.System = host.Plugin.GenerateAccessControlSystem();
            host.Call("Init", () => host.System.Init(stored));

            host.System.StateManager.StatesChanged += s => { lock (host.States) host.States.AddRange(s); };
            host.System.EventManager.EventsOccurred += e => { lock (host.Events) host.Events.AddRange(e); };
            host.System.ConfigurationManager.FetchConfigurationStatusChanged += host.OnFetchStatus;

            var values = host.Plugin.GetPropertyDefinitions().Select(d => new ACProperty(d.Key,
                properties != null && properties.ContainsKey(d.Key) ? properties[d.Key] : d.DefaultValue)).ToList();
            ACPropertyValidationResult valid = host.Plugin.ValidateProperties(values);
            if (!valid.IsValid) throw new ArgumentException(valid.Message, valid.Key);
            host.Call("SetProperties", () => host.System.SetProperties(values));
            host.Call("Connect", () => host.System.ConnectionManager.Connect());
            return host;
        }

        /// <summary>Asks the plug-in for its configuration and waits until it arrives; null on timeout.</summary>
        public ACConfiguration FetchConfiguration(int timeoutMs)
        {
            Configuration = null;
            Call("StartFetchConfiguration", () => System.ConfigurationManager.StartFetchConfiguration());
            WaitFor(() => Configuration != null, timeoutMs);
            return Configuration;
        }

        private void OnFetchStatus(object sender, ACFetchConfigurationStatusChangedEventArgs e)
        {
            EnvironmentManager.Instance.Log(false, "Host", string.Format("fetch {0:P0} {1}", e.Progress, e.Message));
            if (e.Configuration == null) return;
            Call("ApplyConfiguration", () => System.ConfigurationManager.ApplyConfiguration(e.Configuration));
            Configuration = e.Configuration;
        }

        public static bool WaitFor(Func<bool> condition, int timeoutMs)
        {
            DateTime end = DateTime.Now.AddMilliseconds(timeoutMs);
            while (!condition())
            {
                if (DateTime.Now > end) return false;
                Thread.Sleep(50);
            }
            return true;
        }

        private void Call(string name, Action call)
        {
            try { call(); }
            catch (Exception ex)
            {
                lock (Errors) Errors.Add(ex);
                EnvironmentManager.Instance.Log(true, "Host", name + ": " + ex);
            }
        }

        public void Dispose()
        {
            if (System != null)
            {
                Call("Disconnect", () => System.ConnectionManager.Disconnect());
                Call("Close", () => System.Close());
            }
            Plugin?.Close();
            Definition?.Close();
        }

        public static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("usage: VideoOS.Platform.exe <plug-in.dll> [key=value ...]");
                return 1;
            }
            if (args[0] == "--vms") return SDK.VmsStandIn.Run(args);
            var props = args.Skip(1).Select(a => a.Split(new[] { '=' }, 2)).Where(p => p.Length == 2).ToDictionary(p => p[0], p => p[1]);
            using (var host = Load(args[0], props))
            {
                host.System.StateManager.StatesChanged += s => { foreach (var x in s) Console.WriteLine("state {0}: {1}", x.SourceId, string.Join(",", x.StateTypeIds)); };
                host.System.EventManager.EventsOccurred += e => { foreach (var x in e) Console.WriteLine("event {0} at {1}: {2}", x.EventTypeId, x.SourceId, x.Message); };
                Console.WriteLine("{0} {1} loaded; fetching configuration", host.Definition.Name, host.Definition.VersionString);
                var config = host.FetchConfiguration(60000);
                foreach (var el in config?.ACElements.OfType<Elements.ACUnit>() ?? Enumerable.Empty<Elements.ACUnit>())
                    Console.WriteLine("unit {0} ({1}) {2} under {3}", el.Id, el.InstanceTypeId, el.Name, el.ParentUnitId);
                Console.WriteLine("Press Enter to stop.");
                Console.ReadLine();
            }
            return 0;
        }
    }
}
