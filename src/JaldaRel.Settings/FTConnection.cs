/*
 * Wraps the Connection entry for one ConnectionType and exposes its per-connection limits as
 * properties that always yield a value. Each getter resolves in order: the built-in default when
 * the group is flagged as default, then the value stored on this type's own Connection, then the
 * value stored on the Wan entry of the same list, and finally the DefaultsManager default for this
 * type. Setters write onto the own Connection, creating and appending it to ConnectionList if
 * missing, and do nothing for a default-flagged group. DefaultsManager.Initialize must have run
 * before any getter is used.
 */
using System.Collections.Generic;
using System.Linq;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace JaldaRel.Settings
{
    /// <summary>
    /// Equality is decided by resolved property values, not by the identity of the underlying
    /// Connection objects.
    /// </summary>
    public class FTConnection : SettingsGroup, System.IEquatable<FTConnection>
    {
        public ConnectionType Type { get; set; }
        public Connection Connection { get; set; }
        public List<Connection> ConnectionList { get; set; }

        /// <summary>
        /// Looks for the requested type first in the passed list, then in the settings' own
        /// Connections; if neither has it, a new Connection is created and appended to
        /// ConnectionList. Afterwards Connection and ConnectionList are both non-null. Example:
        /// connectionList null, Settings.Connections holding only a Wan entry, type Lan: nothing
        /// matches, a new list holding just the new Lan entry is created, and Settings.Connections
        /// is left unchanged.
        /// </summary>
        public FTConnection(SafePSTMonitor.Common.SpbClient.Data.Settings settings, List<Connection> connectionList,  bool isDefaultValue, ConnectionType type) 
            : base(settings, isDefaultValue)
        {
            Type = type;
            ConnectionList = connectionList;
            
            // The passed list is kept as ConnectionList even when it lacks this type, so a
            // Connection created below is appended to the caller's own list.
            if(connectionList != null)
                Connection = connectionList.FirstOrDefault(c=>c.Type == type);
            if (Connection == null && Settings.Connections != null)
            {
                Connection = Settings.Connections.FirstOrDefault(c=>c.Type == type);
                // ConnectionList switches to the settings' list only when the match came from
                // there, so later Wan lookups and appends use the list that owns this Connection.
                if (Connection != null)
                    ConnectionList = Settings.Connections;
            }
            if (Connection == null)
            {
                Connection = new Connection {Type = this.Type};
                if (ConnectionList == null)
                {
                    ConnectionList = new List<Connection>();
                }
                // Any field left without a value on the new entry falls through to the Wan entry
                // or to the defaults in the getters.
                ConnectionList.Add(Connection);
            }
        }

        /// <summary>
        /// Unlike the other getters, this one checks DefaultValue before reading the default and
        /// tests the stored list for null instead of HasValue. A returned default is the shared
        /// list instance held by DefaultsManager.
        /// </summary>
        public List<string> IPRange
        {
            get
            {
                if (DefaultValue)
                    return (List<string>)DefaultsManager.GetValue("Connection[{0}]\\IPRange", Type);
                if (Connection != null)
                   if(Connection.IPRange != null)
                        return Connection.IPRange;
                if (ConnectionList != null)
                {
                    // The Wan entry serves as the fallback for the other types; for a Wan group
                    // this finds the same entry already checked above.
                    var c = ConnectionList.FirstOrDefault(x => x.Type == ConnectionType.Wan);
                    if (c != null)
                        if (c.IPRange != null)
                            return c.IPRange;
                }
                
                return (List<string>)DefaultsManager.GetValue("Connection[{0}]\\IPRange", Type);
            }
            // The assigned list is stored by reference on the Connection, not copied.
            set
            {
                // Writes to a default-flagged group are dropped silently and the getter keeps
                // returning the default.
                if (DefaultValue)
                    return;
                // The constructor leaves Connection non-null, so this branch runs only if a caller
                // has set the Connection property to null; the rebuilt entry is appended to
                // ConnectionList.
                if (Connection == null)
                {
                    Connection = new Connection {Type = this.Type};
                    if (ConnectionList == null)
                    {
                        ConnectionList = new List<Connection>();
                    }
                    ConnectionList.Add(Connection);
                }
                Connection.IPRange = value;
            }
        }

        /// <summary>
        /// Example: a Lan group whose own entry has no value while the Wan entry in its list holds
        /// 85 returns 85; if the Wan entry has none either, it returns the Lan default of 70.
        /// </summary>
        public int UsagePercentMaxValue
        {
            get
            {
                // The default is read first on every path, so a Type with no matching key makes
                // GetValue throw even when a value is stored.
                int result = (int)DefaultsManager.GetValue("Connection[{0}]\\UsagePercentMaxValue", Type);
                if (DefaultValue)
                    return result;
                if (Connection != null)
                {
                    if (Connection.UsagePercentMaxValue.HasValue)
                        return Connection.UsagePercentMaxValue.Value;
                }
                if (ConnectionList != null)
                {
                    var c = ConnectionList.FirstOrDefault(x => x.Type == ConnectionType.Wan);
                    if (c != null)
                        if (c.UsagePercentMaxValue.HasValue)
                            return c.UsagePercentMaxValue.Value;
                }
                return result;
            }
            set
            {
                if (DefaultValue)
                    return;
                if (Connection == null)
                {
                    Connection = new Connection { Type = this.Type };
                    if (ConnectionList == null)
                    {
                        ConnectionList = new List<Connection>();
                    }
                    ConnectionList.Add(Connection);
                }
                // The Connection object sits in ConnectionList, which may be the settings' own
                // list, so the new value is visible through that list as well.
                Connection.UsagePercentMaxValue = value;
            }
        }

        /// <summary>
        /// In the free edition the default is true for every type; otherwise only Wan defaults to
        /// true. A Lan group with nothing stored still inherits a value stored on the Wan entry.
        /// </summary>
        public bool RunConnectionTest
        {
            get
            {
                bool result = (bool)DefaultsManager.GetValue("Connection[{0}]\\RunConnectionTest", Type);
                if (DefaultValue)
                    return result;
                if (Connection != null)
                {
                    if (Connection.RunConnectionTest.HasValue)
                        return Connection.RunConnectionTest.Value;
                }
                if (ConnectionList != null)
                {
                    var c = ConnectionList.FirstOrDefault(x => x.Type == ConnectionType.Wan);
                    if (c != null)
                        if (c.RunConnectionTest.HasValue)
                            return c.RunConnectionTest.Value;
                }
                return result;
            }
            set
            {
                if (DefaultValue)
                    return;
                if (Connection == null)
                {
                    Connection = new Connection { Type = this.Type };
                    if (ConnectionList == null)
                    {
                        ConnectionList = new List<Connection>();
                    }
                    ConnectionList.Add(Connection);
                }
                Connection.RunConnectionTest = value;
            }
        }

        /// <summary>
        /// Same resolution order as UsagePercentMaxValue; for a Wan or Lan group with nothing
        /// stored anywhere the result is 300.
        /// </summary>
        public int PingMaxValue
        {
            get
            {
                int result = (int)DefaultsManager.GetValue("Connection[{0}]\\PingMaxValue", Type);
                if (DefaultValue)
                    return result;
                if (Connection != null)
                {
                    if (Connection.PingMaxValue.HasValue)
                        return Connection.PingMaxValue.Value;
                }
                if (ConnectionList != null)
                {
                    var c = ConnectionList.FirstOrDefault(x => x.Type == ConnectionType.Wan);
                    if (c != null)
                        if (c.PingMaxValue.HasValue)
                            return c.PingMaxValue.Value;
                }
                return result;
            }
            set
            {
                if (DefaultValue)
                    return;
                if (Connection == null)
                {
                    Connection = new Connection { Type = this.Type };
                    if (ConnectionList == null)
                    {
                        ConnectionList = new List<Connection>();
                    }
                    ConnectionList.Add(Connection);
                }
                Connection.PingMaxValue = value;
            }
        }

        public int BackupSizeThreshold
        {
            get
            {
                int result = (int)DefaultsManager.GetValue("Connection[{0}]\\BackupSizeThreshold", Type);
                if (DefaultValue)
                    return result;
                if (Connection != null)
                {
                    if (Connection.BackupSizeThreshold.HasValue)
                        return Connection.BackupSizeThreshold.Value;
                }
                if (ConnectionList != null)
                {
                    var c = ConnectionList.FirstOrDefault(x => x.Type == ConnectionType.Wan);
                    if (c != null)
                        if (c.BackupSizeThreshold.HasValue)
                            return c.BackupSizeThreshold.Value;
                }
                return result;
            }
            set
            {
                if (DefaultValue)
                    return;
                if (Connection == null)
                {
                    Connection = new Connection { Type = this.Type };
                    if (ConnectionList == null)
                    {
                        ConnectionList = new List<Connection>();
                    }
                    ConnectionList.Add(Connection);
                }
                Connection.BackupSizeThreshold = value;
            }
        }

        public int EstTimeMaxValueBelowThreshold
        {
            get
            {
                int result = (int)DefaultsManager.GetValue("Connection[{0}]\\EstTimeMaxValueBelowThreshold", Type);
                if (DefaultValue)
                    return result;
                if (Connection != null)
                {
                    if (Connection.EstTimeMaxValueBelowThreshold.HasValue)
                        return Connection.EstTimeMaxValueBelowThreshold.Value;
                }
                if (ConnectionList != null)
                {
                    var c = ConnectionList.FirstOrDefault(x => x.Type == ConnectionType.Wan);
                    if (c != null)
                        if (c.EstTimeMaxValueBelowThreshold.HasValue)
                            return c.EstTimeMaxValueBelowThreshold.Value;
                }
                return result;
            }
            set
            {
                if (DefaultValue)
                    return;
                if (Connection == null)
                {
                    Connection = new Connection { Type = this.Type };
                    if (ConnectionList == null)
                    {
                        ConnectionList = new List<Connection>();
                    }
                    ConnectionList.Add(Connection);
                }
                Connection.EstTimeMaxValueBelowThreshold = value;
            }
        }

        public int EstTimeMaxValueOverThreshold
        {
            get
            {
                int result = (int)DefaultsManager.GetValue("Connection[{0}]\\EstTimeMaxValueOverThreshold", Type);
                if (DefaultValue)
                    return result;
                if (Connection != null)
                {
                    if (Connection.EstTimeMaxValueOverThreshold.HasValue)
                        return Connection.EstTimeMaxValueOverThreshold.Value;
                }
                if (ConnectionList != null)
                {
                    var c = ConnectionList.FirstOrDefault(x => x.Type == ConnectionType.Wan);
                    if (c != null)
                        if (c.EstTimeMaxValueOverThreshold.HasValue)
                            return c.EstTimeMaxValueOverThreshold.Value;
                }
                return result;
            }
            set
            {
                if (DefaultValue)
                    return;
                if (Connection == null)
                {
                    Connection = new Connection { Type = this.Type };
                    if (ConnectionList == null)
                    {
                        ConnectionList = new List<Connection>();
                    }
                    ConnectionList.Add(Connection);
                }
                Connection.EstTimeMaxValueOverThreshold = value;
            }
        }

        /// <summary>
        /// For a Lan group with nothing stored, the result is Never in the free edition and Manual
        /// otherwise, unless the Wan entry stores a value.
        /// </summary>
        public SkipBackup SkipBackup
        {
            get
            {
                SkipBackup result = (SkipBackup)DefaultsManager.GetValue("Connection[{0}]\\SkipBackup", Type);
                if (DefaultValue)
                    return result;
                if (Connection != null)
                {
                    if (Connection.SkipBackup.HasValue)
                        return Connection.SkipBackup.Value;
                }
                if (ConnectionList != null)
                {
                    var c = ConnectionList.FirstOrDefault(x => x.Type == ConnectionType.Wan);
                    if (c != null)
                        if (c.SkipBackup.HasValue)
                            return c.SkipBackup.Value;
                }
                return result;
            }
            set
            {
                if (DefaultValue)
                    return;
                if (Connection == null)
                {
                    Connection = new Connection { Type = this.Type };
                    if (ConnectionList == null)
                    {
                        ConnectionList = new List<Connection>();
                    }
                    ConnectionList.Add(Connection);
                }
                Connection.SkipBackup = value;
            }
        }

        public int RetryTimes
        {
            get
            {
                int result = (int)DefaultsManager.GetValue("Connection[{0}]\\RetryTimes", Type);
                if (DefaultValue)
                    return result;
                if (Connection != null)
                {
                    if (Connection.RetryTimes.HasValue)
                        return Connection.RetryTimes.Value;
                }
                // Relies on ConnectionList being non-null, which the constructor guarantees;
                // assigning null to ConnectionList afterwards makes this line throw.
                var c = ConnectionList.FirstOrDefault(x => x.Type == ConnectionType.Wan);
                if (c != null)
                    if (c.RetryTimes.HasValue)
                        return c.RetryTimes.Value;
                return result;
            }
            set
            {
                if (DefaultValue)
                    return;
                if (Connection == null)
                {
                    Connection = new Connection { Type = this.Type };
                    if (ConnectionList == null)
                    {
                        ConnectionList = new List<Connection>();
                    }
                    ConnectionList.Add(Connection);
                }
                Connection.RetryTimes = value;
            }
        }

        public int RetryInterval
        {
            get
            {
                int result = (int)DefaultsManager.GetValue("Connection[{0}]\\RetryInterval", Type);
                if (DefaultValue)
                    return result;
                if (Connection != null)
                {
                    if (Connection.RetryInterval.HasValue)
                        return Connection.RetryInterval.Value;
                }
                // Same precondition on ConnectionList as in RetryTimes.
                var c = ConnectionList.FirstOrDefault(x => x.Type == ConnectionType.Wan);
                if (c != null)
                    if (c.RetryInterval.HasValue)
                        return c.RetryInterval.Value;
                return result;
            }
            set
            {
                if (DefaultValue)
                    return;
                if (Connection == null)
                {
                    Connection = new Connection { Type = this.Type };
                    if (ConnectionList == null)
                    {
                        ConnectionList = new List<Connection>();
                    }
                    ConnectionList.Add(Connection);
                }
                Connection.RetryInterval = value;
            }
        }

        /// <summary>
        /// Compares the values the getters resolve, so a group storing an explicit value equal to
        /// the inherited one equals a group storing nothing. Two default-flagged groups of the same
        /// Type compare their defaults.
        /// </summary>
        public bool Equals(FTConnection other)
        {
            // Groups of different types are never equal, even when all limits match.
            if (Type != other.Type)
                return false;
            if (RunConnectionTest != other.RunConnectionTest)
                return false;
            if (BackupSizeThreshold != other.BackupSizeThreshold)
                return false;
            if (EstTimeMaxValueBelowThreshold != other.EstTimeMaxValueBelowThreshold)
                return false;
            if (EstTimeMaxValueOverThreshold != other.EstTimeMaxValueOverThreshold)
                return false;
            if (PingMaxValue != other.PingMaxValue)
                return false;
            if (RetryInterval != other.RetryInterval)
                return false;
            if (RetryTimes != other.RetryTimes)
                return false;
            if (SkipBackup != other.SkipBackup)
                return false;
            if (UsagePercentMaxValue != other.UsagePercentMaxValue)
                return false;
            // Exactly one null range means unequal; both null means equal without further checks.
            if ((IPRange == null && other.IPRange != null) ||
                (IPRange != null && other.IPRange == null))
                return false;
            if (IPRange == null && other.IPRange == null)
                return true;

            // Together with the next check this compares the ranges as sets: order and repeats are
            // ignored, so ["a","a","b"] equals ["b","a"]. Each check searches the other list once
            // per element, so cost grows with the product of the two lengths.
            if (!IPRange.All(x => other.IPRange.Contains(x)))
                return false;
            if (!other.IPRange.All(x => IPRange.Contains(x)))
                return false;
            return true;
        }
    }
}
