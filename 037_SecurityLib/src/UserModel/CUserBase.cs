/*
 * Wraps one DataRow of a user table as a leaf user node in the security graph and reads and writes
 * its columns directly. Each setter compares the new value with the current one. When they differ,
 * it raises PropertyChanged before writing the row, so listeners such as PropertyChangeLogger get
 * both values. Role data live as XML text in the XML column. PTZPriority, RulesXML and the
 * two-man-rule properties parse that text on every access and write the whole document back
 * through XML. RowState drives IsNewUser, IsDeleted and IsModified, while GetDifferences and
 * HasChanged compare two users field by field.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Data;
using System.Globalization;
using Seer.BaseLibCS;
using SecurityLib;

namespace UserModel
{
    public class CUserBase : CUserModelBase
    {
        /// <summary>
        /// Name pattern for users created without a SecurityId, where {0} takes the static counter,
        /// so the first is "NEW USER 0*". IsNameValid rejects every name starting with "NEW USER".
        /// </summary>
        private const string NEW_USER_NAME = "NEW USER {0}*";
        /// <summary>
        /// Image indexes used by ImageIndex: 11 when the manager reports the user as an admin, 9
        /// otherwise.
        /// </summary>
        private const int SYMPHONY_USER_IMAGE_INDEX = 9;
        private const int ADMIN_USER_IMAGE_INDEX = 11;        
        /// <summary>
        /// Role XML given to new users and to existing rows whose XML is empty. Its priority of 50
        /// matches the fallback that PTZPriority returns when the element is missing.
        /// </summary>
        private const string DEFAULT_XML = "<roles><priority>50</priority><All></All></roles>";
        /// <summary>
        /// Kept only in memory, not in the row, so IsModified, GetDifferences and HasChanged ignore
        /// it.
        /// </summary>
        protected String m_lastLoginTime = "";
        /// <summary>
        /// Shared by all instances and incremented once per user created without a SecurityId, so
        /// placeholder names differ within one process.
        /// </summary>
        static private int s_iUserNumber;

        /// <summary>
        /// Backing row for every persisted property; its RowState also decides IsNewUser, IsDeleted
        /// and IsModified.
        /// </summary>
        protected DataRow m_row;

        #region PROPERTIES
        public override String Name
        {
            get
            {
                if (m_row.RowState == DataRowState.Deleted)
                {//When deleting the row, its record retains all its data, so the LoginId is still gettable.
                    return m_row["LoginId", DataRowVersion.Original].ToString();
                }
                else if (m_row.RowState == DataRowState.Detached)
                { //If you just created a new row but forgot to add it to the data collection, accessing the row can create an issue.
                    return string.Empty;
                }
                else
                {
                    return m_row["LoginId"].ToString();
                }
            }
            set
            {
                // The comparison ignores case, so changing only the letter case, such as "admin"
                // to "Admin", raises no event and leaves the row unchanged.
                if (!string.Equals(this.Name, value, StringComparison.OrdinalIgnoreCase))
                {
                    // The event is raised before the column is written, so handlers reading the
                    // user still see the old value; the other setters follow the same order.
                    this.OnPropertyChanged(this.Name, value, "Name");
                    m_row["LoginId"] = value;
                }
            }
        }

        public override String Description
        {
            get
            {
                return m_row["Descr"].ToString();
            }
            set
            {
                if (this.Description != value)
                {
                    this.OnPropertyChanged(this.Description, value, "Description");
                    m_row["Descr"] = value;
                }
            }
        }

        public String FullName
        {
            get
            {
                return m_row["nm"].ToString();
            }
            set
            {
                if (this.FullName != value)
                {
                    this.OnPropertyChanged(this.FullName, value, "FullName");
                    m_row["nm"] = value;
                }
            }
        }

        public String LastLoginTime
        {
            get { return m_lastLoginTime; }
            set { this.m_lastLoginTime = value; }
        }

        public String Password
        {
            set
            {
                // The plain text is never stored. Only the Utils.H256 result is compared with
                // PasswordHash and written, so setting the same password again changes nothing.
                string newPasswordHash = Utils.H256(value);
                if (this.PasswordHash != newPasswordHash)
                {
                    // Empty strings are passed as the old and new values, so the event carries
                    // neither password nor hash.
                    this.OnPropertyChanged(string.Empty, string.Empty, "Password");
                    m_row["PasswordHash"] = newPasswordHash;
                }
            }
        }

        /// <summary>
        /// Read-only here; the column is written only by Password and by the constructor, which
        /// blanks it for new users.
        /// </summary>
        public String PasswordHash
        {
            get
            {
                return m_row["PasswordHash"].ToString();
            }
        }

        public Boolean IsModified
        {
            get
            {
                // Any state other than Unchanged counts, including Added for new users and Deleted
                // or Detached rows.
                return (m_row.RowState != DataRowState.Unchanged);
            }
        }

        public Boolean IsDisabled
        {
            get
            {
                // Any non-empty text in the disabled column marks the user disabled; a DBNull
                // column reads as empty, so the user counts as enabled.
                return (!String.Empty.Equals(DisabledReason));
            }
        }

        public String DisabledReason
        {
            get
            {
                return m_row["disabled"].ToString();
            }
            set
            {
                if (this.DisabledReason != value)
                {
                    this.OnPropertyChanged(this.DisabledReason, value, "DisabledReason");
                    m_row["disabled"] = value;
                }
            }
        }

        public String PhoneNumber
        {
            get
            {
                return m_row["phone"].ToString();
            }
            set
            {
                if (this.PhoneNumber != value)
                {
                    this.OnPropertyChanged(this.PhoneNumber, value, "PhoneNumber");
                    m_row["phone"] = value;
                }
            }
        }

        public String Email
        {
            get
            {
                return m_row["email"].ToString();
            }
            set
            {
                if (this.Email != value)
                {
                    this.OnPropertyChanged(this.Email, value, "Email");
                    m_row["email"] = value;
                }
            }
        }

        public int PTZPriority
        {
            get
            {
                // The XML column is parsed on every read, and malformed XML makes LoadXml throw.
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(this.XML);

                XmlNode priorityNode = xmlDoc.SelectSingleNode("/roles/priority");
                if (priorityNode != null)
                {
                    // Parsed with the invariant culture; non-numeric text in the priority element
                    // makes int.Parse throw.
                    return int.Parse(priorityNode.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                }

                return 50;     //Default value
            }
            set
            {
                // Setting the current value returns without touching the XML or raising any event.
                if (this.PTZPriority != value)
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml(this.XML);

                    // Create the node if it doesn't exist.
                    XmlNode priorityNode = xmlDoc.SelectSingleNode("/roles/priority");
                    // When the element is missing, it is appended after the root's existing
                    // children. Setting 70 turns "<roles><All></All></roles>" into
                    // "<roles><All></All><priority>70</priority></roles>".
                    if (priorityNode == null)
                    {
                        XmlNode root = xmlDoc.SelectSingleNode("/roles");
                        priorityNode = xmlDoc.CreateNode(XmlNodeType.Element, "priority", string.Empty);
                        root.AppendChild(priorityNode);
                    }

                    // Raises PTZPriority first; the assignment to XML below then raises a second
                    // event, named XML.
                    this.OnPropertyChanged(this.PTZPriority, value, "PTZPriority");
                    priorityNode.InnerText = value.ToString();
                    this.XML = xmlDoc.InnerXml;
                }
            }
        }

        public string RulesXML
        {
            get
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(this.XML);

                // Only the first Rule element under roles is read, and its inner markup is
                // returned without the element itself.
                XmlNode ruleNode = xmlDoc.SelectSingleNode("/roles/Rule");
                if (ruleNode != null)
                {
                    return ruleNode.InnerXml;
                }

                // A missing Rule element reads as an empty string, so setting "" on such a user
                // counts as no change.
                return "";
            }
            set
            {
                if (this.RulesXML != value)
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml(this.XML);

                    XmlNode ruleNode = xmlDoc.SelectSingleNode("/roles/Rule");
                    if (ruleNode == null)
                    {
                        XmlNode roleNode = xmlDoc.SelectSingleNode("/roles");
                        ruleNode = xmlDoc.CreateNode(XmlNodeType.Element, "Rule", string.Empty);
                        roleNode.AppendChild(ruleNode);
                    }

                    // The event is reported under the name "Rules", not "RulesXML".
                    this.OnPropertyChanged(this.RulesXML, value, "Rules");
                    // InnerXml parses the value as markup, so it must be well-formed XML content
                    // or the assignment throws.
                    ruleNode.InnerXml = value;
                    this.XML = xmlDoc.InnerXml;
                }
            }
        }

        public Guid TwoManRuleUserGroupPool1ID
        {
            get
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(XML);

                XmlNode idNode = xmlDoc.SelectSingleNode("/roles/TwoManRule/Pool1");
                if (idNode != null)
                {
                    // The text is parsed back as a Guid in the form UpdateTwoManRulePool writes;
                    // any other text makes the Guid constructor throw.
                    return new Guid(idNode.InnerText);
                }

                // Guid.Empty stands for no pool set.
                return Guid.Empty;
            }
            set
            {
                // The pool is written first, through the XML property, so an XML change event
                // comes before the TwoManRulePool1 event.
                this.UpdateTwoManRulePool("Pool1", value);
                this.OnPropertyChanged(this.TwoManRuleUserGroupPool1ID, value, "TwoManRulePool1");
            }
        }

        public Guid TwoManRuleUserGroupPool2ID
        {
            get
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(this.XML);

                XmlNode idNode = xmlDoc.SelectSingleNode("/roles/TwoManRule/Pool2");
                if (idNode != null)
                {
                    return new Guid(idNode.InnerText);
                }

                return Guid.Empty;
            }
            set
            {
                // Same order as Pool1: the XML event fires first, then TwoManRulePool2.
                this.UpdateTwoManRulePool("Pool2", value);
                this.OnPropertyChanged(this.TwoManRuleUserGroupPool2ID, value, "TwoManRulePool2");
            }
        }

        public bool IsTwoManRule
        {
            get
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(this.XML);

                XmlNode typeNode = xmlDoc.SelectSingleNode("/roles/TwoManRule");
                // Only the presence of the TwoManRule element decides the result, whether or not
                // its pools are set.
                return (typeNode != null);
            }
            set
            {
                // Setting true does nothing; the TwoManRule element appears only when a pool ID is
                // set.
                if (value)
                {
                    return;
                }

                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(this.XML);

                XmlNode roleNode = xmlDoc.SelectSingleNode("/roles");
                if (roleNode == null)
                {
                    return;
                }

                XmlNode typeNode = xmlDoc.SelectSingleNode("/roles/TwoManRule");
                if (typeNode == null)
                {
                    return;
                }

                // Removing the element drops both pools with it, so both pool getters then return
                // Guid.Empty.
                roleNode.RemoveChild(typeNode);
                this.XML = xmlDoc.InnerXml;
            }
        }

        /// <summary>
        /// Binds the user to an existing row, or fills in a blank row as a new user when its
        /// SecurityId column is empty.
        /// </summary>
        protected CUserBase(DataRow userRow, CUserManagerBase userManager)
            : base(userManager)
        {
            if (userRow == null)
            {
                throw new System.ArgumentNullException("userRow");
            }

            m_row = userRow;

            String sIdString = m_row["SecurityId"].ToString();
            if (!String.IsNullOrEmpty(sIdString))
            {//Even though this is the Id in the database, we must set id to this manually because if it has never been save to the database,
                // the id is set elsewhere.
                m_id = new Guid(sIdString);
                // Existing users with empty XML get DEFAULT_XML written into the row so the
                // XML-parsing properties can load it. Writing a column of an Unchanged row moves
                // it to Modified, so IsModified then reports true.
                if (string.IsNullOrEmpty(m_row["XML"].ToString()))
                {
                    m_row["XML"] = CheckDefaultXml(m_row["XML"].ToString());
                }
            }
            else
            {
                // A fresh Guid becomes both the in-memory ID and the SecurityId column, so the two
                // agree before the row is first saved.
                m_id = System.Guid.NewGuid();
                m_row["SecurityId"] = m_id;
                // Goes through the Name setter, so a PropertyChanged event fires here; the third
                // new user in a process gets "NEW USER 2*".
                this.Name = string.Format(NEW_USER_NAME, s_iUserNumber++);
                // A blank hash means no password has been set yet.
                m_row["PasswordHash"] = String.Empty;
                m_row["id"] = 0; //Avoid SQL errors by defaulting to an id of 0 when we don't have one
                m_row["XML"] = DEFAULT_XML;
            }
        }

        /// <summary>
        /// Leaves m_row and the manager unset, so a derived class using this constructor must
        /// assign m_row before any row-backed property is read.
        /// </summary>
        protected CUserBase() : base(null) { }
        #endregion

        #region INTERFACE ISecureResource
        public override string ActiveDirectoryID
        {
            get
            {
                // A database NULL maps to null rather than an empty string;
                // HasActiveDirectoryAssociation treats both as no association.
                Object adID = m_row["ActiveDirectoryID"];
                if (adID is DBNull)
                {
                    return null;
                }
                else
                {
                    return adID.ToString();
                }
            }
            set
            {
                if (this.ActiveDirectoryID != value)
                {
                    this.OnPropertyChanged(this.ActiveDirectoryID, value, "ActiveDirectoryID");
                    m_row["ActiveDirectoryID"] = value;
                }
            }
        }
        #endregion

        #region ISecurityObject
        public override System.Collections.ObjectModel.ReadOnlyCollection<ISecurityObject> Descendants
        {
            // Users have no members, so Descendants and Children are always empty, and each call
            // returns a new list.
            get { return new List<ISecurityObject>().AsReadOnly(); }
        }

        public override System.Collections.ObjectModel.ReadOnlyCollection<ISecurityObject> Children
        {
            get
            {
                List<ISecurityObject> children = new List<ISecurityObject>();
                return children.AsReadOnly();
            }
        }

        public override bool CanAddSubNodes
        {
            get
            {
                return false;
            }
        }

        public override bool CanRemoveSubNodes
        {
            get
            {
                return false;
            }
        }

        public override bool IsLeafNode
        {
            get
            {
                return true;
            }
        }
        #endregion
        #region New User Logic
        public Boolean IsNewUser
        {
            get
            {
                // Added means the row was added to its table but not yet accepted, that is, never
                // saved.
                return (m_row.RowState == DataRowState.Added);
            }
        }

        public virtual Boolean IsDeleted
        {
            get
            {
                // Detached rows also count as deleted, which includes a row that was created but
                // never added to its table.
                return (m_row.RowState == DataRowState.Deleted || m_row.RowState == DataRowState.Detached);
            }
        }
        #endregion
        public override int ImageIndex
        {
            get
            {
                if (this.m_userManager.IsUserAdmin(this))
                {
                    return ADMIN_USER_IMAGE_INDEX;
                }
                else
                {
                    return SYMPHONY_USER_IMAGE_INDEX;
                }
            }
        }

        #region Internal Data Methods
        ///Return the underlying row.
        internal DataRow RowData
        {
            get
            {
                // Exposes the live row inside the assembly; writes through it bypass the setters'
                // change events and equality checks.
                return m_row;
            }
        }

        public String XML
        {
            get
            {
                return m_row["XML"].ToString();
            }
            set
            {
                // Null or empty input is stored as DEFAULT_XML, so this setter never leaves the
                // column empty.
                value = CheckDefaultXml(value);
                // Unlike the other setters, this raises its event even when the value is
                // unchanged. Every XML-based setter writes through here.
                this.OnPropertyChanged(this.m_row["XML"], value, "XML");
                m_row["XML"] = value;
            }
        }

        public int UserId
        {
            get
            {
                int userId;
                // A DBNull id reads as an empty string, fails to parse and yields 0, the same id
                // the constructor gives unsaved users.
                if (Int32.TryParse(m_row["id"].ToString(), out userId))
                {
                    return userId;
                }
                else
                {
                    return 0;
                }
            }
        }

        #endregion

        #region helper methods

        /// <summary>
        /// Lists each field where this user and member differ, with this user's value first and
        /// member's second. Member must be a CUserBase, or the cast throws.
        /// </summary>
        public override List<PropertyDifference> GetDifferences(CUserModelBase member)
        {
            CUserBase user = (CUserBase)member;
            List<PropertyDifference> results = new List<PropertyDifference>();
            if (this.Description != user.Description)
            {
                results.Add(new PropertyDifference("Description", this.Description, user.Description));
            }
            if (this.DisabledReason != user.DisabledReason)
            {
                results.Add(new PropertyDifference("DisabledReason", this.DisabledReason, user.DisabledReason));
            }
            if (this.Email != user.Email)
            {
                results.Add(new PropertyDifference("Email", this.Email, user.Email));
            }
            if (this.FullName != user.FullName)
            {
                results.Add(new PropertyDifference("FullName", this.FullName, user.FullName));
            }
            if (this.IsDeleted != user.IsDeleted)
            {
                results.Add(new PropertyDifference("IsDeleted", this.IsDeleted, user.IsDeleted));
            }
            if (this.IsDisabled != user.IsDisabled)
            {
                results.Add(new PropertyDifference("IsDisabled", this.IsDisabled, user.IsDisabled));
            }
            // Names are compared ignoring case, matching the Name setter.
            if (!this.Name.Equals(user.Name, StringComparison.OrdinalIgnoreCase))
            {
                results.Add(new PropertyDifference("Name", this.Name, user.Name));
            }
            // Passwords are compared and reported by hash only, under the name "Password".
            if (this.PasswordHash != user.PasswordHash)
            {
                results.Add(new PropertyDifference("Password", this.PasswordHash, user.PasswordHash));
            }
            if (this.PhoneNumber != user.PhoneNumber)
            {
                results.Add(new PropertyDifference("PhoneNumber", this.PhoneNumber, user.PhoneNumber));
            }
            if (this.PTZPriority != user.PTZPriority)
            {
                results.Add(new PropertyDifference("PTZPriority", this.PTZPriority, user.PTZPriority));
            }
            if (this.RulesXML != user.RulesXML)
            {
                results.Add(new PropertyDifference("RulesXML", this.RulesXML, user.RulesXML));
            }
            if (this.XML != user.XML)
            {
                results.Add(new PropertyDifference("XML", this.XML, user.XML));
            }

            List<CUserGroupBase> myGroups = new List<CUserGroupBase>(this.ImmediateParents);
            List<CUserGroupBase> theirGroups = new List<CUserGroupBase>(user.ImmediateParents);
            // ListComparator splits the two parent lists. Groups only in this user's list are
            // marked removed and groups only in member's list are marked added, so the entry reads
            // as the change from this user to member.
            var lc = new ListComparator<CUserGroupBase>(myGroups, theirGroups);
            ListDifference<CUserGroupBase> groupDiffs = new ListDifference<CUserGroupBase>("ImmediateParents", myGroups, theirGroups);
            foreach (var group in lc.OnlyInList1)
            {
                groupDiffs.MarkItemRemoved(group);
            }
            foreach (var group in lc.OnlyInList2)
            {
                groupDiffs.MarkItemAdded(group);
            }
            // The group entry is included only when at least one group was added or removed.
            if (groupDiffs.ItemsAdded.Length > 0 || groupDiffs.ItemsRemoved.Length > 0)
            {
                results.Add(groupDiffs);
            }
            return results;
        }

        /// <summary>
        /// Returns true at the first differing field, checking the same fields as GetDifferences;
        /// unlike it, FullName is compared ignoring case here.
        /// </summary>
        public bool HasChanged(CUserBase user)
        {
            if (this.Description != user.Description)
            {
                return true;
            }

            if (this.DisabledReason != user.DisabledReason)
            {
                return true;
            }

            if (this.Email != user.Email)
            {
                return true;
            }

            if (!this.FullName.Equals(user.FullName, StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            if (this.IsDeleted != user.IsDeleted)
            {
                return true;
            }

            if (this.IsDisabled != user.IsDisabled)
            {
                return true;
            }

            if (!this.Name.Equals(user.Name, StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            if (this.PasswordHash != user.PasswordHash)
            {
                return true;
            }

            if (this.PhoneNumber != user.PhoneNumber)
            {
                return true;
            }

            if (this.PTZPriority != user.PTZPriority)
            {
                return true;
            }

            if (this.RulesXML != user.RulesXML)
            {
                return true;
            }

            if (this.XML != user.XML)
            {
                return true;
            }

            CUserGroupBase[] myGroups = this.ImmediateParents;
            CUserGroupBase[] theirGroups = user.ImmediateParents;
            // Groups are compared by count, then position by position on SecurityId, so the same
            // groups in another order count as a change.
            if (myGroups.Length != theirGroups.Length)
            {
                return true;
            }
            for (int x = 0; x < myGroups.Length; x++)
            {
                if (myGroups[x].SecurityId != theirGroups[x].SecurityId)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Rejects null, empty and any name starting with "NEW USER", which covers every
        /// placeholder built from NEW_USER_NAME; the prefix check is case-sensitive.
        /// </summary>
        public static bool IsNameValid(string sName)
        {
            return (!String.IsNullOrEmpty(sName) && !sName.StartsWith("NEW USER"));
        }

        private static string CheckDefaultXml(string xml)
        {
            if (string.IsNullOrEmpty(xml))
            {
                return DEFAULT_XML;
            }
            return xml;
        }

        /// <summary>
        /// Creates any missing part of the path roles/TwoManRule/poolName, then stores the Guid in
        /// its default hyphenated form and saves the document through XML. For Pool1 on
        /// DEFAULT_XML, the result is
        /// "&lt;roles&gt;&lt;priority&gt;50&lt;/priority&gt;&lt;All&gt;&lt;/All&gt;&lt;TwoManRule&gt;&lt;Pool1&gt;guid&lt;/Pool1&gt;&lt;/TwoManRule&gt;&lt;/roles&gt;".
        /// </summary>
        private void UpdateTwoManRulePool(string poolName, Guid value)
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(this.XML);

            XmlNode rolesNode = xmlDoc.SelectSingleNode("/roles");
            if (rolesNode == null)
            {
                rolesNode = xmlDoc.CreateNode(XmlNodeType.Element, "roles", string.Empty);
                xmlDoc.AppendChild(rolesNode);
            }

            // Create the node if it doesn't exist.
            XmlNode ruleNode = xmlDoc.SelectSingleNode("/roles/TwoManRule");
            if (ruleNode == null)
            {
                ruleNode = xmlDoc.CreateNode(XmlNodeType.Element, "TwoManRule", string.Empty);
                rolesNode.AppendChild(ruleNode);
            }

            XmlNode poolNode = xmlDoc.SelectSingleNode(string.Format("/roles/TwoManRule/{0}", poolName));
            if (poolNode == null)
            {
                poolNode = xmlDoc.CreateNode(XmlNodeType.Element, poolName, string.Empty);
                ruleNode.AppendChild(poolNode);
            }

            poolNode.InnerText = value.ToString();
            this.XML = xmlDoc.InnerXml;
        }

        #endregion
    }
}
