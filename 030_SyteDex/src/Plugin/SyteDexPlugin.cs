/*
 * Describes the access control plugin to the VideoOS platform: its fixed identity, version text,
 * configurable properties and their validation, plus the factory that creates a SyteDexSystem.
 * Init fills the property definitions the platform offers for configuration, ValidateProperties
 * checks entered values against them, and Close empties all three lists. Icons and categories are
 * never filled here, so their getters return empty collections.
 */
extern alias VideoOS_Platform;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using VideoOS.Platform.AccessControl.Elements;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Plugin
{
    public class SyteDexPlugin : ACPlugin
    {
        /// <summary>
        /// A new Guid is built on each read, but it always has the same value.
        /// </summary>
        public override Guid Id { get { return new Guid("ce05b5ec-dc76-43d8-9824-879d483e5ec5"); } }
        public override string Name { get { return "SyteDex"; } }

        public override Version Version { get { return new Version(AssemblyInfo.Version); } }

        public override string VersionText
        {
            get
            {
                int revision;
                // Revisions 1 to 26 become a letter suffix: revision 1 gives "1.2a" and revision 3
                // gives "1.2c". Zero, negative values, 27 or more, and non-numeric text drop the
                // suffix, so the current Revision "0" gives "1.2".
                if (!int.TryParse(AssemblyInfo.Revision, out revision) || revision <= 0 || revision >= 27)
                {
                    return string.Format(CultureInfo.InvariantCulture, "{0}.{1}", AssemblyInfo.Major, AssemblyInfo.Minor);
                }
                return string.Format(CultureInfo.InvariantCulture, "{0}.{1}{2}", AssemblyInfo.Major, AssemblyInfo.Minor, (char)('a' + revision - 1));
            }
        }

        public override Image Icon { get { return null; } }

        /// <summary>
        /// Definitions, categories and icons are handed to the platform as read-only wrappers over
        /// these lists.
        /// </summary>
        private List<ACPropertyDefinition> _propertyDefinitions = new List<ACPropertyDefinition>();
        private List<ACCategoryInfo> _categories = new List<ACCategoryInfo>();
        private List<ACIconInfo> _icons = new List<ACIconInfo>();
        /// <summary>
        /// These keys are lowercase and must match the cases in SyteDexSystem.SetProperties,
        /// or the values entered in the UI are ignored.
        /// </summary>
        public override void Init()
        {
            // Replacing the list instead of appending keeps repeated Init calls from duplicating
            // the definitions.
            _propertyDefinitions = new List<ACPropertyDefinition>();

            // Registers the three keys that SyteDexSystem.SetProperties handles, each with a
            // label, a default text and a type name.
            _propertyDefinitions.Add(new ACPropertyDefinition("address", "Server Address", "localhost", 0, false, "", "StringType", new List<ACProperty>()));
            _propertyDefinitions.Add(new ACPropertyDefinition("port", "Server Port", "5000", 0, false, "", "IntType", new List<ACProperty>()));
            _propertyDefinitions.Add(new ACPropertyDefinition("debug", "Debug Messages", "false", 0, false, "", "BoolType", new List<ACProperty>()));
        }

        public override void Close()
        {
            _propertyDefinitions.Clear();
            _categories.Clear();
            _icons.Clear();
        }

        public override IEnumerable<ACIconInfo> GetIcons()
        {
            // ReadOnlyCollection wraps the live list, so later changes made by Init or Close show
            // through an earlier returned collection.
            return new System.Collections.ObjectModel.ReadOnlyCollection<ACIconInfo>(_icons);
        }

        public override IEnumerable<ACCategoryInfo> GetCategories()
        {
            return new System.Collections.ObjectModel.ReadOnlyCollection<ACCategoryInfo>(_categories);
        }

        public override IEnumerable<ACPropertyDefinition> GetPropertyDefinitions()
        {
            return new System.Collections.ObjectModel.ReadOnlyCollection<ACPropertyDefinition>(_propertyDefinitions);
        }

        public override ACPropertyValidationResult ValidateProperties(IEnumerable<ACProperty> properties)
        {
            // For each incoming property, its definition is found by exact, case-sensitive key;
            // properties with no definition are skipped. The method returns at the first failure,
            // so at most one error is reported per call.
            foreach (var p in properties)
            {
                ACPropertyDefinition definition = default(ACPropertyDefinition);
                // If a key appeared twice, the last matching definition would win.
                foreach (var item in _propertyDefinitions)
                {
                    if (item.Key.Equals(p.Key))
                        definition = item;
                }

                if (definition != null)
                {
                    /*NOT IN USE*/
                    switch (p.Key)
                    {
                        // Cases must match the lowercase keys defined in Init.
                        case "address":
                            {
                                // Empty or whitespace-only text fails. The message is the
                                // definition's DisplayName followed by " cannot be empty.".
                                if (string.IsNullOrWhiteSpace(p.Value))
                                {
                                    return new ACPropertyValidationResult(p.Key, definition.DisplayName + " cannot be empty.");
                                }
                                break;
                            }
                        case "Username":
                            {
                                if (string.IsNullOrWhiteSpace(p.Value))
                                {
                                    return new ACPropertyValidationResult(p.Key, definition.DisplayName + " cannot be empty.");
                                }
                                break;
                            }
                    }
                }
            }
            // Reached only when no checked property failed.
            return new ACPropertyValidationResult();
        }

        public override ACSystem GenerateAccessControlSystem()
        {
            // Each call returns a new SyteDexSystem whose managers do not exist until its Init has
            // run.
            return new SyteDexSystem();
        }
    }
}
