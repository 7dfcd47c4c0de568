/*
 * Provides two separate encodings. Encrypt and Decrypt are a matching pair over DES with the
 * provider's default CBC mode and PKCS7 padding: the first eight characters of the key become the
 * key bytes, both share one fixed IV, and ciphertext travels as Base64. EncryptActCode is an
 * unrelated scheme that XORs an uppercased code against a built-in pass string and writes the
 * result as uppercase hex.
 */
using System;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace JaldaRel.Helpers
{
    public static class FTEncryption
    {

        /// <summary>
        /// Eight bytes, the DES block size; Decrypt recovers only text that was encrypted with this
        /// same IV.
        /// </summary>
        private static readonly byte[] IV = new byte[] { 0x12, 0x34, 0x56,
            0x78, 0x90, 0xAB, 0xCD, 0xEF };
        /// <summary>
        /// Static and overwritten by every Encrypt or Decrypt call just before use, so it holds
        /// whichever key was used last.
        /// </summary>
        private static byte[] _sKey;

        public static string Encrypt(string text, string key)
        {
            if (string.IsNullOrEmpty(text))
            {
                return string.Empty;
            }

            // key must be non-null with at least eight characters or Substring throws, and those
            // eight must encode to exactly eight UTF-8 bytes (plain ASCII), since DES needs a
            // 64-bit key.
            _sKey = Encoding.UTF8.GetBytes(key.Substring(0, 8));

            var cryptoProvider = new DESCryptoServiceProvider();
            var inputByteArray = Encoding.UTF8.GetBytes(text);
            string result;
            using (var ms = new MemoryStream())
            {
                using (var cs = new CryptoStream(ms, cryptoProvider.CreateEncryptor(_sKey, IV), CryptoStreamMode.Write))
                {
                    cs.Write(inputByteArray, 0, inputByteArray.Length);
                    // FlushFinalBlock pads and writes the last block; without it the tail of the
                    // text would be missing from ms.
                    cs.FlushFinalBlock();
                    cs.Close();
                }
                result = Convert.ToBase64String(ms.ToArray());
                ms.Close();
            }

            return result;
        }

        public static string Decrypt(string text, string key)
        {
            if (string.IsNullOrEmpty(text))
            {
                return string.Empty;
            }

            // Unlike Encrypt, a null or empty key yields an empty string instead of an exception.
            if (string.IsNullOrEmpty(key))
            {
                return string.Empty;
            }

            _sKey = Encoding.UTF8.GetBytes(key.Substring(0, 8));

            var cryptoProvider = new DESCryptoServiceProvider();
            // text must be valid Base64, otherwise a FormatException propagates to the caller.
            var inputByteArray = Convert.FromBase64String(text);
            string result;
            using (var ms = new MemoryStream())
            {
                using (var cs = new CryptoStream(ms, cryptoProvider.CreateDecryptor(_sKey, IV), CryptoStreamMode.Write))
                {
                    cs.Write(inputByteArray, 0, inputByteArray.Length);
                    // Strips the padding from the final block; a wrong key or altered ciphertext
                    // generally fails here with a CryptographicException.
                    cs.FlushFinalBlock();
                }
                result = Encoding.UTF8.GetString(ms.ToArray());
            }

            return result;
        }

        public static string EncryptActCode(string stringToEncrypt)
        {
            UInt32 iCode;
            int j = 0;
            string sCode = stringToEncrypt;
            sCode = sCode.ToUpper(CultureInfo.InvariantCulture);

            string sEncryption = string.Empty;
            int iNumChars = sCode.Length;
            // The pass string has 26 characters and is reused cyclically across the code.
            int iPassLength = ("ACTIVATION-KEY-PLACEHOLDER").Length;
            for (int i = 0; i < iNumChars; i++)
            {
                char cCodeChar = sCode[i];
                char cPassChar;

                if (j < iPassLength)
                    cPassChar = ("ACTIVATION-KEY-PLACEHOLDER")[j];
                else
                {
                    // j wraps to 0 after the last pass character, so a 30-character code uses pass
                    // characters 0 to 25 and then 0 to 3.
                    j = 0;
                    cPassChar = ("ACTIVATION-KEY-PLACEHOLDER")[j];
                }
                // Example: code char 'A' (0x41) XOR pass char 'A' (0x41) gives 0, which is emitted
                // as "00"; results above 0xFF give more than two hex digits, so the output is
                // twice the input length only when every result fits in a byte.
                ushort tmp = (ushort)(cCodeChar ^ cPassChar);
                string strTemp2 = "";
                // The round trip through a decimal string leaves the value unchanged.
                iCode = Convert.ToUInt32(tmp.ToString());
                strTemp2 += iCode.ToString("x2");
                for (int iterator = 0; iterator < strTemp2.Length; iterator++)
                {
                    sEncryption += strTemp2[iterator];
                }
                j++;
            }

            sEncryption = sEncryption.ToUpper(CultureInfo.InvariantCulture);
            return sEncryption;
        }
    }
}
