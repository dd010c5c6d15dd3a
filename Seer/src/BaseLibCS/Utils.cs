// Seer base library (the maker's own, in no registry): Utils, called as a class from the global namespace.
using System;
using System.IO;
using System.IO.Compression;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

public class Utils
{
    /// <summary>Multicast message of the user model.</summary>
    public enum MulticastMessage { UserModelChanged }

    /// <summary>Prefix that marks a string made by EncodeString.</summary>
    private const string ENCODED_PREFIX = "ENC:";

    public static byte[] BinarySerialize(object o)
    {
        using (var ms = new MemoryStream())
        {
            new BinaryFormatter().Serialize(ms, o);
            return ms.ToArray();
        }
    }

    public static object BinaryDeserialize(byte[] data, SerializationBinder binder)
    {
        using (var ms = new MemoryStream(data))
        {
            return new BinaryFormatter { Binder = binder }.Deserialize(ms);
        }
    }

    public static void WriteInteger(byte[] buffer, int index, int value)
    {
        BitConverter.GetBytes(value).CopyTo(buffer, index);
    }

    public static int ReadInteger(byte[] buffer, int index)
    {
        return BitConverter.ToInt32(buffer, index);
    }

    public static byte[] Compress(byte[] data)
    {
        using (var ms = new MemoryStream())
        {
            using (var gz = new GZipStream(ms, CompressionMode.Compress)) gz.Write(data, 0, data.Length);
            return ms.ToArray();
        }
    }

    public static byte[] DeCompress(byte[] data)
    {
        using (var gz = new GZipStream(new MemoryStream(data), CompressionMode.Decompress))
        using (var ms = new MemoryStream())
        {
            gz.CopyTo(ms);
            return ms.ToArray();
        }
    }

    /// <summary>Hex SHA-256 of the UTF-8 text: the form kept in users.PasswordHash.</summary>
    public static string H256(string text)
    {
        using (var sha = SHA256.Create())
        {
            var sb = new StringBuilder();
            foreach (var b in sha.ComputeHash(Encoding.UTF8.GetBytes(text ?? string.Empty))) sb.Append(b.ToString("x2"));
            return sb.ToString();
        }
    }

    /// <summary>Encodes a password for the wire ("ENC:" + base64).</summary>
    public static string EncodeString(string text)
    {
        return ENCODED_PREFIX + Convert.ToBase64String(Encoding.UTF8.GetBytes(text ?? string.Empty));
    }

    /// <summary>Decodes what EncodeString made; throws AccessViolationException for text that is not encoded.</summary>
    public static string DecodeString(string text)
    {
        if (text == null || !text.StartsWith(ENCODED_PREFIX, StringComparison.Ordinal))
            throw new AccessViolationException("String is not encoded");
        return Encoding.UTF8.GetString(Convert.FromBase64String(text.Substring(ENCODED_PREFIX.Length)));
    }

    /// <summary>AsyncCallback that disposes the proxy handed in as state.</summary>
    public static void DeferredDisposeCallback(IAsyncResult ar)
    {
        var d = ar.AsyncState as IDisposable;
        if (d != null) d.Dispose();
    }

    public Thread CreateWorkerThread(string name, Action work)
    {
        var t = new Thread(() => work()) { Name = name, IsBackground = true };
        t.Start();
        return t;
    }
}

namespace Seer.BaseLibCS.Utils
{
    /// <summary>Multicast notices of the security manager.</summary>
    public enum MulticastMessage
    {
        M_NC_SECURITY_DATA_HAS_CHANGED, M_NC_SECURITY_ACTIVE_PROFILE_HAS_CHANGED, M_NC_LEGACY_SECURITY_CHANGE
    }
}
