/*
 * Plugin definition that reports the integration's identity, manufacturer and version to the
 * VideoOS platform. It holds the SyteDexPlugin instance, which Init adds and Close removes.
 */
extern alias VideoOS_Platform;
using System;
using System.Collections.Generic;
using System.Globalization;
using VideoOS.Platform.AccessControl.Plugin;
using SyteDex.Plugin;
using VideoOS.Platform.Background;
using VideoOS.Platform.Client;
using VideoOS.Platform.UI;

namespace SyteDex
{
    public class SyteDexACPluginDefinition : ACPluginDefinition
    {
        private List<ACPlugin> _accessControlPlugins = new List<ACPlugin>();

        /// <summary>
        /// Identity of the definition, separate from the plugin's own Id.
        /// </summary>
        public override Guid Id => new Guid("a2d64196-30b8-40ec-8628-3d837ec13781");

        public override string Name => "DraroNex Milestone ACM";

        public override string Manufacturer => "JALBELIX Corporation";

        public override string VersionString
        {
            get
            {
                int revision;
                // Same rule as SyteDexPlugin.VersionText: revisions 1 to 26 add a letter, so
                // Revision "0" reports "1.2".
                if (!int.TryParse(AssemblyInfo.Revision, out revision) || revision <= 0 || revision >= 27)
                {
                    return string.Format(CultureInfo.InvariantCulture, "{0}.{1}", AssemblyInfo.Major, AssemblyInfo.Minor);
                }
                return string.Format(CultureInfo.InvariantCulture, "{0}.{1}{2}", AssemblyInfo.Major, AssemblyInfo.Minor, (char)('a' + revision - 1));
            }
        }

        public override List<ACPlugin> ACPlugins => _accessControlPlugins;

        public override void Init()
        {
            // Each Init call appends another plugin without clearing the list, so every Init needs
            // a matching Close.
            _accessControlPlugins.Add(new SyteDexPlugin());
        }

        public override void Close()
        {
            _accessControlPlugins.Clear();
        }
    }
}
