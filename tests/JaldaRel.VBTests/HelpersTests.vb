Imports System.Data.SQLite
Imports System.IO
Imports System.Threading
Imports JaldaRel.Database
Imports JaldaRel.Helpers
Imports Redemption
Imports Xunit

''' <summary>
''' The VB helpers of 004: the passwords table, the default PST name and the folder helpers.
''' </summary>
Public Class HelpersTests
    ''' <summary>
    ''' Every test writes under one temporary root, made once per run with a GUID suffix so that
    ''' concurrent runs do not share files; nothing here deletes it.
    ''' </summary>
    Private Shared ReadOnly Root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "jaldarel-vbtests-" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>
    ''' The shared constructor runs before any test, so configuration read through XDG_CONFIG_HOME
    ''' resolves inside the temporary root instead of the user's own config directory.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"))
    End Sub

    ''' <summary>
    ''' Each call gives a new empty subdirectory, which keeps one test's files out of another's.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Root, Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>
    ''' Writes the INI text to a fresh profiles.ini and points REDEMPTION_PROFILES at it; sessions
    ''' created after this read their stores from that file, so call it before Logon.
    ''' </summary>
    Private Shared Sub UseProfiles(profiles As String)
        Dim file = Path.Combine(NewFolder(), "profiles.ini")
        IO.File.WriteAllText(file, profiles)
        Environment.SetEnvironmentVariable("REDEMPTION_PROFILES", file)
    End Sub

    <Fact>
    Public Sub PasswordsAreSavedReplacedAndRead()
        ' The provider is called once before the helper's connection is opened on
        ' FTDbProvider.DatabasePath, so helper and provider read the same file; this first result
        ' is ignored.
        FTDbProvider.GetPassword("/none.pst")
        FTDbHelper.SQLConnection = New SQLiteConnection("Data Source=" & FTDbProvider.DatabasePath & ";")
        FTDbHelper.SetPassword("/mail/a.pst", "first")
        Assert.Equal("first", FTDbHelper.GetPassword("/mail/a.pst"))
        ' Saving again for the same path replaces the value instead of adding a second one, and
        ' the provider's own lookup sees the replacement.
        FTDbHelper.SetPassword("/mail/a.pst", "second")
        Assert.Equal("second", FTDbHelper.GetPassword("/mail/a.pst"))
        Assert.Equal("second", FTDbProvider.GetPassword("/mail/a.pst"))
        ' An unknown path reads back as an empty string, not Nothing.
        Assert.Equal("", FTDbHelper.GetPassword("/mail/unknown.pst"))
        FTDbHelper.SQLConnection.Close()
        FTDbHelper.SQLConnection = Nothing
        ' With the connection closed and set to Nothing, GetPassword still returns "" instead of
        ' throwing.
        Assert.Equal("", FTDbHelper.GetPassword("/mail/a.pst"))
    End Sub

    <Fact>
    Public Sub TheDefaultPstNameComesFromTheFolderThenTheSessionThenTheFixedName()
        Dim folder = NewFolder()
        Dim pst = Path.Combine(folder, "My.Personal.pst")
        ' The PST file name contains a dot, so the expected base name "My.Personal" shows that
        ' only the final extension is removed.
        UseProfiles("[Outlook]" & vbLf & "pst=" & pst)
        Dim session As IRDOSession = New RDOSession()
        ' Before Logon the session gives no store name, so the fixed fallback "Outlook" is used.
        Assert.Equal("Outlook (Default).pst", FTGlobals.GetDefaultPstName(session, folder))
        DirectCast(session, RDOSession).Logon()
        ' After Logon the profile's PST name wins, with " (Default).pst" appended.
        Assert.Equal("My.Personal (Default).pst", FTGlobals.GetDefaultPstName(session, folder))
        ' An existing "(Default).pst" file in the target folder outranks the session name; the
        ' file is empty, so only its name counts.
        IO.File.WriteAllText(Path.Combine(folder, "Mine (Default).pst"), "")
        Assert.Equal("Mine (Default).pst", FTGlobals.GetDefaultPstName(session, folder))
        DirectCast(session, RDOSession).Logoff()
    End Sub

    <Fact>
    Public Sub LockedItemsFollowTheAdvancedPushSetting()
        Const Key As String = "HKEY_CURRENT_USER\Software\braveBex\Plug2Sync"
        ' Keeps the previous value so that Finally can restore it, or delete it if there was none.
        Dim before = My.Computer.Registry.GetValue(Key, "AdvancedImmediateMode", Nothing)
        Try
            My.Computer.Registry.CurrentUser.CreateSubKey("Software\braveBex\Plug2Sync").DeleteValue("AdvancedImmediateMode", False)
            ' With no value present the setting reads as off, and the next assert shows that 0 is
            ' then written back.
            Assert.False(FTOutlookProviderHelper.IsAdvancedPushEnabled())
            Assert.Equal(0, CInt(My.Computer.Registry.GetValue(Key, "AdvancedImmediateMode", Nothing)))
            FTOutlookProviderHelper.ClearLockedItems()
            FTOutlookProviderHelper.AddLockedItem("E0")
            ' While the setting is off, AddLockedItem records nothing, so the removal reports
            ' False.
            Assert.False(FTOutlookProviderHelper.RemoveLockedItem("E0"))

            My.Computer.Registry.SetValue(Key, "AdvancedImmediateMode", 1)
            Assert.True(FTOutlookProviderHelper.IsAdvancedPushEnabled())
            FTOutlookProviderHelper.AddLockedItem("E1")
            ' Adding the same entry twice keeps one copy: E1, E1, E2 give a Count of 2, and only
            ' the first removal of E1 succeeds.
            FTOutlookProviderHelper.AddLockedItem("E1")
            FTOutlookProviderHelper.AddLockedItem("E2")
            Assert.Equal(2, FTOutlookProviderHelper.LockedItems.Count)
            Assert.True(FTOutlookProviderHelper.RemoveLockedItem("E1"))
            Assert.False(FTOutlookProviderHelper.RemoveLockedItem("E1"))
            FTOutlookProviderHelper.ClearLockedItems()
            Assert.Equal(0, FTOutlookProviderHelper.LockedItems.Count)

            My.Computer.Registry.SetValue(Key, "AdvancedImmediateMode", "not a number")
            ' A value that is not a number reads as off instead of throwing.
            Assert.False(FTOutlookProviderHelper.IsAdvancedPushEnabled())
        Finally
            If before Is Nothing Then
                My.Computer.Registry.CurrentUser.OpenSubKey("Software\braveBex\Plug2Sync", True).DeleteValue("AdvancedImmediateMode", False)
            Else
                My.Computer.Registry.SetValue(Key, "AdvancedImmediateMode", before)
            End If
        End Try
    End Sub

    <Fact>
    Public Sub FolderHelpersWorkOnStandInStores()
        ' Item types map to folder classes: a task subtype gives IPF.Task, an IPF class passes
        ' through unchanged, and an unrecognised type falls back to IPF.Note.
        Assert.Equal("IPF.Task", FTOutlookProviderHelper.GetRdoFolderTypeFromItemType("IPM.Task.Custom"))
        Assert.Equal("IPF.StickyNote", FTOutlookProviderHelper.GetRdoFolderTypeFromItemType("IPF.StickyNote"))
        Assert.Equal("IPF.Note", FTOutlookProviderHelper.GetRdoFolderTypeFromItemType("IPM.Whatever"))
        ' The leading "\\" and the top store name are removed; a path that holds only the store
        ' name gives "".
        Assert.Equal("Inbox\Sub", FTOutlookProviderHelper.PathWithoutTopName("\\Mailbox\Inbox\Sub"))
        Assert.Equal("", FTOutlookProviderHelper.PathWithoutTopName("\\Mailbox"))

        Dim folder = NewFolder()
        ' The OST is listed before the PST, and Stores is indexed from 1, so Stores(1) is the OST
        ' and Stores(2) the PST.
        UseProfiles("[Work]" & vbLf & "ost=" & Path.Combine(folder, "box.ost") & vbLf & "pst=" & Path.Combine(folder, "Personal.pst"))
        Dim session As New RDOSession()
        session.Logon()
        Dim box As RDOStore = session.Stores(1)
        Dim personal As RDOStore = session.Stores(2)
        Dim inbox = personal.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
        Dim mail = inbox.Items.Add()
        mail.Save()
        Dim hash = FTOutlookProviderHelper.GetFolderHash(inbox, "f")
        ' The hash has 32 characters and stays the same across calls while the folder is
        ' unchanged.
        Assert.Equal(32, hash.Length)
        Assert.Equal(hash, FTOutlookProviderHelper.GetFolderHash(inbox, "f"))
        ' Waits over a second before saving the item again; the hash must change after that save.
        Thread.Sleep(1100)
        mail.Save()
        Assert.NotEqual(hash, FTOutlookProviderHelper.GetFolderHash(inbox, "f"))

        ' None of these stores or folders counts as Exchange, and a Nothing store gives False
        ' instead of throwing.
        Assert.False(FTOutlookProviderHelper.GetIsExchange(inbox))
        Assert.False(FTOutlookProviderHelper.GetIsExchange(box))
        Assert.False(FTOutlookProviderHelper.GetIsExchange(box.IPMRootFolder))
        Assert.False(FTOutlookProviderHelper.GetIsExchange(CType(Nothing, RDOStore)))
        session.Logoff()
    End Sub
End Class
