/*
 * Wraps one named backup profile inside a shared settings document and resolves each option
 * through layers: the per-profile value, then the document-wide Settings value, then a value from
 * DefaultsManager. Many getters first return the DefaultsManager value when ProductLicensing
 * reports the Free activation status, and most return it for a default instance once a profile
 * override is found. Setters do nothing on a default instance; otherwise they store null when the
 * new value equals the one exposed by the lazily built Default object, so the profile inherits
 * again. Save writes the whole shared Settings object, every profile included, as XML and then
 * raises SettingsChanged. A few options, such as the backup password, live only on the shared
 * Settings and have no profile layer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Serialization;
using JaldaRel.Helpers;
using JaldaRel.Log;

namespace JaldaRel.Settings
{
  using SafePSTMonitor.Common.SpbClient.Data;
  using Profile = SafePSTMonitor.Common.SpbClient.Data.Profile;
  using Settings = SafePSTMonitor.Common.SpbClient.Data.Settings;
  using Enums = SafePSTMonitor.Common.SpbClient.Data.Enums;

  #region Classes

  #region FTProfile

  /// <summary>
  /// Layers one Profile over the shared Settings object. An instance created with isDefaultValue
  /// true acts as a view: its setters drop every assignment, and its getters report DefaultsManager
  /// values in place of profile overrides.
  /// </summary>
  public class FTProfile : SettingsGroup, IEquatable<FTProfile>, IFTSettings
  {
    /// <summary>
    /// File name joined to the per-user settings folder by GetSettingsFilePath; it is used only
    /// when Save receives no explicit path.
    /// </summary>
    private const string SettingsFileName = "Settings.config";

    /// <summary>
    /// The profile entry this wrapper edits. The constructor makes it an element of
    /// Settings.Profiles, so every change made through the properties below is included when Write
    /// serializes Settings.
    /// </summary>
    public Profile Profile { get; set; }

    /// <summary>
    /// Cache for Default; it stays null until the first read.
    /// </summary>
    private FTSettings defaultInstance;
    /// <summary>
    /// Every setter compares its incoming value against the matching property of this object to
    /// decide whether to store an override or null.
    /// </summary>
    public FTSettings Default
    {
      // The ?? assignment builds the instance with the product short name and a true flag on first
      // read only; later reads reuse the same object.
      get { return defaultInstance ?? (defaultInstance = new FTSettings(this.productShortname, true)); }
    }

    /// <summary>
    /// Used both to build Default and as a folder segment of the settings file path. Field
    /// initializers run before the constructor body, so the value is in place before Default or
    /// Save can be reached.
    /// </summary>
    private readonly string productShortname = "SafePSTBackup";

    /// <summary>
    /// Looks up the profile whose name equals the argument with ==, which is ordinal and
    /// case-sensitive, so an existing "Daily" is not reused for "daily" and a second entry is
    /// created. When no profile matches, a new empty Profile is appended to Settings.Profiles. The
    /// Name assignment runs last, so a newly created profile receives its name through the Name
    /// setter's validation.
    /// </summary>
    public FTProfile(Settings settings, bool isDefaultValue, string name)
      : base(settings, isDefaultValue)
    {
      if (this.Settings.Profiles != null)
      {
        this.Profile = this.Settings.Profiles.FirstOrDefault(x => x.Name == name);
        if (this.Profile == null)
        {
          this.Profile = new Profile();
          // Appending makes the new profile part of the document that Write later serializes.
          this.Settings.Profiles.Add(this.Profile);
        }
      }
      else
      {
        // A null list is replaced first so the Add below and later lookups have a list to work on.
        this.Settings.Profiles = new List<Profile>();
        this.Profile = new Profile();
        this.Settings.Profiles.Add(this.Profile);
      }

      this.Name = name;
    }

    /// <summary>
    /// Raised by Save after the write attempt, including on default instances, which skip the write
    /// itself.
    /// </summary>
    public event FTSettings.SettingsChangedType SettingsChanged;
    /// <summary>
    /// Raised by the DestinationPath setter with this profile as the argument on every accepted
    /// assignment, including one that resets the override to null.
    /// </summary>
    public event FTSettings.DestinationPathChangedHandler DestinationPathChanged;

    /// <summary>
    /// Compares the resolved names ignoring case; two profiles with empty stored names both resolve
    /// to the placeholder and therefore compare equal.
    /// </summary>
    public bool Equals(FTProfile other)
    {
      return this.Name.Equals(other.Name, StringComparison.InvariantCultureIgnoreCase);
    }

   /// <summary>
   /// Reports whether the profile sets nothing outside the listed names, by reading every public
   /// Profile property through reflection. An unlisted property with a non-null value returns
   /// false, except FileNameFilters, which may hold an empty list. For example, a profile with only
   /// Name and DestinationPath set returns true, one with MigrationAccount set returns false, and
   /// one whose FileNameFilters is an empty list still returns true.
   /// </summary>
   internal bool FreeParametersOnly()
   {
      // Properties the profile may hold values for without making the method return false; any
      // name missing here counts as a restriction as soon as its value is non-null.
      var freeParams = new List<string>()
                         {
                           "DetailLogPath",
                           "Type",
                           "Name",
                           "Disabled",
                           "DestinationPath",
                           "CreateDestinationPath",
                           "SyncInterval",
                           "PSTToBackup",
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
                           "MergeDestinationFiles",
                           "OverrideCorruptPST",
                           "DeleteDeletedItems",
                           "DeleteDeletedFolders",
                           "DeleteDeletedPSTFiles",
                           "SyncPrivateItems",
                           "SyncCustomForms",
                           "SyncInLastMonths",
                           "SyncInLastMonthsCalendar",
                           "SyncInLastMonthsJournal",
                           "SyncInLastMonthsMails",
                           "SyncInLastMonthsTasks",
                           "FolderToBackup",
                           "FolderClassToBackup",
                           "RetryFailedBackup",
                           "RetryInterval",
                           "FailuresLimit",
                           "AdminEmail",
                           "IgnoreNewFolders",
                           "CreateDestinationPath",
                           "CreatePST",
                           "DestinationFolderCheck",
                           "DestinationFolderCheckInterval",
                           "DestinationFolderRequiredSpace",
                           "TruncateLogsWhenExceed",
                           "TruncateLogsTo"
                         };

      // Only Profile's own public properties are scanned; values on the shared Settings are not
      // examined.
      foreach (PropertyInfo prop in typeof(Profile).GetProperties())
      {
        if (!freeParams.Contains(prop.Name))
        {
          // A property of a non-nullable value type boxes to a non-null object here, so it counts
          // as set unless its name is in the list.
          object value = prop.GetGetMethod().Invoke(this.Profile, null);
          if (value != null)
          {
            // The || short-circuits so the cast to List<string> runs only for FileNameFilters; an
            // empty filter list is tolerated, while a non-empty one or any other unlisted value
            // ends the scan with false.
            if (!(prop.Name == "FileNameFilters") || ((List<string>) value).Count != 0)
            {
              return false;
            }
          }
        }
      }

      return true;
    }

    /// <summary>
    /// Returns true when neither this profile nor the shared Settings holds a non-null value for
    /// propName, which is when the getters fall through to DefaultsManager. Throws
    /// ArgumentOutOfRangeException when Profile has no such property, or when the profile value is
    /// null and Settings has no such property. A non-null profile value returns false before
    /// Settings is looked at, so a name that exists only on Profile throws only while the profile
    /// value is null.
    /// </summary>
    public bool IsDefault(string propName)
    {
      PropertyInfo prop = typeof(Profile).GetProperty(propName);
      if (prop != null)
      {
        if (prop.GetGetMethod().Invoke(this.Profile, null) != null)
        {
          return false;
        }

        prop = typeof(Settings).GetProperty(propName);
        if (prop != null)
        {
          if (prop.GetGetMethod().Invoke(this.Settings, null) != null)
          {
            return false;
          }
        }
        else
        {
          throw new ArgumentOutOfRangeException("propName");
        }
      }
      else
      {
        throw new ArgumentOutOfRangeException("propName");
      }

      return true;
    }

    /// <summary>
    /// True only when every filter resolves to its unfiltered state: private items and custom forms
    /// synced, each month limit at zero or below, and no skipped folders. It reads the resolving
    /// getters, so under the Free status the DefaultsManager values decide the result.
    /// </summary>
    public bool AllFiltersOff()
    {
      if (!this.SyncPrivateItems)
        return false;

      if (this.SyncInLastMonths > 0)
        return false;

      if (this.SyncInLastMonthsCalendar > 0)
        return false;

      if (this.SyncInLastMonthsJournal > 0)
        return false;

      if (this.SyncInLastMonthsMails > 0)
        return false;

      if (this.SyncInLastMonthsTasks > 0)
        return false;

      if (!this.SyncCustomForms)
        return false;

      if (this.SkipFolders.Count > 0)
        return false;

      return true;
    }

    /// <summary>
    /// The same test limited to the options that are not per item type: private items, the overall
    /// month limit and custom forms. The per-type month limits and SkipFolders do not affect the
    /// result.
    /// </summary>
    public bool GlobalFiltersOff()
    {
      if (!this.SyncPrivateItems)
        return false;

      if (this.SyncInLastMonths > 0)
        return false;

      if (!this.SyncCustomForms)
        return false;

      return true;
    }

    /// <summary>
    /// Writes unless this is a default instance, then raises SettingsChanged in both cases. The
    /// write comes first so handlers see the updated file; an empty path selects the per-user
    /// settings file and a null settings argument selects this object's Settings.
    /// </summary>
    public void Save(string settingsFilePath = "", Settings settings = null)
    {
      if (!this.DefaultValue)
      {
        Write(settingsFilePath, settings);
      }

      if (this.SettingsChanged != null)
      {
        this.SettingsChanged();
      }
    }

    /// <summary>
    /// Serializes the whole Settings object, all profiles included, not just this profile. Any
    /// exception, such as from an invalid path or a denied write, is logged through FTLog and not
    /// rethrown, so the caller gets no signal that the file was not written.
    /// </summary>
    private void Write(string settingsFilePath = "", Settings settings = null)
    {
      // GetSettingsFilePath returns an empty string on failure; that case then fails inside the
      // try below and is logged.
      string fileFullName = String.IsNullOrEmpty(settingsFilePath) ? GetSettingsFilePath() : settingsFilePath;

      try
      {
        // With nothing to serialize, only Write is left; Save still raises SettingsChanged
        // afterwards.
        if (this.Settings == null && settings == null)
          return;

        // GetDirectoryName returns null for a root path, hence the null check before the folder is
        // created.
        string fileFolder = Path.GetDirectoryName(fileFullName);

        if (fileFolder != null && !Directory.Exists(fileFolder))
        {
          Directory.CreateDirectory(fileFolder);
        }

        // The output has no XML declaration and is indented; Entitize writes line breaks inside
        // values as character references so they read back unchanged.
        var ftWriterSettings = new XmlWriterSettings
                               {
                                 OmitXmlDeclaration = true,
                                 Indent = true,
                                 NewLineHandling = NewLineHandling.Entitize
                               };

        using (XmlWriter fileWriter = XmlWriter.Create(fileFullName, ftWriterSettings))
        {
          var serializer = new XmlSerializer(typeof (Settings));
          var ns = new XmlSerializerNamespaces();
          // Mapping the empty prefix to the empty namespace stops XmlSerializer from adding its
          // default xsi and xsd namespace declarations to the root element.
          ns.Add("", "");
          // An explicitly passed settings object takes precedence over this instance's Settings.
          serializer.Serialize(fileWriter, settings ?? this.Settings, ns);
          fileWriter.Flush();
        }
      }
      catch (Exception e)
      {
        FTLog.Error(string.Format("Error writing config file. File: {0}.", fileFullName), e);
      }
    }

    /// <summary>
    /// Builds the path ApplicationData\braveBex\&lt;product&gt;\Settings\Settings.config and creates
    /// the folder when it is missing. Returns an empty string if anything fails.
    /// </summary>
    private string GetSettingsFilePath()
    {
      try
      {
        var settingsFolderInfo = new DirectoryInfo(Path.Combine(Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex"), this.productShortname), "Settings"));

        if (!settingsFolderInfo.Exists)
          settingsFolderInfo.Create();

        return Path.Combine(settingsFolderInfo.FullName, FTProfile.SettingsFileName);
      }
      catch (Exception)
      {
        // Callers receive an empty string rather than an exception; Write then fails on that path
        // and logs the error.
        return "";
      }
    }

    /// <summary>
    /// A null or empty stored name reads as the placeholder, so the name an unnamed profile reports
    /// is never empty.
    /// </summary>
    public string Name
    {
      get
      {
        return String.IsNullOrEmpty(this.Profile.Name) ? "*** Undefined Profile ***" : this.Profile.Name;
      }
      set
      {
        // The placeholder is stored as it is; every other value passes through
        // Profile.ValidateName before it is stored.
        this.Profile.Name = "*** Undefined Profile ***".Equals(value) ? value : Profile.ValidateName(value);
      }
    }

    public bool IsProfileUndefined
    {
      // Exact, case-sensitive comparison with the placeholder, which the getter also returns for a
      // null or empty stored name.
      get { return this.Name.Equals("*** Undefined Profile ***"); }
    }

    #region Settings CRUD

    /// <summary>
    /// Stored only on the profile with no fallback to Settings or DefaultsManager, and, unlike the
    /// other setters, assigned on a default instance as well.
    /// </summary>
    public bool Disabled
    {
      get
      {
        return this.Profile.Disabled;
      }
      set
      {
        this.Profile.Disabled = value;
      }
    }

    /// <summary>
    /// Resolution order: Free status gives the DefaultsManager value; with neither the profile nor
    /// Settings holding a value, the DefaultsManager value; with only Settings holding one, that
    /// value; with a profile override, the DefaultsManager value on a default instance and the
    /// override otherwise. Most nullable options below repeat this order.
    /// </summary>
    public int DestinationFolderRequiredSpace
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("DestinationFolderRequiredSpace");
        }


        // Returning here when both layers are empty is what lets the check below read
        // Settings.DestinationFolderRequiredSpace.Value without an exception.
        if (!this.Profile.DestinationFolderRequiredSpace.HasValue)
        {
          if (!this.Settings.DestinationFolderRequiredSpace.HasValue)
          {
            return (int)DefaultsManager.GetValue("DestinationFolderRequiredSpace");
          }
        }

        if (!this.Profile.DestinationFolderRequiredSpace.HasValue)
          return this.Settings.DestinationFolderRequiredSpace.Value;

        // A default instance reports the DefaultsManager value only after a profile override is
        // found; without an override it still reports the value from Settings.
        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("DestinationFolderRequiredSpace");

        return this.Profile.DestinationFolderRequiredSpace.Value;
      }
      set
      {
        // Assignments on a default instance are dropped silently, with no exception.
        if (this.DefaultValue)
          return;

        // Null is stored instead of a value equal to Default's, so the profile inherits again.
        // With Default reporting 10 and Settings holding 20, assigning 10 clears the override and
        // the getter then returns 20 from Settings; assigning 15 stores 15.
        this.Profile.DestinationFolderRequiredSpace = this.Default.DestinationFolderRequiredSpace.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Same order as DestinationFolderRequiredSpace but without the Free status check, so a Free
    /// activation still honours stored values.
    /// </summary>
    public bool CreateDestinationPath
    {
      get
      {
        if (!this.Profile.CreateDestinationPath.HasValue)
        {
          if (!this.Settings.CreateDestinationPath.HasValue)
          {
            return (bool)DefaultsManager.GetValue("CreateDestinationPath");
          }
        }

        if (!this.Profile.CreateDestinationPath.HasValue)
          return this.Settings.CreateDestinationPath.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("CreateDestinationPath");

        return this.Profile.CreateDestinationPath.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.CreateDestinationPath = this.Default.CreateDestinationPath.Equals(value) ? (bool?)null : value;
      }
    }
    /// <summary>
    /// After the Free check and the both-empty check it tries the profile, then Settings, then
    /// DefaultsManager; there is no default-instance branch, so a default instance reports a stored
    /// profile value as it is.
    /// </summary>
    public bool OnlineStoreValidation
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool)DefaultsManager.GetValue("OnlineStoreValidation");
        }

        if (!this.Profile.OnlineStoreValidation.HasValue)
        {
          if (!this.Settings.OnlineStoreValidation.HasValue)
          {
            return (bool)DefaultsManager.GetValue("OnlineStoreValidation");
          }
        }

        if (this.Profile.OnlineStoreValidation.HasValue) return this.Profile.OnlineStoreValidation.Value;

        if (this.Settings.OnlineStoreValidation.HasValue) return this.Settings.OnlineStoreValidation.Value;

        return (bool)DefaultsManager.GetValue("OnlineStoreValidation");
      }
      set
      {
        if (this.DefaultValue)
          return;

        // With Default reporting true, assigning true stores null and the value is again taken
        // from Settings or DefaultsManager; assigning false stores false.
        this.Profile.OnlineStoreValidation = this.Default.OnlineStoreValidation.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Resolved like OnlineStoreValidation: Free check, then profile, Settings and DefaultsManager,
    /// with no separate handling for a default instance.
    /// </summary>
    public bool MigrateConnectedPSTOnly
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool)DefaultsManager.GetValue("MigrateConnectedPSTOnly");
        }

        if (!this.Profile.MigrateConnectedPSTOnly.HasValue)
        {
          if (!this.Settings.MigrateConnectedPSTOnly.HasValue)
          {
            return (bool)DefaultsManager.GetValue("MigrateConnectedPSTOnly");
          }
        }

        if (this.Profile.MigrateConnectedPSTOnly.HasValue) return this.Profile.MigrateConnectedPSTOnly.Value;

        if (this.Settings.MigrateConnectedPSTOnly.HasValue) return this.Settings.MigrateConnectedPSTOnly.Value;

        return (bool)DefaultsManager.GetValue("MigrateConnectedPSTOnly");
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.MigrateConnectedPSTOnly = this.Default.MigrateConnectedPSTOnly.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Profile first, then Settings, then DefaultsManager, with neither a Free check nor a
    /// default-instance branch.
    /// </summary>
    public bool IgnoreNewFolders
    {
      get
      {
        if (!this.Profile.IgnoreNewFolders.HasValue)
        {
          if (!this.Settings.IgnoreNewFolders.HasValue)
          {
            return (bool)DefaultsManager.GetValue("IgnoreNewFolders");
          }
        }

        if (this.Profile.IgnoreNewFolders.HasValue) return this.Profile.IgnoreNewFolders.Value;

        if (this.Settings.IgnoreNewFolders.HasValue) return this.Settings.IgnoreNewFolders.Value;

        return (bool)DefaultsManager.GetValue("IgnoreNewFolders");
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.IgnoreNewFolders = this.Default.IgnoreNewFolders.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Resolved like OnlineStoreValidation, with the Free check first and no default-instance
    /// branch.
    /// </summary>
    public bool CloseValidatedPST
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool) DefaultsManager.GetValue("CloseValidatedPST");
        }


        if (!this.Profile.CloseValidatedPST.HasValue)
        {
          if (!this.Settings.CloseValidatedPST.HasValue)
          {
            return (bool)DefaultsManager.GetValue("CloseValidatedPST");
          }
        }

        if (this.Profile.CloseValidatedPST.HasValue) return this.Profile.CloseValidatedPST.Value;

        if (this.Settings.CloseValidatedPST.HasValue) return this.Settings.CloseValidatedPST.Value;

        return (bool)DefaultsManager.GetValue("CloseValidatedPST");
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.CloseValidatedPST = this.Default.CloseValidatedPST.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Null and empty strings count as unset, so an empty profile value inherits the Settings
    /// value. There is no Free check and no default-instance branch.
    /// </summary>
    public string MigrationAccount
    {
      get
      {
        if (String.IsNullOrEmpty(this.Profile.MigrationAccount) && String.IsNullOrEmpty(this.Settings.MigrationAccount))
        {
          return (string)DefaultsManager.GetValue("MigrationAccount");
        }

        if (!String.IsNullOrEmpty(this.Profile.MigrationAccount))
          return this.Profile.MigrationAccount;

        if (!String.IsNullOrEmpty(this.Settings.MigrationAccount))
          return this.Settings.MigrationAccount;

        return (string)DefaultsManager.GetValue("MigrationAccount");
      }
      set
      {
        if (this.DefaultValue)
          return;

        // The comparison ignores case: with Default reporting "Admin", assigning "admin" stores
        // null and the profile inherits again.
        this.Profile.MigrationAccount = this.Default.MigrationAccount.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
      }
    }

    /// <summary>
    /// Same order as DestinationFolderRequiredSpace, with the Free check first and the
    /// default-instance branch after a profile override is found.
    /// </summary>
    public int RetryInterval
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("RetryInterval");
        }


        if (!this.Profile.RetryInterval.HasValue)
        {
          if (!this.Settings.RetryInterval.HasValue)
          {
            return (int)DefaultsManager.GetValue("RetryInterval");
          }
        }

        if (!this.Profile.RetryInterval.HasValue)
          return this.Settings.RetryInterval.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("RetryInterval");

        return this.Profile.RetryInterval.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.RetryInterval = this.Default.RetryInterval.Equals(value) ? (int?)null : value;
      }

    }

    /// <summary>
    /// Resolved like RetryInterval; the Free status returns the DefaultsManager value before any
    /// stored value is read.
    /// </summary>
    public int RetryFailedBackup
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("RetryFailedBackup");
        }



        if (!this.Profile.RetryFailedBackup.HasValue)
        {
          if (!this.Settings.RetryFailedBackup.HasValue)
          {
            return (int)DefaultsManager.GetValue("RetryFailedBackup");
          }
        }

        if (!this.Profile.RetryFailedBackup.HasValue)
          return this.Settings.RetryFailedBackup.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("RetryFailedBackup");

        return this.Profile.RetryFailedBackup.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.RetryFailedBackup = this.Default.RetryFailedBackup.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// After the Free and both-empty checks it tries the profile, then Settings, then
    /// DefaultsManager; no default-instance branch exists here.
    /// </summary>
    public int DriveFreeSpaceLimit
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("DriveFreeSpaceLimit");
        }
        


        if (!this.Profile.DriveFreeSpaceLimit.HasValue)
        {
          if (!this.Settings.DriveFreeSpaceLimit.HasValue)
          {
            return (int)DefaultsManager.GetValue("DriveFreeSpaceLimit");
          }
        }

        if (this.Profile.DriveFreeSpaceLimit.HasValue)
          return this.Profile.DriveFreeSpaceLimit.Value;

        if (this.Settings.DriveFreeSpaceLimit != null)
          return this.Settings.DriveFreeSpaceLimit.Value;

        return (int)DefaultsManager.GetValue("DriveFreeSpaceLimit");
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.DriveFreeSpaceLimit = this.Default.DriveFreeSpaceLimit.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Stored paths pass through FTSettings.ParsePath before being returned, while a
    /// DefaultsManager value is returned as it is. There is no Free check.
    /// </summary>
    public string DestinationPath
    {
      get
      {
        if (String.IsNullOrEmpty(this.Profile.DestinationPath) && String.IsNullOrEmpty(this.Settings.DestinationPath))
        {
          return (string)DefaultsManager.GetValue("DestinationPath");
        }

        if (String.IsNullOrEmpty(this.Profile.DestinationPath))
          return FTSettings.ParsePath(this.Settings.DestinationPath);

        if (this.DefaultValue)
          return (string)DefaultsManager.GetValue("DestinationPath");

        return FTSettings.ParsePath(this.Profile.DestinationPath);
      }
      set
      {
        if (this.DefaultValue)
          return;

        // The comparison with Default's path ignores case, so "D:\Backup" against "d:\backup"
        // stores null; DestinationPathChanged still fires afterwards.
        this.Profile.DestinationPath = this.Default.DestinationPath.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;

        if (this.DestinationPathChanged != null)
        {
          this.DestinationPathChanged(this);
        }
      }
    }

    /// <summary>
    /// No Free check; a default instance with a profile override reports the DefaultsManager value.
    /// </summary>
    public Enums.BackupType BackupType
    {
      get
      {
        if (!this.Profile.BackupType.HasValue)
        {
          if (!this.Settings.BackupType.HasValue)
          {
            return (Enums.BackupType)DefaultsManager.GetValue("BackupType");
          }
        }

        if (!this.Profile.BackupType.HasValue)
          return this.Settings.BackupType.Value;

        if (this.DefaultValue)
          return (Enums.BackupType)DefaultsManager.GetValue("BackupType");

        return this.Profile.BackupType.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.BackupType = this.Default.BackupType.Equals(value) ? (Enums.BackupType?)null : value;
      }
    }

    /// <summary>
    /// Schedule reads can change stored objects: under Free status AttemptBackupWhenMissed is
    /// forced to the default value, and a profile schedule with no times receives default times.
    /// </summary>
    public Scheduling Scheduling
    {
      get
      {
        // With no schedule stored anywhere, a new Scheduling is built from DefaultsManager's, with
        // each time entry copied into a new time object, so edits to the returned times do not
        // reach DefaultsManager's object.
        if (this.Profile.Scheduling == null && this.Settings.Scheduling == null)
        {
          var tmp = (Scheduling) DefaultsManager.GetValue("Scheduling");

          return new Scheduling
                  {
                    Days = tmp.Days,
                    Every = tmp.Every,
                    MonthDay = tmp.MonthDay,
                    Times = new List<time>(tmp.Times.Select(x => new time{ Selected = x.Selected, Time = x.Time})),
                    Type = tmp.Type,
                    AttemptBackupWhenMissed = tmp.AttemptBackupWhenMissed
                  };
        }

        if (this.Profile.Scheduling == null)
        {
          // Under Free status the shared Settings schedule is changed in place so
          // AttemptBackupWhenMissed matches the default; the change stays on that object and is
          // written by the next Save.
          if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
          {
            this.Settings.Scheduling.AttemptBackupWhenMissed = ((Scheduling)DefaultsManager.GetValue("Scheduling")).AttemptBackupWhenMissed;
          }

          return this.Settings.Scheduling;
         }

        // A default instance receives DefaultsManager's object itself, not a copy as in the branch
        // above.
        if (this.DefaultValue)
          return (Scheduling)DefaultsManager.GetValue("Scheduling");

        // A profile schedule with a null or empty Times list is filled through SetDefaultTimes,
        // which changes the stored profile schedule itself.
        if (this.Profile.Scheduling.Times == null || this.Profile.Scheduling.Times.Count == 0)
        {
          this.Profile.Scheduling.SetDefaultTimes();
        }

        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          this.Profile.Scheduling.AttemptBackupWhenMissed = ((Scheduling)DefaultsManager.GetValue("Scheduling")).AttemptBackupWhenMissed;
        }

        return this.Profile.Scheduling;
      }
      set
      {
        if (this.DefaultValue)
          return;

        // Null is stored when Scheduling.Equals reports the value equal to Default's schedule;
        // otherwise the object itself is stored, so later edits to it change the profile.
        this.Profile.Scheduling = this.Default.Scheduling.Equals(value) ? (Scheduling)null : value;
      }
    }

    /// <summary>
    /// Under Free status a fresh copy of the DefaultsManager history schedule is returned, so no
    /// stored history schedule is used or changed.
    /// </summary>
    public Scheduling HistoryScheduling
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          var tmp = (Scheduling)DefaultsManager.GetValue("HistoryScheduling");
          return new Scheduling
          {
            Days = tmp.Days,
            Every = tmp.Every,
            MonthDay = tmp.MonthDay,
            Times = new List<time>(tmp.Times.Select(x => new time { Selected = x.Selected, Time = x.Time })),
            Type = tmp.Type,
            AttemptBackupWhenMissed = tmp.AttemptBackupWhenMissed
          };
        }

        if (this.Profile.HistoryScheduling == null && this.Settings.HistoryScheduling == null)
        {
          var tmp = (Scheduling)DefaultsManager.GetValue("HistoryScheduling");

          return new Scheduling
          {
            Days = tmp.Days,
            Every = tmp.Every,
            MonthDay = tmp.MonthDay,
            Times = new List<time>(tmp.Times.Select(x => new time { Selected = x.Selected, Time = x.Time })),
            Type = tmp.Type,
            AttemptBackupWhenMissed = tmp.AttemptBackupWhenMissed
          };
        }

        // The shared schedule is returned as it is, without the empty-times repair applied to a
        // profile schedule below.
        if (this.Profile.HistoryScheduling == null)
          return this.Settings.HistoryScheduling;

        if (this.DefaultValue)
          return (Scheduling)DefaultsManager.GetValue("HistoryScheduling");

        if (this.Profile.HistoryScheduling.Times == null || this.Profile.HistoryScheduling.Times.Count == 0)
        {
          this.Profile.HistoryScheduling.SetDefaultTimes();
        }

        return this.Profile.HistoryScheduling;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.HistoryScheduling = this.Default.HistoryScheduling.Equals(value) ? (Scheduling)null : value;
      }
    }

    /// <summary>
    /// Typed as object: reads give either the DefaultsManager value or a PST list, and a profile
    /// whose container is null or whose list is empty inherits the Settings list. The stored list
    /// itself is returned, so changes to it apply without the setter.
    /// </summary>
    public object PSTToBackup
    {
      get
      {
        if (this.Profile.PSTToBackup == null || this.Profile.PSTToBackup.PSTs.Count == 0)
        {
          if (this.Settings.PSTToBackup == null || this.Settings.PSTToBackup.PSTs.Count == 0)
          {
            return DefaultsManager.GetValue("PSTToBackup");
          }
        }

        // Settings holds a non-empty list here, because the block above returned otherwise.
        if (this.Profile.PSTToBackup == null || this.Profile.PSTToBackup.PSTs.Count == 0)
          return this.Settings.PSTToBackup.PSTs;

        if (this.DefaultValue)
          return DefaultsManager.GetValue("PSTToBackup");
        
        return this.Profile.PSTToBackup.PSTs;
      }
      // A List<string> replaces the profile's list, a string clears it whatever its text, and any
      // other type leaves the list as it is. There is no comparison with Default, so an override
      // is stored even when it matches.
      set
      {
        if (this.DefaultValue)
          return;

        if (this.Profile.PSTToBackup == null)
        {
          // The container is created before the type checks so the list assignment and Clear below
          // have an object to work on.
          this.Profile.PSTToBackup = new PSTToBackup();
        }

        if (value is List<string>)
        {
          this.Profile.PSTToBackup.PSTs = (List<string>)value;
        }
        else if (value is string)
        {
          this.Profile.PSTToBackup.PSTs.Clear();
        }
      }
    }

    /// <summary>
    /// Works like PSTToBackup with a Free check first; a count of zero or less counts as empty.
    /// </summary>
    public object FolderClassToBackup
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return DefaultsManager.GetValue("FolderClassToBackup");
        }

        if (this.Profile.FolderClassToBackup == null || this.Profile.FolderClassToBackup.FolderClassesToBackup.Count <= 0)
        {
          if (this.Settings.FolderClassToBackup == null || this.Settings.FolderClassToBackup.FolderClassesToBackup.Count <= 0)
          {
            return DefaultsManager.GetValue("FolderClassToBackup");
          }
        }

        if (this.Profile.FolderClassToBackup == null || this.Profile.FolderClassToBackup.FolderClassesToBackup.Count <= 0)
          return this.Settings.FolderClassToBackup.FolderClassesToBackup;

        if (this.DefaultValue)
          return DefaultsManager.GetValue("FolderClassToBackup");

        return this.Profile.FolderClassToBackup.FolderClassesToBackup;
      }
      // Same handling as the PSTToBackup setter: a list replaces, a string clears, other types are
      // ignored, and no comparison with Default is made.
      set
      {
        if (this.DefaultValue)
          return;

        if (this.Profile.FolderClassToBackup == null)
        {
          this.Profile.FolderClassToBackup = new FolderClassToBackup();
        }

        if (value is List<string>)
        {
          this.Profile.FolderClassToBackup.FolderClassesToBackup = (List<string>)value;
        }
        else if (value is string)
        {
          Profile.FolderClassToBackup.FolderClassesToBackup.Clear();
        }
      }
    }

    /// <summary>
    /// Works like FolderClassToBackup: Free check, then the profile list if non-empty, then the
    /// Settings list, then DefaultsManager.
    /// </summary>
    public object FolderToBackup
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return DefaultsManager.GetValue("FolderToBackup");
        }

        if (this.Profile.FolderToBackup == null || this.Profile.FolderToBackup.FoldersToBackup.Count <= 0)
        {
          if (this.Settings.FolderToBackup == null || this.Settings.FolderToBackup.FoldersToBackup.Count <= 0)
          {
            return DefaultsManager.GetValue("FolderToBackup");
          }
        }

        if (this.Profile.FolderToBackup == null || this.Profile.FolderToBackup.FoldersToBackup.Count <= 0)
          return this.Settings.FolderToBackup.FoldersToBackup;

        if (this.DefaultValue)
          return DefaultsManager.GetValue("FolderToBackup");

        return this.Profile.FolderToBackup.FoldersToBackup;
      }
      // Same handling as the other list setters, creating the FolderToBackup container when the
      // profile has none.
      set
      {
        if (this.DefaultValue)
          return;

        if (this.Profile.FolderToBackup == null)
        {
          this.Profile.FolderToBackup = new FolderToBackup();
        }

        if (value is List<string>)
        {
          this.Profile.FolderToBackup.FoldersToBackup = (List<string>)value;
        }
        else if (value is string)
        {
          this.Profile.FolderToBackup.FoldersToBackup.Clear();
        }
      }
    }

    /// <summary>
    /// Read and written only on the shared Settings, so each profile in the document sees the same
    /// value; there is no profile layer.
    /// </summary>
    public SourcePathIgnoreFolder SourcePathIgnoreFolder
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (SourcePathIgnoreFolder)DefaultsManager.GetValue("SourcePathIgnoreFolder");
        }

        return this.Settings.SourcePathIgnoreFolder == null ? (SourcePathIgnoreFolder)DefaultsManager.GetValue("SourcePathIgnoreFolder") : this.Settings.SourcePathIgnoreFolder;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Settings.SourcePathIgnoreFolder = this.Default.SourcePathIgnoreFolder.Equals(value) ? null : value;
      }
    }

    /// <summary>
    /// Standard order without a Free check; a default instance with a profile override reports the
    /// DefaultsManager value.
    /// </summary>
    public bool OverrideCorruptPST
    {
      get
      {
        if (!this.Profile.OverrideCorruptPST.HasValue)
        {
          if (!this.Settings.OverrideCorruptPST.HasValue)
          {
            return (bool)DefaultsManager.GetValue("OverrideCorruptPST");
          }
        }

        if (!this.Profile.OverrideCorruptPST.HasValue)
          return this.Settings.OverrideCorruptPST.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("OverrideCorruptPST");

        return this.Profile.OverrideCorruptPST.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.OverrideCorruptPST = this.Default.OverrideCorruptPST.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public bool SkipNonLocalPSTs
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool)DefaultsManager.GetValue("SkipNonLocalPSTs");
        }

        if (!this.Profile.SkipNonLocalPSTs.HasValue)
        {
          if (!this.Settings.SkipNonLocalPSTs.HasValue)
          {
            return (bool)DefaultsManager.GetValue("SkipNonLocalPSTs");
          }
        }

        if (!this.Profile.SkipNonLocalPSTs.HasValue)
          return this.Settings.SkipNonLocalPSTs.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("SkipNonLocalPSTs");

        return this.Profile.SkipNonLocalPSTs.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.SkipNonLocalPSTs = this.Default.SkipNonLocalPSTs.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// An empty profile list inherits the Settings list, and an empty Settings list falls back to
    /// DefaultsManager; the stored list itself is returned.
    /// </summary>
    public List<string> FileNameFilters
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (List<string>)DefaultsManager.GetValue("FileNameFilters");
        }

        if (this.Profile.FileNameFilters == null || this.Profile.FileNameFilters.Count == 0)
        {
          if (this.Settings.FileNameFilters == null || this.Settings.FileNameFilters.Count == 0)
          {
            return (List<string>)DefaultsManager.GetValue("FileNameFilters");
          }
        }

        if (this.Profile.FileNameFilters == null || this.Profile.FileNameFilters.Count == 0)
          return this.Settings.FileNameFilters;

        if (this.DefaultValue)
          return (List<string>)DefaultsManager.GetValue("FileNameFilters");

        return this.Profile.FileNameFilters;
      }
      set
      {
        if (this.DefaultValue)
          return;

        // Order-insensitive match against Default's filters: the same count and every element
        // contained. With Default holding "*.pst", assigning a list with only "*.pst" stores null,
        // while a list with "*.pst" and "*.ost" is stored as it is.
        if (this.Default.FileNameFilters.Count == value.Count && value.All(x => this.Default.FileNameFilters.Contains(x)))
        {
          this.Profile.FileNameFilters = null;
        }
        else
        {
          this.Profile.FileNameFilters = value;
        }
      }
    }

    /// <summary>
    /// Standard order without a Free check.
    /// </summary>
    public bool UseShadowCopy
    {
      get
      {
        if (!this.Profile.UseShadowCopy.HasValue)
        {
          if (!this.Settings.UseShadowCopy.HasValue)
          {
            return (bool)DefaultsManager.GetValue("UseShadowCopy");
          }
        }

        if (!this.Profile.UseShadowCopy.HasValue)
          return this.Settings.UseShadowCopy.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("UseShadowCopy");

        return this.Profile.UseShadowCopy.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.UseShadowCopy = this.Default.UseShadowCopy.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Standard order without a Free check.
    /// </summary>
    public bool MergeDestinationFiles
    {
      get
      {
        if (!this.Profile.MergeDestinationFiles.HasValue)
        {
          if (!this.Settings.MergeDestinationFiles.HasValue)
          {
            return (bool)DefaultsManager.GetValue("MergeDestinationFiles");
          }
        }

        if (!this.Profile.MergeDestinationFiles.HasValue)
          return this.Settings.MergeDestinationFiles.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("MergeDestinationFiles");

        return this.Profile.MergeDestinationFiles.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.MergeDestinationFiles = this.Default.MergeDestinationFiles.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public bool HideDestinationPath
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool)DefaultsManager.GetValue("HideDestinationPath");
        }

        if (!this.Profile.HideDestinationPath.HasValue)
        {
          if (!this.Settings.HideDestinationPath.HasValue)
          {
            return (bool)DefaultsManager.GetValue("HideDestinationPath");
          }
        }

        if (!this.Profile.HideDestinationPath.HasValue)
          return this.Settings.HideDestinationPath.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("HideDestinationPath");

        return this.Profile.HideDestinationPath.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.HideDestinationPath = this.Default.HideDestinationPath.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public bool EnableHistoryBackup
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool)DefaultsManager.GetValue("EnableHistoryBackup");
        }

        if (!this.Profile.EnableHistoryBackup.HasValue)
        {
          if (!this.Settings.EnableHistoryBackup.HasValue)
          {
            return (bool)DefaultsManager.GetValue("EnableHistoryBackup");
          }
        }

        if (!this.Profile.EnableHistoryBackup.HasValue)
          return this.Settings.EnableHistoryBackup.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("EnableHistoryBackup");

        return this.Profile.EnableHistoryBackup.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.EnableHistoryBackup = this.Default.EnableHistoryBackup.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Whether the profile's SkipFolders container exists decides the layer, not whether its
    /// Folders list has entries, so an empty list in an existing container overrides Settings.
    /// AllFiltersOff treats any entry here as an active filter.
    /// </summary>
    public List<string> SkipFolders
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (List<string>)DefaultsManager.GetValue("SkipFolders");
        }

        if (this.Profile.SkipFolders == null && this.Settings.SkipFolders == null)
          return (List<string>)DefaultsManager.GetValue("SkipFolders");

        if (this.Profile.SkipFolders == null)
          return this.Settings.SkipFolders.Folders;

        if (this.DefaultValue)
          return (List<string>)DefaultsManager.GetValue("SkipFolders");

        return this.Profile.SkipFolders.Folders;
      }
      set
      {
        if (this.DefaultValue)
          return;

        // Matches Default the same way as FileNameFilters; a match removes the whole container so
        // the profile inherits again.
        if (this.Default.SkipFolders.Count == value.Count && value.All(x => this.Default.SkipFolders.Contains(x)))
        {
          this.Profile.SkipFolders = null;
          return;
        }

        if (this.Profile.SkipFolders == null)
        {
          // The container is created only when an override is actually stored.
          this.Profile.SkipFolders = new SkipFolders();
        }
        
        this.Profile.SkipFolders.Folders = value;
      }
    }

    /// <summary>
    /// Read by AllFiltersOff and GlobalFiltersOff, where false means filtering is active.
    /// </summary>
    public bool SyncPrivateItems
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool)DefaultsManager.GetValue("SyncPrivateItems");
        }

        if (!this.Profile.SyncPrivateItems.HasValue)
        {
          if (!this.Settings.SyncPrivateItems.HasValue)
          {
            return (bool)DefaultsManager.GetValue("SyncPrivateItems");
          }
        }

        if (!this.Profile.SyncPrivateItems.HasValue)
          return this.Settings.SyncPrivateItems.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("SyncPrivateItems");

        return this.Profile.SyncPrivateItems.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.SyncPrivateItems = this.Default.SyncPrivateItems.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Read by AllFiltersOff and GlobalFiltersOff, where false means filtering is active.
    /// </summary>
    public bool SyncCustomForms
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool)DefaultsManager.GetValue("SyncCustomForms");
        }

        if (!this.Profile.SyncCustomForms.HasValue)
        {
          if (!this.Settings.SyncCustomForms.HasValue)
          {
            return (bool)DefaultsManager.GetValue("SyncCustomForms");
          }
        }

        if (!this.Profile.SyncCustomForms.HasValue)
          return this.Settings.SyncCustomForms.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("SyncCustomForms");

        return this.Profile.SyncCustomForms.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.SyncCustomForms = this.Default.SyncCustomForms.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public bool CreatePST
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool)DefaultsManager.GetValue("CreatePST");
        }

        if (!this.Profile.CreatePST.HasValue)
        {
          if (!this.Settings.CreatePST.HasValue)
          {
            return (bool)DefaultsManager.GetValue("CreatePST");
          }
        }

        if (!this.Profile.CreatePST.HasValue)
          return this.Settings.CreatePST.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("CreatePST");

        return this.Profile.CreatePST.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.CreatePST = this.Default.CreatePST.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public bool CreateNewPSTOnFileCopy
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool)DefaultsManager.GetValue("CreateNewPSTOnFileCopy");
        }

        if (!this.Profile.CreateNewPSTOnFileCopy.HasValue)
        {
          if (!this.Settings.CreateNewPSTOnFileCopy.HasValue)
          {
            return (bool)DefaultsManager.GetValue("CreateNewPSTOnFileCopy");
          }
        }

        if (!this.Profile.CreateNewPSTOnFileCopy.HasValue)
          return this.Settings.CreateNewPSTOnFileCopy.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("CreateNewPSTOnFileCopy");

        return this.Profile.CreateNewPSTOnFileCopy.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.CreateNewPSTOnFileCopy = this.Default.CreateNewPSTOnFileCopy.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public int DestinationFolderCheckInterval
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("DestinationFolderCheckInterval");
        }

        if (!this.Profile.DestinationFolderCheckInterval.HasValue)
        {
          if (!this.Settings.DestinationFolderCheckInterval.HasValue)
          {
            return (int)DefaultsManager.GetValue("DestinationFolderCheckInterval");
          }
        }

        if (!this.Profile.DestinationFolderCheckInterval.HasValue)
          return this.Settings.DestinationFolderCheckInterval.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("DestinationFolderCheckInterval");

        return this.Profile.DestinationFolderCheckInterval.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.DestinationFolderCheckInterval = this.Default.DestinationFolderCheckInterval.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public int DestinationFolderCheck
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("DestinationFolderCheck");
        }

        if (!this.Profile.DestinationFolderCheck.HasValue)
        {
          if (!this.Settings.DestinationFolderCheck.HasValue)
          {
            return (int)DefaultsManager.GetValue("DestinationFolderCheck");
          }
        }

        if (!this.Profile.DestinationFolderCheck.HasValue)
          return this.Settings.DestinationFolderCheck.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("DestinationFolderCheck");

        return this.Profile.DestinationFolderCheck.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.DestinationFolderCheck = this.Default.DestinationFolderCheck.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// A positive value counts as an active filter in both AllFiltersOff and GlobalFiltersOff; zero
    /// and negative values do not.
    /// </summary>
    public int SyncInLastMonths
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("SyncInLastMonths");
        }

        if (!this.Profile.SyncInLastMonths.HasValue)
        {
          if (!this.Settings.SyncInLastMonths.HasValue)
          {
            return (int)DefaultsManager.GetValue("SyncInLastMonths");
          }
        }

        if (!this.Profile.SyncInLastMonths.HasValue)
          return this.Settings.SyncInLastMonths.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("SyncInLastMonths");

        return this.Profile.SyncInLastMonths.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.SyncInLastMonths = this.Default.SyncInLastMonths.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Among the filter checks only AllFiltersOff reads this value, treating anything above zero as
    /// active; the same holds for the journal, mail and task limits below.
    /// </summary>
    public int SyncInLastMonthsCalendar
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("SyncInLastMonthsCalendar");
        }

        if (!this.Profile.SyncInLastMonthsCalendar.HasValue)
        {
          if (!this.Settings.SyncInLastMonthsCalendar.HasValue)
          {
            return (int)DefaultsManager.GetValue("SyncInLastMonthsCalendar");
          }
        }

        if (!this.Profile.SyncInLastMonthsCalendar.HasValue)
          return this.Settings.SyncInLastMonthsCalendar.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("SyncInLastMonthsCalendar");

        return this.Profile.SyncInLastMonthsCalendar.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.SyncInLastMonthsCalendar = this.Default.SyncInLastMonthsCalendar.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public int SyncInLastMonthsJournal
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("SyncInLastMonthsJournal");
        }

        if (!this.Profile.SyncInLastMonthsJournal.HasValue)
        {
          if (!this.Settings.SyncInLastMonthsJournal.HasValue)
          {
            return (int)DefaultsManager.GetValue("SyncInLastMonthsJournal");
          }
        }

        if (!this.Profile.SyncInLastMonthsJournal.HasValue)
          return this.Settings.SyncInLastMonthsJournal.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("SyncInLastMonthsJournal");

        return this.Profile.SyncInLastMonthsJournal.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.SyncInLastMonthsJournal = this.Default.SyncInLastMonthsJournal.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public int SyncInLastMonthsMails
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("SyncInLastMonthsMails");
        }

        if (!this.Profile.SyncInLastMonthsMails.HasValue)
        {
          if (!this.Settings.SyncInLastMonthsMails.HasValue)
          {
            return (int)DefaultsManager.GetValue("SyncInLastMonthsMails");
          }
        }

        if (!this.Profile.SyncInLastMonthsMails.HasValue)
          return this.Settings.SyncInLastMonthsMails.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("SyncInLastMonthsMails");

        return this.Profile.SyncInLastMonthsMails.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.SyncInLastMonthsMails = this.Default.SyncInLastMonthsMails.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public int SyncInLastMonthsTasks
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("SyncInLastMonthsTasks");
        }

        if (!this.Profile.SyncInLastMonthsTasks.HasValue)
        {
          if (!this.Settings.SyncInLastMonthsTasks.HasValue)
          {
            return (int)DefaultsManager.GetValue("SyncInLastMonthsTasks");
          }
        }

        if (!this.Profile.SyncInLastMonthsTasks.HasValue)
          return this.Settings.SyncInLastMonthsTasks.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("SyncInLastMonthsTasks");

        return this.Profile.SyncInLastMonthsTasks.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.SyncInLastMonthsTasks = this.Default.SyncInLastMonthsTasks.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Resolved like DestinationPath, with ParsePath applied to stored values, but with a Free
    /// check first; the setter raises no event.
    /// </summary>
    public string SourcePath
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (string)DefaultsManager.GetValue("SourcePath");
        }

        if (String.IsNullOrEmpty(this.Profile.SourcePath) && String.IsNullOrEmpty(this.Settings.SourcePath))
        {
          return (string)DefaultsManager.GetValue("SourcePath");
        }

        if (String.IsNullOrEmpty(this.Profile.SourcePath))
          return FTSettings.ParsePath(this.Settings.SourcePath);

        if (this.DefaultValue)
          return (string)DefaultsManager.GetValue("SourcePath");

        return FTSettings.ParsePath(this.Profile.SourcePath);
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.SourcePath = this.Default.SourcePath.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public Enums.PasswordMode PasswordMode
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (Enums.PasswordMode)DefaultsManager.GetValue("PasswordMode");
        }

        if (!this.Profile.PasswordMode.HasValue)
        {
          if (!this.Settings.PasswordMode.HasValue)
          {
            return (Enums.PasswordMode)DefaultsManager.GetValue("PasswordMode");
          }
        }

        if (!this.Profile.PasswordMode.HasValue)
          return this.Settings.PasswordMode.Value;

        if (this.DefaultValue)
          return (Enums.PasswordMode)DefaultsManager.GetValue("PasswordMode");

        return this.Profile.PasswordMode.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.PasswordMode = this.Default.PasswordMode.Equals(value) ? (Enums.PasswordMode?)null : value;
      }
    }

    /// <summary>
    /// Standard order without a Free check.
    /// </summary>
    public bool DeleteDeletedItems
    {
      get
      {
        if (!this.Profile.DeleteDeletedItems.HasValue)
        {
          if (!this.Settings.DeleteDeletedItems.HasValue)
          {
            return (bool)DefaultsManager.GetValue("DeleteDeletedItems");
          }
        }

        if (!this.Profile.DeleteDeletedItems.HasValue)
          return this.Settings.DeleteDeletedItems.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("DeleteDeletedItems");

        return this.Profile.DeleteDeletedItems.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.DeleteDeletedItems = this.Default.DeleteDeletedItems.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Standard order without a Free check.
    /// </summary>
    public bool DeleteDeletedFolders
    {
      get
      {
        if (!this.Profile.DeleteDeletedFolders.HasValue)
        {
          if (!this.Settings.DeleteDeletedFolders.HasValue)
          {
            return (bool)DefaultsManager.GetValue("DeleteDeletedFolders");
          }
        }

        if (!this.Profile.DeleteDeletedFolders.HasValue)
          return this.Settings.DeleteDeletedFolders.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("DeleteDeletedFolders");

        return this.Profile.DeleteDeletedFolders.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.DeleteDeletedFolders = this.Default.DeleteDeletedFolders.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Standard order without a Free check.
    /// </summary>
    public bool DeleteDeletedPSTFiles
    {
      get
      {
        if (!this.Profile.DeleteDeletedPSTFiles.HasValue)
        {
          if (!this.Settings.DeleteDeletedPSTFiles.HasValue)
          {
            return (bool)DefaultsManager.GetValue("DeleteDeletedPSTFiles");
          }
        }

        if (!this.Profile.DeleteDeletedPSTFiles.HasValue)
          return this.Settings.DeleteDeletedPSTFiles.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("DeleteDeletedPSTFiles");

        return this.Profile.DeleteDeletedPSTFiles.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.DeleteDeletedPSTFiles = this.Default.DeleteDeletedPSTFiles.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Null and empty count as unset; unlike the path options, stored values are returned without
    /// ParsePath.
    /// </summary>
    public string AdminEmail
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (string)DefaultsManager.GetValue("AdminEmail");
        }

        if (String.IsNullOrEmpty(this.Profile.AdminEmail) && String.IsNullOrEmpty(this.Settings.AdminEmail))
        {
          return (string)DefaultsManager.GetValue("AdminEmail");
        }

        if (String.IsNullOrEmpty(this.Profile.AdminEmail))
          return this.Settings.AdminEmail;

        if (this.DefaultValue)
          return (string)DefaultsManager.GetValue("AdminEmail");

        return this.Profile.AdminEmail;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.AdminEmail = this.Default.AdminEmail.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public int FailuresLimit
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("FailuresLimit");
        }

        if (!this.Profile.FailuresLimit.HasValue)
        {
          if (!this.Settings.FailuresLimit.HasValue)
          {
            return (int)DefaultsManager.GetValue("FailuresLimit");
          }
        }

        if (!this.Profile.FailuresLimit.HasValue)
          return this.Settings.FailuresLimit.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("FailuresLimit");

        return this.Profile.FailuresLimit.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.FailuresLimit = this.Default.FailuresLimit.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Stored paths pass through ParsePath as in DestinationPath; the Free status and the all-empty
    /// case return the DefaultsManager value unparsed.
    /// </summary>
    public string ServerLogPath
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (string)DefaultsManager.GetValue("ServerLogPath");
        }

        if (String.IsNullOrEmpty(this.Profile.ServerLogPath) && String.IsNullOrEmpty(this.Settings.ServerLogPath))
        {
          return (string)DefaultsManager.GetValue("ServerLogPath");
        }

        if (String.IsNullOrEmpty(this.Profile.ServerLogPath))
          return FTSettings.ParsePath(this.Settings.ServerLogPath);

        if (this.DefaultValue)
          return (string)DefaultsManager.GetValue("ServerLogPath");

        return FTSettings.ParsePath(this.Profile.ServerLogPath);
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.ServerLogPath = this.Default.ServerLogPath.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
      }
    }


    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public int TruncateLogsWhenExceed
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("TruncateLogsWhenExceed");
        }

        if (!this.Profile.TruncateLogsWhenExceed.HasValue)
        {
          if (!this.Settings.TruncateLogsWhenExceed.HasValue)
          {
            return (int)DefaultsManager.GetValue("TruncateLogsWhenExceed");
          }
        }

        if (!this.Profile.TruncateLogsWhenExceed.HasValue)
          return this.Settings.TruncateLogsWhenExceed.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("TruncateLogsWhenExceed");

        return this.Profile.TruncateLogsWhenExceed.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.TruncateLogsWhenExceed = this.Default.TruncateLogsWhenExceed.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Standard order with the Free check first.
    /// </summary>
    public int TruncateLogsTo
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (int)DefaultsManager.GetValue("TruncateLogsTo");
        }

        if (!this.Profile.TruncateLogsTo.HasValue)
        {
          if (!this.Settings.TruncateLogsTo.HasValue)
          {
            return (int)DefaultsManager.GetValue("TruncateLogsTo");
          }
        }

        if (!this.Profile.TruncateLogsTo.HasValue)
          return this.Settings.TruncateLogsTo.Value;

        if (this.DefaultValue)
          return (int)DefaultsManager.GetValue("TruncateLogsTo");

        return this.Profile.TruncateLogsTo.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.TruncateLogsTo = this.Default.TruncateLogsTo.Equals(value) ? (int?)null : value;
      }
    }

    /// <summary>
    /// Each read builds a new FTConnection over Default's settings and the profile's Connections
    /// list for the Lan type, passing the DefaultValue flag along.
    /// </summary>
    public FTConnection ConnectionLan
    {
      get { return new FTConnection(this.Default.GetSettings, this.Profile.Connections, this.DefaultValue, Enums.ConnectionType.Lan); }
      // The first Lan connection found is removed before value.Connection is appended, so
      // reassigning replaces the entry rather than adding a second; the list is created when it is
      // null.
      set
      {
        if (this.DefaultValue)
          return;

        if (this.Profile.Connections == null)
        {
          this.Profile.Connections = new List<Connection>();
        }

        Connection connectionToRemove = this.Profile.Connections.FirstOrDefault(c => c.Type == Enums.ConnectionType.Lan);
        if (connectionToRemove != null)
        {
          this.Profile.Connections.Remove(connectionToRemove);
        }

        this.Profile.Connections.Add(value.Connection);
      }
    }
    /// <summary>
    /// Same read and replace-by-type handling as ConnectionLan, for the Wan type.
    /// </summary>
    public FTConnection ConnectionWan
    {
      get { return new FTConnection(this.Default.GetSettings, this.Profile.Connections, this.DefaultValue, Enums.ConnectionType.Wan); }
      set
      {
        if (this.DefaultValue)
          return;

        if (this.Profile.Connections == null)
        {
          this.Profile.Connections = new List<Connection>();
        }

        Connection connectionToRemove = this.Profile.Connections.FirstOrDefault(c => c.Type == Enums.ConnectionType.Wan);
        if (connectionToRemove != null)
        {
          this.Profile.Connections.Remove(connectionToRemove);
        }

        this.Profile.Connections.Add(value.Connection);
      }
    }
    /// <summary>
    /// Same read and replace-by-type handling as ConnectionLan, for the IPRange type.
    /// </summary>
    public FTConnection ConnectionIPRange
    {
      get { return new FTConnection(this.Default.GetSettings, this.Profile.Connections, this.DefaultValue, Enums.ConnectionType.IPRange); }
      set
      {
        if (this.DefaultValue)
          return;

        if (this.Profile.Connections == null)
        {
          this.Profile.Connections = new List<Connection>();
        }

        Connection connectionToRemove = this.Profile.Connections.FirstOrDefault(c => c.Type == Enums.ConnectionType.IPRange);
        if (connectionToRemove != null)
        {
          this.Profile.Connections.Remove(connectionToRemove);
        }

        this.Profile.Connections.Add(value.Connection);
      }
    }
    /// <summary>
    /// Same read and replace-by-type handling as ConnectionLan, for the Other type.
    /// </summary>
    public FTConnection ConnectionOther
    {
      get { return new FTConnection(this.Default.GetSettings, this.Profile.Connections, this.DefaultValue, Enums.ConnectionType.Other); }
      set
      {
        if (this.DefaultValue)
          return;

        if (this.Profile.Connections == null)
        {
          this.Profile.Connections = new List<Connection>();
        }

        Connection connectionToRemove = this.Profile.Connections.FirstOrDefault(c => c.Type == Enums.ConnectionType.Other);
        if (connectionToRemove != null)
        {
          this.Profile.Connections.Remove(connectionToRemove);
        }

        this.Profile.Connections.Add(value.Connection);
      }
    }

    /// <summary>
    /// The Free and all-empty cases return a new EnabledValue copied from DefaultsManager's, so
    /// changing the result does not alter that object; a default instance with an override receives
    /// DefaultsManager's object itself.
    /// </summary>
    public EnabledValue LimitBackupSpace
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          var tmp = (EnabledValue)DefaultsManager.GetValue("LimitBackupSpace");
          return new EnabledValue { Enabled = tmp.Enabled, Value = tmp.Value };
        }

        if (this.Profile.LimitBackupSpace == null && this.Settings.LimitBackupSpace == null)
        {
          var tmp = (EnabledValue)DefaultsManager.GetValue("LimitBackupSpace");
          return new EnabledValue { Enabled = tmp.Enabled, Value = tmp.Value };
        }

        if (this.Profile.LimitBackupSpace == null)
          return this.Settings.LimitBackupSpace;

        if (this.DefaultValue)
          return (EnabledValue)DefaultsManager.GetValue("LimitBackupSpace");

        return this.Profile.LimitBackupSpace;
      }
      set
      {
        if (this.DefaultValue)
          return;

        // Null is stored when EnabledValue.Equals reports the value equal to Default's; otherwise
        // the object itself is stored.
        this.Profile.LimitBackupSpace = this.Default.LimitBackupSpace.Equals(value) ? null : value;
      }
    }

    /// <summary>
    /// Resolved and stored like LimitBackupSpace.
    /// </summary>
    public EnabledValue LimitBackupCount
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          var tmp = (EnabledValue)DefaultsManager.GetValue("LimitBackupCount");
          return new EnabledValue { Enabled = tmp.Enabled, Value = tmp.Value };
        }

        if (this.Profile.LimitBackupCount == null && this.Settings.LimitBackupCount == null)
        {
          var tmp = (EnabledValue)DefaultsManager.GetValue("LimitBackupCount");
          return new EnabledValue { Enabled = tmp.Enabled, Value = tmp.Value };
        }

        if (this.Profile.LimitBackupCount == null)
          return this.Settings.LimitBackupCount;

        if (this.DefaultValue)
          return (EnabledValue)DefaultsManager.GetValue("LimitBackupCount");

        return this.Profile.LimitBackupCount;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.LimitBackupCount = this.Default.LimitBackupCount.Equals(value) ? null : value;
      }
    }
    
    /// <summary>
    /// The nested check looks at Settings before the profile, but both must be empty to reach
    /// DefaultsManager, so the result matches the other options; there is no Free check.
    /// </summary>
    public bool UseMigrationMode
    {
      get
      {
        if (!this.Settings.UseMigrationMode.HasValue)
        {
          if (!this.Profile.UseMigrationMode.HasValue)
          {
            return (bool)DefaultsManager.GetValue("UseMigrationMode");
          }
        }

        if (!this.Profile.UseMigrationMode.HasValue)
          return this.Settings.UseMigrationMode.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("UseMigrationMode");

        return this.Profile.UseMigrationMode.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.UseMigrationMode = this.Default.UseMigrationMode.Equals(value) ? (bool?)null : value;
      }
    }
    /// <summary>
    /// Free check first, then the same Settings-before-profile empty check as UseMigrationMode,
    /// then the standard order.
    /// </summary>
    public bool CreateFolderForEveryFile
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (bool)DefaultsManager.GetValue("CreateFolderForEveryFile");
        }

        if (!this.Settings.CreateFolderForEveryFile.HasValue)
        {
          if (!this.Profile.CreateFolderForEveryFile.HasValue)
          {
            return (bool)DefaultsManager.GetValue("CreateFolderForEveryFile");
          }
        }

        if (!this.Profile.CreateFolderForEveryFile.HasValue)
          return this.Settings.CreateFolderForEveryFile.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("CreateFolderForEveryFile");

        return this.Profile.CreateFolderForEveryFile.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.CreateFolderForEveryFile = this.Default.CreateFolderForEveryFile.Equals(value) ? (bool?)null : value;
      }
    }

    /// <summary>
    /// Null and empty count as unset; no Free check, and the stored value is returned without
    /// ParsePath.
    /// </summary>
    public string MigrationProfile
    {
      get
      {
        if (String.IsNullOrEmpty(this.Settings.MigrationProfile) && String.IsNullOrEmpty(this.Profile.MigrationProfile))
        {
          return (string)DefaultsManager.GetValue("MigrationProfile");
        }

        if (String.IsNullOrEmpty(this.Profile.MigrationProfile))
          return this.Settings.MigrationProfile;

        if (this.DefaultValue)
          return (string)DefaultsManager.GetValue("MigrationProfile");

        return this.Profile.MigrationProfile;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.MigrationProfile = this.Default.MigrationProfile.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
      }
    }

    /// <summary>
    /// Resolved like MigrationProfile; the setter compares with Default's value ignoring case.
    /// </summary>
    public string DestinationFile
    {
      get
      {
        if (String.IsNullOrEmpty(this.Settings.DestinationFile) && String.IsNullOrEmpty(this.Profile.DestinationFile))
        {
          return (string)DefaultsManager.GetValue("DestinationFile");
        }

        if (String.IsNullOrEmpty(this.Profile.DestinationFile))
          return this.Settings.DestinationFile;

        if (this.DefaultValue)
          return (string)DefaultsManager.GetValue("DestinationFile");

        return this.Profile.DestinationFile;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.DestinationFile = this.Default.DestinationFile.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
      }
    }
    /// <summary>
    /// Same Settings-before-profile empty check as UseMigrationMode, with no Free check.
    /// </summary>
    public bool ScanAllDrives
    {
      get
      {
        if (!this.Settings.ScanAllDrives.HasValue)
        {
          if (!this.Profile.ScanAllDrives.HasValue)
          {
            return (bool)DefaultsManager.GetValue("ScanAllDrives");
          }
        }

        if (!this.Profile.ScanAllDrives.HasValue)
          return this.Settings.ScanAllDrives.Value;

        if (this.DefaultValue)
          return (bool)DefaultsManager.GetValue("ScanAllDrives");

        return this.Profile.ScanAllDrives.Value;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.ScanAllDrives = this.Default.ScanAllDrives.Equals(value) ? (bool?)null : value;
      }
    }
    /// <summary>
    /// Resolved like MigrationProfile; the setter compares with Default's value ignoring case.
    /// </summary>
    public string MigrateToFolder
    {
      get
      {
        if (String.IsNullOrEmpty(this.Settings.MigrateToFolder) && String.IsNullOrEmpty(this.Profile.MigrateToFolder))
        {
          return (string)DefaultsManager.GetValue("MigrateToFolder");
        }

        if (String.IsNullOrEmpty(this.Profile.MigrateToFolder))
          return this.Settings.MigrateToFolder;

        if (this.DefaultValue)
          return (string)DefaultsManager.GetValue("MigrateToFolder");

        return this.Profile.MigrateToFolder;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.MigrateToFolder = this.Default.MigrateToFolder.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
      }
    }
    /// <summary>
    /// Kept only on the shared Settings, so each profile shares one value; the Free status or an
    /// empty stored value gives the DefaultsManager value.
    /// </summary>
    public string EncryptedBackupPassword
    {
      get
      {
        if (String.IsNullOrEmpty(this.Settings.EncryptedBackupPassword) || ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (string)DefaultsManager.GetValue("EncryptedBackupPassword");
        }

        if (this.DefaultValue)
          return (string)DefaultsManager.GetValue("EncryptedBackupPassword");

        return this.Settings.EncryptedBackupPassword;
      }
      set
      {
        if (this.DefaultValue)
          return;

        // The comparison ignores case, so a value that differs from Default's only in letter case
        // is treated as equal and cleared to null.
        this.Settings.EncryptedBackupPassword = this.Default.EncryptedBackupPassword.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
      }
    }

    /// <summary>
    /// Null and empty count as unset; Free check first, then profile, Settings and DefaultsManager.
    /// </summary>
    public string BackupFileExtension
    {
      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return (string)DefaultsManager.GetValue("BackupFileExtension");
        }

        if (String.IsNullOrEmpty(this.Profile.BackupFileExtension) && String.IsNullOrEmpty(this.Settings.BackupFileExtension))
        {
          return (string)DefaultsManager.GetValue("BackupFileExtension");
        }

        if (String.IsNullOrEmpty(this.Profile.BackupFileExtension))
          return this.Settings.BackupFileExtension;

        if (this.DefaultValue)
          return (string)DefaultsManager.GetValue("BackupFileExtension");

        return this.Profile.BackupFileExtension;
      }
      set
      {
        if (this.DefaultValue)
          return;

        this.Profile.BackupFileExtension = this.Default.BackupFileExtension.Equals(value, StringComparison.InvariantCultureIgnoreCase) ? null : value;
      }
    }
    /// <summary>
    /// Another list kept only on the shared Settings; Any() on PSTs treats an empty list as unset.
    /// The setter follows PSTToBackup: a list replaces, a string clears, other types are ignored.
    /// </summary>
    public object BackupPasswordIgnore
    {

      get
      {
        if (ProductLicensing.ActivationStatus() == Activationstatus.Free)
        {
          return DefaultsManager.GetValue("BackupPasswordIgnore");
        }

        if (this.Settings.BackupPasswordIgnore == null || !this.Settings.BackupPasswordIgnore.PSTs.Any())
        {
          return DefaultsManager.GetValue("BackupPasswordIgnore");
        }

        if (this.DefaultValue)
          return DefaultsManager.GetValue("BackupPasswordIgnore");

        return this.Settings.BackupPasswordIgnore.PSTs;
      }
      set
      {
        if (this.DefaultValue)
          return;

        if (this.Settings.BackupPasswordIgnore == null)
        {
          this.Settings.BackupPasswordIgnore = new IgnoredPSTForPassword();
        }

        if (value is List<string>)
        {
          this.Settings.BackupPasswordIgnore.PSTs = (List<string>)value;
        }
        else if (value is string)
        {
          this.Settings.BackupPasswordIgnore.PSTs.Clear();
        }
      }
    }

    /// <summary>
    /// Passes the shared Settings object's web client settings through directly, with no profile
    /// layer, Free check or DefaultsManager fallback.
    /// </summary>
    public WebClientSettings WebClientSettings
    {
      get { return this.Settings.WebClientSettings; }
      set { }
    }
    #endregion
  }

  #endregion

  #endregion
}
