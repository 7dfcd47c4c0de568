/*
 * Keeps per-item sync flags and discovered-file stats in a SQLite file derived from the given
 * path. The constructor builds the file name, makes its folder and creates both tables; a failure
 * while creating the tables is rethrown as DataBaseException. Every public method opens its own
 * connection, works inside a transaction and disposes both before returning. Errors are logged and
 * swallowed, so callers get false, an empty or partly filled dictionary, or a default struct.
 * UpdateLastSyncData and UpdateDiscoveredFileStats first read through another public method on a
 * separate connection and then write on a new one, so the read and the write are not one
 * transaction.
 */
using JaldaRel.Log;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SQLite;
using System.IO;

namespace JaldaRel.SyncObserver
{

    public class SyncDatabase
    {
        /// <summary>
        /// Set once by the constructor; it stays null when the path has no directory part.
        /// </summary>
        private string ConnectionString;

        /// <summary>
        /// Every ".db" in the path becomes ".syncDB", directory names included: "C:\sync\items.db"
        /// gives "C:\sync\items.syncDB". A path with no directory part, such as "items.db", ends
        /// the constructor early with no tables created.
        /// </summary>
        public SyncDatabase(string DbPath)
        {
            string password = "";
            DbPath = DbPath.Replace(".db", ".syncDB");
            string directoryName = Path.GetDirectoryName(DbPath);
            if (string.IsNullOrEmpty(directoryName))
            {
                return;
            }

            var folder = new DirectoryInfo(directoryName);
            if (!folder.Exists)
            {
                folder.Create();
            }

            // password is empty here, so the connection string holds only the data source.
            if (string.IsNullOrEmpty(password))
            {
                ConnectionString = $"Data Source={DbPath};";
            }
            else
            {
                ConnectionString = string.Format("Data Source={0};Password={1};", DbPath, password);
            }

            // Runs last, so the tables are created only after the connection string is set.
            CreateDB();
        }

        /// <summary>
        /// Returns a new, unopened connection on each call; the caller opens it and disposes it.
        /// </summary>
        public SQLiteConnection GetSqlConnection()
        {
            return new SQLiteConnection(ConnectionString, true);
        }

        /// <summary>
        /// Reads isSynced from the first row for the entry ID. No row, or any error, gives false,
        /// so a failed read looks the same as an unsynced item.
        /// </summary>
        public bool IsLastSyncCompleted(string entryId)
        {
            bool synced = false;
            try
            {
                // Each method disposes its connection when it returns, closing the file.
                using var sqlConnection = GetSqlConnection();
                if (sqlConnection.State == System.Data.ConnectionState.Closed)
                {
                    sqlConnection.Open();
                }

                using (var syncToExchangeTransaction = sqlConnection.BeginTransaction())
                {
                    using (var cmd = sqlConnection.CreateCommand())
                    {
                        cmd.CommandText = @"SELECT isSynced FROM syncToExchange WHERE entryID = @entryId";

                        cmd.Parameters.AddWithValue("@entryId", entryId);
                        using (SQLiteDataReader sqliteDatareader = cmd.ExecuteReader())
                        {
                            if (sqliteDatareader.Read())
                            {
                                synced = sqliteDatareader.GetBoolean(0);
                            }
                        }
                        cmd.Parameters.Clear();
                    }

                    syncToExchangeTransaction.Commit();
                }
            }
            catch (Exception e)
            {
                FTLog.Error("Fail retrieving last sync data. ", e);
            }

            return synced;
        }

        /// <summary>
        /// Entry IDs are the keys; a repeated entryID row keeps one entry, the last one read, and
        /// the rows after it are still read.
        /// </summary>
        public Dictionary<string, bool> GetAllSyncData(bool getOnlyNotSynced = false)
        {
            Dictionary<string, bool> allSyncData = new Dictionary<string, bool>();
            try
            {
                using var sqlConnection = GetSqlConnection();
                if (sqlConnection.State == System.Data.ConnectionState.Closed)
                {
                    sqlConnection.Open();
                }

                using (var syncToExchangeTransaction = sqlConnection.BeginTransaction())
                {
                    using (var cmd = sqlConnection.CreateCommand())
                    {
                        if (getOnlyNotSynced)
                        {
                            // The false filter is bound as a parameter; without the flag, every
                            // row is returned whatever its isSynced value.
                            cmd.CommandText = @"SELECT entryID, isSynced FROM syncToExchange WHERE isSynced = @comparrer";
                            cmd.Parameters.AddWithValue("@comparrer", false);
                        }
                        else
                        {
                            cmd.CommandText = @"SELECT entryID, isSynced FROM syncToExchange";
                        }

                        using (SQLiteDataReader sqliteDatareader = cmd.ExecuteReader())
                        {
                            while (sqliteDatareader.Read())
                            {
                                allSyncData[sqliteDatareader.GetString(0)] = sqliteDatareader.GetBoolean(1);
                            }
                        }
                        cmd.Parameters.Clear();
                    }

                    syncToExchangeTransaction.Commit();
                }
            }
            catch (Exception e)
            {
                // The dictionary is filled row by row, so an error partway through returns the
                // rows already read rather than an empty dictionary.
                FTLog.Error(e);
            }

            return allSyncData;
        }

        /// <summary>
        /// Deletes every row for the entry ID, since the table has no unique key; when nothing
        /// matches, nothing is deleted and no error is raised.
        /// </summary>
        public void RemoveFromDatabase(string entryID)
        {
            try
            {
                using var sqlConnection = GetSqlConnection();
                if (sqlConnection.State == System.Data.ConnectionState.Closed)
                {
                    sqlConnection.Open();
                }

                using (var transaction = sqlConnection.BeginTransaction())
                {
                    using (var cmd = sqlConnection.CreateCommand())
                    {
                        cmd.CommandText = @"DELETE FROM syncToExchange WHERE entryID = @entryId";

                        cmd.Parameters.AddWithValue("@entryId", entryID);
                        cmd.ExecuteNonQuery();
                        cmd.Parameters.Clear();
                    }

                    transaction.Commit();
                }
            }
            catch (Exception e)
            {
                FTLog.Error("Faield to remove sync entry from database. ", e);
            }
        }

        /// <summary>
        /// A false isSynced inserts a row, and a true one deletes it. No insert ever stores true,
        /// so IsLastSyncCompleted reads false for every stored row; the insert therefore first
        /// deletes any row the item has, and calling this twice with false keeps one row.
        /// </summary>
        public void UpdateLastSyncData(string entryId, bool isSynced)
        {
            try
            {
                // This read runs on its own connection before this one opens. Because it returns
                // false for a missing row or an error, a new item takes the insert branch.
                bool synced = IsLastSyncCompleted(entryId);

                using var sqlConnection = GetSqlConnection();
                if (sqlConnection.State == System.Data.ConnectionState.Closed)
                {
                    sqlConnection.Open();
                }

                using (var syncToExchangeTransaction = sqlConnection.BeginTransaction())
                {
                    using (var cmd = sqlConnection.CreateCommand())
                    {
                        if (!synced && !isSynced)
                        {
                            cmd.CommandText = @"DELETE FROM syncToExchange WHERE entryID = @entryId";
                            cmd.Parameters.AddWithValue("@entryId", entryId);
                            cmd.ExecuteNonQuery();
                            // Clearing here also drops @entryId, which is why @entryId is added
                            // again after the branches.
                            cmd.Parameters.Clear();
                            cmd.CommandText = @"INSERT INTO syncToExchange (entryID, isSynced) VALUES (@entryId, @isSynced)";
                        }
                        else if (!synced & isSynced)
                        {
                            cmd.CommandText = @"DELETE FROM syncToExchange WHERE entryID = @entryId";
                        }

                        // Only the insert needs @isSynced; the delete in the second branch binds
                        // @entryId alone.
                        if (!synced && !isSynced)
                        {
                            cmd.Parameters.AddWithValue("@isSynced", isSynced);
                        }
                        cmd.Parameters.AddWithValue("@entryId", entryId);

                        // Runs the INSERT in the first case or the DELETE in the second; in the
                        // first case the earlier DELETE has already run in this transaction.
                        cmd.ExecuteNonQuery();
                        cmd.Parameters.Clear();
                    }

                    // If the insert throws, the transaction is disposed without a commit, so the
                    // delete before it is rolled back and the old row stays.
                    syncToExchangeTransaction.Commit();
                }
            }
            catch (Exception e)
            {
                FTLog.Error("Failed updating syncToExchange table. ", e);
            }
        }

        /// <summary>
        /// Looks up the stored row by path, then updates that row or inserts a new one; FileName is
        /// written to no column.
        /// </summary>
        public void UpdateDiscoveredFileStats(DiscoveryFileStats stats)
        {
            try
            {
                var prevStats = GetDiscoveredFileStats(stats.FilePath);
                // A stored row with an empty ID counts as absent, so a second row with the same
                // path is inserted beside it.
                var prevStatsExists = !string.IsNullOrEmpty(prevStats.Id);
                if (prevStatsExists)
                {
                    if (
                        stats.FilePath == prevStats.FilePath
                        &&
                        stats.FileSizeInMB == prevStats.FileSizeInMB
                        &&
                        stats.AccountName == prevStats.AccountName
                        &&
                        stats.IsConnectedToOutlook == prevStats.IsConnectedToOutlook
                        )
                    {
                        return;
                    }
                }

                using var sqlConnection = GetSqlConnection();
                if (sqlConnection.State == System.Data.ConnectionState.Closed)
                {
                    sqlConnection.Open();
                }

                using (var discoveryFileTransaction = sqlConnection.BeginTransaction())
                {
                    using (var cmd = sqlConnection.CreateCommand())
                    {
                        if (prevStatsExists)
                        {
                            // The row is matched by the caller's Id, not the stored one, so this
                            // changes the found row only when the two Ids agree; path is rewritten
                            // too.
                            cmd.CommandText = @"UPDATE discoveryFile SET fileSize = @fileSize, AccountName = @accountName, isConnectedToOutlook = @connectedToOutlook, path = @filePath WHERE ID = @Id";
                        }
                        else
                        {
                            cmd.CommandText = @"INSERT INTO discoveryFile (path, fileSize, AccountName, isConnectedToOutlook, ID) VALUES (@filePath, @fileSize, @accountName, @connectedToOutlook, @Id)";
                        }

                        cmd.Parameters.AddWithValue("@filePath", stats.FilePath);
                        cmd.Parameters.AddWithValue("@fileSize", stats.FileSizeInMB);
                        cmd.Parameters.AddWithValue("@accountName", stats.AccountName);
                        cmd.Parameters.AddWithValue("@connectedToOutlook", stats.IsConnectedToOutlook);
                        cmd.Parameters.AddWithValue("@Id", stats.Id);

                        cmd.ExecuteNonQuery();
                        cmd.Parameters.Clear();
                    }

                    discoveryFileTransaction.Commit();
                }
            }
            catch (Exception e)
            {
                // On an error the transaction is disposed uncommitted, so nothing from this call
                // is written.
                FTLog.Error("Failed to set discovered file stats to database. ", e);
            }
        }

        /// <summary>
        /// Returns the first row whose path matches, or a default struct when none matches or the
        /// read fails. FilePath and FileName are never filled in, so callers always get them back
        /// null.
        /// </summary>
        public DiscoveryFileStats GetDiscoveredFileStats(string filePath)
        {
            DiscoveryFileStats fileStats = default(DiscoveryFileStats);
            try
            {
                using var sqlConnection = GetSqlConnection();
                if (sqlConnection.State == System.Data.ConnectionState.Closed)
                {
                    sqlConnection.Open();
                }

                using (var discoveryTransaction = sqlConnection.BeginTransaction())
                {
                    using (var cmd = sqlConnection.CreateCommand())
                    {
                        cmd.CommandText = @"SELECT fileSize, AccountName, isConnectedToOutlook, ID FROM discoveryFile WHERE path = @filePath";

                        cmd.Parameters.AddWithValue("@filePath", filePath);
                        using (SQLiteDataReader sqliteDatareader = cmd.ExecuteReader())
                        {
                            if (sqliteDatareader.Read())
                            {
                                // Id is read last, so if an earlier Get throws, the partly filled
                                // struct that is returned still has a null Id and reads as not
                                // found.
                                fileStats.FileSizeInMB = sqliteDatareader.GetDouble(0);
                                fileStats.AccountName = sqliteDatareader.GetString(1);
                                fileStats.IsConnectedToOutlook = sqliteDatareader.GetBoolean(2);
                                fileStats.Id = sqliteDatareader.GetString(3);
                            }
                        }
                        cmd.Parameters.Clear();
                    }

                    discoveryTransaction.Commit();
                }
            }
            catch (Exception e)
            {
                FTLog.Error("Failed retrieving file stats from database. ", e);
            }

            return fileStats;
        }

        /// <summary>
        /// Both tables are created in one transaction with IF NOT EXISTS, so opening an existing
        /// file changes nothing. Neither table has a key, so duplicate rows are possible, which is
        /// why the deletes remove every match.
        /// </summary>
        private void CreateDB()
        {
            try
            {
                using (var connection = GetSqlConnection())
                {
                    connection.Open();
                    using (var transaction = connection.BeginTransaction())
                    {
                        try
                        {
                            SQLiteCommand Command;
                            using (Command = connection.CreateCommand())
                            {
                                ExecuteNonQuery(ref Command, @"CREATE TABLE IF NOT EXISTS syncToExchange (entryID STRING, isSynced BOOLEAN);");
                                ExecuteNonQuery(ref Command, @"CREATE TABLE IF NOT EXISTS discoveryFile (path STRING, fileSize DOUBLE, AccountName STRING, isConnectedToOutlook BOOLEAN, ID STRING)");
                            }

                            transaction.Commit();
                        }
                        catch (Exception)
                        {
                            // After the rollback the error goes on to the outer catch, which logs
                            // it and throws DataBaseException.
                            transaction.Rollback();
                            throw;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error("Failed on creating syncToExchange data table. ", e);
                // Because this is thrown out of the constructor, construction fails instead of
                // returning an object whose tables may be missing. The type is internal, so code
                // outside this assembly can catch it only through a base type such as Exception.
                throw new DataBaseException();
            }
        }

        /// <summary>
        /// Reuses one command for several statements by swapping its text before each run.
        /// </summary>
        private void ExecuteNonQuery(ref SQLiteCommand cmd, string queryText)
        {
            cmd.CommandText = queryText;
            cmd.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Carries no message and no inner exception; the cause appears only in the log entry written
    /// just before it is thrown.
    /// </summary>
    internal class DataBaseException : Exception
    {
        public DataBaseException()
        {
        }
    }
}
