/*
 * Loads the product's XML settings, can overlay a shared network configuration on them, exposes
 * each value as a typed property with DefaultsManager fallbacks, and writes changes back. Reload
 * sends the local file through Read, where ReadFile rewrites the text with CorrectXml and
 * deserializes it, and LoadProfiles reshapes the result into profiles. A ConfigPath then brings in
 * the network file, or its cached copy, through MergeObjects. Properties read and write the merged
 * object in settings, while Save hands localSettings to Write unless another object is passed, and
 * then raises SettingsChanged. Setters compare against a lazily built Default instance whose
 * isDefault flag makes it ignore writes, and many getters ignore stored values while
 * ProductLicensing reports a trial.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Serialization;
using JaldaRel.FileSystem;
using JaldaRel.Helpers;
using JaldaRel.Log;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace JaldaRel.Settings
{
    /// <summary>
    /// Settings facade over the serialized Settings object: each typed property returns a default
    /// when its stored value is null, and stores null when set back to the default, so the file
    /// holds only overrides.
    /// </summary>
    public class FTSettings : IFTSettings
    {
        /// <summary>
        /// Name of the local file inside the folder GetSettingsFilePath builds. Reload also appends
        /// it to a ConfigPath that names only a folder, so a share is expected to hold its file
        /// under this same name.
        /// </summary>
        protected const string SettingsFileName = "Settings.config";
        /// <summary>
        /// Both constructors overwrite this initializer with their argument. The value selects the
        /// per-product settings folder in GetSettingsFilePath and is passed on when Default is
        /// built.
        /// </summary>
        protected readonly string productShortname = "SafePSTBackup";

        /// <summary>
        /// Set once per instance. When true, Reload installs an empty object instead of reading the
        /// file, Save skips Write, and every setter returns at once, which leaves the instance's
        /// getters on their fallback values.
        /// </summary>
        private readonly bool isDefault;
        /// <summary>
        /// Backing field for Default. It is null until Default is first read, and that instance is
        /// then reused for every later comparison.
        /// </summary>
        private FTSettings defaultInstance;
        /// <summary>
        /// The object all typed properties work on. Without a network configuration it is the same
        /// object as localSettings. After a merge it holds the local values overlaid with every
        /// non-null network value.
        /// </summary>
        private SafePSTMonitor.Common.SpbClient.Data.Settings settings;
        /// <summary>
        /// The object Write serializes when Save passes no settings. It is never assigned on the
        /// Default instance, so a Write there would return without writing anything.
        /// </summary>
        private SafePSTMonitor.Common.SpbClient.Data.Settings localSettings;

        public Func<bool> LoadEmbedded { get; set; }

        /// <summary>
        /// Created lazily with isDefault true, so its getters always fall back to DefaultsManager
        /// and its setters do nothing; setters of this instance compare against it.
        /// </summary>
        public FTSettings Default => defaultInstance ?? (defaultInstance = new FTSettings(productShortname,
            true));

        /// <summary>
        /// The typed properties reach the stored object through this accessor rather than the
        /// field, so a null field triggers a load before any property value is read.
        /// </summary>
        private SafePSTMonitor.Common.SpbClient.Data.Settings Settings
        {
            get
            {
                // Lazy load guard for members reached before a successful Reload, such as the
                // Default instance or after a failed read.
                if (settings == null)
                {
                    Reload();
                }
                return settings;
            }
        }

        /// <summary>
        /// Returns the live merged object, not a copy. Changes made through it act like setter
        /// changes: they reach the file on Save only while settings and localSettings are the same
        /// object.
        /// </summary>
        public SafePSTMonitor.Common.SpbClient.Data.Settings GetSettings => Settings;

        /// <summary>
        /// Raised by Save after each write attempt, whether or not Write succeeded. It is also
        /// raised on the Default instance, where nothing is written.
        /// </summary>
        public event SettingsChangedType SettingsChanged;
        /// <summary>
        /// Raised only from the DestinationPath setter, with this instance as the sender.
        /// </summary>
        public event DestinationPathChangedHandler DestinationPathChanged;

        /// <summary>
        /// Loads at once, so a newly constructed instance already has settings. For the Default
        /// instance, Reload only installs an empty object and reads no file.
        /// </summary>
        public FTSettings(string productShortName, bool isDefault = false)
        {
            this.isDefault = isDefault;
            productShortname = productShortName;

            Reload();
        }

        /// <summary>
        /// The loader delegate is used only during construction and is not stored; it is called at
        /// most once.
        /// </summary>
        public FTSettings(string productShortName, Func<bool> loadEmbeddedSettings, bool isDefault = false)
        {
            this.isDefault = isDefault;
            productShortname = productShortName;

            // The embedded loader runs only when no readable settings file exists yet, and before
            // Reload, so Reload picks up whatever it wrote.
            if (ReadFile(GetSettingsFilePath()) == null && loadEmbeddedSettings != null)
                loadEmbeddedSettings();
            
            // The check above treats a missing file and an unparsable one alike, and ReadFile logs
            // each failed attempt. If the file still does not parse here, Read logs it again and
            // falls back to an empty object.
            Reload();
        }

        /// <summary>
        /// Rereads from the standard path and replaces settings and localSettings, so any in-memory
        /// changes not yet saved are discarded.
        /// </summary>
        public void Reload()
        {
            Reload(GetSettingsFilePath());
        }

        /// <summary>
        /// Static, so a file can be checked before any instance exists. It applies the same
        /// CorrectXml rewrites as a real load, so a file that parses only after those rewrites
        /// still counts as valid. A missing or malformed file returns false and logs the read
        /// error.
        /// </summary>
        public static bool ValidSettingsFile(string settingsFilePath)
        {
            return ReadFile(settingsFilePath) != null;
        }

        public void DeleteConfig()
        {
            // GetSettingsFilePath can return an empty string. File.Exists then reports false and
            // the method does nothing.
            var path = GetSettingsFilePath();
            try
            {
                // After deletion Reload finds no file and builds empty settings, and Save writes
                // them back, so the file is recreated with defaults only.
                if (File.Exists(path))
                {
                    // If the delete throws, for example on a locked or read-only file, the catch
                    // below logs it. Neither Reload nor Save runs in that case, so the in-memory
                    // settings stay as they were.
                    File.Delete(path);
                    Reload();
                    Save();
                }
            }
            catch (Exception ex)
            {
                FTLog.Error("Application was unable to delete config file. Make sure file is accessible. Actual error: " + ex.Message);
            }
        }

        /// <summary>
        /// Fills settings and localSettings from the given file and, through ConfigPath, from a
        /// network file. The cache location always comes from the standard settings path, whatever
        /// path is passed here, while localSettings is reread from the passed path.
        /// </summary>
        public void Reload(string settingsFilePath)
        {
            // The Default instance never touches disk; its empty Settings makes every getter
            // return the DefaultsManager value.
            if (isDefault)
            {
                this.settings = new SafePSTMonitor.Common.SpbClient.Data.Settings();
            }
            else
            {
                // Read never returns null, so a missing or unparsable file gives an empty Settings
                // with one converted profile.
                var local = Read(settingsFilePath);
                if (local != null)
                {
                    SafePSTMonitor.Common.SpbClient.Data.Settings network = null;
                    // A non-empty ConfigPath points to a shared network config whose non-null
                    // values override the local ones.
                    if (!string.IsNullOrEmpty(local.ConfigPath))
                    {
                        // The stored ConfigPath text goes through ParsePath, which may turn a
                        // drive-letter path into its UNC form. The existence check and the cache
                        // file name below both work on the converted path.
                        var remotePath = ParsePath(local.ConfigPath);
                        // A ConfigPath naming only a folder gets the standard file name appended,
                        // for example "\\srv\share\" becomes "\\srv\share\Settings.config".
                        if (string.IsNullOrEmpty(Path.GetFileName(remotePath)))
                        {
                            // A last segment without an extension still counts as a file name. For
                            // "\\srv\share\team", GetFileName returns "team", so nothing is
                            // appended and "team" itself is looked for.
                            remotePath = Path.Combine(remotePath, SettingsFileName);
                        }

                        // File.Exists returns false both when the share cannot be reached and when
                        // the file is absent there. Both cases take the cache branch.
                        if (File.Exists(remotePath))
                        {
                            // The existence check above means Read runs LoadProfiles on the
                            // network file, so the network object always carries a Profiles list.
                            // MergeObjects copies that list whole, so after a merge the profiles
                            // in settings are the network file's, not the local ones.
                            network = Read(remotePath);
                            if (network != null)
                            {
                                // MergeObjects copies every non-null network value onto local
                                // except ConfigPath, so the merged object still points to the
                                // share.
                                MergeObjects(local, network);
                                // The local file is read again so localSettings holds only the
                                // local values; Write saves localSettings, which keeps network
                                // values out of the local file.
                                localSettings = Read(settingsFilePath);

                                // The cache write goes through Save, which raises SettingsChanged,
                                // so reading a network file makes Reload fire that event. During
                                // construction nothing can be subscribed yet.
                                var path = GetCachedConfigPath(remotePath);
                                // A copy of the network file is stored next to the local settings
                                // so the merge still works when the share is unreachable.
                                Save(path, network);
                            }
                        }
                        else
                        {
                            // The share is unreachable, so the cached copy from the last
                            // successful read is used instead.
                            var path = GetCachedConfigPath(remotePath);
                            // If neither the share nor the cache is readable, network stays null,
                            // the error below is logged, and the local values are used alone.
                            if (File.Exists(path))
                            {
                                network = Read(path);
                                if (network != null)
                                {
                                    MergeObjects(local, network);
                                    localSettings = Read(settingsFilePath);
                                }
                            }
                            else
                            {
                                FTLog.Error($"Could not read external config file: {remotePath}");
                            }
                        }
                    }

                    // Without a network merge, localSettings and settings are the same object, so
                    // property edits reach the file on Save.
                    if (network == null)
                    {
                        localSettings = local;
                    }

                    // From here on, settings and localSettings are either the same object or,
                    // after a merge, two objects read from the same local file, one of them
                    // overlaid with network values.
                    settings = local;

                    // Strips line breaks, tabs and outer spaces that hand-edited XML leaves in
                    // string values.
                    CleanProperties();
                }
                else
                {
                    settings = new SafePSTMonitor.Common.SpbClient.Data.Settings();
                }
            }
        }

        /// <summary>
        /// Takes object so it can serve as a thread or callback argument; anything other than a
        /// non-empty string is rejected.
        /// </summary>
        public void MergeCurrentWith(object filePath)
        {
            try
            {
                // The as cast gives null for any argument that is not a string, and the emptiness
                // check below rejects that together with null and "".
                var remotePath = filePath as string;
                if (string.IsNullOrEmpty(remotePath))
                {
                    FTLog.Error("Unable to cast configuration file path.");
                    return;
                }
                // This method works on the field directly rather than through the Settings
                // accessor, so it performs the load here itself.
                if (settings == null)
                {
                    Reload();
                }
                // Refused while a network config is in use, because the merged values would then
                // be written into the local file.
                if (!string.IsNullOrEmpty(settings.ConfigPath))
                {
                    FTLog.Error(
                        "Local configuration file is using a network configuration file. Merging cannot be executed.");
                    // This return leaves the method at once, so a refused merge saves nothing and
                    // raises no SettingsChanged. The return for a bad argument above behaves the
                    // same way.
                    return;
                }
                // ReadRemote runs LoadProfiles on the incoming file, so a flat file arrives as a
                // single converted profile and takes part in the name matching below.
                var mergeCandidate = ReadRemote(remotePath);
                if (mergeCandidate != null)
                {
                    // Profiles are matched by name ignoring case; matching profiles take the
                    // incoming values and the rest are added.
                    var shared = settings.Profiles.Where(x => mergeCandidate.Profiles.Any(y => y.Name.Equals(x.Name, StringComparison.InvariantCultureIgnoreCase)));
                    // Both queries are lazy, so they are evaluated only when enumerated below,
                    // against the profile list as it is then.
                    var separate = mergeCandidate.Profiles.Where(x => !settings.Profiles.Select(y => y.Name.ToLower()).Contains(x.Name.ToLower()));

                    // shared is enumerated here, before any profile is added, so it yields only
                    // profiles that already existed locally.
                    foreach (var profile in shared)
                    {
                        // First cannot come up empty here, because shared holds only names with a
                        // case-insensitive match. When the incoming file repeats a name, its first
                        // occurrence is the one merged.
                        var remoteProfile = mergeCandidate.Profiles.First(x => x.Name.Equals(profile.Name, StringComparison.InvariantCultureIgnoreCase));
                        // Name is merged like any other property, so the incoming spelling wins.
                        // For example, a local "Daily" matched by an incoming "DAILY" is renamed
                        // "DAILY".
                        MergePropsFromRemote(profile, remoteProfile, typeof(SafePSTMonitor.Common.SpbClient.Data.Profile),
                            new List<string>());
                    }

                    settings.Profiles.AddRange(separate);

                    // Top-level values come from the incoming file; Profiles is skipped because it
                    // was merged profile by profile above.
                    MergePropsFromRemote(settings, mergeCandidate,
                        typeof(SafePSTMonitor.Common.SpbClient.Data.Settings),
                        new List<string>
                        {
                            "Profiles"
                        });

                    // The top-level merge above does not exclude ConfigPath, unlike MergeObjects.
                    // An incoming non-null ConfigPath is therefore taken over and used from the
                    // next Reload on.
                    CleanProperties();
                }
                else
                {
                    FTLog.Error("Unable to locate or open configuration file. Make sure file exists and is accessible. File path: " + remotePath);
                }
            }
            catch (Exception ex)
            {
                // An exception midway leaves the changes made so far in memory. Unlike the early
                // returns, this path falls through to the Save below, which writes them.
                FTLog.Error(ex);
            }

            // Runs even when the merge failed or was refused, so the current settings are always
            // written and SettingsChanged always fires.
            Save();
        }

        /// <summary>
        /// Copies each non-null remote property onto local; a null remote value leaves the local
        /// value as it was.
        /// </summary>
        private void MergePropsFromRemote(object local, object remote, Type type, List<string> ignoredProps)
        {
            // Reflects over the public properties of the given type. A property without a public
            // setter has a null GetSetMethod, so writing it fails inside the per-property catch
            // and is logged, while the other properties still merge.
            var props = type.GetProperties().Where(x => !ignoredProps.Contains(x.Name));

            foreach (var prop in props)
            {
                try
                {
                    // Both getters run on objects of the passed type, so local and remote must
                    // both be instances of it. Settings and Profile are the two types passed in
                    // this class.
                    var localValue = prop.GetGetMethod().Invoke(local, null);
                    var remoteValue = prop.GetGetMethod().Invoke(remote, null);

                    if (remoteValue != null)
                    {
                        // Connections are merged by Type when the local list has entries: a remote
                        // connection replaces the local one of the same Type and remote-only types
                        // are appended.
                        if (localValue is List<Connection> && (localValue as List<Connection>).Any() && prop.Name.Equals("Connections"))
                        {
                            var localConnections = localValue as List<Connection>;
                            var remoteConnections = remoteValue as List<Connection>;

                            var same = remoteConnections.Where(x => localConnections.Any(y => y.Type.Equals(x.Type)));
                            var separate =
                                remoteConnections.Where(
                                    x => !localConnections.Any(y => y.Type.Equals(x.Type)));

                            localConnections.RemoveAll(x => same.Any(y => y.Type.Equals(x.Type)));
                            localConnections.AddRange(same);
                            localConnections.AddRange(separate);
                        }
                        else
                        {
                            // Any other non-null remote value, including a Connections list when
                            // the local list is empty, replaces the local value.
                            localValue = remoteValue;
                        }
                    }

                    // The write-back runs whenever a value exists, so an unchanged local value is
                    // set again and a Connections list merged in place is assigned back to itself.
                    // When both values are null, the property is left untouched.
                    if (localValue != null)
                        prop.GetSetMethod().Invoke(local, new object[] { localValue });
                }
                catch (Exception ex)
                {
                    FTLog.Error("Unable to merge property. Property name: " + prop.Name + ". Actual error: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Example: an external "\\srv\share\Team.config" is cached as "Team_cached.config" in the
        /// local settings folder.
        /// </summary>
        private string GetCachedConfigPath(string externalConfigFilePath)
        {
            return Path.Combine(Path.GetDirectoryName(GetSettingsFilePath()), Path.GetFileNameWithoutExtension(externalConfigFilePath) + "_cached.config");
        }

        /// <summary>
        /// Only string properties of the top-level Settings are cleaned; profile strings are left
        /// as read.
        /// </summary>
        private void CleanProperties()
        {
            // Reflects over the Settings type's public properties on every call. Only properties
            // typed exactly as string are touched.
            var props = (typeof(SafePSTMonitor.Common.SpbClient.Data.Settings)).GetProperties();
            foreach (var prop in props)
            {
                if (prop.PropertyType == typeof(string))
                {
                    var curvalue = prop.GetGetMethod().Invoke(settings, null);
                    if (curvalue != null)
                    {
                        var curString = curvalue.ToString();
                        // For example, "  \\srv\share\r\n" becomes "\\srv\share". Tabs inside a
                        // value are removed too, so "a\tb" becomes "ab".
                        curString = curString.Replace("\r", "").Replace("\n", "").Replace("\t", "").Trim();
                        prop.GetSetMethod().Invoke(settings, new object[] { curString });
                    }
                }
            }
        }

        /// <summary>
        /// The Default instance writes nothing but still raises SettingsChanged.
        /// </summary>
        public void Save(string settingsFilePath = "", SafePSTMonitor.Common.SpbClient.Data.Settings settings = null)
        {
            if (!isDefault)
            {
                // Save() with no arguments passes "" and null on to Write, which then uses the
                // standard file and localSettings.
                Write(settingsFilePath, settings);
            }

            // Write logs and swallows its own errors, so handlers run whether or not the file was
            // written.
            SettingsChanged?.Invoke();
        }

        /// <summary>
        /// True when the raw stored value is null, that is, the getter would return the default; an
        /// unknown property name throws.
        /// </summary>
        public bool IsDefault(string propName)
        {
            // GetProperty is case-sensitive, so the name must match the Settings property exactly.
            // "SyncInterval" works, while "syncinterval" throws below.
            var prop = (typeof(SafePSTMonitor.Common.SpbClient.Data.Settings)).GetProperty(propName);
            if (prop != null)
            {
                // Reads the raw stored value, not the typed getter. During a trial, a stored value
                // therefore still gives false even though the getter returns the default.
                if (prop.GetGetMethod().Invoke(Settings, null) != null)
                {
                    return false;
                }
            }
            else
            {
                throw new ArgumentOutOfRangeException(nameof(propName));
            }
            return true;
        }

        /// <summary>
        /// True when the configuration uses only properties outside the list below, apart from the
        /// exceptions handled in the loop.
        /// </summary>
        public bool FreeParametersOnly()
        {
            // These names are compared exactly with the reflected property names. A stored value
            // for any property whose name is not here makes the method return false, apart from
            // the exceptions handled below.
            var freeParameters = new List<string>
                {
                    "OverrideCorruptPST",
                    "AllowProfileManagement",
                    "DestinationPath",
                    "CreateDestinationPath",
                    "DestinationFolderRequiredSpace",
                    "SyncInterval",
                    "PSTToBackup",
                    "ActivationCode",
                    "ActivationIn14Days",
                    "UseMonitoringServiceActivation",
                    "SyncStartTime",
                    "SkipNonLocalPSTs",
                    "Scheduling",
                    "BackupType",
                    "UseShadowCopy",
                    "CreateNewPSTOnFileCopy",
                    "EnableHistoryBackup",
                    "HistoryScheduling",
                    "LimitBackupCount",
                    "LimitBackupSpace",
                    "Connections",
                    "ServiceHost",
                    "ServicePort",
                    "ServiceOfflineHost",
                    "ServiceOfflinePort",
                    "MergeDestinationFiles",
                    "EncryptedBackupPassword",
                    "BackupPasswordIgnore",
                    "StartWithWindows",
                    "DelayWhenStartedWithWindows"
                };

            // Walks the raw stored object, so only what the file holds counts. The getters' trial
            // fallbacks play no part until the profile check at the end.
            foreach (var prop in (typeof(SafePSTMonitor.Common.SpbClient.Data.Settings)).GetProperties())
            {
                if (!freeParameters.Contains(prop.Name))
                {
                    var val = prop.GetGetMethod().Invoke(Settings, null);

                    if (val != null) //parameter has been set what should be avoided.
                    {
                        // An empty filter list counts as unset.
                        if(prop.Name == "FileNameFilters" && ((List<string>)val).Count == 0)
                        {
                            continue;
                        }

                        // A registered install checks its own AllowProfileManagement; any other
                        // status uses the default value.
                        if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Registered)
                        {
                            // A profile list with at most one distinct enabled name, or with
                            // profile management allowed, does not count as a restricted setting.
                            if (prop.Name == "Profiles")
                                if ((val as List<Profile>)
                                      .Where(x => !x.Disabled)
                                      .Select(x => x.Name).Distinct().Count() <= 1 || AllowProfileManagement)
                                    continue;
                        }
                        else
                        {
                            if (prop.Name == "Profiles")
                                if ((val as List<Profile>)
                                      .Where(x => !x.Disabled)
                                      .Select(x => x.Name).Distinct().Count() <= 1 || Default.AllowProfileManagement)
                                    continue;
                        }

                        return false;
                    }
                }
            }

            // Each enabled profile must also pass its own check.
            if (Profiles != null && Profiles.Count > 0)
            {
                // Profiles here is the typed property. During a trial only the first stored
                // profile is checked, and with no stored profiles the DefaultsManager list is
                // checked instead. Disabled profiles are skipped, whatever they contain.
                if (Profiles.Where(x => !x.Disabled).Any(x => !x.FreeParametersOnly()))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// The setter's default comparison is case-sensitive here, unlike the path and host
        /// setters, which ignore case.
        /// </summary>
        public string MigrationAccount
        {
            get
            {
                if (isDefault)
                {
                    return (string)DefaultsManager.GetValue("MigrationAccount");
                }
                else
                {
                    // Both null and the empty string that the setter stores for the default fall
                    // back to DefaultsManager, so either form reads back the same.
                    if (string.IsNullOrEmpty(Settings.MigrationAccount))
                    {
                        return (string)DefaultsManager.GetValue("MigrationAccount");
                    }
                    return Settings.MigrationAccount;
                }
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Storing an empty string rather than null when the value matches the default.
                Settings.MigrationAccount = Default.MigrationAccount.Equals(value) ? string.Empty : value;
            }
        }

        /// <summary>
        /// True only when no item, age or folder filter is active; false and 0 are the "off" values
        /// here.
        /// </summary>
        public bool AllFiltersOff()
        {
            // Reads the typed getters, so during a trial the result reflects DefaultsManager
            // values rather than the file. A false SyncPrivateItems or SyncCustomForms counts as
            // an active filter, and for the month limits any positive value does.
            if (!SyncPrivateItems)
                return false;

            if (SyncInLastMonths > 0)
                return false;

            if (SyncInLastMonthsCalendar > 0)
                return false;

            if (SyncInLastMonthsJournal > 0)
                return false;

            if (SyncInLastMonthsMails > 0)
                return false;

            if (SyncInLastMonthsTasks > 0)
                return false;

            if (!SyncCustomForms)
                return false;

            // SkipFolders can return an empty stored list; only a non-empty list counts as an
            // active filter.
            if (SkipFolders.Count > 0)
                return false;

            return true;
        }

        /// <summary>
        /// Like AllFiltersOff but ignores the per-type month limits and SkipFolders.
        /// </summary>
        public bool GlobalFiltersOff()
        {
            // For example, SyncInLastMonthsMails at 3 with everything else off makes AllFiltersOff
            // return false but leaves this method returning true.
            if (!SyncPrivateItems)
                return false;

            if (SyncInLastMonths > 0)
                return false;

            if (!SyncCustomForms)
                return false;

            return true;
        }

        /// <summary>
        /// Each value is true when that filter is active, e.g. SyncInLastMonths 6 maps to true.
        /// </summary>
        public Dictionary<string, bool> GetItemsFilters()
        {
            // SkipFolders has no entry here, unlike in AllFiltersOff, and each key is spelled like
            // the property its value comes from.
            return new Dictionary<string, bool> {
                    { "SyncPrivateItems", !SyncPrivateItems },
                    { "SyncInLastMonths", SyncInLastMonths > 0 },
                    { "SyncInLastMonthsCalendar", SyncInLastMonthsCalendar > 0 },
                    { "SyncInLastMonthsJournal", SyncInLastMonthsJournal > 0 },
                    { "SyncInLastMonthsMails", SyncInLastMonthsMails > 0 },
                    { "SyncInLastMonthsTasks", SyncInLastMonthsTasks > 0 },
                    { "SyncCustomForms", !SyncCustomForms }
                };
        }

        /// <summary>
        /// The parsed form is used only if it passes ValidatePath; otherwise the input is kept.
        /// Failure in the UNC conversion keeps the path unconverted.
        /// </summary>
        public static string ParsePath(string path)
        {
            var originalPath = path;
            var parsedPath = FTPathParser.ParsePath(path);

            if (ValidatePath(parsedPath))
            {
                originalPath = parsedPath;
            }

            try
            {
                originalPath = ConvertedToUNC(originalPath);
            }
            catch
            {
            }

            return originalPath;
        }

        /// <summary>
        /// Accepts paths starting with a drive such as "C:\" or a "\\server" prefix, with no
        /// characters that Windows forbids in names.
        /// </summary>
        public static bool ValidatePath(string path)
        {
            // For example, "C:\Data\Backups" and "\\srv\share" match. "Data\Backups" fails because
            // it has no drive or server prefix, and "C:\a<b" fails on the "<".
            const string pattern = @"^(([a-zA-Z]:\\{1})|(\\{2}\w+))$?([^<>:""/\|?*\^\\](\\{1})?)*?$";
            var regex = new System.Text.RegularExpressions.Regex(pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Compiled);
            return regex.IsMatch(path);
        }

        public string SourcePath
        {
            get
            {
                // During trial the stored source path is ignored and the default applies; many
                // getters below follow the same rule.
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (string)DefaultsManager.GetValue("SourcePath");

                if (isDefault || Settings.SourcePath == null)
                {
                    return (string)DefaultsManager.GetValue("SourcePath");
                }

                // The stored text goes through ParsePath on every read, so the returned path can
                // differ from what the file holds, for example in UNC form. The setter, by
                // contrast, stores exactly what it is given.
                return ParsePath(Settings.SourcePath);
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // The comparison ignores case, so setting "C:\PST" when Default.SourcePath is
                // "c:\pst" stores null. Default reads DefaultsManager, so the comparison is
                // against the fallback value, not the current stored one.
                Settings.SourcePath = Default.SourcePath.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
            }
        }

        public bool ActivationIn14Days
        {
            get
            {
                // This getter returns a literal false instead of a DefaultsManager value, and the
                // Default instance does the same. The setter therefore stores null for false and
                // true for true.
                if (isDefault)
                {
                    return false;
                }
                if (Settings.ActivationIn14Days == null)
                {
                    return false;
                }
                return (bool)Settings.ActivationIn14Days;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // The nullable stores null when the value matches the default, so the file keeps
                // only a changed value.
                Settings.ActivationIn14Days = Default.ActivationIn14Days.Equals(value) ? (bool?)null : value;
            }
        }

        public string ActivationCode
        {
            get
            {
                // There is no trial check here, so a stored code applies in every activation
                // state.
                if (isDefault || Settings.ActivationCode == null)
                {
                    return (string)DefaultsManager.GetValue("ActivationCode");
                }

                return Settings.ActivationCode;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Stored as given, with no default comparison, so even a value equal to the
                // default is written to the file. Null clears it, and the getter then falls back.
                Settings.ActivationCode = value;
            }
        }

        public string DestinationPath
        {
            get
            {
                // Unlike SourcePath, no trial check comes first, so a stored destination is also
                // used during a trial.
                if (isDefault || Settings.DestinationPath == null)
                {
                    return (string)DefaultsManager.GetValue("DestinationPath");
                }

                // Goes through ParsePath like SourcePath, so DestinationPathChanged handlers that
                // read the value back get the parsed form.
                return ParsePath(Settings.DestinationPath);
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // DestinationPathChanged handlers run right after this assignment and before any
                // Save. They see the new value in memory while the file still holds the old one.
                Settings.DestinationPath = Default.DestinationPath.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;

                // Raised on every set, including when the value matches the default and null is
                // stored.
                DestinationPathChanged?.Invoke(this);
            }
        }

        public int DestinationFolderCheck
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("DestinationFolderCheck");
                if (isDefault || Settings.DestinationFolderCheck == null)
                {
                    // The cast unboxes, so DefaultsManager must hold a boxed int for this key. A
                    // boxed long or short would throw InvalidCastException, even though the number
                    // fits.
                    return (int)DefaultsManager.GetValue("DestinationFolderCheck");
                }
                return (int)Settings.DestinationFolderCheck;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // This name is not among FreeParametersOnly's names, and the setter stores a value
                // only when it differs from Default.DestinationFolderCheck.
                Settings.DestinationFolderCheck = Default.DestinationFolderCheck.Equals(value) ? (int?)null : value;
            }
        }

        public int DestinationFolderCheckInterval
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("DestinationFolderCheckInterval");
                if (isDefault || Settings.DestinationFolderCheckInterval == null)
                {
                    return (int)DefaultsManager.GetValue("DestinationFolderCheckInterval");
                }
                return (int)Settings.DestinationFolderCheckInterval;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // For example, if Default.DestinationFolderCheckInterval were 10, setting 10 would
                // store null and setting 15 would store 15. Reads would then return 10 or 15,
                // except during a trial, when the getter always returns the default.
                Settings.DestinationFolderCheckInterval = Default.DestinationFolderCheckInterval.Equals(value)
                    ? (int?)null
                    : value;
            }
        }

        public int DestinationFolderRequiredSpace
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("DestinationFolderRequiredSpace");
                if (isDefault || Settings.DestinationFolderRequiredSpace == null)
                {
                    return (int)DefaultsManager.GetValue("DestinationFolderRequiredSpace");
                }
                return (int)Settings.DestinationFolderRequiredSpace;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // This name is listed among FreeParametersOnly's names, so that check skips this
                // property whatever is stored.
                Settings.DestinationFolderRequiredSpace = Default.DestinationFolderRequiredSpace.Equals(value)
                    ? (int?)null
                    : value;
            }
        }

        public bool OverrideCorruptPST
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("OverrideCorruptPST");
                if (isDefault || Settings.OverrideCorruptPST == null)
                {
                    return (bool)DefaultsManager.GetValue("OverrideCorruptPST");
                }
                return (bool)Settings.OverrideCorruptPST;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Listed as free in FreeParametersOnly. During a trial the getter ignores the
                // stored flag, yet IsDefault still reports false once a value is stored.
                Settings.OverrideCorruptPST = Default.OverrideCorruptPST.Equals(value) ? (bool?)null : value;
            }
        }

        public bool CreateDestinationPath
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("CreateDestinationPath");
                if (isDefault || Settings.CreateDestinationPath == null)
                {
                    return (bool)DefaultsManager.GetValue("CreateDestinationPath");
                }
                return (bool)Settings.CreateDestinationPath;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // A bool default comparison. For example, with Default.CreateDestinationPath true,
                // setting true stores null and setting false stores false, so the file only ever
                // holds the non-default flag.
                Settings.CreateDestinationPath = Default.CreateDestinationPath.Equals(value) ? (bool?)null : value;
            }
        }

        public bool CreatePST
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("CreatePST");
                if (isDefault || Settings.CreatePST == null)
                {
                    return (bool)DefaultsManager.GetValue("CreatePST");
                }
                return (bool)Settings.CreatePST;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Not among FreeParametersOnly's names. When LoadProfiles converts a flat file,
                // this value moves into the converted profile.
                Settings.CreatePST = Default.CreatePST.Equals(value) ? (bool?)null : value;
            }
        }

        public string ServerLogPath
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (string)DefaultsManager.GetValue("ServerLogPath");

                if (isDefault || Settings.ServerLogPath == null)
                {
                    return (string)DefaultsManager.GetValue("ServerLogPath");
                }

                // Passed through ParsePath on each read. Because of the trial check above, a
                // stored server log path counts only outside a trial.
                return ParsePath(Settings.ServerLogPath);
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Compared ignoring case, so a path that differs from the default only in letter
                // case stores null.
                Settings.ServerLogPath = Default.ServerLogPath.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
            }
        }

        public string DetailLogPath
        {
            get
            {
                // There is no trial check, unlike ServerLogPath, so a stored detail log path
                // applies in every activation state. In a flat file, LoadProfiles keeps this value
                // at top level while ServerLogPath moves into the profile.
                if (isDefault || Settings.DetailLogPath == null)
                {
                    return (string)DefaultsManager.GetValue("DetailLogPath");
                }
                return ParsePath(Settings.DetailLogPath);
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.DetailLogPath = Default.DetailLogPath.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
            }
        }

        public List<string> FileNameFilters
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (List<string>)DefaultsManager.GetValue("FileNameFilters");

                if (isDefault)
                {
                    return (List<string>)DefaultsManager.GetValue("FileNameFilters");
                }

                // An empty stored list also reads as the default, so this getter never returns an
                // empty stored list. SkipFolders, by contrast, does return one.
                if (Settings.FileNameFilters == null || Settings.FileNameFilters.Count == 0)
                {
                    return (List<string>)DefaultsManager.GetValue("FileNameFilters");
                }

                // Returns the stored list itself, so adding to it changes the settings in memory
                // without going through the setter.
                return Settings.FileNameFilters;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Compared as a set: same count and every new entry in the default list means
                // "default", whatever the order, and null is stored.
                if (Default.FileNameFilters.Count == value.Count && value.All(x => Default.FileNameFilters.Contains(x)))
                {
                    Settings.FileNameFilters = null;
                }
                else
                {
                    Settings.FileNameFilters = value;
                }
            }
        }

        public int TruncateLogsWhenExceed
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("TruncateLogsWhenExceed");
                // LoadProfiles moves both truncation limits of a flat file into the converted
                // profile and leaves them null at top level. After such a load this getter
                // therefore returns the default until a value is set again.
                if (isDefault || Settings.TruncateLogsWhenExceed == null)
                {
                    return (int)DefaultsManager.GetValue("TruncateLogsWhenExceed");
                }
                return (int)Settings.TruncateLogsWhenExceed;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.TruncateLogsWhenExceed = Default.TruncateLogsWhenExceed.Equals(value) ? (int?)null : value;
            }
        }

        public int TruncateLogsTo
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("TruncateLogsTo");
                if (isDefault || Settings.TruncateLogsTo == null)
                {
                    // The same null-for-default rule as TruncateLogsWhenExceed applies. During a
                    // trial, both limits always come from DefaultsManager.
                    return (int)DefaultsManager.GetValue("TruncateLogsTo");
                }
                return (int)Settings.TruncateLogsTo;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.TruncateLogsTo = Default.TruncateLogsTo.Equals(value) ? (int?)null : value;
            }
        }

        public string AdminEmail
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (string)DefaultsManager.GetValue("AdminEmail");

                // Returned as stored, without ParsePath. During a trial the DefaultsManager
                // address is used instead.
                if (isDefault || Settings.AdminEmail == null)
                {
                    return (string)DefaultsManager.GetValue("AdminEmail");
                }

                return Settings.AdminEmail;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.AdminEmail = Default.AdminEmail.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
                Settings.AdminEmail = value;
            }
        }

        public string ConfigPath
        {
            get
            {
                // Reload reads ConfigPath from the raw file, so a network configuration is merged
                // even during a trial, while this getter returns the default.
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (string)DefaultsManager.GetValue("ConfigPath");

                if (isDefault || Settings.ConfigPath == null)
                {
                    return (string)DefaultsManager.GetValue("ConfigPath");
                }

                // ParsePath here matches what Reload does before it looks for the network file.
                return ParsePath(Settings.ConfigPath);
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // A new value is stored in memory only; Reload acts on it from the next load
                // onward, once it has been saved.
                Settings.ConfigPath = Default.ConfigPath.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
            }
        }

        public int FailuresLimit
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("FailuresLimit");
                if (isDefault || Settings.FailuresLimit == null)
                {
                    return (int)DefaultsManager.GetValue("FailuresLimit");
                }
                // Not among FreeParametersOnly's names. In a flat file, LoadProfiles moves this
                // value into the converted profile.
                return (int)Settings.FailuresLimit;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.FailuresLimit = Default.FailuresLimit.Equals(value) ? (int?)null : value;
            }
        }

        public int SyncInterval
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("SyncInterval");
                if (isDefault || Settings.SyncInterval == null)
                {
                    // Listed as free in FreeParametersOnly. In a flat file this value stays at top
                    // level when LoadProfiles converts the file, unlike most backup values.
                    return (int)DefaultsManager.GetValue("SyncInterval");
                }
                return (int)Settings.SyncInterval;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Zero or a negative value clears the setting so the default applies.
                if (value <= 0)
                {
                    Settings.SyncInterval = null;
                }
                else
                {
                    // There is no default comparison here, so a positive value equal to the
                    // default is still stored explicitly.
                    Settings.SyncInterval = value;
                }
            }
        }

        public int SyncIntervalMinutes
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("SyncIntervalMinutes");
                if (isDefault || Settings.SyncIntervalMinutes == null)
                {
                    return (int)DefaultsManager.GetValue("SyncIntervalMinutes");
                }
                return (int)Settings.SyncIntervalMinutes;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Same rule as SyncInterval: 0 or -5 store null, while any positive value, even
                // one equal to the default, is stored.
                if (value <= 0)
                {
                    Settings.SyncIntervalMinutes = null;
                }
                else
                {
                    Settings.SyncIntervalMinutes = value;
                }
            }
        }

        public DateTime? SyncStartTime
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (DateTime?)DefaultsManager.GetValue("SyncStartTime");

                // Listed as free in FreeParametersOnly. The value is kept as text and parsed again
                // on every read.
                if (isDefault || Settings.SyncStartTime == null)
                {
                    return (DateTime?)DefaultsManager.GetValue("SyncStartTime");
                }

                // A blank stored time counts as unset.
                if (string.IsNullOrEmpty(Settings.SyncStartTime.Trim()))
                {
                    return (DateTime?)DefaultsManager.GetValue("SyncStartTime");
                }

                try
                {
                    // Stored as "HHmm"; for example "0730" gives today's date at 07:30. Hours from
                    // 24 and minutes from 60 are rejected.
                    var hourInt = int.Parse(Settings.SyncStartTime.Substring(0, 2));
                    if (hourInt >= 24)
                    {
                        throw new ArgumentOutOfRangeException(nameof(hourInt));
                    }
                    var minuteInt = int.Parse(Settings.SyncStartTime.Substring(2, 2));
                    if (minuteInt >= 60)
                    {
                        throw new ArgumentOutOfRangeException(nameof(minuteInt));
                    }
                    // Only the time of day is stored, so the result always carries today's date.
                    // For example, a stored "0730" read at 09:00 gives a time that has already
                    // passed.
                    return new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, hourInt, minuteInt, 00);
                }
                catch (Exception ex)
                {
                    // Every parse failure ends here. "7:30" fails because "7:" is not a number,
                    // "123" is too short for Substring, and "-130" parses as hour -1, which makes
                    // the DateTime constructor throw. Each failure is logged and gives the
                    // default.
                    FTLog.Error(string.Format(JaldaRel.Helpers.Texts.Errors.TimeParseError, Settings.SyncStartTime, ex), ex);
                    return (DateTime?)DefaultsManager.GetValue("SyncStartTime");
                }
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // A date before 2000, such as DateTime.MinValue, stores an empty string, which the
                // getter treats as unset. Null stores null. Any other value keeps only its time,
                // so 14:05 on any date stores "1405".
                if (value != null)
                    if (((DateTime)value).Year < 2000)
                        Settings.SyncStartTime = string.Empty;
                    else
                        Settings.SyncStartTime = ((DateTime)value).ToString("HHmm");
                else
                    Settings.SyncStartTime = null;
            }
        }

        public bool HideGUI
        {
            get
            {
                // There is no trial check here, and this value stays at top level when
                // LoadProfiles converts a flat file.
                if (isDefault || Settings.HideGUI == null)
                {
                    return (bool)DefaultsManager.GetValue("HideGUI");
                }
                return (bool)Settings.HideGUI;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.HideGUI = Default.HideGUI.Equals(value) ? (bool?)null : value;
            }
        }

        public bool IgnoreNewFolders
        {
            get
            {
                // There is no trial check here, and the name is not among FreeParametersOnly's
                // names.
                if (isDefault || Settings.IgnoreNewFolders == null)
                {
                    return (bool)DefaultsManager.GetValue("IgnoreNewFolders");
                }
                return (bool)Settings.IgnoreNewFolders;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.IgnoreNewFolders = Default.IgnoreNewFolders.Equals(value) ? (bool?)null : value;
            }
        }

        public bool AllowProfileManagement
        {
            get
            {
                // For registered installs, FreeParametersOnly reads this getter, and a true value
                // there lets several enabled profiles pass.
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("AllowProfileManagement");
                if (isDefault || Settings.AllowProfileManagement == null)
                {
                    return (bool)DefaultsManager.GetValue("AllowProfileManagement");
                }
                return (bool)Settings.AllowProfileManagement;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.AllowProfileManagement = Default.AllowProfileManagement.Equals(value) ? (bool?)null : value;
            }
        }

        public PasswordMode PasswordMode
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (PasswordMode)DefaultsManager.GetValue("PasswordMode");
                if (isDefault || Settings.PasswordMode == null)
                {
                    // The cast unboxes to the enum, so DefaultsManager must hold a PasswordMode
                    // for this key; a value of an unrelated type makes it throw.
                    return (PasswordMode)DefaultsManager.GetValue("PasswordMode");
                }
                return (PasswordMode)Settings.PasswordMode;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.PasswordMode = Default.PasswordMode.Equals(value) ? (PasswordMode?)null : value;
            }
        }

        /// <summary>
        /// The getter returns either the DefaultsManager object or the stored List&lt;string&gt;,
        /// so callers need to check the runtime type. No trial check applies here, unlike in
        /// FolderClassToBackup and FolderToBackup.
        /// </summary>
        public object PSTToBackup
        {
            get
            {
                if (isDefault)
                {
                    return DefaultsManager.GetValue("PSTToBackup");
                }

                if (Settings.PSTToBackup == null)
                {
                    return DefaultsManager.GetValue("PSTToBackup");
                }

                // An empty list counts as unset and the default is returned.
                if (Settings.PSTToBackup.PSTs.Count <= 0)
                {
                    return DefaultsManager.GetValue("PSTToBackup");
                }

                // Returns the stored list itself, so edits to it change the settings in memory.
                return Settings.PSTToBackup.PSTs;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // The container is created before the type test below, so even a value of another
                // type leaves a non-null container stored.
                if (Settings.PSTToBackup == null)
                {
                    Settings.PSTToBackup = new SafePSTMonitor.Common.SpbClient.Data.PSTToBackup();
                }
                // A list replaces the stored paths; any string clears them; other types are
                // ignored.
                if (value is List<string>)
                {
                    Settings.PSTToBackup.PSTs = (List<string>)value;
                }
                else if (value is string)
                {
                    Settings.PSTToBackup.PSTs.Clear();
                }
            }
        }

        public object FolderClassToBackup
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return DefaultsManager.GetValue("FolderClassToBackup");

                if (isDefault)
                {
                    return DefaultsManager.GetValue("FolderClassToBackup");
                }

                if (Settings.FolderClassToBackup == null)
                {
                    return DefaultsManager.GetValue("FolderClassToBackup");
                }

                // As with PSTToBackup, an empty stored list reads as unset, but here the trial
                // check comes first.
                if (Settings.FolderClassToBackup.FolderClassesToBackup.Count <= 0)
                {
                    return DefaultsManager.GetValue("FolderClassToBackup");
                }

                return Settings.FolderClassToBackup.FolderClassesToBackup;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                if (Settings.FolderClassToBackup == null)
                {
                    Settings.FolderClassToBackup = new FolderClassToBackup();
                }
                // A list replaces the stored classes, any string clears them, and other types
                // change nothing beyond creating the container.
                if (value is List<string>)
                {
                    Settings.FolderClassToBackup.FolderClassesToBackup = (List<string>)value;
                }
                else if (value is string)
                {
                    Settings.FolderClassToBackup.FolderClassesToBackup.Clear();
                }
            }
        }

        public object FolderToBackup
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return DefaultsManager.GetValue("FolderToBackup");

                if (isDefault)
                {
                    return DefaultsManager.GetValue("FolderToBackup");
                }

                if (Settings.FolderToBackup == null)
                {
                    return DefaultsManager.GetValue("FolderToBackup");
                }

                if (Settings.FolderToBackup.FoldersToBackup.Count <= 0)
                {
                    return DefaultsManager.GetValue("FolderToBackup");
                }

                return Settings.FolderToBackup.FoldersToBackup;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                if (Settings.FolderToBackup == null)
                {
                    Settings.FolderToBackup = new FolderToBackup();
                }
                // A string of any content clears the stored folders, while a List<string> replaces
                // them. An empty list then reads back as the default through the Count check in
                // the getter.
                if (value is List<string>)
                {
                    Settings.FolderToBackup.FoldersToBackup = (List<string>)value;
                }
                else if (value is string)
                {
                    Settings.FolderToBackup.FoldersToBackup.Clear();
                }
            }
        }

        public List<string> SkipFolders
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (List<string>)DefaultsManager.GetValue("SkipFolders");

                if (isDefault)
                {
                    return (List<string>)DefaultsManager.GetValue("SkipFolders");
                }

                if (Settings.SkipFolders == null)
                {
                    return (List<string>)DefaultsManager.GetValue("SkipFolders");
                }

                // Unlike FileNameFilters, an empty stored list is returned as is rather than
                // replaced by the default, and AllFiltersOff then counts it as inactive.
                return Settings.SkipFolders.Folders;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Same order-insensitive comparison as FileNameFilters; a default-equal list
                // stores null.
                if (Default.SkipFolders.Count == value.Count && value.All(x => Default.SkipFolders.Contains(x)))
                {
                    Settings.SkipFolders = null;
                }
                else
                {
                    // The container is created only when a non-default list is stored. A list
                    // equal to the default stores null instead, even if a container already
                    // existed.
                    if (Settings.SkipFolders == null)
                    {
                        Settings.SkipFolders = new SkipFolders();
                    }
                    Settings.SkipFolders.Folders = value;
                }
            }
        }

        public bool SyncPrivateItems
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("SyncPrivateItems");
                // Not among FreeParametersOnly's names. In a flat file, LoadProfiles moves this
                // value into the converted profile.
                if (isDefault || Settings.SyncPrivateItems == null)
                {
                    return (bool)DefaultsManager.GetValue("SyncPrivateItems");
                }
                return (bool)Settings.SyncPrivateItems;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.SyncPrivateItems = Default.SyncPrivateItems.Equals(value) ? (bool?)null : value;
            }
        }

        public bool SyncCustomForms
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("SyncCustomForms");
                if (isDefault || Settings.SyncCustomForms == null)
                {
                    // When this is false, AllFiltersOff and GlobalFiltersOff report an active
                    // filter, and GetItemsFilters maps it to true.
                    return (bool)DefaultsManager.GetValue("SyncCustomForms");
                }
                return (bool)Settings.SyncCustomForms;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.SyncCustomForms = Default.SyncCustomForms.Equals(value) ? (bool?)null : value;
            }
        }

        public int SyncInLastMonths
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("SyncInLastMonths");
                if (isDefault || Settings.SyncInLastMonths == null)
                {
                    // Any positive value makes both AllFiltersOff and GlobalFiltersOff return
                    // false. Setting it back to Default.SyncInLastMonths stores null.
                    return (int)DefaultsManager.GetValue("SyncInLastMonths");
                }
                return (int)Settings.SyncInLastMonths;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.SyncInLastMonths = Default.SyncInLastMonths.Equals(value) ? (int?)null : value;
            }
        }

        public int SyncInLastMonthsCalendar
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("SyncInLastMonthsCalendar");
                if (isDefault || Settings.SyncInLastMonthsCalendar == null)
                {
                    // The per-type month limits count only for AllFiltersOff and GetItemsFilters;
                    // GlobalFiltersOff ignores them.
                    return (int)DefaultsManager.GetValue("SyncInLastMonthsCalendar");
                }
                return (int)Settings.SyncInLastMonthsCalendar;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.SyncInLastMonthsCalendar = Default.SyncInLastMonthsCalendar.Equals(value)
                    ? (int?)null
                    : value;
            }
        }

        public int SyncInLastMonthsJournal
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("SyncInLastMonthsJournal");
                // For example, a stored 12 maps to true under the "SyncInLastMonthsJournal" key of
                // GetItemsFilters.
                if (isDefault || Settings.SyncInLastMonthsJournal == null)
                {
                    return (int)DefaultsManager.GetValue("SyncInLastMonthsJournal");
                }
                return (int)Settings.SyncInLastMonthsJournal;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.SyncInLastMonthsJournal = Default.SyncInLastMonthsJournal.Equals(value) ? (int?)null : value;
            }
        }

        public int SyncInLastMonthsMails
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("SyncInLastMonthsMails");
                if (isDefault || Settings.SyncInLastMonthsMails == null)
                {
                    // Like the other per-type limits, this value moves into the converted profile
                    // when LoadProfiles converts a flat file.
                    return (int)DefaultsManager.GetValue("SyncInLastMonthsMails");
                }
                return (int)Settings.SyncInLastMonthsMails;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.SyncInLastMonthsMails = Default.SyncInLastMonthsMails.Equals(value) ? (int?)null : value;
            }
        }

        public int SyncInLastMonthsTasks
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("SyncInLastMonthsTasks");
                if (isDefault || Settings.SyncInLastMonthsTasks == null)
                {
                    return (int)DefaultsManager.GetValue("SyncInLastMonthsTasks");
                }
                return (int)Settings.SyncInLastMonthsTasks;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // For example, if Default.SyncInLastMonthsTasks were 0, setting 0 would store null
                // and setting 2 would store 2, which AllFiltersOff then reports as an active
                // filter.
                Settings.SyncInLastMonthsTasks = Default.SyncInLastMonthsTasks.Equals(value) ? (int?)null : value;
            }
        }

        public bool StartWithWindows
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("StartWithWindows");
                if (isDefault || Settings.StartWithWindows == null)
                {
                    // Listed as free in FreeParametersOnly, and kept at top level by LoadProfiles
                    // when it converts a flat file.
                    return (bool)DefaultsManager.GetValue("StartWithWindows");
                }
                return (bool)Settings.StartWithWindows;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.StartWithWindows = Default.StartWithWindows.Equals(value) ? (bool?)null : value;
            }
        }

        public int DelayWhenStartedWithWindows
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("DelayWhenStartedWithWindows");
                if (isDefault || Settings.DelayWhenStartedWithWindows == null)
                {
                    // Stays at top level next to StartWithWindows when LoadProfiles converts a
                    // flat file, and is listed as free in FreeParametersOnly.
                    return (int)DefaultsManager.GetValue("DelayWhenStartedWithWindows");
                }
                return (int)Settings.DelayWhenStartedWithWindows;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.DelayWhenStartedWithWindows = Default.DelayWhenStartedWithWindows.Equals(value)
                    ? (int?)null
                    : value;
            }
        }

        public int DriveFreeSpaceLimit
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("DriveFreeSpaceLimit");
                if (isDefault || Settings.DriveFreeSpaceLimit == null)
                {
                    // Not among FreeParametersOnly's names; a value equal to
                    // Default.DriveFreeSpaceLimit is stored as null.
                    return (int)DefaultsManager.GetValue("DriveFreeSpaceLimit");
                }
                return (int)Settings.DriveFreeSpaceLimit;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.DriveFreeSpaceLimit = Default.DriveFreeSpaceLimit.Equals(value)
                    ? (int?)null
                    : value;
            }
        }

        public bool DeleteDeletedItems
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("DeleteDeletedItems");
                if (isDefault || Settings.DeleteDeletedItems == null)
                {
                    // LoadProfiles moves all three delete flags of a flat file into the converted
                    // profile, so after such a load the top-level values here read as defaults
                    // until set again.
                    return (bool)DefaultsManager.GetValue("DeleteDeletedItems");
                }
                return (bool)Settings.DeleteDeletedItems;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.DeleteDeletedItems = Default.DeleteDeletedItems.Equals(value) ? (bool?)null : value;
            }
        }

        public bool DeleteDeletedFolders
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("DeleteDeletedFolders");
                if (isDefault || Settings.DeleteDeletedFolders == null)
                {
                    // Compared on the unboxed bool. For example, if Default.DeleteDeletedFolders
                    // were false, only true would ever be stored.
                    return (bool)DefaultsManager.GetValue("DeleteDeletedFolders");
                }
                return (bool)Settings.DeleteDeletedFolders;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.DeleteDeletedFolders = Default.DeleteDeletedFolders.Equals(value)
                    ? (bool?)null
                    : value;
            }
        }

        public bool DeleteDeletedPSTFiles
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("DeleteDeletedPSTFiles");
                if (isDefault || Settings.DeleteDeletedPSTFiles == null)
                {
                    return (bool)DefaultsManager.GetValue("DeleteDeletedPSTFiles");
                }
                return (bool)Settings.DeleteDeletedPSTFiles;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.DeleteDeletedPSTFiles = Default.DeleteDeletedPSTFiles.Equals(value) ? (bool?)null : value;
            }
        }

        public bool SkipNonLocalPSTs
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("SkipNonLocalPSTs");
                // Listed as free in FreeParametersOnly, and moved into the converted profile when
                // LoadProfiles converts a flat file.
                if (isDefault || Settings.SkipNonLocalPSTs == null)
                {
                    return (bool)DefaultsManager.GetValue("SkipNonLocalPSTs");
                }

                return (bool)Settings.SkipNonLocalPSTs;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.SkipNonLocalPSTs = Default.SkipNonLocalPSTs.Equals(value) ? (bool?)null : value;
            }
        }

        public BackupType BackupType
        {
            get
            {
                if (isDefault || Settings.BackupType == null)
                {
                    // There is no trial check here. The cast unboxes to the enum, so
                    // DefaultsManager must hold a BackupType for this key.
                    return (BackupType)DefaultsManager.GetValue("BackupType");
                }
                return (BackupType)Settings.BackupType;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.BackupType = Default.BackupType.Equals(value) ? (BackupType?)null : value;
            }
        }

        public SafePSTMonitor.Common.SpbClient.Data.Scheduling Scheduling
        {
            get
            {
                // Returns a new copy of the default so callers can edit it without changing the
                // shared default object.
                if (Settings.Scheduling == null)
                {
                    // Days, Every, MonthDay, Type and AttemptBackupWhenMissed are assigned
                    // directly, while Times is rebuilt with new time objects, so editing the
                    // returned times leaves the default's list alone.
                    var defVal = (SafePSTMonitor.Common.SpbClient.Data.Scheduling)DefaultsManager.GetValue("Scheduling");
                    return new SafePSTMonitor.Common.SpbClient.Data.Scheduling
                    {
                        Days = defVal.Days,
                        Every = defVal.Every,
                        MonthDay = defVal.MonthDay,
                        Times = new List<time>(defVal.Times.Select(x => new time
                        {
                            Selected = x.Selected,
                            Time = x.Time
                        })),
                        Type = defVal.Type,
                        AttemptBackupWhenMissed = defVal.AttemptBackupWhenMissed
                    };
                }
                if (isDefault)
                {
                    // Reached only when a stored schedule exists, since the null case returns
                    // above. It then returns what DefaultsManager gives, without the copy the
                    // branch above builds.
                    return (SafePSTMonitor.Common.SpbClient.Data.Scheduling)DefaultsManager.GetValue("Scheduling");
                }
                // A stored schedule without times gets the default times, and this change stays in
                // the settings.
                if (Settings.Scheduling.Times == null || Settings.Scheduling.Times.Count == 0)
                {
                    Settings.Scheduling.SetDefaultTimes();
                }

                // During trial the stored schedule's AttemptBackupWhenMissed is overwritten with
                // the default value.
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                {
                    Settings.Scheduling.AttemptBackupWhenMissed = ((SafePSTMonitor.Common.SpbClient.Data.Scheduling)DefaultsManager.GetValue("Scheduling")).AttemptBackupWhenMissed;
                }
                // The stored object itself is returned, so changes to it act on the settings in
                // memory. During a trial, that object has already had AttemptBackupWhenMissed
                // overwritten above.
                return Settings.Scheduling;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.Scheduling = Default.Scheduling.Equals(value) ? null : value;
            }
        }

        public SafePSTMonitor.Common.SpbClient.Data.Scheduling HistoryScheduling
        {
            get
            {
                // During trial a fresh copy of the default is returned, so stored history
                // scheduling is ignored.
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                {
                    var defVal = (SafePSTMonitor.Common.SpbClient.Data.Scheduling)DefaultsManager.GetValue("HistoryScheduling");
                    return new SafePSTMonitor.Common.SpbClient.Data.Scheduling
                    {
                        Days = defVal.Days,
                        Every = defVal.Every,
                        MonthDay = defVal.MonthDay,
                        Times = new List<time>(defVal.Times.Select(x => new time
                        {
                            Selected = x.Selected,
                            Time = x.Time
                        })),
                        Type = defVal.Type,
                        AttemptBackupWhenMissed = defVal.AttemptBackupWhenMissed
                    };
                }

                // Outside a trial, a missing stored schedule also yields a fresh copy, built the
                // same way as in Scheduling.
                if (Settings.HistoryScheduling == null)
                {
                    var defVal = (SafePSTMonitor.Common.SpbClient.Data.Scheduling)DefaultsManager.GetValue("HistoryScheduling");
                    return new SafePSTMonitor.Common.SpbClient.Data.Scheduling
                    {
                        Days = defVal.Days,
                        Every = defVal.Every,
                        MonthDay = defVal.MonthDay,
                        Times = new List<time>(defVal.Times.Select(x => new time
                        {
                            Selected = x.Selected,
                            Time = x.Time
                        })),
                        Type = defVal.Type,
                        AttemptBackupWhenMissed = defVal.AttemptBackupWhenMissed
                    };
                }

                if (isDefault)
                {
                    // Reached only when a stored history schedule exists. It returns the
                    // DefaultsManager value without building a copy.
                    return (SafePSTMonitor.Common.SpbClient.Data.Scheduling)DefaultsManager.GetValue("HistoryScheduling");
                }
                if (Settings.HistoryScheduling.Times == null || Settings.HistoryScheduling.Times.Count == 0)
                {
                    // As in Scheduling, a stored schedule without times is filled in place, so the
                    // change stays on the stored object.
                    Settings.HistoryScheduling.SetDefaultTimes();
                }
                return Settings.HistoryScheduling;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.HistoryScheduling = Default.HistoryScheduling.Equals(value) ? null : value;
            }
        }

        public string ServiceHost
        {
            get
            {
                // There is no trial check. ServiceHost and ServicePort both stay at top level when
                // LoadProfiles converts a flat file.
                if (isDefault || Settings.ServiceHost == null)
                {
                    return (string)DefaultsManager.GetValue("ServiceHost");
                }
                return Settings.ServiceHost;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Host names are compared ignoring case, so "SERVER01" set against a default of
                // "server01" stores null.
                Settings.ServiceHost = Default.ServiceHost.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
            }
        }

        public int ServicePort
        {
            get
            {
                if (isDefault || Settings.ServicePort == null)
                {
                    return (int)DefaultsManager.GetValue("ServicePort");
                }
                return (int)Settings.ServicePort;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // For example, if Default.ServicePort were 8080, setting 8080 would store null and
                // setting 9090 would store 9090.
                Settings.ServicePort = Default.ServicePort.Equals(value) ? (int?)null : value;
            }
        }

        public bool UseMonitoringServiceActivation
        {
            get
            {
                if (isDefault || Settings.UseMonitoringServiceActivation == null)
                {
                    // There is no trial check here, and the name is listed as free in
                    // FreeParametersOnly.
                    return (bool)DefaultsManager.GetValue("UseMonitoringServiceActivation");
                }
                return (bool)Settings.UseMonitoringServiceActivation;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.UseMonitoringServiceActivation = Default.UseMonitoringServiceActivation.Equals(value)
                    ? (bool?)null
                    : value;
            }
        }

        public bool UseShadowCopy
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("UseShadowCopy");
                if (isDefault || Settings.UseShadowCopy == null)
                {
                    // Listed as free in FreeParametersOnly. In a flat file, LoadProfiles moves
                    // this value into the converted profile.
                    return (bool)DefaultsManager.GetValue("UseShadowCopy");
                }
                return (bool)Settings.UseShadowCopy;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.UseShadowCopy = Default.UseShadowCopy.Equals(value) ? (bool?)null : value;
            }
        }

        public bool CreateNewPSTOnFileCopy
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("CreateNewPSTOnFileCopy");
                if (isDefault || Settings.CreateNewPSTOnFileCopy == null)
                {
                    // Listed as free. In a flat file, LoadProfiles moves this value into the
                    // converted profile, together with CreatePST.
                    return (bool)DefaultsManager.GetValue("CreateNewPSTOnFileCopy");
                }
                return (bool)Settings.CreateNewPSTOnFileCopy;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.CreateNewPSTOnFileCopy = Default.CreateNewPSTOnFileCopy.Equals(value) ? (bool?)null : value;
            }
        }

        public bool MergeDestinationFiles
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("MergeDestinationFiles");
                if (isDefault || Settings.MergeDestinationFiles == null)
                {
                    return (bool)DefaultsManager.GetValue("MergeDestinationFiles");
                }
                return (bool)Settings.MergeDestinationFiles;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.MergeDestinationFiles = Default.MergeDestinationFiles.Equals(value) ? (bool?)null : value;
            }
        }

        public bool EnableHistoryBackup
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("EnableHistoryBackup");
                if (isDefault || Settings.EnableHistoryBackup == null)
                {
                    // Listed as free. In a flat file, LoadProfiles moves this value into the
                    // converted profile together with HistoryScheduling.
                    return (bool)DefaultsManager.GetValue("EnableHistoryBackup");
                }
                return (bool)Settings.EnableHistoryBackup;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.EnableHistoryBackup = Default.EnableHistoryBackup.Equals(value) ? (bool?)null : value;
            }
        }

        public EnabledValue LimitBackupSpace
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                {
                    var defVal = (EnabledValue)DefaultsManager.GetValue("LimitBackupSpace");
                    return new EnabledValue
                    {
                        Enabled = defVal.Enabled,
                        Value = defVal.Value
                    };
                }

                // Null stored value returns a copy so edits to it cannot alter the default object.
                if (Settings.LimitBackupSpace == null)
                {
                    var defVal = (EnabledValue)DefaultsManager.GetValue("LimitBackupSpace");
                    return new EnabledValue
                    {
                        Enabled = defVal.Enabled,
                        Value = defVal.Value
                    };
                }

                if (isDefault)
                {
                    // Reached only when a stored value exists. It then returns the DefaultsManager
                    // value without the copy built above.
                    return (EnabledValue)DefaultsManager.GetValue("LimitBackupSpace");
                }
                // Returns the stored object, so setting Enabled or Value on it edits the settings
                // in memory.
                return Settings.LimitBackupSpace;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.LimitBackupSpace = Default.LimitBackupSpace.Equals(value) ? null : value;
            }
        }

        public EnabledValue LimitBackupCount
        {
            get
            {
                // During a trial, both backup limits come from fresh copies of the defaults,
                // whatever the file holds.
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                {
                    var defVal = (EnabledValue)DefaultsManager.GetValue("LimitBackupCount");
                    return new EnabledValue
                    {
                        Enabled = defVal.Enabled,
                        Value = defVal.Value
                    };
                }

                if (Settings.LimitBackupCount == null)
                {
                    var defVal = (EnabledValue)DefaultsManager.GetValue("LimitBackupCount");
                    return new EnabledValue
                    {
                        Enabled = defVal.Enabled,
                        Value = defVal.Value
                    };
                }

                if (isDefault)
                {
                    return (EnabledValue)DefaultsManager.GetValue("LimitBackupCount");
                }
                return Settings.LimitBackupCount;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.LimitBackupCount = Default.LimitBackupCount.Equals(value) ? null : value;
            }
        }

        public FTConnection ConnectionLan
        {
            get
            {
                // Wraps the shared Connections list; edits through the wrapper act on the stored
                // list.
                return new FTConnection(Settings, Settings.Connections, isDefault, ConnectionType.Lan);
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // A missing list is created so that the first connection of any type can be added.
                if (Settings.Connections == null)
                {
                    Settings.Connections = new List<Connection>();
                }

                // At most one connection per type: any existing one of this type is replaced.
                var old = Settings.Connections.FirstOrDefault(c => c.Type == ConnectionType.Lan);
                if (old != null)
                {
                    Settings.Connections.Remove(old);
                }

                // The new connection goes to the end of the list. Write later keeps it only if it
                // reports ShouldSerialize.
                Settings.Connections.Add(value.Connection);
            }
        }

        public FTConnection ConnectionWan
        {
            get
            {
                // Each read builds a new wrapper over the same stored list, so two reads share the
                // stored connections.
                return new FTConnection(Settings, Settings.Connections, isDefault, ConnectionType.Wan);
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                if (Settings.Connections == null)
                {
                    Settings.Connections = new List<Connection>();
                }

                // Same replace-by-type step as ConnectionLan, here for the Wan type.
                var old = Settings.Connections.FirstOrDefault(c => c.Type == ConnectionType.Wan);
                if (old != null)
                {
                    Settings.Connections.Remove(old);
                }

                Settings.Connections.Add(value.Connection);
            }
        }

        public FTConnection ConnectionIPRange
        {
            get
            {
                return new FTConnection(Settings, Settings.Connections, isDefault, ConnectionType.IPRange);
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                if (Settings.Connections == null)
                {
                    Settings.Connections = new List<Connection>();
                }

                // Only the first stored connection of this type is found and removed before the
                // new one is added.
                var old = Settings.Connections.FirstOrDefault(c => c.Type == ConnectionType.IPRange);
                if (old != null)
                {
                    Settings.Connections.Remove(old);
                }

                Settings.Connections.Add(value.Connection);
            }
        }

        public FTConnection ConnectionOther
        {
            get
            {
                return new FTConnection(Settings, Settings.Connections, isDefault, ConnectionType.Other);
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                if (Settings.Connections == null)
                {
                    Settings.Connections = new List<Connection>();
                }

                // Same first-match removal as the other connection setters, here for the Other
                // type.
                var old = Settings.Connections.FirstOrDefault(c => c.Type == ConnectionType.Other);
                if (old != null)
                {
                    Settings.Connections.Remove(old);
                }

                Settings.Connections.Add(value.Connection);
            }
        }

        public List<FTProfile> Profiles
        {
            get
            {
                if (isDefault)
                {
                    return (List<FTProfile>)DefaultsManager.GetValue("Profiles");
                }

                // A null or empty list returns the default profiles.
                if (Settings.Profiles == null || Settings.Profiles.Count == 0)
                {
                    return (List<FTProfile>)DefaultsManager.GetValue("Profiles");
                }

                List<FTProfile> ret = new List<FTProfile>();

                // Each wrapper receives the whole Settings object and the profile's name, not the
                // Profile object itself.
                foreach (Profile profile in Settings.Profiles)
                {
                    var p = new FTProfile(Settings, false, profile.Name);
                    // Relies on FTProfile equality to drop duplicates of the same name.
                    if (!ret.Contains(p))
                    {
                        ret.Add(p);
                    }

                    // During trial only the first profile is returned.
                    if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    {
                        break;
                    }
                }

                return ret;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                if (Settings.Profiles == null)
                {
                    Settings.Profiles = new List<Profile>();
                }
                // The stored list is rebuilt from the wrapped Profile objects.
                Settings.Profiles = value.Select(x => x.Profile).ToList();
            }
        }

        public bool MigrateConnectedPSTOnly
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("MigrateConnectedPSTOnly");
                if (isDefault || Settings.MigrateConnectedPSTOnly == null)
                {
                    // Not among FreeParametersOnly's names. During a trial the getter returns the
                    // default.
                    return (bool)DefaultsManager.GetValue("MigrateConnectedPSTOnly");
                }
                return (bool)Settings.MigrateConnectedPSTOnly;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.MigrateConnectedPSTOnly = Default.MigrateConnectedPSTOnly.Equals(value) ? (bool?)null : value;
            }
        }

        public bool CloseValidatedPST
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("CloseValidatedPST");
                if (isDefault || Settings.CloseValidatedPST == null)
                {
                    return (bool)DefaultsManager.GetValue("CloseValidatedPST");
                }
                return (bool)Settings.CloseValidatedPST;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.CloseValidatedPST = Default.CloseValidatedPST.Equals(value) ? (bool?)null : value;
            }
        }

        public bool UseMigrationMode
        {
            get
            {
                if (isDefault || Settings.UseMigrationMode == null)
                {
                    // There is no trial check here, so a stored migration mode applies in every
                    // activation state.
                    return (bool)DefaultsManager.GetValue("UseMigrationMode");
                }
                return (bool)Settings.UseMigrationMode;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.UseMigrationMode = Default.UseMigrationMode.Equals(value) ? (bool?)null : value;
            }
        }

        public int RetryInterval
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("RetryInterval");
                if (isDefault || Settings.RetryInterval == null)
                {
                    return (int)DefaultsManager.GetValue("RetryInterval");
                }
                return (int)Settings.RetryInterval;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.RetryInterval = Default.RetryInterval.Equals(value) ? (int?)null : value;
            }
        }

        public int RetryFailedBackup
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (int)DefaultsManager.GetValue("RetryFailedBackup");
                if (isDefault || Settings.RetryFailedBackup == null)
                {
                    // For example, if Default.RetryFailedBackup were 3, setting 3 would store null
                    // and setting 5 would store 5. During a trial the getter returns the default
                    // either way.
                    return (int)DefaultsManager.GetValue("RetryFailedBackup");
                }
                return (int)Settings.RetryFailedBackup;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.RetryFailedBackup = Default.RetryFailedBackup.Equals(value) ? (int?)null : value;
            }
        }

        public bool OnlineStoreValidation
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("OnlineStoreValidation");
                if (isDefault || Settings.OnlineStoreValidation == null)
                {
                    return (bool)DefaultsManager.GetValue("OnlineStoreValidation");
                }
                return (bool)Settings.OnlineStoreValidation;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.OnlineStoreValidation = Default.OnlineStoreValidation.Equals(value) ? (bool?)null : value;
            }
        }

        public bool CreateFolderForEveryFile
        {
            get
            {
                if (isDefault || Settings.CreateFolderForEveryFile == null)
                {
                    // There is no trial check here, unlike the neighbouring OnlineStoreValidation
                    // and MigrationProfile.
                    return (bool)DefaultsManager.GetValue("CreateFolderForEveryFile");
                }
                return (bool)Settings.CreateFolderForEveryFile;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.CreateFolderForEveryFile = Default.CreateFolderForEveryFile.Equals(value) ? (bool?)null : value;
            }
        }

        public string MigrationProfile
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (string)DefaultsManager.GetValue("MigrationProfile");
                if (isDefault || Settings.MigrationProfile == null)
                {
                    return (string)DefaultsManager.GetValue("MigrationProfile");
                }
                // Returned as stored; no ParsePath step applies.
                return Settings.MigrationProfile;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.MigrationProfile = Default.MigrationProfile.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
                Settings.MigrationProfile = value;
            }
        }

        public string DestinationFile
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (string)DefaultsManager.GetValue("DestinationFile");
                if (isDefault || Settings.DestinationFile == null)
                {
                    return (string)DefaultsManager.GetValue("DestinationFile");
                }
                // Unlike DestinationPath, the stored text is returned without ParsePath.
                return Settings.DestinationFile;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.DestinationFile = Default.DestinationFile.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
                Settings.DestinationFile = value;
            }
        }

        public bool ScanAllDrives
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("ScanAllDrives");
                if (isDefault || Settings.ScanAllDrives == null)
                {
                    return (bool)DefaultsManager.GetValue("ScanAllDrives");
                }
                return (bool)Settings.ScanAllDrives;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.ScanAllDrives = Default.ScanAllDrives.Equals(value) ? (bool?)null : value;
            }
        }

        public bool HideDestinationPath
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (bool)DefaultsManager.GetValue("HideDestinationPath");
                if (isDefault || Settings.HideDestinationPath == null)
                {
                    // In a flat file, LoadProfiles copies this value into the converted profile.
                    return (bool)DefaultsManager.GetValue("HideDestinationPath");
                }
                return (bool)Settings.HideDestinationPath;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.HideDestinationPath = Default.HideDestinationPath.Equals(value) ? (bool?)null : value;
            }
        }

        public string MigrateToFolder
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (string)DefaultsManager.GetValue("MigrateToFolder");
                if (isDefault || Settings.MigrateToFolder == null)
                {
                    return (string)DefaultsManager.GetValue("MigrateToFolder");
                }
                // Returned exactly as stored, not as a parsed path.
                return Settings.MigrateToFolder;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.MigrateToFolder = Default.MigrateToFolder.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
                Settings.MigrateToFolder = value;
            }
        }

        public string BackupFileExtension
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (string)DefaultsManager.GetValue("BackupFileExtension");

                if (isDefault || Settings.BackupFileExtension == null)
                {
                    // When LoadProfiles converts a flat file, the extension is kept at top level
                    // and also copied into the converted profile, so both levels carry it.
                    return (string)DefaultsManager.GetValue("BackupFileExtension");
                }
                
                return Settings.BackupFileExtension;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                settings.BackupFileExtension = Default.BackupFileExtension.Equals(value, StringComparison.InvariantCultureIgnoreCase)
                    ? null
                    : value;
            }
        }

        public SourcePathIgnoreFolder SourcePathIgnoreFolder
        {
            get
            {
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                    return (SourcePathIgnoreFolder)DefaultsManager.GetValue("SourcePathIgnoreFolder");
                
                // The null check comes before isDefault, but both lead to the same DefaultsManager
                // value. LoadProfiles keeps this value at top level.
                if (Settings.SourcePathIgnoreFolder == null)
                {
                    return (SourcePathIgnoreFolder)DefaultsManager.GetValue("SourcePathIgnoreFolder");
                }

                if (isDefault)
                {
                    return (SourcePathIgnoreFolder)DefaultsManager.GetValue("SourcePathIgnoreFolder");
                }

                return Settings.SourcePathIgnoreFolder;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                Settings.SourcePathIgnoreFolder = Default.SourcePathIgnoreFolder.Equals(value) ? null : value;
            }
        }

        public string EncryptedBackupPassword
        {
            get
            {
                if (isDefault)
                {
                    return (string)DefaultsManager.GetValue("EncryptedBackupPassword");
                }

                // The stored text is returned unchanged; nothing in this class encrypts or
                // decrypts it.
                if (Settings.EncryptedBackupPassword == null)
                {
                    return (string)DefaultsManager.GetValue("EncryptedBackupPassword");
                }

                // Here the trial check comes after the null check, but the outcome matches the
                // getters that test for a trial first.
                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                {
                    return (string)DefaultsManager.GetValue("EncryptedBackupPassword");
                }

                return Settings.EncryptedBackupPassword;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // Compared ignoring case, so a value that differs from the default only in letter
                // case stores null.
                Settings.EncryptedBackupPassword = Default.EncryptedBackupPassword.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
            }
        }

        public object BackupPasswordIgnore
        {
            get
            {
                if (isDefault)
                {
                    return DefaultsManager.GetValue("BackupPasswordIgnore");
                }

                // A null container or an empty list reads as unset before the trial check runs;
                // during a trial the result is the default either way.
                if (Settings.BackupPasswordIgnore == null || !Settings.BackupPasswordIgnore.PSTs.Any())
                {
                    return DefaultsManager.GetValue("BackupPasswordIgnore");
                }

                if (JaldaRel.Helpers.ProductLicensing.ActivationStatus() == Activationstatus.Trial)
                {
                    return DefaultsManager.GetValue("BackupPasswordIgnore");
                }

                return Settings.BackupPasswordIgnore.PSTs;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                if (Settings.BackupPasswordIgnore == null)
                {
                    Settings.BackupPasswordIgnore = new IgnoredPSTForPassword();
                }
                // Same value handling as PSTToBackup: a list replaces the paths, any string clears
                // them, and other types leave only the container.
                if (value is List<string>)
                {
                    Settings.BackupPasswordIgnore.PSTs = (List<string>)value;
                }
                else if (value is string)
                {
                    Settings.BackupPasswordIgnore.PSTs.Clear();
                }
            }
        }

        public WebClientSettings WebClientSettings
        {
            get
            {
                if (isDefault)
                {
                    return (WebClientSettings)DefaultsManager.GetValue("WebClientSettings");
                }

                // A stored block without a host counts as unset.
                if (Settings.WebClientSettings == null || string.IsNullOrEmpty(Settings.WebClientSettings.WebServerHost))
                {
                    return (WebClientSettings)DefaultsManager.GetValue("WebClientSettings");
                }

                // Returns the stored object, so edits to it change the settings in memory.
                return Settings.WebClientSettings;
            }
            set
            {
                if (isDefault)
                {
                    return;
                }
                // A null value is ignored rather than clearing the stored settings.
                if (value != null)
                {
                    Settings.WebClientSettings = value;
                }
            }
        }

        /// <summary>
        /// Paths already starting with "\" are returned as they are. Example: "Z:\Backups\cfg"
        /// splits into "Z:\Backups" and "\cfg", and the folder part is mapped to its UNC form when
        /// the network helper reports one.
        /// </summary>
        private static string ConvertedToUNC(string original)
        {
            if (string.IsNullOrEmpty(original) || original.StartsWith("\\"))
            {
                return original;
            }

            var targetPath = Path.GetDirectoryName(original);

            var configPathDrive = "";
            // A root such as "C:\" has no parent, so GetDirectoryName returns null. The whole
            // input then becomes the folder passed to the network helper, and nothing is appended
            // afterwards.
            if (string.IsNullOrEmpty(targetPath))
            {
                targetPath = original;
            }
            else
            {
                configPathDrive = original.Replace(targetPath, "");
            }

            if (Network.IsThisUNCPath(targetPath))
            {
                // Only the folder part is converted; the remainder, including its leading
                // separator, is appended unchanged.
                original = Network.GetUNCPath(targetPath) + configPathDrive;
            }

            return original;
        }

        /// <summary>
        /// Normalizes older files before deserializing: drops the MainSettings wrapper, lowers
        /// True/False anywhere in the text, renames Pst to PST, and escapes any "&amp;" not
        /// starting amp, apos, quot, lt or gt.
        /// </summary>
        private static string CorrectXml(string xmlString, out bool containsSpecialCharacters)
        {
            containsSpecialCharacters = false;
            xmlString = xmlString.Replace("<MainSettings>", "");
            xmlString = xmlString.Replace("</MainSettings>", "");
            xmlString = xmlString.Replace("True", "true");
            xmlString = xmlString.Replace("False", "false");
            xmlString = xmlString.Replace("<Pst>", "<PST>");
            xmlString = xmlString.Replace("</Pst>", "</PST>");
            if (System.Text.RegularExpressions.Regex.IsMatch(xmlString, "&"))
            {
                // Existing entities such as "&amp;" or "&lt;" are left alone, while a bare
                // ampersand in "A & B" becomes "A &amp; B" so that the text parses.
                xmlString = System.Text.RegularExpressions.Regex.Replace(xmlString, "&(?!(?:apos|quot|[gl]t|amp);)", "&amp;");
                // Tells the caller that escaping took place so text values can be restored after
                // deserialization.
                containsSpecialCharacters = true;
            }

            return xmlString;
        }

        private static void RevertReplacedCharacters(string value)
        {
            value = System.Text.RegularExpressions.Regex.Replace(value, "&amp;", "&");
        }

        /// <summary>
        /// Returns null on any read or parse failure after logging it, which callers use to detect
        /// a missing or invalid file.
        /// </summary>
        private static SafePSTMonitor.Common.SpbClient.Data.Settings ReadFile(string settingsFilePath)
        {
            try
            {
                string xmlString;
                bool containsNotImportant;

                // The whole file is read into a string first, so CorrectXml can rewrite the text
                // before any parsing.
                using (TextReader sr = new StreamReader(settingsFilePath))
                    xmlString = sr.ReadToEnd();

                xmlString = CorrectXml(xmlString, out containsNotImportant);


                using (TextReader str = new StringReader(xmlString))
                using (XmlTextReader xtr = new XmlTextReader(str))
                {
                    // No resolver, so external resources referenced by the XML are not loaded.
                    xtr.XmlResolver = null;
                    // XmlSerializer expects a root element that maps to the Settings type. Any
                    // other root throws, and the catch below turns that into null.
                    XmlSerializer clone =
                        new XmlSerializer(typeof(SafePSTMonitor.Common.SpbClient.Data.Settings));
                    SafePSTMonitor.Common.SpbClient.Data.Settings ret =
                        (SafePSTMonitor.Common.SpbClient.Data.Settings)clone.Deserialize(xtr);

                    if (containsNotImportant && ret != null)
                        ret = RevertSpecialCharacters(ret);

                    return ret;
                }
            }
            catch (Exception ex)
            {
                FTLog.Error(string.Format(JaldaRel.Helpers.Texts.Errors.SettingsReadError, ex.Message), ex);
            }

            return null;
        }

        private static SafePSTMonitor.Common.SpbClient.Data.Settings RevertSpecialCharacters(
            SafePSTMonitor.Common.SpbClient.Data.Settings settings)
        {
            foreach(var filter in settings.FileNameFilters)
            {
                RevertReplacedCharacters(filter);
            }

            foreach (var profile in settings.Profiles)
            {
                RevertReplacedCharacters(profile.Name);
                profile.FileNameFilters.ForEach(x => RevertReplacedCharacters(x));
            }

            return settings;
        }

        /// <summary>
        /// A missing or unreadable file yields empty settings instead of null, so Reload always has
        /// an object to work with.
        /// </summary>
        private static SafePSTMonitor.Common.SpbClient.Data.Settings Read(string settingsFilePath)
        {
            // A missing file skips ReadFile entirely, so unlike an unreadable file it leaves
            // nothing in the log.
            if (!File.Exists(settingsFilePath))
            {
                return new SafePSTMonitor.Common.SpbClient.Data.Settings();
            }

            var settings = ReadFile(settingsFilePath);
            if (settings == null)
            {
                settings = new SafePSTMonitor.Common.SpbClient.Data.Settings();
            }

            // Runs on every object that comes from an existing file, whether it parsed or not. A
            // missing file returns earlier, so its empty object gets no profile conversion.
            LoadProfiles(ref settings);

            return settings;
        }

        /// <summary>
        /// Unlike Read, returns null when the file is missing or unreadable so the caller can
        /// report it.
        /// </summary>
        private static SafePSTMonitor.Common.SpbClient.Data.Settings ReadRemote(string settingsFilePath)
        {
            if (!File.Exists(settingsFilePath))
            {
                return null;
            }

            var settings = ReadFile(settingsFilePath);
            if (settings == null)
            {
                return settings;
            }

            LoadProfiles(ref settings);

            return settings;
        }

        /// <summary>
        /// Replaces the passed object, hence ref. With an enabled profile present it only makes
        /// names unique; otherwise it converts the flat layout into one profile.
        /// </summary>
        private static void LoadProfiles(ref SafePSTMonitor.Common.SpbClient.Data.Settings settings)
        {
            // A null list and a list whose profiles are all disabled both skip this branch and go
            // to the conversion below.
            if (settings.Profiles != null)
                if (settings.Profiles.Any(x => !x.Disabled))
                {
                    var profileNameList = new List<string>();
                    foreach (var profile in settings.Profiles)
                    {
                        // The placeholder name is replaced by a name derived from the destination
                        // path when one exists; every name gets an index suffix if already used.
                        if (!profile.Name.Equals("*** Undefined Profile ***"))
                            profile.Name =
                                NameHelper.GetIndexedName(
                                    SafePSTMonitor.Common.SpbClient.Data.Profile.ValidateName(profile.Name),
                                     profileNameList);
                        else
                        {
                            // A placeholder profile without a destination keeps the placeholder
                            // name unindexed, so two such profiles end up with the same name.
                            if (!string.IsNullOrEmpty(profile.DestinationPath))
                                profile.Name =
                                    NameHelper.GetIndexedName(
                                        SafePSTMonitor.Common.SpbClient.Data.Profile.ValidateName(profile.DestinationPath),
                                        profileNameList);
                        }

                        // Names are collected in list order, so each profile is indexed only
                        // against the ones before it. Of two profiles called "Main", the later one
                        // is the one that gets indexed.
                        profileNameList.Add(profile.Name);
                    }

                    // In this layout the top-level values stay untouched; only profile names
                    // change.
                    return;
                }

            // Flat layout: application-wide values stay on a new Settings object and the backup
            // values move into a new profile.
            var mainProfile = new SafePSTMonitor.Common.SpbClient.Data.Settings();

            // Only the properties assigned below carry over to the new top-level object, and only
            // those assigned to convertedProfile reach the profile. Any other top-level property,
            // such as MigrationAccount or WebClientSettings, is left unset.
            mainProfile.ActivationCode = settings.ActivationCode;
            mainProfile.AllowProfileManagement = settings.AllowProfileManagement;
            mainProfile.ActivationIn14Days = settings.ActivationIn14Days;
            mainProfile.ConfigPath = settings.ConfigPath;
            mainProfile.DelayWhenStartedWithWindows = settings.DelayWhenStartedWithWindows;
            mainProfile.DetailLogPath = settings.DetailLogPath;
            mainProfile.HideGUI = settings.HideGUI;
            mainProfile.ServiceHost = settings.ServiceHost;
            mainProfile.ServicePort = settings.ServicePort;
            mainProfile.UseMonitoringServiceActivation = settings.UseMonitoringServiceActivation;
            mainProfile.StartWithWindows = settings.StartWithWindows;
            mainProfile.SyncInterval = settings.SyncInterval;
            mainProfile.SyncIntervalMinutes = settings.SyncIntervalMinutes;
            mainProfile.SyncStartTime = settings.SyncStartTime;
            mainProfile.SourcePathIgnoreFolder = settings.SourcePathIgnoreFolder;
            mainProfile.BackupFileExtension = settings.BackupFileExtension;
            // Ensures a list exists for the name indexing and the AddRange below.
            if (settings.Profiles == null)
            {
                settings.Profiles = new List<SafePSTMonitor.Common.SpbClient.Data.Profile>();
            }

            var profiles = new List<SafePSTMonitor.Common.SpbClient.Data.Profile>();
            var convertedProfile = new SafePSTMonitor.Common.SpbClient.Data.Profile();

            // Named from the destination path, or the placeholder when there is none; indexed
            // against existing profile names.
            var name = !string.IsNullOrEmpty(settings.DestinationPath)
                ? SafePSTMonitor.Common.SpbClient.Data.Profile.ValidateName(settings.DestinationPath)
                : "*** Undefined Profile ***";

            convertedProfile.Name = NameHelper.GetIndexedName(name,
                    settings.Profiles.Select(x => x.Name)
                        .ToList());
            // The converted profile is always enabled, so the next load of a saved file takes the
            // first branch above.
            convertedProfile.Disabled = false;
            convertedProfile.AdminEmail = settings.AdminEmail;
            convertedProfile.BackupType = settings.BackupType;
            convertedProfile.Connections = settings.Connections;
            convertedProfile.CreateDestinationPath = settings.CreateDestinationPath;
            convertedProfile.CreateNewPSTOnFileCopy = settings.CreateNewPSTOnFileCopy;
            convertedProfile.CreatePST = settings.CreatePST;
            convertedProfile.DeleteDeletedFolders = settings.DeleteDeletedFolders;
            convertedProfile.DeleteDeletedItems = settings.DeleteDeletedItems;
            convertedProfile.DeleteDeletedPSTFiles = settings.DeleteDeletedPSTFiles;
            convertedProfile.DestinationFolderCheck = settings.DestinationFolderCheck;
            convertedProfile.DestinationFolderCheckInterval = settings.DestinationFolderCheckInterval;
            convertedProfile.DestinationFolderRequiredSpace = settings.DestinationFolderRequiredSpace;
            convertedProfile.DestinationPath = settings.DestinationPath;
            convertedProfile.EnableHistoryBackup = settings.EnableHistoryBackup;
            convertedProfile.FailuresLimit = settings.FailuresLimit;
            convertedProfile.FileNameFilters = settings.FileNameFilters;
            convertedProfile.HistoryScheduling = settings.HistoryScheduling;
            convertedProfile.LimitBackupCount = settings.LimitBackupCount;
            convertedProfile.LimitBackupSpace = settings.LimitBackupSpace;
            convertedProfile.PSTToBackup = settings.PSTToBackup;
            convertedProfile.PasswordMode = settings.PasswordMode;
            convertedProfile.Scheduling = settings.Scheduling;
            convertedProfile.ServerLogPath = settings.ServerLogPath;
            convertedProfile.SkipFolders = settings.SkipFolders;
            convertedProfile.SkipNonLocalPSTs = settings.SkipNonLocalPSTs;
            convertedProfile.SourcePath = settings.SourcePath;
            convertedProfile.SyncCustomForms = settings.SyncCustomForms;
            convertedProfile.SyncInLastMonths = settings.SyncInLastMonths;
            convertedProfile.SyncInLastMonthsCalendar = settings.SyncInLastMonthsCalendar;
            convertedProfile.SyncInLastMonthsJournal = settings.SyncInLastMonthsJournal;
            convertedProfile.SyncInLastMonthsMails = settings.SyncInLastMonthsMails;
            convertedProfile.SyncInLastMonthsTasks = settings.SyncInLastMonthsTasks;
            convertedProfile.SyncPrivateItems = settings.SyncPrivateItems;
            convertedProfile.TruncateLogsTo = settings.TruncateLogsTo;
            convertedProfile.TruncateLogsWhenExceed = settings.TruncateLogsWhenExceed;
            convertedProfile.UseShadowCopy = settings.UseShadowCopy;
            convertedProfile.HideDestinationPath = settings.HideDestinationPath;
            convertedProfile.BackupFileExtension = settings.BackupFileExtension;
            // Existing profiles, all disabled at this point, are kept before the new one.
            profiles.AddRange(settings.Profiles);

            // The converted profile goes last, after the disabled profiles kept from the file.
            profiles.Add(convertedProfile);

            // The ref parameter now points at the new object, so the caller's variable holds
            // mainProfile and the object that was read is dropped.
            settings = mainProfile;
            settings.Profiles = profiles;
        }

        /// <summary>
        /// Adds a leading dot when missing, e.g. "pst" becomes ".pst".
        /// </summary>
        private static string GetFixedBackupExtension(string input)
        {
            if (!input.StartsWith(".")) { return "." + input; }
            return input;
        }

        private void Write(string settingsFilePath = "", SafePSTMonitor.Common.SpbClient.Data.Settings settings = null)
        {
            // An empty path means the standard settings file.
            string uri = string.IsNullOrEmpty(settingsFilePath) ? GetSettingsFilePath() : settingsFilePath;
            try
            {
                // Nothing to write when no settings were loaded and none were passed.
                if (localSettings == null && settings == null)
                {
                    // Returns without writing and without logging; Save still raises
                    // SettingsChanged afterwards.
                    return;
                }

                var directoryName = Path.GetDirectoryName(uri);

                // Creates the target folder when it is missing, so a path into a folder that does
                // not exist yet can still be written.
                if (directoryName != null && !Directory.Exists(directoryName))
                {
                    Directory.CreateDirectory(directoryName);
                }

                // No XML declaration, indented output, and line breaks written as entities so they
                // survive a round trip.
                XmlWriterSettings xmlSettings = new XmlWriterSettings { OmitXmlDeclaration = true, Indent = true, NewLineHandling = NewLineHandling.Entitize };

                // An explicit object takes precedence: Reload passes the network object here to
                // write the cache file.
                var writeSettings = settings ?? localSettings;

                // Only connections that report ShouldSerialize are kept, both at top level and in
                // each profile.
                writeSettings.Connections = writeSettings.Connections?.Where(c => c.ShouldSerialize())
                                    .ToList();

                // Profiles must not be null here, which holds for objects that went through
                // LoadProfiles. The filtered lists also replace the lists on the object itself, so
                // connections that do not serialize are removed from the in-memory settings too.
                writeSettings.Profiles.ForEach(p => {
                    p.Connections = p.Connections?.Where(c => c.ShouldSerialize()).ToList();
                });

                // XmlWriter.Create replaces any existing file at uri.
                using (XmlWriter textWriter = XmlWriter.Create(uri, xmlSettings))
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(SafePSTMonitor.Common.SpbClient.Data.Settings));
                    var ns = new XmlSerializerNamespaces();
                    // An empty namespace mapping keeps xmlns attributes out of the file.
                    ns.Add("", "");
                    serializer.Serialize(textWriter, writeSettings, ns);
                    textWriter.Flush();
                }
            }
            catch (Exception ex)
            {
                FTLog.Error($"Error writing config file. File: {uri}.", ex);
            }
        }

        /// <summary>
        /// Copies non-null values of secondary onto primary; with mergeExisting false only null
        /// values of primary are filled. ConfigPath is never copied.
        /// </summary>
        private static T MergeObjects<T>(T primary, T secondary, bool mergeExisting = true, bool xmlIgnoreMerged = false)
        {
            // typeof(T), not the runtime type, decides which properties are merged.
            foreach (var prop in typeof(T).GetProperties())
            {
                if (prop.Name != "ConfigPath")
                {
                    var baseval = prop.GetGetMethod().Invoke(primary, null);
                    var newval = prop.GetGetMethod().Invoke(secondary, null);

                    if (newval != null)
                    {
                        if (mergeExisting || baseval == null)
                        {
                            // For example, a local SyncInterval of 5 with a network value of 10
                            // becomes 10, while a null network value leaves 5. Reference values
                            // are assigned, so after a merge the lists on primary are the
                            // secondary object's own lists.
                            prop.GetSetMethod().Invoke(primary, new object[] { newval });
                        }
                    }
                }
            }
            return primary;
        }

        /// <summary>
        /// Deep copy by XML round trip; only members XmlSerializer handles are copied.
        /// </summary>
        private static T CloneGeneric<T>(T instance)
        {
            var instanceSerializer = new XmlSerializer(typeof(T));
            var memoryStream = new System.IO.MemoryStream();
            instanceSerializer.Serialize(memoryStream, instance);
            memoryStream.Seek(0, SeekOrigin.Begin);
            return (T)instanceSerializer.Deserialize(memoryStream);
        }

        /// <summary>
        /// Handler type for DestinationPathChanged; the sender is the settings object whose path
        /// changed.
        /// </summary>
        public delegate void DestinationPathChangedHandler(IFTSettings sender);
        /// <summary>
        /// Handler type for SettingsChanged. It carries no arguments, so handlers read the new
        /// values themselves.
        /// </summary>
        public delegate void SettingsChangedType();

        private string GetSettingsFilePath()
        {
            // An empty result flows on to the callers. Read("") finds no file and returns empty
            // settings, while Write("") asks for the path again and logs the failure when it is
            // still empty.
            try
            {
                // Settings live under the roaming application data folder, per product; the folder
                // is created if missing.
                var sharedPath = Path.Combine(Path.Combine(Path.Combine(
                        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex"),
                    productShortname), "Settings");

                // DirectoryInfo.Create also builds any missing parent folders, so the whole chain
                // appears on first use.
                var currentInfo = new DirectoryInfo(sharedPath);
                if (!currentInfo.Exists)
                {
                    currentInfo.Create();
                }
                return Path.Combine(currentInfo.FullName, SettingsFileName);
            }
            catch (Exception)
            {
                // An empty string signals that the folder could not be built or created.
                return "";
            }
        }

        /// <summary>
        /// Returns true at most once per set flag: a missing value is written as 1 and, if that
        /// write works, reset to 0 below; a stored 1 is also reset to 0.
        /// </summary>
        private bool NeedsForceReplacement()
        {
            object registryValue = 0;

            bool replaceRequired = false;

            if (!RegistryHelper.ReadRegistryValue(1, "Software\\braveBex\\SafePSTBackup", "EmbeddedConfigUsed",
                        ref registryValue))
            {
                registryValue = 1;
                replaceRequired = RegistryHelper.WriteRegistryValue(1, "Software\\braveBex\\SafePSTBackup", "EmbeddedConfigUsed",
                    ref registryValue);
            }
            else
            {
                replaceRequired = (int)registryValue == 1;
            }


            if (replaceRequired)
            {
                object regValue = 0;
                RegistryHelper.WriteRegistryValue(1, "Software\\braveBex\\SafePSTBackup", "EmbeddedConfigUsed",
                    ref regValue);
            }

            return replaceRequired;
        }
    }
}
