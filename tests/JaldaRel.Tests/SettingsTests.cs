/*
 * Drives FTSettings, FTProfile and their helpers through a settings file under ApplicationData
 * that belongs to one test. The tests cover creating and saving that file, converting the older
 * layout, merging network and other config files, profile values falling back to global values and
 * then to defaults, connection settings, and the values withheld without a licence. A GUID in the
 * product name gives each test class instance its own Settings.config. DefaultsManager and FTLog
 * are static, so the constructor and Dispose reset them around every test. WriteSettings lets a
 * test hand-write the XML that a new FTSettings then reads.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using JaldaRel.Log;
using JaldaRel.Settings;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>Settings (005): the file, network configs, profiles, connections and licence gating.</summary>
    public class SettingsTests : IDisposable
    {
        /// <summary>
        /// The fresh GUID keeps this instance's settings folder apart from those of every other
        /// test and run.
        /// </summary>
        private readonly string product = "Test" + Guid.NewGuid().ToString("N");

        public SettingsTests()
        {
            TestPaths.NewFolder();
            // Initialize(false) restores the static defaults; the connection test shows that true
            // switches to another set.
            DefaultsManager.Initialize(false);
        }

        public void Dispose()
        {
            DefaultsManager.Initialize(false);
            FTLog.FlushAndDispose();
            Trace.Listeners.Clear();
        }

        private string SettingsFile
        {
            // Points to where FTSettings(product) keeps its file, which is shown by the file
            // appearing here after Save.
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex", product, "Settings", "Settings.config"); }
        }

        private void WriteSettings(string xml)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile));
            File.WriteAllText(SettingsFile, xml);
        }

        [Fact]
        public void TheFileIsMadeSavedAndReadBack()
        {
            var settings = new FTSettings(product);
            Assert.Empty(settings.Profiles);
            // Building FTSettings does not write the file; only Save does.
            Assert.False(File.Exists(SettingsFile));
            settings.DestinationPath = "/backup";
            // Creating an FTProfile with a new name adds it to the settings, and that is how it
            // reaches the saved file.
            var profile = new FTProfile(settings.GetSettings, false, "Main");
            profile.CreatePST = false;
            profile.SourcePath = "/mail";
            settings.Save();
            Assert.True(File.Exists(SettingsFile));

            var again = new FTSettings(product);
            Assert.Equal("/backup", again.DestinationPath);
            var main = again.GetSettings.Profiles.Single();
            Assert.Equal("Main", main.Name);
            Assert.False(main.CreatePST);
            Assert.Equal("/mail", main.SourcePath);
        }

        [Fact]
        public void OldFilesAreConvertedAndBrokenOnesLogged()
        {
            // The older layout wraps Settings in MainSettings and has no Profiles. On load, the
            // values are moved into one profile named after the destination path with / replaced
            // by _, so /backup/A&B becomes _backup_A&B.
            WriteSettings("<MainSettings><Settings><DestinationPath>/backup/A&B</DestinationPath><CreatePST>False</CreatePST>" +
                          "<PSTToBackup><Pst>/mail/a.pst</Pst></PSTToBackup><HideGUI>True</HideGUI></Settings></MainSettings>");
            var settings = new FTSettings(product);
            var doc = settings.GetSettings;
            Assert.Equal(true, doc.HideGUI);
            var profile = doc.Profiles.Single();
            Assert.Equal("_backup_A&B", profile.Name);
            Assert.Equal("/backup/A&B", profile.DestinationPath);
            Assert.Equal(false, profile.CreatePST);
            Assert.Equal(new[] { "/mail/a.pst" }, profile.PSTToBackup.PSTs);
            // DestinationPath moves into that profile, which leaves the global value null, while
            // HideGUI stays global.
            Assert.Null(doc.DestinationPath);

            var logs = TestPaths.NewFolder();
            FTLog.Configure(logs, "settings", 0, 0);
            // Malformed XML gives a placeholder profile and a logged error instead of an
            // exception.
            WriteSettings("<Settings><broken");
            settings = new FTSettings(product);
            Assert.Equal("*** Undefined Profile ***", settings.GetSettings.Profiles.Single().Name);
            FTLog.FlushAndDispose();
            Assert.Contains("The settings file could not be read", File.ReadAllText(Directory.GetFiles(logs).Single()));
            Assert.False(FTSettings.ValidSettingsFile(SettingsFile));
        }

        [Fact]
        public void ANetworkConfigIsMergedOverTheLocalOneAndCached()
        {
            var share = TestPaths.NewFolder();
            var remote = Path.Combine(share, "Team.config");
            // The local file points ConfigPath at a network config. The network values override
            // the local ones, its profile list included, while values only the local file has,
            // such as ServiceHost, are kept.
            File.WriteAllText(remote, "<Settings><HideGUI>true</HideGUI><Profiles><Profile><Name>Team</Name><DestinationPath>/net/backup</DestinationPath></Profile></Profiles></Settings>");
            WriteSettings("<Settings><ConfigPath>" + remote + "</ConfigPath><ServiceHost>host</ServiceHost><Profiles><Profile><Name>Mine</Name></Profile></Profiles></Settings>");

            var settings = new FTSettings(product);
            Assert.True(settings.HideGUI);
            Assert.Equal("host", settings.GetSettings.ServiceHost);
            Assert.Equal("/net/backup", settings.GetSettings.Profiles.Single().DestinationPath);
            // Reading the network file leaves a copy named <config>_cached.config beside the local
            // settings file.
            var cached = Path.Combine(Path.GetDirectoryName(SettingsFile), "Team_cached.config");
            Assert.True(FTSettings.ValidSettingsFile(cached));
            settings.Save();
            // Save writes only the local part: the network profile's path stays out of the file
            // and the local profile Mine stays in.
            Assert.DoesNotContain("/net/backup", File.ReadAllText(SettingsFile));
            Assert.Contains("<Name>Mine</Name>", File.ReadAllText(SettingsFile));

            File.Delete(remote);
            // With the network file deleted, the cached copy still supplies HideGUI.
            Assert.True(new FTSettings(product).HideGUI);

            settings.MergeCurrentWith(cached);
            // Merging the cached copy still keeps the network values out of the saved file.
            Assert.Contains("<Name>Mine</Name>", File.ReadAllText(SettingsFile));
            Assert.DoesNotContain("/net/backup", File.ReadAllText(SettingsFile));
        }

        [Fact]
        public void MergingDeletingAndCheckingTheConfig()
        {
            var other = Path.Combine(TestPaths.NewFolder(), "Other.config");
            File.WriteAllText(other, "<Settings><HideGUI>true</HideGUI><Profiles><Profile><Name>Shared</Name><SourcePath>/in</SourcePath></Profile>" +
                                     "<Profile><Name>Extra</Name></Profile></Profiles></Settings>");
            var settings = new FTSettings(product);
            // The profile is added in lower case, and the merge still matches it to Shared, taking
            // that profile's name and SourcePath.
            new FTProfile(settings.GetSettings, false, "shared").DestinationPath = "/old";
            // Before the merge HideGUI is at its default and FreeParametersOnly holds; both change
            // after the merge.
            Assert.True(settings.IsDefault("HideGUI"));
            Assert.True(settings.FreeParametersOnly());

            settings.MergeCurrentWith(other);
            Assert.True(settings.HideGUI);
            Assert.False(settings.IsDefault("HideGUI"));
            Assert.Equal(new[] { "Shared", "Extra" }, settings.GetSettings.Profiles.Select(p => p.Name));
            Assert.Equal("/in", settings.GetSettings.Profiles[0].SourcePath);
            // A fresh FTSettings reads the merged HideGUI, so MergeCurrentWith also saves the
            // file.
            Assert.Equal(true, new FTSettings(product).GetSettings.HideGUI);
            Assert.False(settings.FreeParametersOnly());
            // An unknown setting name throws instead of returning false.
            Assert.Throws<ArgumentOutOfRangeException>(() => settings.IsDefault("NoSuchSetting"));

            // DeleteConfig leaves a valid file behind in which HideGUI is unset (null) again.
            settings.DeleteConfig();
            Assert.True(File.Exists(SettingsFile));
            Assert.True(FTSettings.ValidSettingsFile(SettingsFile));
            Assert.Null(new FTSettings(product).GetSettings.HideGUI);
        }

        [Fact]
        public void ProfilesTakeTheirOwnValueThenTheGlobalOneThenTheDefault()
        {
            WriteSettings("<Settings><CreatePST>false</CreatePST><FailuresLimit>7</FailuresLimit><OverrideCorruptPST>true</OverrideCorruptPST><Profiles>" +
                          "<Profile><Name>Work</Name><CreatePST>true</CreatePST></Profile>" +
                          "<Profile><Name>Work</Name></Profile><Profile><Name>Home:1</Name></Profile></Profiles></Settings>");
            var settings = new FTSettings(product);
            // Names are repaired on load: the duplicate Work becomes Work1, and the colon in
            // Home:1 becomes an underscore.
            Assert.Equal(new[] { "Work", "Work1", "Home_1" }, settings.GetSettings.Profiles.Select(p => p.Name));

            var work = new FTProfile(settings.GetSettings, false, "Work");
            var second = new FTProfile(settings.GetSettings, false, "Work1");
            // A value set in the profile wins, as with Work's CreatePST. A value missing from the
            // profile comes from the global setting, so Work1 gets CreatePST false and
            // FailuresLimit 7. With neither, the default applies, such as FailuresLimit 3 on bare
            // Settings.
            Assert.True(work.CreatePST);
            Assert.False(second.CreatePST);
            Assert.Equal(7, second.FailuresLimit);
            Assert.True(second.OverrideCorruptPST);
            Assert.Equal(3, new FTProfile(new SafePSTMonitor.Common.SpbClient.Data.Settings(), false, "Bare").FailuresLimit);
            // Profile equality ignores the case of the name.
            Assert.True(work.Equals(new FTProfile(settings.GetSettings, false, "WORK")));

            work.CreatePST = true;
            work.FailuresLimit = 3;
            Assert.Null(work.Profile.FailuresLimit);
            second.AdminEmail = "admin@example.com";
            var added = new FTProfile(settings.GetSettings, false, "New");
            Assert.Equal(5, settings.GetSettings.Profiles.Count);
            // Removing the added profile keeps New out of the saved file. Save(file) on a profile
            // writes a valid settings file that holds its own values, such as AdminEmail.
            settings.GetSettings.Profiles.Remove(added.Profile);
            var file = Path.Combine(TestPaths.NewFolder(), "profile.config");
            second.Save(file);
            Assert.True(FTSettings.ValidSettingsFile(file));
            Assert.Contains("admin@example.com", File.ReadAllText(file));
            Assert.DoesNotContain("<Name>New</Name>", File.ReadAllText(file));
        }

        [Fact]
        public void ConnectionsFallBackToWanThenToTheDefaults()
        {
            var settings = new FTSettings(product);
            new FTProfile(settings.GetSettings, false, "Work");
            // With nothing set, each connection kind has its own default. LAN pings up to 300,
            // skips backup manually and runs no connection test; WAN never skips and does run the
            // test; Other skips automatically; IPRange skips manually.
            Assert.Equal(300, settings.ConnectionLan.PingMaxValue);
            Assert.Equal(SkipBackup.Manual, settings.ConnectionLan.SkipBackup);
            Assert.Equal(SkipBackup.Never, settings.ConnectionWan.SkipBackup);
            Assert.Equal(SkipBackup.Auto, settings.ConnectionOther.SkipBackup);
            Assert.Equal(SkipBackup.Manual, settings.ConnectionIPRange.SkipBackup);
            Assert.True(settings.ConnectionWan.RunConnectionTest);
            Assert.False(settings.ConnectionLan.RunConnectionTest);

            settings.ConnectionWan.PingMaxValue = 100;
            settings.ConnectionWan.IPRange = new List<string> { "10.0.0.0/8" };
            settings.ConnectionLan.PingMaxValue = 50;
            // Unset values cascade from WAN: Other and IPRange take WAN's PingMaxValue of 100 and
            // its IPRange list, while LAN keeps its own 50. RetryTimes, set nowhere, falls back to
            // the default 3.
            Assert.Equal(50, settings.ConnectionLan.PingMaxValue);
            Assert.Equal(100, settings.ConnectionOther.PingMaxValue);
            Assert.Equal(100, settings.ConnectionIPRange.PingMaxValue);
            Assert.Equal(new[] { "10.0.0.0/8" }, settings.ConnectionOther.IPRange);
            Assert.Equal(3, settings.ConnectionOther.RetryTimes);
            // Equals compares values, so LAN (50) differs from Other (100).
            Assert.False(settings.ConnectionLan.Equals(settings.ConnectionOther));
            settings.Save();
            var again = new FTSettings(product);
            // Both the LAN value and the inherited WAN value survive a save and reload.
            Assert.Equal(50, again.ConnectionLan.PingMaxValue);
            Assert.Equal(100, again.ConnectionOther.PingMaxValue);

            var work = again.Profiles.Single();
            // Each of a profile's connection kinds keeps its own values: RetryTimes 9 on its LAN
            // does not reach its WAN, which stays at 3.
            work.ConnectionLan.RetryTimes = 9;
            Assert.Equal(9, work.ConnectionLan.RetryTimes);
            Assert.Equal(3, work.ConnectionWan.RetryTimes);

            // Initialize(true) switches the defaults: with them LAN never skips and Other runs the
            // connection test.
            DefaultsManager.Initialize(true);
            Assert.Equal(SkipBackup.Never, new FTSettings(product).ConnectionLan.SkipBackup);
            Assert.True(new FTSettings(product).ConnectionOther.RunConnectionTest);
        }

        [Fact]
        public void WithoutALicenceTheGatedValuesAreTheDefaultsAndOneProfileShows()
        {
            WriteSettings("<Settings><SourcePath>/mail</SourcePath><CreatePST>false</CreatePST><AdminEmail>a@example.com</AdminEmail>" +
                          "<SyncInLastMonths>4</SyncInLastMonths><LimitBackupCount><Enabled>false</Enabled><Value>2</Value></LimitBackupCount>" +
                          "<Profiles><Profile><Name>One</Name></Profile><Profile><Name>Two</Name></Profile></Profiles></Settings>");
            // Without a licence the gated getters return defaults: empty paths and email,
            // CreatePST true, SyncInLastMonths 0, every filter off and LimitBackupCount 10.
            // Profiles shows only the first profile.
            var settings = new FTSettings(product);
            Assert.Equal("", settings.SourcePath);
            Assert.True(settings.CreatePST);
            Assert.Equal("", settings.AdminEmail);
            Assert.Equal(0, settings.SyncInLastMonths);
            Assert.True(settings.AllFiltersOff());
            Assert.Equal(10, settings.LimitBackupCount.Value);
            Assert.Equal("One", settings.Profiles.Single().Name);
            // GetSettings still holds both profiles and the stored values; only the gated view
            // hides them.
            Assert.Equal(2, settings.GetSettings.Profiles.Count);
            Assert.Equal("/mail", settings.GetSettings.SourcePath);
        }

        [Fact]
        public void PathsClassesIgnoredFoldersAndExtensions()
        {
            Environment.SetEnvironmentVariable("JALDARELTESTDIR", "/data/mail");
            // A variable is expanded and a trailing backslash added, while an unset variable is
            // left as written.
            Assert.Equal(@"/data/mail\", FTPathParser.ParsePath("%JALDARELTESTDIR%"));
            Assert.Equal(@"%JALDAREL_UNSET%\", FTPathParser.ParsePath("%JALDAREL_UNSET%"));
            // Folder names such as Desktop or appdata, in either case, map to their special
            // folders.
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) + @"\", FTPathParser.ParsePath("Desktop"));
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\", FTPathParser.ParsePath("appdata"));
            Assert.StartsWith(@"\\server", FTPathParser.ParsePath(@"\\server\share"));
            // Null comes back as null, a single leading backslash is dropped, a lone backslash is
            // kept, and FTSettings.ParsePath leaves a plain path without adding a backslash.
            Assert.Null(FTPathParser.ParsePath(null));
            Assert.StartsWith(@"mail\", FTPathParser.ParsePath(@"\mail\box"));
            Assert.Equal(@"\", FTPathParser.ParsePath(@"\"));
            Assert.Equal("/plain/path", FTSettings.ParsePath("/plain/path"));

            Assert.Equal(FolderClass.Calendar, SettingsConverter.ConvertToFolderClass("Calendar"));
            // An unknown class name falls back to Mail, a list is converted item by item, and "*"
            // means no classes.
            Assert.Equal(FolderClass.Mail, SettingsConverter.ConvertToFolderClass("bogus"));
            Assert.Equal(new[] { FolderClass.Task, FolderClass.Journal }, SettingsConverter.ConvertToFolderClass((object)new List<string> { "Task", "Journal" }).ToArray());
            Assert.Empty(SettingsConverter.ConvertToFolderClass((object)"*"));
            // Folder class strings (IPF.Task) and message class strings
            // (IPM.Note.Microsoft.Conversation) both map to a FolderClass.
            Assert.Equal(FolderClass.Task, SettingsConverter.MessageClassToFolderClass("IPF.Task"));
            Assert.Equal(FolderClass.ConvHistory, SettingsConverter.MessageClassToFolderClass("IPM.Note.Microsoft.Conversation"));
            Assert.Equal(FolderClass.StickyNote, SettingsConverter.MessageClassToFolderClass("StickyNote"));
            var folders = new List<string> { @"\\Mail\Inbox" };
            // A list comes back as the same instance, not a copy, and "*" gives an empty list.
            Assert.Same(folders, SettingsConverter.ConvertToFolderList(folders));
            Assert.Empty(SettingsConverter.ConvertToFolderList("*"));

            var settings = new FTSettings(product);
            settings.GetSettings.SourcePathIgnoreFolder = new SourcePathIgnoreFolder { Type = DetectionType.Manually, FolderPaths = { "/backup", "/old/" } };
            var profile = new FTProfile(settings.GetSettings, false, "Work") { DestinationPath = "/backup", SourcePath = "/mail", BackupFileExtension = "bak" };
            var ignored = SettingsHelper.GetOtherKnownIgnoredFolders(new List<string> { "/old/" }, profile);
            // With manual detection, the profile's DestinationPath, with a backslash appended, is
            // added after the /old/ already passed in. With detection Off only the passed list
            // comes back.
            Assert.Equal(new[] { "/old/", "/backup\\" }, ignored);
            settings.GetSettings.SourcePathIgnoreFolder.Type = DetectionType.Off;
            Assert.Single(SettingsHelper.GetOtherKnownIgnoredFolders(new List<string> { "/x" }, profile));

            SettingsHelper.UpdateSourcePathIgnoreFolder(settings);
            // After the update the stored default for ignored folders holds /backup only.
            Assert.Equal(new[] { "/backup" }, ((SourcePathIgnoreFolder)DefaultsManager.GetValue("SourcePathIgnoreFolder")).FolderPaths);
            SettingsHelper.ReviewExtension(settings);
            // ReviewExtension adds the missing leading dot, so bak becomes .bak.
            Assert.Equal(".bak", profile.BackupFileExtension);

            var list = new List<object>();
            list.TryAdd("text");
            // The same string is added to a List<string> but not to a List<object>.
            Assert.Empty(list);
            var strings = new List<string>();
            strings.TryAdd("text");
            Assert.Single(strings);
        }
    }
}
