// Stand-in for the platform's access-control plug-in types (VideoOS.Platform.AccessControl.*): the base classes that an
// access-control plug-in derives from, the data and element classes it builds, and the built-in keys it names.
// Written from the callers in 030_SyteDex, with only the members they use; plain data holders and events.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using VideoOS.Platform.AccessControl.Elements;

namespace VideoOS.Platform.AccessControl
{
    /// <summary>Icon keys the host knows; the value is the key's own name.</summary>
    public static class ACBuiltInIconKeys
    {
        public const string AccessPoint = "AccessPoint", Command = "Command", Controller = "Controller",
            ControllerConnected = "ControllerConnected", ControllerDisconnected = "ControllerDisconnected", Door = "Door",
            DoorClosed = "DoorClosed", DoorClosedLocked = "DoorClosedLocked", DoorClosedUnlocked = "DoorClosedUnlocked",
            DoorOpen = "DoorOpen", DoorOpenLocked = "DoorOpenLocked", DoorOpenUnlocked = "DoorOpenUnlocked",
            DoorUnknown = "DoorUnknown", Server = "Server", ServerConnected = "ServerConnected", ServerDisconnected = "ServerDisconnected";
    }
}

namespace VideoOS.Platform.AccessControl.TypeCategories
{
    public static class ACBuiltInEventTypeCategories
    {
        public const string AccessRequest = "AccessRequest", Alarm = "Alarm",
            CredentialHolderAccessDenied = "CredentialHolderAccessDenied", CredentialHolderAccessGranted = "CredentialHolderAccessGranted";
    }

    public static class ACBuiltInStateTypeCategories
    {
        public const string DoorStateClosed = "DoorStateClosed", DoorStateLocked = "DoorStateLocked", DoorStateOpen = "DoorStateOpen",
            DoorStateUnlocked = "DoorStateUnlocked",
            ServerStatusConnectionConnected = "ServerStatusConnectionConnected",
            ServerStatusConnectionNotConnected = "ServerStatusConnectionNotConnected", Warning = "Warning";
    }

    public static class ACBuiltInUnitTypeCategories
    {
        public const string AccessPoint = "AccessPoint", Door = "Door";
    }

    public static class ACBuiltInStateProperties
    {
        public const string ServerStatusConnectionMessage = "ServerStatusConnectionMessage";
    }
}

namespace VideoOS.Platform.AccessControl.Elements
{
    using VideoOS.Platform.AccessControl.Plugin;

    /// <summary>One element of a configuration: server, unit, or a type of event, state, command, unit or server.</summary>
    public abstract class ACElement
    {
        protected ACElement(string id, string name, string iconKey, IEnumerable<ACProperty> properties)
        {
            Id = id; Name = name; IconKey = iconKey; Properties = properties ?? new ACProperty[0];
        }
        public string Id { get; }
        public string Name { get; }
        public string IconKey { get; }
        public IEnumerable<ACProperty> Properties { get; }
    }

    public abstract class ACTypeElement : ACElement
    {
        protected ACTypeElement(string id, string name, string iconKey, IEnumerable<ACProperty> properties, IEnumerable<string> categories)
            : base(id, name, iconKey, properties) { Categories = categories ?? new string[0]; }
        public IEnumerable<string> Categories { get; }
    }

    public class ACEventType : ACTypeElement
    {
        public ACEventType(string id, string name, string iconKey, IEnumerable<ACProperty> properties, IEnumerable<string> categories)
            : base(id, name, iconKey, properties, categories) { }
    }

    public class ACStateType : ACTypeElement
    {
        public ACStateType(string id, string name, string iconKey, IEnumerable<ACProperty> properties, IEnumerable<string> categories)
            : base(id, name, iconKey, properties, categories) { }
    }

    public class ACCommandType : ACTypeElement
    {
        public ACCommandType(string id, string name, string iconKey, IEnumerable<ACProperty> properties, IEnumerable<string> categories)
            : base(id, name, iconKey, properties, categories) { }
    }

    /// <summary>A kind of unit, with the ids of the state, command and event types that such a unit has.</summary>
    public class ACUnitType : ACTypeElement
    {
        public ACUnitType(string id, string name, string iconKey, IEnumerable<ACProperty> properties, IEnumerable<string> categories,
            IEnumerable<string> stateTypeIds, IEnumerable<string> commandTypeIds = null, IEnumerable<string> eventTypeIds = null)
            : base(id, name, iconKey, properties, categories)
        {
            StateTypeIds = stateTypeIds ?? new string[0]; CommandTypeIds = commandTypeIds ?? new string[0]; EventTypeIds = eventTypeIds ?? new string[0];
        }
        public IEnumerable<string> StateTypeIds { get; }
        public IEnumerable<string> CommandTypeIds { get; }
        public IEnumerable<string> EventTypeIds { get; }
    }

    public class ACServerType : ACUnitType
    {
        public ACServerType(string id, string name, string iconKey, IEnumerable<ACProperty> properties, IEnumerable<string> categories,
            IEnumerable<string> stateTypeIds) : base(id, name, iconKey, properties, categories, stateTypeIds) { }
    }

    /// <summary>A controller, door, reader or IO point: InstanceTypeId names its ACUnitType, ParentUnitId its parent unit.</summary>
    public class ACUnit : ACElement
    {
        public ACUnit(string id, string name, string iconKey, IEnumerable<ACProperty> properties, string instanceTypeId, string parentUnitId)
            : base(id, name, iconKey, properties) { InstanceTypeId = instanceTypeId; ParentUnitId = parentUnitId; }
        public string InstanceTypeId { get; }
        public string ParentUnitId { get; }
    }

    public class ACServer : ACElement
    {
        public ACServer(string id, string name, string iconKey, IEnumerable<ACProperty> properties, string serverTypeId)
            : base(id, name, iconKey, properties) { ServerTypeId = serverTypeId; }
        public string ServerTypeId { get; }
    }
}

namespace VideoOS.Platform.AccessControl.Plugin
{
    public class ACProperty
    {
        public ACProperty(string key, string value) { Key = key; Value = value; }
        public string Key { get; }
        public string Value { get; }
    }

    /// <summary>A setting the plug-in asks for; the host shows it and hands its value back through SetProperties.</summary>
    public class ACPropertyDefinition
    {
        public ACPropertyDefinition(string key, string displayName, string defaultValue, int order, bool hidden, string description,
            string valueType, IEnumerable<ACProperty> options)
        {
            Key = key; DisplayName = displayName; DefaultValue = defaultValue; Order = order; Hidden = hidden;
            Description = description; ValueType = valueType; Options = options;
        }
        public string Key { get; }
        public string DisplayName { get; }
        public string DefaultValue { get; }
        public int Order { get; }
        public bool Hidden { get; }
        public string Description { get; }
        public string ValueType { get; }
        public IEnumerable<ACProperty> Options { get; }
    }

    /// <summary>Empty = valid; otherwise the key of the failing property and why.</summary>
    public class ACPropertyValidationResult
    {
        public ACPropertyValidationResult() { IsValid = true; }
        public ACPropertyValidationResult(string key, string message) { Key = key; Message = message; }
        public bool IsValid { get; }
        public string Key { get; }
        public string Message { get; }
    }

    /// <summary>
    /// ACCategoryInfo has no members in this stub, so it carries no category data, unlike the
    /// platform's class of the same name, which describes a category.
    /// </summary>
    public class ACCategoryInfo { }

    /// <summary>
    /// ACIconInfo is also empty here and holds neither an icon key nor an image, unlike the
    /// platform's class, which pairs a key with its image.
    /// </summary>
    public class ACIconInfo { }

    public class ACCommandResult
    {
        public ACCommandResult(bool success, string message = null) { Success = success; Message = message; }
        public bool Success { get; }
        public string Message { get; }
    }

    public class ACState
    {
        public ACState(string sourceId, string[] stateTypeIds, string iconKey, IEnumerable<ACProperty> properties)
        {
            SourceId = sourceId; StateTypeIds = stateTypeIds; IconKey = iconKey; Properties = properties;
        }
        public string SourceId { get; }
        public string[] StateTypeIds { get; }
        public string IconKey { get; }
        public IEnumerable<ACProperty> Properties { get; }
    }

    public class ACEvent
    {
        public ACEvent(string id, string eventTypeId, string sourceId, DateTime timestampUtc, string header, string message,
            IEnumerable<string> credentialHolderIds, IEnumerable<string> relatedSourceIds, IEnumerable<ACProperty> properties)
        {
            Id = id; EventTypeId = eventTypeId; SourceId = sourceId; TimestampUtc = timestampUtc; Header = header; Message = message;
            CredentialHolderIds = credentialHolderIds; RelatedSourceIds = relatedSourceIds; Properties = properties;
        }
        public string Id { get; }
        public string EventTypeId { get; }
        public string SourceId { get; }
        public DateTime TimestampUtc { get; }
        public string Header { get; }
        public string Message { get; }
        public IEnumerable<string> CredentialHolderIds { get; }
        public IEnumerable<string> RelatedSourceIds { get; }
        public IEnumerable<ACProperty> Properties { get; }
    }

    public class ACCredentialHolder
    {
        public ACCredentialHolder(string id, string name, string[] credentialHolderRoles, Image image, IEnumerable<ACProperty> properties)
        {
            Id = id; Name = name; CredentialHolderRoles = credentialHolderRoles; Image = image; Properties = properties;
        }
        public string Id { get; }
        public string Name { get; }
        public string[] CredentialHolderRoles { get; }
        public Image Image { get; }
        public IEnumerable<ACProperty> Properties { get; }
    }

    public class ACCredentialHolderSearchResult
    {
        public ACCredentialHolderSearchResult(string id, string name, string[] credentialHolderRoles)
        {
            Id = id; Name = name; CredentialHolderRoles = credentialHolderRoles;
        }
        public string Id { get; }
        public string Name { get; }
        public string[] CredentialHolderRoles { get; }
    }

    public class ACCredentialHolderSearchResults
    {
        public ACCredentialHolderSearchResults(ACCredentialHolderSearchResult[] results, bool searchLimitExceeded)
        {
            Results = results; SearchLimitExceeded = searchLimitExceeded;
        }
        public ACCredentialHolderSearchResult[] Results { get; }
        public bool SearchLimitExceeded { get; }
    }

    public enum ACExternalCommandTypes { OpenUrlInExternalBrowser }

    public class ACExternalCommand
    {
        public ACExternalCommand(string name, string target, ACExternalCommandTypes type, int order)
        {
            Name = name; Target = target; Type = type; Order = order;
        }
        public string Name { get; }
        public string Target { get; }
        public ACExternalCommandTypes Type { get; }
        public int Order { get; }
    }

    /// <summary>The plug-in's whole configuration: its server element and every other element.</summary>
    public class ACConfiguration
    {
        private ACConfiguration(DateTime createdUtc, List<ACElement> elements)
        {
            CreatedUtc = createdUtc; ACElements = elements; ACServer = elements.OfType<ACServer>().FirstOrDefault();
        }
        public static ACConfiguration CreateACConfiguration(DateTime createdUtc, IEnumerable<ACElement> elements)
        {
            return new ACConfiguration(createdUtc, new List<ACElement>(elements));
        }
        public DateTime CreatedUtc { get; }
        public ACServer ACServer { get; }
        public IEnumerable<ACElement> ACElements { get; }
    }

    /// <summary>Progress of a fetch (0..1 with a message), or its end carrying the fetched configuration.</summary>
    public class ACFetchConfigurationStatusChangedEventArgs : EventArgs
    {
        public ACFetchConfigurationStatusChangedEventArgs(double progress, string message) { Progress = progress; Message = message; }
        public ACFetchConfigurationStatusChangedEventArgs(ACConfiguration configuration) { Progress = 1; Configuration = configuration; }
        public double Progress { get; }
        public string Message { get; }
        public ACConfiguration Configuration { get; }
    }

    /// <summary>The host's entry into a plug-in assembly; ACPlugins is read after Init.</summary>
    public abstract class ACPluginDefinition
    {
        public abstract Guid Id { get; }
        public abstract string Name { get; }
        public abstract string Manufacturer { get; }
        public abstract string VersionString { get; }
        public abstract List<ACPlugin> ACPlugins { get; }
        public abstract void Init();
        public abstract void Close();
    }

    public abstract class ACPlugin
    {
        public abstract Guid Id { get; }
        public abstract string Name { get; }
        public abstract Version Version { get; }
        public abstract string VersionText { get; }
        public abstract Image Icon { get; }
        public abstract void Init();
        public abstract void Close();
        public abstract IEnumerable<ACIconInfo> GetIcons();
        public abstract IEnumerable<ACCategoryInfo> GetCategories();
        public abstract IEnumerable<ACPropertyDefinition> GetPropertyDefinitions();
        public abstract ACPropertyValidationResult ValidateProperties(IEnumerable<ACProperty> properties);
        public abstract ACSystem GenerateAccessControlSystem();
    }

    /// <summary>One configured access-control system; the host calls Init, SetProperties, then the managers.</summary>
    public abstract class ACSystem
    {
        public abstract ACConnectionManager ConnectionManager { get; }
        public abstract ACConfigurationManager ConfigurationManager { get; }
        public abstract ACCredentialHolderManager CredentialHolderManager { get; }
        public abstract ACCommandManager CommandManager { get; }
        public abstract ACStateManager StateManager { get; }
        public abstract ACEventManager EventManager { get; }
        public abstract IEnumerable<ACExternalCommand> ExternalCommands { get; }
        public abstract void Init(ACConfiguration configuration);
        public abstract void Close();
        public abstract void SetProperties(IEnumerable<ACProperty> properties);
    }

    public abstract class ACConnectionManager
    {
        public abstract void Connect();
        public abstract void Disconnect();
    }

    public abstract class ACConfigurationManager
    {
        public event EventHandler<ACFetchConfigurationStatusChangedEventArgs> FetchConfigurationStatusChanged;
        public abstract void ApplyConfiguration(ACConfiguration configuration);
        public abstract void StartFetchConfiguration();
        public abstract void CancelFetchConfiguration();
        protected void FireFetchConfigurationStatusChanged(ACFetchConfigurationStatusChangedEventArgs e)
        {
            FetchConfigurationStatusChanged?.Invoke(this, e);
        }
    }

    public abstract class ACCommandManager
    {
        public abstract ACCommandResult ExecuteCommand(string operationableInstanceId, string commandTypeId);
    }

    public abstract class ACStateManager
    {
        public event Action<IEnumerable<ACState>> StatesChanged;
        public abstract IEnumerable<ACState> GetStates(IEnumerable<string> operationableInstanceIds);
        protected void FireStatesChanged(IEnumerable<ACState> states) { StatesChanged?.Invoke(states); }
    }

    public abstract class ACEventManager
    {
        public event Action<IEnumerable<ACEvent>> EventsOccurred;
        protected void FireEventsOccurred(IEnumerable<ACEvent> events) { EventsOccurred?.Invoke(events); }
    }

    public abstract class ACCredentialHolderManager
    {
        public event Action<IEnumerable<ACCredentialHolder>> CredentialHoldersChanged;
        public abstract bool CredentialHolderImageOverrideEnabled { get; }
        public abstract bool CredentialHolderSearchSupported { get; }
        public abstract ACCredentialHolder GetCredentialHolder(string credentialHolderId);
        public abstract ACCredentialHolderSearchResults SearchCredentialHolders(string searchString, int searchLimit);
        protected void FireCredentialHoldersChanged(IEnumerable<ACCredentialHolder> holders) { CredentialHoldersChanged?.Invoke(holders); }
    }
}
