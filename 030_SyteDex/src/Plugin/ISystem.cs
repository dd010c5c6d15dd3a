using SyteDex.Managers;

namespace SyteDex.Plugin
{
    /// <summary>
    /// A 'bundle' of the six Manager objects of the plugin.
    /// </summary>
    internal interface ISystem
    {
        SyteDexCommandManager CommandManager { get; }
        SyteDexConfigurationManager ConfigurationManager { get; }
        SyteDexConnectionManager ConnectionManager { get; }
        SyteDexCredentialHolderManager CredentialHolderManager { get; }
        SyteDexEventManager EventManager { get; }
        SyteDexStateManager StateManager { get; }

    }




}
