/*
 * A user group whose scalar properties live in a DataRow, while its membership comes from the user
 * manager's GetMembers. Setters compare the new value with the current one, call OnPropertyChanged
 * with the old and new values, then write the column. The row's state decides what the getters
 * return for deleted or detached groups and drives the IsNewGroup, IsDeleted and IsModified flags.
 * GetDifferences compares this group with another instance of it, property by property and then by
 * parent and child membership.
 */
namespace UserModel
{
	using System;
	using System.Collections.Generic;
	using System.Collections.ObjectModel;
	using System.Data;
	using Seer.BaseLibCS;
	using SecurityLib;
	using Seer.Internationalization;

	public class CUserGroupBase : CUserModelBase
	{
		const int USER_GROUP_IMAGE_INDEX = 10;
		/// <summary>
		/// The {0} slot takes s_iGroupNumber, so successive new groups are named "NEW GROUP 0*",
		/// "NEW GROUP 1*", and so on; IsNameValid rejects any name with this prefix, so a generated
		/// name fails validation until the group is renamed.
		/// </summary>
		const string NEW_GROUP_NAME = "NEW GROUP {0}*";

		/// <summary>
		/// Static, so the counter is shared by every group in the process and only advances when a
		/// row without a SecurityId is wrapped.
		/// </summary>
		static int s_iGroupNumber = 0; 

		protected DataRow m_row;

		#region constructors
		protected CUserGroupBase( DataRow row, CUserManagerBase userManager )
			: base( userManager )
		{
			this.m_row = row;

			string sId = m_row["SecurityId"].ToString();
			// An empty SecurityId marks a fresh row: it gets a new Guid written back to the row, a
			// generated name and ShowHierarchy set to false.
			if( string.IsNullOrEmpty( sId ) )
			{
				this.m_id = Guid.NewGuid(); 
				this.m_row["SecurityId"] = this.m_id; 
				this.Name = string.Format( NEW_GROUP_NAME, s_iGroupNumber++ );
				this.m_row["ShowHierarchy"] = false; 
			}
			else
			{
				// The Guid constructor throws FormatException if the stored text is not a valid
				// GUID.
				this.m_id = new Guid( sId );
			}
		}

		/// <summary>
		/// Leaves m_row unset, so any property reading the row fails unless a subclass assigns it
		/// first.
		/// </summary>
		protected CUserGroupBase()
			: base( null )
		{ }
		#endregion

		#region properties

		#region overridden from CUserModelBase
		public override string Name
		{
			get
			{
				// A deleted row has no current version to read, so the Original version is used; a
				// detached row yields an empty string.
				if( m_row.RowState == DataRowState.Deleted )
					return m_row["Name", DataRowVersion.Original].ToString();
				else if( m_row.RowState == DataRowState.Detached )
					return string.Empty;

				// Two stored names are shown as translated text, matched by exact case against the
				// raw column.
				if( m_row["Name"].ToString() == "Administrators" )
				{
					return Translator.GetString(ResourceID.T_6_25289_4631);
				}
				if( m_row["Name"].ToString() == "Symphony Users" )
				{
					return Translator.GetString(ResourceID.T_2941);
				}
				return m_row["Name"].ToString();
			}
			set
			{
				// The check is case-insensitive and runs against the displayed, possibly
				// translated, name, so a change of case alone is neither reported nor written.
				if (String.Equals(Name, value, StringComparison.OrdinalIgnoreCase) == false)
				{
					OnPropertyChanged(Name, value, "Name");
					m_row["Name"] = value;
				}
			}
		}

		public override string Description
		{
			get
			{
				if( m_row.RowState == DataRowState.Deleted )
					return m_row["Description", DataRowVersion.Original].ToString();
				else if( m_row.RowState == DataRowState.Detached )
					return string.Empty;
				return m_row["Description"].ToString();
			}
			set
			{
				// Unlike Name, this comparison is case-sensitive.
				if (Description != value)
				{
					OnPropertyChanged(Description, value, "Description");
					m_row["Description"] = value;
				}
			}
		}

		public override string ActiveDirectoryID
		{
			get
			{
				// DBNull is mapped to null so callers and the setter's comparison see a plain
				// null.
				object val = m_row["ActiveDirectoryID"];
				if (val is DBNull)
					return null;
				return val.ToString();
			}
			set
			{
				if (ActiveDirectoryID != value)
				{
					OnPropertyChanged(ActiveDirectoryID, value, "ActiveDirectoryID");
					m_row["ActiveDirectoryID"] = value;
				}
			}
		}

		public string ActiveDirectoryName
		{
			get
			{
				object val = m_row["ActiveDirectoryName"];
				if (val is DBNull)
					return null;
				return val.ToString();
			}
			set
			{
				if (ActiveDirectoryName != value)
				{
					OnPropertyChanged(ActiveDirectoryName, value, "ActiveDirectoryName");
					m_row["ActiveDirectoryName"] = value;
				}
			}
		}

		public override ReadOnlyCollection<ISecurityObject> Descendants
		{
			get
			{
				List<ISecurityObject> descendants = new List<ISecurityObject>();
				foreach (CUserModelBase member in m_userManager.GetMembers(this, false))
				{
					descendants.Add(member);
				}

				return descendants.AsReadOnly();
			}
		}

		public override ReadOnlyCollection<ISecurityObject> Children
		{
			get
			{
				List<ISecurityObject> children = new List<ISecurityObject>();
				// Built from GetMembers called with true, whereas Descendants passes false.
				foreach (CUserModelBase member in this.ImmediateChildren)
				{
					children.Add(member);
				}

				return children.AsReadOnly();
			}
		}

		public CUserModelBase[] ImmediateChildren
		{
			get
			{
				return m_userManager.GetMembers( this, true );
			}
		}

		public CUserBase[] Users
		{
			get
			{
				List<CUserBase> users = new List<CUserBase>();
				// Keeps only CUserBase members of Descendants and drops nested groups.
				foreach (ISecurityObject rightsObject in this.Descendants)
				{
					CUserBase user = rightsObject as CUserBase;
					if (user != null)
						users.Add(user);
				}

				return users.ToArray();
			}
		}

		public override bool CanAddSubNodes
		{
			get { return true; }
		}

		public override bool CanRemoveSubNodes
		{
			get { return true; }
		}

		public override bool IsLeafNode
		{
			get { return false; }
		}

		public bool IsNewGroup
		{
			get { return m_row.RowState == DataRowState.Added; }
		}

		public virtual bool IsDeleted
		{
			// A detached row counts as deleted as well as one marked Deleted.
			get { return (m_row.RowState == DataRowState.Deleted || m_row.RowState == DataRowState.Detached); }
		}

		public bool IsModified
		{
			get { return (m_row.RowState == DataRowState.Modified); }
		}

		internal DataRow RowData
		{
			get { return m_row; }
		}

		#endregion

		#endregion

		#region public methods
		public override List<PropertyDifference> GetDifferences( CUserModelBase member )
		{
			// The cast throws InvalidCastException if member is not a CUserGroupBase; this group
			// is treated as the original and member as the latest.
			CUserGroupBase otherGroup = (CUserGroupBase)member;
			List<PropertyDifference> scriptPropertyDifferences = new List<PropertyDifference>();

			// Description
			if( Description != otherGroup.Description )
			{
				scriptPropertyDifferences.Add( new PropertyDifference( "Description", Description, otherGroup.Description ) );
			}

			// IsDeleted
			if( IsDeleted != otherGroup.IsDeleted )
			{
				scriptPropertyDifferences.Add( new PropertyDifference( "IsDeleted", IsDeleted, otherGroup.IsDeleted ) );
			}

			// Name
			if( String.Equals(Name, otherGroup.Name, StringComparison.OrdinalIgnoreCase) == false)
			{
				scriptPropertyDifferences.Add(new PropertyDifference("Name", Name, otherGroup.Name));
			}

			// ImmediateParents
			List<CUserModelBase> originalList = new List<CUserModelBase>();
			// Each parent is cast to CUserGroupBase by the foreach, so a parent of another type
			// throws here.
			foreach( CUserGroupBase group in this.ImmediateParents )
			{
				originalList.Add( group );
			}

			List<CUserModelBase> latestList = new List<CUserModelBase>();
			foreach( CUserGroupBase group in otherGroup.ImmediateParents )
			{
				latestList.Add( group );
			}

			ListDifference<CUserModelBase> parentDifference = CompareMembership( Translator.GetString(ResourceID.T_6_25289_4632), originalList, latestList );
			// Membership entries are added only when at least one item was added or removed, so
			// unchanged membership leaves no entry.
			if( parentDifference.ItemsAdded.Length > 0 || parentDifference.ItemsRemoved.Length > 0 )
			{
				scriptPropertyDifferences.Add( parentDifference );
			}

			// ImmediateChildren
			originalList = new List<CUserModelBase>( this.ImmediateChildren );
			latestList = new List<CUserModelBase>( otherGroup.ImmediateChildren );

			ListDifference<CUserModelBase> childrenDifference = CompareMembership( "ImmediateChildren", originalList, latestList );
			if( childrenDifference.ItemsAdded.Length > 0 || childrenDifference.ItemsRemoved.Length > 0 )
			{
				scriptPropertyDifferences.Add( childrenDifference );
			}
		
			return scriptPropertyDifferences;
		}

		/// <summary>
		/// Members the comparator reports only in originalList are marked removed, and those only
		/// in latestList are marked added, under the given label.
		/// </summary>
		private static ListDifference<CUserModelBase> CompareMembership( string membershipType, List<CUserModelBase> originalList, List<CUserModelBase> latestList )
		{
			ListComparator<CUserModelBase> comparator = new ListComparator<CUserModelBase>( originalList, latestList );
			ListDifference<CUserModelBase> difference = new ListDifference<CUserModelBase>( membershipType, originalList, latestList );

			foreach( CUserModelBase member in comparator.OnlyInList1 )
			{
				difference.MarkItemRemoved( member );
			}

			foreach( CUserModelBase member in comparator.OnlyInList2 )
			{
				difference.MarkItemAdded( member );
			}

			return difference;
		}

		public static bool IsNameValid( string sName )
		{
			// StartsWith here is culture-sensitive and case-sensitive, so "NEW GROUP 3*" is
			// rejected but "New group" passes.
			return sName != null && sName.Length > 0 && !sName.StartsWith( "NEW GROUP" );
		}
		#endregion

		#region overridden from SecurityObject
		public override string ResourceType
		{
			get { return "User Group"; }
		}

		public override List<string> SupportedResourceRightTypes
		{
			get
			{
				// A new list is built on each call, so a caller changing it does not affect later
				// calls.
				return new List<string>(
					new string[] 
					{
						"User",
						"User Group"
					} );
			}
		}

		public override SecurityRight EditSecurityRight
		{
			get { return UserGroupRight.ChangeGroupSecurity; }
		}

		public override int ImageIndex
		{
			get { return CUserGroupBase.USER_GROUP_IMAGE_INDEX; }
		}
		#endregion
	}
}
