/*
 * Controller node whose parent may be a ServerItem or another ControllerItem. It reports its
 * Connected flag to the access control system as an ACState.
 */
using SyteDex.Enums;
using VideoOS.Platform.AccessControl;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Objects
{
    internal class ControllerItem : ConfigurationItem<ConfigurationItem, ConfigurationItem>
    {
        #region Properties
        internal bool Connected { get; set; }
        #endregion

        #region Constructors
        internal ControllerItem(string id, string name, ServerItem parent) : base(id, name, parent) { }
        internal ControllerItem(string id, string name, ControllerItem parent) : base(id, name, parent) { }
        #endregion
        internal ACState State
        {
            get
            {
                var iconKey = Connected ? ACBuiltInIconKeys.ControllerConnected : ACBuiltInIconKeys.ControllerDisconnected;
                var state = Connected ? "ControllerConnected" : "ControllerDisconnected";

                // For example, when Connected is true the state text is "ControllerConnected" with
                // the ControllerConnected icon. When it is false, both switch to the disconnected
                // forms. The last argument is passed as null.
                return new ACState(ID, new string[] { state }, iconKey, null);
            }
        }
    }
}
