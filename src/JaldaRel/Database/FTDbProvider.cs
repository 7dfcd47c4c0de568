using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using JaldaRel.Log;

namespace JaldaRel.Database
{
    /// <summary>
    /// The application's own SQLite database. tblStores holds one row per store file: its saved
    /// password (encrypted by the caller), its GUID and the hash of its file times at the last
    /// backup. tblStorePairs links a source store's GUID to its backup's GUID. The tables are made
    /// on first use. Reads give "" or Guid.Empty when nothing is stored; errors are logged.
    /// </summary>
    public static class FTDbProvider
    {
        /// <summary>The database file, in the user's application data folder.</summary>
        public static string DatabasePath
        {
            get
            {
                return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "JaldaRel"), "JaldaRel.db");
            }
        }

        private static SQLiteConnection Open()
        {
            var path = DatabasePath;
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            var connection = new SQLiteConnection("Data Source=" + path + ";");
            connection.Open();
            using (var cmd = connection.CreateCommand())
            {
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS tblStores (FilePath TEXT PRIMARY KEY, Password TEXT, StoreGUID TEXT, StoreHash TEXT);" +
                                  "CREATE TABLE IF NOT EXISTS tblStorePairs (SrcGUID TEXT, DestGUID TEXT);";
                cmd.ExecuteNonQuery();
            }
            return connection;
        }

        /// <summary>Runs the work on the command for sql with its values @p0, @p1...; fallback on error.</summary>
        private static T Run<T>(string sql, T fallback, Func<SQLiteCommand, T> work, params object[] values)
        {
            try
            {
                using (var connection = Open())
                using (var cmd = connection.CreateCommand())
                {
                    cmd.CommandText = sql;
                    for (int i = 0; i < values.Length; i++)
                        cmd.Parameters.AddWithValue("@p" + i, values[i]);
                    return work(cmd);
                }
            }
            catch (Exception ex)
            {
                FTLog.Error(ex);
                return fallback;
            }
        }

        private static T Query<T>(string sql, T fallback, Func<object, T> convert, params object[] values)
        {
            return Run(sql, fallback, cmd =>
            {
                var value = cmd.ExecuteScalar();
                return value == null || value is DBNull ? fallback : convert(value);
            }, values);
        }

        private static void Execute(string sql, params object[] values)
        {
            Run(sql, 0, cmd => cmd.ExecuteNonQuery(), values);
        }

        public static string GetPassword(string filePath)
        {
            return Query("SELECT Password FROM tblStores WHERE FilePath = @p0", string.Empty, Convert.ToString, filePath);
        }

        public static void SetPassword(string filePath, string encryptedPassword)
        {
            Execute("INSERT OR IGNORE INTO tblStores (FilePath) VALUES (@p0); UPDATE tblStores SET Password = @p1 WHERE FilePath = @p0", filePath, encryptedPassword);
        }

        public static string GetStoreHash(string filePath)
        {
            return Query("SELECT StoreHash FROM tblStores WHERE FilePath = @p0", string.Empty, Convert.ToString, filePath);
        }

        public static Guid GetStoreGUID(string filePath)
        {
            return Query("SELECT StoreGUID FROM tblStores WHERE FilePath = @p0", Guid.Empty, v => new Guid(Convert.ToString(v)), filePath);
        }

        /// <summary>The GUID paired with this one: its backup's when isSource, else its source's.</summary>
        public static Guid GetStorePairGUID(Guid storeGuid, bool isSource)
        {
            var sql = isSource ? "SELECT DestGUID FROM tblStorePairs WHERE SrcGUID = @p0" : "SELECT SrcGUID FROM tblStorePairs WHERE DestGUID = @p0";
            return Query(sql, Guid.Empty, v => new Guid(Convert.ToString(v)), storeGuid.ToString());
        }

        public static string GetStorePath(Guid storeGuid)
        {
            return Query("SELECT FilePath FROM tblStores WHERE StoreGUID = @p0", string.Empty, Convert.ToString, storeGuid.ToString());
        }

        /// <summary>Every pair, source GUID to backup GUID.</summary>
        public static Dictionary<Guid, Guid> GetStoreIDList()
        {
            var result = new Dictionary<Guid, Guid>();
            return Run("SELECT SrcGUID, DestGUID FROM tblStorePairs", result, cmd =>
            {
                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                        result[new Guid(reader.GetString(0))] = new Guid(reader.GetString(1));
                }
                return result;
            });
        }

        /// <summary>Drops every pair these stores are part of, and their GUIDs and hashes.</summary>
        public static void RemoveStoresMetadata(params Guid[] storeGuids)
        {
            foreach (var guid in storeGuids.Select(g => g.ToString()))
            {
                Execute("DELETE FROM tblStorePairs WHERE SrcGUID = @p0 OR DestGUID = @p0", guid);
                Execute("UPDATE tblStores SET StoreGUID = NULL, StoreHash = NULL WHERE StoreGUID = @p0", guid);
            }
        }
    }
}
