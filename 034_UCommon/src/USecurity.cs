/*
 * Encrypts and decrypts strings with AES and a key derived from a password, as hex text.
 * GenerateKey runs PBKDF2 with a fixed salt and 300 iterations, so one password always gives the
 * same 32-byte key. Aes256CbcEncrypt writes a fresh random IV followed by the cipher text and
 * hex-encodes both. Aes256CbcDecrypt reads the first 32 hex digits as the IV and the rest as
 * cipher text. Both wrap any failure in a plain Exception that keeps only the message.
 */
using System;
using System.Security.Cryptography;
using System.Text;


namespace UCommon
{
    public static class USecurity
    {
        private readonly static int NumKeyBytes = 32;

		/// <summary>
		/// One salt serves every password, so the derived key depends only on the password.
		/// </summary>
		private static byte[] Salt { get; set; } =
		{
			0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
			0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00
		};

		public static byte[] GenerateKey(string password)
		{
			Rfc2898DeriveBytes kdf = new Rfc2898DeriveBytes(password, Salt, 300);
			// NumKeyBytes is 32 bytes, which makes Aes use a 256-bit key.
			return kdf.GetBytes(NumKeyBytes);
		}

		public static string Aes256CbcEncrypt(string plainText, string key)
		{
			string encryptedText = null;

			try
			{
				byte[] encryptedbytes = null;

				using (Aes aesAlgorithm = Aes.Create())
				{
					aesAlgorithm.Key = GenerateKey(key);

					// Aes.Create defaults to CBC mode with PKCS7 padding and has already made a
					// random 16-byte IV.
					ICryptoTransform encryptor = aesAlgorithm.CreateEncryptor(aesAlgorithm.Key, aesAlgorithm.IV);

					using (System.IO.MemoryStream msEncrypt = new System.IO.MemoryStream())
					{
						// The random IV goes in front of the cipher text, where the decrypt reads it.
						msEncrypt.Write(aesAlgorithm.IV, 0, aesAlgorithm.IV.Length);
						using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write))
						{
							// Disposing the writer flushes its UTF-8 bytes and closes the
							// CryptoStream, which writes the final padded block; ToArray below
							// therefore sees the complete output.
							using (System.IO.StreamWriter swEncrypt = new System.IO.StreamWriter(csEncrypt))
							{
								//Write all data to the stream.
								swEncrypt.Write(plainText);
							}

							encryptedbytes = msEncrypt.ToArray();
						}
					}
				}

				StringBuilder sb = new StringBuilder();
				foreach (byte b in encryptedbytes)
				{
					sb.Append(b.ToString("X2"));
				}

				encryptedText = sb.ToString();
			}
			catch (Exception ex)
			{
				// The original exception type and stack are not kept, only the message.
				throw new Exception("Error encrypting: " + ex.Message);
			}

			return encryptedText;
		}

		public static string Aes256CbcDecrypt(string encryptedText, string key)
		{
			string decryptedText = null;

			try
			{
				byte[] decryptBytes = null;
				using (Aes aesAlgorithm = Aes.Create())
				{
					aesAlgorithm.Key = GenerateKey(key);
					// 32 hex digits are the 16-byte IV; a shorter input makes Substring throw,
					// which surfaces as "Error decrypting".
					aesAlgorithm.IV = UConverter.HexStringToByteArray(encryptedText.Substring(0, 32));

					ICryptoTransform decryptor = aesAlgorithm.CreateDecryptor(aesAlgorithm.Key, aesAlgorithm.IV);

					using (System.IO.MemoryStream msEncrypt = new System.IO.MemoryStream())
					{

						using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, decryptor, CryptoStreamMode.Write))
						{
							byte[] cipherBytes = UConverter.HexStringToByteArray(encryptedText.Substring(32));
							csEncrypt.Write(cipherBytes, 0, cipherBytes.Length);
							// FlushFinalBlock checks and removes the padding; a wrong key or
							// damaged text usually fails here with a CryptographicException.
							csEncrypt.FlushFinalBlock();

							decryptBytes = msEncrypt.ToArray();
						}
					}
				}

				// UTF-8 matches the StreamWriter used when encrypting.
				decryptedText = Encoding.UTF8.GetString(decryptBytes);

			}
			catch (Exception ex)
			{
				throw new Exception("Error decrypting: " + ex.Message);
			}

			return decryptedText;
		}
	}
}
