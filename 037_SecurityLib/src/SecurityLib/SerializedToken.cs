using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using System.Xml.Serialization;

using Seer.BaseLibCS;

namespace SecurityLib
{
    /// <summary>
    /// A serialized principal token object.  This is used by the client for the local cache.
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "http://schemas.ixtano.com/SharedTypes")]
    public class SerializedToken
    {
        #region Member Data

        private Guid m_tokenId = new Guid();
        private Guid m_principalId = new Guid();
        private int m_profileId = new int();

        private string m_principalName;
        /// <summary>
        /// Defaults to 1; Serialize and Deserialize read this field to choose the byte layout, and
        /// any other value produces or accepts no claim data.
        /// </summary>
        private int m_version = 1;

        [XmlIgnore]
        private List<SecurityClaim> m_claimList = new List<SecurityClaim>();

        #endregion

        private const int SERIALIZATION_VERSION = 1;

        /// <summary>
        /// Initializes a new instance of the <see cref="SerializedToken"/> class.
        /// </summary>
        public SerializedToken()
        {
        }

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="SerializedToken"/> class.
        /// </summary>
        /// <param name="token">The token to serialize.</param>
        /// <param name="profileId">The profile which the token is derived for.</param>
        /// <param name="name">The name of the security principal.</param>
        internal SerializedToken(IPrincipalToken token, int profileId, string name)
        {
            m_claimList = new List<SecurityClaim>();
            m_claimList.AddRange(token.AllClaims);
            m_tokenId = token.TokenID;
            m_principalId = token.PrincipalID;
            m_profileId = profileId;
            m_principalName = name;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets an integer which represents the Serialization interface version.  Used to help maintain backwards compatibility in the future while allowing changes to the format for conserving space.
        /// </summary>
        /// <value>The version.</value>
        public int Version
        {
            get { return m_version; }
            set { m_version = value; }
        }

        /// <summary>
        /// Gets or sets the token id.
        /// </summary>
        /// <value>The token id.</value>
        public Guid TokenId
        {
            get { return m_tokenId; }
            set { m_tokenId = value; }
        }

        /// <summary>
        /// Gets or sets the principal id.
        /// </summary>
        /// <value>The principal id.</value>
        public Guid PrincipalId
        {
            get { return m_principalId; }
            set { m_principalId = value; }
        }

        /// <summary>
        /// Gets or sets the profile id.
        /// </summary>
        /// <value>The profile id.</value>
        public int ProfileId
        {
            get { return m_profileId; }
            set { m_profileId = value; }
        }

        /// <summary>
        /// Gets or sets the name of the principal.
        /// </summary>
        /// <value>The name of the principal.</value>
        [XmlIgnore]
        internal string PrincipalName
        {
            get { return m_principalName; }
            set { m_principalName = value; }
        }

        /// <summary>
        /// Gets or sets the claims.
        /// </summary>
        /// <value>The claims.</value>
        [XmlIgnore]
        internal SecurityClaim[] Claims
        {
            get { return m_claimList.ToArray(); }
            set { m_claimList = new List<SecurityClaim>(value); }
        }

        /// <summary>
        /// Gets or sets the claim data.  This is the serialized principal name and claims.
        /// </summary>
        /// <value>The claim data.</value>
        public byte[] ClaimData
        {
            // Any failure during serialization yields an empty array instead of an exception.
            get
            {
                try
                {
                    return Serialize();
                }
                catch
                {
                    return new byte[0];
                }
            }
            set
            {
                // Failures are swallowed, so bad data leaves the name and claims as they were, or
                // partly set.
                try
                {
                    Deserialize(value);
                }
                catch
                {
                }
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Serializes the token.
        /// </summary>
        /// <param name="token">The token.</param>
        public static byte[] SerializeToken(SerializedToken token)
        {
            return Utils.BinarySerialize(token);
        }

        /// <summary>
        /// Deserializes the token.
        /// </summary>
        /// <param name="tokenData">The token data.</param>
        public static SerializedToken DeserializeToken(byte[] tokenData)
        {
            // The binder restricts which types the binary data may contain.
            return Utils.BinaryDeserialize(tokenData, new SerializedTokenDeserializationBinder()) as SerializedToken;
        }

        /// <summary>
        /// Gets the token.
        /// </summary>
        public IPrincipalToken GetPrincipalToken()
        {
            // The system user name gives a system token, which carries no profile or claims.
            if (m_principalName == SecurityLib.CSecurityManagerBase.SYSTEM_USERNAME)
            {
                return new SystemToken(m_principalId, m_tokenId);
            }
            else
            {
                PrincipalToken token = new PrincipalToken(m_principalId, m_tokenId, m_profileId);
                token.LoadClaims(Claims);
                return token;
            }
        }

        #endregion

        #region Serialization Routines.
        private byte[] Serialize()
        {
            byte[] returnData;

            switch (m_version)
            {
                case 1:
                    returnData = Serialize_v1();
                    break;
                default:
                    returnData = new byte[0];//I dont know how we would have ended up here.
                    break;
            }

            return returnData;
        }

        //The format is (all lengths are ints, 32 bits): 
        //[length][binary serialized principal name][length][binary serialized claims]
        private byte[] Serialize_v1()
        {
            byte[] serializedClaims;
            byte[] serializedPrincipal;
            byte[] returnData;

            serializedPrincipal = Utils.BinarySerialize(m_principalName);
            serializedClaims = Utils.BinarySerialize(m_claimList);

            // Two 4-byte length prefixes add 8 bytes; a 40-byte name and a 200-byte claim list
            // give 248 bytes before compression.
            returnData = new byte[serializedPrincipal.Length + serializedClaims.Length + 8];

            int iIndex = 0;

            Utils.WriteInteger(returnData, iIndex, serializedPrincipal.Length);
            Array.Copy(serializedPrincipal, 0, returnData, iIndex + 4, serializedPrincipal.Length);

            iIndex = iIndex + 4 + serializedPrincipal.Length;

            Utils.WriteInteger(returnData, iIndex, serializedClaims.Length);
            Array.Copy(serializedClaims, 0, returnData, iIndex + 4, serializedClaims.Length);

            return Utils.Compress(returnData);//Return the compress data because it could be pretty big.
        }

        private void Deserialize(byte[] claimData)
        {
            switch (m_version)
            {
                case 1:
                    Deserialize_v1(claimData);
                    break;
            }
        }

        private void Deserialize_v1(byte[] claimData)
        {
            byte[] uncompressedData = Utils.DeCompress(claimData);

            int iIndex = 0;

            // Reads the layout written by Serialize_v1: each segment is its 4-byte length followed
            // by that many bytes.
            int iLength = Utils.ReadInteger(uncompressedData, iIndex);
            m_principalName = DeserializeSegment(uncompressedData, iIndex + 4, iLength) as string;
            iIndex = iIndex + iLength + 4;

            iLength = Utils.ReadInteger(uncompressedData, iIndex);
            // If the segment is not a list of claims, the "as" cast leaves the list null.
            m_claimList = DeserializeSegment(uncompressedData, iIndex + 4, iLength) as List<SecurityClaim>;
        }

        private static object DeserializeSegment(byte[] data, int offset, int length)
        {
            byte[] segment = new byte[length];
            Array.Copy(data, offset, segment, 0, length);
            return Utils.BinaryDeserialize(segment, new SerializedTokenDeserializationBinder());
        }
        #endregion
    }

    /// <summary>
    /// Limits binary deserialization of cached tokens to this assembly's types, primitives, enums,
    /// a few common value types, arrays of these, and generic collections built from them.
    /// </summary>
    internal sealed class SerializedTokenDeserializationBinder : SerializationBinder
    {
        static private string _executingAssemblyName;
        static private string _assemblySearchString;

        static SerializedTokenDeserializationBinder()
        {
            AssemblyName asmName = new AssemblyName(Assembly.GetExecutingAssembly().FullName);
            _executingAssemblyName = asmName.FullName;
            _assemblySearchString = string.Format("{0},", asmName.Name);
        }

        public override Type BindToType(string assemblyName, string typeName)
        {
            // Any version of this assembly binds to the running one, so tokens cached by another
            // build still load.
            if (assemblyName.StartsWith(_assemblySearchString))
            {
                assemblyName = _executingAssemblyName;
            }
            Type type = Type.GetType(string.Format("{0}, {1}", typeName, assemblyName));
            if (type == null || !IsPermittedType(type))
            {
                throw new SerializationException(string.Format("Type {0}, {1} is not permitted in a serialized token.", typeName, assemblyName));
            }
            return type;
        }

        private static bool IsPermittedType(Type type)
        {
            // Arrays are allowed only when their element type is allowed.
            if (type.IsArray)
            {
                return IsPermittedType(type.GetElementType());
            }
            if (type.Assembly == typeof(SerializedTokenDeserializationBinder).Assembly)
            {
                return true;
            }
            if (type.IsPrimitive || type.IsEnum || type == typeof(string) || type == typeof(Guid) ||
                type == typeof(DateTime) || type == typeof(TimeSpan) || type == typeof(decimal))
            {
                return true;
            }
            // Generic collections must come from the core library and every type argument must
            // itself be allowed, checked recursively.
            if (type.IsGenericType && type.Namespace == "System.Collections.Generic" && type.Assembly == typeof(List<>).Assembly)
            {
                foreach (Type argument in type.GetGenericArguments())
                {
                    if (!IsPermittedType(argument))
                    {
                        return false;
                    }
                }
                return true;
            }
            return false;
        }
    }
}
