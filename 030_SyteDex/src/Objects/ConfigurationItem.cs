/*
 * Base types for the configuration tree. The plain class holds an ID, a name and a parent ID
 * string. The generic class adds a typed Parent reference and a Children list, so servers,
 * controllers, doors and access points can link to one another.
 */
using SyteDex.Enums;
using System.Collections.Generic;
using VideoOS.Platform.AccessControl;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Objects
{
    internal abstract class ConfigurationItem
    {
        #region Properties
        internal string ID { get; set; }
        internal string Name { get; set; }
        internal string Parent { get; set; }
        #endregion

        #region Constructors
        internal ConfigurationItem(string id, string name, string parent)
        {
            ID = id;
            Name = name;
            Parent = parent;
        }
        /// <summary>
        /// Parent stays null with this constructor.
        /// </summary>
        internal ConfigurationItem(string id, string name)
        {
            ID = id;
            Name = name;
        }
        #endregion
    }

    internal abstract class ConfigurationItem<TParent, TChild> : ConfigurationItem
    {
        #region Properties
        /// <summary>
        /// Hides the base string Parent, so the parent's ID string can only be read through a
        /// reference typed as the non-generic ConfigurationItem.
        /// </summary>
        internal TParent Parent { get; private set; }
        internal List<TChild> Children { get; private set; }
        #endregion

        #region Constructors
        /// <summary>
        /// Children always starts empty. Only the four-argument constructor also fills the
        /// inherited parent ID string.
        /// </summary>
        internal ConfigurationItem(string id, string name, TParent parent) : base(id, name)
        {
            Parent = parent;
            Children = new List<TChild>();
        }
        internal ConfigurationItem(string id, string name, TParent parent, string parentId) : base(id, name, parentId)
        {
            Parent = parent;
            Children = new List<TChild>();
        }
        #endregion
    }
}
