/*
 * Describes one security right: a numeric ID, a resource type, and group, name and description
 * texts. Each text is looked up through Translator from a resource ID. If no localized string is
 * found, the raw resource ID string is used instead. A right built from a DataRow only logs a
 * missing string, while the protected constructor for derived types throws. GetRight<T> finds a
 * right by the name of a public static field of T that holds it. It builds one dictionary per type
 * on first use, caches it and reads it under a lock.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using Seer.BaseLibCS;
using Seer.Internationalization;

namespace SecurityLib
{
	[Serializable()]
	public class SecurityRight
	{
		/// <summary>Internal variable for ID</summary>
		private int m_iId;
		/// <summary>
		/// These raw resource ID strings are set only by the matching Set*ByResourceID method, so
		/// the ResourceIdFor* properties can rebuild the items later. A right made by the
		/// parameterless constructor leaves them null.
		/// </summary>
		private string m_sResourceIdForGroup;
		/// <summary>internal variable for Group</summary>
		private string m_sGroup = string.Empty;
		private string m_sResourceIdForName;
		/// <summary>Internal variable for name</summary>
		private string m_sName = string.Empty;
		private string m_sResourceIdForDescription;
		/// <summary>Internal variable for description</summary>
		private string m_sDescription = string.Empty;
		/// <summary>Internal variable for Resource type (local)</summary>
		private string m_sResourceType = string.Empty;

		/// <summary>Dictionary of internal dictionaries.</summary>
		private static Dictionary<Type, IDictionary> s_rightDictByType = new Dictionary<Type, IDictionary>();

		/// <summary>
		/// The logger is excluded from serialization, so it is null after deserialization; the
		/// Logger property creates a new one when it is next needed.
		/// </summary>
		[NonSerialized] private Logger m_logger;

		/// <summary>
		/// GetFields() without binding flags returns public fields, so only public static fields
		/// whose value is a T are kept, keyed by the field name.
		/// </summary>
		private static Dictionary<string, T> GenerateRightsDictionary<T>() where T : SecurityRight
		{
			Dictionary<string, T> rightsDict = new Dictionary<string, T>();
			FieldInfo[] staticFieldsInfo = typeof(T).GetFields();
			foreach (FieldInfo fieldInfo in staticFieldsInfo)
			{
				if (fieldInfo.IsStatic)
				{
					string sFieldName = fieldInfo.Name;
					// The "as" cast gives null both for fields of another type and for fields
					// holding null, so both are skipped.
					T securityRight = fieldInfo.GetValue(null) as T;
					if (securityRight != null)
					{
						rightsDict.Add(sFieldName, securityRight);
					}
				}
			}
			return rightsDict;
		}

		internal SecurityRight()
		{
		}

		internal SecurityRight(DataRow rightRow)
            : this()
		{
			m_iId = (int) rightRow["ID"];
			m_sResourceType = rightRow["ResourceType"].ToString();
			// Get string into the right group
			string sResourceIdForGroup = "6.1238.4";
			if (rightRow.Table.Columns["GroupName"] != null)
			{
				sResourceIdForGroup = rightRow["GroupName"].ToString();
			}
			// A missing localized string here is logged at low level and does not fail the
			// constructor. The text keeps the raw resource ID.
			if (!SetGroupByResourceID(new ResourceIDItem(sResourceIdForGroup)))
			{
				Logger.Log(LogLevels.logLOW, "SecurityRight",
						   "Localized string for {0} not found", sResourceIdForGroup);
			}
			string sResourceIdForName = rightRow["Name"].ToString();
			if (!SetNameByResourceID(new ResourceIDItem(sResourceIdForName)))
			{
				Logger.Log(LogLevels.logLOW, "SecurityRight",
						   "Localized string for {0} not found", sResourceIdForName);
			}
			string sResourceIdForDescription = rightRow["Description"].ToString();
			if (!SetDescriptionByResourceID(new ResourceIDItem(sResourceIdForDescription)))
			{
				Logger.Log(LogLevels.logLOW, "SecurityRight",
						   "Localized string for {0} not found", sResourceIdForDescription);
			}
		}

		/// <summary>
		/// The three lookups run in the order group, name, description. The first one that finds no
		/// localized string throws ArgumentException, so the right is never built with fallback
		/// text.
		/// </summary>
		protected SecurityRight(int iId, ResourceIDItem sGroup, ResourceIDItem sName,
								ResourceIDItem sDescription, string sResourceType)
		{
			m_iId = iId;
			m_sResourceType = sResourceType;
			if (!SetGroupByResourceID(sGroup))
			{
				throw new ArgumentException(string.Format("Localized string for {0} not found", sGroup));
			}

			if (!SetNameByResourceID(sName))
			{
				throw new ArgumentException(string.Format("Localized string for {0} not found", sName));
			}

			if (!SetDescriptionByResourceID(sDescription))
			{
				throw new ArgumentException(string.Format("Localized string for {0} not found", sDescription));
			}
		}

		/// <summary>
		/// The lock covers both building and lookup, so concurrent first calls for the same T build
		/// its dictionary only once. For example, asking for "Edit" returns the value of T's public
		/// static field named Edit.
		/// </summary>
		public static T GetRight<T>(string name) where T : SecurityRight
		{
			lock (s_rightDictByType)
			{
				if (s_rightDictByType.ContainsKey(typeof(T)) == false)
				{
					s_rightDictByType.Add(typeof(T), GenerateRightsDictionary<T>());
				}
				// This cast holds because the entry for typeof(T) is only ever created by
				// GenerateRightsDictionary<T>.
				Dictionary<string, T> rightsDictionary = s_rightDictByType[typeof(T)] as Dictionary<string, T>;
				T right;
				// On an unknown name, TryGetValue leaves right at its default, so the method
				// returns null.
				rightsDictionary.TryGetValue(name, out right);

				return right;
			}
		}

		public int ID
		{
			get { return m_iId; }
		}

		public string Group
		{
			get { return m_sGroup; }
		}

		/// <summary>
		/// Resource ID item for Group
		/// </summary>
		public ResourceIDItem ResourceIdForGroup
		{
			get { return new ResourceIDItem(m_sResourceIdForGroup); }
		}

		public string Name
		{
			get { return m_sName; }
		}

		/// <summary>
		/// Resource ID item for Name
		/// </summary>
		public ResourceIDItem ResourceIdForName
		{
			get { return new ResourceIDItem(m_sResourceIdForName); }
		}

		public string Description
		{
			get { return m_sDescription; }
		}

		/// <summary>
		/// Resource ID item for Description
		/// </summary>
		public ResourceIDItem ResourceIdForDescription
		{
			get { return new ResourceIDItem(m_sResourceIdForDescription); }
		}

		public string ResourceType
		{
			get { return m_sResourceType; }
		}

		public override string ToString()
		{
			// Formats as "ResourceType:Name". For example, resource type "Folder" and name "Read"
			// give "Folder:Read".
			return string.Format("{0}:{1}", ResourceType, Name);
		}

		/// <summary>
		/// The resource ID string is stored before the lookup so it is kept even on failure. An
		/// uninitialized string table, an unavailable string and a null or empty result are all
		/// treated the same way: false is returned.
		/// </summary>
		private bool SetGroupByResourceID(ResourceIDItem sResourceIdForGroup)
		{
			m_sResourceIdForGroup = sResourceIdForGroup.ToString();
			string sGroup = string.Empty;
			try
			{
				sGroup = Translator.GetString(sResourceIdForGroup);
			}
			catch (InternationalizationResourceNotInitializedException)
			{
				sGroup = string.Empty; // string table not initialized, leave method returning false
			}
			catch (ResourceStringUnavailableException)
			{
				sGroup = string.Empty; // string not found, leave method returning false
			}
			if (string.IsNullOrEmpty((sGroup)))
			{
				m_sGroup = m_sResourceIdForGroup.ToString();
				return false; // string table not found
			}
			m_sGroup = sGroup;
			return true;
		}

		/// <summary>
		/// Works the same way as SetGroupByResourceID, but for the name.
		/// </summary>
		private bool SetNameByResourceID(ResourceIDItem sResourceIdForName)
		{
			m_sResourceIdForName = sResourceIdForName.ToString();
			string sName = string.Empty;
			try
			{
				sName = Translator.GetString(sResourceIdForName);
			}
			catch (InternationalizationResourceNotInitializedException)
			{
				sName = string.Empty; // string table not initialized, leave method returning false
			}
			catch (ResourceStringUnavailableException)
			{
				sName = string.Empty; // string not found, leave method returning false
			}
			if (string.IsNullOrEmpty((sName)))
			{
				m_sName = m_sResourceIdForName.ToString();
				return false; // string table not found
			}
			m_sName = sName;
			return true;
		}

		/// <summary>
		/// Works the same way as SetGroupByResourceID, but for the description.
		/// </summary>
		private bool SetDescriptionByResourceID(ResourceIDItem sResourceIdForDescription)
		{
			m_sResourceIdForDescription = sResourceIdForDescription.ToString();
			string sDescription = string.Empty;
			try
			{
				sDescription = Translator.GetString(sResourceIdForDescription);
			}
			catch (InternationalizationResourceNotInitializedException)
			{
				sDescription = string.Empty; // string table not initialized, leave method returning false
			}
			catch (ResourceStringUnavailableException)
			{
				sDescription = string.Empty; // string not found, leave method returning false
			}
			if (string.IsNullOrEmpty(sDescription))
			{
				m_sDescription = m_sResourceIdForDescription.ToString();
				return false; // string table not found
			}
			m_sDescription = sDescription;
			return true;
		}

		protected Logger Logger
		{
			get
			{
				if (m_logger == null)
				{
					m_logger = new Logger(this, FunctionalArea.Security);
				}
				return m_logger;
			}
		}
	}
}
