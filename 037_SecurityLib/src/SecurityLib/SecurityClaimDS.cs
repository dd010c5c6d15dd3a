/*
 * Defines a typed DataSet holding one claim table, with a typed row class that exposes each column
 * as a property, and the completion arguments of asynchronous token calls, which carry a
 * SerializedToken. The constructor adds the table, and ClaimTable fetches it again by name and
 * casts it. DataTable's row-factory hooks make NewRow, Clone and CreateInstance produce the typed
 * table and rows. The subclass in the proxy namespace adds nothing, so claim sets under that name
 * have exactly the same shape.
 */
using System;
using System.Data;

namespace SecurityLib
{
	/// <summary>Typed data set of security claims (PrincipalID, ResourceID, ProfileID, RightID, Permission 0 = Deny, 1 = Allow, 2 = Unspecified).</summary>
	[Serializable]
	public class SecurityClaimDS : DataSet
	{
		public SecurityClaimDS()
		{
			DataSetName = "SecurityClaimDS";
			// The table must be added under the name "ClaimTable", because the ClaimTable property
			// looks it up by that name and casts the result.
			Tables.Add(new ClaimTableDataTable());
		}

		public ClaimTableDataTable ClaimTable { get { return (ClaimTableDataTable)Tables["ClaimTable"]; } }

		[Serializable]
		public class ClaimTableDataTable : DataTable
		{
			public ClaimTableDataTable()
			{
				TableName = "ClaimTable";
				var principal = Columns.Add("PrincipalID", typeof(Guid));
				var resource = Columns.Add("ResourceID", typeof(Guid));
				var profile = Columns.Add("ProfileID", typeof(int));
				var right = Columns.Add("RightID", typeof(int));
				Columns.Add("Permission", typeof(int));
				// The key order (principal, right, profile, resource) differs from the column
				// order, so Rows.Find needs its values in key order. A second row with the same
				// four values makes Rows.Add throw a ConstraintException.
				PrimaryKey = new[] { principal, right, profile, resource };
			}

			protected ClaimTableDataTable(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
				: base(info, context) { }

			public ClaimTableRow FindByPrincipalIDRightIDProfileIDResourceID(Guid principalID, int rightID, int profileID, Guid resourceID)
			{
				// Returns null when no row has this key.
				return (ClaimTableRow)Rows.Find(new object[] { principalID, rightID, profileID, resourceID });
			}

			public ClaimTableRow AddClaimTableRow(Guid principalID, Guid resourceID, int profileID, int rightID, int permission)
			{
				var row = (ClaimTableRow)NewRow();
				// ItemArray follows column order: principal, resource, profile, right, permission.
				row.ItemArray = new object[] { principalID, resourceID, profileID, rightID, permission };
				Rows.Add(row);
				return row;
			}

			public ClaimTableRow[] GetRows()
			{
				var rows = new ClaimTableRow[Rows.Count];
				// The typed array copy relies on every row being a ClaimTableRow, which
				// NewRowFromBuilder ensures for rows made by NewRow.
				Rows.CopyTo(rows, 0);
				return rows;
			}

			public override DataTable Clone()
			{
				// Builds a fresh table through the constructor, so it gets the same columns and
				// key but no rows; columns added after construction are not carried over.
				var clone = new ClaimTableDataTable();
				clone.TableName = TableName;
				return clone;
			}

			protected override DataTable CreateInstance() { return new ClaimTableDataTable(); }
			protected override Type GetRowType() { return typeof(ClaimTableRow); }
			/// <summary>
			/// DataTable calls this for every NewRow, which is what makes rows castable to
			/// ClaimTableRow.
			/// </summary>
			protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new ClaimTableRow(builder); }
		}

		public class ClaimTableRow : DataRow
		{
			internal ClaimTableRow(DataRowBuilder builder) : base(builder) { }

			public Guid PrincipalID { get { return (Guid)this["PrincipalID"]; } set { this["PrincipalID"] = value; } }
			public Guid ResourceID { get { return (Guid)this["ResourceID"]; } set { this["ResourceID"] = value; } }
			public int ProfileID { get { return (int)this["ProfileID"]; } set { this["ProfileID"] = value; } }
			public int RightID { get { return (int)this["RightID"]; } set { this["RightID"] = value; } }
			/// <summary>
			/// The key columns cannot hold DBNull, but Permission can, and its getter would then
			/// throw InvalidCastException.
			/// </summary>
			public int Permission { get { return (int)this["Permission"]; } set { this["Permission"] = value; } }
		}
	}
}

namespace SecurityLib.Proxy.Security
{
	/// <summary>The claim data set as the Security web service's proxy names it.</summary>
	[Serializable]
	public class SecurityClaimDS : SecurityLib.SecurityClaimDS
	{
	}

	public class GetSerializedTokenCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
	{
		private readonly object[] m_results;
		internal GetSerializedTokenCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState) { m_results = results; }
		/// <summary>
		/// RaiseExceptionIfNecessary rethrows the call's error, or reports a cancellation, before
		/// the first result slot is read.
		/// </summary>
		public SerializedToken Result { get { RaiseExceptionIfNecessary(); return (SerializedToken)m_results[0]; } }
	}

	public class GetUserSerializedTokenCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
	{
		private readonly object[] m_results;
		internal GetUserSerializedTokenCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState) { m_results = results; }
		public SerializedToken Result { get { RaiseExceptionIfNecessary(); return (SerializedToken)m_results[0]; } }
	}
}

namespace SecurityLib.Proxy.Internal.Security
{
	public class GetTokenCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
	{
		private readonly object[] m_results;
		internal GetTokenCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState) { m_results = results; }
		public SerializedToken Result { get { RaiseExceptionIfNecessary(); return (SerializedToken)m_results[0]; } }
	}
}
