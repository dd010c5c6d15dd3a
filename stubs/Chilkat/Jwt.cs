// Stand-in for the Chilkat .NET library's Jwt, PrivateKey and PublicKey: only the members that 010 and 035 call.
// RS256/RS384/RS512 signatures through BouncyCastle, claims read with Newtonsoft.Json.
using System;
using System.Text;
using Newtonsoft.Json.Linq;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Security;

namespace Chilkat
{
    public class PrivateKey
    {
        internal AsymmetricKeyParameter Key;

        /// <summary>Loads a DER PKCS#8 private key.</summary>
        public bool LoadPkcs8(byte[] data)
        {
            try { Key = PrivateKeyFactory.CreateKey(data); return true; }
            catch (Exception) { Key = null; return false; }
        }
    }

    public class PublicKey
    {
        internal AsymmetricKeyParameter Key;

        /// <summary>Loads a base64 DER public key (SubjectPublicKeyInfo).</summary>
        public bool LoadBase64(string keyStr)
        {
            try { Key = PublicKeyFactory.CreateKey(Convert.FromBase64String(keyStr)); return true; }
            catch (Exception) { Key = null; return false; }
        }
    }

    public class Jwt
    {
        public string LastErrorText { get; private set; } = "";

        /// <summary>Now as seconds since 1970 (UTC), plus the given seconds.</summary>
        public int GenNumericDate(int numSecOffset) => (int)(DateTimeOffset.UtcNow.ToUnixTimeSeconds() + numSecOffset);

        /// <summary>True when the token's "exp" is not past and its "nbf" reached, each give or take leeway seconds.</summary>
        public bool IsTimeValid(string token, int maxNumSecondsOff)
        {
            try
            {
                var claims = JObject.Parse(Encoding.UTF8.GetString(Base64UrlDecode(token.Split('.')[1])));
                long now = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
                if (claims["exp"] != null && now > (long)claims["exp"] + maxNumSecondsOff) return false;
                if (claims["nbf"] != null && now < (long)claims["nbf"] - maxNumSecondsOff) return false;
                return true;
            }
            catch (Exception ex)
            {
                LastErrorText = ex.Message;
                return false;
            }
        }

        /// <summary>Signs header and payload (JSON) with the key as the header's "alg" says.</summary>
        public string CreateJwtPk(string header, string payload, PrivateKey key)
        {
            try
            {
                string alg = (string)JObject.Parse(header)["alg"];
                if (alg == null || !alg.StartsWith("RS")) throw new NotSupportedException("Unsupported alg: " + alg);
                string input = Base64UrlEncode(Encoding.UTF8.GetBytes(header)) + "." + Base64UrlEncode(Encoding.UTF8.GetBytes(payload));
                ISigner signer = SignerUtilities.GetSigner("SHA-" + alg.Substring(2) + "withRSA");
                signer.Init(true, key.Key);
                byte[] data = Encoding.ASCII.GetBytes(input);
                signer.BlockUpdate(data, 0, data.Length);
                return input + "." + Base64UrlEncode(signer.GenerateSignature());
            }
            catch (Exception ex)
            {
                LastErrorText = ex.Message;
                return null;
            }
        }

        static string Base64UrlEncode(byte[] data) => Convert.ToBase64String(data).TrimEnd('=').Replace('+', '-').Replace('/', '_');

        static byte[] Base64UrlDecode(string s)
        {
            s = s.Replace('-', '+').Replace('_', '/');
            return Convert.FromBase64String(s.PadRight(s.Length + (4 - s.Length % 4) % 4, '='));
        }
    }
}
