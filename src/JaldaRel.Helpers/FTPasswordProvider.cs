/*
 * Stores and reads per-PST passwords in encrypted form. AddPassword encrypts with a constant key
 * held in this class and hands the result to FTDbProvider; GetPassword decrypts what FTDbProvider
 * returns for the same path.
 */
using System;

using JaldaRel.Database;

namespace JaldaRel.Helpers
{
    public static class FTPasswordProvider
    {
        private const string encryptionKey = "XXXXXXXX";

        public static string GetPassword(string pstPath)
        {
            return Decrypt(FTDbProvider.GetPassword(pstPath));
        }

        public static void AddPassword(string pstPath, string password)
        {
            FTDbProvider.SetPassword(pstPath, Encrypt(password));
        }

        /// <summary>
        /// Errors from FTEncryption are logged and swallowed. A failed encryption stores an empty
        /// string and a failed decryption returns one, so callers cannot tell either from an empty
        /// password.
        /// </summary>
        private static string Encrypt(string password)
        {
            string encryptedText = string.Empty;
            try
            {
                encryptedText = FTEncryption.Encrypt(password, encryptionKey);
            }
            catch (Exception ex)
            {
                Log.FTLog.Error(ex.Message);
            }
            return encryptedText;
        }

        private static string Decrypt(string password)
        {
            string decryptedText = string.Empty;
            try
            {
                decryptedText = FTEncryption.Decrypt(password, encryptionKey);
            }
            catch (Exception ex)
            {
                Log.FTLog.Error(ex.Message);
            }
            return decryptedText;
        }
    }
}
