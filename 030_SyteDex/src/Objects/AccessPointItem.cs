/*
 * Leaf of the configuration tree: an access point held under a DoorItem, with no typed children
 * and a flag telling whether it is related to the door.
 */
using System;
using VideoOS.Platform.AccessControl;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Objects
{
    internal class AccessPointItem : ConfigurationItem<DoorItem, Object>
    {

        #region Properties
        internal bool IsRelatedToDoor { get; set; }

        #endregion

        #region Constructors
        /// <summary>
        /// Leaves the inherited string Parent unset and IsRelatedToDoor false. The other
        /// constructor also records parentId and lets the caller set the flag.
        /// </summary>
        internal AccessPointItem(string id, string name, DoorItem parent) : base(id, name, parent)
        {
            IsRelatedToDoor = false;
        }

        internal AccessPointItem(string id, string name, DoorItem parent, string parentId, bool isRelatedToDoor = false) : base(id, name, parent, parentId)
        {
            IsRelatedToDoor = isRelatedToDoor;
        }
        #endregion
    }
}
