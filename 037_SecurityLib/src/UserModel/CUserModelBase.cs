using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Seer.BaseLibCS.Graph;
using Seer.BaseLibCS;
using SecurityLib;

namespace UserModel
{
  /// <summary>
  /// Provides a base class for all browsable (displayable / selectable) user model objects implementing the specialed
  /// <see cref="IDirectedGraphNode"/> interface.
  /// </summary>
  public abstract class CUserModelBase : IDirectedGraphNode, IEquatable<IDirectedGraphNode>, IDisposable, ISecureResource, ISecurityObject
  {
    /// <summary>Event which is fired when a property on this instance is changed.</summary>
    public event EventHandler<ValueChangedEventArgs<Object>> PropertyChanged = (o, e) => { };

    #region Fields
    protected CUserManagerBase m_userManager;
    protected Guid m_id = Guid.Empty;
    protected string m_sName = string.Empty;
    protected string m_sDescription = string.Empty;
    protected string m_sActiveDirectoryId = string.Empty;
    private Object _logLock = new Object();
    #endregion

    #region Constructors
    /// <summary>Creates a new <see cref="CUserModelBase"/> with a new <see cref="Guid"/> for <see cref="CUserModelBase.ID"/>.</summary>
    internal CUserModelBase(string sName, string sDescription, CUserManagerBase userManager)
      : this(Guid.NewGuid(), sName, sDescription, userManager)
    {

    }

    /// <summary>Creates a new <see cref="CUserModelBase"/> owned by the specified <paramref name="userManager"/>.</summary>
    internal CUserModelBase(CUserManagerBase userManager)
    {
      this.m_userManager = userManager;
    }

    /// <summary>Creates a new <see cref="CUserModelBase"/> with specified <paramref name="id"/>, <paramref name="sName"/> and
    /// <paramref name="sDescription"/>.</summary>
    internal CUserModelBase(Guid id, string sName, string sDescription, CUserManagerBase userManager)
      : this(userManager)
    {
      this.m_id = id;
      this.m_sName = sName;
      this.m_sDescription = sDescription;
    }
    #endregion

    /// <summary>Invokes the <see cref="PropertyChanged"/> event.</summary>
    /// <param name="previousValue">The previous value of the property that changed.</param>
    /// <param name="newValue">The new value of the property that changed.</param>
    /// <param name="propertyName">The name of the property that changed.</param>
    protected virtual void OnPropertyChanged(object previousValue, object newValue, string propertyName)
    {
      // The event starts with an empty handler, so it is never null and needs no null check.
      this.PropertyChanged(
        this, 
        new ValueChangedEventArgs<Object>(previousValue, newValue, propertyName));
    }

    #region Properties
    /// <summary>
    /// Retrieves a list of all objects descended from this object in the user model graph,
    /// whether direct or indirect (through groups).
    /// </summary>
    public abstract ReadOnlyCollection<ISecurityObject> Descendants { get; }

    /// <summary>
    /// Retrieves a list of all objects directly in the subgraph of this object in
    /// the user model graph (direct members).
    /// </summary>
    public abstract ReadOnlyCollection<ISecurityObject> Children { get; }

    /// <summary>
    /// Gets an object ancestor collection.
    /// </summary>
    public virtual ReadOnlyCollection<ISecurityObject> Ancestors
    {
      get
      {
        // The false argument leaves out the Everyone group, unlike ImmediateParents, which passes
        // true.
        CUserGroupBase[] parents = this.m_userManager.GetMembership(this, false);
        List<ISecurityObject> groups = new List<ISecurityObject>();
        foreach (var group in parents)
        {
          groups.Add(group);
        }

        return groups.AsReadOnly();
      }
    }

    /// <summary>
    /// Retrieves a list of all objects in the graph to which <b>this</b> object belongs directly.
    /// </summary>
    /// <remarks>Even though per the definition of <see cref="ISecurityObject.Parents"/> we must return a read
    /// only collection, we don't need to do this to <b>all</b> of our members.  We can simply upcast to
    /// ReadOnlyCollection&lt;CUserGroupBase&gt;.  The dynamics of this code actually depend on this being the case; when
    /// we cast back to a ReadOnlyCollection&lt;CUserGroupBase&gt; we need to still get objects that behave as readonly
    /// collections.</remarks>
    public virtual ReadOnlyCollection<ISecurityObject> Parents
    {
      get
      {
        List<CUserGroupBase> groups = new List<CUserGroupBase>(this.ImmediateParents);

        // The list is built from user groups and upcast, so a caller can cast it back to a
        // user-group collection and still get read-only behaviour, as the remarks describe.
        return groups.ConvertAll<ISecurityObject>(userGroup => userGroup).AsReadOnly();
      }
    }

    /// <summary>Gets the user group parents associated with the current entity.</summary>
    /// <remarks>This list does not contain the <c>Everyone</c> group.</remarks>
    public virtual CUserGroupBase[] ImmediateParents
    {
      // Calls the user manager every time with no caching, so each read returns a fresh array.
      get { return this.m_userManager.GetMembership(this, true); }
    }
    #endregion

    /// <summary>Gets the <see cref="IDirectedGraphNode.ID"/> of the current <see cref="IDirectedGraphNode"/>.</summary>
    public virtual Guid SecurityId
    {
      get { return m_id; }
    }

    /// <summary>Gets the <see cref="IDirectedGraphNode.ID"/> of the current <see cref="IDirectedGraphNode"/>.</summary>
    public virtual Guid ID
    {
      get { return m_id; }
    }

    /// <summary>Gets the unique object name / caption / description of the current <see cref="IDirectedGraphNode"/>.</summary>
    public virtual string Name
    {
      // The event fires even when the value is unchanged, unlike the CUserBase override.
      set
      {
        this.OnPropertyChanged(m_sName, value, "Name");
        m_sName = value;
      }
      get { return m_sName; }
    }

    /// <summary>Gets or sets the description (non unique) of the current <see cref="IDirectedGraphNode"/>.</summary>
    /// <remarks>
    /// This property is not universal to all derived user model object types.  Therefore, its behavior may vary
    /// from type to type.
    /// </remarks>
    public virtual string Description
    {
      set
      {
        this.OnPropertyChanged(m_sDescription, value, "Description");
        m_sDescription = value;
      }
      get { return m_sDescription; }
    }

    public abstract List<PropertyDifference> GetDifferences(CUserModelBase member);

    /// <summary>Gets the image index that will be used to display this object in a list,
    /// tree node, or other control.</summary>
    public abstract int ImageIndex
    {
      get;
    }

    #region IEquatable<IDirectedGraphNode>
    /// <summary>Indicates whether the current object is the same as another
    /// object of the same type.</summary>
    public bool Equals(IDirectedGraphNode other)
    {
      // Compares by ID only; a null argument throws.
      return (this.ID == other.ID);
    }
    #endregion

    #region Object Overrides
    public override string ToString()
    {
      return Name;
    }

    /// <summary>
    /// Any security object with the same SecurityId is equal, whatever its concrete type;
    /// GetHashCode uses the same id to stay consistent with this.
    /// </summary>
    public override bool Equals(object obj)
    {
      ISecurityObject o = obj as ISecurityObject;
      if (o != null)
      {
        return (o.SecurityId == this.SecurityId);
      }

      return base.Equals(obj);
    }

    public override int GetHashCode()
    {
      return this.SecurityId.GetHashCode();
    }

    #endregion

    #region ISecureResource
    /// <summary>Gets a collection of the groups to which the current resource belongs.</summary>
    public ICollection<IDirectedGraphNode> DirectParents
    {
      get
      {
        List<IDirectedGraphNode> groups = new List<IDirectedGraphNode>();
        this.m_userManager.GetMembership(this, false, groups);

        // Returns arrays, so callers cannot change the membership through these collections.
        return groups.ToArray();
      }
    }

    /// <summary>Gets a collection of the members of the current resource.</summary>
    public ICollection<IDirectedGraphNode> DirectChildren
    {
      get
      {
        List<IDirectedGraphNode> groups = new List<IDirectedGraphNode>();
        this.m_userManager.GetMembers(this, false, groups);

        return groups.ToArray();
      }
    }

    /// <summary>Gets the resource type of the current <see cref="ISecureResource"/>.</summary>
    public virtual string ResourceType
    {
      get
      {
        return "User";
      }
    }

    public virtual List<string> SupportedResourceRightTypes
    {
      get
      {
        return new List<string>() { "User" };
      }
    }

    public virtual SecurityLib.SecurityRight EditSecurityRight
    {
      get
      {
        return UserRight.EditSecurity;
      }
    }

    #endregion

    public abstract bool CanAddSubNodes
    {
      get;
    }

    public abstract bool CanRemoveSubNodes
    {
      get;
    }

    public abstract bool IsLeafNode
    {
      get;
    }

    /// <summary>
    /// Holds nothing to release; it exists to satisfy IDisposable.
    /// </summary>
    public void Dispose() 
    {

    }
    /// <summary>Gets whether the current secure resource is associated with an active directory entry.</summary>
    public bool HasActiveDirectoryAssociation
    {
      get { return !string.IsNullOrEmpty(this.ActiveDirectoryID); }
    }

    /// <summary>Gets or sets the active directory ID of the current secure resource.</summary>
    public abstract string ActiveDirectoryID { get; set; }
  }
}
